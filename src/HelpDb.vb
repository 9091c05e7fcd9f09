Imports System.Reflection
Imports System.Data.SqlClient
''' <summary>
''' Runs queries against a SQL Server database and returns the rows as DataTable objects, and
''' inserts, updates and deletes rows in two commercial-conditions tables. The four shared
''' connection properties are process-wide state that every database method reads through
''' DbBuildConnectionString when it opens its own short-lived SqlConnection, so they must be
''' assigned before the first query. Each query method builds its SQL text by concatenation, then
''' opens a connection and either fills a new DataTable through a SqlDataAdapter or runs
''' ExecuteNonQuery. Some values are bound as parameters and others, such as caller-written where
''' and order text and integer arguments, are concatenated into the text. Errors are caught and
''' rethrown, so every database failure reaches the caller after the Using blocks have disposed the
''' connection.
''' </summary>
Public Class HelpDb

#Region " Parametros "

    ''' <summary>
    ''' Composite format template whose four slots DbBuildConnectionString fills in the order
    ''' server, database, user id, password. The string names a user id and password rather than
    ''' integrated security, so all four values take part in every connection.
    ''' </summary>
    Private Const Connstr As String = "data source={0};initial catalog={1};persist security info=True;user id={2};password={3};"
    ''' <summary>
    ''' Shared, process-wide connection settings that start empty. Every database method reads them
    ''' again through DbBuildConnectionString each time it connects, so assigning a new value
    ''' affects only connections opened after the assignment, and a query run before they are set
    ''' gets a connection string with blank values.
    ''' </summary>
    Public Shared Property DbServer As String = String.Empty
    Public Shared Property DbDataBase As String = String.Empty
    Public Shared Property DbUserId As String = String.Empty
    Public Shared Property DbPassword As String = String.Empty

#End Region

#Region " Funcoes de Base de Dados "

    ''' <summary>
    ''' Fills Connstr with the four shared properties in slot order. For example server 'srv',
    ''' database 'db', user 'u' and password 'p' give 'data source=srv;initial catalog=db;persist
    ''' security info=True;user id=u;password=p;'. The values are placed verbatim, with no quoting
    ''' or escaping added.
    ''' </summary>
    Public Shared Function DbBuildConnectionString() As String
        Return String.Format(Connstr, DbServer, DbDataBase, DbUserId, DbPassword)
    End Function

    ''' <summary>
    ''' Returns DefaultValue when Value is Nothing or DBNull.Value and otherwise returns Value
    ''' unchanged. NotNull(Nothing, String.Empty) gives "" and NotNull("X", String.Empty) gives "X".
    ''' An empty string is returned as it is, not replaced. For a non-nullable value type such as
    ''' Integer neither test can succeed, so Value comes back unchanged. The query methods use it to
    ''' give AddWithValue a concrete string instead of Nothing.
    ''' </summary>
    Public Shared Function NotNull(Of T)(ByVal Value As T, ByVal DefaultValue As T) As T
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return DefaultValue
        Else
            Return Value
        End If
    End Function

    'Generic
    Public Shared Function DataClassToString(c As System.Type, o As Object) As String
        ' Builds a readable dump of an object's properties, one per line, with no database access.
        ' When c has no public properties, the empty string is returned.
        Dim sResult As String = String.Empty
        ' GetProperties returns the public properties of c, not of o's runtime type. GetValue(o)
        ' then needs o to be an instance of c, and an indexed property such as an Item indexer
        ' makes GetValue throw because no index is passed.
        Dim properyInfo() As PropertyInfo = c.GetProperties()
        For Each oProp As PropertyInfo In properyInfo
            ' Each property appends text like 'Id = 5 ' and then vbNewLine. A property holding
            ' Nothing prints as 'Name =  ' because String.Format renders a null argument as empty
            ' text. The order of lines follows the order GetProperties returns, which the runtime
            ' does not promise to keep fixed.
            sResult += String.Format("{0} = {1} ", oProp.Name, oProp.GetValue(o)) + vbNewLine
        Next
        Return sResult
    End Function

#Region "Documenetos"
    'DOCGCCAB
    Public Shared Function DocGcCabGenericGet(ByVal where As String, ByVal order As String) As DataTable
        ' The pattern below is shared by every *GenericGet method: an empty table is created
        ' first, so a query that matches nothing returns a table with columns but zero rows rather
        ' than Nothing.
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' The WITH (NOLOCK) hint reads DOCGCCAB without waiting for locks held by other
        ' transactions, so rows written by a transaction that has not yet committed can appear in
        ' the result.
        sSql += "SELECT	 * " + vbNewLine
        sSql += "FROM      [DOCGCCAB]   WITH (NOLOCK)   " + vbNewLine

        ' where is inserted verbatim after WHERE, so the caller writes real SQL, e.g. where "TPDOC
        ' = 'FT'" gives "WHERE TPDOC = 'FT'". An empty where, or Nothing, which VB compares as
        ' equal to "", leaves the clause out. IIf evaluates both branches, but concatenating
        ' Nothing is harmless here.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        ' order is handled the same way. With both arguments empty every row of the table is
        ' loaded, in whatever order the server produces.
        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            ' The connection string is built at this moment from the shared properties. Using
            ' disposes the connection on both the normal path and the exception path.
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                ' The adapter's SelectCommand is created from sSql on the open connection. Fill
                ' then adds columns to oTabela from the result's schema, so the table's columns
                ' are exactly the table's columns in the database.
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            ' Any failure in connecting, parsing the caller's SQL fragments or reading rows
            ' propagates to the caller. No partial table is returned in that case.
            Throw ex
        End Try
        Return oTabela
    End Function

    'DOCCCCAB
    Public Shared Function DocCcCabGenericGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        sSql += "SELECT	 * " + vbNewLine
        ' Same shape as DocGcCabGenericGet, but DOCCCCAB is read without the NOLOCK hint, so under
        ' the default isolation level the read waits for conflicting locks instead of seeing
        ' uncommitted rows.
        sSql += "FROM      [DOCCCCAB]    " + vbNewLine

        ' A where clause here can only name DOCCCCAB columns, since there is no join.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " Condições Comerciais - CondComGerais "

    'CondComGeraisGenericGet
    Public Shared Function CondComGeraisGenericGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Returns every column of the general commercial-conditions table that
        ' CondComGeraisInsert, CondComGeraisUpdate and CondComGeraisDelete write. ID, ENTVIGOR,
        ' GRUPO, FAMILIA and A to D are among its columns.
        sSql += "SELECT	  * " + vbNewLine
        sSql += "FROM      [U_VELVOVO_CONDVND] " + vbNewLine

        ' Filters such as "GRUPO = 'X' AND FAMILIA = 'Y'" are the caller's responsibility. Nothing
        ' is validated before the text reaches the server.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    'CondComGeraisGenericToGridGet
    Public Shared Function CondComGeraisGenericToGridGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Projects each condition with readable names beside its codes. GRDESCR comes from GRUPOS
        ' and FMDESCR from FAMILIA, while the four value columns A to D come straight from the
        ' condition row.
        sSql += "SELECT	  CC.ID " + vbNewLine
        sSql += "          ,CC.ENTVIGOR " + vbNewLine
        sSql += "          ,CC.GRUPO " + vbNewLine
        sSql += "          ,GR.DESCR AS GRDESCR " + vbNewLine
        sSql += "          ,CC.FAMILIA " + vbNewLine
        sSql += "          ,FM.DESCR AS FMDESCR " + vbNewLine
        sSql += "          ,CC.A " + vbNewLine
        sSql += "          ,CC.B " + vbNewLine
        sSql += "          ,CC.C " + vbNewLine
        sSql += "          ,CC.D " + vbNewLine
        sSql += "FROM      [U_VELVOVO_CONDVND] AS CC   " + vbNewLine
        ' A LEFT OUTER JOIN keeps conditions whose group has no GRUPOS row. GRDESCR then comes
        ' back as DBNull rather than the row disappearing.
        sSql += "          LEFT OUTER JOIN GRUPOS AS GR ON   " + vbNewLine
        sSql += "             GR.COD = CC.GRUPO   " + vbNewLine
        ' FAMILIA is matched on both its code and its group, so the same family code under two
        ' groups resolves to the description of the condition's own group.
        sSql += "          LEFT OUTER JOIN FAMILIA AS FM ON   " + vbNewLine
        sSql += "             FM.COD = CC.FAMILIA And FM.GRUPO = CC.GRUPO   " + vbNewLine

        ' GRUPO exists in both the condition table and FAMILIA, and DESCR exists in both lookup
        ' tables, so a where clause must qualify such columns with CC, GR or FM. ORDER BY may also
        ' use output aliases such as GRDESCR, which WHERE cannot.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Inserts one condition row using explicitly typed parameters. ENTVIGOR is DateTime, FAMILIA
    ''' is NVarChar(6), and GRUPO and A to D are NVarChar(10). The arguments are not passed through
    ''' NotNull, so a Nothing argument leaves its parameter without a value and the server rejects
    ''' the command for the missing parameter.
    ''' </summary>
    Public Shared Sub CondComGeraisInsert(data As DateTime, grupo As String, familia As String, A As String, B As String, C As String, D As String)
        Dim sSql As String = String.Empty

        Try
            ' The column list and the VALUES list pair by position, so adding a column means
            ' inserting it at the same place in both lists and adding its parameter.
            sSql += "INSERT INTO [U_VELVOVO_CONDVND]  " & _
                        "([ENTVIGOR],[GRUPO],[FAMILIA],[A],[B],[C],[D])  " & vbNewLine
            sSql += "      VALUES " & _
                        " (@ENTVIGOR, @GRUPO, @FAMILIA, @A, @B, @C, @D) " & vbNewLine

            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString)
                Using oCommand As SqlCommand = New SqlCommand(sSql)
                    ' SqlDbType.DateTime starts in the year 1753, so an unset Date value, which
                    ' lies in year 1, fails with an overflow error when the command runs.
                    oCommand.Parameters.Add(New SqlParameter With {.ParameterName = "@ENTVIGOR", .SqlDbType = SqlDbType.DateTime, .Value = data})
                    ' With Size set, SqlClient sends at most that many characters, so a grupo
                    ' longer than 10 characters or a familia longer than 6 is cut to that length.
                    oCommand.Parameters.Add(New SqlParameter With {.ParameterName = "@GRUPO", .SqlDbType = SqlDbType.NVarChar, .Size = 10, .Value = grupo})
                    oCommand.Parameters.Add(New SqlParameter With {.ParameterName = "@FAMILIA", .SqlDbType = SqlDbType.NVarChar, .Size = 6, .Value = familia})
                    oCommand.Parameters.Add(New SqlParameter With {.ParameterName = "@A", .SqlDbType = SqlDbType.NVarChar, .Size = 10, .Value = A})
                    oCommand.Parameters.Add(New SqlParameter With {.ParameterName = "@B", .SqlDbType = SqlDbType.NVarChar, .Size = 10, .Value = B})
                    oCommand.Parameters.Add(New SqlParameter With {.ParameterName = "@C", .SqlDbType = SqlDbType.NVarChar, .Size = 10, .Value = C})
                    oCommand.Parameters.Add(New SqlParameter With {.ParameterName = "@D", .SqlDbType = SqlDbType.NVarChar, .Size = 10, .Value = D})
                    ' The command is built without a connection and attached here. The connection
                    ' must then be opened before ExecuteNonQuery, which is why Open follows.
                    oCommand.Connection = oConnection
                    oConnection.Open()
                    ' The affected-row count is discarded. A constraint or conversion problem
                    ' surfaces as a SqlException that the Catch rethrows.
                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites only the four value columns A to D of the row whose Id matches. ENTVIGOR, GRUPO and
    ''' FAMILIA keep their stored values and cannot be changed through this method.
    ''' </summary>
    Public Shared Sub CondComGeraisUpdate(Id As Integer, A As String, B As String, C As String, D As String)
        Dim sSql As String = String.Empty

        Try
            sSql += "UPDATE [U_VELVOVO_CONDVND]  " + vbNewLine
            sSql += "   SET [A] = @A, [B] = @B, [C] = @C, [D] = @D  " + vbNewLine
            ' Id is an Integer and is concatenated as decimal text, e.g. 42 gives 'WHERE Id =42'.
            ' An Id that matches no row updates nothing and raises no error, since the row count
            ' is not checked.
            sSql += " WHERE Id =" & Id & " " & vbNewLine

            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString)
                Using oCommand As SqlCommand = New SqlCommand(sSql)
                    ' NotNull turns Nothing into "" so each parameter has a value. AddWithValue
                    ' infers NVarChar from the String and sets no explicit length, unlike the
                    ' typed parameters of the insert.
                    oCommand.Parameters.AddWithValue("@A", NotNull(A, String.Empty))
                    oCommand.Parameters.AddWithValue("@B", NotNull(B, String.Empty))
                    oCommand.Parameters.AddWithValue("@C", NotNull(C, String.Empty))
                    oCommand.Parameters.AddWithValue("@D", NotNull(D, String.Empty))
                    ' The Open, ExecuteNonQuery and Close sequence matches the insert. Nothing
                    ' here runs inside a transaction, so the single UPDATE statement commits on
                    ' its own.
                    oCommand.Connection = oConnection
                    oConnection.Open()
                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Removes every row whose Id equals the argument. Like the update, it is silent when no row
    ''' matches.
    ''' </summary>
    Public Shared Sub CondComGeraisDelete(Id As Integer)
        Dim sSql As String = String.Empty

        Try
            sSql += "DELETE FROM  [U_VELVOVO_CONDVND]  " + vbNewLine
            ' Only an Integer reaches this concatenation, so the text after 'Id =' is always
            ' digits, with a leading minus sign for a negative value.
            sSql += "WHERE Id =" & Id & " " & vbNewLine

            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString)
                ' No parameters are added, since the only value is already in the text.
                Using oCommand As SqlCommand = New SqlCommand(sSql)
                    oCommand.Connection = oConnection
                    oConnection.Open()
                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region " Condições Comerciais por Clente "

    'CondComClienteGenericGet
    Public Shared Function CondComClienteGenericGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Returns every column of the per-client conditions table that CondComClientesInsert,
        ' CondComClientesUpdate and CondComClientesDelete maintain. There is no join, so client,
        ' group and family appear only as codes.
        sSql += "SELECT	  * " + vbNewLine
        sSql += "FROM      [U_VELVOVO_CONDVNDCLI] " + vbNewLine

        ' where can filter on CLIENTE, GRUPO, FAMILIA, LETRA or PERC by their plain names, because
        ' only one table is in the FROM clause.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    'CondComClienteGenericToGridGet
    Public Shared Function CondComClienteGenericToGridGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Shows each per-client condition with the client name as CLDESCR and the group and family
        ' descriptions, next to LETRA and PERC from the condition row.
        sSql += "SELECT	  CC.ID " + vbNewLine
        sSql += "          ,CC.CLIENTE " + vbNewLine
        sSql += "          ,CL.NOME  AS CLDESCR " + vbNewLine
        sSql += "          ,CC.GRUPO " + vbNewLine
        sSql += "          ,GR.DESCR AS GRDESCR " + vbNewLine
        sSql += "          ,CC.FAMILIA " + vbNewLine
        sSql += "          ,FM.DESCR AS FMDESCR " + vbNewLine
        sSql += "          ,CC.LETRA " + vbNewLine
        sSql += "          ,CC.PERC " + vbNewLine
        sSql += "FROM      [U_VELVOVO_CONDVNDCLI] AS CC   " + vbNewLine
        sSql += "          LEFT OUTER JOIN GRUPOS AS GR ON   " + vbNewLine
        sSql += "             GR.COD = CC.GRUPO   " + vbNewLine
        sSql += "          LEFT OUTER JOIN FAMILIA AS FM ON   " + vbNewLine
        sSql += "             FM.COD = CC.FAMILIA And FM.GRUPO = CC.GRUPO   " + vbNewLine
        ' A third LEFT OUTER JOIN on CLIENTES.CODIGO keeps conditions whose client code has no
        ' CLIENTES row. Such rows appear with CLDESCR as DBNull.
        sSql += "          LEFT OUTER JOIN CLIENTES AS CL ON   " + vbNewLine
        sSql += "             CL.CODIGO = CC.CLIENTE   " + vbNewLine

        ' As in CondComGeraisGenericToGridGet, GRUPO and DESCR are shared with the lookup tables,
        ' so filters must be qualified, for example "CC.CLIENTE = '001'".
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                ' The grid columns are fixed by the SELECT list above, so a caller binding by name
                ' depends on the aliases CLDESCR, GRDESCR and FMDESCR staying as written.
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    Public Shared Function CondComClientesDistintosToGridGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' DISTINCT over the pair (Cliente, Nome) yields one row per client code that has at least
        ' one condition, however many groups and families that client has. A code missing from
        ' CLIENTES appears once, with Nome as DBNull.
        sSql += "SELECT	  DISTINCT CC.CLIENTE AS Cliente " + vbNewLine
        sSql += "          ,CL.NOME  AS Nome " + vbNewLine
        sSql += "FROM      [U_VELVOVO_CONDVNDCLI] AS CC   " + vbNewLine
        sSql += "          LEFT OUTER JOIN CLIENTES AS CL ON   " + vbNewLine
        sSql += "             CL.CODIGO = CC.CLIENTE   " + vbNewLine

        ' WHERE runs before DISTINCT, so a filter such as "CC.GRUPO = 'X'" lists the clients that
        ' have a condition for that group.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        ' With DISTINCT, SQL Server only allows ORDER BY items that appear in the select list, so
        ' order must use Cliente, Nome, CC.CLIENTE or CL.NOME.
        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Inserts one per-client condition. Parameters are matched by name, so their order need not
    ''' follow the column list, but each @ name must match the VALUES list exactly.
    ''' </summary>
    Public Shared Sub CondComClientesInsert(cliente As String, grupo As String, familia As String, letra As String, desconto As String)
        Dim sSql As String = String.Empty

        Try
            sSql += "INSERT INTO [U_VELVOVO_CONDVNDCLI] " & _
                        "([GRUPO],[FAMILIA],[CLIENTE],[LETRA],[PERC])  " & vbNewLine
            sSql += "   VALUES " & _
                        "(@GRUPO,@FAMILIA,@CLIENTE,@LETRA,@PERC)" & vbNewLine

            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString)
                Using oCommand As SqlCommand = New SqlCommand(sSql)
                    ' Every argument goes through NotNull, so a Nothing grupo, familia, cliente,
                    ' letra or desconto is stored as an empty string instead of failing as in
                    ' CondComGeraisInsert.
                    oCommand.Parameters.AddWithValue("@GRUPO", NotNull(grupo, String.Empty))
                    oCommand.Parameters.AddWithValue("@FAMILIA", NotNull(familia, String.Empty))
                    oCommand.Parameters.AddWithValue("@CLIENTE", NotNull(cliente, String.Empty))
                    oCommand.Parameters.AddWithValue("@LETRA", NotNull(letra, String.Empty))
                    ' desconto is sent as text, because AddWithValue infers NVarChar from a
                    ' String. Any conversion that PERC's column type needs is done by the server
                    ' when the row is written.
                    oCommand.Parameters.AddWithValue("@PERC", NotNull(desconto, String.Empty))
                    oCommand.Connection = oConnection
                    oConnection.Open()
                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Changes only LETRA and PERC of the row with the given Id. The client, group and family of an
    ''' existing condition stay as they were inserted.
    ''' </summary>
    Public Shared Sub CondComClientesUpdate(Id As Integer, letra As String, desconto As String)
        Dim sSql As String = String.Empty

        Try
            sSql += "UPDATE [U_VELVOVO_CONDVNDCLI]  " + vbNewLine
            sSql += "   SET [LETRA] = @LETRA, [PERC] = @PERC  " + vbNewLine
            ' The Id is concatenated the same way as in CondComGeraisUpdate. A non-matching Id
            ' changes nothing and reports nothing.
            sSql += " WHERE Id =" & Id & " " & vbNewLine

            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString)
                Using oCommand As SqlCommand = New SqlCommand(sSql)
                    ' Nothing becomes "" through NotNull, so clearing a letter stores an empty
                    ' string rather than NULL.
                    oCommand.Parameters.AddWithValue("@LETRA", NotNull(letra, String.Empty))
                    oCommand.Parameters.AddWithValue("@PERC", NotNull(desconto, String.Empty))
                    oCommand.Connection = oConnection
                    oConnection.Open()
                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every per-client condition row whose Id equals the argument, with no check that any
    ''' row existed.
    ''' </summary>
    Public Shared Sub CondComClientesDelete(Id As Integer)
        Dim sSql As String = String.Empty

        Try
            sSql += "DELETE FROM  [U_VELVOVO_CONDVNDCLI]  " + vbNewLine
            ' The Id is concatenated the same way as in the update.
            sSql += "WHERE Id =" & Id & " " & vbNewLine

            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString)
                Using oCommand As SqlCommand = New SqlCommand(sSql)
                    oCommand.Connection = oConnection
                    oConnection.Open()
                    oCommand.ExecuteNonQuery()
                    oConnection.Close()
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region " Generico "

#Region " Clientes "
    'ClientesGenericGet
    Public Shared Function ClientesGenericGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Returns the whole CLIENTES table, shaped only by the caller's where and order text. With
        ' both empty every client row is loaded into memory.
        sSql += "SELECT	  * " + vbNewLine
        sSql += "FROM      [CLIENTES]    " + vbNewLine

        ' CondComClienteGenericToGridGet joins this table on CODIGO, so a filter on CODIGO here
        ' selects the same client that a condition's CLIENTE column refers to.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " Grupos "
    'GruposGenericGet
    Public Shared Function GruposGenericGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Returns every column of GRUPOS, the table whose COD the condition grids match against
        ' their GRUPO column.
        sSql += "SELECT	  * " + vbNewLine
        sSql += "FROM      [GRUPOS]    " + vbNewLine

        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    'GruposToListGet
    Public Shared Function GruposToListGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Returns only COD and DESCR, renamed Codigo and Nome, as a two-column code and name
        ' table. Because the aliases exist only in the output, where must use COD and DESCR, while
        ' order may use either the column names or the aliases.
        sSql += "SELECT	  COD AS [Codigo], DESCR AS [Nome] " + vbNewLine
        sSql += "FROM      [GRUPOS]    " + vbNewLine

        ' An empty where lists every group.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " Familias "
    'FamiliasGenericGet
    Public Shared Function FamiliasGenericGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' FAMILIA rows are matched by the grid queries on both COD and GRUPO, so a where on COD
        ' alone can return one row per group that uses that code.
        sSql += "SELECT	  * " + vbNewLine
        sSql += "FROM      [FAMILIA]    " + vbNewLine

        ' Adding "GRUPO = 'X'" to the where restricts the result to the families that the
        ' condition grids would match for group X.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " Letras de Desconto "

    ''' <summary>
    ''' Builds a fixed five-row table in memory and never touches the database. The rows are a blank
    ''' row, then A, B, C and D, the same letters as the A to D columns of the general conditions
    ''' table.
    ''' </summary>
    Public Shared Function LetrasDescontoGet() As DataTable
        Dim oTable As New DataTable
        ' Columns are String typed and named "Código", with an accent, and "Nome". Code that reads
        ' them by name must use exactly these spellings.
        oTable.Columns.Add("Código", GetType(String))
        oTable.Columns.Add("Nome", GetType(String))
        ' The blank row holds a single space in both columns, not an empty string, so comparing
        ' its code with String.Empty does not match.
        oTable.Rows.Add(New String() {" ", " "})
        oTable.Rows.Add(New String() {"A", "A"})
        oTable.Rows.Add(New String() {"B", "B"})
        oTable.Rows.Add(New String() {"C", "C"})
        oTable.Rows.Add(New String() {"D", "D"})

        Return oTable
    End Function

#End Region

#Region " Tipos de Documento "
    'TpDocGenericGet
    Public Shared Function TpDocGenericGet(ByVal where As String, ByVal order As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Returns every column of TPDOC. LinhasLiquidacoes joins the same table on CODIGO to get a
        ' document-type description.
        sSql += "SELECT	 * " + vbNewLine
        sSql += "FROM      [TPDOC]    " + vbNewLine

        ' where and order follow the same verbatim rule as the other generic readers.
        sSql += IIf(where = "", "", "WHERE " & where) & vbNewLine

        sSql += IIf(order = "", "", "ORDER BY " & order) & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " Pendentes "
    Public Shared Function PendentesCliente(ByVal sCliCod As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        sSql += "SELECT    " + vbNewLine
        sSql += "          CT.DESCRI          AS CARTEIRA " + vbNewLine
        ' The sign factor 2*ABS(DEBCRED-TPTERC)-1 turns each pending value into a positive or
        ' negative amount. With TPTERC fixed at 2 by the WHERE, DEBCRED 1 gives 2*1-1 = 1 and
        ' DEBCRED 2 gives 2*0-1 = -1, so a VLPENDE of 100 adds 100 in the first case and subtracts
        ' 100 in the second.
        sSql += "         ,SUM(PE.VLPENDE*(2*ABS(PE.DEBCRED-PE.TPTERC)-1)) TOTAL " + vbNewLine
        sSql += "FROM     PENDENTE  AS PE " + vbNewLine
        ' A LEFT OUTER JOIN keeps amounts whose TPCNT has no CARTEIRA row. They still form their
        ' own group, shown with CARTEIRA as DBNull.
        sSql += "             LEFT OUTER JOIN CARTEIRA AS CT " + vbNewLine
        sSql += "                 ON PE.TPCNT = CT.CODIGO" + vbNewLine
        ' Only rows with TPTERC 2, the given third-party code and a positive VLPENDE are summed.
        ' sCliCod is bound as @CLICOD with Nothing turned into "", so an unknown code returns an
        ' empty table.
        sSql += "WHERE    (PE.TPTERC = 2 AND PE.TERCEIRO =@CLICOD AND PE.VLPENDE > 0 ) " + vbNewLine

        ' Grouping by TPCNT as well as the description gives one row per TPCNT even when two share
        ' a description. It also lets ORDER BY use TPCNT, which is not in the select list.
        sSql += "GROUP BY PE.TPCNT, CT.DESCRI   " + vbNewLine
        sSql += "ORDER BY PE.TPCNT  " + vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' The parameter is added to the adapter's SelectCommand before Fill, because
                    ' Fill is what sends the command.
                    da.SelectCommand.Parameters.AddWithValue("@CLICOD", NotNull(sCliCod, String.Empty))
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " Vendas "
    Public Shared Function LinhasEncomendasClienteArtigo(ByVal topEncomendas As Integer, ByVal sector As String, ByVal artcod As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' topEncomendas 0 means no limit. Any other value becomes TOP (n), e.g. 10 gives 'SELECT
        ' TOP (10)', which together with ORDER BY CB.DATA DESC returns the ten most recent lines.
        ' A negative count reaches the server as TOP (-5) and is rejected there.
        If topEncomendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topEncomendas.ToString() + ") " + vbNewLine
        End If

        ' KEYDOC joins type, series and number with hyphens, e.g. 'FT', 'A' and 123 give
        ' 'FT-A-123'. ANO is not part of this key. If any part is NULL the whole key is NULL,
        ' because + with NULL yields NULL under SQL Server's default settings.
        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS CLICODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS CLINOME " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDRES   " + vbNewLine

        ' Each line joins its header on the four-part key TPDOCUM/TPDOC, SERIE, ANO and NNUMDOC,
        ' so every row carries both header and line columns.
        sSql += "FROM     DOCGCLIN  AS LN " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' INNER JOINs to CLIENTES and TERCVDI drop any line whose header has no client row or no
        ' TERCVDI row. COALESCE then turns a NULL TERCVDI name into ''.
        sSql += "             INNER JOIN CLIENTES AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' The header codes AREAG 2 and TPTERC 2 choose which documents qualify, and headers with
        ' NVIAS -1 are left out. The supplier version below differs in TPTERC and in its joins.
        sSql += "WHERE    (CB.AREAG = 2 AND CB.TPTERC = 2 ) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        ' The article is matched by equality on @ARTCOD, whereas the sales-line queries further
        ' down use LIKE.
        sSql += "         (LN.QUANT > 0 ) AND (LN.ARTIGO = @ARTCOD ) " & vbNewLine

        ' sector must not be Nothing, because .Length is read before any connection is opened and
        ' would throw. An empty sector adds no clause, so lines from every sector are returned.
        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' artcod goes through NotNull, so Nothing becomes '' and matches only lines
                    ' whose ARTIGO is empty.
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", NotNull(artcod, String.Empty))
                    ' @SECTOR is bound even when no clause uses it. The binding and the optional
                    ' clause are linked by name, not by position.
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Supplier counterpart of LinhasEncomendasClienteArtigo: TPTERC is 1 instead of 2, the name
    ''' comes from FORNEC without a TERCVDI join or COALESCE, so FORNOME is DBNull where FORNEC.NOME
    ''' is NULL, and there is no QTDRES column.
    ''' </summary>
    Public Shared Function LinhasEncomendasFornecedorArtigo(ByVal topEncomendas As Integer, ByVal sector As String, ByVal artcod As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topEncomendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topEncomendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS FORCODIGO" + vbNewLine
        sSql += "         ,FO.NOME                    AS FORNOME " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' The INNER JOIN to FORNEC keeps only headers whose TERCEIRO is a supplier code. Lines of
        ' a document whose supplier row is missing are dropped.
        sSql += "             INNER JOIN FORNEC AS FO " + vbNewLine
        sSql += "                 ON FO.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "WHERE    (CB.AREAG = 2 AND CB.TPTERC = 1 ) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 ) AND (LN.ARTIGO = @ARTCOD ) " & vbNewLine

        ' The same non-Nothing requirement on sector applies here.
        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", NotNull(artcod, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Returns supplier-document lines for one article, chosen by five header codes: AREAG 4,
    ''' TPTERC 1, NATCONTA 1, SINALCT 2 and TPOPER 1. It returns VNUMDOC in place of KEYDOC, and
    ''' topCompras works like the other TOP counts.
    ''' </summary>
    Public Shared Function LinhasCompraArtigo(ByVal topCompras As Integer, ByVal sector As String, ByVal artcod As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topCompras = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topCompras.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS FORCODIGO" + vbNewLine
        sSql += "         ,FO.NOME                    AS FORNOME " + vbNewLine
        sSql += "         ,CB.VNUMDOC     " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN FORNEC AS FO " + vbNewLine
        sSql += "                 ON FO.CODIGO = CB.TERCEIRO " + vbNewLine
        ' All five codes must match together with NVIAS not being -1. Changing any one of them
        ' changes which documents count for this list.
        sSql += "WHERE    (CB.AREAG = 4 AND CB.TPTERC = 1 AND CB.NATCONTA = 1 AND CB.SINALCT = 2 AND CB.TPOPER = 1) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 ) AND (LN.ARTIGO = @ARTCOD )  " & vbNewLine

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR = @SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' As in the order queries, the article is an exact match with Nothing turned
                    ' into ''. Only the sector clause is optional.
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", NotNull(artcod, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Returns client document lines with optional LIKE filters on article code, article
    ''' description, client code and NCONTRIB, plus an equality filter on sector. Each filter is
    ''' appended only when its argument is non-empty, and none of the five string arguments may be
    ''' Nothing, because .Length is read on each.
    ''' </summary>
    Public Shared Function LinhasVendaCliente(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codcli As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        ' KEYDOC follows the same type-series-number pattern as the order queries, without ANO.
        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        ' The net unit price is VALOR divided by QUANT and rounded to two places, e.g. VALOR 100
        ' and QUANT 3 give 33.33. The QUANT > 0 condition below leaves zero-quantity lines out of
        ' the result.
        sSql += "         ,ROUND(LN.VALOR/LN.QUANT,2) AS PRUNITLIQ " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        ' NOLOCK applies to DOCGCLIN only, while the joined header and lookup tables are read with
        ' normal locking.
        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN CLIENTES AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' The header filter for this list is AREAG 4, TPOPER 2, TPTERC 2, NATCONTA 0 or 1, and
        ' SINALCT 1. Unlike the sibling line queries, it has no NVIAS condition.
        sSql += "WHERE    (CB.AREAG = 4 AND CB.TPOPER = 2 AND CB.TPTERC = 2 AND (CB.NATCONTA = 0 OR  CB.NATCONTA = 1) AND CB.SINALCT = 1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        ' LIKE uses the text exactly as given and no wildcards are added, so 'AB%' finds codes
        ' starting with AB while 'AB' finds only AB itself.
        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codcli.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODCLI )  " & vbNewLine
        End If

        ' NCONTRIB is read from the document header, not from CLIENTES, so the tax number filter
        ' matches what was stored on each document.
        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        ' Rows come back newest first. With a TOP count this keeps the most recent lines.
        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' All five parameters are bound whatever clauses were appended. Unlike artcod
                    ' in the order queries, these values are passed without NotNull.
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODCLI", codcli)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Returns the same columns as LinhasVendaCliente plus QTDORIG. The net unit price is taken
    ''' over QTDORIG, and the CASE returns 0 when VALOR or QTDORIG is 0, e.g. VALOR 90 and QTDORIG 4
    ''' give 22.5, while VALOR 90 and QTDORIG 0 give 0.
    ''' </summary>
    Public Shared Function LinhasVndGuiasRemessaCliente(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codcli As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN CLIENTES AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' The two OR branches differ only in NATCONTA, so this selects headers with AREAG 4,
        ' TPOPER 2 and TPTERC 2 whose NATCONTA is 2 or 0, excluding NVIAS -1.
        sSql += "WHERE    ((CB.AREAG = 4 AND CB.TPOPER = 2 AND CB.TPTERC = 2 AND CB.NATCONTA = 2 ) OR (CB.AREAG = 4 AND CB.TPOPER = 2 AND CB.TPTERC = 2 AND CB.NATCONTA = 0 )) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        ' Lines are kept when QTDORIG, not QUANT, is positive, so a line with QUANT 0 and a
        ' positive QTDORIG still appears.
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codcli.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODCLI )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' The binding set is the same as in LinhasVendaCliente, so the optional
                    ' clauses above can be switched on without touching this block.
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODCLI", codcli)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Identical to LinhasVndGuiasRemessaCliente except for the header filter, which here is AREAG
    ''' 3 with NATCONTA 0.
    ''' </summary>
    Public Shared Function LinhasVndGuiasTransporteCliente(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codcli As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN CLIENTES AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' This is the only difference from the previous method. Columns, optional filters and
        ' bindings are unchanged.
        sSql += "WHERE    (CB.AREAG = 3 AND CB.TPOPER = 2 AND CB.TPTERC = 2 AND CB.NATCONTA = 0 ) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codcli.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODCLI )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If


        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODCLI", codcli)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same body as the two previous methods, with AREAG 2 and NATCONTA 0 in the header filter.
    ''' </summary>
    Public Shared Function LinhasVndEncomendasCliente(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codcli As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN CLIENTES AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' Together with LinhasVndOrcamentosCliente and LinhasVndDocInternosCliente, this forms a
        ' set that differs only in AREAG, here 2.
        sSql += "WHERE    (CB.AREAG = 2 AND CB.TPOPER = 2 AND CB.TPTERC = 2 AND CB.NATCONTA = 0 ) AND ( CB.NVIAS <> -1 )  " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codcli.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODCLI )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If


        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODCLI", codcli)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same body as LinhasVndEncomendasCliente, with AREAG 1 in the header filter.
    ''' </summary>
    Public Shared Function LinhasVndOrcamentosCliente(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codcli As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN CLIENTES AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' All other header conditions, TPOPER 2, TPTERC 2, NATCONTA 0 and NVIAS not -1, match the
        ' order variant.
        sSql += "WHERE    (CB.AREAG = 1 AND CB.TPOPER = 2 AND CB.TPTERC = 2 AND CB.NATCONTA = 0 ) AND ( CB.NVIAS <> -1 )  " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codcli.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODCLI )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If


        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODCLI", codcli)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same body as LinhasVndEncomendasCliente, with AREAG 0 in the header filter.
    ''' </summary>
    Public Shared Function LinhasVndDocInternosCliente(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codcli As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN CLIENTES AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' Lines still need a positive QTDORIG, and the optional filters apply as in the other
        ' variants.
        sSql += "WHERE    (CB.AREAG = 0 AND CB.TPOPER = 2 AND CB.TPTERC = 2 AND CB.NATCONTA = 0 ) AND ( CB.NVIAS <> -1 )  " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codcli.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODCLI )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If


        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODCLI", codcli)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region "Compras"

    Public Shared Function CmpLinhasCompraFornecedor(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codfor As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        ' As in LinhasVendaCliente, the net price divides by QUANT, and the QUANT > 0 condition
        ' leaves zero-quantity lines out.
        sSql += "         ,ROUND(LN.VALOR/LN.QUANT,2) AS PRUNITLIQ " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' FORNEC is aliased CL, the alias the client queries use for CLIENTES. A filter written by
        ' hand with CL therefore refers to the supplier table here.
        sSql += "             INNER JOIN FORNEC AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        sSql += "WHERE    (CB.AREAG = 4 AND CB.TPTERC = 1 AND CB.NATCONTA = 1 AND CB.TPOPER = 1) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        ' The code filter uses LIKE on the header's TERCEIRO, the same column the FORNEC join
        ' uses.
        If codfor.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODFOR )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODFOR", codfor)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Returns supplier lines with QTDORIG, where the net price uses the guarded QTDORIG division.
    ''' The header filter is AREAG 4, TPTERC 1, TPOPER 1 and NATCONTA 2.
    ''' </summary>
    Public Shared Function CmpLinhasGuiasEntrada(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codfor As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN FORNEC AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' NATCONTA 2 is the only header code that differs from CmpLinhasCompraFornecedor, and the
        ' line condition switches from QUANT to QTDORIG.
        sSql += "WHERE    (CB.AREAG = 4 AND CB.TPTERC = 1 AND CB.TPOPER = 1 AND CB.NATCONTA=2) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codfor.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODFOR )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODFOR", codfor)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same body as CmpLinhasGuiasEntrada, with AREAG 3 and NATCONTA 0.
    ''' </summary>
    Public Shared Function CmpLinhasGuiasTransporte(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codfor As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN FORNEC AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' The remaining conditions, TPTERC 1, TPOPER 1 and NVIAS not -1, are shared with the
        ' entry-note version.
        sSql += "WHERE    (CB.AREAG = 3 AND CB.TPTERC = 1 AND CB.TPOPER = 1 AND CB.NATCONTA=0) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codfor.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODFOR )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODFOR", codfor)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same body as CmpLinhasGuiasEntrada, with AREAG 2 and NATCONTA 0.
    ''' </summary>
    Public Shared Function CmpLinhasEncomendas(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codfor As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN FORNEC AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' Lines must have a positive QTDORIG, as in the other QTDORIG variants.
        sSql += "WHERE    (CB.AREAG = 2 AND CB.TPTERC = 1 AND CB.TPOPER = 1 AND CB.NATCONTA=0) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codfor.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODFOR )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODFOR", codfor)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same body as CmpLinhasGuiasEntrada, with AREAG 1, NATCONTA 0 and, uniquely among the
    ''' purchase queries, TPFSTC 0.
    ''' </summary>
    Public Shared Function CmpLinhasOrcamentos(ByVal topvendas As Integer, ByVal sector As String, ByVal nif As String, ByVal codfor As String, ByVal artcod As String, ByVal artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,CB.TERCEIRO                AS TERCODIGO" + vbNewLine
        sSql += "         ,COALESCE(TV.NOME,'')       AS TERNOME " + vbNewLine
        sSql += "         ,LN.ARTIGO                  AS ARTCODIGO " + vbNewLine
        sSql += "         ,LN.DESCR                   AS ARTDESCR " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine
        sSql += "         ,LN.QTDORIG " + vbNewLine
        sSql += "         ,LN.PRUNIT   " + vbNewLine
        sSql += "         ,LN.DESCONTO  " + vbNewLine
        sSql += "         ,CASE WHEN LN.VALOR=0 OR LN.QTDORIG=0 THEN 0 ELSE ROUND(LN.VALOR/LN.QTDORIG,2) END AS PRUNITLIQ  " + vbNewLine
        sSql += "         ,LN.VALOR " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN  WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "             INNER JOIN FORNEC AS CL " + vbNewLine
        sSql += "                 ON CL.CODIGO = CB.TERCEIRO " + vbNewLine
        sSql += "             INNER JOIN TERCVDI AS TV " + vbNewLine
        sSql += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbNewLine
        ' TPFSTC 0 is an extra header condition, so a document must also have that value to be
        ' listed.
        sSql += "WHERE    (CB.AREAG = 1 AND CB.TPTERC = 1 AND CB.TPOPER = 1 AND CB.NATCONTA=0 AND CB.TPFSTC=0) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QTDORIG > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If codfor.Length > 0 Then
            sSql += "      AND (CB.TERCEIRO LIKE @CODFOR )  " & vbNewLine
        End If

        If nif.Length > 0 Then
            sSql += "      AND (CB.NCONTRIB LIKE @NIF )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@CODFOR", codfor)
                    da.SelectCommand.Parameters.AddWithValue("@NIF", nif)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " Movimentos Stocks "

    ''' <summary>
    ''' Returns one row per ARTARM row for the article, ordered by warehouse. ARTCOD is matched by
    ''' equality, with Nothing turned into ''.
    ''' </summary>
    Public Shared Function StkExistenciasNosArmazens(ByVal artcod As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        sSql += "SELECT    " + vbNewLine
        sSql += "          ARMAZEM " + vbNewLine
        sSql += "         ,EXISTENC " + vbNewLine
        sSql += "         ,STRESENC " + vbNewLine
        ' DISPONIVEL is stock on hand minus reserved stock, e.g. EXISTENC 50 and STRESENC 10 give
        ' 40.
        sSql += "         ,EXISTENC-STRESENC AS DISPONIVEL " + vbNewLine
        sSql += "         ,ARMENCCL " + vbNewLine
        sSql += "         ,ARMENCFO " + vbNewLine
        ' STRESENC cancels in PRAZO, which reduces to EXISTENC - ARMENCCL + ARMENCFO. With
        ' EXISTENC 50, STRESENC 10, ARMENCCL 15 and ARMENCFO 5, it gives (50-10)-(15-10)+5 = 40.
        sSql += "         ,(EXISTENC-STRESENC)-(ARMENCCL-STRESENC)+ARMENCFO AS PRAZO" + vbNewLine

        sSql += "FROM     ARTARM  WITH (NOLOCK) " + vbNewLine
        ' An article with no ARTARM rows returns an empty table, not a row of zeros.
        sSql += "WHERE    ARTIGO=@ARTCOD " + vbNewLine
        sSql += "ORDER BY ARMAZEM " + vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", NotNull(artcod, String.Empty))
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela

    End Function

    ' Quantidade de Artigos em Kits
    ' Disponibilidade de Artigos produzidos no Fab para Componentes
    Public Shared Function StkLinhasComponentes(ByVal artcod As String) As DataTable
        ' Lists the OPERAFAC rows of one article in SEQ order. Each row names a FACTOR that is
        ' looked up as an article code.
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        sSql += "SELECT    " + vbNewLine
        sSql += "          O.ARTIGO " + vbNewLine
        sSql += "         ,O.OPERACAO " + vbNewLine
        sSql += "         ,O.FACTOR " + vbNewLine
        sSql += "         ,A.NOME " + vbNewLine
        sSql += "         ,O.QUANTIDA " + vbNewLine
        sSql += "         ,O.TIMPUTAC " + vbNewLine
        sSql += "         ,O.CUSTOTEO " + vbNewLine
        sSql += "         ,O.SEQ " + vbNewLine
        sSql += "         ,A.STDISP " + vbNewLine
        sSql += "         ,CASE " + vbNewLine
        ' MAXFAB divides the factor article's STDISP by the row's QUANTIDA, e.g. STDISP 100 and
        ' QUANTIDA 4 give 25. A zero or NULL STDISP, or a zero QUANTIDA, gives 0. A NULL QUANTIDA
        ' makes the comparison unknown, so the ELSE 0 branch is taken as well.
        sSql += "             WHEN COALESCE(A.STDISP,0) <>0 And O.QUANTIDA <>0 THEN A.STDISP / O.QUANTIDA " + vbNewLine
        sSql += "             ELSE 0 " + vbNewLine
        sSql += "          END AS MAXFAB " + vbNewLine
        sSql += "FROM     [OPERAFAC] As O " + vbNewLine
        ' A LEFT OUTER JOIN keeps rows whose FACTOR has no ARTIGOS row. Their NOME and STDISP are
        ' DBNull, and MAXFAB is 0 through the COALESCE.
        sSql += "             LEFT OUTER JOIN ARTIGOS AS A " + vbNewLine
        sSql += "                 On A.CODIGO = O.FACTOR " + vbNewLine
        sSql += "WHERE    (O.ARTIGO = @ARTCOD) " + vbNewLine


        sSql += "ORDER BY O.SEQ " + vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' Only the article code is a parameter. The query has no sector or TOP
                    ' options.
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", NotNull(artcod, String.Empty))
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela

    End Function

    ''' <summary>
    ''' Returns stock-document lines chosen only by TPTERC 3 and TPOPER 1, with no AREAG condition,
    ''' plus optional article, description and sector filters. There is no third-party join, so the
    ''' columns are just the document key, date, line number and quantity.
    ''' </summary>
    Public Shared Function LinhasStkProducaoEntradas(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        ' This KEYDOC also appends ANO, e.g. 'GT', 'A', 15 and ANO 3 give 'GT-A-15-3', so the same
        ' number in different years yields different keys. A NULL part still makes the whole key
        ' NULL.
        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN WITH (NOLOCK)" + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' Because AREAG is not tested, this returns a superset of LinhasStocks with bEntradas
        ' True, given the same filters and no TOP count.
        sSql += "WHERE    (CB.TPTERC = 3 AND CB.TPOPER = 1) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' The three parameters are bound unconditionally, so artcod, artdescr and
                    ' sector must each be non-Nothing for the .Length checks above anyway.
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same as LinhasStkProducaoEntradas, but with TPOPER 2, and likewise with no AREAG condition.
    ''' </summary>
    Public Shared Function LinhasStkProducaoConsumos(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' It relates to LinhasStocks with bEntradas False in the same way: the latter adds AREAG
        ' 4.
        sSql += "WHERE    (CB.TPTERC = 3 AND CB.TPOPER = 2) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Lists transfer lines whose headers match AREAG 4, TPTERC 4, TPOPER 4 and NATCONTA 8, and
    ''' keeps only lines with MOVSTC 1.
    ''' </summary>
    Public Shared Function LinhasStkTransfArmazens(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        sSql += "WHERE    (CB.AREAG=4 AND CB.TPTERC = 4 AND CB.TPOPER = 4 AND CB.NATCONTA = 8) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        ' MOVSTC 1 is the only line-level code any of these stock queries tests. Lines of a
        ' qualifying document with another MOVSTC are left out.
        sSql += "         (LN.QUANT > 0 AND LN.MOVSTC=1)  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Lists stock transport lines whose headers match AREAG 3, TPTERC 4, TPOPER 2 and NATCONTA 0.
    ''' </summary>
    Public Shared Function LinhasStkGuiasTransporte(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' The header codes differ from LinhasStkTransfArmazens in AREAG, TPOPER and NATCONTA, and
        ' there is no MOVSTC condition.
        sSql += "WHERE    (CB.AREAG=3 AND CB.TPTERC = 4 AND CB.TPOPER = 2 AND CB.NATCONTA = 0) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Uses header codes AREAG 4, TPTERC 3, TPOPER 3 and NATCONTA 7, with TPFSTC 1 separating this
    ''' list from LinhasStkOutrasSaidas.
    ''' </summary>
    Public Shared Function LinhasStkOutrasEntradas(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' TPFSTC is the only condition that differs from LinhasStkOutrasSaidas.
        sSql += "WHERE    (CB.AREAG=4 AND CB.TPTERC = 3 AND CB.TPOPER = 3 AND CB.NATCONTA = 7 AND CB.TPFSTC=1) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Same as LinhasStkOutrasEntradas but with TPFSTC 2.
    ''' </summary>
    Public Shared Function LinhasStkOutrasSaidas(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' A document with NATCONTA 7 but a TPFSTC other than 1 or 2 appears in neither of these
        ' two lists.
        sSql += "WHERE    (CB.AREAG=4 AND CB.TPTERC = 3 AND CB.TPOPER = 3 AND CB.NATCONTA = 7 AND CB.TPFSTC=2) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Uses AREAG 4, TPTERC 3, TPOPER 3 and NATCONTA 0 without any TPFSTC condition, so any TPFSTC
    ''' value qualifies.
    ''' </summary>
    Public Shared Function LinhasStkInventInicial(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN WITH (NOLOCK) " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine
        ' Only NATCONTA distinguishes this from the two TPOPER 3 lists above.
        sSql += "WHERE    (CB.AREAG=4 AND CB.TPTERC = 3 AND CB.TPOPER = 3 AND CB.NATCONTA = 0 ) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

    ''' <summary>
    ''' Returns stock lines of AREAG 4 and TPTERC 3 documents, where bEntradas chooses TPOPER 1 when
    ''' True and TPOPER 2 when False. It is the only stock list read without NOLOCK, so it waits on
    ''' locks held by writers.
    ''' </summary>
    Public Shared Function LinhasStocks(ByVal topvendas As Integer, ByVal sector As String, artcod As String, artdescr As String, bEntradas As Boolean) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        If topvendas = 0 Then
            sSql += "SELECT    " + vbNewLine
        Else
            sSql += "SELECT   TOP (" + topvendas.ToString() + ") " + vbNewLine
        End If

        sSql += "          CB.TPDOC + '-' + CB.SERIE + '-' + CONVERT(NVARCHAR(10),CB.NNUMDOC)  + '-' + CONVERT(NVARCHAR(10),CB.ANO) AS KEYDOC " + vbNewLine
        sSql += "         ,CB.TPDOC " + vbNewLine
        sSql += "         ,CB.SERIE " + vbNewLine
        sSql += "         ,CB.NNUMDOC " + vbNewLine
        sSql += "         ,CB.ANO " + vbNewLine
        sSql += "         ,CB.DATA " + vbNewLine
        sSql += "         ,LN.NUMLINHA " + vbNewLine
        sSql += "         ,LN.QUANT " + vbNewLine

        sSql += "FROM     DOCGCLIN  AS LN " + vbNewLine
        sSql += "             INNER JOIN DOCGCCAB AS CB " + vbNewLine
        sSql += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" + vbNewLine

        ' Only the WHERE line differs between the two modes. The columns, optional filters and
        ' ordering are the same.
        If bEntradas Then
            sSql += "WHERE    (CB.AREAG = 4 AND CB.TPTERC = 3 AND CB.TPOPER = 1) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        Else
            sSql += "WHERE    (CB.AREAG = 4 AND CB.TPTERC = 3 AND CB.TPOPER = 2) AND ( CB.NVIAS <> -1 ) " & vbNewLine
        End If

        sSql += "         AND  " & vbNewLine
        sSql += "         (LN.QUANT > 0 )  " & vbNewLine

        If artcod.Length > 0 Then
            sSql += "      AND (LN.ARTIGO LIKE @ARTCOD )  " & vbNewLine
        End If

        If artdescr.Length > 0 Then
            sSql += "      AND (LN.DESCR LIKE @ARTDESCR )  " & vbNewLine
        End If

        If sector.Length > 0 Then
            sSql += "      AND (CB.SECTOR =@SECTOR )  " & vbNewLine
        End If

        sSql += "ORDER BY CB.DATA DESC  " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' The bindings match the other stock lists, so the same three string arguments
                    ' must be non-Nothing.
                    da.SelectCommand.Parameters.AddWithValue("@ARTCOD", artcod)
                    da.SelectCommand.Parameters.AddWithValue("@ARTDESCR", artdescr)
                    da.SelectCommand.Parameters.AddWithValue("@SECTOR", sector)
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function


#End Region

#Region " Liquidacoes "

    ''' <summary>
    ''' Lists the DOCCCLIN rows whose TPDOCL, SERIEL, NUMDOCL and ANOL equal the given document.
    ''' Each row's own document key (TIPOD, SERIED, NUMD, ANO) is returned as TPDOC, SERIE, NNUMDOC
    ''' and ANO, together with VLPAGO and the document-type description.
    ''' </summary>
    Public Shared Function LinhasLiquidacoes(ByVal tpdoc As String, ByVal serie As String, ByVal numdoc As Integer, ByVal ano As Integer) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        sSql += "SELECT    " + vbNewLine
        sSql += "          TIPOD    AS TPDOC " + vbNewLine
        sSql += "         ,DESCR " + vbNewLine
        sSql += "         ,[NUMD]   AS NNUMDOC" + vbNewLine
        sSql += "         ,[SERIED] AS SERIE  " + vbNewLine
        sSql += "         ,[ANO] " + vbNewLine
        ' DOCKEY includes the year, e.g. TIPOD 'RC', SERIED 'A', NUMD 8 and ANO 3 give 'RC-A-8-3'.
        ' A NULL part makes the key NULL.
        sSql += "         ,[TIPOD] + '-' + SERIED + '-' + CONVERT(NVARCHAR(10),NUMD) + '-' + CONVERT(NVARCHAR(10),ANO) AS DOCKEY" + vbNewLine
        sSql += "         ,[VLPAGO] " + vbNewLine

        sSql += "FROM     [DOCCCLIN]  WITH (NOLOCK) " + vbNewLine
        ' Columns are unqualified across DOCCCLIN and TPDOC, so each name used must exist in only
        ' one of the two tables. The LEFT OUTER JOIN leaves DESCR as DBNull when TIPOD has no
        ' TPDOC row.
        sSql += "             LEFT OUTER JOIN TPDOC " + vbNewLine
        sSql += "                 On CODIGO=TIPOD " & vbNewLine

        ' ano and numdoc are Integers concatenated as literals, e.g. ano 3 and numdoc 57 give
        ' 'ANOL =3' and 'NUMDOCL=57'. The two strings are bound as parameters, with Nothing
        ' becoming ''.
        sSql += "WHERE    (ANOL =" & ano & " AND TPDOCL =@TPDOC AND NUMDOCL=" & numdoc.ToString() & " AND SERIEL=@SERIE) " & vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    ' No TOP, ordering or optional filters are applied, so every matching row is
                    ' returned in server order.
                    da.SelectCommand.Parameters.AddWithValue("@TPDOC", NotNull(tpdoc, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@SERIE", NotNull(serie, String.Empty))
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#Region " RastreabilidadeDocumento "

    ''' <summary>
    ''' Builds one T-SQL batch that follows origin references stored on document lines in both
    ''' directions from the given document. It returns every related document with a level: negative
    ''' for origins, 0 for the document itself and positive for destinations.
    ''' </summary>
    Public Shared Function RastreabilidadeDocumento(ByVal tpdoc As String, ByVal serie As String, ByVal numdoc As Integer, ByVal ano As Integer) As DataTable
        Dim oTabela As New DataTable
        Dim sSql As String = String.Empty

        ' Local variables hold the inputs. Assigning a tpdoc longer than 3 characters or a serie
        ' longer than 10 to these NVARCHAR variables silently cuts the value to that length.
        sSql += "DECLARE @IN_TPDOC	NVARCHAR(3)" + vbNewLine
        sSql += "DECLARE @IN_SERIE	NVARCHAR(10)" + vbNewLine
        sSql += "DECLARE @IN_ANO		INT" + vbNewLine
        sSql += "DECLARE @IN_NUMDOC	INT" + vbNewLine
        sSql += "DECLARE @DATADOC	DATETIME" + vbNewLine
        sSql += "DECLARE @DATAMAX	DATETIME" + vbNewLine
        sSql += "DECLARE @DATAMIN	DATETIME" + vbNewLine
        ' The strings arrive as @P_TPDOC and @P_SERIE and are copied into locals, while ano and
        ' numdoc are concatenated as integer literals.
        sSql += "SELECT  @IN_TPDOC	=@P_TPDOC " + vbNewLine
        sSql += "SELECT  @IN_SERIE	=@P_SERIE "
        sSql += "SELECT  @IN_ANO		= " & ano & vbNewLine
        sSql += "SELECT  @IN_NUMDOC	= " + numdoc.ToString() + vbNewLine
        ' @DATADOC is the base document's header date. If no header matches it stays NULL, every
        ' later date comparison is unknown, both walks find nothing, and only the level-0 row
        ' comes back with DBNull DATA.
        sSql += "SELECT  @DATADOC	= [DATA] FROM DOCGCCAB WHERE (TPDOC = @IN_TPDOC And NNUMDOC = @IN_NUMDOC And SERIE = @IN_SERIE And ANO = @IN_ANO)	" & vbNewLine
        ' The window is one year either side of the document date: origins must be dated between
        ' @DATAMIN and @DATADOC, and destinations between @DATADOC and @DATAMAX.
        sSql += "SELECT  @DATAMAX	= DATEADD (YEAR , 1 , @DATADOC ) " + vbNewLine
        sSql += "SELECT  @DATAMIN	= DATEADD (YEAR , -1 , @DATADOC ) " + vbNewLine
        ' The ';' lines end statements. T-SQL requires the statement before a WITH that starts a
        ' common table expression to be terminated this way.
        sSql += ";" + vbNewLine
        ' #PaiseFilhos collects (ANO, TPDOC, SERIE, NNUMDOC, NIVEL) rows from both walks. As a #
        ' table it belongs to this connection's session only.
        sSql += "CREATE TABLE #PaiseFilhos" + vbNewLine
        sSql += "	(" + vbNewLine
        sSql += "		[ANO]		[smallint] Not NULL," + vbNewLine
        sSql += "		[TPDOC]		[nvarchar](3) Not NULL," + vbNewLine
        sSql += "		[SERIE]		[nvarchar](10) Not NULL," + vbNewLine
        sSql += "		[NNUMDOC]	[int] Not NULL," + vbNewLine
        sSql += "		[NIVEL]		[smallint] Not NULL" + vbNewLine
        sSql += "	) " + vbNewLine
        sSql += ";" + vbNewLine
        sSql += "WITH Pais (ANO, TPDOC, SERIE, NUMDOC, NIVEL )AS" + vbNewLine
        sSql += "	(" + vbNewLine
        sSql += "		--- Ponto de Partida" + vbNewLine
        ' Anchor: each line of the base document that carries a full origin reference, with all
        ' four OR fields non-zero or non-empty, yields that origin at level -1.
        sSql += "		SELECT	L.ORANO, L.ORDOC , L.ORSERIE, L.ORNUM, -1 AS N -- Pai do documento base" + vbNewLine
        sSql += "		FROM	[DOCGCLIN] AS L" + vbNewLine
        sSql += "				INNER JOIN DOCGCCAB C" + vbNewLine
        sSql += "					ON L.TPDOCUM = C.TPDOC And L.SERIE = C.SERIE And L.ANO=C.ANO And L.NNUMDOC = C.NNUMDOC" + vbNewLine
        sSql += "		WHERE	(L.TPDOCUM = @IN_TPDOC And L.NNUMDOC = @IN_NUMDOC And L.SERIE = @IN_SERIE And L.ANO = @IN_ANO)	" + vbNewLine
        sSql += "				And" + vbNewLine
        sSql += "				(C.DATA<=@DATADOC And C.DATA >=@DATAMIN)" + vbNewLine
        sSql += "				And" + vbNewLine
        sSql += "				(L.ORANO<>0 And L.ORDOC<>'' AND L.ORSERIE<>'' AND L.ORNUM<>0) " + vbNewLine
        sSql += "		UNION ALL" + vbNewLine
        sSql += "		------- Avós e ..." + vbNewLine
        ' Recursive step: for each document already found, the origins on its own lines are added
        ' one level further back, so a grandparent lands at -2. The date test applies to the
        ' header of the document whose lines are being read. A chain deeper than SQL Server's
        ' default limit of 100 recursion levels ends the statement with an error.
        sSql += "		SELECT	L.ORANO, L.ORDOC , L.ORSERIE, L.ORNUM, P.NIVEL -1" + vbNewLine
        sSql += "		FROM	[DOCGCLIN] AS L" + vbNewLine
        sSql += "				INNER JOIN DOCGCCAB C" + vbNewLine
        sSql += "					ON L.TPDOCUM = C.TPDOC And L.SERIE = C.SERIE And L.ANO=C.ANO And L.NNUMDOC = C.NNUMDOC" + vbNewLine
        sSql += "				INNER JOIN Pais AS P" + vbNewLine
        sSql += "					ON L.ANO=P.ANO And  L.TPDOCUM=P.TPDOC And L.SERIE=P.SERIE And L.NNUMDOC=P.NUMDOC" + vbNewLine
        sSql += "		WHERE	(C.DATA<=@DATADOC And C.DATA >=@DATAMIN)" + vbNewLine
        sSql += "				And" + vbNewLine
        sSql += "				(L.ORANO<>0 And L.ORDOC<>'' AND L.ORSERIE<>'' AND L.ORNUM<>0)" + vbNewLine
        sSql += "	)" + vbNewLine
        sSql += "INSERT INTO #PaiseFilhos" + vbNewLine
        ' DISTINCT collapses the repeats that arise when several lines of one document share an
        ' origin, e.g. three lines from the same order give one -1 row. A document reached at two
        ' different levels keeps both rows.
        sSql += "SELECT	DISTINCT ANO, TPDOC, SERIE, NUMDOC, NIVEL" + vbNewLine
        sSql += "FROM	Pais" + vbNewLine
        sSql += ";" + vbNewLine
        sSql += "INSERT INTO #PaiseFilhos" + vbNewLine
        ' The base document is stored at level 0 whether or not it exists in DOCGCCAB.
        sSql += "SELECT @IN_ANO AS ANO, @IN_TPDOC AS TPDOCUM, @IN_SERIE AS SERIE, @IN_NUMDOC AS NNUMDOC, 0 AS Nivel" + vbNewLine
        sSql += ";" + vbNewLine

        sSql += ";" + vbNewLine
        ' Filhos has no column list, so its columns take the anchor's names, ANO, TPDOCUM, SERIE,
        ' NNUMDOC and N, which the recursive step and the final INSERT refer to.
        sSql += "WITH Filhos AS" + vbNewLine
        sSql += "	(" + vbNewLine
        sSql += "		--- Ponto de Partida" + vbNewLine
        ' Anchor: lines of other documents whose origin reference is the base document, at level
        ' 1, when their header date falls in the forward window.
        sSql += "		SELECT	L.ANO, L.TPDOCUM , L.SERIE, L.NNUMDOC, 1 AS N -- nível 1" + vbNewLine
        sSql += "		FROM	[DOCGCLIN] AS L" + vbNewLine
        sSql += "				INNER JOIN DOCGCCAB C" + vbNewLine
        sSql += "					ON L.TPDOCUM = C.TPDOC And L.SERIE = C.SERIE And L.ANO=C.ANO And L.NNUMDOC = C.NNUMDOC" + vbNewLine
        sSql += "		WHERE	(L.ORDOC = @IN_TPDOC And L.ORNUM = @IN_NUMDOC And L.ORSERIE = @IN_SERIE And L.ORANO = @IN_ANO)	" + vbNewLine
        sSql += "				And" + vbNewLine
        sSql += "				(C.DATA>=@DATADOC And C.DATA <=@DATAMAX)" + vbNewLine
        sSql += "		UNION ALL" + vbNewLine
        sSql += "		--- Filhos" + vbNewLine
        ' Each further step follows lines whose origin is a document found at the previous level
        ' and adds 1 to N, so a document made from a level-1 destination is at level 2.
        sSql += "		SELECT	L.ANO, L.TPDOCUM , L.SERIE, L.NNUMDOC, N +1" + vbNewLine
        sSql += "		FROM	[DOCGCLIN] AS L" + vbNewLine
        sSql += "				INNER JOIN DOCGCCAB C" + vbNewLine
        sSql += "					ON L.TPDOCUM = C.TPDOC And L.SERIE = C.SERIE And L.ANO=C.ANO And L.NNUMDOC = C.NNUMDOC" + vbNewLine
        sSql += "				INNER JOIN Filhos AS F" + vbNewLine
        sSql += "					ON L.ORANO=F.ANO And  L.ORDOC=F.TPDOCUM And L.ORSERIE=F.SERIE And  L.ORNUM=F.NNUMDOC" + vbNewLine
        sSql += "		WHERE	(C.DATA>=@DATADOC And C.DATA <=@DATAMAX)" + vbNewLine
        sSql += "	)" + vbNewLine
        sSql += "INSERT INTO #PaiseFilhos" + vbNewLine
        ' DISTINCT removes the per-line duplicates as in the origin walk, keeping one row per
        ' document and level.
        sSql += "SELECT	DISTINCT F.ANO, F.TPDOCUM ,F.SERIE, F.NNUMDOC , F.N " + vbNewLine
        sSql += "FROM	Filhos F" + vbNewLine
        sSql += ";" + vbNewLine
        ' Every collected row gets its header DATA and MBORI through a LEFT OUTER JOIN, so an
        ' origin with no header row still appears with DBNull values. REL labels the sign of the
        ' level, and ORDER BY NIVEL puts the farthest origin first and the farthest destination
        ' last.
        sSql += "SELECT		PF.* ,C.[DATA] ,C.MBORI" + vbNewLine
        sSql += "             ,CASE" + vbNewLine
        sSql += "                 WHEN NIVEL <0 THEN 'Origem'" + vbNewLine
        sSql += "                 WHEN NIVEL =0 THEN 'Proprio'" + vbNewLine
        sSql += "                 WHEN NIVEL >0 THEN 'Destino'" + vbNewLine
        sSql += "              END AS REL" + vbNewLine
        sSql += "FROM		#PaiseFilhos AS PF" + vbNewLine
        sSql += "			LEFT OUTER JOIN DOCGCCAB C" + vbNewLine
        sSql += "				ON PF.TPDOC = C.TPDOC And PF.SERIE = C.SERIE And PF.ANO=C.ANO And PF.NNUMDOC = C.NNUMDOC" + vbNewLine
        sSql += "ORDER BY	NIVEL" + vbNewLine
        sSql += ";" + vbNewLine
        ' The DROP runs only when the batch reaches it. After an earlier error the temporary table
        ' lasts as long as the session.
        sSql += "DROP TABLE #PaiseFilhos" + vbNewLine

        Try
            Using oConnection As SqlConnection = New SqlConnection(DbBuildConnectionString())
                oConnection.Open()
                Using da As New SqlDataAdapter(sSql, oConnection)
                    da.SelectCommand.Parameters.AddWithValue("@P_TPDOC", NotNull(tpdoc, String.Empty))
                    da.SelectCommand.Parameters.AddWithValue("@P_SERIE", NotNull(serie, String.Empty))
                    ' Variable assignments, CREATE, INSERT and DROP return no result set, so the
                    ' final SELECT is the only one Fill reads into oTabela.
                    da.Fill(oTabela)
                End Using
                oConnection.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oTabela
    End Function

#End Region

#End Region

#End Region

End Class

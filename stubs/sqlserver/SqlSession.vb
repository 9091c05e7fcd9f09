' Stand-in for SQL Server: the T-SQL engine. Runs the T-SQL of a batch on a SQLite database
' (Mono.Data.Sqlite), statement by statement, after translating it (TsqlTranslator.vb).
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>One per TDS connection: its own SQLite connection (temp tables) and the batch's variables.</summary>
Public Class SqlSession
    Friend Const DateFmt As String = "yyyy-MM-dd HH:mm:ss"
    Private ReadOnly mConn As SqliteConnection
    ''' <summary>Parameters and DECLAREd variables of the running batch ("@NAME" upper case), with declared types.</summary>
    Friend ReadOnly Vars As New Dictionary(Of String, Object)
    Friend ReadOnly VarTypes As New Dictionary(Of String, String)

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(FnAdd))
        SqliteFunction.RegisterFunction(GetType(FnDate))
        SqliteFunction.RegisterFunction(GetType(FnDateAdd))
    End Sub

    Public Sub New(ByVal sDataFile As String)
        mConn = New SqliteConnection("Data Source=" & sDataFile)
        mConn.Open()
    End Sub

    Public Sub Close()
        mConn.Close()
    End Sub

    ''' <summary>When the file is missing, creates it from CondVnd.sql, schema.sql and demo.sql beside the exe.</summary>
    Public Shared Sub CreateDatabase(ByVal sDataFile As String)
        If File.Exists(sDataFile) Then Return
        Dim oSes As New SqlSession(sDataFile)
        Try
            oSes.Raw("BEGIN")
            For Each sName In {"CondVnd.sql", "schema.sql", "demo.sql"}
                Dim sText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sName))
                For Each sPart In Regex.Split(sText, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    oSes.Execute(sPart, Nothing)
                Next
            Next
            oSes.Raw("COMMIT")
            oSes.Close()
        Catch
            oSes.Close()
            SqliteConnection.ClearAllPools()
            File.Delete(sDataFile)
            Throw
        End Try
    End Sub

    Private Sub Raw(ByVal sSql As String)
        Using cmd As New SqliteCommand(sSql, mConn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Execute(ByVal sSql As String, ByVal oParams As Dictionary(Of String, Object)) As List(Of SqlResult)
        Dim oRes As New List(Of SqlResult)
        Vars.Clear() : VarTypes.Clear()
        If oParams IsNot Nothing Then
            For Each kv In oParams
                Vars(If(kv.Key.StartsWith("@"), "", "@") & kv.Key.ToUpperInvariant()) = kv.Value
            Next
        End If
        Dim tr As New TsqlTranslator(Me)
        For Each st In TsqlTranslator.SplitStatements(TsqlTranslator.Parse(sSql))
            Dim w0 = st(0).U
            ' SET options, NOCOUNT ON among them, change nothing here, so each statement still
            ' reports its rows-affected count, where SQL Server stops sending those counts after
            ' SET NOCOUNT ON.
            If w0 = "DECLARE" Then
                tr.DeclareVars(st)
            ElseIf w0 = "SET" AndAlso st.Count > 1 AndAlso st(1).K = "v"c Then
                Assign(tr, st.GetRange(1, st.Count - 1), New List(Of Nd))
            ElseIf w0 = "SET" Then
                ' SET NOCOUNT ON and other session options: nothing to do
            ElseIf w0 = "SELECT" AndAlso st.Count > 2 AndAlso st(1).K = "v"c AndAlso st(2).T = "=" Then
                Dim iFrom = st.FindIndex(Function(n) n.U = "FROM")
                If iFrom < 0 Then iFrom = st.Count
                Assign(tr, st.GetRange(1, iFrom - 1), st.GetRange(iFrom, st.Count - iFrom))
            Else
                oRes.Add(Run(tr.Translate(st), tr.Used, w0 = "CREATE" OrElse w0 = "DROP"))
            End If
        Next
        Return oRes
    End Function

    ''' <summary>SELECT @a = x, @b = y [FROM ...] / SET @a = x: the last row's values go to the variables.</summary>
    Private Sub Assign(ByVal tr As TsqlTranslator, ByVal oItems As List(Of Nd), ByVal oRest As List(Of Nd))
        Dim names As New List(Of String), exprs As New List(Of String)
        tr.Used.Clear()
        For Each it In TsqlTranslator.SplitCommas(oItems)
            If it.Count < 3 OrElse it(0).K <> "v"c OrElse it(1).T <> "=" Then Throw New SqlEngineException(102, "Incorrect syntax near '='.")
            tr.CheckVar(it(0).T)
            names.Add(it(0).T)
            exprs.Add(tr.Expr(it.GetRange(2, it.Count - 2)))
        Next
        Dim r = Run("SELECT " & String.Join(", ", exprs) & " " & tr.Expr(oRest), tr.Used, False)
        If r.Rows.Count = 0 Then Return
        Dim row = r.Rows(r.Rows.Count - 1)
        For i = 0 To names.Count - 1
            Dim sType As String = Nothing
            Vars(names(i)) = If(VarTypes.TryGetValue(names(i), sType), ToVarType(row(i), sType), row(i))
        Next
    End Sub

    Private Shared Function ToVarType(ByVal v As Object, ByVal sType As String) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If sType.Contains("DATE") Then Return If(TypeOf v Is DateTime, v, ParseDate(v.ToString()))
        ' Every integer type is kept as a 64-bit value with no range check, and BIT keeps the
        ' number itself, where SQL Server raises an overflow error for a value too large for INT
        ' and stores 1 for any non-zero BIT.
        If sType.Contains("INT") OrElse sType = "BIT" Then Return Convert.ToInt64(v, CultureInfo.InvariantCulture)
        ' Character variables keep the whole value, where SQL Server silently cuts it to the
        ' declared length.
        If sType.Contains("CHAR") Then Return Convert.ToString(v, CultureInfo.InvariantCulture)
        ' DECIMAL and MONEY variables become Double, losing the exact decimal value SQL Server
        ' keeps.
        Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Runs one SQLite statement with the variables it names; a result set or a rows-affected count.</summary>
    Private Function Run(ByVal sSql As String, ByVal oUsed As HashSet(Of String), ByVal bNoCount As Boolean) As SqlResult
        Dim r As New SqlResult
        Try
            Using cmd As New SqliteCommand(sSql, mConn)
                For Each sName In oUsed
                    cmd.Parameters.Add(New SqliteParameter(sName, ToDb(Vars(sName))))
                Next
                Using rd = cmd.ExecuteReader()
                    If rd.FieldCount = 0 Then
                        rd.Close()
                        r.RowsAffected = If(bNoCount, -1, rd.RecordsAffected)
                        Return r
                    End If
                    Dim n = rd.FieldCount, decl(n - 1) As String
                    For i = 0 To n - 1
                        decl(i) = rd.GetDataTypeName(i)
                    Next
                    While rd.Read()
                        Dim row(n - 1) As Object
                        For i = 0 To n - 1
                            row(i) = If(rd.IsDBNull(i), DBNull.Value, RawValue(rd, i))
                        Next
                        r.Rows.Add(row)
                    End While
                    r.Columns = New List(Of SqlColumn)
                    For i = 0 To n - 1
                        r.Columns.Add(MakeColumn(rd.GetName(i), decl(i), r.Rows, i))
                    Next
                    r.RowsAffected = r.Rows.Count
                End Using
            End Using
        Catch ex As SqliteException
            Throw MapError(ex, sSql)
        End Try
        Return r
    End Function

    ''' <summary>A column's value; as text when it does not fit its declared type.</summary>
    Private Shared Function RawValue(ByVal rd As SqliteDataReader, ByVal i As Integer) As Object
        Try
            Return rd.GetValue(i)
        Catch
            Return rd.GetString(i)
        End Try
    End Function

    ''' <summary>Column type from the declared type of its source column, else from its values; values converted to it.</summary>
    Private Shared Function MakeColumn(ByVal sName As String, ByVal sDecl As String, ByVal oRows As List(Of Object()), ByVal i As Integer) As SqlColumn
        Dim c As New SqlColumn With {.Name = sName, .SqlType = "nvarchar", .Size = 4000}
        Dim d = sDecl.ToLowerInvariant(), m = Regex.Match(d, "\((\d+)(?:\s*,\s*(\d+))?\)")
        If d = "" Then
            Dim bInt = False, bReal = False, bText = False, bBig = False, bDate = True
            For Each row In oRows
                Dim v = row(i)
                If TypeOf v Is String Then
                    bText = True
                    bDate = bDate AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")
                ElseIf TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single Then
                    bReal = True
                ElseIf TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
                    bInt = True
                    If CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue Then bBig = True
                End If
            Next
            If bText AndAlso bDate AndAlso Not bInt AndAlso Not bReal Then
                c.SqlType = "datetime"      ' CONVERT(DATETIME, ...), DATEADD: dates in their stored text form
            ElseIf Not bText AndAlso bReal Then
                c.SqlType = "float"
            ElseIf Not bText AndAlso bInt Then
                c.SqlType = If(bBig, "bigint", "int")
            End If
        ElseIf d.Contains("bigint") Then
            c.SqlType = "bigint"
        ElseIf d.Contains("int") Then
            c.SqlType = "int"
        ElseIf d = "bit" Then
            c.SqlType = "bit"
        ElseIf d.Contains("date") OrElse d.Contains("time") Then
            c.SqlType = "datetime"
        ElseIf d.Contains("dec") OrElse d.Contains("num") OrElse d.Contains("money") Then
            c.SqlType = "decimal" : c.Precision = 18 : c.Scale = 0
            If m.Success Then c.Precision = CInt(m.Groups(1).Value) : c.Scale = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
        ElseIf d.Contains("float") OrElse d.Contains("real") OrElse d.Contains("double") Then
            c.SqlType = "float"
        ElseIf m.Success Then
            c.Size = CInt(m.Groups(1).Value)
        End If
        If c.SqlType = "nvarchar" AndAlso oRows.Any(Function(r) Not IsDBNull(r(i)) AndAlso r(i).ToString().Length > 4000) Then c.Size = -1
        For Each row In oRows
            If IsDBNull(row(i)) Then Continue For
            Dim v = row(i)
            Select Case c.SqlType
                Case "int" : row(i) = Convert.ToInt32(v, CultureInfo.InvariantCulture)
                Case "bigint" : row(i) = Convert.ToInt64(v, CultureInfo.InvariantCulture)
                Case "bit" : row(i) = Convert.ToInt64(v, CultureInfo.InvariantCulture) <> 0
                Case "float" : row(i) = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Case "decimal" : row(i) = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                Case "datetime" : row(i) = If(TypeOf v Is DateTime, v, ParseDate(v.ToString()))
                Case Else : row(i) = Convert.ToString(v, CultureInfo.InvariantCulture)
            End Select
        Next
        Return c
    End Function

    Private Shared Function ToDb(ByVal v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        ' Dates reach SQLite as text to the second, so milliseconds are dropped, where SQL
        ' Server's datetime keeps them to about 3 ms.
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFmt, CultureInfo.InvariantCulture)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
        Return v
    End Function

    ''' <summary>Dates as T-SQL takes them (year first: ISO, style 102 "yyyy.MM.dd", "yyyyMMdd"), optionally with a time.</summary>
    Friend Shared Function ParseDate(ByVal s As String) As Object
        Dim m = Regex.Match(s.Trim(), "^(\d{4})[-./]?(\d{2})[-./]?(\d{2})(?:[ T](\d{1,2}):(\d{2})(?::(\d{2})(?:\.\d+)?)?)?$")
        If Not m.Success Then Return Nothing
        Dim g = Function(k As Integer) If(m.Groups(k).Success, CInt(m.Groups(k).Value), 0)
        Try
            Return New DateTime(g(1), g(2), g(3), g(4), g(5), g(6))
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function MapError(ByVal ex As SqliteException, ByVal sSql As String) As SqlEngineException
        Dim s = ex.Message, m As Match
        m = Regex.Match(s, "no such table: (?:\w+\.)?(\S+)")
        If m.Success Then Return New SqlEngineException(208, "Invalid object name '" & m.Groups(1).Value.Trim(""""c) & "'.")
        m = Regex.Match(s, "no such column: (\S+)")
        If m.Success Then Return New SqlEngineException(207, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(s, "ambiguous column name: (\S+)")
        If m.Success Then Return New SqlEngineException(209, "Ambiguous column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(s, "near ""([^""]*)"": syntax error")
        If m.Success Then Return New SqlEngineException(102, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        m = Regex.Match(s, "table (\S+) already exists")
        If m.Success Then Return New SqlEngineException(2714, "There is already an object named '" & m.Groups(1).Value.Trim(""""c) & "' in the database.")
        ' Any other SQLite failure becomes number 50000 with SQLite's message and the statement,
        ' where SQL Server reports its own error number.
        Return New SqlEngineException(50000, s.Replace(vbLf, " ").Trim() & " [" & sSql & "]")
    End Function
End Class

''' <summary>T-SQL "+": concatenation when both operands are strings, else numeric addition.</summary>
<SqliteFunction(Name:="tsql_add", Arguments:=2, FuncType:=FunctionType.Scalar)>
Friend Class FnAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim a = args(0), b = args(1), x, y As Double
        If a Is Nothing OrElse b Is Nothing OrElse IsDBNull(a) OrElse IsDBNull(b) Then Return DBNull.Value
        If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
        If TypeOf a Is Long AndAlso TypeOf b Is Long Then Return CLng(a) + CLng(b)
        If Not Double.TryParse(a.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, x) OrElse
           Not Double.TryParse(b.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then Return DBNull.Value
        Return x + y
    End Function
End Class

''' <summary>CONVERT(DATETIME, x[, style]): the stored text form of a date, or NULL.</summary>
<SqliteFunction(Name:="tsql_dt", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class FnDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim d = If(args(0) Is Nothing OrElse IsDBNull(args(0)), Nothing, SqlSession.ParseDate(args(0).ToString()))
        ' Text that is not a year-first date gives NULL here, where SQL Server's CONVERT raises a
        ' conversion error.
        Return If(d Is Nothing, DBNull.Value, CDate(d).ToString(SqlSession.DateFmt, CultureInfo.InvariantCulture))
    End Function
End Class

''' <summary>DATEADD(part, n, date).</summary>
<SqliteFunction(Name:="tsql_dateadd", Arguments:=3, FuncType:=FunctionType.Scalar)>
Friend Class FnDateAdd
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(1)) OrElse IsDBNull(args(2)) Then Return DBNull.Value
        Dim o = SqlSession.ParseDate(args(2).ToString()), n = Convert.ToInt32(args(1))
        If o Is Nothing Then Return DBNull.Value
        Dim d = CDate(o)
        Select Case args(0).ToString().ToUpperInvariant()
            Case "YEAR", "YY", "YYYY" : d = d.AddYears(n)
            Case "MONTH", "MM", "M" : d = d.AddMonths(n)
            Case "DAY", "DD", "D" : d = d.AddDays(n)
            Case "HOUR", "HH" : d = d.AddHours(n)
            Case "MINUTE", "MI", "N" : d = d.AddMinutes(n)
            ' Any other part, such as WEEK or QUARTER, adds seconds here, where SQL Server adds
            ' that unit.
            Case Else : d = d.AddSeconds(n)
        End Select
        Return d.ToString(SqlSession.DateFmt, CultureInfo.InvariantCulture)
    End Function
End Class

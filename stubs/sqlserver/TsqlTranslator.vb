' Stand-in for SQL Server: turns the T-SQL that HelpDb sends into SQLite SQL ([names], WITH (NOLOCK),
' TOP, CONVERT/CAST, ISNULL, DATEADD, "+" on strings, #temp tables, IDENTITY, recursive WITH).
Imports System.Text

''' <summary>A token, or a parenthesised group (K "g", Kids), or translated text (K "x").
''' K: w word or name, s string, n number, v variable, o operator, g group, x text.</summary>
Friend Class Nd
    Public K As Char
    Public T As String
    Public U As String = ""
    Public Kids As List(Of Nd)
End Class

Friend Class TsqlTranslator
    Private Shared ReadOnly Keywords As New HashSet(Of String)(("SELECT FROM WHERE AND OR NOT AS ON JOIN INNER LEFT RIGHT OUTER FULL CROSS " &
        "WHEN THEN ELSE END CASE IS LIKE IN BETWEEN ORDER GROUP BY HAVING UNION ALL DISTINCT TOP INTO VALUES SET ASC DESC " &
        "INSERT UPDATE DELETE WITH EXISTS ESCAPE COLLATE TABLE CREATE DROP DECLARE PRIMARY KEY DEFAULT REFERENCES").Split(" "c))
    Private ReadOnly mSes As SqlSession
    ''' <summary>Variables named by the statement being translated (bound as SQLite parameters).</summary>
    Public ReadOnly Used As New HashSet(Of String)

    Public Sub New(ByVal oSes As SqlSession)
        mSes = oSes
    End Sub

#Region " Tokens and statements "

    Private Shared Function At(ByVal s As String, ByVal i As Integer) As Char
        Return If(i < s.Length, s(i), ChrW(0))
    End Function

    Private Shared Function IsW(ByVal c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c
    End Function

    ''' <summary>A name part as SQLite takes it: plain words stay, others are double-quoted; #temp names quoted.</summary>
    Private Shared Function NamePart(ByVal s As String, ByVal bQuoted As Boolean) As String
        If s.StartsWith("#") OrElse (bQuoted AndAlso (Not System.Text.RegularExpressions.Regex.IsMatch(s, "^[A-Za-z_][A-Za-z0-9_]*$") OrElse Keywords.Contains(s.ToUpperInvariant()))) Then
            Return """" & s.Replace("""", """""") & """"
        End If
        Return s
    End Function

    ''' <summary>Tokens of a batch, with parenthesised groups nested.</summary>
    Public Shared Function Parse(ByVal s As String) As List(Of Nd)
        Dim stack As New Stack(Of List(Of Nd)), L As New List(Of Nd), i = 0
        While i < s.Length
            Dim c = s(i), j As Integer
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso At(s, i + 1) = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso At(s, i + 1) = "*"c Then
                j = s.IndexOf("*/", i + 2) : i = If(j < 0, s.Length, j + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso At(s, i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                j = i + 1
                Do
                    j = s.IndexOf("'"c, j)
                    If j < 0 Then Throw New SqlEngineException(105, "Unclosed quotation mark after the character string '" & s.Substring(i + 1) & "'.")
                    If At(s, j + 1) = "'"c Then j += 2 Else Exit Do
                Loop
                L.Add(New Nd With {.K = "s"c, .T = s.Substring(i, j - i + 1)})
                i = j + 1
            ElseIf c = "@"c Then
                j = i + 1
                While j < s.Length AndAlso IsW(s(j)) : j += 1 : End While
                L.Add(New Nd With {.K = "v"c, .T = s.Substring(i, j - i).ToUpperInvariant()})
                i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(At(s, i + 1))) Then
                j = i
                While Char.IsDigit(At(s, j)) OrElse At(s, j) = "."c : j += 1 : End While
                If (At(s, j) = "e"c OrElse At(s, j) = "E"c) AndAlso (Char.IsDigit(At(s, j + 1)) OrElse ((At(s, j + 1) = "-"c OrElse At(s, j + 1) = "+"c) AndAlso Char.IsDigit(At(s, j + 2)))) Then
                    j += 2
                    While Char.IsDigit(At(s, j)) : j += 1 : End While
                End If
                L.Add(New Nd With {.K = "n"c, .T = s.Substring(i, j - i)})
                i = j
            ElseIf IsW(c) OrElse c = "["c OrElse c = """"c Then
                Dim sb As New StringBuilder
                Do
                    Dim sPart As String, bQ = True
                    If s(i) = "["c OrElse s(i) = """"c Then
                        j = s.IndexOf(If(s(i) = "["c, "]"c, """"c), i + 1)
                        If j < 0 Then Throw New SqlEngineException(105, "Unclosed quotation mark after the character string '" & s.Substring(i + 1) & "'.")
                        sPart = s.Substring(i + 1, j - i - 1) : i = j + 1
                    ElseIf s(i) = "*"c Then
                        sPart = "*" : i += 1 : bQ = False
                    Else
                        j = i
                        While j < s.Length AndAlso IsW(s(j)) : j += 1 : End While
                        sPart = s.Substring(i, j - i) : i = j : bQ = False
                    End If
                    If sb.Length = 0 AndAlso sPart.ToUpperInvariant() = "DBO" AndAlso At(s, i) = "."c Then
                        i += 1 : Continue Do     ' [dbo].[X] is X
                    End If
                    sb.Append(If(sPart = "*", "*", NamePart(sPart, bQ)))
                    If At(s, i) = "."c AndAlso (IsW(At(s, i + 1)) OrElse "[""*".Contains(At(s, i + 1))) Then sb.Append(".") : i += 1 Else Exit Do
                Loop
                L.Add(New Nd With {.K = "w"c, .T = sb.ToString(), .U = sb.ToString().ToUpperInvariant()})
            ElseIf c = "("c Then
                stack.Push(L) : L = New List(Of Nd) : i += 1
            ElseIf c = ")"c Then
                If stack.Count = 0 Then Throw New SqlEngineException(102, "Incorrect syntax near ')'.")
                Dim g As New Nd With {.K = "g"c, .T = "()", .Kids = L}
                L = stack.Pop() : L.Add(g) : i += 1
            Else
                Dim s2 = s.Substring(i, Math.Min(2, s.Length - i))
                If s2 = "<>" OrElse s2 = "!=" OrElse s2 = "<=" OrElse s2 = ">=" Then
                    L.Add(New Nd With {.K = "o"c, .T = If(s2 = "!=", "<>", s2)}) : i += 2
                Else
                    L.Add(New Nd With {.K = "o"c, .T = c.ToString()}) : i += 1
                End If
            End If
        End While
        If stack.Count > 0 Then Throw New SqlEngineException(102, "Incorrect syntax near '('.")
        Return L
    End Function

    ''' <summary>Statements of a batch: split at ";" and at each keyword that starts a statement.</summary>
    Public Shared Function SplitStatements(ByVal L As List(Of Nd)) As List(Of List(Of Nd))
        Dim res As New List(Of List(Of Nd)), cur As New List(Of Nd), bPending = False
        For i = 0 To L.Count - 1
            Dim n = L(i), w = If(n.K = "w"c, n.U, ""), bStart = False
            If n.T = ";" Then
                If cur.Count > 0 Then res.Add(cur)
                cur = New List(Of Nd) : bPending = False : Continue For
            End If
            Select Case w
                Case "DECLARE", "CREATE", "DROP"
                    bStart = True
                Case "SET"
                    bStart = cur.Count = 0 OrElse cur(0).U <> "UPDATE"
                Case "WITH"
                    bStart = i + 1 < L.Count AndAlso L(i + 1).K <> "g"c
                Case "SELECT", "INSERT", "UPDATE", "DELETE"
                    Dim prev = If(cur.Count > 0, cur(cur.Count - 1).U, "")
                    If bPending Then
                        bPending = (w = "INSERT")
                    ElseIf prev <> "UNION" AndAlso prev <> "ALL" AndAlso prev <> "EXCEPT" AndAlso prev <> "INTERSECT" Then
                        bStart = True
                    End If
                Case "VALUES"
                    bPending = False
            End Select
            If bStart Then
                If cur.Count > 0 Then res.Add(cur)
                cur = New List(Of Nd)
                bPending = (w = "WITH" OrElse w = "INSERT")
            End If
            cur.Add(n)
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    Public Shared Function SplitCommas(ByVal L As List(Of Nd)) As List(Of List(Of Nd))
        Dim res As New List(Of List(Of Nd)) From {New List(Of Nd)}
        For Each n In L
            If n.K = "o"c AndAlso n.T = "," Then res.Add(New List(Of Nd)) Else res(res.Count - 1).Add(n)
        Next
        Return res
    End Function

#End Region

#Region " Statements "

    ''' <summary>DECLARE @a type [= value], ...</summary>
    Public Sub DeclareVars(ByVal st As List(Of Nd))
        For Each it In SplitCommas(st.GetRange(1, st.Count - 1))
            If it.Count < 2 OrElse it(0).K <> "v"c Then Throw New SqlEngineException(102, "Incorrect syntax near 'DECLARE'.")
            Dim k = If(it(1).U = "AS", 2, 1)
            mSes.VarTypes(it(0).T) = it(k).U
            mSes.Vars(it(0).T) = DBNull.Value
        Next
    End Sub

    Public Sub CheckVar(ByVal sName As String)
        If Not mSes.Vars.ContainsKey(sName) Then Throw New SqlEngineException(137, "Must declare the scalar variable """ & sName & """.")
    End Sub

    ''' <summary>One statement as SQLite SQL.</summary>
    Public Function Translate(ByVal st As List(Of Nd)) As String
        Used.Clear()
        Dim w0 = st(0).U
        If w0 = "CREATE" AndAlso st.Count > 3 AndAlso st(1).U = "TABLE" AndAlso st(3).K = "g"c Then Return CreateTable(st(2).T, st(3).Kids)
        Dim L As New List(Of Nd)(st), sLimit = ""
        ' Only the first TOP at the statement's top level is taken, and its LIMIT is appended to
        ' the end of the whole statement. SQL Server applies TOP to the SELECT it belongs to.
        Dim iTop = L.FindIndex(Function(n) n.U = "TOP")
        If iTop >= 0 AndAlso iTop + 1 < L.Count Then
            sLimit = " LIMIT " & If(L(iTop + 1).K = "g"c, Expr(L(iTop + 1).Kids), L(iTop + 1).T)
            L.RemoveRange(iTop, 2)
        End If
        ' plain column items of the select list get their name as alias, so ORDER BY finds them as SQL Server does
        Dim iSel = L.FindIndex(Function(n) n.U = "SELECT")
        If iSel >= 0 Then
            Dim k = iSel + If(iSel + 1 < L.Count AndAlso L(iSel + 1).U = "DISTINCT", 2, 1), iStart = k
            While k <= L.Count
                If k = L.Count OrElse L(k).U = "FROM" OrElse L(k).T = "," Then
                    If k - iStart = 1 AndAlso L(iStart).K = "w"c AndAlso Not L(iStart).T.EndsWith("*") AndAlso Not Keywords.Contains(L(iStart).U) Then
                        L.Insert(k, X("AS " & L(iStart).T.Substring(L(iStart).T.LastIndexOf(".") + 1))) : k += 1
                    End If
                    If k = L.Count OrElse L(k).U = "FROM" Then Exit While
                    iStart = k + 1
                End If
                k += 1
            End While
        End If
        If w0 = "WITH" Then L(0) = New Nd With {.K = "x"c, .T = "WITH RECURSIVE"}
        If w0 = "DELETE" AndAlso L.Count > 1 AndAlso L(1).U <> "FROM" Then L.Insert(1, New Nd With {.K = "w"c, .T = "FROM", .U = "FROM"})
        Return Expr(L) & sLimit
    End Function

    ''' <summary>CREATE TABLE: #name is a TEMP table; int IDENTITY is SQLite's autoincrement rowid; texts compare case-insensitively.</summary>
    Private Function CreateTable(ByVal sName As String, ByVal oDefs As List(Of Nd)) As String
        Dim cols As New List(Of String)
        For Each d In SplitCommas(oDefs)
            d.RemoveAll(Function(n) n.U = "CLUSTERED" OrElse n.U = "NONCLUSTERED")
            If d.Count < 2 OrElse {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(d(0).U) Then
                cols.Add(Expr(d)) : Continue For
            End If
            Dim sType = d(1).T, k = 2
            ' The length becomes part of the SQLite type name but SQLite does not enforce it. SQL
            ' Server rejects longer values with a truncation error.
            If k < d.Count AndAlso d(k).K = "g"c Then sType &= "(" & Expr(d(k).Kids) & ")" : k += 1
            Dim rest = d.GetRange(k, d.Count - k)
            Dim iId = rest.FindIndex(Function(n) n.U = "IDENTITY")
            If iId >= 0 Then
                ' The IDENTITY(seed, increment) group is dropped, so SQLite numbers rows from 1 in
                ' steps of 1 whatever seed and increment were given. SQL Server uses the ones
                ' given.
                rest.RemoveRange(iId, If(iId + 1 < rest.Count AndAlso rest(iId + 1).K = "g"c, 2, 1))
                Dim iPk = rest.FindIndex(Function(n) n.U = "PRIMARY")
                If iPk >= 0 Then rest.RemoveRange(iPk, 2)
                sType = "INTEGER PRIMARY KEY AUTOINCREMENT"
            ElseIf d(1).U.Contains("CHAR") OrElse d(1).U.Contains("TEXT") Then
                ' SQLite's NOCASE folds only ASCII letters, so accented letters still compare
                ' case-sensitively. The case-insensitive collation that SQL Server reports folds
                ' them too.
                sType &= " COLLATE NOCASE"
            End If
            cols.Add(d(0).T & " " & sType & " " & Expr(rest))
        Next
        Return "CREATE " & If(sName.StartsWith("""#"), "TEMP ", "") & "TABLE " & sName & " (" & String.Join(", ", cols) & ")"
    End Function

#End Region

#Region " Expressions "

    Private Shared Function X(ByVal s As String) As Nd
        Return New Nd With {.K = "x"c, .T = s}
    End Function

    Private Shared Function IsTerm(ByVal n As Nd) As Boolean
        Return n.K = "s"c OrElse n.K = "n"c OrElse n.K = "v"c OrElse n.K = "x"c OrElse (n.K = "w"c AndAlso Not Keywords.Contains(n.U))
    End Function

    Private Shared Function StartsTerm(ByVal A As List(Of Nd), ByVal k As Integer) As Boolean
        If k >= A.Count Then Return False
        If A(k).K = "o"c AndAlso (A(k).T = "-" OrElse A(k).T = "+") Then Return StartsTerm(A, k + 1)
        Return IsTerm(A(k))
    End Function

    ''' <summary>A term with its * / % factors (and unary signs); j moves past it.</summary>
    Private Shared Function ReadMul(ByVal A As List(Of Nd), ByRef j As Integer) As String
        Dim sb As New StringBuilder
        Do
            While A(j).K = "o"c : sb.Append(A(j).T) : j += 1 : End While
            sb.Append(A(j).T) : j += 1
            If j + 1 < A.Count AndAlso A(j).K = "o"c AndAlso "*/%".Contains(A(j).T) AndAlso StartsTerm(A, j + 1) Then
                sb.Append(" " & A(j).T & " ") : j += 1
            Else
                Return sb.ToString()
            End If
        Loop
    End Function

    ''' <summary>An expression list (select list, condition, ...) as SQLite text.</summary>
    Public Function Expr(ByVal L As List(Of Nd)) As String
        Dim A As New List(Of Nd), i = 0
        While i < L.Count
            Dim n = L(i), bGrp = i + 1 < L.Count AndAlso L(i + 1).K = "g"c
            If n.U = "WITH" AndAlso bGrp Then
                ' Every WITH directly followed by a parenthesised group is dropped along with the
                ' group, so table hints have no effect here. SQL Server applies the locking they
                ' ask for.
                i += 2                                               ' table hint WITH (NOLOCK)
            ElseIf n.K = "g"c Then
                A.Add(X("(" & Expr(n.Kids) & ")")) : i += 1
            ElseIf n.K = "w"c AndAlso bGrp AndAlso Not Keywords.Contains(n.U) Then
                A.Add(X(Func(n, L(i + 1).Kids))) : i += 2
            ElseIf n.U = "CASE" Then
                Dim iDepth = 0, j = i
                Do
                    If L(j).U = "CASE" Then iDepth += 1
                    If L(j).U = "END" Then iDepth -= 1
                    If iDepth = 0 Then Exit Do
                    j += 1
                    If j >= L.Count Then Throw New SqlEngineException(102, "Incorrect syntax near 'CASE'.")
                Loop
                A.Add(X("CASE " & Expr(L.GetRange(i + 1, j - i - 1)) & " END")) : i = j + 1
            Else
                If n.K = "v"c Then CheckVar(n.T) : Used.Add(n.T)
                A.Add(n) : i += 1
            End If
        End While
        ' "+" chains: tsql_add decides between concatenation and addition by the operands' values
        Dim out As New List(Of String)
        i = 0
        While i < A.Count
            If Not StartsTerm(A, i) Then out.Add(A(i).T) : i += 1 : Continue While
            Dim sAcc = ReadMul(A, i)
            While i + 1 < A.Count AndAlso A(i).K = "o"c AndAlso (A(i).T = "+" OrElse A(i).T = "-") AndAlso StartsTerm(A, i + 1)
                Dim sOp = A(i).T : i += 1
                Dim sNext = ReadMul(A, i)
                sAcc = If(sOp = "+", "tsql_add(" & sAcc & ", " & sNext & ")", sAcc & " - " & sNext)
            End While
            out.Add(sAcc)
        End While
        Return String.Join(" ", out)
    End Function

    ''' <summary>A function call; CONVERT, CAST, ISNULL and DATEADD become their SQLite forms.</summary>
    Private Function Func(ByVal n As Nd, ByVal args As List(Of Nd)) As String
        Dim p = SplitCommas(args)
        Select Case n.U
            Case "CONVERT"
                ' A third CONVERT argument, the style, is ignored. SQL Server uses it to choose
                ' date and number formats.
                If p.Count >= 2 Then Return CastTo(p(0), Expr(p(1)))
            Case "CAST"
                Dim k = args.FindLastIndex(Function(a) a.U = "AS")
                If k > 0 Then Return CastTo(args.GetRange(k + 1, args.Count - k - 1), Expr(args.GetRange(0, k)))
            Case "ISNULL"
                ' SQLite's IFNULL keeps the type of whichever argument it returns. SQL Server's
                ' ISNULL converts the result to the first argument's type, which can truncate a
                ' longer replacement string.
                Return "IFNULL(" & Expr(args) & ")"
            Case "DATEADD"
                If p.Count = 3 Then Return "tsql_dateadd('" & p(0)(0).T & "', " & Expr(p(1)) & ", " & Expr(p(2)) & ")"
        End Select
        Return n.T & "(" & Expr(args) & ")"
    End Function

    Private Function CastTo(ByVal oType As List(Of Nd), ByVal sValue As String) As String
        Dim t = oType(0).U
        If t.Contains("DATE") Then Return "tsql_dt(" & sValue & ")"
        If t.Contains("CHAR") OrElse t.Contains("TEXT") Then
            If oType.Count > 1 AndAlso oType(1).K = "g"c AndAlso oType(1).Kids(0).K = "n"c Then
                Return "substr(CAST(" & sValue & " AS TEXT), 1, " & oType(1).Kids(0).T & ")"
            End If
            Return "CAST(" & sValue & " AS TEXT)"
        End If
        ' DECIMAL, NUMERIC and MONEY targets become REAL, a floating-point value. SQL Server keeps
        ' them as exact decimals.
        Return "CAST(" & sValue & If(t.Contains("INT") OrElse t = "BIT", " AS INTEGER)", " AS REAL)")
    End Function

#End Region

End Class

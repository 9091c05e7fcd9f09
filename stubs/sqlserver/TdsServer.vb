' Stand-in for SQL Server: its network side, the TDS 7.4 protocol (without encryption) as Mono's
' System.Data.SqlClient speaks it. One TdsServer serves one client connection; SqlSession runs the T-SQL.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets

Public Class TdsServer
    Public Shared User As String, Password As String, Database As String, DataFile As String
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' Latin1_General_CI_AS, code page 1252
    Private Shared ReadOnly Day0 As New DateTime(1900, 1, 1)
    Private ReadOnly oClient As TcpClient
    Private ReadOnly oNet As NetworkStream
    Private oSession As SqlSession
    Private iPacketSize As Integer = 4096
    ' request being parsed
    Private b As Byte(), p As Integer

    Public Sub New(ByVal client As TcpClient)
        oClient = client
        oNet = client.GetStream()
    End Sub

    ''' <summary>Serves the connection until the client closes it or its login is refused.</summary>
    Public Sub Run()
        Try
            Do
                Dim iType As Integer = ReadMessage()
                If iType < 0 Then Exit Do
                Select Case iType
                    Case &H12 : SendPreLogin()
                    Case &H10 : If Not Login() Then Exit Do
                    Case &H1 : Batch()
                    Case &H3 : Rpc()
                    ' The attention is only acknowledged. Each request is answered in full before
                    ' the next message is read, so nothing is cancelled, whereas SQL Server stops
                    ' the request that is running.
                    Case &H6 : Dim w = NewTokens() : Done(w, &HFD, &H20, 0, 0) : Send(w)   ' attention: acknowledge
                    ' Any other message type ends the connection, including transaction manager
                    ' requests (type 0x0E); SQL Server answers those.
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("Client dropped: " & ex.Message)
        Finally
            If oSession IsNot Nothing Then oSession.Close()
            oClient.Close()
        End Try
    End Sub

    ' ---- packets ----

    ''' <summary>Reads one message (packets up to the one with status EOM) into b; returns its type or -1 at end.</summary>
    Private Function ReadMessage() As Integer
        Dim ms As New MemoryStream(), h(7) As Byte, iType As Integer = -1
        Do
            If Not ReadFull(h, 8) Then Return -1
            iType = h(0)
            Dim n As Integer = (CInt(h(2)) << 8 Or h(3)) - 8
            Dim d(n - 1) As Byte
            If n > 0 AndAlso Not ReadFull(d, n) Then Return -1
            ms.Write(d, 0, n)
        Loop Until (h(1) And 1) <> 0
        b = ms.ToArray() : p = 0
        Return iType
    End Function

    Private Function ReadFull(ByVal buf As Byte(), ByVal n As Integer) As Boolean
        Dim i As Integer = 0
        While i < n
            Dim r As Integer = oNet.Read(buf, i, n - i)
            If r <= 0 Then Return False
            i += r
        End While
        Return True
    End Function

    ''' <summary>Sends the tokens as a tabular-result message (type 4), split into packets of the agreed size.</summary>
    Private Sub Send(ByVal w As BinaryWriter, Optional ByVal iType As Byte = 4)
        Dim data As Byte() = CType(w.BaseStream, MemoryStream).ToArray()
        Dim iMax As Integer = iPacketSize - 8, i As Integer = 0, id As Integer = 1
        Do
            Dim n As Integer = Math.Min(iMax, data.Length - i)
            Dim pk(n + 7) As Byte
            pk(0) = iType : pk(1) = If(i + n >= data.Length, CByte(1), CByte(0))
            pk(2) = CByte((n + 8) >> 8) : pk(3) = CByte((n + 8) And &HFF) : pk(6) = CByte(id And &HFF)
            Array.Copy(data, i, pk, 8, n)
            oNet.Write(pk, 0, pk.Length)
            i += n : id += 1
        Loop While i < data.Length
        oNet.Flush()
    End Sub

    Private Shared Function NewTokens() As BinaryWriter
        Return New BinaryWriter(New MemoryStream(), Encoding.Unicode)
    End Function

    ' ---- request reading ----

    Private Function U8() As Integer
        p += 1 : Return b(p - 1)
    End Function
    Private Function U16() As Integer
        p += 2 : Return BitConverter.ToUInt16(b, p - 2)
    End Function
    Private Function I32() As Integer
        p += 4 : Return BitConverter.ToInt32(b, p - 4)
    End Function
    Private Function Take(ByVal n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(b, p, r, 0, n) : p += n
        Return r
    End Function
    Private Function Str(ByVal nChars As Integer) As String
        p += 2 * nChars : Return Encoding.Unicode.GetString(b, p - 2 * nChars, 2 * nChars)
    End Function
    Private Function LoginStr(ByVal iAt As Integer) As String
        p = BitConverter.ToUInt16(b, iAt)
        Return Str(BitConverter.ToUInt16(b, iAt + 2))
    End Function
    Private Sub SkipAllHeaders()
        If b.Length >= 4 Then p = BitConverter.ToInt32(b, 0)
    End Sub

    ' ---- login ----

    Private Sub SendPreLogin()
        ' options VERSION, ENCRYPTION (2 = not supported), INSTOPT, MARS; then their data
        Dim w = NewTokens()
        Dim opts As Integer()() = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {4, 1}}
        Dim off As Integer = opts.Length * 5 + 1
        For Each o In opts
            w.Write(CByte(o(0))) : w.Write(CByte(off >> 8)) : w.Write(CByte(off And &HFF)) : w.Write(CByte(0)) : w.Write(CByte(o(1)))
            off += o(1)
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {15, 0, 7, 208, 0, 0, 2, 0, 0})
        Send(w)
    End Sub

    Private Function Login() As Boolean
        Dim iSize As Integer = BitConverter.ToInt32(b, 8)
        Dim sUser As String = LoginStr(40)
        p = BitConverter.ToUInt16(b, 44)
        Dim pw = Take(2 * BitConverter.ToUInt16(b, 46))
        For i As Integer = 0 To pw.Length - 1
            Dim x As Integer = pw(i) Xor &HA5
            pw(i) = CByte(((x << 4) Or (x >> 4)) And &HFF)
        Next
        Dim sDb As String = LoginStr(68)
        Dim w = NewTokens()
        If sUser <> User OrElse Encoding.Unicode.GetString(pw) <> Password OrElse
           (sDb <> "" AndAlso String.Compare(sDb, Database, True) <> 0) Then
            ErrorToken(w, 18456, 14, "Login failed for user '" & sUser & "'.")
            Done(w, &HFD, 2, 0, 0)
            Send(w)
            Return False
        End If
        oSession = New SqlSession(DataFile)
        EnvChange(w, 1, Database, "master")
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        If iSize >= 512 AndAlso iSize <= 32767 Then EnvChange(w, 4, iSize.ToString(), iPacketSize.ToString())
        Dim sProg As String = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CShort(1 + 4 + 1 + 2 * sProg.Length + 4)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4}) : BVarChar(w, sProg) : w.Write(New Byte() {15, 0, 7, 208})
        Done(w, &HFD, 0, 0, 0)
        Send(w)
        If iSize >= 512 AndAlso iSize <= 32767 Then iPacketSize = iSize
        Return True
    End Function

    ' ---- requests ----

    Private Sub Batch()
        SkipAllHeaders()
        Dim sSql As String = Str((b.Length - p) \ 2)
        Reply(sSql, New Dictionary(Of String, Object)(), False)
    End Sub

    Private Sub Rpc()
        SkipAllHeaders()
        Dim n As Integer = U16(), sProc As String = ""
        If n = &HFFFF Then sProc = If(U16() = 10, "sp_executesql", "#") Else sProc = Str(n)
        U16()   ' option flags
        Dim oParams As New Dictionary(Of String, Object)(), sSql As String = Nothing, i As Integer = 0
        Try
            ' Only sp_executesql runs here. Any other procedure name or procedure ID gives error
            ' 2812, whereas SQL Server runs every stored procedure that exists, as well as its
            ' other well-known procedure IDs such as sp_prepare.
            If Not sProc.ToLowerInvariant().EndsWith("sp_executesql") Then Throw New SqlEngineException(2812, "Could not find stored procedure '" & sProc & "'.")
            While p < b.Length AndAlso b(p) <> &H80 AndAlso b(p) <> &HFF
                Dim sName As String = Str(U8())
                U8()   ' status flags
                Dim v As Object = ReadValue()
                If i = 0 Then
                    sSql = CStr(v)
                ElseIf i > 1 Then
                    oParams(If(sName.StartsWith("@"), sName, "@" & sName)) = v
                End If
                i += 1
            End While
        Catch ex As SqlEngineException
            Dim w = NewTokens()
            ErrorToken(w, ex.Number, 16, ex.Message) : Done(w, &HFE, 2, 0, 0) : Send(w)
            Return
        End Try
        Reply(sSql, oParams, True)
    End Sub

    ''' <summary>Reads a parameter's TYPE_INFO and value; returns String, Integer, Long, Double, Decimal, DateTime, Boolean or DBNull.</summary>
    Private Function ReadValue() As Object
        Dim t As Integer = U8(), iLen As Integer = -1, iScale As Integer = 0, bPlp As Boolean = False, bAnsi As Boolean = False
        Select Case t
            Case &H30, &H32 : iLen = 1
            Case &H34 : iLen = 2
            Case &H38, &H3B, &H3A, &H7A : iLen = 4
            Case &H7F, &H3E, &H3D, &H3C : iLen = 8
            Case &H1F : iLen = 0
            Case &H26, &H68, &H6D, &H6F, &H6E : U8()
            Case &H6A, &H6C : U8() : U8() : iScale = U8()
            Case &H28
            Case &H2A : iScale = U8()
            Case &HE7, &HEF, &HA7, &HAF
                bPlp = U16() = &HFFFF : p += 5 : bAnsi = (t = &HA7 OrElse t = &HAF)
            ' Parameter types not listed here, such as varbinary, uniqueidentifier, time or
            ' datetimeoffset, are refused with error 8016. SQL Server accepts them all as
            ' parameters.
            Case Else : Throw New SqlEngineException(8016, "Unsupported parameter data type 0x" & t.ToString("X2") & ".")
        End Select
        Dim raw As Byte()
        If bPlp Then
            If BitConverter.ToInt64(b, p) = -1 Then p += 8 : Return DBNull.Value
            p += 8
            Dim ms As New MemoryStream()
            Do
                Dim c As Integer = I32()
                If c = 0 Then Exit Do
                ms.Write(b, p, c) : p += c
            Loop
            raw = ms.ToArray()
        ElseIf t >= &HA0 Then
            iLen = U16()
            If iLen = &HFFFF Then Return DBNull.Value
            raw = Take(iLen)
        Else
            If iLen < 0 Then iLen = U8()
            If iLen = 0 Then Return DBNull.Value
            raw = Take(iLen)
        End If
        Select Case t
            Case &HE7, &HEF, &HA7, &HAF
                Return If(bAnsi, Encoding.GetEncoding(1252), Encoding.Unicode).GetString(raw)
            Case &H32, &H68 : Return raw(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(raw.Length = 4, CDbl(BitConverter.ToSingle(raw, 0)), BitConverter.ToDouble(raw, 0))
            Case &H3A, &H3D, &H6F
                If raw.Length = 4 Then Return Day0.AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                Return Day0.AddDays(BitConverter.ToInt32(raw, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(raw, 4) / 0.3))
            Case &H3C, &H7A, &H6E
                Dim m As Long = If(raw.Length = 4, BitConverter.ToInt32(raw, 0), (CLng(BitConverter.ToInt32(raw, 0)) << 32) Or BitConverter.ToUInt32(raw, 4))
                Return m / 10000D
            Case &H6A, &H6C
                Dim g(2) As Integer
                For k As Integer = 0 To Math.Min(11, raw.Length - 2) Step 4
                    g(k \ 4) = BitConverter.ToInt32(raw, 1 + k)
                Next
                Return New Decimal(g(0), g(1), g(2), raw(0) = 0, CByte(iScale))
            Case &H28 : Return DateTime.MinValue.AddDays(Le(raw, 0, 3))
            Case &H2A
                Dim iT As Integer = raw.Length - 3
                Return DateTime.MinValue.AddDays(Le(raw, iT, 3)).AddTicks(Le(raw, 0, iT) * CLng(10 ^ (7 - iScale)))
            Case Else
                Select Case raw.Length
                    Case 1 : Return CInt(raw(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(raw, 0))
                    Case 4 : Return BitConverter.ToInt32(raw, 0)
                    Case Else : Return BitConverter.ToInt64(raw, 0)
                End Select
        End Select
    End Function

    Private Shared Function Le(ByVal raw As Byte(), ByVal i As Integer, ByVal n As Integer) As Long
        Dim r As Long = 0
        For k As Integer = n - 1 To 0 Step -1
            r = (r << 8) Or raw(i + k)
        Next
        Return r
    End Function

    ' ---- replies ----

    ''' <summary>Runs the SQL and sends its results (RPC: DONEINPROC per result, RETURNSTATUS, DONEPROC).</summary>
    Private Sub Reply(ByVal sSql As String, ByVal oParams As Dictionary(Of String, Object), ByVal bRpc As Boolean)
        Dim w = NewTokens(), iErr As Integer = 0, sErr As String = Nothing
        Try
            Dim oResults As List(Of SqlResult) = oSession.Execute(sSql, oParams)
            For i As Integer = 0 To oResults.Count - 1
                Dim r = oResults(i), iCmd As Integer = &HC3
                If r.Columns IsNot Nothing AndAlso r.Columns.Count > 0 Then ResultSet(w, r) : iCmd = &HC1
                Dim iStatus As Integer = If(r.RowsAffected >= 0, &H10, 0) Or If(bRpc OrElse i < oResults.Count - 1, 1, 0)
                Done(w, If(bRpc, &HFF, &HFD), iStatus, iCmd, Math.Max(r.RowsAffected, 0))
            Next
            If bRpc Then
                ReturnStatus(w) : Done(w, &HFE, 0, 0, 0)
            ElseIf oResults.Count = 0 Then
                Done(w, &HFD, 0, 0, 0)
            End If
        Catch ex As SqlEngineException
            iErr = ex.Number : sErr = ex.Message
        Catch ex As Exception   ' an engine fault still reaches the caller as an error
            iErr = 50000 : sErr = ex.Message
        End Try
        If sErr IsNot Nothing Then
            w = NewTokens()
            ErrorToken(w, iErr, 16, sErr)
            If bRpc Then Done(w, &HFF, 2, 0, 0) : ReturnStatus(w)
            Done(w, If(bRpc, &HFE, &HFD), 2, 0, 0)
        End If
        Send(w)
    End Sub

    Private Sub ResultSet(ByVal w As BinaryWriter, ByVal r As SqlResult)
        Dim n As Integer = r.Columns.Count, kinds(n - 1) As String, sizes(n - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CShort(n))
        For c As Integer = 0 To n - 1
            Dim col = r.Columns(c), k As String = If(col.SqlType, "nvarchar").ToLowerInvariant()
            kinds(c) = k
            w.Write(0I) : w.Write(CShort(&H9))   ' user type; flags nullable, updatable
            Select Case k
                Case "int" : w.Write(New Byte() {&H26, 4})
                Case "bigint" : w.Write(New Byte() {&H26, 8})
                Case "bit" : w.Write(New Byte() {&H68, 1})
                Case "float" : w.Write(New Byte() {&H6D, 8})
                Case "datetime" : w.Write(New Byte() {&H6F, 8})
                Case "decimal"
                    sizes(c) = col.Scale
                    w.Write(New Byte() {&H6A, 17, CByte(If(col.Precision > 0, col.Precision, 18)), CByte(col.Scale)})
                ' Every other column type, such as smallint, real, date or varbinary, goes out as
                ' nvarchar holding the value's invariant-culture text. SQL Server sends the
                ' column's own type.
                Case Else
                    kinds(c) = "nvarchar"
                    Dim iMax As Integer = 0
                    For Each row In r.Rows
                        If Not IsNull(row(c)) Then iMax = Math.Max(iMax, 2 * AsText(row(c)).Length)
                    Next
                    sizes(c) = If(col.Size > 0 AndAlso col.Size <= 4000, 2 * col.Size, 8000)
                    If iMax > sizes(c) Then sizes(c) = If(iMax > 8000, &HFFFF, 8000)
                    w.Write(CByte(&HE7)) : w.Write(CUShort(sizes(c))) : w.Write(Collation)
            End Select
            BVarChar(w, col.Name)
        Next
        For Each row In r.Rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To n - 1
                Dim v As Object = row(c)
                If kinds(c) = "nvarchar" Then
                    Dim s As Byte() = If(IsNull(v), Nothing, Encoding.Unicode.GetBytes(AsText(v)))
                    If sizes(c) = &HFFFF Then
                        If s Is Nothing Then w.Write(-1L) : Continue For
                        w.Write(CLng(s.Length))
                        If s.Length > 0 Then w.Write(s.Length) : w.Write(s)
                        w.Write(0I)
                    ElseIf s Is Nothing Then
                        w.Write(CUShort(&HFFFF))
                    Else
                        w.Write(CUShort(s.Length)) : w.Write(s)
                    End If
                ElseIf IsNull(v) Then
                    w.Write(CByte(0))
                Else
                    Select Case kinds(c)
                        Case "int" : w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                        Case "bigint" : w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                        Case "bit" : w.Write(CByte(1)) : w.Write(Convert.ToBoolean(v))
                        Case "float" : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v, CultureInfo.InvariantCulture))
                        Case "datetime"
                            Dim d As DateTime = Convert.ToDateTime(v, CultureInfo.InvariantCulture)
                            Dim iTicks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                            Dim iDays As Integer = (d.Date - Day0).Days
                            If iTicks >= 25920000 Then iDays += 1 : iTicks = 0
                            w.Write(CByte(8)) : w.Write(iDays) : w.Write(CUInt(iTicks))
                        Case "decimal"
                            Dim m As Decimal = Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), sizes(c), MidpointRounding.AwayFromZero)
                            Dim g = Decimal.GetBits(Decimal.Truncate(Math.Abs(m) * CDec(10 ^ sizes(c))))
                            w.Write(CByte(17)) : w.Write(CByte(If(m < 0, 0, 1)))
                            w.Write(g(0)) : w.Write(g(1)) : w.Write(g(2)) : w.Write(0I)
                    End Select
                End If
            Next
        Next
    End Sub

    Private Shared Function IsNull(ByVal v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function
    Private Shared Function AsText(ByVal v As Object) As String
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub BVarChar(ByVal w As BinaryWriter, ByVal s As String)
        s = If(s, "")
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub EnvChange(ByVal w As BinaryWriter, ByVal iType As Integer, ByVal sNew As String, ByVal sOld As String)
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + 2 * (sNew.Length + sOld.Length))) : w.Write(CByte(iType))
        BVarChar(w, sNew) : BVarChar(w, sOld)
    End Sub

    Private Shared Sub ErrorToken(ByVal w As BinaryWriter, ByVal iNumber As Integer, ByVal iClass As Integer, ByVal sMsg As String)
        Dim sServer As String = Environment.MachineName
        w.Write(CByte(&HAA)) : w.Write(CShort(4 + 1 + 1 + 2 + 2 * sMsg.Length + 1 + 2 * sServer.Length + 1 + 4))
        w.Write(iNumber) : w.Write(CByte(1)) : w.Write(CByte(iClass))
        w.Write(CShort(sMsg.Length)) : w.Write(Encoding.Unicode.GetBytes(sMsg))
        ' The procedure name is always empty and the line number always 1. SQL Server reports the
        ' line of the batch that raised the error.
        BVarChar(w, sServer) : w.Write(CByte(0)) : w.Write(1I)
    End Sub

    ''' <summary>DONE (FD), DONEPROC (FE) or DONEINPROC (FF) token.</summary>
    Private Shared Sub Done(ByVal w As BinaryWriter, ByVal iToken As Integer, ByVal iStatus As Integer, ByVal iCmd As Integer, ByVal iCount As Long)
        w.Write(CByte(iToken)) : w.Write(CShort(iStatus)) : w.Write(CShort(iCmd)) : w.Write(iCount)
    End Sub

    Private Shared Sub ReturnStatus(ByVal w As BinaryWriter)
        w.Write(CByte(&H79)) : w.Write(0I)
    End Sub
End Class

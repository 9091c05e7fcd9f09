' Stand-in for SQL Server: what the T-SQL engine (SqlSession) hands to the TDS listener.
''' <summary>One result of a batch: a result set (Columns set) or a rows-affected count.</summary>
Public Class SqlResult
    ''' <summary>Nothing for a statement without a result set.</summary>
    Public Columns As List(Of SqlColumn)
    Public Rows As New List(Of Object())
    ''' <summary>Rows affected (or returned); -1 when not counted.</summary>
    Public RowsAffected As Integer = -1
End Class

''' <summary>A result column with its SQL Server type: int, bigint, bit, float, decimal, nvarchar or datetime.</summary>
Public Class SqlColumn
    Public Name As String
    Public SqlType As String
    Public Size As Integer
    Public Precision As Integer
    Public Scale As Integer
End Class

''' <summary>An error to be sent as a TDS ERROR token (Number as SQL Server numbers them).</summary>
Public Class SqlEngineException
    Inherits Exception
    Public Number As Integer
    Public Sub New(ByVal iNumber As Integer, ByVal sMessage As String)
        MyBase.New(sMessage)
        Number = iNumber
    End Sub
End Class

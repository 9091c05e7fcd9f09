' Stand-in for isiKernel2022S.IniFile of the maker's kernel library (not to be had here):
' reads "key=value" lines under "[section]" of an INI file written in UTF-8.
Namespace isiKernel2022S

    Public Class IniFile
        Private mPath As String

        Public Sub New(ByVal sPath As String)
            mPath = sPath
        End Sub

        ''' <summary>Value of key under [section]; an empty string when the file, section or key is missing.</summary>
        Public Function Read(ByVal sKey As String, ByVal sSection As String) As String
            If String.IsNullOrEmpty(mPath) OrElse Not IO.File.Exists(mPath) Then Return String.Empty
            Dim sCurrent As String = Nothing
            For Each sLine As String In IO.File.ReadAllLines(mPath, Text.Encoding.UTF8)
                Dim s As String = sLine.Trim()
                If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                    sCurrent = s.Substring(1, s.Length - 2).Trim()
                ElseIf sCurrent IsNot Nothing AndAlso String.Equals(sCurrent, sSection, StringComparison.OrdinalIgnoreCase) Then
                    Dim i As Integer = s.IndexOf("="c)
                    If i > 0 AndAlso String.Equals(s.Substring(0, i).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                        Return s.Substring(i + 1).Trim()
                    End If
                End If
            Next
            Return String.Empty
        End Function
    End Class

End Namespace

Imports System.Data.SqlClient
Imports selnoTo.GALRONIX

Namespace Global.evbeVia.GALRONIX

    ''' <summary> Liga as chamadas do host (SdkSolution) ao resto do programa.
    ''' </summary>
    Public Class SolutionConnector

        Public Function AppDefineParameters(pIn As SdkInAplicacao) As SdkResult
            Return AplicaConfiguracao(pIn.Empresa)
        End Function

        Public Function AppOnOperacao(pIn As SdkInAppOperacao) As SdkResult
            ' CLOSE only empties the four HelpDb connection fields and reports success without
            ' reading any file. Every other operation, OPEN or SUCCESS, reloads the configuration
            ' file just as AppDefineParameters does.
            If pIn.Operacao = SdkInAppOperacao.EnumOperacao.draneNix_CLOSE Then
                HelpDb.DbServer = String.Empty
                HelpDb.DbDataBase = String.Empty
                HelpDb.DbUserId = String.Empty
                HelpDb.DbPassword = String.Empty
                Return New SdkResult(SdkResult.EnumResultType.success, "")
            End If
            Return AplicaConfiguracao(pIn.Empresa)
        End Function

        Public Function Teste() As SdkResult
            Try
                ' The connection is opened and closed at once, only to prove that the current
                ' HelpDb settings reach the server. Any exception comes back as an error result
                ' carrying its message instead of being thrown.
                Using oConnection As New SqlConnection(HelpDb.DbBuildConnectionString())
                    oConnection.Open()
                End Using
                Return New SdkResult(SdkResult.EnumResultType.success, String.Format("Ligação a {0} / {1} OK", HelpDb.DbServer, HelpDb.DbDataBase))
            Catch ex As Exception
                Return New SdkResult(SdkResult.EnumResultType.error, ex.Message)
            End Try
        End Function

        ''' <summary> Lê [Ligação] do ficheiro de configuração e define a ligação de HelpDb, como Editar dos formulários.
        ''' </summary>
        Private Function AplicaConfiguracao(ByVal sFichConfig As String) As SdkResult
            ' A missing or empty path fails before any field is written, so HelpDb keeps its
            ' previous settings.
            If String.IsNullOrEmpty(sFichConfig) OrElse Not IO.File.Exists(sFichConfig) Then
                Return New SdkResult(SdkResult.EnumResultType.error, "Ficheiro de configuração não existe: " & sFichConfig)
            End If
            Try
                Dim oEncripta As New isiKernel2022S.Encriptacao
                Dim oIni As New isiKernel2022S.IniFile(sFichConfig)
                ' The values come from the Ligação section, and the password is decrypted before
                ' use. If a read fails partway, the fields already set keep their new values while
                ' the rest keep the old ones.
                HelpDb.DbServer = oIni.Read("Servidor", "Ligação")
                HelpDb.DbDataBase = oIni.Read("Empresa", "Ligação")
                HelpDb.DbUserId = oIni.Read("Username", "Ligação")
                HelpDb.DbPassword = oEncripta.Desencripta(oIni.Read("PassWord", "Ligação"))
            Catch ex As Exception
                Return New SdkResult(SdkResult.EnumResultType.error, sFichConfig & vbCrLf & ex.Message)
            End Try
            ' On success the message is the path itself, not a description.
            Return New SdkResult(SdkResult.EnumResultType.success, sFichConfig)
        End Function

    End Class

End Namespace

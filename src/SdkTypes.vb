Namespace Global.evbeVia.GALRONIX

    ''' <summary> Resultado das chamadas do host: tipo e mensagem.
    ''' </summary>
    Public Class SdkResult
        Public Enum EnumResultType
            success
            [error]
        End Enum

        Public Property ResTipo As EnumResultType
        Public Property ResMensagem As String

        Public Sub New(ByVal tipo As EnumResultType, ByVal mensagem As String)
            ResTipo = tipo
            ResMensagem = mensagem
        End Sub
    End Class

    ''' <summary> Parametros da aplicação: Empresa é o caminho do ficheiro de configuração da empresa.
    ''' </summary>
    Public Class SdkInAplicacao
        Public Property Empresa As String = String.Empty
    End Class

    ''' <summary> Operação do host sobre a empresa (ficheiro de configuração em Empresa).
    ''' </summary>
    Public Class SdkInAppOperacao
        Public Enum EnumOperacao
            draneNix_SUCCESS
            draneNix_OPEN
            draneNix_CLOSE
        End Enum

        Public Property Empresa As String = String.Empty
        Public Property Operacao As EnumOperacao
    End Class

End Namespace

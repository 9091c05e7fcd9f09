Imports evbeVia.GALRONIX

''' <summary>
''' The fixed GUIDs identify the class, interface and events to COM; changing them breaks callers
''' registered against the current IDs.
''' </summary>
<Microsoft.VisualBasic.ComClass(SdkSolution.ClassId, SdkSolution.InterfaceId, SdkSolution.EventsId)> Public Class SdkSolution

    Public Const ClassId As String = "5a35cb05-b556-4c5b-9c90-b43c9a928817"
    Public Const InterfaceId As String = "3be0e82e-0a89-473d-83be-f9f315983728"
    Public Const EventsId As String = "0cf81f39-fbf2-4b92-8536-e03abae48ba3"
    Private mCWConn As SolutionConnector

    ''' <summary> Construtor.
    ''' </summary>
    Public Sub New()
        ' Each call is forwarded to this single connector, created once per instance.
        mCWConn = New SolutionConnector()
    End Sub

    ''' <param name="pIn">Parametros
    ''' SdkInAplicacao.Empresa
    ''' </param> 
    Public Function AppDefineParameters(pIn As SdkInAplicacao) As SdkResult
        ' The connector's result is returned unchanged, as in the other methods.
        Return mCWConn.AppDefineParameters(pIn)
    End Function

    ''' <param name="pIn">Parametros
    ''' SdkInAppOperacao.Empresa  : caminho LicWeb da Empresa a actualizar
    ''' SdkInAppOperacao.Operacao : draneNix_SUCCESS, draneNix_OPEN, draneNix_CLOSE
    ''' </param> 
    Public Function AppOnOperacao(pIn As SdkInAppOperacao) As SdkResult
        Return mCWConn.AppOnOperacao(pIn)
    End Function

    ''' <summary>
    ''' Função de testes. 
    ''' </summary> 
    Public Function Teste() As SdkResult
        Return mCWConn.Teste()
    End Function

End Class

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary> The host's calls through SdkSolution on the shipped settings file and the SQL Server stand-in.
''' </summary>
Public Class SdkSolutionTests
    ''' <summary>
    ''' The settings file is read from the test output folder, so the build must copy it there.
    ''' </summary>
    Public Shared ReadOnly Property FichConfig As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "selnoToGALRONIX.ini")
        End Get
    End Property

    ''' <summary>
    ''' The host passes the settings file path in Empresa.
    ''' </summary>
    Private Shared Function Aplicacao(ByVal sFich As String) As SdkInAplicacao
        Return New SdkInAplicacao With {.Empresa = sFich}
    End Function

    <Fact>
    Public Sub HostDefinesParametersTestsAndCloses()
        Dim oSdk As New SdkSolution()

        ' AppDefineParameters reads the file and fills HelpDb's shared settings, which the next
        ' checks read directly.
        Dim oRes = oSdk.AppDefineParameters(Aplicacao(FichConfig))
        Assert.Equal(SdkResult.EnumResultType.success, oRes.ResTipo)
        Assert.Equal("127.0.0.1,14330", HelpDb.DbServer)
        Assert.Equal("Demo2026", HelpDb.DbPassword)

        ' Teste connects with those settings, and its message names the database.
        oRes = oSdk.Teste()
        Assert.Equal(SdkResult.EnumResultType.success, oRes.ResTipo)
        Assert.Contains("EMPRESA", oRes.ResMensagem)

        ' CLOSE empties all four settings, and OPEN reloads them from the file named in Empresa.
        oRes = oSdk.AppOnOperacao(New SdkInAppOperacao With {.Empresa = FichConfig, .Operacao = SdkInAppOperacao.EnumOperacao.draneNix_CLOSE})
        Assert.Equal(SdkResult.EnumResultType.success, oRes.ResTipo)
        Assert.Equal("", HelpDb.DbServer & HelpDb.DbDataBase & HelpDb.DbUserId & HelpDb.DbPassword)

        oRes = oSdk.AppOnOperacao(New SdkInAppOperacao With {.Empresa = FichConfig, .Operacao = SdkInAppOperacao.EnumOperacao.draneNix_OPEN})
        Assert.Equal(SdkResult.EnumResultType.success, oRes.ResTipo)
        Assert.Equal("EMPRESA", HelpDb.DbDataBase)
    End Sub

    <Fact>
    Public Sub MissingSettingsFileAndWrongPasswordAreErrors()
        Dim oSdk As New SdkSolution()
        Dim sFalta As String = IO.Path.Combine(IO.Path.GetTempPath(), "nao-existe.ini")

        ' A missing file is an error that names the path, and an empty path is an error too.
        Dim oRes = oSdk.AppDefineParameters(Aplicacao(sFalta))
        Assert.Equal(SdkResult.EnumResultType.error, oRes.ResTipo)
        Assert.Contains(sFalta, oRes.ResMensagem)
        Assert.Equal(SdkResult.EnumResultType.error, oSdk.AppDefineParameters(Aplicacao("")).ResTipo)

        Dim sCopia As String = IO.Path.Combine(IO.Path.GetTempPath(), "password-errada.ini")
        ' One encoded value is swapped for another. Loading still succeeds, and only Teste's
        ' connection is refused at login.
        IO.File.WriteAllText(sCopia, IO.File.ReadAllText(FichConfig).Replace("aMJjwOYiJWH1M8R7oIWGmA==", "ihA1L9BHAXAaV165et78qA=="))
        Try
            Assert.Equal(SdkResult.EnumResultType.success, oSdk.AppDefineParameters(Aplicacao(sCopia)).ResTipo)
            oRes = oSdk.Teste()
            Assert.Equal(SdkResult.EnumResultType.error, oRes.ResTipo)
            Assert.Contains("Login failed", oRes.ResMensagem)
        Finally
            ' Reloading the shipped file restores HelpDb's shared settings for the tests that run
            ' after this one, since tests run one at a time.
            oSdk.AppDefineParameters(Aplicacao(FichConfig))
            IO.File.Delete(sCopia)
        End Try
    End Sub
End Class

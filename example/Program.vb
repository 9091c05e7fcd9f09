''' <summary> Does the host's part: ExampleHost.exe settingsFile user gerais|cliente
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        ' Fewer than three arguments only prints the usage line, and nothing else runs.
        If args.Length < 3 Then
            Console.WriteLine("ExampleHost.exe <settings file> <user> gerais|cliente")
            Return
        End If
        Dim sFich As String = args(0)
        Dim oSdk As New SdkSolution()

        Escreve("AppDefineParameters", oSdk.AppDefineParameters(New SdkInAplicacao With {.Empresa = sFich}))
        Escreve("Teste", oSdk.Teste())
        ' The comparison is in lower case, so CLIENTE also picks the client form, and any other
        ' third argument, not only gerais, opens the gerais form.
        If args(2).ToLower() = "cliente" Then
            Escreve("FrmCondComCliente.Editar", New FrmCondComCliente(sFich).Editar(args(1)))
        Else
            Escreve("FrmCondComGerais.Editar", New FrmCondComGerais(sFich).Editar(args(1)))
        End If
        Escreve("AppOnOperacao", oSdk.AppOnOperacao(New SdkInAppOperacao With {.Empresa = sFich, .Operacao = SdkInAppOperacao.EnumOperacao.draneNix_CLOSE}))
    End Sub

    Private Sub Escreve(ByVal sChamada As String, ByVal oRes As SdkResult)
        ' Each call prints one line: the call name, the result type and the message.
        Console.WriteLine("{0}: {1} {2}", sChamada, oRes.ResTipo, oRes.ResMensagem)
    End Sub
End Module

''' <summary>
''' Starts SSSendM.exe as the calling program does, under Mono with MONO_IOMAP=all, in the test's
''' output folder, where the program writes its files. One class, so these never run at once.
''' </summary>
Public Class ProgramaTests

    ''' <summary>
    ''' This is the folder SSSendM.exe is started from and writes into: LastErroEmail.txt, Logs and
    ''' the T and EM files.
    ''' </summary>
    Private ReadOnly pasta As String = AppDomain.CurrentDomain.BaseDirectory

    Private Function Iniciar(ParamArray args As String()) As Process
        ' Every argument is wrapped in quotes, so ones with spaces, such as "/SUBJECT:Envio de
        ' teste", reach the program as a single argument.
        Dim linha As String = String.Join(" ", {"SSSendM.exe"}.Concat(args).Select(Function(a) """" & a & """"))
        Dim info As New ProcessStartInfo("mono", linha)
        info.WorkingDirectory = pasta
        info.UseShellExecute = False
        ' MONO_IOMAP=all makes Mono resolve file paths without regard to case or backslashes, as
        ' Windows does.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Runs to the end, as with /OFF:1 when no window is left open.
    ''' </summary>
    Private Sub Correr(ParamArray args As String())
        Using p As Process = Iniciar(args)
            ' A run still going after 60 s fails the test, for example one left waiting in a
            ' window.
            Assert.True(p.WaitForExit(60000))
        End Using
    End Sub

    ''' <summary>
    ''' The window writes its text to LastErroEmail.txt and then waits for Ok.
    ''' </summary>
    Private Function JanelaDiz(ParamArray args As String()) As String
        Dim ficheiro As String = Path.Combine(pasta, "LastErroEmail.txt")
        ' The old file is deleted first, so the loop can only see text written by this run.
        File.Delete(ficheiro)
        Using p As Process = Iniciar(args)
            Dim limite As Date = Now.AddSeconds(60)
            ' It polls every 100 ms until the file has content, the program exits, or 60 s pass.
            Do Until (File.Exists(ficheiro) AndAlso New FileInfo(ficheiro).Length > 0) OrElse p.HasExited OrElse Now > limite
                Threading.Thread.Sleep(100)
            Loop
            ' The extra half second lets the write finish. The program must still be running,
            ' waiting for Ok, before it is killed.
            Threading.Thread.Sleep(500)
            Assert.False(p.HasExited)
            p.Kill()
        End Using
        Return File.ReadAllText(ficheiro)
    End Function

    <Fact>
    Public Sub SemArgumentoOuSoUm_JanelaRecusa()
        Assert.Equal("Pedido de execução é inválido...", JanelaDiz())
        ' A single argument fails with a different message than no arguments at all.
        Assert.Equal("Argumentos para execução são inválidos...", JanelaDiz("GO.SOFT"))
    End Sub

    <Fact>
    Public Sub ChamadorComCodigoErrado_JanelaRecusa()
        Assert.Equal("Validação da chamada deu inválida...", JanelaDiz("OUTRO", "codigo-errado"))
    End Sub

    <Fact>
    Public Sub Envio_ServidorRecebeTudo()
        Dim corpo As String = Path.Combine(pasta, "corpo.txt")
        Dim anexo As String = Path.Combine(pasta, "anexo.txt")
        ' The name T5_D77.txt comes from /TAB:5 and /DOCID:77. A successful send must delete this
        ' file, which the test checks after the run.
        Dim pendente As String = Path.Combine(pasta, "T5_D77.txt")
        File.WriteAllText(corpo, "Ola" & vbLf & "Fim")
        File.WriteAllText(anexo, "conteudo do anexo")
        File.WriteAllText(pendente, "")

        Using servidor As New ServidorSmtp
            Correr("GO.SOFT", "x", "/SUBJECT:Envio de teste", "/TO:a@teste.pt;b@teste.pt", "/CC:c@teste.pt", "/BCC:d@teste.pt",
                   "/USER:eu@teste.pt", "/NAME:Remetente", "/HOST:127.0.0.1", "/PORT:" & servidor.Porta,
                   "/MSG:" & corpo, "/FILE:" & anexo, "/TAB:5", "/DOCID:77", "/OFF:1")

            Dim recebida As ServidorSmtp.Mensagem = servidor.Recebidas.Single()
            Assert.Equal({"a@teste.pt", "b@teste.pt", "c@teste.pt", "d@teste.pt"}, recebida.Destinatarios)
            Assert.Contains("From: ""Remetente"" <eu@teste.pt>" & vbCrLf, recebida.Dados)
            Assert.Contains("Subject: Envio de teste" & vbCrLf, recebida.Dados)
            ' The body is sent as HTML, with each LF of corpo.txt turned into <br>.
            Assert.Contains("Ola<br>Fim<br>", recebida.Dados)
            Assert.Contains("filename=anexo.txt", recebida.Dados)
        End Using
        Assert.False(File.Exists(pendente))
        ' The log is one file per day, named Email_yyyyMMdd.log and kept in the Logs subfolder.
        Dim registo As String = Path.Combine(pasta, "Logs", "Email_" & Now.ToString("yyyyMMdd") & ".log")
        Assert.Contains("Assunto   : Envio de teste", File.ReadAllText(registo))
    End Sub

    <Fact>
    Public Sub ChamadorComCodigoCerto_PwdChegaDecifradaAoLogin()
        Dim cr As New SSSendM.cls2004Criptar
        ' The caller's code is the caller's name encrypted with that fixed key. The password is
        ' then encrypted with that code as its key, and the program must undo both steps before
        ' logging in.
        cr.DoEncrypta("OUTRO", "EM9")
        Dim codigo As String = cr.CodigoSeguranca
        cr.DoEncrypta("senha secreta", codigo)

        Using servidor As New ServidorSmtp
            Correr("OUTRO", codigo, "/TO:a@teste.pt", "/USER:eu@teste.pt", "/HOST:127.0.0.1", "/PORT:" & servidor.Porta, "/PWD:" & cr.CodigoSeguranca, "/OFF:1")
            Assert.Equal("eu@teste.pt senha secreta", servidor.Recebidas.Single().Login)
        End Using
    End Sub

    <Fact>
    Public Sub SemDestinatarioOuSemServidor_ErroNoFicheiroEM()
        ' The name comes from /TAB:3 and /DOCID:88. The second run writes to the same file,
        ' replacing the first run's text.
        Dim relatorio As String = Path.Combine(pasta, "EM3_D88.txt")

        Correr("GO.SOFT", "x", "/USER:eu@teste.pt", "/TAB:3", "/DOCID:88", "/OFF:1")
        Assert.Equal("Mensagem não tem destinatário...", File.ReadAllText(relatorio))

        Dim porta As Integer
        ' Starting and then disposing a receiver leaves a port with nothing listening, so the send
        ' fails to connect.
        Using fechado As New ServidorSmtp
            porta = fechado.Porta
        End Using
        Correr("GO.SOFT", "x", "/TO:a@teste.pt", "/USER:eu@teste.pt", "/HOST:127.0.0.1", "/PORT:" & porta, "/TAB:3", "/DOCID:88", "/OFF:1")
        Dim texto As String = File.ReadAllText(relatorio)
        Assert.StartsWith("================== Envio de email", texto)
        Assert.Contains("ERRO SMTP", texto)
    End Sub

End Class

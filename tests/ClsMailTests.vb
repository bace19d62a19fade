''' <summary>
''' clsMail's send methods and cls2004Criptar called in process, against the tests' SMTP receiver.
''' </summary>
Public Class ClsMailTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test and disposes it afterwards, so each
    ''' test gets its own receiver and its own Recebidas queue.
    ''' </summary>
    Private ReadOnly servidor As New ServidorSmtp

    Public Sub Dispose() Implements IDisposable.Dispose
        servidor.Dispose()
    End Sub

    Private Function NovoMail() As SSSendM.clsMail
        Dim mail As New SSSendM.clsMail
        mail.SMTP_User = "eu@teste.pt"
        mail.SMTP_Envio = "127.0.0.1"
        mail.UsePort = True
        mail.SendPort = servidor.Porta
        Return mail
    End Function

    ''' <summary>
    ''' A failed send has to return False and deliver nothing to the receiver. The error text is
    ''' returned so that each case can compare its own message.
    ''' </summary>
    Private Function Falha(ByVal mail As SSSendM.clsMail) As String
        Assert.False(mail.EnviarEmailv2())
        Assert.Empty(servidor.Recebidas)
        Return mail.Mensagem
    End Function

    <Fact>
    Public Sub Listas_SaltamEntradasVazias()
        Dim mail As SSSendM.clsMail = NovoMail()
        ' Entries are trimmed, and empty ones before, between and after semicolons are skipped. CC
        ' and BCC follow TO in the envelope, so the order is a, b, c, d, e.
        mail.AddTO(" a@teste.pt ; ;b@teste.pt;")
        mail.AddCC(";c@teste.pt")
        mail.AddBCC("d@teste.pt;;e@teste.pt")

        Assert.True(mail.EnviarEmailv2(), mail.Mensagem)
        Assert.Equal({"a@teste.pt", "b@teste.pt", "c@teste.pt", "d@teste.pt", "e@teste.pt"}, servidor.Recebidas.Single().Destinatarios)
    End Sub

    <Fact>
    Public Sub EnviarEmailv2_FalhasNaoEnviam()
        Dim mail As SSSendM.clsMail = NovoMail()
        mail.AddTO("sem-arroba")
        Assert.StartsWith("ERRO nos destinatários TO: ", Falha(mail))

        ' A mail with no recipient at all fails with its own message, not with the TO error.
        Assert.Equal("ERRO: não existem destinatários para envio.", Falha(NovoMail()))

        mail = NovoMail()
        mail.AddTO("a@teste.pt")
        mail.AddFileAttach("nao-existe.pdf")
        Assert.Equal("Anexar Ficheiro: não existe o ficheiro -> nao-existe.pdf", Falha(mail))

        mail = NovoMail()
        mail.AddTO("a@teste.pt")
        ' FileMSG names the file the body is read from, and an unreadable one stops the send.
        mail.FileMSG = "nao-existe.txt"
        Assert.StartsWith("ERRO na abertura de nao-existe.txt > ", Falha(mail))
    End Sub

    <Fact>
    Public Sub TextoSimples_LinhasTerminamEmCrLf()
        Dim corpo As String = Path.GetTempFileName()
        ' The body has only LF line ends, so the test can check that they are converted.
        File.WriteAllText(corpo, "Ola" & vbLf & "Fim")
        Dim mail As SSSendM.clsMail = NovoMail()
        mail.AddTO("a@teste.pt")
        mail.MsgIsHTML = False
        mail.FileMSG = corpo

        Assert.True(mail.EnviarEmailv2(), mail.Mensagem)
        Dim dados As String = servidor.Recebidas.Single().Dados
        Assert.Contains("Content-Type: text/plain;", dados)
        ' The blank line before "Ola" ends the headers, and every LF of the file reaches the
        ' server as CRLF.
        Assert.Contains(vbCrLf & vbCrLf & "Ola" & vbCrLf & "Fim" & vbCrLf, dados)
        File.Delete(corpo)
    End Sub

    <Fact>
    Public Sub EnviarEmail_SenhaTalComoDada()
        Dim mail As SSSendM.clsMail = NovoMail()
        ' EnviarEmail sends SMTP_Senha to AUTH as it stands, without decrypting it.
        mail.SMTP_Senha = "segredo"
        mail.AddTO("a@teste.pt")

        Assert.True(mail.EnviarEmail(), mail.Mensagem)
        Assert.Equal("eu@teste.pt segredo", servidor.Recebidas.Single().Login)
    End Sub

    <Fact>
    Public Sub Criptar_DescryptaSoComAMesmaChave()
        Dim cr As New SSSendM.cls2004Criptar
        cr.DoEncrypta("segredo", "chave")
        Dim codigo As String = cr.CodigoSeguranca
        ' The same text and key give the same code again.
        cr.DoEncrypta("segredo", "chave")
        Assert.Equal(codigo, cr.CodigoSeguranca)
        cr.DoEncrypta("segredo", "outra")
        Assert.NotEqual(codigo, cr.CodigoSeguranca)

        cr.DoDescrypta(codigo, "chave")
        Assert.Equal("segredo", cr.Texto)
        ' With the wrong key, or with an empty code, Texto is empty and nothing is thrown.
        cr.DoDescrypta(codigo, "outra")
        Assert.Equal("", cr.Texto)
        cr.DoDescrypta("", "chave")
        Assert.Equal("", cr.Texto)
    End Sub

End Class

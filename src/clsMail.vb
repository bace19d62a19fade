' Builds and sends one SMTP mail from settings held on the instance. Sender, server, credentials,
' SSL and an optional port are set through properties, recipients and attachment paths are
' gathered by the Add methods, and the body is read line by line from the text file named by
' FileMSG. A caller fills those fields and then calls one of the three send functions. Each
' returns True only after Send completes without an exception and writes the reason for a caught
' failure into Mensagem. EnviarEmailv2 also checks each address and attachment and writes a trace
' of every step to a daily log file through EscreverLogEmail. ClearListaDestinos empties the
' recipient and attachment lists so the instance can be reused, while the server settings stay in
' place.
Imports System.Net.Mail
Imports System.IO
Public Class clsMail

    ''' <summary>
    ''' Path of the text file whose lines become the message body; an empty or blank path sends an
    ''' empty body.
    ''' </summary>
    Private m_FileMSG As String
    ''' <summary>
    ''' Status text written by the send functions: an error description on failure and, in
    ''' EnviarEmailv2, also a success text or the whole trace log. The body itself never comes from
    ''' here.
    ''' </summary>
    Private m_Mensagem As String
    ''' <summary>
    ''' Drives both MailMessage.IsBodyHtml and the separator added after each line of the body file:
    ''' "&lt;br&gt;" when True, CRLF when False.
    ''' </summary>
    Private m_MsgIsHTML As Boolean
    Private m_SMTP_Envio As String = ""
    Private m_SMTP_Validar As Boolean
    ''' <summary>
    ''' Used twice: as the From address and as the user name of the network credential.
    ''' </summary>
    Private m_SMTP_User As String = ""
    ''' <summary>
    ''' Display name paired with SMTP_User in the From address; the constructor leaves it as
    ''' Nothing.
    ''' </summary>
    Private m_SMTP_NameUser As String
    Private m_SMTP_Senha As String = ""
    Private m_Assunto As String
    ''' <summary>
    ''' Each recipient list holds one address string per entry, already split on semicolons by
    ''' AddTO, AddCC or AddBCC.
    ''' </summary>
    Private m_emailTO As ArrayList
    Private m_emailCC As ArrayList
    Private m_emailBCC As ArrayList
    ''' <summary>
    ''' File paths handed to Attachment at send time; no file is opened until then.
    ''' </summary>
    Private m_FileAttach As ArrayList
    Private m_EnableSSL As Boolean

    ''' <summary>
    ''' Applied to the client only when m_UsePort is True; otherwise the client keeps its default
    ''' port, so the initial 0 is never used.
    ''' </summary>
    Private m_SendPort As Integer
    Private m_UsePort As Boolean

    ''' <summary>
    ''' Replaces all four lists with new empty ones, attachments included, so one instance can
    ''' prepare another mail without carrying recipients over. Server, sender and subject settings
    ''' are left as they are.
    ''' </summary>
    Public Sub ClearListaDestinos()
        m_emailBCC = New ArrayList()
        m_emailTO = New ArrayList()
        m_emailCC = New ArrayList()
        m_FileAttach = New ArrayList()
    End Sub

    ''' <summary>
    ''' Defaults are an HTML body, no SSL, the default port, and an empty subject, body path and
    ''' status text. The lists must exist before any Add call, hence the call to ClearListaDestinos.
    ''' </summary>
    Public Sub New()

        m_SMTP_Validar = True
        m_Mensagem = ""
        m_FileMSG = ""
        m_Assunto = ""
        m_MsgIsHTML = True
        m_EnableSSL = False
        m_UsePort = False
        m_SendPort = 0

        ClearListaDestinos()

    End Sub

    Public Property MsgIsHTML() As Boolean
        Get
            Return m_MsgIsHTML
        End Get
        Set(ByVal Value As Boolean)
            m_MsgIsHTML = Value
        End Set
    End Property

    Public Property EnableSSL() As Boolean
        Get
            Return m_EnableSSL
        End Get
        Set(ByVal Value As Boolean)
            m_EnableSSL = Value
        End Set
    End Property


    Public Property SMTP_Envio() As String
        Get
            Return m_SMTP_Envio
        End Get
        Set(ByVal Value As String)
            m_SMTP_Envio = Value
        End Set
    End Property

    Public Property SMTP_User() As String
        Get
            Return m_SMTP_User
        End Get
        Set(ByVal Value As String)
            m_SMTP_User = Value
        End Set
    End Property

    Public Property SMTP_NameUser() As String
        Get
            Return m_SMTP_NameUser
        End Get
        Set(ByVal Value As String)
            m_SMTP_NameUser = Value
        End Set
    End Property

    Public Property SMTP_Senha() As String
        Get
            Return m_SMTP_Senha
        End Get
        Set(ByVal Value As String)
            m_SMTP_Senha = Value
        End Set
    End Property

    Public Property SMTP_Validar() As Boolean
        Get
            Return m_SMTP_Validar
        End Get
        Set(ByVal Value As Boolean)
            m_SMTP_Validar = Value
        End Set
    End Property

    Public Property UsePort() As Boolean
        Get
            Return m_UsePort
        End Get
        Set(ByVal Value As Boolean)
            m_UsePort = Value
        End Set
    End Property

    Public Property SendPort() As Integer
        Get
            Return m_SendPort
        End Get
        Set(ByVal Value As Integer)
            m_SendPort = Value
        End Set
    End Property


    Public Property Assunto() As String
        Get
            Return m_Assunto
        End Get
        Set(ByVal Value As String)
            m_Assunto = Value
        End Set
    End Property

    ''' <summary>
    ''' EnviarEmail and EnviarEmailv2Old write here only on failure, while EnviarEmailv2 also writes
    ''' here on success.
    ''' </summary>
    Property Mensagem() As String
        Get
            Return m_Mensagem
        End Get
        Set(ByVal Value As String)
            m_Mensagem = Value
        End Set
    End Property

    Property FileMSG() As String
        Get
            Return m_FileMSG
        End Get
        Set(ByVal Value As String)
            m_FileMSG = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the path without checking it. EnviarEmailv2 tests that the file exists at send time,
    ''' and the other send functions report a bad path through their attachment Catch. Always
    ''' returns True.
    ''' </summary>
    Public Function AddFileAttach(ByVal File As String) As Boolean
        m_FileAttach.Add(File)
        Return True
    End Function

    Public Function AddTO(ByVal sEmail As String) As Boolean
        Dim nextValue As String = ""
        Dim more As Boolean = False
        Do
            more = SeparaEmail(nextValue, sEmail)
            If nextValue.Trim.Length > 0 Then
                m_emailTO.Add(nextValue)
            End If
        Loop While more

        Return True
    End Function

    ''' <summary>
    ''' Same splitting as AddTO, into the CC list.
    ''' </summary>
    Public Function AddCC(ByVal sEmail As String) As Boolean
        Dim nextValue As String = ""
        Dim more As Boolean
        Do
            more = SeparaEmail(nextValue, sEmail)
            If nextValue.Trim.Length > 0 Then
                m_emailCC.Add(nextValue)
            End If
        Loop While more
        Return True
    End Function

    ''' <summary>
    ''' Same splitting as AddTO, into the BCC list, whose addresses the other recipients do not see.
    ''' </summary>
    Public Function AddBCC(ByVal sEmail As String) As Boolean
        Dim nextValue As String = ""
        Dim more As Boolean
        Do
            more = SeparaEmail(nextValue, sEmail)
            If nextValue.Trim.Length > 0 Then
                m_emailBCC.Add(nextValue)
            End If
        Loop While more
        Return True
    End Function

    ''' <summary>
    ''' Moves the text before the first semicolon into sEmail and shortens sLista to what follows
    ''' it, both ByRef. When no semicolon is found it takes the whole remainder, empties sLista and
    ''' returns False. The Add methods loop on this result, so each call must shrink sLista for the
    ''' loop to end.
    ''' </summary>
    Function SeparaEmail(ByRef sEmail As String, ByRef sLista As String) As Boolean
        Dim existeSeparador As Boolean = True
        Dim nPos As Integer = sLista.IndexOf(";")
        If nPos < 0 Then
            sEmail = sLista
            sLista = ""
            existeSeparador = False
        Else
            sEmail = sLista.Substring(0, nPos)
            sLista = sLista.Substring(nPos + 1)
        End If
        Return existeSeparador
    End Function


    ''' <summary>
    ''' Reads the body file if one is named, then builds a MailMessage from the sender, the three
    ''' lists, the subject and the attachments. It sends only when every earlier step succeeded.
    ''' estado carries success from step to step and becomes the result; if the body file cannot be
    ''' read, nothing is built and the result stays False.
    ''' </summary>
    Public Function EnviarEmail() As Boolean

        Const ERR_IO As String = "ERRO na abertura de "

        Dim sFi As FileStream
        Dim sr As StreamReader
        Dim Linha As String = ""
        Dim estado As Boolean = False
        Dim aFileMSG As String = FileMSG
        Dim sBody As String = ""
        Dim result As Boolean = False

        ' A blank FileMSG is not an error: the mail goes out with an empty body.
        If aFileMSG.Trim.Length = 0 Then
            estado = True
            sBody = ""
        Else

            Try
                ' FileShare.Read lets other readers keep the file open while it is being read
                ' here.
                sFi = New FileStream(aFileMSG, FileMode.Open, FileAccess.Read, FileShare.Read)
                sr = New StreamReader(sFi, Text.Encoding.Default)

                sr.BaseStream.Seek(0, SeekOrigin.Begin)
                ' Peek returns -1 at end of file, so every line is read, including a last line
                ' without a line break.
                Do While sr.Peek > -1
                    Linha = sr.ReadLine()
                    ' Every line gets a separator, the last included. For example, lines "Ola" and
                    ' "Mundo" give "Ola<br>Mundo<br>" when MsgIsHTML is True, and "Ola", CRLF,
                    ' "Mundo", CRLF when it is False.
                    sBody = sBody & Linha & IIf(MsgIsHTML, "<br>", ControlChars.CrLf)
                Loop
                sFi.Close()
                estado = True

            Catch IOe As IOException
                Mensagem = ERR_IO & aFileMSG & " > " & IOe.Message
                estado = False
            End Try
        End If

        If estado Then

            Try
                ' The host is passed here and set again below from the same field.
                Dim smtpMail As New SmtpClient(SMTP_Envio)
                Dim enderecoFromMail As New MailAddress(SMTP_User, SMTP_NameUser)
                Dim msg As New MailMessage

                msg.From = enderecoFromMail

                Dim w As Integer
                ' Addresses are added as the strings AddTO stored; the collection parses each one
                ' as it is added.
                For w = 0 To m_emailTO.Count - 1
                    msg.To.Add(m_emailTO(w))
                Next w

                For w = 0 To m_emailCC.Count - 1
                    msg.CC.Add(m_emailCC(w))
                Next w

                For w = 0 To m_emailBCC.Count - 1
                    msg.Bcc.Add(m_emailBCC(w))
                Next w

                ' Subject, HTML flag and body have their own Try, so a failure here is reported as
                ' a build error rather than a send error.
                Try
                    msg.Subject = Assunto
                    msg.IsBodyHtml = MsgIsHTML
                    msg.Body = sBody
                    estado = True

                Catch Exce As Exception
                    m_Mensagem = "Construir Mensagem:" & Exce.Message
                    estado = False
                End Try

                Try
                    Dim i As Integer
                    ' Attachment opens each path in turn. The first path that fails stops the loop
                    ' and blocks the send, with the reason in Mensagem.
                    For i = 0 To m_FileAttach.Count - 1
                        Dim att As New Attachment(m_FileAttach(i))
                        msg.Attachments.Add(att)
                    Next
                Catch Exce As Exception
                    Mensagem = "Anexar Ficheiro:" & Exce.Message
                    estado = False
                End Try

                ' Send runs only if both the build step and the attachment step left estado True.
                If estado Then

                    Try
                        estado = True
                        With smtpMail
                            .Host = m_SMTP_Envio
                            ' Credentials are attached on every send, built from SMTP_User and
                            ' SMTP_Senha whatever their values.
                            .Credentials = New System.Net.NetworkCredential(m_SMTP_User, SMTP_Senha)
                            .EnableSsl = m_EnableSSL
                            If m_UsePort Then
                                .Port = m_SendPort
                            End If
                            .Send(msg)
                        End With
                    Catch Exce As Exception
                        m_Mensagem = "SEND EMAIL:" & Exce.Message
                        estado = False
                    End Try
                End If
                ' Disposing the message also releases the attachment file handles it holds.
                msg.Dispose()

            Catch smtEx As SmtpFailedRecipientsException
                m_Mensagem = "ERRO no Receptor:" & smtEx.Message
                estado = False
            Catch smtEx2 As SmtpFailedRecipientException
                m_Mensagem = "ERRO no Receptores:" & smtEx2.Message
                estado = False
            Catch smte As SmtpException
                m_Mensagem = "ERRO SMTP:" & smte.Message
                estado = False
            End Try
            ' result is set only on this path; when the body file could not be read, it keeps its
            ' initial False.
            result = estado
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same flow as EnviarEmail, except that DeliveryMethod is set to Network.
    ''' </summary>
    Public Function EnviarEmailv2Old() As Boolean

        Const ERR_IO As String = "ERRO na abertura de "

        Dim sFi As FileStream
        Dim sr As StreamReader
        Dim Linha As String = ""
        Dim estado As Boolean = False
        Dim aFileMSG As String = FileMSG
        Dim sBody As String = ""
        Dim result As Boolean = False

        If aFileMSG.Trim.Length = 0 Then
            estado = True
            sBody = ""
        Else

            Try
                sFi = New FileStream(aFileMSG, FileMode.Open, FileAccess.Read, FileShare.Read)
                sr = New StreamReader(sFi, Text.Encoding.Default)

                sr.BaseStream.Seek(0, SeekOrigin.Begin)
                Do While sr.Peek > -1
                    Linha = sr.ReadLine()
                    sBody = sBody & Linha & IIf(MsgIsHTML, "<br>", ControlChars.CrLf)
                Loop
                sFi.Close()
                estado = True

            Catch IOe As IOException
                Mensagem = ERR_IO & aFileMSG & " > " & IOe.Message
                estado = False
            End Try
        End If

        ' As in EnviarEmail, the message is built only after the body file was read or when no
        ' file was named.
        If estado Then

            Try
                Dim smtpMail As New SmtpClient(SMTP_Envio)
                Dim enderecoFromMail As New MailAddress(SMTP_User, SMTP_NameUser)
                Dim msg As New MailMessage

                msg.From = enderecoFromMail

                Dim w As Integer
                For w = 0 To m_emailTO.Count - 1
                    msg.To.Add(m_emailTO(w))
                Next w

                For w = 0 To m_emailCC.Count - 1
                    msg.CC.Add(m_emailCC(w))
                Next w

                For w = 0 To m_emailBCC.Count - 1
                    msg.Bcc.Add(m_emailBCC(w))
                Next w

                Try
                    msg.Subject = Assunto
                    msg.IsBodyHtml = MsgIsHTML
                    msg.Body = sBody
                    estado = True

                Catch Exce As Exception
                    m_Mensagem = "Construir Mensagem:" & Exce.Message
                    estado = False
                End Try

                Try
                    Dim i As Integer
                    For i = 0 To m_FileAttach.Count - 1
                        Dim att As New Attachment(m_FileAttach(i))
                        msg.Attachments.Add(att)
                    Next
                Catch Exce As Exception
                    Mensagem = "Anexar Ficheiro:" & Exce.Message
                    estado = False
                End Try

                If estado Then

                    Try
                        estado = True
                        With smtpMail
                            .Host = m_SMTP_Envio
                            .Credentials = New System.Net.NetworkCredential(m_SMTP_User, SMTP_Senha)
                            ' Network delivery hands the message to the server named in Host
                            ' instead of writing it to a pickup directory.
                            .DeliveryMethod = SmtpDeliveryMethod.Network
                            .EnableSsl = m_EnableSSL
                            If m_UsePort Then
                                .Port = m_SendPort
                            End If
                            .Send(msg)
                        End With
                    Catch Exce As Exception
                        m_Mensagem = "SEND EMAIL:" & Exce.Message
                        estado = False
                    End Try
                End If
                msg.Dispose()

            Catch smtEx As SmtpFailedRecipientsException
                m_Mensagem = "ERRO no Receptor:" & smtEx.Message
                estado = False
            Catch smtEx2 As SmtpFailedRecipientException
                m_Mensagem = "ERRO no Receptores:" & smtEx2.Message
                estado = False
            Catch smte As SmtpException
                m_Mensagem = "ERRO SMTP:" & smte.Message
                estado = False
            End Try
            ' Returns True only when Send completed, because every earlier failure clears estado
            ' and skips the send.
            result = estado
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same steps as EnviarEmail, plus a check on each address and attachment, a 30-second timeout
    ''' and a text trace built in log. Every exit, early returns included, passes the trace to
    ''' EscreverLogEmail before returning. The Using blocks dispose the client and the message even
    ''' when an early Return leaves them.
    ''' </summary>
    Public Function EnviarEmailv2() As Boolean

        Const ERR_IO As String = "ERRO na abertura de "
        Dim Linha As String = ""
        Dim estado As Boolean = False
        Dim aFileMSG As String = FileMSG
        Dim sBody As String = ""

        ' Buffer de log
        Dim log As New System.Text.StringBuilder()
        ' The header records the settings before anything is tried, so a failed attempt still
        ' shows what was used. The password is not written.
        log.AppendLine("================== Envio de email ==============================")
        log.AppendLine("Data/Hora : " & Format(Now, "yyyy-MM-dd HH:mm:ss"))
        log.AppendLine("Assunto   : " & Assunto)
        log.AppendLine("From      : " & SMTP_User & " (" & SMTP_NameUser & ")")
        log.AppendLine("Host SMTP : " & m_SMTP_Envio)
        If m_UsePort Then
            log.AppendLine("Porta     : " & m_SendPort.ToString())
        Else
            log.AppendLine("Porta     : (default)")
        End If
        log.AppendLine("SSL       : " & m_EnableSSL.ToString())
        log.AppendLine("Ficheiro Msg: " & aFileMSG)

        ' Log dos destinatários
        log.AppendLine("---- Destinatários/TO ----")
        Dim w As Integer
        ' The trace loops skip a list that is Nothing instead of failing while only logging.
        If Not IsNothing(m_emailTO) Then
            For w = 0 To m_emailTO.Count - 1
                ' Entries are logged raw, before trimming, so the trace shows exactly what the Add
                ' methods stored.
                log.AppendLine("To(" & w.ToString() & "): " & m_emailTO(w).ToString())
            Next
        End If

        log.AppendLine("---- Destinatários/CC ----")
        If Not IsNothing(m_emailCC) Then
            For w = 0 To m_emailCC.Count - 1
                log.AppendLine("Cc(" & w.ToString() & "): " & m_emailCC(w).ToString())
            Next
        End If

        log.AppendLine("---- Destinatários/BCC ----")
        If Not IsNothing(m_emailBCC) Then
            For w = 0 To m_emailBCC.Count - 1
                log.AppendLine("Bcc(" & w.ToString() & "): " & m_emailBCC(w).ToString())
            Next
        End If

        ' Log dos anexos
        log.AppendLine("---- ANEXOS ----")
        If Not IsNothing(m_FileAttach) Then
            For w = 0 To m_FileAttach.Count - 1
                log.AppendLine("ANEXO(" & w.ToString() & "): " & m_FileAttach(w).ToString())
            Next
        End If

        ' ----------------------------------------
        ' Ler ficheiro de mensagem
        ' ----------------------------------------
        If aFileMSG.Trim.Length = 0 Then
            ' Sem ficheiro externo de mensagem
            estado = True
            sBody = ""
            log.AppendLine("Mensagem : sem ficheiro externo de mensagem.")
        Else
            Try
                ' Ler ficheiro com o texto da mensagem sendo o resultado colocado em sBody
                Using sFi As New FileStream(aFileMSG, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using sr As New StreamReader(sFi, Text.Encoding.Default)

                        sr.BaseStream.Seek(0, SeekOrigin.Begin)
                        Do While sr.Peek > -1
                            Linha = sr.ReadLine()
                            ' If is the short-circuit operator and returns a String, unlike IIf in
                            ' EnviarEmail; the separator rule is the same.
                            sBody = sBody & Linha & If(MsgIsHTML, "<br>", ControlChars.CrLf)
                        Loop
                    End Using
                End Using

                estado = True
                log.AppendLine("Mensagem : ficheiro lido com sucesso.")
                log.AppendLine("Body HTML: " & MsgIsHTML.ToString())
                log.AppendLine("Tamanho body: " & sBody.Length.ToString() & " caracteres")

            Catch IOe As IOException
                Mensagem = ERR_IO & aFileMSG & " > " & IOe.Message
                log.AppendLine("ERRO leitura ficheiro mensagem: " & IOe.Message)
                estado = False
            Catch ex As Exception
                Mensagem = "ERRO a ler ficheiro de mensagem " & aFileMSG & " > " & ex.Message
                log.AppendLine("ERRO geral leitura ficheiro mensagem: " & ex.Message)
                estado = False
            End Try
        End If

        ' A failed body read ends the attempt before any SMTP object is created.
        If Not estado Then
            log.AppendLine("FIM ENVIO EMAIL - resultado: FALHA")
            EscreverLogEmail(log.ToString())
            Return False
        End If

        ' ----------------------------------------
        ' Enviar mensagem
        ' ----------------------------------------
        Try
            Using smtpMail As New SmtpClient(SMTP_Envio)

                Using msg As New MailMessage()

                    Dim enderecoFromMail As New MailAddress(SMTP_User, SMTP_NameUser)

                    msg.From = enderecoFromMail

                    ' ----- Adicionar TO (validando cada um) -----
                    Try
                        For w = 0 To m_emailTO.Count - 1
                            ' Entries that are Nothing are skipped, and each address is trimmed
                            ' and parsed on its own. One malformed address therefore throws, and
                            ' the whole send is refused with that address's error rather than
                            ' mailing the others.
                            If IsNothing(m_emailTO(w)) Then Continue For

                            Dim destinatarioValid As String = m_emailTO(w).ToString().Trim()
                            If destinatarioValid.Length > 0 Then
                                Dim dest As New MailAddress(destinatarioValid)
                                msg.To.Add(dest)
                            End If
                        Next
                    Catch ex As Exception
                        m_Mensagem = "ERRO nos destinatários TO: " & ex.Message
                        log.AppendLine("ERRO nos destinatários TO: " & ex.Message)
                        EscreverLogEmail(log.ToString())
                        Return False
                    End Try

                    ' ----- Adicionar CC -----
                    Try
                        For w = 0 To m_emailCC.Count - 1
                            If IsNothing(m_emailCC(w)) Then Continue For

                            Dim destinatarioValid As String = m_emailCC(w).ToString().Trim()
                            If destinatarioValid.Length > 0 Then
                                Dim destCc As New MailAddress(destinatarioValid)
                                msg.CC.Add(destCc)
                            End If
                        Next
                    Catch ex As Exception
                        m_Mensagem = "ERRO nos destinatários CC: " & ex.Message
                        log.AppendLine("ERRO nos destinatários CC: " & ex.Message)
                        EscreverLogEmail(log.ToString())
                        Return False
                    End Try

                    ' ----- Adicionar BCC -----
                    Try
                        For w = 0 To m_emailBCC.Count - 1
                            If IsNothing(m_emailBCC(w)) Then Continue For

                            Dim destinatarioValid As String = m_emailBCC(w).ToString().Trim()
                            If destinatarioValid.Length > 0 Then
                                Dim destBcc As New MailAddress(destinatarioValid)
                                msg.Bcc.Add(destBcc)
                            End If
                        Next
                    Catch ex As Exception
                        m_Mensagem = "ERRO nos destinatários BCC: " & ex.Message
                        log.AppendLine("ERRO nos destinatários BCC: " & ex.Message)
                        EscreverLogEmail(log.ToString())
                        Return False
                    End Try

                    ' Validação final de destinatários
                    If msg.To.Count = 0 AndAlso msg.CC.Count = 0 AndAlso msg.Bcc.Count = 0 Then
                        m_Mensagem = "ERRO: não existem destinatários para envio."
                        log.AppendLine("ERRO: não existem destinatários para envio.")
                        EscreverLogEmail(log.ToString())
                        Return False
                    End If

                    log.AppendLine("To válidos  : " & msg.To.Count.ToString())
                    log.AppendLine("Cc válidos  : " & msg.CC.Count.ToString())
                    log.AppendLine("Bcc válidos : " & msg.Bcc.Count.ToString())

                    ' ----- Construir conteúdo da mensagem -----
                    Try
                        msg.Subject = Assunto
                        msg.IsBodyHtml = MsgIsHTML
                        msg.Body = sBody
                        estado = True
                    Catch ex As Exception
                        m_Mensagem = "Construir Mensagem: " & ex.Message
                        log.AppendLine("Construir Mensagem: " & ex.Message)
                        estado = False
                    End Try

                    ' ----- Anexos -----
                    If estado Then
                        Try
                            For w = 0 To m_FileAttach.Count - 1
                                Dim nomeAnexo As String = m_FileAttach(w).ToString().Trim()
                                ' Blank paths are skipped. The first missing file sets estado to
                                ' False and stops the loop, so later attachments are not checked.
                                If nomeAnexo.Length > 0 Then
                                    ' Verificar se o ficheiro existe
                                    If Not File.Exists(nomeAnexo) Then
                                        m_Mensagem = "Anexar Ficheiro: não existe o ficheiro -> " & nomeAnexo
                                        log.AppendLine("Anexar Ficheiro: não existe o ficheiro -> " & nomeAnexo)
                                        estado = False
                                        Exit For
                                    End If

                                    ' The trace records the full path and size in bytes of each
                                    ' accepted file.
                                    Dim infoFile As New FileInfo(nomeAnexo)
                                    log.AppendLine("Anexo OK: " & infoFile.FullName & " (" & infoFile.Length.ToString() & " bytes)")

                                    Dim att As New Attachment(nomeAnexo)
                                    msg.Attachments.Add(att)
                                End If
                            Next
                        Catch ex As Exception
                            Mensagem = "Anexar Ficheiro: " & ex.Message
                            log.AppendLine("Anexar Ficheiro: " & ex.Message)
                            estado = False
                        End Try
                    End If

                    ' ----- Envio -----
                    If estado Then
                        Try
                            With smtpMail
                                .Host = m_SMTP_Envio
                                .Credentials = New System.Net.NetworkCredential(m_SMTP_User, SMTP_Senha)
                                .DeliveryMethod = SmtpDeliveryMethod.Network
                                .EnableSsl = m_EnableSSL
                                ' Timeout is in milliseconds, so a send that waits more than 30
                                ' seconds fails with an SmtpException.
                                .Timeout = 30000

                                If m_UsePort Then
                                    .Port = m_SendPort
                                End If

                                .Send(msg)
                            End With

                            estado = True
                            m_Mensagem = "EMAIL enviado com sucesso."
                            log.AppendLine("RESULTADO: EMAIL enviado com sucesso.")

                        Catch ex As SmtpFailedRecipientsException
                            log.AppendLine("ERRO SMTP - vários destinatários rejeitados")
                            log.AppendLine("Mensagem: " & ex.Message)

                            ' Each inner exception stands for one rejected recipient with its own
                            ' status code.
                            For Each failed As SmtpFailedRecipientException In ex.InnerExceptions
                                log.AppendLine("Destinatário: " & failed.FailedRecipient)
                                log.AppendLine("StatusCode  : " & failed.StatusCode.ToString())
                                log.AppendLine("Erro        : " & failed.Message)
                                log.AppendLine("------------------------------")
                            Next

                            m_Mensagem = log.ToString()
                            estado = False

                        Catch ex As SmtpFailedRecipientException
                            log.AppendLine("ERRO SMTP - destinatário rejeitado")
                            log.AppendLine("Destinatário: " & ex.FailedRecipient)
                            log.AppendLine("StatusCode  : " & ex.StatusCode.ToString())
                            log.AppendLine("Erro        : " & ex.Message)

                            m_Mensagem = log.ToString()
                            estado = False

                        Catch ex As SmtpException
                            log.AppendLine("ERRO SMTP")
                            log.AppendLine("StatusCode: " & ex.StatusCode.ToString())
                            log.AppendLine("Erro      : " & ex.Message)
                            log.AppendLine("Host      : " & m_SMTP_Envio)

                            If m_UsePort Then
                                log.AppendLine("Porta     : " & m_SendPort.ToString())
                            End If

                            log.AppendLine("SSL       : " & m_EnableSSL.ToString())

                            If Not IsNothing(ex.InnerException) Then
                                log.AppendLine("InnerException: " & ex.InnerException.Message)
                            End If


                            m_Mensagem = log.ToString()
                            estado = False

                        Catch ex As Exception
                            log.AppendLine("SEND EMAIL")
                            log.AppendLine("Erro: " & ex.Message)

                            If Not IsNothing(ex.InnerException) Then
                                log.AppendLine("InnerException: " & ex.InnerException.Message)
                            End If

                            m_Mensagem = log.ToString()
                            estado = False
                        End Try
                    End If

                End Using
            End Using

        Catch ex As Exception
            m_Mensagem = "ERRO geral EnviarEmail: " & ex.Message
            log.AppendLine("ERRO geral EnviarEmail: " & ex.Message)
            estado = False
        End Try

        If estado Then
            log.AppendLine("FIM ENVIO EMAIL - resultado: SUCESSO")
        Else
            log.AppendLine("FIM ENVIO EMAIL - resultado: FALHA")
        End If

        ' Paths that reach the end write the trace here; the early returns above wrote it
        ' themselves.
        EscreverLogEmail(log.ToString())

        Return estado
    End Function

    ''' <summary>
    ''' Appends the text to a daily file named "Email_" plus the date as yyyyMMdd with a .log
    ''' extension, in a Logs folder under the application base directory, creating the folder when
    ''' needed. All calls on one day share the file.
    ''' </summary>
    Private Sub EscreverLogEmail(Texto As String)
        Try
            Dim BaseDir As String = AppDomain.CurrentDomain.BaseDirectory & "\Logs"
            Dim logFile As String = BaseDir & "\Email_" & Format(Now, "yyyyMMdd") & ".log"

            If Not Directory.Exists(BaseDir) Then
                Directory.CreateDirectory(BaseDir)
            End If

            ' True opens the file in append mode, and the text is written as UTF-8.
            Using sw As New StreamWriter(logFile, True, Text.Encoding.UTF8)
                sw.WriteLine(Texto)
            End Using

        Catch
            ' Não falhar só por causa do log
        End Try
    End Sub

End Class

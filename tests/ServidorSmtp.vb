''' <summary>
''' Small SMTP receiver on 127.0.0.1 for the tests: offers AUTH PLAIN and keeps each message's
''' login, envelope recipients and data. netDumbster 3.1.1 can't serve here: under Mono it drops
''' every message that has an attachment.
''' </summary>
Public Class ServidorSmtp
    Implements IDisposable

    Public Class Mensagem
        ''' <summary>
        ''' Login stays empty when the client never sends AUTH PLAIN.
        ''' </summary>
        Public Login As String = ""
        Public Destinatarios As New List(Of String)
        Public Dados As String = ""
    End Class

    ''' <summary>
    ''' The queue is concurrent because Atender fills it on a pool thread while the test thread
    ''' reads it.
    ''' </summary>
    Public ReadOnly Recebidas As New Collections.Concurrent.ConcurrentQueue(Of Mensagem)
    ''' <summary>
    ''' Port 0 lets the system choose a free port, which Porta reports.
    ''' </summary>
    Private ReadOnly ouvinte As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)

    Public Sub New()
        ouvinte.Start()
        Threading.Tasks.Task.Run(AddressOf Atender)
    End Sub

    Public ReadOnly Property Porta() As Integer
        Get
            Return CType(ouvinte.LocalEndpoint, Net.IPEndPoint).Port
        End Get
    End Property

    Private Sub Atender()
        Try
            Do
                ' Connections are served one at a time, each to its end, before the next one is
                ' accepted.
                Using cliente As Net.Sockets.TcpClient = ouvinte.AcceptTcpClient(), leitor As New StreamReader(cliente.GetStream()), escritor As New StreamWriter(cliente.GetStream())
                    escritor.AutoFlush = True
                    ' SMTP replies must end with CRLF, whatever the platform's newline is.
                    escritor.NewLine = vbCrLf
                    escritor.WriteLine("220 teste")
                    Dim m As New Mensagem
                    Dim linha As String = leitor.ReadLine()
                    Do Until linha Is Nothing OrElse linha = "QUIT"
                        If linha.StartsWith("EHLO") Then
                            escritor.WriteLine("250-teste")
                            ' The hyphen marks a continued EHLO reply, and AUTH PLAIN is the only
                            ' extension offered.
                            escritor.WriteLine("250 AUTH PLAIN")
                        ElseIf linha.StartsWith("AUTH PLAIN ") Then
                            ' Base64 of NUL, user, NUL, password.
                            m.Login = Text.Encoding.UTF8.GetString(Convert.FromBase64String(linha.Substring(11))).Substring(1).Replace(ChrW(0), " ")
                            escritor.WriteLine("235 ok")
                        ElseIf linha.StartsWith("RCPT TO:") Then
                            m.Destinatarios.Add(linha.Substring(8).Trim("<"c, ">"c))
                            escritor.WriteLine("250 ok")
                        ElseIf linha = "DATA" Then
                            escritor.WriteLine("354 ok")
                            linha = leitor.ReadLine()
                            ' Lines are kept, with CRLF added back, up to the lone "." that ends
                            ' DATA.
                            Do Until linha Is Nothing OrElse linha = "."
                                m.Dados &= linha & vbCrLf
                                linha = leitor.ReadLine()
                            Loop
                            ' A message is recorded only when its DATA is complete, so a session
                            ' without DATA adds nothing.
                            Recebidas.Enqueue(m)
                            escritor.WriteLine("250 ok")
                        Else
                            ' Every other command, such as MAIL FROM, is accepted without being
                            ' looked at.
                            escritor.WriteLine("250 ok")
                        End If
                        linha = leitor.ReadLine()
                    Loop
                    ' 221 is sent only in answer to QUIT, not when the client simply closed the
                    ' connection.
                    If linha IsNot Nothing Then escritor.WriteLine("221 ok")
                End Using
            Loop
        Catch ex As Exception
            ' Dispose stops the listener, which ends AcceptTcpClient.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes AcceptTcpClient throw, and the catch in Atender then ends
        ' the loop.
        ouvinte.Stop()
    End Sub

End Class

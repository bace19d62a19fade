''' <summary>
''' Sends one e-mail configured entirely by command-line arguments and reports progress and errors
''' in a frmMsg window. Main copies the arguments and requires at least two. Unless the first is the
''' literal "GO.SOFT", it also requires the second to match a code computed from the first. It then
''' turns each "/KEY:value" argument, parsed by Argumento, into settings on a clsMail and sends. The
''' outcome is recorded as text files in the startup folder, named from the TAB and DOCID values,
''' and "/OFF:1" keeps the window hidden unless sending fails.
''' </summary>
Module Modulo

    Sub Main()
        Dim arg As New ArrayList
        Dim msg As frmMsg
        Dim cod As String
        Dim cod64 As String
        Dim cr As cls2004Criptar

        Dim mail As clsMail

        Try
            ' If copying fails, a message box appears but execution continues, so the count checks
            ' below still apply to whatever was copied.
            For i As Integer = 0 To My.Application.CommandLineArgs.Count - 1
                arg.Add(My.Application.CommandLineArgs(i))
            Next i
        Catch ex As Exception
            MsgBox("Falha na comunicação:" & ex.Message)
        End Try

        msg = New frmMsg
        With My.Application.Info.Version
            msg.Titulo = "Enviar email v" & .Major & "." & .Minor & "." & .Build
        End With

        ' The first argument is the call code and the second its check value, so both checks end
        ' the run with a dialog before any mail is built.
        If arg.Count <= 0 Then
            msg.Show()
            msg.MostarMsg("Pedido de execução é inválido...")
            Exit Sub
        End If

        If arg.Count < 2 Then
            msg.Show()
            msg.MostarMsg("Argumentos para execução são inválidos...")
            Exit Sub
        End If

        cod = CStr(arg.Item(0))
        cod64 = CStr(arg.Item(1))

        cr = New cls2004Criptar
        ' Any code other than "GO.SOFT" is encrypted with "EM9", and the result in CodigoSeguranca
        ' must equal the second argument exactly.
        If cod <> "GO.SOFT" Then
            cr.DoEncrypta(cod, "EM9")
            If cr.CodigoSeguranca <> cod64 Then
                msg.Show()
                msg.MostarMsg("Validação da chamada deu inválida...")
                Exit Sub
            End If
        End If


        '///////////////////
        ' CLASS MAIL
        '//////////////////////

        mail = New clsMail
        Dim tChave As String = ""
        Dim tValor As String = ""
        Dim tTab As String = ""
        Dim tDocID As String = ""

        Dim cmdline As String = arg.Item(0)

        Dim ADDTO As Boolean = False
        Dim OFF_MESSAGE As Boolean = False
        ' Index 0, the code, is never parsed as an option, while index 1 goes through Argumento
        ' like any other and counts only if it has the /KEY:value form.
        For i As Integer = 1 To arg.Count - 1

            cmdline = cmdline & " " & arg.Item(i)

            If Argumento(arg.Item(i), tChave, tValor) Then
                ' Argumento upper-cases keys, so "/Subject:x" matches SUBJECT, and unknown keys
                ' are ignored; for single-value keys a repeated key keeps the last value.
                Select Case tChave
                    Case "SUBJECT"
                        mail.Assunto = tValor
                    Case "TO"
                        ' A blank TO is skipped and does not set ADDTO, so only a non-blank
                        ' recipient allows sending.
                        If tValor.Trim.Length > 0 Then
                            mail.AddTO(tValor)
                            ADDTO = True
                        End If
                    Case "CC"
                        If tValor.Trim.Length > 0 Then
                            mail.AddCC(tValor)
                        End If
                    Case "BCC"
                        If tValor.Trim.Length > 0 Then
                            mail.AddBCC(tValor)
                        End If
                    Case "USER"
                        mail.SMTP_User = tValor
                    Case "NAME"
                        mail.SMTP_NameUser = tValor
                    Case "PWD"
                        ' PWD is decrypted with the second argument as key, whereas PWDX takes the
                        ' password as given.
                        cr.DoDescrypta(tValor, cod64)
                        mail.SMTP_Senha = cr.Texto()
                    Case "PWDX"
                        mail.SMTP_Senha = tValor
                    Case "HOST"
                        mail.SMTP_Envio = tValor
                    Case "V"
                        ' V and HTML become False only for "N" in either case, so "/V:" with no
                        ' value gives True; SSL, by contrast, is True only for "S".
                        mail.SMTP_Validar = (tValor.ToUpper <> "N")
                    Case "FILE"
                        mail.AddFileAttach(tValor)
                    Case "MSG"
                        mail.FileMSG = tValor
                    Case "HTML"
                        mail.MsgIsHTML = (tValor.ToUpper <> "N")
                    Case "TAB"
                        tTab = tValor
                    Case "DOCID"
                        tDocID = tValor
                    Case "SSL"
                        mail.EnableSSL = (tValor.ToUpper = "S")
                    Case "PORT"
                        Try
                            ' "/PORT:587" sets UsePort and SendPort 587, while zero, negative or
                            ' non-numeric values are ignored because the conversion error is
                            ' swallowed.
                            If CInt(tValor) > 0 Then
                                mail.UsePort = True
                                mail.SendPort = CInt(tValor)
                            End If
                        Catch ex As Exception
                        End Try
                    Case "OFF"
                        'off message
                        Try
                            ' Only exactly 1 suppresses the window; "/OFF:0" or text leaves it
                            ' shown.
                            If CInt(tValor) = 1 Then OFF_MESSAGE = True
                        Catch ex As Exception
                        End Try

                End Select
            End If


        Next

        If Not OFF_MESSAGE Then
            msg.Show()
            msg.mensagem = "Preparar e Enviar e-mail..."
        End If

        Try
            ' Clears any error file from an earlier run before sending, so a stale one is not read
            ' as this run's result; TAB "5" and DOCID "12" give "EM5_D12.txt".
            IO.File.Delete(Application.StartupPath & "\EM" & tTab & "_D" & tDocID & ".txt")
        Catch ex As Exception

        End Try

        Dim isSent As Boolean = True
        Dim msgEString As String = ""

        With mail
            ' With no recipient, EnviarEmailv2 is not called at all.
            If Not ADDTO Then
                isSent = False
                msgEString = "Mensagem não tem destinatário..."
            ElseIf Not .EnviarEmailv2() Then
                isSent = False
                msgEString = .Mensagem
            End If

            If isSent Then
                ' When OFF was given the form was never shown, so it is only released rather than
                ' closed.
                If OFF_MESSAGE Then
                    msg = Nothing
                Else
                    msg.Close()
                End If

                If tDocID.Length > 0 Then
                    Try
                        ' On success with a DOCID, the matching T file is deleted.
                        IO.File.Delete(Application.StartupPath & "\T" & tTab & "_D" & tDocID & ".txt")
                    Catch ex As Exception

                    End Try
                End If
            Else

                If tDocID.Length > 0 Then
                    Try
                        ' On failure the error text is written as UTF-8 to the same EM file that
                        ' was cleared before sending.
                        IO.File.WriteAllText(Application.StartupPath & "\EM" & tTab & "_D" & tDocID & ".txt", msgEString, System.Text.Encoding.UTF8)
                    Catch ex As Exception

                    End Try

                End If

                If Not OFF_MESSAGE Then
                    ' MostarMsg shows the error modally, so Main returns only after OK is pressed.
                    msg.MostarMsg(msgEString)
                End If

            End If
        End With

    End Sub

    ''' <summary>
    ''' Returns True only for "/KEY:value"; the key is the text between the slash and the first
    ''' colon, upper-cased, so "/Port:25" gives "PORT" and "25", and later colons stay in the value.
    ''' On False, Chave and Valor keep their previous contents.
    ''' </summary>
    Private Function Argumento(ByVal p As String, ByRef Chave As String, ByRef Valor As String) As Boolean
        Dim ok As Boolean
        Dim nPos As Integer

        ok = p.StartsWith("/")
        nPos = p.IndexOf(":")

        If ok Then
            If nPos < 0 Then
                ok = False
            Else
                Chave = p.Substring(1, nPos - 1).ToUpper()
                Valor = p.Substring(nPos + 1)
            End If
        End If

        Return ok
    End Function

End Module

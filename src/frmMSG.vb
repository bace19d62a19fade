''' <summary>
''' Status window for Main: Titulo sets the caption, mensagem updates the label during sending, and
''' MostarMsg turns the window into a modal message with an OK button, also saving the text to
''' LastErroEmail.txt in the startup folder.
''' </summary>
Public Class frmMsg

    WriteOnly Property mensagem() As String
        Set(ByVal value As String)
            With LblMsg
                ' Stretches the label to the OK button's right edge, whereas MostarMsg narrows it
                ' to stop 2 pixels short of the button.
                .Width = Me.btn_OK.Left + Me.btn_OK.Width - .Left

            End With
            LblMsg.Text = value
            Me.Refresh()
        End Set

    End Property

    WriteOnly Property Titulo() As String
        Set(ByVal value As String)
            Me.Text = value
            Me.Refresh()
        End Set
    End Property

    Public Sub MostarMsg(ByVal s As String)
        Me.Opacity = 100
        Me.Refresh()

        With Me.LblMsg
            .Width = Me.btn_OK.Left - .Left - 2
            .Text = s
            IO.File.WriteAllText(Application.StartupPath & "\LastErroEmail.txt", s)
            Me.btn_OK.Visible = True
        End With
        ' Hiding first is needed because ShowDialog cannot be called on a form that is already
        ' visible.
        Me.Hide()
        Me.ShowDialog()
    End Sub

    Private Sub btn_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_OK.Click
        Me.Close()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    End Sub
End Class

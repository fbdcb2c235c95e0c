''' <summary>
''' Accepts the dialog with an OK result only when the API key box, after trimming and writing the
''' trimmed text back, is non-empty; otherwise it prompts for a key. Clicking the link label opens
''' its own text through the shell.
''' </summary>
Public Class frmPreferences

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        ApiKeyTextBox.Text = Trim(ApiKeyTextBox.Text)
        If Len(ApiKeyTextBox.Text) > 0 Then
            Try

                DialogResult = System.Windows.Forms.DialogResult.OK

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkCancel, "Error")
            End Try
        Else
            MsgBox("Please enter your API key.")
        End If

    End Sub

    Private Sub LinkLabel1_Click(sender As Object, e As EventArgs) Handles LinkLabel1.Click
        Process.Start(LinkLabel1.Text)
    End Sub

End Class

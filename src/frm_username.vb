''' <summary>
''' Collects a username and password into the shared gl_sFormUsername and gl_sFormPasswort, and
''' Cancel sets both to Nothing so callers reading them after the dialog can tell no credentials
''' were given.
''' </summary>
Public Class frm_username

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        gl_sFormUsername = txt_Username.Text
        gl_sFormPasswort = txt_Password.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        gl_sFormUsername = Nothing
        gl_sFormPasswort = Nothing
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

End Class

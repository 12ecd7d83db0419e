Public Class DSWSLogin

    Private Sub cmdLogin_Click(sender As System.Object, e As System.EventArgs) Handles cmdLogin.Click
        Dim sResponse As String = get_rest_token(txtDSID.Text, txtDSPWD.Text)
        If sResponse = "OK" Then
            gUID = txtDSID.Text
            gPASS = txtDSPWD.Text
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            ' The form stays open for another try.
            alertUser(sResponse)
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ' Closing the form any way but a successful login marks the login as cancelled, which
    ' ObtainLoginToken turns into "FAIL".
    Private Sub DSWSLogin_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult <> Windows.Forms.DialogResult.OK Then
            gToken = "Login cancelled"
        End If
    End Sub
End Class

Public Class DatastreamSeriesPicker

    ' The page hands the selection back by navigating to its return address, with the selection
    ' in the fragment. That navigation is not followed: ExtractCodes reads gFragment after
    ' ShowDialog returns.
    Private Sub WebBrowser1_Navigating(sender As Object, e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        If e.Url.Fragment.Contains("mnemonicList=") Then
            gFragment = e.Url.Fragment
            LogToFile("Series Picker", "Returned fragment: " & gFragment)
            e.Cancel = True
            Me.Close()
        End If
    End Sub

    ' A page holding one of the gREDIRECTTEXT entries means the picker page was not reached.
    Private Sub WebBrowser1_DocumentCompleted(sender As Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Dim sText As String = WebBrowser1.DocumentText.ToLower
        For Each sRedirect As String In gREDIRECTTEXT
            If sRedirect <> "" AndAlso sText.Contains(sRedirect.ToLower) Then
                LogToFile("Series Picker", "Redirect detected: " & sRedirect)
                alertUser("The series picker page could not be reached." & vbCr & "Please check your network connectivity to " & gProtocol & gSERVERADDRESS)
                Me.Close()
                Exit For
            End If
        Next
    End Sub
End Class

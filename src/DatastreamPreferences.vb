' Modal dialog for the default series category and the silent flag. It fills its controls from
' shared globals and writes gSilent on OK, and it reports OK or Cancel through DialogResult, which
' ConfigurePreferences checks before reading cmbCategory.
Imports System.Windows.Forms

Public Class DatastreamPreferences

    Private Sub cmdSetPrefs_Click(sender As System.Object, e As System.EventArgs) Handles cmdSetPrefs.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK

        gSilent = chkSilent.Checked
        Me.Close()

    End Sub

    Private Sub DatastreamPreferences_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        For Each kvp As KeyValuePair(Of String, Integer) In gSeriesCategory
            cmbCategory.Items.Add(kvp.Key)
        Next
        If gCategory <> "" Then
            ' FindStringExact returns -1 when the category is not listed, leaving nothing
            ' selected.
            cmbCategory.SelectedIndex = cmbCategory.FindStringExact(gCategory)
        End If
        chkSilent.Checked = gSilent
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class

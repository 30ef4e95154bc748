''' <summary>
''' Collects the dataset-wide details (data type and title are required) in a dialog whose
''' DialogResult tells the caller whether to use them. The help buttons only show a message box
''' explaining each field. The OK button checks the two required inputs and closes with OK only when
''' both are set. Otherwise it leaves the dialog open and sends the user to the first missing input.
''' The Cancel button closes without setting a result.
''' </summary>
Public Class frmNetCDFglobalInfo

    Private Sub btnHelpTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelpTitle.Click
        MsgBox("data set title (not specific to any one variable).", MsgBoxStyle.Information, "Help")
    End Sub

    Private Sub btnHelpComments_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelpComments.Click
        MsgBox("Miscellaneous information about the data, that cannot be described in any of the other available attributes. e.g. how the data was made", MsgBoxStyle.Information, "Help")
    End Sub


    Private Sub btnHelpInstitution_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelpInstitution.Click
        MsgBox("The institution(s) that generated the dataset.", MsgBoxStyle.Information, "Help")
    End Sub

    Private Sub btnHelpReferences_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelpReferences.Click
        MsgBox("A website/URL where users can get more information about the dataset.", MsgBoxStyle.Information, "Help")
    End Sub

    Private Sub btnHelpCitation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelpCitation.Click
        MsgBox("The official citation for the dataset.", MsgBoxStyle.Information, "Help")
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' A SelectedIndex of -1 means no data type is chosen, and only an empty title is rejected,
        ' so a title of just spaces passes.
        If cmbDataType.SelectedIndex <> -1 And txtTitle.Text <> "" Then
            Me.DialogResult = Windows.Forms.DialogResult.OK

            Me.Close()
            Exit Sub
        Else
            MsgBox("please complete the required information.")
            ' Resetting to None keeps a modally shown form open after the click.
            Me.DialogResult = Windows.Forms.DialogResult.None
            ' The data type is checked first, so when both inputs are missing only the combo box
            ' drops open.
            If cmbDataType.SelectedIndex = -1 Then
                cmbDataType.DroppedDown = True
            ElseIf txtTitle.Text = "" Then
                txtTitle.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the dialog is shown modally, closing it this way makes the caller see
    ''' DialogResult.Cancel.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class

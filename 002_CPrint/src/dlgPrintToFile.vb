''' <summary>
''' Collects an output folder and file type for printing to a file. Loading preselects the startup
''' folder and the fifth file type. Choosing a type shows the JPEG options panel for index 0 or the
''' TIFF panel for index 1. OK or Cancel closes the dialog with the matching DialogResult.
''' </summary>
Public Class dlgPrintToFile

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub dlgPrintToFile_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        dlgFolderBr.SelectedPath = Application.StartupPath
        ' Changing the index from its unset value raises SelectedIndexChanged, whose Else branch
        ' already hides both panels.
        cmbFileType.SelectedIndex = 4
        pnlJPEG.Visible = False
        pnlTiFF.Visible = False
    End Sub

    Private Sub btnSelectF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectF.Click
        ' The returned DialogResult is ignored, so a cancelled browse leaves SelectedPath at its
        ' previous value.
        dlgFolderBr.ShowDialog()
    End Sub

    Private Sub cmbFileType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFileType.SelectedIndexChanged
        With cmbFileType
            Select Case .SelectedIndex
                Case 0 'jpeg
                    pnlJPEG.Visible = True
                    pnlTiFF.Visible = False
                Case 1 'tiff
                    pnlJPEG.Visible = False
                    pnlTiFF.Visible = True
                ' Any other index, including -1 when nothing is selected, hides both option
                ' panels.
                Case Else
                    pnlJPEG.Visible = False
                    pnlTiFF.Visible = False
            End Select
        End With
    End Sub

End Class

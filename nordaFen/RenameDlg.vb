''' <summary>
''' Dialog for a new file name with a fixed extension: SetExt shows it, OK stays disabled while the
''' name box is empty, and OK joins name and extension into NewName.
''' </summary>
Public Class RenameDlg

    Public NewName As String = ""

    Public Sub SetExt(ByVal ext As String)
        LabelExt.Text = "." + ext
        LabelExt.Refresh()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' E.g. "report" with SetExt("docx") gives "report.docx"; on Cancel NewName keeps its prior
        ' value.
        NewName = TextNewName.Text + LabelExt.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub TextNewName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextNewName.TextChanged
        If TextNewName.TextLength > 0 Then
            OK_Button.Enabled = True
        Else
            OK_Button.Enabled = False
        End If
    End Sub
End Class

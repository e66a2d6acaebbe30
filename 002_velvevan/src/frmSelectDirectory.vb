''' <summary>
''' Asks for the folder a data set is copied to: DataName is the prompt, SelectedPath the folder,
''' set beforehand as the proposal and read back after the dialog closes.
''' </summary>
Public Class frmSelectDirectory

    Public Property DataName() As String
        Get
            Return lblDataName.Text
        End Get
        Set(ByVal value As String)
            lblDataName.Text = value
        End Set
    End Property

    Public Property SelectedPath() As String
        Get
            Return txtPath.Text
        End Get
        Set(ByVal value As String)
            txtPath.Text = value
        End Set
    End Property

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using dlg As New FolderBrowserDialog
            dlg.Description = lblDataName.Text
            dlg.SelectedPath = txtPath.Text
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtPath.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class

''' <summary>
''' drabeTia as a program uses it: a list sorted by the clicked column, a required text box, a
''' cryptCtrl round trip and the list exported as CSV (Shift_JIS) to the path given on the command
''' line (default: example.csv in the temporary folder).
''' </summary>
Public Class frmExample
    Inherits Form

    Private ReadOnly lvItems As New lsListView With {.Dock = DockStyle.Fill}
    Private ReadOnly txtName As New lsTextBox With {.Dock = DockStyle.Top, .IsInputRequired = True}
    Private ReadOnly lblStatus As New Label With {.Dock = DockStyle.Bottom, .Height = 48}

    Public Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.Run(New frmExample(If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "example.csv"))))
    End Sub

    Public Sub New(ByVal pCsvPath As String)
        Text = "drabeTia example"
        ClientSize = New Size(360, 240)
        Controls.AddRange(New Control() {lvItems, txtName, lblStatus})
        Dim vData As New DataSet
        Dim vTable As DataTable = vData.Tables.Add("items")
        vTable.Columns.Add("コード")
        vTable.Columns.Add("名前")
        vTable.Rows.Add("3", "佐藤")
        vTable.Rows.Add("1", "山田")
        vTable.Rows.Add("2", "鈴木")
        lvItems.Columns.Add("コード", 80)
        lvItems.Columns.Add("名前", 200)
        For Each vRow As DataRow In vTable.Rows
            lvItems.Items.Add(New ListViewItem(New String() {CStr(vRow(0)), CStr(vRow(1))}))
        Next
        lvItems.lvSorter = New ListViewItemComparer

        Dim vSecret As String = cryptCtrl.EncryptString("秘密のメモ", "example-key")
        Dim vCsv As New csvExportItem With {.FileName = pCsvPath, .DataSet = vData}
        vCsv.Export()
        lblStatus.Text = String.Format("{0} -> {1}{2}CSV: {3}", vSecret, cryptCtrl.DecryptString(vSecret, "example-key"), vbCrLf, pCsvPath)
    End Sub

End Class

Public Class drabeTiaTests

    Private Shared ReadOnly vRm As New Resources.ResourceManager("Tests.Messages", GetType(drabeTiaTests).Assembly)

    <Fact>
    Public Sub codedMessageShowsTheCallersResourceText()
        Dim vInfo As New systemInfoItem("TEST", "Test", "Alranix Inc.", "1.0", "", "", vRm, "appIcon")
        Dim vMsgInfo As New appException(vInfo, vRm)

        Dim vEx As New appException("W001", MessageBoxIcon.Warning, MessageBoxButtons.OK, vMsgInfo, Nothing, "", Nothing, Nothing, "")
        Assert.Equal("ファイルが見つかりません。", vEx.Message)

        Dim vWithCause As New appException("E000", MessageBoxIcon.Error, MessageBoxButtons.OK, vMsgInfo, New Exception("disk full"), "", Nothing, Nothing, "")
        Assert.Equal("処理中にエラーが発生しました。（disk full）", vWithCause.Message)
    End Sub

    Private Class clickableListView
        Inherits lsListView
        Public Sub clickColumn(ByVal pColumn As Integer)
            OnColumnClick(New ColumnClickEventArgs(pColumn))
        End Sub
    End Class

    <Fact>
    Public Sub listViewSortsByTheClickedColumn()
        Using vForm As New Form, vList As New clickableListView With {.View = View.Details}
            vForm.Controls.Add(vList)
            vForm.Show()
            vList.Columns.Add("name")
            vList.Columns.Add("code")
            vList.Items.Add(New ListViewItem({"b", "2"}))
            vList.Items.Add(New ListViewItem({"c", "1"}))
            vList.Items.Add(New ListViewItem({"a", "3"}))
            vList.lvSorter = New ListViewItemComparer

            vList.clickColumn(1)
            Assert.Equal({"c", "b", "a"}, vList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())

            vList.clickColumn(1)
            Assert.Equal({"a", "b", "c"}, vList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub sqlCeItemStoresAndReadsBackARow()
        Dim vPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
        File.WriteAllBytes(vPath, New Byte() {})
        Dim vConn As Common.DbConnection = dbItems.sqlce.sqlCeItem.Connect(Nothing, vPath, "", "TEST")
        Try
            dbItem.executeSQL(vConn, "CREATE TABLE m_user (id int NOT NULL PRIMARY KEY, name nvarchar(20), active bit, born datetime, note nvarchar(20))")
            Dim vParams As ArrayList = Nothing
            vParams = dbItem.setDbParameter(vConn, vParams, "@id", 7)
            vParams = dbItem.setDbParameter(vConn, vParams, "@name", "山田")
            vParams = dbItem.setDbParameter(vConn, vParams, "@active", True)
            vParams = dbItem.setDbParameter(vConn, vParams, "@born", New Date(2001, 2, 3))
            dbItem.executeSQL(vConn, "INSERT INTO m_user (id, name, active, born, note) VALUES (@id, @name, @active, @born, NULL)", vParams)

            Using vDr As Common.DbDataReader = dbItem.getDataReader(vConn, "SELECT * FROM m_user")
                Assert.True(vDr.Read())
                Assert.Equal(7, dbItem.getIntField(vDr, "id", False))
                Assert.Equal("山田", dbItem.getStringField(vDr, "name", False))
                Assert.True(dbItem.getBoolField(vDr, "active", False))
                Assert.Equal(New Date(2001, 2, 3), dbItem.getDateTimeField(vDr, "born", False))
                Assert.Equal("none", dbItem.getStringField(vDr, "note", True, "none"))
            End Using
        Finally
            dbItem.Disconnect(vConn)
            File.Delete(vPath)
        End Try
    End Sub

End Class

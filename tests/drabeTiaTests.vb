''' <summary>
''' Exercises the program's library classes one job per test: coded error messages, list view
''' sorting, moving and colouring, a SQL Server Compact round trip and schema updates, text
''' protection, CSV export, logging, running external programs, registry settings, downloads, form
''' layout and the text helpers. Each test builds its own fixture and removes it in a Finally block
''' or a Using block. Fixtures include files and folders under the temp path with GUID names,
''' registry keys under a unique product name, forms shown in-process and a loopback HTTP listener.
''' The only state the tests share is the read-only resource manager. The last test repoints the
''' process-wide SystemDrive variable, so it sits in its own class in the SystemDrive collection.
''' </summary>
Public Class drabeTiaTests

    ''' <summary>
    ''' One resource manager over the test assembly's "Tests.Messages" resources, shared by every
    ''' test; it is handed both to systemInfoItem and to appException, so message codes such as W001
    ''' are looked up in the caller's resources rather than the library's.
    ''' </summary>
    Private Shared ReadOnly vRm As New Resources.ResourceManager("Tests.Messages", GetType(drabeTiaTests).Assembly)

    <Fact>
    Public Sub codedMessageShowsTheCallersResourceText()
        Dim vInfo As New systemInfoItem("TEST", "Test", "Alranix Inc.", "1.0", "", "", vRm, "appIcon")
        ' This appException is only the message source that the coded constructor below receives;
        ' it is not thrown.
        Dim vMsgInfo As New appException(vInfo, vRm)

        ' The code "W001" is resolved through vMsgInfo, and Message is expected to be the resource
        ' text itself, with no code or prefix added.
        Dim vEx As New appException("W001", MessageBoxIcon.Warning, MessageBoxButtons.OK, vMsgInfo, Nothing, "", Nothing, Nothing, "")
        Assert.Equal("ファイルが見つかりません。", vEx.Message)

        ' With an inner exception, the expected Message is the resource text followed by the
        ' cause's own message in full-width parentheses, so "disk full" ends up as "（disk full）".
        Dim vWithCause As New appException("E000", MessageBoxIcon.Error, MessageBoxButtons.OK, vMsgInfo, New Exception("disk full"), "", Nothing, Nothing, "")
        Assert.Equal("処理中にエラーが発生しました。（disk full）", vWithCause.Message)
    End Sub

    ''' <summary>
    ''' Subclass that only widens access: OnColumnClick is protected, so clickColumn lets the test
    ''' raise a header click without any mouse input.
    ''' </summary>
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
            ' The comparer is assigned after the rows are added; the test only expects sorting to
            ' happen in response to a column click.
            vList.lvSorter = New ListViewItemComparer

            ' The first click on column 1 sorts ascending by the code text: rows c/1, b/2, a/3
            ' give c, b, a.
            vList.clickColumn(1)
            Assert.Equal({"c", "b", "a"}, vList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())

            ' A second click on the same column reverses the order: codes 3, 2, 1 give a, b, c.
            vList.clickColumn(1)
            Assert.Equal({"a", "b", "c"}, vList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub sqlCeItemStoresAndReadsBackARow()
        ' A GUID file name keeps runs and parallel tests from sharing a database file.
        Dim vPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
        ' A zero-byte file is created first, and Connect is expected to open it and work on it as
        ' an empty database.
        File.WriteAllBytes(vPath, New Byte() {})
        Dim vConn As Common.DbConnection = dbItems.sqlce.sqlCeItem.Connect(Nothing, vPath, "", "TEST")
        Try
            dbItem.executeSQL(vConn, "CREATE TABLE m_user (id int NOT NULL PRIMARY KEY, name nvarchar(20), active bit, born datetime, note nvarchar(20))")
            ' The list starts as Nothing; each setDbParameter call returns the list with the new
            ' parameter added, so its result has to be assigned back every time.
            Dim vParams As ArrayList = Nothing
            vParams = dbItem.setDbParameter(vConn, vParams, "@id", 7)
            vParams = dbItem.setDbParameter(vConn, vParams, "@name", "山田")
            vParams = dbItem.setDbParameter(vConn, vParams, "@active", True)
            vParams = dbItem.setDbParameter(vConn, vParams, "@born", New Date(2001, 2, 3))
            ' note is inserted as NULL on purpose, so the read below reaches the default-value
            ' branch.
            dbItem.executeSQL(vConn, "INSERT INTO m_user (id, name, active, born, note) VALUES (@id, @name, @active, @born, NULL)", vParams)

            Using vDr As Common.DbDataReader = dbItem.getDataReader(vConn, "SELECT * FROM m_user")
                Assert.True(vDr.Read())
                ' The last argument is False for columns that hold a value; for note it is True,
                ' and then the fourth argument "none" is expected back for a NULL field.
                Assert.Equal(7, dbItem.getIntField(vDr, "id", False))
                Assert.Equal("山田", dbItem.getStringField(vDr, "name", False))
                Assert.True(dbItem.getBoolField(vDr, "active", False))
                Assert.Equal(New Date(2001, 2, 3), dbItem.getDateTimeField(vDr, "born", False))
                Assert.Equal("none", dbItem.getStringField(vDr, "note", True, "none"))
            End Using
            ' The third argument is a WHERE condition as text; id 7 was inserted and id 8 was not.
            Assert.True(dbItem.getIsExists(vConn, "m_user", "id = 7"))
            Assert.False(dbItem.getIsExists(vConn, "m_user", "id = 8"))
        Finally
            ' The connection is closed before the file is deleted, so the file is no longer held
            ' by it.
            dbItem.Disconnect(vConn)
            File.Delete(vPath)
        End Try
    End Sub

    ' ---------------------------------------------------------------- one test a job

    <Fact>
    Public Sub textProtectionRoundTrips()
        ' Encrypting with a key must change the text, and decrypting with the same key must give
        ' back the original, Japanese characters included.
        Dim vSecret As String = cryptCtrl.EncryptString("秘密のメモ", "key-1")
        Assert.NotEqual("秘密のメモ", vSecret)
        Assert.Equal("秘密のメモ", cryptCtrl.DecryptString(vSecret, "key-1"))
        ' An empty cipher text is expected to come back as an empty string rather than raise an
        ' error.
        Assert.Equal("", cryptCtrl.DecryptString("", "key-1"))
        ' The stretched result is expected to be 64 characters long, the same for equal inputs,
        ' and different when only the user changes, so the user name works as the salt.
        Assert.Equal(64, cryptCtrl.GetStretchedPassword("pw", "user1", 3).Length)
        Assert.Equal(cryptCtrl.GetStretchedPassword("pw", "user1", 3), cryptCtrl.GetStretchedPassword("pw", "user1", 3))
        Assert.NotEqual(cryptCtrl.GetStretchedPassword("pw", "user1", 3), cryptCtrl.GetStretchedPassword("pw", "user2", 3))
        Assert.NotEqual(cryptCtrl.GetSaltedPassword("pw", "user1"), cryptCtrl.GetSaltedPassword("pw", "user2"))
        Dim vTrans As New transCharCtrl
        ' The expected value maps only the characters "0A9F" and leaves "-z" as it was; decrypting
        ' applies the reverse mapping to get the input back.
        Assert.Equal("XCRY-z", vTrans.EncryptoDecrypto(transCharCtrl.ENCRYPTO_MODE.Encrypto, "0A9F-z"))
        Assert.Equal("0A9F-z", vTrans.EncryptoDecrypto(transCharCtrl.ENCRYPTO_MODE.Decrypto, "XCRY-z"))
    End Sub

    <Fact>
    Public Sub csvExportWritesTheDataSet()
        Dim vPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        Dim vData As New DataSet
        Dim vTable As DataTable = vData.Tables.Add("t")
        vTable.Columns.Add("名前")
        vTable.Columns.Add("note")
        vTable.Columns.Add("n", GetType(Integer))
        ' The note value holds both a comma and double quotes, so the export has to quote the
        ' field and escape the quotes inside it.
        vTable.Rows.Add("山田", "a,""b""", 1)
        ' DBNull is expected to be written as an empty quoted field.
        vTable.Rows.Add("佐藤", DBNull.Value, 2)
        Try
            Dim vCsv As New csvExportItem With {.FileName = vPath, .DataSet = vData}
            vCsv.Export()
            ' Every field is expected in double quotes, the header and the integer column
            ' included, with embedded quotes doubled: a,"b" becomes "a,""b""". The file is read as
            ' Shift_JIS, the encoding the export is expected to use.
            Assert.Equal({"""名前"",""note"",""n""", """山田"",""a,""""b"""""",""1""", """佐藤"","""",""2"""},
                         File.ReadAllLines(vPath, Text.Encoding.GetEncoding("Shift_JIS")))
        Finally
            File.Delete(vPath)
        End Try
    End Sub

    <Fact>
    Public Sub logsAreWritten()
        ' The folder is not created here, so logCtrl has to create it.
        Dim vDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Try
            ' The YYYYMMDD part of the name pattern is expected to be replaced by today's date in
            ' yyyyMMdd form, which is how the file name is built below.
            Using vLog As New logCtrl(vDir, "app_YYYYMMDD.log")
                vLog.Write(logCtrl.LOG_ALIGN.Warning, "容量不足")
                ' writeShared writes through the given instance, so both entries land in the same
                ' file.
                logCtrl.writeShared(vLog, logCtrl.LOG_ALIGN.Info, "再開")
            End Using
            Dim vLines As String() = File.ReadAllLines(Path.Combine(vDir, "app_" & Now.ToString("yyyyMMdd") & ".log"), Text.Encoding.GetEncoding("Shift_JIS"))
            Assert.Equal(2, vLines.Length)
            ' The expected line format is a dot-separated date with a dot after the day, a space,
            ' the time, the level mark (■警告■ for Warning) and then the text.
            Assert.Matches("^\d{4}\.\d{2}\.\d{2}\. \d{2}:\d{2}:\d{2} ■警告■ 容量不足$", vLines(0))
            Assert.EndsWith("□情報□ 再開", vLines(1))
        Finally
            Directory.Delete(vDir, True)
        End Try

        ' Console output is redirected so the dLog output can be inspected; the old writer is put
        ' back in Finally so later tests still write to the real console.
        Dim vOut As New StringWriter
        Dim vOld As TextWriter = Console.Out
        Console.SetOut(vOut)
        Try
            Dim vShown As New dLog(True)
            ' No Start was called, so the first line carries "NOT STARTED!"; the second line is
            ' expected to carry a time instead, so the first Debug call leaves the timer running.
            vShown.Debug("first")
            vShown.Debug("second")
            ' A dLog created with False is expected to print nothing, even after Start.
            Dim vHidden As New dLog(False)
            vHidden.Start()
            vHidden.Debug("hidden")
        Finally
            Console.SetOut(vOld)
        End Try
        Dim vText As String = vOut.ToString()
        Assert.Contains("first === NOT STARTED!", vText)
        Assert.Matches("second === \d{2}:\d{2}:\d{2}", vText)
        Assert.DoesNotContain("hidden", vText)
    End Sub

    <Fact>
    Public Sub waitWindowRunsAProgramAndReturnsItsExitCode()
        Dim vScript As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sh")
        ' The script writes its first argument to a file next to itself and exits with 3; "$1" is
        ' quoted, so the check below proves the whole argument text reaches the script as one
        ' argument.
        File.WriteAllText(vScript, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & vScript & ".out""" & vbLf & "exit 3" & vbLf)
        ' Process.Start runs the file directly, so it needs the execute bit; chmod and /bin/sh
        ' mean this test expects a Unix-like host.
        Process.Start("chmod", "+x " & vScript).WaitForExit()
        Try
            Using vForm As New Form
                vForm.Show()
                ' The exit code 3 is expected back, and the form passed as owner is expected to be
                ' visible again once the program ends.
                Assert.Equal(3, util.getProcessExitCodeWithWaitWindow(vScript, "two words", vForm, Nothing))
                Assert.True(vForm.Visible)
            End Using
            Assert.Equal("two words", File.ReadAllText(vScript & ".out").Trim())
            ' A path that does not exist gives the NotFound code rather than an exception.
            Assert.Equal(util.APL_RETURN_CODE.NotFound, CType(util.getProcessExitCode(vScript & ".none", ""), util.APL_RETURN_CODE))
            Assert.Equal(util.APL_RETURN_CODE.NotFound, CType(util.getRunningProcessCode(vScript & ".none", "", False), util.APL_RETURN_CODE))
            ' With the fourth argument True, the program's own exit code 3 is returned.
            Assert.Equal(3, util.getRunningProcessCode(vScript, "x", False, True))
            ' A program that ends normally is expected to report NormalEnd.
            Assert.Equal(util.APL_RETURN_CODE.NormalEnd, CType(util.getRunningProcessCode("/bin/sleep", "3", False), util.APL_RETURN_CODE))
        Finally
            File.Delete(vScript)
            File.Delete(vScript & ".out")
        End Try
    End Sub

    <Fact>
    Public Sub systemInfoRegistryAndNetwork()
        ' A GUID in the product name keeps the registry key Software\<name> under HKCU unique; the
        ' Finally block deletes the whole tree.
        Dim vProduction As String = "drabeTiaTests" & Guid.NewGuid().ToString("N")
        Dim vInfo As New systemInfoItem("SYS", "アプリ", vProduction, "1.2", systemInfoItem.getSPinfo(3, ""), "", Nothing, "")
        Try
            ' The expected title is the name, the version and the text from getSPinfo(3, ""),
            ' separated by spaces.
            Assert.Equal("アプリ 1.2 SP3", vInfo.getAplTitle())
            vInfo.setRegistryData("Settings", "Rows", 25)
            ' The stored 25 wins over the default 5; a value that was never written returns the
            ' given default 7.
            Assert.Equal(25, vInfo.getRegistryData("Settings", "Rows", 5))
            Assert.Equal(7, vInfo.getRegistryData("Settings", "None", 7))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\" & vProduction, False)
        End Try

        ' localhost is expected to resolve to the IPv4 loopback address, not ::1.
        Assert.Equal("127.0.0.1", networkItem.getIPaddressByHostname("localhost"))
        Dim vListener As New Net.HttpListener
        ' Random.Next excludes its upper bound, so the port lies between 20000 and 29999.
        Dim vPort As Integer = New Random().Next(20000, 30000)
        vListener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", vPort))
        vListener.Start()
        ' The server answers exactly two requests, one per download below; any path other than
        ' /data.txt gets 404 and still a body, so the missing-file check also shows that a 404
        ' body is not saved.
        Dim vServer As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                For i As Integer = 1 To 2
                    Dim vContext As Net.HttpListenerContext = vListener.GetContext()
                    Dim vBody As Byte() = Text.Encoding.UTF8.GetBytes("データ")
                    If vContext.Request.Url.AbsolutePath <> "/data.txt" Then vContext.Response.StatusCode = 404
                    vContext.Response.OutputStream.Write(vBody, 0, vBody.Length)
                    vContext.Response.Close()
                Next
            End Sub)
        Dim vLocal As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Try
            Dim vNet As New networkItem
            vNet.download(String.Format("http://127.0.0.1:{0}/data.txt", vPort), vLocal)
            Assert.Equal(networkItem.DOWNLOAD_STATUS.Completed, vNet.DownloadStatus)
            ' The server sends UTF-8 bytes without a BOM, which ReadAllText reads as UTF-8 by
            ' default.
            Assert.Equal("データ", File.ReadAllText(vLocal))
            ' The file is removed so the check after the failed download can show that no file was
            ' left.
            File.Delete(vLocal)
            Dim vMissing As New networkItem
            vMissing.download(String.Format("http://127.0.0.1:{0}/none.txt", vPort), vLocal)
            Assert.Equal(networkItem.DOWNLOAD_STATUS.NotFoundError, vMissing.DownloadStatus)
            Assert.False(File.Exists(vLocal))
        Finally
            ' The wait is limited to five seconds, so a request that never arrives cannot hang the
            ' test; the listener is closed after that.
            vServer.Wait(5000)
            vListener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub sqlCeConnectAppliesTheDbModifies()
        Dim vPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
        File.WriteAllBytes(vPath, New Byte() {})
        ' A table check for m_item and a column check for m_item.note, each carrying the statement
        ' that creates what it checks.
        Dim vModifies As New ArrayList From {
            New dbItems.sql.dbModifyItem(dbModifies.dbModifyBase.TARGET_OBJECT.TableExists, "m_item", "", New List(Of String) From {"CREATE TABLE m_item (id int NOT NULL PRIMARY KEY, name nvarchar(20))"}, Nothing),
            New dbItems.sql.dbModifyItem(dbModifies.dbModifyBase.TARGET_OBJECT.ColumnExists, "m_item", "note", Nothing, New List(Of String) From {"ALTER TABLE m_item ADD note nvarchar(20)"})}
        ' Connect runs the checks in list order, so the table exists before its note column is
        ' looked for.
        Dim vConn As Common.DbConnection = dbItems.sqlce.sqlCeItem.Connect(Nothing, vPath, "", "TEST", vModifies)
        Try
            ' A schema update that fails is reported, not dropped.
            Dim vFailing As New ArrayList From {New dbItems.sql.dbModifyItem(dbModifies.dbModifyBase.TARGET_OBJECT.TableExists, "m_bad", "", New List(Of String) From {"CREATE TABLE m_bad (id nosuchtype("}, Nothing)}
            ' The bad CREATE runs against the same file while vConn is still open, and the error
            ' is expected to reach the caller.
            Assert.ThrowsAny(Of Exception)(Function() dbItems.sqlce.sqlCeItem.Connect(Nothing, vPath, "", "TEST", vFailing))
            Assert.Equal({"id", "name", "note"}, dbItem.getFieldNames(vConn, "m_item"))
            ' Connecting again skips the existing table and column and adds only the new column.
            vModifies.Add(New dbItems.sql.dbModifyItem(dbModifies.dbModifyBase.TARGET_OBJECT.ColumnExists, "m_item", "extra", Nothing, New List(Of String) From {"ALTER TABLE m_item ADD extra int"}))
            ' The connection is closed and opened again with the longer list; only the new column
            ' may be added, or the ALTER for note would fail as a duplicate.
            dbItem.Disconnect(vConn)
            vConn = dbItems.sqlce.sqlCeItem.Connect(Nothing, vPath, "", "TEST", vModifies)
            Assert.Equal({"id", "name", "note", "extra"}, dbItem.getFieldNames(vConn, "m_item"))
            Assert.True(dbItem.isExistsColumn(vConn, "m_item", "note"))
            Assert.False(dbItem.isExistsColumn(vConn, "m_item", "nope"))
            ' A failing statement on an open connection is thrown at once, not retried without end.
            Assert.ThrowsAny(Of Exception)(Function() dbItem.getDataReaderForReTry(vConn, "SELECT * FROM nosuch"))
            Assert.ThrowsAny(Of Exception)(Function() dbItem.getRecordCountForReTry(vConn, "nosuch"))
            ' A core that holds only a util; DisconnectTemporaryConnection is expected to close
            ' vConn when given it.
            Dim vCore As New core(Nothing, Nothing, New util, Nothing, Nothing)
            dbItem.DisconnectTemporaryConnection(vConn, vCore)
            Assert.Equal(ConnectionState.Closed, vConn.State)
        Finally
            ' By now vConn may already be closed, so Disconnect is expected to accept a closed
            ' connection too.
            dbItem.Disconnect(vConn)
            File.Delete(vPath)
        End Try
    End Sub

    <Fact>
    Public Sub formLayoutIsSavedAndRestored()
        Dim vProduction As String = "drabeTiaTests" & Guid.NewGuid().ToString("N")
        Dim vInfo As New systemInfoItem("SYS", "アプリ", vProduction, "1.0", "", "", Nothing, "")
        ' The theme carries LightSteelBlue as its colour, which InitializeForm is expected to
        ' apply as the form's back colour; "General" and "Forms" are passed as the first two
        ' arguments.
        Dim vUtil As New frmUtil("General", "Forms", Nothing, New themeItem(1, "t", Color.LightSteelBlue.ToArgb(), 0, 0, 0, 11, True), vInfo, 1000)
        Try
            Using vForm As New Form With {.Name = "frmList", .Size = New Size(500, 300)}, vList As New lsListView With {.Name = "lvMain"}, vPlain As New ListView With {.Name = "lvPlain"}
                vForm.Controls.AddRange({vList, vPlain})
                vList.Columns.Add("a", 60)
                vList.Columns.Add("b", 90)
                vList.Items.Add("x")
                vPlain.Columns.Add("c", 70)
                vPlain.Items.Add("y")
                vForm.Show()
                ' The form is resized after Show, so the saved size has to be the current one
                ' (420×260), not the initial 500×300.
                vForm.Size = New Size(420, 260)
                ' Closing by the user is expected to save the layout and return False.
                Assert.False(vUtil.FinalizeForm(vForm, New FormClosingEventArgs(CloseReason.UserClosing, False)))
            End Using
            ' A new form with the same form and control names and deliberately wrong widths;
            ' InitializeForm is expected to restore the saved size and widths for both the
            ' lsListView and the plain ListView.
            Using vForm As New Form With {.Name = "frmList"}, vList As New lsListView With {.Name = "lvMain"}, vPlain As New ListView With {.Name = "lvPlain"}
                vForm.Controls.AddRange({vList, vPlain})
                vList.Columns.Add("a", 10)
                vList.Columns.Add("b", 10)
                vPlain.Columns.Add("c", 10)
                vUtil.InitializeForm(Nothing, "", vForm, "一覧", True)
                Assert.Equal(New Size(420, 260), vForm.Size)
                Assert.Equal({60, 90}, vList.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Width).ToArray())
                Assert.Equal(70, vPlain.Columns(0).Width)
                ' The expected caption is the text in 【】 followed by the application title.
                Assert.Equal("【一覧】 アプリ 1.0", vForm.Text)
                Assert.Equal(Color.LightSteelBlue.ToArgb(), vForm.BackColor.ToArgb())
            End Using
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\" & vProduction, False)
        End Try

        Using vBar As New ProgressBar
            ' Maximum 10, step 4: two increments give 8, and a third, which would give 12, is
            ' expected to stop at the maximum 10.
            frmUtil.InitialProgress(10, vBar, 4)
            frmUtil.IncrementProgress(vBar)
            frmUtil.IncrementProgress(vBar)
            Assert.Equal(8, vBar.Value)
            frmUtil.IncrementProgress(vBar)
            Assert.Equal(10, vBar.Value)
        End Using
        ' Both counts get thousands separators and are joined as prefix, count, " / ", total.
        Assert.Equal("Rows 1,234 / 5,000", frmUtil.getProgressCount(1234, 5000, "Rows "))
    End Sub

    <Fact>
    Public Sub controlsShowTheirStates()
        Using vForm As New Form, vText As New lsTextBox With {.IsInputRequired = True}, vList As New lsListView With {.CheckBoxes = True},
              vButton As New lsSelectAllButton With {.ListView = vList}, vFlat As New lsFlatButton
            vForm.Controls.AddRange(New Control() {vText, vList, vButton, vFlat})
            vForm.Show()
            ' A required-input box is expected to show MistyRose; after the flag is cleared the
            ' colour is compared by ARGB, because SystemColors.Window is a named colour and is not
            ' Equal to a plain colour of the same value.
            Assert.Equal(Color.MistyRose, vText.BackColor)
            vText.IsInputRequired = False
            Assert.Equal(SystemColors.Window.ToArgb(), vText.BackColor.ToArgb())

            vList.Columns.Add("n")
            For Each vName As String In {"a", "b", "c"}
                vList.Items.Add(vName)
            Next
            ' The button's default click mode checks every row of the list it is linked to.
            vButton.PerformClick()
            Assert.Equal(3, vList.getCheckedItems().Count)
            vButton.ClickMode = lsSelectAllButton.CLICK_MODE.AllClear
            vButton.PerformClick()
            Assert.Empty(vList.getCheckedItems())

            ' The flat button's border follows focus: the active colour while focused, and the
            ' initial one again once another control has focus.
            vFlat.Focus()
            Assert.Equal(vFlat.ActiveFlatBorderColor, vFlat.FlatAppearance.BorderColor)
            vText.Focus()
            Assert.Equal(vFlat.InitialFlatBorderColor, vFlat.FlatAppearance.BorderColor)
        End Using
    End Sub

    ' ---------------------------------------------------------------- the rules the jobs rest on

    <Fact>
    Public Sub byteWidthCutFeedAndList()
        ' A full-width character counts two bytes: あ and い make 4, and う would make 6, more than
        ' 5, so it is dropped instead of being split.
        Assert.Equal("あい", util.getCutStringByByte("あいう", 5))
        ' Half-width katakana counts one byte: a and ｱ make 2, あ would make 4, more than 3.
        Assert.Equal("aｱ", util.getCutStringByByte("aｱあ", 3))
        Assert.Equal("abc", util.getCutStringByByte("abc", 3))
        ' Width 4: "abあ" fills 4 bytes exactly and is followed by CRLF; the short last line "c"
        ' gets none.
        Assert.Equal("abあ" & vbCrLf & "c", util.getFeededStringByByte("abあc", 4))
        ' Width 3: ab plus あ would make 4, so the line breaks after ab; "あc" fills 3 bytes
        ' exactly, so it also ends with CRLF.
        Assert.Equal("ab" & vbCrLf & "あc" & vbCrLf, util.getFeededStringByByte("abあc", 3))
        Assert.Equal("abcd" & vbCrLf, util.getFeededStringByByte("abcd", 4))
        ' The same break rule as above, returned as a list without line ends.
        Assert.Equal({"abあ", "cdえ"}, util.getListedStringByByte("abあcdえ", 4))
        Assert.Equal({"ab", "あc"}, util.getListedStringByByte("abあc", 3))
        Assert.True(util.isSingleByteCharacters("ｱｲｳabc"))
        ' With UTF-8 a half-width katakana takes three bytes, so the same text no longer counts as
        ' single-byte.
        Assert.False(util.isSingleByteCharacters("ｱｲｳabc", util.ENCODE_DIV.UTF8NotBOM))
        Assert.False(util.isSingleByteCharacters("全角"))
        Dim vOld As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' Asc, and so IsNarrow, follows the ANSI code page of the culture: 932 on Japanese Windows.
            util.initialCulture("ja-JP", New Globalization.GregorianCalendar)
            Assert.True(util.IsNarrow("abcｱｲｳ"))
            Assert.False(util.IsNarrow("abcあ"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = vOld
        End Try
    End Sub

    <Fact>
    Public Sub commaSplitWithQuotes()
        ' With True, commas inside quotes stay in the field and the quotes themselves are removed.
        Assert.Equal({"a", "b,c", "d"}, util.SplitByComma("""a"",""b,c"",""d""", True))
        Assert.Equal({"a", "", "c"}, util.SplitByComma("""a"","""",""c""", True))
        ' With False, the text is split on every comma and empty fields are kept.
        Assert.Equal({"a", "b", "", "c"}, util.SplitByComma("a,b,,c", False))
        ' An empty input gives one empty field, not an empty array.
        Assert.Equal({""}, util.SplitByComma("", False))
    End Sub

    <Fact>
    Public Sub substringByTagLooksForTheEndAfterTheStart()
        ' False returns only the text between the tags; True returns it with both tags.
        Assert.Equal("x", util.SubstringByTag("<a>x</a>", "<a>", "</a>", False))
        Assert.Equal("<a>x</a>", util.SubstringByTag("<a>x</a>", "<a>", "</a>", True))
        ' The start tag "a|" is found at index 1, and the end "|" is searched only after it, so
        ' the answer is "b" and not the "|" at index 0 or the one inside the start tag.
        Assert.Equal("b", util.SubstringByTag("|a|b|", "a|", "|", False))
        ' When start and end tags are the same, the end is searched after the start tag, so the
        ' whole "|x|" is returned.
        Assert.Equal("|x|", util.SubstringByTag("|x|", "|", "|", True))
    End Sub

    <Fact>
    Public Sub roundDownTruncatesTowardZero()
        ' In double arithmetic 0.29*100 is 28.999999999999996 and 4.35*100 is 434.99999999999994,
        ' so a plain Floor(x*100)/100 would give 0.28 and 4.34; the expected values keep them as
        ' they are.
        Assert.Equal(0.29, util.ToRoundDown(0.29, 2))
        Assert.Equal(4.35, util.ToRoundDown(4.35, 2))
        Assert.Equal(1.23, util.ToRoundDown(1.239, 2))
        ' Truncation goes toward zero: -1.239 gives -1.23, where Floor would give -1.24.
        Assert.Equal(-1.23, util.ToRoundDown(-1.239, 2))
        ' A negative digit count truncates to the left of the point: 1234 becomes 1230.
        Assert.Equal(1230.0, util.ToRoundDown(1234, -1))
        Assert.Equal(5.0, util.ToRoundDown(5.99, 0))
    End Sub

    <Fact>
    Public Sub dateFormats()
        Dim vOld As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' In de-DE the date separator is "."; the expected "2024/03/05" shows that the output
            ' uses "/" whatever the culture.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.Equal("2024/03/05", util.getLocalDateFormat(New Date(2024, 3, 5, 7, 8, 9)))
            ' The second argument is a time format appended after a space.
            Assert.Equal("2024/03/05 07:08", util.getLocalDateFormat(New Date(2024, 3, 5, 7, 8, 9), "HH:mm"))
            Assert.Equal(New Date(2024, 12, 31, 23, 59, 0), util.getLocalDateFormat("2024/12/31 23:59"))
            Assert.Throws(Of FormatException)(Function() util.getLocalDateFormat("31.12.2024x"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = vOld
        End Try
        ' Weekday counts from Sunday as 1, so 5 March 2024, a Tuesday, gives 3 and "火曜".
        Assert.Equal("火曜", util.getDayOfWeek(Weekday(New Date(2024, 3, 5))))
        Assert.Equal("日曜", util.getDayOfWeek(1))
        Assert.Equal("土曜", util.getDayOfWeek(7))
    End Sub

    <Fact>
    Public Sub namedConfigFileSettings()
        Dim vPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".config")
        ' One plain value and one encrypted with cryptCtrl under the key "k", written to a config
        ' file of its own.
        File.WriteAllText(vPath, "<?xml version=""1.0""?><configuration><appSettings><add key=""plain"" value=""v1""/><add key=""secret"" value=""" &
                          cryptCtrl.EncryptString("期限", "k") & """/></appSettings></configuration>")
        Try
            ' With an empty key the stored text is returned as it is; with "k" the secret is
            ' decrypted; a missing key gives "".
            Assert.Equal("v1", util.getAppSettingsString("plain", "", vPath))
            Assert.Equal("期限", util.getAppSettingsString("secret", "k", vPath))
            Assert.Equal("", util.getAppSettingsString("missing", "k", vPath))
        Finally
            File.Delete(vPath)
        End Try
    End Sub

    ''' <summary>
    ''' Renders each row as its text, with "+" when checked and "*" when selected, joined by commas,
    ''' so one string assertion covers both states of every row.
    ''' </summary>
    Private Shared Function marks(ByVal pList As ListView) As String
        Return String.Join(",", pList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & If(i.Checked, "+", "") & If(i.Selected, "*", "")))
    End Function

    <Fact>
    Public Sub listViewKeepLineAndMove()
        Using vForm As New Form, vList As New lsListView With {.CheckBoxes = True}
            vForm.Controls.Add(vList)
            vForm.Show()
            vList.Columns.Add("n")
            For Each vName As String In {"a", "b", "c", "d", "e"}
                vList.Items.Add(vName)
            Next
            ' Without keep-line, selecting clears the checks and checking clears the selection.
            vList.Items(1).Checked = True
            ' Selecting c removes the check on b: "a,b,c*,d,e".
            vList.Items(2).Selected = True
            Assert.Equal("a,b,c*,d,e", marks(vList))
            ' Checking e removes the selection of c.
            vList.Items(4).Checked = True
            Assert.Equal("a,b,c,d,e+", marks(vList))
            ' With the switch off the list has no context menu; turning it on creates a menu whose
            ' first item is the keep-line toggle.
            vList.ShowSwitchKeepLine = False
            Assert.Null(vList.ContextMenuStrip)
            vList.ShowSwitchKeepLine = True
            Dim vMenu As ToolStripItem = vList.ContextMenuStrip.Items(0)
            Assert.Equal("チェック状態を保持する(&K)", vMenu.Text)
            vList.ContextMenuStrip.Items.Add(New ToolStripSeparator)
            ' Switching keep-line on is expected to change the toggle's text to the "do not keep"
            ' wording and to let checks and selection coexist: a is selected, while b and e
            ' (checked earlier) stay checked.
            vList.KeepLineStatus = True
            Assert.Equal("チェック状態を保持しない(&K)", vMenu.Text)
            vList.Items(0).Selected = True
            vList.Items(1).Checked = True
            Assert.Equal("a*,b+,c,d,e+", marks(vList))

            ' Checked rows move before selected ones, as a block; a block at the edge stays.
            Dim vUp As New Button
            Assert.True(vList.setUpDownButtonEnabled(vUp, lsListView.ListViewMoveDirection.Up).Enabled)
            ' From a*,b+,c,d,e+ the checked rows move up one each: b passes a and e passes d,
            ' giving b+,a*,c,e+,d.
            Assert.Equal(lsListView.ROWMOVE_RESULT.MovedUp, vList.moveListViewItem(lsListView.ListViewMoveDirection.Up))
            Assert.Equal("b+,a*,c,e+,d", marks(vList))
            ' b is now at the top, so the checked block cannot move and nothing moves, not even e.
            Assert.Equal(lsListView.ROWMOVE_RESULT.NotMoved, vList.moveListViewItem(lsListView.ListViewMoveDirection.Up))
            vList.setAllCheck(False)
            ' With the checks cleared, the selected row a is what moves; the up button stays
            ' enabled for it.
            Assert.True(vList.setUpDownButtonEnabled(vUp, lsListView.ListViewMoveDirection.Up).Enabled)
            ' a moves from index 1 to 2: b,a,c,e,d becomes b,c,a,e,d.
            Assert.Equal(lsListView.ROWMOVE_RESULT.MovedDown, vList.moveListViewItem(lsListView.ListViewMoveDirection.Down))
            Assert.Equal("b,c,a*,e,d", marks(vList))

            ' Colour lines: a selected row of a registered colour takes its selected colours.
            vList.ColorLineData = colorLineItem.registColorData(Nothing, New colorLineItem(Color.Black, Color.White, Color.White, Color.Navy))
            For Each vItem As ListViewItem In vList.Items
                vItem.ForeColor = Color.Black
            Next
            vList.Items(2).Selected = False
            vList.Items(0).Selected = True
            ' The selected black row is expected to take Navy as its back colour, while the
            ' unselected row keeps its black fore colour.
            Assert.Equal(Color.Navy, vList.Items(0).BackColor)
            Assert.Equal(Color.Black, vList.Items(1).ForeColor)
        End Using
    End Sub

    <Fact>
    Public Sub gridRowsMoveAboveTheNewRow()
        Using vForm As New Form, vGrid As New lsDataGridView
            vForm.Controls.Add(vGrid)
            vForm.Show()
            ' The grid allows new rows by default, so a fourth, empty row for a new entry follows
            ' a, b and c.
            vGrid.Columns.Add("n", "n")
            For Each vName As String In {"a", "b", "c"}
                vGrid.Rows.Add(vName)
            Next
            vGrid.ClearSelection()
            vGrid.Rows(1).Selected = True
            ' b at index 1 moves below c: a,c,b.
            Assert.Equal(lsDataGridView.ROWMOVE_RESULT.MovedDown, vGrid.moveRowItem(lsDataGridView.RowMoveDirection.Down))
            ' the last row holding data stays above the row for a new entry
            vGrid.ClearSelection()
            vGrid.Rows(2).Selected = True
            Assert.Equal(lsDataGridView.ROWMOVE_RESULT.NotMoved, vGrid.moveRowItem(lsDataGridView.RowMoveDirection.Down))
            ' The new-entry row stays last, and its cell value is Nothing.
            Assert.Equal({"a", "c", "b", Nothing}, vGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray())
        End Using
    End Sub

End Class

''' <summary>util's folders lie under SystemDrive, which the classes of the SystemDrive collection set in turn.</summary>
<Collection("SystemDrive")>
Public Class drabeTiaDriveTests

    <Fact>
    Public Sub temporaryFilesAreDeletedInTheTempFolderUnderTheDrive()
        ' SystemDrive is pointed at a fresh temp folder so the deletion happens there and not on
        ' the real drive.
        Dim vDrive As String = Path.Combine(Path.GetTempPath(), "drabeTia." & Guid.NewGuid().ToString("N"))
        ' The path built here is SystemDrive\MdbFolder\TempFolder, matching the util properties
        ' set below.
        Dim vTmp As String = Directory.CreateDirectory(Path.Combine(vDrive, "alranix", "tmp")).FullName
        File.WriteAllText(Path.Combine(vTmp, "work.txt"), "w")
        Environment.SetEnvironmentVariable("SystemDrive", vDrive)
        Try
            ' MdbFolder and TempFolder are the same names as the folders created above, which is
            ' what makes deleteTemporaryFiles look in vTmp.
            Dim vUtil As New util With {.MdbFolder = "alranix", .TempFolder = "tmp"}
            vUtil.deleteTemporaryFiles(Nothing)
            ' The file in the temp folder is gone; only the folder's files are checked.
            Assert.Empty(Directory.GetFiles(vTmp))
        Finally
            Directory.Delete(vDrive, True)
        End Try
    End Sub

End Class

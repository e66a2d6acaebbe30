' Runs a packaged set of SQL maintenance scripts against the local SQL Server instance, then
' closes. On load it checks that etr10.exe is installed, sets up the shared system, message, util
' and core objects, and decrypts optional settings into modPublic. It then registers an Idle
' handler. On the first Idle event, done clears the temporary folder, extracts the
' password-protected archive and collects every extracted file in sorted order. It then opens one
' connection and has setData execute each file line by line. vIsProcessing keeps the run to one
' pass, and every path ends with the form closing.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports drabeTia
Imports drabeTia.core
Imports drabeTia.util
Imports drabeTia.dbItems
Imports System.Reflection.Assembly

Imports System.Data.Common

Imports System.Text
Imports System.IO
Imports etr10lib.config

Imports ICSharpCode.SharpZipLib.Zip


Public Class frmMain

    ''' <summary>
    ''' Set on the first Idle event and never cleared, so done runs at most once even though Idle
    ''' keeps firing while the form is open.
    ''' </summary>
    Dim vIsProcessing As Boolean = False


    ' ******************************************************************************
    ''' <summary>
    ''' 初期設定を行います。
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' 2009/07/31 リソースから処理に変更
    ''' </history>
    ''' *****************************************************************************
    Private Sub initSystem()

        Dim vIconID As String = String.Empty

        oRm = My.Resources.ResourceManager

        ' The system info, message object, util and core become shared module state that
        ' showMessage and getAplTitle read later, so initSystem must run before anything reports
        ' through oMsgInfo.
        oSystemInfo = New systemInfoItem("MP5SV", APL_TITLE, "Alranix Inc." _
                                         , Application.ProductVersion _
                                         , String.Empty, String.Empty, oRm, "appIcon", 5)

        oMsgInfo = New appException(oSystemInfo, oRm)

        oUtil = New util()
        oUtil.MdbFolder = "alranix"
        oUtil.VxdFolder = "alranix"

        Me.Icon = My.Resources.appIcon

        ' oDbItem is still Nothing at this point; done replaces it with a SQL Server item just
        ' before connecting.
        oCore = New core(oSystemInfo, oMsgInfo, oUtil, Nothing, oDbItem)
        oCore.MsgItem = oMsgInfo

        ' 'MP5scripts.zip'が、Appフォルダ内に存在するか否かを確認します。
        If Not System.IO.File.Exists(Application.StartupPath & "\" & SCRIPT_ZIP_PATH) Then
            ' This propagates to frmMain_Load, which shows W001 and closes. The Idle handler is
            ' registered only once loading has succeeded, so no scripts run.
            Throw New appException("W001", MessageBoxIcon.Warning, MessageBoxButtons.OK, oMsgInfo, Nothing, "", Nothing, Nothing, "")
        End If

    End Sub

    ' ******************************************************************************
    ''' <summary>
    ''' フォームロード時のイベントです。
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' *****************************************************************************
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim vInstallIDurl As String = String.Empty   ' インストールＩＤ取得URL

        Const ETR10_EXE As String = "etr10.exe"

        Try

            Dim vExistsEtr10 As Boolean = False
            ' The exe may sit under any of the program files folders returned; if it is found in
            ' none, the form closes without any message, before initSystem has set up oMsgInfo.
            For Each vProgramFilesPath As String In drabeTia.util.getAllProgramFilesPath()
                If System.IO.File.Exists(vProgramFilesPath & "\alranix\etr10\" & ETR10_EXE) Then
                    vExistsEtr10 = True
                    Exit For
                End If
            Next

            If Not vExistsEtr10 Then
                Me.Close()
                Exit Sub
            End If

            ' デフォルトを日本語カレンダーに設定します。
            initialCulture("ja-JP", New System.Globalization.GregorianCalendar)

            ' コマンドラインに"/ignoreerror"の有無を確認して、無視フラグをセット
            ignoreError = (System.Environment.CommandLine.IndexOf("/ignoreerror") > 0)

            ' Runs after the culture is set; a W001 appException thrown inside reaches the
            ' appException Catch below.
            initSystem()

            envItem = New environItem

            'Initial.envに暗号化して書いてあるURLを取得する
            envItem.InitContractURI = util.getAppSettingsString("InitContractURI", "", "")
            ' Each encrypted setting is decrypted only when it is present; otherwise the matching
            ' decoded_ variable keeps its initial value from modPublic.
            If envItem.InitContractURI <> String.Empty Then
                decoded_InitContractURI = cryptCtrl.DecryptString(envItem.InitContractURI, "<decryption-key>")
            End If

            envItem.RegistInitialURI = util.getAppSettingsString("RegistInitialURI", "", "")
            If envItem.RegistInitialURI <> String.Empty Then
                decoded_RegistInitialURI = cryptCtrl.DecryptString(envItem.RegistInitialURI, "<decryption-key>")
            End If

            envItem.UsablePeriodURI = util.getAppSettingsString("UsablePeriodURI", "", "")
            If envItem.UsablePeriodURI <> String.Empty Then
                decoded_UsablePeriodURI = cryptCtrl.DecryptString(envItem.UsablePeriodURI, "<decryption-key>")
            End If

            envItem.BasicAuthID = util.getAppSettingsString("BasicAuthID", "", "")
            If envItem.BasicAuthID <> String.Empty Then
                decoded_BasicAuthID = cryptCtrl.DecryptString(envItem.BasicAuthID, "<decryption-key>")
            End If
            envItem.BasicAuthPW = util.getAppSettingsString("BasicAuthPW", "", "")
            If envItem.BasicAuthPW <> String.Empty Then
                decoded_BasicAuthPW = cryptCtrl.DecryptString(envItem.BasicAuthPW, "<decryption-key>")
            End If

            'EtrainingからインストールＩＤ取得用WebService URL
            vInstallIDurl = util.getAppSettingsString("InstallIDurl", "", "")
            ' When the setting is absent, GetInstallIDurl keeps whatever value environItem gives
            ' it.
            If Not vInstallIDurl = String.Empty Then
                envItem.GetInstallIDurl = vInstallIDurl
            End If

            Me.Text = oSystemInfo.getAplTitle()

            ' イベントハンドラを登録します。
            AddHandler Application.Idle, AddressOf onIdle

        Catch vEx As appException
            ' Adding the Idle handler is the last step of the Try, so after any failure here done
            ' never runs.
            vEx.showMessage(Nothing)

            Me.Close()

        Catch vEx As Exception
            ' Exceptions other than appException carry no message ID, so a fixed text plus the
            ' exception's own message is shown with MessageBox.
            MessageBox.Show("ｅトレ・ｅジャッジのデータ登録時に異常が検出されました。" & vEx.Message, Me.Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Me.Close()
        End Try

    End Sub

    ' ******************************************************************************
    ''' <summary>
    ''' アイドル状態に移行したイベントです。
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' *****************************************************************************
    Private Sub onIdle(ByVal sender As Object, ByVal e As EventArgs)

        Try

            ' Idle can be raised again while done is still running, for instance while a modal
            ' message box is open; the flag makes those calls return at once.
            If vIsProcessing Then Exit Sub

            vIsProcessing = True

            ' done closes the form in its own Finally; the Close calls here cover errors thrown
            ' before done reaches its inner Try, such as W002.
            done()

            Me.Close()

        Catch vEx As appException
            vEx.showMessage(Nothing)
            Me.Close()
        Catch vEx As Exception
            ' Unexpected errors are reported as E001 together with the exception.
            oMsgInfo.showMessage("E001", MessageBoxIcon.Error, MessageBoxButtons.OK, oMsgInfo, vEx, "", Nothing, Nothing, "")
            Me.Close()
        End Try

    End Sub

    ' ******************************************************************************
    ''' <summary>
    ''' 保守用スクリプトの実行を行います。
    ''' </summary>
    ''' <remarks></remarks>
    ''' *****************************************************************************
    Private Sub done()

        Dim vScriptPaths As New List(Of String)

        ' Deleting the previous extraction first keeps leftover files from an earlier run from
        ' being picked up as scripts; when the folder is absent, only its parent is created so the
        ' extraction target exists.
        If System.IO.Directory.Exists(getWindowsDrive() & "\alranix\tmp\" & DATA_FOLDER_PATH) Then
            My.Computer.FileSystem.DeleteDirectory(getWindowsDrive() & "\alranix\tmp\" & DATA_FOLDER_PATH, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Else
            System.IO.Directory.CreateDirectory(getWindowsDrive() & "\alranix\tmp")
        End If

        ' 展開処理を行います。
        extract(Application.StartupPath & "\" & SCRIPT_ZIP_PATH)

        ' Every file in every subfolder is treated as a script and runs once, in the order of
        ' their paths by name, ignoring case, as Windows lists them.
        vScriptPaths.AddRange(System.IO.Directory.GetFiles(getWindowsDrive() & "\alranix\tmp\" & DATA_FOLDER_PATH, "*.*", SearchOption.AllDirectories))
        vScriptPaths.Sort(StringComparer.OrdinalIgnoreCase)

        ' パスが１個も存在しない場合は、処理を終了します。
        If vScriptPaths.Count < 1 Then
            ' Thrown before any connection is opened; onIdle shows W002 and closes the form.
            Throw New appException("W002", MessageBoxIcon.Warning, MessageBoxButtons.OK, oMsgInfo, Nothing, "", Nothing, Nothing, "")
        End If

        Me.pBarAll.Value = 0
        Me.pBarSection.Value = 0

        Dim vPath As String
        ' pBarAll's maximum becomes the file count, and setData displays pBarAll.Value + 1 against
        ' it, so the third of 12 files shows "3 / 12".
        frmUtil.InitialProgress(vScriptPaths.Count, Me.pBarAll, 1, 0)

        frmUtil.showStatusMessage("データの準備中...", lbl)

        ' Scripts run on the local named instance as sa, with schema etr10. The password is the
        ' SaPassword setting of MP5SV.exe.config.
        oUtil.DBtype = dbItem.DB_TYPE.SQLSV
        oUtil.MdbFileName = "localhost\LSOFTETR10DB"
        oUtil.MdbPassword = util.getAppSettingsString("SaPassword", "", "")
        oUtil.DBUserName = "sa"
        oUtil.DBSchemeName = "etr10"

        ' 初期接続をおこないます。
        oDbItem = New drabeTia.dbItems.sql.sqlDbItem(New List(Of drabeTia.dbItems.dbModifies.dbModifyBase), Nothing, Nothing)

        Try

            Me.Cursor = Cursors.WaitCursor

            '  接続をオープンします。
            oDbItem.Conn = sql.sqlDbItem.Connect(New SqlConnection(), oUtil.MdbFileName, oUtil.DBUserName, oUtil.MdbPassword, oUtil.DBSchemeName, oSystemInfo.SystemName, Nothing, -1)

            ' Records the instance name in the shared environment item.
            envItem.SQLSVip = oUtil.MdbFileName

            ' Files run in sorted order over the shared connection; the first error that setData
            ' rethrows ends the loop, leaves later files unrun, and leaves the extracted folder in
            ' place until the next run clears it.
            For Each vPath In vScriptPaths

                ' 設定処理を呼び出します。
                setData(oDbItem.Conn, vPath)

                frmUtil.IncrementProgress(Me.pBarAll)
            Next


            ' Any failure while removing the extracted files is ignored, so it raises no message
            ' after all scripts have run.
            Try

                ' フォルダを削除します。
                If System.IO.Directory.Exists(getWindowsDrive() & "\alranix\tmp\" & DATA_FOLDER_PATH) Then
                    My.Computer.FileSystem.DeleteDirectory(getWindowsDrive() & "\alranix\tmp\" & DATA_FOLDER_PATH, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

            Catch vEx As Exception
            End Try

        Catch vEx As appException
            ' Errors are shown here and not rethrown, so onIdle sees a normal return.
            vEx.showMessage(Nothing)
        Catch vEx As Exception
            oMsgInfo.showMessage("E000", MessageBoxIcon.Error, MessageBoxButtons.OK, oMsgInfo, vEx, "", Nothing, Nothing, "")
        Finally

            ' ＤＢをクローズします。
            dbItem.Disconnect(oDbItem.Conn)

            Me.Cursor = Cursors.Default

            Me.Close()
        End Try

    End Sub

    ' ******************************************************************************
    ''' <summary>
    ''' データを設定します。
    ''' </summary>
    ''' <param name="pPath"></param>
    ''' <remarks></remarks>
    ''' *****************************************************************************
    Private Sub setData(ByVal pConn As DbConnection, ByVal pPath As String)
        Dim vStr As String = String.Empty
        Dim vLines As New List(Of String)
        Dim vIdx As Integer = 0
        Dim vAllCount As Integer = 0

        Try

            '  内容のレコード数を設定します。
            pBarSection.Value = 0
            ' pBarAll.Value counts the files already finished, so adding 1 gives the number of the
            ' file now being read.
            drabeTia.dbItems.frmUtil.showStatusMessage("データの解析中... " & (pBarAll.Value + 1).ToString("#,##0") & " / " & pBarAll.Maximum.ToString("#,##0"), lbl)

            ' The file is read as UTF-16 and split only on CRLF, so each CRLF-separated line is
            ' one statement; lines separated by a bare LF stay together in one statement.
            Using vStrReader As New StreamReader(pPath, Encoding.Unicode)
                vLines.AddRange(Split(vStrReader.ReadToEnd, vbCrLf))
                vStrReader.Close()
            End Using

            ' データ数が１件も取得できなかった場合は、エラーログを表示し、処理を終了する
            If vLines.Count < 1 Then
                oMsgInfo.showMessage("E001", MessageBoxIcon.Error, MessageBoxButtons.OK, oMsgInfo, Nothing, "", Nothing, Nothing, "")
                Exit Sub
            End If

            ' The section bar's maximum becomes this file's line count.
            drabeTia.dbItems.frmUtil.InitialProgress(vLines.Count, pBarSection, 1, 0)

            drabeTia.dbItems.frmUtil.showStatusMessage("データの設定中... " & (pBarAll.Value + 1).ToString("#,##0") & " / " & pBarAll.Maximum.ToString("#,##0"), lbl)
            drabeTia.dbItems.frmUtil.showStatusMessage("処理中... " & System.IO.Path.GetFileName(pPath), tsl)

            vAllCount = vLines.Count

            For Each vStr In vLines

                ' The line counter in tsl2 is refreshed only at indices 0, 10, 20 and so on.
                If vIdx Mod 10 = 0 Then
                    drabeTia.dbItems.frmUtil.showStatusMessage(vIdx.ToString("#,##0") & " / " & vAllCount.ToString("#,##0"), tsl2)
                End If

                ' Blank lines and lines that equal an entry of IGNORE_SCRIPTS after trimming are
                ' skipped. GO is a batch separator for client tools, not a T-SQL statement, and
                ' the match is exact, so a lowercase go is still sent.
                If vStr.Trim <> String.Empty AndAlso Not IGNORE_SCRIPTS.Contains(vStr.Trim) Then

                    Try

                        ' A multi-line statement is stored on one line with [[CRLF]] markers,
                        ' which become real line breaks here; "SELECT 1[[CRLF]]FROM t" runs as two
                        ' lines.
                        dbItem.executeSQLForReTry(pConn, vStr.Trim.Replace("[[CRLF]]", vbCrLf), Nothing, Nothing, -1, 3, 6, -1)

                    Catch vEx As appException

                        ' With /ignoreerror on the command line, any failure of a statement is
                        ' dropped and the next line runs.
                        If Not ignoreError Then

                            Throw vEx

                        End If

                    Catch vEx As Exception

                        If Not ignoreError Then

                            ' Without the flag, messages saying an object already exists, a
                            ' PRIMARY KEY violation, or that results were discarded are tolerated
                            ' after the connection is re-established; only a failed reconnect
                            ' rethrows.
                            If vEx.Message.IndexOf("既に存在します") > 0 OrElse vEx.Message.IndexOf("PRIMARY KEY 違反") > 0 Then

                                If dbItem.reConnectDB(pConn, -1, -1, -1) = False Then

                                    Throw vEx

                                End If

                            ElseIf vEx.Message.IndexOf("結果は破棄") > 0 Then
                                If dbItem.reConnectDB(pConn, -1, -1, -1) = False Then

                                    Throw vEx

                                End If
                            Else
                                ' ignoreErrorが無効で他の例外の場合
                                If vStr.Trim.ToUpper.IndexOf("DROP CONSTRAINT") < 0 Then
                                    Throw vEx
                                End If

                            End If

                        End If

                    End Try
                End If

                ' Every line is counted, including skipped ones, so the section bar ends at the
                ' file's line count.
                drabeTia.dbItems.frmUtil.IncrementProgress(pBarSection)
                vIdx += 1

            Next

            drabeTia.dbItems.frmUtil.showStatusMessage("完了", tsl2)

        Catch vEx As appException
            ' Both kinds of exception go back to done, which shows the message and ends the run.
            Throw vEx
        Catch vEx As Exception
            Throw vEx
        Finally

        End Try

    End Sub


    ' ******************************************************************************
    ''' <summary>
    ''' ZIPファイルの抽出を行います。
    ''' </summary>
    ''' <param name="pPath"></param>
    ''' <remarks></remarks>
    ''' *****************************************************************************
    Private Sub extract(ByVal pPath As String)

        Dim fz As FastZip = Nothing

        fz = New FastZip

        fz.RestoreAttributesOnExtract = True
        fz.RestoreDateTimeOnExtract = True
        fz.CreateEmptyDirectories = True ' ファイルがなければフォルダを作成するか否か .zip or not
        ' The archive is opened with the UNZIP_SCRIPTS_PASSWD constant.
        fz.Password = UNZIP_SCRIPTS_PASSWD

        ' Extraction overwrites existing files, but done runs only files under the
        ' DATA_FOLDER_PATH subfolder, so entries placed elsewhere in the archive are extracted and
        ' never run.
        fz.ExtractZip(pPath, getWindowsDrive() & "\alranix\tmp", FastZip.Overwrite.Always, Nothing, String.Empty, String.Empty, True)

    End Sub


End Class

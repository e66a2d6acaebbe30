' Runs a setup script at startup. The Load handler reads the command-line options, the expiry
' limit and the script file. It also starts or resumes matching database services and resolves two
' data folder paths into shared state. The script itself runs from the Application.Idle handler,
' which executes each parsed command item in file order and then reports any collected error
' lines. Form flags link the two phases: the idle handler waits while Load is running, closes at
' once if Load failed, and runs only once because it sets the processing flag and then closes the
' form.
Imports System.IO
Imports drabeTia.util
Imports drabeTia

Public Class frmMain
    ''' <summary>
    ''' Never cleared once set. Idle fires repeatedly, so this flag keeps the script from running a
    ''' second time.
    ''' </summary>
    Dim vIsProcessing As Boolean = False
    ''' <summary>
    ''' True only while Load runs, so an idle pass raised during Load does nothing.
    ''' </summary>
    Dim vIsInitializing As Boolean = False
    ''' <summary>
    ''' Stays Nothing when setup.cfg is absent. onIdle reads it only after vCanProcessing is True,
    ''' and that flag is set only after this list is built.
    ''' </summary>
    Dim vScripts As List(Of commandItem) = Nothing
    Dim vCanProcessing As Boolean = False
    ''' <summary>
    ''' Set by the silent option. It skips the expiry check and every completion dialog in onIdle.
    ''' </summary>
    Dim vIsSilent As Boolean = False
    ''' <summary>
    ''' Set by Load's catch blocks, so the next idle pass closes the form before any script runs.
    ''' </summary>
    Dim vIsQuit As Boolean = False

    ''' <summary>
    ''' Steps must stay in this order: options first, so the expiry check can honour silent mode,
    ''' and scripts before the service and path steps. A failure in any step skips the later ones
    ''' and marks the form to quit.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lStr As String
        Dim lStrLine As String = String.Empty
        Try
            'コマンドライン解析
            For Each lStr In Environment.GetCommandLineArgs
                ' The comparison is case-insensitive, and the first match ends the scan.
                If lStr.ToUpper() = COMMAND_OPT_SILENT.ToUpper() Then vIsSilent = True : Exit For
            Next

            Me.Icon = My.Resources.appIcon

            'カルチャー初期化
            initialCulture("ja-JP", New System.Globalization.GregorianCalendar)

            ' The Finally block clears this whether Load succeeds or fails.
            vIsInitializing = True
            ss.Visible = True

            Try
                ' A decryption failure is swallowed, and InstallableProgramVer keeps its previous
                ' value.
                InstallableProgramVer = cryptCtrl.DecryptString(getAppSettingsString(APPSETTING_PGVER, "", ""),
                                                               "<APP_KEY>")
            Catch ex As Exception

            End Try

            'イベントをフック
            AddHandler Application.Idle, AddressOf onIdle


            'プログラム使用期間付き
            Try
                ' If decryption throws, RunToDate keeps whatever value it already had.
                Dim lEndToStr As String = cryptCtrl.DecryptString(getAppSettingsString(APPSETTING_TIMELIMIT, "", ""),
                                                                  "<APP_KEY>")
                ' An empty or unparseable value becomes Date.MaxValue, which means no limit.
                If Date.TryParse(lEndToStr, RunToDate) = False Then RunToDate = Date.MaxValue
            Catch ex As Exception

            End Try

            ' Only the date parts are compared, so the program still runs on the limit day itself
            ' and fails from the next day on. Silent runs skip this check.
            If Now.Date > RunToDate.Date AndAlso vIsSilent = False Then
                ' A plain Exception goes to the generic handler, which shows the message and sets
                ' vIsQuit.
                Throw New Exception("このプログラムの実行期限が切れています。")
            End If

            'スクリプトの解析
            If File.Exists(String.Format("{0}\{1}", Application.StartupPath, "setup.cfg")) Then
                Using sr As StreamReader = New StreamReader(String.Format("{0}\{1}", Application.StartupPath, "setup.cfg"),
                                                        getEncoding(ENCODE_DIV.SJIS))

                    vScripts = New List(Of commandItem)

                    lStrLine = sr.ReadLine
                    ' ReadLine returns Nothing at the end of the file, and VB string equality
                    ' treats Nothing as equal to String.Empty. The loop therefore stops at the end
                    ' of the file or at the first blank line, and any lines after a blank line are
                    ' ignored.
                    Do Until lStrLine = String.Empty
                        ' Lines for which createItem returns Nothing are dropped from the script.
                        Dim lItem As commandItem = commandItem.createItem(lStrLine, lblInfo)
                        If lItem IsNot Nothing Then
                            vScripts.Add(lItem)
                        End If
                        lStrLine = sr.ReadLine
                    Loop
                    sr.Close()
                    ' Only reached once the whole file has been read. Without setup.cfg, onIdle
                    ' closes the form without running anything.
                    vCanProcessing = True
                End Using
            End If

            'SQL Serverを起こす
            wakeupSQLSV()
            'パブリックフォルダのパスを取得
            getPublicFolderPath()

        Catch ex As appException
            ' Either catch ends with vIsQuit set, so the form closes on the next idle pass.
            ex.showMessage(Nothing)
            vIsQuit = True
        Catch ex As Exception
            MessageBox.Show("エラーが発生しました。" & vbCrLf & ex.Message,
                            "ｅトレ・ｅジャッジ セットアップ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            vIsQuit = True
        Finally
            ' Clearing the flag here keeps onIdle from being blocked after a failure, so vIsQuit
            ' can take effect.
            vIsInitializing = False
        End Try
    End Sub

    ''' <summary>
    ''' Counts the installed services named in SQLSV_SERVICE into FoundSVcount. Stopped matches are
    ''' started and paused or pausing ones are resumed. It does not wait for any of them to reach
    ''' the running state.
    ''' </summary>
    Private Sub wakeupSQLSV()
        Dim lStr As String
        Dim lFoundFlg As Boolean = False

        Try
            Dim Services As ServiceProcess.ServiceController() = ServiceProcess.ServiceController.GetServices()
            ' Reset before the scan, so with two matching services installed the count is 2
            ' whatever their state.
            FoundSVcount = 0

            For Each service As ServiceProcess.ServiceController In Services
                ' Reset for each service, so a match on one service does not carry over to the
                ' next.
                lFoundFlg = False
                For Each lStr In SQLSV_SERVICE
                    If service.ServiceName = lStr Then
                        FoundSVcount = FoundSVcount + 1
                        lFoundFlg = True
                        Exit For
                    End If
                Next

                ' Running and starting services and other states are left as they are. Any failure
                ' is rethrown, and frmMain_Load shows it and quits.
                If lFoundFlg Then
                    Select Case service.Status
                        Case ServiceProcess.ServiceControllerStatus.Stopped
                            service.Start()
                        Case ServiceProcess.ServiceControllerStatus.PausePending, ServiceProcess.ServiceControllerStatus.Paused
                            service.Continue()
                        Case Else
                    End Select
                End If

            Next
        Catch ex As appException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The checks at the top must come before the Try block. Once past them, the Finally block
    ''' always closes the form, whether the script ran, failed or was never loaded.
    ''' </summary>
    Private Sub onIdle(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lErrLine As String

        If vIsQuit Then
            Me.Close()
            Exit Sub
        End If

        If vIsInitializing Then Exit Sub
        If vIsProcessing Then Exit Sub

        Try
            ' Set before the vCanProcessing check, so even the empty path is treated as the single
            ' pass.
            vIsProcessing = True

            If vCanProcessing = False Then
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor

            ' Items run one after another in file order. An exception from any item skips the rest
            ' and goes to the outer catch.
            For Each lItem As commandItem In vScripts
                lItem.Execute(pBar, tsl)
            Next

            If vIsSilent = False Then
                ' errItems is shared state filled outside this method, and only non-silent runs
                ' report it.
                If errItems.Count > 0 Then
                    '書き込みエラー処理
                    Try
                        Dim lSummaryFileName As String

                        ' The invariant culture and 24-hour format keep the name fixed, for
                        ' example a desktop file ending in _yyyy-MM-dd_HH-mm-ss.txt. The writer
                        ' appends, so two runs within the same second write to one file.
                        lSummaryFileName =
                            String.Format("{0}\セットアップエラー_{1}.txt",
                                          Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
                                          Now.ToString("yyyy-MM-dd_HH-mm-ss", System.Globalization.CultureInfo.InvariantCulture))

                        '集計表書込み用StreamWriter宣言
                        Using lSummaryWriter As StreamWriter = New StreamWriter(lSummaryFileName, True, getEncoding(ENCODE_DIV.SJIS))

                            For Each lErrLine In errItems
                                lSummaryWriter.WriteLine(lErrLine)
                            Next

                            lSummaryWriter.Flush()
                            lSummaryWriter.Close()
                        End Using

                        MessageBox.Show("セットアップが完了しましたが、ファイルのインストール時にエラーが発生しました。" & vbCrLf &
                                        String.Format("エラー内容はデスクトップに[{0}]というファイルで保存しています。",
                                                      Path.GetFileName(lSummaryFileName)),
                                        "ｅトレ・ｅジャッジ セットアップ",
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation,
                                        MessageBoxDefaultButton.Button1)
                    Catch ex As Exception
                        ' If writing the summary fails, the exception message is shown in place of
                        ' the file name.
                        MessageBox.Show("セットアップが完了しましたが、ファイルのインストール時にエラーが発生しました。" & vbCrLf & ex.Message,
                                        "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End Try
                Else
                    MessageBox.Show("セットアップが完了しました。", "ｅトレ・ｅジャッジ セットアップ",
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)


                End If
            End If

        Catch ex As Exception
            MessageBox.Show("セットアップ中にエラーが発生しました。" & vbCrLf & ex.Message,
                            "ｅトレ・ｅジャッジ セットアップ",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default

            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills LsdtPath and materialPath from a chain of sources. Each step runs only while either
    ''' path is still empty: the newer config file, the older config file, the newer database
    ''' (reached through its env file), and the older database. Fixed defaults on the Windows drive
    ''' at the end ensure neither path is empty on return. SystemMode records the last source used.
    ''' </summary>
    Private Sub getPublicFolderPath()
        Dim lEnvFound As Boolean
        Dim lEnvItem As etr10lib.config.environItem = Nothing

        lEnvFound = False

        'まずeトレを調べる '----------------------------
        If File.Exists(getWindowsDrive() & "\alranix\etr10data.cfg") Then
            ' SystemMode is set whenever the file exists, even if both keys are missing.
            LsdtPath = getConfigLine("lsdt", "etr10data.cfg")
            materialPath = getConfigLine("materials", "etr10data.cfg")
            SystemMode = SYSTEM_MODE.etr10
        End If


        ' This step reassigns both paths, not only the empty one.
        If LsdtPath = String.Empty OrElse materialPath = String.Empty Then
            '次にeトレ7を調べる '----------------------------
            If File.Exists(getWindowsDrive() & "\alranix\etr7data.cfg") Then
                LsdtPath = getConfigLine("lsdt", "etr7data.cfg")
                materialPath = getConfigLine("materials", "etr7data.cfg")
                SystemMode = SYSTEM_MODE.etr7
            End If
        End If


        'eﾄﾚ用を取得
        If LsdtPath = String.Empty OrElse materialPath = String.Empty Then
            'なければ etr10.envを使って取得する
            For Each lPath As String In getAllProgramFilesPath
                ' The database route needs the executable under one of the program-files folders
                ' and also the env file.
                If File.Exists(lPath & "\Alranix\etr10\etr10.exe") Then
                    lEnvFound = True
                    Exit For
                End If
            Next

            If lEnvFound Then
                If File.Exists(getWindowsDrive() & "\alranix\etr10.env") Then
                    'eトレ
                    lEnvItem = etr10lib.config.environItem.getItem(getWindowsDrive() & "\alranix\etr10.env")
                    Select Case lEnvItem.DBType
                        Case drabeTia.dbItems.dbItem.DB_TYPE.SQLCE
                            oDbItem = New drabeTia.dbItems.sqlce.sqlCeItem(New List(Of drabeTia.dbItems.dbModifies.dbModifyBase), Nothing, Nothing)
                            oDbItem.Conn = drabeTia.dbItems.sqlce.sqlCeItem.Connect(
                                                           New System.Data.SqlServerCe.SqlCeConnection, getWindowsDrive() & "\alranix\etr10.sdf",
                                                           "<ETR10_DB_PASSWORD>", "ｅトレ・ｅジャッジ セットアップ", Nothing)
                        Case drabeTia.dbItems.dbItem.DB_TYPE.SQLSV
                            oDbItem = New drabeTia.dbItems.sql.sqlDbItem(New List(Of drabeTia.dbItems.dbModifies.dbModifyBase), Nothing, Nothing)
                            ' A connection failure for the server type is swallowed, and the check
                            ' after the Select decides whether to query.
                            Try
                                oDbItem.Conn = drabeTia.dbItems.sql.sqlDbItem.Connect(
                                                          New System.Data.SqlClient.SqlConnection, lEnvItem.SQLSVip, "sa",
                                                          "<SA_PASSWORD>", "etr10",
                                                          "ｅトレ・ｅジャッジ セットアップ", Nothing, -1)
                            Catch ex As Exception

                            End Try

                        Case drabeTia.dbItems.dbItem.DB_TYPE.ACCESS
                            oDbItem = New drabeTia.dbItems.ole.oleDbItem(New List(Of drabeTia.dbItems.dbModifies.dbModifyBase), Nothing, Nothing)
                            oDbItem.Conn = drabeTia.dbItems.ole.oleDbItem.Connect(
                                                        New System.Data.OleDb.OleDbConnection, getWindowsDrive() & "\alranix\etr10.mdb",
                                                        "<ETR10_DB_PASSWORD>", "ｅトレ・ｅジャッジ セットアップ", Nothing,
                                                        drabeTia.dbItems.dbItem.OLEDB_TYPE.Ace,
                                                        drabeTia.dbItems.dbItem.OLEDB_VER.Ver12)
                    End Select


                    ' Unlike the file steps, the database steps fill only the path that is still
                    ' empty and keep the other.
                    If oDbItem.Conn IsNot Nothing AndAlso oDbItem.Conn.State = ConnectionState.Open Then
                        If LsdtPath = String.Empty Then
                            LsdtPath = getConfigLineFromDB(oDbItem.Conn, "lsdt_path", SYSTEM_MODE.etr10)
                        End If

                        If materialPath = String.Empty Then
                            materialPath = getConfigLineFromDB(oDbItem.Conn, "material_path", SYSTEM_MODE.etr10)
                        End If

                        SystemMode = SYSTEM_MODE.etr10

                    End If


                End If
            End If
        End If

        If LsdtPath = String.Empty OrElse materialPath = String.Empty Then
            'eﾄﾚ7用を取得
            If File.Exists(getWindowsDrive() & "\alranix\etr7.mdb") Then
                'eﾄﾚ7用
                Try
                    ' Any error in this branch is swallowed, so the paths fall through to the
                    ' defaults.
                    oDbItem = New drabeTia.dbItems.ole.oleDbItem(New List(Of drabeTia.dbItems.dbModifies.dbModifyBase), Nothing, Nothing)
                    oDbItem.Conn = drabeTia.dbItems.ole.oleDbItem.Connect(
                                                New System.Data.OleDb.OleDbConnection, getWindowsDrive() & "\alranix\etr7.mdb",
                                                "<APP_KEY>", "ｅトレ・ｅジャッジ セットアップ", Nothing,
                                                drabeTia.dbItems.dbItem.OLEDB_TYPE.Ace,
                                                drabeTia.dbItems.dbItem.OLEDB_VER.Ver12)

                    If oDbItem.Conn IsNot Nothing Then
                        If LsdtPath = String.Empty Then
                            LsdtPath = getConfigLineFromDB(oDbItem.Conn, "lsdt_path", SYSTEM_MODE.etr7)
                        End If

                        If materialPath = String.Empty Then
                            materialPath = getConfigLineFromDB(oDbItem.Conn, "material_path", SYSTEM_MODE.etr7)
                        End If

                        SystemMode = SYSTEM_MODE.etr7

                    End If

                Catch ex As Exception
                Finally

                End Try
            End If
        End If

        ' For example, a Windows drive of C: gives C:\lsdt.
        If LsdtPath = String.Empty Then
            LsdtPath = getWindowsDrive() & "\lsdt"
        End If

        If materialPath = String.Empty Then
            materialPath = getWindowsDrive() & "\eﾄﾚ資料"
        End If
    End Sub

    ''' <summary>
    ''' Opens the named file in the fixed folder on the Windows drive, so callers check that it
    ''' exists first. It returns String.Empty when the key is absent, and like the script reader it
    ''' stops at the first blank line.
    ''' </summary>
    Private Function getConfigLine(pDataName As String, pFileName As String) As String
        Dim lLine As String = String.Empty
        Dim lValue As String = String.Empty

        Using sr As StreamReader = New StreamReader(getWindowsDrive() & "\alranix\" & pFileName, getEncoding(ENCODE_DIV.SJIS))
            lLine = sr.ReadLine
            Do Until lLine = String.Empty
                ' The line must start with "key=", and the last matching line wins. Only "key=" is
                ' removed, so "lsdt=D:\lsdt" gives "D:\lsdt".
                If lLine.StartsWith(pDataName & "=") Then
                    lValue = lLine.Replace(pDataName & "=", String.Empty)
                End If
                lLine = sr.ReadLine
            Loop
            sr.Close()
        End Using

        Return lValue
    End Function

    ''' <summary>
    ''' Concatenates pDataName into the SQL, so callers pass only fixed column names. The newer mode
    ''' joins the config row to the contract row marked is_master = 1 by license code, while the
    ''' older mode adds no condition.
    ''' </summary>
    Private Function getConfigLineFromDB(pConn As Data.Common.DbConnection, pDataName As String, pSystemMode As SYSTEM_MODE) As String
        Dim lSQL As New System.Text.StringBuilder
        lSQL.Append("SELECT ")
        lSQL.Append(pDataName)
        If pSystemMode = SYSTEM_MODE.etr10 Then
            lSQL.Append(" FROM m_config,t_contract ")
            lSQL.Append("WHERE ")
            lSQL.Append("t_contract.is_master = 1 AND ")
            lSQL.Append("m_config.license_code = t_contract.license_code ")
        Else
            lSQL.Append(" FROM m_config,t_contruct ")
        End If

        Using lDr As Data.Common.DbDataReader = drabeTia.dbItems.dbItem.getDataReader(pConn, lSQL.ToString, Nothing, Nothing, -1)
            ' Only the first row is used. With no rows the method returns String.Empty.
            If lDr.Read Then
                Return drabeTia.dbItems.dbItem.getStringField(lDr, pDataName, True, String.Empty)
            End If
        End Using
        Return String.Empty
    End Function
End Class

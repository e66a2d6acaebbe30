' Parses comma-separated setup lines into commands and carries them out: copying folders and files
' from the setup program's folder onto the Windows drive, deleting folders and files, running
' programs, and installing or removing MSI packages. createItem turns one line into an instance,
' filling Arg1 to Arg3 and expanding the program-files and Windows-drive tokens. Execute then
' dispatches on Command to one private worker. Each worker writes its progress into the Label
' given at parse time and, for folder copies, into an optional tool-strip bar and label, calling
' Application.DoEvents so the form repaints while work runs on the UI thread. Copy failures that
' outlast the retries are appended to errItems, while other errors are caught in each worker and
' shown in a message box.
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Win32
Imports drabeTia

Public Class commandItem

    ''' <summary>
    ''' Numeric values are fixed explicitly. createItem maps each line code to one of these, and
    ''' Execute and MSIEXEC switch on them.
    ''' </summary>
    Public Enum COMMAND_TYPE
        DirectoryCopy = 0
        FileCopy = 1
        DirectoryDelete = 2
        FileDelete = 3
        Execute = 4
        DirectorySelectAndCopy = 5
        LSDTcopy = 6
        MaterialCopy = 7
        FileCopyOnce = 8
        Install = 9
        QuietInstall = 10
        ProgressInstall = 11
        Uninstall = 12
    End Enum

    ''' <summary>
    ''' Folder name below the Windows drive that receives the data config files. writeDataConfig
    ''' puts util.getWindowsDrive() in front of it.
    ''' </summary>
    Public Const ALRANIX_PATH As String = "\alranix"
    ''' <summary>
    ''' Config file names, picked by SystemMode in writeDataConfig.
    ''' </summary>
    Public Const DATA_CONFIG_FILE_NAME_10 As String = "etr10data.cfg"
    Public Const DATA_CONFIG_FILE_NAME_7 As String = "etr7data.cfg"

    Public Const MDB_PATH As String = "etr10.mdb"
    Public Const MDB_PASS As String = "<MDB_PASSWORD>"



    ''' <summary>
    ''' Tokens that may appear in any argument of a setup line. replaceSpecialPath swaps them for
    ''' the program-files folder and the Windows drive.
    ''' </summary>
    Private Const WINDRV As String = "<WINDRV>"
    Private Const PRGPATH As String = "<PRGPATH>"

    ''' <summary>
    ''' Every retry loop makes up to COPY_RETRY_TIMES attempts and sleeps RETRY_WAIT milliseconds
    ''' after each failure. A file that keeps failing therefore costs about 10 × 20 = 200 ms per
    ''' loop before it is logged to errItems.
    ''' </summary>
    Private Const COPY_RETRY_TIMES As Integer = 10
    Private Const RETRY_WAIT As Integer = 20

    ''' <summary>
    ''' Arguments default to String.Empty, so replaceSpecialPath and the workers never see Nothing
    ''' for an argument that a line code leaves unused.
    ''' </summary>
    Private vCommand As COMMAND_TYPE = COMMAND_TYPE.Execute
    Private vArg1 As String = String.Empty
    Private vArg2 As String = String.Empty
    Private vArg3 As String = String.Empty
    ''' <summary>
    ''' Status label supplied by createItem. Each worker overwrites its text with what it is about
    ''' to do before starting the work.
    ''' </summary>
    Private vLbl As Label = Nothing

    Public Property Command() As COMMAND_TYPE
        Get
            Return vCommand
        End Get
        Set(ByVal value As COMMAND_TYPE)
            vCommand = value
        End Set
    End Property

    Public Property Arg1() As String
        Get
            Return vArg1
        End Get
        Set(ByVal value As String)
            vArg1 = value
        End Set
    End Property

    Public Property Arg2() As String
        Get
            Return vArg2
        End Get
        Set(ByVal value As String)
            vArg2 = value
        End Set
    End Property

    Public Property Arg3() As String
        Get
            Return vArg3
        End Get
        Set(ByVal value As String)
            vArg3 = value
        End Set
    End Property

    Public Property Lbl() As Label
        Get
            Return vLbl
        End Get
        Set(ByVal value As Label)
            vLbl = value
        End Set
    End Property

    ''' <summary>
    ''' Each token is replaced at every occurrence, the program-files token first and the
    ''' Windows-drive token second. Text without either token comes back unchanged.
    ''' getProgramFilesPath is called with False here. pPath must not be Nothing, because IndexOf is
    ''' called on it directly.
    ''' </summary>
    Public Shared Function replaceSpecialPath(ByVal pPath As String) As String
        Dim vRtn As String = String.Empty

        Try
            vRtn = pPath

            If pPath.IndexOf(PRGPATH) >= 0 Then
                vRtn = vRtn.Replace(PRGPATH, util.getProgramFilesPath(False))
            End If
            If pPath.IndexOf(WINDRV) >= 0 Then
                vRtn = vRtn.Replace(WINDRV, util.getWindowsDrive())
            End If

            Return vRtn
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Splits the line on commas. The first field, compared case-insensitively, picks the command,
    ''' and the number of fields must fit that command; otherwise Nothing is returned, as it is for
    ''' an empty line. No field is trimmed, so spaces around commas stay part of the arguments.
    ''' Example: "fc,bin\a.dll,alranix\a.dll" gives FileCopy with Arg1 "bin\a.dll" and Arg2
    ''' "alranix\a.dll".
    ''' </summary>
    Public Shared Function createItem(ByVal pLine As String, ByVal pLbl As Label) As commandItem
        Dim vRtn As commandItem = Nothing
        If pLine.Length < 1 Then
            Return Nothing
        End If

        vRtn = New commandItem()

        vRtn.Lbl = pLbl

        Dim vParams() As String = Split(pLine, ",")
        Select Case vParams(0).ToUpper()
            ' Three fields give a plain copy: DC becomes DirectoryCopy, FC becomes FileCopy, and
            ' FC1 or DS become FileCopyOnce. Five fields, with any of these four codes, give
            ' DirectorySelectAndCopy.
            Case "DC", "FC", "FC1", "DS"
                If vParams.Count = 3 Then
                    If vParams(0).ToUpper = "DC" Then
                        vRtn.Command = COMMAND_TYPE.DirectoryCopy
                    ElseIf vParams(0).ToUpper = "FC" Then
                        vRtn.Command = COMMAND_TYPE.FileCopy
                    Else
                        vRtn.Command = COMMAND_TYPE.FileCopyOnce
                    End If
                    vRtn.Arg1 = vParams(1)
                    vRtn.Arg2 = vParams(2)
                ElseIf vParams.Count = 5 Then
                    vRtn.Command = COMMAND_TYPE.DirectorySelectAndCopy
                    vRtn.Arg1 = vParams(1)
                    vRtn.Arg3 = vParams(4)
                    ' Using disposes the dialog form once its chosen path has been read.
                    Using frm = New frmSelectDirectory
                        frm.Icon = My.Resources.appIcon
                        frm.SelectedPath = util.getWindowsDrive() + "\" + vParams(2)
                        frm.DataName = vParams(3) + "を保存するフォルダを指定してください。"
                        frm.ShowDialog()
                        vRtn.Arg2 = frm.SelectedPath
                    End Using
                Else
                    Return Nothing
                End If
            ' LSDT keeps Arg2 relative. Execute later puts LsdtPath in front of it.
            Case "LSDT"
                If vParams.Count = 3 Then
                    vRtn.Command = COMMAND_TYPE.LSDTcopy
                    vRtn.Arg1 = vParams(1)
                    vRtn.Arg2 = vParams(2)
                Else
                    Return Nothing
                End If
            ' MTRL keeps Arg2 relative. Execute later puts materialPath in front of it.
            Case "MTRL"
                If vParams.Count = 3 Then
                    vRtn.Command = COMMAND_TYPE.MaterialCopy
                    vRtn.Arg1 = vParams(1)
                    vRtn.Arg2 = vParams(2)
                Else
                    Return Nothing
                End If
            ' Two fields. The one argument is the folder or file to delete, or the program line to
            ' run, which may carry arguments after a space.
            Case "DD", "FD", "EX"
                If vParams.Count = 2 Then
                    If vParams(0).ToUpper = "DD" Then
                        vRtn.Command = COMMAND_TYPE.DirectoryDelete
                    ElseIf vParams(0).ToUpper = "FD" Then
                        vRtn.Command = COMMAND_TYPE.FileDelete
                    Else
                        vRtn.Command = COMMAND_TYPE.Execute
                    End If
                    vRtn.Arg1 = vParams(1)
                Else
                    Return Nothing
                End If

            ' Four fields: the package path, the DisplayName that unInstall searches for in the
            ' registry, and the folder name under program files used for the running-program check
            ' and cleanup.
            Case "MSII", "MSIQ", "MSIB", "MSIU"
                If vParams.Count = 4 Then
                    Select Case vParams(0).ToUpper()
                        Case "MSII"
                            vRtn.Command = COMMAND_TYPE.Install
                        Case "MSIQ"
                            vRtn.Command = COMMAND_TYPE.QuietInstall
                        Case "MSIB"
                            vRtn.Command = COMMAND_TYPE.ProgressInstall
                        Case "MSIU"
                            vRtn.Command = COMMAND_TYPE.Uninstall
                        Case Else
                            Return Nothing
                    End Select
                    vRtn.Arg1 = vParams(1)
                    vRtn.Arg2 = vParams(2)
                    vRtn.Arg3 = vParams(3)
                Else
                    Return Nothing
                End If
            Case Else
                Return Nothing
        End Select

        ' Expansion runs last, so the folder chosen in the dialog is expanded too. Empty arguments
        ' stay empty.
        vRtn.Arg1 = replaceSpecialPath(vRtn.Arg1)
        vRtn.Arg2 = replaceSpecialPath(vRtn.Arg2)
        vRtn.Arg3 = replaceSpecialPath(vRtn.Arg3)
        Return vRtn
    End Function

    ''' <summary>
    ''' Appends one "section=path" line in Shift_JIS to the etr7 or etr10 config file in the
    ''' alranix folder, chosen by SystemMode. Lines are never replaced, so running the same
    ''' item again adds a duplicate entry. With any other mode the folder is still created but
    ''' nothing is written.
    ''' </summary>
    Public Shared Sub writeDataConfig(ByVal pPath As String, ByVal pDataSectionName As String)
        Dim vFileName As String = String.Empty

        If IO.Directory.Exists(util.getWindowsDrive() + ALRANIX_PATH) = False Then
            IO.Directory.CreateDirectory(util.getWindowsDrive() + ALRANIX_PATH)
        End If

        If SystemMode = SYSTEM_MODE.etr7 Then
            vFileName = DATA_CONFIG_FILE_NAME_7
        ElseIf SystemMode = SYSTEM_MODE.etr10 Then
            vFileName = DATA_CONFIG_FILE_NAME_10
        Else
            Exit Sub
        End If

        Using sw As New IO.StreamWriter(util.getWindowsDrive + "\alranix\" + vFileName, True, System.Text.Encoding.GetEncoding("Shift_JIS"))
            sw.WriteLine(pDataSectionName + "=" + pPath)
            sw.Flush()
            sw.Close()
        End Using
    End Sub

    ''' <summary>
    ''' pBar and pSl reach only the folder-copy workers; every other command reports through Lbl
    ''' alone.
    ''' </summary>
    Public Sub Execute(Optional ByVal pBar As ToolStripProgressBar = Nothing, Optional ByVal pSl As ToolStripLabel = Nothing)
        Select Case vCommand
            Case COMMAND_TYPE.DirectoryCopy
                DirectoryCopy(pBar, pSl)
            Case COMMAND_TYPE.FileCopy
                FileCopy(False)
            Case COMMAND_TYPE.FileCopyOnce
                FileCopy(True)
            Case COMMAND_TYPE.DirectoryDelete
                DirectoryDelete()
            Case COMMAND_TYPE.FileDelete
                FileDelete()
            Case COMMAND_TYPE.Execute
                ExecuteFile()
            Case COMMAND_TYPE.DirectorySelectAndCopy
                ' Arg2 already holds the full path picked in the dialog, hence pIsCompletedPath
                ' True. The chosen folder is then recorded under the section name in Arg3.
                DirectoryCopy(pBar, pSl, True)
                writeDataConfig(vArg2, vArg3)
            Case COMMAND_TYPE.LSDTcopy
                ' The LSDT and MTRL branches overwrite vArg2 with the prefixed path, so running
                ' Execute twice on the same item prefixes it twice. LsdtPath and materialPath are
                ' used as complete paths, and no Windows drive is added.
                vArg2 = LsdtPath + "\" + vArg2
                DirectoryCopy(pBar, pSl, True)
            Case COMMAND_TYPE.MaterialCopy
                vArg2 = materialPath + "\" + vArg2
                DirectoryCopy(pBar, pSl, True)
            Case COMMAND_TYPE.Install, COMMAND_TYPE.QuietInstall, COMMAND_TYPE.ProgressInstall, COMMAND_TYPE.Uninstall
                MSIEXEC()
        End Select
    End Sub


    ''' <summary>
    ''' Errors are swallowed, so a Nothing label or a rejected maximum never stops a copy. DoEvents
    ''' lets the form repaint between steps.
    ''' </summary>
    Private Sub initialStatus(ByVal pBar As ToolStripProgressBar, ByVal pSl As ToolStripLabel, ByVal pMax As Integer, ByVal pMsg As String)
        Try
            pBar.Maximum = pMax
            pBar.Value = 0
            pSl.Text = pMsg
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Advances by one and clamps at Maximum, so more steps than the total set by initialStatus
    ''' leave the bar full instead of raising. Unlike the other two helpers, it catches no
    ''' exceptions.
    ''' </summary>
    Private Sub stepProgress(ByVal pBar As ToolStripProgressBar, ByVal pLbl As ToolStripLabel, ByVal pMsg As String)
        If pBar.Value + 1 <= pBar.Maximum Then
            pBar.Value += 1
        Else
            pBar.Value = pBar.Maximum
        End If
        pLbl.Text = pMsg
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Forces the bar full even when fewer steps were taken than its maximum.
    ''' </summary>
    Private Sub finishProgress(ByVal pBar As ToolStripProgressBar, ByVal pSl As ToolStripLabel, ByVal pMsg As String)
        Try
            pBar.Value = pBar.Maximum
            pSl.Text = pMsg
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies the tree under StartupPath\Arg1 to Arg2, which is either a full path
    ''' (pIsCompletedPath True) or a path relative to the Windows drive. A first pass recreates the
    ''' directories, so empty folders are reproduced. A second pass copies the files, with the bar
    ''' reset to each pass's count. Failures of single files are logged to errItems and the loop
    ''' goes on, while any other exception ends the copy with a message box.
    ''' </summary>
    Private Sub DirectoryCopy(Optional ByVal pBar As ToolStripProgressBar = Nothing, Optional ByVal pSl As ToolStripLabel = Nothing, Optional ByVal pIsCompletedPath As Boolean = False)
        Dim vDir As IO.DirectoryInfo = Nothing
        Dim vTargetFolderName As String = String.Empty
        Dim vFileInfo As IO.FileInfo
        Dim vIsDir As Boolean = False

        Dim vSb As Text.StringBuilder = Nothing
        Dim vRetryCount As Integer = 0
        Dim vCopyRetryCount As Integer = 0
        Dim vFa As IO.FileAttributes = IO.FileAttributes.Normal

        Try

            ' A missing source is not treated as an error, so a line naming an absent folder does
            ' nothing.
            If IO.Directory.Exists(Application.StartupPath() + "\" + vArg1) = False Then
                Return
            End If


            vSb = New Text.StringBuilder
            vSb.Append("フォルダのコピー中")
            vSb.Append(vbCrLf)
            vSb.Append(vbCrLf)

            ' The label text avoids a doubled backslash when the startup folder is a drive root.
            If Application.StartupPath.EndsWith("\") Then
                vSb.Append(Application.StartupPath + vArg1)
            Else
                vSb.Append(Application.StartupPath + "\" + vArg1)
            End If

            vSb.Append(vbCrLf)
            vSb.Append("↓")
            vSb.Append(vbCrLf)

            If pIsCompletedPath = True Then
                vSb.Append(vArg2)
            Else
                vSb.Append(util.getWindowsDrive + "\" + vArg2)
            End If

            vLbl.Text = vSb.ToString
            Application.DoEvents()

            If pIsCompletedPath = True Then
                vDir = New IO.DirectoryInfo(vArg2)
            Else
                vDir = New IO.DirectoryInfo(util.getWindowsDrive + "\" + vArg2)
            End If

            '書き込み禁止属性がついていたらはずす
            If vDir.Exists Then
                ' Xor clears the bit here only because the test just showed it set; applied to an
                ' unset bit it would set it.
                If (vDir.Attributes And FileAttributes.ReadOnly) > 0 Then
                    vDir.Attributes = vDir.Attributes Xor FileAttributes.ReadOnly
                End If
            Else
                ' Refresh reloads the cached attributes of the newly created folder before they
                ' are tested.
                vDir.Create()
                vDir.Refresh()

                If (vDir.Attributes And FileAttributes.ReadOnly) > 0 Then
                    vDir.Attributes = vDir.Attributes Xor FileAttributes.ReadOnly
                End If
            End If

            vDir = Nothing

            If pBar IsNot Nothing Then
                ' The count comes from a separate enumeration of the same tree, so the bar maximum
                ' matches the number of directories the loop visits unless the tree changes in
                ' between.
                initialStatus(pBar, pSl, IO.Directory.GetDirectories(Application.StartupPath + "\" + vArg1, "*.*", IO.SearchOption.AllDirectories).Count, "フォルダ作成中")
            End If


            ' フォルダのコピー
            For Each vDirPath As String In IO.Directory.GetDirectories(Application.StartupPath() + "\" + vArg1, "*.*", IO.SearchOption.AllDirectories)
                If pIsCompletedPath = True Then
                    vTargetFolderName = vArg2 + vDirPath.Replace(Application.StartupPath + "\" + vArg1, String.Empty)
                Else
                    ' The source root is cut out of each path and the rest is appended to the
                    ' target. With the setup in D:\setup, Arg1 "data", Arg2 "alranix\x" and
                    ' Windows drive C:, D:\setup\data\a\b goes to C:\alranix\x\a\b.
                    vTargetFolderName = util.getWindowsDrive + "\" + vArg2 + vDirPath.Replace(Application.StartupPath + "\" + vArg1, String.Empty)
                End If

                If IO.Directory.Exists(vTargetFolderName) = False Then
                    IO.Directory.CreateDirectory(vTargetFolderName)
                End If

                If pBar IsNot Nothing Then
                    stepProgress(pBar, pSl, "フォルダ作成：" + vTargetFolderName)
                Else
                    Application.DoEvents()
                End If
            Next

            If pBar IsNot Nothing Then
                initialStatus(pBar, pSl, IO.Directory.GetFiles(Application.StartupPath + "\" + vArg1, "*.*", IO.SearchOption.AllDirectories).Count, "ファイルのコピー中")
            End If
            ' ファイルのコピー
            For Each vFilePath As String In IO.Directory.GetFiles(Application.StartupPath() + "\" + vArg1, "*.*", IO.SearchOption.AllDirectories)
                If pIsCompletedPath = True Then
                    vTargetFolderName = vArg2 + vFilePath.Replace(Application.StartupPath + "\" + vArg1, String.Empty)
                Else
                    vTargetFolderName = util.getWindowsDrive + "\" + vArg2 + vFilePath.Replace(Application.StartupPath + "\" + vArg1, String.Empty)
                End If

                ' vTargetFolderName holds a file path here. Its parent folder is created in case
                ' the directory pass did not produce it.
                vFileInfo = New IO.FileInfo(vTargetFolderName)
                If IO.Directory.Exists(vFileInfo.DirectoryName) = False Then
                    IO.Directory.CreateDirectory(vFileInfo.DirectoryName)
                End If

                ' A read-only target is cleared before the copy, because File.Copy with overwrite
                ' fails on a read-only destination.
                If vFileInfo.Exists AndAlso ((vFileInfo.Attributes And FileAttributes.ReadOnly) > 0) Then
                    vFileInfo.Attributes = vFileInfo.Attributes Xor FileAttributes.ReadOnly
                End If
                vIsDir = IO.Directory.Exists(vFilePath)
                vFileInfo = Nothing

                If vIsDir Then
                    IO.Directory.CreateDirectory(vTargetFolderName)
                Else
                    ' Success sets the counter to the limit to leave the loop, and each failure
                    ' waits RETRY_WAIT ms. Only a failure on the last attempt is added to
                    ' errItems, so one file yields at most one copy error.
                    For vCopyRetryCount = 0 To COPY_RETRY_TIMES - 1
                        Try
                            IO.File.Copy(vFilePath, vTargetFolderName, True)
                            vCopyRetryCount = COPY_RETRY_TIMES
                        Catch ex As Exception
                            If (vCopyRetryCount + 1) >= COPY_RETRY_TIMES Then
                                errItems.Add("ファイルのコピーに失敗しました：" + vTargetFolderName)
                            End If
                            Threading.Thread.Sleep(RETRY_WAIT)
                        End Try
                    Next
                    ' The copied file keeps the source's attributes, so a read-only source would
                    ' leave a read-only target. This loop clears that bit with the same retry
                    ' pattern, whether or not the copy succeeded.
                    For vCopyRetryCount = 0 To COPY_RETRY_TIMES - 1
                        Try
                            vFa = IO.File.GetAttributes(vTargetFolderName)
                            If (vFa And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                                IO.File.SetAttributes(vTargetFolderName, vFa And (Not IO.FileAttributes.ReadOnly))
                            End If
                            vCopyRetryCount = COPY_RETRY_TIMES
                        Catch ex As Exception
                            If (vCopyRetryCount + 1) >= COPY_RETRY_TIMES Then
                                errItems.Add("ファイルの属性変更に失敗しました：" + vTargetFolderName)
                            End If
                            Threading.Thread.Sleep(RETRY_WAIT)
                        End Try
                    Next
                End If

                If pBar IsNot Nothing Then
                    stepProgress(pBar, pSl, "ファイルコピー：" + vTargetFolderName)
                Else
                    Application.DoEvents()
                End If
            Next

            If pBar IsNot Nothing Then
                finishProgress(pBar, pSl, "ファイルのコピーが終了しました。")
            End If

        Catch vExcept As Exception
            MessageBox.Show("フォルダのコピー中にエラーが発生しました。" + vbCrLf + vExcept.Message, "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Copies StartupPath\Arg1 to the Windows drive's Arg2 as a single file, creating the target
    ''' folder first. With isOnce True an existing target is left untouched; otherwise its read-only
    ''' bit is cleared so the overwrite can succeed. Copy and attribute failures that outlast the
    ''' retries go to errItems, and any other exception ends in a message box.
    ''' </summary>
    Private Sub FileCopy(ByVal isOnce As Boolean)
        Dim vSb As Text.StringBuilder = Nothing
        Dim vRetryCount As Integer = 0
        Dim vFa As IO.FileAttributes = IO.FileAttributes.Normal

        Dim vTargetDir As String = String.Empty
        Dim vTarget As String = String.Empty

        Try

            vSb = New Text.StringBuilder()
            vSb.Append("ファイルのコピー中")
            vSb.Append(vbCrLf)
            vSb.Append(vbCrLf)

            vSb.Append(Application.StartupPath() + "\" + vArg1)
            vSb.Append(vbCrLf)
            vSb.Append("↓")
            vSb.Append(vbCrLf)
            vSb.Append(util.getWindowsDrive + "\" + vArg2)

            vLbl.Text = vSb.ToString
            Application.DoEvents()

            vTarget = util.getWindowsDrive + "\" + vArg2
            vTargetDir = IO.Path.GetDirectoryName(vTarget)
            If IO.Directory.Exists(vTargetDir) = False Then
                IO.Directory.CreateDirectory(vTargetDir)
            End If
            ' FileCopyOnce stops here whenever the target exists, without comparing contents or
            ' dates.
            If IO.File.Exists(vTarget) Then
                If isOnce Then
                    Exit Sub
                End If

                For vRetryCount = 0 To COPY_RETRY_TIMES - 1
                    Try
                        vFa = IO.File.GetAttributes(vTarget)
                        If (vFa And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                            IO.File.SetAttributes(vTarget, vFa And (Not IO.FileAttributes.ReadOnly))
                        End If
                        vRetryCount = COPY_RETRY_TIMES
                    Catch ex As Exception
                        If (vRetryCount + 1) >= COPY_RETRY_TIMES Then
                            errItems.Add("ファイルの属性変更に失敗しました：" + vTarget)
                        End If
                        Threading.Thread.Sleep(RETRY_WAIT)
                    End Try
                Next

            End If


            ' Same retry pattern as in DirectoryCopy: up to ten tries 20 ms apart, with only the
            ' final failure logged.
            For vRetryCount = 0 To COPY_RETRY_TIMES - 1
                Try
                    IO.File.Copy(Application.StartupPath() + "\" + vArg1, util.getWindowsDrive + "\" + vArg2, True)
                    vRetryCount = COPY_RETRY_TIMES
                Catch ex As Exception
                    If (vRetryCount + 1) >= COPY_RETRY_TIMES Then
                        errItems.Add("ファイルのコピーに失敗しました：" + util.getWindowsDrive + "\" + vArg2)
                    End If
                    Threading.Thread.Sleep(RETRY_WAIT)
                End Try
            Next
            ' As in DirectoryCopy, the copied file keeps the source's attributes, so a read-only
            ' bit is cleared afterwards.
            For vRetryCount = 0 To COPY_RETRY_TIMES - 1
                Try
                    vFa = IO.File.GetAttributes(util.getWindowsDrive + "\" + vArg2)
                    If (vFa And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                        IO.File.SetAttributes(util.getWindowsDrive + "\" + vArg2, vFa And (Not IO.FileAttributes.ReadOnly))
                    End If
                    vRetryCount = COPY_RETRY_TIMES
                Catch ex As Exception

                    If (vRetryCount + 1) >= COPY_RETRY_TIMES Then
                        errItems.Add("ファイルの属性変更に失敗しました：" + util.getWindowsDrive + "\" + vArg2)
                    End If

                    Threading.Thread.Sleep(RETRY_WAIT)
                End Try
            Next

        Catch vExcept As Exception
            MessageBox.Show("ファイルのコピー中にエラーが発生しました。" + vbCrLf + vExcept.Message, "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Walks the tree depth first and resets any read-only folder or file to Normal, which also
    ''' drops other attributes such as Hidden on those entries. Each level has its own Try, so an
    ''' error shows a message and ends the walk of that folder only, while the parent goes on with
    ''' its remaining subfolders.
    ''' </summary>
    Public Shared Sub RemoveReadonlyAttribute(ByVal dirInfo As System.IO.DirectoryInfo)
        Try
            If (dirInfo.Attributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                dirInfo.Attributes = IO.FileAttributes.Normal
            End If
            Dim vFile As IO.FileInfo = Nothing
            For Each vFile In dirInfo.GetFiles
                If (vFile.Attributes And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                    vFile.Attributes = IO.FileAttributes.Normal
                End If
            Next
            Dim vDir As IO.DirectoryInfo = Nothing
            For Each vDir In dirInfo.GetDirectories
                RemoveReadonlyAttribute(vDir)
            Next
        Catch ex As Exception
            MessageBox.Show("フォルダの属性を設定中にエラーが発生しました。" + vbCrLf + ex.Message, "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the folder Arg1 on the Windows drive together with everything below it. Read-only
    ''' entries are reset first, because a recursive delete fails on read-only files. Any failure is
    ''' shown in a message box and is not rethrown.
    ''' </summary>
    Public Sub DirectoryDelete()
        Dim vDir As IO.DirectoryInfo = Nothing
        Dim vSb As Text.StringBuilder = Nothing

        Try
            vSb = New Text.StringBuilder()
            vSb.Append("フォルダの削除中")
            vSb.Append(vbCrLf)
            vSb.Append(vbCrLf)
            vSb.Append(util.getWindowsDrive() + "\" + vArg1)
            vLbl.Text = vSb.ToString()
            Application.DoEvents()

            vDir = New IO.DirectoryInfo(util.getWindowsDrive() + "\" + vArg1)

            RemoveReadonlyAttribute(vDir)

            ' True makes the delete recursive, so files and subfolders go with the folder.
            vDir.Delete(True)
        Catch vExcept As Exception
            MessageBox.Show("フォルダの削除中にエラーが発生しました。" + vbCrLf + vExcept.Message, "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            vDir = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' A rooted Arg1 is used as it is. A relative one is joined to the Windows drive and written
    ''' back to vArg1. A missing file is skipped without a message.
    ''' </summary>
    Public Sub FileDelete()
        Dim vFile As IO.FileInfo = Nothing
        Dim vSb As Text.StringBuilder = Nothing
        Try
            vSb = New Text.StringBuilder()
            vSb.Append("ファイルの削除中")
            vSb.Append(vbCrLf)
            vSb.Append(vbCrLf)
            If IO.Path.IsPathRooted(vArg1) = False Then
                vArg1 = util.getWindowsDrive() + "\" + vArg1
            End If
            vSb.Append(vArg1)

            vLbl.Text = vSb.ToString()
            Application.DoEvents()

            vFile = New IO.FileInfo(vArg1)
            If vFile.Exists Then
                If (vFile.Attributes And FileAttributes.ReadOnly) > 0 Then
                    vFile.Attributes = vFile.Attributes Xor FileAttributes.ReadOnly
                End If
                vFile.Delete()
            End If

        Catch vExcept As Exception
            MessageBox.Show("ファイルの削除中にエラーが発生しました。" + vbCrLf + vExcept.Message, "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            vFile = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Resolves Arg1 to a program and waits for it to exit. The space test comes first, so any Arg1
    ''' containing a space is split into a program relative to the startup folder plus arguments:
    ''' "tools\set.exe /s" runs StartupPath\tools\set.exe with "/s". Without a space, a colon after
    ''' the first character marks an absolute path; otherwise the name is taken relative to the
    ''' startup folder. A program that does not exist is skipped silently.
    ''' </summary>
    Public Sub ExecuteFile()
        Dim vTarget As String = String.Empty
        Dim vArgments As String = String.Empty
        Dim vExe As Process = Nothing
        Dim vSB As Text.StringBuilder = Nothing
        Dim vIsExists As Boolean = False
        Dim vIsAble As Boolean = False

        Try
            If vArg1.IndexOf(" ") > 0 Then
                vTarget = Application.StartupPath + "\" + vArg1.Substring(0, vArg1.IndexOf(" "))
                vArgments = vArg1.Substring(vArg1.IndexOf(" ") + 1)
            ElseIf vArg1.IndexOf(":") > 0 Then
                vTarget = vArg1
            Else
                vTarget = Application.StartupPath() + "\" + vArg1
            End If
            If IO.File.Exists(vTarget) Then
                vIsExists = True
                ' When the target path contains any name from DB_ACCESS_EXE_NAME, it runs only if
                ' some program-files folder holds a file named in REQUIRED_DB_ACCESS_EXE_NAME. The
                ' first matching name decides, and the search ends there.
                For Each vItem As String In DB_ACCESS_EXE_NAME
                    If vTarget.IndexOf(vItem) >= 0 Then
                        vIsAble = False
                        For Each vPath As String In util.getAllProgramFilesPath()
                            For Each vFileName As String In REQUIRED_DB_ACCESS_EXE_NAME
                                If IO.File.Exists(vPath + "\" + vFileName) Then
                                    vIsAble = True
                                End If
                            Next
                        Next
                        If vIsAble Then
                            vIsExists = True
                        Else
                            vIsExists = False
                        End If
                        Exit For
                    End If
                Next
                If vIsExists Then
                    vSB = New Text.StringBuilder()
                    vSB.Append("プログラムの実行中です。しばらくお待ちください・・・")
                    vSB.Append(vbCrLf)
                    vSB.Append(vbCrLf)
                    vSB.Append(IO.Path.GetFileName(vTarget))
                    vLbl.Text = vSB.ToString()
                    Application.DoEvents()

                    ' vArgments is empty when Arg1 had no space. WaitForExit blocks the UI thread
                    ' until the program ends, so the label text set above stays on screen
                    ' meanwhile.
                    vExe = Process.Start(vTarget, vArgments)
                    vExe.WaitForExit()
                Else
                    ' vIsExists is False here only after the check above failed, so the warning
                    ' names the program that was skipped.
                    If Not vIsAble Then
                        MessageBox.Show("必要なサービスがインストールされていない為、[" + IO.Path.GetFileName(vTarget) + "]は実行できませんでした。", "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    End If
                End If
            End If
        Catch vExcept As Exception
            MessageBox.Show("プログラムの実行中にエラーが発生しました。" + vbCrLf + vExcept.Message, "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If vExe IsNot Nothing Then vExe.Dispose()
            vExe = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs the MSI named by Arg1 with switches chosen by Command. Arg1 is absolute when it has a
    ''' colon after the first character and relative to the startup folder otherwise. Nothing
    ''' happens when the package is missing. Before installing, the running-program check, the
    ''' version comparison and unInstall run in that order.
    ''' </summary>
    Public Sub MSIEXEC()
        Dim vTarget As String = String.Empty
        Dim vInfo As ProcessStartInfo = Nothing
        Dim vExe As Process = Nothing
        Dim vCmd As String = String.Empty
        Dim vSB_Show As Text.StringBuilder = Nothing
        Dim vErrRelationalPrograms As String = String.Empty
        Dim vIsExistsOldProgram As Boolean = False

        Try
            If vArg1.IndexOf(":") > 0 Then
                vTarget = vArg1
            Else
                vTarget = Application.StartupPath() + "\" + vArg1
            End If

            ' Install shows msiexec's own UI with /i, while QuietInstall and ProgressInstall use
            ' /qn or /qb with /package. The Uninstall switch is set, but msiexec is not started
            ' for it below; unInstall does that work.
            Select Case Me.Command
                Case COMMAND_TYPE.Install
                    vCmd = "/i"
                Case COMMAND_TYPE.QuietInstall
                    vCmd = "/qn /package"
                Case COMMAND_TYPE.ProgressInstall
                    vCmd = "/qb /package"
                Case COMMAND_TYPE.Uninstall
                    vCmd = "/uninstall"
            End Select

            If IO.File.Exists(vTarget) Then
                vSB_Show = New Text.StringBuilder()
                vSB_Show.Append("インストーラーの実行中です。しばらくお待ちください・・・")
                vSB_Show.Append(vbCrLf)
                vSB_Show.Append(vbCrLf)
                vSB_Show.Append(IO.Path.GetFileName(vTarget))
                vLbl.Text = vSB_Show.ToString()
                ' Every program-files path holding the Arg3 folder is checked. While any exe under
                ' it is running, the user is asked to close it: OK checks again and Cancel leaves
                ' without installing.
                If vArg3 <> String.Empty Then
                    For Each vFolder As String In util.getAllProgramFilesPath()
                        If IO.Directory.Exists(vFolder + "\" + vArg3) Then
                            vIsExistsOldProgram = True
                            vErrRelationalPrograms = getRunningRelationProgram(vFolder & "\" & vArg3)
                            While vErrRelationalPrograms <> String.Empty
                                If MessageBox.Show("ｅトレ・ｅジャッジに関するプログラム(" & vErrRelationalPrograms & ")が起動しています。" & vbCrLf & "ｅトレ・ｅジャッジを終了させてから[OK]をクリックしてください。" & vbCrLf & vbCrLf & "インストールを中断する場合、[キャンセル]をクリックしてください。", "プログラム更新", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) = DialogResult.Cancel Then
                                    Exit Sub
                                End If
                                vErrRelationalPrograms = getRunningRelationProgram(vFolder & "\" & vArg3)
                            End While
                        End If
                    Next
                End If
                Application.DoEvents()
                ' Over an old program, removal and reinstall happen only when getIsNewerProgram
                ' reports the package as newer; without one they always run.
                If Not vIsExistsOldProgram OrElse getIsNewerProgram() Then
                    ' unInstall runs for every command type, so an install first removes the
                    ' package registered under the DisplayName in Arg2.
                    unInstall()
                    If Me.Command <> COMMAND_TYPE.Uninstall Then
                        ' cmd's start /wait runs msiexec minimized and blocks until it ends, and
                        ' WaitForExit then waits for cmd. Execute therefore returns only after the
                        ' installer has finished.
                        vInfo = New ProcessStartInfo("cmd.exe", "/c start /MIN /wait msiexec.exe " + vCmd + " " + util.getAppendedDoubleQuote(vTarget, False))
                        vInfo.WindowStyle = ProcessWindowStyle.Hidden
                        vExe = Process.Start(vInfo)
                        vExe.WaitForExit()
                    End If
                End If
            End If
        Catch vExcept As Exception
            MessageBox.Show("プログラムの実行中にエラーが発生しました。" + vbCrLf + vExcept.Message, "ｅトレ・ｅジャッジ セットアップ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If vExe IsNot Nothing Then vExe.Dispose()
            vExe = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the file name of the first exe anywhere below pBaseFolder whose name without
    ''' extension matches a running process. It returns String.Empty when none matches or the folder
    ''' is missing. Matching is by name only, so an unrelated process with the same name also
    ''' counts.
    ''' </summary>
    Private Shared Function getRunningRelationProgram(ByVal pBaseFolder As String) As String
        If IO.Directory.Exists(pBaseFolder) Then
            For Each vFullPath As String In IO.Directory.GetFiles(pBaseFolder, "*.exe", IO.SearchOption.AllDirectories)
                If Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(vFullPath)).Count > 0 Then
                    Return IO.Path.GetFileName(vFullPath)
                End If
            Next
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks under each HKLM key in REG_DEL_PACKAGE for a subkey whose DisplayName equals Arg2
    ''' exactly, stopping at the first match. From its UninstallString the text from the first { to
    ''' the first } is cut out and run as a quiet msiexec /x through a batch file. Afterwards the
    ''' Arg3 folder is removed from both program-files paths, but Directory.Delete without recursion
    ''' removes only an empty folder, and its errors are ignored.
    ''' </summary>
    Private Sub unInstall()
        Dim vRegDelkey As RegistryKey = Nothing
        Dim vRegResultKey As RegistryKey = Nothing
        Dim vIsComplete As Boolean = False
        Dim vCmd As String = String.Empty
        Dim vCmdList As New List(Of String)
        Dim vIndex As Integer = 0

        Try
            ' With Arg2 empty, no registry search happens and only the folder cleanup below runs.
            If vArg2 <> String.Empty Then
                For Each vPath As String In REG_DEL_PACKAGE
                    vRegDelkey = Registry.LocalMachine.OpenSubKey(vPath)
                    If vRegDelkey IsNot Nothing Then
                        For Each vKeyName As String In vRegDelkey.GetSubKeyNames
                            vRegResultKey = vRegDelkey.OpenSubKey(vKeyName)
                            If vRegResultKey.GetValue("DisplayName") IsNot Nothing AndAlso vRegResultKey.GetValue("DisplayName").ToString = vArg2 Then
                                vCmd = CStr(vRegResultKey.GetValue("UninstallString"))
                                vIsComplete = True
                            End If
                            vRegResultKey.Close()
                            If vIsComplete Then Exit For
                        Next
                        vRegDelkey.Close()
                    End If
                    If vIsComplete Then
                        Exit For
                    End If
                Next
            End If

            If vIsComplete Then

                vIndex = vCmd.IndexOf("{")

                '文字列のカット
                If (vIndex >= 0) AndAlso (vCmd.IndexOf("}") > 0) Then
                    vCmdList = New List(Of String)
                    ' The length closing − (opening − 1) keeps both braces. With { at 14 and } at
                    ' 18 the substring has 5 characters, for example "{ABC}" out of "MsiExec.exe
                    ' /I{ABC}".
                    vCmdList.Add("msiexec /q /x " + vCmd.Substring(vIndex, vCmd.IndexOf("}") - (vIndex - 1)))
                    batchScriptItem.executeScript(vCmdList, util.getWindowsDrive + "\alranix\tmp", "bat", "", False)
                End If

            End If

            If vArg3 <> String.Empty Then
                If IO.Directory.Exists(util.getProgramFilesPath(True) + "\" + vArg3) Then
                    Try
                        IO.Directory.Delete(util.getProgramFilesPath(True) + "\" + vArg3)
                    Catch ex As Exception

                    End Try
                End If
                If IO.Directory.Exists(util.getProgramFilesPath(False) + "\" + vArg3) Then
                    Try
                        IO.Directory.Delete(util.getProgramFilesPath(False) + "\" + vArg3)
                    Catch ex As Exception

                    End Try
                End If
            End If


        Catch vEx As appException
            Throw vEx
        Catch vExcept As Exception
            Throw vExcept
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when nothing is installed, when InstallableProgramVer is "*", or when the two
    ''' versions have different numbers of dot-separated parts. Otherwise it compares part by part
    ''' as integers and answers at the first part that differs. Example: 1.2.10 against an installed
    ''' 1.2.9 gives True at the third part; 1.2 against 1.2.0 gives True by part count; equal
    ''' versions give False. A non-numeric part makes CInt throw, and the exception reaches
    ''' MSIEXEC's message box.
    ''' </summary>
    Private Shared Function getIsNewerProgram() As Boolean
        Dim vInstallVer As String = String.Empty
        Dim vInstallableList As New List(Of Integer)
        Dim vInstalledList As New List(Of Integer)
        Dim vCount As Integer = 0
        Try
            vInstallVer = getInstalledProgramVer()

            If vInstallVer = String.Empty Then
                Return True
            Else
                If InstallableProgramVer = "*" Then
                    Return True
                End If

                For Each vSplittedSection As String In Split(InstallableProgramVer, ".")
                    vInstallableList.Add(CInt(vSplittedSection))
                Next

                For Each vSplittedSection As String In Split(vInstallVer, ".")
                    vInstalledList.Add(CInt(vSplittedSection))
                Next

                If vInstallableList.Count <> vInstalledList.Count Then
                    Return True
                Else
                    For Each vItem As Integer In vInstallableList
                        If vItem > vInstalledList(vCount) Then
                            Return True
                        ElseIf vItem < vInstalledList(vCount) Then
                            Return False
                        End If
                        vCount = vCount + 1
                    Next
                End If
                Return False
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Only the first program-files folder holding alranix\etr10\etr10.exe is read, and its
    ''' ProductVersion is taken as the installed version.
    ''' </summary>
    Private Shared Function getInstalledProgramVer() As String
        Try
            For Each vProgramFile As String In util.getAllProgramFilesPath()
                If IO.File.Exists(vProgramFile + "\alranix\etr10\etr10.exe") Then
                    Return FileVersionInfo.GetVersionInfo(vProgramFile + "\alranix\etr10\etr10.exe").ProductVersion
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class

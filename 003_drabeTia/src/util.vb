' Gathers the program's shared helpers. An instance of util holds folder names, file names,
' database settings and a registry root, and its properties and path methods join them with the
' system drive into full paths. The other functions are shared and hold no state: they start, wait
' for and kill processes, quote and escape text, cut and wrap text by Shift_JIS byte width,
' convert units, read configuration and XML, poll the print queue, query NTP time and set the
' culture. Path properties prefix relative folders through getSuppliedPath, while the lock,
' database and system-file methods read the raw fields under the drive root. The process helpers
' share one single-instance test, which compares the file name without extension, and they release
' Process objects through DestroyObject.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Printing
Imports System.Xml
Imports drabeTia.dbItems

Public Class util

#Region "<Constants>"
    ''' <summary>
    ''' Joins every folder and file name this class builds. getVxdPath and getMdbPath use
    ''' Path.DirectorySeparatorChar instead, which is the same character on Windows.
    ''' </summary>
    Public Const PATH_SEPARATOR As String = "\"
    Public Const WILD_CARD As String = "*"
    Public Const TEMP_FILE_EXT As String = ".tmp"
    Public Const PDF_FILE_EXT As String = ".pdf"
    Public Const PDF_A As String = "A"
    Public Const PDF_Q As String = "Q"
    Public Const BMP_FILE_EXT As String = ".bmp"
    ''' <summary>
    ''' isSystemLocked only checks that this marker exists, and createLockFile creates it empty; its
    ''' content is never read here.
    ''' </summary>
    Public Const LOCK_FILE_NAME As String = "beep.wav"
    ''' <summary>
    ''' Relative to a Program Files folder; getIEpath puts each candidate folder and a separator in
    ''' front of it.
    ''' </summary>
    Public Const IEXPLORE_PATH As String = "Internet Explorer\iexplore.exe"
    ''' <summary>
    ''' QuitProcess rechecks at most this many times and sleeps QUIT_CONFIRM_INTERVAL milliseconds
    ''' before each recheck, so the wait after killing is at most 5 × 500 = 2500 ms.
    ''' </summary>
    Public Const QUIT_CONFIRM_TIMES As Integer = 5
    Public Const QUIT_CONFIRM_INTERVAL As Integer = 500
    ''' <summary>
    ''' Multiplier from millimetres to twips used by mmToTwip and TwipToMm; 10 mm gives
    ''' Round(566.929) = 567 twips.
    ''' </summary>
    Public Const MM_TWIP As Single = 56.6929F
#End Region

#Region "<Enums>"
    ''' <summary>
    ''' watchPrintJob starts at Running and leaves its polling loop once the value becomes Queued or
    ''' TimeOut.
    ''' </summary>
    Public Enum PRINTING_STATUS
        Running = -1
        Queued = 0
        TimeOut = 1
        OtherException = 2
    End Enum
    ''' <summary>
    ''' Used as process exit codes: setAplReturnCode stores one as the exit code, and the exit-code
    ''' helpers return NotFound (-2) when the program file is absent.
    ''' </summary>
    Public Enum APL_RETURN_CODE
        NotFound = -2
        Unknown = -1
        NormalEnd = 0
        ErrorEnd = 1
        WarningEnd = 2
        CancelEnd = 3
    End Enum
    ''' <summary>
    ''' Picks the text encoding in getEncoding. isSingleByteCharacters uses Shift_JIS for SJIS and
    ''' UTF-8 for every other value, including utf7EUC.
    ''' </summary>
    Public Enum ENCODE_DIV
        SJIS = 0
        UTF8NotBOM = 1
        UTF8BOM = 2
        utf7EUC = 3
    End Enum
#End Region

#Region "<Attributes>"
    Private vMdbFolder As String = String.Empty
    Private vPdfFolder As String = String.Empty
    Private vDocFolder As String = String.Empty
    Private vVxdFolder As String = String.Empty
    Private vImageFolder As String = String.Empty
    Private vSoundFolder As String = String.Empty
    Private vTmpFolder As String = String.Empty
    Private vMdbFileName As String = String.Empty
    Private vVxdFileName As String = String.Empty
    Private vMdbPassword As String = String.Empty
    Private vDBUserName As String = String.Empty
    Private vDBSchemeName As String = String.Empty
    Private vVxdCryptoKey As String = String.Empty
    ''' <summary>
    ''' Prefix of every key path that getRegistoryKey opens under HKEY_CURRENT_USER.
    ''' </summary>
    Private vRegistoryRoot As String = String.Empty
    ''' <summary>
    ''' Starts as SQLSV, so getMdbPath returns MdbFileName unchanged until another type is set.
    ''' </summary>
    Private vDBtype As dbItem.DB_TYPE = dbItem.DB_TYPE.SQLSV
#End Region

#Region "<Properties>"
    ''' <summary>
    ''' A relative folder gets the system drive and a separator in front, and an empty one stays
    ''' empty; with SystemDrive "C:" and "data" stored, this gives "C:\data".
    ''' </summary>
    Public Property MdbFolder() As String
        Get
            Return getSuppliedPath(vMdbFolder, getWindowsDrive() & PATH_SEPARATOR)
        End Get
        Set(ByVal pMdbFolder As String)
            vMdbFolder = pMdbFolder
        End Set
    End Property
    Public Property PdfFolder() As String
        Get
            Return getSuppliedPath(vPdfFolder, getWindowsDrive() & PATH_SEPARATOR)
        End Get
        Set(ByVal pPdfFolder As String)
            vPdfFolder = pPdfFolder
        End Set
    End Property
    Public Property DocFolder() As String
        Get
            Return getSuppliedPath(vDocFolder, getWindowsDrive() & PATH_SEPARATOR)
        End Get
        Set(ByVal pDocFolder As String)
            vDocFolder = pDocFolder
        End Set
    End Property
    Public Property VxdFolder() As String
        Get
            Return getSuppliedPath(vVxdFolder, getWindowsDrive() & PATH_SEPARATOR)
        End Get
        Set(ByVal pVxdFolder As String)
            vVxdFolder = pVxdFolder
        End Set
    End Property
    ''' <summary>
    ''' Does not go through getSuppliedPath: the stored name is always appended to MdbFolder after a
    ''' separator. MdbFolder "data" and image "img" give "C:\data\img" on drive C:.
    ''' </summary>
    Public Property ImageFolder() As String
        Get
            Return MdbFolder & PATH_SEPARATOR & vImageFolder
        End Get
        Set(ByVal pImageFolder As String)
            vImageFolder = pImageFolder
        End Set
    End Property
    Public Property SoundFolder() As String
        Get
            Return getSuppliedPath(vSoundFolder, getWindowsDrive() & PATH_SEPARATOR)
        End Get
        Set(ByVal pSoundFolder As String)
            vSoundFolder = pSoundFolder
        End Set
    End Property
    Public Property TempFolder() As String
        Get
            ' Lies under MdbFolder, so the system drive is prefixed when both are relative. An
            ' unset folder gives "", and deleteTemporaryFiles then deletes no working file.
            Return getSuppliedPath(vTmpFolder, MdbFolder & PATH_SEPARATOR)
        End Get
        Set(ByVal pTempFolder As String)
            vTmpFolder = pTempFolder
        End Set
    End Property
    ''' <summary>
    ''' Returned as given. getMdbPath combines the raw value with the drive and vMdbFolder, or
    ''' returns it alone for the SQLSV type.
    ''' </summary>
    Public Property MdbFileName() As String
        Get
            Return vMdbFileName
        End Get
        Set(ByVal pMdbFileName As String)
            vMdbFileName = pMdbFileName
        End Set
    End Property
    Public Property VxdFileName() As String
        Get
            Return vVxdFileName
        End Get
        Set(ByVal pVxdFileName As String)
            vVxdFileName = pVxdFileName
        End Set
    End Property
    Public Property MdbPassword() As String
        Get
            Return vMdbPassword
        End Get
        Set(ByVal pMdbPassword As String)
            vMdbPassword = pMdbPassword
        End Set
    End Property
    Public Property DBUserName() As String
        Get
            Return vDBUserName
        End Get
        Set(ByVal pDBUserName As String)
            vDBUserName = pDBUserName
        End Set
    End Property
    Public Property DBSchemeName() As String
        Get
            Return vDBSchemeName
        End Get
        Set(ByVal pDBSchemeName As String)
            vDBSchemeName = pDBSchemeName
        End Set
    End Property
    Public Property VxdCryptoKey() As String
        Get
            Return vVxdCryptoKey
        End Get
        Set(ByVal pVxdCryptoKey As String)
            vVxdCryptoKey = pVxdCryptoKey
        End Set
    End Property
    Public Property RegistoryRoot() As String
        Get
            Return vRegistoryRoot
        End Get
        Set(ByVal pRegistoryRoot As String)
            vRegistoryRoot = pRegistoryRoot
        End Set
    End Property
    Public Property DBtype() As dbItem.DB_TYPE
        Get
            Return vDBtype
        End Get
        Set(ByVal pDBtype As dbItem.DB_TYPE)
            vDBtype = pDBtype
        End Set
    End Property
#End Region

#Region "<Functions>"
    ''' <summary>
    ''' SystemDrive holds the drive letter and colon with no trailing backslash, which is why
    ''' callers append PATH_SEPARATOR themselves.
    ''' </summary>
    Public Shared Function getWindowsDrive() As String
        Return System.Environment.GetEnvironmentVariable("SystemDrive")
    End Function
    ''' <summary>
    ''' GetFolderPath(System) gives the System32 folder, and its parent directory is the Windows
    ''' folder.
    ''' </summary>
    Public Shared Function getWindowsDirectory() As String
        Return IO.Path.GetDirectoryName(System.Environment.GetFolderPath(Environment.SpecialFolder.System))
    End Function
    ' Lock
    Public Function isSystemLocked() As Boolean
        Return File.Exists(String.Format("{0}{1}{2}{1}{3}", _
            getWindowsDrive(), _
            PATH_SEPARATOR, _
            vSoundFolder, _
            LOCK_FILE_NAME))
    End Function
    ''' <summary>
    ''' Creates an empty marker at the same path isSystemLocked checks and leaves an existing one
    ''' untouched; a missing folder makes File.Create throw.
    ''' </summary>
    Public Sub createLockFile()
        If Not File.Exists(String.Format("{0}{1}{2}{1}{3}", _
            getWindowsDrive(), _
            PATH_SEPARATOR, _
            vSoundFolder, _
            LOCK_FILE_NAME)) Then
            Using fs As FileStream = File.Create(String.Format("{0}{1}{2}{1}{3}", _
                getWindowsDrive(), _
                PATH_SEPARATOR, _
                vSoundFolder, _
                LOCK_FILE_NAME))
                fs.Close()
            End Using
        End If
    End Sub

    '
    ' 未入力であればダイアログを発行
    '
    Public Shared Function isInputted(ByVal t As Control, ByVal pName As String) As Boolean
        If Not t.Text.Trim.Length > 0 Then
            t.Select()
            MessageBox.Show(String.Format("{0}が未入力です。", pName), "入力エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        Return True
    End Function
    ' Win7 / Win10 で区分の判定を安定化
    Public Shared Function getIEpath() As String
        For Each p As String In getAllProgramFilesPath()
            If File.Exists(String.Format("{0}{1}{2}", _
                                         p, _
                                         PATH_SEPARATOR, _
                                         util.IEXPLORE_PATH)) Then
                Return String.Format("{0}{1}{2}", _
                                             p, _
                                             PATH_SEPARATOR, _
                                             util.IEXPLORE_PATH)
            End If
        Next
        Return String.Format("{0}{1}{2}", _
                                             getProgramFilesPath(), _
                                             PATH_SEPARATOR, _
                                             util.IEXPLORE_PATH)
    End Function
    ''' <summary>
    ''' With pAllow64, the plain "Program Files" path is returned without checking that it exists.
    ''' Otherwise the x86 folder is preferred, first spelled with a space and then without one, and
    ''' the plain folder is the last fallback.
    ''' </summary>
    Public Shared Function getProgramFilesPath(Optional ByVal pAllow64 As Boolean = False) As String
        If pAllow64 Then
            Return String.Format("{0}{1}", getWindowsDrive(), "\Program Files")
        End If
        If Directory.Exists(String.Format("{0}{1}", getWindowsDrive(), "\Program Files (x86)")) Then
            Return String.Format("{0}{1}", getWindowsDrive(), "\Program Files (x86)")
        End If
        If Directory.Exists(String.Format("{0}{1}", getWindowsDrive(), "\Program Files(x86)")) Then
            Return String.Format("{0}{1}", getWindowsDrive(), "\Program Files(x86)")
        End If
        Return String.Format("{0}{1}", getWindowsDrive(), "\Program Files")
    End Function
    ''' <summary>
    ''' Lists only folders that exist, in the order plain, "(x86)" with a space, then "(x86)"
    ''' without one; when none exists the list is empty.
    ''' </summary>
    Public Shared Function getAllProgramFilesPath() As List(Of String)
        Dim reList As New List(Of String)
        Try
            If Directory.Exists(String.Format("{0}{1}", getWindowsDrive(), "\Program Files")) Then
                reList.Add(String.Format("{0}{1}", getWindowsDrive(), "\Program Files"))
            End If
            If Directory.Exists(String.Format("{0}{1}", getWindowsDrive(), "\Program Files (x86)")) Then
                reList.Add(String.Format("{0}{1}", getWindowsDrive(), "\Program Files (x86)"))
            End If
            If Directory.Exists(String.Format("{0}{1}", getWindowsDrive(), "\Program Files(x86)")) Then
                reList.Add(String.Format("{0}{1}", getWindowsDrive(), "\Program Files(x86)"))
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return reList
    End Function
    '
    '   プロセス起動
    '
    Public Shared Sub StartProcess(ByVal execPath As String, ByVal args As String, ByVal isSingleProcess As Boolean, Optional ByVal isWait As Boolean = False, Optional ByVal pWindowsStyle As System.Diagnostics.ProcessWindowStyle = ProcessWindowStyle.Normal)
        Dim p As Process = Nothing
        Dim psi As ProcessStartInfo = New ProcessStartInfo()
        Try
            If IO.File.Exists(execPath) Then
                If isSingleProcess Then
                    For Each prc As Process In Process.GetProcesses
                        If prc.ProcessName = Path.GetFileName(execPath).Replace(Path.GetExtension(execPath), String.Empty) Then
                            Return
                        End If
                    Next
                End If
                psi.FileName = execPath
                psi.Arguments = args
                psi.WindowStyle = pWindowsStyle
                ' CreateNoWindow only takes effect when UseShellExecute is False, so hidden runs
                ' set both.
                If pWindowsStyle = ProcessWindowStyle.Hidden Then
                    psi.CreateNoWindow = True
                    psi.UseShellExecute = False
                End If
                p = Process.Start(psi)
                ' With isWait the call blocks until the program ends, with no timeout.
                If isWait Then p.WaitForExit()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Only the Process object is released here; when isWait is False, the started program
            ' keeps running.
            p = DestroyObject(p)
        End Try
    End Sub
    ''' <summary>
    ''' Follows StartProcess for the missing-file check, the name match and the window settings, but
    ''' returns a code: 0 when a matching process is already running.
    ''' </summary>
    Public Shared Function getRunningProcessCode(execPath As String _
        , args As String _
        , isSingleProcess As Boolean _
        , Optional isWait As Boolean = False _
        , Optional pWindowsStyle As System.Diagnostics.ProcessWindowStyle = ProcessWindowStyle.Normal) As Integer
        Try
            If IO.File.Exists(execPath) Then
                If isSingleProcess Then
                    For Each prc As Process In Process.GetProcesses
                        If prc.ProcessName = Path.GetFileName(execPath).Replace(Path.GetExtension(execPath), String.Empty) Then
                            Return 0
                        End If
                    Next
                End If
                Dim psi As ProcessStartInfo = New ProcessStartInfo()
                psi.FileName = execPath
                psi.Arguments = args
                psi.WindowStyle = pWindowsStyle
                If pWindowsStyle = ProcessWindowStyle.Hidden Then
                    psi.CreateNoWindow = True
                    psi.UseShellExecute = False
                End If
                ' ExitCode can be read only after the process has exited, so with isWait False a
                ' program that still runs gives 0, as an instance already running does.
                Using p As Process = Process.Start(psi)
                    If isWait Then p.WaitForExit()
                    Return If(p.HasExited, p.ExitCode, 0)
                End Using
            Else
                ' As in getProcessExitCode.
                Return APL_RETURN_CODE.NotFound
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '
    '   Getting exit code
    '
    Public Shared Function getProcessExitCode(ByVal execPath As String, ByVal args As String) As Integer
        Dim p As Process = Nothing
        Try
            If IO.File.Exists(execPath) Then
                p = Process.Start(execPath, args)
                p.WaitForExit()
                Return p.ExitCode
            Else
                Return APL_RETURN_CODE.NotFound
            End If
        Catch ex As Exception
            Throw ex
        Finally
            DestroyObject(p)
        End Try
    End Function
    ''' <summary>
    ''' When waitForExec names a process, scans again and again, sleeping QUIT_CONFIRM_INTERVAL for
    ''' each match found, until no process with that name is left. There is no upper limit, and the
    ''' calling thread is blocked. It then shows frmWait modally with the given path, arguments,
    ''' trigger form and icon, and returns the ReturnCode the form holds after closing.
    ''' </summary>
    Public Shared Function getProcessExitCodeWithWaitWindow(ByVal execPath As String, ByVal args As String, ByVal pTriggerForm As Form, ByVal pIcon As Drawing.Icon, Optional ByVal waitForExec As String = "") As Integer
        Dim vIsWaiting As Boolean = False
        If Not waitForExec = String.Empty Then
            vIsWaiting = True
            While vIsWaiting
                vIsWaiting = False
                For Each p As Process In Process.GetProcesses
                    If p.ProcessName = waitForExec Then
                        vIsWaiting = True
                        System.Threading.Thread.Sleep(QUIT_CONFIRM_INTERVAL)
                    End If
                Next
            End While
        End If
        Using f As New frmWait
            f.Icon = pIcon
            f.ExecPath = execPath
            f.Args = args
            f.TriggerForm = pTriggerForm
            f.ShowDialog()
            Return f.ReturnCode
        End Using
    End Function
    '
    '   一括終了処理
    '
    Public Shared Sub QuitProcess(ByVal execName As String, ByVal isConfirm As Boolean)
        Dim cnt As Integer = 0
        Dim p As Process
        cnt = 0
        Do
            For Each p In Process.GetProcessesByName(execName)
                p.Kill()
            Next
            If isConfirm AndAlso Process.GetProcessesByName(execName).Length > 0 Then
                System.Threading.Thread.Sleep(QUIT_CONFIRM_INTERVAL)
                cnt += 1
                If cnt >= QUIT_CONFIRM_TIMES Then Exit Do
            Else
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' True when nothing named execName is running. Otherwise an empty msg kills without asking,
    ''' and a non-empty one asks Yes/No. Yes kills execName's processes, then linkExecName's, and
    ''' returns True; No leaves them running and returns False.
    ''' </summary>
    Public Shared Function isQuiteProcess(ByVal execName As String, ByVal msg As String, Optional ByVal linkExecName As String = "") As Boolean
        Dim ret As Boolean = True
        If Process.GetProcessesByName(execName).Count > 0 Then
            ret = msg = String.Empty
            If Not ret Then ret = MessageBox.Show(msg, "プログラム終了確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
            If ret Then
                For Each p As Process In Process.GetProcessesByName(execName)
                    p.Kill()
                Next
                If linkExecName <> String.Empty Then
                    For Each p As Process In Process.GetProcessesByName(linkExecName)
                        p.Kill()
                    Next
                End If
                Return True
            Else
                Return False
            End If
        Else
            Return ret
        End If
    End Function
    '
    '   曜日漢字
    '
    Public Shared Function getDayOfWeek(ByVal pDow As Integer) As String
        Select Case pDow
            Case 1
                Return "日曜"
            Case 2
                Return "月曜"
            Case 3
                Return "火曜"
            Case 4
                Return "水曜"
            Case 5
                Return "木曜"
            Case 6
                Return "金曜"
            Case Else
                Return "土曜"
        End Select
    End Function
    '
    '   LINKLABELクリック
    '
    Public Shared Sub StartByLinkLabel(ByVal lbl As LinkLabel, Optional pStartString As String = Nothing)
        lbl.LinkVisited = True
        If Not pStartString Is Nothing Then
            System.Diagnostics.Process.Start(pStartString)
        Else
            System.Diagnostics.Process.Start(lbl.Text)
        End If
    End Sub
    '
    '   ダブルクオート追加
    '
    Public Shared Function getAppendedDoubleQuote(ByVal s As String, Optional pIsEscapeDoubleQuote As Boolean = False) As String
        If pIsEscapeDoubleQuote Then s = s.Replace("""", """""")
        Return """" & s & """"
    End Function
    ''' <summary>
    ''' Backslashes are doubled first, so the backslashes added by later steps are not doubled
    ''' again; it's 50% gives it\'s 50\%. % and _ are escaped too, so they match literally inside
    ''' LIKE patterns.
    ''' </summary>
    Public Shared Function EsForMySql(ByVal s As String) As String
        s = s.Replace("\", "\\")
        s = s.Replace("'", "\'")
        s = s.Replace("""", "\""")
        s = s.Replace("%", "\%")
        s = s.Replace("_", "\_")

        Return s
    End Function
    '
    '   シングルクオート追加
    '
    Public Shared Function getAppendedSingleQuote(ByVal s As String, Optional pIsEscapeSingleQuote As Boolean = False) As String
        If pIsEscapeSingleQuote Then s = s.Replace("'", "''")
        Return String.Format("'{0}'", s)
    End Function
    '
    '   カンマ分解
    '       ダブルクオート対応

    Public Shared Function SplitByComma(ByVal s As String, ByVal usingDoubleQuote As Boolean) As String()
        Dim sp() As String

        Try

            If usingDoubleQuote Then
                If s.StartsWith("""") Then s = s.Substring(1, s.Length - 1)
                If s.StartsWith(",""") Then s = s.Substring(2, s.Length - 2)
                If s.EndsWith("""") Then s = s.Substring(0, s.Length - 1)
                sp = s.Split(New String() {""","""}, StringSplitOptions.None)
            Else
                sp = s.Split(CChar(","))
            End If

            Return sp

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#Disable Warning BC42105 ' 関数はすべてのコード パスで値を返しません
    ''' <summary>
    ''' Always returns Nothing, so writing p = DestroyObject(p) clears the caller's variable;
    ''' setting the ByVal parameter to Nothing inside has no effect outside. Nothing passed in
    ''' returns Nothing at once.
    ''' </summary>
    Public Shared Function DestroyObject(ByVal p As Object) As Object
#Enable Warning BC42105 ' 関数はすべてのコード パスで値を返しません
        Dim t As Type = Nothing
        Dim m() As System.Reflection.MemberInfo

        Try

            If p Is Nothing Then Return Nothing

            t = p.GetType  ' get the Type object.

            ' Is there a public Dispose method?
            m = t.GetMember("Dispose", Reflection.MemberTypes.Method, _
                Reflection.BindingFlags.IgnoreCase Or _
                Reflection.BindingFlags.Instance Or _
                Reflection.BindingFlags.Public)
            ' A public Dispose of the type or one inherited from a base class, such as Process's, is
            ' found, matched ignoring case. A type with a public Dispose that does not implement
            ' IDisposable makes the DirectCast throw.
            If m.Length > 0 Then
                ' Yes, dispose it.
                DirectCast(p, System.IDisposable).Dispose()
            End If
            p = Nothing     ' clear it.

            Return Nothing

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '
    '   すべてのファイル削除
    '
    Public Shared Sub deleteAllFiles(ByVal pDirectory As String, Optional ByVal pFilter As String = "*.*")
        Dim sdi As DirectoryInfo = Nothing
        Try
            If pDirectory = String.Empty Then Return
            sdi = New DirectoryInfo(pDirectory)
            If Not sdi.Exists Then Return
            For Each item As FileInfo In sdi.GetFiles(pFilter)
                Try
                    item.Delete()
                Catch ex As Exception
                Finally
                    DestroyObject(item)
                End Try
            Next

        Catch ex As Exception
        Finally
            DestroyObject(sdi)
        End Try
    End Sub
    '
    '   ファイル削除
    '
    Public Shared Sub deleteFile(ByVal pPath As String)
        If IO.File.Exists(pPath) Then File.Delete(pPath)
    End Sub
    '
    '   半角文字列チェック
    '
    Public Shared Function isSingleByteCharacters(ByVal s As String, Optional ByVal encDiv As ENCODE_DIV = ENCODE_DIV.SJIS) As Boolean
        Dim enc As Encoding = Nothing
        Try
            If encDiv = ENCODE_DIV.SJIS Then
                enc = Encoding.GetEncoding("Shift_JIS")
            Else
                enc = Encoding.GetEncoding("UTF-8")
            End If
            Return s.Length = enc.GetByteCount(s)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '
    '   プリンタジョブ
    '
    Public Shared Sub watchPrintJob(ByVal pFileName As String, ByVal pIntervalTime As Integer)
        Dim cntr As Integer = 0
        Dim sts As PRINTING_STATUS
        Dim lps As System.Printing.LocalPrintServer = Nothing
        Dim pq As PrintQueue = Nothing
        Dim intFctr As Integer = 0
        sts = PRINTING_STATUS.Running
        intFctr = pIntervalTime * 100
        lps = New LocalPrintServer
        pq = lps.DefaultPrintQueue
        sts = PRINTING_STATUS.Running
        While sts = PRINTING_STATUS.Running
            If cntr > intFctr Then sts = PRINTING_STATUS.TimeOut
            If sts = PRINTING_STATUS.Running Then
                pq.Refresh()
                If pq.NumberOfJobs > 0 Then
                    For Each prnJob As PrintSystemJobInfo In pq.GetPrintJobInfoCollection
                        If prnJob.Name.IndexOf(pFileName) >= 0 Then
                            sts = PRINTING_STATUS.Queued
                            Exit For
                        End If
                    Next
                End If
            End If
            If sts = PRINTING_STATUS.Running Then
                Threading.Thread.Sleep(10)
                ' DoEvents keeps the window responsive during the wait, but it also lets user
                ' input run other handlers before this method returns.
                Application.DoEvents()
            End If
            cntr += 1
        End While
        pq.Dispose()
        lps.Dispose()
    End Sub
    '
    '   TickCount
    '
    Public Shared Function getTickCount() As TimeSpan
        ' Environment.TickCount counts milliseconds since system start and turns negative after
        ' about 24.9 days of uptime, which gives a negative TimeSpan.
        Return New TimeSpan(0, 0, 0, 0, Environment.TickCount)
    End Function
    ''' <summary>
    ''' True when the folder has any file or any subfolder at its top level; a missing folder gives
    ''' False.
    ''' </summary>
    Public Shared Function isExistsAnyFile(ByVal pPath As String) As Boolean
        Dim ret As Boolean = False
        If Not Directory.Exists(pPath) Then Return ret
        ret = IO.Directory.GetFiles(pPath, "*.*", SearchOption.TopDirectoryOnly).Count > 0
        If Not ret Then
            ret = IO.Directory.GetDirectories(pPath).Count > 0
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Runs three independent clean-ups: the working folder's files when pIsDeleteWorkingFile is
    ''' True, each listed temporary file, and every top-level PDF in the user's temporary folder
    ''' from Path.GetTempPath, whoever created it. Every error is swallowed, so a failed step never
    ''' stops the call.
    ''' </summary>
    Public Sub deleteTemporaryFiles(ByVal tmpFiles As List(Of String), Optional ByVal pIsDeleteWorkingFile As Boolean = True)
        Try

            If pIsDeleteWorkingFile Then deleteAllFiles(TempFolder)
            '
            '   TMPファイル削除
            '
            If Not tmpFiles Is Nothing Then
                For Each vTmpFile As String In tmpFiles
                    Try
                        If File.Exists(vTmpFile) Then IO.File.Delete(vTmpFile)
                    Catch ex As Exception

                    End Try
                Next
            End If
            '
            '   TEMPフォルダーのPDFファイルを削除
            '
            For Each pdfFile As String In IO.Directory.GetFiles(IO.Path.GetTempPath, "*.pdf", IO.SearchOption.TopDirectoryOnly)
                Try
                    File.Delete(pdfFile)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Cuts toward zero at iDigits decimals: 1.239 with 2 gives Floor(123.9)/100 = 1.23, and -1.239
    ''' gives Ceiling(-123.9)/100 = -1.23. Scaling in Decimal avoids binary-fraction error in the
    ''' scaled value; a value outside the Decimal range makes CDec throw.
    ''' </summary>
    Public Shared Function ToRoundDown(ByVal dValue As Double, ByVal iDigits As Integer) As Double
        Dim dCoef As Decimal = CDec(10 ^ iDigits)

        If dValue > 0 Then
            Return CDbl(Math.Floor(CDec(dValue) * dCoef) / dCoef)
        Else
            Return CDbl(Math.Ceiling(CDec(dValue) * dCoef) / dCoef)
        End If
    End Function
    ''' <summary>
    ''' Returns unchanged an empty path, a path with a colon after its first character such as
    ''' "D:\x", and a path starting with "\\". Anything else gets pSupplyPath in front, so "data"
    ''' with "C:\" gives "C:\data".
    ''' </summary>
    Private Shared Function getSuppliedPath(ByVal pPath As String, ByVal pSupplyPath As String) As String
        If pPath = String.Empty Then Return pPath
        If pPath.IndexOf(":") > 0 OrElse pPath.IndexOf("\\") = 0 Then Return pPath
        Return String.Format("{0}{1}", pSupplyPath, pPath)
    End Function
    ''' <summary>
    ''' "abcdef" with 3 and "..." gives "abc..."; a string no longer than pLength comes back
    ''' unchanged, with no mark.
    ''' </summary>
    Public Shared Function getSubStringText(ByVal pStr As String, ByVal pLength As Integer, ByVal pExtensionMark As String) As String
        If pStr.Length <= pLength Then Return pStr
        Return pStr.Substring(0, pLength) & pExtensionMark
    End Function
    ''' <summary>
    ''' CreateSubKey opens the key when it exists, creates it otherwise, and returns it writable.
    ''' The caller owns the returned key and should close it.
    ''' </summary>
    Public Function getRegistoryKey(ByVal pSubkey As String) As Microsoft.Win32.RegistryKey
        Dim sKey As String = String.Empty
        Try
            If Not pSubkey Is Nothing Then
                sKey = vRegistoryRoot & "\" & pSubkey
            End If
            Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey(sKey)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds drive, separator, raw vVxdFolder, separator, then file name, so folder "sys" and file
    ''' "app.vxd" give "C:\sys\app.vxd". With pAllowNotFound the path is returned unchecked;
    ''' otherwise a missing file throws an Exception naming the path.
    ''' </summary>
    Public Function getVxdPath(Optional ByVal pAllowNotFound As Boolean = False) As String
        Dim ps As String = String.Format("{0}{1}{2}{1}{3}", _
                                         getWindowsDrive, _
                                         Path.DirectorySeparatorChar, _
                                         vVxdFolder, _
                                         vVxdFileName)
        If pAllowNotFound Then Return ps
        If File.Exists(ps) Then
            Return String.Format("{0}{1}{2}{1}{3}", _
               getWindowsDrive, _
               Path.DirectorySeparatorChar, _
               vVxdFolder, _
               vVxdFileName)
        Else
            Throw New Exception(String.Format("システムファイル[{0}{1}{2}{1}{3}]がありません。", _
               getWindowsDrive, _
               Path.DirectorySeparatorChar, _
               vVxdFolder, _
               vVxdFileName))
        End If
    End Function
    ''' <summary>
    ''' For SQLSV the stored file name is returned as is, with no file check. For other types the
    ''' path is built like getVxdPath from the raw folder field and must exist, or an Exception
    ''' naming it is thrown.
    ''' </summary>
    Public Function getMdbPath() As String
        If vDBtype = dbItem.DB_TYPE.SQLSV Then Return vMdbFileName
        '
        '   カレントmdbファイル参照
        '
        If File.Exists(String.Format("{0}{1}{2}{1}{3}", _
           getWindowsDrive, _
           Path.DirectorySeparatorChar, _
           vMdbFolder, _
           vMdbFileName)) Then
            Return String.Format("{0}{1}{2}{1}{3}", _
               getWindowsDrive, _
               Path.DirectorySeparatorChar, _
               vMdbFolder, _
               vMdbFileName)
        Else
            Throw New Exception(String.Format("データベースファイル[{0}{1}{2}{1}{3}]がありません。", _
               getWindowsDrive, _
               Path.DirectorySeparatorChar, _
               vMdbFolder, _
               vMdbFileName))
        End If
    End Function
    ''' <summary>
    ''' Returns False at once when the network setting is off or no network is up; otherwise it
    ''' sends a HEAD request with a 5 second timeout. Any exception gives False, including a
    ''' timeout, an invalid URI, or an error status, which HttpWebRequest raises as WebException.
    ''' </summary>
    Public Shared Function IsInternetConnected(ByVal pTargetURI As String, Optional ByVal pIsConfiguredUseNetwork As Boolean = True) As Boolean
        Dim hwReq As System.Net.HttpWebRequest = Nothing
        Dim hwRes As System.Net.HttpWebResponse = Nothing
        Try
            If Not pIsConfiguredUseNetwork Then Return False
            If Not My.Computer.Network.IsAvailable Then Return False
            hwReq = CType(Net.HttpWebRequest.Create(pTargetURI), System.Net.HttpWebRequest)
            hwReq.Method = "HEAD"
            hwReq.Timeout = 5000
            hwRes = CType(hwReq.GetResponse(), System.Net.HttpWebResponse)
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Abort and Close run on every path, which releases the connection even after a
            ' successful response.
            If Not hwReq Is Nothing Then hwReq.Abort()
            If Not hwRes Is Nothing Then hwRes.Close()
        End Try
    End Function
    ''' <summary>
    ''' UTF8Encoding(True) includes the byte order mark as its preamble, so writers given this
    ''' encoding write a BOM; False leaves it out.
    ''' </summary>
    Public Shared Function getEncoding(ByVal pEncodingDiv As ENCODE_DIV) As Encoding
        Select Case pEncodingDiv
            Case ENCODE_DIV.SJIS
                Return Encoding.GetEncoding("Shift_JIS")
            Case ENCODE_DIV.UTF8NotBOM
                Return New UTF8Encoding(False)
            Case ENCODE_DIV.UTF8BOM
                Return New UTF8Encoding(True)
            Case ENCODE_DIV.utf7EUC
                ' EUC-JP: its single-byte range is ASCII, so Base64 text keeps its bytes.
                Return Encoding.GetEncoding("EUC-JP")
            Case Else
                Return Encoding.GetEncoding("Shift_JIS")
        End Select
    End Function
    ''' <summary>
    ''' Rounds to the nearest whole twip. TwipToMm reverses it: 567 twips gives Round(10.0013) = 10
    ''' mm.
    ''' </summary>
    Public Shared Function mmToTwip(ByVal pMM As Integer) As Integer
        Return CInt(Math.Round(pMM * util.MM_TWIP))
    End Function
    Public Shared Function TwipToMm(ByVal pTwip As Integer) As Integer
        Return CInt(Math.Round(pTwip / util.MM_TWIP))
    End Function
    ''' <summary>
    ''' 72 points make an inch of 25.4 mm, so 25.4 mm gives 72 points, and PointToMm(72) gives 25.4.
    ''' </summary>
    Public Shared Function mmToPoint(ByVal pMM As Single) As Single
        Return CSng(pMM / (25.4 / 72))
    End Function
    Public Shared Function PointToMm(ByVal pPoint As Single) As Single
        Return CSng(pPoint * (25.4 / 72))
    End Function
    ''' <summary>
    ''' A file name that does not exist falls back to the application's default configuration. A
    ''' missing key returns an empty string in both branches. With pCryptKey set, the stored value
    ''' and the key are passed to cryptCtrl.DecryptString and its result is returned.
    ''' </summary>
    Public Shared Function getAppSettingsString(ByVal pFieldName As String, Optional ByVal pCryptKey As String = "", Optional ByVal pFileName As String = "") As String
        Dim exeConfig As System.Configuration.Configuration
        Dim fileMap As System.Configuration.ExeConfigurationFileMap
        If Not pFileName = String.Empty AndAlso Not File.Exists(pFileName) Then pFileName = String.Empty
        If pFileName = String.Empty Then
            '
            '   デフォルトの設定ファイルからデータを読み込む
            '
            If System.Configuration.ConfigurationManager.AppSettings(pFieldName) Is Nothing Then Return String.Empty
            If pCryptKey = String.Empty Then
                Return System.Configuration.ConfigurationManager.AppSettings(pFieldName).ToString
            Else
                Return cryptCtrl.DecryptString(System.Configuration.ConfigurationManager.AppSettings(pFieldName).ToString, pCryptKey)
            End If
        Else
            '
            '   指定された設定ファイルを読み込む
            '
            fileMap = New System.Configuration.ExeConfigurationFileMap()
            fileMap.ExeConfigFilename = pFileName
            exeConfig = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(fileMap, System.Configuration.ConfigurationUserLevel.None)
            If exeConfig.AppSettings.Settings(pFieldName) Is Nothing Then Return String.Empty
            If pCryptKey = String.Empty Then
                Return exeConfig.AppSettings.Settings(pFieldName).Value
            Else
                Return cryptCtrl.DecryptString(exeConfig.AppSettings.Settings(pFieldName).Value, pCryptKey)
            End If
        End If
    End Function
    ''' <summary>
    ''' With XmlResolver set to Nothing, external resources named in the document, such as external
    ''' DTDs or entities, are not fetched while loading. Load throws on a missing file or malformed
    ''' XML.
    ''' </summary>
    Public Shared Function getXmlDocument(ByVal pFileName As String) As System.Xml.XmlDocument
        Dim xDoc As XmlDocument = New XmlDocument()
        xDoc.XmlResolver = Nothing
        xDoc.Load(pFileName)
        Return xDoc
    End Function
    ''' <summary>
    ''' Calls AssocQueryString twice: the first call, with no buffer, puts the needed length in cc,
    ''' and the second fills a buffer of that capacity. When the first call reports a length of 0,
    ''' an empty string is returned; Init_IgnoreUnknown keeps the query from falling back to the
    ''' handler for unknown types.
    ''' </summary>
    Public Shared Function FindAssociatedExecutable(ByVal extName As String) As String
        Dim cc As UInteger = 0
        AssocQueryString(AssocF.Init_IgnoreUnknown, AssocStr.Executable, extName, Nothing, Nothing, cc)
        If cc = 0 Then Return String.Empty
        Dim fn As New StringBuilder(CInt(cc))
        AssocQueryString(AssocF.Init_IgnoreUnknown, AssocStr.Executable, extName, Nothing, fn, cc)
        Return fn.ToString
    End Function
    ''' <summary>
    ''' Clears only the ReadOnly bit and keeps every other attribute; Xor runs only after the bit is
    ''' found set, so it never sets it. A missing file is left alone.
    ''' </summary>
    Public Shared Sub changeRewritable(ByVal path As String)
        Dim attr As FileAttributes = FileAttributes.Normal
        If File.Exists(path) Then
            attr = File.GetAttributes(path)
            If (attr And FileAttributes.ReadOnly) > 0 Then
                attr = attr Xor FileAttributes.ReadOnly
                File.SetAttributes(path, attr)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Joins items with CRLF up to pLimitCount lines, and the first item is included even with a
    ''' limit of 0. Items a, b, c with limit 2, separator "--", prefix "(" and suffix " items)" give
    ''' a, b, a trailing CRLF, "--", CRLF, then "(3 items)". The count is added only when there are
    ''' more items than the limit and a prefix or suffix is set, and it uses thousands separators,
    ''' such as 1,234.
    ''' </summary>
    Public Shared Function getLineFeededString(ByVal pItems As List(Of String) _
                                       , ByVal pSeparator As String _
                                       , ByVal pLimitCount As Integer _
                                       , ByVal pUnitPrefix As String _
                                       , ByVal pUnitSuffix As String) As String
        Dim sb As New Text.StringBuilder
        Dim i As Integer = 0
        For Each s As String In pItems
            If i > 0 Then
                sb.Append(vbCrLf)
                If i + 1 > pLimitCount Then Exit For
            End If
            sb.Append(s)
            i += 1
        Next
        If pItems.Count > pLimitCount Then
            If Not pUnitPrefix = String.Empty OrElse Not pUnitSuffix = String.Empty Then
                If Not pSeparator = String.Empty Then
                    sb.Append(pSeparator)
                    sb.Append(vbCrLf)
                End If
                sb.Append(pUnitPrefix)
                sb.Append(pItems.Count.ToString("#,##0"))
                sb.Append(pUnitSuffix)
            End If
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Returns an empty string when a non-empty tag is not found. An empty start tag means the
    ''' start of the data, and an empty end tag means its end.
    ''' </summary>
    Public Shared Function SubstringByTag(ByVal pData As String, ByVal pStartTag As String, ByVal pEndTag As String, ByVal pWithTag As Boolean) As String
        Dim s As Integer = 0
        Dim e As Integer = 0

        If pStartTag = String.Empty Then
            s = 0
        Else
            s = pData.IndexOf(pStartTag)
            If s >= 0 AndAlso Not pWithTag Then s += pStartTag.Length
        End If
        If (s < 0) Then Return String.Empty

        If pEndTag = String.Empty Then
            e = pData.Length
        Else
            ' The end tag is searched after the start tag. Example: "<a>x</a>" with "<a>" and
            ' "</a>" gives "x", or the whole string when pWithTag is True.
            e = pData.IndexOf(pEndTag, If(pWithTag, s + pStartTag.Length, s))
            If e >= 0 AndAlso pWithTag Then e += pEndTag.Length
        End If
        If (e < 0) Then Return String.Empty

        Return pData.Substring(s, e - s)
    End Function
    '
    '   半角判定
    '
    Public Shared Function IsNarrow(s As String) As Boolean
        Dim Narrow As Boolean = True
        For i As Integer = 1 To Len(s)
            Dim Ts As Integer = Asc(Mid(s, i, 1))
            If Ts < 0 Or Ts > 255 Then
                Narrow = False
                Exit For
            End If
        Next
        Return Narrow
    End Function
    '
    '   テキスト分離   2004.11.09
    '       全角文字の含まれる文字列であっても、バイト数によって文字列を分離
    '
    Public Shared Function getCutStringByByte(ByVal TrgStr As String, ByVal ByteS As Integer) As String
        Dim MStr As String
        Dim S_byte() As Byte
        Dim MS_byte() As Byte
        Dim myEncode As Encoding
        Dim i As Integer
        For i = 0 To (TrgStr.Length - 1)
            MStr = TrgStr.Substring(0, i + 1)
            ' 文字列をUnicodeのバイト配列に変換
            S_byte = System.Text.Encoding.Unicode.GetBytes(MStr)
            ' Unicodeのバイト配列を目的の文字コードに変換
            myEncode = Encoding.GetEncoding(932)
            MS_byte = Encoding.Convert(Encoding.Unicode, myEncode, S_byte)
            ' 枠を超えるとき
            If MS_byte.Length > (ByteS) Then
                MStr = TrgStr.Substring(0, i)
                Return MStr
            End If
        Next
        Return TrgStr
    End Function
    '
    '   バイト制限改行
    '
    Public Shared Function getFeededStringByByte(ByVal strData As String, ByVal intBytes As Integer) As String
        Dim line As Integer = 0
        Dim tmp As Integer = 0
        Dim sb As New Text.StringBuilder
        Dim n As Integer

        For n = 0 To strData.Length - 1
            Dim s As String = strData.Substring(n, 1)
            '半角'1バイト
            '全角'2バイト
            tmp = Text.Encoding.GetEncoding("shift-jis").GetByteCount(s)

            '１行20バイトで折り返す場合、
            '１２３４５６７８９０１２３４５６７８９０
            If line + tmp = intBytes Then
                sb.Append(s)
                sb.Append(vbCrLf)
                line = 0

            ElseIf line + tmp > intBytes Then
                sb.Append(vbCrLf)
                sb.Append(s)

                line = tmp

            Else
                sb.Append(s)
                line = line + tmp
            End If
        Next
        Return sb.ToString

    End Function
    '
    '   バイト制限改行（配列）
    '
    Public Shared Function getListedStringByByte(ByVal strData As String, ByVal intBytes As Integer) As List(Of String)
        Dim line As Integer = 0
        Dim tmp As Integer = 0
        Dim outList As New List(Of String)
        Dim sb As New Text.StringBuilder
        Dim n As Integer

        For n = 0 To strData.Length - 1
            Dim s As String = strData.Substring(n, 1)
            '半角'1バイト
            '全角'2バイト
            tmp = Text.Encoding.GetEncoding("shift-jis").GetByteCount(s)

            '１行20バイトで折り返す場合、
            '１２３４５６７８９０１２３４５６７８９０
            If line + tmp = intBytes Then
                sb.Append(s)
                outList.Add(sb.ToString)
                sb = New System.Text.StringBuilder
                line = 0

            ElseIf line + tmp > intBytes Then
                outList.Add(sb.ToString)
                sb = New System.Text.StringBuilder
                sb.Append(s)

                line = tmp

            Else
                sb.Append(s)
                line = line + tmp
            End If
        Next

        If sb.ToString.Length > 0 Then outList.Add(sb.ToString)

        Return outList

    End Function
    '
    '   64bitOSか
    '
    Public Shared Function is64bitOS() As Boolean
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Dim arc As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE", EnvironmentVariableTarget.Machine)
            If arc Is Nothing OrElse arc = "x86" Then
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function
    '
    '   画像をグレースケール
    '
    Public Shared Function CreateGrayscaleImage(ByVal img As Image) As Image
        Dim bmp As New Bitmap(img.Width, img.Height)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim cm As Imaging.ColorMatrix = New System.Drawing.Imaging.ColorMatrix(New Single()() { _
        New Single() {0.3086F, 0.3086F, 0.3086F, 0, 0}, _
        New Single() {0.6094F, 0.6094F, 0.6094F, 0, 0}, _
        New Single() {0.082F, 0.082F, 0.082F, 0, 0}, _
        New Single() {0, 0, 0, 1, 0}, _
        New Single() {0, 0, 0, 0, 1}})
        Dim ia As System.Drawing.Imaging.ImageAttributes = New System.Drawing.Imaging.ImageAttributes()
        ia.SetColorMatrix(cm)
        g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), _
            0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
        '後始末
        g.Dispose()
        ia.Dispose()
        Return bmp
    End Function
    '
    '   NTP時刻取得
    '
    Public Shared Function getDateFromNTP() As DateTime
        Dim reValue As DateTime
        Try
            '待ち受けのための、UDP通信のソケットを設定します。
            Dim socket As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
            Dim resivedata As Byte()
            '実際の通信を行う、UDPClientを生成します。
            Using udp As New System.Net.Sockets.UdpClient(socket)

                '今回待ち受けるのは48バイトです。
                Dim content As Byte() = New Byte(47) {}

                '今回は適当に11を入れておく。
                content(0) = 11

                '設定したデータを送信します。
                udp.Send(content, content.GetLength(0), "time.windows.com", 123)

                ' The reply is awaited for 5 seconds, as long as dbItem.COMMAND_TIME_OUT; then the
                ' local clock is taken.
                udp.Client.ReceiveTimeout = 5000
                ' Receive blocks until a datagram arrives or the timeout passes, and it overwrites
                ' socket with the sender's endpoint.
                resivedata = udp.Receive(socket)
            End Using

            '各種変数の定義。ややこしいときはテキトーに。
            '時刻一覧
            Dim calctime_seconds As Long = 0
            Dim calctime_days As Long = 0
            Dim calctime_hours As Long = 0
            Dim calctime_minutes As Long = 0


            '各種変数の定義。ややこしいときはテキトーに。
            '計算値
            Dim nowtime_second As Long = 0

            ' 秒形式の時刻データを取得 : 40～47列(byte値)
            ' （計算上は32bit値だが、足し算でオーバーフローするため、ULongにしている）
            calctime_seconds = CLng( _
             resivedata(40) * (2 ^ 24) + _
             resivedata(41) * (2 ^ 16) + _
             resivedata(42) * (2 ^ 8) + _
             resivedata(43))

            ' 秒形式から、日、時、分、秒の時刻情報を抽出する
            calctime_days = calctime_seconds \ (60 * 60 * 24)
            nowtime_second = calctime_seconds Mod (60 * 60 * 24)
            calctime_hours = nowtime_second \ (60 * 60)
            nowtime_second = nowtime_second Mod (60 * 60)
            calctime_minutes = nowtime_second \ (60)
            nowtime_second = nowtime_second Mod (60)

            Dim ret As DateTime = CDate("1900/01/01")
            ret = ret.AddDays(calctime_days)
            ret = ret.AddHours(calctime_hours)
            ret = ret.AddMinutes(calctime_minutes)
            ret = ret.AddSeconds(nowtime_second)

            ' 日本時間では9時間を足す。
            ret = ret.AddHours(9)
            reValue = ret
        Catch ex As Exception
            reValue = Now
        End Try
        Return reValue
    End Function
    ''' <summary>
    ''' Searches pBaseFolder and all its subfolders for executables. Returns the file name, with
    ''' extension, of the first one whose name without extension matches a running process; a
    ''' missing folder or no match gives an empty string.
    ''' </summary>
    Public Shared Function getIsRunningRelationPrograms(ByVal pBaseFolder As String) As String
        If Directory.Exists(pBaseFolder) Then
            Dim exeName As String
            For Each exeFile As String In Directory.GetFiles(pBaseFolder, "*.exe", SearchOption.AllDirectories)
                exeName = Path.GetFileNameWithoutExtension(exeFile)
                If Process.GetProcessesByName(exeName).Count > 0 Then Return Path.GetFileName(exeFile)
            Next
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Changes only the calling thread's formatting culture, not its UI culture, and replaces that
    ''' culture's calendar with the one given. An unknown culture name or a calendar the culture
    ''' does not accept throws.
    ''' </summary>
    Public Shared Sub initialCulture(ByVal pCultureName As String, ByVal pCalendar As System.Globalization.GregorianCalendar)
        Dim ci As System.Globalization.CultureInfo
        Try
            ci = New System.Globalization.CultureInfo(pCultureName)
            ci.DateTimeFormat.Calendar = pCalendar
            System.Threading.Thread.CurrentThread.CurrentCulture = ci
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Formats with the invariant culture, so "/" stays a slash whatever culture initialCulture
    ''' set. A non-empty pTimeFormat such as "HH:mm" is appended after a space.
    ''' </summary>
    Public Shared Function getLocalDateFormat(ByVal pTime As DateTime, Optional ByVal pTimeFormat As String = "") As String
        Dim fmt As String = "yyyy/MM/dd"

        If Not pTimeFormat = String.Empty Then fmt &= " " & pTimeFormat

        Return pTime.ToString(fmt, System.Globalization.CultureInfo.InvariantCulture)

    End Function
    ''' <summary>
    ''' Parses with the invariant culture, so text from the formatting overload reads back; text
    ''' that cannot be parsed throws FormatException.
    ''' </summary>
    Public Shared Function getLocalDateFormat(ByVal pString As String) As DateTime
        Return Date.Parse(pString, System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Sets the code the process reports when it ends normally; WarningEnd gives 2.
    ''' </summary>
    Public Shared Sub setAplReturnCode(ByVal pReturnCode As APL_RETURN_CODE)
        System.Environment.ExitCode = pReturnCode
    End Sub
#End Region

#Region "<Native>"
    ''' <summary>
    ''' Shell function that maps a file association to a string such as the executable path; CharSet
    ''' Auto selects the Unicode entry point on NT systems.
    ''' </summary>
    <DllImport("Shlwapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Private Shared Function AssocQueryString(ByVal flags As AssocF, ByVal str As AssocStr, ByVal pszAssoc As String, ByVal pszExtra As String, <Out()> ByVal pszOut As System.Text.StringBuilder, ByRef pcchOut As UInteger) As UInteger
    End Function
    ''' <summary>
    ''' Flag values combined with Or for AssocQueryString; Init_ByExeName and Open_ByExeName share
    ''' &amp;H2.
    ''' </summary>
    <FlagsAttribute()> _
    Private Enum AssocF
        None = &H0
        Init_NoRemapCLSID = &H1
        Init_ByExeName = &H2
        Open_ByExeName = &H2
        Init_DefaultToStar = &H4
        Init_DefaultToFolder = &H8
        NoUserSettings = &H10
        NoTruncate = &H20
        Verify = &H40
        RemapRunDll = &H80
        NoFixUps = &H100
        IgnoreBaseClass = &H200
        Init_IgnoreUnknown = &H400
        Init_FixedProgId = &H800
        IsProtocol = &H1000
        InitForFile = &H2000
    End Enum
    ''' <summary>
    ''' Numbering starts at 1 and each later member counts up by one, so Executable is 2, the value
    ''' FindAssociatedExecutable asks for.
    ''' </summary>
    Private Enum AssocStr
        Command = 1
        Executable
        FriendlyDocName
        FriendlyAppName
        NoOpen
        ShellNewValue
        DDECommand
        DDEIfExec
        DDEApplication
        DDETopic
        InfoTip
        QuickTip
        TileInfo
        ContentType
        DefaultIcon
        ShellExtension
        DropTarget
        DelegateExecute
        SupportedUriProtocols
        Max
    End Enum
#End Region

End Class

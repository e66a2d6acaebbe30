Imports System.Reflection
Imports Microsoft.Win32
Imports velvevan

''' <summary>
''' Message boxes and forms are not safe while other test classes open forms on other threads (Mono's
''' modal loop walks Application.OpenForms), so the SystemDrive tests run while no other test class runs.
''' </summary>
<CollectionDefinition("SystemDrive", DisableParallelization:=True)>
Public Class systemDrive
End Class

''' <summary>
''' velvevan's steps against a temporary folder that stands for the Windows drive (SystemDrive);
''' sources lie in a temporary folder beside the runner, as a setup's files lie beside velvevan.exe.
''' </summary>
<Collection("SystemDrive")>
Public Class velvevanTests
    Implements IDisposable

    ''' <summary>
    ''' Stands in for the Windows drive: the constructor points the SystemDrive variable at it.
    ''' Every target path in the steps resolves under this folder.
    ''' </summary>
    Private ReadOnly vDrive As String = Path.Combine(Path.GetTempPath(), "velvevan." & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Sources sit in this folder under Application.StartupPath. Step lines name them relative to
    ''' the startup path, as "&lt;vSetupName&gt;\data\...".
    ''' </summary>
    Private ReadOnly vSetupName As String = "velvevanTests." & Guid.NewGuid().ToString("N")
    Private ReadOnly vLbl As New Label
    ''' <summary>
    ''' Flags for reaching the private instance members of frmMain and of Mono's MessageBoxForm
    ''' through reflection.
    ''' </summary>
    Private Const MEMBER As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Creates the sources: data\a.txt holding "new", data\sub\b.txt, and the empty folder
    ''' data\sub\empty. It then resets errItems, LsdtPath, materialPath and SystemMode. These are
    ''' shared across tests, so one test's values would otherwise leak into the next.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(vDrive)
        Environment.SetEnvironmentVariable("SystemDrive", vDrive)
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, vSetupName, "data", "sub", "empty"))
        File.WriteAllText(Path.Combine(Application.StartupPath, vSetupName, "data", "a.txt"), "new")
        File.WriteAllText(Path.Combine(Application.StartupPath, vSetupName, "data", "sub", "b.txt"), "b")
        errItems.Clear()
        LsdtPath = String.Empty
        materialPath = String.Empty
        SystemMode = SYSTEM_MODE.unknown
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        vLbl.Dispose()
        Directory.Delete(Path.Combine(Application.StartupPath, vSetupName), True)
        Directory.Delete(vDrive, True)
    End Sub

    Private Function item(ByVal pLine As String) As commandItem
        Return commandItem.createItem(pLine, vLbl)
    End Function

    ''' <summary>
    ''' Turns a Windows-style relative path into one under vDrive on this platform. For example,
    ''' "alranix\dc" becomes vDrive/alranix/dc.
    ''' </summary>
    Private Function onDrive(ByVal pPath As String) As String
        Return Path.Combine(vDrive, pPath.Replace("\", "/"))
    End Function

    ''' <summary>Runs pAction, answering each message box it shows; returns their texts.</summary>
    Friend Shared Function messages(ByVal pAction As Action) As List(Of String)
        Dim vTexts As New List(Of String)
        ' A Windows Forms timer ticks through the message loop, including the modal loop of a
        ' message box that pAction opens. So the handler runs while a box is waiting for an
        ' answer.
        Using vTimer As New Timer With {.Interval = 100}
            AddHandler vTimer.Tick, Sub()
                                        ' Boxes are found by Mono's type name. Skipping forms
                                        ' whose DialogResult is already set keeps a box that is
                                        ' closing from being counted twice. ToList copies the
                                        ' matches first, because answering a box changes OpenForms
                                        ' during the loop.
                                        For Each vBox As Form In Application.OpenForms.OfType(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None).ToList()
                                            ' The shown text is read from the box's private
                                            ' msgbox_text field.
                                            vTexts.Add(CStr(vBox.GetType().GetField("msgbox_text", MEMBER).GetValue(vBox)))
                                            vBox.DialogResult = DialogResult.OK
                                        Next
                                    End Sub
            vTimer.Start()
            pAction()
        End Using
        Return vTexts
    End Function

    <Fact>
    Public Sub createItemReadsEachCommandKindAndSkipsWrongLines()
        ' Command codes are matched without regard to case, since "dc" reads as DirectoryCopy. A
        ' four-field DS line is read as FileCopyOnce; the five-field form is tested separately.
        Dim vKinds As New Dictionary(Of String, commandItem.COMMAND_TYPE) From {
            {"dc,data,<WINDRV>\x", commandItem.COMMAND_TYPE.DirectoryCopy}, {"FC,a,b", commandItem.COMMAND_TYPE.FileCopy},
            {"FC1,a,b", commandItem.COMMAND_TYPE.FileCopyOnce}, {"DS,a,b", commandItem.COMMAND_TYPE.FileCopyOnce},
            {"LSDT,a,b", commandItem.COMMAND_TYPE.LSDTcopy}, {"MTRL,a,b", commandItem.COMMAND_TYPE.MaterialCopy},
            {"DD,a", commandItem.COMMAND_TYPE.DirectoryDelete}, {"FD,a", commandItem.COMMAND_TYPE.FileDelete},
            {"EX,a", commandItem.COMMAND_TYPE.Execute}, {"MSII,a,b,c", commandItem.COMMAND_TYPE.Install},
            {"MSIQ,a,b,c", commandItem.COMMAND_TYPE.QuietInstall}, {"MSIB,a,b,c", commandItem.COMMAND_TYPE.ProgressInstall},
            {"MSIU,a,b,c", commandItem.COMMAND_TYPE.Uninstall}}
        For Each vKind In vKinds
            Assert.Equal(vKind.Value, item(vKind.Key).Command)
        Next
        Dim vDc As commandItem = item("dc,data,<WINDRV>\x")
        ' <WINDRV> in a target becomes vDrive, here giving vDrive\x. The source field stays as
        ' written.
        Assert.Equal({"data", vDrive & "\x"}, {vDc.Arg1, vDc.Arg2})
        Assert.Equal("c", item("MSIU,a,b,c").Arg3)

        ' Each line is malformed in its own way: empty, a field too few or too many for its code
        ' (for example "FC,a,b,c" or "DC,a"), or an unknown code. Each one yields Nothing.
        For Each vWrong As String In {"", "DC,a", "FC,a,b,c", "LSDT,a", "MTRL,a,b,c", "DD,a,b", "EX", "MSII,a,b", "XX,a,b"}
            Assert.Null(item(vWrong))
        Next
    End Sub

    <Fact>
    Public Sub fiveFieldLineAsksForTheFolderCopiesAndNotesItInTheDataConfig()
        Dim vChosen As String = onDrive("chosen")
        Dim vPrompt As String = String.Empty
        ' etr10 mode makes the chosen folder go into etr10data.cfg, as the last assertion checks.
        SystemMode = SYSTEM_MODE.etr10
        Using vTimer As New Timer With {.Interval = 200}
            ' createItem itself shows frmSelectDirectory while it reads a five-field DS line, so
            ' this timer must run during that call. The handler records the dialog's DataName,
            ' then answers with vChosen and OK.
            AddHandler vTimer.Tick, Sub()
                                        Dim vForm As frmSelectDirectory = Application.OpenForms.OfType(Of frmSelectDirectory).FirstOrDefault()
                                        If vForm IsNot Nothing Then
                                            vPrompt = vForm.DataName
                                            vForm.SelectedPath = vChosen
                                            vForm.DialogResult = DialogResult.OK
                                        End If
                                    End Sub
            vTimer.Start()
            Dim vItem As commandItem = item("DS," & vSetupName & "\data,proposed,問題集,mondai")
            vTimer.Stop()
            ' The prompt begins with the line's fourth field, followed by fixed text.
            Assert.Equal("問題集を保存するフォルダを指定してください。", vPrompt)
            Assert.Equal(commandItem.COMMAND_TYPE.DirectorySelectAndCopy, vItem.Command)
            vItem.Execute()
        End Using

        Assert.Equal("b", File.ReadAllText(Path.Combine(vChosen, "sub", "b.txt")))
        ' After Execute, the cfg file holds exactly one Shift-JIS line: the fifth field as the
        ' key, followed by the chosen folder.
        Assert.Equal({"mondai=" & vChosen}, File.ReadAllLines(onDrive("alranix\etr10data.cfg"), util.getEncoding(util.ENCODE_DIV.SJIS)))
    End Sub

    <Fact>
    Public Sub copyStepsCopyIntoTheirTargetsAndRecordFailures()
        ' A file without an extension is added so the copy is shown to include such files too.
        File.WriteAllText(Path.Combine(Application.StartupPath, vSetupName, "data", "README"), "readme")
        Using vBar As New ToolStripProgressBar, vStatus As New ToolStripLabel
            ' The DC step is given a progress bar and a status label. After it runs, the bar
            ' stands at its maximum.
            item("DC," & vSetupName & "\data,alranix\dc").Execute(vBar, vStatus)
            Assert.Equal(vBar.Maximum, vBar.Value)
        End Using
        ' Empty folders in the source are recreated in the target.
        Assert.True(Directory.Exists(onDrive("alranix\dc\sub\empty")))
        Assert.Equal("b", File.ReadAllText(onDrive("alranix\dc\sub\b.txt")))
        Assert.Equal("readme", File.ReadAllText(onDrive("alranix\dc\README")))

        File.WriteAllText(onDrive("old.txt"), "old")
        File.SetAttributes(onDrive("old.txt"), FileAttributes.ReadOnly)
        ' FC replaces the target even when that target is read-only.
        item("FC," & vSetupName & "\data\a.txt,old.txt").Execute()
        Assert.Equal("new", File.ReadAllText(onDrive("old.txt")))

        File.WriteAllText(onDrive("keep.txt"), "old")
        ' FC1 leaves an existing target untouched. The next line's missing target is created,
        ' along with its parent folder "once".
        item("FC1," & vSetupName & "\data\a.txt,keep.txt").Execute()
        item("FC1," & vSetupName & "\data\a.txt,once\a.txt").Execute()
        Assert.Equal({"old", "new"}, {File.ReadAllText(onDrive("keep.txt")), File.ReadAllText(onDrive("once\a.txt"))})

        ' LSDT and MTRL targets are relative to LsdtPath and materialPath, not to the drive.
        LsdtPath = onDrive("lsdt")
        materialPath = onDrive("materials")
        item("LSDT," & vSetupName & "\data,lsdt1").Execute()
        item("MTRL," & vSetupName & "\data,mat1").Execute()
        Assert.True(File.Exists(onDrive("lsdt\lsdt1\a.txt")) AndAlso File.Exists(onDrive("materials\mat1\sub\b.txt")))

        ' A missing source does not throw. It adds two entries to errItems, one for the failed
        ' copy and one for the failed attribute change, each followed by the full target path.
        item("FC," & vSetupName & "\data\missing.txt,missing.txt").Execute()
        Assert.Equal({"ファイルのコピーに失敗しました：" & vDrive & "\missing.txt", "ファイルの属性変更に失敗しました：" & vDrive & "\missing.txt"}, errItems.ToArray())
    End Sub

    <Fact>
    Public Sub deleteStepsRemoveReadOnlyFoldersAndFiles()
        Directory.CreateDirectory(onDrive("gone\sub"))
        File.WriteAllText(onDrive("gone\sub\r.txt"), "r")
        File.SetAttributes(onDrive("gone\sub\r.txt"), FileAttributes.ReadOnly)
        File.WriteAllText(onDrive("f.txt"), "f")
        File.SetAttributes(onDrive("f.txt"), FileAttributes.ReadOnly)

        ' DD removes a folder even when a nested file is read-only. FD removes a read-only file,
        ' and an FD on a missing file does not throw.
        item("DD,gone").Execute()
        item("FD,f.txt").Execute()
        item("FD,missing.txt").Execute()

        Assert.False(Directory.Exists(onDrive("gone")))
        Assert.False(File.Exists(onDrive("f.txt")))
    End Sub

    <Fact>
    Public Sub installRunsOnlyForANewerPackage()
        ' Sets the package version and calls the private static getIsNewerProgram through
        ' reflection.
        Dim vIsNewer = Function(pVer As String) As Boolean
                           InstallableProgramVer = pVer
                           Return CBool(GetType(commandItem).GetMethod("getIsNewerProgram", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
                       End Function
        Directory.CreateDirectory(onDrive("Program Files"))
        ' With no installed program found under Program Files, any package counts as newer.
        Assert.True(vIsNewer("1.0.0"))

        ' an installed etr10.exe whose ProductVersion is 10.2.3
        Dim vExe As String = onDrive("Program Files\alranix\etr10")
        Directory.CreateDirectory(vExe)
        ' Builds a real assembly file named etr10.exe. AssemblyBuilderAccess.Save with vExe as the
        ' directory makes Save write the file into that folder.
        Dim vAb = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName("etr10"), Reflection.Emit.AssemblyBuilderAccess.Save, vExe)
        vAb.SetCustomAttribute(New Reflection.Emit.CustomAttributeBuilder(GetType(Reflection.AssemblyInformationalVersionAttribute).GetConstructor({GetType(String)}), {"10.2.3"}))
        ' The version resource built from the assembly's attributes makes 10.2.3 the file's
        ' ProductVersion.
        vAb.DefineVersionInfoResource()
        vAb.DefineDynamicModule("etr10.exe", "etr10.exe")
        vAb.Save("etr10.exe")

        ' Against 10.2.3, the result is True for 10.2.4, "*" and 10.2, and False for an equal or
        ' older version.
        Assert.Equal({True, True, True, False, False, False},
                     {vIsNewer("10.2.4"), vIsNewer("*"), vIsNewer("10.2"), vIsNewer("10.2.3"), vIsNewer("10.1.9"), vIsNewer("9.9.9")})
    End Sub

    <Fact>
    Public Sub dataFoldersAreFoundInTheirOrder()
        ' Each lookup resets the three shared values, then runs frmMain's private
        ' getPublicFolderPath on a new form. It returns what that method set.
        Dim vFind = Function() As String()
                        LsdtPath = String.Empty
                        materialPath = String.Empty
                        SystemMode = SYSTEM_MODE.unknown
                        Using vForm As New frmMain
                            GetType(frmMain).GetMethod("getPublicFolderPath", MEMBER).Invoke(vForm, Nothing)
                        End Using
                        Return {LsdtPath, materialPath, SystemMode.ToString()}
                    End Function
        Dim vSjis = util.getEncoding(util.ENCODE_DIV.SJIS)
        Directory.CreateDirectory(onDrive("alranix"))

        ' nothing installed: the defaults
        Assert.Equal({vDrive & "\lsdt", vDrive & "\eﾄﾚ資料", "unknown"}, vFind())

        ' etr10.exe with etr10.env naming a SQL Server Compact database
        Directory.CreateDirectory(onDrive("Program Files\Alranix\etr10"))
        File.WriteAllText(onDrive("Program Files\Alranix\etr10\etr10.exe"), "")
        File.WriteAllText(onDrive("alranix\etr10.env"), "DBType=SQLCE", vSjis)
        File.WriteAllBytes(onDrive("alranix\etr10.sdf"), New Byte() {})
        ' In the database, the paths are taken from the m_config row whose license_code belongs to
        ' the t_contract row with is_master = 1. That is C2, not C1.
        Dim vConn As Common.DbConnection = dbItems.sqlce.sqlCeItem.Connect(Nothing, onDrive("alranix\etr10.sdf"), "", "TEST")
        dbItem.executeSQL(vConn, "CREATE TABLE t_contract (license_code nvarchar(10), is_master bit)")
        dbItem.executeSQL(vConn, "CREATE TABLE m_config (license_code nvarchar(10), lsdt_path nvarchar(100), material_path nvarchar(100))")
        dbItem.executeSQL(vConn, "INSERT INTO t_contract VALUES ('C1', 0), ('C2', 1)")
        dbItem.executeSQL(vConn, "INSERT INTO m_config VALUES ('C1', 'D:\no', 'D:\no'), ('C2', 'D:\dbLsdt', 'D:\dbMat')")
        dbItem.Disconnect(vConn)
        Assert.Equal({"D:\dbLsdt", "D:\dbMat", "etr10"}, vFind())
        ' Closes the connection that the lookup left in etr10lib.config.oDbItem.
        dbItem.Disconnect(etr10lib.config.oDbItem.Conn)

        ' etr10data.cfg lacking materials: etr7data.cfg then replaces both
        File.WriteAllLines(onDrive("alranix\etr10data.cfg"), {"lsdt=E:\lsdt10"}, vSjis)
        File.WriteAllLines(onDrive("alranix\etr7data.cfg"), {"lsdt=E:\lsdt7", "materials=E:\資料7"}, vSjis)
        ' The database is still present here, yet etr7data.cfg wins. So an incomplete
        ' etr10data.cfg gives way to etr7data.cfg before the database is consulted.
        Assert.Equal({"E:\lsdt7", "E:\資料7", "etr7"}, vFind())

        ' a complete etr10data.cfg comes first
        File.WriteAllLines(onDrive("alranix\etr10data.cfg"), {"lsdt=E:\lsdt10", "materials=E:\資料10"}, vSjis)
        Assert.Equal({"E:\lsdt10", "E:\資料10", "etr10"}, vFind())
    End Sub

    <Fact>
    Public Sub anUndecryptableTimeLimitRefusesTheRunAndSilentRunsIt()
        ' velvevan.exe in a copy of the build output, beside setup.cfg, with a TimeLimit that fails to decrypt
        Dim vSetup As String = Directory.CreateDirectory(onDrive("setup\data")).Parent.FullName
        ' The filter also copies velvevan.exe.config, since its name contains "velvevan.exe". The
        ' next lines edit that copied file.
        For Each vFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Where(Function(f) f.EndsWith(".dll") OrElse f.Contains("velvevan.exe"))
            File.Copy(vFile, Path.Combine(vSetup, Path.GetFileName(vFile)))
        Next
        File.WriteAllText(onDrive("setup\data\a.txt"), "a")
        File.WriteAllText(onDrive("setup\setup.cfg"), "DC,data,copied" & vbCrLf)
        Dim vConfig As String = onDrive("setup\velvevan.exe.config")
        ' The setting is added to the copy only, so the runner's own config is unchanged.
        File.WriteAllText(vConfig, File.ReadAllText(vConfig).Replace("<configuration>", "<configuration><appSettings><add key=""TimeLimit"" value=""undecryptable!"" /></appSettings>"))
        Dim vRun = Function(pDrive As String, pArgs As String) As Process
                       ' Each run gets its own drive folder. MONO_IOMAP=all lets Mono resolve the
                       ' program's backslash paths and their letter case.
                       Dim vPsi As New ProcessStartInfo("mono", """" & vSetup & "/velvevan.exe""" & pArgs) With {.UseShellExecute = False}
                       vPsi.EnvironmentVariables("SystemDrive") = Directory.CreateDirectory(onDrive(pDrive)).FullName
                       vPsi.EnvironmentVariables("MONO_IOMAP") = "all"
                       Return Process.Start(vPsi)
                   End Function
        Using vRefused As Process = vRun("refused", ""), vSilent As Process = vRun("silent", " /silent")
            ' The silent run is awaited first, so the refused run has at least that long to reach
            ' its message box. Any run still alive afterward is killed, so no process outlives the
            ' test.
            Dim vEnded As Boolean() = {vSilent.WaitForExit(60000), vRefused.WaitForExit(2000)}
            For Each vProcess In {vRefused, vSilent}.Where(Function(p) Not p.HasExited)
                vProcess.Kill()
                vProcess.WaitForExit()
            Next
            Assert.Equal({True, False}, vEnded) ' the refused run waits at its message box
            Assert.Equal("a", File.ReadAllText(onDrive("silent\copied\a.txt")))
            Assert.False(Directory.Exists(onDrive("refused\copied")))
        End Using
    End Sub

    <Fact>
    Public Sub aLoadErrorAfterSetupCfgIsReadRunsNoStep()
        ' frmMain_Load reads setup.cfg from the runner's own folder, so the file is written there
        ' and deleted in Finally.
        Dim vCfg As String = Path.Combine(Application.StartupPath, "setup.cfg")
        ' The culture is saved here and put back in Finally. Whatever culture the load leaves on
        ' the test thread then cannot affect later tests.
        Dim vCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        File.WriteAllText(vCfg, "DC," & vSetupName & "\data,copied" & vbCrLf)
        ' etr10 installed, with a damaged SQL Server Compact database
        Directory.CreateDirectory(onDrive("Program Files\Alranix\etr10"))
        File.WriteAllText(onDrive("Program Files\Alranix\etr10\etr10.exe"), "")
        Directory.CreateDirectory(onDrive("alranix"))
        File.WriteAllText(onDrive("alranix\etr10.env"), "DBType=SQLCE")
        File.WriteAllText(onDrive("alranix\etr10.sdf"), "not a database")
        RunToDate = Date.MaxValue
        Using vForm As New frmMain
            Dim vOnIdle As MethodInfo = GetType(frmMain).GetMethod("onIdle", MEMBER)
            Try
                ' Running Load shows exactly one message, which starts with the fixed error text.
                Assert.StartsWith("エラーが発生しました。", messages(Sub() GetType(frmMain).GetMethod("frmMain_Load", MEMBER).Invoke(vForm, {Nothing, EventArgs.Empty})).Single())
                ' The onIdle call after the failed load shows no message. The last assertion shows
                ' it also ran no step.
                Assert.Empty(messages(Sub() vOnIdle.Invoke(vForm, {Nothing, EventArgs.Empty})))
            Finally
                ' Load hooks onIdle to Application.Idle. A delegate built from the same form and
                ' method compares equal, so it unhooks that handler before the form is disposed.
                RemoveHandler Application.Idle, CType([Delegate].CreateDelegate(GetType(EventHandler), vForm, vOnIdle), EventHandler)
                File.Delete(vCfg)
                Threading.Thread.CurrentThread.CurrentCulture = vCulture
                dbItem.Disconnect(etr10lib.config.oDbItem.Conn)
            End Try
        End Using
        Assert.False(Directory.Exists(onDrive("copied")))
    End Sub

    <Fact>
    Public Sub executeRunsAProgramWithItsArgumentsAndGuardsDatabasePrograms()
        Dim vProgram As String = Path.Combine(Application.StartupPath, vSetupName, "MP5SV.exe")
        ' A shell script named like the guarded program writes its arguments into ran.txt. chmod
        ' makes it executable.
        File.WriteAllText(vProgram, "#!/bin/sh" & vbLf & "echo ""$@"" > '" & onDrive("ran.txt") & "'" & vbLf)
        Process.Start("chmod", "+x """ & vProgram & """").WaitForExit()
        Dim vRun = Function() messages(Sub() item("EX," & vSetupName & "\MP5SV.exe a b").Execute())

        ' Without the required file under Program Files, the step refuses with one message naming
        ' the program, and the script never runs.
        Assert.Equal({"必要なサービスがインストールされていない為、[MP5SV.exe]は実行できませんでした。"}, vRun())
        Assert.False(File.Exists(onDrive("ran.txt")))

        Dim vServer As String = onDrive("Program Files\" & REQUIRED_DB_ACCESS_EXE_NAME(5))
        Directory.CreateDirectory(Path.GetDirectoryName(vServer))
        File.WriteAllText(vServer, "")
        ' Once that file exists, the step runs quietly and passes the arguments after the program
        ' name. echo writes them as "a b" plus a newline.
        Assert.Empty(vRun())
        Assert.Equal("a b" & vbLf, File.ReadAllText(onDrive("ran.txt")))
    End Sub

    <Fact>
    Public Sub msiStepsRemoveThroughTheUninstallEntryAndInstallThroughMsiexec()
        ' The stub folders come first on PATH, so "cmd" and "msiexec" resolve to the stubs. The
        ' msiexec stub logs each call to msiexec.log on the drive.
        Dim vStubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        Dim vPath As String = Environment.GetEnvironmentVariable("PATH")
        ' An uninstall entry whose DisplayName is this setup's name. Its UninstallString holds the
        ' product code that the removal passes to msiexec.
        Dim vKey As String = REG_DEL_PACKAGE(0) & "\" & vSetupName
        Using vEntry As RegistryKey = Registry.LocalMachine.CreateSubKey(vKey)
            vEntry.SetValue("DisplayName", vSetupName)
            vEntry.SetValue("UninstallString", "MsiExec.exe /X{12AB-34CD}")
        End Using
        File.WriteAllText(Path.Combine(Application.StartupPath, vSetupName, "pkg.msi"), "")
        Environment.SetEnvironmentVariable("PATH", vStubs & "/cmd:" & vStubs & "/msiexec:" & vPath)
        Try
            For Each vCommand As String In {"MSIU", "MSII"}
                ' The folder is recreated before each command, so MSIU and MSII each find an
                ' installed program to remove.
                Directory.CreateDirectory(onDrive("Program Files\alranix\old")) ' the installed program; each removes it
                Assert.Empty(messages(Sub() item(vCommand & "," & vSetupName & "\pkg.msi," & vSetupName & ",alranix\old").Execute()))
            Next
            ' a first install: no program folder yet, nothing to remove
            Assert.Empty(messages(Sub() item("MSIQ," & vSetupName & "\pkg.msi,none,alranix\new").Execute()))
        Finally
            Environment.SetEnvironmentVariable("PATH", vPath)
            Registry.LocalMachine.DeleteSubKeyTree(vKey)
        End Try
        ' Log lines are compared after their prefix up to ": ". The four lines are: MSIU's
        ' removal, MSII's removal, MSII's "/i" install, then MSIQ's "/qn /package" install.
        Assert.Equal({"/q /x {12AB-34CD}", "/q /x {12AB-34CD}", "/i " & Application.StartupPath & "\" & vSetupName & "\pkg.msi", "/qn /package " & Application.StartupPath & "\" & vSetupName & "\pkg.msi"},
                     File.ReadAllLines(onDrive("msiexec.log")).Select(Function(l) l.Substring(l.IndexOf(": ") + 2)))
    End Sub

    <Fact>
    Public Sub finishLeavesTheErrorSummaryOnTheDesktopAndSaysSoUnlessSilent()
        Dim vDesktop As String = Directory.CreateDirectory(onDrive("Desktop")).FullName
        Dim vOldDesktop As String = Environment.GetEnvironmentVariable("XDG_DESKTOP_DIR")
        ' the steps and the finish, as onIdle runs them once loading has parsed setup.cfg
        Dim vFinish = Function(pSilent As Boolean, pLines As String()) As List(Of String)
                          Using vForm As New frmMain
                              For Each vField In {("vScripts", CObj(pLines.Select(AddressOf item).ToList())), ("vCanProcessing", CObj(True)), ("vIsSilent", CObj(pSilent))}
                                  GetType(frmMain).GetField(vField.Item1, MEMBER).SetValue(vForm, vField.Item2)
                              Next
                              Return messages(Sub() GetType(frmMain).GetMethod("onIdle", MEMBER).Invoke(vForm, {Nothing, EventArgs.Empty}))
                          End Using
                      End Function
        Dim vFailing As String() = {"FC," & vSetupName & "\data\missing.txt,missing.txt"}
        ' On this platform the desktop folder comes from XDG_DESKTOP_DIR, so the summary file
        ' lands in vDesktop.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", vDesktop)
        Try
            ' With no steps and not silent, the only message is the completion notice.
            Assert.Equal({"セットアップが完了しました。"}, vFinish(False, {}))
            ' A silent run with a failing step shows nothing and leaves no file on the desktop.
            Assert.Empty(vFinish(True, vFailing))
            Assert.Empty(Directory.GetFiles(vDesktop))

            Dim vMessage As String = vFinish(False, vFailing).Single()
            Dim vSummary As String = Directory.GetFiles(vDesktop).Single()
            ' The single summary file holds errItems as its lines, in Shift-JIS, and the message
            ' names that file in brackets.
            Assert.Equal(errItems, File.ReadAllLines(vSummary, util.getEncoding(util.ENCODE_DIV.SJIS)))
            Assert.Contains("[" & Path.GetFileName(vSummary) & "]", vMessage)
        Finally
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", vOldDesktop)
        End Try
    End Sub

End Class

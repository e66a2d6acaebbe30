Imports System.Data.Common
Imports System.Reflection
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' MP5SV against the SQL Server stand-in (instance LSOFTETR10DB, started by tests/run).
''' </summary>
Public Class MP5SVTests

    ''' <summary>
    ''' The program's assembly, loaded by reference, lets the tests reach its non-public members (a
    ''' modConst constant, a modPublic field, frmMain.setData) through reflection.
    ''' </summary>
    Private Shared ReadOnly vProgram As Assembly = GetType(MP5SV.frmMain).Assembly
    ''' <summary>
    ''' The exe, its config and the zip it reads all sit in this output directory, so every test
    ''' deletes the zip in its Finally to keep runs apart.
    ''' </summary>
    Private Shared ReadOnly vExeDir As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function connect() As DbConnection
        ' The tests check the tables the program creates through this connection, so it must reach
        ' the same instance and database etr10.
        Return dbItems.sql.sqlDbItem.Connect(Nothing, "localhost\LSOFTETR10DB", "sa", "test", "etr10", "MP5SVTests", Nothing, -1)
    End Function

    Private Shared Function scalar(ByVal pConn As DbConnection, ByVal pSQL As String) As Object
        Using vCmd As DbCommand = pConn.CreateCommand()
            vCmd.CommandText = pSQL
            ' ExecuteScalar returns the first column of the first row; a query on a missing table
            ' throws, which the tests read as "no script ran".
            Return vCmd.ExecuteScalar()
        End Using
    End Function

    ' A script as the program reads it: UTF-16, one statement a line, CRLF between lines.
    Private Shared Function script(ByVal ParamArray pLines As String()) As Byte()
        ' The preamble puts the UTF-16 byte-order mark first; Join leaves no trailing break, so
        ' lines a, b, c become a CRLF b CRLF c.
        Return Text.Encoding.Unicode.GetPreamble().Concat(Text.Encoding.Unicode.GetBytes(String.Join(vbCrLf, pLines))).ToArray()
    End Function

    ''' <summary>MP5scripts.zip beside MP5SV.exe, made with the program's password.</summary>
    Private Shared Sub writeZip(ByVal ParamArray pEntries As (String, Byte())())
        ' GetRawConstantValue reads the compiled constant, so the archive always matches the
        ' password the program is built with.
        Dim vPassword As String = CStr(vProgram.GetType("MP5SV.modConst").GetField("UNZIP_SCRIPTS_PASSWD").GetRawConstantValue())
        ' Setting Password makes each entry encrypted; disposing the stream finishes the archive
        ' before runProgram starts.
        Using vOut As New ZipOutputStream(File.Create(Path.Combine(vExeDir, "MP5scripts.zip"))) With {.Password = vPassword}
            For Each vEntry In pEntries
                vOut.PutNextEntry(New ZipEntry(vEntry.Item1))
                vOut.Write(vEntry.Item2, 0, vEntry.Item2.Length)
            Next
        End Using
    End Sub

    ''' <summary>Runs MP5SV.exe; False when it has not closed by itself in time (a message box is open).</summary>
    Private Shared Function runProgram(ByVal pDrive As String, Optional ByVal pSeconds As Integer = 60) As Boolean
        ' UseShellExecute must be False for EnvironmentVariables to reach the child process.
        Dim vPsi As New ProcessStartInfo("mono", """" & Path.Combine(vExeDir, "MP5SV.exe") & """") With {.UseShellExecute = False}
        ' Overriding SystemDrive lets the tests decide whether Program
        ' Files\alranix\etr10\etr10.exe exists for the program; MONO_IOMAP=all lets Windows-style
        ' paths and letter case resolve on a case-sensitive file system.
        vPsi.EnvironmentVariables("SystemDrive") = pDrive
        vPsi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using vProcess As Process = Process.Start(vPsi)
            ' A process still alive after the limit is taken to be waiting at a modal message box;
            ' it is killed so the test cannot hang.
            If Not vProcess.WaitForExit(pSeconds * 1000) Then
                vProcess.Kill()
                Return False
            End If
        End Using
        Return True
    End Function

    <Fact>
    Public Sub runsTheArchivedScriptsIntoEtr10OnlyWhereEtr10IsInstalled()
        ' Eight hex characters of a new GUID keep table names and the temporary drive unique per
        ' run.
        Dim vId As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim vDrive As String = Path.Combine(Path.GetTempPath(), "mp5sv_" & vId)
        ' numbered scripts, each resting on the ones before it
        writeZip(("mp5scripts/01_item.sql", script("CREATE TABLE item_" & vId & " (id int NOT NULL PRIMARY KEY, name nvarchar(20) NULL)",
                                                   "INSERT INTO item_" & vId & " (id, name) VALUES (1, N'国語')", "GO", "",
                                                   "INSERT INTO item_" & vId & " (id, name) VALUES (2, N'数学')")),
                 ("mp5scripts/02_note.sql", script("CREATE TABLE note_" & vId & " ([[CRLF]]id int NOT NULL,[[CRLF]]note nvarchar(20) NULL)",
                                                   "INSERT INTO note_" & vId & " (id, note) SELECT COUNT(*), N'memo' FROM item_" & vId)),
                 ("mp5scripts/03_note.sql", script("INSERT INTO note_" & vId & " (id, note) SELECT COUNT(*) + 2, N'03' FROM note_" & vId)),
                 ("mp5scripts/04_note.sql", script("INSERT INTO note_" & vId & " (id, note) SELECT COUNT(*) + 2, N'04' FROM note_" & vId)),
                 ("mp5scripts/05_note.sql", script("INSERT INTO note_" & vId & " (id, note) SELECT COUNT(*) + 2, N'05' FROM note_" & vId)))
        Dim vConn As DbConnection = Nothing
        Try
            Directory.CreateDirectory(vDrive)
            ' First run without etr10.exe: the program must still exit by itself, and the item
            ' table must not exist afterwards.
            Assert.True(runProgram(vDrive))
            vConn = connect()
            Assert.ThrowsAny(Of Exception)(Function() scalar(vConn, "SELECT COUNT(*) FROM item_" & vId))

            ' An empty file at this path is enough for the second run to treat etr10 as installed.
            Directory.CreateDirectory(Path.Combine(vDrive, "Program Files", "alranix", "etr10"))
            File.WriteAllBytes(Path.Combine(vDrive, "Program Files", "alranix", "etr10", "etr10.exe"), New Byte() {})
            Assert.True(runProgram(vDrive), "MP5SV did not close by itself (a message box is open)")
            ' Both rows exist only if the GO and blank line between the two inserts were skipped
            ' rather than ending the script; the N'' values check that the UTF-16 text survives.
            Assert.Equal("国語,数学", CStr(scalar(vConn, "SELECT name FROM item_" & vId & " WHERE id = 1")) & "," & CStr(scalar(vConn, "SELECT name FROM item_" & vId & " WHERE id = 2")))
            ' Trace: 02 inserts id = COUNT(item) = 2, 'memo'; 03 sees one note row and inserts 1 +
            ' 2 = 3; 04 inserts 4; 05 inserts 5. Ids 2 to 5 appear only if the scripts ran in name
            ' order, and only if the CREATE with [[CRLF]] markers succeeded.
            Assert.Equal({"memo", "03", "04", "05"}, Enumerable.Range(2, 4).Select(Function(i) CStr(scalar(vConn, "SELECT note FROM note_" & vId & " WHERE id = " & i))))
            ' After the run, the alranix\tmp\mp5scripts folder under the drive must not remain.
            Assert.False(Directory.Exists(Path.Combine(vDrive, "alranix", "tmp", "mp5scripts")))
        Finally
            ' vConn is still Nothing when a failure comes before connect.
            If vConn IsNot Nothing Then dbItem.Disconnect(vConn)
            File.Delete(Path.Combine(vExeDir, "MP5scripts.zip"))
            Directory.Delete(vDrive, True)
        End Try
    End Sub

    <Fact>
    Public Sub anUndecodableSettingStopsTheStartAndRunsNoScript()
        Dim vId As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim vDrive As String = Path.Combine(Path.GetTempPath(), "mp5sv_" & vId)
        Dim vConfig As String = Path.Combine(vExeDir, "MP5SV.exe.config")
        ' The whole config text is kept so the Finally can restore it exactly.
        Dim vOriginal As String = File.ReadAllText(vConfig)
        ' etr10 is installed from the start here, so only the bad setting can stop the script.
        Directory.CreateDirectory(Path.Combine(vDrive, "Program Files", "alranix", "etr10"))
        File.WriteAllBytes(Path.Combine(vDrive, "Program Files", "alranix", "etr10", "etr10.exe"), New Byte() {})
        writeZip(("mp5scripts/01_item.sql", script("CREATE TABLE blocked_" & vId & " (id int NOT NULL)")))
        File.WriteAllText(vConfig, vOriginal.Replace("<appSettings>", "<appSettings><add key=""InitContractURI"" value=""undecodable!"" />"))
        Dim vConn As DbConnection = Nothing
        Try
            ' False means the process was still open after 10 seconds and was killed.
            Assert.False(runProgram(vDrive, 10)) ' it waits at its message box
            vConn = connect()
            Assert.ThrowsAny(Of Exception)(Function() scalar(vConn, "SELECT COUNT(*) FROM blocked_" & vId))
        Finally
            If vConn IsNot Nothing Then dbItem.Disconnect(vConn)
            File.WriteAllText(vConfig, vOriginal)
            File.Delete(Path.Combine(vExeDir, "MP5scripts.zip"))
            Directory.Delete(vDrive, True)
        End Try
    End Sub

    ''' <summary>Runs one script file through frmMain.setData.</summary>
    Private Shared Sub setData(ByVal pConn As DbConnection, ByVal pIgnoreError As Boolean, ByVal ParamArray pLines As String())
        Dim vPath As String = Path.GetTempFileName()
        Dim vIgnoreError As FieldInfo = vProgram.GetType("MP5SV.modPublic").GetField("ignoreError")
        File.WriteAllBytes(vPath, script(pLines))
        ' ignoreError is Shared, so it holds for the whole test process; the Finally resets it to
        ' False so later calls don't inherit it.
        vIgnoreError.SetValue(Nothing, pIgnoreError)
        Try
            Using vForm As New MP5SV.frmMain
                ' NonPublic Or Instance is needed to find setData.
                GetType(MP5SV.frmMain).GetMethod("setData", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(vForm, New Object() {pConn, vPath})
            End Using
        Catch ex As TargetInvocationException
            ' Invoke wraps any error in TargetInvocationException; rethrowing the inner one
            ' through ExceptionDispatchInfo keeps its stack trace, so ThrowsAny sees the real
            ' exception.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        Finally
            vIgnoreError.SetValue(Nothing, False)
            File.Delete(vPath)
        End Try
    End Sub

    <Fact>
    Public Sub setDataSkipsGoAndBlankLinesToleratesDropConstraintAndStopsAtOtherErrors()
        Dim vTable As String = "rule_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim vConn As DbConnection = connect()
        Try
            ' Padded GO, empty and whitespace-only lines must be skipped; the DROP CONSTRAINT line
            ' fails on a missing table, yet the insert after it must still run, giving a count of
            ' 1.
            setData(vConn, False, "CREATE TABLE " & vTable & " (id int NOT NULL)", "  GO  ", "", "   ",
                    "IF EXISTS (SELECT 1 FROM missing_" & vTable & ") ALTER TABLE " & vTable & " DROP CONSTRAINT PK_none", "INSERT INTO " & vTable & " (id) VALUES (1)")
            Assert.Equal(1, CInt(scalar(vConn, "SELECT COUNT(*) FROM " & vTable)))

            ' With ignoreError False, the first error surfaces and the second insert never runs,
            ' so the count stays 1.
            Assert.ThrowsAny(Of Exception)(Sub() setData(vConn, False, "INSERT INTO missing_" & vTable & " (id) VALUES (2)", "INSERT INTO " & vTable & " (id) VALUES (2)"))
            Assert.Equal(1, CInt(scalar(vConn, "SELECT COUNT(*) FROM " & vTable)))

            ' With ignoreError True, the failing insert is passed over and the next one runs,
            ' raising the count to 2.
            setData(vConn, True, "INSERT INTO missing_" & vTable & " (id) VALUES (3)", "INSERT INTO " & vTable & " (id) VALUES (3)")
            Assert.Equal(2, CInt(scalar(vConn, "SELECT COUNT(*) FROM " & vTable)))
        Finally
            dbItem.Disconnect(vConn)
        End Try
    End Sub

End Class

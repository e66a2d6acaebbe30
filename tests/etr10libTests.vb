Imports System.Reflection
Imports etr10lib.config
Imports etr10lib.contracts
Imports etr10lib.judge

''' <summary>The licence file lies in SystemDrive\alranix, SystemDrive standing for a temporary folder.</summary>
<Collection("SystemDrive")>
Public Class etr10libTests
    Implements IDisposable

    ''' <summary>
    ''' A fixed product name: the registry key Software\etr10libTests is shared by every test of the
    ''' class and is deleted after each one.
    ''' </summary>
    Private Const PRODUCTION As String = "etr10libTests"
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so each test gets its own drive folder and
    ''' licence file.
    ''' </summary>
    Private ReadOnly vDrive As String = Path.Combine(Path.GetTempPath(), "etr10lib." & Guid.NewGuid().ToString("N"))
    Private ReadOnly vDir As String = Path.Combine(vDrive, "alranix")

    ''' <summary>
    ''' Runs before each test: creates the folder for the licence file, points SystemDrive at the
    ''' new folder and resets the library objects the tests rely on, so nothing carries over between
    ''' tests.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(vDir)
        Environment.SetEnvironmentVariable("SystemDrive", vDrive)
        oSystemInfo = New systemInfoItem("etr10", "ｅトレ", PRODUCTION, "1.0", "", "", Nothing, "appIcon")
        ' VxdFolder and VxdFileName make getVxdPath point at System.vxd under the new folder; the
        ' undefined DB type keeps the database out of tests that don't set one.
        oUtil = New util() With {.VxdFolder = "alranix", .VxdFileName = "System.vxd", .DBtype = dbItem.DB_TYPE.UnDefined}
        oCore = New core(oSystemInfo, Nothing, oUtil, Nothing, Nothing)
        oDbItem = Nothing
        oSys = Nothing
    End Sub

    ''' <summary>
    ''' DeleteSubKeyTree with False does not throw when the key was never created.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(vDrive, True)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\" & PRODUCTION, False)
    End Sub

    ''' <summary>A contract as System.vxd holds it: primary school unit and two of its subjects, 25 students.</summary>
    Private Shared Function newContract(ByVal pTrialDiv As Contract.TRIAL_DIV, ByVal pTimeLimit As Date) As Contract
        Dim vSys As New Contract
        ' A random ID per call, so two contracts built in one test differ.
        vSys.UserInfo("ID") = "T" & Guid.NewGuid().ToString("N").Substring(0, 7)
        vSys.UserInfo("Passwd") = "pw1"
        vSys.UserInfo("Name") = "青空小学校"
        vSys.ContractInfo("TrialDiv") = CInt(pTrialDiv)
        ' With this flag set, the tests expect a limit of 25 students.
        vSys.ContractInfo(Contract.contract_STUDENT_COUNT) = 1
        vSys.ContractInfo(Contract.contract_DP) = 1
        vSys.ContractInfo(Contract.contract_DJ) = 0
        vSys.ContractInfo(Contract.contract_DH) = 0
        vSys.ContractInfo(Contract.contract_EJ) = 0
        ' Subjects 11 and 12 are switched on; the tests expect them back as "11,12".
        vSys.SubjectInfo(11) = True
        vSys.SubjectInfo(12) = True
        vSys.SubjectInfo(Contract.SUBJECT_CODE_EK) = False
        vSys.SubjectInfo(Contract.SUBJECT_CODE_KK) = False
        vSys.SubjectInfo(Contract.SUBJECT_CODE_MK) = False
        ' The invariant culture keeps "/" as the separator; in a format string "/" otherwise
        ' becomes the current culture's date separator.
        vSys.SecurityInfo(Contract.SYS_PRM_TIMELIMIT) = pTimeLimit.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        vSys.SecurityInfo(Contract.SYS_PRM_SERVICEPACK) = 5
        vSys.SecurityInfo(Contract.SYS_PRM_STUDENTONLY) = 0
        ' A fixed disk serial; the authorisation test removes it to reach the next step of the
        ' check.
        vSys.SecurityInfo(Contract.SYS_PRM_HDD_SERIAL) = "1234ABCD"
        Return vSys
    End Function

    Private Shared Function getFreePort() As Integer
        ' Port 0 lets the system choose a free port, whose number is read before the listener is
        ' stopped.
        Dim vListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        vListener.Start()
        Dim vPort As Integer = CType(vListener.LocalEndpoint, Net.IPEndPoint).Port
        vListener.Stop()
        Return vPort
    End Function

    <Fact>
    Public Sub E1_environReadsTheShippedEtr10env()
        ' etr10.env is read from the test output folder, so the file has to be copied there.
        Dim vEnv As environItem = environItem.getItem(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "etr10.env"))

        Assert.Equal(dbItem.DB_TYPE.SQLSV, vEnv.DBType)
        Assert.Equal("localhost\LSOFTETR10DB", vEnv.SQLSVip)
        Assert.Equal("http://localhost:18093/init", vEnv.InitContractURI)
        Assert.Equal("http://localhost:18093/usable", vEnv.UsablePeriodURI)
        Assert.Equal("", vEnv.BasicAuthID)
    End Sub

    <Fact>
    Public Sub E2_systemFileIsWrittenAndReadBack()
        ' isSetData(True) without a path writes to the default System.vxd under the test folder,
        ' where the read below looks.
        Dim vSys As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))
        Assert.True(vSys.isSetData(True))

        Dim vRead As New Contract
        Assert.Equal(Contract.AUTH_FILE_VERSION.Current, vRead.isGetData(False, oUtil.getVxdPath()))
        Assert.Equal(Contract.VXD_VERSION.e10, vRead.VxdVersion)
        Assert.Equal("青空小学校", vRead.UserInfo("Name"))
        Assert.Equal(vSys.LicenseCode, vRead.LicenseCode)
        ' Contract values come back as text after a write and read, so 1 is compared as "1".
        Assert.Equal("1", vRead.ContractInfo(Contract.contract_DP))
        Assert.Equal(True, vRead.SubjectInfo(11))
        Assert.Equal(False, vRead.SubjectInfo(Contract.SUBJECT_CODE_MK))
        ' Writing stamps today's date as the last access.
        Assert.Equal(Today.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), vRead.SecurityInfo(Contract.SYS_PRM_LASTACCESS))
        ' WMI cannot be read here, so the file records no network adapter.
        Assert.Equal("00:00:00:00:00:00", vRead.SecurityInfo(Contract.SYS_PRM_MAC_ADDR))
    End Sub

    <Fact>
    Public Sub systemFileKeepsItsFormatAndGetsADefaultLimit()
        Dim vSys As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today)
        ' The limit is removed and the old e7 format chosen, to check both the format kept on disk
        ' and the default limit given on reading.
        vSys.SecurityInfo.Remove(Contract.SYS_PRM_TIMELIMIT)
        vSys.VxdVersion = Contract.VXD_VERSION.e7
        Dim vPath As String = Path.Combine(vDir, "e7.vxd")
        vSys.isSetData(True, vPath)

        ' utf7EUC leaves the encrypted text as plain Base64 bytes.
        Dim vBytes As Byte() = File.ReadAllBytes(vPath)
        ' The bytes are decoded as ASCII, parsed as Base64 and encoded again; getting the same
        ' bytes back shows the file holds nothing but Base64 text.
        Assert.Equal(vBytes, Text.Encoding.ASCII.GetBytes(Convert.ToBase64String(Convert.FromBase64String(Text.Encoding.ASCII.GetString(vBytes)))))

        Dim vRead As New Contract
        Assert.Equal(Contract.AUTH_FILE_VERSION.Current, vRead.isGetData(False, vPath))
        Assert.Equal(Contract.VXD_VERSION.e7, vRead.VxdVersion)
        Assert.Equal("1", vRead.ContractInfo(Contract.contract_DP))
        ' With no limit in the file, the read is expected to supply today plus
        ' ADDITIONAL_TRIAL_LIMIT_DAYS.
        Assert.Equal(Today.AddDays(Contract.ADDITIONAL_TRIAL_LIMIT_DAYS).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), vRead.getLimitedDate())
    End Sub

    <Fact>
    Public Sub aSystemFileThatCannotBeReadIsRestoredFromItsBackupOrReported()
        Dim vBackedUp As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))
        ' A good file is written and backed up before a damaged one replaces it.
        vBackedUp.isSetData(True)
        vBackedUp.backup()
        ' a System.vxd that decrypts to a contract without subjects
        Dim vDamaged As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))
        vDamaged.SubjectInfo.Clear()
        vDamaged.isSetData(True)

        Dim vRead As New Contract
        ' Reading the damaged file is expected to fall back to the backup and report the backed-up
        ' licence code.
        Assert.Equal(Contract.AUTH_FILE_VERSION.Current, vRead.isGetData())
        Assert.Equal(vBackedUp.LicenseCode, vRead.LicenseCode)

        ' The damaged file is written again and the backup folder etrbk is removed, so no restore
        ' is possible.
        vDamaged.isSetData(True)
        Directory.Delete(Path.Combine(vDir, "etrbk"), True)
        Dim vResult As Contract.AUTH_FILE_VERSION
        ' Exactly one message, the failure to read the system file, is expected while reading, and
        ' the result is IdentifyError.
        Assert.Equal({"システムファイルの読み込みに失敗しました。"}, velvevanTests.messages(Sub() vResult = New Contract().isGetData()))
        Assert.Equal(Contract.AUTH_FILE_VERSION.IdentifyError, vResult)
    End Sub

    <Fact>
    Public Sub E3_authorisationRefusesOnThisMachine()
        Dim vSys As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))
        vSys.SecurityInfo(Contract.SYS_PRM_LASTACCESS) = Today.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)

        ' The disk serial that the licence is bound to cannot be read here (kernel32), so the check stops.
        Assert.ThrowsAny(Of Exception)(Function() vSys.getAuthorizedStatus(Contract.AUTH_FILE_VERSION.Current, ""))

        ' Without a disk serial the check gets as far as the network adapter, and since the file
        ' records none it reports MacNotFound.
        vSys.SecurityInfo.Remove(Contract.SYS_PRM_HDD_SERIAL)
        Assert.Equal(Contract.AUTH_RESULTS.MacNotFound, vSys.getAuthorizedStatus(Contract.AUTH_FILE_VERSION.Current, ""))

        ' Once an uninstall date is set, authorisation is expected to fail with a message saying
        ' the product was already removed.
        vSys.SecurityInfo(Contract.SYS_PRM_UNINSTALLED) = "2020/01/01"
        Assert.Contains("既に削除", Assert.ThrowsAny(Of Exception)(Function() vSys.getAuthorizedStatus(Contract.AUTH_FILE_VERSION.Current, "")).Message)

        Assert.Equal(Today.AddYears(1).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), vSys.getLimitedDate())
        ' The limit date is stored in the registry and read back as a Date.
        vSys.setLimitDateToReg(New Date(2030, 4, 1))
        Assert.Equal(New Date(2030, 4, 1), vSys.getLimitDateFromReg())
    End Sub

    <Fact>
    Public Sub timeLimitBranches()
        Dim vTrial As Contract = newContract(Contract.TRIAL_DIV.RegisteredTrial, Today.AddDays(-1))
        ' A registered trial whose limit was yesterday is over its limit; 5 days ahead gives a
        ' warning; 30 days ahead is OK.
        Assert.Equal(Contract.AUTH_RESULTS.OverTimeLimit, vTrial.getTimeLimitStatus())
        vTrial.SecurityInfo(Contract.SYS_PRM_TIMELIMIT) = Today.AddDays(5).ToString("yyyy/MM/dd")
        Assert.Equal(Contract.AUTH_RESULTS.WarningTimeLimit, vTrial.getTimeLimitStatus())
        vTrial.SecurityInfo(Contract.SYS_PRM_TIMELIMIT) = Today.AddDays(30).ToString("yyyy/MM/dd")
        Assert.Equal(Contract.AUTH_RESULTS.OK, vTrial.getTimeLimitStatus())

        ' A contract warns from its alert date; a limit that is no date is refused.
        Dim vContract As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddDays(30))
        ' The alert date lies after the limit and has not come yet, so the status stays OK; an
        ' alert date of today gives the warning.
        vContract.SecurityInfo(Contract.SYS_PRM_TIMELIMIT_ALERT) = Today.AddDays(40).ToString("yyyy/MM/dd")
        Assert.Equal(Contract.AUTH_RESULTS.OK, vContract.getTimeLimitStatus())
        vContract.SecurityInfo(Contract.SYS_PRM_TIMELIMIT_ALERT) = Today.ToString("yyyy/MM/dd")
        Assert.Equal(Contract.AUTH_RESULTS.WarningTimeLimit, vContract.getTimeLimitStatus())
        ' A limit that cannot be read as a date is reported as IllegalOperationForDate instead of
        ' raising an error.
        vContract.SecurityInfo(Contract.SYS_PRM_TIMELIMIT) = "never"
        Assert.Equal(Contract.AUTH_RESULTS.IllegalOperationForDate, vContract.getTimeLimitStatus())

        ' A free trial keeps the earlier limit of the registry, whatever the file says, and writes it back.
        Dim vFree As Contract = newContract(Contract.TRIAL_DIV.FreeTrial, Today.AddDays(30))
        ' The file gets a limit 30 days ahead and the registry one of yesterday; the earlier
        ' registry date wins, and the read-back shows it was written to the file.
        vFree.isSetData(True)
        vFree.setLimitDateToReg(Today.AddDays(-1))
        Assert.Equal(Contract.AUTH_RESULTS.OverTimeLimit, vFree.getTimeLimitStatus())
        Dim vRead As New Contract
        vRead.isGetData(False, oUtil.getVxdPath())
        Assert.Equal(Today.AddDays(-1).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), vRead.getLimitedDate())
    End Sub

    <Fact>
    Public Sub E4_contractQuestionsFromTheLoadedTables()
        Dim vSys As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))

        ' A normal contract with the standard run mode has the symbol "V".
        Assert.Equal("V", vSys.getSymbol())
        Assert.Equal(Contract.RUN_SYMBOL.Standard, vSys.getRunMode())
        Assert.Equal(5, vSys.getSPnumberInt())
        Assert.Equal(201610, vSys.getNextEJnumber())
        ' Unit DP is set and gives "小"; DJ is 0 and gives an empty string.
        Assert.Equal("小", vSys.getContract(Contract.HAS_CONTRACT.DP, False))
        Assert.Equal("", vSys.getContract(Contract.HAS_CONTRACT.DJ, False))
        Assert.True(vSys.hasSubject(11))
        Assert.Equal("11,12", vSys.getUsableSubjectCodes())
        Assert.Equal("25名限定", vSys.getLimitedStudentsName(True))
        ' Only the DP unit is contracted and EJ is 0, so the product is EtrOnly.
        Assert.Equal(Contract.PRODUCT_CONTRACT.EtrOnly, Contract.getProductContract(vSys))

        ' The copy is independent: setting EJ on it makes it EtrEj while the original stays
        ' EtrOnly.
        Dim vCopy As Contract = vSys.DeepCopy()
        vCopy.ContractInfo(Contract.contract_EJ) = 1
        Assert.Equal(Contract.PRODUCT_CONTRACT.EtrEj, Contract.getProductContract(vCopy))
        Assert.Equal(Contract.PRODUCT_CONTRACT.EtrOnly, Contract.getProductContract(vSys))
    End Sub

    <Fact>
    Public Sub trialDivisionsAndRunModesMakeTheSymbol()
        Dim vSys As Contract = newContract(Contract.TRIAL_DIV.FreeTrial, Today.AddYears(1))
        ' The trial division adds a letter: F for a free trial, R for a registered one; the run
        ' mode changes the first letter, so Julius with a presentation gives "UP" and Lite gives
        ' "L".
        Assert.Equal("VF", vSys.getSymbol())
        vSys.ContractInfo("TrialDiv") = CInt(Contract.TRIAL_DIV.RegisteredTrial)
        Assert.Equal("VR", vSys.getSymbol())
        vSys.ContractInfo("TrialDiv") = CInt(Contract.TRIAL_DIV.Presentation)
        vSys.SecurityInfo(Contract.SYS_PRM_STUDENTONLY) = CInt(Contract.RUN_SYMBOL.Julius)
        Assert.Equal("UP", vSys.getSymbol())
        vSys.ContractInfo("TrialDiv") = CInt(Contract.TRIAL_DIV.NotDemo)
        vSys.SecurityInfo(Contract.SYS_PRM_STUDENTONLY) = CInt(Contract.RUN_SYMBOL.Lite)
        Assert.Equal("L", vSys.getSymbol())
        ' For the EJ content the trial division of this contract is NotDemo.
        Assert.Equal(Contract.TRIAL_DIV.NotDemo, vSys.getTrialDiv(modJudge.CONTENT_DIV.EJ))
    End Sub

    <Fact>
    Public Sub shortTermsAndExpiredContracts()
        Dim vSys As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))
        ' A short-term window from yesterday to tomorrow, covering today, for both the DJ unit and
        ' the students.
        Dim vStart As String = Today.AddDays(-1).ToString("yyyy/MM/dd")
        Dim vEnd As String = Today.AddDays(1).ToString("yyyy/MM/dd")
        vSys.ContractInfo(Contract.SYS_PRM_SHORTTERM_DJ_START) = vStart
        vSys.ContractInfo(Contract.SYS_PRM_SHORTTERM_DJ_END) = vEnd
        vSys.ContractInfo(Contract.SYS_PRM_SHORTTERM_STUDENTS_START) = vStart
        vSys.ContractInfo(Contract.SYS_PRM_SHORTTERM_STUDENTS_END) = vEnd

        ' DJ is 0 in the contract, yet the running short term makes it "中"; with True the short
        ' term is left out and the answer is empty.
        Assert.Equal("中", vSys.getContract(Contract.HAS_CONTRACT.DJ, False))
        Assert.Equal("", vSys.getContract(Contract.HAS_CONTRACT.DJ, True))
        ' A running student short term lifts the limit to Integer.MaxValue; with True the
        ' contracted limit of 25 is returned.
        Assert.Equal(Integer.MaxValue, vSys.getLimitedStudentCount(False))
        Assert.Equal(25, vSys.getLimitedStudentCount(True))

        ' A short term that ended yesterday no longer counts.
        vSys.ContractInfo(Contract.SYS_PRM_SHORTTERM_DJ_END) = Today.AddDays(-1).ToString("yyyy/MM/dd")
        Assert.Equal("", vSys.getContract(Contract.HAS_CONTRACT.DJ, False))

        ' Once the time limit has passed, the unit is still shown, in parentheses: "(小)".
        vSys.SecurityInfo(Contract.SYS_PRM_TIMELIMIT) = Today.AddDays(-1).ToString("yyyy/MM/dd")
        Assert.Equal("(小)", vSys.getContract(Contract.HAS_CONTRACT.DP, False))

        ' A contract with the e-Judge only.
        vSys.ContractInfo(Contract.contract_DP) = 0
        vSys.ContractInfo(Contract.contract_EJ) = 1
        Assert.False(vSys.hasEtrContract())
        Assert.Equal("ｅジャッジ", Contract.getAplTitle(vSys))
    End Sub

    <Fact>
    Public Sub E5_contractInTheEtr10Database()
        ' This test needs the SQL Server instance named in etr10.env and the sa login; a random
        ' schema name keeps runs apart.
        oUtil.DBtype = dbItem.DB_TYPE.SQLSV
        oUtil.MdbFileName = "localhost\LSOFTETR10DB"
        oUtil.DBUserName = "sa"
        oUtil.DBSchemeName = "etr10_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        oDbItem = New dbItems.sql.sqlDbItem(New List(Of dbModifies.dbModifyBase), Nothing, Nothing)
        Dim vConn As Common.DbConnection = getDBConnection(Nothing, oUtil.MdbFileName, "", oSystemInfo.SystemName, oUtil.DBUserName, oUtil.DBSchemeName, 5)
        oDbItem.Conn = vConn
        Try
            ' etr10.sql is run one line at a time, with lines starting with "--" skipped, so every
            ' statement in it has to fit on one line.
            For Each vLine As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "etr10.sql"))
                If Not vLine.StartsWith("--") Then dbItem.executeSQL(vConn, vLine)
            Next
            dbItem.executeSQL(vConn, "INSERT INTO c_subject VALUES (11, N'算数'); INSERT INTO c_subject VALUES (21, N'数学'); INSERT INTO c_subject VALUES (31, N'数学Ⅰ')")
            dbItem.executeSQL(vConn, "INSERT INTO m_config VALUES ('master', 'C:\lsdt', 'C:\materials')")
            ' The contract row: DP, DJ and EJ on, DH off, subjects 11 and 21 on and 26 to 28 off.
            dbItem.executeSQL(vConn, "INSERT INTO t_contract (init_key, id, passwd, name, trial_div, is_limited_student, dp, dj, dh, ej, student_only, [11], [21], [26], [27], [28]) " &
                                     "VALUES ('KEY1', 'A0001', 'pw', N'青空中学校', 0, 0, 1, 1, 0, 1, 0, 1, 1, 0, 0, 0)")

            Dim vSys As Contract = Contract.getNewContract(vConn, "KEY1", Today.AddYears(1), Today.AddYears(1).AddMonths(-1), 5, 201606)
            ' The licence code is the ID and the password joined by "-".
            Assert.Equal("A0001-pw", vSys.LicenseCode)
            vSys.saveToTable()
            ' setCreateDate fills created for the row with this key, which the count below checks.
            vSys.setCreateDate(vConn, "KEY1")
            oSys = vSys

            Dim vFromDB As Contract = Contract.getSysFromDB(vConn, "A0001-pw")
            Assert.Equal("青空中学校", vFromDB.UserInfo("Name"))
            Assert.Equal(Today.AddYears(1).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), vFromDB.getLimitedDate())
            Assert.True(Contract.hasContract(vConn, "A0001-pw", Contract.HAS_CONTRACT.DJ))
            Assert.False(Contract.hasContract(vConn, "A0001-pw", Contract.HAS_CONTRACT.DH))
            Assert.True(Contract.hasMasterRecord(vConn))
            Assert.Equal(Contract.AUTH_RESULTS.OK, vSys.getDBmatchStatus())
            Assert.Equal(1, dbItem.getRecordCount(vConn, "t_contract", "init_key = 'KEY1' AND created IS NOT NULL"))

            Contract.registerTable(vConn, "A0001-pw", "", "m_config")
            Assert.True(Contract.getIsExistsMyLicense(vConn, "A0001-pw", "m_config"))
            ' The m_config entry of A0001-pw is copied for B0002-pw, which then counts as entered.
            Contract.duplicateTableByLicense(vConn, "m_config", "A0001-pw", "B0002-pw")
            Assert.True(Contract.isEntried(vConn, "B0002-pw", "m_config"))

            vSys.restructSubject(vConn, False)
            ' Among the subject columns given in the row, only 11 and 21 are 1, so two m_subject
            ' rows are expected for the licence.
            Assert.Equal(2, dbItem.getRecordCount(vConn, "m_subject", "license_code = 'A0001-pw'"))

            ' A child takes its units and subjects from the master contract of the database it joins.
            Dim vChild As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))
            vChild.setUsableContentsForChild(vConn)
            ' DJ comes from the master row, and subject 12, which the master lacks, is switched
            ' off.
            Assert.Equal(1, vChild.ContractInfo(Contract.contract_DJ))
            Assert.Equal(True, vChild.SubjectInfo(11))
            Assert.Equal(False, vChild.SubjectInfo(12))

            Assert.True(vSys.isConnectiveMDB(oUtil.MdbFileName, False))
            Assert.True(vSys.isConnectiveForJudgeClient(oUtil.MdbFileName, False))
            ' The master's service pack becomes 4 while vSys has 5, so the connection check is
            ' expected to fail with the mismatch message.
            dbItem.executeSQL(vConn, "UPDATE t_contract SET sp_no = 4 WHERE is_master = 1")
            Assert.Contains("サービスパック番号が異なります", Assert.ThrowsAny(Of Exception)(Function() vSys.isConnectiveMDB(oUtil.MdbFileName, False)).Message)
        Finally
            dbItem.Disconnect(vConn)
        End Try
    End Sub

    <Fact>
    Public Sub E6_onlineCallsAreRefusedByTheStandIn()
        Dim vPort As Integer = getFreePort()
        ' The licence web server runs on the free port and is stopped in Finally.
        Dim vServer As Net.HttpListener = LicenseWebServer.LicenseWebServer.Start(vPort)
        Dim vUri As String = "http://localhost:" & vPort.ToString
        Try
            ' An unknown init key gives Nothing rather than an error.
            Assert.Null(Contract.getNewContractOnline(vUri & "/init", "ABCD1234", 5, 201606))

            Dim vSys As Contract = newContract(Contract.TRIAL_DIV.NotDemo, Today.AddYears(1))
            vSys.isSetData(True)
            Assert.Equal("", vSys.getWebAPIbyIDandPW(vUri & "/api"))

            ' checkUsableByOnLine is private, so it is called by reflection; any exception it
            ' raises arrives wrapped in a TargetInvocationException.
            Dim vCheck As MethodInfo = GetType(Contract).GetMethod("checkUsableByOnLine", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim vEx As TargetInvocationException = Assert.Throws(Of TargetInvocationException)(Function() vCheck.Invoke(vSys, New Object() {vUri & "/usable", util.ENCODE_DIV.UTF8NotBOM}))
            Assert.Contains("登録されていないユーザーです。", vEx.InnerException.Message)
        Finally
            vServer.Stop()
        End Try

        ' With no server to answer, a new contract cannot be had.
        Assert.Contains("コード-9", Assert.ThrowsAny(Of Exception)(Function() Contract.getNewContractOnline(vUri & "/init", "ABCD1234", 5, 201606)).Message)
    End Sub

End Class

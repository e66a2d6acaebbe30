Option Explicit On
Option Strict Off

Imports System.Runtime.InteropServices
Imports drabeTia
Imports drabeTia.dbItems
Imports etr10lib.utils


Namespace contracts

    ''' <summary>[System.vxd]顧客情報・契約情報・システム情報・Verファイル情報 を扱う</summary>
    Public Class Contract
        Implements IDisposable
        Implements ICloneable


#Region "キー定数"
        ''' <summary>
        ''' Integer keys into SubjectInfo for the three subjects that can also be switched on
        ''' through their own short-term start/end window. restructSubject, getContract and
        ''' getSysFromDB pick these codes out by value, and isReadCurData makes sure the MK key
        ''' always exists.
        ''' </summary>
        Public Const SUBJECT_CODE_KK As Integer = 27
        Public Const SUBJECT_CODE_EK As Integer = 26
        Public Const SUBJECT_CODE_MK As Integer = 28

        ''' <summary>
        ''' Number of days added to the current time when isSetData finds SecurityInfo has no
        ''' TimeLimit, or one that does not parse as a date. The result is stored as invariant
        ''' yyyy/MM/dd text.
        ''' </summary>
        Public Const ADDITIONAL_TRIAL_LIMIT_DAYS As Integer = 90

        ''' <summary>
        ''' Single letters that getSymbol joins together. The first is the run-mode letter; Child
        ''' falls back to the standard letter. An optional trial letter follows: Lite with a
        ''' registered trial gives "LR", while a standard non-demo run gives "V" alone.
        ''' </summary>
        Public Const RUN_SYMBOL_STANDARD As String = "V"
        Public Const RUN_SYMBOL_JULIUS As String = "U"
        Public Const RUN_SYMBOL_FREE_TRIAL As String = "F"
        Public Const RUN_SYMBOL_REGISTERED_TRIAL As String = "R"
        Public Const RUN_SYMBOL_PRESENTATION As String = "P"
        Public Const RUN_SYMBOL_LITE As String = "L"

        ''' <summary>
        ''' Keys of ContractInfo. The student-count key holds a code, not a head count.
        ''' getLimitedStudentCount maps that code to a number, but saveToTable and isConnectiveMDB
        ''' store and compare the raw code. DP holds a CONTRACT_DP_DETAIL value; DJ, DH and ej hold
        ''' 0 or 1.
        ''' </summary>
        Public Const contract_STUDENT_COUNT As String = "isLimitedStudent"
        Public Const contract_DP As String = "DP"
        Public Const contract_DJ As String = "DJ"
        Public Const contract_DH As String = "DH"
        Public Const contract_EJ As String = "ej"

        ''' <summary>
        ''' Keys of SecurityInfo. LastAccess and TimeLimit are always written as yyyy/MM/dd with the
        ''' invariant culture and parsed back the same way. getNewContract and getSysFromDB fill the
        ''' J variant alongside the main key; getNewContract also fills the alert keys.
        ''' </summary>
        Public Const SYS_PRM_LASTACCESS As String = "LastAccess"
        Public Const SYS_PRM_TIMELIMIT As String = "TimeLimit"
        Public Const SYS_PRM_TIMELIMIT_J As String = "TimeLimitJ"

        ''' <summary>
        ''' MacAddr and HDDserial tie the file to one machine and are checked by isExistsMacAddr and
        ''' isMatchHDDserial. A non-empty UnInstalled value makes getAuthorizedStatus throw.
        ''' StudentOnly holds a RUN_SYMBOL value that getRunMode casts back.
        ''' </summary>
        Public Const SYS_PRM_MAC_ADDR As String = "MacAddr"
        Public Const SYS_PRM_HDD_SERIAL As String = "HDDserial"
        Public Const SYS_PRM_UNINSTALLED As String = "UnInstalled"
        Public Const SYS_PRM_STUDENTONLY As String = "StudentOnly"

        Public Const SYS_PRM_TIMELIMIT_ALERT As String = "TimeLimitAlert"
        Public Const SYS_PRM_TIMELIMIT_ALERT_J As String = "TimeLimitAlertJ"

        ''' <summary>
        ''' Service-pack number. It must be numeric wherever getHashTable reads it with the numeric
        ''' flag, and isConnectiveMDB and isConnectiveForJudgeClient require it to equal the remote
        ''' sp_no column.
        ''' </summary>
        Public Const SYS_PRM_SERVICEPACK As String = "ServicePack"

        ''' <summary>
        ''' Periodic update number in yyyyMM form. getEJnumber inserts a fixed default when the key
        ''' is absent, and getEJCurrentDate and getNextEJnumber slice it by character position.
        ''' </summary>
        Public Const SYS_PRM_EJNUM As String = "ejNumber"


        ''' <summary>
        ''' Start/end key pairs in ContractInfo, one pair per short-term window. A window counts
        ''' only when both values parse as dates, and both ends are inclusive. isGetCurData drops
        ''' any pair whose two values are both empty strings.
        ''' </summary>
        Public Const SYS_PRM_SHORTTERM_STUDENTS_START As String = "unlimitedStart"
        Public Const SYS_PRM_SHORTTERM_STUDENTS_END As String = "unlimitedEnd"

        Public Const SYS_PRM_SHORTTERM_DP_START As String = "DPstart"
        Public Const SYS_PRM_SHORTTERM_DP_END As String = "DPend"

        Public Const SYS_PRM_SHORTTERM_DJ_START As String = "DJstart"
        Public Const SYS_PRM_SHORTTERM_DJ_END As String = "DJend"

        Public Const SYS_PRM_SHORTTERM_DH_START As String = "DHstart"
        Public Const SYS_PRM_SHORTTERM_DH_END As String = "DHend"

        Public Const SYS_PRM_SHORTTERM_EK_START As String = "eikenStart"
        Public Const SYS_PRM_SHORTTERM_EK_END As String = "eikenEnd"

        Public Const SYS_PRM_SHORTTERM_KK_START As String = "kankenStart"
        Public Const SYS_PRM_SHORTTERM_KK_END As String = "kankenEnd"

        Public Const SYS_PRM_SHORTTERM_MK_START As String = "sukenStart"
        Public Const SYS_PRM_SHORTTERM_MK_END As String = "sukenEnd"

        Public Const SYS_PRM_SHORTTERM_EJ_START As String = "ejStart"
        Public Const SYS_PRM_SHORTTERM_EJ_END As String = "ejEnd"

        Public Const SYS_PRM_ACCESS_KEY As String = "AccessKey"


        ''' <summary>
        ''' Subject codes known to the class, in a fixed order. It is an instance field, not Shared,
        ''' so the Shared getNewContract and the method getUsableSubjectCodes create a throwaway
        ''' Contract just to read it. getNewContract reads one Boolean column per code, named by the
        ''' code's digits.
        ''' </summary>
        Public SUBJECT_CODES() As Integer = {SUBJECT_CODE_DPLA,
                                             SUBJECT_CODE_DPMA,
                                             13,
                                             14,
                                             15,
                                             21,
                                             22,
                                             23,
                                             24,
                                             25,
                                             SUBJECT_CODE_EK,
                                             SUBJECT_CODE_KK,
                                             SUBJECT_CODE_MK,
                                             31,
                                             32,
                                             33,
                                             34,
                                             35,
                                             36,
                                             37,
                                             40,
                                             41,
                                             42,
                                             43,
                                             44,
                                             45,
                                             52,
                                             53,
                                             131,
                                             151,
                                             152,
                                             153}


        ''' <summary>
        ''' For free trials, saveToTable stores this value in secA, secV and protect_key.
        ''' getDBmatchStatus later accepts a free-trial license only when secV equals it.
        ''' </summary>
        Public Const TRIAL_VXD_PASSWORD As String = "trial"

        Public Const ALERT_REGISTAERED_WARNING_DAYS As Integer = 10

        ''' <summary>
        ''' License code of the template rows. registerTable copies from it when no template is
        ''' given, and duplicateTableByLicense keeps is_master only when copying from it.
        ''' </summary>
        Private Const MASTER_RECORD_LICENSE As String = "master"
        ''' <summary>
        ''' Column that scopes every per-license row. duplicateTableByLicense and registerTable
        ''' replace it with the target license while copying every other column verbatim.
        ''' </summary>
        Private Const LICENSE_FIELD_NAME As String = "license_code"
        ''' <summary>
        ''' Labels used by getLimitedStudentsName: the first for an unlimited count, the second as a
        ''' suffix appended after a number.
        ''' </summary>
        Private Const NON_LIMITED_STUDENTS As String = "無制限"
        Private Const LIMITED_STUDENTS As String = "名限定"
        ''' <summary>
        ''' Short names returned by getSchoolcontract and getSubjectcontract when a unit is active.
        ''' They are wrapped in parentheses once today is after TimeLimit.
        ''' </summary>
        Private Const contractED_DP As String = "小"
        Private Const contractED_DJ As String = "中"
        Private Const contractED_DH As String = "高"
        Private Const contractED_KK As String = "漢検"
        Private Const contractED_EK As String = "英検"
        Private Const contractED_MK As String = "数検"
        ''' <summary>
        ''' When the DP detail is Junior3 or Junior6, restructSubject inserts only these two codes.
        ''' SUBJECT_CODE_DPLA is also the lower bound of the DP code range there.
        ''' </summary>
        Private Const SUBJECT_CODE_DPLA As Integer = 11
        Private Const SUBJECT_CODE_DPMA As Integer = 12
        ''' <summary>
        ''' Returned by getInitKey only when getHashTable yields Nothing.
        ''' </summary>
        Private Const DEFAULT_INIT_KEY As String = "XXXXXXXX"

#End Region


        ''' <summary>[System.vxd用ENUM]実行モード</summary>
        Public Enum contractS_MODE
            Parent = 0
            Child = 1
            Julius = 2
            Lite = 3
        End Enum

        ''' <summary>[System.vxd用ENUM]Vxdファイルバージョン</summary>
        Public Enum VXD_VERSION
            ''' <summary>
            ''' isReadCurData sets this from the spelling of the contract section header. When the
            ''' value is e7, isSetData writes the older spelling back, so the file keeps the header
            ''' it was read with. The value stays Unknown when neither header appears.
            ''' </summary>
            Unknown = 0
            e7 = 7
            e10 = 10
        End Enum

        ''' <summary>[System.vxd用ENUM]Vxdファイル存在状態</summary>
        Public Enum AUTH_FILE_VERSION
            ''' <summary>
            ''' Result of isGetData. NotExist means no file was found even after recovery,
            ''' IdentifyError means the file could not be parsed even after recovery, and Current
            ''' means success.
            ''' </summary>
            NotExist = -1
            IdentifyError = 0
            Current = 1
            Old = 2
        End Enum

        ''' <summary>[System.vxd用ENUM]ファイルの認可結果</summary>
        Public Enum AUTH_RESULTS
            ''' <summary>
            ''' Outcome codes returned by getAuthorizedStatus, getTimeLimitStatus and
            ''' getDBmatchStatus. WarningTimeLimit replaces OK when the limit date is near, and
            ''' OverTimeLimit applies once the limit has passed.
            ''' </summary>
            OK = 0
            UnknownReason = 1
            MacNotFound = 2
            NotMatchHDDserial = 3
            IllegalOperationForDate = 4
            OverTimeLimit = 5
            WarningTimeLimit = 6
            ReadFromOldVxd = 7
            NotMatchMDBinfoMacAddr = 8
            NotMatchMDBinfoHDDvol = 9
            UnInstalled = 11
            NotFileExists = 12
            NotAuthorizedOnRegisteredTrial = 13
            NotTrialDataBese = 14
            NotDataBaseUnlocked = 15
            SystemFileBroken = 16
            DataBaseBroken = 17
            HasNotAuthorized = 18
        End Enum

        ''' <summary>[System.vxd用ENUM]trialの種類</summary>
        Public Enum TRIAL_DIV
            ''' <summary>
            ''' getTrialDiv reads this from TrialDiv (ETR) or TrialDivJ (EJ); a missing TrialDiv
            ''' means NotDemo. getNewContract treats a trial_div column value of 2 as
            ''' RegisteredTrial.
            ''' </summary>
            NotDemo = 0
            FreeTrial = 1
            RegisteredTrial = 2
            Presentation = 3
        End Enum

        ''' <summary>[System.vxd用ENUM]契約種類（小） </summary>
        Public Enum CONTRACT_DP_DETAIL
            ''' <summary>
            ''' These values are compared numerically. setUsableContentsForChild lets a smaller row
            ''' value replace a larger non-Standard one, and isConnectiveMDB treats LowOnly as
            ''' Standard. restructSubject limits Junior3 and Junior6 to the two DP codes.
            ''' </summary>
            None = 0
            Standard = 1
            LowOnly = 2
            Junior3 = 3
            Junior6 = 4
        End Enum

        ''' <summary>[System.vxd用ENUM]契約種類（中） </summary>
        Public Enum CONTRACT_DJ_DETAIL
            None = 0
            Standard = 1
        End Enum

        ''' <summary>[System.vxd用ENUM]契約種類（高） </summary>
        Public Enum CONTRACT_DH_DETAIL
            None = 0
            Standard = 1
        End Enum

        ''' <summary>[System.vxd用ENUM]契約種類 </summary>
        Public Enum HAS_CONTRACT
            ''' <summary>
            ''' Selector for getContract and hasContract. Only hasContract handles Plus, where it
            ''' means any of the ek, kk or mk columns is set; getContract returns an empty string
            ''' for it.
            ''' </summary>
            DP = 0
            DJ = 1
            DH = 2
            EK = 3
            KK = 4
            ej = 5
            Plus = 11
            MK = 6
        End Enum

        ''' <summary>[System.vxd用ENUM]動作プログラム </summary>
        Public Enum RUN_SYMBOL
            ''' <summary>
            ''' Stored numerically under StudentOnly and in the student_only column, and cast
            ''' straight back by getRunMode and isConnectiveMDB. The numeric values must therefore
            ''' stay stable.
            ''' </summary>
            Standard = 0
            Child = 1
            Julius = 2
            Lite = 3
        End Enum

        ''' <summary>[System.vxd用ENUM] </summary>
        Private Enum OLD_SYSTEM_MODE
            ''' <summary>
            ''' Parser state in isReadCurData: it names the table that the following key=value lines
            ''' go to. osmLogin is the start state, so lines before any header land in UserInfo.
            ''' </summary>
            osmLogin = 0
            osmcontract = 1
            osmSubject = 2
            osmSecurity = 3
        End Enum

        ''' <summary>[System.vxd用保持変数]顧客情報 </summary>
        ''' <returns>Hashtable</returns>
        Public Property UserInfo() As Hashtable
            Get
                ' All four properties return the live tables, not copies. Editing them changes
                ' this object's state, and isSetData later writes that state to the file. DeepCopy
                ' is the way to obtain independent tables.
                Return vUserInfo
            End Get
            Set(ByVal value As Hashtable)
                ' The setter installs the given table as is, with no copy. The factory methods use
                ' this with setContractValue, and DeepCopy uses it to install cloned tables.
                vUserInfo = value
            End Set
        End Property
        ''' <summary>[System.vxd用保持変数]契約情報 </summary>
        ''' <returns>Hashtable</returns>
        Public Property ContractInfo() As Hashtable
            Get
                Return vContractInfo
            End Get
            Set(ByVal value As Hashtable)
                vContractInfo = value
            End Set
        End Property
        ''' <summary>[System.vxd用保持変数]教科情報 </summary>
        ''' <returns>Hashtable</returns>
        Public Property SubjectInfo() As Hashtable
            Get
                ' Keys are boxed Integers (subject codes) and values are Booleans. A String key
                ' such as "27" never matches the Integer 27, which is why getHashTable and
                ' setContractValue have Integer overloads.
                Return vSubjectInfo
            End Get
            Set(ByVal value As Hashtable)
                vSubjectInfo = value
            End Set
        End Property
        ''' <summary>[System.vxd用保持変数]起動条件 </summary>
        ''' <returns>Hashtable</returns>
        Public Property SecurityInfo() As Hashtable
            Get
                ' Holds the machine-binding keys and the date keys. isSetData updates LastAccess,
                ' TimeLimit and MacAddr here before every write, and several getters add missing
                ' keys as a side effect.
                Return vSecurityInfo
            End Get
            Set(ByVal value As Hashtable)
                vSecurityInfo = value
            End Set
        End Property


        ''' <summary>認証コード [ライセンスID]-[パスワード]</summary>
        Public ReadOnly Property LicenseCode() As String
            Get
                ' An explicit UserKey wins. Otherwise the code is ID and Passwd joined by a
                ' hyphen, so ID "A1" and Passwd "b2" give "A1-b2". Both fallback getters throw
                ' when their key is missing. This value is the license_code used in the
                ' per-license table queries.
                If vUserInfo.ContainsKey("UserKey") = True Then
                    LicenseCode = vUserInfo("UserKey").ToString
                Else
                    Return getUserLicenseID() & "-" & getUserPassword()
                End If
            End Get
        End Property

        ''' <summary>認証VXDファイル形式</summary>
        Public Property VxdVersion() As VXD_VERSION
            Get
                Return vVxdVersion
            End Get
            Set(ByVal value As VXD_VERSION)
                vVxdVersion = value
            End Set
        End Property

#Region "member variables"
        ''' <summary>
        ''' Backing fields for the properties. The constructor gives each one an empty table, so
        ''' none is Nothing after construction. isGetData and restructSubject clear them in place;
        ''' setUsableContentsForChild replaces vSubjectInfo.
        ''' </summary>
        Private vUserInfo As Hashtable
        Private vContractInfo As Hashtable
        Private vSubjectInfo As Hashtable
        Private vSecurityInfo As Hashtable
        Private vVxdVersion As VXD_VERSION
        ''' <summary>コンピュータボリュームシリアル値を取得する</summary>
        ''' <param name="lpRootPathName">ドライブ名</param>
        ''' <param name="lpVolumeNameBuffer">r出値：ボリューム名が格納されるバッファ</param>
        ''' <param name="nVolumeNameSize">lpVolumeNameBufferに設定されるTCHAR単位で示したサイズ</param>
        ''' <param name="lpVolumeSerialNumber">コンピュータのボリュームシリアル値格納変数を取得する</param>
        ''' <param name="lpMaximumComponentLength">ファイル名の最大長を受け取る変数へのポインタ</param>
        ''' <param name="lpFileSystemFlags">ファイルシステムに関する様々なフラグ</param>
        ''' <param name="lpFileSystemNameBuffer">ファイルシステムの名称を収める変数へのポインタ</param>
        ''' <param name="nFileSystemNameSize">指定されたファイルシステム名バッファに設定される、TCHAR単位で示したサイズ</param>
        Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" _
         (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpRootPathName As String, _
          ByVal lpVolumeNameBuffer As System.Text.StringBuilder, _
          ByVal nVolumeNameSize As Integer, _
          ByRef lpVolumeSerialNumber As Integer, _
          ByVal lpMaximumComponentLength As Integer,
          ByVal lpFileSystemFlags As Integer, _
          ByVal lpFileSystemNameBuffer As System.Text.StringBuilder, _
          ByVal nFileSystemNameSize As Integer) As Integer

#End Region

        ''' <summary>初期化</summary>
        Public Sub New()
            ' Fields are first set to Nothing and then to fresh empty tables. A new instance
            ' therefore holds four empty tables and an Unknown version until isGetData or a
            ' factory method fills it.
            vUserInfo = Nothing
            vContractInfo = Nothing
            vSubjectInfo = Nothing
            vSecurityInfo = Nothing
            vVxdVersion = VXD_VERSION.Unknown
            '-------------------------------------------------------------
            vUserInfo = New Hashtable
            vContractInfo = New Hashtable
            vSubjectInfo = New Hashtable
            vSecurityInfo = New Hashtable
        End Sub

        ''' <summary>認証ファイルの存在確認とデータの取得を実行する</summary>
        ''' <param name="pIsRetry">不正な値を読み込んだ場合に再度取得を実行するかどうか</param>
        ''' <param name="pPath">認証ファイルのパス</param>
        ''' <returns>認証ファイルの状態</returns>
        Public Function isGetData(Optional ByVal pIsRetry As Boolean = True, Optional ByVal pPath As String = "") As AUTH_FILE_VERSION
            ' An empty path means the default file location from oUtil.getVxdPath(False).
            If pPath = String.Empty Then pPath = oUtil.getVxdPath(False)
            If IO.File.Exists(pPath) Then
                ' Success requires all four sections to be non-empty after parsing; see
                ' isReadCurData.
                If isGetCurData(pPath) = True Then
                    Return AUTH_FILE_VERSION.Current
                Else
                    ' On the first failure the half-filled tables are cleared, so the re-read
                    ' starts empty; otherwise Hashtable.Add would throw on keys already loaded.
                    ' The backup is then restored over the default file and the method calls
                    ' itself once with retry off. That recursive call passes no path, so it reads
                    ' the default location.
                    If pIsRetry Then
                        vUserInfo.Clear()
                        vContractInfo.Clear()
                        vSubjectInfo.Clear()
                        vSecurityInfo.Clear()
                        recovery()
                        Return isGetData(False)
                    Else
                        MessageBox.Show("システムファイルの読み込みに失敗しました。", oSystemInfo.getAplTitle(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                        Return AUTH_FILE_VERSION.IdentifyError
                    End If
                End If
            Else
                ' A missing file gets the same single recovery attempt. If no backup exists
                ' either, recovery changes nothing and the second call reports NotExist.
                If pIsRetry Then
                    recovery()
                    Return isGetData(False)
                Else
                    MessageBox.Show("システムファイルが見つかりません。", oSystemInfo.getAplTitle(), MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Return AUTH_FILE_VERSION.NotExist
                End If
            End If
        End Function

        ''' <summary>認証データ取得 等</summary>
        Private Function isGetCurData(ByVal pPath As String) As Boolean

            ' Any leftover .tmp file next to the system file is deleted before reading; isSetData
            ' does the same before writing.
            If IO.File.Exists(pPath & ".tmp") Then IO.File.Delete(pPath & ".tmp")
            If IO.File.Exists(pPath) = False Then Return False

            If isReadCurData(pPath) = False Then Return False

            ' Each window pair whose start and end are both empty strings is removed. Code that
            ' tests only whether the keys exist, such as saveToTable and isConnectiveMDB, then
            ' sees no window instead of an empty one.
            restructShortTermInfo(SYS_PRM_SHORTTERM_STUDENTS_START, SYS_PRM_SHORTTERM_STUDENTS_END)

            restructShortTermInfo(SYS_PRM_SHORTTERM_DP_START, SYS_PRM_SHORTTERM_DP_END)
            restructShortTermInfo(SYS_PRM_SHORTTERM_DJ_START, SYS_PRM_SHORTTERM_DJ_END)
            restructShortTermInfo(SYS_PRM_SHORTTERM_DH_START, SYS_PRM_SHORTTERM_DH_END)

            restructShortTermInfo(SYS_PRM_SHORTTERM_EK_START, SYS_PRM_SHORTTERM_EK_END)
            restructShortTermInfo(SYS_PRM_SHORTTERM_KK_START, SYS_PRM_SHORTTERM_KK_END)
            restructShortTermInfo(SYS_PRM_SHORTTERM_MK_START, SYS_PRM_SHORTTERM_MK_END)
            restructShortTermInfo(SYS_PRM_SHORTTERM_EJ_START, SYS_PRM_SHORTTERM_EJ_END)

            Return True

        End Function

        ''' <summary>
        ''' Removes a start/end pair from ContractInfo only when both keys exist and both values are
        ''' empty strings. A pair with one non-empty value, or with only one of the two keys, is
        ''' left exactly as read.
        ''' </summary>
        Private Sub restructShortTermInfo(ByVal pStartName As String, ByVal pEndName As String)
            If vContractInfo.Contains(pStartName) = True _
                    AndAlso vContractInfo.Contains(pEndName) = True _
                    AndAlso vContractInfo(pStartName).ToString = String.Empty _
                    AndAlso vContractInfo(pEndName).ToString = String.Empty Then

                vContractInfo.Remove(pStartName)
                vContractInfo.Remove(pEndName)
            End If
        End Sub

        ''' <summary>認証データ取得</summary>
        Private Function isReadCurData(ByVal path As String) As Boolean
            Dim line As String = String.Empty
            Dim i As Integer
            Dim workKey As String
            Dim workValue As String
            Dim pFind As Integer = 0
            Dim pMode As OLD_SYSTEM_MODE = OLD_SYSTEM_MODE.osmLogin
            Dim isChkLine As Boolean = False

            workKey = String.Empty
            workValue = String.Empty
            Dim subjectKey As Integer = 0
            i = 0


            'ライン単位での読込
            Using sr As New IO.StreamReader(path, util.getEncoding(util.ENCODE_DIV.utf7EUC))
                'バイナリデータ文字列へ
                line = drabeTia.cryptCtrl.DecryptString(sr.ReadToEnd(), "<ENCRYPTION_KEY>")
                sr.Close()
            End Using

            ' ラインをパース 
            Dim workLines() As String
            ' The whole file is read with the utf7EUC encoding and decrypted in one piece before
            ' it is split. Lines must therefore be separated by CRLF, which getCurImage and
            ' getLineFromInfoTable always produce.
            workLines = Split(line, vbCrLf)

            ' ハッシュテーブルに読込
            For i = 0 To workLines.Count - 1
                isChkLine = False

                ' Headers match after trimming and upper-casing, so letter case and surrounding
                ' spaces do not matter. The contract header has two spellings: the one getCurImage
                ' writes marks the file e10, the other marks it e7.
                If workLines(i).Trim().ToUpper() = "[UserInfo]".ToUpper() Then
                    pMode = OLD_SYSTEM_MODE.osmLogin
                    isChkLine = True
                ElseIf workLines(i).Trim().ToUpper() = "[contractInfo]".ToUpper() Then
                    pMode = OLD_SYSTEM_MODE.osmcontract
                    isChkLine = True
                    vVxdVersion = VXD_VERSION.e10
                ElseIf workLines(i).Trim().ToUpper() = "[ContructInfo]".ToUpper() Then
                    pMode = OLD_SYSTEM_MODE.osmcontract
                    isChkLine = True
                    vVxdVersion = VXD_VERSION.e7
                ElseIf workLines(i).Trim().ToUpper() = "[SubjectInfo]".ToUpper() Then
                    pMode = OLD_SYSTEM_MODE.osmSubject
                    isChkLine = True
                ElseIf workLines(i).Trim().ToUpper() = "[SecurityInfo]".ToUpper() Then
                    pMode = OLD_SYSTEM_MODE.osmSecurity
                    isChkLine = True
                ElseIf workLines(i).Trim().ToUpper() = "[contructInfo]".ToUpper() Then
                    pMode = OLD_SYSTEM_MODE.osmcontract
                    isChkLine = True
                End If

                If isChkLine = False Then
                    ' The line is split at the first '=' only, so a value may itself contain '='.
                    ' A line without '=', including a blank line, yields an empty key and is
                    ' skipped. Keys are not trimmed.
                    pFind = workLines(i).IndexOf("=")
                    If pFind >= 0 Then
                        ' For the line "Name=a=b", pFind is 4, the key is "Name" and the value is
                        ' "a=b".
                        workKey = workLines(i).Substring(0, pFind)
                        workValue = workLines(i).Substring(pFind + 1, workLines(i).Length - (pFind + 1))
                    Else
                        workKey = String.Empty
                        workValue = String.Empty
                    End If

                    If workKey <> String.Empty Then
                        Select Case pMode
                            Case OLD_SYSTEM_MODE.osmLogin
                                ' Hashtable.Add throws when a key repeats within one section. That
                                ' exception is not caught here; it leaves through isGetCurData and
                                ' isGetData.
                                UserInfo.Add(workKey, workValue)         ' 顧客情報 
                            Case OLD_SYSTEM_MODE.osmcontract
                                ContractInfo.Add(workKey, workValue)      '契約情報 
                            Case OLD_SYSTEM_MODE.osmSubject
                                ' Subject lines need a numeric key, which is stored as an Integer
                                ' so lookups by subject code match. Only the exact text "True"
                                ' enables a subject; any other value disables it. Lines with
                                ' non-numeric keys are dropped.
                                If IsNumeric(workKey) = True Then
                                    subjectKey = CType(workKey, Integer)
                                    If workValue = "True" Then
                                        SubjectInfo.Add(subjectKey, True)      ' 教科情報
                                    Else
                                        SubjectInfo.Add(subjectKey, False)
                                    End If
                                End If
                            Case OLD_SYSTEM_MODE.osmSecurity
                                SecurityInfo.Add(workKey, workValue)   '起動情報
                            Case Else

                        End Select
                    End If
                End If
            Next

            ' All four tables must have at least one entry. An empty section, or decrypted text
            ' with no recognised lines, makes the read fail and sends isGetData down its recovery
            ' path.
            If vUserInfo.Count > 0 _
                    AndAlso vContractInfo.Count > 0 _
                    AndAlso vSubjectInfo.Count > 0 _
                    AndAlso vSecurityInfo.Count > 0 Then
                ' Files with no MK subject line get one added as disabled. Later lookups such as
                ' getSubjectcontract for MK then find the key instead of throwing.
                If SubjectInfo.ContainsKey(SUBJECT_CODE_MK) = False Then SubjectInfo.Add(SUBJECT_CODE_MK, False)
                Return True
            Else
                Return False
            End If
        End Function


        ''' <summary>認可情報の書込み</summary>
        Public Function isSetData(Optional ByVal pAllowNotFound As Boolean = False, _
                                  Optional ByVal pPath As String = "") As Boolean
            Dim isResult As Boolean = False
            Dim keyMacAddr As String = String.Empty
            Dim nowTime As Date = Date.MinValue
            Dim vxdPath As String = String.Empty
            Dim vxdBody As String = String.Empty

            Try
                nowTime = Now
                ' For a SQLSV database the current time comes from the server through getNowTime,
                ' so LastAccess and any new TimeLimit follow the server clock. The shared
                ' connection is opened first when it is missing or closed.
                If oUtil.DBtype = dbItem.DB_TYPE.SQLSV Then
                    If oDbItem.Conn Is Nothing Then
                        oDbItem.Conn = getDBConnection(oDbItem.Conn, oUtil.MdbFileName, _
                                                       oUtil.MdbPassword, _
                                                       oSystemInfo.SystemName, _
                                                       oUtil.DBUserName,
                                                       oUtil.DBSchemeName, _
                                                       -1)
                    ElseIf oDbItem.Conn.State = ConnectionState.Closed Then
                        oDbItem.Conn = getDBConnection(oDbItem.Conn, oUtil.MdbFileName, _
                                                       oUtil.MdbPassword, _
                                                       oSystemInfo.SystemName, _
                                                       oUtil.DBUserName,
                                                       oUtil.DBSchemeName, _
                                                       -1)
                    End If

                    nowTime = getNowTime(oDbItem.Conn)
                End If

                vxdPath = pPath
                ' pAllowNotFound matters only when no explicit path is given, because only then is
                ' oUtil.getVxdPath called.
                If vxdPath = String.Empty Then vxdPath = oUtil.getVxdPath(pAllowNotFound)

                If IO.File.Exists(vxdPath & ".tmp") Then IO.File.Delete(vxdPath & ".tmp")

                ' LastAccess is refreshed on every write. isOlderLastAccess later fails when the
                ' stored date is after the current time, which is how a clock set backwards is
                ' detected.
                vSecurityInfo.Item(SYS_PRM_LASTACCESS) = nowTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                ' A missing or unparsable TimeLimit becomes now plus ADDITIONAL_TRIAL_LIMIT_DAYS.
                ' For example, a write made on day 1 gets a limit 90 days later. An existing valid
                ' date is never moved here.
                If vSecurityInfo.Contains(SYS_PRM_TIMELIMIT) = False Then
                    vSecurityInfo.Add(SYS_PRM_TIMELIMIT, nowTime.AddDays(ADDITIONAL_TRIAL_LIMIT_DAYS).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                ElseIf IsDate(SecurityInfo(SYS_PRM_TIMELIMIT)) = False Then
                    vSecurityInfo.Item(SYS_PRM_TIMELIMIT) = nowTime.AddDays(ADDITIONAL_TRIAL_LIMIT_DAYS).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                End If

                ' A missing, empty or all-zero stored MAC is replaced by the current one. A real
                ' stored MAC is replaced only when the lookup returned a real address, so an
                ' all-zero lookup result never overwrites a good value.
                keyMacAddr = getMacAddress()
                If vSecurityInfo.Contains(SYS_PRM_MAC_ADDR) = False Then
                    vSecurityInfo.Add(SYS_PRM_MAC_ADDR, keyMacAddr)
                Else
                    If vSecurityInfo.Item(SYS_PRM_MAC_ADDR).ToString = String.Empty _
                            OrElse vSecurityInfo.Item(SYS_PRM_MAC_ADDR).ToString = "00:00:00:00:00:00" Then
                        vSecurityInfo.Item(SYS_PRM_MAC_ADDR) = keyMacAddr
                    ElseIf keyMacAddr <> "00:00:00:00:00:00" Then
                        vSecurityInfo.Item(SYS_PRM_MAC_ADDR) = keyMacAddr
                    End If
                End If

                ' Moves a lower-case contractTo key to ContractTo before the image is built.
                correctTable_String(vSecurityInfo, "contractTo", "ContractTo")

                vxdBody = getCurImage()
                ' Restores the older header spelling for files read as e7. The section contents
                ' are the same for both spellings.
                If vVxdVersion = VXD_VERSION.e7 Then
                    vxdBody = vxdBody.Replace("[contractInfo]", "[ContructInfo]")
                End If

                ' The file is overwritten (append False) with the encrypted image. The encoding
                ' and key must stay identical to those used by isReadCurData, or the next read
                ' fails.
                Using sw As New IO.StreamWriter(vxdPath, False, util.getEncoding(util.ENCODE_DIV.utf7EUC))
                    sw.Write(cryptCtrl.EncryptString(vxdBody, "<ENCRYPTION_KEY>"))
                    sw.Flush()
                    sw.Close()
                End Using

                isResult = True

            Catch axe As appException
                Throw axe
            Catch ex As Exception
                ' An access-denied file error becomes a hint about read-only files or missing
                ' write permission. Any other exception is rethrown, and appException passes
                ' through unchanged.
                If ex.Message.IndexOf("アクセスが拒否") > 0 Then
                    Throw New Exception("ファイルの書き込みに失敗しました。" & vbCrLf & "読み取り専用になっているか、このユーザーへの書き込み権限が設定されていない可能性があります。")
                Else
                    Throw ex
                End If
            End Try

            Return isResult

        End Function

        ''' <summary>キー値の訂正</summary>
        Private Sub correctTable_String(ByVal pTable As Hashtable, ByVal pWrongKey As String, _
                                        ByVal pRightKey As String)
            ' If the wrong key exists, its value moves to the right key when that key is absent or
            ' empty; a non-empty right value wins. The wrong key is always removed afterwards. Any
            ' exception is swallowed, leaving the table as far as the method got.
            Try
                If pTable.ContainsKey(pWrongKey) = True Then
                    If pTable.ContainsKey(pRightKey) = True Then
                        If pTable(pRightKey).ToString = String.Empty Then
                            pTable(pRightKey) = pTable(pWrongKey).ToString
                        End If
                    Else
                        pTable.Add(pRightKey, pTable(pWrongKey).ToString)
                    End If

                    pTable.Remove(pWrongKey)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>書込み用  </summary>
        Private Function getCurImage() As String
            ' The four sections are written in a fixed order, with the header spellings
            ' isReadCurData recognises. Within a section, key order follows Hashtable enumeration
            ' and is not stable; the reader does not depend on it.
            Dim workStr As New System.Text.StringBuilder
            workStr.Append("[UserInfo]" & vbCrLf)
            workStr.Append(getLineFromInfoTable(UserInfo))
            workStr.Append("[contractInfo]" & vbCrLf)
            workStr.Append(getLineFromInfoTable(ContractInfo))
            workStr.Append("[SubjectInfo]" & vbCrLf)
            workStr.Append(getLineFromInfoTable(SubjectInfo))
            workStr.Append("[SecurityInfo]" & vbCrLf)
            workStr.Append(getLineFromInfoTable(SecurityInfo))
            Return workStr.ToString
        End Function


        ''' <summary> Hashtable に蓄えている Line の取得 </summary>
        ''' <param name="pTbl">Hashtable</param>
        Private Function getLineFromInfoTable(ByVal pTbl As Hashtable) As String
            ' One key=value line is written per entry, each ended with CRLF. Values go through
            ' ToString, so Booleans become "True" or "False" (read back correctly) and Integer
            ' keys become digits. A key containing '=' or a value containing CRLF would not
            ' survive the round trip.
            Dim workKey As Object = Nothing
            Dim workLine As New System.Text.StringBuilder
            For Each workKey In pTbl.Keys
                workLine.Append(workKey.ToString)
                workLine.Append("=")
                workLine.Append(pTbl(workKey).ToString)
                workLine.Append(vbCrLf)
            Next
            Return workLine.ToString
        End Function

        ''' <summary>MACアドレスを取得する</summary>
        ''' <returns>MACアドレス</returns>
        Public Shared Function getMacAddress() As String
            ' Starts from the all-zero address, which is also the result when WMI throws or no
            ' adapter reports a MAC.
            Dim DEFAULT_MAC_ADDR As String = "00:00:00:00:00:00"

            Dim seachWMI As System.Management.ManagementObjectSearcher = Nothing
            Dim controllers As System.Management.ManagementObjectCollection = Nothing
            Dim controller As System.Management.ManagementObject = Nothing

            Try
                seachWMI = New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE MACAddress is not null")
                controllers = seachWMI.Get

                If Not controllers Is Nothing Then
                    ' Each IP-enabled adapter overwrites the result, so the last one enumerated
                    ' wins. An adapter without IP is used only while the result is still all-zero.
                    ' With adapter A (no IP) followed by B (IP), the result is B's MAC; with only
                    ' non-IP adapters, it is the first adapter's MAC.
                    For Each controller In controllers
                        If CType(controller.Item("IPEnabled"), Boolean) = True Then
                            Dim ar_ip() As String = CType(controller.Item("IPAddress"), String())
                            Dim ar_ipsubnet() As String = CType(controller.Item("IPSubnet"), String())
                            DEFAULT_MAC_ADDR = controller.Item("MacAddress").ToString()
                        ElseIf DEFAULT_MAC_ADDR = "00:00:00:00:00:00" Then
                            DEFAULT_MAC_ADDR = controller.Item("MacAddress").ToString()
                        End If
                    Next
                End If

                getMacAddress = DEFAULT_MAC_ADDR
            Catch axe As appException
                getMacAddress = "00:00:00:00:00:00"
            Catch ex As Exception
                getMacAddress = "00:00:00:00:00:00"
            Finally
                ' The searcher, the collection and the last adapter object are released on every
                ' path.
                util.DestroyObject(seachWMI)
                util.DestroyObject(controllers)
                util.DestroyObject(controller)
            End Try

        End Function

        ''' <summary>Windowsインストールドドライブのhddシリアルを取得する</summary>
        ''' <param name="isSupplyZero">8文字にならない場合は0で埋める</param>
        ''' <returns>hddシリアル値</returns>
        Public Shared Function getHDDvolSerial(ByVal isSupplyZero As Boolean) As String

            Dim VolumeSerialNo As Integer = 0
            Dim MaxComponentLength As Integer = 0
            Dim FileSystemFlags As Integer = 0
            Dim VolumeNameBuffer As New System.Text.StringBuilder(260)
            Dim FileSystemNameBuffer As New System.Text.StringBuilder(260)
            Dim pHexString As String = String.Empty

            ' Queries the volume holding Windows, whose root is the Windows drive plus a
            ' backslash. If the call fails, the serial keeps its initial 0.
            Dim workSerial As String = util.getWindowsDrive() & "\"
            GetVolumeInformation(workSerial, VolumeNameBuffer, 260, VolumeSerialNo, MaxComponentLength, FileSystemFlags, FileSystemNameBuffer, 260)

            ' Hex of the signed 32-bit serial. Negative serials already produce eight hex digits,
            ' so only small positive values need padding.
            pHexString = Hex(VolumeSerialNo)

            ' Left-pads to eight characters. A serial of hex 1A2B has length 4, so the loop runs
            ' for 4 to 7 and adds four zeros, giving "00001A2B". isMatchHDDserial compares the
            ' stored HDDserial against this padded form.
            If isSupplyZero = True AndAlso pHexString.Length < 8 Then
                For i As Integer = pHexString.Length To 7
                    pHexString = "0" & pHexString
                Next
            End If

            Return pHexString

        End Function

        ''' <summary>
        ''' Returns True when the stored MAC is missing, empty or all-zero, when WMI cannot be
        ''' queried, when any adapter's MAC equals the stored one, or when no adapter was
        ''' enumerated. It returns False only when adapters exist and none of them match.
        ''' </summary>
        Private Function isExistsMacAddr() As Boolean
            Dim macSearchWMI As System.Management.ManagementObjectSearcher = Nothing
            Dim controllers As System.Management.ManagementObjectCollection = Nothing
            Dim controller As System.Management.ManagementObject = Nothing
            Dim count As Integer = 0

            Try
                ' A missing MacAddr entry is added as all-zero, which then takes the early True
                ' branch. Note that this changes SecurityInfo.
                If SecurityInfo.Contains(SYS_PRM_MAC_ADDR) = False Then SecurityInfo.Add(SYS_PRM_MAC_ADDR, "00:00:00:00:00:00")

                If SecurityInfo(SYS_PRM_MAC_ADDR).ToString = String.Empty _
                        OrElse SecurityInfo(SYS_PRM_MAC_ADDR).ToString = "00:00:00:00:00:00" Then
                    Return True
                End If

                Try
                    macSearchWMI = New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE MACAddress is not null")
                    controllers = macSearchWMI.Get
                Catch ex As Exception
                    Return True
                End Try

                If Not controllers Is Nothing Then
                    For Each controller In controllers
                        If SecurityInfo(SYS_PRM_MAC_ADDR).ToString = controller.Item("MacAddress").ToString Then
                            Return True
                        End If

                        count += 1
                    Next
                End If

                If count < 1 Then
                    Return True
                Else
                    Return False
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw ex
            Finally
                util.DestroyObject(macSearchWMI)
                util.DestroyObject(controllers)
                util.DestroyObject(controller)
            End Try

        End Function

        ''' <summary>
        ''' A missing HDDserial key fails. An empty stored serial passes only for a free trial. Any
        ''' other value must equal the current zero-padded serial exactly, as text.
        ''' </summary>
        Private Function isMatchHDDserial() As Boolean
            If SecurityInfo.Contains(SYS_PRM_HDD_SERIAL) = True Then
                If SecurityInfo(SYS_PRM_HDD_SERIAL).ToString = String.Empty _
                        AndAlso getTrialDiv(etr10lib.judge.modJudge.CONTENT_DIV.ETR) = TRIAL_DIV.FreeTrial Then
                    Return True
                ElseIf SecurityInfo(SYS_PRM_HDD_SERIAL).ToString = getHDDvolSerial(True) Then
                    Return True
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns True when the stored LastAccess is on or before now. A LastAccess after now
        ''' returns False: stored day 10 with today day 9 gives Compare above 0. An unparsable value
        ''' also returns False. A missing key is added with today's date and counts as True.
        ''' </summary>
        Private Function isOlderLastAccess() As Boolean
            If vSecurityInfo.Contains(SYS_PRM_LASTACCESS) = True Then
                If IsDate(vSecurityInfo(SYS_PRM_LASTACCESS).ToString()) = True Then
                    If Date.Compare(Date.Parse(vSecurityInfo(SYS_PRM_LASTACCESS).ToString(), Globalization.CultureInfo.InvariantCulture), Now) <= 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                vSecurityInfo.Add(SYS_PRM_LASTACCESS, Now.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                Return True
            End If

        End Function

        ''' <summary>
        ''' Runs the checks in a fixed order and returns the first failure. The order is: uninstall
        ''' flag (throws), presence of HDDserial and LastAccess, HDD serial match, registered-trial
        ''' limit present, clock not set back, database unlock state for Current files, online
        ''' usability (may throw), and finally the time-limit status.
        ''' </summary>
        Public Function getAuthorizedStatus(ByVal fileVersion As AUTH_FILE_VERSION, ByVal pUsablePeriodURI As String) As AUTH_RESULTS
            Dim isResult As AUTH_RESULTS = AUTH_RESULTS.UnknownReason
            Dim dbState As AUTH_RESULTS = AUTH_RESULTS.OK
            Dim trans As transCharCtrl = Nothing
            Dim webState As AUTH_RESULTS = AUTH_RESULTS.OK

            ' A non-empty UnInstalled value stops authorisation with an exception whose text
            ' includes the stored value.
            If SecurityInfo.Contains(SYS_PRM_UNINSTALLED) = True _
                    AndAlso SecurityInfo(SYS_PRM_UNINSTALLED).ToString.Length > 0 Then
                trans = New transCharCtrl
                Throw New Exception("ｅトレ・ｅジャッジは既に削除されています。" & vbCrLf & "[" & vSecurityInfo(SYS_PRM_UNINSTALLED).ToString & "]")
            End If

            ' Both keys must exist. Without either one, the result is MacNotFound and no other
            ' check runs.
            If vSecurityInfo.Contains(SYS_PRM_HDD_SERIAL) = True AndAlso vSecurityInfo.Contains(SYS_PRM_LASTACCESS) = True Then

                ' With an empty stored serial, a free trial passes here, because isMatchHDDserial
                ' already accepted it. Any other license with an empty serial gets
                ' HasNotAuthorized, and a different non-empty serial gets NotMatchHDDserial.
                If isMatchHDDserial() = False Then
                    If vSecurityInfo.Contains(SYS_PRM_HDD_SERIAL) = False Then
                        Return AUTH_RESULTS.NotMatchHDDserial
                    ElseIf vSecurityInfo(SYS_PRM_HDD_SERIAL).ToString = String.Empty Then
                        If getTrialDiv(judge.modJudge.CONTENT_DIV.ETR) <> TRIAL_DIV.FreeTrial Then
                            Return AUTH_RESULTS.HasNotAuthorized
                        End If
                    Else
                        Return AUTH_RESULTS.NotMatchHDDserial
                    End If
                End If

                If isSetTrialLimit() = False Then Return AUTH_RESULTS.NotAuthorizedOnRegisteredTrial
                If isOlderLastAccess() = False Then Return AUTH_RESULTS.IllegalOperationForDate

                ' The database checks run only when the file was read as Current.
                If fileVersion = AUTH_FILE_VERSION.Current Then
                    dbState = getDBmatchStatus()
                    If dbState <> AUTH_RESULTS.OK Then
                        ' A license marked remarks=from7 whose t_contract row is missing or locked
                        ' gets a one-time repair. Its m_appearance and m_config rows are copied
                        ' from the master template, saveToTable rewrites the contract row, and the
                        ' state is checked again. Any remaining failure is returned.
                        If dbState = AUTH_RESULTS.NotDataBaseUnlocked AndAlso vUserInfo.Contains("remarks") = True _
                                AndAlso vUserInfo("remarks").ToString = "from7" Then
                            registerTable(oDbItem.Conn, LicenseCode, String.Empty, "m_appearance", False)
                            registerTable(oDbItem.Conn, LicenseCode, String.Empty, "m_config", False)
                            saveToTable()
                            dbState = getDBmatchStatus()
                            If dbState <> AUTH_RESULTS.OK Then
                                Return dbState
                            End If
                        End If
                        If dbState <> AUTH_RESULTS.OK Then Return dbState
                    End If
                End If

                ' The online check runs only for licenses that are not free trials, only when
                ' Windows reports a network, and only when a URI was supplied. It returns normally
                ' when the server says usable or sends nothing back, and throws otherwise.
                If getTrialDiv(judge.modJudge.CONTENT_DIV.ETR) <> TRIAL_DIV.FreeTrial _
                        AndAlso Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() = True _
                        AndAlso pUsablePeriodURI <> String.Empty Then
                    checkUsableByOnLine(pUsablePeriodURI, util.ENCODE_DIV.UTF8NotBOM)
                End If

                ' This point is reached only when every earlier check passed. The date comparison
                ' then decides between OK, WarningTimeLimit, OverTimeLimit and the date errors.
                Return getTimeLimitStatus()
            Else
                Return AUTH_RESULTS.MacNotFound
            End If
        End Function


        Private Sub checkUsableByOnLine(ByVal pUsablePeriodURI As String, Optional ByVal pEncode As util.ENCODE_DIV = util.ENCODE_DIV.UTF8NotBOM)
            Dim workURL As System.Text.StringBuilder = Nothing
            Dim webString As String = String.Empty
            Dim webTbl As Hashtable = Nothing
            Dim usableCode As String = String.Empty
            Dim usableSummary As String = String.Empty

            ' Sends the license ID and password as escaped query parameters, for example
            ' base?id=A1&pw=b2. getWebResponseTable parses the reply into a table, and an empty
            ' table means no usable reply.
            workURL = New Text.StringBuilder
            workURL.Append(pUsablePeriodURI)
            workURL.Append("?")
            workURL.Append("id=")
            workURL.Append(Uri.EscapeDataString(getUserLicenseID))
            workURL.Append("&")
            workURL.Append("pw=")
            workURL.Append(Uri.EscapeDataString(getUserPassword))

            webTbl = webClientItem.getWebResponseTable(workURL.ToString, pEncode, False)
            ' 受信できない場合はオンラインでの判定を行わない（使用期限はシステムファイルで判定する）
            If webTbl.Count < 1 Then Exit Sub

            ' stat is compared with the decimal text of the ONLINE_USABLE_STATUS values. A missing
            ' stat leaves the code empty and falls through to the unrecognised-code message. A
            ' summary, when present, is appended on a new line.
            If webTbl.ContainsKey("stat") Then usableCode = webTbl("stat").ToString
            If webTbl.ContainsKey("summary") Then usableSummary = webTbl("summary").ToString

            Select Case usableCode
                Case CInt(ONLINE_USABLE_STATUS.UsablePeriod).ToString
                    Exit Sub
                Case CInt(ONLINE_USABLE_STATUS.AlreadyFinish).ToString
                    webString = "体験期間が終了しています。"
                Case CInt(ONLINE_USABLE_STATUS.NotYetStart).ToString
                    webString = "体験期間が開始されていません。"
                Case CInt(ONLINE_USABLE_STATUS.UnknownUser).ToString
                    webString = "登録されていないユーザーです。"
                Case CInt(ONLINE_USABLE_STATUS.UnknowError).ToString
                    webString = "ライセンスIDまたはパスワードが一致しません。"
                Case Else
                    webString = "コード-3：認識できないコードを取得しました。[" & usableCode & "]"
            End Select
            If usableSummary <> String.Empty Then webString &= vbCrLf & usableSummary

            ' Every non-usable status ends here with an exception; the caller receives no return
            ' code to inspect.
            Throw New Exception("このライセンスは現在使用することができません。" & vbCrLf & webString)
        End Sub

        ''' <summary>体験ライセンスの使用期間が定められているか</summary>
        Private Function isSetTrialLimit() As Boolean
            ' Only registered trials require a TimeLimit; for them a missing or unparsable value
            ' fails. Every other trial kind passes.
            If getTrialDiv(etr10lib.judge.modJudge.CONTENT_DIV.ETR) = TRIAL_DIV.RegisteredTrial _
                            AndAlso (vSecurityInfo.Contains(SYS_PRM_TIMELIMIT) = False OrElse IsDate(vSecurityInfo(SYS_PRM_TIMELIMIT).ToString()) = False) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Returns TimeLimit reformatted as yyyy/MM/dd, or an empty string when the key is missing
        ''' or the value is not a date.
        ''' </summary>
        Public Function getLimitedDate() As String
            If vSecurityInfo.Contains(SYS_PRM_TIMELIMIT) = True Then
                If IsDate(vSecurityInfo(SYS_PRM_TIMELIMIT).ToString) = True Then
                    Return CType(vSecurityInfo(SYS_PRM_TIMELIMIT), Date).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                Else
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Returns the database server's CURRENT_TIMESTAMP, so date checks follow the server clock.
        ''' A missing or unopened connection is first replaced by a new one. When no row comes back,
        ''' the local clock is used; a null timestamp yields Date.MinValue through getDateField's
        ''' default.
        ''' </summary>
        Private Shared Function getNowTime(ByVal pConn As Data.Common.DbConnection) As DateTime
            Dim needReConnect As Boolean = False

            needReConnect = (pConn Is Nothing)
            If needReConnect = False Then needReConnect = (pConn.State <> ConnectionState.Open)
            If needReConnect = True Then
                pConn = getDBConnection(oDbItem.Conn, oUtil.getMdbPath(), oUtil.MdbPassword, _
                                      oSystemInfo.SystemName, oUtil.DBUserName, _
                                      oUtil.DBSchemeName, -1)
            End If

            Using cmd As Data.Common.DbCommand = dbItem.getNewCommand(pConn)
                cmd.CommandText = "SELECT CURRENT_TIMESTAMP as nowtime"
                Using dr As Data.Common.DbDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        Return dbItem.getDateField(dr, "nowtime", False, Date.MinValue)
                    Else
                        Return Now
                    End If
                End Using
            End Using
        End Function


        ''' <summary>
        ''' Compares today's date, taken from the server for SQLSV, with TimeLimit using one of
        ''' three rules chosen by trial kind. A missing or unparsable TimeLimit gives
        ''' IllegalOperationForDate. Any exception, including a failed server query, gives
        ''' UnknownReason.
        ''' </summary>
        Public Function getTimeLimitStatus() As AUTH_RESULTS
            Dim limitDate As Date = Date.MinValue
            Dim alertDate As Date = Date.MinValue
            Dim nowTime As Date = Date.MinValue
            Dim targetLimitKey As String = String.Empty
            Dim targetAlertKey As String = String.Empty

            Try
                targetLimitKey = SYS_PRM_TIMELIMIT
                targetAlertKey = SYS_PRM_TIMELIMIT_ALERT

                nowTime = Now
                If oUtil.DBtype = dbItem.DB_TYPE.SQLSV Then
                    nowTime = getNowTime(oDbItem.Conn)
                End If

                If vSecurityInfo.Contains(targetLimitKey) = True Then
                    If IsDate(vSecurityInfo(targetLimitKey).ToString()) = True Then
                        ' Registered trial: OverTimeLimit once today is after the limit,
                        ' WarningTimeLimit once today is after the limit minus 11 days. With a
                        ' limit on day 20, the warning starts on day 10 (10 > 9) and OverTimeLimit
                        ' starts on day 21.
                        If getTrialDiv(judge.modJudge.CONTENT_DIV.ETR) = TRIAL_DIV.RegisteredTrial Then
                            If Date.Compare(nowTime.Date, Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture)) > 0 Then
                                Return AUTH_RESULTS.OverTimeLimit
                            ElseIf Date.Compare(nowTime.Date, Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture).AddDays(-11)) > 0 Then
                                Return AUTH_RESULTS.WarningTimeLimit
                            Else
                                Return AUTH_RESULTS.OK
                            End If
                        ElseIf getTrialDiv(judge.modJudge.CONTENT_DIV.ETR) = TRIAL_DIV.FreeTrial Then
                            ' Free trial: the limit is checked against the file and against a
                            ' per-license registry value. When today is already past the file's
                            ' limit, today is recorded in the registry and OverTimeLimit is
                            ' returned without rewriting the file.
                            If Date.Compare(nowTime.Date, Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture)) > 0 Then
                                setLimitDateToReg(nowTime.Date)
                                Return AUTH_RESULTS.OverTimeLimit
                            Else
                                ' A registry date of MinValue (absent or unparsable), or one later
                                ' than the file's limit, is replaced by the file's limit, so
                                ' limitDate ends up as the earlier of the two. A file limit on day
                                ' 30 and a registry limit on day 15 give day 15, which is written
                                ' back to both.
                                limitDate = getLimitDateFromReg()
                                If limitDate = Date.MinValue OrElse Date.Compare(limitDate, Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture)) > 0 Then
                                    limitDate = Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture)
                                End If
                                vSecurityInfo(targetLimitKey) = limitDate.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                                setLimitDateToReg(limitDate)

                                ' Past the registry-derived limit, LastAccess is set to today and
                                ' isSetData rewrites the file so the shortened limit is kept.
                                ' OverTimeLimit is then returned.
                                If Date.Compare(nowTime.Date, limitDate) > 0 Then
                                    If vSecurityInfo.Contains(SYS_PRM_LASTACCESS) = True Then
                                        vSecurityInfo(SYS_PRM_LASTACCESS) = nowTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                                    Else
                                        vSecurityInfo.Add(SYS_PRM_LASTACCESS, nowTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                                    End If
                                    isSetData()
                                    Return AUTH_RESULTS.OverTimeLimit
                                ElseIf Date.Compare(nowTime.Date, Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture).AddDays(-11)) > 0 Then
                                    ' TimeLimit now equals limitDate, so this is the same 11-day
                                    ' warning rule as for registered trials.
                                    Return AUTH_RESULTS.WarningTimeLimit
                                Else
                                    Return AUTH_RESULTS.OK
                                End If
                            End If
                        Else
                            ' Other license kinds: a limit more than two years beyond today warns
                            ' from day 1 of the limit's month. Otherwise TimeLimitAlert is used
                            ' when it parses, with the same first-of-month date as the fallback.
                            limitDate = Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture)

                            If Date.Compare(nowTime.AddYears(2).Date, limitDate) < 0 Then
                                ' The first seven characters must be yyyy/MM, which holds for
                                ' every value written with the invariant yyyy/MM/dd format. A
                                ' limit in month M thus warns from day 1 of month M.
                                alertDate = Date.Parse(vSecurityInfo(targetLimitKey).ToString().Substring(0, 7) & "/01", Globalization.CultureInfo.InvariantCulture)
                            Else
                                If vSecurityInfo.Contains(targetAlertKey) Then
                                    If IsDate(vSecurityInfo(targetAlertKey).ToString()) = True Then
                                        alertDate = Date.Parse(vSecurityInfo(targetAlertKey).ToString(), Globalization.CultureInfo.InvariantCulture)
                                    Else
                                        alertDate = Date.Parse(vSecurityInfo(targetLimitKey).ToString().Substring(0, 7) & "/01", Globalization.CultureInfo.InvariantCulture)
                                    End If
                                Else
                                    alertDate = Date.Parse(vSecurityInfo(targetLimitKey).ToString().Substring(0, 7) & "/01", Globalization.CultureInfo.InvariantCulture)
                                End If
                            End If

                            ' Here the warning test is inclusive (today on or after the alert
                            ' date), unlike the strict comparisons in the trial rules.
                            If Date.Compare(nowTime.Date, Date.Parse(vSecurityInfo(targetLimitKey).ToString(), Globalization.CultureInfo.InvariantCulture)) > 0 Then
                                Return AUTH_RESULTS.OverTimeLimit
                            ElseIf Date.Compare(nowTime.Date, alertDate) >= 0 Then
                                Return AUTH_RESULTS.WarningTimeLimit
                            Else
                                Return AUTH_RESULTS.OK
                            End If
                        End If
                    Else
                        Return AUTH_RESULTS.IllegalOperationForDate
                    End If
                Else
                    Return AUTH_RESULTS.IllegalOperationForDate
                End If
            Catch ex As Exception
                Return AUTH_RESULTS.UnknownReason
            End Try
        End Function

        ''' <summary>
        ''' Builds the run symbol from the run-mode letter plus an optional trial letter; see the
        ''' RUN_SYMBOL_* constants for the combinations.
        ''' </summary>
        Public Function getSymbol() As String
            Dim workSymbol As String = String.Empty

            Try
                Select Case getRunMode()
                    Case RUN_SYMBOL.Julius
                        workSymbol = RUN_SYMBOL_JULIUS
                    Case RUN_SYMBOL.Lite
                        workSymbol = RUN_SYMBOL_LITE
                    Case Else
                        workSymbol = RUN_SYMBOL_STANDARD
                End Select

                Select Case getTrialDiv(etr10lib.judge.modJudge.CONTENT_DIV.ETR)
                    Case TRIAL_DIV.NotDemo
                    Case TRIAL_DIV.FreeTrial
                        workSymbol &= RUN_SYMBOL_FREE_TRIAL
                    Case TRIAL_DIV.RegisteredTrial
                        workSymbol &= RUN_SYMBOL_REGISTERED_TRIAL
                    Case TRIAL_DIV.Presentation
                        workSymbol &= RUN_SYMBOL_PRESENTATION
                    Case Else

                End Select

                Return workSymbol
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                ' appException passes through; other exceptions are wrapped with a symbol message
                ' that keeps the original text.
                Throw New Exception("シンボル設定時にエラーが発生しました。" & vbCrLf & ex.Message)
            End Try

        End Function

        Public Function getRunMode() As RUN_SYMBOL
            Try
                ' StudentOnly is cast straight to RUN_SYMBOL, so any numeric value is accepted,
                ' even one outside the enum. A missing key means Standard, and a non-numeric value
                ' throws.
                If SecurityInfo.Contains(SYS_PRM_STUDENTONLY) Then
                    If IsNumeric(SecurityInfo(SYS_PRM_STUDENTONLY)) Then
                        Return CType(SecurityInfo(SYS_PRM_STUDENTONLY), RUN_SYMBOL)
                    Else
                        Throw New Exception("契約情報（動作モード）が正しく取得できませんでした。")
                    End If
                Else
                    Return RUN_SYMBOL.Standard
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("契約情報（動作モード）確認時にエラーが発生しました。" & vbCrLf & ex.Message)
            End Try
        End Function


        Public Function getSPnumber() As String
            Try
                ' Returns the ServicePack text as stored, or "--" when the key is absent.
                If SecurityInfo.Contains(SYS_PRM_SERVICEPACK) Then
                    Return SecurityInfo(SYS_PRM_SERVICEPACK).ToString
                Else
                    Return "--"
                End If
            Catch ex As Exception
                Throw New Exception("SP番号取得時にエラーが発生しました。" & vbCrLf & ex.Message)
            End Try
        End Function


        Public Function getSPnumberInt() As Integer
            Dim workValue As String = getSPnumber()

            ' Non-numeric text, such as the "--" placeholder, skips the Return, so the Integer
            ' default 0 is returned.
            If IsNumeric(workValue) Then
                Return CType(workValue, Integer)
            End If
        End Function


        Public Function getEJnumber() As String
            Try
                ' A missing ejNumber is added with a fixed yyyyMM default. This changes
                ' SecurityInfo, so the next isSetData writes the default to the file.
                If vSecurityInfo.Contains(SYS_PRM_EJNUM) = False Then vSecurityInfo.Add(SYS_PRM_EJNUM, "201606")

                Return vSecurityInfo(SYS_PRM_EJNUM).ToString
            Catch ex As Exception
                Throw New Exception("ｅジャッジ定期更新番号取得時にエラーが発生しました。" & vbCrLf & ex.Message)
            End Try
        End Function


        Public Function getEJnumberInt() As Integer
            Dim workValue As String = getEJnumber()

            ' Same as getSPnumberInt: non-numeric text yields the Integer default 0.
            If IsNumeric(workValue) Then
                Return CType(workValue, Integer)
            End If
        End Function


        Public Function getEJCurrentDate() As DateTime
            Dim workStr = getEJnumber()

            ' Characters 0 to 3 are the year and 4 to 5 the month; the result is the first day of
            ' that month. A value shorter than six characters throws.
            Return Date.Parse(workStr.Substring(0, 4) & "/" & workStr.Substring(4, 2) & "/01", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function getNextEJnumber() As Integer
            ' Adds four months to the first day of the stored month and encodes the result as
            ' year*100+month. Month 11 of year Y becomes (Y+1)*100+3.
            Dim nextDate As Date = Date.Parse(getEJnumber().Substring(0, 4) & "/" & getEJnumber().Substring(4, 2) & "/01", Globalization.CultureInfo.InvariantCulture)
            nextDate = nextDate.AddMonths(4)
            Return nextDate.Year * 100 + nextDate.Month
        End Function

        Public Function isExtendedUnit(ByVal pStartName As String, ByVal pEndName As String) As Boolean
            ' True when both ContractInfo values parse and start <= today <= end, with both ends
            ' inclusive. If either key is missing or not a date, the function skips every Return
            ' and yields the default False.
            If vContractInfo.Contains(pStartName) = True _
                    AndAlso vContractInfo.Contains(pEndName) = True _
                    AndAlso IsDate(vContractInfo(pStartName).ToString()) = True _
                    AndAlso IsDate(vContractInfo(pEndName).ToString()) = True Then

                If Date.Compare(Date.Parse(vContractInfo(pStartName).ToString(), Globalization.CultureInfo.InvariantCulture), Now.Date) > 0 _
                        OrElse Date.Compare(Now.Date, Date.Parse(vContractInfo(pEndName).ToString(), Globalization.CultureInfo.InvariantCulture)) > 0 Then
                    Return False
                Else
                    Return True
                End If
            End If
        End Function

        ''' <summary>教科構成及び契約情報の再構築</summary>
        Public Sub restructSubject(ByVal pConn As Data.Common.DbConnection, Optional ByVal pRefreshSYS As Boolean = True)
            Dim cmd As Common.DbCommand = Nothing
            Dim tran As Common.DbTransaction = Nothing
            Dim subjectCount As Integer = 0
            Dim sysState As AUTH_FILE_VERSION = AUTH_FILE_VERSION.NotExist
            Dim isDpExtended As Boolean = False
            Dim isDjExtended As Boolean = False
            Dim isDHExtended As Boolean = False
            Dim sqlSB As System.Text.StringBuilder = Nothing

            Try
                ' With pRefreshSYS the tables are cleared and reloaded from the file first.
                ' Otherwise the in-memory tables are used as they are and treated as Current.
                If pRefreshSYS = True Then
                    vUserInfo.Clear()
                    vContractInfo.Clear()
                    vSubjectInfo.Clear()
                    vSecurityInfo.Clear()

                    sysState = isGetData()
                Else
                    sysState = AUTH_FILE_VERSION.Current
                End If

                If sysState = AUTH_FILE_VERSION.Current OrElse sysState = AUTH_FILE_VERSION.Old Then
                    ' The DP, DJ and DH windows are evaluated once here and reused for every
                    ' subject code in those ranges.
                    isDpExtended = isExtendedUnit(SYS_PRM_SHORTTERM_DP_START, SYS_PRM_SHORTTERM_DP_END)
                    isDjExtended = isExtendedUnit(SYS_PRM_SHORTTERM_DJ_START, SYS_PRM_SHORTTERM_DJ_END)
                    isDHExtended = isExtendedUnit(SYS_PRM_SHORTTERM_DH_START, SYS_PRM_SHORTTERM_DH_END)

                    ' Builds an INSERT that copies the chosen c_subject rows into m_subject under
                    ' this license, with the code list inline between the parentheses.
                    ' subjectCount controls comma placement and whether the INSERT runs at all.
                    sqlSB = New Text.StringBuilder
                    sqlSB.Append("INSERT INTO m_subject ")
                    sqlSB.Append("SELECT ")
                    sqlSB.Append("@p_license_code")
                    sqlSB.Append(" AS license_code,")
                    sqlSB.Append("c_subject.* ")
                    sqlSB.Append("FROM c_subject ")
                    sqlSB.Append("WHERE subject_code IN ( ")

                    ' Junior3 and Junior6 DP contracts get exactly the two DP codes, whatever
                    ' SubjectInfo says. subjectCount is set to 1 only to mark the list as
                    ' non-empty.
                    If CInt(ContractInfo(contract_DP)) = CONTRACT_DP_DETAIL.Junior6 OrElse CInt(ContractInfo(contract_DP)) = CONTRACT_DP_DETAIL.Junior3 Then
                        sqlSB.Append(SUBJECT_CODE_DPLA.ToString)
                        sqlSB.Append(",")
                        sqlSB.Append(SUBJECT_CODE_DPMA.ToString)
                        subjectCount = 1
                    Else
                        ' Enabled subjects are always included. A disabled EK, KK or MK subject is
                        ' still included while its own window is open. A disabled code in the DP,
                        ' DJ or DH range is included while that school's window is open; the DP
                        ' window counts only when oSys reports no DP detail.
                        For Each workKey In SubjectInfo.Keys
                            If CBool(SubjectInfo(workKey)) Then
                                If subjectCount > 0 Then sqlSB.Append(",")
                                sqlSB.Append(workKey.ToString)
                                subjectCount += 1
                            ElseIf CInt(workKey) = SUBJECT_CODE_EK Then
                                If isExtendedUnit(SYS_PRM_SHORTTERM_EK_START, SYS_PRM_SHORTTERM_EK_END) = True Then
                                    If subjectCount > 0 Then sqlSB.Append(",")
                                    sqlSB.Append(workKey.ToString)
                                    subjectCount += 1
                                End If
                            ElseIf CInt(workKey) = SUBJECT_CODE_KK Then
                                If isExtendedUnit(SYS_PRM_SHORTTERM_KK_START, SYS_PRM_SHORTTERM_KK_END) = True Then
                                    If subjectCount > 0 Then sqlSB.Append(",")
                                    sqlSB.Append(workKey.ToString)
                                    subjectCount += 1
                                End If
                            ElseIf CInt(workKey) = SUBJECT_CODE_MK Then
                                If isExtendedUnit(SYS_PRM_SHORTTERM_MK_START, SYS_PRM_SHORTTERM_MK_END) = True Then
                                    If subjectCount > 0 Then sqlSB.AppendLine(",")
                                    sqlSB.AppendLine(workKey.ToString)
                                    subjectCount += 1
                                End If
                            Else
                                Dim isChkExtendedUnit As Boolean = False
                                ' The DP range starts at SUBJECT_CODE_DPLA; the other bounds come
                                ' from the subjects module constants.
                                If CInt(workKey) >= SUBJECT_CODE_DPLA AndAlso CInt(workKey) <= subjects.DP_TO_NUM Then
                                    If oSys.getDPinfo() = Contract.CONTRACT_DP_DETAIL.None Then
                                        isChkExtendedUnit = isDpExtended
                                    End If
                                ElseIf CInt(workKey) >= subjects.DJ_FROM_NUM AndAlso CInt(workKey) <= subjects.DJ_TO_NUM Then
                                    isChkExtendedUnit = isDjExtended
                                ElseIf CInt(workKey) >= subjects.DH_FROM_NUM AndAlso CInt(workKey) <= subjects.DH_TO_NUM Then
                                    isChkExtendedUnit = isDHExtended
                                End If

                                If isChkExtendedUnit = True Then
                                    If subjectCount > 0 Then sqlSB.Append(",")
                                    sqlSB.Append(workKey.ToString)
                                    subjectCount += 1
                                End If
                            End If
                        Next
                    End If

                    sqlSB.Append(" ) ")

                    ' The delete and the insert share one transaction, so a failure leaves the
                    ' previous m_subject rows in place.
                    tran = pConn.BeginTransaction()
                    cmd = dbItem.getNewCommand(pConn)
                    cmd = dbItem.setDbParameter(cmd, "p_license_code", LicenseCode)
                    cmd.CommandText = "DELETE FROM m_subject WHERE license_code = @p_license_code"
                    cmd.Transaction = tran
                    cmd.ExecuteNonQuery()

                    ' Rows are re-inserted only while today is on or before TimeLimit, so an
                    ' expired license ends with no m_subject rows after the commit. A missing
                    ' TimeLimit throws here, and the transaction is rolled back.
                    If Date.Compare(Now.Date, Date.Parse(vSecurityInfo(SYS_PRM_TIMELIMIT).ToString(), Globalization.CultureInfo.InvariantCulture)) <= 0 Then
                        If subjectCount > 0 Then
                            cmd.CommandText = sqlSB.ToString
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                    tran.Commit()
                Else
                    Throw New Exception("システムファイルから契約情報を取得する際にエラーが発生しました。")
                End If
            Catch axe As appException
                dbItem.rollbackTransaction(tran)
                Throw axe
            Catch ex As Exception
                ' Both catch paths roll back. Other exceptions are wrapped with a system-file
                ' message, and the command and transaction are released in every case.
                dbItem.rollbackTransaction(tran)
                Throw New Exception("システムファイル検査時にエラーが発生しました。" & vbCrLf & ex.Message)
            Finally
                dbItem.DestroyDB(cmd, tran)
            End Try

        End Sub


        ''' <summary>licenseコードごとにデータを複製する</summary>
        Public Shared Sub duplicateTableByLicense(ByVal pConn As Data.Common.DbConnection, _
                                                  ByVal pTableName As String, _
                                                  ByVal pBaseLicense As String, _
                                                  ByVal pTargetLicense As String, _
                                                  Optional pForceRecreate As Boolean = True)
            Dim workSql As New System.Text.StringBuilder
            Dim cmdParam As ArrayList = Nothing
            Dim fields As New Generic.List(Of String)
            Dim i As Integer = 0
            Dim targetField As String

            Try
                ' Column names are read from INFORMATION_SCHEMA in ordinal order, so the generated
                ' SELECT list lines up with the table for an INSERT that has no column list.
                workSql.Append("SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE ")
                workSql.Append("TABLE_NAME = @p_tablename ")
                workSql.Append("ORDER BY ORDINAL_POSITION ")
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_tablename", pTableName, False)
                Using dr As Data.Common.DbDataReader = dbItem.getDataReader(pConn, workSql.ToString, cmdParam, Nothing, -1)
                    While dr.Read
                        fields.Add(dbItem.getStringField(dr, "COLUMN_NAME", False, ""))
                    End While
                    dr.Close()
                End Using

                ' A table name with no columns, for example an unknown table, makes the method
                ' return without doing anything.
                If fields.Count < 1 Then Exit Sub

                ' Without forced recreation, an existing copy for the target license is kept and
                ' nothing changes.
                If pForceRecreate = False Then
                    cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", pTargetLicense, True)
                    If dbItem.getIsExists(pConn, pTableName, LICENSE_FIELD_NAME & " = @p_license_code", "", cmdParam, Nothing) = True Then
                        Exit Sub
                    End If
                End If

                ' The target rows are deleted before copying, so running the method again replaces
                ' rows rather than duplicating them. The delete and the insert are separate
                ' statements with no transaction.
                workSql = New Text.StringBuilder
                workSql.Append("DELETE FROM ")
                workSql.Append(pTableName)
                workSql.Append(" WHERE " & LICENSE_FIELD_NAME & " = @p_license_code ")
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", pTargetLicense, True)
                dbItem.executeSQL(pConn, workSql.ToString, cmdParam, Nothing, -1)

                workSql = New Text.StringBuilder
                workSql.Append("INSERT INTO ")
                workSql.Append(pTableName)
                workSql.Append(" SELECT ")
                For Each targetField In fields
                    If i > 0 Then workSql.Append(",")
                    ' license_code is replaced by the target license. In t_contract, is_master is
                    ' copied only when the source is the master template; otherwise it is forced
                    ' to 0, so a copy never becomes a second master.
                    If targetField = LICENSE_FIELD_NAME Then
                        workSql.Append("@p_target_license")
                        workSql.Append(" AS license_code ")
                    Else
                        If targetField = "is_master" AndAlso pTableName = "t_contract" Then
                            If pBaseLicense = MASTER_RECORD_LICENSE Then
                                workSql.Append(targetField)
                            Else
                                workSql.Append("0 AS is_master ")
                            End If
                        Else
                            workSql.Append(targetField)
                        End If

                    End If
                    i = i + 1
                Next
                workSql.Append(" FROM ")
                workSql.Append(pTableName)
                workSql.Append(" WHERE " & LICENSE_FIELD_NAME & " = @p_license_code")
                ' Both parameters are bound after the SQL is built: the target license feeds the
                ' SELECT list and the base license feeds the WHERE filter.
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_target_license", pTargetLicense, True)
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", pBaseLicense, False)
                dbItem.executeSQL(pConn, workSql.ToString, cmdParam, Nothing, -1)

            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Function getLimitedStudentsName(ByVal pIsRetailOnly As Boolean) As String
            Dim wkCount As Integer = 0

            Try
                ' Integer.MaxValue from getLimitedStudentCount means unlimited. Anything else
                ' becomes the number plus the limited suffix: code 2 maps to 30, so the result is
                ' "30" followed by the suffix.
                wkCount = getLimitedStudentCount(pIsRetailOnly)

                If wkCount = Integer.MaxValue Then
                    Return NON_LIMITED_STUDENTS
                Else
                    Return wkCount.ToString & LIMITED_STUDENTS
                End If

            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("登録人数情報取得時にエラーが発生しました。" & vbCrLf & ex.Message)
            End Try


        End Function


        Public Function getContract(ByVal pContractDiv As HAS_CONTRACT, ByVal pIsRetailOnly As Boolean) As String
            ' Retail-only ignores the short-term windows, so only the contracted values count.
            ' Otherwise each unit also counts while its window includes today. Either way the
            ' result is a display name, or an empty string when the unit is not active.
            If pIsRetailOnly Then
                Select Case pContractDiv
                    Case HAS_CONTRACT.DP
                        Return getSchoolcontract(contract_DP, "小学校", contractED_DP)
                    Case HAS_CONTRACT.DJ
                        Return getSchoolcontract(contract_DJ, "中学校", contractED_DJ)
                    Case HAS_CONTRACT.DH
                        Return getSchoolcontract(contract_DH, "高校", contractED_DH)
                    Case HAS_CONTRACT.EK
                        Return getSubjectcontract(SUBJECT_CODE_EK, contractED_EK, "英")
                    Case HAS_CONTRACT.KK
                        Return getSubjectcontract(SUBJECT_CODE_KK, contractED_KK, "漢")
                    Case HAS_CONTRACT.MK
                        Return getSubjectcontract(SUBJECT_CODE_MK, contractED_MK, "数")
                    Case HAS_CONTRACT.ej
                        Return getSchoolcontract(contract_EJ, "ｅジャッジ", "ｅジャッジ")
                    Case Else
                        Return String.Empty
                End Select
            Else
                Select Case pContractDiv
                    Case HAS_CONTRACT.DP
                        Return getSchoolcontract(contract_DP, "小学校", contractED_DP, SYS_PRM_SHORTTERM_DP_START, SYS_PRM_SHORTTERM_DP_END)
                    Case HAS_CONTRACT.DJ
                        Return getSchoolcontract(contract_DJ, "中学校", contractED_DJ, SYS_PRM_SHORTTERM_DJ_START, SYS_PRM_SHORTTERM_DJ_END)
                    Case HAS_CONTRACT.DH
                        Return getSchoolcontract(contract_DH, "高校", contractED_DH, SYS_PRM_SHORTTERM_DH_START, SYS_PRM_SHORTTERM_DH_END)
                    Case HAS_CONTRACT.EK
                        Return getSubjectcontract(SUBJECT_CODE_EK, contractED_EK, "英", SYS_PRM_SHORTTERM_EK_START, SYS_PRM_SHORTTERM_EK_END)
                    Case HAS_CONTRACT.KK
                        Return getSubjectcontract(SUBJECT_CODE_KK, contractED_KK, "漢", SYS_PRM_SHORTTERM_KK_START, SYS_PRM_SHORTTERM_KK_END)
                    Case HAS_CONTRACT.MK
                        Return getSubjectcontract(SUBJECT_CODE_MK, contractED_MK, "数", SYS_PRM_SHORTTERM_MK_START, SYS_PRM_SHORTTERM_MK_END)
                    Case HAS_CONTRACT.ej
                        Return getSchoolcontract(contract_EJ, "ｅジャッジ", "ｅジャッジ", SYS_PRM_SHORTTERM_EJ_START, SYS_PRM_SHORTTERM_EJ_END)
                    Case Else
                        Return String.Empty
                End Select
            End If
        End Function


        Private Function getSchoolcontract(ByVal key As String, _
                                           ByVal keyName As String, _
                                           ByVal contractedName As String, _
                                           Optional ByVal pStartName As String = "", _
                                           Optional ByVal pFinishName As String = "") As String
            Dim targetName As Object = Nothing
            Dim term As String = String.Empty
            Dim finishTerm As String = String.Empty

            Try
                ' A missing key leads to the "not set" exception, and a non-numeric value makes
                ' getHashTable throw. A value above 0 returns the name. A value of 0 or less
                ' returns the name only when window keys are given and start <= today <= finish;
                ' otherwise the result is empty.
                targetName = getHashTable(ContractInfo, "契約情報", key, True)

                If targetName Is Nothing Then
                    Throw New Exception(keyName & "契約情報が設定されていません。")
                ElseIf CInt(vContractInfo(key)) > 0 Then
                    ' TimeLimit must exist and parse here. If it does not, the resulting exception
                    ' is replaced below by a generic message naming this unit.
                    If Date.Compare(Now.Date, Date.Parse(vSecurityInfo(SYS_PRM_TIMELIMIT).ToString(), Globalization.CultureInfo.InvariantCulture)) <= 0 Then
                        Return contractedName
                    Else
                        Return "(" & contractedName & ")"
                    End If
                ElseIf pStartName <> String.Empty AndAlso pFinishName <> String.Empty Then
                    If vContractInfo.ContainsKey(pStartName) Then term = vContractInfo(pStartName).ToString
                    If vContractInfo.ContainsKey(pFinishName) Then finishTerm = vContractInfo(pFinishName).ToString

                    If IsDate(term) AndAlso IsDate(finishTerm) Then
                        If Date.Compare(Now.Date, Date.Parse(term, Globalization.CultureInfo.InvariantCulture)) >= 0 Then
                            If Date.Compare(Date.Parse(finishTerm, Globalization.CultureInfo.InvariantCulture), Now.Date) >= 0 Then
                                Return contractedName
                            End If
                        End If
                    End If
                Else
                    Return String.Empty
                End If

                Return String.Empty

            Catch axe As drabeTia.appException
                Throw axe
            Catch ex As Exception
                Throw New Exception(keyName & "契約情報取得時にエラーが発生しました。")
            End Try

        End Function


        Private Function getSubjectcontract(ByVal key As Integer, _
                                            ByVal keyName As String, _
                                            ByVal contractedName As String, _
                                            Optional ByVal pStartName As String = "", _
                                            Optional ByVal pFinishName As String = "") As String
            Dim targetName As Object = Nothing
            Dim term As String = String.Empty
            Dim finishTerm As String = String.Empty

            Try
                ' Same rules as getSchoolcontract, except that the flag is the Boolean stored in
                ' SubjectInfo under the Integer code. The window keys still come from
                ' ContractInfo.
                targetName = getHashTable(SubjectInfo, "教科情報", key, True)

                If targetName Is Nothing Then
                    Throw New Exception(keyName & "契約情報が設定されていません。")
                ElseIf CBool(SubjectInfo(key)) Then
                    If Date.Compare(Now.Date, Date.Parse(vSecurityInfo(SYS_PRM_TIMELIMIT).ToString(), Globalization.CultureInfo.InvariantCulture)) <= 0 Then
                        Return contractedName
                    Else
                        Return "(" & contractedName & ")"
                    End If
                ElseIf pStartName <> String.Empty AndAlso pFinishName <> String.Empty Then
                    If vContractInfo.ContainsKey(pStartName) Then term = vContractInfo(pStartName).ToString
                    If vContractInfo.ContainsKey(pFinishName) Then finishTerm = vContractInfo(pFinishName).ToString

                    If IsDate(term) AndAlso IsDate(finishTerm) Then
                        If Date.Compare(Date.Parse(term, Globalization.CultureInfo.InvariantCulture), Now.Date) <= 0 Then
                            If Date.Compare(Now.Date, Date.Parse(finishTerm, Globalization.CultureInfo.InvariantCulture)) <= 0 Then
                                Return contractedName
                            End If
                        End If
                    End If
                Else
                    Return String.Empty
                End If

                Return String.Empty

            Catch axe As drabeTia.appException
                Throw axe
            Catch ex As Exception
                Throw New Exception(keyName & "契約情報取得時にエラーが発生しました。")
            End Try
        End Function

        Public Function hasSubject(ByVal pSubjectCode As Integer) As Boolean
            Try
                ' Throws instead of returning False when the code is not a key of SubjectInfo.
                ' Only codes that are present return their stored flag.
                If vSubjectInfo Is Nothing = True Then
                    Throw New Exception("[" & pSubjectCode.ToString & "]契約情報が設定されていません。")
                ElseIf vSubjectInfo.Contains(pSubjectCode) = True Then
                    Return CBool(vSubjectInfo(pSubjectCode))
                Else
                    Throw New Exception("[" & pSubjectCode.ToString & "]契約情報が設定されていません。")
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("[" & pSubjectCode.ToString & "]契約情報取得時にエラーが発生しました。")
            End Try
        End Function

        Public Function getUserLicenseID() As String
            Dim workValue As Object = Nothing

            Try
                ' Reads the ID key as text. A missing key throws, and any other failure is
                ' replaced by a generic message; getUserPassword follows the same pattern for
                ' Passwd.
                workValue = getHashTable(vUserInfo, "ユーザー情報", "ID", False)

                If workValue Is Nothing Then
                    Throw New Exception("ライセンスIDが設定されていません。")
                Else
                    Return workValue.ToString
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("ライセンスID取得中にエラーが発生しました。")
            End Try
        End Function

        Public Function getUserPassword() As String
            Dim workValue As Object = Nothing

            Try
                workValue = getHashTable(UserInfo, "パスワード", "Passwd", False)

                If workValue Is Nothing Then
                    Throw New Exception("ライセンスパスワードが設定されていません。")
                Else
                    Return workValue.ToString
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("ライセンスパスワード取得中にエラーが発生しました。")
            End Try
        End Function


        Public Function getInitKey(Optional ByVal pDefaultValue As String = "XXXXXXXX") As String
            Dim workValue As Object = Nothing

            Try
                ' getHashTable returns pDefaultValue for a missing key. DEFAULT_INIT_KEY is
                ' therefore returned only when the caller passes Nothing as the default, or when
                ' the stored value itself is Nothing.
                workValue = getHashTable(vUserInfo, "ユーザー情報", "InitKey", False, pDefaultValue)

                If workValue Is Nothing Then
                    Return DEFAULT_INIT_KEY
                Else
                    Return workValue.ToString
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("インストールID取得中にエラーが発生しました。")
            End Try
        End Function

        ''' <summary>Hashtableの値を取得する</summary>
        ''' <param name="ht">Hashtable</param>
        ''' <param name="htName">Hashtable名称</param>
        ''' <param name="key">キー値</param>
        ''' <param name="isNumericValue">数値として取得する場合：True / 文字列として取得する場合：False</param>
        ''' <param name="DefaultValue">デフォルト値（初期値）</param>
        Public Shared Function getHashTable(ByVal ht As Hashtable, ByVal htName As String, ByVal key As String, ByVal isNumericValue As Boolean, Optional ByVal DefaultValue As Object = Nothing) As Object
            Try
                ' A missing key returns DefaultValue. With isNumericValue, the stored value must
                ' pass IsNumeric. The exception raised otherwise is caught by the general handler
                ' below and replaced with the retrieval-error message naming the table and key.
                If ht.Contains(key) Then
                    If isNumericValue = True Then
                        If IsNumeric(ht(key)) Then
                            Return ht(key)
                        Else
                            Throw New Exception("システムファイルのキーが見つかりません。" & vbCrLf & "ハッシュ：" & htName & vbCrLf & "キー：" & key)
                        End If
                    Else
                        Return ht(key)
                    End If
                Else
                    Return DefaultValue
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("システムファイルからキー情報を取得する際にエラーが発生しました。" & vbCrLf & "ハッシュ：" & htName & vbCrLf & "キー：" & key)
            End Try

        End Function

        ''' <summary>Hashtableの値を取得する</summary>
        ''' <param name="ht">Hashtable</param>
        ''' <param name="htName">Hashtable名称</param>
        ''' <param name="key">キー値</param>
        ''' <param name="isNumericValue">数値として取得する場合：True / 文字列として取得する場合：False</param>
        ''' <param name="DefaultValue">デフォルト値（初期値）</param>
        Public Shared Function getHashTable(ByVal ht As Hashtable, ByVal htName As String, ByVal key As Integer, ByVal isNumericValue As Boolean, Optional ByVal DefaultValue As Object = Nothing) As Object
            Try
                ' Integer-key overload for SubjectInfo, whose keys are boxed Integers; a String
                ' key with the same digits would not match.
                If ht.Contains(key) Then
                    If isNumericValue = True Then
                        If IsNumeric(ht(key)) Then
                            Return ht(key)
                        Else
                            Throw New Exception("システムファイルのキーが見つかりません。" & vbCrLf & "ハッシュ：" & htName & vbCrLf & "キー：" & key)
                        End If
                    Else
                        Return ht(key)
                    End If
                Else
                    Return DefaultValue
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("システムファイルからキー情報を取得する際にエラーが発生しました。" & vbCrLf & "ハッシュ：" & htName & vbCrLf & "キー：" & key)
            End Try
        End Function

        ''' <summary>現在のアップデータをＤＢに保存する</summary>
        Public Sub saveToTable()
            Dim pCmdParam As ArrayList = Nothing
            Dim pConn As Data.Common.DbConnection = Nothing
            Dim pTran As Data.Common.DbTransaction = Nothing
            Dim hasMkActive As Boolean = False
            Dim workSql As System.Text.StringBuilder
            Dim dp As Integer = 0
            Dim isUnlimitedPeriod As Boolean = False
            Dim countSubject As Integer = 0

            Try
                ' Works on a local connection from ForceConnectToLocalDB, released in Finally. The
                ' mk column is probed in INFORMATION_SCHEMA first, because the INSERT must list
                ' exactly the columns the table has.
                pConn = dbItem.ForceConnectToLocalDB(oUtil.DBtype, oDbItem.Conn, oCore, "LSOFTETR10DB")
                hasMkActive = (dbItem.getRecordCount(pConn, "INFORMATION_SCHEMA.COLUMNS", "table_name = 't_contract'" & vbTab & _
                                                                                   "AND column_name = 'mk'", "", Nothing, Nothing, -1) <> 0)
                ' The delete and re-insert of this license's row, the is_master changes and the
                ' master time_limit update all run in this one transaction.
                pTran = pConn.BeginTransaction

                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_license_code", LicenseCode, False)
                dbItem.executeSQL(pConn, "DELETE FROM t_contract WHERE license_code = @p_license_code", pCmdParam, pTran, -1)

                workSql = New System.Text.StringBuilder
                If hasMkActive = True Then
                    workSql.Append("INSERT INTO t_contract ( ")
                    workSql.Append("license_code,is_limited_student,dp,dj,dh,ek,kk,mk,time_limit,")
                    workSql.Append("sp_no,id,passwd,name,student_only,seca,secV,protect_key,contract_to,")
                    workSql.Append("usable_subjects,is_master,ej")
                    workSql.Append(" ) VALUES ( ")
                    workSql.Append("@p_license_code,@p_is_limited_student,@p_dp,@p_dj,@p_dh,@p_ek,@p_kk,@p_mk,@p_time_limit,")
                    workSql.Append("@p_sp_no,@p_id,@p_passwd,@p_name,@p_student_only,@p_secA,@p_secV,@p_protect_key,@p_contract_to,")
                    workSql.Append("@p_usable_subjects,@p_is_master,@p_ej ) ")
                Else
                    workSql.Append("INSERT INTO t_contract ( ")
                    workSql.Append("license_code,is_limited_student,dp,dj,dh,ek,kk,time_limit,")
                    workSql.Append("sp_no,id,passwd,name,student_only,seca,secV,protect_key,contract_to,")
                    workSql.Append("usable_subjects,is_master,ej")
                    workSql.Append(" ) VALUES ( ")
                    workSql.Append("@p_license_code,@p_is_limited_student,@p_dp,@p_dj,@p_dh,@p_ek,@p_kk,@p_time_limit,")
                    workSql.Append("@p_sp_no,@p_id,@p_passwd,@p_name,@p_student_only,@p_secA,@p_secV,@p_protect_key,@p_contract_to,")
                    workSql.Append("@p_usable_subjects,@p_is_master,@p_ej ) ")
                End If


                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_license_code", LicenseCode, True)

                ' is_limited_student stores 0 for unlimited (code 0), and also while the unlimited
                ' window includes today. Otherwise it stores the raw contract code, not the mapped
                ' head count, and isConnectiveMDB compares these raw codes.
                If getLimitedStudentCount(True) = Integer.MaxValue Then
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_is_limited_student", 0, False)
                Else
                    If vContractInfo.ContainsKey(SYS_PRM_SHORTTERM_STUDENTS_START) AndAlso vContractInfo.ContainsKey(SYS_PRM_SHORTTERM_STUDENTS_END) Then
                        If IsDate(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_START)) AndAlso IsDate(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_END)) Then
                            If Date.Compare(Date.Parse(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_START), Globalization.CultureInfo.InvariantCulture), Now.Date) <= 0 _
                                    AndAlso Date.Compare(Date.Parse(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_END), Globalization.CultureInfo.InvariantCulture), Now.Date) >= 0 Then
                                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_is_limited_student", 0, False)
                            Else
                                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_is_limited_student", CType(vContractInfo(contract_STUDENT_COUNT), Integer), False)
                            End If
                        Else
                            pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_is_limited_student", CType(vContractInfo(contract_STUDENT_COUNT), Integer), False)
                        End If
                    Else
                        pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_is_limited_student", CType(vContractInfo(contract_STUDENT_COUNT), Integer), False)
                    End If
                End If


                ' A license with no DP detail but an active DP, through its window, is recorded as
                ' Standard.
                dp = getDPinfo()
                If dp = CONTRACT_DP_DETAIL.None AndAlso getContract(HAS_CONTRACT.DP, False) <> String.Empty Then
                    dp = CONTRACT_DP_DETAIL.Standard
                End If
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_dp", dp, False)


                ' The other units are stored as 0 or 1 from getContract with windows counted, so a
                ' window open today is saved as contracted.
                If getContract(HAS_CONTRACT.DJ, False) = String.Empty Then
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_dj", 0, False)
                Else
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_dj", 1, False)
                End If

                If getContract(HAS_CONTRACT.DH, False) = String.Empty Then
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_dh", 0, False)
                Else
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_dh", 1, False)
                End If

                If getContract(HAS_CONTRACT.EK, False) = String.Empty Then
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_ek", 0, False)
                Else
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_ek", 1, False)
                End If

                If getContract(HAS_CONTRACT.KK, False) = String.Empty Then
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_kk", 0, False)
                Else
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_kk", 1, False)
                End If

                ' mk is bound only when the column exists, matching the INSERT text chosen above.
                If hasMkActive = True Then
                    If getContract(HAS_CONTRACT.MK, False) = String.Empty Then
                        pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_mk", 0, False)
                    Else
                        pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_mk", 1, False)
                    End If
                End If

                ' TimeLimit and ServicePack must be present and valid; otherwise Date.Parse or the
                ' Integer conversion fails and the transaction rolls back. StudentOnly defaults to
                ' 0.
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_time_limit", Date.Parse(getHashTable(vSecurityInfo, "更新情報", SYS_PRM_TIMELIMIT, False, Nothing).ToString(), Globalization.CultureInfo.InvariantCulture), False)
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_sp_no", CType(getHashTable(vSecurityInfo, "更新情報", SYS_PRM_SERVICEPACK, True, Nothing), Integer), False)
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_id", getHashTable(vUserInfo, "ライセンス情報", "ID", False, Nothing).ToString, False)
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_passwd", getHashTable(vUserInfo, "ライセンス情報", "Passwd", False, Nothing).ToString, False)
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_name", getHashTable(vUserInfo, "ライセンス情報", "Name", False, Nothing).ToString, False)
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_student_only", CType(getHashTable(vSecurityInfo, "更新情報", SYS_PRM_STUDENTONLY, True, 0), Integer), False)

                ' Free trials store the fixed trial value in all three key columns, which
                ' getDBmatchStatus recognises. Other licenses store the encrypted MAC and HDD
                ' serial and the ProtectKey as is.
                If getTrialDiv(judge.modJudge.CONTENT_DIV.ETR) = TRIAL_DIV.FreeTrial Then
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_secA", TRIAL_VXD_PASSWORD, False)
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_secV", TRIAL_VXD_PASSWORD, False)
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_protect_key", TRIAL_VXD_PASSWORD, False)
                Else
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_secA", drabeTia.cryptCtrl.EncryptString(getHashTable(SecurityInfo, "キー情報A", SYS_PRM_MAC_ADDR, False, "00:00:00:00:00:00").ToString, "<ENCRYPTION_KEY>"), False)
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_secV", drabeTia.cryptCtrl.EncryptString(getHashTable(SecurityInfo, "キー情報V", SYS_PRM_HDD_SERIAL, False, String.Empty).ToString, "<ENCRYPTION_KEY>"), False)
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_protect_key", getHashTable(SecurityInfo, "プロテクトキー", "ProtectKey", False, String.Empty).ToString, False)
                End If

                ' ContractTo defaults to TimeLimit and is added to SecurityInfo, so the next
                ' isSetData also writes it to the file.
                If vSecurityInfo.ContainsKey("ContractTo") = False Then vSecurityInfo.Add("ContractTo", vSecurityInfo(SYS_PRM_TIMELIMIT).ToString)
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_contract_to", Date.Parse(CType(getHashTable(SecurityInfo, "契約終了日", "ContractTo", False, Nothing), String), Globalization.CultureInfo.InvariantCulture), False)
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_usable_subjects", getUsableSubjects(Me), False)
                ' is_master is inserted as 0. setIsMasterData then promotes this row when the
                ' connection points at this machine.
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_is_master", 0, False)
                If getContract(HAS_CONTRACT.ej, False) = String.Empty Then
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_ej", 0, False)
                Else
                    pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_ej", 1, False)
                End If
                dbItem.executeSQL(pConn, workSql.ToString, pCmdParam, pTran, -1)

                setIsMasterData(pConn, Me, pTran)

                ' The master template row always takes this license's TimeLimit, whatever
                ' setIsMasterData decided.
                workSql = New System.Text.StringBuilder
                workSql.Append("UPDATE t_contract SET ")
                workSql.Append("time_limit = @p_time_limit ")
                workSql.Append("WHERE license_code = 'master'")
                pCmdParam = dbItem.setDbParameter(oUtil.DBtype, pCmdParam, "p_time_limit", Date.Parse(vSecurityInfo(SYS_PRM_TIMELIMIT).ToString(), Globalization.CultureInfo.InvariantCulture), True)
                dbItem.executeSQL(pConn, workSql.ToString, pCmdParam, pTran, -1)

                pTran.Commit()

            Catch axe As appException
                dbItem.rollbackTransaction(pTran)
                Throw axe
            Catch ex As Exception
                dbItem.rollbackTransaction(pTran)
                Throw ex
            Finally
                dbItem.DestroyDB(Nothing, pTran)
                dbItem.DisconnectTemporaryConnection(pConn, oCore)
            End Try

        End Sub

        ''' <summary>マスタ設定データの再設定  実際に保存するライセンス＝マスタの場合のみ実行</summary>
        ''' <param name="pConn">接続済み</param>
        Public Shared Sub setIsMasterData(ByVal pConn As Data.Common.DbConnection, ByVal pSys As Contract, Optional ByVal pTr As Data.Common.DbTransaction = Nothing)
            Dim pCmd As Data.Common.DbCommand = Nothing
            Dim hostNameList As New Generic.List(Of String)
            Dim hasLocalhost As Boolean = False
            Dim hostname As String = String.Empty

            ' Builds the server names this machine can appear under: localhost and loopback with
            ' the instance, the host name with the instance, and the host's IP. Master flags
            ' change only when one of them follows "Server=" in the connection string.
            hostNameList.Add("localhost\LSOFTETR10DB")
            hostNameList.Add("127.0.0.1\LSOFTETR10DB")
            hostname = System.Net.Dns.GetHostName()
            hostNameList.Add(dbItem.getAppendInstanceName(hostname, "LSOFTETR10DB", pConn))
            hostNameList.Add(networkItem.getIPaddressByHostname(hostname))

            For Each workName In hostNameList
                If pConn.ConnectionString.IndexOf("Server=" & workName) >= 0 Then
                    hasLocalhost = True
                    Exit For
                End If
            Next

            If hasLocalhost = True Then
                Try
                    pCmd = dbItem.getNewCommand(pConn)
                    pCmd = dbItem.setDbParameter(pCmd, "p_code", pSys.LicenseCode)
                    pCmd.Transaction = pTr

                    ' The two updates leave this license as the only row with is_master = 1.
                    pCmd.CommandText = "UPDATE t_contract SET is_master = 0 WHERE NOT license_code = @p_code"
                    pCmd.ExecuteNonQuery()

                    pCmd.CommandText = "UPDATE t_contract SET is_master = 1 WHERE license_code = @p_code"
                    pCmd.ExecuteNonQuery()

                    ' When ContractTo parses, it is written to every t_contract row, because this
                    ' update has no WHERE clause. The parameters are cleared first so that only
                    ' @p_contract_to is bound.
                    If pSys.SecurityInfo.ContainsKey("ContractTo") AndAlso IsDate(pSys.SecurityInfo("ContractTo")) Then
                        pCmd.CommandText = "UPDATE t_contract SET contract_to = @p_contract_to "
                        pCmd.Parameters.Clear()
                        pCmd = dbItem.setDbParameter(pCmd, "p_contract_to", Date.Parse(CStr(pSys.SecurityInfo("ContractTo")), Globalization.CultureInfo.InvariantCulture))
                        pCmd.ExecuteNonQuery()
                    End If

                Catch axe As appException
                    Throw axe
                Catch ex As Exception
                    Throw ex
                Finally
                    dbItem.DestroyDB(Nothing, pCmd, Nothing)
                End Try
            End If
        End Sub


        Public Function isConnectiveMDB(ByVal path As String, _
                                        Optional pIsCheckSelf As Boolean = True) As Boolean
            Dim cmd As Data.Common.DbCommand = Nothing
            Dim conn As Data.Common.DbConnection = Nothing
            Dim judgeMode As RUN_SYMBOL = RUN_SYMBOL.Standard
            Dim studentCount As Integer = 0

            Try
                ' For file databases the path must exist. SQLSV targets are server names and are
                ' not checked here.
                If oUtil.DBtype = dbItem.DB_TYPE.SQLSV Then
                    ' SQLでは接続の判定は行わない 
                ElseIf IO.File.Exists(path) = False Then
                    Throw New Exception("ファイル[" & path & "]が存在しません。ご確認ください。")
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("ネットワーク接続先の確認中にエラーが発生しました。" & vbCrLf & ex.Message)
            End Try

            ' pIsCheckSelf refuses a target that is this machine's own database. For SQLSV that
            ' means its host or IP with the instance name; for files, its own MDB path. The
            ' comparison is exact string equality.
            If pIsCheckSelf = True Then
                Try
                    If oUtil.DBtype = dbItem.DB_TYPE.SQLSV Then
                        If path = dbItem.getAppendInstanceName(System.Net.Dns.GetHostName(), "LSOFTETR10DB", oUtil.DBtype) Then
                            Throw New Exception("指定されたデータベースはこのコンピュータの中にある為、ネットワークモードにできません。")
                        ElseIf path = dbItem.getAppendInstanceName(networkItem.getIPaddressByHostname(System.Net.Dns.GetHostName()), "LSOFTETR10DB", oUtil.DBtype) Then
                            Throw New Exception("指定されたデータベースはこのコンピュータの中にある為、ネットワークモードにできません。")
                        End If
                    Else
                        If path = oUtil.getMdbPath() Then
                            Throw New Exception("指定されたデータベースはこのコンピュータの中にある為、ネットワークモードにできません。")
                        End If
                    End If
                Catch axe As appException
                    Throw axe
                Catch ex As Exception
                    Throw New Exception("ネットワーク接続先の確認中にエラーが発生しました。" & vbCrLf & ex.Message)
                End Try
            End If
            '-----------------------------------
            ' 接続先の利用期限を確認する 

            Try
                conn = getDBConnection(conn, path, oUtil.MdbPassword, _
                                       oSystemInfo.SystemName, oUtil.DBUserName, _
                                       oUtil.DBSchemeName, 2)
                cmd = conn.CreateCommand()

                ' The remote row checked is the one flagged is_master, or the 'master' template
                ' row when no row is flagged.
                If hasMasterRecord(conn) = True Then
                    cmd.CommandText = "SELECT * FROM t_contract WHERE is_master = 1"
                Else
                    cmd.CommandText = "SELECT * FROM t_contract WHERE license_code = 'master'"
                End If

                Using dr As Data.Common.DbDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        ' The remote row must not be expired (time_limit before today) and must
                        ' carry the same service-pack number as this file.
                        If Date.Compare(dbItem.getDateField(dr, "time_limit", False, Date.MinValue), Now.Date) < 0 Then
                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                & "接続先のｅトレ・ｅジャッジ データベースは使用期限が切れています。")
                        ElseIf CType(getHashTable(SecurityInfo, "更新情報", SYS_PRM_SERVICEPACK, True, Nothing), Integer) <> dbItem.getIntField(dr, "sp_no", False, 0) Then
                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                & "接続先とのサービスパック番号が異なります。")
                        Else
                            ' A Child machine may join only a Standard or Julius database. Any
                            ' other mode must match the remote mode exactly, unless
                            ' oSys.isEJclient is true.
                            judgeMode = CType(dbItem.getIntField(dr, "student_only", False, 0), RUN_SYMBOL)

                            Select Case getRunMode()
                                Case RUN_SYMBOL.Child
                                    Select Case judgeMode
                                        Case RUN_SYMBOL.Standard, RUN_SYMBOL.Julius
                                        Case Else
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                                & "接続先との契約形態が異なります。")
                                    End Select

                                Case Else
                                    If oSys.isEJclient = False AndAlso judgeMode <> getRunMode() Then
                                        Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                            & "接続先との契約形態が異なります。")
                                    End If

                                    ' Student limits are compared as raw codes, the form
                                    ' saveToTable stores. A local code inside its unlimited window
                                    ' counts as 0. A limited machine may not join a database with
                                    ' remote code 0 or a larger code: local 2 with remote 3 is
                                    ' refused, local 3 with remote 2 is allowed.
                                    studentCount = CType(getHashTable(ContractInfo, "契約情報", contract_STUDENT_COUNT, True, Nothing), Integer)
                                    If studentCount > 0 _
                                         AndAlso vContractInfo.ContainsKey(SYS_PRM_SHORTTERM_STUDENTS_START) _
                                         AndAlso vContractInfo.ContainsKey(SYS_PRM_SHORTTERM_STUDENTS_END) Then
                                        Dim startdate As Date = Date.MinValue
                                        Dim endDate As Date = Date.MinValue

                                        ' An unparsable start stays at Date.MinValue and so counts
                                        ' as already started. An unparsable end stays at MinValue
                                        ' and so keeps the window closed.
                                        If IsDate(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_START).ToString) = True Then startdate = Date.Parse(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_START).ToString(), Globalization.CultureInfo.InvariantCulture)
                                        If IsDate(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_END).ToString) = True Then endDate = Date.Parse(vContractInfo(SYS_PRM_SHORTTERM_STUDENTS_END).ToString(), Globalization.CultureInfo.InvariantCulture)

                                        If Date.Compare(startdate, Now.Date) <= 0 Then
                                            If Date.Compare(endDate, Now.Date) >= 0 Then
                                                studentCount = 0
                                            End If
                                        End If
                                    End If

                                    If studentCount > 0 Then
                                        If dbItem.getIntField(dr, "is_limited_student", False, 0) = 0 Then
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf & _
                                                                "このパソコンは登録人数限定の契約です。登録人数が無制限のデータベースへアクセスすることはできません。")
                                        ElseIf studentCount < dbItem.getIntField(dr, "is_limited_student", False, 0) Then
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf & _
                                                                "このパソコンより登録人数限定が多い契約のｅトレ・ｅジャッジには接続できません。")


                                        End If
                                    End If

                                    If oSys.isEJclient = False Then
                                        ' Both sides treat LowOnly as Standard, and a local None
                                        ' with an active DP counts as Standard. A local Standard
                                        ' may join any database; otherwise both details must be
                                        ' equal. For DJ, DH, KK and EK, this machine must not lack
                                        ' a unit the remote has.
                                        Dim valueA As CONTRACT_DP_DETAIL = getDPinfo()
                                        Dim valueB As CONTRACT_DP_DETAIL = CType(dbItem.getIntField(dr, "dp", False, 0), CONTRACT_DP_DETAIL)

                                        If valueA = CONTRACT_DP_DETAIL.None AndAlso getContract(HAS_CONTRACT.DP, False) <> String.Empty Then
                                            valueA = CONTRACT_DP_DETAIL.Standard
                                        End If

                                        If valueA = CONTRACT_DP_DETAIL.LowOnly Then valueA = CONTRACT_DP_DETAIL.Standard
                                        If valueB = CONTRACT_DP_DETAIL.LowOnly Then valueB = CONTRACT_DP_DETAIL.Standard

                                        If valueA <> CONTRACT_DP_DETAIL.Standard AndAlso valueA <> valueB Then
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                                & "接続先との小学生ユニット契約が異なります。")
                                        ElseIf getContract(HAS_CONTRACT.DJ, False) = String.Empty AndAlso dbItem.getIntField(dr, "dj", False, 0) = 1 Then
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                                & "このパソコンには中学生ユニットがない為、中学生ユニットがあるデータベースへアクセスすることはできません。")
                                        ElseIf getContract(HAS_CONTRACT.DH, False) = String.Empty AndAlso dbItem.getIntField(dr, "dh", False, 0) = 1 Then
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                                & "このパソコンには高校生ユニットがない為、高校生ユニットがあるデータベースへアクセスすることはできません。")
                                        ElseIf getContract(HAS_CONTRACT.KK, False) = String.Empty AndAlso dbItem.getIntField(dr, "kk", False, 0) = 1 Then
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                                & "接続先とのPLUSユニット（漢検）契約が異なります。")
                                        ElseIf getContract(HAS_CONTRACT.EK, False) = String.Empty AndAlso dbItem.getIntField(dr, "ek", False, 0) = 1 Then
                                            Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                                & "接続先とのPLUSユニット（英検）契約が異なります。")
                                        End If

                                        ' The mk column may be absent from the remote table, so a
                                        ' failed read counts as 0.
                                        If getContract(HAS_CONTRACT.MK, False) = String.Empty Then
                                            Dim mk As Integer = 0
                                            Try
                                                mk = dbItem.getIntField(dr, "mk", False, 0)
                                            Catch ex As Exception
                                            End Try
                                            If mk = 1 Then
                                                Throw New Exception("ネットワーク接続先のデータベースにアクセスできません。" & vbCrLf _
                                                                    & "接続先とのPLUSユニット（数検）契約が異なります。")
                                            End If
                                        End If
                                    End If
                            End Select
                        End If
                    Else
                        Throw New Exception("ネットワーク接続先データベースの契約情報の取得に失敗しました。")
                    End If

                    dr.Close()
                End Using

                Return True

            Catch axe As appException
                Throw axe
            Catch oleEx As OleDb.OleDbException
                ' OleDb errors are reported as the target not being a database of this
                ' application.
                Throw New Exception("ネットワーク接続の確立中にエラーが発生しました。" & vbCrLf & _
                                    "このデータベースはｅトレ・ｅジャッジ用のファイルではない可能性があります。")

            Catch ex As Exception
                ' If the connection has closed and reconnecting succeeds, the whole check reruns
                ' from the beginning.
                If conn Is Nothing = False AndAlso conn.State = ConnectionState.Closed _
                        AndAlso dbItem.reConnectDB(conn, -1, -1, -1) = True Then
                    Return isConnectiveMDB(path, pIsCheckSelf)
                End If
                Throw New Exception("ネットワーク接続の確立中にエラーが発生しました。" & vbCrLf & ex.Message)
            Finally
                ' The command and connection are released on every exit path.
                dbItem.DestroyDB(cmd, Nothing)
                dbItem.Disconnect(conn)
            End Try


        End Function

        ''' <summary>対象のデータベースはが弊社ＥＪクライアントに接続可能かを判別する</summary>
        ''' <param name="path">対象のＤＢ名</param>
        ''' <param name="pIsCheckSelf">自分自身のデータベース名との重複を確認するか？</param>
        Public Function isConnectiveForJudgeClient(ByVal path As String, _
                                                   Optional pIsCheckSelf As Boolean = True) As Boolean
            ' Uses the same self-check and master-row lookup as isConnectiveMDB but tests only
            ' three conditions: not expired, same service-pack number, and an ej flag of 1.
            Dim cmd As Data.Common.DbCommand = Nothing
            Dim conn As Data.Common.DbConnection = Nothing
            Dim ejMode As RUN_SYMBOL = RUN_SYMBOL.Standard

            Try
                If oUtil.DBtype = dbItem.DB_TYPE.SQLSV Then
                    ' SQLでは接続の判定は行わない 
                ElseIf IO.File.Exists(path) = False Then
                    Throw New Exception("ファイル[" & path & "]が存在しません。ご確認ください。")
                End If
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw New Exception("ネットワーク接続先の確認中にエラーが発生しました。" & vbCrLf & ex.Message)
            End Try

            If pIsCheckSelf = True Then
                '-----------------------------------
                ' 同一MDBへの接続は行わない 

                Try
                    If oUtil.DBtype = dbItem.DB_TYPE.SQLSV Then
                        If path = dbItem.getAppendInstanceName(System.Net.Dns.GetHostName(), "LSOFTETR10DB", oUtil.DBtype) Then
                            Throw New Exception("指定されたデータベースはこのコンピュータの中にある為、ｅトレ親機として接続できません。")
                        ElseIf path = dbItem.getAppendInstanceName(networkItem.getIPaddressByHostname(System.Net.Dns.GetHostName()), "LSOFTETR10DB", oUtil.DBtype) Then
                            Throw New Exception("指定されたデータベースはこのコンピュータの中にある為、ｅトレ親機として接続できません。")
                        End If
                    Else
                        If path = oUtil.getMdbPath() Then
                            Throw New Exception("指定されたデータベースはこのコンピュータの中にある為、ｅトレ親機として接続できません。")
                        End If

                    End If
                Catch axe As appException
                    Throw axe
                Catch ex As Exception
                    Throw New Exception("接続先の確認中にエラーが発生しました。" & vbCrLf & ex.Message)
                End Try
            End If
            '-----------------------------------
            ' 接続先の利用期限を確認する 

            Try
                conn = getDBConnection(conn, path, oUtil.MdbPassword, _
                                       oSystemInfo.SystemName, oUtil.DBUserName, _
                                       oUtil.DBSchemeName, -1)
                cmd = conn.CreateCommand()


                If hasMasterRecord(conn) = True Then
                    cmd.CommandText = "SELECT * FROM t_contract WHERE is_master = 1"
                Else
                    cmd.CommandText = "SELECT * FROM t_contract WHERE license_code = 'master'"
                End If

                Using dr As Data.Common.DbDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        If Date.Compare(dbItem.getDateField(dr, "time_limit", False, Date.MinValue), Now.Date) < 0 Then
                            Throw New Exception("ｅトレ親機にアクセスできません。" & vbCrLf _
                                                & "接続先のｅトレ親機は使用期限が切れています。")
                        ElseIf CType(getHashTable(SecurityInfo, "更新情報", SYS_PRM_SERVICEPACK, True, Nothing), Integer) <> dbItem.getIntField(dr, "sp_no", False, 0) Then
                            Throw New Exception("ｅトレ親機にアクセスできません。" & vbCrLf _
                                                & "接続先とのサービスパック番号が異なります。")
                        ElseIf dbItem.getIntField(dr, contract_EJ, True, 0) <> 1 Then
                            Throw New Exception("ｅトレ親機にアクセスできません。" & vbCrLf _
                                                & "接続先のｅトレ親機には、ｅジャッジ契約がありません。")
                        End If
                    Else
                        Throw New Exception("ｅトレ親機の契約情報の取得に失敗しました。")
                    End If

                    dr.Close()
                End Using

                Return True

            Catch axe As appException
                Throw axe
            Catch oleEx As OleDb.OleDbException
                Throw New Exception("ネットワーク接続の確立中にエラーが発生しました。" & vbCrLf & _
                                    "このデータベースはｅトレ・ｅジャッジ用のファイルではない可能性があります。")

            Catch ex As Exception
                Throw New Exception("ネットワーク接続の確立中にエラーが発生しました。" & vbCrLf & ex.Message)
            Finally
                dbItem.DestroyDB(cmd, Nothing)
                dbItem.Disconnect(conn)
            End Try

        End Function

        Public Shared Function getIsExistsMyLicense(ByVal pConn As Data.Common.DbConnection, _
                                                    ByVal pLicenseCode As String, _
                                                    ByVal pTableName As String) As Boolean
            Dim cmdParam As ArrayList = Nothing

            ' True when at least one row of pTableName carries this license code.
            cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", pLicenseCode, False)
            Return (dbItem.getRecordCount(pConn, pTableName, "license_code = @p_license_code", "", cmdParam, Nothing, -1) <> 0)

        End Function

        ''' <summary>契約情報　存在確認</summary>
        ''' <param name="pcontractName">比較キー</param>
        ''' <param name="isMultiValues">数値契約(人数情報)かどうか</param>
        Public Function isExistscontract(ByVal pcontractName As String, ByVal isMultiValues As Boolean) As Boolean
            ' Count entries (isMultiValues) are active above 0; flag entries are active only at
            ' exactly 1. A missing key gives False, and a non-numeric value makes CInt throw.
            If ContractInfo.Contains(pcontractName) Then
                If isMultiValues Then
                    Return (CInt(vContractInfo(pcontractName)) > 0)
                Else
                    Return (CInt(vContractInfo(pcontractName)) = 1)
                End If
            Else
                Return False
            End If
        End Function


        Public Shared Function getProductContract(ByVal pSys As Contract) As PRODUCT_CONTRACT
            ' Combines hasEtrContract and hasEJcontract, both of which count windows, into one of
            ' four products; a license with neither is an EJ client. Any exception, such as one
            ' raised for a missing contract key, gives Unknown.
            Try
                If pSys.hasEtrContract = True Then
                    If pSys.hasEJcontract = True Then
                        Return PRODUCT_CONTRACT.EtrEj
                    Else
                        Return PRODUCT_CONTRACT.EtrOnly
                    End If
                Else
                    If pSys.hasEJcontract = True Then
                        Return PRODUCT_CONTRACT.EjOnly
                    Else
                        Return PRODUCT_CONTRACT.EjClient
                    End If
                End If
            Catch ex As Exception
                Return PRODUCT_CONTRACT.Unknown
            End Try
        End Function

        Public Shared Function hasContract(ByRef pConn As Data.Common.DbConnection, _
                                           ByVal pLicense As String, _
                                           ByVal pContract As HAS_CONTRACT) As Boolean

            Dim cmdParam As ArrayList = Nothing
            cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license", pLicense, False)
            ' Reads the license's t_contract row and tests the selected column for a value above
            ' 0; Plus is true when any of ek, kk or mk is set. A missing row throws.
            Using dr As Data.Common.DbDataReader = dbItem.getDataReaderForReTry(pConn, "SELECT * FROM t_contract WHERE license_code = @p_license ", cmdParam, Nothing, -1, -1, -1, -1)
                If dr.Read = True Then
                    Select Case pContract
                        Case HAS_CONTRACT.DP
                            Return (dbItem.getIntField(dr, "dp", False, 0) > 0)
                        Case HAS_CONTRACT.DJ
                            Return (dbItem.getIntField(dr, "dj", False, 0) > 0)
                        Case HAS_CONTRACT.DH
                            Return (dbItem.getIntField(dr, "dh", False, 0) > 0)
                        Case HAS_CONTRACT.ej
                            Return (dbItem.getIntField(dr, contract_EJ, False, 0) > 0)
                        Case HAS_CONTRACT.EK
                            Return (dbItem.getIntField(dr, "ek", False, 0) > 0)
                        Case HAS_CONTRACT.KK
                            Return (dbItem.getIntField(dr, "kk", False, 0) > 0)
                        Case HAS_CONTRACT.MK
                            Return (dbItem.getIntField(dr, "mk", False, 0) > 0)
                        Case HAS_CONTRACT.Plus
                            Return (dbItem.getIntField(dr, "ek", False, 0) > 0 OrElse _
                                    dbItem.getIntField(dr, "kk", False, 0) > 0 OrElse _
                                    dbItem.getIntField(dr, "mk", False, 0) > 0)
                    End Select
                Else
                    Throw New Exception("教科情報の取得中にエラーが発生しました。")
                End If
                dr.Close()
            End Using
        End Function

        Public Function getLimitedStudentCount(ByVal pIsRetailOnly As Boolean) As Integer
            Dim workCount As Integer = 0

            ' Maps the stored code to a head count: 0 is unlimited (Integer.MaxValue), 1 is 25, 3
            ' is 50, and any other n is (n-1)*20+10, so 2 gives 30 and 4 gives 70. Without
            ' pIsRetailOnly, an open unlimited window also yields MaxValue. A missing key throws.
            If ContractInfo.Contains(contract_STUDENT_COUNT) Then
                Select Case CInt(vContractInfo(contract_STUDENT_COUNT))
                    Case 0
                        Return Integer.MaxValue
                    Case 1
                        workCount = 25
                    Case 3
                        workCount = 50
                    Case Else
                        workCount = ((CInt(ContractInfo(contract_STUDENT_COUNT)) - 1) * 20) + 10
                End Select

                If pIsRetailOnly Then
                    Return workCount

                ElseIf getIsInShortTerm(SYS_PRM_SHORTTERM_STUDENTS_START, SYS_PRM_SHORTTERM_STUDENTS_END) Then
                    Return Integer.MaxValue
                Else
                    Return workCount
                End If
            Else
                Throw New Exception("生徒の制限人数取得時にエラーが発生しました。")
            End If
        End Function

        Public Function getDPinfo() As CONTRACT_DP_DETAIL
            ' The stored value is cast to the enum without a range check; a missing key gives
            ' None.
            If ContractInfo.Contains(contract_DP) Then
                Return CType(ContractInfo(contract_DP), CONTRACT_DP_DETAIL)
            Else
                Return CONTRACT_DP_DETAIL.None
            End If
        End Function

        Public Function getTrialDiv(ByVal pContentsDiv As etr10lib.judge.modJudge.CONTENT_DIV) As TRIAL_DIV
            ' ETR reads TrialDiv with a default of 0, which is NotDemo. EJ first adds TrialDivJ =
            ' 0 when it is absent, which changes ContractInfo. Any other content kind skips both
            ' Returns and yields the default NotDemo.
            If pContentsDiv = etr10lib.judge.modJudge.CONTENT_DIV.ETR Then
                Return CType(getHashTable(vContractInfo, "契約情報", "TrialDiv", True, 0), TRIAL_DIV)
            ElseIf pContentsDiv = etr10lib.judge.modJudge.CONTENT_DIV.EJ Then
                If vContractInfo.Contains("TrialDivJ") = False Then
                    vContractInfo.Add("TrialDivJ", 0)
                End If
                Return CType(getHashTable(vContractInfo, "契約情報", "TrialDivJ", True, 0), TRIAL_DIV)
            End If
        End Function

        ''' <summary>バックアップを作成する</summary>
        Public Sub backup()
            ' Copies the current file to etrbk\bak_etr10.vxd beside it, creating the folder if
            ' needed and overwriting any older backup; recovery copies it back. Nothing happens
            ' when the file is absent.
            If IO.File.Exists(oUtil.getVxdPath(False)) = False Then Exit Sub
            If IO.Directory.Exists(System.IO.Path.GetDirectoryName(oUtil.getVxdPath(False)) & "\etrbk") = False Then
                IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(oUtil.getVxdPath(False)) & "\etrbk")
            End If
            IO.File.Copy(oUtil.getVxdPath(False), System.IO.Path.GetDirectoryName(oUtil.getVxdPath(False)) & "\etrbk\bak_etr10.vxd", True)
        End Sub

        ''' <summary>ファイルを復元する</summary>
        Public Sub recovery()
            ' Restores the backup over the default file path. Without a backup nothing changes,
            ' and isGetData's second read then fails as usual.
            If IO.File.Exists(System.IO.Path.GetDirectoryName(oUtil.getVxdPath(True)) & "\etrbk\bak_etr10.vxd") = False Then Exit Sub
            IO.File.Copy(System.IO.Path.GetDirectoryName(oUtil.getVxdPath(True)) & "\etrbk\bak_etr10.vxd", oUtil.getVxdPath(False), True)
        End Sub


        Public Function getLimitDateFromReg() As DateTime
            Return getLimitDateFromReg(oSystemInfo, getUserLicenseID())
        End Function

        Public Shared Function getLimitDateFromReg(ByVal pSystemInfo As systemInfoItem, _
                                                   ByVal pLicenseID As String) As DateTime
            Dim pRegKey As Microsoft.Win32.RegistryKey = Nothing

            ' The free-trial limit is kept per license ID as the default value of
            ' Settings\TrialLimit\<ID>. A missing key, a missing value or unparsable text all give
            ' Date.MinValue, which getTimeLimitStatus treats as no registry limit.
            pRegKey = pSystemInfo.getUserRegistory("Settings\TrialLimit\" & pLicenseID, "")

            If pRegKey Is Nothing Then
                Return Date.MinValue
            ElseIf pRegKey.GetValue("") Is Nothing Then
                Return Date.MinValue
            Else
                If IsDate(pRegKey.GetValue("").ToString()) Then
                    Return Date.Parse(pRegKey.GetValue("").ToString(), Globalization.CultureInfo.InvariantCulture)
                Else
                    Return Date.MinValue
                End If
            End If
        End Function

        Public Sub setLimitDateToReg(ByVal pDate As DateTime)
            setLimitDateToReg(pDate, getUserLicenseID)
        End Sub

        Public Sub setLimitDateToReg(ByVal pDate As Date, ByVal pLicenseID As String)
            Dim pRegKey As Microsoft.Win32.RegistryKey = Nothing

            pRegKey = oSystemInfo.getUserRegistory("Settings\TrialLimit\" & pLicenseID, "")

            ' Writes invariant yyyy/MM/dd text so that getLimitDateFromReg parses it back
            ' unchanged.
            pRegKey.SetValue("", pDate.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), Microsoft.Win32.RegistryValueKind.String)
        End Sub

        Public Function getDBmatchStatus() As AUTH_RESULTS
            Dim pConn As Data.Common.DbConnection = Nothing
            Dim stringSecV As String = String.Empty
            Dim target As String = String.Empty
            Dim cmdParam As ArrayList = Nothing

            Try
                ' Checks the local database. No t_contract row for this license gives
                ' NotDataBaseUnlocked. A free trial then needs secV equal to the trial value,
                ' otherwise NotTrialDataBese; any other license needs a non-empty secV, otherwise
                ' NotDataBaseUnlocked. saveToTable writes these same values.
                pConn = dbItem.ForceConnectToLocalDB(oUtil.DBtype, oDbItem.Conn, oCore, "LSOFTETR10DB")

                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", LicenseCode, False)

                Using dr As Data.Common.DbDataReader = dbItem.getDataReader(pConn, "SELECT COUNT(*) AS cnt FROM t_contract WHERE license_code = @p_license_code", cmdParam, Nothing, -1)
                    If dr.Read = True Then
                        If dbItem.getIntField(dr, "cnt", True, 0) < 1 Then Return AUTH_RESULTS.NotDataBaseUnlocked
                    End If
                    dr.Close()
                End Using

                cmdParam = Nothing
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", LicenseCode, False)
                Using dr As Data.Common.DbDataReader = dbItem.getDataReader(pConn, "SELECT secV FROM t_contract WHERE license_code = @p_license_code", cmdParam, Nothing, -1)
                    If dr.Read = True Then
                        If getTrialDiv(judge.modJudge.CONTENT_DIV.ETR) = TRIAL_DIV.FreeTrial Then
                            If dbItem.getStringField(dr, "secV", True, "") = TRIAL_VXD_PASSWORD Then
                                Return AUTH_RESULTS.OK
                            Else
                                Return AUTH_RESULTS.NotTrialDataBese
                            End If
                        Else
                            If dbItem.getStringField(dr, "secV", True, "") = String.Empty Then
                                Return AUTH_RESULTS.NotDataBaseUnlocked
                            Else
                                Return AUTH_RESULTS.OK
                            End If
                        End If
                    Else
                        Throw New Exception("初期情報データの取得に失敗しました。")
                    End If
                End Using

            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw ex
            Finally
                ' The temporary local connection is released on every path, including the early
                ' returns.
                dbItem.DisconnectTemporaryConnection(pConn, oCore)
            End Try

        End Function


        Public Shared Function isEntried(ByRef pConn As Data.Common.DbConnection, _
                                         ByVal pLicenseCode As String, _
                                         ByVal pTableName As String) As Boolean
            Dim cmdParam As ArrayList = Nothing

            cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", pLicenseCode, False)

            ' Uses the retrying record count, and is true when any row of the table carries this
            ' license code.
            Return (dbItem.getRecordCountForReTry(pConn, pTableName, "license_code = @p_license_code", "", cmdParam, Nothing, -1, -1, -1) > 0)

        End Function

        Public Shared Sub registerTable(ByRef pConn As Data.Common.DbConnection, _
                                        ByVal pLicenseCode As String, _
                                        ByVal pTemplateLicense As String, _
                                        ByVal pTableName As String, _
                                        Optional pIsRefresh As Boolean = False)
            Dim workSql As System.Text.StringBuilder = Nothing
            Dim cmdParam As ArrayList = Nothing
            Dim i As Integer = 0
            Dim templateLicense As String = pTemplateLicense

            ' An empty template means the master rows, and copying a license onto itself is
            ' skipped. Existing rows are kept unless pIsRefresh is set, in which case they are
            ' deleted first.
            If templateLicense = String.Empty Then templateLicense = MASTER_RECORD_LICENSE
            If pLicenseCode = templateLicense Then Exit Sub

            Try

                If isEntried(pConn, pLicenseCode, pTableName) = True Then
                    If pIsRefresh = True Then
                        '削除する
                        workSql = New System.Text.StringBuilder
                        workSql.Append("DELETE FROM ")
                        workSql.Append(pTableName)
                        workSql.Append(" WHERE ")
                        workSql.Append(LICENSE_FIELD_NAME)
                        workSql.Append(" = @p_license_code ")
                        cmdParam = dbItem.setDbParameter(oUtil.DBtype, Nothing, "p_license_code", pLicenseCode, True)
                        dbItem.executeSQL(pConn, workSql.ToString, cmdParam, Nothing, -1)
                    Else
                        Exit Sub
                    End If
                End If


                workSql = New System.Text.StringBuilder
                workSql.Append("INSERT INTO ")
                workSql.Append(pTableName)
                workSql.Append(" SELECT ")

                ' The SELECT list repeats every column in the order returned by getFieldNames,
                ' with license_code replaced by the new code, so the INSERT without a column list
                ' lines up.
                For Each fieldName In dbItem.getFieldNames(pConn, pTableName, "", Nothing, -1, -1, -1)
                    If i > 0 Then workSql.Append(",")
                    If fieldName = LICENSE_FIELD_NAME Then
                        workSql.Append("@p_license_code")
                        workSql.Append(" AS ")
                        workSql.Append(LICENSE_FIELD_NAME)
                        workSql.Append(" ")
                    Else
                        workSql.Append(fieldName)
                        workSql.Append(" ")
                    End If
                    i = i + 1
                Next
                workSql.Append("FROM ")
                workSql.Append(pTableName)
                workSql.Append(" WHERE ")
                workSql.Append(LICENSE_FIELD_NAME)
                workSql.Append("= @p_master_license")
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, Nothing, "p_license_code", pLicenseCode, True)
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_master_license", templateLicense, False)

                dbItem.executeSQL(pConn, workSql.ToString, cmdParam, Nothing, -1)
            Catch ex As Exception
                ' If the failure came with a connection that is no longer open and reconnecting
                ' succeeds, the whole registration reruns. Otherwise the original exception is
                ' rethrown with its stack intact.
                If pConn.State <> ConnectionState.Open AndAlso dbItem.reConnectDB(pConn, -1, -1, -1) = True Then
                    registerTable(pConn, pLicenseCode, pTemplateLicense, pTableName, pIsRefresh)
                Else
                    Throw
                End If
            End Try
        End Sub

        Public Shared Function getNewContract(ByVal pConn As Data.Common.DbConnection, _
                                      ByVal pInitKey As String, _
                                      ByVal pLimitDate As DateTime, _
                                      ByVal pAlertDate As DateTime, _
                                      ByVal pSpNo As Integer, _
                                      ByVal pEjNo As Integer) As Contract
            Dim pSys As Contract = Nothing
            Dim cmdParam As ArrayList = Nothing
            Dim stringSystemKey As String = String.Empty
            Dim tabulateKey As String = String.Empty
            Dim workSql As System.Text.StringBuilder = Nothing
            Dim targetTime As DateTime = Date.MinValue

            ' Builds a fresh Contract from the t_contract row that matches pInitKey, and returns
            ' Nothing when no row matches.
            cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_init_key", pInitKey, False)
            Using dr As Data.Common.DbDataReader = dbItem.getDataReader(pConn, "SELECT * FROM t_contract WHERE init_key = @p_init_key ", cmdParam, Nothing, -1)
                If dr.Read Then
                    ' If the default system file already exists, the method throws instead. The
                    ' message depends on whether the row's created column is set; setCreateDate
                    ' sets it.
                    If IO.File.Exists(oUtil.getVxdPath(True)) Then
                        If dbItem.getStringField(dr, "created", True, "") = String.Empty Then
                            Throw New Exception("エラー(1)が発生しました。初期データを作成することができません。")
                        Else
                            Throw New Exception("実行済みです。初期データを作成する必要はありません。")
                        End If
                    Else
                        pSys = New Contract
                        Try
                            ' Errors while copying the user fields are swallowed, keeping whatever
                            ' was already set; ejID is optional in the same way.
                            pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "ID", dbItem.getStringField(dr, "id", False, ""))
                            pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "Passwd", dbItem.getStringField(dr, "passwd", False, ""))
                            pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "Name", dbItem.getStringField(dr, "name", True, ""))
                            pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "InitKey", pInitKey)
                        Catch ex As Exception
                        End Try

                        Try
                            pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "ejID", dbItem.getStringField(dr, "ejID", True, ""))
                        Catch ex As Exception
                        End Try

                        ' trial_div 2 (RegisteredTrial) takes its limit from the row and sets both
                        ' alert dates ten days earlier. Other kinds use the dates passed in.
                        If dbItem.getIntField(dr, "trial_div", True, 0) = 2 Then
                            pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, "TrialDiv", 2)
                            targetTime = dbItem.getDateField(dr, "time_limit", False, Date.MinValue)

                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT, targetTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT_J, targetTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT_ALERT, targetTime.AddDays(-10).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT_ALERT_J, targetTime.AddDays(-10).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                        Else
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT, pLimitDate.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT_ALERT, pAlertDate.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT_J, pLimitDate.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT_ALERT_J, pAlertDate.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                        End If

                        ' ContractTo starts equal to TimeLimit.
                        pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, "ContractTo", CStr(pSys.SecurityInfo(SYS_PRM_TIMELIMIT)))

                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_STUDENT_COUNT, dbItem.getIntField(dr, "is_limited_student", False, 0))
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DP, dbItem.getIntField(dr, "dp", True, 0))
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DJ, dbItem.getIntField(dr, "dj", False, 0))
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DH, dbItem.getIntField(dr, "dh", False, 0))
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_EJ, dbItem.getIntField(dr, contract_EJ, False, 0))


                        ' A throwaway instance supplies SUBJECT_CODES because the field is not
                        ' Shared. Each code is read from the column named by its digits,
                        ' defaulting to False.
                        Dim workSystem As New Contract
                        Try
                            For Each workCode In workSystem.SUBJECT_CODES
                                pSys.SubjectInfo = pSys.setContractValue(pSys.SubjectInfo, workCode, dbItem.getBoolField(dr, workCode.ToString, True, False))
                            Next
                        Finally
                            If Not workSystem Is Nothing Then workSystem.Dispose()
                        End Try

                        Try
                            ' MAC and HDD serial start empty. isSetData fills the MAC on the first
                            ' write, while an empty HDD serial passes isMatchHDDserial only for
                            ' free trials. RepairCode is today's yyyyMMdd followed by the ID.
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_MAC_ADDR, String.Empty)
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_HDD_SERIAL, String.Empty)
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, "RepairCode", Now.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & dbItem.getStringField(dr, "id", False, ""))
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_SERVICEPACK, pSpNo)
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_EJNUM, pEjNo)
                            pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_STUDENTONLY, dbItem.getIntField(dr, "student_only", True, 0))

                        Catch ex As Exception
                        End Try

                    End If
                End If
                dr.Close()
            End Using

            Return pSys
        End Function

        Public Shared Function getNewContractOnline(ByVal pURI As String, _
                                                    ByVal pInitKey As String, _
                                                    ByVal pSpNo As Integer, _
                                                    ByVal pEjNo As Integer, _
                                                    Optional ByVal pEncode As util.ENCODE_DIV = util.ENCODE_DIV.UTF8NotBOM) As Contract
            Dim workURI As System.Text.StringBuilder = Nothing
            Dim webTbl As Hashtable = Nothing
            Dim errorMessage As String = String.Empty
            Dim pSys As Contract = Nothing
            Dim subjects As String()

            workURI = New Text.StringBuilder
            workURI.Append(pURI)
            workURI.Append("?")
            workURI.Append("init_key=")
            workURI.Append(Uri.EscapeDataString(pInitKey))

            webTbl = webClientItem.getWebResponseTable(workURI.ToString, pEncode, False)
            ' Requests base?init_key=<escaped key>. An empty reply throws with code -9, and a stat
            ' outside WEB_INIT_REG_CODE throws with code -3. NotFound returns Nothing, and the
            ' other defined codes build a Contract from the reply fields.
            If webTbl.Count > 0 Then
                If [Enum].IsDefined(GetType(WEB_INIT_REG_CODE), CType(webTbl("stat"), Integer)) = True Then
                    If CType(webTbl("stat"), Integer) = WEB_INIT_REG_CODE.NotFound Then
                        Return Nothing
                    End If
                Else
                    errorMessage = "コード-3：認識できないコードを取得しました。[" & webTbl("stat").ToString & "]"
                End If
            Else
                errorMessage = "コード-9：認証サーバからのデータを受信することができません。"
            End If

            If errorMessage <> String.Empty Then
                Throw New Exception("このライセンスは現在使用することができません。" & vbCrLf & errorMessage)
            Else

                pSys = New Contract

                pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "ID", webTbl("id").ToString)
                pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "Passwd", webTbl("pw").ToString)
                pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "Name", webTbl("name").ToString)

                pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, "TrialDiv", CType(webTbl("trial_div"), Integer))
                pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_STUDENT_COUNT, CType(webTbl("is_limited_student"), Integer))
                pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DP, CType(webTbl("dp"), Integer))
                pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DJ, CType(webTbl("dj"), Integer))
                pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DH, CType(webTbl("dh"), Integer))
                pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_EJ, CType(webTbl(contract_EJ), Integer))

                ' sbj is a comma list of codes, and each code in SUBJECT_CODES is enabled only
                ' when its exact text appears in the list. "13,21" enables 13 and 21 and disables
                ' every other code.
                subjects = webTbl("sbj").ToString.Split(","c)
                Dim wcode As Integer
                For Each wcode In pSys.SUBJECT_CODES
                    pSys.SubjectInfo = pSys.setContractValue(pSys.SubjectInfo, wcode, subjects.Contains(wcode.ToString))
                Next

                ' Same machine-binding defaults and RepairCode as getNewContract.
                pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_MAC_ADDR, String.Empty)
                pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_HDD_SERIAL, String.Empty)
                pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, "RepairCode", Now.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & webTbl("id").ToString)
                pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_SERVICEPACK, pSpNo)
                pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_EJNUM, pEjNo)
                pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_STUDENTONLY, CType(webTbl("student_only"), Integer))

                Return pSys

            End If

        End Function

        Public Function setContractValue(ByVal t As Hashtable, ByVal key As String, ByVal value As Object) As Hashtable
            ' Upsert: overwrites an existing key or adds a new one, then returns the same table
            ' instance. Callers can therefore assign the result back to the property without
            ' replacing anything.
            If t.Contains(key) Then
                t(key) = value
            Else
                t.Add(key, value)
            End If
            Return t
        End Function

        Public Function setContractValue(ByVal t As Hashtable, ByVal key As Integer, ByVal value As Object) As Hashtable
            ' Integer-key overload used for SubjectInfo, so that codes stay boxed Integers.
            If t.Contains(key) Then
                t(key) = value
            Else
                t.Add(key, value)
            End If
            Return t
        End Function

        Public Sub setCreateDate(ByVal pConn As Data.Common.DbConnection, ByVal pInitKey As String)
            Dim cmdParam As ArrayList = Nothing

            ' Stamps the created column for the init key with today's invariant date text.
            ' getNewContract reads a non-empty created as setup already done.
            cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_created", Now.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), False)
            cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_init_key", pInitKey, False)
            dbItem.executeSQL(pConn, "UPDATE t_contract SET created = @p_created WHERE init_key = @p_init_key", cmdParam, Nothing, -1)
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            Finalize()
        End Sub

        Public Sub setSubjectInfo(ByVal pConn As Data.Common.DbConnection)
            Dim sqlText As New System.Text.StringBuilder
            Dim cmdParam As ArrayList = Nothing

            sqlText.Append("UPDATE t_contract SET ")
            ' Child mode stores NULL in usable_subjects. Other modes store the comma list from
            ' getUsableSubjects, written inline into the SQL text for this license's row.
            If CType(vSecurityInfo(SYS_PRM_STUDENTONLY), Integer) = RUN_SYMBOL.Child Then
                sqlText.Append("usable_subjects = NULL ")
            Else
                sqlText.Append("usable_subjects = '")
                sqlText.Append(getUsableSubjects(Me))
                sqlText.Append("' ")
            End If

            sqlText.Append(" WHERE license_code = @p_license_code ")
            cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", LicenseCode, False)

            dbItem.executeSQL(pConn, sqlText.ToString, cmdParam, Nothing, -1)
        End Sub

        Public Shared Function getUsableSubjects(ByVal pItem As Contract) As String
            Dim codeList As New System.Text.StringBuilder
            Dim subjectCount As Integer = 0

            ' Comma list of enabled codes in Hashtable enumeration order, which is not sorted;
            ' getUsableSubjectCodes gives SUBJECT_CODES order instead. Keys must be Integers
            ' because the loop variable is typed Integer.
            For Each workCode As Integer In pItem.SubjectInfo.Keys
                If CBool(pItem.SubjectInfo(workCode)) Then
                    If subjectCount > 0 Then codeList.Append(",")
                    codeList.Append(workCode.ToString)
                    subjectCount += 1
                End If
            Next

            Return codeList.ToString

        End Function

        ''' <summary>子機への契約情報の提供（複数契約）</summary>
        ''' <param name="pConn">接続済みのデータベース</param>
        ''' <remarks>MDB用</remarks>
        Public Sub setUsableContentsForChild(ByRef pConn As Data.Common.DbConnection)
            Dim sqlText As New System.Text.StringBuilder
            Dim currentValue As Integer = 0
            Dim masterValue As Integer = 0
            Dim newSubjectInfo As Hashtable = Nothing
            Dim allSubjects As String()
            Dim workSubjectCode As Integer = 0
            Dim workSubject As String

            ' Rebuilds this machine's DP, DJ and DH values and its subject flags from every
            ' is_master = 1 row. The three values start at 0 and all subjects at False, then each
            ' row is merged in.
            newSubjectInfo = New Hashtable
            sqlText.Append("SELECT * FROM t_contract ")
            sqlText.Append("WHERE is_master = 1 ")

            vContractInfo(contract_DP) = 0
            vContractInfo(contract_DJ) = 0
            vContractInfo(contract_DH) = 0


            ' 教科情報を作成する 
            For Each subjectCode As Integer In vSubjectInfo.Keys
                ' The new subject table keeps the existing codes but with every flag False. Codes
                ' from the database that are not already keys are ignored later.
                newSubjectInfo.Add(subjectCode, False)
            Next

            vSubjectInfo = newSubjectInfo

            Using dr As Data.Common.DbDataReader = dbItem.getDataReaderForReTry(pConn, sqlText.ToString, Nothing, Nothing, -1, -1, -1, -1)
                While dr.Read
                    currentValue = CType(vContractInfo(contract_DP), Integer)
                    masterValue = dbItem.getIntField(dr, "dp", False, 0)

                    ' DP merge: None takes the row's value, Standard is kept, and any other value
                    ' is replaced by a smaller row value. Junior6 (4) meeting LowOnly (2) becomes
                    ' LowOnly.
                    If currentValue = CONTRACT_DP_DETAIL.None Then
                        vContractInfo(contract_DP) = masterValue
                    Else
                        If currentValue = CONTRACT_DP_DETAIL.Standard Then
                        ElseIf currentValue > masterValue Then
                            '小学生 全教科　>　小学生 簡易　となる場合
                            vContractInfo(contract_DP) = masterValue
                        End If
                    End If

                    currentValue = CType(vContractInfo(contract_DJ), Integer)
                    masterValue = dbItem.getIntField(dr, "dj", False, 0)
                    ' DJ and DH take the row's value only while still None, so the first non-zero
                    ' row value sticks.
                    If currentValue = CONTRACT_DJ_DETAIL.None Then
                        vContractInfo(contract_DJ) = masterValue
                    End If

                    currentValue = CType(vContractInfo(contract_DH), Integer)
                    masterValue = dbItem.getIntField(dr, "dh", False, 0)
                    If currentValue = CONTRACT_DH_DETAIL.None Then
                        vContractInfo(contract_DH) = masterValue
                    End If

                    ' Subject flags become the union of every row's usable_subjects list.
                    ' Non-numeric entries are skipped, including the single empty entry that a
                    ' blank list splits into.
                    allSubjects = dbItem.getStringField(dr, "usable_subjects", True, "").Split(","c)
                    For Each workSubject In allSubjects
                        If IsNumeric(workSubject) Then
                            workSubjectCode = CType(workSubject, Integer)
                            If vSubjectInfo.ContainsKey(workSubjectCode) AndAlso CBool(vSubjectInfo(workSubjectCode)) = False Then
                                vSubjectInfo(workSubjectCode) = True
                            End If
                        End If
                    Next
                End While
                dr.Close()
            End Using

        End Sub


        Public Function DeepCopy() As Contract
            Dim pItem As Contract = Nothing
            ' MemberwiseClone alone would share the four tables, so each is replaced by a
            ' Hashtable.Clone. That copies the entries but not the objects they refer to, and
            ' SUBJECT_CODES stays shared.
            pItem = CType(Me.Clone, Contract)
            pItem.UserInfo = CType(Me.UserInfo.Clone(), Hashtable)
            pItem.ContractInfo = CType(Me.ContractInfo.Clone, Hashtable)
            pItem.SubjectInfo = CType(Me.SubjectInfo.Clone, Hashtable)
            pItem.SecurityInfo = CType(Me.SecurityInfo.Clone, Hashtable)

            Return pItem
        End Function

        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

        Public Shared Function hasMasterRecord(ByRef pConn As Data.Common.DbConnection) As Boolean
            ' True when any t_contract row has is_master = 1. The connection checks use this to
            ' choose between the flagged row and the 'master' template row.
            Return (dbItem.getRecordCountForReTry(pConn, "t_contract", "is_master = 1", "", Nothing, Nothing, -1, -1, -1) > 0)
        End Function


        Public Function getIsJudgeContracted() As Boolean
            Dim isInTerm As AUTH_RESULTS = AUTH_RESULTS.OK

            ' 通常の契約であるか確認 
            If vContractInfo(contract_EJ).ToString = "1" Then
                ' Compared as text, so only a stored value whose text is exactly "1" counts as a
                ' regular ej contract.
                Return True
            End If

            ' 一時的に利用可能かを確認
            Return getIsInShortTerm(SYS_PRM_SHORTTERM_EJ_START, SYS_PRM_SHORTTERM_EJ_END)
        End Function

        Public Function getIsInShortTerm(ByVal pStartName As String, ByVal pEndName As String) As Boolean
            Dim startDate As Date = Date.MinValue
            Dim endDate As Date = Date.MinValue
            Dim isInTerm As Boolean = False

            ' Inclusive at both ends and compared by date only, so a window ending on day 31 still
            ' counts on day 31. A missing or unparsable start or end gives False.
            If ContractInfo.Contains(pStartName) Then
                If ContractInfo.Contains(pEndName) Then
                    If IsDate(ContractInfo(pStartName).ToString) Then
                        If IsDate(ContractInfo(pEndName).ToString) Then
                            startDate = Date.Parse(ContractInfo(pStartName).ToString(), Globalization.CultureInfo.InvariantCulture)
                            endDate = Date.Parse(ContractInfo(pEndName).ToString(), Globalization.CultureInfo.InvariantCulture)

                            Dim nowDate As Date = Now
                            isInTerm = (Date.Compare(nowDate.Date, startDate.Date) >= 0 AndAlso Date.Compare(Now.Date, endDate.Date) <= 0)
                        End If
                    End If
                End If
            End If

            Return isInTerm
        End Function

        Public Function getWebAPIbyIDandPW(ByVal pURI As String) As String
            Dim workURI As System.Text.StringBuilder = Nothing
            Dim webTbl As Hashtable = Nothing
            Dim pSys As Contract = Nothing
            Dim resultWord As String = String.Empty

            ' Ignores this instance's tables and reads a fresh Contract from the default file, so
            ' unsaved changes are not used. A file that is not Current gives an empty string.
            pSys = New Contract

            If pSys.isGetData(True) <> AUTH_FILE_VERSION.Current Then
                Return String.Empty
            End If

            workURI = New Text.StringBuilder
            workURI.Append(pURI)
            workURI.Append("?")


            workURI.Append("id=")
            workURI.Append(Uri.EscapeDataString(pSys.getUserLicenseID))
            workURI.Append("&")
            workURI.Append("pw=")
            workURI.Append(Uri.EscapeDataString(pSys.getUserPassword))

            ' Sends id and pw as escaped query parameters with the utf7EUC encoding. Returns the
            ' result field, or an empty string when the reply is empty or has no such field.
            webTbl = webClientItem.getWebResponseTable(workURI.ToString, util.ENCODE_DIV.utf7EUC, False)
            If webTbl.Count > 0 Then
                If webTbl.ContainsKey("result") Then
                    resultWord = webTbl("result").ToString
                End If
            End If

            Return resultWord

        End Function

        Public Function hasEtrContract() As Boolean
            ' True when any of DP, DJ, DH, EK, KK or MK is active today, with windows included.
            If getContract(HAS_CONTRACT.DP, False) = String.Empty _
                    AndAlso getContract(HAS_CONTRACT.DJ, False) = String.Empty _
                    AndAlso getContract(HAS_CONTRACT.DH, False) = String.Empty _
                    AndAlso getContract(HAS_CONTRACT.EK, False) = String.Empty _
                    AndAlso getContract(HAS_CONTRACT.KK, False) = String.Empty _
                    AndAlso getContract(HAS_CONTRACT.MK, False) = String.Empty Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Function hasEJcontract() As Boolean
            Return Not (getContract(HAS_CONTRACT.ej, False) = String.Empty)
        End Function


        Public Function getUsableSubjectCodes() As String
            Dim workText As New System.Text.StringBuilder
            Dim subjectCount As Integer = 0

            Using sys As New contracts.Contract
                For Each subjectCode In sys.SUBJECT_CODES
                    If SubjectInfo.ContainsKey(subjectCode) AndAlso CBool(SubjectInfo(subjectCode)) = True Then
                        If subjectCount > 0 Then workText.Append(",")
                        workText.Append(subjectCode.ToString)
                        subjectCount += 1
                    End If
                Next
            End Using
            Return workText.ToString
        End Function

        Public Function isEJclient() As Boolean
            Try
                ' An EJ client has neither an ETR nor an EJ contract. Any exception from those
                ' checks gives False.
                If hasEtrContract() = True OrElse hasEJcontract() = True Then
                    Return False
                Else
                    Return True
                End If

            Catch ex As Exception
                Return False    ' 例外の場合 : false
            End Try
        End Function

        Public Shared Function getSysFromDB(ByVal pConn As Data.Common.DbConnection, ByVal pLicenseCode As String) As Contract
            Dim pSys As Contract = Nothing
            Dim cmdParam As ArrayList = Nothing

            Try
                ' Builds a partial Contract from one t_contract row. Subjects are limited to EK,
                ' KK and MK from their flag columns, and both TimeLimit keys take the row's
                ' time_limit. Returns Nothing when no row matches.
                cmdParam = dbItem.setDbParameter(oUtil.DBtype, cmdParam, "p_license_code", pLicenseCode, False)
                Using dr As Data.Common.DbDataReader = _
                            dbItem.getDataReader(pConn, "SELECT * FROM t_contract WHERE license_code = @p_license_code", cmdParam, Nothing, -1)

                    If dr.Read = True Then
                        pSys = New Contract

                        pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "ID", dbItem.getStringField(dr, "id", False, ""))
                        pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "Passwd", dbItem.getStringField(dr, "passwd", False, ""))
                        pSys.UserInfo = pSys.setContractValue(pSys.UserInfo, "Name", dbItem.getStringField(dr, "name", False, ""))

                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_STUDENT_COUNT, dbItem.getIntField(dr, "is_limited_student", False, 0))
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DP, dbItem.getIntField(dr, "dp", False, 0))
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DJ, dbItem.getIntField(dr, "dj", False, 0))
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_DH, dbItem.getIntField(dr, "dh", False, 0))

                        pSys.SubjectInfo = pSys.setContractValue(pSys.SubjectInfo, SUBJECT_CODE_EK, dbItem.getIntField(dr, "ek", False, 0) = 1)
                        pSys.SubjectInfo = pSys.setContractValue(pSys.SubjectInfo, SUBJECT_CODE_KK, dbItem.getIntField(dr, "kk", False, 0) = 1)
                        pSys.SubjectInfo = pSys.setContractValue(pSys.SubjectInfo, SUBJECT_CODE_MK, dbItem.getIntField(dr, "mk", False, 0) = 1)
                        pSys.ContractInfo = pSys.setContractValue(pSys.ContractInfo, contract_EJ, dbItem.getIntField(dr, contract_EJ, False, 0))

                        pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_STUDENTONLY, dbItem.getIntField(dr, "student_only", False, 0))
                        pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT, dbItem.getDateField(dr, "time_limit", False, Date.MinValue).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture))
                        pSys.SecurityInfo = pSys.setContractValue(pSys.SecurityInfo, SYS_PRM_TIMELIMIT_J, pSys.SecurityInfo(SYS_PRM_TIMELIMIT).ToString)
                    End If

                    dr.Close()
                End Using
                Return pSys
            Catch axe As appException
                Throw axe
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Shared Function getAplTitle(ByVal pSys As Contract) As String
            ' Title text chosen from getProductContract. A Nothing contract, EtrEj, EjClient and
            ' Unknown all get the combined title.
            If pSys Is Nothing Then
                Return "ｅトレ・ｅジャッジ"
            Else
                Select Case getProductContract(pSys)
                    Case Contract.PRODUCT_CONTRACT.EjOnly
                        Return "ｅジャッジ"
                    Case Contract.PRODUCT_CONTRACT.EtrEj, Contract.PRODUCT_CONTRACT.EjClient
                        Return "ｅトレ・ｅジャッジ"
                    Case Contract.PRODUCT_CONTRACT.EtrOnly
                        Return "ｅトレ"
                    Case Else
                        Return "ｅトレ・ｅジャッジ"
                End Select
            End If
        End Function


        Public Enum PRODUCT_CONTRACT
            ''' <summary>
            ''' Result of getProductContract; Unknown appears only when its checks throw.
            ''' </summary>
            Unknown = -1
            EtrOnly = 0
            EjOnly = 1
            EtrEj = 2
            EjClient = 3
        End Enum

        Public Enum ONLINE_USABLE_STATUS
            ''' <summary>
            ''' Values of the stat field in the online usability reply; checkUsableByOnLine compares
            ''' their decimal text.
            ''' </summary>
            UsablePeriod = 0        ' 動作可能
            AlreadyFinish = 1       ' 、体験期間終了
            NotYetStart = 2         ' 、体験期間開始前
            UnknownUser = 3         ' 、登録なしユーザー
            UnknowError = 4         ' 、IDPW不一致等エラー
        End Enum

        Public Enum WEB_INIT_REG_CODE
            ''' <summary>
            ''' stat values that getNewContractOnline accepts; only NotFound changes its flow,
            ''' returning Nothing.
            ''' </summary>
            NotFound = -1
            DoNotUsable = 0
            Usable = 1
        End Enum

    End Class

End Namespace

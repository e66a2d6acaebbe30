' Holds shared constants and enums for subjects, plans and question types, used elsewhere as
' sentinel and code values. Negative numbers mark special cases: -1 means undefined (or all
' plans), -2 means all, and -3 means any plan. Zero marks a default, "not a plan" or "any scheme"
' value. Subject codes fall into three numeric ranges, and an array lists the fixed subject codes.
Namespace subjects

Public Module modSubjects

    ''' <summary>
    ''' ALL_PLAN shares -1 with the UNDEFINED constants and TEMPLATE_PLAN_CODE, so the value -1
    ''' alone cannot tell these meanings apart.
    ''' </summary>
    Public Const ALL_PLAN As Integer = _
        -1
    Public Const ANY_PLAN As Integer = _
        -3
    Public Const NOT_PLAN As Integer = _
        0

    ''' <summary>
    ''' Both scheme wildcards equal NOT_PLAN and DEFAULT_PLAN_SUBJECT (0), so a zero scheme value
    ''' stands for "any" rather than a real scheme.
    ''' </summary>
    Public Const ANY_SCHEME_CAT As Integer = _
        0
    Public Const ANY_SCHEME_DATA As Integer = _
        0
    'カリキュラム用

    Public Const TEMPLATE_PLAN_CODE As Long = -1
        Public Const TEMPLATE_UNQ_NO As Long = -1

    Public Const DEFAULT_PLAN_SUBJECT As Integer = _
        0

    Public Const UNDEFINED_LEVEL As Integer = _
        -1

    Public Const UNDEFINED_PLAN_SEQ As Integer = _
        -1

    Public Const UNDEFINED_SUBJECT_CODE As Integer = _
        -1

    Public Const ALL_SUBJECT_CODE As Integer = _
        -2

    Public Const UNDEFINED_SUBJECT_NAME As String = _
        "その他"

    '他科目の制御用
    Public Const E10_SCHEME_CAT_NO As Integer = 2
        Public Const E10_OLD_SCHEME_CAT_NO As Integer = 3

    '総合
    Public Const EJ_GENERAL_SUBJECT_NAME As String = "総合"

    ''' <summary>
    ''' Code 90 for the general subject lies outside all of the DP, DJ and DH ranges below.
    ''' </summary>
    Public Const EJ_GENERAL_SUBJECT_DIV As Integer = 9
    Public Const EJ_GENERAL_SUBJECT_GRADE As Integer = 9
    Public Const EJ_GENERAL_SUBJECT_CODE As Integer = 90

    Public Const UNDEFINED_SUBJECT_NAME_GROUP As String = "指定しない"

    Public Const UNDEFINED_PLAN_DIV_CODE As Integer = _
       -1

    Public Const ALL_PLAN_DIV As Integer = _
       -2

    Public Const UNDEFINED_PLAN_DIV_NAME As String = _
        "その他"

    Public Const JUDGE_CACHE_FOLDER As String = _
        "ejcache"

    'subject_code
    Public Enum SUBJECT_CODES
        ''' <summary>
        ''' Codes 26 to 28 are above the DJ upper bound of 25, yet FIXED_SUBJECT_CODES groups them
        ''' with 21 to 25.
        ''' </summary>
        ek = 26
        kk = 27
        mk = 28
    End Enum

    ''' <summary>
    ''' The FROM/TO pairs bound three subject-code ranges: 11 to 15, 21 to 25 and 31 to 53.
    ''' </summary>
    Public Const DP_FROM_NUM As Integer = _
        11
    Public Const DP_TO_NUM As Integer = _
        15
    Public Const DJ_FROM_NUM As Integer = _
        21
    Public Const DJ_TO_NUM As Integer = _
        25

    Public Const DH_FROM_NUM As Integer = _
        31
    Public Const DH_TO_NUM As Integer = _
        53

    Public Const DEFAULT_PATTERN_CODE As Integer = _
        0

    Public Const DIV_COURSE_NAME As String = _
        "コース"
    Public Const DIV_PLAN_NAME As String = _
        "学習計画"
    Public Const DIV_PLAN_PERSONAL_NAME As String = _
        "個人計画"
    Public Const DIV_PRINTLIST_NAME As String = _
        "プリントリスト"

    Public Enum USABLE_ITEMS
        Unknown = 0
        AllUsable = 1
        ''' <summary>
        ''' PartUsable and Missing take the next values, 2 and 3.
        ''' </summary>
        PartUsable
        Missing
    End Enum

    Public Enum CONVERTIBLE_RESULT
        Convertible = 0
        UnConvertible = 1
        PartConvertible = 2
    End Enum

    Public Enum VENDER_DIV As Integer
        Developer = 0
        User = 1
        GroupHQ = 2
    End Enum

    ''' <summary>
    ''' Within 31 to 53 only 31-37, 40-45, 52 and 53 appear, so 38, 39 and 46 to 51 are not fixed.
    ''' Codes 131 and 151 to 153 are outside every range.
    ''' </summary>
    Public FIXED_SUBJECT_CODES() As Integer = New Integer() _
    {
        11, 12, 13, 14, 15 _
        , 21, 22, 23, 24, 25, 26, 27, 28 _
        , 31, 32, 33, 34, 35, 36, 37 _
        , 40, 41, 42, 43, 44, 45, 52, 53 _
        , 131 _
        , 151, 152, 153 _
        }

    Public Enum QUESTIONCODE
        Learning = 11
        Step1 = 21
        Step2 = 22
        Step3 = 23
        Step4 = 24
        Step5 = 25
        Check = 41
        ''' <summary>
        ''' Retry values reuse the Step numbers (Retry1 = Step1 = 21) and ReCheck reuses 41, so a
        ''' stored code cannot tell a retry from a step, and converting it to a name may give either
        ''' member.
        ''' </summary>
        Retry1 = 21
        Retry2 = 22
        Retry3 = 23
        Retry4 = 24
        Retry5 = 25
        ReCheck = 41
        Challenge1 = 71
        Challenge2 = 72
        ChallengeR = 81
        ForTest = 91
        Confirm = 141
        'ver6導入時旧Ans_Basicの判定
        'ver6移行は1/1,但し3月まではAns_Apendexを編集してもよい
        'それ以後はAsn_Basicを編集してセット
        Basic = 121
        ''' <summary>
        ''' Appendex and Basic share 121.
        ''' </summary>
        Appendex = 121
        Basic1 = 151
        Basic2 = 152
        Hlevel1 = 161
        Hlevel2 = 162

        '2020
        Question1 = 221
        Question2 = 222
        Question3 = 223
        Question4 = 224

    End Enum

    ''' <summary>
    ''' STEP_LEVEL numbers stages 1 to 8, with -1 for unknown, independently of QUESTIONCODE values.
    ''' </summary>
    Public Enum STEP_LEVEL
        Unknown = -1
        Learning = 1
        Steps = 2
        Retry = 3
        Check = 4
        Recheck = 5
        Challenge = 6
        ChallengeR = 7
        ForTest = 8
    End Enum

End Module

End Namespace

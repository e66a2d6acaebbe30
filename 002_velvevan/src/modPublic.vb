''' <summary>
''' Shared state and constants of the setup, filled by frmMain while loading and read by the
''' commandItem steps. The database connection is etr10lib's config.modCommon.oDbItem.
''' </summary>
Module modPublic

#Region " 定数 "

    ''' <summary>
    ''' Which product the data folders were found for; unknown until getPublicFolderPath finds one.
    ''' </summary>
    Public Enum SYSTEM_MODE
        unknown = 0
        etr7 = 7
        etr10 = 10
    End Enum

    Public Const COMMAND_OPT_SILENT As String = "/silent"

    ' Encrypted appSettings of velvevan.exe.config
    Public Const APPSETTING_TIMELIMIT As String = "TimeLimit"
    Public Const APPSETTING_PGVER As String = "ProgramVer"

    ''' <summary>
    ''' The services of the SQL Server instance that frmMain wakes before the steps run.
    ''' </summary>
    Public SQLSV_SERVICE As String() = {"MSSQL$LSOFTETR10DB", "SQLBrowser"}

    ''' <summary>
    ''' Programs that use the database: EX runs them only when one of REQUIRED_DB_ACCESS_EXE_NAME
    ''' is installed under a Program Files folder.
    ''' </summary>
    Public DB_ACCESS_EXE_NAME As String() = {"MP5SV.exe"}
    Public REQUIRED_DB_ACCESS_EXE_NAME As String() = {"Microsoft SQL Server\MSSQL10_50.LSOFTETR10DB\MSSQL\Binn\sqlservr.exe",
                                                      "Microsoft SQL Server\MSSQL11.LSOFTETR10DB\MSSQL\Binn\sqlservr.exe",
                                                      "Microsoft SQL Server\MSSQL12.LSOFTETR10DB\MSSQL\Binn\sqlservr.exe",
                                                      "Microsoft SQL Server\MSSQL13.LSOFTETR10DB\MSSQL\Binn\sqlservr.exe",
                                                      "Microsoft SQL Server\MSSQL14.LSOFTETR10DB\MSSQL\Binn\sqlservr.exe",
                                                      "Microsoft SQL Server\MSSQL15.LSOFTETR10DB\MSSQL\Binn\sqlservr.exe"}

    ''' <summary>
    ''' The uninstall keys under HKEY_LOCAL_MACHINE, 64-bit view first.
    ''' </summary>
    Public REG_DEL_PACKAGE As String() = {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall",
                                          "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}

#End Region

#Region " 共通変数 "

    Public SystemMode As SYSTEM_MODE = SYSTEM_MODE.unknown

    Public LsdtPath As String = String.Empty

    Public materialPath As String = String.Empty

    ''' <summary>
    ''' Copy failures, written to the error summary on the desktop when the steps end.
    ''' </summary>
    Public errItems As New List(Of String)

    ''' <summary>
    ''' Keeps Date's default when the time limit cannot be decrypted, so that the expiry check
    ''' refuses the run.
    ''' </summary>
    Public RunToDate As Date

    ''' <summary>
    ''' The version of the packages in this setup, compared with the installed etr10.exe.
    ''' </summary>
    Public InstallableProgramVer As String = String.Empty

    Public FoundSVcount As Integer = 0

#End Region

End Module

''' <summary>
''' Holds the window title, script archive and extraction folder names, the archive password, and
''' the script lines to skip.
''' </summary>
Module modConst

#Region " 各種定数定義 "

    Public Const APL_TITLE As String = "ｅトレ・ｅジャッジ データ設定"

    Public Const DATA_FOLDER_PATH As String = "mp5scripts"

    Public Const SCRIPT_ZIP_PATH As String = "MP5scripts.zip"

    Public Const UNZIP_SCRIPTS_PASSWD As String = "<zip-password>"

    Public IGNORE_SCRIPTS As String() = {"GO"}

#End Region

End Module

Imports drabeTia
Imports drabeTia.dbItems

Namespace config

    ''' <summary>[etr10.env] データベースの種類と接続先、認証サーバのURI</summary>
    ''' <remarks>ファイルは1行に「キー=値」（Shift_JIS）。キーはプロパティ名、DBTypeは SQLCE / SQLSV / ACCESS。</remarks>
    Public Class environItem

        ''' <summary>
        ''' Stays UnDefined when the file has no DBTYPE line; the example program copies it to
        ''' util.DBtype, and getDBConnection raises E387 for any type but SQLSV or ACCESS.
        ''' </summary>
        Public Property DBType As dbItem.DB_TYPE = dbItem.DB_TYPE.UnDefined
        Public Property SQLSVip As String = String.Empty
        Public Property InitContractURI As String = String.Empty
        Public Property RegistInitialURI As String = String.Empty
        Public Property UsablePeriodURI As String = String.Empty
        Public Property BasicAuthID As String = String.Empty
        Public Property BasicAuthPW As String = String.Empty
        Public Property GetInstallIDurl As String = String.Empty

        ''' <summary>etr10.env を読み込む</summary>
        ''' <param name="pPath">etr10.env のパス</param>
        Public Shared Function getItem(ByVal pPath As String) As environItem
            Dim envItem As New environItem
            Dim pFind As Integer = 0
            Dim workKey As String = String.Empty
            Dim workValue As String = String.Empty

            ' The whole file is read at once in Shift_JIS; a missing or unreadable file throws
            ' here and no item is returned.
            For Each workLine As String In IO.File.ReadAllLines(pPath, util.getEncoding(util.ENCODE_DIV.SJIS))
                pFind = workLine.IndexOf("=")
                ' pFind > 0 skips lines without "=" and lines whose key would be empty; the split
                ' is at the first "=", so "BasicAuthPW=a=b" gives the value "a=b".
                If pFind > 0 Then
                    workKey = workLine.Substring(0, pFind).Trim()
                    workValue = workLine.Substring(pFind + 1).Trim()

                    ' Keys match regardless of case, unknown keys are ignored, and a key given
                    ' twice keeps its last value.
                    Select Case workKey.ToUpper()
                        Case "DBTYPE"
                            ' Enum.Parse ignores case, so "sqlsv" works; a name that is not a
                            ' DB_TYPE member throws and ends the whole read.
                            envItem.DBType = CType([Enum].Parse(GetType(dbItem.DB_TYPE), workValue, True), dbItem.DB_TYPE)
                        Case "SQLSVIP"
                            envItem.SQLSVip = workValue
                        Case "INITCONTRACTURI"
                            envItem.InitContractURI = workValue
                        Case "REGISTINITIALURI"
                            envItem.RegistInitialURI = workValue
                        Case "USABLEPERIODURI"
                            envItem.UsablePeriodURI = workValue
                        Case "BASICAUTHID"
                            envItem.BasicAuthID = workValue
                        Case "BASICAUTHPW"
                            envItem.BasicAuthPW = workValue
                        Case "GETINSTALLIDURL"
                            envItem.GetInstallIDurl = workValue
                    End Select
                End If
            Next

            Return envItem
        End Function

    End Class

End Namespace

' Holds one support contact's details as string properties and formats the name, phone, fax, mail
' and business hours into a multi-line block of text for display.
Imports System.Text
''' <summary>
''' サポート先別メッセージ表示に用いるクラス
''' </summary>
''' <remarks></remarks>
Public Class supportItem

    ''' 社名
    Private vName As String = String.Empty
    ''' 電話番号
    Private vTel As String = String.Empty
    ''' FAX番号
    Private vFax As String = String.Empty
    ''' E-mailアドレス
    Private vMail As String = String.Empty
    ''' パンフをDLするtarget
    Private vUrl As String = String.Empty
    ''' ユーザーページ
    Private vUserPage As String = String.Empty
    ''' 営業時間
    Private vOpened As String = String.Empty

    Public Property Name As String
        Get
            Return vName
        End Get
        Set(ByVal value As String)
            vName = value
        End Set
    End Property

    Public Property Tel As String
        Get
            Return vTel
        End Get
        Set(ByVal value As String)
            vTel = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return vFax
        End Get
        Set(ByVal value As String)
            vFax = value
        End Set
    End Property

    Public Property Mail As String
        Get
            Return vMail
        End Get
        Set(ByVal value As String)
            vMail = value
        End Set
    End Property

    Public Property Url As String
        Get
            Return vUrl
        End Get
        Set(ByVal value As String)
            vUrl = value
        End Set
    End Property

    Public Property UserPage As String
        Get
            Return vUserPage
        End Get
        Set(ByVal value As String)
            vUserPage = value
        End Set
    End Property

    Public Property Opened As String
        Get
            Return vOpened
        End Get
        Set(ByVal value As String)
            vOpened = value
        End Set
    End Property

    ''' <summary>
    ''' Builds five lines joined by ControlChars.NewLine, with no trailing newline: the name, then
    ''' the TEL, FAX, Email and business hours lines, each with a fixed label. Url and UserPage do
    ''' not appear in the result.
    ''' </summary>
    Public Function getSupportInfo() As String

        Dim strBld As StringBuilder = New StringBuilder()

        Try

            ' Empty fields still produce their labelled line, so an item with only a name gives
            ' the name followed by four bare labels. A Nothing field adds nothing rather than
            ' failing, because Append and AppendFormat accept null.
            strBld.Append(vName)
            strBld.Append(ControlChars.NewLine)
            strBld.AppendFormat("　　TEL　 　 {0}", vTel)
            strBld.Append(ControlChars.NewLine)
            strBld.AppendFormat("　　FAX　 　 {0}", vFax)
            strBld.Append(ControlChars.NewLine)
            strBld.AppendFormat("    Email     {0}", vMail)
            strBld.Append(ControlChars.NewLine)
            strBld.AppendFormat("    営業時間 {0}", vOpened)
            Return strBld.ToString

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class

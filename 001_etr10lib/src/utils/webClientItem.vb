Imports drabeTia

Namespace utils

    ''' <summary>認証サーバへの問い合わせ</summary>
    Public Class webClientItem

        ''' <summary>URIの応答（1行に「キー=値」）をHashtableに読み込む</summary>
        ''' <param name="pURI">問い合わせ先（クエリ文字列を含む）</param>
        ''' <param name="pEncode">応答の文字コード</param>
        ''' <param name="pIsThrowException">受信できない場合に例外とするか（False：空のHashtableを返す）</param>
        Public Shared Function getWebResponseTable(ByVal pURI As String, ByVal pEncode As util.ENCODE_DIV, ByVal pIsThrowException As Boolean) As Hashtable
            Dim webTbl As New Hashtable
            Dim webString As String = String.Empty
            Dim pFind As Integer = 0

            Try
                ' Using disposes the client even when the download fails; its Encoding decides how
                ' the response bytes become text.
                Using wc As New Net.WebClient
                    wc.Encoding = util.getEncoding(pEncode)
                    webString = wc.DownloadString(pURI)
                End Using

                ' Splits on CRLF or LF and drops empty lines; assigning through the indexer lets a
                ' repeated key overwrite the earlier value instead of throwing.
                For Each workLine As String In webString.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    pFind = workLine.IndexOf("=")
                    If pFind > 0 Then webTbl(workLine.Substring(0, pFind).Trim()) = workLine.Substring(pFind + 1).Trim()
                Next
            Catch ex As Exception
                If pIsThrowException Then Throw
                ' Clearing drops any entries added before the failure, so the caller sees a full
                ' table or an empty one.
                webTbl.Clear()
            End Try

            Return webTbl
        End Function

    End Class

End Namespace

' Substitutes characters one at a time between two sixteen-character tables. EncryptoDecrypto
' picks the direction by swapping which table is the source. TranslateString replaces each
' character found in the source table with the character at the same position in the destination
' table and copies every other character unchanged.
Imports System.Text

''' <summary>
''' 文字列変換クラス（暗号化／複合器 or 縮小ビュー変換）
''' </summary>
''' <remarks></remarks>
Public Class transCharCtrl

    ''' 変換元文字列
    Const vSRC_CHARACTERS As String = "0123456789ABCDEF"
    ''' 変換後文字列
    Const vDST_CHARACTERS As String = "XHJ4AZ36FRCE7W8Y"

    ''' 暗号化／複合器 or 縮小ビュー変換 機能
    Public Enum ENCRYPTO_MODE As Integer
        Encrypto = 1
        Decrypto = 2
    End Enum

    ''' <summary>
    ''' 暗号化／複合処理
    ''' </summary>
    ''' <param name="mode">Encrypto:暗号化　Decrypto：複合処理器　</param>
    ''' <param name="p">変換元文字列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function EncryptoDecrypto(ByVal mode As ENCRYPTO_MODE, ByVal p As String) As String

        Try

            '--- 暗号化 ---
            If mode = ENCRYPTO_MODE.Encrypto Then
                ' Any other mode, including values outside the enum, takes the reverse direction
                ' below.
                Return TranslateString(p, vSRC_CHARACTERS, vDST_CHARACTERS)
            End If

            '--- 復号化 ---
            Return TranslateString(p, vDST_CHARACTERS, vSRC_CHARACTERS)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' 文字列変換処理
    ''' </summary>
    ''' <param name="pValue">変換元文字列</param>
    ''' <param name="pSrc">変換対象文字列</param>
    ''' <param name="pDst">変換後文字列</param>
    ''' <returns>変換後文字列</returns>
    ''' <remarks></remarks>
    Private Function TranslateString(ByVal pValue As String, ByVal pSrc As String, ByVal pDst As String) As String

        Dim strBlder As StringBuilder = Nothing
        ' wIntPos is the first index of the character in pSrc. IndexOf on a Char is
        ' case-sensitive, so when translating from the hex table, lowercase a to f find no match
        ' and are copied as they are.
        Dim wIntSingle, wIntPos As Integer
        Dim wArrDst() As Char
        Dim wChar As Char

        wIntSingle = 0
        wIntPos = 0

        Try

            strBlder = New StringBuilder

            '暗号化文字列設定の文字配列化
            wArrDst = pDst.ToCharArray()

            '第一引数の文字配列を Loop
            For Each wChar In pValue.ToCharArray()

                '暗号化文字列設定の何番目にある文字であるかをチェック
                wIntPos = pSrc.IndexOf(wChar)

                '文字がみつかれば
                If wIntPos >= 0 Then
                    ' 対応された文字を追加
                    strBlder.Append(wArrDst(wIntPos).ToString)
                Else
                    ' 対応がみつからない場合はそのままの値を追加
                    strBlder.Append(wChar.ToString)
                End If

            Next

            ' The output is always as long as the input, because each input character adds exactly
            ' one character.
            Return strBlder.ToString

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class

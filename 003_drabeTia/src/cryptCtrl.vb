Option Strict On

Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Shared helpers for reversible DES encryption of strings keyed by a password string, and for two
''' one-way SHA-256 password hashes (one stretched, one salted) that both return lowercase hex text.
''' </summary>
Public Class cryptCtrl
    ''' <summary>
    ''' Default number of hash rounds in GetStretchedPassword; changing it changes every hash made
    ''' with the default, so stored values would no longer match.
    ''' </summary>
    Private Const STRETCH_COUNT As Integer = 10000

    '* アルゴリズム的には任意の文字列を指定可能。
    Private Shared PEPPER_PREFIX As String = "Nechť již hříšné saxofony ďáblů rozezvučí síň @@"
    ''' <summary>
    ''' Both pepper strings wrap the user ID before it is hashed, so editing either one changes
    ''' every result of GetStretchedPassword.
    ''' </summary>
    Private Shared PEPPER_SUFFIX As String = "@@ úděsnými tóny waltzu, tanga a quickstepu."

    ' <summary>
    ' 文字列を暗号化する
    ' </summary>
    ' <param name="str">暗号化する文字列</param>
    ' <param name="key">暗号化に使用するキー</param>
    ' <returns>暗号化された文字列</returns>
    Public Shared Function EncryptString(ByVal str As String, ByVal key As String) As String
        ' Text is encoded as UTF-8 here and decoded as UTF-8 in DecryptString, so the two
        ' encodings must stay the same.
        Dim msBytes As Byte() = Encoding.UTF8.GetBytes(str)

        '' DES暗号サービスプロバイダの作成
        Dim des As New DESCryptoServiceProvider()

        '' 共有キーと初期化ベクタを決定する
        '' パスワードをバイト配列にする
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
        '' 共有キーの作成
        '' 必要な長さのバイト配列にするか、
        '' バイト配列の長さを超えている時は切り詰める
        des.Key = ResizeBytesArray(keyBytes, des.Key.Length)
        '' 初期化ベクタの作成
        '' 上と同様にバイト配列の長さを調整する
        des.IV = ResizeBytesArray(keyBytes, des.IV.Length)

        ' Key and IV are both folded from the same password bytes by ResizeBytesArray (8 bytes
        ' each for DES), so DecryptString can rebuild both from the key string alone.
        Dim memoryStream As New System.IO.MemoryStream()
        '' 暗号化オブジェクトの生成
        Dim encrypt As ICryptoTransform = des.CreateEncryptor()
        '' CryptoStreamの作成
        Dim cryptStream As New CryptoStream( _
            memoryStream, encrypt, CryptoStreamMode.Write)
        '' 暗号化する
        cryptStream.Write(msBytes, 0, msBytes.Length)
        ' FlushFinalBlock pads and writes the last block; without it ToArray would miss the tail.
        ' With padding, 10 input bytes become 16 output bytes, or 24 Base64 characters, and even
        ' an empty string yields one 8-byte block.
        cryptStream.FlushFinalBlock()
        '' 暗号化されたデータを取得
        Dim encryptedBytes As Byte() = memoryStream.ToArray()
        '' 閉じる
        cryptStream.Close()
        memoryStream.Close()

        '' Base64で文字列に変換して結果を返す
        Return Convert.ToBase64String(encryptedBytes)
    End Function

    ' <summary>
    ' 文字列を復号化する
    ' </summary>
    ' <param name="str">復号化する文字列</param>
    ' <param name="key">暗号化に使用したパスワード</param>
    ' <returns>復号化された文字列</returns>
    Public Shared Function DecryptString(ByVal str As String, ByVal key As String) As String

        ' Only empty input short-circuits. EncryptString never returns an empty string, because
        ' empty plaintext still produces one padded block. Input that is not Base64 makes
        ' FromBase64String throw.
        If str = String.Empty Then Return String.Empty

        '' DES暗号サービスプロバイダの作成
        Dim des As New DESCryptoServiceProvider()

        '' 共有キーと初期化ベクタを決定する
        '' パスワードをバイト配列にする
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
        '' 共有キーの作成
        des.Key = ResizeBytesArray(keyBytes, des.Key.Length)
        '' 初期化ベクタの作成
        des.IV = ResizeBytesArray(keyBytes, des.IV.Length)

        '' Base64で文字列をバイト配列に戻す
        Dim encryptedBytes As Byte() = Convert.FromBase64String(str)

        Dim memoryStream As New System.IO.MemoryStream(encryptedBytes)
        '' 復号化オブジェクトの生成
        Dim decrypt As ICryptoTransform = des.CreateDecryptor()
        '' CryptoStreamの作成
        Dim cryptStream As New CryptoStream( _
            memoryStream, decrypt, CryptoStreamMode.Read)
        '' 復号化する
        '' 復号化されたデータを取得する
        Dim sr As New StreamReader(cryptStream, Encoding.UTF8)
        ' ReadToEnd pulls the whole decrypted stream through the CryptoStream, which removes the
        ' padding, and then decodes the bytes as UTF-8.
        Dim decryptStr As String = sr.ReadToEnd
        '' 閉じる
        sr.Close()
        cryptStream.Close()
        memoryStream.Close()

        '' 復号化された文字列を返す
        Return decryptStr
    End Function

    ' <summary>
    ' 配列の長さの調整
    ' </summary>
    ' <param name="bytes">もとになるType()型配列</param>
    ' <param name="newSize">新しい配列のサイズ</param>
    ' <returns>newSizeの長さのType()型配列</returns>
    Private Shared Function ResizeBytesArray(ByVal bytes As Byte(), _
        ByVal newSize As Integer) As Byte()

        ' The result is always newSize long and starts zeroed, so any position not written stays
        ' 0.
        Dim newBytes As Byte() = New Byte(newSize - 1) {}
        Dim amari As Integer
        ' Input that is shorter or of equal length is copied to the front; for example, 3 bytes
        ' into 8 leaves the last 5 as 0.
        If bytes.Length <= newSize Then
            '' もとのほうが短いとき
            Dim i As Integer
            For i = 0 To bytes.Length - 1
                newBytes(i) = bytes(i)
            Next i
        Else
            '' もとのほうが長いとき
            amari = 0
            Dim i As Integer
            For i = 0 To bytes.Length - 1
                ' Longer input is folded in by XOR, wrapping around: with 10 bytes into 8, byte 8
                ' is XORed into position 0 and byte 9 into position 1.
                newBytes(amari) = CByte(newBytes(amari) Xor bytes(i))
                amari += 1
                If amari >= newBytes.Length Then
                    amari = 0
                End If
            Next i
        End If

        Return newBytes
    End Function

    ''' <summary>
    ''' パスワードをストレッチング化する
    ''' </summary>
    ''' <param name="password"></param>
    ''' <param name="userId"></param>
    ''' <returns></returns>
    Public Shared Function GetStretchedPassword(ByVal password As String, ByVal userId As String, Optional ByVal pStretchCount As Integer = STRETCH_COUNT) As String
        ' The pepper is the hex SHA-256 of prefix, user ID and suffix, so the same password yields
        ' different hashes for different users.
        Dim pepperedPassword As String _
            = GetSha256(String.Format("{0}{1}{2}", PEPPER_PREFIX, userId, PEPPER_SUFFIX))

        Dim actualPassword As String = ""
        ' Each round hashes the previous hex result, then the pepper, then the password, and the
        ' first round starts from an empty string. If pStretchCount is 0 or less, the loop is
        ' skipped and an empty string is returned.
        For count As Integer = 1 To pStretchCount
            actualPassword = GetSha256(actualPassword & pepperedPassword & password)
        Next

        ' The result is 64 lowercase hex characters. Checking a password needs the same user ID
        ' and round count that were used when the hash was stored.
        Return actualPassword
    End Function

    ''' <summary>
    ''' パスワードをソルトする
    ''' (Ver 0.9 仕様)
    ''' </summary>
    ''' <param name="password"></param>
    ''' <param name="userId"></param>
    ''' <returns></returns>
    Public Shared Function GetSaltedPassword(ByVal password As String, ByVal userId As String) As String

        '' IDからソルトを生成
        Dim salt As String = GetSha256(userId)

        '' salt付きのパスワードをハッシュ化
        Return GetSha256(salt & password)

    End Function

    ''' <summary>
    ''' SHA256を使ったハッシュ生成
    ''' </summary>
    ''' <param name="target">暗号化するもと</param>
    ''' <returns>暗号化済み文字列</returns>
    Private Shared Function GetSha256(ByVal target As String) As String
        Dim sha256 As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()

        ' Input is UTF-8 encoded, so non-ASCII text is hashed by its UTF-8 bytes.
        Dim sourceBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(target)

        Dim hashBytes As Byte() = sha256.ComputeHash(sourceBytes)

        Dim hashStr As New System.Text.StringBuilder()

        For i As Integer = 0 To hashBytes.Length - 1
            ' Each of the 32 hash bytes becomes two lowercase hex digits ("x2" pads, so 10 becomes
            ' "0a"), giving 64 characters.
            hashStr.AppendFormat("{0:x2}", hashBytes(i))
        Next

        Return hashStr.ToString()
    End Function

End Class

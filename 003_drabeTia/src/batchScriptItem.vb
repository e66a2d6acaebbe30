''' <summary>
''' Runs a list of command lines as one batch file.
''' </summary>
Public Class batchScriptItem

    ''' <summary>
    ''' Writes pScripts in Shift_JIS to a new file with the extension pExtension in pFolder (created
    ''' when missing), runs it through cmd.exe with pArguments and waits for it to end; the file is
    ''' removed afterwards. Without pIsShowWindow no console window is shown. Returns the exit code.
    ''' </summary>
    Public Shared Function executeScript(ByVal pScripts As List(Of String), ByVal pFolder As String, ByVal pExtension As String, ByVal pArguments As String, ByVal pIsShowWindow As Boolean) As Integer
        Dim vPath As String = String.Format("{0}{1}{2}.{3}", pFolder, util.PATH_SEPARATOR, Guid.NewGuid().ToString("N"), pExtension)
        Dim vInfo As ProcessStartInfo = Nothing

        IO.Directory.CreateDirectory(pFolder)
        Try
            IO.File.WriteAllLines(vPath, pScripts, util.getEncoding(util.ENCODE_DIV.SJIS))

            vInfo = New ProcessStartInfo("cmd.exe", String.Format("/c {0} {1}", util.getAppendedDoubleQuote(vPath), pArguments))
            If Not pIsShowWindow Then
                vInfo.WindowStyle = ProcessWindowStyle.Hidden
                vInfo.CreateNoWindow = True
                vInfo.UseShellExecute = False
            End If
            Using p As Process = Process.Start(vInfo)
                p.WaitForExit()
                Return p.ExitCode
            End Using
        Finally
            util.deleteFile(vPath)
        End Try
    End Function

End Class

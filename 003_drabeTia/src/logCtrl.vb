' Writes log lines to a file whose name is built once, at construction, from a template; each line
' carries a timestamp and a severity tag. Each line can also be mirrored into a TextBox. The
' StreamWriter opens lazily in append mode on the first Write, using the encoding from util, and
' is flushed after every line. Dispose flushes and releases it. writeShared lets callers log
' through an instance that may be Nothing.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Public Class logCtrl
   Implements IDisposable

   Private vSw As StreamWriter = Nothing
   Private vFileName As String = String.Empty
   Private vFolderName As String = String.Empty

   ''' <summary>
   ''' Creates the folder if it is missing, then replaces each token with the current time as a
   ''' zero-padded number; for example, MM with month 3 becomes 03. One instance therefore always
   ''' writes to one file.
   ''' </summary>
   Sub New(ByVal pFolderName As String, ByVal pFilenameTemplate As String)
      Dim logTime As DateTime = Nothing

      If Not Directory.Exists(pFolderName) Then
         Directory.CreateDirectory(pFolderName)
      End If
      vFolderName = pFolderName
      logTime = Now
      vFileName = pFilenameTemplate
      vFileName = vFileName.Replace("YYYY", logTime.Year.ToString("0000"))
      vFileName = vFileName.Replace("MM", logTime.Month.ToString("00"))
      vFileName = vFileName.Replace("DD", logTime.Day.ToString("00"))

      vFileName = vFileName.Replace("HH", logTime.Hour.ToString("00"))
      vFileName = vFileName.Replace("MI", logTime.Minute.ToString("00"))
      vFileName = vFileName.Replace("SS", logTime.Second.ToString("00"))

   End Sub

   ''' <summary>
   ''' NonAttributed is -1, so the rest number upward from 0: Info 0, Warning 1, Critical 2.
   ''' </summary>
   Public Enum LOG_ALIGN
      NonAttributed = -1
      Info
      Warning
      Critical
   End Enum


   Public Sub Write(ByVal pLogAlign As LOG_ALIGN, ByVal pMessage As String, Optional ByVal pTextBox As TextBox = Nothing)
      Dim sb As StringBuilder = Nothing

      sb = New StringBuilder
      sb.Append(Now.ToString("yyyy.MM.dd. HH:mm:ss "))
      ' Any value outside the four members falls to Case Else and gets the unknown tag.
      Select Case pLogAlign
         Case LOG_ALIGN.Info
            sb.Append("□情報□ ")
         Case LOG_ALIGN.Warning
            sb.Append("■警告■ ")
         Case LOG_ALIGN.Critical
            sb.Append("■障害■ ")
         Case LOG_ALIGN.NonAttributed
            sb.Append("       ")
         Case Else
            sb.Append("□不明□ ")
      End Select
      sb.Append(pMessage)
      ' Opening is deferred to the first write and appends, so an existing file with the same name
      ' is extended rather than replaced.
      If vSw Is Nothing Then
         vSw = New StreamWriter(vFolderName & "\" & vFileName, True, util.getEncoding(util.ENCODE_DIV.SJIS))
      End If

      vSw.WriteLine(sb.ToString())
      ' Flushing each line keeps entries on disk even if Dispose is never called.
      vSw.Flush()
      If Not pTextBox Is Nothing Then
         If pTextBox.Text = String.Empty Then
            ' CRLFs are removed so a multi-line message takes one line in the TextBox, while the
            ' file keeps them.
            pTextBox.Text = sb.ToString.Replace(vbCrLf, String.Empty)
         Else
            pTextBox.Text = pTextBox.Text & vbCrLf & sb.ToString.Replace(vbCrLf, String.Empty)
         End If
         ' Moving the caret to the end and scrolling keeps the newest line visible; DoEvents
         ' repaints the box during long work.
         pTextBox.SelectionStart = pTextBox.Text.Length
         pTextBox.ScrollToCaret()
         Application.DoEvents()
      End If
   End Sub
   ''' <summary>
   ''' log writer global function
   ''' </summary>
   Public Shared Sub writeShared(ByVal pItem As logCtrl, ByVal pLogAlign As LOG_ALIGN, ByVal pMessage As String, Optional ByVal pTextBox As TextBox = Nothing)
      ' Passing Nothing makes logging a silent no-op.
      If Not pItem Is Nothing Then
         pItem.Write(pLogAlign, pMessage, pTextBox)
      End If
   End Sub
   Public Sub Dispose() Implements System.IDisposable.Dispose
      If Not vSw Is Nothing Then
         ' Errors from Flush and Close are swallowed so the writer is still disposed and cleared;
         ' a later Write would open a new writer on the same file.
         Try
            vSw.Flush()
            vSw.Close()
         Catch ex As Exception
         End Try
         vSw.Dispose()
         vSw = Nothing
      End If

   End Sub

End Class

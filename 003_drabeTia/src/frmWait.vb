' Wait form with two modes. In waitForProcessingPDF mode, the first Shown event hides TriggerForm
' and minimizes this form. It then runs the program at ExecPath with Args through
' util.getProcessExitCode and stores the result in ReturnCode. Afterwards it restores the window,
' shows TriggerForm again unless IsContinualHide is set, and closes itself. In waitForFormShow
' mode, neither WndProc nor Shown adds anything to the base behaviour. TriggerForm must be
' assigned before showing the form in the processing mode.
Imports Microsoft.Win32

Public Class frmWait
   ''' <summary>
   ''' Receives the lParam of a WM_COPYDATA message through marshaling; WndProc compares lpData
   ''' against the text "quit".
   ''' </summary>
   Public Structure COPYDATASTRUCT
      Public dwData As IntPtr
      Public cbData As Int32
      Public lpData As String
   End Structure
#Region "Const & Field"
   Public Const WM_COPYDATA As Int32 = &H4A
   Public Const WM_USER As Int32 = &H400

   Private mystr As New COPYDATASTRUCT
   ''' <summary>
   ''' Cached once so each WM_COPYDATA message can be marshaled into COPYDATASTRUCT without looking
   ''' up the type again.
   ''' </summary>
   Private mytype As Type = mystr.GetType

   Private vExecPath As String = String.Empty
   Private vArgs As String = String.Empty

   Private vTriggerForm As Form = Nothing

   ''' <summary>
   ''' Stays -1 until the run in the Shown handler stores the real exit code.
   ''' </summary>
   Private vReturnCode As Integer = -1 'bat実行から返却されるReturnコード
   ''' <summary>
   ''' Set before the process starts, so a later Shown event cannot launch the program a second
   ''' time.
   ''' </summary>
   Private vIsCalled As Boolean = False 'once call gate
   Private vIsQuit As Boolean = False  'はいれば窓消す
#End Region


   'Batからの起動なのかどうか判別する
   Public Enum SHOW_MODE
      waitForProcessingPDF = 0
      waitForFormShow = 1
   End Enum
   Private vShowMode As SHOW_MODE = SHOW_MODE.waitForProcessingPDF
   Private vIsContinualHide As Boolean = False

#Region "Properties"
   Public Property ExecPath() As String
      Get
         Return vExecPath
      End Get
      Set(ByVal value As String)
         vExecPath = value
      End Set
   End Property
   Public Property Args() As String
      Get
         Return vArgs
      End Get
      Set(ByVal value As String)
         ' Value must not be Nothing, because IndexOf is called on it; for example "a b" goes
         ' through util.getAppendedDoubleQuote, while "ab" is stored unchanged.
         If value.IndexOf(" ") >= 0 Then
            'space含む場合にはdouble quote付与
            vArgs = util.getAppendedDoubleQuote(value, False)
         Else
            vArgs = value
         End If
      End Set
   End Property
   Public Property ReturnCode() As Integer
      Get
         Return vReturnCode
      End Get
      Set(ByVal value As Integer)
         vReturnCode = value
      End Set
   End Property
   Public Property TriggerForm() As Form
      Get
         Return vTriggerForm
      End Get
      Set(ByVal value As Form)
         vTriggerForm = value
      End Set
   End Property
   Public Property ShowMode() As SHOW_MODE
      Get
         Return vShowMode
      End Get
      Set(ByVal value As SHOW_MODE)
         vShowMode = value
      End Set
   End Property
   Public Property IsContinualHide() As Boolean
      Get
         Return vIsContinualHide
      End Get
      Set(ByVal value As Boolean)
         vIsContinualHide = value
      End Set
   End Property
#End Region
   Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
      ' Base handling runs first for every message, so the checks below only set the quit flag and
      ' never suppress normal processing.
      MyBase.WndProc(m)
      Try
         If Me.ShowMode = SHOW_MODE.waitForFormShow Then
            Exit Sub
         ElseIf m.Msg = WM_COPYDATA Then
            ' If marshaling or the comparison fails, the Catch below also sets the quit flag.
            Me.mystr = DirectCast(m.GetLParam(Me.mytype), COPYDATASTRUCT)
            If Me.mystr.lpData = "quit" Then
               vIsQuit = True
            End If
         End If
      Catch ex As Exception
         vIsQuit = True
      End Try
   End Sub

   Private Sub btnQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuit.Click
      Try
         Me.Close()
      Catch ex As Exception
      End Try
   End Sub
   Private Sub frmWait_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
      Try
         ' Lets pending messages run so the form is painted before the process is started.
         Application.DoEvents()
         If Me.ShowMode = SHOW_MODE.waitForFormShow Then
            Exit Sub
         Else
            If Not vIsCalled Then
               vIsCalled = True

               ' Hide on a TriggerForm left as Nothing would throw a NullReferenceException.
               vTriggerForm.Hide()
               Me.WindowState = FormWindowState.Minimized

               Application.DoEvents()

               ' The exit code becomes ReturnCode, which the caller can read after the form has
               ' closed.
               Me.ReturnCode = util.getProcessExitCode(Me.ExecPath, Me.Args)

               Me.WindowState = FormWindowState.Normal
               ' Quit is forced after the run, so this path always ends by closing the form.
               vIsQuit = True
            End If
            If vIsQuit Then
               If Not vIsContinualHide Then vTriggerForm.Visible = True
               ' Reuses the quit button's handler so the close path is the same as a manual click.
               btnQuit_Click(sender, e)
            End If
         End If
      Catch apex As appException
         ' Both catches rethrow, so any failure reaches whatever raised the Shown event.
         Throw apex
      Catch ex As Exception
         Throw ex
      End Try
   End Sub
End Class

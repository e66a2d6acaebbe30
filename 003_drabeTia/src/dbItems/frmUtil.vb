' Saves and restores the layout of WinForms screens in a per-user registry key made from the
' general path, the form path and the form name. The layout covers position, size, window state,
' the sizes of list views and panels, and list view column widths. It also offers shared helpers
' for clearing inputs, finding controls, progress bars, status text, log boxes, sliding panels,
' suspending redraw and UAC shield buttons. InitializeForm is meant to run at load and
' FinalizeForm at closing. Both walk the same list from getSpecifiedControls, so values saved and
' loaded match by control name. vClearedCount is instance state, used only by clearListViewItems.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.Data.Common
Namespace dbItems
 Public Class frmUtil
    ''' <summary>
    ''' Redraw message that BeginUpdate and EndUpdate send with Win32False or Win32True as wParam to
    ''' stop or resume painting of a control.
    ''' </summary>
    Public Const WM_SETREDRAW As Integer = &HB
    ''' <summary>
    ''' wParam and lParam are declared as Integer, so callers must convert pointer-sized values to
    ''' Integer before calling, as SetShieldIcon does.
    ''' </summary>
    <DllImportAttribute("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)> Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, _
    ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
    End Function
    Public Const Win32False As Integer = 0
    Public Const Win32True As Integer = 1
    ''' <summary>
    ''' BCM_FIRST.
    ''' </summary>
    ''' <remarks>
    ''' Button control messages are documented here: 
    ''' http://msdn.microsoft.com/en-us/library/bb775951(VS.85).aspx
    ''' </remarks>
    Private Const BCM_FIRST As Integer = &H1600
    ''' <summary>
    ''' BCM_SETSHIELD.
    ''' </summary>
    ''' <remarks>
    ''' Button control messages are documented here: 
    ''' http://msdn.microsoft.com/en-us/library/bb775951(VS.85).aspx
    ''' </remarks>
    Private Const BCM_SETSHIELD As Integer = BCM_FIRST + &HC 'Elevated button
    ''' <summary>
    ''' showMessageByRadioButton builds its resource key as form name, then this text, then radio
    ''' button name, for example "frmMain" &amp; "ON" &amp; "rdoAll".
    ''' </summary>
    Public Const RESOURCE_GET_ON As String = "ON"
    ''' <summary>
    ''' Separator inside that resource value: the target control name comes before it and the
    ''' message text after it.
    ''' </summary>
    Public Const RESOURCE_GET_TO As String = "<<"
    Protected vConn As DbConnection = Nothing
    Protected vGeneralRegistoryPath As String = String.Empty
    Protected vFormRegistoryPath As String = String.Empty
    Protected vThemeItem As themeItem = Nothing
    Protected vSystemInfo As systemInfoItem = Nothing
    ''' <summary>
    ''' Number of list view rows cleared through clearListViewItems after which a full garbage
    ''' collection is forced. The constructor always replaces the default of 1000.
    ''' </summary>
    Protected vGCLineCount As Integer = 1000
    ''' <summary>
    ''' Running total of rows cleared since the last forced collection. It is reset to zero after
    ''' each collection.
    ''' </summary>
    Protected vClearedCount As Integer = 0
    ReadOnly Property GeneralRegistoryPath As String
        Get
            Return Me.vGeneralRegistoryPath
        End Get
    End Property
    ReadOnly Property FormRegistoryPath As String
        Get
            Return Me.vFormRegistoryPath
        End Get
    End Property
    ''' <summary>
    ''' Only stores the arguments. vSystemInfo must not be Nothing before any registry method runs,
    ''' because each one calls getUserRegistory on it. vThemeItem may be Nothing, in which case
    ''' InitializeForm skips restoring control sizes and theming.
    ''' </summary>
    Public Sub New(ByVal pGeneralRegistoryPath As String, ByVal pformRegistoryPath As String, ByVal pConn As DbConnection, ByVal pTheme As themeItem, ByVal pSystemInfo As systemInfoItem, ByVal pGCLineCount As Integer)
        Me.vGeneralRegistoryPath = pGeneralRegistoryPath
        Me.vFormRegistoryPath = pformRegistoryPath
        Me.vConn = pConn
        Me.vThemeItem = pTheme
        Me.vSystemInfo = pSystemInfo
        Me.vGCLineCount = pGCLineCount
    End Sub
    Public Sub InitializeForm(ByVal pRM As System.Resources.ResourceManager, ByVal pIconName As String, _
                              ByVal f As Form, ByVal pName As String, _
                              ByVal pResumeListViewColumnSize As Boolean, Optional ByVal isMaxmized As Boolean = False, Optional ByVal pMoreInfoTitle As String = "")
        ' Restores the saved bounds, state, control sizes and column widths, sets the icon and
        ' title, and applies the theme, in that order.
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Dim tmpState As FormWindowState = FormWindowState.Normal
        Dim formState As FormWindowState = FormWindowState.Normal
        Dim tmpLeft As Integer = 0
        Dim tmpTop As Integer = 0
        Try
            ''位置
            reg = Me.vSystemInfo.getUserRegistory(Me.vGeneralRegistoryPath & "\" & Me.vFormRegistoryPath & "\" & f.Name, "")
            ' The current position is the default, so on first run the designer location is kept.
            ' FinalizeForm stores numbers as strings, which CInt converts back.
            tmpLeft = CInt(reg.GetValue("Left", f.Left))
            tmpTop = CInt(reg.GetValue("Top", f.Top))

            ' Negative coordinates snap to 0. A saved value beyond the working area of the form's
            ' screen is ignored. For example, a saved Left of 3000 on a 1920-wide area leaves
            ' f.Left as it is.
            If tmpLeft < 0 Then
                f.Left = 0
            Else
                If tmpLeft <= Screen.GetWorkingArea(f).Width Then f.Left = tmpLeft
            End If
            If tmpTop < 0 Then
                f.Top = 0
            Else
                If tmpTop <= Screen.GetWorkingArea(f).Height Then f.Top = tmpTop
            End If
            ''サイズ
            f.Width = CInt(reg.GetValue("Width", f.Width))
            f.Height = CInt(reg.GetValue("Height", f.Height))
            ''厳密に必要
            If f.Tag Is Nothing Then
                f.Tag = reg
            End If

            If pIconName <> String.Empty Then f.Icon = CType(pRM.GetObject(pIconName), Icon)
            If isMaxmized Then
                formState = FormWindowState.Maximized
            Else
                formState = FormWindowState.Normal
            End If
            ' The default state comes from isMaxmized. Only a stored Maximized is honoured; any
            ' other value, including Minimized, opens the form Normal.
            tmpState = CType(CInt(reg.GetValue("State", CObj(formState))), FormWindowState)
            If tmpState = FormWindowState.Maximized Then
                f.WindowState = tmpState
            Else
                f.WindowState = FormWindowState.Normal
            End If
            ' Saved control sizes and grid lines are applied only when a theme was supplied.
            ' Otherwise controls keep their designer sizes, even though FinalizeForm still saves
            ' them.
            If Me.vThemeItem IsNot Nothing Then
                For Each tmpCurrent As Control In Me.getSpecifiedControls(f, frmUtil.CONTROL_TYPE.ListViewAndPanel)
                    ' Panels and list views get their saved width and height, keyed by their own
                    ' Name under the form's key.
                    tmpCurrent = Me.loadLayout(f.Name, tmpCurrent)
                    If TypeOf tmpCurrent Is ListView Then
                        CType(tmpCurrent, ListView).GridLines = Me.vThemeItem.IsShowGrid
                        ' Column widths are restored only when the caller asks for them.
                        If pResumeListViewColumnSize Then
                            tmpCurrent = Me.loadColumnWidthForListView(f.Name, tmpCurrent)
                        End If
                    End If
                Next

            End If
            ' A suffix gets one leading space unless it already has one, so "detail" becomes "
            ' detail".
            If pMoreInfoTitle <> String.Empty AndAlso pMoreInfoTitle.StartsWith(" ") = False Then
                pMoreInfoTitle = " " & pMoreInfoTitle
            End If
            ' The title is built by getFormTitle with the suffix appended, for example "【Orders】
            ' AppTitle detail".
            f.Text = Me.getFormTitle(pName) & pMoreInfoTitle
            If Me.vThemeItem IsNot Nothing Then
                Me.vThemeItem.setTheme(f)
            End If
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is a fixed prefix
            ' followed by the original message.
            Throw New Exception("フォームロード時にエラーが発生しました。" & ex.Message)
        End Try

    End Sub
    Public Function getFormTitle(ByVal pName As String) As String
        Try
            ' An empty name gives only the application title. Otherwise the name is put in
            ' brackets before it, for example "Orders" gives "【Orders】 AppTitle".
            If pName = String.Empty Then
                Return Me.vSystemInfo.getAplTitle
            Else
                Return String.Format("【{0}】 {1}", pName, Me.vSystemInfo.getAplTitle)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns True without saving anything when the close reason is None. Otherwise it writes the
    ''' bounds, the state, control sizes and column widths, then returns False.
    ''' </summary>
    Public Function FinalizeForm(ByVal f As Form, ByVal e As System.Windows.Forms.FormClosingEventArgs) As Boolean
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        Dim formState As FormWindowState = FormWindowState.Normal

        Try
            If e.CloseReason = CloseReason.None Then
                Return True
            End If
            reg = Me.vSystemInfo.getUserRegistory(Me.vGeneralRegistoryPath & "\" & Me.vFormRegistoryPath & "\" & f.Name, "")
            ' Negative coordinates are clamped on the form itself before saving, matching the
            ' clamp in InitializeForm.
            If f.Left < 0 Then f.Left = 0
            If f.Top < 0 Then f.Top = 0
            ' When maximized, only State is written. The Left, Top, Width and Height from the last
            ' normal close stay in the registry and become the restore bounds next time.
            If f.WindowState = FormWindowState.Maximized Then
                formState = f.WindowState
            Else
                formState = FormWindowState.Normal
                reg.SetValue("Left", CObj(f.Left.ToString), Microsoft.Win32.RegistryValueKind.String)
                reg.SetValue("Top", CObj(f.Top.ToString), Microsoft.Win32.RegistryValueKind.String)
                reg.SetValue("Width", CObj(f.Width.ToString), Microsoft.Win32.RegistryValueKind.String)
                reg.SetValue("Height", CObj(f.Height.ToString), Microsoft.Win32.RegistryValueKind.String)
            End If
            ' State is stored as the enum's integer in text, so Maximized is "2" and Normal is
            ' "0".
            reg.SetValue("State", CObj(CInt(formState).ToString), Microsoft.Win32.RegistryValueKind.String)
            'listview list column width 退避
            For Each tmpCurrent As Control In Me.getSpecifiedControls(f, frmUtil.CONTROL_TYPE.ListViewAndPanel)
                Me.saveLayout(f.Name, tmpCurrent)
                If TypeOf tmpCurrent Is ListView Then
                    Me.saveColumnWidthForListView(f.Name, tmpCurrent)
                End If

            Next
            Return False
        Catch ex As Exception
            MessageBox.Show("フォームクローズ時にエラーが発生しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The key is closed in Finally, so it is released even when saving fails.
            If reg IsNot Nothing Then reg.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes "&lt;control name&gt;_w" and "&lt;control name&gt;_h" under the form's key, for
    ''' example "lvOrders_w". Two controls with the same Name on one form share these values.
    ''' </summary>
    Public Sub saveLayout(ByVal pName As String, ByVal pItem As Control)
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        reg = Me.vSystemInfo.getUserRegistory(Me.vGeneralRegistoryPath & "\" & Me.vFormRegistoryPath & "\" & pName, "")
        reg.SetValue(pItem.Name & "_w", CObj(pItem.Width.ToString), Microsoft.Win32.RegistryValueKind.String)
        reg.SetValue(pItem.Name & "_h", CObj(pItem.Height.ToString), Microsoft.Win32.RegistryValueKind.String)
        reg.Close()
    End Sub
    ''' <summary>
    ''' Writes one value per column, named "&lt;control name&gt;_&lt;index&gt;_w", for example
    ''' "lvOrders_0_w" and "lvOrders_1_w".
    ''' </summary>
    Public Sub saveColumnWidthForListView(ByVal pName As String, ByVal pItem As Control)
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        reg = Me.vSystemInfo.getUserRegistory(Me.vGeneralRegistoryPath & "\" & Me.vFormRegistoryPath & "\" & pName, "")
        Dim tmpLst As ListView = CType(pItem, ListView)
        ' A list with no rows saves nothing, so the widths from an earlier session that had rows
        ' are kept.
        If tmpLst.Items.Count = 0 Then
            reg.Close()
            Exit Sub
        End If
        For i As Integer = 0 To tmpLst.Columns.Count - 1
            Dim tmpCol As ColumnHeader = tmpLst.Columns(i)
            reg.SetValue(String.Format("{0}_{1}_w", pItem.Name, i.ToString), CObj(tmpCol.Width.ToString), Microsoft.Win32.RegistryValueKind.String)
        Next
        reg.Close()
    End Sub
    Public Enum CONTROL_TYPE
        ListView
        Panel
        ListViewAndPanel
    End Enum
    ''' <summary>
    ''' Depth-first and recursive: each matching control comes before its own matching descendants,
    ''' and descendants of a match are included too. For example, panel p1 holding list view lv1
    ''' gives [p1, lv1]. A control with no children gives an empty list.
    ''' </summary>
    Public Shared Function getSpecifiedControls(ByVal f As Control, ByVal pControlType As CONTROL_TYPE) As Generic.List(Of Control)
        Dim subList As Generic.List(Of Control) = Nothing
        Dim isMatch As Boolean = False
        Dim tmpList As New Generic.List(Of Control)
        For Each vCurrentControl As Control In f.Controls

            Select Case pControlType
                Case CONTROL_TYPE.ListView
                    isMatch = TypeOf vCurrentControl Is ListView
                Case CONTROL_TYPE.Panel
                    isMatch = TypeOf vCurrentControl Is Panel
                Case CONTROL_TYPE.ListViewAndPanel
                    isMatch = TypeOf vCurrentControl Is ListView OrElse TypeOf vCurrentControl Is Panel
                ' Cannot be reached with the three defined values; any other value matches nothing
                ' but still recurses.
                Case Else
                    isMatch = False
            End Select
            If isMatch Then
                tmpList.Add(vCurrentControl)
            End If
            If vCurrentControl.HasChildren Then

                subList = getSpecifiedControls(vCurrentControl, pControlType)
                If subList.Count > 0 Then
                    For Each vChild As Control In subList
                        tmpList.Add(vChild)
                    Next
                End If
            End If
        Next
        Return tmpList
    End Function
    ''' <summary>
    ''' The current size is the default when nothing is saved. The same control instance is
    ''' returned.
    ''' </summary>
    Public Function loadLayout(ByVal pName As String, ByVal pItem As Control) As Control
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        reg = Me.vSystemInfo.getUserRegistory(Me.vGeneralRegistoryPath & "\" & Me.vFormRegistoryPath & "\" & pName, "")
        pItem.Width = CInt(reg.GetValue(pItem.Name & "_w", pItem.Width))
        pItem.Height = CInt(reg.GetValue(pItem.Name & "_h", pItem.Height))
        reg.Close()
        Return pItem
    End Function
    Public Function loadColumnWidthForListView(ByVal pName As String, ByVal pItem As Control) As Control
        Dim reg As Microsoft.Win32.RegistryKey = Nothing
        reg = Me.vSystemInfo.getUserRegistory(Me.vGeneralRegistoryPath & "\" & Me.vFormRegistoryPath & "\" & pName, "")
        Dim tmpCnt As Integer = 0
        ' Counts consecutive column keys from index 0 until the first missing one. For example,
        ' saved keys 0, 1 and 2 give tmpCnt = 3.
        Do
            If reg.GetValue(String.Format("{0}_{1}_w", pItem.Name, tmpCnt.ToString)) Is Nothing Then
                Exit Do
            End If
            tmpCnt += 1
        Loop
        Dim tmpLst As ListView = CType(pItem, ListView)
        ' Widths are applied only when the saved count equals the current column count. A list
        ' whose columns were added or removed keeps its designer widths.
        If tmpCnt = 0 OrElse tmpCnt <> tmpLst.Columns.Count Then
            reg.Close()
            Return pItem
        End If
        For i As Integer = 0 To tmpLst.Columns.Count - 1
            Dim tmpCol As ColumnHeader = tmpLst.Columns(i)
            tmpCol.Width = CInt(reg.GetValue(String.Format("{0}_{1}_w", pItem.Name, i.ToString), tmpCol.Width))
        Next
        reg.Close()
        ' IsAutoResizeColumns is cleared only here, after widths were actually restored. Lists
        ' without usable saved widths keep their setting.
        If TypeOf tmpLst Is lsListView Then CType(tmpLst, lsListView).IsAutoResizeColumns = False
        Return pItem
    End Function
    ''' <summary>
    ''' contorol 内部全てのコントロール値をクリアする
    ''' </summary>
    ''' <param name="c"></param>
    ''' <remarks></remarks>
    Public Shared Sub ClearControls(ByVal c As Control)
        ' Text boxes are emptied, list boxes are deselected, and combo boxes go to their first
        ' item, or to no selection when they are empty. Containers are handled recursively.
        ' Failures are wrapped with a fixed prefix.
        Try
            For Each vControl As Control In c.Controls
                If TypeOf vControl Is TextBox Then
                    CType(vControl, TextBox).Text = String.Empty
                ElseIf TypeOf vControl Is ListBox Then
                    CType(vControl, ListBox).SelectedIndex = -1
                ElseIf TypeOf vControl Is ComboBox Then
                    If CType(vControl, ComboBox).Items.Count > 0 Then
                        CType(vControl, ComboBox).SelectedIndex = 0
                    Else
                        CType(vControl, ComboBox).SelectedIndex = -1
                    End If
                ElseIf TypeOf vControl Is lsTextBox Then
                    CType(vControl, lsTextBox).Text = String.Empty
                End If
                ' NumericUpDown has child controls of its own, which are not descended into, so
                ' its value is left alone.
                If vControl.HasChildren And Not (TypeOf vControl Is NumericUpDown) Then
                    ClearControls(vControl)
                End If
            Next
        Catch ex As Exception
            Throw New Exception("画面クリア時にエラーが発生しました。" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Checks the root first, then searches depth-first and returns the first control whose Name
    ''' matches. Returns Nothing when there is none.
    ''' </summary>
    Public Shared Function getControlByName(ByVal c As Control, ByVal pName As String) As Control
        Dim tmpCtrl As Control = Nothing
        Try
            If c.Name = pName Then
                Return c
            End If
            For Each vControl As Control In c.Controls
                If vControl.Name = pName Then
                    Return vControl
                End If
                If vControl.HasChildren Then
                    tmpCtrl = getControlByName(vControl, pName)
                    If tmpCtrl IsNot Nothing Then
                        Return tmpCtrl
                    End If
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Flattens the tree in pre-order, each control followed by all of its descendants. The root
    ''' itself is not included.
    ''' </summary>
    Public Shared Function GetAllControls(ByVal top As Control) As Control()
        Dim ctrls As Generic.List(Of Control) = Nothing
        ctrls = New Generic.List(Of Control)()

        For Each ctrl As Control In top.Controls
            ctrls.Add(ctrl)
            ctrls.AddRange(GetAllControls(ctrl))
        Next ctrl

        Return ctrls.ToArray()
    End Function
    ''' <summary>
    ''' Adds the row count before clearing. For example, with a threshold of 1000, clearing 600 rows
    ''' and then 500 makes 1100, which triggers a collection and resets the total to 0. Errors are
    ''' ignored.
    ''' </summary>
    Public Sub clearListViewItems(ByVal pList As lsListView)
        Try
            vClearedCount += pList.Items.Count
            pList.Items.Clear()
            If vClearedCount > vGCLineCount Then
                GC.Collect()
                GC.WaitForPendingFinalizers()

                vClearedCount = 0
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Statubarにメッセージを表示します。
    ''' </summary>
    ''' <param name="pMsg"></param>
    ''' <param name="pControl"></param>
    ''' <remarks></remarks>
    Public Shared Sub showStatusMessage(ByVal pMsg As String, ByVal pControl As Object)
        ' Accepts a ToolStripStatusLabel or a Label and ignores any other object or Nothing.
        ' DoEvents lets the new text paint during long loops on the UI thread.
        Try
            If pControl Is Nothing Then
                Exit Sub
            End If
            If TypeOf pControl Is ToolStripStatusLabel Then
                CType(pControl, ToolStripStatusLabel).Text = pMsg
            ElseIf TypeOf pControl Is Label Then
                CType(pControl, Label).Text = pMsg
            End If
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' progressをセットアップする
    ''' </summary>
    ''' <param name="pMaxValue"></param>
    ''' <param name="pProgress"></param>
    ''' <param name="pStepValue"></param>
    ''' <remarks></remarks>
    Public Shared Sub InitialProgress(ByVal pMaxValue As Integer, ByVal pProgress As Object, Optional ByVal pStepValue As Integer = 1, Optional ByVal pInitialValue As Integer = 0)
        ' Value is assigned before Maximum, so it is checked against the bar's previous range. An
        ' initial value below Minimum is raised to Minimum, so with Minimum 0 an initial -5
        ' becomes 0. Any exception is ignored.
        Dim vProgress As ToolStripProgressBar = Nothing
        Dim vProgress2 As ProgressBar = Nothing
        Try
            If TypeOf pProgress Is ToolStripProgressBar Then
                vProgress = CType(pProgress, ToolStripProgressBar)
                If vProgress.Minimum > pInitialValue Then
                    vProgress.Value = vProgress.Minimum
                Else
                    vProgress.Value = pInitialValue
                End If
                vProgress.Maximum = pMaxValue
                vProgress.Step = pStepValue
            ElseIf TypeOf pProgress Is ProgressBar Then
                vProgress2 = CType(pProgress, ProgressBar)
                If vProgress2.Minimum > pInitialValue Then
                    vProgress2.Value = vProgress2.Minimum
                Else
                    vProgress2.Value = pInitialValue
                End If
                vProgress2.Maximum = pMaxValue
                vProgress2.Step = pStepValue
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' progressを１ステップ上昇させる
    ''' </summary>
    ''' <param name="pProgress"></param>
    ''' <remarks></remarks>
    Public Shared Sub IncrementProgress(ByVal pProgress As Object)
        Dim vProgress As ToolStripProgressBar = Nothing
        Dim vProgress2 As ProgressBar = Nothing
        Try
            If TypeOf pProgress Is ToolStripProgressBar Then
                vProgress = CType(pProgress, ToolStripProgressBar)
                ' Clamps at Maximum instead of overshooting. With Value 95, Step 10 and Maximum
                ' 100, Value becomes 100.
                If (vProgress.Value + vProgress.Step) > vProgress.Maximum Then
                    vProgress.Value = vProgress.Maximum
                Else
                    vProgress.Increment(vProgress.Step)
                End If
            ElseIf TypeOf pProgress Is ProgressBar Then
                vProgress2 = CType(pProgress, ProgressBar)
                If (vProgress2.Value + vProgress2.Step) > vProgress2.Maximum Then
                    vProgress2.Value = vProgress2.Maximum
                Else
                    vProgress2.Increment(vProgress2.Step)
                End If
            End If
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' txtにログを出力します。
    ''' </summary>
    ''' <param name="pLog"></param>
    ''' <param name="pMsg"></param>
    ''' <remarks></remarks>
    Public Shared Sub outputLogToText(ByVal pLog As TextBox, ByVal pMsg As String)
        ' A line break is inserted only between entries, never before the first. The caret then
        ' moves to the end so the newest line scrolls into view.
        Try
            If pLog.Text <> String.Empty Then
                pLog.AppendText(vbCrLf)
            End If
            pLog.AppendText(pMsg)
            pLog.SelectionStart = pLog.Text.Length
            pLog.ScrollToCaret()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' ファイル選択ダイヤログから、ファイルパスを取得します。
    ''' </summary>
    ''' <param name="pTxt"></param>
    ''' <param name="pDlg"></param>
    ''' <remarks></remarks>
    Public Shared Sub getFileNameFromDialog(ByVal pTxt As TextBox, ByVal pDlg As OpenFileDialog)
        ' The text box keeps its old contents when the dialog is cancelled.
        Try
            If pDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                pTxt.Text = pDlg.FileName
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' 描画をOFFにし画面のちらつきを抑える
    ''' </summary>
    ''' <param name="pControl">停止するコントロール。</param>
    Public Shared Sub BeginUpdate(ByVal pControl As Control)
        ' Must be paired with EndUpdate, or the control stays frozen and does not paint.
        frmUtil.SendMessage(pControl.Handle, WM_SETREDRAW, Win32False, 0)
    End Sub

    ''' <summary>
    ''' 描画をONに戻し画面を再描画する
    ''' </summary>
    ''' <param name="pControl">描画を再開するコントロール。</param>
    Public Shared Sub EndUpdate(ByVal pControl As Control)
        ' Changes made while drawing was off were never painted, so Invalidate forces a full
        ' repaint.
        frmUtil.SendMessage(pControl.Handle, WM_SETREDRAW, Win32True, 0)
        pControl.Invalidate()
    End Sub
    ''' <summary>
    ''' splash messageの表示をexpressします
    ''' </summary>
    ''' <param name="pMessage"></param>
    ''' <param name="pIsShow"></param>
    ''' <remarks></remarks>
    Public Shared Sub showSplashMessage(ByVal pMessage As String, ByVal pIsShow As Boolean)
        ' Does nothing when pIsShow is False. Otherwise the splash is shown modally, blocking the
        ' caller until it closes, and the Using block disposes it.
        If pIsShow Then
            Using vSplash As lsSplashMessage = New lsSplashMessage()
                vSplash.Message = pMessage
                vSplash.ShowDialog()
            End Using
        End If
    End Sub
    Public Enum SLIDE_DIRECTION
        Right
        Left
        Top
        Bottom

    End Enum
    ''' <summary>
    ''' panelをslideします
    ''' </summary>
    ''' <param name="pParentControl"></param>
    ''' <param name="pPage"></param>
    ''' <remarks></remarks>
    Public Shared Sub slidePanel(ByVal pParentControl As Control, ByVal pPage As Control, ByVal pFromDirection As SLIDE_DIRECTION, ByVal pSlideStep As Integer, ByVal pSlideInterval As Integer)
        ' Replaces the parent's first child with pPage by moving pPage in from one side, one step
        ' per interval. For example, with width 400 and step 50 from Right, pPage starts at X=400
        ' and 8 moves bring it to X=0. pSlideStep must be greater than zero: with zero the loop
        ' never advances, and a negative step skips the animation.
        Dim cnt As Integer = 0
        Dim lastControl As Control = Nothing
        Dim tmpEnd As Integer = 0
        Try
            pParentControl.Cursor = Cursors.WaitCursor

            If pParentControl.Controls.Count > 0 Then

                ' Only Controls(0) is treated as the current page. pPage takes its size, and it is
                ' disposed once the slide ends.
                lastControl = pParentControl.Controls.Item(0)
                pPage.Size = New System.Drawing.Size(lastControl.Width, lastControl.Height)
                lastControl.Cursor = Cursors.WaitCursor
                pPage.Cursor = Cursors.WaitCursor
                If TypeOf pPage Is Panel Then
                    CType(pPage, Panel).BorderStyle = BorderStyle.FixedSingle
                End If
                Select Case pFromDirection
                    Case SLIDE_DIRECTION.Right
                        pPage.Location = New Point(lastControl.Width, 0)
                        tmpEnd = lastControl.Width
                    Case SLIDE_DIRECTION.Left
                        pPage.Location = New Point(lastControl.Width * -1, 0)
                        tmpEnd = lastControl.Width
                    Case SLIDE_DIRECTION.Top
                        pPage.Location = New Point(0, lastControl.Height * -1)
                        tmpEnd = lastControl.Height
                    Case SLIDE_DIRECTION.Bottom
                        pPage.Location = New Point(0, lastControl.Height)
                        tmpEnd = lastControl.Height
                End Select
                pParentControl.Controls.Add(pPage)
                lastControl.SendToBack()
                pPage.BringToFront()
                ' When the size is not a multiple of the step, the last move overshoots. For
                ' example, width 410 with step 50 makes 9 moves and ends at X=-40; the Dock Fill
                ' below puts pPage back in place.
                For cnt = 0 To tmpEnd - 1 Step pSlideStep
                    Select Case pFromDirection
                        Case SLIDE_DIRECTION.Right
                            pPage.Location = New Point(pPage.Location.X - pSlideStep, pPage.Location.Y)
                        Case SLIDE_DIRECTION.Left
                            pPage.Location = New Point(pPage.Location.X + pSlideStep, pPage.Location.Y)
                        Case SLIDE_DIRECTION.Top
                            pPage.Location = New Point(pPage.Location.X, pPage.Location.Y + pSlideStep)
                        Case SLIDE_DIRECTION.Bottom
                            pPage.Location = New Point(pPage.Location.X, pPage.Location.Y - pSlideStep)
                    End Select
                    System.Threading.Thread.Sleep(pSlideInterval) 'wait
                    Application.DoEvents()
                Next
                lastControl.Dispose()
                lastControl = Nothing
            Else
                ' An empty parent just receives the page, with no animation.
                pParentControl.Controls.Add(pPage)
            End If
            pPage.Dock = DockStyle.Fill
        Catch ex As appException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            ' Cursors are reset in Finally, so a failed slide does not leave the wait cursor
            ' showing.
            pPage.Cursor = Cursors.Default
            pParentControl.Cursor = Cursors.Default
        End Try

    End Sub
    ''' <summary>
    ''' 数値のみ入力可とする
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub OnTextBox_KeyPress_NumericOnly(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' 文字が押された時、キーコード（0～9）とBackSpace以外ならば、イベントをキャンセル
        If Char.IsDigit(e.KeyChar) = False AndAlso e.KeyChar <> Chr(System.Windows.Forms.Keys.Back) Then
            ' イベントをキャンセル
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Example: resource "frmMainONrdoAll" holds "lblInfo&lt;&lt;All rows". When the radio is
    ''' checked, label lblInfo shows "All rows"; when unchecked, tmpMsg stays empty and the label is
    ''' cleared. A missing resource or a value without "&lt;&lt;" changes nothing, and errors are
    ''' ignored.
    ''' </summary>
    Public Shared Sub showMessageByRadioButton(ByVal pForm As Form, ByVal pRdo As RadioButton, ByVal pRes As System.Resources.ResourceManager)
        Dim tmpKey As String = String.Empty
        Dim tmpControlName As String = String.Empty
        Dim tmpControl As Control = Nothing
        Dim tmpControlType As String = String.Empty
        Dim tmpMsg As String = String.Empty
        Try
            tmpKey = pRes.GetString(pForm.Name & RESOURCE_GET_ON & pRdo.Name)
            If tmpKey.IndexOf(RESOURCE_GET_TO) < 0 Then
                Exit Sub
            End If
            If pRdo.Checked Then
                tmpMsg = tmpKey.Substring(tmpKey.IndexOf(RESOURCE_GET_TO) + RESOURCE_GET_TO.Length, tmpKey.Length - (tmpKey.IndexOf(RESOURCE_GET_TO) + RESOURCE_GET_TO.Length))
            End If
            tmpControlName = tmpKey.Substring(0, tmpKey.IndexOf(RESOURCE_GET_TO))
            tmpControl = frmUtil.getControlByName(pForm, tmpControlName)
            If tmpControl Is Nothing Then
                Exit Sub
            End If
            tmpControlType = tmpControl.GetType.Name
            ' Compares type names exactly, so only a control whose runtime type is named Label is
            ' updated.
            Select Case tmpControlType
                Case GetType(Label).Name
                    CType(tmpControl, Label).Text = tmpMsg
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' ボタンコントロールにUACアイコンを表示します
    ''' </summary>
    ''' <param name="targetButton"></param>
    ''' <param name="showShield"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetShieldIcon(ByVal targetButton As Button, ByVal showShield As Boolean)

        ' Nothing is rejected. On NT platforms before major version 6 the call silently does
        ' nothing.
        If targetButton Is Nothing Then
            Throw New ArgumentNullException("targetButton")
        End If
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            If Environment.OSVersion.Version.Major < 6 Then Exit Sub
            ' The shield is drawn by the system button renderer, which needs FlatStyle.System.
            targetButton.FlatStyle = FlatStyle.System
            ' The handle is converted to IntPtr and then to Integer to fit the Integer-typed
            ' import. lParam is 1 to show the shield and 0 to hide it.
            frmUtil.SendMessage(CType(New Runtime.InteropServices.HandleRef(targetButton, targetButton.Handle), IntPtr), BCM_SETSHIELD, CType(IntPtr.Zero, Integer), CType(If(showShield, New IntPtr(Win32True), IntPtr.Zero), Integer))
        End If
    End Sub
    ''' <summary>
    ''' 選択中の listviewのアイテムがフォーカスを入れるようにする
    ''' </summary>
    ''' <param name="pLst"></param>
    ''' <param name="pSpacingCount"></param>
    ''' <remarks></remarks>
    Public Shared Sub ListEnsureVisible(ByVal pLst As ListView, ByVal pSpacingCount As Integer)
        ' Scrolls so that up to pSpacingCount rows below the last selected item are visible,
        ' reducing the offset until it falls inside the list. For example, with 50 items, the last
        ' selected item at 48 and spacing 3, offsets 3 and 2 are out of range and
        ' EnsureVisible(49) is called. Nothing happens with no selection.
        Dim tmpIndex As Integer = 0
        Dim tmpOffset As Integer = 0
        Try
            If pLst.SelectedItems.Count < 1 Then
                Exit Sub
            End If
            tmpIndex = pLst.SelectedItems.Item(pLst.SelectedItems.Count - 1).Index
            For tmpOffset = pSpacingCount To 0 Step -1
                If tmpIndex + tmpOffset < pLst.Items.Count Then
                    ''スクロール
                    pLst.EnsureVisible(tmpIndex + tmpOffset)
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' プログレス件数表示テキストを戻します。
    ''' </summary>
    ''' <param name="pCurrentValue">現在件数</param>
    ''' <param name="pMaxValue">最大件数</param>
    ''' <param name="pPriMessage">先頭メッセージ</param>
    ''' <param name="pPostMessage">後続メッセージ</param>
    ''' <returns>件数表示テキスト</returns>
    ''' <remarks></remarks>
    Public Shared Function getProgressCount(ByVal pCurrentValue As Integer, ByVal pMaxValue As Integer, Optional ByVal pPriMessage As String = "", Optional ByVal pPostMessage As String = "") As String
        ' "N0" adds culture group separators. For example, (1234, 5000, "Done ", " rows") gives
        ' "Done 1,234 / 5,000 rows" under en-US. A negative pMaxValue leaves out the total part.
        Dim sb As New System.Text.StringBuilder
        sb.Append(pPriMessage)
        sb.Append(pCurrentValue.ToString("N0"))
        If pMaxValue >= 0 Then
            sb.Append(String.Format(" / {0}", pMaxValue.ToString("N0")))
        End If
        sb.Append(pPostMessage)
        Return sb.ToString
    End Function
End Class
End Namespace

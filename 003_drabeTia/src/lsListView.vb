' Extends the WinForms ListView so that checked rows and selected rows act as two alternative ways
' of choosing data, with checked rows taking precedence whenever any exist. Unless KeepLineStatus
' is on, selecting a row clears every check and checking a row clears the selection, so normally
' only one of the two is in use at a time. A nesting counter around BeginUpdate/EndUpdate,
' together with the vIsProcessing and vIsBatchRunning flags, keeps bulk changes from firing
' per-item handlers. Rows can be moved up or down as a block, recoloured by selection state from a
' list of colour rules, and have their column widths restored from a registry key in the owning
' form's Tag. A context menu entry can toggle KeepLineStatus.
Imports System.Drawing
Imports System.Windows.Forms

<System.Drawing.ToolboxBitmap("E:\documents\90-tools\icons\VistaICO_Toolbar_Icons\ICO\Connected.ico")> _
Public Class lsListView
    Inherits ListView

    ''' <summary>
    ''' Menu text shown while checks are being kept, offering to stop keeping them; CMENU_CHECK_KEEP
    ''' offers the reverse. The "&amp;K" gives both the same access key.
    ''' </summary>
    Private Const CMENU_CHECK_UNKEEP As String = "チェック状態を保持しない(&K)"
    Private Const CMENU_CHECK_KEEP As String = "チェック状態を保持する(&K)"

    ''' <summary>
    ''' Kept here so that OnColumnClick can set the clicked column on it; the property setter also
    ''' hands it to the base control as the item sorter.
    ''' </summary>
    Private vlvSorter As ListViewItemComparer = Nothing
    Private vIsDoubleClicked As Boolean = False
    ''' <summary>
    ''' While True, OnItemChecked returns at once, so bulk check changes raise neither the base
    ''' ItemChecked event nor lsSelectedItemsChanged. BeginUpdate and setAllCheck both set it.
    ''' </summary>
    Private vIsProcessing As Boolean = False
    Private vIsKeepLineStatus As Boolean = False
    ''' <summary>
    ''' While True, OnSelectedIndexChanged and OnItemChecked return before calling the base, so
    ''' their standard events are not raised either.
    ''' </summary>
    Private vIsBatchRunning As Boolean = False
    ''' <summary>
    ''' Colour rules applied by setLineColor; while Nothing, no recolouring happens on selection
    ''' change or on leaving the control.
    ''' </summary>
    Private vColorLineData As List(Of colorLineItem) = Nothing

    ''' <summary>
    ''' Width at the previous Resize, used to detect when the control gets wider.
    ''' </summary>
    Private vLastWidth As Integer = 0
    Private vShowSwitchKeepLine As Boolean = False
    ''' <summary>
    ''' Menu texts last registered by addSwitchKeepLineMenu; the menu item is recognised by
    ''' comparing its text with these two values.
    ''' </summary>
    Private vUnKeepMenu As String = String.Empty
    Private vKeepMenu As String = String.Empty
    Private vIsAutoResizeColumns As Boolean = False
    ''' <summary>
    ''' Nesting depth of BeginUpdate calls; only the outermost pair reaches the base control.
    ''' </summary>
    Private vBeginUpdateCalled As Integer = 0
    Private vAllowRowSelection As Boolean = True

    Public Event lsSelectedItemsChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Event KeepLineStatusChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' The key is passed in place of an EventArgs object. It is raised only for Left and Right.
    ''' </summary>
    Public Event lsMovingKeyDown(ByVal sender As System.Object, ByVal e As MOVING_KEY)

    Public Property lvSorter() As ListViewItemComparer
        Get
            Return vlvSorter
        End Get
        Set(ByVal value As ListViewItemComparer)
            vlvSorter = value
            MyBase.ListViewItemSorter = vlvSorter
        End Set
    End Property

    ''' <summary>
    ''' Controls whether checks and selection may coexist; see OnSelectedIndexChanged and
    ''' OnItemChecked.
    ''' </summary>
    Public Property KeepLineStatus() As Boolean
        Get
            Return vIsKeepLineStatus
        End Get
        Set(ByVal value As Boolean)
            vIsKeepLineStatus = value
            ' Border and menu text change only when the list shows check boxes, but the event
            ' below is raised in every case.
            If MyBase.CheckBoxes = True Then
                ' The single border serves as a visible cue that checks are being kept. Only None
                ' and FixedSingle are switched, so a Fixed3D border is left untouched.
                If vIsKeepLineStatus Then
                    If MyBase.BorderStyle = Windows.Forms.BorderStyle.None Then
                        MyBase.BorderStyle = Windows.Forms.BorderStyle.FixedSingle
                    End If
                Else
                    If MyBase.BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
                        MyBase.BorderStyle = Windows.Forms.BorderStyle.None
                    End If
                End If

                ' The menu item text always names the action that would flip the current state, so
                ' it has to be rewritten after every change.
                If isAppendedKeepCheckMenu(Me) Then
                    Dim mnuItem As ToolStripItem
                    For Each mnuItem In Me.ContextMenuStrip.Items
                        If mnuItem.Text = vKeepMenu OrElse mnuItem.Text = vUnKeepMenu Then
                            setLsListViewMenu(mnuItem, vIsKeepLineStatus)
                        End If
                    Next
                End If
            End If

            RaiseEvent KeepLineStatusChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsProcessing() As Boolean
        Get
            Return vIsProcessing
        End Get
        Set(ByVal value As Boolean)
            vIsProcessing = value
        End Set
    End Property

    Public Property IsBatchRunning() As Boolean
        Get
            Return vIsBatchRunning
        End Get
        Set(ByVal value As Boolean)
            vIsBatchRunning = value
        End Set
    End Property

    Public Property ColorLineData() As List(Of colorLineItem)
        Get
            Return vColorLineData
        End Get
        Set(ByVal value As List(Of colorLineItem))
            vColorLineData = value
        End Set
    End Property

    ''' <summary>
    ''' Adds or removes the toggle entry in the context menu using the two built-in texts. Adding
    ''' has no effect unless CheckBoxes is already on.
    ''' </summary>
    Public Property ShowSwitchKeepLine() As Boolean
        Get
            Return vShowSwitchKeepLine
        End Get
        Set(ByVal value As Boolean)
            vShowSwitchKeepLine = value
            If vShowSwitchKeepLine Then
                addSwitchKeepLineMenu(CMENU_CHECK_UNKEEP, CMENU_CHECK_KEEP)
            Else
                removeSwitchKeepLineMenu(CMENU_CHECK_UNKEEP, CMENU_CHECK_KEEP)
            End If
        End Set
    End Property

    Public Property IsAutoResizeColumns() As Boolean
        Get
            Return vIsAutoResizeColumns
        End Get
        Set(ByVal value As Boolean)
            vIsAutoResizeColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the base class's protected DoubleBuffered setting to callers outside the class.
    ''' </summary>
    Public Overloads Property IsDoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    Public Property AllowRowSelection() As Boolean
        Get
            Return vAllowRowSelection
        End Get
        Set(ByVal value As Boolean)
            vAllowRowSelection = value
        End Set
    End Property

    Public Enum ROWMOVE_RESULT
        NotMoved = 0
        MovedUp = 1
        MovedDown = 2
    End Enum
    Public Enum ListViewTarget
        Both = 0
        SelectedRow = 1
        CheckedRow = 2
    End Enum
    Public Enum MOVING_KEY
        None = 0
        Right = 1
        Left = 2
    End Enum
    'データ移動用
    Public Enum ListViewMoveDirection
        Up = 1
        Down = 2
    End Enum

    Public Sub setBatchRunning()
        vIsBatchRunning = True
    End Sub
    Public Sub releaseBatchRunning()
        vIsBatchRunning = False
    End Sub


    ''' <summary>
    ''' Scans Items by index in virtual mode and copies CheckedItems otherwise. The result is a new
    ''' list, so callers may change it without affecting the control.
    ''' </summary>
    Public Function getCheckedItems() As List(Of ListViewItem)
        Dim vResult As New List(Of ListViewItem)
        Dim i As Integer = 0
        Try
            If MyBase.VirtualMode Then
                For i = 0 To MyBase.Items.Count - 1
                    If MyBase.Items(i).Checked Then
                        vResult.Add(MyBase.Items(i))
                    End If
                Next
            Else
                Dim lvi As ListViewItem
                For Each lvi In MyBase.CheckedItems
                    vResult.Add(lvi)
                Next
            End If

            Return vResult
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Sets every row to pIsChecked. It returns early when nothing would change, e.g. 10 rows with
    ''' 10 already checked and pIsChecked True. Exceptions are swallowed, and the Finally block
    ''' restores the cursor and ends the update.
    ''' </summary>
    Public Sub setAllCheck(ByVal pIsChecked As Boolean)
        Dim vIsRedrawed As Boolean = False

        Dim vCheckedCount As Integer = 0
        Dim i As Integer = 0
        Dim checkLvi As ListViewItem = Nothing

        Dim vIsRefreshed As Boolean = False
        Dim vDelayList As List(Of ListViewItem) = Nothing

        Try
            If MyBase.CheckBoxes Then
                ' In virtual mode the control is refreshed before the checked rows are counted and
                ' again in Finally.
                If MyBase.VirtualMode Then
                    MyBase.Refresh()
                    vCheckedCount = getCheckedItems.Count
                Else
                    vCheckedCount = MyBase.CheckedItems.Count
                End If

                If pIsChecked = True Then
                    If vCheckedCount = MyBase.Items.Count Then
                        Exit Sub
                    End If
                Else
                    If vCheckedCount = 0 Then
                        Exit Sub
                    End If
                End If

                Me.BeginUpdate()
                vIsRedrawed = True
                vIsRefreshed = True
                vIsProcessing = True
                MyBase.Cursor = Cursors.WaitCursor

                ' Rows needing a change are collected first and changed afterwards, so Items is
                ' not modified while it is being read.
                For i = 0 To MyBase.Items.Count - 1
                    checkLvi = MyBase.Items(i)
                    If checkLvi.Checked <> pIsChecked Then
                        If vDelayList Is Nothing Then
                            vDelayList = New List(Of ListViewItem)
                        End If
                        vDelayList.Add(checkLvi)
                    End If
                Next

                If Not vDelayList Is Nothing AndAlso vDelayList.Count > 0 Then
                    vIsProcessing = True
                    ' vIsProcessing is cleared just before the last row is changed, so only that
                    ' row's OnItemChecked runs. With 5 rows to change, rows 0–3 are silent and row
                    ' 4 raises lsSelectedItemsChanged once for the whole batch.
                    For i = 0 To vDelayList.Count - 1
                        If i >= vDelayList.Count - 1 Then
                            vIsProcessing = False
                        End If
                        vDelayList(i).Checked = pIsChecked
                    Next
                End If
            End If
        Catch ex As Exception
        Finally
            If MyBase.VirtualMode Then
                If vIsRefreshed = True Then
                    Me.Refresh()
                End If
            End If
            vIsProcessing = False
            MyBase.Cursor = Cursors.Default
            If vIsRedrawed Then
                Me.EndUpdate()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' If any row is checked, the checked rows are returned and selection is ignored; otherwise the
    ''' selected rows are returned. An empty list means nothing is chosen.
    ''' </summary>
    Public Function getSelectedItems() As List(Of ListViewItem)
        Dim vResult As New List(Of ListViewItem)
        Dim vCheckedLvis As List(Of ListViewItem)
        Dim vCheckedCount As Integer = 0
        Dim i As Integer = 0

        vCheckedLvis = Nothing

        If MyBase.VirtualMode Then
            vCheckedLvis = getCheckedItems()
            vCheckedCount = vCheckedLvis.Count
        Else
            vCheckedCount = MyBase.CheckedItems.Count
        End If

        If vCheckedCount > 0 Then
            If MyBase.VirtualMode Then
                For Each tmpLvi As ListViewItem In vCheckedLvis
                    vResult.Add(tmpLvi)
                Next
            Else
                Dim lvi As ListViewItem
                For Each lvi In MyBase.CheckedItems
                    vResult.Add(lvi)
                Next
            End If
        Else

            If MyBase.VirtualMode Then
                For i = 0 To MyBase.Items.Count - 1
                    If MyBase.Items(i).Selected Then
                        vResult.Add(MyBase.Items(i))
                    End If
                Next
            Else
                Dim lvi As ListViewItem
                For Each lvi In MyBase.SelectedItems
                    vResult.Add(lvi)
                Next
            End If
        End If

        Return vResult
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is chosen. When several rows are chosen, it returns the first
    ''' one, or throws if pIsMultiError is set; the message says this operation does not allow
    ''' multiple rows.
    ''' </summary>
    Public Function getSelectedItem(Optional ByVal pIsMultiError As Boolean = False) As ListViewItem
        Dim vSelectedLvis As List(Of ListViewItem) = Nothing
        Try
            vSelectedLvis = getSelectedItems()
            If vSelectedLvis.Count = 1 Then
                Return vSelectedLvis(0)
            ElseIf vSelectedLvis.Count > 1 Then
                If pIsMultiError Then
                    Throw New Exception("この操作では複数データの選択はできません。")
                Else
                    Return vSelectedLvis(0)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function getAllItemsForArraylist() As List(Of ListViewItem)
        Dim vResult As List(Of ListViewItem) = Nothing

        vResult = New List(Of ListViewItem)
        For Each tmpLvi As ListViewItem In Me.Items
            vResult.Add(tmpLvi)
        Next

        Return vResult
    End Function


    ''' <summary>
    ''' A selection that appears while checks are not kept wipes every check, so a row click
    ''' replaces an earlier checked set.
    ''' </summary>
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As System.EventArgs)
        ' Leaving here also skips the base call, so SelectedIndexChanged is not raised during a
        ' batch.
        If vIsBatchRunning Then
            Exit Sub
        End If

        MyBase.OnSelectedIndexChanged(e)

        Try
            If MyBase.SelectedIndices.Count > 0 Then
                If vIsKeepLineStatus = False Then
                    setAllCheck(False)
                End If

                If vColorLineData IsNot Nothing Then
                    setLineColor()
                End If
            End If
        Catch ex As Exception
        Finally
            ' Raised from Finally, so listeners are notified even when clearing the checks or
            ' recolouring fails.
            RaiseEvent lsSelectedItemsChanged(Me, e)
        End Try
    End Sub

    ''' <summary>
    ''' Reapplies the colour rules when focus leaves, because the selected appearance depends on the
    ''' control's state.
    ''' </summary>
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        Try
            If vColorLineData IsNot Nothing Then
                setLineColor()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnItemChecked(ByVal e As System.Windows.Forms.ItemCheckedEventArgs)
        If vIsProcessing Then
            Exit Sub
        End If

        If vIsBatchRunning Then
            Exit Sub
        End If

        MyBase.OnItemChecked(e)
        Try
            ' Checking a row while checks are not kept clears the selection. Unchecking leaves it
            ' alone.
            If MyBase.SelectedItems.Count > 0 AndAlso e.Item.Checked Then
                If vIsKeepLineStatus = False Then
                    MyBase.SelectedItems.Clear()
                End If
            End If
        Catch ex As Exception
        Finally
            RaiseEvent lsSelectedItemsChanged(Me, e)
        End Try
    End Sub

    ''' <summary>
    ''' Sorting happens only when a sorter has been assigned; the sorter is told which column index
    ''' was clicked.
    ''' </summary>
    Protected Overrides Sub OnColumnClick(ByVal e As System.Windows.Forms.ColumnClickEventArgs)

        MyBase.OnColumnClick(e)

        If vlvSorter IsNot Nothing Then

            vlvSorter.Column = e.Column

            Me.Sort()
        End If
    End Sub

    ''' <summary>
    ''' Only changes the new check value while vIsDoubleClicked is set, by turning Checked into
    ''' Unchecked and any other value into Checked.
    ''' </summary>
    Protected Overrides Sub OnItemCheck(ByVal ice As System.Windows.Forms.ItemCheckEventArgs)
        MyBase.OnItemCheck(ice)

        If vIsDoubleClicked Then
            If ice.NewValue = CheckState.Checked Then
                ice.NewValue = CheckState.Unchecked
            Else
                ice.NewValue = CheckState.Checked
            End If
        End If
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        MyBase.OnDoubleClick(e)

        vIsDoubleClicked = False
    End Sub

    ''' <summary>
    ''' Each row is matched to the first rule whose normal or selected fore colour equals the row's
    ''' fore colour, so the fore colour identifies the rule. The row then takes that rule's selected
    ''' or normal colour pair, depending on whether it is selected. Rows that match no rule are left
    ''' as they are.
    ''' </summary>
    Private Sub setLineColor()
        Dim lvi As ListViewItem
        Dim vCData As colorLineItem

        Try
            Me.BeginUpdate()
            For Each lvi In MyBase.Items
                For Each vCData In vColorLineData
                    If lvi.ForeColor = vCData.ForeColor OrElse lvi.ForeColor = vCData.SelectedForeColor Then

                        If lvi.Selected Then
                            ' Colours are written only when they differ, so unchanged rows are not
                            ' updated again.
                            If Not lvi.ForeColor = vCData.SelectedForeColor Then
                                lvi.ForeColor = vCData.SelectedForeColor
                            End If
                            If lvi.BackColor = vCData.SelectedBackColor Then
                            Else
                                lvi.BackColor = vCData.SelectedBackColor
                            End If
                        Else
                            If Not lvi.ForeColor = vCData.ForeColor Then
                                lvi.ForeColor = vCData.ForeColor
                            End If
                            If Not lvi.BackColor = vCData.BackColor Then
                                lvi.BackColor = vCData.BackColor
                            End If
                        End If
                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
        Finally
            Me.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Returns rows keyed by index, in ascending index order. Both resolves to checked rows if any
    ''' row is checked, and to selected rows otherwise.
    ''' </summary>
    Private Function getOrderedSelectedItems(Optional ByVal pTarget As ListViewTarget = ListViewTarget.Both) As Specialized.OrderedDictionary
        Dim vResult As Specialized.OrderedDictionary = Nothing
        Dim vTarget As ListViewTarget = ListViewTarget.Both
        Try
            vResult = New Specialized.OrderedDictionary

            vTarget = pTarget
            If vTarget = ListViewTarget.Both Then
                If MyBase.CheckedItems.Count > 0 Then
                    vTarget = ListViewTarget.CheckedRow
                Else
                    vTarget = ListViewTarget.SelectedRow
                End If
            End If

            For Each tmpLvi As ListViewItem In MyBase.Items
                If tmpLvi.Selected AndAlso vTarget = ListViewTarget.SelectedRow Then
                    vResult.Add(tmpLvi.Index, tmpLvi)
                End If
                If tmpLvi.Checked AndAlso vTarget = ListViewTarget.CheckedRow Then
                    vResult.Add(tmpLvi.Index, tmpLvi)
                End If
            Next
            Return vResult
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Moves the chosen rows one place in the given direction as a block. Nothing moves if the
    ''' block already touches the edge. Each Return still goes through Finally, so BeginUpdate and
    ''' EndUpdate stay paired.
    ''' </summary>
    Public Function moveListViewItem(ByVal pDirection As ListViewMoveDirection, Optional ByVal pTarget As ListViewTarget = ListViewTarget.Both) As ROWMOVE_RESULT
        Dim vInsertRowIndex As Integer = 0
        Dim moveLvis As Specialized.OrderedDictionary = Nothing
        Dim tmpLvi As ListViewItem = Nothing
        Dim i As Integer = 0
        Dim vResult As ROWMOVE_RESULT = ROWMOVE_RESULT.NotMoved

        Try
            Me.BeginUpdate()
            moveLvis = getOrderedSelectedItems(pTarget)

            If moveLvis.Count < 1 Then
                Return ROWMOVE_RESULT.NotMoved
            End If

            If pDirection = ListViewMoveDirection.Up Then
                ' An integer argument reads OrderedDictionary by position, so entry 0 is the
                ' lowest-indexed chosen row.
                If CType(moveLvis(0), ListViewItem).Index = 0 Then
                    Return ROWMOVE_RESULT.NotMoved
                Else
                    ' Rows are moved top to bottom, so each one lands in the gap left by the row
                    ' moved before it. For example, rows 2 and 3 become 1 and 2.
                    For Each tmpLvi In moveLvis.Values
                        vInsertRowIndex = tmpLvi.Index - 1
                        MyBase.Items.Remove(tmpLvi)
                        MyBase.Items.Insert(vInsertRowIndex, tmpLvi)
                    Next
                    MyBase.EnsureVisible(CType(moveLvis(0), ListViewItem).Index)
                    vResult = ROWMOVE_RESULT.MovedUp
                End If
            Else
                If CType(moveLvis(moveLvis.Count - 1), ListViewItem).Index >= MyBase.Items.Count - 1 Then
                    Return ROWMOVE_RESULT.NotMoved
                Else
                    ' Rows are moved bottom to top for the same reason. In a list of 5, rows 2 and
                    ' 3 move to 3 and 4, with row 3 moving first; moving row 2 first would just
                    ' swap it with row 3.
                    For i = moveLvis.Count - 1 To 0 Step -1
                        tmpLvi = CType(moveLvis(i), ListViewItem)
                        vInsertRowIndex = tmpLvi.Index + 1
                        MyBase.Items.Remove(tmpLvi)
                        MyBase.Items.Insert(vInsertRowIndex, tmpLvi)
                    Next
                    MyBase.EnsureVisible(CType(moveLvis(moveLvis.Count - 1), ListViewItem).Index)
                    vResult = ROWMOVE_RESULT.MovedDown
                End If
            End If
            MyBase.Focus()
            Return vResult
        Catch ex As Exception
            Throw ex
        Finally
            Me.EndUpdate()
        End Try
    End Function

    ''' <summary>
    ''' Applies the same edge tests as moveListViewItem without changing anything, and returns the
    ''' button so the call can be chained.
    ''' </summary>
    Public Function setUpDownButtonEnabled(ByVal pButton As Button, ByVal pDirection As ListViewMoveDirection) As Button
        Dim moveLvis As Specialized.OrderedDictionary = Nothing

        Try
            moveLvis = getOrderedSelectedItems(ListViewTarget.Both)

            If moveLvis.Count < 1 Then
                pButton.Enabled = False
            ElseIf pDirection = ListViewMoveDirection.Up Then
                pButton.Enabled = (CType(moveLvis(0), ListViewItem).Index > 0)
            Else
                pButton.Enabled = (CType(moveLvis(moveLvis.Count - 1), ListViewItem).Index < (MyBase.Items.Count - 1))
            End If
            Return pButton

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Accepts an ArrayList, List or HashSet of ListViewItem; any other type adds nothing, although
    ''' the list is still cleared when isReplace is set.
    ''' </summary>
    Public Sub batchAdd(ByVal pItems As Object, Optional ByVal isReplace As Boolean = True, Optional ByVal pAutoResize As Boolean = True)
        Dim vTmpSorter As ListViewItemComparer = vlvSorter
        Try
            Me.BeginUpdate()

            ' The sorter field is cleared for the duration of the add and put back in Finally, but
            ' only if it had been set.
            vlvSorter = Nothing

            If isReplace Then
                MyBase.Items.Clear()
            End If

            If TypeOf (pItems) Is ArrayList Then
                MyBase.Items.AddRange(DirectCast(DirectCast(pItems, ArrayList).ToArray(GetType(ListViewItem)), Windows.Forms.ListViewItem()))
            ElseIf TypeOf (pItems) Is List(Of ListViewItem) Then
                MyBase.Items.AddRange(DirectCast(pItems, List(Of ListViewItem)).ToArray)
            ElseIf TypeOf (pItems) Is HashSet(Of ListViewItem) Then
                MyBase.Items.AddRange(DirectCast(pItems, HashSet(Of ListViewItem)).ToArray)
            End If

            ' resizeColumn goes through the AutoResizeColumns override below, so registry-stored
            ' widths can take the place of auto-sizing.
            If pAutoResize Then
                resizeColumn()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not vTmpSorter Is Nothing Then
                vlvSorter = vTmpSorter
            End If
            Me.EndUpdate()
        End Try
    End Sub

    Public Sub resizeColumn()
        Me.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize)
    End Sub

    ''' <summary>
    ''' With IsAutoResizeColumns on, widths loaded from the registry are kept and auto-sizing runs
    ''' only when loading did not apply. With it off, auto-sizing always runs.
    ''' </summary>
    Public Overloads Sub AutoResizeColumns(ByVal headerAutoResize As ColumnHeaderAutoResizeStyle)
        If vIsAutoResizeColumns = True Then
            If loadColumnWidthForListView() Then
                MyBase.AutoResizeColumns(headerAutoResize)
            End If
        Else
            MyBase.AutoResizeColumns(headerAutoResize)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only after it has applied stored widths; True means "fall back to auto-size".
    ''' The owning form must carry a RegistryKey in its Tag.
    ''' </summary>
    Private Function loadColumnWidthForListView() As Boolean
        Dim vRegKey As Microsoft.Win32.RegistryKey = Nothing
        Dim vColCount As Integer = 0
        Dim i As Integer = 0
        Dim vColumnHeader As ColumnHeader = Nothing

        If Me.FindForm Is Nothing OrElse Me.FindForm.Tag Is Nothing Then
            Return True
        End If
        Dim vFrm As Form = Me.FindForm()
        If TypeOf vFrm.Tag Is Microsoft.Win32.RegistryKey Then
            vRegKey = CType(vFrm.Tag, Microsoft.Win32.RegistryKey)

            vColCount = 0
            ' Counts consecutive values named "<Name>_<i>_w" starting from 0. A list with 3
            ' columns needs values 0 to 2 and no value 3; any other count is treated as stale.
            While Not vRegKey.GetValue(String.Format("{0}_{1}_w", Me.Name, vColCount.ToString)) Is Nothing
                vColCount += 1
            End While

            If vColCount <> Me.Columns.Count Then
                Return True
            End If

            For i = 0 To Me.Columns.Count - 1
                vColumnHeader = Me.Columns(i)
                ' Where a value cannot be read, the current width is used as the default.
                vColumnHeader.Width = CInt(vRegKey.GetValue(String.Format("{0}_{1}_w", Me.Name, i.ToString), vColumnHeader.Width))
            Next
            Return False
        End If
        Return True
    End Function

    Private Sub onMovingKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim vMovingKey As MOVING_KEY = MOVING_KEY.None

        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.Left
                vMovingKey = MOVING_KEY.Left
            Case System.Windows.Forms.Keys.Right
                vMovingKey = MOVING_KEY.Right
        End Select

        If vMovingKey <> MOVING_KEY.None Then
            RaiseEvent lsMovingKeyDown(Me, vMovingKey)
        End If
    End Sub

    ''' <summary>
    ''' Only when the control grows wider does a right-aligned last column get re-fitted to its
    ''' header. The width is recorded each time so the next comparison is correct.
    ''' </summary>
    Private Sub lsListView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            If vLastWidth < Me.Width Then
                If Me.Columns.Count > 0 Then
                    If Me.Columns.Item(Me.Columns.Count - 1).TextAlign = HorizontalAlignment.Right Then
                        Me.Columns(Me.Columns.Count - 1).AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)
                    End If
                End If
            End If
            vLastWidth = Me.Width
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the two texts for later matching, then adds at most one toggle item, creating a
    ''' context menu strip if the control has none.
    ''' </summary>
    Public Sub addSwitchKeepLineMenu(ByVal pUnKeep As String, ByVal pKeep As String)
        If Not MyBase.CheckBoxes Then
            Exit Sub
        End If
        vUnKeepMenu = pUnKeep
        vKeepMenu = pKeep
        If isAppendedKeepCheckMenu(Me) = False Then
            Dim mnuKeepLine As New ToolStripMenuItem
            ' The initial text reflects the current KeepLineStatus.
            mnuKeepLine = setLsListViewMenu(mnuKeepLine, KeepLineStatus)

            AddHandler mnuKeepLine.Click, AddressOf mnuLsListView_onClick

            If Me.ContextMenuStrip Is Nothing Then
                Me.ContextMenuStrip = New ContextMenuStrip
            End If
            Me.ContextMenuStrip.Items.Add(mnuKeepLine)
        End If
    End Sub

    Public Sub removeSwitchKeepLineMenu(ByVal pUnKeep As String, ByVal pKeep As String)
        Dim mnuKeepLine As ToolStripItem

        If isAppendedKeepCheckMenu(Me) Then
            ' Matching items are collected first and removed afterwards, so the strip's item
            ' collection is not changed while it is being enumerated. A strip left with no items
            ' is detached.
            Dim vTarget As List(Of ToolStripItem) = New List(Of ToolStripItem)
            For Each mnuKeepLine In Me.ContextMenuStrip.Items
                If mnuKeepLine.Text = pKeep OrElse mnuKeepLine.Text = pUnKeep Then
                    vTarget.Add(mnuKeepLine)
                End If
            Next
            For Each mnuKeepLine In vTarget
                Me.ContextMenuStrip.Items.Remove(mnuKeepLine)
            Next
            If Me.ContextMenuStrip.Items.Count < 1 Then
                Me.ContextMenuStrip = Nothing
            End If
        End If
    End Sub


    ''' <summary>
    ''' Items are found by comparing their text with the stored strings, so any item whose text
    ''' equals either string counts as the toggle.
    ''' </summary>
    Private Function isAppendedKeepCheckMenu(ByVal pList As ListView) As Boolean
        If pList.ContextMenuStrip Is Nothing Then
            Return False
        End If
        If pList.ContextMenuStrip.Items Is Nothing Then
            Return False
        End If

        Dim mnuKeepLine As ToolStripItem

        ' Separators and other items of the strip are looked at by their text too.
        For Each mnuKeepLine In pList.ContextMenuStrip.Items
            If mnuKeepLine.Text = vKeepMenu OrElse mnuKeepLine.Text = vUnKeepMenu Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' While keeping, the item offers "do not keep", and the reverse when not keeping.
    ''' </summary>
    Private Function setLsListViewMenu(ByVal pMenuItem As ToolStripMenuItem, ByVal pKeepLineStatus As Boolean) As ToolStripMenuItem
        If pKeepLineStatus Then
            pMenuItem.Text = vUnKeepMenu
        Else
            pMenuItem.Text = vKeepMenu
        End If
        Return pMenuItem
    End Function

    ''' <summary>
    ''' The target list comes from the strip's SourceControl rather than Me, so the handler acts on
    ''' whichever lsListView opened the menu.
    ''' </summary>
    Public Sub mnuLsListView_onClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim vCMenu As System.Windows.Forms.ContextMenuStrip = DirectCast(DirectCast(sender, ToolStripMenuItem).Owner, System.Windows.Forms.ContextMenuStrip)
        Dim vListView As lsListView = DirectCast(vCMenu.SourceControl, Global.drabeTia.lsListView)
        Dim vMenuItem As ToolStripMenuItem = DirectCast(sender, System.Windows.Forms.ToolStripMenuItem)
        vListView.KeepLineStatus = Not vListView.KeepLineStatus
        setLsListViewMenu(vMenuItem, vListView.KeepLineStatus)
    End Sub

    ''' <summary>
    ''' Only the first nested call suspends drawing and sets vIsProcessing. Inner calls only
    ''' increase the depth, e.g. Begin, Begin gives a depth of 2.
    ''' </summary>
    Public Overloads Sub BeginUpdate()
        If vBeginUpdateCalled < 1 Then
            MyBase.BeginUpdate()
            vIsProcessing = True
            vBeginUpdateCalled = 1
        Else
            vBeginUpdateCalled += 1
        End If
    End Sub

    ''' <summary>
    ''' At depth one or below it resumes drawing, clears vIsProcessing and resets the depth to 0;
    ''' otherwise it only steps the depth down.
    ''' </summary>
    Public Overloads Sub EndUpdate()
        If vBeginUpdateCalled <= 1 Then
            MyBase.EndUpdate()
            vIsProcessing = False
            vBeginUpdateCalled = 0
        Else
            vBeginUpdateCalled -= 1
        End If
    End Sub

    ''' <summary>
    ''' Only selections are handled. Deselections never reach the base, so ItemSelectionChanged is
    ''' raised only for rows becoming selected. With AllowRowSelection off, the new selection is
    ''' undone instead.
    ''' </summary>
    Protected Overrides Sub OnItemSelectionChanged(ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs)
        Try
            If e.IsSelected Then
                If vAllowRowSelection Then
                    MyBase.OnItemSelectionChanged(e)
                Else
                    e.Item.Selected = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

' Extends the grid so that Enter moves the current cell in a chosen direction. At the edge set by
' that direction, it either raises onMoveOverLastCell or wraps to the next line through
' RollingCell. It also adds helpers that pick rows by a check box in column 0 or by selection, and
' that move those rows up or down. Both key hooks share the Enter logic through isLastCell and
' RollingCell. vHasErroredCell is raised by OnDataError and cleared on each Enter, and it decides
' whether a pending edit is committed on Leave.
Imports drabeTia.dbItems

<System.Drawing.ToolboxBitmap("E:\documents\90-tools\icons\VistaICO_Toolbar_Icons\ICO\Connected.ico")> _
Public Class lsDataGridView
    Inherits System.Windows.Forms.DataGridView

#Region " public enum "

    Public Enum ENTER_DIRECTION
        Down = 1
        Right = 2
        Up = 3
        Left = 4
    End Enum

    Public Enum CURSOR_ROLL
        NotRolling = 0
        NextLine = 1
        AllRolling = 2
    End Enum

    Public Enum RowMoveDirection
        Up = 1
        Down = 2
    End Enum

    Public Enum RowTarget
        Both
        SelectedRow
        CheckedRow
    End Enum

    Public Enum ROWMOVE_RESULT
        NotMoved = 0
        MovedUp = 1
        MovedDown = 2
    End Enum

#End Region

    Public Delegate Sub onMoveOverLastCellEventHandler()

    'カーソルが最後のセルに到達するとイベントを発行する
    Public Event onMoveOverLastCell As onMoveOverLastCellEventHandler

    'Enterキーを押した時のカーソルの移動方向
    Private vEnterDirection As ENTER_DIRECTION = ENTER_DIRECTION.Down
    Property EnterDirection() As ENTER_DIRECTION
        Get
            Return Me.vEnterDirection
        End Get
        Set(ByVal value As ENTER_DIRECTION)
            Me.vEnterDirection = value
        End Set
    End Property

    'カーソル移動時に移動をスキップする先頭の列数
    Private vFixedCols As Integer = 0
    Property FixedCols() As Integer
        Get
            Return Me.vFixedCols
        End Get
        Set(ByVal value As Integer)
            Me.vFixedCols = value
        End Set
    End Property

    'カーソル移動時に移動をスキップする先頭の行数
    Private vFixedRows As Integer = 0
    Property FixedRows() As Integer
        Get
            Return Me.vFixedRows
        End Get
        Set(ByVal value As Integer)
            Me.vFixedRows = value
        End Set
    End Property

    'Enterキーでカーソルが最終に達した時に先頭へ戻るか
    Private vCursorRoll As CURSOR_ROLL = CURSOR_ROLL.NotRolling
    Property CursorRoll() As CURSOR_ROLL
        Get
            Return Me.vCursorRoll
        End Get
        Set(ByVal value As CURSOR_ROLL)
            Me.vCursorRoll = value
        End Set
    End Property

    ''' <summary>
    ''' Set only at the end of RollingCell. While it is True, the next call to ProcessDialogKey or
    ''' ProcessDataGridViewKey only clears it and returns False without handling the key.
    ''' </summary>
    Private vIsOperatingKey As Boolean = False
    ''' <summary>
    ''' Becomes True when a DataError fires and is reset at the start of Enter handling in
    ''' ProcessDialogKey. While it is True, Leave skips committing the dirty edit.
    ''' </summary>
    Private vHasErroredCell As Boolean = False

    Private Sub lsDataGridView_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Leave
        ' A value whose commit already raised a data error is not committed again when focus
        ' leaves.
        If Me.IsCurrentCellDirty = True AndAlso Me.vHasErroredCell = False Then Me.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Protected Overrides Sub OnDataError(ByVal displayErrorDialogIfNoHandler As Boolean, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
        ' The base call raises DataError first. The flag is set afterwards, whether or not a
        ' handler dealt with the error.
        MyBase.OnDataError(displayErrorDialogIfNoHandler, e)
        Me.vHasErroredCell = True
    End Sub

    ReadOnly Property CheckedRows() As Generic.List(Of DataGridViewRow)
        Get
            Dim rtn As New Generic.List(Of DataGridViewRow)

            ' Rows count as checked only when column 0 is a check box column; otherwise the list
            ' is empty rather than an error.
            If Me.Columns.Count > 0 AndAlso TypeOf Me.Columns(0) Is DataGridViewCheckBoxColumn Then
                For Each r As DataGridViewRow In Me.Rows
                    ' isRowChecked returns False for a three-state column, so such a grid also
                    ' yields an empty list.
                    If isRowChecked(r) Then rtn.Add(r)
                Next

            End If

            Return rtn
        End Get
    End Property

    '現在のセルの文字を編集可能にする
    Public Sub ForceShowCellCursor()
        Try
            '最後のセルでもカーソルを表示・編集状態にする

            If Me.CurrentCell Is Nothing Then Exit Sub

            ' Stepping back one column and pressing Tab re-enters the current cell through the
            ' grid's own navigation.
            If Me.CurrentCell.ColumnIndex > 0 Then
                Me.CurrentCell = Me.Rows(Me.CurrentCell.RowIndex).Cells(Me.CurrentCell.ColumnIndex - 1)
                Me.ProcessDialogKey(Keys.Tab)
            Else
                If Me.Columns.Count > 1 Then
                    ' At column 0 of a multi-column grid, the cell content is cleared and editing
                    ' starts with all text selected.
                    Me.CurrentCell.Value = ""
                    Me.BeginEdit(True)
                Else
                    ' A single-column grid has no neighbour column, so the cursor bounces to an
                    ' adjacent row and back. With one row, nothing happens.
                    If Me.RowCount > 1 Then
                        If Me.CurrentCell.RowIndex = 0 Then
                            Me.ProcessDialogKey(Keys.Down)
                            Me.ProcessDialogKey(Keys.Up)
                        Else
                            Me.ProcessDialogKey(Keys.Up)
                            Me.ProcessDialogKey(Keys.Down)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'ボタンコントロール上のEnterで実行されるメソッド
        'グレード情報画面の親画面へ戻るに影響があるため元の実装を呼ぶように修正した。
        If vIsOperatingKey = True Then
            ' Swallows one call after RollingCell. Falling off the end of the function returns
            ' False.
            vIsOperatingKey = False
        Else
            If (keyData And Keys.KeyCode) = Keys.Enter Then
                If Me.CurrentCell Is Nothing Then
                    vIsOperatingKey = False
                Else
                    ' The position is kept so the cell can be put back if leaving it raises a data
                    ' error.
                    Dim cellX As Integer = Me.CurrentCell.ColumnIndex
                    Dim cellY As Integer = Me.CurrentCell.RowIndex
                    vHasErroredCell = False
                    ' Only this last-cell branch reaches the restore below, because every
                    ' direction in the Select returns from the function.
                    If Me.isLastCell() Then
                        '最後のセルの場合
                        If vCursorRoll = CURSOR_ROLL.NotRolling Then
                            RaiseEvent onMoveOverLastCell()
                        Else
                            Me.RollingCell()
                        End If
                    Else
                        Select Case vEnterDirection
                            Case ENTER_DIRECTION.Down
                                ' The Enter key data is handed to the arrow-key handler, so Enter
                                ' moves exactly as the matching arrow key would.
                                Return ProcessDownKey(keyData)
                            Case ENTER_DIRECTION.Left
                                Return ProcessLeftKey(keyData)
                            Case ENTER_DIRECTION.Right
                                Return ProcessRightKey(keyData)
                            Case ENTER_DIRECTION.Up
                                Return ProcessUpKey(keyData)
                        End Select
                    End If
                    ' Me(cellX, cellY) is column then row. Example: wrapping from column 4, row 9
                    ' raises DataError, so the cursor returns to column 4, row 9.
                    If vHasErroredCell Then Me.CurrentCell = Me(cellX, cellY)
                End If
            Else
                Return MyBase.ProcessDialogKey(keyData)
            End If
        End If
    End Function

    ''' <summary>
    ''' Repeats the Enter handling of ProcessDialogKey for keys that arrive through the grid's own
    ''' key processing. Unlike it, this hook neither clears vHasErroredCell nor restores the cell
    ''' after a data error.
    ''' </summary>
    Protected Overrides Function ProcessDataGridViewKey(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean
        If vIsOperatingKey = True Then
            vIsOperatingKey = False
        Else
            If e.KeyCode = Keys.Enter Then
                If Me.CurrentCell Is Nothing Then
                    vIsOperatingKey = False
                Else
                    If Me.isLastCell() Then
                        '最後のセルの場合
                        If vCursorRoll = CURSOR_ROLL.NotRolling Then
                            RaiseEvent onMoveOverLastCell()
                        Else
                            Me.RollingCell()
                        End If
                    Else
                        Select Case vEnterDirection
                            Case ENTER_DIRECTION.Down
                                Return ProcessDownKey(e.KeyCode)
                            Case ENTER_DIRECTION.Left
                                Return ProcessLeftKey(e.KeyCode)
                            Case ENTER_DIRECTION.Right
                                Return ProcessRightKey(e.KeyCode)
                            Case ENTER_DIRECTION.Up
                                Return ProcessUpKey(e.KeyCode)
                        End Select
                    End If
                End If
            Else
                Return MyBase.ProcessDataGridViewKey(e)
            End If
        End If
    End Function

    Private Function isLastCell() As Boolean
        ' Down and Right end at the last row or column index, while Up and Left stop at FixedRows
        ' and FixedCols. Example: Left with FixedCols 2 treats column 2 as the last cell. Hidden
        ' columns are not skipped.
        Select Case vEnterDirection
            Case ENTER_DIRECTION.Down
                Return (Me.CurrentCell.RowIndex >= (Me.Rows.Count - 1))
            Case ENTER_DIRECTION.Left
                Return (Me.CurrentCell.ColumnIndex <= Me.FixedCols)
            Case ENTER_DIRECTION.Right
                Return (Me.CurrentCell.ColumnIndex >= (Me.Columns.Count - 1))
            Case ENTER_DIRECTION.Up
                Return (Me.CurrentCell.RowIndex <= Me.FixedRows)
        End Select
    End Function

    ''' <summary>
    ''' Moves the cursor from the edge to the start of the next line for the current direction.
    ''' NextLine stops at the final line, while AllRolling wraps back to the first line.
    ''' </summary>
    Private Sub RollingCell()
        Dim idx As Integer = 0
        Dim gotoCurrentPosition As Boolean = False

        'カーソルの移動先を取得
        If Me.vFixedCols > 0 Then
            Dim visibleColCnt As Integer = 0

            ' Finds idx, the first visible column after FixedCols visible columns. Example: column
            ' 0 hidden, columns 1 and 2 visible, FixedCols 1; the count reaches 2 at index 2, so
            ' idx is 2. If there is no such column, the cursor stays put and vIsOperatingKey is
            ' not set.
            For idx = 0 To Me.ColumnCount - 1
                If Me.Columns(idx).Visible Then
                    visibleColCnt += 1
                    If visibleColCnt > Me.vFixedCols Then
                        gotoCurrentPosition = True
                        Exit For
                    End If
                End If
            Next
        Else
            ' With no fixed columns, idx stays 0, so wrapping starts at column 0.
            gotoCurrentPosition = True
        End If

        If gotoCurrentPosition = False Then Exit Sub

        Select Case vEnterDirection
            Case ENTER_DIRECTION.Down
                ' Down continues at the next column's row FixedRows. Only after the last column
                ' does AllRolling return to column idx.
                If Me.CurrentCell.ColumnIndex >= (Me.Columns.Count - 1) Then
                    If vCursorRoll = CURSOR_ROLL.AllRolling Then
                        Me.CurrentCell = Me.Item(idx, vFixedRows)
                    End If
                Else
                    Me.CurrentCell = Me.Item(Me.CurrentCell.ColumnIndex + 1, vFixedRows)
                End If

            Case ENTER_DIRECTION.Left
                If Me.CurrentCell.RowIndex >= (Me.Rows.Count - 1) Then
                    If vCursorRoll = CURSOR_ROLL.AllRolling Then
                        Me.CurrentCell = Me.Item(Me.Columns.Count - 1, vFixedRows)
                    End If
                Else
                    ' Left continues from the rightmost column of the next row.
                    Me.CurrentCell = Me.Item(Me.Columns.Count - 1, Me.CurrentCell.RowIndex + 1)
                End If

            Case ENTER_DIRECTION.Right
                If Me.CurrentCell.RowIndex >= (Me.Rows.Count - 1) Then
                    If vCursorRoll = CURSOR_ROLL.AllRolling Then
                        Me.CurrentCell = Me.Item(idx, vFixedRows)
                    End If
                Else
                    ' Right example with FixedCols 0: from column 3 of row 2 in a four-column
                    ' grid, the cursor goes to column 0 of row 3.
                    Me.CurrentCell = Me.Item(idx, Me.CurrentCell.RowIndex + 1)
                End If

            Case ENTER_DIRECTION.Up
                If Me.CurrentCell.ColumnIndex <= vFixedCols Then
                    If vCursorRoll = CURSOR_ROLL.AllRolling Then
                        Me.CurrentCell = Me.Item(Me.Columns.Count - 1, Me.Rows.Count - 1)
                    End If
                Else
                    ' Up continues at the bottom row of the previous column. With AllRolling, it
                    ' wraps from the first non-fixed column to the bottom-right cell.
                    Me.CurrentCell = Me.Item(Me.CurrentCell.ColumnIndex - 1, Me.Rows.Count - 1)
                End If
        End Select
        ' Set even when no cell changed, so the next key call is swallowed either way.
        vIsOperatingKey = True
    End Sub

    ''' <summary>
    ''' With no check column, only CurrentRow is returned, even when it is Nothing. Otherwise, rows
    ''' whose check cell converts to True are collected in grid order. If none are checked, the
    ''' current row is used unless pCheckedRowOnly is set.
    ''' </summary>
    Public Function getSelectedItems(ByVal pCheckCol As DataGridViewCheckBoxColumn, Optional ByVal pCheckedRowOnly As Boolean = False) As Generic.List(Of DataGridViewRow)
        Dim rtn As New Generic.List(Of DataGridViewRow)
        If pCheckCol Is Nothing Then
            rtn.Add(Me.CurrentRow)
        Else
            For Each r As DataGridViewRow In Me.Rows
                If CBool(r.Cells(pCheckCol.Index).Value) Then rtn.Add(r)
            Next
            If rtn.Count < 1 AndAlso pCheckedRowOnly = False AndAlso Me.CurrentRow IsNot Nothing Then rtn.Add(Me.CurrentRow)
        End If
        Return rtn
    End Function

    Public Function getSelectedItem(ByVal pCheckCol As DataGridViewCheckBoxColumn, Optional ByVal pIsMultiError As Boolean = False) As DataGridViewRow
        Dim rtn As Generic.List(Of DataGridViewRow) = Nothing

        Try
            ' Passing False keeps the current-row fallback, so with nothing checked the current
            ' row is still returned.
            rtn = Me.getSelectedItems(pCheckCol, False)

            If rtn.Count = 1 Then
                Return rtn(0)
            ElseIf rtn.Count > 1 Then
                ' With several rows, this either throws or returns the first row, which has the
                ' lowest row index.
                If pIsMultiError = True Then
                    Throw New Exception("この操作では複数データの選択はできません。")
                Else
                    Return rtn(0)
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    Public Sub setAllCheck(ByVal pIsChecked As Boolean, ByVal pCheckCol As DataGridViewCheckBoxColumn)

        Try

            If pCheckCol Is Nothing Then Exit Sub

            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

            For Each r As DataGridViewRow In Me.Rows
                ' Only cells whose value differs are written. Any exception ends the loop quietly,
                ' and Finally restores the default cursor.
                If CBool(r.Cells(pCheckCol.Index).Value) <> pIsChecked Then r.Cells(pCheckCol.Index).Value = pIsChecked
            Next

        Catch ex As Exception
            Exit Sub
        Finally
            Me.Cursor = System.Windows.Forms.Cursors.Default

        End Try

    End Sub

    Public Function moveRowItem(ByVal pDirection As RowMoveDirection, Optional ByVal pTarget As RowTarget = RowTarget.Both) As ROWMOVE_RESULT
        Dim itemIndex As Integer = 0
        Dim insertIndex As Integer = 0
        Dim targetRows As System.Collections.Specialized.OrderedDictionary = Nothing
        Dim moveRow As DataGridViewRow = Nothing
        Dim rtn As ROWMOVE_RESULT = ROWMOVE_RESULT.NotMoved
        Dim keepCurrent As Boolean = False

        Try
            '再描画抑止
            frmUtil.BeginUpdate(Me)

            'sorted by row index
            targetRows = Me.getOrderedSelectedItems(pTarget)
            ' Early returns still run Finally, so EndUpdate is called on every path.
            If targetRows.Count < 1 Then Return ROWMOVE_RESULT.NotMoved

            If pDirection = RowMoveDirection.Up Then
                ' targetRows(0) is by position, not by row-index key, so it is the topmost target row.
                If (CType(targetRows(0), DataGridViewRow)).Index = 0 Then Return ROWMOVE_RESULT.NotMoved
                ' Rows move top first. Example: targets at 2 and 3 end at 1 and 2, and the row
                ' that was at 1 ends at 3.
                For Each dRow As DataGridViewRow In targetRows.Values

                    '現在のセルが選択行上にあると消えてしまうため一時的に退避させる
                    keepCurrent = (Me.CurrentCell.RowIndex = dRow.Index)

                    ' Removing the row and reinserting it at Index - 1 swaps it with the row
                    ' above.
                    insertIndex = dRow.Index - 1
                    Me.Rows.Remove(dRow)
                    Me.Rows.Insert(insertIndex, dRow)

                    If keepCurrent = True Then
                        ' The current cell is set again on the row's new position, in the same
                        ' column.
                        CurrentCell = Me.Rows(dRow.Index).Cells(Me.CurrentCell.ColumnIndex)
                    End If
                Next
                ' Scrolls to the topmost moved row if it has left the display.
                If (CType(targetRows(0), DataGridViewRow)).Displayed = False Then
                    Me.FirstDisplayedScrollingRowIndex = CType(targetRows(0), DataGridViewRow).Index
                End If

                rtn = ROWMOVE_RESULT.MovedUp

            Else
                ' The bottom target must stay above the last data row: NewRowIndex - 1 when a
                ' new-row placeholder exists, else Rows.Count - 1. Example: five data rows plus a
                ' new row gives NewRowIndex 5, so a target at 4 stays.
                If CType(targetRows(targetRows.Count - 1), DataGridViewRow).Index >= If(Me.NewRowIndex < 0, Me.Rows.Count, Me.NewRowIndex) - 1 Then Return ROWMOVE_RESULT.NotMoved

                ' Walks bottom first. Example: targets at 2 and 3 move 3 to 4 first, then 2 to 3.
                For itemIndex = targetRows.Count - 1 To 0 Step -1
                    moveRow = CType(targetRows(itemIndex), DataGridViewRow)

                    '現在のセルが選択行上にあると消えてしまうため一時的に退避させる
                    keepCurrent = (Me.CurrentCell.RowIndex = moveRow.Index)

                    insertIndex = moveRow.Index + 1
                    Me.Rows.Remove(moveRow)
                    Me.Rows.Insert(insertIndex, moveRow)

                    If keepCurrent = True Then
                        CurrentCell = Me.Rows(moveRow.Index).Cells(Me.CurrentCell.ColumnIndex)
                    End If
                Next

                If CType(targetRows(targetRows.Count - 1), DataGridViewRow).Displayed = False Then
                    Me.FirstDisplayedScrollingRowIndex = CType(targetRows(targetRows.Count - 1), DataGridViewRow).Index
                End If

                rtn = ROWMOVE_RESULT.MovedDown

            End If

            ' Focus returns to the grid after the move.
            Me.Select()

            Return rtn

        Catch ex As Exception
            Throw ex

        Finally
            '再描画抑止解除
            frmUtil.EndUpdate(Me)

        End Try

    End Function

    ''' <summary>
    ''' Both becomes CheckedRow when any row is checked, else SelectedRow. Keys are row indexes,
    ''' added in ascending order because Rows is walked from the top.
    ''' </summary>
    Private Function getOrderedSelectedItems(Optional ByVal pTarget As RowTarget = RowTarget.Both) As Collections.Specialized.OrderedDictionary
        Dim rtn As Collections.Specialized.OrderedDictionary = Nothing
        Dim target As RowTarget = RowTarget.Both

        Try

            rtn = New Collections.Specialized.OrderedDictionary

            target = pTarget
            If target = RowTarget.Both Then
                If Me.CheckedRows.Count > 0 Then
                    target = RowTarget.CheckedRow
                Else
                    target = RowTarget.SelectedRow
                End If
            End If

            ' With SelectedRow, every selected row is taken and checks are ignored. With
            ' CheckedRow, every checked row is taken, selected or not.
            For Each dRow As DataGridViewRow In Me.Rows

                If dRow.Selected = True Then
                    If target = RowTarget.SelectedRow Then
                        rtn.Add(dRow.Index, dRow)
                    ElseIf isRowChecked(dRow) Then
                        rtn.Add(dRow.Index, dRow)
                    End If

                Else
                    If isRowChecked(dRow) AndAlso target = RowTarget.CheckedRow Then rtn.Add(dRow.Index, dRow)

                End If
            Next

            Return rtn

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Reads column 0 only, and treats a three-state check box column as never checked. A Nothing
    ''' value converts to False.
    ''' </summary>
    Private Function isRowChecked(ByVal r As DataGridViewRow) As Boolean
        If Me.Columns.Count > 0 Then
            If TypeOf Me.Columns(0) Is DataGridViewCheckBoxColumn Then
                If CType(Me.Columns(0), DataGridViewCheckBoxColumn).ThreeState = True Then Return False
                Return CBool(r.Cells(0).Value)
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function


End Class

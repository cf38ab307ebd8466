' Stand-in for the host program (Foxtable): the grid that shows a Table, a DataGridView raising the
' host's grid events (PrepareEdit, StartEdit, AfterEdit, ChangeEdit, KeyPressEdit, KeyDownEdit,
' DrawCell, Click) on the part that handles the Table, with ComboList and DropForm drop-downs and the
' grand total line.
Imports System.Data
Imports SWF = System.Windows.Forms

Namespace Foxtable

    Friend Class Grid
        Inherits SWF.DataGridView
        Friend ReadOnly Table As Table
        Friend DropDownCol As Col
        Private DropForm As WinForm.Form
        Private ListPopup As SWF.ListBox
        Private Editor As SWF.TextBox
        Private Syncing As Boolean

        Friend Sub New(t As Table)
            Table = t
            t.Grid = Me
            Dock = SWF.DockStyle.Fill
            AllowUserToAddRows = False
            AutoGenerateColumns = True
            SelectionMode = SWF.DataGridViewSelectionMode.CellSelect
            Me.ReadOnly = Not t.AllowEdit
            Rebind()
        End Sub

        Friend Sub Rebind()
            DataSource = Table.View
            ApplyColumns()
        End Sub

        ''' <summary>The grid's last line adds a row, once the grid is on screen.</summary>
        Friend AddRows As Boolean

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            If AddRows Then AllowUserToAddRows = True
        End Sub

        ''' <summary>Entering the add-row line adds nothing (Mono's own pending row would be added twice).</summary>
        Protected Overrides Sub OnUserAddedRow(e As SWF.DataGridViewRowEventArgs)
        End Sub

        ''' <summary>Before the add-row line becomes current, the binding goes to the last row: the binding has no
        ''' row there, and its own move would pull the current cell back to a row.</summary>
        Protected Overrides Function SetCurrentCellAddressCore(columnIndex As Integer, rowIndex As Integer, setAnchorCellAddress As Boolean, validateCurrentCell As Boolean, throughMouseClick As Boolean) As Boolean
            If rowIndex >= 0 AndAlso rowIndex = NewRowIndex AndAlso Table.View.Count > 0 Then BindingContext(DataSource).Position = Table.View.Count - 1
            Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
        End Function

        ''' <summary>An edit started on the add-row line first adds one row to the table (its DataRowAdding runs)
        ''' and goes to that row; a refused edit leaves no row behind.</summary>
        Public Overrides Function BeginEdit(selectAll As Boolean) As Boolean
            If CurrentCell Is Nothing OrElse CurrentCell.RowIndex <> NewRowIndex OrElse [ReadOnly] Then Return MyBase.BeginEdit(selectAll)
            Dim r = Table.AddNew()
            If MyBase.BeginEdit(selectAll) Then Return True
            r.Data.Base.Delete()
            Table.Refresh()
            Return False
        End Function

        ''' <summary>Auto-made text columns take cells whose emptied text stores Null.</summary>
        Protected Overrides Sub OnColumnAdded(e As SWF.DataGridViewColumnEventArgs)
            MyBase.OnColumnAdded(e)
            If TypeOf e.Column Is SWF.DataGridViewTextBoxColumn Then e.Column.CellTemplate = New NullableCell()
        End Sub

        Private ReadOnly Property FormOf As WinForm.Form
            Get
                Return Host.FormOfTable(Table)
            End Get
        End Property

        Protected Overrides Sub OnDataBindingComplete(e As SWF.DataGridViewBindingCompleteEventArgs)
            MyBase.OnDataBindingComplete(e)
            ApplyColumns()
        End Sub

        ''' <summary>System columns stay hidden; SetColVisibleWidth shows only the listed columns, in order and width.</summary>
        Friend Sub ApplyColumns()
            If Columns.Count = 0 Then Return
            ColumnHeadersHeight = Math.Max(4, Table.HeaderRowHeight)
            RowTemplate.Height = Math.Max(4, Table.DefaultRowHeight)
            For Each r As SWF.DataGridViewRow In Rows
                r.Height = RowTemplate.Height
            Next
            For Each c As SWF.DataGridViewColumn In Columns
                If c.Name = "✓" Then Continue For
                c.Visible = Not c.DataPropertyName.StartsWith("_")
                c.SortMode = SWF.DataGridViewColumnSortMode.NotSortable
            Next
            If Table.VisibleCols IsNot Nothing Then
                Dim order = 1
                For Each c As SWF.DataGridViewColumn In Columns
                    If c.Name <> "✓" Then c.Visible = False
                Next
                For Each kv In Table.VisibleCols
                    Dim c = Columns.Cast(Of SWF.DataGridViewColumn).FirstOrDefault(Function(x) String.Equals(x.DataPropertyName, kv.Key, StringComparison.OrdinalIgnoreCase))
                    If c Is Nothing Then Continue For
                    c.Visible = True
                    If kv.Value > 0 Then c.Width = kv.Value
                    c.DisplayIndex = Math.Min(order, Columns.Count - 1)
                    order += 1
                Next
            End If
            Dim check = Columns("✓")
            If Table.ShowCheckBox AndAlso check Is Nothing Then
                Columns.Insert(0, New SWF.DataGridViewCheckBoxColumn With {.Name = "✓", .HeaderText = "", .Width = 24})
            ElseIf Not Table.ShowCheckBox AndAlso check IsNot Nothing Then
                Columns.Remove(check)
            End If
            If Table.ExtendLastCol Then
                Dim last = Columns.Cast(Of SWF.DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).LastOrDefault()
                If last IsNot Nothing Then last.AutoSizeMode = SWF.DataGridViewAutoSizeColumnMode.Fill
            End If
        End Sub

        Friend Function ColAt(index As Integer) As Col
            If index < 0 OrElse index >= Columns.Count OrElse Columns(index).Name = "✓" Then Return Nothing
            Dim n = Columns(index).DataPropertyName
            If n = "" OrElse n.StartsWith("_") Then Return Nothing
            Return Table.ColOf(n)
        End Function

        Friend Function RowAt(index As Integer) As Row
            If index < 0 OrElse index >= Table.View.Count Then Return Nothing
            Return Table.RowOf(Table.View(index).Row)
        End Function

        ''' <summary>The grid column of the last current cell.</summary>
        Private LastColumn As Integer = -1

        ''' <summary>The current cell's column, as an index of Table.Cols; -1 when none. With no rows the grid
        ''' keeps a current column: the last one current, else the first shown.</summary>
        Friend ReadOnly Property CurrentColIndex As Integer
            Get
                Dim i = If(CurrentCell IsNot Nothing, CurrentCell.ColumnIndex, LastColumn)
                If CurrentCell Is Nothing AndAlso (ColAt(i) Is Nothing OrElse Not Columns(i).Visible) Then
                    i = Columns.Cast(Of SWF.DataGridViewColumn).Where(Function(x) x.Visible AndAlso ColAt(x.Index) IsNot Nothing).OrderBy(Function(x) x.DisplayIndex).Select(Function(x) x.Index).DefaultIfEmpty(-1).First()
                End If
                Dim c = ColAt(i)
                If c Is Nothing Then Return -1
                Return Table.ColNames().IndexOf(c.Name)
            End Get
        End Property

        ''' <summary>Selected range as Table row and Cols indexes (Left, Top, Right, Bottom).</summary>
        Friend ReadOnly Property SelectionBounds As Drawing.Rectangle
            Get
                Dim names = Table.ColNames()
                Dim cells = SelectedCells.Cast(Of SWF.DataGridViewCell).Where(Function(c) ColAt(c.ColumnIndex) IsNot Nothing).ToList()
                If cells.Count = 0 Then Return Drawing.Rectangle.FromLTRB(CurrentColIndex, Table.Position, CurrentColIndex, Table.Position)
                Dim cols = cells.Select(Function(c) names.IndexOf(ColAt(c.ColumnIndex).Name)).ToList()
                Return Drawing.Rectangle.FromLTRB(cols.Min(), cells.Min(Function(c) c.RowIndex), cols.Max(), cells.Max(Function(c) c.RowIndex))
            End Get
        End Property

        Friend Sub ShowPosition(i As Integer)
            ' The add-row line is never made current from code: that would start a new row.
            If Syncing OrElse i < 0 OrElse i >= Rows.Count - If(AllowUserToAddRows, 1, 0) Then Return
            Syncing = True
            Try
                Dim col = If(CurrentCell IsNot Nothing, CurrentCell.ColumnIndex, Columns.Cast(Of SWF.DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.Index).DefaultIfEmpty(-1).First())
                If col >= 0 AndAlso Columns(col).Visible Then CurrentCell = Rows(i).Cells(col)
            Catch
            Finally
                Syncing = False
            End Try
        End Sub

        Protected Overrides Sub OnCurrentCellChanged(e As EventArgs)
            MyBase.OnCurrentCellChanged(e)
            If CurrentCell Is Nothing Then Return
            LastColumn = CurrentCell.ColumnIndex
            If Not Syncing Then
                Syncing = True
                Table.Position = CurrentCell.RowIndex
                Syncing = False
            End If
            ' PrepareEdit runs as a cell becomes current, so its ComboList or DropForm is ready for the edit.
            Dim c = ColAt(CurrentCell.ColumnIndex), r = RowAt(CurrentCell.RowIndex)
            If c IsNot Nothing AndAlso r IsNot Nothing Then Host.Raise(Table.EventsPart, "PrepareEdit", New RowColEventArgs(Table, r, c))
        End Sub

        Protected Overrides Sub OnEnter(e As EventArgs)
            MyBase.OnEnter(e)
            Host.SetCurrentTable(Table)
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As EventArgs)
            MyBase.OnSelectionChanged(e)
            Host.SelectionChanged(Table)
        End Sub

        Protected Overrides Sub OnCellBeginEdit(e As SWF.DataGridViewCellCancelEventArgs)
            MyBase.OnCellBeginEdit(e)
            Dim c = ColAt(e.ColumnIndex), r = RowAt(e.RowIndex)
            If c Is Nothing OrElse r Is Nothing Then Return
            If Not Table.AllowEdit OrElse Not c.DataCol.AllowEdit Then
                e.Cancel = True
                Return
            End If
            Dim a As New RowColEventArgs(Table, r, c)
            Host.Raise(Table.EventsPart, "StartEdit", a)
            e.Cancel = a.Cancel
            Refused = a.Cancel
        End Sub

        ''' <summary>A key asks once for an edit: Mono asks again for the key's character, which goes no further when
        ''' StartEdit refused the key (it would run, and tell, twice).</summary>
        Private Refused As Boolean

        Protected Overrides Function ProcessKeyEventArgs(ByRef m As SWF.Message) As Boolean
            If m.Msg = &H102 AndAlso Refused Then Return True
            Refused = False
            Return MyBase.ProcessKeyEventArgs(m)
        End Function

        Protected Overrides Sub OnCellEndEdit(e As SWF.DataGridViewCellEventArgs)
            MyBase.OnCellEndEdit(e)
            If ListPopup IsNot Nothing Then
                Controls.Remove(ListPopup)
                ListPopup.Dispose()
                ListPopup = Nothing
            End If
            If Editor IsNot Nothing Then
                RemoveHandler Editor.TextChanged, AddressOf EditorTextChanged
                RemoveHandler Editor.KeyPress, AddressOf EditorKeyPress
                RemoveHandler Editor.KeyDown, AddressOf EditorKeyDown
                Editor = Nothing
            End If
            ' The edit is written to the row first, so AfterEdit reads the new value.
            If e.RowIndex < Table.View.Count Then Table.View(e.RowIndex).EndEdit()
            Dim c = ColAt(e.ColumnIndex), r = RowAt(e.RowIndex)
            If c IsNot Nothing AndAlso r IsNot Nothing Then Host.Raise(Table.EventsPart, "AfterEdit", New RowColEventArgs(Table, r, c))
        End Sub

        Protected Overrides Sub OnEditingControlShowing(e As SWF.DataGridViewEditingControlShowingEventArgs)
            MyBase.OnEditingControlShowing(e)
            Editor = TryCast(e.Control, SWF.TextBox)
            If Editor Is Nothing Then Return
            AddHandler Editor.TextChanged, AddressOf EditorTextChanged
            AddHandler Editor.KeyPress, AddressOf EditorKeyPress
            AddHandler Editor.KeyDown, AddressOf EditorKeyDown
            Dim c = ColAt(CurrentCell.ColumnIndex)
            If c IsNot Nothing AndAlso (c.ComboList & "") <> "" Then OpenList(c)
        End Sub

        Private Sub EditorTextChanged(sender As Object, e As EventArgs)
            Dim c = ColAt(CurrentCell.ColumnIndex)
            If c Is Nothing Then Return
            Host.Raise(Table.EventsPart, "ChangeEdit", New ChangeEditEventArgs(Table, c, Editor.Text))
        End Sub

        Private Sub EditorKeyPress(sender As Object, e As SWF.KeyPressEventArgs)
            Dim c = ColAt(CurrentCell.ColumnIndex)
            If c Is Nothing Then Return
            ' The text with the key in it: a drop-down that the handler opens takes it, and the key goes no further.
            KeyText = If(Char.IsControl(e.KeyChar), Editor.Text, Editor.Text.Remove(Editor.SelectionStart, Editor.SelectionLength).Insert(Editor.SelectionStart, e.KeyChar))
            Host.Raise(Table.EventsPart, "KeyPressEdit", New KeyPressEditEventArgs(Table, c, e.KeyChar))
            KeyText = Nothing
            e.Handled = DropBox IsNot Nothing
        End Sub

        Private Sub EditorKeyDown(sender As Object, e As SWF.KeyEventArgs)
            Dim c = ColAt(CurrentCell.ColumnIndex)
            If c IsNot Nothing Then KeyDownEdit(c, e)
        End Sub

        ''' <summary>Runs KeyDownEdit; True when the handler cancelled the key, which then goes no further.</summary>
        Private Function KeyDownEdit(c As Col, e As SWF.KeyEventArgs) As Boolean
            Dim a As New KeyEditEventArgs(Table, c, e.KeyCode)
            Host.Raise(Table.EventsPart, "KeyDownEdit", a)
            If a.Cancel Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If
            Return a.Cancel
        End Function

        ''' <summary>A right press inside the selection keeps it (Mono's own press would make that one cell the
        ''' selection and may start an edit); on a row header outside the selection it makes that row current.</summary>
        Protected Overrides Sub OnMouseDown(e As SWF.MouseEventArgs)
            Dim h = HitTest(e.X, e.Y)
            If e.Button = SWF.MouseButtons.Right AndAlso h.Type = SWF.DataGridViewHitTestType.Cell AndAlso Rows(h.RowIndex).Cells(h.ColumnIndex).Selected Then
                EndEdit()
                Return
            End If
            MyBase.OnMouseDown(e)
            If e.Button = SWF.MouseButtons.Right AndAlso h.Type = SWF.DataGridViewHitTestType.RowHeader AndAlso Not Rows(h.RowIndex).Cells.Cast(Of SWF.DataGridViewCell).Any(Function(c) c.Selected) Then Table.Position = h.RowIndex
        End Sub

        ''' <summary>A right click on a cell or a row header shows the context menu.</summary>
        Protected Overrides Sub OnMouseUp(e As SWF.MouseEventArgs)
            MyBase.OnMouseUp(e)
            Dim h = HitTest(e.X, e.Y)
            If e.Button = SWF.MouseButtons.Right AndAlso (h.Type = SWF.DataGridViewHitTestType.Cell OrElse h.Type = SWF.DataGridViewHitTestType.RowHeader) Then Host.ShowContextMenu(Me, h.Type = SWF.DataGridViewHitTestType.RowHeader, e.Location)
        End Sub

        Protected Overrides Sub OnCellClick(e As SWF.DataGridViewCellEventArgs)
            MyBase.OnCellClick(e)
            Dim c = ColAt(e.ColumnIndex)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso Columns(e.ColumnIndex).Name = "✓" Then
                Dim dr = Table.View(e.RowIndex).Row
                If Not Table.Checked.Remove(dr) Then Table.Checked.Add(dr)
                InvalidateCell(e.ColumnIndex, e.RowIndex)
            End If
            If c Is Nothing OrElse e.RowIndex < 0 Then Return
            Host.Raise(Table.EventsPart, "Click", New CellClickEventArgs(Table, FormOf, c, RowAt(e.RowIndex)))
        End Sub

        Protected Overrides Sub OnCellFormatting(e As SWF.DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso Columns(e.ColumnIndex).Name = "✓" Then
                e.Value = e.RowIndex < Table.View.Count AndAlso Table.Checked.Contains(Table.View(e.RowIndex).Row)
                e.FormattingApplied = True
            End If
        End Sub

        ''' <summary>DrawCell: a named user style colours the cell; Text replaces its text; StartDraw/EndDraw paint into it.</summary>
        Protected Overrides Sub OnCellPainting(e As SWF.DataGridViewCellPaintingEventArgs)
            MyBase.OnCellPainting(e)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim c = ColAt(e.ColumnIndex), r = RowAt(e.RowIndex)
            If c Is Nothing OrElse r Is Nothing OrElse Table.EventsPart Is Nothing Then Return
            Dim a As New DrawCellEventArgs(Table, c, r, e)
            Host.Raise(Table.EventsPart, "DrawCell", a)
            a.Finish()
        End Sub

        ' --- the grand total line: under the rows while the table's GrandTotal is on, the sum of each GrandTotal
        ' column in that column's place; not a row of the data table ---

        Friend Totals As SWF.DataGridView

        Friend Sub ShowTotals()
            If Table.GrandTotal AndAlso Totals Is Nothing AndAlso Parent IsNot Nothing Then
                Totals = New SWF.DataGridView With {.Dock = SWF.DockStyle.Bottom, .Height = RowTemplate.Height + 2, .ColumnHeadersVisible = False,
                    .RowHeadersWidth = RowHeadersWidth, .ReadOnly = True, .Enabled = False, .AllowUserToAddRows = False, .ScrollBars = SWF.ScrollBars.None}
                Totals.DefaultCellStyle.BackColor = SystemColors.Control
                Totals.DefaultCellStyle.SelectionBackColor = SystemColors.Control
                Totals.DefaultCellStyle.SelectionForeColor = ForeColor
                Parent.Controls.Add(Totals)
            ElseIf Not Table.GrandTotal AndAlso Totals IsNot Nothing Then
                Totals.Dispose()
                Totals = Nothing
            End If
            Invalidate()
        End Sub

        ''' <summary>The grand total line follows the grid's columns and values each time the grid paints.</summary>
        Protected Overrides Sub OnPaint(e As SWF.PaintEventArgs)
            MyBase.OnPaint(e)
            If Totals Is Nothing Then Return
            Dim cols = Columns.Cast(Of SWF.DataGridViewColumn).OrderBy(Function(c) c.DisplayIndex).ToList()
            If Not Totals.Columns.Cast(Of SWF.DataGridViewColumn).Select(Function(c) c.Name).SequenceEqual(Columns.Cast(Of SWF.DataGridViewColumn).Select(Function(c) c.Name)) Then
                Totals.Rows.Clear()
                Totals.Columns.Clear()
                For Each c As SWF.DataGridViewColumn In Columns
                    Totals.Columns.Add(c.Name, "")
                Next
                Totals.Rows.Add()
                Totals.CurrentCell = Nothing
            End If
            For Each c In cols
                Dim t = Totals.Columns(c.Index), col = ColAt(c.Index)
                t.Width = c.Width
                t.Visible = c.Visible
                t.DisplayIndex = c.DisplayIndex
                Totals.Rows(0).Cells(c.Index).Value = If(col IsNot Nothing AndAlso col.GrandTotal, Table.Compute("Sum([" & col.Name & "])"), Nothing)
            Next
            Totals.HorizontalScrollingOffset = HorizontalScrollingOffset
        End Sub

        ' --- drop-downs: a ComboList shows a list under the cell; a DropForm opens that form under a box
        ' that takes the typing (the drop-down box), and writes its value into the cell when asked ---

        Friend DropBox As SWF.TextBox
        Private DropRow As DataRow
        Private DropColName As String
        Private KeyText As String

        Friend Property EditText As String
            Get
                If DropBox IsNot Nothing Then Return DropBox.Text
                If Editor IsNot Nothing Then Return Editor.Text
                If CurrentCell Is Nothing Then Return ""
                Return CurrentCell.Value & ""
            End Get
            Set(value As String)
                If DropBox IsNot Nothing Then
                    DropBox.Text = value
                    DropBox.SelectionStart = value.Length
                ElseIf Editor IsNot Nothing Then
                    Editor.Text = value
                End If
            End Set
        End Property

        Private Sub OpenList(c As Col)
            ListPopup = New SWF.ListBox With {.IntegralHeight = False}
            ListPopup.Items.AddRange(c.ComboList.Split("|"c).Where(Function(s) s <> "").Cast(Of Object).ToArray())
            Dim r = GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, False)
            ListPopup.SetBounds(r.Left, r.Bottom, Math.Max(r.Width, 120), Math.Min(160, 18 * ListPopup.Items.Count + 6))
            Controls.Add(ListPopup)
            ListPopup.BringToFront()
            AddHandler ListPopup.Click, Sub(s, e)
                                            If ListPopup IsNot Nothing AndAlso ListPopup.SelectedItem IsNot Nothing Then
                                                EditText = CStr(ListPopup.SelectedItem)
                                                EndEdit()
                                            End If
                                        End Sub
        End Sub

        ''' <summary>Opens the column's DropForm under its cell; the text typed so far moves into the drop-down box.</summary>
        Friend Sub OpenDropDown(c As Col)
            If DropDownCol IsNot Nothing OrElse (c.DropForm & "") = "" OrElse CurrentCell Is Nothing OrElse Table.Current Is Nothing Then Return
            Dim typed = If(Editor IsNot Nothing, If(KeyText, Editor.Text), "")
            If IsCurrentCellInEditMode Then
                CancelEdit()
                EndEdit()
            End If
            DropRow = Table.Current.Data
            DropColName = c.Name
            DropDownCol = c
            Dim r = GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, False)
            DropBox = New DropDownTextBox With {.Bounds = r}
            Controls.Add(DropBox)
            DropBox.BringToFront()
            AddHandler DropBox.TextChanged, Sub(s, e) Host.Raise(Table.EventsPart, "ChangeEdit", New ChangeEditEventArgs(Table, c, DropBox.Text))
            AddHandler DropBox.KeyPress, Sub(s, e) Host.Raise(Table.EventsPart, "KeyPressEdit", New KeyPressEditEventArgs(Table, c, e.KeyChar))
            AddHandler DropBox.KeyDown, AddressOf DropBoxKeyDown
            DropForm = OO_00oOO.Forms(c.DropForm)
            DropForm.DropTable = Table
            DropForm.DropDownBox = New WinForm.DropDownBox(DropForm, Me) With {.IsOpen = True}
            Dim w = DropForm.Window
            w.FormBorderStyle = SWF.FormBorderStyle.SizableToolWindow
            w.StartPosition = SWF.FormStartPosition.Manual
            w.ShowInTaskbar = False
            w.Location = New Drawing.Point(RectangleToScreen(r).Left, RectangleToScreen(r).Bottom)
            DropForm.Open()
            EditText = typed
            Host.Fire(DropForm.Def, "DropDownOpened", New FormEventArgs(DropForm))
            DropBox.Focus()
        End Sub

        Private Sub DropBoxKeyDown(sender As Object, e As SWF.KeyEventArgs)
            If KeyDownEdit(DropDownCol, e) Then Return
            If e.KeyCode = SWF.Keys.Enter Then
                CloseDropDown(True)
            ElseIf e.KeyCode = SWF.Keys.Escape Then
                CloseDropDown(False)
            End If
        End Sub

        Friend Sub FocusDropBox()
            If DropBox IsNot Nothing Then DropBox.Focus()
        End Sub

        ''' <summary>Writes the drop-down box's value into the cell it opened from.</summary>
        Friend Sub WriteDropValue()
            If DropBox Is Nothing OrElse DropRow Is Nothing Then Return
            DropRow(DropColName) = If(DropBox.Text = "", Nothing, DropBox.Text)
        End Sub

        ''' <summary>Closes the drop-down form; DropDownClosed tells whether a value was picked.</summary>
        Friend Sub CloseDropDown(selected As Boolean)
            If DropDownCol Is Nothing Then Return
            Dim f = DropForm
            DropDownCol = Nothing
            DropForm = Nothing
            f.DropDownBox.IsOpen = False
            Host.Fire(f.Def, "DropDownClosed", New DropDownClosedEventArgs(f, selected))
            Controls.Remove(DropBox)
            DropBox.Dispose()
            DropBox = Nothing
            DropRow = Nothing
            f.Close()
            ' The keys go back to the grid.
            Focus()
        End Sub
    End Class

    ''' <summary>The drop-down box: Enter (pick) and Escape (cancel) reach its KeyDown instead of the grid.</summary>
    Friend Class DropDownTextBox
        Inherits SWF.TextBox

        Protected Overrides Function IsInputKey(keyData As SWF.Keys) As Boolean
            Return keyData = SWF.Keys.Enter OrElse keyData = SWF.Keys.Escape OrElse MyBase.IsInputKey(keyData)
        End Function
    End Class

    ''' <summary>A text cell of the grid: emptied text stores Null, as in the host's grid, in text and number columns alike.</summary>
    Friend Class NullableCell
        Inherits SWF.DataGridViewTextBoxCell

        Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As SWF.DataGridViewCellStyle, formattedValueTypeConverter As ComponentModel.TypeConverter, valueTypeConverter As ComponentModel.TypeConverter) As Object
            If TypeOf formattedValue Is String AndAlso CStr(formattedValue) = "" Then Return DBNull.Value
            Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
        End Function
    End Class

End Namespace

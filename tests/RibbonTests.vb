Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports Foxtable.RibbonMenu

''' <summary>The ribbon, context menus, status bar and table-wide events of part 011.</summary>
Public Class RibbonTests

    ''' <summary>A ribbon item by name, from any tab.</summary>
    Private Shared Function Ribbon(name As String) As RibbonItem
        ' The tabs are searched in order; a tab whose own name matches is returned itself,
        ' otherwise Find searches inside it, and the first hit wins.
        For Each t In Foxtable.OO_00oOO._ribbonTabs.Tabs
            Dim f = If(t.Name = name, t, t.Find(name))
            If f IsNot Nothing Then Return f
        Next
        ' An unknown name throws with that name, so a misspelled item fails the test plainly.
        Throw New ArgumentException(name)
    End Function

    ''' <summary>Makes a main table current, with the given cells selected (row and column indexes of its grid).</summary>
    Private Shared Function SelectCells(t As Table, r1 As Integer, c1 As String, Optional ByVal r2 As Integer = -1, Optional ByVal c2 As String = Nothing) As Table
        Dim g = MainGrid(t)
        ' Columns are matched here by exact DataPropertyName, which is case-sensitive, unlike
        ' ClickCell.
        Dim idx = Function(n As String) g.Columns.Cast(Of DataGridViewColumn).First(Function(x) x.DataPropertyName = n).Index
        g.CurrentCell = g.Rows(r1).Cells(idx(c1))
        ' Without c2 only the current cell changes, and no SelectionChanged is raised here.
        If c2 IsNot Nothing Then
            ' Both bounds are inclusive, so rows 0 to 2 of one column select 3 cells.
            For r = r1 To r2
                For c = idx(c1) To idx(c2)
                    g.Rows(r).Cells(c).Selected = True
                Next
            Next
            ' The grid tells of the new selection, as after a drag.
            GetType(DataGridView).GetMethod("OnSelectionChanged", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {EventArgs.Empty})
        End If
        ' The table is returned so callers can select and keep the table in one statement.
        Return t
    End Function

    <Fact>
    Public Sub EveryForwardingHandlerReachesItsCommand()
        OpenProject(data:=ShopData)
        SelectCells(Tables("采购订单"), 0, "SKU")
        ' The handlers whose whole body is one host command, read from part 011 itself.
        Dim src = File.ReadAllText(Path.Combine(RepoRoot, "011_part", "src", "UserCode.vb"))
        ' The groups capture the handler name, the Syscmd group, the command with optional
        ' brackets, and its arguments; only a Sub whose body is a single Syscmd call, with no
        ' parentheses inside the arguments, matches.
        Dim forwarding = Regex.Matches(src, "Sub (\w+)\(ByVal e As Foxtable\.\w+EventArgs\)\s*Syscmd\.(\w+)\.(\[?\w+\]?)\(([^)]*)\)\s*End Sub")
        ' A floor on the count keeps the test from passing when the pattern stops matching the
        ' source.
        Assert.True(forwarding.Count > 260)
        Dim all As New List(Of RibbonItem)
        ' walk is declared first as Nothing so the lambda can call itself for nested children.
        Dim walk As Action(Of RibbonItem) = Nothing
        walk = Sub(i)
                   all.Add(i)
                   For Each c In i.Children
                       walk(c)
                   Next
               End Sub
        ' Ribbon tabs and context menus are both walked, so all holds items at every depth.
        For Each t In Foxtable.OO_00oOO._ribbonTabs.Tabs.Concat(Foxtable.OO_00oOO._contextMenus.Menus)
            walk(t)
        Next
        For Each m As Match In forwarding
            ' @Click reads the Click attribute of the item's definition; Single fails if no item,
            ' or more than one, names the handler.
            Dim item = all.Single(Function(i) i.Def.@Click = "011_part." & m.Groups(1).Value)
            ' The log length is taken before the click, so Syscmd.Log(n) is the first entry the
            ' click adds; a handler calling Syscmd.Row.[Delete]() must log an entry starting with
            ' "Row.Delete(".
            Dim n = Syscmd.Log.Count
            item.PerformClick()
            Assert.True(Syscmd.Log.Count > n, m.Groups(1).Value)
            Assert.StartsWith(m.Groups(2).Value & "." & m.Groups(3).Value.Trim("["c, "]"c) & "(", Syscmd.Log(n))
        Next
    End Sub

    <Fact>
    Public Sub RowsAddedInsertedAndDeletedFromTheRibbon()
        OpenProject(data:=ShopData)
        Dim t = SelectCells(Tables("采购订单"), 0, "SKU")
        ' The new row takes the table's defaults: supplier 阿里巴巴 and a delivery date three days
        ' after today.
        Ribbon("RowAddNew2").PerformClick()
        Assert.Equal(4, t.Count)
        Assert.Equal("阿里巴巴", t.Current("供应商"))
        Assert.Equal(Date.Today.AddDays(3), t.Current("交货日期"))
        ' Deleting removes the current row, bringing the count back to 3, and logs the host
        ' command.
        Ribbon("RowDelete").PerformClick()
        Assert.Equal(3, t.Count)
        Assert.Contains("Row.Delete()", Syscmd.Log)
        ' Insert puts a row with the table's defaults before the current one, and the grid shows it there.
        SelectCells(t, 1, "SKU")
        Ribbon("RowInsert").Base.PerformClick()
        Assert.Equal(1, t.Grid.CurrentCell.RowIndex)
        ' The inserted row, with an empty 采购单号, sits at index 1 between PO-1 and PO-2.
        Assert.Equal({"PO-1", "", "PO-2", "PO-3"}, t.Rows.Select(Function(r) CStr(r("采购单号"))))
        Assert.Equal("阿里巴巴", t.Current("供应商"))
    End Sub

    <Fact>
    Public Sub ContextMenusFollowEditStateAndColumns()
        OpenProject(data:=ShopData)
        Dim t = SelectCells(Tables("采购订单"), 0, "SKU")
        Dim row = ContextMenus.Items("Row"), range = ContextMenus.Items("Range"), cell = ContextMenus.Items("Cell")
        ' Opening runs each menu's opening handler, which sets item visibility for the current
        ' table.
        row.Opening()
        range.Opening()
        cell.Opening()
        Assert.True(row.Items("Insert").Visible)
        Assert.False(row.Items("delete").Visible)
        Assert.True(range.Items("SerialFill").Visible)
        ' Items of another application's tables stay hidden.
        Assert.False(cell.Items("lcywbill").Visible)
        Assert.False(cell.Items("openmate").Visible)
        ' A locked table hides the editing items.
        Ribbon("TableToggleLock").PerformClick()
        Assert.False(t.AllowEdit)
        row.Opening()
        range.Opening()
        Assert.False(row.Items("Insert").Visible)
        Assert.False(range.Items("RepeatFill1").Visible)
        ' A second toggle unlocks the table again.
        Ribbon("TableToggleLock").PerformClick()
        Assert.True(t.AllowEdit)
    End Sub

    ''' <summary>A right click inside a cell's (or row header's) rectangle.</summary>
    Private Shared Sub RightClick(g As DataGridView, at As Drawing.Rectangle)
        ' The click lands 5 pixels inside the rectangle's top-left corner, clear of the cell
        ' border.
        Click(g, New Point(at.X + 5, at.Y + 5), MouseButtons.Right)
    End Sub

    <Fact>
    Public Sub RightClickOnACellShowsTheCellMenuWhoseItemsRunTheirCommands()
        OpenProject(data:=ShopData)
        Dim t = SelectCells(Tables("采购订单"), 0, "SKU"), g = t.Grid
        Dim cell = ContextMenus.Items("Cell"), menu = CType(cell.Base, ToolStripMenuItem).DropDown
        ' openmate is forced visible so the test can see the opening handler hide it again.
        cell.Items("openmate").Visible = True
        RightClick(g, g.GetCellDisplayRectangle(g.CurrentCell.ColumnIndex, 1, False))
        ' Its opening handler ran first; the menu shows and paints, and a click on an item runs its command.
        Assert.False(cell.Items("openmate").Visible)
        Assert.True(menu.Visible)
        ' The right click also moves the current row to the clicked row 1.
        Assert.Equal(1, t.Position)
        ' Drawing the menu to a bitmap makes it paint, so its paint code runs.
        menu.DrawToBitmap(New Bitmap(menu.Width, menu.Height), New Drawing.Rectangle(0, 0, menu.Width, menu.Height))
        cell.Items("CellMenuUnFilter").Base.PerformClick()
        Assert.Equal("Filter.UnFilter()", Syscmd.Log.Last())
        Assert.False(menu.Visible)
    End Sub

    <Fact>
    Public Sub RightClickOnARowHeaderOrInsideASelection()
        OpenProject(data:=ShopData)
        Dim t = SelectCells(Tables("采购订单"), 0, "SKU"), g = t.Grid
        ' A row header shows the Row menu, for that row.
        RightClick(g, g.GetCellDisplayRectangle(-1, 2, False))
        Assert.Equal(2, t.Position)
        Dim row = CType(ContextMenus.Items("Row").Base, ToolStripMenuItem).DropDown
        Assert.True(row.Visible)
        row.Close()
        ' Shift+Right selects a block; a right click inside it keeps it and shows the Range menu, with no edit.
        GetType(DataGridView).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {New KeyEventArgs(Keys.Right Or Keys.Shift)})
        Assert.Equal(2, g.SelectedCells.Count)
        ' The right click lands on row 2, inside the two-cell selection.
        RightClick(g, g.GetCellDisplayRectangle(g.CurrentCell.ColumnIndex, 2, False))
        Assert.Equal(2, g.SelectedCells.Count)
        Assert.False(g.IsCurrentCellInEditMode)
        Dim range = CType(ContextMenus.Items("Range").Base, ToolStripMenuItem).DropDown
        Assert.True(range.Visible)
        range.Close()
    End Sub

    <Fact>
    Public Sub FilterMenusFollowTheColumnAndCell()
        OpenProject(data:=ShopData)
        Dim menu = Ribbon("FilterByValue"), ctx = ContextMenus.Items("Cell").Items("Filter")
        SelectCells(Tables("采购订单"), 0, "单价")
        ' The opening handlers rebuild item texts from the current column's type and value; 单价 in
        ' row 0 is 3, hence "小于 3".
        menu.Opening()
        ctx.Opening()
        Assert.Equal("小于 3", menu.Items("Less").Text)
        Assert.Equal("数值筛选", ctx.Items("ValueFilter").Text)
        Assert.False(ctx.Items("Period").Visible)
        SelectCells(Tables("采购订单"), 0, "交货日期")
        menu.Opening()
        Assert.Equal("早于 " & Tables("采购订单").Text, menu.Items("Less").Text)
        Assert.True(menu.Items("Period").Visible)
        ' A date column shows the Period items but hides the Hour item.
        Assert.False(menu.Items("SamePeriod").Items("Hour").Visible)
        SelectCells(Tables("采购订单"), 0, "供应商")
        ctx.Opening()
        ' A text column quotes the cell value in Equal and hides Less.
        Assert.Equal("等于 ""义乌""", ctx.Items("Equal").Text)
        Assert.False(ctx.Items("Less").Visible)
        Assert.True(ctx.Items("StringFilter").Visible)
        Dim dialog = Ribbon("FilterDialog")
        SelectCells(Tables("采购订单"), 0, "交货日期")
        dialog.Opening()
        ' The dialog menu shows "..." in place of a value.
        Assert.Equal("早于...", dialog.Items("Less").Text)
        ' The state filter menu marks the table's state.
        Dim state = Ribbon("StateFilter")
        state.Opening()
        ' An untouched table has Default pressed.
        Assert.True(CType(state.Items("Default"), ToggleButton).Pressed)
        Assert.False(CType(state.Items("Added"), ToggleButton).Pressed)
    End Sub

    <Fact>
    Public Sub FilterMenusOnATableWithNoRows()
        OpenProject(data:=ShopData)
        MainGrid(Tables("库存台账"))
        ' The grid keeps a current column, 单据日期, and the handlers take their branch for no current row.
        Dim byValue = Ribbon("FilterByValue"), dialog = Ribbon("FilterDialog")
        ' The parent Filter drop-down is opened first, so the nested drop-downs can open and raise
        ' their opening events.
        CType(Ribbon("Filter").Base, ToolStripMenuItem).ShowDropDown()
        CType(byValue.Base, ToolStripMenuItem).ShowDropDown()
        ' With no current row, Equal is hidden while the date items stay.
        Assert.False(byValue.Items("Equal").Visible)
        Assert.True(byValue.Items("Period").Visible)
        Assert.Equal("日期筛选", byValue.Items("ValueFilter").Text)
        CType(byValue.Base, ToolStripMenuItem).HideDropDown()
        CType(dialog.Base, ToolStripMenuItem).ShowDropDown()
        Assert.Equal("早于...", dialog.Items("Less").Text)
        CType(Ribbon("Filter").Base, ToolStripMenuItem).HideDropDown()
    End Sub

    <Fact>
    Public Sub StateFilterShowsTheRowsInThatState()
        OpenProject(data:=ShopData)
        Dim t = SelectCells(Tables("采购订单"), 0, "SKU"), state = Ribbon("StateFilter"), tab = CType(Ribbon("Filter").Base, ToolStripMenuItem)
        ' One row is deleted (PO-1), one modified (row 0, now PO-2) and one added, giving one row
        ' in each state.
        Ribbon("RowDelete").PerformClick()
        t.Rows(0)("数量") = 7
        Ribbon("RowAddNew2").PerformClick()
        tab.ShowDropDown()
        ' Clicking a toggle, then opening and closing the state menu, lets its opening handler
        ' refresh the Pressed marks; the shown numbers are then joined with commas.
        Dim shown = Function(s As String)
                        state.Items(s).Base.PerformClick()
                        CType(state.Base, ToolStripMenuItem).ShowDropDown()
                        CType(state.Base, ToolStripMenuItem).HideDropDown()
                        Assert.True(CType(state.Items(s), ToggleButton).Pressed)
                        Return String.Join(",", t.Rows.Select(Function(r) CStr(r("采购单号"))))
                    End Function
        Assert.Equal("PO-2", shown("Modified"))
        Assert.False(CType(state.Items("Default"), ToggleButton).Pressed)
        ' The added row's 采购单号 is empty, so one such row joins to "".
        Assert.Equal("", shown("Added"))
        Assert.Equal("PO-3", shown("UnChanged"))
        ' Original shows the rows as loaded, the deleted one too; the status bar totals their numbers.
        Assert.Equal("PO-1,PO-2,PO-3", shown("Original"))
        SelectCells(t, 0, "数量", 2, "数量")
        Foxtable.Host.Idle()
        Assert.Contains("累计:10 ", RibbonMenu.StatusBar.Message3)
        ' Default shows PO-2, PO-3 and the empty added row, hence the trailing comma.
        Assert.Equal("PO-2,PO-3,", shown("Default"))
        tab.HideDropDown()
    End Sub

    <Fact>
    Public Sub StatusBarTotalsOfSelectedNumbers()
        OpenProject(data:=ShopData)
        SelectCells(Tables("采购订单"), 0, "数量", 2, "数量")
        ' Pump lets the selection change set SysUpdateAggregate, and Host.Idle then writes the
        ' totals.
        Pump()
        Assert.True(CBool(Vars("SysUpdateAggregate")))
        Foxtable.Host.Idle()
        ' Three cells summing 10 give an average of 10/3 = 3.33333333333333.
        Assert.Equal("计数:3 累计:10 平均:3.33333333333333 ", RibbonMenu.StatusBar.Message3)
        Ribbon("Std").PerformClick()
        CType(Ribbon("Max"), RibbonMenu.CheckBox).Checked = True
        Foxtable.Host.Idle()
        ' The quantities are 5, 3 and 2, so the maximum is 5 and the sample standard deviation is
        ' √(7/3) ≈ 1.5275.
        Assert.Contains("最大:5 ", RibbonMenu.StatusBar.Message3)
        Assert.Contains("标准差:1.52752523165195", RibbonMenu.StatusBar.Message3)
        ' A single cell shows no totals; a changed value refreshes them on the next tick.
        SelectCells(Tables("采购订单"), 1, "数量")
        ' A single selected cell clears the message at once, without an idle tick.
        Assert.Equal("", RibbonMenu.StatusBar.Message3)
        SelectCells(Tables("采购订单"), 0, "数量", 2, "数量")
        Foxtable.Host.Idle()
        ' Changing row 0 from 5 to 9 raises the sum to 14 on the next idle tick.
        Tables("采购订单").Rows(0)("数量") = 9
        Foxtable.Host.Idle()
        Assert.Contains("累计:14 ", RibbonMenu.StatusBar.Message3)
        ' Message3 is shown in the fourth item of the main window's status strip.
        Assert.Equal(RibbonMenu.StatusBar.Message3, CType(BaseMainForm, Foxtable.MainWindow).Controls.OfType(Of StatusStrip).First().Items(3).Text)
        ' Turning the totals off stops them.
        Ribbon("Aggregate").Items("Aggregate").PerformClick()
        SelectCells(Tables("采购订单"), 0, "数量", 2, "数量")
        ' Totals are now off, so Idle leaves this placeholder untouched.
        RibbonMenu.StatusBar.Message3 = "-"
        Foxtable.Host.Idle()
        Assert.Equal("-", RibbonMenu.StatusBar.Message3)
    End Sub

    <Fact>
    Public Sub TableAndColumnToggles()
        OpenProject(data:=ShopData)
        Dim t = SelectCells(Tables("采购订单"), 0, "单价")
        Ribbon("TableListMode").PerformClick()
        ' List mode also flags the table's settings for saving.
        Assert.True(t.ListMode)
        Assert.True(t.NeedSaveSetting)
        Ribbon("ColumnToggleLock").PerformClick()
        Assert.False(t.DataTable.DataCols("单价").AllowEdit)
        ' A locked column refuses BeginEdit.
        Assert.False(t.Grid.BeginEdit(False))
        Ribbon("ColumnToggleLock").PerformClick()
        Assert.True(t.DataTable.DataCols("单价").AllowEdit)
        ' Re-raising DataColChanged for 单价 recomputes every loaded row's amount.
        Sql("UPDATE 采购订单 SET 金额 = 0")
        DataTables("采购订单").Load()
        SelectCells(t, 0, "单价")
        Ribbon("ColumnRecompute").PerformClick()
        Assert.Equal({15.0, 40.0, 9.0}, DataTables("采购订单").DataRows.Select(Function(r) CDbl(r("金额"))))
        Ribbon("ProjectPauseTimers").PerformClick()
        Assert.True(MyTimers.Pause)
    End Sub

    <Fact>
    Public Sub VersionCodingSchemeAndHelp()
        ' No data is loaded, since these items only open forms or send host commands.
        OpenProject()
        Ribbon("ProjectSoftwareVersion").PerformClick()
        Dim f = Forms("update")
        Assert.True(f.Opened)
        Assert.Equal("软件版本", f.Text)
        Assert.False(f.Strips("menu").Visible)
        ' The version form opens on its first tab with its menu strip hidden.
        Assert.Equal(0, f.Controls("TabControl1").SelectedIndex)
        Ribbon("ProjectCodingScheme").PerformClick()
        Assert.True(Forms("编码方案").Opened)
        Ribbon("ProjectHelp").PerformClick()
        ' Help is sent as a host command, seen through Syscmd.Log.
        Assert.Contains("ShowAppWindow(""让OZON开店更轻松"", 2)", Syscmd.Log)
    End Sub
End Class

Imports Xunit

''' <summary>The grids under a user's keys and mouse: the add-row line, emptied cells, the picker by keyboard.</summary>
Public Class GridInputTests

    <Fact>
    Public Sub AddRowLineAddsOneRowPerEntry()
        OpenProject()
        Dim t = Tables("库存台账")
        Dim g = MainGrid(t)
        ' An entry on the add-row line of an empty table, then of a table holding one row: one row each.
        For n = 1 To 2
            Click(g, g.NewRowIndex, "单据类型")
            Type(g, "i")
            Type(g.EditingControl, "n" & n)
            Press(g.EditingControl, Keys.Enter)
            Assert.Equal(n, t.Count)
            Assert.Equal(n + 1, g.Rows.Count)
            Assert.Equal("in" & n, t.Rows(n - 1)("单据类型"))
        Next
        DataTables("库存台账").Save()
        Assert.Equal(2L, Sql("SELECT count(*) FROM 库存台账"))
        ' A key that StartEdit refuses on the add-row line leaves no row.
        t = Tables("采购订单")
        g = MainGrid(t)
        Click(g, g.NewRowIndex, "数量")
        Type(g, "5")
        Assert.Equal(0, t.Count)
        ' On an empty table, the row that 行 > AddNew adds shows, with the table's defaults.
        MenuClick("行", "AddNew")
        Assert.Equal(2, g.Rows.Count)
        Assert.Equal("阿里巴巴", g.Rows(0).Cells(g.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.DataPropertyName = "供应商").Index).Value)
        ' Each refused key is told once.
        Click(g, 0, "数量")
        Type(g, "5")
        Assert.Equal(2, Messages.Where(Function(m) m = "请先输入商品编码后再试!").Count())
    End Sub

    <Fact>
    Public Sub EmptiedCellsStoreNull()
        OpenProject()
        Dim t = Tables("库存台账")
        Dim r = t.AddNew()
        r("单据类型") = "盘点"
        r("入库数量") = 5
        Dim g = MainGrid(t)
        For Each col In {"入库数量", "单据类型"}
            Click(g, r.Index, col)
            Press(g, Keys.F2)
            Press(g.EditingControl, Keys.Back, ChrW(8))
            Press(g.EditingControl, Keys.Enter)
            Assert.False(g.IsCurrentCellInEditMode)
            Assert.True(r.IsNull(col), col)
        Next
        ' An empty quantity counts as 0 in the balance.
        Assert.Equal(0.0, r("结存数量"))
    End Sub

    <Fact>
    Public Sub PickerByKeyboard()
        OpenProject(data:=ShopData)
        Dim t = Tables("采购订单")
        Dim g = MainGrid(t)
        Dim list = Tables("skucz_Table1")
        ' A key in a filled SKU cell opens the picker with that key's text; Enter picks, and the chain fills.
        Click(g, 0, "SKU")
        Type(g, "b")
        Assert.Equal("b", g.DropBox.Text)
        Assert.Equal("B-2", list.Current("商品编码"))
        Press(g.DropBox, Keys.Enter)
        Assert.False(Forms("skucz").Opened)
        Assert.Equal({"B-2", "台灯", "20", "100"}, {"SKU", "商品名称", "单价", "金额"}.Select(Function(c) CStr(t.Rows(0)(c))))
        ' In the add-row line the key adds the row, with its defaults; the list keeps its 状态 column.
        Click(g, g.NewRowIndex, "SKU")
        Type(g, "l")
        Assert.Equal(4, t.Count)
        Assert.Equal("阿里巴巴", t.Rows(3)("供应商"))
        Assert.Equal("l", g.DropBox.Text)
        Assert.True(list.Cols.Contains("状态"))
        Assert.Equal(2, list.Count)
        Press(g.DropBox, Keys.Enter)
        Assert.Equal({"A-1", "马克杯", "3", "3"}, {"SKU", "商品名称", "单价", "金额"}.Select(Function(c) CStr(t.Rows(3)(c))))
        Assert.Equal(4, t.Count)
    End Sub
End Class

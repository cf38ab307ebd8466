Imports Xunit

''' <summary>The product picker skucz, dropped down from a SKU cell of 采购订单, 盘点单 and the MRP table.</summary>
Public Class PickerTests

    ''' <summary>Types a character into a cell, as a user does: a click on the cell, then the key.</summary>
    Private Shared Sub TypeInto(t As Table, row As Integer, col As String, ch As Char)
        t.Grid.FindForm().Show()
        Click(t.Grid, row, col)
        Type(t.Grid, ch)
    End Sub

    Private Shared Function Picker() As Foxtable.WinForm.Form
        Return Forms("skucz")
    End Function

    <Fact>
    Public Sub PickOneProductIntoAPurchaseOrder()
        OpenProject(data:=ShopData)
        Dim t = Tables("ozon_Table7")
        Forms("ozon").Controls("TabControl2").SelectedIndex = 2
        Dim r = t.AddNew()
        TypeInto(t, r.Index, "SKU", "m"c)
        Assert.True(t.Cols("SKU").DroppedDown)
        Assert.True(Picker().Opened)
        Assert.Equal("ozon_Table7", Picker().Controls("TextBox2").Value)
        Dim list = Tables("skucz_Table1")
        Assert.Equal(1, list.Count)
        Assert.Equal("A-1", list.Current("商品编码"))
        ' Typing refilters; Down moves in the list instead of the sheet; Enter picks.
        Dim box = t.Grid.DropBox
        box.Text = ""
        Assert.Equal(2, list.Count)
        Press(box, Keys.Down)
        Assert.Equal(1, list.Position)
        Press(box, Keys.Enter)
        Assert.False(Picker().Opened)
        Assert.Equal("B-2", r("SKU"))
        Assert.Equal("台灯", r("商品名称"))
        Assert.Equal(20.0, r("单价"))
    End Sub

    <Fact>
    Public Sub PickSeveralProductsIntoBlankRows()
        OpenProject(data:=ShopData)
        Dim t = Tables("盘点单")
        MainGrid(t)
        Dim blank = t.AddNew()
        TypeInto(t, blank.Index, "SKU", "e"c)
        Assert.Equal("盘点单", Picker().Controls("TextBox2").Value)
        Dim check As Foxtable.WinForm.CheckBox = Picker().Controls("CheckBox1")
        check.Checked = True
        Dim list = Tables("skucz_Table1")
        Assert.True(list.ShowCheckBox)
        ' The search box lists every active product; both are checked.
        Picker().Controls("TextBox1").Value = Nothing
        Picker().Controls("查询").PerformClick()
        Assert.Equal(2, list.Count)
        For i = 0 To 1
            OzonFormTests.ClickCell(list, i, "✓")
        Next
        Assert.Equal(2, list.GetCheckedRows().Count)
        Picker().Controls("确定").PerformClick()
        ' One blank row was there; one more is added, and each gets a product with its details.
        Assert.Equal(4, t.Count)
        Dim added = t.Rows(3)
        Assert.Equal({"A-1", "B-2"}, {CStr(blank("SKU")), CStr(added("SKU"))}.OrderBy(Function(x) x))
        Assert.Equal(If(blank("SKU") = "A-1", 11.0, 2.0), blank("账面数量"))
        Assert.Equal("未调整", added("状态"))
        Assert.False(Picker().Opened)
        Assert.False(check.Checked)
    End Sub

    <Fact>
    Public Sub CategoryTreeAndMrpTable()
        OpenProject(data:=ShopData)
        Dim mrp = Tables("ozon_Table6")
        Forms("ozon").Controls("TabControl2").SelectedIndex = 1
        Forms("ozon").Strips("menu").Items("Menu_mrp").PerformClick()
        TypeInto(mrp, 1, "商品编码", "x"c)
        Assert.True(Picker().Opened)
        ' A category click lists that category's active products.
        Dim tree As Foxtable.WinForm.TreeView = Picker().Controls("TreeView1")
        Dim node = CType(tree.Base, TreeView).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = "厨房")
        Click(tree.Base, New Point(node.Bounds.X + 2, node.Bounds.Y + 2))
        Dim list = Tables("skucz_Table1")
        Assert.Equal(1, list.Count)
        Assert.Equal("马克杯", list.Current("商品名称"))
        Picker().Controls("取消").PerformClick()
        Assert.False(Picker().Opened)
        Assert.False(mrp.Cols("商品编码").DroppedDown)
        ' A row click of the MRP table shows its picture box, MRP row and quantities.
        OzonFormTests.ClickCell(mrp, 0, "商品名称")
        Assert.Equal(mrp.Rows(0)("商品编码"), Tables("ozon_Table3").Rows(0)("sku"))
        Assert.Equal(mrp.Rows(0)("规格型号"), Forms("ozon").Controls("txt规格型号").Value)
    End Sub
End Class

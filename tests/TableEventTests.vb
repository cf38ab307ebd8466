Imports System.IO
Imports Xunit

''' <summary>The data tables' own rules, through data events and the main window's grids.</summary>
Public Class TableEventTests

    ''' <summary>Types a value into a cell of a main table's grid, as a user would; False when the edit is refused.</summary>
    Private Shared Function EditCell(t As Table, row As Integer, col As String, text As String) As Boolean
        Dim g = MainGrid(t)
        Dim c = g.Columns.Cast(Of DataGridViewColumn).FirstOrDefault(Function(x) String.Equals(x.DataPropertyName, col, StringComparison.OrdinalIgnoreCase))
        If c Is Nothing Then Throw New Exception(t.Name & " cols: " & String.Join(",", g.Columns.Cast(Of DataGridViewColumn).Select(Function(x) x.Name & "/" & x.DataPropertyName)))
        g.CurrentCell = g.Rows(row).Cells(c.Index)
        If Not g.BeginEdit(False) Then Return False
        g.EditingControl.Text = text
        g.EndEdit()
        Pump()
        Return True
    End Function

    ''' <summary>The entries of a grid's open drop-down list.</summary>
    Private Shared Function ListItems(g As DataGridView) As IEnumerable(Of String)
        Return g.Controls.OfType(Of ListBox).Single().Items.Cast(Of String)
    End Function

    Private Shared Sub Product(sku As String, name As String)
        Sql("INSERT INTO 商品档案 (SKU, 商品名称, 规格型号, 单位, 状态) VALUES (@p0, @p1, @p2, '个', '使用中')", sku, name, "规格-" & name)
    End Sub

    <Fact>
    Public Sub PurchaseOrderRules()
        OpenProject()
        Product("P'1", "杯子")
        Sql("INSERT INTO 采购订单 (SKU, 单价, 数量, 供应商) VALUES ('P''1', 3, 1, '义乌')")
        Sql("INSERT INTO 采购订单 (SKU, 单价, 数量, 供应商) VALUES ('P''1', 4.5, 1, '义乌')")
        DataTables("采购订单").Load()
        Dim t = Tables("采购订单")
        Dim r = t.AddNew()
        Assert.Equal(Date.Today, r("采购日期"))
        Assert.Equal(Date.Today.AddDays(3), r("交货日期"))
        Assert.Equal("未入库", r("订单状态"))
        Assert.Equal(1.0, r("数量"))
        Assert.Equal("阿里巴巴", r("供应商"))
        Dim i = r.Index

        ' Other columns stay locked while the SKU is empty.
        Assert.False(EditCell(t, i, "数量", "2"))
        Assert.Contains("请先输入商品编码后再试!", Messages)

        ' A SKU brings the newest order's price and the product's fields; the price gives the amount.
        Assert.True(EditCell(t, i, "SKU", "P'1"))
        Assert.Equal(4.5, r("单价"))
        Assert.Equal("杯子", r("商品名称"))
        Assert.Equal("个", r("单位"))
        Assert.Equal(4.5, r("金额"))
        EditCell(t, i, "数量", "4")
        Assert.Equal(18.0, r("金额"))
        ' Editing the amount gives the price back.
        EditCell(t, i, "金额", "20")
        Assert.Equal(5.0, r("单价"))
        Assert.Equal(20.0, r("金额"))

        ' Drop-down lists of 订单状态 and 供应商.
        t.Grid.CurrentCell = t.Grid.Rows(i).Cells(t.Grid.Columns.Cast(Of DataGridViewColumn).First(Function(x) x.DataPropertyName = "订单状态").Index)
        t.Grid.BeginEdit(False)
        Assert.Equal({"未入库", "已入库", "已作废"}, ListItems(t.Grid))
        t.Grid.EndEdit()
        t.Save()
        t.Grid.CurrentCell = t.Grid.Rows(i).Cells(t.Grid.Columns.Cast(Of DataGridViewColumn).First(Function(x) x.DataPropertyName = "供应商").Index)
        t.Grid.BeginEdit(False)
        Assert.Equal({"义乌", "阿里巴巴"}, ListItems(t.Grid))
        t.Grid.EndEdit()
    End Sub

    <Fact>
    Public Sub UnknownSkuKeepsPurchaseFields()
        OpenProject()
        Dim r = DataTables("采购订单").AddNew()
        r("单价") = 2
        r("SKU") = "无此商品"
        Assert.Equal(2.0, r("单价"))
        Assert.True(r.IsNull("商品名称"))
        Assert.Equal(2.0, r("金额"))
    End Sub

    <Fact>
    Public Sub StockCountRules()
        Dim dir = OpenProject()
        Product("C'1", "盘子")
        Sql("INSERT INTO 采购订单 (SKU, 单价) VALUES ('C''1', 2)")
        Sql("INSERT INTO 采购订单 (SKU, 单价) VALUES ('C''1', 3)")
        Sql("INSERT INTO 出入库记录 (SKU, 入库数量) VALUES ('C''1', 10)")
        Sql("INSERT INTO 出入库记录 (SKU, 出库数量) VALUES ('C''1', 3)")
        Dim r = DataTables("盘点单").AddNew()
        Assert.Equal(Date.Today, r("盘点日期"))
        Assert.Equal("未调整", r("状态"))

        r("SKU") = "C'1"
        Assert.Equal(3.0, r("单价"))
        Assert.Equal(7.0, r("账面数量"))
        Assert.Equal("盘子", r("商品名称"))
        Assert.Equal("个", r("单位"))
        r("盘点数量") = 5
        Assert.Equal(-2.0, r("盈亏数量"))
        Assert.Equal(-6.0, r("金额"))

        ' An unknown SKU finds no stock: the book quantity falls back to 0 and the price stays.
        r("SKU") = "无此商品"
        Assert.Equal(0.0, r("账面数量"))
        Assert.Equal(3.0, r("单价"))

        ' Clearing the SKU fails its first step: the failure is logged and the edit stands.
        r("SKU") = Nothing
        Assert.True(r.IsNull("SKU"))
        Dim log = File.ReadAllText(dir & "logtxt\盘点单_错误.txt")
        Assert.Contains("列=SKU  阶段=读料号", log)
    End Sub

    <Fact>
    Public Sub StockMovementRules()
        OpenProject()
        Product("M-1", "碗")
        Sql("INSERT INTO 采购订单 (SKU, 单价) VALUES ('M-1', 2.5)")
        Dim t = Tables("出入库记录")
        ' A row typed into the grid's last line starts with price 0.
        Assert.True(EditCell(t, 0, "备注", "新行"))
        Dim r = t.Rows(0)
        Assert.Equal(0.0, r("单价"))
        Assert.False(r.IsNull("单价"))

        r("SKU") = "M-1"
        Assert.Equal("碗", r("商品名称"))
        Assert.Equal(2.5, r("单价"))
        ' With neither quantity the amount is left alone.
        Assert.True(r.IsNull("金额"))
        r("出库数量") = 4
        r("单价") = 3
        Assert.Equal(12.0, r("金额"))
        ' A changed quantity recomputes it, the in-quantity winning; an amount typed by hand stays.
        r("出库数量") = 2
        Assert.Equal(6.0, r("金额"))
        r("入库数量") = 5
        Assert.Equal(15.0, r("金额"))
        r("金额") = 1
        Assert.Equal(1.0, r("金额"))
    End Sub

    <Fact>
    Public Sub LedgerRunningBalance()
        OpenProject()
        Product("L-1", "壶")
        Dim dt = DataTables("库存台账")
        Dim a = dt.AddNew(), b = dt.AddNew(), c = dt.AddNew()
        a("入库数量") = 10
        b("出库数量") = 3
        c("入库数量") = 5
        Assert.Equal({10.0, 7.0, 12.0}, {a("结存数量"), b("结存数量"), c("结存数量")})
        ' A change rewrites the balance from its row on; a null quantity counts as 0.
        a("结存数量") = 99
        b("出库数量") = Nothing
        Assert.Equal({99.0, 10.0, 15.0}, {a("结存数量"), b("结存数量"), c("结存数量")})

        c("SKU") = "L-1"
        Assert.Equal("壶", c("商品名称"))
        Assert.Equal("规格-壶", c("规格型号"))
    End Sub

    <Fact>
    Public Sub OrderPictureAndStatusStyle()
        Dim dir = OpenProject()
        Dim dt = DataTables("OZON订单")
        Dim a = dt.AddNew(), b = dt.AddNew()
        a("SKU") = "X-1"
        b("SKU") = "X-2"
        Assert.Equal("X-1.jpg", a("图片"))
        a("订单状态") = "等待备货"
        ' Only X-1 has a picture: a red one, wider than the cell.
        Directory.CreateDirectory(dir & "photos")
        Using bmp As New Bitmap(200, 50)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            bmp.Save(dir & "photos/X-1.jpg", Imaging.ImageFormat.Jpeg)
        End Using

        Dim t = Tables("OZON订单")
        Dim grid = MainGrid(t)
        For Each row As DataGridViewRow In grid.Rows
            row.Height = 40
        Next
        Dim pic = grid.Columns.Cast(Of DataGridViewColumn).First(Function(x) x.DataPropertyName = "图片")
        Dim st = grid.Columns.Cast(Of DataGridViewColumn).First(Function(x) x.DataPropertyName = "订单状态")
        For Each c As DataGridViewColumn In grid.Columns
            c.Visible = c Is pic OrElse c Is st
        Next
        pic.Width = 100
        Using shot As New Bitmap(grid.Width, grid.Height)
            grid.DrawToBitmap(shot, New Rectangle(0, 0, grid.Width, grid.Height))
            Dim pa = grid.GetCellDisplayRectangle(pic.Index, 0, False)
            Dim pb = grid.GetCellDisplayRectangle(pic.Index, 1, False)
            Dim sa = grid.GetCellDisplayRectangle(st.Index, 0, False)
            Dim center = shot.GetPixel(pa.X + pa.Width \ 2, pa.Y + pa.Height \ 2)
            Assert.True(center.R > 200 AndAlso center.G < 60, center.ToString())
            ' The picture keeps its shape: 4:1 in a 100-wide cell leaves the top rows blank.
            Assert.NotEqual(center, shot.GetPixel(pa.X + pa.Width \ 2, pa.Y + 6))
            Dim none = shot.GetPixel(pb.X + pb.Width \ 2, pb.Y + pb.Height \ 2)
            Assert.False(none.R > 200 AndAlso none.G < 60)
            Assert.Equal(Color.FromArgb(255, 236, 179).ToArgb(), shot.GetPixel(sa.X + sa.Width - 3, sa.Y + sa.Height - 3).ToArgb())
        End Using
    End Sub
End Class

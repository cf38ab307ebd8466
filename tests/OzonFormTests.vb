Imports System.IO
Imports Xunit

''' <summary>The main form ozon, its query bar, tabs, tree, panes and detail tables.</summary>
Public Class OzonFormTests

    Private Shared Function Ozon() As Foxtable.WinForm.Form
        Return Forms("ozon")
    End Function

    Private Shared Function Ctl(name As String) As Object
        Return Ozon().Controls(name)
    End Function

    Private Shared Sub Query()
        Ctl("Btn_cx").PerformClick()
    End Sub

    ''' <summary>A click on a cell of a form table's grid, as the user's mouse makes it.</summary>
    Friend Shared Sub ClickCell(t As Table, row As Integer, col As String)
        ' Matches the column by its bound field name ignoring case, or else by its exact Name;
        ' First throws when neither matches, so a wrong column name fails the test at once.
        Dim g = t.Grid
        Dim c = g.Columns.Cast(Of DataGridViewColumn).First(Function(x) String.Equals(x.DataPropertyName, col, StringComparison.OrdinalIgnoreCase) OrElse x.Name = col)
        ' Setting CurrentCell before raising the click makes the clicked row current, so a handler
        ' that reads the table's current row sees that row.
        g.CurrentCell = g.Rows(row).Cells(c.Index)
        ' Setting CurrentCell raises no CellClick, and OnCellClick is protected, so it is invoked
        ' by reflection with the same column index and row.
        GetType(DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(g, {New DataGridViewCellEventArgs(c.Index, row)})
    End Sub

    <Fact>
    Public Sub OzonLoads()
        ' The returned project folder ends with a separator, since folder names are appended to it
        ' directly below.
        Dim dir = OpenProject(data:=ShopData)
        Assert.True(Ozon().Opened)
        ' The first query ran: every order, counted.
        Assert.Equal(3, Tables("ozon_Table1").Count)
        ' The count label mirrors the table's Count in the form "共 n 笔".
        Assert.Equal("共 3 笔", Ctl("记录数").Text)
        Assert.Equal(50, Tables("ozon_Table1").DefaultRowHeight)
        ' The MRP table stays empty until an order row is clicked, as the last test does.
        Assert.Equal(0, Tables("ozon_Table3").Count)
        Assert.Equal("商品编码", Tables("ozon_Table6").Cols(0).Name)
        Assert.Equal("配置", Ctl("登录").Text)
        Dim tree As Foxtable.WinForm.TreeView = Ctl("TreeView1")
        ' Only the top-level nodes are compared, in display order, with 全部 first.
        Assert.Equal({"全部", "厨房", "家居", "服装"}, Enumerable.Range(0, tree.Nodes.Count).Select(Function(i) tree.Nodes(i).Text))
        ' Opening the form creates these three folders under the project folder.
        Assert.True(Directory.Exists(dir & "downmd") AndAlso Directory.Exists(dir & "photos") AndAlso Directory.Exists(dir & "logtxt"))
        ' The photos folder becomes the picture column's default folder, which is where the last
        ' test saves A-1.jpg.
        Assert.Equal(dir & "photos", DataTables("OZON订单").DataCols("图片").DefaultFolder)
    End Sub

    <Fact>
    Public Sub OrderTabFiltersByShopStatusDatesAndKeyword()
        OpenProject(data:=ShopData)
        ' One shop leaves two of the three orders.
        Ctl("cmb店铺").Value = "北店"
        Query()
        Assert.Equal(2, Tables("ozon_Table1").Count)
        ' Adding a status narrows the list further, and its first row is checked by its shipment
        ' number.
        Ctl("cmb状态").Value = "等待备货"
        Query()
        Assert.Equal("1000-0001-1", Tables("ozon_Table1").Rows(0)("发货号"))
        Ctl("cmb店铺").Value = "全部店铺"
        Ctl("cmb状态").Value = "全部"
        ' With shop and status back at their "all" values, only the date range filters, and one
        ' order falls inside it.
        Ctl("dtp开始").Value = #12/8/2026#
        Ctl("dtp结束").Value = #12/15/2026#
        Query()
        Assert.Equal(1, Tables("ozon_Table1").Count)
        ' The keyword is searched in names and cities too, a quote included.
        Ctl("Btn_qk").PerformClick()
        ' The clear button leaves the start date empty, so the queries below have no date filter.
        Assert.Null(Ctl("dtp开始").Value)
        ' A Cyrillic fragment matches only the second order.
        Ctl("txt关键字").Value = "Каз"
        Query()
        Assert.Equal("1000-0002-1", Tables("ozon_Table1").Rows(0)("发货号"))
        ' The query still runs with a single quote in the keyword; no order matches and the label
        ' reads zero.
        Ctl("txt关键字").Value = "O'Neil"
        Query()
        Assert.Equal(0, Tables("ozon_Table1").Count)
        Assert.Equal("共 0 笔", Ctl("记录数").Text)
        ' Enter in the keyword box queries too.
        Ctl("txt关键字").Value = "台灯"
        Dim box As Foxtable.WinForm.Control = Ctl("txt关键字")
        ' OnKeyDown is protected, so it is invoked by reflection on the underlying control with
        ' the Return key, querying without the button.
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(box.Base, {New KeyEventArgs(Keys.Return)})
        Assert.Equal(1, Tables("ozon_Table1").Count)
    End Sub

    <Fact>
    Public Sub TabsShowTheirOwnStripAndFilters()
        OpenProject(data:=ShopData)
        Dim menu = Ozon().Strips("menu")
        ' Tab 2 swaps the strip items shown, sets its own default status, relabels the shop
        ' caption and hides the shop box.
        Ctl("TabControl2").SelectedIndex = 2
        Assert.False(menu.Items("Menu_tbdd").Visible)
        Assert.True(menu.Items("Menu_rkok").Visible)
        Assert.Equal("未入库", Ctl("cmb状态").Value)
        Assert.Equal("增加行数", Ctl("店铺标题").Text)
        Assert.False(Ctl("cmb店铺").Visible)
        Ctl("TabControl2").SelectedIndex = 1
        Assert.True(menu.Items("Menu_mrp").Visible)
        Assert.False(Ctl("dtp开始").Visible)
        Ctl("TabControl2").SelectedIndex = 0
        Assert.True(menu.Items("Menu_sx").Visible)
        Assert.False(menu.Items("Menu_xz").Visible)
        Assert.Equal("等待打包", Ctl("cmb状态").Value)
        ' Each tab offers its own statuses.
        Dim cmb As Foxtable.WinForm.ComboBox = Ctl("cmb状态")
        ' A click on a box's arrow drops its list down.
        Dim drop = Sub(c As Foxtable.WinForm.ComboBox)
                       ' The click lands 5 pixels inside the right edge at mid-height, where the
                       ' drop arrow is; ComboList is read only after this drop.
                       Click(c.Base, New Point(c.Width - 5, c.Height \ 2))
                       ' The list is closed again so an open drop-down does not linger into the
                       ' next steps.
                       CType(c.Base, ComboBox).DroppedDown = False
                   End Sub
        drop(cmb)
        Assert.Equal("全部|等待备货|等待打包|已打包|已发运|已签收|已取消|其他", cmb.ComboList)
        ' Tab 3 replaces the status list with its own two values after 全部.
        Ctl("TabControl2").SelectedIndex = 3
        drop(cmb)
        Assert.Equal("全部|未调整|已调整", cmb.ComboList)
        Dim shops As Foxtable.WinForm.ComboBox = Ctl("cmb店铺")
        drop(shops)
        Assert.Equal("全部店铺|北店|南店", shops.ComboList)
    End Sub

    <Fact>
    Public Sub PurchaseCountAndProductTabsQuery()
        OpenProject(data:=ShopData)
        ' Tab 2 queries the purchase orders in ozon_Table7 with its default status, and two show.
        Ctl("TabControl2").SelectedIndex = 2
        Query()
        Assert.Equal(2, Tables("ozon_Table7").Count)
        ' An end date alone narrows them to PO-1.
        Ctl("dtp结束").Value = #12/15/2026#
        Query()
        Assert.Equal("PO-1", Tables("ozon_Table7").Rows(0)("采购单号"))
        ' Filters are cleared before switching tabs, so the end date does not carry over to tab 3.
        Ctl("Btn_qk").PerformClick()
        Ctl("TabControl2").SelectedIndex = 3
        Query()
        Assert.Equal(1, Tables("ozon_Table5").Count)
        ' With status 全部 the keyword searches all products on tab 6.
        Ctl("TabControl2").SelectedIndex = 6
        Ctl("cmb状态").Value = "全部"
        Ctl("txt关键字").Value = "袜"
        Query()
        Assert.Equal("C-3", Tables("ozon_Table10").Rows(0)("SKU"))
        ' The category tree loads and filters products, with the status chosen.
        Ctl("txt关键字").Value = Nothing
        Ctl("cmb状态").Value = "使用中"
        Dim tree As Foxtable.WinForm.TreeView = Ctl("TreeView1")
        Dim nodes = CType(tree.Base, TreeView).Nodes
        ' The click lands 2 pixels inside the third node, 家居, whose one product in use is B-2.
        Click(tree.Base, New Point(nodes(2).Bounds.X + 2, nodes(2).Bounds.Y + 2))
        Assert.Equal(1, Tables("ozon_Table10").Count)
        Assert.Equal("B-2", Tables("ozon_Table10").Rows(0)("SKU"))
        ' The first node, 全部, lists both products in use.
        Click(tree.Base, New Point(nodes(0).Bounds.X + 2, nodes(0).Bounds.Y + 2))
        Assert.Equal(2, Tables("ozon_Table10").Count)
    End Sub

    <Fact>
    Public Sub LedgerAndStockTabs()
        OpenProject(data:=ShopData)
        Ctl("TabControl2").SelectedIndex = 4
        ' The ledger needs a SKU and both dates.
        Query()
        ' Each missing input shows its message, and Messages collects them.
        Assert.Contains("商品编码不可为空!", Messages)
        Ctl("txt关键字").Value = "A-1"
        Query()
        Assert.Contains("日期范围不可为空!", Messages)
        Ctl("dtp开始").Value = #12/1/2026#
        Ctl("dtp结束").Value = #12/31/2026#
        Query()
        Dim t = Tables("ozon_Table8")
        Assert.Equal(3, t.Count)
        Assert.Equal("上期转入", t.Rows(0)("单据类型"))
        ' The carried-in row is dated one day before the start date.
        Assert.Equal(#11/30/2026#, t.Rows(0)("单据日期"))
        ' Running balance: 10 carried in, then 7 after an outflow of 3, then 11 after an inflow of
        ' 4.
        Assert.Equal({10.0, 7.0, 11.0}, Enumerable.Range(0, 3).Select(Function(i) CDbl(t.Rows(i)("结存数量"))))
        ' The query also leaves its three rows in the 库存台账 table.
        Assert.Equal(3, CInt(Sql("SELECT count(*) FROM 库存台账")))
        ' Switching away and back empties it.
        Ctl("TabControl2").SelectedIndex = 5
        Ctl("TabControl2").SelectedIndex = 4
        Assert.Equal(0, t.Count)

        ' With no keyword, tab 5 lists stock for two SKUs; the first, 马克杯, shows the same 11 as
        ' the ledger's last balance.
        Ctl("TabControl2").SelectedIndex = 5
        Ctl("txt关键字").Value = Nothing
        Query()
        Dim stock = Tables("ozon_Table9")
        Assert.Equal(2, stock.Count)
        Assert.Equal(11.0, stock.Rows(0)("结存数量"))
        Assert.Equal("马克杯", stock.Rows(0)("商品名称"))
    End Sub

    <Fact>
    Public Sub PanesToggle()
        OpenProject(data:=ShopData)
        Dim lower As Foxtable.WinForm.SplitContainer = Ctl("SplitContainer5")
        ' The lower panel starts collapsed, and Btn_zk expands it.
        Assert.True(lower.Panel2.Collapsed)
        Ctl("Btn_zk").PerformClick()
        Assert.False(lower.Panel2.Collapsed)
        ' Switching to tab 5 collapses it again, and Btn_zk there only shows a message.
        Ctl("TabControl2").SelectedIndex = 5
        Assert.True(lower.Panel2.Collapsed)
        Ctl("Btn_zk").PerformClick()
        Assert.Contains("只有在主页、订货、盘点三个界面下才可以操作！", Messages)
        Dim tree As Foxtable.WinForm.SplitContainer = Ctl("SplitContainer2")
        Assert.True(Ctl("Btn_cxk").Visible)
        ' Btn_cxk toggles the tree panel, first collapsing it and then expanding it.
        Ctl("Btn_cxk").PerformClick()
        Assert.True(tree.Panel1.Collapsed)
        Ctl("Btn_cxk").PerformClick()
        Assert.False(tree.Panel1.Collapsed)
    End Sub

    <Fact>
    Public Sub OrderClickShowsPictureMrpAndSalesRecords()
        Dim dir = OpenProject(data:=ShopData)
        ' A 20×20 JPEG named after the SKU is saved in photos, so the click below finds a picture
        ' for A-1.
        Using bmp As New Bitmap(20, 20)
            bmp.Save(dir & "photos/A-1.jpg", Imaging.ImageFormat.Jpeg)
        End Using
        Ctl("Btn_zk").PerformClick()
        ' Clicking order row 0 loads its SKU's picture, spec, quantity, MRP row and sales record.
        ClickCell(Tables("ozon_Table1"), 0, "发货号")
        Dim pic As Foxtable.WinForm.PictureBox = Ctl("PictureBox1")
        Assert.Equal(Path.Combine(dir & "photos", "A-1.jpg"), pic.ImageFile)
        Assert.Equal("350ml 红", Ctl("txt规格型号").Value)
        Assert.Equal("2", Ctl("txt数量").Value)
        Dim mrp = Tables("ozon_Table3")
        Assert.Equal(1, mrp.Count)
        ' For this SKU the MRP row holds 11 in stock, 8 in transit on purchase orders and 2 on
        ' orders.
        Assert.Equal(11.0, mrp.Rows(0)("结存数量"))
        Assert.Equal(8.0, mrp.Rows(0)("采购在途"))
        Assert.Equal(2.0, mrp.Rows(0)("订单数量"))
        Dim sales = Tables("ozon_Table2")
        Assert.Equal(1, sales.Count)
        Assert.Equal(3.0, sales.Rows(0)("出库数量"))

        ' The MRP row drills down to open purchase orders or open orders, with a total.
        ClickCell(mrp, 0, "采购在途")
        Dim detail = Tables("ozon_Table4")
        ' Two open purchase order lines make up the 8 in transit.
        Assert.Equal(2, detail.Count)
        ' The grand total line under the rows sums 数量, and follows the rows.
        Dim total = Function() detail.Grid.Totals.Rows(0).Cells(detail.Grid.Columns("数量").Index).Value
        ' Pump lets queued UI work run so the totals row is recalculated before it is read.
        Pump()
        Assert.Equal(8.0, total())
        ' Setting the first line to 1 drops the total from 8 to 4, so that line held 5 and the
        ' other 3.
        detail.Rows(0)("数量") = 1
        Pump()
        Assert.Equal(4.0, total())
        ' Clicking the order quantity cell switches the detail to open orders: one row, with a
        ' total of 2.
        ClickCell(mrp, 0, "订单数量")
        Assert.Equal(1, detail.Count)
        Assert.Equal("1000-0001-1", detail.Rows(0)("发货号"))
        Pump()
        Assert.Equal(2.0, total())
    End Sub
End Class

Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens a fresh copy of project/ the way the start does, and answers the message boxes the parts show.</summary>
Public Module TestHost
    Public ReadOnly Messages As New List(Of String)
    Private Closer As Timer

    Public ReadOnly Property RepoRoot As String
        Get
            Dim bin = Path.GetDirectoryName(New Uri(GetType(TestHost).Assembly.CodeBase).LocalPath)
            Return Path.GetDirectoryName(bin)
        End Get
    End Property

    ''' <summary>A copy of the program's project folder in a new temporary folder.</summary>
    Public Function NewProject() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ozon-" & Guid.NewGuid().ToString("N").Substring(0, 8)) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        For Each f In {"project.xml", "ozdb.sql"}
            File.Copy(Path.Combine(RepoRoot, "project", f), dir & f)
        Next
        Return dir
    End Function

    ''' <summary>The file the next file dialog picks.</summary>
    Public FileToOpen As String

    ''' <summary>A small shop: products in two categories, orders, purchase orders, stock movements and counts.</summary>
    Public Const ShopData As String = "
INSERT INTO 商品档案 (SKU, 商品名称, 规格型号, 单位, 商品分类, 状态, 创建日期) VALUES
 ('A-1', '马克杯', '350ml 红', '个', '厨房', '使用中', '2026-11-01 00:00:00'),
 ('B-2', '台灯', 'LED 白', '台', '家居', '使用中', '2026-12-01 00:00:00'),
 ('C-3', '羊毛袜', '三双装', '包', '服装', '已停用', '2026-12-05 00:00:00');
INSERT INTO OZON订单 (发货号, 订单号, SKU, 商品名称, 规格型号, 数量, 订单状态, 店铺, 发货截止, 城市) VALUES
 ('1000-0001-1', '1000-0001', 'A-1', '马克杯', '350ml 红', 2, '等待备货', '北店', '2026-12-10 12:00:00', 'Москва'),
 ('1000-0002-1', '1000-0002', 'B-2', '台灯', 'LED 白', 1, '等待打包', '南店', '2026-12-20 12:00:00', 'Казань'),
 ('1000-0003-1', '1000-0003', 'A-1', '马克杯', '350ml 红', 1, '已发运', '北店', '2026-12-05 12:00:00', 'Москва');
INSERT INTO 采购订单 (采购单号, SKU, 商品名称, 数量, 单价, 金额, 供应商, 订单状态, 采购日期, 交货日期) VALUES
 ('PO-1', 'A-1', '马克杯', 5, 3, 15, '义乌', '未入库', '2026-12-01 00:00:00', '2026-12-12 00:00:00'),
 ('PO-2', 'B-2', '台灯', 2, 20, 40, '深圳', '已入库', '2026-11-20 00:00:00', '2026-11-25 00:00:00'),
 ('PO-3', 'A-1', '马克杯', 3, 3, 9, '义乌', '未入库', '2026-12-03 00:00:00', '2026-12-18 00:00:00');
INSERT INTO 出入库记录 (单据类型, 来源ID, 来源单号, 单据日期, SKU, 入库数量, 出库数量) VALUES
 ('采购入库', NULL, 'R-1', '2026-11-01 00:00:00', 'A-1', 10, NULL),
 ('销售出库', 1, '1000-0001-1', '2026-12-02 00:00:00', 'A-1', NULL, 3),
 ('采购入库', NULL, 'R-2', '2026-12-08 00:00:00', 'A-1', 4, NULL),
 ('采购入库', NULL, 'R-3', '2026-11-25 00:00:00', 'B-2', 2, NULL);
INSERT INTO 盘点单 (盘点日期, 状态, SKU, 商品名称) VALUES
 ('2026-12-01 00:00:00', '未调整', 'A-1', '马克杯'),
 ('2026-11-20 00:00:00', '已调整', 'B-2', '台灯');
INSERT INTO 店铺管理 (ozonname, ClientId, ApiKey) VALUES ('北店', '1001', 'key-north'), ('南店', '1002', 'key-south');
"

    ''' <summary>The shops of the OZON stand-in's sample data, and a shipper.</summary>
    Public Const OzonShops As String = "
INSERT INTO 店铺管理 (ozonname, ClientId, ApiKey) VALUES
 ('北店', '1984561', '5d1e9c0a-3f4b-4c8e-9a21-7b6f0e2d4a11'), ('南店', '2073318', 'c7a04e52-91d8-4b6a-b3f0-2e58d9a1c634');
INSERT INTO 用户管理 (用户姓名, 发运人, 发运人电话, 公司名称) VALUES ('张三', '张三', '+7 (900) 123-45-67', '义乌小店');
"

    ''' <summary>Starts the OZON stand-in on a free port with its sample data, and points the program's fixed
    ''' OZON and exchange-rate addresses at it (the setting FOXTABLE_REDIRECT).</summary>
    Public Function StartOzonApi() As OzonApi.Server
        Dim rnd As New Random()
        For i = 1 To 20
            Try
                Dim s = OzonApi.Server.Start(Path.Combine(RepoRoot, "stubs", "OzonApi", "data.json"), rnd.Next(20000, 40000))
                Environment.SetEnvironmentVariable("FOXTABLE_REDIRECT", "https://api-seller.ozon.ru=" & s.Url & ";https://open.er-api.com=" & s.Url)
                Return s
            Catch ex As Net.HttpListenerException
            End Try
        Next
        Throw New InvalidOperationException("no free port")
    End Function

    ''' <summary>Opens the project as the start does (parts, data source, Startup); message boxes get closed and recorded.
    ''' Data, when given, is in the database before the start.</summary>
    Public Function OpenProject(Optional ByVal folder As String = Nothing, Optional ByVal data As String = Nothing) As String
        If folder Is Nothing Then folder = NewProject()
        If data IsNot Nothing Then
            Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & folder & "ozdb.db")
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = File.ReadAllText(folder & "ozdb.sql") & data
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        Messages.Clear()
        If Closer Is Nothing Then
            Closer = New Timer With {.Interval = 50}
            AddHandler Closer.Tick, AddressOf CloseMessageBoxes
            Closer.Start()
        End If
        Foxtable.Host.Open(folder)
        Return folder
    End Function

    Private Sub CloseMessageBoxes(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name = "DialogForm" Then AnswerFileDialog(f)
            If Not f.GetType().Name.Contains("MessageBox") Then
                ' Any other dialog (an input box) is cancelled.
                If f.Modal Then f.Close()
                Continue For
            End If
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)
            Messages.Add(CStr(If(text, f.Text)))
            f.Close()
        Next
    End Sub

    ''' <summary>A file dialog gets FileToOpen typed into its file name box and Open pressed, or is cancelled.</summary>
    Private Sub AnswerFileDialog(f As Form)
        Dim all As New List(Of Control)
        Dim walk As Action(Of Control) = Nothing
        walk = Sub(c)
                                             all.Add(c)
                                             For Each ch As Control In c.Controls
                                                 walk(ch)
                                             Next
                                         End Sub
        walk(f)
        Dim label = all.FirstOrDefault(Function(c) c.Text = "File name:")
        If FileToOpen Is Nothing OrElse label Is Nothing Then
            f.Close()
            Return
        End If
        Dim box = all.OfType(Of ComboBox).OrderBy(Function(c) Math.Abs(c.Top - label.Top)).First()
        box.Text = FileToOpen
        FileToOpen = Nothing
        all.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
    End Sub

    ''' <summary>Lets pending window messages (and message boxes) run.</summary>
    Public Sub Pump()
        For i = 1 To 5
            Application.DoEvents()
        Next
    End Sub

    Private ReadOnly NonPublic As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>A click at a point of a control, as the mouse makes it: the button goes down, then up.</summary>
    Public Sub Click(c As Control, at As Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        For Each name In {"OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(name, NonPublic).Invoke(c, {New MouseEventArgs(button, 1, at.X, at.Y, 0)})
        Next
    End Sub

    ''' <summary>A click in the middle of a grid's cell.</summary>
    Public Sub Click(g As DataGridView, row As Integer, col As String)
        Dim c = g.Columns.Cast(Of DataGridViewColumn).First(Function(x) String.Equals(x.DataPropertyName, col, StringComparison.OrdinalIgnoreCase))
        Dim r = g.GetCellDisplayRectangle(c.Index, row, False)
        Click(g, New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
    End Sub

    ''' <summary>A key pressed on the control that has the focus, as Mono's X11 driver hands it on: WM_KEYDOWN (which
    ''' the control and its parents may take first as a dialog key), then WM_CHAR for a typed character.</summary>
    Public Sub Press(c As Control, k As Keys, Optional ByVal ch As Char = ChrW(0))
        For Each msg In {&H100, &H102}
            If msg = &H102 AndAlso ch = ChrW(0) Then Continue For
            Dim m = Message.Create(c.Handle, msg, New IntPtr(If(msg = &H100, CInt(k), AscW(ch))), IntPtr.Zero)
            If Not c.PreProcessMessage(m) Then GetType(Control).GetMethod("WndProc", NonPublic).Invoke(c, New Object() {m})
        Next
    End Sub

    ''' <summary>A click on a page's tab.</summary>
    Public Sub ClickTab(tabs As TabControl, index As Integer)
        Dim r = tabs.GetTabRect(index)
        Click(tabs, New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
    End Sub

    ''' <summary>The main window on screen with a table's page brought up by a click on its tab; the table's grid.</summary>
    Friend Function MainGrid(t As Table) As Foxtable.Grid
        BaseMainForm.Show()
        Dim tabs = BaseMainForm.Controls.OfType(Of TabControl).First()
        ClickTab(tabs, Enumerable.Range(0, tabs.TabCount).First(Function(i) tabs.TabPages(i).Text = t.Name))
        Pump()
        Return t.Grid
    End Function

    ''' <summary>A click on an item of the main window's menu bar, by the texts on the way to it.</summary>
    Public Sub MenuClick(ParamArray path() As String)
        Dim items = BaseMainForm.MainMenuStrip.Items
        Dim it As ToolStripMenuItem = Nothing
        For Each p In path
            it = items.OfType(Of ToolStripMenuItem).First(Function(x) x.Text = p)
            items = it.DropDownItems
        Next
        it.PerformClick()
    End Sub

    ''' <summary>Letters and digits typed on a control.</summary>
    Public Sub Type(c As Control, text As String)
        For Each ch In text
            Press(c, CType(AscW(Char.ToUpperInvariant(ch)), Keys), ch)
        Next
    End Sub

    ''' <summary>Runs SQL on the project's data source, with values as parameters @p0, @p1, ...</summary>
    Public Function Sql(text As String, ParamArray values() As Object) As Object
        Using cmd = Foxtable.Db.Command("ozdb", text, values)
            If text.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then Return cmd.ExecuteScalar()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function
End Module

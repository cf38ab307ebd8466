Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>The OZON functions of 009 against the OZON stand-in, from the ozon toolbar where they have an item.</summary>
Public Class OzonApiTests
    Implements IDisposable
    Private ReadOnly Api As OzonApi.Server = StartOzonApi()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Server.Stop swallows its own errors, so disposing never fails a test.
        Api.Stop()
    End Sub

    ''' <summary>The project opened with the stand-in's shops, no request throttling, and the ozon form's dates set.</summary>
    Private Function Open(Optional ByVal data As String = "") As String
        ' The extra SQL is appended after OzonShops, so it runs once the shops exist. With
        ' OZ_MinIntervalMs at 0, requests are not spaced out in time.
        Dim dir = OpenProject(data:=OzonShops & data)
        Vars("OZ_MinIntervalMs") = 0
        ' The window covers November and December 2026; tests that need a narrower window, or
        ' none, change these after Open.
        Ctl("dtp开始").Value = #11/1/2026#
        Ctl("dtp结束").Value = #12/31/2026#
        Return dir
    End Function

    Private Shared Function Ctl(name As String) As Object
        ' It returns Object, so callers reach .Value and PerformClick by late binding.
        Return Forms("ozon").Controls(name)
    End Function

    Private Shared Sub Menu(name As String)
        Forms("ozon").Strips("menu").Items(name).PerformClick()
    End Sub

    Private Shared Function Order(pn As String) As Foxtable.DataRow
        ' First throws when no row has that posting number, so a missing order fails the test at
        ' once.
        Return DataTables("OZON订单").DataRows.First(Function(r) r("发货号") = pn)
    End Function

    <Fact>
    Public Sub SyncOrdersFromToolbar()
        ' This local row starts as 等待备货 and must end as 已取消 after the sync.
        Dim dir = Open("INSERT INTO OZON订单 (发货号, 店铺, SKU, 订单状态) VALUES ('0112233449-0001-1', '北店', 'LAMP-DESK-01', '等待备货');")
        Ctl("cmb店铺").Value = "北店"
        Menu("Menu_tbdd")
        Assert.Contains("FBO：", Messages.Last())
        ' New orders come in one row a product; new ones already in transit, delivered or cancelled stay out.
        Dim rows = DataTables("OZON订单").DataRows
        ' The list is sorted before comparing, so import order does not matter. 0112233446 appears
        ' twice because each of its two products gets a row.
        Assert.Equal({"0112233445-0001-1", "0112233446-0001-1", "0112233446-0001-1", "0112233447-0001-1", "0112233449-0001-1"}, rows.Select(Function(r) CStr(r("发货号"))).OrderBy(Function(x) x))
        Assert.Equal("等待打包", rows.First(Function(r) r("SKU") = "LAMP-DESK-01" AndAlso r("发货号") = "0112233446-0001-1")("订单状态"))
        ' An order the shop cancelled is cancelled here too.
        Assert.Equal("已取消", Order("0112233449-0001-1")("订单状态"))
        Dim mug = rows.First(Function(r) r("发货号") = "0112233445-0001-1")
        Assert.Equal(36.0, mug("单价"))
        ' 72 at a unit price of 36 means this row carries a quantity of 2.
        Assert.Equal(72.0, mug("金额"))
        Assert.Equal("北店", mug("店铺"))
        Assert.Equal("MUG-RED-350.jpg", mug("图片"))
        Assert.Equal(#12/14/2026 2:20:00 PM#, mug("下单时间"))
        ' dir is joined by plain concatenation here, so it must end with a path separator.
        Assert.True(File.Exists(Path.Combine(dir & "photos", "MUG-RED-350.jpg")))
        Assert.Equal(2, DataTables("OZON同步日志").DataRows.Count)

        ' A status only moves forward, and a cancelled order stays cancelled.
        Order("0112233446-0001-1")("订单状态") = "已签收"
        Order("0112233445-0001-1")("订单状态") = "已取消"
        DataTables("OZON订单").Save()
        Ctl("cmb履约").Value = "FBS"
        Menu("Menu_tbdd")
        Assert.Equal("已签收", Order("0112233446-0001-1")("订单状态"))
        Assert.Equal("已取消", Order("0112233445-0001-1")("订单状态"))
        ' Still 5 rows: a second sync updates the existing rows in place and adds no duplicates.
        Assert.Equal(5, DataTables("OZON订单").DataRows.Count)
    End Sub

    <Fact>
    Public Sub AllShopsUpToTheEndDay()
        Open()
        Ctl("cmb店铺").Value = "全部店铺"
        Ctl("cmb履约").Value = "FBS"
        ' The day 0112233445 (北店) and 0223344557 (南店) were placed.
        Ctl("dtp结束").Value = #12/14/2026#
        For Each item In {"Menu_tbdd", "Menu_drdd"}
            ' The table is emptied in the database and reloaded, so the sync and the report import
            ' each start from nothing and must each fill in the shop of both postings.
            Sql("DELETE FROM OZON订单")
            DataTables("OZON订单").Load()
            Menu(item)
            Assert.Equal("北店", Sql("SELECT 店铺 FROM OZON订单 WHERE 发货号 = '0112233445-0001-1'"))
            Assert.Equal("南店", Sql("SELECT 店铺 FROM OZON订单 WHERE 发货号 = '0223344557-0001-1'"))
            Assert.Contains("南店", Messages.Last())
        Next
    End Sub

    <Fact>
    Public Sub RefreshOneOrderAndFillFromProducts()
        Open("INSERT INTO OZON订单 (发货号, 店铺, 履约方式, 订单状态) VALUES ('0223344557-0001-1', '南店', 'FBS', '等待备货');
              INSERT INTO 商品档案 (SKU, 商品名称, 规格型号, 单位) VALUES ('MUG-RED-350', '马克杯', '350ml', '个');")
        ' With both dates cleared, the query is not limited by date. Position 0 makes the first
        ' listed order the one that Menu_sx refreshes from the platform.
        Ctl("dtp开始").Value = Nothing
        Ctl("dtp结束").Value = Nothing
        Ctl("Btn_cx").PerformClick()
        Tables("ozon_Table1").Position = 0
        Menu("Menu_sx")
        Dim r = Order("0223344557-0001-1")
        Assert.Equal("MUG-RED-350", r("SKU"))
        Assert.Equal(36.0, r("单价"))
        ' 订单补全: a row without a name gets name, spec and unit from 商品档案.
        r("商品名称") = Nothing
        DataTables("OZON订单").Save()
        Menu("Menu_ddbh")
        r = Order("0223344557-0001-1")
        Assert.Equal("马克杯", r("商品名称"))
        Assert.Equal("个", r("单位"))
        Assert.Equal("订单状态='等待备货'", Tables("ozon_Table1").Filter)
    End Sub

    <Fact>
    Public Sub ReportImportThroughApiAndFromFile()
        Dim dir = Open()
        Ctl("cmb店铺").Value = "南店"
        Ctl("cmb履约").Value = "FBS"
        Menu("Menu_drdd")
        Dim rows = DataTables("OZON订单").DataRows
        ' Distinct is needed because a posting with several products has several rows.
        Assert.Equal(2, rows.Select(Function(x) x("发货号")).Distinct().Count())
        Assert.Equal("南店", rows(0)("店铺"))
        Assert.Equal("等待打包", Order("0223344556-0001-1")("订单状态"))
        Assert.StartsWith("报告导入", Order("0223344556-0001-1")("备注"))

        ' A report saved earlier is read from its file.
        Dim csv = Path.Combine(dir, "report.csv")
        ' The header holds placeholders c0 to c20, so only the column positions are read.
        Dim header = String.Join(";", Enumerable.Range(0, 21).Select(Function(i) """c" & i & """"))
        ' Column 9 (posting total) and column 18 (paid) are 900, and column 20 (quantity) is 2.
        ' The expected 单价 of 36 is not 900 / 2 = 450, so the unit price does not come from these
        ' totals.
        Dim line = Function(status As String) String.Join(";", {"99887766", "99887766-0001-1", "2026-12-10 08:00:00", "", "2026-12-12 10:00:00", status, "", "", "", "900", "",
                                     "Чашка", "350 мл", "белый", "1620450001", "MUG-RED-350", "", "", "900", "", "2"}.Select(Function(v) """" & v & """"))
        ' The report repeats the product once for each status the posting went through.
        File.WriteAllText(csv, header & vbLf & line("Ожидает сборки") & vbLf & line("Ожидает отгрузки") & vbLf, New Text.UTF8Encoding(True))
        Dim report = CStr(Functions.Execute("OZ订单报告导入", #12/1/2026#, #12/31/2026#, "南店", csv, "FBS"))
        Assert.NotEqual("", report)
        ' Two lines for the same posting and product must give one row, not two.
        Assert.Single(DataTables("OZON订单").DataRows.Where(Function(x) x("发货号") = "99887766-0001-1"))
        Dim r = Order("99887766-0001-1")
        Assert.Equal("等待备货", r("订单状态"))
        Assert.Equal(2, r("数量"))
        Assert.Equal(36.0, r("单价"))
    End Sub

    <Fact>
    Public Sub LabelsPicturesRateAndDailyNumber()
        Dim dir = Open("INSERT INTO OZON订单 (发货号, 店铺, 订单状态) VALUES
            ('0112233445-0001-1', '北店', '等待备货'), ('0112233446-0001-1', '北店', '等待打包'), ('0112233448-0001-1', '北店', '已签收');")
        Dim nos As New List(Of String) From {"0112233445-0001-1", "0112233446-0001-1", "0112233448-0001-1"}
        ' A label file that already exists holds "old" and must still hold it after the download.
        File.WriteAllText(Path.Combine(dir & "downmd", "0112233446-0001-1.pdf"), "old")
        Dim report = CStr(Functions.Execute("OZ面单下载", nos, False, False))
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(dir & "downmd", "0112233445-0001-1.pdf")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(dir & "downmd", "0112233446-0001-1.pdf")))
        ' No label file may appear for the order that is 已签收 locally.
        Assert.False(File.Exists(Path.Combine(dir & "downmd", "0112233448-0001-1.pdf")))

        ' 打印面单 for a ticked order: its label is fetched; no PDF program here, so the files are listed.
        ' With no PDF program remembered (the variable unset), the search for one runs.
        File.Delete(Path.Combine(dir & "downmd", "0112233446-0001-1.pdf"))
        OzonFormTests.ClickCell(Tables("ozon_Table1"), 1, "✓")
        Vars("OZ_PdfTool") = Nothing
        Menu("Menu_dy")
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(dir & "downmd", "0112233446-0001-1.pdf")))
        Assert.Contains("0112233446-0001-1", Messages.Last())
        Assert.DoesNotContain("整体出错", Messages.Last())

        ' A product the platform returns with no image address is reported.
        Dim pics = CStr(Functions.Execute("OZ图片下载", New List(Of String) From {"LAMP-DESK-01", "1620450003", "GIFT-CARD-500"}, False))
        Assert.True(File.Exists(Path.Combine(dir & "photos", "LAMP-DESK-01.jpg")))
        Assert.True(File.Exists(Path.Combine(dir & "photos", "1620450003.jpg")))
        Assert.Contains("GIFT-CARD-500（平台没返回图片地址）", pics)

        Assert.Equal(0.08, CDbl(Functions.Execute("OZ卢布汇率")))

        Dim today = "PO" & Date.Today.ToString("yyMMdd")
        ' The prefix is passed as "po" but comes back as "PO", followed by yyMMdd and a
        ' three-digit counter.
        Assert.Equal(today & "001", Functions.Execute("OzGetNextDailyNumber", "采购订单", "采购单号", "po"))
        Sql("INSERT INTO 采购订单 (采购单号) VALUES (@p0)", today & "007")
        ' With only 007 stored, the next number is 008, not 002. The counter continues from the
        ' stored number, not from a count of rows.
        Assert.Equal(today & "008", Functions.Execute("OzGetNextDailyNumber", "采购订单", "采购单号", "PO"))
    End Sub

    <Fact>
    Public Sub ShipCheckedOrdersThenReprintBoxLabel()
        Dim dir = Open()
        Ctl("cmb店铺").Value = "北店"
        Ctl("cmb履约").Value = "FBS"
        Ctl("cmb状态").Value = "全部"
        Menu("Menu_tbdd")
        Dim t1 = Tables("ozon_Table1")
        ' The two products of 0112233446 ticked, the posting handed on once; then 0112233447 on the same
        ' day, which takes a new carriage, not the one approved before.
        For Each pn In {"0112233446-0001-1", "0112233447-0001-1"}
            For Each item In {"Menu_dy", "Menu_fyok"}
                For Each r In t1.Rows.Where(Function(x) x("发货号") = pn AndAlso x("平台状态") = "awaiting_deliver").ToList()
                    t1.Checked.Add(r.Data.Base)
                Next
                Menu(item)
            Next
        Next
        ' The two product rows of 0112233446 count as one order.
        Assert.Contains(Messages, Function(m) m.StartsWith("共勾选 1 单"))
        Dim onPlatform = Functions.Execute("OZ请求", "/v3/posting/fbs/get", "{""posting_number"":""0112233447-0001-1""}", "fast")
        Assert.Equal("delivering", CStr(onPlatform("result")("status")))
        Dim shipped = Order("0112233447-0001-1")
        Assert.Equal("已发运", shipped("订单状态"))
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM OZON订单 WHERE 发货号 = '0112233446-0001-1' AND 订单状态 = '已发运'"))
        ' 发运单号 holds the name of the box-label PDF under downmd.
        Dim label = CStr(shipped("发运单号"))
        Assert.StartsWith("箱标_", label)
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(dir & "downmd", label)))
        Assert.Contains("已发运", File.ReadAllText(dir & "logtxt\OZ发运单结果.txt"))

        ' Reprint: from the local file named on the row, else through the API.
        MainGrid(Tables("OZON订单"))
        Tables("OZON订单").Position = Tables("OZON订单").FindRow("发货号 = '0112233447-0001-1'")
        Functions.Execute("OzReprintBoxLabel")
        Assert.Contains("文件还在", File.ReadAllText(dir & "logtxt\补打箱标结果.txt"))
        ' With the file name cleared, the reprint must go through the API and store a new 外箱标签_
        ' file name.
        shipped("发运单号") = Nothing
        Functions.Execute("OzReprintBoxLabel")
        Assert.StartsWith("外箱标签_", CStr(shipped("发运单号")))
        Assert.True(File.Exists(Path.Combine(dir & "downmd", CStr(shipped("发运单号")))))
    End Sub

    <Fact>
    Public Sub ShopKeysFourWays()
        Open("INSERT INTO OZON订单 (发货号, 店铺) VALUES ('0223344556-0001-1', '南店');")
        ' Switching to an unknown shop fails, and the error names that shop.
        Assert.False(CBool(Functions.Execute("OZ店铺", "切换", "西店")))
        Assert.Contains("西店", Vars("OZ_LastError"))
        Assert.True(CBool(Functions.Execute("OZ店铺", "确保")))
        Assert.Equal("北店", Vars("OZ_店名"))
        ' Looking up the posting's shop sets that shop's Client-Id.
        Assert.True(CBool(Functions.Execute("OZ店铺", "按单", "0223344556-0001-1")))
        Assert.Equal("2073318", Vars("OZ_ClientId"))
        Assert.False(CBool(Functions.Execute("OZ店铺", "按单", "0000")))
        Functions.Execute("OZ店铺", New Object() {"保存", "东店", "42", "k42"})
        Assert.Equal("k42", Vars("OZ_ApiKey"))
        Assert.Equal("东店", Vars("OZ_店名"))
        ' No shop with keys at all.
        Sql("DELETE FROM 店铺管理")
        DataTables("店铺管理").Load()
        ' The cached client id is cleared, so 确保 cannot fall back on it once no shop has keys.
        Vars("OZ_ClientId") = ""
        Assert.False(CBool(Functions.Execute("OZ店铺", "确保")))
        ' A request with no usable keys returns Nothing instead of an answer.
        Assert.Null(Functions.Execute("OZ请求", "/v3/product/info/list", "{}", "fast"))
        Assert.Contains("还没有可用的密钥", Vars("OZ_LastError"))
    End Sub

    <Fact>
    Public Sub RequestErrorPaths()
        Open()
        Functions.Execute("OZ店铺", "切换", "北店")
        ' A wrong key is refused (4xx) and not retried.
        Vars("OZ_ApiKey") = "wrong"
        Assert.Null(Functions.Execute("OZ请求", "/v3/product/info/list", "{""offer_id"":[""MUG-RED-350""]}", "fast"))
        Assert.StartsWith("HTTP 403", Vars("OZ_LastError"))

        ' A server that answers 429 with Retry-After, then 200 with a page that is not JSON.
        Using fake As New ScriptedServer({"429:1", "200:<html>维护中</html>", "503:", "200:{""ok"":true}"})
            Vars("OZ_Host") = fake.Url
            Dim t0 = Date.Now
            Assert.Null(Functions.Execute("OZ请求", "/x", "{}", "fast"))
            Assert.True((Date.Now - t0).TotalSeconds >= 1)
            Assert.Equal(2, fake.Count)
            Assert.Contains("不是合法 JSON", Vars("OZ_LastError"))
            ' With OZ_Wait429Sec at 0, the second call meets the 503, makes another request and
            ' parses the 200. This brings the count to 4.
            Vars("OZ_Wait429Sec") = 0
            Dim ok = Functions.Execute("OZ请求", "/x", "{}", "fast")
            Assert.Equal(True, CBool(ok("ok")))
            Assert.Equal(4, fake.Count)
        End Using

        ' A list that reports more pages but gives no cursor is paged by offset.
        Using fake As New ScriptedServer({"200:{""postings"":[{""posting_number"":""77-0001-1"",""status"":""awaiting_packaging"",""products"":[]}],""has_next"":true}", "200:{""postings"":[]}"})
            Vars("OZ_Host") = fake.Url
            Functions.Execute("OZ同步", #12/1/2026#, #12/31/2026#, "FBS")
            Assert.Equal(100, CInt(Newtonsoft.Json.Linq.JObject.Parse(fake.Bodies(1))("offset")))
        End Using
    End Sub

    ''' <summary>An HTTP server answering each request with the next scripted "status:body" (429's body is its Retry-After),
    ''' 404 once the script is done. It keeps the request bodies.</summary>
    Private Class ScriptedServer
        Implements IDisposable
        Private ReadOnly Listener As New HttpListener
        Private ReadOnly Script As Queue(Of String)
        Public ReadOnly Bodies As New List(Of String)
        Public ReadOnly Url As String
        Public Count As Integer

        Public Sub New(answers As String())
            Script = New Queue(Of String)(answers)
            ' Random.Next excludes its upper bound, so the port falls in 40001 to 49999.
            Dim port = New Random().Next(40001, 50000)
            Url = "http://127.0.0.1:" & port
            Listener.Prefixes.Add(Url & "/")
            Listener.Start()
            Listener.BeginGetContext(AddressOf Answer, Nothing)
        End Sub

        Private Sub Answer(ar As IAsyncResult)
            Dim ctx As HttpListenerContext
            Try
                ' Once the listener is closed, EndGetContext throws and the callback ends without
                ' re-arming.
                ctx = Listener.EndGetContext(ar)
            Catch
                Return
            End Try
            ' The listener is re-armed before this request is answered, so the next request can be
            ' accepted while this one is served.
            Listener.BeginGetContext(AddressOf Answer, Nothing)
            ' Count and Bodies change before the reply is written, so a caller that has its reply
            ' already sees them updated.
            Count += 1
            Bodies.Add(New StreamReader(ctx.Request.InputStream).ReadToEnd())
            Dim a = If(Script.Count > 0, Script.Dequeue(), "404:{}")
            ' The entry is split at the first colon only, so a JSON body may itself contain
            ' colons.
            Dim code = CInt(a.Substring(0, a.IndexOf(":"c)))
            Dim body = a.Substring(a.IndexOf(":"c) + 1)
            ctx.Response.StatusCode = code
            ' For 429, the scripted text becomes the Retry-After value and a fixed JSON message
            ' becomes the body.
            If code = 429 Then ctx.Response.AddHeader("Retry-After", body) : body = "{""message"":""too many requests""}"
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the listener completes the pending BeginGetContext, which Answer ends
            ' through its Catch.
            Listener.Close()
        End Sub
    End Class
End Class

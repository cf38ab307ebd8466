' Pulls orders (postings) from the OZON seller API for a date range and fulfilment mode, and
' writes them into the OZON订单 table as one row per product. It then logs the run and starts the
' product image download. Control runs in this order: the shared OZ_Busy flag blocks a second run,
' the shop context is set, then either one posting or a series of list pages is collected into one
' JArray. Each posting's products are then matched to existing rows by a "posting|item" key, and
' the rows are updated or added. State is shared through Vars (busy flag, start time, status maps,
' time-zone offset, last error, shop name), and helpers called through Functions.Execute do the
' requests, indexing, exchange rate and status ranking. Option Compare Text makes = and > compare
' strings as text, so S > "" is the non-empty test used throughout.
Option Compare Text
Imports Foxtable
Imports Newtonsoft.Json.Linq

Partial Public Module UserCode

    ''' <summary>
    ''' Args are D1, D2, fulfilment mode, then an optional status label, an optional shop and an
    ''' optional single posting number. The result is a message string, and failures found after the
    ''' guard come back as text starting with 失败.
    ''' </summary>
    Public Function OzSyncOrders(ByVal Args() As Object) As Object

        ' Reentrancy guard: OZ_Busy is set further down and cleared only in the Finally block.
        ' While a run is in progress, a second call returns at once and reports how many seconds
        ' have passed since OZ_TaskStart.
        If CBool(Vars.Var("OZ_Busy")) Then
            Return "失败：上一次任务还没跑完（已经跑了 " & DateDiff("s", CDate(Vars.Var("OZ_TaskStart")), Date.Now) & " 秒），等它出结果再来。"
        End If
        ' Runs the init helper only when OZ_Host has never been set, so the later request helpers
        ' have their host configured.
        If Vars.Var("OZ_Host") Is Nothing Then Functions.Execute("OZ初始化")

        Dim D1 As Date = CDate(Args(0))
        Dim D2 As Date = CDate(Args(1))
        ' Uppercasing and trimming lets " fbo " count as FBO. Any other value, including an empty
        ' one, falls back to FBS.
        Dim FulfilMode As String = UCase(CStr(Args(2)).Trim)
        If FulfilMode <> "FBO" Then FulfilMode = "FBS"
        Dim StatusFilter As String = ""
        ' The length checks let callers pass only the first three arguments without an index
        ' error. A missing or Nothing argument leaves the empty string, which disables that
        ' feature.
        If Args.Length >= 4 AndAlso Not Args(3) Is Nothing Then StatusFilter = CStr(Args(3)).Trim
        Dim TargetShop As String = ""
        If Args.Length >= 5 AndAlso Not Args(4) Is Nothing Then TargetShop = CStr(Args(4)).Trim
        Dim SingleNo As String = ""
        If Args.Length >= 6 AndAlso Not Args(5) Is Nothing Then SingleNo = CStr(Args(5)).Trim

        ' 确保店铺上下文（用按钮所属店铺，避免被上次手动改乱）
        If TargetShop > "" Then
            ' An explicit shop switches context to that shop; otherwise the current context is
            ' only ensured. Either helper returning False ends the call with OZ_LastError. This
            ' happens before OZ_Busy is set, so no cleanup is needed.
            If Not CBool(Functions.Execute("OZ店铺", "切换", TargetShop)) Then
                Return "失败：" & CStr(Vars.Var("OZ_LastError"))
            End If
        Else
            If Not CBool(Functions.Execute("OZ店铺", "确保")) Then
                Return "失败：" & CStr(Vars.Var("OZ_LastError"))
            End If
        End If
        ' For a single-posting refresh the shop helper is told the posting number. Its return
        ' value is not checked.
        If SingleNo > "" Then Functions.Execute("OZ店铺", "按单", SingleNo)

        ' From here on, every exit goes through the Finally block, which resets this flag and the
        ' status bar.
        Vars.Var("OZ_Busy") = True
        Vars.Var("OZ_TaskStart") = Date.Now
        Try
            ' Status bar updates are cosmetic, so any exception from them is swallowed and cannot
            ' stop the sync.
            RibbonMenu.StatusBar.ProgressBar.Visible = True
            RibbonMenu.StatusBar.ProgressBar.Value = 0
            RibbonMenu.StatusBar.Message1 = "正在向 OZON 拉订单…"
            RibbonMenu.StatusBar.Message2 = "0%"
            Application.DoEvents()
            RibbonMenu.StatusBar.Refresh()
        Catch
        End Try
        ' These are declared outside the Try so that the Finally block (Tb) and the later logging
        ' and summary steps (UpdateMode, WindowStartS) can see them.
        Dim Tb As DataTable = Nothing
        Dim ApiPostings As New JArray
        Dim UpdateMode As String = ""
        Dim WindowStartS As String = ""
        Try
            ' ---------- 拉 OZ 列表 ----------
            If SingleNo > "" Then
                ' 单条刷新：按发货号取单条（不用传门店id）
                Dim SinBody As New JObject
                ' Single refresh asks the FBS or FBO "get" endpoint for one posting by number. The
                ' reply's result object is added as the only element of ApiPostings, so the write
                ' phase below handles it exactly like a list entry.
                SinBody("posting_number") = SingleNo
                Dim SinWith As New JObject
                SinWith("analytics_data") = True
                SinWith("financial_data") = True
                SinBody("with") = SinWith
                Dim SinPath As String = "/v3/posting/fbs/get"
                If FulfilMode = "FBO" Then SinPath = "/v2/posting/fbo/get"
                Dim SinResp As JObject = Functions.Execute("OZ请求", SinPath, SinBody, "fast")
                ' A Nothing reply means the request helper failed and left its reason in
                ' OZ_LastError.
                If SinResp Is Nothing Then Return "失败：" & CStr(Vars.Var("OZ_LastError"))
                Dim SinResult As JObject = TryCast(SinResp("result"), JObject)
                If SinResult Is Nothing Then Return "失败：接口没返回这一单的数据"
                ApiPostings.Add(SinResult)
                UpdateMode = "单条刷新 " & SingleNo
            Else
                ' 状态筛选：把显示的中文状态反查成OZON码
                Dim StatusesToQuery As String() = {""}
                ' StMap maps OZON status code to display label, so the label is searched for among
                ' the values. Only when exactly one code carries the label is it sent as a
                ' server-side filter. With zero or several codes (for example, two codes both
                ' shown as the same label), StatusesToQuery stays {""}: one unfiltered pass,
                ' filtered on the client after paging.
                If StatusFilter > "" AndAlso StatusFilter <> "全部" Then
                    Dim StMap As Dictionary(Of String, String) = Nothing
                    If Not Vars.Var("OZ_StatusMap") Is Nothing Then StMap = CType(Vars.Var("OZ_StatusMap"), Dictionary(Of String, String))
                    Dim ZhCodes As New List(Of String)
                    If StMap IsNot Nothing Then
                        For Each Kv As KeyValuePair(Of String, String) In StMap
                            If Kv.Value = StatusFilter Then ZhCodes.Add(Kv.Key)
                        Next
                    End If
                    If ZhCodes.Count = 1 Then StatusesToQuery = ZhCodes.ToArray()
                End If

                ' 同步窗口：本地整表为空时按最大范围(D1~D2)；
                ' 有未完结单时从最老未完结单往前留 3 天；全部完结时只拉最近 30 天。
                Dim WinStart As Date = D1
                ' The default window is the full D1..D2 range. The labels say 90 days but only
                ' describe the range; the actual start is whatever D1 the caller passed.
                WindowStartS = "90 天（整表为空，首次同步按最大范围）"
                Try
                    Dim TbWin As DataTable = Nothing
                    If DataTables.Contains("OZON订单") Then TbWin = DataTables("OZON订单")
                    If TbWin IsNot Nothing Then
                        ' Clearing the load filter and reloading makes the scan below see every
                        ' row in the table, not just the subset currently loaded.
                        If TbWin.LoadFilter > "" Then
                            TbWin.LoadFilter = ""
                            TbWin.Load(True)
                        End If
                        Dim RowCount As Integer = 0
                        Dim MinUnfin As Date = Date.MaxValue
                        Dim HasUnfin As Boolean = False
                        ' Counts all rows and finds the earliest order time among rows whose
                        ' status is not 已签收 or 已取消. Rows with an empty or unparseable 下单时间 are
                        ' ignored for the minimum.
                        For Each ShowRow As DataRow In TbWin.DataRows
                            RowCount += 1
                            Dim StV As Object = ShowRow("订单状态")
                            Dim StS As String = ""
                            If Not StV Is Nothing AndAlso Not TypeOf StV Is DBNull Then StS = StV.ToString.Trim
                            ' 只有已签收/已取消才算“彻底结束”；其余（待发货/已下单/已发运/其他）都可能中途变状态
                            If StS = "已签收" OrElse StS = "已取消" Then Continue For
                            Dim OrderTimeV As Object = ShowRow("下单时间")
                            If OrderTimeV Is Nothing OrElse TypeOf OrderTimeV Is DBNull Then Continue For
                            Dim OD As Date
                            If Not Date.TryParse(CStr(OrderTimeV), OD) Then Continue For
                            If OD < MinUnfin Then MinUnfin = OD
                            HasUnfin = True
                        Next
                        If RowCount = 0 Then
                            WinStart = D1
                            WindowStartS = "90 天（整表为空，首次同步按最大范围）"
                        ElseIf HasUnfin Then
                            ' Example: the oldest unfinished order was placed on day 40 of the
                            ' range, so the window starts on day 37. If that date is not after D1,
                            ' the window stays at D1.
                            Dim WinL As Date = MinUnfin.AddDays(-3)   '往前留 3 天
                            If WinL > D1 Then
                                WinStart = WinL
                                WindowStartS = "从 " & WinL.ToString("yyyy-MM-dd") & " 起（本地最老未完结单是 " & MinUnfin.ToString("yyyy-MM-dd") & "，往前留 3 天）"
                            Else
                                WindowStartS = "90 天（本地最老未完结单早于 90 天，按最大范围）"
                            End If
                        Else
                            ' When every local row is finished, only the last 30 days before D2
                            ' are fetched, unless D1 is already later than that.
                            Dim WinL2 As Date = D2.AddDays(-30)
                            If WinL2 > D1 Then
                                WinStart = WinL2
                                WindowStartS = "最近 30 天（本地订单已全部签收/取消，只捞新单）"
                            Else
                                WindowStartS = "90 天（本地订单已全部完结，但 90 天范围更小，按 90 天）"
                            End If
                        End If
                    End If
                Catch
                    ' Any failure while scanning falls back to the full D1..D2 range, so the sync
                    ' still runs rather than aborting.
                    WinStart = D1
                    WindowStartS = "90 天（窗口计算失败，按最大范围）"
                End Try

                Dim ListPath As String = "/v4/posting/fbs/list"
                If FulfilMode = "FBO" Then ListPath = "/v3/posting/fbo/list"

                ' One paging run per status in StatusesToQuery. Every page's postings are appended
                ' to the same ApiPostings array.
                For Each StQ As String In StatusesToQuery
                    Dim Offset As Integer = 0
                    Dim Limit As Integer = 100
                    Dim Cursor As String = ""
                    Dim TotalPages As Integer = 0
                    Dim WithNested As Boolean = True   '先带with；请求失败就去掉再试一次
                    Do
                        ' TotalPages counts requests, capping each status run at 200 pages even if
                        ' the API keeps reporting more.
                        TotalPages += 1
                        If TotalPages > 200 Then Exit Do
                        Dim ListBody As New JObject
                        ListBody("dir") = "DESC"
                        Dim ListFilter As New JObject
                        ' Both bounds go out as UTC ISO-8601 with milliseconds and a literal Z,
                        ' formatted with the invariant culture so local date settings cannot
                        ' change the text.
                        ListFilter("since") = WinStart.ToUniversalTime.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", System.Globalization.CultureInfo.InvariantCulture)
                        ListFilter("to") = D2.ToUniversalTime.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", System.Globalization.CultureInfo.InvariantCulture)
                        If StQ > "" Then ListFilter("status") = StQ
                        ListBody("filter") = ListFilter
                        ListBody("limit") = Limit
                        ' A cursor from the last response takes precedence. Otherwise the offset
                        ' of the next page is sent, for either list.
                        If Cursor > "" Then
                            ListBody("cursor") = Cursor
                        ElseIf Offset > 0 Then
                            ListBody("offset") = Offset
                        End If
                        ' The nested "with" block requests analytics data, plus financial data for
                        ' FBS only. FBO lists get only analytics.
                        If WithNested Then
                            Dim ListWith As New JObject
                            ListWith("analytics_data") = True
                            If FulfilMode <> "FBO" Then ListWith("financial_data") = True   'fbo/list 不要 financial_data
                            ListBody("with") = ListWith
                        End If

                        Dim ListResp As JObject = Functions.Execute("OZ请求", ListPath, ListBody, "list")
                        ' If a request with "with" fails, it is retried once without it.
                        ' WithNested stays False for all later pages of this status run, so the
                        ' fallback is not retried per page.
                        If ListResp Is Nothing Then
                            If WithNested Then
                                WithNested = False
                                ListBody.Remove("with")
                                ListResp = Functions.Execute("OZ请求", ListPath, ListBody, "list")
                            End If
                        End If
                        ' A second failure aborts the whole sync; postings gathered so far are
                        ' discarded, and the Finally block still runs.
                        If ListResp Is Nothing Then Return "失败：" & CStr(Vars.Var("OZ_LastError"))

                        ' 兼容各种返回外壳：postings 在顶层、或包在 result.postings / result 列表里
                        Dim Postings As JArray = Nothing
                        ' Postings may sit at the top level, inside result.postings, or be the
                        ' result array itself; the three lookups try those shapes in order.
                        Postings = TryCast(ListResp("postings"), JArray)   ' fbs v4
                        If Postings Is Nothing Then
                            Dim ResultObj As JObject = TryCast(ListResp("result"), JObject)
                            If Not ResultObj Is Nothing Then Postings = TryCast(ResultObj("postings"), JArray)   ' 包了一层
                        End If
                        If Postings Is Nothing Then Postings = TryCast(ListResp.SelectToken("result"), JArray)    ' fbo: result 是数组
                        ' An empty or unrecognised page ends this status run.
                        If Postings Is Nothing OrElse Postings.Count = 0 Then Exit Do

                        For Each P As JToken In Postings
                            ApiPostings.Add(P)
                        Next
                        ' 实时播报
                        Try
                            RibbonMenu.StatusBar.Message1 = "已拉到 " & ApiPostings.Count & " 单（窗口：" & WindowStartS & "），继续…"
                            Application.DoEvents()
                            RibbonMenu.StatusBar.Refresh()
                        Catch
                        End Try

                        ' has_next is read from the top level or from result. When it is absent, a
                        ' full page means more may follow: 100 postings with a limit of 100
                        ' continues, 37 stops. An unparseable has_next makes TryParse set HasNext
                        ' to False, which ends the loop.
                        Dim HasNext As Boolean = False
                        Dim HasNextTok As JToken = ListResp("has_next")
                        If HasNextTok Is Nothing Then
                            Dim RObj As JObject = TryCast(ListResp("result"), JObject)
                            If Not RObj Is Nothing Then HasNextTok = RObj("has_next")
                        End If
                        If HasNextTok Is Nothing Then HasNext = (Postings.Count >= Limit)
                        If Not HasNextTok Is Nothing Then Boolean.TryParse(HasNextTok.ToString(), HasNext)
                        If Not HasNext Then Exit Do

                        ' A non-empty cursor in the reply is used for the next request. Otherwise
                        ' the offset advances by the page size, and paging stops once it passes
                        ' 20000.
                        Dim CurTok As JToken = ListResp("cursor")
                        If CurTok Is Nothing Then
                            Dim RObjC As JObject = TryCast(ListResp("result"), JObject)
                            If Not RObjC Is Nothing Then CurTok = RObjC("cursor")
                        End If
                        If Not CurTok Is Nothing AndAlso CurTok.ToString() > "" Then
                            Cursor = CurTok.ToString()
                        Else
                            Offset += Limit
                            If Offset > 20000 Then Exit Do
                        End If
                    Loop
                Next

                ' 客户端按中文状态过滤（反查不出唯一状态码时的兜底）
                If StatusFilter > "" AndAlso StatusFilter <> "全部" AndAlso StatusesToQuery.Length = 1 AndAlso StatusesToQuery(0) = "" Then
                    Dim StMap2 As Dictionary(Of String, String) = Nothing
                    If Not Vars.Var("OZ_StatusMap") Is Nothing Then StMap2 = CType(Vars.Var("OZ_StatusMap"), Dictionary(Of String, String))
                    Dim ApiPostings2 As New JArray
                    For Each P As JToken In ApiPostings
                        Dim Cod As String = ""
                        If Not P("status") Is Nothing Then Cod = P("status").ToString()
                        Dim Zh As String = "其他"
                        If (Not StMap2 Is Nothing) AndAlso StMap2.ContainsKey(Cod) Then Zh = StMap2(Cod)
                        If Zh = StatusFilter Then ApiPostings2.Add(P)
                    Next
                    ApiPostings = ApiPostings2
                End If
                UpdateMode = "列表同步（窗口 " & WindowStartS & "）"
            End If

            ' ---------- 写入"OZON订单"表 ----------
            If DataTables.Contains("OZON订单") Then Tb = DataTables("OZON订单")
            ' Returning here still goes through the Finally block, which clears the busy flag.
            If Tb Is Nothing Then
                Return "失败：缺少【OZON订单】表（先在项目里建好这张表，或确认外部数据源 ozdb 里有它）"
            End If

            ' StatusMap gives each code's display label (used for 订单状态 and for deciding whether to
            ' skip); StatusText gives a longer description (状态说明). Either may be missing, which
            ' falls back to 其他 and to the raw code.
            Dim StatusMap As Dictionary(Of String, String) = Nothing
            Dim StatusText As Dictionary(Of String, String) = Nothing
            If Not Vars.Var("OZ_StatusMap") Is Nothing Then StatusMap = CType(Vars.Var("OZ_StatusMap"), Dictionary(Of String, String))
            If Not Vars.Var("OZ_StatusText") Is Nothing Then StatusText = CType(Vars.Var("OZ_StatusText"), Dictionary(Of String, String))

            ' These columns are optional, and writes to them are skipped when absent. The other
            ' columns written below are assigned without a check.
            Dim HasShopCol As Boolean = Tb.DataCols.Contains("店铺")
            Dim HasSkuCol As Boolean = Tb.DataCols.Contains("SKU")      ' offer_id（商家自编码）
            Dim HasSellerCol As Boolean = Tb.DataCols.Contains("平台SKU")  ' ozon sku（平台内部码）
            Dim HasNameCol As Boolean = Tb.DataCols.Contains("商品名称")
            Dim HasQtyCol As Boolean = Tb.DataCols.Contains("数量")
            Dim HasPriceCol As Boolean = Tb.DataCols.Contains("单价")

            ' 汇率：拉一次、全程复用（OZON单价是卢布，入库写算好的人民币）
            Dim RubRate As Double = CDbl(Functions.Execute("OZ卢布汇率"))

            ' 去掉加载条件，整表加载
            Try
                ' This repeats the window-phase reload in case that step was skipped (single
                ' refresh) or failed, so matching sees every row.
                If Tb.LoadFilter > "" Then
                    Tb.LoadFilter = ""
                    Tb.Load(True)
                End If
            Catch
            End Try

            ' 建本地索引（Dictionary），省去逐行查找
            Dim IdxR As Object() = CType(Functions.Execute("OZ订单索引", Tb, HasSkuCol, HasSellerCol, HasNameCol), Object())
            Dim IdxDict As Dictionary(Of String, List(Of DataRow)) = CType(IdxR(0), Dictionary(Of String, List(Of DataRow)))
            Dim KeyDict As Dictionary(Of String, DataRow) = CType(IdxR(1), Dictionary(Of String, DataRow))
            ' This holds every posting number in the backend table, not only
            ' cancelled ones. A posting listed here with no loaded rows is skipped rather than
            ' re-added.
            Dim KnownPn As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)   '发货号->后台表里已有（整表历史一直留着，不删）
            Try
                ' Reads the posting numbers straight from the backend table, trimmed and
                ' de-duplicated. If the query fails, KnownPn stays empty and no posting is skipped
                ' for being known.
                For Each CV As String In Tb.SQLGetValues("发货号", "", "")
                    If Not CV Is Nothing AndAlso CV.Trim() > "" Then
                        Dim CK As String = CV.Trim()
                        If Not KnownPn.ContainsKey(CK) Then KnownPn(CK) = True
                    End If
                Next
            Catch
            End Try
            ' Redraw is paused for the bulk writes. The Finally block resumes it whenever Tb was
            ' found.
            Tb.StopRedraw()

            Dim AddCount As Integer = 0
            Dim UpdCount As Integer = 0
            Dim SkipCount As Integer = 0
            Dim PnCount As Integer = 0
            Dim AddedPns As New List(Of String)
            Dim ImgSkus As New List(Of String)
            Dim ZeroPriceCount As Integer = 0
            Dim ZeroPriceSample As String = ""
            ' UsedRows holds the _Identify of every row already claimed in this run, so two
            ' products never write into the same row. PnSeenSku counts how often each item key has
            ' appeared within the current posting.
            Dim UsedRows As New Dictionary(Of Integer, Boolean)
            Dim PnSeenSku As New Dictionary(Of String, Integer)

            For Each P As JToken In ApiPostings
                Dim Pn As String = ""
                If Not P("posting_number") Is Nothing Then Pn = P("posting_number").ToString().Trim()
                ' Postings without a number are dropped and do not count toward progress.
                If Pn = "" Then Continue For
                PnCount += 1
                If ApiPostings.Count > 0 Then
                    ' Progress is refreshed every 20 postings and at the last one. With 250
                    ' postings it updates at 20, 40, … 240 and 250; at 20 it shows
                    ' CInt(20*100/250) = 8%.
                    If PnCount Mod 20 = 0 OrElse PnCount = ApiPostings.Count Then
                        Try
                            RibbonMenu.StatusBar.ProgressBar.Value = CInt(PnCount * 100 / ApiPostings.Count)
                            RibbonMenu.StatusBar.Message2 = CInt(PnCount * 100 / ApiPostings.Count) & "%"
                            RibbonMenu.StatusBar.Message1 = "正在写入订单  " & PnCount & " / " & ApiPostings.Count
                            Application.DoEvents()
                            RibbonMenu.StatusBar.Refresh()
                        Catch
                        End Try
                    End If
                End If

                Dim CodeRaw As String = ""
                If Not P("status") Is Nothing Then CodeRaw = P("status").ToString().Trim()
                Dim NewZh As String = "其他"
                If Not StatusMap Is Nothing AndAlso StatusMap.ContainsKey(CodeRaw) Then NewZh = StatusMap(CodeRaw)
                Dim StDesc As String = CodeRaw    ' 有状态说明对照就用对照文字，否则原样
                If Not StatusText Is Nothing AndAlso StatusText.ContainsKey(CodeRaw) Then StDesc = StatusText(CodeRaw)

                Dim RowsInPn As List(Of DataRow) = Nothing
                If Not IdxDict.TryGetValue(Pn, RowsInPn) Then
                    RowsInPn = New List(Of DataRow)
                    IdxDict(Pn) = RowsInPn
                End If

                ' Skipping applies only to postings with no loaded rows. If the number already
                ' exists in the backend table, or the new posting is already 已发运, 已签收 or 已取消, it
                ' is counted in SkipCount and not added. Postings that already have rows are
                ' always updated.
                If RowsInPn.Count = 0 Then
                    If KnownPn.ContainsKey(Pn) Then SkipCount += 1 : Continue For   '发货号已在后台表里 → 跳过
                    If NewZh = "已发运" OrElse NewZh = "已签收" OrElse NewZh = "已取消" Then SkipCount += 1 : Continue For   '运输中及以后的新单不进表
                End If

                ' Occurrence counts restart for each posting so that "#N" suffixes are numbered
                ' per posting.
                PnSeenSku.Clear()

                ' --- 按OZON履约单号(posting_number)去匹配订单行 ---（一个发货号=一个订单，可含多件商品）
                ' 一个 posting 一个发货方式/承运商/仓库/日期，提到循环外
                Dim OrderNumber As String = If(P("order_number") Is Nothing, "", P("order_number").ToString())
                Dim OrderId As String = If(P("order_id") Is Nothing, "", P("order_id").ToString())
                Dim TrackNo As String = If(P("tracking_number") Is Nothing, "", P("tracking_number").ToString())

                Dim DelMethod As String = ""
                Dim MethodObj As JObject = TryCast(P("delivery_method"), JObject)
                If Not MethodObj Is Nothing AndAlso Not MethodObj("name") Is Nothing Then DelMethod = MethodObj("name").ToString()

                Dim Provider As String = ""
                Dim TplObj As JObject = TryCast(P("tpl_provider"), JObject)
                If Not TplObj Is Nothing AndAlso Not TplObj("name") Is Nothing Then Provider = TplObj("name").ToString()

                Dim Warehouse As String = ""
                Dim WhObj As JObject = TryCast(P("warehouse"), JObject)
                If Not WhObj Is Nothing AndAlso Not WhObj("name") Is Nothing Then Warehouse = WhObj("name").ToString()

                ' in_process_at is treated as the order time. It is parsed as UTC and then shifted
                ' by OZ_TZOffset hours, so 10:00Z with an offset of 3 is stored as 13:00. A failed
                ' parse leaves Date.MinValue (Nothing), and the column is then left untouched.
                Dim OrderDate As Date = Nothing   ' 下单时间（拿 in_process_at 当下单）
                Dim RawDateS As String = ""
                If Not P("in_process_at") Is Nothing Then RawDateS = P("in_process_at").ToString()
                If RawDateS > "" Then
                    Dim Stl1 As System.Globalization.DateTimeStyles = System.Globalization.DateTimeStyles.AdjustToUniversal Or System.Globalization.DateTimeStyles.AssumeUniversal
                    Date.TryParse(RawDateS, System.Globalization.CultureInfo.InvariantCulture, Stl1, OrderDate)
                    If OrderDate <> Nothing Then OrderDate = OrderDate.AddHours(CInt(Vars.Var("OZ_TZOffset")))
                End If
                Dim ShipDeadline As Date = Nothing   ' 发货截止
                Dim RawSdlS As String = ""
                If Not P("shipment_date") Is Nothing Then RawSdlS = P("shipment_date").ToString()
                If RawSdlS > "" Then
                    Dim Stl2 As System.Globalization.DateTimeStyles = System.Globalization.DateTimeStyles.AdjustToUniversal Or System.Globalization.DateTimeStyles.AssumeUniversal
                    Date.TryParse(RawSdlS, System.Globalization.CultureInfo.InvariantCulture, Stl2, ShipDeadline)
                    If ShipDeadline <> Nothing Then ShipDeadline = ShipDeadline.AddHours(CInt(Vars.Var("OZ_TZOffset")))
                End If

                Dim Cust As String = ""
                Dim Phone As String = ""
                Dim City As String = ""
                Dim Addr As String = ""
                Dim CustObj As JObject = TryCast(P("customer"), JObject)
                If Not CustObj Is Nothing Then
                    If Not CustObj("name") Is Nothing Then Cust = CustObj("name").ToString()
                    If Not CustObj("phone") Is Nothing Then Phone = CustObj("phone").ToString()
                    Dim AddrObj As JObject = TryCast(CustObj("address"), JObject)
                    If Not AddrObj Is Nothing Then
                        If Not AddrObj("city") Is Nothing Then City = AddrObj("city").ToString()
                        If Not AddrObj("address_tail") Is Nothing Then Addr = AddrObj("address_tail").ToString()
                    End If
                End If
                ' The addressee block is used only when the customer block gave no name. When it
                ' is used, it overwrites phone, city and address as well.
                If Cust = "" AndAlso Not P("addressee") Is Nothing Then
                    Dim AddressObj As JObject = TryCast(P("addressee"), JObject)
                    If Not AddressObj Is Nothing Then
                        If Not AddressObj("name") Is Nothing Then Cust = AddressObj("name").ToString()
                        If Not AddressObj("phone") Is Nothing Then Phone = AddressObj("phone").ToString()
                        If Not AddressObj("city") Is Nothing Then City = AddressObj("city").ToString()
                        If Not AddressObj("address") Is Nothing Then Addr = AddressObj("address").ToString()
                    End If
                End If

                Dim CancelReason As String = ""
                Dim CancelObj As JObject = TryCast(P("cancellation"), JObject)
                If Not CancelObj Is Nothing AndAlso Not CancelObj("reason") Is Nothing Then CancelReason = CancelObj("reason").ToString()

                Dim ShopVal As String = ""
                If HasShopCol Then
                    ' The shop column gets the configured shop name, or the shop argument when
                    ' that is empty. If both are empty, 店铺 is not written.
                    ShopVal = CStr(Vars.Var("OZ_店名"))   ' 既定名
                    If ShopVal = "" Then ShopVal = TargetShop
                End If

                Dim Prods As JArray = TryCast(P("products"), JArray)
                Dim IndexCount As Integer = 0
                If Not Prods Is Nothing Then IndexCount = Prods.Count
                ' A posting with no products still yields one row, keyed by position, so its
                ' order-level data is stored.
                If IndexCount = 0 Then IndexCount = 1

                ' 一个商品一行
                For Ix As Integer = 0 To IndexCount - 1
                    Dim ProdObj As JObject = Nothing
                    If Not Prods Is Nothing AndAlso Ix < Prods.Count Then ProdObj = TryCast(Prods(Ix), JObject)
                    Dim ProductName As String = ""
                    Dim OfferId As String = ""   ' offer_id = Foxtable 的"SKU"
                    Dim SkuCode As String = ""     ' ozon sku = Foxtable 的"平台SKU"
                    Dim ItemQty As Integer = 0   ' 这一行（这件商品）的数量
                    Dim Price As Double = 0           ' 这一件商品的单价
                    If Not ProdObj Is Nothing Then
                        If Not ProdObj("name") Is Nothing Then ProductName = ProdObj("name").ToString()
                        If Not ProdObj("offer_id") Is Nothing Then OfferId = ProdObj("offer_id").ToString()
                        If Not ProdObj("sku") Is Nothing Then SkuCode = ProdObj("sku").ToString()
                        If Not ProdObj("quantity") Is Nothing Then Integer.TryParse(ProdObj("quantity").ToString(), ItemQty)
                        If Not ProdObj("price") Is Nothing Then Double.TryParse(ProdObj("price").ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, Price)
                    End If
                    OfferId = OfferId.Trim()
                    SkuCode = SkuCode.Trim()

                    ' 收集要下载图片的商品
                    Dim ImgKey As String = OfferId
                    If ImgKey = "" Then ImgKey = SkuCode
                    If ImgKey > "" AndAlso Not ImgSkus.Contains(ImgKey) Then ImgSkus.Add(ImgKey)

                    ' 按件定位唯一键：有offer_id用它（最稳），没有用ozon sku；
                    ' 都没有用标题（极少）；都空才按位置。同一件商品几行用#序号区分。
                    Dim KeyPart As String = OfferId
                    If KeyPart = "" Then KeyPart = SkuCode
                    If KeyPart = "" Then KeyPart = ProductName.Trim()
                    If KeyPart = "" Then KeyPart = "第" & (Ix + 1) & "件"
                    Dim Occ As Integer = 1
                    If PnSeenSku.ContainsKey(KeyPart) Then Occ = PnSeenSku(KeyPart) + 1
                    PnSeenSku(KeyPart) = Occ
                    Dim Uniq As String = Pn & "|" & KeyPart
                    If Occ > 1 Then Uniq = Pn & "|" & KeyPart & "#" & Occ

                    ' 按件比对：配上唯一键→更新；否则用本单里还没用过的行；都没有→新增
                    Dim R As DataRow = Nothing
                    ' A key hit is discarded if that row was already claimed in this run. Matching
                    ' then falls back to the first unclaimed row of the same posting. Rows whose
                    ' _Identify is 0 or unreadable are never picked by that fallback.
                    If KeyDict.ContainsKey(Uniq) Then
                        R = KeyDict(Uniq)
                        Dim PRid As Integer = 0
                        Try : PRid = CInt(R("_Identify")) : Catch : End Try
                        If PRid > 0 AndAlso UsedRows.ContainsKey(PRid) Then
                            R = Nothing
                        Else
                            If PRid > 0 Then UsedRows(PRid) = True
                        End If
                    End If
                    If R Is Nothing Then
                        For Each RC As DataRow In RowsInPn
                            Dim RId As Integer = 0
                            Try : RId = CInt(RC("_Identify")) : Catch : End Try
                            If RId > 0 AndAlso Not UsedRows.ContainsKey(RId) Then
                                R = RC : UsedRows(RId) = True : Exit For
                            End If
                        Next
                    End If
                    Dim IsNew As Boolean = False
                    If R Is Nothing Then
                        ' The new row is added to the posting's list so that a repeat of the same
                        ' posting later in ApiPostings can match it.
                        R = Tb.AddNew(1)
                        RowsInPn.Add(R)
                        IsNew = True
                    End If
                    ' The key now points at the chosen row, whether matched, reused or new.
                    KeyDict(Uniq) = R
                    If IsNew Then
                        AddCount += 1
                        If Not AddedPns.Contains(Pn) Then AddedPns.Add(Pn)
                    Else
                        UpdCount += 1
                    End If

                    ' 金额 = 单价 × 数量（OZON单价是卢布，×RubRate转人民币）
                    ' 商品里没有单价时，按位置回退到 financial_data.products；仍取不到就保持 0
                    Dim Amount As Double = Price * ItemQty
                    If Price <= 0 Then
                        Dim FinObj As JObject = TryCast(P("financial_data"), JObject)
                        If Not FinObj Is Nothing Then
                            Dim FinProds As JArray = TryCast(FinObj("products"), JArray)
                            If Not FinProds Is Nothing AndAlso Ix < FinProds.Count Then
                                Dim FinQty As Integer = 0
                                Dim FinPrice As Double = 0
                                If Not FinProds(Ix)("quantity") Is Nothing Then Integer.TryParse(FinProds(Ix)("quantity").ToString(), FinQty)
                                If Not FinProds(Ix)("price") Is Nothing Then Double.TryParse(FinProds(Ix)("price").ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, FinPrice)
                                If FinPrice > 0 Then
                                    Price = FinPrice
                                    If FinQty > 0 Then ItemQty = FinQty
                                    Amount = FinPrice * ItemQty
                                End If
                            End If
                        End If
                    End If
                    If Price <= 0 AndAlso Amount > 0 AndAlso ItemQty > 0 Then Price = Math.Round(Amount / ItemQty, 2)

                    ' A zero amount is counted only for real product entries, not the placeholder
                    ' row. The first such posting's products JSON, cut to 400 characters, is kept
                    ' for the result message.
                    If Amount <= 0 AndAlso (Not ProdObj Is Nothing) Then
                        ZeroPriceCount += 1
                        If ZeroPriceSample = "" AndAlso Not Prods Is Nothing Then ZeroPriceSample = Left(Prods.ToString(), 400)
                    End If
                    ' Conversion happens after the zero check, so the check sees rouble values.
                    ' With a rate of 0.08, price 500 becomes 40 and amount 1000 becomes 80, both
                    ' rounded to 2 decimals.
                    If Price > 0 Then Price = Math.Round(Price * RubRate, 2)
                    If Amount > 0 Then Amount = Math.Round(Amount * RubRate, 2)

                    ' --- 写回（唯一键"发货号|件键(#N)" 为身份）---
                    If HasSkuCol Then R("SKU") = OfferId
                    If HasSellerCol Then R("平台SKU") = SkuCode
                    If HasNameCol Then R("商品名称") = ProductName
                    If HasQtyCol Then R("数量") = ItemQty   ' 按件存各件数量
                    ' Price and amount are written only when positive, so an existing value
                    ' survives a reply without prices. The currency is still set to CNY.
                    If HasPriceCol AndAlso Price > 0 Then R("单价") = Price
                    If Amount > 0 Then R("金额") = Amount   ' 已按汇率折成人民币
                    R("币种") = "CNY"
                    Dim ItemSummary As String = ProductName
                    If ItemSummary = "" Then ItemSummary = OfferId
                    ' The summary is capped at 240 characters.
                    If ItemSummary.Length > 240 Then ItemSummary = ItemSummary.Substring(0, 240)
                    R("商品摘要") = ItemSummary   ' 本行商品摘要一定得是本行的，不是聚合的

                    R("发货号") = Pn
                    R("订单号") = OrderNumber   ' order_number
                    R("订单ID") = OrderId
                    R("平台状态") = CodeRaw
                    R("状态说明") = StDesc
                    ' 订单状态：只已取消/已签收是终态；其余状态卖家后台会随时变，所以跟接口走，只拦"硬倒退"。
                    ' （新流程里运输中及之后的新单根本不进表，这只是防御：整表仍存着全部历史，不删。）
                    Dim ExistLvl As String = ""
                    Try
                        If Not R("订单状态") Is Nothing Then ExistLvl = R("订单状态").ToString().Trim()
                    Catch
                    End Try
                    ' Status guard: a row already at 已取消 never changes. Otherwise the new label is
                    ' written when it is 已取消 or its level from the ranking helper is at least the
                    ' stored level. With a stored level of 3 and a new level of 2, the row keeps
                    ' its old status.
                    Dim ExistL As Integer = CInt(Functions.Execute("OZ状态级别", ExistLvl))
                    Dim NewL As Integer = CInt(Functions.Execute("OZ状态级别", NewZh))
                    If Not ExistLvl = "已取消" AndAlso (NewZh = "已取消" OrElse NewL >= ExistL) Then R("订单状态") = NewZh
                    R("履约方式") = FulfilMode
                    R("跟踪号") = TrackNo
                    R("发货方式") = DelMethod
                    R("承运商") = Provider
                    R("仓库") = Warehouse
                    ' Dates are written only when parsing succeeded, so a missing date does not
                    ' clear a stored one.
                    If OrderDate <> Nothing Then R("下单时间") = OrderDate
                    If ShipDeadline <> Nothing Then R("发货截止") = ShipDeadline
                    R("收件人") = Cust
                    R("电话") = Phone
                    R("城市") = City
                    R("地址") = Addr
                    R("取消原因") = CancelReason
                    R("同步时间") = Date.Now
                    If ShopVal > "" Then R("店铺") = ShopVal
                Next
            Next P

            ' A single save commits all added and changed rows.
            Tb.Save()
            ' The posting numbers added in this run are joined with "|" and left in Vars for other
            ' code to read.
            Try : Vars.Var("OZ_本次新增单号") = String.Join("|", AddedPns.ToArray()) : Catch : End Try

            ' ---------- 写一行同步日志 ----------
            Dim LogTb As DataTable = Nothing
            If DataTables.Contains("OZON同步日志") Then LogTb = DataTables("OZON同步日志")
            If Not LogTb Is Nothing Then
                Try
                    ' The duration is measured from OZ_TaskStart, which is set once the busy flag
                    ' is taken.
                    Dim LogR As DataRow = LogTb.AddNew(1)
                    LogR("同步时间") = Date.Now
                    LogR("开始日期") = D1
                    LogR("结束日期") = D2
                    LogR("履约方式") = FulfilMode
                    LogR("状态筛选") = StatusFilter
                    LogR("拉取条数") = ApiPostings.Count
                    LogR("耗时秒") = Math.Round((Date.Now - CDate(Vars.Var("OZ_TaskStart"))).TotalSeconds, 1)
                    LogR("结果") = "成功"
                    LogR("说明") = UpdateMode & "｜新增 " & AddCount & " 行 更新 " & UpdCount & " 行｜店铺 " & CStr(Vars.Var("OZ_ClientId"))
                    LogTb.Save()
                    ' 清理超过90天的旧日志
                    LogTb.DeleteFor("[同步时间] < #" & Date.Today.AddDays(-90) & "#")
                    LogTb.Save()
                Catch
                End Try
            End If

            Dim RetTxt As String = "〔同步流程版本：1028-一商品一行版〕新增 " & AddCount & " 行，更新 " & UpdCount & " 行（一个订单有多件商品时按件分行）"
            ' Skipped counts, window description and zero-price diagnostics are appended only when
            ' they apply.
            If SkipCount > 0 Then RetTxt &= "；运输中及以后的新单不进表，跳过 " & SkipCount & " 条"
            If WindowStartS > "" Then RetTxt &= "；拉取窗口：" & WindowStartS
            If ZeroPriceCount > 0 Then
                RetTxt &= "；有 " & ZeroPriceCount & " 行平台没回商品价格（金额只能写 0）"
                If ZeroPriceSample > "" Then RetTxt &= vbCrLf & "商品原文样本（诊断用）：" & ZeroPriceSample
            End If
            Try
                ' The image helper gets the distinct keys gathered above. Its message is appended,
                ' and an exception from it becomes a line of text rather than a failure.
                RetTxt &= vbCrLf & CStr(Functions.Execute("OZ图片下载", ImgSkus, False))
            Catch ex As Exception
                RetTxt &= vbCrLf & "商品图片下载出错：" & ex.Message
            End Try
            Return RetTxt
        Catch ex As Exception
            ' The message is saved in OZ_LastError, just as helper failures are, before it is
            ' returned.
            Vars.Var("OZ_LastError") = ex.Message
            Return "失败：" & ex.Message
        Finally
            Try
                ' Cleanup runs on every exit after the busy flag is set, including early returns
                ' and exceptions. Each step is wrapped on its own, so a UI error cannot stop
                ' OZ_Busy from being cleared.
                If Not Tb Is Nothing Then Tb.ResumeRedraw()
            Catch
            End Try
            Try
                RibbonMenu.StatusBar.ProgressBar.Visible = False
                RibbonMenu.StatusBar.ProgressBar.Value = 0
                RibbonMenu.StatusBar.Message1 = ""
                RibbonMenu.StatusBar.Message2 = ""
                Application.DoEvents()
                RibbonMenu.StatusBar.Refresh()
            Catch
            End Try
            Vars.Var("OZ_Busy") = False
        End Try
    End Function

End Module

' Ships a batch of checked Ozon FBS postings. It collects posting numbers from Args(0) or from
' checked table rows, groups them by the store in the 店铺 column, and within each store by the
' platform delivery method of the postings whose status is awaiting_deliver. For each method group
' it finds or creates a carriage, sets its postings, registers the courier contact, approves it,
' polls until the handover document is ready, downloads the container labels and the act PDF, and
' marks the local rows 已发运. Platform calls go through the OZ请求 function: a Nothing result counts
' as failure and the reason is read from Vars("OZ_LastError"), while the credentials come from
' Vars entries that OZ店铺 switches per store. A ledger file carries unconfirmed carriage ids
' between runs, Vars("OZ_Busy") blocks overlapping runs, and after the Finally block clears it the
' downloaded files are merged and printed or previewed, and the report is written to a log and
' returned.
Option Compare Text
Imports System.IO
Imports System.Windows.Forms
Imports Foxtable

Partial Public Module UserCode
    ' ===================================================================
    ' 菜单「转发运•发运单」。
    ' 1. 取被勾的订单，逐单查平台状态，只处理 awaiting_deliver 的，按配送方式分组。
    ' 2. 每组先找工作台里现成的货件，再查本地台账，都没有才新建货件。
    ' 3. 设货件组成 → 登记发运联系方式 → 确认发运 → 等平台生成发运单。
    ' 4. 下载外箱标签和发运单，把本地订单改成「已发运」，再打印外箱标签。
    ' ===================================================================

    Public Function OzShipmentDocument(ByVal Args() As Object) As Object
        ' Initialisation runs only when OZ_Host is unset. The host value is needed later, because
        ' the PDF downloads build their request URLs from Vars("OZ_Host") directly instead of
        ' going through OZ请求.
        If Vars("OZ_Host") Is Nothing Then
            Functions.Execute("OZ初始化")
        End If

        ' ---- 存放目录：项目目录下的「downmd」文件夹，没有就建 ----
        Dim downDir As String = ProjectPath & "downmd"
        ' Errors are swallowed here. If the folder cannot be created, the problem shows up later
        ' only when a PDF is written, and that write sits inside the per-document Try, so it is
        ' reported as a single failed download.
        Try
            If Not Directory.Exists(downDir) Then Directory.CreateDirectory(downDir)
        Catch
        End Try

        ' ---- 菜单按钮已收集好这些参数 ----
        ' Args(0)=勾选的单号清单（List(Of String)；为空时退回到表格勾选）；
        ' Args(1)=打印模式("打印"或"预览")；Args(2)=几个包裹(整数)；
        ' Args(3)=发运人姓名; Args(4)=发运人电话

        ' 结果日志写到这里
        Dim logFile As String = ProjectPath & "logtxt\OZ发运单结果.txt"
        ' 货件台账：配送方式 id|货件号，建好但还没确认的货件记在这里，下次先查台账复用
        Dim ledgerFile As String = ProjectPath & "logtxt\货件待确认.txt"

        ' ---- 同时只允许跑一个任务：上个任务没跑完就别开新的 ----
        If CBool(Vars("OZ_Busy")) Then
            ' The busy flag is only read at this point and is set much later, after the arguments
            ' are validated. So the early returns below never leave it stuck at True. CBool of an
            ' unset entry (Nothing) gives False, so the first run proceeds.
            Return "上一次任务还没跑完，等它出结果再来。"
        End If


        ' Only the exact value "预览" (compared without regard to case under Option Compare Text)
        ' selects preview later. Any other value, including a missing or blank one, leads to the
        ' printing path.
        Dim printMode As String = "打印"
        If Args.Length >= 2 AndAlso Args(1) IsNot Nothing Then printMode = CStr(Args(1)).Trim
        If printMode = "" Then printMode = "打印"


        ' The package count is sent as containers_count when the carriage is approved. Text that
        ' does not parse, zero, or a negative number falls back to 1; for example "3 " gives 3,
        ' while "0" or "abc" give 1.
        Dim packageCount As Integer = 1
        If Args.Length >= 3 AndAlso Args(2) IsNot Nothing Then
            Dim pc As Integer = 0
            If Integer.TryParse(CStr(Args(2)).Trim, pc) AndAlso pc > 0 Then packageCount = pc
        End If
        If packageCount <= 0 Then packageCount = 1

        Dim contactName As String = ""
        Dim contactPhone As String = ""
        ' A missing name is replaced by a placeholder. A missing phone aborts the whole run before
        ' any platform call or file change, because contact registration is a required step before
        ' approval.
        If Args.Length >= 4 AndAlso Args(3) IsNot Nothing Then contactName = CStr(Args(3)).Trim
        If Args.Length >= 5 AndAlso Args(4) IsNot Nothing Then contactPhone = CStr(Args(4)).Trim
        If contactName = "" Then contactName = "发运人"
        If contactPhone = "" Then
            Return "缺少发运人电话：调用【OZ发运单】时请传 Args(3)=联系人、Args(4)=电话，这次什么都没做。"
        End If

        ' ---- 货件台账：配送方式 id -> 货件号 ----
        Dim ledger As New Dictionary(Of String, String)
        ' Each non-blank line is split on "|" into method id and carriage id, so "123|456" maps
        ' method 123 to carriage 456. Lines without a "|" are ignored, and a repeated method id
        ' keeps the last line's value. A read error leaves the ledger empty, and carriages are
        ' then looked up on the workbench or created anew.
        Try
            If File.Exists(ledgerFile) Then
                For Each ln As String In File.ReadAllLines(ledgerFile, System.Text.Encoding.UTF8)
                    Dim t As String = ln.Trim
                    If t = "" Then Continue For
                    Dim p() As String = t.Split("|"c)
                    If p.Length >= 2 Then ledger(p(0).Trim) = p(1).Trim
                Next
            End If
        Catch
        End Try

        ' ---- 从菜单入口取订单编号（Args(0)=List(Of String)）----
        Dim OrderIds As New List(Of String)
        Dim pickedText As String = "（菜单传进来的单号）"     ' 写日志用
        ' Args(0) is used only if it really is a List(Of String); any other type fails the TryCast
        ' and leaves OrderIds empty, which triggers the table fallback below. Blank entries and
        ' exact duplicates are dropped while the first-seen order is kept.
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then
            Dim pass = TryCast(Args(0), List(Of String))
            If pass IsNot Nothing Then
                For Each x2 As String In pass
                    Dim t As String = x2.Trim()
                    If t > "" AndAlso Not OrderIds.Contains(t) Then OrderIds.Add(t)
                Next
            End If
        End If

        ' OrderIds 为空时，才退回到表格勾选（Tables 遍历）
        Dim checkedTable As Table = Nothing
        ' When no list is passed in, the OZON订单 table is preferred if it has checked rows.
        ' Otherwise the first table in Tables with checked rows and a 发货号 column is used. Each
        ' probe is wrapped in Try so that one unreadable table does not stop the search.
        If OrderIds.Count = 0 Then
            Try
                If Tables("OZON订单").GetCheckedRows.Count > 0 Then
                    checkedTable = Tables("OZON订单")
                End If
            Catch
            End Try
            If checkedTable Is Nothing Then
                For Each t2 As Table In Tables
                    Try
                        If t2.GetCheckedRows.Count > 0 AndAlso t2.DataTable.DataCols.Contains("发货号") Then
                            checkedTable = t2 : Exit For
                        End If
                    Catch
                    End Try
                Next
            End If
            If checkedTable IsNot Nothing Then
                pickedText = "勾选（表 " & checkedTable.Name & "）"
                For Each row In checkedTable.GetCheckedRows
                    If row IsNot Nothing Then
                        Dim no As String = ""
                        ' A row whose 发货号 cannot be read leaves no empty, and such rows are
                        ' skipped, as are repeated numbers.
                        Try : no = row("发货号").ToString().Trim : Catch : End Try
                        If no > "" AndAlso Not OrderIds.Contains(no) Then OrderIds.Add(no)
                    End If
                Next
            End If
        End If

        ' With nothing to ship, the return text lists every open table with its checked-row count
        ' and whether it has a 发货号 column, so the user can see why no selection was found. Nothing
        ' else has been changed at this point.
        If OrderIds.Count = 0 Then
            Dim msg As New System.Text.StringBuilder
            msg.AppendLine("还没收到要发运的订单，所以什么都没做。")
            msg.AppendLine("")
            msg.AppendLine("现场情况（表格 / 勾选行数 / 有没有「发货号」列）：")
            Dim anyTbl As Boolean = False
            For Each t As Table In Tables
                anyTbl = True
                ' -1 is a marker meaning the checked-row count could not be read; it is printed as
                ' （读不到） instead of a number.
                Dim tc As Integer = -1
                Try : tc = t.GetCheckedRows.Count : Catch : End Try
                Dim hasCol As String = "没有"
                Try
                    If t.DataTable.DataCols.Contains("发货号") Then hasCol = "有"
                Catch
                End Try
                msg.AppendLine("  " & t.Name & "：勾选 " & If(tc < 0, "（读不到）", tc.ToString) & " 行，发货号列 " & hasCol)
            Next
            If Not anyTbl Then msg.AppendLine("  （Tables 里一张表都没有）")
            msg.AppendLine("")
            msg.AppendLine("→ 表里一行勾选都没有：请先在表格最左边的小方框里勾选要发运的货品，再点【转发运•发运单】。")
            msg.AppendLine("→ 明明勾了却显示 0：说明勾的是另一个窗口里的表，或者表格开了筛选、勾的行被筛掉了。")
            Return msg.ToString
        End If

        Dim ozsheet As Foxtable.DataTable = Nothing
        If DataTables.Contains("OZON订单") Then ozsheet = DataTables("OZON订单")
        ' The local order table is required both to find each posting's store and to write back
        ' the shipped status. Without it the run stops before any platform call.
        If ozsheet Is Nothing Then Return "失败：缺少【OZON订单】表（先在项目里建好这张表，或确认外部数据源 ozdb 里有它）"
        Dim hasShopCol As Boolean = ozsheet.DataCols.Contains("店铺")
        Dim OrderShop As New Dictionary(Of String, String)
        For Each no As String In OrderIds
            ' Single quotes are doubled so that a posting number containing an apostrophe cannot
            ' break the filter expression. Find returns only the first matching row. A posting
            ' that is not found, or a table without a 店铺 column, gives an empty store.
            Dim drf As Foxtable.DataRow = ozsheet.Find("[发货号] = '" & no.Replace("'", "''") & "'", "", 0)
            If drf IsNot Nothing AndAlso hasShopCol Then
                Dim sp As String = ""
                Try : sp = drf("店铺").ToString.Trim : Catch : End Try
                OrderShop(no) = sp
            Else
                OrderShop(no) = ""
            End If
        Next
        ' shopList keeps the order in which stores first appear among the selected postings, so
        ' stores are processed in that order. The empty store collects every posting without a
        ' known store.
        Dim shopList As New List(Of String)
        Dim shopOrders As New Dictionary(Of String, List(Of String))
        For Each no As String In OrderIds
            Dim sp As String = OrderShop(no)
            If Not shopOrders.ContainsKey(sp) Then shopOrders(sp) = New List(Of String) : shopList.Add(sp)
            shopOrders(sp).Add(no)
        Next

        Dim resultText As New System.Text.StringBuilder
        resultText.AppendLine("发运单〔版本：1031-发运单i•联系方式修正版〕  共 " & OrderIds.Count & " 单（" & pickedText & "），按 " & packageCount & " 个包裹确认")
        resultText.AppendLine("存放目录：" & downDir)
        resultText.AppendLine("")

        ' These collections feed the final summary. err holds one line per failed posting, skipped
        ' and statusStat cover postings not in awaiting_deliver, printQueue holds at most one PDF
        ' per approved group, and unsavedOrderIds records approved postings whose local status
        ' change could not be saved.
        Dim doneCount As Integer = 0
        Dim err As New List(Of String)
        Dim skipped As New List(Of String)
        Dim statusStat As New Dictionary(Of String, Integer)
        Dim printQueue As New List(Of String)
        Dim allOkOrderIds As New List(Of String)
        Dim unsavedOrderIds As New List(Of String)

        ' The busy flag is set only here. All of the shipping work runs inside this Try, whose
        ' Finally clears the flag, so an unexpected exception still allows a later run. The
        ' printing section after the Finally runs with the flag already cleared.
        Vars("OZ_Busy") = True
        Try
            Try
                ' Status-bar updates are each wrapped in an empty Catch so that a missing or
                ' closed status bar cannot stop shipping. DoEvents lets the window repaint during
                ' this long run, which happens entirely on the calling thread.
                RibbonMenu.StatusBar.ProgressBar.Visible = True
                RibbonMenu.StatusBar.ProgressBar.Value = 0
                RibbonMenu.StatusBar.Message1 = "正在准备发运…"
                RibbonMenu.StatusBar.Message2 = "0%"
                Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
            Catch : End Try
            For Each shop As String In shopList
                Dim shopRows As List(Of String) = shopOrders(shop)
                Dim shopKey As String = shop
                If shopKey = "" Then shopKey = "（未标店铺）"
                Try
                    ' An empty store name runs 确保 instead of a switch, so those postings use
                    ' whatever store credentials that call leaves in place. Exceptions from the
                    ' call are swallowed; success is judged only by the check below.
                    If shop > "" Then Functions.Execute("OZ店铺", "切换", shop) Else Functions.Execute("OZ店铺", "确保")
                Catch : End Try
                ' Whether the switch worked is judged only by Vars("OZ_ClientId") being non-empty
                ' afterwards. If it is empty, every posting of this store is reported as failed
                ' and the store is skipped without any platform call.
                If CStr(Vars("OZ_ClientId")) = "" Then
                    For Each no As String In shopRows
                        err.Add(no & "  切换店铺密钥失败：" & CStr(Vars("OZ_LastError")))
                    Next
                    Continue For
                End If

                resultText.AppendLine("---------- 店铺：" & shopKey & "（" & shopRows.Count & " 单）----------")
                Dim methodIds As New List(Of String)
                Dim methodOrders As New Dictionary(Of String, List(Of String))
                Dim methodNames As New Dictionary(Of String, String)

                For Each no As String In shopRows
                    ' doneCount counts postings whose status has been checked, across all stores.
                    ' The bar therefore reaches 100% after the last status check, before carriages
                    ' are built. For example, posting 3 of 8 shows CInt(37.5) = 38%.
                    doneCount += 1
                    Try
                        RibbonMenu.StatusBar.ProgressBar.Value = CInt(doneCount * 100 / OrderIds.Count)
                        RibbonMenu.StatusBar.Message2 = CInt(doneCount * 100 / OrderIds.Count) & "%"
                        RibbonMenu.StatusBar.Message1 = "正在核对 " & no & "（" & doneCount & "/" & OrderIds.Count & "）"
                        Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                    Catch : End Try

                    ' Analytics and financial data are requested along with the posting. Of the
                    ' result, only status, delivery_method and shipment_date are read below.
                    Dim bodyPost As New Newtonsoft.Json.Linq.JObject
                    bodyPost("posting_number") = no
                    Dim fieldWithPost As New Newtonsoft.Json.Linq.JObject
                    fieldWithPost("analytics_data") = True
                    fieldWithPost("financial_data") = True
                    bodyPost("with") = fieldWithPost
                    Dim qOrd As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v3/posting/fbs/get", bodyPost, "fast"), Newtonsoft.Json.Linq.JObject)
                    If qOrd Is Nothing Then
                        err.Add(no & "  查订单失败：" & CStr(Vars("OZ_LastError"))) : Continue For
                    End If
                    Dim orderResult As Newtonsoft.Json.Linq.JObject = TryCast(qOrd("result"), Newtonsoft.Json.Linq.JObject)
                    ' A reply without a result object is logged with its first 200 characters, and
                    ' the posting moves on to the next one.
                    If orderResult Is Nothing Then err.Add(no & "  查订单返回里没有 result：" & Left(qOrd.ToString, 200)) : Continue For
                    Dim sts As String = ""
                    Dim tsSt As Newtonsoft.Json.Linq.JToken = orderResult("status")
                    If tsSt IsNot Nothing Then sts = tsSt.ToString.Trim
                    ' Under Option Compare Text this comparison ignores case. Postings in any
                    ' other status are not errors: they are listed in skipped and counted in
                    ' statusStat under their raw status text, which is empty when the platform
                    ' gives none.
                    If sts <> "awaiting_deliver" Then
                        Dim stsLabel As String = sts
                        If sts = "awaiting_packaging" Then stsLabel = "awaiting_packaging（还没打包，先用【打包完成】）"
                        If sts = "awaiting_registration" Then stsLabel = "awaiting_registration（还没确认订单）"
                        skipped.Add(no & "  平台状态=" & stsLabel)
                        If Not statusStat.ContainsKey(sts) Then statusStat(sts) = 0
                        statusStat(sts) += 1
                    Else
                        Dim mth As Newtonsoft.Json.Linq.JObject = TryCast(orderResult("delivery_method"), Newtonsoft.Json.Linq.JObject)
                        Dim ship As Newtonsoft.Json.Linq.JToken = orderResult("shipment_date")
                        If ship IsNot Nothing Then
                            Dim shipDate As DateTime
                            ' The shipment date is read as UTC (AssumeUniversal with
                            ' AdjustToUniversal) and then shown in this machine's local time. A
                            ' date that cannot be parsed simply produces no deadline line.
                            If DateTime.TryParse(ship.ToString.Trim, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, shipDate) Then
                                Dim shipDeadline As DateTime = shipDate.ToLocalTime
                                ' A passed deadline does not skip the posting. It only adds a
                                ' note, because a carriage that already exists on the platform can
                                ' still be found on the workbench and approved.
                                If DateTime.Now > shipDeadline Then
                                    resultText.AppendLine("  " & no & " 发货截止已过（北京时间 " & shipDeadline.ToString("MM-dd HH:mm") & "）。截单后 API 建不了新货件；")
                                    resultText.AppendLine("     若已在平台网页点「发运」建好待确认货件，本功能会找到它接着确认。")
                                Else
                                    resultText.AppendLine("  " & no & " 发货截止：北京时间 " & shipDeadline.ToString("MM-dd HH:mm") & "（还来得及）")
                                End If
                            End If
                        End If
                        Dim mthId As String = "" : Dim mthName As String = ""
                        If mth IsNot Nothing Then
                            Dim mid As Newtonsoft.Json.Linq.JToken = mth("id")
                            If mid IsNot Nothing Then mthId = mid.ToString.Trim
                            Dim mnm As Newtonsoft.Json.Linq.JToken = mth("name")
                            If mnm IsNot Nothing Then mthName = mnm.ToString.Trim
                        End If
                        ' Orders without a method id go to err. The rest are grouped by method id,
                        ' with methodIds keeping the first-seen order of groups.
                        If mthId = "" Then
                            err.Add(no & "  这单没有配送方式 id，无法建发运单。")
                        Else
                            If Not methodOrders.ContainsKey(mthId) Then
                                methodOrders(mthId) = New List(Of String)
                                methodNames(mthId) = mthName
                                methodIds.Add(mthId)
                            End If
                            methodOrders(mthId).Add(no)
                        End If
                    End If
                Next

                ' ---- 货件映射：工作台列表优先 → 台账 → 新建 ----
                For Each m2 In methodIds
                    ' m2 is the method id as text; it is the key for the ledger and is compared as
                    ' text with the ids in platform replies. meId is its numeric form for request
                    ' bodies, and it stays 0 if the text does not parse.
                    Dim nums As List(Of String) = methodOrders(m2)
                    Dim meId As Long = 0 : Long.TryParse(m2, meId)
                    Dim mName As String = methodNames(m2)
                    If mName = "" Then mName = m2

                    Try
                        RibbonMenu.StatusBar.Message1 = "正在建货件（" & mName & "，" & nums.Count & " 单）"
                        Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                    Catch : End Try
                    ' A targetCarriageId of 0 means no carriage has been chosen yet. The workbench
                    ' list, the ledger and creation are tried in that order. An oldPostingCount of
                    ' -1 means the workbench gave no posting counts, which forces the set-postings
                    ' step below.
                    Dim targetCarriageId As Long = 0
                    Dim bCarriageReused As Boolean = False
                    Dim oldPostingCount As Integer = -1
                    ' 工作台里本配送方式下第一张没取消的货件直接拿来用
                    Dim listTarget As New Newtonsoft.Json.Linq.JObject
                    ' Only the first 20 workbench entries for this delivery method are requested.
                    ' A usable carriage beyond that page is not seen.
                    listTarget("limit") = 20
                    Dim listTFilter As New Newtonsoft.Json.Linq.JObject
                    listTFilter("delivery_method_id") = meId
                    listTarget("filter") = listTFilter
                    Dim rowsList As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", _
                        "/v2/carriage/delivery/list", listTarget, "list"), Newtonsoft.Json.Linq.JObject)
                    If rowsList Is Nothing Then
                        resultText.AppendLine("  ！工作台接口没通（" & Left(CStr(Vars("OZ_LastError")), 200) & "），退回台账/直接建。")
                    Else
                        Dim methods As Newtonsoft.Json.Linq.JArray = TryCast(rowsList("methods"), Newtonsoft.Json.Linq.JArray)
                        If methods IsNot Nothing Then
                            For Each meItemToken As Newtonsoft.Json.Linq.JToken In methods
                                Dim meItem As Newtonsoft.Json.Linq.JObject = TryCast(meItemToken, Newtonsoft.Json.Linq.JObject)
                                If meItem Is Nothing Then Continue For
                                Dim midTok As Newtonsoft.Json.Linq.JToken = meItem("delivery_method_id")
                                ' Entries for other delivery methods are skipped by comparing the
                                ' id as text with m2.
                                If midTok Is Nothing OrElse midTok.ToString.Trim <> m2 Then Continue For
                                Dim mandatoryCount As Integer = 0
                                Dim optionalCount As Integer = 0
                                Dim mpcTok As Newtonsoft.Json.Linq.JToken = meItem("mandatory_packaged_count")
                                Dim opcTok As Newtonsoft.Json.Linq.JToken = meItem("optional_packaged_count")
                                If mpcTok IsNot Nothing Then Integer.TryParse(mpcTok.ToString(), mandatoryCount)
                                If opcTok IsNot Nothing Then Integer.TryParse(opcTok.ToString(), optionalCount)
                                ' The count is taken only when at least one of the two fields is
                                ' present. For example, 2 mandatory and 1 optional give 3, which
                                ' is later compared with the number of selected postings in this
                                ' group.
                                If mpcTok IsNot Nothing OrElse opcTok IsNot Nothing Then oldPostingCount = mandatoryCount + optionalCount
                                Dim carrs As Newtonsoft.Json.Linq.JArray = TryCast(meItem("carriages"), Newtonsoft.Json.Linq.JArray)
                                If carrs IsNot Nothing Then
                                    For Each cTok As Newtonsoft.Json.Linq.JToken In carrs
                                        Dim cAsObj As Newtonsoft.Json.Linq.JObject = TryCast(cTok, Newtonsoft.Json.Linq.JObject)
                                        If cAsObj Is Nothing Then Continue For
                                        Dim idTok As Newtonsoft.Json.Linq.JToken = cAsObj("id")
                                        Dim stTok As Newtonsoft.Json.Linq.JToken = cAsObj("status")
                                        Dim cId2 As Long = 0
                                        Dim cSt As String = ""
                                        If idTok IsNot Nothing Then Long.TryParse(idTok.ToString, cId2)
                                        If stTok IsNot Nothing Then cSt = stTok.ToString.Trim.ToLower
                                        ' Takes the first carriage with a positive id that is
                                        ' still unconfirmed ("new"), as the ledger fallback does.
                                        ' bCarriageReused = True here marks a reused carriage; the
                                        ' summary line reads it that way.
                                        If cId2 > 0 AndAlso cSt = "new" AndAlso targetCarriageId = 0 Then
                                            targetCarriageId = cId2
                                            bCarriageReused = True
                                        End If
                                    Next
                                End If
                                ' The search stops at the first entry matching this method, even
                                ' if that entry has no usable carriage. In that case
                                ' targetCarriageId stays 0 and the ledger is tried next.
                                Exit For
                            Next
                        End If
                        If targetCarriageId > 0 Then
                            resultText.AppendLine("  （工作台里有现成的未确认货件 " & targetCarriageId & "，直接用——网页建的也一样）")
                        End If
                    End If

                    ' The ledger entry is used only after carriage/get confirms the carriage is
                    ' still "new" and, when the reply names a method, that it is the same method.
                    ' A non-numeric or zero ledger id, or a failed get, falls through to creation
                    ' without a message.
                    If targetCarriageId = 0 Then
                        Dim cnum As String = ""
                        If ledger.ContainsKey(m2) Then cnum = ledger(m2)
                        If cnum > "" Then
                            Dim cid As Long = 0 : Long.TryParse(cnum, cid)
                            If cid > 0 Then
                                Dim cCheckB As New Newtonsoft.Json.Linq.JObject
                                cCheckB("carriage_id") = cid
                                Dim cGet As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/get", cCheckB, "fast"), Newtonsoft.Json.Linq.JObject)
                                If cGet IsNot Nothing Then
                                    Dim cInf As Newtonsoft.Json.Linq.JObject = cGet
                                    Dim infRes As Newtonsoft.Json.Linq.JObject = TryCast(cGet("result"), Newtonsoft.Json.Linq.JObject)
                                    ' The carriage/get reply is handled whether its fields sit
                                    ' under a result object or at the top level.
                                    If infRes IsNot Nothing Then cInf = infRes
                                    Dim curStToken As Newtonsoft.Json.Linq.JToken = cInf("status")
                                    Dim curSt As String = ""
                                    If curStToken IsNot Nothing Then curSt = curStToken.ToString.Trim.ToLower
                                    Dim infmidVal As Newtonsoft.Json.Linq.JToken = cInf("delivery_method_id")
                                    Dim sameMethod As Boolean = True
                                    ' A reply that has no delivery_method_id counts as the same
                                    ' method, so only an explicit mismatch prevents reuse.
                                    If infmidVal IsNot Nothing AndAlso infmidVal.ToString.Trim <> m2 Then sameMethod = False
                                    If curSt = "new" AndAlso sameMethod <> False Then
                                        targetCarriageId = cid
                                        bCarriageReused = True
                                        resultText.AppendLine("  （复用台账里建好但没确认的货件 " & targetCarriageId & "）")
                                    Else
                                        resultText.AppendLine("  （台账里的货件 " & cnum & " 状态已是 " & If(curSt = "", "未知", curSt) & "，不再复用）")
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If targetCarriageId = 0 Then
                        Dim bzc As New Newtonsoft.Json.Linq.JObject
                        bzc("delivery_method_id") = meId
                        ' The departure date is the current moment in UTC, formatted as an ISO
                        ' timestamp with a literal Z. The invariant culture keeps the digits and
                        ' separators independent of the machine's regional settings.
                        bzc("departure_date") = DateTime.Now.ToUniversalTime.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture)
                        Dim rc As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/create", bzc, "fast"), Newtonsoft.Json.Linq.JObject)
                        If rc Is Nothing Then
                            For Each no As String In nums
                                ' Every posting in the group receives the same guidance, and the
                                ' group is abandoned. Continue For moves on to the next delivery
                                ' method, so these postings stay unshipped and their local rows
                                ' keep their current status.
                                err.Add(no & "  建货件失败：" & CStr(Vars("OZ_LastError")) & vbCrLf & "　　常见原因：这单的发货截止时间（OGL 店一般当天 13:00）过了，API 就建不了新货件。" & vbCrLf & "　　→ 到平台网页【FBS → 发运】点「发运」建一张，停在「待待确认」别点确认发货，" & vbCrLf & "　　   再点一次【转发运•发运单】，程序会找到那张货件接着把确认做完。")
                            Next
                            Continue For
                        End If
                        ' The new carriage id is read at the top level first, then under result.
                        ' It is parsed as Long, and an id that is missing or non-numeric counts as
                        ' failure.
                        Dim ctk As Newtonsoft.Json.Linq.JToken = rc("carriage_id")
                        If ctk Is Nothing Then
                            Dim rsult As Newtonsoft.Json.Linq.JObject = TryCast(rc("result"), Newtonsoft.Json.Linq.JObject)
                            If rsult IsNot Nothing Then ctk = rsult("carriage_id")
                        End If
                        If ctk IsNot Nothing Then Long.TryParse(ctk.ToString, targetCarriageId)
                        If targetCarriageId = 0 Then
                            For Each no As String In nums
                                err.Add(no & "  建货件没有返回货件号：" & Left(rc.ToString(), 200))
                            Next
                            Continue For
                        End If
                        ' The new id is recorded before postings, contact and approval are
                        ' attempted. If any of those steps fails, the next run can reuse this
                        ' carriage instead of creating another one. The whole file is rewritten
                        ' from the dictionary, so entries for other methods are kept. A write
                        ' error is ignored.
                        Try
                            ledger(m2) = targetCarriageId.ToString()
                            Dim ledSb As New System.Text.StringBuilder
                            For Each ent In ledger
                                ledSb.AppendLine(ent.Key & "|" & ent.Value)
                            Next
                            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ledgerFile))
                            File.WriteAllText(ledgerFile, ledSb.ToString, System.Text.Encoding.UTF8)
                        Catch : End Try
                        resultText.AppendLine("  已建货件 " & targetCarriageId & "（= 平台后台那张「未确认」的发货单）")
                    End If

                    ' ---- 货件组成：数量和勾选的不一样时，把货件组成改成只有勾选的这几单 ----
                    Dim listLinkedPost As New List(Of String)
                    ' Composition is sent only when the workbench posting count differs from the
                    ' number of selected postings. Equal counts, for example 3 and 3, are taken to
                    ' mean the carriage already holds this group, and the call is skipped. This
                    ' holds whichever of the three sources supplied the carriage.
                    If oldPostingCount <> nums.Count Then
                        Dim jsArrP As New Newtonsoft.Json.Linq.JArray
                        For Each numItemP2 As String In nums : jsArrP.Add(numItemP2) : Next
                        Dim jsObjP As New Newtonsoft.Json.Linq.JObject
                        jsObjP("carriage_id") = targetCarriageId
                        jsObjP("posting_numbers") = jsArrP
                        Dim rSetP As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/set-postings", jsObjP, "fast"), Newtonsoft.Json.Linq.JObject)
                        If rSetP Is Nothing Then
                            listLinkedPost.Add("改组成失败：" & CStr(Vars("OZ_LastError")))
                        Else
                            ' The reply must be an array with one entry per posting. If there is
                            ' no array, the composition cannot be verified, and the group is
                            ' blocked from approval.
                            Dim rArrP As Newtonsoft.Json.Linq.JArray = TryCast(rSetP("result"), Newtonsoft.Json.Linq.JArray)
                            If rArrP Is Nothing Then
                                listLinkedPost.Add("改组成的返回看不懂，没法确认货件里只有勾选这几单，所以没确认发运。原话：" & Left(rSetP.ToString, 300))
                            Else
                                Dim okLen As Integer = 0
                                For Each rRet As Newtonsoft.Json.Linq.JToken In rArrP
                                    Dim rObj As Newtonsoft.Json.Linq.JObject = TryCast(rRet, Newtonsoft.Json.Linq.JObject)
                                    If rObj Is Nothing Then Continue For
                                    Dim resTok As Newtonsoft.Json.Linq.JToken = rObj("result")
                                    Dim resOk As Boolean = False
                                    ' Each entry's result token is parsed as Boolean from its
                                    ' text, so JSON true passes. A missing or unparsable result
                                    ' counts as failure and records the posting number with the
                                    ' platform's error text.
                                    If resTok IsNot Nothing Then Boolean.TryParse(resTok.ToString, resOk)
                                    If resOk = False Then
                                        Dim pinToken As Newtonsoft.Json.Linq.JToken = rObj("posting_number")
                                        Dim errTok As Newtonsoft.Json.Linq.JToken = rObj("error")
                                        Dim pinStr As String = "" : Dim errStr As String = ""
                                        If pinToken IsNot Nothing Then pinStr = pinToken.ToString
                                        If errTok IsNot Nothing Then errStr = errTok.ToString
                                        listLinkedPost.Add(pinStr & "  " & errStr)
                                    Else
                                        okLen += 1
                                    End If
                                Next
                                ' A shortfall is reported only when no explicit failures were
                                ' listed. For example, 3 selected postings with 2 true entries and
                                ' no false ones give "只回了 2 单，少于勾选的 3 单".
                                If okLen < nums.Count AndAlso listLinkedPost.Count = 0 Then
                                    listLinkedPost.Add("改组成只回了 " & okLen & " 单，少于勾选的 " & nums.Count & " 单")
                                End If
                            End If
                        End If
                    End If

                    ' Any composition problem blocks the whole group. A carriage created in this
                    ' run is still in the ledger, so the next run tries it again.
                    If listLinkedPost.Count > 0 Then
                        For Each numItemP As String In nums : err.Add(numItemP & "  货件 " & targetCarriageId & " 已建但组成没设成功，未确认（没发运）：" & String.Join("；", listLinkedPost.ToArray())) : Next
                        Continue For
                    End If

                    ' ---- 登记发运联系方式：按几种字段写法依次试，有一种成功就停 ----
                    Dim namePart As String = contactName
                    Dim phonePart As String = contactPhone
                    ' Spaces, hyphens, parentheses and full-width spaces are removed; for example
                    ' "(12) 34-56" becomes "123456". The cleaned number is used in every contact
                    ' attempt and shown in the report.
                    Dim cleanPhoneNum As String = phonePart.Replace(" ", "").Replace("-", "").Replace("(", "").Replace(")", "").Replace("　", "")

                    resultText.AppendLine("  登记发运联系方式：联系人=" & namePart & "  电话=" & cleanPhoneNum)
                    Dim contactStored As Boolean = False
                    Dim contactTry As String = ""
                    Try
                        ' Four body shapes are tried in order, and the first call that returns a
                        ' reply counts as success. "name/phone" and "phone/name" carry the same
                        ' values and differ only in the order of the JSON properties. Each failed
                        ' attempt appends the platform error to contactTry.
                        Dim cFields() As String = New String() {"name/phone", "courier_name/courier_phone", "phone/name", "phone"}
                        For Each fld As String In cFields
                            Dim cpBody As New Newtonsoft.Json.Linq.JObject
                            cpBody("carriage_id") = targetCarriageId
                            Select Case fld
                                Case "name/phone"
                                    cpBody("name") = namePart : cpBody("phone") = cleanPhoneNum
                                Case "courier_name/courier_phone"
                                    cpBody("courier_name") = namePart : cpBody("courier_phone") = cleanPhoneNum
                                Case "phone/name"
                                    cpBody("phone") = cleanPhoneNum : cpBody("name") = namePart
                                Case "phone"
                                    cpBody("phone") = cleanPhoneNum
                            End Select
                            Dim cpRes As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/courier-contact/set", cpBody, "fast"), Newtonsoft.Json.Linq.JObject)
                            If cpRes IsNot Nothing Then
                                contactStored = True
                                resultText.AppendLine("  ✓ 联系方式已登记（字段写法：" & fld & "）") : Exit For
                            Else
                                contactTry &= "    [" & fld & "] " & Left(CStr(Vars("OZ_LastError")), 220) & vbCrLf
                            End If
                        Next
                    Catch ex As Exception
                        ' An exception ends the remaining attempts. The message is kept with the
                        ' earlier errors, and the status check below still runs.
                        contactTry &= "    [异常] " & ex.Message & vbCrLf
                    End Try
                    If contactStored = False Then
                        Try
                            Dim listCheckC As New Newtonsoft.Json.Linq.JObject
                            listCheckC("carriage_id") = targetCarriageId
                            Dim listGetCc As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/get", listCheckC, "fast"), Newtonsoft.Json.Linq.JObject)
                            ' As a fallback, the contact counts as set when carriage/get succeeds
                            ' and its reply text does not mention set_courier_contact anywhere.
                            ' Any successful reply without that text passes this test.
                            If listGetCc IsNot Nothing AndAlso listGetCc.ToString.Contains("set_courier_contact") = False Then
                                contactStored = True
                                resultText.AppendLine("  ✓ 平台那边联系方式已经是设好的（货件详情里不再要求 set_courier_contact），继续确认")
                            End If
                        Catch : End Try
                    End If
                    ' Without a registered contact the carriage is not approved. The group's
                    ' postings are reported as failed, their local rows are left unchanged, and
                    ' the carriage stays in the ledger if it was created in this run.
                    If contactStored = False Then
                        resultText.AppendLine("  ！联系方式没登记上，这次不确认（这单没发运，本地状态不动）：" & vbCrLf & contactTry)
                        For Each no As String In nums
                            err.Add(no & "  发运联系方式没登记上，未确认、没发运（平台原话见日志）：" & Left(contactTry.Replace(vbCrLf, " "), 300))
                        Next
                        Continue For
                    End If

                    ' ---- 确认发运（先带箱数，不行再查状态，再不带箱数试一次） ----
                    Dim rApprove As Newtonsoft.Json.Linq.JObject = Nothing
                    Dim approvedTry As String = ""
                    Dim approved As Boolean = False
                    Dim appPkgP2 As New Newtonsoft.Json.Linq.JObject
                    appPkgP2("carriage_id") = targetCarriageId
                    appPkgP2("containers_count") = packageCount
                    rApprove = CType(Functions.Execute("OZ请求", "/v1/carriage/approve", appPkgP2, "fast"), Newtonsoft.Json.Linq.JObject)
                    ' The first approve call includes containers_count. The same packageCount is
                    ' used for every delivery-method group in the run.
                    If rApprove IsNot Nothing Then approved = True Else approvedTry = CStr(Vars("OZ_LastError"))
                    If approved = False Then
                        Try
                            Dim listCheckB As New Newtonsoft.Json.Linq.JObject
                            listCheckB("carriage_id") = targetCarriageId
                            Dim listGetB As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/get", listCheckB, "fast"), Newtonsoft.Json.Linq.JObject)
                            If listGetB IsNot Nothing Then
                                Dim listInt As Newtonsoft.Json.Linq.JObject = listGetB
                                Dim listRes As Newtonsoft.Json.Linq.JObject = TryCast(listGetB("result"), Newtonsoft.Json.Linq.JObject)
                                If listRes IsNot Nothing Then listInt = listRes
                                Dim listSt As Newtonsoft.Json.Linq.JToken = listInt("status")
                                Dim listNewSt As String = ""
                                If listSt IsNot Nothing Then listNewSt = listSt.ToString.Trim.ToLower
                                ' A non-empty status other than "new" after a failed approve call
                                ' is treated as approved, unless it is a failed one ("cancelled",
                                ' "error"). Those, an empty status or "new" fall through to the
                                ' retry without containers_count.
                                If listNewSt <> "" AndAlso listNewSt <> "new" AndAlso listNewSt <> "cancelled" AndAlso listNewSt <> "error" Then
                                    approved = True : approvedTry = "（接口回了空响应，但货件状态已变成 " & listNewSt & "，算确认成功）"
                                End If
                            End If
                        Catch : End Try
                    End If
                    If approved = False Then
                        Dim rApp2 As New Newtonsoft.Json.Linq.JObject
                        rApp2("carriage_id") = targetCarriageId
                        ' The retry omits containers_count. If it succeeds, approvedTry is
                        ' cleared, so earlier errors do not appear in the report.
                        Dim rApprove2 As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/approve", rApp2, "fast"), Newtonsoft.Json.Linq.JObject)
                        If rApprove2 IsNot Nothing Then
                            approved = True : approvedTry = ""
                        Else
                            approvedTry &= vbCrLf & "（不带箱数再试一次也失败）" & vbCrLf & CStr(Vars("OZ_LastError"))
                        End If
                    End If
                    ' After both attempts fail, the current carriage JSON (its first 600
                    ' characters) is attached to each posting's error, and the group is abandoned
                    ' while the carriage is still unconfirmed.
                    If approved = False Then
                        Dim listCarrSt As String = ""
                        Try
                            Dim listChkD As New Newtonsoft.Json.Linq.JObject
                            listChkD("carriage_id") = targetCarriageId
                            Dim listCarrD As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v1/carriage/get", listChkD, "fast"), Newtonsoft.Json.Linq.JObject)
                            If listCarrD IsNot Nothing Then listCarrSt = vbCrLf & "货件现状：" & Left(listCarrD.ToString(), 600)
                        Catch : End Try
                        For Each no As String In nums
                            err.Add(no & "  确认货件失败（货件 " & targetCarriageId & " 仍是未确认，货没发出去）：" & approvedTry & listCarrSt)
                        Next
                        Continue For
                    End If

                    ' 已确认的货件从台账里去掉
                    Try
                        ' The entry is removed once approval succeeds, even when the carriage came
                        ' from the workbench rather than the ledger. The file is rewritten without
                        ' creating its folder, and a write error is ignored.
                        If ledger.ContainsKey(m2) Then ledger.Remove(m2)
                        Dim ledSb As New System.Text.StringBuilder
                        For Each ent In ledger
                            ledSb.AppendLine(ent.Key & "|" & ent.Value)
                        Next
                        File.WriteAllText(ledgerFile, ledSb.ToString, System.Text.Encoding.UTF8)
                    Catch : End Try

                    ' ---- 每 5 秒问一次发运单状态，最多 30 次 ----
                    Dim actStatus As String = ""
                    Dim anySucc As Integer = 0
                    ' The loop asks at most 30 times and waits 5 seconds before each request, so
                    ' the worst case is about 150 seconds plus request time. It stops early on
                    ' ready, error or cancelled. Otherwise the last status read is kept.
                    Do While anySucc < 30
                        anySucc += 1
                        Try
                            RibbonMenu.StatusBar.Message1 = "已确认发运，等平台生成发运单（第 " & anySucc & "/30 次询问）"
                            Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                        Catch : End Try
                        Dim anyStamp As DateTime = DateTime.Now
                        ' This wait sleeps in 300 ms steps and calls DoEvents between them, so the
                        ' window keeps repainting during the poll.
                        Do While (DateTime.Now - anyStamp).TotalSeconds < 5
                            Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                            System.Threading.Thread.Sleep(300)
                        Loop
                        Dim anyOrdC As New Newtonsoft.Json.Linq.JObject
                        ' The status request is keyed by the carriage id.
                        anyOrdC("id") = targetCarriageId
                        Dim anyOrdGet As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v2/posting/fbs/act/check-status", anyOrdC, "fast"), Newtonsoft.Json.Linq.JObject)
                        If anyOrdGet IsNot Nothing Then
                            Dim anyActInt As Newtonsoft.Json.Linq.JObject = TryCast(anyOrdGet("result"), Newtonsoft.Json.Linq.JObject)
                            If anyActInt IsNot Nothing Then
                                Dim anySt As Newtonsoft.Json.Linq.JToken = anyActInt("status")
                                ' actStatus changes only when a reply carries a status. A failed
                                ' request keeps the value from the previous round, so one network
                                ' error does not reset it.
                                If anySt IsNot Nothing Then actStatus = anySt.ToString.Trim
                            End If
                        End If
                        If actStatus = "ready" Then Exit Do
                        If actStatus = "error" OrElse actStatus = "cancelled" Then Exit Do
                    Loop

                    Dim reportPath As String = ""         ' 发运单
                    Dim containerTagPath As String = ""     ' 外箱标签
                    Dim anyDl As String = ""

                    ' Documents are downloaded only once the status is ready. Otherwise a note is
                    ' added, but the group still goes on to be marked shipped locally, because the
                    ' carriage is already approved.
                    If actStatus = "ready" Then
                        ' Credentials are read again here because the store switch for this group
                        ' may have replaced them. Empty values stop all downloads below.
                        Dim clientIdNow As String = CStr(Vars("OZ_ClientId"))
                        Dim apiKeyNow As String = CStr(Vars("OZ_ApiKey"))
                        Dim hostNow As String = CStr(Vars("OZ_Host"))
                        ' 交接单号：在今天的交接单列表里找本配送方式下没取消的那张
                        Dim handoverActId As Long = 0
                        Try
                            Dim lact As New Newtonsoft.Json.Linq.JObject
                            lact("limit") = 20
                            Dim lfltact As New Newtonsoft.Json.Linq.JObject
                            lfltact("date_from") = DateTime.Now.ToString("yyyy-MM-dd")
                            lfltact("date_to") = DateTime.Now.AddDays(1).ToString("yyyy-MM-dd")
                            lact("filter") = lfltact
                            Dim rLact As Newtonsoft.Json.Linq.JObject = CType(Functions.Execute("OZ请求", "/v2/posting/fbs/act/list", lact, "fast"), Newtonsoft.Json.Linq.JObject)
                            If rLact IsNot Nothing Then
                                Dim arrAct As Newtonsoft.Json.Linq.JArray = TryCast(rLact("result"), Newtonsoft.Json.Linq.JArray)
                                If arrAct IsNot Nothing Then
                                    For Each actit As Newtonsoft.Json.Linq.JToken In arrAct
                                        Dim aObj As Newtonsoft.Json.Linq.JObject = TryCast(actit, Newtonsoft.Json.Linq.JObject)
                                        If aObj Is Nothing Then Continue For
                                        Dim aMid As Newtonsoft.Json.Linq.JToken = aObj("delivery_method_id")
                                        Dim aStt As Newtonsoft.Json.Linq.JToken = aObj("status")
                                        Dim actId As Newtonsoft.Json.Linq.JToken = aObj("id")
                                        If aMid Is Nothing OrElse actId Is Nothing Then Continue For
                                        Dim aStt2 As String = ""
                                        If aStt IsNot Nothing Then aStt2 = aStt.ToString.Trim.ToLower
                                        If aMid.ToString.Trim = m2 AndAlso aStt2 <> "cancelled" Then
                                            Dim aActNum As Long = 0
                                            If Long.TryParse(actId.ToString, aActNum) AndAlso aActNum > 0 Then handoverActId = aActNum : Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Catch : End Try
                        If handoverActId > 0 Then resultText.AppendLine("  交接单号：" & handoverActId)

                        ' 先外箱标签后发运单；交接单号优先，货件号兜底
                        Dim pDocT(3) As String : Dim pDocI(3) As String : Dim pDocL(3) As String
                        Dim pDocN As Integer = 0
                        If handoverActId > 0 Then pDocT(pDocN) = "/v2/posting/fbs/act/get-container-labels" : pDocI(pDocN) = CStr(handoverActId) : pDocL(pDocN) = "箱标" : pDocN += 1
                        pDocT(pDocN) = "/v2/posting/fbs/act/get-container-labels" : pDocI(pDocN) = CStr(targetCarriageId) : pDocL(pDocN) = "箱标" : pDocN += 1
                        If handoverActId > 0 Then pDocT(pDocN) = "/v2/posting/fbs/act/get-pdf" : pDocI(pDocN) = CStr(handoverActId) : pDocL(pDocN) = "发运单" : pDocN += 1
                        pDocT(pDocN) = "/v2/posting/fbs/act/get-pdf" : pDocI(pDocN) = CStr(targetCarriageId) : pDocL(pDocN) = "发运单" : pDocN += 1
                        For pKind As Integer = 0 To pDocN - 1
                            If pDocL(pKind) = "箱标" AndAlso containerTagPath > "" Then Continue For
                            If pDocL(pKind) = "发运单" AndAlso reportPath > "" Then Continue For
                            If clientIdNow = "" OrElse apiKeyNow = "" OrElse hostNow = "" Then Exit For
                            Try
                                ' This sets TLS 1.2 for the whole process, not just this request.
                                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                                Dim pdfUrl As String = hostNow & pDocT(pKind)
                                Dim pdfReq As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(pdfUrl), System.Net.HttpWebRequest)
                                pdfReq.Method = "POST" : pdfReq.ContentType = "application/json"
                                pdfReq.Accept = "application/pdf, application/json"
                                pdfReq.Headers.Add("Client-Id", clientIdNow) : pdfReq.Headers.Add("Api-Key", apiKeyNow)
                                pdfReq.Timeout = 60000
                                ' The body is built by concatenation. This is valid JSON because
                                ' pDocI holds only the digits of a Long id.
                                Dim pdfBody As String = "{""id"":" & pDocI(pKind) & "}"
                                Dim pdfData() As Byte = System.Text.Encoding.UTF8.GetBytes(pdfBody)
                                pdfReq.ContentLength = pdfData.Length
                                Dim pdfStream2 As System.IO.Stream = pdfReq.GetRequestStream() : pdfStream2.Write(pdfData, 0, pdfData.Length) : pdfStream2.Close()
                                Dim pdfResp As System.Net.HttpWebResponse = CType(pdfReq.GetResponse(), System.Net.HttpWebResponse)
                                Dim pdfMs As System.IO.MemoryStream = New System.IO.MemoryStream()
                                ' The reply is copied into memory in 8 KB chunks, so it can be
                                ' checked as either PDF bytes or JSON before anything is written.
                                Dim pdfRStm As System.IO.Stream = pdfResp.GetResponseStream() : Dim pdfBuf(8191) As Byte : Dim pdfCount2 As Integer
                                Do
                                    pdfCount2 = pdfRStm.Read(pdfBuf, 0, pdfBuf.Length)
                                    If pdfCount2 <= 0 Then Exit Do
                                    pdfMs.Write(pdfBuf, 0, pdfCount2)
                                Loop
                                pdfRStm.Close() : Dim pdfAllBytes() As Byte = pdfMs.ToArray() : pdfMs.Close()
                                Dim pdfRespType As String = ""
                                Try
                                    If pdfResp.ContentType IsNot Nothing Then pdfRespType = pdfResp.ContentType
                                Catch
                                End Try
                                pdfResp.Close()
                                Dim pdfBinary As Boolean = False
                                ' The reply counts as a PDF if its first four bytes match the PDF
                                ' file signature or its content type mentions pdf. Otherwise it is
                                ' parsed as JSON, and a base64 file_content is looked for under
                                ' result or at the top level.
                                If pdfAllBytes.Length > 4 AndAlso pdfAllBytes(0) = &H25 AndAlso pdfAllBytes(1) = &H50 AndAlso pdfAllBytes(2) = &H44 AndAlso pdfAllBytes(3) = &H46 Then pdfBinary = True
                                If pdfRespType.ToLower.Contains("pdf") Then pdfBinary = True
                                Dim pdfSavePath As String = ""
                                If pdfBinary Then
                                    ' The file name uses the carriage id even when the act id was
                                    ' downloaded, plus the time to the minute. Two saves of the
                                    ' same kind and carriage within one minute therefore overwrite
                                    ' each other.
                                    pdfSavePath = System.IO.Path.Combine(downDir, pDocL(pKind) & "_" & CStr(targetCarriageId) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".pdf")
                                    File.WriteAllBytes(pdfSavePath, pdfAllBytes)
                                Else
                                    Dim pdfText As String = System.Text.Encoding.UTF8.GetString(pdfAllBytes)
                                    Dim pdfJson As Newtonsoft.Json.Linq.JObject = Nothing
                                    Try
                                        pdfJson = Newtonsoft.Json.Linq.JObject.Parse(pdfText)
                                    Catch
                                    End Try
                                    If pdfJson IsNot Nothing Then
                                        Dim pdfJo2 As Newtonsoft.Json.Linq.JObject = TryCast(pdfJson("result"), Newtonsoft.Json.Linq.JObject)
                                        If pdfJo2 Is Nothing Then pdfJo2 = pdfJson
                                        Dim pdfFc As Newtonsoft.Json.Linq.JToken = pdfJo2("file_content")
                                        If pdfFc IsNot Nothing Then
                                            Dim pdfEnc As String = pdfFc.ToString.Trim
                                            If pdfEnc > "" Then
                                                pdfSavePath = System.IO.Path.Combine(downDir, pDocL(pKind) & "_" & CStr(targetCarriageId) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".pdf")
                                                ' Invalid base64 makes FromBase64String throw. The
                                                ' surrounding Catch then reports this document as a
                                                ' failed download, and the remaining entries are
                                                ' still tried.
                                                File.WriteAllBytes(pdfSavePath, Convert.FromBase64String(pdfEnc))
                                            End If
                                        End If
                                    End If
                                End If
                                ' Nothing saved means the reply was neither a PDF nor JSON with
                                ' file content. The attempt is noted, and a later entry of the
                                ' same kind may still succeed.
                                If pdfSavePath > "" Then
                                    If pDocL(pKind) = "箱标" Then containerTagPath = pdfSavePath Else reportPath = pdfSavePath
                                    resultText.AppendLine("  " & pDocL(pKind) & "已下载（号 " & pDocI(pKind) & "）：" & System.IO.Path.GetFileName(pdfSavePath))
                                Else
                                    anyDl &= " " & pDocL(pKind) & "(号" & pDocI(pKind) & ")没拿到"
                                End If
                            Catch ex As Exception : anyDl &= " " & pDocL(pKind) & "(号" & pDocI(pKind) & ")下载失败：" & ex.Message : End Try
                        Next
                        If containerTagPath = "" AndAlso reportPath = "" Then
                            anyDl &= " 发运单和箱标都没下到，可到平台【发货 → 交接单】手动打印。"
                        End If
                    Else
                        ' This branch covers ready never being reached: error, cancelled, an empty
                        ' status, or a still-pending status after 30 rounds.
                        anyDl &= " 发运单没生成好（状态=" & actStatus & "），过几分钟到平台【发货 → 交接单】里还能打印，不影响发运。"
                    End If

                    ' docPath 决定「发运单号」列写回哪个 PDF 文件名，箱标优先于发运单
                    Dim docPath As String = If(containerTagPath > "", containerTagPath, reportPath)
                    ' The 发运单号 write-back happens only if the column exists and a document was
                    ' saved. The status change to 已发运 happens regardless.
                    Dim bShipNo As Boolean = False
                    If ozsheet IsNot Nothing AndAlso ozsheet.DataCols.Contains("发运单号") Then bShipNo = True
                    ' 本组订单改成「已发运」，并写回发运单号
                    If ozsheet IsNot Nothing Then
                        Try
                            ' Redraw is resumed in Finally even if Save throws. A save error is
                            ' reported; per-row write errors are swallowed, and rows not found are
                            ' skipped.
                            ozsheet.StopRedraw()
                            For Each no As String In nums
                                ' Select returns every row with this posting number, unlike the
                                ' earlier Find, so duplicate local rows are all updated.
                                For Each dr3 As Foxtable.DataRow In ozsheet.Select("[发货号] = '" & no.Replace("'", "''") & "'")
                                If dr3 IsNot Nothing Then
                                    Try
                                        dr3("订单状态") = "已发运"
                                        If bShipNo AndAlso docPath > "" Then
                                            dr3("发运单号") = System.IO.Path.GetFileName(docPath)
                                        End If
                                    Catch : End Try
                                End If
                                Next
                            Next
                            ' The table is saved once per group, after all edits. If saving fails,
                            ' the group's postings are recorded as unsaved, but they are still
                            ' counted as shipped below, since the platform approval has already
                            ' happened.
                            ozsheet.Save()
                        Catch exSave As Exception
                            unsavedOrderIds.AddRange(nums)
                            resultText.AppendLine("  ！本地状态没保存上：" & exSave.Message)
                        Finally
                            Try
                                ozsheet.ResumeRedraw()
                            Catch
                            End Try
                        End Try
                    End If

                    ' Postings count as shipped once their carriage is approved, whether or not
                    ' documents were downloaded or the local save succeeded.
                    For Each no As String In nums
                        allOkOrderIds.Add(no)
                    Next
                    ' At most one file per group is queued. The container labels are preferred,
                    ' and the act PDF is printed only when no label was downloaded.
                    If containerTagPath > "" Then
                        printQueue.Add(containerTagPath)
                    ElseIf reportPath > "" Then
                        printQueue.Add(reportPath)
                    End If
                    resultText.AppendLine("  ★ 已发运：" & nums.Count & " 单（货件号 " & targetCarriageId & "，按 " & packageCount & " 个包裹" & If(bCarriageReused, "，复用上次未确认的货件", "") & "）")
                    resultText.AppendLine("     发运单：" & If(reportPath > "", reportPath, "（没下到）"))
                    resultText.AppendLine("     外箱标签：" & If(containerTagPath > "", containerTagPath, "（没有）"))
                    If bShipNo AndAlso docPath > "" Then resultText.AppendLine("     已把「" & System.IO.Path.GetFileName(docPath) & "」写进订单表「发运单号」列（补打箱标就用它）")
                    If anyDl.Trim > "" Then resultText.AppendLine("     说明：" & anyDl.Trim)
                Next
            Next
        Catch ex As Exception
            resultText.AppendLine("") : resultText.AppendLine("整体出错：" & ex.Message)
        Finally
            Try
                RibbonMenu.StatusBar.ProgressBar.Visible = False
                RibbonMenu.StatusBar.ProgressBar.Value = 0
                RibbonMenu.StatusBar.Message1 = ""
                RibbonMenu.StatusBar.Message2 = ""
                Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
            Catch : End Try
            Vars("OZ_Busy") = False
        End Try

        ' Printing starts only after the Finally block, so the busy flag is already cleared and a
        ' printing error cannot affect the shipping results gathered above.
        If printQueue.Count > 0 Then
            resultText.AppendLine("") : resultText.AppendLine("---------- 打印外箱标签 ----------")
            ' 找 Edge
            Dim edgeExe As String = ""
            ' The browser is looked up at two fixed install paths first, then through the App
            ' Paths registry key. A read failure there leaves edgeExe empty and leads to the
            ' PDF-reader fallback.
            Dim edgePaths As New List(Of String)
            edgePaths.Add("C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe")
            edgePaths.Add("C:\Program Files\Microsoft\Edge\Application\msedge.exe")
            For Each ep As String In edgePaths
                If File.Exists(ep) Then edgeExe = ep : Exit For
            Next
            If edgeExe = "" Then
                Try
                    Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\msedge.exe")
                    ' Concatenating with "" turns a missing default registry value into an empty
                    ' string before Trim.
                    If reg IsNot Nothing Then edgeExe = (reg.GetValue(Nothing) & "").Trim
                Catch : End Try
            End If
            ' 多张外箱标签用 qpdf 合并成一个 PDF 再打印，合并不成就只打第一张
            Dim printFiles As String = printQueue(0)
            ' Merging is attempted only for two or more files. Earlier merged files in the folder
            ' are deleted first so they do not pile up.
            If printQueue.Count > 1 Then
                Try
                    For Each old1 In IO.Directory.GetFiles(downDir, "箱标合并_*.pdf") : IO.File.Delete(old1) : Next
                Catch : End Try
                Dim qpdfExe As String = "C:\OZON工具\qpdf\qpdf.exe"
                If File.Exists(qpdfExe) Then
                    Dim mergePath As String = System.IO.Path.Combine(downDir, "箱标合并_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf")
                    ' The argument list starts an empty document, adds every page of each queued
                    ' file in queue order, and names the output after the "--" separator. Each
                    ' path is quoted so that spaces in the folder name work.
                    Dim mergeArgs As String = "--empty --pages"
                    For Each f In printQueue : mergeArgs &= " """ & f & """" : Next
                    mergeArgs &= " -- """ & mergePath & """"
                    Try
                        Dim psmInfo As New ProcessStartInfo
                        psmInfo.FileName = qpdfExe : psmInfo.Arguments = mergeArgs : psmInfo.UseShellExecute = False : psmInfo.CreateNoWindow = True
                        Dim pmProc As Process = Process.Start(psmInfo)
                        ' The merged file is used only if the merge tool exits within 30 seconds
                        ' with code 0 and the output exists. Otherwise printFiles stays the first
                        ' queued file, and the other labels are not printed in this step.
                        If pmProc IsNot Nothing Then pmProc.WaitForExit(30000)
                        If pmProc IsNot Nothing AndAlso pmProc.HasExited AndAlso pmProc.ExitCode = 0 AndAlso File.Exists(mergePath) Then printFiles = mergePath
                    Catch : End Try
                End If
            End If
            If printMode = "预览" Then
                ' ===== 预览：用 Edge 新窗口打开，没有 Edge 就用默认程序打开 =====
                Try
                    If edgeExe > "" Then
                        Dim psInfo As New System.Diagnostics.ProcessStartInfo
                        psInfo.FileName = edgeExe
                        psInfo.Arguments = "--new-window """ & printFiles & """"
                        psInfo.UseShellExecute = False
                        Process.Start(psInfo)
                    Else
                        Process.Start(printFiles)
                    End If
                    ' Comparing with the first queued file tells whether the merged file, rather
                    ' than that single file, was opened.
                    If printFiles <> printQueue(0) Then
                        resultText.AppendLine("  已把 " & printQueue.Count & " 张标签合并打开预览：" & System.IO.Path.GetFileName(printFiles))
                    Else
                        resultText.AppendLine("  已打开：" & System.IO.Path.GetFileName(printFiles))
                    End If
                Catch ex As Exception : resultText.AppendLine("  打不开：" & ex.Message) : End Try
            ElseIf edgeExe > "" Then
                ' ===== 打印：Edge --new-window 打开箱标 PDF，等 3 秒后发 Ctrl+P 弹打印窗口，
                '             用户选好纸张尺寸后点打印 =====
                Try
                    Dim psInfo2nd As New System.Diagnostics.ProcessStartInfo
                    psInfo2nd.FileName = edgeExe
                    psInfo2nd.Arguments = "--new-window """ & printFiles & """"
                    psInfo2nd.UseShellExecute = False
                    Process.Start(psInfo2nd)
                    Dim stamp1 As DateTime = DateTime.Now
                    Do While (DateTime.Now - stamp1).TotalSeconds < 3
                        System.Threading.Thread.Sleep(100) : Application.DoEvents()
                    Loop
                    ' Ctrl+P is sent to whichever window has focus after a fixed 3-second wait. An
                    ' error from SendWait is ignored, and the report still says the print window
                    ' was shown.
                    Try : SendKeys.SendWait("^p") : Catch : End Try
                    If printFiles <> printQueue(0) Then
                        resultText.AppendLine("  已把 " & printQueue.Count & " 张标签合并弹出打印窗口：选好纸张尺寸，一次打印。")
                    Else
                        resultText.AppendLine("  已弹出打印窗口：选好纸张尺寸再点【打印】。")
                    End If
                Catch ex As Exception : resultText.AppendLine("  打印出错：" & ex.Message) : End Try
            Else
                ' 没有 Edge 时找本机的 PDF 阅读器来弹打印窗口，一个都没有就直接打开文件让用户手动打印
                Dim pdfTool As String = CStr(Vars("OZ_PdfTool"))
                ' A cached reader path that no longer exists is discarded. A newly found path is
                ' cached in Vars, so later runs skip the search.
                If pdfTool > "" AndAlso Not File.Exists(pdfTool) Then pdfTool = ""
                If pdfTool = "" Then
                    Dim pdfFallbacks As New List(Of String)
                    pdfFallbacks.Add("C:\OZON工具\SumatraPDF\SumatraPDF.exe")
                    pdfFallbacks.Add("C:\Program Files (x86)\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe")
                    pdfFallbacks.Add("C:\Program Files\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe")
                    pdfFallbacks.Add("C:\Program Files (x86)\Reader 11.0\Reader\AcroRd32.exe")
                    pdfFallbacks.Add("C:\Program Files\Adobe\Reader 11.0\Reader\AcroRd32.exe")
                    pdfFallbacks.Add("C:\Program Files\Adobe\Acrobat DC\Acrobat\Acrobat.exe")
                    pdfFallbacks.Add("C:\Program Files (x86)\Foxit Software\Foxit Reader\FoxitReader.exe")
                    pdfFallbacks.Add("C:\Program Files\Foxit Software\Foxit Reader\FoxitReader.exe")
                    pdfFallbacks.Add("C:\Program Files\SumatraPDF\SumatraPDF.exe")
                    For Each pdp2 As String In pdfFallbacks
                        If File.Exists(pdp2) Then pdfTool = pdp2 : Exit For
                    Next
                    If pdfTool > "" Then Vars("OZ_PdfTool") = pdfTool
                End If
                ' With no suitable program found, each queued file is opened with its default
                ' handler and the download folder is shown, so the user can print by hand.
                If pdfTool = "" Then
                    resultText.AppendLine("  这台电脑上没找到 Edge 和能自动打印的 PDF 软件，已帮你把文件打开，手动点打印即可：")
                    For Each p2 In printQueue
                        Try : Process.Start(p2) : Catch : End Try
                        resultText.AppendLine("   " & System.IO.Path.GetFileName(p2))
                    Next
                    Try : Process.Start("explorer.exe", downDir) : Catch : End Try
                Else
                    Dim pdfToolLower As String = System.IO.Path.GetFileName(pdfTool).ToLower
                    ' The argument style is chosen from the executable's file name alone: one
                    ' style for a name containing "sumatra", the /p style for every other reader.
                    If pdfToolLower.Contains("sumatra") Then
                        ' SumatraPDF：打印对话框
                        Dim pdfArgs As New System.Text.StringBuilder
                        ' All queued files go into one print-dialog invocation. The code waits up
                        ' to 180 seconds for the reader to exit, calling DoEvents every 300 ms.
                        pdfArgs.Append("-print-dialog -exit-when-done")
                        For Each p2 In printQueue : pdfArgs.Append(" """ & p2 & """") : Next
                        Try
                            Dim pInfo3 As New System.Diagnostics.ProcessStartInfo
                            pInfo3.FileName = pdfTool : pInfo3.Arguments = pdfArgs.ToString() : pInfo3.UseShellExecute = False : pInfo3.CreateNoWindow = True
                            Dim pProc3 As Process = Process.Start(pInfo3)
                            If pProc3 IsNot Nothing Then
                                Dim t0 As DateTime = DateTime.Now
                                Do While pProc3.HasExited = False
                                    If (DateTime.Now - t0).TotalSeconds >= 180 Then Exit Do
                                    Threading.Thread.Sleep(300) : Application.DoEvents()
                                Loop
                            End If
                            resultText.AppendLine("  已弹出打印窗口（共 " & printQueue.Count & " 个文件）：选好纸张尺寸再点【打印】。")
                        Catch ex As Exception : resultText.AppendLine("  打印出错：" & ex.Message) : End Try
                    Else
                        ' Acrobat Reader / Foxit：/p 命令行参数让阅读器直接打开打印对话框
                        For Each p2 In printQueue
                            Try
                                Dim pInfo4 As New System.Diagnostics.ProcessStartInfo
                                ' The /p style takes one file per launch, so each queued file
                                ' starts its own reader process, with a 1.5-second pause between
                                ' launches.
                                pInfo4.FileName = pdfTool : pInfo4.Arguments = "/p """ & p2 & """" : pInfo4.UseShellExecute = False : pInfo4.CreateNoWindow = True
                                Process.Start(pInfo4) : Threading.Thread.Sleep(1500) : Application.DoEvents()
                                resultText.AppendLine("  已弹出打印窗口：" & System.IO.Path.GetFileName(p2))
                            Catch ex As Exception : resultText.AppendLine("  打印出错：" & System.IO.Path.GetFileName(p2) & "（" & ex.Message & "）") : End Try
                        Next
                    End If
                End If
            End If
        End If

        ' The summary counts postings, not groups. Postings that failed and were not shipped
        ' appear under 失败 with their reasons.
        resultText.AppendLine("") : resultText.AppendLine("========== 汇总 ==========")
        resultText.AppendLine("已确认发运：" & allOkOrderIds.Count & " 单")
        If statusStat.Count > 0 Then
            resultText.AppendLine("平台状态分布（这些不是待发运，所以没动）：")
            For Each ks As String In statusStat.Keys
                resultText.AppendLine("   " & If(ks = "", "（平台没给状态）", ks) & "：" & statusStat(ks) & " 单")
            Next
        End If
        If skipped.Count > 0 Then
            resultText.AppendLine("跳过：" & skipped.Count & " 单")
            For Each s In skipped
                resultText.AppendLine("   " & s)
            Next
        End If
        If err.Count > 0 Then
            resultText.AppendLine("失败：" & err.Count & " 单")
            For Each e In err
                resultText.AppendLine("   " & e)
            Next
        End If
        ' The locally updated count is shipped minus unsaved. For example, 5 shipped with 2
        ' unsaved reports 3 updated.
        If allOkOrderIds.Count > unsavedOrderIds.Count Then
            resultText.AppendLine("")
            resultText.AppendLine("本地这 " & allOkOrderIds.Count - unsavedOrderIds.Count & " 单的状态已改成「已发运」；点【同步订单】可以再把平台状态对一遍。")
        End If
        If unsavedOrderIds.Count > 0 Then resultText.AppendLine("本地有 " & unsavedOrderIds.Count & " 单的「已发运」没保存上；点【同步订单】可以按平台状态补回。")
        ' This hint appears only when every selected posting was skipped for its status, with no
        ' shipments and no failures.
        If allOkOrderIds.Count = 0 AndAlso err.Count = 0 AndAlso skipped.Count > 0 Then
            resultText.AppendLine("")
            resultText.AppendLine("★ 这次一单都没发运：被勾的单平台状态都不是「待发运」（awaiting_deliver）。")
            resultText.AppendLine("  正确顺序是：确认订单 → 状态变「等待打包」→ 点【打包完成】→ 状态变「已打包」→ 再点【转发运•发运单】。")
        End If

        ' ===== 结果写到日志文件 =====
        Try
            Dim rlDir2 As String = System.IO.Path.GetDirectoryName(logFile)
            If Not IO.Directory.Exists(rlDir2) Then IO.Directory.CreateDirectory(rlDir2)
            ' The log file is overwritten on each run, so it holds only the latest result. A write
            ' failure is ignored, and the report is still returned.
            File.WriteAllText(logFile, resultText.ToString, System.Text.Encoding.UTF8)
        Catch : End Try

        ' The caller gets the same report that was written to the log, with the log path appended.
        Return resultText.ToString & vbCrLf & vbCrLf & "（完整结果也写到：" & logFile & "）"
    End Function

End Module

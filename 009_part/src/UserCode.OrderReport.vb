' Imports OZON order-status reports into the OZON订单 table. The CSV comes either from a path the
' caller passes, or from the OZON API: one report is requested per fulfilment scheme, polled until
' ready and downloaded to the temp folder. The files are parsed into lines grouped by posting
' number, checked against the expected layout, and merged into the table by matching existing rows
' on SKU-based keys, and a row's status may only advance. The shared variable OZ_Busy brackets the
' run so a second click is refused, and the Finally block clears it together with the status bar.
' After saving, the new posting numbers are stored for the next step, a sync-log row is written
' and product images are fetched; Option Compare Text makes every = and > string test below
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports Foxtable
Imports Newtonsoft.Json.Linq

Partial Public Module UserCode

    ''' <summary>
    ''' 【函数名】OZ订单报告导入
    ''' 【触发】按钮
    ''' 【参数】Args(0)=起始日期(Date) Args(1)=结束日期(Date) Args(2)=目标店铺(可选) Args(3)=报告文件路径(可选，CSV) Args(4)=履约方式筛选(FBS/FBO/空=全部)
    ''' 【返回】String 导入报告
    ''' 【作用】从 OZON「订单报告」导入订单，可申请 FBS、FBO 或两者的报告。申请报告后要等平台生成，失败时等待、重试。下载报告文件，解析所有状态行写入【OZON订单】表。
    ''' 这个函数，自己就可以完成所有流程。不需要再执行【OZ订单报告申请】和【OZ订单导入】了。
    ''' 【报告内容】一个 CSV，是订单的历史状态。每个发货号会有其经历的所有状态，逐行显示。有时也会有相同的行重复记录，只读一次。
    ''' </summary>
    Public Function OzImportOrderReport(ByVal Args() As Object) As Object
        ' Refuses to start while a previous run still holds OZ_Busy; the flag is only set further
        ' down, after the shop check, so these early returns leave it as it was.
        If CBool(Vars.Var("OZ_Busy")) Then
            Vars.Var("OZ_LastError") = "上一次任务还没跑完，请等它出结果再点。"
            Return ""
        End If
        ' OZ初始化 runs only when OZ_Host is still Nothing.
        If Vars.Var("OZ_Host") Is Nothing Then Functions.Execute("OZ初始化")

        '目标店铺
        Dim strShop As String = ""
        ' Each optional argument is read only when the array is long enough and the slot is not
        ' Nothing, so callers may pass shorter arrays.
        If Args.Length >= 3 AndAlso Args(2) IsNot Nothing Then strShop = CStr(Args(2)).Trim()
        '报告文件路径（可选）。传了就直接读这个文件，跳过“申请报告-等报告生成-下载”这套流程。
        Dim strFile As String = ""
        If Args.Length >= 4 AndAlso Args(3) IsNot Nothing Then strFile = CStr(Args(3)).Trim()
        '履约方式筛选（FBS/FBO/空=全部）
        Dim strModeFilter As String = "全部"
        If Args.Length >= 5 AndAlso Args(4) IsNot Nothing Then
            ' The text is upper-cased and searched, so values such as "fbs" or "FBS only" select
            ' FBS; FBS wins if both appear, and text containing neither keeps 全部.
            Dim strMode As String = UCase(CStr(Args(4)).Trim())
            If strMode.Contains("FBS") Then
                strModeFilter = "FBS"
            ElseIf strMode.Contains("FBO") Then
                strModeFilter = "FBO"
            End If
        End If
        ' lstSchema drives the report requests: both schemes in fbs-then-fbo order for 全部,
        ' otherwise the single lower-cased one, which becomes the delivery_schema filter value and
        ' part of the temp file name.
        Dim lstSchema As New List(Of String)
        If strModeFilter = "全部" Then
            lstSchema.Add("fbs")
            lstSchema.Add("fbo")
        Else
            lstSchema.Add(LCase(strModeFilter))
        End If

        '----------------------------------------------- 第一步：切换ozon店铺----------------------------------

        If strShop > "" Then
            ' Under Option Compare Text, strShop > "" is a non-empty test; a named shop is
            ' switched to, otherwise OZ店铺 is called with 确保, and a False result from either call
            ' aborts before the busy flag is set.
            If Not CBool(Functions.Execute("OZ店铺", "切换", strShop)) Then
                Vars.Var("OZ_LastError") = "切换店铺失败：" & CStr(Vars.Var("OZ_LastError"))
                Return ""
            End If
        Else
            If Not CBool(Functions.Execute("OZ店铺", "确保")) Then Return ""
        End If

        ' From here on every exit passes through the Finally block, which resets OZ_Busy;
        ' OZ_TaskStart is read back when the log row's elapsed seconds are computed.
        Vars.Var("OZ_Busy") = True
        Vars.Var("OZ_TaskStart") = DateTime.Now

        '----------------------------------------------- 第二步：申请ozon平台，生成订单报告----------------------------------

        Dim dt2 As DataTable = Nothing

        '预设返回值
        Dim strReturn As String = ""

        ' Outer Try: any exception becomes OZ_LastError with an empty return, and the Finally
        ' always restores redraw, the status bar and the busy flag.
        Try
            ' Status-bar updates are wrapped in empty Catch blocks throughout, so a missing or
            ' failing ribbon never stops the import.
            Try
                RibbonMenu.StatusBar.ProgressBar.Visible = True
                RibbonMenu.StatusBar.ProgressBar.Value = 0
                RibbonMenu.StatusBar.Message1 = "准备导入订单…"
                Application.DoEvents()
                RibbonMenu.StatusBar.Refresh()
            Catch
            End Try

            '-----------------------------------取csv文件-----------------------------------

            'lstFiles：要读的文件，(0)=文件地址，(1)=履约方式。strNotes：跳过、下载失败等说明
            Dim lstFiles As New List(Of String())
            ' strNotes collects per-scheme skip and download messages; it reaches the user only
            ' through OZ_LastError when no file at all could be obtained.
            Dim strNotes As String = ""
            ' A caller-supplied file bypasses the API; its scheme is the filter's lower-case
            ' value, or empty for 全部, which later lets new postings default to FBS.
            If strFile > "" Then
                If strModeFilter = "全部" Then
                    lstFiles.Add(New String() {strFile, ""})
                Else
                    lstFiles.Add(New String() {strFile, LCase(strModeFilter)})
                End If
            Else
                ' Args(0) and Args(1) are read only on this path; an array shorter than two or a
                ' value CDate cannot convert throws into the outer Catch.
                Dim dateFrom As DateTime = CDate(Args(0))
                Dim dateTo As DateTime = CDate(Args(1))
                ' Local times are converted to UTC and written with milliseconds and a trailing Z
                ' under the invariant culture, so the filter string does not depend on regional
                ' settings; a Date of Unspecified kind is treated as local by ToUniversalTime.
                Dim strEach_dateFrom As String = dateFrom.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", System.Globalization.CultureInfo.InvariantCulture)
                Dim strEach_DateTo As String = dateTo.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", System.Globalization.CultureInfo.InvariantCulture)
                '-----------------------------------向OZON平台请求生成报告-----------------------------------

                '每次只能请求一种履约方式（FBS或FBO）的报告，所以逐个申请。
                For Each strSchema As String In lstSchema
                    ' shorttype is only the upper-cased label used in status messages and notes.
                    Dim shorttype As String = UCase(strSchema)
                    Dim body As New JObject()
                    Dim filter As New JObject()
                    filter("processed_at_from") = strEach_dateFrom
                    filter("processed_at_to") = strEach_DateTo
                    ' The scheme is sent as a one-element array, matching the
                    ' one-scheme-per-request loop.
                    filter("delivery_schema") = New JArray(strSchema)
                    body("filter") = filter
                    body("language") = "DEFAULT"

                    ' These results are declared per scheme, so a failure for fbs does not carry
                    ' over into the fbo request.
                    Dim str_status As String = ""
                    Dim str_file As String = ""
                    Dim strReportCode As String = ""
                    Dim intPollTry As Int32 = 0
                    Dim intReportTry As Int32 = 0
                    Dim lastError As String = ""

                    ' Up to three create requests per scheme. The loop stops early on a missing or
                    ' malformed create response, on success with a file URL, or when polling ran
                    ' out without a failed status; only a reported failed status, or success
                    ' without a file, leads to another attempt.
                    Do While intReportTry < 3
                        intReportTry += 1

                        '第一次申请，直接申请；否则，等60秒再申请
                        If intReportTry > 1 Then
                            Try
                                RibbonMenu.StatusBar.Message1 = shorttype & "：平台生成报告失败，等 60 秒后自动重试（第 " & CStr(intReportTry) & "/3 次申请）…"
                                Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                            Catch
                            End Try
                            Dim tBackoff As DateTime = DateTime.Now
                            ' The 60-second back-off sleeps in half-second slices with DoEvents so
                            ' the window keeps repainting; a click meanwhile is refused by the
                            ' OZ_Busy check.
                            Do While (DateTime.Now - tBackoff).TotalSeconds < 60
                                Application.DoEvents()
                                System.Threading.Thread.Sleep(500)
                            Loop
                        Else
                            Try
                                RibbonMenu.StatusBar.Message1 = "第 1/4 步：向 OZON 申请 " & shorttype & " 订单报告…"
                                Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                            Catch
                            End Try
                        End If

                        '先申请生成报告，再用 code 获取 csv 下载网址。
                        Dim resp1 As JObject = Functions.Execute("OZ请求", "/v1/report/postings/create", body, "fast")
                        ' A Nothing response ends this scheme without retry; the reason is taken
                        ' from OZ_LastError, or a fixed text when that is empty.
                        If resp1 Is Nothing Then
                            lastError = CStr(Vars.Var("OZ_LastError"))
                            If lastError = "" Then lastError = "服务器没给原因"
                            Exit Do
                        End If

                        ' The create response must carry result.code; without it the first 200
                        ' characters of the raw response become the note.
                        Dim tokenCode As JToken = resp1.SelectToken("result.code")
                        If tokenCode Is Nothing Then
                            lastError = "服务器原话：" & Left(resp1.ToString(), 200)
                            Exit Do
                        End If
                        strReportCode = tokenCode.ToString()

                        '---------------------------------- 等报告生成好：每 10 秒询问一次，最多 30 次-----------------------------
                        str_status = ""
                        str_file = ""
                        intPollTry = 0
                        Dim strReport_errormessage As String = ""
                        ' Up to 30 queries ten seconds apart, so one request waits at most about
                        ' 300 seconds; three requests plus two 60-second back-offs bound a scheme
                        ' at roughly 1020 seconds of waiting.
                        Do While intPollTry < 30
                            intPollTry += 1
                            ' 进度：这一步 5%~50%
                            Try
                                ' Maps poll 1..30 onto 5..50%: on poll 15, 15*45/30 = 22.5, which
                                ' CInt rounds half to even to 22, so the bar shows 27 while
                                ' Message2 shows 22%.
                                RibbonMenu.StatusBar.ProgressBar.Value = 5 + CInt(intPollTry * 45 / 30)
                                RibbonMenu.StatusBar.Message2 = CStr(CInt(intPollTry * 45 / 30)) & "%"
                                RibbonMenu.StatusBar.Message1 = "第 2/4 步：" & shorttype & " 报告生成中（第 " & CStr(intPollTry) & "/30 次询问，第 " & CStr(intReportTry) & "/3 次申请）"
                                Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                            Catch
                            End Try

                            ' The wait comes before each query, so even the first status check is
                            ' ten seconds after the create call.
                            Dim t0 As DateTime = DateTime.Now ' 每次询问前等 10 秒，期间保持界面响应
                            While (DateTime.Now - t0).TotalSeconds < 10
                                Application.DoEvents()
                                RibbonMenu.StatusBar.Refresh()
                                System.Threading.Thread.Sleep(300)
                            End While

                            Dim bodyInfo As New JObject()
                            bodyInfo("code") = strReportCode
                            Dim resp2 As JObject = Functions.Execute("OZ请求", "/v1/report/info", bodyInfo, "fast")
                            ' A Nothing info response just uses up one poll; status and file are
                            ' overwritten only when their tokens exist, so the last seen values
                            ' survive.
                            If resp2 IsNot Nothing Then
                                Dim tok2 As JToken = resp2.SelectToken("result.status")
                                If tok2 IsNot Nothing Then str_status = tok2.ToString()
                                Dim tok3 As JToken = resp2.SelectToken("result.file")
                                If tok3 IsNot Nothing Then str_file = tok3.ToString()

                                ' success ends polling even when file is empty; failed stores
                                ' result.error, or a fixed text, and ends it; any other status
                                ' keeps polling.
                                If str_status = "success" Then Exit Do
                                If str_status = "failed" Then
                                    Dim terr As JToken = resp2.SelectToken("result.error")
                                    strReport_errormessage = If(terr Is Nothing, "未知原因", terr.ToString())
                                    Exit Do
                                End If
                            End If
                        Loop

                        ' The retry loop is left here only with both a success status and a
                        ' download URL.
                        If str_status = "success" AndAlso str_file > "" Then Exit Do

                        ' A reported failure falls through to another create request; a poll
                        ' timeout without a failure stops retrying, and the note gives the wait as
                        ' polls × 10 seconds, e.g. 30 polls gives 300 seconds.
                        If strReport_errormessage > "" Then
                            lastError = strReport_errormessage
                        ElseIf str_status <> "success" Then
                            lastError = "报告还没生成好（已等 " & CStr(intPollTry * 10) & " 秒，状态=" & str_status & "），报告编号 " & strReportCode
                            If strReportCode = "" Then lastError = "拿不到报告编号：" & CStr(Vars.Var("OZ_LastError"))
                            Exit Do
                        End If
                    Loop

                    ' A scheme that ended without success and a file is noted and skipped; the
                    ' other scheme is still requested.
                    If str_status <> "success" OrElse str_file = "" Then
                        If strNotes > "" Then strNotes &= vbCrLf
                        strNotes &= "【" & shorttype & "】导入跳过：" & lastError
                    Else

                        '-----------------------------------下载csv文件保存到本地-----------------------------

                        Try
                            RibbonMenu.StatusBar.ProgressBar.Value = 55
                            RibbonMenu.StatusBar.Message1 = "第 3/4 步：" & shorttype & " 报告已生成，正在下载…"
                            Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                        Catch
                        End Try

                        ' The name combines the scheme and a timestamp to the second, e.g.
                        ' ozon_postings_fbo_<yyyyMMdd_HHmmss>.csv, so fbs and fbo downloads made
                        ' in the same second still differ.
                        Dim strLocalPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ozon_postings_" & strSchema & "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv")

                        Try
                            'OZON 服务器有时会超时
                            Dim httpReq As Net.HttpWebRequest = Net.WebRequest.Create(str_file)
                            ' Timeout is in milliseconds, giving the request 120 seconds.
                            httpReq.Timeout = 120000
                            Dim httpResp As Net.HttpWebResponse = httpReq.GetResponse()
                            Dim fs As FileStream = File.Create(strLocalPath)
                            httpResp.GetResponseStream().CopyTo(fs)
                            fs.Close()
                            httpResp.Close()
                            ' Only a completed download is queued for parsing, tagged with its
                            ' lower-case scheme.
                            lstFiles.Add(New String() {strLocalPath, strSchema})
                        Catch exDl As Exception
                            If strNotes > "" Then strNotes &= vbCrLf
                            strNotes &= "【" & shorttype & "】下载失败：" & exDl.Message & vbCrLf &
                                "下载地址：" & str_file & vbCrLf &
                                "（可以把这个地址复制到浏览器手动下载，再把这个函数第 4 个参数填成文件路径来导入）"
                        End Try
                    End If
                Next

                ' With no file from any scheme the run stops; the Finally still clears the busy
                ' flag and the status bar.
                If lstFiles.Count = 0 Then
                    Vars.Var("OZ_LastError") = "报告（" & strModeFilter & "）没申请成功：" & vbCrLf & strNotes
                    Return ""
                End If
            End If

            '-----------------------------------解析csv文件，收集订单行-----------------------------

            '先把每个发货号的行都收齐（按文件顺序保存），再按发货号分组。
            '每个发货号在报告里可能有好几行（每个状态一行）。
            'lstPostings：发货号分组 → 行 → 列
            Dim lstPostings As New List(Of List(Of String()))
            '发货号 → lstPostings 中的索引
            Dim dicPostingIdx As New Dictionary(Of String, Integer)
            ' The scheme comes from the first file in which a posting appears; because fbs is
            ' requested before fbo, a posting present in both keeps fbs.
            Dim dicPostingSchema As New Dictionary(Of String, String) '发货号 → 履约方式
            Dim itemCount As Integer = 0 '读到的csv行数
            ' Keys combine the posting number with the whole raw line, so exact duplicate lines
            ' are dropped even across both files, while lines differing in any character are kept.
            Dim dicSeenRows As New Dictionary(Of String, Boolean) '重复行，只读一次
            For Each i1 As String() In lstFiles  'i1(0)=文件地址. i1(1)=履约方式
                Dim strFilePath As String
                Dim strFileSchema As String = ""
                strFilePath = i1(0)
                strFileSchema = i1(1)
                ' A missing path is only noted in strNotes, which the success path does not show;
                ' if every file is missing, the empty-data check below stops the run.
                If Not IO.File.Exists(strFilePath) Then
                    If strNotes > "" Then strNotes &= vbCrLf
                    strNotes &= "找不到文件（已跳过）：" & strFilePath
                    Continue For
                End If
                '-----------------------------------打开文件-----------------------------

                Dim strFileCon As String = IO.File.ReadAllText(strFilePath, System.Text.Encoding.UTF8)
                ' Drops a leading U+FEFF byte-order mark if one is still present after the read,
                ' so the first field is not polluted.
                If strFileCon.Length > 0 AndAlso strFileCon.Chars(0) = ChrW(65279) Then strFileCon = strFileCon.Substring(1)
                ' CRLF is folded to LF before splitting, so no stray CR ends up in a line's last
                ' column.
                Dim strRows() As String = strFileCon.Replace(vbCrLf, vbLf).Split(CChar(vbLf)) '第0行是表头。第1行起为内容

                ' Blank lines are skipped, including the empty string left after a trailing
                ' newline.
                For intRows As Int32 = 1 To strRows.Length - 1
                    Dim strEachRow As String = strRows(intRows)
                    If strEachRow.Trim = "" Then Continue For

                    Dim lstSpearate As New List(Of String)
                    Dim sbRow As New StringBuilder()
                    Dim inQuote As Boolean = False
                    Dim intChar As Int32 = 0
                    ' 逐字解析：引号内的;号不作分隔符，""是转义的双引号
                    Do While intChar < strEachRow.Length
                        ' Semicolon is the delimiter. Example: a;"b;c";"x""y" yields a, b;c and
                        ' x"y; quote characters are never copied except as the doubled form inside
                        ' a quoted field.
                        Dim cCurrent As Char = strEachRow.Chars(intChar)
                        If cCurrent = """"c Then
                            If inQuote AndAlso intChar + 1 < strEachRow.Length AndAlso strEachRow.Chars(intChar + 1) = """"c Then
                                sbRow.Append(""""c) '两个双引号，表示一个双引号字符
                                intChar += 2
                            Else
                                inQuote = Not inQuote '进入或离开引号
                                intChar += 1
                            End If
                        ElseIf cCurrent = ";"c AndAlso Not inQuote Then
                            lstSpearate.Add(sbRow.ToString())
                            sbRow.Length = 0
                            intChar += 1
                        Else
                            sbRow.Append(cCurrent)
                            intChar += 1
                        End If
                    Loop
                    ' The text after the last separator is always added, so a line with n unquoted
                    ' semicolons gives n+1 fields.
                    lstSpearate.Add(sbRow.ToString()) ' 最后一列

                    '至少要 21 列
                    If lstSpearate.Count < 21 Then Continue For

                    '发货号非空
                    Dim strPosting As String = lstSpearate(1).Trim()
                    ' Lines with fewer than 21 fields or an empty column 1 are dropped silently;
                    ' 21 fields cover the highest index read later, column 20 (quantity).
                    If strPosting = "" Then Continue For

                    '重复行跳过
                    Dim strRowKey As String = strPosting & "|" & strEachRow
                    ' Duplicates are removed before grouping, so they add neither to the posting's
                    ' lines nor to itemCount.
                    If dicSeenRows.ContainsKey(strRowKey) Then Continue For
                    dicSeenRows(strRowKey) = True

                    Dim idxPosting As Integer
                    ' The first time a posting is seen fixes its group index and scheme; its later
                    ' lines, even from the other file, are appended to the same group in file
                    ' order.
                    If dicPostingIdx.ContainsKey(strPosting) Then
                        idxPosting = dicPostingIdx(strPosting)
                    Else
                        idxPosting = lstPostings.Count
                        dicPostingIdx(strPosting) = idxPosting
                        dicPostingSchema(strPosting) = strFileSchema
                        lstPostings.Add(New List(Of String())) '发货号第一次出现时，才添加分组
                    End If
                    lstPostings(idxPosting).Add(lstSpearate.ToArray())
                    itemCount += 1
                Next
            Next

            ' Zero groups means no line passed the column-count, posting and duplicate checks.
            If lstPostings.Count = 0 Then
                Vars.Var("OZ_LastError") = "CSV 里没有读到有效数据行（每行至少要 21 列）。请确认导出的是订单报告。"
                Return ""
            End If

            '格式自检：取第一行数据，确认真的像"订单报告"。
            '判断第 2 列（发货号）是否包含 "-"，第 3 列是否符合日期格式
            Dim firstRow As String() = lstPostings(0)(0)
            Dim idnum As String = firstRow(1).Trim()
            Dim dateStr As String = firstRow(2).Trim()
            Dim ts As DateTime
            ' Only the very first accepted line is checked: column 1 must be at least eight
            ' characters long and contain a dash, and column 2 must parse exactly as yyyy-MM-dd
            ' HH:mm:ss; otherwise nothing is written.
            If Not (idnum.Length >= 8 AndAlso idnum.Contains("-") AndAlso
                    DateTime.TryParseExact(dateStr, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, ts)) Then
                Vars.Var("OZ_LastError") = "这份 CSV 的格式和预期不一样（第 2 列不像发货号「" & Left(idnum, 20) & "」，或第 3 列不是日期）。可能是 OZON 改了报告格式。" & vbCrLf &
                    "为防止写错数据已停止导入。把文件前两行内容发给维护者核对列号后再放开。"
                Return ""
            End If

            '-----------------------------------写入【OZON订单】------------------------------

            If DataTables.Contains("OZON订单") Then dt2 = DataTables("OZON订单")
            ' Without the target table nothing is written; the downloaded files stay in the temp
            ' folder.
            If dt2 Is Nothing Then
                Vars.Var("OZ_LastError") = "缺少【OZON订单】表：先在项目里建好这张表（列名见《00_改了什么》），或者确认外部数据源 ozdb 里已经有它。"
                Return ""
            End If
            '看表里有没有这些列
            Dim hasShop As Boolean = dt2.DataCols.Contains("店铺")
            Dim hasSKU As Boolean = dt2.DataCols.Contains("SKU")
            Dim hasProductId As Boolean = dt2.DataCols.Contains("平台SKU")
            Dim hasProductName As Boolean = dt2.DataCols.Contains("商品名称")
            Dim hasModel As Boolean = dt2.DataCols.Contains("规格型号")
            Dim hasColor As Boolean = dt2.DataCols.Contains("颜色")
            Dim hasQuantity As Boolean = dt2.DataCols.Contains("数量")
            Dim hasPrice As Boolean = dt2.DataCols.Contains("单价")

            '汇率（用于把报告里的卢布金额换成人民币）
            Dim rateCNY As Double = CDbl(Functions.Execute("OZ卢布汇率"))

            '可能之前按条件加载过，先改回全量加载，才能建索引、保存
            Try
                ' Clearing the filter and calling Load(True) brings all rows into memory before
                ' the index is built; a failure here is ignored and indexing runs on whatever is
                ' loaded.
                If dt2.LoadFilter > "" Then
                    dt2.LoadFilter = ""
                    dt2.Load(True)
                End If
            Catch
            End Try

            '-----------------------------------用共用函数建索引-----------------------------
            'dic_EachID1：发货号 → 表内行；dicKey2：发货号|SKU → 表内行
            Dim result() As Object = CType(Functions.Execute("OZ订单索引", dt2, hasSKU, hasProductId, hasProductName), Object())
            ' OZ订单索引 returns an Object array whose first two entries are cast to these
            ' dictionaries; any other shape makes the cast throw into the outer Catch.
            Dim dic_EachID1 As Dictionary(Of String, List(Of DataRow)) = CType(result(0), Dictionary(Of String, List(Of DataRow)))
            Dim dicKey2 As Dictionary(Of String, DataRow) = CType(result(1), Dictionary(Of String, DataRow))

            '后台表里已有的发货号
            Dim dicChecked As New Dictionary(Of String, Boolean)
            ' dicChecked holds every non-blank posting number that SQLGetValues returns from the
            ' backend table, independent of what is loaded; if the query fails the set stays empty
            ' and no posting is skipped for this reason.
            Try
                For Each idr As String In dt2.SQLGetValues("发货号", "", "")
                    If idr IsNot Nothing AndAlso idr.Trim() > "" Then
                        Dim strExistID As String = idr.Trim()
                        If Not dicChecked.ContainsKey(strExistID) Then dicChecked(strExistID) = True
                    End If
                Next
            Catch
            End Try

            ' Redraw stays suspended through the whole write loop; the Finally block calls
            ' ResumeRedraw.
            dt2.StopRedraw()
            Dim intAdded As Int32 = 0
            Dim intUpdated As Int32 = 0
            Dim intSkipped As Int32 = 0
            Dim lstNewPostings As New List(Of String)
            Dim dicStatus_Mapped As New Dictionary(Of String, Integer)
            Dim lstProductId As New List(Of String)
            Dim dtimeNow As DateTime = DateTime.Now
            ' _idx2 counts processed postings for the 60..95% progress range.
            Dim _idx2 As Int32 = 0

            ' dicUsedIdentify spans the whole run: a table row with a positive _Identify can be
            ' claimed by at most one report line across all postings; rows without a positive
            ' _Identify are never recorded here.
            Dim dicUsedIdentify As New Dictionary(Of Integer, Boolean)
            Dim dicProductSKU As New Dictionary(Of String, Int32) '本单内同一商品出现的次数

            '逐单
            For Each lstEachID As List(Of String()) In lstPostings
                _idx2 += 1
                Try
                    ' With 200 postings, posting 100 gives 100*35/200 = 17.5, which CInt rounds
                    ' half to even to 18, so the bar shows 78%.
                    RibbonMenu.StatusBar.ProgressBar.Value = 60 + CInt(_idx2 * 35 / lstPostings.Count)
                    RibbonMenu.StatusBar.Message2 = CStr(60 + CInt(_idx2 * 35 / lstPostings.Count)) & "%"
                    RibbonMenu.StatusBar.Message1 = "第 4/4 步：正在写入  " & _idx2 & " / " & lstPostings.Count & " 单"
                    Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
                Catch
                End Try

                '取第一行作为订单基本信息
                Dim lstRow As String() = lstEachID(0)

                ' Header fields come from the posting's first line in file order, and the status
                ' in its column 5 decides both the mapped status and which of the posting's lines
                ' are treated as products.
                Dim strID As String = lstRow(1).Trim() ' 第1列：发货号
                Dim strState_En_OZON As String = lstRow(5).Trim() ' 第5列：平台状态（俄文）
                Dim _status_lower As String = strState_En_OZON.ToLower()
                '把平台状态归类
                Dim strStatus_zipped As String = "" '订单状态
                Dim strStateDes_Zipped As String = "" '状态说明
                ' Substring tests run in order and the first match wins; the mapped 订单状态 may
                ' differ from 状态说明, as in the processing branch, and an unmatched status becomes
                ' 其他 with the raw text kept as the description.
                If _status_lower.Contains("отмен") Then ' 已取消
                    strStatus_zipped = "已取消"
                    strStateDes_Zipped = "已取消"
                ElseIf _status_lower.Contains("доставляется") Then ' 运输中
                    strStatus_zipped = "已发运"
                    strStateDes_Zipped = "已发运"
                ElseIf _status_lower.Contains("доставлен") Then ' 已签收
                    strStatus_zipped = "已签收"
                    strStateDes_Zipped = "已签收"
                ElseIf _status_lower.Contains("приёмка") OrElse _status_lower.Contains("приемка") Then ' 已打包
                    strStatus_zipped = "已打包"
                    strStateDes_Zipped = "已打包"
                ElseIf _status_lower.Contains("отгрузки") Then '等待打包
                    strStatus_zipped = "等待打包"
                    strStateDes_Zipped = "等待打包"
                ElseIf _status_lower.Contains("сборки") Then '等待备货
                    strStatus_zipped = "等待备货"
                    strStateDes_Zipped = "等待备货"
                ElseIf _status_lower.Contains("обработку") Then '处理中
                    strStatus_zipped = "等待备货"
                    strStateDes_Zipped = "等待打包"
                Else
                    strStatus_zipped = "其他"
                    strStateDes_Zipped = strState_En_OZON
                End If

                If dicStatus_Mapped.ContainsKey(strStatus_zipped) Then
                    dicStatus_Mapped(strStatus_zipped) += 1
                Else
                    dicStatus_Mapped(strStatus_zipped) = 1
                End If

                Dim lstIDRows As List(Of DataRow) = Nothing
                ' Registering the empty list means rows created below go into this same list,
                ' which the fallback match for the posting's later lines searches.
                If Not dic_EachID1.TryGetValue(strID, lstIDRows) Then
                    lstIDRows = New List(Of DataRow)
                    dic_EachID1(strID) = lstIDRows
                End If
                '表里（已加载部分）还没有这个发货号
                If lstIDRows.Count = 0 Then
                    '后台已有，不动
                    If dicChecked.ContainsKey(strID) Then
                        intSkipped += 1
                        Continue For
                    End If
                    '新单已发运、已签收或已取消，不再新增
                    If strStatus_zipped = "已发运" OrElse strStatus_zipped = "已签收" OrElse strStatus_zipped = "已取消" Then
                        ' Only postings still in a pre-shipment state create rows; a new posting
                        ' mapped to 已签收, for example, counts as skipped, while an existing posting
                        ' in that state is still updated.
                        intSkipped += 1
                        Continue For
                    End If
                End If

                ' The occurrence counter restarts for each posting, so #n suffixes number lines
                ' within one posting only.
                dicProductSKU.Clear()

                '第9列：订单金额
                Dim dOrderAmount As Double = 0
                ' The invariant culture makes the dot the decimal separator; an unparsable value
                ' leaves 0, which disables the order-amount fallback below.
                Double.TryParse(lstRow(9).Trim(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dOrderAmount)

                Dim strReportMode As String = "" '报告对应的履约方式
                ' An empty scheme, from a caller-supplied file with no filter, gives an empty
                ' report mode.
                If dicPostingSchema.ContainsKey(strID) Then strReportMode = UCase(dicPostingSchema(strID))

                Dim deliveryMode As String = ""
                Try
                    If lstIDRows.Count > 0 Then
                        ' The scheme already stored on the posting's first table row is used; a
                        ' failed read is swallowed and treated as empty.
                        deliveryMode = lstIDRows(0)("履约方式").ToString().Trim()
                    End If
                Catch
                End Try

                Dim strModeToWrite As String = ""
                ' A stored scheme is never overwritten. Otherwise the report's scheme is written;
                ' a posting with no table rows and no report scheme gets FBS; an existing posting
                ' with neither keeps an empty value.
                If deliveryMode = "" Then
                    '表里还没有履约方式，按报告的履约方式填写
                    If strReportMode > "" Then
                        strModeToWrite = strReportMode
                    ElseIf lstIDRows.Count = 0 Then
                        strModeToWrite = "FBS"
                    End If
                End If

                Dim dDateCreated As DateTime ' 下单时间
                Dim dateCreated As DateTime = DateTime.MinValue
                ' DateTime.MinValue marks an unparsable date, so that field is left unchanged
                ' below rather than overwritten.
                If DateTime.TryParseExact(lstRow(2).Trim(), "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dDateCreated) Then dateCreated = dDateCreated
                Dim dDateLast As DateTime '发货截止
                Dim dateLast As DateTime = DateTime.MinValue
                If DateTime.TryParseExact(lstRow(4).Trim(), "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dDateLast) Then dateLast = dDateLast

                Dim strShopName As String = ""
                If hasShop Then '店铺名（非必填）
                    ' The name comes from OZ_店名 and falls back to the shop argument; with neither
                    ' it stays empty and 店铺 is not written.
                    strShopName = CStr(Vars.Var("OZ_店名"))
                    If strShopName = "" Then strShopName = strShop
                End If

                '-----------------------------------逐行写入商品-----------------------------
                For rowIdx As Int32 = 0 To lstEachID.Count - 1
                    Dim currentRow As String() = lstEachID(rowIdx)
                    ' The report repeats the products once for each status the posting went
                    ' through; only the rows of the status read above are its product lines.
                    If currentRow(5).Trim() <> strState_En_OZON Then Continue For
                    Dim strEachProductName As String = currentRow(11).Trim()
                    Dim strEachModel As String = currentRow(12).Trim()
                    Dim strEachColor As String = currentRow(13).Trim()
                    Dim strEachProductId As String = currentRow(14).Trim()
                    Dim strEachSKU As String = currentRow(15).Trim()
                    '数量：不是正数时按 1 计
                    Dim quantity As Int32 = 0
                    ' A missing, zero, negative or non-numeric quantity becomes 1, so the
                    ' unit-price division below never divides by zero.
                    Int32.TryParse(currentRow(20).Trim(), quantity)
                    If quantity <= 0 Then quantity = 1

                    '收集要下载图片的商品：优先 SKU，没有时用平台SKU
                    Dim _key1 As String = strEachSKU
                    If _key1 = "" Then _key1 = strEachProductId
                    ' lstProductId collects each distinct key once across all postings, SKU first,
                    ' for the image download at the end.
                    If _key1 > "" AndAlso Not lstProductId.Contains(_key1) Then lstProductId.Add(_key1)

                    '匹配键：SKU → 平台SKU → 商品名称 → 第几件
                    Dim _bound As String = strEachSKU
                    If _bound = "" Then _bound = strEachProductId
                    If _bound = "" Then _bound = strEachProductName
                    ' With SKU, platform SKU and name all empty, the line's position in the
                    ' posting's full line list is used, e.g. 第3件 for index 2.
                    If _bound = "" Then _bound = "第" & CStr(rowIdx + 1) & "件"
                    Dim _idx As Int32 = 1
                    ' Example: posting P with two lines of SKU A gives the keys P|A and then
                    ' P|A#2, so each line maps to its own table row.
                    If dicProductSKU.ContainsKey(_bound) Then _idx = dicProductSKU(_bound) + 1
                    dicProductSKU(_bound) = _idx

                    '同一单里同一商品出现多次时，键加上序号
                    Dim _key As String = strID & "|" & _bound
                    If _idx > 1 Then _key = strID & "|" & _bound & "#" & _idx
                    Dim dr_i As DataRow = Nothing
                    ' A key hit is kept only if its row has not been claimed yet in this run; a
                    ' row whose _Identify is not positive is kept without being recorded.
                    If dicKey2.ContainsKey(_key) Then
                        dr_i = dicKey2(_key)
                        ' 一条表内行本次只用一次：已被占用的视为无效
                        Dim usedKey As Integer = 0
                        Try
                            usedKey = CInt(dr_i("_Identify"))
                        Catch
                        End Try
                        If usedKey > 0 Then
                            If dicUsedIdentify.ContainsKey(usedKey) Then
                                dr_i = Nothing
                            Else
                                dicUsedIdentify(usedKey) = True
                            End If
                        End If
                    End If
                    '再退一步：取该发货号下本次还没被占用的任意一行
                    If dr_i Is Nothing Then
                        ' The fallback claims the first row of this posting with an unclaimed
                        ' positive _Identify, so a line whose key changed reuses an existing row
                        ' instead of adding one.
                        For Each dr_exist As DataRow In lstIDRows
                            Dim usedKey2 As Integer = 0
                            Try
                                usedKey2 = CInt(dr_exist("_Identify"))
                            Catch
                            End Try
                            If usedKey2 > 0 AndAlso Not dicUsedIdentify.ContainsKey(usedKey2) Then
                                dr_i = dr_exist
                                dicUsedIdentify(usedKey2) = True
                                Exit For
                            End If
                        Next
                    End If

                    Dim productTypeCreated As Boolean = False
                    If dr_i Is Nothing Then
                        ' With no match at all, a new table row is added, kept in the posting's
                        ' list and counted, and the posting number is listed once in
                        ' lstNewPostings.
                        dr_i = dt2.AddNew(1)
                        lstIDRows.Add(dr_i)
                        productTypeCreated = True
                        intAdded += 1
                        If Not lstNewPostings.Contains(strID) Then lstNewPostings.Add(strID)
                    Else
                        intUpdated += 1
                    End If
                    ' The key now points at the chosen row, so the same key later in this run
                    ' resolves to it, still subject to the claim check.
                    dicKey2(_key) = dr_i

                    Dim dPrice As Double = 0
                    ' Column 18 is treated as the line total and divided by quantity: 300 for
                    ' quantity 2 gives unit 150 and amount 300, and a rate of 0.08 from OZ卢布汇率
                    ' turns them into 12 and 24. The column 9 order amount is used only when the
                    ' line has no price and the posting has exactly one line in the whole report.
                    Double.TryParse(currentRow(18).Trim(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dPrice)

                    Dim dAmount As Double = dPrice '金额
                    If dAmount <= 0 AndAlso lstEachID.Count = 1 AndAlso dOrderAmount > 0 Then dAmount = dOrderAmount
                    Dim dUnitPrice As Double = 0 '单价
                    If dPrice > 0 AndAlso quantity > 0 Then
                        dUnitPrice = Math.Round(dPrice / quantity, 2)
                    ElseIf dAmount > 0 AndAlso quantity > 0 Then
                        dUnitPrice = Math.Round(dAmount / quantity, 2)
                    End If
                    '没有金额时，用单价 × 数量
                    If dAmount <= 0 AndAlso dUnitPrice > 0 Then dAmount = Math.Round(dUnitPrice * quantity, 2)

                    '单价、金额都换成人民币
                    If dUnitPrice > 0 Then dUnitPrice = Math.Round(dUnitPrice * rateCNY, 2)
                    ' Zero values are never converted or written, so a line without any price
                    ' keeps the 单价 and 金额 the row already had.
                    If dAmount > 0 Then dAmount = Math.Round(dAmount * rateCNY, 2)

                    If hasSKU Then dr_i("SKU") = strEachSKU
                    If hasProductId Then dr_i("平台SKU") = strEachProductId
                    If hasProductName Then dr_i("商品名称") = strEachProductName
                    If hasModel Then dr_i("规格型号") = strEachModel
                    If hasColor Then dr_i("颜色") = strEachColor
                    If hasQuantity Then dr_i("数量") = quantity
                    If hasPrice AndAlso dUnitPrice > 0 Then dr_i("单价") = dUnitPrice
                    If dAmount > 0 Then dr_i("金额") = dAmount

                    '商品摘要：商品名称为空时用 SKU 代替，最长 240 字
                    Dim strName As String = strEachProductName
                    If strName = "" Then strName = strEachSKU
                    If strName.Length > 240 Then strName = strName.Substring(0, 240)
                    ' 商品摘要 is written even when empty, which happens when both name and SKU are
                    ' blank.
                    dr_i("商品摘要") = strName

                    dr_i("发货号") = strID
                    dr_i("订单号") = lstRow(0).Trim()
                    dr_i("平台状态") = strState_En_OZON
                    dr_i("状态说明") = strStateDes_Zipped

                    '订单状态只往前进；已取消的不再改；取消总是写入
                    Dim strExistStatus As String = ""
                    Try
                        If dr_i("订单状态") IsNot Nothing Then strExistStatus = dr_i("订单状态").ToString().Trim()
                    Catch
                    End Try
                    ' OZ状态级别 turns a status into a rank. A stored 已取消 is final; otherwise the new
                    ' status is written if it is 已取消 or ranks at least as high as the stored one,
                    ' so a lower-ranked status never replaces a higher one.
                    Dim intExistLevel As Int32 = CInt(Functions.Execute("OZ状态级别", strExistStatus))
                    Dim intNewLevel As Int32 = CInt(Functions.Execute("OZ状态级别", strStatus_zipped))
                    If strExistStatus <> "已取消" Then
                        If strStatus_zipped = "已取消" OrElse intNewLevel >= intExistLevel Then
                            dr_i("订单状态") = strStatus_zipped
                        End If
                    End If
                    If strModeToWrite > "" Then
                        dr_i("履约方式") = strModeToWrite
                    End If
                    ' Dates that failed to parse leave the existing values untouched.
                    If dateCreated <> DateTime.MinValue Then dr_i("下单时间") = dateCreated
                    If dateLast <> DateTime.MinValue Then dr_i("发货截止") = dateLast

                    '价格都换算成人民币，币种就是CNY。
                    dr_i("币种") = "CNY"
                    ' 同步时间 uses one timestamp for the whole run; 备注 is set only on rows created in
                    ' this run.
                    dr_i("同步时间") = dtimeNow
                    If productTypeCreated Then dr_i("备注") = "报告导入 " & dtimeNow.ToString("yyyy-MM-dd HH:mm")
                    If strShopName > "" Then dr_i("店铺") = strShopName
                Next
            Next

            ' A single Save after the loop stores every added and updated row; an exception in the
            ' loop means this call is never reached.
            dt2.Save()

            '-----------------------------------保存本次新增单号-----------------------------
            '供下一个函数 OZ订单回款同步 使用，只取本次新增的订单。
            Try
                ' Lists each posting that got a newly added row, joined with |, e.g. new postings
                ' A and B give A|B; an existing posting that only gained a new line appears too.
                Vars.Var("OZ_本次新增单号") = String.Join("|", lstNewPostings.ToArray())
            Catch
            End Try

            '-----------------------------------写【OZON同步日志】-----------------------------
            Dim t_Log As DataTable = Nothing
            ' The log is optional, and writing it is wrapped so that a log failure does not turn a
            ' successful import into an error.
            If DataTables.Contains("OZON同步日志") Then t_Log = DataTables("OZON同步日志")

            If t_Log IsNot Nothing Then
                Try
                    Dim lr As DataRow = t_Log.AddNew(1)
                    lr("同步时间") = dtimeNow
                    If strModeFilter = "全部" Then
                        lr("履约方式") = "FBS+FBO"
                    Else
                        lr("履约方式") = strModeFilter
                    End If
                    ' Date columns are written only if present; on the file path the caller's
                    ' first two arguments are stored as given.
                    If t_Log.DataCols.Contains("开始日期") AndAlso Args.Length >= 2 Then lr("开始日期") = Args(0)
                    If t_Log.DataCols.Contains("结束日期") AndAlso Args.Length >= 2 Then lr("结束日期") = Args(1)
                    lr("状态筛选") = "报告导入"
                    ' Elapsed seconds are measured from OZ_TaskStart and rounded to one decimal.
                    lr("耗时秒") = Math.Round((DateTime.Now - CDate(Vars.Var("OZ_TaskStart"))).TotalSeconds, 1)
                    lr("结果") = "成功"
                    Dim strFileHint As String = ""
                    For Each lu As String() In lstFiles
                        If strFileHint > "" Then strFileHint &= " + "
                        strFileHint &= lu(0)
                    Next
                    lr("说明") = "导入：" & strFileHint & "｜店铺 " & strShop
                    ' After this first Save, rows whose 同步时间 is earlier than today minus 90 days
                    ' are deleted, and a second Save stores the deletion.
                    t_Log.Save()
                    '只保留最近 90 天的日志
                    t_Log.DeleteFor("[同步时间] < #" & CStr(DateTime.Today.AddDays(-90)) & "#")
                    t_Log.Save()
                Catch
                End Try
            End If

            Dim sbFiles As New StringBuilder()
            sbFiles.AppendLine("报告文件（本次履约方式：" & strModeFilter & "）：")
            For Each lu1 As String() In lstFiles
                sbFiles.AppendLine("   " & lu1(0)) ' 列出csv文件
            Next

            '-----------------------------------下载商品图-----------------------------
            Try
                sbFiles.AppendLine("")
                ' The image helper receives every collected key and False; its returned text is
                ' appended to the report, and an error there is added as text instead of failing
                ' the import.
                sbFiles.AppendLine(CStr(Functions.Execute("OZ图片下载", lstProductId, False)))
            Catch ex As Exception
                sbFiles.AppendLine("商品图片下载出错：" & ex.Message)
            End Try

            ' Only a run that gets this far returns text; every early Return and the outer Catch
            ' give an empty string, with the reason in OZ_LastError.
            strReturn = sbFiles.ToString()
        Catch ex As Exception
            Vars.Var("OZ_LastError") = "导入过程出错：" & ex.Message
        Finally
            Try
                ' Pairs with StopRedraw above; the Nothing check covers runs that ended before the
                ' table was looked up.
                If dt2 IsNot Nothing Then dt2.ResumeRedraw()
            Catch
            End Try
            Try
                RibbonMenu.StatusBar.ProgressBar.Visible = False
                RibbonMenu.StatusBar.ProgressBar.Value = 0
                RibbonMenu.StatusBar.Message1 = ""
                RibbonMenu.StatusBar.Message2 = ""
                Application.DoEvents() : RibbonMenu.StatusBar.Refresh()
            Catch
            End Try
            ' Cleared in Finally so that errors and early returns inside the Try cannot leave the
            ' import locked.
            Vars.Var("OZ_Busy") = False
        End Try

        Return strReturn

    End Function

End Module

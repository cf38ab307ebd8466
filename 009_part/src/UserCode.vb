' Keeps the shared run settings and status lookups for OZON seller API calls, and sends every JSON
' request through one throttled, retrying routine. OZ初始化 fills the OO_00oOO.Vars entries once:
' host, intervals, retries and timestamps. On every run it rebuilds the status text and status
' mapping dictionaries and registers the row styles. OZ发JSON runs OZ初始化 itself when OZ_Host is
' missing, reads those entries, spaces requests per channel using the OZ_LastCall or
' OZ_LastCallFast timestamp, and retries 429 and 5xx answers. Callers get a JObject or Nothing,
' and read OZ_LastError for the reason when Nothing comes back.
Option Compare Text
Imports Foxtable
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module UserCode


    '==== 初始化（项目启动时执行一次，创建运行配置）====
    '作用是：把所有运行配置放进 OO_00oOO.Vars 全局变量，
    '后面所有函数都从这里取主机、限速、超时、状态映射——不要在别处写死数字。
    Public Function OZ初始化(ByVal Args() As Object) As Object
        ' The guard makes the defaults a one-time setup. Once OZ_Host exists, later runs keep
        ' whatever values were changed in the meantime, including timestamps and keys, while the
        ' dictionaries below are rebuilt on every run.
        If OO_00oOO.Vars.Var("OZ_Host") Is Nothing Then
            OO_00oOO.Vars.Var("OZ_Host") = "https://api-seller.ozon.ru"
            OO_00oOO.Vars.Var("OZ_ClientId") = ""          '密钥运行时再取，这里只留空位
            OO_00oOO.Vars.Var("OZ_ApiKey") = ""            '密钥不常驻内存，不在这里缓存
            OO_00oOO.Vars.Var("OZ_MinIntervalMs") = 6000    '两次请求至少间隔 6 秒
            OO_00oOO.Vars.Var("OZ_Wait429Sec") = 60         '遇到 429 限流时的默认等待秒数
            OO_00oOO.Vars.Var("OZ_TZOffset") = 8            '时区固定 Asia/Shanghai = UTC+8
            OO_00oOO.Vars.Var("OZ_TimeOutSec") = 30         '单次请求超时秒数
            OO_00oOO.Vars.Var("OZ_MaxRetry") = 5            '遇 429/5xx 的最大重试次数
            OO_00oOO.Vars.Var("OZ_LastError") = ""          '最近一次请求失败的原因
            OO_00oOO.Vars.Var("OZ_LastCall") = DateTime.MinValue  '上一次请求发出的时间（限速用）
            OO_00oOO.Vars.Var("OZ_LastCallFast") = DateTime.MinValue  '快速通道请求的独立计时
            OO_00oOO.Vars.Var("OZ_Busy") = False            '是否有同步任务在跑（防重复触发）
            OO_00oOO.Vars.Var("OZ_TaskStart") = DateTime.MinValue  '当前任务开始时间（超时判定）
            OO_00oOO.Vars.Var("OZ_PdfTool") = ""            'PDF 转换工具路径
            OO_00oOO.Vars.Var("OZ_PrintTool") = ""          '直接打印工具路径
        End If

        '■ OZON 订单英文状态 → 中文说明
        Dim statusText As New Dictionary(Of String, String)
        statusText("awaiting_registration") = "等待注册"
        statusText("acceptance_in_progress") = "正在验收"
        statusText("awaiting_approve") = "等待确认"
        statusText("awaiting_packaging") = "等待包装(备货)"
        statusText("awaiting_deliver") = "等待装运(待发运)"
        statusText("sent_by_seller") = "卖家已发货"
        statusText("delivering") = "干线运输中"
        statusText("driver_pickup") = "快递员派送中"
        statusText("delivered") = "已送达"
        statusText("cancelled") = "已取消"
        statusText("cancelled_with_compensation") = "已取消(已赔付)"
        statusText("arbitration") = "争议仲裁中"
        statusText("client_arbitration") = "买家发起争议"
        statusText("not_accepted") = "分拣中心未接收"
        OO_00oOO.Vars.Var("OZ_StatusText") = statusText

        '■ OZON 订单状态 → 本地状态
        '状态映射优先读【OZON状态映射】表（用户可在表里直接改二者对应）；表缺失时回退到下方硬编码。
        '本地状态取七种值（已签收/已打包/已取消/等待备货/等待打包/已发运/其他）。
        Dim statusMap As New Dictionary(Of String, String)
        Dim mapTable As Foxtable.DataTable = Nothing
        ' Without the mapping table, the map is built purely from the fallback list below.
        If OO_00oOO.DataTables.Contains("OZON状态映射") Then mapTable = OO_00oOO.DataTables("OZON状态映射")
        If mapTable IsNot Nothing Then
            For Each mr As Foxtable.DataRow In mapTable.DataRows
                Dim ozonKey As String = mr("ozon状态").ToString.Trim
                Dim localVal As String = mr("本地状态").ToString.Trim
                ' Blank keys or values are skipped, and the first row wins when the table repeats
                ' an OZON status. Under Option Compare Text, the > "" test is a case-insensitive
                ' non-empty check.
                If ozonKey > "" AndAlso localVal > "" AndAlso Not statusMap.ContainsKey(ozonKey) Then
                    statusMap(ozonKey) = localVal
                End If
            Next
        End If

        Dim hardStatusMap As New Dictionary(Of String, String)
        hardStatusMap("awaiting_registration") = "等待备货"
        hardStatusMap("acceptance_in_progress") = "等待备货"
        hardStatusMap("awaiting_approve") = "等待备货"
        hardStatusMap("awaiting_packaging") = "等待备货"
        hardStatusMap("awaiting_deliver") = "等待打包"
        hardStatusMap("sent_by_seller") = "已打包"
        hardStatusMap("delivering") = "已发运"
        hardStatusMap("driver_pickup") = "已发运"
        hardStatusMap("delivered") = "已签收"
        hardStatusMap("cancelled") = "已取消"
        hardStatusMap("cancelled_with_compensation") = "已取消"
        hardStatusMap("arbitration") = "其他"
        hardStatusMap("client_arbitration") = "其他"
        hardStatusMap("not_accepted") = "其他"

        '硬编码兜底：仅对尚不在映射表中的 OZON 状态生效
        For Each kv As KeyValuePair(Of String, String) In hardStatusMap
            ' Example: if the table maps only delivered to 已完成, delivered keeps 已完成 and the other
            ' thirteen statuses take the values above. Table rows for statuses not listed here are
            ' kept as well.
            If Not statusMap.ContainsKey(kv.Key) Then statusMap(kv.Key) = kv.Value
        Next
        ' Dictionary keys compare case-sensitively, unlike the module's Option Compare Text
        ' comparisons, so lookups need the exact OZON spelling.
        OO_00oOO.Vars.Var("OZ_StatusMap") = statusMap

        '■ 在【OZON订单】表里登记 7 种本地状态的样式（按名套用）
        Dim dtOrd As Foxtable.DataTable = OO_00oOO.DataTables("OZON订单")
        Try
            ' Each style name is "oz_" plus one of the seven local statuses, so a row's local
            ' status can pick its style by name. Any failure while adding a style is swallowed.
            dtOrd.AddUserStyle("oz_等待备货", Color.FromArgb(255, 236, 179), Color.FromArgb(120, 72, 0))
            dtOrd.AddUserStyle("oz_等待打包", Color.FromArgb(214, 233, 255), Color.FromArgb(0, 60, 140))
            dtOrd.AddUserStyle("oz_已打包", Color.FromArgb(208, 240, 232), Color.FromArgb(0, 90, 75))
            dtOrd.AddUserStyle("oz_已发运", Color.FromArgb(228, 220, 255), Color.FromArgb(70, 40, 150))
            dtOrd.AddUserStyle("oz_已签收", Color.FromArgb(216, 245, 216), Color.FromArgb(0, 100, 0))
            dtOrd.AddUserStyle("oz_已取消", Color.FromArgb(236, 236, 236), Color.FromArgb(110, 110, 110))
            dtOrd.AddUserStyle("oz_其他", Color.FromArgb(255, 220, 220), Color.FromArgb(150, 0, 0))
        Catch
        End Try
    End Function


    ' 唯一的"核心发 JSON"函数——所有 OZON 接口都走它。
    '
    ' Args(0) = 要请求的 OZON 接口路径
    ' Args(1) = 要发给接口的 JSON 正文（可以不传，等于没有参数）
    ' Args(2) = 可选的请求通道："fast"=快速通道（放宽限速），其余=订单通道（严格限速），不传按接口路径判定
    '
    ' 处理流程：
    '   1. 读密钥 → 取主机 → 取超时 → 取重试次数 → 拼成完整地址
    '   2. 限速：距离上次请求不足 OZ_MinIntervalMs（默认 6 秒）就原地等够，不让请求撞 429
    '      快速通道：最小间隔最多 2 秒，只防刷爆接口
    '   3. 发请求（读取服务器给的说明文字，失败时拼接成一段完整的中文原因）
    '   4. 按结果分流：
    '      - 200：把返回的 JSON 正文转成对象交回去
    '      - 429 / 5xx：临时故障，等一会再自动重试，次数用完就放弃
    '      - 其他状态：马上放弃，不重试
    '   5. 失败原因写进 OZ_LastError
    Public Function OZ发JSON(ByVal Args() As Object) As Object
        ' The first call in a session can arrive before setup, so initialization runs lazily here.
        If OO_00oOO.Vars.Var("OZ_Host") Is Nothing Then OO_00oOO.Functions.Execute("OZ初始化")

        '——整理要请求的地址和正文——
        Dim path As String = CStr(Args(0))
        Dim body As String = ""
        ' A string body is sent verbatim and any other object is serialized with Json.NET. A
        ' missing or Nothing body leaves the content empty.
        If Args.Length >= 2 AndAlso Args(1) IsNot Nothing Then
            If TypeOf Args(1) Is String Then
                body = CStr(Args(1))
            Else
                body = JsonConvert.SerializeObject(Args(1))
            End If
        End If

        '——可选参数 Args(2)：请求通道——
        '不传时按路径判定：路径含 "/list" 的走订单通道（严格限速），其余走快速通道。
        Dim chan As String = ""
        If Args.Length >= 3 AndAlso Args(2) IsNot Nothing Then chan = CStr(Args(2)).Trim
        If chan = "" Then
            ' Example: a path containing /list with no channel argument uses the strict
            ' OZ_LastCall timer, and any other path uses the fast timer. String.Contains stays
            ' case-sensitive regardless of Option Compare Text, while chan = "fast" below ignores
            ' case.
            If path.Contains("/list") Then chan = "list" Else chan = "fast"
        End If

        ' Cleared up front, so an empty OZ_LastError after the call means the request succeeded.
        OO_00oOO.Vars.Var("OZ_LastError") = ""

        '——取密钥——
        Dim clientId As String = CStr(OO_00oOO.Vars.Var("OZ_ClientId"))
        Dim apiKey As String = CStr(OO_00oOO.Vars.Var("OZ_ApiKey"))
        '——取主机和基础设置（都放在 OZ初始化 的全局变量里，不在函数里写死）——
        Dim host As String = CStr(OO_00oOO.Vars.Var("OZ_Host"))
        Dim timeOutSec As Integer = CInt(OO_00oOO.Vars.Var("OZ_TimeOutSec"))
        Dim maxRetry As Integer = CInt(OO_00oOO.Vars.Var("OZ_MaxRetry"))
        Dim retryIntervalSec As Integer = CInt(OO_00oOO.Vars.Var("OZ_Wait429Sec"))

        ' Missing keys end the call here, with no request sent and no throttle timestamp updated.
        If clientId = "" OrElse apiKey = "" Then
            OO_00oOO.Vars.Var("OZ_LastError") = "还没有可用的密钥：请先在【店铺】下拉框里选一家店，或到【店铺管理】表把 ClientId / ApiKey 填上。"
            Return Nothing
        End If

        '——拼完整地址——
        Dim url As String = host & path

        '——强制使用 TLS 1.2——
        Try : System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 : Catch : End Try

        '——第一轮请求 + 后续重试（重试次数统一读 OZ_MaxRetry）——
        Dim checkCount As Integer = 0
        Do
            ' checkCount counts attempts. With OZ_MaxRetry = 5 a call makes at most six requests,
            ' because the exit test below only fires once checkCount exceeds the limit.
            checkCount += 1
            '——限速：两次请求之间至少隔 OZ_MinIntervalMs 毫秒，不让请求自己撞 429——
            Dim minIntervalMs As Integer = CInt(OO_00oOO.Vars.Var("OZ_MinIntervalMs"))
            '"fast" 通道：放宽限速到最多 2 秒
            If chan = "fast" Then minIntervalMs = Math.Min(2000, minIntervalMs)
            '快速通道用独立计时（OZ_LastCallFast），不影响订单通道的限速
            Dim throttleVar As String = "OZ_LastCall"
            If chan = "fast" Then throttleVar = "OZ_LastCallFast"
            ' Example on the list channel: the last send was 2,500 ms ago and the interval is
            ' 6,000 ms, so it waits the remaining 3,500 ms in 100 ms sleeps, pumping DoEvents so
            ' the form stays responsive. A zero interval or a MinValue timestamp skips the wait.
            If minIntervalMs > 0 AndAlso OO_00oOO.Vars.Var(throttleVar) IsNot Nothing Then
                Dim lastCall As DateTime = CDate(OO_00oOO.Vars.Var(throttleVar))
                If lastCall <> DateTime.MinValue Then
                    Dim gapMs As Double = (DateTime.Now - lastCall).TotalMilliseconds
                    If gapMs < minIntervalMs Then
                        Dim waitUntil As DateTime = DateTime.Now.AddMilliseconds(minIntervalMs - gapMs)
                        While DateTime.Now < waitUntil
                            Application.DoEvents()
                            Threading.Thread.Sleep(100)
                        End While
                    End If
                End If
            End If
            ' Stamped before sending, so spacing counts from each send, retries included, rather
            ' than from when a reply arrives.
            OO_00oOO.Vars.Var(throttleVar) = DateTime.Now

            '——发请求（SkipError 让非 200 时 GetData 不抛异常）——
            Dim hc As New HttpClient(url)
            ' A fresh client per attempt carries the JSON headers, the two key headers and the
            ' timeout. SkipError lets non-200 replies come back as text and status instead of an
            ' exception.
            hc.ContentType = "application/json"
            hc.Accept = "application/json"
            hc.Headers.Add("Client-Id", clientId)
            hc.Headers.Add("Api-Key", apiKey)
            hc.Timeout = timeOutSec
            hc.SkipError = True
            hc.Content = body

            '——读取服务器返回的文字；请求异常时记下异常信息——
            Dim respText As String = "", errMsg As String = ""
            ' GetData errors are captured in errMsg, so the status code below still decides the
            ' path.
            Try : respText = hc.GetData() : Catch ex As Exception : errMsg = ex.Message : End Try
            If respText Is Nothing Then respText = ""

            '——取状态码，按结果分流——
            Dim statusCode As Integer = hc.StatusCode

            ' Status 0 means no HTTP reply arrived, so the call stops at once without retrying.
            If statusCode = 0 Then
                '传输层就断了（地址解析不了、防火墙拦截、断网、TLS 版本过低）——这种不重试
                OO_00oOO.Vars.Var("OZ_LastError") = "连不上 OZON 服务器（状态码 0）。常见原因：① 本机网络访问不了 api-seller.ozon.ru，需代理或换网络；② TLS 版本过低。原始信息：" & errMsg
                Exit Do
            ElseIf statusCode = 200 Then
                '取回的不是有效 JSON（比如服务器返回了 HTML 错误页）——原文记进 LastError
                Dim parsed As Object
                Try
                    ' JObject.Parse accepts only a JSON object at the top level. An array or an
                    ' HTML page lands in the Catch, which returns Nothing and records the first
                    ' 300 characters.
                    parsed = JObject.Parse(respText)
                Catch ex As Exception
                    OO_00oOO.Vars.Var("OZ_LastError") = "服务器回来的不是合法 JSON：" & Left(respText, 300)
                    parsed = Nothing
                End Try
                Return parsed
            Else
                '——状态码非 200：拼一段完整中文原因，服务器原话一概记进 LastError——
                Dim detail As New System.Text.StringBuilder
                detail.Append("HTTP " & statusCode)
                Try
                    If hc.StatusDescription IsNot Nothing AndAlso hc.StatusDescription > "" Then
                        detail.Append("（" & hc.StatusDescription & "）")
                    End If
                Catch : End Try
                detail.Append(vbCrLf & "接口：" & path)
                ' The request body, response and exception text are cut to 300, 500 and 200
                ' characters to keep the message readable.
                If body > "" Then detail.Append(vbCrLf & "请求体：" & Left(body, 300))
                If respText > "" Then
                    detail.Append(vbCrLf & "响应原话：" & Left(respText, 500))
                Else
                    detail.Append(vbCrLf & "响应原话：（空——服务器没给说明）")
                    If errMsg > "" Then detail.Append(vbCrLf & "请求异常：" & Left(errMsg, 200))
                End If
                OO_00oOO.Vars.Var("OZ_LastError") = detail.ToString

                '429：改写为更具体的说明，指出这不是密钥问题
                If statusCode = 429 Then
                    ' For 429 the detailed message is replaced by this fixed text, which keeps
                    ' only the first 150 characters of the reply.
                    OO_00oOO.Vars.Var("OZ_LastError") = "被 OZON 限流（429）：订单接口这一刻不接受请求，已自动等待重试 " & maxRetry & " 次仍未恢复。" & vbCrLf & "服务器原话：" & Left(respText, 150) & vbCrLf & "这不是密钥或权限问题，反复连点只会恢复得更慢。请依次试：① 什么都别点，等 2 分钟再同步一次；② 确认有没有别的软件（ERP / 铺货工具 / 另一个 Foxtable 项目）也在用同一个 Client-Id；③ 到 OZON 后台重新生成一个 Api-Key，换上后静默 5 分钟再同步一次。"
                End If

                '只有"临时故障"才等一等再自动试，其他马上放弃
                If statusCode = 429 OrElse statusCode >= 500 Then
                    If checkCount > maxRetry Then Exit Do
                    ' The default pause is OZ_Wait429Sec (60 s). A positive integer Retry-After
                    ' header, matched case-insensitively, replaces it; for example, Retry-After:
                    ' 30 gives 30,000 ms.
                    Dim waitMs As Integer = retryIntervalSec * 1000
                    Try
                        For Each key As String In hc.ResponseHeaders.Keys
                            If String.Equals(key, "Retry-After", StringComparison.OrdinalIgnoreCase) Then
                                Dim sec As Integer = 0
                                If Integer.TryParse(hc.ResponseHeaders(key).ToString, sec) AndAlso sec > 0 Then
                                    waitMs = sec * 1000
                                End If
                            End If
                        Next
                    Catch : End Try
                    ' The pause is capped at two minutes, so Retry-After: 300 still waits only
                    ' 120,000 ms.
                    If waitMs > 120000 Then waitMs = 120000
                    Dim waitUntil As DateTime = DateTime.Now.AddMilliseconds(waitMs)
                    While DateTime.Now < waitUntil
                        Application.DoEvents()
                        Threading.Thread.Sleep(300)
                    End While
                Else
                    ' Other codes, such as 400 or 403, are not retried, and the detailed message
                    ' stays in OZ_LastError.
                    Exit Do
                End If
            End If
        Loop

        '——走到这儿一定是出错了（各处 Exit Do 都已留下原因），安全返回空——
        Return Nothing
    End Function

End Module

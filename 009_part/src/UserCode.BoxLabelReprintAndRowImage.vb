' Option Compare Text makes every =, <> and > string comparison in these functions
' case-insensitive, including the table-name check, the "cancelled" status test and the
' image-extension tests. OzReprintBoxLabel reprints a label for the selected order row. It first
' tries the file named in that row under downmd. Only if that fails does it find the marketplace
' handover act that contains the row's shipment number, download a PDF for it and write the file
' name back to the row. All its messages go into one StringBuilder that is flushed at the 收尾
' label. OzShowOrderRowDetail fills a detail form from the current row of a table, getting the
' picture through the "OZ图片路径" function.
Option Compare Text
Imports Foxtable
Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Module UserCode

    ' 按单补打箱标
    ' 两档流程，由便到繁；第一档成功就停，不跑第二档：
    '   第一档(本地)：读行「发运单号」列，在 项目目录\downmd 里找文件——找到就直接打印，不联网；
    '   第二档(联网)：行上没有文件名、或本地没找到 → 用「发货号」查交接单，下载 外箱标签+发运单 pdf，写回文件名；
    ' 打印走 Edge 弹窗(不自动点确定)。无 Edge 则开 SumatraPDF 兜底。
    Public Function OzReprintBoxLabel(ByVal Args() As Object) As Object
        ' ProjectPath is joined by plain concatenation, so both paths rely on it ending in a
        ' directory separator.
        Dim 本地目录 As String = Foxtable.OO_00oOO.ProjectPath & "downmd"
        ' The report is rewritten on every run by WriteAllText, so only the latest result is kept.
        Dim 报告路径 As String = Foxtable.OO_00oOO.ProjectPath & "logtxt\补打箱标结果.txt"
        ' Despite the name, this builder holds plain text lines; it is the single log that every
        ' branch appends to before jumping to 收尾.
        Dim json补打 As New Text.StringBuilder()
        json补打.AppendLine("========== 补打箱标〔版本：1029-补打箱标h•Edge打印预览版〕 ==========")
        json补打.AppendLine("时间：" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        ' An empty value means no printable file yet; tier two, printing and the final report
        ' decision all test this variable.
        Dim 箱标路径 As String = ""
        Dim 已联网 As Boolean = False
        Dim 已弹打印窗 As Boolean = False

        ' Any exception inside lands in the outer Catch and then falls through to 收尾, so the
        ' report is still written.
        Try
            Dim dt订单 As Table = Foxtable.OO_00oOO.CurrentTable
            If dt订单 Is Nothing OrElse dt订单.DataTable Is Nothing OrElse dt订单.DataTable.Name <> "OZON订单" Then
                json补打.AppendLine("！请先在《OZON订单》表里点中要补打的那一行，再运行本功能。")
                GoTo 收尾
            End If
            ' Current is the highlighted row; with nothing selected the run ends with the report
            ' shown.
            Dim dr As Row = dt订单.Current
            If dr Is Nothing Then
                json补打.AppendLine("！《OZON订单》表里没有选中的行——点一下要补打的那行再运行。")
                GoTo 收尾
            End If
            Dim 行单号 As String = ""   ' 发货号
            Dim 行文件 As String = ""   ' 「发运单号」列存的本地文件名(新版发货时写的)
            ' A missing column or a value CStr cannot convert leaves the variable empty instead of
            ' aborting, which then routes the run to the network tier or to the error exit.
            Try
                行单号 = CStr(dr("发货号")).Trim()
            Catch
            End Try
            Try
                行文件 = CStr(dr("发运单号")).Trim()
            Catch
            End Try
            json补打.AppendLine("当前行发货号：" & If(行单号 > "", 行单号, "（空）") & "    「发运单号」列：" & If(行文件 > "", 行文件, "（空）"))
            ' ---- 第一档：本地直发 ----
            ' 行上带了文件名 → 到 downmd 里找；找到就结束，不联网不扫描。
            If 行文件 > "" Then
                ' Path.Combine returns 行文件 unchanged if it is already an absolute path, so a full
                ' path stored in the column is also honoured.
                Dim 拼本地 As String = System.IO.Path.Combine(本地目录, 行文件)
                If System.IO.File.Exists(拼本地) Then
                    箱标路径 = 拼本地
                    json补打.AppendLine("★ 文件还在，直接打印，不联网。")
                Else
                    json补打.AppendLine("！这个文件在 " & 本地目录 & " 里找不到了（可能被删/挪走）→ 改走网络重新下载。")
                End If
            Else
                json补打.AppendLine("「发运单号」列是空的（这单还没用新版【OZ发运单】生成过）→ 改走网络下载。")
            End If
            ' ---- 第二档：联网重下(仅第一档没拿到/没找到时进入) ----
            If 箱标路径 = "" Then
                If 行单号 = "" Then
                    json补打.AppendLine("！当前行连发货号都是空的，没法联网认单。")
                    GoTo 收尾
                End If
                已联网 = True
                ' 跨店安全：按单切到本单所属店铺的密钥
                Foxtable.OO_00oOO.Functions.Execute("OZ店铺", "按单", 行单号)
                ' These shared Vars are what the preceding "OZ店铺" call is expected to fill; empty
                ' credentials end the run and OZ_LastError is copied into the report.
                If CStr(Foxtable.OO_00oOO.Vars.Var("OZ_ClientId")) = "" OrElse CStr(Foxtable.OO_00oOO.Vars.Var("OZ_ApiKey")) = "" Then
                    json补打.AppendLine("！这一单没有可用的店铺密钥。检查《店铺管理》表的 ozonname / ClientId / ApiKey，或者这一行「店铺」列是不是空的。原因：" & CStr(Foxtable.OO_00oOO.Vars.Var("OZ_LastError")))
                    GoTo 收尾
                End If
                json补打.AppendLine("已按单切到店铺，Client-Id：" & CStr(Foxtable.OO_00oOO.Vars.Var("OZ_ClientId")))
                ' 用发货号查交接单，不靠本地
                Dim 回搜 As New Newtonsoft.Json.Linq.JObject()
                回搜("limit") = 50
                ' The window runs from seven days back to tomorrow, so an act created later today
                ' still falls inside it; run on any day D it covers D-7 to D+1.
                Dim 回时间 As New Newtonsoft.Json.Linq.JObject()
                回时间("date_from") = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd")
                回时间("date_to") = DateTime.Now.AddDays(1).ToString("yyyy-MM-dd")
                回搜("filter") = 回时间
                ' A Nothing reply marks a failed request; its error text is flattened to one line
                ' and cut to 300 characters.
                Dim 回复 As Newtonsoft.Json.Linq.JObject = DirectCast(Foxtable.OO_00oOO.Functions.Execute("OZ请求", "/v2/posting/fbs/act/list", 回搜, "fast"), Newtonsoft.Json.Linq.JObject)
                If 回复 Is Nothing Then
                    json补打.AppendLine("act/list 没通：" & Left(Replace(CStr(Foxtable.OO_00oOO.Vars.Var("OZ_LastError")), vbCrLf, " | "), 300))
                    GoTo 收尾
                End If
                ' If "result" is missing or is not an array, the raw reply, cut to 400 characters,
                ' is logged instead.
                Dim 单列 As Newtonsoft.Json.Linq.JArray = TryCast(回复("result"), Newtonsoft.Json.Linq.JArray)
                If 单列 Is Nothing Then
                    json补打.AppendLine("act/list 原话：" & Left(回复.ToString(), 400))
                    GoTo 收尾
                End If
                json补打.AppendLine("最近 7 天交接单共 " & 单列.Count & " 张，逐张核对哪张装着 " & 行单号 & " …")
                Dim 自动交接 As Long = 0
                ' Each act costs one get-postings request; the loop stops at the first act whose
                ' reply mentions the shipment number.
                For Each 单 As Newtonsoft.Json.Linq.JToken In 单列
                    Dim 单对象 As Newtonsoft.Json.Linq.JObject = TryCast(单, Newtonsoft.Json.Linq.JObject)
                    If 单对象 Is Nothing Then Continue For
                    Dim 交Tok As Newtonsoft.Json.Linq.JToken = 单对象("id")
                    Dim 交单状态 As String = ""
                    Dim 交状Tok As Newtonsoft.Json.Linq.JToken = 单对象("status")
                    If 交状Tok IsNot Nothing Then
                        交单状态 = 交状Tok.ToString().Trim().ToLower()
                    End If
                    Dim 交单 As Long = 0
                    If 交Tok IsNot Nothing Then Long.TryParse(交Tok.ToString(), 交单)
                    ' Acts with a missing, non-numeric or non-positive id are skipped before any
                    ' request is sent.
                    If 交单 <= 0 Then Continue For
                    If 交单状态 = "cancelled" Then Continue For
                    Dim 登记记录 As New Newtonsoft.Json.Linq.JObject()
                    登记记录("id") = 交单
                    Dim 回查 As Newtonsoft.Json.Linq.JObject = DirectCast(Foxtable.OO_00oOO.Functions.Execute("OZ请求", "/v2/posting/fbs/act/get-postings", 登记记录, "fast"), Newtonsoft.Json.Linq.JObject)
                    If 回查 Is Nothing Then Continue For
                    ' The match is a plain substring test over the whole serialized reply, not a
                    ' comparison against a specific field.
                    If 回查.ToString().Contains(行单号) Then
                        自动交接 = 交单
                        json补打.AppendLine("★ 认出交接单号：" & 自动交接 & "（里面装着 " & 行单号 & "）")
                        Exit For
                    End If
                Next
                ' 自动交接 is still 0 only when no act matched, or when all requests failed or were
                ' skipped.
                If 自动交接 <= 0 Then
                    json补打.AppendLine("！最近 7 天的交接单里都没找到发货号 " & 行单号 & "。可能是：")
                    json补打.AppendLine("  ① 这单还没确认发运 → 先跑【OZ发运单】；")
                    json补打.AppendLine("  ② 交接单已超过 7 天 → 去平台网页 发货 → 交接单 手动打印。")
                    GoTo 收尾
                End If
                ' 接口、端点
                Dim 接口() As String = {"/v2/posting/fbs/act/get-container-labels", "/v2/posting/fbs/act/get-pdf"}
                Dim 标记() As String = {"外箱标签", "发运单"}
                ' The download below builds raw HTTP requests instead of going through "OZ请求", so
                ' it needs the host and credentials directly from the shared Vars.
                Dim ClientId As String = CStr(Foxtable.OO_00oOO.Vars.Var("OZ_ClientId"))
                Dim ApiKey As String = CStr(Foxtable.OO_00oOO.Vars.Var("OZ_ApiKey"))
                Dim Host As String = CStr(Foxtable.OO_00oOO.Vars.Var("OZ_Host"))
                If ClientId = "" OrElse ApiKey = "" OrElse Host = "" Then
                    json补打.AppendLine("！密钥没准备好，重跑一次或检查店铺配置。")
                    GoTo 收尾
                End If
                ' The container label is tried first and the waybill only if that pass produced no
                ' file; the check at the top of each pass stops the loop after a success.
                For 序 As Integer = 0 To 1   ' 0=箱标 1=发运单
                    If 箱标路径 > "" Then Exit For
                    Try
                        ' 底层强行用 TLS1.2 传送 API
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                        Dim 完整网址 As String = Host & 接口(序)
                        Dim 请求 As HttpWebRequest = DirectCast(WebRequest.Create(完整网址), HttpWebRequest)
                        请求.Method = "POST"
                        请求.ContentType = "application/json"
                        请求.Accept = "application/pdf, application/json"
                        请求.Headers.Add("Client-Id", ClientId)
                        请求.Headers.Add("Api-Key", ApiKey)
                        请求.Timeout = 60000
                        ' The act id is a Long, so the JSON body needs no escaping; for act 12345
                        ' it is {"id":12345}.
                        Dim 传内容 As String = "{""id"":" & 自动交接.ToString() & "}"
                        Dim 内容字节() As Byte = Encoding.UTF8.GetBytes(传内容)
                        请求.ContentLength = 内容字节.Length
                        Dim 写流 As Stream = 请求.GetRequestStream()
                        写流.Write(内容字节, 0, 内容字节.Length)
                        写流.Close()
                        ' GetResponse throws a WebException on a non-success status; the Catch
                        ' below logs it as a failure for this endpoint, and the loop goes on to
                        ' the next one.
                        Dim 回 As HttpWebResponse = DirectCast(请求.GetResponse(), HttpWebResponse)
                        Dim 内存流 As New MemoryStream()
                        Dim 读流 As Stream = 回.GetResponseStream()
                        ' The body is copied in 8 KB chunks until Read returns 0, because the
                        ' response length is not relied on.
                        Dim 缓冲() As Byte = New Byte(8191) {}
                        Dim 读到 As Integer
                        While True
                            读到 = 读流.Read(缓冲, 0, 缓冲.Length)
                            If 读到 <= 0 Then Exit While
                            内存流.Write(缓冲, 0, 读到)
                        End While
                        读流.Close()
                        Dim 字节内容() As Byte = 内存流.ToArray()
                        内存流.Close()
                        Dim 内容类型 As String = ""
                        Try
                            If 回.ContentType IsNot Nothing Then 内容类型 = 回.ContentType
                        Catch
                        End Try
                        回.Close()
                        ' 判断他是不是 PDF
                        Dim 是PDF As Boolean = False
                        ' The four bytes tested are the standard PDF header; either that header or
                        ' a content type mentioning pdf is enough to save the body as is.
                        If 字节内容.Length > 4 AndAlso 字节内容(0) = &H25 AndAlso 字节内容(1) = &H50 AndAlso 字节内容(2) = &H44 AndAlso 字节内容(3) = &H46 Then 是PDF = True
                        If 内容类型.ToLower().Contains("pdf") Then 是PDF = True
                        If 是PDF Then
                            Try
                                ' A directory that cannot be created is ignored here;
                                ' WriteAllBytes then throws, and the endpoint's Catch reports the
                                ' error.
                                If Not System.IO.Directory.Exists(本地目录) Then System.IO.Directory.CreateDirectory(本地目录)
                            Catch
                            End Try
                            Dim 新路径 As String = System.IO.Path.Combine(本地目录, 标记(序) & "_" & 自动交接.ToString() & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".pdf")
                            ' The file name follows the pattern label_actid_yyyyMMdd_HHmm.pdf, for
                            ' example 外箱标签_12345_<stamp>.pdf. Two downloads of the same act within
                            ' one minute get the same name, and WriteAllBytes overwrites the
                            ' earlier file. The path is kept only once the file is written.
                            System.IO.File.WriteAllBytes(新路径, 字节内容)
                            箱标路径 = 新路径
                            json补打.AppendLine("★ " & 标记(序) & "直下成功（" & 字节内容.Length & " 字节）：")
                            json补打.AppendLine("   " & 箱标路径)
                        Else
                            ' A non-PDF body is read as UTF-8 JSON; if it cannot be parsed, js
                            ' stays Nothing and the body is logged as an unusable reply.
                            Dim 文本 As String = Encoding.UTF8.GetString(字节内容)
                            Dim js As Newtonsoft.Json.Linq.JObject = Nothing
                            Try
                                js = Newtonsoft.Json.Linq.JObject.Parse(文本)
                            Catch
                            End Try
                            Dim 文件base64 As String = ""
                            If js IsNot Nothing Then
                                ' file_content is taken from inside a "result" object when there
                                ' is one, otherwise from the top level of the reply.
                                Dim 包 As Newtonsoft.Json.Linq.JObject = TryCast(js("result"), Newtonsoft.Json.Linq.JObject)
                                Dim 内 As Newtonsoft.Json.Linq.JObject = js
                                If 包 IsNot Nothing Then 内 = 包
                                Dim 文件Tok As Newtonsoft.Json.Linq.JToken = 内("file_content")
                                If 文件Tok IsNot Nothing Then 文件base64 = 文件Tok.ToString().Trim()
                            End If
                            If 文件base64 > "" Then
                                Try
                                    If Not System.IO.Directory.Exists(本地目录) Then System.IO.Directory.CreateDirectory(本地目录)
                                Catch
                                End Try
                                Dim 新路径 As String = System.IO.Path.Combine(本地目录, 标记(序) & "_" & 自动交接.ToString() & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".pdf")
                                ' Invalid base64 makes FromBase64String throw, which is reported
                                ' as a download failure for this endpoint, and the path stays unset.
                                System.IO.File.WriteAllBytes(新路径, Convert.FromBase64String(文件base64))
                                箱标路径 = 新路径
                                json补打.AppendLine("★ " & 标记(序) & "（base64 包）下载成功：")
                                json补打.AppendLine("   " & 箱标路径)
                            Else
                                ' The raw text is cut to 200 characters so that an HTML or error
                                ' page does not flood the report.
                                json补打.AppendLine(标记(序) & "（交接单 " & 自动交接 & "）没拿到：回的不是 PDF 也不是带文件内容的 JSON → " & Left(Replace(文本, vbCrLf, " "), 200))
                            End If
                        End If
                    Catch ex As Exception
                        json补打.AppendLine(标记(序) & "（交接单 " & 自动交接 & "）下载失败：" & ex.Message)
                    End Try
                Next
                ' Reaching here with no path means both endpoints failed, and each failure is
                ' already in the report.
                If 箱标路径 = "" Then
                    json补打.AppendLine("")
                    json补打.AppendLine("箱标、发运单都没拿到。备用办法：平台网页 → 发货 → 交接单，手动打印。")
                    GoTo 收尾
                End If
                Try
                    ' Only the bare file name is stored, which is exactly what tier one combines
                    ' with downmd on the next reprint; a failed save is ignored and printing still
                    ' goes ahead.
                    dr("发运单号") = System.IO.Path.GetFileName(箱标路径)
                    dr.Save()
                    json补打.AppendLine("已把新文件名写回当前行「发运单号」列，下次补打直接本地打印。")
                Catch
                End Try
            End If
            ' ---- 第三步：打印，标准 Edge 弹窗 ----
            ' 用户在 Edge 打印窗里自己选纸、点打印
            Dim Edge路径 As String = ""
            ' Edge is looked for at two fixed install paths, and the first one that exists is
            ' used.
            Dim 清单 As New List(Of String)
            清单.Add("C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe")
            清单.Add("C:\Program Files\Microsoft\Edge\Application\msedge.exe")
            For Each 路径 As String In 清单
                If System.IO.File.Exists(路径) Then
                    Edge路径 = 路径
                    Exit For
                End If
            Next
            If Edge路径 > "" Then
                Try
                    ' 用 Edge 新窗口打开文件
                    Dim 窗口拉起 As New System.Diagnostics.ProcessStartInfo()
                    窗口拉起.FileName = Edge路径
                    窗口拉起.Arguments = "--new-window """ & 箱标路径 & """"
                    窗口拉起.UseShellExecute = False
                    ' With UseShellExecute False, FileName must be the executable itself; the PDF
                    ' path is quoted so that spaces in it survive.
                    System.Diagnostics.Process.Start(窗口拉起)   ' 不等待，光开窗
                    ' 等 3 秒让窗口起来
                    Dim 等待 As DateTime = DateTime.Now
                    ' The three-second wait pumps messages every 100 ms so the host window stays
                    ' responsive while Edge starts.
                    While (DateTime.Now - 等待).TotalSeconds < 3
                        System.Threading.Thread.Sleep(100)
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    ' 发 Ctrl+P 弹出打印窗
                    Try
                        ' SendWait types Ctrl+P into whichever window has focus; a failure is
                        ' swallowed and the print window is still recorded as opened.
                        System.Windows.Forms.SendKeys.SendWait("^p")
                    Catch
                    End Try
                    已弹打印窗 = True
                    json补打.AppendLine("★ 已用 Edge 弹出打印窗口：在「更多设置 → 纸张尺寸」里选好这次的纸，再点【打印】。")
                    json补打.AppendLine("打的是：" & System.IO.Path.GetFileName(箱标路径))
                Catch ex As Exception
                    json补打.AppendLine("！Edge 打印窗口没弹出来：" & ex.Message)
                    json补打.AppendLine("  可手动打开这个文件打印：" & 箱标路径)
                End Try
            Else
                ' The fallback viewer is searched at the fixed tool path first, then at the listed
                ' install paths in order.
                Dim pdf软件 As String = "C:\OZON工具\SumatraPDF\SumatraPDF.exe"
                If Not System.IO.File.Exists(pdf软件) Then
                    Dim 候选 As New List(Of String)
                    候选.Add("C:\Program Files\SumatraPDF\SumatraPDF.exe")
                    候选.Add("C:\Program Files (x86)\SumatraPDF\SumatraPDF.exe")
                    候选.Add("C:\Program Files (x86)\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe")
                    候选.Add("C:\Program Files\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe")
                    For Each 一个 As String In 候选
                        If System.IO.File.Exists(一个) Then
                            pdf软件 = 一个
                            Exit For
                        End If
                    Next
                End If
                If Not System.IO.File.Exists(pdf软件) Then
                    json补打.AppendLine("没找到 Edge 和能自动打印的 PDF 软件，已把文件打开 —— 点打印前记得先选纸张尺寸。")
                    ' With no viewer found, Process.Start on the PDF path opens it in the
                    ' associated default application, and the user has to print by hand.
                    System.Diagnostics.Process.Start(箱标路径)
                    已弹打印窗 = True
                Else
                    Dim 打印参数 As String = ""
                    ' SumatraPDF gets flags that open its print dialog and exit when done; any
                    ' other viewer found, meaning Acrobat Reader, gets /p.
                    If System.IO.Path.GetFileName(pdf软件).ToLower().Contains("sumatra") Then
                        打印参数 = "-print-dialog -exit-when-done """ & 箱标路径 & """"
                    Else
                        打印参数 = "/p """ & 箱标路径 & """"
                    End If
                    Dim 打印信息 As New System.Diagnostics.ProcessStartInfo()
                    打印信息.FileName = pdf软件
                    打印信息.Arguments = 打印参数
                    打印信息.UseShellExecute = False
                    打印信息.CreateNoWindow = True
                    Dim 进程 As System.Diagnostics.Process = System.Diagnostics.Process.Start(打印信息)
                    ' Only the SumatraPDF case waits, polling every 300 ms for up to 180 seconds,
                    ' until the dialog process exits.
                    If 打印参数.Contains("-print-dialog") AndAlso 进程 IsNot Nothing Then
                        Dim 等对话框 As DateTime = DateTime.Now
                        While Not 进程.HasExited AndAlso (DateTime.Now - 等对话框).TotalSeconds < 180
                            System.Threading.Thread.Sleep(300)
                            System.Windows.Forms.Application.DoEvents()
                        End While
                    End If
                    已弹打印窗 = True
                    json补打.AppendLine("★ 已打开打印窗口：先确认「纸张尺寸」是这次的纸，再点【打印】。")
                    json补打.AppendLine("打的是：" & System.IO.Path.GetFileName(箱标路径))
                End If
            End If
        Catch ex As Exception
            ' Errors from anywhere in the flow end up here as one line, and the run falls through
            ' to the report.
            json补打.AppendLine("整体出错：" & ex.Message)
        End Try

收尾:
        json补打.AppendLine("========== 结束 ==========")

        ' 显示报告 is true when no file was obtained or no print window was opened. Only then does
        ' notepad open and the full report get returned. On success the report is still written to
        ' disk, but the function returns "".
        Dim 显示报告 As Boolean = (箱标路径 = "" OrElse 已弹打印窗 = False)
        Try
            ' Creates logtxt on demand; a failure to write the report is swallowed, so the return
            ' value below still carries the text.
            Dim 档目录 As String = System.IO.Path.GetDirectoryName(报告路径)
            If 档目录 > "" AndAlso Not System.IO.Directory.Exists(档目录) Then
                System.IO.Directory.CreateDirectory(档目录)
            End If
            System.IO.File.WriteAllText(报告路径, json补打.ToString(), Text.Encoding.UTF8)
            If 显示报告 Then System.Diagnostics.Process.Start("notepad.exe", 报告路径)
        Catch
        End Try

        ' Callers receive the report text only on failure; a blank result means a file was found
        ' or downloaded and a print window was opened.
        If 显示报告 Then Return json补打.ToString()
        Return ""
    End Function

    ' 获取产品图路径
    Public Function OzProductImagePath(ByVal Args() As Object) As Object
        ' Args(0) is an image base name, usually a SKU; a missing, Nothing or blank argument
        ' returns "".
        Dim 图片名 As String = ""
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then
            图片名 = CStr(Args(0)).Trim()
        End If
        If 图片名 = "" Then
            Return ""
        End If
        ' 容错：若图片名含扩展名(可能被其他流程写入完整文件名)，剥掉只留主名
        Dim 点位置 As Integer = 图片名.LastIndexOf("."c)
        ' Only a dot after the last forward slash counts as an extension; for example "abc.JPG"
        ' becomes "abc", "v1.2" is kept as it is, and a name starting with a dot is never
        ' stripped.
        Dim 路径分隔 As Integer = 图片名.LastIndexOf("/"c)
        If 点位置 > 路径分隔 AndAlso 点位置 > 0 Then
            Dim 扩展名 As String = 图片名.Substring(点位置).ToLower()
            If 扩展名 = ".jpg" OrElse 扩展名 = ".jpeg" OrElse 扩展名 = ".png" OrElse 扩展名 = ".webp" Then
                图片名 = 图片名.Substring(0, 点位置)
            End If
        End If
        If 图片名 = "" Then
            Return ""
        End If
        ' 按优先级拼扩展名，用 System.IO.File.Exists 判存在
        Dim 图片目录 As String = Foxtable.OO_00oOO.ProjectPath & "photos"
        ' Extensions are tried in this order and the first existing file wins, so if both abc.jpg
        ' and abc.png exist, abc.jpg is returned; "" means no image was found.
        Dim 尝试 As String() = New String() {".jpg", ".jpeg", ".png", ".webp"}
        For Each 扩展 As String In 尝试
            Dim 候选 As String = System.IO.Path.Combine(图片目录, 图片名 & 扩展)
            If System.IO.File.Exists(候选) Then
                Return 候选
            End If
        Next
        Return ""
    End Function

    ' 订单详情标签页显示图片
    Public Function OzShowOrderRowDetail(ByVal Args() As Object) As Object
        ' Args are the order table name, an optional SKU column name (default "SKU") and an
        ' optional quantity column name.
        Dim 订单表 As String = ""
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then
            订单表 = CStr(Args(0)).Trim()
        End If
        Dim SKU列 As String = "SKU"
        If Args.Length >= 2 AndAlso Args(1) IsNot Nothing AndAlso CStr(Args(1)).Trim() > "" Then
            SKU列 = CStr(Args(1)).Trim()
        End If
        Dim 数量列 As String = ""
        If Args.Length >= 3 AndAlso Args(2) IsNot Nothing Then
            数量列 = CStr(Args(2)).Trim()
        End If
        Dim 订单dt As Table = Nothing
        ' An unknown table name, or a table with no rows, returns "" without touching the form.
        Try
            订单dt = Foxtable.OO_00oOO.Tables(订单表)
        Catch
            Return ""
        End Try
        If 订单dt Is Nothing OrElse 订单dt.Count <= 0 Then
            Return ""
        End If
        ' 从订单表名取窗口名前缀(去掉最后一个下划线及其后面部分)
        Dim 前缀 As String = 订单表
        ' The form name is the table name up to its last underscore; for example
        ' "OrderForm_Table1" gives form "OrderForm" and detail table "OrderForm_Table3"; without
        ' an underscore, or with one only at index 0, the whole name is used.
        Dim 下划线 As Integer = 订单表.LastIndexOf("_"c)
        If 下划线 > 0 Then
            前缀 = 订单表.Substring(0, 下划线)
        End If
        ' Appending "" turns a null cell into an empty SKU instead of throwing.
        Dim SKU As String = CStr(订单dt.Current(SKU列) & "").Trim()
        ' Nothing below catches errors, so the form must have PictureBox1, txt规格型号 and txt数量
        ' controls and a matching _Table3 table.
        Dim 图片盒 As Foxtable.WinForm.PictureBox = Foxtable.OO_00oOO.Forms(前缀).Controls("PictureBox1")
        ' 把标签页显示的图片改成当前订单表行中选中的sku
        图片盒.ImageFile = Foxtable.OO_00oOO.Functions.Execute("OZ图片路径", SKU)
        ' 物料选择sku
        Dim SQL As String = "SELECT * from 物料分析表 where sku = '" & SKU.Replace("'", "''") & "'"
        Foxtable.OO_00oOO.Tables(前缀 & "_Table3").Fill(SQL, "OZDB", True)
        ' The spec string lists column|width pairs; for example 结存数量 gets width 65.
        Foxtable.OO_00oOO.Tables(前缀 & "_Table3").SetColVisibleWidth("结存数量|65|采购在途|65|订单数量|65|缺货数量|60")
        ' 规格：从订单表取
        Foxtable.OO_00oOO.Forms(前缀).Controls("txt规格型号").Value = 订单dt.Current("规格型号")
        ' 数量：从订单表的数量列取
        If 数量列 > "" Then
            Foxtable.OO_00oOO.Forms(前缀).Controls("txt数量").Value = 订单dt.Current(数量列)
        End If
        Return ""
    End Function

End Module

' Downloads shipping-label PDFs for a list of shipment numbers into the project's downmd folder
' and returns a plain-text summary. The one function runs initialization and a shop check, then
' takes each number in turn. It skips numbers whose file already exists unless forced, and checks
' the local order state. Allowed orders are POSTed to the platform label endpoint, with a shared
' minimum interval between calls. Each result is sorted into saved, not-yet-generated, wrong-state
' or failed, and the status bar shows progress. OZ_Busy is set for the duration and put back to
' its earlier value at the end.
Option Compare Text

Imports Foxtable
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO
Imports System.Text


Partial Public Module UserCode

	' 函数名称：下载OZON面单
	' 用    处：把面单pdf文件下载到项目目录
	' 调用方式：脚本代码　　Functions.Execute(“下载OZON面单”, [发货号])
	' 传入参数：Args(0)      List Of strings 发货号
	' 　　　　　Args(1)      True/False 是否强制重新覆盖下载
	' 　　　　　Args(2)      True/False 是否显示进度
	' 返 回 值：面单下载信息
	Public Function OzDownloadLabels(ByVal ParamArray Args() As Object) As Object
		' Args(0) must be a List(Of String): any other type makes CType throw before anything
		' runs. Nothing gets through here and produces the early-return message further down.
		Dim lstSN As List(Of String) = CType(Args(0), List(Of String))
		Dim force As Boolean = False
		If Args.Length >= 2 AndAlso Args(1) IsNot Nothing Then force = CBool(Args(1))
		Dim showProgress As Boolean = True
		If Args.Length >= 3 AndAlso Args(2) IsNot Nothing Then
			' A value that cannot convert to Boolean is ignored, and progress stays on.
			Try : showProgress = CBool(Args(2)) : Catch : End Try
		End If

		' Initialization runs before the empty-list check, so even an empty call sets up the host
		' and keys.
		If Vars.Var("OZ_Host") Is Nothing Then Functions.Execute("OZ初始化")

		If lstSN Is Nothing OrElse lstSN.Count = 0 Then Return "没有需要下载面单的订单。"

		'没备货，不给下单，下载没有意义
		If Not CBool(Functions.Execute("OZ店铺", "确保")) Then Return "面单没有下载：" & CStr(Vars.Var("OZ_LastError"))

		'----------------------------------------------------------
		' 面单目录：项目目录(Foxtable.ProjectPath)下的downmd
		Dim path As String = Foxtable.ProjectPath & "downmd"

		Dim dir As String = path
		If Not Directory.Exists(dir) Then
			' A failure to create the folder is swallowed here and surfaces later as a per-order
			' save failure.
			Try : Directory.CreateDirectory(dir) : Catch : End Try
		End If

		Dim newCount As Integer = 0
		Dim skipCount As Integer = 0
		Dim failList As New List(Of String)
		Dim noMdList As New List(Of String)
		Dim badStateList As New List(Of String)

		' The pipes make the match cover a whole state only. For example, 等待备货 becomes |等待备货| and
		' is found, while an empty state becomes || and is not. String.Contains is ordinal, so
		' Option Compare Text does not relax this.
		Dim AllowedStates As String = "|等待备货|等待打包|"

		Dim wasBusy As Boolean = False
		' The previous flag is kept so the Finally block can restore it instead of clearing it. A
		' caller that was already busy stays marked busy.
		Try : wasBusy = CBool(Vars.Var("OZ_Busy")) : Catch : End Try
		Vars.Var("OZ_Busy") = True
		Vars.Var("OZ_TaskStart") = Now()

		Try
			' 先数一下总数（用于进度百分比），只数有内容的行
			Dim totalNeed As Integer = 0
			For Each xs As String In lstSN
				If xs IsNot Nothing AndAlso xs.Trim <> "" Then totalNeed += 1
			Next
			' done counts every entry that passes the empty check. It can run past totalNeed when
			' an entry is only spaces, because those are excluded from totalNeed.
			Dim done As Integer = 0
			If showProgress Then
				Try
					Foxtable.RibbonMenu.StatusBar.ProgressBar.Visible = True
					Foxtable.RibbonMenu.StatusBar.ProgressBar.Value = 0
					Foxtable.RibbonMenu.StatusBar.Message1 = "正在下载面单  0 / " & totalNeed
					Foxtable.RibbonMenu.StatusBar.Message2 = "0%"
					System.Windows.Forms.Application.DoEvents()
					Foxtable.RibbonMenu.StatusBar.Refresh()
				Catch
				End Try
			End If
			For Each x As String In lstSN
				'空单号或空行直接跳过
				If x = "" Then Continue For
				done += 1
				If showProgress Then
					Try
						Dim perc As Integer = 0
						' Example: done 3 of 8 gives 37.5, which CInt rounds to 38. The clamp
						' below keeps the value at 100 or less for the bar.
						If totalNeed > 0 Then perc = CInt(done * 100 / totalNeed)
						If perc > 100 Then perc = 100
						Foxtable.RibbonMenu.StatusBar.ProgressBar.Value = perc
						Foxtable.RibbonMenu.StatusBar.Message2 = perc & "%"
						Foxtable.RibbonMenu.StatusBar.Message1 = "正在下载面单  " & done & " / " & totalNeed & "（新下 " & newCount & "，跳过 " & skipCount & "）"
						System.Windows.Forms.Application.DoEvents()
						Foxtable.RibbonMenu.StatusBar.Refresh()
					Catch
					End Try
				End If
				Dim sn As String = x
				Dim pdfPath As String = System.IO.Path.Combine(dir, sn & ".pdf")
				' New downloads are written only to pdfPath. The 面单_ name is only checked, so
				' files in either naming count as already present.
				Dim rawPath As String = System.IO.Path.Combine(dir, "面单_" & sn & ".pdf")

				'已经下载过了（新格式无后缀，或旧格式带"面单_"）
				If File.Exists(pdfPath) OrElse File.Exists(rawPath) Then
					If Not force Then
						skipCount += 1
						Continue For
					End If
					' force：旧文件留着，新面单下好后直接覆盖；下不到时旧的还在
				End If

				'为下一步查状态准备好订单行
				Functions.Execute("OZ店铺", "按单", sn)

				'检查订单状态：只有"等待备货"和"等待打包"才去请求面单
				Dim orderState As String = ""
				Dim orderExist As Boolean = False
				If DataTables.Contains("OZON订单") Then
					Dim drState As Foxtable.DataRow = Nothing
					' Single quotes are doubled to keep the number inside the SQL literal. A
					' lookup error leaves drState as Nothing, and the order is reported as
					' missing.
					Try : drState = DataTables("OZON订单").SQLFind("发货号 = '" & sn.Replace("'", "''") & "'", "", 0) : Catch : End Try
					If drState IsNot Nothing Then
						Try : orderState = drState("订单状态").ToString().Trim() : Catch : End Try
						orderExist = True
					End If
				End If
				If Not orderExist Then
					badStateList.Add(sn & "   本地订单表里查不到这一单")
					Continue For
				End If
				If Not AllowedStates.Contains("|" & orderState & "|") Then
					badStateList.Add(sn & "   当前状态：" & orderState)
					Continue For
				End If

				' ★节流：下面这个请求会调用平台接口，先等够「最小间隔」再发
				Dim minMs As Integer = System.Math.Min(2000, CInt(Vars.Var("OZ_MinIntervalMs")))
				If minMs > 0 AndAlso Vars.Var("OZ_LastCallFast") IsNot Nothing Then
					Dim lastFast As Date = CDate(Vars.Var("OZ_LastCallFast"))
					If lastFast <> Nothing Then
						Dim delta As Double = (Now() - lastFast).TotalMilliseconds
						If delta < minMs Then
							' Example: the last call was 500 ms ago and minMs is 2000, so the loop
							' waits about 1500 ms. It sleeps in 100 ms steps and keeps pumping UI
							' events so the window stays responsive.
							Dim waitUntil As Date = Now().AddMilliseconds(minMs - delta)
							Do While Now() < waitUntil
								System.Windows.Forms.Application.DoEvents() : Threading.Thread.Sleep(100)
							Loop
						End If
					End If
				End If
				' The timestamp is taken before sending. The interval is therefore measured
				' between request starts and is shared through Vars with any other caller of
				' OZ_LastCallFast.
				Vars.Var("OZ_LastCallFast") = Now()

				Dim content As Byte() = Nothing
				Dim errMsg As String = ""
				Try
					' 绕过老旧系统默认的 TLS 1.0
					ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
					Dim request As HttpWebRequest = CType(WebRequest.Create(CStr(Vars.Var("OZ_Host")) & "/v2/posting/fbs/package-label"), HttpWebRequest)
					request.Method = "POST"
					request.ContentType = "application/json"
					request.Accept = "application/pdf"
					request.Headers.Add("Client-Id", CStr(Vars.Var("OZ_ClientId")))
					request.Headers.Add("Api-Key", CStr(Vars.Var("OZ_ApiKey")))
					' 超时 60 秒
					request.Timeout = 60000
					' 请求发送JSON格式
					Dim jBody As New JArray : jBody.Add(sn)
					' The body is {"posting_number":[sn]}: one shipment per request.
					Dim jRoot As New JObject : jRoot("posting_number") = jBody
					Dim postData As String = JsonConvert.SerializeObject(jRoot)
					Dim byteData As Byte() = Encoding.UTF8.GetBytes(postData)
					request.ContentLength = byteData.Length
					Dim newStream As Stream = request.GetRequestStream()
					newStream.Write(byteData, 0, byteData.Length)
					newStream.Close()
					Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
					' 不能用 StreamReader：它按 UTF-8 解码会损坏 PDF 二进制。用 Stream 直接复制字节。
					Dim ms As New MemoryStream()
					Dim rs As Stream = response.GetResponseStream()
					Dim buf(8191) As Byte
					Dim rlen As Integer = rs.Read(buf, 0, buf.Length)
					Do While rlen > 0
						ms.Write(buf, 0, rlen)
						rlen = rs.Read(buf, 0, buf.Length)
					Loop
					content = ms.ToArray()
					response.Close()
				Catch ex As WebException
					If ex.Response IsNot Nothing Then
						Dim httpResponse As HttpWebResponse = CType(ex.Response, HttpWebResponse)
						Dim reader As New StreamReader(httpResponse.GetResponseStream(), Encoding.UTF8)
						' The error body is read as text so the platform's error codes can be
						' matched by the classification below.
						errMsg = "HTTP " & CInt(httpResponse.StatusCode) & "：" & reader.ReadToEnd()
					Else
						errMsg = ex.Message
					End If
				Catch ex As Exception
					errMsg = ex.Message
				End Try

				' 判断返回是不是 PDF（以 %PDF 开头）
				If content IsNot Nothing AndAlso content.Length > 4 Then
					If content(0) = 37 AndAlso content(1) = 80 _
					   AndAlso content(2) = 68 AndAlso content(3) = 70 Then
						Try
							' In force mode this overwrites the existing file at pdfPath. If the
							' download fails, the old file is left untouched.
							File.WriteAllBytes(pdfPath, content)
							newCount += 1
						Catch ex2 As Exception
							failList.Add(sn & "   保存失败：" & ex2.Message)
						End Try
						Continue For
					End If
				End If

				' 到这里说明没拿到 PDF
				If errMsg = "" Then errMsg = "平台没返回面单（回来的不是 PDF）"
				'「订单号不存在」= 这单还没生成面单（多为还没备货完），不是错误。换个说法聚到一起，可以之后再下一遍。
				If errMsg.Contains("INVALID_ARGUMENT") Then
					noMdList.Add(sn)
				Else
					Dim hint As String = ""
					' The hints are picked by the status text built above. Only the first matching
					' code adds a hint.
					If errMsg.Contains("HTTP 403") Then
						hint = "｜密钥没权限或被停用：检查这一单所属店铺的 Api-Key"
					ElseIf errMsg.Contains("HTTP 404") Then
						hint = "｜平台找不到这个发货号：可能不属于当前这家店，或单号抄错了"
					ElseIf errMsg.Contains("HTTP 401") Then
						hint = "｜Client-Id / Api-Key 不对"
					ElseIf errMsg.Contains("HTTP 429") Then
						hint = "｜请求太频繁，等 1~2 分钟再点一次"
					End If
					failList.Add(sn & "   （" & errMsg & hint & "）")
				End If
			Next
		Catch ex As Exception
			' An exception outside the per-order Try stops the loop. Counts gathered so far stay
			' in the report, and this line is added to the failure count.
			failList.Add("整体出错（后面的单没处理）：" & ex.Message)
		Finally
			If showProgress Then
				Try
					Foxtable.RibbonMenu.StatusBar.ProgressBar.Value = 0
					Foxtable.RibbonMenu.StatusBar.ProgressBar.Visible = False
					Foxtable.RibbonMenu.StatusBar.Message1 = ""
					Foxtable.RibbonMenu.StatusBar.Message2 = ""
					Foxtable.RibbonMenu.StatusBar.Refresh()
				Catch
				End Try
			End If
			' The flag is restored even after an exception, which keeps nested or concurrent calls
			' consistent.
			Vars.Var("OZ_Busy") = wasBusy
		End Try

		'----------------------------------------------------------
		' 汇总：新下载/已有 + 分类（平台还没生成面单的 / 状态不在范围的）+ 失败原因 + 面单目录
		Dim report As New System.Text.StringBuilder()
		' The failure total is failList.Count, so it includes any overall-error line. Wrong-state
		' and not-yet-generated orders are listed below but are not part of the total.
		report.AppendLine("面单：新下载 " & newCount & " 张，已有跳过 " & skipCount & " 张，失败 " & failList.Count & " 张")
		report.AppendLine("面单目录：" & dir)
		If noMdList.Count > 0 Then
			report.AppendLine("")
			report.AppendLine("以下 " & noMdList.Count & " 单平台还没生成面单（多为还没备货完），等它转到「等待打包」后再下即可：")
			For Each m As String In noMdList
				report.AppendLine("   " & m)
			Next
		End If
		If badStateList.Count > 0 Then
			report.AppendLine("")
			report.AppendLine("以下 " & badStateList.Count & " 单的状态不在下载范围（只下「等待备货」「等待打包」），没去要：")
			For Each m As String In badStateList
				report.AppendLine("   " & m)
			Next
		End If
		If failList.Count > 0 Then
			report.AppendLine("")
			report.AppendLine("以下 " & failList.Count & " 单要面单时出错了：")
			For Each f As String In failList
				report.AppendLine("   " & f)
			Next
		End If

		Return report.ToString()

	End Function

End Module

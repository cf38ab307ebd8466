' Stand-in for the OZON seller API (api-seller.ozon.ru) and the exchange-rate service (open.er-api.com):
' the HTTP core - start/stop, routing, Client-Id/Api-Key check, reply and JSON/PDF helpers.
' State (reports, carriages, acts, posting status changes) lives in memory per Server instance.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace OzonApi
	Public Class Server
		Private ReadOnly _listener As New HttpListener
		Private ReadOnly _port As Integer
		Private ReadOnly _data As JObject
		Private ReadOnly _reports As New Dictionary(Of String, JObject)
		Private ReadOnly _carriages As New List(Of JObject)
		Private ReadOnly _acts As New List(Of JObject)
		Private _nextCarriage As Long = 27000001
		Private _nextAct As Long = 51000001

		Private Class Reply
			Public Status As Integer = 200
			Public ContentType As String = "application/json; charset=utf-8"
			Public Body As Byte()
		End Class

		Private Sub New(data As JObject, port As Integer)
			_data = data
			_port = port
		End Sub

		''' <summary>Base address, e.g. http://127.0.0.1:5080 (no trailing slash).</summary>
		Public ReadOnly Property Url As String
			Get
				Return "http://127.0.0.1:" & _port
			End Get
		End Property

		''' <summary>Reads the data file and starts serving on 127.0.0.1:port.</summary>
		Public Shared Function Start(dataFile As String, port As Integer) As Server
			Dim s As New Server(CType(ReadJson(File.ReadAllText(dataFile, Encoding.UTF8)), JObject), port)
			s._listener.Prefixes.Add(s.Url & "/")
			s._listener.Start()
			Dim t As New Thread(AddressOf s.Run)
			t.IsBackground = True
			t.Start()
			Return s
		End Function

		Public Sub [Stop]()
			Try
				_listener.Stop()
				_listener.Close()
			Catch
			End Try
		End Sub

		Private Sub Run()
			Do While _listener.IsListening
				Dim ctx As HttpListenerContext
				Try
					ctx = _listener.GetContext()
				Catch
					Exit Do
				End Try
				Dim r As Reply
				Try
					r = Handle(ctx.Request)
				Catch ex As Exception
					r = Fail(500, "INTERNAL: " & ex.Message)
				End Try
				Try
					ctx.Response.StatusCode = r.Status
					ctx.Response.ContentType = r.ContentType
					ctx.Response.ContentLength64 = r.Body.Length
					ctx.Response.OutputStream.Write(r.Body, 0, r.Body.Length)
					ctx.Response.OutputStream.Close()
				Catch
				End Try
			Loop
		End Sub

		Private Function Handle(req As HttpListenerRequest) As Reply
			Dim path As String = req.Url.AbsolutePath
			Dim baseUrl As String = "http://" & req.UserHostName
			If req.HttpMethod = "GET" Then
				' No keys needed: exchange rate, report file, product image.
				If path.StartsWith("/v6/latest/") Then Return Rate(path.Substring(11))
				If path.StartsWith("/reports/") Then Return ReportFile(Uri.UnescapeDataString(path.Substring(9)))
				If path.StartsWith("/images/") Then Return ProductImage(Uri.UnescapeDataString(path.Substring(8)))
			ElseIf req.HttpMethod = "POST" AndAlso Routes().ContainsKey(path) Then
				Dim text As String
				Using rd As New StreamReader(req.InputStream, Encoding.UTF8)
					text = rd.ReadToEnd()
				End Using
				Dim cid As String = If(req.Headers("Client-Id"), "").Trim
				Dim key As String = If(req.Headers("Api-Key"), "").Trim
				If cid = "" OrElse key = "" Then Return Fail(401, "Client-Id and Api-Key headers are required")
				Dim shop As JObject = Nothing
				For Each s As JObject In _data("shops")
					If S_(s("client_id")) = cid Then shop = s
				Next
				If shop Is Nothing OrElse S_(shop("api_key")) <> key Then Return Fail(403, "Invalid Client-Id or Api-Key")
				Dim body As JObject = Nothing
				Try
					body = TryCast(ReadJson(If(text.Trim = "", "{}", text)), JObject)
				Catch
				End Try
				If body Is Nothing Then Return Fail(400, "INVALID_ARGUMENT: request body must be a JSON object")
				Return Routes()(path)(cid, body, baseUrl)
			End If
			Return Fail(404, "Not found: " & req.HttpMethod & " " & path)
		End Function

		' Authenticated OZON calls (all POST with a JSON body): path -> handler(shop client_id, body, base URL).
		Private Function Routes() As Dictionary(Of String, Func(Of String, JObject, String, Reply))
			Return New Dictionary(Of String, Func(Of String, JObject, String, Reply)) From {
				{"/v4/posting/fbs/list", Function(c, b, u) ListPostings(c, b, "FBS")},
				{"/v3/posting/fbo/list", Function(c, b, u) ListPostings(c, b, "FBO")},
				{"/v3/posting/fbs/get", Function(c, b, u) GetPosting(c, b, "FBS")},
				{"/v2/posting/fbo/get", Function(c, b, u) GetPosting(c, b, "FBO")},
				{"/v1/report/postings/create", Function(c, b, u) ReportCreate(c, b)},
				{"/v1/report/info", Function(c, b, u) ReportInfo(c, b, u)},
				{"/v2/posting/fbs/package-label", Function(c, b, u) PackageLabel(c, b)},
				{"/v3/product/info/list", Function(c, b, u) ProductInfo(b, u)},
				{"/v2/carriage/delivery/list", Function(c, b, u) DeliveryList(c, b)},
				{"/v1/carriage/get", Function(c, b, u) CarriageGet(c, b)},
				{"/v1/carriage/create", Function(c, b, u) CarriageCreate(c, b)},
				{"/v1/carriage/set-postings", Function(c, b, u) CarriageSetPostings(c, b)},
				{"/v1/carriage/courier-contact/set", Function(c, b, u) CarriageContact(c, b)},
				{"/v1/carriage/approve", Function(c, b, u) CarriageApprove(c, b)},
				{"/v2/posting/fbs/act/check-status", Function(c, b, u) ActCheckStatus(c, b)},
				{"/v2/posting/fbs/act/list", Function(c, b, u) ActList(c, b)},
				{"/v2/posting/fbs/act/get-postings", Function(c, b, u) ActGetPostings(c, b)},
				{"/v2/posting/fbs/act/get-container-labels", Function(c, b, u) ActDocument(c, b, True)},
				{"/v2/posting/fbs/act/get-pdf", Function(c, b, u) ActDocument(c, b, False)}}
		End Function

		'---------------- replies ----------------
		Private Shared Function Json(o As JToken, Optional status As Integer = 200) As Reply
			Return New Reply With {.Status = status, .Body = Encoding.UTF8.GetBytes(o.ToString(Formatting.None))}
		End Function

		' OZON-style error body: {"code":<gRPC code>,"message":"...","details":[]}.
		Private Shared Function Fail(status As Integer, message As String) As Reply
			Dim code As Integer = 13
			Select Case status
				Case 400 : code = 3
				Case 401 : code = 16
				Case 403 : code = 7
				Case 404 : code = 5
			End Select
			Return Json(New JObject(New JProperty("code", code), New JProperty("message", message), New JProperty("details", New JArray)), status)
		End Function

		Private Shared Function Pdf(bytes As Byte()) As Reply
			Return New Reply With {.ContentType = "application/pdf", .Body = bytes}
		End Function

		'---------------- JSON / value helpers ----------------
		' Dates stay strings (no Date tokens), so they go back out exactly as in the data file.
		Friend Shared Function ReadJson(text As String) As JToken
			Using r As New JsonTextReader(New StringReader(text))
				r.DateParseHandling = DateParseHandling.None
				Return JToken.ReadFrom(r)
			End Using
		End Function

		Private Shared Function S_(t As JToken) As String
			If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
			Return t.ToString().Trim()
		End Function

		Private Shared Function L_(t As JToken) As Long
			Dim v As Long = 0
			Long.TryParse(S_(t), v)
			Return v
		End Function

		Private Shared Function Dec(t As JToken) As Decimal
			Dim v As Decimal = 0
			Decimal.TryParse(S_(t), NumberStyles.Number, CultureInfo.InvariantCulture, v)
			Return v
		End Function

		' A JSON array (strings or numbers) or a single value, as strings.
		Private Shared Function StrList(t As JToken) As List(Of String)
			Dim res As New List(Of String)
			If TypeOf t Is JArray Then
				For Each x As JToken In t
					If S_(x) > "" Then res.Add(S_(x))
				Next
			ElseIf S_(t) > "" Then
				res.Add(S_(t))
			End If
			Return res
		End Function

		Private Shared Function TryUtc(t As JToken, ByRef d As DateTime) As Boolean
			Return DateTime.TryParse(S_(t), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, d)
		End Function

		Private Shared Function Obj(ParamArray kv As Object()) As JObject
			Dim o As New JObject
			For i As Integer = 0 To kv.Length - 2 Step 2
				o(CStr(kv(i))) = If(TypeOf kv(i + 1) Is JToken, CType(kv(i + 1), JToken), New JValue(kv(i + 1)))
			Next
			Return o
		End Function

		'---------------- minimal PDF ----------------
		' One A4 page per entry, each a list of text lines (Helvetica; non-ASCII shown as '?').
		Private Shared Function MakePdf(pages As List(Of List(Of String))) As Byte()
			Dim objs As New List(Of String)
			Dim kids As New StringBuilder
			For i As Integer = 0 To pages.Count - 1
				kids.Append(4 + 2 * i).Append(" 0 R ")
			Next
			objs.Add("<< /Type /Catalog /Pages 2 0 R >>")
			objs.Add("<< /Type /Pages /Kids [" & kids.ToString().Trim() & "] /Count " & pages.Count & " >>")
			objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>")
			For i As Integer = 0 To pages.Count - 1
				Dim st As New StringBuilder("BT /F1 14 Tf 18 TL 50 790 Td")
				For Each line As String In pages(i)
					Dim esc As String = RegularExpressions.Regex.Replace(line, "[^\x20-\x7E]", "?")
					st.Append(" (").Append(RegularExpressions.Regex.Replace(esc, "([()\\])", "\$1")).Append(") Tj T*")
				Next
				st.Append(" ET")
				objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>")
				objs.Add("<< /Length " & st.Length & " >>" & vbLf & "stream" & vbLf & st.ToString() & vbLf & "endstream")
			Next
			Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
			Dim offsets As New List(Of Integer)
			For i As Integer = 0 To objs.Count - 1
				offsets.Add(sb.Length)
				sb.Append(i + 1).Append(" 0 obj" & vbLf).Append(objs(i)).Append(vbLf & "endobj" & vbLf)
			Next
			Dim xref As Integer = sb.Length
			sb.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
			For Each o As Integer In offsets
				sb.Append(o.ToString("0000000000")).Append(" 00000 n " & vbLf)
			Next
			sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
			Return Encoding.ASCII.GetBytes(sb.ToString())
		End Function
	End Class
End Namespace

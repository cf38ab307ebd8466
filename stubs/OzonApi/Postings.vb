' Stand-in for the OZON seller API and the exchange-rate service: postings (list/get), the postings
' report (create/info/CSV file), package labels, product info and images, and the CNY exchange rate.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace OzonApi
	Partial Public Class Server

		'---------------- data access ----------------
		' The shop's postings of one scheme ("FBS"/"FBO"; "" = both), oldest first.
		Private Function PostingsOf(cid As String, scheme As String) As List(Of JObject)
			Dim res As New List(Of JObject)
			For Each p As JObject In _data("postings")
				If S_(p("client_id")) = cid AndAlso (scheme = "" OrElse String.Equals(S_(p("scheme")), scheme, StringComparison.OrdinalIgnoreCase)) Then res.Add(p)
			Next
			res.Sort(Function(a, b) String.CompareOrdinal(S_(a("in_process_at")), S_(b("in_process_at"))))
			Return res
		End Function

		Private Function FindPosting(cid As String, pn As String, scheme As String) As JObject
			Return PostingsOf(cid, scheme).Find(Function(p) S_(p("posting_number")) = pn)
		End Function

		' The posting as OZON shows it: without the stand-in's own keys (client_id, scheme).
		Private Shared Function View(p As JObject) As JObject
			Dim v As JObject = CType(p.DeepClone(), JObject)
			v.Remove("client_id")
			v.Remove("scheme")
			Return v
		End Function

		Private Function InWindow(p As JObject, hasFrom As Boolean, dFrom As DateTime, hasTo As Boolean, dTo As DateTime) As Boolean
			Dim d As DateTime
			If Not TryUtc(p("in_process_at"), d) Then Return False
			Return (Not hasFrom OrElse d >= dFrom) AndAlso (Not hasTo OrElse d <= dTo)
		End Function

		'---------------- /v4/posting/fbs/list, /v3/posting/fbo/list ----------------
		Private Function ListPostings(cid As String, body As JObject, scheme As String) As Reply
			Dim f As JObject = If(TryCast(body("filter"), JObject), New JObject)
			Dim dFrom, dTo As DateTime
			Dim hasFrom As Boolean = TryUtc(f("since"), dFrom), hasTo As Boolean = TryUtc(f("to"), dTo)
			Dim status As String = S_(f("status"))
			Dim rows As List(Of JObject) = PostingsOf(cid, scheme).FindAll(Function(p) InWindow(p, hasFrom, dFrom, hasTo, dTo) AndAlso (status = "" OrElse S_(p("status")) = status))
			If Not S_(body("dir")).Equals("ASC", StringComparison.OrdinalIgnoreCase) Then rows.Reverse()
			Dim limit As Integer = CInt(L_(body("limit")))
			If limit <= 0 OrElse limit > 1000 Then limit = 100
			' The cursor is the position of the next page; FBO also takes a plain offset.
			Dim start As Integer = CInt(If(S_(body("cursor")) > "", L_(body("cursor")), L_(body("offset"))))
			If start < 0 Then start = 0
			Dim page As New JArray
			For i As Integer = start To Math.Min(rows.Count, start + limit) - 1
				page.Add(View(rows(i)))
			Next
			Dim hasNext As Boolean = start + limit < rows.Count
			Dim res As JObject = Obj(If(scheme = "FBS", "postings", "result"), page, "has_next", hasNext,
									 "cursor", If(hasNext, (start + limit).ToString(), ""))
			Return Json(res)
		End Function

		'---------------- /v3/posting/fbs/get, /v2/posting/fbo/get ----------------
		Private Function GetPosting(cid As String, body As JObject, scheme As String) As Reply
			Dim pn As String = S_(body("posting_number"))
			Dim p As JObject = FindPosting(cid, pn, scheme)
			If p Is Nothing Then Return Fail(404, "POSTING_NOT_FOUND: " & pn)
			Return Json(Obj("result", View(p)))
		End Function

		'---------------- /v1/report/postings/create, /v1/report/info, GET /reports/<code>.csv ----------------
		Private Function ReportCreate(cid As String, body As JObject) As Reply
			Dim f As JObject = If(TryCast(body("filter"), JObject), New JObject)
			Dim dFrom, dTo As DateTime
			Dim hasFrom As Boolean = TryUtc(f("processed_at_from"), dFrom), hasTo As Boolean = TryUtc(f("processed_at_to"), dTo)
			Dim schemas As List(Of String) = StrList(f("delivery_schema")).ConvertAll(Function(x) x.ToUpperInvariant())
			If schemas.Count = 0 Then schemas.AddRange({"FBS", "FBO"})
			Dim rows As List(Of JObject) = PostingsOf(cid, "").FindAll(Function(p) schemas.Contains(S_(p("scheme")).ToUpperInvariant()) AndAlso InWindow(p, hasFrom, dFrom, hasTo, dTo))
			Dim code As String = "REPORT_seller_postings_" & cid & "_" & (_reports.Count + 1) & "_" & Guid.NewGuid().ToString()
			_reports(code) = Obj("client_id", cid, "csv", PostingsCsv(rows), "created_at", DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"))
			Return Json(Obj("result", Obj("code", code)))
		End Function

		Private Function ReportInfo(cid As String, body As JObject, baseUrl As String) As Reply
			Dim code As String = S_(body("code"))
			If Not _reports.ContainsKey(code) OrElse S_(_reports(code)("client_id")) <> cid Then Return Fail(404, "REPORT_NOT_FOUND: " & code)
			' The report is ready as soon as it is created, so info always answers "success" with
			' its file. OZON builds a postings report in the background, and the real info call
			' can show a pending status first.
			Return Json(Obj("result", Obj("code", code, "status", "success", "error", "", "report_type", "SELLER_POSTINGS",
										  "created_at", _reports(code)("created_at"), "file", baseUrl & "/reports/" & Uri.EscapeDataString(code) & ".csv")))
		End Function

		Private Function ReportFile(name As String) As Reply
			Dim code As String = If(name.EndsWith(".csv"), name.Substring(0, name.Length - 4), name)
			If Not _reports.ContainsKey(code) Then Return Fail(404, "REPORT_NOT_FOUND: " & code)
			Dim enc As New UTF8Encoding(True)
			Dim bytes As Byte() = enc.GetPreamble().Concat(enc.GetBytes(S_(_reports(code)("csv")))).ToArray()
			Return New Reply With {.ContentType = "text/csv; charset=utf-8", .Body = bytes}
		End Function

		' Positional layout read by the importer: 21 columns, ';', every field quoted, dates Moscow time
		' (UTC+3) as yyyy-MM-dd HH:mm:ss, one row per product; col 9 posting total, 18 line total, 20 quantity.
		Private Function PostingsCsv(rows As List(Of JObject)) As String
			Dim sb As New StringBuilder
			Line(sb, "Номер заказа", "Номер отправления", "Принят в обработку", "Склад отгрузки", "Дата отгрузки", "Статус",
				 "Дата доставки", "Способ доставки", "Служба доставки", "Сумма отправления", "Код валюты отправления",
				 "Наименование товара", "Модель", "Цвет", "OZON id", "Артикул", "Ваша цена", "Код валюты товара",
				 "Оплачено покупателем", "Код валюты покупателя", "Количество")
			For Each p As JObject In rows
				Dim prods As JArray = If(TryCast(p("products"), JArray), New JArray)
				Dim total As Decimal = 0
				For Each it As JToken In prods
					total += Dec(it("price")) * L_(it("quantity"))
				Next
				For Each it As JToken In prods
					Dim cat As JObject = Catalog(S_(it("offer_id")), "")
					Dim price As Decimal = Dec(it("price")), qty As Long = L_(it("quantity"))
					Line(sb, S_(p("order_number")), S_(p("posting_number")), Msk(p("in_process_at")), S_(p.SelectToken("warehouse.name")),
						 Msk(p("shipment_date")), RuStatus(S_(p("status"))), "", S_(p.SelectToken("delivery_method.name")),
						 S_(p.SelectToken("tpl_provider.name")), Money(total), "RUB", S_(it("name")),
						 If(cat Is Nothing, "", S_(cat("model"))), If(cat Is Nothing, "", S_(cat("color"))),
						 S_(it("sku")), S_(it("offer_id")), Money(price), "RUB", Money(price * qty), "RUB", qty.ToString())
				Next
			Next
			Return sb.ToString()
		End Function

		Private Shared Sub Line(sb As StringBuilder, ParamArray cells As String())
			sb.Append(String.Join(";", cells.Select(Function(c) """" & c.Replace("""", """""") & """"))).Append(vbLf)
		End Sub

		Private Shared Function Money(d As Decimal) As String
			Return d.ToString("0.00", CultureInfo.InvariantCulture)
		End Function

		Private Shared Function Msk(t As JToken) As String
			Dim d As DateTime
			If Not TryUtc(t, d) Then Return ""
			Return d.AddHours(3).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
		End Function

		' Russian status texts as in the seller report; each matches the importer's substring map.
		Private Shared Function RuStatus(code As String) As String
			Select Case code
				Case "awaiting_registration", "acceptance_in_progress", "awaiting_approve" : Return "Принят в обработку"
				Case "awaiting_packaging" : Return "Ожидает сборки"
				Case "awaiting_deliver" : Return "Ожидает отгрузки"
				Case "sent_by_seller" : Return "Приёмка на складе Ozon"
				Case "delivering" : Return "Доставляется"
				Case "driver_pickup" : Return "Доставляется курьером"
				Case "delivered" : Return "Доставлен"
				Case "cancelled" : Return "Отменён"
				Case "cancelled_with_compensation" : Return "Отменён с компенсацией"
				Case "arbitration", "client_arbitration" : Return "Арбитраж"
				Case "not_accepted" : Return "Не принят на сортировочном центре"
				Case Else : Return code
			End Select
		End Function

		'---------------- /v2/posting/fbs/package-label ----------------
		Private Function PackageLabel(cid As String, body As JObject) As Reply
			Dim pns As List(Of String) = StrList(body("posting_number"))
			If pns.Count = 0 Then Return Fail(400, "INVALID_ARGUMENT: posting_number is required")
			Dim pages As New List(Of List(Of String))
			For Each pn As String In pns
				Dim p As JObject = FindPosting(cid, pn, "FBS")
				If p Is Nothing Then Return Fail(404, "POSTING_NOT_FOUND: " & pn)
				Dim st As String = S_(p("status"))
				If st <> "awaiting_packaging" AndAlso st <> "awaiting_deliver" Then Return Fail(400, "INVALID_ARGUMENT: no package label for posting " & pn & " in status " & st)
				Dim lines As New List(Of String) From {"OZON package label", "Posting: " & pn, "Order: " & S_(p("order_number")),
					"Delivery method id: " & S_(p.SelectToken("delivery_method.id")), "Tracking: " & S_(p("tracking_number"))}
				For Each it As JToken In If(TryCast(p("products"), JArray), New JArray)
					lines.Add(S_(it("offer_id")) & "  sku " & S_(it("sku")) & "  x" & S_(it("quantity")))
				Next
				pages.Add(lines)
			Next
			Return Pdf(MakePdf(pages))
		End Function

		'---------------- /v3/product/info/list, GET /images/<offer_id>.jpg ----------------
		Private Function Catalog(offerId As String, sku As String) As JObject
			For Each pr As JObject In _data("products")
				If (offerId > "" AndAlso S_(pr("offer_id")) = offerId) OrElse (sku > "" AndAlso S_(pr("sku")) = sku) Then Return pr
			Next
			Return Nothing
		End Function

		Private Function ProductInfo(body As JObject, baseUrl As String) As Reply
			Dim offers As List(Of String) = StrList(body("offer_id")), skus As List(Of String) = StrList(body("sku"))
			Dim items As New JArray
			For Each pr As JObject In _data("products")
				If offers.Contains(S_(pr("offer_id"))) OrElse skus.Contains(S_(pr("sku"))) Then
					' A product with no image colour has no picture: its primary_image is empty.
					items.Add(Obj("offer_id", pr("offer_id"), "sku", pr("sku"), "name", pr("name"),
								  "primary_image", If(S_(pr("image_color")) = "", "", baseUrl & "/images/" & Uri.EscapeDataString(S_(pr("offer_id"))) & ".jpg")))
				End If
			Next
			Return Json(Obj("items", items))
		End Function

		' A JPEG: a box in the product's colour with its offer_id written on it.
		Private Function ProductImage(name As String) As Reply
			Dim pr As JObject = Catalog(If(name.EndsWith(".jpg"), name.Substring(0, name.Length - 4), name), "")
			If pr Is Nothing OrElse S_(pr("image_color")) = "" Then Return Fail(404, "image not found: " & name)
			Using bmp As New Bitmap(300, 300), g As Graphics = Graphics.FromImage(bmp), ms As New MemoryStream
				Dim col As Color = Color.SteelBlue
				Try : col = ColorTranslator.FromHtml(S_(pr("image_color"))) : Catch : End Try
				g.Clear(Color.White)
				Using br As New SolidBrush(col)
					g.FillRectangle(br, 20, 20, 260, 260)
				End Using
				Try
					Using fnt As New Font(FontFamily.GenericSansSerif, 18, FontStyle.Bold)
						g.DrawString(S_(pr("offer_id")), fnt, Brushes.White, New RectangleF(30, 120, 240, 60),
									 New StringFormat With {.Alignment = StringAlignment.Center})
					End Using
				Catch
				End Try
				bmp.Save(ms, ImageFormat.Jpeg)
				Return New Reply With {.ContentType = "image/jpeg", .Body = ms.ToArray()}
			End Using
		End Function

		'---------------- GET /v6/latest/<code> (open.er-api.com) ----------------
		Private Function Rate(code As String) As Reply
			' open.er-api.com serves many base currencies, each with a full table of rates. This
			' stub knows only CNY, gives any other code the unsupported-code error, and its table
			' holds just CNY and RUB.
			If Not code.Equals("CNY", StringComparison.OrdinalIgnoreCase) Then
				Return Json(Obj("result", "error", "error-type", "unsupported-code"), 404)
			End If
			Return Json(Obj("result", "success", "base_code", "CNY", "time_last_update_utc", DateTime.UtcNow.ToString("r"),
							"rates", Obj("CNY", 1, "RUB", Dec(_data("rub_per_cny")))))
		End Function
	End Class
End Namespace

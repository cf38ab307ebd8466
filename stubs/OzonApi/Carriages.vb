' Stand-in for the OZON seller API and the exchange-rate service: FBS shipments - carriages
' (delivery/list, create, get, set-postings, courier-contact/set, approve) and acts
' (check-status, list, get-postings, get-container-labels, get-pdf), kept in memory.
Imports System.Globalization
Imports Newtonsoft.Json.Linq

Namespace OzonApi
	Partial Public Class Server

		Private Shared Function MethodId(p As JObject) As Long
			Return L_(p.SelectToken("delivery_method.id"))
		End Function

		Private Function FindCarriage(cid As String, id As Long) As JObject
			Return _carriages.Find(Function(c) L_(c("id")) = id AndAlso S_(c("client_id")) = cid)
		End Function

		' The shop's carriage named by body.carriage_id, or the error reply (unknown; not "new" when mustBeNew).
		Private Function Carriage(cid As String, body As JObject, mustBeNew As Boolean, ByRef c As JObject) As Reply
			c = FindCarriage(cid, L_(body("carriage_id")))
			If c Is Nothing Then Return Fail(404, "CARRIAGE_NOT_FOUND: " & S_(body("carriage_id")))
			If mustBeNew AndAlso S_(c("status")) <> "new" Then Return Fail(400, "INVALID_ARGUMENT: carriage status is " & S_(c("status")))
			Return Nothing
		End Function

		' An act by its own id, or (byCarriage) the act made from that carriage.
		Private Function FindAct(cid As String, id As Long, byCarriage As Boolean) As JObject
			Return _acts.Find(Function(a) S_(a("client_id")) = cid AndAlso (L_(a("id")) = id OrElse (byCarriage AndAlso L_(a("carriage_id")) = id)))
		End Function

		' The shop's FBS postings of a delivery method that are packed and waiting for shipment.
		Private Function ReadyPostings(cid As String, mid As Long) As List(Of JObject)
			Return PostingsOf(cid, "FBS").FindAll(Function(p) MethodId(p) = mid AndAlso S_(p("status")) = "awaiting_deliver")
		End Function

		'---------------- /v2/carriage/delivery/list ----------------
		' One entry per delivery method of the shop's FBS postings, with its carriages, open (new) or approved.
		Private Function DeliveryList(cid As String, body As JObject) As Reply
			Dim want As Long = L_(body.SelectToken("filter.delivery_method_id"))
			Dim limit As Integer = CInt(L_(body("limit")))
			If limit <= 0 Then limit = 50
			Dim methods As New JArray, seen As New List(Of Long)
			For Each p As JObject In PostingsOf(cid, "FBS")
				Dim mid As Long = MethodId(p)
				If mid = 0 OrElse seen.Contains(mid) OrElse (want <> 0 AndAlso mid <> want) OrElse methods.Count >= limit Then Continue For
				seen.Add(mid)
				Dim carr As New JArray
				For Each c As JObject In _carriages
					If S_(c("client_id")) = cid AndAlso L_(c("delivery_method_id")) = mid Then
						carr.Add(Obj("id", c("id"), "status", c("status")))
					End If
				Next
				methods.Add(Obj("delivery_method_id", mid, "delivery_method_name", p.SelectToken("delivery_method.name"),
								"mandatory_packaged_count", ReadyPostings(cid, mid).Count, "optional_packaged_count", 0, "carriages", carr))
			Next
			Return Json(Obj("methods", methods, "has_next", False))
		End Function

		'---------------- /v1/carriage/create ----------------
		' A new carriage takes all of the method's postings that wait for shipment, as OZON does.
		Private Function CarriageCreate(cid As String, body As JObject) As Reply
			Dim mid As Long = L_(body("delivery_method_id"))
			If mid = 0 OrElse Not PostingsOf(cid, "FBS").Exists(Function(p) MethodId(p) = mid) Then
				Return Fail(400, "INVALID_ARGUMENT: unknown delivery_method_id " & S_(body("delivery_method_id")))
			End If
			Dim id As Long = _nextCarriage
			_nextCarriage += 1
			_carriages.Add(Obj("id", id, "client_id", cid, "delivery_method_id", mid, "status", "new",
							   "departure_date", S_(body("departure_date")), "contact", JValue.CreateNull(),
							   "postings", New JArray(ReadyPostings(cid, mid).Select(Function(p) S_(p("posting_number"))))))
			Return Json(Obj("carriage_id", id))
		End Function

		'---------------- /v1/carriage/get ----------------
		Private Function CarriageGet(cid As String, body As JObject) As Reply
			Dim c As JObject = Nothing, e As Reply = Carriage(cid, body, False, c)
			If e IsNot Nothing Then Return e
			Dim actions As New JArray
			If S_(c("status")) = "new" Then
				actions.Add("set_postings")
				If c("contact").Type = JTokenType.Null Then actions.Add("set_courier_contact")
				actions.Add("approve")
			End If
			Dim act As JObject = FindAct(cid, L_(c("id")), True)
			Return Json(Obj("carriage_id", c("id"), "status", c("status"), "delivery_method_id", c("delivery_method_id"),
							"act_id", If(act Is Nothing, 0L, L_(act("id"))), "available_actions", actions))
		End Function

		'---------------- /v1/carriage/set-postings ----------------
		' Replaces the carriage's composition with the accepted postings; one result per posting asked.
		Private Function CarriageSetPostings(cid As String, body As JObject) As Reply
			Dim c As JObject = Nothing, e As Reply = Carriage(cid, body, True, c)
			If e IsNot Nothing Then Return e
			Dim results As New JArray, ok As New JArray
			For Each pn As String In StrList(body("posting_numbers"))
				Dim p As JObject = FindPosting(cid, pn, "FBS")
				Dim err As String = ""
				If p Is Nothing Then
					err = "POSTING_NOT_FOUND"
				ElseIf MethodId(p) <> L_(c("delivery_method_id")) Then
					err = "POSTING_HAS_OTHER_DELIVERY_METHOD"
				ElseIf S_(p("status")) <> "awaiting_deliver" Then
					err = "POSTING_WRONG_STATUS: " & S_(p("status"))
				Else
					ok.Add(pn)
				End If
				results.Add(Obj("posting_number", pn, "result", err = "", "error", err))
			Next
			c("postings") = ok
			Return Json(Obj("result", results))
		End Function

		'---------------- /v1/carriage/courier-contact/set ----------------
		Private Function CarriageContact(cid As String, body As JObject) As Reply
			Dim c As JObject = Nothing, e As Reply = Carriage(cid, body, True, c)
			If e IsNot Nothing Then Return e
			Dim phone As String = If(S_(body("phone")) > "", S_(body("phone")), S_(body("courier_phone")))
			Dim name As String = If(S_(body("name")) > "", S_(body("name")), S_(body("courier_name")))
			If phone = "" Then Return Fail(400, "INVALID_ARGUMENT: phone is required")
			c("contact") = Obj("name", name, "phone", phone)
			Return Json(Obj("result", True))
		End Function

		'---------------- /v1/carriage/approve ----------------
		' Approves the carriage, makes its act and moves its postings to "delivering".
		Private Function CarriageApprove(cid As String, body As JObject) As Reply
			Dim c As JObject = Nothing, e As Reply = Carriage(cid, body, True, c)
			If e IsNot Nothing Then Return e
			Dim pns As JArray = CType(c("postings"), JArray)
			If pns.Count = 0 Then Return Fail(400, "INVALID_ARGUMENT: carriage has no postings")
			If c("contact").Type = JTokenType.Null Then Return Fail(400, "INVALID_ARGUMENT: set_courier_contact is required before approve")
			Dim boxes As Long = L_(body("containers_count"))
			c("status") = "approved"
			c("containers_count") = If(boxes > 0, boxes, 1)
			' The act is stored as "ready" as soon as the carriage is approved, so check-status
			' reports it done at once, unlike OZON, where the act is formed asynchronously and
			' check-status has to be polled until it is ready.
			_acts.Add(Obj("id", _nextAct, "client_id", cid, "carriage_id", c("id"), "delivery_method_id", c("delivery_method_id"), "status", "ready",
						  "created_at", DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"), "containers_count", c("containers_count"), "postings", pns))
			_nextAct += 1
			For Each pn As JToken In pns
				FindPosting(cid, S_(pn), "FBS")("status") = "delivering"
			Next
			Return Json(Obj("result", True))
		End Function

		'---------------- /v2/posting/fbs/act/check-status ----------------
		' By carriage id (or act id): "ready" once approved, "pending" before.
		Private Function ActCheckStatus(cid As String, body As JObject) As Reply
			Dim id As Long = L_(body("id"))
			Dim act As JObject = FindAct(cid, id, True)
			If act IsNot Nothing Then Return Json(Obj("result", Obj("id", act("id"), "carriage_id", act("carriage_id"), "status", act("status"))))
			If FindCarriage(cid, id) IsNot Nothing Then Return Json(Obj("result", Obj("id", id, "status", "pending")))
			Return Fail(404, "ACT_NOT_FOUND: " & S_(body("id")))
		End Function

		'---------------- /v2/posting/fbs/act/list ----------------
		' Acts whose creation day (this machine's local date) lies in filter.date_from..date_to.
		Private Function ActList(cid As String, body As JObject) As Reply
			Dim dFrom As Date = Date.MinValue, dTo As Date = Date.MaxValue, d As Date
			If Date.TryParseExact(S_(body.SelectToken("filter.date_from")), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then dFrom = d
			If Date.TryParseExact(S_(body.SelectToken("filter.date_to")), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then dTo = d
			Dim limit As Integer = CInt(L_(body("limit")))
			If limit <= 0 Then limit = 50
			Dim res As New JArray
			For Each a As JObject In _acts
				Dim created As DateTime
				TryUtc(a("created_at"), created)
				Dim day As Date = created.ToLocalTime().Date
				If S_(a("client_id")) = cid AndAlso day >= dFrom AndAlso day <= dTo AndAlso res.Count < limit Then
					res.Add(Obj("id", a("id"), "delivery_method_id", a("delivery_method_id"), "status", a("status"),
								"created_at", a("created_at"), "carriage_id", a("carriage_id")))
				End If
			Next
			Return Json(Obj("result", res))
		End Function

		'---------------- /v2/posting/fbs/act/get-postings ----------------
		Private Function ActGetPostings(cid As String, body As JObject) As Reply
			Dim act As JObject = FindAct(cid, L_(body("id")), False)
			If act Is Nothing Then Return Fail(404, "ACT_NOT_FOUND: " & S_(body("id")))
			Dim res As New JArray
			For Each pn As JToken In act("postings")
				Dim p As JObject = FindPosting(cid, S_(pn), "FBS")
				res.Add(Obj("posting_number", pn, "status", If(p Is Nothing, "", S_(p("status")))))
			Next
			Return Json(Obj("result", res))
		End Function

		'---------------- /v2/posting/fbs/act/get-container-labels, /get-pdf ----------------
		' Raw PDF for an act id or a carriage id: one label page per container, or the act listing its postings.
		Private Function ActDocument(cid As String, body As JObject, labels As Boolean) As Reply
			Dim id As Long = L_(body("id"))
			Dim act As JObject = FindAct(cid, id, True)
			If act Is Nothing Then
				If FindCarriage(cid, id) IsNot Nothing Then Return Fail(400, "INVALID_ARGUMENT: carriage " & id & " is not approved, no act yet")
				Return Fail(404, "ACT_NOT_FOUND: " & S_(body("id")))
			End If
			Dim head As String = "Act " & S_(act("id")) & "  carriage " & S_(act("carriage_id")) & "  delivery method " & S_(act("delivery_method_id"))
			Dim pns As JArray = CType(act("postings"), JArray)
			Dim pages As New List(Of List(Of String))
			If labels Then
				Dim n As Long = L_(act("containers_count"))
				For i As Long = 1 To n
					pages.Add(New List(Of String) From {"OZON container label", head, "Container " & i & " of " & n, "Postings: " & pns.Count})
				Next
			Else
				Dim lines As New List(Of String) From {"OZON act of acceptance and transfer", head, "Created: " & S_(act("created_at")),
													  "Containers: " & S_(act("containers_count")), "Postings:"}
				For Each pn As JToken In pns
					lines.Add("  " & S_(pn))
				Next
				pages.Add(lines)
			End If
			' Each page here holds only plain text lines, whereas OZON's container labels are
			' printable labels that carry barcodes.
			Return Pdf(MakePdf(pages))
		End Function
	End Class
End Namespace

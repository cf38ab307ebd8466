' Helpers for the OZON订单 table. OzFillOrderProductInfo reads the 商品档案 table into a SKU lookup and
' reads this run's new posting numbers from a variable. It then copies name, spec and unit into
' the matching order rows, derives missing unit prices, saves, and filters a child table.
' OzBuildOrderIndex groups order rows by 发货号 for callers. OzStatusLevel ranks status names and
' OzRubToCnyRate returns a CNY-per-RUB rate with a fixed fallback. Option Compare Text makes the
' "=", ">" and Select Case string tests text comparisons, but the Dictionary keys still use the
' default comparer.
Option Compare Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module UserCode

    '=================================================
    Public Function OzFillOrderProductInfo(ByVal Args() As Object) As Object
        '批量用商品档案更新OZON订单中的商品名称、规格型号、单位；参数1为更新后需筛选的子表
        Dim childTableName As String = ""
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then childTableName = CType(Args(0), String).Trim()
        ' Without a child-table name or an OZON订单 table nothing is touched, and "" is returned.
        If childTableName = "" OrElse Not Foxtable.OO_00oOO.DataTables.Contains("OZON订单") Then Return ""
        Dim childTable As Foxtable.Table = Nothing
        Try
            childTable = Foxtable.OO_00oOO.Tables(childTableName)
        Catch
            Return ""
        End Try
        If childTable Is Nothing Then Return ""

        Dim hasPrice As Boolean = Foxtable.OO_00oOO.DataTables("OZON订单").DataCols.Contains("单价")
        Dim hasAmount As Boolean = Foxtable.OO_00oOO.DataTables("OZON订单").DataCols.Contains("金额")

        '建立商品档案的SKU索引：先走SQLSelect，失败或为空时再回退遍历
        Dim productMap As New Dictionary(Of String, Foxtable.DataRow)()
        Try
            For Each row As Foxtable.DataRow In Foxtable.OO_00oOO.DataTables("商品档案").SQLSelect("", "", "")
                Dim skuKey As String = ""
                Try : skuKey = CType(row("SKU"), String).Trim() : Catch : End Try
                ' Blank SKUs are skipped, and the first row seen for a duplicate SKU is the one
                ' kept.
                If skuKey > "" AndAlso Not productMap.ContainsKey(skuKey) Then productMap(skuKey) = row
            Next
        Catch
        End Try

        ' If SQLSelect threw after adding some rows, the map is not empty and the full DataRows
        ' scan is not run.
        If productMap.Count = 0 Then
            For Each row As Foxtable.DataRow In Foxtable.OO_00oOO.DataTables("商品档案").DataRows
                Dim skuKey As String = ""
                Try : skuKey = CType(row("SKU"), String).Trim() : Catch : End Try
                If skuKey > "" AndAlso Not productMap.ContainsKey(skuKey) Then productMap(skuKey) = row
            Next
        End If

        ' Holds the postings added in this run, parsed from a "|"-separated variable; for example
        ' "P1| P2||P1" yields P1 and P2.
        Dim orderShipSet As New Dictionary(Of String, Boolean)()
        Dim newPostings As String = ""
        Try
            If Foxtable.OO_00oOO.Vars.Var("OZ_本次新增单号") IsNot Nothing Then
                newPostings = CType(Foxtable.OO_00oOO.Vars.Var("OZ_本次新增单号"), String)
            End If
        Catch
        End Try

        If newPostings > "" Then
            For Each str As String In newPostings.Split("|"c)
                Dim _one As String = str.Trim()
                If _one > "" AndAlso Not orderShipSet.ContainsKey(_one) Then orderShipSet(_one) = True
            Next
        End If

        Dim changedCount As Integer = 0
        For Each drow As Foxtable.DataRow In Foxtable.OO_00oOO.DataTables("OZON订单").DataRows
            Dim shipNo As String = ""
            Try : shipNo = CType(drow("发货号"), String).Trim() : Catch : End Try
            Dim orderName As String = ""
            Try : orderName = (drow("商品名称") & "").Trim() : Catch : End Try
            ' Only rows that are new postings, or that have no 商品名称 yet, go on; all other rows are
            ' left untouched.
            If Not (shipNo > "" AndAlso orderShipSet.ContainsKey(shipNo)) AndAlso orderName > "" Then Continue For

            Dim qty As Integer = 0
            ' A value that does not parse leaves qty at 0, and that blocks the unit-price
            ' derivation below.
            Integer.TryParse(CType(drow("数量"), String), qty)

            Dim amount As Double = 0
            If hasAmount Then Double.TryParse(CType(drow("金额"), String), amount)

            Dim price As Double = 0
            If hasPrice Then Double.TryParse(CType(drow("单价"), String), price)

            ' The unit price is filled only when it is missing or non-positive; for example, 金额
            ' 25.5 with 数量 3 gives 单价 8.5.
            If hasPrice AndAlso price <= 0 AndAlso qty > 0 AndAlso amount > 0 Then
                drow("单价") = Math.Round(amount / qty, 2)
            End If

            ' 根据SKU在商品档案中查找对应商品
            Dim p As Foxtable.DataRow = Nothing
            Dim productSKU As String = ""
            Try : productSKU = CType(drow("SKU"), String).Trim() : Catch : End Try
            If productSKU > "" Then productMap.TryGetValue(productSKU, p)
            If p IsNot Nothing Then
                Dim pName As String = ""
                Dim pSpec As String = ""
                Dim pUnit As String = ""
                Try
                    pName = (p("商品名称") & "").Trim()
                    pSpec = (p("规格型号") & "").Trim()
                    pUnit = (p("单位") & "").Trim()
                Catch
                End Try

                ' New postings take all non-empty archive values, overwriting what the order row
                ' already holds.
                If shipNo > "" AndAlso orderShipSet.ContainsKey(shipNo) Then
                    If pName > "" Then drow("商品名称") = pName
                    If pSpec > "" Then drow("规格型号") = pSpec
                    If pUnit > "" Then drow("单位") = pUnit
                Else
                    ' This branch only sees rows whose name was blank, so the name is always set,
                    ' while spec and unit are filled only where empty.
                    If pName > "" Then drow("商品名称") = pName
                    If pSpec > "" AndAlso (drow("规格型号") & "").Trim() = "" Then drow("规格型号") = pSpec
                    If pUnit > "" AndAlso (drow("单位") & "").Trim() = "" Then drow("单位") = pUnit
                End If
            End If

            ' Counts each row that got past the skip test, whether or not any field changed, so
            ' Save runs whenever any row was processed.
            changedCount += 1
        Next

        If changedCount > 0 Then Foxtable.OO_00oOO.DataTables("OZON订单").Save()
        ' The filter is applied even when nothing was saved.
        childTable.Filter = "订单状态='等待备货'"
        Return ""
    End Function
    ''' <summary>
    ''' Maps order status names to a progression rank from 1 to 5, so that callers can compare how
    ''' far an order has advanced; any unknown or blank name gives 0.
    ''' </summary>
    Public Function OzStatusLevel(ByVal Args() As Object) As Object
        Dim StatusName As String = ""
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then
            StatusName = CType(Args(0), String).Trim()
        End If
        Select Case StatusName
            Case "等待备货"
                Return 1
            Case "等待打包"
                Return 2
            Case "已打包"
                Return 3
            Case "已发运"
                Return 4
            Case "已签收"
                Return 5
            Case Else
                Return 0
        End Select
    End Function
    Public Function OzBuildOrderIndex(ByVal Args() As Object) As Object
        '参数1：OZON订单
        '参数2：是否按SKU字典
        '参数3：是否按平台SKU字典
        '参数4：是否按商品名称字典

        Dim table As Foxtable.DataTable = Args(0)
        ' Flags 2 to 4 choose which columns may supply the per-posting match value, tried in the
        ' order SKU, 平台SKU, 商品名称.
        Dim isSKU As Boolean = Args(1)
        Dim isPSKU As Boolean = Args(2)
        Dim isProductName As Boolean = Args(3)
        Dim orderMap As New Dictionary(Of String, List(Of Foxtable.DataRow))
        Dim productMap As New Dictionary(Of String, Foxtable.DataRow)

        ' A missing table still yields the two-element array, holding empty dictionaries.
        If table Is Nothing Then Return New Object() {orderMap, productMap}

        Dim orderShipNoName As String
        Dim _matchValue As String
        For Each row As Foxtable.DataRow In table.Select("")
            orderShipNoName = ""
            Try : orderShipNoName = row("发货号").ToString().Trim() : Catch : End Try
            If orderShipNoName = "" Then Continue For

            Dim orderList As List(Of Foxtable.DataRow) = Nothing
            If Not orderMap.TryGetValue(orderShipNoName, orderList) Then
                orderList = New List(Of Foxtable.DataRow)
                orderMap(orderShipNoName) = orderList
            End If
            ' Rows are appended in the order that table.Select returns them, so each posting's
            ' list keeps that order.
            orderList.Add(row)

            _matchValue = ""
            If isSKU Then _matchValue = row("SKU").ToString().Trim()
            If _matchValue = "" Then
                If isPSKU Then _matchValue = row("平台SKU").ToString().Trim()
            End If
            If _matchValue = "" Then
                If isProductName Then _matchValue = row("商品名称").ToString().Trim()
            End If

            If _matchValue > "" Then
                ' For example, posting "A1" with an empty SKU and 平台SKU "123" (with isPSKU on)
                ' gives the key "A1|123"; the first row for a key wins.
                Dim strKey As String = orderShipNoName & "|" & _matchValue
                If Not productMap.ContainsKey(strKey) Then
                    productMap(strKey) = row
                End If
            End If
        Next

        ' Element 0 is the posting-to-rows map and element 1 is the posting|match-value map.
        Return New Object() {orderMap, productMap}
    End Function
    Public Function OzRubToCnyRate(ByVal Args() As Object) As Object
        Try
            ' The response gives RUB per 1 CNY, so the value is inverted below; a 5000 ms timeout
            ' bounds the call.
            Dim http As New Foxtable.HttpClient("https://open.er-api.com/v6/latest/CNY")
            http.Timeout = 5000
            Dim body As String = http.GetData()
            If body = "" Then Return 0.082
            Dim jo As JObject = JObject.Parse(body)
            If jo("rates") Is Nothing OrElse jo("rates")("RUB") Is Nothing Then Return 0.082
            Dim rubRate As Double = 0
            ' InvariantCulture parses a "." decimal point regardless of the machine's locale.
            If Not Double.TryParse(jo("rates")("RUB").ToString(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, rubRate) Then Return 0.082
            If rubRate <= 0 Then Return 0.082
            ' For example, 12.5 RUB per CNY gives 1/12.5 = 0.08 CNY per RUB, rounded to 4 places.
            Dim cnyPerRub As Double = Math.Round(1.0 / rubRate, 4)
            ' A result outside 0.03 to 0.3 is treated like a failed lookup, and 0.082 is returned
            ' instead.
            If cnyPerRub < 0.03 OrElse cnyPerRub > 0.3 Then Return 0.082
            Return cnyPerRub
        Catch
            ' Any network or parse exception also falls back to 0.082, so callers always get a
            ' positive rate.
            Return 0.082
        End Try
    End Function
End Module

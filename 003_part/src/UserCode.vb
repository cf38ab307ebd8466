' Keeps stock rows current whenever a cell changes: an edit to the in or out quantity recomputes
' running balances, and an edit to SKU copies the product name, specification and unit from the
' 商品档案 table.
Option Compare Text
Imports Foxtable

Public Module UserCode

    '单元格的值发生改变后触发,先更新结存数量
    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Select Case e.DataCol.Name
            Case "入库数量", "出库数量" '当修改出入库数量时，重算结存数量
                Dim ins As Double = 0
                Dim outs As Double = 0
                Dim itemNum As Double
                Dim thisNum As Double = 0
                Dim inNum As Double
                Dim outNum As Double
                Dim di As Foxtable.DataRow
                ' If _SortKey does not parse, thisNum stays 0, so every row's balance is
                ' rewritten.
                Double.TryParse(e.DataRow("_SortKey") & "", thisNum) '获取自增列
                For Each di In e.DataTable.Select("", "_SortKey")
                    itemNum = 0
                    inNum = 0
                    outNum = 0
                    Double.TryParse(di("_SortKey") & "", itemNum) '自增列
                    If Not di.IsNull("入库数量") Then
                        Double.TryParse(di("入库数量") & "", inNum) '入库数量
                    End If
                    If Not di.IsNull("出库数量") Then
                        Double.TryParse(di("出库数量") & "", outNum) '出库数量
                    End If
                    ins += inNum
                    outs += outNum

                    ' Totals accumulate from the first row, but only the edited row and later rows
                    ' get written. With keys 1,2,3, in 10,0,5 and out 0,4,0, editing row 2 sets
                    ' row 2 to 6 and row 3 to 11.
                    If itemNum >= thisNum Then
                        di("结存数量") = ins - outs
                    End If
                Next
            Case "SKU"
                Dim d As Foxtable.DataRow
                ' Single quotes are doubled so the SKU stays inside the SQL literal.
                d = OO_00oOO.DataTables("商品档案").SQLFind("SKU='" & (e.NewValue & "").Replace("'", "''") & "'", "", 0)
                ' If no product matches, the three fields keep their old values.
                If d IsNot Nothing Then
                    e.DataRow("商品名称") = d("商品名称")
                    e.DataRow("规格型号") = d("规格型号")
                    e.DataRow("单位") = d("单位")
                End If
        End Select
    End Sub

End Module

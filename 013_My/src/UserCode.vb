' Clicking the 采购在途 or 订单数量 cell loads the current row's SKU's open purchase orders or pending
' OZON orders from OZDB into the form's _Table4, then totals 数量.
Option Compare Text
Imports System.Data.SqlClient
Imports Foxtable
Imports Foxtable.Command

Public Module UserCode

    '在此过程里书写鼠标单击单元格时的处理代码
    Public Sub Click(ByVal e As Foxtable.CellClickEventArgs)
        If e.Col.Name = "采购在途" Then
            Dim s As String
            ' Doubling single quotes keeps a SKU like a'b inside the SQL literal; appending ""
            ' turns a null SKU into empty text.
            s = "SELECT 采购日期,采购单号,数量 FROM 采购订单 WHERE 订单状态 = '未入库' and sku = '" & (OO_00oOO.Tables(e.Form.Name & "_Table3").Current("sku") & "").Replace("'", "''") & "'"
            OO_00oOO.Tables(e.Form.Name & "_Table4").Fill(s, "OZDB", True)
        ElseIf e.Col.Name = "订单数量" Then
            Dim s As String
            s = "SELECT 下单时间,发货号, 数量 FROM OZON订单 WHERE (订单状态 = '等待打包' or 订单状态 = '已打包' or 订单状态 = '等待备货') and sku = '" & (OO_00oOO.Tables(e.Form.Name & "_Table3").Current("sku") & "").Replace("'", "''") & "'"
            OO_00oOO.Tables(e.Form.Name & "_Table4").Fill(s, "OZDB", True)
        End If
        ' Runs for every clicked column, so other clicks just re-total whatever _Table4 already
        ' holds.
        OO_00oOO.Tables(e.Form.Name & "_Table4").AutoSizeCols(2)
        OO_00oOO.Tables(e.Form.Name & "_Table4").Cols("数量").GrandTotal = True
        OO_00oOO.Tables(e.Form.Name & "_Table4").GrandTotal = True
    End Sub
End Module

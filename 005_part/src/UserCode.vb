' When a row's SKU changes, fills name, spec and unit from 商品档案 and price from 采购订单; price or
' quantity edits recompute 金额.
Option Compare Text
Imports System.Math
Imports Foxtable
Imports Foxtable.Command
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Public Module UserCode
    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Select Case e.DataCol.Name
            Case "SKU"
                ' Apostrophes are doubled to keep the SKU literal inside the quoted filter, and a
                ' null value becomes empty through concatenation.
                Dim r As DataRow = _
                    DataTables("商品档案").SQLFind("SKU='" & (e.NewValue & "").Replace("'", "''") & "'", "", 0)
                If r IsNot Nothing Then
                    e.DataRow("商品名称") = r("商品名称")
                    e.DataRow("规格型号") = r("规格型号")
                    e.DataRow("单位") = r("单位")
                End If
                Dim sku_value As String = (e.NewValue & "").Trim
                If sku_value > "" Then
                    Dim p As Double = 0
                    Dim r2 As DataRow = Nothing
                    Try
                        ' Descending _Identify picks the newest order row; if that query throws,
                        ' an unsorted query is tried, and if both throw 单价 is left unchanged.
                        r2 = DataTables("采购订单").SQLFind("sku='" & sku_value.Replace("'", "''") & "'", "_Identify Desc", 0)
                    Catch
                        Try
                            r2 = DataTables("采购订单").SQLFind("sku='" & sku_value.Replace("'", "''") & "'", "", 0)
                        Catch
                        End Try
                    End Try
                    If r2 IsNot Nothing Then
                        ' A price is used only if its trimmed text parses, e.g. " 12.5 " gives
                        ' 12.5.
                        If Double.TryParse(CType(r2("单价"), String).Trim, p) Then
                            e.DataRow("单价") = p
                        End If
                    End If
                End If
            Case "单价", "入库数量", "出库数量"
                ' 入库数量 takes precedence over 出库数量; e.g. 入库数量 4 and 单价 2.5 give 金额 10.
                If Not e.DataRow.IsNull("入库数量") Then
                    e.DataRow!金额 = e.DataRow!入库数量 * e.DataRow!单价
                ElseIf Not e.DataRow.IsNull("出库数量") Then
                    e.DataRow!金额 = e.DataRow!出库数量 * e.DataRow!单价
                End If
        End Select
    End Sub
End Module

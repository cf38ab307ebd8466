' Event handlers for a purchase-order grid. They fill dropdown choices when a cell opens for
' editing, and block editing other columns until an SKU is entered. While the user types, they
' drive a searchable SKU lookup form. They also keep unit price, amount and product details in
' step when values change. Option Compare Text makes every column-name test here case-insensitive,
' so "sku" and "SKU" name the same column.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode

	Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
		If e.col.Name = "订单状态"
			e.Col.ComboList="未入库|已入库|已作废"
		ElseIf e.col.Name = "供应商"
			' The supplier choices come from the 供应商 column of 采购订单 itself.
			e.Col.ComboList= DataTables("采购订单").SQLGetComboListString("供应商", "", "")
		ElseIf e.col.Name = "sku"
			e.Col.DropForm = "skucz"
		End If
	End Sub

    Public Sub StartEdit(ByVal e As Foxtable.RowColEventArgs)
        ' Because comparison is case-insensitive, this also matches "sku". While the row's SKU is
        ' empty, editing any other column is cancelled.
        If e.Col.Name <> "SKU" Then
            If e.Row.IsNull("SKU") Then
                e.Cancel = True
                MessageBox.Show("请先输入商品编码后再试!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub
    Public Sub AfterEdit(ByVal e As Foxtable.RowColEventArgs)
        Select Case e.Col.Name
            Case "金额"

                Dim d1 As Double = 0
                Dim d2 As Double = 0
                ' A blank or non-numeric quantity parses to 0, so 单价 is left as is. For example,
                ' 金额 50 with 数量 4 gives 单价 12.5.
                Double.TryParse(("" & e.Row.Item("数量")).Trim(), d1)
                Double.TryParse(("" & e.Row.Item("金额")).Trim(), d2)
                If d1 > 0 Then
                    e.Row.Item("单价") = d2 / d1
                End If

        End Select
    End Sub

    Public Sub ChangeEdit(ByVal e As Foxtable.ChangeEditEventArgs)
        Select Case e.Col.Name
            Case "sku"
                If e.Col.DroppedDown = True Then
                    ' Single quotes are doubled before the typed text goes into the LIKE filter.
                    ' The lookup table is refilled on each change while the dropdown is open,
                    ' matching SKU, name or spec.
                    Dim s As String = ("" & e.Text).Replace("'", "''")
                    Tables("skucz_Table1").Fill("select sku as 商品编码,商品名称,规格型号,状态 from 商品档案 where 状态 = '使用中' and  (sku like '%" & s & "%' or 商品名称 like '%" & s & "%' or 规格型号 like '%" & s & "%')", "ozdb", True)

                    Forms("skucz").Controls("CheckBox1").Checked = False
                End If
        End Select
    End Sub

    Public Sub KeyPressEdit(ByVal e As Foxtable.KeyPressEditEventArgs)
        Select Case e.Col.Name
            Case "sku"
                If e.Col.DroppedDown = False Then
                    ' Any key typed in the SKU cell opens the lookup dropdown, so ChangeEdit can
                    ' filter it.
                    e.Col.OpenDropDown()
                End If
        End Select
    End Sub

    Public Sub KeyDownEdit(ByVal e As Foxtable.KeyEditEventArgs)
        Select Case e.Col.Name
            Case "sku"
                If e.Col.DroppedDown = True Then
                    Dim t As Table = Tables("skucz_Table1")
                    If e.KeyCode = Keys.Up Then
                        ' Up and Down move the selection in the lookup table, and e.Cancel keeps
                        ' the grid from handling the key as well.
                        t.Position = t.Position - 1
                        e.Cancel = True

                    ElseIf e.KeyCode = Keys.Down Then

                        t.Position = t.Position + 1
                        e.Cancel = True
                    End If
                End If

        End Select
    End Sub

    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
        Select Case e.DataCol.Name
            Case "数量", "单价"
                ' For example, 单价 12.5 times 数量 4 gives 金额 50.
                e.DataRow("金额") = e.DataRow("单价") * e.DataRow("数量")
            Case "SKU"
                ' The newest existing order for this SKU, by _Identify descending, supplies the
                ' default price. Name, spec and unit come from 商品档案.
                Dim dr As Foxtable.DataRow = DataTables("采购订单").SQLFind("sku='" & ("" & e.NewValue).Replace("'", "''") & "'", "_Identify Desc", 0)
                If dr IsNot Nothing Then
                    e.DataRow("单价") = dr("单价")
                End If
                Dim dr2 As Foxtable.DataRow = DataTables("商品档案").SQLFind("SKU='" & ("" & e.NewValue).Replace("'", "''") & "'", "", 0)
                If dr2 IsNot Nothing Then
                    e.DataRow("商品名称") = dr2("商品名称")
                    e.DataRow("规格型号") = dr2("规格型号")
                    e.DataRow("单位") = dr2("单位")
                End If
        End Select
    End Sub

    Public Sub DataRowAdding(ByVal e As Foxtable.DataRowEventArgs)
        e.DataRow("采购日期") = DateTime.Today
        ' Delivery defaults to three days after today.
        e.DataRow("交货日期") = DateTime.Today.AddDays(3)
        e.DataRow("订单状态") = "未入库"
        e.DataRow("数量") = 1
        e.DataRow("供应商") = "阿里巴巴"
    End Sub

End Module

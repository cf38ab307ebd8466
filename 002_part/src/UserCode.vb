''' <summary>
''' On a cell click, runs a shared function on the form's Table1, then, only when Panel2 is
''' expanded, loads and shows sales-outbound records whose 来源ID matches Table1's current row.
''' </summary>
Public Module UserCode
	Sub Click(e As Foxtable.CellClickEventArgs)

		Functions.Execute("OZ点行显示", e.Form.Name & "_Table1", "SKU", "数量")

		Dim s As String, split As Foxtable.WinForm.SplitContainer
		split = e.Form.Controls("SplitContainer5")
		If split.Panel2.Collapsed = False Then
			s = "来源ID = " & Tables(e.Form.Name & "_Table1").Current("_Identify")
			' The same condition is set as LoadFilter for loading and again as Table2's Filter, so
			' only these records are fetched and shown.
			DataTables("出入库记录").LoadFilter = "单据类型 ='销售出库' and " & s
			DataTables("出入库记录").Load(True)
			Tables(e.Form.Name & "_Table2").Filter = "单据类型 ='销售出库' and " & s
		End If


	End Sub
End Module

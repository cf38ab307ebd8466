' Handles editing and data events for a stock-count grid. The edit events block typing into other
' columns until SKU is filled. For the sku column they open a lookup drop-down, refill its table
' from SQL as the user types, and move its selection with the arrow keys. DataColChanged fills
' price, book quantity and product details from SKU, and recomputes 盈亏数量 and 金额 from the counts
' and price. Option Compare Text makes string comparisons case-insensitive, so the "sku" and "SKU"
' checks match the same column.
Option Compare Text
Imports Foxtable
Imports Foxtable.Web
Public Module UserCode
Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
	If e.Col.Name = "状态" Then
		e.Col.ComboList = "未调整|已调整|已作废"
	ElseIf e.Col.Name = "sku" Then
			e.Col.DropForm = "skucz"
	End If
End Sub
Public Sub StartEdit(ByVal e As Foxtable.RowColEventArgs)
	' Cancels the edit of any other column while the row still has no SKU.
	If e.Col.Name <> "SKU" and e.Row.IsNull("SKU") Then 
		e.Cancel = True '请后台输入配方编码，才能输入其他列数据
		MessageBox.Show("请先输入商品编码后再试!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
	End If	
End Sub
Public Sub ChangeEdit(ByVal e As Foxtable.ChangeEditEventArgs)
	If e.Col.Name = "sku" Then
		If e.Col.DroppedDown  Then
			' Doubles single quotes so the typed text can sit inside the SQL string literals
			' below.
			Dim val As String = Replace(e.Text, "'", "''")
			Dim t1 As Table = Tables("skucz_Table1")
			Dim sql As String = "select sku as 商品编码,商品名称,规格型号,状态 from 商品档案 where 状态 = '使用中' and  (sku like '%" & val & "%' or 商品名称 like '%" & val & "%' or 规格型号 like '%" & val & "%')"
			t1.Fill(sql, "ozdb", True)
			Forms("skucz").Controls("CheckBox1").Checked = FALSE
		End If
	End If	
End Sub
Public Sub KeyPressEdit(ByVal e As Foxtable.KeyPressEditEventArgs)
	If e.Col.Name = "sku" Then
		If e.Col.DroppedDown = False Then '主窗体选择配方编码，获取焦点输入
			e.Col.OpenDropDown()
		End If
	End If
End Sub
Public Sub KeyDownEdit(ByVal e As Foxtable.KeyEditEventArgs)
	If e.Col.Name = "sku" Then
		If e.Col.DroppedDown Then
			Dim t As Table = Tables("skucz_Table1")
			If e.KeyCode = Keys.Up Then
				t.Position = t.Position - 1
				' Cancelling keeps the grid from handling the arrow key, so the key moves the
				' drop-down list's current row instead.
				e.Cancel = True
			ElseIf e.KeyCode = Keys.Down Then
				t.Position = t.Position + 1
				e.Cancel = True
			End If
		End If
	End If
End Sub
Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)
	Dim stage As String = "开始"
	Try
		Select Case e.DataCol.Name
		
			Case "盈亏数量","单价"
				stage="算金额"
				Dim dj As Double = 0
				' A price or quantity that fails to parse stays 0, so the amount becomes 0. For
				' example, 单价 12.5 and 盈亏数量 -4 give 金额 -50.
				Double.TryParse(CType(e.DataRow("单价"), String).Trim, dj)
				Dim ks As Double = 0
				Double.TryParse(CType(e.DataRow("盈亏数量"), String).Trim, ks)
				e.DataRow("金额") = dj*ks
				
			Case "SKU"
				stage = "读料号"
				Dim sku As String = CType(e.NewValue, String).Trim
				
				' The purchase-price, book-quantity and product lookups run only for a non-blank
				' SKU.
				If sku > "" Then 
					'********************************** 取 采购单价 ***************************************************
					stage = "取采购单价"
					Dim cgdj As Double = 0
					
					Dim dr1 As DataRow = Nothing
					Try
						' Takes the newest matching order by sorting on _Identify descending. If
						' that query throws, it retries without a sort.
						dr1 = DataTables("采购订单").SQLFind("sku='" & sku.Replace("'", "''") & "'", "_Identify Desc", 0)
					Catch
						Try
							dr1 = DataTables("采购订单").SQLFind("sku='" & sku.Replace("'", "''") & "'", "", 0)
						Catch
						End Try
					End Try
					
					If dr1 IsNot Nothing Then
						If Double.TryParse(CType(dr1.Item("单价"), String).Trim, cgdj) Then
							e.DataRow("单价") = cgdj
						End If
					End If		
				
					stage = "取账面数量"
					Dim zm As Double = 0
					Try
						Dim Tally As New SQLCommand
						Tally.CommandText = "select 结存数量 from 仓库结存量 where sku = '" & sku.replace("'","''") &"'" 
						Tally.ConnectionName = "ozdb"
						Dim getobj As Object = Tally.ExecuteScalar
						If getobj IsNot Nothing AndAlso getobj IsNot DBNull.Value Then
							Double.TryParse(CType(getobj, String).Trim, zm)
						End If
					Catch
					End Try
					' Book quantity is written even when the query fails or finds nothing, and
					' becomes 0 in that case.
					e.DataRow("账面数量") = zm
				
					stage = "取商品档案"
					Dim dr As DataRow = Nothing
					Try
						dr = DataTables("商品档案").SQLFind("SKU='" & sku.Replace("'", "''") & "'", "", 0)
					Catch
					End Try
					If dr IsNot Nothing Then
						' Only non-blank archive values overwrite the row, so existing names,
						' specs and units are kept otherwise.
						If CType(dr("商品名称"), String) > "" Then
							e.DataRow("商品名称") = CType(dr("商品名称"), String)
						End If
						If CType(dr("规格型号"), String) > "" Then
							e.DataRow("规格型号") = CType(dr("规格型号"), String)
						End If
						If CType(dr("单位"), String) > "" Then
							e.DataRow("单位") = CType(dr("单位"), String)
						End If
					End If
	
					
				End If
				
			Case "盘点数量"
				stage = "算盈亏数量"
				Dim zhangmian As Double = 0
				Double.TryParse(CType(e.DataRow("账面数量"), String).Trim, zhangmian)
				Dim jishu As Double = 0
				Double.TryParse(CType(e.DataRow("盘点数量"), String).Trim, jishu)
				' For example, 盘点数量 95 and 账面数量 100 give 盈亏数量 -5.
				e.DataRow("盈亏数量") = jishu - zhangmian
		End Select
		
	Catch ex As Exception
		Try
			Dim logFolder As String = ProjectPath & "logtxt"
			If Not IO.Directory.Exists(logFolder) Then
				IO.Directory.CreateDirectory(logFolder)
			End If
			'错误写到日志文件中
			Dim logfile As String = logFolder & "\盘点单_错误.txt"
			' stage records which step threw, so the log line shows where the failure happened.
			IO.File.AppendAllText(logfile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  列=" & e.DataCol.Name & "  阶段=" & stage & "  新值=" & CType(e.NewValue, String) & "  错误=" & ex.Message & vbCrLf, System.Text.Encoding.UTF8)
		Catch
		End Try
	End Try
End Sub
Public Sub DataRowAdding(ByVal e As Foxtable.DataRowEventArgs)
	' New rows start dated today and marked 未调整, the first option of the status list.
	e.DataRow("盘点日期")=Date.Today
	e.DataRow("状态")="未调整"
End Sub
End Module

' Handles editing of a grid whose 商品编码 column picks products through the skucz drop-down form.
' Typing in that column opens the drop-down. Each text change refills skucz_Table1 with in-use
' products matching the typed text. While the list is open, the Up and Down keys move the list's
' current row. Other columns stay locked until the row has a product code.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode
	'页面中所有的代码都写在这个区域里面
	'请不要修改和删除文件开头的Imports和Namespace代码行，并且不要修改本注释

    Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        If e.Col.Name = "商品编码" Then
            e.Col.DropForm = "skucz"'下拉选择从过滤列表中选择
        End If
    End Sub

    Sub StartEdit(ByVal e As Foxtable.RowColEventArgs)

        If e.Col.Name <> "商品编码" Then
            ' Editing any other column is cancelled while this row's code is empty, so details
            ' cannot be entered before a product is chosen.
            If e.Row.IsNull("商品编码") Then
                e.Cancel = True '不允许修改
                MessageBox.Show("请先输入商品编码后再试!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If


    End Sub


    Sub ChangeEdit(ByVal e As Foxtable.ChangeEditEventArgs)
        If e.Col.Name = "商品编码" Then
            If e.Col.DroppedDown Then
                ' Doubling single quotes keeps typed text such as O'Neil inside the quoted LIKE
                ' patterns, as O''Neil; the text may match anywhere in sku, name or spec.
                Dim strKey As String = Replace(e.Text, "'", "''")
                '直接重新填充表格数据，过滤掉不符合条件的记录
                Tables("skucz_Table1").Fill("select sku as 商品编码,商品名称,规格型号,状态 from 商品档案 where 状态 = '使用中' and  (sku like '%" & strKey & "%' or 商品名称 like '%" & strKey & "%' or 规格型号 like '%" & strKey & "%')", "ozdb", True)
                Forms("skucz").Controls("CheckBox1").Checked = False
            End If
        End If
    End Sub

    Sub KeyPressEdit(ByVal e As Foxtable.KeyPressEditEventArgs)
        If e.Col.Name = "商品编码" Then
            If Not e.Col.DroppedDown Then
                e.Col.OpenDropDown()
            End If
        End If
    End Sub

    Sub KeyDownEdit(ByVal e As Foxtable.KeyEditEventArgs)
        If e.Col.Name = "商品编码" Then
            If e.Col.DroppedDown Then
                '如果下拉已展开，上下按键和在全显表格上按上下键效果相同
                Dim dt As Foxtable.Table = Tables("skucz_Table1")
                If e.KeyCode = Keys.Up Then
                    dt.Position -= 1
                    ' Cancelling stops the editor from also acting on the arrow key, so only the
                    ' drop-down list's row moves.
                    e.Cancel = True
                ElseIf e.KeyCode = Keys.Down Then
                    dt.Position += 1
                    e.Cancel = True
                End If
            End If
        End If
    End Sub


    Sub Click(ByVal e As Foxtable.CellClickEventArgs)
        Functions.Execute("OZ点行显示", e.Form.Name & "_Table6", "商品编码", "计划数量")

    End Sub
    '页面中所有的代码都写在上面的区域里面
    '请不要修改和删除此注释
End Module

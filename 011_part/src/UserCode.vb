' Handles the ribbon buttons, context-menu commands and menu-opening events of the table window,
' and keeps a status-bar aggregate of the selected cells. Most handlers pass straight to one
' Syscmd command. The Opening handlers relabel or hide menu items based on the selected column's
' type and the current cell. Two handlers jump from a bill row to the bill upstream or downstream
' of it: they map the source type or table name to a form, a header table and a detail table, load
' them, and filter to the matched bill. SelectionChanged and CellTextChanged set the shared
' SysUpdateAggregate variable, and Idle clears it and writes the checked aggregates once no mouse
' button or modifier key is held. Option Compare Text makes every = and > between strings in this
' module ignore case, while String.Contains stays case-sensitive.
Option Compare Text

Imports Foxtable

''' <summary>
''' Every member is a Sub with no return value. Most handlers ignore their event argument and read
''' state from OO_00oOO.CurrentTable instead. Only the Opening handlers, TableListMode_Click,
''' ProjectMarkModifiedCells_Click and AddTable_Click read e.
''' </summary>
Public Module UserCode


    ''' <summary>
    ''' Runs each time the Range context menu opens, so a change to AllowEdit since the last opening
    ''' takes effect the next time the menu appears.
    ''' </summary>
    Sub RangeMenu_Opening(ByVal e As Foxtable.ContextMenuEventArgs)
        ' SerialFill and RepeatFill1 are shown only while the current table allows editing, so a
        ' read-only table offers no fill commands in this menu.
        If OO_00oOO.CurrentTable.AllowEdit Then
            OO_00oOO.ContextMenus.Items("Range").Items("SerialFill").Visible = True
            OO_00oOO.ContextMenus.Items("Range").Items("RepeatFill1").Visible = True
        Else
            OO_00oOO.ContextMenus.Items("Range").Items("SerialFill").Visible = False
            OO_00oOO.ContextMenus.Items("Range").Items("RepeatFill1").Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The CellMenu handlers match the ribbon Filter handlers with the same suffix and call the
    ''' same Syscmd.Filter method with the same argument. Changing one filter behaviour therefore
    ''' means checking both handlers.
    ''' </summary>
    Sub CellMenuFilterSameHour_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.SameHour()
    End Sub
    Sub ColumnUnFreeze_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.UnFreeze()
    End Sub
    Sub RowMenuMoveUp_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Row.MoveUp()
    End Sub
    Sub RelationFilter_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.RelationFilter()
    End Sub
    ''' <summary>
    ''' FilterByMonth takes the month number. Ribbon and cell-menu handlers exist for each of 1
    ''' through 12, and FilterByQuarter handlers exist for 1 through 4.
    ''' </summary>
    Sub FilterByMonth12_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(12)
    End Sub
    Sub ProjectImport_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Import()
    End Sub
    Sub ColumnAlignCenter_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.ChangeTextAlign(Foxtable.TextAlignEnum.Center)
    End Sub
    ''' <summary>
    ''' Each StateFilter toggle passes its own StateFilterEnum member. StateFilter_Opening later
    ''' marks as pressed the toggle whose member equals the table's current StateFilter.
    ''' </summary>
    Sub StateFilterAdded_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(Foxtable.StateFilterEnum.Added)
    End Sub
    Sub TableQuickMerge_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.QuickMerge()
    End Sub
    Sub ColumnAlignRight_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.ChangeTextAlign(Foxtable.TextAlignEnum.Right)
    End Sub
    ''' <summary>
    ''' Plain comparison handlers pass False, and their Dialog-named twins pass True to the same
    ''' Syscmd.Filter method. For example, FilterDialogLess_Click calls LessThan(True) and this
    ''' handler calls LessThan(False).
    ''' </summary>
    Sub FilterLess_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.LessThan(False)
    End Sub
    Sub EditSerialFill_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        ' The ribbon button and RangeMenuSerialFill_Click call the same command. RangeMenu_Opening
        ' hides only the context-menu item for read-only tables and leaves this ribbon button
        ' alone.
        Syscmd.Edit.SerialFill()

    End Sub
    Sub OuterTableManager_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.OuterTableManager()
    End Sub
    Sub CellMenuFilterByQuarter2_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.FilterByQuarter(2)

    End Sub
    Sub FilterNotStartsWith_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.NotStartsWith()
    End Sub
    Sub CellMenuFilterByQuarter4_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.FilterByQuarter(4)

    End Sub
    Sub RowUnLock_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.UnLock()
    End Sub
    Sub ProjectQuickExport_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.QuickExport()
    End Sub
    Sub ColumnHide_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.Hide()
    End Sub
    ''' <summary>
    ''' Greater-or-equal is expressed as NotLessThan. The LessOrEqual handlers likewise call
    ''' NotMoreThan, so the method names are the negations of the button names.
    ''' </summary>
    Sub FilterMoreOrEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.NotLessThan(False)
    End Sub
    Sub CellMenuFilterByMonth3_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.FilterByMonth(3)


    End Sub
    Sub RowLock_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.Lock()
    End Sub
    ''' <summary>
    ''' Opens help.chm from the project path at its index.htm topic, with no owner window. It then
    ''' shows the application window with the given title text and the value 2.
    ''' </summary>
    Sub ProjectHelp_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Help.ShowHelp(Nothing, OO_00oOO.ProjectPath & "help.chm", HelpNavigator.Topic, "index.htm")
        OO_00oOO.ShowAppWindow("让OZON开店更轻松", 2)
    End Sub
    Sub TableLoad_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.Load()
    End Sub
    Sub TableMoveRight_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.MoveRight()
    End Sub
    Sub InsertExpressionColumn_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.InsertExpressionColumn()
    End Sub
    Sub CellMenuFilterNotNull_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.NotNull()
    End Sub
    Sub EditDelete_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Edit.Delete()
    End Sub
    Sub FilterByMonth2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.FilterByMonth(2)
    End Sub
    Sub RowDelete_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.Delete()
    End Sub
    Sub CellMenuFilterSameMinute_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.SameMinute()
    End Sub
    Sub ColumnModify_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.Modify()
    End Sub
    Sub ProjectExportToExcel_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.ExportToExcel()
    End Sub
    ''' <summary>
    ''' Computes nothing itself. It re-raises CurrentCellChanged on the current table so that code
    ''' handling that event runs again. The Count, Sum, Average, Max, Min, Std, StdPop, Var and
    ''' VarPop handlers do exactly the same.
    ''' </summary>
    Sub Aggregate_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)

        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    ''' <summary>
    ''' Relabels the four comparison buttons just before the ribbon menu opens. Date columns get
    ''' earlier/later wording, and numeric columns get less/greater wording. String and boolean
    ''' columns leave the texts as an earlier opening set them. The column is the one at
    ''' table.ColSel.
    ''' </summary>
    Sub FilterDialog_Opening(ByVal e As Foxtable.RibbonMenuButtonEventArgs)
        Dim table As Table = OO_00oOO.CurrentTable
        Dim menubtn As RibbonMenu.MenuButton = e.MenuButton
        Dim col As Col = table.Cols(table.ColSel)
        Dim less As RibbonMenu.Button = CType(menubtn.Items("Less"), RibbonMenu.Button)
        Dim lessOrEqual As RibbonMenu.Button = CType(menubtn.Items("LessOrEqual"), RibbonMenu.Button)
        Dim more As RibbonMenu.Button = CType(menubtn.Items("More"), RibbonMenu.Button)
        Dim moreOrEqual As RibbonMenu.Button = CType(menubtn.Items("MoreOrEqual"), RibbonMenu.Button)
        ' Date is tested first, so a column that reports both date and numeric gets the date
        ' wording.
        If col.IsDate Then
            less.Text = "早于..."
            more.Text = "晚于..."
            lessOrEqual.Text = "不晚于..."
            moreOrEqual.Text = "不早于..."
        ElseIf col.IsNumeric Then
            less.Text = "小于..."
            more.Text = "大于..."
            lessOrEqual.Text = "不大于..."
            moreOrEqual.Text = "不小于..."
        End If
    End Sub


    Sub SortAscending_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Sort.Ascending()

    End Sub
    Sub RowAddNews_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.AddNews(-1)
    End Sub
    Sub CellMenuFilterBetween_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.Between()
    End Sub
    Sub ProjectBackup_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.Backup("", False)
    End Sub
    Sub RangeMenuSortDescending_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Sort.Descending()
    End Sub

    Sub ColumnWidth_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.Width()
    End Sub
    Sub InsertDataColumn_Click(ByVal e As Foxtable.RibbonSplitButtonEventArgs)

        Syscmd.Column.InsertDataColumn()
    End Sub
    Sub FilterFalse_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.FilterBoolean(False)
    End Sub
    Sub ProjectModifyOuterDataSource_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.ModifyOuterDataSource()
    End Sub
    Sub FilterSameWeek_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.SameWeek()
    End Sub
    Sub RowHeight_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.Height()
    End Sub
    Sub RowMoveDown_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.MoveDown()
    End Sub
    Sub CellMenuFilterDialogNotEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.Unequal(True)
    End Sub
    Sub TableModiStructure_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.ModiStructure()
    End Sub
    Sub ProjectModifyProperty_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.ModifyProperty()
    End Sub
    Sub CellMenuFilterSameDay_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.SameDay()
    End Sub
    Sub FilterExpression_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.Expression()
    End Sub
    Sub ProjectVersion_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.Version()
    End Sub
    Sub CellMenuFilterDialogEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.Equal(True)

    End Sub
    ''' <summary>
    ''' Opens the bill the current row came from. The row's soutype picks the form, header table and
    ''' detail table. The sy_from runcode preloads tables, and the row's soucode value, cut at its
    ''' first hyphen, picks the header. The form is then refreshed through the cbupdate function and
    ''' BtnQxsz. The method stops with a message when souid is null, when soutype is xx_jhbusiness
    ''' or not listed, or when the form is open while its header table allows editing.
    ''' </summary>
    Sub CellMenuOpenUpstreamBill_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Dim idstr As String, cbupdate As String, menuRow As Foxtable.DataRow

        Dim lkform As String, fldtab As String, souid As String, soucode As String '联查的页面名称， 联查的字段名称，主体表名称 ，来源表名称
        Dim srtab As String                                                                         '联查操作后,要加载剩余排序的重建表
        Dim loadtabname As String, fcontent As String
        Dim tb As Foxtable.Table = OO_00oOO.CurrentTable

        ' The guard tests the souid column, while the bill is later located by the soucode column.
        ' Under Option Compare Text, the soutype comparisons here and below ignore case.
        If tb.Current.IsNull("souid") Then
            MessageBox.Show("当前记录行没有来源ID，联查失败！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        ElseIf tb.Current.Item("soutype") = "xx_jhbusiness" Then
            MessageBox.Show("当前行来源于需求计划，不支持联查，请到 [计划维护与备份查询] 中查询！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Each soutype sets lkform (form), fldtab (header table), srtab (detail table), idstr
        ' (code column matched against soucode), cbupdate (function run after loading) and
        ' loadtabname (passed to that function). A soutype that is not listed stops with a message.
        ' Adding a source type means adding a branch here.
        If tb.Current.Item("soutype") = "销售报价单" Then
            ' 销售报价单 and xx_bjbusiness set identical values, so both open ck_sa_bjd on sa_bjd with
            ' details in sa_bjds.
            lkform = "ck_sa_bjd"
            fldtab = "sa_bjd"
            srtab = "sa_bjds"
            idstr = "bjcode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_sa_bjd"
        ElseIf tb.Current.Item("soutype") = "xx_sobusiness" Or tb.Current.Item("soutype") = "销售订单" Then
            lkform = "ck_sa_sod"
            fldtab = "sa_sod"
            srtab = "sa_sods"
            idstr = "socode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_sa_sod"
        ElseIf tb.Current.Item("soutype") = "xx_fhbusiness" Then
            lkform = "ck_sa_fhd"
            fldtab = "sa_fhd"
            srtab = "sa_fhds"
            idstr = "fhcode"
            cbupdate = "SxGbcstate"
            loadtabname = "dj_sa_fhd"
        ElseIf tb.Current.Item("soutype") = "xx_bjbusiness" Then
            lkform = "ck_sa_bjd"
            fldtab = "sa_bjd"
            srtab = "sa_bjds"
            idstr = "bjcode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_sa_bjd"
        ElseIf tb.Current.Item("soutype") = "xx_xjbusiness" Then
            lkform = "ck_pu_xjd"
            fldtab = "pu_xjd"
            srtab = "pu_xjds"
            idstr = "xjcode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_pu_xjd"
        ElseIf tb.Current.Item("soutype") = "xx_pobusiness" Then
            lkform = "ck_pu_pod"
            fldtab = "pu_pod"
            srtab = "pu_pods"
            idstr = "pocode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_pu_pod"
        ElseIf tb.Current.Item("soutype") = "xx_wobusiness" Then
            lkform = "ck_pu_wod"
            fldtab = "pu_wod"
            srtab = "pu_wods"
            idstr = "wocode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_pu_wod"
        ElseIf tb.Current.Item("soutype") = "xx_mobusiness" Then
            lkform = "ck_mc_mod"
            fldtab = "mc_mod"
            srtab = "mc_mods"
            idstr = "mocode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_mc_mod"
        ElseIf tb.Current.Item("soutype") = "xx_prbusiness" Then
            lkform = "ck_mc_pud"
            fldtab = "mc_pud"
            srtab = "mc_puds"
            idstr = "pucode"
            cbupdate = "SxGbcstate"
            loadtabname = "ck_mc_pud"
        ElseIf tb.Current.Item("soutype") = "xx_thbusiness" Then
            ' Shares form, tables and code column with xx_fhbusiness. Only loadtabname differs,
            ' dj_sa_thd instead of dj_sa_fhd, so the cbupdate function receives a different name.
            lkform = "ck_sa_fhd"
            fldtab = "sa_fhd"
            srtab = "sa_fhds"
            idstr = "fhcode"
            cbupdate = "SxGbcstate"
            loadtabname = "dj_sa_thd"
        ElseIf tb.Current.Item("soutype") = "xx_pdbusiness" Then
            ' The pd, db and sq branches call SxStcstate after loading. Every other branch calls
            ' SxGbcstate.
            lkform = "ck_st_pdd"
            fldtab = "st_pdd"
            srtab = "st_pdds"
            idstr = "pdcode"
            cbupdate = "SxStcstate"
            loadtabname = "ck_st_pdd"
        ElseIf tb.Current.Item("soutype") = "xx_dbbusiness" Then
            lkform = "ck_st_dbd"
            fldtab = "st_dbd"
            srtab = "st_dbds"
            idstr = "dbcode"
            cbupdate = "SxStcstate"
            loadtabname = "ck_st_dbd"
        ElseIf tb.Current.Item("soutype") = "xx_sqbusiness" Then
            lkform = "ck_st_crksqd"
            fldtab = "st_crksqd"
            srtab = "st_crksqds"
            idstr = "crcode"
            cbupdate = "SxStcstate"
            loadtabname = "ck_st_crksqd"
        Else
            ' Any other soutype ends here, before any table is loaded or any form is shown.
            MessageBox.Show("当前行的来源类型不支持联查！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The sy_from row must exist for the translated name of lkform, since menuRow is used without
        ' a Nothing check.
        menuRow = OO_00oOO.DataTables("sy_from").Find("menuname ='" & OO_00oOO.Functions.Execute("MessFanyi", lkform, ProjectConfig.GetConfigValue("LangSet", "CN")) & "'", "", 0)

        ' runcode holds table names to preload, separated by commas. For "a,b", Loadtab runs with
        ' "a" and then with "b"; entries are passed as split, without trimming. A null runcode
        ' skips preloading entirely.
        If menuRow.IsNull("runcode") = False Then
            fcontent = menuRow.Item("runcode")
            ' 判断所执行命令有无逗号，如有，分别执行
            If fcontent.Contains(",") Then
                For Each s As String In fcontent.Split(",")
                    OO_00oOO.Functions.Execute("Loadtab", s)

                Next
            Else  '只执行一个命令
                OO_00oOO.Functions.Execute("Loadtab", fcontent)
            End If

        End If


        ' The value is cut at its first hyphen: "PO12-3" gives "PO12", and a value without a
        ' hyphen is kept whole. The variable named souid holds this soucode column value, not the
        ' souid column.
        souid = tb.Current.Item("soucode")
        If souid.Contains("-") Then
            soucode = souid.Split("-")(0)
        Else
            soucode = souid
        End If

        ' This check comes after preloading, so the runcode tables are already loaded when the
        ' message stops the jump. Both conditions must hold: the form is open and its header table
        ' allows editing.
        If OO_00oOO.Forms(lkform).Opened AndAlso OO_00oOO.Tables(fldtab).AllowEdit Then
            MessageBox.Show("当前打开的界面有单据正在编辑,请保存后再试!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        OO_00oOO.Forms(lkform).Show(Int32.MaxValue, Int32.MaxValue)
        ' Single quotes in the code are doubled before going into the condition. For example, O'K
        ' yields bjcode = 'O''K', which matches the literal value. The same condition serves as
        ' LoadFilter here and as the table's Filter below.
        OO_00oOO.DataTables(fldtab).LoadFilter = idstr & " = '" & soucode.Replace("'", "''") & "'"
        ' The header rows are loaded before LoadChildren fetches the srtab rows that match them by
        ' ID. Reversing the two calls would leave no header rows to match against.
        OO_00oOO.DataTables(fldtab).Load(False)
        OO_00oOO.DataTables(fldtab).LoadChildren(srtab, "ID", "ID")
        OO_00oOO.Tables(fldtab).Filter = idstr & " = '" & soucode.Replace("'", "''") & "'"

        ' The cbupdate function is called by name with the form name, header table name and
        ' loadtabname. BtnQxsz then receives the form object itself.
        OO_00oOO.Functions.Execute(cbupdate, lkform, fldtab, loadtabname)
        OO_00oOO.Functions.Execute("BtnQxsz", OO_00oOO.Forms(lkform))
    End Sub
    Sub ProjectNewExcelTemplate_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.NewExcelTemplate()
    End Sub
    Sub FilterTrue_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.FilterBoolean(True)
    End Sub
    Sub HideSelectedRows_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.HideSelectedRows()
    End Sub
    Sub ColumnHide2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.Hide()
    End Sub
    Sub EditRepeatFill_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Edit.RepeatFill()
    End Sub
    Sub TableSetLoadTree_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        ' The load and filter trees are set and opened on MainTable, not on the current table as
        ' most handlers here use.
        OO_00oOO.MainTable.SetLoadTree()
    End Sub
    Sub RangeMenuUnSort_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Sort.UnSort()
    End Sub
    Sub ColumnFreeze_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.Freeze()
    End Sub
    Sub ProjectSetFileWatcher_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.SetFileWatcher()
    End Sub
    Sub CellMenuFilterMoreOrEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.NotLessThan(False)
    End Sub
    Sub ColumnUnHide_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.UnHide()
    End Sub
    Sub RowMoveUp_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.MoveUp()
    End Sub
    Sub FilterStartsWith_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.StartsWith()
    End Sub
    Sub ColumnMoveRight_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.MoveRight()
    End Sub
    Sub FilterByQuarter2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.FilterByQuarter(2)
    End Sub
    Sub CellMenuFilterStartsWith_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.StartsWith()
    End Sub
    Sub ProjectFunctionManager_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.FunctionManager()
    End Sub
    Sub SortDescending_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Sort.Descending()

    End Sub
    Sub TablePrint_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        ' TablePrint passes (False, False), the Preview handler passes True first, and the
        ' Selected handler passes True second. The three DirectPrint handlers follow the same
        ' pattern. All six do nothing without a current table.
        If OO_00oOO.CurrentTable IsNot Nothing Then
            OO_00oOO.CurrentTable.Print(False, False)
        End If
    End Sub
    Sub CellMenuFilterDialogMore_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.MoreThan(True)
    End Sub
    Sub TableCodeReportManager_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.CodeReportManager()
    End Sub
    Sub ColumnEditExpression_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.EditExpression()
    End Sub
    Sub ProjectEditMyTimers_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.EditMyTimers()
    End Sub
    Sub RowMenuClone_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Row.Clone()
    End Sub

    Sub CellMenuFilterContains_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.Contains()
    End Sub
    Sub FilterLike_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.Like()
    End Sub
    Sub TableQueryManager_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.QueryManager()
    End Sub
    Sub ProjectInitialize_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.Initialize()
    End Sub
    Sub TableOpenFilterTree_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        OO_00oOO.MainTable.OpenFilterTree()
    End Sub
    Sub CellMenuFilterNull_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.Null()
    End Sub
    Sub FilterNull_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.Null()
    End Sub

    Sub FilterShowUniqueValues_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.ShowUnqiueValues()
    End Sub
    Sub FilterDialogNotEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.Unequal(True)
    End Sub
    ''' <summary>
    ''' Before the state menu opens, presses each toggle whose member equals the current table's
    ''' StateFilter and releases the others, so the menu reflects a filter set by any route. With no
    ''' current table, state keeps the enum's zero value.
    ''' </summary>
    Sub StateFilter_Opening(ByVal e As Foxtable.RibbonMenuButtonEventArgs)
        Dim menu As RibbonMenu.MenuButton = e.MenuButton
        Dim state As StateFilterEnum

        If OO_00oOO.CurrentTable IsNot Nothing Then
            state = OO_00oOO.CurrentTable.StateFilter
        End If


        ' Each of these lines assigns a comparison result: the first = sets Pressed, and the
        ' second = tests state against one member.
        CType(menu.Items("Added"), RibbonMenu.ToggleButton).Pressed = state = StateFilterEnum.Added
        CType(menu.Items("Modified"), RibbonMenu.ToggleButton).Pressed = state = StateFilterEnum.Modified
        CType(menu.Items("UnChanged"), RibbonMenu.ToggleButton).Pressed = state = StateFilterEnum.UnChanged
        CType(menu.Items("Original"), RibbonMenu.ToggleButton).Pressed = state = StateFilterEnum.Original
        CType(menu.Items("ModifiedOriginal"), RibbonMenu.ToggleButton).Pressed = state = StateFilterEnum.ModifiedOriginal
        CType(menu.Items("Default"), RibbonMenu.ToggleButton).Pressed = state = StateFilterEnum.Default
    End Sub
    Sub CellMenuFilterNotEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.Unequal(False)
    End Sub
    Sub CellMenuUnFilter_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.UnFilter()
    End Sub
    Sub TableDirectPrint_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            OO_00oOO.CurrentTable.DirectPrint(False, False)
        End If

    End Sub
    Sub ColumnUnHide2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Column.UnHide()
    End Sub
    Sub CellMenuFilterEndsWith_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.EndsWith()
    End Sub
    Sub FilterNotBetween_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.NotBetween()
    End Sub
    Sub ProjectRedirect_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.Redirect()
    End Sub
    Sub RangeMenuSerialFill_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Edit.SerialFill()
    End Sub
    Sub CellMenuFilterByMonth12_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.FilterByMonth(12)


    End Sub
    Sub ProjectImportFromXML_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.ImportFromXML()
    End Sub
    Sub TableMergeFromText_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.MergeFromText()
    End Sub
    Sub TableSetFunctionColumn_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.SetFunctionColumn()
    End Sub
    Sub TableToggleSortAndFilter_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)

        Syscmd.Table.ToggleSortAndFilter()
    End Sub

    Sub TableBuildChart_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        OO_00oOO.CurrentTable.BuildChart()
    End Sub
    Sub CellMenuFilterHideSameValues_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.HideSameValues()
    End Sub
    Sub FilterNotLike_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.NotLike()
    End Sub
    Sub StateFilterUnChanged_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(Foxtable.StateFilterEnum.UnChanged)
    End Sub
    Sub FilterDialogMoreOrEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.NotLessThan(True)
    End Sub
    Sub CellMenuExportToExcel_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Project.ExportToExcel()
    End Sub
    Sub ColumnDataToExp_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.DataToExp()
    End Sub
    Sub ColumnDelete_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.Delete()
    End Sub

    Sub TableDirectPrintPreview_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            OO_00oOO.CurrentTable.DirectPrint(True, False)
        End If

    End Sub
    Sub TableExcelReportManager_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.ExcelReportManager()
    End Sub
    Sub TableToggleSubtotalMode_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ToggleSubtotalMode()
    End Sub

    Sub TableToggleMergeMode_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ToggleMergeMode()
    End Sub
    Sub TableModifyUserCellStyle_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ModifyUserCellStyle()
    End Sub
    Sub RowAddNew_Click(ByVal e As Foxtable.RibbonSplitButtonEventArgs)
        ' RowAddNew_Click and RowAddNew2_Click both call AddNew with no argument, while
        ' RowAddNews_Click passes -1 to AddNews.
        Syscmd.Row.AddNew()
    End Sub
    Sub ProjectOpenWordTemplate_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.OpenWordTemplate()
    End Sub

    Sub ColumnFreeze2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.Freeze()
    End Sub
    Sub FilterByMonth11_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(11)
    End Sub
    Sub FilterContains_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.Contains()
    End Sub
    Sub FilterDialogLess_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.LessThan(True)
    End Sub
    Sub FilterByMonth3_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(3)
    End Sub
    Sub LookAndFeel_Click(ByVal e As Foxtable.RibbonGroupEventArgs)
        Syscmd.Table.ModifyLookAndFeel()
    End Sub
    Sub TableToggleGrandTotal_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ToggleGrandTotal()
    End Sub
    Sub TableExportToXML_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.ExportToXML()
    End Sub
    Sub FilterByQuarter1_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByQuarter(1)
    End Sub
    Sub AddDataColumn_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.AddDataColumn()
    End Sub
    Sub ProjectCompact_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Compact(True)
    End Sub
    Sub ProjectQuickImport_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.QuickImport()
    End Sub
    ''' <summary>
    ''' Tailors the cell filter context menu to the selected column's type and the current cell's
    ''' value. It does nothing when no column is selected. Items that a given path does not set keep
    ''' whatever visibility or text they last had.
    ''' </summary>
    Sub CellMenuFilter_Opening(ByVal e As ContextCommandMenuEventArgs)
        Dim table As Table = OO_00oOO.CurrentTable
        If table.ColSel < 0 Then Exit Sub
        Dim menu As RibbonMenu.ContextCommandMenu = e.CommandMenu
        Dim col As Col = table.Cols(table.ColSel)
        Dim less As RibbonMenu.ContextCommand = CType(menu.Items("Less"), RibbonMenu.ContextCommand)
        Dim lessOrEqual As RibbonMenu.ContextCommand = CType(menu.Items("LessOrEqual"), RibbonMenu.ContextCommand)
        Dim more As RibbonMenu.ContextCommand = CType(menu.Items("More"), RibbonMenu.ContextCommand)
        Dim moreOrEqual As RibbonMenu.ContextCommand = CType(menu.Items("MoreOrEqual"), RibbonMenu.ContextCommand)
        Dim equal As RibbonMenu.ContextCommand = CType(menu.Items("Equal"), RibbonMenu.ContextCommand)
        Dim notEqual As RibbonMenu.ContextCommand = CType(menu.Items("NotEqual"), RibbonMenu.ContextCommand)
        Dim filtertrue As RibbonMenu.ContextCommand = CType(menu.Items("FilterTrue"), RibbonMenu.ContextCommand)
        Dim filterfalse As RibbonMenu.ContextCommand = CType(menu.Items("FilterFalse"), RibbonMenu.ContextCommand)
        Dim sameperiod As RibbonMenu.ContextCommandMenu = CType(menu.Items("SamePeriod"), RibbonMenu.ContextCommandMenu)
        Dim Period As RibbonMenu.ContextCommandMenu = CType(menu.Items("Period"), RibbonMenu.ContextCommandMenu)
        Dim stringfilter As RibbonMenu.ContextCommandMenu = CType(menu.Items("StringFilter"), RibbonMenu.ContextCommandMenu)
        Dim valuefilter As RibbonMenu.ContextCommandMenu = CType(menu.Items("ValueFilter"), RibbonMenu.ContextCommandMenu)
        Dim samevalues As RibbonMenu.ContextCommandMenu = CType(menu.Items("SameValues"), RibbonMenu.ContextCommandMenu)
        Dim null As RibbonMenu.ContextCommand = CType(menu.Items("Null"), RibbonMenu.ContextCommand)
        Dim notnull As RibbonMenu.ContextCommand = CType(menu.Items("NotNull"), RibbonMenu.ContextCommand)
        ' Only the submenu title changes here. String and boolean columns keep the previous title,
        ' but those columns hide this submenu further down when a row is current.
        If col.IsDate Then
            valuefilter.Text = "日期筛选"
        ElseIf col.IsNumeric Then
            valuefilter.Text = "数值筛选"
        End If

        ' A Position below zero means there is no current row, so every item that compares with or
        ' quotes the current value is hidden. Period needs no value and stays visible for date
        ' columns.
        If table.Position < 0 Then
            less.Visible = False
            lessOrEqual.Visible = False
            more.Visible = False
            moreOrEqual.Visible = False
            equal.Visible = False
            notEqual.Visible = False
            sameperiod.Visible = False
            Period.Visible = col.IsDate

        Else
            Period.Visible = col.IsDate
            sameperiod.Visible = col.IsDate

            ' Period is visible exactly for date columns, so SamePeriod gets its Delimiter only
            ' for non-date columns, where SamePeriod itself is hidden.
            sameperiod.Delimiter = Not Period.Visible

            stringfilter.Visible = col.IsString
            valuefilter.Visible = col.IsDate OrElse col.IsNumeric
            ' The value-filter delimiter is on for numeric columns. The null-cell case below also
            ' turns it on for date columns.
            valuefilter.Delimiter = col.IsNumeric


            If col.IsDate Then
                ' The Hour and Minute same-period filters show unless the column's DateTimeFormat
                ' is Date. A date-only column therefore offers neither.
                sameperiod.Items("Hour").Visible = col.DataCol.DateTimeFormat <> DateTimeFormatEnum.Date
                sameperiod.Items("Minute").Visible = col.DataCol.DateTimeFormat <> DateTimeFormatEnum.Date
            End If
            ' Boolean columns get only the True/False filters. The comparison, equality,
            ' same-values and null items are all hidden for them.
            If col.IsBoolean Then
                filtertrue.Visible = True
                filterfalse.Visible = True
                equal.Visible = False
                notEqual.Visible = False
                less.Visible = False
                more.Visible = False
                lessOrEqual.Visible = False
                moreOrEqual.Visible = False
                samevalues.Visible = False
                null.Visible = False
                notnull.Visible = False

            Else
                filtertrue.Visible = False
                filterfalse.Visible = False
                equal.Visible = True
                notEqual.Visible = True
                null.Visible = True
                notnull.Visible = True
                ' Ordering comparisons need a non-null current value and a non-string column. A
                ' numeric cell holding 5 shows all four; an empty cell or a text column shows
                ' none.
                If table.Current.IsNull(table.ColSel) OrElse col.IsString Then
                    less.Visible = False
                    more.Visible = False
                    lessOrEqual.Visible = False
                    moreOrEqual.Visible = False
                Else
                    less.Visible = True
                    more.Visible = True
                    lessOrEqual.Visible = True
                    moreOrEqual.Visible = True


                End If

            End If

            ' A null current cell has no value to quote, so equal, not-equal and same-period are
            ' hidden, overriding the visibility set above.
            If table.Current.IsNull(table.ColSel) Then
                equal.Visible = False
                notEqual.Visible = False

                sameperiod.Visible = False
                valuefilter.Delimiter = True
            ElseIf col.IsString Then
                ' String labels quote the displayed cell text, cut to 15 characters plus "...".
                ' For example, "ABCDEFGHIJKLMNOPQRST" shows as "ABCDEFGHIJKLMNO...". Under Option
                ' Compare Text, desc > "" holds for any non-empty text.
                Dim desc As String = table.Text
                If desc > "" Then
                    If desc.Length > 15 Then desc = desc.Substring(0, 15) & "..."
                End If
                equal.Text = "等于 " & Chr(34) & desc & Chr(34)
                notEqual.Text = "不等于 " & Chr(34) & desc & Chr(34)
            ElseIf col.IsNumeric Then
                ' Numeric and date labels append table.Text as displayed, with no quotes and no
                ' truncation.
                equal.Text = "等于 " & table.Text
                notEqual.Text = "不等于 " & table.Text
                less.Text = "小于 " & table.Text
                lessOrEqual.Text = "不大于 " & table.Text
                more.Text = "大于 " & table.Text
                moreOrEqual.Text = "不小于 " & table.Text
            ElseIf col.IsDate Then
                equal.Text = "等于 " & table.Text
                notEqual.Text = "不等于 " & table.Text
                less.Text = "早于 " & table.Text
                more.Text = "晚于 " & table.Text
                lessOrEqual.Text = "不晚于 " & table.Text
                moreOrEqual.Text = "不早于 " & table.Text
            End If


        End If

    End Sub
    Sub SaveTableView_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.SaveTableView()
    End Sub
    Sub ProjectEditTree_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.EditTree()
    End Sub
    Sub EditCut_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Edit.Cut()
    End Sub
    Sub TablePrintPreview_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            OO_00oOO.CurrentTable.Print(True, False)
        End If
    End Sub
    Sub TableWordReportManager_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.WordReportManager()
    End Sub
    Sub AggregateCount_Click(ByVal e As Foxtable.RibbonCheckBoxEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    Sub EditCopy_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Edit.Copy()
    End Sub
    Sub EditClearZero_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Edit.ClearZero()
    End Sub
    Sub FilterUnlockedRows_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.LockStatusFilter(False)
    End Sub
    Sub AggregateSum_Click(ByVal e As Foxtable.RibbonCheckBoxEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    Sub ProjectViewStructure_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ViewStructure()


    End Sub
    Sub FilterNotEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.Unequal(False)
    End Sub
    Sub AggregateAverage_Click(ByVal e As Foxtable.RibbonCheckBoxEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    Sub RowRefresh_Click(ByVal e As Foxtable.RibbonSplitButtonEventArgs)

        Syscmd.Row.Refresh()
    End Sub


    Sub TablePrintSetting_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            OO_00oOO.CurrentTable.PrintSetting()
        End If

    End Sub
    Sub ColumnModifyProperty_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.ModifyProperty()
    End Sub
    Sub CellMenuFilterByMonth9_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(9)

    End Sub
    Sub RebuildGroupTable_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.RebuildGroupTable()
    End Sub
    ''' <summary>
    ''' Insert, Clone, MoveUp and MoveDown follow the current table's AllowEdit. The delete item is
    ''' set hidden in both branches.
    ''' </summary>
    Sub RowMenu_Opening(ByVal e As Foxtable.ContextMenuEventArgs)
        If OO_00oOO.CurrentTable.AllowEdit Then
            OO_00oOO.ContextMenus.Items("Row").Items("Insert").Visible = True
            OO_00oOO.ContextMenus.Items("Row").Items("Clone").Visible = True
            OO_00oOO.ContextMenus.Items("Row").Items("MoveUp").Visible = True
            OO_00oOO.ContextMenus.Items("Row").Items("MoveDown").Visible = True
            OO_00oOO.ContextMenus.Items("Row").Items("delete").Visible = False
        Else
            OO_00oOO.ContextMenus.Items("Row").Items("Insert").Visible = False
            OO_00oOO.ContextMenus.Items("Row").Items("Clone").Visible = False
            OO_00oOO.ContextMenus.Items("Row").Items("MoveUp").Visible = False
            OO_00oOO.ContextMenus.Items("Row").Items("MoveDown").Visible = False
            OO_00oOO.ContextMenus.Items("Row").Items("delete").Visible = False
        End If
    End Sub
    Sub FilterSameMonth_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.SameMonth()
    End Sub
    Sub StateFilterOriginal_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(Foxtable.StateFilterEnum.Original)
    End Sub
    ''' <summary>
    ''' Flips the selected column's DataCol.AllowEdit, so True becomes False and False becomes True.
    ''' Nothing happens without a current table or when ColSel is below zero.
    ''' </summary>
    Sub ColumnToggleLock_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            If OO_00oOO.CurrentTable.ColSel >= 0 Then
                Dim col As Col = OO_00oOO.CurrentTable.Cols(OO_00oOO.CurrentTable.ColSel)
                Dim dataCol As DataCol = col.DataCol
                dataCol.AllowEdit = Not dataCol.AllowEdit
            End If
        End If
    End Sub
    Sub CellMenuFilterSameYear_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.SameYear()

    End Sub
    Sub ProjectNewBlankDatabase_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        OO_00oOO.CreateBlankAccessFile()


    End Sub
    Sub TableViewManager_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.TableViewManager()
    End Sub
    Sub AddDataColumn2_Click(ByVal e As Foxtable.RibbonSplitButtonEventArgs)
        Syscmd.Column.AddDataColumn()
    End Sub
    Sub FilterNotEqual2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.Unequal(False)

    End Sub
    Sub ProjectSoftwareVersion_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        ' The title, the hidden menu strip and the first tab are set after Open, on the form now
        ' open. The same form can therefore be reused with different settings by other callers.
        OO_00oOO.Forms("update").Open(Int32.MaxValue, Int32.MaxValue)
        OO_00oOO.Forms("update").Text = "软件版本"
        OO_00oOO.Forms("update").Strips("menu").Visible = False
        Dim tab As Foxtable.WinForm.TabControl = CType(OO_00oOO.Forms("update").Controls("TabControl1"), Foxtable.WinForm.TabControl)
        tab.SelectedIndex = 0

    End Sub
    Sub CellMenuFilterByMonth6_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(6)

    End Sub
    ''' <summary>
    ''' Flips the current Pause value rather than reading the toggle's Pressed state.
    ''' </summary>
    Sub ProjectPauseTimers_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        OO_00oOO.MyTimers.Pause = Not OO_00oOO.MyTimers.Pause
    End Sub
    Sub TableOpenLoadTree_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        OO_00oOO.MainTable.OpenLoadTree()
    End Sub
    Sub FilterBetween_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.Between()
    End Sub
    Sub ProjectExit_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Exit(False)
    End Sub
    Sub HideUnSelectedRows_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Row.HideUnSelectedRows()
    End Sub
    Sub ProjectToAccess_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ToAccess()
    End Sub
    Sub ColumnMoveLeft_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.MoveLeft()
    End Sub
    Sub TableChangeFont_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ChangeFont()
    End Sub
    Sub EditPaste_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Edit.Paste()
    End Sub
    Sub TablePrintSelected_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            OO_00oOO.CurrentTable.Print(False, True)
        End If

    End Sub
    Sub AddTemporaryTable_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.AddTemporaryTable()
    End Sub
    ''' <summary>
    ''' Opens the material form on the row whose matecode equals the current row's material code.
    ''' sy_cinvtype, sa_cuslpmate and en_bom are loaded first, on every click, even when no matching
    ''' column is found.
    ''' </summary>
    Sub CellMenuOpenMaterial_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Dim tb As Foxtable.Table = OO_00oOO.CurrentTable

        OO_00oOO.Functions.Execute("Loadtab", "sy_cinvtype")
        OO_00oOO.Functions.Execute("Loadtab", "sa_cuslpmate")
        OO_00oOO.Functions.Execute("Loadtab", "en_bom")
        Dim col As Col, matecode As String
        ' Column names are compared with =, which ignores case here, so only names equal to
        ' matecode or 物料编码 act. If both columns exist, sy_material is reloaded and the form shown
        ' once per column, and the one later in column order decides the final row.
        For Each col In tb.Cols
            If col.Name = "matecode" Or col.Name = "物料编码" Then
                If col.Name = "matecode" Then
                    matecode = "matecode"
                ElseIf col.Name = "物料编码" Then
                    matecode = "物料编码"
                End If
                ' Convert.ToString turns a null cell into an empty string, and quotes are doubled.
                ' For example, A'1 gives matecode='A''1'. The same condition then picks, through
                ' FindRow, the loaded row to make current before the form is shown.
                OO_00oOO.DataTables("sy_material").LoadFilter = "matecode='" & Convert.ToString(tb.Current.Item(matecode)).Replace("'", "''") & "'"
                OO_00oOO.DataTables("sy_material").Load(True)
                OO_00oOO.Tables("sy_material").Position = OO_00oOO.Tables("sy_material").FindRow("matecode='" & Convert.ToString(tb.Current.Item(matecode)).Replace("'", "''") & "'")

                OO_00oOO.Forms("ck_sy_material").Show(Int32.MaxValue, Int32.MaxValue)
            End If
        Next
    End Sub
    Sub CellMenuFilterShowUniqueValues_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.ShowUnqiueValues()
    End Sub
    Sub FilterLessOrEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.NotMoreThan(False)
    End Sub

    Sub ProjectFormDesigner_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.FormDesigner()
    End Sub
    Sub StateFilterDefault_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.Default)
    End Sub
    Sub AggregateMax_Click(ByVal e As Foxtable.RibbonCheckBoxEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    Sub ColumnAlignLeft_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.ChangeTextAlign(Foxtable.TextAlignEnum.Left)
    End Sub
    Sub ProjectSwitchUser_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.SwitchUser()
    End Sub

    Sub CellMenuFilterNotEndsWith_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.NotEndsWith()
    End Sub
    Sub RangeMenuSortAscending_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Sort.Ascending()
    End Sub
    Sub CellMenuFilterByQuarter1_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByQuarter(1)
    End Sub
    Sub FilterEndsWith_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.EndsWith()
    End Sub
    Sub ProjectCommandWindow_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.CommandWindow()
    End Sub
    Sub ProjectExcelVBCode_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.ExcelVBCode()
    End Sub
    Sub TableModifyDataRelation_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Table.ModifyDataRelation()
    End Sub
    Sub ProjectReference_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Refrence()
    End Sub
    Sub AddTable_Click(ByVal e As Foxtable.RibbonSplitButtonEventArgs)
        ' Performs the click of the split button's AddDataTable item, so the main part does
        ' whatever that item does.
        CType(e.SplitButton.Items("AddDataTable"), RibbonMenu.Button).PerformClick()
    End Sub
    Sub FilterByMonth5_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(5)
    End Sub
    Sub FilterByMonth8_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(8)
    End Sub
    Sub TableMerge_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.Merge()
    End Sub
    Sub FilterByQuarter4_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByQuarter(4)
    End Sub
    Sub CellMenuFilterByMonth11_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(11)

    End Sub
    Sub CellMenuFilterByMonth8_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(8)
    End Sub
    Sub RangeMenuReplace_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Edit.Replace()

    End Sub
    Sub RangeMenuWordWrap_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Dim table As Table = OO_00oOO.CurrentTable
        ' WordWrap is set on the table's Normal cell style, not on the selected range, so it
        ' applies table-wide. The rows are then resized so the wrapped text fits.
        table.CellStyles.Normal.WordWrap = True
        table.AutoSizeRows(2)

    End Sub
    Sub PublishProject_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.PublishProject()
    End Sub

    Sub FilterLockedRows_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.LockStatusFilter(True)
    End Sub
    Sub FilterByMonth9_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(9)
    End Sub
    Sub CellMenuFilterEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.Equal(False)
    End Sub
    Sub FilterByMonth10_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(10)
    End Sub

    Sub StateFilterModifiedOriginal_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        Syscmd.Filter.StateFilter(StateFilterEnum.ModifiedOriginal)
    End Sub
    Sub CellMenuFilterMore_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.MoreThan(False)
    End Sub
    Sub CellMenuFilterByMonth10_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(10)
    End Sub

    Sub RowAddNew2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Row.AddNew()
    End Sub
    Sub UnSort_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Sort.UnSort()
    End Sub
    Sub ProjectLoad_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Load()
    End Sub
    Sub FilterDialogMore_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.MoreThan(True)
    End Sub
    Sub ProjectNewWordTemplate_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.NewWordTemplate()
    End Sub
    Sub CellMenuFilterDialogLessOrEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.NotMoreThan(True)
    End Sub
    ''' <summary>
    ''' Applies the same relabelling as FilterDialog_Opening, but to the context-menu commands
    ''' instead of the ribbon buttons.
    ''' </summary>
    Sub CellMenuFilterDialog_Opening(ByVal e As Foxtable.ContextCommandMenuEventArgs)
        Dim table As Table = OO_00oOO.CurrentTable
        Dim menu As RibbonMenu.ContextCommandMenu = e.CommandMenu
        Dim col As Col = table.Cols(table.ColSel)
        Dim less As RibbonMenu.ContextCommand = CType(menu.Items("Less"), RibbonMenu.ContextCommand)
        Dim lessOrEqual As RibbonMenu.ContextCommand = CType(menu.Items("LessOrEqual"), RibbonMenu.ContextCommand)
        Dim more As RibbonMenu.ContextCommand = CType(menu.Items("More"), RibbonMenu.ContextCommand)
        Dim moreOrEqual As RibbonMenu.ContextCommand = CType(menu.Items("MoreOrEqual"), RibbonMenu.ContextCommand)
        If col.IsDate Then
            less.Text = "早于..."
            more.Text = "晚于..."
            lessOrEqual.Text = "不晚于..."
            moreOrEqual.Text = "不早于..."
        ElseIf col.IsNumeric Then
            less.Text = "小于..."
            more.Text = "大于..."
            lessOrEqual.Text = "不大于..."
            moreOrEqual.Text = "不小于..."
        End If
    End Sub
    Sub FilterNotContains_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.NotContains()
    End Sub
    Sub FilterMore_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.MoreThan(False)
    End Sub
    Sub ProjectCodingScheme_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        OO_00oOO.Forms("编码方案").Show(Int32.MaxValue, Int32.MaxValue)
    End Sub
    Sub ProjectExportToExcel2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ExportToExcel()
    End Sub
    ''' <summary>
    ''' Raises DataColChanged for the selected column's DataCol so that code bound to that event
    ''' runs again for its values. ColumnRecompute2_Click does exactly the same.
    ''' </summary>
    Sub ColumnRecompute_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            If OO_00oOO.CurrentTable.ColSel >= 0 Then
                Dim col As Col = OO_00oOO.CurrentTable.Cols(OO_00oOO.CurrentTable.ColSel)
                Dim dataCol As DataCol = col.DataCol

                dataCol.RaiseDataColChanged()
            End If
        End If
    End Sub
    Sub CellMenuFilterByMonth7_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(7)
    End Sub
    Sub AggregateMin_Click(ByVal e As Foxtable.RibbonCheckBoxEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    Sub RowClone_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Row.Clone()

    End Sub
    Sub CellMenuFilterNotContains_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.NotContains()
    End Sub
    ''' <summary>
    ''' Ribbon counterpart of CellMenuFilter_Opening, with the same rules based on type and current
    ''' cell. It uses a separate Separator item instead of Delimiter flags and has no SameValues
    ''' item.
    ''' </summary>
    Sub FilterByValue_Opening(ByVal e As Foxtable.RibbonMenuButtonEventArgs)
        Dim table As Table = OO_00oOO.CurrentTable
        Dim menubtn As RibbonMenu.MenuButton = e.MenuButton
        Dim col As Col = table.Cols(table.ColSel)
        Dim less As RibbonMenu.Button = CType(menubtn.Items("Less"), RibbonMenu.Button)
        Dim lessOrEqual As RibbonMenu.Button = CType(menubtn.Items("LessOrEqual"), RibbonMenu.Button)
        Dim more As RibbonMenu.Button = CType(menubtn.Items("More"), RibbonMenu.Button)
        Dim moreOrEqual As RibbonMenu.Button = CType(menubtn.Items("MoreOrEqual"), RibbonMenu.Button)
        Dim equal As RibbonMenu.Button = CType(menubtn.Items("Equal"), RibbonMenu.Button)
        Dim notEqual As RibbonMenu.Button = CType(menubtn.Items("NotEqual"), RibbonMenu.Button)
        Dim sameperiod As RibbonMenu.MenuButton = CType(menubtn.Items("SamePeriod"), RibbonMenu.MenuButton)
        Dim Period As RibbonMenu.MenuButton = CType(menubtn.Items("Period"), RibbonMenu.MenuButton)
        Dim sep As RibbonMenu.Separator = CType(menubtn.Items("Separator"), RibbonMenu.Separator)
        Dim stringfilter As RibbonMenu.MenuButton = CType(menubtn.Items("StringFilter"), RibbonMenu.MenuButton)
        Dim valuefilter As RibbonMenu.MenuButton = CType(menubtn.Items("ValueFilter"), RibbonMenu.MenuButton)
        Dim filtertrue As RibbonMenu.Button = CType(menubtn.Items("FilterTrue"), RibbonMenu.Button)
        Dim filterfalse As RibbonMenu.Button = CType(menubtn.Items("FilterFalse"), RibbonMenu.Button)
        Dim null As RibbonMenu.Button = CType(menubtn.Items("Null"), RibbonMenu.Button)
        Dim notnull As RibbonMenu.Button = CType(menubtn.Items("NotNull"), RibbonMenu.Button)
        If col.IsDate Then
            valuefilter.Text = "日期筛选"
        ElseIf col.IsNumeric Then
            valuefilter.Text = "数值筛选"
        End If
        ' Without a current row, the True/False buttons and the separator are hidden as well.
        If table.Position < 0 Then
            filtertrue.Visible = False
            filterfalse.Visible = False
            less.Visible = False
            lessOrEqual.Visible = False
            more.Visible = False
            moreOrEqual.Visible = False
            equal.Visible = False
            notEqual.Visible = False
            sameperiod.Visible = False
            sep.Visible = False
            Period.Visible = col.IsDate
        Else
            Period.Visible = col.IsDate
            sameperiod.Visible = col.IsDate
            ' The separator shows for date, string and numeric columns, so a boolean column hides
            ' it.
            sep.Visible = col.IsDate Or col.IsString Or col.IsNumeric
            stringfilter.Visible = col.IsString
            valuefilter.Visible = col.IsDate Or col.IsNumeric

            If col.IsDate Then
                sameperiod.Items("Hour").Visible = col.DataCol.DateTimeFormat <> DateTimeFormatEnum.Date
                sameperiod.Items("Minute").Visible = col.DataCol.DateTimeFormat <> DateTimeFormatEnum.Date
            End If

            If col.IsBoolean Then
                filtertrue.Visible = True
                filterfalse.Visible = True
                equal.Visible = False
                notEqual.Visible = False
                less.Visible = False
                more.Visible = False
                lessOrEqual.Visible = False
                moreOrEqual.Visible = False
                null.Visible = False
                notnull.Visible = False
            Else
                filtertrue.Visible = False
                filterfalse.Visible = False
                equal.Visible = True
                notEqual.Visible = True
                null.Visible = True
                notnull.Visible = True
                If table.Current.IsNull(table.ColSel) OrElse col.IsString Then
                    less.Visible = False
                    more.Visible = False
                    lessOrEqual.Visible = False
                    moreOrEqual.Visible = False
                Else
                    less.Visible = True
                    more.Visible = True
                    lessOrEqual.Visible = True
                    moreOrEqual.Visible = True
                End If
            End If

            If table.Current.IsNull(table.ColSel) Then
                equal.Visible = False
                notEqual.Visible = False
                ' SamePeriod is hidden through the menu's item collection, which returns the same
                ' item held in sameperiod.
                menubtn.Items("SamePeriod").Visible = False
            ElseIf col.IsString Then
                Dim desc As String = table.Text
                If desc > "" Then
                    If desc.Length > 15 Then desc = desc.Substring(0, 15) & "..."
                End If
                equal.Text = "等于 " & Chr(34) & desc & Chr(34)
                notEqual.Text = "不等于 " & Chr(34) & desc & Chr(34)
            ElseIf col.IsNumeric Then
                equal.Text = "等于 " & table.Text
                notEqual.Text = "不等于 " & table.Text
                less.Text = "小于 " & table.Text
                lessOrEqual.Text = "不大于 " & table.Text
                more.Text = "大于 " & table.Text
                moreOrEqual.Text = "不小于 " & table.Text
            ElseIf col.IsDate Then
                equal.Text = "等于 " & table.Text
                notEqual.Text = "不等于 " & table.Text
                less.Text = "早于 " & table.Text
                more.Text = "晚于 " & table.Text
                lessOrEqual.Text = "不晚于 " & table.Text
                moreOrEqual.Text = "不早于 " & table.Text
            End If
        End If
    End Sub
    Sub CellMenuFilterShowSameValues_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.ShowSameValues()
    End Sub
    Sub RowMenuInsert_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Row.Insert()
    End Sub
    Sub UnFilter_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.UnFilter()
    End Sub
    Sub CellMenuFilterByMonth1_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.FilterByMonth(1)
    End Sub
    Sub EditFind_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Edit.Find()
    End Sub
    Sub FilterByMonth7_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(7)
    End Sub
    Sub AddExpressionColumn_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.AddExpressionColumn()
    End Sub
    Sub TableMergeFromXML_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.MergeFromXML()
    End Sub

    Sub FilterDialogLessOrEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.NotMoreThan(True)
    End Sub
    Sub CellMenuFilterNotBetween_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.NotBetween()
    End Sub
    Sub ProjectVariable_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Variable()
    End Sub
    Sub CellMenuFilterNotStartsWith_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.NotStartsWith()
    End Sub
    Sub TableDelete_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.Delete()
    End Sub
    Sub ColumnExpToData_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.ExpToData()
    End Sub
    Sub ModiProjectInfo_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ModiProjectInfo()
    End Sub
    Sub TableModifyProperty_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ModifyProperty()
    End Sub
    Sub CellMenuFilterDialogMoreOrEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.NotLessThan(True)
    End Sub
    Sub FilterSameMinute_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.SameMinute()
    End Sub
    Sub CellMenuFilterEqual2_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.Equal(False)

    End Sub
    Sub InsertDataColumn2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.InsertDataColumn()
    End Sub



    Sub CellMenuFilterNotLike_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.NotLike()

    End Sub
    Sub FilterAdvanced_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.Advanced()
    End Sub
    Sub TableExportToText_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ExportToText()
    End Sub

    Sub FilterNotNull_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.NotNull()
    End Sub
    Sub CellMenuFilterNotEqual2_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.Unequal(False)
    End Sub
    Sub TableMoveLeft_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.MoveLeft()
    End Sub
    ''' <summary>
    ''' 更新状态栏信息
    ''' </summary>
    Sub Idle()
        ' Does work only while SysUpdateAggregate is True. It waits until no mouse button or
        ' modifier key is held, so the aggregates are computed once after a drag or a Shift/Ctrl
        ' selection ends rather than on each step. The result goes to StatusBar.Message3.
        If OO_00oOO.CurrentTable Is Nothing Then Exit Sub

        ' 记录表变量
        Dim table As Table = OO_00oOO.CurrentTable

        '当前选择的项目变化时，更新状态条信息
        If CBool(OO_00oOO.Vars.Var("SysUpdateAggregate")) Then

            ' 检测鼠标键是否放开,控制键是否放开
            If System.Windows.Forms.Control.MouseButtons <> System.Windows.Forms.MouseButtons.None OrElse System.Windows.Forms.Control.ModifierKeys <> Keys.None Then
                ' Returning here leaves the flag set, so a later call retries once the buttons and
                ' keys are released.
                Return
            End If

            ' 记录自定义状态栏信息
            Dim msg As String = ""

            ' 设置刷新状态为未刷新
            OO_00oOO.Vars.Var("SysUpdateAggregate") = False

            ' 判断 Ribbon 中是否按下聚合按钮
            ' 如果按下,则执行聚合
            Dim group As RibbonMenu.Group = OO_00oOO.RibbonTabs("Other").Groups("Aggregate")
            ' The flag is already cleared at this point. With the Aggregate toggle released,
            ' nothing is computed, Message3 keeps its current text, and only the next selection or
            ' text change sets the flag again.
            Dim btn As RibbonMenu.ToggleButton = CType(group.Items("Aggregate"), RibbonMenu.ToggleButton)

            ' 如果没有按下聚合按钮,则退出
            If Not btn.Pressed Then Return

            ' 释放
            btn = Nothing

            '执行聚合,并写入消息
            If CType(group.Items("Count"), RibbonMenu.CheckBox).Checked Then
                ' Each checked aggregate covers the rectangle TopRow to BottomRow and LeftCol to
                ' RightCol, and appends "label:value " in a fixed order: Count, Sum, Average, Max,
                ' Min, Std, StdPop, Var, VarPop. With Count and Max checked, the text reads
                ' "计数:<n> 最大:<m> ", ending in a space.
                msg += "计数:" & CStr(table.Aggregate(Foxtable.AggregateEnum.Count, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            If CType(group.Items("Sum"), RibbonMenu.CheckBox).Checked Then
                msg += "累计:" & CStr(table.Aggregate(Foxtable.AggregateEnum.Sum, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            If CType(group.Items("Average"), RibbonMenu.CheckBox).Checked Then
                msg += "平均:" & CStr(table.Aggregate(Foxtable.AggregateEnum.Average, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            If CType(group.Items("Max"), RibbonMenu.CheckBox).Checked Then
                msg += "最大:" & CStr(table.Aggregate(Foxtable.AggregateEnum.Max, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            If CType(group.Items("Min"), RibbonMenu.CheckBox).Checked Then
                msg += "最小:" & CStr(table.Aggregate(Foxtable.AggregateEnum.Min, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            Dim otherMenu As RibbonMenu.MenuButton = CType(group.Items("Other"), RibbonMenu.MenuButton)
            ' The four statistics in the Other submenu are ToggleButtons, so they are read through
            ' Pressed rather than Checked.
            If CType(otherMenu.Items("Std"), RibbonMenu.ToggleButton).Pressed Then
                msg += "标准差:" & CStr(table.Aggregate(Foxtable.AggregateEnum.Std, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            If CType(otherMenu.Items("StdPop"), RibbonMenu.ToggleButton).Pressed Then
                msg += "总体标准差:" & CStr(table.Aggregate(Foxtable.AggregateEnum.StdPop, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            If CType(otherMenu.Items("Var"), RibbonMenu.ToggleButton).Pressed Then
                msg += "方差:" & CStr(table.Aggregate(Foxtable.AggregateEnum.Var, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            '执行聚合,并写入消息
            If CType(otherMenu.Items("VarPop"), RibbonMenu.ToggleButton).Pressed Then
                msg += "总体方差:" & CStr(table.Aggregate(Foxtable.AggregateEnum.VarPop, table.TopRow, table.LeftCol, table.BottomRow, table.RightCol)) & " "
            End If

            ' 释放
            otherMenu = Nothing
            group = Nothing

            ' 显示消息
            Foxtable.RibbonMenu.StatusBar.Message3 = msg

        End If
    End Sub

    '设置定时刷新标志(该事件在单元格文本改变时触发，此时还不能更新统计值)
    Sub CellTextChanged()
        ' The flag is set here without the numeric-column test that SelectionChanged applies, so
        ' Idle then aggregates whatever range is selected.
        OO_00oOO.Vars.Var("SysUpdateAggregate") = True

    End Sub

    ''' <summary>
    ''' Clears the status text and the flag on every selection change. It sets the flag again only
    ''' for a multi-cell selection in the current table whose columns from index 1 up are all
    ''' numeric. Idle does the computing later.
    ''' </summary>
    Sub SelectionChanged(ByVal e As Foxtable.TableEventArgs)
        Foxtable.RibbonMenu.StatusBar.Message3 = ""
        OO_00oOO.Vars.Var("SysUpdateAggregate") = False

        '判断是不是当前表
        If e.Table IsNot OO_00oOO.CurrentTable OrElse OO_00oOO.CurrentTable Is Nothing Then
            Return
        End If

        ' 记录表变量
        Dim table As Table = OO_00oOO.CurrentTable


        '如果选择了多行的话
        If table.TopRow <> table.BottomRow OrElse table.LeftCol <> table.RightCol Then
            Dim i As Integer
            ' For a selection from column 2 to column 4 where column 3 holds text, the method
            ' returns without setting the flag, so no aggregate appears. Index 0 is skipped by the
            ' i < 1 test and never blocks it.
            For i = table.LeftCol To table.RightCol
                ' 必须是数值列
                If i < 1 Then Continue For
                If table.Cols(i).IsNumeric = False Then
                    Return
                End If
            Next
        Else
            ' A single cell gives nothing to aggregate, so the flag stays False and the status
            ' text stays empty.
            Return
        End If


        '定义全局变量
        OO_00oOO.Vars.Var("SysUpdateAggregate") = True
    End Sub
    Sub RebuildCrossTable_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.RebuildCrossTable()
    End Sub
    Sub AggregateStd_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    Sub FilterHideSameValues_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.HideSameValues()
    End Sub
    Sub ProjectUsers_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Users()
    End Sub
    Sub RowInsert_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Row.Insert()
    End Sub
    Sub AggregateStdPop_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)

    End Sub
    ''' <summary>
    ''' Acts only when the toggle differs from the table's ListMode. It marks the settings for
    ''' saving before switching, so an unchanged state does not mark a save.
    ''' </summary>
    Sub TableListMode_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing AndAlso OO_00oOO.CurrentTable.ListMode <> e.ToggleButton.Pressed Then
            OO_00oOO.CurrentTable.NeedSaveSetting = True
            OO_00oOO.CurrentTable.ListMode = e.ToggleButton.Pressed

        End If

    End Sub
    Sub AggregateVar_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)

    End Sub
    Sub FilterByMonth4_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(4)
    End Sub
    Sub CellMenuFilterLess_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.LessThan(False)
    End Sub
    Sub CellMenuFilterTrue_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterBoolean(True)
    End Sub
    Sub FilterValues_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.Values()
    End Sub
    Sub ProjectImportFromText_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ImportFromText()
    End Sub
    Sub ColumnRecompute2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            If OO_00oOO.CurrentTable.ColSel >= 0 Then
                Dim col As Col = OO_00oOO.CurrentTable.Cols(OO_00oOO.CurrentTable.ColSel)
                Dim dataCol As DataCol = col.DataCol

                dataCol.RaiseDataColChanged()
            End If
        End If
    End Sub
    Sub FilterEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.Equal(False)

    End Sub
    Sub CellMenuFilterSameWeek_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.SameWeek()

    End Sub
    Sub ProjectVBCode_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.VBCode()
    End Sub
    Sub FilterDialogEqual_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.Equal(True)
    End Sub
    Sub ProjectDesignRibbonMenu_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.DesignRibbonMenu()
    End Sub
    Sub FilterSameHour_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.SameHour()
    End Sub
    Sub StateFilterModified_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)

        Syscmd.Filter.StateFilter(Foxtable.StateFilterEnum.Modified)
    End Sub
    Sub ProjectSetDeviceWatcher_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.SetDeviceWatcher()
    End Sub
    Sub EditSymbol_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Edit.Symbol()
    End Sub
    Sub FilterSameDay_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.SameDay()
    End Sub
    Sub CellMenuFilterShowRedundantValues_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.ShowRedundantValues()
    End Sub
    Sub EditReject_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Edit.Reject()
    End Sub
    ''' <summary>
    ''' Opens the bill produced from the current detail row. The table name picks the form and
    ''' tables and, per branch, either a header id found by SQL (souid1), a soutype that narrows the
    ''' detail search, or neither. After preloading and the edit check, it requires a srtab row
    ''' whose souid equals the row's id. It then shows the form, loads the header and its details,
    ''' clicks Btn_sx and runs BtnQxsz.
    ''' </summary>
    Sub CellMenuOpenDownstreamBill_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Dim menuRow As Foxtable.DataRow
        Dim cmd As Foxtable.SQLCommand, cmd1 As Foxtable.SQLCommand, cmd2 As Foxtable.SQLCommand, cmd3 As Foxtable.SQLCommand
        Dim lkform As String, fldtab As String, souid1 As String '联查的页面名称， 联查的字段名称，主体表名称
        Dim srtab As String                                                                         '联查操作后,要加载剩余排序的重建表
        Dim tb As Foxtable.Table = OO_00oOO.CurrentTable
        Dim detailRow As Foxtable.DataRow, souidstr As String
        Dim soutype As String, loadtabname As String, fcontent As String

        ' Each branch reads the id from zid, except pu_wods.pu_wody and mc_mods.mc_mody, which
        ' read yid. Table names are compared ignoring case.
        If tb.Name = "sa_bjd.sa_bjds" Then
            lkform = "ck_sa_sod"
            fldtab = "sa_sod"
            srtab = "sa_sods"
            souidstr = tb.Current.Item("zid")
            loadtabname = "dj_sa_sod"
        ElseIf tb.Name = "sa_sod.sa_sods" Then
            lkform = "ck_sa_fhd"
            fldtab = "sa_fhd"
            srtab = "sa_fhds"
            souidstr = tb.Current.Item("zid")
            loadtabname = "dj_sa_fhd"
        ElseIf tb.Name = "sa_fhd.sa_fhds" Then
            lkform = "ck_st_crk4"
            fldtab = "st_crk4"
            srtab = "st_crks4"
            ' ynred is read from the current row of the sa_fhd header table, not from the detail
            ' row, to choose between the two load names.
            If OO_00oOO.Tables("sa_fhd").Current.Item("ynred") = True Then
                loadtabname = "dj_st_crk4r"
            Else
                loadtabname = "dj_st_crk4c"
            End If


            souidstr = tb.Current.Item("zid")

        ElseIf tb.Name = "pu_pod.pu_pods" Then
            lkform = "ck_st_crk1"
            fldtab = "st_crk1"
            srtab = "st_crks1"
            loadtabname = "dj_st_crk1r"
            souidstr = tb.Current.Item("zid")
        ElseIf tb.Name = "pu_wod.pu_wods" Then
            lkform = "ck_st_crk2"
            fldtab = "st_crk2"
            srtab = "st_crks2"
            loadtabname = "dj_st_crk2r2"
            souidstr = tb.Current.Item("zid")
            cmd = New Foxtable.SQLCommand
            ' "top 1 ... order by id desc" picks the highest matching id. If it finds 57, souid1
            ' becomes "id = 57" and later serves as both LoadFilter and Filter. A Nothing result
            ' stops with a message.
            cmd.CommandText = "select top 1 id from st_vcrks2 where djname='dj_st_crk2r2' and souid=" & souidstr & " and djname='" & loadtabname & "' order by id desc"
            cmd.ConnectionName = "Appdb"
            If cmd.ExecuteScalar <> Nothing Then
                souid1 = "id = " & cmd.ExecuteScalar
            Else
                MessageBox.Show("当前业务没有执行入库，没有下游单据!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        ElseIf tb.Name = "pu_wods.pu_wody" Then
            lkform = "ck_st_crk2"
            fldtab = "st_crk2"
            srtab = "st_crks2"
            loadtabname = "dj_st_crk2c1"
            souidstr = tb.Current.Item("yid")
            cmd1 = New Foxtable.SQLCommand
            ' Same lookup in st_vcrks2, keyed on the yid value with load name dj_st_crk2c1.
            cmd1.CommandText = "select top 1 id from st_vcrks2 where souid=" & souidstr & " and djname='" & loadtabname & "' order by id desc"
            cmd1.ConnectionName = "Appdb"
            If cmd1.ExecuteScalar <> Nothing Then
                souid1 = "id = " & cmd1.ExecuteScalar
            Else
                MessageBox.Show("当前业务没有执行发料，没有下游单据!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        ElseIf tb.Name = "mc_mod.mc_mods" Then
            lkform = "ck_st_crk3"
            fldtab = "st_crk3"
            srtab = "st_crks3"
            loadtabname = "dj_st_crk3r2"
            souidstr = tb.Current.Item("zid")
            cmd2 = New Foxtable.SQLCommand
            ' Same pattern against st_vcrks3 with load name dj_st_crk3r2. The mc_mody branch below
            ' uses dj_st_crk3c1 and yid.
            cmd2.CommandText = "select top 1 id from st_vcrks3 where djname='dj_st_crk3r2' and souid=" & souidstr & " and djname='" & loadtabname & "' order by id desc"
            cmd2.ConnectionName = "Appdb"
            If cmd2.ExecuteScalar <> Nothing Then
                souid1 = "id = " & cmd2.ExecuteScalar
            Else
                MessageBox.Show("当前业务没有执行入库，没有下游单据!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

        ElseIf tb.Name = "mc_mods.mc_mody" Then
            lkform = "ck_st_crk3"
            fldtab = "st_crk3"
            srtab = "st_crks3"
            loadtabname = "dj_st_crk3c1"
            souidstr = tb.Current.Item("yid")
            cmd3 = New Foxtable.SQLCommand
            cmd3.CommandText = "select top 1 id from st_vcrks3 where souid=" & souidstr & " and djname='" & loadtabname & "' order by id desc"
            cmd3.ConnectionName = "Appdb"
            If cmd3.ExecuteScalar <> Nothing Then
                souid1 = "id = " & cmd3.ExecuteScalar
            Else
                MessageBox.Show("当前业务没有执行领料，没有下游单据!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        ElseIf tb.Name = "mc_pud.mc_puds" Then
            ' A plansx of 采购件 sends the jump to ck_pu_pod on pu_pod. Any other value goes to
            ' ck_pu_wod on pu_wod. Neither case sets soutype or souid1.
            If tb.Current.Item("plansx") = "采购件" Then
                lkform = "ck_pu_pod"
                fldtab = "pu_pod"
                srtab = "pu_pods"
            Else
                lkform = "ck_pu_wod"
                fldtab = "pu_wod"
                srtab = "pu_wods"
            End If
            souidstr = tb.Current.Item("zid")

        ElseIf tb.Name = "st_pdd.st_pdds" Then
            lkform = "ck_st_crk5"
            fldtab = "st_crk5"
            srtab = "st_crks5"
            souidstr = tb.Current.Item("zid")
            ' The three stock branches set soutype so that the detail search below matches soutype
            ' as well as souid.
            soutype = "xx_pdbusiness"
        ElseIf tb.Name = "st_dbd.st_dbds" Then
            lkform = "ck_st_crk5"
            fldtab = "st_crk5"
            srtab = "st_crks5"
            souidstr = tb.Current.Item("zid")
            soutype = "xx_dbbusiness"
        ElseIf tb.Name = "st_crksqd.st_crksqds" Then
            lkform = "ck_st_crk5"
            fldtab = "st_crk5"
            srtab = "st_crks5"
            souidstr = tb.Current.Item("zid")
            soutype = "xx_sqbusiness"
        ElseIf tb.Name = "qm_shd.qm_shds" Then
            ' A qm_shd row whose soutype is neither xx_pobusiness nor xx_wobusiness exits without
            ' a message.
            If tb.Current.Item("soutype") = "xx_pobusiness" Then
                lkform = "ck_st_crk1"
                fldtab = "st_crk1"
                srtab = "st_crks1"
                souidstr = tb.Current.Item("zid")
                soutype = "xx_pobusiness"
            ElseIf tb.Current.Item("soutype") = "xx_wobusiness" Then
                lkform = "ck_st_crk2"
                fldtab = "st_crk2"
                srtab = "st_crks2"
                souidstr = tb.Current.Item("zid")
                soutype = "xx_wobusiness"
            Else
                Exit Sub
            End If
        ElseIf tb.Name = "qm_mobjd.qm_mobjds" Then
            lkform = "ck_st_crk3"
            fldtab = "st_crk3"
            srtab = "st_crks3"
            souidstr = tb.Current.Item("zid")
            soutype = "xx_mobusiness"
        Else
            MessageBox.Show("当前界面暂时不支持联查操作!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The sy_from row is found by the translated menu name of lkform, using the LangSet config
        ' value (default "CN"). menuRow is used without a Nothing check, so sy_from must hold a row
        ' for every form named above.
        menuRow = OO_00oOO.DataTables("sy_from").Find("menuname ='" & OO_00oOO.Functions.Execute("MessFanyi", lkform, ProjectConfig.GetConfigValue("LangSet", "CN")) & "'", "", 0)

        ' Preloading works as in the upstream handler: each comma-separated runcode entry goes to
        ' Loadtab in turn, and a null runcode loads nothing.
        If menuRow.IsNull("runcode") = False Then
            fcontent = menuRow.Item("runcode")
            ' 判断所执行命令有无逗号，如有，分别执行
            If fcontent.Contains(",") Then
                For Each s As String In fcontent.Split(",")
                    OO_00oOO.Functions.Execute("Loadtab", s)

                Next
            Else  '只执行一个命令
                OO_00oOO.Functions.Execute("Loadtab", fcontent)
            End If

        End If

        ' The jump stops here if the target form is open while its header table allows editing.
        ' Preloading has already run by this point.
        If OO_00oOO.Forms(lkform).Opened AndAlso OO_00oOO.Tables(fldtab).AllowEdit Then
            MessageBox.Show("当前打开的界面有单据正在编辑,请保存后再试!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' SqlCompute counts the srtab rows matching, for example, "souid=57". Zero means nothing
        ' was produced from this row, so the form is never shown.
        If OO_00oOO.Functions.Execute("SqlCompute", srtab, "count(ID)", "souid=" & souidstr) = 0 Then
            MessageBox.Show("当前业务没有执行，没有下游单据!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If


        OO_00oOO.Forms(lkform).Show(Int32.MaxValue, Int32.MaxValue)

        ' For a string, = Nothing is also True when it is empty. Only the four SQL-lookup branches
        ' fill souid1, so every other path searches the detail table here.
        If souid1 = Nothing Then
            ' With no soutype, the search matches souid alone. qm_shd matches dhzid and qm_mobjd
            ' matches cdzid. The other branches match soutype plus souid; for example, st_dbd with
            ' id 57 searches "soutype = 'xx_dbbusiness' and souid=57".
            If soutype = Nothing Then
                detailRow = OO_00oOO.Functions.Execute("SqlFindRow", srtab, "souid=" & souidstr)

            ElseIf tb.Name = "qm_shd.qm_shds" Then
                detailRow = OO_00oOO.Functions.Execute("SqlFindRow", srtab, "soutype = '" & soutype & "' and dhzid=" & souidstr)
            ElseIf tb.Name = "qm_mobjd.qm_mobjds" Then
                detailRow = OO_00oOO.Functions.Execute("SqlFindRow", srtab, "soutype = '" & soutype & "' and cdzid=" & souidstr)
            Else
                detailRow = OO_00oOO.Functions.Execute("SqlFindRow", srtab, "soutype = '" & soutype & "' and souid=" & souidstr)
            End If

            ' detailRow is read without a Nothing check, so a search that finds no row fails here.
            ' Headers load before LoadChildren so the detail rows can be matched to them by ID.
            OO_00oOO.DataTables(fldtab).LoadFilter = "id = " & detailRow.Item("ID")
            OO_00oOO.DataTables(fldtab).Load(False)
            OO_00oOO.DataTables(fldtab).LoadChildren(srtab, "ID", "ID")
            OO_00oOO.Tables(fldtab).Filter = "id = " & detailRow.Item("ID")
        Else
            ' souid1 already holds a full condition such as "id = 57", so it is used unchanged for
            ' loading and filtering.
            OO_00oOO.DataTables(fldtab).LoadFilter = souid1
            OO_00oOO.DataTables(fldtab).Load(False)
            OO_00oOO.DataTables(fldtab).LoadChildren(srtab, "ID", "ID")
            OO_00oOO.Tables(fldtab).Filter = souid1
        End If

        ' Clicking Btn_sx takes the place of the cbupdate call in the upstream handler. It runs
        ' after the header and detail tables are loaded and filtered.
        OO_00oOO.Forms(lkform).Controls("Btn_sx").PerformClick()

        OO_00oOO.Functions.Execute("BtnQxsz", OO_00oOO.Forms(lkform))

    End Sub


    Sub ProjectMarkModifiedCells_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        ' Sets the flag from the toggle's Pressed state, then refreshes every table so their cells
        ' redraw with or without the marking of modified cells.
        OO_00oOO.MarkModifedCell = e.ToggleButton.Pressed
        Dim table As Table
        For Each table In OO_00oOO.Tables
            table.Refresh()
        Next

    End Sub
    Sub EditReplace_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Edit.Replace()
    End Sub
    Sub CellMenuFilterByMonth5_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(5)
    End Sub
    Sub TableModifyLookAndFeel_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.ModifyLookAndFeel()
    End Sub


    Sub AggregateVarPop_Click(ByVal e As Foxtable.RibbonToggleButtonEventArgs)
        OO_00oOO.RaiseSystemEvent(OO_00oOO.CurrentTable, SystemEventTypeEnum.CurrentCellChanged)
    End Sub
    Sub CellMenuFilterValues_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.Values()
    End Sub
    Sub TableRecycle_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.Recyle()
    End Sub
    Sub RowMenuMoveDown_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Row.MoveDown()
    End Sub
    Sub FilterNotEndsWith_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.NotEndsWith()
    End Sub
    Sub CellMenuFilterByMonth2_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(2)
    End Sub

    Sub FilterSameQuarter_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.SameQuarter()
    End Sub
    Sub ProjectBarCode_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.BarCode()
    End Sub
    Sub ColumnUnFreeze2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Column.UnFreeze()
    End Sub
    Sub RowLoad_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Row.Load()
    End Sub
    Sub ProjectOpenExcelTemplate_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.OpenExcelTemplate()
    End Sub
    Sub CellMenuFilterByMonth4_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.FilterByMonth(4)
    End Sub
    Sub FilterShowSameValues_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.ShowSameValues()
    End Sub
    Sub CellMenuFilterLessOrEqual_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.NotMoreThan(False)
    End Sub

    Sub TableToggleLock_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            ' Flips AllowEdit on the DataTable behind the current view, so an editable table
            ' becomes read-only and the reverse. Nothing happens without a current table.
            OO_00oOO.CurrentTable.DataTable.AllowEdit = Not OO_00oOO.CurrentTable.DataTable.AllowEdit
        End If
    End Sub
    Sub ProjectExecuteSQL_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ExecuteSQL()
    End Sub
    Sub AddDataTable_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.AddDataTable()
    End Sub
    Sub FilterByMonth6_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.FilterByMonth(6)
    End Sub
    Sub CellMenuFilterByQuarter3_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.FilterByQuarter(3)
    End Sub

    ''' <summary>
    ''' Calls Syscmd.Project.SetUKey. It has the ribbon-button signature of the other handlers but
    ''' no _Click suffix.
    ''' </summary>
    Sub AVhyPwe7RKNeO6trx(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.SetUKey()
    End Sub
    Sub TableDirectPrintSelected_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        If OO_00oOO.CurrentTable IsNot Nothing Then
            OO_00oOO.CurrentTable.DirectPrint(False, True)
        End If
    End Sub
    ''' <summary>
    ''' Hides openmate, lcywbill and lczxbill, then shows each one again based on the current table.
    ''' openmate appears when a column name contains matecode or 物料编码, and the two bill items appear
    ''' according to the table name. Because every item is reset first, nothing carries over from
    ''' the previous table.
    ''' </summary>
    Sub CellMenu_Opening(ByVal e As Foxtable.ContextMenuEventArgs)
        OO_00oOO.ContextMenus.Items("Cell").Items("lcywbill").Visible = False
        OO_00oOO.ContextMenus.Items("Cell").Items("lczxbill").Visible = False
        OO_00oOO.ContextMenus.Items("Cell").Items("openmate").Visible = False
        Dim tb As Foxtable.Table = OO_00oOO.CurrentTable
        Dim col As Col
        For Each col In tb.Cols
            ' String.Contains is ordinal and case-sensitive and is not affected by Option Compare
            ' Text, so MATECODE does not match. The tb.Name tests below use = and ignore case.
            If col.Name.Contains("matecode") Or col.Name.Contains("物料编码") Then
                OO_00oOO.ContextMenus.Items("Cell").Items("openmate").Visible = True
            End If
        Next
        ' The tables that show lczxbill are the same fourteen that CellMenuOpenDownstreamBill_Click has branches
        ' for. Keep both lists in step. The st_crk tables show only lcywbill.
        If tb.Name = "sa_sod.sa_sods" Or tb.Name = "sa_fhd.sa_fhds" Or tb.Name = "pu_pod.pu_pods" Or tb.Name = "pu_wod.pu_wods" _
                Or tb.Name = "mc_mod.mc_mods" Or tb.Name = "qm_shd.qm_shds" Or tb.Name = "qm_mobjd.qm_mobjds" Then
            OO_00oOO.ContextMenus.Items("Cell").Items("lcywbill").Visible = True
            OO_00oOO.ContextMenus.Items("Cell").Items("lczxbill").Visible = True
        ElseIf tb.Name = "sa_bjd.sa_bjds" Or tb.Name = "mc_pud.mc_puds" _
                Or tb.Name = "pu_wods.pu_wody" Or tb.Name = "mc_mods.mc_mody" Or tb.Name = "st_pdd.st_pdds" Or tb.Name = "st_dbd.st_dbds" Or tb.Name = "st_crksqd.st_crksqds" Then
            OO_00oOO.ContextMenus.Items("Cell").Items("lczxbill").Visible = True
        ElseIf tb.Name = "st_crk3.st_crks3" Or tb.Name = "st_crk4.st_crks4" Or tb.Name = "st_crk5.st_crks5" Or tb.Name = "st_crk1.st_crks1" Or tb.Name = "st_crk2.st_crks2" Then
            OO_00oOO.ContextMenus.Items("Cell").Items("lcywbill").Visible = True
        End If

    End Sub

    Sub RangeMenuRepeatFill_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        ' The same command as EditRepeatFill_Click. RangeMenu_Opening shows this context-menu item
        ' only for editable tables.
        Syscmd.Edit.RepeatFill()
    End Sub
    Sub CellMenuFilterSameQuarter_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.SameQuarter()
    End Sub
    Sub TableRename_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.Rename()
    End Sub
    Sub ProjectViewCode_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.ViewCode()
    End Sub
    Sub FilterShowRedundantValues_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.ShowRedundantValues()
    End Sub
    Sub FilterEqual2_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.Equal(False)
    End Sub
    Sub TableSetFilterTree_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        OO_00oOO.MainTable.SetFilterTree()
    End Sub
    Sub FilterByMonth1_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Filter.FilterByMonth(1)
    End Sub
    Sub TableCopy_Click(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Table.Copy()
    End Sub
    Sub CellMenuFilterLike_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.Like()
    End Sub

    Sub RowMenuDelete_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Row.Delete()
    End Sub
    Sub FilterByQuarter3_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Filter.FilterByQuarter(3)
    End Sub
    Sub CellMenuFilterDialogLess_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        ' The context-menu twin of FilterDialogLess_Click; both pass True to LessThan.
        Syscmd.Filter.LessThan(True)
    End Sub

    Sub CellMenuFilterSameMonth_Click(ByVal e As Foxtable.ContextCommandEventArgs)
        Syscmd.Filter.SameMonth()
    End Sub
    Sub CellMenuFilterFalse_Click(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Filter.FilterBoolean(False)
    End Sub
    Sub FilterSameYear_Click(ByVal e As Foxtable.RibbonButtonEventArgs)

        ' SameYear, like SameQuarter, SameMonth, SameWeek, SameDay, SameHour and SameMinute,
        ' exists in both ribbon and cell-menu form. The Opening handlers hide the Hour and Minute
        ' items for date-only columns.
        Syscmd.Filter.SameYear()
    End Sub


End Module

' Stand-in for the host program (Foxtable): its ribbon, context menus and status bar (shown as menus
' and a status strip in the main window), and its own commands (Syscmd), which this stand-in records
' by name and arguments; the row commands and the state filter act on the current table.
Imports System.Xml.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable.RibbonMenu

    ''' <summary>An item of the ribbon or of a context menu, with its children.</summary>
    Public Class RibbonItem
        Public ReadOnly Property Name As String
        Friend ReadOnly Def As XElement
        Friend ReadOnly Children As New List(Of RibbonItem)
        Friend ReadOnly Base As SWF.ToolStripItem
        Private _visible As Boolean = True

        Friend Sub New(x As XElement)
            Def = x
            Name = CStr(x.@name)
            If x.Name.LocalName = "Separator" Then
                Base = New SWF.ToolStripSeparator With {.Name = Name}
            Else
                Dim mi As New SWF.ToolStripMenuItem(CStr(If(x.@text, Name))) With {.Name = Name}
                Base = mi
                AddHandler mi.Click, Sub(s, e) If Children.Count = 0 OrElse TypeOf Me Is SplitButton Then PerformClick()
                AddHandler mi.DropDownOpening, Sub(s, e) Opening()
            End If
            For Each c In x.Elements()
                Dim child = Create(c)
                Children.Add(child)
                CType(Base, SWF.ToolStripMenuItem).DropDownItems.Add(child.Base)
            Next
        End Sub

        Friend Shared Function Create(x As XElement) As RibbonItem
            Select Case x.Name.LocalName
                Case "MenuButton" : Return New MenuButton(x)
                Case "ContextMenu" : Return New ContextMenu(x)
                Case "ToggleButton" : Return New ToggleButton(x)
                Case "CheckBox" : Return New CheckBox(x)
                Case "Separator" : Return New Separator(x)
                Case "ContextCommand" : Return New ContextCommand(x)
                Case "ContextCommandMenu" : Return New ContextCommandMenu(x)
                Case "Group" : Return New Group(x)
                Case "SplitButton" : Return New SplitButton(x)
                Case Else : Return New Button(x)
            End Select
        End Function

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Base.Visible = value
            End Set
        End Property

        Public Function Items(name As String) As RibbonItem
            Dim it = Find(name)
            If it Is Nothing Then Throw New ArgumentException("没有菜单项：" & name)
            Return it
        End Function

        ''' <summary>Looks the name up among the children, then deeper.</summary>
        Friend Function Find(name As String) As RibbonItem
            For Each c In Children
                If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            For Each c In Children
                Dim f = c.Find(name)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        ''' <summary>Runs the item's Click handler.</summary>
        Public Overridable Sub PerformClick()
            Host.Fire(Def, "Click", ClickArgs())
        End Sub

        Friend Overridable Function ClickArgs() As EventArgs
            Return New RibbonButtonEventArgs()
        End Function

        ''' <summary>Before a menu shows, its opening handler may relabel or hide items.</summary>
        Friend Overridable Sub Opening()
        End Sub
    End Class

    Public Class Button
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub
    End Class

    Public Class Separator
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub
    End Class

    Public Class Group
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub

        Friend Overrides Function ClickArgs() As EventArgs
            Return New RibbonGroupEventArgs()
        End Function
    End Class

    Public Class MenuButton
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub

        Friend Overrides Sub Opening()
            Host.Fire(Def, "Opening", New RibbonMenuButtonEventArgs(Me))
        End Sub
    End Class

    ''' <summary>A grid's context menu ("Range", "Row", "Cell").</summary>
    Public Class ContextMenu
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub

        Friend Overrides Sub Opening()
            Host.Fire(Def, "Opening", New ContextMenuEventArgs())
        End Sub
    End Class

    Public Class SplitButton
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub

        Friend Overrides Function ClickArgs() As EventArgs
            Return New RibbonSplitButtonEventArgs(Me)
        End Function
    End Class

    Public Class ToggleButton
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
            Pressed = x.@pressed = "true"
        End Sub

        Public Property Pressed As Boolean
            Get
                Return CType(Base, SWF.ToolStripMenuItem).Checked
            End Get
            Set(value As Boolean)
                CType(Base, SWF.ToolStripMenuItem).Checked = value
            End Set
        End Property

        ''' <summary>A click toggles the button, then its handler runs.</summary>
        Public Overrides Sub PerformClick()
            Pressed = Not Pressed
            MyBase.PerformClick()
        End Sub

        Friend Overrides Function ClickArgs() As EventArgs
            Return New RibbonToggleButtonEventArgs(Me)
        End Function
    End Class

    Public Class CheckBox
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
            Checked = x.@checked = "true"
        End Sub

        Public Property Checked As Boolean
            Get
                Return CType(Base, SWF.ToolStripMenuItem).Checked
            End Get
            Set(value As Boolean)
                CType(Base, SWF.ToolStripMenuItem).Checked = value
            End Set
        End Property

        Public Overrides Sub PerformClick()
            Checked = Not Checked
            MyBase.PerformClick()
        End Sub

        Friend Overrides Function ClickArgs() As EventArgs
            Return New RibbonCheckBoxEventArgs()
        End Function
    End Class

    Public Class ContextCommand
        Inherits RibbonItem

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub

        Friend Overrides Function ClickArgs() As EventArgs
            Return New ContextCommandEventArgs()
        End Function
    End Class

    Public Class ContextCommandMenu
        Inherits RibbonItem
        Private _delimiter As Boolean

        Friend Sub New(x As XElement)
            MyBase.New(x)
        End Sub

        ''' <summary>A separator line above the item.</summary>
        Public Property Delimiter As Boolean
            Get
                Return _delimiter
            End Get
            Set(value As Boolean)
                _delimiter = value
                Dim menu = Base.Owner
                If menu Is Nothing Then Return
                Dim i = menu.Items.IndexOf(Base)
                Dim line = If(i > 0, TryCast(menu.Items(i - 1), SWF.ToolStripSeparator), Nothing)
                If value AndAlso line Is Nothing AndAlso i > 0 Then
                    menu.Items.Insert(i, New SWF.ToolStripSeparator())
                ElseIf Not value AndAlso line IsNot Nothing AndAlso line.Name = "" Then
                    menu.Items.Remove(line)
                End If
            End Set
        End Property

        Friend Overrides Function ClickArgs() As EventArgs
            Return New ContextCommandEventArgs()
        End Function

        Friend Overrides Sub Opening()
            Host.Fire(Def, "Opening", New ContextCommandMenuEventArgs(Me))
        End Sub
    End Class

    ''' <summary>The main window's status bar.</summary>
    Public Class StatusBar
        Public Shared Property Message1 As String = ""
        Public Shared Property Message2 As String = ""
        Public Shared Property Message3 As String = ""
        Public Shared ReadOnly Property ProgressBar As New ProgressBarState

        ''' <summary>Shows the messages and progress in the main window.</summary>
        Public Shared Sub Refresh()
            Host.ShowStatus()
        End Sub
    End Class

    Public Class ProgressBarState
        Public Property Visible As Boolean
        Public Property Value As Integer
    End Class

End Namespace

Namespace Foxtable

    ''' <summary>The ribbon's tabs, from the project definition.</summary>
    Public Class RibbonTabCollection
        Friend ReadOnly Tabs As New List(Of RibbonMenu.RibbonItem)

        Default Public ReadOnly Property Item(name As String) As RibbonTab
            Get
                Dim t = Tabs.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If t Is Nothing Then Throw New ArgumentException("没有功能区选项卡：" & name)
                Return New RibbonTab(t)
            End Get
        End Property
    End Class

    Public Class RibbonTab
        Private ReadOnly Item As RibbonMenu.RibbonItem

        Friend Sub New(it As RibbonMenu.RibbonItem)
            Item = it
        End Sub

        Public Function Groups(name As String) As RibbonMenu.Group
            Return CType(Item.Items(name), RibbonMenu.Group)
        End Function
    End Class

    ''' <summary>The context menus of the grids ("Range", "Row", "Cell"), from the project definition.</summary>
    Public Class ContextMenuCollection
        Friend ReadOnly Menus As New List(Of RibbonMenu.RibbonItem)

        Public Function Items(name As String) As RibbonMenu.RibbonItem
            Dim m = Menus.Find(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
            If m Is Nothing Then Throw New ArgumentException("没有右键菜单：" & name)
            Return m
        End Function
    End Class

    ''' <summary>The host's own commands. Each call is recorded by name and arguments (Log, and the status bar);
    ''' the row commands and the state filter act on the current table.</summary>
    Public Class Syscmd
        Public Shared ReadOnly Property Log As New List(Of String)

        ''' <summary>
        ''' In this stub every command comes here, and the call is written to Log and to the status
        ''' bar's third message. Apart from Project.Exit, Filter.StateFilter and Row.AddNew,
        ''' AddNews, Insert and Delete, nothing else happens, whereas the host's commands carry out
        ''' the named edit, filter, sort, table change or dialog.
        ''' </summary>
        Friend Shared Sub Record(name As String, ParamArray args() As Object)
            Dim line = name & "(" & String.Join(", ", args.Select(Function(a) If(TypeOf a Is String, """" & CStr(a) & """", CStr(a)))) & ")"
            Log.Add(line)
            RibbonMenu.StatusBar.Message3 = line
            Host.ShowStatus()
        End Sub

        Public Class Project
            Public Shared Sub Backup(path As String, quiet As Boolean)
                Record("Project.Backup", path, quiet)
            End Sub
            Public Shared Sub Compact(quiet As Boolean)
                Record("Project.Compact", quiet)
            End Sub
            ''' <summary>Closes the main window, ending the program.</summary>
            Public Shared Sub [Exit](Optional ByVal restart As Boolean = False)
                Record("Project.Exit", restart)
                Host.CloseMain()
            End Sub
            Public Shared Sub BarCode()
                Record("Project.BarCode")
            End Sub
            Public Shared Sub CommandWindow()
                Record("Project.CommandWindow")
            End Sub
            Public Shared Sub DesignRibbonMenu()
                Record("Project.DesignRibbonMenu")
            End Sub
            Public Shared Sub EditMyTimers()
                Record("Project.EditMyTimers")
            End Sub
            Public Shared Sub EditTree()
                Record("Project.EditTree")
            End Sub
            Public Shared Sub ExcelVBCode()
                Record("Project.ExcelVBCode")
            End Sub
            Public Shared Sub ExecuteSQL()
                Record("Project.ExecuteSQL")
            End Sub
            Public Shared Sub ExportToExcel()
                Record("Project.ExportToExcel")
            End Sub
            Public Shared Sub FormDesigner()
                Record("Project.FormDesigner")
            End Sub
            Public Shared Sub FunctionManager()
                Record("Project.FunctionManager")
            End Sub
            Public Shared Sub Import()
                Record("Project.Import")
            End Sub
            Public Shared Sub ImportFromText()
                Record("Project.ImportFromText")
            End Sub
            Public Shared Sub ImportFromXML()
                Record("Project.ImportFromXML")
            End Sub
            Public Shared Sub Initialize()
                Record("Project.Initialize")
            End Sub
            Public Shared Sub Load()
                Record("Project.Load")
            End Sub
            Public Shared Sub ModiProjectInfo()
                Record("Project.ModiProjectInfo")
            End Sub
            Public Shared Sub ModifyOuterDataSource()
                Record("Project.ModifyOuterDataSource")
            End Sub
            Public Shared Sub ModifyProperty()
                Record("Project.ModifyProperty")
            End Sub
            Public Shared Sub NewExcelTemplate()
                Record("Project.NewExcelTemplate")
            End Sub
            Public Shared Sub NewWordTemplate()
                Record("Project.NewWordTemplate")
            End Sub
            Public Shared Sub OpenExcelTemplate()
                Record("Project.OpenExcelTemplate")
            End Sub
            Public Shared Sub OpenWordTemplate()
                Record("Project.OpenWordTemplate")
            End Sub
            Public Shared Sub PublishProject()
                Record("Project.PublishProject")
            End Sub
            Public Shared Sub QuickExport()
                Record("Project.QuickExport")
            End Sub
            Public Shared Sub QuickImport()
                Record("Project.QuickImport")
            End Sub
            Public Shared Sub Redirect()
                Record("Project.Redirect")
            End Sub
            Public Shared Sub Refrence()
                Record("Project.Refrence")
            End Sub
            Public Shared Sub SetDeviceWatcher()
                Record("Project.SetDeviceWatcher")
            End Sub
            Public Shared Sub SetFileWatcher()
                Record("Project.SetFileWatcher")
            End Sub
            Public Shared Sub SetUKey()
                Record("Project.SetUKey")
            End Sub
            Public Shared Sub SwitchUser()
                Record("Project.SwitchUser")
            End Sub
            Public Shared Sub ToAccess()
                Record("Project.ToAccess")
            End Sub
            Public Shared Sub Users()
                Record("Project.Users")
            End Sub
            Public Shared Sub VBCode()
                Record("Project.VBCode")
            End Sub
            Public Shared Sub Variable()
                Record("Project.Variable")
            End Sub
            Public Shared Sub Version()
                Record("Project.Version")
            End Sub
            Public Shared Sub ViewCode()
                Record("Project.ViewCode")
            End Sub
            Public Shared Sub ViewStructure()
                Record("Project.ViewStructure")
            End Sub
        End Class

        Public Class Column
            Public Shared Sub ChangeTextAlign(align As TextAlignEnum)
                Record("Column.ChangeTextAlign", align)
            End Sub
            Public Shared Sub AddDataColumn()
                Record("Column.AddDataColumn")
            End Sub
            Public Shared Sub AddExpressionColumn()
                Record("Column.AddExpressionColumn")
            End Sub
            Public Shared Sub DataToExp()
                Record("Column.DataToExp")
            End Sub
            Public Shared Sub Delete()
                Record("Column.Delete")
            End Sub
            Public Shared Sub EditExpression()
                Record("Column.EditExpression")
            End Sub
            Public Shared Sub ExpToData()
                Record("Column.ExpToData")
            End Sub
            Public Shared Sub Freeze()
                Record("Column.Freeze")
            End Sub
            Public Shared Sub Hide()
                Record("Column.Hide")
            End Sub
            Public Shared Sub InsertDataColumn()
                Record("Column.InsertDataColumn")
            End Sub
            Public Shared Sub InsertExpressionColumn()
                Record("Column.InsertExpressionColumn")
            End Sub
            Public Shared Sub Modify()
                Record("Column.Modify")
            End Sub
            Public Shared Sub ModifyProperty()
                Record("Column.ModifyProperty")
            End Sub
            Public Shared Sub MoveLeft()
                Record("Column.MoveLeft")
            End Sub
            Public Shared Sub MoveRight()
                Record("Column.MoveRight")
            End Sub
            Public Shared Sub UnFreeze()
                Record("Column.UnFreeze")
            End Sub
            Public Shared Sub UnHide()
                Record("Column.UnHide")
            End Sub
            Public Shared Sub Width()
                Record("Column.Width")
            End Sub
        End Class

        Public Class Edit
            Public Shared Sub ClearZero()
                Record("Edit.ClearZero")
            End Sub
            Public Shared Sub Copy()
                Record("Edit.Copy")
            End Sub
            Public Shared Sub Cut()
                Record("Edit.Cut")
            End Sub
            Public Shared Sub Delete()
                Record("Edit.Delete")
            End Sub
            Public Shared Sub Find()
                Record("Edit.Find")
            End Sub
            Public Shared Sub Paste()
                Record("Edit.Paste")
            End Sub
            Public Shared Sub Reject()
                Record("Edit.Reject")
            End Sub
            Public Shared Sub RepeatFill()
                Record("Edit.RepeatFill")
            End Sub
            Public Shared Sub Replace()
                Record("Edit.Replace")
            End Sub
            Public Shared Sub SerialFill()
                Record("Edit.SerialFill")
            End Sub
            Public Shared Sub Symbol()
                Record("Edit.Symbol")
            End Sub
        End Class

        Public Class Filter
            Public Shared Sub Equal(exclude As Boolean)
                Record("Filter.Equal", exclude)
            End Sub
            Public Shared Sub Unequal(exclude As Boolean)
                Record("Filter.Unequal", exclude)
            End Sub
            Public Shared Sub LessThan(orEqual As Boolean)
                Record("Filter.LessThan", orEqual)
            End Sub
            Public Shared Sub MoreThan(orEqual As Boolean)
                Record("Filter.MoreThan", orEqual)
            End Sub
            Public Shared Sub NotLessThan(orEqual As Boolean)
                Record("Filter.NotLessThan", orEqual)
            End Sub
            Public Shared Sub NotMoreThan(orEqual As Boolean)
                Record("Filter.NotMoreThan", orEqual)
            End Sub
            Public Shared Sub FilterBoolean(value As Boolean)
                Record("Filter.FilterBoolean", value)
            End Sub
            Public Shared Sub LockStatusFilter(locked As Boolean)
                Record("Filter.LockStatusFilter", locked)
            End Sub
            Public Shared Sub FilterByMonth(month As Integer)
                Record("Filter.FilterByMonth", month)
            End Sub
            Public Shared Sub FilterByQuarter(quarter As Integer)
                Record("Filter.FilterByQuarter", quarter)
            End Sub
            ''' <summary>Sets the current table's state filter.</summary>
            Public Shared Sub StateFilter(state As StateFilterEnum)
                ' In this stub the state filter is only recorded and set on the current table;
                ' with no current table, nothing changes.
                Record("Filter.StateFilter", state)
                If OO_00oOO.CurrentTable IsNot Nothing Then OO_00oOO.CurrentTable.StateFilter = state
            End Sub
            Public Shared Sub Advanced()
                Record("Filter.Advanced")
            End Sub
            Public Shared Sub Between()
                Record("Filter.Between")
            End Sub
            Public Shared Sub Contains()
                Record("Filter.Contains")
            End Sub
            Public Shared Sub EndsWith()
                Record("Filter.EndsWith")
            End Sub
            Public Shared Sub Expression()
                Record("Filter.Expression")
            End Sub
            Public Shared Sub HideSameValues()
                Record("Filter.HideSameValues")
            End Sub
            Public Shared Sub [Like]()
                Record("Filter.Like")
            End Sub
            Public Shared Sub NotBetween()
                Record("Filter.NotBetween")
            End Sub
            Public Shared Sub NotContains()
                Record("Filter.NotContains")
            End Sub
            Public Shared Sub NotEndsWith()
                Record("Filter.NotEndsWith")
            End Sub
            Public Shared Sub NotLike()
                Record("Filter.NotLike")
            End Sub
            Public Shared Sub NotNull()
                Record("Filter.NotNull")
            End Sub
            Public Shared Sub NotStartsWith()
                Record("Filter.NotStartsWith")
            End Sub
            Public Shared Sub Null()
                Record("Filter.Null")
            End Sub
            Public Shared Sub RelationFilter()
                Record("Filter.RelationFilter")
            End Sub
            Public Shared Sub SameDay()
                Record("Filter.SameDay")
            End Sub
            Public Shared Sub SameHour()
                Record("Filter.SameHour")
            End Sub
            Public Shared Sub SameMinute()
                Record("Filter.SameMinute")
            End Sub
            Public Shared Sub SameMonth()
                Record("Filter.SameMonth")
            End Sub
            Public Shared Sub SameQuarter()
                Record("Filter.SameQuarter")
            End Sub
            Public Shared Sub SameWeek()
                Record("Filter.SameWeek")
            End Sub
            Public Shared Sub SameYear()
                Record("Filter.SameYear")
            End Sub
            Public Shared Sub ShowRedundantValues()
                Record("Filter.ShowRedundantValues")
            End Sub
            Public Shared Sub ShowSameValues()
                Record("Filter.ShowSameValues")
            End Sub
            Public Shared Sub ShowUnqiueValues()
                Record("Filter.ShowUnqiueValues")
            End Sub
            Public Shared Sub StartsWith()
                Record("Filter.StartsWith")
            End Sub
            Public Shared Sub UnFilter()
                Record("Filter.UnFilter")
            End Sub
            Public Shared Sub Values()
                Record("Filter.Values")
            End Sub
        End Class

        Public Class Row
            ''' <summary>Adds a row to the current table.</summary>
            Public Shared Sub AddNew()
                Record("Row.AddNew")
                If OO_00oOO.CurrentTable IsNot Nothing Then OO_00oOO.CurrentTable.AddNew()
            End Sub

            ''' <summary>Adds count rows; a count below 1 asks for it.</summary>
            Public Shared Sub AddNews(count As Integer)
                Record("Row.AddNews", count)
                If count < 1 Then count = CInt(Val(Microsoft.VisualBasic.Interaction.InputBox("增加多少行？", "增加多行", "1")))
                If OO_00oOO.CurrentTable IsNot Nothing AndAlso count > 0 Then OO_00oOO.CurrentTable.AddNew(count)
            End Sub

            ''' <summary>Inserts a row before the current one (its _SortKey sorts it there).</summary>
            Public Shared Sub Insert()
                Record("Row.Insert")
                Dim t = OO_00oOO.CurrentTable
                If t Is Nothing Then Return
                Dim cur = t.Current
                Dim r = t.AddNew()
                If cur Is Nothing OrElse Not t.DataTable.DataCols.Contains("_SortKey") Then Return
                Dim i = cur.Index
                Dim before As Double = If(i > 0, CDbl(t.Rows(i - 1)("_SortKey")), CDbl(cur("_SortKey")) - 1)
                r("_SortKey") = (before + CDbl(cur("_SortKey"))) / 2
                t.Position = r.Index
            End Sub

            ''' <summary>Deletes the current row.</summary>
            Public Shared Sub Delete()
                Record("Row.Delete")
                Dim t = OO_00oOO.CurrentTable
                If t IsNot Nothing AndAlso t.Current IsNot Nothing Then
                    t.Current.Data.Base.Delete()
                    t.Refresh()
                End If
            End Sub

            ''' <summary>
            ''' From here to the end of Row, and in all of Sort and Table, this stub only records
            ''' the call and leaves the rows and tables as they were.
            ''' </summary>
            Public Shared Sub Clone()
                Record("Row.Clone")
            End Sub
            Public Shared Sub Height()
                Record("Row.Height")
            End Sub
            Public Shared Sub HideSelectedRows()
                Record("Row.HideSelectedRows")
            End Sub
            Public Shared Sub HideUnSelectedRows()
                Record("Row.HideUnSelectedRows")
            End Sub
            Public Shared Sub Load()
                Record("Row.Load")
            End Sub
            Public Shared Sub Lock()
                Record("Row.Lock")
            End Sub
            Public Shared Sub MoveDown()
                Record("Row.MoveDown")
            End Sub
            Public Shared Sub MoveUp()
                Record("Row.MoveUp")
            End Sub
            Public Shared Sub Refresh()
                Record("Row.Refresh")
            End Sub
            Public Shared Sub UnLock()
                Record("Row.UnLock")
            End Sub
        End Class

        Public Class Sort
            Public Shared Sub Ascending()
                Record("Sort.Ascending")
            End Sub
            Public Shared Sub Descending()
                Record("Sort.Descending")
            End Sub
            Public Shared Sub UnSort()
                Record("Sort.UnSort")
            End Sub
        End Class

        Public Class Table
            Public Shared Sub AddDataTable()
                Record("Table.AddDataTable")
            End Sub
            Public Shared Sub AddTemporaryTable()
                Record("Table.AddTemporaryTable")
            End Sub
            Public Shared Sub ChangeFont()
                Record("Table.ChangeFont")
            End Sub
            Public Shared Sub CodeReportManager()
                Record("Table.CodeReportManager")
            End Sub
            Public Shared Sub Copy()
                Record("Table.Copy")
            End Sub
            Public Shared Sub Delete()
                Record("Table.Delete")
            End Sub
            Public Shared Sub ExcelReportManager()
                Record("Table.ExcelReportManager")
            End Sub
            Public Shared Sub ExportToText()
                Record("Table.ExportToText")
            End Sub
            Public Shared Sub ExportToXML()
                Record("Table.ExportToXML")
            End Sub
            Public Shared Sub Load()
                Record("Table.Load")
            End Sub
            Public Shared Sub Merge()
                Record("Table.Merge")
            End Sub
            Public Shared Sub MergeFromText()
                Record("Table.MergeFromText")
            End Sub
            Public Shared Sub MergeFromXML()
                Record("Table.MergeFromXML")
            End Sub
            Public Shared Sub ModiStructure()
                Record("Table.ModiStructure")
            End Sub
            Public Shared Sub ModifyDataRelation()
                Record("Table.ModifyDataRelation")
            End Sub
            Public Shared Sub ModifyLookAndFeel()
                Record("Table.ModifyLookAndFeel")
            End Sub
            Public Shared Sub ModifyProperty()
                Record("Table.ModifyProperty")
            End Sub
            Public Shared Sub ModifyUserCellStyle()
                Record("Table.ModifyUserCellStyle")
            End Sub
            Public Shared Sub MoveLeft()
                Record("Table.MoveLeft")
            End Sub
            Public Shared Sub MoveRight()
                Record("Table.MoveRight")
            End Sub
            Public Shared Sub OuterTableManager()
                Record("Table.OuterTableManager")
            End Sub
            Public Shared Sub QueryManager()
                Record("Table.QueryManager")
            End Sub
            Public Shared Sub QuickMerge()
                Record("Table.QuickMerge")
            End Sub
            Public Shared Sub RebuildCrossTable()
                Record("Table.RebuildCrossTable")
            End Sub
            Public Shared Sub RebuildGroupTable()
                Record("Table.RebuildGroupTable")
            End Sub
            Public Shared Sub Recyle()
                Record("Table.Recyle")
            End Sub
            Public Shared Sub Rename()
                Record("Table.Rename")
            End Sub
            Public Shared Sub SaveTableView()
                Record("Table.SaveTableView")
            End Sub
            Public Shared Sub SetFunctionColumn()
                Record("Table.SetFunctionColumn")
            End Sub
            Public Shared Sub TableViewManager()
                Record("Table.TableViewManager")
            End Sub
            Public Shared Sub ToggleGrandTotal()
                Record("Table.ToggleGrandTotal")
            End Sub
            Public Shared Sub ToggleMergeMode()
                Record("Table.ToggleMergeMode")
            End Sub
            Public Shared Sub ToggleSortAndFilter()
                Record("Table.ToggleSortAndFilter")
            End Sub
            Public Shared Sub ToggleSubtotalMode()
                Record("Table.ToggleSubtotalMode")
            End Sub
            Public Shared Sub WordReportManager()
                Record("Table.WordReportManager")
            End Sub
        End Class
    End Class

End Namespace

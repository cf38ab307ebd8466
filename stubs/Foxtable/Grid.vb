' Stand-in for the host program (Foxtable): its tables, the grid views over data tables (a data
' table's main Table, or a form's Table bound to a data table or filled by SQL), shown as
' Windows Forms DataGridViews.
Imports System.Data

Namespace Foxtable

    ''' <summary>
    ''' Keeps a name-keyed list of Tables, each a grid view holding its own DataView over a data
    ''' table's base rows, with its own filter, row-state filter, optional _SortKey order, current
    ''' position, checked rows and cached Row and Col wrappers. Name lookups ignore case, and adding
    ''' a Table whose name is taken replaces the earlier one. Asking for a missing name that
    ''' contains an underscore first goes through OO_00oOO.Forms with the part before the last
    ''' underscore when Host.HasForm reports that form, then looks again, and throws if the table is
    ''' still missing. After any filter, state or data change, the position is clamped into the
    ''' view's row range, and column names starting with an underscore are left out of Cols. Setters
    ''' pass their changes on to an attached Grid; without one, the selection properties fall back
    ''' to Position.
    ''' </summary>
    Public Class TableCollection
        Implements IEnumerable(Of Table)
        Friend ReadOnly List As New List(Of Table)

        Default Public ReadOnly Property Item(name As String) As Table
            Get
                Dim t = Find(name)
                ' A form's tables exist once the form is built.
                If t Is Nothing AndAlso name.Contains("_") AndAlso Host.HasForm(name.Substring(0, name.LastIndexOf("_"c))) Then
                    Dim f = OO_00oOO.Forms(name.Substring(0, name.LastIndexOf("_"c)))
                    t = Find(name)
                End If
                If t Is Nothing Then Throw New ArgumentException("表不存在：" & name)
                Return t
            End Get
        End Property

        Friend Function Find(name As String) As Table
            Return List.Find(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Sub Add(t As Table)
            List.RemoveAll(Function(x) String.Equals(x.Name, t.Name, StringComparison.OrdinalIgnoreCase))
            List.Add(t)
        End Sub

        ''' <summary>The Tables that show a data table.</summary>
        Friend Shared Function Views(dt As DataTable) As List(Of Table)
            Return OO_00oOO.Tables.List.FindAll(Function(t) t.DataTable Is dt)
        End Function

        Friend Shared Sub Refresh(dt As DataTable)
            For Each t In Views(dt)
                t.ClampPosition()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Table) Implements IEnumerable(Of Table).GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A grid view over a data table: its own filter, position, checked rows and columns.</summary>
    Public Class Table
        Public ReadOnly Property Name As String
        Friend EventsPart As String
        Friend View As DataView
        Friend Grid As Grid
        Private _dt As DataTable
        Private _pos As Integer = -1
        Private _filter As String = ""
        Private _allowEdit As Boolean = True
        Friend ReadOnly Checked As New HashSet(Of System.Data.DataRow)
        Friend ReadOnly ColSettings As New Dictionary(Of String, Col)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly RowWrappers As New Dictionary(Of System.Data.DataRow, Row)
        Friend VisibleCols As List(Of KeyValuePair(Of String, Integer))

        Private _grandTotal As Boolean
        Private _rowHeight As Integer = 22
        Private _extendLastCol As Boolean
        Public Property ListMode As Boolean
        Public Property NeedSaveSetting As Boolean
        Public ReadOnly Property CellStyles As New CellStyleCollection
        Friend HeaderRowHeight As Integer = 24
        Private _showCheckBox As Boolean
        Private _state As StateFilterEnum = StateFilterEnum.[Default]
        ' The rows each StateFilterEnum value shows, in the enum's order.
        Private Shared ReadOnly RowStates As DataViewRowState() = {DataViewRowState.CurrentRows, DataViewRowState.Added,
            DataViewRowState.ModifiedCurrent, DataViewRowState.Unchanged, DataViewRowState.OriginalRows, DataViewRowState.ModifiedOriginal}

        Friend Sub New(name As String, dt As DataTable, eventsPart As String)
            Me.Name = name
            Me.EventsPart = eventsPart
            Bind(dt)
        End Sub

        Friend Sub Bind(dt As DataTable)
            _dt = dt
            ' Rows show in _SortKey order where the data table has it.
            View = New DataView(dt.Base, _filter, If(dt.Stored AndAlso dt.Base.Columns.Contains("_SortKey"), "_SortKey", ""), RowStates(_state))
            RowWrappers.Clear()
            Checked.Clear()
            _pos = If(View.Count > 0, 0, -1)
            If Grid IsNot Nothing Then Grid.Rebind()
        End Sub

        Public ReadOnly Property DataTable As DataTable
            Get
                Return _dt
            End Get
        End Property

        Public Property AllowEdit As Boolean
            Get
                Return _allowEdit AndAlso _dt.AllowEdit
            End Get
            Set(value As Boolean)
                _allowEdit = value
                If Grid IsNot Nothing Then Grid.ReadOnly = Not value
            End Set
        End Property

        Public Property Filter As String
            Get
                Return _filter
            End Get
            Set(value As String)
                _filter = If(value, "")
                View.RowFilter = _filter
                ClampPosition()
            End Set
        End Property

        ''' <summary>Shows only the rows in that state (added, modified, unchanged, ...); Default shows all.</summary>
        Public Property StateFilter As StateFilterEnum
            Get
                Return _state
            End Get
            Set(value As StateFilterEnum)
                _state = value
                View.RowStateFilter = RowStates(value)
                ClampPosition()
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return View.Count
            End Get
        End Property

        Friend Sub ClampPosition()
            If Grid IsNot Nothing Then Grid.Refresh()
            If _pos >= View.Count Then _pos = View.Count - 1
            If _pos < 0 AndAlso View.Count > 0 Then _pos = 0
        End Sub

        Public Property Position As Integer
            Get
                Return _pos
            End Get
            Set(value As Integer)
                If value < 0 Then value = If(View.Count > 0, 0, -1)
                If value >= View.Count Then value = View.Count - 1
                _pos = value
                If Grid IsNot Nothing Then Grid.ShowPosition(_pos)
                Host.PositionChanged(Me)
            End Set
        End Property

        Friend Function RowOf(r As System.Data.DataRow) As Row
            If r Is Nothing Then Return Nothing
            Dim w As Row = Nothing
            If Not RowWrappers.TryGetValue(r, w) Then
                w = New Row(Me, _dt.Wrap(r))
                RowWrappers(r) = w
            End If
            Return w
        End Function

        Friend Function IndexOf(r As System.Data.DataRow) As Integer
            For i = 0 To View.Count - 1
                If View(i).Row Is r Then Return i
            Next
            Return -1
        End Function

        Public ReadOnly Property Current As Row
            Get
                If _pos < 0 OrElse _pos >= View.Count Then Return Nothing
                Return RowOf(View(_pos).Row)
            End Get
        End Property

        Public ReadOnly Property Rows As RowCollection
            Get
                Return New RowCollection(Me)
            End Get
        End Property

        Public ReadOnly Property Cols As ColCollection
            Get
                Return New ColCollection(Me)
            End Get
        End Property

        Friend Function ColNames() As List(Of String)
            Return View.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).Where(Function(n) Not n.StartsWith("_")).ToList()
        End Function

        Friend Function ColOf(name As String) As Col
            Dim real = View.Table.Columns(name).ColumnName
            If Not ColSettings.ContainsKey(real) Then ColSettings(real) = New Col(Me, real)
            Return ColSettings(real)
        End Function

        ''' <summary>Fills the table from a query: the rows become a data table of their own, and the filter is cleared.</summary>
        Public Sub Fill(sql As String, connectionName As String, Optional ByVal keepSetting As Boolean = True)
            _filter = ""
            ColSettings.Clear()
            VisibleCols = Nothing
            Bind(New DataTable(Name, Db.Query(connectionName, sql), connectionName, False))
        End Sub

        Public Sub SetColVisibleWidth(spec As String)
            Dim parts = spec.Split("|"c)
            VisibleCols = New List(Of KeyValuePair(Of String, Integer))
            For i = 0 To parts.Length - 2 Step 2
                VisibleCols.Add(New KeyValuePair(Of String, Integer)(parts(i), CInt(Val(parts(i + 1)))))
            Next
            If Grid IsNot Nothing Then Grid.ApplyColumns()
        End Sub

        Public Sub SetHeaderRowHeight(h As Integer)
            HeaderRowHeight = h
            If Grid IsNot Nothing Then Grid.ApplyColumns()
        End Sub

        Public Sub AutoSizeCols(Optional ByVal mode As Integer = 0)
            If Grid IsNot Nothing Then Grid.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        End Sub

        Public Sub AutoSizeRows(Optional ByVal mode As Integer = 0)
            If Grid IsNot Nothing Then Grid.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCells)
        End Sub

        Public Property DefaultRowHeight As Integer
            Get
                Return _rowHeight
            End Get
            Set(value As Integer)
                _rowHeight = value
                If Grid IsNot Nothing Then Grid.ApplyColumns()
            End Set
        End Property

        ''' <summary>A grand total line under the rows, for the columns whose GrandTotal is on.</summary>
        Public Property GrandTotal As Boolean
            Get
                Return _grandTotal
            End Get
            Set(value As Boolean)
                _grandTotal = value
                If Grid IsNot Nothing Then Grid.ShowTotals()
            End Set
        End Property

        Public Property ExtendLastCol As Boolean
            Get
                Return _extendLastCol
            End Get
            Set(value As Boolean)
                _extendLastCol = value
                If Grid IsNot Nothing Then Grid.ApplyColumns()
            End Set
        End Property

        Public Property ShowCheckBox As Boolean
            Get
                Return _showCheckBox
            End Get
            Set(value As Boolean)
                _showCheckBox = value
                If Grid IsNot Nothing Then Grid.ApplyColumns()
            End Set
        End Property

        Public Function GetCheckedRows() As List(Of Row)
            Dim l As New List(Of Row)
            For i = 0 To View.Count - 1
                If Checked.Contains(View(i).Row) Then l.Add(RowOf(View(i).Row))
            Next
            Return l
        End Function

        Public Sub ClearCheckedRows()
            Checked.Clear()
            If Grid IsNot Nothing Then Grid.Invalidate()
        End Sub

        ''' <summary>Adds a row (the data table's DataRowAdding runs) and makes it current.</summary>
        Public Function AddNew() As Row
            Dim r = _dt.AddNew(1)
            Dim i = IndexOf(r.Base)
            If i >= 0 Then Position = i
            Return RowOf(r.Base)
        End Function

        Public Sub AddNew(count As Integer)
            For i = 1 To count
                AddNew()
            Next
        End Sub

        Public Sub Save()
            FinishEditing()
            _dt.Save()
        End Sub

        ''' <summary>Ends the edit in progress, writing an open drop-down box's value into its cell.</summary>
        Public Sub FinishEditing()
            If Grid IsNot Nothing Then
                Grid.WriteDropValue()
                Grid.EndEdit()
            End If
            For Each rv As DataRowView In View
                rv.EndEdit()
            Next
        End Sub

        Public Sub Refresh()
            ClampPosition()
        End Sub

        Friend Sub Redraw(onOff As Boolean)
            If Grid Is Nothing Then Return
            If onOff Then Grid.ResumeLayout() Else Grid.SuspendLayout()
        End Sub

        Private Function Within(filter As String) As String
            If (filter & "").Trim() = "" Then Return _filter
            If _filter.Trim() = "" Then Return filter
            Return "(" & _filter & ") AND (" & filter & ")"
        End Function

        Public Function Compute(expression As String, Optional ByVal filter As String = "") As Object
            Return View.Table.Compute(expression, Within(filter))
        End Function

        Public Function FindRow(filter As String) As Integer
            Dim hits = View.Table.Select(Within(filter))
            For i = 0 To View.Count - 1
                If hits.Contains(View(i).Row) Then Return i
            Next
            Return -1
        End Function

        ' The current selection, in the grid's terms (row and column indexes of the view).
        Public ReadOnly Property TopRow As Integer
            Get
                Return If(Grid Is Nothing, _pos, Grid.SelectionBounds.Top)
            End Get
        End Property

        Public ReadOnly Property BottomRow As Integer
            Get
                Return If(Grid Is Nothing, _pos, Grid.SelectionBounds.Bottom)
            End Get
        End Property

        Public ReadOnly Property LeftCol As Integer
            Get
                Return If(Grid Is Nothing, 0, Grid.SelectionBounds.Left)
            End Get
        End Property

        Public ReadOnly Property RightCol As Integer
            Get
                Return If(Grid Is Nothing, 0, Grid.SelectionBounds.Right)
            End Get
        End Property

        Public ReadOnly Property ColSel As Integer
            Get
                Return If(Grid Is Nothing, -1, Grid.CurrentColIndex)
            End Get
        End Property

        ''' <summary>The current cell's text.</summary>
        Public ReadOnly Property Text As String
            Get
                If Current Is Nothing OrElse ColSel < 0 Then Return ""
                Return Current(Cols(ColSel).Name) & ""
            End Get
        End Property

        ''' <summary>Count, Sum, Average, Max, Min and the statistics over the numeric cells of a range.</summary>
        Public Function Aggregate(kind As AggregateEnum, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As Double
            Dim vals As New List(Of Double)
            For r = Math.Min(r1, r2) To Math.Max(r1, r2)
                For c = Math.Min(c1, c2) To Math.Max(c1, c2)
                    If r < 0 OrElse r >= Count OrElse c < 0 OrElse c >= Cols.Count Then Continue For
                    Dim v = View(r)(Cols(c).Name)
                    If v IsNot DBNull.Value AndAlso IsNumeric(v) AndAlso Not TypeOf v Is String Then vals.Add(CDbl(v))
                Next
            Next
            If vals.Count = 0 Then Return 0
            Dim avg = vals.Average()
            Dim ss = vals.Sum(Function(x) (x - avg) ^ 2)
            Select Case kind
                Case AggregateEnum.Count : Return vals.Count
                Case AggregateEnum.Sum : Return vals.Sum()
                Case AggregateEnum.Average : Return avg
                Case AggregateEnum.Max : Return vals.Max()
                Case AggregateEnum.Min : Return vals.Min()
                Case AggregateEnum.Std : Return If(vals.Count > 1, Math.Sqrt(ss / (vals.Count - 1)), 0)
                Case AggregateEnum.StdPop : Return Math.Sqrt(ss / vals.Count)
                Case AggregateEnum.Var : Return If(vals.Count > 1, ss / (vals.Count - 1), 0)
                Case Else : Return ss / vals.Count
            End Select
        End Function

        ' Host operations this stand-in does not perform: each call is recorded like a Syscmd command.
        Public Sub Print(Optional ByVal preview As Boolean = False, Optional ByVal selected As Boolean = False)
            Syscmd.Record("Table.Print", Name, preview, selected)
        End Sub

        Public Sub DirectPrint(Optional ByVal preview As Boolean = False, Optional ByVal selected As Boolean = False)
            Syscmd.Record("Table.DirectPrint", Name, preview, selected)
        End Sub

        Public Sub PrintSetting()
            Syscmd.Record("Table.PrintSetting", Name)
        End Sub

        Public Sub BuildChart()
            Syscmd.Record("Table.BuildChart", Name)
        End Sub

        Public Sub SetLoadTree()
            Syscmd.Record("Table.SetLoadTree", Name)
        End Sub

        Public Sub OpenLoadTree()
            Syscmd.Record("Table.OpenLoadTree", Name)
        End Sub

        Public Sub SetFilterTree()
            Syscmd.Record("Table.SetFilterTree", Name)
        End Sub

        Public Sub OpenFilterTree()
            Syscmd.Record("Table.OpenFilterTree", Name)
        End Sub
    End Class

    Public Class CellStyleCollection
        Public ReadOnly Property Normal As New CellStyle
    End Class

    Public Class CellStyle
        Public Property WordWrap As Boolean
    End Class

    Public Class RowCollection
        Implements IEnumerable(Of Row)
        Private ReadOnly Table As Table

        Friend Sub New(t As Table)
            Table = t
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Row
            Get
                Return Table.RowOf(Table.View(index).Row)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Table.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
            Return Enumerable.Range(0, Table.Count).Select(Function(i) Item(i)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ColCollection
        Implements IEnumerable(Of Col)
        Private ReadOnly Table As Table

        Friend Sub New(t As Table)
            Table = t
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Col
            Get
                Return Table.ColOf(Table.ColNames()(index))
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Col
            Get
                Return Table.ColOf(name)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Table.ColNames().Count
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Table.ColNames().Exists(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Col) Implements IEnumerable(Of Col).GetEnumerator
            Return Table.ColNames().Select(Function(n) Table.ColOf(n)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A row as a Table shows it.</summary>
    Public Class Row
        Public ReadOnly Property Table As Table
        Friend ReadOnly Data As DataRow

        Friend Sub New(t As Table, r As DataRow)
            Table = t
            Data = r
        End Sub

        Default Public Property Item(col As String) As Object
            Get
                Return Data(col)
            End Get
            Set(value As Object)
                Data(col) = value
            End Set
        End Property

        Public Function IsNull(col As String) As Boolean
            Return Data.IsNull(col)
        End Function

        Public Function IsNull(col As Integer) As Boolean
            Return Data.IsNull(Table.Cols(col).Name)
        End Function

        Public ReadOnly Property DataRow As DataRow
            Get
                Return Data
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Table.IndexOf(Data.Base)
            End Get
        End Property

        Public Sub Save()
            Table.FinishEditing()
            Data.Save()
        End Sub
    End Class

    ''' <summary>A column as a Table shows it.</summary>
    Public Class Col
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Name As String
        Public Property ComboList As String
        Public Property DropForm As String
        Private _grandTotal As Boolean

        Friend Sub New(t As Table, name As String)
            Table = t
            Me.Name = name
        End Sub

        Public Property GrandTotal As Boolean
            Get
                Return _grandTotal
            End Get
            Set(value As Boolean)
                _grandTotal = value
                If Table.Grid IsNot Nothing Then Table.Grid.Invalidate()
            End Set
        End Property

        Friend ReadOnly Property DataType As Type
            Get
                Return Table.View.Table.Columns(Name).DataType
            End Get
        End Property

        Public ReadOnly Property IsDate As Boolean
            Get
                Return DataType Is GetType(Date)
            End Get
        End Property

        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return DataType Is GetType(Double) OrElse DataType Is GetType(Integer) OrElse DataType Is GetType(Long) OrElse DataType Is GetType(Decimal)
            End Get
        End Property

        Public ReadOnly Property IsString As Boolean
            Get
                Return DataType Is GetType(String)
            End Get
        End Property

        Public ReadOnly Property IsBoolean As Boolean
            Get
                Return DataType Is GetType(Boolean)
            End Get
        End Property

        Public ReadOnly Property DataCol As DataCol
            Get
                Return Table.DataTable.DataCols(Name)
            End Get
        End Property

        ''' <summary>True while this column's drop-down form is open.</summary>
        Public ReadOnly Property DroppedDown As Boolean
            Get
                Return Table.Grid IsNot Nothing AndAlso Table.Grid.DropDownCol Is Me
            End Get
        End Property

        Public Sub OpenDropDown()
            If Table.Grid IsNot Nothing Then Table.Grid.OpenDropDown(Me)
        End Sub
    End Class

End Namespace

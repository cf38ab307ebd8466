' Stand-in for the host program (Foxtable): its data layer. The data source (ozdb) is an SQLite file
' through Mono.Data.Sqlite, standing in for the Access/Jet engine; the parts' Access SQL is sent as
' written, with #date# literals turned into SQLite's date text.
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Foxtable

    ''' <summary>The open data sources by name, and the SQL dialect bridge.</summary>
    Friend Class Db
        Private Shared ReadOnly Open As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
        Friend Const DateText As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>Jet and SQLite connection strings both name the file with Data Source=.</summary>
        Friend Shared Function FileOf(connStr As String) As String
            Dim m = Regex.Match(connStr & "", "Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value.Trim(), connStr)
        End Function

        Friend Shared Function Connect(file As String, mustExist As Boolean) As SqliteConnection
            Dim c As New SqliteConnection("Data Source=" & file & ";FailIfMissing=" & mustExist)
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "SELECT count(*) FROM sqlite_master"
                cmd.ExecuteScalar()
            End Using
            Return c
        End Function

        Friend Shared Sub Register(name As String, c As SqliteConnection)
            If Open.ContainsKey(name) Then Open(name).Dispose()
            Open(name) = c
        End Sub

        Friend Shared Sub CloseAll()
            For Each c In Open.Values
                c.Dispose()
            Next
            Open.Clear()
        End Sub

        Friend Shared Function Conn(name As String) As SqliteConnection
            If name Is Nothing OrElse Not Open.ContainsKey(name) Then Throw New InvalidOperationException("数据源不存在：" & name)
            Return Open(name)
        End Function

        ''' <summary>Access date literals (#12/15/2026#) become SQLite date text; the rest is sent as written.</summary>
        Friend Shared Function Translate(sql As String) As String
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            Dim inStr As Boolean = False
            While i < sql.Length
                Dim ch = sql(i)
                If ch = "'"c Then
                    inStr = Not inStr
                ElseIf ch = "#"c AndAlso Not inStr Then
                    Dim j = sql.IndexOf("#"c, i + 1)
                    Dim d As Date
                    If j > i AndAlso ParseDate(sql.Substring(i + 1, j - i - 1), d) Then
                        sb.Append("'" & d.ToString(DateText, CultureInfo.InvariantCulture) & "'")
                        i = j + 1
                        Continue While
                    End If
                End If
                sb.Append(ch)
                i += 1
            End While
            Return sb.ToString()
        End Function

        Friend Shared Function ParseDate(s As String, ByRef d As Date) As Boolean
            s = s.Trim()
            Return Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse
                   Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
        End Function

        Friend Shared Function Command(source As String, sql As String, ParamArray values() As Object) As SqliteCommand
            Dim cmd = Conn(source).CreateCommand()
            cmd.CommandText = Translate(sql)
            For i = 0 To values.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, ToDb(values(i))))
            Next
            Return cmd
        End Function

        Friend Shared Function ToDb(v As Object) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If TypeOf v Is Date Then Return CDate(v).ToString(DateText, CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Return v
        End Function

        Friend Shared Function TypeOfDecl(decl As String) As Type
            decl = (decl & "").ToUpperInvariant()
            If decl.Contains("INT") Then Return GetType(Integer)
            If decl.Contains("DATE") OrElse decl.Contains("TIME") Then Return GetType(Date)
            If decl.Contains("BOOL") OrElse decl = "BIT" OrElse decl.Contains("YESNO") Then Return GetType(Boolean)
            If decl.Contains("REAL") OrElse decl.Contains("DOUB") OrElse decl.Contains("FLOA") OrElse decl.Contains("NUM") OrElse
               decl.Contains("DEC") OrElse decl.Contains("MONEY") OrElse decl.Contains("CURRENCY") Then Return GetType(Double)
            If decl = "" Then Return Nothing
            Return GetType(String)
        End Function

        ''' <summary>Runs a query into a new System.Data.DataTable, typed by the columns' declared types.</summary>
        Friend Shared Function Query(source As String, sql As String, ParamArray values() As Object) As System.Data.DataTable
            Dim t As New System.Data.DataTable
            Dim raw As New List(Of Object())
            Dim types() As Type
            Using cmd = Command(source, sql, values), rd = cmd.ExecuteReader()
                ReDim types(rd.FieldCount - 1)
                For i = 0 To rd.FieldCount - 1
                    Dim name = rd.GetName(i)
                    Dim n = 1
                    While t.Columns.Contains(name)
                        n += 1 : name = rd.GetName(i) & n
                    End While
                    types(i) = TypeOfDecl(rd.GetDataTypeName(i))
                    t.Columns.Add(name)
                Next
                While rd.Read()
                    Dim vals(rd.FieldCount - 1) As Object
                    For i = 0 To rd.FieldCount - 1
                        Try
                            vals(i) = rd.GetValue(i)
                        Catch
                            vals(i) = rd.GetString(i)
                        End Try
                    Next
                    raw.Add(vals)
                End While
                ' Computed columns carry no declared type: numbers become Double, the rest text.
                For i = 0 To types.Length - 1
                    If types(i) Is Nothing Then
                        types(i) = GetType(String)
                        Dim numeric As Boolean = False
                        For Each vals In raw
                            If vals(i) Is DBNull.Value Then Continue For
                            numeric = TypeOf vals(i) Is Long OrElse TypeOf vals(i) Is Double OrElse TypeOf vals(i) Is Integer
                            If Not numeric Then Exit For
                        Next
                        If numeric Then types(i) = GetType(Double)
                    End If
                    t.Columns(i).DataType = types(i)
                Next
            End Using
            t.BeginLoadData()
            For Each vals In raw
                For i = 0 To vals.Length - 1
                    vals(i) = Conv(vals(i), types(i))
                Next
                t.Rows.Add(vals)
            Next
            t.EndLoadData()
            t.AcceptChanges()
            Return t
        End Function

        Friend Shared Function Conv(v As Object, tp As Type) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If tp.IsInstanceOfType(v) Then Return v
            If TypeOf v Is String AndAlso CStr(v).Trim() = "" AndAlso tp IsNot GetType(String) Then Return DBNull.Value
            If tp Is GetType(Date) Then
                Dim d As Date
                If TypeOf v Is String AndAlso ParseDate(CStr(v), d) Then Return d
                Return CDate(v)
            End If
            If tp Is GetType(Boolean) AndAlso TypeOf v Is String Then
                Dim s = CStr(v).Trim()
                Return s = "1" OrElse String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) OrElse s = "是"
            End If
            If tp Is GetType(String) AndAlso TypeOf v Is Date Then Return CDate(v).ToString(DateText, CultureInfo.InvariantCulture)
            Return Convert.ChangeType(v, tp, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The values a row shows: a deleted row (the Original state filter shows it) its original ones.</summary>
        Friend Shared Function Shown(r As System.Data.DataRow) As DataRowVersion
            Return If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        End Function

        ''' <summary>A null number reads as 0, a null text as "", a null yes/no as False, a null date as Nothing.</summary>
        Friend Shared Function Read(r As System.Data.DataRow, col As String) As Object
            Dim v = r(col, Shown(r))
            If v IsNot DBNull.Value Then Return v
            Dim tp = r.Table.Columns(col).DataType
            If tp Is GetType(String) Then Return ""
            If tp Is GetType(Boolean) Then Return False
            If tp Is GetType(Date) Then Return Nothing
            Return Convert.ChangeType(0, tp)
        End Function

        ''' <summary>Nothing or an empty text clears the cell; other values take the column's type.</summary>
        Friend Shared Sub Write(r As System.Data.DataRow, col As String, value As Object)
            r(col) = Conv(value, r.Table.Columns(col).DataType)
        End Sub

        Friend Shared Function Where(filter As String) As String
            If filter Is Nothing OrElse filter.Trim() = "" Then Return ""
            Return " WHERE " & filter
        End Function

        Friend Shared Function OrderBy(sort As String) As String
            If sort Is Nothing OrElse sort.Trim() = "" Then Return ""
            Return " ORDER BY " & sort
        End Function
    End Class

    ''' <summary>The host's SQL command: ConnectionName names a data source.</summary>
    Public Class SQLCommand
        Public Property CommandText As String
        Public Property ConnectionName As String

        Public Function ExecuteScalar() As Object
            Using cmd = Db.Command(ConnectionName, CommandText)
                Dim v = cmd.ExecuteScalar()
                If v Is DBNull.Value Then Return Nothing
                Return v
            End Using
        End Function

        ''' <summary>The query's rows as a data table of their own, not listed in DataTables.</summary>
        Public Function ExecuteReader(Optional ByVal keepOpen As Boolean = False) As DataTable
            ' keepOpen is ignored. The table is built as not stored, so its Save only accepts the
            ' changes in memory and writes nothing, whereas in Foxtable ExecuteReader(True)
            ' returns a table whose edits can be saved back to the data source.
            Return New DataTable("", Db.Query(ConnectionName, CommandText), ConnectionName, False)
        End Function
    End Class

    Public Class ConnectionCollection
        ''' <summary>True when the string names a file that opens as a database; a missing file is not made.</summary>
        Public Function TryConnect(connStr As String, ByRef err As String) As Boolean
            Try
                Db.Connect(Db.FileOf(connStr), True).Dispose()
                err = ""
                Return True
            Catch ex As Exception
                err = ex.Message
                Return False
            End Try
        End Function
    End Class

    Public Class DataTableCollection
        Implements IEnumerable(Of DataTable)
        Friend ReadOnly List As New List(Of DataTable)

        Default Public ReadOnly Property Item(name As String) As DataTable
            Get
                For Each t In List
                    If String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) Then Return t
                Next
                Throw New ArgumentException("数据表不存在：" & name)
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return List.Exists(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DataTable) Implements IEnumerable(Of DataTable).GetEnumerator
            Return List.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    ''' <summary>A data table: the rows of one database table (or of a query), held in a System.Data.DataTable.</summary>
    Public Class DataTable
        Public ReadOnly Property Name As String
        Public Property LoadFilter As String = ""
        Public Property AllowEdit As Boolean = True
        Friend ReadOnly Base As System.Data.DataTable
        Friend ReadOnly Source As String
        Friend ReadOnly Stored As Boolean
        Friend EventsPart As String
        Friend ReadOnly UserStyles As New Dictionary(Of String, Tuple(Of Color, Color))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Wrappers As New Dictionary(Of System.Data.DataRow, DataRow)
        Private ReadOnly OldValues As New Dictionary(Of Tuple(Of System.Data.DataRow, DataColumn), Object)
        Private _cols As DataColCollection
        Friend Quiet As Integer
        Private TempId As Integer

        Friend Sub New(name As String, base As System.Data.DataTable, source As String, stored As Boolean)
            Me.Name = name
            Me.Base = base
            Me.Source = source
            Me.Stored = stored
            AddHandler base.ColumnChanging, AddressOf OnColumnChanging
            AddHandler base.ColumnChanged, AddressOf OnColumnChanged
            AddHandler base.TableNewRow, AddressOf OnNewRow
        End Sub

        ''' <summary>A data table of the data source, loaded with its LoadFilter.</summary>
        Friend Shared Function Open(name As String, source As String, eventsPart As String) As DataTable
            Dim t As New DataTable(name, Db.Query(source, "SELECT * FROM [" & name & "] WHERE 1=2"), source, True)
            t.EventsPart = eventsPart
            t.Load()
            Return t
        End Function

        Public ReadOnly Property DataCols As DataColCollection
            Get
                If _cols Is Nothing Then _cols = New DataColCollection(Me)
                Return _cols
            End Get
        End Property

        Public ReadOnly Property DataRows As List(Of DataRow)
            Get
                Dim l As New List(Of DataRow)
                For Each r As System.Data.DataRow In Base.Rows
                    If r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached Then l.Add(Wrap(r))
                Next
                Return l
            End Get
        End Property

        Friend Function Wrap(r As System.Data.DataRow) As DataRow
            If r Is Nothing Then Return Nothing
            Dim w As DataRow = Nothing
            If Not Wrappers.TryGetValue(r, w) Then
                w = New DataRow(Me, r)
                Wrappers(r) = w
            End If
            Return w
        End Function

        ''' <summary>Reloads the rows from the data source with LoadFilter; unsaved changes are dropped.</summary>
        Public Sub Load(Optional ByVal keepPosition As Boolean = False)
            If Not Stored Then Return
            Dim fresh = Db.Query(Source, "SELECT * FROM [" & Name & "]" & Db.Where(LoadFilter))
            Quiet += 1
            Try
                ' Row by row, so the grids showing the table follow each change; their add-row line is
                ' put back afterwards.
                Dim adding = Tables.Views(Me).Where(Function(t) t.Grid IsNot Nothing AndAlso t.Grid.AllowUserToAddRows).Select(Function(t) t.Grid).ToList()
                For Each g In adding
                    g.AllowUserToAddRows = False
                Next
                For i = Base.Rows.Count - 1 To 0 Step -1
                    Base.Rows.RemoveAt(i)
                Next
                Wrappers.Clear()
                For Each r As System.Data.DataRow In fresh.Rows
                    Dim nr = Base.NewRow()
                    For Each c As DataColumn In fresh.Columns
                        nr(c.ColumnName) = Db.Conv(r(c), Base.Columns(c.ColumnName).DataType)
                    Next
                    If Base.Columns.Contains("_SortKey") AndAlso nr("_SortKey") Is DBNull.Value Then nr("_SortKey") = nr("_Identify")
                    Base.Rows.Add(nr)
                Next
                Base.AcceptChanges()
                For Each g In adding
                    g.AllowUserToAddRows = True
                Next
            Finally
                Quiet -= 1
            End Try
            Tables.Refresh(Me)
        End Sub

        Public Sub LoadChildren(table As String, col1 As String, col2 As String)
            ' Only the call is recorded and no rows are loaded, whereas Foxtable's LoadChildren
            ' loads the child table's rows that match this table's loaded rows.
            Syscmd.Record("DataTable.LoadChildren", Name, table, col1, col2)
        End Sub

        ''' <summary>Writes added, changed and deleted rows back to the data source.</summary>
        Public Sub Save()
            For Each r As System.Data.DataRow In Base.Rows.Cast(Of System.Data.DataRow).ToList()
                SaveRow(r)
            Next
        End Sub

        Friend Sub SaveRow(r As System.Data.DataRow)
            If r.RowState = DataRowState.Unchanged OrElse r.RowState = DataRowState.Detached Then Return
            If Not Stored Then
                r.AcceptChanges()
                Return
            End If
            If r.HasVersion(DataRowVersion.Proposed) Then r.EndEdit()
            Select Case r.RowState
                Case DataRowState.Added
                    ' The database gives the row its _Identify.
                    Dim names As New List(Of String), vals As New List(Of Object)
                    For Each c As DataColumn In Base.Columns
                        If r(c) IsNot DBNull.Value AndAlso c.ColumnName <> "_Identify" Then names.Add("[" & c.ColumnName & "]") : vals.Add(r(c))
                    Next
                    Dim ps = Enumerable.Range(0, vals.Count).Select(Function(i) "@p" & i)
                    Using cmd = Db.Command(Source, "INSERT INTO [" & Name & "] (" & String.Join(",", names) & ") VALUES (" & String.Join(",", ps) & ")", vals.ToArray())
                        cmd.ExecuteNonQuery()
                    End Using
                    If Base.Columns.Contains("_Identify") Then
                        Using cmd = Db.Command(Source, "SELECT last_insert_rowid()")
                            Quiet += 1
                            r("_Identify") = CInt(cmd.ExecuteScalar())
                            Quiet -= 1
                        End Using
                    End If
                Case DataRowState.Modified
                    Dim sets As New List(Of String), vals As New List(Of Object)
                    For Each c As DataColumn In Base.Columns
                        If Not Object.Equals(r(c, DataRowVersion.Original), r(c)) Then
                            sets.Add("[" & c.ColumnName & "]=@p" & vals.Count) : vals.Add(r(c))
                        End If
                    Next
                    If sets.Count > 0 Then
                        vals.Add(r("_Identify", DataRowVersion.Original))
                        Using cmd = Db.Command(Source, "UPDATE [" & Name & "] SET " & String.Join(",", sets) & " WHERE [_Identify]=@p" & (vals.Count - 1), vals.ToArray())
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Case DataRowState.Deleted
                    Using cmd = Db.Command(Source, "DELETE FROM [" & Name & "] WHERE [_Identify]=@p0", r("_Identify", DataRowVersion.Original))
                        cmd.ExecuteNonQuery()
                    End Using
            End Select
            r.AcceptChanges()
        End Sub

        Public Sub RejectChanges()
            Base.RejectChanges()
            Tables.Refresh(Me)
        End Sub

        ''' <summary>Adds count rows (DataRowAdding runs for each) and returns the last.</summary>
        Public Function AddNew(Optional ByVal count As Integer = 1) As DataRow
            Dim last As System.Data.DataRow = Nothing
            For i = 1 To Math.Max(1, count)
                last = Base.NewRow()
                Base.Rows.Add(last)
            Next
            Tables.Refresh(Me)
            Return Wrap(last)
        End Function

        ''' <summary>A new row gets a temporary _Identify below zero until it is saved, and the next _SortKey;
        ''' then DataRowAdding runs.</summary>
        Private Sub OnNewRow(sender As Object, e As DataTableNewRowEventArgs)
            If Quiet > 0 Then Return
            If Base.Columns.Contains("_Identify") Then
                TempId -= 1
                e.Row("_Identify") = TempId
            End If
            If Base.Columns.Contains("_SortKey") Then e.Row("_SortKey") = NextSortKey()
            Quiet += 1
            Try
                Host.Raise(EventsPart, "DataRowAdding", New DataRowEventArgs(Me, Wrap(e.Row)))
            Finally
                Quiet -= 1
            End Try
        End Sub

        Private Function NextSortKey() As Double
            Dim k As Double = 0
            If Stored Then
                Using cmd = Db.Command(Source, "SELECT max([_SortKey]) FROM [" & Name & "]")
                    Dim v = cmd.ExecuteScalar()
                    If v IsNot DBNull.Value AndAlso v IsNot Nothing Then k = CDbl(v)
                End Using
            End If
            For Each r As System.Data.DataRow In Base.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                Dim v = r("_SortKey")
                If v IsNot DBNull.Value AndAlso CDbl(v) > k Then k = CDbl(v)
            Next
            Return Math.Floor(k) + 1
        End Function

        Private Sub OnColumnChanging(sender As Object, e As DataColumnChangeEventArgs)
            OldValues(Tuple.Create(e.Row, e.Column)) = e.Row(e.Column)
        End Sub

        ''' <summary>DataColChanged runs after a value really changes, whoever changed it.</summary>
        Private Sub OnColumnChanged(sender As Object, e As DataColumnChangeEventArgs)
            Dim key = Tuple.Create(e.Row, e.Column), old As Object = Nothing
            OldValues.TryGetValue(key, old)
            OldValues.Remove(key)
            If Quiet > 0 OrElse Object.Equals(old, e.Row(e.Column)) Then Return
            RaiseColChanged(Wrap(e.Row), e.Column.ColumnName)
            Host.CellTextChanged()
        End Sub

        Friend Sub RaiseColChanged(r As DataRow, col As String)
            Dim v = r.Base(col)
            Host.Raise(EventsPart, "DataColChanged", New DataColEventArgs(Me, r, DataCols(col), If(v Is DBNull.Value, Nothing, v)))
        End Sub

        Public Function [Select](filter As String) As List(Of DataRow)
            Return [Select](filter, "")
        End Function

        Public Function [Select](filter As String, sort As String) As List(Of DataRow)
            Return Base.Select(filter, sort).Select(Function(r) Wrap(r)).ToList()
        End Function

        Public Function Find(filter As String, Optional ByVal sort As String = "", Optional ByVal index As Integer = 0) As DataRow
            Dim l = [Select](filter, sort)
            Return If(index >= 0 AndAlso index < l.Count, l(index), Nothing)
        End Function

        Public Function Compute(expression As String, Optional ByVal filter As String = "") As Object
            Return Base.Compute(expression, filter)
        End Function

        ''' <summary>Rows read straight from the data source, apart from the loaded ones.</summary>
        Private Function SQLRows(cols As String, filter As String, sort As String) As System.Data.DataTable
            If (cols & "").Trim() = "" Then cols = "*"
            Return Db.Query(Source, "SELECT " & cols & " FROM [" & Name & "]" & Db.Where(filter) & Db.OrderBy(sort))
        End Function

        Public Function SQLFind(filter As String, Optional ByVal sort As String = "", Optional ByVal index As Integer = 0) As DataRow
            Dim t = SQLRows("*", filter, sort)
            If index < 0 OrElse index >= t.Rows.Count Then Return Nothing
            Return New DataTable(Name, t, Source, False).Wrap(t.Rows(index))
        End Function

        Public Function SQLSelect(filter As String, Optional ByVal sort As String = "", Optional ByVal cols As String = "") As List(Of DataRow)
            Dim t = New DataTable(Name, SQLRows(cols, filter, sort), Source, False)
            Return t.DataRows
        End Function

        Public Function SQLGetValues(col As String, Optional ByVal filter As String = "", Optional ByVal sort As String = "") As List(Of String)
            If (sort & "").Trim() = "" Then sort = "[" & col & "]"
            Dim t = SQLRows("DISTINCT [" & col & "]", filter & If((filter & "").Trim() = "", "", " AND ") & "[" & col & "] IS NOT NULL", sort)
            Return t.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(Db.Conv(r(0), GetType(String)))).ToList()
        End Function

        Public Function SQLGetComboListString(col As String, Optional ByVal filter As String = "", Optional ByVal sort As String = "") As String
            Return String.Join("|", SQLGetValues(col, filter, sort).Where(Function(s) s <> ""))
        End Function

        Public Sub SQLDeleteFor(filter As String)
            Using cmd = Db.Command(Source, "DELETE FROM [" & Name & "]" & Db.Where(filter))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Deletes the loaded rows that match; Save writes the deletions.</summary>
        Public Sub DeleteFor(filter As String)
            For Each r In Base.Select(filter)
                r.Delete()
            Next
            Tables.Refresh(Me)
        End Sub

        ''' <summary>Takes the matching rows out of memory only.</summary>
        Public Sub RemoveFor(filter As String)
            For Each r In Base.Select(filter)
                Wrappers.Remove(r)
                Base.Rows.Remove(r)
            Next
            Tables.Refresh(Me)
        End Sub

        Public Sub AddUserStyle(name As String, backColor As Color, foreColor As Color)
            UserStyles(name) = Tuple.Create(backColor, foreColor)
        End Sub

        Public Sub StopRedraw()
            For Each t In Tables.Views(Me)
                t.Redraw(False)
            Next
        End Sub

        Public Sub ResumeRedraw()
            For Each t In Tables.Views(Me)
                t.Redraw(True)
            Next
        End Sub
    End Class

    ''' <summary>One row of a data table. A null number reads as 0, a null text as "", a null date as Nothing.</summary>
    Public Class DataRow
        Public ReadOnly Property DataTable As DataTable
        Friend ReadOnly Base As System.Data.DataRow

        Friend Sub New(t As DataTable, r As System.Data.DataRow)
            DataTable = t
            Base = r
        End Sub

        Default Public Property Item(col As String) As Object
            Get
                Return Db.Read(Base, col)
            End Get
            Set(value As Object)
                Db.Write(Base, col, value)
            End Set
        End Property

        Public Function IsNull(col As String) As Boolean
            Return Base(col, Db.Shown(Base)) Is DBNull.Value
        End Function

        Public Sub Save()
            DataTable.SaveRow(Base)
        End Sub
    End Class

    Public Class DataColCollection
        Implements IEnumerable(Of DataCol)
        Private ReadOnly Table As DataTable
        Private ReadOnly Cols As New Dictionary(Of String, DataCol)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(t As DataTable)
            Table = t
        End Sub

        Public Function Contains(name As String) As Boolean
            Return Table.Base.Columns.Contains(name)
        End Function

        Default Public ReadOnly Property Item(name As String) As DataCol
            Get
                If Not Contains(name) Then Throw New ArgumentException("列不存在：" & name)
                Dim real = Table.Base.Columns(name).ColumnName
                If Not Cols.ContainsKey(real) Then Cols(real) = New DataCol(Table, real)
                Return Cols(real)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Table.Base.Columns.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of DataCol) Implements IEnumerable(Of DataCol).GetEnumerator
            Return Table.Base.Columns.Cast(Of DataColumn).Select(Function(c) Item(c.ColumnName)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DataCol
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property Name As String
        Public Property DefaultFolder As String
        Public Property AllowEdit As Boolean = True
        Public Property DateTimeFormat As DateTimeFormatEnum = DateTimeFormatEnum.[Date]

        Friend Sub New(t As DataTable, name As String)
            DataTable = t
            Me.Name = name
        End Sub

        Friend ReadOnly Property DataType As Type
            Get
                Return DataTable.Base.Columns(Name).DataType
            End Get
        End Property

        ''' <summary>Raises DataColChanged for each loaded row of this column.</summary>
        Public Sub RaiseDataColChanged()
            For Each r In DataTable.DataRows
                DataTable.RaiseColChanged(r, Name)
            Next
        End Sub
    End Class

End Namespace

' Stand-in for the host program (Foxtable): its forms. A form is built from the project definition
' (project/project.xml) over real Windows Forms controls; each event named there runs the part's
' handler (part.method).
Imports System.Xml.Linq
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    Public Class Form
        Public ReadOnly Property Name As String
        Friend ReadOnly Def As XElement
        Friend ReadOnly Window As SWF.Form
        Private ReadOnly Ctls As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly StripMap As New Dictionary(Of String, Strip)(StringComparer.OrdinalIgnoreCase)
        Private _opened As Boolean
        Private _loading As Boolean
        Public Property DropDownBox As DropDownBox
        Public Property DropTable As Table

        Friend Sub New(def As XElement)
            Me.Def = def
            Name = CStr(def.@name)
            Window = New SWF.Form With {.Text = If(def.@text, Name), .Name = Name,
                .Width = CInt(If(def.@width, "800")), .Height = CInt(If(def.@height, "600")),
                .StartPosition = SWF.FormStartPosition.CenterScreen}
            AddHandler Window.FormClosing, Sub(s, e)
                                               If e.CloseReason = SWF.CloseReason.UserClosing Then
                                                   e.Cancel = True
                                                   Close()
                                               End If
                                           End Sub
            ' Controls are added in reverse so that docked ones keep their written order.
            For Each c In def.Elements().Reverse()
                Build(c, Window)
            Next
            Host.Bind(Def, "SizeChanged", Sub(h) AddHandler Window.SizeChanged, Sub(s, e) If Not _loading Then h(New FormEventArgs(Me)))
            Host.Bind(Def, "Shown", Sub(h) AddHandler Window.Shown, Sub(s, e) h(New FormEventArgs(Me)))
        End Sub

        ''' <summary>Builds one control of the definition (and its children) into a container.</summary>
        Friend Sub Build(x As XElement, parent As SWF.Control)
            Dim kind = x.Name.LocalName
            If kind = "Strip" Then
                Dim s As New Strip(Me, x)
                StripMap(s.Name) = s
                parent.Controls.Add(s.Base)
                Return
            End If
            Dim c As Control = Control.Create(Me, x)
            If c Is Nothing Then Return
            Ctls(c.Name) = c
            parent.Controls.Add(c.Base)
            c.Children(x)
        End Sub

        Public Property Text As String
            Get
                Return Window.Text
            End Get
            Set(value As String)
                Window.Text = value
            End Set
        End Property

        Public ReadOnly Property Opened As Boolean
            Get
                Return _opened
            End Get
        End Property

        Public Function Controls(name As String) As Object
            Dim c As Control = Nothing
            If Not Ctls.TryGetValue(name, c) Then Throw New ArgumentException("窗口 " & Me.Name & " 没有控件：" & name)
            Return c
        End Function

        Public Function Strips(name As String) As Strip
            Return StripMap(name)
        End Function

        ''' <summary>Opens the form: BeforeLoad and AfterLoad run, then the window shows.</summary>
        Public Sub Open()
            If _opened Then
                Window.Activate()
                Return
            End If
            _loading = True
            Host.Fire(Def, "BeforeLoad", New FormEventArgs(Me))
            _opened = True
            Host.Fire(Def, "AfterLoad", New FormEventArgs(Me))
            _loading = False
            ' The main window owns the forms, so they stay in front of it.
            If Window.Owner Is Nothing AndAlso OO_00oOO.BaseMainForm IsNot Nothing Then Window.Owner = OO_00oOO.BaseMainForm
            Window.Show()
        End Sub

        ''' <summary>
        ''' The two numbers are ignored in this stub and the form opens centred on the screen,
        ''' unlike Foxtable, where Open(Left, Top) places the form at that position.
        ''' </summary>
        Public Sub Open(x As Integer, y As Integer)
            Open()
        End Sub

        Public Sub Show(x As Integer, y As Integer)
            Open()
        End Sub

        Public Sub Close()
            If DropDownBox IsNot Nothing AndAlso DropDownBox.IsOpen Then
                DropDownBox.Close(False)
                Return
            End If
            _opened = False
            Window.Hide()
        End Sub
    End Class

    ''' <summary>A form control: the members the parts reach through late binding live here.</summary>
    Public Class Control
        Public ReadOnly Property Name As String
        Friend ReadOnly Base As SWF.Control
        Friend ReadOnly Form As Form
        Friend ReadOnly Def As XElement
        Private _visible As Boolean = True

        Friend Sub New(f As Form, x As XElement, base As SWF.Control)
            Form = f
            Def = x
            Name = CStr(x.@name)
            Me.Base = base
            base.Name = Name
            If x.@text IsNot Nothing Then base.Text = x.@text
            If x.@dock IsNot Nothing Then
                base.Dock = CType([Enum].Parse(GetType(SWF.DockStyle), x.@dock, True), SWF.DockStyle)
                If x.@w IsNot Nothing Then base.Width = CInt(x.@w)
                If x.@h IsNot Nothing Then base.Height = CInt(x.@h)
            Else
                base.SetBounds(CInt(If(x.@x, "0")), CInt(If(x.@y, "0")), CInt(If(x.@w, "100")), CInt(If(x.@h, "24")))
            End If
            If x.@visible = "false" Then Visible = False
            Host.Bind(x, "Click", Sub(h) AddHandler base.Click, Sub(s, e) h(New ControlEventArgs(f)))
            Host.Bind(x, "KeyDown", Sub(h) AddHandler base.KeyDown, Sub(s, e) h(New ControlKeyEventArgs(f, e.KeyCode)))
        End Sub

        Friend Shared Function Create(f As Form, x As XElement) As Control
            Select Case x.Name.LocalName
                Case "Button" : Return New Button(f, x)
                Case "TextBox" : Return New TextBox(f, x)
                Case "ComboBox" : Return New ComboBox(f, x)
                Case "DateTimePicker" : Return New DateTimePicker(f, x)
                Case "CheckBox" : Return New CheckBox(f, x)
                Case "Label" : Return New Label(f, x)
                Case "Panel" : Return New Panel(f, x, New SWF.Panel())
                Case "PictureBox" : Return New PictureBox(f, x)
                Case "TabControl" : Return New TabControl(f, x)
                Case "SplitContainer" : Return New SplitContainer(f, x)
                Case "TreeView" : Return New TreeView(f, x)
                Case "Table" : Return New TableControl(f, x)
                Case "RecordGrid" : Return New RecordGrid(f, x)
            End Select
            Return Nothing
        End Function

        ''' <summary>Child controls written inside this one.</summary>
        Friend Overridable Sub Children(x As XElement)
            For Each c In x.Elements().Reverse()
                Form.Build(c, Base)
            Next
        End Sub

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Base.Visible = value
            End Set
        End Property

        Public Overridable Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = If(value, "")
            End Set
        End Property

        ''' <summary>The control's value; an empty box gives Nothing.</summary>
        Public Overridable Property Value As Object
            Get
                If Base.Text = "" Then Return Nothing
                Return Base.Text
            End Get
            Set(value As Object)
                Base.Text = If(value Is Nothing OrElse value Is DBNull.Value, "", CStr(value))
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return Base.Enabled
            End Get
            Set(value As Boolean)
                Base.Enabled = value
            End Set
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return Base.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return Base.Height
            End Get
        End Property

        Public Sub SetBounds(x As Integer, y As Integer, w As Integer, h As Integer)
            Base.SetBounds(x, y, w, h)
        End Sub

        Public Sub [Select]()
            Base.Select()
        End Sub

        ''' <summary>Runs the control's Click handler, as a click would.</summary>
        Public Overridable Sub PerformClick()
            Host.Fire(Def, "Click", New ControlEventArgs(Form))
        End Sub
    End Class

    Public Class Button
        Inherits Control

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.Button())
        End Sub

        Public Property Image As Image
            Get
                Return CType(Base, SWF.Button).Image
            End Get
            Set(value As Image)
                CType(Base, SWF.Button).Image = value
            End Set
        End Property
    End Class

    Public Class TextBox
        Inherits Control

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.TextBox())
        End Sub
    End Class

    Public Class Label
        Inherits Control

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.Label())
        End Sub
    End Class

    Public Class ComboBox
        Inherits Control

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.ComboBox())
            Dim cb = CType(Base, SWF.ComboBox)
            Host.Bind(x, "DropDown", Sub(h) AddHandler cb.DropDown, Sub(s, e) h(New ControlEventArgs(f)))
            Host.Bind(x, "SelectedIndexChanged", Sub(h) AddHandler cb.SelectionChangeCommitted, Sub(s, e) h(New ControlEventArgs(f)))
        End Sub

        ''' <summary>The items, separated by "|".</summary>
        Public Property ComboList As String
            Get
                Return String.Join("|", CType(Base, SWF.ComboBox).Items.Cast(Of Object))
            End Get
            Set(value As String)
                Dim cb = CType(Base, SWF.ComboBox)
                Dim keep = cb.Text
                cb.Items.Clear()
                For Each s In (value & "").Split("|"c)
                    If s <> "" Then cb.Items.Add(s)
                Next
                cb.Text = keep
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return CType(Base, SWF.ComboBox).SelectedIndex
            End Get
            Set(value As Integer)
                CType(Base, SWF.ComboBox).SelectedIndex = value
            End Set
        End Property
    End Class

    ''' <summary>A date box that can be empty: unchecked means no value.</summary>
    Public Class DateTimePicker
        Inherits Control

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.DateTimePicker With {.ShowCheckBox = True, .Checked = False, .Format = SWF.DateTimePickerFormat.Short})
        End Sub

        Public Overrides Property Value As Object
            Get
                Dim dp = CType(Base, SWF.DateTimePicker)
                If Not dp.Checked Then Return Nothing
                Return dp.Value.Date
            End Get
            Set(value As Object)
                Dim dp = CType(Base, SWF.DateTimePicker)
                If value Is Nothing OrElse value Is DBNull.Value OrElse CStr(value) = "" Then
                    dp.Checked = False
                Else
                    dp.Value = CDate(value)
                    dp.Checked = True
                End If
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                If Value Is Nothing Then Return ""
                Return CDate(Value).ToShortDateString()
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class CheckBox
        Inherits Control

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.CheckBox())
            Dim cb = CType(Base, SWF.CheckBox)
            Host.Bind(x, "CheckedChanged", Sub(h) AddHandler cb.CheckedChanged, Sub(s, e) h(New ControlEventArgs(f)))
        End Sub

        Public Property Checked As Boolean
            Get
                Return CType(Base, SWF.CheckBox).Checked
            End Get
            Set(value As Boolean)
                CType(Base, SWF.CheckBox).Checked = value
            End Set
        End Property
    End Class

    Public Class Panel
        Inherits Control

        Friend Sub New(f As Form, x As XElement, base As SWF.Control)
            MyBase.New(f, x, base)
        End Sub
    End Class

    Public Class PictureBox
        Inherits Control
        Private _file As String = ""

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.PictureBox With {.SizeMode = SWF.PictureBoxSizeMode.Zoom})
        End Sub

        ''' <summary>The picture's file; "" or a missing file shows none.</summary>
        Public Property ImageFile As String
            Get
                Return _file
            End Get
            Set(value As String)
                _file = If(value, "")
                Dim pb = CType(Base, SWF.PictureBox)
                If pb.Image IsNot Nothing Then pb.Image.Dispose()
                pb.Image = Nothing
                If _file <> "" AndAlso IO.File.Exists(_file) Then
                    Using img = Image.FromFile(_file)
                        pb.Image = New Bitmap(img)
                    End Using
                End If
            End Set
        End Property
    End Class

    Public Class TabControl
        Inherits Control
        Private Changing As Boolean

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.TabControl())
            Dim tc = CType(Base, SWF.TabControl)
            Host.Bind(x, "SelectedIndexChanged", Sub(h) AddHandler tc.SelectedIndexChanged, Sub(s, e) h(New ControlEventArgs(f)))
            Host.Bind(x, "TabPageChanging", Sub(h) AddHandler tc.Selecting, Sub(s, e)
                                                                                  If Changing Then Return
                                                                                  Dim a As New TabPageChangingEventArgs(f)
                                                                                  h(a)
                                                                                  e.Cancel = a.Cancel
                                                                              End Sub)
            ' A page written hidden="true" takes no user's click or key; SelectedIndex set by the code reaches it.
            AddHandler tc.Selecting, Sub(s, e) If Not Changing AndAlso e.TabPage IsNot Nothing AndAlso CStr(e.TabPage.Tag) = "hidden" Then e.Cancel = True
        End Sub

        Friend Overrides Sub Children(x As XElement)
            Dim tc = CType(Base, SWF.TabControl)
            For Each p In x.Elements("Page")
                Dim page As New SWF.TabPage(CStr(p.@text)) With {.Tag = If(p.@hidden = "true", "hidden", Nothing)}
                tc.TabPages.Add(page)
                For Each c In p.Elements().Reverse()
                    Form.Build(c, page)
                Next
            Next
        End Sub

        ''' <summary>Changing the page from code asks TabPageChanging first, as a click does.</summary>
        Public Property SelectedIndex As Integer
            Get
                Return CType(Base, SWF.TabControl).SelectedIndex
            End Get
            Set(value As Integer)
                Dim tc = CType(Base, SWF.TabControl)
                If value = tc.SelectedIndex Then Return
                Dim a As New TabPageChangingEventArgs(Form)
                Host.Fire(Def, "TabPageChanging", a)
                If a.Cancel Then Return
                Changing = True
                tc.SelectedIndex = value
                Changing = False
            End Set
        End Property
    End Class

    Public Class SplitContainer
        Inherits Control

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.SplitContainer With {.Orientation = If(x.@orientation = "horizontal", SWF.Orientation.Horizontal, SWF.Orientation.Vertical)})
            Dim sc = CType(Base, SWF.SplitContainer)
            ' The splitter goes to its place once the container has its size.
            If x.@distance IsNot Nothing Then
                Dim d = CInt(x.@distance)
                AddHandler sc.SizeChanged, Sub(s, e)
                                               Dim room = If(sc.Orientation = SWF.Orientation.Vertical, sc.Width, sc.Height)
                                               If room > d + sc.Panel2MinSize AndAlso sc.SplitterDistance <> d AndAlso Not sc.Tag Is "set" Then
                                                   sc.SplitterDistance = d
                                                   sc.Tag = "set"
                                               End If
                                           End Sub
            End If
            Panel1 = New SplitPanel(sc, 1)
            Panel2 = New SplitPanel(sc, 2)
            If x.@collapsed = "1" Then Panel1.Collapsed = True
            If x.@collapsed = "2" Then Panel2.Collapsed = True
        End Sub

        Friend Overrides Sub Children(x As XElement)
            Dim sc = CType(Base, SWF.SplitContainer)
            For Each p In x.Elements("Panel1")
                For Each c In p.Elements().Reverse()
                    Form.Build(c, sc.Panel1)
                Next
            Next
            For Each p In x.Elements("Panel2")
                For Each c In p.Elements().Reverse()
                    Form.Build(c, sc.Panel2)
                Next
            Next
        End Sub

        Public ReadOnly Property Panel1 As SplitPanel
        Public ReadOnly Property Panel2 As SplitPanel
    End Class

    Public Class SplitPanel
        Private ReadOnly Split As SWF.SplitContainer
        Private ReadOnly Which As Integer

        Friend Sub New(s As SWF.SplitContainer, which As Integer)
            Split = s
            Me.Which = which
        End Sub

        Public Property Collapsed As Boolean
            Get
                Return If(Which = 1, Split.Panel1Collapsed, Split.Panel2Collapsed)
            End Get
            Set(value As Boolean)
                If Which = 1 Then Split.Panel1Collapsed = value Else Split.Panel2Collapsed = value
            End Set
        End Property
    End Class

    Public Class TreeView
        Inherits Control
        Private ByUser As Boolean

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.TreeView With {.HideSelection = False})
            Dim tv = CType(Base, SWF.TreeView)
            ' Only a user's click or key raises AfterSelect; a selection made by code (building, clearing,
            ' SelectedNode) does not. Mono tells which in BeforeSelect.
            AddHandler tv.BeforeSelect, Sub(s, e) ByUser = e.Action <> SWF.TreeViewAction.Unknown
            Host.Bind(x, "AfterSelect", Sub(h) AddHandler tv.AfterSelect, Sub(s, e) If ByUser Then h(New TreeViewEventArgs(f)))
        End Sub

        Public ReadOnly Property Nodes As TreeNodeCollection
            Get
                Return New TreeNodeCollection(CType(Base, SWF.TreeView).Nodes)
            End Get
        End Property

        ''' <summary>One node per distinct value of the column (a "\"-separated value makes a path).</summary>
        Public Sub BuildTree(dt As DataTable, cols As String, Optional ByVal filter As String = "", Optional ByVal sort As String = "")
            Dim tv = CType(Base, SWF.TreeView)
            tv.Nodes.Clear()
            For Each r In dt.Select(filter, sort)
                Dim path = (r(cols) & "").Trim()
                If path = "" Then Continue For
                Dim level = tv.Nodes
                For Each part In path.Split("\"c)
                    Dim found = level.Cast(Of SWF.TreeNode).FirstOrDefault(Function(n) n.Text = part)
                    If found Is Nothing Then found = level.Add(part)
                    level = found.Nodes
                Next
            Next
        End Sub

        Public Sub ExpandAll()
            CType(Base, SWF.TreeView).ExpandAll()
        End Sub

        Public Property SelectedNode As TreeNode
            Get
                Dim n = CType(Base, SWF.TreeView).SelectedNode
                Return If(n Is Nothing, Nothing, New TreeNode(n))
            End Get
            Set(value As TreeNode)
                ' The handle is made first, so the selection happens now and not when the window shows.
                Dim made = Base.Handle
                CType(Base, SWF.TreeView).SelectedNode = If(value Is Nothing, Nothing, value.Base)
            End Set
        End Property
    End Class

    Public Class TreeNodeCollection
        Private ReadOnly Base As SWF.TreeNodeCollection

        Friend Sub New(b As SWF.TreeNodeCollection)
            Base = b
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As TreeNode
            Get
                Return New TreeNode(Base(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Base.Count
            End Get
        End Property

        Public Sub Clear()
            Base.Clear()
        End Sub

        Public Function Insert(text As String, index As Integer) As TreeNode
            Return New TreeNode(Base.Insert(index, text))
        End Function
    End Class

    Public Class TreeNode
        Friend ReadOnly Base As SWF.TreeNode

        Friend Sub New(b As SWF.TreeNode)
            Base = b
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Base.Text
            End Get
        End Property
    End Class

    ''' <summary>A form's table control: shows Tables("form_name").</summary>
    Public Class TableControl
        Inherits Control
        Friend ReadOnly Table As Table

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.Panel())
            Table = Host.FormTable(f, x)
            Table.ShowCheckBox = x.@check = "true"
            Dim g = New Grid(Table)
            Base.Controls.Add(g)
        End Sub
    End Class

    ''' <summary>A record view: the current row of a Table, one field a line.</summary>
    Public Class RecordGrid
        Inherits Control
        Private ReadOnly View As SWF.DataGridView

        Friend Sub New(f As Form, x As XElement)
            MyBase.New(f, x, New SWF.Panel())
            View = New SWF.DataGridView With {.Dock = SWF.DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}
            View.Columns.Add("field", "")
            View.Columns.Add("value", "")
            View.Columns(0).ReadOnly = True
            Base.Controls.Add(View)
            Dim table = CStr(x.@table)
            AddHandler View.CellEndEdit, Sub(s, e)
                                            Dim t = OO_00oOO.Tables(table)
                                            If t.Current IsNot Nothing Then t.Current(CStr(View.Rows(e.RowIndex).Cells(0).Value)) = View.Rows(e.RowIndex).Cells(1).Value
                                        End Sub
            AddHandler Base.VisibleChanged, Sub(s, e) Show(OO_00oOO.Tables(table))
            Dim tb = OO_00oOO.Tables(table)
            Host.Watch(tb, Sub() Show(tb))
        End Sub

        Private Sub Show(t As Table)
            View.Rows.Clear()
            If t.Current Is Nothing Then Return
            For Each c In t.Cols
                View.Rows.Add(c.Name, t.Current(c.Name))
            Next
            View.ReadOnly = Not t.AllowEdit
            View.Columns(0).ReadOnly = True
        End Sub

        ''' <summary>The grid underneath, for styling.</summary>
        Public ReadOnly Property BaseControl As Object
            Get
                Return New GridStyler(View)
            End Get
        End Property
    End Class

    ''' <summary>Takes the styling calls the parts make on a grid control (header colour, row height, highlight, first column width, borders).</summary>
    Public Class GridStyler
        Private ReadOnly View As SWF.DataGridView

        Friend Sub New(v As SWF.DataGridView)
            View = v
        End Sub

        Public ReadOnly Property Styles As GridStyles
            Get
                Return New GridStyles(View)
            End Get
        End Property

        Public ReadOnly Property Rows As List(Of GridLine)
            Get
                Return View.Rows.Cast(Of SWF.DataGridViewRow).Select(Function(r) New GridLine(r, Nothing)).ToList()
            End Get
        End Property

        Public ReadOnly Property Cols(index As Integer) As GridLine
            Get
                Return New GridLine(Nothing, View.Columns(index))
            End Get
        End Property

        Public Property HighLight As C1.Win.C1FlexGrid.HighLightEnum
            Get
                Return If(View.DefaultCellStyle.SelectionBackColor = View.DefaultCellStyle.BackColor, C1.Win.C1FlexGrid.HighLightEnum.Never, C1.Win.C1FlexGrid.HighLightEnum.Always)
            End Get
            Set(value As C1.Win.C1FlexGrid.HighLightEnum)
                ' Only Never does anything here. Setting Always or WithFocus leaves the selection
                ' colours as they are, so a grid set to Never keeps no highlight. In C1FlexGrid
                ' those values turn selection highlighting back on.
                If value = C1.Win.C1FlexGrid.HighLightEnum.Never Then
                    View.DefaultCellStyle.SelectionBackColor = View.DefaultCellStyle.BackColor
                    View.DefaultCellStyle.SelectionForeColor = View.DefaultCellStyle.ForeColor
                End If
            End Set
        End Property
    End Class

    Public Class GridStyles
        Private ReadOnly View As SWF.DataGridView

        Friend Sub New(v As SWF.DataGridView)
            View = v
        End Sub

        Public ReadOnly Property Fixed As GridStyle
            Get
                Return New GridStyle(View, True)
            End Get
        End Property

        Public ReadOnly Property Normal As GridStyle
            Get
                Return New GridStyle(View, False)
            End Get
        End Property
    End Class

    Public Class GridStyle
        Private ReadOnly View As SWF.DataGridView
        Private ReadOnly Header As Boolean

        Friend Sub New(v As SWF.DataGridView, header As Boolean)
            View = v
            Me.Header = header
        End Sub

        Public Property BackColor As Color
            Get
                Return If(Header, View.ColumnHeadersDefaultCellStyle.BackColor, View.DefaultCellStyle.BackColor)
            End Get
            Set(value As Color)
                If Header Then
                    View.EnableHeadersVisualStyles = False
                    View.ColumnHeadersDefaultCellStyle.BackColor = value
                    View.RowHeadersDefaultCellStyle.BackColor = value
                Else
                    View.DefaultCellStyle.BackColor = value
                End If
            End Set
        End Property

        Public ReadOnly Property Border As GridBorder
            Get
                Return New GridBorder(View)
            End Get
        End Property
    End Class

    Public Class GridBorder
        Private ReadOnly View As SWF.DataGridView

        Friend Sub New(v As SWF.DataGridView)
            View = v
        End Sub

        Public Property Color As Color
            Get
                Return View.GridColor
            End Get
            Set(value As Color)
                View.GridColor = value
            End Set
        End Property
    End Class

    ''' <summary>A row (height) or column (width) of a styled grid.</summary>
    Public Class GridLine
        Private ReadOnly Row As SWF.DataGridViewRow
        Private ReadOnly Column As SWF.DataGridViewColumn

        Friend Sub New(r As SWF.DataGridViewRow, c As SWF.DataGridViewColumn)
            Row = r
            Column = c
        End Sub

        Public Property Height As Integer
            Get
                Return Row.Height
            End Get
            Set(value As Integer)
                Row.Height = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return Column.Width
            End Get
            Set(value As Integer)
                Column.Width = value
            End Set
        End Property
    End Class

    ''' <summary>A form's tool strip and its items.</summary>
    Public Class Strip
        Public ReadOnly Property Name As String
        Friend ReadOnly Base As SWF.ToolStrip
        Private ReadOnly ItemMap As New Dictionary(Of String, StripItem)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(f As Form, x As XElement)
            Name = CStr(x.@name)
            Base = New SWF.ToolStrip With {.Name = Name, .Dock = SWF.DockStyle.Top}
            For Each i In x.Elements()
                Dim it As New StripItem(f, Me, i)
                ItemMap(it.Name) = it
                Base.Items.Add(it.Base)
            Next
        End Sub

        Public Property Visible As Boolean
            Get
                Return Base.Visible
            End Get
            Set(value As Boolean)
                Base.Visible = value
            End Set
        End Property

        Public Function Items(name As String) As StripItem
            Dim it As StripItem = Nothing
            If Not ItemMap.TryGetValue(name, it) Then Throw New ArgumentException("没有菜单项：" & name)
            Return it
        End Function
    End Class

    Public Class StripItem
        Public ReadOnly Property Name As String
        Friend ReadOnly Base As SWF.ToolStripItem
        Private _visible As Boolean = True

        Friend Sub New(f As Form, s As Strip, x As XElement)
            Name = CStr(x.@name)
            If x.Name.LocalName = "Separator" Then
                Base = New SWF.ToolStripSeparator With {.Name = Name}
            Else
                Base = New SWF.ToolStripButton(CStr(If(x.@text, Name))) With {.Name = Name}
            End If
            If x.@enabled = "false" Then Enabled = False
            If x.@visible = "false" Then Visible = False
            ' The strip's ItemClick handler gets every item's click.
            AddHandler Base.Click, Sub(sender, e) Host.Fire(x.Parent, "ItemClick", New StripItemEventArgs(f, Me))
        End Sub

        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(value As String)
                Base.Text = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return Base.Enabled
            End Get
            Set(value As Boolean)
                Base.Enabled = value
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

        Public Sub PerformClick()
            Base.PerformClick()
        End Sub
    End Class

    ''' <summary>The cell editor of a column whose DropForm is open, as the drop-down form sees it.</summary>
    Public Class DropDownBox
        Public ReadOnly Property Form As Form
        Friend ReadOnly Grid As Grid
        Friend IsOpen As Boolean

        Friend Sub New(f As Form, g As Grid)
            Form = f
            Grid = g
        End Sub

        Public Property Text As String
            Get
                Return Grid.EditText
            End Get
            Set(value As String)
                Grid.EditText = If(value, "")
            End Set
        End Property

        Public Property Value As Object
            Get
                Return Grid.EditText
            End Get
            Set(value As Object)
                Grid.EditText = If(value Is Nothing, "", CStr(value))
            End Set
        End Property

        Public Sub [Select]()
            Grid.FocusDropBox()
        End Sub

        ''' <summary>Writes the box's value into the cell.</summary>
        Public Sub WriteValue()
            Grid.WriteDropValue()
        End Sub

        Friend Sub Close(selected As Boolean)
            Grid.CloseDropDown(selected)
        End Sub
    End Class

End Namespace

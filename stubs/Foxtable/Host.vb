' Stand-in for the host program (Foxtable), which owned the windows, grids and data and ran the parts'
' handlers. The commercial host can't be had, so this plain stand-in gives the parts its API (module
' OO_00oOO and the types beside it) and its start: Foxtable.exe <project folder> loads each part's
' assembly, reads the project definition (project.xml), connects the data source, runs Startup and
' shows the main window.
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq
Imports SWF = System.Windows.Forms

<Assembly: Runtime.CompilerServices.InternalsVisibleTo("Tests")>

Namespace Foxtable

    ''' <summary>The host's API, reached unqualified through Imports Foxtable.</summary>
    Public Module OO_00oOO
        Friend _tables As New TableCollection
        Friend _dataTables As New DataTableCollection
        Friend _forms As New FormCollection
        Friend _functions As New UserFunctions
        Friend _vars As New VarStore
        Friend _currentTable As Table
        Friend _projectPath As String = ""
        Friend _main As MainWindow
        Friend _contextMenus As New ContextMenuCollection
        Friend _ribbonTabs As New RibbonTabCollection

        Public ReadOnly Property Tables As TableCollection
            Get
                Return _tables
            End Get
        End Property

        Public ReadOnly Property DataTables As DataTableCollection
            Get
                Return _dataTables
            End Get
        End Property

        Public ReadOnly Property Forms As FormCollection
            Get
                Return _forms
            End Get
        End Property

        Public ReadOnly Property Functions As UserFunctions
            Get
                Return _functions
            End Get
        End Property

        Public ReadOnly Property Vars As VarStore
            Get
                Return _vars
            End Get
        End Property

        Public ReadOnly Property CurrentTable As Table
            Get
                Return _currentTable
            End Get
        End Property

        ''' <summary>The table shown in the main window.</summary>
        Public ReadOnly Property MainTable As Table
            Get
                Return _currentTable
            End Get
        End Property

        ''' <summary>The project folder, ending in a path separator.</summary>
        Public ReadOnly Property ProjectPath As String
            Get
                Return _projectPath
            End Get
        End Property

        Public ReadOnly Property FileSys As New FileSystem
        Public ReadOnly Property Connections As New ConnectionCollection
        Public ReadOnly Property User As New UserInfo
        Public Property TableCaptionVisible As Boolean = True
        Public ReadOnly Property MyTimers As New TimerSettings
        Public Property MarkModifedCell As Boolean

        Public ReadOnly Property BaseMainForm As SWF.Form
            Get
                Return _main
            End Get
        End Property

        Public ReadOnly Property ContextMenus As ContextMenuCollection
            Get
                Return _contextMenus
            End Get
        End Property

        Public ReadOnly Property RibbonTabs As RibbonTabCollection
            Get
                Return _ribbonTabs
            End Get
        End Property

        ''' <summary>Stable for this machine.</summary>
        Public ReadOnly Property ComputerId As String
            Get
                Dim seed = Environment.MachineName
                If File.Exists("/etc/machine-id") Then seed &= File.ReadAllText("/etc/machine-id").Trim()
                Using md5 = System.Security.Cryptography.MD5.Create()
                    Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(seed))).Replace("-", "").Substring(0, 16)
                End Using
            End Get
        End Property

        Public Function EncryptText(text As String, key As String, salt As String) As String
            Using a = Crypto.Aes(key, salt)
                Return Convert.ToBase64String(Crypto.Run(Encoding.UTF8.GetBytes(If(text, "")), a.CreateEncryptor()))
            End Using
        End Function

        ''' <summary>The text EncryptText made with the same key and salt; "" for anything else.</summary>
        Public Function DecryptText(text As String, key As String, salt As String) As String
            Try
                Using a = Crypto.Aes(key, salt)
                    Return Encoding.UTF8.GetString(Crypto.Run(Convert.FromBase64String(If(text, "")), a.CreateDecryptor()))
                End Using
            Catch
                Return ""
            End Try
        End Function

        Public Sub EncryptFile(source As String, target As String, password As String)
            Using a = Crypto.Aes(password, password)
                File.WriteAllBytes(target, Crypto.Run(File.ReadAllBytes(source), a.CreateEncryptor()))
            End Using
        End Sub

        Public Sub DecryptFile(source As String, target As String, password As String)
            Using a = Crypto.Aes(password, password)
                File.WriteAllBytes(target, Crypto.Run(File.ReadAllBytes(source), a.CreateDecryptor()))
            End Using
        End Sub

        ''' <summary>Asks for a password; False when cancelled.</summary>
        Public Function InputPassword(ByRef value As String, title As String, prompt As String) As Boolean
            Using f As New SWF.Form With {.Text = title, .Width = 320, .Height = 150, .FormBorderStyle = SWF.FormBorderStyle.FixedDialog, .StartPosition = SWF.FormStartPosition.CenterScreen}
                Dim lbl As New SWF.Label With {.Text = prompt, .Left = 10, .Top = 10, .Width = 290}
                Dim tb As New SWF.TextBox With {.Left = 10, .Top = 35, .Width = 290, .UseSystemPasswordChar = True}
                Dim ok As New SWF.Button With {.Text = "确定", .Left = 140, .Top = 70, .DialogResult = SWF.DialogResult.OK}
                Dim cancel As New SWF.Button With {.Text = "取消", .Left = 225, .Top = 70, .DialogResult = SWF.DialogResult.Cancel}
                f.Controls.AddRange(New SWF.Control() {lbl, tb, ok, cancel})
                f.AcceptButton = ok
                f.CancelButton = cancel
                If f.ShowDialog() <> SWF.DialogResult.OK Then Return False
                value = tb.Text
                Return True
            End Using
        End Function

        ''' <summary>An image file of the project folder, else a blank placeholder.</summary>
        Public Function GetImage(name As String) As Image
            Dim p = ProjectPath & name
            If File.Exists(p) Then
                Using img = Image.FromFile(p)
                    Return New Bitmap(img)
                End Using
            End If
            Return New Bitmap(16, 16)
        End Function

        ''' <summary>When the project was last published: the date of its definition file.</summary>
        Public Function PublishDate() As Date
            Return File.GetLastWriteTime(Host.DefinitionFile).Date
        End Function

        ''' <summary>
        ''' In this stub only CurrentCellChanged with a table does anything, and it runs the
        ''' SelectionChanged system event handler; every other kind is ignored, whereas the host
        ''' raises the event that kind names.
        ''' </summary>
        Public Sub RaiseSystemEvent(t As Table, kind As SystemEventTypeEnum)
            If kind = SystemEventTypeEnum.CurrentCellChanged AndAlso t IsNot Nothing Then Host.SelectionChanged(t)
        End Sub

        ''' <summary>
        ''' In this stub the call is only recorded through Syscmd, and no window is shown, hidden or
        ''' resized.
        ''' </summary>
        Public Sub ShowAppWindow(caption As String, mode As Integer)
            Syscmd.Record("ShowAppWindow", caption, mode)
        End Sub

        ''' <summary>
        ''' In this stub the call is only recorded through Syscmd, and no database file is created.
        ''' </summary>
        Public Sub CreateBlankAccessFile()
            Syscmd.Record("CreateBlankAccessFile")
        End Sub
    End Module

    Public Class FormCollection
        Private ReadOnly Built As New Dictionary(Of String, WinForm.Form)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The form of that name, built from the project definition on first use.</summary>
        Default Public ReadOnly Property Item(name As String) As WinForm.Form
            Get
                Dim f As WinForm.Form = Nothing
                If Not Built.TryGetValue(name, f) Then
                    Dim d = Host.FormDef(name)
                    If d Is Nothing Then Throw New ArgumentException("窗口不存在：" & name)
                    f = New WinForm.Form(d)
                    Built(name) = f
                End If
                Return f
            End Get
        End Property

        Friend ReadOnly Property All As IEnumerable(Of WinForm.Form)
            Get
                Return Built.Values
            End Get
        End Property
    End Class

    ''' <summary>How the stand-in opens a project folder and joins the parts to it.</summary>
    Friend Module Host
        Friend Def As XElement
        Friend DefinitionFile As String
        Private ReadOnly Parts As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly TableForms As New Dictionary(Of Table, WinForm.Form)
        Private ReadOnly Watchers As New List(Of KeyValuePair(Of Table, Action))
        Private Closed As Boolean

        ''' <summary>Opens a project folder: parts loaded, data source connected, data tables loaded, Startup run.
        ''' The main window is made but not shown.</summary>
        Public Sub Open(folder As String)
            Db.CloseAll()
            OO_00oOO._tables = New TableCollection
            OO_00oOO._dataTables = New DataTableCollection
            OO_00oOO._forms = New FormCollection
            OO_00oOO._functions = New UserFunctions
            OO_00oOO._vars = New VarStore
            OO_00oOO._currentTable = Nothing
            OO_00oOO._contextMenus = New ContextMenuCollection
            OO_00oOO._ribbonTabs = New RibbonTabCollection
            TableForms.Clear()
            Watchers.Clear()
            Syscmd.Log.Clear()
            Closed = False
            OO_00oOO._projectPath = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            DefinitionFile = OO_00oOO._projectPath & "project.xml"
            Redirect.Apply(Environment.GetEnvironmentVariable("FOXTABLE_REDIRECT"))
            Def = XDocument.Load(DefinitionFile).Root

            Dim fx = Def.Element("Functions")
            If fx IsNot Nothing Then
                For Each m In PartType(fx.@part).GetMethods(BindingFlags.Public Or BindingFlags.Static)
                    If m.GetParameters().Length = 1 AndAlso m.GetParameters()(0).ParameterType Is GetType(Object()) Then OO_00oOO._functions.Map(m.Name) = m
                Next
                For Each f In fx.Elements("Function")
                    OO_00oOO._functions.Map(f.@name) = PartType(If(f.@part, fx.@part)).GetMethod(f.@method)
                Next
            End If

            Dim events = Def.Element("ProjectEvents")?.@part
            For Each ds In Def.Elements("DataSource")
                Dim e As New BeforeConnectOuterDataSourceEventArgs With {.Name = ds.@name, .ProjectPath = ProjectPath,
                    .ConnectionString = "Data Source=" & ProjectPath & ds.@file}
                Raise(events, "BeforeConnectOuterDataSource", e)
                Dim file = Db.FileOf(e.ConnectionString)
                If IO.File.Exists(file) Then
                    Db.Register(ds.@name, Db.Connect(file, True))
                Else
                    ' A missing database is made from the schema.
                    Dim c = Db.Connect(file, False)
                    Using cmd = c.CreateCommand()
                        cmd.CommandText = IO.File.ReadAllText(ProjectPath & ds.@schema)
                        cmd.ExecuteNonQuery()
                    End Using
                    Db.Register(ds.@name, c)
                End If
            Next

            For Each d In Def.Elements("DataTable")
                Dim dt = DataTable.Open(d.@name, d.@source, d.@events)
                OO_00oOO._dataTables.List.Add(dt)
                OO_00oOO._tables.Add(New Table(dt.Name, dt, d.@events))
            Next
            If OO_00oOO._tables.List.Count > 0 Then OO_00oOO._currentTable = OO_00oOO._tables.List(0)

            For Each t In Def.Element("Ribbon")?.Elements("Tab")
                OO_00oOO._ribbonTabs.Tabs.Add(RibbonMenu.RibbonItem.Create(t))
            Next
            For Each m In Def.Element("ContextMenus")?.Elements("ContextMenu")
                OO_00oOO._contextMenus.Menus.Add(RibbonMenu.RibbonItem.Create(m))
            Next
            OO_00oOO._main = New MainWindow()
            Raise(events, "Startup", Nothing)
        End Sub

        ''' <summary>Foxtable.exe [project folder]: opens the project and shows the main window until it closes.</summary>
        <STAThread>
        Public Sub Main(args As String())
            SWF.Application.EnableVisualStyles()
            AddHandler SWF.Application.ThreadException, Sub(s, e) SWF.MessageBox.Show(e.Exception.Message, "错误", SWF.MessageBoxButtons.OK, SWF.MessageBoxIcon.Error)
            Open(If(args.Length > 0, args(0), "project"))
            SWF.Application.Run(OO_00oOO._main)
        End Sub

        ''' <summary>Runs BeforeCloseProject once. When it throws, its message is shown and the project stays open (False).</summary>
        Friend Function CloseProject() As Boolean
            If Closed Then Return True
            Closed = True
            Try
                Raise(Def.Element("ProjectEvents")?.@part, "BeforeCloseProject", New BeforeCloseProjectEventArgs())
            Catch ex As Exception
                Closed = False
                SWF.MessageBox.Show(ex.Message, "错误", SWF.MessageBoxButtons.OK, SWF.MessageBoxIcon.Error)
            End Try
            Return Closed
        End Function

        ''' <summary>Closes the main window, which closes the project; without a window shown, the project alone.</summary>
        Friend Sub CloseMain()
            If OO_00oOO._main IsNot Nothing AndAlso OO_00oOO._main.IsHandleCreated Then OO_00oOO._main.Close() Else CloseProject()
        End Sub

        Friend Function PartType(part As String) As Type
            Dim t As Type = Nothing
            If Parts.TryGetValue(part, t) Then Return t
            Dim dir = Path.GetDirectoryName(GetType(Host).Assembly.Location)
            t = Assembly.LoadFrom(Path.Combine(dir, part & ".dll")).GetType("UserCode", True)
            Parts(part) = t
            Return t
        End Function

        ''' <summary>Runs a part's handler, if the part has it; the handler's own exception comes through.</summary>
        Friend Sub Raise(part As String, method As String, args As Object)
            If String.IsNullOrEmpty(part) Then Return
            Dim m = PartType(part).GetMethod(method, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.IgnoreCase)
            If m Is Nothing Then Return
            Try
                m.Invoke(Nothing, If(m.GetParameters().Length = 0, Nothing, New Object() {args}))
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            End Try
        End Sub

        ''' <summary>Runs the handler a definition element names for an event ("part.method").</summary>
        Friend Sub Fire(x As XElement, evt As String, args As Object)
            Dim spec = x?.Attribute(evt)?.Value
            If String.IsNullOrEmpty(spec) Then Return
            Dim dot = spec.LastIndexOf("."c)
            Raise(spec.Substring(0, dot), spec.Substring(dot + 1), args)
        End Sub

        ''' <summary>Attaches a control event when the definition names a handler for it.</summary>
        Friend Sub Bind(x As XElement, evt As String, attach As Action(Of Action(Of Object)))
            If x.Attribute(evt) Is Nothing Then Return
            attach(Sub(args) Fire(x, evt, args))
        End Sub

        Friend Function HasForm(name As String) As Boolean
            Return FormDef(name) IsNot Nothing
        End Function

        Friend Function FormDef(name As String) As XElement
            If Def Is Nothing Then Return Nothing
            Return Def.Elements("Form").FirstOrDefault(Function(f) String.Equals(f.@name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function Config(key As String) As String
            Return Def?.Elements("Config").FirstOrDefault(Function(c) c.@key = key)?.@value
        End Function

        ''' <summary>A form's table (form_name): bound to a data table, or filled by its SQL.</summary>
        Friend Function FormTable(f As WinForm.Form, x As XElement) As Table
            Dim name = f.Name & "_" & x.@name
            Dim t As Table
            If x.@bind IsNot Nothing Then
                t = New Table(name, OO_00oOO.DataTables(x.@bind), x.@events)
            Else
                t = New Table(name, New DataTable(name, Db.Query(If(x.@source, "ozdb"), If(x.@sql, "SELECT 1 WHERE 1=2")), If(x.@source, "ozdb"), False), x.@events)
            End If
            OO_00oOO._tables.Add(t)
            TableForms(t) = f
            Return t
        End Function

        Friend Function FormOfTable(t As Table) As WinForm.Form
            Dim f As WinForm.Form = Nothing
            TableForms.TryGetValue(t, f)
            Return f
        End Function

        Friend Sub Watch(t As Table, a As Action)
            Watchers.Add(New KeyValuePair(Of Table, Action)(t, a))
        End Sub

        Friend Sub PositionChanged(t As Table)
            For Each w In Watchers.ToList()
                If w.Key Is t Then w.Value.Invoke()
            Next
        End Sub

        Friend Sub SetCurrentTable(t As Table)
            OO_00oOO._currentTable = t
        End Sub

        ''' <summary>The table-wide selection event of the system events' part.</summary>
        Friend Sub SelectionChanged(t As Table)
            Fire(Def?.Element("SystemEvents"), "SelectionChanged", New TableEventArgs(t))
        End Sub

        ''' <summary>The table-wide event when a cell's text changes.</summary>
        Friend Sub CellTextChanged()
            Fire(Def?.Element("SystemEvents"), "CellTextChanged", Nothing)
        End Sub

        ''' <summary>The host's idle tick: the system events' Idle handler, then the status bar.</summary>
        Friend Sub Idle()
            Fire(Def?.Element("SystemEvents"), "Idle", Nothing)
            ShowStatus()
        End Sub

        ''' <summary>Shows a grid's context menu: "Row" on a row header, "Range" for several cells, else "Cell";
        ''' its opening handler runs first.</summary>
        Friend Sub ShowContextMenu(g As Grid, onRowHeader As Boolean, at As Point)
            If Not OO_00oOO._contextMenus.Menus.Any() Then Return
            SetCurrentTable(g.Table)
            Dim name = If(onRowHeader, "Row", If(g.SelectedCells.Count > 1, "Range", "Cell"))
            Dim m = OO_00oOO._contextMenus.Items(name)
            m.Opening()
            ' The menu's item belongs to no strip: its drop-down shows on its own, as a context menu does.
            Dim d = CType(m.Base, SWF.ToolStripMenuItem).DropDown
            d.OwnerItem = Nothing
            d.Show(g, at)
        End Sub

        Friend Sub ShowStatus()
            If OO_00oOO._main IsNot Nothing Then OO_00oOO._main.ShowStatus()
        End Sub
    End Module

    ''' <summary>The main window: the ribbon as menus, the main tables as grids, the status bar.</summary>
    Friend Class MainWindow
        Inherits SWF.Form
        Private ReadOnly Pages As New SWF.TabControl With {.Dock = SWF.DockStyle.Fill}
        Private ReadOnly Status As New SWF.StatusStrip
        Private ReadOnly Msg1 As New SWF.ToolStripStatusLabel
        Private ReadOnly Msg2 As New SWF.ToolStripStatusLabel
        Private ReadOnly Msg3 As New SWF.ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleRight}
        Private ReadOnly Progress As New SWF.ToolStripProgressBar With {.Visible = False}
        Friend ReadOnly Ribbon As New SWF.MenuStrip
        Private ReadOnly Tick As New SWF.Timer With {.Interval = 300}

        Friend Sub New()
            Text = If(Host.Def.@name, "Foxtable")
            Width = 1100
            Height = 700
            StartPosition = SWF.FormStartPosition.CenterScreen
            For Each t In OO_00oOO.Tables.ToList()
                Dim page As New SWF.TabPage(t.Name) With {.Tag = t}
                ' The grid's last line adds a row.
                page.Controls.Add(New Grid(t) With {.AddRows = True})
                Pages.TabPages.Add(page)
            Next
            AddHandler Pages.SelectedIndexChanged, Sub(s, e) If Pages.SelectedTab IsNot Nothing Then Host.SetCurrentTable(CType(Pages.SelectedTab.Tag, Table))
            Status.Items.AddRange(New SWF.ToolStripItem() {Msg1, Msg2, Progress, Msg3})
            For Each t In OO_00oOO._ribbonTabs.Tabs
                Ribbon.Items.Add(t.Base)
            Next
            AddHandler Tick.Tick, Sub(s, e) Host.Idle()
            Tick.Start()
            Controls.Add(Pages)
            Controls.Add(Ribbon)
            Controls.Add(Status)
            MainMenuStrip = Ribbon
        End Sub

        Friend Sub ShowStatus()
            Msg1.Text = RibbonMenu.StatusBar.Message1
            Msg2.Text = RibbonMenu.StatusBar.Message2
            Msg3.Text = RibbonMenu.StatusBar.Message3
            Progress.Visible = RibbonMenu.StatusBar.ProgressBar.Visible
            Progress.Value = Math.Max(0, Math.Min(100, RibbonMenu.StatusBar.ProgressBar.Value))
            Status.Refresh()
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            For Each f In OwnedForms
                f.BringToFront()
            Next
        End Sub

        Protected Overrides Sub OnFormClosing(e As SWF.FormClosingEventArgs)
            MyBase.OnFormClosing(e)
            Tick.Stop()
            If Not Host.CloseProject() Then e.Cancel = True : Tick.Start()
        End Sub
    End Class

End Namespace

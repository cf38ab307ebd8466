Imports System.IO
Imports System.Reflection
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Opens a fresh copy of project/ the way the start does, and answers the message boxes the parts show.</summary>
Public Module TestHost
    Public ReadOnly Messages As New List(Of String)
    Private Closer As Timer

    Public ReadOnly Property RepoRoot As String
        Get
            Dim bin = Path.GetDirectoryName(New Uri(GetType(TestHost).Assembly.CodeBase).LocalPath)
            Return Path.GetDirectoryName(bin)
        End Get
    End Property

    ''' <summary>A copy of the program's project folder in a new temporary folder.</summary>
    Public Function NewProject() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ozon-" & Guid.NewGuid().ToString("N").Substring(0, 8)) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        For Each f In {"project.xml", "ozdb.sql"}
            File.Copy(Path.Combine(RepoRoot, "project", f), dir & f)
        Next
        Return dir
    End Function

    ''' <summary>Opens the project as the start does (parts, data source, Startup); message boxes get closed and recorded.</summary>
    Public Function OpenProject(Optional ByVal folder As String = Nothing) As String
        If folder Is Nothing Then folder = NewProject()
        Messages.Clear()
        If Closer Is Nothing Then
            Closer = New Timer With {.Interval = 50}
            AddHandler Closer.Tick, AddressOf CloseMessageBoxes
            Closer.Start()
        End If
        Foxtable.Host.Open(folder)
        Return folder
    End Function

    Private Sub CloseMessageBoxes(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.GetType().Name.Contains("MessageBox") Then Continue For
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)
            Messages.Add(CStr(If(text, f.Text)))
            f.Close()
        Next
    End Sub

    ''' <summary>Lets pending window messages (and message boxes) run.</summary>
    Public Sub Pump()
        For i = 1 To 5
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>Runs SQL on the project's data source.</summary>
    Public Function Sql(text As String) As Object
        Dim cmd As New SQLCommand With {.ConnectionName = "ozdb", .CommandText = text}
        If text.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then Return cmd.ExecuteScalar()
        Return cmd.ExecuteNonQuery()
    End Function
End Module

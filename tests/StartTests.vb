Imports System.IO
Imports Xunit

''' <summary>The start opens a project folder, connects ozdb, runs Startup and closes with BeforeCloseProject.</summary>
Public Class StartTests

    <Fact>
    Public Sub EmptyFolderGetsDatabaseAndStartupRuns()
        Dim dir = OpenProject()
        Assert.True(File.Exists(dir & "ozdb.db"))
        Assert.Equal("https://api-seller.ozon.ru", Vars("OZ_Host"))
        Dim map = CType(Vars.Var("OZ_StatusMap"), Dictionary(Of String, String))
        Assert.Equal("等待打包", map("awaiting_deliver"))
        Assert.True(Forms("ozon").Opened)
        Assert.False(TableCaptionVisible)
        Assert.Equal(10, DataTables.Count())

        ' A row of OZON状态映射 overrides the built-in map at the next start; the rest stays built in.
        Dim r = DataTables("OZON状态映射").AddNew()
        r("ozon状态") = "awaiting_deliver"
        r("本地状态") = "已打包"
        DataTables("OZON状态映射").Save()
        OpenProject(dir)
        map = CType(Vars.Var("OZ_StatusMap"), Dictionary(Of String, String))
        Assert.Equal("已打包", map("awaiting_deliver"))
        Assert.Equal("已签收", map("delivered"))
    End Sub

    <Fact>
    Public Sub ZsdbThatOpensIsUsed()
        Dim dir = NewProject()
        ' A database file named dbbak\zsdb.txt, holding one product.
        Dim zs = dir & "dbbak\zsdb.txt"
        Using c As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & zs)
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = File.ReadAllText(dir & "ozdb.sql") & "INSERT INTO 商品档案 (SKU, 商品名称) VALUES ('A-1', '杯子');"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        OpenProject(dir)
        Assert.Equal("杯子", DataTables("商品档案").Find("SKU = 'A-1'")("商品名称"))
        Assert.False(File.Exists(dir & "ozdb.db"))
    End Sub

    <Fact>
    Public Sub ZsdbThatDoesNotOpenIsRenamed()
        Dim dir = NewProject()
        File.WriteAllText(dir & "dbbak\zsdb.txt", "这不是数据库")
        OpenProject(dir)
        Assert.False(File.Exists(dir & "dbbak\zsdb.txt"))
        Assert.Single(Directory.GetFiles(dir, "dbbak\zsdb_*.txt"))
        Assert.True(File.Exists(dir & "ozdb.db"))
    End Sub

    <Fact>
    Public Sub ClosingSavesUnsavedChanges()
        Dim dir = OpenProject()
        Dim r = Tables("商品档案").AddNew()
        r("SKU") = "B-2"
        BaseMainForm.Show()
        ' A table that cannot be saved is reported, and the project stays open with its changes.
        Sql("ALTER TABLE 商品档案 RENAME TO 商品档案_离线")
        BaseMainForm.Close()
        Assert.Contains(Messages, Function(m) m.Contains("商品档案"))
        Assert.True(BaseMainForm.Visible)
        Sql("ALTER TABLE 商品档案_离线 RENAME TO 商品档案")
        BaseMainForm.Close()
        Assert.False(BaseMainForm.Visible)
        OpenProject(dir)
        Assert.Equal(1, DataTables("商品档案").DataRows.Count)
        Assert.Equal("B-2", DataTables("商品档案").DataRows(0)("SKU"))
    End Sub

    <Fact>
    Public Sub TrayIconShowsTheMainWindow()
        OpenProject()
        Dim nfi = CType(Foxtable.Host.PartType("001_My").GetField("TrayIcon").GetValue(Nothing), NotifyIcon)
        Assert.True(nfi.Visible)
        BaseMainForm.Visible = False
        ' What the tray does on a double click.
        GetType(NotifyIcon).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(nfi, {EventArgs.Empty})
        Assert.True(BaseMainForm.Visible)
        ' At close the icon goes.
        BaseMainForm.Close()
        Assert.False(nfi.Visible)
    End Sub
End Class

Imports System.IO
Imports Xunit

''' <summary>The form update: version, registration (unregistered here), shops and users.</summary>
Public Class UpdateFormTests

    Private Shared Function Upd() As Foxtable.WinForm.Form
        Dim f = Forms("update")
        f.Open()
        Return f
    End Function

    Private Shared Sub Menu(name As String)
        Upd().Strips("menu").Items(name).PerformClick()
    End Sub

    <Fact>
    Public Sub VersionAndUnregisteredState()
        Dim dir = OpenProject()
        Dim f = Upd()
        Assert.Equal("版本号:V1.0_" & PublishDate().ToString("yy.MM.dd") & ".01", f.Controls("vison").Text)
        Assert.Equal("未注册版", f.Controls("TextBox3").Value)
        ' The machine code needs both boxes.
        f.Controls("生成机器码").PerformClick()
        Assert.Contains("请输入完整的注册信息", Messages)
        f.Controls("TextBox1").Value = "王五"
        f.Controls("TextBox2").Value = "13800000000"
        f.Controls("生成机器码").PerformClick()
        Assert.Equal("王五#13800000000#" & ComputerId, f.Controls("TextBox3").Value)
        ' A key file must be named ozonkey: another is refused and nothing is registered.
        Dim wrong = Path.Combine(dir, "注册.txt")
        File.WriteAllText(wrong, "x")
        FileToOpen = wrong
        f.Controls("导入密钥").PerformClick()
        Assert.Contains("注册文件格式不对，请填写注册信息，重新提交给我们！", Messages)
        Assert.False(File.Exists(dir & "dbbak\ozonkey.txt"))
        Assert.True(File.Exists(wrong))
        ' The download link is handed to the system.
        f.Controls("下载新版").PerformClick()
        Assert.Contains("Process.Start(""http://www.vendor.example/download"")", Syscmd.Log)
    End Sub

    ''' <summary>A user's click on a page's tab of TabControl1.</summary>
    Private Shared Sub ClickTab(index As Integer)
        TestHost.ClickTab(CType(CType(Upd().Controls("TabControl1"), Foxtable.WinForm.Control).Base, TabControl), index)
    End Sub

    <Fact>
    Public Sub KeyPageOnlyThroughTheAdminEntry()
        OpenProject()
        Dim tabs = Upd().Controls("TabControl1")
        ClickTab(2)
        Assert.Equal(0, tabs.SelectedIndex)
        ' The admin entry without its trigger text changes nothing; the code's own SelectedIndex still gets there.
        Upd().Controls("Label3").PerformClick()
        Assert.Equal(0, tabs.SelectedIndex)
        tabs.SelectedIndex = 2
        Assert.Equal(2, tabs.SelectedIndex)
    End Sub

    <Fact>
    Public Sub ShopsPageShowsItsStripAddCheckSaveAndCancel()
        OpenProject()
        Foxtable.OO_00oOO._ribbonTabs.Tabs.Select(Function(t) t.Find("ProjectSoftwareVersion")).First(Function(i) i IsNot Nothing).PerformClick()
        Dim f = Upd()
        Dim shops = Tables("店铺管理")
        ClickTab(1)
        Assert.True(f.Strips("menu").Visible)
        Menu("Menu_xz")
        Assert.True(shops.AllowEdit)
        Assert.Equal(1, shops.Count)
        Assert.True(f.Strips("menu").Items("Menu_bc").Enabled)
        ' Saving checks the fields and stays in edit mode while one is missing.
        Menu("Menu_bc")
        Assert.Contains("店铺名称不可为空！", Messages)
        Assert.True(f.Strips("menu").Items("Menu_bc").Enabled)
        ' No tab change while editing.
        f.Controls("TabControl2").SelectedIndex = 1
        Assert.Equal(0, f.Controls("TabControl2").SelectedIndex)
        Assert.Contains("请保存当前操作的数据后再试！", Messages)
        shops.Current("ozonname") = "北店"
        shops.Current("ClientId") = "1001"
        Menu("Menu_bc")
        Assert.Contains("店铺密钥不可为空！", Messages)
        shops.Current("ApiKey") = "key-north"
        Menu("Menu_bc")
        Assert.False(shops.AllowEdit)
        Assert.False(f.Strips("menu").Items("Menu_bc").Enabled)
        Assert.Equal(1, CInt(Sql("SELECT count(*) FROM 店铺管理 WHERE ApiKey = 'key-north'")))
        Assert.Equal("1001", Vars("OZ_ClientId"))
        ' Cancel drops what was changed since.
        Menu("Menu_xg")
        shops.Current("ozonname") = "改名"
        Menu("Menu_qx")
        Assert.Equal("北店", shops.Current("ozonname"))
        Assert.False(shops.AllowEdit)
        ' Leaving the page hides the strip.
        ClickTab(0)
        Assert.False(f.Strips("menu").Visible)
    End Sub

    ''' <summary>The stored password is a PBKDF2 hash of that password with the stored salt.</summary>
    Private Sub AssertHashOf(password As String, stored As String)
        Dim parts = stored.Split("$"c)
        Assert.Equal("PBKDF2", parts(0))
        Dim hash = New Security.Cryptography.Rfc2898DeriveBytes(password, Convert.FromBase64String(parts(1)), 100000, Security.Cryptography.HashAlgorithmName.SHA256).GetBytes(32)
        Assert.Equal(Convert.ToBase64String(hash), parts(2))
    End Sub

    <Fact>
    Public Sub UserPasswordIsStoredHashed()
        OpenProject()
        Dim f = Upd()
        f.Controls("TabControl2").SelectedIndex = 1
        Dim users = Tables("用户管理")
        Menu("Menu_xz")
        users.Current("用户姓名") = "张三"
        users.Current("用户密码") = "pass1234"
        users.Current("公司名称") = "义乌小店"
        Menu("Menu_bc")
        Assert.Contains("发运人信息不可为空！", Messages)
        users.Current("发运人") = "张三"
        users.Current("发运人电话") = "+79001234567"
        Menu("Menu_bc")
        Dim stored = CStr(Sql("SELECT 用户密码 FROM 用户管理"))
        AssertHashOf("pass1234", stored)
        ' Saving again keeps it, not hashed twice.
        Menu("Menu_xg")
        Menu("Menu_bc")
        Assert.Equal(stored, CStr(Sql("SELECT 用户密码 FROM 用户管理")))
        ' A password an earlier version stored encrypted is hashed from its plain text.
        Menu("Menu_xg")
        users.Current("用户密码") = EncryptText("old1234", "USER_PWD_KEY_PLACEHOLDER", "USER_PWD_SALT_PLACEHOLDER")
        Menu("Menu_bc")
        AssertHashOf("old1234", CStr(Sql("SELECT 用户密码 FROM 用户管理")))
    End Sub
End Class

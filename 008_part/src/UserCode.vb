' Event handlers for a Foxtable project that covers four areas: license registration, the main
' order and stock form (handlers named Ozon_), a product picker drop-down (Skucz_) and shop/user
' maintenance (Update_). The license path runs in three steps: one handler builds a machine code
' from two text boxes plus ComputerId, a second encrypts that code with a date into ozonkey.txt,
' and a load handler decrypts the installed copy and checks its third #-field against ComputerId.
' On the main form, the selected page of TabControl2 decides which filter controls and menu items
' show and which table Btn_cx queries. Most combo, key and menu handlers end by clicking Btn_cx,
' so that handler is the single refresh path. Option Compare Text makes the = and <> string tests
' below ignore case.
Option Compare Text
Imports Foxtable

Public Module UserCode

    ''' <summary>
    ''' Installs a license file the user picks. Cancelling the dialog leaves path Nothing, and the =
    ''' Nothing test also treats an empty string as no choice. The ozonkey test looks at the whole
    ''' path text, folders included. String.Contains ignores Option Compare, so that test is
    ''' case-sensitive.
    ''' </summary>
    Sub AA3dkXpJUmXRn34YD(e As Foxtable.ControlEventArgs)
        Dim dg As New OpenFileDialog()
        Dim path As String
        If dg.ShowDialog = DialogResult.OK Then
            path = dg.FileName
        End If
        If path = Nothing Then Exit Sub

        If Not path.Contains("ozonkey") Then
            MessageBox.Show("注册文件格式不对，请填写注册信息，重新提交给我们！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Overwrites any license already installed. dbbak\ozonkey.txt is the same file the load
        ' handler A1V6PAwzkjbTEioe8 decrypts and checks against ComputerId.
        FileSys.CopyFile(path, ProjectPath & "dbbak\ozonkey.txt", True)
        MessageBox.Show("注册成功，系统将自动关闭，请重新打开软件！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' The picked source file is removed after the copy, so only the dbbak copy remains. The
        ' project then closes, and the new license is only read on the next start.
        If FileSys.FileExists(path) Then
            FileSys.DeleteFile(path)
        End If
        Syscmd.Project.Exit(False)
    End Sub

    ''' <summary>
    ''' Moves TabControl1 to page 2 only when three checks all pass: TextBox3 holds one exact value,
    ''' and two masked prompts each match a fixed value. A cancelled prompt or any mismatch returns
    ''' with no change. Under Option Compare Text, all three comparisons ignore case.
    ''' </summary>
    Sub AS3PMLFpekRrNtGsM(e As Foxtable.ControlEventArgs)
        If e.Form.Controls("TextBox3").Text <> "ADMIN_TRIGGER_PLACEHOLDER" Then Exit Sub

        Dim text1, text2 As String
        If Not InputPassword(text1, "提示", "请输入管理员！") Then Exit Sub

        If text1 = "admin@vendor.example" Then
            If Not InputPassword(text2, "提示", "请输入验证码！") Then Exit Sub
            If text2 = "FILE_PASSWORD_PLACEHOLDER" Then
                e.Form.Controls("TabControl1").SelectedIndex = 2
            Else
                Exit Sub
            End If
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the shop list from the ozonname column every time the box drops down, so shops
    ''' added in 店铺管理 show up without reloading the form.
    ''' </summary>
    Sub Ozon_ShopCombo_DropDown(e As Foxtable.ControlEventArgs)
        Dim cmb店铺 As WinForm.ComboBox = e.Form.Controls("cmb店铺")
        Dim str店铺 As String = ""
        Try
            ' A failed query is swallowed and str店铺 stays empty. The list then holds only the 全部店铺
            ' entry, which the query and menu handlers treat as every shop.
            str店铺 = DataTables("店铺管理").SQLGetComboListString("ozonname", "", "")
        Catch
        End Try
        cmb店铺.ComboList = "全部店铺|" & str店铺

    End Sub

    ''' <summary>
    ''' Produces the license file that A1V6PAwzkjbTEioe8 later reads. The plain text is TextBox4
    ''' &amp; "#" &amp; the effective date. The reader splits on # and compares field 2 with
    ''' ComputerId, so TextBox4 must hold the machine code that Aaw1frKAommRXofAy builds
    ''' (name#second field#ComputerId), with the date appended as a fourth field.
    ''' </summary>
    Sub A0coFzh6fnf1SKcIB(e As Foxtable.ControlEventArgs)
        ' DateTimePicker text compared with Nothing is also true for an empty string, so a cleared
        ' picker stops here before any file is written.
        If e.Form.Controls("DateTimePicker1").Text = Nothing Then
            MessageBox.Show("生效日期不可为空！")
            Exit Sub
        End If
        Dim time As String = e.Form.Controls("DateTimePicker1").Text
        Dim text As String = e.Form.Controls("TextBox4").Text & "#" & time
        Dim secret As String

        ' The key and salt must stay identical to the pair DecryptText uses in A1V6PAwzkjbTEioe8,
        ' or a registered machine fails to read its license.
        secret = EncryptText(text, "LICENSE_KEY_PLACEHOLDER", "LICENSE_SALT_PLACEHOLDER")

        Dim path As String = ProjectPath & "ozonkey1.txt"
        FileSys.WriteAllText(path, secret, False)

        ' Encrypts the whole intermediate file into ozonkey.txt. The file password must match the
        ' one DecryptFile uses at load.
        EncryptFile(path, ProjectPath & "ozonkey.txt", "FILE_PASSWORD_PLACEHOLDER")
        ' The intermediate ozonkey1.txt holds the text-encrypted license before file encryption.
        ' It is removed permanently, bypassing the recycle bin, so only the file-encrypted copy is
        ' left for sending.
        If FileSys.FileExists(ProjectPath & "ozonkey1.txt") Then
            FileSys.DeleteFile(ProjectPath & "ozonkey1.txt", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        End If

        MessageBox.Show("密钥文件已生成，请发给使用者注册！")

    End Sub

    ''' <summary>
    ''' Shows or hides the category tree panel of the picker form and swaps the button icon to match
    ''' the new state.
    ''' </summary>
    Sub Skucz_CategoryButton_Click(e As Foxtable.ControlEventArgs)
        Dim sc2 As WinForm.SplitContainer = e.Form.Controls("SplitContainer2")

        Dim btnzk As WinForm.Button = e.Form.Controls("Btn_zk")

        If sc2.Panel1.Collapsed Then
            sc2.Panel1.Collapsed = False
            btnzk.Image = GetImage("nex4.Ico")
        Else
            sc2.Panel1.Collapsed = True
            btnzk.Image = GetImage("nex1.Ico")
        End If

    End Sub

    ''' <summary>
    ''' Fill with "where 1=2" returns no rows, so Table6 gets its columns and widths at load but
    ''' stays empty until the 物料需求 menu item (Menu_mrp) fills it.
    ''' </summary>
    Sub Ozon_AfterLoad(e As Foxtable.FormEventArgs)
        Dim sql6 As String = "select sku as 商品编码,商品名称,规格型号,单位,结存数量,采购在途,订单数量,缺货数量,计划数量,可用数量,备注 from 物料分析表 where 1=2"
        Tables(e.Form.Name & "_Table6").Fill(sql6, "ozdb", True)
        Tables(e.Form.Name & "_Table6").SetColVisibleWidth("商品编码|100|商品名称|180|规格型号|220|单位|50|结存数量|70|采购在途|70|订单数量|70|缺货数量|70|计划数量|70|可用数量|70|备注|100")

        ' Gives the ten grids named Form_Table1 to Form_Table10 one header height. Table1, the
        ' order grid, gets 50-pixel rows and the others 24.
        For i As Integer = 1 To 10
            Dim table1 As Foxtable.Table = Tables(e.Form.Name & "_Table" & i)
            table1.SetHeaderRowHeight(24)
            If i = 1 Then
                table1.DefaultRowHeight = 50
            Else
                table1.DefaultRowHeight = 24
            End If
            table1.ExtendLastCol = True
        Next

        ' Table3 is filtered to rows with no sku, so it opens with only blank rows.
        Tables(e.Form.Name & "_Table3").Filter = "sku is null"

        ' Runs the query handler once, so whichever TabControl2 page is current opens with data.
        e.Form.Controls("Btn_cx").PerformClick

        ' Relative paths stored in the 图片 column of OZON订单 resolve under the photos folder.
        DataTables("OZON订单").DataCols("图片").DefaultFolder = ProjectPath & "photos"
    End Sub

    ''' <summary>
    ''' Picks the label of the 登录 button by whether dbbak\zsdb.txt exists: 登录 when it does, 配置 when
    ''' it does not.
    ''' </summary>
    Sub Ozon_BeforeLoad(e As Foxtable.FormEventArgs)
        If FileSys.FileExists(ProjectPath & "dbbak\zsdb.txt") Then
            e.Form.Controls("登录").Text = "登录"
        Else
            e.Form.Controls("登录").Text = "配置"
        End If


        Dim sql1 As New SQLCommand

        sql1.ConnectionName = "ozdb"
        ' Empty and null categories are left out, so the tree gets no blank node.
        sql1.CommandText = "Select Distinct 商品分类 From 商品档案 Where 商品分类 Is Not Null And 商品分类 <> ''"
        Dim dt1 As Foxtable.DataTable = sql1.ExecuteReader(False)
        Dim treeview1 As WinForm.TreeView = e.Form.Controls("TreeView1")
        treeview1.Nodes.Clear() '清空原有树视图
        ' With no categories the tree stays empty and has no 全部 node either.
        ' Ozon_CategoryTree_AfterSelect then never runs for it.
        If dt1.DataRows.Count > 0 Then
            treeview1.BuildTree(dt1, "商品分类", "", "")
            ' 全部 is inserted at the top after building. Ozon_CategoryTree_AfterSelect matches this
            ' exact text and drops the category condition for it.
            treeview1.Nodes.Insert("全部", 0)  '插入“全部”节点
            treeview1.ExpandAll()   '展开所有节点
        End If


        ' Only downmd is tested. The four folders are created together when it is missing, and
        ' photos, logtxt and dbbak are not checked on their own.
        If Not FileSys.DirectoryExists(ProjectPath & "downmd") Then
            FileSys.CreateDirectory(ProjectPath & "downmd")
            FileSys.CreateDirectory(ProjectPath & "photos")
            FileSys.CreateDirectory(ProjectPath & "logtxt")
            FileSys.CreateDirectory(ProjectPath & "dbbak")
        End If
    End Sub

    ''' <summary>
    ''' Centres the 280×200 Panel3 over PictureBox2. The / operator gives a Double, which converts
    ''' back to Integer with banker's rounding. Example: a picture 1001×600 gives x=721, y=400, so
    ''' the panel is set to 360,200, since 360.5 rounds to the even 360. A picture smaller than the
    ''' panel gives negative offsets.
    ''' </summary>
    Sub Ozon_SizeChanged(e As Foxtable.FormEventArgs)
        Dim panel As WinForm.Panel = e.Form.Controls("Panel3")
        Dim picture1 As WinForm.PictureBox = e.Form.Controls("PictureBox2")

        Dim x As Integer = picture1.Width - 280
        Dim y As Integer = picture1.Height - 200
        panel.SetBounds(x / 2, y / 2, 280, 200)
    End Sub

    ''' <summary>
    ''' Builds the machine code the user sends in for registration. = Nothing also rejects empty
    ''' text, so both boxes must hold something.
    ''' </summary>
    Sub Aaw1frKAommRXofAy(e As Foxtable.ControlEventArgs)
        If e.Form.Controls("TextBox1").value = Nothing Or e.Form.Controls("TextBox2").value = Nothing Then
            MessageBox.Show("请输入完整的注册信息", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim text1 As String = e.Form.Controls("TextBox1").value
        Dim text2 As String = e.Form.Controls("TextBox2").value
        ' Format is text1#text2#ComputerId. A1V6PAwzkjbTEioe8 splits the license on # and reads
        ' fields 0, 1 and 2, so a # typed into either box shifts ComputerId out of position 2 and
        ' the license no longer matches.
        e.Form.Controls("TextBox3").Value = text1 & "#" & text2 & "#" & ComputerId
        MessageBox.Show("请把生成的机器码通过微信发给我们，我们会在第一时间帮您办理注册工作！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Shows the version from the publish date as two-digit year, month and day, for example
    ''' V1.0_yy.MM.dd.01. It then checks any installed license and styles the form's two record
    ''' grids and two tables.
    ''' </summary>
    Sub A1V6PAwzkjbTEioe8(e As Foxtable.FormEventArgs)
        Dim vison As WinForm.Label = e.Form.Controls("vison")
        vison.Text = "版本号:V1.0_" & Format(PublishDate(), "yy.MM.dd") & ".01"

        Dim Label3 As WinForm.Label = e.Form.Controls("Label3")
        ' Without a license file the three boxes keep whatever the form designer gave them. Only
        ' an existing file sets them to registered or unregistered values.
        If FileSys.FileExists(ProjectPath & "dbbak\ozonkey.txt") Then
            Dim stemp1 As String
            Dim stemp2 As String
            Dim sarr() As String
            ' Reverses the two layers in the opposite order from the generator: file decryption
            ' into ozonkey1.txt first, then text decryption with the same key and salt.
            DecryptFile(ProjectPath & "dbbak\ozonkey.txt", ProjectPath & "dbbak\ozonkey1.txt", "FILE_PASSWORD_PLACEHOLDER")

            stemp1 = FileSys.ReadAllText(ProjectPath & "dbbak\ozonkey1.txt")
            stemp2 = DecryptText(stemp1, "LICENSE_KEY_PLACEHOLDER", "LICENSE_SALT_PLACEHOLDER")
            ' Expected layout is name#second field#ComputerId#date. A decrypted text with fewer
            ' than three #-separated fields makes sarr(2) throw.
            sarr = stemp2.Split("#"c)
            ' A license made for another machine shows as unregistered and blanks the two name
            ' boxes. Under Option Compare Text the id comparison ignores case.
            If sarr(2) <> ComputerId Then
                e.Form.Controls("TextBox1").Value = Nothing
                e.Form.Controls("TextBox2").Value = Nothing
                e.Form.Controls("TextBox3").Value = "未注册版"
            Else
                e.Form.Controls("TextBox1").Value = sarr(0)
                e.Form.Controls("TextBox2").Value = sarr(1)
                e.Form.Controls("TextBox3").Value = "正式注册版"
            End If

        End If


        ' Styles RecordGrid1 and RecordGrid2 through their late-bound base controls, which are
        ' C1FlexGrid grids. Each gets a light blue fixed area, 24-pixel rows, no selection
        ' highlight, an 85-pixel first column and grey cell borders. index simply follows the loop
        ' counter.
        Dim index As Integer = 0

        Dim i As Integer = 0
        For i = 1 To 2
            index += 1
            Dim controls As String = "RecordGrid" & index
            Dim grid1 As Object = e.Form.Controls(controls).BaseControl
            grid1.Styles.Fixed.BackColor = System.Drawing.Color.AliceBlue

            For Each row As Object In grid1.Rows
                row.height = 24
            Next
            grid1.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
            grid1.Cols(0).width = 85
            grid1.styles.Normal.Border.Color = System.Drawing.Color.DimGray
        Next

        Dim index1 As Integer = 0
        Dim j As Integer = 0
        ' Applies the shared header height, row height and last-column stretch to this form's
        ' Table1 and Table2.
        For j = 1 To 2
            index1 += 1
            Dim table1 As Foxtable.Table = Tables(e.Form.Name & "_Table" & index1)
            table1.SetHeaderRowHeight(24)
            table1.DefaultRowHeight = 24
            table1.ExtendLastCol = True
        Next


    End Sub

    ''' <summary>
    ''' Edit state machine for the shop and user grids. 新增 (xz) and 修改 (xg) turn editing on and
    ''' enable only 取消 (qx) and 保存 (bc); cancel and a successful save turn it back off.
    ''' Update_ShopUserTabs_TabPageChanging reads Menu_bc.Enabled to block page changes mid-edit, so
    ''' these four Enabled flags must stay consistent.
    ''' </summary>
    Sub Update_Menu_ItemClick(e As Foxtable.StripItemEventArgs)
        Dim tabcrl As WinForm.TabControl = e.Form.Controls("TabControl2")
        Dim tableName As String

        ' Page 0 of TabControl2 edits shops. Any other page edits users.
        If tabcrl.SelectedIndex = 0 Then
            tableName = "店铺管理"
        Else
            tableName = "用户管理"
        End If
        Dim sitem_xz As WinForm.StripItem = e.Form.Strips("menu").Items("Menu_xz")
        Dim sitem_xg As WinForm.StripItem = e.Form.Strips("menu").Items("Menu_xg")
        Dim sitem_qx As WinForm.StripItem = e.Form.Strips("menu").Items("Menu_qx")
        Dim sitem_bc As WinForm.StripItem = e.Form.Strips("menu").Items("Menu_bc")


        Select Case e.StripItem.Name
            Case "Menu_xz"
                Tables(tableName).AllowEdit = True
                Tables(tableName).AddNew()
                sitem_xz.Enabled = False
                sitem_xg.Enabled = False
                sitem_qx.Enabled = True
                sitem_bc.Enabled = True
            Case "Menu_xg"
                Tables(tableName).AllowEdit = True
                sitem_xz.Enabled = False
                sitem_xg.Enabled = False
                sitem_qx.Enabled = True
                sitem_bc.Enabled = True
            Case "Menu_qx"
                ' RejectChanges works on the whole DataTable, so every unsaved edit is undone,
                ' rows added by 新增 included, not just the current row.
                DataTables(tableName).RejectChanges()
                Tables(tableName).AllowEdit = False
                sitem_xz.Enabled = True
                sitem_xg.Enabled = True
                sitem_qx.Enabled = False
                sitem_bc.Enabled = False

            Case "Menu_bc"
                If tableName = "店铺管理" Then
                    ' The shop row's keys are passed to the OZ店铺 function with the 保存 action
                    ' before the null checks below. Any error in reading columns or in the call is
                    ' swallowed, so a failure here still lets the checks and the row save run.
                    Try
                        Dim row1 As Row = Tables("店铺管理").Current
                        If row1 IsNot Nothing Then
                            Dim clientid As String = ""
                            Dim apikey As String = ""
                            Dim ozonname As String = ""

                            Try

                                clientid = row1("ClientId").ToString.Trim
                                apikey = row1("ApiKey").ToString.Trim
                            Catch
                            End Try
                            Try
                                ozonname = row1("ozonname").ToString.Trim

                            Catch
                            End Try


                            ' String > "" is true for any non-empty string, so the call needs both
                            ' ClientId and ApiKey present after trimming. The shop name may still
                            ' be blank at this point.
                            If clientid > "" AndAlso apikey > "" Then
                                Functions.Execute("OZ店铺", New Object() {"保存", ozonname, clientid, apikey})
                            End If

                        End If
                    Catch
                    End Try

                    ' Each failed check returns with editing still on and Menu_bc enabled, so the
                    ' user can correct the row and save again.
                    If Tables("店铺管理").Current.IsNull("ozonname") Then
                        MessageBox.Show("店铺名称不可为空！", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    If Tables("店铺管理").Current.IsNull("ClientId") Then
                        MessageBox.Show("店铺ID不可为空！", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    If Tables("店铺管理").Current.IsNull("ApiKey") Then
                        MessageBox.Show("店铺密钥不可为空！", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    ' Only the current shop row is saved. Rows edited elsewhere in the grid are
                    ' not saved by this call.
                    Tables("店铺管理").Current.Save()

                Else
                    ' Or evaluates both IsNull calls. Either the shipper name or the shipper phone
                    ' being empty is enough to stop the save.
                    If Tables("用户管理").Current.IsNull("发运人") Or Tables("用户管理").Current.IsNull("发运人电话") Then
                        MessageBox.Show("发运人信息不可为空！", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If

                    If Tables("用户管理").Current.IsNull("用户姓名") Then
                        MessageBox.Show("用户姓名不可为空！", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If

                    If Tables("用户管理").Current.IsNull("用户密码") Then
                        MessageBox.Show("用户密码不可为空！", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If

                    If Tables("用户管理").Current.IsNull("公司名称") Then
                        MessageBox.Show("公司名称不可为空！", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                    Try

                        Dim row1 As Row = Tables("用户管理").Current
                        If row1 IsNot Nothing Then
                            Dim stored

                            Dim password As String
                            Dim decrypted As String
                            ' The password is stored as a salted hash ("PBKDF2$salt$hash"), which
                            ' cannot be turned back into the password. A value already in that form
                            ' is kept as is, so a second save does not hash twice. A password that
                            ' an earlier version stored encrypted is decrypted first and then hashed.
                            password = row1("用户密码")
                            '解码
                            decrypted = DecryptText(password, "USER_PWD_KEY_PLACEHOLDER", "USER_PWD_SALT_PLACEHOLDER")
                            ' An empty result or an unchanged text means the value was not in the
                            ' old encrypted form, so the original text is kept.
                            If decrypted <> "" AndAlso decrypted <> password Then password = decrypted
                            '加盐哈希
                            stored = password
                            ' StartsWith here is case-sensitive, so only the exact PBKDF2$ prefix
                            ' counts as already hashed.
                            If Not password.StartsWith("PBKDF2$") Then
                                Dim salt(15) As Byte
                                System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(salt)
                                ' salt(15) declares 16 bytes. With 100,000 SHA-256 iterations and
                                ' 32 output bytes, Base64 gives 24 characters for the salt and 44
                                ' for the hash. The stored value is therefore 7+24+1+44 = 76
                                ' characters, and the 用户密码 column must hold that length.
                                Dim hash As Byte() = New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt, 100000, System.Security.Cryptography.HashAlgorithmName.SHA256).GetBytes(32)
                                stored = "PBKDF2$" & Convert.ToBase64String(salt) & "$" & Convert.ToBase64String(hash)
                            End If
                            row1("用户密码") = stored

                            row1.Save()
                        End If

                    Catch ex As Exception
                        ' A failed save keeps the edit state on, so the row can be saved again.
                        MessageBox.Show("保存失败：" & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End Try
                End If
                ' Reached only after a save has gone through. It ends edit mode, restores the menu
                ' to 新增/修改, and drops any filter on the edited table.
                Tables(tableName).AllowEdit = False
                sitem_xz.Enabled = True
                sitem_xg.Enabled = True
                sitem_qx.Enabled = False
                sitem_bc.Enabled = False
                Tables(tableName).Filter = ""

        End Select

    End Sub


    ''' <summary>
    ''' Prepares the picker. The grid gets its active-product columns with no rows (1=2), and the
    ''' category tree is built with 全部 inserted as the first node.
    ''' </summary>
    Sub Skucz_AfterLoad(e As Foxtable.FormEventArgs)
        Dim skuTable As Table = Tables("skucz_Table1")
        Dim sql As String = "select sku as 商品编码,商品名称,规格型号,状态 from 商品档案 where 1=2"
        skuTable.Fill(sql, "ozdb", True)
        skuTable.SetColVisibleWidth("商品编码|110|商品名称|150|规格型号|180")
        skuTable.SetHeaderRowHeight(24)
        skuTable.DefaultRowHeight = 24
        skuTable.ExtendLastCol = True

        Dim sqlg As New SQLCommand()

        sqlg.ConnectionName = "ozdb"
        ' GROUP BY also returns a group for rows whose category is null.
        sqlg.CommandText = "select 商品分类 From 商品档案 group by 商品分类"
        Dim dtg As Foxtable.DataTable = sqlg.ExecuteReader(False)

        Dim tv As WinForm.TreeView = e.Form.Controls("TreeView1")
        tv.BuildTree(dtg, "商品分类", "", "")
        tv.Nodes.Insert("全部", 0)

        ' Selecting 全部 lets the tree's AfterSelect handler fill the grid with every active
        ' product.
        tv.SelectedNode = tv.Nodes(0)

        ' Saves the name of the table that opened the drop-down. Skucz_OkButton_Click later reads
        ' it back from TextBox2 to find the rows to write into.
        e.Form.Controls("TextBox2").Value = e.Form.DropTable.Name

    End Sub

    ''' <summary>
    ''' Btn_cxk, the button Ozon_CollapseCategoryButton_Click updates, becomes visible only once the
    ''' form is shown.
    ''' </summary>
    Sub Ozon_Shown(e As Foxtable.FormEventArgs)
        e.Form.Controls("Btn_cxk").Visible = True
    End Sub

    ''' <summary>
    ''' Narrows the picker grid as the user types. Quotes are doubled so text like O'Neil becomes
    ''' 'O''Neil' inside the filter. Only 使用中 products ever show, and empty text shows all of them.
    ''' </summary>
    Sub Skucz_DropDownOpened(e As Foxtable.FormEventArgs)
        Dim text As String = e.Form.DropDownBox.Text

        Dim table1 As Table = Tables("skucz_Table1")

        If text = "" Then
            table1.Filter = "状态 = '使用中'"
        Else
            text = text.Replace("'", "''")
            table1.Filter = "(商品编码 like '%" & text & "%' or 商品名称 Like '%" & text & "%' or 规格型号 like '%" & text & "%') and 状态 = '使用中'"
        End If

        ' Puts focus back in the drop-down box so typing carries on after the filter is applied.
        e.Form.DropDownBox.Select()
    End Sub

    ''' <summary>
    ''' Handles the single-pick case only: it acts when no rows are checked and the drop-down closed
    ''' with a selection. Multi-select results are written by Skucz_OkButton_Click.
    ''' </summary>
    Sub Skucz_DropDownClosed(e As Foxtable.DropDownClosedEventArgs)

        Dim checkedCount As Integer = 0
        For Each r As Row In Tables("skucz_Table1").GetCheckedRows
            checkedCount = checkedCount + 1
        Next

        If checkedCount = 0 AndAlso e.Selected Then
            ' The typed search text is cleared before the picked code is assigned as Value.
            e.Form.DropDownBox.Text = Nothing
            Dim table1 As Table = Tables("skucz_Table1")
            If Not table1.Current Is Nothing Then
                e.Form.DropDownBox.Value = table1.Current("商品编码")
                ' Inside a grid cell FinishEditing commits the cell. For a form-bound box
                ' WriteValue writes the value into its bound field.
                If Not e.Form.DropTable Is Nothing Then
                    e.Form.DropTable.FinishEditing()
                Else
                    e.Form.DropDownBox.WriteValue()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The detail panel can only be toggled on pages 0, 2 and 3 of TabControl2.
    ''' Ozon_Tabs_SelectedIndexChanged collapses it on pages 1, 4, 5 and 6.
    ''' </summary>
    Sub Ozon_DetailButton_Click(e As Foxtable.ControlEventArgs)
        Dim tabcrl As WinForm.TabControl = e.Form.Controls("TabControl2")

        If tabcrl.SelectedIndex = 0 Or tabcrl.SelectedIndex = 2 Or tabcrl.SelectedIndex = 3 Then
            Dim sc5 As WinForm.SplitContainer = e.Form.Controls("SplitContainer5")
            Dim btnzk As WinForm.Button = e.Form.Controls("Btn_zk")
            If sc5.Panel2.Collapsed Then
                sc5.Panel2.Collapsed = False
                btnzk.Image = GetImage("nex7.Ico")
            Else
                sc5.Panel2.Collapsed = True
                btnzk.Image = GetImage("nex8.Ico")
            End If
        Else
            MessageBox.Show("只有在主页、订货、盘点三个界面下才可以操作！")
        End If
    End Sub

    Sub Ozon_FulfilmentCombo_DropDown(e As Foxtable.ControlEventArgs)
        Dim cmb履约 As WinForm.ComboBox = e.Form.Controls("cmb履约")

        cmb履约.ComboList = "全部|FBS|FBO"

    End Sub
    ''' <summary>
    ''' Reloads 商品档案 for the chosen category combined with the status combo. Example: node 灯具 with
    ''' status 使用中 gives 商品分类 = '灯具' and 状态= '使用中'. A status text other than the three listed, such
    ''' as an order status left from another page, adds no status condition.
    ''' </summary>
    Sub Ozon_CategoryTree_AfterSelect(e As Foxtable.TreeViewEventArgs)
        Dim treeview1 As WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node As WinForm.TreeNode = treeview1.SelectedNode
        Dim filter1 As String = ""

        Dim cmb状态 As WinForm.ComboBox = e.Form.Controls("cmb状态")
        If cmb状态.Text = "全部" Then
            filter1 = ""
        ElseIf cmb状态.Text = "使用中" Then
            filter1 = "状态= '使用中'"
        ElseIf cmb状态.Text = "已停用" Then
            filter1 = "状态= '已停用'"
        End If

        ' 全部 drops the category condition, so only the status part, if any, limits the load.
        If node.Text = "全部" Then
            DataTables("商品档案").LoadFilter = filter1
            ' LoadFilter restricts which rows Load fetches from the database. The same text is
            ' then applied as the grid filter on Table10.
            DataTables("商品档案").Load(True)
            Tables(e.Form.Name & "_Table10").Filter = filter1
            Exit Sub
        End If

        Dim filter2 As String = "商品分类 = '" & node.Text.Replace("'", "''") & "'"

        If filter1 = "" Then
            filter1 = filter2
        Else
            filter1 = filter2 & " and " & filter1
        End If
        DataTables("商品档案").LoadFilter = filter1
        DataTables("商品档案").Load(True)
        Tables(e.Form.Name & "_Table10").Filter = filter1
    End Sub

    Sub Ozon_ShopCombo_SelectedIndexChanged(e As Foxtable.ControlEventArgs)
        e.Form.Controls("Btn_cx").PerformClick
    End Sub

    Sub Ozon_StatusCombo_SelectedIndexChanged(e As Foxtable.ControlEventArgs)
        e.Form.Controls("Btn_cx").PerformClick
    End Sub

    ''' <summary>
    ''' Page 0 gets order statuses, page 3 stock-count statuses and page 6 product statuses. Pages
    ''' 1, 2, 4 and 5 all fall to the 未入库/已入库 list.
    ''' </summary>
    Sub Ozon_StatusCombo_DropDown(e As Foxtable.ControlEventArgs)
        Dim cmb状态 As WinForm.ComboBox = e.Form.Controls("cmb状态")
        If e.Form.Controls("TabControl2").SelectedIndex = 0 Then
            cmb状态.ComboList = "全部|等待备货|等待打包|已打包|已发运|已签收|已取消|其他"
        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 3 Then '盘点
            cmb状态.ComboList = "全部|未调整|已调整"
        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 6 Then '商品档案
            cmb状态.ComboList = "全部|使用中|已停用"
        Else
            cmb状态.ComboList = "全部|未入库|已入库"
        End If

    End Sub

    ''' <summary>
    ''' Switches the picker between single and multi-select. Checks are cleared on every change, so
    ''' a later multi-select never starts with leftover ticks.
    ''' </summary>
    Sub Skucz_MultiSelectCheckBox_CheckedChanged(e As Foxtable.ControlEventArgs)
        Dim ckbox As WinForm.CheckBox = e.Form.Controls("CheckBox1")
        If ckbox.Checked Then
            Tables(e.Form.Name & "_Table1").ShowCheckBox = True
        Else
            Tables(e.Form.Name & "_Table1").ShowCheckBox = False
        End If
        Tables(e.Form.Name & "_Table1").ClearCheckedRows
    End Sub

    ''' <summary>
    ''' Builds one filter for the grid on the current TabControl2 page. filter1 starts as 1=1, so
    ''' later parts join with and, and the &gt; "" guards always add And. Example on page 0 with
    ''' shop A and status 等待打包, no dates and no keyword: 1=1 and [店铺] = 'A' and [订单状态] = '等待打包'.
    ''' Quotes in typed text are doubled.
    ''' </summary>
    Sub Ozon_QueryButton_Click(e As Foxtable.ControlEventArgs)
        Dim filter1 As String = "1=1"
        Dim label1 As WinForm.Label = e.Form.Controls("记录数")

        If e.Form.Controls("TabControl2").SelectedIndex = 0 Then '订单头
            Dim cmb店铺 As Object = e.Form.Controls("cmb店铺")
            If cmb店铺.Value IsNot Nothing AndAlso cmb店铺.Value <> "全部店铺" Then
                filter1 = filter1 & " and [店铺] = '" & CType(cmb店铺.Value, String).Replace("'", "''") & "'"
            End If
            cmb店铺 = Nothing

            Dim cmb状态 As Object = e.Form.Controls("cmb状态")
            If cmb状态.Value IsNot Nothing AndAlso cmb状态.Value <> "全部" Then
                filter1 = filter1 & " and [订单状态] = '" & cmb状态.Value & "'"
            End If
            cmb状态 = Nothing

            Dim dtp开始 As Object = e.Form.Controls("dtp开始")
            If dtp开始.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[发货截止] >=  #" & dtp开始.Value & "# "
            End If
            dtp开始 = Nothing

            Dim dtp结束 As Object = e.Form.Controls("dtp结束")
            If dtp结束.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[发货截止] <=  #" & dtp结束.Value & "# "
            End If
            dtp结束 = Nothing

            Dim txt关键字 As Object = e.Form.Controls("txt关键字")
            If txt关键字.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & " ([发货号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' Or [订单号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' Or [平台SKU] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' Or [SKU] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [商品名称] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [规格型号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' Or [城市] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' Or [商品摘要] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%')"
            End If
            txt关键字 = Nothing

            ' The filter is used twice: as LoadFilter so only matching orders come from the
            ' database, and as the grid filter so rows already held locally are hidden too. The
            ' count label reads the filtered grid.
            DataTables("OZON订单").LoadFilter = filter1

            DataTables("OZON订单").Load(True)

            Tables(e.Form.Name & "_Table1").Filter = filter1

            label1.Text = "共 " & Tables(e.Form.Name & "_Table1").Count & " 笔"
        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 1 Then

            Dim txt关键字 As Object = e.Form.Controls("txt关键字")
            If txt关键字.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "([商品编码] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [商品名称] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [规格型号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%')"
            End If
            txt关键字 = Nothing


            Tables(e.Form.Name & "_Table6").Filter = filter1

            label1.Text = "共 " & Tables(e.Form.Name & "_Table6").Count & " 笔"

        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 2 Then
            Dim cmb状态 As Object = e.Form.Controls("cmb状态")
            If cmb状态.Value IsNot Nothing AndAlso cmb状态.Value <> "全部" Then
                filter1 = filter1 & " and [订单状态] = '" & cmb状态.Value & "'"
            End If
            cmb状态 = Nothing

            Dim dtp开始 As Object = e.Form.Controls("dtp开始")
            If dtp开始.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[交货日期] >=  #" & dtp开始.Value & "# "
            End If
            dtp开始 = Nothing

            Dim dtp结束 As Object = e.Form.Controls("dtp结束")
            If dtp结束.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[交货日期] <=  #" & dtp结束.Value & "# "
            End If
            dtp结束 = Nothing

            Dim txt关键字 As Object = e.Form.Controls("txt关键字")
            If txt关键字.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & " ([采购单号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' Or [SKU] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [商品名称] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [规格型号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' Or [供应商] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%')"
            End If
            txt关键字 = Nothing

            DataTables("采购订单").LoadFilter = filter1

            DataTables("采购订单").Load(True)

            Tables(e.Form.Name & "_Table7").Filter = filter1

            label1.Text = "共 " & Tables(e.Form.Name & "_Table7").Count & " 笔"

        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 3 Then '盘点

            Dim cmb状态 As Object = e.Form.Controls("cmb状态")
            If cmb状态.Value IsNot Nothing AndAlso cmb状态.Value <> "全部" Then
                filter1 = filter1 & " and [状态] = '" & cmb状态.Value & "'"
            End If
            cmb状态 = Nothing

            Dim dtp开始 As Object = e.Form.Controls("dtp开始")
            If dtp开始.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[盘点日期] >=  #" & dtp开始.Value & "# "
            End If
            dtp开始 = Nothing

            Dim dtp结束 As Object = e.Form.Controls("dtp结束")
            If dtp结束.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[盘点日期] <=  #" & dtp结束.Value & "# "
            End If
            dtp结束 = Nothing

            Dim txt关键字 As Object = e.Form.Controls("txt关键字")
            If txt关键字.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "([SKU] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [商品名称] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [规格型号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%')"
            End If
            txt关键字 = Nothing

            DataTables("盘点单").LoadFilter = filter1

            DataTables("盘点单").Load(True)

            Tables(e.Form.Name & "_Table5").Filter = filter1

            label1.Text = "共 " & Tables(e.Form.Name & "_Table5").Count & " 笔"
        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 4 Then

            ' Page 4 is the stock ledger. The previous ledger rows are deleted and saved away
            ' before the inputs are checked, so the grid is empty even when the checks below stop
            ' the query.
            DataTables("库存台账").DeleteFor("")
            DataTables("库存台账").Save


            If e.Form.Controls("txt关键字").value = Nothing Then
                MessageBox.Show("商品编码不可为空!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If e.Form.Controls("dtp开始").value = Nothing Or e.Form.Controls("dtp结束").value = Nothing Then
                MessageBox.Show("日期范围不可为空!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim txt关键字 As Object = e.Form.Controls("txt关键字")
            Dim sortby As String
            If txt关键字.Value IsNot Nothing Then
                ' This replaces the 1=1 start rather than adding to it. The ledger is an exact
                ' match on one SKU, and the date range is added after it.
                filter1 = " SKU = '" & CType(txt关键字.Value, String).Replace("'", "''") & "' "
                sortby = "SKU"
            End If
            txt关键字 = Nothing

            Dim dtp开始 As Object = e.Form.Controls("dtp开始")
            If dtp开始.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & " 单据日期 >= #" & dtp开始.Value & "# "
            End If
            dtp开始 = Nothing

            Dim dtp结束 As Object = e.Form.Controls("dtp结束")
            If dtp结束.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & " 单据日期<= #" & dtp结束.Value & "# "
            End If
            dtp结束 = Nothing


            Dim d1 As Date '上期截止日期 
            Dim d2 As Date '查询截止日期
            d1 = e.Form.Controls("dtp开始").value
            d2 = e.Form.Controls("dtp结束").value

            Dim firstdate As Date = New Date(d1.Year, d1.Month, 1)
            Dim sql8 As String = "Select 单据日期, 来源单号, 单据类型, SKU, 入库数量, 出库数量, 备注 From 出入库记录 where " & filter1 & " Order By 单据日期 ASC"

            Dim cmd8 As New SQLCommand
            cmd8.CommandText = sql8
            cmd8.ConnectionName = "OZDB"
            Dim dt8 As Foxtable.DataTable = cmd8.ExecuteReader(False)
            ' The opening balance is computed only when the range has movements. A SKU with no
            ' movements in range gets no ledger rows at all.
            If dt8.Compute("count(sku)", "") > 0 Then
                DataTables("库存台账").SQLDeleteFor("")
                DataTables("库存台账").RemoveFor("")

                ' Opening balance is every movement before d1: total in minus total out, with
                ' nulls counted as 0 by IIf. Example: 30 in and 12 out before d1 gives 18.
                Dim sql0 As String = "Select Sum(IIf(入库数量 Is Null, 0, 入库数量)) - Sum(IIf(出库数量 Is Null, 0, 出库数量)) As qcqty From 出入库记录 Where 单据日期 < #" & d1 & "# And SKU = '" & CStr(e.Form.Controls("txt关键字").value).Replace("'", "''") & "'"

                Dim openingBalance As Object

                Dim cmd0 As New SQLCommand
                cmd0.CommandText = sql0
                cmd0.ConnectionName = "ozdb"
                openingBalance = Nothing
                Try
                    openingBalance = cmd0.ExecuteScalar()

                Catch
                    openingBalance = Nothing
                End Try

                ' A failed query, null or DBNull, or text that does not parse as a number all
                ' leave out the opening row. A zero balance is also left out.
                If Not openingBalance Is Nothing AndAlso Not openingBalance Is DBNull.Value Then
                    Dim openingQty As Double = 0
                    If Double.TryParse(CType(openingBalance, String).Trim(), openingQty) Then
                        If openingQty <> 0.0 Then

                            ' The balance row is dated one day before d1 so the date sort puts it
                            ' first. It always goes into 入库数量, so a negative balance such as -5
                            ' appears as an inflow of -5.
                            Dim row1 As Row = Tables(e.Form.Name & "_Table8").AddNew()
                            row1("单据日期") = d1.AddDays(-1)
                            row1("单据类型") = "上期转入"
                            row1("SKU") = e.Form.Controls("txt关键字").value
                            row1("入库数量") = openingQty
                            row1.Save()

                        End If
                    End If
                End If
            End If

            ' One ledger row per movement, in date order. The source 来源单号 maps to 单据号码, and every
            ' row takes the SKU from the keyword box. All rows are saved together after the loop.
            For Each datarow As Foxtable.DataRow In dt8.DataRows
                Dim row As Row = Tables(e.Form.Name & "_Table8").AddNew()
                row("单据日期") = datarow("单据日期")
                row("SKU") = e.Form.Controls("txt关键字").value
                row("单据号码") = datarow("来源单号")
                row("入库数量") = datarow("入库数量")
                row("出库数量") = datarow("出库数量")
                row("单据类型") = datarow("单据类型")
                row("备注") = datarow("备注")
            Next
            Tables(e.Form.Name & "_Table8").Save
            label1.Text = "共 " & Tables(e.Form.Name & "_Table8").Count & " 笔"

        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 5 Then '出入库
            ' Page 5 first purges 出入库记录 rows with no sku, in the database and in memory, then
            ' shows stock balances from 仓库结存量. The '' as 备注 column gives the grid an empty remarks
            ' column.
            DataTables("出入库记录").SQLDeleteFor("sku is null")
            DataTables("出入库记录").RemoveFor("sku is null")
            Dim txt关键字 As Object = e.Form.Controls("txt关键字")
            If txt关键字.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "([SKU] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [商品名称] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [规格型号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%')"
            End If
            txt关键字 = Nothing

            Dim sql8 As String = "select sku as 商品编码,商品名称,规格型号,单位,结存数量,'' as 备注 from 仓库结存量 where " & filter1

            Tables(e.Form.Name & "_Table9").Fill(sql8, "OZDB", True)
            Tables(e.Form.Name & "_Table9").AutoSizeCols(2)
            label1.Text = "共 " & Tables(e.Form.Name & "_Table9").Count & " 笔"


        ElseIf e.Form.Controls("TabControl2").SelectedIndex = 6 Then '商品档案

            Dim cmb状态 As Object = e.Form.Controls("cmb状态")
            If cmb状态.Value IsNot Nothing AndAlso cmb状态.Value <> "全部" Then
                filter1 = filter1 & " and [状态] = '" & cmb状态.Value & "'"
            End If
            cmb状态 = Nothing

            Dim dtp开始 As Object = e.Form.Controls("dtp开始")
            If dtp开始.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[创建日期] >= #" & dtp开始.Value & "# "
            End If
            dtp开始 = Nothing

            Dim dtp结束 As Object = e.Form.Controls("dtp结束")
            If dtp结束.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "[创建日期] <= #" & dtp结束.Value & "# "
            End If
            dtp结束 = Nothing


            Dim txt关键字 As Object = e.Form.Controls("txt关键字")
            If txt关键字.Value IsNot Nothing Then
                If filter1 > "" Then filter1 = filter1 & " And "
                filter1 = filter1 & "([SKU] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [商品名称] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%' or [规格型号] Like '%" & CType(txt关键字.Value, String).Replace("'", "''") & "%')"
            End If
            txt关键字 = Nothing

            ' Page 6 loads 商品档案 with the same status, creation-date and keyword rules used for
            ' orders.
            DataTables("商品档案").LoadFilter = filter1
            DataTables("商品档案").Load(True)
            Tables(e.Form.Name & "_Table10").Filter = filter1
            label1.Text = "共 " & Tables(e.Form.Name & "_Table10").Count & " 笔"
        End If


    End Sub

    ''' <summary>
    ''' Collapses or restores the category tree panel from Btn_cxk, the button Ozon_Shown makes
    ''' visible, and swaps its icon to match.
    ''' </summary>
    Sub Ozon_CollapseCategoryButton_Click(e As Foxtable.ControlEventArgs)
        '商品档案折叠
        Dim btnzk As WinForm.Button = e.Form.Controls("Btn_cxk")
        Dim sc2 As WinForm.SplitContainer = e.Form.Controls("SplitContainer2")
        If Not sc2.Panel1.Collapsed Then
            sc2.Panel1.Collapsed = True
            btnzk.Image = GetImage("nex4.ico")
        Else
            sc2.Panel1.Collapsed = False
            btnzk.Image = GetImage("nex1.ico")
        End If
    End Sub

    ''' <summary>
    ''' Refills the picker for the selected category. A typed * becomes [*] so it matches a literal
    ''' asterisk rather than acting as a wildcard. Example: A*B in category 灯 gives like '%A[*]B%'
    ''' and 商品分类 = '灯'. An empty box gives like '%%', which puts no limit on the text.
    ''' </summary>
    Sub Skucz_CategoryTree_AfterSelect(e As Foxtable.TreeViewEventArgs)
        Dim treeview1 As WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim node As WinForm.TreeNode = treeview1.SelectedNode
        Dim filter As String
        Dim searchText As String = e.Form.Controls("TextBox1").value

        Dim pattern As String
        If searchText IsNot Nothing AndAlso searchText.Contains("*") Then
            pattern = searchText.Replace("*", "[*]")
        Else
            pattern = searchText
        End If
        pattern = Replace(pattern, "'", "''")
        '默认情况下 赋值为全部
        If node.Text = "全部" Then
            filter = "状态 ='使用中'"
        Else
            filter = "(sku like '%" & pattern & "%' or 商品名称 like '%" & pattern & "%' or 规格型号 like '%" & pattern & "%') and 状态 ='使用中' and 商品分类 = '" & node.Text.Replace("'", "''") & "'"
        End If
        Dim sql As String = "select SKU as 商品编码,商品名称,规格型号 from 商品档案 where " & filter
        Tables(e.Form.Name & "_Table1").Fill(sql, "ozdb", True)
        Tables(e.Form.Name & "_Table1").SetColVisibleWidth("商品编码|110|商品名称|150|规格型号|180")
        Tables(e.Form.Name & "_Table1").SetHeaderRowHeight(24)
        Tables(e.Form.Name & "_Table1").DefaultRowHeight = 24
        Tables(e.Form.Name & "_Table1").ExtendLastCol = True


        ' Moves focus to the grid so arrow keys and Enter act on the results straight away.
        e.Form.Controls("Table1").select

    End Sub

    Sub CloseButton_Click(e As Foxtable.ControlEventArgs)

        e.Form.Close

    End Sub

    ''' <summary>
    ''' datecheck is Static, so it keeps its value across clicks. It is updated even on clicks that
    ''' are ignored, so each click resets the wait. Example: clicks at 0, 0.6 and 1.2 seconds run
    ''' only the first, because each gap is 600 ms; a pause of at least one second is needed. On the
    ''' very first click datecheck is Date.MinValue, so the gap is huge and the click runs.
    ''' </summary>
    Sub Skucz_OkButton_Click(e As Foxtable.ControlEventArgs)
        Static datecheck As Date

        Dim interval As TimeSpan = Date.Now - datecheck

        datecheck = Date.Now

        If interval.TotalMilliseconds < 1000 Then Exit Sub

        Dim table1 As Table = Tables("skucz_Table1")
        ' Name of the table the drop-down edits. It was stored in TextBox2 when the picker loaded,
        ' and is used below through Tables(targetName).
        Dim targetName As String = e.Form.Controls("TextBox2").Value

        ' An empty result grid returns without closing the picker.
        If table1.Count = 0 Then Exit Sub

        Dim checkbox1 As WinForm.CheckBox = e.Form.Controls("CheckBox1")
        ' Single-select writes the current row's code the same way Skucz_DropDownClosed does.
        If Not checkbox1.Checked Then
            If Not table1.Current Is Nothing Then
                e.Form.DropDownBox.Value = table1.Current("商品编码")
                If Not e.Form.DropTable Is Nothing Then
                    e.Form.DropTable.FinishEditing()
                Else
                    e.Form.DropDownBox.WriteValue()
                End If
            End If
        Else

            Dim selectsum As Integer = 0
            For Each r As Row In table1.GetCheckedRows
                selectsum = selectsum + 1
            Next

            ' nullnum counts rows in the target table whose 商品名称 is null; these are the blank rows
            ' that can take a picked code.
            Dim nullnum As Integer = CInt(Tables(targetName).Compute("count(_Identify)", "商品名称 is null"))

            If selectsum = 0 Then
                MessageBox.Show("没有选中记录,请检查!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Adds only the rows that are missing. Example: 5 checked and 2 blank rows gives
            ' AddNew(3), so 5 blanks are available.
            If selectsum > nullnum Then
                Dim rownum As Integer = selectsum - nullnum
                Tables(targetName).AddNew(rownum)
            End If

            Dim blankPosition As Integer
            For Each r1 As Row In Tables("skucz_Table1").GetCheckedRows
                ' Each pass picks the blank row with the lowest _Identify. The write to sku must
                ' make that row's 商品名称 non-null, otherwise the next pass finds the same row and
                ' overwrites it.
                Dim blankId As Integer = Tables(targetName).Compute("min(_Identify)", "商品名称 is null")
                blankPosition = Tables(targetName).FindRow("_Identify = " & blankId)
                Tables(targetName).Position = blankPosition
                Dim r2 As Row = Tables(targetName).Current
                r2("sku") = r1("商品编码")
            Next
        End If

        e.Form.Controls("TextBox1").Value = Nothing

        ' Unchecking raises the checkbox handler, which hides the check column and clears the
        ' ticks, when the box was on.
        checkbox1.Checked = False
        e.Form.Close

    End Sub

    ''' <summary>
    ''' Opens the download page with the system's default handler for the address.
    ''' </summary>
    Sub Update_DownloadButton_Click(e As Foxtable.ControlEventArgs)
        Dim startInfo As Foxtable.Process = New Foxtable.Process()
        startInfo.File = "http://www.vendor.example/download"
        startInfo.Start()

    End Sub

    ''' <summary>
    ''' Clears only the dates and keyword. Shop, status and fulfilment combos keep their values, and
    ''' no query runs until Btn_cx is clicked.
    ''' </summary>
    Sub Ozon_ClearButton_Click(e As Foxtable.ControlEventArgs)
        e.Form.Controls("dtp开始").Value = Nothing
        e.Form.Controls("dtp结束").Value = Nothing
        e.Form.Controls("txt关键字").Value = Nothing

    End Sub

    ''' <summary>
    ''' Menu_bc is enabled only while Update_Menu_ItemClick has a shop or user row in edit mode, so
    ''' switching pages mid-edit is cancelled.
    ''' </summary>
    Sub Update_ShopUserTabs_TabPageChanging(e As Foxtable.TabPageChangingEventArgs)
        Dim sitem_bc As WinForm.StripItem = e.Form.Strips("menu").Items("Menu_bc")
        If sitem_bc.Enabled = True Then
            e.Cancel = True
            MessageBox.Show("请保存当前操作的数据后再试！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If


    End Sub

    Sub Update_Tabs_SelectedIndexChanged(e As Foxtable.ControlEventArgs)
        Dim tabcrl As WinForm.TabControl = e.Form.Controls("TabControl1")
        ' The shop and user strip shows only while 店铺与用户 is the current page.
        e.Form.Strips("menu").Visible = (tabcrl.SelectedIndex = 1)
    End Sub

    ''' <summary>
    ''' Shows the filter controls and menu items that fit the new page and sets a default status
    ''' value. Order-sync items appear only on page 0. The 店铺标题 label is reused as 增加行数 on pages 2,
    ''' 3 and 6. The detail panel is collapsed on pages 1, 4, 5 and 6, matching where
    ''' Ozon_DetailButton_Click refuses to toggle it.
    ''' </summary>
    Sub Ozon_Tabs_SelectedIndexChanged(e As Foxtable.ControlEventArgs)
        Dim tabcrl As WinForm.TabControl = e.Form.Controls("TabControl2")
        Dim sc5 As WinForm.SplitContainer = e.Form.Controls("SplitContainer5")
        If tabcrl.SelectedIndex = 0 Then
            e.Form.Strips("menu").Items("Menu_tbdd").Visible = True
            e.Form.Strips("menu").Items("fg-tbdd").Visible = True
            e.Form.Strips("menu").Items("Menu_drdd").Visible = True
            e.Form.Strips("menu").Items("fg-drdd").Visible = True
            e.Form.Strips("menu").Items("Menu_ddbh").Visible = True
            e.Form.Strips("menu").Items("fg-ddbh").Visible = True
            e.Form.Strips("menu").Items("Menu_dbok").Visible = True
            e.Form.Strips("menu").Items("fg-dbok").Visible = True
            e.Form.Strips("menu").Items("Menu_qxdb").Visible = True
            e.Form.Strips("menu").Items("fg-qxdb").Visible = True
            e.Form.Strips("menu").Items("Menu_fyok").Visible = True
            e.Form.Strips("menu").Items("fg-fyok").Visible = True
            e.Form.Strips("menu").Items("Menu_qxfy").Visible = True
            e.Form.Strips("menu").Items("fg-qxfy").Visible = True
            e.Form.Strips("menu").Items("Menu_dy").Visible = True
            e.Form.Strips("menu").Items("fgdy").Visible = True
            e.Form.Strips("menu").Items("Menu_sx").Visible = True

            e.Form.Controls("店铺标题").Visible = True
            e.Form.Controls("店铺标题").Text = "店铺名称"


            e.Form.Controls("cmb店铺").Visible = True
            e.Form.Controls("默认行数").Visible = False
            e.Form.Controls("cmb履约").Visible = True
            e.Form.Controls("Btn_zk").Visible = True
            e.Form.Controls("状态标题").Visible = True
            e.Form.Controls("cmb状态").Visible = True
            e.Form.Controls("cmb状态").Value = "等待打包"
            e.Form.Controls("日期范围").Visible = True
            e.Form.Controls("日期范围").Text = "交货日期"
            e.Form.Controls("dtp开始").Visible = True
            e.Form.Controls("分隔线").Visible = True
            e.Form.Controls("dtp结束").Visible = True
            e.Form.Controls("查询标题").Visible = True
            e.Form.Controls("查询标题").Text = "模糊查询"
            e.Form.Strips("menu").Items("Menu_xz").Visible = False
            e.Form.Strips("menu").Items("fg-xz").Visible = False
            e.Form.Strips("menu").Items("Menu_xg").Visible = False
            e.Form.Strips("menu").Items("fg-xg").Visible = False
            e.Form.Strips("menu").Items("Menu_qx").Visible = False
            e.Form.Strips("menu").Items("fg-qx").Visible = False
            e.Form.Strips("menu").Items("Menu_bc").Visible = False
            e.Form.Strips("menu").Items("fg-bc").Visible = False
            e.Form.Strips("menu").Items("Menu_sc").Visible = False

            e.Form.Strips("menu").Items("fg-sc").Visible = False
            e.Form.Strips("menu").Items("Menu_mrp").Visible = False
            e.Form.Strips("menu").Items("fg-mrp").Visible = False
            e.Form.Strips("menu").Items("Menu_pook").Visible = False
            e.Form.Strips("menu").Items("fg-pook").Visible = False
            e.Form.Strips("menu").Items("Menu_gbpo").Visible = False
            e.Form.Strips("menu").Items("fg-gbpo").Visible = False
            e.Form.Strips("menu").Items("Menu_rkok").Visible = False
            e.Form.Strips("menu").Items("fg-rkok").Visible = False
            e.Form.Strips("menu").Items("Menu_qxrk").Visible = False
            e.Form.Strips("menu").Items("fg-qxrk").Visible = False
            e.Form.Strips("menu").Items("Menu_pdok").Visible = False
            e.Form.Strips("menu").Items("fg-pdok").Visible = False
            e.Form.Strips("menu").Items("Menu_qxpd").Visible = False
            e.Form.Strips("menu").Items("fg-qxpd").Visible = False


        Else
            e.Form.Strips("menu").Items("Menu_tbdd").Visible = False
            e.Form.Strips("menu").Items("fg-tbdd").Visible = False
            e.Form.Strips("menu").Items("Menu_drdd").Visible = False
            e.Form.Strips("menu").Items("fg-drdd").Visible = False
            e.Form.Strips("menu").Items("Menu_ddbh").Visible = False
            e.Form.Strips("menu").Items("fg-ddbh").Visible = False
            e.Form.Strips("menu").Items("Menu_dbok").Visible = False
            e.Form.Strips("menu").Items("fg-dbok").Visible = False
            e.Form.Strips("menu").Items("Menu_qxdb").Visible = False
            e.Form.Strips("menu").Items("fg-qxdb").Visible = False
            e.Form.Strips("menu").Items("Menu_fyok").Visible = False
            e.Form.Strips("menu").Items("fg-fyok").Visible = False
            e.Form.Strips("menu").Items("Menu_qxfy").Visible = False
            e.Form.Strips("menu").Items("fg-qxfy").Visible = False
            e.Form.Strips("menu").Items("Menu_dy").Visible = False
            e.Form.Strips("menu").Items("fgdy").Visible = False
            e.Form.Strips("menu").Items("Menu_sx").Visible = False

            e.Form.Controls("cmb店铺").Visible = False
            e.Form.Controls("cmb履约").Visible = False

            If tabcrl.SelectedIndex = 1 Then
                e.Form.Controls("店铺标题").Visible = False
                e.Form.Controls("默认行数").Visible = False
                e.Form.Controls("状态标题").Visible = False
                e.Form.Controls("cmb状态").Visible = False

                e.Form.Controls("日期范围").Visible = False
                e.Form.Controls("分隔线").Visible = False
                e.Form.Controls("dtp开始").Visible = False
                e.Form.Controls("分隔线").Visible = False
                e.Form.Controls("dtp结束").Visible = False
                e.Form.Controls("Btn_zk").Visible = False
                e.Form.Controls("查询标题").Visible = True
                e.Form.Controls("查询标题").Text = "模糊查询"
                e.Form.Strips("menu").Items("Menu_mrp").Visible = True
                e.Form.Strips("menu").Items("fg-mrp").Visible = True


                e.Form.Strips("menu").Items("Menu_xz").Visible = False
                e.Form.Strips("menu").Items("fg-xz").Visible = False

                e.Form.Strips("menu").Items("Menu_xg").Visible = True
                e.Form.Strips("menu").Items("fg-xg").Visible = True
                e.Form.Strips("menu").Items("Menu_qx").Visible = True
                e.Form.Strips("menu").Items("fg-qx").Visible = True
                e.Form.Strips("menu").Items("Menu_bc").Visible = True
                e.Form.Strips("menu").Items("fg-bc").Visible = True
                e.Form.Strips("menu").Items("Menu_sc").Visible = True
                e.Form.Strips("menu").Items("fg-sc").Visible = True
                e.Form.Strips("menu").Items("Menu_pook").Visible = True
                e.Form.Strips("menu").Items("fg-pook").Visible = True
                e.Form.Strips("menu").Items("Menu_gbpo").Visible = False
                e.Form.Strips("menu").Items("fg-gbpo").Visible = False
                e.Form.Strips("menu").Items("Menu_rkok").Visible = False
                e.Form.Strips("menu").Items("fg-rkok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxrk").Visible = False
                e.Form.Strips("menu").Items("fg-qxrk").Visible = False
                e.Form.Strips("menu").Items("Menu_pdok").Visible = False
                e.Form.Strips("menu").Items("fg-pdok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxpd").Visible = False
                e.Form.Strips("menu").Items("fg-qxpd").Visible = False
                sc5.Panel2.Collapsed = True
            ElseIf tabcrl.SelectedIndex = 2 Then '采购订单
                e.Form.Controls("店铺标题").Visible = True
                e.Form.Controls("店铺标题").Text = "增加行数"
                e.Form.Controls("默认行数").Visible = True
                e.Form.Controls("默认行数").Text = Nothing
                e.Form.Controls("状态标题").Visible = True
                e.Form.Controls("cmb状态").Visible = True
                e.Form.Controls("cmb状态").Value = "未入库"
                e.Form.Controls("日期范围").Visible = True
                e.Form.Controls("日期范围").Text = "交货日期"
                e.Form.Controls("dtp开始").Visible = True
                e.Form.Controls("分隔线").Visible = True
                e.Form.Controls("dtp结束").Visible = True
                e.Form.Controls("Btn_zk").Visible = True
                e.Form.Controls("查询标题").Visible = True
                e.Form.Controls("查询标题").Text = "模糊查询"
                e.Form.Strips("menu").Items("Menu_mrp").Visible = False
                e.Form.Strips("menu").Items("fg-mrp").Visible = False
                e.Form.Strips("menu").Items("Menu_xz").Visible = True
                e.Form.Strips("menu").Items("fg-xz").Visible = True
                e.Form.Strips("menu").Items("Menu_xg").Visible = True
                e.Form.Strips("menu").Items("fg-xg").Visible = True
                e.Form.Strips("menu").Items("Menu_qx").Visible = True
                e.Form.Strips("menu").Items("fg-qx").Visible = True
                e.Form.Strips("menu").Items("Menu_bc").Visible = True
                e.Form.Strips("menu").Items("fg-bc").Visible = True
                e.Form.Strips("menu").Items("Menu_sc").Visible = True
                e.Form.Strips("menu").Items("fg-sc").Visible = True
                e.Form.Strips("menu").Items("Menu_pook").Visible = False
                e.Form.Strips("menu").Items("fg-pook").Visible = False
                e.Form.Strips("menu").Items("Menu_rkok").Visible = True
                e.Form.Strips("menu").Items("fg-rkok").Visible = True
                e.Form.Strips("menu").Items("Menu_qxrk").Visible = True
                e.Form.Strips("menu").Items("fg-qxrk").Visible = True
                e.Form.Strips("menu").Items("Menu_gbpo").Visible = True
                e.Form.Strips("menu").Items("fg-gbpo").Visible = True
                e.Form.Strips("menu").Items("Menu_pdok").Visible = False
                e.Form.Strips("menu").Items("fg-pdok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxpd").Visible = False
                e.Form.Strips("menu").Items("fg-qxpd").Visible = False

            ElseIf tabcrl.SelectedIndex = 3 Then '盘点单
                e.Form.Controls("店铺标题").Visible = True
                e.Form.Controls("店铺标题").Text = "增加行数"
                e.Form.Controls("默认行数").Visible = True
                e.Form.Controls("默认行数").Text = Nothing
                e.Form.Controls("状态标题").Visible = True
                e.Form.Controls("cmb状态").Visible = True
                e.Form.Controls("cmb状态").Value = "未调整"
                e.Form.Controls("日期范围").Visible = True
                e.Form.Controls("日期范围").Text = "盘点日期"
                e.Form.Controls("dtp开始").Visible = True
                e.Form.Controls("分隔线").Visible = True
                e.Form.Controls("dtp结束").Visible = True
                e.Form.Controls("Btn_zk").Visible = True
                e.Form.Controls("查询标题").Visible = True
                e.Form.Controls("查询标题").Text = "模糊查询"
                e.Form.Strips("menu").Items("Menu_mrp").Visible = False
                e.Form.Strips("menu").Items("fg-mrp").Visible = False
                e.Form.Strips("menu").Items("Menu_xz").Visible = True
                e.Form.Strips("menu").Items("fg-xz").Visible = True
                e.Form.Strips("menu").Items("Menu_xg").Visible = True
                e.Form.Strips("menu").Items("fg-xg").Visible = True
                e.Form.Strips("menu").Items("Menu_qx").Visible = True
                e.Form.Strips("menu").Items("fg-qx").Visible = True
                e.Form.Strips("menu").Items("Menu_bc").Visible = True
                e.Form.Strips("menu").Items("fg-bc").Visible = True
                e.Form.Strips("menu").Items("Menu_sc").Visible = True
                e.Form.Strips("menu").Items("fg-sc").Visible = True
                e.Form.Strips("menu").Items("Menu_pook").Visible = False
                e.Form.Strips("menu").Items("fg-pook").Visible = False
                e.Form.Strips("menu").Items("Menu_rkok").Visible = False
                e.Form.Strips("menu").Items("fg-rkok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxrk").Visible = False
                e.Form.Strips("menu").Items("fg-qxrk").Visible = False
                e.Form.Strips("menu").Items("Menu_gbpo").Visible = False
                e.Form.Strips("menu").Items("fg-gbpo").Visible = False
                e.Form.Strips("menu").Items("Menu_pdok").Visible = True
                e.Form.Strips("menu").Items("fg-pdok").Visible = True
                e.Form.Strips("menu").Items("Menu_qxpd").Visible = True
                e.Form.Strips("menu").Items("fg-qxpd").Visible = True
            ElseIf tabcrl.SelectedIndex = 4 Then '库存台账
                '清空以前的记录
                DataTables("库存台账").DeleteFor("")
                DataTables("库存台账").Save

                e.Form.Controls("店铺标题").Visible = False
                e.Form.Controls("默认行数").Visible = False
                e.Form.Controls("状态标题").Visible = False
                e.Form.Controls("cmb状态").Visible = False
                e.Form.Controls("日期范围").Visible = True
                e.Form.Controls("日期范围").Text = "单据日期"
                e.Form.Controls("dtp开始").Visible = True
                e.Form.Controls("分隔线").Visible = True
                e.Form.Controls("dtp结束").Visible = True
                e.Form.Controls("Btn_zk").Visible = False
                e.Form.Controls("查询标题").Visible = True
                e.Form.Controls("查询标题").Text = "商品编码"

                e.Form.Strips("menu").Items("Menu_mrp").Visible = False
                e.Form.Strips("menu").Items("fg-mrp").Visible = False
                e.Form.Strips("menu").Items("Menu_xz").Visible = False
                e.Form.Strips("menu").Items("fg-xz").Visible = False
                e.Form.Strips("menu").Items("Menu_xg").Visible = False
                e.Form.Strips("menu").Items("fg-xg").Visible = False
                e.Form.Strips("menu").Items("Menu_qx").Visible = False
                e.Form.Strips("menu").Items("fg-qx").Visible = False
                e.Form.Strips("menu").Items("Menu_bc").Visible = False
                e.Form.Strips("menu").Items("fg-bc").Visible = False
                e.Form.Strips("menu").Items("Menu_sc").Visible = False
                e.Form.Strips("menu").Items("fg-sc").Visible = False
                e.Form.Strips("menu").Items("Menu_pook").Visible = False
                e.Form.Strips("menu").Items("fg-pook").Visible = False
                e.Form.Strips("menu").Items("Menu_gbpo").Visible = False
                e.Form.Strips("menu").Items("fg-gbpo").Visible = False
                e.Form.Strips("menu").Items("Menu_rkok").Visible = False
                e.Form.Strips("menu").Items("fg-rkok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxrk").Visible = False
                e.Form.Strips("menu").Items("fg-qxrk").Visible = False
                e.Form.Strips("menu").Items("Menu_pdok").Visible = False
                e.Form.Strips("menu").Items("fg-pdok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxpd").Visible = False
                e.Form.Strips("menu").Items("fg-qxpd").Visible = False

                sc5.Panel2.Collapsed = True

            ElseIf tabcrl.SelectedIndex = 5 Then '出入库记录
                e.Form.Controls("店铺标题").Visible = False
                e.Form.Controls("默认行数").Visible = False
                e.Form.Controls("状态标题").Visible = False
                e.Form.Controls("cmb状态").Visible = False
                e.Form.Controls("日期范围").Visible = False
                e.Form.Controls("dtp开始").Visible = False
                e.Form.Controls("分隔线").Visible = False
                e.Form.Controls("dtp结束").Visible = False
                e.Form.Controls("Btn_zk").Visible = False
                e.Form.Controls("查询标题").Visible = True
                e.Form.Controls("查询标题").Text = "模糊查询"
                e.Form.Strips("menu").Items("Menu_mrp").Visible = False
                e.Form.Strips("menu").Items("fg-mrp").Visible = False
                e.Form.Strips("menu").Items("Menu_xz").Visible = False
                e.Form.Strips("menu").Items("fg-xz").Visible = False
                e.Form.Strips("menu").Items("Menu_xg").Visible = False
                e.Form.Strips("menu").Items("fg-xg").Visible = False
                e.Form.Strips("menu").Items("Menu_qx").Visible = False
                e.Form.Strips("menu").Items("fg-qx").Visible = False
                e.Form.Strips("menu").Items("Menu_bc").Visible = False
                e.Form.Strips("menu").Items("fg-bc").Visible = False
                e.Form.Strips("menu").Items("Menu_sc").Visible = False
                e.Form.Strips("menu").Items("fg-sc").Visible = False
                e.Form.Strips("menu").Items("Menu_pook").Visible = False
                e.Form.Strips("menu").Items("fg-pook").Visible = False
                e.Form.Strips("menu").Items("Menu_gbpo").Visible = False
                e.Form.Strips("menu").Items("fg-gbpo").Visible = False
                e.Form.Strips("menu").Items("Menu_rkok").Visible = False
                e.Form.Strips("menu").Items("fg-rkok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxrk").Visible = False
                e.Form.Strips("menu").Items("fg-qxrk").Visible = False
                e.Form.Strips("menu").Items("Menu_pdok").Visible = False
                e.Form.Strips("menu").Items("fg-pdok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxpd").Visible = False
                e.Form.Strips("menu").Items("fg-qxpd").Visible = False
                sc5.Panel2.Collapsed = True
            ElseIf tabcrl.SelectedIndex = 6 Then '商品档案
                e.Form.Controls("店铺标题").Visible = True
                e.Form.Controls("店铺标题").Text = "增加行数"
                e.Form.Controls("默认行数").Visible = True
                e.Form.Controls("默认行数").Text = Nothing
                e.Form.Controls("状态标题").Visible = True
                e.Form.Controls("cmb状态").Visible = True
                e.Form.Controls("cmb状态").Value = "使用中"
                e.Form.Controls("日期范围").Visible = True
                e.Form.Controls("日期范围").Text = "创建日期"
                e.Form.Controls("dtp开始").Visible = True
                e.Form.Controls("分隔线").Visible = True
                e.Form.Controls("dtp结束").Visible = True
                e.Form.Controls("Btn_zk").Visible = False
                e.Form.Controls("查询标题").Visible = True
                e.Form.Controls("查询标题").Text = "模糊查询"
                e.Form.Strips("menu").Items("Menu_mrp").Visible = False
                e.Form.Strips("menu").Items("fg-mrp").Visible = False
                e.Form.Strips("menu").Items("Menu_xz").Visible = True
                e.Form.Strips("menu").Items("fg-xz").Visible = True
                e.Form.Strips("menu").Items("Menu_xg").Visible = True
                e.Form.Strips("menu").Items("fg-xg").Visible = True
                e.Form.Strips("menu").Items("Menu_qx").Visible = True
                e.Form.Strips("menu").Items("fg-qx").Visible = True
                e.Form.Strips("menu").Items("Menu_bc").Visible = True
                e.Form.Strips("menu").Items("fg-bc").Visible = True
                e.Form.Strips("menu").Items("Menu_sc").Visible = False
                e.Form.Strips("menu").Items("fg-sc").Visible = False
                e.Form.Strips("menu").Items("Menu_pook").Visible = False
                e.Form.Strips("menu").Items("fg-pook").Visible = False
                e.Form.Strips("menu").Items("Menu_rkok").Visible = False
                e.Form.Strips("menu").Items("fg-rkok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxrk").Visible = False
                e.Form.Strips("menu").Items("fg-qxrk").Visible = False
                e.Form.Strips("menu").Items("Menu_gbpo").Visible = False
                e.Form.Strips("menu").Items("fg-gbpo").Visible = False
                e.Form.Strips("menu").Items("Menu_pdok").Visible = False
                e.Form.Strips("menu").Items("fg-pdok").Visible = False
                e.Form.Strips("menu").Items("Menu_qxpd").Visible = False
                e.Form.Strips("menu").Items("fg-qxpd").Visible = False
                sc5.Panel2.Collapsed = True
            End If
        End If

    End Sub

    Sub Ozon_FulfilmentCombo_SelectedIndexChanged(e As Foxtable.ControlEventArgs)
        e.Form.Controls("btn_cx").PerformClick
    End Sub

    ''' <summary>
    ''' Enter in the keyword box runs the same query as clicking the query button, with focus moved
    ''' to the button first.
    ''' </summary>
    Sub Ozon_KeywordBox_KeyDown(e As Foxtable.ControlKeyEventArgs)
        If e.KeyCode = Keys.Return Then
            e.Form.Controls("btn_cx").Select
            Dim Btn_cx As WinForm.Button = e.Form.Controls("btn_cx")
            Btn_cx.PerformClick
        End If
    End Sub

    ''' <summary>
    ''' ozon 工具栏（menu）的点击：同步订单、导入订单、订单补全、确认发运、打印面单、刷新状态、物料需求。
    ''' 参数从窗口上取：日期范围（空则最近 30 天；结束日取到当天末）、履约方式（全部 = FBS 和 FBO）、状态、
    ''' 店铺（全部店铺 = 【店铺管理】里有 ClientId 和 ApiKey 的每家店各跑一次）、勾选的订单（每个发货号一次）和当前订单；
    ''' 发运人和电话取【用户管理】。返回的文字弹出提示，然后重新查询（订单补全除外：它自己筛到等待备货）。
    ''' </summary>
    Sub Ozon_Menu_ItemClick(e As Foxtable.StripItemEventArgs)
        ' & "" turns a Nothing value into an empty string, so an unset combo counts as all shops.
        Dim shop As String = e.Form.Controls("cmb店铺").Value & ""
        Dim shops As New List(Of String)
        If shop = "全部店铺" OrElse shop = "" Then
            ' For all shops, only rows with both ClientId and ApiKey non-blank after trimming are
            ' used, so each item below runs once per such shop.
            For Each s As DataRow In DataTables("店铺管理").DataRows
                If (s("ClientId") & "").Trim() > "" AndAlso (s("ApiKey") & "").Trim() > "" Then shops.Add(s("ozonname") & "")
            Next
            ' No shop with keys: the item runs once without a shop, and the function says why it can't.
            If shops.Count = 0 Then shops.Add("")
        Else
            shops.Add(shop)
        End If
        Dim d1 As Object = e.Form.Controls("dtp开始").Value
        Dim d2 As Object = e.Form.Controls("dtp结束").Value
        ' Default range is the last 30 days from today's midnight. d2 is then stretched to the
        ' last tick of its day, so a chosen end date D covers D 23:59:59.9999999. d1 keeps
        ' whatever time it has.
        If d1 Is Nothing Then d1 = Date.Today.AddDays(-30)
        If d2 Is Nothing Then d2 = Date.Now
        d2 = CDate(d2).Date.AddDays(1).AddTicks(-1)
        Dim mode As String = e.Form.Controls("cmb履约").Value & ""
        Dim orders As Table = Tables(e.Form.Name & "_Table1")
        Dim checkedNos As New List(Of String)
        ' Checked orders are reduced to distinct 发货号 values, in the order they are met, so an
        ' order with several lines is sent once.
        For Each r As Row In orders.GetCheckedRows
            If Not checkedNos.Contains(r("发货号")) Then checkedNos.Add(r("发货号"))
        Next
        Dim result As String = ""
        Select Case e.StripItem.Name
            Case "Menu_tbdd"
                Dim status As String = e.Form.Controls("cmb状态").Value & ""
                If status = "全部" Then status = ""
                For Each s As String In shops
                    ' A fulfilment mode of FBS or FBO syncs just that mode. Anything else, 全部
                    ' included, syncs both. Each result line is labelled shop and mode. Example:
                    ' shop A with FBS gives A FBS：<result>, and with no shop Trim leaves
                    ' FBS：<result>.
                    For Each m As String In If(mode = "FBS" OrElse mode = "FBO", New String() {mode}, New String() {"FBS", "FBO"})
                        result = result & (s & " " & m).Trim() & "：" & Functions.Execute("OZ同步", d1, d2, m, status, s) & vbCrLf
                    Next
                Next
            Case "Menu_drdd"
                For Each s As String In shops
                    Dim one As String = Functions.Execute("OZ订单报告导入", d1, d2, s, "", mode)
                    ' An empty return is replaced by the text held in Vars("OZ_LastError"), so the
                    ' message shows the reason for the failure.
                    If one = "" Then one = Vars("OZ_LastError")
                    result = result & If(s > "", s & "：" & vbCrLf, "") & one & vbCrLf
                Next
            Case "Menu_ddbh"
                result = Functions.Execute("OZ订单回款同步", orders.Name)
            Case "Menu_fyok"
                ' The first 用户管理 row supplies the shipper name and phone. With no user row the
                ' function is called without them.
                Dim shipper As DataRow = DataTables("用户管理").SQLFind("", "", 0)
                If shipper Is Nothing Then
                    result = Functions.Execute("OZ发运单", checkedNos, "打印", 1)
                Else
                    result = Functions.Execute("OZ发运单", checkedNos, "打印", 1, shipper("发运人"), shipper("发运人电话"))
                End If
            Case "Menu_dy"
                result = Functions.Execute("BatchPrintLabels", checkedNos, "打印")
            Case "Menu_sx"
                ' Refreshing status needs a current order. Without one the handler returns before
                ' any message or re-query.
                If orders.Current Is Nothing Then Exit Sub
                result = Functions.Execute("UpdateOrderStatus", orders.Current("发货号"), orders.Current("履约方式"))
            Case "Menu_mrp"
                ' Fills the material-analysis grid with every row. The re-query at the end then
                ' applies the page 1 keyword filter when that page is current.
                Tables(e.Form.Name & "_Table6").Fill("select sku as 商品编码,商品名称,规格型号,单位,结存数量,采购在途,订单数量,缺货数量,计划数量,可用数量,备注 from 物料分析表", "ozdb", True)
            Case Else
                ' Menu items not listed in this Select return here without a message or a
                ' re-query.
                Exit Sub
        End Select
        If result > "" Then MessageBox.Show(result, "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Every handled item except Menu_ddbh re-runs the query, so the grids show what the remote
        ' call changed.
        If e.StripItem.Name <> "Menu_ddbh" Then e.Form.Controls("Btn_cx").PerformClick
    End Sub

    ''' <summary>
    ''' Searches active products across all categories with the same pattern rules as the tree
    ''' handler. = Nothing is true for both a null and an empty box, and either lists every 使用中
    ''' product. Example: A*B gives like '%A[*]B%' on sku, 商品名称 and 规格型号.
    ''' </summary>
    Sub Skucz_QueryButton_Click(e As Foxtable.ControlEventArgs)
        Dim searchText As String = e.Form.Controls("TextBox1").value
        Dim pattern As String
        If searchText IsNot Nothing AndAlso searchText.Contains("*") Then
            pattern = searchText.Replace("*", "[*]")
        Else
            pattern = searchText
        End If

        Dim filter As String

        If pattern = Nothing Then
            filter = "状态 = '使用中' "
        Else
            pattern = pattern.Replace("'", "''")
            filter = "(sku like '%" & pattern & "%' or 商品名称 like '%" & pattern & "%' or 规格型号 like '%" & pattern & "%') and 状态 = '使用中' "
        End If

        Dim sql As String = "select SKU as 商品编码,商品名称,规格型号 from 商品档案 where " & filter

        Tables(e.Form.Name & "_Table1").Fill(sql, "ozdb", True)

        Tables(e.Form.Name & "_Table1").SetColVisibleWidth("商品编码|110|商品名称|150|规格型号|180")

        Tables(e.Form.Name & "_Table1").SetHeaderRowHeight(24)
        Tables(e.Form.Name & "_Table1").DefaultRowHeight = 24
        Tables(e.Form.Name & "_Table1").ExtendLastCol = True

        e.Form.Controls("Table1").select

    End Sub

End Module

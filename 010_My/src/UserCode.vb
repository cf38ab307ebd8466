Option Compare Text

Imports Foxtable
Imports Foxtable.OO_00oOO

Public Module UserCode

    ''' <summary>
    ''' 处理启动时检测到的外部数据源的连接事件
    ''' </summary>
    ''' <param name="e">事件对象，通过该对象的属性可获取或者设置需要的信息</param>
    ''' <remarks>
    ''' 本函数不能包含任何用户界面操作，但可以抛出异常
    ''' </remarks>
    Public Sub BeforeConnectOuterDataSource(ByVal e As Foxtable.BeforeConnectOuterDataSourceEventArgs)
        Dim sErr As String
        If e.Name = "ozdb" Then
            Dim FileZSDB As String = e.ProjectPath & "dbbak\zsdb.txt"
            If FileSys.FileExists(FileZSDB) Then
                Dim zsdbConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & e.ProjectPath & "dbbak\zsdb.txt"
                Dim flagsuccess As Boolean
                ' The connection string is set only after a successful test; otherwise the
                ' configured one stays.
                flagsuccess = Connections.TryConnect(zsdbConnection, sErr)
                If flagsuccess Then
                    e.ConnectionString = zsdbConnection
                Else
                    ' The failing file is kept under a timestamped name, so the next startup no
                    ' longer finds zsdb.txt and skips this attempt.
                    FileSys.RenameFile(FileZSDB, e.ProjectPath & "dbbak\zsdb_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".txt")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' 处理启动事件
    ''' </summary>
    ''' <remarks>本函数不能包含任何用户界面操作，但可以抛出异常</remarks>
    Public Sub Startup()
        Functions.Execute("OZ初始化")
        ' Only developers keep table captions visible.
        If User.Type <> UserTypeEnum.Developer Then
            TableCaptionVisible = False
        End If

        ' The tray icon of the global code: a double click brings the main window back.
        TrayIcon.Icon = System.Drawing.SystemIcons.Application
        TrayIcon.Text = BaseMainForm.Text
        TrayIcon.Visible = True
        AddHandler TrayIcon.DoubleClick, AddressOf TrayIcon_DoubleClick

        Forms("ozon").Open()
    End Sub

    ''' <summary>
    ''' 处理项目关闭前的事件
    ''' </summary>
    ''' <param name="e">事件对象，通过该对象的属性可获取或者设置需要的信息</param>
    ''' <remarks>
    ''' 本函数不能包含任何用户界面操作，但可以抛出异常
    ''' </remarks>
    Public Sub BeforeCloseProject(ByVal e As Foxtable.BeforeCloseProjectEventArgs)

        ' Edits are finished before saving so pending edits are included; one table's error does
        ' not stop the rest. A table that could not be saved is reported to the host afterwards,
        ' which keeps the project open.
        For Each pTable As Foxtable.Table In Tables
            Try
                pTable.FinishEditing()
            Catch ex As Exception

            End Try
        Next
        Dim failed As String = ""
        For Each pDT As Foxtable.DataTable In DataTables
            Try
                pDT.Save()
            Catch ex As Exception
                failed &= vbCrLf & pDT.Name & "：" & ex.Message
            End Try
        Next
        If failed <> "" Then Throw New Exception("以下数据表保存失败，修改还没保存：" & failed)
        TrayIcon.Visible = False

    End Sub

End Module

' Prints or previews shipping-label PDFs for a set of order numbers, taken from the argument or
' from the checked rows of a table, and returns a message that is empty when nothing needs
' reporting. Control runs in stages: a re-entry guard on the shared OZ_Busy variable, collecting
' order numbers, downloading labels missing from the downmd folder through the OZ面单下载 function,
' locating Edge and a PDF tool, sorting each order into preview, print or fallback lists, and
' finally opening a print dialog by one route. The shared variables OZ_Host, OZ_PdfTool and
' OZ_PrintTool carry state between calls and other functions. Option Compare Text makes the = and
' > string tests here ignore case, while List.Contains still compares exactly.
Option Compare Text

Partial Public Module UserCode

    '自定义函数：批量打印面单
    Public Function BatchPrintLabels(ByVal Args() As Object) As Object
        '参数（都可不传）：
        '  Args(0) 订单编号列表（List(Of String)）。不传就从表里取勾选行的「发货号」
        '  Args(1) 动作："打印"（默认，弹打印窗口）或 "预览"（只打开 PDF，不打印）
        '  Args(2) 打印机名称。不传则用系统默认打印机

        ' ===== 防重入：上一次任务还没完成时直接返回 =====
        If CBool(Foxtable.OO_00oOO.Vars.Var("OZ_Busy")) Then
            Return "上一次任务还没跑完，等它出结果再来。"
        End If

        '---- 接口参数还没初始化时，先执行初始化 ----
        If Foxtable.OO_00oOO.Vars.Var("OZ_Host") Is Nothing Then
            Foxtable.OO_00oOO.Functions.Execute("OZ初始化")
        End If

        '---- 订单编号：传了就用传的 ----
        Dim OrderList As List(Of String) = Nothing
        ' A passed list must be a List(Of String). An empty list is treated like no argument and
        ' falls through to the checked-row lookup below.
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then
            OrderList = CType(Args(0), List(Of String))
        End If
        ' 动作：传空或者没传，默认'打印'
        Dim PrintAction As String = "打印"
        ' A blank or whitespace-only action falls back to 打印.
        If Args.Length >= 2 AndAlso Args(1) IsNot Nothing Then PrintAction = CStr(Args(1)).Trim()
        If PrintAction = "" Then PrintAction = "打印"
        ' 打印机名字：传了就用传的
        Dim PrinterArg As String = ""
        If Args.Length >= 3 AndAlso Args(2) IsNot Nothing Then PrinterArg = CStr(Args(2)).Trim()

        '---- 收集要处理的订单编号 ----
        ' 没传就从表格里把「勾选行」的「发货号」拿出来
        If OrderList Is Nothing OrElse OrderList.Count = 0 Then
            OrderList = New List(Of String)()
            '先确定用哪张表：优先「OZON订单」表里有勾选行；否则找有勾选行且有发货号字段的表
            Dim BestTable As Foxtable.Table = Nothing
            ' The table is chosen by a three-step fallback: OZON订单 if it has checked rows,
            ' otherwise the first table in Tables with checked rows and a 发货号 column, otherwise
            ' OZON订单 even with nothing checked. Errors such as a missing table are swallowed, so
            ' each failed step just leaves BestTable as Nothing.
            Try
                If Foxtable.OO_00oOO.Tables("OZON订单").GetCheckedRows().Count > 0 Then
                    BestTable = Foxtable.OO_00oOO.Tables("OZON订单")
                End If
            Catch
            End Try
            If BestTable Is Nothing Then
                For Each Tb As Foxtable.Table In Foxtable.OO_00oOO.Tables
                    Try
                        If Tb.GetCheckedRows().Count > 0 Then
                            If Tb.DataTable.DataCols.Contains("发货号") Then
                                BestTable = Tb : Exit For
                            End If
                        End If
                    Catch
                    End Try
                Next
            End If
            ' 如果上面都没找到，就按表名找『OZON订单』
            If BestTable Is Nothing Then
                Try : BestTable = Foxtable.OO_00oOO.Tables("OZON订单") : Catch : End Try
            End If

            If Not BestTable Is Nothing Then
                Dim RowList As List(Of Foxtable.Row) = BestTable.GetCheckedRows()
                For Each CheckRow As Foxtable.Row In RowList
                    If Not CheckRow Is Nothing Then
                        Dim Num As String = ""
                        Try
                            ' A row whose 发货号 cannot be read keeps Num empty and is skipped.
                            ' Duplicates are dropped, so two rows with the same number give one
                            ' label.
                            Num = CheckRow("发货号").ToString().Trim()
                        Catch
                        End Try
                        If Num > "" AndAlso Not OrderList.Contains(Num) Then
                            OrderList.Add(Num)
                        End If
                    End If
                Next
            End If
        End If

        ' Returning here leaves OZ_Busy untouched because it is not set until further down.
        If OrderList.Count = 0 Then
            Return "还没认到任何勾选的订单。" & vbCrLf & vbCrLf & _
                   "在表格最左边的小方框里勾选订单（可以勾多个），再点这个按钮。"
        End If

        '---- 准备本地面单目录 downmd ----
        Dim LabelDir As String = Foxtable.OO_00oOO.ProjectPath & "downmd"
        Try
            If Not IO.Directory.Exists(LabelDir) Then IO.Directory.CreateDirectory(LabelDir)
        Catch
        End Try

        '开始真正处理之前，把 OZ_Busy 亮起来，让同一时刻第二次点击在入口就被拦住
        Foxtable.OO_00oOO.Vars.Var("OZ_Busy") = True
        ' Nothing in this function reads OZ_TaskStart.
        Foxtable.OO_00oOO.Vars.Var("OZ_TaskStart") = DateTime.Now

        Dim Idx As Integer = 0
        ' Entries are either a bare order number, when no PDF was found, or text carrying a
        ' reason. The summary prints each entry as one line.
        Dim Failed As New List(Of String)       '失败清单：订单编号 + 原因
        Dim NoPrintWin As New List(Of String)   '没法弹打印窗口的，退回打开 PDF 让用户手动打印
        Dim ToPrint As New List(Of String)      '准备送打印的 PDF 本地文件路径
        Dim ReDownPayload As String = ""        '补下载面单的结果

        Try
            '---- 进度条开始 ----
            Try
                ' Each status-bar update has its own Try, so UI errors never stop the work.
                ' DoEvents plus Refresh lets the bar repaint during the long synchronous steps.
                Foxtable.RibbonMenu.StatusBar.ProgressBar.Visible = True
                Foxtable.RibbonMenu.StatusBar.ProgressBar.Value = 0
                Foxtable.RibbonMenu.StatusBar.Message1 = "正在准备面单…"
                Foxtable.RibbonMenu.StatusBar.Message2 = "0%"
                System.Windows.Forms.Application.DoEvents()
                Foxtable.RibbonMenu.StatusBar.Refresh()
            Catch
            End Try

            '---- 先把本地没有面单的订单下载下来 ----
            '判断标准：本地目录既没有 面单_编号.pdf 也没有 编号.pdf
            Dim ToDown As New List(Of String)
            ' A label counts as present under either naming scheme. For example, order 123 is not
            ' downloaded if downmd holds 123.pdf or 面单_123.pdf.
            For Each OrderNum As String In OrderList
                Dim IdPdf As String = IO.Path.Combine(LabelDir, OrderNum & ".pdf")
                Dim PdfFile As String = IO.Path.Combine(LabelDir, "面单_" & OrderNum & ".pdf")
                If Not IO.File.Exists(IdPdf) AndAlso Not IO.File.Exists(PdfFile) Then ToDown.Add(OrderNum)
            Next

            If ToDown.Count > 0 Then
                Try
                    Foxtable.RibbonMenu.StatusBar.Message1 = "有 " & ToDown.Count & " 单本地没面单，正在下载…"
                    System.Windows.Forms.Application.DoEvents()
                    Foxtable.RibbonMenu.StatusBar.Refresh()
                Catch
                End Try
                '调用『OZ面单下载』下载缺少的面单
                ReDownPayload = CStr(Foxtable.OO_00oOO.Functions.Execute("OZ面单下载", ToDown, False, True))

                '面单下完了，把进度条重置
                Try
                    ' The bar is reset after the download so the per-order percentages start from
                    ' zero.
                    Foxtable.RibbonMenu.StatusBar.ProgressBar.Visible = True
                    Foxtable.RibbonMenu.StatusBar.ProgressBar.Value = 0
                    Foxtable.RibbonMenu.StatusBar.Message1 = "正在" & PrintAction & "面单…"
                    Foxtable.RibbonMenu.StatusBar.Message2 = "0%"
                    System.Windows.Forms.Application.DoEvents()
                    Foxtable.RibbonMenu.StatusBar.Refresh()
                Catch
                End Try
            End If

            '---- 选打印工具 & 打印机 ----
            Dim PdfApp As String = ""      '可弹打印窗口的 PDF 软件，没有就留空
            Dim PdfMod As String = ""      'PdfApp 的文件名小写，用来判断该怎么调用
            Dim EdgeApp As String = ""     'Edge 的路径（用其 PDF 查看器预览和打印）
            Dim PrinterName As String = PrinterArg

            Dim EdgeCandidates As New List(Of String)
            EdgeCandidates.Add("C:\Program Files (x86)\Microsoft\Edge\Application\msedge.exe")
            EdgeCandidates.Add("C:\Program Files\Microsoft\Edge\Application\msedge.exe")
            For Each EdgeCand As String In EdgeCandidates
                If IO.File.Exists(EdgeCand) Then EdgeApp = EdgeCand : Exit For
            Next
            ' Edge is looked up at two fixed install paths first, then in the App Paths registry
            ' default value. Appending "" turns a missing value into an empty string instead of
            ' Nothing.
            If EdgeApp = "" Then
                Try
                    Dim EdgeKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\msedge.exe")
                    If Not EdgeKey Is Nothing Then EdgeApp = CStr(EdgeKey.GetValue(Nothing) & "").Trim() : EdgeKey.Close()
                Catch
                End Try
            End If

            '只有动作是打印，才找打印工具和选打印机
            If PrintAction = "打印" Then
                '---- 选可弹打印窗口的 PDF 软件 ----
                PdfApp = CStr(Foxtable.OO_00oOO.Vars.Var("OZ_PdfTool")) & ""
                ' OZ_PdfTool caches the found tool across calls. A cached path that no longer
                ' exists is discarded, so the search runs again.
                If PdfApp > "" AndAlso Not IO.File.Exists(PdfApp) Then PdfApp = ""
                If PdfApp = "" Then
                    Dim PdfCandidates As New List(Of String)
                    PdfCandidates.Add("C:\OZON工具\SumatraPDF\SumatraPDF.exe")
                    PdfCandidates.Add("C:\Program Files (x86)\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe")
                    PdfCandidates.Add("C:\Program Files\Adobe\Acrobat Reader DC\Reader\AcroRd32.exe")
                    PdfCandidates.Add("C:\Program Files (x86)\Adobe\Reader 11.0\Reader\AcroRd32.exe")
                    PdfCandidates.Add("C:\Program Files\Adobe\Reader 11.0\Reader\AcroRd32.exe")
                    PdfCandidates.Add("C:\Program Files\Adobe\Acrobat DC\Acrobat\Acrobat.exe")
                    PdfCandidates.Add("C:\Program Files (x86)\Foxit Software\Foxit Reader\FoxitReader.exe")
                    PdfCandidates.Add("C:\Program Files\Foxit Software\Foxit Reader\FoxitReader.exe")
                    PdfCandidates.Add("C:\Program Files\SumatraPDF\SumatraPDF.exe")
                    ' Candidates are tried in list order, and the first existing one wins. Only
                    ' when none exists does the code search the folders in Dirs recursively;
                    ' errors there, such as denied access, just leave PdfApp empty.
                    For Each PdfCand As String In PdfCandidates
                        If IO.File.Exists(PdfCand) Then PdfApp = PdfCand : Exit For
                    Next
                    If PdfApp = "" Then
                        Try
                            Dim Dirs() As String = {"C:\Program Files (x86)\Adobe", "C:\Program Files\Adobe"}
                            For Each DirPath As String In Dirs
                                If IO.Directory.Exists(DirPath) Then
                                    Dim Findeds() As String = IO.Directory.GetFiles(DirPath, "AcroRd32.exe", IO.SearchOption.AllDirectories)
                                    If Findeds.Length > 0 Then PdfApp = Findeds(0) : Exit For
                                    Findeds = IO.Directory.GetFiles(DirPath, "Acrobat.exe", IO.SearchOption.AllDirectories)
                                    If Findeds.Length > 0 Then PdfApp = Findeds(0) : Exit For
                                End If
                            Next
                        Catch
                        End Try
                    End If
                    If PdfApp > "" Then Foxtable.OO_00oOO.Vars.Var("OZ_PdfTool") = PdfApp
                End If
                ' PdfMod is tested only for "sumatra". When no tool was found, GetFileName("")
                ' gives "", so the Sumatra branch cannot match.
                PdfMod = IO.Path.GetFileName(PdfApp).ToLower()

                '---- 选打印机（不传就用系统默认打印机）----
                If PrinterName = "" Then
                    Try
                        ' A new PrinterSettings starts with the system default printer, so its
                        ' PrinterName is the default printer's name.
                        Dim ps As New System.Drawing.Printing.PrinterSettings()
                        PrinterName = ps.PrinterName
                    Catch
                    End Try
                End If
            End If

            '==== 逐订单处理 ====
            '  预览  →  每单直接打开 PDF，不打印
            '  打印  →  收集面单文件，稍后统一弹打印窗口
            For Each OrderNum As String In OrderList
                Idx += 1
                '更新进度条到『正在打印 N / 总数』
                Try
                    ' CInt rounds the percentage. With 3 orders: Idx 1 gives 33.33 and shows 33,
                    ' Idx 2 gives 66.67 and shows 67, Idx 3 shows 100.
                    Foxtable.RibbonMenu.StatusBar.ProgressBar.Value = CInt(Idx * 100 / OrderList.Count)
                    Foxtable.RibbonMenu.StatusBar.Message2 = CInt(Idx * 100 / OrderList.Count) & "%"
                    Foxtable.RibbonMenu.StatusBar.Message1 = "正在" & PrintAction & "面单  " & Idx & " / " & OrderList.Count
                    System.Windows.Forms.Application.DoEvents()
                    Foxtable.RibbonMenu.StatusBar.Refresh()
                Catch
                End Try

                ' The bare-number name is checked first, so if both files exist, that one is used.
                Dim PdfPath As String = IO.Path.Combine(LabelDir, OrderNum & ".pdf")                '新版：直接用发货号命名
                If Not IO.File.Exists(PdfPath) Then PdfPath = IO.Path.Combine(LabelDir, "面单_" & OrderNum & ".pdf")  '老版：用“面单_”前缀命名
                ' A label still missing after the download adds only the order number to Failed,
                ' and the order is skipped.
                If Not IO.File.Exists(PdfPath) Then
                    Failed.Add(OrderNum)
                    Continue For
                End If

                ' In preview mode each PDF opens in its own Edge window. Without Edge,
                ' Process.Start on the file path relies on the system file association.
                If PrintAction = "预览" Then
                    '只在电脑上开 PDF，不打印
                    Try
                        If EdgeApp > "" Then
                            Dim pvPsi As New System.Diagnostics.ProcessStartInfo()
                            pvPsi.FileName = EdgeApp
                            pvPsi.Arguments = "--new-window """ & PdfPath & """"
                            pvPsi.UseShellExecute = False
                            System.Diagnostics.Process.Start(pvPsi)
                        Else
                            System.Diagnostics.Process.Start(PdfPath)   '没装 Edge，交给系统默认 PDF 软件打开
                        End If
                    Catch Ex As Exception
                        Failed.Add(OrderNum & "   打不开：" & Ex.Message)
                    End Try
                ElseIf PdfApp = "" AndAlso EdgeApp = "" Then
                    '找不到能弹打印窗口的 PDF 软件，也没有 Edge：退回打开 PDF 让用户手动打
                    NoPrintWin.Add(OrderNum)
                Else
                    '记下来，后面统一弹打印窗口
                    ToPrint.Add(PdfPath)
                End If
            Next

            '---- 统一弹窗打印 ----
            If PrintAction = "打印" AndAlso ToPrint.Count > 0 Then
                Try
                    Foxtable.RibbonMenu.StatusBar.Message1 = "正在打开打印窗口，请在窗口里选纸张尺寸…"
                    Foxtable.RibbonMenu.StatusBar.Message2 = ""
                    System.Windows.Forms.Application.DoEvents()
                    Foxtable.RibbonMenu.StatusBar.Refresh()
                Catch
                End Try

                If EdgeApp > "" Then
                    Try
                        ' 多份面单时尽量合并成一个 PDF
                        Dim ShowPdf As String = ""
                        ' One file is shown directly. Several files are merged so that a single
                        ' dialog prints them all.
                        If ToPrint.Count = 1 Then
                            ShowPdf = ToPrint(0)
                        Else
                            '先清一下旧的合并文件
                            Try
                                ' Old merge files are deleted first, so the folder keeps only the
                                ' latest merge. A file that is locked stays, and the error is
                                ' ignored.
                                For Each OldMerge As String In IO.Directory.GetFiles(LabelDir, "面单合并_*.pdf")
                                    IO.File.Delete(OldMerge)
                                Next
                            Catch
                            End Try
                            Dim QpdfApp As String = "C:\OZON工具\qpdf\qpdf.exe"   '用 qpdf 合并多份面单
                            If IO.File.Exists(QpdfApp) Then
                                Dim MergePdf As String = IO.Path.Combine(LabelDir, "面单合并_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".pdf")   '面单合并_20260417_124017.pdf
                                ' For a.pdf and b.pdf the arguments become --empty --pages "a.pdf"
                                ' "b.pdf" -- "merge file". qpdf starts from an empty document and
                                ' appends every page of each listed file in order.
                                Dim QpArgs As String = "--empty --pages"
                                For Each MergeItem As String In ToPrint
                                    QpArgs &= " """ & MergeItem & """"
                                Next
                                QpArgs &= " -- """ & MergePdf & """"
                                Dim qPsi As New System.Diagnostics.ProcessStartInfo()
                                qPsi.FileName = QpdfApp
                                qPsi.Arguments = QpArgs
                                qPsi.UseShellExecute = False
                                qPsi.CreateNoWindow = True
                                Dim qPr As System.Diagnostics.Process = System.Diagnostics.Process.Start(qPsi)
                                ' qpdf gets up to 30 s. The merge is used only if the process
                                ' exited with code 0 and the output file exists; otherwise ShowPdf
                                ' stays empty and the per-file route below runs.
                                If Not qPr Is Nothing Then qPr.WaitForExit(30000)
                                If Not qPr Is Nothing AndAlso qPr.HasExited AndAlso qPr.ExitCode = 0 AndAlso IO.File.Exists(MergePdf) Then
                                    ShowPdf = MergePdf
                                End If
                            End If
                        End If

                        If ShowPdf > "" Then
                            '在 Edge 的 PDF 查看器里开成一个窗口，再弹打印窗口
                            Dim BrwPsi As New System.Diagnostics.ProcessStartInfo()
                            BrwPsi.FileName = EdgeApp
                            BrwPsi.Arguments = "--new-window """ & ShowPdf & """"
                            BrwPsi.UseShellExecute = False
                            System.Diagnostics.Process.Start(BrwPsi)
                            '等浏览器打开，再按 Ctrl+P
                            Dim KWaitStart As DateTime = DateTime.Now
                            Do While (DateTime.Now - KWaitStart).TotalSeconds < 3
                                System.Threading.Thread.Sleep(100)
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                            Try : System.Windows.Forms.SendKeys.SendWait("^p") : Catch : End Try
                            If ToPrint.Count > 1 Then
                                ' OZ_PrintTool records which route was taken. This function never
                                ' reads it back.
                                Foxtable.OO_00oOO.Vars.Var("OZ_PrintTool") = "Edge（已合并 " & ToPrint.Count & " 张面单，选好纸张一次打印）"
                            Else
                                Foxtable.OO_00oOO.Vars.Var("OZ_PrintTool") = "Edge（打印预览窗口）"
                            End If
                        Else
                            '没能合并：逐单在 Edge 里打开并弹打印窗口
                            For Each EachPdf As String In ToPrint
                                Dim ePsi As New System.Diagnostics.ProcessStartInfo()
                                ePsi.FileName = EdgeApp
                                ePsi.Arguments = "--new-window """ & EachPdf & """"
                                ePsi.UseShellExecute = False
                                System.Diagnostics.Process.Start(ePsi)
                                Dim EWaitStart As DateTime = DateTime.Now
                                Do While (DateTime.Now - EWaitStart).TotalSeconds < 3
                                    System.Threading.Thread.Sleep(100)
                                    System.Windows.Forms.Application.DoEvents()
                                Loop
                                Try : System.Windows.Forms.SendKeys.SendWait("^p") : Catch : End Try
                                System.Threading.Thread.Sleep(500)
                                System.Windows.Forms.Application.DoEvents()
                            Next
                            Foxtable.OO_00oOO.Vars.Var("OZ_PrintTool") = "Edge（逐单打印预览）"
                        End If
                    Catch Ex As Exception
                        Failed.Add("打开打印窗口失败：" & Ex.Message)
                    End Try
                ElseIf PdfMod.Contains("sumatra") Then
                    '---- 没有 Edge，用 SumatraPDF 一次打开所有面单，弹打印窗口 ----
                    Dim SumArgs As New System.Text.StringBuilder()
                    ' SumatraPDF receives all files in one command line. The code polls every 300
                    ' ms for up to 180 s for the process to exit, then continues even if it is
                    ' still open.
                    SumArgs.Append("-print-dialog -exit-when-done")
                    For Each PdfItem As String In ToPrint
                        SumArgs.Append(" """ & PdfItem & """")
                    Next
                    Try
                        Dim sPsi As New System.Diagnostics.ProcessStartInfo()
                        sPsi.FileName = PdfApp
                        sPsi.Arguments = SumArgs.ToString()
                        sPsi.UseShellExecute = False
                        sPsi.CreateNoWindow = True
                        Dim sPr As System.Diagnostics.Process = System.Diagnostics.Process.Start(sPsi)
                        If Not sPr Is Nothing Then
                            Dim sWaitStart As DateTime = DateTime.Now
                            Do While Not sPr.HasExited AndAlso (DateTime.Now - sWaitStart).TotalSeconds < 180
                                System.Threading.Thread.Sleep(300)
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                        End If
                        Foxtable.OO_00oOO.Vars.Var("OZ_PrintTool") = "SumatraPDF（弹打印窗口）"
                    Catch Ex As Exception
                        Failed.Add("打开打印窗口失败：" & Ex.Message)
                    End Try
                Else
                    '---- 有 PDF 软件但不是 Sumatra：逐单送到打印窗口，用户在窗口里手动点「打印」 ----
                    For Each PdfItem As String In ToPrint
                        Try
                            Dim pPsi As New System.Diagnostics.ProcessStartInfo()
                            pPsi.FileName = PdfApp
                            pPsi.Arguments = "/p """ & PdfItem & """"
                            pPsi.UseShellExecute = False
                            pPsi.CreateNoWindow = True
                            System.Diagnostics.Process.Start(pPsi)
                            System.Threading.Thread.Sleep(1500)
                            System.Windows.Forms.Application.DoEvents()
                        Catch Ex As Exception
                            Failed.Add(IO.Path.GetFileNameWithoutExtension(PdfItem) & "   打印出错：" & Ex.Message)
                        End Try
                    Next
                    Foxtable.OO_00oOO.Vars.Var("OZ_PrintTool") = IO.Path.GetFileNameWithoutExtension(PdfApp) & "（弹打印窗口）"
                End If
            End If

        Catch Ex As Exception
            ' An unexpected error lands in Failed as one line, so the summary shows it alongside
            ' failed orders.
            Failed.Add("整体出错：" & Ex.Message)
        Finally
            '无论正常结束还是出错，都关掉进度条并清空 OZ_Busy
            Try
                Foxtable.RibbonMenu.StatusBar.ProgressBar.Visible = False
                Foxtable.RibbonMenu.StatusBar.ProgressBar.Value = 0
                Foxtable.RibbonMenu.StatusBar.Message1 = ""
                Foxtable.RibbonMenu.StatusBar.Message2 = ""
                System.Windows.Forms.Application.DoEvents()
                Foxtable.RibbonMenu.StatusBar.Refresh()
            Catch
            End Try
            ' This reset sits outside the status-bar Try, so it runs even if that cleanup throws.
            Foxtable.OO_00oOO.Vars.Var("OZ_Busy") = False
        End Try

        '---- 汇总结果 ----
        Dim Sb As New System.Text.StringBuilder()
        If PrintAction = "预览" Then
            ' In preview mode the result is "" when nothing failed. Failed here also includes
            ' orders whose PDF could not be opened.
            If Failed.Count = 0 Then Return ""
            Sb.AppendLine("共勾选 " & OrderList.Count & " 单，有 " & Failed.Count & " 单没有面单文件：")
            For Each X As String In Failed
                Sb.AppendLine("   " & X)
            Next
        Else
            ' In print mode the result is "" only when both lists are empty. The download report
            ' and folder path then go unreported.
            If Failed.Count = 0 AndAlso NoPrintWin.Count = 0 Then Return ""
            Sb.AppendLine("共勾选 " & OrderList.Count & " 单，有 " & Failed.Count & " 单没送到打印窗口：")
            For Each X As String In Failed
                Sb.AppendLine("   " & X)
            Next
        End If
        Sb.AppendLine("面单目录：" & LabelDir)
        '有补下载的面单，把下载结果也报一声
        If ReDownPayload > "" Then
            Sb.AppendLine()
            Sb.AppendLine("---- 补下载面单 ----")
            Sb.AppendLine(ReDownPayload)
        End If
        If NoPrintWin.Count > 0 Then
            Sb.AppendLine()
            Sb.AppendLine("这台电脑上没找到 Edge，也没找到能弹打印窗口的 PDF 软件（Adobe Reader / Foxit / SumatraPDF）。")
            Sb.AppendLine("已帮你打开这几单的 PDF，手动点打印即可：")
            For Each X As String In NoPrintWin
                ' Each fallback order's PDF is found again with the same two-name lookup and
                ' opened through the file association. Explorer then opens the label folder.
                Dim XPdf As String = IO.Path.Combine(LabelDir, X & ".pdf")
                If Not IO.File.Exists(XPdf) Then XPdf = IO.Path.Combine(LabelDir, "面单_" & X & ".pdf")
                Try : System.Diagnostics.Process.Start(XPdf) : Catch : End Try
                Sb.AppendLine("   " & X)
            Next
            Try : System.Diagnostics.Process.Start("explorer.exe", LabelDir) : Catch : End Try
        End If
        Return Sb.ToString()
    End Function

End Module

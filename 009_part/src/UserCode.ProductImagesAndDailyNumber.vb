' Downloads the main image of each given product into the project's photos folder, and builds the
' next daily serial number for a table. OzCacheProductImages works in this order. It cleans and
' de-duplicates the ids and derives a safe file name for each, then returns early if every id
' already has an image file. Otherwise it queries "/v3/product/info/list" through the OZ请求
' function in batches of 100, over three waves. From each returned item it pulls an image URL,
' downloads the file and converts non-jpg files to jpg. It reports progress in the RibbonMenu
' status bar and returns a summary text. OzGetNextDailyNumber finds the highest sequence under
' today's prefix and adds one. Option Compare Text makes operators such as =, > and < ignore case,
' but List.Contains and Dictionary keys still match case-sensitively.
Option Compare Text

Imports Foxtable
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Module UserCode

    ' 把商品主图下载到项目的 photos 目录
    ' 参数 1：商品编号列表 List(Of String)；参数 2：是否在状态栏显示进度
    ' 返回本轮统计信息
    Public Function OzCacheProductImages(Args() As Object) As Object
        ' Args(0) must hold a List(Of String); CType throws for any other type, and an empty Args
        ' array throws on the index.
        Dim Inputs As List(Of String) = CType(Args(0), List(Of String))

        ' 参数 2：是否在状态栏显示进度
        Dim bShowProgress As Boolean = False
        If Args.Length >= 2 AndAlso Args(1) IsNot Nothing Then
            ' A value CBool cannot convert leaves progress off instead of raising an error.
            Try : bShowProgress = CBool(Args(1)) : Catch : End Try
        End If

        ' 初始化 OZ 全局配置（确保 OZ_Host 等已加载）
        If Foxtable.Vars("OZ_Host") Is Nothing Then Foxtable.Functions.Execute("OZ初始化")

        '-------------------- ① 收集输入图片文件名 --------------------
        If Inputs Is Nothing OrElse Inputs.Count = 0 Then Return "没有需要下载的图片。"

        Dim TargetFolder As String = Foxtable.ProjectPath & "photos"
        ' If the folder cannot be created the error is swallowed here; each later File.Create then
        ' fails and is recorded per item in sErrorDetails.
        Try
            If Not Directory.Exists(TargetFolder) Then
                Directory.CreateDirectory(TargetFolder)
            End If
        Catch
        End Try

        ' InputList keeps trimmed ids in first-seen order without duplicates; Name2Offer maps each
        ' id to the file-name base used for every path and report line.
        Dim InputList As New List(Of String)
        Dim Name2Offer As New Dictionary(Of String, String)

        For Each offer As String In Inputs
            If offer Is Nothing Then Continue For
            Dim cleanOffer As String = offer.Trim()
            ' Under Option Compare Text, > "" is true for any non-empty string; the duplicate test
            ' through List.Contains is case-sensitive.
            If cleanOffer > "" AndAlso Not InputList.Contains(cleanOffer) Then
                Dim fileNameBase As String = cleanOffer
                ' Each of the nine characters Windows forbids in file names becomes an underscore,
                ' so "AB/12:3" is saved as "AB_12_3".
                For Each c As Char In "\/:*?""<>|"
                    fileNameBase = fileNameBase.Replace(c, "_"c)
                Next
                If fileNameBase.Length > 80 Then fileNameBase = fileNameBase.Substring(0, 80)
                InputList.Add(cleanOffer)
                Name2Offer(cleanOffer) = fileNameBase
            End If
        Next
        If InputList.Count = 0 Then Return "没有需要下载的图片。"

        ' Counts ids that already have a file under any of the four extensions; these are still
        ' queried later but skipped just before download.
        Dim nExistsBefore As Integer = 0
        Dim nTotalInput As Integer = 0
        For Each Name As String In InputList
            Dim Ext As String
            Dim Exists As Boolean = False
            For Each Ext In {".jpg", ".jpeg", ".png", ".webp"}
                If File.Exists(Path.Combine(TargetFolder, Name2Offer(Name) & Ext)) Then
                    Exists = True
                    Exit For
                End If
            Next
            If Exists Then nExistsBefore += 1
            nTotalInput += 1
        Next

        ' Example: 40 unique ids with 40 existing files gives 0 and returns at once without any
        ' request.
        Dim nNeedHandle As Integer = InputList.Count - nExistsBefore
        If nNeedHandle = 0 Then
            Return "商品图片：这批 " & InputList.Count & " 个商品的图片本地都已存在，不用下载。" & vbCrLf & "图片目录：" & TargetFolder
        End If

        ' DoEvents lets the window repaint during this long synchronous loop; UI errors are
        ' ignored so a missing status bar never stops the downloads.
        If bShowProgress Then
            Try
                RibbonMenu.StatusBar.ProgressBar.Visible = True
                RibbonMenu.StatusBar.ProgressBar.Value = 0
                RibbonMenu.StatusBar.Message1 = "正在准备商品图片…"
                RibbonMenu.StatusBar.Message2 = "0%"
                System.Windows.Forms.Application.DoEvents()
                RibbonMenu.StatusBar.Refresh()
            Catch
            End Try
        End If

        Dim nDoneCount As Integer = 0
        ' From here nTotalInput counts the downloads tried, for the progress bar.
        nTotalInput = 0

        Dim sErrorDetails As New List(Of String)
        Dim sNoImgLines As New List(Of String)
        Dim dReturnedNames As New Dictionary(Of String, Boolean)

        Dim PrimaryPending As New List(Of String)
        Dim AlternatePending As New List(Of String)
        ' Ids that parse as Long, such as "123456", go to the sku wave; others, such as "AB-1", go
        ' to the offer_id wave.
        For Each offerAny As String In InputList
            Dim nNumericOfferId As Long = 0
            If Long.TryParse(offerAny, nNumericOfferId) Then
                AlternatePending.Add(offerAny)
            Else
                PrimaryPending.Add(offerAny)
            End If
        Next

        Dim nBatchSize As Integer = 100
        Dim nApiCalled As Integer = 0
        ' Example: 250 non-numeric and 30 numeric ids give 3 + 1 = 4 batches; wave 2 adds its own
        ' batches once its list is known.
        Dim nBatchTotal As Integer = _
            CInt(Math.Ceiling(PrimaryPending.Count / nBatchSize)) + _
            CInt(Math.Ceiling(AlternatePending.Count / nBatchSize))
        If nBatchTotal = 0 Then nBatchTotal = 1

        Dim dFailedNames As New Dictionary(Of String, Boolean)
        Dim AltQueryPending As New List(Of String)

        ' Three waves run in order: 0 queries non-numeric ids as offer_id, 1 queries numeric ids
        ' as sku, 2 re-queries as offer_id the numeric ids that no returned item has matched yet.
        ' Wave 2 builds its list only now, because it depends on what waves 0 and 1 recorded in
        ' dReturnedNames.
        For nWave As Integer = 0 To 2
            If nWave = 2 Then
                AltQueryPending = New List(Of String)
                For Each offerFlat As String In InputList
                    Dim flatNumericId As Long = 0
                    If Long.TryParse(offerFlat, flatNumericId) AndAlso Not dReturnedNames.ContainsKey(Name2Offer(offerFlat)) AndAlso Not AltQueryPending.Contains(offerFlat) Then
                        AltQueryPending.Add(offerFlat)
                    End If
                Next
                If AltQueryPending.Count = 0 Then Continue For
                ' Only here is the total raised for wave 2, so the displayed "n / total" can grow
                ' while the loop runs.
                nBatchTotal += CInt(Math.Ceiling(AltQueryPending.Count / nBatchSize))
            End If

            ' Waves 0 and 2 send the ids under offer_id; only wave 1 sends them under sku.
            Dim bUseSku As Boolean = (nWave = 1)
            Dim ListInThisWave As List(Of String)
            If nWave = 0 Then
                ListInThisWave = PrimaryPending
            ElseIf nWave = 1 Then
                ListInThisWave = AlternatePending
            Else
                ListInThisWave = AltQueryPending
            End If

            If ListInThisWave.Count = 0 Then Continue For

            Dim nPos As Integer = 0
            ' Each pass takes up to nBatchSize ids starting at nPos and moves nPos past them
            ' before the request, so a failed batch is not retried. Example: 230 ids become slices
            ' 0–99, 100–199 and 200–229.
            While nPos < ListInThisWave.Count
                nApiCalled += 1

                ' 每批刷新进度
                Try
                    RibbonMenu.StatusBar.Message1 = "正在查商品图片地址  第 " & nApiCalled & " / " & nBatchTotal & " 批（新下 " & nDoneCount & "，已有 " & nExistsBefore & "）"
                    System.Windows.Forms.Application.DoEvents()
                    RibbonMenu.StatusBar.Refresh()
                Catch
                End Try

                Dim BodyArray As New JArray
                Dim BatchIdsThisRound As New List(Of String)
                Dim i As Integer = nPos
                While i < ListInThisWave.Count AndAlso BatchIdsThisRound.Count < nBatchSize
                    BatchIdsThisRound.Add(ListInThisWave(i))
                    BodyArray.Add(ListInThisWave(i))
                    i += 1
                End While
                nPos = i

                Dim Body As New JObject
                If bUseSku Then
                    Body("sku") = BodyArray
                Else
                    Body("offer_id") = BodyArray
                End If
                ' A Nothing result from OZ请求 counts as a failed batch.
                Dim Ret As JObject = CType(Foxtable.Functions.Execute("OZ请求", "/v3/product/info/list", Body, "fast"), JObject)
                ' The sku wave is retried once with the ids as numbers instead of strings; every
                ' id in this wave parses as Long, so none are dropped.
                If Ret Is Nothing AndAlso bUseSku Then
                    Dim BodyNum As New JObject
                    Dim SkuArray As New JArray
                    For Each bid As String In BatchIdsThisRound
                        Dim numIdInBatch As Long = 0
                        If Long.TryParse(bid, numIdInBatch) Then SkuArray.Add(numIdInBatch)
                    Next
                    BodyNum("sku") = SkuArray
                    Ret = CType(Foxtable.Functions.Execute("OZ请求", "/v3/product/info/list", BodyNum, "fast"), JObject)
                End If

                ' Reading OZ_LastError is guarded, so a missing or non-string value still yields
                ' one error line for the whole batch.
                If Ret Is Nothing Then
                    Dim sLastErr As String = ""
                    Try
                        sLastErr = CStr(Foxtable.Vars("OZ_LastError"))
                    Catch
                    End Try
                    sErrorDetails.Add("（第 " & nApiCalled & " 批共 " & BatchIdsThisRound.Count & " 个）查询失败：" & sLastErr)
                    For Each offerInFail As String In BatchIdsThisRound
                        ' Names in a failed batch go into dFailedNames so the final sweep does not also
                        ' list them as having no image. The failure is already counted in
                        ' sErrorDetails.
                        If Not dFailedNames.ContainsKey(Name2Offer(offerInFail)) Then dFailedNames(Name2Offer(offerInFail)) = True
                    Next
                    Continue While
                End If

                ' Items are accepted from a top-level "items" array, from "result.items", or from
                ' "result" when it is itself an array.
                Dim rawItemsArray As JArray = TryCast(Ret("items"), JArray)
                If rawItemsArray Is Nothing Then
                    Dim objResult As JObject = TryCast(Ret("result"), JObject)
                    If objResult IsNot Nothing Then rawItemsArray = TryCast(objResult("items"), JArray)
                End If
                If rawItemsArray Is Nothing Then
                    Dim objResultArr As JArray = TryCast(Ret("result"), JArray)
                    If objResultArr IsNot Nothing Then rawItemsArray = objResultArr
                End If

                ' An empty answer lists every id of the batch as a plain name; a later wave that
                ' matches one removes it again in the final cleanup.
                If rawItemsArray Is Nothing OrElse rawItemsArray.Count = 0 Then
                    For Each offerInEmpty As String In BatchIdsThisRound
                        If Not sNoImgLines.Contains(Name2Offer(offerInEmpty)) Then sNoImgLines.Add(Name2Offer(offerInEmpty))
                    Next
                    Continue While
                End If

                For Each tItemAny As JToken In rawItemsArray
                    Dim objItem As JObject = TryCast(tItemAny, JObject)
                    If objItem Is Nothing Then Continue For

                    ' Each item is matched back to an input id by offer_id first and then by sku;
                    ' these Dictionary lookups are case-sensitive despite Option Compare Text.
                    Dim sOffer As String = "" : If objItem("offer_id") IsNot Nothing Then sOffer = objItem("offer_id").ToString().Trim()
                    Dim sSku As String = "" : If objItem("sku") IsNot Nothing Then sSku = objItem("sku").ToString().Trim()

                    Dim sTargetName As String = ""
                    If sOffer > "" AndAlso Name2Offer.ContainsKey(sOffer) Then sTargetName = sOffer
                    If sTargetName = "" AndAlso sSku > "" AndAlso Name2Offer.ContainsKey(sSku) Then sTargetName = sSku
                    If sTargetName = "" Then Continue For

                    ' dReturnedNames marks every name the platform returned an item for, even one
                    ' with no image URL. It drives the wave 2 selection and the final cleanup of
                    ' the no-image list.
                    If sOffer > "" AndAlso Name2Offer.ContainsKey(sOffer) AndAlso Not dReturnedNames.ContainsKey(Name2Offer(sOffer)) Then dReturnedNames(Name2Offer(sOffer)) = True
                    ' One item can mark two input names when its offer_id and its sku both appear
                    ' in the input.
                    If sSku > "" AndAlso Name2Offer.ContainsKey(sSku) AndAlso Not dReturnedNames.ContainsKey(Name2Offer(sSku)) Then dReturnedNames(Name2Offer(sSku)) = True

                    Dim sUrl As String = ""
                    ' The URL comes from primary_image, using its first element if it is an array
                    ' and its text otherwise. When that is empty, it falls back to the first entry
                    ' of images, which may itself be a nested array.
                    Dim tImgToken As JToken = objItem("primary_image")
                    If tImgToken IsNot Nothing Then
                        Dim objArr As JArray = TryCast(tImgToken, JArray)
                        If objArr IsNot Nothing AndAlso objArr.Count > 0 AndAlso objArr(0) IsNot Nothing Then
                            sUrl = objArr(0).ToString().Trim()
                        Else
                            sUrl = tImgToken.ToString().Trim()
                        End If
                    End If
                    If sUrl = "" Then
                        Dim objImages As JArray = TryCast(objItem("images"), JArray)
                        If objImages IsNot Nothing AndAlso objImages.Count > 0 Then
                            Dim tInner As JToken = objImages(0)
                            If tInner IsNot Nothing Then
                                Dim objInnerArr As JArray = TryCast(tInner, JArray)
                                If objInnerArr IsNot Nothing AndAlso objInnerArr.Count > 0 AndAlso objInnerArr(0) IsNot Nothing Then
                                    sUrl = objInnerArr(0).ToString().Trim()
                                Else
                                    sUrl = tInner.ToString().Trim()
                                End If
                            End If
                        End If
                    End If
                    Dim _pos As Integer = sUrl.ToLower().IndexOf("http")
                    If _pos > 0 Then sUrl = sUrl.Substring(_pos)
                    For Each ch As Char In """'][ "
                        Dim pos2 As Integer = sUrl.IndexOf(ch)
                        If pos2 > 8 Then sUrl = sUrl.Substring(0, pos2)
                    Next
                    sUrl = sUrl.Trim().Trim(""""c).Trim().Trim("'"c).Trim()

                    ' The annotated line differs from the plain name, so the reverse cleanup below
                    ' keeps it even though the name is in dReturnedNames.
                    If sUrl = "" Then
                        If Not sNoImgLines.Contains(Name2Offer(sTargetName) & "（平台没返回图片地址）") Then sNoImgLines.Add(Name2Offer(sTargetName) & "（平台没返回图片地址）")
                        Continue For
                    End If

                    If sUrl.StartsWith("//") Then
                        sUrl = "https:" & sUrl
                    ElseIf sUrl.StartsWith("/") Then
                        sUrl = "https://ir.ozone.ru" & sUrl
                    ElseIf Not sUrl.ToLower().StartsWith("http") Then
                        sUrl = "https://" & sUrl
                    End If

                    Dim sSaveExt As String = ".jpg"
                    Dim LastDotPos As Integer = sUrl.LastIndexOf("."c)
                    Dim LastSlashPos As Integer = sUrl.LastIndexOf("/"c)
                    ' The extension is kept only when the last dot follows the last slash and is
                    ' one of four image types. Example: ".../a.png" saves as .png, while
                    ' ".../a.jpg?v=2" yields ".jpg?v=2" and falls back to .jpg.
                    If LastDotPos > LastSlashPos AndAlso LastDotPos > 0 Then
                        Dim sExt As String = sUrl.Substring(LastDotPos).ToLower()
                        If sExt = ".jpg" OrElse sExt = ".jpeg" OrElse sExt = ".png" OrElse sExt = ".webp" Then
                            sSaveExt = sExt
                        End If
                    End If

                    ' 检查图片是否已有本地
                    Dim sLocalPath As String = Path.Combine(TargetFolder, Name2Offer(sTargetName) & sSaveExt)
                    ' It was counted in nExistsBefore by the first scan.
                    If File.Exists(sLocalPath) Then
                        Continue For
                    End If

                    Try
                        ' SecurityProtocol is a process-wide setting, so this also affects any
                        ' other HTTPS request the program makes. Each download waits at most 30
                        ' seconds, and the response is streamed straight into the file.
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                        Dim req As HttpWebRequest = CType(WebRequest.Create(sUrl), HttpWebRequest)
                        req.Method = "GET"
                        req.Accept = "image/*"
                        req.Timeout = 30000
                        Using res As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse), fsOut As FileStream = File.Create(sLocalPath)
                            res.GetResponseStream().CopyTo(fsOut)
                        End Using

                        ' 非 jpg 的图片另存为 jpg
                        If sSaveExt <> ".jpg" Then
                            Try
                                Dim realPath As String = Path.Combine(TargetFolder, Name2Offer(sTargetName) & ".jpg")
                                Using imgDl As System.Drawing.Image = System.Drawing.Image.FromFile(sLocalPath)
                                    imgDl.Save(realPath, System.Drawing.Imaging.ImageFormat.Jpeg)
                                End Using
                                File.Delete(sLocalPath)
                                sLocalPath = realPath
                            Catch exJpg As Exception
                                sErrorDetails.Add(Name2Offer(sTargetName) & "：另存为 jpg 失败：" & exJpg.Message)
                            End Try
                        End If
                        nDoneCount += 1
                    Catch ex As Exception
                        ' A download cut off midway leaves no partial file to be taken later for
                        ' an image already there.
                        If File.Exists(sLocalPath) Then File.Delete(sLocalPath)
                        ' Left limits the URL to 150 characters so a long address does not flood
                        ' the summary.
                        sErrorDetails.Add(Name2Offer(sTargetName) & "：" & ex.Message & "；地址：" & Left(sUrl, 150))
                    End Try
                    ' Counts every item that reached a download attempt, success or failure; items
                    ' skipped because the file exists are not counted.
                    nTotalInput += 1
                    Try
                        ' The cap keeps the value inside the progress bar's range.
                        Dim nPercent As Integer = CInt(nTotalInput * 100.0 / InputList.Count)
                        If nPercent > 100 Then nPercent = 100
                        RibbonMenu.StatusBar.ProgressBar.Value = nPercent
                        RibbonMenu.StatusBar.Message2 = nPercent & "%"
                        RibbonMenu.StatusBar.Message1 = "正在下载商品图片  " & nTotalInput & " / " & InputList.Count & "（新下 " & nDoneCount & "，已有 " & nExistsBefore & "）"
                        System.Windows.Forms.Application.DoEvents()
                        RibbonMenu.StatusBar.Refresh()
                    Catch
                    End Try
                Next
            End While
        Next

        ' Any id that no item matched, that was in no failed batch and that is not listed yet is
        ' added as a plain name.
        For Each offerSweep As String In InputList
            Dim nameSweep As String = Name2Offer(offerSweep)
            If Not dReturnedNames.ContainsKey(nameSweep) AndAlso Not dFailedNames.ContainsKey(nameSweep) AndAlso Not sNoImgLines.Contains(nameSweep) Then
                sNoImgLines.Add(nameSweep)
            End If
        Next

        ' This runs in reverse so RemoveAt does not shift entries still to be visited. It drops
        ' the plain line of any name a later wave matched. A line that says the platform returned
        ' the item with no image address stays.
        For iSL As Integer = sNoImgLines.Count - 1 To 0 Step -1
            Dim sLine As String = sNoImgLines(iSL)
            If dReturnedNames.ContainsKey(sLine) Then
                sNoImgLines.RemoveAt(iSL)
            End If
        Next

        ' Hides and resets the bar so the next run starts from an empty status bar.
        If bShowProgress Then
            Try
                RibbonMenu.StatusBar.ProgressBar.Value = 0
                RibbonMenu.StatusBar.ProgressBar.Visible = False
                RibbonMenu.StatusBar.Message1 = ""
                RibbonMenu.StatusBar.Message2 = ""
                RibbonMenu.StatusBar.Refresh()
            Catch
            End Try
        End If

        '-------------------- 返回本轮统计信息 --------------------
        Dim sb As New StringBuilder()
        ' The failed figure adds lines, not ids: a failed batch adds one line however many ids it
        ' held, and a jpg conversion failure also adds one.
        sb.AppendLine("商品图片〔图片函数版本：1023-抠网址版〕新下载 " & nDoneCount & " 张，本地已有跳过 " & nExistsBefore & " 张，查不到/失败 " & (sNoImgLines.Count + sErrorDetails.Count) & " 个")
        sb.AppendLine("图片目录：" & TargetFolder)
        If sNoImgLines.Count > 0 Then
            sb.AppendLine("")
            sb.AppendLine("平台查不到图片的（最多列 10 条）：")
            ' Math.Min caps the listing at indexes 0–9, ten lines at most; an empty list skips the
            ' whole block.
            For ii As Integer = 0 To Math.Min(9, sNoImgLines.Count - 1)
                sb.AppendLine("   " & sNoImgLines(ii))
            Next
        End If
        If sErrorDetails.Count > 0 Then
            sb.AppendLine("")
            sb.AppendLine("下载失败的（最多列 10 条）：")
            For ii As Integer = 0 To Math.Min(9, sErrorDetails.Count - 1)
                sb.AppendLine("   " & sErrorDetails(ii))
            Next
        End If
        Return sb.ToString()
    End Function

    ' 取下一个当日流水编号
    ' 参数：表名、编号列名、编号前缀；返回 前缀 & yyMMdd & 三位序号
    Public Function OzGetNextDailyNumber(args() As Object) As Object
        ' Returns "" when there are fewer than three arguments, any argument is blank, or the
        ' table is not in DataTables.
        Dim x As Object
        If args.Length < 3 Then
            x = ""
        Else
            ' Appending "" turns a Nothing argument into an empty string before Trim; the prefix
            ' is upper-cased, so stored numbers are expected in upper case.
            Dim tableName As String = (args(0) & "").Trim()
            Dim numcol As String = (args(1) & "").Trim()
            Dim numpre As String = (args(2) & "").Trim().ToUpper()
            If tableName = "" OrElse numcol = "" OrElse numpre = "" Then
                x = ""
            ElseIf Not DataTables.Contains(tableName) Then
                x = ""
            Else
                Dim rows As List(Of Foxtable.DataRow)
                Dim sqlRows As List(Of Foxtable.DataRow)
                Dim strFilter As String
                Dim t As Foxtable.DataTable
                Dim dmin As String
                Dim dmax As String
                Dim refnum As Integer
                Dim seqNo As Integer
                Dim rw As Foxtable.DataRow
                Dim tmpstr As String
                t = DataTables(tableName)
                ' Numbers for today lie in the string range from prefix & today's yyMMdd up to,
                ' but not including, prefix & tomorrow's yyMMdd.
                dmin = numpre & DateTime.Today.ToString("yyMMdd")
                dmax = numpre & DateTime.Today.AddDays(1).ToString("yyMMdd")
                ' The column name is bracketed and apostrophes in the bounds are doubled so the
                ' filter parses even if the prefix contains a quote.
                strFilter = "[" & numcol & "] >= '" & dmin.Replace("'", "''") & "' And " & "[" & numcol & "] < '" & dmax.Replace("'", "''") & "'"
                refnum = 0
                rows = New List(Of Foxtable.DataRow)()
                ' Rows from SQLSelect and from the table's own Select are combined; a row present
                ' in both is read twice, which cannot change the maximum.
                sqlRows = t.SQLSelect(strFilter, "", "")
                If sqlRows IsNot Nothing Then rows.AddRange(sqlRows)
                rows.AddRange(t.Select(strFilter))
                For Each rw In rows
                    tmpstr = (rw(numcol) & "").Trim()
                    ' Only the text after the prefix and date is parsed; a suffix that is not an
                    ' integer is ignored.
                    If tmpstr.Length > dmin.Length Then
                        seqNo = 0
                        If Int32.TryParse(tmpstr.Substring(dmin.Length), seqNo) AndAlso seqNo > refnum Then
                            refnum = seqNo
                        End If
                    End If
                Next
                ' Example: today's numbers ending 007 and 012 give refnum 12 and return the
                ' prefix, today's date and "013"; with no match the result ends in "001", and a
                ' count above 999 gives four digits.
                refnum = refnum + 1
                x = dmin & refnum.ToString("000")
            End If
        End If
        Return x
    End Function

End Module

' Event handlers for a Foxtable grid. Changing SKU fills the row's 图片 column with the SKU plus
' ".jpg". Drawing gives each 订单状态 value its matching style and paints 图片 cells with a scaled
' image. Image paths come from the "OZ图片路径" function, and decoded images are kept in a
' module-level cache reused across draws.
Option Compare Text

Imports System.Drawing
Imports Foxtable

Public Module UserCode


    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Select Case e.DataCol.Name
            Case "SKU"
                e.DataRow("图片") = e.NewValue & ".jpg"
                
        End Select
    End Sub
    
 
    Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs) 
        If e.Col.Name = "订单状态" Then
            Dim cValue As String = ""
            If e.Row("订单状态") IsNot Nothing Then
                cValue = e.Row("订单状态").ToString.Trim
            End If
     
            ' With Option Compare Text, these matches ignore case. A status not listed keeps its
            ' current style.
            Select Case cValue
                Case "等待备货"
                    e.Style = "oz_等待备货"
                Case "等待打包"
                    e.Style = "oz_等待打包"
                Case "已打包"
                    e.Style = "oz_已打包"
                Case "已发运"
                    e.Style = "oz_已发运"
                Case "已签收"
                    e.Style = "oz_已签收"
                Case "已取消"
                    e.Style = "oz_已取消"
                Case "其他"
                    e.Style = "oz_其他"
            End Select

        End If

        If e.Col.Name = "图片" Then
            If e.Row IsNot Nothing Then
                ' Blanks the text so only the image appears in the cell.
                e.Text = ""
                Dim cName As String = Trim(e.Row("图片") & "")
                If cName > "" Then
                    
                    Dim cPath As String = Functions.Execute("OZ图片路径", cName)
                    If cPath > "" Then
                        If cache Is Nothing Then
                            cache = New System.Collections.Generic.Dictionary(Of String, Image)
                        End If

                        Dim tmp As Image = Nothing

                        ' The cache is keyed by file name, not path. A failed load is not cached,
                        ' so it is retried on every paint.
                        If cache.ContainsKey(cName) Then
                            tmp = cache(cName)
                        Else
                            Try
                                Dim img1 As Image = Image.FromFile(cPath)
                                ' Copying into a new Bitmap lets the file-backed image be disposed
                                ' while the copy stays usable.
                                tmp = New Bitmap(img1)
                                img1.Dispose()
                                cache(cName) = tmp
                            Catch
                                tmp = Nothing
                            End Try
                        End If
                        
                        If Not tmp Is Nothing Then
                            e.StartDraw()

                            Dim wVal As Integer = e.Width - 8
                            Dim hVal As Integer = e.Height - 8
                            ' For a 108x58 cell and a 200x100 image, r = min(100/200, 50/100) =
                            ' 0.5. That draws 100x50 at e.X+4, e.Y+4.
                            Dim r As Double = Math.Min(wVal / tmp.Width, hVal / tmp.Height)
                            
                            Dim w As Integer = tmp.Width * r
                            Dim h As Integer = tmp.Height * r
                            
                            Dim x1 As Integer = e.X + CInt((e.Width - w) / 2)
                            Dim y1 As Integer = e.Y + CInt((e.Height - h) / 2)
                            e.Graphics.DrawImage(tmp, x1, y1, w, h)        

                            e.EndDraw()
                        End If
                
                    End If                     
                End If
                
            End If
        End If     
    End Sub
    
    ''' <summary>
    ''' Created lazily on first draw and never evicted.
    ''' </summary>
    Private cache As Dictionary(Of String, Image)
End Module

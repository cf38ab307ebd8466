' Validates the selected order numbers, picks FBO or FBS delivery, and hands both with a 30-day
' time window to the "OZ同步" user function, returning its result as text.
Option Compare Text
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports ozon.Public.Publicfunction
Imports Foxtable
Imports Foxtable.Database

Partial Public Module UserCode

#Region " 更新订单状态(FBO&FBS) "

    Public Function UpdateOrderStatus(ByVal Args() As Object) As Object
        Dim result As Object
        Dim orderNumbers As String = ""
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then
            orderNumbers = CStr(Args(0)).Trim()
        End If
        ' Missing, null or blank order numbers return a failure message without running the sync.
        If orderNumbers = "" Then
            result = "失败：没有选中订单"
        Else
            ' Any second argument other than FBO, including a missing or null one, leaves the type
            ' as FBS.
            Dim deliveryType As String = "FBS"
            Dim endTime, startTime As DateTime
            Dim typeText As String
            If Args.Length >= 2 AndAlso Args(1) IsNot Nothing Then
                typeText = CStr(Args(1)).Trim().ToUpper()
                If typeText = "FBO" Then
                    deliveryType = "FBO"
                End If
            End If
            Dim today As DateTime = DateTime.Today
            ' Starts at midnight 30 days back and ends at the current moment, so the window covers
            ' 30 full days plus today so far.
            startTime = today.AddDays(-30)
            endTime = DateTime.Now
            Dim funcs As UserFunctions = Functions
            Dim funcName As String = "OZ同步"
            ' Six slots, indexes 0 to 5; slots 3 and 4 are passed empty, and the trimmed order
            ' numbers go in slot 5.
            Dim params(5) As Object
            params(0) = startTime
            params(1) = endTime
            params(2) = deliveryType
            params(3) = ""
            params(4) = ""
            params(5) = orderNumbers
            result = CStr(funcs.Execute(funcName, params))
        End If
        Return result
    End Function

#End Region

End Module

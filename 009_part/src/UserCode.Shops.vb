Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    '==== 店铺密钥（函数名：OZ店铺）====
    ' 所有 OZON 接口都用 OZ_ClientId / OZ_ApiKey 发请求，这两个值只从这里来（来源：【店铺管理】表）。
    ' Args(0) = 动作：
    '   "切换"  Args(1)=店铺名：取这家店的 ClientId / ApiKey，店名记进 OZ_店名
    '   "确保"  已有密钥就直接用；没有就取【店铺管理】里第一家有密钥的店
    '   "按单"  Args(1)=发货号：切到【OZON订单】里记着的这单的店铺
    '   "保存"  Args(1)=店铺名 Args(2)=ClientId Args(3)=ApiKey：把刚保存的这家店设为当前店
    ' 返回 True / False；False 时原因写进 OZ_LastError
    Public Function OZ店铺(ByVal Args() As Object) As Object
        ' OZ初始化 runs only while OZ_Host is unset, so every action reads the OZ_ variables after
        ' initialisation without repeating it on later calls.
        If Vars.Var("OZ_Host") Is Nothing Then Functions.Execute("OZ初始化")
        Dim 动作 As String = ""
        If Args.Length >= 1 AndAlso Args(0) IsNot Nothing Then 动作 = CStr(Args(0)).Trim()
        Dim 参数 As String = ""
        If Args.Length >= 2 AndAlso Args(1) IsNot Nothing Then 参数 = CStr(Args(1)).Trim()

        Select Case 动作
            Case "切换"
                For Each r As DataRow In DataTables("店铺管理").DataRows
                    ' Option Compare Text makes these text comparisons case-insensitive, and > ""
                    ' is the non-empty test. The first row with this name and both keys filled
                    ' wins, so any later duplicate rows are never read.
                    If CStr(r("ozonname")).Trim() = 参数 AndAlso CStr(r("ClientId")).Trim() > "" AndAlso CStr(r("ApiKey")).Trim() > "" Then
                        Return 设当前店铺(参数, r("ClientId"), r("ApiKey"))
                    End If
                Next
                Vars.Var("OZ_LastError") = "【店铺管理】里没有店铺「" & 参数 & "」，或它的 ClientId / ApiKey 没填。"
                Return False
            Case "确保"
                ' Keys already held are kept as they are, even if another store comes first in
                ' 【店铺管理】.
                If CStr(Vars.Var("OZ_ClientId")) > "" AndAlso CStr(Vars.Var("OZ_ApiKey")) > "" Then Return True
                For Each r As DataRow In DataTables("店铺管理").DataRows
                    If CStr(r("ClientId")).Trim() > "" AndAlso CStr(r("ApiKey")).Trim() > "" Then
                        Return 设当前店铺(r("ozonname"), r("ClientId"), r("ApiKey"))
                    End If
                Next
                Vars.Var("OZ_LastError") = "还没有可用的密钥：请到【店铺管理】表把 ClientId / ApiKey 填上。"
                Return False
            Case "按单"
                For Each r As DataRow In DataTables("OZON订单").DataRows
                    If CStr(r("发货号")).Trim() = 参数 AndAlso CStr(r("店铺")).Trim() > "" Then
                        ' The lookup goes through "切换". If the order's store has no usable keys,
                        ' OZ_LastError carries that branch's message about the store, not the
                        ' shipment number.
                        Return OZ店铺(New Object() {"切换", r("店铺")})
                    End If
                Next
                Vars.Var("OZ_LastError") = "【OZON订单】里找不到发货号 " & 参数 & " 所属的店铺。"
                Return False
            Case "保存"
                ' CStr(Nothing) gives "", so a missing ClientId or ApiKey fails the same way as a
                ' blank one.
                If Args.Length < 4 OrElse CStr(Args(2)).Trim() = "" OrElse CStr(Args(3)).Trim() = "" Then
                    Vars.Var("OZ_LastError") = "保存店铺时缺少 ClientId 或 ApiKey。"
                    Return False
                End If
                Return 设当前店铺(参数, Args(2), Args(3))
        End Select
        ' An empty or missing Args(0) also lands here, with an empty action name in the message.
        Vars.Var("OZ_LastError") = "OZ店铺 不认识的动作：" & 动作
        Return False
    End Function

    ''' <summary>
    ''' All three variables are replaced together, so the keys always match OZ_店名; the value is
    ''' always True.
    ''' </summary>
    Private Function 设当前店铺(ByVal 店名 As Object, ByVal clientId As Object, ByVal apiKey As Object) As Boolean
        Vars.Var("OZ_ClientId") = CStr(clientId).Trim()
        Vars.Var("OZ_ApiKey") = CStr(apiKey).Trim()
        Vars.Var("OZ_店名") = CStr(店名).Trim()
        Return True
    End Function

End Module

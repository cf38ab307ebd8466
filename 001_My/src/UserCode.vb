' Holds module-wide shared state, including a mutex, a tray icon and its menu, plus a handler that
' makes the base main form visible again; text comparisons here ignore case.
Option Compare Text

Imports Foxtable
Imports System.Windows.Forms
Imports Foxtable.Entities

Public Module UserCode
    Public _UserName As String
    Public _FyrName As String
    Public _FyrTel As String
    Public _Gsname As String
    Public mu As System.Threading.Mutex
    Public TrayIcon As New NotifyIcon
    Public cms As New ContextMenuStrip

    ''' <summary>
    ''' Has no Handles clause, so it runs only after AddHandler attaches it to an event.
    ''' </summary>
    Public Sub TrayIcon_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        OO_00oOO.BaseMainForm.Visible = True
    End Sub
End Module

Namespace LORVARA
''' <summary>
''' 界面设置。这一版只有按设置隐藏标签。
''' </summary>
Public Class PageSetupUI

    ''' <summary>
    ''' 按 UiHiddenAI 显示或隐藏 AI 标签；正在 AI 标签时隐藏它会回到启动标签。
    ''' </summary>
    Public Shared Sub HiddenRefresh()
        If FrmMain Is Nothing Then Return
        Dim Hidden = Settings.Get(Of Boolean)("UiHiddenAI")
        FrmMain.BtnTitleSelect5.Visibility = If(Hidden, Visibility.Collapsed, Visibility.Visible)
        If Hidden AndAlso FrmMain.PageCurrent = FormMain.PageType.AI Then FrmMain.PageChange(FormMain.PageType.Launch)
    End Sub

End Class
End Namespace

Namespace LORVARA
''' <summary>
''' 界面设置。这一版只有按设置隐藏标签。
''' </summary>
Public Class PageSetupUI

    ''' <summary>
    ''' 按 UiHiddenAI 显示或隐藏 AI 页的 聊天/网页 切换，隐藏时回到聊天视图；AI 页还没显示过时什么也不做。
    ''' </summary>
    Public Shared Sub HiddenRefresh()
        Dim Page = FrmMain?.FrmAIChat
        If Page Is Nothing Then Return
        Dim Hidden = Settings.Get(Of Boolean)("UiHiddenAI")
        Page.BtnTabChat.Visibility = If(Hidden, Visibility.Collapsed, Visibility.Visible)
        Page.BtnTabWeb.Visibility = Page.BtnTabChat.Visibility
        If Hidden Then Page.BtnTabChat.SetChecked(True, False, False)
    End Sub

End Class
End Namespace

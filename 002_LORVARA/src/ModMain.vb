Imports LORVARA.Core.Logging

Namespace LORVARA
''' <summary>
''' 主窗口与各页面的实例，以及提示和弹窗。
''' 测试中没有界面：提示只写日志，弹窗直接返回 0。
''' </summary>
Public Module ModMain

#Region "窗口与页面"

    ''' <summary>主窗口。</summary>
    Public FrmMain As FormMain = Nothing
    ''' <summary>启动页左侧，第一次切换到启动页时创建。</summary>
    Public FrmLaunchLeft As PageLaunchLeft = Nothing
    ''' <summary>联机页，首次进入联机标签时创建。</summary>
    Public FrmLinkMain As PageLinkMain = Nothing

#End Region

#Region "提示"

    ''' <summary>
    ''' Chooses the hint colour. Callers in this code use Red for failures and Green for success.
    ''' </summary>
    Public Enum HintType
        Blue
        Green
        Red
    End Enum

    ''' <summary>
    ''' 在主窗口左下角显示一条提示。
    ''' </summary>
    ''' <param name="Log">是否写入日志。</param>
    Public Sub Hint(Text As String, Optional Type As HintType = HintType.Blue, Optional Log As Boolean = True)
        ' Logging happens before the UI check, so with no UiContext, as in tests, the hint is only
        ' logged.
        If Log Then LogWrapper.Info("Hint", Text)
        If UiContext Is Nothing Then Return
        ' The null-conditional skips the hint if the main window has not been created.
        RunInUi(Sub() FrmMain?.ShowHint(Text, Type))
    End Sub

#End Region

#Region "弹窗"

    ''' <summary>
    ''' 显示一个模态弹窗，返回用户点击的按钮序号（从 1 开始）；直接关闭弹窗视为点击最后一个按钮。
    ''' </summary>
    ''' <param name="IsWarn">是否为警告（正文与第一个按钮显示为红色）。</param>
    ''' <param name="HighLight">是否突出显示第一个按钮。</param>
    ''' <param name="ForceWait">在非界面线程上调用时是否等待用户选择。不等待时返回 0。</param>
    ''' <param name="Button1Action">点击第一个按钮后执行的操作，其余同理。</param>
    Public Function MyMsgBox(Caption As String, Optional Title As String = "提示",
                             Optional Button1 As String = "确定", Optional Button2 As String = "", Optional Button3 As String = "",
                             Optional IsWarn As Boolean = False, Optional HighLight As Boolean = True, Optional ForceWait As Boolean = False,
                             Optional Button1Action As Action = Nothing, Optional Button2Action As Action = Nothing, Optional Button3Action As Action = Nothing) As Integer
        ' Every box is logged first, and without a UiContext the function returns 0 at once.
        LogWrapper.Info("MsgBox", $"{Title}：{Caption}")
        If UiContext Is Nothing Then Return 0
        ' Empty button texts are passed through unchanged. A 1-based Result indexes both arrays.
        Dim Buttons = {Button1, Button2, Button3}
        Dim Actions = {Button1Action, Button2Action, Button3Action}
        Dim Result As Integer = 0
        Dim Show = Sub()
                       Result = FormMsgBox.ShowMsgBox(Caption, Title, Buttons, IsWarn, HighLight)
                       ' A result of 2 runs Button2Action, and a result of 0 runs nothing.
                       If Result > 0 Then Actions(Result - 1)?.Invoke()
                   End Sub
        ' Off the UI thread without ForceWait, the box is only posted and 0 comes back at once. A
        ' button's action still runs whenever it is clicked later.
        If Not ForceWait AndAlso Not IsUiThread() Then
            RunInUi(Show)
            Return 0
        End If
        ' On this path the call waits, and Result holds the value the closure stored.
        RunInUi(Show, True)
        Return Result
    End Function

    ''' <summary>
    ''' 添加服务器弹窗的结果。
    ''' </summary>
    Public Class MyMsgBoxServerAddResult
        Public Name As String = ""
        Public Address As String = ""
    End Class

    ''' <summary>
    ''' 显示输入服务器名称与地址的弹窗。点击第一个按钮时返回输入的内容，取消时返回 Nothing。
    ''' </summary>
    Public Function MyMsgBoxServerAdd(Title As String, Caption As String, Optional Button1 As String = "确定", Optional Button2 As String = "取消") As MyMsgBoxServerAddResult
        If UiContext Is Nothing Then Return Nothing
        Dim Result As MyMsgBoxServerAddResult = Nothing
        ' The closure writes Result. Without a UiContext the function returns Nothing, the same as
        ' a cancel.
        RunInUi(Sub() Result = FormMsgBox.ShowServerAdd(Title, Caption, Button1, Button2), True)
        Return Result
    End Function

#End Region

End Module
End Namespace

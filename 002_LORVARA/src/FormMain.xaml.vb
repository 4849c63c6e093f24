Imports System.Windows.Threading

Namespace LORVARA
''' <summary>
''' 主窗口：标题栏的标签切换左右两侧的页面，左下角显示提示。
''' </summary>
Public Class FormMain

    ''' <summary>
    ''' 标题栏的标签，值为标签按钮的序号（BtnTitleSelect0 等）。
    ''' </summary>
    Public Enum PageType
        ''' <summary>启动</summary>
        Launch = 0
        ''' <summary>联机</summary>
        Link = 2
        ''' <summary>设置</summary>
        Setup = 3
        ''' <summary>更多，子页面见 PageOtherLeft</summary>
        Other = 4
        ''' <summary>AI 助手</summary>
        AI = 5
    End Enum

    ''' <summary>
    ''' “更多”标签下的子页面。
    ''' </summary>
    Public Enum PageSubType
        ''' <summary>上次的子页面，没有时为第一个</summary>
        [Default]
        ''' <summary>远程同乐</summary>
        DownloadDataPack
        ''' <summary>聊天室</summary>
        OtherChat
        ''' <summary>内置浏览器</summary>
        OtherWeb
        ''' <summary>服务器列表</summary>
        DownloadResourcePack
        ''' <summary>百宝箱，这一版没有页面</summary>
        DownloadMod
        ''' <summary>云端账号</summary>
        DownloadShader
        ''' <summary>服务器管理</summary>
        ServerManager
    End Enum

    ''' <summary>当前的标签。</summary>
    Public PageCurrent As PageType = PageType.Launch
    ''' <summary>当前右侧的页面。</summary>
    Public PageRight As MyPageRight = Nothing
    ''' <summary>
    ''' Pages are created on first use in PageChange and then reused, so their state persists across
    ''' tab switches.
    ''' </summary>
    Private FrmOtherLeft As PageOtherLeft = Nothing
    Public FrmAIChat As PageAIChat = Nothing
    Private FrmSetupLeft As PageSetupLeft = Nothing

    ''' <summary>当前左侧的页面。</summary>
    Public ReadOnly Property PageLeft As Object
        Get
            Return PanLeft.Content
        End Get
    End Property

    ''' <summary>
    ''' Opening on the Launch tab also checks its title button through PageChange.
    ''' </summary>
    Private Sub FormMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PageChange(PageType.Launch)
    End Sub

#Region "页面切换"

    ''' <summary>
    ''' 标签对应的标题栏按钮。
    ''' </summary>
    Private Function TitleButton(Type As PageType) As MyRadioButton
        Select Case Type
            Case PageType.Launch : Return BtnTitleSelect0
            Case PageType.Link : Return BtnTitleSelect2
            Case PageType.Setup : Return BtnTitleSelect3
            Case PageType.Other : Return BtnTitleSelect4
            ' Case Else covers AI, the only value without its own case; PageType has no value 1.
            Case Else : Return BtnTitleSelect5
        End Select
    End Function

    Private Sub BtnTitleSelect_Check(sender As Object, raiseByMouse As Boolean) Handles BtnTitleSelect0.Check, BtnTitleSelect2.Check, BtnTitleSelect3.Check, BtnTitleSelect4.Check, BtnTitleSelect5.Check
        ' PageChange 选中按钮时不是用户操作，不再重复切换
        If Not raiseByMouse Then Return
        ' Scans every PageType and switches to the one whose button raised the event.
        For Each Type As PageType In [Enum].GetValues(GetType(PageType))
            If TitleButton(Type) Is sender Then PageChange(Type)
        Next
    End Sub

    ''' <summary>
    ''' 切换到某个标签；切换到“更多”时同时切换到它的子页面。
    ''' </summary>
    Public Sub PageChange(Type As PageType, Optional SubType As PageSubType = PageSubType.Default)
        PageCurrent = Type
        ' Checked with User False, so the resulting Check event has raiseByMouse False and
        ' BtnTitleSelect_Check ignores it, avoiding a second switch.
        TitleButton(Type).SetChecked(True, False, False)
        Select Case Type
            Case PageType.Launch
                If FrmLaunchLeft Is Nothing Then FrmLaunchLeft = New PageLaunchLeft
                PageChangeLeft(FrmLaunchLeft)
                ' Launch clears the right side, and the page that was shown there gets PageExit.
                PageChangeRight(Nothing)
            Case PageType.Link
                If FrmLinkMain Is Nothing Then FrmLinkMain = New PageLinkMain
                ' Link and AI use only the right side and clear the left.
                PageChangeLeft(Nothing)
                PageChangeRight(FrmLinkMain)
            Case PageType.Other
                If FrmOtherLeft Is Nothing Then FrmOtherLeft = New PageOtherLeft
                PageChangeLeft(FrmOtherLeft)
                ' For Other and Setup this method does not set the right side.
                FrmOtherLeft.PageChange(SubType)
            Case PageType.Setup
                If FrmSetupLeft Is Nothing Then FrmSetupLeft = New PageSetupLeft
                PageChangeLeft(FrmSetupLeft)
                FrmSetupLeft.PageChange()
            Case PageType.AI
                If FrmAIChat Is Nothing Then FrmAIChat = New PageAIChat
                PageChangeLeft(Nothing)
                PageChangeRight(FrmAIChat)
        End Select
    End Sub

    ''' <summary>
    ''' 更换左侧的页面。
    ''' </summary>
    Public Sub PageChangeLeft(Page As Object)
        ' Left pages get no enter or exit events, unlike right pages.
        PanLeft.Content = Page
    End Sub

    ''' <summary>
    ''' 更换右侧的页面：换下的页面触发 PageExit，换上的页面触发 PageEnter。
    ''' </summary>
    Public Sub PageChangeRight(Page As MyPageRight)
        ' Re-showing the current page returns early, so PageEnter is not raised twice.
        If Page Is PageRight Then Return
        ' The old page gets PageExit before the content is replaced, and the new page gets
        ' PageEnter after it is in PanRight; Nothing is allowed on either side.
        PageRight?.PageOnExit()
        PageRight = Page
        PanRight.Content = Page
        Page?.PageOnEnter()
    End Sub

#End Region

    ''' <summary>
    ''' 在左下角显示一条提示，几秒后消失。
    ''' </summary>
    Public Sub ShowHint(Text As String, Type As HintType)
        ' Each call adds its own hint and timer, so several hints stack in PanHint, spaced by the
        ' 6-pixel top margin.
        Dim Item As New Border With {
            .CornerRadius = New CornerRadius(4), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(0, 6, 0, 0),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .Child = New TextBlock With {.Text = Text, .Foreground = Brushes.White, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 520}}
        Select Case Type
            ' Green is a fixed color, while Red and the default follow theme resources.
            Case HintType.Green : Item.Background = New SolidColorBrush(Color.FromRgb(46, 160, 67))
            Case HintType.Red : Item.SetResourceReference(Border.BackgroundProperty, "ColorBrushRedLight")
            Case Else : Item.SetResourceReference(Border.BackgroundProperty, "ColorBrush2")
        End Select
        PanHint.Children.Add(Item)
        ' The timer is stopped inside its first Tick, so each hint is removed once, four seconds
        ' after it appears.
        Dim Timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(4)}
        AddHandler Timer.Tick, Sub()
                                   Timer.Stop()
                                   PanHint.Children.Remove(Item)
                               End Sub
        Timer.Start()
    End Sub

    ''' <summary>
    ''' 进入吸附模式：隐藏主窗口，只留右下角的小窗。
    ''' </summary>
    Private Sub BtnTitleDock_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnTitleDock.Click
        ModDock.ShowDock()
    End Sub

    ''' <summary>
    ''' 退出启动器。
    ''' </summary>
    ''' <param name="SendWarning">是否先询问用户。</param>
    Public Sub EndProgram(SendWarning As Boolean)
        ' Any answer other than 1, the 退出 button, cancels.
        If SendWarning AndAlso MyMsgBox("确定要退出 LORVARA 吗？", "退出", "退出", "取消") <> 1 Then Return
        ' Shutdown raises Exit, so Application_Exit still stops the lifecycle services.
        Application.Current.Shutdown()
    End Sub

End Class
End Namespace

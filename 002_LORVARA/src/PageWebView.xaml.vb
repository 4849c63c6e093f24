' A browser page built on the WebView2 control. On first entry it checks for the runtime,
' initializes the core, attaches navigation handlers and opens a default home page. The toolbar
' buttons and the address box drive navigation through ModWebView or CoreWebView2. The navigation
' handlers keep IsLoading, the refresh button caption, the address box and the status label in
' step.
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Web.WebView2.Core

Namespace LORVARA
Public Class PageWebView
    Inherits MyPageRight

    Public Sub New()
        InitializeComponent()
    End Sub

    Private IsInit As Boolean = False

    Private Sub PageWebView_PageEnter() Handles Me.PageEnter
        ' Later PageEnter events return here, so initialization and handler attachment happen only
        ' once per page instance.
        If IsInit Then Return
        IsInit = True
        InitWebView()
    End Sub

    ''' <summary>
    ''' 初始化 WebView，如果运行时不可用则只弹出错误提示，不创建 CoreWebView2。
    ''' </summary>
    Private Async Sub InitWebView()
        ' The init panel stays visible while the core is awaited. Every exit path below swaps it
        ' back for the WebView.
        PanInit.Visibility = Visibility.Visible
        WebView.Visibility = Visibility.Collapsed
        LabInitDetail.Text = ""

        ' 检测运行时是否存在，存在时提取版本号，不存在则直接提示
        Dim DetectError As String = Nothing
        ' A Nothing result means no runtime. DetectError may still be Nothing, hence the If(…, "")
        ' fallbacks.
        Dim Version = ModWebView.RuntimeVersion(DetectError)
        ' With no runtime, the message is shown through the WebView control and no CoreWebView2 is
        ' created. The navigation buttons then do nothing because they check CoreWebView2 for
        ' Nothing.
        If Version Is Nothing Then
            LabInitDetail.Text = If(DetectError, "")
            ModWebView.ShowRuntimeMissing(WebView, If(DetectError, ""))
            WebView.Visibility = Visibility.Visible
            PanInit.Visibility = Visibility.Collapsed
            UpdateStatus()
            Return
        End If

        ' 运行时存在，进行 CoreWebView2 初始化
        Dim Success = Await ModWebView.EnsureCoreAsync(WebView, Nothing)
        If Not Success Then
            ModWebView.ShowRuntimeMissing(WebView, "初始化失败，请重试或检查运行时安装。")
            WebView.Visibility = Visibility.Visible
            PanInit.Visibility = Visibility.Collapsed
            UpdateStatus()
            Return
        End If

        ' Handlers can only be attached after EnsureCoreAsync succeeds, since CoreWebView2 is
        ' Nothing before then.
        AddHandler WebView.CoreWebView2.NavigationStarting, AddressOf OnNavigationStarting
        AddHandler WebView.CoreWebView2.NavigationCompleted, AddressOf OnNavigationCompleted

        WebView.Visibility = Visibility.Visible
        PanInit.Visibility = Visibility.Collapsed
        UpdateStatus()
        ' This is only a preset. OnNavigationStarting overwrites the box with the URI actually
        ' being navigated to.
        TxtUrl.Text = DefaultHomeUrl
        ModWebView.Navigate(WebView, DefaultHomeUrl)
    End Sub

    Private IsLoading As Boolean = False

    Private Const DefaultHomeUrl As String = "https://www.bing.com"

    Private Sub OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        RunInUi(
        Sub()
            ' IsLoading set here is what BtnRefresh_Click reads to choose between Stop and Reload.
            IsLoading = True
            BtnRefresh.Text = "停止"
            TxtUrl.Text = e.Uri
        End Sub, False)
    End Sub

    Private Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        RunInUi(
        Sub()
            IsLoading = False
            BtnRefresh.Text = "刷新"
            If e.IsSuccess Then
                UpdateStatus()
            Else
                ' This failure text stays until the next successful navigation calls UpdateStatus.
                LabStatus.Text = $"页面加载失败（WebErrorStatus：{e.WebErrorStatus}）"
            End If
        End Sub, False)
    End Sub

#Region "按钮事件"
    Private Sub BtnGo_Click(sender As Object, e As RoutedEventArgs) Handles BtnGo.Click
        ModWebView.Navigate(WebView, TxtUrl.Text)
        TxtUrl.Focus()
    End Sub

    Private Sub TxtUrl_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtUrl.KeyDown
        If e.Key = Key.Enter Then
            ' Marking the key handled stops Enter from being processed further after it triggers
            ' navigation.
            e.Handled = True
            ModWebView.Navigate(WebView, TxtUrl.Text)
        End If
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As RoutedEventArgs) Handles BtnBack.Click
        If WebView.CoreWebView2 IsNot Nothing AndAlso WebView.CoreWebView2.CanGoBack Then WebView.CoreWebView2.GoBack()
    End Sub

    Private Sub BtnForward_Click(sender As Object, e As RoutedEventArgs) Handles BtnForward.Click
        If WebView.CoreWebView2 IsNot Nothing AndAlso WebView.CoreWebView2.CanGoForward Then WebView.CoreWebView2.GoForward()
    End Sub

    ''' <summary>
    ''' The button toggles between stop and refresh. While a page loads it stops it, otherwise it
    ''' reloads. Before initialization it does nothing.
    ''' </summary>
    Private Sub BtnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles BtnRefresh.Click
        If WebView.CoreWebView2 Is Nothing Then
            Return
        ElseIf IsLoading Then
            WebView.CoreWebView2.Stop()
        Else
            WebView.CoreWebView2.Reload()
        End If
    End Sub

    Private Sub UpdateStatus()
        Dim DetectError As String = Nothing
        ' The runtime version is queried again on every call rather than cached from InitWebView.
        Dim Version = ModWebView.RuntimeVersion(DetectError)
        If Version Is Nothing Then
            LabStatus.Text = "WebView2 运行时不可用，请安装 Microsoft Edge WebView2 Runtime。"
        Else
            Dim Url = ""
            ' Any exception while reading Source is swallowed and leaves Url empty.
            Try
                If WebView.CoreWebView2 IsNot Nothing Then Url = WebView.CoreWebView2.Source
            Catch
            End Try
            ' With an empty Url only the version is shown. Otherwise the full-width separator and
            ' the URL are appended after it.
            LabStatus.Text = $"Edge 内核版本：{Version}" & If(Url = "", "", $"　|　{Url}")
        End If
    End Sub

#End Region

End Class
End Namespace

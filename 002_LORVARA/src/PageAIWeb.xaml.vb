' Shows a page of clickable cards, one for each entry in a fixed list of chat websites whose
' visibility setting is on, and opens the chosen site in an embedded WebView2 control on the same
' page. Choosing a card swaps the card panel for the web panel and records the entry in
' CurrentModel. It then either starts browser initialisation or navigates straight away.
' Initialisation first checks the runtime version, then awaits core creation, and only on success
' hooks the navigation events and loads CurrentModel's address. Those events set the refresh
' button's label, and the button's click handler reads the label back to choose between stopping
' and reloading.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Microsoft.Web.WebView2.Core

Namespace LORVARA
Public Class PageAIWeb

    '模型列表，{名称, 地址, 描述, 是否显示, 强调色}
    Private Class AIModelEntry
        Public Name As String
        Public Url As String
        Public Desc As String
        ''' <summary>
        ''' Name of the boolean setting that BuildCards checks to decide whether this entry gets a
        ''' card.
        ''' </summary>
        Public ShowKey As String
        ''' <summary>
        ''' Hex colour with a leading "#"; CreateCard uses it for the dot and hint text, and with an
        ''' alpha prefix for the hover background.
        ''' </summary>
        Public Color As String
        Public Sub New(Name As String, Url As String, Desc As String, ShowKey As String, Color As String)
            Me.Name = Name
            Me.Url = Url
            Me.Desc = Desc
            Me.ShowKey = ShowKey
            Me.Color = Color
        End Sub
    End Class
    ''' <summary>
    ''' Cards appear in this list's order.
    ''' </summary>
    Private Shared ReadOnly Models As New List(Of AIModelEntry) From {
        New AIModelEntry("豆包", "https://www.doubao.com/chat/", "字节跳动出品的 AI 助手，免费且功能全面", "AIShowDoubao", "#3D7BFF"),
        New AIModelEntry("DeepSeek", "https://chat.deepseek.com/", "深度求索的推理模型，编程与逻辑能力强", "AIShowDeepSeek", "#4D6BFE"),
        New AIModelEntry("MiMo", "https://mimo.xiaomi.com/", "小米出品的 AI 助手", "AIShowMimo", "#FF6900"),
        New AIModelEntry("GLM", "https://chatglm.cn/", "智谱 AI 的大模型对话助手", "AIShowGLM", "#6A4CFF"),
        New AIModelEntry("ChatGPT", "https://chatgpt.com/", "OpenAI 的官方对话网页", "AIShowChatGPT", "#10A37F")
    }

    ''' <summary>
    ''' Set to True only after core creation succeeds; after a failure it stays False, so the next
    ''' card click runs initialisation again.
    ''' </summary>
    Private WebViewInited As Boolean = False
    ''' <summary>
    ''' Set when the runtime check or core creation fails, and cleared again on success.
    ''' </summary>
    Private WebViewInitFailed As Boolean = False
    ''' <summary>
    ''' The most recently opened entry; InitWebViewAsync navigates to it once initialisation
    ''' finishes, and the external-browser button opens its address.
    ''' </summary>
    Private CurrentModel As AIModelEntry = Nothing

    Public Sub New()
        InitializeComponent()
        BuildCards()
    End Sub

    ''' <summary>
    ''' Lets a changed visibility setting take effect, because BuildCards clears every existing card
    ''' and rebuilds the panel.
    ''' </summary>
    Public Sub RefreshCards()
        BuildCards()
    End Sub

    Private Sub BuildCards()
        CardsPanel.Children.Clear()
        Dim ShownCount As Integer = 0
        For Each Model In Models
            ' An entry is skipped unless its show setting reads True.
            If Not Settings.Get(Of Boolean)(Model.ShowKey, Nothing) Then Continue For
            CardsPanel.Children.Add(CreateCard(Model))
            ShownCount += 1
        Next
        ' A hint replaces the empty panel when every entry is hidden.
        If ShownCount = 0 Then
            CardsPanel.Children.Add(New TextBlock() With {
                .Text = "所有模型都已被隐藏，可在右上角设置中重新开启。",
                .Foreground = New SolidColorBrush(ColorGray3),
                .FontSize = 13,
                .Margin = New Thickness(8, 20, 0, 0)
            })
        End If
    End Sub

    Private Function CreateCard(Model As AIModelEntry) As Border
        Dim AccentBrush As New SolidColorBrush(ColorConverter.ConvertFromString(Model.Color))
        ' Replaces the "#" with an alpha byte of 33, so "#10A37F" becomes "#3310A37F", a faint
        ' tint of the accent colour.
        Dim HoverBrush As New SolidColorBrush(ColorConverter.ConvertFromString("#33" & Model.Color.Substring(1)))
        Dim Card As New Border() With {
            .Width = 196,
            .Height = 118,
            .Margin = New Thickness(8),
            .Background = FindResource("ColorBrushGray7"),
            .CornerRadius = New CornerRadius(10),
            .Padding = New Thickness(14, 12, 14, 10),
            .Cursor = Cursors.Hand,
            .Tag = Model
        }
        Dim Panel As New Grid()
        Panel.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Panel.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Panel.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        '名称行，包含左侧圆点
        Dim NameRow As New Grid()
        Dim Dot As New Ellipse() With {.Width = 10, .Height = 10, .Fill = AccentBrush, .HorizontalAlignment = HorizontalAlignment.Left, .VerticalAlignment = VerticalAlignment.Center}
        Dim NameText As New TextBlock() With {.Text = Model.Name, .FontSize = 16, .FontWeight = FontWeights.Bold, .Foreground = FindResource("ColorBrush1"), .Margin = New Thickness(18, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
        NameRow.Children.Add(Dot)
        NameRow.Children.Add(NameText)
        Panel.Children.Add(NameRow)
        '描述
        Dim DescText As New TextBlock() With {
            .Text = Model.Desc,
            .FontSize = 12,
            .Foreground = New SolidColorBrush(ColorGray3),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 8, 0, 0),
            .LineHeight = 16
        }
        Grid.SetRow(DescText, 1)
        Panel.Children.Add(DescText)
        '底部提示
        Dim HintText As New TextBlock() With {
            .Text = "点击打开 ▸",
            .FontSize = 11,
            .Foreground = AccentBrush,
            .Margin = New Thickness(0, 8, 0, 0),
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        Grid.SetRow(HintText, 2)
        Panel.Children.Add(HintText)
        Card.Child = Panel
        ' The hover brush is captured per card; MouseLeave restores the shared resource brush
        ' rather than a saved value.
        AddHandler Card.MouseEnter, Sub(sender, e) Card.Background = HoverBrush
        AddHandler Card.MouseLeave, Sub(sender, e) Card.Background = FindResource("ColorBrushGray7")
        ' The card opens on button release, and the lambda captures its own entry.
        AddHandler Card.MouseLeftButtonUp, Sub(sender, e) OpenModel(Model)
        Return Card
    End Function

    Private Sub OpenModel(Model As AIModelEntry)
        ' When RequireLogin returns False nothing changes and the card panel stays visible.
        If Not RequireLogin("AI 网页版") Then Exit Sub
        CurrentModel = Model
        LabModel.Text = Model.Name
        TxtUrl.Text = Model.Url
        PanCards.Visibility = Visibility.Collapsed
        PanWeb.Visibility = Visibility.Visible
        '提示初始化中
        LabInit.Text = "正在初始化浏览器内核……"
        LabInitDetail.Text = "（首次加载约需几秒钟）"
        ' The loading overlay is shown on every open and is hidden again at once when
        ' initialisation has already succeeded.
        PanWebInit.Visibility = Visibility.Visible
        WebView.Visibility = Visibility.Collapsed
        ' After a failed initialisation WebViewInited is still False, so this branch retries
        ' instead of showing a blank view.
        If Not WebViewInited Then
            InitWebViewAsync()
        ElseIf Not WebViewInitFailed Then
            PanWebInit.Visibility = Visibility.Collapsed
            WebView.Visibility = Visibility.Visible
            ModWebView.Navigate(WebView, Model.Url)
        End If
    End Sub

    '异步初始化 WebView2
    Private Async Sub InitWebViewAsync()
        '先检测系统是否安装了 WebView2 运行时
        Dim DetectError As String = Nothing
        ' RuntimeVersion returns Nothing when no runtime is found, and the reason it reports in
        ' DetectError is shown both in the detail label and inside the web view.
        Dim Ver = ModWebView.RuntimeVersion(DetectError)
        If Ver Is Nothing Then
            WebViewInitFailed = True
            LabInitDetail.Text = If(DetectError, "")
            ModWebView.ShowRuntimeMissing(WebView, If(DetectError, ""))
            ' The web view is made visible so that the message written by ShowRuntimeMissing can
            ' be seen in place of the overlay.
            WebView.Visibility = Visibility.Visible
            PanWebInit.Visibility = Visibility.Collapsed
            UpdateStatus()
            Exit Sub
        End If
        ' Awaiting here keeps the UI responsive while the core is created.
        Dim InitSuccess = Await ModWebView.EnsureCoreAsync(WebView, Nothing)
        If Not InitSuccess Then
            WebViewInitFailed = True
            ModWebView.ShowRuntimeMissing(WebView, "初始化失败，请重试或检查运行时安装。")
            WebView.Visibility = Visibility.Visible
            PanWebInit.Visibility = Visibility.Collapsed
            UpdateStatus()
            Exit Sub
        End If
        WebViewInited = True
        WebViewInitFailed = False
        ' The handlers can only be attached at this point, because CoreWebView2 is Nothing until
        ' core creation completes.
        AddHandler WebView.CoreWebView2.NavigationStarting, AddressOf OnNavigationStarting
        AddHandler WebView.CoreWebView2.NavigationCompleted, AddressOf OnNavigationCompleted
        PanWebInit.Visibility = Visibility.Collapsed
        WebView.Visibility = Visibility.Visible
        UpdateStatus()
        ' CurrentModel is read after the await, so if another card was chosen during
        ' initialisation, that later card's site is loaded.
        If CurrentModel IsNot Nothing Then ModWebView.Navigate(WebView, CurrentModel.Url)
    End Sub

    Private Sub OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        ' The label doubles as state: while it reads "停止", BtnRefresh_Click stops loading instead
        ' of reloading.
        RunInUi(Sub() BtnRefresh.Text = "停止", False)
    End Sub

    Private Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        RunInUi(Sub()
                    BtnRefresh.Text = "刷新"
                    UpdateStatus()
                End Sub, False)
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As RoutedEventArgs) Handles BtnBack.Click
        ' Only the panels are swapped, so the web view keeps its current page and CurrentModel
        ' stays set.
        PanWeb.Visibility = Visibility.Collapsed
        PanCards.Visibility = Visibility.Visible
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As RoutedEventArgs) Handles BtnRefresh.Click
        ' The click is ignored before initialisation has produced a core.
        If WebView.CoreWebView2 Is Nothing Then Exit Sub
        ' The label text decides the action, so it has to match the text set in
        ' OnNavigationStarting exactly.
        If BtnRefresh.Text = "停止" Then
            WebView.CoreWebView2.Stop()
        Else
            WebView.CoreWebView2.Reload()
        End If
    End Sub

    Private Sub BtnExternal_Click(sender As Object, e As RoutedEventArgs) Handles BtnExternal.Click
        If CurrentModel Is Nothing Then Exit Sub
        OpenWebsite(CurrentModel.Url)
    End Sub

    Private Sub UpdateStatus()
        Dim DetectError As String = Nothing
        ' The runtime is checked again on every call, so the status text reflects the runtime's
        ' current availability.
        Dim Ver = ModWebView.RuntimeVersion(DetectError)
        If Ver Is Nothing Then
            LabStatus.Text = "WebView2 运行时不可用，请安装 Microsoft Edge WebView2 Runtime。"
            Exit Sub
        End If
        Dim CurrentUrl As String = ""
        Try
            ' Reading Source is guarded, and any error leaves the address empty so the status
            ' still shows the version.
            If WebView.CoreWebView2 IsNot Nothing Then CurrentUrl = WebView.CoreWebView2.Source
        Catch
        End Try
        LabStatus.Text = $"Edge 内核版本：{Ver}" & If(CurrentUrl = "", "", $"　|　{CurrentUrl}")
    End Sub

End Class
End Namespace

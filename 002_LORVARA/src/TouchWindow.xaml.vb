' Shows a touch home page of large coloured tiles. Each tile closes this window, brings the main
' window forward and switches it to a tab or sub-page. The constructor fills Tiles with fixed
' definitions, and RenderTiles builds one rounded gradient Border per tile; tapping a tile calls
' OnTileTap with that tile's action string. Then the window fades in. OnTileTap and the home
' button both rely on FrmMain existing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MeloongCore

Namespace LORVARA
Public Class TouchWindow

    '''<summary>
    ''' 触屏版主页面。磁贴定义 + 跳转到主程序对应 Tab。
    '''</summary>
    Private Structure Tile
        Public Title As String
        Public Emoji As String
        Public Color As Color
        Public Action As String
    End Structure

    Private Tiles As New List(Of Tile)

    Public Sub New()
        InitializeComponent()
        BuildTiles()
        RenderTiles()
        ' The window starts fully transparent so that the following opacity animation fades it in.
        Opacity = 0
        ModAnimation.AniStart(ModAnimation.AaOpacity(Me, 1, 300, 0, Nothing, False), "Touch Fade In", False)
    End Sub

    ''' <summary>
    ''' The order of the list is the order of the tiles on screen.
    ''' </summary>
    Private Sub BuildTiles()
        Tiles.Add(New Tile() With {.Title = "启动游戏", .Emoji = "🚀", .Color = Color.FromRgb(46, 160, 67), .Action = "Launch"})
        Tiles.Add(New Tile() With {.Title = "局域网联机", .Emoji = "🎮", .Color = Color.FromRgb(37, 121, 255), .Action = "Link"})
        Tiles.Add(New Tile() With {.Title = "远程同乐", .Emoji = "📡", .Color = Color.FromRgb(255, 158, 0), .Action = "Other:Remote"})
        Tiles.Add(New Tile() With {.Title = "AI 助手", .Emoji = "🤖", .Color = Color.FromRgb(167, 139, 250), .Action = "AI"})
        Tiles.Add(New Tile() With {.Title = "聊天室", .Emoji = "💬", .Color = Color.FromRgb(38, 132, 255), .Action = "Other:Chat"})
        Tiles.Add(New Tile() With {.Title = "服务器", .Emoji = "🖥️", .Color = Color.FromRgb(80, 80, 120), .Action = "Other:Server"})
        Tiles.Add(New Tile() With {.Title = "百宝箱", .Emoji = "🧰", .Color = Color.FromRgb(52, 152, 219), .Action = "Other:Test"})
        Tiles.Add(New Tile() With {.Title = "云端账号", .Emoji = "☁️", .Color = Color.FromRgb(46, 160, 67), .Action = "Other:Cloud"})
        Tiles.Add(New Tile() With {.Title = "设置", .Emoji = "⚙️", .Color = Color.FromRgb(120, 120, 130), .Action = "Setup"})
        Tiles.Add(New Tile() With {.Title = "官网", .Emoji = "🌐", .Color = Color.FromRgb(108, 92, 231), .Action = "Web"})
    End Sub

    Private Sub RenderTiles()
        ' Clearing first means a repeat call rebuilds the tiles rather than appending duplicates.
        PanTiles.Children.Clear()
        Dim tileSize As Double = 168
        For Each TileItem In Tiles
            Dim Border As New Border()
            Border.Width = tileSize : Border.Height = tileSize
            Border.Margin = New Thickness(10)
            Border.CornerRadius = New CornerRadius(22)
            Border.Background = New SolidColorBrush(TileItem.Color)
            Border.Cursor = Cursors.Hand
            Border.Tag = TileItem.Action
            Dim grad As New LinearGradientBrush()
            grad.GradientStops.Add(New GradientStop(TileItem.Color, 0))
            ' The gradient runs from the tile colour to a colour 50 darker in each channel,
            ' clamped at zero, so (46,160,67) ends at (0,110,17). It replaces the solid brush set
            ' above.
            grad.GradientStops.Add(New GradientStop(Color.FromArgb(255, Math.Max(0, TileItem.Color.R - 50), Math.Max(0, TileItem.Color.G - 50), Math.Max(0, TileItem.Color.B - 50)), 1))
            Border.Background = grad
            ' A tap is detected on mouse-up, and each handler passes its own tile's action.
            AddHandler Border.MouseLeftButtonUp, Sub() OnTileTap(TileItem.Action)
            Dim Sp As New StackPanel()
            Sp.VerticalAlignment = VerticalAlignment.Center

            Dim Icon As New TextBlock()
            Icon.Text = TileItem.Emoji
            Icon.FontSize = 46
            Icon.HorizontalAlignment = HorizontalAlignment.Center
            Icon.Margin = New Thickness(0, 0, 0, 10)
            Sp.Children.Add(Icon)

            Dim Label As New TextBlock()
            Label.Text = TileItem.Title
            Label.FontSize = 19
            Label.FontWeight = FontWeights.Bold
            Label.Foreground = Brushes.White
            Label.HorizontalAlignment = HorizontalAlignment.Center
            Sp.Children.Add(Label)

            Border.Child = Sp
            PanTiles.Children.Add(Border)
        Next
    End Sub

    '''<summary>
    ''' 磁贴点击跳转到对应的主程序 Tab（二级页面）。
    '''</summary>
    Private Sub OnTileTap(Action As String)
        ' This window closes first. The main window is then shown, restored and activated before
        ' its tab changes. Any exception after that point is logged and alerted, not rethrown.
        Close()
        Try
            FrmMain.Show()
            FrmMain.WindowState = WindowState.Normal
            FrmMain.Activate()
            Select Case Action
                Case "Launch"
                    FrmMain.BtnTitleSelect0.SetChecked(True, True, True)
                Case "Link"
                    FrmMain.BtnTitleSelect2.SetChecked(True, True, True)
                Case "AI"
                    FrmMain.BtnTitleSelect5.SetChecked(True, True, True)
                Case "Setup"
                    FrmMain.BtnTitleSelect3.SetChecked(True, True, True)
                Case "Web"
                    ' The web tile only opens a page in the browser and leaves the main window on
                    ' whatever tab it was showing.
                    ModBase.OpenWebsite("https://launcher-home.example")
                Case Else
                    ' Every action not matched above, unknown ones included, selects the other tab
                    ' and starts from the default sub-page.
                    FrmMain.BtnTitleSelect4.SetChecked(True, True, True)
                    Dim SubType As FormMain.PageSubType = FormMain.PageSubType.Default
                    Select Case Action
                        Case "Other:Remote" : SubType = FormMain.PageSubType.DownloadDataPack
                        Case "Other:Chat" : SubType = FormMain.PageSubType.OtherChat
                        Case "Other:Server" : SubType = FormMain.PageSubType.DownloadResourcePack
                        Case "Other:Test" : SubType = FormMain.PageSubType.DownloadMod
                        Case "Other:Cloud" : SubType = FormMain.PageSubType.DownloadShader
                    End Select
                    ' The sub-page is switched only if the left pane is a PageOtherLeft once the
                    ' tab has changed. Otherwise no sub-page is chosen.
                    If FrmMain.PageLeft IsNot Nothing AndAlso TypeOf FrmMain.PageLeft Is PageOtherLeft Then
                        DirectCast(FrmMain.PageLeft, PageOtherLeft).PageChange(SubType)
                    End If
            End Select
        Catch ex As Exception
            Logger.Error(ex, "触屏磁贴跳转失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    Private Sub PanTitle_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles PanTitle.MouseLeftButtonDown
        If e.ButtonState = MouseButtonState.Pressed Then
            ' DragMove throws if the button is no longer down when it runs, so its failure is
            ' ignored.
            Try : DragMove() : Catch : End Try
        End If
    End Sub

    Private Sub BtnTouchHome_Click(sender As Object, e As RoutedEventArgs) Handles BtnTouchHome.Click
        ' Follows the same order as a tile tap, but without a tab change or error handling.
        Close()
        FrmMain.Show() : FrmMain.WindowState = WindowState.Normal : FrmMain.Activate()
    End Sub

    Private Sub BtnTouchClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnTouchClose.Click
        Close()
    End Sub

End Class
End Namespace

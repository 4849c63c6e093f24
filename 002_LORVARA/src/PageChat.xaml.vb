' Chat room page that shows ModChat events as a scrolling list of bubbles and system notes. On the
' first PageEnter it attaches its handlers to the module's events once. Every entry refreshes the
' status line, and leaving the page disconnects. Connecting needs a cloud login. The account that
' Connected reports is kept in MyEmail and compared with each message's User to mark the user's
' own bubbles.
Namespace LORVARA

Public Class PageChat
    Inherits MyPageRight

    ''' <summary>
    ''' Set on the first PageEnter so Subscribe runs only once per page instance.
    ''' </summary>
    Private IsInit As Boolean = False
    Private IsSubscribed As Boolean = False
    ''' <summary>
    ''' Empty until Connected fires; while empty, the status line shows no account.
    ''' </summary>
    Private MyEmail As String = ""

    Private Sub PageChat_PageEnter() Handles Me.PageEnter
        If Not IsInit Then
            IsInit = True
            Subscribe()
        End If
        RefreshStatus()
    End Sub

    ''' <summary>
    ''' Only the connection is dropped here; the handlers stay attached, so re-entering does not
    ''' subscribe again.
    ''' </summary>
    Private Sub PageChat_PageExit() Handles Me.PageExit
        ModChat.Disconnect()
    End Sub

    Private Sub Subscribe()
        ' Second guard against duplicate AddHandler calls, which would render every event twice.
        If IsSubscribed Then Return
        IsSubscribed = True
        AddHandler ModChat.Connected, AddressOf ModChat_Connected
        AddHandler ModChat.MessageReceived, AddressOf ModChat_Message
        AddHandler ModChat.HistoryReceived, AddressOf ModChat_History
        AddHandler ModChat.OnlineCountChanged, AddressOf ModChat_Online
        AddHandler ModChat.SystemMessage, AddressOf ModChat_System
        AddHandler ModChat.Disconnected, AddressOf ModChat_Disconnected
    End Sub

    ''' <summary>
    ''' Exactly one of BtnConnect and BtnDisconnect is visible, chosen by ModChat.IsConnected.
    ''' </summary>
    Private Sub RefreshStatus()
        If ModChat.IsConnected Then
            LabStatus.Text = "● 已连接" & If(MyEmail = "", "", "（" & MyEmail & "）")
            BtnConnect.Visibility = Visibility.Collapsed
            BtnDisconnect.Visibility = Visibility.Visible
        Else
            LabStatus.Text = "○ 未连接" & If(ModCloudAccount.IsLoggedIn(), "（点击右侧连接）", "（需先登录云端账号）")
            BtnConnect.Visibility = Visibility.Visible
            BtnDisconnect.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Ts left at Nothing (DateTime.MinValue) means no time is shown after the name.
    ''' </summary>
    Private Sub AddMessageUi(IsMine As Boolean, Name As String, Text As String, Optional Ts As DateTime = Nothing)
        ' CornerRadius runs top-left, top-right, bottom-right, bottom-left, so own bubbles get a
        ' sharp top-right corner and other bubbles a sharp bottom-right corner.
        Dim Chip As New Border With {
            .MaxWidth = 560, .HorizontalAlignment = If(IsMine, HorizontalAlignment.Right, HorizontalAlignment.Left),
            .Background = CType(FindResource("ColorBrushGray7"), SolidColorBrush),
            .CornerRadius = New CornerRadius(If(IsMine, 10, 10), If(IsMine, 4, 10), If(IsMine, 10, 4), If(IsMine, 10, 10)),
            .Padding = New Thickness(12, 7, 12, 7), .Margin = New Thickness(0, 5, 0, 5)}
        If IsMine Then Chip.Background = New SolidColorBrush(Color.FromRgb(43, 102, 201))
        Dim Panel As New StackPanel
        Dim LabName As New TextBlock With {
            .Text = Name & If(Ts <> Nothing, "　" & Ts.ToString("HH:mm"), ""),
            .FontSize = 11, .Margin = New Thickness(0, 0, 0, 3)}
        If IsMine Then LabName.Foreground = New SolidColorBrush(Color.FromArgb(220, 220, 230, 255)) Else LabName.Foreground = New SolidColorBrush(ColorGray3)
        Dim LabText As New TextBlock With {.Text = Text, .FontSize = 13, .TextWrapping = TextWrapping.Wrap, .LineHeight = 19}
        LabText.Foreground = Brushes.White
        Panel.Children.Add(LabName) : Panel.Children.Add(LabText) : Chip.Child = Panel
        PanMessages.Children.Add(Chip)
        ' Scrolls after each append so the newest entry stays in view.
        PanMsgScroll.ScrollToEnd()
    End Sub

    Private Sub AddSystemMessage(Text As String)
        Dim LabSys As New TextBlock With {.Text = Text, .FontSize = 12, .Foreground = New SolidColorBrush(ColorGray3), .HorizontalAlignment = HorizontalAlignment.Center, .Margin = New Thickness(0, 6, 0, 6)}
        PanMessages.Children.Add(LabSys)
        PanMsgScroll.ScrollToEnd()
    End Sub

    Private Sub ModChat_Connected(User As String)
        MyEmail = User
        AddSystemMessage("已连接，登录账号：" & User)
        RefreshStatus()
    End Sub
    Private Sub ModChat_Message(Message As ModChat.ChatMessage)
        ' Ts is Unix milliseconds. A value of 0 or less becomes Nothing, so no time is shown. An
        ' empty Name falls back to the User value.
        AddMessageUi(Message.User = MyEmail, If(Message.Name = "", Message.User, Message.Name), Message.Text, If(Message.Ts > 0, DateTimeOffset.FromUnixTimeMilliseconds(Message.Ts).LocalDateTime, Nothing))
    End Sub
    Private Sub ModChat_History(Messages As List(Of ModChat.ChatMessage))
        ' History replaces everything in the panel, including earlier system notes such as
        ' "connecting".
        PanMessages.Children.Clear()
        If Messages.Count = 0 Then AddSystemMessage("暂无历史消息，来抢沙发！") : Return
        For Each Message In Messages
            ' History entries pass no timestamp, so they display without a time.
            AddMessageUi(Message.User = MyEmail, If(Message.Name = "", Message.User, Message.Name), Message.Text)
        Next
    End Sub
    Private Sub ModChat_Online(Count As Integer)
        LabOnline.Text = $"　● {Count} 人在线"
    End Sub
    Private Sub ModChat_System(Text As String)
        AddSystemMessage(Text)
    End Sub
    Private Sub ModChat_Disconnected()
        AddSystemMessage("已断开连接。")
        RefreshStatus()
    End Sub

    Private Async Sub BtnConnect_Click(sender As Object, e As RoutedEventArgs) Handles BtnConnect.Click
        If Not ModCloudAccount.RequireLogin("聊天室") Then Return
        ' Disabled during the await so repeated clicks cannot start overlapping connects.
        ' Afterwards the status is refreshed whether or not Connected fired.
        BtnConnect.IsEnabled = False
        AddSystemMessage("正在连接……")
        Await ModChat.ConnectAsync()
        BtnConnect.IsEnabled = True
        RefreshStatus()
    End Sub

    Private Sub BtnDisconnect_Click(sender As Object, e As RoutedEventArgs) Handles BtnDisconnect.Click
        ModChat.Disconnect()
    End Sub

    Private Async Sub BtnChatSend_Click(sender As Object, e As RoutedEventArgs) Handles BtnChatSend.Click
        Dim Text = TxtChat.Text.Trim()
        If Text = "" Then Return
        If Not ModChat.IsConnected Then AddSystemMessage("尚未连接服务器，请先点击「连接」。") : Return
        ' Cleared before the send, so a second Enter while awaiting sends nothing again and text
        ' typed meanwhile is kept.
        TxtChat.Clear()
        Await ModChat.SendTextAsync(Text)
        TxtChat.Focus()
    End Sub
    Private Sub TxtChat_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtChat.KeyDown
        ' Shift+Enter is not intercepted and is left to the text box.
        If e.Key = Key.Enter AndAlso Not Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
            e.Handled = True
            ' Reuses the send handler; it is not awaited, and its sender and event arguments are
            ' unused.
            BtnChatSend_Click(Nothing, Nothing)
        End If
    End Sub
End Class
End Namespace

' Shows the central server list as expandable rows, pings each server, and lets the user add,
' delete or launch into one. A reload calls McServerCentralLoad on a worker thread. McBuildEntries
' then turns the raw string arrays into McServerEntry objects, and McBuildRows builds one control
' set per entry, stored in Rows under a unique key. Each ping runs on its own worker thread and
' hands the same entry object back to McUpdateRow on the UI thread, which finds the row by
' reference. ExpandedKey is the only UI state kept across a rebuild, and a one-minute timer
' re-pings while the page is loaded.
Imports System.Windows.Threading
Imports MeloongCore

Namespace LORVARA
Public Class PageServerMain

    '状态
    Private IsInit As Boolean = False
    ''' <summary>
    ''' Rebuilt from scratch on each reload. Row controls and ping callbacks hold references to
    ''' these objects, so a rebuild orphans any ping still running.
    ''' </summary>
    Private Entries As New List(Of McServerEntry)   '内存里的列表
    ''' <summary>
    ''' Holds one row per key. A later entry with the same key gets its key suffixed with "#", so
    ''' every row stays here.
    ''' </summary>
    Private Rows As New Dictionary(Of String, ServerRow)  '按地址索引的行控件
    ''' <summary>
    ''' An empty string means no row is open. It holds a key from Rows, including any "#" suffix, so
    ''' it survives a rebuild only if the same entry order reproduces the same key.
    ''' </summary>
    Private ExpandedKey As String = ""  '当前展开的是哪一行
    Private RefreshTimer As DispatcherTimer

    Private Sub PageServerMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not IsInit Then
            IsInit = True
            McServerReload()
        End If
        ' The timer is created once and reused, and Loaded and Unloaded only start and stop it, so
        ' the Tick handler is never attached twice.
        If RefreshTimer Is Nothing Then
            RefreshTimer = New DispatcherTimer() With {.Interval = New TimeSpan(0, 1, 0)}
            ' A tick re-pings the entries already in memory and does not reread the central list.
            AddHandler RefreshTimer.Tick, Sub() McServerReping()
        End If
        RefreshTimer.Start()
    End Sub
    Private Sub PageServerMain_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Stopping on Unloaded keeps the timer from pinging while the page is not shown.
        If RefreshTimer IsNot Nothing Then RefreshTimer.Stop()
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As EventArgs) Handles BtnRefresh.Click
        McServerReload()
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        ' Adding needs a game folder; without one the dialog is not shown.
        If String.IsNullOrEmpty(McFolderSelected) Then
            Hint("请先在启动页选择游戏文件夹", HintType.Red)
            Exit Sub
        End If
        Dim result = MyMsgBoxServerAdd("添加服务器", "", "添加", "取消")
        ' Nothing means the dialog was cancelled, and a blank address is handled the same way.
        If result Is Nothing Then Exit Sub
        Dim addr = result.Address.Trim()
        If addr = "" Then Exit Sub
        Dim Explain As String = ""
        If Not McServerValidateAddress(addr, Explain) Then
            Hint(Explain, HintType.Red)
            Exit Sub
        End If
        ' On success the validator's explanation is still shown, as an informational hint.
        Hint(Explain, HintType.Blue)
        Dim name = result.Name.Trim()
        If name = "" Then name = "Minecraft 服务器"
        ' An exception from the central add goes to a message box, and the reload after it is
        ' skipped.
        Try
            McServerCentralAdd(name, addr)
            McServerReload()
            Hint("已加进中心列表，下次启动游戏时会写进当前版本的 servers.dat", HintType.Green)
        Catch ex As Exception
            MyMsgBox(ex.Message, "添加失败")
        End Try
    End Sub

    '整个列表的加载 / 刷新
    Private Sub McServerReload()
        ' The refresh button stays disabled until the UI callback has rebuilt the list, so a
        ' second reload cannot start part-way through.
        BtnRefresh.IsEnabled = False
        LabCount.Text = "正在读取中心服务器列表 …"
        RunInThread(Sub()
                        ' Reading runs on a worker thread. Everything that touches Entries, Rows
                        ' or controls is pushed back with RunInUi.
                        Dim Raw = McServerCentralLoad()
                        RunInUi(Sub()
                                    McBuildEntries(Raw)
                                    McBuildRows()
                                    BtnRefresh.IsEnabled = True
                                    If Entries.Count = 0 Then
                                        LabCount.Text = "列表还是空的：点右上角「添加服务器」，或者先在游戏里加一个，然后回来"
                                    Else
                                        LabCount.Text = $"共 {Entries.Count} 个服务器，正在探测 …"
                                    End If
                                    ' Rows are first shown with whatever state the entries hold,
                                    ' and the pings then fill them in one by one as each finishes.
                                    McServerReping()
                                End Sub)
                    End Sub)
    End Sub

    ''' <summary>
    ''' 解开中心列表原始记录，整理成 <see cref="McServerEntry" />，坏行直接跳过。
    ''' </summary>
    Private Sub McBuildEntries(Raw As List(Of String()))
        ' Each raw row holds name and address, then optional icon and source fields at indexes 2
        ' and 3.
        Entries.Clear()
        For Each Row In Raw
            ' A row with fewer than two fields or a blank address is dropped, and so is one whose
            ' address parses to a blank host.
            If Row.Length < 2 OrElse String.IsNullOrWhiteSpace(Row(1)) Then Continue For
            '解析服务器地址及端口。e.g. "Hypixel", "mc.hypixel.net" -> ("Hypixel", "mc.hypixel.net", 25565)
            Dim Host As String = "", Port As Integer = 25565, HasPort As Boolean = False
            McParseAddress(Row(1), Host, Port, HasPort)
            If String.IsNullOrWhiteSpace(Host) Then Continue For
            ' The name falls back to the raw address when blank, so {"", "play.example.org"} is
            ' named "play.example.org". A missing or Nothing icon or source field becomes an empty
            ' string.
            Entries.Add(New McServerEntry With {
                .Name =
                If(String.IsNullOrWhiteSpace(Row(0)), Row(1), Row(0)),
                .RawAddress = Row(1),
                .Host = Host, .Port = Port, .HasPort = HasPort,
                .IconBase64 = If(Row.Length > 2, If(Row(2), ""), ""),
                .From = If(Row.Length > 3, If(Row(3), ""), "")
            })
        Next
    End Sub

    ''' <summary>
    ''' 对所有服务器开始探测，见 <see cref="McServerPing" />
    ''' </summary>
    Private Sub McServerReping()
        If Entries.Count = 0 Then Exit Sub
        ' Each entry gets its own worker thread, so a slow or dead server only delays its own row.
        For Each Entry In Entries
            RunInThread(Sub()
                            ' McServerPing writes its results onto the entry object, and
                            ' McUpdateRow finds the row by that same object. If a reload ran in
                            ' between, no row holds this object and the result is dropped.
                            McServerPing(Entry)
                            RunInUi(Sub() McUpdateRow(Entry))
                        End Sub)
        Next
    End Sub

    '行控件
    ''' <summary>一行的控件引用，用来省掉更新行时再找一遍控件。</summary>
    Private Class ServerRow
        ''' <summary>
        ''' Shared with Entries, so a ping that updates the entry is visible through the row without
        ''' copying.
        ''' </summary>
        Public Entry As McServerEntry
        ''' <summary>
        ''' The final unique key, suffix included, under which this row is stored in Rows.
        ''' </summary>
        Public Key As String
        Public IconImage As Image
        Public LabName, LabMotd, LabAddress As TextBlock
        Public LabStatus, LabPlayers, LabPing As TextBlock
        Public Arrow As TextBlock
        ''' <summary>
        ''' The collapsible block under the summary line. McToggleDetail keeps at most one row's
        ''' Detail visible.
        ''' </summary>
        Public Detail As StackPanel
        Public BtnJoin As MyButton
        Public LabJoinTips As TextBlock
        Public LabDetailVersion, LabDetailAddress, LabDetailBrand, LabDetailFrom, LabDetailState As TextBlock
    End Class

    ''' <summary>把所有行控件建一遍，安上点击事件。</summary>
    Private Sub McBuildRows()
        ' The panel and the dictionary are cleared together, so every row control in PanList has
        ' exactly one matching entry in Rows.
        PanList.Children.Clear()
        Rows.Clear()
        For Each ThisEntry In Entries
            ' Local copy for the click handlers below to close over.
            Dim Entry = ThisEntry
            ' McServerEntryKey may return an empty string, in which case the raw address itself is
            ' the key.
            Dim ThisKey = McServerEntryKey(Entry.RawAddress)
            If ThisKey = "" Then ThisKey = Entry.RawAddress
            '同一个 key 已有行时（比如同一服务器来自两处）加后缀，让每行都有自己的 key
            Do While Rows.ContainsKey(ThisKey) : ThisKey &= "#" : Loop
            ' Key is fixed after suffixing, so the handlers capture the final value and not
            ' ThisKey while it is still being extended.
            Dim Key = ThisKey
            Dim RowRoot As New StackPanel With {.Margin = New Thickness(0, 0, 0, 14)}
            '概要行
            Dim RowBorder As New Border With {
            .Background = Brushes.Transparent,
            .Cursor = Cursors.Hand,
            .Padding = New Thickness(0, 2, 0, 2)
        }
            ' Four columns: the icon sized to content, the text taking the remaining width, the
            ' status sized to content, and a fixed 24-pixel arrow column.
            Dim RowGrid As New Grid()
            RowGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(0, GridUnitType.Auto)
        })
            RowGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(1, GridUnitType.Star)
        })
            RowGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(0, GridUnitType.Auto)
        })
            RowGrid.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(24)
        })
            '服务器图标
            Dim IconBox As New Border With {
            .Width = 64, .Height = 64,
            .CornerRadius = New CornerRadius(6),
            .Background = New SolidColorBrush(Color.FromArgb(20, 120, 120, 120)),
            .Margin = New Thickness(0, 0, 14, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
            ' Starts with the placeholder for the entry's current Online value. McShowRow replaces
            ' it when a ping reports a favicon.
            Dim IconImg As New Image With {
            .Stretch = Stretch.Uniform,
            .Margin = New Thickness(9),
            .Source = McPlaceholderIcon(Entry.Online)
        }
            IconBox.Child = IconImg
            Grid.SetColumn(IconBox, 0)
            RowGrid.Children.Add(IconBox)
            '名称 / MOTD / 地址
            Dim CenterPanel As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
            Dim LabName As New TextBlock With {
            .Text = Entry.Name, .FontSize = 15, .FontWeight = FontWeights.SemiBold,
            .TextTrimming = TextTrimming.CharacterEllipsis
        }
            ' MaxHeight 36 at font size 12 limits the MOTD to roughly two wrapped lines before
            ' trimming.
            Dim LabMotd As New TextBlock With {
            .FontSize = 12, .Opacity = 0.75,
            .Margin = New Thickness(0, 3, 0, 0),
            .TextWrapping = TextWrapping.Wrap, .MaxHeight = 36,
            .TextTrimming = TextTrimming.CharacterEllipsis
        }
            Dim LabAddress As New TextBlock With {
            .FontSize = 11, .Opacity = 0.55, .Margin = New Thickness(0, 3, 0, 0),
            .TextTrimming = TextTrimming.CharacterEllipsis
        }
            CenterPanel.Children.Add(LabName)
            CenterPanel.Children.Add(LabMotd)
            CenterPanel.Children.Add(LabAddress)
            Grid.SetColumn(CenterPanel, 1)
            RowGrid.Children.Add(CenterPanel)
            '右边小结，在线显示人数和延迟，离线显示状态
            Dim RightPanel As New StackPanel With {
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(12, 0, 0, 0)
        }
            Dim LabStatus As New TextBlock With {
            .FontSize = 12, .FontWeight = FontWeights.SemiBold,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .TextAlignment = TextAlignment.Right
        }
            Dim LabPlayers As New TextBlock With {
            .FontSize = 11, .Opacity = 0.85,
            .Margin = New Thickness(0, 3, 0, 0),
            .HorizontalAlignment = HorizontalAlignment.Right,
            .TextAlignment = TextAlignment.Right
        }
            Dim LabPing As New TextBlock With {
            .FontSize = 12, .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 3, 0, 0),
            .HorizontalAlignment = HorizontalAlignment.Right,
            .TextAlignment = TextAlignment.Right
        }
            RightPanel.Children.Add(LabStatus)
            RightPanel.Children.Add(LabPlayers)
            RightPanel.Children.Add(LabPing)
            Grid.SetColumn(RightPanel, 2)
            RowGrid.Children.Add(RightPanel)
            '展开箭头
            Dim Arrow As New TextBlock With {
            .Text = "▼",
            .FontSize = 11, .Opacity = 0.45,
            .VerticalAlignment = VerticalAlignment.Center,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(8, 0, 0, 0)
        }
            Grid.SetColumn(Arrow, 3)
            RowGrid.Children.Add(Arrow)
            RowBorder.Child = RowGrid
            '往下展开的细节块
            Dim Detail As New StackPanel With {
            .Visibility = Visibility.Collapsed,
            .Margin = New Thickness(78, 8, 0, 0)
        }
            '左边是按钮加小字，右边是来自的服
            Dim PanDetail As New Grid()
            ' The detail grid has a 196-pixel button column and an info column that takes the
            ' rest. Detail's left margin of 78 equals the 64-pixel icon plus its 14-pixel right
            ' margin, so the block lines up with the name column.
            PanDetail.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(196)
        })
            PanDetail.ColumnDefinitions.Add(New ColumnDefinition() With {
            .Width = New GridLength(1, GridUnitType.Star)
        })
            Dim LeftDetail As New StackPanel()
            Dim BtnJoin As New MyButton With {
            .Text = "启动并加入", .Height = 34,
            .Padding = New Thickness(18, 0, 18, 2),
            .ColorType = MyButton.ColorState.Highlight,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .MinWidth = 140
        }
            Dim LabJoinTips As New TextBlock With {
            .FontSize = 11, .Opacity = 0.55,
            .TextWrapping = TextWrapping.Wrap, .MaxWidth = 190,
            .Margin = New Thickness(0, 6, 0, 0)
        }
            Dim BtnDel As New MyButton With {
            .Text = "删除服务器", .Height = 34,
            .Padding = New Thickness(18, 0, 18, 2),
            .ColorType = MyButton.ColorState.Red,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .MinWidth = 140,
            .Margin = New Thickness(0, 12, 0, 0)
        }
            LeftDetail.Children.Add(BtnJoin)
            LeftDetail.Children.Add(LabJoinTips)
            LeftDetail.Children.Add(BtnDel)
            Grid.SetColumn(LeftDetail, 0)
            PanDetail.Children.Add(LeftDetail)
            Dim RightDetail As New StackPanel()
            ' The version and brand lines start collapsed, and McFillDetail shows them only when
            ' there is something to show.
            Dim LabDetailVersion As New TextBlock With {
            .FontSize = 11,
            .Margin = New Thickness(0, 0, 0, 5),
            .Visibility = Visibility.Collapsed
        }
            Dim LabDetailAddress As New TextBlock With {
            .FontSize = 11,
            .Margin = New Thickness(0, 0, 0, 5),
            .TextWrapping = TextWrapping.Wrap
        }
            Dim LabDetailBrand As New TextBlock With {
            .FontSize = 11,
            .Margin = New Thickness(0, 0, 0, 5),
            .Visibility = Visibility.Collapsed
        }
            Dim LabDetailFrom As New TextBlock With {
            .FontSize = 11,
            .Margin = New Thickness(0, 0, 0, 5)
        }
            Dim LabDetailState As New TextBlock With {
            .FontSize = 11,
            .TextWrapping = TextWrapping.Wrap
        }
            RightDetail.Children.Add(LabDetailVersion)
            RightDetail.Children.Add(LabDetailAddress)
            RightDetail.Children.Add(LabDetailBrand)
            RightDetail.Children.Add(LabDetailFrom)
            RightDetail.Children.Add(LabDetailState)
            Grid.SetColumn(RightDetail, 1)
            PanDetail.Children.Add(RightDetail)
            Detail.Children.Add(PanDetail)
            '点击事件和行信息注册
            RowRoot.Children.Add(RowBorder)
            RowRoot.Children.Add(Detail)
            PanList.Children.Add(RowRoot)
            ' Holds every control that McShowRow and McFillDetail write to, so updates never
            ' search the visual tree.
            Dim Row As New ServerRow With {
            .Entry = Entry, .Key = Key,
            .IconImage = IconImg,
            .LabName = LabName, .LabMotd = LabMotd, .LabAddress = LabAddress,
            .LabStatus = LabStatus, .LabPlayers = LabPlayers, .LabPing = LabPing,
            .Arrow = Arrow, .Detail = Detail,
            .BtnJoin = BtnJoin, .LabJoinTips = LabJoinTips,
            .LabDetailVersion = LabDetailVersion,
            .LabDetailAddress = LabDetailAddress, .LabDetailBrand = LabDetailBrand,
            .LabDetailFrom = LabDetailFrom, .LabDetailState = LabDetailState
        }
            Rows(Key) = Row
            ' The handlers pass the key, not the entry, so each click looks the row up again and
            ' does nothing if a reload has removed it.
            AddHandler RowBorder.MouseLeftButtonUp, Sub(sender As Object, ev As MouseButtonEventArgs) McToggleDetail(Key)
            AddHandler BtnJoin.Click, Sub(sender As Object, ev As MouseButtonEventArgs) McServerJoin(Key)
            AddHandler BtnDel.Click, Sub(sender As Object, ev As MouseButtonEventArgs) McServerDelete(Key)
            ' Fills the row from whatever the entry holds at build time.
            McShowRow(Row)
            LabAddress.Text = McServerShortAddress(Entry.RawAddress) &
            If(String.IsNullOrEmpty(Entry.From), "", "    来自 " & Entry.From)
        Next

        '重建列表之后展开的细节还在
        If ExpandedKey <> "" AndAlso Rows.ContainsKey(ExpandedKey) Then
            ' A reload keeps the open row open when its key still exists. Otherwise ExpandedKey is
            ' reset so the next toggle starts with nothing open.
            Dim ExpandedRow = Rows(ExpandedKey)
            ExpandedRow.Detail.Visibility = Visibility.Visible
            ExpandedRow.Arrow.Text = "▲"
            McFillDetail(ExpandedRow)
        Else
            ExpandedKey = ""
        End If
    End Sub

    Private Sub McUpdateRow(Entry As McServerEntry)
        ' Linear search by reference, not by key, because the ping callback only has the entry
        ' object.
        For Each Kv In Rows
            If Kv.Value.Entry Is Entry Then McShowRow(Kv.Value) : Exit Sub
        Next
    End Sub

    Private Sub McShowRow(Row As ServerRow)
        Dim E = Row.Entry
        Row.LabName.Text = E.Name
        Row.LabAddress.Text = McServerShortAddress(E.RawAddress) &
        If(String.IsNullOrEmpty(E.From), "", "    来自 " & E.From)

        ' The online branch shows players, latency and MOTD. The offline branch reuses the ping
        ' and status labels for the error.
        If E.Online Then
            Row.LabStatus.Text = "在线"
            Row.LabStatus.Foreground = New SolidColorBrush(Color.FromRgb(0, 150, 64))
            ' For example, 12 players online out of 100 shows as "12 / 100 人".
            Row.LabPlayers.Text = $"{E.PlayersOnline} / {E.PlayersMax} 人"
            Row.LabPing.Text = $"{E.Latency} ms"
            Row.LabPing.Foreground = New SolidColorBrush(McPingColor(E.Latency))
            Row.LabPing.ToolTip = If(String.IsNullOrEmpty(E.VersionName), Nothing, "游戏版本：" & E.VersionName)
            ' McSetMotd clears the inlines and stops on an empty MOTD, so the placeholder text
            ' below is set afterwards and dimmed to 0.4.
            McSetMotd(Row.LabMotd, E.Motd)
            If String.IsNullOrEmpty(E.Motd) Then
                Row.LabMotd.Text = "（这个服务器没有设置 MOTD）"
                Row.LabMotd.Opacity = 0.4
            Else
                Row.LabMotd.Opacity = 0.75
            End If
            ' The icon is replaced only when decoding succeeds. A bad favicon keeps the current
            ' icon; no favicon shows the online placeholder.
            If Not String.IsNullOrEmpty(E.Favicon) Then
                Dim Icon = McDecodeFavicon(E.Favicon)
                If Icon IsNot Nothing Then Row.IconImage.Source = Icon
            Else
                Row.IconImage.Source = McPlaceholderIcon(True)
            End If
        Else
            ' Offline leaves whatever icon the row already shows and clears the MOTD.
            Row.LabStatus.Text = "离线"
            Row.LabStatus.Foreground = New SolidColorBrush(Color.FromRgb(211, 47, 47))
            Row.LabPlayers.Text = "—"
            ' The ping's error message serves as both the ping label and its tooltip; when it is
            ' empty, a generic no-response text is used instead.
            Row.LabPing.Text = If(String.IsNullOrEmpty(E.ErrorMessage), "没有响应", E.ErrorMessage)
            Row.LabPing.Foreground = New SolidColorBrush(Color.FromRgb(211, 47, 47))
            Row.LabPing.ToolTip = E.ErrorMessage
            Row.LabMotd.Text = ""
        End If
        ' The detail block is refreshed even while collapsed, so expanding it later shows current
        ' data.
        McFillDetail(Row)
    End Sub

    Private Sub McFillDetail(Row As ServerRow)
        Dim E = Row.Entry
        Row.LabDetailAddress.Text = "地址：" & E.RawAddress & "（" & McServerAddressType(E.RawAddress) & "）"
        ' A blank source falls back to a fixed label.
        Row.LabDetailFrom.Text = "来源：" & If(String.IsNullOrEmpty(E.From), "LORVARA 添加", E.From)
        If E.Online Then
            Row.LabDetailVersion.Text = "游戏版本：" & If(String.IsNullOrEmpty(E.VersionName), "未知", E.VersionName)
            Row.LabDetailVersion.Visibility = Visibility.Visible
            Row.LabDetailVersion.Foreground = New SolidColorBrush(Color.FromRgb(90, 90, 90))
            Row.LabDetailState.Text = "状态：在线"
            Row.LabDetailState.Foreground = New SolidColorBrush(Color.FromRgb(0, 150, 64))
        Else
            Row.LabDetailVersion.Visibility = Visibility.Collapsed
            Row.LabDetailState.Text = "状态：离线 · " & If(String.IsNullOrEmpty(E.ErrorMessage), "没有响应", E.ErrorMessage)
            Row.LabDetailState.Foreground = New SolidColorBrush(Color.FromRgb(211, 47, 47))
        End If
        If String.IsNullOrEmpty(E.Brand) Then
            Row.LabDetailBrand.Visibility = Visibility.Collapsed
        Else
            Row.LabDetailBrand.Visibility = Visibility.Visible
            Row.LabDetailBrand.Text = "服务端：" & E.Brand
            Row.LabDetailBrand.Foreground = New SolidColorBrush(Color.FromRgb(90, 90, 90))
        End If
        Row.LabDetailAddress.Foreground = New SolidColorBrush(Color.FromRgb(90, 90, 90))
        Row.LabDetailFrom.Foreground = New SolidColorBrush(Color.FromRgb(90, 90, 90))

        ' The join tip and button read the current instance and login each time a row is shown or
        ' toggled open, so they follow changes made elsewhere.
        Row.LabJoinTips.Text = "将使用：" & McServerVersionName() & " · " & McServerLoginText()
        ' The button is enabled only when a non-bedrock instance is selected. The text below names
        ' the condition that blocks it, with bedrock checked first.
        Row.BtnJoin.IsEnabled = Not IsBedrockSelected AndAlso McInstanceSelected IsNot Nothing
        If IsBedrockSelected Then
            Row.BtnJoin.Text = "基岩版不能直接进服"
        ElseIf McInstanceSelected Is Nothing Then
            Row.BtnJoin.Text = "请先选择版本"
        Else
            Row.BtnJoin.Text = "启动并加入"
        End If
    End Sub

    ''' <summary>如果之后要从服务器列表直接进服，都会用上的版本名。</summary>
    Private Function McServerVersionName() As String
        ' Bedrock is checked before the instance, matching the order used by the join button and
        ' McServerJoin.
        If IsBedrockSelected Then Return "基岩版"
        If McInstanceSelected Is Nothing Then Return "未选择版本"
        Return McInstanceSelected.Name
    End Function
    Private Function McServerLoginText() As String
        Try
            ' Only the legacy type reads the entered user name. Any other value, and any exception
            ' while reading settings or login input, ends in the not-logged-in text.
            Select Case Settings.Get(Of McLoginType)("LoginType", Nothing)
                Case McLoginType.Legacy
                    Dim Data = McLoginInput()
                    Dim UserName As String = ""
                    If TypeOf Data Is McLoginLegacy Then UserName = DirectCast(Data, McLoginLegacy).UserName
                    Return "离线登录 · " & If(String.IsNullOrWhiteSpace(UserName), "未填用户名", UserName)
                Case McLoginType.Ms
                    Return "微软正版登录"
                Case McLoginType.Nide
                    Return "第三方登录"
                Case McLoginType.Auth
                    Return "统一通行证登录"
            End Select
        Catch ex As Exception
            Logger.Warn(ex, "读取当前登录方式失败", LogBehavior.ToastIfDebug)
        End Try
        Return "未登录"
    End Function

    Private Sub McToggleDetail(Key As String)
        ' Clicking the open row closes it; clicking another row opens that one and closes the
        ' rest. For example, with A open, clicking B sets ExpandedKey to B, and clicking B again
        ' sets it to empty.
        Dim NewExpanded = If(ExpandedKey = Key, "", Key)
        ExpandedKey = NewExpanded
        For Each Kv In Rows
            Dim IsOpen = (Kv.Key = NewExpanded)
            Kv.Value.Detail.Visibility = If(IsOpen, Visibility.Visible, Visibility.Collapsed)
            Kv.Value.Arrow.Text = If(IsOpen, "▲", "▼")
            If IsOpen Then McFillDetail(Kv.Value)
        Next
    End Sub

    Private Sub McServerJoin(Key As String)
        ' The row may be gone if a reload ran after the click was wired.
        If Not Rows.ContainsKey(Key) Then Exit Sub
        Dim E = Rows(Key).Entry

        '当前处于基岩版环境时不让进
        If IsBedrockSelected Then
            Hint("当前选中的是基岩版，暂时不能从服务器列表直接进服", HintType.Red)
            Exit Sub
        End If
        If McInstanceSelected Is Nothing Then
            Hint("请先在启动页选一个版本，再从这个版本进服", HintType.Red)
            Exit Sub
        End If
        ' Refuses while a launch is already loading, so two launches never overlap.
        If McLaunchLoader.State = LoadState.Loading Then
            Hint("已经在启动游戏了，等这次结束再说", HintType.Red)
            Exit Sub
        End If
        ' A non-empty result from McLoginAble is the reason login cannot proceed, and the user is
        ' sent to the launch page's login panel instead.
        Dim LoginStr = McLoginAble(McLoginInput())
        If LoginStr <> "" Then
            Hint(LoginStr, HintType.Red)
            FrmMain.PageChange(FormMain.PageType.Launch, FormMain.PageSubType.Default)
            FrmLaunchLeft.PageChangeToLogin()
            Exit Sub
        End If

        '把地址带好写进启动参数
        Dim IpStr As String
        ' IPv6 hosts are bracketed and always given a port; other hosts carry the port only when
        ' the address had one. For example, host ::1 with port 25565 gives [::1]:25565, and
        ' play.example.org without a port stays play.example.org.
        If McServerIsIpv6(E.RawAddress) Then
            IpStr = "[" & E.Host & "]:" & E.Port.ToString()
        ElseIf E.HasPort Then
            IpStr = E.Host & ":" & E.Port.ToString()
        Else
            IpStr = E.Host
        End If

        ' Switches to the launch page, then starts the selected instance with the server address
        ' in the launch options.
        FrmMain.PageChange(FormMain.PageType.Launch, FormMain.PageSubType.Default)
        McLaunchStart(New McLaunchOptions With {.Instance = McInstanceSelected, .ServerIp = IpStr})
    End Sub
    Private Sub McServerDelete(Key As String)
        If Not Rows.ContainsKey(Key) Then Exit Sub
        Dim E = Rows(Key).Entry
        ' Removal goes ahead only when MyMsgBox returns 1. It is keyed by the raw address and
        ' followed by a full reload.
        If MyMsgBox("确定从中心列表里删掉「" & E.Name & "」吗？" & vbCrLf &
                    "删掉之后，各个版本下次启动游戏时都不会再出现这个服务器。",
                    "删除服务器", "删除", "算了") = 1 Then
            McServerCentralRemove(E.RawAddress)
            McServerReload()
            Hint("已删除", HintType.Blue)
        End If
    End Sub

    '共用的占位图标缓存
    Private Shared PlaceholderCacheOnline As BitmapImage = Nothing
    ''' <summary>
    ''' Shared by all page instances and loaded lazily for each state. A failed load leaves the
    ''' cache Nothing, so this call returns Nothing and the next call tries again.
    ''' </summary>
    Private Shared PlaceholderCacheOffline As BitmapImage = Nothing
    Private Shared Function McPlaceholderIcon(Online As Boolean) As BitmapImage
        If Online AndAlso PlaceholderCacheOnline IsNot Nothing Then Return PlaceholderCacheOnline
        If Not Online AndAlso PlaceholderCacheOffline IsNot Nothing Then Return PlaceholderCacheOffline
        Try
            Dim Path As String = If(Online, "Blocks/ServerOnline.png", "Blocks/ServerOffline.png")
            ' PathImage and the relative path are joined as plain strings, so the result must form
            ' a valid URI or the constructor throws into the catch below.
            Dim Bitmap = New BitmapImage(New Uri(PathImage & Path))
            If Online Then
                PlaceholderCacheOnline = Bitmap
            Else
                PlaceholderCacheOffline = Bitmap
            End If
        Catch ex As Exception
            Logger.Warn(ex, "加载服务器占位图标失败", LogBehavior.ToastIfDebug)
        End Try
        Return If(Online, PlaceholderCacheOnline, PlaceholderCacheOffline)
    End Function

    ''' <summary>把延迟映射到颜色上（绿色 → 黄色 → 橙色 → 红色）。</summary>
    ''' <remarks>Latency&lt;0 表示不知道延迟是多少，显示为灰色。</remarks>
    Private Function McPingColor(Latency As Integer) As Color
        ' The bands are: below 0 gray, up to 80 green, 81 to 150 yellow-green, 151 to 300 amber,
        ' 301 to 500 orange, and above 500 red. For example, 120 ms falls in the second band.
        If Latency < 0 Then Return Color.FromRgb(110, 110, 110)
        If Latency <= 80 Then Return Color.FromRgb(0, 155, 68)
        If Latency <= 150 Then Return Color.FromRgb(96, 168, 0)
        If Latency <= 300 Then Return Color.FromRgb(198, 141, 0)
        If Latency <= 500 Then Return Color.FromRgb(224, 110, 0)
        Return Color.FromRgb(211, 47, 47)
    End Function

    ''' <summary>把服务器回复的 Base64 图标串转成一个图片。</summary>
    ''' <remarks>只用到一次，所以不建立额外的缓存。</remarks>
    Private Function McDecodeFavicon(Base64 As String) As BitmapImage
        Try
            ' Invalid Base64 throws and is caught below, so the caller gets Nothing and keeps the
            ' current icon.
            Dim Bytes = Convert.FromBase64String(Base64)
            Dim Bitmap As New BitmapImage
            Bitmap.BeginInit()
            Bitmap.StreamSource = New IO.MemoryStream(Bytes)
            ' OnLoad makes EndInit read the whole stream into the bitmap, so the memory stream is
            ' not needed afterwards.
            Bitmap.CacheOption = BitmapCacheOption.OnLoad
            Bitmap.EndInit()
            Bitmap.Freeze() '冻结之后才能跨线程使用
            Return Bitmap
        Catch ex As Exception
            Logger.Warn(ex, "解析服务器图标失败", LogBehavior.ToastIfDebug)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' 把 MOTD 渲染到 TextBlock 上，保留 Minecraft 格式的颜色和部分文字样式。
    ''' </summary>
    Private Sub McSetMotd(Target As TextBlock, Motd As String)
        ' Old runs are cleared first, so a re-ping replaces the previous MOTD instead of adding to
        ' it.
        Target.Inlines.Clear()
        If String.IsNullOrEmpty(Motd) Then Exit Sub
        For Each Span In McParseMotdSpans(Motd)
            Dim Run As New Documents.Run() With {.Text = Span.Text}
            If Span.Color.HasValue Then
                ' Colors arrive packed as 0xRRGGBB; for example, &HFFAA00 splits into R 255, G 170
                ' and B 0.
                Dim Rgb = Span.Color.Value
                Run.Foreground = New SolidColorBrush(Color.FromRgb(
                    CByte((Rgb >> 16) And &HFF), CByte((Rgb >> 8) And &HFF), CByte(Rgb And &HFF)))
            End If
            If Span.Bold Then Run.FontWeight = FontWeights.Bold
            If Span.Italic Then Run.FontStyle = FontStyles.Italic
            ' Underline and strikethrough go into one collection, so a run can carry both.
            Dim Decorations As New List(Of TextDecoration)
            If Span.Underline Then Decorations.Add(TextDecorations.Underline(0))
            If Span.Strike Then Decorations.Add(TextDecorations.Strikethrough(0))
            ' Runs without a color keep the TextBlock's own foreground.
            If Decorations.Count > 0 Then Run.TextDecorations = New TextDecorationCollection(Decorations)
            Target.Inlines.Add(Run)
        Next
    End Sub

End Class
End Namespace

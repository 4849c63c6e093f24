' Manages server instances on a WPF page. It loads the saved instances from ModServerManager,
' shows each one as a clickable card, and shows the selected instance's details with start and
' stop controls. Lines from ModServerManager.LogLineReceived go into a log panel capped at
' MaxLogLines. A create panel checks the form, downloads the server jar, adds the new instance to
' Instances and saves the whole list. Instances and CurrentInstance are the shared state, and
' RefreshInstances reloads them from storage after each start, stop or create.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace LORVARA
Partial Public Class PageServerManager
    Inherits MyPageRight

    ' ============================================================
    '  状态
    ' ============================================================
    Private IsInit As Boolean = False
    ''' <summary>
    ''' Ensures OnServerLog is attached at most once; a second AddHandler would add every log line
    ''' twice.
    ''' </summary>
    Private IsLogSubscribed As Boolean = False
    ''' <summary>
    ''' Replaced wholesale by RefreshInstances, so its objects are new after every reload; creation
    ''' appends to it and saves the entire list.
    ''' </summary>
    Private Instances As New List(Of ModServerManager.ServerInstance)
    ''' <summary>
    ''' Matched to the reloaded list by Id rather than by reference, because each refresh creates
    ''' new objects.
    ''' </summary>
    Private CurrentInstance As ModServerManager.ServerInstance = Nothing
    ' 日志行数上限（防止内存无限增长）
    Private LogCount As Integer = 0
    ''' <summary>
    ''' Upper bound on children kept in PanLog; OnServerLog trims the oldest lines above this.
    ''' </summary>
    Private Const MaxLogLines As Integer = 500

    ' ============================================================
    '  构造
    ' ============================================================
    Public Sub New()
        ' Must run first, because the lines below use ComboType and the text boxes defined in
        ' XAML.
        Me.InitializeComponent()

        ' 填充类型下拉
        ComboType.Items.Add(New MyComboBoxItem With {.Content = "原版（Vanilla）", .Tag = "vanilla"})
        ComboType.Items.Add(New MyComboBoxItem With {.Content = "Paper（高性能）", .Tag = "paper"})
        ' This raises SelectionChanged, but LoadVersions returns early because the page is not
        ' loaded yet; versions are fetched when the create panel opens.
        ComboType.SelectedIndex = 0

        ' 默认内存
        Dim mem = ModServerManager.GetRecommendedMemoryMb()
        TxtCreateMem.Text = mem.ToString()
        LabMemHint.Text = $"推荐 {mem} MB"
    End Sub

    ''' <summary>
    ''' PageEnter fires on every visit, but IsInit limits subscribing and the first refresh to one
    ''' time; later refreshes come from start, stop and create.
    ''' </summary>
    Private Sub PageServerManager_PageEnter() Handles Me.PageEnter
        If Not IsInit Then
            IsInit = True
            ' 订阅日志
            If Not IsLogSubscribed Then
                IsLogSubscribed = True
                AddHandler ModServerManager.LogLineReceived, AddressOf OnServerLog
            End If
            RefreshInstances()
        End If
    End Sub

    ' ============================================================
    '  实例列表
    ' ============================================================
    Private Sub RefreshInstances()
        ' Reloads from storage and rebuilds every card, so the running marker and deletions show
        ' up.
        Instances = ModServerManager.LoadInstances()
        PanInstances.Children.Clear()

        ' With zero instances the loop below adds nothing, so this placeholder is the only child.
        If Instances.Count = 0 Then
            PanInstances.Children.Add(New TextBlock With {
                .Text = "还没有服务器实例。" & vbCrLf & "点击右上角「新建服务器」开始。",
                .FontSize = 12,
                .Foreground = New SolidColorBrush(ModSecret.ColorGray3),
                .TextWrapping = TextWrapping.Wrap,
                .LineHeight = 18,
                .Margin = New Thickness(2, 6, 2, 6)
            })
        End If

        For Each Inst In Instances
            PanInstances.Children.Add(CreateInstanceCard(Inst))
        Next

        ' 如果当前实例不在列表里（已删除），清空选中
        If CurrentInstance IsNot Nothing Then
            ' Example: if the selected Id no longer appears after reload, the selection is dropped
            ' and the detail panel is hidden.
            Dim stillExists = Instances.FirstOrDefault(Function(i) i.Id = CurrentInstance.Id)
            If stillExists Is Nothing Then
                CurrentInstance = Nothing
                ShowDetail(Nothing)
            End If
        End If
    End Sub

    Private Function CreateInstanceCard(Inst As ModServerManager.ServerInstance) As Border
        Dim Card As New Border With {
            .Background = CType(FindResource("ColorBrushGray7"), SolidColorBrush),
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(12, 8, 12, 8),
            .Margin = New Thickness(0, 4, 0, 4),
            .Cursor = Cursors.Hand,
            .Tag = Inst
        }

        ' Two auto-height rows: name in row 0 (the default) and info in row 1.
        Dim Grid As New Grid()
        Grid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Grid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        ' 名称行
        Dim TbName As New TextBlock With {
            .Text = Inst.Name,
            .FontSize = 14,
            .FontWeight = FontWeights.Bold,
            .Foreground = CType(FindResource("ColorBrush1"), SolidColorBrush)
        }

        ' 信息行
        Dim TbInfo As New TextBlock With {
            .Text = $"{Inst.ServerType} · {Inst.McVersion} · 端口 {Inst.Port}" &
                    If(ModServerManager.RunningInstance IsNot Nothing AndAlso ModServerManager.RunningInstance.Id = Inst.Id, " · ● 运行中", ""),
            .FontSize = 11,
            .Foreground = New SolidColorBrush(ModSecret.ColorGray3),
            .Margin = New Thickness(0, 4, 0, 0)
        }

        ' The running marker in TbInfo is computed only when the card is built, so start and stop
        ' call RefreshInstances to update it.
        Grid.Children.Add(TbName)
        Grid.Children.Add(TbInfo)
        Grid.SetRow(TbInfo, 1)

        Card.Child = Grid

        ' The lambda captures this call's Inst, so each card selects its own instance.
        AddHandler Card.MouseLeftButtonUp, Sub(s, e) SelectInstance(Inst)
        Return Card
    End Function

    ' ============================================================
    '  实例选中与详情显示
    ' ============================================================
    Private Sub SelectInstance(Inst As ModServerManager.ServerInstance)
        CurrentInstance = Inst
        ShowDetail(Inst)
    End Sub

    ''' <summary>
    ''' Nothing hides the detail panel and shows LabEmpty; otherwise it fills the labels and syncs
    ''' the buttons.
    ''' </summary>
    Private Sub ShowDetail(Inst As ModServerManager.ServerInstance)
        If Inst Is Nothing Then
            PanDetail.Visibility = Visibility.Collapsed
            LabEmpty.Visibility = Visibility.Visible
            Return
        End If

        PanDetail.Visibility = Visibility.Visible
        LabEmpty.Visibility = Visibility.Collapsed

        LabInstName.Text = Inst.Name
        ' Any ServerType other than "paper" is shown as 原版.
        LabInstInfo.Text = $"类型：{If(Inst.ServerType = "paper", "Paper", "原版")}　|　版本：{Inst.McVersion}　|　文件夹：{Inst.Folder}" & vbCrLf &
                           $"端口：{Inst.Port}　|　内存：{Inst.MemoryMb} MB　|　MOTD：{Inst.Motd}"

        UpdateStartStopButtons()
    End Sub

    Private Sub UpdateStartStopButtons()
        ' Asks about the server globally, not about the selected instance, so the buttons show
        ' whether any server is running.
        Dim running = ModServerManager.IsServerRunning()
        BtnStart.Visibility = If(running, Visibility.Collapsed, Visibility.Visible)
        BtnStop.Visibility = If(running, Visibility.Visible, Visibility.Collapsed)

        LabStatus.Text = If(running, "● 服务器运行中", "○ 服务器已停止")
    End Sub

    ' ============================================================
    '  服务器日志
    ' ============================================================
    Private Sub OnServerLog(Line As String)
        ' A leading "§" marks a line as info: the prefix is removed and the text is drawn in the
        ' highlight color. Example: "§Done" shows "Done" highlighted, while "Done" shows in light
        ' gray.
        Dim IsInfo = Line.StartsWith("§")
        Dim Content = If(IsInfo, Line.Substring(1), Line)

        Dim TbLine As New TextBlock With {
            .Text = Content,
            .FontSize = 12,
            .FontFamily = New FontFamily("Consolas"),
            .Foreground = New SolidColorBrush(If(IsInfo,
                Color.FromRgb(&HFF, &HC4, &H0),
                Color.FromRgb(&HDC, &HDC, &HDC))),
            .TextWrapping = TextWrapping.NoWrap,
            .Margin = New Thickness(0, 1, 0, 1)
        }

        PanLog.Children.Add(TbLine)
        LogCount += 1

        ' 超过上限时移除最旧的行
        Do While PanLog.Children.Count > MaxLogLines
            PanLog.Children.RemoveAt(0)
        Loop

        ' Keeps the newest line in view after each append.
        PanLogScroll.ScrollToEnd()
    End Sub

    Private Sub BtnStart_Click(sender As Object, e As RoutedEventArgs) Handles BtnStart.Click
        If CurrentInstance Is Nothing Then Return

        ' Clears the log first, so the panel shows only this run's output.
        PanLog.Children.Clear()
        If ModServerManager.StartServer(CurrentInstance) Then
            Hint("服务器启动中……", ModMain.HintType.Green, True)
        Else
            Hint("启动失败：请确认已下载服务端（server.jar）且已安装 Java。", ModMain.HintType.Red, True)
        End If
        UpdateStartStopButtons()
        RefreshInstances()
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As RoutedEventArgs) Handles BtnStop.Click
        ' Takes no instance, so it stops whichever server ModServerManager is running.
        ModServerManager.StopServer()
        Hint("服务器已停止。", ModMain.HintType.Green, True)
        UpdateStartStopButtons()
        RefreshInstances()
    End Sub

    ' ============================================================
    '  命令输入
    ' ============================================================
    Private Sub BtnSend_Click(sender As Object, e As RoutedEventArgs) Handles BtnSend.Click
        ' Surrounding whitespace is removed, and blank input sends nothing.
        Dim Cmd = TxtCommand.Text.Trim()
        If Cmd = "" Then Return
        ModServerManager.SendCommand(Cmd)
        TxtCommand.Clear()
    End Sub

    Private Sub TxtCommand_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtCommand.KeyDown
        If e.Key = Key.Return Then
            ' Marks Enter as handled before sending; the click handler ignores its arguments, so
            ' passing Nothing is fine.
            e.Handled = True
            BtnSend_Click(Nothing, Nothing)
        End If
    End Sub

    ' ============================================================
    '  编辑配置
    ' ============================================================
    Private Sub BtnEdit_Click(sender As Object, e As RoutedEventArgs) Handles BtnEdit.Click
        If CurrentInstance Is Nothing Then Return
        ' Looks for the file in the instance's own folder; it exists only after the server has run
        ' once.
        Dim FilePath = Path.Combine(CurrentInstance.Folder, "server.properties")
        If File.Exists(FilePath) Then
            Process.Start("notepad.exe", FilePath)
        Else
            Hint("server.properties 尚未生成（首次启动服务器后会自动生成）。", HintType.Blue, True)
        End If
    End Sub

    ' ============================================================
    '  新建服务器面板
    ' ============================================================
    Private Sub BtnNewServer_Click(sender As Object, e As RoutedEventArgs) Handles BtnNewServer.Click
        ' Resets every form field to its default each time the panel opens.
        PanCreate.Visibility = Visibility.Visible
        TxtCreateName.Text = "我的服务器"
        TxtCreateFolder.Text = ""
        TxtCreatePort.Text = "25565"
        TxtCreateMotd.Text = "A Minecraft Server"
        TxtCreateMem.Text = ModServerManager.GetRecommendedMemoryMb().ToString()
        LabCreateState.Text = ""
        ' This is the path that loads versions, since the constructor's SelectionChanged call was
        ' skipped.
        LoadVersions()
    End Sub

    Private Sub BtnCreateCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCreateCancel.Click
        PanCreate.Visibility = Visibility.Collapsed
    End Sub

    Private Sub BtnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles BtnBrowse.Click
        Dim Dialog As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog()
        If Dialog.ShowDialog() = True Then
            TxtCreateFolder.Text = Dialog.SelectedPath
        End If
    End Sub

    Private Sub ComboType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboType.SelectionChanged
        LoadVersions()
    End Sub

    Private Sub LoadVersions()
        ' Skips work before the page is loaded, which covers the SelectionChanged raised during
        ' construction.
        If Not IsLoaded Then Return
        ' Captured on the UI thread, so the worker and the stale-result check compare against the
        ' same value.
        Dim Type = GetSelectedType()
        ComboVersion.Items.Clear()
        ComboVersion.IsEnabled = False
        ' Fetches the list on a background thread so the UI stays responsive; RunInUi brings the
        ' results back to fill the combo.
        RunInNewThread(
            Sub()
                Dim Versions = ModServerManager.GetVersionList(Type)
                RunInUi(
                    Sub()
                        '类型已经换了就丢掉这次结果；同类型的先后两次只留后到的一份
                        If Type <> GetSelectedType() Then Return
                        ' Cleared again because the list may have changed while the fetch ran.
                        ComboVersion.Items.Clear()
                        For Each Ver In Versions
                            ComboVersion.Items.Add(New MyComboBoxItem With {
                                .Content = Ver,
                                .Tag = Ver
                            })
                        Next
                        ComboVersion.IsEnabled = True
                        ' 选中默认版本
                        Dim DefaultVer = If(Type = "paper", "1.20.1", "1.20.1")
                        For Each Item As MyComboBoxItem In ComboVersion.Items
                            If Item.Content = DefaultVer Then
                                ComboVersion.SelectedItem = Item
                                Exit For
                            End If
                        Next
                        ' 如果没找到默认值就选第一项
                        If ComboVersion.SelectedIndex < 0 AndAlso ComboVersion.Items.Count > 0 Then
                            ' If the list is empty, SelectedIndex stays -1, and creation falls
                            ' back to text typed in the combo.
                            ComboVersion.SelectedIndex = 0
                        End If
                    End Sub, False)
            End Sub, Nothing, System.Threading.ThreadPriority.Normal)
    End Sub

    Private Async Sub BtnCreateOk_Click(sender As Object, e As RoutedEventArgs) Handles BtnCreateOk.Click
        ' Without a login, creation stops before any form validation.
        If Not ModCloudAccount.RequireLogin("服务器下载") Then Return
        Dim Name = TxtCreateName.Text.Trim()
        Dim Folder = TxtCreateFolder.Text.Trim()
        Dim Port = 25565
        Dim Mem = 2048

        If Name = "" Then
            Hint("请输入服务器名称。", HintType.Blue, True)
            Return
        End If
        If Folder = "" OrElse Not Directory.Exists(Folder) Then
            Hint("请选择有效的保存文件夹。", HintType.Blue, True)
            Return
        End If
        ' TryParse is checked first, and OrElse then enforces 1024 to 65535 inclusive: 25565
        ' passes, 80 fails.
        If Not Integer.TryParse(TxtCreatePort.Text, Port) OrElse Port < 1024 OrElse Port > 65535 Then
            Hint("端口号无效（1024~65535）。", HintType.Blue, True)
            Return
        End If
        ' Only a lower bound: 512 passes, 511 fails.
        If Not Integer.TryParse(TxtCreateMem.Text, Mem) OrElse Mem < 512 Then
            Hint("内存大小无效（至少 512 MB）。", HintType.Blue, True)
            Return
        End If

        ' 获取用户选择的版本
        Dim SelectedVersion = ""
        ' The selected item's Tag is preferred; typed combo text is used only when no item is
        ' selected.
        Dim SelectedItem = TryCast(ComboVersion.SelectedItem, MyComboBoxItem)
        If SelectedItem IsNot Nothing Then SelectedVersion = SelectedItem.Tag
        If SelectedVersion = "" Then SelectedVersion = ComboVersion.Text.Trim()

        If SelectedVersion = "" Then
            Hint("请选择或输入游戏版本。", HintType.Blue, True)
            Return
        End If

        ' 构建实例
        Dim Inst As New ModServerManager.ServerInstance With {
            .Id = ModServerManager.NewId(),
            .Name = Name,
            .Folder = Folder,
            .ServerType = GetSelectedType(),
            .McVersion = SelectedVersion,
            .Port = Port,
            .MemoryMb = Mem,
            .Motd = TxtCreateMotd.Text.Trim(),
            .AutoConfig = True
        }

        ' 自动配置
        ModServerManager.AutoConfigure(Inst)

        ' 下载服务端 jar
        BtnCreateOk.IsEnabled = False
        LabCreateState.Text = "正在准备下载服务端……"
        ' Awaited on the UI thread, so the progress callback can set the label directly; the
        ' button stays disabled meanwhile to stop a second create.
        Dim DownloadResult = Await ModServerManager.DownloadServerAsync(Inst,
            Sub(Msg)
                LabCreateState.Text = Msg
            End Sub)

        BtnCreateOk.IsEnabled = True

        ' A null result means the download failed: nothing is saved, and the panel stays open for
        ' a retry.
        If DownloadResult Is Nothing Then
            LabCreateState.Text = "下载失败，请检查网络后重试。"
            Return
        End If

        ' 保存实例
        Instances.Add(Inst)
        ModServerManager.SaveInstances(Instances)

        PanCreate.Visibility = Visibility.Collapsed
        RefreshInstances()
        SelectInstance(Inst)
        Hint($"服务器「{Name}」创建完成！点击启动即可开服。", HintType.Green, True)
    End Sub

    ' ============================================================
    '  工具
    ' ============================================================
    Private Function GetSelectedType() As String
        ' Falls back to "vanilla" when nothing is selected.
        Dim Item = TryCast(ComboType.SelectedItem, MyComboBoxItem)
        Return If(Item IsNot Nothing, CType(Item.Tag, String), "vanilla")
    End Function
End Class
End Namespace

' A small always-on-top card window that fades in at the bottom-right of the work area and passes
' user actions to ModDock. A left click calls Expand(False). A right click builds a context menu
' that calls Expand(False), Expand(True) or ExitApp. Other code replaces the status label through
' UpdateStatus.
Namespace LORVARA
Public Class DockWindow
    Private Sub DockWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' 锚定到主显示器工作区右下角
        Dim Area As Rect = SystemParameters.WorkArea
        ' Width and Height must already be set when Loaded fires, because the 14-unit gap is
        ' measured from them; for example, a 300-wide window on a 1920-wide work area gets Left =
        ' 1606.
        Left = Area.Right - Width - 14
        Top = Area.Bottom - Height - 14
        Topmost = True
        ' Starts transparent so the 300 ms fade below begins from 0.
        Opacity = 0
        ShowInTaskbar = False
        Activate()
        AniStart(AaOpacity(Me, 1, 300, 0, Nothing, False), "Dock Fade In", False)
    End Sub
    Private Sub Card_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ModDock.Expand(False)
    End Sub
    Private Sub Card_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        ShowMenu()
    End Sub

    Private Sub ShowMenu()
        Dim Menu As New ContextMenu()
        Dim ItemOpen As New MenuItem With {.Header = "打开主界面"}
        AddHandler ItemOpen.Click, Sub() ModDock.Expand(False)
        Dim ItemTouch As New MenuItem With {.Header = "触屏模式"}
        AddHandler ItemTouch.Click, Sub() ModDock.Expand(True)
        Dim ItemExit As New MenuItem With {.Header = "退出启动器"}
        AddHandler ItemExit.Click, Sub() ModDock.ExitApp()
        Menu.Items.Add(ItemOpen)
        Menu.Items.Add(ItemTouch)
        Menu.Items.Add(New Separator)
        Menu.Items.Add(ItemExit)
        Menu.IsOpen = True
    End Sub

    Public Sub UpdateStatus(Text As String)
        LabDockStatus.Text = Text
    End Sub
End Class
End Namespace

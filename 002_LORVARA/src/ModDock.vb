' Switches the launcher between its main window and one docked window, held in a module-level
' field. ShowDock creates the dock on first use, labels it, then hides the main window. Expand
' hides the dock and brings the main window back with a fade-and-zoom animation, and can also open
' a touch window. Closing the dock clears the field, so the next ShowDock builds a new one.
Namespace LORVARA
Module ModDock

    ''' <summary>
    ''' Holds at most one dock. It is Nothing before the first ShowDock and after the dock closes.
    ''' </summary>
    Private Dock As DockWindow = Nothing

    ''' <summary>
    ''' 吸附模式是否处于打开状态。
    ''' </summary>
    Public Function IsActive() As Boolean
        ' Returns False when no dock exists, rather than reading a property of Nothing.
        Return Dock IsNot Nothing AndAlso Dock.IsVisible
    End Function

    ''' <summary>
    ''' 显示吸附模式
    ''' </summary>
    Public Sub ShowDock()
        Try
            If Dock Is Nothing Then
                Dock = New DockWindow()
                ' A closed WPF window cannot be shown again. Clearing the field makes the next
                ' call create a fresh dock.
                AddHandler Dock.Closed, Sub() Dock = Nothing
            End If
            ' 更新账户状态
            Try
                Dim Status As String = "点击展开"
                ' The status becomes the text before the first "@" of the signed-in email.
                If IsLoggedIn() Then Status = GetUserEmail.Split("@"c)(0)
                Dock.UpdateStatus(Status)
            Catch
            End Try
            FrmMain.Hide()
            Dock.Show()
        Catch ex As Exception
            Logger.Error(ex, "进入吸附模式失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    ''' <summary>
    ''' 展开主界面
    ''' </summary>
    ''' <param name="OpenTouch">是否打开触屏模式</param>
    Public Sub Expand(Optional OpenTouch As Boolean = False)
        Try
            ' The dock is hidden, not closed, so a later ShowDock reuses it.
            If Dock IsNot Nothing Then Dock.Hide()
            FrmMain.Show()
            FrmMain.WindowState = WindowState.Normal
            FrmMain.Activate()
            ' Starts transparent at 86% scale so the 260 ms animation fades and zooms to full size
            ' from the center. A Window takes no transform, so the scale goes on its content.
            FrmMain.Opacity = 0
            Dim Root As UIElement = FrmMain.Content
            Root.RenderTransform = New ScaleTransform(0.86, 0.86)
            Root.RenderTransformOrigin = New Point(0.5, 0.5)
            AniStart({
                AaOpacity(FrmMain, 1, 260, 0),
                AaScaleTransform(Root, 1, 260, 0)
            }, "Dock Expand")
            If OpenTouch Then TouchWindowOpen()
        Catch ex As Exception
            Logger.Error(ex, "展开主界面失败", LogBehavior.AlertThenFeedback)
            ' Resets opacity and scale so a failed animation cannot leave the main window
            ' invisible or shrunk.
            FrmMain.Opacity = 1
            CType(FrmMain.Content, UIElement).RenderTransform = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' 打开触屏模式
    ''' </summary>
    Public Sub TouchWindowOpen()
        Try
            Dim win As New TouchWindow()
            win.Show()
        Catch ex As Exception
            Logger.Error(ex, "打开触屏模式失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    ''' <summary>
    ''' 退出启动器
    ''' </summary>
    Public Sub ExitApp()
        Try
            If Dock IsNot Nothing Then
                Dock.Close()
                Dock = Nothing
            End If
            FrmMain.EndProgram(False)
        Catch ex As Exception
            Logger.Error(ex, "退出启动器失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

End Module
End Namespace

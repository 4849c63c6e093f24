Namespace LORVARA
''' <summary>
''' 启动页的左侧：选择实例、输入离线玩家名并启动游戏。
''' </summary>
Public Class PageLaunchLeft

    Private Sub PageLaunchLeft_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' 每次显示时重新列出 versions 下的实例，再读入设置
        AniControlEnabled += 1
        ' The counter is raised around the refill and lowered in Finally, so it returns to its old
        ' value even if listing throws.
        Try
            ComboInstance.Items.Clear()
            For Each InstanceName In McInstanceList()
                ComboInstance.Items.Add(New MyComboBoxItem With {.Content = InstanceName, .Tag = InstanceName})
            Next
            ' The Bedrock entry is added after the Java instances and tagged with BedrockTag, the
            ' value IsBedrockSelected compares against.
            If BedrockGetInfo().Installed Then ComboInstance.Items.Add(New MyComboBoxItem With {.Content = BedrockDisplayName(), .Tag = BedrockTag})
        Finally
            AniControlEnabled -= 1
        End Try
        ' Settings are applied only after the list is filled, so the saved selection has items to
        ' match.
        RefreshSettings(Me)
    End Sub

    Private Sub BtnLaunch_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnLaunch.Click
        ' Bedrock launches by its own path and skips the instance and login checks below.
        If IsBedrockSelected Then
            BedrockLaunch()
            Exit Sub
        End If
        If McInstanceSelected Is Nothing Then
            Hint("请先选择一个实例", HintType.Red)
            Exit Sub
        End If
        ' A login problem shows its reason in red and moves focus to the name box.
        Dim LoginStr = McLoginAble(McLoginInput())
        If LoginStr <> "" Then
            Hint(LoginStr, HintType.Red)
            PageChangeToLogin()
            Exit Sub
        End If
        ' McLaunchStart runs the game in the background and returns at once.
        McLaunchStart(New McLaunchOptions With {.Instance = McInstanceSelected})
    End Sub

    ''' <summary>
    ''' 登录不能使用时，让用户在这里填写玩家名。
    ''' </summary>
    Public Sub PageChangeToLogin()
        TextName.Focus()
    End Sub

End Class
End Namespace

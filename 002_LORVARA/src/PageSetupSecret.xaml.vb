' Settings page for the custom Microsoft client ID and the CurseForge API key, where saving a
' value also locks its controls. Loaded, Refresh and Reset all reload the panel's settings through
' SettingService while AniControlEnabled is raised, and then reapply the custom-ID visibility and
' the lock state. Locked fields are masked and disabled until Reset clears both lock flags.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace LORVARA
Public Class PageSetupSecret
    Implements IRefreshable

    ''' <summary>
    ''' Scrolls to the top on every load, but the settings refresh runs only the first time.
    ''' </summary>
    Private Sub PageSetupSecret_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PanBack.ScrollToHome()
        ' A Static local in an instance method keeps its value per page instance, so later Loaded
        ' events skip the refresh.
        Static HasLoaded As Boolean = False
        If Not HasLoaded Then
            HasLoaded = True
            ' The counter is raised before the refresh and lowered after it, so nested callers get
            ' back the value they started with.
            AniControlEnabled += 1
            SettingService.RefreshSettings(PanMain)
            AniControlEnabled -= 1
            RefreshCustomBox()
            RefreshLock()
        End If
    End Sub

    Private Sub ComboMsMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboMsMode.SelectionChanged
        RefreshCustomBox()
    End Sub

    Private Sub RefreshCustomBox()
        ' Reads the stored setting rather than the combo box, and only the value 1 shows the
        ' custom ID box and its save button.
        Dim useCustom As Boolean = Settings.Get(Of Integer)("SecretMsUseCustom", Nothing) = 1
        TextMsId.Visibility = If(useCustom, Visibility.Visible, Visibility.Collapsed)
        BtnSaveMs.Visibility = If(useCustom, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Public Sub Refresh() Implements IRefreshable.Refresh
        AniControlEnabled += 1
        SettingService.RefreshSettings(PanMain)
        AniControlEnabled -= 1
        RefreshCustomBox()
        RefreshLock()
    End Sub

    ''' <summary>
    ''' 保存微软设置并锁定。
    ''' </summary>
    Private Sub BtnSaveMs_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnSaveMs.Click
        If Settings.Get(Of Integer)("SecretMsUseCustom", Nothing) = 1 Then
            Dim custom = TextMsId.Text.Trim
            ' Only the trimmed length is checked, so any 36-character text is accepted, while an
            ' empty field or a 32-digit ID without hyphens is rejected.
            If custom.Length <> 36 Then
                Hint("自定义 Client ID 应该是 36 位，形如 xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx", HintType.Red, True)
                Return
            End If
            Settings.Set("SecretMsClientId", custom, Nothing)
        End If
        ' Locks even when the custom mode is off, in which case no client ID is written.
        Settings.Set("SecretMsLocked", True, Nothing)
        RefreshLock()
        Hint("已保存并锁定。想改就点左下角「初始化本页设置」", HintType.Green, True)
    End Sub

    Private Sub BtnSaveCf_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnSaveCf.Click
        Dim newKey = TextCfKey.Text.Trim
        ' Checked after trimming, so a key of only spaces counts as empty.
        If newKey = "" Then
            Hint("先把 API Key 粘进来再点保存", HintType.Red, True)
            Return
        End If
        Settings.Set("SecretCurseForgeKey", newKey, Nothing)
        Settings.Set("SecretCurseForgeLocked", True, Nothing)
        RefreshLock()
        Hint("已保存并锁定。想改就点左下角「初始化本页设置」", HintType.Green, True)
    End Sub

    Private Sub RefreshLock()
        Dim msLocked As Boolean = Settings.Get(Of Boolean)("SecretMsLocked", Nothing)
        Dim cfLocked As Boolean = Settings.Get(Of Boolean)("SecretCurseForgeLocked", Nothing)
        AniControlEnabled += 1
        ComboMsMode.IsEnabled = Not msLocked
        TextMsId.IsEnabled = Not msLocked
        ' Overwrites the text box with a mask, and unlocking does not restore the saved value
        ' here.
        If msLocked Then TextMsId.Text = "********"
        TextMsId.Opacity = If(msLocked, 0.45, 1)
        BtnSaveMs.IsEnabled = Not msLocked
        BtnSaveMs.Text = If(msLocked, "已保存（锁定）", "保存")
        TextCfKey.IsEnabled = Not cfLocked
        If cfLocked Then TextCfKey.Text = "********"
        TextCfKey.Opacity = If(cfLocked, 0.45, 1)
        BtnSaveCf.IsEnabled = Not cfLocked
        BtnSaveCf.Text = If(cfLocked, "已保存（锁定）", "保存")
        AniControlEnabled -= 1
    End Sub

    ''' <summary>
    ''' 初始化本页设置：清除锁定状态。
    ''' </summary>
    Public Sub Reset()
        AniControlEnabled += 1
        Settings.Set("SecretMsLocked", False, Nothing)
        Settings.Set("SecretCurseForgeLocked", False, Nothing)
        AniControlEnabled -= 1
        SettingService.ResetSettings(PanMain)
        Refresh()
    End Sub

End Class
End Namespace

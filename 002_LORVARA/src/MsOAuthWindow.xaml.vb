' Runs a Microsoft sign-in inside an embedded WebView2 control and picks the authorization code
' out of the desktop redirect URL. If the embedded control cannot start, the user can open the
' system browser instead and paste the code back. The caller passes the authorize URL to the
' constructor, shows the window, and reads ResultCode or ErrorMessage after it closes.
Imports System.Windows
Imports MeloongCore
Imports Microsoft.Web.WebView2.Core

Namespace LORVARA
Partial Public Class MsOAuthWindow

    '''<summary>
    ''' 触屏友好的 Microsoft 登录窗口：WebView2 内嵌网页拦截回调，辅以系统浏览器 + 手动粘贴 code。
    '''</summary>
    Public ResultCode As String = ""
    Public ErrorMessage As String = ""
    Private AuthorizeUrl As String

    Public Sub New(Url As String)
        InitializeComponent()
        AuthorizeUrl = Url
    End Sub

    Private Sub OnNavStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        Dim Uri = e.Uri
        ' Every navigation is checked, but only the desktop redirect page matters. If a code is
        ' present it takes precedence over an error.
        If Uri.Contains("oauth20_desktop.srf") Then
            Dim Code = ExtractParam(Uri, "code")
            If Code <> "" Then
                ResultCode = Code : Close() : Return
            End If
            Dim Err = ExtractParam(Uri, "error")
            If Err <> "" Then
                ErrorMessage = "登录失败：" & System.Uri.UnescapeDataString(Err) : Close()
            End If
        End If
    End Sub

    Private Shared Function ExtractParam(Url As String, Name As String) As String
        Dim Idx = Url.IndexOf("?"c)
        ' If there is no query string, or the "?" is the last character, the result is an empty
        ' string, and callers treat that as not found.
        If Idx < 0 OrElse Idx >= Url.Length - 1 Then Return ""
        Dim QueryStr = Url.Substring(Idx + 1)
        For Each Part In QueryStr.Split("&"c)
            Dim EqIdx = Part.IndexOf("="c)
            ' Keys are matched exactly and case-sensitively, and the first match is returned
            ' percent-decoded. For example, "…?code=A%2BB&state=1" gives "A+B". Parts with no "="
            ' or an empty key are skipped.
            If EqIdx > 0 AndAlso Part.Substring(0, EqIdx) = Name Then Return Uri.UnescapeDataString(Part.Substring(EqIdx + 1))
        Next
        Return ""
    End Function

    Private Sub BtnOpenBrowser_Click(sender As Object, e As RoutedEventArgs) Handles BtnOpenBrowser.Click
        OpenWebsite(AuthorizeUrl)
        LabTip.Text = "已打开系统浏览器。登录完成后，请把浏览器地址栏中 oauth20_desktop.srf?code= 后面的 code 复制回来粘贴到下方：" & vbCrLf & "（若网页显示无法处理，直接复制地址栏 URL 里 code= 后的内容即可）"
        PanManualCode.Visibility = Visibility.Visible
    End Sub

    Private Sub BtnUseCode_Click(sender As Object, e As RoutedEventArgs) Handles BtnUseCode.Click
        Dim CodeInput = TxtCodeBox.Text.Trim()
        If CodeInput = "" Then Return
        ' The user may paste either a bare code or a whole URL. Text that contains "code=" but no
        ' "?" parses to empty, so the window stays open.
        If CodeInput.Contains("code=") Then CodeInput = ExtractParam(CodeInput, "code")
        If CodeInput <> "" Then
            ResultCode = CodeInput : Close()
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click
        Close()
    End Sub

    Private Async Sub MsOAuthWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not ModWebView.IsRuntimeAvailable() Then
            ErrorMessage = "未检测到 WebView2 运行时，无法打开内置登录窗口。"
            LabTip.Text = "未检测到 WebView2 运行时（Microsoft Edge WebView2）。" & vbCrLf & "你可以点击下方「改用系统浏览器」在浏览器中完成登录，然后回到 LORVARA 继续。"
            BtnOpenBrowser.Visibility = Visibility.Visible
            Return
        End If
        ' The navigation handler is attached only after the core exists and before the first
        ' Navigate, so the redirect cannot be missed.
        Dim Ok = Await ModWebView.EnsureCoreAsync(WebView, Nothing)
        If Ok AndAlso WebView.CoreWebView2 IsNot Nothing Then
            AddHandler WebView.CoreWebView2.NavigationStarting, AddressOf OnNavStarting
            ModWebView.Navigate(WebView, AuthorizeUrl)
        Else
            ErrorMessage = "WebView2 初始化失败。"
            LabTip.Text = "WebView2 初始化失败。" & vbCrLf & "你可以点击下方「改用系统浏览器」在浏览器中完成登录。"
            BtnOpenBrowser.Visibility = Visibility.Visible
        End If
    End Sub

End Class
End Namespace

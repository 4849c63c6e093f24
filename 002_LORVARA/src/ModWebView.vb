' Wraps a WPF WebView2 control with helpers that detect the runtime, initialise the control,
' navigate, load HTML and run scripts, logging failures instead of throwing. EnsureCoreAsync must
' complete first: until then CoreWebView2 is Nothing, so Navigate and ExecuteScriptAsync do
' nothing. LoadHtml instead writes the page to a temporary file for the system browser, and
' ShowRuntimeMissing relies on that fallback. Runtime detection reads the installed version
' string, where Nothing means unavailable.
Imports MeloongCore
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf

Namespace LORVARA

Friend Module ModWebView

    ''' <summary>WebView2 默认的用户数据目录（缓存）</summary>
    Public Function UserDataFolder() As String
        ' The cache folder sits beside the application executable; EnsureCoreAsync uses it when no
        ' folder is passed.
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebView2Data")
    End Function

    ''' <summary>返回已安装的 WebView2 运行时版本；为 Nothing 表示运行时未安装或不可用</summary>
    Public Function RuntimeVersion(Optional ByRef ErrorInfo As String = Nothing) As String
        Try
            ' This call throws when no runtime is installed, so the message goes to ErrorInfo and
            ' Nothing is returned.
            Return CoreWebView2Environment.GetAvailableBrowserVersionString()
        Catch ex As Exception
            ErrorInfo = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>运行时是否可用</summary>
    Public Function IsRuntimeAvailable() As Boolean
        ' The error message is discarded, and each call queries the runtime again.
        Return RuntimeVersion() IsNot Nothing
    End Function

    ''' <summary>导航到指定地址（若地址无协议，自动补全 https://）</summary>
    Public Sub Navigate(ByVal WebView As WebView2, ByVal Url As String)
        ' Before initialisation finishes there is no core, so the request is silently dropped.
        If WebView.CoreWebView2 Is Nothing Then Return
        Url = Url.Trim()
        If Url = "" Then Return
        If Not Url.StartsWith("http://") AndAlso Not Url.StartsWith("https://") AndAlso Not Url.StartsWith("file://") Then
            Url = "https://" & Url
        End If
        Try
            WebView.CoreWebView2.Navigate(Url)
        Catch ex As Exception
            Logger.Error(ex, $"WebView2 导航失败：{Url}", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    ''' <summary>直接加载一段 HTML 字符串</summary>
    Public Sub LoadHtml(ByVal WebView As WebView2, ByVal Html As String)
        Try
            If WebView.CoreWebView2 IsNot Nothing Then
                WebView.CoreWebView2.NavigateToString(Html)
            Else
                ' 没有内核时控件显示不了页面：写入临时文件，交给系统浏览器打开
                Dim HtmlPath = IO.Path.Combine(IO.Path.GetTempPath(), "LORVARA-WebView.html")
                ' Every call overwrites the same fixed file name in the temp folder.
                IO.File.WriteAllText(HtmlPath, Html)
                OpenWebsite(HtmlPath)
            End If
        Catch ex As Exception
            Logger.Error(ex, "WebView2 加载 HTML 失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    ''' <summary>在 WebView 中加载"未安装 WebView2 运行时"的友好引导页</summary>
    Public Sub ShowRuntimeMissing(ByVal WebView As WebView2, Optional ByVal Detail As String = "")
        ' Detail must not be Nothing. It is HTML-encoded and CRLF is flattened to a space.
        Dim safeDetail = Net.WebUtility.HtmlEncode(Detail).Replace(vbCrLf, " ")
        ' Doubled braces produce literal CSS braces in the interpolated string; safeDetail is the
        ' only value inserted.
        Dim html = $"<!DOCTYPE html><html lang='zh-CN'><head><meta charset='utf-8'>
<style>
body{{font-family:'Microsoft YaHei',sans-serif;background:#f5f7fa;display:flex;align-items:center;justify-content:center;height:100vh;margin:0}}
.card{{background:#fff;border-radius:12px;padding:40px 48px;box-shadow:0 4px 24px rgba(0,0,0,.08);max-width:520px;text-align:center}}
h2{{color:#343d4a;margin:0 0 12px}}p{{color:#737373;line-height:1.7;margin:8px 0}}
.detail{{font-size:12px;color:#a6a6a6;margin-top:16px}}
a{{color:#1370f3;text-decoration:none}}
</style></head><body><div class='card'>
<h2>未检测到 WebView2 运行时</h2>
<p>浏览器内核需要 Microsoft Edge WebView2 Runtime 才能运行。<br>
Windows 11 与新版 Windows 10 通常已自带；若缺失，请点击下方链接安装：</p>
<p><a href='https://developer.microsoft.com/microsoft-edge/webview2/' target='_blank'>前往微软官方下载安装 WebView2 Runtime</a></p>
<div class='detail'>{safeDetail}</div>
</div></body></html>"
        ' LoadHtml is used so that, when the core never initialised, the page still opens in the
        ' system browser.
        LoadHtml(WebView, html)
    End Sub

    ''' <summary>
    ''' 确保 WebView2 完成初始化（含创建 CoreWebView2 环境）。返回是否可用。
    ''' </summary>
    Public Async Function EnsureCoreAsync(ByVal WebView As WebView2, Optional ByVal UserDataFolderPath As String = Nothing) As Task(Of Boolean)
        Try
            ' Both Nothing and an empty string fall back to the default folder.
            If String.IsNullOrEmpty(UserDataFolderPath) Then UserDataFolderPath = UserDataFolder()
            IO.Directory.CreateDirectory(UserDataFolderPath)
            ' Passing Nothing for the browser folder selects the installed runtime; the
            ' environment must exist before it is handed to the control.
            Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, UserDataFolderPath)
            Await WebView.EnsureCoreWebView2Async(env)
            Return True
        Catch ex As Exception
            Logger.Error(ex, "WebView2 初始化失败", LogBehavior.AlertThenFeedback)
            ' The caller gets False rather than an exception.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 在当前页面上下文中执行 JavaScript，并按字符串返回结果。若执行失败，返回 Nothing。
    ''' </summary>
    Public Async Function ExecuteScriptAsync(ByVal WebView As WebView2, ByVal Script As String) As Task(Of String)
        If WebView.CoreWebView2 Is Nothing Then Return Nothing
        Try
            ' WebView2 returns the script's value as JSON text, so a string result "abc" arrives
            ' with its quotes.
            Return Await WebView.CoreWebView2.ExecuteScriptAsync(Script)
        Catch ex As Exception
            Logger.Error(ex, "WebView2 执行脚本失败", LogBehavior.AlertThenFeedback)
            Return Nothing
        End Try
    End Function

End Module

End Namespace

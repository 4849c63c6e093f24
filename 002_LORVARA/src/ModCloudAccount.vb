' Implements email and password accounts against a Supabase Auth (GoTrue) HTTP API: sign-up,
' sign-in, token refresh, user lookup, password change and sign-out. All state lives in Settings:
' the service URL and anon key, the access and refresh tokens, and the cached email. Each public
' operation first checks IsConfigured or IsLoggedIn, then builds a JSON body and sends it through
' one of three HTTP helpers. It parses the reply with JObject and decides success by which fields
' are present; whenever an access_token comes back, SaveTokens stores it. EnsureValidTokenAsync
' reads the expiry from the stored token and falls back to RefreshAsync, so callers can run it
' before authenticated requests.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports MeloongCore
Imports MeloongCore.Extensions

Namespace LORVARA

    ''' <summary>
    ''' 云端账号服务（基于 Supabase Auth）。
    ''' 通过 Supabase 的 GoTrue HTTP API 实现邮箱 + 密码的注册、登录、刷新令牌、获取用户信息。
    ''' </summary>
    Module ModCloudAccount

        ''' <summary>云端操作结果。</summary>
        Public Class CloudResult
            ''' <summary>操作是否成功。</summary>
            Public Ok As Boolean
            ''' <summary>提示信息（成功或失败的原因）。</summary>
            Public Message As String

            Public Sub New(Ok As Boolean, Message As String)
                Me.Ok = Ok
                Me.Message = Message
            End Sub
        End Class

#Region "本地状态"

        ''' <summary>是否已完成 Supabase 配置。</summary>
        Public Function IsConfigured() As Boolean
            Try
                ' Both the URL and the anon key must be non-blank after trimming. Any exception
                ' while reading or converting either setting counts as not configured rather than
                ' propagating.
                Return Not CStr(Settings.Get("CloudSupabaseUrl")).Trim() = "" _
                    AndAlso Not CStr(Settings.Get("CloudSupabaseAnonKey")).Trim() = ""
            Catch
                Return False
            End Try
        End Function

        ''' <summary>是否已登录云端账号（是否持有令牌）。</summary>
        Public Function IsLoggedIn() As Boolean
            Try
                ' Only the presence of an access token is tested here, not its expiry;
                ' EnsureValidTokenAsync is the call that looks at expiry.
                Return Not CStr(Settings.Get("CloudAccessToken")) = ""
            Catch
                Return False
            End Try
        End Function

        ''' <summary>获取已登录账号的邮箱（未登录时返回空串）。</summary>
        Public Function GetUserEmail() As String
            Try
                ' Returns the stored value as is, and an empty string if reading it throws.
                Return CStr(Settings.Get("CloudUserEmail"))
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>通用前置检查：未登录时给出友好提示。</summary>
        Public Function RequireLogin(ContextName As String) As Boolean
            ' Always returns False after showing the hints, so a caller can write "If Not
            ' RequireLogin(...) Then Return".
            If IsLoggedIn() Then Return True
            ModMain.Hint($"「{ContextName}」需要登录云端账号后才能使用。", ModMain.HintType.Red, True)
            ModMain.Hint("请前往 更多 → 云端账号 登录（在官网注册）。", ModMain.HintType.Blue, True)
            Return False
        End Function

        ''' <summary>通用前置检查：未配置 Supabase 时给出友好提示。</summary>
        Public Function RequireConfigured() As Boolean
            ' Shows a red hint and returns False when IsConfigured fails, mirroring RequireLogin
            ' for callers that exit early.
            If IsConfigured() Then Return True
            ModMain.Hint("尚未配置 Supabase 服务（更多 → 云端账号 → 服务配置）。", ModMain.HintType.Red, True)
            Return False
        End Function

        ''' <summary>拼接 Supabase 端点 URL。</summary>
        Private Function GetUrl(Suffix As String) As String
            ' Trailing slashes are stripped before joining, so a base of "Base/" or "Base" with
            ' suffix "auth/v1/user" both give "Base/auth/v1/user" with a single slash.
            Dim Base = CStr(Settings.Get("CloudSupabaseUrl")).Trim().TrimEnd("/"c)
            Return Base & "/" & Suffix
        End Function

        ''' <summary>获取 Supabase 公钥。</summary>
        Private Function GetAnonKey() As String
            Return CStr(Settings.Get("CloudSupabaseAnonKey")).Trim()
        End Function

        ''' <summary>保存令牌与邮箱。</summary>
        Private Sub SaveTokens(Json As JObject, Email As String)
            Try
                ' Both tokens are overwritten from the response. An empty Email leaves the
                ' previously stored email untouched, which RefreshAsync relies on when it passes
                ' the cached email back in.
                Settings.Set("CloudAccessToken", CType(Json("access_token"), String))
                Settings.Set("CloudRefreshToken", CType(Json("refresh_token"), String))
                If Not Email = "" Then Settings.Set("CloudUserEmail", Email)
            Catch ex As Exception
                Logger.Error(ex, "保存云端令牌失败", LogBehavior.AlertThenFeedback)
            End Try
        End Sub

#End Region

#Region "HTTP"

        ''' <summary>GET 请求（带 apikey + Bearer token）。</summary>
        Private Async Function GetAsync(Url As String, AccessToken As String) As Task(Of String)
            ' Each helper builds its own HttpClient with a 20-second timeout. The apikey header is
            ' always sent; Bearer is added only for a non-empty token, and a Nothing token
            ' compares equal to "" in VB, so it skips the header. The HTTP status is not
            ' inspected: the body is returned as is, and callers judge success from its JSON
            ' fields.
            Using Client As New HttpClient()
                Client.Timeout = TimeSpan.FromSeconds(20)
                Client.DefaultRequestHeaders.Add("apikey", GetAnonKey())
                If Not AccessToken = "" Then Client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
                Dim Rep = Await Client.GetAsync(Url)
                Return Await Rep.Content.ReadAsStringAsync()
            End Using
        End Function

        ''' <summary>POST 请求（JSON body）。返回响应文本。</summary>
        Private Async Function PostAsync(Url As String, Body As String, AccessToken As String) As Task(Of String)
            Using Client As New HttpClient()
                Client.Timeout = TimeSpan.FromSeconds(20)
                ' The body is sent as UTF-8 JSON; callers pass JObject.ToString() or a literal
                ' such as "{}".
                Dim Content As New StringContent(Body, Encoding.UTF8, "application/json")
                Client.DefaultRequestHeaders.Add("apikey", GetAnonKey())
                If Not AccessToken = "" Then Client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
                Dim Rep = Await Client.PostAsync(Url, Content)
                Return Await Rep.Content.ReadAsStringAsync()
            End Using
        End Function

        ''' <summary>PUT 请求（JSON body，用于 Supabase 用户信息更新）。返回响应文本。</summary>
        Private Async Function PutAsync(Url As String, Body As String, AccessToken As String) As Task(Of String)
            Using Client As New HttpClient()
                Client.Timeout = TimeSpan.FromSeconds(20)
                Dim Content As New StringContent(Body, Encoding.UTF8, "application/json")
                Client.DefaultRequestHeaders.Add("apikey", GetAnonKey())
                If Not AccessToken = "" Then Client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
                ' PUT goes through SendAsync with an explicit request message so the same default
                ' headers set on the client still apply.
                Dim Req As New HttpRequestMessage(HttpMethod.Put, Url) With {.Content = Content}
                Dim Rep = Await Client.SendAsync(Req)
                Return Await Rep.Content.ReadAsStringAsync()
            End Using
        End Function

#End Region

#Region "账号操作"

        ''' <summary>注册（邮箱 + 密码）。成功后自动登录。</summary>
        Public Async Function SignUpAsync(Email As String, Password As String) As Task(Of CloudResult)
            If Not IsConfigured() Then Return New CloudResult(False, "Supabase 未配置。")
            Try
                Dim Payload As New JObject
                Payload("email") = Email.Trim()
                Payload("password") = Password
                ' Nothing is passed as the token, so no Authorization header is sent; the apikey
                ' header alone identifies the project.
                Dim Json = Await PostAsync(GetUrl("auth/v1/signup"), Payload.ToString(), Nothing)
                Dim Data = JObject.Parse(Json)
                ' An access_token means the account was confirmed at once and a session started,
                ' so tokens are saved. Otherwise an error field means rejection, and a user object
                ' without tokens means email confirmation is still pending.
                If Not Data("access_token") Is Nothing Then
                    SaveTokens(Data, Email)
                    Return New CloudResult(True, "注册成功！")
                End If
                If Not Data("error") Is Nothing Then Return New CloudResult(False, CType(Data("error_description"), String))
                If Not Data("user") Is Nothing Then Return New CloudResult(True, "注册成功！请前往邮箱完成验证后再登录。")
                Return New CloudResult(False, "注册失败，请稍后重试。")
            Catch ex As Exception
                Logger.Error(ex, "云端注册失败", LogBehavior.AlertThenFeedback)
                Return New CloudResult(False, "注册失败：" + ex.Message)
            End Try
        End Function

        ''' <summary>登录（邮箱 + 密码）。</summary>
        Public Async Function SignInAsync(Email As String, Password As String) As Task(Of CloudResult)
            If Not IsConfigured() Then Return New CloudResult(False, "Supabase 未配置。")
            Try
                Dim Payload As New JObject
                Payload("email") = Email.Trim()
                Payload("password") = Password
                ' The grant_type=password query selects email and password login on the token
                ' endpoint.
                Dim Json = Await PostAsync(GetUrl("auth/v1/token?grant_type=password"), Payload.ToString(), Nothing)
                Dim Data = JObject.Parse(Json)
                If Not Data("access_token") Is Nothing Then
                    SaveTokens(Data, Email)
                    Return New CloudResult(True, "登录成功！欢迎回来，" + GetUserEmail() + "。")
                End If
                ' A missing error_description converts to Nothing, which VB treats as equal to "",
                ' so the generic wrong-credentials text is used instead.
                Dim ErrorText = CType(Data("error_description"), String)
                If ErrorText = "" Then ErrorText = "邮箱或密码错误，请重试。"
                Return New CloudResult(False, ErrorText)
            Catch ex As Exception
                Logger.Error(ex, "云端登录失败", LogBehavior.AlertThenFeedback)
                Return New CloudResult(False, "登录失败：" + ex.Message)
            End Try
        End Function

        ''' <summary>刷新访问令牌。成功返回 True。</summary>
        Public Async Function RefreshAsync() As Task(Of Boolean)
            Dim RefreshToken = ""
            Try
                ' A read failure leaves RefreshToken as "", which returns False below without any
                ' network call.
                RefreshToken = CType(Settings.Get("CloudRefreshToken"), String)
            Catch
            End Try
            If RefreshToken = "" Then Return False
            Try
                Dim Payload As New JObject
                Payload("refresh_token") = RefreshToken
                Dim Json = Await PostAsync(GetUrl("auth/v1/token?grant_type=refresh_token"), Payload.ToString(), Nothing)
                Dim Data = JObject.Parse(Json)
                If Not Data("access_token") Is Nothing Then
                    ' The cached email is passed back in so SaveTokens rewrites the same value
                    ' instead of clearing it.
                    SaveTokens(Data, GetUserEmail())
                    Return True
                End If
            Catch ex As Exception
                Logger.Error(ex, "刷新云端会话失败", LogBehavior.AlertThenFeedback)
            End Try
            ' Reached when the response has no access_token or when the request or parse threw;
            ' the stored tokens stay unchanged in both cases.
            Return False
        End Function

        ''' <summary>检查访问令牌是否仍有效（提前 5 分钟刷新），如即将过期自动执行刷新。返回 True 表示令牌有效（或已成功刷新）。</summary>
        Public Async Function EnsureValidTokenAsync() As Task(Of Boolean)
            Dim AccessToken = ""
            Try
                AccessToken = CType(Settings.Get("CloudAccessToken"), String)
            Catch
            End Try
            If AccessToken = "" Then Return False
            Try
                ' 解码 JWT payload 检查过期时间（无签名校验，只判断是否即将过期）
                Dim Parts = AccessToken.Split("."c)
                If Parts.Length >= 2 Then
                    ' Maps the base64url alphabet back to standard Base64 so
                    ' Convert.FromBase64String accepts it.
                    Dim Payload = Parts(1).Replace("-", "+").Replace("_", "/")
                    ' 补齐 Base64 padding
                    While Payload.Length Mod 4 <> 0
                        Payload += "="
                    End While
                    Dim Exp As Long = 0
                    Try
                        Dim Json As JObject = CType(Encoding.UTF8.GetString(Convert.FromBase64String(Payload)).DeserializeJson(), JObject)
                        ' exp is seconds since the Unix epoch. Any decode or conversion failure
                        ' leaves Exp at 0, which forces a refresh below.
                        Exp = CLng(CType(Json("exp"), String))
                    Catch
                    End Try
                    ' 令牌有效期还剩 5 分钟以上则视为有效
                    If Exp > 0 AndAlso (Exp - GetUnixTimestampUtc()) > 300 Then Return True
                End If
            Catch
            End Try
            ' Reached when the token is malformed, has no exp, or expires within 300 seconds. For
            ' example, exp = now + 200 leads here, while exp = now + 600 returns True above.
            Return Await RefreshAsync()
        End Function

        ''' <summary>获取当前用户信息。</summary>
        Public Async Function GetUserAsync() As Task(Of CloudResult)
            ' A stored token is not refreshed first; an expired one produces the "login expired"
            ' result below.
            If Not IsLoggedIn() Then Return New CloudResult(False, "未登录。")
            Try
                Dim AccessToken = CType(Settings.Get("CloudAccessToken"), String)
                Dim Json = Await GetAsync(GetUrl("auth/v1/user"), AccessToken)
                Dim Data = JObject.Parse(Json)
                ' The presence of id marks a valid user object. The email from the server replaces
                ' the cached one when it is non-empty.
                If Not Data("id") Is Nothing Then
                    Dim Email = CType(Data("email"), String)
                    If Not Email = "" Then Settings.Set("CloudUserEmail", Email)
                    Return New CloudResult(True, "已登录：" + Email)
                End If
                Return New CloudResult(False, "登录已失效，请重新登录。")
            Catch ex As Exception
                Logger.Error(ex, "获取云端用户失败", LogBehavior.AlertThenFeedback)
                Return New CloudResult(False, "获取用户信息失败：" + ex.Message)
            End Try
        End Function

#End Region

#Region "修改密码"

        ''' <summary>修改密码（需先登录）。</summary>
        Public Async Function ChangePasswordAsync(NewPassword As String) As Task(Of CloudResult)
            If Not IsLoggedIn() Then Return New CloudResult(False, "请先登录云端账号。")
            ' Rejects Nothing or anything shorter than 6 characters before any network call;
            ' "abc12" (5) fails, "abc123" (6) passes.
            If NewPassword Is Nothing OrElse NewPassword.Length < 6 Then Return New CloudResult(False, "新密码至少 6 位。")
            Try
                Dim AccessToken = CType(Settings.Get("CloudAccessToken"), String)
                Dim Body As New JObject
                Body("password") = NewPassword
                Dim Json = Await PutAsync(GetUrl("auth/v1/user"), Body.ToString(), AccessToken)
                Dim Data = JObject.Parse(Json)
                ' The endpoint returns the updated user on success, so an email field marks
                ' success; otherwise error_description is reported if error is present.
                If Not Data("email") Is Nothing Then Return New CloudResult(True, "密码修改成功，下次登录请使用新密码。")
                If Not Data("error") Is Nothing Then Return New CloudResult(False, CType(Data("error_description"), String))
                Return New CloudResult(False, "密码修改失败，请稍后重试。")
            Catch ex As Exception
                Logger.Error(ex, "云端改密失败", LogBehavior.AlertThenFeedback)
                Return New CloudResult(False, "改密失败：" + ex.Message)
            End Try
        End Function

#End Region

        ''' <summary>注销：清空本地保存的令牌与邮箱。</summary>
        Public Async Function SignOut() As Task
            Try
                ' 尝试通知服务端注销（静默，不影响客户端清理）
                Dim AccessToken = CType(Settings.Get("CloudAccessToken"), String)
                ' The server-side logout is attempted only when a token exists, and any failure is
                ' swallowed.
                If Not AccessToken = "" Then
                    Try
                        Await PostAsync(GetUrl("auth/v1/logout"), "{}", AccessToken)
                    Catch
                    End Try
                End If
            Catch
            End Try
            ' The local settings are cleared even if reading the token or the logout request
            ' failed, so IsLoggedIn returns False afterwards.
            Settings.Set("CloudAccessToken", "")
            Settings.Set("CloudRefreshToken", "")
            Settings.Set("CloudUserEmail", "")
        End Function

    End Module

End Namespace

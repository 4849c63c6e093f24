Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

Namespace LORVARA
''' <summary>
''' 远程联机（Sunshine + cpolar）模块。
''' </summary>
Module ModRemotePlay

    ' #############################
    ' # 一、常量定义
    ' #############################

    Public Const StreamPort As Integer = 47989
    ''' <summary>
    ''' The stream port above and this web port are public constants that the shown code never
    ''' reads.
    ''' </summary>
    Public Const WebPort As Integer = 47990

    ''' <summary>
    ''' Rebuilt from the process's Program Files folder on every call, so IsSunshineInstalled,
    ''' GetSunshineVersion and StartSunshine all look at this one fixed install location.
    ''' </summary>
    Private Function SunshineDir() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Sunshine")
    End Function

    Private Function SunshineExe() As String
        Return Path.Combine(SunshineDir, "sunshine.exe")
    End Function

    ' #############################
    ' # 二、环境检测
    ' #############################

    ''' <summary>
    ''' 获取本机局域网 IPv4 地址。优先返回非回环、非 Link-Local 的 IPv4。
    ''' </summary>
    Public Function GetLocalIpv4() As String
        ' Returns the first matching address in the order the OS lists interfaces, not a ranked
        ' choice: each interface must be Up and neither loopback nor tunnel, and the address must
        ' be IPv4 outside 169.254.
        Try
            For Each netIf In NetworkInterface.GetAllNetworkInterfaces()
                If netIf.OperationalStatus <> OperationalStatus.Up Then Continue For
                If netIf.NetworkInterfaceType = NetworkInterfaceType.Loopback OrElse netIf.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For
                For Each addr As UnicastIPAddressInformation In netIf.GetIPProperties().UnicastAddresses
                    If addr.Address.AddressFamily = AddressFamily.InterNetwork Then
                        Dim ip = addr.Address.ToString()
                        If Not ip.StartsWith("169.254") Then Return ip
                    End If
                Next
            Next
        Catch
        End Try
        ' Reached both when no interface matches and when enumeration throws, so callers always
        ' get a usable address string.
        Return "127.0.0.1"
    End Function

    ''' <summary>
    ''' 通过 netsh 查询当前 Windows 热点 SSID。
    ''' </summary>
    Public Function GetHotspotSsid() As String
        Try
            ' Output is decoded with the OEM code page in StartProcessAndGetOutput, which lets the
            ' Chinese label below match on a Chinese system.
            Dim output = StartProcessAndGetOutput("netsh", "wlan show hostednetwork", 5000, False)
            ' Splitting on both CR and LF with empty entries removed yields each text line once,
            ' without blank gaps between them.
            Dim lines = output.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            For Each line In lines
                If line.Contains("SSID 名称") OrElse line.Contains("SSID name") Then
                    ' Keeps everything after the first colon, trimmed; for example "    SSID name
                    ' : LanRoom" gives "LanRoom".
                    Return line.Substring(line.IndexOf(":") + 1).Trim
                End If
            Next
        Catch
        End Try
        ' Returned when no SSID line exists, netsh fails or it times out, so an empty string means
        ' no hotspot was found.
        Return ""
    End Function

    ''' <summary>
    ''' 检测 Sunshine 是否已安装。
    ''' </summary>
    Public Function IsSunshineInstalled() As Boolean
        Try
            ' Only checks that the executable file exists at the fixed path; it does not check the
            ' service.
            Return File.Exists(SunshineExe)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 检测 Sunshine 进程是否正在运行。
    ''' </summary>
    Public Function IsSunshineRunning() As Boolean
        Try
            ' Any process named sunshine counts, whether the service or the copy started directly
            ' by StartSunshine.
            Return Process.GetProcessesByName("sunshine").Length > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 获取 Sunshine 版本号。
    ''' </summary>
    Public Function GetSunshineVersion() As String
        Try
            If Not IsSunshineInstalled() Then Return ""
            Return FileVersionInfo.GetVersionInfo(SunshineExe).FileVersion
        Catch
            Return ""
        End Try
    End Function

    ' #############################
    ' # 三、Sunshine 服务管理
    ' #############################

    ''' <summary>
    ''' 启动 Sunshine 服务。会尝试通过 SC 或直接运行 sunshine.exe。
    ''' </summary>
    Public Function StartSunshine() As Boolean
        Try
            ' Returning early here prevents a second instance from being launched over one that is
            ' already running.
            If IsSunshineRunning() Then Return True
            If Not IsSunshineInstalled() Then Return False

            ' 先尝试通过 SC 启动 Sunshine 服务。
            StartProcessAndGetOutput("sc", "start SunshineService", 5000, False)
            ' The sc output is ignored; success is judged only by whether a sunshine process shows
            ' up within this 1.5-second wait.
            Threading.Thread.Sleep(1500)
            If IsSunshineRunning() Then Return True

            ' 若 SC 未成功，则尝试直接以普通用户运行 sunshine.exe。
            Dim psi As New ProcessStartInfo With {
                .FileName = SunshineExe,
                .UseShellExecute = True,
                .WorkingDirectory = SunshineDir
            }
            ' The returned Process is not kept, so StopSunshine later finds this instance by name
            ' rather than through a handle.
            Process.Start(psi)
            Threading.Thread.Sleep(1500)
            ' A start that takes longer than 1.5 seconds reports False here even if the process
            ' appears afterwards.
            Return IsSunshineRunning()
        Catch ex As Exception
            Logger.Error(ex, "启动 Sunshine 失败", LogBehavior.AlertThenFeedback)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 停止 Sunshine 服务。
    ''' </summary>
    Public Sub StopSunshine()
        Try
            ' The service is stopped first, then every remaining sunshine process is killed, which
            ' also covers a copy started directly by StartSunshine; a failed kill on one process
            ' does not stop the others.
            StartProcessAndGetOutput("sc", "stop SunshineService", 5000, False)

            For Each proc In Process.GetProcessesByName("sunshine")
                Try
                    proc.Kill()
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ' #############################
    ' # 四、cpolar 隧道管理
    ' #############################

    Private CpolarProcess As Process = Nothing

    ''' <summary>
    ''' 获取 cpolar 的路径。请先在官网注册、联网授权，本函数只负责定位 cpolar.exe。
    ''' </summary>
    Public Function GetCpolarPath() As String
        ' Tried in order, and the first hit wins: the bare name is searched through PATH, then the
        ' per-user AppData folder, then the fixed drive path.
        Dim paths As New List(Of String) From {
            "cpolar.exe",
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "cpolar", "cpolar.exe"),
            "C:\cpolar\cpolar.exe"
        }

        For Each candidatePath In paths
            Try
                ' Rooted candidates are checked directly; the bare file name is resolved against
                ' each PATH entry instead.
                If Path.IsPathRooted(candidatePath) Then
                    If File.Exists(candidatePath) Then Return candidatePath
                Else
                    Dim fullPath = GetFullPathFromPath(candidatePath)
                    If fullPath IsNot Nothing Then Return fullPath
                End If
            Catch
            End Try
        Next

        ' Nothing tells StartCpolarTunnel that the program is missing, and it then returns its
        ' not-found message.
        Return Nothing
    End Function

    Private Function GetFullPathFromPath(FileName As String) As String
        Try
            ' If PATH is unset, the Split below throws, and the Catch turns that into a Nothing
            ' result.
            Dim envPath = Environment.GetEnvironmentVariable("PATH")
            For Each dir As String In envPath.Split(";"c)
                ' Empty segments come from doubled or trailing semicolons and are skipped.
                If dir = "" Then Continue For
                Dim fullPath = Path.Combine(dir, FileName)
                If File.Exists(fullPath) Then Return fullPath
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 检测 cpolar 隧道是否正在运行。
    ''' </summary>
    Public Function IsCpolarTunnelRunning() As Boolean
        Try
            ' Only the process held in CpolarProcess is tracked; a cpolar started outside this
            ' module is not seen.
            Return CpolarProcess IsNot Nothing AndAlso Not CpolarProcess.HasExited
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 启动 cpolar 隧道。
    ''' </summary>
    Public Function StartCpolarTunnel(Port As Integer, Region As String) As (Success As Boolean, Address As String, Message As String)
        Try
            Dim cpolarPath = GetCpolarPath()
            If cpolarPath Is Nothing Then
                Return (False, "", "未找到 cpolar。请先从 https://www.cpolar.com 下载并登录（cpolar authtoken 你的令牌），或安装到默认位置。")
            End If

            ' Any earlier tunnel is killed first so the module field holds just one process and
            ' the old one is not orphaned when the field is overwritten.
            StopCpolarTunnel()

            ' 仅保留区域名中的字母、数字、下划线与连字符，避免拼入额外参数。
            Dim safeRegion = New String(If(Region, "").Where(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "-"c).ToArray())
            ' With region "cn" and port 47989, the arguments are "tcp -region=cn 47989".
            Dim arguments = $"tcp -region={safeRegion} {Port}"
            Dim psi As New ProcessStartInfo With {
                .FileName = cpolarPath,
                .Arguments = arguments,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }

            ' The process is stored in the module field before it starts, so StopCpolarTunnel can
            ' kill it on any later failure path.
            CpolarProcess = New Process With {.StartInfo = psi}
            CpolarProcess.Start()

            Dim address As String = ""
            Dim attempts = 0
            ' 行在后台读，每次只取已读完的行，cpolar 一直不输出时也在 15 秒后结束等待
            Dim pendingLine As Task(Of String) = Nothing
            ' At most 30 polls of 500 ms, about 15 seconds; the loop ends sooner if cpolar exits
            ' or an address is found.
            While attempts < 30 AndAlso Not CpolarProcess.HasExited
                Threading.Thread.Sleep(500)
                attempts += 1
                Dim line As String = ""
                While True
                    ' An unfinished read is carried over to the next poll instead of a new one
                    ' being started, so only one ReadLineAsync is outstanding on the reader at a
                    ' time.
                    If pendingLine Is Nothing Then pendingLine = CpolarProcess.StandardOutput.ReadLineAsync()
                    ' An unfinished read waits for the next poll; a completed read with Nothing
                    ' means the output stream has ended.
                    If Not pendingLine.IsCompleted OrElse pendingLine.Result Is Nothing Then Exit While
                    line = pendingLine.Result
                    pendingLine = Nothing
                    If line.Contains("Address") AndAlso line.Contains("cpolar") Then
                        address = line.Substring(line.IndexOf(":") + 1).Trim
                        Exit While
                    End If
                End While
                ' The inner loop exits only the line scan, so this check also stops the outer
                ' polling once an address is known.
                If address <> "" Then Exit While
            End While

            If address <> "" Then
                Return (True, address, "隧道已建立。")
            Else
                ' On timeout or an early exit, the process is killed so a tunnel that never
                ' reported an address does not keep running.
                StopCpolarTunnel()
                Return (False, "", "隧道建立失败（可能需要先登录 cpolar 账号，或区域不可用）。")
            End If
        Catch ex As Exception
            Logger.Error(ex, "启动 cpolar 隧道失败", LogBehavior.AlertThenFeedback)
            Return (False, "", "启动 cpolar 失败：" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 停止 cpolar 隧道。
    ''' </summary>
    Public Sub StopCpolarTunnel()
        Try
            If CpolarProcess IsNot Nothing Then
                ' Kills only a live process, then disposes it and clears the field so
                ' IsCpolarTunnelRunning reports False; all errors here are swallowed.
                If Not CpolarProcess.HasExited Then CpolarProcess.Kill()
                CpolarProcess.Dispose()
                CpolarProcess = Nothing
            End If
        Catch
        End Try
    End Sub

    ' #############################
    ' # 五、辅助函数
    ' #############################

    Private Function StartProcessAndGetOutput(FileName As String, Arguments As String, TimeoutMs As Integer, PrintLog As Boolean) As String
        Try
            ' netsh、sc 等控制台程序按 OEM 代码页输出（中文系统为 936）
            Dim oemEncoding = If(CodePagesEncodingProvider.Instance.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage), Encoding.UTF8)
            Dim psi As New ProcessStartInfo With {
                .FileName = FileName,
                .Arguments = Arguments,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .StandardOutputEncoding = oemEncoding,
                .StandardErrorEncoding = oemEncoding
            }
            Using proc As New Process With {.StartInfo = psi}
                If Not proc.Start() Then Return ""
                ' Both streams are drained asynchronously before waiting, so a child that fills a
                ' pipe buffer cannot block WaitForExit.
                Dim outputTask = proc.StandardOutput.ReadToEndAsync()
                Dim errorTask = proc.StandardError.ReadToEndAsync()
                ' On timeout the child is killed and "" is returned, the same result as empty
                ' output or a start failure, so callers cannot tell these cases apart.
                If Not proc.WaitForExit(TimeoutMs) Then
                    Try : proc.Kill() : Catch : End Try
                    Return ""
                End If
                ' Standard output comes first and standard error is appended after it, and callers
                ' search the combined text.
                Dim output = outputTask.Result & errorTask.Result
                If PrintLog AndAlso output <> "" Then Logger.Trace(output)
                Return output
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 检测并安装 Sunshine。
    ''' </summary>
    Public Async Function InstallSunshineAsync(Progress As Action(Of String)) As Task(Of Boolean)
        Try
            Progress?.Invoke("正在获取 Sunshine 最新版本信息……")
            ' 获取 GitHub Releases 最新版本，带缓存。
            Const releaseApi As String = "https://api.github.com/repos/LizardByte/Sunshine/releases/latest"
            Dim json As JObject = Nothing
            Dim CacheKey As String = "SunshineCacheJson"
            Dim CacheTimeKey As String = "SunshineCacheTime"
            ' The release data is cached in Settings together with a Unix-seconds timestamp, to
            ' limit calls to the release API.
            Dim CacheTime As Long = CLng(CStr(Settings.Get(CacheTimeKey)))
            Dim CacheJson As String = Settings.Get(CacheKey)
            ' The cache is used only while it is under 1800 seconds old; for example, a value
            ' stored at 1000 is reused at 2500 (a 1500-second age) but refetched at 2900.
            If Not String.IsNullOrEmpty(CacheJson) AndAlso CacheTime > 0 AndAlso GetUnixTimestampUtc() - CacheTime < 1800 Then
                json = CacheJson.DeserializeJson
                Progress?.Invoke("使用缓存的 Sunshine 版本信息……")
            Else
                ' The blocking request runs on a pool thread; its result and the current time then
                ' replace the cache.
                json = Await Task.Run(Function() NetRequestByClient(releaseApi).DeserializeJson)
                Settings.Set(CacheKey, json.ToString(Newtonsoft.Json.Formatting.None))
                Settings.Set(CacheTimeKey, GetUnixTimestampUtc)
            End If

            ' 选取 Windows amd64 安装包。
            Dim releaseTag As String = json("tag_name")
            Logger.Info("Sunshine " & releaseTag & " 资产：" & String.Join(", ", CType(json("assets"), JArray).Select(Function(a) CStr(a("name"))).ToArray()))
            Dim downloadUrl As String = Nothing
            ' An .exe whose name has "windows" and "amd64" or "x64" wins at once; otherwise the
            ' first "installer" name is the fallback, then the first "windows" name. For example,
            ' with "sunshine-windows-installer.exe" followed by "sunshine-windows-amd64.exe", the
            ' second replaces the first.
            For Each asset As JObject In CType(json("assets"), JArray)
                Dim assetName = CStr(asset("name"))
                Dim nameLower = assetName.ToLower()
                If Not nameLower.EndsWith(".exe") Then Continue For
                If nameLower.Contains("portable") OrElse nameLower.Contains("uninstaller") Then Continue For
                If nameLower.Contains("windows") AndAlso (nameLower.Contains("amd64") OrElse nameLower.Contains("x64")) Then
                    downloadUrl = CStr(asset("browser_download_url"))
                    Exit For
                End If
                If downloadUrl Is Nothing AndAlso nameLower.Contains("installer") Then downloadUrl = CStr(asset("browser_download_url"))
                If downloadUrl Is Nothing AndAlso nameLower.Contains("windows") Then downloadUrl = CStr(asset("browser_download_url"))
            Next
            If downloadUrl Is Nothing Then Throw New Exception("未在 Sunshine 发布页找到安装包。")
            Dim downloadUri As Uri = Nothing
            ' Only an absolute https address is accepted before anything is downloaded.
            If Not Uri.TryCreate(downloadUrl, UriKind.Absolute, downloadUri) OrElse downloadUri.Scheme <> Uri.UriSchemeHttps Then
                Throw New Exception("Sunshine 安装包地址无效。")
            End If

            Progress?.Invoke("正在下载 Sunshine " & releaseTag & " 安装包……")
            ' A fresh random folder plus FileMode.CreateNew means the download never overwrites an
            ' existing file.
            Dim installerDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Directory.CreateDirectory(installerDir)
            Dim installerPath As String = Path.Combine(installerDir, "sunshine_installer.exe")
            Using client = New Net.Http.HttpClient()
                ' A long timeout lets a large installer finish downloading on a slow link.
                client.Timeout = TimeSpan.FromMinutes(10)
                Using resp = Await client.GetAsync(downloadUri)
                    resp.EnsureSuccessStatusCode()
                    Using stream = Await resp.Content.ReadAsStreamAsync()
                        Using fs = New FileStream(installerPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                            Await stream.CopyToAsync(fs)
                        End Using
                    End Using
                End Using
            End Using

            Progress?.Invoke("正在安装 Sunshine（如弹出管理员授权请点击允许）……")
            ' "runas" asks for elevation; if the prompt is declined, Process.Start throws and the
            ' Catch returns False.
            Dim psi As New ProcessStartInfo() With {
                .FileName = installerPath,
                .Arguments = "/S",
                .Verb = "runas",
                .UseShellExecute = True
            }
            Dim proc = Process.Start(psi)
            ' Waits up to five minutes; the exit code is not checked, and success is judged
            ' afterwards only by whether the executable exists.
            If proc IsNot Nothing Then proc.WaitForExit(300000)
            ' Cleanup is best effort, and a file that is still locked is left behind without
            ' failing the install.
            Try : File.Delete(installerPath) : Directory.Delete(installerDir) : Catch : End Try
            Progress?.Invoke("安装完成。")
            Return IsSunshineInstalled()
        Catch ex As Exception
            Logger.Error(ex, "安装 Sunshine 失败", LogBehavior.AlertThenFeedback)
            Progress?.Invoke("安装失败：" & ex.Message)
            Return False
        End Try
    End Function

End Module
End Namespace

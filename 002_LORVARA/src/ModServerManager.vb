' Manages locally hosted game server instances: it keeps their settings in one JSON file,
' downloads a server jar for each, writes its startup config files and runs at most one server
' process at a time. LoadInstances and SaveInstances share one lock around that file. StartServer
' calls AutoConfigure, launches Java with arguments from GetRecommendedJavaArgs, and relays each
' output line through the LogLineReceived event. SendCommand, StopServer and KillServer act on the
' process fields StartServer sets, and DownloadServerAsync places server.jar where StartServer
' expects it.
Imports System.IO
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

Namespace LORVARA
Module ModServerManager

    ' ============ 数据类 ============

    Public Class ServerInstance
        ''' <summary>
        ''' Generated by NewId and stored under the "id" key.
        ''' </summary>
        Public Id As String = ""
        Public Name As String = "我的服务器"
        ''' <summary>
        ''' Working directory of the server process; when empty, AutoConfigure writes nothing.
        ''' </summary>
        Public Folder As String = ""
        ''' <summary>
        ''' Only "paper" is checked for; any other value takes the vanilla manifest and download
        ''' path.
        ''' </summary>
        Public ServerType As String = "vanilla" ' vanilla / paper
        Public McVersion As String = "1.20.1"
        Public Port As Integer = 25565
        ''' <summary>
        ''' Becomes the -Xmx value when the server is started.
        ''' </summary>
        Public MemoryMb As Integer = 2048
        Public Motd As String = "A Minecraft Server"
        ''' <summary>
        ''' Empty or whitespace means "java" is resolved from the system path when starting.
        ''' </summary>
        Public JavaPath As String = ""
        Public AutoConfig As Boolean = True
    End Class

    ' ============ 实例 CRUD ============

    Private ReadOnly Lock As New Object

    ''' <summary>
    ''' The trailing backslash lets ServersFile append the file name by plain concatenation.
    ''' </summary>
    Private Function ServersDir() As String
        Return Paths.AppDataThenName & "Servers\"
    End Function

    Private Function ServersFile() As String
        Return ServersDir() & "instances.json"
    End Function

    ''' <summary>
    ''' Any exception, such as a malformed file or an entry whose value cannot be converted,
    ''' discards the whole list, and an empty list is returned after logging; a missing file also
    ''' gives an empty list, without logging.
    ''' </summary>
    Public Function LoadInstances() As List(Of ServerInstance)
        Try
            SyncLock Lock
                If Not File.Exists(ServersFile()) Then Return New List(Of ServerInstance)
                Dim Arr = JArray.Parse(File.ReadAllText(ServersFile()))
                Dim Result As New List(Of ServerInstance)
                For Each Item As JObject In Arr
                    ' The short JSON keys must match those written by SaveInstances one for one,
                    ' or the fields will not round-trip.
                    Dim inst As New ServerInstance With {
                        .Id = Item("id"),
                        .Name = Item("name"),
                        .Folder = Item("folder"),
                        .ServerType = Item("type"),
                        .McVersion = Item("mc"),
                        .Port = Item("port"),
                        .MemoryMb = Item("mem"),
                        .Motd = Item("motd"),
                        .JavaPath = Item("java"),
                        .AutoConfig = Item("auto")
                    }
                    Result.Add(inst)
                Next
                Return Result
            End SyncLock
        Catch ex As Exception
            Logger.Error(ex, "加载服务器实例失败", LogBehavior.AlertThenFeedback)
            Return New List(Of ServerInstance)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole file with the given list, so callers must pass every instance they want
    ''' kept. It takes the same lock as LoadInstances, so the two calls are never inside that file
    ''' section at the same time.
    ''' </summary>
    Public Sub SaveInstances(Instances As List(Of ServerInstance))
        Try
            SyncLock Lock
                ' Creates the folder on first save; it is a no-op when it already exists.
                Directory.CreateDirectory(ServersDir())
                Dim Arr As New JArray
                For Each inst In Instances
                    Dim Obj = New JObject
                    Obj("id") = inst.Id
                    Obj("name") = inst.Name
                    Obj("folder") = inst.Folder
                    Obj("type") = inst.ServerType
                    Obj("mc") = inst.McVersion
                    Obj("port") = inst.Port
                    Obj("mem") = inst.MemoryMb
                    Obj("motd") = inst.Motd
                    Obj("java") = inst.JavaPath
                    Obj("auto") = inst.AutoConfig
                    Arr.Add(Obj)
                Next
                File.WriteAllText(ServersFile(), Arr.ToString(Newtonsoft.Json.Formatting.Indented))
            End SyncLock
        Catch ex As Exception
            Logger.Error(ex, "保存服务器实例失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    Public Function NewId() As String
        ' Fourteen digits of local time down to the second followed by a number from
        ' RandomInteger, so two IDs made in the same second differ only by that random part.
        Return DateTime.Now.ToString("yyyyMMddHHmmss") & RandomInteger(100, 999)
    End Function

    ' ============ 配置推荐 ============

    Public Function GetRecommendedMemoryMb() As Integer
        Try
            ' Total physical memory in bytes, converted to megabytes.
            Dim TotalMb As Long = CLng(New Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory / 1024 / 1024)
            ' Half of RAM, clamped to 1024–8192 MB: 16384 MB gives 8192, 6144 MB gives 3072, and
            ' 1536 MB gives 768, raised to 1024.
            Return CInt(Math.Min(8192, Math.Max(1024, TotalMb \ 2)))
        Catch
            ' Falls back to 2048 MB if the memory query fails.
            Return 2048
        End Try
    End Function

    Public Function GetRecommendedJavaArgs(MemoryMb As Integer) As String
        ' Keeps the initial heap at or below the maximum: 512 gives -Xms512M, while 4096 gives
        ' -Xms1024M.
        Dim InitialMem = Math.Min(MemoryMb, 1024)
        Return $"-Xmx{MemoryMb}M -Xms{InitialMem}M -XX:+UseG1GC -XX:+ParallelRefProcEnabled -Dfile.encoding=UTF-8"
    End Function

    ''' <summary>
    ''' Errors are logged but not rethrown, so StartServer still launches when config writing fails.
    ''' </summary>
    Public Sub AutoConfigure(Inst As ServerInstance)
        Try
            Dim DirPath = Inst.Folder
            If String.IsNullOrEmpty(DirPath) Then Return
            Directory.CreateDirectory(DirPath)

            ' eula.txt
            Dim EulaPath = Path.Combine(DirPath, "eula.txt")
            ' Written only when absent, so an existing eula.txt is left exactly as it is.
            If Not File.Exists(EulaPath) Then
                File.WriteAllText(EulaPath, "#By changing the setting below to TRUE you are indicating your agreement to our EULA (https://aka.ms/MinecraftEULA)." & vbCrLf & "eula=true" & vbCrLf)
            End If

            ' server.properties
            Dim PropPath = Path.Combine(DirPath, "server.properties")
            ' An existing file keeps its other settings; only port, motd and online-mode are
            ' overwritten or appended.
            If File.Exists(PropPath) Then
                Dim PropText = File.ReadAllText(PropPath)
                PropText = SetProperty(PropText, "server-port", Inst.Port.ToString())
                PropText = SetProperty(PropText, "motd", Inst.Motd)
                PropText = SetProperty(PropText, "online-mode", "true")
                File.WriteAllText(PropPath, PropText)
            Else
                ' A new file gets the instance's port and MOTD plus a fixed set of defaults.
                Dim Sb As New System.Text.StringBuilder()
                Sb.AppendLine("server-port=" & CStr(Inst.Port))
                Sb.AppendLine("motd=" & Inst.Motd)
                Sb.AppendLine("online-mode=true")
                Sb.AppendLine("max-players=20")
                Sb.AppendLine("difficulty=easy")
                Sb.AppendLine("view-distance=10")
                Sb.AppendLine("spawn-protection=16")
                Sb.AppendLine("enable-command-block=false")
                Sb.AppendLine("white-list=false")
                Sb.AppendLine("generate-structures=true")
                File.WriteAllText(PropPath, Sb.ToString())
            End If
        Catch ex As Exception
            Logger.Error(ex, "自动配置服务器失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    ''' <summary>
    ''' When the key is present, the text is split on both CR and LF with empty entries removed, so
    ''' blank lines are dropped and the result is rejoined with CRLF and no final newline. Each line
    ''' starting with "Key=" is replaced: "a=1", blank line, "motd=x" with motd set to y becomes
    ''' "a=1" CRLF "motd=y".
    ''' </summary>
    Private Function SetProperty(Text As String, Key As String, Value As String) As String
        If Text.Contains(Key & "=") Then
            Dim Lines As New List(Of String)
            For Each Line In Text.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                If Line.StartsWith(Key & "=") Then
                    Lines.Add(Key & "=" & Value)
                Else
                    Lines.Add(Line)
                End If
            Next
            Return String.Join(vbCrLf, Lines)
        Else
            ' Trailing whitespace is trimmed so the appended pair lands on its own line without a
            ' blank gap.
            Return Text.TrimEnd() & vbCrLf & Key & "=" & Value
        End If
    End Function

    ' ============ 下载逻辑 ============

    Public Function GetVersionList(ServerType As String) As List(Of String)
        Try
            If ServerType = "paper" Then
                ' For "paper", the "versions" array holds plain strings.
                Dim VersionList = CType(NetRequestByClient("https://api.purpurmc.org/v2/purpur").DeserializeJson(), JObject)
                Dim Vs = New List(Of String)
                For Each V As JToken In CType(VersionList("versions"), JArray)
                    Vs.Add(V.ToString())
                Next
                Return Vs
            Else
                ' The vanilla manifest holds objects, so each entry's "id" is taken.
                Dim VersionList = CType(NetRequestByClient("https://bmclapi2.bangbang93.com/mc/game/version_manifest.json").DeserializeJson(), JObject)
                Dim Vs = New List(Of String)
                For Each V As JObject In CType(VersionList("versions"), JArray)
                    Vs.Add(V("id"))
                Next
                Return Vs
            End If
        Catch ex As Exception
            Logger.Error(ex, "获取版本列表失败", LogBehavior.AlertThenFeedback)
            ' An empty list signals failure to the caller after logging.
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Carries server output and local status lines; local status lines start with "§", unlike raw
    ''' server output.
    ''' </summary>
    Public Event LogLineReceived(Line As String)

    ''' <summary>
    ''' This process and the instance beside it are the only run state, so a single server is
    ''' tracked at a time.
    ''' </summary>
    Private InstanceProcess As Process = Nothing
    Private InstanceProcessInstance As ServerInstance = Nothing

    Public Function IsServerRunning() As Boolean
        Try
            ' Any exception while querying the process counts as not running.
            Return InstanceProcess IsNot Nothing AndAlso Not InstanceProcess.HasExited
        Catch
            Return False
        End Try
    End Function

    Public ReadOnly Property RunningInstance As ServerInstance
        Get
            '启动失败或进程已退出时不算在运行
            Return If(IsServerRunning(), InstanceProcessInstance, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Returns False without starting if a server is already running or server.jar is missing from
    ''' the instance folder.
    ''' </summary>
    Public Function StartServer(Inst As ServerInstance) As Boolean
        Try
            If IsServerRunning() Then Return False
            Dim JarPath = Path.Combine(Inst.Folder, "server.jar")
            If Not File.Exists(JarPath) Then Return False
            AutoConfigure(Inst)
            Dim JavaExe = Inst.JavaPath.Trim()
            If JavaExe = "" Then JavaExe = "java"
            ' The jar is named relatively, so it resolves against WorkingDirectory set below.
            Dim Args = GetRecommendedJavaArgs(Inst.MemoryMb) & " -jar server.jar nogui"
            Dim Si As New ProcessStartInfo() With {
                .FileName = JavaExe,
                .Arguments = Args,
                .WorkingDirectory = Inst.Folder,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .RedirectStandardInput = True,
                .StandardOutputEncoding = System.Text.Encoding.UTF8,
                .StandardErrorEncoding = System.Text.Encoding.UTF8
            }
            '释放上一次已退出的进程
            InstanceProcess?.Dispose()
            ' EnableRaisingEvents is needed for the Exited handler to fire.
            InstanceProcess = New Process() With {.StartInfo = Si, .EnableRaisingEvents = True}
            ' Set before Start so RunningInstance can report this instance once the process is
            ' alive.
            InstanceProcessInstance = Inst
            AddHandler InstanceProcess.OutputDataReceived, AddressOf OnLogData
            AddHandler InstanceProcess.ErrorDataReceived, AddressOf OnLogData
            ' The exit notice is passed through RunInUi, the same way OnLogData passes output
            ' lines.
            AddHandler InstanceProcess.Exited, Sub() RunInUi(Sub() RaiseEvent LogLineReceived("§[服务器进程已退出]"), False)
            InstanceProcess.Start()
            ' Asynchronous reads can begin only after Start and need the redirect flags set above.
            InstanceProcess.BeginOutputReadLine()
            InstanceProcess.BeginErrorReadLine()
            ' Raised directly on the calling thread, unlike the process callbacks.
            RaiseEvent LogLineReceived($"§正在启动服务器：java {Args}")
            Return True
        Catch ex As Exception
            Logger.Error(ex, "启动服务器失败", LogBehavior.AlertThenFeedback)
            RaiseEvent LogLineReceived($"§启动失败：{ex.Message}")
            Return False
        End Try
    End Function

    Private Sub OnLogData(sender As Object, e As DataReceivedEventArgs)
        ' A null line marks the end of that stream, so nothing is forwarded.
        If e.Data Is Nothing Then Return
        ' Copies the text into a local before the lambda captures it.
        Dim D = e.Data
        RunInUi(Sub() RaiseEvent LogLineReceived(D), False)
    End Sub


    Public Sub SendCommand(Command As String)
        Try
            If Not IsServerRunning() Then Return
            InstanceProcess.StandardInput.WriteLine(Command)
            InstanceProcess.StandardInput.Flush()
            ' Echoes the command to listeners with a "> " prefix.
            RaiseEvent LogLineReceived("> " & Command)
        Catch ex As Exception
            Logger.Error(ex, "发送命令失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to shut down gracefully, waits up to 10 seconds, then kills it.
    ''' </summary>
    Public Sub StopServer()
        Try
            If Not IsServerRunning() Then Return
            Try
                ' A write failure is ignored so the wait and kill below still run.
                InstanceProcess.StandardInput.WriteLine("stop")
                InstanceProcess.StandardInput.Flush()
            Catch
            End Try
            If Not InstanceProcess.WaitForExit(10000) Then
                Try
                    InstanceProcess.Kill()
                Catch
                End Try
            End If
        Catch ex As Exception
            Logger.Error(ex, "停止服务器失败", LogBehavior.AlertThenFeedback)
        Finally
            ' Runs even after errors and clears both fields, so RunningInstance returns Nothing
            ' and StartServer begins from a clean state.
            Try
                If InstanceProcess IsNot Nothing Then
                    InstanceProcess.Dispose()
                    InstanceProcess = Nothing
                End If
                InstanceProcessInstance = Nothing
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Kills without disposing or clearing the fields; IsServerRunning turns False once the process
    ''' has exited, and the next StartServer disposes the old object.
    ''' </summary>
    Public Sub KillServer()
        Try
            If IsServerRunning() Then InstanceProcess.Kill()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the path of the downloaded server.jar, or Nothing after logging and reporting the
    ''' failure through Progress, which may be null.
    ''' </summary>
    Public Async Function DownloadServerAsync(Inst As ServerInstance, Progress As Action(Of String)) As Task(Of String)
        Try
            Dim TargetFile = ""
            If Inst.ServerType = "paper" Then
                Progress?.Invoke("正在获取 Paper 构建信息（Purpur API）……")
                Dim VersionInfo = CType(NetRequestByClient($"https://api.purpurmc.org/v2/purpur/{Inst.McVersion}").DeserializeJson(), JObject)
                ' The latest build number is used for the download address.
                Dim BuildNumber As Integer = VersionInfo("builds")("latest")
                ' The URL is built from the version and the latest build number read just above.
                Dim DlUrl = $"https://api.purpurmc.org/v2/purpur/{Inst.McVersion}/{BuildNumber}/download"
                ' Saved as server.jar, the name StartServer starts.
                TargetFile = Path.Combine(Inst.Folder, "server.jar")
                Progress?.Invoke($"正在下载 Paper {Inst.McVersion}（build {BuildNumber}）服务端……")
                Await DownloadFileAsync(DlUrl, TargetFile, Progress)
            Else
                Progress?.Invoke($"正在获取原版 {Inst.McVersion} 服务端信息……")
                Dim VersionInfo = CType(NetRequestByClient($"https://bmclapi2.bangbang93.com/version/{Inst.McVersion}").DeserializeJson(), JObject)
                Dim DlUrl As String = VersionInfo("downloads")("server")("url")
                ' Read before the download so the finished file can be checked against it.
                Dim ExpectedSha1 As String = VersionInfo("downloads")("server")("sha1")
                TargetFile = Path.Combine(Inst.Folder, "server.jar")
                Progress?.Invoke($"正在下载原版 {Inst.McVersion} 服务端……")
                Await DownloadFileAsync(DlUrl, TargetFile, Progress)
                ' A missing expected hash skips the check; on a mismatch the file is deleted and
                ' the thrown error is handled by the Catch below.
                If Not String.IsNullOrEmpty(ExpectedSha1) AndAlso
                   Not String.Equals(FileSha1(TargetFile), ExpectedSha1.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Try
                        File.Delete(TargetFile)
                    Catch
                    End Try
                    Throw New IOException("服务端文件 SHA-1 校验不一致")
                End If
            End If
            Return TargetFile
        Catch ex As Exception
            Logger.Error(ex, "下载服务端失败", LogBehavior.AlertThenFeedback)
            Progress?.Invoke("下载失败：" & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Function FileSha1(FilePath As String) As String
        Using Sha1 = System.Security.Cryptography.SHA1.Create(), Stream = File.OpenRead(FilePath)
            ' Gives lowercase hex without dashes; the comparison in DownloadServerAsync ignores
            ' case anyway.
            Return BitConverter.ToString(Sha1.ComputeHash(Stream)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Async Function DownloadFileAsync(Url As String, Target As String, Progress As Action(Of String)) As Task
        Using HttpClient As New System.Net.Http.HttpClient()
            ' Long timeout because large jars may take a while over slow links.
            HttpClient.Timeout = TimeSpan.FromMinutes(30)
            ' By default GetAsync reads the whole body before returning, and a non-success status
            ' throws here.
            Using Response As Net.Http.HttpResponseMessage = Await HttpClient.GetAsync(Url)
                Response.EnsureSuccessStatusCode()
                Using ContentStream = Await Response.Content.ReadAsStreamAsync()
                    ' FileMode.Create overwrites any existing server.jar.
                    Using FileStream As New IO.FileStream(Target, IO.FileMode.Create, IO.FileAccess.Write)
                        Await ContentStream.CopyToAsync(FileStream)
                    End Using
                End Using
            End Using
        End Using
    End Function

End Module
End Namespace

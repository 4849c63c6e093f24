Imports LORVARA.Core.Link.Discord
Imports LORVARA.Core.Mcp
Imports LORVARA.Core.Minecraft.Mod
Imports Newtonsoft.Json.Linq

Namespace LORVARA
''' <summary>
''' 把启动器的实例与游戏进程交给库：MCP 工具（McpHostBridge）与 Discord 状态（DiscordHostBridge）。启动时设置。
''' </summary>
Public Module ModHostBridge

    ''' <summary>
    ''' Wires each library hook to a function in this module. The lambdas read McInstanceList and
    ''' McInstanceSelected at call time, so later changes to the folder or the selection are seen
    ''' without calling this again.
    ''' </summary>
    Public Sub HostBridgeSet()
        McpHostBridge.ListInstances = Function() McInstanceList()
        McpHostBridge.LocateInstance = AddressOf HostLocateInstance
        ' Returns Nothing when no instance is selected or the selected one no longer has its
        ' version JSON.
        McpHostBridge.GetSelectedInstance = Function() McInstanceSelected?.Name
        McpHostBridge.GetGameState = AddressOf HostGameState
        McpHostBridge.LaunchGameAsync = AddressOf HostLaunchGameAsync
        McpHostBridge.StopGameAsync = AddressOf HostStopGameAsync
        DiscordHostBridge.GameSnapshotProvider = AddressOf HostGameSnapshot
    End Sub

    ''' <summary>
    ''' 实例的位置与配置：MC 版本与加载器读自版本 JSON（含继承的版本）。
    ''' </summary>
    Private Function HostLocateInstance(Name As String) As InstanceLocation
        ' The name is matched against the current versions list with a case-sensitive Contains, so
        ' an unknown name yields Nothing instead of failing to read a missing JSON.
        If Not McInstanceList().Contains(Name) Then Return Nothing
        Dim Instance As New McInstance(Name)
        Dim Json = McLaunchReadJson(Name)
        ' The JSON is already merged, so its top-level inheritsFrom names the parent version. An
        ' instance MyPack inheriting 1.20.1 reports 1.20.1, while a plain 1.20.1 with no parent
        ' falls back to its own id.
        Dim McVersion = If(Json("inheritsFrom"), Json("id")).ToString
        ' A missing libraries field becomes an empty array, and each library contributes its name
        ' string to the profile, or Nothing when the library has no name.
        Dim Profile = ModLoaderRules.BuildProfile(If(Json("libraries"), New JArray).Select(Function(L) L("name")?.ToString), McVersion)
        ' The loader text is empty unless the profile is known. The loader entry is the first
        ' value in Profile.Loaders, or the default when there is none. The Java path is the raw
        ' LaunchJavaPath setting, without the trim that McLaunchRun applies.
        Return New InstanceLocation(Name, Instance.PathVersion, Instance.PathIndie, McVersion,
                                    If(Profile.IsKnown, ModLoaderRules.LoaderDisplay(Profile), ""), Profile.Loaders.Values.FirstOrDefault(),
                                    CStr(Settings.Get("LaunchJavaPath")))
    End Function

    ''' <summary>
    ''' A live GameProcess means running. Loading without a process means the launch thread has not
    ''' started the game yet. Anything else is idle. Instance, pid and server are Nothing when no
    ''' options or process exist.
    ''' </summary>
    Private Function HostGameState() As Object
        Dim Game = McLaunchLoader.GameProcess
        Return New Dictionary(Of String, Object) From {
            {"state", If(Game IsNot Nothing, "running", If(McLaunchLoader.State = LoadState.Loading, "launching", "idle"))},
            {"instance", McLaunchLoader.Options?.Instance?.Name},
            {"pid", Game?.Id},
            {"server", McLaunchLoader.Options?.ServerIp}}
    End Function

    ''' <summary>
    ''' 启动实例（为空时用选中的实例）。启动在后台进行，这里只报告是否已经开始。
    ''' </summary>
    Private Function HostLaunchGameAsync(Name As String, ExtraArgs As IReadOnlyList(Of String)) As Task(Of Object)
        ' ResolveInstanceName settles an empty name. The result is then checked against the
        ' versions list, the loader state and the login, in that order, and the first failure text
        ' wins.
        Dim Resolved = McpHostBridge.ResolveInstanceName(Name)
        Dim Failure As String = Nothing
        If String.IsNullOrEmpty(Resolved) OrElse Not McInstanceList().Contains(Resolved) Then
            Failure = If(String.IsNullOrEmpty(Resolved), "没有选中的实例。", $"找不到实例「{Resolved}」。")
        ElseIf McLaunchLoader.State = LoadState.Loading Then
            Failure = "游戏已经在启动或运行中。"
        Else
            ' McLoginAble returns an empty string only for offline login with a non-blank name,
            ' which leaves Failure empty.
            Failure = McLoginAble(McLoginInput())
        End If
        If Not String.IsNullOrEmpty(Failure) Then Return Task.FromResult(Of Object)(New Dictionary(Of String, Object) From {{"ok", False}, {"error", Failure}})
        ' 像启动页那样先选中它，启动前后同步的就是这个实例的 servers.dat
        Settings.Set("LaunchInstance", Resolved)
        ' McLaunchStart repeats the Loading check under its lock and returns at once, so the reply
        ' below only means the launch was handed off, not that the game is up.
        McLaunchStart(New McLaunchOptions With {.Instance = New McInstance(Resolved), .ExtraArgs = ExtraArgs})
        Return Task.FromResult(Of Object)(New Dictionary(Of String, Object) From {{"ok", True}, {"instance", Resolved}, {"message", "已开始启动，稍后用 lorvara_game_status 确认。"}})
    End Function

    Private Function HostStopGameAsync() As Task(Of Object)
        Dim Game = McLaunchLoader.GameProcess
        If Game Is Nothing Then Return Task.FromResult(Of Object)(New Dictionary(Of String, Object) From {{"ok", False}, {"error", "没有正在运行的游戏。"}})
        ' Kill(True) ends the whole process tree. The launch thread's WaitForExit then returns and
        ' clears GameProcess and Options; this method does not wait for that.
        Game.Kill(True)
        Return Task.FromResult(Of Object)(New Dictionary(Of String, Object) From {{"ok", True}, {"message", "已结束游戏进程。"}})
    End Function

    Private Function HostGameSnapshot() As DiscordGameSnapshot
        Dim Game = McLaunchLoader.GameProcess
        Dim Options = McLaunchLoader.Options
        If Game Is Nothing OrElse Options Is Nothing Then Return Nothing
        ' Refresh drops the Process object's cached values, so WorkingSet64 and HasExited describe
        ' the process as it is now.
        Game.Refresh()
        Return New DiscordGameSnapshot(Not Game.HasExited, Options.Instance.Name, Game.WorkingSet64, If(Options.ServerIp, ""))
    End Function

End Module
End Namespace

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports LORVARA.Core.App
Imports LORVARA.Core.Link.Discord
Imports Newtonsoft.Json.Linq

Namespace LORVARA

''' <summary>加载器的状态。</summary>
Public Enum LoadState
    ''' <summary>没有在运行</summary>
    Waiting
    ''' <summary>正在运行</summary>
    Loading
End Enum

''' <summary>
''' 启动游戏的加载器：从开始启动到游戏退出为 Loading，同一时间只有一次启动。
''' </summary>
Public NotInheritable Class McLaunchLoader
    ''' <summary>
    ''' McLaunchStart writes it under McLaunchLock when it switches to Loading, and the launch
    ''' thread's Finally resets it to Waiting; other readers check it without the lock.
    ''' </summary>
    Public Shared State As LoadState = LoadState.Waiting
    ''' <summary>正在运行的游戏进程，没有时为 Nothing。</summary>
    Public Shared GameProcess As Process = Nothing
    ''' <summary>正在运行的游戏的启动选项，没有时为 Nothing。</summary>
    Public Shared Options As McLaunchOptions = Nothing
End Class

''' <summary>
''' 一个 Java 版实例：.minecraft 的 versions 下带同名版本 JSON 的文件夹。
''' </summary>
Public Class McInstance
    ''' <summary>实例名，即版本文件夹名。</summary>
    Public ReadOnly Name As String
    ''' <summary>版本文件夹，以分隔符结尾。</summary>
    Public ReadOnly PathVersion As String

    ''' <summary>
    ''' The version path is fixed from McFolderSelected at construction, and nothing checks that the
    ''' folder exists. For example, Name 1.20.1 with folder C:\Game\.minecraft\ gives
    ''' C:\Game\.minecraft\versions\1.20.1\.
    ''' </summary>
    Public Sub New(Name As String)
        Me.Name = Name
        PathVersion = Path.Combine(McFolderSelected, "versions", Name) & Path.DirectorySeparatorChar
    End Sub

    ''' <summary>版本 JSON 的路径。</summary>
    Public ReadOnly Property PathJson As String
        Get
            ' Continuing that example, the JSON path is versions\1.20.1\1.20.1.json, so the file
            ' must carry the folder's own name.
            Return PathVersion & Name & ".json"
        End Get
    End Property

    ''' <summary>
    ''' 游戏文件夹（mods、saves、servers.dat 所在处），以分隔符结尾：版本隔离时是版本文件夹，否则是 .minecraft。
    ''' 版本文件夹里有自己的 mods 或 saves 时算作版本隔离，与 Core 的 InstanceLocation.GameRoot 相同。
    ''' </summary>
    Public ReadOnly Property PathIndie As String
        Get
            ' This is evaluated on every read. Creating a mods or saves folder inside the version
            ' folder therefore switches the game folder away from .minecraft at the next launch.
            Dim Isolated = Directory.Exists(PathVersion & "mods") OrElse Directory.Exists(PathVersion & "saves")
            Return If(Isolated, PathVersion, McFolderSelected)
        End Get
    End Property
End Class

''' <summary>一次启动的选项。</summary>
Public Class McLaunchOptions
    ''' <summary>要启动的实例。</summary>
    Public Instance As McInstance = Nothing
    ''' <summary>启动后直接进入的服务器：“主机”“主机:端口”或“[IPv6]:端口”，为空时不进服。</summary>
    Public ServerIp As String = ""
    ''' <summary>追加在主类之前的 Java 参数。</summary>
    Public ExtraArgs As IReadOnlyList(Of String) = Array.Empty(Of String)()
End Class

''' <summary>登录方式，与设置 LoginType 的值对应。</summary>
Public Enum McLoginType
    ''' <summary>离线登录</summary>
    Legacy = 0
    ''' <summary>微软正版登录</summary>
    Ms = 1
    ''' <summary>第三方登录</summary>
    Nide = 2
    ''' <summary>统一通行证登录</summary>
    Auth = 3
End Enum

''' <summary>登录数据。</summary>
Public Class McLoginData
    ''' <summary>
    ''' Set by the McLoginLegacy constructor or directly by McLoginInput. McLoginAble reads it
    ''' before it casts to McLoginLegacy.
    ''' </summary>
    Public Type As McLoginType
End Class

''' <summary>离线登录的数据。</summary>
Public Class McLoginLegacy
    Inherits McLoginData
    Public UserName As String = ""
    Public Sub New()
        Type = McLoginType.Legacy
    End Sub
End Class

''' <summary>
''' 游戏文件夹、实例、登录与启动游戏。
''' </summary>
Public Module ModLaunch

#Region "游戏文件夹与实例"

    ''' <summary>
    ''' 选中的 .minecraft 文件夹，以分隔符结尾。来自设置 LaunchFolder，默认是启动器旁边的 .minecraft。
    ''' </summary>
    Public ReadOnly Property McFolderSelected As String
        Get
            ' A relative LaunchFolder is resolved against the launcher's directory, and an
            ' absolute one is kept. Trimming and then appending leaves exactly one trailing
            ' separator, so .minecraft and .minecraft\ both give the same folder.
            Dim Folder = Path.GetFullPath(CStr(Settings.Get("LaunchFolder")), Basics.ExecutableDirectory)
            Return Path.TrimEndingDirectorySeparator(Folder) & Path.DirectorySeparatorChar
        End Get
    End Property

    ''' <summary>
    ''' versions 下全部实例的名字。
    ''' </summary>
    Public Function McInstanceList() As List(Of String)
        Dim VersionsFolder = Path.Combine(McFolderSelected, "versions")
        ' When there is no versions folder the result is an empty list, not an exception from
        ' GetDirectories.
        If Not Directory.Exists(VersionsFolder) Then Return New List(Of String)
        ' Only folders holding a JSON named after themselves count. Names are sorted ignoring
        ' case, so the launch page and the MCP instance list share one order.
        Return Directory.GetDirectories(VersionsFolder).Select(Function(Folder) New McInstance(Path.GetFileName(Folder))).
            Where(Function(Instance) File.Exists(Instance.PathJson)).Select(Function(Instance) Instance.Name).
            OrderBy(Function(Name) Name, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' 选中的实例，来自设置 LaunchInstance；没有选中或它已不存在时为 Nothing。
    ''' </summary>
    Public ReadOnly Property McInstanceSelected As McInstance
        Get
            Dim Name = CStr(Settings.Get("LaunchInstance"))
            ' An empty setting means nothing is chosen. A name whose JSON has since vanished also
            ' yields Nothing.
            If Name = "" Then Return Nothing
            Dim Instance As New McInstance(Name)
            Return If(File.Exists(Instance.PathJson), Instance, Nothing)
        End Get
    End Property

    ''' <summary>选中的是否为基岩版：启动页选了标签为 BedrockTag 的一项。</summary>
    Public ReadOnly Property IsBedrockSelected As Boolean
        Get
            Return CStr(Settings.Get("LaunchInstance")) = BedrockTag
        End Get
    End Property

#End Region

#Region "登录"

    ''' <summary>
    ''' 当前登录方式（设置 LoginType）的登录数据。
    ''' </summary>
    Public Function McLoginInput() As McLoginData
        Dim Type = Settings.Get(Of McLoginType)("LoginType")
        ' Only offline login carries data, namely the trimmed player name. Any other type becomes
        ' a bare McLoginData, which McLoginAble then rejects.
        If Type = McLoginType.Legacy Then Return New McLoginLegacy With {.UserName = CStr(Settings.Get("LoginLegacyName")).Trim()}
        Return New McLoginData With {.Type = Type}
    End Function

    ''' <summary>
    ''' 这份登录数据能否用来启动：能则返回 ""，否则返回原因。
    ''' </summary>
    Public Function McLoginAble(Data As McLoginData) As String
        ' A non-offline type is refused first, so the cast on the next line is reached only when
        ' Type is Legacy.
        If Data.Type <> McLoginType.Legacy Then Return "这一版还没有正版与第三方登录，请改用离线登录"
        If String.IsNullOrWhiteSpace(CType(Data, McLoginLegacy).UserName) Then Return "请先在启动页输入玩家名"
        Return ""
    End Function

    ''' <summary>
    ''' 离线玩家的 UUID：由“OfflinePlayer:玩家名”得出，同一个名字总是相同，存档里的玩家数据不会丢。
    ''' </summary>
    Private Function McLoginOfflineUuid(UserName As String) As String
        ' Hashing the UTF-8 bytes of OfflinePlayer: plus the name gives 16 bytes that depend only
        ' on the name, including its letter case.
        Dim Hash = MD5.HashData(Encoding.UTF8.GetBytes("OfflinePlayer:" & UserName))
        ' And binds tighter than Or, so the high nibble of byte 6 becomes 3, marking an MD5
        ' name-based UUID. For example, 0xAB turns into 0x3B.
        Hash(6) = Hash(6) And &HF Or &H30
        ' The top two bits of byte 8 become 10, the standard variant. For example, 0xFF becomes
        ' 0xBF and 0x12 becomes 0x92.
        Hash(8) = Hash(8) And &H3F Or &H80
        ' The result is 32 lowercase hex digits with no hyphens.
        Return Convert.ToHexString(Hash).ToLower()
    End Function

#End Region

#Region "启动"

    ''' <summary>
    ''' Held only for the check-and-set of McLaunchLoader.State, never while the game runs.
    ''' </summary>
    Private ReadOnly McLaunchLock As New Object

    ''' <summary>
    ''' 启动游戏，同一时间只有一次启动。在后台线程中运行：启动前把中心服务器列表写入实例，游戏退出后收回，
    ''' 然后 McLaunchLoader.State 回到 Waiting。
    ''' </summary>
    Public Sub McLaunchStart(Options As McLaunchOptions)
        SyncLock McLaunchLock
            ' Checking and setting inside one lock means two simultaneous calls cannot both pass.
            ' The second gets a red hint and no launch.
            If McLaunchLoader.State = LoadState.Loading Then
                Hint("游戏已经在运行了，等它退出后再启动", HintType.Red)
                Exit Sub
            End If
            McLaunchLoader.State = LoadState.Loading
        End SyncLock
        ' McLaunchRun blocks until the game exits, so it runs on a new thread. Any exception,
        ' including a login failure thrown there, is logged, and Finally always returns State to
        ' Waiting.
        RunInNewThread(Sub()
                           Try
                               McLaunchRun(Options)
                           Catch ex As Exception
                               Logger.Error(ex, "启动游戏失败", LogBehavior.Alert)
                           Finally
                               McLaunchLoader.State = LoadState.Waiting
                           End Try
                       End Sub, "McLaunch")
    End Sub

    Private Sub McLaunchRun(Options As McLaunchOptions)
        ' Login is checked again on this thread against the current settings, and a failure
        ' becomes an exception for McLaunchStart's Catch.
        Dim Login = McLoginInput()
        Dim LoginError = McLoginAble(Login)
        If LoginError <> "" Then Throw New Exception(LoginError)
        Dim Instance = Options.Instance
        Dim Java = CStr(Settings.Get("LaunchJavaPath")).Trim()
        ' An empty Java path runs a bare java and leaves the system to find it. The working
        ' directory is the game folder, either the isolated version folder or .minecraft.
        Dim Info As New ProcessStartInfo(If(Java = "", "java", Java)) With {.WorkingDirectory = Instance.PathIndie, .UseShellExecute = False}
        ' ArgumentList quotes each item on its own, so paths containing spaces stay single
        ' arguments.
        For Each Argument In McLaunchArguments(Instance, CType(Login, McLoginLegacy).UserName, Options.ServerIp, Options.ExtraArgs)
            Info.ArgumentList.Add(Argument)
        Next
        ' This runs before the process starts and outside the Try, so the after-sync in Finally
        ' runs only once this call has returned.
        McServerCentralSyncBefore()
        Try
            Logger.Info($"启动游戏 {Instance.Name}：{Info.FileName} {String.Join(" ", Info.ArgumentList)}")
            Using Game = Process.Start(Info)
                ' Options is set before GameProcess, and both are set before the Discord notice. A
                ' snapshot taken after the notice therefore sees both as non-null.
                McLaunchLoader.Options = Options
                McLaunchLoader.GameProcess = Game
                DiscordRichPresenceService.NotifyGameStateChanged()
                Hint($"已启动 {Instance.Name}", HintType.Green)
                ' Blocks this launch thread for the whole session, and State stays Loading until
                ' it returns.
                Game.WaitForExit()
                ' Both fields are cleared before the notice, so the Discord snapshot returns
                ' Nothing and the MCP state no longer reports running.
                McLaunchLoader.GameProcess = Nothing
                McLaunchLoader.Options = Nothing
                DiscordRichPresenceService.NotifyGameStateChanged()
                Logger.Info($"游戏已退出，返回值 {Game.ExitCode}")
            End Using
        Finally
            ' Runs whether the game exited or Process.Start threw, so the server list is taken
            ' back in both cases.
            McServerCentralSyncAfter()
        End Try
    End Sub

    ''' <summary>
    ''' 读取实例的版本 JSON。有 inheritsFrom 时先读它继承的版本，再把本版本合并上去：
    ''' 同名的项以本版本为准，libraries 与 arguments 接在后面。
    ''' </summary>
    Friend Function McLaunchReadJson(Name As String) As JObject
        ' Each level reads its own file. For A inheriting B inheriting C, C is read first, then B
        ' is merged onto it, then A. A's values win and A's libraries come last.
        Dim Json = JObject.Parse(File.ReadAllText(New McInstance(Name).PathJson))
        If Json("inheritsFrom") Is Nothing Then Return Json
        Dim Merged = McLaunchReadJson(Json("inheritsFrom").ToString)
        ' Concat appends array items instead of replacing them, while single values from the child
        ' overwrite the parent's.
        Merged.Merge(Json, New JsonMergeSettings With {.MergeArrayHandling = MergeArrayHandling.Concat})
        Return Merged
    End Function

    ''' <summary>
    ''' 由版本 JSON 拼出 Java 的参数：JVM 参数（含类路径）、主类、游戏参数（离线登录、游戏文件夹），进服时再加上 --server 与 --port。
    ''' </summary>
    Private Function McLaunchArguments(Instance As McInstance, UserName As String, ServerIp As String, ExtraArgs As IReadOnlyList(Of String)) As List(Of String)
        Dim Json = McLaunchReadJson(Instance.Name)
        Dim Folder = McFolderSelected
        '类路径：库与游戏本体
        Dim ClassPath As New List(Of String)
        For Each Library In If(Json("libraries"), New JArray)
            ' Libraries whose rules do not allow this system are left off the class path entirely.
            If Not McLaunchRuleAllow(Library("rules")) Then Continue For
            '旧版的 natives 库只有各系统的 classifiers，不放进类路径
            If Library("natives") IsNot Nothing AndAlso Library("downloads")?("artifact") Is Nothing Then Continue For
            Dim LibraryPath = Library("downloads")?("artifact")?("path")?.ToString
            If LibraryPath Is Nothing Then
                '由 名字空间:名称:版本[:分类] 得出路径
                Dim Parts = Library("name").ToString.Split(":"c)
                ' Group dots become folders: org.example:lib:1.2 gives
                ' org/example/lib/1.2/lib-1.2.jar, and a fourth part natives gives
                ' lib-1.2-natives.jar. A name with fewer than three parts throws here and aborts
                ' the launch.
                LibraryPath = $"{Parts(0).Replace("."c, "/"c)}/{Parts(1)}/{Parts(2)}/{Parts(1)}-{Parts(2)}{If(Parts.Length > 3, "-" & Parts(3), "")}.jar"
            End If
            ClassPath.Add(Path.Combine(Folder, "libraries", LibraryPath))
        Next
        '没有自己的 jar 时用继承的版本的
        Dim JarName = Instance.Name
        ' Uses the merged top-level inheritsFrom, which is the instance's own parent. For example,
        ' MyPack with no MyPack.jar runs versions/1.20.1/1.20.1.jar.
        If Not File.Exists(Instance.PathVersion & JarName & ".jar") AndAlso Json("inheritsFrom") IsNot Nothing Then JarName = Json("inheritsFrom").ToString
        ClassPath.Add(Path.Combine(Folder, "versions", JarName, JarName & ".jar"))

        '参数里的 ${...}
        Dim Uuid = McLoginOfflineUuid(UserName)
        ' game_directory drops the trailing separator that PathIndie carries. assets_index_name
        ' prefers assetIndex.id and falls back to the plain assets field.
        Dim Values As New Dictionary(Of String, String) From {
            {"auth_player_name", UserName}, {"auth_uuid", Uuid}, {"auth_access_token", Uuid}, {"auth_session", Uuid},
            {"user_type", "legacy"}, {"user_properties", "{}"}, {"version_name", Instance.Name}, {"version_type", "LORVARA"},
            {"game_directory", Path.TrimEndingDirectorySeparator(Instance.PathIndie)},
            {"assets_root", Path.Combine(Folder, "assets")}, {"game_assets", Path.Combine(Folder, "assets")},
            {"assets_index_name", If(Json.SelectToken("assetIndex.id"), Json("assets"))?.ToString},
            {"natives_directory", Instance.PathVersion & Instance.Name & "-natives"},
            {"library_directory", Path.Combine(Folder, "libraries")}, {"classpath_separator", Path.PathSeparator},
            {"classpath", String.Join(Path.PathSeparator, ClassPath)},
            {"launcher_name", "LORVARA"}, {"launcher_version", Basics.VersionName}}
        ' Each ${name} is replaced from Values, and unknown names become an empty string. For
        ' example, -Djava.library.path=${natives_directory} keeps its prefix and gets the natives
        ' folder appended.
        Dim Fill As Func(Of String, String) = Function(Text) Regex.Replace(Text, "\$\{(\w+)\}", Function(M) Values.GetValueOrDefault(M.Groups(1).Value, ""))

        Dim Arguments As New List(Of String)
        ' JSON that lists its own JVM arguments is used as written. JSON without them gets only
        ' the natives path and the class path.
        If Json.SelectToken("arguments.jvm") IsNot Nothing Then
            Arguments.AddRange(McLaunchArgumentList(Json.SelectToken("arguments.jvm")).Select(Fill))
        Else
            Arguments.AddRange({"-Djava.library.path=" & Values("natives_directory"), "-cp", Values("classpath")})
        End If
        ' Extra arguments sit after the JVM arguments and before the main class, so Java reads
        ' them as JVM options, not game options.
        Arguments.AddRange(ExtraArgs)
        Arguments.Add(Json("mainClass").ToString)
        ' The single-string form is split on spaces before filling. A filled value that contains
        ' spaces, such as a game folder path, therefore stays one argument.
        If Json("minecraftArguments") IsNot Nothing Then
            Arguments.AddRange(Json("minecraftArguments").ToString.Split(" "c, StringSplitOptions.RemoveEmptyEntries).Select(Fill))
        Else
            Arguments.AddRange(McLaunchArgumentList(Json.SelectToken("arguments.game")).Select(Fill))
        End If
        '进服
        If Not String.IsNullOrEmpty(ServerIp) Then
            ' Port starts at 25565, and whatever McParseAddress leaves in Host and Port is passed
            ' on as separate arguments.
            Dim Host As String = "", Port As Integer = 25565, HasPort As Boolean = False
            McParseAddress(ServerIp, Host, Port, HasPort)
            Arguments.AddRange({"--server", Host, "--port", Port.ToString()})
        End If
        Return Arguments
    End Function

    ''' <summary>
    ''' arguments.game 或 arguments.jvm 里的参数：字符串照用，带 rules 的项在规则允许时加入。
    ''' </summary>
    Private Iterator Function McLaunchArgumentList(Token As JToken) As IEnumerable(Of String)
        ' No token yields an empty sequence.
        If Token Is Nothing Then Return
        For Each Item In Token
            ' Plain strings always go in. Object items go in only when their rules allow, and an
            ' array value yields each of its elements in order.
            If Item.Type = JTokenType.String Then
                Yield Item.ToString
            ElseIf McLaunchRuleAllow(Item("rules")) Then
                If Item("value").Type = JTokenType.Array Then
                    For Each Value In Item("value")
                        Yield Value.ToString
                    Next
                Else
                    Yield Item("value").ToString
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' 库或参数的 rules：没有规则时允许，否则取最后一条适用于本系统的规则。
    ''' 带 features 的规则（试玩、自定义分辨率等）不适用。
    ''' </summary>
    Private Function McLaunchRuleAllow(Rules As JToken) As Boolean
        ' With no rules everything is allowed. With a rules list the result starts as false, so an
        ' empty list disallows.
        If Rules Is Nothing Then Return True
        ' Any system that is neither Windows nor macOS is treated as linux.
        Dim OsName = If(OperatingSystem.IsWindows, "windows", If(OperatingSystem.IsMacOS, "osx", "linux"))
        Dim Allow = False
        For Each Rule In Rules
            If Rule("features") IsNot Nothing Then Continue For
            Dim Os = Rule("os")?("name")?.ToString
            ' Each applicable rule overwrites the result, so the last one wins. For example,
            ' [allow, disallow for osx] gives true on Windows and false on macOS. A rule with
            ' features never applies.
            If Os Is Nothing OrElse Os = OsName Then Allow = (Rule("action")?.ToString = "allow")
        Next
        Return Allow
    End Function

#End Region

End Module
End Namespace

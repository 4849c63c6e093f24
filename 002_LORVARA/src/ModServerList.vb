' Keeps one central Minecraft server list in an NBT file under the selected game folder, copies it
' into an instance's servers.dat before launch and takes the instance's list back afterwards, and
' probes servers with the status handshake. Every servers.dat read goes through McReadServerRoot,
' which unpacks gzip if present and parses with McNbtReader, into string arrays {name, ip, icon,
' from}; McServerSaveFile writes such arrays back, uncompressed, with McNbtWriter.
' McServerCentralSyncBefore records the path it wrote in module state, and
' McServerCentralSyncAfter consumes and clears that path, so After only acts once after a matching
' Before. Addresses are split by McParseAddress and turned into dedupe keys by McServerEntryKey.
' McServerPing fills the probe fields of McServerEntry, and the MOTD helpers turn the JSON
' description into § codes and then into McMotdSpan runs.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Namespace LORVARA
Public Module ModServerList

    '中心服务器列表文件
    Public Const McServerCentralFileName As String = "LORVARA\ServerList.dat"

    '启动时同步写入到版本 servers.dat 的路径（写入 → 启动 → 退出回收）
    Private McServerSyncWrittenPath As String = ""
    '写入条数（用于判断是否需要回收）
    Private McServerSyncWrittenCount As Integer = 0

    '一个服务器记录
    Public Class McServerEntry

        '基本信息：名字、地址等
        Public Name As String = ""           '你自己能快速看懂的名字
        ''' <summary>
        ''' The address text exactly as read from servers.dat; Host, Port and HasPort are
        ''' McParseAddress's split of it.
        ''' </summary>
        Public RawAddress As String = ""     '比如 2001:db8::1 或 IP: 端口之类（含端口的写法）
        ''' <summary>
        ''' For a bracketed IPv6 address the brackets are removed, e.g. "[2001:db8::1]:25566" gives
        ''' "2001:db8::1".
        ''' </summary>
        Public Host As String = ""           '纯地址部分
        Public Port As Integer = 25565       '端口，默认 25565
        ''' <summary>
        ''' McServerPing uses False together with a non-IP host as the signal to try an SRV lookup
        ''' instead of using Port directly.
        ''' </summary>
        Public HasPort As Boolean = False    '你自己指定了端口就 True，否则按默认 25565 处理
        Public IconBase64 As String = ""     '小图标，文本形式
        Public From As String = ""           '谁提供的（中心的服务器记录带这个）
        Public Brand As String = ""          '服务端类型（Forge/Fabric/原版等）
        ''' <summary>
        ''' One label per servers.dat the address was found in: "全局" for the root file, otherwise
        ''' the version folder name.
        ''' </summary>
        Public Sources As New List(Of String)() '这个服务器在哪些版本里出现过

        '探测后额外得到的东西（不存盘）
        Public Online As Boolean = False          '探测时它在线吗
        ''' <summary>
        ''' Legacy § code text produced by McDescriptionToLegacy; McParseMotdSpans turns it into
        ''' display spans.
        ''' </summary>
        Public Motd As String = ""                '它自己说的介绍文字
        Public VersionName As String = ""         '它运行的版本，如 1.21.1
        Public PlayersOnline As Integer = 0        '在线人数
        Public PlayersMax As Integer = 0           '最大容量
        ''' <summary>
        ''' Measured from just after the TCP connect until the status JSON is parsed, so connect
        ''' time is not included.
        ''' </summary>
        Public Latency As Integer = -1             '延迟（毫秒），-1 表示还没测
        ''' <summary>
        ''' Only the Base64 part; the "data:image/png;base64," prefix is stripped, and other image
        ''' formats leave this empty.
        ''' </summary>
        Public Favicon As String = ""              'MOTD 里的小头像
        Public ErrorMessage As String = ""         '探测失败时的错误提示
    End Class

    '一段带格式的 MOTD 文本
    Public Class McMotdSpan
        Public Text As String = ""
        ''' <summary>
        ''' 24-bit RGB value; Nothing means no colour has been set since the start or since the last
        ''' §r.
        ''' </summary>
        Public Color As Integer? = Nothing
        Public Bold As Boolean = False
        Public Italic As Boolean = False
        Public Underline As Boolean = False
        Public Strike As Boolean = False
    End Class

    ''' <summary>
    ''' On an instance's first sync (its name not yet in the central "synced" list) the instance's
    ''' own servers.dat records whose keys are new are appended to the central list, tagged with the
    ''' instance name as "from", and the central file is saved with the name added. The central list
    ''' then overwrites the instance's servers.dat, and the path is remembered for
    ''' McServerCentralSyncAfter. Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub McServerCentralSyncBefore()
        Try
            ' Without a game folder or a selected instance nothing is written and the remembered
            ' path is left as it was.
            If String.IsNullOrEmpty(McFolderSelected) OrElse McInstanceSelected Is Nothing Then Exit Sub

            '准备
            Dim CenterPath As String = McServerCentralPath()
            ' PathIndie is concatenated without a separator, so it must already end with one.
            Dim VersionPath As String = McInstanceSelected.PathIndie & "servers.dat"
            Dim VName As String = McInstanceSelected.Name

            '读取中心列表和已同步版本名单
            Dim CenterList As List(Of String()) = McServerCentralLoad()

            '首次同步这个版本时，先从它的 servers.dat 导入新记录
            Dim SyncedVersions As List(Of String) = McServerSyncedNames()
            ' The check is by instance Name, so an instance under a new name is treated as never
            ' synced and imports again.
            If Not SyncedVersions.Contains(VName) Then
                Dim ImportList As List(Of String()) = McReadServersDat(VersionPath)
                '把中心已有的地址标记下来
                Dim CenterKeys As New Dictionary(Of String, Boolean)()
                ' Central entries whose address gives an empty key are skipped and so never block
                ' an import.
                For Each E In CenterList
                    Dim Key As String = McServerEntryKey(E(1))
                    If Key <> "" Then CenterKeys(Key) = True
                Next
                '只把版本新有的记录导入中心列表
                For Each Imported In ImportList
                    Dim Key As String = McServerEntryKey(Imported(1))
                    ' Adding each imported key to CenterKeys as it goes means duplicates inside
                    ' the same servers.dat are imported once; "A.example" and "a.example" share
                    ' the key "a.example".
                    If Key <> "" AndAlso Not CenterKeys.ContainsKey(Key) Then
                        CenterKeys(Key) = True
                        ' The icon is kept when present, and the fourth field is set to the
                        ' instance name, which McServerSaveFile writes as the "from" tag.
                        CenterList.Add({Imported(0), Imported(1), If(Imported.Length > 2, Imported(2), ""), VName})
                    End If
                Next
                SyncedVersions.Add(VName)
                ' The central file is saved with the updated synced list before the instance file
                ' is overwritten, so the instance stays marked as synced even if the following
                ' write fails.
                McServerSaveFile(CenterPath, CenterList, SyncedVersions)
                If ImportList.Count > 0 Then
                    ' The logged count is the number of records read from the instance, not how
                    ' many were new.
                    Logger.Info($"首次同步版本 {VName}，从它的 servers.dat 导入了 {ImportList.Count} 条记录", LogBehavior.None)
                End If
            End If

            '把中心列表写入这个版本的 servers.dat
            McServerSaveFile(VersionPath, CenterList)

            '记住同步写入的版本和条数，方便退出后回收
            McServerSyncWrittenPath = VersionPath
            ' Reset to 0 by McServerCentralSyncAfter after the list has been taken back.
            McServerSyncWrittenCount = CenterList.Count
            Logger.Info($"已把中心列表的 {CenterList.Count} 个服务器写入版本 {VName} 的 servers.dat", LogBehavior.None)
        Catch ex As Exception
            Logger.Warn(ex, "同步中心服务器列表到版本失败（启动前）", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the instance servers.dat written by McServerCentralSyncBefore, including servers added
    ''' or removed in game, and saves it as the whole central list, carrying over the synced names
    ''' already stored there. Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub McServerCentralSyncAfter()
        Try
            '取出刚才记录的路径，并马上清空（只做一次）
            Dim WrittenPath As String = McServerSyncWrittenPath
            ' Cleared before any check, so a second call, or a call after a failed read, does
            ' nothing.
            McServerSyncWrittenPath = ""
            ' If the file no longer exists the central list is left unchanged.
            If String.IsNullOrEmpty(WrittenPath) OrElse Not FileUtils.Exists(WrittenPath) Then Exit Sub

            '读取版本里的列表（含用户在游戏里「添加服务器」加入的），整个存回中心列表
            Dim VersionList As List(Of String()) = McReadServersDat(WrittenPath)
            ' The synced list is re-read from the current central file, because the instance file
            ' written earlier has no "synced" tag.
            McServerSaveFile(McServerCentralPath(), VersionList, McServerSyncedNames())
            Logger.Info($"已从版本的 servers.dat 收下 {VersionList.Count} 个服务器到中心列表", LogBehavior.None)
            McServerSyncWrittenCount = 0
        Catch ex As Exception
            Logger.Warn(ex, "回收版本的服务器列表到中心失败（退出后）", LogBehavior.ToastIfDebug)
        End Try
    End Sub

#Region "读 Minecraft 的 servers.dat 文件"

    ''' <summary>
    ''' Collects the root servers.dat and every versions\&lt;folder&gt;\servers.dat and merges them
    ''' by lowercase "host:port", always including the port, so "a.example" and "a.example:25565"
    ''' both become "a.example:25565" here. The first occurrence supplies name and address; each
    ''' later occurrence only adds a source label.
    ''' </summary>
    Public Function McServerListScan() As List(Of McServerEntry)
        '扫描全局和各版本的 servers.dat，按地址合并成一个列表
        Dim Result As New List(Of McServerEntry)()
        Dim Seen As New Dictionary(Of String, McServerEntry)()
        ' Reused as ByRef targets on each iteration; McParseAddress resets all three on every
        ' call.
        Dim Host As String = Nothing
        Dim Port As Integer
        Dim HasPort As Boolean
        If String.IsNullOrEmpty(McFolderSelected) Then Return Result
        Try
            '找出所有 servers.dat
            Dim DatFiles As New List(Of String())()
            Dim Root As String = McFolderSelected
            If FileUtils.Exists(Root & "servers.dat") Then
                DatFiles.Add({Root & "servers.dat", "全局"})
            End If
            Dim VersionsFolder As String = Root & "versions\"
            If Directory.Exists(VersionsFolder) Then
                For Each Folder As String In Directory.GetDirectories(VersionsFolder)
                    ' GetDirectories returns paths without a trailing separator, hence the
                    ' explicit "\".
                    Dim DatPath As String = Folder & "\servers.dat"
                    If FileUtils.Exists(DatPath) Then
                        DatFiles.Add({DatPath, Path.GetFileName(Folder)})
                    End If
                Next
            End If
            '逐个读取并合并
            For Each DatFile In DatFiles
                ' A per-file Try so one failing file is logged and the remaining files are still
                ' merged.
                Try
                    For Each Server In McReadServersDat(DatFile(0))
                        Dim Name As String = Server(0)
                        Dim Address As String = Server(1)
                        If Not String.IsNullOrWhiteSpace(Address) Then
                            McParseAddress(Address, Host, Port, HasPort)
                            If Not String.IsNullOrWhiteSpace(Host) Then
                                Dim Key As String = Host.ToLower & ":" & Port
                                If Not Seen.ContainsKey(Key) Then
                                    ' A blank name falls back to the raw address so the entry
                                    ' always has something to show.
                                    Dim Entry As New McServerEntry With {.Name = If(String.IsNullOrWhiteSpace(Name), Address, Name), .RawAddress = Address, .Host = Host, .Port = Port, .HasPort = HasPort}
                                    Seen(Key) = Entry
                                    Result.Add(Entry)
                                End If
                                ' Runs for new and already seen keys alike, so every file
                                ' containing the address is recorded.
                                Seen(Key).Sources.Add(DatFile(1))
                            End If
                        End If
                    Next
                Catch ex As Exception
                    Logger.Warn(ex, $"读取 servers.dat 失败：{DatFile(0)}", LogBehavior.ToastIfDebug)
                End Try
            Next
        Catch ex As Exception
            Logger.Error(ex, "扫描服务器列表失败", LogBehavior.AlertThenFeedback)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the root compound as a dictionary, or Nothing for an empty path, a missing or too
    ''' short file, or any parse exception, which is logged.
    ''' </summary>
    Private Function McReadServerRoot(FilePath As String) As Dictionary(Of String, Object)
        '读取 NBT 文件的根复合标签，GZip 压缩过的会先解压
        Try
            If String.IsNullOrEmpty(FilePath) Then Return Nothing
            Dim Bytes As Byte() = FileUtils.ReadAsBytes(FilePath, Nothing)
            ' Fewer than three bytes cannot hold even the root header of a type byte plus a
            ' two-byte name length.
            If Bytes Is Nothing OrElse Bytes.Length < 3 Then Return Nothing
            ' 31 and 139 are the gzip magic bytes; files without them, such as those
            ' McServerSaveFile writes, go straight to the reader.
            If Bytes(0) = 31 AndAlso Bytes(1) = 139 Then
                Using Input As New MemoryStream(Bytes)
                    Using Unzip As New GZipStream(Input, CompressionMode.Decompress)
                        Using Output As New MemoryStream()
                            Unzip.CopyTo(Output)
                            Bytes = Output.ToArray
                        End Using
                    End Using
                End Using
            End If
            Dim Reader As New McNbtReader(Bytes)
            ' The root tag's type and name are skipped without checking that it is a compound.
            Reader.SkipRootHeader()
            Return Reader.ReadCompoundBody()
        Catch ex As Exception
            Logger.Warn(ex, $"读取服务器列表文件失败：{FilePath}", LogBehavior.ToastIfDebug)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each returned array always has four elements, with missing tags as "", so callers can index
    ''' 0 to 3 freely; an unreadable file gives an empty list.
    ''' </summary>
    Private Function McReadServersDat(FilePath As String) As List(Of String())
        '读取 servers.dat，每条记录为 {名字, 地址, 图标, 来源}
        Dim Result As New List(Of String())()
        Dim Root As Dictionary(Of String, Object) = McReadServerRoot(FilePath)
        If Root Is Nothing Then Return Result
        Dim ServersNode As Object = If(Root.ContainsKey("servers"), Root("servers"), Nothing)
        ' Only a "servers" list is used, and within it only compound items; anything else is
        ' silently skipped.
        If TypeOf ServersNode Is List(Of Object) Then
            For Each Item In CType(ServersNode, List(Of Object))
                If TypeOf Item Is Dictionary(Of String, Object) Then
                    Dim Tag As Dictionary(Of String, Object) = CType(Item, Dictionary(Of String, Object))
                    Result.Add({Convert.ToString(If(Tag.ContainsKey("name"), Tag("name"), "")),
                                Convert.ToString(If(Tag.ContainsKey("ip"), Tag("ip"), "")),
                                Convert.ToString(If(Tag.ContainsKey("icon"), Tag("icon"), "")),
                                Convert.ToString(If(Tag.ContainsKey("from"), Tag("from"), ""))})
                End If
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Examples: "a.example:25566" gives Host "a.example", Port 25566, HasPort True;
    ''' "[2001:db8::1]:25566" gives Host "2001:db8::1"; "2001:db8::1" has several colons and stays
    ''' whole with port 25565; "host:abc" is not numeric and stays whole.
    ''' </summary>
    Public Sub McParseAddress(Address As String, ByRef Host As String, ByRef Port As Integer, ByRef HasPort As Boolean)
        '把地址拆成 主机 和 端口（拆不干净拆不好就保留原样，端口默认 25565）
        '支持：域名、域名:端口、IP:端口、[IPv6或IPv6子网地址]:端口、不带方括号的IPv6地址、IPv6子网地址。
        Host = Address.Trim
        Port = 25565
        HasPort = False
        ' A blank address leaves Host empty, which callers treat as invalid.
        If String.IsNullOrEmpty(Host) Then Exit Sub

        If Host.StartsWith("[") Then
            'IPv6写法：先找右方括号，右方括号后面如果是“:端口”，才算端口，否则保留原样。
            Dim RightIndex As Integer = Host.IndexOf("]")
            ' Without a closing bracket, e.g. "[2001:db8::1", the whole text including "[" stays
            ' as Host.
            If RightIndex > 0 Then
                Dim AfterBracket As String = Host.Substring(RightIndex + 1)
                Host = Host.Substring(1, RightIndex - 1)
                ' Anything after "]" other than ":" plus a number is dropped, e.g. "[::1]x" gives
                ' Host "::1" with the default port.
                If AfterBracket.StartsWith(":") AndAlso AfterBracket.Length > 1 AndAlso IsNumeric(AfterBracket.Substring(1)) Then
                    ' Val returns a Double; clamping keeps the conversion to Integer from
                    ' overflowing, so "99999999999" becomes Integer.MaxValue and
                    ' McServerValidateAddress reports it as out of range.
                    Port = Math.Max(Math.Min(Val(AfterBracket.Substring(1)), Integer.MaxValue), Integer.MinValue)
                    HasPort = True
                End If
            End If
            Exit Sub
        End If

        '只有一个冒号且结尾是端口号时，把端口拆出来
        If Host.Count(Function(Ch) Ch = ":"c) = 1 Then
            Dim Parts As String() = Host.Split(":"c)
            ' An empty part before the colon, as in ":25565", leaves the text unsplit.
            If Parts(0).Length > 0 AndAlso IsNumeric(Parts(1)) Then
                Host = Parts(0)
                '数字太长时夹在 Integer 范围内，由 McServerValidateAddress 报端口范围
                Port = Math.Max(Math.Min(Val(Parts(1)), Integer.MaxValue), Integer.MinValue)
                HasPort = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only digits and dots are checked, so "1.2.3" also counts; any colon is taken as IPv6.
    ''' "a.example" gives False.
    ''' </summary>
    Public Function McIsIpLiteral(Host As String) As Boolean
        'IP 字面量（纯数字和点，或者含有冒号）
        '例：McIsIpLiteral("127.0.0.1") = True
        McIsIpLiteral = Regex.IsMatch(Host, "^[0-9.]+$") OrElse Host.Contains(":")
    End Function

    ''' <summary>
    ''' On success Message describes which port will be used. For a domain without a port this
    ''' starts an nslookup via McResolveSrv, so the call can block for a few seconds.
    ''' </summary>
    Public Function McServerValidateAddress(Address As String, ByRef Message As String) As Boolean
        '检查命令行/图形用户界面手写的地址能不能用，能用就返回 True，不能用则返回 False 并解释原因
        Message = ""
        If String.IsNullOrWhiteSpace(Address) Then
            Message = "服务器地址不能为空"
            Return False
        End If
        Dim Host As String = ""
        Dim Port As Integer = 25565
        Dim HasPort As Boolean = False
        McParseAddress(Address, Host, Port, HasPort)
        If String.IsNullOrWhiteSpace(Host) Then
            Message = "服务器地址格式不对。可以写 IP、IP:端口、域名、域名:端口"
            Return False
        End If
        ' Also rejects zero and negative ports, e.g. "host:-5", since McParseAddress accepts a
        ' signed number.
        If Port <= 0 OrElse Port > 65535 Then
            Message = "端口要写在 1 到 65535 之间"
            Return False
        End If
        If HasPort Then
            Message = $"已记录 {Host}:{Port}（端口由你指定）"
        ElseIf McIsIpLiteral(Host) Then
            Message = "单 IP 没有写端口，使用默认端口 25565"
        Else
            Dim Srv As String() = McResolveSrv(Host)
            If Srv IsNot Nothing Then
                Message = $"域名查到 SRV 记录：{Srv(0)}:{Srv(1)}"
            Else
                Message = "域名没有 SRV 记录，使用默认端口 25565"
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The regex guard allows only letters, digits, underscores, dots and hyphens, so the host
    ''' cannot add extra arguments to the nslookup command line.
    ''' </summary>
    Private Function McResolveSrv(Host As String) As String()
        '尝试用系统自带的 nslookup 工具查一下这个域名有没有 SRV 记录
        '这样域名不写端口时，就会用真正的游戏端口来探测
        '成功返回 {真正的主机名, 真正的端口}，失败返回 Nothing
        '只接受普通的主机名字符，避免把别的参数带进命令行
        If String.IsNullOrEmpty(Host) OrElse Not Regex.IsMatch(Host, "^[\w.-]+$") Then Return Nothing
        Try
            ' Queries the _minecraft._tcp SRV name for the host.
            Dim Psi As New ProcessStartInfo("nslookup", $"-type=SRV _minecraft._tcp.{Host}")
            Psi.UseShellExecute = False
            Psi.RedirectStandardOutput = True
            Psi.RedirectStandardError = True
            Psi.CreateNoWindow = True
            Dim Proc As Process = Process.Start(Psi)
            ' Output is read to the end before waiting, so the child's output pipe cannot fill up
            ' while this thread is blocked; the 3-second wait therefore only starts after stdout
            ' closes.
            Dim Output As String = Proc.StandardOutput.ReadToEnd()
            '超时还没退出就结束它，然后释放
            If Not Proc.WaitForExit(3000) Then
                Try : Proc.Kill() : Catch : End Try
            End If
            Proc.Dispose()
            ' The patterns match both English and Chinese nslookup labels; the first "hostname ="
            ' and the first "port =" found are used.
            Dim MNameMatch As Match = Regex.Match(Output, "(?:svr hostname|SRV 主机名|主机名)\s*=\s*(\S+)", RegexOptions.IgnoreCase)
            Dim MPortMatch As Match = Regex.Match(Output, "(?:port|端口)\s*=\s*(\d+)", RegexOptions.IgnoreCase)
            If MNameMatch.Success AndAlso MPortMatch.Success Then
                ' The trailing dot of the fully qualified name is removed. The port is returned as
                ' text and callers convert it with Val.
                Dim RealHost As String = MNameMatch.Groups(1).Value.TrimEnd("."c)
                Return {RealHost, MPortMatch.Groups(1).Value}
            End If
        Catch ex As Exception
            Logger.Warn(ex, $"查询 SRV 记录失败：{Host}", LogBehavior.ToastIfDebug)
        End Try
        Return Nothing
    End Function

#End Region

#Region "探测服务器状态（Minecraft 协议 Server List Ping）"

    ''' <summary>
    ''' Only Online, Latency, Favicon and ErrorMessage are reset first; on failure the other probe
    ''' fields keep whatever they held before. Errors never escape: they become ErrorMessage through
    ''' McTranslateError.
    ''' </summary>
    Public Sub McServerPing(Entry As McServerEntry)
        '探测一个服务器，把探测结果写回这个 Entry 里
        Entry.Online = False
        Entry.Latency = -1
        Entry.Favicon = ""
        Entry.ErrorMessage = ""

        '没写端口，且不是 IP 的，按 SRV 解析，才能探测到真正的游戏端口
        Dim TargetHost As String = Entry.Host
        Dim TargetPort As Integer = Entry.Port
        ' SRV lookup is only attempted for a non-IP host without an explicit port; if it fails the
        ' default port 25565 is used.
        If Not Entry.HasPort AndAlso Not McIsIpLiteral(Entry.Host) Then
            Dim Srv As String() = McResolveSrv(Entry.Host)
            If Srv IsNot Nothing Then
                TargetHost = Srv(0)
                TargetPort = Val(Srv(1))
            End If
        End If

        ' Closed in the Finally block on every path, including the early Exit Sub returns.
        Dim Client As New TcpClient()
        Try
            '连接
            If Not Client.ConnectAsync(TargetHost, TargetPort).Wait(5000) Then
                Entry.ErrorMessage = "连接超时（5 秒）"
                Exit Sub
            End If
            If Not Client.Connected Then
                Entry.ErrorMessage = "无法连接"
                Exit Sub
            End If
            ' Environment.TickCount is in milliseconds.
            Dim PingStart As Integer = Environment.TickCount
            Dim Stream As NetworkStream = Client.GetStream()
            Stream.ReadTimeout = 4000
            Stream.WriteTimeout = 4000

            '握手包 + 状态请求包
            Dim HostBytes As Byte() = Encoding.UTF8.GetBytes(Entry.Host)
            Dim Handshake As New List(Of Byte)()
            Handshake.AddRange(McPackVarInt(0))                '包 ID：握手
            Handshake.AddRange(McPackVarInt(765))              '协议版本号（1.20.4+，具体数字无所谓）
            Handshake.AddRange(McPackVarInt(HostBytes.Length)) '地址长度
            Handshake.AddRange(HostBytes)                      '地址
            ' The port goes out as a big-endian unsigned short, e.g. 25565 becomes 0x63 0xDD.
            Handshake.Add(CByte(TargetPort >> 8 And 255))      '端口高位
            Handshake.Add(CByte(TargetPort And 255))           '端口低位
            ' Next state 1 asks for status rather than login.
            Handshake.AddRange(McPackVarInt(1))                '状态标记：要状态信息
            Dim HandshakeBytes As Byte() = Handshake.ToArray
            Dim Packet As New List(Of Byte)()
            ' Each packet is framed by a VarInt length; the status request that follows is length
            ' 1 with packet id 0.
            Packet.AddRange(McPackVarInt(HandshakeBytes.Length)) '包长度
            Packet.AddRange(HandshakeBytes)
            Packet.AddRange(McPackVarInt(1))                      '接下来发状态请求包（长度 1，ID 0）
            Packet.AddRange(McPackVarInt(0))
            Dim PacketBytes As Byte() = Packet.ToArray
            Stream.Write(PacketBytes, 0, PacketBytes.Length)

            '读取回复
            Dim ResLen As Integer = McReadVarInt(Stream)
            If ResLen <= 0 Then
                Entry.ErrorMessage = "服务器没有响应"
                Exit Sub
            End If
            '协议规定包长度最多用 3 字节 VarInt 表示（即不超过 2097151 字节）
            If ResLen > 2097151 Then
                Entry.ErrorMessage = "返回的数据无法解析"
                Exit Sub
            End If
            Dim ResData As Byte() = New Byte(ResLen - 1) {}
            If Not McReadExact(Stream, ResData, ResLen) Then
                Entry.ErrorMessage = "读取数据失败"
                Exit Sub
            End If
            ' ResData starts with the packet id, followed by the VarInt-prefixed JSON string.
            Dim Json As String = McExtractJson(ResData)
            If String.IsNullOrEmpty(Json) Then
                Entry.ErrorMessage = "返回的数据无法解析"
                Exit Sub
            End If

            '拆出 JSON 里的信息
            Dim Data As JObject = JObject.Parse(Json)
            Entry.Online = True
            Entry.Latency = Environment.TickCount - PingStart
            Dim Players As JObject = CType(Data("players"), JObject)
            If Players IsNot Nothing Then
                Entry.PlayersOnline = If(Players("online") Is Nothing, 0, Players("online").ToObject(Of Integer))
                Entry.PlayersMax = If(Players("max") Is Nothing, 0, Players("max").ToObject(Of Integer))
            End If
            Dim Version As JObject = CType(Data("version"), JObject)
            If Version IsNot Nothing AndAlso Version("name") IsNot Nothing Then Entry.VersionName = Version("name").ToString
            Entry.Brand = McServerDetectBrand(Data)
            Entry.Motd = McDescriptionToLegacy(Data("description"))
            Dim FaviconString As String = If(Data("favicon") Is Nothing, "", Data("favicon").ToString)
            ' 22 is the length of the "data:image/png;base64," prefix.
            If FaviconString.StartsWith("data:image/png;base64,") Then
                Entry.Favicon = FaviconString.Substring(22)
            End If

        Catch ex As Exception
            Entry.ErrorMessage = McTranslateError(ex)
        Finally
            Try : Client.Close() : Catch : End Try
        End Try
    End Sub

    ''' <summary>
    ''' The Forge-style "modinfo.type" field is checked first; otherwise the version name is
    ''' searched case-insensitively for a known keyword. Returns "" when there is no version text or
    ''' an error occurs.
    ''' </summary>
    Public Function McServerDetectBrand(Data As JObject) As String
        '根据状态信息识别服务端类型
        Try
            Dim ModInfo As Object = Data("modinfo")
            If TypeOf ModInfo Is JObject Then
                ' A missing "type" converts to "", so ToUpper never sees Nothing.
                Dim ModType As String = Convert.ToString(CObj(CType(ModInfo, JObject)("type"))).ToUpper
                If ModType.Contains("FML") Then Return "Forge"
                If ModType.Contains("FABRIC") Then Return "Fabric"
                If ModType.Contains("QUILT") Then Return "Quilt"
            End If
            Dim VersionNode As Object = Data("version")
            Dim VersionText As String = ""
            If TypeOf VersionNode Is JObject Then
                VersionText = Convert.ToString(CObj(CType(VersionNode, JObject)("name")))
            End If
            Dim VersionLower As String = VersionText.ToLower
            Dim Brands As New Dictionary(Of String, String) From {
                {"purpur", "Purpur"}, {"paper", "Paper"}, {"folia", "Folia"}, {"leaf", "Leaf"},
                {"spigot", "Spigot"}, {"bukkit", "Bukkit"}, {"craftbukkit", "Bukkit"}, {"fabric", "Fabric"},
                {"neoforge", "NeoForge"}, {"forge", "Forge"}, {"quilt", "Quilt"}, {"velocity", "Velocity"},
                {"bungeecord", "BungeeCord"}, {"waterfall", "Waterfall"}, {"sponge", "Sponge"},
                {"mohist", "Mohist"}, {"arclight", "Arclight"}}
            ' Keywords are tried in enumeration order and the first substring hit wins; this
            ' insertion-only dictionary enumerates in listed order, so "NeoForge 1.21" hits
            ' "neoforge" before "forge".
            For Each Brand In Brands
                If VersionLower.Contains(Brand.Key) Then Return Brand.Value
            Next
            ' Any non-empty version text without a known keyword is reported as vanilla.
            If VersionText <> "" Then Return "原版"
        Catch ex As Exception
            Logger.Warn(ex, "识别服务器端类型失败", LogBehavior.ToastIfDebug)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The first VarInt, the packet id, is skipped without being checked; a non-positive length, a
    ''' length past the end, or an index error gives "".
    ''' </summary>
    Private Function McExtractJson(Packet As Byte()) As String
        '从状态回复包里提取 JSON 文本
        Try
            Dim P As Integer = 0
            McReadVarIntFromArray(Packet, P)
            Dim StrLen As Integer = McReadVarIntFromArray(Packet, P)
            If StrLen <= 0 OrElse P + StrLen > Packet.Length Then Return ""
            Return Encoding.UTF8.GetString(Packet, P, StrLen)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Encodes 7 bits per byte, low group first, with the high bit marking that more bytes follow;
    ''' e.g. 300 becomes 0xAC 0x02.
    ''' </summary>
    Private Function McPackVarInt(Value As Integer) As Byte()
        '把数字编码成 Minecraft 的 VarInt
        Dim Result As New List(Of Byte)()
        Dim V As Long = Value
        ' Negative values are mapped into the unsigned 32-bit range, so -1 encodes as five bytes.
        If Value < 0 Then V = Value + 4294967296
        Do
            Dim B As Byte = CType(V And 127, Byte)
            V >>= 7
            If V <> 0 Then B = CType(B Or 128, Byte)
            Result.Add(B)
        Loop While V <> 0
        Return Result.ToArray
    End Function

    ''' <summary>
    ''' Reads at most five bytes (shifts 0, 7, 14, 21, 28); returns -1 if the stream ends or a sixth
    ''' byte would be needed.
    ''' </summary>
    Private Function McReadVarInt(Stream As NetworkStream) As Integer
        '从网络流里读一个 VarInt
        Dim Value As Integer = 0 '读到的数字
        Dim Position As Integer = 0 '读了多少位
        Do
            '读
            Dim B As Byte() = New Byte(0) {}
            If Not McReadExact(Stream, B, 1) Then Return -1
            Value = Value Or ((B(0) And 127) << Position)
            '停止符
            If (B(0) And 128) = 0 Then Return Value
            '还有下一位
            Position += 7
        Loop While Position <= 28
        Return -1
    End Function

    ''' <summary>
    ''' Same decoding as McReadVarInt but over an array, advancing P by reference; it has no failure
    ''' value, and reading past the end throws IndexOutOfRangeException, which McExtractJson
    ''' catches.
    ''' </summary>
    Private Function McReadVarIntFromArray(Data As Byte(), ByRef P As Integer) As Integer
        Dim Value As Integer = 0 '读到的数字
        Dim Position As Integer = 0 '读了多少位
        Do
            '读
            Dim B As Integer = Data(P)
            P += 1
            Value = Value Or ((B And 127) << Position)
            '停止符
            If (B And 128) = 0 Then Exit Do
            '还有下一位
            Position += 7
        Loop While Position <= 28
        Return Value
    End Function

    ''' <summary>
    ''' Loops because a single Read may return fewer bytes than asked; returns False when the peer
    ''' closes the stream. A read timeout throws an IOException instead.
    ''' </summary>
    Private Function McReadExact(Stream As NetworkStream, Buffer As Byte(), Count As Integer) As Boolean
        '从网络流里准确地读出指定字节数
        Dim Read As Integer = 0
        Do While Read < Count
            Dim N As Integer = Stream.Read(Buffer, Read, Count - Read)
            If N <= 0 Then Return False
            Read += N
        Loop
        Return True
    End Function

#End Region

#Region "MOTD 文本处理（格式代码与颜色）"

    ''' <summary>
    ''' Removes each § together with the character after it; a trailing lone § stays, and since "."
    ''' does not match a newline, "§" before a line break stays too.
    ''' </summary>
    Public Function McStripColor(Text As String) As String
        '去掉 Minecraft 的格式代码
        '例：McStripColor("§a春节服") = "春节服"
        If String.IsNullOrEmpty(Text) Then Return ""
        Return Regex.Replace(Text, "§.", "")
    End Function

    ''' <summary>
    ''' Strings are returned unchanged and may already contain § codes; arrays are concatenated;
    ''' objects emit colour, then style codes, then "text", then their "extra" recursively. Other
    ''' token types give "".
    ''' </summary>
    Public Function McDescriptionToLegacy(Desc As JToken) As String
        '把 JSON 里的 MOTD(小标题/介绍文字）转换成带格式代码的文本
        If Desc Is Nothing Then Return ""
        If Desc.Type = JTokenType.String Then
            Return Desc.ToString
        ElseIf Desc.Type = JTokenType.Array Then
            Dim Str As String = ""
            For Each Item In CType(Desc, JArray)
                Str += McDescriptionToLegacy(Item)
            Next
            Return Str
        ElseIf Desc.Type = JTokenType.Object Then
            Dim Str As String = ""
            ' The colour name is lowercased here because McNamedColorToCode is case-sensitive.
            Dim ColorCode As String = McColorToLegacyCode(If(Desc("color") Is Nothing, "", Desc("color").ToString.ToLower))
            If ColorCode <> "" Then Str += ColorCode
            If Desc("bold") IsNot Nothing AndAlso Desc("bold").ToObject(Of Boolean) Then Str += "§l"
            If Desc("italic") IsNot Nothing AndAlso Desc("italic").ToObject(Of Boolean) Then Str += "§o"
            If Desc("underlined") IsNot Nothing AndAlso Desc("underlined").ToObject(Of Boolean) Then Str += "§n"
            If Desc("strikethrough") IsNot Nothing AndAlso Desc("strikethrough").ToObject(Of Boolean) Then Str += "§m"
            ' §k is emitted, but McParseMotdSpans changes no state for it.
            If Desc("obfuscated") IsNot Nothing AndAlso Desc("obfuscated").ToObject(Of Boolean) Then Str += "§k"
            Str += If(Desc("text") Is Nothing, "", Desc("text").ToString)
            If Desc("extra") IsNot Nothing Then Str += McDescriptionToLegacy(Desc("extra"))
            Return Str
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A "#" plus six hex digits becomes the §x sequence that McParseMotdSpans reads back; "#fff"
    ''' or any other length falls through to the name lookup and gives "". Names are compared
    ''' case-sensitively, so "Red" gives "".
    ''' </summary>
    Public Function McColorToLegacyCode(Name As String) As String
        '把颜色字符串转换成 §格式代码
        '例：McColorToLegacyCode("red") = "§c"，McColorToLegacyCode("#FF0000") = "§x§f§f§0§0§0§0"
        Dim ColorName As String = If(Name, "").Trim
        If ColorName = "" Then Return ""
        If ColorName.StartsWith("#") AndAlso ColorName.Length = 7 Then
            Dim Hex As String = ColorName.Substring(1).ToLower
            If Regex.IsMatch(Hex, "^[0-9a-f]{6}$") Then
                Return "§x§" & Hex(0) & "§" & Hex(1) & "§" & Hex(2) & "§" & Hex(3) & "§" & Hex(4) & "§" & Hex(5)
            Else
                Return ""
            End If
        End If
        Dim Code As String = McNamedColorToCode(ColorName)
        If Code = "" Then Return ""
        Return "§" & Code
    End Function

    ''' <summary>
    ''' Maps the 16 legacy colour codes to RGB; any other character gives -1, although callers only
    ''' pass 0 to 9 and a to f.
    ''' </summary>
    Private Function McLegacyCodeToRgb(Code As Char) As Integer
        '把颜色代码字母（0~f）对应到 RGB 颜色值
        Select Case Char.ToLower(Code)
            Case "0"c : Return &H0
            Case "1"c : Return &HAA
            Case "2"c : Return &HAA00
            Case "3"c : Return &HAAAA
            Case "4"c : Return &HAA0000
            Case "5"c : Return &HAA00AA
            Case "6"c : Return &HFFAA00
            Case "7"c : Return &HAAAAAA
            Case "8"c : Return &H555555
            Case "9"c : Return &H5555FF
            Case "a"c : Return &H55FF55
            Case "b"c : Return &H55FFFF
            Case "c"c : Return &HFF5555
            Case "d"c : Return &HFF55FF
            Case "e"c : Return &HFFFF55
            Case "f"c : Return &HFFFFFF
            Case Else : Return -1
        End Select
    End Function

    ''' <summary>
    ''' Empty pending text is ignored, so back-to-back codes add no empty spans; a span whose
    ''' formatting matches the previous one is appended to it instead of added.
    ''' </summary>
    Private Sub McFlushMotdSpan(Result As List(Of McMotdSpan), Sb As StringBuilder, Color As Integer?, Bold As Boolean, Italic As Boolean, Underline As Boolean, Strike As Boolean)
        '结束一段文本，带好颜色，存入结果列表（能合的话合起来）
        If Sb.Length = 0 Then Exit Sub
        Dim Span As New McMotdSpan With {.Text = Sb.ToString, .Color = Color, .Bold = Bold, .Italic = Italic, .Underline = Underline, .Strike = Strike}
        ' Clearing here lets the caller keep filling the same builder for the next span.
        Sb.Clear()
        If Result.Count > 0 Then
            Dim Last As McMotdSpan = Result(Result.Count - 1)
            '尝试跟上一段合起来
            If Nullable.Equals(Last.Color, Span.Color) AndAlso Last.Bold = Span.Bold AndAlso Last.Italic = Span.Italic AndAlso Last.Underline = Span.Underline AndAlso Last.Strike = Span.Strike Then
                Last.Text += Span.Text
                Exit Sub
            End If
        End If
        Result.Add(Span)
    End Sub

    ''' <summary>
    ''' Pending text is flushed with the current formatting before each code changes it; colour
    ''' codes leave styles as they are and only §r resets everything. Example "§aHi §lthere" gives
    ''' "Hi " in 0x55FF55, then "there" in 0x55FF55 and bold. A trailing lone § is kept as text.
    ''' </summary>
    Public Function McParseMotdSpans(Text As String) As List(Of McMotdSpan)
        '把带格式代码（minecraft 里用的 §a 这种）的文本转换成段落列表
        Dim Result As New List(Of McMotdSpan)()
        If String.IsNullOrEmpty(Text) Then Return Result
        Dim Sb As New StringBuilder()
        Dim Color As Integer? = Nothing
        Dim Bold As Boolean = False, Italic As Boolean = False, Underline As Boolean = False, Strike As Boolean = False
        Dim I As Integer = 0
        Do While I < Text.Length
            If Text(I) = "§"c AndAlso I + 1 < Text.Length Then
                Dim Code As Char = Char.ToLower(Text(I + 1))
                ' Needs six §-prefixed hex digits; if fewer follow or one is not hex, "§x" is
                ' consumed as a no-op and the following "§f" pairs are read as ordinary colour
                ' codes.
                If Code = "x"c Then
                    '（1.16+）§x§?§?§?§?§?§? 形式的十六进制颜色码
                    Dim Hex As New StringBuilder()
                    Dim P As Integer = I + 2
                    ' Stops at the first character that is not §, so P ends just past the last
                    ' digit read.
                    Do While Hex.Length < 6 AndAlso P + 1 < Text.Length AndAlso Text(P) = "§"c
                        Hex.Append(Text(P + 1))
                        P += 2
                    Loop
                    If Hex.Length = 6 AndAlso Regex.IsMatch(Hex.ToString, "^[0-9a-fA-F]{6}$") Then
                        McFlushMotdSpan(Result, Sb, Color, Bold, Italic, Underline, Strike)
                        Color = Convert.ToInt32(Hex.ToString, 16)
                        ' Continue skips the general flush and I += 2, since the flush already
                        ' happened and P is past the whole sequence.
                        I = P
                        Continue Do
                    End If
                End If
                McFlushMotdSpan(Result, Sb, Color, Bold, Italic, Underline, Strike)
                Select Case Code
                    Case "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c, "a"c, "b"c, "c"c, "d"c, "e"c, "f"c
                        Color = McLegacyCodeToRgb(Code)
                    Case "l"c : Bold = True
                    Case "o"c : Italic = True
                    Case "n"c : Underline = True
                    Case "m"c : Strike = True
                    Case "r"c
                        Color = Nothing : Bold = False : Italic = False : Underline = False : Strike = False
                    ' These codes, like any code not matched above, change no state; both
                    ' characters are still skipped by the I += 2 below.
                    Case "g"c, "h"c, "i"c, "j"c, "k"c, "p"c, "q"c
                        '保留原样
                End Select
                I += 2
            Else
                Sb.Append(Text(I))
                I += 1
            End If
        Loop
        McFlushMotdSpan(Result, Sb, Color, Bold, Italic, Underline, Strike)
        Return Result
    End Function

    Private Function McNamedColorToCode(Name As String) As String
        '把颜色名字转换成代码
        '例：McNamedColorToCode("red") = "c"，McNamedColorToCode("dark_aqua") = "3"
        Select Case Name
            Case "black" : Return "0"
            Case "dark_blue" : Return "1"
            Case "dark_green" : Return "2"
            Case "dark_aqua" : Return "3"
            Case "dark_red" : Return "4"
            Case "dark_purple" : Return "5"
            Case "gold" : Return "6"
            Case "gray" : Return "7"
            Case "dark_gray" : Return "8"
            Case "blue" : Return "9"
            Case "green" : Return "a"
            Case "aqua" : Return "b"
            Case "red" : Return "c"
            Case "light_purple" : Return "d"
            Case "yellow" : Return "e"
            Case "white" : Return "f"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Unwraps AggregateException layers and then follows InnerException to the innermost cause, so
    ''' a NetworkStream read timeout, an IOException wrapping a SocketException with TimedOut, is
    ''' reported as a timeout.
    ''' </summary>
    Private Function McTranslateError(Ex As Exception) As String
        '把连接出错的详细信息翻译成人话
        Dim Cur As Exception = Ex
        '展开异步包着的那层异常包裹
        Do While TypeOf Cur Is AggregateException
            Dim Agg As AggregateException = CType(Cur, AggregateException)
            If Agg.InnerException IsNot Nothing Then Cur = Agg.Flatten.InnerException Else Exit Do
        Loop
        Do While Cur IsNot Nothing AndAlso Cur.InnerException IsNot Nothing AndAlso Not TypeOf Cur Is AggregateException
            Cur = Cur.InnerException
        Loop

        ' Only reached when Ex itself is Nothing.
        If Cur Is Nothing Then Return "连接失败"
        If TypeOf Cur Is SocketException Then
            Select Case DirectCast(Cur, SocketException).SocketErrorCode
                Case SocketError.TimedOut : Return "连接超时"
                Case SocketError.ConnectionRefused : Return "端口无人监听"
                Case SocketError.HostNotFound, SocketError.TryAgain, SocketError.NoData : Return "域名解析失败"
                Case SocketError.NetworkUnreachable, SocketError.HostUnreachable : Return "网络不可达"
                Case SocketError.NetworkDown : Return "本机网络已断开"
                Case SocketError.ConnectionReset : Return "被对方重置连接"
                Case SocketError.ConnectionAborted : Return "连接被中断"
                Case SocketError.AccessDenied : Return "被防火墙拦截"
                Case SocketError.AddressFamilyNotSupported : Return "地址类型不支持"
                Case SocketError.TooManyOpenSockets : Return "本机网络连接已满"
                Case SocketError.MessageSize, SocketError.ProtocolNotSupported : Return "对方不是 Minecraft 服务器"
                Case Else : Return "连接失败"
            End Select
        End If
        ' JsonException is tested before IOException and the other types; the first matching type
        ' decides the message.
        If TypeOf Cur Is Newtonsoft.Json.JsonException Then Return "返回的数据不是有效状态信息"
        If TypeOf Cur Is IO.IOException Then Return "连接被对方断开"
        If TypeOf Cur Is InvalidOperationException Then Return "对方没有按 Minecraft 协议回应"
        If TypeOf Cur Is ArgumentException OrElse TypeOf Cur Is FormatException Then Return "地址格式不正确"
        If TypeOf Cur Is IndexOutOfRangeException OrElse TypeOf Cur Is OverflowException Then Return "对方返回的数据不完整"
        Return "探测失败"
    End Function

#End Region

#Region "中心服务器列表文件（ServerList.dat）"

    ''' <summary>
    ''' Returns Nothing without a game folder; McReadServerRoot then reads nothing and
    ''' McServerSaveFile skips writing.
    ''' </summary>
    Public Function McServerCentralPath() As String
        '中心列表文件路径
        If String.IsNullOrEmpty(McFolderSelected) Then Return Nothing
        Return McFolderSelected & McServerCentralFileName
    End Function

    Public Function McServerKey(Host As String, Port As Integer) As String
        '用主机和端口生成去重 key，域名和 IP 都能用
        Return Host.ToLower & ":" & Port.ToString()
    End Function

    Public Function McServerEntryKey(Address As String) As String
        '把完整地址生成去重 key
        Dim Host As String = ""
        Dim Port As Integer = 25565
        Dim HasPort As Boolean = False
        McParseAddress(Address, Host, Port, HasPort)
        If String.IsNullOrWhiteSpace(Host) Then Return ""
        If McIsIpLiteral(Host) Then Return McServerKey(Host, Port)
        If HasPort Then Return McServerKey(Host, Port)
        Return Host.ToLower
    End Function

    ''' <summary>
    ''' Returns an empty list when the file is missing or unreadable.
    ''' </summary>
    Public Function McServerCentralLoad() As List(Of String())
        '读中心列表文件
        Return McReadServersDat(McServerCentralPath())
    End Function

    ''' <summary>
    ''' Without a "synced" list of strings the result is empty, so every instance counts as not yet
    ''' synced.
    ''' </summary>
    Public Function McServerSyncedNames() As List(Of String)
        '读取中心列表文件里记录的「已同步过的版本名」
        Dim Result As New List(Of String)()
        Dim Root As Dictionary(Of String, Object) = McReadServerRoot(McServerCentralPath())
        If Root Is Nothing Then Return Result
        Dim SyncedNode As Object = If(Root.ContainsKey("synced"), Root("synced"), Nothing)
        If TypeOf SyncedNode Is List(Of Object) Then
            For Each Item In CType(SyncedNode, List(Of Object))
                Result.Add(Convert.ToString(Item))
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Writes uncompressed NBT: a root compound with an empty name, a "servers" list of compounds
    ''' with name, ip and optional icon and from, then an optional "synced" list of strings. Each
    ''' entry needs at least two elements. Failures are logged only, so callers cannot tell whether
    ''' the write happened.
    ''' </summary>
    Public Sub McServerSaveFile(FilePath As String, Entries As List(Of String()), Optional Synced As List(Of String) = Nothing)
        '写一个 servers.dat 文件
        If String.IsNullOrEmpty(FilePath) Then Exit Sub
        Try
            Dim W As New McNbtWriter()
            ' Tag type 10 is a compound.
            W.WByte(10) : W.WString("") '空名称的复合标签
            '服务器列表
            W.WByte(9) : W.WString("servers") : W.WByte(10) : W.WInt(Entries.Count)
            For Each E In Entries
                ' Tag type 8 is a string; null name or address is written as "".
                W.WByte(8) : W.WString("name") : W.WString(If(E(0), ""))
                W.WByte(8) : W.WString("ip") : W.WString(If(E(1), ""))
                If E.Length > 2 AndAlso Not String.IsNullOrEmpty(E(2)) Then W.WByte(8) : W.WString("icon") : W.WString(E(2))
                If E.Length > 3 AndAlso Not String.IsNullOrEmpty(E(3)) Then W.WByte(8) : W.WString("from") : W.WString(E(3))
                ' Tag type 0 closes the compound for this entry.
                W.WByte(0)
            Next
            '已同步版本
            If Synced IsNot Nothing Then
                ' A list of strings: items carry only their payload, with no type byte or name.
                W.WByte(9) : W.WString("synced") : W.WByte(8) : W.WInt(Synced.Count)
                For Each SName In Synced
                    W.WString(If(SName, ""))
                Next
            End If
            ' Closes the root compound.
            W.WByte(0)
            FileUtils.Write(FilePath, W.ToBytes)
        Catch ex As Exception
            Logger.Warn(ex, $"写入服务器列表失败：{FilePath}", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' The instance's own directory takes precedence and must end with a separator; otherwise the
    ''' path is built under versions, and Nothing is returned when both arguments are empty.
    ''' </summary>
    Public Function McServerVersionFilePath(VersionName As String, IndiePath As String) As String
        '版本的 servers.dat 完整路径
        If Not String.IsNullOrEmpty(IndiePath) Then Return IndiePath & "servers.dat"
        If String.IsNullOrEmpty(VersionName) Then Return Nothing
        Return McFolderSelected & "versions\" & VersionName & "\servers.dat"
    End Function

    ''' <summary>
    ''' Rejects a blank address or one whose key already exists, logging and rethrowing so the
    ''' caller can show the message. The stored address is normalised: with an explicit port it
    ''' becomes host:port with IPv6 in brackets, e.g. "[2001:db8::1]:25566"; without one it is the
    ''' trimmed host, e.g. " a.example " becomes "a.example".
    ''' </summary>
    Public Sub McServerCentralAdd(Name As String, Address As String)
        '在中心列表里按完整地址排重后添加一个服务器
        Try
            Dim Host As String = ""
            Dim Port As Integer = 25565
            Dim HasPort As Boolean = False
            McParseAddress(Address, Host, Port, HasPort)
            ' Host is empty only for a blank address or "[]", because McParseAddress otherwise
            ' keeps the text.
            If String.IsNullOrWhiteSpace(Host) Then Throw New Exception("服务器地址不能为空")
            Dim EntryKey As String = McServerEntryKey(Address)

            '先读取中心列表，已有这个地址就不再添加
            Dim CenterList As List(Of String()) = McServerCentralLoad()
            For Each Existing In CenterList
                If McServerEntryKey(Existing(1)) = EntryKey Then
                    Throw New Exception("列表里已经有这个服务器了")
                End If
            Next
            ' Brackets are added to IPv6 hosts so a later McParseAddress can separate the port
            ' again.
            Dim EntryText As String = If(HasPort, If(Host.Contains(":"), "[" & Host & "]", Host) & ":" & Port.ToString(), Host)
            ' The empty third element means no icon; no "from" field is stored.
            CenterList.Add({If(String.IsNullOrWhiteSpace(Name), EntryText, Name), EntryText, ""})

            '保存，附带当前已记录的版本名单
            McServerSaveFile(McServerCentralPath(), CenterList, McServerSyncedNames())
            Logger.Info($"已向中心列表添加服务器：{EntryText}", LogBehavior.None)
        Catch ex As Exception
            Logger.Warn(ex, "向中心列表添加服务器失败", LogBehavior.ToastIfDebug)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes every entry with the same key, so "A.example" also removes "a.example". Nothing
    ''' happens when the key is empty or nothing matches, and errors are logged, not rethrown.
    ''' </summary>
    Public Sub McServerCentralRemove(Address As String)
        '从中心列表按完整地址删除一个服务器
        Try
            Dim EntryKey As String = McServerEntryKey(Address)
            If EntryKey = "" Then Exit Sub
            Dim CenterList As List(Of String()) = McServerCentralLoad()
            Dim NewList As New List(Of String())()
            For Each Existing In CenterList
                If McServerEntryKey(Existing(1)) <> EntryKey Then NewList.Add(Existing)
            Next
            McServerSaveFile(McServerCentralPath(), NewList, McServerSyncedNames())
            Logger.Info($"已从中心列表删除服务器：{Address}", LogBehavior.None)
        Catch ex As Exception
            Logger.Warn(ex, "从中心列表删除服务器失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

#End Region

#Region "地址工具函数（IPv6、地址种类）"

    ''' <summary>
    ''' Bracketed text or at least two colons counts as IPv6; "host:25565" has one colon and is not.
    ''' </summary>
    Public Function McServerIsIpv6(Address As String) As Boolean
        '判断地址是不是 IPv6（含方括号，或含有多个冒号）
        Dim Text As String = If(Address, "").Trim
        If Text.StartsWith("[") Then Return True
        Return Text.Count(Function(Ch As Char) Ch = ":"c) >= 2
    End Function

    Public Function McServerShortAddress(Address As String) As String
        '把 IPv6 地址缩成带省略号的显示用文本（例：2001:db8::1 => 200...），不是 IPv6 就原样返回
        Dim Text As String = If(Address, "")
        ' Texts of three characters or fewer are returned unchanged.
        If McServerIsIpv6(Text) AndAlso Text.Length > 3 Then Return Text.Substring(0, 3) & "..."
        Return Text
    End Function

    ''' <summary>
    ''' The IPv6 test runs on the raw text before parsing; then dotted digits count as an IP, and
    ''' everything else, including a blank address, is reported as a domain.
    ''' </summary>
    Public Function McServerAddressType(Address As String) As String
        '判断一个地址是 IPv6、IPv4 还是域名
        If McServerIsIpv6(Address) Then Return "IPv6"
        Dim Host As String = ""
        Dim Port As Integer = 25565
        Dim HasPort As Boolean = False
        McParseAddress(Address, Host, Port, HasPort)
        If McIsIpLiteral(Host) Then Return "IP"
        Return "域名"
    End Function

#End Region

#Region "NBT 读写"

    '简单的 NBT 读取器（大端序）
    Private Class McNbtReader
        ''' <summary>
        ''' Bytes are read with no bounds checks; reading past the end throws
        ''' IndexOutOfRangeException, which McReadServerRoot catches and turns into Nothing.
        ''' </summary>
        Private ReadOnly Data As Byte()
        ''' <summary>
        ''' Read cursor, advanced by every Read call.
        ''' </summary>
        Private P As Integer = 0

        Public Sub New(Bytes As Byte())
            Data = Bytes
        End Sub

        ''' <summary>
        ''' Consumes the type byte and the name of the root tag.
        ''' </summary>
        Public Sub SkipRootHeader()
            '跳过根标签的类型和名字
            ReadByte()
            ReadString()
        End Sub

        ''' <summary>
        ''' Reads named tags until a TAG_End (0); a repeated name overwrites the earlier value.
        ''' </summary>
        Public Function ReadCompoundBody() As Dictionary(Of String, Object)
            Dim Result As New Dictionary(Of String, Object)()
            Do
                Dim TagType As Integer = ReadByte()
                If TagType = 0 Then Exit Do
                Dim Name As String = ReadString()
                Result(Name) = ReadPayload(TagType)
            Loop
            Return Result
        End Function

        ''' <summary>
        ''' Byte and short become Integer; byte, int and long arrays are skipped by moving the
        ''' cursor past them and returned as Nothing; unknown types also return Nothing.
        ''' </summary>
        Private Function ReadPayload(TagType As Integer) As Object
            Select Case TagType
                Case 1 : Return ReadByte()
                Case 2 : Return CInt(ReadShort())
                Case 3 : Return ReadInt()
                Case 4 : Return ReadLong()
                Case 5 : Return ReadFloat()
                Case 6 : Return ReadDouble()
                Case 7
                    '字节数组：跳过
                    Dim Length As Integer = ReadInt()
                    P += Length
                    Return Nothing
                Case 8 : Return ReadString()
                Case 9
                    ' A list has one shared element type and an Int count; a count of zero or less
                    ' gives an empty list, since the For loop does not run.
                    Dim ItemType As Integer = ReadByte()
                    Dim Count As Integer = ReadInt()
                    Dim Items As New List(Of Object)()
                    For I As Integer = 1 To Count
                        Items.Add(ReadPayload(ItemType))
                    Next
                    Return Items
                Case 10 : Return ReadCompoundBody()
                Case 11
                    '整数数组：跳过
                    Dim IntCount As Integer = ReadInt()
                    P += IntCount * 4
                    Return Nothing
                Case 12
                    '长整数数组：跳过
                    Dim LongCount As Integer = ReadInt()
                    P += LongCount * 8
                    Return Nothing
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Returns the byte unsigned, 0 to 255.
        ''' </summary>
        Private Function ReadByte() As Integer
            Dim Value As Byte = Data(P)
            P += 1
            Return Value
        End Function

        Private Function ReadShort() As Short
            ' Big-endian: the first byte is the high byte.
            Dim Value As Short = CShort(CInt(Data(P)) << 8 Or Data(P + 1))
            P += 2
            Return Value
        End Function

        Private Function ReadInt() As Integer
            ' Big-endian 32-bit; a first byte of 128 or more sets the sign bit, giving a negative
            ' Integer.
            Dim Value As Integer = CInt(Data(P)) << 24 Or CInt(Data(P + 1)) << 16 Or CInt(Data(P + 2)) << 8 Or Data(P + 3)
            P += 4
            Return Value
        End Function

        Private Function ReadLong() As Long
            Dim High As Long = ReadInt()
            ' The mask keeps the low half unsigned, so a low Int of -1 adds 0xFFFFFFFF instead of
            ' sign-extending over the high half.
            Dim Low As Long = ReadInt() And 4294967295L
            Return High << 32 Or Low
        End Function

        Private Function ReadFloat() As Single
            ' The bytes are reversed because BitConverter reads little-endian order on
            ' little-endian machines.
            Dim Value As Single = BitConverter.ToSingle({Data(P + 3), Data(P + 2), Data(P + 1), Data(P)}, 0)
            P += 4
            Return Value
        End Function

        Private Function ReadDouble() As Double
            Dim Bytes(7) As Byte
            For I As Integer = 0 To 7
                Bytes(I) = Data(P + 7 - I)
            Next
            P += 8
            Return BitConverter.ToDouble(Bytes, 0)
        End Function

        Private Function ReadString() As String
            ' The prefix is a byte count, not a character count, and the bytes are decoded as
            ' UTF-8.
            Dim Length As Integer = ReadShort()
            Dim Value As New String(Encoding.UTF8.GetChars(Data, P, Length))
            P += Length
            Return Value
        End Function
    End Class

    '简单的 NBT 写入器（大端序）
    Private Class McNbtWriter
        ''' <summary>
        ''' Collects the whole file in memory; nothing touches disk until the caller writes ToBytes.
        ''' </summary>
        Private ReadOnly Ms As New MemoryStream()

        ''' <summary>
        ''' Only the low 8 bits are written.
        ''' </summary>
        Public Sub WByte(Value As Integer)
            Ms.WriteByte(CByte(Value And 255))
        End Sub

        ''' <summary>
        ''' Big-endian, high byte first.
        ''' </summary>
        Public Sub WShort(Value As Integer)
            WByte(Value >> 8 And 255)
            WByte(Value And 255)
        End Sub

        Public Sub WInt(Value As Integer)
            WByte(Value >> 24 And 255)
            WByte(Value >> 16 And 255)
            WByte(Value >> 8 And 255)
            WByte(Value And 255)
        End Sub

        ''' <summary>
        ''' The length prefix counts UTF-8 bytes, matching ReadString; Nothing is written as an
        ''' empty string.
        ''' </summary>
        Public Sub WString(Value As String)
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(If(Value, ""))
            WShort(Bytes.Length)
            If Bytes.Length > 0 Then Ms.Write(Bytes, 0, Bytes.Length)
        End Sub

        ''' <summary>
        ''' ToArray returns everything written, whatever the stream position.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Return Ms.ToArray
        End Function
    End Class

#End Region

End Module
End Namespace

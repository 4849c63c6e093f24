/*
 * Runs the MCP server over HTTP against a game directory that the constructor builds under a
 * temporary folder, with mod jars, a save, a resource pack, an options file and a crash report.
 * The constructor points the static McpHostBridge hooks at this folder and at canned game-control
 * replies, turns on every permission, and starts the server on a free port with token "t". Tests
 * send JSON-RPC through Post, Rpc and Call, then check both the structured reply and the files on
 * disk. Dispose stops the server, clears the hooks and deletes the folder, so the next test starts
 * from a fresh tree.
 */
using System.IO.Compression;
using System.Net;
using System.Net.Http;
using System.Net.Http.Json;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text.Json.Nodes;
using LORVARA.Core.App.Configuration;
using LORVARA.Core.Mcp;

namespace LORVARA.Core.Tests;

/// <summary>The MCP server over HTTP on a free loopback port, with the host bridge set over a .minecraft tree made here.</summary>
public class McpServerTests : IDisposable
{
    /// <summary>
    /// One client is shared by every test; each request carries its own headers, so the client
    /// holds no per-test state.
    /// </summary>
    private static readonly HttpClient Http = new();
    private readonly TempDir _temp = new();
    /// <summary>
    /// The instance folder, under versions inside the temporary .minecraft root; the bridge returns
    /// it for both path fields of the instance.
    /// </summary>
    private readonly string _game;
    private readonly string _endpoint;

    /// <summary>
    /// The inline "#mandatory" comments check that the reader skips TOML comments. The game entry
    /// is mandatory with a range, the second entry is optional, and the third is mandatory but no
    /// jar provides it; the listing and analysis tests rely on exactly this split.
    /// </summary>
    private const string LateToml = """
        modLoader="javafml" #mandatory
        [[mods]] #mandatory
        modId="late" #mandatory
        displayName="Late"
        [[dependencies.late]]
        modId="minecraft"
        mandatory=true
        versionRange="[1.20,1.21)"
        [[dependencies.late]]
        modId="jei"
        mandatory=false
        versionRange="[15,)"
        [[dependencies.late]]
        modId="curios"
        mandatory=true
        versionRange="[5,)"
        """;

    public McpServerTests()
    {
        var minecraft = Path.Combine(_temp.Path, ".minecraft");
        _game = Path.Combine(minecraft, "versions", "Fab");
        // One enabled jar and one ending in .old, which the tools count as disabled, so the mod
        // list reports a total of 2 and 1 disabled.
        Write("mods/late.jar", Jar("META-INF/mods.toml", LateToml));
        Write("mods/old.jar.old", Jar("mcmod.info", """[{"modid":"old","name":"Old"}]"""));
        File.SetLastWriteTime(Path.Combine(_game, "mods/old.jar.old"), new DateTime(2020, 1, 1));
        // A single save holding one file: instance info counts 1 save, and the backup zip has
        // exactly one entry.
        Write("saves/World1/level.dat", [1, 2, 3]);
        Write("resourcepacks/pack.zip", [0]);
        // Four keys, two of them starting with "soundCategory", so a "sound" filter returns 2;
        // renderDistance 12 is the old value the set test expects.
        Write("options.txt", "renderDistance:12\nfov:0.0\nsoundCategory_master:1.0\nsoundCategory_music:0.5\n"u8.ToArray());
        // The frames mix JVM internals, loader packages, one plain mod frame, one module-prefixed
        // frame and the loader's main. The crash test expects only two suspects, the package
        // prefixes of the two mod frames. "error" in the description and "OpenGL" in the system
        // details must not raise a GL hint.
        Write("crash-reports/crash-1.txt", """
            Description: Unexpected error
            java.lang.NullPointerException: boom
            	at sun.reflect.X.y(X.java)
            	at jdk.internal.A.b(A.java)
            	at cpw.mods.C.d(C.java)
            	at com.example.mymod.Foo.bar(Foo.java:1)
            	at TRANSFORMER/create@0.5.1.f/com.simibubi.create.Foo.tick(Foo.java:12)
            	at net.fabricmc.loader.impl.launch.knot.KnotClient.main(KnotClient.java:23)
            -- System Details --
            	Backend API: OpenGL 4.6 Mesa
            """u8.ToArray());

        // The hooks are static, so they are set here for every test and nulled in Dispose.
        // LocateInstance returns null for any name except "Fab".
        McpHostBridge.ListInstances = () => ["Fab"];
        McpHostBridge.GetSelectedInstance = () => "Fab";
        McpHostBridge.LocateInstance = name => name == "Fab" ? new InstanceLocation("Fab", _game, _game, "1.20.1", "Forge", "47.2.0") : null;
        McpHostBridge.GetGameState = () => new { running = true, pid = 42 };
        // The launch reply echoes the instance and arguments it received, so a test can see what
        // the tool passed on.
        McpHostBridge.LaunchGameAsync = (instance, extra) => Task.FromResult<object?>(new Dictionary<string, object?> { ["ok"] = true, ["launched"] = instance, ["args"] = extra });
        McpHostBridge.StopGameAsync = () => Task.FromResult<object?>(new Dictionary<string, object?> { ["ok"] = true, ["stopped"] = true });

        var port = TestPorts.FreeTcpPort();
        // The token "t" matches Post's default. All three permission switches start on; the
        // refusal test turns some off during its run.
        foreach (var (key, value) in new (string, object)[] { ("McpEnabled", true), ("McpPort", port), ("McpToken", "t"),
                     ("McpAllowWrite", true), ("McpAllowGameControl", true), ("McpAllowLauncherConfig", true) })
            ConfigService.TrySetValue(key, value);
        // Start reports failure by returning false, and LastError becomes the assertion message.
        Assert.True(McpServerService.Start(), McpServerService.LastError);
        _endpoint = $"http://127.0.0.1:{port}/mcp";
    }

    /// <summary>
    /// The server is stopped before the hooks are cleared and the folder deleted, so no request can
    /// reach a half-torn-down fixture.
    /// </summary>
    public void Dispose()
    {
        McpServerService.Stop();
        McpHostBridge.ListInstances = null;
        McpHostBridge.GetSelectedInstance = null;
        McpHostBridge.LocateInstance = null;
        McpHostBridge.GetGameState = null;
        McpHostBridge.LaunchGameAsync = null;
        McpHostBridge.StopGameAsync = null;
        _temp.Dispose();
    }

    /// <summary>
    /// Paths are relative to the instance folder; any missing parent folders are created first.
    /// </summary>
    private void Write(string relative, byte[] data)
    {
        var path = Path.Combine(_game, relative);
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        File.WriteAllBytes(path, data);
    }

    /// <summary>
    /// Builds a one-entry zip in memory. The inner using closes the archive before ToArray;
    /// ZipArchive writes its central directory on dispose, so reading the stream any earlier would
    /// give an incomplete zip.
    /// </summary>
    private static byte[] Jar(string entry, string text)
    {
        using var stream = new MemoryStream();
        using (var zip = new ZipArchive(stream, ZipArchiveMode.Create))
        using (var writer = new StreamWriter(zip.CreateEntry(entry).Open()))
            writer.Write(text);
        return stream.ToArray();
    }

    /// <summary>
    /// Token defaults to "t"; passing null sends no Authorization header at all. An empty response
    /// body gives null instead of a parse error.
    /// </summary>
    private async Task<(HttpStatusCode Status, JsonNode? Body)> Post(object body, string? token = "t", string? origin = null)
    {
        using var request = new HttpRequestMessage(HttpMethod.Post, _endpoint) { Content = JsonContent.Create(body) };
        if (token != null) request.Headers.Add("Authorization", "Bearer " + token);
        if (origin != null) request.Headers.Add("Origin", origin);
        using var response = await Http.SendAsync(request);
        var text = await response.Content.ReadAsStringAsync();
        return (response.StatusCode, text.Length > 0 ? JsonNode.Parse(text) : null);
    }

    /// <summary>
    /// With id null the anonymous object has no id member, which makes the request a JSON-RPC
    /// notification that expects no answer.
    /// </summary>
    private static object Rpc(string method, object? parameters = null, int? id = 1) => id == null
        ? new { jsonrpc = "2.0", method, @params = parameters }
        : new { jsonrpc = "2.0", id, method, @params = parameters };

    /// <summary>
    /// Arguments default to an empty object. The whole result is returned, so callers can read
    /// isError as well as the content.
    /// </summary>
    private async Task<JsonNode> CallResult(string tool, object? args = null) =>
        (await Post(Rpc("tools/call", new { name = tool, arguments = args ?? new { } }))).Body!["result"]!;

    /// <summary>
    /// Most tests only need the tool's structured payload.
    /// </summary>
    private async Task<JsonNode> Call(string tool, object? args = null) => (await CallResult(tool, args))["structuredContent"]!;

    private static string[] Strings(JsonNode? array) => array!.AsArray().Select(n => (string)n!).ToArray();

    // Job: McpHost routes: a batch answers each request and skips notifications, tools/list has all 32 tools, /health answers.
    [Fact]
    public async Task Server_BatchToolsListAndHealth()
    {
        // Ping is id 1 and tools/list is id 2, so index 1 of the batch reply is the tools/list
        // answer.
        var (status, body) = await Post(new[] { Rpc("ping"), Rpc("tools/list", id: 2), Rpc("notifications/initialized", id: null) });
        Assert.Equal(HttpStatusCode.OK, status);
        var tools = body!.AsArray()[1]!["result"]!["tools"]!.AsArray();
        Assert.Equal(32, tools.Count);
        Assert.Equal("object", (string)tools[0]!["inputSchema"]!["type"]!);
        // A lone notification has nothing to return, so the server answers 202 Accepted.
        Assert.Equal(HttpStatusCode.Accepted, (await Post(Rpc("notifications/initialized", id: null))).Status);
        // An unknown tool name is a JSON-RPC invalid-params error (-32602), not a tool result.
        Assert.Equal(-32602, (int)(await Post(Rpc("tools/call", new { name = "nope" }))).Body!["error"]!["code"]!);
        Assert.Equal(32, (int)JsonNode.Parse(await Http.GetStringAsync(_endpoint.Replace("/mcp", "/health")))!["tools"]!);
    }

    // Job: instance tools: list, info, directory listing.
    [Fact]
    public async Task Instances_ListInfoDirectory()
    {
        var list = await Call("lorvara_list_instances");
        // The loader comes from LocateInstance, and the mod count of 2 includes the disabled .old
        // jar.
        Assert.Equal(("Fab", "Forge", 2), ((string)list["instances"]![0]!["name"]!, (string)list["instances"]![0]!["loader"]!, (int)list["instances"]![0]!["mods"]!));
        Assert.Equal(1, (int)(await Call("lorvara_instance_info"))["directories"]!["saves"]!["count"]!);
        Assert.Equal(2, (int)(await Call("lorvara_list_directory", new { area = "mods" }))["total"]!);
        // An area that climbs out of the instance folder is refused with ok false.
        Assert.False((bool)(await Call("lorvara_list_directory", new { area = "../.." }))["ok"]!);
    }

    // Job: mod tools: list (mods.toml comments, per-dependency ranges, optional ones left out; .old counts as disabled), info, find, enable/disable, move, saves and packs.
    [Fact]
    public async Task Mods_ListInfoFindToggleMove()
    {
        var list = await Call("lorvara_list_mods");
        Assert.Equal((2, 1), ((int)list["total"]!, (int)list["disabled"]!));
        var late = list["mods"]!.AsArray().Single(m => (string)m!["fileName"]! == "late.jar")!;
        Assert.Equal("late", (string)late["modId"]!);
        // Only mandatory dependencies appear, each with its version range; the optional entry is
        // left out.
        Assert.Equal(["minecraft [1.20,1.21)", "curios [5,)"], Strings(late["depends"]));
        Assert.Equal("Late", (string)(await Call("lorvara_mod_info", new { fileName = "late.jar" }))["name"]!);
        // "lat" matches only late.jar, so find works on partial names.
        Assert.Equal(1, (int)(await Call("lorvara_find_mod", new { query = "lat" }))["count"]!);
        Assert.Equal("World1", (string)(await Call("lorvara_list_saves"))["saves"]![0]!["name"]!);
        Assert.Equal("pack.zip", (string)(await Call("lorvara_list_resourcepacks"))["resourcepacks"]![0]!["name"]!);

        // Enabling takes the plain name: old.jar.old is renamed to old.jar, as the folder check
        // below shows.
        Assert.Equal("old.jar", (string)(await Call("lorvara_enable_mod", new { fileName = "old.jar" }))["fileName"]!);
        Assert.True((bool)(await Call("lorvara_disable_mod", new { fileName = "late.jar" }))["changed"]!);
        // Disabling renamed the jar to late.jar.disabled, and that new name is what gets moved
        // into a folder the tool creates under the instance.
        Assert.True((bool)(await Call("lorvara_move_mod", new { fileName = "late.jar.disabled", targetDirectory = "mods-backup" }))["ok"]!);
        Assert.Equal(["old.jar"], Directory.GetFiles(Path.Combine(_game, "mods")).Select(f => Path.GetFileName(f)).ToArray());
        Assert.True(File.Exists(Path.Combine(_game, "mods-backup", "late.jar.disabled")));
    }

    // Job: trash tools: a soft delete is listed with its deletion time, restored, and cleaned.
    [Fact]
    public async Task Trash_ListRestoreClean()
    {
        // A delete without further options is soft (hard false) and moves the file to the trash.
        Assert.False((bool)(await Call("lorvara_delete_mod", new { fileName = "old.jar.old" }))["hard"]!);
        var entry = (await Call("lorvara_list_trash"))["entries"]![0]!;
        // The batch name is a timestamp; deletedAt must be the same moment in display format.
        var batch = DateTime.ParseExact((string)entry["batch"]!, "yyyyMMdd-HHmmss", null);
        Assert.Equal(batch.ToString("yyyy-MM-dd HH:mm:ss"), (string)entry["deletedAt"]!);

        Assert.True((bool)(await Call("lorvara_restore", new { trashPath = (string)entry["trashPath"]! }))["ok"]!);
        Assert.True(File.Exists(Path.Combine(_game, "mods", "old.jar.old")));
        // The restored file is no longer in the trash, so cleaning everything (keepDays 0) removes
        // just late.jar.
        await Call("lorvara_delete_mod", new { fileName = "late.jar" });
        Assert.Equal(1, (int)(await Call("lorvara_clean_trash", new { keepDays = 0 }))["removedFiles"]!);
    }

    // Job: game options: get one key, list with a filter, set with a backup that a second set does not replace.
    [Fact]
    public async Task GameOptions_GetFilterSet()
    {
        Assert.Equal("0.0", (string)(await Call("lorvara_game_option_get", new { key = "fov" }))["value"]!);
        var filtered = await Call("lorvara_game_option_get", new { filter = "sound" });
        // Both sound keys come back, and truncated false shows no limit cut them off.
        Assert.Equal((2, false), ((int)filtered["returned"]!, (bool)filtered["truncated"]!));

        // The reply carries the old value and the path of a backup that still holds the file's
        // earlier text.
        var set = await Call("lorvara_game_option_set", new { key = "renderDistance", value = "8" });
        Assert.Equal("12", (string)set["oldValue"]!);
        Assert.Contains("renderDistance:12", File.ReadAllText((string)set["backup"]!));
        Assert.Contains("renderDistance:8", File.ReadAllText(Path.Combine(_game, "options.txt")));
        // A second change in the same second keeps the first backup's content.
        await Call("lorvara_game_option_set", new { key = "fov", value = "0.5" });
        // The path from the first call is read again after the fov change.
        Assert.Contains("renderDistance:12", File.ReadAllText((string)set["backup"]!));
    }

    // Job: save backups: all saves zipped when no save is named, then listed.
    [Fact]
    public async Task Backups_MakeAndList()
    {
        var backup = await Call("lorvara_backup_saves");
        // With no save named, every save is zipped; entry paths start at the save's own folder.
        using (var zip = ZipFile.OpenRead((string)backup["path"]!))
            Assert.Equal("World1/level.dat", Assert.Single(zip.Entries).FullName);
        Assert.Equal(1, (int)(await Call("lorvara_list_backups"))["count"]!);
    }

    // Job: lorvara_install_mod. http and non-jar links are refused. On Linux the test can trust its own certificate
    // (user root store, removed afterwards), so a jar is also served over https on loopback: a wrong SHA-256 is refused, then it installs without one.
    [Fact]
    public async Task InstallMod_RefusesHttp_InstallsOverHttps()
    {
        // Plain http is refused before any download, and the error mentions https.
        Assert.Contains("https", (string)(await Call("lorvara_install_mod", new { url = "http://127.0.0.1/x.jar" }))["error"]!);
        // A link that does not end in .jar is refused with an error naming .jar.
        Assert.Contains(".jar", (string)(await Call("lorvara_install_mod", new { url = "https://127.0.0.1/x.zip" }))["error"]!);
        if (!OperatingSystem.IsLinux()) return; // Windows asks the user before a root certificate is added.

        var jar = Jar("fabric.mod.json", """{"id":"newmod","version":"1.0"}""");
        // A 2048-bit RSA self-signed certificate, valid from a day before now to a day after, with
        // loopback as an IP subject alternative name so name checking passes for an IP URL.
        using var key = RSA.Create(2048);
        var request = new CertificateRequest("CN=lorvara-test", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var san = new SubjectAlternativeNameBuilder();
        san.AddIpAddress(IPAddress.Loopback);
        request.CertificateExtensions.Add(san.Build());
        using var made = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(1));
        // The server copy is reloaded from a PFX export so it carries the private key for
        // SslStream; the trusted copy from RawData holds only the public certificate.
        using var cert = X509CertificateLoader.LoadPkcs12(made.Export(X509ContentType.Pfx), null);
        using var trusted = X509CertificateLoader.LoadCertificate(made.RawData);
        // The current user's root store; the certificate is removed in finally even when an
        // assertion fails.
        using var store = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
        store.Open(OpenFlags.ReadWrite);
        store.Add(trusted);
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        try
        {
            // Serves exactly two connections, one per install call. Each request is read once
            // without parsing, then answered with a fixed 200 and Connection: close.
            var serve = Task.Run(async () =>
            {
                for (var i = 0; i < 2; i++)
                {
                    using var client = await listener.AcceptTcpClientAsync();
                    using var tls = new SslStream(client.GetStream());
                    await tls.AuthenticateAsServerAsync(cert);
                    _ = await tls.ReadAsync(new byte[8192]);
                    await tls.WriteAsync(System.Text.Encoding.ASCII.GetBytes($"HTTP/1.1 200 OK\r\nContent-Length: {jar.Length}\r\nConnection: close\r\n\r\n"));
                    await tls.WriteAsync(jar);
                }
            });
            var url = $"https://127.0.0.1:{((IPEndPoint)listener.LocalEndpoint).Port}/newmod.jar";
            // The hash "00" cannot match the jar, so the install is refused; the final folder
            // check shows nothing was saved.
            Assert.Contains("SHA-256", (string)(await Call("lorvara_install_mod", new { url, sha256 = "00" }))["error"]!);
            // Without a hash the download is accepted, and the mod ID is read from the jar's
            // fabric.mod.json.
            var installed = await Call("lorvara_install_mod", new { url });
            Assert.Equal("newmod", (string)installed["modId"]!);
            // Awaiting the server task confirms both calls actually connected.
            await serve;
            // The new jar is saved under the URL's file name beside the two original files.
            Assert.Equal(["late.jar", "newmod.jar", "old.jar.old"], Directory.GetFiles(Path.Combine(_game, "mods")).Select(f => Path.GetFileName(f)).Order().ToArray());
        }
        finally
        {
            store.Remove(trusted);
            listener.Stop();
        }
    }

    // Job: analysis tools: instance check-up, mod analysis, crash analysis (one-word JVM packages and loaders are not
    // suspects, a module-prefixed frame is read).
    [Fact]
    public async Task Analysis_InstanceModsCrash()
    {
        var instance = await Call("lorvara_analyze_instance");
        // The mandatory dependency that no jar provides shows up as a missing-dependency issue.
        Assert.Contains(instance["issues"]!.AsArray(), i => (string)i!["code"]! == "missing-dependency" && ((string)i["title"]!).Contains("curios"));
        var mods = await Call("lorvara_analyze_mods");
        Assert.Equal("curios", (string)Assert.Single(mods["missingDependencies"]!.AsArray())!["dependency"]!);
        // Instance version 1.20.1 falls inside the game range [1.20,1.21), so no mismatch is
        // reported.
        Assert.Empty(mods["versionMismatch"]!.AsArray());
        var crash = await Call("lorvara_analyze_crash");
        Assert.Equal(["com.example", "com.simibubi"], Strings(crash["suspectMods"]));
        // The type is the short class name taken from the fully qualified exception line.
        Assert.Equal("NullPointerException", (string)crash["exceptionType"]!);
        // "OpenGL" in the system details and "error" in the description are no GL failure.
        Assert.DoesNotContain(crash["hints"]!.AsArray(), h => ((string)h!["title"]!).Contains("OpenGL"));
    }

    // Job: game control through the host: launch, stop, status.
    [Fact]
    public async Task GameControl_LaunchStopStatus()
    {
        var launch = await Call("lorvara_launch_game", new { extraArgs = new[] { "-Dx=1" } });
        // No instance was named, and the bridge echoes what it received, so the tool passed none
        // on.
        Assert.Null(launch["launched"]);
        Assert.Equal(["-Dx=1"], Strings(launch["args"]));
        Assert.True((bool)(await Call("lorvara_stop_game"))["stopped"]!);
        var status = await Call("lorvara_game_status");
        // Pid 42 comes from GetGameState and the instance from GetSelectedInstance.
        Assert.Equal((42, "Fab"), ((int)status["state"]!["pid"]!, (string)status["currentInstance"]!));
    }

    // Job: launcher tools: info, log tail, config get/list/set, server status.
    [Fact]
    public async Task Launcher_InfoLogConfigStatus()
    {
        Assert.Equal(App.Basics.VersionName, (string)(await Call("lorvara_launcher_info"))["version"]!);
        // Looks for at least one INF line with the start message, which the constructor's Start is
        // expected to have logged.
        Assert.True((int)(await Call("lorvara_log_tail", new { filter = "MCP 服务已启动", level = "INF" }))["returned"]! >= 1);
        Assert.Equal(McpServerService.Snapshot().Port, (int)(await Call("lorvara_config_get", new { key = "McpPort" }))["value"]!);
        // The token key cannot be read back through the tool.
        Assert.False((bool)(await Call("lorvara_config_get", new { key = "McpToken" }))["ok"]!);
        Assert.Contains("McpPort", Strings((await Call("lorvara_config_list", new { prefix = "Mcp" }))["keys"]));
        // Config is process-wide, so the old value is put back after the test.
        var before = App.Config.Discord.AppId;
        Assert.True((bool)(await Call("lorvara_config_set", new { key = "DiscordAppId", value = "424242" }))["changed"]!);
        Assert.Equal("424242", App.Config.Discord.AppId);
        // A lower-case key reaches the same setting, so keys match case-insensitively.
        await Call("lorvara_config_set", new { key = "discordappid", value = "434343" });
        Assert.Equal("434343", App.Config.Discord.AppId);
        ConfigService.TrySetValue("DiscordAppId", before);
        var status = await Call("lorvara_server_status");
        Assert.Equal((true, 32), ((bool)status["running"]!, (int)status["toolCount"]!));
    }

    // Job: refusals: no or wrong token gives 401, a page of another site gets 403 even without a token set,
    // a write tool with AllowWrite off is an error, a protected key is not set.
    [Fact]
    public async Task Refusals_TokenWritePermissionProtectedKey()
    {
        // A missing token and a wrong token both get 401.
        Assert.Equal(HttpStatusCode.Unauthorized, (await Post(Rpc("tools/list"), token: null)).Status);
        Assert.Equal(HttpStatusCode.Unauthorized, (await Post(Rpc("tools/list"), token: "x")).Status);

        // An empty token means no token is needed. A page from another origin is still refused
        // with 403, while the server's own origin and a request with no Origin header get 200.
        ConfigService.TrySetValue("McpToken", "");
        Assert.Equal(HttpStatusCode.Forbidden, (await Post(Rpc("tools/list"), token: null, origin: "https://example.com")).Status);
        Assert.Equal(HttpStatusCode.OK, (await Post(Rpc("tools/list"), token: null, origin: new Uri(_endpoint).GetLeftPart(UriPartial.Authority))).Status);
        Assert.Equal(HttpStatusCode.OK, (await Post(Rpc("tools/list"), token: null)).Status);

        // The permission switch is protected: setting it through the tool fails, and the value
        // stays true.
        Assert.False((bool)(await Call("lorvara_config_set", new { key = "McpAllowGameControl", value = "false" }))["ok"]!);
        Assert.True(App.Config.Mcp.AllowGameControl);

        ConfigService.TrySetValue("McpAllowWrite", false);
        // With writes off the call still returns a result, flagged isError rather than a JSON-RPC
        // error, and the jar stays in place.
        Assert.True((bool)(await CallResult("lorvara_disable_mod", new { fileName = "late.jar" }))["isError"]!);
        Assert.True(File.Exists(Path.Combine(_game, "mods", "late.jar")));
    }
}

/*
 * Runs the MCP server as a stand-alone process over a .minecraft folder given on the command line.
 * Main checks the arguments and fills McpHostBridge with three callbacks that answer instance
 * questions from the folder's versions directory. It then writes the port and token through
 * ConfigService, starts McpServerService, blocks until Ctrl+C and stops the server. ListInstances
 * and Locate rescan the disk on every call, so instances added while the server runs are still
 * found.
 */
using System.Text.Json.Nodes;
using LORVARA.Core.App.Configuration;
using LORVARA.Core.Mcp;
using LORVARA.Core.Minecraft.Mod;

namespace LORVARA.Core.Example;

/// <summary>
/// 库的示例：扮演启动器，把命令行给的 .minecraft 文件夹交给 MCP 服务，一直运行到 Ctrl+C。
/// 用法：LORVARA.Core.Example &lt;.minecraft 路径&gt; [端口] [口令]
/// </summary>
internal static class Program
{
    private static int Main(string[] args)
    {
        // Exit codes are 2 for a missing or non-existent folder, 1 when the server fails to start,
        // and 0 after Ctrl+C.
        if (args.Length == 0 || !Directory.Exists(args[0]))
        {
            Console.Error.WriteLine("用法：LORVARA.Core.Example <.minecraft 路径> [端口，默认 47836] [口令，默认不设]");
            return 2;
        }
        var minecraft = Path.GetFullPath(args[0]);

        // 启动器的部分：实例是 versions 下带版本 JSON 的文件夹，选中的是第一个。
        McpHostBridge.ListInstances = () => ListInstances(minecraft);
        McpHostBridge.LocateInstance = name => Locate(minecraft, name);
        // The selected instance is the first name in case-insensitive order, or null when there
        // are no instances.
        McpHostBridge.GetSelectedInstance = () => ListInstances(minecraft).FirstOrDefault();

        // These writes go through ConfigService.Set, which saves them to Config.json at once.
        // int.Parse throws on a non-numeric port argument before the server starts.
        ConfigService.Set("McpEnabled", true);
        ConfigService.Set("McpPort", args.Length > 1 ? int.Parse(args[1]) : 47836);
        ConfigService.Set("McpToken", args.Length > 2 ? args[2] : "");
        if (!McpServerService.Start())
        {
            Console.Error.WriteLine("启动失败：" + McpServerService.LastError);
            return 1;
        }
        Console.WriteLine($"MCP 服务已启动：{McpServerService.EndpointUrl(McpServerService.Snapshot())}，" +
                          $"{McpServerService.Catalog.Tools.Count} 个工具。按 Ctrl+C 退出。");

        using var exit = new ManualResetEventSlim();
        // Setting e.Cancel keeps Ctrl+C from ending the process, so Wait returns and Stop still
        // runs.
        Console.CancelKeyPress += (_, e) => { e.Cancel = true; exit.Set(); };
        exit.Wait();
        McpServerService.Stop();
        return 0;
    }

    /// <summary>
    /// An instance is a folder under versions that holds a JSON named after itself, for example
    /// versions/abc/abc.json. Folders without that file are skipped, and the result is empty when
    /// versions is missing.
    /// </summary>
    private static List<string> ListInstances(string minecraft)
    {
        var versions = Path.Combine(minecraft, "versions");
        if (!Directory.Exists(versions)) return [];
        return Directory.EnumerateDirectories(versions).Select(d => Path.GetFileName(d))
            .Where(name => File.Exists(Path.Combine(versions, name, name + ".json")))
            .Order(StringComparer.OrdinalIgnoreCase).ToList();
    }

    /// <summary>从版本 JSON 读出 MC 版本和加载器；版本文件夹里有自己的 mods 或 saves 时算作版本隔离。</summary>
    private static InstanceLocation? Locate(string minecraft, string name)
    {
        // Unknown names return null before any file is read.
        if (!ListInstances(minecraft).Contains(name)) return null;
        var directory = Path.Combine(minecraft, "versions", name);
        var version = JsonNode.Parse(File.ReadAllText(Path.Combine(directory, name + ".json"))) as JsonObject;
        // The game version is inheritsFrom when present, otherwise id, and otherwise the folder
        // name.
        var mcVersion = (string?)version?["inheritsFrom"] ?? (string?)version?["id"] ?? name;
        // Library entries without a name become an empty string rather than being dropped. A
        // missing libraries array gives an empty sequence.
        var libraries = (version?["libraries"] as JsonArray)?.Select(l => (string?)l?["name"] ?? "") ?? [];
        var profile = ModLoaderRules.BuildProfile(libraries, mcVersion);
        var isolated = Directory.Exists(Path.Combine(directory, "mods")) || Directory.Exists(Path.Combine(directory, "saves"));
        // The game directory is the version folder when isolated and the .minecraft root
        // otherwise. The loader text is empty unless the profile is known.
        return new InstanceLocation(name, directory, isolated ? directory : minecraft, mcVersion,
            profile.IsKnown ? ModLoaderRules.LoaderDisplay(profile) : "", profile.Loaders.Values.FirstOrDefault());
    }
}

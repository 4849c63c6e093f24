/*
 * Opens an archive and tries a fixed chain of format readers; the first one that returns metadata
 * wins. Each reader looks for one known entry, which ReadEntry reads as UTF-8 and caps at 65536
 * characters. The reader returns null when its entry is absent or unusable, which passes control
 * to the next reader. Any exception during the whole read turns into a null result for the file.
 */
using System.IO.Compression;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using LORVARA.Core.Utils;

namespace LORVARA.Core.Mcp.Analysis;

/// <summary>
/// Mod jar 元数据读取,覆盖 Fabric / Forge / NeoForge / Quilt / LiteLoader / 资源包(pack.mcmeta)。
/// 用于 MCP 的 Mod 库与包验证;也可在 UI 层复用。
/// </summary>
public static class ModJarReader
{
    private static readonly string[] ModExtensions = [".jar", ".litemod", ".zip"];

    /// <summary>文件名（不含目录）是否像是内容包归档（.jar/.litemod/.zip,含 .disabled 停用）。</summary>
    public static bool LooksLikeArchive(string path)
    {
        // The disabled suffix is removed wherever it appears, ignoring case, so a name like
        // "x.jar" plus that suffix is still checked as "x.jar".
        var name = path.Replace(ModDirectoryScanner.DisabledSuffix, "", StringComparison.OrdinalIgnoreCase);
        return ModExtensions.Any(ext => name.EndsWith(ext, StringComparison.OrdinalIgnoreCase));
    }

    public static JarMetadata? Read(string jarPath)
    {
        try
        {
            // FileShare.ReadWrite lets the archive be opened even while another process holds it
            // open for writing.
            using var stream = new FileStream(jarPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            using var archive = new ZipArchive(stream, ZipArchiveMode.Read);

            // Order decides which format wins when several metadata files coexist. NeoForge's toml
            // is tried before the plain Forge one, and the manifest is the last fallback.
            return ReadFabric(archive)
                   ?? ReadQuilt(archive)
                   ?? ReadForgeToml(archive, "META-INF/neoforge.mods.toml", "NeoForge")
                   ?? ReadForgeToml(archive, "META-INF/mods.toml", "Forge")
                   ?? ReadMcModInfo(archive)
                   ?? ReadLiteLoader(archive)
                   ?? ReadPackMeta(archive, jarPath)
                   ?? ReadVersionJson(archive)
                   ?? ReadManifest(archive);
        }
        catch (Exception)
        {
            // A missing file, a corrupt zip or any other failure gives the same result as an
            // archive with no recognized metadata.
            return null;
        }
    }

    private static JarMetadata? ReadFabric(ZipArchive archive)
    {
        var text = ReadEntry(archive, "fabric.mod.json");
        if (text is null) return null;
        if (TryParseJson(text) is not JsonObject root) return null;

        var depends = new List<string>();
        var breaks = new List<string>();
        // Each map entry becomes "id range", for example "fabricloader >=0.15"; see
        // CollectDependencyMap.
        CollectDependencyMap(root["depends"] as JsonObject, depends);
        CollectDependencyMap(root["breaks"] as JsonObject, breaks);

        var entries = new List<string>();
        if (root["entrypoints"] is JsonObject entrypoints)
        {
            // Only array-valued entrypoint sides are read. Plain values become "side: value", and
            // object items are written as their JSON text.
            foreach (var (side, value) in entrypoints)
            {
                if (value is JsonArray list)
                {
                    foreach (var item in list)
                        entries.Add(item is JsonValue ? $"{side}: {item}" : $"{side}: {item?.ToJsonString()}");
                }
            }
        }

        return new JarMetadata
        {
            ModId = GetString(root["id"]),
            Name = GetString(root["name"]),
            Version = GetString(root["version"]),
            Description = GetString(root["description"]),
            Authors = JoinAuthors(root["authors"]),
            Loader = "Fabric",
            McVersion = ExtractMcVersion(depends),
            Entry = string.Join("; ", entries.Take(4)),
            Depends = depends,
            Breaks = breaks,
            Source = "fabric.mod.json"
        };
    }

    private static JarMetadata? ReadQuilt(ZipArchive archive)
    {
        var text = ReadEntry(archive, "quilt.mod.json");
        if (text is null) return null;
        if (TryParseJson(text) is not JsonObject root) return null;
        var loader = root["quilt_loader"] as JsonObject;
        // A quilt.mod.json without a quilt_loader object yields null, so the chain moves on to the
        // Forge readers.
        if (loader is null) return null;

        var depends = new List<string>();
        if (loader["depends"] is JsonArray list)
        {
            foreach (var item in list)
            {
                if (item is JsonObject o)
                    depends.Add((GetString(o["id"]) + " " + GetString(o["versions"])).Trim());
            }
        }

        return new JarMetadata
        {
            ModId = GetString(loader["id"]),
            Name = GetString(loader["metadata"]?["name"]),
            Version = GetString(loader["version"]),
            Description = GetString(loader["metadata"]?["description"]),
            Authors = JoinAuthors(loader["metadata"]?["contributors"]),
            Loader = "Quilt",
            McVersion = ExtractMcVersion(depends),
            Depends = depends,
            Source = "quilt.mod.json"
        };
    }

    private static JarMetadata? ReadForgeToml(ZipArchive archive, string entryName, string loader)
    {
        var text = ReadEntry(archive, entryName);
        if (text is null) return null;

        // The toml is read line by line with just enough TOML handling for key = value pairs,
        // table headers and triple-quoted strings.
        string modId = "", name = "", version = "", description = "", authors = "";
        var depends = new List<string>();
        var section = "";
        // 依赖表里 modId 写在 versionRange、mandatory 前面，整张表读完才能记下；mandatory=false（NeoForge 写 type 不是 required）的依赖不记。
        string depId = "", depRange = "";
        var depMandatory = true;

        void Assign(string n, string v)
        {
            // Only the "mods" table fills the fields, and the first value of each key wins, so a
            // second [[mods]] entry cannot overwrite the first. Any table whose name starts with
            // "dependencies" collects one dependency, added to Depends when its table ends.
            if (section == "mods")
            {
                switch (n)
                {
                    case "modId" when modId.Length == 0: modId = v; break;
                    case "displayName" when name.Length == 0: name = v; break;
                    case "version" when version.Length == 0: version = v; break;
                    case "description" when description.Length == 0: description = v; break;
                    case "authors" when authors.Length == 0: authors = v; break;
                }
            }
            else if (section.StartsWith("dependencies", StringComparison.OrdinalIgnoreCase))
            {
                switch (n)
                {
                    case "modId": depId = v; break;
                    case "versionRange": depRange = v; break;
                    // Any value other than exactly "false" counts as mandatory. If both mandatory
                    // and type appear, the later line decides.
                    case "mandatory": depMandatory = v != "false"; break;
                    // Only "required" keeps the dependency; any other type such as optional drops
                    // it.
                    case "type": depMandatory = v.Equals("required", StringComparison.OrdinalIgnoreCase); break;
                }
            }
        }

        void EndDependency()
        {
            // Example: a table with modId="minecraft" and versionRange="[1.20,1.21)" adds
            // "minecraft [1.20,1.21)". A missing range leaves "minecraft " with a trailing space,
            // which ExtractMcVersion reads as an empty version.
            if (depId.Length > 0 && depMandatory) depends.Add(depId + " " + depRange);
            depId = depRange = "";
            depMandatory = true;
        }

        // While inMulti is set, lines belong to a triple-quoted value opened for multiKey and are
        // collected in buffer.
        bool inMulti = false;
        string multiKey = "";
        var buffer = new System.Text.StringBuilder();

        foreach (var raw in text.Split('\n'))
        {
            var line = raw.TrimEnd('\r').Trim();

            if (inMulti)
            {
                if (line.Contains("\"\"\"", StringComparison.Ordinal))
                {
                    // Only the text before the closing quotes is kept; anything after them on that
                    // line is dropped.
                    buffer.Append(' ').Append(line.Substring(0, line.IndexOf("\"\"\"", StringComparison.Ordinal)));
                    var value = buffer.ToString().Trim();
                    // Only a multi-line description is kept, by the same table and first-value rule
                    // as Assign; other triple-quoted values are read past and dropped.
                    if (multiKey == "description") Assign(multiKey, value);
                    inMulti = false;
                    buffer.Clear();
                }
                else
                {
                    // Lines are trimmed and joined with single spaces, so the stored value loses
                    // its line breaks and indentation.
                    buffer.Append(' ').Append(line);
                }
                continue;
            }

            // Blank and comment lines are skipped only outside a multi-line string, because that
            // branch is handled above.
            if (line.Length == 0 || line.StartsWith('#'))
                continue;
            // Array tables such as [[mods]] and [[dependencies.x]] are handled the same as plain
            // tables. Each header first closes any pending dependency.
            if (line.StartsWith("[[", StringComparison.Ordinal))
            {
                EndDependency();
                // A trailing comment is cut before the brackets are trimmed, so "[[mods]] # main"
                // becomes "mods".
                section = StripComment(line).Trim('[', ']');
                continue;
            }
            if (line.StartsWith('['))
            {
                EndDependency();
                section = StripComment(line).Trim('[', ']');
                continue;
            }

            var eq = line.IndexOf('=');
            // Lines without '=' or starting with '=' are ignored. The key ends at the first '=',
            // so values may contain '='.
            if (eq <= 0) continue;
            var key = line.Substring(0, eq).Trim();
            var rawValue = line.Substring(eq + 1).Trim();
            if (rawValue.StartsWith("\"\"\"", StringComparison.Ordinal))
            {
                var after = rawValue.Substring(3);
                var end = after.IndexOf("\"\"\"", StringComparison.Ordinal);
                if (end >= 0)
                {
                    // Opening and closing quotes on one line give the inner text directly.
                    Assign(key, after.Substring(0, end).Trim());
                }
                else
                {
                    inMulti = true;
                    multiKey = key;
                    // The text after the opening quotes starts the buffer, and reading continues
                    // on later lines.
                    buffer.Clear().Append(after);
                }
            }
            else
            {
                Assign(key, Unquote(rawValue));
            }
        }

        // Closes the last dependency table, which no following header would end.
        EndDependency();
        // Returning null when neither an id nor a display name was found lets the chain try the
        // next format.
        if (modId.Length == 0 && name.Length == 0) return null;
        return new JarMetadata
        {
            ModId = modId,
            Name = name.Length > 0 ? name : modId,
            Version = version,
            Description = description,
            Authors = authors,
            Loader = loader,
            McVersion = ExtractMcVersion(depends),
            Depends = depends,
            Source = entryName
        };
    }

    private static JarMetadata? ReadMcModInfo(ZipArchive archive)
    {
        var text = ReadEntry(archive, "mcmod.info");
        if (text is null) return null;

        // Accepts three shapes: a top-level array, an object with a modList array, or a single mod
        // object. Only the first mod is used.
        JsonObject? first = TryParseJson(text) switch
        {
            JsonArray { Count: > 0 } list => list[0] as JsonObject,
            JsonObject o when o["modList"] is JsonArray modList && modList.Count > 0 => modList[0] as JsonObject,
            JsonObject o => o,
            _ => null
        };
        if (first is null) return null;

        var mcversion = GetString(first["mcversion"]);
        // An empty mcversion falls back to acceptedMinecraftVersions.
        if (mcversion.Length == 0) mcversion = GetString(first["acceptedMinecraftVersions"]);

        return new JarMetadata
        {
            ModId = GetString(first["modid"]),
            Name = GetString(first["name"]),
            Version = GetString(first["version"]),
            Description = GetString(first["description"]),
            Authors = JoinAuthors(first["authorList"]) is { Length: > 0 } a ? a : GetString(first["author"]),
            Loader = "Forge",
            McVersion = mcversion,
            Entry = GetString(first["entrypoint"]),
            Source = "mcmod.info"
        };
    }

    private static JarMetadata? ReadLiteLoader(ZipArchive archive)
    {
        var text = ReadEntry(archive, "litemod.json");
        if (text is null) return null;
        if (TryParseJson(text) is not JsonObject root) return null;

        return new JarMetadata
        {
            ModId = GetString(root["name"]),
            Name = GetString(root["name"]),
            Version = GetString(root["version"]),
            Description = GetString(root["description"]),
            Authors = GetString(root["author"]),
            Loader = "LiteLoader",
            McVersion = GetString(root["mcversion"]),
            Source = "litemod.json"
        };
    }

    private static JarMetadata? ReadPackMeta(ZipArchive archive, string path)
    {
        var text = ReadEntry(archive, "pack.mcmeta");
        if (text is null) return null;
        if (TryParseJson(text) is not JsonObject root)
            return null;

        string description = GetString((root["pack"] as JsonObject)?["description"]);
        // A pack counts as a shader pack if it has a shaders/ directory entry or any entry whose
        // path starts with shaders/, ignoring case.
        bool hasShaders = archive.GetEntry("shaders/") is not null
                          || archive.Entries.Any(e => e.FullName.StartsWith("shaders/", StringComparison.OrdinalIgnoreCase));

        return new JarMetadata
        {
            // A pack is named by its archive file, without a disabled suffix or the extension.
            Name = Path.GetFileNameWithoutExtension(ModDirectoryScanner.StripDisabledSuffix(path)),
            Description = description,
            Loader = hasShaders ? "Shader" : "ResourcePack",
            Source = "pack.mcmeta"
        };
    }

    private static JarMetadata? ReadVersionJson(ZipArchive archive)
    {
        // 服务端/客户端版本文件
        var text = ReadEntry(archive, "version.json");
        if (text is null) return null;
        if (TryParseJson(text) is not JsonObject root) return null;
        return new JarMetadata
        {
            Name = GetString(root["name"]),
            Version = GetString(root["id"]),
            Loader = "Vanilla",
            McVersion = GetString(root["id"]),
            Source = "version.json"
        };
    }

    private static JarMetadata? ReadManifest(ZipArchive archive)
    {
        var text = ReadEntry(archive, "META-INF/MANIFEST.MF");
        if (text is null) return null;
        // Implementation headers are preferred over Specification headers.
        var title = FindHeader("Implementation-Title") ?? FindHeader("Specification-Title");
        var version = FindHeader("Implementation-Version") ?? FindHeader("Specification-Version");
        var mainClass = FindHeader("Main-Class");
        // A manifest with neither a title nor a Main-Class yields null, the final null of the
        // chain.
        if (title is null && mainClass is null) return null;
        return new JarMetadata
        {
            Name = title ?? "",
            Version = version ?? "",
            Loader = "Unknown",
            Entry = mainClass ?? "",
            Source = "META-INF/MANIFEST.MF"
        };

        string? FindHeader(string key)
        {
            // Multiline mode anchors the key at a line start. Only the first physical line of a
            // header value is captured, and the captured text can end with '\r', which Trim
            // removes.
            var match = Regex.Match(text, "^" + Regex.Escape(key) + @"\s*:\s*(.+)$",
                RegexOptions.IgnoreCase | RegexOptions.Multiline);
            return match.Success ? match.Groups[1].Value.Trim() : null;
        }
    }

    private static string? ReadEntry(ZipArchive archive, string name)
    {
        var entry = archive.GetEntry(name);
        if (entry is null) return null;
        using var stream = entry.Open();
        using var reader = new StreamReader(stream, System.Text.Encoding.UTF8, detectEncodingFromByteOrderMarks: true);
        var text = reader.ReadToEnd();
        // Text past 65536 characters is cut off. A cut JSON file then fails to parse, and its
        // reader returns null.
        return text.Length > 65536 ? text[..65536] : text;
    }

    private static JsonNode? TryParseJson(string text)
    {
        // Only JsonException is caught here; other exceptions reach the catch in Read.
        try { return JsonNode.Parse(text, JsonCompat.NodeOptions, JsonCompat.DocumentOptions); }
        catch (JsonException) { return null; }
    }

    private static string GetString(JsonNode? node)
    {
        // Strings come back as they are and a JSON null string as "". Numbers and booleans come
        // back as their JSON text with outer quotes trimmed, for example 2 as "2". Objects and
        // arrays come back as JSON text, and a null node as "".
        if (node is JsonValue jv)
            return jv.TryGetValue<string>(out var s) ? s ?? "" : jv.ToJsonString().Trim('"');
        return node?.ToJsonString() ?? "";
    }

    private static string JoinAuthors(JsonNode? node)
    {
        if (node is null) return "";
        // Shapes handled: a plain value, an array of strings or of objects with name (falling back
        // to id) with empty results dropped, or an object map rendered as "key: value" pairs
        // joined by ", ".
        if (node is JsonValue) return GetString(node);
        if (node is JsonArray arr)
            return string.Join(", ", arr.Select(item =>
                item switch
                {
                    JsonObject o => GetString(o["name"]) is { Length: > 0 } n ? n : GetString(o["id"]),
                    _ => GetString(item)
                }).Where(s => s.Length > 0));
        if (node is JsonObject obj)
            return string.Join(", ", obj.Select(kv => kv.Key + ": " + GetString(kv.Value)));
        return "";
    }

    private static string ExtractMcVersion(IEnumerable<string> depends)
    {
        // Takes the first entry whose text starts with "minecraft", ignoring case, and returns
        // what follows its first space. For example, "minecraft >=1.20" gives ">=1.20", and a bare
        // "minecraft" gives "".
        var mc = depends.FirstOrDefault(d => d.StartsWith("minecraft", StringComparison.OrdinalIgnoreCase));
        if (mc is null) return "";
        var sep = mc.IndexOf(' ');
        return sep > 0 ? mc.Substring(sep + 1).Trim() : "";
    }

    // ---- dependency helpers ----

    private static void CollectDependencyMap(JsonObject? map, List<string> target)
    {
        if (map is null) return;
        foreach (var (key, value) in map)
        {
            var range = GetString(value);
            // An empty range or "*" leaves the bare id. For example, "fabric-api": "*" adds
            // "fabric-api", while "fabricloader": ">=0.15" adds "fabricloader >=0.15".
            target.Add(range.Length > 0 && range != "*" ? key + " " + range : key);
        }
    }

    /// <summary>去掉引号和行尾的 # 注释：<c>"x" #mandatory</c> 读作 x。</summary>
    private static string Unquote(string value)
    {
        value = StripComment(value);
        // Escape sequences inside the quotes are not processed; the inner text is returned as
        // written.
        if (value.Length >= 2 && value[0] == '"' && value[^1] == '"') return value[1..^1];
        if (value.Length >= 2 && value[0] == '\'' && value[^1] == '\'') return value[1..^1];
        return value;
    }

    /// <summary>去掉引号外面的 # 注释。</summary>
    private static string StripComment(string line)
    {
        char quote = '\0';
        for (var i = 0; i < line.Length; i++)
        {
            // A '#' inside quotes is kept. For example, "a#b" # c is cut to "a#b", and the quote
            // state ends at the next matching quote character.
            if (quote != '\0') { if (line[i] == quote) quote = '\0'; }
            else if (line[i] is '"' or '\'') quote = line[i];
            else if (line[i] == '#') return line[..i].TrimEnd();
        }
        return line;
    }
}

/*
 * Reads a mod archive's loader metadata and turns it into a ModArchiveMetadata holding the
 * metadata entry name, platform, mod id, display name and dependency ids. IsModFile filters file
 * names, Read(path) opens the file and hands the stream to Read(stream), and Read(stream) checks
 * the candidate entries in a fixed order. The first entry that is present and within the size cap
 * is decoded as strict UTF-8 and sent to its format parser. Any exception along the way makes the
 * result null rather than propagating.
 */
using System.IO.Compression;
using System.Text;
using System.Text.Json;

namespace LORVARA.Core.Minecraft.Mod;

/// <summary>
/// Reads the loader metadata embedded in a mod jar / zip: Fabric <c>fabric.mod.json</c>,
/// Quilt <c>quilt.mod.json</c>, NeoForge/Forge <c>META-INF/mods.toml</c> (and
/// <c>META-INF/neoforge.mods.toml</c>), legacy <c>mcmod.info</c> and liteloader mods.
/// </summary>
public static class ModArchiveReader
{
    /// <summary>
    /// Cap of 1 MiB on an entry's reported uncompressed length; a larger entry is skipped, so a
    /// later candidate may be used instead.
    /// </summary>
    private const long MaxEntryBytes = 1024 * 1024;

    /// <summary>
    /// Order sets priority, because the first matching entry wins; a jar that has both
    /// fabric.mod.json and META-INF/mods.toml is read as Fabric, and neoforge.mods.toml is tried
    /// before mods.toml.
    /// </summary>
    private static readonly string[] CandidateEntries =
    [
        "fabric.mod.json",
        "quilt.mod.json",
        "META-INF/neoforge.mods.toml",
        "META-INF/mods.toml",
        "mcmod.info",
        "litemod.json"
    ];

    public static bool IsModFile(string fileName)
    {
        if (string.IsNullOrWhiteSpace(fileName)) return false;
        var name = fileName;
        // Strips .disabled first, then .old: "x.jar.old.disabled" becomes "x.jar" and is accepted,
        // while "x.jar.disabled.old" becomes "x.jar.disabled" and is rejected.
        if (name.EndsWith(".disabled", StringComparison.OrdinalIgnoreCase)) name = name[..^".disabled".Length];
        if (name.EndsWith(".old", StringComparison.OrdinalIgnoreCase)) name = name[..^".old".Length];
        return name.EndsWith(".jar", StringComparison.OrdinalIgnoreCase)
               || name.EndsWith(".zip", StringComparison.OrdinalIgnoreCase)
               || name.EndsWith(".litemod", StringComparison.OrdinalIgnoreCase);
    }

    public static ModArchiveMetadata? Read(string jarPath)
    {
        // Failures such as a missing or locked file come back as null, the same result as an
        // unreadable archive.
        try
        {
            using var stream = File.OpenRead(jarPath);
            return Read(stream);
        }
        catch (Exception)
        {
            return null;
        }
    }

    public static ModArchiveMetadata? Read(Stream stream)
    {
        try
        {
            // leaveOpen keeps the caller's stream alive after the archive is disposed; the path
            // overload disposes its own stream.
            using var archive = new ZipArchive(stream, ZipArchiveMode.Read, leaveOpen: true);
            foreach (var candidate in CandidateEntries)
            {
                // Backslashes are normalised so entries stored with Windows separators still
                // match, and the comparison ignores case.
                var entry = archive.Entries.FirstOrDefault(e =>
                    string.Equals(e.FullName.Replace('\\', '/'), candidate, StringComparison.OrdinalIgnoreCase));
                if (entry is null || entry.Length > MaxEntryBytes) continue;
                var text = ReadText(entry);
                if (text is null) continue;

                // The first readable candidate decides the outcome. A parser that returns null or
                // throws does not fall through to later candidates: a throw lands in the catch
                // below and the method returns null.
                return candidate switch
                {
                    "fabric.mod.json" => ParseFabric(text, "fabric.mod.json"),
                    "quilt.mod.json" => ParseQuilt(text),
                    "META-INF/neoforge.mods.toml" => ParseToml(text, "META-INF/neoforge.mods.toml", defaultPlatform: "neoforge"),
                    "META-INF/mods.toml" => ParseToml(text, "META-INF/mods.toml", defaultPlatform: string.Empty),
                    "mcmod.info" => ParseMcmodInfo(text),
                    "litemod.json" => ParseLitemod(text),
                    _ => null
                };
            }
        }
        catch (Exception)
        {
        }

        return null;
    }

    private static string? ReadText(ZipArchiveEntry entry)
    {
        using var source = entry.Open();
        // Invalid UTF-8 throws, which Read turns into null; with BOM detection, a file that
        // carries a UTF-16 BOM is decoded as UTF-16 instead.
        using var reader = new StreamReader(source, new UTF8Encoding(encoderShouldEmitUTF8Identifier: false, throwOnInvalidBytes: true), detectEncodingFromByteOrderMarks: true);
        return reader.ReadToEnd();
    }

    private static ModArchiveMetadata? ParseFabric(string text, string metadataName)
    {
        using var doc = JsonDocument.Parse(text);
        var root = doc.RootElement;
        // GetString throws when id is not a JSON string, so the whole read yields null; the
        // platform stays empty for this format.
        var modId = root.TryGetProperty("id", out var id) ? id.GetString() : null;
        var displayName = root.TryGetProperty("name", out var name) ? name.GetString() : null;
        var deps = new List<string>();
        CollectJsonDependencyKeys(root, "depends", deps);
        return new ModArchiveMetadata(metadataName, string.Empty, modId, displayName, deps);
    }

    private static ModArchiveMetadata? ParseQuilt(string text)
    {
        using var doc = JsonDocument.Parse(text);
        var root = doc.RootElement;
        // Quilt keeps id, metadata and depends under quilt_loader, so a file without that object
        // yields null.
        if (!root.TryGetProperty("quilt_loader", out var loader)) return null;
        var modId = loader.TryGetProperty("id", out var id) ? id.GetString() : null;
        var displayName = loader.TryGetProperty("metadata", out var meta) && meta.TryGetProperty("name", out var metaName)
            ? metaName.GetString()
            : null;
        var deps = new List<string>();
        CollectJsonDependencyKeys(loader, "depends", deps);
        return new ModArchiveMetadata("quilt.mod.json", string.Empty, modId, displayName, deps);
    }

    /// <summary>
    /// An object contributes its property names as ids; an array contributes only its string items;
    /// any other kind adds nothing.
    /// </summary>
    private static void CollectJsonDependencyKeys(JsonElement parent, string property, List<string> into)
    {
        if (!parent.TryGetProperty(property, out var deps)) return;
        switch (deps.ValueKind)
        {
            case JsonValueKind.Object:
                foreach (var dep in deps.EnumerateObject())
                    into.Add(dep.Name);
                break;
            case JsonValueKind.Array:
                foreach (var item in deps.EnumerateArray())
                {
                    if (item.ValueKind != JsonValueKind.String) continue;
                    var value = item.GetString();
                    if (value is not null) into.Add(value);
                }
                break;
        }
    }

    private static ModArchiveMetadata? ParseToml(string text, string metadataName, string defaultPlatform)
    {
        // Very small subset: we only need [[mods]] modId, displayName and [[dependencies.X]] modId.
        string? modId = null;
        string? displayName = null;
        var dependencies = new List<string>();
        var platform = defaultPlatform;

        // CRLF is normalised so split lines carry no trailing carriage return.
        var lines = text.Replace("\r\n", "\n").Split('\n');
        var currentTableIsDependency = false;
        string? pendingDepId = null;
        // A dependency is held as pending because its mandatory or type key may come after modId;
        // it is only settled by a flush.
        bool pendingMandatory = true;

        // Only mandatory dependencies are kept. A neoforge dependency always sets the platform,
        // while forge sets it only while it is still empty: mods.toml requiring forge gives
        // "forge", but neoforge.mods.toml stays "neoforge".
        void FlushDependency()
        {
            if (pendingDepId is null) return;
            if (pendingMandatory)
            {
                dependencies.Add(pendingDepId);
                if (pendingDepId.Equals("neoforge", StringComparison.OrdinalIgnoreCase)) platform = "neoforge";
                else if (pendingDepId.Equals("forge", StringComparison.OrdinalIgnoreCase) && platform.Length == 0) platform = "forge";
            }
            pendingDepId = null;
            pendingMandatory = true;
        }

        foreach (var raw in lines)
        {
            var line = raw.Trim();
            if (line.Length == 0 || line.StartsWith('#')) continue;

            // Matches both "[[dependencies]]" and per-mod headers such as
            // "[[dependencies.examplemod]]".
            if (line.StartsWith("[[dependencies", StringComparison.OrdinalIgnoreCase))
            {
                FlushDependency();
                currentTableIsDependency = true;
                continue;
            }

            // Any other table header, such as [[mods]], ends dependency context.
            if (line.StartsWith('['))
            {
                FlushDependency();
                currentTableIsDependency = false;
                continue;
            }

            var (key, value) = SplitTomlKeyValue(line);
            if (key is null || value is null) continue;

            if (currentTableIsDependency)
            {
                if (key.Equals("modId", StringComparison.OrdinalIgnoreCase))
                {
                    // A second modId in the same table settles the previous dependency first, so
                    // neither is lost.
                    if (pendingDepId is not null) FlushDependency();
                    pendingDepId = value;
                    pendingMandatory = true;
                }
                else if (key.Equals("mandatory", StringComparison.OrdinalIgnoreCase))
                {
                    // Any value other than false or 0 counts as mandatory, for example "true" or
                    // "yes".
                    pendingMandatory = !value.Equals("false", StringComparison.OrdinalIgnoreCase) && value != "0";
                }
                else if (key.Equals("type", StringComparison.OrdinalIgnoreCase))
                {
                    // neoforge.mods.toml states it as type: only "required" is mandatory, while
                    // "optional", "incompatible" and "discouraged" are not.
                    pendingMandatory = value.Equals("required", StringComparison.OrdinalIgnoreCase);
                }
            }
            else
            {
                if (key.Equals("modId", StringComparison.OrdinalIgnoreCase))
                {
                    // ??= keeps the values from the first [[mods]] table and ignores later mods in
                    // the same file.
                    modId ??= value;
                }
                else if (key.Equals("displayName", StringComparison.OrdinalIgnoreCase))
                {
                    displayName ??= value;
                }
            }
        }

        // The last dependency table has no following header, so it is flushed here.
        FlushDependency();
        return new ModArchiveMetadata(metadataName, platform, modId, displayName, dependencies);
    }

    private static (string? key, string? value) SplitTomlKeyValue(string line)
    {
        var equals = line.IndexOf('=');
        // Lines without '=' or starting with it have no key and are skipped.
        if (equals <= 0) return (null, null);
        var key = line[..equals].Trim();
        var raw = line[(equals + 1)..].Trim();
        // A fully quoted value is kept verbatim, so name = "a#b" gives a#b. With a trailing
        // comment, modId = "x" # note does not end in a quote, so the else branch cuts it at '#'
        // and then strips the quotes, giving x.
        if (raw.Length >= 2 && raw[0] == '"' && raw[^1] == '"') raw = raw[1..^1];
        else if (raw.Length >= 2 && raw[0] == '\'' && raw[^1] == '\'') raw = raw[1..^1];
        else
        {
            // cut the value at the first '#'
            if (raw.Contains('#')) raw = raw[..raw.IndexOf('#')].Trim();
            if (raw.Length >= 2 && (raw[0] == '"' || raw[0] == '\'') && raw[^1] == raw[0]) raw = raw[1..^1];
        }
        return (key, raw);
    }

    private static ModArchiveMetadata? ParseMcmodInfo(string text)
    {
        using var doc = JsonDocument.Parse(text);
        var root = doc.RootElement;
        JsonElement entry;
        // Accepts an object wrapping a modList, a bare array, or a single object; only the first
        // entry of a list is used.
        if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("modList", out var modList)) root = modList;
        if (root.ValueKind == JsonValueKind.Array)
        {
            // An empty mod list gives no metadata.
            if (root.GetArrayLength() == 0) return null;
            entry = root[0];
        }
        else if (root.ValueKind == JsonValueKind.Object)
        {
            entry = root;
        }
        else
        {
            return null;
        }

        var modId = entry.TryGetProperty("modid", out var id) ? id.GetString() : null;
        var displayName = entry.TryGetProperty("name", out var name) ? name.GetString() : null;
        // This format contributes no dependency ids.
        return new ModArchiveMetadata("mcmod.info", string.Empty, modId, displayName, []);
    }

    private static ModArchiveMetadata? ParseLitemod(string text)
    {
        using var doc = JsonDocument.Parse(text);
        var root = doc.RootElement;
        var name = root.TryGetProperty("name", out var value) ? value.GetString() : null;
        // The litemod name serves as both the mod id and the display name.
        return new ModArchiveMetadata("litemod.json", string.Empty, name, name, []);
    }
}

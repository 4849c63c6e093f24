/*
 * Opens a modpack ZIP, caps its file-entry count, then picks a manifest: root-level
 * modrinth.index.json first, and manifest.json only when that is absent. The manifest fills a
 * case-insensitive path-to-SHA-1 map. Entries under overrides/ and then client-overrides/ are
 * hashed and written over that map, so a client override wins on a shared path. Every path passes
 * through PackUpdatePaths.NormalizeRelative, and counts and sizes are held to the limits in
 * PackUpdatePaths. The map is wrapped read-only in a PackPackage that carries the archive's full
 * path.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text.Json;
using System.Threading;

namespace LORVARA.Core.Minecraft.PackUpdate;

/// <summary>
/// 读取 modrinth.index.json / manifest.json，并合并 overrides/client-overrides 到同一包。
/// 仅负责 ZIP 读取与 JSON 解析。
/// </summary>
public static class PackPackageReader
{
    private const string ModrinthIndexName = "modrinth.index.json";
    private const string CurseForgeManifestName = "manifest.json";
    /// <summary>
    /// Both prefixes end with a slash, so an entry such as overridesX/a.txt does not match.
    /// </summary>
    private const string OverridesPrefix = "overrides/";
    private const string ClientOverridesPrefix = "client-overrides/";
    /// <summary>
    /// Shared 128 KiB chunk size used both for hashing entries and for the bounded manifest copy.
    /// </summary>
    private const int BufferSize = 128 * 1024;

    /// <summary>
    /// Manifests are parsed leniently: trailing commas are accepted, and JSON comments are skipped
    /// rather than rejected.
    /// </summary>
    private static readonly JsonDocumentOptions DocumentOptions = new()
    {
        AllowTrailingCommas = true,
        CommentHandling = JsonCommentHandling.Skip
    };

    /// <summary>
    /// 读取整合包压缩包，自动检测 Modrinth (.mrpack) 与 CurseForge (manifest.json)。
    /// </summary>
    /// <param name="archivePath">整合包压缩包的路径。</param>
    /// <param name="token">取消令牌。</param>
    public static PackPackage Read(string archivePath, CancellationToken token = default)
    {
        if (string.IsNullOrWhiteSpace(archivePath))
            throw new ArgumentException("未指定整合包压缩包路径。", nameof(archivePath));

        string fullArchivePath;
        try
        {
            // The path is trimmed before resolving so surrounding whitespace does not end up in
            // it. Path-format failures are rethrown as ArgumentException on archivePath.
            fullArchivePath = Path.GetFullPath(archivePath.Trim());
        }
        catch (Exception ex) when (ex is ArgumentException or NotSupportedException or PathTooLongException)
        {
            throw new ArgumentException("整合包压缩包路径无效。", nameof(archivePath), ex);
        }

        if (!File.Exists(fullArchivePath))
            throw new FileNotFoundException("找不到整合包压缩包。", fullArchivePath);

        // The archive stays open for the whole read, because manifest parsing and override hashing
        // both open its entries.
        using var archive = ZipFile.OpenRead(fullArchivePath);

        token.ThrowIfCancellationRequested();
        // Only file entries are counted, so an oversized archive is rejected before any manifest
        // is parsed or entry hashed. The limit is checked again after merging, because a manifest
        // can list paths that are not stored in the ZIP.
        var fileCount = 0;
        foreach (var entry in archive.Entries)
        {
            token.ThrowIfCancellationRequested();
            if (IsDirectory(entry))
                continue;
            if (++fileCount > PackUpdatePaths.MaxFiles)
                throw new InvalidDataException($"整合包内的文件数超过上限 {PackUpdatePaths.MaxFiles}。");
        }

        // Keys ignore case, so mods/A.jar and mods/a.jar collapse into one entry, and the last
        // write wins.
        var files = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        // 先找清单文件：优先 Modrinth，CurseForge 其次，二者都没有才判定为不支持。
        var moduleEntry = FindManifest(archive, ModrinthIndexName);
        if (moduleEntry != null)
        {
            ReadModrinthIndex(moduleEntry, files, out var name, out var versionId, token);
            // Order matters: each step overwrites the same normalized key. A path listed in the
            // manifest and also stored under overrides/ ends up with the hash of the override
            // bytes.
            MergeOverrides(archive, OverridesPrefix, files, token);
            MergeOverrides(archive, ClientOverridesPrefix, files, token);
            if (files.Count > PackUpdatePaths.MaxFiles)
                throw new InvalidDataException($"整合包内的文件数超过上限 {PackUpdatePaths.MaxFiles}。");
            // A blank manifest name falls back to the archive file name without its extension, so
            // Foo.mrpack gives Foo. A blank version becomes null.
            if (string.IsNullOrWhiteSpace(name))
                name = Path.GetFileNameWithoutExtension(fullArchivePath);
            return new PackPackage(name.Trim(), string.IsNullOrWhiteSpace(versionId) ? null : versionId.Trim(),
                new ReadOnlyDictionary<string, string>(files))
            {
                SourceArchive = fullArchivePath
            };
        }

        // Only reached when no root-level modrinth.index.json exists.
        var cfEntry = FindManifest(archive, CurseForgeManifestName);
        if (cfEntry == null)
            throw new InvalidDataException("整合包中既没有 modrinth.index.json，也没有 manifest.json。");

        // CurseForge 清单没有逐文件 SHA-1，仅读取文件列表。
        ReadCurseForgeManifest(cfEntry, files, out var cfName, out var cfVersionId, token);
        MergeOverrides(archive, OverridesPrefix, files, token);
        MergeOverrides(archive, ClientOverridesPrefix, files, token);
        if (files.Count > PackUpdatePaths.MaxFiles)
            throw new InvalidDataException($"整合包内的文件数超过上限 {PackUpdatePaths.MaxFiles}。");
        if (string.IsNullOrWhiteSpace(cfName))
            cfName = Path.GetFileNameWithoutExtension(fullArchivePath);
        return new PackPackage(cfName.Trim(), string.IsNullOrWhiteSpace(cfVersionId) ? null : cfVersionId.Trim(),
            new ReadOnlyDictionary<string, string>(files))
        {
            SourceArchive = fullArchivePath
        };
    }

    /// <summary>读取 Modrinth 索引（modrinth.index.json）。</summary>
    private static void ReadModrinthIndex(ZipArchiveEntry entry, IDictionary<string, string> files,
        out string? name, out string? versionId, CancellationToken token)
    {
        using var doc = ParseJsonEntry(entry, ModrinthIndexName, token); // 16 MiB
        var root = doc.RootElement;
        if (root.ValueKind != JsonValueKind.Object)
            throw new InvalidDataException("modrinth.index.json 的根不是对象。");

        name = ReadString(root, "name");
        versionId = ReadString(root, "versionId");

        // A missing or non-array files property is fatal. By contrast, name and versionId may be
        // absent or non-string, and then come back null.
        if (!root.TryGetProperty("files", out var filesElement) || filesElement.ValueKind != JsonValueKind.Array)
            throw new InvalidDataException("modrinth.index.json 缺少 files 数组。");

        var count = 0;
        foreach (var item in filesElement.EnumerateArray())
        {
            token.ThrowIfCancellationRequested();
            // This counts manifest items, not unique paths. Duplicates still count toward
            // MaxFiles, and the later one overwrites the earlier.
            if (++count > PackUpdatePaths.MaxFiles)
                throw new InvalidDataException($"整合包清单中的文件数超过上限 {PackUpdatePaths.MaxFiles}。");
            if (item.ValueKind != JsonValueKind.Object)
                throw new InvalidDataException("modrinth.index.json 的 files[] 中存在非对象条目。");

            var relative = ReadString(item, "path");
            // Unlike the CurseForge reader, a Modrinth item without a usable path makes the whole
            // read fail.
            if (string.IsNullOrWhiteSpace(relative))
                throw new InvalidDataException("modrinth.index.json 的 files[] 缺少 path。");

            var normalized = PackUpdatePaths.NormalizeRelative(relative);
            // An item with no hashes object or no sha1 string keeps an empty hash.
            var sha1 = "";
            if (item.TryGetProperty("hashes", out var hashes) && hashes.ValueKind == JsonValueKind.Object)
                sha1 = NormalizeSha1(ReadString(hashes, "sha1"));
            files[normalized] = sha1;
        }
    }

    /// <summary>读取 CurseForge 清单（manifest.json）。</summary>
    private static void ReadCurseForgeManifest(ZipArchiveEntry entry, IDictionary<string, string> files,
        out string? name, out string? versionId, CancellationToken token)
    {
        using var doc = ParseJsonEntry(entry, CurseForgeManifestName, token);
        var root = doc.RootElement;
        if (root.ValueKind != JsonValueKind.Object)
            throw new InvalidDataException("manifest.json 的根不是对象。");

        name = ReadString(root, "name");
        // versionId is preferred; version is read only when versionId is missing or not a string.
        versionId = ReadString(root, "versionId") ?? ReadString(root, "version");

        if (!root.TryGetProperty("files", out var filesElement) || filesElement.ValueKind != JsonValueKind.Array)
            throw new InvalidDataException("manifest.json 缺少 files 数组。");

        var count = 0;
        foreach (var item in filesElement.EnumerateArray())
        {
            token.ThrowIfCancellationRequested();
            if (++count > PackUpdatePaths.MaxFiles)
                throw new InvalidDataException($"整合包清单中的文件数超过上限 {PackUpdatePaths.MaxFiles}。");
            if (item.ValueKind != JsonValueKind.Object)
                throw new InvalidDataException("manifest.json 的 files[] 中存在非对象条目。");

            var relative = ReadString(item, "path");
            // Items without a path are skipped here instead of failing the read.
            if (string.IsNullOrWhiteSpace(relative))
                continue;

            var normalized = PackUpdatePaths.NormalizeRelative(relative);
            // 清单不附带逐文件 SHA-1，记为空 hash
            files[normalized] = "";
        }
    }

    /// <summary>把 overrides/ 或 client-overrides/ 下的文件合并进文件集合（覆盖已有同路径项）。</summary>
    private static void MergeOverrides(ZipArchive archive, string prefix, IDictionary<string, string> files,
        CancellationToken token)
    {
        foreach (var entry in archive.Entries)
        {
            token.ThrowIfCancellationRequested();
            if (IsDirectory(entry))
                continue;
            // Backslashes become forward slashes first, so entries stored with Windows separators
            // still match the prefix.
            var fullName = entry.FullName.Replace('\\', '/');
            if (!fullName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                continue;
            // The prefix is stripped, so overrides/config/a.toml becomes config/a.toml. An empty
            // remainder is skipped.
            var rest = fullName[prefix.Length..];
            if (rest.Length == 0)
                continue;
            var normalized = PackUpdatePaths.NormalizeRelative(rest);
            // Override entries are hashed from their own bytes, so their value is a real SHA-1
            // even when the manifest gave none. Each matching entry is read in full.
            files[normalized] = HashEntry(entry, normalized, token);
        }
    }

    /// <summary>在压缩包根目录中查找指定名称的文件。</summary>
    private static ZipArchiveEntry? FindManifest(ZipArchive archive, string fileName)
    {
        // Only a root-level entry matches, because the whole entry name must equal the file name,
        // ignoring case. A nested sub/manifest.json is not found, and the first match in archive
        // order is returned.
        foreach (var entry in archive.Entries)
        {
            if (IsDirectory(entry))
                continue;
            var full = entry.FullName.Replace('\\', '/');
            if (string.Equals(full, fileName, StringComparison.OrdinalIgnoreCase))
                return entry;
        }
        return null;
    }

    /// <summary>把 ZIP 清单条目完整读入内存并解析为 JSON，解析失败或超过字节数上限时抛 <see cref="InvalidDataException"/>。</summary>
    private static JsonDocument ParseJsonEntry(ZipArchiveEntry entry, string label, CancellationToken token)
    {
        // The declared length gives a cheap early reject. CopyLimited then enforces the same cap
        // on the bytes actually read, since the declared length comes from the archive itself.
        if (entry.Length > PackUpdatePaths.MaxManifestBytes)
            throw new InvalidDataException(label + " 超过大小上限。");
        using var stream = entry.Open();
        using var buffer = new MemoryStream();
        CopyLimited(stream, buffer, PackUpdatePaths.MaxManifestBytes, token, label);
        // Rewind so the parser starts at the first byte that was written.
        buffer.Position = 0;
        try
        {
            // The returned JsonDocument is owned by the caller; both readers dispose it with
            // using.
            return JsonDocument.Parse(buffer, DocumentOptions);
        }
        catch (JsonException ex)
        {
            throw new InvalidDataException(label + " 不是有效的 JSON。", ex);
        }
    }

    /// <summary>流式计算 SHA-1。</summary>
    private static string HashEntry(ZipArchiveEntry entry, string relative, CancellationToken token)
    {
        // Uses the same two-stage limit as ParseJsonEntry, but with MaxEntryBytes. The data is
        // hashed chunk by chunk, so no whole entry is held in memory.
        if (entry.Length > PackUpdatePaths.MaxEntryBytes)
            throw new InvalidDataException("整合包条目超过大小上限：" + relative);
        using var stream = entry.Open();
        using var sha1 = SHA1.Create();
        var buffer = new byte[BufferSize];
        long total = 0;
        while (true)
        {
            token.ThrowIfCancellationRequested();
            var read = stream.Read(buffer, 0, buffer.Length);
            if (read == 0)
                break;
            total += read;
            if (total > PackUpdatePaths.MaxEntryBytes)
                throw new InvalidDataException("整合包条目超过大小上限：" + relative);
            sha1.TransformBlock(buffer, 0, read, null, 0);
        }
        // All data already went through TransformBlock, so the final block is empty. Hash is only
        // set after this call.
        sha1.TransformFinalBlock(Array.Empty<byte>(), 0, 0);
        // Produces 40 lowercase hex characters, the same form NormalizeSha1 gives manifest hashes,
        // so the two can be compared as strings.
        return Convert.ToHexStringLower(sha1.Hash!);
    }

    /// <summary>把输入流拷贝到输出流，超过 <paramref name="limit"/> 字节就中止（防 zip 炸弹）。</summary>
    private static void CopyLimited(Stream input, Stream output, long limit, CancellationToken token, string label)
    {
        var buffer = new byte[BufferSize];
        long total = 0;
        while (true)
        {
            token.ThrowIfCancellationRequested();
            var read = input.Read(buffer, 0, buffer.Length);
            if (read == 0)
                break;
            total += read;
            // The check runs before writing, so output never grows past limit. A stream of exactly
            // limit bytes still passes.
            if (total > limit)
                throw new InvalidDataException(label + " 超过大小上限。");
            output.Write(buffer, 0, read);
        }
    }

    /// <summary>规范化 SHA-1 字符串（去 <c>sha1:</c> 前缀、转小写）。空字符串返回空。</summary>
    private static string NormalizeSha1(string? value)
    {
        if (string.IsNullOrWhiteSpace(value))
            return "";
        var normalized = value!.Trim();
        // Strips a case-insensitive sha1: prefix and lowercases the rest, so "SHA1:ABCD" gives
        // "abcd".
        if (normalized.StartsWith("sha1:", StringComparison.OrdinalIgnoreCase))
            normalized = normalized[5..];
        return normalized.ToLowerInvariant();
    }

    /// <summary>
    /// Returns null both when the property is missing and when it is not a JSON string. A numeric
    /// versionId is therefore treated like an absent one.
    /// </summary>
    private static string? ReadString(JsonElement root, string name)
    {
        if (!root.TryGetProperty(name, out var value))
            return null;
        if (value.ValueKind != JsonValueKind.String)
            return null;
        return value.GetString();
    }

    /// <summary>
    /// A directory is recognized only by a trailing slash or backslash in its entry name.
    /// </summary>
    private static bool IsDirectory(ZipArchiveEntry entry)
    {
        var fullName = entry.FullName;
        return fullName.EndsWith('/') || fullName.EndsWith('\\');
    }
}

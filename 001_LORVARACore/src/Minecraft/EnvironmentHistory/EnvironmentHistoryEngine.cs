/*
 * Keeps content-addressed restore points of a game version's environment files and can roll the
 * game directory back to one of them. Capture scans selected files under the version folder and
 * game root, copies each into an objects folder named by its digest, rescans to confirm nothing
 * changed, and writes a JSON manifest under points. Restore verifies every blob, hashes the
 * current files, saves an automatic point of the current state, and then applies the differences
 * inside a transaction logged under the version folder. If a restore fails or is interrupted,
 * Rollback or RecoverPending can undo it. Every public mutating call holds the in-process Gate
 * lock, a busy counter and a cross-process named mutex, taken in that order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading;
using LORVARA.Core.Logging;
namespace LORVARA.Core.Minecraft.EnvironmentHistory;

public sealed class EnvironmentHistoryEngine
{
    /// <summary>
    /// These strings are the messages of the IOExceptions this class throws, so callers can show
    /// ex.Message to the user.
    /// </summary>
    private const string BusyMessage = "其他启动器正在处理此版本的还原点，请稍后重试。";
    private const string LabelEmptyMessage = "还原点名称不能为空。";
    private const string KeepRangeMessage = "自动还原点保留数量必须为 1 到 100。";
    private const string TooLargeMessage = "环境文件过多/过大，已跳过本次还原点。";
    private const string ManifestTooLargeMessage = "还原点清单过大。";
    private const string ManifestInvalidMessage = "还原点清单已损坏。";
    private const string PointMissingMessage = "找不到该环境还原点。";
    private const string BlobMissingMessage = "还原点文件缺失或损坏，当前环境未修改。";
    private const string BlobCorruptMessage = "已有还原点内容校验失败，请检查磁盘后重试。";
    private const string ChangedDuringCaptureMessage = "创建还原点期间目录内容发生变化，已放弃本次还原点。";
    private const string SchemaUnsupportedMessage = "不支持此版本的环境还原点。";
    private const string CoverageUnsupportedMessage = "此还原点使用了不支持的覆盖范围，请使用对应版本的启动器。";
    private const string GameRootMismatchMessage = "此还原点的游戏目录与当前版本隔离设置不同，请先恢复原隔离设置。";
    private const string VersionOutsideMessage = "版本目录不在游戏目录下，无法创建环境还原点。";
    private const string GameRootMissingMessage = "游戏目录不存在，无法创建环境还原点。";
    private const string InvalidPathMessage = "还原点路径无效。";
    private const string TransactionInvalidMessage = "恢复事务日志已损坏。";
    private const string TransactionMismatchMessage = "中断的恢复事务与当前游戏目录不匹配，已跳过。";
    private const string TransactionRollbackFailedMessage = "恢复失败，且自动回滚未完成，请检查以下文件后重试：";
    /// <summary>
    /// Serializes work within this process; StoreLease extends the exclusion to other processes
    /// using the same store.
    /// </summary>
    private readonly object Gate = new();
    /// <summary>
    /// Number of live BusyScope instances, changed with Interlocked so IsBusy can read it from any
    /// thread without taking Gate.
    /// </summary>
    private int _busy;

    public EnvironmentHistoryEngine(string dataRoot, string versionFolder, string gameRoot)
    {
        // All three paths are made full up front, so later PathEquals and RelativePath checks use
        // one consistent form, as does the GameRoot written into manifests and transaction logs.
        DataRoot = EnvironmentHistoryPaths.Full(dataRoot);
        VersionFolder = EnvironmentHistoryPaths.Full(versionFolder);
        GameRoot = EnvironmentHistoryPaths.Full(gameRoot);
        StoreRoot = EnvironmentHistoryPaths.StoreRoot(DataRoot, VersionFolder);
        var leaf = Path.GetFileName(VersionFolder);
        // A root-like path has an empty leaf, so a fallback name is used; InstanceName is only
        // copied into new manifests.
        InstanceName = string.IsNullOrWhiteSpace(leaf) ? "未命名版本" : leaf;
    }

    public string DataRoot { get; }

    public string VersionFolder { get; }

    public string GameRoot { get; }

    public string StoreRoot { get; }

    public string InstanceName { get; }

    /// <summary>
    /// True while Capture, Delete, PruneAutomatic, MarkHealthy, Restore or RecoverPending is inside
    /// its BusyScope.
    /// </summary>
    public bool IsBusy => Volatile.Read(in _busy) > 0;

    /// <summary>
    /// Raised only after a change succeeded, on the calling thread, while Gate and the store mutex
    /// are still held.
    /// </summary>
    public event Action? Changed;

    /// <summary>
    /// Invoked after all blobs are stored and before the second scan, in the window where
    /// SameContent would detect a change to the files.
    /// </summary>
    internal Action? BeforeRescan { get; set; }

    /// <summary>
    /// Receives the relative path after the destination's digest matched OldHash and before the
    /// index is recorded in applied; if it throws, that operation is not rolled back because
    /// nothing was applied.
    /// </summary>
    internal Action<string>? BeforeApply { get; set; }


    /// <summary>
    /// Newest first, with ties on CreatedUtc broken by Id descending so the order is stable;
    /// unreadable manifests are skipped by LoadManifests instead of failing the listing.
    /// </summary>
    public IReadOnlyList<EnvironmentHistoryPoint> Points()
    {
        lock (Gate)
            return LoadManifests()
                .OrderByDescending(manifest => manifest.CreatedUtc)
                .ThenByDescending(manifest => manifest.Id, StringComparer.Ordinal)
                .Select(ToPoint).ToList();
    }

    /// <summary>
    /// A listing error yields an empty list, and a manifest whose ReadManifest call throws an
    /// IOException is logged and skipped. Callers such as PruneAutomatic and CollectGarbage
    /// therefore see only manifests that passed validation.
    /// </summary>
    private List<EnvironmentHistoryManifest> LoadManifests()
    {
        var result = new List<EnvironmentHistoryManifest>();
        var folder = Path.Combine(StoreRoot, "points");
        if (!Directory.Exists(folder)) return result;
        List<string> files;
        try
        {
            files = Directory.EnumerateFiles(folder, "*.json", SearchOption.TopDirectoryOnly).ToList();
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            LogWrapper.Warn(ex, "读取还原点目录失败：" + folder);
            return result;
        }
        foreach (var file in files)
        {
            var id = Path.GetFileNameWithoutExtension(file);
            // Filters out names that are not point ids before they reach RequirePointId inside
            // ReadManifest.
            if (!EnvironmentHistoryPaths.IsPointId(id)) continue;
            try { result.Add(ReadManifest(id)); }
            catch (IOException ex) { LogWrapper.Warn(ex, "跳过损坏的环境还原点记录：" + file); }
        }
        return result;
    }

    private static EnvironmentHistoryPoint ToPoint(EnvironmentHistoryManifest manifest)
    {
        // Sums lengths for display, skipping non-positive ones and saturating instead of
        // overflowing. Example: with bytes at long.MaxValue - 5, a 10-byte file makes MaxValue - 5
        // > MaxValue - 10 true, so bytes becomes long.MaxValue.
        long bytes = 0;
        foreach (var file in manifest.Files.Values)
        {
            if (file.Length <= 0)
                continue;
            if (bytes > long.MaxValue - file.Length) bytes = long.MaxValue;
            else bytes += file.Length;
        }
        return new EnvironmentHistoryPoint(manifest.Id, manifest.Label, manifest.CreatedUtc,
            manifest.Manual, manifest.Healthy, manifest.Files.Count, bytes);
    }

    /// <summary>
    /// The label is trimmed and rejected when empty before any lock is taken. A label that
    /// IsAutomaticLabel recognises yields a non-manual point, which PruneAutomatic may later
    /// remove. Returns the new point id.
    /// </summary>
    public string Capture(string label, bool healthy = false,
        CancellationToken token = default, Action<double>? progress = null)
    {
        var normalized = (label ?? "").Trim();
        if (normalized.Length == 0)
            throw new IOException(LabelEmptyMessage);
        lock (Gate)
        using (new BusyScope(this))
        using (new StoreLease(StoreRoot))
        {
            var result = CaptureCore(normalized, healthy, token, progress);
            Changed?.Invoke();
            return result;
        }
    }

    /// <summary>
    /// Runs without locking; callers must already hold Gate and the store lease, as Capture and
    /// Restore do. Blobs are written first and the manifest last, so an interrupted capture leaves
    /// no listed point, only unreferenced blobs that CollectGarbage can delete.
    /// </summary>
    private string CaptureCore(string label, bool healthy, CancellationToken token, Action<double>? progress)
    {
        if (!Directory.Exists(GameRoot))
            throw new IOException(GameRootMissingMessage);
        token.ThrowIfCancellationRequested();
        var id = EnvironmentHistoryPaths.NewToken();
        var root = StoreRoot;
        var objects = Path.Combine(root, "objects");
        Directory.CreateDirectory(objects);
        // Removes temp files left behind by an earlier interrupted StoreBlob.
        CleanStaleTemps(objects);

        progress?.Invoke(0.01);
        var scanned = Scan(token);
        progress?.Invoke(0.02);
        // Progress weights each file by its length, counting at least 1 so empty files still
        // advance it. Example: files of 0 and 99 bytes give totalBytes 100. After the empty file
        // progress is 0.02 + 0.8 × 1/100 = 0.028, and after both it is 0.82.
        long totalBytes = 0;
        foreach (var scannedFile in scanned.Files.Values)
            totalBytes += Math.Max(1, scannedFile.Length);
        var files = new Dictionary<string, EnvironmentHistoryFile>(StringComparer.OrdinalIgnoreCase);
        long written = 0;
        foreach (var item in scanned.Files.OrderBy(item => item.Key, StringComparer.OrdinalIgnoreCase))
        {
            token.ThrowIfCancellationRequested();
            var scannedFile = item.Value;
            // StoreBlob reads the live file and returns the digest of the bytes actually copied,
            // which becomes the entry's Hash.
            var hash = StoreBlob(scannedFile, objects, token);
            files[item.Key] = new EnvironmentHistoryFile
            {
                Hash = hash,
                Length = scannedFile.Length,
                WriteUtc = scannedFile.WriteUtc
            };
            written += Math.Max(1, scannedFile.Length);
            progress?.Invoke(0.02 + 0.8 * Math.Min(1, (double)written / Math.Max(1, totalBytes)));
        }
        BeforeRescan?.Invoke();
        // The rescan catches files added, removed, resized or retouched while blobs were being
        // written; SameContent compares paths, lengths and write times, not bytes.
        var second = Scan(token);
        if (!SameContent(scanned, second))
            throw new IOException(ChangedDuringCaptureMessage);
        // ValidateManifest accepts only Schema 1 and CoverageVersion 2, so these values must
        // change together with it. Directories come from the second scan, deduplicated and sorted,
        // and RemoveEmptyDirectories later uses them to tell which folders existed at capture
        // time.
        var manifest = new EnvironmentHistoryManifest
        {
            Schema = 1,
            Id = id,
            CoverageVersion = 2,
            CreatedUtc = DateTime.UtcNow,
            Label = label,
            Manual = !EnvironmentHistoryRules.IsAutomaticLabel(label),
            Healthy = healthy,
            InstanceName = InstanceName,
            GameRoot = GameRoot,
            Files = files,
            Directories = second.Directories
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(item => item, StringComparer.OrdinalIgnoreCase).ToList()
        };
        var bytes = JsonSerializer.SerializeToUtf8Bytes(manifest, EnvironmentHistoryJson.Options);
        // Same 32 MiB limit that ReadManifest checks before parsing.
        if (bytes.Length > 32 * 1024 * 1024)
            throw new IOException(ManifestTooLargeMessage);
        // Writing this file is the commit point: until it exists, the point is not listed.
        EnvironmentHistoryPaths.WriteAtomic(Path.Combine(root, "points", id + ".json"), bytes);
        progress?.Invoke(1);
        return id;
    }

    /// <summary>
    /// Copies one scanned file into a uniquely named temp file and only then moves it to a name
    /// derived from its digest, so a partially written copy never sits under a digest name.
    /// </summary>
    private static string StoreBlob(ScanEntry entry, string objects, CancellationToken token)
    {
        var temp = Path.Combine(objects, ".tmp-" + EnvironmentHistoryPaths.NewToken());
        try
        {
            (long Length, string Hash) copied;
            using (var input = EnvironmentHistoryPaths.OpenRead(entry.FullPath))
            using (var output = new FileStream(temp, FileMode.CreateNew,
                       FileAccess.Write, FileShare.None, 128 * 1024, FileOptions.SequentialScan))
            {
                copied = EnvironmentHistoryPaths.Transfer(input, output, token);
                // Flush(true) forces the data to disk before the rename.
                output.Flush(true);
            }
            // A length different from the first scan means the file changed during the copy, which
            // abandons the capture.
            if (copied.Length != entry.Length)
                throw new IOException(ChangedDuringCaptureMessage);
            var destination = Path.Combine(objects, EnvironmentHistoryPaths.Hex(copied.Hash));
            // Identical content shares one object across points. An existing object is reused
            // after a length check, and a mismatched length means the stored object is damaged, so
            // the capture aborts instead of overwriting it.
            if (File.Exists(destination))
            {
                var info = new FileInfo(destination);
                if (info.Length != copied.Length)
                    throw new IOException(BlobCorruptMessage);
                return copied.Hash;
            }
            File.Move(temp, destination);
            return copied.Hash;
        }
        finally
        {
            // Removes the temp file when the object already existed or the copy failed; after a
            // successful Move nothing remains at temp.
            EnvironmentHistoryPaths.TryDelete(temp);
        }
    }

    /// <summary>
    /// Best-effort: listing errors are logged and the capture continues.
    /// </summary>
    private static void CleanStaleTemps(string objects)
    {
        try
        {
            foreach (var file in Directory.EnumerateFiles(objects, ".tmp-*", SearchOption.TopDirectoryOnly))
                EnvironmentHistoryPaths.TryDelete(file);
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            LogWrapper.Warn(ex, "清理还原点临时文件失败：" + objects);
        }
    }

    /// <summary>
    /// One scan's result. Files is keyed by path relative to GameRoot and compared
    /// case-insensitively, and TotalBytes is the running sum checked against the 8 GiB limit.
    /// </summary>
    private sealed class ScanResult
    {
        internal Dictionary<string, ScanEntry> Files { get; } = new(StringComparer.OrdinalIgnoreCase);

        internal List<string> Directories { get; } = [];

        internal long TotalBytes { get; set; }
    }

    /// <summary>
    /// FullPath is where the file can be read now; Length and WriteUtc are what SameContent
    /// compares and what the manifest records.
    /// </summary>
    private readonly record struct ScanEntry(string FullPath, long Length, DateTime WriteUtc);

    /// <summary>
    /// Collects the covered files: qualifying top-level and fixed files of the version folder,
    /// every environment folder under GameRoot walked recursively, and qualifying top-level files
    /// of GameRoot. EnvironmentHistoryRules decides which names qualify.
    /// </summary>
    private ScanResult Scan(CancellationToken token)
    {
        var result = new ScanResult();
        // Runs before any enumeration, so a version folder outside GameRoot fails the scan instead
        // of producing paths that cannot be made relative to GameRoot.
        ValidateVersionRoot();
        if (Directory.Exists(VersionFolder))
        {
            foreach (var file in EnvironmentHistoryPaths.EnumerateFiles(VersionFolder, "*", SearchOption.TopDirectoryOnly))
            {
                token.ThrowIfCancellationRequested();
                if (EnvironmentHistoryRules.IsVersionTopLevelFile(Path.GetFileName(file)))
                    AddAbsoluteFile(result, file);
            }
            foreach (var relative in EnvironmentHistoryRules.VersionFixedFiles)
            {
                token.ThrowIfCancellationRequested();
                // Fixed entries are written with '/' and converted to the platform separator
                // before the existence check.
                var full = Path.Combine(VersionFolder, relative.Replace('/', Path.DirectorySeparatorChar));
                if (File.Exists(full))
                    AddAbsoluteFile(result, full);
            }
        }
        if (Directory.Exists(GameRoot))
        {
            foreach (var folderName in EnvironmentHistoryRules.GameEnvironmentFolders)
            {
                token.ThrowIfCancellationRequested();
                var folder = Path.Combine(GameRoot, folderName);
                if (Directory.Exists(folder))
                    Walk(folderName, folder, result, token);
            }
            foreach (var file in EnvironmentHistoryPaths.EnumerateFiles(GameRoot, "*", SearchOption.TopDirectoryOnly))
            {
                token.ThrowIfCancellationRequested();
                if (EnvironmentHistoryRules.IsGameRootFile(Path.GetFileName(file)))
                    AddAbsoluteFile(result, file);
            }
        }
        return result;
    }

    /// <summary>
    /// Accepts a version folder equal to GameRoot, or one for which RelativePath from GameRoot
    /// returns a path; otherwise it throws, because every manifest key is relative to GameRoot.
    /// </summary>
    private void ValidateVersionRoot()
    {
        if (EnvironmentHistoryPaths.PathEquals(GameRoot, VersionFolder))
            return;
        var relative = EnvironmentHistoryPaths.RelativePath(GameRoot, VersionFolder);
        if (relative is null)
            throw new IOException(VersionOutsideMessage);
    }

    /// <summary>
    /// Silently skips files that do not resolve under GameRoot, are excluded by the rules, or
    /// vanished since enumeration.
    /// </summary>
    private void AddAbsoluteFile(ScanResult result, string path)
    {
        var relative = EnvironmentHistoryPaths.RelativePath(GameRoot, path);
        if (relative is null)
            return;
        if (EnvironmentHistoryRules.IsExcludedPath(relative))
            return;
        var info = new FileInfo(path);
        if (!info.Exists)
            return;
        AddFile(result, relative, info.FullName, info.Length, info.LastWriteTimeUtc);
    }

    /// <summary>
    /// Enforces per-scan limits of 200,000 files and 8 GiB, throwing TooLargeMessage so the capture
    /// is skipped. The count is checked before insertion, so the 200,001st file throws. The byte
    /// test is written as TotalBytes &gt; maxBytes - length to avoid overflow. With TotalBytes = 8
    /// GiB - 10, an 11-byte file is rejected, while a 10-byte file fits exactly.
    /// </summary>
    private static void AddFile(ScanResult result, string relative,
        string fullPath, long length, DateTime writeUtc)
    {
        const int maxFiles = 200 * 1000;
        const long maxBytes = 8L * 1024 * 1024 * 1024;
        if (result.Files.Count >= maxFiles)
            throw new IOException(TooLargeMessage);
        if (length > 0 && result.TotalBytes > maxBytes - length)
            throw new IOException(TooLargeMessage);
        result.TotalBytes += Math.Max(0, length);
        result.Files[relative] = new ScanEntry(fullPath, length,
            EnvironmentHistoryPaths.AsUtc(writeUtc));
    }

    /// <summary>
    /// A directory whose attributes cannot be read is skipped with a warning. A reparse point is
    /// skipped, so links are not followed out of the tree or into loops. Each walked directory is
    /// recorded even when it holds no files.
    /// </summary>
    private void Walk(string relative, string folder, ScanResult result, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        FileAttributes attributes;
        try { attributes = File.GetAttributes(folder); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            LogWrapper.Warn(ex, "读取环境目录属性失败，已跳过：" + relative);
            return;
        }
        if ((attributes & FileAttributes.ReparsePoint) != 0)
        {
            LogWrapper.Warn("已跳过链接目录：" + relative);
            return;
        }
        result.Directories.Add(relative);
        // The enumerator is advanced by hand so that only errors from listing this folder are
        // caught; errors while handling an entry propagate from WalkEntry unchanged. A listing
        // failure aborts the whole scan, whereas an attribute failure only skips one item.
        using var entries = Directory.EnumerateFileSystemEntries(folder).GetEnumerator();
        while (true)
        {
            token.ThrowIfCancellationRequested();
            string entry;
            try
            {
                if (!entries.MoveNext())
                    break;
                entry = entries.Current;
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            {
                throw new IOException("读取环境目录失败：" + folder, ex);
            }
            WalkEntry(relative, entry, result, token);
        }
    }

    /// <summary>
    /// Child keys are built with '/' on every platform. The reparse check runs before exclusion,
    /// and exclusion runs before recursion, so the contents of an excluded folder are never
    /// enumerated.
    /// </summary>
    private void WalkEntry(string parentRelative, string path, ScanResult result, CancellationToken token)
    {
        var name = Path.GetFileName(path);
        if (name.Length == 0)
            return;
        var relative = parentRelative + "/" + name;
        FileAttributes attributes;
        try { attributes = File.GetAttributes(path); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            LogWrapper.Warn(ex, "读取环境文件属性失败，已跳过：" + relative);
            return;
        }
        if ((attributes & FileAttributes.ReparsePoint) != 0)
        {
            LogWrapper.Warn("已跳过链接项：" + relative);
            return;
        }
        if (EnvironmentHistoryRules.IsExcludedPath(relative))
            return;
        if ((attributes & FileAttributes.Directory) != 0)
        {
            Walk(relative, path, result, token);
            return;
        }
        var info = new FileInfo(path);
        if (!info.Exists)
            return;
        AddFile(result, relative, info.FullName, info.Length, info.LastWriteTimeUtc);
    }

    /// <summary>
    /// Two scans match when they hold the same set of paths, with equal length and write time for
    /// each. The count check plus a one-way lookup suffices because keys are unique.
    /// </summary>
    private static bool SameContent(ScanResult first, ScanResult second)
    {
        if (first.Files.Count != second.Files.Count)
            return false;
        foreach (var item in first.Files)
        {
            if (!second.Files.TryGetValue(item.Key, out var right))
                return false;
            if (item.Value.Length != right.Length)
                return false;
            if (item.Value.WriteUtc != right.WriteUtc)
                return false;
        }
        return true;
    }

    /// <summary>
    /// Validates the id before building a path from it and checks the size before parsing, then
    /// normalizes and validates. Every problem surfaces as an IOException carrying a user-facing
    /// message.
    /// </summary>
    private EnvironmentHistoryManifest ReadManifest(string id)
    {
        var safeId = EnvironmentHistoryPaths.RequirePointId(id);
        var path = Path.Combine(StoreRoot, "points", safeId + ".json");
        var info = new FileInfo(path);
        if (!info.Exists)
            throw new IOException(PointMissingMessage);
        if (info.Length > 32 * 1024 * 1024)
            throw new IOException(ManifestTooLargeMessage);
        var manifest = EnvironmentHistoryPaths.ReadJson<EnvironmentHistoryManifest>(path, ManifestInvalidMessage) ?? throw new IOException(ManifestInvalidMessage);
        NormalizeManifest(manifest);
        ValidateManifest(manifest, safeId);
        return manifest;
    }

    /// <summary>
    /// Trims text fields, fills missing collections, gives an empty label a default, and rewrites
    /// each file key through NormalizeRelative. Two keys that normalize to the same path
    /// case-insensitively make the manifest invalid rather than one replacing the other, and so
    /// does a null entry. Blank directory entries are dropped and the rest deduplicated and sorted.
    /// </summary>
    private static void NormalizeManifest(EnvironmentHistoryManifest manifest)
    {
        manifest.Id = (manifest.Id ?? "").Trim();
        manifest.Label = (manifest.Label ?? "").Trim();
        manifest.InstanceName = (manifest.InstanceName ?? "").Trim();
        manifest.GameRoot = (manifest.GameRoot ?? "").Trim();
        manifest.CreatedUtc = EnvironmentHistoryPaths.AsUtc(manifest.CreatedUtc);
        if (manifest.Label.Length == 0)
            manifest.Label = "未命名还原点";
        manifest.Files ??= new Dictionary<string, EnvironmentHistoryFile>(StringComparer.OrdinalIgnoreCase);
        var files = new Dictionary<string, EnvironmentHistoryFile>(StringComparer.OrdinalIgnoreCase);
        foreach (var item in manifest.Files)
        {
            if (item.Value is null)
                throw new IOException(ManifestInvalidMessage);
            var relative = EnvironmentHistoryPaths.NormalizeRelative(item.Key);
            item.Value.Hash = (item.Value.Hash ?? "").Trim();
            item.Value.WriteUtc = EnvironmentHistoryPaths.AsUtc(item.Value.WriteUtc);
            if (!files.TryAdd(relative, item.Value))
                throw new IOException(ManifestInvalidMessage);
        }
        manifest.Files = files;
        var directories = manifest.Directories ?? [];
        var normalizedDirectories = new List<string>(directories.Count);
        var seenDirectories = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var relative in directories)
        {
            if (string.IsNullOrWhiteSpace(relative))
                continue;
            var normalized = EnvironmentHistoryPaths.NormalizeRelative(relative);
            if (seenDirectories.Add(normalized))
                normalizedDirectories.Add(normalized);
        }
        normalizedDirectories.Sort(StringComparer.OrdinalIgnoreCase);
        manifest.Directories = normalizedDirectories;
    }

    /// <summary>
    /// Accepts only schema 1 and coverage version 2. The id must be well-formed and equal to the
    /// file it came from, GameRoot must be present, and there may be at most 200,000 files, the
    /// same limit AddFile applies. Each file needs a valid hash and a non-negative length.
    /// </summary>
    private static void ValidateManifest(EnvironmentHistoryManifest manifest, string id)
    {
        if (manifest.Schema != 1)
            throw new IOException(SchemaUnsupportedMessage);
        if (!EnvironmentHistoryPaths.IsPointId(manifest.Id))
            throw new IOException(ManifestInvalidMessage);
        if (!string.Equals(manifest.Id, id, StringComparison.Ordinal))
            throw new IOException(ManifestInvalidMessage);
        if (manifest.CoverageVersion != 2)
            throw new IOException(CoverageUnsupportedMessage);
        if (manifest.GameRoot.Length == 0)
            throw new IOException(ManifestInvalidMessage);
        const int maxFiles = 200 * 1000;
        if (manifest.Files.Count > maxFiles)
            throw new IOException(ManifestInvalidMessage);
        foreach (var item in manifest.Files)
        {
            if (!EnvironmentHistoryPaths.IsHash(item.Value.Hash))
                throw new IOException(ManifestInvalidMessage);
            if (item.Value.Length < 0)
                throw new IOException(ManifestInvalidMessage);
        }
    }

    /// <summary>
    /// Overwrites an existing manifest under the same 32 MiB cap as a new one; MarkHealthy uses it.
    /// </summary>
    private void WriteManifest(EnvironmentHistoryManifest manifest)
    {
        var bytes = JsonSerializer.SerializeToUtf8Bytes(manifest, EnvironmentHistoryJson.Options);
        if (bytes.Length > 32 * 1024 * 1024)
            throw new IOException(ManifestTooLargeMessage);
        var path = Path.Combine(StoreRoot, "points", manifest.Id + ".json");
        EnvironmentHistoryPaths.WriteAtomic(path, bytes);
    }


    /// <summary>
    /// Every id is validated before anything is locked, so one malformed id fails the whole call.
    /// Duplicates are dropped while first-seen order is kept, and an empty selection returns
    /// without locking.
    /// </summary>
    public void Delete(IEnumerable<string> ids)
    {
        ArgumentNullException.ThrowIfNull(ids);
        var selected = new List<string>();
        var selectedIds = new HashSet<string>(StringComparer.Ordinal);
        foreach (var item in ids)
        {
            var safe = EnvironmentHistoryPaths.RequirePointId(item);
            if (selectedIds.Add(safe))
                selected.Add(safe);
        }
        if (selected.Count == 0)
            return;
        lock (Gate)
        using (new BusyScope(this))
        using (new StoreLease(StoreRoot))
        {
            // Reading each manifest first makes a missing or invalid point abort the call before
            // any file moves.
            foreach (var id in selected)
                ReadManifest(id);
            // Manifests move to deleted rather than being removed; their blobs stay referenced
            // there and are not deleted here.
            MovePoints(selected);
            Changed?.Invoke();
        }
    }

    /// <summary>
    /// Moves the manifests into a fresh folder under deleted as one step. On the first IO failure,
    /// every manifest already moved is moved back in reverse order, failures of that undo are only
    /// logged, and an IOException wrapping the original error is thrown.
    /// </summary>
    private void MovePoints(IReadOnlyList<string> ids)
    {
        var pointDir = Path.Combine(StoreRoot, "points");
        var deletedDir = Path.Combine(StoreRoot, "deleted", EnvironmentHistoryPaths.NewToken());
        Directory.CreateDirectory(deletedDir);
        var moved = new List<(string Source, string Destination)>();
        try
        {
            foreach (var id in ids)
            {
                var source = Path.Combine(pointDir, id + ".json");
                var destination = Path.Combine(deletedDir, id + ".json");
                File.Move(source, destination);
                moved.Add((source, destination));
            }
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            for (var i = moved.Count - 1; i >= 0; i--)
            {
                try { File.Move(moved[i].Destination, moved[i].Source); }
                catch (Exception restoreEx) when (restoreEx is IOException or UnauthorizedAccessException)
                {
                    LogWrapper.Warn(restoreEx, "回滚还原点删除失败：" + moved[i].Source);
                }
            }
            throw new IOException("删除还原点失败，已恢复原来的记录：" + ex.Message, ex);
        }
    }


    /// <summary>
    /// Keeps the newest keep automatic points and moves the rest to deleted; manual points are
    /// never touched. Example: keep = 3 with five automatic points moves the two oldest, then runs
    /// CollectGarbage.
    /// </summary>
    public void PruneAutomatic(int keep)
    {
        if (keep < 1 || keep > 100)
            throw new IOException(KeepRangeMessage);
        lock (Gate)
        using (new BusyScope(this))
        using (new StoreLease(StoreRoot))
        {
            var manifests = LoadManifests()
                .Where(manifest => !manifest.Manual)
                .OrderByDescending(manifest => manifest.CreatedUtc)
                .ThenByDescending(manifest => manifest.Id, StringComparer.Ordinal)
                .ToList();
            if (manifests.Count <= keep)
                return;
            var selected = new List<string>();
            selected.AddRange(manifests.Skip(keep).Select(manifest => manifest.Id));
            MovePoints(selected);
            // Collection errors are logged and swallowed because the points are already moved;
            // leftover blobs can be collected by a later call.
            try { CollectGarbage(); }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            { LogWrapper.Warn(ex, "清理旧还原点内容失败：" + StoreRoot); }
            Changed?.Invoke();
        }
    }

    /// <summary>
    /// Deletes blobs that no manifest references. References come from validated live manifests and
    /// from manifests under deleted, which are parsed without validation, so null entries or
    /// invalid hashes are skipped one by one. Only files whose names pass IsHex40 are candidates,
    /// so temp files are left alone, and a failed delete is logged while the loop continues.
    /// </summary>
    private void CollectGarbage()
    {
        var referenced = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var manifest in LoadManifests())
        {
            foreach (var item in manifest.Files.Values)
                if (EnvironmentHistoryPaths.IsHash(item.Hash))
                    referenced.Add(EnvironmentHistoryPaths.Hex(item.Hash));
        }
        var deletedRoot = Path.Combine(StoreRoot, "deleted");
        if (Directory.Exists(deletedRoot))
        {
            foreach (var file in Directory.EnumerateFiles(deletedRoot, "*.json",
                SearchOption.AllDirectories))
            {
                try
                {
                    var manifest = EnvironmentHistoryPaths.ReadJson<EnvironmentHistoryManifest>(file, ManifestInvalidMessage);
                    if (manifest?.Files is null)
                        continue;
                    foreach (var item in manifest.Files.Values)
                        if (item != null && EnvironmentHistoryPaths.IsHash(item.Hash))
                            referenced.Add(EnvironmentHistoryPaths.Hex(item.Hash));
                }
                catch (IOException ex)
                {
                    LogWrapper.Warn(ex, "跳过损坏的删除记录：" + file);
                }
            }
        }
        var objects = Path.Combine(StoreRoot, "objects");
        if (!Directory.Exists(objects))
            return;
        foreach (var file in Directory.EnumerateFiles(objects, "*", SearchOption.TopDirectoryOnly))
        {
            var name = Path.GetFileName(file);
            if (!EnvironmentHistoryPaths.IsHex40(name))
                continue;
            if (referenced.Contains(name))
                continue;
            try { File.Delete(file); }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            { LogWrapper.Warn(ex, "删除未被引用的还原点内容失败：" + file); }
        }
    }

    /// <summary>
    /// Rewrites the manifest and raises Changed only when the flag actually changes.
    /// </summary>
    public void MarkHealthy(string id, bool healthy = true)
    {
        var safeId = EnvironmentHistoryPaths.RequirePointId(id);
        lock (Gate)
        using (new BusyScope(this))
        using (new StoreLease(StoreRoot))
        {
            var manifest = ReadManifest(safeId);
            if (manifest.Healthy == healthy)
                return;
            manifest.Healthy = healthy;
            WriteManifest(manifest);
            Changed?.Invoke();
        }
    }

    /// <summary>
    /// Same rule CaptureCore uses to set Manual.
    /// </summary>
    public static bool IsAutomaticLabel(string? label) =>
        EnvironmentHistoryRules.IsAutomaticLabel(label);

    /// <summary>
    /// Names blobs with Hex of the hash, matching how StoreBlob names them.
    /// </summary>
    private string BlobPath(string hash) => Path.Combine(StoreRoot, "objects", EnvironmentHistoryPaths.Hex(hash));

    /// <summary>
    /// Rethrows resolution failures with the offending relative path in the message.
    /// </summary>
    private string ResolveGamePath(string relative)
    {
        try { return EnvironmentHistoryPaths.Resolve(GameRoot, relative); }
        catch (IOException ex) { throw new IOException(InvalidPathMessage + "（" + relative + "）", ex); }
    }

    /// <summary>
    /// Returns true with a null hash when the file is absent, matching the null OldHash that
    /// BuildOperations records for a missing file. Returns false only when an existing file cannot
    /// be read.
    /// </summary>
    private static bool TryDigest(string path, out string? hash)
    {
        hash = null;
        try
        {
            if (!File.Exists(path))
                return true;
            hash = EnvironmentHistoryPaths.Sha1(path, CancellationToken.None);
            return true;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            LogWrapper.Warn(ex, "无法读取环境文件：" + path);
            return false;
        }
    }

    /// <summary>
    /// Maps a sub-step's 0..1 progress into from..to, clamping stray values. Example: Slice(p, 0.1,
    /// 0.3) called with 0.5 reports 0.1 + 0.5 × 0.2 = 0.2.
    /// </summary>
    private static Action<double>? Slice(Action<double>? progress, double from, double to)
    {
        if (progress is null)
            return null;
        return value => progress(from + Math.Clamp(value, 0, 1) * (to - from));
    }

    /// <summary>
    /// The order keeps game files untouched until all checks pass: the point's GameRoot must match,
    /// every blob must verify, and the current files must be hashed before any change.
    /// </summary>
    public void Restore(string id, CancellationToken token = default, Action<double>? progress = null)
    {
        var safeId = EnvironmentHistoryPaths.RequirePointId(id);
        lock (Gate)
        using (new BusyScope(this))
        using (new StoreLease(StoreRoot))
        {
            var manifest = ReadManifest(safeId);
            if (!EnvironmentHistoryPaths.PathEquals(manifest.GameRoot, GameRoot))
                throw new IOException(GameRootMismatchMessage);
            VerifyPoint(manifest, token, Slice(progress, 0, 0.1));
            var (current, directories) = ScanForRestore(token, Slice(progress, 0.1, 0.3));
            var operations = BuildOperations(manifest, current);
            progress?.Invoke(0.32);
            // The automatic save stores every current file as a blob in objects, where Rollback
            // looks up old contents through BlobPath(OldHash). If this capture fails, nothing is
            // applied.
            CaptureCore("恢复前自动保存", false, token, Slice(progress, 0.32, 0.6));
            ApplyTransaction(operations, token, Slice(progress, 0.6, 0.98));
            // Runs only after the transaction succeeded.
            RemoveEmptyDirectories(directories, manifest);
            progress?.Invoke(1);
            Changed?.Invoke();
        }
    }

    /// <summary>
    /// Checks every blob the point needs before anything changes. Each must exist, have the
    /// recorded length, and hash back to the recorded digest, and a wrong-sized blob is rejected
    /// without hashing. Every failure, including read errors, becomes BlobMissingMessage, telling
    /// the user the environment was not modified.
    /// </summary>
    private void VerifyPoint(EnvironmentHistoryManifest manifest, CancellationToken token, Action<double>? progress)
    {
        var total = Math.Max(1, manifest.Files.Count);
        var done = 0;
        foreach (var item in manifest.Files.OrderBy(item => item.Key, StringComparer.OrdinalIgnoreCase))
        {
            token.ThrowIfCancellationRequested();
            var source = BlobPath(item.Value.Hash);
            long length;
            try
            {
                var info = new FileInfo(source);
                if (!info.Exists)
                    throw new IOException(BlobMissingMessage);
                length = info.Length;
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            {
                throw new IOException(BlobMissingMessage, ex);
            }
            if (length != item.Value.Length)
                throw new IOException(BlobMissingMessage);
            string actual;
            try { actual = EnvironmentHistoryPaths.Sha1(source, token); }
            catch (IOException ex) { throw new IOException(BlobMissingMessage, ex); }
            if (!string.Equals(actual, item.Value.Hash, StringComparison.Ordinal))
                throw new IOException(BlobMissingMessage);
            progress?.Invoke(++done / (double)total);
        }
    }

    /// <summary>
    /// Hashes every file the scan finds and returns path-to-digest pairs for BuildOperations plus
    /// the walked directories for RemoveEmptyDirectories. Unlike TryDigest, a read failure here
    /// propagates and stops the restore before anything changes.
    /// </summary>
    private (Dictionary<string, string> Files, List<string> Directories) ScanForRestore(CancellationToken token, Action<double>? progress)
    {
        var scanned = Scan(token);
        var files = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        var total = Math.Max(1, scanned.Files.Count);
        var done = 0;
        foreach (var item in scanned.Files.OrderBy(item => item.Key, StringComparer.OrdinalIgnoreCase))
        {
            token.ThrowIfCancellationRequested();
            files[item.Key] = EnvironmentHistoryPaths.Sha1(item.Value.FullPath, token);
            progress?.Invoke(++done / (double)total);
        }
        return (files, scanned.Directories);
    }

    /// <summary>
    /// Produces one operation per differing path over the sorted union of both path sets. A path
    /// present only now becomes Delete; a path in the point becomes Restore, with OldHash null when
    /// it is missing now. Example: point {a: h1} and current {a: h1, b: h2} yield a single Delete
    /// for b with OldHash h2.
    /// </summary>
    private static List<EnvironmentHistoryOperation> BuildOperations(EnvironmentHistoryManifest manifest, IReadOnlyDictionary<string, string> current)
    {
        var paths = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var file in manifest.Files.Keys)
            paths.Add(file);
        foreach (var file in current.Keys)
            paths.Add(file);
        var operations = new List<EnvironmentHistoryOperation>(paths.Count);
        foreach (var relative in paths)
        {
            manifest.Files.TryGetValue(relative, out var saved);
            current.TryGetValue(relative, out var oldHash);
            if (saved != null && string.Equals(saved.Hash, oldHash, StringComparison.Ordinal))
                continue;
            operations.Add(new EnvironmentHistoryOperation
            {
                Relative = relative,
                Action = saved is null ? EnvironmentHistoryAction.Delete : EnvironmentHistoryAction.Restore,
                OldHash = oldHash,
                NewHash = saved?.Hash,
                NewWriteUtc = saved?.WriteUtc ?? default
            });
        }
        return operations;
    }

    /// <summary>
    /// Removes folders that exist now but were not recorded in the point, deepest first, so a
    /// child's removal can empty its parent in time for the parent's turn. Non-empty or vanished
    /// folders stay, and failures are only logged because the files are already restored.
    /// </summary>
    private void RemoveEmptyDirectories(IReadOnlyList<string> currentDirectories, EnvironmentHistoryManifest manifest)
    {
        var saved = new HashSet<string>(manifest.Directories, StringComparer.OrdinalIgnoreCase);
        var deletable = new List<string>();
        foreach (var relative in currentDirectories)
        {
            if (!saved.Contains(relative))
                deletable.Add(relative);
        }
        deletable.Sort((left, right) => Depth(right).CompareTo(Depth(left)));
        foreach (var relative in deletable)
        {
            try
            {
                var path = ResolveGamePath(relative);
                if (!Directory.Exists(path))
                    continue;
                if (Directory.EnumerateFileSystemEntries(path).Any())
                    continue;
                Directory.Delete(path, false);
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            { LogWrapper.Warn(ex, "清理空目录失败：" + relative); }
        }
    }

    /// <summary>
    /// Counts '/' separators, so "mods/a/b" has depth 2.
    /// </summary>
    private static int Depth(string relative) => relative.Count(character => character == '/');

    /// <summary>
    /// One subfolder per restore attempt, each holding a transaction.json.
    /// </summary>
    private string BackupRoot => Path.Combine(VersionFolder, "LORVARA", "EnvironmentBackups");

    /// <summary>
    /// Returns folders that contain a log, sorted by name; on a listing error it returns, unsorted,
    /// whatever was collected before the error.
    /// </summary>
    private List<string> TransactionFolders()
    {
        var result = new List<string>();
        var root = BackupRoot;
        if (!Directory.Exists(root))
            return result;
        try
        {
            foreach (var folder in Directory.EnumerateDirectories(root))
            {
                if (File.Exists(Path.Combine(folder, "transaction.json")))
                    result.Add(folder);
            }
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            LogWrapper.Warn(ex, "读取恢复事务目录失败：" + root);
            return result;
        }
        result.Sort(StringComparer.Ordinal);
        return result;
    }

    /// <summary>
    /// Requires schema 1, normalizes each operation path and validates every non-null OldHash.
    /// Problems become IOExceptions, which HasPendingRestore treats as pending and RecoverCore
    /// reports as failures.
    /// </summary>
    private static EnvironmentHistoryTransaction ReadTransaction(string folder)
    {
        var transaction = EnvironmentHistoryPaths.ReadJson<EnvironmentHistoryTransaction>(Path.Combine(folder, "transaction.json"), TransactionInvalidMessage);
        if (transaction is null || transaction.Schema != 1)
            throw new IOException(TransactionInvalidMessage);
        transaction.Operations ??= [];
        foreach (var operation in transaction.Operations)
        {
            operation.Relative = EnvironmentHistoryPaths.NormalizeRelative(operation.Relative);
            if (operation.OldHash != null)
                EnvironmentHistoryPaths.RequireHash(operation.OldHash);
        }
        return transaction;
    }

    /// <summary>
    /// The full operation list is written with Complete = false before the first file is touched,
    /// so a crash leaves a log that RecoverPending rolls back. An operation whose destination no
    /// longer has OldHash, or cannot be read, is logged and skipped rather than failing the
    /// restore. On success the log is marked complete and its folder deleted.
    /// </summary>
    private void ApplyTransaction(IReadOnlyList<EnvironmentHistoryOperation> operations, CancellationToken token, Action<double>? progress)
    {
        if (operations.Count == 0)
            return;
        var folder = Path.Combine(BackupRoot, EnvironmentHistoryPaths.NewToken());
        var transactionPath = Path.Combine(folder, "transaction.json");
        var transaction = new EnvironmentHistoryTransaction
        {
            Schema = 1,
            Complete = false,
            CreatedUtc = DateTime.UtcNow,
            GameRoot = GameRoot,
            Operations = operations.ToList()
        };
        Directory.CreateDirectory(folder);
        EnvironmentHistoryPaths.WriteJsonAtomic(transactionPath, transaction);
        var applied = new List<int>(operations.Count);
        try
        {
            for (var i = 0; i < operations.Count; i++)
            {
                token.ThrowIfCancellationRequested();
                var operation = operations[i];
                var destination = ResolveGamePath(operation.Relative);
                if (!TryDigest(destination, out var actual))
                    continue;
                if (!string.Equals(actual, operation.OldHash, StringComparison.Ordinal))
                {
                    LogWrapper.Warn("恢复期间文件已被外部修改，已跳过：" + operation.Relative);
                    continue;
                }
                BeforeApply?.Invoke(operation.Relative);
                // The index is recorded before the operation runs, so a half-finished copy or
                // delete is also rolled back.
                applied.Add(i);
                ApplyOperation(operation, destination, token);
                progress?.Invoke((i + 1d) / operations.Count);
            }
            transaction.Complete = true;
            EnvironmentHistoryPaths.WriteJsonAtomic(transactionPath, transaction);
            EnvironmentHistoryPaths.TryDeleteDirectory(folder);
        }
        catch (Exception ex)
        {
            var failures = Rollback(operations, applied);
            if (failures is null)
                EnvironmentHistoryPaths.TryDeleteDirectory(folder);
            else
                throw new IOException(TransactionRollbackFailedMessage + failures, ex);
            throw;
        }
    }

    /// <summary>
    /// Delete clears attributes such as read-only first, and an already missing file counts as
    /// done. Restore needs a valid NewHash and an existing blob, copies it with CopyVerified
    /// against that hash, then sets the recorded write time. A default time is skipped, and a
    /// failure to set it is only logged.
    /// </summary>
    private void ApplyOperation(EnvironmentHistoryOperation operation, string destination, CancellationToken token)
    {
        if (operation.Action == EnvironmentHistoryAction.Delete)
        {
            if (!File.Exists(destination))
                return;
            File.SetAttributes(destination, FileAttributes.Normal);
            File.Delete(destination);
            return;
        }
        var sourceHash = EnvironmentHistoryPaths.RequireHash(operation.NewHash);
        var source = BlobPath(sourceHash);
        if (!File.Exists(source))
            throw new IOException(BlobMissingMessage);
        EnvironmentHistoryPaths.CopyVerified(source, destination, sourceHash, token);
        if (operation.NewWriteUtc == default)
            return;
        try { File.SetLastWriteTimeUtc(destination, operation.NewWriteUtc); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or ArgumentException)
        { LogWrapper.Warn(ex, "恢复文件时间戳失败：" + operation.Relative); }
    }

    /// <summary>
    /// Undoes operations newest first and returns null on full success or a joined list of
    /// failures. A file already at OldHash is left alone, as is a file that is absent and was
    /// absent before, so RecoverCore can pass every logged operation. A null OldHash means the file
    /// did not exist and is deleted; otherwise the old content is copied back from its blob.
    /// </summary>
    private string? Rollback(IReadOnlyList<EnvironmentHistoryOperation> operations, IReadOnlyList<int> applied)
    {
        var failures = new List<string>();
        for (var i = applied.Count - 1; i >= 0; i--)
        {
            var operation = operations[applied[i]];
            try
            {
                var destination = ResolveGamePath(operation.Relative);
                if (TryDigest(destination, out var current) &&
                    string.Equals(current, operation.OldHash, StringComparison.Ordinal))
                    continue;
                if (operation.OldHash is null)
                {
                    if (File.Exists(destination))
                        File.Delete(destination);
                    continue;
                }
                var source = BlobPath(operation.OldHash);
                if (!File.Exists(source))
                {
                    failures.Add(operation.Relative + "（原内容缺失）");
                    continue;
                }
                EnvironmentHistoryPaths.CopyVerified(source, destination, operation.OldHash, CancellationToken.None);
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            {
                failures.Add(operation.Relative + "（" + ex.Message + "）");
            }
        }
        return failures.Count == 0 ? null : string.Join("；", failures);
    }


    /// <summary>
    /// Reads logs under Gate only, without the store lease; an unreadable log counts as pending so
    /// that damage still prompts recovery.
    /// </summary>
    public bool HasPendingRestore
    {
        get
        {
            lock (Gate)
            {
                foreach (var folder in TransactionFolders())
                {
                    try
                    {
                        if (!ReadTransaction(folder).Complete)
                            return true;
                    }
                    catch (IOException)
                    {
                        return true;
                    }
                }
                return false;
            }
        }
    }

    /// <summary>
    /// Changed is raised only when a log folder was removed.
    /// </summary>
    public void RecoverPending()
    {
        lock (Gate)
        using (new BusyScope(this))
        using (new StoreLease(StoreRoot))
        {
            if (RecoverCore(CancellationToken.None))
                Changed?.Invoke();
        }
    }
    /// <summary>
    /// Tries every log folder and gathers failures instead of stopping at the first. Complete logs
    /// are deleted as leftovers, and logs for another GameRoot are reported and kept. Incomplete
    /// logs are rolled back in full, because the log does not record which operations ran, and are
    /// removed only when that succeeds. Any failure is thrown as one IOException at the end;
    /// otherwise the result tells whether anything was removed.
    /// </summary>
    private bool RecoverCore(CancellationToken token)
    {
        var folders = TransactionFolders();
        if (folders.Count == 0)
            return false;
        var failures = new List<string>();
        var changed = false;
        foreach (var folder in folders)
        {
            token.ThrowIfCancellationRequested();
            EnvironmentHistoryTransaction transaction;
            try { transaction = ReadTransaction(folder); }
            catch (IOException ex)
            {
                failures.Add(folder + "（" + ex.Message + "）");
                continue;
            }
            if (transaction.Complete)
            {
                EnvironmentHistoryPaths.TryDeleteDirectory(folder);
                changed = true;
                continue;
            }
            if (!EnvironmentHistoryPaths.PathEquals(transaction.GameRoot, GameRoot))
            {
                failures.Add(folder + "（" + TransactionMismatchMessage + "）");
                continue;
            }
            var applied = Enumerable.Range(0, transaction.Operations.Count).ToArray();
            var error = Rollback(transaction.Operations, applied);
            if (error == null)
            {
                EnvironmentHistoryPaths.TryDeleteDirectory(folder);
                changed = true;
            }
            else
                failures.Add(folder + "（" + error + "）");
        }
        if (failures.Count > 0)
            throw new IOException(TransactionRollbackFailedMessage + string.Join("；", failures));
        return changed;
    }

    /// <summary>
    /// Holds the busy count up for the lifetime of one locked operation.
    /// </summary>
    private sealed class BusyScope : IDisposable
    {
        private readonly EnvironmentHistoryEngine _owner;

        internal BusyScope(EnvironmentHistoryEngine owner)
        {
            _owner = owner;
            Interlocked.Increment(ref owner._busy);
        }

        public void Dispose() => Interlocked.Decrement(ref _owner._busy);
    }

    /// <summary>
    /// Cross-process exclusion over one store through a named mutex derived from StoreRoot. It
    /// waits up to 30 seconds and then throws BusyMessage. An abandoned mutex, left by a holder
    /// that exited without releasing it, counts as acquired. On any failure the handle is disposed
    /// before rethrowing.
    /// </summary>
    private sealed class StoreLease : IDisposable
    {
        private readonly Mutex _mutex;
        private bool _released;

        internal StoreLease(string storeRoot)
        {
            var name = EnvironmentHistoryPaths.LeaseName(storeRoot);
            var mutex = new Mutex(false, name);
            try
            {
                bool acquired;
                try { acquired = mutex.WaitOne(TimeSpan.FromSeconds(30)); }
                catch (AbandonedMutexException) { acquired = true; }
                if (!acquired)
                    throw new IOException(BusyMessage);
            }
            catch
            {
                mutex.Dispose();
                throw;
            }
            _mutex = mutex;
        }

        /// <summary>
        /// Idempotent. ReleaseMutex throws ApplicationException when the calling thread does not
        /// own the mutex; that is logged, and the handle is disposed either way.
        /// </summary>
        public void Dispose()
        {
            if (_released)
                return;
            _released = true;
            try { _mutex.ReleaseMutex(); }
            catch (ApplicationException ex) { LogWrapper.Warn(ex, "释放还原点租约失败。"); }
            finally { _mutex.Dispose(); }
        }
    }
}

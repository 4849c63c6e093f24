/*
 * Creates backup points for worlds, and lists, reads and deletes them in a per-game store under
 * the host's backup root. Capture, listing, reading and deletion take Gate and a BusyScope, so
 * they run one at a time and BusyCount shows how many are inside. CaptureCore builds each point in
 * a temp folder: it scans, zips while hashing, rescans to detect changes, writes the manifest,
 * verifies the archive, and moves the folder into points. The capture entry points then prune
 * older automatic points of the same world and notify the host.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

namespace LORVARA.Core.Minecraft.Saves.Backups;

/// <summary>
/// 管理游戏目录级的存档备份快照。
/// 保存与恢复共用同一把写入锁；恢复前自动写入一次恢复前备份，随后从事务记录完成剩余流程。
/// </summary>
public sealed partial class WorldBackupService {
    /// <summary>
    /// Ceiling on entries counted by ScanTree and on the file and directory counts in a manifest.
    /// </summary>
    private const int MaxFiles = 500000;
    private const long MaxManifest = 64L * 1024 * 1024;
    private const int BufferSize = 128 * 1024;
    private const string ManualReasonText = "手动备份";
    private const string UndoReasonText = "恢复前自动保存";
    private const string ChangedMessage = "存档在备份期间发生变化，未保存本次备份。";
    private const string GameRunningMessage = "请先关闭使用此存档目录的游戏，再备份或恢复存档。";
    private const string PathInvalidMessage = "备份路径无效。";
    private const string PathEscapeMessage = "备份路径越界，已拒绝操作。";
    private const string ManifestInvalidMessage = "备份记录已损坏。";
    private const string ManifestMissingMessage = "备份记录已丢失或过大。";
    private const string LinkMessage = "存档备份不支持链接文件或链接目录。";
    /// <summary>
    /// Point and transaction ids: exactly 32 lowercase hex characters.
    /// </summary>
    private static readonly Regex PointIdPattern = new("\\A[a-f0-9]{32}\\z", RegexOptions.CultureInvariant);
    /// <summary>
    /// Windows device names, alone or with any extension, such as "con" or "COM1.txt", are refused
    /// as path segments.
    /// </summary>
    private static readonly Regex ReservedNamePattern = new(
        "\\A(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])(\\..*)?\\z", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
    private readonly IWorldBackupHost _host;
    /// <summary>
    /// Number of operations inside a BusyScope, read with Volatile by BusyCount from any thread.
    /// </summary>
    private int _busy;
    /// <summary>
    /// Shared lock taken by capture, restore, recovery, listing and deletion.
    /// </summary>
    public object Gate { get; } = new();
    public WorldBackupService(IWorldBackupHost host) {
        ArgumentNullException.ThrowIfNull(host);
        _host = host;
    }
    public int BusyCount => Volatile.Read(ref _busy);
    public bool IsBusy => BusyCount != 0;

    /// <summary>
    /// Returns the new point id. If exitedProcess is given and has not exited, the game counts as
    /// running and the capture is refused.
    /// </summary>
    public string CaptureWorld(string gameFolder, string world, string? reason, int retention,
        CancellationToken token, Action<double>? progress = null, Process? exitedProcess = null) {
        Retain(retention);
        ValidateWorldName(world);
        lock (Gate) using (new BusyScope(this)) {
            var root = Full(gameFolder);
            RequireStopped(root, exitedProcess);
            // A null reason is stored as empty, which makes the point automatic and subject to
            // pruning.
            var id = CaptureCore(root, world, reason ?? "", token, progress);
            // A pruning failure is only logged; the new point stays.
            try { PruneCore(root, world, retention); }
            catch (Exception ex) { _host.Warn(ex, "新备份已保存，但清理旧存档备份失败"); }
            _host.NotifyChanged();
            return id;
        }
    }

    /// <summary>
    /// Only folders containing level.dat are captured, and ".lorvara-" work folders are skipped. Each
    /// world gets an equal share of progress: world index 1 of 4 at 0.5 reports (1 + 0.5) / 4 =
    /// 0.375. A failure stops the remaining worlds, but earlier backups stay.
    /// </summary>
    public IReadOnlyList<string> CaptureFolder(string gameFolder, string? reason, int retention,
        CancellationToken token, Action<double>? progress = null, Process? exitedProcess = null) {
        Retain(retention);
        lock (Gate) using (new BusyScope(this)) {
            var root = Full(gameFolder);
            RequireStopped(root, exitedProcess);
            var saves = Safe(root, "saves");
            if (!Directory.Exists(saves)) return [];
            var worlds = new List<string>();
            foreach (var folder in Directory.EnumerateDirectories(saves)
                         .OrderBy(path => path, StringComparer.OrdinalIgnoreCase)) {
                token.ThrowIfCancellationRequested();
                var name = Path.GetFileName(folder);
                if (!name.StartsWith(".lorvara-", StringComparison.Ordinal) &&
                    File.Exists(Path.Combine(folder, "level.dat")))
                    worlds.Add(name);
            }
            if (worlds.Count == 0) return [];
            var ids = new List<string>(worlds.Count);
            for (var i = 0; i < worlds.Count; i++) {
                token.ThrowIfCancellationRequested();
                // index copies i so each progress closure keeps its own world index.
                var index = i;
                Action<double>? worldProgress = progress == null
                    ? null
                    : value => progress((index + Math.Clamp(value, 0, 1)) / worlds.Count);
                var id = CaptureCore(root, worlds[i], reason ?? "", token, worldProgress);
                try { PruneCore(root, worlds[i], retention); }
                catch (Exception ex) { _host.Warn(ex, "新备份已保存，但清理旧存档备份失败"); }
                ids.Add(id);
            }
            _host.NotifyChanged();
            return ids;
        }
    }

    private string CaptureCore(string gameFolder, string world, string reason,
        CancellationToken token, Action<double>? progress) {
        var worldFolder = Safe(gameFolder, "saves/" + world);
        if (!Directory.Exists(worldFolder)) throw new IOException("存档文件夹不存在。");
        // Links anywhere between the world folder and the game folder are refused before any work
        // starts.
        EnsureNoLinks(worldFolder, gameFolder);
        var store = Store(gameFolder);
        var id = Guid.NewGuid().ToString("N");
        var pointFolder = Safe(store, "points/" + id);
        // The temp folder is created in the store beside points, so the final Directory.Move into
        // points stays on one volume.
        var temp = Safe(store, ".lorvara-backup-" + id);
        Directory.CreateDirectory(temp);
        var committed = false;
        try {
            // session.lock stays held exclusively for the whole scan, archive and verify sequence,
            // so a game cannot open the world in the meantime.
            using (SessionLock(worldFolder)) {
                RequireStopped(gameFolder);
                var directories = new List<string>();
                var before = ScanTree(worldFolder, token, directories);
                // This sum from the first scan becomes the manifest's Bytes, which
                // ValidateManifest later checks against the sum of hashed lengths.
                var bytes = before.Values.Sum(snapshot => snapshot.Length);
                var label = SafeLabel(worldFolder, world);
                var archive = Path.Combine(temp, "world.zip");
                var files = new Dictionary<string, WorldBackupFile>(StringComparer.OrdinalIgnoreCase);
                var reporter = new ByteProgress(progress, bytes);
                long done = 0;
                using (var output = new FileStream(archive, FileMode.CreateNew, FileAccess.Write,
                           FileShare.None, BufferSize, FileOptions.SequentialScan))
                using (var zip = new ZipArchive(output, ZipArchiveMode.Create, false)) {
                    foreach (var (relative, snapshot) in before) {
                        token.ThrowIfCancellationRequested();
                        var path = Path.Combine(worldFolder, relative.Replace('/', Path.DirectorySeparatorChar));
                        var entry = zip.CreateEntry(relative, CompressionLevel.Optimal);
                        // Zip entries store local times clamped by ZipTime to the range the format
                        // can hold.
                        entry.LastWriteTime = ZipTime(snapshot.WriteUtc);
                        using var stream = entry.Open();
                        // The length is not checked during the copy. The recorded length is what
                        // was actually read, and the rescan below catches files that changed while
                        // being copied.
                        var (length, hash) = CopyHash(path, stream, token, -1,
                            chunk => reporter.Report(done += chunk));
                        files[relative] = new WorldBackupFile {
                            Length = length, Sha256 = hash, WriteUtc = snapshot.WriteUtc
                        };
                    }
                }
                var afterDirectories = new List<string>();
                var after = ScanTree(worldFolder, token, afterDirectories);
                // An added, removed or renamed file or directory, or any change of length or write
                // time, discards the capture.
                if (after.Count != before.Count || !SetsEqual(directories, afterDirectories))
                    throw new IOException(ChangedMessage);
                foreach (var (relative, snapshot) in before) {
                    if (!after.TryGetValue(relative, out var current) || current.Length != snapshot.Length ||
                        current.WriteUtc != snapshot.WriteUtc)
                        throw new IOException(ChangedMessage);
                }
                var manifest = new WorldBackupManifest {
                    Schema = 1,
                    Id = id,
                    GameFolder = gameFolder,
                    World = world,
                    Label = label,
                    Created = DateTime.UtcNow,
                    Reason = reason,
                    Manual = IsManualReason(reason),
                    Bytes = bytes,
                    ArchiveBytes = new FileInfo(archive).Length,
                    Files = files,
                    Directories = directories
                };
                // The manifest goes into temp first, and ReadArchive then re-reads the finished
                // zip against it. A point reaches points only after every entry has been verified.
                WriteJson(Safe(temp, "manifest.json"), manifest);
                ReadArchive(temp, manifest, token, null, null);
                // Checked once more right before publishing the point.
                RequireStopped(gameFolder);
                token.ThrowIfCancellationRequested();
                Directory.CreateDirectory(Safe(store, "points"));
                // Moving the finished folder is the commit; if this is not reached, finally
                // deletes the temp folder.
                Directory.Move(temp, pointFolder);
                committed = true;
            }
            progress?.Invoke(1);
            return id;
        } finally {
            if (!committed) TryDeleteTree(store, temp);
        }
    }

    private static bool SetsEqual(List<string> left, List<string> right) {
        // Counts must match and every right entry must appear in left, compared
        // case-insensitively.
        if (left.Count != right.Count) return false;
        var set = new HashSet<string>(left, StringComparer.OrdinalIgnoreCase);
        return right.All(set.Contains);
    }

    private static DateTimeOffset ZipTime(DateTime utc) {
        // Zip entries hold DOS local times, covering 1980-01-01 to 2107-12-31 23:59:58; values
        // outside that range are clamped to its ends.
        var local = AsUtc(utc).ToLocalTime();
        var earliest = new DateTime(1980, 1, 1);
        var latest = new DateTime(2107, 12, 31, 23, 59, 58);
        if (local < earliest) local = earliest;
        if (local > latest) local = latest;
        return new DateTimeOffset(local, TimeZoneInfo.Local.GetUtcOffset(local));
    }

    /// <summary>获取游戏目录对应的备份空间。</summary>
    public string Store(string gameFolder) {
        var full = Full(gameFolder);
        var root = Full(_host.BackupRoot);
        // The folder name hashes the upper-cased full game path, so C:\Games\MC and c:\games\mc\
        // map to the same store.
        return Safe(root, DigestName(full.ToUpperInvariant()));
    }

    /// <summary>列出当前游戏目录下所有拥有合法记录的备份点。</summary>
    public IReadOnlyList<WorldBackupPoint> Points(string gameFolder) {
        lock (Gate) using (new BusyScope(this)) {
            var root = Full(gameFolder);
            var store = Safe(Store(root), "points");
            if (!Directory.Exists(store)) return [];
            var result = new List<WorldBackupPoint>();
            // A broken point is logged and left out instead of failing the listing. The result is
            // newest first, with ties broken by id descending.
            foreach (var folder in Directory.EnumerateDirectories(store)) {
                var id = Path.GetFileName(folder);
                if (!PointIdPattern.IsMatch(id)) continue;
                try {
                    var manifest = ReadManifest(root, id);
                    result.Add(ToPoint(manifest, folder));
                } catch (Exception ex) {
                    _host.Warn(ex, "跳过损坏的存档备份记录。");
                }
            }
            return result.OrderByDescending(point => point.CreatedUtc)
                .ThenByDescending(point => point.Id, StringComparer.Ordinal).ToArray();
        }
    }

    public WorldBackupPoint Point(string gameFolder, string id) {
        lock (Gate) using (new BusyScope(this)) {
            var root = Full(gameFolder);
            var manifest = ReadManifest(root, id);
            var folder = Safe(Store(root), $"points/{id}");
            return ToPoint(manifest, folder);
        }
    }

    /// <summary>把选中的点移入同卷删除区，并返回删除区路径。</summary>
    public string? DeletePoints(string gameFolder, IEnumerable<string> ids) {
        ArgumentNullException.ThrowIfNull(ids);
        lock (Gate) using (new BusyScope(this)) {
            var root = Full(gameFolder);
            // Duplicate ids collapse; an empty selection returns null without creating a deleted
            // folder.
            var selected = ids.Distinct(StringComparer.Ordinal).ToArray();
            if (selected.Length == 0) return null;
            var storeRoot = Store(root);
            var storeFolder = Safe(storeRoot, "points");
            // Every id is validated and its manifest read before anything moves, so one bad id
            // aborts the request with nothing moved.
            foreach (var id in selected) {
                PointId(id);
                ReadManifest(root, id);
            }
            var trash = Safe(storeRoot, "deleted/" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(trash);
            var moved = new List<(string Source, string Destination)>();
            try {
                foreach (var id in selected) {
                    var source = Safe(storeFolder, id);
                    var destination = Safe(trash, id);
                    Directory.Move(source, destination);
                    moved.Add((source, destination));
                }
            } catch {
                foreach (var item in moved.AsEnumerable().Reverse())
                    try { Directory.Move(item.Destination, item.Source); }
                    catch (Exception ex) { _host.Warn(ex, "回滚备份删除失败"); }
                throw;
            }
            _host.NotifyChanged();
            return trash;
        }
    }

    public bool HasActiveGame(string gameFolder, Process? exitedProcess = null) {
        try {
            // A caller's process that has not exited counts as a running game.
            if (exitedProcess != null && !exitedProcess.HasExited) return true;
            var root = Full(gameFolder);
            foreach (var watcher in _host.Watchers()) {
                if (watcher.Pid <= 0 || !IsProcessAlive(watcher.Pid, watcher.StartedUtc)) continue;
                // A live watcher matches when its game folder equals this one or when it records
                // no folder at all.
                if (string.IsNullOrEmpty(watcher.GameFolder) || PathEquals(watcher.GameFolder, root)) return true;
            }
            return false;
        } catch (Exception ex) {
            _host.Warn(ex, "检查游戏是否仍在运行失败，已按仍在运行处理。");
            // Any error counts as a running game, so callers refuse to back up or restore.
            return true;
        }
    }

    public void OpenFolder(string gameFolder) {
        var store = Store(gameFolder);
        if (!Directory.Exists(store)) {
            _host.Hint("此游戏目录还没有存档备份。", false);
            return;
        }
        _host.OpenFolder(store);
    }

    public void NotifyChanged() => _host.NotifyChanged();

    /// <summary>
    /// The localized manual text must match exactly; "manual" matches in any letter case.
    /// </summary>
    public static bool IsManualReason(string? reason) =>
        string.Equals(reason, ManualReasonText, StringComparison.Ordinal) ||
        string.Equals(reason, "manual", StringComparison.OrdinalIgnoreCase);
}

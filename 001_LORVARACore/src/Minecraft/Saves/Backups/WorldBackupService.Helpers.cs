/*
 * Supplies the shared machinery behind capture, restore, prune and delete: path normalization and
 * containment checks, manifest reading and validation, JSON writes through a temp file, tree
 * scanning, hashed copying and recursive deletion. Paths go through Full to be normalized, then
 * through Safe for every relative piece under a store or saves root. As a result, each later IO
 * call works on a path already checked for escape, reserved names and reparse points. ReadManifest
 * chains Safe, ReadJson, NormalizeManifest and ValidateManifest in that order, because validation
 * expects normalized keys and non-null collections. Transfer is the one copy loop, used both to
 * stream files into archives and to verify hashes.
 */
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace LORVARA.Core.Minecraft.Saves.Backups;

public sealed partial class WorldBackupService {
    /// <summary>
    /// Length and UTC last write time of one file as seen by ScanTree; CaptureCore compares these
    /// before and after archiving, and MatchTree compares the lengths with a manifest.
    /// </summary>
    private readonly record struct WorldBackupSnapshot(long Length, DateTime WriteUtc);

    /// <summary>
    /// Turns byte counts into a 0..1 fraction of the total and throttles it. The first report
    /// always goes through because _lastBytes starts at -1.
    /// </summary>
    private sealed class ByteProgress {
        private readonly Action<double>? _callback;
        private readonly long _total;
        private long _lastTicks;
        private long _lastBytes = -1;

        internal ByteProgress(Action<double>? callback, long total) {
            _callback = callback;
            _total = total;
        }

        internal void Report(long done) {
            if (_callback == null) return;
            var now = Environment.TickCount64;
            // A report is dropped only when fewer than 4 MiB and fewer than 200 ms have passed
            // since the last forwarded one. With a 100 MiB total: a report at 1 MiB passes (0.01),
            // one at 2 MiB within 200 ms is dropped, and one at 5 MiB passes (0.05).
            if (_lastBytes >= 0 && done - _lastBytes < 4 * 1024 * 1024 && now - _lastTicks < 200) return;
            _lastBytes = done;
            _lastTicks = now;
            // A total of zero or less reports 1, so an empty world shows as complete instead of
            // dividing by zero.
            _callback(_total <= 0 ? 1 : Math.Clamp((double)done / _total, 0, 1));
        }
    }

    /// <summary>
    /// Counts one operation in the owner's _busy for the lifetime of a using block. Exchange clears
    /// the owner on the first Dispose, so a second Dispose does not decrement again.
    /// </summary>
    private sealed class BusyScope : IDisposable {
        private WorldBackupService? _owner;

        internal BusyScope(WorldBackupService owner) {
            _owner = owner;
            Interlocked.Increment(ref owner._busy);
        }

        public void Dispose() {
            var owner = Interlocked.Exchange(ref _owner, null);
            if (owner != null) Interlocked.Decrement(ref owner._busy);
        }
    }

    /// <summary>
    /// Names a store folder by the lowercase hex SHA-256 of the text. The result is always 64
    /// characters with no path separators, whatever the input.
    /// </summary>
    private static string DigestName(string value) {
        var bytes = System.Text.Encoding.UTF8.GetBytes(value);
        return Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant();
    }

    /// <summary>
    /// Produces an absolute path with the extended-length prefix removed and trailing separators
    /// trimmed, except on a bare root such as C:\. This lets case-insensitive string comparison
    /// match the same folder. Format errors from GetFullPath are rethrown as IOException, so
    /// callers handle one exception type.
    /// </summary>
    private string Full(string path) {
        if (string.IsNullOrWhiteSpace(path)) throw new IOException(PathInvalidMessage);
        string full;
        try { full = Path.GetFullPath(StripExtendedPrefix(path)); }
        catch (Exception ex) when (ex is ArgumentException or NotSupportedException or PathTooLongException) {
            throw new IOException(PathInvalidMessage, ex);
        }
        var root = Path.GetPathRoot(full) ?? "";
        if (full.Length > root.Length) full = full.TrimEnd(Path.DirectorySeparatorChar,
            Path.AltDirectorySeparatorChar);
        return full;
    }

    private static string StripExtendedPrefix(string path) {
        // \\?\UNC\server\share becomes \\server\share: the eight-character prefix is replaced by
        // two backslashes.
        if (path.StartsWith(@"\\?\UNC\", StringComparison.OrdinalIgnoreCase)) return @"\\" + path[8..];
        return path.StartsWith(@"\\?\", StringComparison.Ordinal) ? path[4..] : path;
    }

    /// <summary>
    /// Joins relative under root after rejecting empty, NUL-containing, rooted, dot-segment and
    /// reserved-name parts. It then confirms the result stays inside root and, unless checkLinks is
    /// false, that no existing element between the result and root is a reparse point. ReadArchive
    /// passes false when building its destination folder.
    /// </summary>
    private string Safe(string root, string relative, bool checkLinks = true) {
        if (string.IsNullOrEmpty(relative) || relative.IndexOf('\0') >= 0) throw new IOException(PathInvalidMessage);
        if (relative[0] is '/' or '\\' || Path.IsPathRooted(relative))
            throw new IOException(PathEscapeMessage);
        // Both slash kinds split, and empty entries are dropped, so "a//b" becomes a and b. Input
        // made only of separators has already failed the leading-separator check.
        var parts = relative.Split(['/', '\\'], StringSplitOptions.RemoveEmptyEntries);
        if (parts.Length == 0) throw new IOException(PathInvalidMessage);
        foreach (var part in parts) SafePart(part);
        var path = Path.GetFullPath(Path.Combine(root, string.Join(Path.DirectorySeparatorChar, parts)));
        if (!IsWithin(root, path)) throw new IOException(PathEscapeMessage);
        if (checkLinks) EnsureNoLinks(path, root);
        return path;
    }

    private static void SafePart(string part) {
        if (part.Length == 0 || part.Trim().Length == 0) throw new IOException(PathInvalidMessage);
        if (part is "." or "..") throw new IOException(PathEscapeMessage);
        // Windows strips trailing spaces and dots from names, so allowing them would let two
        // different names resolve to one file.
        if (part.EndsWith(' ') || part.EndsWith('.')) throw new IOException(PathInvalidMessage);
        if (part.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0) throw new IOException(PathInvalidMessage);
        if (ReservedNamePattern.IsMatch(part)) throw new IOException(PathInvalidMessage);
    }

    /// <summary>
    /// Checks names stored in a manifest or a zip entry, which must use forward slashes only, and
    /// applies SafePart to each segment. A trailing slash leaves an empty last segment and is
    /// refused, so callers trim directory entries first.
    /// </summary>
    private static void ValidateRelativeName(string name) {
        if (string.IsNullOrEmpty(name) || name.IndexOf('\\') >= 0 || name.StartsWith('/'))
            throw new IOException(ManifestInvalidMessage);
        foreach (var part in name.Split('/')) SafePart(part);
    }

    /// <summary>
    /// Appends a separator before the prefix test, so root C:\saves does not match C:\saves2\x. The
    /// root itself counts as outside.
    /// </summary>
    private static bool IsWithin(string root, string path) {
        var prefix = root.EndsWith(Path.DirectorySeparatorChar)
            ? root
            : root + Path.DirectorySeparatorChar;
        return path.StartsWith(prefix, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Walks from path up to stopAt and refuses any existing element that is a reparse point;
    /// elements that do not exist yet are skipped. The walk ends after checking stopAt, when the
    /// path becomes shorter than stopAt, or when there is no parent. A failed attribute read ends
    /// the walk without error.
    /// </summary>
    private static void EnsureNoLinks(string path, string stopAt) {
        var current = path;
        while (current.Length >= stopAt.Length) {
            if (Directory.Exists(current) || File.Exists(current)) {
                FileAttributes attributes;
                try { attributes = File.GetAttributes(current); }
                catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) { break; }
                if ((attributes & FileAttributes.ReparsePoint) != 0)
                    throw new IOException(LinkMessage);
            }
            if (string.Equals(current, stopAt, StringComparison.OrdinalIgnoreCase)) return;
            var parent = Path.GetDirectoryName(current);
            if (string.IsNullOrEmpty(parent)) return;
            current = parent;
        }
    }

    /// <summary>
    /// Accepts exactly 32 lowercase hex characters, the form produced by Guid.ToString("N") for
    /// point and transaction ids.
    /// </summary>
    private static string PointId(string id) {
        if (string.IsNullOrEmpty(id) || !PointIdPattern.IsMatch(id)) throw new IOException("存档备份编号无效。");
        return id;
    }

    /// <summary>
    /// A world must be a single folder name. The ".lorvara-" prefix is reserved for the stage, before
    /// and temp folders this service creates under saves.
    /// </summary>
    private static void ValidateWorldName(string world) {
        // Path.GetFileName(world) != world rejects any name with a separator; for example "a/b"
        // yields "b".
        if (string.IsNullOrWhiteSpace(world) || Path.GetFileName(world) != world || world is "." or ".." ||
            world.StartsWith(".lorvara-", StringComparison.Ordinal) ||
            world.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            throw new IOException("存档文件夹名称无效。");
    }

    /// <summary>
    /// Range 1 to 50 inclusive. The value is returned so callers can validate inline.
    /// </summary>
    private static int Retain(int retention) {
        if (retention is < 1 or > 50)
            throw new IOException("每个世界保留的备份份数必须为 1 到 50。");
        return retention;
    }

    /// <summary>
    /// gameFolder must already be a Full path, because ValidateManifest compares it with Full of
    /// the recorded folder using a plain case-insensitive string comparison.
    /// </summary>
    private WorldBackupManifest ReadManifest(string gameFolder, string id) {
        PointId(id);
        var folder = Safe(Store(gameFolder), $"points/{id}");
        if (!Directory.Exists(folder)) throw new IOException("存档备份不存在或已被移除。");
        var manifest = ReadJson<WorldBackupManifest>(Safe(folder, "manifest.json"));
        NormalizeManifest(manifest);
        ValidateManifest(manifest, folder, gameFolder);
        return manifest;
    }

    /// <summary>
    /// Turns nulls into empty values, trims text fields, forces times to UTC, and rewrites
    /// backslashes in file keys and directories as forward slashes. File keys that collide
    /// case-insensitively, such as "region/r.0.0.mca" and "Region\r.0.0.mca", make the manifest
    /// invalid. Duplicate directories are merged, keeping first-seen order.
    /// </summary>
    private static void NormalizeManifest(WorldBackupManifest manifest) {
        manifest.Id = (manifest.Id ?? "").Trim();
        manifest.GameFolder = (manifest.GameFolder ?? "").Trim();
        manifest.World = (manifest.World ?? "").Trim();
        manifest.Label = (manifest.Label ?? "").Trim();
        manifest.Reason = (manifest.Reason ?? "").Trim();
        manifest.Created = AsUtc(manifest.Created);
        // An empty label falls back to the world folder name.
        if (manifest.Label.Length == 0) manifest.Label = manifest.World;
        var files = new Dictionary<string, WorldBackupFile>(StringComparer.OrdinalIgnoreCase);
        foreach (var item in manifest.Files ?? []) {
            var relative = (item.Key ?? "").Replace('\\', '/');
            var file = item.Value;
            if (file == null) throw new IOException(ManifestInvalidMessage);
            file.WriteUtc = AsUtc(file.WriteUtc);
            if (!files.TryAdd(relative, file)) throw new IOException(ManifestInvalidMessage);
        }
        manifest.Files = files;
        var directories = new List<string>();
        var directorySet = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var directory in manifest.Directories ?? []) {
            var normalized = (directory ?? "").Replace('\\', '/').TrimEnd('/');
            if (directorySet.Add(normalized)) directories.Add(normalized);
        }
        manifest.Directories = directories;
    }

    /// <summary>
    /// Requires schema 1, a well-formed id, the same game folder, and a valid world name. It also
    /// requires at most MaxFiles files and at most MaxFiles directories, relative names that pass
    /// SafePart, and no session.lock entry. File lengths must be non-negative and sum to Bytes,
    /// hashes must be 32-byte base64, and world.zip must exist.
    /// </summary>
    private void ValidateManifest(WorldBackupManifest manifest, string pointFolder, string gameFolder) {
        if (manifest.Schema != 1)
            throw new IOException("备份记录版本不受支持。");
        PointId(manifest.Id);
        if (!string.Equals(Full(manifest.GameFolder), gameFolder, StringComparison.OrdinalIgnoreCase))
            throw new IOException("备份记录与当前游戏目录不匹配。");
        ValidateWorldName(manifest.World);
        if (manifest.Files.Count > MaxFiles || manifest.Directories.Count > MaxFiles)
            throw new IOException(ManifestInvalidMessage);
        long total = 0;
        foreach (var item in manifest.Files) {
            ValidateRelativeName(item.Key);
            if (string.Equals(item.Key, "session.lock", StringComparison.OrdinalIgnoreCase))
                throw new IOException(ManifestInvalidMessage);
            var file = item.Value;
            // Checking total against long.MaxValue minus the length before adding keeps the
            // running sum from overflowing.
            if (file == null || file.Length < 0 || total > long.MaxValue - file.Length)
                throw new IOException(ManifestInvalidMessage);
            total += file.Length;
            try {
                var hash = Convert.FromBase64String(file.Sha256);
                if (hash.Length != 32) throw new IOException(ManifestInvalidMessage);
            } catch (FormatException ex) {
                throw new IOException(ManifestInvalidMessage, ex);
            }
        }
        // For example, files of 10 and 20 bytes require Bytes to be exactly 30.
        if (total != manifest.Bytes) throw new IOException("备份记录与实际文件不一致。");
        foreach (var directory in manifest.Directories) ValidateRelativeName(directory);
        if (!File.Exists(Safe(pointFolder, "world.zip")))
            throw new IOException("备份文件已丢失。");
    }

    /// <summary>
    /// Healthy is set to true because both callers reach this only after ReadManifest has validated
    /// the point.
    /// </summary>
    private WorldBackupPoint ToPoint(WorldBackupManifest manifest, string folder) {
        return new WorldBackupPoint {
            Id = manifest.Id,
            World = manifest.World,
            Label = manifest.Label,
            Reason = manifest.Reason,
            CreatedUtc = manifest.Created,
            Manual = manifest.Manual,
            Bytes = manifest.Bytes,
            ArchiveBytes = manifest.ArchiveBytes,
            FileCount = manifest.Files.Count,
            Files = manifest.Files,
            Directories = manifest.Directories,
            Healthy = true,
            Folder = folder,
            Description = manifest.World + " · " + manifest.Reason + " · " + _host.FormatSize(manifest.Bytes)
        };
    }

    /// <summary>
    /// An absent file, or one larger than MaxManifest (64 MiB), is refused before reading. Read
    /// errors, parse errors and a null result all surface as IOException.
    /// </summary>
    private static T ReadJson<T>(string path) where T : class {
        var info = new FileInfo(path);
        if (!info.Exists || info.Length > MaxManifest)
            throw new IOException(ManifestMissingMessage);
        string text;
        try { text = File.ReadAllText(path, Encoding.UTF8); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) {
            throw new IOException(ManifestMissingMessage, ex);
        }
        try {
            var value = System.Text.Json.JsonSerializer.Deserialize<T>(text, WorldBackupJson.Options);
            return value ?? throw new IOException(ManifestInvalidMessage);
        } catch (System.Text.Json.JsonException ex) {
            throw new IOException(ManifestInvalidMessage, ex);
        }
    }

    /// <summary>
    /// Writes to a uniquely named sibling temp file, flushes it to disk, then replaces the target
    /// with one overwriting File.Move, so the target is never rewritten in place. If anything fails
    /// before the move, finally deletes the temp file; after a successful move the temp file no
    /// longer exists.
    /// </summary>
    private static void WriteJson<T>(string path, T value) {
        var parent = Path.GetDirectoryName(path);
        if (!string.IsNullOrEmpty(parent)) Directory.CreateDirectory(parent);
        var temp = path + ".lorvara-" + Guid.NewGuid().ToString("N");
        try {
            var bytes = System.Text.Json.JsonSerializer.SerializeToUtf8Bytes(value, WorldBackupJson.Options);
            using (var stream = new FileStream(temp, FileMode.CreateNew, FileAccess.Write, FileShare.None)) {
                stream.Write(bytes);
                stream.Flush(true);
            }
            File.Move(temp, path, true);
        } finally {
            if (File.Exists(temp)) {
                try { File.Delete(temp); } catch { }
            }
        }
    }

    /// <summary>
    /// Unspecified times are taken to be UTC already, not converted from local time.
    /// </summary>
    private static DateTime AsUtc(DateTime value) {
        return value.Kind switch {
            DateTimeKind.Utc => value,
            DateTimeKind.Local => value.ToUniversalTime(),
            _ => DateTime.SpecifyKind(value, DateTimeKind.Utc)
        };
    }

    /// <summary>
    /// Keeps the newest retention automatic points of one world, ordered by creation time and then
    /// by id descending to break ties. Manual points and points of other worlds are never counted
    /// or deleted, and unreadable points are logged and left alone. For example, retention 3 with
    /// five automatic points deletes the two oldest.
    /// </summary>
    private void PruneCore(string gameFolder, string world, int retention) {
        var storeFolder = Safe(Store(gameFolder), "points");
        if (!Directory.Exists(storeFolder)) return;
        var points = new List<(string Id, DateTime Created)>();
        foreach (var folder in Directory.EnumerateDirectories(storeFolder)) {
            var id = Path.GetFileName(folder);
            if (!PointIdPattern.IsMatch(id)) continue;
            try {
                var manifest = ReadManifest(gameFolder, id);
                if (manifest.Manual) continue;
                if (!string.Equals(manifest.World, world, StringComparison.OrdinalIgnoreCase)) continue;
                points.Add((id, manifest.Created));
            } catch (Exception ex) {
                _host.Warn(ex, "跳过损坏的存档备份记录。");
            }
        }
        var doomed = points.OrderByDescending(candidate => candidate.Created)
            .ThenByDescending(candidate => candidate.Id, StringComparer.Ordinal).Skip(retention);
        foreach (var point in doomed) {
            try { DeletePointFolder(gameFolder, point.Id); }
            catch (Exception ex) { _host.Warn(ex, "新备份已保存，但清理旧存档备份失败"); }
        }
    }

    private void DeletePointFolder(string gameFolder, string id) {
        var storeFolder = Safe(Store(gameFolder), "points");
        PointId(id);
        DeleteTree(storeFolder, Safe(storeFolder, id));
    }

    /// <summary>
    /// Walks the folder depth-first with an explicit stack. It returns files keyed by forward-slash
    /// relative path, sorted case-insensitively, with their length and write time. session.lock is
    /// left out at every depth, and subfolders are collected into directories when a list is given.
    /// A reparse point aborts the scan, as does passing MaxFiles entries, counting files and
    /// folders together.
    /// </summary>
    private static SortedDictionary<string, WorldBackupSnapshot> ScanTree(
        string folder, CancellationToken token, List<string>? directories = null) {
        var result = new SortedDictionary<string, WorldBackupSnapshot>(StringComparer.OrdinalIgnoreCase);
        var stack = new Stack<string>();
        stack.Push(folder);
        int count = 0;
        while (stack.Count > 0) {
            token.ThrowIfCancellationRequested();
            var current = stack.Pop();
            var enumerator = Directory.EnumerateFileSystemEntries(current).GetEnumerator();
            // The lazy enumerator raises IO errors from MoveNext, so the catch wraps MoveNext
            // rather than the EnumerateFileSystemEntries call.
            using (enumerator) while (true) {
                token.ThrowIfCancellationRequested();
                string entry;
                try {
                    if (!enumerator.MoveNext()) break;
                    entry = enumerator.Current;
                } catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) {
                    throw new IOException("读取存档目录失败：" + current, ex);
                }
                if (++count > MaxFiles) throw new IOException("存档文件过多，无法备份。");
                FileAttributes attributes;
                try { attributes = File.GetAttributes(entry); }
                catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) {
                    throw new IOException("读取存档文件失败：" + entry, ex);
                }
                if ((attributes & FileAttributes.ReparsePoint) != 0) throw new IOException(LinkMessage);
                var relative = Path.GetRelativePath(folder, entry).Replace(Path.DirectorySeparatorChar, '/');
                if ((attributes & FileAttributes.Directory) != 0) {
                    directories?.Add(relative);
                    stack.Push(entry);
                } else if (!string.Equals(Path.GetFileName(entry), "session.lock",
                    StringComparison.OrdinalIgnoreCase)) {
                    var info = new FileInfo(entry);
                    // A file that disappears between enumeration and FileInfo is left out instead
                    // of failing the scan.
                    if (info.Exists) result[relative] = new(info.Length, info.LastWriteTimeUtc);
                }
            }
        }
        return result;
    }

    /// <summary>
    /// Opens the source with read, write and delete sharing, so a file another process still has
    /// open can be read. Passing -1 as expectedLength skips the length checks.
    /// </summary>
    private static (long Length, string Sha256) CopyHash(string path, Stream? output,
        CancellationToken token, long expectedLength, Action<long>? onChunk) {
        using var input = new FileStream(path, FileMode.Open, FileAccess.Read,
            FileShare.Read | FileShare.Write | FileShare.Delete, BufferSize, FileOptions.SequentialScan);
        return Transfer(input, output, token, expectedLength, onChunk);
    }

    private static string HashFile(string path, CancellationToken token, Action<long>? onChunk) =>
        CopyHash(path, null, token, -1, onChunk).Sha256;

    /// <summary>
    /// Copies input to output, when one is given, in BufferSize chunks while hashing with SHA-256,
    /// and returns the byte total and base64 digest. With expectedLength of zero or more, it throws
    /// as soon as too many bytes arrive and again at the end if too few did. onChunk receives each
    /// chunk's size, not the running total.
    /// </summary>
    private static (long Length, string Sha256) Transfer(Stream input, Stream? output,
        CancellationToken token, long expectedLength, Action<long>? onChunk) {
        var buffer = ArrayPool<byte>.Shared.Rent(BufferSize);
        try {
            long total = 0;
            using var hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256);
            while (true) {
                token.ThrowIfCancellationRequested();
                var read = input.Read(buffer, 0, BufferSize);
                if (read <= 0) break;
                hash.AppendData(buffer, 0, read);
                output?.Write(buffer, 0, read);
                total += read;
                if (expectedLength >= 0 && total > expectedLength) throw new IOException("备份文件长度与记录不一致。");
                onChunk?.Invoke(read);
            }
            if (expectedLength >= 0 && total != expectedLength) throw new IOException("备份文件长度与记录不一致。");
            return (total, Convert.ToBase64String(hash.GetHashAndReset()));
        } finally { ArrayPool<byte>.Shared.Return(buffer); }
    }

    /// <summary>
    /// Deletes bottom-up by hand: files first, with attributes reset so read-only files can be
    /// removed, then each subfolder after a fresh reparse-point check, then the emptied folder
    /// itself. The folder must exist and lie strictly under root.
    /// </summary>
    private static void DeleteTree(string root, string folder) {
        if (!IsWithin(root, folder) || !Directory.Exists(folder))
            throw new IOException(PathEscapeMessage);
        EnsureNoLinks(folder, root);
        foreach (var file in Directory.EnumerateFiles(folder)) {
            File.SetAttributes(file, FileAttributes.Normal);
            File.Delete(file);
        }
        foreach (var directory in Directory.EnumerateDirectories(folder)) {
            EnsureNoLinks(directory, root);
            DeleteTree(root, directory);
        }
        Directory.Delete(folder, false);
    }

    private void TryDeleteTree(string root, string folder) {
        try { if (Directory.Exists(folder)) DeleteTree(root, folder); }
        catch (Exception ex) { _host.Warn(ex, "清理存档备份临时目录失败"); }
    }

    /// <summary>
    /// Opens session.lock with no sharing and returns the handle, so the caller keeps it locked for
    /// the span of a using block. When no lock file exists it returns null and nothing is held. A
    /// failure to open is reported as the world being in use.
    /// </summary>
    private FileStream? SessionLock(string worldFolder) {
        var path = Path.Combine(worldFolder, "session.lock");
        if (!File.Exists(path)) return null;
        try { return new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.None); }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException) {
            throw new IOException("该存档仍被其他程序使用，请关闭游戏后重试。", ex);
        }
    }

    private void RequireStopped(string gameFolder, Process? exitedProcess = null) {
        if (HasActiveGame(gameFolder, exitedProcess)) throw new IOException(GameRunningMessage);
    }

    /// <summary>
    /// Errors from the host's label lookup are logged and the folder name is used, so a
    /// display-name problem does not stop a backup.
    /// </summary>
    private string SafeLabel(string worldFolder, string world) {
        try {
            var label = _host.WorldLabel(worldFolder);
            if (!string.IsNullOrWhiteSpace(label)) return label.Trim();
        } catch (Exception ex) {
            _host.Warn(ex, "读取存档显示名称失败，已使用文件夹名。");
        }
        return world;
    }

    /// <summary>
    /// A pid counts as alive when it is not this process, has not exited, and started within 2
    /// seconds of the recorded time; a default start time skips the time check. The time check
    /// tells a reused pid apart from the recorded process. ArgumentException (no such process) and
    /// InvalidOperationException count as not alive; any other error counts as alive.
    /// </summary>
    private static bool IsProcessAlive(int pid, DateTime startedUtc) {
        if (pid <= 0 || pid == Environment.ProcessId) return false;
        try {
            using var process = Process.GetProcessById(pid);
            if (process.HasExited) return false;
            if (startedUtc == default) return true;
            return Math.Abs((process.StartTime.ToUniversalTime() - AsUtc(startedUtc)).TotalSeconds) <= 2;
        } catch (ArgumentException) {
            return false;
        } catch (InvalidOperationException) {
            return false;
        } catch {
            return true;
        }
    }

    /// <summary>
    /// A path that cannot be normalized compares as unequal instead of throwing.
    /// </summary>
    private bool PathEquals(string a, string b) {
        try { return string.Equals(Full(a), Full(b), StringComparison.OrdinalIgnoreCase); }
        catch (Exception) { return false; }
    }

    /// <summary>
    /// Maps a 0..1 value into the range from..to: Slice(p, 0.3, 0.7) turns 0.25 into 0.3 + 0.25 ×
    /// 0.4 = 0.4.
    /// </summary>
    private static Action<double>? Slice(Action<double>? callback, double from, double to) {
        return callback == null
            ? null
            : value => callback(from + Math.Clamp(value, 0, 1) * (to - from));
    }
}

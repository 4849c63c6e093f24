/*
 * Restores a backup point into saves as a journaled transaction, and replays unfinished
 * transactions on later runs. Restore first extracts and verifies the point into a stage folder
 * and captures the current world as an undo point. It then writes an incomplete journal, checks
 * the live world against that undo point, moves the world aside to a before folder, moves the
 * stage into place, and marks the journal complete. RecoverCore reads each journal: a complete one
 * is finished by discarding the before folder, and an incomplete one is undone by putting the
 * before folder back. The stage, before and journal names share one transaction id, and the public
 * entry points run under Gate with a BusyScope.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.Json;
using System.Threading;

namespace LORVARA.Core.Minecraft.Saves.Backups;

public sealed partial class WorldBackupService {
    /// <summary>
    /// Returns the id of the undo point made from the replaced world, or null when no world folder
    /// existed. beforeCommit is called with 0, 1 and 2 at the three commit steps, and a
    /// cancellation check follows each call.
    /// </summary>
    public string? Restore(string gameFolder, string id, int retention,
        CancellationToken token, Action<double>? progress = null, Action<int>? beforeCommit = null) {
        Retain(retention);
        lock (Gate) using (new BusyScope(this)) {
            var root = Full(gameFolder);
            RequireStopped(root);
            // Journals left by earlier runs are settled first, so this transaction never starts
            // over a half-restored world.
            RecoverCore(root, token);
            var manifest = ReadManifest(root, id);
            var pointFolder = Safe(Store(root), $"points/{id}");
            var storeFolder = Store(root);
            var saves = Safe(root, "saves");
            if (!Directory.Exists(saves)) throw new IOException("存档目录不存在，无法恢复。");
            var worldFolder = Safe(saves, manifest.World);
            var transactionId = Guid.NewGuid().ToString("N");
            var stage = Safe(saves, $".lorvara-world-{transactionId}.stage");
            var previous = Safe(saves, $".lorvara-world-{transactionId}.before");
            var journalPath = Safe(storeFolder, $"transactions/{transactionId}.json");
            TryDeleteTree(saves, stage);
            TryDeleteTree(saves, previous);
            var existed = Directory.Exists(worldFolder);
            var moved = false;
            var installed = false;
            var committed = false;
            string? undo = null;
            // OperationCanceledException bypasses the rollback below. Any journal already written
            // stays, and a later RecoverCore reverses the partial restore.
            try {
                // Progress is split: extraction covers 0 to 0.3 and the undo capture 0.3 to 0.7,
                // and the value jumps to 1 at the end.
                ReadArchive(pointFolder, manifest, token, stage, Slice(progress, 0, 0.3));
                if (existed) {
                    EnsureNoLinks(worldFolder, saves);
                    // The undo point is an ordinary capture, so the pre-restore world can later be
                    // restored like any other point.
                    undo = CaptureCore(root, manifest.World, UndoReasonText, token, Slice(progress, 0.3, 0.7));
                }
                var record = new WorldBackupJournal {
                    GameFolder = root,
                    World = manifest.World,
                    Point = manifest.Id,
                    Undo = undo,
                    Existed = existed,
                    Complete = false,
                    ProcessId = Environment.ProcessId,
                    StartedUtc = Process.GetCurrentProcess().StartTime.ToUniversalTime(),
                    CreatedUtc = DateTime.UtcNow
                };
                // The journal is written before anything in saves is moved. A crash from here on
                // leaves a record that RecoverCore can use to reverse the moves.
                WriteJson(journalPath, record);
                beforeCommit?.Invoke(0);
                token.ThrowIfCancellationRequested();
                // Rechecked after the slow extraction and capture steps, since a game may have
                // started meanwhile.
                RequireStopped(root);
                if (existed) {
                    // The live world is compared with the undo point just captured while
                    // session.lock is held. Any change made after the capture aborts the swap
                    // before the world is moved.
                    using (SessionLock(worldFolder)) {
                        MatchTree(worldFolder,
                            undo == null ? manifest : ReadManifest(root, undo), token);
                    }
                    Directory.Move(worldFolder, previous);
                    moved = true;
                }
                beforeCommit?.Invoke(1);
                token.ThrowIfCancellationRequested();
                Directory.Move(stage, worldFolder);
                installed = true;
                beforeCommit?.Invoke(2);
                token.ThrowIfCancellationRequested();
                // Writing Complete is the commit point. After it, a crash is finished forward by
                // RecoverCore rather than rolled back.
                record.Complete = true;
                WriteJson(journalPath, record);
                committed = true;
                // With this journal now complete, recovery removes the before folder and deletes
                // the journal.
                RecoverCore(root, CancellationToken.None);
                try { PruneCore(root, manifest.World, retention); }
                catch (Exception ex) { _host.Warn(ex, "恢复成功，但清理旧存档备份失败"); }
                _host.NotifyChanged();
                progress?.Invoke(1);
                return undo;
            } catch (Exception ex) when (ex is not OperationCanceledException && !committed) {
                // A restore whose journal is marked complete is committed and is never rolled back.
                if (TryRollback(saves, stage, previous, worldFolder, moved, installed)) {
                    // After a successful rollback nothing remains to recover, so the journal is
                    // removed.
                    if (!committed) TryDeleteFile(journalPath);
                } else {
                    // When rollback fails, the journal and both transaction folders are kept so
                    // that RecoverCore can act on them in a later run.
                    throw new IOException("恢复失败，且无法自动回到恢复前的状态。请勿启动游戏，并保留 " +
                        saves + " 下的 .lorvara-world-" + transactionId + " 目录。", ex);
                }
                throw;
            } finally {
                // Work folders are deleted only after commit or when no journal refers to them;
                // otherwise they are left for recovery.
                if (committed || !File.Exists(journalPath)) {
                    TryDeleteTree(saves, stage);
                    TryDeleteTree(saves, previous);
                }
            }
        }
    }

    public bool HasPendingRecovery(string gameFolder) {
        // Neither takes Gate nor parses journals: any .json file in transactions counts as
        // pending.
        var folder = Safe(Store(gameFolder), "transactions");
        return Directory.Exists(folder) && Directory.EnumerateFiles(folder, "*.json").Any();
    }

    public void RecoverPending(string gameFolder, CancellationToken token = default) {
        lock (Gate) using (new BusyScope(this)) {
            var root = Full(gameFolder);
            RequireStopped(root);
            RecoverCore(root, token);
            _host.NotifyChanged();
        }
    }

    public void RecoverBeforeLaunch(string gameFolder, CancellationToken token = default) {
        // Takes the lock only when a journal exists, so a normal launch does no recovery work.
        if (!HasPendingRecovery(gameFolder)) return;
        RecoverPending(gameFolder, token);
    }

    /// <summary>
    /// Processes journals in ordinal name order and skips those recorded for another game folder. A
    /// journal owned by a different live process stops recovery with an error. Incomplete journals
    /// are undone, after which stage is cleared and the journal deleted.
    /// </summary>
    private void RecoverCore(string gameFolder, CancellationToken token) {
        var store = Store(gameFolder);
        var folder = Safe(store, "transactions");
        if (!Directory.Exists(folder)) return;
        var saves = Safe(gameFolder, "saves");
        foreach (var path in Directory.EnumerateFiles(folder, "*.json").OrderBy(path => path, StringComparer.Ordinal)) {
            token.ThrowIfCancellationRequested();
            var id = Path.GetFileNameWithoutExtension(path);
            if (!PointIdPattern.IsMatch(id)) continue;
            WorldBackupJournal record;
            try { record = ReadJson<WorldBackupJournal>(path); }
            catch (IOException) when (!File.Exists(path)) { continue; }
            if (!PathEquals(record.GameFolder, gameFolder)) continue;
            var world = (record.World ?? "").Trim();
            ValidateWorldName(world);
            // A journal written by this process does not block, so the RecoverCore call inside
            // Restore can settle its own completed journal.
            if (record.ProcessId > 0 && record.ProcessId != Environment.ProcessId
                && IsProcessAlive(record.ProcessId, record.StartedUtc))
                throw new IOException("上一次恢复尚未结束，请关闭占用该存档的游戏后重试。");
            var stage = Safe(saves, $".lorvara-world-{id}.stage");
            var previous = Safe(saves, $".lorvara-world-{id}.before");
            var worldFolder = Safe(saves, world);
            if (record.Complete) {
                // A complete journal whose world folder is missing throws, keeping both the before
                // folder and the journal.
                if (!Directory.Exists(worldFolder))
                    throw new IOException("恢复事务缺少目标世界，已保留恢复前目录：" + previous);
                TryDeleteTree(saves, previous);
                File.Delete(path);
                continue;
            }
            if (Directory.Exists(previous)) {
                if (Directory.Exists(worldFolder)) {
                    // The world here is the installed point, so it is compared with that point.
                    if (!string.IsNullOrEmpty(record.Point) && Directory.Exists(
                        Safe(store, $"points/{record.Point}")))
                        MatchTree(worldFolder, ReadManifest(gameFolder, record.Point), token);
                    TryDeleteTree(saves, stage);
                    Directory.Move(worldFolder, stage);
                }
                Directory.Move(previous, worldFolder);
            } else if (!record.Existed && Directory.Exists(worldFolder)) {
                MatchTree(worldFolder, ReadManifest(gameFolder, record.Point), token);
                TryDeleteTree(saves, stage);
                Directory.Move(worldFolder, stage);
            }
            TryDeleteTree(saves, stage);
            EnsureNoLinks(path, store);
            File.Delete(path);
        }
    }

    /// <summary>
    /// Requires the same file count as the manifest, and each manifest file present with equal
    /// length and equal SHA-256. session.lock is never compared because ScanTree leaves it out, and
    /// directories are not compared.
    /// </summary>
    private void MatchTree(string worldFolder, WorldBackupManifest manifest, CancellationToken token) {
        var actual = ScanTree(worldFolder, token);
        if (actual.Count != manifest.Files.Count)
            throw new IOException("世界内容与备份记录不一致，已取消恢复。");
        foreach (var item in manifest.Files) {
            var relative = item.Key;
            var record = item.Value;
            if (!actual.TryGetValue(relative, out var current) || current.Length != record.Length)
                throw new IOException("世界内容与备份记录不一致，已取消恢复。");
            var path = Path.Combine(worldFolder, relative.Replace('/', Path.DirectorySeparatorChar));
            if (!string.Equals(HashFile(path, token, null), record.Sha256, StringComparison.Ordinal))
                throw new IOException("世界内容与备份记录不一致，已取消恢复。");
        }
    }

    /// <summary>
    /// With destination null it only verifies: every file entry must be listed in the manifest,
    /// appear once, and match the recorded length and SHA-256. With a destination it also recreates
    /// the manifest directories, including empty ones, writes each file with CreateNew so an
    /// existing file fails, and restores write times. Directory entries are name-checked and
    /// skipped. The number of file entries must equal the manifest's file count.
    /// </summary>
    private void ReadArchive(string pointFolder, WorldBackupManifest manifest, CancellationToken token,
        string? destination, Action<double>? progress) {
        var archive = Safe(pointFolder, "world.zip");
        if (!File.Exists(archive)) throw new IOException("备份文件已丢失。");
        var reporter = new ByteProgress(progress, manifest.Bytes);
        long done = 0;
        int restored = 0;
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        if (destination != null) {
            Directory.CreateDirectory(destination);
            foreach (var directory in manifest.Directories)
                Directory.CreateDirectory(Safe(destination, directory, false));
        }
        using var source = new FileStream(archive, FileMode.Open, FileAccess.Read,
            FileShare.Read, BufferSize, FileOptions.SequentialScan);
        using var zip = new ZipArchive(source, ZipArchiveMode.Read, false,
            System.Text.Encoding.UTF8);
        foreach (var entry in zip.Entries) {
            token.ThrowIfCancellationRequested();
            var name = entry.FullName.Replace('\\', '/');
            if (name.EndsWith('/')) {
                if (name.Length > 1) ValidateRelativeName(name.TrimEnd('/'));
                continue;
            }
            ValidateRelativeName(name);
            if (!seen.Add(name)) throw new IOException("备份文件已损坏。");
            if (!manifest.Files.TryGetValue(name, out var record) || record == null)
                throw new IOException("备份文件与记录不一致。");
            restored++;
            using var input = entry.Open();
            if (destination == null) {
                var (length, hash) = Transfer(input, null, token, record.Length,
                    chunk => reporter.Report(done += chunk));
                if (length != record.Length || !string.Equals(hash, record.Sha256, StringComparison.Ordinal))
                    throw new IOException("备份文件校验失败。");
                continue;
            }
            var path = Safe(destination, name, false);
            var parent = Path.GetDirectoryName(path);
            if (!string.IsNullOrEmpty(parent)) Directory.CreateDirectory(parent);
            using (var output = new FileStream(path, FileMode.CreateNew, FileAccess.Write,
                FileShare.None, BufferSize, FileOptions.SequentialScan)) {
                var (restoredSize, restoredHash) = Transfer(input, output, token, record.Length,
                    chunk => reporter.Report(done += chunk));
                output.Flush(true);
                if (restoredSize != record.Length || !string.Equals(restoredHash, record.Sha256, StringComparison.Ordinal))
                    throw new IOException("备份文件校验失败。");
            }
            // Set after the output stream is closed, because writing the file would otherwise
            // change this time.
            File.SetLastWriteTimeUtc(path, record.WriteUtc);
        }
        if (restored != manifest.Files.Count) throw new IOException("备份文件不完整。");
        progress?.Invoke(1);
    }

    /// <summary>
    /// Reverses the swap in order: an installed world goes back to stage, then the before folder
    /// returns to the world path, then stage is deleted. It returns false if the world path is
    /// still occupied when the old world must return, or on any error, so callers keep the folders.
    /// </summary>
    private bool TryRollback(string saves, string stage, string previous,
        string worldFolder, bool moved, bool installed) {
        try {
            if (installed && Directory.Exists(worldFolder)) {
                if (Directory.Exists(stage)) DeleteTree(saves, stage);
                Directory.Move(worldFolder, stage);
            }
            if (moved && Directory.Exists(previous)) {
                if (Directory.Exists(worldFolder)) return false;
                Directory.Move(previous, worldFolder);
            }
            if (Directory.Exists(stage)) DeleteTree(saves, stage);
            return true;
        } catch (Exception ex) {
            _host.Warn(ex, "回滚存档恢复失败");
            return false;
        }
    }

    private void TryDeleteFile(string path) {
        try { if (File.Exists(path)) File.Delete(path); }
        catch (Exception ex) { _host.Warn(ex, "清理恢复记录失败"); }
    }
}

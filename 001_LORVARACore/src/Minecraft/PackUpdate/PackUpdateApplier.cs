/*
 * Applies a pack update plan to an instance directory using a uniquely named staging folder with
 * an extract area and a backup area. Apply filters and de-duplicates the plan entries, and Extract
 * copies the needed archive entries into the extract area and checks their size and SHA-1. Each
 * write and removal then moves files between the game directory and the backup area. Every
 * completed move is recorded in writtenFiles or deletedFiles, so Rollback can reverse them if
 * anything throws. DeleteStage runs afterwards in every case and removes only a folder that
 * matches the stage name pattern and lies inside the work root.
 */
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace LORVARA.Core.Minecraft.PackUpdate;

/// <summary>
///     把整合包更新计划落盘；读写安全策略集中在这里，方案本身不持有文件系统句柄。
/// </summary>
public static class PackUpdateApplier
{
    /// <summary>
    ///     暂存目录以此为名前缀，按规范形式匹配后才会被清理，杜绝误删其他目录。
    /// </summary>
    private const string StagePrefix = ".lorvara-packupdate-";

    /// <summary>
    ///     暂存目录名的规范形式：前缀加 32 位小写十六进制 GUID。
    /// </summary>
    private static readonly Regex StageNamePattern =
        new(@"\A\.lorvara-packupdate-[0-9a-f]{32}\z", RegexOptions.CultureInvariant);

    /// <summary>
    /// Chunk size shared by the archive copy loop, the extracted FileStream and HashFile; 128 *
    /// 1024 is 131072 bytes.
    /// </summary>
    private const int BufferSize = 128 * 1024;

    /// <summary>
    /// Cap on file (non-directory) archive entries that Extract will index before rejecting the
    /// whole package.
    /// </summary>
    private const int MaxScanEntries = PackUpdatePaths.MaxFiles;

    /// <summary>
    /// Per-entry byte cap, checked against the entry's declared length before copying and again
    /// against the running total of bytes actually read.
    /// </summary>
    private const long MaxEntrySize = PackUpdatePaths.MaxEntryBytes;

    /// <summary>
    ///     按方案把整合包应用到指定实例目录。
    ///     待写入文件从整合包提取后落盘，已存在的旧文件与整合包已删除的文件移入暂存备份。
    /// </summary>
    /// <param name="package">整合包解析结果，用于读取待写入文件的内容。</param>
    /// <param name="plan">与实例比对后得到的更新方案。</param>
    /// <param name="gameRoot">实例的 minecraft 根目录。</param>
    /// <param name="workRoot">暂存目录，提取与备份都在这里进行，结束后自动清理。</param>
    /// <param name="token">取消令牌。</param>
    /// <param name="progress">应用进度回调，区间 0 到 1。</param>
    /// <returns>应用结果，含各项计数。</returns>
    /// <exception cref="ArgumentNullException">参数为空。</exception>
    /// <exception cref="ArgumentException">目录字符串为空或非法。</exception>
    /// <exception cref="DirectoryNotFoundException">实例目录不存在。</exception>
    /// <exception cref="PackUpdateApplyException">落盘失败，已回滚并清理暂存目录。</exception>
    /// <exception cref="OperationCanceledException">操作被取消。</exception>
    public static PackUpdateApplyResult Apply(PackPackage package, PackUpdatePlan plan, string gameRoot,
                                              string workRoot, CancellationToken token = default,
                                              Action<double>? progress = null)
    {
        ArgumentNullException.ThrowIfNull(package);
        ArgumentNullException.ThrowIfNull(plan);
        if (string.IsNullOrWhiteSpace(gameRoot)) throw new ArgumentException("未指定实例游戏目录。", nameof(gameRoot));
        if (string.IsNullOrWhiteSpace(workRoot)) throw new ArgumentException("未指定暂存目录。", nameof(workRoot));

        // Both roots are normalized before use; NormalizeRoot receives the message to report if a
        // root is invalid.
        var gameDirectory = PackUpdatePaths.NormalizeRoot(gameRoot, "实例游戏目录无效。");
        var stagingDirectory = PackUpdatePaths.NormalizeRoot(workRoot, "暂存目录无效。");
        // Only the game directory must already exist, because Directory.CreateDirectory on
        // extractRoot later creates any missing parents of the staging folder.
        if (!Directory.Exists(gameDirectory)) throw new DirectoryNotFoundException("找不到实例游戏目录。");
        token.ThrowIfCancellationRequested();

        // 归一化路径，排除列表中的路径计为保留，剔除批次内重复
        var writes = new List<PackUpdateEntry>();
        var removes = new List<PackUpdateEntry>();
        // These sets ignore case, so paths such as mods/A.jar and mods/a.jar count as the same
        // file.
        var seenWrites = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var seenRemoves = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var skipped = 0;
        foreach (var entry in plan.Entries)
        {
            token.ThrowIfCancellationRequested();
            // Lookups use the normalized path, but the lists keep the original entry, so the path
            // is normalized again wherever it is needed later.
            var relative = PackUpdatePaths.NormalizeRelative(entry.RelativePath);
            if (PackUpdatePaths.IsExcluded(relative))
            {
                // An excluded path is counted as skipped whatever its kind.
                skipped++;
                continue;
            }

            // A kind not listed here, such as Preserved, is neither applied nor counted as skipped
            // in this loop.
            switch (entry.Kind)
            {
                case PackUpdateKind.Added:
                case PackUpdateKind.Updated:
                    // The first Added or Updated entry for a path wins, and later duplicates are
                    // dropped without changing skipped.
                    if (!seenWrites.Add(relative)) break;
                    writes.Add(entry);
                    break;
                case PackUpdateKind.Removed:
                    // 用户改过的文件、本批次待写入的路径与重复项一律保留
                    if (entry.PersonalModified || seenWrites.Contains(relative) || !seenRemoves.Add(relative))
                        skipped++;
                    else
                        removes.Add(entry);
                    break;
            }
        }
        // A remove listed before a write of the same path is kept too, or it would move the new file away.
        skipped += removes.RemoveAll(entry => seenWrites.Contains(PackUpdatePaths.NormalizeRelative(entry.RelativePath)));

        // This is the plan's own Preserved count; skipped adds the entries skipped here.
        var preserved = plan.Preserved;
        // Example: 3 writes and 2 removes give a total of 5, which is the denominator for every
        // progress report.
        var total = writes.Count + removes.Count;
        // With nothing to apply, no staging folder is created and progress jumps straight to 1.
        if (total == 0)
        {
            progress?.Invoke(1d);
            return new PackUpdateApplyResult(0, 0, preserved, skipped, false);
        }

        // Guid format N yields 32 lowercase hex digits, so the name matches StageNamePattern and
        // DeleteStage can clean it up later.
        var stage = Path.Combine(stagingDirectory, StagePrefix + Guid.NewGuid().ToString("N"));
        var extractRoot = Path.Combine(stage, "extract");
        var backupRoot = Path.Combine(stage, "backup");
        // writtenFiles entries record the target, the backup and whether an old file existed; each
        // deletedFiles element is a two-item array of target then backup.
        var writtenFiles = new List<WrittenFile>();
        var deletedFiles = new List<string[]>();
        var written = 0;
        var deleted = 0;
        var processed = 0;
        // processed counts every attempted entry, including skipped ones, so after 2 of 5 entries
        // the reported progress is 0.4.
        void ReportProgress() => progress?.Invoke(Math.Clamp((double) processed / total, 0d, 1d));
        try
        {
            Directory.CreateDirectory(extractRoot);
            Directory.CreateDirectory(backupRoot);
            progress?.Invoke(0d);
            // All extraction and verification finish before any game file is touched, so a bad
            // archive fails while both rollback lists are still empty.
            var extracted = writes.Count == 0
                ? new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
                : Extract(package, writes, extractRoot, token);

            // 先落盘待写入文件，目标已存在时先移入暂存
            foreach (var entry in writes)
            {
                token.ThrowIfCancellationRequested();
                var relative = PackUpdatePaths.NormalizeRelative(entry.RelativePath);
                processed++;
                // A write whose content was not found in the archive is counted as skipped but
                // still advances progress.
                if (!extracted.TryGetValue(relative, out var contentPath))
                {
                    skipped++;
                    ReportProgress();
                    continue;
                }

                var target = PackUpdatePaths.Resolve(gameDirectory, relative);
                var backup = PackUpdatePaths.Resolve(backupRoot, relative);
                var hadExisting = File.Exists(target);
                if (hadExisting)
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(backup)!);
                    // The old file is moved rather than copied, which frees the target path and
                    // keeps the old bytes in backup for Rollback.
                    File.Move(target, backup);
                }
                // Recorded only once the old file is in the backup: a failed move leaves the
                // original in place, and Rollback must not delete it.
                writtenFiles.Add(new WrittenFile(target, backup, hadExisting));

                Directory.CreateDirectory(Path.GetDirectoryName(target)!);
                // Moving, rather than copying, the verified extracted file into place means the
                // extract area empties as the loop runs.
                File.Move(contentPath, target);
                written++;
                ReportProgress();
            }

            // 整合包已删除的文件移入暂存备份，失败时回滚恢复
            foreach (var entry in removes)
            {
                token.ThrowIfCancellationRequested();
                var relative = PackUpdatePaths.NormalizeRelative(entry.RelativePath);
                var target = PackUpdatePaths.Resolve(gameDirectory, relative);
                var backup = PackUpdatePaths.Resolve(backupRoot, relative);
                processed++;
                // A file already missing from the instance is counted as skipped instead of being
                // treated as an error.
                if (!File.Exists(target))
                {
                    skipped++;
                    ReportProgress();
                    continue;
                }

                Directory.CreateDirectory(Path.GetDirectoryName(backup)!);
                File.Move(target, backup);
                // Like the write loop, this is recorded only after the move succeeds, so Rollback
                // restores only files that really reached the backup.
                deletedFiles.Add([target, backup]);
                deleted++;
                ReportProgress();
            }

            progress?.Invoke(1d);
            // On success the backups are not restored, and the finally block discards them
            // together with the extract area.
            return new PackUpdateApplyResult(written, deleted, preserved, skipped, false);
        }
        catch (Exception ex)
        {
            // Rollback runs for every failure, cancellation included. Cancellation is then
            // rethrown unchanged, while other errors are wrapped with the counts reached so far
            // and the rolled-back flag set to true.
            Rollback(writtenFiles, deletedFiles);
            if (ex is OperationCanceledException) throw;
            throw new PackUpdateApplyException("应用整合包更新失败，已回滚到更新前的状态。",
                new PackUpdateApplyResult(written, deleted, preserved, skipped, true), ex);
        }
        finally
        {
            // Runs after success, failure and cancellation alike, so no backup survives a finished
            // update.
            DeleteStage(stagingDirectory, stage);
        }
    }

    /// <summary>
    ///     从压缩包把待写入文件抽到暂存目录，按 <c>client-overrides</c>、<c>overrides</c>、
    ///     根目录依次回落匹配；返回统一斜杠相对路径到抽取结果路径的映射。
    /// </summary>
    private static Dictionary<string, string> Extract(PackPackage package,
                                                      IReadOnlyList<PackUpdateEntry> writes,
                                                      string extractRoot, CancellationToken token)
    {
        // Without an existing source archive there is no content to read, so Apply fails before
        // any game file changes.
        if (string.IsNullOrWhiteSpace(package.SourceArchive) || !File.Exists(package.SourceArchive))
            throw new InvalidOperationException("整合包没有关联的压缩包，无法读取文件内容。");

        var extracted = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        using var archive = ZipFile.OpenRead(package.SourceArchive);

        // 建立统一斜杠条目名到条目的索引，跳过目录条目
        var entries = new Dictionary<string, ZipArchiveEntry>(StringComparer.OrdinalIgnoreCase);
        var count = 0;
        foreach (var entry in archive.Entries)
        {
            token.ThrowIfCancellationRequested();
            // Backslashes become forward slashes so archive names match the slash form used by
            // FindContent; names ending in a slash are directory entries and are skipped.
            var normalized = entry.FullName.Replace('\\', '/');
            if (normalized.EndsWith('/')) continue;
            // Only file entries count toward the limit, so the entry after the MaxScanEntries-th
            // file entry aborts the scan.
            if (++count > MaxScanEntries)
                throw new InvalidDataException($"整合包内的文件数超过上限 {MaxScanEntries}。");

            // TryAdd keeps the first entry when two names differ only by case or slash style.
            entries.TryAdd(normalized, entry);
        }

        foreach (var entry in writes)
        {
            token.ThrowIfCancellationRequested();
            var relative = PackUpdatePaths.NormalizeRelative(entry.RelativePath);
            var content = FindContent(entries, relative);
            // An entry absent from the archive is left out of the map, and Apply later counts it
            // as skipped.
            if (content is null) continue;
            // Length is the declared uncompressed size; checking it first rejects an oversized
            // entry before any byte is written.
            if (content.Length > MaxEntrySize)
                throw new InvalidDataException("整合包条目超过大小上限：" + relative);

            // 先抽到暂存目录，校验通过后才交给调用方移入目标
            var destination = PackUpdatePaths.Resolve(extractRoot, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(destination)!);
            using (var source = content.Open())
            using (var stream = new FileStream(destination, FileMode.CreateNew, FileAccess.Write,
                                               FileShare.None, BufferSize, FileOptions.SequentialScan))
            {
                var buffer = new byte[BufferSize];
                var totalRead = 0L;
                while (true)
                {
                    token.ThrowIfCancellationRequested();
                    var read = source.Read(buffer, 0, buffer.Length);
                    if (read == 0) break;
                    totalRead += read;
                    // The running total stops the copy as soon as the bytes read pass the cap,
                    // whatever size the entry declares.
                    if (totalRead > MaxEntrySize)
                        throw new InvalidDataException("整合包条目超过大小上限：" + relative);

                    stream.Write(buffer, 0, read);
                }

                // Flush(true) also flushes to disk before the file is measured and hashed.
                stream.Flush(true);
            }

            // 核对写出字节数与条目声明大小，声明未知时跳过
            var written = new FileInfo(destination).Length;
            if (content.Length >= 0 && written != content.Length)
                throw new InvalidDataException("整合包条目大小校验失败：" + relative);

            // The hash check runs only when the plan supplies IncomingSha1, and the comparison
            // ignores case against the lowercase hex from HashFile.
            if (!string.IsNullOrWhiteSpace(entry.IncomingSha1) &&
                !string.Equals(HashFile(destination, token), entry.IncomingSha1,
                               StringComparison.OrdinalIgnoreCase))
                throw new InvalidDataException("整合包条目哈希校验失败：" + relative);

            // Only files that passed every check are added to the map that Apply moves into place.
            extracted[relative] = destination;
        }

        return extracted;
    }

    /// <summary>按 client-overrides、overrides、根目录的顺序查找待写入文件的压缩包条目。</summary>
    private static ZipArchiveEntry? FindContent(Dictionary<string, ZipArchiveEntry> index, string relative)
    {
        // client-overrides takes priority over overrides, which takes priority over the archive
        // root; for example, if config/a.toml exists under overrides/ and at the root,
        // overrides/config/a.toml is used.
        if (index.TryGetValue("client-overrides/" + relative, out var client)) return client;

        if (index.TryGetValue("overrides/" + relative, out var overrides)) return overrides;

        return index.TryGetValue(relative, out var root) ? root : null;
    }

    /// <summary>
    ///     按记录逆序撤销本次落盘：
    ///     移除新写入文件并把备份搬回原路径；
    ///     把整合包已删除的文件从暂存移回原路径。
    /// </summary>
    private static void Rollback(List<WrittenFile> writtenFiles, List<string[]> deletedFiles)
    {
        // Writes are undone newest first, and all of them before any removal is undone.
        for (var i = writtenFiles.Count - 1; i >= 0; i--)
        {
            var (target, backup, hadExisting) = writtenFiles[i];
            try
            {
                if (hadExisting)
                {
                    // The new file is deleted first because File.Move(string, string) throws when
                    // the destination already exists.
                    if (File.Exists(target)) File.Delete(target);
                    Directory.CreateDirectory(Path.GetDirectoryName(backup)!);
                    File.Move(backup, target);
                }
                else if (File.Exists(target))
                {
                    // No old file existed, so undoing the write just means deleting the new one.
                    File.Delete(target);
                }
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            {
                // 单个文件恢复失败不影响其余回滚
            }
        }

        for (var i = deletedFiles.Count - 1; i >= 0; i--)
        {
            var (target, backup) = (deletedFiles[i][0], deletedFiles[i][1]);
            try
            {
                // A missing backup means there is nothing to restore for this entry.
                if (!File.Exists(backup)) continue;

                Directory.CreateDirectory(Path.GetDirectoryName(target)!);
                if (File.Exists(target)) File.Delete(target);
                File.Move(backup, target);
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
            {
                // 单个文件移回失败不影响剩余回滚
            }
        }
    }

    /// <summary>分块计算文件的十六进制 SHA-1。</summary>
    private static string HashFile(string address, CancellationToken token)
    {
        using var stream = new FileStream(address, FileMode.Open, FileAccess.Read, FileShare.Read,
                                          BufferSize, FileOptions.SequentialScan);
        using var sha = SHA1.Create();
        var buffer = new byte[BufferSize];
        while (true)
        {
            token.ThrowIfCancellationRequested();
            var read = stream.Read(buffer, 0, buffer.Length);
            if (read == 0) break;
            // Each chunk is fed with no output buffer because only the final digest is read.
            sha.TransformBlock(buffer, 0, read, null, 0);
        }

        // An empty final block completes the hash so that sha.Hash is populated.
        sha.TransformFinalBlock([], 0, 0);
        // SHA-1 gives 20 bytes, so this returns 40 lowercase hex characters.
        return Convert.ToHexStringLower(sha.Hash!);
    }

    private static void DeleteStage(string workRoot, string stage)
    {
        try
        {
            // Three checks must all pass before deletion: the folder exists, its name is exactly
            // the prefix plus 32 lowercase hex digits, and it lies within workRoot.
            if (!Directory.Exists(stage)) return;

            if (!StageNamePattern.IsMatch(Path.GetFileName(stage))) return;

            if (!PackUpdatePaths.IsWithin(workRoot, stage)) return;

            DeleteDirectory(stage);
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            // 清理失败不影响更新结果
        }
    }

    private static void DeleteDirectory(string folder)
    {
        foreach (var entry in Directory.EnumerateFileSystemEntries(folder))
        {
            // Subfolders are emptied recursively, and each file's attributes are reset to Normal
            // first so a read-only file can still be deleted.
            if (Directory.Exists(entry)) DeleteDirectory(entry);
            else
            {
                File.SetAttributes(entry, FileAttributes.Normal);
                File.Delete(entry);
            }
        }

        // A non-recursive delete is enough because every child has already been removed.
        Directory.Delete(folder, false);
    }

    /// <summary>已落盘文件的回滚记录：目标路径、备份路径与落盘前是否存在旧文件。</summary>
    private sealed record WrittenFile(string Target, string Backup, bool HadExisting);
}

/// <summary>
///     整合包应用失败，已执行回滚并清理暂存目录；原始异常保留为内部异常，
///     <see cref="Result" /> 表示到回滚为止的实际进度，便于展示。
/// </summary>
public sealed class PackUpdateApplyException(string message, PackUpdateApplyResult result, Exception innerException)
    : Exception(message, innerException)
{
    /// <summary>回滚前的实际应用进度。</summary>
    public PackUpdateApplyResult Result { get; } = result;
}

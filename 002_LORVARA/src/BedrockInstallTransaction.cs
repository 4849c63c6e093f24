/*
 * Installs an unpacked offline package into a per-version directory, so that a failed run leaves
 * the earlier install where it was. Install rejects bad version ids, resolves the target path and
 * holds a cross-process mutex; it then hands off to InstallCore. InstallCore extracts into a fresh
 * GUID-named folder under .staging and validates it. On a reinstall it copies the user data
 * folders into that folder, moves the old install under .backups and renames the staged folder
 * into place. The finally block removes the staging folder whenever it was not consumed by that
 * rename.
 */
using System.Security.Cryptography;
using System.Text;

namespace LORVARA;

/// <summary>
/// 将解压后的离线包原子地安装到基岩版版本目录的事务。
/// </summary>
internal static class BedrockInstallTransaction
{
    /// <summary>
    /// 安装或重装指定版本，重装时保留用户数据并原子切换目录。
    /// <br/>
    /// 此方法接收解压回调、验证逻辑和安装目录，
    /// 将被操作目录控制在指定根目录内，
    /// 并在完成前验证安装结果。
    /// <br/>
    /// <b>此方法的关键安全机制：</b>
    /// <br/>
    /// <br/><b>1. 跨进程互斥锁（Named Mutex）：</b>
    /// <br/>使用命名互斥锁 <c>"PCLSE.BedrockInstall.{SHA256}"</c> 进行进程级互斥。
    /// 这意味着：
    /// <br/>- 对同一个版本目录的并发安装，
    ///   <c>WaitOne(10s)</c> 将阻止第二个操作，直到第一个完成；超时则抛出 <c>IOException</c>。
    /// <br/>- 互斥锁名称基于安装目标完整路径（转为大写）的 SHA256 哈希，
    ///   确保不同版本、不同根目录的安装不会相互阻塞。
    /// <br/>- 如果互斥锁被遗弃（<c>AbandonedMutexException</c>，通常由进程崩溃引起），
    ///   将按正常获取处理，不会永久阻塞后续安装。
    /// <br/>
    /// <br/><b>2. 路径安全检查：</b>
    /// <br/>先排除含有路径分隔符（<c>/</c> 和 <c>\</c>）的 <c>versionId</c>，
    /// 然后使用 <c>BedrockFileSystem.GetChildPath</c> 得到 <c>installRoot</c> 下的安装目标，
    /// 确保安装目标（destination）不会逃逸出预期的安装根目录。
    /// <br/>
    /// <br/><b>3. 游戏运行中拒绝安装：</b>
    /// 在解压前检查一次（快速失败，避免无谓的解压）、
    /// 在切换目录前再检查一次（防止解压过程中游戏被启动）。
    /// </summary>
    /// <param name="installRoot">
    /// 版本对应的安装根目录。
    /// 此目录是所有安装操作的边界——最终安装目标必须在此目录内部。
    /// </param>
    /// <param name="versionId">
    /// 版本标识符。不能包含路径分隔符，
    /// 空值或空白字符串会被拒绝。
    /// </param>
    /// <param name="extract">
    /// 解压操作回调。接收临时目录路径和取消令牌，
    /// 将安装包的内容解压到临时目录中。
    /// </param>
    /// <param name="validate">
    /// 解压后验证委托。接收临时目录路径，返回该目录是否包含可运行的安装。
    /// <br/>
    /// 如果验证失败（返回 <c>false</c>），安装将被中止，
    /// 并抛出 <c>InvalidDataException</c>，旧版本不受影响。
    /// </param>
    /// <param name="isGameRunning">
    /// 可选的游戏运行时检查委托。默认为 <c>null</c>，
    /// 表示跳过运行时检查。
    /// 任何一次检查到游戏在运行，安装立即中止并抛出
    /// <c>InvalidOperationException</c>。
    /// </param>
    /// <param name="token">
    /// 取消令牌。在安装的各个关键节点都会检查
    /// <c>token.ThrowIfCancellationRequested()</c>，
    /// 如果取消请求被触发，将抛出 <c>OperationCanceledException</c>。
    /// </param>
    /// <returns>最终生成的基岩版安装目录绝对路径。</returns>
    internal static string Install(string installRoot, string versionId, Action<string, CancellationToken> extract, Func<string, bool> validate, Func<bool>? isGameRunning = null, CancellationToken token = default)
    {
        // Rejecting separators here stops an id such as "a/b" from naming a nested or parent
        // directory once it is joined to the root.
        if (string.IsNullOrWhiteSpace(versionId) || versionId.IndexOfAny(['\\', '/']) >= 0)
        {
            throw new ArgumentException("无效的基岩版版本目录。", nameof(versionId));
        }
        var root = Path.GetFullPath(installRoot);
        var destination = BedrockFileSystem.GetChildPath(root, versionId);
        // The hex digest is 64 characters, and the mutex name keeps only the first 24 (12 of the
        // 32 hash bytes). Spellings that differ only in case, such as "c:\v\1.0" and "C:\V\1.0",
        // map to the same mutex.
        var hash = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(destination.ToUpperInvariant())));
        using var mutex = new Mutex(false, "PCLSE.BedrockInstall." + hash[..24]);
        bool acquired;
        try { acquired = mutex.WaitOne(TimeSpan.FromSeconds(10)); }
        catch (AbandonedMutexException) { acquired = true; }
        if (!acquired) throw new IOException("该基岩版正在安装，请稍后重试。");
        // ReleaseMutex is reached only after ownership was gained, either by WaitOne or through
        // the abandoned-mutex path.
        try { return InstallCore(root, destination, versionId, extract, validate, isGameRunning, token); }
        finally { mutex.ReleaseMutex(); }
    }
    private static string InstallCore(string root, string destination, string versionId, Action<string, CancellationToken> extract, Func<string, bool> validate, Func<bool>? isGameRunning, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        EnsureNotRunning(isGameRunning);
        Directory.CreateDirectory(root);
        var staging = BedrockFileSystem.GetChildPath(root, ".staging");
        // The "N" format gives 32 hex digits without hyphens, and DeleteStaging insists on exactly
        // this form before it deletes anything.
        var temp = BedrockFileSystem.GetChildPath(staging, Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(temp);
        try
        {
            extract(temp, token);
            token.ThrowIfCancellationRequested();
            if (!validate(temp)) throw new InvalidDataException("安装包内未找到可运行的基岩版主程序。");
            // On a reinstall, a plain file at the target aborts the run before anything is moved.
            if (BedrockFileSystem.Exists(destination))
            {
                if (!Directory.Exists(destination)) throw new IOException("安装位置已经被文件占用。");
                // The user folders are copied into the staged tree before the swap, so the new
                // install already carries them. Extracted files with the same relative path are
                // overwritten by the user's copies.
                foreach (var directory in UserDirectories.Where(directory => Directory.Exists(BedrockFileSystem.GetChildPath(destination, directory))))
                    CopyUserDirectory(BedrockFileSystem.GetChildPath(destination, directory), temp, directory, token);
            }
            token.ThrowIfCancellationRequested();
            // The game may have been started during extraction or copying, so the check is
            // repeated just before the directories are switched.
            EnsureNotRunning(isGameRunning);
            // Links are checked immediately before the moves, so neither the target nor the staged
            // folder can redirect a rename outside the root.
            BedrockFileSystem.EnsureNoReparsePoints(root, destination);
            BedrockFileSystem.EnsureNoReparsePoints(staging, temp);
            string? backup = null;
            if (Directory.Exists(destination))
            {
                // Backups go to .backups/<versionId>/<guid>, so repeated reinstalls of one version
                // never collide.
                var backupRoot = BedrockFileSystem.GetChildPath(BedrockFileSystem.GetChildPath(root, ".backups"), versionId);
                backup = BedrockFileSystem.GetChildPath(backupRoot, Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(backupRoot);
                Directory.Move(destination, backup);
            }
            try
            {
                Directory.Move(temp, destination);
            }
            catch (Exception ex) when (backup != null && !BedrockFileSystem.Exists(destination))
            {
                try { Directory.Move(backup, destination); }
                catch (Exception restoreEx) { throw new AggregateException("安装未完成，旧版本仍保留在备份目录: " + backup, ex, restoreEx); }
                // After a successful restore, the original failure is rethrown.
                throw;
            }
            return destination;
        }
        finally
        {
            // After a successful rename, temp no longer exists, so cleanup only runs after a
            // failure or a cancellation.
            if (BedrockFileSystem.Exists(temp)) DeleteStaging(staging, temp);
        }
    }
    private static void EnsureNotRunning(Func<bool>? isGameRunning)
    {
        // A null delegate yields null, which is not equal to true, so the check is skipped.
        if (isGameRunning?.Invoke() == true) throw new InvalidOperationException("请先关闭正在运行的基岩版，再安装或重装版本。");
    }
    /// <summary>
    /// Rebuilds the relative path under the staging root at each level of recursion. For example,
    /// mods/a/b.dll is copied to &lt;temp&gt;/mods/a/b.dll. Any junction or symbolic link, whether
    /// at the top or anywhere inside, aborts the reinstall before the old install is moved.
    /// </summary>
    private static void CopyUserDirectory(string source, string stagingRoot, string relative, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        if (BedrockFileSystem.IsReparsePoint(source)) throw new IOException("用户数据目录包含联接或符号链接，已保留原版本并停止重装。");
        Directory.CreateDirectory(BedrockFileSystem.GetChildPath(stagingRoot, relative));
        foreach (var item in new DirectoryInfo(source).EnumerateFileSystemInfos())
        {
            token.ThrowIfCancellationRequested();
            if ((item.Attributes & FileAttributes.ReparsePoint) != 0) throw new IOException("用户数据包含联接或符号链接，已保留原版本并停止重装。");
            var child = Path.Combine(relative, item.Name);
            if ((item.Attributes & FileAttributes.Directory) != 0) CopyUserDirectory(item.FullName, stagingRoot, child, token);
            else File.Copy(item.FullName, BedrockFileSystem.GetChildPath(stagingRoot, child), true);
        }
    }
    private static void DeleteStaging(string root, string staging)
    {
        // Deletion is refused unless the folder sits under .staging and is named by a 32-digit
        // GUID.
        if (!BedrockFileSystem.IsChildPath(root, staging) || !Guid.TryParseExact(Path.GetFileName(staging), "N", out _))
            throw new IOException("拒绝清理不属于当前安装的临时目录。");
        // A staged folder that is itself a link is removed as a link, so its target's contents are
        // left untouched.
        if (BedrockFileSystem.IsReparsePoint(staging))
        {
            Directory.Delete(staging);
            return;
        }
        DeleteDirectory(staging);
    }
    /// <summary>
    /// Walks the tree depth-first and removes directory links without entering them, so only
    /// content physically inside the staging folder is deleted.
    /// </summary>
    private static void DeleteDirectory(string directory)
    {
        foreach (var item in new DirectoryInfo(directory).EnumerateFileSystemInfos())
        {
            if ((item.Attributes & FileAttributes.Directory) != 0)
            {
                if ((item.Attributes & FileAttributes.ReparsePoint) != 0) Directory.Delete(item.FullName);
                else DeleteDirectory(item.FullName);
            }
            else File.Delete(item.FullName);
        }
        Directory.Delete(directory);
    }
    /// <summary>
    /// 重装时保留这些用户数据目录。
    /// </summary>
    private static readonly string[] UserDirectories = ["mods", "preload", "plugins", "config", "configs", "logs"];
}

/*
 * Swaps a shared Bedrock data folder under the app-data directory for a junction into a
 * per-version folder, and puts the original folder back later. Apply moves the real folder to a
 * backup name and writes a JSON marker beside it holding a session id, the link target and the
 * owning process, then creates the junction. Restore and RestoreRoot remove an owned junction,
 * move the backup back and delete the marker. Every public operation holds a named mutex derived
 * from the app-data path. A marker with LaunchPending set and a live owner blocks Apply calls and
 * session-less Restore until MarkLaunched clears it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.Json;
using System.Threading;

namespace LORVARA;

/// <summary>
/// Apply returns this; Restore and MarkLaunched act on it only while the marker's SessionId still
/// matches.
/// </summary>
internal sealed record BedrockIsolationSession(string SharedRoot, string SessionId);

internal sealed class BedrockIsolationManager
{
    private const string BackupSuffix = ".lorvara-shared";
    private const string MarkerSuffix = ".lorvara-isolation.json";
    /// <summary>
    /// Only these two folders under the app-data directory count as shared roots, both for
    /// ValidateSharedRoot and for Restore's scan.
    /// </summary>
    private static readonly string[] RootNames = ["Minecraft Bedrock", "Minecraft Bedrock Preview"];

    private readonly string _appDataDirectory;
    private readonly string _isolationDirectory;
    private readonly Func<bool> _isGameRunning;
    private readonly Action<string, string> _createJunction;
    private readonly Action<string> _log;
    private readonly string _mutexName;
    private readonly int _ownerProcessId;
    private readonly long _ownerStartTimeTicks;

    internal BedrockIsolationManager(string appDataDirectory, string isolationDirectory,
        Func<bool> isGameRunning, Action<string, string>? createJunction = null, Action<string>? log = null)
    {
        _appDataDirectory = Path.GetFullPath(appDataDirectory);
        _isolationDirectory = Path.GetFullPath(isolationDirectory);
        _isGameRunning = isGameRunning;
        _createJunction = createJunction ?? BedrockFileSystem.CreateJunction;
        _log = log ?? (_ => { });
        // The lock name uses the SHA-256 of the upper-cased full path, so paths that differ only
        // in case share one mutex; the first 24 hex characters keep 96 bits of the hash.
        var pathHash = Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(
            System.Text.Encoding.UTF8.GetBytes(_appDataDirectory.ToUpperInvariant())));
        _mutexName = "PCLSE.BedrockIsolation." + pathHash[..24];
        // The process id plus its UTC start time identify this launcher in markers, so a later
        // process that reuses the id is not taken for the owner.
        using var current = Process.GetCurrentProcess();
        _ownerProcessId = current.Id;
        _ownerStartTimeTicks = current.StartTime.ToUniversalTime().Ticks;
    }

    internal BedrockIsolationSession Apply(string sharedRoot, string versionId, bool reserveLaunch = false)
    {
        using var _ = EnterMutation();
        if (_isGameRunning()) throw new InvalidOperationException("请先关闭正在运行的基岩版，再切换版本隔离。");
        var shared = ValidateSharedRoot(sharedRoot);
        if (string.IsNullOrWhiteSpace(versionId) || versionId.IndexOfAny(['\\', '/']) >= 0)
            throw new ArgumentException("无效的基岩版版本目录。", nameof(versionId));
        var target = BedrockFileSystem.GetChildPath(_isolationDirectory, versionId);
        var marker = ReadMarker(shared);
        // A launch reserved by another live launcher keeps its junction in place until
        // MarkLaunched or its exit.
        if (marker is { LaunchPending: true } && IsOwnerAlive(marker))
            throw new InvalidOperationException("另一个基岩版启动尚未完成，已保留它的数据目录。");
        if (BedrockFileSystem.IsReparsePoint(shared))
        {
            if (marker is null || !OwnsLink(shared, marker)) throw new IOException("共享数据目录是非本启动器管理的联接，已保留原目录。");
            // The junction already points at the requested version, so only a fresh marker and
            // session id are written and nothing is moved.
            if (SamePath(marker.Target, target))
            {
                var markerForTarget = NewMarker(target, reserveLaunch);
                WriteMarker(shared, markerForTarget);
                return new(shared, markerForTarget.SessionId);
            }
        }
        // Any other recorded isolation is undone first; if it cannot be fully undone, nothing
        // further is touched.
        if (marker is not null && !RestoreRoot(shared, marker))
            throw new IOException("上一次隔离尚未完整还原，请检查共享数据目录及备份。");
        // A marker file exists but ReadMarker rejected it.
        if (BedrockFileSystem.Exists(shared + MarkerSuffix))
            throw new IOException("存在无法验证的隔离记录，已保留原数据目录。");
        if (BedrockFileSystem.Exists(shared + BackupSuffix))
            throw new IOException("隔离前的共享数据备份已存在，已停止操作以免覆盖。");
        Directory.CreateDirectory(target);
        var markerForApply = NewMarker(target, reserveLaunch);
        // The marker is written before the move, so if the steps below fail or stop partway,
        // RestoreRoot still has a record to undo them.
        WriteMarker(shared, markerForApply);
        try
        {
            if (BedrockFileSystem.Exists(shared))
            {
                if (!Directory.Exists(shared)) throw new IOException("共享数据路径不是目录。");
                Directory.Move(shared, shared + BackupSuffix);
            }
            // The game is checked again after the move, just before the junction goes in.
            if (_isGameRunning()) throw new InvalidOperationException("基岩版已开始运行，已取消目录切换。");
            _createJunction(shared, target);
            if (!OwnsLink(shared, markerForApply)) throw new IOException("未能确认创建的隔离目录联接。");
            _log("[Bedrock] 已启用版本隔离: " + shared + " -> " + target);
            return new(shared, markerForApply.SessionId);
        }
        catch
        {
            // Rollback is skipped while the game runs; a rollback error is only logged, and the
            // original exception is rethrown.
            if (!_isGameRunning())
            {
                try { RestoreRoot(shared, markerForApply); }
                catch (Exception ex) { _log("[Bedrock] 隔离回滚失败: " + ex.Message); }
            }
            throw;
        }
    }

    /// <summary>
    /// Returns true only when every root it considers is left with no outstanding isolation. With a
    /// session, only that root and marker session are handled; markers of other sessions are
    /// skipped without affecting the result.
    /// </summary>
    internal bool Restore(BedrockIsolationSession? session = null)
    {
        using var _ = EnterMutation();
        if (_isGameRunning()) return false;
        var allRestored = true;
        foreach (var rootName in RootNames)
        {
            var shared = Path.Combine(_appDataDirectory, rootName);
            if (session is not null && !SamePath(shared, session.SharedRoot)) continue;
            try
            {
                var marker = ReadMarker(shared);
                if (marker is null)
                {
                    // A marker file that ReadMarker rejected counts as not restored.
                    if (BedrockFileSystem.Exists(shared + MarkerSuffix)) allRestored = false;
                    continue;
                }
                if (session is not null && marker.SessionId != session.SessionId) continue;
                if (session is null && marker.LaunchPending && IsOwnerAlive(marker)) { allRestored = false; continue; }
                // Each root's result is combined with &=, so a single failure makes the whole call
                // return false.
                allRestored &= RestoreRoot(shared, marker);
            }
            catch (Exception ex) { allRestored = false; _log("[Bedrock] 还原版本隔离失败 (" + rootName + "): " + ex.Message); }
        }
        return allRestored;
    }

    /// <summary>
    /// Clears LaunchPending only while this session still owns the junction; otherwise it does
    /// nothing.
    /// </summary>
    internal void MarkLaunched(BedrockIsolationSession session)
    {
        using var _ = EnterMutation();
        var shared = ValidateSharedRoot(session.SharedRoot);
        var marker = ReadMarker(shared);
        if (marker?.SessionId == session.SessionId && OwnsLink(shared, marker))
            WriteMarker(shared, marker with { LaunchPending = false });
    }

    private Marker NewMarker(string target, bool pending) => new(
        Guid.NewGuid().ToString("N"), target, _ownerProcessId, _ownerStartTimeTicks, pending);

    /// <summary>
    /// A process id of zero, which is the default for markers missing the field, counts as dead.
    /// ArgumentException means no such process, and InvalidOperationException means it has exited.
    /// Any other error, such as being unable to read the start time, counts as alive.
    /// </summary>
    private static bool IsOwnerAlive(Marker marker)
    {
        if (marker.OwnerProcessId <= 0) return false;
        try
        {
            using var process = Process.GetProcessById(marker.OwnerProcessId);
            return !process.HasExited && process.StartTime.ToUniversalTime().Ticks == marker.OwnerStartTimeTicks;
        }
        catch (ArgumentException) { return false; }
        catch (InvalidOperationException) { return false; }
        catch { return true; }
    }

    /// <summary>
    /// Returns false without touching the junction when it is not the one the marker names. The
    /// marker is deleted only after the junction is gone and any backup is back in place.
    /// </summary>
    private bool RestoreRoot(string shared, Marker marker)
    {
        var backup = shared + BackupSuffix;
        if (BedrockFileSystem.IsReparsePoint(shared))
        {
            if (!OwnsLink(shared, marker)) return false;
            // A non-recursive delete of the junction removes just the link.
            Directory.Delete(shared);
        }
        if (BedrockFileSystem.Exists(backup))
        {
            // The backup stays put if it is not a plain directory or if something already occupies
            // the shared path.
            if (!Directory.Exists(backup) || BedrockFileSystem.IsReparsePoint(backup) || BedrockFileSystem.Exists(shared))
            {
                _log("[Bedrock] 数据目录或备份存在冲突，保留备份: " + backup);
                return false;
            }
            Directory.Move(backup, shared);
        }
        // With no backup, a plain shared folder is the untouched data (for example when Apply
        // failed before moving it), so only the record is left to remove.
        else if (BedrockFileSystem.Exists(shared) && !Directory.Exists(shared)) return false;
        File.Delete(shared + MarkerSuffix);
        return true;
    }

    /// <summary>
    /// Returns null when the file is missing or a reparse point, the JSON is malformed, the session
    /// id is not a 32-digit "N" GUID, or the target lies outside the isolation directory. I/O
    /// errors while reading are not caught here.
    /// </summary>
    private Marker? ReadMarker(string shared)
    {
        var path = shared + MarkerSuffix;
        if (!File.Exists(path) || BedrockFileSystem.IsReparsePoint(path)) return null;
        try
        {
            var marker = JsonSerializer.Deserialize<Marker>(File.ReadAllText(path));
            return marker is not null && Guid.TryParseExact(marker.SessionId, "N", out _) &&
                   BedrockFileSystem.IsChildPath(_isolationDirectory, marker.Target) ? marker : null;
        }
        catch (Exception ex) when (ex is JsonException or ArgumentException or NotSupportedException)
        {
            _log("[Bedrock] 无法验证隔离记录，保留数据目录: " + ex.Message);
            return null;
        }
    }

    /// <summary>
    /// Writes to a uniquely named temp file, then moves it over the marker, so readers see either
    /// the old or the new content. The finally block deletes the temp file if the move did not
    /// happen.
    /// </summary>
    private void WriteMarker(string shared, Marker marker)
    {
        Directory.CreateDirectory(_appDataDirectory);
        var path = shared + MarkerSuffix;
        if (BedrockFileSystem.IsReparsePoint(path)) throw new IOException("隔离记录不能是符号链接。");
        var temp = path + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            File.WriteAllText(temp, JsonSerializer.Serialize(marker));
            File.Move(temp, path, true);
        }
        finally { if (File.Exists(temp)) File.Delete(temp); }
    }

    private bool OwnsLink(string shared, Marker marker)
    {
        if (!BedrockFileSystem.IsReparsePoint(shared)) return false;
        var target = new DirectoryInfo(shared).LinkTarget;
        if (target is null) return false;
        // A relative link target is resolved against the junction's parent directory.
        var resolved = Path.GetFullPath(target, Path.GetDirectoryName(shared)!);
        return BedrockFileSystem.IsChildPath(_isolationDirectory, resolved) && SamePath(resolved, marker.Target);
    }

    private string ValidateSharedRoot(string path)
    {
        var full = Path.GetFullPath(path);
        foreach (var rootName in RootNames)
            if (SamePath(full, Path.Combine(_appDataDirectory, rootName))) return full;
        throw new ArgumentException("无效的共享基岩版数据目录。", nameof(path));
    }


    /// <summary>
    /// Comparison ignores case and a trailing separator, so "C:\A\" equals "c:\a".
    /// </summary>
    private static bool SamePath(string left, string right) => string.Equals(
        Path.TrimEndingDirectorySeparator(Path.GetFullPath(left)),
        Path.TrimEndingDirectorySeparator(Path.GetFullPath(right)), StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Waits up to 10 seconds; an abandoned mutex, whose holder exited without releasing it, counts
    /// as acquired. The returned lock must be disposed on the same thread, because Mutex release is
    /// tied to the owning thread.
    /// </summary>
    private IDisposable EnterMutation()
    {
        var mutex = new Mutex(false, _mutexName);
        try
        {
            bool locked;
            try { locked = mutex.WaitOne(TimeSpan.FromSeconds(10)); }
            catch (AbandonedMutexException) { locked = true; }
            if (!locked) throw new IOException("另一个启动器正在切换基岩版数据目录，请稍后重试。");
            return new MutationLock(mutex);
        }
        catch { mutex.Dispose(); throw; }
    }

    private sealed class MutationLock(Mutex mutex) : IDisposable
    {
        public void Dispose() { mutex.ReleaseMutex(); mutex.Dispose(); }
    }

    /// <summary>
    /// Defaults fill in fields missing from older JSON, which leaves OwnerProcessId at 0 and so
    /// makes the owner count as dead.
    /// </summary>
    private sealed record Marker(string SessionId, string Target, int OwnerProcessId = 0, long OwnerStartTimeTicks = 0, bool LaunchPending = false);
}

/*
 * Keeps a single running instance by holding a lock file that others may read but not open for
 * writing, with the holder's PID inside. A starter calls TryAcquire; on failure, ReadOwner and
 * IsAlive show whether the recorded holder is gone, so TryDelete can clear a stale file. Release
 * takes the stream and PID that TryAcquire used.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace LORVARA.Core.App.Essentials;

/// <summary>
/// 单实例锁文件 <c>instance.lock</c> 的支撑逻辑。
/// 持有者以只允许他人读取的方式打开锁文件并写入自身 PID，非持有者可读出 PID；
/// 所有者进程已不存在时可删除锁文件。
/// </summary>
internal static class SingleInstanceLock
{
    /// <summary>锁文件的名字。</summary>
    internal const string FileName = "instance.lock";

    /// <summary>尝试以独占写方式打开并写入自身 PID。成功返回持有的流，否则返回 null 并给出失败原因。</summary>
    internal static FileStream? TryAcquire(string path, int ownerPid, out Exception? error)
    {
        FileStream? stream = null;
        error = null;
        try
        {
            // Create truncates any old PID; while this stream lives, a second open asking for
            // write access fails.
            stream = File.Open(path, FileMode.Create, FileAccess.ReadWrite, FileShare.Read);
            // leaveOpen keeps the returned stream usable after the writer is disposed, and ASCII
            // adds no byte order mark ahead of the digits.
            using (var writer = new StreamWriter(stream, Encoding.ASCII, 8, leaveOpen: true))
            {
                writer.Write(ownerPid);
                writer.Flush();
            }
            return stream;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            stream?.Dispose();
            error = ex;
            return null;
        }
    }

    /// <summary>读取锁文件中记录的所有者 PID；读不出或非法时返回 null。</summary>
    internal static int? ReadOwner(string path)
    {
        try
        {
            using var stream = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            using var reader = new StreamReader(stream, Encoding.ASCII);
            // Surrounding whitespace is ignored: "1234" gives 1234, while "0", "-5" or empty text
            // give null.
            return int.TryParse(reader.ReadToEnd().Trim(), out var pid) && pid > 0 ? pid : null;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            return null;
        }
    }

    /// <summary>该 PID 的进程是否仍在运行；查询失败时按已退出处理。</summary>
    internal static bool IsAlive(int pid)
    {
        if (pid <= 0) return false;
        try
        {
            using var process = Process.GetProcessById(pid);
            return !process.HasExited;
        }
        catch (Exception ex) when (ex is ArgumentException or InvalidOperationException or System.ComponentModel.Win32Exception)
        {
            return false;
        }
    }

    /// <summary>删除锁文件，返回删除后文件是否已不存在。</summary>
    internal static bool TryDelete(string path)
    {
        try
        {
            // File.Delete does not throw for a file that is already missing, so that case also
            // returns true.
            File.Delete(path);
            return !File.Exists(path);
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            return false;
        }
    }

    /// <summary>正常退出时释放锁。只删自己写的锁，避免误删新启实例占据的同名文件。</summary>
    internal static void Release(FileStream? stream, string path, int ownerPid)
    {
        // If the PID text cannot be read, ReadOwner returns null, which never equals ownerPid, so
        // the file is left in place.
        stream?.Dispose();
        if (ReadOwner(path) != ownerPid) return;
        TryDelete(path);
    }
}

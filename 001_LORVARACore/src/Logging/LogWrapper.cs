/*
 * Formats each log call into one line and appends it to a single file that is opened on the first
 * write and reused for the rest of the process. Every public method goes through Write, which
 * builds the line outside the lock and holds the lock only for the file access, so lines from
 * concurrent callers do not mix. I/O and permission errors are swallowed and do not reach the
 * caller.
 */
using System.Text;

namespace LORVARA.Core.Logging;

/// <summary>
/// 启动器唯一的日志。写到 <c>&lt;程序目录&gt;/LORVARA/Log/*.log</c>，UTF-8，写入时其他进程也能读。
/// 每条一行：<c>[时间] [级别] [线程] [模块] 正文</c>，异常堆栈接在后面的续行里。
/// </summary>
public static class LogWrapper
{
    private static readonly object _lock = new();
    private static StreamWriter? _writer;

    private static string LogDirectory => Path.Combine(App.Basics.ExecutableDirectory, "LORVARA", "Log");

    public static void Trace(string module, string message) => Write("TRA", module, message, null);

    public static void Info(string module, string message) => Write("INF", module, message, null);

    public static void Warn(string module, string message) => Write("WRN", module, message, null);

    public static void Warn(Exception? ex, string module, string message) => Write("WRN", module, message, ex);

    public static void Error(string module, string message) => Write("ERR", module, message, null);

    public static void Error(Exception? ex, string module, string message) => Write("ERR", module, message, ex);

    private static void Write(string level, string module, string message, Exception? ex)
    {
        // Unnamed threads are identified by their managed thread id instead.
        var thread = Thread.CurrentThread.Name ?? Environment.CurrentManagedThreadId.ToString();
        var line = new StringBuilder()
            .Append('[').Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")).Append("] ")
            .Append('[').Append(level).Append("] ")
            .Append('[').Append(thread).Append("] ")
            .Append('[').Append(module).Append("] ")
            .Append(message);
        // The exception text, stack trace included, starts on a new line, so the first line keeps
        // its fixed five-field shape.
        if (ex != null)
            line.AppendLine().Append(ex);
        lock (_lock)
        {
            try
            {
                // If Open throws, _writer stays null and the next call tries to open the file
                // again.
                _writer ??= Open();
                _writer.WriteLine(line.ToString());
            }
            catch (IOException)
            {
                // 日志写不进去时不影响启动器本身。
            }
            catch (UnauthorizedAccessException)
            {
            }
        }
    }

    private static StreamWriter Open()
    {
        Directory.CreateDirectory(LogDirectory);
        // The process id in the name keeps two launchers started in the same second from sharing
        // one file.
        var name = $"{DateTime.Now:yyyy-MM-dd_HH-mm-ss}_{Environment.ProcessId}.log";
        // ReadWrite sharing lets other processes open the file while it is written; the encoding
        // writes no BOM, and AutoFlush hands each line to the file at once instead of buffering
        // it.
        var stream = new FileStream(Path.Combine(LogDirectory, name), FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
        return new StreamWriter(stream, new UTF8Encoding(false)) { AutoFlush = true };
    }
}

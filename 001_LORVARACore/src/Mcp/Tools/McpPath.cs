/*
 * Confines caller-supplied paths to a root directory. Both sides are resolved to real paths, with
 * symbolic links and junctions expanded segment by segment, and then compared with a
 * case-insensitive prefix check. ResolveUnder returns the resolved path or null, RealPath and
 * ResolveOne absorb their own errors, and FileNameOnly strips directories for parameters that take
 * a bare name.
 */
using System;
using System.IO;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>
/// 路径越界保护。
///
/// 凡是 Agent 传进来的文件名都要过这一道：只允许落在给定的根目录内，
/// 严禁穿出去碰任意文件。
/// </summary>
internal static class McpPath
{
    /// <summary>
    /// 把相对路径解析到指定根目录下。越界返回 null。
    ///
    /// 要防的几类：
    ///   · `../../../etc/passwd`         普通穿越
    ///   · `/etc/passwd`                 绝对路径（Combine 会直接丢弃左边，必须单独挡）
    ///   · `C:\Windows\...`              盘符
    ///   · 中间目录是符号链接/Junction  指向根外
    /// </summary>
    public static string? ResolveUnder(string root, string? relative)
    {
        if (string.IsNullOrWhiteSpace(root)) return null;

        string rootFull;
        string target;
        try
        {
            // The root is resolved too, so a root reached through a link still compares against
            // the target's real location.
            rootFull = RealPath(Path.GetFullPath(root));
            // Absolute input is resolved on its own instead of being combined, and must still pass
            // the prefix check below.
            target = Path.IsPathRooted(relative ?? "")
                ? RealPath(Path.GetFullPath(relative!))
                : RealPath(Path.GetFullPath(Path.Combine(rootFull, relative ?? "")));
        }
        catch
        {
            return null;
        }

        // The trailing separator stops a sibling from matching: root C:\A\Log gives prefix
        // C:\A\Log\, which C:\A\Log2\x.log does not start with.
        var prefix = rootFull.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                   + Path.DirectorySeparatorChar;

        // The root itself is accepted as a result; case is ignored on every platform.
        if (!string.Equals(target.TrimEnd(Path.DirectorySeparatorChar), rootFull.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
            && !target.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            return null;

        return target;
    }

    /// <summary>
    /// 解析真实磁盘上的路径，把链路上每一段的符号链接/Junction 都展开。
    /// 出错时原样返回。
    /// </summary>
    private static string RealPath(string path)
    {
        try
        {
            var full = Path.GetFullPath(path);
            var pathRoot = Path.GetPathRoot(full);
            if (string.IsNullOrEmpty(pathRoot)) return full;

            // 从根开始逐段拼接，每一段是链接就换成它的目标。
            var current = pathRoot;
            // Segments are resolved in order, so a link in a middle directory redirects everything
            // below it before the next segment is appended.
            foreach (var part in full[pathRoot.Length..]
                         .Split([Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar], StringSplitOptions.RemoveEmptyEntries))
            {
                var next = Path.Combine(current, part);
                // A segment that does not exist or is not a link keeps its literal name, so a path
                // to a file not yet created still resolves.
                current = ResolveOne(next) ?? next;
            }
            return current;
        }
        catch
        {
            return path;
        }
    }

    /// <summary>
    /// 把一个路径解析成它最终指向的真实位置；不存在、不是链接或出错时返回 null。
    /// </summary>
    private static string? ResolveOne(string path)
    {
        try
        {
            var info = Directory.Exists(path) ? (FileSystemInfo)new DirectoryInfo(path) : new FileInfo(path);
            if (!info.Exists) return null;
            // returnFinalTarget follows a chain of links to the last target rather than stopping
            // at the first hop.
            return info.ResolveLinkTarget(returnFinalTarget: true)?.FullName;
        }
        catch
        {
            return null;
        }
    }

    /// <summary>只要文件名部分，去掉所有目录层级。用于只收文件名的参数。</summary>
    public static string FileNameOnly(string? input)
        => string.IsNullOrWhiteSpace(input) ? "" : Path.GetFileName(input.Trim());
}

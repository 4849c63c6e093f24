/*
 * Builds an update preview by comparing a pack's file list with an instance's game folder, without
 * changing either. Each pack path is normalised, deduplicated ignoring case and, unless excluded,
 * classified. A path is Added when missing locally, Preserved when its SHA-1 matches the declared
 * hash, and Updated otherwise. A recursive walk then marks other local files as Preserved, and
 * entries are sorted by kind and then path.
 */
using System.Security.Cryptography;

namespace LORVARA.Core.Minecraft.PackUpdate;

public static class PackUpdatePlanner
{
	/// <summary>
	/// 128 KiB, used both as the stream buffer and as the read chunk in HashFile.
	/// </summary>
	private const int BufferSize = 131072;
	/// <summary>
	/// Recursion limit for WalkLocal: the root is depth 0, so more than 64 nested folders abort the
	/// preview with an IOException.
	/// </summary>
	private const int MaxDepth = 64;

	public static PackUpdatePlan Plan(PackPackage package, string gameRoot, CancellationToken token = default)
	{
		ArgumentNullException.ThrowIfNull(package);
		if (string.IsNullOrWhiteSpace(gameRoot))
			throw new ArgumentException("未指定实例游戏目录。", nameof(gameRoot));
		var root = PackUpdatePaths.NormalizeRoot(gameRoot, "实例游戏目录无效。");
		if (!Directory.Exists(root))
			throw new DirectoryNotFoundException("找不到实例游戏目录。");
		token.ThrowIfCancellationRequested();
		var entries = new List<PackUpdateEntry>();
		var packagePaths = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		foreach (var pair in package.Files)
		{
			token.ThrowIfCancellationRequested();
			var rel = PackUpdatePaths.NormalizeRelative(pair.Key);
			// The path is recorded before the exclusion test, so a later duplicate, even one that
			// differs only in case, is dropped.
			if (!packagePaths.Add(rel) || PackUpdatePaths.IsExcluded(rel))
				continue;
			var address = PackUpdatePaths.Resolve(root, rel);
			// Declared hashes are trimmed and lower-cased, and blank ones become null, which
			// always leads to Updated because the file cannot be verified.
			var declared = string.IsNullOrWhiteSpace(pair.Value) ? null : pair.Value.Trim().ToLowerInvariant();
			if (!File.Exists(address))
			{
				entries.Add(new(rel, PackUpdateKind.Added, "本地不存在", null, declared, false));
				continue;
			}
			var local = HashFile(address, token);
			if (declared is not null && string.Equals(local, declared, StringComparison.OrdinalIgnoreCase))
				entries.Add(new(rel, PackUpdateKind.Preserved, "内容一致", local, declared, false));
			else
				entries.Add(new(rel, PackUpdateKind.Updated, declared is null
					? "整合包未提供哈希，无法校验，将覆盖" : "本地内容与整合包不一致",
					local, declared, true));
		}
		WalkLocal(root, "", entries, packagePaths, token, 0);
		// Entries with the same kind are ordered by path ignoring case, then ordinally, so paths
		// that differ only in case still sort the same way every time.
		entries.Sort(static (left, right) =>
		{
			var kind = left.Kind.CompareTo(right.Kind);
			if (kind != 0) return kind;
			var path = string.Compare(left.RelativePath, right.RelativePath, StringComparison.OrdinalIgnoreCase);
			return path == 0 ? string.CompareOrdinal(left.RelativePath, right.RelativePath) : path;
		});
		token.ThrowIfCancellationRequested();
		return new(package.Name, package.VersionId, entries);
	}

	private static void WalkLocal(string folder, string relative, List<PackUpdateEntry> entries,
		HashSet<string> packagePaths, CancellationToken token, int depth)
	{
		token.ThrowIfCancellationRequested();
		if (depth > MaxDepth)
			throw new IOException("实例目录嵌套过深，无法安全生成更新预览。");
		IEnumerable<string> children;
		// A folder that vanished or cannot be read adds nothing instead of failing the preview.
		try { children = Directory.EnumerateFileSystemEntries(folder); }
		catch (DirectoryNotFoundException) { return; }
		catch (UnauthorizedAccessException) { return; }
		foreach (var child in children)
		{
			token.ThrowIfCancellationRequested();
			var name = Path.GetFileName(child);
			// Relative paths are built with forward slashes, starting from an empty prefix at the
			// root.
			var rel = relative.Length == 0 ? name : relative + "/" + name;
			if (PackUpdatePaths.IsExcluded(rel)) continue;
			FileAttributes attr;
			try { attr = File.GetAttributes(child); }
			catch (FileNotFoundException) { continue; }
			catch (DirectoryNotFoundException) { continue; }
			// Reparse points such as symbolic links and junctions are skipped, so the walk stays
			// in real subfolders and cannot loop through a link.
			if ((attr & FileAttributes.ReparsePoint) != 0) continue;
			if ((attr & FileAttributes.Directory) != 0)
				WalkLocal(child, rel, entries, packagePaths, token, depth + 1);
			else if (!packagePaths.Contains(rel))
				entries.Add(new(rel, PackUpdateKind.Preserved, "个人文件或非整合包内容", null, null, false));
		}
	}

	private static string HashFile(string address, CancellationToken token)
	{
		using var input = new FileStream(address, FileMode.Open, FileAccess.Read, FileShare.Read,
			BufferSize, FileOptions.SequentialScan);
		using var sha = SHA1.Create();
		var buffer = new byte[BufferSize];
		while (true)
		{
			token.ThrowIfCancellationRequested();
			var read = input.Read(buffer, 0, buffer.Length);
			if (read == 0) break;
			sha.TransformBlock(buffer, 0, read, null, 0);
		}
		// The empty final block completes the hash after all chunks: for a 300 KiB file the loop
		// reads 128, 128 and 44 KiB, then gets 0 and stops.
		sha.TransformFinalBlock([], 0, 0);
		// Lower-case hex matches the lower-cased declared hash.
		return Convert.ToHexStringLower(sha.Hash!);
	}
}

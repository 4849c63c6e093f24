/*
 * Checks theme-relative paths before they reach disk. Normalize validates a path and returns it
 * with forward slashes. Resolve maps it under a root and rejects escapes and links, while
 * Dependency resolves a reference against its parent file, also through Normalize.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace LORVARA.Core.UI.Theme.Packages;

public static class ThemeFilePaths
{
	public static string Normalize(string relativePath)
	{
		var path = relativePath.Replace('\\', '/');
		// Throws when the path is blank, longer than 240 characters, starts with a slash, or holds
		// ':', '%', '?' or '#'. It also throws for any segment that is empty, '.' or '..', ends in
		// a dot or space, holds control or <>|"* characters, or is a device name such as
		// "aux.png".
		if (string.IsNullOrWhiteSpace(path) || path.Length > 240 || path.StartsWith('/') || path.Contains(':') || path.Contains('%') || path.Contains('?') || path.Contains('#') ||
			path.Split('/').Any(part => part.Length == 0 || part is "." or ".." || part.EndsWith('.') || part.EndsWith(' ') || part.Any(char.IsControl) ||
				part.IndexOfAny(new[] { '<', '>', '|', '"', '*', '\0' }) >= 0 || Regex.IsMatch(part, "^(con|prn|aux|nul|com[1-9]|lpt[1-9])(\\.|$)", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant)))
			throw new InvalidDataException("Invalid theme-relative path: " + relativePath);
		return path;
	}
	public static string Resolve(string root, string relativePath)
	{
		var fullRoot = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar);
		var full = Path.GetFullPath(Path.Combine(fullRoot, Normalize(relativePath)));
		// Requiring root plus a separator means the root itself never counts as a valid result.
		if (!full.StartsWith(fullRoot + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) throw new InvalidDataException("Theme paths must stay inside the theme directory.");
		// Walks from the target up to the root, root included, and fails on any existing element
		// marked as a reparse point. Elements that do not exist are skipped.
		for (var current = full; current != null; current = Path.GetDirectoryName(current))
		{
			if ((File.Exists(current) || Directory.Exists(current)) && (File.GetAttributes(current) & FileAttributes.ReparsePoint) != 0) throw new InvalidDataException("Theme links are not supported: " + current);
			if (current.Equals(fullRoot, StringComparison.OrdinalIgnoreCase)) break;
		}
		return full;
	}
	public static string Dependency(string parent, string reference)
	{
		if (string.IsNullOrWhiteSpace(reference) || Uri.TryCreate(reference, UriKind.Absolute, out _)) throw new InvalidDataException("Only relative local theme resources are supported.");
		var path = Normalize(reference);
		var directory = Path.GetDirectoryName(parent.Replace('/', Path.DirectorySeparatorChar));
		// Example: parent "skins/main.xaml" with "img/a.png" gives "skins/img/a.png". Because
		// Normalize forbids "..", a reference cannot climb above its parent's folder.
		return Normalize(string.IsNullOrEmpty(directory) ? path : directory.Replace('\\', '/') + "/" + path);
	}
}

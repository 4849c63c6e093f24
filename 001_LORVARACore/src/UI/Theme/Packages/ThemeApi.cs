/*
 * Shared constants for theme packages: version 1, a 15-second preview, a resource-name prefix,
 * limits of 8 MiB per file, 128 MiB per package and 256 files, and case-insensitive camelCase
 * indented JSON options.
 */
using System;
using System.Text.Json;

namespace LORVARA.Core.UI.Theme.Packages;

public static class ThemeApi
{
	public const int Version = 1;
	public static readonly TimeSpan PreviewDuration = TimeSpan.FromSeconds(15);
	public const string ResourcePrefix = "Lorvara.Theme.";
	public const long MaximumFileBytes = 8L * 1024 * 1024;
	public const long MaximumPackageBytes = 128L * 1024 * 1024;
	public const int MaximumFiles = 256;
	public static readonly JsonSerializerOptions JsonOptions = new() { PropertyNameCaseInsensitive = true, PropertyNamingPolicy = JsonNamingPolicy.CamelCase, WriteIndented = true };
}

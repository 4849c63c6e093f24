using System;
using System.Collections.Generic;
using System.IO;

namespace LORVARA.Core.Mcp.Analysis;

public sealed record JarMetadata
{
    public string ModId { get; init; } = "";
    public string Name { get; init; } = "";
    public string Version { get; init; } = "";
    public string Description { get; init; } = "";
    public string Authors { get; init; } = "";
    /// <summary>
    /// Defaults to "Unknown" rather than empty, unlike the other strings.
    /// </summary>
    public string Loader { get; init; } = "Unknown";
    public string McVersion { get; init; } = "";
    public string Entry { get; init; } = "";
    /// <summary>
    /// Default to empty lists rather than null.
    /// </summary>
    public IReadOnlyList<string> Depends { get; init; } = [];
    public IReadOnlyList<string> Breaks { get; init; } = [];
    public string Source { get; init; } = "";
}

public sealed record ModFileEntry
{
    public required string FileName { get; init; }
    public required string FullPath { get; init; }
    public required bool Enabled { get; init; }
    public long SizeBytes { get; init; }
    public DateTime Modified { get; init; }
    public JarMetadata? Metadata { get; init; }
    /// <summary>
    /// Uses the file name when ModId is null, empty or whitespace, dropping a trailing ".disabled" or
    /// ".old", the extension and every ".disabled" in any case, so "Foo.DISABLED.jar" and
    /// "Foo.jar.disabled" both become "Foo".
    /// </summary>
    public string Identity => string.IsNullOrWhiteSpace(Metadata?.ModId)
        ? Path.GetFileNameWithoutExtension(ModDirectoryScanner.StripDisabledSuffix(FileName)).Replace(ModDirectoryScanner.DisabledSuffix, "", StringComparison.OrdinalIgnoreCase)
        : Metadata.ModId;
}

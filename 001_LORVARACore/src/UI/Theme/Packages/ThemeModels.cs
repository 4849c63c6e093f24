/*
 * Holds theme package metadata. A manifest record validates its own schema, ID, text fields,
 * version strings and XAML entry names, and checks launcher compatibility through
 * ThemeVersionRange. A package record pairs a manifest with its file bytes and content hash, and a
 * catalog item holds a directory with a manifest or an error.
 */
namespace LORVARA.Core.UI.Theme.Packages;

public sealed record ThemeManifest
{
    public int SchemaVersion { get; init; } = 1;
    public int ApiVersion { get; init; } = ThemeApi.Version;
    public required string Id { get; init; }
    public required string Name { get; init; }
    public string Author { get; init; } = "";
    public string Version { get; init; } = "1.0.0";
    public string Description { get; init; } = "";
    public string? LauncherVersion { get; init; }
    public string Entry { get; init; } = "Theme.xaml";
    public string? Light { get; init; }
    public string? Dark { get; init; }
    public bool SupportsGlass { get; init; }
    public string? Glass { get; init; }

    public void Validate()
    {
        if (SchemaVersion != 1 || ApiVersion != ThemeApi.Version)
            throw new InvalidDataException($"Unsupported theme schema/API: {SchemaVersion}/{ApiVersion}.");
        // IDs are 1 to 80 characters: the first is a lowercase letter or digit, the rest may also
        // be '.', '_' or '-'. They may not end with a dot or be con, prn, aux or nul, and com1 to
        // com9 or lpt1 to lpt9 are barred alone or before a dot. For example "com1.dark" fails but
        // "com10" passes.
        if (Id is null || !System.Text.RegularExpressions.Regex.IsMatch(Id, "^[a-z0-9][a-z0-9._-]{0,79}$", System.Text.RegularExpressions.RegexOptions.CultureInvariant) ||
            Id.EndsWith('.') || Id is "con" or "prn" or "aux" or "nul" || System.Text.RegularExpressions.Regex.IsMatch(Id, "^(com|lpt)[1-9](\\.|$)", System.Text.RegularExpressions.RegexOptions.CultureInvariant))
            throw new InvalidDataException("Theme ID must be a portable lowercase directory name.");
        if (string.IsNullOrWhiteSpace(Name) || Name.Length > 160 || Author is null || Author.Length > 160 || Description is null || Description.Length > 4096 || string.IsNullOrWhiteSpace(Entry) || !ThemeVersionRange.IsValidVersion(Version))
            throw new InvalidDataException("Invalid theme name, author, description or version.");
        if (LauncherVersion is not null && !ThemeVersionRange.IsValid(LauncherVersion))
            throw new InvalidDataException("Invalid launcherVersion range.");
        if (!SupportsGlass && Glass is not null)
            throw new InvalidDataException("A glass variant requires supportsGlass=true.");
        // Null optional variants are skipped, and only the suffix is tested, ignoring case, so
        // "Dark.XAML" passes.
        foreach (var entry in new[] { Entry, Light, Dark, Glass })
            if (entry is not null && !entry.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase))
                throw new InvalidDataException("Theme entries must be local XAML files.");
    }

    /// <summary>
    /// A manifest with no range accepts any launcher version.
    /// </summary>
    public bool IsCompatible(string launcherVersion) => LauncherVersion is null || ThemeVersionRange.Satisfies(launcherVersion, LauncherVersion);
}

public sealed record ThemePackage(ThemeManifest Manifest, IReadOnlyDictionary<string, byte[]> Files, string ContentHash, string? SourcePath)
{
    /// <summary>
    /// Joins the three values with newlines, so a new launcher version, ID or content hash gives a
    /// different key.
    /// </summary>
    public string ForceConsentKey(string launcherVersion) => $"{launcherVersion}\n{Manifest.Id}\n{ContentHash}";
}

public sealed record ThemeCatalogItem(string Directory, ThemeManifest? Manifest, string? Error);
public sealed class ThemePackageException(string message, string? file = null, int line = 0, int column = 0, Exception? inner = null)
    : Exception(file is null ? message : $"{file}({line},{column}): {message}", inner);

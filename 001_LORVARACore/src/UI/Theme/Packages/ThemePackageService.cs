/*
 * Turns a theme source (a folder holding theme.json, a lone XAML resource dictionary, or a ZIP)
 * into an in-memory ThemePackage snapshot, and publishes snapshots under ThemesDirectory. Inspect
 * sends each kind of source to ReadSnapshot, after first extracting ZIPs to a private stage
 * folder. ReadSnapshot walks outward from the manifest's root files, enforces count, size and
 * XAML-node limits, and hashes the result. InstallAsync writes that snapshot to a stage, re-reads
 * it to compare hashes, then moves it into place. Scan separately lists installed folders,
 * recording per-folder errors.
 */
namespace LORVARA.Core.UI.Theme.Packages;

using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Xml.Linq;

public sealed class ThemePackageService(string themesDirectory, string temporaryDirectory)
{
    /// <summary>
    /// Holds the extraction stages used while inspecting ZIPs; install stages are created
    /// elsewhere, next to ThemesDirectory.
    /// </summary>
    string _temporaryDirectory = temporaryDirectory;
    public string ThemesDirectory { get; } = Path.GetFullPath(themesDirectory);
    /// <summary>
    /// Allows one install at a time, so two installs cannot interleave their backup, move and
    /// restore steps.
    /// </summary>
    readonly SemaphoreSlim _installGate = new(1, 1);

    public IReadOnlyList<ThemeCatalogItem> Scan()
    {
        Directory.CreateDirectory(ThemesDirectory);
        // Sorting case-insensitively gives a catalog order that does not depend on the file
        // system's enumeration order.
        return Directory.EnumerateDirectories(ThemesDirectory).Order(StringComparer.OrdinalIgnoreCase).Select(directory =>
        {
            try
            {
                // The manifest is capped at 64 KiB; ReadBounded throws on a larger file rather
                // than truncating it.
                ThemeManifest manifest = ReadManifest(ReadBounded(ThemeFilePaths.Resolve(directory, "theme.json"), 65536));
                // The directory name must equal the manifest ID.
                if (!Path.GetFileName(directory).Equals(manifest.Id, StringComparison.OrdinalIgnoreCase))
                    throw new InvalidDataException("Theme directory does not match its ID.");
                return new ThemeCatalogItem(directory, manifest, null);
            }
            catch (Exception exception) when (exception is not OutOfMemoryException)
            {
                // Any failure, such as a missing or unreadable theme.json, becomes this item's
                // error text, so one broken folder does not hide the others; out-of-memory still
                // propagates.
                return new ThemeCatalogItem(directory, null, exception.Message);
            }
        }).ToArray();
    }

    /// <summary>
    /// Inspection does synchronous file, ZIP and hashing work, so it runs on the thread pool; the
    /// token is also checked between files.
    /// </summary>
    public Task<ThemePackage> InspectAsync(string source, CancellationToken token = default) =>
        Task.Run(() => Inspect(source, token), token);

    public static bool IsThemeXaml(string file)
    {
        // Non-.xaml names return false without any read; an oversized .xaml file throws from
        // ReadBounded instead of returning false.
        if (!file.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase)) return false;
        XDocument document = ThemeXamlPolicy.ReadDocument(ReadBounded(file, ThemeApi.MaximumFileBytes), Path.GetFileName(file));
        return document.Root?.Name == ThemeXamlPolicy.Presentation + "ResourceDictionary";
    }

    ThemePackage Inspect(string source, CancellationToken token)
    {
        token.ThrowIfCancellationRequested();
        if (Directory.Exists(source)) return ReadDirectory(source, source, token);
        if (source.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase))
        {
            if (!IsThemeXaml(source)) throw new InvalidDataException("The XAML is not a theme resource dictionary.");
            string name = Path.GetFileName(source);
            // A lone XAML file gets an ID derived only from its file name: "local-" plus the first
            // 16 lowercase hex digits of the name's SHA-256. Two files with the same name in
            // different folders therefore share an ID.
            string identity = "local-" + Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(name))).AsSpan(0, 16).ToString().ToLowerInvariant();
            ThemeManifest synthesized = new() { Id = identity, Name = Path.GetFileNameWithoutExtension(source), Entry = name };
            // The XAML's own folder becomes the root, so its relative dependencies resolve beside
            // it; only files actually referenced are read.
            return ReadSnapshot(Path.GetDirectoryName(Path.GetFullPath(source))!, synthesized, source, token);
        }
        if (!source.EndsWith(".zip", StringComparison.OrdinalIgnoreCase)) throw new InvalidDataException("Expected a theme directory, XAML resource dictionary or ZIP.");
        // The compressed archive size is checked before the ZIP is opened.
        if (new FileInfo(source).Length > ThemeApi.MaximumPackageBytes) throw new InvalidDataException("Theme ZIP exceeds 128 MiB.");
        string stage = CreateStage();
        try
        {
            using ZipArchive archive = ZipFile.OpenRead(source);
            // The entry count is capped before anything is extracted.
            if (archive.Entries.Count > ThemeApi.MaximumFiles) throw new InvalidDataException("Too many theme archive entries.");
            long total = 0; var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (ZipArchiveEntry entry in archive.Entries)
            {
                token.ThrowIfCancellationRequested();
                // The upper 16 bits of ExternalAttributes carry a Unix mode, where file type
                // 0xA000 is a symbolic link; bit 0x400 in the low bits is the Windows
                // reparse-point attribute.
                if ((entry.ExternalAttributes >> 16 & 0xF000) == 0xA000 || (entry.ExternalAttributes & 0x400) != 0)
                    throw new InvalidDataException("Theme archives cannot contain links.");
                bool directory = entry.FullName.EndsWith('/') || entry.FullName.EndsWith('\\');
                // Trimming the trailing slash means a directory entry "a/" and a file entry "a"
                // normalize alike and are rejected as duplicates.
                string relative = ThemeFilePaths.Normalize(entry.FullName.TrimEnd('/', '\\'));
                if (!seen.Add(relative)) throw new InvalidDataException("Duplicate theme archive entry: " + relative);
                // These limits use the declared entry length; CopyBounded then enforces that the
                // actual bytes match it, so a false header cannot get past these limits.
                if (entry.Length > ThemeApi.MaximumFileBytes || (total += entry.Length) > ThemeApi.MaximumPackageBytes)
                    throw new InvalidDataException("Theme archive size limit exceeded.");
                string output = ThemeFilePaths.Resolve(stage, relative);
                if (directory) { Directory.CreateDirectory(output); continue; }
                Directory.CreateDirectory(Path.GetDirectoryName(output)!);
                // CreateNew fails if the file already exists, which guards again against two
                // entries landing on one path.
                using var input = entry.Open(); using var fileOutput = new FileStream(output, FileMode.CreateNew, FileAccess.Write, FileShare.None);
                CopyBounded(input, fileOutput, entry.Length, token);
            }
            // The original ZIP path is recorded as the source, not the stage; deleting the stage
            // afterwards is fine because the snapshot is fully in memory.
            return ReadDirectory(stage, source, token);
        }
        finally { DeleteStage(stage); }
    }

    static ThemePackage ReadDirectory(string root, string source, CancellationToken token)
    {
        string manifestPath = ThemeFilePaths.Resolve(root, "theme.json");
        // Checking the metadata length first rejects a large manifest before opening it;
        // ReadBounded checks again on the open handle.
        if (new FileInfo(manifestPath).Length > 65536) throw new InvalidDataException("Theme manifest exceeds 64 KiB.");
        return ReadSnapshot(root, ReadManifest(ReadBounded(manifestPath, 65536)), source, token);
    }

    static ThemeManifest ReadManifest(byte[] bytes)
    {
        ThemeManifest? manifest = JsonSerializer.Deserialize<ThemeManifest>(bytes, ThemeApi.JsonOptions);
        if (manifest is null) throw new InvalidDataException("Missing theme manifest.");
        manifest.Validate(); return manifest;
    }

    /// <summary>
    /// Performs a breadth-first walk over dependencies. The case-insensitive dictionary both stores
    /// the bytes and ensures that each path is read once.
    /// </summary>
    static ThemePackage ReadSnapshot(string root, ThemeManifest manifest, string source, CancellationToken token)
    {
        manifest.Validate();
        var files = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
        // Roles left null are skipped; a role that repeats another, such as Light equal to Entry,
        // is dequeued again but skipped by the ContainsKey test.
        var queue = new Queue<string>(new[] { manifest.Entry, manifest.Light, manifest.Dark, manifest.Glass }.Where(path => path is not null)
            .Select(path => ThemeFilePaths.Normalize(path!)));
        long total = 0; int totalNodes = 0;
        while (queue.TryDequeue(out string? relative))
        {
            token.ThrowIfCancellationRequested();
            if (!files.ContainsKey(relative))
            {
                if (files.Count >= ThemeApi.MaximumFiles) throw new InvalidDataException("Too many theme dependencies.");
                string path = ThemeFilePaths.Resolve(root, relative);
                long length = new FileInfo(path).Length;
                // This is deliberately enforced before buffering the dependency.
                if (length > ThemeApi.MaximumFileBytes || (total += length) > ThemeApi.MaximumPackageBytes)
                    throw new InvalidDataException("Theme dependency size limit exceeded.");
                byte[] bytes = ReadBounded(path, ThemeApi.MaximumFileBytes);
                // The metadata length was used for the budget, so a different read length means
                // the file changed between the two steps.
                if (bytes.Length != length) throw new IOException("Theme file changed while reading: " + relative);
                files.Add(relative, bytes);
                if (relative.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase))
                {
                    // XAML nodes are counted across all files together: for example, three files
                    // of 10000 nodes each fail on the third file.
                    if ((totalNodes += ThemeXamlPolicy.ReadDocument(bytes, relative).Descendants().Count()) > 24000)
                        throw new InvalidDataException("Theme package exceeds 24000 total XAML nodes.");
                    // Discover and enqueue before returning: this grants path-only visibility,
                    // while the ordinary dependency gate independently checks the file type.
                    foreach (string dependency in ThemeXamlPolicy.Validate(bytes, relative)) queue.Enqueue(dependency);
                }
                else if (!((ReadOnlySpan<string>)[".png", ".jpg", ".jpeg", ".webp", ".ico", ".ttf", ".otf"]).Contains(Path.GetExtension(relative).ToLowerInvariant()))
                    throw new InvalidDataException("Unsupported theme resource: " + relative);
            }
        }
        // Dependency visibility does not imply that a rewritten relative asset path names existing
        // bytes. Reject a dependency graph that would otherwise become a reactive broken resource.
        ThemeXamlPolicy.ValidateDependencyGraph(files);
        // The stored theme.json is the re-serialized parsed manifest. This gives a lone XAML theme
        // a manifest, and the installed copy matches what was validated.
        files["theme.json"] = JsonSerializer.SerializeToUtf8Bytes(manifest, ThemeApi.JsonOptions);
        using IncrementalHash hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256);
        // Keys are hashed in ordinal order so insertion order does not matter; each key is
        // followed by a NUL and its content's SHA-256. A path change and a content change
        // therefore both alter the hash.
        foreach (var pair in files.OrderBy(pair => pair.Key, StringComparer.Ordinal))
        {
            hash.AppendData(Encoding.UTF8.GetBytes(pair.Key + "\0"));
            hash.AppendData(SHA256.HashData(pair.Value));
        }
        // Convert.ToHexString yields uppercase hex, and InstallAsync compares against this exact
        // form.
        return new ThemePackage(manifest, files, Convert.ToHexString(hash.GetHashAndReset()), source);
    }

    public async Task InstallAsync(ThemePackage package, bool replace, CancellationToken token = default)
    {
        package.Manifest.Validate();
        // The wait happens before the try block, so a wait cancelled by the token never reaches
        // the Release in finally.
        await _installGate.WaitAsync(token).ConfigureAwait(false);
        string? stage = null, backup = null;
        try
        {
            Directory.CreateDirectory(ThemesDirectory);
            string parent = Path.GetDirectoryName(ThemesDirectory)!;
            // The stage is a sibling of ThemesDirectory, so the final Directory.Move stays on the
            // same volume, since Directory.Move cannot cross volumes.
            stage = Path.Combine(parent, ".theme-install-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(stage);
            // Re-materialize only the validated snapshot. Reading a mutable caller directory here
            // would let it change after validation and before the atomic publication.
            foreach (var item in package.Files)
            {
                token.ThrowIfCancellationRequested();
                string target = ThemeFilePaths.Resolve(stage, item.Key);
                Directory.CreateDirectory(Path.GetDirectoryName(target)!);
                await File.WriteAllBytesAsync(target, item.Value, token).ConfigureAwait(false);
            }
            // Catch races in the private materialization.
            if (ReadDirectory(stage, package.SourcePath, token).ContentHash != package.ContentHash)
                throw new InvalidDataException("Theme snapshot changed before installation.");
            string destination = ThemeFilePaths.Resolve(ThemesDirectory, package.Manifest.Id);
            if (Directory.Exists(destination))
            {
                if (!replace) throw new IOException("Theme is already installed; replacement requires confirmation.");
                backup = Path.Combine(parent, ".theme-previous-" + Guid.NewGuid().ToString("N"));
                // The existing install is moved aside rather than deleted, so it can be put back
                // if publishing fails.
                Directory.Move(destination, backup);
            }
            // Clearing stage after the move stops the finally block from deleting the
            // now-published folder.
            try { token.ThrowIfCancellationRequested(); Directory.Move(stage, destination); stage = null; }
            catch
            {
                // The previous install is restored, and clearing backup keeps finally from
                // deleting it. On success backup stays set, and the old copy is deleted.
                if (backup is not null) { Directory.Move(backup, destination); backup = null; }
                throw;
            }
        }
        finally
        {
            if (stage is not null) DeleteStage(stage);
            if (backup is not null) DeleteStage(backup);
            _installGate.Release();
        }
    }

    /// <summary>
    /// A GUID name gives each ZIP inspection its own stage, so concurrent inspections do not
    /// collide.
    /// </summary>
    string CreateStage() { Directory.CreateDirectory(_temporaryDirectory); string d = Path.Combine(_temporaryDirectory, "theme-" + Guid.NewGuid().ToString("N")); Directory.CreateDirectory(d); return d; }
    // Cleanup is best-effort: a locked temporary object on Windows must not fail
    // an already validated operation.
    static void DeleteStage(string path)
    {
        try { if (Directory.Exists(path)) Directory.Delete(path, true); }
        catch (IOException) { }
        catch (UnauthorizedAccessException) { }
    }
    /// <summary>
    /// Counts actual bytes against the declared length: more throws as soon as it happens, and
    /// fewer throws at the end. For example, an expected 100 followed by reads of 100 then 0
    /// passes.
    /// </summary>
    static void CopyBounded(Stream input, Stream output, long expected, CancellationToken token) {
        byte[] buffer = new byte[81920]; long actual = 0;
        for (int read; (read = input.Read(buffer, 0, buffer.Length)) != 0;) {
            token.ThrowIfCancellationRequested();
            if ((actual += read) > expected) throw new InvalidDataException("Archive entry exceeds declared length.");
            output.Write(buffer, 0, read);
        }
        if (actual != expected) throw new InvalidDataException("Incomplete archive entry.");
    }
    static byte[] ReadBounded(string path, long limit)
    {
        using var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
        if (stream.Length > limit) throw new InvalidDataException("Theme file exceeds its size limit: " + path);
        // The checked cast throws rather than wrapping for lengths beyond int; callers' limits
        // keep lengths well below that.
        byte[] bytes = new byte[checked((int)stream.Length)];
        // ReadExactly throws if the file shrank after its length was taken.
        stream.ReadExactly(bytes);
        // Any extra byte after the expected length means the file grew while it was being read.
        if (stream.ReadByte() >= 0) throw new IOException("Theme file changed while reading: " + path);
        return bytes;
    }
}

/*
 * Checks a modpack update from start to finish. It writes a .mrpack zip holding an index and
 * overrides into a temp folder, lays out a game folder, reads the package, plans the update and
 * applies it. The first Apply is made to fail from inside its progress callback, which checks the
 * rollback path. The second Apply runs on the same plan and work folder and must succeed.
 */
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using LORVARA.Core.Minecraft.PackUpdate;

namespace LORVARA.Core.Tests;

public class PackUpdateTests
{
    /// <summary>
    /// Gives the lower-case hex SHA-1 of the UTF-8 bytes, the form put in the index's sha1 field.
    /// Sha1("same") hashes the same text that the game folder's config/same.txt holds.
    /// </summary>
    private static string Sha1(string text) => Convert.ToHexStringLower(SHA1.HashData(Encoding.UTF8.GetBytes(text)));

    // Job: update a modpack (read the .mrpack, plan against the game folder, apply).
    [Fact]
    public void ModpackUpdate_WritesNew_KeepsUnchanged_ReplacesChanged()
    {
        using var temp = new TempDir();
        var archive = Path.Combine(temp.Path, "pack.mrpack");
        using (var zip = ZipFile.Open(archive, ZipArchiveMode.Create))
        {
            // The index lists only config/same.txt. The files new.txt and changed.txt exist only
            // under overrides.
            var index = "{\"name\":\"Pack\",\"versionId\":\"2.0\",\"files\":[" +
                        "{\"path\":\"config/same.txt\",\"hashes\":{\"sha1\":\"" + Sha1("same") + "\"}}]}";
            Write(zip, "modrinth.index.json", index);
            Write(zip, "overrides/config/same.txt", "same");
            Write(zip, "overrides/config/new.txt", "new");
            Write(zip, "overrides/config/changed.txt", "changed");
        }
        // The game folder matches the pack for same.txt, holds "old" in changed.txt and has no
        // new.txt. These three cases give the expected plan counts of 1 added, 1 updated and 1
        // preserved.
        var game = Directory.CreateDirectory(Path.Combine(temp.Path, "game")).FullName;
        Directory.CreateDirectory(Path.Combine(game, "config"));
        File.WriteAllText(Path.Combine(game, "config", "same.txt"), "same");
        File.WriteAllText(Path.Combine(game, "config", "changed.txt"), "old");

        var package = PackPackageReader.Read(archive);
        var plan = PackUpdatePlanner.Plan(package, game);
        Assert.Equal(1, plan.Added);
        Assert.Equal(1, plan.Updated);
        Assert.Equal(1, plan.Preserved);

        var work = Directory.CreateDirectory(Path.Combine(temp.Path, "work")).FullName;
        // When the old file cannot be moved to the backup (a folder already holds its place), the
        // update rolls back and the user's file stays.
        Assert.Throws<PackUpdateApplyException>(() => PackUpdateApplier.Apply(package, plan, game, work, progress: p =>
        {
            // On the first progress report a directory is made at the backup path of
            // config/changed.txt. It goes inside the one subfolder that Apply has created under
            // the work folder, which the test made empty. Single() throws if there is not exactly
            // one such subfolder.
            if (p == 0) Directory.CreateDirectory(Path.Combine(Directory.GetDirectories(work).Single(), "backup", "config", "changed.txt"));
        }));
        // After the failed Apply, changed.txt still reads "old" and new.txt is absent, so no
        // partial change is left behind.
        Assert.Equal("old", File.ReadAllText(Path.Combine(game, "config", "changed.txt")));
        Assert.False(File.Exists(Path.Combine(game, "config", "new.txt")));

        // Written is 2, which equals Added plus Updated from the plan.
        var result = PackUpdateApplier.Apply(package, plan, game, work);

        Assert.False(result.RolledBack);
        Assert.Equal(2, result.Written);
        Assert.Equal("new", File.ReadAllText(Path.Combine(game, "config", "new.txt")));
        Assert.Equal("same", File.ReadAllText(Path.Combine(game, "config", "same.txt")));
        Assert.Equal("changed", File.ReadAllText(Path.Combine(game, "config", "changed.txt")));
    }

    /// <summary>
    /// Disposing the writer closes the entry stream. A zip in Create mode allows only one open
    /// entry at a time, so each entry must be closed before the next CreateEntry.
    /// </summary>
    private static void Write(ZipArchive zip, string name, string text)
    {
        using var writer = new StreamWriter(zip.CreateEntry(name).Open());
        writer.Write(text);
    }
}

/*
 * Checks mod metadata reading, loader profiles and the dependency graph against jars that the Jar
 * helper writes into temporary folders. ModLoaderRules.BuildProfile turns library coordinates and
 * a game version into the loader profile that Scan and LoaderAccepts use. Scan reports issues and
 * disabled providers, and each test works on its own files.
 */
using System.IO.Compression;
using LORVARA.Core.Minecraft.Mod;

namespace LORVARA.Core.Tests;

public class ModLoaderTests
{
    /// <summary>
    /// Writes a one-entry zip to disk and returns its path. The using declarations dispose the
    /// writer, then the archive, when the method ends, so the file is complete before any caller
    /// reads it.
    /// </summary>
    private static string Jar(string folder, string name, string entry, string text)
    {
        var path = Path.Combine(folder, name);
        using var zip = ZipFile.Open(path, ZipArchiveMode.Create);
        using var writer = new StreamWriter(zip.CreateEntry(entry).Open());
        writer.Write(text);
        return path;
    }

    // Job: dependency graph over a mods folder: a missing dependency is reported, a disabled provider offered.
    [Fact]
    public void DependencyScan_ReportsMissing_OffersDisabledProvider()
    {
        using var temp = new TempDir();
        // The profile built from the loader library supplies the game and loader IDs, so b is the
        // only dependency left unmet.
        Jar(temp.Path, "a.jar", "fabric.mod.json", "{\"id\":\"a\",\"depends\":{\"b\":\"*\",\"minecraft\":\"*\",\"fabricloader\":\"*\"}}");
        // The only provider of b is disabled, so it does not satisfy a.jar but is offered by its
        // full path.
        var b = Jar(temp.Path, "b.jar.disabled", "fabric.mod.json", "{\"id\":\"b\"}");
        // A file that is not a zip raises no issue; the single issue below is the missing b.
        File.WriteAllText(Path.Combine(temp.Path, "broken.jar"), "not a zip");

        var report = ModDependencyGraph.Scan(temp.Path, ModLoaderRules.BuildProfile(["net.fabricmc:fabric-loader:0.16.9"], "1.21.1"));

        var issue = Assert.Single(report.Issues);
        Assert.Equal(("a.jar", "b"), (Path.GetFileName(issue.FilePath), issue.MissingId));
        Assert.Equal(b, report.DisabledProviders["b"]);
        Assert.False(report.IsHealthy);

        // A disabled mod that only needs "b" does not take it from the disabled mod that provides it.
        var needer = new ModArchiveMetadata("fabric.mod.json", "", "c", null, ["b"]);
        var provider = new ModArchiveMetadata("fabric.mod.json", "", "b", null, []);
        // No enabled mods and an empty profile. The provider is keyed by the file name it was
        // passed, and the needer's own requirement does not replace it.
        var built = ModDependencyGraph.Build([], [("c.jar.disabled", needer), ("b.jar.disabled", provider)], LoaderProfile.Empty);
        Assert.Equal("b.jar.disabled", built.DisabledProviders["b"]);
    }

    // Job: ModArchiveReader reads each metadata format (mods.toml tables, mcmod.info modList, litemod).
    [Fact]
    public void ArchiveReader_Formats()
    {
        using var temp = new TempDir();
        // The dependency tables come before the mods table and are still tied to "late". The
        // mandatory=false entry is dropped, and Platform comes out as forge.
        var toml = "[[dependencies.late]]\nmodId=\"forge\"\nmandatory=true\n[[dependencies.late]]\nmodId=\"jei\"\nmandatory=false\n[[mods]]\nmodId=\"late\"\ndisplayName=\"Late\"";
        var forge = ModArchiveReader.Read(Jar(temp.Path, "late.jar", "META-INF/mods.toml", toml))!;
        Assert.Equal(("late", "Late", "forge"), (forge.ModId, forge.DisplayName, forge.Platform));
        Assert.Equal(["forge"], forge.DependencyIds);
        // neoforge.mods.toml marks dependencies with type: only "required" ones are recorded.
        var neoToml = "[[mods]]\nmodId=\"neo\"\n[[dependencies.neo]]\nmodId=\"neoforge\"\ntype=\"required\"\n[[dependencies.neo]]\nmodId=\"jei\"\ntype=\"optional\"\n[[dependencies.neo]]\nmodId=\"optifine\"\ntype=\"incompatible\"";
        Assert.Equal(["neoforge"], ModArchiveReader.Read(Jar(temp.Path, "neo.jar", "META-INF/neoforge.mods.toml", neoToml))!.DependencyIds);

        // The mcmod.info form wraps its entries in modList; the first entry's modid becomes ModId.
        var legacy = ModArchiveReader.Read(Jar(temp.Path, "old.jar", "mcmod.info", "{\"modListVersion\":2,\"modList\":[{\"modid\":\"old\",\"name\":\"Old\"}]}"))!;
        Assert.Equal(("mcmod.info", "old"), (legacy.MetadataName, legacy.ModId));
        // A litemod.json has no id field; its name becomes ModId.
        Assert.Equal("lite", ModArchiveReader.Read(Jar(temp.Path, "x.litemod", "litemod.json", "{\"name\":\"lite\"}"))?.ModId);
        // Stacked suffixes still count as a mod file, while other extensions do not.
        Assert.True(ModArchiveReader.IsModFile("a.jar.old.disabled"));
        Assert.False(ModArchiveReader.IsModFile("a.txt"));
    }

    // Job: BuildProfile from library names, then LoaderAccepts and LoaderDisplay for Forge, NeoForge, Fabric and LiteLoader.
    [Fact]
    public void BuildProfile_LoaderAccepts()
    {
        // The modlauncher library marks this Forge as the newer kind, which accepts mods.toml for
        // platform forge.
        var forge = ModLoaderRules.BuildProfile(["cpw.mods:modlauncher:10.0.9", "net.minecraftforge:forge:1.20.1-47.2.0"], "1.20.1");
        Assert.True(ModLoaderRules.LoaderAccepts("META-INF/mods.toml", forge, "forge"));
        // mcmod.info is the name ModArchiveReader gives legacy mods: accepted only on legacy Forge.
        Assert.False(ModLoaderRules.LoaderAccepts("mcmod.info", forge));
        Assert.False(ModLoaderRules.LoaderAccepts("fabric.mod.json", forge));
        Assert.Equal("Forge", ModLoaderRules.LoaderDisplay(forge));

        // A Forge build for 1.12.2 with no modlauncher is treated as legacy: mcmod.info is
        // accepted, mods.toml refused.
        var oldForge = ModLoaderRules.BuildProfile(["net.minecraftforge:forge:1.12.2-14.23.5.2859"], "1.12.2");
        Assert.True(ModLoaderRules.LoaderAccepts("mcmod.info", oldForge));
        Assert.False(ModLoaderRules.LoaderAccepts("META-INF/mods.toml", oldForge, "forge"));
        Assert.Equal("Forge（旧版）", ModLoaderRules.LoaderDisplay(oldForge));

        var neo = ModLoaderRules.BuildProfile(["net.neoforged:neoforge:21.1.77", "net.neoforged.fancymodloader:loader:4.0.31"], "1.21.1");
        // The NeoForge version is the third coordinate part of its library name.
        Assert.Equal("21.1.77", neo.Loaders["neoforge"]);
        Assert.True(ModLoaderRules.LoaderAccepts("META-INF/neoforge.mods.toml", neo));
        // Plain mods.toml marked for platform neoforge is refused; NeoForge takes
        // neoforge.mods.toml.
        Assert.False(ModLoaderRules.LoaderAccepts("META-INF/mods.toml", neo, "neoforge"));
        Assert.Equal("NeoForge", ModLoaderRules.LoaderDisplay(neo));

        // The malformed coordinate "bad" is skipped without an error, and only fabric.mod.json is
        // accepted, not quilt.mod.json.
        var fabric = ModLoaderRules.BuildProfile(["net.fabricmc:fabric-loader:0.16.9", "bad"], "1.21.1");
        Assert.True(ModLoaderRules.LoaderAccepts("fabric.mod.json", fabric));
        Assert.False(ModLoaderRules.LoaderAccepts("quilt.mod.json", fabric));
        Assert.False(ModLoaderRules.LoaderAccepts("mcmod.info", fabric));
        Assert.False(ModLoaderRules.LoaderAccepts("META-INF/mods.toml", fabric));

        var lite = ModLoaderRules.BuildProfile(["com.mumfrey:liteloader:1.12.2-SNAPSHOT"], "1.12.2");
        Assert.True(ModLoaderRules.LoaderAccepts("litemod.json", lite));
        Assert.Equal(("LiteLoader", "liteloader"), (ModLoaderRules.LoaderDisplay(lite), ModLoaderRules.RuntimeOwnerId("liteloader", lite)));
        // An empty profile accepts any metadata name.
        Assert.True(ModLoaderRules.LoaderAccepts("anything", LoaderProfile.Empty));
    }
}

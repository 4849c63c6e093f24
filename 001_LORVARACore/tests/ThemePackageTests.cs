/*
 * Tests theme packages: inspecting and installing a theme from a folder and from a zip, the XAML
 * policy that theme dictionaries must pass, launcher version ranges, the stored theme selection
 * and the keep-or-revert preview timer. Package inputs are built on disk in a TempDir with
 * WriteTheme, which writes a theme.json manifest and a Theme.xaml holding one brush. Xaml wraps
 * each snippet in a ResourceDictionary root carrying the WPF and XAML namespaces, so the policy
 * always sees a whole dictionary. The countdown test moves time by hand through ManualClock
 * instead of the wall clock.
 */
using System.IO.Compression;
using System.Text;
using LORVARA.Core.UI.Theme.Packages;

namespace LORVARA.Core.Tests;

public class ThemePackageTests
{
    private const string Dictionary = "<ResourceDictionary xmlns=\"http://schemas.microsoft.com/winfx/2006/xaml/presentation\" xmlns:x=\"http://schemas.microsoft.com/winfx/2006/xaml\">{0}</ResourceDictionary>";
    /// <summary>
    /// The body fills the {0} slot of Dictionary and is encoded as UTF-8 bytes, the form that
    /// Validate takes.
    /// </summary>
    private static byte[] Xaml(string body) => Encoding.UTF8.GetBytes(string.Format(Dictionary, body));

    private static void WriteTheme(string folder, string id)
    {
        Directory.CreateDirectory(folder);
        // Doubled braces are literal braces in the interpolated string. The launcherVersion
        // ">=1.0.0" is why compatibility holds for 1.2.0 and not for 0.9.0 below.
        File.WriteAllText(Path.Combine(folder, "theme.json"), $"{{\"id\":\"{id}\",\"name\":\"{id}\",\"launcherVersion\":\">=1.0.0\"}}");
        File.WriteAllBytes(Path.Combine(folder, "Theme.xaml"), Xaml("<SolidColorBrush x:Key=\"Lorvara.Theme.Accent\" Color=\"#FF3366\" />"));
    }

    // Job: theme packages: inspect a folder and a zip, install them, Scan lists them.
    [Fact]
    public async Task InspectInstallScan_FolderAndZip()
    {
        using var temp = new TempDir();
        var service = new ThemePackageService(Path.Combine(temp.Path, "themes"), Path.Combine(temp.Path, "tmp"));
        var folder = Path.Combine(temp.Path, "src", "folder-theme");
        WriteTheme(folder, "folder-theme");
        var zipSource = Path.Combine(temp.Path, "src", "zip-theme");
        WriteTheme(zipSource, "zip-theme");
        var zip = Path.Combine(temp.Path, "zip-theme.zip");
        // CreateFromDirectory leaves out the base folder by default, so theme.json and Theme.xaml
        // sit at the zip root, as in the folder form.
        ZipFile.CreateFromDirectory(zipSource, zip);

        var fromFolder = await service.InspectAsync(folder);
        var fromZip = await service.InspectAsync(zip);
        Assert.True(fromFolder.Manifest.IsCompatible("1.2.0"));
        Assert.False(fromFolder.Manifest.IsCompatible("0.9.0"));
        // Installing the zip theme a second time with replace false must throw IOException,
        // because it is already installed.
        await service.InstallAsync(fromFolder, replace: false);
        await service.InstallAsync(fromZip, replace: false);
        await Assert.ThrowsAsync<IOException>(() => service.InstallAsync(fromZip, replace: false));
        // An empty folder with no theme.json, which Scan must still list, carrying an Error
        // instead of a manifest.
        Directory.CreateDirectory(Path.Combine(service.ThemesDirectory, "broken"));

        var items = service.Scan();
        // The expected list is in folder-name order, so the broken folder comes first and carries
        // the error checked next.
        Assert.Equal(["broken", "folder-theme", "zip-theme"], items.Select(i => Path.GetFileName(i.Directory)));
        Assert.NotNull(items[0].Error);
        Assert.Equal("zip-theme", items[2].Manifest?.Id);
        Assert.Null(items[2].Error);
        Assert.True(File.Exists(Path.Combine(service.ThemesDirectory, "zip-theme", "Theme.xaml")));
    }

    // Job: ThemeXamlPolicy and its dependency graph refuse code, unknown types, escaping files and cycles.
    [Fact]
    public void XamlPolicy_Refuses()
    {
        // An event-handler attribute is refused, and so is a control type such as Button; both
        // throw ThemePackageException.
        Assert.Throws<ThemePackageException>(() => ThemeXamlPolicy.Validate(Xaml("<Border x:Key=\"b\" Loaded=\"OnLoaded\" />"), "Theme.xaml"));
        Assert.Throws<ThemePackageException>(() => ThemeXamlPolicy.Validate(Xaml("<Button x:Key=\"b\" />"), "Theme.xaml"));
        // A source path that climbs out of the package with ../ throws InvalidDataException, a
        // different type from the other refusals.
        Assert.Throws<InvalidDataException>(() => ThemeXamlPolicy.Validate(Xaml("<ImageBrush x:Key=\"i\" ImageSource=\"../evil.png\" />"), "Theme.xaml"));
        // A relative path that stays inside the package passes, and Validate returns it in its
        // list of referenced files.
        Assert.Equal(["img/a.png"], ThemeXamlPolicy.Validate(Xaml("<ImageBrush x:Key=\"i\" ImageSource=\"img/a.png\" />"), "Theme.xaml"));
        // The attached Storyboard.TargetProperty is checked against the allowed animation targets.
        Assert.Contains("animation target", Assert.Throws<ThemePackageException>(() => ThemeXamlPolicy.Validate(Xaml(
            "<Storyboard x:Key=\"s\"><DoubleAnimation Storyboard.TargetProperty=\"(FrameworkElement.Width)\" To=\"10\" Duration=\"0:0:1\" /></Storyboard>"), "Theme.xaml")).Message);
        // The launcher's controls under the app's assembly (LORVARA) are allowed.
        Assert.Empty(ThemeXamlPolicy.Validate(Xaml("<l:MyTextBox xmlns:l=\"clr-namespace:LORVARA;assembly=LORVARA\" x:Key=\"t\" />"), "Theme.xaml"));
        // Host interaction state is refused when the Setter gives its value as a Setter.Value element too.
        Assert.Contains("interaction state", Assert.Throws<ThemePackageException>(() => ThemeXamlPolicy.Validate(Xaml(
            "<Style x:Key=\"s\" TargetType=\"Border\"><Setter Property=\"IsEnabled\"><Setter.Value><s:Boolean xmlns:s=\"clr-namespace:System;assembly=mscorlib\">False</s:Boolean></Setter.Value></Setter></Style>"), "Theme.xaml")).Message);
        // A dotted blur radius reads the same under a comma-decimal culture: 10.5 passes, 70.5 is refused.
        var culture = System.Globalization.CultureInfo.CurrentCulture;
        // Under de-DE the comma is the decimal separator. A Radius of "10.5" passing here shows
        // the value is read with the dot as the decimal point. The culture is restored in finally
        // because CurrentCulture is shared by later code on this thread.
        System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        try
        {
            Assert.Empty(ThemeXamlPolicy.Validate(Xaml("<BlurEffect x:Key=\"b\" Radius=\"10.5\" />"), "Theme.xaml"));
            Assert.Throws<ThemePackageException>(() => ThemeXamlPolicy.Validate(Xaml("<BlurEffect x:Key=\"b\" Radius=\"70.5\" />"), "Theme.xaml"));
        }
        finally { System.Globalization.CultureInfo.CurrentCulture = culture; }

        // Merge builds a dictionary whose only content is a merged dictionary pointing at another
        // file name. The graph check takes a map from file name to bytes.
        static byte[] Merge(string other) => Xaml($"<ResourceDictionary.MergedDictionaries><ResourceDictionary Source=\"{other}\" /></ResourceDictionary.MergedDictionaries>");
        // a.xaml and b.xaml point at each other, which gives "Cyclic". Below, a.xaml points at
        // c.xaml, which is not in the map, which gives "Missing resource".
        var cycle = new Dictionary<string, byte[]> { ["a.xaml"] = Merge("b.xaml"), ["b.xaml"] = Merge("a.xaml") };
        Assert.Contains("Cyclic", Assert.Throws<ThemePackageException>(() => ThemeXamlPolicy.ValidateDependencyGraph(cycle)).Message);
        var missing = new Dictionary<string, byte[]> { ["a.xaml"] = Merge("c.xaml") };
        Assert.Contains("Missing resource", Assert.Throws<ThemePackageException>(() => ThemeXamlPolicy.ValidateDependencyGraph(missing)).Message);
    }

    // Job: launcher version ranges for theme compatibility (SemVer order, pre-releases below releases).
    [Fact]
    public void VersionRange_Satisfies()
    {
        // Traced cases: ^1.2.0 allows 1.4.0 but not 2.0.0, and ~1.2.0 does not allow 1.3.0.
        // Comma-separated comparators must all hold, and build metadata such as +build.7 is
        // ignored. A pre-release sorts below its release, numeric pre-release parts compare as
        // numbers (alpha.10 is above alpha.9), and a leading zero makes a version invalid.
        Assert.True(ThemeVersionRange.Satisfies("1.4.0", "^1.2.0"));
        Assert.False(ThemeVersionRange.Satisfies("2.0.0", "^1.2.0"));
        Assert.False(ThemeVersionRange.Satisfies("1.3.0", "~1.2.0"));
        Assert.True(ThemeVersionRange.Satisfies("1.5.0", ">= 1.0.0, <2.0.0"));
        Assert.True(ThemeVersionRange.Satisfies("1.0.0", "1.0.0+build.7"));
        Assert.False(ThemeVersionRange.Satisfies("1.0.0-alpha", ">=1.0.0"));
        Assert.True(ThemeVersionRange.Satisfies("1.0.0-alpha", "<1.0.0"));
        Assert.True(ThemeVersionRange.Satisfies("1.0.0-alpha.10", ">1.0.0-alpha.9"));
        Assert.False(ThemeVersionRange.IsValid("01.0.0"));
    }

    // Job: the theme selection is stored and read back.
    [Fact]
    public void SelectionStore_ReadsBackWhatWasWritten()
    {
        using var temp = new TempDir();
        var store = new ThemeSelectionStore(Path.Combine(temp.Path, "themes"));
        // Reading before any write gives a default ThemeSelection. The equality checks compare the
        // records member by member. The file is written beside the themes folder, not inside it.
        Assert.Equal(new ThemeSelection(), store.Read());
        var selection = new ThemeSelection("zip-theme", "ABC", null, Pending: true);
        store.Write(selection);
        Assert.Equal(selection, store.Read());
        Assert.True(File.Exists(Path.Combine(temp.Path, "theme-selection.json")));
    }

    /// <summary>
    /// With TimestampFrequency set to TicksPerSecond, a timestamp counts TimeSpan ticks, so adding
    /// TimeSpan ticks to Ticks moves the clock forward by exactly that time.
    /// </summary>
    private sealed class ManualClock : TimeProvider
    {
        public long Ticks;
        public override long TimestampFrequency => TimeSpan.TicksPerSecond;
        public override long GetTimestamp() => Ticks;
    }

    // Job: the 15-second keep-or-revert preview countdown.
    [Fact]
    public void PreviewCountdown_KeepsOnlyWithinTheVisibleCountdown()
    {
        var clock = new ManualClock();
        // The session is never presented, so TryFinish(keep: true) returns true but Result stays
        // false; a keep counts only after MarkPresented.
        var unseen = new ThemePreviewSession(clock);
        Assert.True(unseen.TryFinish(keep: true));
        Assert.False(unseen.Result);

        var kept = new ThemePreviewSession(clock);
        // Ten seconds after MarkPresented, 5 of the 15 seconds remain and the keep is accepted. A
        // second TryFinish then returns false and leaves Result as it was.
        kept.MarkPresented();
        clock.Ticks += TimeSpan.FromSeconds(10).Ticks;
        Assert.Equal(5, kept.RemainingSeconds);
        Assert.True(kept.TryFinish(keep: true));
        Assert.True(kept.Result);
        Assert.False(kept.TryFinish(keep: false));
        Assert.True(kept.Result);

        // The clock already stands 10 seconds on, but the countdown starts from MarkPresented.
        // After 15 more seconds none remain, so the keep is not honoured and Result is false.
        var late = new ThemePreviewSession(clock);
        late.MarkPresented();
        clock.Ticks += TimeSpan.FromSeconds(15).Ticks;
        Assert.Equal(0, late.RemainingSeconds);
        late.TryFinish(keep: true);
        Assert.False(late.Result);
    }
}

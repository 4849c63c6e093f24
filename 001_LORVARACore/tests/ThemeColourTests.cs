using LORVARA.Core.UI.Theme;

namespace LORVARA.Core.Tests;

public class ThemeColourTests
{
    // Job: theme colours: Generate gives the 11 resources with their suffixes and opacities.
    [Fact]
    public void Generate_ElevenResourcesWithSuffixes()
    {
        var tone = new ToneProfile(0.2, 0.3, 0.4, 0.5, 0.6, 0.7, 0.8, 0.9, 0.5, 0.25);
        var preset = LorvaraThemePresets.ByIndex(0)!;
        var resources = LorvaraThemeEngine.Generate(preset.Args, false, tone);

        Assert.Equal(["1", "2", "3", "4", "5", "6", "7", "8", "Bg0", "Bg1", "SemiTransparent"], resources.Select(r => r.Suffix));
        Assert.All(resources, r => Assert.InRange(r.Red, 0f, 1f));
        Assert.Equal(0.5f, resources[9].Alpha);
        Assert.Equal(0.25f, resources[10].Alpha);
        Assert.False(resources[10].ApplyToColor);
        Assert.True(resources[10].ApplyToBrush);
        // Shades get lighter from 1 to 8.
        Assert.True(resources[0].Green < resources[7].Green);
    }

    // Job: the HSL conversions, the topbar gradient, the presets and the session hue.
    [Fact]
    public void Hsl_Topbar_Presets_SessionHue()
    {
        Assert.Equal(127.5, LorvaraThemeEngine.FromHsl(200, 0, 50).B, 6);
        var red = LorvaraThemeEngine.FromHsl(0, 100, 50);
        Assert.Equal(255, red.R, 3);
        Assert.Equal(0, red.G, 3);
        // FromHsl2 puts the full colour at l = 50 whatever the hue: 60 degrees at l = 80 gives pure yellow.
        var yellow = LorvaraThemeEngine.FromHsl2(60, 100, 80);
        Assert.Equal(255, yellow.R, 3);
        Assert.Equal(255, yellow.G, 3);
        Assert.Equal(0, yellow.B, 3);

        Assert.Equal([0.0, 0.33, 0.67, 1.0], LorvaraThemeEngine.GenerateTopbar(new LorvaraThemeArgs(0, 45, 0, 0, TopbarWide: true), false).Select(s => s.Offset));
        var delta = LorvaraThemeEngine.GenerateTopbar(new LorvaraThemeArgs(200, 60, 0, 10), false);
        Assert.Equal(LorvaraThemeEngine.FromHsl2(190, 60, 48), delta[0].Rgb);

        Assert.Equal(14, LorvaraThemePresets.All.Count);
        Assert.Null(LorvaraThemePresets.ByIndex(LorvaraThemePresets.CustomIndex));
        Assert.Equal(11, LorvaraThemePresets.Match(new LorvaraThemeArgs(230, 60, -5, 0))?.Index);
        Assert.Null(LorvaraThemePresets.Match(new LorvaraThemeArgs(0, 45, 0, 0)));
        Assert.True(LorvaraThemePresets.ByIndex(SessionThemeHue.LuckyPreset)!.IsRandom);
        // The jester hue is replaced per session too, so a custom colour never matches it.
        Assert.Null(LorvaraThemePresets.Match(new LorvaraThemeArgs(290, 50, 0, 0)));
        Assert.Equal(SessionThemeHue.Resolve(SessionThemeHue.JesterPreset, 1), SessionThemeHue.Resolve(SessionThemeHue.JesterPreset, 2));
        Assert.Equal(42, SessionThemeHue.Resolve(0, 42));
    }
}

/*
 * Tests shared services that keep static state: ConfigService settings, NetworkConsentService
 * answers and its ConsentRequested prompt hook, and the consent check inside HttpRequest. It also
 * tests two pure parsers, one for update manifests and one for homepage language content. xUnit
 * builds a new instance for each test, so the constructor resets the privacy and allow-all flags
 * and all consent answers first. Dispose clears the prompt hook so a handler set by one test
 * cannot answer for the next.
 */
using System.Net;
using System.Net.Http;
using LORVARA.Core.App.Configuration;
using LORVARA.Core.App.Localization;
using LORVARA.Core.App.Updates;
using LORVARA.Core.IO.Net.Consent;
using LORVARA.Core.IO.Net.Http;

namespace LORVARA.Core.Tests;

public class SharedServicesTests : IDisposable
{
    public SharedServicesTests()
    {
        // A test below sets privacy mode to true, so both flags are turned off here to keep that
        // value from leaking into later tests.
        ConfigService.TrySetValue("SystemPrivacyMode", false);
        ConfigService.TrySetValue("NetworkConsentAllowAll", false);
        NetworkConsentService.ResetAll();
    }

    public void Dispose() => NetworkConsentService.ConsentRequested = null;

    // Job: settings. A value set is read back after a reload, also through its typed property.
    [Fact]
    public void Settings_ValueSurvivesReload()
    {
        // TrySetValue returns true for a declared key and false for an unknown one, as the last
        // assertion checks. McpPort is stored as the string "47001" but reads back as the int
        // 47001 after Reload. The Discord id shows up through the typed App.Config property.
        Assert.True(ConfigService.TrySetValue("DiscordAppId", "12345"));
        Assert.True(ConfigService.TrySetValue("McpPort", "47001"));
        ConfigService.Reload();

        Assert.True(ConfigService.TryGetConfigItemNoType("McpPort", out var port));
        Assert.Equal(47001, port.GetValueNoType());
        // After Reload the item reports File as its source, which shows the value came back from
        // the saved settings.
        Assert.Equal(ConfigSource.File, port.Source);
        Assert.Equal("12345", App.Config.Discord.AppId);
        Assert.False(ConfigService.TrySetValue("NoSuchKey", 1));
    }

    // Job: network consent. Privacy mode refuses without asking.
    [Fact]
    public async Task Consent_PrivacyModeRefusesWithoutAsking()
    {
        // Counting calls to the hook proves that privacy mode answers false without ever
        // prompting.
        var asked = 0;
        NetworkConsentService.ConsentRequested = _ => { asked++; return Task.FromResult(true); };
        ConfigService.TrySetValue("SystemPrivacyMode", true);

        Assert.False(await NetworkConsentService.EnsureAsync(NetworkPurpose.ModRepository));
        Assert.Equal(0, asked);
    }

    // Job: network consent. The answer is kept for the session; a permanent allow survives a reload.
    [Fact]
    public async Task Consent_AnswerKeptForSession_PermanentAllowPersisted()
    {
        // Two EnsureAsync calls for the same purpose ask the hook only once. A yes given for the
        // session does not show in GetPersistedAllowed, while AllowPermanently does and still does
        // after Reload.
        var asked = 0;
        NetworkConsentService.ConsentRequested = _ => { asked++; return Task.FromResult(true); };

        Assert.True(await NetworkConsentService.EnsureAsync(NetworkPurpose.ModRepository));
        Assert.True(await NetworkConsentService.EnsureAsync(NetworkPurpose.ModRepository));
        Assert.Equal(1, asked);
        Assert.Empty(NetworkConsentService.GetPersistedAllowed());

        NetworkConsentService.AllowPermanently(NetworkPurpose.LoaderMetadata);
        ConfigService.Reload();
        // The persisted list holds catalogue ids, so the purpose is mapped through
        // NetworkPurposeCatalog before the check.
        Assert.Contains(NetworkPurposeCatalog.ByPurpose(NetworkPurpose.LoaderMetadata)!.Id,
            NetworkConsentService.GetPersistedAllowed());
    }

    // Job: network consent through the shared HTTP client: loopback passes, a refused catalogued host throws.
    [Fact]
    public async Task HttpRequest_LoopbackPasses_RefusedHostThrows()
    {
        // The port is only known to be free when it is probed, and the listener binds it straight
        // afterwards.
        var port = TestPorts.FreeTcpPort();
        using var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Start();
        // The server task handles exactly one request and then ends. Awaiting it after the
        // response brings out any exception thrown on the server side.
        var serve = Task.Run(async () =>
        {
            var context = await listener.GetContextAsync();
            context.Response.StatusCode = 200;
            await context.Response.OutputStream.WriteAsync("pong"u8.ToArray());
            context.Response.Close();
        });

        // No hook is set and both flags are off, yet the loopback request goes through without any
        // consent answer.
        using (var response = await HttpRequest.Create($"http://127.0.0.1:{port}/ping")
                   .SendAsync(null, true, true, HttpCompletionOption.ResponseContentRead, 0, default))
            Assert.Equal("pong", await response.Content.ReadAsStringAsync());
        await serve;

        // With no hook to answer, consent for the catalogued host is refused, and SendAsync throws
        // instead of returning a response.
        await Assert.ThrowsAsync<NetworkAccessDeniedException>(() => HttpRequest.Create("https://api.modrinth.com/v2/project/x")
            .SendAsync(null, true, true, HttpCompletionOption.ResponseContentRead, 0, default));
    }

    // Job: update manifest plan, from a v2 body and from a v1 pointer alone.
    [Fact]
    public void UpdateManifestPlan_V2ThenV1Fallback()
    {
        // The v2 sources come back with official ahead of mirror, although the body lists them the
        // other way round. With a null body the planner falls back to the v1 pointer alone and
        // records V2Failure. A non-JSON body with no pointer throws FormatException.
        var v2 = UpdateManifestPlanner.Build(
            """{"sources":[{"repo":"a/mirror","tier":"mirror"},{"repo":"b/official","tier":"official"}]}""", "x/y");
        Assert.True(v2.UsedV2);
        Assert.Equal(["b/official", "a/mirror"], v2.Sources.Select(s => s.Pointer));

        var v1 = UpdateManifestPlanner.Build(null, "owner/repo");
        Assert.False(v1.UsedV2);
        Assert.Equal("owner/repo", Assert.Single(v1.Sources).Pointer);
        Assert.NotNull(v1.V2Failure);
        Assert.Throws<FormatException>(() => UpdateManifestPlanner.Build("<html>", null));
    }

    // Job: homepage language. Exact, then neutral, then default; a non-string branch falls back.
    [Fact]
    public void HomepageLanguage_SelectContent()
    {
        // Traced cases: zh_CN matches zh-CN with the underscore accepted, en-GB falls back to
        // neutral en, and fr-FR finds nothing so gets the default. For ja-JP the ja-jp branch
        // holds a number, not a string, so it also gets "D". A body that is not JSON comes back
        // unchanged.
        const string envelope = """{"languages":{"zh-CN":"中文","en":"English","ja-jp":5},"default":"D"}""";
        Assert.Equal("中文", HomepageLanguageApi.SelectContent(envelope, "zh_CN"));
        Assert.Equal("English", HomepageLanguageApi.SelectContent(envelope, "en-GB"));
        Assert.Equal("D", HomepageLanguageApi.SelectContent(envelope, "fr-FR"));
        Assert.Equal("D", HomepageLanguageApi.SelectContent(envelope, "ja-JP"));
        Assert.Equal("plain", HomepageLanguageApi.SelectContent("plain", "en"));
    }
}

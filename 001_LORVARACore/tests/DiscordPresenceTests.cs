using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO.Pipes;
using System.Text;
using LORVARA.Core.App.Configuration;
using LORVARA.Core.App.IoC;
using LORVARA.Core.Link.Discord;

namespace LORVARA.Core.Tests;

public class DiscordPresenceTests : IDisposable
{
    public DiscordPresenceTests()
    {
        // A refresh while switched off clears the service's 30 s reconnect back-off left by another test.
        ConfigService.TrySetValue("DiscordEnabled", false);
        DiscordRichPresenceService.RequestRefresh();
        ConfigService.TrySetValue("DiscordEnabled", true);
        ConfigService.TrySetValue("DiscordAppId", "1234567890");
    }

    public void Dispose()
    {
        Lifecycle.StopAll();
        ConfigService.TrySetValue("DiscordEnabled", false);
    }

    // Job: Discord presence. The lifecycle runner starts the service, which shakes hands and sends SET_ACTIVITY.
    [Fact]
    public async Task Presence_RunnerStartsService_SendsHandshakeAndActivity()
    {
        using var server = new DiscordPipeServer("""{"cmd":"DISPATCH","evt":"READY"}""");
        Lifecycle.Reach(LifecycleState.Loaded);

        await WaitUntil(() => server.Frames.Any(f => f.Contains("\"SET_ACTIVITY\"")));
        Assert.Contains("\"client_id\":\"1234567890\"", server.Frames.First());
        Assert.StartsWith("已连接", DiscordRichPresenceService.StatusText);
    }

    // Job: Discord presence. A refused handshake, as an ERROR event or a close frame, leaves its reason in the status.
    [Theory]
    [InlineData(1, """{"cmd":"DISPATCH","evt":"ERROR","data":{"code":4000,"message":"Invalid Client ID"}}""", "Invalid Client ID")]
    [InlineData(2, """{"code":4000,"message":"Invalid Client ID"}""", "握手被 Discord 拒绝（应用 ID 可能无效）")]
    public async Task Presence_HandshakeError_ShownInStatus(int op, string reply, string status)
    {
        using var server = new DiscordPipeServer(reply, op);
        Lifecycle.Reach(LifecycleState.Loaded);

        await WaitUntil(() => DiscordRichPresenceService.StatusText == status);
    }

    // Job: Discord presence. A pipe that never answers fails Connect within the 3 s handshake limit.
    [Fact]
    public async Task Connect_SilentPipe_FailsWithinLimit()
    {
        using var server = new DiscordPipeServer(null);
        using var client = new DiscordIpcClient();
        var watch = Stopwatch.StartNew();
        string? error = null;
        var connected = await Task.Run(() => client.Connect("1234567890", out error, 0)).WaitAsync(TimeSpan.FromSeconds(8));
        Assert.False(connected);
        Assert.NotNull(error);
        Assert.InRange(watch.ElapsedMilliseconds, 2500, 6000);
    }

    private static async Task WaitUntil(Func<bool> condition)
    {
        for (var waited = 0; !condition(); waited += 50)
        {
            Assert.True(waited < 10_000, $"timed out; status: {DiscordRichPresenceService.StatusText}");
            await Task.Delay(50);
        }
    }

    /// <summary>Stand-in for the Discord client's pipe discord-ipc-0 (a unix socket on Linux): records every frame
    /// body and answers the first one (the handshake) with the given JSON under the given opcode, or never when null.</summary>
    private sealed class DiscordPipeServer : IDisposable
    {
        private readonly NamedPipeServerStream _pipe = new("discord-ipc-0", PipeDirection.InOut, 1,
            PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
        private readonly CancellationTokenSource _cts = new();
        public ConcurrentQueue<string> Frames { get; } = new();

        public DiscordPipeServer(string? reply, int op = 1) => _ = Task.Run(() => ServeAsync(reply, op));

        private async Task ServeAsync(string? reply, int op)
        {
            var header = new byte[8];
            await _pipe.WaitForConnectionAsync(_cts.Token);
            while (true)
            {
                await _pipe.ReadExactlyAsync(header, _cts.Token);
                var body = new byte[BitConverter.ToInt32(header, 4)];
                await _pipe.ReadExactlyAsync(body, _cts.Token);
                Frames.Enqueue(Encoding.UTF8.GetString(body));
                if (Frames.Count == 1 && reply is not null)
                {
                    var data = Encoding.UTF8.GetBytes(reply);
                    await _pipe.WriteAsync(BitConverter.GetBytes(op).Concat(BitConverter.GetBytes(data.Length)).Concat(data).ToArray(), _cts.Token);
                }
            }
        }

        public void Dispose()
        {
            _cts.Cancel();
            _pipe.Dispose();
        }
    }
}

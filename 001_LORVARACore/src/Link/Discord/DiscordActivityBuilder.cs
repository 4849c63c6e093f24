/*
 * Builds the JSON payload for a Discord rich-presence activity from a snapshot of the running
 * game, a set of enabled field names, and launcher timing and memory figures. Build picks either a
 * game view or a launcher view. It fills the details line and an optional state line through the
 * two private builders, and clamps both to 128 characters. The two public formatters turn
 * durations and byte counts into the short text used in the state line.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.Json.Nodes;
using LORVARA.Core.App;

namespace LORVARA.Core.Link.Discord;

public static class DiscordActivityBuilder
{
    private const int MaxTextLength = 128;
    private static string HomepageUrl => ProjectLinks.Repository;

    public static string Build(
        DiscordGameSnapshot? game,
        IReadOnlySet<string> fields,
        DateTime launcherStart,
        DateTime? gameStart,
        DateTime now,
        long launcherMemory,
        string launcherVersion)
    {
        // A null snapshot counts as not playing. The builders read the snapshot only when playing
        // is true, so the game! arguments below are only dereferenced when game is non-null.
        var playing = game is { Running: true };
        // The timestamp starts at the game start, or at now when the game start is unknown. When
        // no game is running it starts at the launcher start.
        var start = playing ? gameStart ?? now : launcherStart;
        var activity = new JsonObject
        {
            ["type"] = 0,
            ["details"] = _Clamp(_BuildDetails(game!, fields, playing, launcherVersion), MaxTextLength),
            ["instance"] = false,
            ["timestamps"] = new JsonObject { ["start"] = new DateTimeOffset(start.ToUniversalTime()).ToUnixTimeMilliseconds() },
            ["buttons"] = new JsonArray { new JsonObject { ["label"] = "获取 LORVARA_Max", ["url"] = HomepageUrl } }
        };

        // The state key is left out entirely when no field produced a part, rather than sent as an
        // empty string.
        var state = _BuildState(game!, fields, playing, now, gameStart, launcherStart, launcherMemory);
        if (state.Length > 0)
            activity["state"] = _Clamp(state, MaxTextLength);

        return activity.ToJsonString();
    }

    private static string _BuildDetails(
        DiscordGameSnapshot game,
        IReadOnlySet<string> fields,
        bool isGame,
        string launcherVersion)
    {
        if (isGame)
        {
            return fields.Contains(DiscordRpcFields.GameVersion) && !string.IsNullOrWhiteSpace(game.InstanceName)
                ? $"正在游玩 {game.InstanceName}"
                : "正在游玩 Minecraft";
        }

        return fields.Contains(DiscordRpcFields.LauncherVersion) && !string.IsNullOrWhiteSpace(launcherVersion)
            ? $"LORVARA_Max {launcherVersion}"
            : "LORVARA_Max";
    }

    private static string _BuildState(
        DiscordGameSnapshot game,
        IReadOnlySet<string> fields,
        bool isGame,
        DateTime now,
        DateTime? gameStart,
        DateTime launcherStart,
        long launcherMemory)
    {
        // Parts appear in a fixed order: play time, then memory, then server address, joined with
        // a middle dot.
        var parts = new List<string>(4);
        if (fields.Contains(DiscordRpcFields.PlayTime))
        {
            // Elapsed time uses the same start choice as Build, so a running game with no known
            // start shows zero.
            var elapsed = now - (isGame ? gameStart ?? now : launcherStart);
            parts.Add(isGame ? "已游玩 " + FormatDuration(elapsed) : "已运行 " + FormatDuration(elapsed));
        }

        if (isGame)
        {
            if (fields.Contains(DiscordRpcFields.GameMemory) && game.MemoryBytes > 0)
                parts.Add("游戏 " + FormatBytes(game.MemoryBytes));
        }
        else if (fields.Contains(DiscordRpcFields.LauncherMemory))
        {
            parts.Add("启动器 " + FormatBytes(launcherMemory));
        }

        if (isGame && fields.Contains(DiscordRpcFields.ServerAddress) && !string.IsNullOrWhiteSpace(game.ServerAddress))
            parts.Add(game.ServerAddress!);
        return string.Join(" · ", parts);
    }

    /// <summary>
    /// Negative spans are treated as zero. 90 minutes gives TotalHours 1.5, so the hour branch
    /// prints 1 hour and 30 minutes, and 45 minutes prints 45 minutes. Anything under one minute
    /// prints a fixed under-a-minute text.
    /// </summary>
    public static string FormatDuration(TimeSpan span)
    {
        if (span < TimeSpan.Zero)
            span = TimeSpan.Zero;

        if (span.TotalHours >= 1)
        {
            return $"{(int)span.TotalHours} 小时 {span.Minutes} 分";
        }

        if (span.TotalMinutes >= 1)
        {
            return $"{span.Minutes} 分钟";
        }

        return "不到 1 分钟";
    }

    /// <summary>
    /// Uses binary units: 1.5 × 1024³ bytes prints "1.5 GB" and 512 × 1024² prints "512 MB". Zero
    /// or negative input prints a dash.
    /// </summary>
    public static string FormatBytes(long bytes)
    {
        if (bytes <= 0)
            return "—";
        if (bytes >= 1024L * 1024 * 1024)
            return $"{bytes / (1024d * 1024 * 1024):0.0} GB";
        return $"{bytes / (1024d * 1024):0} MB";
    }

    /// <summary>
    /// Text over the limit keeps max − 1 characters and appends an ellipsis, so the result is
    /// exactly max characters. For example, 130 characters with max 128 becomes 127 characters plus
    /// the ellipsis.
    /// </summary>
    private static string _Clamp(string text, int max)
    {
        if (text.Length <= max)
            return text;
        var sb = new StringBuilder(max);
        foreach (var ch in text)
        {
            if (sb.Length >= max - 1)
                break;
            sb.Append(ch);
        }

        return sb.Append('…').ToString();
    }
}

/*
 * Keeps Discord Rich Presence in step with the launcher and game using static state shared across
 * threads. A timer calls _Tick every 5 s, and each tick holds _TickLock. A tick checks the config
 * and connects a DiscordIpcClient if needed, waiting 30 s after a failure before retrying. It then
 * reads a game snapshot from DiscordHostBridge and builds an activity string. The activity is sent
 * only when it changed or 30 s have passed. RequestRefresh and NotifyGameStateChanged run a tick
 * directly on the caller's thread, while ClearActivity pauses updates.
 */
using System.Diagnostics;

using LORVARA.Core.App;
using LORVARA.Core.App.Config;
using LORVARA.Core.App.IoC;
using LORVARA.Core.Logging;

namespace LORVARA.Core.Link.Discord;

[LifecycleService(LifecycleState.Loaded)]
public sealed class DiscordRichPresenceService : GeneralService {
  private const int TickIntervalMs = 5000;
  private const int ConnectRetryMs = 30000;
  private const int ReassertIntervalMs = 30000;
  /// <summary>
  /// Cached once at class initialization; if StartTime cannot be read, the launcher start falls
  /// back to the time of initialization.
  /// </summary>
  private static readonly Process _LauncherProcess = Process.GetCurrentProcess();
  private static readonly DateTime _LauncherStart = _GetLauncherStart();

  private static Timer? _timer;
  private static DiscordIpcClient? _client;
  private static LifecycleContext? _context;
  private static DateTime? _gameStart;
  /// <summary>
  /// The JSON last sent. Setting it to null forces the next tick to resend, even within the 30 s
  /// window.
  /// </summary>
  private static string? _lastActivity;
  private static long _lastSentTicks;
  /// <summary>
  /// A value in Environment.TickCount64 milliseconds; 0 lets the next tick try to connect at once.
  /// </summary>
  private static long _nextConnectAttemptTicks;
  private static bool _paused;
  /// <summary>
  /// Filled by the Disconnected handler and preferred over generic text when the client is dropped.
  /// </summary>
  private static string? _lastDropReason;
  // Timer ticks and the refresh/game-state calls run on different threads; one tick runs at a time.
  private static readonly object _TickLock = new();

  private static string _status = "未启用";

  public static string StatusText => _status;

  public static event Action? StatusChanged;

  public DiscordRichPresenceService()
    : base("discord-rpc", "DiscordRichPresence", false) { }

  private static DateTime _GetLauncherStart() {
    try {
      return _LauncherProcess.StartTime;
    }
    catch (Exception) {
      return DateTime.Now;
    }
  }

  public override void Start() {
    _context = ServiceContext;
    // The first tick comes after 1.5 s, then every 5 s on thread-pool threads; _TickLock keeps
    // ticks from overlapping.
    _timer = new Timer(_Tick, null, 1500, TickIntervalMs);
  }

  /// <summary>
  /// The timer goes first so no new tick reconnects during teardown; the activity is then cleared
  /// before the client is disposed.
  /// </summary>
  public override void Stop() {
    _timer?.Dispose();
    _timer = null;
    _ClearAndDisconnect();
    _client?.Dispose();
    _client = null;
  }

  /// 用户点了「刷新」：清掉「已隐藏」状态并立刻重发。
  public static void RequestRefresh() {
    _paused = false;
    _lastActivity = null;
    // Zero lifts any 30 s back-off, so the tick below tries to reconnect immediately.
    _nextConnectAttemptTicks = 0;
    _Tick(null);
  }

  /// 用户点「清除状态」：立刻清掉，并暂停自动更新直到点刷新。
  public static void ClearActivity() {
    _paused = true;
    _lastActivity = null;
    try {
      _client?.SetActivity(null, out _);
    }
    catch (Exception) {
      // ignore
    }

    // Only the status is updated here; the connection stays open while paused.
    _SetStatus(_client is { IsConnected: true } ? "已连接 · 状态已隐藏" : "未连接");
  }

  /// <summary>
  /// Forces a resend on this thread instead of waiting up to 5 s for the timer.
  /// </summary>
  public static void NotifyGameStateChanged() {
    _lastActivity = null;
    _Tick(null);
  }

  /// <summary>
  /// Exceptions become a status message rather than escaping the timer callback.
  /// </summary>
  private static void _Tick(object? state) {
    lock (_TickLock) {
      try {
        _TickCore();
      }
      catch (Exception ex) {
        _SetStatus($"异常：{ex.Message}");
      }
    }
  }

  private static void _TickCore() {
    if (!LORVARA.Core.App.Config.Discord.Enabled) {
      if (_client != null) {
        _ClearAndDisconnect();
        _client.Dispose();
        _client = null;
      }

      _SetStatus("已关闭");
      return;
    }

    var appId = (LORVARA.Core.App.Config.Discord.AppId ?? "").Trim();
    if (appId.Length == 0) {
      _SetStatus("未填写 Discord 应用 ID");
      return;
    }

    // A client whose pipe dropped is disposed. While the back-off deadline is still ahead, the
    // tick returns without changing the status.
    if (_client is not { IsConnected: true }) {
      _client?.Dispose();
      _client = null;

      if (Environment.TickCount64 < _nextConnectAttemptTicks) {
        return;
      }

      var candidate = new DiscordIpcClient();
      if (!candidate.Connect(appId, out var connectError)) {
        candidate.Dispose();
        _nextConnectAttemptTicks = Environment.TickCount64 + ConnectRetryMs;
        _SetStatus(connectError ?? "连接失败");
        return;
      }

      // Runs on the reader thread outside _TickLock; it only records the reason and nulls
      // _lastActivity so the next tick resends.
      candidate.Disconnected += reason => {
        _lastDropReason = reason;
        _SetStatus($"连接断开：{reason}");
        _lastActivity = null;
      };

      _client = candidate;
    }

    var game = _ReadGameSnapshot();
    _TrackGameStart(game);

    // While paused, the connection and the game start time are still maintained, so resuming shows
    // correct elapsed play time.
    if (_paused) {
      _SetStatus("已连接 · 状态已隐藏");
      return;
    }

    var activity = DiscordActivityBuilder.Build(
      game,
      _ParseFields(LORVARA.Core.App.Config.Discord.Fields),
      _LauncherStart,
      _gameStart,
      DateTime.Now,
      _ReadLauncherMemory(),
      Basics.VersionName);

    // 去重：状态没变且距上次发送不足 30 秒就跳过；
    // 此时 IsConnected 可能已是 false，因此下面仍要检查连接并按需重连。
    if (activity == _lastActivity && Environment.TickCount64 - _lastSentTicks < ReassertIntervalMs) {
      return;
    }

    if (_client is not { IsConnected: true }) {
      _DropClient(_lastDropReason ?? "Discord 已断开连接（应用 ID 可能无效）");
      return;
    }

    // Only a successful write records the activity and time; any failure drops the client and
    // backs off.
    if (_client.SetActivity(activity, out var sendError)) {
      _lastActivity = activity;
      _lastSentTicks = Environment.TickCount64;
      _SetStatus(game is { Running: true } ? "已连接 · 正在游玩" : "已连接 · 启动器中");
    }
    else {
      _DropClient(_lastDropReason ?? sendError ?? "发送失败");
    }
  }

  /// <summary>
  /// Clears _lastDropReason so a stale reason is not reported on a later drop; the next connect
  /// waits 30 s.
  /// </summary>
  private static void _DropClient(string reason) {
    _SetStatus($"连接断开：{reason}");
    _client?.Dispose();
    _client = null;
    _lastActivity = null;
    _lastDropReason = null;
    _nextConnectAttemptTicks = Environment.TickCount64 + ConnectRetryMs;
  }

  private static DiscordGameSnapshot? _ReadGameSnapshot() {
    try {
      return DiscordHostBridge.GameSnapshotProvider?.Invoke();
    }
    catch (Exception) {
      return null;
    }
  }

  /// <summary>
  /// ??= keeps the first time the game was seen running. Once the game stops or the snapshot is
  /// null, the next run starts a fresh clock.
  /// </summary>
  private static void _TrackGameStart(DiscordGameSnapshot? game) {
    if (game is { Running: true }) {
      _gameStart ??= DateTime.Now;
    }
    else {
      _gameStart = null;
    }
  }

  /// <summary>
  /// For example, " playTime, ,GameMemory" yields {playTime, GameMemory}, matched
  /// case-insensitively; null or blank input yields an empty set.
  /// </summary>
  private static HashSet<string> _ParseFields(string raw) {
    var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
    if (string.IsNullOrWhiteSpace(raw)) {
      return set;
    }

    foreach (var part in raw.Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)) {
      set.Add(part);
    }

    return set;
  }

  private static long _ReadLauncherMemory() {
    try {
      // Refresh is needed because Process caches its values; 0 is returned if reading fails.
      _LauncherProcess.Refresh();
      return _LauncherProcess.WorkingSet64;
    }
    catch (Exception) {
      return 0;
    }
  }

  /// <summary>
  /// Leaves _client assigned; callers that want it gone dispose it and set it to null themselves.
  /// </summary>
  private static void _ClearAndDisconnect() {
    try {
      _client?.SetActivity(null, out _);
    }
    catch (Exception) {
      // ignore
    }

    _client?.Disconnect();
    _lastActivity = null;
    _gameStart = null;
  }

  /// <summary>
  /// Unchanged text returns early, so repeated ticks neither flood the log nor re-raise
  /// StatusChanged; subscriber exceptions are swallowed.
  /// </summary>
  private static void _SetStatus(string text) {
    if (_status == text) {
      return;
    }

    _status = text;
    _context?.Info($"[Discord] {text}");
    try {
      StatusChanged?.Invoke();
    }
    catch (Exception) {
      // ignore
    }
  }
}

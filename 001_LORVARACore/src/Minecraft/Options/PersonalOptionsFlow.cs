/*
 * Runs the launch-time sync of a personal options profile into a game folder's options.txt, and
 * later copies changes back after the game exits. Prepare checks the folder, the categories and
 * any running game, and recovers sessions left by earlier launches. It then reads the snapshot and
 * profile, merges only selected and version-compatible keys, writes if the text changed, and
 * returns a session holding the resulting baseline. Track stores that session with the game
 * process's id and start time, and Capture later copies values that differ from the baseline back
 * into the profile. Stored live sessions act as a per-folder lock through HasActiveSession.
 */
using System.Diagnostics;

namespace LORVARA.Core.Minecraft.Options;

public sealed class PersonalOptionsTarget
{
	/// <summary>实例隔离目录（版本目录）。</summary>
	public string InstancePath { get; init; } = "";

	/// <summary>有效游戏目录；为空时使用实例目录。</summary>
	public string GameFolder { get; init; } = "";

	/// <summary>目标版本是否已校验通过；未通过时不写入按键绑定。</summary>
	public bool VersionValid { get; init; } = true;

	/// <summary>已校验的原版大版本。</summary>
	public int VanillaMajor { get; init; }

	/// <summary>已校验的 FOV 单位；为空时由 <see cref="VanillaMajor" /> 解析。</summary>
	public bool? UseFovDegrees { get; init; }

	/// <summary>
	/// A whitespace-only GameFolder counts as unset, so the instance path is used instead; if both
	/// are empty, Prepare skips.
	/// </summary>
	public string ResolvedGameFolder
	{
		get
		{
			if (!string.IsNullOrWhiteSpace(GameFolder)) return GameFolder;
			return InstancePath;
		}
	}
}

public sealed class PersonalOptionsSnapshot
{
	public string GameFolder { get; init; } = "";
	public string Text { get; init; } = "";
	public string Hash { get; init; } = "";
	public long Length { get; init; }
	public bool HasBom { get; init; }
	public IReadOnlyDictionary<string, string> Values { get; init; } = new Dictionary<string, string>(StringComparer.Ordinal);

	public bool HasKey(string key) => Values.ContainsKey(PersonalOptionsRules.CanonicalKey(key));
}

public sealed class PersonalOptionsSession
{
	/// <summary>
	/// Each session gets a fresh 32-digit hex id without hyphens; WithId produces a copy with a
	/// chosen id instead.
	/// </summary>
	public string Id { get; set; } = Guid.NewGuid().ToString("N");
	public string VersionPath { get; set; } = "";
	public string GameFolder { get; set; } = "";
	public Dictionary<string, string> Baseline { get; set; } = new(StringComparer.Ordinal);
	public HashSet<string> Keys { get; set; } = new(StringComparer.Ordinal);
	public int Pid { get; set; }
	public DateTimeOffset StartedUtc { get; set; }
	/// <summary>
	/// Excluded from System.Text.Json serialization, so this flag is left out of JSON produced by
	/// that serializer.
	/// </summary>
	[System.Text.Json.Serialization.JsonIgnore]
	public bool Tracked { get; set; }

	/// <summary>
	/// Baseline and Keys are copied into new ordinal collections, so later changes to the copy
	/// never reach this session; a null or whitespace id throws.
	/// </summary>
	public PersonalOptionsSession WithId(string id)
	{
		ArgumentException.ThrowIfNullOrWhiteSpace(id);
		return new()
		{
			Id = id,
			VersionPath = VersionPath,
			GameFolder = GameFolder,
			Pid = Pid,
			StartedUtc = StartedUtc,
			Baseline = new(Baseline, StringComparer.Ordinal),
			Keys = new(Keys, StringComparer.Ordinal),
			Tracked = Tracked,
		};
	}
}

public sealed class PersonalOptionsResult
{
	public PersonalOptionsStatus Status { get; init; }
	public string Message { get; init; } = "";
	public bool Written { get; init; }
	public IReadOnlyCollection<string> AppliedKeys { get; init; } = [];
	public PersonalOptionsSnapshot? Snapshot { get; init; }
	public PersonalOptionsSession? Session { get; init; }

	public bool Skipped => Status == PersonalOptionsStatus.Skipped;

	public static PersonalOptionsResult Skip(string message, PersonalOptionsSnapshot? snapshot = null) => new()
	{ Status = PersonalOptionsStatus.Skipped, Message = message, Snapshot = snapshot };
}

/// <summary>
/// 启动流程的编排入口：读取快照 -> 合并 -> 写入 -> 生成会话。
/// 任一步失败都返回跳过原因，由调用方继续启动游戏。
/// </summary>
public sealed class PersonalOptionsFlow
{
	/// <summary>
	/// A recorded start time and the live process's start time may differ by up to two seconds and
	/// still count as the same process: 1.5 seconds apart matches, while a reused pid started
	/// minutes later does not.
	/// </summary>
	private static readonly TimeSpan _ProcessStartTolerance = TimeSpan.FromSeconds(2);

	private readonly PersonalOptionsStore _store;
	private readonly Action<Exception, string>? _warn;
	private readonly Func<string, bool>? _hasRunningGame;

	public PersonalOptionsFlow(
		PersonalOptionsStore store,
		Action<Exception, string>? warn = null,
		Func<string, bool>? hasRunningGame = null)
	{
		ArgumentNullException.ThrowIfNull(store);
		_store = store;
		_warn = warn;
		_hasRunningGame = hasRunningGame;
	}

	public PersonalOptionsStore Store => _store;

	/// <summary>兼容旧调用点，新调用点直接使用原本就接受的实例对象。</summary>
	public PersonalOptionsResult Prepare(string instancePath, string gameFolder,
		IReadOnlyCollection<PersonalOptionsCategory> categories, CancellationToken token = default)
		=> Prepare(new() { InstancePath = instancePath, GameFolder = gameFolder }, categories, token);

	public PersonalOptionsResult Prepare(PersonalOptionsTarget target,
		IReadOnlyCollection<PersonalOptionsCategory> categories, CancellationToken token = default)
	{
		ArgumentNullException.ThrowIfNull(target);
		ArgumentNullException.ThrowIfNull(categories);
		token.ThrowIfCancellationRequested();
		var gameFolder = target.ResolvedGameFolder;
		if (string.IsNullOrWhiteSpace(gameFolder))
			return PersonalOptionsResult.Skip("游戏目录为空，跳过个人游戏习惯同步。");
		if (!Directory.Exists(gameFolder))
			return PersonalOptionsResult.Skip("游戏目录不存在：" + gameFolder);
		var selectedCategories = PersonalOptionsCategories.ToSet(categories);
		if (selectedCategories.Count == 0)
			return PersonalOptionsResult.Skip("未勾选任何个人游戏习惯类别。");
		// This caller-supplied check runs before session recovery, so a running game it reports
		// causes a skip without touching stored sessions or options.txt.
		if (_hasRunningGame?.Invoke(gameFolder) == true)
			return PersonalOptionsResult.Skip("该实例已有正在运行的游戏，跳过个人游戏习惯同步。");
		try
		{
			// Exited sessions are captured before the profile is read below, so their in-game
			// changes are included in this merge; IO and access failures are only reported and
			// never block the launch.
			RecoverExitedSessions();
		}
		catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
		{
			_warn?.Invoke(ex, "恢复个人游戏设置同步会话失败");
		}
		// A stored session for this folder whose process is still alive means another launch is
		// using options.txt, and merging now would overwrite its values.
		if (HasActiveSession(gameFolder))
			return PersonalOptionsResult.Skip("该实例已有正在运行的游戏，跳过个人游戏习惯同步。");
		PersonalOptionsSnapshot? snapshot;
		try
		{
			snapshot = _store.ReadOptions(gameFolder);
		}
		catch (IOException ex)
		{
			return PersonalOptionsResult.Skip(ex.Message);
		}
		if (snapshot is null)
			return PersonalOptionsResult.Skip("options.txt 尚未生成，跳过个人游戏习惯同步（该文件由游戏或默认配置 Mod 创建）。");
		var profile = _store.ReadProfile();
		if (profile.Count == 0)
			return PersonalOptionsResult.Skip("个人游戏习惯档案为空，无需同步。", snapshot);
		var targetKeys = new HashSet<string>(StringComparer.Ordinal);
		// Profile ids are canonicalised before the category check, so targetKeys, the baseline and
		// later captures all use the same key form.
		foreach (var id in profile.Keys)
		{
			var key = PersonalOptionsRules.CanonicalKey(id);
			if (PersonalOptionsCategories.IsSelected(key, selectedCategories))
				targetKeys.Add(key);
		}
		// 版本未校验通过时，绝不向未知布局写入 `key_key.*`。
		if (!target.VersionValid)
			targetKeys.RemoveWhere(key => key.StartsWith("key_", StringComparison.Ordinal));
		if (targetKeys.Count == 0)
			return PersonalOptionsResult.Skip("档案中没有属于所选类别、且与目标版本兼容的键。", snapshot);
		// With VersionValid and VanillaMajor 12, majorForApi is false and useFovDegrees is false
		// unless UseFovDegrees is set; at 19 or above both are true. An unvalidated version gets
		// false for both unless UseFovDegrees is given.
		var majorForApi = target.VersionValid && target.VanillaMajor >= 13;
		var useFovDegrees = target.UseFovDegrees ?? (target.VersionValid && target.VanillaMajor >= 19);
		var mergedText = PersonalOptionsRules.MergeText(
			snapshot.Text, profile, majorForApi, targetKeys,
			key => PersonalOptionsCategories.IsSelected(key, selectedCategories),
			useFovDegrees: useFovDegrees);
		// This is the last cancellation check; the write and the session build below run without
		// further checks.
		token.ThrowIfCancellationRequested();
		var written = false;
		if (!string.Equals(mergedText, snapshot.Text, StringComparison.Ordinal))
			written = _store.WriteOptions(gameFolder, mergedText, snapshot.Hash, snapshot.HasBom);
		// Parsing the merged text rather than the profile keeps the baseline equal to the merged
		// values; keys the merge left out, or whose value CanonicalValue rejects, get no baseline
		// entry and are later ignored by Capture.
		var merged = PersonalOptionsRules.Parse(mergedText);
		// baseline 只记录 targetKeys 中、且写入文本里确实对应的键值。
		var baseline = new Dictionary<string, string>(StringComparer.Ordinal);
		foreach (var key in targetKeys)
		{
			if (!merged.TryGetValue(key, out var value)) continue;
			var canonical = PersonalOptionsRules.CanonicalValue(key, value);
			if (canonical is not null)
				baseline[key] = canonical;
		}
		var session = new PersonalOptionsSession
		{
			VersionPath = string.IsNullOrWhiteSpace(target.InstancePath) ? gameFolder : target.InstancePath,
			GameFolder = gameFolder,
			Baseline = baseline,
			Keys = targetKeys,
		};
		// AppliedKeys and the count in the message both come from the baseline, so they can be
		// fewer than targetKeys.
		return new()
		{
			Status = written ? PersonalOptionsStatus.Applied : PersonalOptionsStatus.Unchanged,
			Message = written
				? $"已同步 {baseline.Count} 项个人游戏习惯到 options.txt。"
				: "options.txt 与个人游戏习惯档案一致，无需写入。",
			Written = written,
			Snapshot = snapshot,
			Session = session,
			AppliedKeys = [.. baseline.Keys],
		};
	}

	/// <summary>进程成功创建后调用；进程退出回采会比较当前值与 baseline，发生变化的键反哺档案。</summary>
	public bool Track(PersonalOptionsSession? session, Process? process)
	{
		// Without a session nothing is stored, while a null process still stores the session with
		// Pid 0 and the default start time.
		if (session is null) return false;
		if (process is not null)
		{
			try
			{
				// If the process has already exited, or reading its details throws, Pid and
				// StartedUtc stay unset. _ProcessMatches then treats the session as exited, so the
				// next RecoverExitedSessions captures and deletes it.
				if (!process.HasExited)
				{
					session.Pid = process.Id;
					session.StartedUtc = process.StartTime.ToUniversalTime();
				}
			}
			catch (Exception ex) when (ex is InvalidOperationException || ex is System.ComponentModel.Win32Exception || ex is NotSupportedException)
			{
				_warn?.Invoke(ex, "读取游戏进程启动时间失败，会话将按退出后补采集处理");
			}
		}
		_store.WriteSession(session);
		return true;
	}

	public IReadOnlyCollection<string> Capture(PersonalOptionsSession? session)
	{
		// A key is captured only when it has a baseline entry and is present in the current file
		// with a canonical value that differs ordinally from the baseline. Keys missing on either
		// side, or with no canonical value, are left alone.
		if (session is null || session.Keys.Count == 0) return [];
		var snapshot = _store.ReadOptions(session.GameFolder);
		if (snapshot is null) return [];
		// The profile is copied into a mutable dictionary and written back only when at least one
		// key changed, so an unchanged file causes no profile write.
		var profile = new Dictionary<string, string>(_store.ReadProfile(), StringComparer.Ordinal);
		var changed = new List<string>();
		foreach (var key in session.Keys)
		{
			if (!session.Baseline.TryGetValue(key, out var before) || !snapshot.Values.TryGetValue(key, out var currentRaw))
				continue;
			var current = PersonalOptionsRules.CanonicalValue(key, currentRaw);
			if (current is null || string.Equals(current, before, StringComparison.Ordinal)) continue;
			profile[key] = current;
			changed.Add(key);
		}
		if (changed.Count > 0)
			_store.WriteProfile(profile);
		return changed;
	}

	public int RecoverExitedSessions()
	{
		var recovered = 0;
		foreach (var session in _store.ReadSessions())
		{
			// Sessions whose process still runs are kept; every other session is captured and then
			// deleted.
			if (_ProcessMatches(session.Pid, session.StartedUtc)) continue;
			try
			{
				// The session is deleted only after Capture returns, so it is dropped only once
				// its changes have reached the profile.
				Capture(session);
				_store.DeleteSession(session.Id);
				recovered++;
			}
			catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
			{
				// 回采暂时失败（例如杀软锁住了 options.txt）时保留会话，下一次启动再试。
				_warn?.Invoke(ex, "恢复个人游戏设置同步会话失败");
			}
		}
		return recovered;
	}

	/// <summary>同一游戏目录是否已有进程仍存活的会话。pid 被 Windows 复用时以启动时间识别。</summary>
	public bool HasActiveSession(string gameFolder)
	{
		if (string.IsNullOrWhiteSpace(gameFolder)) return false;
		foreach (var session in _store.ReadSessions())
		{
			if (_SamePath(session.GameFolder, gameFolder) && _ProcessMatches(session.Pid, session.StartedUtc))
				return true;
		}
		return false;
	}

	private static bool _ProcessMatches(int pid, DateTimeOffset startedUtc)
	{
		// A session never tied to a process, with pid 0 or the default start time, counts as not
		// running.
		if (pid <= 0 || startedUtc == DateTimeOffset.MinValue) return false;
		try
		{
			// An unknown pid or an access failure ends in one of the caught exceptions and is also
			// treated as not running.
			using var process = Process.GetProcessById(pid);
			if (process.HasExited) return false;
			// Duration makes the comparison symmetric, so a start time slightly earlier or later
			// than recorded both match within the tolerance.
			return (process.StartTime.ToUniversalTime() - startedUtc.UtcDateTime).Duration() <= _ProcessStartTolerance;
		}
		catch (Exception ex) when (ex is ArgumentException || ex is InvalidOperationException || ex is System.ComponentModel.Win32Exception || ex is NotSupportedException)
		{
			return false;
		}
	}

	private static bool _SamePath(string? left, string? right)
	{
		// Empty paths never match, not even each other.
		if (string.IsNullOrWhiteSpace(left) || string.IsNullOrWhiteSpace(right)) return false;
		try
		{
			var leftPath = Path.TrimEndingDirectorySeparator(Path.GetFullPath(left));
			var rightPath = Path.TrimEndingDirectorySeparator(Path.GetFullPath(right));
			// Full paths without trailing separators are compared ignoring case, so a/b/ and A/B
			// name the same folder.
			return string.Equals(leftPath, rightPath, StringComparison.OrdinalIgnoreCase);
		}
		catch (Exception ex) when (ex is ArgumentException || ex is NotSupportedException || ex is PathTooLongException)
		{
			// Paths that GetFullPath rejects are compared exactly as given, still ignoring case.
			return string.Equals(left, right, StringComparison.OrdinalIgnoreCase);
		}
	}
}

/*
 * Sorts options.txt keys into the personal-option categories a user can tick. Key bindings, mouse,
 * view and accessibility keys come from fixed ordinal sets, while audio keys are recognised only
 * by the soundCategory_ prefix. IsSelected and CategoryOf both canonicalise the key first and then
 * run the same order of checks, so a key lands in at most one category. IsSelected also requires
 * that category to be ticked. ToSet lets callers pass any sequence of categories.
 */
namespace LORVARA.Core.Minecraft.Options;

public static class PersonalOptionsCategories
{
	public const string AudioPrefix = "soundCategory_";

	/// <summary>
	/// Built once when the type loads; it holds only key_key.* names for the listed vanilla actions
	/// plus hotbar slots 1 to 9.
	/// </summary>
	public static IReadOnlySet<string> BasicKeys { get; } = _CreateBasicKeys();

	public static IReadOnlySet<string> MouseKeys { get; } = new HashSet<string>(
		["mouseSensitivity", "invertYMouse", "mouseWheelSensitivity", "discrete_mouse_scroll",
			"rawMouseInput", "touchscreen", "toggleSprint", "toggleCrouch"],
		StringComparer.Ordinal);

	public static IReadOnlySet<string> ViewKeys { get; } = new HashSet<string>(
		["fov", "fovEffectScale", "screenEffectScale", "bobView"],
		StringComparer.Ordinal);

	public static IReadOnlySet<string> AccessibilityKeys { get; } = new HashSet<string>(
		["showSubtitles", "autoJump", "highContrast", "darknessEffectScale", "hideLightningFlashes",
			"notificationDisplayTime"],
		StringComparer.Ordinal);

	public static bool IsVanillaBinding(string key) =>
		BasicKeys.Contains(PersonalOptionsRules.CanonicalKey(key));

	/// <summary>
	/// Unlike IsVanillaBinding and IsSelected, these three test the key exactly as given, without
	/// calling CanonicalKey.
	/// </summary>
	public static bool IsMouseKey(string key) => MouseKeys.Contains(key);
	public static bool IsViewKey(string key) => ViewKeys.Contains(key);
	public static bool IsAccessibilityKey(string key) => AccessibilityKeys.Contains(key);
	public static bool IsAudioKey(string key) => key.StartsWith(AudioPrefix, StringComparison.Ordinal);

	/// <summary>
	/// Audio, or any other value, yields a new empty set because audio keys have no fixed list and
	/// are matched only by prefix.
	/// </summary>
	public static IReadOnlySet<string> KeysOf(PersonalOptionsCategory category) => category switch
	{
		PersonalOptionsCategory.Keys => BasicKeys,
		PersonalOptionsCategory.Mouse => MouseKeys,
		PersonalOptionsCategory.View => ViewKeys,
		PersonalOptionsCategory.Accessibility => AccessibilityKeys,
		_ => new HashSet<string>(StringComparer.Ordinal),
	};

	/// <summary>
	/// 判断一个 options.txt 键属于哪一类且该类当前被勾选。
	/// 这是把键归入类别的唯一判据；`soundCategory_` 按前缀判断，而不是逐个枚举音频键名。
	/// 返回 <see langword="false" /> 表示该键不属于任何受支持的类别或其类别未被勾选。
	/// </summary>
	public static bool IsSelected(string key, IReadOnlySet<PersonalOptionsCategory> categories)
	{
		ArgumentNullException.ThrowIfNull(categories);
		if (categories.Count == 0) return false;
		var canonical = PersonalOptionsRules.CanonicalKey(key);
		// Every key_ key is decided here and never falls through: key_key.hotbar.3 is selected
		// when Keys is ticked, but a key_ binding outside BasicKeys returns false whatever is
		// ticked.
		if (canonical.StartsWith("key_", StringComparison.Ordinal))
			return categories.Contains(PersonalOptionsCategory.Keys) && BasicKeys.Contains(canonical);
		if (MouseKeys.Contains(canonical))
			return categories.Contains(PersonalOptionsCategory.Mouse);
		if (ViewKeys.Contains(canonical))
			return categories.Contains(PersonalOptionsCategory.View);
		if (AccessibilityKeys.Contains(canonical))
			return categories.Contains(PersonalOptionsCategory.Accessibility);
		// Whatever matched no fixed set is audio only by prefix, so a key like soundCategory_music
		// is selected only when Audio is ticked, and anything else is false.
		return IsAudioKey(canonical) && categories.Contains(PersonalOptionsCategory.Audio);
	}

	public static bool IsSelected(string key, IEnumerable<PersonalOptionsCategory> categories)
	{
		ArgumentNullException.ThrowIfNull(categories);
		return IsSelected(key, ToSet(categories));
	}

	/// <summary>把类别序列物化为 <see cref="HashSet{T}" />；已是集合时原样返回。</summary>
	public static IReadOnlySet<PersonalOptionsCategory> ToSet(IEnumerable<PersonalOptionsCategory> categories)
	{
		ArgumentNullException.ThrowIfNull(categories);
		// No copy is made when the argument already implements IReadOnlySet, so the caller's set
		// is used directly; other sequences are copied and their duplicates collapse.
		return categories as IReadOnlySet<PersonalOptionsCategory> ?? new HashSet<PersonalOptionsCategory>(categories);
	}

	public static PersonalOptionsCategory? CategoryOf(string key)
	{
		var canonical = PersonalOptionsRules.CanonicalKey(key);
		if (canonical.StartsWith("key_", StringComparison.Ordinal))
			return BasicKeys.Contains(canonical) ? PersonalOptionsCategory.Keys : null;
		if (MouseKeys.Contains(canonical)) return PersonalOptionsCategory.Mouse;
		if (ViewKeys.Contains(canonical)) return PersonalOptionsCategory.View;
		if (AccessibilityKeys.Contains(canonical)) return PersonalOptionsCategory.Accessibility;
		return IsAudioKey(canonical) ? PersonalOptionsCategory.Audio : null;
	}

	private static HashSet<string> _CreateBasicKeys()
	{
		var result = new HashSet<string>(StringComparer.Ordinal);
		foreach (var name in new[]
		{
			"attack", "use", "pickItem", "forward", "back", "left", "right", "jump", "sneak", "sprint", "drop",
			"inventory", "chat", "playerlist", "command", "screenshot", "togglePerspective", "smoothCamera",
			"fullscreen", "spectatorOutlines", "advancements", "swapOffhand", "saveToolbarActivator",
			"loadToolbarActivator",
		})
			result.Add("key_key." + name);
		// Hotbar bindings are numbered, so they are generated as key_key.hotbar.1 through
		// key_key.hotbar.9 instead of being listed.
		for (var index = 1; index <= 9; index++)
			result.Add("key_key.hotbar." + index);
		return result;
	}
}

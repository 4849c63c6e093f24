// Stand-in for MeloongCore.Settings (the maker's library, not served).
// Reads and writes LORVARA.Core's ConfigService, the one settings store; the keys are declared in Core's App/Config.
using LORVARA.Core.App.Configuration;

namespace MeloongCore;

public static class Settings
{
    /// <summary>读取设置。<paramref name="scope"/> 在这一版里没有作用。</summary>
    public static object? Get(string key, object? scope = null)
        => ConfigService.TryGetConfigItemNoType(key, out var item)
            ? item.GetValueNoType()
            : throw new KeyNotFoundException($"未声明的设置项：{key}");

    public static T Get<T>(string key, object? scope = null)
    {
        var value = Get(key, scope);
        if (value is T typed)
            return typed;
        if (typeof(T).IsEnum)
            return (T)Enum.ToObject(typeof(T), value!);
        return (T)Convert.ChangeType(value, typeof(T), global::System.Globalization.CultureInfo.InvariantCulture)!;
    }

    public static void Set(string key, object? value, object? scope = null)
    {
        if (!ConfigService.TrySetValue(key, value))
            throw new KeyNotFoundException($"未声明的设置项：{key}");
    }
}

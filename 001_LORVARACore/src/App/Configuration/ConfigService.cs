/*
 * Declares config keys with attributes and stores their values in one JSON file. When
 * ConfigService first loads, it scans every loadable type for ConfigItem attributes on public
 * static properties and builds a case-insensitive key table. Reads parse the file into a cached
 * JsonObject once, then deserialize the requested key to its declared type, falling back to the
 * default. Writes convert the value, update the cache and rewrite the whole file under one lock.
 */
using System.ComponentModel;
using System.Reflection;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace LORVARA.Core.App.Configuration;

/// <summary>
/// 声明一个配置项：键名、类型与默认值。写在 <see cref="Config"/> 命名空间里各个类的属性上。
/// </summary>
[AttributeUsage(AttributeTargets.Property)]
public sealed class ConfigItemAttribute<T>(string key, T defaultValue) : Attribute, IConfigItemDeclaration
{
    public string Key => key;

    public Type Type => typeof(T);

    public object? DefaultValue => defaultValue;
}

/// <summary>
/// Non-generic, so discovery can find attributes of any T through OfType.
/// </summary>
internal interface IConfigItemDeclaration
{
    string Key { get; }
    Type Type { get; }
    object? DefaultValue { get; }
}

/// <summary>配置值的来源。</summary>
public enum ConfigSource
{
    /// <summary>没有写过，用的是声明的默认值。</summary>
    Default,

    /// <summary>来自配置文件。</summary>
    File,
}

/// <summary>一个已声明的配置项。</summary>
public sealed class ConfigItem
{
    internal ConfigItem(string key, Type type, object? defaultValue)
    {
        Key = key;
        Type = type;
        DefaultValue = defaultValue;
    }

    public string Key { get; }

    public Type Type { get; }

    public object? DefaultValue { get; }

    /// <summary>
    /// Reports File whenever the key is in the JSON, even when its value fails to deserialize and
    /// Read returns the default.
    /// </summary>
    public ConfigSource Source => ConfigService.IsStored(Key) ? ConfigSource.File : ConfigSource.Default;

    public object? GetValueNoType() => ConfigService.Read(this);
}

/// <summary>
/// 启动器唯一的设置存储：程序目录下 LORVARA/Config.json。
/// 每个键都由 <see cref="ConfigItemAttribute{T}"/> 声明一次；没写过的键读出默认值，写入立刻落盘。
/// </summary>
public static class ConfigService
{
    /// <summary>
    /// Guards the cached object and the file, so a write and its save are never interleaved with
    /// another read or write.
    /// </summary>
    private static readonly object _lock = new();
    /// <summary>
    /// Discovery runs during static initialization. Add throws on a key declared twice, even when
    /// the two differ only in case, and that makes every later use of ConfigService fail.
    /// </summary>
    private static readonly Dictionary<string, ConfigItem> _items = _Discover();
    /// <summary>
    /// Null until the first load and again after Reload.
    /// </summary>
    private static JsonObject? _values;

    internal static string FilePath => Path.Combine(Basics.ExecutableDirectory, "LORVARA", "Config.json");

    /// <summary>全部已声明的键。</summary>
    public static IReadOnlyCollection<string> KeySet => _items.Keys;

    public static bool TryGetConfigItemNoType(string key, out ConfigItem item) =>
        _items.TryGetValue(key, out item!);

    /// <summary>
    /// An undeclared key throws KeyNotFoundException. A T that differs from the declared type
    /// throws InvalidCastException; for example, Get&lt;long&gt; on an int key fails because a
    /// boxed int cannot unbox to long.
    /// </summary>
    public static T Get<T>(string key) => (T)Read(_items[key])!;

    /// <summary>
    /// The false result for an undeclared key is dropped, so such a Set does nothing.
    /// </summary>
    public static void Set<T>(string key, T value) => TrySetValue(key, value);

    /// <summary>
    /// 写入一个值。类型不符时先转换（字符串按配置项的类型解析）；键不存在返回 false，转换失败抛出异常。
    /// </summary>
    public static bool TrySetValue(string key, object? value)
    {
        if (!_items.TryGetValue(key, out var item))
            return false;
        // Conversion runs before the lock, so a value that cannot be converted throws and nothing
        // is written.
        var converted = _Convert(value, item.Type);
        lock (_lock)
        {
            var values = _Load();
            // Stored under the declared key, so a key given in another case still reaches its reads.
            values[item.Key] = JsonSerializer.SerializeToNode(converted, item.Type);
            // Every write saves the whole object, not just the changed key.
            _Save(values);
        }
        return true;
    }

    internal static bool IsStored(string key)
    {
        lock (_lock)
            return _Load().ContainsKey(key);
    }

    internal static object? Read(ConfigItem item)
    {
        lock (_lock)
        {
            // A missing key and an explicit JSON null both give the declared default.
            if (!_Load().TryGetPropertyValue(item.Key, out var node) || node is null)
                return item.DefaultValue;
            try
            {
                return node.Deserialize(item.Type);
            }
            catch (JsonException)
            {
                // 文件里的值与声明的类型对不上时按默认值处理。
                return item.DefaultValue;
            }
        }
    }

    /// <summary>丢掉内存里的值，下次读取时重新读文件。</summary>
    internal static void Reload()
    {
        // All writes are already saved, so dropping the cache loses nothing; the next read parses
        // the file again.
        lock (_lock)
            _values = null;
    }

    /// <summary>
    /// Examples: null for an int key gives 0. The string " 42 " is trimmed and parsed invariantly
    /// to 42. A long 5 for an int key goes through Convert.ChangeType. An int for an enum goes
    /// through Enum.ToObject.
    /// </summary>
    private static object? _Convert(object? value, Type type)
    {
        if (value is null)
            return type.IsValueType ? Activator.CreateInstance(type) : null;
        if (type.IsInstanceOfType(value))
            return value;
        if (value is string text)
            return TypeDescriptor.GetConverter(type).ConvertFromInvariantString(text.Trim());
        if (type.IsEnum)
            return Enum.ToObject(type, value);
        return Convert.ChangeType(value, type, global::System.Globalization.CultureInfo.InvariantCulture);
    }

    private static JsonObject _Load()
    {
        if (_values != null)
            return _values;
        try
        {
            // A file whose root is not a JSON object also yields null here and ends up as an empty
            // object.
            _values = File.Exists(FilePath) ? JsonNode.Parse(File.ReadAllText(FilePath)) as JsonObject : null;
        }
        catch (Exception ex) when (ex is IOException or JsonException)
        {
            // After a failed read, the next successful Set saves this empty object plus the new
            // key over the unreadable file.
            Logging.LogWrapper.Warn(ex, "Config", "读取配置文件失败，使用默认配置");
        }
        return _values ??= new JsonObject();
    }

    private static void _Save(JsonObject values)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
        var temp = FilePath + ".tmp";
        // Writing to a .tmp file and then moving it over Config.json means readers never see a
        // half-written file.
        File.WriteAllText(temp, values.ToJsonString(new JsonSerializerOptions { WriteIndented = true }));
        File.Move(temp, FilePath, true);
    }

    private static Dictionary<string, ConfigItem> _Discover()
    {
        var items = new Dictionary<string, ConfigItem>(StringComparer.OrdinalIgnoreCase);
        foreach (var type in Basics.LoadableTypes())
        foreach (var property in type.GetProperties(BindingFlags.Public | BindingFlags.Static))
        foreach (var declaration in property.GetCustomAttributes().OfType<IConfigItemDeclaration>())
            items.Add(declaration.Key, new ConfigItem(declaration.Key, declaration.Type, declaration.DefaultValue));
        return items;
    }
}

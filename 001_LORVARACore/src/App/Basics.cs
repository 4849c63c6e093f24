using System.Reflection;

namespace LORVARA.Core.App;

/// <summary>
/// 启动器的基本信息。版本号只写在 LORVARA.Core.csproj 的 Version 里，这里从程序集读出。
/// </summary>
public static class Basics
{
    private static readonly Version _version = typeof(Basics).Assembly.GetName().Version ?? new Version(0, 0, 0);

    /// <summary>版本名，如 1.0.0。</summary>
    public static string VersionName { get; } =
        (typeof(Basics).Assembly.GetCustomAttribute<AssemblyInformationalVersionAttribute>()?.InformationalVersion
         ?? _version.ToString(3)).Split('+')[0];

    /// <summary>版本号，1.2.3 为 10203。</summary>
    public static int VersionCode { get; } = _version.Major * 10000 + _version.Minor * 100 + _version.Build;

#if DEBUG
    public const string VersionBranch = "Debug";
#else
    public const string VersionBranch = "Release";
#endif

    /// <summary>启动器可执行文件的完整路径。</summary>
    public static string ExecutablePath { get; } = Environment.ProcessPath ?? "";

    /// <summary>启动器所在目录，以分隔符结尾。</summary>
    public static string ExecutableDirectory { get; } = AppContext.BaseDirectory;

    /// <summary>本程序集里能加载的类型；没有 WPF 的环境下跳过依赖 WPF 的类型。</summary>
    internal static IEnumerable<Type> LoadableTypes()
    {
        try
        {
            return typeof(Basics).Assembly.GetTypes();
        }
        catch (ReflectionTypeLoadException ex)
        {
            return ex.Types.OfType<Type>();
        }
    }
}

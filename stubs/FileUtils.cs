// Stand-in for MeloongCore.FileUtils and MeloongCore.Paths (the maker's library, not served).
namespace MeloongCore;

public static class FileUtils
{
    public static bool Exists(string path) => File.Exists(path);

    /// <summary>读取文件的全部字节；文件不存在或读取失败时返回 <paramref name="fallback"/>。</summary>
    public static byte[]? ReadAsBytes(string path, byte[]? fallback)
    {
        try
        {
            return File.Exists(path) ? File.ReadAllBytes(path) : fallback;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            LORVARA.Core.Logging.LogWrapper.Warn(ex, "App", $"读取文件失败：{path}");
            return fallback;
        }
    }

    /// <summary>写入文件，所在文件夹不存在时先创建。</summary>
    public static void Write(string path, byte[] bytes)
    {
        var folder = Path.GetDirectoryName(Path.GetFullPath(path));
        if (!string.IsNullOrEmpty(folder))
            Directory.CreateDirectory(folder);
        File.WriteAllBytes(path, bytes);
    }
}

public static class Paths
{
    /// <summary>当前用户的数据文件夹，以分隔符结尾。</summary>
    public static string AppDataThenName { get; } =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LORVARA") + Path.DirectorySeparatorChar;
}

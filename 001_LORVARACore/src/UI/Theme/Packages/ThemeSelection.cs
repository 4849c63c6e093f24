/*
 * Persists the theme package selection as JSON in the parent directory of the themes folder. Read
 * returns an empty selection when no file exists, and Write replaces the file by moving a fully
 * written temporary file over it.
 */
namespace LORVARA.Core.UI.Theme.Packages;

using System.IO;
using System.Text.Json;

/// <summary>
/// Durable theme package selection.
/// </summary>
public sealed record ThemeSelection(string? Id = null, string? ContentHash = null, string? ForcedConsent = null, bool Pending = false);

public sealed class ThemeSelectionStore(string themesDirectory)
{
    private string StatePath => Path.Combine(Path.GetDirectoryName(Path.GetFullPath(themesDirectory))!, "theme-selection.json");

    public ThemeSelection Read()
    {
        if (!File.Exists(StatePath)) return new ThemeSelection();
        // Files above 64 KiB throw before any bytes are read.
        if (new FileInfo(StatePath).Length > 64 * 1024) throw new InvalidDataException("Invalid theme selection size.");
        // A JSON null literal deserializes to null and is rejected here.
        return JsonSerializer.Deserialize<ThemeSelection>(File.ReadAllBytes(StatePath), ThemeApi.JsonOptions)
               ?? throw new InvalidDataException("Invalid theme selection.");
    }

    public void Write(ThemeSelection value)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(StatePath)!);
        var temp = StatePath + "." + Guid.NewGuid().ToString("N") + ".tmp";
        try
        {
            using (var stream = new FileStream(temp, FileMode.CreateNew, FileAccess.Write, FileShare.None))
            {
                JsonSerializer.Serialize(stream, value, ThemeApi.JsonOptions);
                // Flushing through to disk before the move means the renamed file holds the
                // complete JSON.
                stream.Flush(true);
            }
            File.Move(temp, StatePath, true);
        }
        finally
        {
            // The temporary file is still present here only if serializing or the move failed.
            if (File.Exists(temp)) File.Delete(temp);
        }
    }
}

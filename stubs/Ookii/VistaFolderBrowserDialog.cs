// Stand-in for Ookii.Dialogs.Wpf.VistaFolderBrowserDialog (the package is not served).
// Wraps WPF's Microsoft.Win32.OpenFolderDialog.
using Microsoft.Win32;

namespace Ookii.Dialogs.Wpf;

public sealed class VistaFolderBrowserDialog
{
    public string SelectedPath { get; private set; } = "";

    public bool? ShowDialog()
    {
        var dialog = new OpenFolderDialog();
        var result = dialog.ShowDialog();
        if (result == true)
            SelectedPath = dialog.FolderName;
        return result;
    }
}

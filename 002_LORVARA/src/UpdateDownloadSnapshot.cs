/*
 * Holds the channel, architecture, version name, SHA-256 and download URL captured when an update
 * was resolved. It builds a two-step download loader chain from them, but only when the caller's
 * channel, architecture and version still match what was captured.
 */
using System;
using LORVARA.Core.App.Localization;
using LORVARA.Network;
using LORVARA.Network.Loaders;
using System.Collections.Generic;

namespace LORVARA;

public sealed class UpdateDownloadSnapshot
{
    public UpdateChannel Channel { get; }
    public UpdateArch Arch { get; }
    public string VersionName { get; }
    public string Sha256 { get; }
    public string DownloadUrl { get; }

    internal UpdateDownloadSnapshot(UpdateChannel channel, UpdateArch arch, string versionName, string sha256, string downloadUrl)
    {
        Channel = channel;
        Arch = arch;
        VersionName = versionName;
        Sha256 = sha256;
        DownloadUrl = downloadUrl;
    }

    internal List<ModLoader.LoaderBase> CreateLoaders(UpdateChannel channel, UpdateArch arch, string output, VersionDataModel version)
    {
        // Any mismatch throws instead of building loaders, so this snapshot's URL is only used
        // with the version name and hash it was captured alongside.
        if (channel != Channel || arch != Arch || version.VersionName != VersionName || version.Sha256 != Sha256)
        {
            throw new InvalidOperationException("更新下载快照与所选版本、校验值或架构不一致。");
        }

        // The first task only emits one DownloadFile, pointing the stored URL at the given output
        // path; the download step itself is built with an empty list.
        return
        [
            new ModLoader.LoaderTask<int, List<DownloadFile>>(Lang.Text("Update.Task.GetDownloadInfo"), load =>
            {
                load.output =
                [
                    new DownloadFile([DownloadUrl], output)
                ];
            }),
            new LoaderDownload(Lang.Text("Update.Task.DownloadUpdateFile"), new List<DownloadFile>())
        ];
    }
}

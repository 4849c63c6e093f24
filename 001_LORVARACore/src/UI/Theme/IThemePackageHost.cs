using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using LORVARA.Core.UI.Theme.Packages;

namespace LORVARA.Core.UI.Theme;

/// <summary>
/// 主题包服务的宿主。
/// 状态通知、界面与文件对话框归宿主，Core 只描述数据。
/// </summary>
public interface IThemePackageHost
{
    /// <summary>用户放包的目录。</summary>
    string Directory { get; }

    /// <summary>此刻应用着的主题，预览中是试用的那一份。</summary>
    ThemeManifest ActiveTheme { get; }

    /// <summary>当前是否处于预览状态。</summary>
    bool IsPreviewing { get; }

    /// <summary>状态变了。</summary>
    event EventHandler Changed;

    /// <summary>已安装的主题列表。</summary>
    Task<IReadOnlyList<ThemeCatalogItem>> GetInstalledAsync(CancellationToken token = default);

    /// <summary>把文件夹或压缩包导入进目录，返回是否成功。</summary>
    Task<bool> InstallAsync(string source, CancellationToken token = default);

    /// <summary>
    /// 预览指定主题。返回 <see langword="false"/> 表示这份主题无法预览。
    /// </summary>
    Task<bool> PreviewAsync(string id, CancellationToken token = default);

    /// <summary>结束预览，应用回到选定的那一份。</summary>
    void RestoreBuiltIn();
}

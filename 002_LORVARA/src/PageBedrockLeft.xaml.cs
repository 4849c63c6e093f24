/*
 * Drives the left panel of the Bedrock page. It shows which Xbox or Microsoft account the current
 * Windows user is signed in with, shows install status taken from ModMain.frmBedrockRight, and
 * offers shortcuts to the Xbox app and several Bedrock folders. Account data comes from
 * HKEY_CURRENT_USER registry keys tried in a fixed order, and it is re-read on load, on a manual
 * refresh and whenever the host window is activated. The switch-account button opens the Xbox app
 * and starts a background poll that compares account signatures with the one taken before launch.
 * The single _signInWatch token source decides which poll may still update the UI.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Win32;
using LORVARA.Core.App.Localization;

namespace LORVARA;

public partial class PageBedrockLeft {
    /// <summary>
    /// Poll period for the sign-in watch. With the five-minute timeout below, one watch reads the
    /// registry roughly 150 times (300 s / 2 s).
    /// </summary>
    private static readonly TimeSpan SignInWatchInterval = TimeSpan.FromSeconds(2);
    /// <summary>
    /// Upper bound for one watch; when it is reached, the panel falls back to the ordinary account
    /// hints.
    /// </summary>
    private static readonly TimeSpan SignInWatchTimeout = TimeSpan.FromMinutes(5);
    /// <summary>
    /// Probed in this order by FindBedrockDataDir, and the first family folder whose LocalState
    /// exists is used.
    /// </summary>
    private static readonly string[] BedrockPackageFamilies = ["Microsoft.MinecraftUWP_8wekyb3d8bbwe", "Microsoft.Minecraft_8wekyb3d8bbwe"];
    /// <summary>
    /// Only the application-id part of the AUMID is read from the registry; this fixed family name
    /// is always the part before the '!'.
    /// </summary>
    private const string XboxAppFamilyName = "Microsoft.GamingApp_8wekyb3d8bbwe";
    /// <summary>
    /// Compared case-insensitively with package subkey names, so any installed version of the
    /// package matches.
    /// </summary>
    private const string XboxAppPackagePrefix = "Microsoft.GamingApp_";
    private const string XboxAppApplicationId = "Microsoft.Xbox.App";
    /// <summary>
    /// Per-user package repository: each subkey is a full package name, and its own subkeys are
    /// application ids.
    /// </summary>
    private const string PackageRepositoryKey = @"Software\Classes\Local Settings\Software\Microsoft\Windows\CurrentVersion\AppModel\Repository\Packages";
    /// <summary>
    /// Store deep link tried first by PromptInstallXboxApp; the web page below is used only if
    /// launching this throws.
    /// </summary>
    private const string XboxAppStoreUri = "ms-windows-store://pdp/?ProductId=9MV0B5HZVK9Z";
    private const string XboxAppStoreWebsite = "https://apps.microsoft.com/detail/9MV0B5HZVK9Z";
    // Xbox/Xbox Live 玩家账号。
    private static readonly string[] XboxAccountRoots = [
        @"Software\Microsoft\XboxLive",
        @"Software\Microsoft\Xbox"
    ];
    /// <summary>
    /// One registry hit. Source is the key path it came from, and all four fields go into
    /// AccountSignature, so a change in any of them counts as an account change.
    /// </summary>
    private sealed record XboxAccountInfo(string? Gamertag, string? Mail, string? Xuid, string Source);
    /// <summary>
    /// Set on the first Loaded event so the one-time right-panel refresh is not repeated when WPF
    /// raises Loaded again after the page is re-attached.
    /// </summary>
    private bool isLoad;
    /// <summary>
    /// Install path that a click on LabDetail copies; null when there is nothing to copy.
    /// </summary>
    private string? _detailCopyPath;
    /// <summary>
    /// Token source of the running sign-in watch, or null. Each watch keeps its own instance and
    /// compares it with this field before touching the UI, so a cancelled or replaced watch cannot
    /// overwrite newer state.
    /// </summary>
    private CancellationTokenSource? _signInWatch;
    /// <summary>
    /// Kept so that Unloaded unsubscribes from the same window instance that was subscribed.
    /// </summary>
    private Window? _hostWindow;

    public PageBedrockLeft() {
        InitializeComponent();
        Loaded += PageBedrockLeft_Loaded;
        Unloaded += PageBedrockLeft_Unloaded;
    }

    /// <summary>
    /// Account and status are refreshed on every load before the window is attached. On the first
    /// load, the right panel also refreshes, and status is read a second time because RefreshStatus
    /// takes its install facts from that panel.
    /// </summary>
    private void PageBedrockLeft_Loaded(object sender, RoutedEventArgs e) {
        RefreshAccount();
        RefreshStatus();
        AttachHostWindow();
        if (isLoad) return;
        isLoad = true;
        ModMain.frmBedrockRight?.RefreshPage();
        RefreshStatus();
    }

    /// <summary>
    /// Stops any watch and detaches from the window, so a page that is not shown does not react to
    /// activation. The next load subscribes again through AttachHostWindow.
    /// </summary>
    private void PageBedrockLeft_Unloaded(object sender, RoutedEventArgs e) {
        CancelSignInWatch();
        if (_hostWindow is null) return;
        _hostWindow.Activated -= HostWindow_Activated;
        _hostWindow = null;
    }

    /// <summary>
    /// Coming back to the window, for example after signing in inside the Xbox app, re-reads the
    /// account at once. RefreshAccount resets the button and hint, so the waiting texts are
    /// restored afterwards while a watch is still active.
    /// </summary>
    private void HostWindow_Activated(object? sender, EventArgs e) {
        RefreshAccount();
        RefreshStatus();
        if (_signInWatch is null) return;
        BtnSwitchAccount.Text = Lang.Text("Bedrock.Account.Waiting");
        LabAccountHint.Text = Lang.Text("Bedrock.Account.WaitingSignIn");
    }

    /// <summary>
    /// The null check keeps repeated loads from subscribing twice. GetWindow returns null when the
    /// page is not in a window yet; nothing is attached then, and a later load tries again.
    /// </summary>
    private void AttachHostWindow() {
        if (_hostWindow is not null) return;
        _hostWindow = Window.GetWindow(this);
        if (_hostWindow is not null) _hostWindow.Activated += HostWindow_Activated;
    }

    /// <summary>
    /// Forwards the click to the right panel and does nothing when that panel does not exist.
    /// </summary>
    private void BtnLaunch_Click(object sender, MouseButtonEventArgs e) {
        ModMain.frmBedrockRight?.BtnLaunch_Click(sender, e);
    }

    /// <summary>
    /// Chooses one of four displays. With no Xbox hit, it shows the IdentityCRL Microsoft account
    /// if there is one, or else a not-signed-in state whose hint depends on whether the Xbox app is
    /// registered. An Xbox hit with only an id gets a generic display, and otherwise the gamertag
    /// or mail is shown as the name.
    /// </summary>
    private void RefreshAccount() {
        var account = DetectXboxAccount();
        if (account is null) {
            var microsoftAccount = DetectMicrosoftAccount();
            if (microsoftAccount is not null) {
                LabAvatar.Text = GetAvatarText(microsoftAccount);
                LabGamertag.Text = Lang.Text("Bedrock.Account.MsaOnly");
                LabAccountMail.Text = microsoftAccount;
                BtnSwitchAccount.Text = Lang.Text("Bedrock.Account.SignIn");
                LabAccountHint.Text = Lang.Text("Bedrock.Account.MsaOnlyHint", microsoftAccount);
            } else {
                LabAvatar.Text = "?";
                LabGamertag.Text = Lang.Text("Bedrock.Account.NotLoggedIn");
                LabAccountMail.Text = Lang.Text("Bedrock.Account.SignInHint");
                BtnSwitchAccount.Text = Lang.Text("Bedrock.Account.SignIn");
                LabAccountHint.Text = GetInstalledXboxAppAumid() is null
                    ? Lang.Text("Bedrock.Account.XboxNotInstalledHint")
                    : Lang.Text("Bedrock.Account.Hint");
            }
            return;
        }

        var displayName = account.Gamertag ?? account.Mail;
        // Reached when the hit carried only an id value, so at most the XUID can be shown.
        if (displayName is null) {
            LabAvatar.Text = "X";
            LabGamertag.Text = Lang.Text("Bedrock.Account.XboxOnly");
            LabAccountMail.Text = account.Xuid is null
                ? Lang.Text("Bedrock.Account.MicrosoftAccount")
                : $"XUID {account.Xuid}";
            BtnSwitchAccount.Text = Lang.Text("Bedrock.Account.Switch");
            LabAccountHint.Text = Lang.Text("Bedrock.Account.XboxOnlyHint");
            return;
        }

        LabAvatar.Text = GetAvatarText(displayName);
        LabGamertag.Text = displayName;
        LabAccountMail.Text = string.IsNullOrWhiteSpace(account.Mail)
            ? Lang.Text("Bedrock.Account.MicrosoftAccount")
            : account.Mail;
        BtnSwitchAccount.Text = Lang.Text("Bedrock.Account.Switch");
        LabAccountHint.Text = Lang.Text("Bedrock.Account.SwitchHint");
    }

    /// <summary>
    /// Walks the keys from GetXboxAccountKeyPaths and returns the first that holds a name, a mail
    /// or any id value; later keys are not read. The watch passes writeLog false because it calls
    /// this every poll interval.
    /// </summary>
    private static XboxAccountInfo? DetectXboxAccount(bool writeLog = true) {
        // 所有已知的 Xbox 注册表位置。
        var keyPaths = GetXboxAccountKeyPaths(writeLog);
        foreach (var keyPath in keyPaths) {
            try {
                using var key = Registry.CurrentUser.OpenSubKey(keyPath);
                if (key is null) continue;
                if (writeLog) ModBase.Log($"[Bedrock] 账号检测：注册表 {keyPath} 的值 = " +
                    string.Join(", ", key.GetValueNames()), ModBase.LogLevel.Debug);
                // 游戏内名字，Gamertag 优先。
                var gamertag = FirstNonEmpty(
                    ReadRegistryValue(key, "ModernGamertag"),
                    ReadRegistryValue(key, "UniqueModernGamertag"),
                    ReadRegistryValue(key, "Gamertag"),
                    ReadRegistryValue(key, "DisplayName"),
                    ReadRegistryValue(key, "PlayerName"));
                // The suffix is added only when a name was found and lacks '#'. For example,
                // "Steve" with suffix "1234" becomes "Steve#1234", while "Steve#1234" stays
                // unchanged.
                var suffix = ReadRegistryValue(key, "ModernGamertagSuffix");
                if (gamertag is not null && suffix is not null && !gamertag.Contains('#'))
                    gamertag += $"#{suffix}";
                // Microsoft 账号邮箱。
                var mail = FirstNonEmpty(
                    ReadRegistryValue(key, "UserName"),
                    ReadRegistryValue(key, "Email"),
                    ReadRegistryValue(key, "EmailAddress"),
                    ReadRegistryValue(key, "AccountName"));
                var xuid = FirstNonEmpty(
                    ReadRegistryValue(key, "Xuid"),
                    ReadRegistryValue(key, "UserXUID"),
                    ReadRegistryValue(key, "XboxUserId"));
                // AccountId and UserId only prove that an account exists and are not stored, so a
                // hit found through them alone has a null Xuid.
                var hasId = xuid is not null ||
                    ReadRegistryValue(key, "AccountId") is not null ||
                    ReadRegistryValue(key, "UserId") is not null;
                if (gamertag is null && mail is null && !hasId) continue;
                if (writeLog) ModBase.Log($"[Bedrock] 账号检测：命中注册表 {keyPath}");
                return new XboxAccountInfo(gamertag, mail, xuid, keyPath);
            } catch (Exception ex) {
                if (writeLog) ModBase.Log($"[Bedrock] 账号检测：读取 {keyPath} 失败：{ex.Message}", ModBase.LogLevel.Debug);
            }
        }
        if (writeLog) ModBase.Log("[Bedrock] 账号检测：所有 Xbox 注册表位置均未找到账号");
        return null;
    }

    /// <summary>
    /// Builds the search order: each root first, then its direct subkeys, with case-insensitive
    /// de-duplication. For example, roots R1 and R2, with subkeys A and B under R1, give R1, R1\A,
    /// R1\B, R2. A missing root adds only itself. A root whose enumeration throws keeps its own
    /// entry, and its subkeys are skipped.
    /// </summary>
    private static List<string> GetXboxAccountKeyPaths(bool writeLog = true) {
        List<string> keyPaths = [];
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var root in XboxAccountRoots) {
            if (seen.Add(root)) keyPaths.Add(root);
            string[] accounts;
            try {
                using var rootKey = Registry.CurrentUser.OpenSubKey(root);
                accounts = rootKey?.GetSubKeyNames() ?? [];
            } catch (Exception ex) {
                if (writeLog) ModBase.Log($"[Bedrock] 账号检测：枚举 {root} 的子键失败：{ex.Message}", ModBase.LogLevel.Debug);
                continue;
            }
            foreach (var account in accounts) {
                var path = $"{root}\\{account}";
                if (seen.Add(path)) keyPaths.Add(path);
            }
        }
        return keyPaths;
    }

    /// <summary>
    /// Only string and multi-string values are read; other value kinds such as DWORD or binary give
    /// null. Blank text counts as absent, and results are trimmed.
    /// </summary>
    private static string? ReadRegistryValue(RegistryKey key, string name) {
        return key.GetValue(name) switch {
            string value => string.IsNullOrWhiteSpace(value) ? null : value.Trim(),
            string[] values => FirstNonEmpty(values),
            _ => null
        };
    }

    /// <summary>
    /// 读取 Microsoft 账号（MSA），在没有 Xbox 账号时用于显示。
    /// </summary>
    private static string? DetectMicrosoftAccount() {
        // The subkey names are taken as account names. When there are several, the first in
        // registry enumeration order is returned, and any exception gives null.
        try {
            using var key = Registry.CurrentUser.OpenSubKey(@"Software\Microsoft\IdentityCRL\UserExtendedProperties");
            var accounts = key?.GetSubKeyNames();
            if (accounts is null || accounts.Length == 0) {
                ModBase.Log("[Bedrock] 账号检测：IdentityCRL 中没有 Microsoft 账号");
                return null;
            }
            ModBase.Log($"[Bedrock] 账号检测：使用 IdentityCRL 中的 Microsoft 账号（共 {accounts.Length} 个）");
            return accounts[0];
        } catch (Exception ex) {
            ModBase.Log($"[Bedrock] 账号检测：读取 Microsoft 账号失败：{ex.Message}", ModBase.LogLevel.Debug);
            return null;
        }
    }

    /// <summary>
    /// Returns the first argument that is not null, empty or whitespace, trimmed. Returns null when
    /// all are blank or none are passed.
    /// </summary>
    private static string? FirstNonEmpty(params string?[] values) {
        foreach (var value in values) {
            if (!string.IsNullOrWhiteSpace(value)) return value.Trim();
        }
        return null;
    }

    /// <summary>
    /// 头像文字取玩家名/邮箱的首字符。
    /// </summary>
    private static string GetAvatarText(string name) {
        // 正常英文名只取一个字符；只有代理对，例如 emoji，必须取两个 UTF-16 单元。
        return name.Length > 1 && char.IsHighSurrogate(name[0]) ? name[..2] : name[..1].ToUpperInvariant();
    }

    /// <summary>
    /// A manual refresh also drops any pending sign-in watch, so the button leaves its waiting
    /// state.
    /// </summary>
    private void RefreshAccount_Click(object sender, EventArgs e) {
        CancelSignInWatch();
        RefreshAccount();
        RefreshStatus();
    }

    /// <summary>
    /// The baseline is taken before the Xbox app opens, so the watch reacts only to later changes.
    /// With no account the baseline is the null-account signature, so any account that appears
    /// counts as a change.
    /// </summary>
    private void BtnSwitchAccount_Click(object sender, MouseButtonEventArgs e) {
        var baseline = AccountSignature(DetectXboxAccount());
        // When the app cannot be opened, no watch starts; the install hint and the install prompt
        // are shown instead.
        if (!OpenXboxApp()) {
            LabAccountHint.Text = Lang.Text("Bedrock.Account.XboxNotInstalledHint");
            PromptInstallXboxApp();
            return;
        }
        BeginSignInWatch(baseline);
    }

    /// <summary>
    /// 通过 AppsFolder 以 AUMID 打开 Xbox 应用。
    /// </summary>
    /// <returns>是否成功发起了启动调用。</returns>
    private static bool OpenXboxApp() {
        // 只接受 Microsoft.GamingApp 身份。
        var aumid = GetInstalledXboxAppAumid();
        // Returning false here makes both callers fall back to PromptInstallXboxApp.
        if (aumid is null) {
            ModBase.Log("[Bedrock] 未检测到可用的 Xbox 应用，已取消打开");
            return false;
        }
        // explorer.exe with shell:AppsFolder\family!appId starts the packaged app. True only means
        // the explorer process was started, and a Process.Start exception is logged and reported
        // as false.
        try {
            // 借助 explorer.exe 的 shell: 协议按应用标识启动应用。
            Process.Start(new ProcessStartInfo {
                FileName = "explorer.exe",
                Arguments = $"shell:AppsFolder\\{aumid}",
                UseShellExecute = true
            });
            ModBase.Log($"[Bedrock] 已打开 Xbox 应用：{aumid}");
            return true;
        } catch (Exception ex) {
            ModBase.Log($"[Bedrock] 打开 Xbox 应用失败：{ex.Message}", ModBase.LogLevel.Debug);
            return false;
        }
    }

    /// <summary>
    /// Cancels any earlier watch so only one poll runs, and stores the new token source before
    /// starting. WatchSignInAsync is not awaited; its own catch blocks absorb its errors.
    /// </summary>
    private void BeginSignInWatch(string baseline) {
        CancelSignInWatch();
        var cts = new CancellationTokenSource();
        _signInWatch = cts;
        BtnSwitchAccount.Text = Lang.Text("Bedrock.Account.Waiting");
        LabAccountHint.Text = Lang.Text("Bedrock.Account.WaitingSignIn");
        ModBase.Log("[Bedrock] 已打开 Xbox 应用，开始等待账号变化");
        _ = WatchSignInAsync(baseline, cts);
    }

    /// <summary>
    /// The field is cleared before cancelling, so any callback running later sees a different
    /// instance and returns. Does nothing when no watch exists.
    /// </summary>
    private void CancelSignInWatch() {
        var cts = _signInWatch;
        if (cts is null) return;
        _signInWatch = null;
        cts.Cancel();
    }

    /// <summary>
    /// Each round waits one interval, then compares the current signature with the baseline. On a
    /// change or on timeout, the refresh is passed to ModBase.RunInUi, and the callback first
    /// checks that this watch is still current, since the user may have refreshed or started
    /// another watch in the meantime.
    /// </summary>
    private async Task WatchSignInAsync(string baseline, CancellationTokenSource cts) {
        var token = cts.Token;
        try {
            var stopwatch = Stopwatch.StartNew();
            while (!token.IsCancellationRequested && stopwatch.Elapsed < SignInWatchTimeout) {
                // ConfigureAwait(false) lets polling continue without returning to the captured
                // context, so every UI update below goes through ModBase.RunInUi. Cancelling the
                // token ends the delay with OperationCanceledException, which is caught below.
                await Task.Delay(SignInWatchInterval, token).ConfigureAwait(false);
                if (AccountSignature(DetectXboxAccount(false)) != baseline) {
                    ModBase.Log("[Bedrock] 检测到 Xbox 账号变化，自动刷新账号信息");
                    ModBase.RunInUi(() => {
                        if (_signInWatch != cts) return;
                        CancelSignInWatch();
                        RefreshAccount();
                        HintService.Hint(Lang.Text("Bedrock.Account.AutoRefreshed"),
                            HintType.Success, colorful: true);
                    });
                    return;
                }
            }
            // Cancellation that the loop condition noticed ends quietly, without touching the UI.
            if (token.IsCancellationRequested) return;
            ModBase.Log("[Bedrock] 等待 Xbox 登录超时，恢复普通提示");
            // Timeout: the watch clears itself, and RefreshAccount replaces the waiting texts with
            // the normal hints; no success hint is shown.
            ModBase.RunInUi(() => {
                if (_signInWatch != cts) return;
                CancelSignInWatch();
                RefreshAccount();
            });
        } catch (OperationCanceledException) {
        } catch (Exception ex) {
            ModBase.Log($"[Bedrock] 等待 Xbox 登录失败：{ex.Message}", ModBase.LogLevel.Debug);
        }
    }

    /// <summary>
    /// Joins the source and all fields with '|'. For example, Source "Software\Microsoft\XboxLive",
    /// Gamertag "Steve#1234", no mail and Xuid "42" give
    /// "Software\Microsoft\XboxLive|Steve#1234||42". A real account always yields the separators,
    /// so it never equals the null-account result.
    /// </summary>
    private static string AccountSignature(XboxAccountInfo? account) =>
        account is null ? "" : $"{account.Source}|{account.Gamertag}|{account.Mail}|{account.Xuid}";

    /// <summary>
    /// 从包注册表读取 Xbox 应用的 ApplicationId，应用标识可能带有后缀。
    /// </summary>
    private static string? GetInstalledXboxAppAumid() {
        // Returns the first package with the GamingApp prefix that has a matching application
        // subkey. An exact Microsoft.Xbox.App id is preferred over one that only starts with it,
        // and packages without either are skipped. Any registry exception ends the scan with null,
        // which callers treat as not installed.
        try {
            using var repository = Registry.CurrentUser.OpenSubKey(PackageRepositoryKey);
            if (repository is null) return null;
            foreach (var packageName in repository.GetSubKeyNames()) {
                if (!packageName.StartsWith(XboxAppPackagePrefix, StringComparison.OrdinalIgnoreCase)) {
                    continue;
                }
                using var package = repository.OpenSubKey(packageName);
                if (package is null) continue;
                var applicationIds = package.GetSubKeyNames();
                var applicationId = applicationIds.FirstOrDefault(id =>
                    string.Equals(id, XboxAppApplicationId, StringComparison.OrdinalIgnoreCase))
                    ?? applicationIds.FirstOrDefault(id =>
                        id.StartsWith(XboxAppApplicationId, StringComparison.OrdinalIgnoreCase));
                if (applicationId is null) continue;
                // The AUMID uses the fixed family name, not the scanned package name.
                var aumid = $"{XboxAppFamilyName}!{applicationId}";
                ModBase.Log($"[Bedrock] 检测到 Xbox 应用：{aumid}", ModBase.LogLevel.Debug);
                return aumid;
            }
        } catch (Exception ex) {
            ModBase.Log($"[Bedrock] 检测 Xbox 应用失败：{ex.Message}", ModBase.LogLevel.Debug);
        }
        return null;
    }

    /// <summary>
    /// Only a result of 1 goes on to open the store; any other result returns without action.
    /// </summary>
    private static void PromptInstallXboxApp() {
        var msgResult = ModMain.MyMsgBox(Lang.Text("Bedrock.Account.OpenXboxFailed"),
            Lang.Text("Bedrock.Account.OpenXboxFailedTitle"),
            Lang.Text("Bedrock.Account.InstallXbox"),
            Lang.Text("Common.Action.Cancel"));
        if (msgResult != 1) return;
        // If the store URI cannot be launched, the web page is opened through ModBase.OpenWebsite
        // instead.
        try {
            // Microsoft Store 的官方深链接。
            Process.Start(new ProcessStartInfo {
                FileName = XboxAppStoreUri,
                UseShellExecute = true
            });
            ModBase.Log("[Bedrock] 已打开 Microsoft Store 的 Xbox 应用页面");
        } catch (Exception ex) {
            ModBase.Log($"[Bedrock] 打开 Microsoft Store 失败：{ex.Message}");
            ModBase.OpenWebsite(XboxAppStoreWebsite);
        }
    }

    #region 快捷打开
    /// <summary>
    /// The property pattern also rejects a missing right panel. A false result from
    /// ModBedrockUwp.LaunchEditor turns into an error box.
    /// </summary>
    private void OpenEditor_Click(object sender, MouseButtonEventArgs e) {
        var right = ModMain.frmBedrockRight;
        if (right is not { IsBedrockInstalled: true }) {
            ModMain.MyMsgBox(Lang.Text("Bedrock.Editor.NotInstalled"), Lang.Text("Bedrock.Editor.Title"));
            return;
        }
        if (ModBedrockUwp.LaunchEditor()) return;
        ModMain.MyMsgBox(Lang.Text("Bedrock.Editor.Failed"),
            Lang.Text("Bedrock.Editor.Title"));
    }

    /// <summary>
    /// Saves resolve from the Bedrock data folder; only a missing data folder produces a message
    /// here.
    /// </summary>
    private void OpenSavesFolder_Click(object sender, MouseButtonEventArgs e) {
        var dataDir = FindBedrockDataDir();
        if (dataDir is null) {
            ModMain.MyMsgBox(Lang.Text("Bedrock.Folder.NotFound"), Lang.Text("Bedrock.Shortcuts.OpenSaves"));
            return;
        }
        // 存档在 games\com.mojang\minecraftWorlds，找不到就退回数据目录本身。
        var worlds = Path.Combine(dataDir, "games", "com.mojang", "minecraftWorlds");
        OpenFolder(Directory.Exists(worlds) ? worlds : dataDir, Lang.Text("Bedrock.Folder.Saves"));
    }

    /// <summary>
    /// Resolved from the launcher's base directory, so the result does not depend on the current
    /// working directory.
    /// </summary>
    private void OpenPackageFolder_Click(object sender, MouseButtonEventArgs e) {
        // 游戏包位于启动器根目录下的 .minecraft\bedrock\versions。
        var versions = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".minecraft", "bedrock", "versions");
        if (!Directory.Exists(versions)) {
            ModMain.MyMsgBox(Lang.Text("Bedrock.Folder.NoPackages"), Lang.Text("Bedrock.Shortcuts.OpenPackages"));
            return;
        }
        OpenFolder(versions, Lang.Text("Bedrock.Folder.Packages"));
    }

    /// <summary>
    /// Prefers the game's own screenshots folder, then Pictures\Screenshots, and shows a message
    /// only when neither exists.
    /// </summary>
    private void OpenScreenshotFolder_Click(object sender, MouseButtonEventArgs e) {
        var dataDir = FindBedrockDataDir();
        var screenshots = dataDir is null ? null : Path.Combine(dataDir, "screenshots");
        if (screenshots is not null && Directory.Exists(screenshots)) {
            OpenFolder(screenshots, Lang.Text("Bedrock.Folder.Screenshots"));
            return;
        }
        // 否则退回图片库的 Screenshots 子目录。
        var screenshotsDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), "Screenshots");
        if (Directory.Exists(screenshotsDir)) {
            OpenFolder(screenshotsDir, Lang.Text("Bedrock.Folder.Screenshots"));
            return;
        }
        ModMain.MyMsgBox(Lang.Text("Bedrock.Folder.NoScreenshots"), Lang.Text("Bedrock.Shortcuts.OpenScreenshots"));
    }

    /// <summary>
    /// Same fallback as the switch button, but no sign-in watch is started.
    /// </summary>
    private void OpenXboxApp_Click(object sender, MouseButtonEventArgs e) {
        if (OpenXboxApp()) return;
        PromptInstallXboxApp();
    }

    /// <summary>
    /// Returns the first LocalState folder found among the families, or null. Existence of the
    /// folder is the only check.
    /// </summary>
    private static string? FindBedrockDataDir() {
        var packages = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Packages");
        foreach (var family in BedrockPackageFamilies) {
            var localState = Path.Combine(packages, family, "LocalState");
            if (Directory.Exists(localState)) return localState;
        }
        return null;
    }

    /// <summary>
    /// Re-checks existence so a missing path produces a message naming it. Trailing backslashes are
    /// normalised to exactly one, so "C:\x\\" and "C:\x" both become "C:\x\".
    /// </summary>
    private static void OpenFolder(string path, string name) {
        if (!Directory.Exists(path)) {
            ModMain.MyMsgBox(Lang.Text("Bedrock.Folder.NotFoundPath", name, path),
                Lang.Text("Bedrock.Folder.OpenTitle", name));
            return;
        }
        // 在资源管理器中打开文件夹。
        ModBase.OpenExplorer(path.TrimEnd('\\') + "\\");
    }
    #endregion

    /// <summary>
    /// Public, so it can be invoked from outside the page. Reads IsBedrockInstalled,
    /// BedrockInstallPath and BedrockVersion from the right panel. A missing panel, or no
    /// installation, shows not-found everywhere, and an installed game with an empty version shows
    /// the ready text.
    /// </summary>
    public void RefreshStatus() {
        var right = ModMain.frmBedrockRight;
        if (right is null) {
            ShapeStatusDot.Fill = (Brush)FindResource("ColorBrushGray4");
            LabStatus.Text = Lang.Text("Bedrock.Status.NotFound");
            SetDetailPath(null);
            LabVersionText.Text = Lang.Text("Bedrock.Status.NotFound");
            return;
        }
        var installed = right.IsBedrockInstalled;
        ShapeStatusDot.Fill = (Brush)FindResource(installed ? "ColorBrush3" : "ColorBrushGray4");
        LabStatus.Text = installed ? Lang.Text("Bedrock.Status.Detected") : Lang.Text("Bedrock.Status.NotFound");
        SetDetailPath(installed ? right.BedrockInstallPath : null);
        LabVersionText.Text = installed
            ? string.IsNullOrEmpty(right.BedrockVersion)
                ? Lang.Text("Bedrock.Status.Ready")
                : Lang.Text("Bedrock.Status.Version", right.BedrockVersion)
            : Lang.Text("Bedrock.Status.NotFound");
    }

    /// <summary>
    /// 有安装路径时，LabDetail 显示复制提示，单击复制到剪贴板。
    /// 否则显示「可下载」，点击无动作。
    /// </summary>
    private void SetDetailPath(string? path) {
        // An empty path is stored as null, so one null check sets the text, tooltip and hand
        // cursor, and makes LabDetail_Click ignore clicks.
        _detailCopyPath = string.IsNullOrEmpty(path) ? null : path;
        LabDetail.Text = _detailCopyPath is null
            ? Lang.Text("Bedrock.Status.AvailableToDownload")
            : Lang.Text("Bedrock.Status.CopyPathHint");
        LabDetail.ToolTip = _detailCopyPath;
        LabDetail.Cursor = _detailCopyPath is null ? null : Cursors.Hand;
    }

    /// <summary>
    /// Clipboard.SetText throws when the clipboard cannot be opened, for example while another
    /// process holds it. The failure is logged and shown as an error hint instead of propagating.
    /// </summary>
    private void LabDetail_Click(object sender, MouseButtonEventArgs e) {
        if (string.IsNullOrEmpty(_detailCopyPath)) return;
        try {
            Clipboard.SetText(_detailCopyPath);
            HintService.Hint(Lang.Text("Bedrock.Status.PathCopied"), HintType.Success, colorful: true);
        } catch (Exception ex) {
            ModBase.Log(ex, "[Bedrock] 复制安装路径失败", ModBase.LogLevel.Debug);
            HintService.Hint(Lang.Text("Bedrock.Status.PathCopyFailed"), HintType.Error, colorful: true);
        }
    }
}

' Finds the installed Minecraft for Windows package and launches it. BedrockLaunch checks
' BedrockGetInfo, which scans the current user's AppModel package registry, and stops with a
' message box if no package is found. It then tries COM activation through
' IApplicationActivationManager and falls back to a hidden cmd "start" of the shell AppsFolder
' target. Each activation helper returns an empty string on success or a diagnostic text, and both
' texts are shown together when both fail.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports MeloongCore

Namespace LORVARA
Public Module ModBedrock

    ''' <summary>
    ''' Minecraft for Windows（基岩版，Microsoft.MinecraftUWP）相关信息与启动。
    ''' </summary>
    Public Class BedrockInfo
        ''' <summary>
        ''' Set to True as soon as any package key with the Minecraft prefix is seen, even if the
        ''' key itself cannot be opened.
        ''' </summary>
        Public Installed As Boolean = False
        ''' <summary>
        ''' Stays empty unless the second underscore-separated part of the package key name contains
        ''' a dot.
        ''' </summary>
        Public Version As String = ""
        Public InstallPath As String = ""
    End Class

    ''' <summary>
    ''' 基岩版包名与启动目标。
    ''' </summary>
    Public Const BedrockFamilyName As String = "Microsoft.MinecraftUWP_8wekyb3d8bbwe"
    Public Const BedrockAppUserModelId As String = "Microsoft.MinecraftUWP_8wekyb3d8bbwe!App"
    ''' <summary>
    ''' Shell target built from the AppUserModelId, used only by the cmd start fallback.
    ''' </summary>
    Public Const BedrockLaunchUri As String = "shell:AppsFolder\" & BedrockAppUserModelId
    Public Const BedrockTag As String = "LORVARABedrockEntry"

    ''' <summary>
    ''' 实现 COM 接口 IApplicationActivationManager 的激活类 CLSID。
    ''' </summary>
    Private ReadOnly BedrockActivationClsid As New Guid("45BA127D-10A8-46EA-8AB7-56EA9078943C")

    ''' <summary>
    ''' 通过注册表 AppModel Repository 读取已安装的基岩版信息。
    ''' </summary>
    Public Function BedrockGetInfo() As BedrockInfo
        Dim result As New BedrockInfo()
        Try
            ' The key is absent when no packaged apps are registered for this user, and the empty
            ' result then means not installed.
            Using key = Registry.CurrentUser.OpenSubKey("Software\Classes\Local Settings\Software\Microsoft\Windows\CurrentVersion\AppModel\Repository\Packages")
                If key Is Nothing Then Return result
                For Each sub_key_name As String In key.GetSubKeyNames
                    ' The prefix match is case-insensitive, so the publisher suffix is not checked
                    ' here.
                    If sub_key_name.StartsWith("Microsoft.MinecraftUWP_", StringComparison.OrdinalIgnoreCase) Then
                        Using sub_key = key.OpenSubKey(sub_key_name)
                            result.Installed = True
                            ' A key that lists but cannot be opened gives an empty install path
                            ' while Installed stays True.
                            result.InstallPath = If(sub_key Is Nothing, "", Convert.ToString(sub_key.GetValue("PackageRootFolder", "")))
                            Dim name_splits = sub_key_name.Split("_"c)
                            If name_splits.Length >= 2 AndAlso name_splits(1).Contains(".") Then
                                result.Version = name_splits(1)
                            End If
                            ' Only the first matching package is used, and any later matches are
                            ' ignored.
                            Exit For
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Any registry error is logged, and the partly filled result is still returned.
            Logger.Warn(ex, "读取基岩版安装信息失败", LogBehavior.ToastIfDebug)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' 返回基岩版的展示名（用于启动提示）。
    ''' </summary>
    Public Function BedrockDisplayName() As String
        ' Reads the registry again on each call instead of reusing an earlier lookup.
        Dim info = BedrockGetInfo()
        If info.Version = "" Then Return "Minecraft Bedrock"
        Return "Minecraft Bedrock " & info.Version
    End Function

    ''' <summary>
    ''' 通过 COM 激活 Minecraft.exe，成功返回空字符串，失败返回诊断信息。
    ''' </summary>
    Private Function BedrockActivateByCom() As String
        Try
            ' A failed CLSID lookup or interface cast throws and is turned into the exception
            ' diagnostic below.
            Dim pam = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(BedrockActivationClsid)), IApplicationActivationManager)
            Dim pid As UInteger = 0
            ' Because of PreserveSig, a failing HRESULT comes back as the return value instead of
            ' being thrown, and options 0 requests default activation.
            Dim hr = pam.ActivateApplication(BedrockAppUserModelId, "", 0, pid)
            ' Formats the code as eight hex digits, so a negative HRESULT shows as its unsigned
            ' bit pattern.
            If hr <> 0 Then Return "COM 返回错误码 0x" & hr.ToString("X8")
            If pid = 0 Then Return "COM 返回进程号为 0"
            Return ""
        Catch ex As Exception
            Return "COM 异常：" & ex.GetType.Name & " " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' 通过 cmd start 命令激活 Minecraft.exe，成功返回空字符串，失败返回诊断信息。
    ''' </summary>
    Private Function BedrockActivateByStart() As String
        Try
            ' The empty "" is needed because start treats the first quoted argument as a window
            ' title, and without it the quoted URI would become the title.
            Dim start_psi = New ProcessStartInfo("cmd.exe", "/c start """" """ & BedrockLaunchUri & """") With {
                .UseShellExecute = False,
                .CreateNoWindow = True
            }
            ' Returns without waiting, so success here only means cmd.exe was started, not that
            ' the game opened.
            Process.Start(start_psi)
            Return ""
        Catch ex As Exception
            Return "start 命令异常：" & ex.GetType.Name & " " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' 启动基岩版（Minecraft.exe）。先按注册表检查是否装了，然后依次尝试 COM 激活和 start 命令。
    ''' </summary>
    Public Sub BedrockLaunch()
        ' The installed check must come first so both activation paths are skipped when no package
        ' exists.
        If Not BedrockGetInfo.Installed Then
            Logger.Warn("没有在 AppModel 注册表里找到 Microsoft.MinecraftUWP 包", LogBehavior.ToastIfDebug)
            MyMsgBox("没有检测到 Minecraft for Windows（基岩版）。" & vbCrLf &
                     "如果是从微软商店或 Xbox 应用装的，先确认已经装完，并且用同一个微软账号登录过系统。",
                     "基岩版没有安装", "我知道了")
            Return
        End If
        ' 先尝试 COM 激活
        Dim com_error = BedrockActivateByCom()
        If com_error = "" Then
            Logger.Info("基岩版已通过 COM 激活启动", LogBehavior.None)
            Hint("正在启动 " & BedrockDisplayName() & " …", HintType.Green, True)
            Return
        End If
        ' The COM error is kept, so the final failure report can show it next to the start error.
        Logger.Warn($"COM 激活基岩版失败：{com_error}", LogBehavior.ToastIfDebug)
        ' 再尝试 start 命令
        Dim start_error = BedrockActivateByStart()
        If start_error = "" Then
            Logger.Info("基岩版已通过 start 命令启动", LogBehavior.None)
            Hint("正在启动 " & BedrockDisplayName() & " …", HintType.Green, True)
            Return
        End If
        Logger.Warn($"start 命令启动基岩版失败：{start_error}", LogBehavior.ToastIfDebug)
        ' Reached only when both methods failed, and both diagnostics are joined into one alert.
        Logger.Error($"启动基岩版失败：{com_error}；{start_error}", LogBehavior.Alert)
        MyMsgBox("启动基岩版失败，两种方式都没成功：" & vbCrLf &
                 "① " & com_error & vbCrLf &
                 "② " & start_error & vbCrLf &
                 "可以先手动打开一次 Minecraft，确认它能正常启动，再把日志发我。",
                 "启动失败", "我知道了", IsWarn:=True)
    End Sub

End Module

''' <summary>
''' COM interop declaration of IApplicationActivationManager, using the interface IID in the Guid
''' attribute and IUnknown-based binding so the activation object from the CLSID above can be cast
''' to it.
''' </summary>
<ComImport>
<Guid("2e941141-7f97-4756-ba1d-9decde894a3d")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IApplicationActivationManager
    <PreserveSig>
    Function ActivateApplication(appUserModelId As String, arguments As String, options As Integer, ByRef processId As UInteger) As Integer
End Interface

End Namespace

' Parses three-part launcher version strings and swaps an updated launcher file onto the old path.
' Replacement checks the paths, optionally waits for the given process to exit, then copies the
' download to a randomly named sibling of the target. That copy is then swapped in with a .bak
' backup, or moved into place if the target is absent.
Imports System.Globalization
Imports System.IO

Namespace LORVARA
''' <summary>
''' 面向 Windows 程序及任意启动器主程序的自替换工具。
''' </summary>
Public Module ModLauncherUpdate

    ''' <summary>
    ''' 解析 x.y.z 这种格式的 Version 对象。允许输入包含 v 前缀和预发布后缀。
    ''' </summary>
    Public Function ParseLauncherVersion(Value As String) As Version
        If String.IsNullOrWhiteSpace(Value) Then Return Nothing
        ' Strips every leading v or V, so "vv1.2.3" also parses.
        Dim Text = Value.Trim.TrimStart("v"c, "V"c)
        Dim SuffixIndex = Text.IndexOfAny({"-"c, "+"c})
        ' Drops any suffix: "v1.4.0-beta+7" becomes "1.4.0".
        If SuffixIndex >= 0 Then Text = Text.Substring(0, SuffixIndex)
        Dim Parts = Text.Split("."c)
        If Parts.Length <> 3 Then Return Nothing
        Dim Nums(2) As Integer
        For i = 0 To 2
            ' NumberStyles.None rejects signs and spaces, so "1.-2.3" returns Nothing.
            If Not Integer.TryParse(Parts(i), NumberStyles.None, CultureInfo.InvariantCulture, Nums(i)) Then Return Nothing
        Next
        ' Revision is fixed at 0, so "1.4.0" yields 1.4.0.0.
        Return New Version(Nums(0), Nums(1), Nums(2), 0)
    End Function

    ''' <summary>
    ''' 替换 Windows 下主程序文件。
    ''' </summary>
    Public Sub ReplaceLauncherFile(ProcessId As Integer, OldFileName As String, NewFileName As String, Optional WaitTimeout As Integer = 30000)
        Dim OldFullPath = Path.GetFullPath(OldFileName)
        Dim NewFullPath = Path.GetFullPath(NewFileName)
        If String.Equals(OldFullPath, NewFullPath, StringComparison.OrdinalIgnoreCase) Then Throw New IOException("更新文件与目标文件不能相同")
        If Not File.Exists(NewFullPath) Then Throw New FileNotFoundException("找不到已下载的更新文件", NewFullPath)

        If ProcessId > 0 Then
            If ProcessId = Process.GetCurrentProcess.Id Then Throw New InvalidOperationException("更新进程不能替换自身")
            Dim Proc As Process = Nothing
            Try
                Proc = Process.GetProcessById(ProcessId)
            Catch ex As ArgumentException
            End Try
            If Proc IsNot Nothing Then
                Using Proc
                    If Not Proc.WaitForExit(WaitTimeout) Then Throw New TimeoutException("启动器尚未退出，请关闭后重试更新")
                End Using
            End If
        End If

        ' The copy leaves the downloaded file intact and sits on the target's volume, as
        ' File.Replace requires.
        Dim CopiedNewFullPath = OldFullPath & "." & Guid.NewGuid().ToString("N") & ".new"
        Try
            File.Copy(NewFullPath, CopiedNewFullPath)
            If File.Exists(OldFullPath) Then
                File.Replace(CopiedNewFullPath, OldFullPath, OldFullPath & ".bak", True)
            Else
                File.Move(CopiedNewFullPath, OldFullPath)
            End If
        Finally
            If File.Exists(CopiedNewFullPath) Then File.Delete(CopiedNewFullPath)
        End Try
    End Sub

End Module
End Namespace

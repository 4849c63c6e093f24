/*
 * Builds PowerShell scripts that find or remove Appx registrations of a package installed from a
 * given directory, and hands them to the injected execute function. Each script ends by printing a
 * fixed token, and any other output becomes an IOException. ReadIdentity separately pulls the
 * package name from a manifest's Identity element.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace LORVARA;

/// <summary>
/// execute runs a script and returns its text output.
/// </summary>
internal sealed class BedrockPackageRegistration(Func<string, string> execute)
{
    internal bool IsRegisteredFromDirectory(string packageName, string directory)
    {
        var command = OwnedPackageQuery(packageName, directory) +
                      "; if (@(Get-OwnedPackages).Count -gt 0) { 'Owned' } else { 'Absent' }";
        return execute(command).Trim() switch { "Owned" => true, "Absent" => false, _ => throw new IOException("未能确认基岩版包的注册位置。") };
    }

    /// <summary>
    /// Data is kept through -PreserveApplicationData, and the query is rerun after removal so that
    /// a registration still pointing at the directory fails the script.
    /// </summary>
    internal void UnregisterFromDirectory(string packageName, string directory)
    {
        var command = OwnedPackageQuery(packageName, directory) +
                      "; foreach ($package in @(Get-OwnedPackages)) { Remove-AppxPackage -Package $package.PackageFullName -PreserveApplicationData -ErrorAction Stop }" +
                      "; if (@(Get-OwnedPackages).Count -ne 0) { throw 'Package registration still points to this directory' }" +
                      "; 'Cleared'";
        if (execute(command).Trim() != "Cleared")
            throw new IOException("未能确认已安全注销此基岩版，已保留安装目录。");
    }

    /// <summary>
    /// Returns null when the manifest is absent and throws when the Identity Name is missing or
    /// fails the name pattern.
    /// </summary>
    internal static string? ReadIdentity(string manifestPath)
    {
        if (!File.Exists(manifestPath)) return null;
        var name = XDocument.Load(manifestPath).Root?.Elements().FirstOrDefault(
            element => element.Name.LocalName == "Identity")?.Attribute("Name")?.Value;
        if (string.IsNullOrWhiteSpace(name) || !Regex.IsMatch(name, @"\A[A-Za-z0-9][A-Za-z0-9_.-]*\z"))
            throw new InvalidDataException("安装清单未包含有效的基岩版包标识。");
        return name;
    }

    /// <summary>
    /// The package name is checked against the pattern first. Matching requires the install
    /// location, as a full path with trailing backslashes trimmed, to equal the directory ignoring
    /// case.
    /// </summary>
    private static string OwnedPackageQuery(string packageName, string directory)
    {
        if (!Regex.IsMatch(packageName, @"\A[A-Za-z0-9][A-Za-z0-9_.-]*\z"))
            throw new ArgumentException("无效的基岩版包标识。", nameof(packageName));
        var expected = Path.TrimEndingDirectorySeparator(Path.GetFullPath(directory));
        return "$ErrorActionPreference = 'Stop'; $expected = " + Literal(expected) +
               "; function Get-OwnedPackages { @(Get-AppxPackage -Name " + Literal(packageName) +
               " -ErrorAction Stop | Where-Object { $_.InstallLocation -and [string]::Equals([IO.Path]::GetFullPath([string]$_.InstallLocation).TrimEnd([char]'\\'), $expected, [StringComparison]::OrdinalIgnoreCase) }) }";
    }

    /// <summary>
    /// Produces a single-quoted PowerShell literal by doubling the ASCII quote and the curly single
    /// quotes PowerShell also accepts, so a'b becomes 'a''b'.
    /// </summary>
    private static string Literal(string value) => "'" + Regex.Replace(value, "['\u2018\u2019\u201A\u201B]", "$0$0") + "'";
}

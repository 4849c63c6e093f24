/*
 * Immutable record describing one Bedrock install: a required ID, display name and kind, with an
 * optional version, executable path, package family name and app ID.
 */
using System.Diagnostics.CodeAnalysis;

namespace LORVARA.Core.Link.Bedrock;

public sealed record BedrockInstall {
  public required string Id { get; init; }
  public required string DisplayName { get; init; }
  public required BedrockKind Kind { get; init; }
  public string Version { get; init; } = "";
  public string? ExecutablePath { get; init; }
  public string? PackageFamilyName { get; init; }
  public string? AppId { get; init; }
}

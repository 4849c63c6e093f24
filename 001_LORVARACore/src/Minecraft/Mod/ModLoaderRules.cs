/*
 * Decides whether a mod's metadata file fits the loaders of an installed game version.
 * BuildProfile turns maven library coordinates into a LoaderProfile that maps loader ids to
 * versions. LoaderAccepts matches the metadata file name, and for mods.toml the declared platform,
 * against that map. IsLegacyForge and NeoModernMetadata split Forge and NeoForge by Minecraft
 * version. LoaderDisplay and RuntimeOwnerId turn the same profile into a label and into the loader
 * that owns a module id.
 */
using System;
using System.Collections.Generic;

namespace LORVARA.Core.Minecraft.Mod;

/// <summary>兼容模型只能来自已安装版本的真实库清单，绝不把 meta 中的支持范围误当已选能力。</summary>
public static class ModLoaderRules
{
    /// <summary>按元数据文件和声明的平台，用库坐标判断当前加载器是否接受该模组。</summary>
    public static bool LoaderAccepts(string metadata, LoaderProfile? profile, string declaredPlatform = "")
    {
        // A null profile, or one that is not IsKnown, rejects nothing.
        if (profile is null || !profile.IsKnown) return true;
        var loaders = profile.Loaders;
        // Null metadata becomes empty and, like any unlisted name, is accepted. For
        // neoforge.mods.toml, "!= false" also accepts a null answer from an unparsable version. A
        // mods.toml declared as forge is accepted on NeoForge only on 1.20.1.
        return (metadata ?? string.Empty) switch
        {
            "fabric.mod.json" => loaders.ContainsKey("fabricloader") || loaders.ContainsKey("quilt_loader"),
            "quilt.mod.json" => loaders.ContainsKey("quilt_loader"),
            "META-INF/neoforge.mods.toml" => loaders.ContainsKey("neoforge") && NeoModernMetadata(profile) != false,
            "META-INF/mods.toml" => declaredPlatform switch
            {
                "neoforge" => loaders.ContainsKey("neoforge") && NeoModernMetadata(profile) != true,
                "forge" => (loaders.ContainsKey("forge") && !IsLegacyForge(profile))
                           || (loaders.ContainsKey("neoforge") && profile.MinecraftVersion == "1.20.1"),
                _ => (loaders.ContainsKey("forge") && !IsLegacyForge(profile))
                     || (loaders.ContainsKey("neoforge") && NeoModernMetadata(profile) != true)
            },
            "mcmod.info" => IsLegacyForge(profile),
            "litemod.json" => loaders.ContainsKey("liteloader"),
            _ => true
        };
    }

    /// <summary>判断是否为 1.12.2 及更旧 MC 版本所用的旧版 Forge。</summary>
    public static bool IsLegacyForge(LoaderProfile profile)
    {
        // A Forge version such as "14.23.5" has no "1." lead and falls through to the Minecraft
        // version check.
        if (profile.Has("forge"))
        {
            var version = profile.Loaders["forge"];
            // A bare 1.x Forge version is legacy; one led by its MC version ("1.20.1-47.2.0") is judged below.
            if (version.StartsWith("1", StringComparison.Ordinal) && version.Length > 1 && version[1] == '.' && !version.Contains('-')) return true;
        }
        // "1.12.2" gives rest "12.2", minor 12, so legacy; "1.13" gives 13 and is not. Blank,
        // non-"1." or unparsable versions are not legacy.
        var minecraft = profile.MinecraftVersion;
        if (string.IsNullOrWhiteSpace(minecraft) || !minecraft.StartsWith("1.", StringComparison.Ordinal)) return false;
        var rest = minecraft[2..];
        var dot = rest.IndexOf('.');
        return int.TryParse(dot < 0 ? rest : rest[..dot], out var minor) && minor <= 12;
    }

    /// <summary>MC 1.20.5 是 NeoForge metadata 模型分水岭；非 NeoForge 或 MC 坐标损坏时不做判断。</summary>
    public static bool? NeoModernMetadata(LoaderProfile profile)
    {
        if (!profile.Has("neoforge")) return null;
        // "1.20.4" gives false and "1.20.5" or "1.21" give true, while "1.20.5-pre1" fails to
        // parse and gives null.
        return System.Version.TryParse(profile.MinecraftVersion, out var minecraft)
            ? minecraft >= new System.Version(1, 20, 5)
            : null;
    }

    public static string LoaderDisplay(LoaderProfile profile)
    {
        // Order decides ties: a profile holding both quilt_loader and fabricloader shows as Quilt,
        // and neoforge outranks forge.
        if (profile.Has("quilt_loader")) return "Quilt";
        if (profile.Has("fabricloader")) return "Fabric";
        if (profile.Has("neoforge")) return "NeoForge";
        if (profile.Has("forge")) return IsLegacyForge(profile) ? "Forge（旧版）" : "Forge";
        if (profile.Has("liteloader")) return "LiteLoader";
        return "当前加载器";
    }

    /// <summary>把模块 ID 映射为提供它的加载器 ID，未知时返回空字符串。</summary>
    public static string RuntimeOwnerId(string? id, LoaderProfile profile) => id switch
    {
        "javafml" or "lowcodefml" or "fml" or "FML" => profile.Has("neoforge") ? "neoforge" : "forge",
        "liteloader" or "forge" or "neoforge" or "fabricloader" or "quilt_loader" or "minecraft" or "java" => id,
        _ => string.Empty
    };

    /// <summary>判断是否为加载器内部的语言提供模块 ID。</summary>
    public static bool IsInternalLoaderId(string? id) => id is "javafml" or "lowcodefml" or "fml" or "FML";

    /// <summary>把给定的 maven 坐标名称集合映射为一份兼容模型</summary>
    public static LoaderProfile BuildProfile(IEnumerable<string> libraryNames, string minecraftVersion)
    {
        // Keys ignore case, so lookups of "forge" or "Forge" hit the same entry.
        var map = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        foreach (var name in libraryNames)
        {
            if (string.IsNullOrWhiteSpace(name)) continue;
            // Coordinates read as group:artifact:version, and entries with fewer than three parts
            // are skipped. The lowercased artifact picks the key and the third part becomes its
            // value.
            var parts = name.Split(':');
            if (parts.Length < 3) continue;
            switch (parts[1].ToLowerInvariant())
            {
                // These container libraries add no entry, so they alone never mark a profile as
                // Forge or NeoForge.
                case "modlauncher":
                case "fmlloader":
                    break; // Forge/NeoForge 容器
                // A later library with the same artifact overwrites the version stored by an
                // earlier one.
                case "fabric-loader": map["fabricloader"] = parts[2]; break;
                case "quilt-loader": map["quilt_loader"] = parts[2]; break;
                case "forge": map["forge"] = parts[2]; break;
                case "neoforge": map["neoforge"] = parts[2]; break;
                case "liteloader": map["liteloader"] = parts[2]; break;
                case "loader":
                    // A bare "loader" artifact counts only under a neoforged group and never replaces the neoforge version.
                    if (parts[0].Contains("neoforged", StringComparison.OrdinalIgnoreCase))
                        map.TryAdd("neoforge", parts[2]);
                    break;
            }
        }
        // The profile pairs the map with the Minecraft version that IsLegacyForge and
        // NeoModernMetadata later parse.
        return new LoaderProfile(minecraftVersion, map);
    }
}

/*
 * Builds a WPF ResourceDictionary from a package's in-memory files. For the entry file, the dark
 * or light variant, and the glass file when requested and supported, Expand inlines merged
 * dictionaries recursively and rewrites relative asset and font paths to package keys. Load then
 * decodes referenced images into frozen bitmaps exposed through DynamicResource keys, and writes
 * fonts to a caller-supplied folder that FontFamily then points to. It parses each document and
 * merges the results. ValidateResources finally checks value types by key naming pattern across
 * the whole tree.
 */
namespace LORVARA.Core.UI.Theme.Packages;

using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Xml.Linq;

public sealed class ThemeResourceLoader
{
    public ResourceDictionary Load(ThemePackage package, bool dark, bool glass, string? fontDirectory = null)
    {
        ThemeXamlPolicy.ValidateDependencyGraph(package.Files);
        var result = new ResourceDictionary(); long pixels = 0; int totalNodes = 0;
        // Entry always loads, then Dark or Light, then Glass only when glass is requested and the
        // manifest supports it; null roles are skipped.
        foreach (string? relative in new[] { package.Manifest.Entry, dark ? package.Manifest.Dark : package.Manifest.Light, glass && package.Manifest.SupportsGlass ? package.Manifest.Glass : null })
        {
            if (relative is null) continue;
            // Each root file gets a fresh cycle stack, but totalNodes is shared, so the 48000 cap
            // covers the whole load.
            XDocument document = Expand(package, ThemeFilePaths.Normalize(relative), new HashSet<string>(StringComparer.OrdinalIgnoreCase), ref totalNodes);
            var images = new Dictionary<string, ImageSource>();
            // Snapshotting with ToArray is needed because attribute values are rewritten inside
            // the loop.
            foreach (XElement element in document.Descendants().ToArray())
                foreach (XAttribute attribute in element.Attributes().Where(attribute => attribute.Name.LocalName is "Source" or "ImageSource").ToArray())
                    if (!attribute.Value.TrimStart().StartsWith('{'))
                    {
                        string key = attribute.Value;
                        string dynamicKey = "Lorvara.Theme.Asset." + Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(key)));
                        if (!images.ContainsKey(dynamicKey))
                        {
                            // After Expand, the value is a package-relative key, so it is looked
                            // up directly in the snapshot.
                            byte[] bytes = package.Files.TryGetValue(key, out byte[]? found) ? found : throw new ThemePackageException("Missing image resource.", key);
                            using MemoryStream temporary = new(bytes, false);
                            // DelayCreation lets the frame count and size be read before any full
                            // decode.
                            var decoder = BitmapDecoder.Create(temporary, System.Windows.Media.Imaging.BitmapCreateOptions.DelayCreation, System.Windows.Media.Imaging.BitmapCacheOption.None);
                            // Each image must be a single frame with both sides at most 8192. The
                            // pixel total is shared across all root files: for example, 8192×4096
                            // uses the whole 33554432 budget, so any further image fails. The
                            // images map is per root file, so one image referenced from two root
                            // files counts twice.
                            if (decoder.Frames.Count != 1 || decoder.Frames[0].PixelWidth > 8192 || decoder.Frames[0].PixelHeight > 8192 || (pixels += (long)decoder.Frames[0].PixelWidth * decoder.Frames[0].PixelHeight) > 33554432)
                                throw new ThemePackageException("Theme images exceed the dimension/pixel budget.", key);
                            // Only the width is capped, so WPF scales the height to keep the
                            // aspect ratio: 8000×2000 decodes as 4096×1024.
                            int decodeWidth = Math.Min(decoder.Frames[0].PixelWidth, 4096);
                            // The decoder has read from the stream, so it is rewound before the
                            // real decode.
                            temporary.Position = 0;
                            BitmapImage image = new();
                            image.BeginInit();
                            // OnLoad decodes fully during EndInit, which allows the stream to be
                            // disposed when this block ends.
                            image.CacheOption = BitmapCacheOption.OnLoad;
                            image.DecodePixelWidth = decodeWidth;
                            image.StreamSource = temporary;
                            image.EndInit();
                            if (image.PixelWidth > 8192 || image.PixelHeight > 8192) throw new ThemePackageException("Image dimensions exceed 8192 pixels.", key);
                            // Keys derived from the path let repeated references share one image.
                            image.Freeze(); images[dynamicKey] = image;
                        }
                        // The rewritten value resolves through the bitmap that is added to the
                        // parsed dictionary under the same key.
                        attribute.Value = "{DynamicResource " + dynamicKey + "}";
                    }
            foreach (XAttribute attribute in document.Descendants().Attributes().Where(attribute => attribute.Name.LocalName == "FontFamily" && attribute.Value.Contains('#')))
            {
                // A FontFamily with '#' loads from a file location, so the bytes must exist on
                // disk.
                if (fontDirectory is null) throw new InvalidDataException("Local theme fonts require an isolated font cache.");
                int split = attribute.Value.IndexOf('#');
                // The part before '#' is the package-relative path that Expand produced; the rest
                // is the family name, as in "fonts/Brand.ttf#Brand".
                string fontRelative = attribute.Value[..split];
                string fontPath = ThemeFilePaths.Resolve(fontDirectory, fontRelative);
                Directory.CreateDirectory(Path.GetDirectoryName(fontPath)!);
                // A cached font is reused only when its SHA-256 equals the snapshot's bytes;
                // otherwise the load throws rather than overwriting the file.
                if (!File.Exists(fontPath)) File.WriteAllBytes(fontPath, package.Files[fontRelative]);
                else if (!SHA256.HashData(File.ReadAllBytes(fontPath)).AsSpan().SequenceEqual(SHA256.HashData(package.Files[fontRelative])))
                {
                    throw new InvalidDataException("Theme font cache content differs from the validated snapshot.");
                }
                // The file URI replaces the path, and the "#Family" suffix is kept.
                attribute.Value = new Uri(fontPath).AbsoluteUri + attribute.Value[split..];
            }
            string final = document.ToString(SaveOptions.DisableFormatting);
            // Keep the synthesized package resource free of a UTF-8 BOM.
            var parserContext = new ParserContext();
            using MemoryStream xamlStream = new(Encoding.UTF8.GetBytes(final), false);
            ResourceDictionary dictionary = (ResourceDictionary)XamlReader.Load(xamlStream, parserContext);
            // Bitmaps are added after parsing so the DynamicResource keys written above resolve
            // within this dictionary.
            foreach (KeyValuePair<string, ImageSource> pair in images) dictionary[pair.Key] = pair.Value;
            result.MergedDictionaries.Add(dictionary);
        }
        // The merged tree is type-checked once, after all root files have been loaded.
        ValidateResources(result);
        return result;
    }
    /// <summary>
    /// The stack holds only the current chain of inclusions. Removing a path on return lets one
    /// dictionary appear in sibling branches, while a true cycle throws.
    /// </summary>
    static XDocument Expand(ThemePackage package, string path, HashSet<string> stack, ref int expandedNodes)
    {
        if (!stack.Add(path)) throw new ThemePackageException("Cyclic resource dictionary.", path);
        XDocument document = ThemeXamlPolicy.ReadDocument(package.Files[path], path);
        expandedNodes += document.Descendants().Count();
        if (expandedNodes > 48000) throw new ThemePackageException("Expanded theme dictionaries exceed 48000 nodes.", path);
        // Source on ResourceDictionary elements is excluded here because those elements are
        // inlined below. Other paths are resolved relative to the current file.
        foreach (XAttribute attribute in document.Descendants().Attributes().Where(attribute => !attribute.IsNamespaceDeclaration && attribute.Name.LocalName is "Source" or "ImageSource" && attribute.Parent?.Name != ThemeXamlPolicy.Presentation + "ResourceDictionary").ToArray())
            if (!attribute.Value.TrimStart().StartsWith('{')) attribute.Value = ThemeFilePaths.Dependency(path, attribute.Value);
        foreach (XAttribute attribute in document.Descendants().Attributes().Where(attribute => attribute.Name.LocalName == "FontFamily" && attribute.Value.Contains('#')))
        { int split = attribute.Value.IndexOf('#'); attribute.Value = ThemeFilePaths.Dependency(path, attribute.Value[..split]) + attribute.Value[split..]; }
        foreach (XAttribute attribute in document.Descendants().Attributes().Where(attribute => attribute.IsNamespaceDeclaration && attribute.Value == "clr-namespace:LORVARA.Controls")) attribute.Value = "clr-namespace:LORVARA;assembly=LORVARA";
        // Remap every legacy control element to the launcher assembly.
        foreach (XElement element in document.Descendants().Where(element => element.Name.NamespaceName == "clr-namespace:LORVARA.Controls"))
            element.Name = XName.Get(element.Name.LocalName, "clr-namespace:LORVARA;assembly=LORVARA");
        // Recursively inline every merged dictionary that names a Source.
        foreach (XElement mergedDictionary in document.Descendants(ThemeXamlPolicy.Presentation + "ResourceDictionary").Where(element => element.Attribute(XName.Get("Source")) is not null).ToArray())
        {
            string dependency = ThemeFilePaths.Dependency(path, mergedDictionary.Attribute(XName.Get("Source"))!.Value);
            // Replaces the merged dictionary with a copy of its expanded root, so its nodes are
            // counted again on every inclusion.
            mergedDictionary.ReplaceWith(new XElement(Expand(package, dependency, stack, ref expandedNodes).Root!));
        }
        stack.Remove(path); return document;
    }
    /// <summary>Checks the types of known theme resources in a dictionary and all merged dictionaries.</summary>
    static void ValidateResources(ResourceDictionary dictionary)
    {
        // Nested dictionaries are checked first, recursively, so keys inside inlined dictionaries
        // are covered too.
        foreach (ResourceDictionary nested in dictionary.MergedDictionaries) ValidateResources(nested);
        foreach (object keyObject in dictionary.Keys)
        {
            object? value = dictionary[keyObject];
            if (keyObject is string key && key.StartsWith("ColorBrush", StringComparison.Ordinal) && value is not Brush) throw new InvalidDataException(key + " must be a Brush.");
            if (keyObject is string objectKey && objectKey.StartsWith("ColorObject", StringComparison.Ordinal) && value is not Color) throw new InvalidDataException(objectKey + " must be a Color.");
            if (keyObject?.ToString() == "LaunchFontFamily" && value is not FontFamily) throw new InvalidDataException("LaunchFontFamily must be a FontFamily.");
            // Guard the theme-owned visual key family.
            if (keyObject is string visualKey && visualKey.StartsWith("Lorvara.Theme.", StringComparison.Ordinal) && ((visualKey.EndsWith(".Padding", StringComparison.Ordinal) && value is not Thickness) || (visualKey.EndsWith(".CornerRadius", StringComparison.Ordinal) && value is not CornerRadius) || (visualKey.EndsWith(".FontSize", StringComparison.Ordinal) && (value is not double size || !double.IsFinite(size) || size < 8 || size > 48))))
                throw new InvalidDataException("Invalid visual resource value: " + visualKey);
            // Styles with event setters are rejected, and the rest are sealed so later code cannot
            // add setters.
            if (value is Style style) { foreach (SetterBase setter in style.Setters) if (setter is EventSetter) throw new InvalidDataException("Theme event handlers are not supported."); style.Seal(); }
            // Instantiating the template once checks that its root is a FrameworkElement.
            if (value is ControlTemplate template && template.LoadContent() is not FrameworkElement) throw new InvalidDataException($"Invalid visual template: {keyObject}");
            if (keyObject is string templateKey && templateKey.StartsWith("Lorvara.Theme.Template.", StringComparison.Ordinal) && value is not ControlTemplate) throw new InvalidDataException("Expected ControlTemplate: " + templateKey);
        }
    }
}

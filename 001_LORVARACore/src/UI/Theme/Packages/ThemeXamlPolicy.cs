/*
 * Checks a theme's XAML resource dictionaries against fixed allowlists and throws
 * ThemePackageException, with file, line and column, at the first rule broken. ReadDocument parses
 * the raw bytes with DTDs and external resolution turned off. Validate then walks every element
 * and attribute of one dictionary, checking element types, members, markup extensions, bindings,
 * animation values and type names against the static sets. It then checks required template parts
 * and returns the local files the dictionary references. ValidateDependencyGraph runs Validate on
 * every .xaml entry of a package and follows .xaml dependencies depth-first, so missing, cyclic or
 * over-deep references are rejected. The checks share only read-only sets and constants, so no
 * state survives a call.
 */
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace LORVARA.Core.UI.Theme.Packages;

/// <summary>
/// Deliberately small XAML subset.  Themes cannot construct services, invoke
/// code, load remote resources, open executables or exceed dialog-sized trees.
/// </summary>
public static class ThemeXamlPolicy
{
    /// <summary>
    /// WPF presentation namespace: every constructed visual element must use it, and
    /// ValidateTypeName resolves unprefixed type names against it.
    /// </summary>
    public static readonly XNamespace Presentation = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";
    /// <summary>
    /// XAML language namespace: only its Key and Name directive attributes are accepted, and only
    /// its Type and Null markup extensions.
    /// </summary>
    public static readonly XNamespace Xaml = "http://schemas.microsoft.com/winfx/2006/xaml";
    /// <summary>
    /// Element names a theme may construct. This is also checked against the owner part of a
    /// property element, so Border.Background passes only because Border is listed.
    /// </summary>
    private static readonly HashSet<string> VisualTypes = new(StringComparer.Ordinal)
    {
        "ResourceDictionary", "Style", "Setter", "ControlTemplate", "DataTemplate", "Trigger",
        "MultiTrigger", "DataTrigger", "MultiDataTrigger", "Condition", "EventTrigger",
        "BeginStoryboard", "StopStoryboard", "RemoveStoryboard", "Storyboard", "DoubleAnimation",
        "ColorAnimation", "ThicknessAnimation", "PointAnimation", "Grid", "RowDefinition",
        "ColumnDefinition", "Border", "StackPanel", "DockPanel", "WrapPanel", "Canvas", "Viewbox",
        "TextBlock", "Run", "Span", "Bold", "Italic", "LineBreak", "ContentPresenter",
        "ItemsPresenter", "ScrollContentPresenter", "ScrollViewer", "ScrollBar", "TextBox",
        "Track", "Thumb", "RepeatButton", "ToggleButton", "Popup", "Rectangle", "Ellipse", "Path",
        "Line", "Polygon", "Polyline", "Image", "ImageBrush", "DrawingImage", "GeometryDrawing",
        "DrawingGroup", "DrawingBrush", "SolidColorBrush", "LinearGradientBrush", "RadialGradientBrush", "GradientStop",
        "Color", "Thickness", "CornerRadius", "FontFamily", "FontWeight", "FontStyle", "GeometryGroup",
        "PathGeometry", "StreamGeometry", "RectangleGeometry", "EllipseGeometry", "PathFigure", "LineSegment",
        "PolyLineSegment", "BezierSegment", "PolyBezierSegment", "ArcSegment", "TransformGroup",
        "TranslateTransform", "ScaleTransform", "RotateTransform", "SkewTransform", "MatrixTransform",
        "DropShadowEffect",
        "BlurEffect", "CubicEase", "QuadraticEase", "SineEase", "CircleEase", "BackEase"
    };
    /// <summary>
    /// Member names accepted as attributes, property-element suffixes, Setter.Property values and
    /// the last segment of attached members. Matching is ordinal and case-sensitive.
    /// </summary>
    private static readonly HashSet<string> Members = new(StringComparer.Ordinal)
    {
        "Resources", "MergedDictionaries", "Source", "Key", "Name", "TargetType", "BasedOn", "Setters", "Template", "Triggers", "Conditions", "EnterActions", "ExitActions", "Property", "Value", "Binding", "TargetName", "EventName", "RoutedEvent", "Storyboard", "Actions", "TargetProperty", "BeginTime", "Duration", "From", "To", "By", "AutoReverse", "RepeatBehavior", "FillBehavior", "EasingFunction", "EasingMode", "Content", "ContentTemplate", "ContentSource", "RecognizesAccessKey", "IsMouseOver", "IsKeyboardFocusWithin", "IsFocused", "Width", "Height", "MinWidth", "MinHeight", "MaxWidth", "MaxHeight", "Margin", "Padding", "HorizontalAlignment", "VerticalAlignment", "HorizontalContentAlignment", "VerticalContentAlignment", "Orientation", "Background", "Foreground", "BorderBrush", "BorderThickness", "CornerRadius", "Opacity", "Visibility", "IsHitTestVisible", "Clip", "ClipToBounds", "SnapsToDevicePixels", "UseLayoutRounding", "RenderTransform", "RenderTransformOrigin", "LayoutTransform", "Effect", "FontFamily", "FontSize", "FontWeight", "FontStyle", "FontStretch", "Text", "TextWrapping", "TextTrimming", "TextAlignment", "LineHeight", "LineStackingStrategy", "Inlines", "TextDecorations", "ColumnDefinitions", "RowDefinitions", "Column", "Row", "ColumnSpan", "RowSpan", "Dock", "LastChildFill", "Left", "Top", "Right", "Bottom", "ZIndex", "Stretch", "StretchDirection", "Data", "Fill", "Stroke", "StrokeThickness", "StrokeLineJoin", "StrokeStartLineCap", "StrokeEndLineCap", "Points", "X1", "X2", "Y1", "Y2", "Color", "GradientStops", "StartPoint", "EndPoint", "Offset", "Center", "GradientOrigin", "RadiusX", "RadiusY", "MappingMode", "SpreadMethod", "RelativeTransform", "Transform", "Geometry", "Children", "Drawings", "Brush", "Pen", "Figures", "Segments", "IsClosed", "IsFilled", "Point", "Point1", "Point2", "Point3", "Size", "RotationAngle", "IsLargeArc", "SweepDirection", "ScaleX", "ScaleY", "CenterX", "CenterY", "Angle", "AngleX", "AngleY", "X", "Y", "Matrix", "BlurRadius", "ShadowDepth", "Direction", "Radius", "RenderingBias", "KernelType", "Viewport", "Viewbox", "ViewportUnits", "ViewboxUnits", "TileMode", "AlignmentX", "AlignmentY", "ImageSource", "HorizontalScrollBarVisibility", "VerticalScrollBarVisibility", "CanContentScroll", "IsDirectionReversed", "Minimum", "Maximum", "ViewportSize", "SmallChange", "LargeChange", "DecreaseRepeatButton", "IncreaseRepeatButton", "Thumb", "Placement", "PlacementTarget", "IsOpen", "StaysOpen", "AllowsTransparency", "PopupAnimation", "IsChecked", "IsEnabled", "Focusable", "IsTabStop", "TabIndex", "FocusVisualStyle", "CaretBrush", "SelectionBrush", "SelectionOpacity", "IsReadOnly", "IsEditable", "Title", "Description", "IconData", "IsSelected", "IsExpanded", "IsInvalid", "IsPressed", "IsHighlighted", "IsDanger", "IsGlass", "Role", "Progress", "IsDropDownOpen", "HasItems", "HasFocus", "IsHovered",
        "BeginStoryboardName"
    };
    /// <summary>
    /// The only owners allowed before the dot of a two-part member, so Grid.Row passes
    /// ValidateMember and Foo.Row does not.
    /// </summary>
    private static readonly HashSet<string> AttachedOwners = new(StringComparer.Ordinal)
    { "Grid", "Canvas", "DockPanel", "Panel", "Storyboard", "TextElement", "ScrollViewer", "KeyboardNavigation" };
    // Host-only controls exist only in Plain Craft Launcher.  Themes may name
    // them as style targets.
    private static readonly HashSet<string> HostTypes = new(StringComparer.Ordinal)
    { "MyTextBox", "MyComboBox", "MyComboBoxItem", "MyScrollBar", "MyScrollViewer", "MyMenuItem", "MyTextButton" };
    /// <summary>
    /// Property paths a Binding or TemplateBinding may read. Paths are compared after trimming, and
    /// ordinally, so a dotted path such as Content.Text is rejected.
    /// </summary>
    private static readonly HashSet<string> BindablePaths = new(StringComparer.Ordinal) { "Content", "ContentTemplate", "Title", "Description", "IconData", "Role", "Progress", "IsEnabled", "IsMouseOver", "IsKeyboardFocusWithin", "IsFocused", "IsPressed", "IsSelected", "IsChecked", "IsExpanded", "IsInvalid", "IsHighlighted", "IsDanger", "IsGlass", "HasFocus", "IsHovered", "Background", "Foreground", "BorderBrush", "BorderThickness", "CornerRadius", "Padding", "Margin", "FontFamily", "FontSize", "FontWeight", "FontStyle", "HorizontalContentAlignment", "VerticalContentAlignment", "ActualWidth", "ActualHeight", "Width", "Height", "Opacity", "Visibility", "Text", "HasItems", "IsDropDownOpen", "SelectionBoxItem", "SelectionBoxItemTemplate", "SelectionBoxItemStringFormat", "IsEditable", "IsReadOnly", "Orientation", "Minimum", "Maximum", "Value", "ViewportSize", "CanContentScroll", "ComputedHorizontalScrollBarVisibility", "ComputedVerticalScrollBarVisibility", "ScrollableWidth", "ScrollableHeight", "HorizontalOffset", "VerticalOffset" };
    /// <summary>
    /// Namespace whose only accepted element and target type is ThemePresenter.
    /// </summary>
    public const string ThemeNamespace = "clr-namespace:LORVARA.Core.UI.Theme;assembly=LORVARA.Core";
    /// <summary>
    /// Launcher control namespace. Together with the assembly-qualified form, it admits the names
    /// in HostTypes as target types and MyTextBox as an element.
    /// </summary>
    public const string LauncherNamespace = "clr-namespace:LORVARA.Controls";

    /// <summary>
    /// Parses one package file into an XDocument that keeps line information, because Fail reads
    /// line and column back from each XObject.
    /// </summary>
    public static XDocument ReadDocument(byte[] bytes, string file)
    {
        // The byte limit is checked before any parsing, so an oversized file never reaches the XML
        // reader.
        if (bytes.Length > ThemeApi.MaximumFileBytes) throw new ThemePackageException("XAML exceeds 8 MiB.", file);
        try
        {
            using var stream = new MemoryStream(bytes, false);
            // DTDs are prohibited, there is no resolver and entity expansion is capped at zero
            // characters, so no external entity or file is fetched during parsing. The character
            // cap equals 8 × 1024 × 1024.
            using var reader = XmlReader.Create(stream, new XmlReaderSettings
            { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null, MaxCharactersInDocument = 8388608, MaxCharactersFromEntities = 0 });
            return XDocument.Load(reader, LoadOptions.SetLineInfo);
        }
        catch (XmlException ex) { throw new ThemePackageException(ex.Message, file, ex.LineNumber, ex.LinePosition, ex); }
    }

    /// <summary>
    /// Validates one dictionary and returns the dependency paths it references literally.
    /// Duplicates are kept; ValidateDependencyGraph tolerates them because finished files are
    /// skipped.
    /// </summary>
    public static IReadOnlyList<string> Validate(byte[] bytes, string file)
    {
        var document = ReadDocument(bytes, file);
        // An empty document has no root, so it fails here. The root must also be a
        // presentation-namespace ResourceDictionary.
        var root = document.Root ?? throw new ThemePackageException("Missing resource dictionary.", file);
        if (root.Name != Presentation + "ResourceDictionary") Fail(root, file, "Expected ResourceDictionary.");
        var dependencies = new List<string>();
        int count = 0;
        // DescendantsAndSelf visits the root first and then every nested element in document
        // order, so every node is subject to the same limits.
        foreach (var element in root.DescendantsAndSelf())
        {
            // Allows at most 16000 elements in total and at most 64 ancestors for any element.
            // Take(65) stops the ancestor walk as soon as the limit is exceeded.
            if (++count > 16000 || element.Ancestors().Take(65).Count() > 64) Fail(element, file, "Theme exceeds the visual complexity limit.");
            ValidateElement(element, file);
            foreach (var attr in element.Attributes())
            {
                // xmlns declarations are checked against IsNamespace. Any other URI, even if
                // unused, fails.
                if (attr.IsNamespaceDeclaration)
                {
                    if (!IsNamespace(attr.Value)) Fail(attr, file, "External XAML namespace is not allowed.");
                    continue;
                }
                // x:Key and x:Name values still go through ValidateMarkup, so a markup extension
                // placed in a key is held to the same allowlist.
                if (attr.Name.Namespace == Xaml)
                {
                    if (attr.Name.LocalName is not ("Key" or "Name")) Fail(attr, file, "Only x:Key and x:Name directives are supported.");
                    ValidateMarkup(attr.Value.Trim(), element, attr, file);
                    continue;
                }
		// Once the x namespace is excluded, any prefixed attribute is rejected, which blocks
		// attached members written with a custom prefix.
		if (attr.Name.Namespace != XNamespace.None) Fail(attr, file, "Namespaced/attached custom members are not allowed.");
                string property = attr.Name.LocalName;
                // Attribute names are plain members here. A dotted name such as Grid.Row is
                // accepted only with an AttachedOwners owner.
                ValidateMember(property, element, file);
                string value = attr.Value.Trim();
                ValidateMarkup(value, element, attr, file);
                // Only explicit URI-valued properties become package
                // dependencies.  Date, duration, point and colour strings may
                // contain slashes but must not become pretend resources.
                if (element.Name.LocalName == "Setter" && property == "Value")
                {
                    // For a Setter, the target property decides whether Value is URI- or
                    // object-valued. Those properties must take a markup value starting with a
                    // brace, which ValidateMarkup has already limited.
                    string? targetProperty = element.Attribute("Property")?.Value;
                    if (targetProperty is "Source" or "ImageSource" or "FontFamily" or "Resources" or "Template" or "Content" or "ContentTemplate")
                    {
                        // Setter.Property="Source" would otherwise allow an
                        // attribute named Value instead of the URI property
                        // attribute and smuggle a remote URL past this check.
                        if (!value.StartsWith('{')) Fail(attr, file, "URI/object setters must use a validated local resource.");
                    }
                }
                // A whole-control Setter cannot token-check the control it
                // replaces.  Keep enabled/input state in this policy and
                // redirect visual changes to named parts.  Checked on Property,
                // so a Setter.Value element cannot carry the value past it.
                if (element.Name.LocalName == "Setter" && property == "Property"
                    && value is "IsEnabled" or "IsReadOnly" or "IsHitTestVisible" or "Focusable" or "IsTabStop")
                    Fail(attr, file, "Theme styles cannot change host interaction state.");
                // Without TargetName, the Setter applies to the templated host control itself, so
                // these layout and visibility properties are refused there. With TargetName they
                // are allowed on the named part.
                if (element.Name.LocalName == "Setter" && property == "Property"
                    && element.Attribute("TargetName") is null
                    && value is "Visibility" or "Opacity" or "Height" or "Width" or "MaxHeight" or "MaxWidth")
                    Fail(attr, file, "Apply layout/visibility changes to a named visual, not the host control.");
                // Literal Source and ImageSource values become dependencies. A braced value has
                // already passed ValidateMarkup and is further limited to resource lookups. A
                // ResourceDictionary source must be literal so that ValidateDependencyGraph can
                // follow it.
                if (property is "Source" or "ImageSource")
                {
                    if (value.StartsWith('{'))
                    {
                        if (element.Name.LocalName == "ResourceDictionary")
                            Fail(attr, file, "Dictionary sources must be literal local files.");
                        if (!value.StartsWith("{StaticResource ", System.StringComparison.Ordinal)
                            && !value.StartsWith("{DynamicResource ", StringComparison.Ordinal))
                            Fail(attr, file, "Images may reference only typed local image resources.");
                    }
                    else dependencies.Add(ThemeFilePaths.Dependency(file, value));
                }
		// A FontFamily containing a path character is treated as a local font file. For
		// fonts/a.ttf#My Font, sharp is 11 and the dependency is fonts/a.ttf. Fail always throws,
		// so sharp is at least 1 when the slice runs.
		if (property == "FontFamily" && (value.Contains('/') || value.Contains('\\') || value.Contains('#') || value.Contains(':'))
		    && !value.StartsWith('{'))
		{
		    int sharp = value.IndexOf('#');
		    if (sharp <= 0) Fail(attr, file, "A local font needs file.ttf#Family Name.");
		    dependencies.Add(ThemeFilePaths.Dependency(file, value[..sharp]));
		}
		// Times are parsed with the invariant culture. For example, 0:0:0.3 gives 0.3 seconds and
		// passes. Forever cannot be parsed and fails, and Automatic is the only non-time word
		// accepted.
		if (property is "Duration" or "BeginTime" && value != "Automatic" &&
		    (!TimeSpan.TryParse(value, CultureInfo.InvariantCulture, out var duration) || duration < TimeSpan.Zero || duration > TimeSpan.FromSeconds(30)))
		    Fail(attr, file, "Animation times must be between 0 and 30 seconds.");
                // Only a single pass is allowed, so Forever, counts above one and durations are
                // rejected.
                if (property == "RepeatBehavior" && value is not ("1" or "1x")) Fail(attr, file, "Theme animations must be finite single-pass animations.");
                // Storyboards may start only from the Loaded event, so no input event can trigger
                // an animation.
                if (property == "RoutedEvent" && value is not ("FrameworkElement.Loaded" or "Loaded")) Fail(attr, file, "Only the visual Loaded event can start a storyboard.");
                // Type names in TargetType and DataType attributes go through the same prefix
                // resolution as x:Type.
                if (property is "TargetType" or "DataType") ValidateTypeName(value, element, attr, file);
                // A Setter's or Trigger's Property value names a member, so it is held to the same
                // member allowlist as attribute names.
                if (property == "Property") ValidateMember(value, element, file);
                // Both the plain and the attached form of the target property are restricted to
                // the short animation path list.
                if (property is "TargetProperty" or "Storyboard.TargetProperty") ValidateAnimationTarget(value, element, attr, file);
                // Only values that parse as a number are range-checked. Infinity, NaN, negatives
                // and values above 64 fail. A non-numeric value such as a resource reference skips
                // this check.
                if ((property == "BlurRadius" || property == "Radius") && double.TryParse(value, CultureInfo.InvariantCulture, out var blurRadius)
                    && (!double.IsFinite(blurRadius) || blurRadius < 0 || blurRadius > 64))
                    Fail(attr, file, "Blur radius must be between 0 and 64.");
            }
            string name = element.Name.LocalName;
            // Property elements such as Image.Source and BitmapImage.UriSource
            // are otherwise invisible to the attribute scan above.
            if (name is "Image.Source" or "BitmapImage.UriSource" or "ResourceDictionary.Source" or "TextBlock.FontFamily" or "Control.FontFamily")
                Fail(element, file, "Use a validated resource attribute rather than a URI property element.");
            // A property element with text but no child elements carries a scalar that the
            // attribute checks above would never see, so it is refused.
            if (element.Name.LocalName.Contains('.') && !element.HasElements && !string.IsNullOrWhiteSpace(element.Value))
                Fail(element, file, "Scalar properties must use validated attributes.");
            // A FontFamily element whose text contains path characters would name a font file
            // outside the dependency scan.
            if (name == "FontFamily" && element.Value.IndexOfAny(['/', '\\', '#', ':']) >= 0)
                Fail(element, file, "Use a FontFamily attribute for local font files.");
        }
        // Template parts are checked after the element walk, over the whole document, because a
        // template's target type may come from an enclosing Style.
        ValidateTemplateParts(document, file);
        return dependencies;
    }
    /// <summary>
    /// Accepts an element only if its namespace and name are allowlisted. For a property element,
    /// it also checks the member after the dot.
    /// </summary>
    private static void ValidateElement(XElement element, string file)
    {
        string name = element.Name.LocalName;
        // ThemePresenter is the only element accepted from the theme namespace. Any other name
        // there falls through to the presentation-namespace check and fails.
        if (element.Name.NamespaceName == ThemeNamespace && name == "ThemePresenter") return;
        if ((element.Name.NamespaceName == LauncherNamespace || element.Name.NamespaceName == "clr-namespace:LORVARA;assembly=LORVARA") && name == "MyTextBox") return;
        // A small abstract-property Resources allowlist is valid XAML and
        // avoids making the full window resource set a sharing requirement.
        if (element.Name.NamespaceName == "clr-namespace:System;assembly=mscorlib" && name is "Double" or "Int32" or "Boolean") return;
        // Any other namespace, including the launcher namespace for names other than MyTextBox, is
        // rejected here.
        if (element.Name.Namespace != Presentation) Fail(element, file, "Only documented visual types may be constructed.");
        // Border.Background splits into owner Border and member Background. A name with two dots,
        // such as A.B.C, fails.
        var parts = name.Split('.');
        if (!VisualTypes.Contains(parts[0])) Fail(element, file, $"Unsupported visual type: {parts[0]}");
        if (parts.Length > 2) Fail(element, file, "Invalid property element.");
        if (parts.Length == 2) ValidateMember(parts[1], element, file);
    }
    /// <summary>
    /// Exactly six namespace URIs may be declared: presentation, XAML, theme, the two launcher
    /// forms and the system namespace that supplies Double, Int32 and Boolean.
    /// </summary>
    private static bool IsNamespace(string value) => value == Presentation.NamespaceName || value == Xaml.NamespaceName || value == ThemeNamespace || value == LauncherNamespace || value == "clr-namespace:LORVARA;assembly=LORVARA" || value == "clr-namespace:System;assembly=mscorlib";
    /// <summary>
    /// The last dot segment must be a known member. At most one dot is allowed, and a two-part name
    /// needs an allowed attached owner.
    /// </summary>
    private static void ValidateMember(string value, XElement owner, string file)
    {
        var parts = value.Split('.');
        if (!Members.Contains(parts[^1]) || parts.Length > 2 || (parts.Length == 2 && !AttachedOwners.Contains(parts[0])))
            Fail(owner, file, $"Unsupported theme member: {value}");
    }
    /// <summary>
    /// Values that do not start with a brace, and values escaped with a leading {}, are literals
    /// and skip all markup checks.
    /// </summary>
    private static void ValidateMarkup(string value, XElement owner, XObject location, string file)
    {
        if (!value.StartsWith('{') || value.StartsWith("{}", StringComparison.Ordinal)) return;
        // Every extension name in the value is checked, including nested ones such as the
        // RelativeSource inside a Binding.
        foreach (Match match in Regex.Matches(value, @"\{([A-Za-z_][A-Za-z0-9_:]*)"))
        {
            string extension = match.Groups[1].Value;
            // A prefixed extension must resolve to the XAML namespace and be Type or Null. For
            // x:Type, the text from the match to the end of the value goes to ValidateTypeName,
            // which keeps the prefix of the type name.
            if (extension.Contains(':'))
            { var parts = extension.Split(':'); if (parts.Length != 2 || owner.GetNamespaceOfPrefix(parts[0]) != Xaml || parts[1] is not ("Type" or "Null")) Fail(location, file, $"Unsupported markup extension: {extension}"); if (parts[1] == "Type") ValidateTypeName(match.Value + value[(match.Index + match.Length)..], owner, location, file); }
            else if (extension is not ("StaticResource" or "DynamicResource" or "TemplateBinding" or "Binding" or "RelativeSource")) Fail(location, file, $"Unsupported markup extension: {extension}");
        }
        // The Binding checks are textual. They reject external sources, converters, formatting and
        // fallback values, and any Mode other than OneWay or OneTime, so Mode=TwoWay fails.
        if (value.StartsWith("{Binding", StringComparison.Ordinal))
        {
            if (Regex.IsMatch(value, @"\b(Source|Converter|XPath|StringFormat|FallbackValue|TargetNullValue|UpdateSourceTrigger)\s*=") || Regex.IsMatch(value, @"\bMode\s*=\s*(?!OneWay\b|OneTime\b)"))
                Fail(location, file, "Theme bindings are one-way visual bindings without external sources/converters.");
            // Reads a positional or Path= first argument. For {Binding IsChecked,
            // RelativeSource=...}, the capture is IsChecked. A capture containing '=' is a named
            // argument, so it is skipped here.
            var positional = Regex.Match(value, @"^\{Binding\s+(?:Path\s*=\s*)?([^,}]+)");
            if (positional.Success && !positional.Groups[1].Value.Contains('=') && !BindablePaths.Contains(positional.Groups[1].Value.Trim()))
                Fail(location, file, $"Unsupported visual binding path: {positional.Groups[1].Value}");
            // Every explicit Path= anywhere in the value is checked as well, which also covers
            // paths after other named arguments.
            foreach (Match match in Regex.Matches(value, @"\bPath\s*=\s*([^,}]+)"))
                if (!BindablePaths.Contains(match.Groups[1].Value.Trim())) Fail(location, file, "Binding path is not in the visual contract.");
            // This is a substring test, so the value passes when TemplatedParent or Self appears
            // anywhere in the binding text.
            if (value.Contains("RelativeSource", StringComparison.Ordinal) && !value.Contains("TemplatedParent", StringComparison.Ordinal) && !value.Contains("Self", StringComparison.Ordinal))
                Fail(location, file, "Bindings may target Self, TemplatedParent or a named element in the template.");
        }
        if (value.StartsWith("{TemplateBinding", StringComparison.Ordinal))
        {
            // The path is the remainder after the extension name with trailing braces removed. For
            // {TemplateBinding Padding}, the path is Padding.
            string path = value["{TemplateBinding".Length..].Trim().TrimEnd('}').Trim();
            if (!BindablePaths.Contains(path)) Fail(location, file, "Unsupported template binding.");
        }
    }
    private static void ValidateTypeName(string value, XElement owner, XObject location, string file)
    {
        // Type= and x:Type are the only way a complex theme attribute names a
        // visual controller/style target.  Resolve the prefix inside this
        // exact package document (including inherited scopes) and reject
        // anything other than a known control from XAML or a known
        // Plain Craft Launcher type.  This prevents arbitrary object
        // construction without requiring edits to a global resource list.
        string trimmed = value.Trim();
        // For {x:Type local:MyTextBox}, the text after the first space, with the brace stripped,
        // gives local:MyTextBox. A plain attribute value is used as it stands.
        if (trimmed.StartsWith('{'))
            trimmed = trimmed[(trimmed.IndexOf(' ') + 1)..].TrimEnd('}').Trim();
        var parts = trimmed.Split(':');
        string localName = parts[^1];
        // An unprefixed name resolves against the default namespace in scope at the owner element.
        // A prefix that is not declared gives null, which matches no rule.
        var ns = parts.Length == 1 ? owner.GetDefaultNamespace() : owner.GetNamespaceOfPrefix(parts[0]);
        // Presentation types must be visual types or one of a few stock controls. From the theme
        // namespace only ThemePresenter is accepted, and from the launcher namespaces only the
        // HostTypes names.
        bool allowed = parts.Length <= 2
            && ((ns == Presentation && (VisualTypes.Contains(localName) || localName is "TextBox" or "ComboBox" or "ComboBoxItem" or "ContentControl" or "TextBlock"))
                || (ns?.NamespaceName == ThemeNamespace && localName == "ThemePresenter")
                || ((ns?.NamespaceName == LauncherNamespace || ns?.NamespaceName == "clr-namespace:LORVARA;assembly=LORVARA") && HostTypes.Contains(localName)));
        if (!allowed) Fail(location, file, $"Unsupported theme target type: {trimmed}");
    }

    /// <summary>
    /// Parentheses are removed and the path is split on dots, so every segment must be listed.
    /// (Border.Background).(SolidColorBrush.Color) passes, and
    /// (UIElement.RenderTransform).(ScaleTransform.ScaleX) fails on UIElement.
    /// </summary>
    private static void ValidateAnimationTarget(string value, XElement owner, XObject location, string file)
    {
        foreach (string part in value.Replace("(", "").Replace(")", "").Split('.'))
            if (part is not ("Opacity" or "Color" or "Background" or "SolidColorBrush" or "Border" or "RenderTransform" or "TranslateTransform" or "ScaleTransform" or "RotateTransform" or "X" or "Y" or "ScaleX" or "ScaleY" or "Angle"))
                Fail(location, file, $"Unsupported animation target: {value}");
    }
    /// <summary>
    /// Each ControlTemplate must contain, by x:Name or Name among its descendants, the parts its
    /// target type needs. The target type comes from the template's own attribute or the nearest
    /// enclosing Style.
    /// </summary>
    private static void ValidateTemplateParts(XDocument document, string file)
    {
        foreach (var template in document.Descendants(Presentation + "ControlTemplate"))
        {
            string targetType = template.Attribute("TargetType")?.Value
                ?? template.Ancestors(Presentation + "Style").FirstOrDefault()?.Attribute("TargetType")?.Value ?? "";
            // Matching is by substring, so MyTextBox and {x:Type TextBox} both require
            // PART_ContentHost. MyComboBoxItem is excluded from the ComboBox rule. An empty target
            // type requires nothing.
            string[] required = targetType.Contains("TextBox", StringComparison.Ordinal) ? ["PART_ContentHost"]
                : targetType.Contains("ComboBox", StringComparison.Ordinal) && !targetType.Contains("ComboBoxItem", StringComparison.Ordinal) ? ["PART_Popup", "PART_EditableTextBox"]
                : targetType.Contains("ScrollBar", StringComparison.Ordinal) ? ["PART_Track"]
                : [];
            foreach (string name in required)
                if (!template.Descendants().Any(node => (string?)node.Attribute(Xaml + "Name") == name || (string?)node.Attribute("Name") == name))
                    Fail(template, file, $"Required template part is missing: {name}");
            // A ThemePresenter template must have a ContentPresenter bound exactly as
            // {TemplateBinding Content} or with ContentSource set to Content. Any other spelling
            // fails.
            if (targetType.Contains("ThemePresenter", StringComparison.Ordinal)
                && !template.Descendants(Presentation + "ContentPresenter")
                    .Any(node => node.Attribute("Content")?.Value == "{TemplateBinding Content}" || node.Attribute("ContentSource")?.Value == "Content"))
                Fail(template, file, "ThemePresenter templates must display the host Content slot.");
        }
    }
    /// <summary>
    /// Validates every .xaml entry of a package and every .xaml dependency reachable from it. It
    /// throws on the first missing file, cycle or chain deeper than 32 links.
    /// </summary>
    public static void ValidateDependencyGraph(IReadOnlyDictionary<string, byte[]> files)
    {
        // Files that have finished validating. Reaching one again returns at once, so each
        // dictionary is parsed and checked only once.
        var complete = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        // Files on the current recursion path. Adding one that is already present means a
        // dependency cycle.
        var visiting = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        // Depth-first visit. Every dependency must exist in the package, but only .xaml
        // dependencies are followed and validated.
        void Visit(string file, int depth)
        {
            if (complete.Contains(file)) return;
            if (depth > 32 || !visiting.Add(file)) throw new ThemePackageException("Cyclic or excessively deep theme dictionary.", file);
            foreach (string dependency in Validate(files[file], file))
            {
                if (!files.ContainsKey(dependency)) throw new ThemePackageException($"Missing resource: {dependency}", file);
                if (dependency.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase)) Visit(dependency, depth + 1);
            }
            // A file moves from visiting to complete only after all its dependencies succeed. An
            // exception leaves the sets as they are, but it also ends the whole call.
            visiting.Remove(file); complete.Add(file);
        }
        // Every .xaml key is a starting point, so dictionaries no other file references are
        // validated too.
        foreach (string key in files.Keys.Where(key => key.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase))) Visit(key, 0);
    }
    /// <summary>
    /// Always throws. Locations come from a document loaded with line info, so the IXmlLineInfo
    /// cast gives the position of the offending node or attribute.
    /// </summary>
    private static void Fail(XObject location, string file, string message)
    { var info = (IXmlLineInfo)location; throw new ThemePackageException(message, file, info.LineNumber, info.LinePosition); }
}

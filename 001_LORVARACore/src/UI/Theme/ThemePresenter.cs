/*
 * A passive WPF content control that carries display state for its template as dependency
 * properties: text, icon geometry, boolean state flags, a progress value and a corner radius. It
 * never takes focus or hit tests, and it sets none of these properties itself, so every value
 * comes from whoever sets or binds it. Foreground and font follow the current application
 * resources by key.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace LORVARA.Core.UI.Theme;

public sealed class ThemePresenter : ContentControl
{
    public static readonly DependencyProperty TitleProperty = Register(nameof(Title), string.Empty);
    public static readonly DependencyProperty DescriptionProperty = Register(nameof(Description), string.Empty);
    public static readonly DependencyProperty RoleProperty = Register(nameof(Role), string.Empty);
    /// <summary>
    /// Registered without metadata, so its default is null.
    /// </summary>
    public static readonly DependencyProperty IconDataProperty = DependencyProperty.Register(nameof(IconData), typeof(Geometry), typeof(ThemePresenter));
    public static readonly DependencyProperty IsPressedProperty = Register(nameof(IsPressed), false);
    public static readonly DependencyProperty IsSelectedProperty = Register(nameof(IsSelected), false);
    public static readonly DependencyProperty IsCheckedProperty = Register(nameof(IsChecked), false);
    public static readonly DependencyProperty IsExpandedProperty = Register(nameof(IsExpanded), false);
    public static readonly DependencyProperty IsInvalidProperty = Register(nameof(IsInvalid), false);
    public static readonly DependencyProperty IsHighlightedProperty = Register(nameof(IsHighlighted), false);
    public static readonly DependencyProperty IsDangerProperty = Register(nameof(IsDanger), false);
    public static readonly DependencyProperty IsGlassProperty = Register(nameof(IsGlass), false);
    public static readonly DependencyProperty HasFocusProperty = Register(nameof(HasFocus), false);
    public static readonly DependencyProperty IsHoveredProperty = Register(nameof(IsHovered), false);
    public static readonly DependencyProperty ProgressProperty = Register(nameof(Progress), 0.0);
    public static readonly DependencyProperty CornerRadiusProperty = Register(nameof(CornerRadius), new CornerRadius(3));

    public ThemePresenter()
    {
        // With focus and hit testing off, input goes to the elements beneath. The control never
        // updates IsPressed, IsHovered or HasFocus itself.
        Focusable = false;
        IsHitTestVisible = false;
        // These are dynamic resource references, so replacing the keys in resources recolors
        // existing presenters. A missing key leaves the property at its inherited or default
        // value.
        SetResourceReference(ForegroundProperty, "ColorBrush1");
        SetResourceReference(FontFamilyProperty, "LaunchFontFamily");
    }

    /// <summary>
    /// The wrappers only forward to GetValue and SetValue. Bindings, styles and templates write the
    /// property directly, so any logic added in a setter would be skipped.
    /// </summary>
    public string Title
    {
        get => (string)GetValue(TitleProperty);
        set => SetValue(TitleProperty, value);
    }

    public string Description
    {
        get => (string)GetValue(DescriptionProperty);
        set => SetValue(DescriptionProperty, value);
    }

    public string Role
    {
        get => (string)GetValue(RoleProperty);
        set => SetValue(RoleProperty, value);
    }

    public Geometry? IconData
    {
        get => (Geometry?)GetValue(IconDataProperty);
        set => SetValue(IconDataProperty, value);
    }

    public bool IsPressed
    {
        get => (bool)GetValue(IsPressedProperty);
        set => SetValue(IsPressedProperty, value);
    }

    public bool IsSelected
    {
        get => (bool)GetValue(IsSelectedProperty);
        set => SetValue(IsSelectedProperty, value);
    }

    public bool IsChecked
    {
        get => (bool)GetValue(IsCheckedProperty);
        set => SetValue(IsCheckedProperty, value);
    }

    public bool IsExpanded
    {
        get => (bool)GetValue(IsExpandedProperty);
        set => SetValue(IsExpandedProperty, value);
    }

    public bool IsInvalid
    {
        get => (bool)GetValue(IsInvalidProperty);
        set => SetValue(IsInvalidProperty, value);
    }

    public bool IsHighlighted
    {
        get => (bool)GetValue(IsHighlightedProperty);
        set => SetValue(IsHighlightedProperty, value);
    }

    public bool IsDanger
    {
        get => (bool)GetValue(IsDangerProperty);
        set => SetValue(IsDangerProperty, value);
    }

    public bool IsGlass
    {
        get => (bool)GetValue(IsGlassProperty);
        set => SetValue(IsGlassProperty, value);
    }

    public bool HasFocus
    {
        get => (bool)GetValue(HasFocusProperty);
        set => SetValue(HasFocusProperty, value);
    }

    public bool IsHovered
    {
        get => (bool)GetValue(IsHoveredProperty);
        set => SetValue(IsHoveredProperty, value);
    }

    /// <summary>
    /// Any double is accepted; nothing here coerces or range-checks it.
    /// </summary>
    public double Progress
    {
        get => (double)GetValue(ProgressProperty);
        set => SetValue(ProgressProperty, value);
    }

    public CornerRadius CornerRadius
    {
        get => (CornerRadius)GetValue(CornerRadiusProperty);
        set => SetValue(CornerRadiusProperty, value);
    }

    /// <summary>
    /// The property type is T, inferred from the default, so the literal must match the wrapper
    /// exactly: 0.0 for Progress, not 0, or the getter's cast fails. The metadata sets no layout or
    /// render flags, so changes reach the screen only through template bindings or triggers.
    /// </summary>
    private static DependencyProperty Register<T>(string name, T value) => DependencyProperty.Register(
        name,
        typeof(T),
        typeof(ThemePresenter),
        new FrameworkPropertyMetadata(value));
}

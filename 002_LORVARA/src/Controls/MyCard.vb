Namespace LORVARA
''' <summary>
''' 卡片：左上角是标题，内容放在标题下方（内容自己留出上边距）。
''' IsSwapped 为 True 时折叠，只显示标题；点击标题展开或折叠。
''' </summary>
Public Class MyCard
    Inherits Grid

    ''' <summary>
    ''' The title sits in the Grid's top-left; content children share the same cell, which is why
    ''' they leave their own top margin.
    ''' </summary>
    Private ReadOnly LabTitle As New TextBlock With {
        .Margin = New Thickness(15, 12, 15, 12), .FontSize = 14, .FontWeight = FontWeights.Bold,
        .VerticalAlignment = VerticalAlignment.Top, .HorizontalAlignment = HorizontalAlignment.Left, .Cursor = Cursors.Hand}

    Public Sub New()
        SetResourceReference(BackgroundProperty, "ColorBrushWhite")
        MinHeight = 42
        ' ZIndex 1 keeps the title above any content overlapping it, so it stays clickable.
        Panel.SetZIndex(LabTitle, 1)
        Children.Add(LabTitle)
        AddHandler LabTitle.MouseLeftButtonUp, Sub() IsSwapped = Not IsSwapped
    End Sub

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            LabTitle.Text = value
        End Set
    End Property

    Private _IsSwapped As Boolean = False
    ''' <summary>是否折叠。</summary>
    Public Property IsSwapped As Boolean
        Get
            Return _IsSwapped
        End Get
        Set(value As Boolean)
            ' No early return on equal values: each set re-applies visibility to every child
            ' except the title, so expanding shows all content, even children hidden elsewhere.
            _IsSwapped = value
            For Each Child As UIElement In Children
                If Child IsNot LabTitle Then Child.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Removals are ignored; only a newly added non-title child is collapsed while the card is
    ''' folded.
    ''' </summary>
    Protected Overrides Sub OnVisualChildrenChanged(visualAdded As DependencyObject, visualRemoved As DependencyObject)
        MyBase.OnVisualChildrenChanged(visualAdded, visualRemoved)
        ' XAML 先设置 IsSwapped 再加入内容，所以内容加入时按当前状态折叠
        If _IsSwapped AndAlso visualAdded IsNot Nothing AndAlso visualAdded IsNot LabTitle Then CType(visualAdded, UIElement).Visibility = Visibility.Collapsed
    End Sub

End Class
End Namespace

Namespace LORVARA
''' <summary>
''' 只有一个图标的按钮。
''' </summary>
Public Class MyIconButton
    Inherits MyButton

    Public Sub New()
        ' Transparent rather than empty, so the whole button area responds to clicks.
        Background = Brushes.Transparent
        BorderThickness = New Thickness(0)
        Padding = New Thickness(5)
    End Sub

    Private _Logo As String = ""
    ''' <summary>图标的路径数据。</summary>
    Public Property Logo As String
        Get
            Return _Logo
        End Get
        Set(value As String)
            _Logo = value
            ' Each set builds a new Path from the string, and Geometry.Parse throws on invalid
            ' path data; the fill follows the ColorBrush1 resource.
            Dim Icon As New Shapes.Path With {.Data = Geometry.Parse(value), .Stretch = Stretch.Uniform}
            Icon.SetResourceReference(Shapes.Shape.FillProperty, "ColorBrush1")
            Content = Icon
        End Set
    End Property

End Class
End Namespace

Namespace LORVARA
''' <summary>
''' 一段带底色的说明文字。
''' </summary>
Public Class MyHint
    Inherits Border

    Private ReadOnly LabText As New TextBlock With {.TextWrapping = TextWrapping.Wrap}

    ''' <summary>
    ''' Colors are resource references, so background and text follow theme changes; the text wraps
    ''' inside the 13/8 padding.
    ''' </summary>
    Public Sub New()
        Child = LabText
        Padding = New Thickness(13, 8, 13, 8)
        CornerRadius = New CornerRadius(6)
        SetResourceReference(BackgroundProperty, "ColorBrushBlue2")
        LabText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushBlue1")
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

End Class
End Namespace

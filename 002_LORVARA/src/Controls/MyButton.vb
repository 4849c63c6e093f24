Namespace LORVARA
''' <summary>
''' 按钮。Click 的参数是松开左键的鼠标事件；用键盘按下时是一个模拟的左键事件。
''' </summary>
Public Class MyButton
    Inherits Button

    Public Enum ColorState
        Normal
        Highlight
        Red
    End Enum

    ''' <summary>
    ''' Shadows the base Click so subscribers through MyButton get mouse arguments; the base routed
    ''' Click is still raised by MyBase.OnClick.
    ''' </summary>
    Public Shadows Event Click(sender As Object, e As MouseButtonEventArgs)

    ''' <summary>按钮上的文字。</summary>
    Public Property Text As String
        Get
            Return CStr(Content)
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property

    Private _ColorType As ColorState = ColorState.Normal
    ''' <summary>颜色：普通、主题色或红色。</summary>
    Public Property ColorType As ColorState
        Get
            Return _ColorType
        End Get
        Set(value As ColorState)
            ' Setting the same value returns early, so resource references are not re-applied.
            If _ColorType = value Then Return
            _ColorType = value
            If value = ColorState.Normal Then
                ' Normal clears the local values so the style's brushes apply again.
                ClearValue(BackgroundProperty)
                ClearValue(BorderBrushProperty)
                ClearValue(ForegroundProperty)
            Else
                ' Highlight uses ColorBrush2 and Red uses ColorBrushRedLight; as resource
                ' references they follow theme changes.
                Dim Brush = If(value = ColorState.Highlight, "ColorBrush2", "ColorBrushRedLight")
                SetResourceReference(BackgroundProperty, Brush)
                SetResourceReference(BorderBrushProperty, Brush)
                Foreground = Brushes.White
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the mouse arguments only while the base mouse-up handler runs, so OnClick can pass
    ''' them on.
    ''' </summary>
    Private MouseArgs As MouseButtonEventArgs = Nothing
    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        ' 松开左键时基类会调用 OnClick
        MouseArgs = e
        ' Finally clears the field even if a Click handler throws, so a later keyboard click does
        ' not reuse stale mouse arguments.
        Try
            MyBase.OnMouseLeftButtonUp(e)
        Finally
            MouseArgs = Nothing
        End Try
    End Sub

    Protected Overrides Sub OnClick()
        MyBase.OnClick()
        ' Keyboard and other non-mouse clicks arrive with MouseArgs Nothing, so a synthetic
        ' left-button event stamped with the current tick count is built.
        RaiseEvent Click(Me, If(MouseArgs, New MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Left)))
    End Sub

End Class
End Namespace

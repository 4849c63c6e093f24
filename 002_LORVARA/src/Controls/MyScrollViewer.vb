Namespace LORVARA
''' <summary>
''' 滚动区域。CanScroll 为 False 时不响应滚轮，滚轮交给外层。
''' </summary>
Public Class MyScrollViewer
    Inherits ScrollViewer

    Public Property CanScroll As Boolean = True

    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        ' Skipping the base leaves the wheel event unhandled, so it keeps bubbling to an outer
        ' ScrollViewer.
        If CanScroll Then MyBase.OnMouseWheel(e)
    End Sub

End Class
End Namespace

Namespace LORVARA
''' <summary>
''' 滑动条。
''' </summary>
Public Class MySlider
    Inherits Slider
End Class
End Namespace

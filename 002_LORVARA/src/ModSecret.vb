Namespace LORVARA
''' <summary>
''' 界面用到的固定颜色，与 Application.xaml 中的同名画刷一致。
''' </summary>
Public Module ModSecret

    ''' <summary>与 ColorBrushGray3 相同。</summary>
    Public ReadOnly ColorGray3 As Color = Color.FromRgb(140, 140, 140)

End Module
End Namespace

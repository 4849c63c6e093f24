Namespace LORVARA
''' <summary>
''' 复选框。
''' </summary>
Public Class MyCheckBox
    Inherits CheckBox

    Public Property Text As String
        Get
            Return CStr(Content)
        End Get
        Set(value As String)
            Content = value
        End Set
    End Property

    ''' <summary>是否勾选。</summary>
    Public Shadows Property Checked As Boolean
        Get
            ' IsChecked is nullable; the indeterminate state (Nothing) and False both read as
            ' False here.
            Return IsChecked = True
        End Get
        Set(value As Boolean)
            ' Setting through this property only ever yields True or False, never the
            ' indeterminate state.
            IsChecked = value
        End Set
    End Property

End Class
End Namespace

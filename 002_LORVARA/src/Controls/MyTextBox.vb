Namespace LORVARA
''' <summary>
''' 输入框。外观见 Application.xaml：上方显示 Label，内容为空时显示 Hint。
''' 设置了 Setup 时，用户修改的内容立即写入该设置（AniControlEnabled 大于 0 时不写入）。
''' </summary>
Public Class MyTextBox
    Inherits TextBox

    ''' <summary>
    ''' Registered as dependency properties so the template in Application.xaml can bind Hint and
    ''' Label; both default to an empty string.
    ''' </summary>
    Public Shared ReadOnly HintProperty As DependencyProperty =
        DependencyProperty.Register("Hint", GetType(String), GetType(MyTextBox), New PropertyMetadata(""))
    Public Shared ReadOnly LabelProperty As DependencyProperty =
        DependencyProperty.Register("Label", GetType(String), GetType(MyTextBox), New PropertyMetadata(""))
    ''' <summary>
    ''' Defaults to True, so border highlighting is on unless turned off.
    ''' </summary>
    Public Shared ReadOnly IsMouseFocusedProperty As DependencyProperty =
        DependencyProperty.Register("IsMouseFocused", GetType(Boolean), GetType(MyTextBox), New PropertyMetadata(True))

    ''' <summary>内容为空时显示的提示文字。</summary>
    Public Property Hint As String
        Get
            Return CStr(GetValue(HintProperty))
        End Get
        Set(value As String)
            SetValue(HintProperty, value)
        End Set
    End Property

    ''' <summary>显示在输入框上方的说明。</summary>
    Public Property Label As String
        Get
            Return CStr(GetValue(LabelProperty))
        End Get
        Set(value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property

    ''' <summary>鼠标移入时是否高亮边框。</summary>
    Public Property IsMouseFocused As Boolean
        Get
            Return CBool(GetValue(IsMouseFocusedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsMouseFocusedProperty, value)
        End Set
    End Property

    ''' <summary>对应的设置项。</summary>
    Public Property Setup As String = ""

    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        ' The base call raises TextChanged before the setting is written, so page handlers of that
        ' event still read the old setting value.
        MyBase.OnTextChanged(e)
        ' Writes on every change, keystroke by keystroke; text set by code while AniControlEnabled
        ' is above 0 is not saved.
        If AniControlEnabled = 0 AndAlso Setup <> "" Then Settings.Set(Setup, Text)
    End Sub

End Class
End Namespace

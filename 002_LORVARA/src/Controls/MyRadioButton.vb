Namespace LORVARA
''' <summary>
''' 单选按钮。选中时取消同一容器中其他 MyRadioButton 的选中。
''' </summary>
Public Class MyRadioButton
    Inherits Border

    Private ReadOnly LabText As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}

    ''' <summary>变为选中时触发。</summary>
    Public Event Check(sender As Object, raiseByMouse As Boolean)

    Public Sub New()
        Child = LabText
        Padding = New Thickness(14, 6, 14, 6)
        CornerRadius = New CornerRadius(4)
        Cursor = Cursors.Hand
        ' Applies the unchecked look at creation, since the setter never runs for the default
        ' False.
        RefreshColor()
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

    Private _Checked As Boolean = False
    Public Property Checked As Boolean
        Get
            Return _Checked
        End Get
        Set(value As Boolean)
            ' Changes set from code report raiseByMouse False to Check handlers.
            SetChecked(value, False, False)
        End Set
    End Property

    ''' <summary>
    ''' 设置选中状态。变为选中时取消同一容器中其他项的选中，并触发 Check。
    ''' </summary>
    ''' <param name="User">是否由用户操作引起，作为 Check 的 raiseByMouse。</param>
    ''' <param name="Anime">是否播放动画；这一版直接切换。</param>
    Public Sub SetChecked(Value As Boolean, User As Boolean, Anime As Boolean)
        ' The equality check ends the recursion: an unchecked sibling returns at the next test
        ' without walking the group again, and re-checking a checked button raises no Check.
        If _Checked = Value Then Return
        _Checked = Value
        RefreshColor()
        If Not Value Then Return
        ' Only siblings in the same Panel are unchecked; if the parent is not a Panel, no others
        ' are touched.
        Dim Group = TryCast(Parent, Panel)
        If Group IsNot Nothing Then
            For Each Other In Group.Children.OfType(Of MyRadioButton)()
                If Other IsNot Me Then Other.SetChecked(False, User, Anime)
            Next
        End If
        ' Check fires after the siblings are cleared, and only on a change to True.
        RaiseEvent Check(Me, User)
    End Sub

    Private Sub RefreshColor()
        If _Checked Then
            SetResourceReference(BackgroundProperty, "ColorBrush2")
            LabText.Foreground = Brushes.White
        Else
            ' 透明而非空白，整个按钮都能点击
            Background = Brushes.Transparent
            LabText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        End If
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        ' A click always checks and never toggles off; clicking an already checked button does
        ' nothing.
        SetChecked(True, True, True)
    End Sub

End Class

''' <summary>
''' 横向排列的一组 MyRadioButton。
''' </summary>
Public Class MyRadioButtonGroup
    Inherits StackPanel

    Public Sub New()
        Orientation = Orientation.Horizontal
    End Sub

End Class
End Namespace

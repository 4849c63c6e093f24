Namespace LORVARA
''' <summary>
''' 下拉框。设置了 Setup 时，用户选中的项立即写入该设置（AniControlEnabled 大于 0 时不写入）：
''' 有 Tag 的项写入 Tag，否则写入序号。
''' </summary>
Public Class MyComboBox
    Inherits ComboBox

    ''' <summary>对应的设置项。</summary>
    Public Property Setup As String = ""

    Private _Label As String = ""
    ''' <summary>说明文字，没有设置 ToolTip 时作为 ToolTip 显示。</summary>
    Public Property Label As String
        Get
            Return _Label
        End Get
        Set(value As String)
            _Label = value
            If ToolTip Is Nothing Then ToolTip = value
        End Set
    End Property

    Private Function ItemValue(Index As Integer) As String
        Dim Item = TryCast(Items(Index), FrameworkElement)
        ' Items without a FrameworkElement Tag fall back to their position: a Tag of "zh" gives
        ' "zh", while an untagged third item gives "2".
        Return If(Item?.Tag IsNot Nothing, CStr(Item.Tag), CStr(Index))
    End Function

    ''' <summary>选中与设置值对应的项。</summary>
    Public Sub SelectValue(Value As Object)
        ' Compares as strings; when nothing matches, the selection is left unchanged.
        For i = 0 To Items.Count - 1
            If ItemValue(i) = CStr(Value) Then
                SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' SelectedIndex is -1 when the selection is cleared, and then nothing is written.
    ''' </summary>
    Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
        ' 先写入设置，页面的 SelectionChanged 处理中读到的就是新值
        If AniControlEnabled = 0 AndAlso Setup <> "" AndAlso SelectedIndex >= 0 Then Settings.Set(Setup, ItemValue(SelectedIndex))
        MyBase.OnSelectionChanged(e)
    End Sub

End Class

''' <summary>
''' Used as items whose Tag carries the setting value read by ItemValue.
''' </summary>
Public Class MyComboBoxItem
    Inherits ComboBoxItem
End Class
End Namespace

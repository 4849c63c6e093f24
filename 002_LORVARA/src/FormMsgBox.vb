Namespace LORVARA
''' <summary>
''' MyMsgBox 与 MyMsgBoxServerAdd 的弹窗，只在界面线程上调用。
''' </summary>
Public Class FormMsgBox
    Inherits Window

    ''' <summary>
    ''' Private, so boxes are built only through ShowMsgBox and ShowServerAdd; the window sizes to
    ''' its content within 320 to 560 pixels wide.
    ''' </summary>
    Private Sub New(Title As String, Content As UIElement)
        Me.Title = Title
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        MinWidth = 320
        MaxWidth = 560
        SetResourceReference(BackgroundProperty, "ColorBrushWhite")
        ' With the main window absent or hidden, the box has no owner and centers on the screen.
        If FrmMain IsNot Nothing AndAlso FrmMain.IsVisible Then
            Owner = FrmMain
            WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If
        Me.Content = New Border With {.Padding = New Thickness(22, 18, 22, 16), .Child = Content}
    End Sub

    ''' <summary>
    ''' 按钮一行，靠右排列；点击后以按钮序号（从 1 开始）关闭弹窗。
    ''' </summary>
    Private Function ButtonRow(Buttons As String(), IsWarn As Boolean, HighLight As Boolean, OnClick As Action(Of Integer)) As StackPanel
        Dim Row As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 18, 0, 0)}
        For i = 0 To Buttons.Length - 1
            ' Empty entries are skipped but keep their place in the numbering: {"A", "", "C"}
            ' shows two buttons that return 1 and 3.
            If String.IsNullOrEmpty(Buttons(i)) Then Continue For
            Dim Index = i + 1
            Dim Btn As New MyButton With {.Text = Buttons(i), .MinWidth = 80, .Height = 32, .Padding = New Thickness(14, 0, 14, 0), .Margin = New Thickness(8, 0, 0, 0)}
            ' Only button 1 can be highlighted, in red when IsWarn; if the first entry is empty,
            ' no button is highlighted.
            If Index = 1 AndAlso HighLight Then Btn.ColorType = If(IsWarn, MyButton.ColorState.Red, MyButton.ColorState.Highlight)
            ' Index is declared per iteration, so each handler captures its own number.
            AddHandler Btn.Click, Sub() OnClick(Index)
            Row.Children.Add(Btn)
        Next
        Return Row
    End Function

    Public Shared Function ShowMsgBox(Caption As String, Title As String, Buttons As String(), IsWarn As Boolean, HighLight As Boolean) As Integer
        Dim Pan As New StackPanel
        Dim LabCaption As New TextBlock With {.Text = Caption, .TextWrapping = TextWrapping.Wrap, .FontSize = 14}
        LabCaption.SetResourceReference(TextBlock.ForegroundProperty, If(IsWarn, "ColorBrushRedLight", "ColorBrushGray1"))
        Pan.Children.Add(LabCaption)
        Dim Box As New FormMsgBox(Title, Pan)
        ' 直接关闭弹窗时视为点击了最后一个按钮
        Dim Result As Integer = Array.FindLastIndex(Buttons, Function(b) Not String.IsNullOrEmpty(b)) + 1
        ' Example for the default above: {"确定", "取消"} gives 2; with no non-empty entry
        ' FindLastIndex returns -1 and the result is 0.
        Pan.Children.Add(Box.ButtonRow(Buttons, IsWarn, HighLight, Sub(Index)
                                                                       Result = Index
                                                                       Box.Close()
                                                                   End Sub))
        ' ShowDialog blocks until the box closes; Result is then either the default or the index
        ' set by the click handler.
        Box.ShowDialog()
        Return Result
    End Function

    Public Shared Function ShowServerAdd(Title As String, Caption As String, Button1 As String, Button2 As String) As MyMsgBoxServerAddResult
        Dim Pan As New StackPanel
        If Caption <> "" Then Pan.Children.Add(New TextBlock With {.Text = Caption, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 10)})
        ' These boxes have no Setup, so typing in them writes no settings.
        Dim TextName As New MyTextBox With {.Label = "名称", .Hint = "Minecraft 服务器", .Margin = New Thickness(0, 0, 0, 10)}
        Dim TextAddress As New MyTextBox With {.Label = "地址", .Hint = "例如 mc.example.com 或 127.0.0.1:25565"}
        Pan.Children.Add(TextName)
        Pan.Children.Add(TextAddress)
        Dim Box As New FormMsgBox(Title, Pan)
        ' Stays Nothing unless button 1 is clicked; button 2 or closing the window returns
        ' Nothing.
        Dim Result As MyMsgBoxServerAddResult = Nothing
        Pan.Children.Add(Box.ButtonRow({Button1, Button2}, False, True, Sub(Index)
                                                                            ' Name and address are returned exactly as typed,
                                                                            ' without trimming or checking.
                                                                            If Index = 1 Then Result = New MyMsgBoxServerAddResult With {.Name = TextName.Text, .Address = TextAddress.Text}
                                                                            Box.Close()
                                                                        End Sub))
        Box.ShowDialog()
        Return Result
    End Function

End Class
End Namespace

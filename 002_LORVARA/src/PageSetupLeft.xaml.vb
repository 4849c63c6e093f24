Namespace LORVARA
''' <summary>
''' “设置”标签的左侧：设置页的入口，以及左下角的「初始化本页设置」。
''' </summary>
Public Class PageSetupLeft

    Private FrmSetupSecret As PageSetupSecret = Nothing

    ''' <summary>
    ''' 把设置页显示在右侧。
    ''' </summary>
    Public Sub PageChange()
        ' Created on first use and kept, so the page and its state survive switching away and
        ' back.
        If FrmSetupSecret Is Nothing Then FrmSetupSecret = New PageSetupSecret
        FrmMain.PageChangeRight(FrmSetupSecret)
    End Sub

    Private Sub BtnReset_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnReset.Click
        ' Before the page has been shown once there is nothing to reset, but the hint still
        ' appears.
        FrmSetupSecret?.Reset()
        Hint("已初始化本页设置。", HintType.Green)
    End Sub

End Class
End Namespace

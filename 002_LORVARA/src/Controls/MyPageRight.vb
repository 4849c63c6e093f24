Namespace LORVARA
''' <summary>
''' 右侧页面：由主窗口显示在右侧，显示时触发 PageEnter，被换下时触发 PageExit。
''' </summary>
Public Class MyPageRight
    Inherits UserControl

    ''' <summary>页面标题。</summary>
    Public Property Title As String = ""

    ''' <summary>
    ''' Raised only through PageOnEnter and PageOnExit, which FormMain.PageChangeRight calls when
    ''' this page is swapped in or out.
    ''' </summary>
    Public Event PageEnter()
    Public Event PageExit()

    ''' <summary>由主窗口在显示本页时调用。</summary>
    Public Sub PageOnEnter()
        RaiseEvent PageEnter()
    End Sub

    ''' <summary>由主窗口在换下本页时调用。</summary>
    Public Sub PageOnExit()
        RaiseEvent PageExit()
    End Sub

End Class
End Namespace

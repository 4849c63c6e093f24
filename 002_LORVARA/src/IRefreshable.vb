Namespace LORVARA
''' <summary>
''' 可以重新读取设置并刷新显示的页面。
''' </summary>
Public Interface IRefreshable
    Sub Refresh()
End Interface
End Namespace

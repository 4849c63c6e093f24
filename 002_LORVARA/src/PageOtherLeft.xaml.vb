Namespace LORVARA
''' <summary>
''' “更多”标签的左侧：子页面的入口列表。
''' </summary>
Public Class PageOtherLeft

    ''' <summary>当前的子页面。</summary>
    Public PageID As FormMain.PageSubType = FormMain.PageSubType.Default
    ''' <summary>已经创建的右侧页面。</summary>
    Private ReadOnly Pages As New Dictionary(Of FormMain.PageSubType, MyPageRight)

    Private Sub Item_Check(sender As Object, raiseByMouse As Boolean) Handles ItemRemotePlay.Check, ItemChat.Check, ItemServerList.Check, ItemServerManager.Check, ItemCloud.Check, ItemWeb.Check
        ' PageChange 选中入口时不是用户操作，不再重复切换
        If raiseByMouse Then PageChange(ItemType(sender))
    End Sub

    Private Shared Function ItemType(Item As FrameworkElement) As FormMain.PageSubType
        ' Tag must hold the exact name of a PageSubType member; Enum.Parse throws on anything
        ' else.
        Return [Enum].Parse(Of FormMain.PageSubType)(CStr(Item.Tag))
    End Function

    ''' <summary>
    ''' 切换子页面：选中它的入口，并把它的页面显示在右侧。
    ''' </summary>
    Public Sub PageChange(SubType As FormMain.PageSubType)
        Dim Items = PanItems.Children.OfType(Of MyRadioButton)().ToList()
        ' Default means restore: use the last chosen sub-page if there is one, otherwise the first
        ' entry in PanItems. Items(0) throws if the panel holds no radio buttons.
        If SubType = FormMain.PageSubType.Default Then SubType = If(PageID = FormMain.PageSubType.Default, ItemType(Items(0)), PageID)
        PageID = SubType
        For Each Item In Items
            ' Every entry is set on each call, so only entries whose Tag matches SubType stay
            ' checked.
            Item.SetChecked(ItemType(Item) = SubType, False, False)
        Next
        ' Each page is created once and reused. A Nothing from CreatePage is cached as well, so
        ' that sub-type keeps an empty right side without CreatePage being called again.
        If Not Pages.ContainsKey(SubType) Then Pages(SubType) = CreatePage(SubType)
        FrmMain.PageChangeRight(Pages(SubType))
    End Sub

    ''' <summary>
    ''' 新建子页面的右侧页面。没有页面的百宝箱（DownloadMod）返回 Nothing：右侧不显示内容。
    ''' </summary>
    Private Function CreatePage(SubType As FormMain.PageSubType) As MyPageRight
        Select Case SubType
            Case FormMain.PageSubType.DownloadDataPack : Return New PageRemotePlay
            Case FormMain.PageSubType.OtherChat : Return New PageChat
            Case FormMain.PageSubType.DownloadShader : Return New PageCloudAccount
            Case FormMain.PageSubType.OtherWeb : Return New PageWebView
            Case FormMain.PageSubType.DownloadResourcePack : Return New PageServerMain
            Case FormMain.PageSubType.ServerManager : Return New PageServerManager
            Case Else
                Return Nothing
        End Select
    End Function

End Class
End Namespace

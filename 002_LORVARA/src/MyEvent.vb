' Dispatches events by type name: TryStartEvent wraps one string, calls StartEvent and logs any
' exception instead of rethrowing it, while StartEvent sends "link" or "lang" to a handler and
' throws on other types.
Namespace LORVARA
Public Class MyEvent
    ''' <summary>
    ''' 开始一个事件。
    ''' </summary>
    Public Shared Sub TryStartEvent(Type As String, Data As String)
        Try
            StartEvent(Type, {Data})
        Catch ex As Exception
            Log(ex, $"尝试执行事件时出错（{Data}）")
        End Try
    End Sub
    ''' <summary>
    ''' 开始一个事件（不捕获错误）。
    ''' </summary>
    Public Shared Sub StartEvent(Type As String, Data As String())
        Select Case Type
            Case "link"
                OpenWebsite(Data(0))
            Case "lang"
                SetLang(Data(0))
            Case Else
                Throw New ArgumentOutOfRangeException("未知事件类型：" & Type)
        End Select
        ' Reached only when a handler returns normally, so failed or unknown events are not logged
        ' here.
        Log($"[Event] 已执行事件：{Data(0)}")
    End Sub

End Class
End Namespace

' Keeps a growing text buffer: Append adds streamed pieces and SetText replaces it, and after each
' change the whole buffer is re-rendered as markdown into Viewer.
Imports System.Windows.Controls

Namespace LORVARA
Public Class AiMessageBubble

    Public FullText As String = ""
    Public Viewer As RichTextBox

    Public Sub Append(ByVal Text As String)
        FullText &= Text
        Refresh()
    End Sub

    Public Sub SetText(ByVal Text As String)
        FullText = Text
        Refresh()
    End Sub

    Private Sub Refresh()
        ' Render or scroll errors are swallowed, so a failing render leaves the previous document
        ' on screen.
        Try
            Viewer.Document = MdRenderer.Render(FullText)
            Viewer.ScrollToEnd()
        Catch
        End Try
    End Sub

End Class
End Namespace

Namespace ClipboardChainNotifier

    ''' <summary>
    ''' Tells the form when the clipboard's contents change. Attached to the form's window with
    ''' AssignHandle; Install starts watching. There is no clipboard-viewer chain here, so the
    ''' clipboard's formats are compared twice a second.
    ''' </summary>
    Public Class ClipboardChangeNotifier
        Inherits NativeWindow

        Public Event ClipboardChanged(ByVal sender As Object, ByVal e As EventArgs)

        Private WithEvents m_Timer As Timer
        Private m_LastFormats As String

        Public Sub Install()
            If m_Timer Is Nothing Then
                m_Timer = New Timer With {.Interval = 500}
                m_LastFormats = GetFormats()
                m_Timer.Start()
            End If
        End Sub

        Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
            Dim formats As String = GetFormats()
            If formats <> m_LastFormats Then
                m_LastFormats = formats
                RaiseEvent ClipboardChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Private Function GetFormats() As String
            Try
                Dim data As IDataObject = Clipboard.GetDataObject()
                If data Is Nothing Then Return ""
                Return String.Join(",", data.GetFormats())
            Catch ex As Exception
                Return m_LastFormats
            End Try
        End Function
    End Class
End Namespace

''' <summary>
''' Carries the stored file name of the clicked recent-file menu entry to ItemClicked handlers.
''' </summary>
Public Class MruItemClickedEventArgs
	Inherits System.EventArgs

	Private m_FileName As String

	Public ReadOnly Property FileName() As String
		Get
			Return m_FileName
		End Get
	End Property

	Public Sub New(ByVal FileName As String)
		m_FileName = FileName
	End Sub

End Class

''' <summary>
''' Raised by MruList when a recent-file entry is clicked.
''' </summary>
Public Delegate Sub MruItemClickedEventHandler(ByVal sender As Object, ByVal e As MruItemClickedEventArgs)

Public Class AddInterfacesDialog

    ''' <summary>
    ''' Holds copies of every interface taken at load, so Cancel can restore edits made in place on
    ''' the shared list.
    ''' </summary>
    Private m_OriginalCollection As New NetworkInterfaceCollection
    ''' <summary>
    ''' Interfaces removed while the dialog is open, kept so Cancel can add them back.
    ''' </summary>
    Private m_DeletedCollection As New NetworkInterfaceCollection
    ''' <summary>
    ''' Interfaces added while the dialog is open, kept so Cancel can remove them again by name.
    ''' </summary>
    Private m_AddedCollection As New NetworkInterfaceCollection
    ''' <summary>
    ''' Set by add and delete, and by edit only when the edit dialog reports a change. It is cleared
    ''' when Cancel undoes the changes, or when OK finds both the original and current lists empty.
    ''' </summary>
    Private m_DirtyFlag As Boolean = False
    Private m_InitialDirectory As String
    Private m_InitialItemIndex As Integer

    ''' <summary>
    ''' Returns a collection of network interfaces that were deleted
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DeletedNetworkInterfaces() As NetworkInterfaceCollection
        Get
            ' This is the live collection. Cancel empties it after restoring the interfaces, so
            ' callers should read it only after OK.
            Return m_DeletedCollection
        End Get
    End Property

    ''' <summary>
    ''' Returns true if any changes were made to the collection of network interfaces
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return m_DirtyFlag
        End Get
    End Property

    ''' <summary>
    ''' Initial directory used by the add/edit form when the user attempts to browse for a config file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InitialDirectory() As String
        Get
            Return m_InitialDirectory
        End Get
        Set(ByVal value As String)
            m_InitialDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets initial item to select
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InitialItemIndex() As Integer
        Get
            Return m_InitialItemIndex
        End Get
        Set(ByVal value As Integer)
            ' -1 or a value at or above the row count selects the first row instead.
            m_InitialItemIndex = value
        End Set
    End Property

    ''' <summary>
    ''' OK button was clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Cancel button was clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Add button was clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        AddInterface()

    End Sub

    ''' <summary>
    ''' Delete button was clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click

        DeleteInterface()

    End Sub

    ''' <summary>
    ''' Edit button was clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click

        EditInterface()

    End Sub

    ''' <summary>
    ''' Paint event of DataGridView occured
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DataGridView1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles DataGridView1.Paint

        ' The label overlaps the grid, so it is redrawn whenever the grid paints to keep it on
        ' top.
        If Me.lblNoInterfaces.Visible Then
            Me.lblNoInterfaces.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' A mouse click occured on the grid - only deselect items that are outside the grid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DataGridView1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DataGridView1.MouseDown

        Dim info As DataGridView.HitTestInfo

        info = DataGridView1.HitTest(e.X, e.Y)

        ' Only a plain left click clears the selection. Ctrl or Shift clicks are left to the grid
        ' for multi-row selection.
        If e.Button = Windows.Forms.MouseButtons.Left And _
           Not ((Control.ModifierKeys And Keys.Control) = Keys.Control Or (Control.ModifierKeys And Keys.Shift) = Keys.Shift) Then

            If info.Equals(DataGridView.HitTestInfo.Nowhere) Then

                DataGridView1.ClearSelection()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Cell double click in datagrid view - show editing dialog
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DataGridView1_CellMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGridView1.CellMouseDoubleClick

        ' This matches the Edit button, which is enabled only for a single selected row.
        If Me.DataGridView1.SelectedRows.Count = 1 Then

            EditInterface()

        End If

    End Sub

    ''' <summary>
    ''' The DataGridView selection changed - adjust delete/edit buttons accordingly
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DataGridView1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridView1.SelectionChanged

        ' Delete works on any number of selected rows, but Edit works on exactly one.
        Me.btnDelete.Enabled = Me.DataGridView1.SelectedRows.Count > 0
        Me.btnEdit.Enabled = Me.DataGridView1.SelectedRows.Count = 1

    End Sub

    ''' <summary>
    ''' Dialog is loading - set up collections for undoing added/deleted/dirty interfaces
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Working with a copy of the network interfaces to allow for cancelling the dialog
        For Each ni As NetworkInterface In NetworkInterfaces.NetworkInterfaceList

            ' The copies must be taken before binding, because the grid and the edit dialogs
            ' modify the shared list directly.
            m_OriginalCollection.Add(New NetworkInterface(ni))

        Next

        ' Bind data
        Me.niBindingSource.DataSource = NetworkInterfaces.NetworkInterfaceList

        ' Show "no interfaces" label if needed
        If Me.niBindingSource.Count = 0 Then

            Me.lblNoInterfaces.Visible = True

        Else

            Me.lblNoInterfaces.Visible = False

            ' Set selected interface
            If m_InitialItemIndex = -1 OrElse m_InitialItemIndex >= Me.niBindingSource.Count Then

                ' There is no usable requested item, so fall back to the first row.
                Me.niBindingSource.Position = 0

            Else

                ' Clear the grid's default selection first so that only the requested row ends up
                ' selected.
                Me.DataGridView1.ClearSelection()

                Me.niBindingSource.Position = m_InitialItemIndex
                Me.DataGridView1.Rows(m_InitialItemIndex).Selected = True

            End If

        End If

        ' Give the grid focus so that arrow keys navigate rows straight away.
        Me.DataGridView1.Select()

    End Sub

    ''' <summary>
    ''' Form is closing - determine whether to set data as dirty (if OK was clicked) or revert back to original
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            ' OK clicked

            If m_DirtyFlag Then
                ' Data was changed

                ' If no data, just exit
                If m_OriginalCollection.Count = 0 And Me.niBindingSource.Count = 0 Then

                    ' With nothing before and nothing now, there are no cfg files to prepare, and
                    ' the caller sees no change.
                    m_DirtyFlag = False
                    Exit Sub

                End If

                ' Need to cycle through all interfaces that use cfg files to make sure 
                ' copies exist in the temp directories (starting in 3.2.0 they should be
                ' copied when the interface is added/modified, but as of 3.2.1 the copying
                ' is deferred until the OK button is pressed in case the user decides not to 
                ' keep the changes)
                For Each ni As NetworkInterface In NetworkInterfaces.NetworkInterfaceList

                    ' Extract cfg file if it does not exist in temp directory or if it was changed and the source file exists
                    If ni.N8000cfg.UseCfg AndAlso ni.N8000cfg.EmbeddedCfg Then

                        ' The temp path is assigned before any extraction below.
                        ni.TempPath = NetworkInterfaces.TempPath

                        ' Each interface has its own folder named after it, for example
                        ' "<TempPath>\Mixer1".
                        If Not My.Computer.FileSystem.DirectoryExists(NetworkInterfaces.TempPath & "\" & ni.InterfaceName) Then
                            ' Directory does not exist yet

                            If Not String.IsNullOrEmpty(ni.N8000cfg.SourceFile) Then

                                ni.GetIRISNetSupportFiles(ni.N8000cfg.SourceFile, ni.N8000cfg.DeviceName)

                            End If

                        Else
                            ' Already exists - check if the embedded cfg changed and the source file is known
                            If ni.N8000cfg.EmbeddedCfgChanged AndAlso Not String.IsNullOrEmpty(ni.N8000cfg.SourceFile) Then

                                ' The backup is taken only once, so it keeps the files from before
                                ' the first change even after several edits.
                                If Not My.Computer.FileSystem.DirectoryExists(NetworkInterfaces.TempPath & "\" & ni.InterfaceName & "OriginalCfg") Then

                                    ' Make a backup copy of the IRIS temp files
                                    My.Computer.FileSystem.CreateDirectory(NetworkInterfaces.TempPath & "\" & ni.InterfaceName & "OriginalCfg")

                                    ' The target folder was just created empty, so copying without
                                    ' overwrite cannot clash with existing files.
                                    My.Computer.FileSystem.CopyDirectory(NetworkInterfaces.TempPath & "\" & ni.InterfaceName, NetworkInterfaces.TempPath & "\" & ni.InterfaceName & "OriginalCfg", False)

                                End If

                                ni.GetIRISNetSupportFiles(ni.N8000cfg.SourceFile, ni.N8000cfg.DeviceName)

                            End If

                        End If

                    End If

                Next

            End If

            ' Only the OK result stops here. Every other result, including closing from the title
            ' bar, falls through to the undo below.
            Exit Sub

        End If

        If m_DirtyFlag Then
            ' Cancel was clicked - undo changes

            ' Re-add items that were deleted
            For Each ni As NetworkInterface In m_DeletedCollection

                ' Deleted items are re-added before added items are removed. An item that was
                ' added and then deleted therefore ends up removed.
                NetworkInterfaces.Add(ni)

            Next

            ' Remove items that were added
            For Each ni As NetworkInterface In m_AddedCollection

                ' Removal is by name, so it depends on interface names staying unique in the list.
                NetworkInterfaces.Remove(ni.InterfaceName)

            Next

            ' Revert any changes made to existing interfaces
            NetworkInterfaces.Reset(m_OriginalCollection)

            m_DeletedCollection.Clear()
            m_DirtyFlag = False

        End If

    End Sub

    ''' <summary>
    ''' Handle key presses
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Dialog_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' KeyPreview is on, so Insert and Delete reach the form even while the grid has focus.
        If e.KeyCode = Keys.Insert Then

            ' Handle insert key 
            e.Handled = True

            AddInterface()

        ElseIf e.KeyCode = Keys.Delete Then

            ' Handle delete key 
            e.Handled = True

            DeleteInterface()

        Else

            ' Other keys pass through so the grid keeps its normal navigation.
            e.Handled = False

        End If


    End Sub

    ''' <summary>
    ''' Add an interface to the collection of selected interfaces
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddInterface()

        Dim dialog As New EditInterfacesDialog

        ' Set properties for adding a new interface
        With dialog

            .InitialDirectory = m_InitialDirectory
            .Editing = False

        End With

        ' The index returned by Add is used as the binding position, so the new row becomes the
        ' current row.
        If dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' OK was clicked

            If dialog.IsDirty Then
                ' Data was changed - add it to our collection of network interfaces 

                Me.niBindingSource.Position = NetworkInterfaces.Add(dialog.NetworkInterface)

                ' Add interface to collection of newly added network interfaces
                m_AddedCollection.Add(dialog.NetworkInterface)

                ' Hide "no interfaces" text if it was visible
                Me.lblNoInterfaces.Visible = False

                ' Set flag to indicate changes were made
                m_DirtyFlag = True

            End If

        End If

        ' Clean up

        dialog.Dispose()

    End Sub

    ''' <summary>
    ''' Removes selected interface(s) from the collection of selected interfaces
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DeleteInterface()

        Dim interfaceName As String

        ' Make sure one or more interfaces are selected
        If Me.DataGridView1.SelectedRows.Count > 0 Then

            ' Add selected interfaces to collection of deleted interfaces
            For Each dgr As DataGridViewRow In Me.DataGridView1.SelectedRows

                ' The name is read from the grid's InterfaceName column and serves as the key for
                ' both lookup and removal.
                interfaceName = dgr.Cells("InterfaceName").Value.ToString

                ' Update list of interfaces that were deleted
                m_DeletedCollection.Add(NetworkInterfaces.GetNetworkInterface(interfaceName))

                ' Delete selected interface(s)
                NetworkInterfaces.Remove(interfaceName)

            Next

            ' If no interfaces are selected after deletion, then select the last row
            If Me.DataGridView1.Rows.Count > 0 AndAlso Me.DataGridView1.SelectedRows.Count = 0 Then

                ' Selecting the last row keeps the Delete and Edit buttons usable after rows are
                ' removed.
                Me.DataGridView1.Rows(Me.DataGridView1.Rows.Count - 1).Selected = True

            ElseIf Me.DataGridView1.Rows.Count = 0 Then
                ' No more interfaces - show the "no interfaces" text

                Me.lblNoInterfaces.Visible = True

            End If

            ' Set flag to indicate changes were made
            m_DirtyFlag = True

        End If

    End Sub

    ''' <summary>
    ''' Edits the selected interface from the collection of selected interfaces
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EditInterface()

        Dim dialog As New EditInterfacesDialog

        With dialog

            ' The binding source's current item is the selected row, because Edit is reached only
            ' with one row selected.
            .NetworkInterface = CType(Me.niBindingSource.Current, NetworkInterface)
            .InitialDirectory = NetworkInterfaces.GetDirectory(.NetworkInterface)

            ' GetDirectory can return Nothing, in which case the dialog's default folder is used.
            If .InitialDirectory Is Nothing Then
                .InitialDirectory = m_InitialDirectory
            End If

            .Editing = True

        End With

        If dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' OK was clicked

            If dialog.IsDirty Then
                ' Data was changed 

                m_DirtyFlag = True

            End If

        End If

        ' Save changes
        NetworkInterfaces.NetworkInterfaceList.Item(Me.niBindingSource.Position) = dialog.NetworkInterface

        ' Sort newly updated interfaces
        NetworkInterfaces.Sort()

        ' Sorting may move the edited interface, so its new index is looked up by object to keep
        ' it selected.
        Me.niBindingSource.Position = NetworkInterfaces.IndexOf(dialog.NetworkInterface)

        dialog.Dispose()

    End Sub

End Class

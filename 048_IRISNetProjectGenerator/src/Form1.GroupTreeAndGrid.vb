' Manages user groups and system blocks through a tree of group names (TreeView2) and a grid of
' the selected group's devices (DataGridView2), keeping both in step with g_usergroups and the
' device fields outputasystemblock and outputbsystemblock in g_RCMDeviceCollection. Tree clicks
' and keyboard moves set g_selectedtreenode, which the delete, rename and add-device commands act
' on, and reload the grid for that group by name. Grid checkbox edits write straight back into the
' matching GroupItem, and system blocks are checked with ValidateSystemBlockGroupitems before a
' change stands. Deleting a group or its last devices calls RenumberSystemBlocks, which keeps
' block numbers running 1, 2, 3 and so on. Every change ends by setting g_dirtyflag and calling
' SaveSnapshot.
Imports DataClasses

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region


    ''' <summary>
    ''' Deletes the group under the tree selection after the user confirms, and clears any device
    ''' output that pointed at it when it is a system block.
    ''' </summary>
    Private Sub DeleteUserGroup()
        If TreeView2.SelectedNode Is Nothing Then Exit Sub
        ' Level 0 nodes are the roots such as "System Blocks" and "Groups", so only their child
        ' group nodes can be deleted.
        If TreeView2.SelectedNode.Level <= 0 Then Exit Sub

        If MessageBox.Show("Do you want to delete the selected group?", "Delete Groups", _
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            'bring back the system blocks selection
            TreeView2.SelectedNode = g_selectedtreenode
            ' The selection is saved before anything is removed, while the group and its rows
            ' still exist.
            SaveSelectedObjects()

            g_lastnode = g_selectedtreenode
            For Each grp As Group In g_usergroups
                ' Groups are matched by display name, which works because AfterLabelEdit refuses
                ' duplicate names.
                If grp.groupname = g_selectedtreenode.Text Then
                    If grp.grouptype = "systemblock" Then
                        'remove all references of this system block in the devices collection
                        For Each dev As RCMDevice In g_RCMDeviceCollection
                            If dev.outputasystemblock = grp.groupnumber Then
                                ' A block number of 0 on a device means that output belongs to no
                                ' system block.
                                dev.outputasystemblock = 0
                            End If
                            If dev.outputbsystemblock = grp.groupnumber Then
                                dev.outputbsystemblock = 0
                            End If
                        Next
                    End If

                    ' The Remove inside For Each is followed at once by Exit For, so the
                    ' enumeration does not go on over the changed collection.
                    g_usergroups.Remove(grp)
                    Exit For
                End If
            Next

            ' Closes the gap left by a deleted system block, so blocks 1, 2 and 3 with block 2
            ' deleted become 1 and 2, and devices that held 3 now hold 2.
            RenumberSystemBlocks()

            'always remove the node
            If Not TreeView2.SelectedNode Is Nothing Then
                ' The node is removed even when no group matched its text, so the tree never keeps
                ' a node for a missing group.
                TreeView2.SelectedNode.Remove()
            End If

            If Not TreeView2.SelectedNode Is Nothing Then
                ' Whatever node the tree selects after the removal becomes the new target, and the
                ' grid is reloaded for it.
                g_selectedtreenode = TreeView2.SelectedNode
                UpdateGroupsDataGridView(g_selectedtreenode.Text)
            End If
            g_dirtyflag = True
            SaveSnapshot()
        End If
    End Sub

    ''' <summary>
    ''' Gives system blocks consecutive numbers from 1 in their order in g_usergroups, and moves
    ''' every device reference along with them.
    ''' </summary>
    Private Sub RenumberSystemBlocks()
        Dim blockNumber As Integer = 1
        For Each grp As Group In g_usergroups
            If grp.grouptype = "systemblock" Then
                For Each gi As GroupItem In grp.groupitems

                    For Each dev As RCMDevice In g_RCMDeviceCollection

                        If dev.outputasystemblock = gi.groupnumber Then
                            dev.outputasystemblock = blockNumber
                        End If
                        If dev.outputbsystemblock = gi.groupnumber Then
                            dev.outputbsystemblock = blockNumber
                        End If
                    Next

                    gi.groupnumber = blockNumber
                Next
                ' User groups are skipped and keep their numbers; only system blocks take part in
                ' the count.
                grp.groupnumber = blockNumber
                blockNumber = blockNumber + 1
            End If
        Next
        ' After the loop blockNumber is one past the last block, so with three system blocks the next new
        ' block gets number 4.
        g_systemblocknumber = blockNumber
    End Sub

    ''' <summary>
    ''' Starts an in-place edit of the selected group's name, which raises BeforeLabelEdit now and
    ''' AfterLabelEdit when the user finishes.
    ''' </summary>
    Private Sub RenameUserGroup()
        If TreeView2.SelectedNode Is Nothing Then Exit Sub
        If TreeView2.SelectedNode.Level <= 0 Then Exit Sub

        ' The tree selection is first reset to g_selectedtreenode, so the edit always acts on the
        ' node the commands target.
        TreeView2.SelectedNode = g_selectedtreenode
        If Not TreeView2.SelectedNode.IsEditing Then
            TreeView2.SelectedNode.BeginEdit()
        End If
    End Sub

    Private Sub TreeView2_BeforeLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView2.BeforeLabelEdit
        'Cancel the label edit action, if so desired.
        If e.Node.Text = "System Blocks" Or e.Node.Text = "Groups" Then
            ' The two root nodes cannot be renamed, because other code finds them by these exact
            ' texts.
            e.CancelEdit = True
        Else
            ' The old name is kept in g_NodeLabel because AfterLabelEdit only receives the new one
            ' and must look up the group by its old name.
            g_NodeLabel = e.Node.Text
        End If
    End Sub

    Private Sub TreeView2_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TreeView2.AfterLabelEdit
        'Cancel the label edit action, if it so desired.
        If e.Label Is Nothing Then Exit Sub

        If e.Label.Length > 0 Then
            'check if name has already been used
            For Each grp As Group In g_usergroups
                ' Any group with the typed name counts as taken, whether it is a user group or a
                ' system block.
                If grp.groupname = e.Label Then
                    e.CancelEdit = True
                    MessageBox.Show("This name has already been used." & vbCr & "Please enter a unique name for this group.", _
                                "Edit Group Name", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    ' Editing restarts on the same node, so the user stays in the editor until
                    ' they give a unique name or cancel.
                    e.Node.BeginEdit()
                    Exit Sub
                End If
            Next

            ' Stop editing the label.
            e.Node.EndEdit(False)

            For Each grp As Group In g_usergroups
                ' The group is found by the name saved in BeforeLabelEdit, and only the first
                ' match is renamed.
                If grp.groupname = g_NodeLabel Then
                    grp.groupname = e.Label
                    Exit For
                End If
            Next
            e.Node.Text = e.Label
            g_dirtyflag = True
            SaveSnapshot()
            SaveSelectedObjects()
        Else
            'Cancel the label edit action
            e.CancelEdit = True
            MessageBox.Show("Invalid group name." & vbCr & "The name cannot be blank.", _
                     "Edit Group Name", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            e.Node.BeginEdit()
        End If
    End Sub

    Private Sub TreeView2_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeView2.NodeMouseDoubleClick
        ' A double-click goes through the same selection path as a single click.
        TreeView2_MouseClicked(e)
    End Sub

    Private Sub TreeView2_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeView2.NodeMouseClick
        TreeView2_MouseClicked(e)
        ' The context menu only appears over a node, since a right-click on blank space leaves
        ' g_selectedtreenode as Nothing.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If Not g_selectedtreenode Is Nothing Then
                ContextMenuStrip2.Show(TreeView2, e.X, e.Y)
            End If
        End If
    End Sub

    Private Sub TreeView2_MouseClicked(ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        ' The grid is reloaded only when a different node is clicked, so clicking the current
        ' group again leaves the grid's row selection as it is.
        If Not g_selectedtreenode Is TreeView2.GetNodeAt(e.X, e.Y) Then
            g_selectedtreenode = TreeView2.GetNodeAt(e.X, e.Y)
            TreeView2.SelectedNode = TreeView2.GetNodeAt(e.X, e.Y)
            UpdateGroupsDataGridView(e.Node.Text)
        End If
        ' Menu items are refreshed on every click, even when the node did not change.
        EnableGroupMenuItems()
    End Sub

    Private Sub TreeView2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TreeView2.KeyDown
        If e.KeyCode = Keys.Delete Then
            ' Marking the key as handled stops the tree from also acting on the Delete key itself.
            e.Handled = True
            DeleteUserGroup()
        Else
            e.Handled = False
        End If
    End Sub

    Private Sub TreeView2_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView2.AfterSelect
        EnableGroupMenuItems()
    End Sub

    Private Sub TreeView2_BeforeSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView2.BeforeSelect
        ' Arrow keys move the node that the group commands act on, as a click does.
        If e.Action = TreeViewAction.ByKeyboard Then g_selectedtreenode = e.Node
    End Sub

    ''' <summary>
    ''' Returns the selected node's position among its siblings, or 0 when nothing is selected, so 0
    ''' can mean either the first node or no selection.
    ''' </summary>
    Private Function GetSelectedTreenode() As Integer
        If Not TreeView2.SelectedNode Is Nothing Then
            Return TreeView2.SelectedNode.Index
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Fills the grid from the group whose name matches: column 0 is the group name, 1 the device
    ''' number, 2 the channel A flag and 3 the channel B flag.
    ''' </summary>
    Private Sub UpdateGroupsDataGridView(ByVal GroupName As String)
        DataGridView2.Rows.Clear()
        Dim cells As Object()
        For Each grp As Group In g_usergroups
            If grp.groupname = GroupName Then
                For Each itm As GroupItem In grp.groupitems
                    cells = New Object() {grp.groupname, itm.devicenumber, itm.includeoutputa, itm.includeoutputb}
                    ' m_LoadingGroupRows is raised around each Add, so CellValueChanged ignores
                    ' the values being loaded and does not write them back or take a snapshot.
                    m_LoadingGroupRows = True : DataGridView2.Rows.Add(cells) : m_LoadingGroupRows = False
                Next
                Exit For
            End If
        Next
        DataGridView2_ClearSelection()
    End Sub

    ''' <summary>
    ''' Same fill as the name overload but picks the group by its position, so index must be a valid
    ''' index into g_usergroups.
    ''' </summary>
    Private Sub UpdateGroupsDataGridView(ByVal index As Integer)
        DataGridView2.Rows.Clear()
        Dim cells As Object()
        For Each itm As GroupItem In g_usergroups(index).groupitems
            cells = New Object() {g_usergroups(index).groupname, itm.devicenumber, itm.includeoutputa, itm.includeoutputb}
            m_LoadingGroupRows = True : DataGridView2.Rows.Add(cells) : m_LoadingGroupRows = False
        Next
        DataGridView2_ClearSelection()
    End Sub

    ''' <summary>
    ''' Writes a checkbox change back to the GroupItem found through the row's group name in column
    ''' 0 and device number in column 1.
    ''' </summary>
    Private Sub DataGridView2_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellValueChanged
        If g_usergroups.Count = 0 OrElse m_LoadingGroupRows Then Exit Sub
        Dim cellValue As Object = DataGridView2.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        ' Only Boolean values go on, which limits handling to the two checkbox columns.
        If cellValue.GetType IsNot GetType(Boolean) Then Exit Sub
        Select Case e.ColumnIndex
            Case 2
                'Include Ch A Outputs checkbox
                For Each grp As Group In g_usergroups
                    If grp.groupname = DataGridView2.Rows(e.RowIndex).Cells(0).Value.ToString Then
                        For Each gi As GroupItem In grp.groupitems
                            If gi.devicenumber = CInt(DataGridView2.Rows(e.RowIndex).Cells(1).Value.ToString) Then
                                gi.includeoutputa = CBool(cellValue)
                                If grp.grouptype = "systemblock" Then
                                    'check if user change is allowed
                                    'if outputa of another sysblock is already selected
                                    'prevent change
                                    Dim isValid As Boolean = ValidateSystemBlockGroupitems(grp)
                                    If isValid = False Then gi.includeoutputa = Not CBool(cellValue)
                                    For Each dev As RCMDevice In g_RCMDeviceCollection
                                        If dev.devicenumber = gi.devicenumber Then
                                            ' Unchecking a valid system block item frees the
                                            ' device's channel A output by setting its block to 0.
                                            If CBool(cellValue) = False And isValid = True Then
                                                dev.outputasystemblock = 0
                                            End If
                                            Exit For
                                        End If
                                    Next
                                    ' Reloading the grid from the group keeps the displayed
                                    ' checkboxes matched to the stored flags after any revert.
                                    UpdateGroupsDataGridView(grp.groupname)
                                End If
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next
            Case 3
                'Include Ch B Outputs checkbox
                For Each grp As Group In g_usergroups
                    If grp.groupname = DataGridView2.Rows(e.RowIndex).Cells(0).Value.ToString Then
                        For Each gi As GroupItem In grp.groupitems
                            If gi.devicenumber = CInt(DataGridView2.Rows(e.RowIndex).Cells(1).Value.ToString) Then
                                gi.includeoutputb = CBool(cellValue)
                                If grp.grouptype = "systemblock" Then
                                    'check if user change is allowed
                                    'if outputb of another sysblock is already selected
                                    'prevent change
                                    Dim isValid As Boolean = ValidateSystemBlockGroupitems(grp)
                                    ' Same revert rule as channel A: an invalid change is undone
                                    ' in the group item.
                                    If isValid = False Then gi.includeoutputb = Not CBool(cellValue)
                                    For Each dev As RCMDevice In g_RCMDeviceCollection
                                        If dev.devicenumber = gi.devicenumber Then
                                            If CBool(cellValue) = False And isValid = True Then
                                                ' Unchecking a valid item frees the device's channel
                                                ' B output.
                                                dev.outputbsystemblock = 0
                                            End If
                                            Exit For
                                        End If
                                    Next
                                    UpdateGroupsDataGridView(grp.groupname)
                                End If
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next
        End Select

        g_dirtyflag = True
        SaveSelectedObjects()
        SaveSnapshot()
    End Sub

    Private Sub DataGridView2_CurrentCellDirtyStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGridView2.CurrentCellDirtyStateChanged
        If DataGridView2.IsCurrentCellDirty Then
            ' Committing at once makes a checkbox click raise CellValueChanged right away instead
            ' of when the cell loses focus.
            DataGridView2.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub DataGridView2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DataGridView2.MouseDown
        Dim hitTest As DataGridView.HitTestInfo = DataGridView2.HitTest(e.X, e.Y)
        ' A plain left click on empty grid space clears the selection; Ctrl or Shift clicks are
        ' left for the grid's own multi-select.
        If e.Button = Windows.Forms.MouseButtons.Left And Not ((Control.ModifierKeys And Keys.Control) = Keys.Control Or (Control.ModifierKeys And Keys.Shift) = Keys.Shift) Then
            If hitTest.Type = DataGridViewHitTestType.None Then
                DataGridView2_ClearSelection()
            End If
        End If

        If e.Button = Windows.Forms.MouseButtons.Right Then
            If hitTest.Type <> DataGridViewHitTestType.ColumnHeader Then
                If Not hitTest Is DataGridView.HitTestInfo.Nowhere And hitTest.RowIndex <> -1 Then
                    'clicked on a row cell
                    If DataGridView2.SelectedRows.Contains(DataGridView2.Rows(hitTest.RowIndex)) = False Then
                        DataGridView2.ClearSelection()
                        DataGridView2.Rows(hitTest.RowIndex).Selected = True
                    End If
                Else
                    'clicked on blank space
                    DataGridView2.ClearSelection()
                End If
                ' The menu opens for any right-click except on the column headers.
                ContextMenuStrip2.Show(DataGridView2, e.X, e.Y)
            End If

        End If
    End Sub

    Private Sub DataGridView2_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridView2.SelectionChanged
        ' Delete commands in the menu, the context menu and the toolbar are enabled only while at
        ' least one row is selected.
        DeleteDeviceToolStripMenuItem.Enabled = (DataGridView2.SelectedRows.Count > 0)
        DeleteDeviceToolStripMenuItem1.Enabled = (DataGridView2.SelectedRows.Count > 0)
        DeleteDeviceToolStripButton.Enabled = (DataGridView2.SelectedRows.Count > 0)

        If TreeView2 Is Nothing Then Exit Sub

        If Not g_selectedtreenode Is Nothing AndAlso g_selectedtreenode.Level > 0 Then
            ' Toggle commands are offered only for nodes under "Groups", so system block items are
            ' never toggled this way; at level 0 or with no target node they keep their current
            ' state.
            If g_selectedtreenode.Parent.Text = "Groups" Then
                ToggleSelectedChAOutputsToolStripMenuItem.Enabled = (DataGridView2.SelectedRows.Count > 0)
                ToggleSelectedChAOutputsToolStripMenuItem1.Enabled = (DataGridView2.SelectedRows.Count > 0)
                ToggleSelectedChBOutputsToolStripMenuItem.Enabled = (DataGridView2.SelectedRows.Count > 0)
                ToggleSelectedChBOutputsToolStripMenuItem1.Enabled = (DataGridView2.SelectedRows.Count > 0)
            Else
                ToggleSelectedChAOutputsToolStripMenuItem.Enabled = False
                ToggleSelectedChAOutputsToolStripMenuItem1.Enabled = False
                ToggleSelectedChBOutputsToolStripMenuItem.Enabled = False
                ToggleSelectedChBOutputsToolStripMenuItem1.Enabled = False
            End If
        End If
    End Sub

    Private Sub DataGridView2_ClearSelection()
        DataGridView2.ClearSelection()
    End Sub

    ''' <summary>
    ''' Flips column index (2 for channel A, 3 for channel B) on every selected row, and each
    ''' assignment raises CellValueChanged, which stores the new flag in the group.
    ''' </summary>
    Private Sub DataGridView2_ToggleOutputs(ByVal index As Integer)
        If DataGridView2.SelectedRows.Count > 0 Then
            Dim r As DataGridViewRow = DataGridView2.SelectedRows(0)
            ' The loop variable takes each selected row in turn, so the value assigned to r on the
            ' line above is not used.
            For Each r In DataGridView2.SelectedRows
                Dim cellValue As Object = r.Cells(index).Value
                If (cellValue.GetType Is GetType(Boolean)) Then
                    cellValue = Not CBool(cellValue)
                    r.Cells(index).Value = cellValue
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds the devices selected in DataGridView1 (device number in column 0) to the group named by
    ''' the target tree node.
    ''' </summary>
    Private Sub DataGridView2_AddDevices()
        If Not DataGridView1.SelectedRows.Count > 0 Then Exit Sub
        If g_selectedtreenode Is Nothing Then Exit Sub

        Dim r As DataGridViewRow = DataGridView1.SelectedRows(0)
        ' alreadyInGroup marks a device already in the group. It is reset after each row, so duplicates are
        ' skipped one by one.
        Dim alreadyInGroup As Boolean = False

        ' Only the first group whose name matches the node text gets the devices.
        For Each grp As Group In g_usergroups
            If grp.groupname = g_selectedtreenode.Text Then

                'add devices
                For Each r In DataGridView1.SelectedRows
                    For Each gi As GroupItem In grp.groupitems
                        If gi.devicenumber = CInt(r.Cells(0).Value) Then
                            alreadyInGroup = True
                            Exit For
                        End If
                    Next
                    If alreadyInGroup = False Then
                        For Each dev As RCMDevice In g_RCMDeviceCollection
                            If dev.devicenumber = CInt(r.Cells(0).Value) Then

                                'add group item with group number
                                Dim groupitm As GroupItem = New GroupItem
                                groupitm.devicenumber = dev.devicenumber
                                groupitm.devicetype = dev.devicetype
                                ' New items start with both outputs included and carry the group's
                                ' number.
                                groupitm.includeoutputa = True
                                groupitm.includeoutputb = True
                                groupitm.groupnumber = grp.groupnumber

                                grp.groupitems.Add(groupitm)

                                ' Only the first device with a matching number is added.
                                Exit For
                            End If
                        Next
                    End If
                    alreadyInGroup = False
                Next

                'system blocks must pass validation before
                'the groups treeview and the groups datagridview are updated
                Dim isValid As Boolean = False
                ' The validation sees the group with the new items already in it.
                If grp.grouptype = "systemblock" Then
                    isValid = ValidateSystemBlockGroupitems(grp)
                End If
                ' Only a user group, or a system block that passed validation, refreshes the tree
                ' and grid and records the change.
                If grp.grouptype = "usergroup" Or isValid Then
                    UpdateGroupsTreeView()
                    UpdateGroupsDataGridView(g_selectedtreenode.Text)
                    g_dirtyflag = True
                    SaveSelectedObjects()
                    SaveSnapshot()
                End If
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Removes the selected grid rows from their groups, then drops groups left empty and rebuilds
    ''' the tree.
    ''' </summary>
    Private Sub DataGridView2_DeleteDevices()
        If DataGridView2.SelectedRows.Count > 0 Then
            ' The selection is saved before any row's group item is removed.
            SaveSelectedObjects()

            Dim r As DataGridViewRow = DataGridView2.SelectedRows(0)
            For Each r In DataGridView2.SelectedRows
                ' Each row gives its own group name and device number, so rows from one group are
                ' handled one at a time.
                RemoveGroupItems(CStr(r.Cells(0).Value), CInt(r.Cells(1).Value))
            Next

            ' A group whose last device was removed is deleted here, and its system block numbers
            ' are then closed up.
            RemoveGroupsWithoutGroupItems()

            UpdateGroupsTreeView()

            g_dirtyflag = True
            SaveSnapshot()
        End If
    End Sub

    ''' <summary>
    ''' Removes one device (index is the device number) from the named group and frees that device's
    ''' block outputs.
    ''' </summary>
    Private Sub RemoveGroupItems(ByVal groupname As String, ByVal index As Integer)
        If g_usergroups.Count > 0 Then
            For Each grp As Group In g_usergroups
                If grp.groupname = groupname Then
                    For Each grpitm As GroupItem In grp.groupitems
                        If grpitm.devicenumber = index Then
                            'free up the system blocks
                            For Each dev As RCMDevice In g_RCMDeviceCollection
                                If dev.devicenumber = index Then
                                    ' Only outputs the item included are reset to 0, so a block
                                    ' reference for an output the item left out is kept.
                                    If grpitm.includeoutputa = True Then dev.outputasystemblock = 0
                                    If grpitm.includeoutputb = True Then dev.outputbsystemblock = 0
                                    Exit For
                                End If
                            Next
                            ' Exit For right after Remove ends the loop before the changed item
                            ' list is enumerated again.
                            grp.groupitems.Remove(grpitm)
                            Exit For
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Removes a device from every group that holds it, at most one item per group, and frees its
    ''' block outputs the same way.
    ''' </summary>
    Private Sub RemoveGroupItems(ByVal index As Integer)
        If g_usergroups.Count > 0 Then
            For Each grp As Group In g_usergroups
                For Each grpitm As GroupItem In grp.groupitems
                    If grpitm.devicenumber = index Then
                        'free up the system blocks
                        For Each dev As RCMDevice In g_RCMDeviceCollection
                            If dev.devicenumber = index Then
                                If grpitm.includeoutputa = True Then dev.outputasystemblock = 0
                                If grpitm.includeoutputb = True Then dev.outputbsystemblock = 0
                                Exit For
                            End If
                        Next
                        grp.groupitems.Remove(grpitm)
                        Exit For
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Deletes every group that has no items, then renumbers the system blocks.
    ''' </summary>
    Private Sub RemoveGroupsWithoutGroupItems()
        If g_usergroups.Count > 0 Then
            Dim removedGroup As Boolean = False
            ' The scan restarts after each removal because the collection cannot be walked on
            ' after a Remove. With groups A (2 items), B (0) and C (0), the first pass removes B,
            ' the second removes C, and the third finds none and ends.
            Do
                For Each grp As Group In g_usergroups
                    If grp.groupitems.Count = 0 Then
                        g_usergroups.Remove(grp)
                        removedGroup = True
                        Exit For
                    Else
                        removedGroup = False
                    End If
                Next
            Loop Until removedGroup = False Or g_usergroups.Count = 0
        End If

        ' Renumbering runs even when no group was removed, so block numbers always end up
        ' consecutive.
        RenumberSystemBlocks()

    End Sub


End Class

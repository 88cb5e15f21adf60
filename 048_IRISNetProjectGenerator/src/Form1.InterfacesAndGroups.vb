Imports System.Xml.Serialization
Imports DataClasses

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Carries out the necessary actions when baud rate is changed. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub m_NetworkInterfaces_DefaultNetworkBaudRateChanged() Handles m_NetworkInterfaces.DefaultNetworkBaudRateChanged
        cboBaudRate.SelectedItem = NetworkInterfaces.DefaultBaudRate
    End Sub

    ''' <summary>
    ''' Carries out the necessary actions when the default network Interface is changed. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub m_NetworkInterfaces_DefaultNetworkInterfaceChanged() Handles m_NetworkInterfaces.DefaultNetworkInterfaceChanged
        cboInterface.SelectedItem = NetworkInterfaces.DefaultNetworkInterface
    End Sub

    ''' <summary>
    ''' Carries out the necessary actions when the Network Interfaces list changes. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub m_NetworkInterfaces_NetworkInterfaceListChanged() Handles m_NetworkInterfaces.NetworkInterfaceListChanged
        Update_cboInterfaces()
    End Sub

    ''' <summary>
    ''' Sets the Network Interfaces combo box contents and enabled state when a change occurs to the Network Interfaces collection. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Update_cboInterfaces()
        'Update the interfaces combo box
        cboInterface.DataSource = NetworkInterfaces.GetNetworkInterfaceList
        cboInterface.Enabled = NetworkInterfaces.NetworkInterfaceList.Count > 0
        If NetworkInterfaces.GetNetworkInterfaceList.Count = 0 Then cboInterface.Text = ""
    End Sub

    ''' <summary>
    ''' Opens the network interfaces dialog.  RCM devices that use an interface deleted in the dialog are detached from it.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub btnConfigureNetworks_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnConfigureInterfaces.Click
        Dim dlg As New AddInterfacesDialog

        With dlg
            .Location = New Point(2, 370)
            .InitialDirectory = g_PROJECTSPATH
            .InitialItemIndex = cboInterface.SelectedIndex
        End With

        If dlg.ShowDialog = DialogResult.OK AndAlso dlg.IsDirty Then

            'Remove the deleted interfaces from any RCM devices that use them
            If dlg.DeletedNetworkInterfaces.Count > 0 Then
                For Each netinterface As NetworkInterface In dlg.DeletedNetworkInterfaces
                    For Each device As RCMDevice In g_RCMDeviceCollection
                        If Not device.networkinterface Is Nothing AndAlso netinterface.InterfaceName = device.networkinterface.InterfaceName Then
                            device.interfaceindex = -1
                            device.networkinterface = Nothing
                        End If
                    Next
                    netinterface = Nothing
                Next
            End If

            'Update the UI
            SaveSelectedObjects()
            SaveSnapshot()
            g_dirtyflag = True
            UpdateUI()
        End If
        dlg.Dispose()
    End Sub

    ''' <summary>
    ''' Removes selected objects from the global collection of RCM devices (g_RCMDeviceCollection).  
    ''' After removing them, any groups that no longer include any RCM devices are removed.  The RCM devices remaining in  
    ''' the global collection of RCM devices (g_RCMDeviceCollection), are then renumbered so there are no gaps.
    ''' The UI is then updated.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveAmplifiers()

        'Save any selected items
        SaveSelectedObjects()

        'Code to remove the RCM devices from the global collection.  This is done before removing any groupitems
        For Each row As DataGridViewRow In DataGridView1.SelectedRows
            ' Exit For right after the Remove is required: continuing to enumerate
            ' g_RCMDeviceCollection after changing it would raise an exception.
            For Each device As RCMDevice In g_RCMDeviceCollection
                ' The outer loop runs over the rows selected at the start, so each pass removes
                ' one of them, whatever the grid selects after a removal.
                If device.devicenumber = CInt(row.Cells(0).Value) Then
                    ' Group items are removed while the device still has its old number.
                    ' RenumberRCMDevices runs only afterwards, so the numbers still match here.
                    RemoveGroupItems(device.devicenumber)
                    g_RCMDeviceCollection.Remove(device)
                    ' Both counters drop by one for each device actually removed. A row whose
                    ' number matches no device leaves them unchanged.
                    g_totalamps = g_totalamps - 1
                    g_RCMDeviceNumber = g_RCMDeviceNumber - 1
                    DataGridView1.Rows.Remove(row)
                    Exit For
                End If
            Next
        Next

        'Remove any groups that no longer contain groupitems
        RemoveGroupsWithoutGroupItems()

        'Renumber the RCM devices in case there are any gaps after deleting
        RenumberRCMDevices()

        ' Addresses are not renumbered, so the next free address is recomputed from the remaining
        ' devices.
        GetHighestAddress()

        'Update the UI
        g_dirtyflag = True
        SaveSnapshot()
        UpdateUI()

    End Sub

    ''' <summary>
    ''' Renumbers the RCM devices in the global collection of RCM devices (g_RCMDeviceCollection) so there are no gaps.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RenumberRCMDevices()

        ' Starting at 1 makes the flag array below one entry larger than the total number of group
        ' items. With no groups it still holds one element.
        Dim groupitemcount As Integer = 1
        Dim groupitemtotal As Integer = 0
        Dim amplifycount As Integer = 0

        'Count the total number of groupitems in each group
        If g_usergroups.Count > 0 Then
            For Each group As Group In g_usergroups
                groupitemcount = groupitemcount + group.groupitems.Count
            Next
        End If

        ' One flag per group item, indexed by its position when all groups are walked in order. A
        ' flagged item has already been given its new number and must not be matched again.
        Dim OldDeviceNumbers(groupitemcount - 1) As Boolean

        'Cycle through each amplifier in the collection of RCM devices (g_RCMDeviceCollection) starting with the highest amplifier number
        For amplifycount = g_RCMDeviceCollection.Count To 1 Step -1
            ' The flat index restarts for each device, so groups and their items must keep the
            ' same order for the whole loop.
            groupitemtotal = 0

            'Cycle through each group in the collection of groups (g_usergroups)
            If g_usergroups.Count > 0 Then
                For Each group As Group In g_usergroups

                    'Cycle through each device in the collection of groupitems for each group
                    For Each groupitem As GroupItem In group.groupitems

                        'If the devicenumber for the groupitem matches the devicenumber of the RCM device in the global collection of RCM devices and it 
                        'has not already been changed then change the devicenumber for the groupitem.  This ensures that all matching 
                        'devicenumbers for a particular RCM device are changed if necessary.
                        If groupitem.devicenumber = g_RCMDeviceCollection(amplifycount - 1).devicenumber And OldDeviceNumbers(groupitemtotal) = False Then
                            ' For example, devices numbered 1, 3 and 4 after number 2 was deleted.
                            ' Items holding 4 become 3 and are flagged. On the next pass only the
                            ' items that held 3 originally become 2, and the flagged ones are
                            ' skipped.
                            groupitem.devicenumber = amplifycount
                            OldDeviceNumbers(groupitemtotal) = True
                        End If
                        groupitemtotal = groupitemtotal + 1
                    Next
                Next
            End If

            'Change the devicenumber of the RCM device in the global collection of RCM devices
            g_RCMDeviceCollection(amplifycount - 1).devicenumber = amplifycount
        Next

    End Sub

    ''' <summary>
    ''' Resequences the addresses of the RCM devices in the global collection of RCM devices (g_RCMDeviceCollection) based on
    ''' their current order in the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResequenceAddresses()
        Dim devicecount As Integer = 1
        SaveSelectedObjects()

        'Cycle through each amplifier, setting the address based on the device count 
        For Each device As RCMDevice In g_RCMDeviceCollection
            ' Addresses follow collection order. Three devices get "1", "2" and "3", and g_address
            ' becomes 4. An empty collection leaves g_address at 1.
            device.address = CStr(devicecount)
            devicecount = devicecount + 1
        Next

        'Recalculate the available address for the next RCM device
        g_address = devicecount

        'Create a snapshot of the current state of project files and then update the UI
        g_dirtyflag = True
        SaveSnapshot()
        UpdateUI()

    End Sub

    ''' <summary>
    ''' Sets the next available address g_address to one higher than the highest currently set address. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetHighestAddress()
        'Get the highest address in use and if there are any addresses greater than that, set g_address to that value

        Dim highestaddress As Integer = 0

        If g_RCMDeviceCollection.Count > 0 Then
            For Each device As RCMDevice In g_RCMDeviceCollection
                ' Empty addresses are skipped. Any other address must convert with CInt, or an
                ' exception is raised here.
                If device.address <> "" AndAlso CInt(device.address) > highestaddress Then highestaddress = CInt(device.address)
            Next
        End If

        ' For example, addresses "3", "" and "7" give 8. With no devices the next address is 1.
        g_address = highestaddress + 1
    End Sub

    ''' <summary>
    ''' Enables amplifier menu items if there are RCM devices in the global collection of RCM devices (g_RCMDeviceCollection), 
    ''' otherwise the menu items are disabled.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnableAmplifierMenuItems()
        ' Every toolbar and menu copy of each amplifier command follows the same rule, so these
        ' lines must stay together.
        Dim hasItems As Boolean = g_RCMDeviceCollection.Count > 0

        ResequenceAddressesToolStripButton.Enabled = hasItems
        ResequenceAddressesToolStripMenuItem.Enabled = hasItems
        ResequenceAddressesToolStripMenuItem1.Enabled = hasItems
        GenerateProjectToolStripButton.Enabled = hasItems
        GenerateProjectToolStripMenuItem.Enabled = hasItems
        GenerateProjectToolStripMenuItem1.Enabled = hasItems
        SelectAllToolStripButton.Enabled = hasItems
        SelectAllToolStripMenuItem.Enabled = hasItems
        SelectAllToolStripMenuItem1.Enabled = hasItems
        InvertSelectionToolStripButton.Enabled = hasItems
        InvertSelectionToolStripMenuItem.Enabled = hasItems
        InvertSelectionToolStripMenuItem1.Enabled = hasItems

    End Sub

    ''' <summary>
    ''' Creates a system block group
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateSystemBlock()

        Dim sbcount As Integer = 0

        If g_usergroups.Count > 0 Then
            For Each group As Group In g_usergroups
                ' Only system blocks count toward the limit; user groups are not counted.
                If group.grouptype = "systemblock" Then sbcount = sbcount + 1
            Next

            ' Creation stops before any dialog is shown once 35 system blocks exist. With no
            ' groups at all the check is skipped.
            If sbcount >= 35 Then
                MessageBox.Show("The project generator can create a maximum of 35 system blocks." & vbCr & "This value has now been reached so you cannot create any more system blocks in this project.", "Add System Block", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        End If

    CreateGroup("systemblock")

    End Sub

    ''' <summary>
    ''' Creates a user group.   
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateUserGroup()

    CreateGroup("usergroup")

    End Sub

    ''' <summary>
    ''' Creates a group of the specified type.  Only a group with one or more amplifiers is created.    
    ''' </summary>
    ''' <param name="grouptype">Type of group to be created.</param>
    ''' <remarks></remarks>
    Private Sub CreateGroup(ByVal grouptype As String)

        ' Without selected amplifiers no group is created and no dialog is shown.
        If DataGridView1.SelectedRows.Count = 0 Then Exit Sub

        If grouptype = "usergroup" Then
            ' AddGroup takes the name, number and output flags from globals, so it runs only after
            ' the dialog returned OK.
            If dlgAddGroups.ShowDialog = DialogResult.OK Then
                AddGroup(grouptype)
            End If
        ElseIf grouptype = "systemblock" Then
                If dlgAddSystemBlocks.ShowDialog = DialogResult.OK Then
                    AddGroup(grouptype)
                End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the selected RCM devices to the appropriate group and verifies that the action is permitted.  The UI is then updated
    ''' to display the newly specified group and the action (if permitted) is saved to disk.
    ''' </summary>
    ''' <param name="grouptype">Type of group to be created.</param>
    ''' <remarks></remarks>
    Private Sub AddGroup(ByVal grouptype As String)
        'The user may have chosen more than one RCM device to be added to the group.  

        'Update the collection of groups
        Dim newgroup As New Group
        newgroup.groupname = g_GroupName
        newgroup.grouptype = grouptype
        ' User groups also take their number from g_systemblocknumber.
        newgroup.groupnumber = g_systemblocknumber

        For i As Integer = 0 To DataGridView1.SelectedRows.Count - 1
            For Each device As RCMDevice In g_RCMDeviceCollection
                ' Column 0 of the grid holds the device number used to find the device. A row that
                ' matches no device adds no item.
                If device.devicenumber = CInt(DataGridView1.SelectedRows(i).Cells(0).Value) Then
                    Dim newdevice As New GroupItem
                    newdevice.devicenumber = device.devicenumber
                    newdevice.devicetype = device.devicetype
                    newdevice.includeoutputa = g_IncludeOutputA
                    newdevice.includeoutputb = g_IncludeOutputB
                    newdevice.groupnumber = newgroup.groupnumber
                    newgroup.groupitems.Add(newdevice)
                    Exit For
                End If
            Next
        Next

        ' The group is added before validation, because validation writes the system block numbers
        ' back to the devices from every system block in g_usergroups.
        g_usergroups.Add(newgroup)

        'If a new system block has been formed, check for validity before updating the UI
        Dim validate As Boolean = False
        ' Validation skips groups whose number equals the new group's number, so it relies on
        ' system block numbers being unique.
        If newgroup.grouptype = "systemblock" Then validate = ValidateSystemBlockGroupitems(newgroup)

        'If a user group has been created or the system block is valid, then add the newgroup and update the group node
        If newgroup.grouptype = "usergroup" Or validate Then
            Dim n As New TreeNode
            n.Text = newgroup.groupname
            ' Nodes are matched by text, so the group name is what identifies the node to
            ' reselect.
            g_SelectedTreeNode = n

            'Update the groups TreeView
            UpdateGroupsTreeView()
            TreeView2.Focus()
            TreeView2.SelectedNode = g_SelectedTreeNode

            'Update the groups DataGridView
            UpdateGroupsDataGridView(g_SelectedTreeNode.Text)

            'Store the selected RCM device for the appropriate group
            g_dirtyflag = True
            SaveSnapshot()
            SaveSelectedObjects()

        Else

            'If a system block has been formed which already includes one of the selected devices, 
            'remove the invalid group from the collection
            g_usergroups.Remove(newgroup)

        End If

    End Sub

    ''' <summary>
    ''' Validates whether or not the device selected for a new system block is already included in another system block.
    ''' </summary>
    ''' <param name="testgroup">The group (system block) to be validated</param>
    ''' <returns>Boolean value indicating whether or not a new system block created is valid.</returns>
    ''' <remarks></remarks>
    Private Function ValidateSystemBlockGroupitems(ByVal testgroup As Group) As Boolean

        Dim validate As Boolean = True 'Assume True 
        Dim warning As Boolean = False
        Dim groupitemlist As New ArrayList
        Dim outputlist As String = ""

        'If there are no system blocks present then return True and exit the function
        If g_usergroups.Count = 0 Then Return validate

        'Compares the groupitems in each system block to the groupitems for the test group.
        For Each group As Group In g_usergroups
            ' Other system blocks are compared channel by channel. A device may sit in two blocks
            ' as long as no channel is shared.
            If (group.grouptype = "systemblock" And Not group.groupnumber = testgroup.groupnumber) Then

                'Compares devices withing each test group
                For Each groupitem1 As GroupItem In group.groupitems
                    For Each groupitem2 As GroupItem In testgroup.groupitems

                        'If the device number is the same in both system blocks, check to see if there are two identical output blocks.
                        If groupitem1.devicenumber = groupitem2.devicenumber Then
                            ' The flag records whether the device was already listed for channel
                            ' A. A device clashing on both channels therefore counts once, and one
                            ' entry selects the singular message.
                            warning = False
                            If groupitem1.includeoutputa = True And groupitem2.includeoutputa = True Then
                                outputlist = outputlist + groupitem2.devicenumber.ToString + ".ChA, "
                                groupitemlist.Add(groupitem2.devicenumber) 'The device number is added to the list of groupitems
                                warning = True
                            End If
                            If groupitem1.includeoutputb = True And groupitem2.includeoutputb = True Then
                                outputlist = outputlist + groupitem2.devicenumber.ToString + ".ChB, "

                                'Only need to add groupitems once if both OutputA and OutputB are duplicated in the system blocks
                                If warning = False Then
                                    groupitemlist.Add(groupitem2.devicenumber)
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Next

        If groupitemlist.Count > 0 Then
            Dim message As String = ""
            If groupitemlist.Count = 1 Then
                ' The trailing ", " is cut off. For example, "3.ChA, 3.ChB, " becomes "3.ChA,
                ' 3.ChB".
                message = "Each device/channel can only be a member of one system block." & vbCr & vbCr _
                    & "Device number " & outputlist.Substring(0, outputlist.Length - 2) & " is already a member of another system block." & vbCr _
                    & "Do you want to remove it and add it to this system block?"
            Else
                message = "Each device/channel can only be a member of one system block." & vbCr & vbCr _
                    & "Device numbers " & outputlist.Substring(0, outputlist.Length - 2) & " are already members of other system blocks." & vbCr _
                    & "Do you want to remove them and add them to this system block?"
            End If

            'Request whether to remove the groupitem(s) to be added from any current system blocks
            Select Case MessageBox.Show(message, "IRIS-Net Project Generator", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                ' Yes clears each clashing channel in the other system blocks, so the new block
                ' keeps it.
                Case DialogResult.Yes
                    'If the groupitem(s) are removed from other system blocks then the test group will be added
                    'Remove the duplicate groupitems from each system block
                    For Each group_number As Integer In groupitemlist
                        For Each group As Group In g_usergroups
                            If (group.grouptype = "systemblock" And Not group.groupnumber = testgroup.groupnumber) Then
                                For Each groupitem1 As GroupItem In testgroup.groupitems
                                    For Each groupitem2 As GroupItem In group.groupitems

                                        'If the device number is the same in both system blocks, check to see if there are two identical output blocks.
                                        If groupitem2.devicenumber = groupitem1.devicenumber Then
                                            If groupitem2.includeoutputa = True And groupitem1.includeoutputa = True Then
                                                groupitem2.includeoutputa = False
                                            End If
                                            If groupitem2.includeoutputb = True And groupitem1.includeoutputb = True Then
                                                groupitem2.includeoutputb = False
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Next
                    validate = True

                ' No clears each clashing channel in the new block instead, so the other blocks
                ' keep it.
                Case DialogResult.No
                    'Do not remove the groupitem(s) from the other system blocks but instead remove it from this system block.
                    'Remove the duplicate groupitems from the testgroup
                    For Each group_number As Integer In groupitemlist
                        For Each group As Group In g_usergroups
                            If (group.grouptype = "systemblock" And Not group.groupnumber = testgroup.groupnumber) Then
                                For Each groupitem1 As GroupItem In group.groupitems
                                    For Each groupitem2 As GroupItem In testgroup.groupitems

                                        'If the device number is the same in both system blocks, check to see if there are two identical output blocks.
                                        If groupitem2.devicenumber = groupitem1.devicenumber Then
                                            If groupitem2.includeoutputa = True And groupitem1.includeoutputa = True Then
                                                groupitem2.includeoutputa = False
                                            End If
                                            If groupitem2.includeoutputb = True And groupitem1.includeoutputb = True Then
                                                groupitem2.includeoutputb = False
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Next

                    'Make a copy of the test group and store it back in the collection of groups (g_usergroups) 
                    'This is necessary as "groupitem2" returns a null value if no system blocks are formed.
                    Dim newgroup As New Group
                    ' The copy keeps only each item's device number and output flags; device type
                    ' and item group number are not copied.
                    newgroup.groupname = testgroup.groupname
                    newgroup.groupnumber = testgroup.groupnumber
                    newgroup.grouptype = testgroup.grouptype

                    For Each groupitem As GroupItem In testgroup.groupitems
                        Dim newgroupitem As New GroupItem
                        newgroupitem.devicenumber = groupitem.devicenumber
                        newgroupitem.includeoutputa = groupitem.includeoutputa
                        newgroupitem.includeoutputb = groupitem.includeoutputb
                        newgroup.groupitems.Add(newgroupitem)
                    Next

                    For Each group_number As Integer In groupitemlist
                        For Each group As Group In g_usergroups
                            ' This matches the system block with the new block's number, so the
                            ' copied flags are written back onto that block's items for the listed
                            ' devices.
                            If (group.grouptype = "systemblock" And group.groupnumber = newgroup.groupnumber) Then

                                'Compares devices withing each test group
                                For Each groupitem1 As GroupItem In newgroup.groupitems
                                    For Each groupitem2 As GroupItem In group.groupitems
                                        If groupitem2.devicenumber = group_number AndAlso groupitem2.devicenumber = groupitem1.devicenumber Then
                                            groupitem2.includeoutputa = groupitem1.includeoutputa
                                            groupitem2.includeoutputb = groupitem1.includeoutputb
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    Next
                    validate = True

                ' Cancel returns False, and AddGroup then removes the new group from g_usergroups.
                Case DialogResult.Cancel
                    validate = False

            End Select
        End If

        If validate = True Then

            'If the system block is valid then remove any groupitems that were appended but do not include either input A or input B.
            RemoveGroupsWithoutGroupItems()
            For Each group As Group In g_usergroups
                ' Every system block is applied in list order. A later block overwrites an earlier
                ' one for the same device channel.
                If group.grouptype = "systemblock" Then
                    For Each groupitem As GroupItem In group.groupitems
                        For Each device As RCMDevice In g_RCMDeviceCollection
                            If groupitem.devicenumber = device.devicenumber Then
                                ' The item's own group number is used here, not the group's.
                                If groupitem.includeoutputa Then device.outputasystemblock = groupitem.groupnumber
                                If groupitem.includeoutputb Then device.outputbsystemblock = groupitem.groupnumber
                                Exit For
                            End If
                        Next
                    Next
                End If
            Next
        End If

        Return validate

    End Function

    ''' <summary>
    ''' Updates the group TreeView control to the current state of the global collection of groups (g_usergroups).
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateGroupsTreeView()

        'Clear the TreeView control
        TreeView2.Nodes.Clear()
        ' The detail grid is cleared first, so it shows only the group that gets reselected below.
        DataGridView2.Rows.Clear()

        'Add system blocks and user groups nodes
        Dim sb As New TreeNode : sb.Text = "System Blocks"
        ' The root node order matters: system blocks are added under Nodes(0) and user groups
        ' under Nodes(1).
        TreeView2.Nodes.Add(sb)

        Dim ug As New TreeNode : ug.Text = "Groups"
        TreeView2.Nodes.Add(ug)

        'Add the existing groups to the Tree View
        If g_usergroups.Count > 0 Then
            For Each group As Group In g_usergroups
                Dim n As New TreeNode
                n.Text = group.groupname

                ' Groups of any other type get no node.
                If group.grouptype = "systemblock" Then
                    TreeView2.Nodes(0).Nodes.Add(n)
                ElseIf group.grouptype = "usergroup" Then
                    TreeView2.Nodes(1).Nodes.Add(n)
                End If
                ' The selection is restored by name. With duplicate names the last matching node
                ' stays selected.
                If Not g_SelectedTreeNode Is Nothing AndAlso n.Text = g_SelectedTreeNode.Text Then
                    TreeView2.SelectedNode = n
                    UpdateGroupsDataGridView(g_SelectedTreeNode.Text)
                 End If
            Next

            TreeView2.ExpandAll()
            ' With no match the "System Blocks" root is selected. When there are no groups at all
            ' nothing is selected here.
            If TreeView2.SelectedNode Is Nothing Then TreeView2.SelectedNode = TreeView2.Nodes(0)

        End If

        'Enable menu items
        EnableGroupMenuItems()

    End Sub

    ''' <summary>
    ''' Enables Group menu items if the TreeView control contains Groups.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnableGroupMenuItems()

        ' And evaluates both sides. This is harmless here because the TreeView2 check only guards
        ' g_SelectedTreeNode, which does not dereference it.
        If Not TreeView2 Is Nothing And Not g_SelectedTreeNode Is Nothing Then
            If Not TreeView2.SelectedNode Is Nothing Then
                ' Focus() moves focus to the tree as a side effect and returns False when the tree
                ' cannot take focus. Level 0 nodes are the two root headers, which cannot be
                ' renamed or deleted.
                If TreeView2.Focus() And TreeView2.SelectedNode.Level <> 0 Then
                    ' Adding devices to a group also needs selected amplifiers in DataGridView1.
                    AddDeviceToolStripButton.Enabled = DataGridView1.SelectedRows.Count > 0
                    AddDeviceToolStripMenuItem.Enabled = DataGridView1.SelectedRows.Count > 0
                    AddDeviceToolStripMenuItem1.Enabled = DataGridView1.SelectedRows.Count > 0
                    DeleteGroupToolStripButton.Enabled = True
                    DeleteGroupToolStripMenuItem.Enabled = True
                    RenameGroupToolStripButton.Enabled = True
                    RenameGroupToolStripMenuItem.Enabled = True
                Else
                    DisableGroupMenuItems()
                End If
            Else
                DisableGroupMenuItems()
            End If
        Else
            DisableGroupMenuItems()
        End If

    End Sub

    ''' <summary>
    ''' Disables Group menu items if the TreeView control contains no Groups.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DisableGroupMenuItems()
        AddDeviceToolStripButton.Enabled = False
        AddDeviceToolStripMenuItem.Enabled = False
        AddDeviceToolStripMenuItem1.Enabled = False
        DeleteGroupToolStripButton.Enabled = False
        DeleteGroupToolStripMenuItem.Enabled = False
        RenameGroupToolStripButton.Enabled = False
        RenameGroupToolStripMenuItem.Enabled = False
    End Sub

End Class

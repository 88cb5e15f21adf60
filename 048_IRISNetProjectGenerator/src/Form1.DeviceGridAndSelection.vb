' Fills the speaker-settings folder tree, keeps the amplifier grid, its editor controls and the
' global RCM device list in step, and records selection state for undo. UpdateUI rebuilds the grid
' rows from g_RCMDeviceCollection through AddDataGridViewRow. Selection changes flow through
' DataGridView1_SelectionChanged into DataGridView1Changed, which fills the editors. Editor
' changes come back through UpdateDataGridView into both the grid cells and the matching
' RCMDevice. g_SelectionChangedFlag decides whether a selection change refreshes the editors, so
' routines that alter the selection set it first, and each edit ends with SaveSelectedObjects,
' which keeps three parallel undo stacks aligned by position with g_CurrentSnapshot.
Imports System.IO
Imports DataClasses
Imports DataClasses.NetworkInterfaces


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "TreeView"
    ''' <summary>
    ''' Rebuilds the speaker-settings tree from scratch, with one root node named after the last
    ''' folder of g_SPEAKERSETTINGSPATH, fills its first level and expands it. Any exception is
    ''' swallowed, which leaves whatever nodes were added up to that point.
    ''' </summary>
    Private Sub AddSpeakerSettingsTreeNodes()

        Try
            Dim sRootName As String = New DirectoryInfo(GlobalVariables.g_SPEAKERSETTINGSPATH).Name.ToString()
            Dim parentNode As TreeNode
            parentNode = New TreeNode

            ' Clearing first means repeated calls replace the tree instead of adding a second
            ' root.
            TreeView1.Nodes.Clear()

            parentNode.ImageIndex = 0
            parentNode.SelectedImageIndex = 0

            parentNode.Text = sRootName
            TreeView1.Nodes.Add(parentNode)

            ' EnumerateDirectories builds its disk path from the node's FullPath, so the root's
            ' text must be the folder name that sits under g_SPEAKERSETTINGSROOTPATH.
            EnumerateDirectories(TreeView1.Nodes(0))

            parentNode.Expand()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Adds one level of children under parent: a node for each subfolder, then a node for each
    ''' .sps file. The folder read is g_SPEAKERSETTINGSROOTPATH joined with parent.FullPath, so a
    ''' node "Speakers\Line" reads ROOTPATH\Speakers\Line\. Each call goes only one level deep.
    ''' </summary>
    Private Sub EnumerateDirectories(ByVal parent As TreeNode)
        Dim child As DirectoryInfo
        Dim subChild As FileInfo
        Dim filenode As TreeNode
        Dim subchildnode As TreeNode
        Dim currentDir As DirectoryInfo = New DirectoryInfo(GlobalVariables.g_SPEAKERSETTINGSROOTPATH & "\" & parent.FullPath & "\")

        Try
            For Each child In currentDir.GetDirectories()
                subchildnode = New TreeNode
                subchildnode.Text = child.Name
                subchildnode.ImageIndex = 0
                subchildnode.SelectedImageIndex = 0

                parent.Nodes.Add(subchildnode)
                ' The empty placeholder child gives the folder an expand marker before its own
                ' contents have been read.
                subchildnode.Nodes.Add("")

            Next
        Catch e As Exception
            'Do nothing
        End Try

        ' This is a separate Try, so a failure while listing subfolders still lets the files be
        ' listed, and a failure on the files keeps the folders already added.
        Try
            For Each subChild In currentDir.GetFiles()
                ' ToLower makes the match case-insensitive, so "Main.SPS" is listed as "Main" and
                ' other files are skipped. Image 2 marks files and image 0 marks folders.
                If subChild.Extension.ToLower = ".sps" Then
                    filenode = New TreeNode
                    filenode.Text = Path.GetFileNameWithoutExtension(subChild.Name)
                    filenode.ImageIndex = 2
                    filenode.SelectedImageIndex = 2
                    parent.Nodes.Add(filenode)
                End If
            Next
        Catch e As Exception
            'Do nothing
        End Try

    End Sub
#End Region

#Region "DataGrid"

    ''' <summary>
    ''' Setting the flag before SelectAll lets the resulting SelectionChanged refresh the editor
    ''' controls.
    ''' </summary>
    Private Sub SelectAll()

        GlobalVariables.g_SelectionChangedFlag = True
        DataGridView1.SelectAll()

    End Sub

    ''' <summary>
    ''' Flips the selected state of every row. If the inversion leaves no rows selected, the grid
    ''' goes through ClearSelection, so the editors are blanked as well.
    ''' </summary>
    Private Sub InvertSelection()

        GlobalVariables.g_SelectionChangedFlag = True

        Dim row As DataGridViewRow
        For Each row In DataGridView1.Rows
            row.Selected = Not row.Selected
        Next

        If DataGridView1.SelectedRows.Count = 0 Then
            ClearSelection()
        End If

    End Sub

    ''' <summary>
    ''' Deselects all rows, resets the editor fields to their defaults and gives the grid keyboard
    ''' focus.
    ''' </summary>
    Private Sub ClearSelection()

        GlobalVariables.g_SelectionChangedFlag = True

        DataGridView1.ClearSelection()

        ClearUI()

        DataGridView1.Select()

    End Sub

    ''' <summary>
    ''' Appends one grid row for the device. Cells 0 to 11 hold the device number, address, amp id,
    ''' name, input A name, output A route, output A name and output A speaker settings, then the
    ''' same four fields for channel B. The hard-coded Cells indexes in DataGridView1Changed and
    ''' ValidateAddress depend on this order. A 13th value, the interface name, is added only when
    ''' the device has a network interface; otherwise that cell stays empty.
    ''' </summary>
    Private Sub AddDataGridViewRow(ByVal RCM As RCMDevice)

        Dim item(11) As Object
        Dim item2(12) As Object

        If RCM.networkinterface IsNot Nothing Then
            item2(0) = RCM.devicenumber
            item2(1) = RCM.address
            item2(2) = RCM.ampid
            item2(3) = RCM.name
            item2(4) = RCM.inputaname
            item2(5) = RCM.outputaroute
            item2(6) = RCM.outputaname
            item2(7) = RCM.outputaspeakersettings
            item2(8) = RCM.inputbname
            item2(9) = RCM.outputbroute
            item2(10) = RCM.outputbname
            item2(11) = RCM.outputbspeakersettings
            item2(12) = RCM.networkinterface.InterfaceName
            DataGridView1.Rows.Add(item2)
        Else
            item(0) = RCM.devicenumber
            item(1) = RCM.address
            item(2) = RCM.ampid
            item(3) = RCM.name
            item(4) = RCM.inputaname
            item(5) = RCM.outputaroute
            item(6) = RCM.outputaname
            item(7) = RCM.outputaspeakersettings
            item(8) = RCM.inputbname
            item(9) = RCM.outputbroute
            item(10) = RCM.outputbname
            item(11) = RCM.outputbspeakersettings

            DataGridView1.Rows.Add(item)

        End If

    End Sub


    ''' <summary>
    ''' Uses the same row layout as the one-argument overload, but inserts the row at index instead
    ''' of appending it, which shifts later rows down.
    ''' </summary>
    Private Sub AddDataGridViewRow(ByVal index As Integer, ByVal RCM As RCMDevice)

        Dim item(11) As Object
        Dim item2(12) As Object

        If RCM.networkinterface IsNot Nothing Then
            item2(0) = RCM.devicenumber
            item2(1) = RCM.address
            item2(2) = RCM.ampid
            item2(3) = RCM.name
            item2(4) = RCM.inputaname
            item2(5) = RCM.outputaroute
            item2(6) = RCM.outputaname
            item2(7) = RCM.outputaspeakersettings
            item2(8) = RCM.inputbname
            item2(9) = RCM.outputbroute
            item2(10) = RCM.outputbname
            item2(11) = RCM.outputbspeakersettings
            item2(12) = RCM.networkinterface.InterfaceName
            DataGridView1.Rows.Insert(index, item2)
        Else
            item(0) = RCM.devicenumber
            item(1) = RCM.address
            item(2) = RCM.ampid
            item(3) = RCM.name
            item(4) = RCM.inputaname
            item(5) = RCM.outputaroute
            item(6) = RCM.outputaname
            item(7) = RCM.outputaspeakersettings
            item(8) = RCM.inputbname
            item(9) = RCM.outputbroute
            item(10) = RCM.outputbname
            item(11) = RCM.outputbspeakersettings

            DataGridView1.Rows.Insert(index, item)
        End If

    End Sub


    ''' <summary>
    ''' Applies one editor change to every selected row and to the RCMDevice whose devicenumber
    ''' matches cell 0 of that row. columnIndex picks the field. The output A speaker-settings
    ''' column also carries preset changes for both channels, and chkChA and chkChB choose which
    ''' channels receive text and presetPath. When no row is selected nothing happens, and the
    ''' project is not marked dirty.
    ''' </summary>
    Private Sub UpdateDataGridView(ByVal columnIndex As Integer, ByVal text As String, Optional presetPath As String = "")

        If DataGridView1.SelectedRows.Count > 0 Then
            Dim rowIndex As Integer
            For rowIndex = 0 To DataGridView1.SelectedRows.Count - 1
                Dim row As DataGridViewRow = DataGridView1.SelectedRows(rowIndex)
                If DataGridView1.Rows.Contains(row) Then
                    ' Ordinary columns are written straight into their cell; only the
                    ' speaker-settings column has per-channel logic.
                    If columnIndex <> dgvColumns.outputaspeakersettings Then ' Not a speaker settings switch event
                        row.Cells(columnIndex).Value = text
                    ElseIf columnIndex = dgvColumns.outputaspeakersettings And chkLabeloutputs.Checked Then
                        If chkChA.Checked Then
                            row.Cells(dgvColumns.outputaname).Value = text
                            row.Cells(dgvColumns.outputaspeakersettings).Value = text
                            txtOutputaname.Text = text
                        End If

                        If chkChB.Checked Then
                            row.Cells(dgvColumns.outputbname).Value = text
                            row.Cells(dgvColumns.outputbspeakersettings).Value = text
                            txtOutputbname.Text = text
                        End If
                    Else
                        ' Without labeling, only the speaker-settings cells of the checked
                        ' channels change, and the output names stay as they were.
                        If chkChA.Checked Then
                            row.Cells(dgvColumns.outputaspeakersettings).Value = text
                        End If
                        If chkChB.Checked Then
                            row.Cells(dgvColumns.outputbspeakersettings).Value = text
                        End If
                    End If
                    ' Devices are matched by device number, so the grid and the collection need
                    ' not be in the same order, and Exit For stops at the first match.
                    For Each RCM As RCMDevice In GlobalVariables.g_RCMDeviceCollection
                        If RCM.devicenumber = CInt(DataGridView1.SelectedRows(rowIndex).Cells(0).Value) Then
                            Select Case columnIndex
                                Case dgvColumns.address ' Address
                                    RCM.address = text
                                Case dgvColumns.ampid  'Amp type
                                    RCM.ampid = text
                                    ' Changing the amp id re-derives the device type, and the new
                                    ' type is then copied into group items that carry the same
                                    ' device number.
                                    RCM.devicetype = GetDeviceType(RCM.ampid)

                                    If GlobalVariables.g_usergroups.Count > 0 Then
                                        For Each userGroup As Group In GlobalVariables.g_usergroups
                                            For Each item As GroupItem In userGroup.groupitems
                                                If item.devicenumber = RCM.devicenumber Then
                                                    item.devicetype = RCM.devicetype
                                                    ' This exits only the inner loop, so each group
                                                    ' updates its first matching item and the search
                                                    ' continues in the next group.
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    End If
                                Case dgvColumns.name  'Amplifier name
                                    RCM.name = text
                                Case dgvColumns.inputaname 'Input A name
                                    RCM.inputaname = text

                                Case dgvColumns.outputaroute  'Output A Route
                                    RCM.outputaroute = text
                                Case dgvColumns.outputaname  'Output A Name
                                    RCM.outputaname = text
                                ' Follows the grid logic above: each checked channel gets the
                                ' preset name and path, and also the output name when labeling is
                                ' on.
                                Case dgvColumns.outputaspeakersettings 'Output A Speaker Settings
                                    If chkChA.Checked Then
                                        RCM.outputaspeakersettings = text
                                        RCM.outputaspeakersettingspath = presetPath
                                        If chkLabeloutputs.Checked Then
                                            RCM.outputaname = text
                                        End If

                                    End If
                                    If chkChB.Checked Then
                                        RCM.outputbspeakersettings = text
                                        RCM.outputbspeakersettingspath = presetPath
                                        If chkLabeloutputs.Checked Then
                                            RCM.outputbname = text
                                        End If
                                    End If

                                Case dgvColumns.inputbname  'Input B name
                                    RCM.inputbname = text
                                Case dgvColumns.outputbroute  'outputbroute
                                    RCM.outputbroute = text
                                Case dgvColumns.outputbname 'Output B Name
                                    RCM.outputbname = text
                                ' Nothing is stored for this column; channel B presets arrive
                                ' through the output A speaker-settings column when chkChB is
                                ' checked.
                                Case dgvColumns.outputbspeakersettings 'Output B Speaker Settings
                                Case dgvColumns.net 'Interface
                                    ' The text is an interface name, which is turned back into an
                                    ' interface object by lookup.
                                    RCM.networkinterface = NetworkInterfaceList.GetNetworkInterface(text)

                            End Select
                            Exit For
                        End If
                    Next
                End If
            Next

            ' Once all rows are done, the project is marked modified and the current selection is
            ' pushed onto the undo stacks before SaveSnapshot runs.
            GlobalVariables.g_dirtyflag = True
            SaveSelectedObjects()
            SaveSnapshot()

        End If
    End Sub


    ''' <summary>
    ''' Delete removes the selected amplifiers and is marked handled so the grid does not process
    ''' the key itself; all other keys pass through.
    ''' </summary>
    Private Sub DataGridView1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DataGridView1.KeyDown

        GlobalVariables.g_SelectionChangedFlag = True

        If e.KeyCode = Keys.Delete Then
            e.Handled = True
            DeleteAmplifiers()
        Else
            e.Handled = False
        End If

    End Sub


    Private Sub DataGridView1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DataGridView1.MouseDown

        ' Setting the flag first lets any selection change caused by this click refresh the
        ' editors.
        GlobalVariables.g_SelectionChangedFlag = True

        Dim myHitTest As DataGridView.HitTestInfo
        myHitTest = DataGridView1.HitTest(e.X, e.Y)

        If e.Button = MouseButtons.Left And ((Control.ModifierKeys And Keys.Control) <> Keys.Control) And ((Control.ModifierKeys And Keys.Shift) <> Keys.Shift) Then
            ' A hit on empty grid area has the type None. A plain
            ' left click on empty grid area clears the selection, while Ctrl or Shift clicks keep
            ' it.
            If myHitTest.Type = DataGridViewHitTestType.None Then
                ClearSelection() ' Clear selection
            End If
        End If

        ' A right click on a row that is not already selected makes that row the only selection,
        ' while a right click inside a multi-row selection keeps it, so the context menu acts on
        ' those rows. A right click off the rows clears the selection, and a right click on a
        ' column header shows no menu.
        If e.Button = MouseButtons.Right Then
            If myHitTest.Type <> DataGridViewHitTestType.ColumnHeader Then
                If myHitTest IsNot DataGridView.HitTestInfo.Nowhere And myHitTest.RowIndex <> -1 Then
                    If DataGridView1.SelectedRows.Contains(DataGridView1.Rows(myHitTest.RowIndex)) = False Then
                        DataGridView1.ClearSelection()
                        DataGridView1.Rows(myHitTest.RowIndex).Selected = True
                    End If
                Else
                    DataGridView1.ClearSelection()
                End If

                ContextMenuStrip1.Show(DataGridView1, e.X, e.Y)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Editors are refreshed only while g_SelectionChangedFlag is true, so bulk row changes such as
    ''' those in UpdateUI can run without a refresh for every row.
    ''' </summary>
    Private Sub DataGridView1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridView1.SelectionChanged

        If GlobalVariables.g_SelectionChangedFlag = True Then
            DataGridView1Changed()
        End If

    End Sub


    ''' <summary>
    ''' Brings the menus, toolbar buttons and editor controls into line with the current grid
    ''' selection. The address box is editable only when exactly one row is selected, while the
    ''' other editors work on any non-empty selection.
    ''' </summary>
    Private Sub DataGridView1Changed()

        If DataGridView1.SelectedRows.Count = 1 Then
            InsertAmplifiersToolStripMenuItem.Enabled = True
            txtAddress.Enabled = True


            Dim row As DataGridViewRow = DataGridView1.SelectedRows(0)
            ' Cell 1 holds the address.
            txtAddress.Text = row.Cells(1).Value.ToString

        Else
            InsertAmplifiersToolStripMenuItem.Enabled = False
            txtAddress.Text = ""
            txtAddress.Enabled = False
        End If

        Dim blnHaveSelection As Boolean = False
        If DataGridView1.SelectedRows.Count > 0 Then
            blnHaveSelection = True
        End If

        CutToolStripButton.Enabled = blnHaveSelection
        CutToolStripMenuItem.Enabled = blnHaveSelection
        CutToolStripMenuItem1.Enabled = blnHaveSelection
        CopyToolStripButton.Enabled = blnHaveSelection
        CopyToolStripMenuItem.Enabled = blnHaveSelection
        CopyToolStripMenuItem1.Enabled = blnHaveSelection
        InsertAmplifiersToolStripButton.Enabled = blnHaveSelection
        InsertAmplifiersToolStripMenuItem.Enabled = blnHaveSelection
        InsertAmplifiersToolStripMenuItem1.Enabled = blnHaveSelection
        DuplicateAmplifiersToolStripButton.Enabled = blnHaveSelection
        DuplicateAmplifiersToolStripMenuItem.Enabled = blnHaveSelection
        DuplicateAmplifiersToolStripMenuItem1.Enabled = blnHaveSelection
        DeleteAmplifiersToolStripButton.Enabled = blnHaveSelection
        DeleteAmplifiersToolStripMenuItem.Enabled = blnHaveSelection
        DeleteAmplifiersToolStripMenuItem1.Enabled = blnHaveSelection

        GroupToolStripButton.Enabled = blnHaveSelection
        GroupToolStripMenuItem.Enabled = blnHaveSelection
        GroupToolStripMenuItem1.Enabled = blnHaveSelection
        GroupToolStripMenuItem2.Enabled = blnHaveSelection

        SystemBlockToolStripButton.Enabled = blnHaveSelection
        SystemBlockToolStripMenuItem.Enabled = blnHaveSelection
        SystemBlockToolStripMenuItem1.Enabled = blnHaveSelection
        SystemBlockToolStripMenuItem2.Enabled = blnHaveSelection

        ClearSelectionToolStripButton.Enabled = blnHaveSelection
        ClearSelectionToolStripMenuItem.Enabled = blnHaveSelection
        ClearSelectionToolStripMenuItem1.Enabled = blnHaveSelection

        EnableGroupMenuItems()

        txtAmpname.Enabled = blnHaveSelection
        cboAmpID.Enabled = blnHaveSelection
        txtInputaname.Enabled = blnHaveSelection
        txtInputbname.Enabled = blnHaveSelection
        txtOutputaname.Enabled = blnHaveSelection
        txtOutputbname.Enabled = blnHaveSelection
        Panel1.Enabled = blnHaveSelection
        Panel2.Enabled = blnHaveSelection

        ' With several rows selected, the first entry of SelectedRows is the reference, and any
        ' field that differs on another selected row shows "*NOT EQUAL*" instead of a value.
        ' Example: names "Amp1" and "Amp2" put "*NOT EQUAL*" in txtAmpname, while matching input A
        ' names still show that name.
        If DataGridView1.SelectedRows.Count > 0 Then
            Dim ampid As String
            Dim notequal As String


            notequal = "*NOT EQUAL*"

            Dim firstRow As DataGridViewRow = DataGridView1.SelectedRows(0)
            ampid = firstRow.Cells(2).Value.ToString
            Dim ampname As String = firstRow.Cells(3).Value.ToString
            Dim inputaname As String = firstRow.Cells(4).Value.ToString
            Dim inputbname As String = firstRow.Cells(8).Value.ToString
            Dim outputaname As String = firstRow.Cells(6).Value.ToString
            Dim outputaroute As String = firstRow.Cells(5).Value.ToString
            Dim outputbname As String = firstRow.Cells(10).Value.ToString
            Dim outputbroute As String = firstRow.Cells(9).Value.ToString

            Dim equalflagAmpname As Boolean = True
            Dim equalflagInputaname As Boolean = True
            Dim equalflagInputbname As Boolean = True
            Dim equalflagOutputaname As Boolean = True
            Dim equalflagOutputaroute As Boolean = True
            Dim equalflagOutputbname As Boolean = True
            Dim equalflagOutputbroute As Boolean = True

            Dim row As DataGridViewRow
            For Each row In DataGridView1.SelectedRows
                If row.Cells(3).Value.ToString <> ampname Then
                    equalflagAmpname = False
                End If

                If row.Cells(4).Value.ToString <> inputaname Then
                    equalflagInputaname = False
                End If

                If row.Cells(8).Value.ToString <> inputbname Then
                    equalflagInputbname = False
                End If

                If row.Cells(6).Value.ToString <> outputaname Then
                    equalflagOutputaname = False
                End If

                If row.Cells(5).Value.ToString <> outputaroute Then
                    equalflagOutputaroute = False
                End If

                If row.Cells(10).Value.ToString <> outputbname Then
                    equalflagOutputbname = False
                End If

                If row.Cells(9).Value.ToString <> outputbroute Then
                    equalflagOutputbroute = False
                End If
            Next

            ' The amp id combo takes the reference row's value without checking whether the other
            ' rows agree.
            cboAmpID.SelectedItem = ampid
            If equalflagAmpname Then txtAmpname.Text = ampname Else txtAmpname.Text = notequal
            If equalflagInputaname Then txtInputaname.Text = inputaname Else txtInputaname.Text = notequal
            If equalflagInputbname Then txtInputbname.Text = inputbname Else txtInputbname.Text = notequal
            If equalflagOutputaname Then txtOutputaname.Text = outputaname Else txtOutputaname.Text = notequal

            ' Route text maps to the radio buttons. A route other than the three listed leaves the
            ' radios as they were, and mixed routes clear all three.
            If equalflagOutputaroute Then
                Select Case outputaroute
                    Case "IN A"
                        rdoAina.Checked = True
                    Case "IN B"
                        rdoAinb.Checked = True
                    Case "IN A+B"
                        rdoAinab.Checked = True
                End Select
            Else
                rdoAina.Checked = False
                rdoAinb.Checked = False
                rdoAinab.Checked = False
            End If

            If equalflagOutputbname Then txtOutputbname.Text = outputbname Else txtOutputbname.Text = notequal
            If equalflagOutputbroute Then
                Select Case outputbroute
                    Case "IN A"
                        rdoBina.Checked = True
                    Case "IN B"
                        rdoBinb.Checked = True
                    Case "IN A+B"
                        rdoBinab.Checked = True
                End Select
            Else
                rdoBina.Checked = False
                rdoBinb.Checked = False
                rdoBinab.Checked = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from g_RCMDeviceCollection and then refreshes the menus, the interface
    ''' list, the group tree and the preset title.
    ''' </summary>
    Private Sub UpdateUI()

        ' The flag is true while rows are cleared, so the editors refresh for the lost selection,
        ' and false while rows are added, so no refresh runs for each new row. ClearSelection then
        ' sets it true again.
        GlobalVariables.g_SelectionChangedFlag = True
        DataGridView1.Rows.Clear()
        GlobalVariables.g_SelectionChangedFlag = False

        If GlobalVariables.g_RCMDeviceCollection.Count > 0 Then
            For Each RCM As RCMDevice In GlobalVariables.g_RCMDeviceCollection
                AddDataGridViewRow(RCM)
            Next
        End If

        ClearSelection()
        EnableAmplifierMenuItems()
        Update_cboInterfaces()
        UpdateGroupsTreeView()
        txtPresetTitle.Text = GlobalVariables.g_PresetTitle

    End Sub

    ''' <summary>
    ''' Blanks the name editors and sets the route radios of both outputs to input A.
    ''' </summary>
    Private Sub ClearUI()

        txtAmpname.Text = ""
        txtInputaname.Text = ""
        txtInputbname.Text = ""
        txtOutputaname.Text = ""
        rdoAina.Checked = True
        txtOutputbname.Text = ""
        rdoBina.Checked = True

    End Sub

    ''' <summary>
    ''' Returns True when the address box holds a number from 1 to 250 that no unselected row uses.
    ''' Selected rows are skipped, so re-entering a row's own address passes. Example: "12" fails if
    ''' another row's cell 1 shows "12", and "251" fails the range check. On failure it shows an
    ''' error, then focuses and selects the text for correction.
    ''' </summary>
    Private Function ValidateAddress() As Boolean

        ValidateAddress = True

        Dim address As String = txtAddress.Text
        Dim row As DataGridViewRow

        ' Empty or non-numeric input becomes 0, which fails the range check and shows the message.
        Dim parsedAddress As Integer
        If Not Integer.TryParse(address, parsedAddress) Then
            address = "0"
        End If

        ' The uniqueness check compares the typed text with each row's address cell as strings.
        If CInt(address) >= 1 And CInt(address) <= 250 Then
            For Each row In DataGridView1.Rows
                If row.Selected = False Then
                    If address = row.Cells(1).Value.ToString Then
                        ValidateAddress = False
                        Exit For
                    End If
                End If
            Next
        Else
            ValidateAddress = False
        End If

        If ValidateAddress = False Then
            MessageBox.Show("Invalid address. The address may be out of range or already in use." & ControlChars.Cr & "Please enter a unique address between 1 and 250.", "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)

            txtAddress.Focus()
            txtAddress.SelectAll()
        End If

    End Function

#End Region
#Region "Resolution"

    ''' <summary>
    ''' Double-clicking the splitter toggles its distance between 0 and 260, and any other distance
    ''' goes to 260 first.
    ''' </summary>
    Private Sub SplitContainer1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SplitContainer1.MouseDoubleClick

        If SplitContainer1.SplitterDistance = 260 Then
            SplitContainer1.SplitterDistance = 0
        Else
            SplitContainer1.SplitterDistance = 260
        End If

    End Sub

    ''' <summary>
    ''' Maps the resolution combo's text to a size, so "1024 x 768" gives 1024 by 768. Any other
    ''' entry falls back to the full bounds of the primary screen.
    ''' </summary>
    Private Function GetScreenResolution() As Size

        Dim resolution As String
        resolution = cboScreenResolution.SelectedItem.ToString

        If resolution = "800 x 600" Then
            GetScreenResolution.Width = 800
            GetScreenResolution.Height = 600
        ElseIf resolution = "1024 x 768" Then
            GetScreenResolution.Width = 1024
            GetScreenResolution.Height = 768
        ElseIf resolution = "1280 x 1024" Then
            GetScreenResolution.Width = 1280
            GetScreenResolution.Height = 1024

        ElseIf resolution = "1400 x 1050" Then
            GetScreenResolution.Width = 1400
            GetScreenResolution.Height = 1050
        Else
            GetScreenResolution = My.Computer.Screen.Bounds.Size
        End If

    End Function

#End Region
#Region "Undo-Redo"
    ''' <summary>
    ''' Copies the current selection into the global holders: selected amp grid row indexes, the
    ''' text of the group tree's selected node ("" when none) and selected group grid row indexes.
    ''' Each list is cleared first so no stale indexes remain.
    ''' </summary>
    Private Sub GetSelectedObjects()

        GlobalVariables.g_SelectedObjects.SelectedAmpRowIndex.Clear()
        If DataGridView1.SelectedRows.Count > 0 Then
            Dim row As DataGridViewRow

            For Each row In DataGridView1.SelectedRows
                GlobalVariables.g_SelectedObjects.SelectedAmpRowIndex.Add(row.Index)
            Next
        End If

        If TreeView2.SelectedNode IsNot Nothing Then
            GlobalVariables.g_SelectedGroupObjects.SelectedGroupNode = TreeView2.SelectedNode.Text
        Else
            GlobalVariables.g_SelectedGroupObjects.SelectedGroupNode = ""
        End If

        GlobalVariables.g_SelectedGroupObjects.SelectedGroupRowIndex.Clear()
        If DataGridView2.SelectedRows.Count > 0 Then
            Dim row As DataGridViewRow
            For Each row In DataGridView2.SelectedRows
                GlobalVariables.g_SelectedGroupObjects.SelectedGroupRowIndex.Add(row.Index)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Captures the current selection and then pushes it as a new undo entry.
    ''' </summary>
    Private Sub SaveSelectedObjects()
        GetSelectedObjects()
        SaveSelectedObjects(GlobalVariables.g_SelectedObjects, GlobalVariables.g_SelectedGroupObjects)
    End Sub

    ''' <summary>
    ''' Appends one undo entry. The three stacks use 1-based positions and are kept in step, and
    ''' g_CurrentSnapshot is the position of the current entry.
    ''' </summary>
    Private Sub SaveSelectedObjects(ByVal selectedObjects As SelectedObjects, ByVal selectedGroupObjects As SelectedGroupObjects)

        'Remove all undos after this save state
        While GlobalVariables.g_CurrentSnapshot < GlobalVariables.g_SelectedObjectsStack.Count
            ' Each removal at position current+1 shortens the stacks by one until they end at the
            ' current entry. Example: 5 entries with current 3 means two removals, leaving 3, so
            ' redo entries are dropped before the new one is added.
            GlobalVariables.g_UndoStack.Remove(GlobalVariables.g_CurrentSnapshot + 1)
            GlobalVariables.g_SelectedObjectsStack.Remove(GlobalVariables.g_CurrentSnapshot + 1)
            GlobalVariables.g_SelectedGroupObjectsStack.Remove(GlobalVariables.g_CurrentSnapshot + 1)
        End While

        Dim SO As New SelectedObjects
        ' Clone copies the index list, so later changes to the global selection list do not alter
        ' the saved entry.
        SO.SelectedAmpRowIndex = CType(selectedObjects.SelectedAmpRowIndex.Clone, ArrayList)

        GlobalVariables.g_SelectedObjectsStack.Add(SO)

        Dim SGO As New SelectedGroupObjects
        SGO.SelectedGroupNode = selectedGroupObjects.SelectedGroupNode
        SGO.SelectedGroupRowIndex = CType(selectedGroupObjects.SelectedGroupRowIndex.Clone, ArrayList)

        GlobalVariables.g_SelectedGroupObjectsStack.Add(SGO)

        ' The oldest entries, at position 1, are dropped until the count fits g_MaxSnapshots; with
        ' a limit of 20 and 21 entries, one is removed.
        While GlobalVariables.g_SelectedObjectsStack.Count > GlobalVariables.g_MaxSnapshots
            GlobalVariables.g_UndoStack.Remove(1)
            GlobalVariables.g_SelectedObjectsStack.Remove(1)
            GlobalVariables.g_SelectedGroupObjectsStack.Remove(1)
        End While

        ' The new entry becomes current, so nothing is left ahead of it to redo.
        GlobalVariables.g_CurrentSnapshot = GlobalVariables.g_SelectedObjectsStack.Count
        EnableUndoMenuItems()

    End Sub

    ''' <summary>
    ''' Restores a saved selection. Amp rows come from the entry after g_CurrentSnapshot when one
    ''' exists, and group state comes from the current entry, or from the last entry when current
    ''' equals the count. Example: with 5 entries and current 2, amp rows come from entry 3 and
    ''' group state from entry 2. Rows are only set to selected; none are deselected first.
    ''' </summary>
    Private Sub RecallSelectedObjects()

        Dim arrayIndex As Integer = GlobalVariables.g_CurrentSnapshot + 1
        If arrayIndex <= GlobalVariables.g_SelectedObjectsStack.Count Then
            Dim SO As SelectedObjects = CType(GlobalVariables.g_SelectedObjectsStack.Item(arrayIndex), SelectedObjects)
            Dim selecteditem As Integer
            For Each selecteditem In SO.SelectedAmpRowIndex
                DataGridView1.Rows(selecteditem).Selected = True
            Next
        End If

        If GlobalVariables.g_CurrentSnapshot = GlobalVariables.g_SelectedObjectsStack.Count Then
            arrayIndex = GlobalVariables.g_SelectedObjectsStack.Count
        Else
            arrayIndex = GlobalVariables.g_CurrentSnapshot
        End If

        ' Creates a node holder so the saved group node name has somewhere to be stored.
        If GlobalVariables.g_selectedtreenode Is Nothing Then
            GlobalVariables.g_selectedtreenode = New TreeNode
        End If

        Dim SGO As SelectedGroupObjects = CType(GlobalVariables.g_SelectedGroupObjectsStack.Item(arrayIndex), SelectedGroupObjects)

        GlobalVariables.g_selectedtreenode.Text = SGO.SelectedGroupNode
        GlobalVariables.g_lastnode.Text = GlobalVariables.g_selectedtreenode.Text
        UpdateGroupsTreeView()

        If SGO.SelectedGroupRowIndex IsNot Nothing Then
            Dim selecteditem As Integer
            For Each selecteditem In SGO.SelectedGroupRowIndex
                ' Indexes beyond the group grid's current row count are skipped.
                If selecteditem <= DataGridView2.Rows.Count - 1 Then
                    DataGridView2.Rows(selecteditem).Selected = True
                End If
            Next
        End If

    End Sub

#End Region

End Class

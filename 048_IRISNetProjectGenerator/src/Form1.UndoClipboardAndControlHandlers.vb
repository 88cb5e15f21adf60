' Provides undo and redo by reloading serialized project snapshots stored in g_UndoStack, using
' g_CurrentSnapshot as the position. It copies and pastes RCM devices through the clipboard under
' the custom "RCMCollection" format, and it connects the form's controls to the editing routines.
' Every text box follows the same cycle: GotFocus stores the current text in a tmp field, typing
' sets a per-box flag, Enter commits when the text differs, Escape drops the edit, and Leave
' commits only while the flag is still set. Most commits go through UpdateDataGridView. The preset
' title and baud rate instead write globals and then call SaveSelectedObjects followed by
' SaveSnapshot, so each of those commits adds one entry to the undo stack. The checkbox handlers
' keep dependent options checked or enabled in line with the option above them.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Steps back one snapshot and rebuilds the project from its stored text. It does nothing when
    ''' g_CurrentSnapshot is already 0. For example, at index 3 the index becomes 2 and entry 2 of
    ''' g_UndoStack is loaded. After loading, the selection is restored and each interface's
    ''' configuration folder under m_TempPath is brought in line with the reloaded settings.
    ''' </summary>
    Private Sub Undo()
        'undo the last operation
        If g_CurrentSnapshot < 1 Then Return
        ' The index is decremented before loading so that the loaded entry is the state before the
        ' current one.
        g_CurrentSnapshot -= 1

        ' The project is rebuilt from the string, so RecallSelectedObjects has to run afterwards
        ' to reapply the selection to the newly loaded objects.
        LoadProjectFileFromStream(CStr(g_UndoStack.Item(g_CurrentSnapshot)))
        RecallSelectedObjects()

        Dim devIF As DataClasses.NetworkInterface
        ' Loading a snapshot restores the settings but not the support files in the temp folder,
        ' so each interface's files are resynchronized here.
        For Each devIF In DataClasses.NetworkInterfaces.NetworkInterfaceList
            ' For an embedded configuration marked as changed, TempPath is set first so that
            ' GetIRISNetSupportFiles places its files under the current temp folder. An empty
            ' SourceFile skips the fetch entirely.
            If devIF.N8000cfg.UseCfg = True And devIF.N8000cfg.EmbeddedCfg = True And devIF.N8000cfg.EmbeddedCfgChanged = True Then
                devIF.TempPath = m_TempPath
                If String.IsNullOrEmpty(devIF.N8000cfg.SourceFile) = False Then devIF.GetIRISNetSupportFiles(devIF.N8000cfg.SourceFile, devIF.N8000cfg.DeviceName)
            End If
            ' For an embedded configuration not marked as changed, the working folder is rebuilt
            ' from the saved "OriginalCfg" copy, but only when that copy exists. This discards any
            ' files left over from the undone state.
            If devIF.N8000cfg.UseCfg = True And devIF.N8000cfg.EmbeddedCfg = True And devIF.N8000cfg.EmbeddedCfgChanged = False Then
                If My.Computer.FileSystem.DirectoryExists(m_TempPath & "\" & devIF.InterfaceName & "OriginalCfg") Then
                    My.Computer.FileSystem.DeleteDirectory(m_TempPath & "\" & devIF.InterfaceName, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    ' A short pause between deleting the folder and creating the same path again.
                    System.Threading.Thread.Sleep(100)
                    My.Computer.FileSystem.CreateDirectory(m_TempPath & "\" & devIF.InterfaceName)
                    ' The overwrite argument True lets the whole original tree be copied into the
                    ' freshly created folder.
                    My.Computer.FileSystem.CopyDirectory(m_TempPath & "\" & devIF.InterfaceName & "OriginalCfg", m_TempPath & "\" & devIF.InterfaceName, True)
                End If
            End If
        Next
       
    End Sub

    ''' <summary>
    ''' Moves forward one snapshot and reloads it, mirroring Undo. It returns when g_CurrentSnapshot
    ''' is not below g_UndoStack.Count. Only the changed-configuration refetch runs here; the
    ''' OriginalCfg folder restore done in Undo is not repeated.
    ''' </summary>
    Private Sub Redo()
        'redo the last operation
        If g_CurrentSnapshot >= g_UndoStack.Count Then Return
        ' The index is incremented before loading so that the entry after the current state is the
        ' one applied.
        g_CurrentSnapshot += 1

        LoadProjectFileFromStream(CStr(g_UndoStack.Item(g_CurrentSnapshot)))

        RecallSelectedObjects()

        Dim devIF As DataClasses.NetworkInterface
        For Each devIF In DataClasses.NetworkInterfaces.NetworkInterfaceList
            If devIF.N8000cfg.UseCfg = True And devIF.N8000cfg.EmbeddedCfg = True And devIF.N8000cfg.EmbeddedCfgChanged = True Then
                devIF.TempPath = m_TempPath
                If String.IsNullOrEmpty(devIF.N8000cfg.SourceFile) = False Then devIF.GetIRISNetSupportFiles(devIF.N8000cfg.SourceFile, devIF.N8000cfg.DeviceName)
            End If
          
        Next
    End Sub

    ''' <summary>
    ''' Appends the project, serialized by SaveProjectFileToStream(False), to the end of
    ''' g_UndoStack. It neither moves g_CurrentSnapshot nor removes any entries after it.
    ''' </summary>
    Private Sub SaveSnapshot()
        g_UndoStack.Add(SaveProjectFileToStream(False))
    End Sub

    ''' <summary>
    ''' Undo is enabled only while g_CurrentSnapshot is above 1, so at index 1 the Undo items are
    ''' greyed out. The Redo bound is the count of g_SelectedObjectsStack. The menu item and the
    ''' toolbar button are always set to the same value.
    ''' </summary>
    Private Sub EnableUndoMenuItems()
        UndoToolStripMenuItem.Enabled = g_CurrentSnapshot > 1
        UndoToolStripButton.Enabled = g_CurrentSnapshot > 1
        RedoToolStripMenuItem.Enabled = g_CurrentSnapshot < g_SelectedObjectsStack.Count
        RedoToolStripButton.Enabled = g_CurrentSnapshot < g_SelectedObjectsStack.Count
    End Sub

    ''' <summary>
    ''' Copy runs first so that the clipboard holds the selected devices before RemoveAmplifiers is
    ''' called.
    ''' </summary>
    Private Sub ClipboardCutData()
        ClipboardCopyData()
        RemoveAmplifiers()
    End Sub

    ''' <summary>
    ''' Collects every device whose devicenumber equals the first cell of a selected row, sorts the
    ''' collection, serializes it to a single string, and places it on the clipboard. With no
    ''' selected rows the clipboard is left unchanged.
    ''' </summary>
    Private Sub ClipboardCopyData()
        'saves the selected objects from the DataGridView1 onto the clipboard
        Dim collsave As DataClasses.RCMDeviceCollection
        Dim serializedDevices As String
        If DataGridView1.SelectedRows.Count > 0 Then

            collsave = New DataClasses.RCMDeviceCollection
            'now add the selected objects to the new collection
            Dim row As DataGridViewRow
            Dim RCMDevice As DataClasses.RCMDevice
            ' Each selected row is compared against the whole device collection, so the work grows
            ' with rows times devices. If several devices share a number, all of them are added.
            For Each row In DataGridView1.SelectedRows
                For Each RCMDevice In g_RCMDeviceCollection
                    If RCMDevice.devicenumber = CInt(row.Cells(0).Value) Then
                        collsave.Add(RCMDevice)
                    End If
                Next
            Next
            ' Sorting gives the clipboard the collection's own order rather than the order of
            ' SelectedRows, which can differ from the display order.
            collsave.Sort()
            serializedDevices = collsave.Serialize
            ' Clipboard access can throw while another process holds the clipboard. The error is
            ' only written to the console and the copy is lost.
            Try
                Dim data As New DataObject
                ' This format name must match the one tested in ClipboardPasteData and
                ' ClipboardGetDataPresent, or pasting will never be offered.
                data.SetData("RCMCollection", serializedDevices)
                Clipboard.SetDataObject(data)
            Catch ex As Exception
                Console.WriteLine(ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Finds the insert position as the index of the first selected row in display order, walking
    ''' Rows because SelectedRows is not ordered by index. For example, with rows 2 and 5 selected,
    ''' the paste goes in at 2. With nothing selected, Rows.Count is passed, which appends at the
    ''' end.
    ''' </summary>
    Private Sub ClipboardPasteData()

        Dim dRowIndex As Int32
        If DataGridView1.SelectedRows.Count > 0 Then

            For Each row As DataGridViewRow In DataGridView1.Rows
                If row.Selected = True Then
                    dRowIndex = row.Index
                    Exit For
                End If
            Next

            ClipboardPasteData(dRowIndex)
        Else
            ClipboardPasteData(DataGridView1.Rows.Count)
        End If
    End Sub

    ''' <summary>
    ''' Reads the "RCMCollection" text and rebuilds the devices through the Serialize property
    ''' setter. Each device is then inserted at consecutive positions, so clipboard order is kept:
    ''' index 2 with three devices fills positions 2, 3 and 4. Any exception, including one from
    ''' reading the clipboard, is only logged, and nothing after the failing step runs.
    ''' </summary>
    Private Sub ClipboardPasteData(ByVal index As Integer)
        'this paste method allows for adding at an index
        Try
            Dim dataObject As IDataObject = Clipboard.GetDataObject()
            If (dataObject.GetDataPresent("RCMCollection") = True) Then
                Dim collRead As New DataClasses.RCMDeviceCollection
                collRead.Serialize = DirectCast(dataObject.GetData("RCMCollection"), String)

                'insert each preset individually
                SaveSelectedObjects()
                For Each RCMDevice As DataClasses.RCMDevice In collRead
                    ' Address, device number and both system-block outputs are cleared so the
                    ' pasted copies do not carry the originals' values. The device number is
                    ' assigned again by RenumberRCMDevices.
                    RCMDevice.address = ""
                    RCMDevice.devicenumber = 0
                    RCMDevice.outputasystemblock = 0
                    RCMDevice.outputbsystemblock = 0

                    g_RCMDeviceCollection.Insert(index, RCMDevice)
                    index += 1
                Next
                ' Renumbering happens before SaveSnapshot, so an undo to this entry returns the
                ' renumbered list. The dirty flag and UpdateUI follow.
                RenumberRCMDevices()
                SaveSnapshot()
                g_dirtyflag = True
                UpdateUI()
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Enables all three paste entries when the clipboard offers "RCMCollection" and disables them
    ''' otherwise. If the clipboard cannot be read, the entries keep their previous state.
    ''' </summary>
    Private Sub ClipboardGetDataPresent()
        Try
            Dim dataObject As IDataObject = Clipboard.GetDataObject()
            If (dataObject.GetDataPresent("RCMCollection") = True) Then
                PasteToolStripButton.Enabled = True
                PasteToolStripMenuItem.Enabled = True
                PasteToolStripMenuItem1.Enabled = True
            Else
                PasteToolStripButton.Enabled = False
                PasteToolStripMenuItem.Enabled = False
                PasteToolStripMenuItem1.Enabled = False
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
        End Try
    End Sub

#Region "UI Handlers"
#Region "Menu File/Edit"
    ''' <summary>
    ''' Runs on every clipboard change reported by m_ClipChange. DoEvents processes pending window
    ''' messages before the clipboard is queried.
    ''' </summary>
    Private Sub clipChange_ClipboardChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_ClipChange.ClipboardChanged
        ' Occurs if the contents of the clipboard have changed. 
        Application.DoEvents()
        ClipboardGetDataPresent()
    End Sub
#End Region
#Region "Frmview_AddFrames"

    ''' <summary>
    ''' Each channel box is inverted on its own, so A checked and B unchecked becomes A unchecked
    ''' and B checked.
    ''' </summary>
    Private Sub btnToggle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnToggle.Click
        chkChA.Checked = Not (chkChA.Checked)
        chkChB.Checked = Not (chkChB.Checked)
    End Sub

    ''' <summary>
    ''' Checking chkAll forces chkU02 through chkU08 on and locks them. Unchecking only unlocks
    ''' them; they stay checked until the user clears each one.
    ''' </summary>
    Private Sub chkAll_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkAll.CheckedChanged
        If chkAll.Checked = True Then
            chkU02.Checked = True
            chkU02.Enabled = False
            chkU03.Checked = True
            chkU03.Enabled = False
            chkU04.Checked = True
            chkU04.Enabled = False
            chkU05.Checked = True
            chkU05.Enabled = False
            chkU06.Checked = True
            chkU06.Enabled = False
            chkU07.Checked = True
            chkU07.Enabled = False
            chkU08.Checked = True
            chkU08.Enabled = False
        Else
            chkU02.Enabled = True
            chkU03.Enabled = True
            chkU04.Enabled = True
            chkU05.Enabled = True
            chkU06.Enabled = True
            chkU07.Enabled = True
            chkU08.Enabled = True
        End If
    End Sub
#End Region
#Region "frmview_constants"

    Private Sub txtPresetTitle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtPresetTitle.Click

    End Sub

    ''' <summary>
    ''' The title is stored on focus so that Enter can tell whether it was edited.
    ''' </summary>
    Private Sub txtPresetTitle_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtPresetTitle.GotFocus
        txtPresetTitle.SelectAll()
        tmpPresetTitle = txtPresetTitle.Text
    End Sub

    ''' <summary>
    ''' Enter commits only a changed title: it writes g_PresetTitle, moves focus to the grid, and
    ''' records the selection and a snapshot. Escape leaves without committing. Any other key sets
    ''' g_ftptc so that Leave knows typing happened.
    ''' </summary>
    Private Sub txtPresetTitle_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPresetTitle.KeyPress
        Select Case Asc(e.KeyChar)
            Case 13
                'Return (enter)
                e.Handled = True
                If txtPresetTitle.Text <> tmpPresetTitle Then
                    ' The flag is cleared before DataGridView1.Select moves focus. That focus
                    ' change raises Leave, which would otherwise commit and snapshot a second
                    ' time.
                    g_ftptc = False
                    g_PresetTitle = txtPresetTitle.Text
                    DataGridView1.Select()
                    g_dirtyflag = True
                    SaveSelectedObjects()
                    SaveSnapshot()
                End If
            Case 27
                'escape
                e.Handled = True    'this prevents the beep from occurring
                ' The flag is cleared before focus moves here too, so the Leave raised by Select
                ' does nothing.
                g_ftptc = False
                DataGridView1.Select()
            Case Else
                e.Handled = False
                g_ftptc = True
        End Select

    End Sub

    ''' <summary>
    ''' Commits a title that was typed and then left without Enter or Escape, using the same
    ''' selection-then-snapshot order. No comparison with tmpPresetTitle is made, so any keystroke
    ''' leads to a snapshot even if the final text equals the old title.
    ''' </summary>
    Private Sub txtPresetTitle_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtPresetTitle.Leave
        If g_ftptc = True Then
            g_PresetTitle = txtPresetTitle.Text
            g_ftptc = False
            g_dirtyflag = True
            SaveSelectedObjects()
            SaveSnapshot()
        End If
    End Sub

#End Region
#Region "frmview_CWtree"
    ''' <summary>
    ''' Loads children lazily. A node whose only child has empty text holds a placeholder; on first
    ''' expansion the placeholder is removed and EnumerateDirectories adds the real children. Nodes
    ''' with no descendants exit at once. Image index 1 marks a node that has children once
    ''' expanded.
    ''' </summary>
    Private Sub TreeView1_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeExpand
        ' called when the user clicks on the +/- node expand option
        ' e.node = the node being expanded or collapsed 
        If e.Node.GetNodeCount(True) = 0 Then
            Exit Sub
        End If

        Try
            If e.Node.GetNodeCount(False) = 1 And (e.Node.Nodes(0).Text = "") Then
                e.Node.Nodes.Item(0).Remove()
                EnumerateDirectories(e.Node)
            End If
        Catch ex As System.Exception
            ' when the control is loaded the nodecount is one because the fake node is there 
            ' and the treenode never gets added because the event handler is not there.
            ' so ignore the exception. 

        End Try

        If e.Node.GetNodeCount(False) > 0 Then
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        End If
    End Sub

    ''' <summary>
    ''' Image index 0 marks a collapsed node, pairing with index 1 set on expand.
    ''' </summary>
    Private Sub TreeView1_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeCollapse
        e.Node.ImageIndex = 0
        e.Node.SelectedImageIndex = 0
    End Sub

    ''' <summary>
    ''' Only leaf nodes, those with no descendants, are applied. The node text and full path are
    ''' passed to UpdateDataGridView for the outputaspeakersettings column, and clicks on folder
    ''' nodes are ignored.
    ''' </summary>
    Private Sub TreeView1_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseClick
        If e.Node.GetNodeCount(True) = 0 Then
            UpdateDataGridView(dgvColumns.outputaspeakersettings, e.Node.Text, e.Node.FullPath.ToString)
        End If
    End Sub

#End Region
#Region "frmview_interface"
    Private Sub cboInterface_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboInterface.DropDownClosed
        ' Fires on every close of the list, even when the same item is kept, because nothing
        ' compares it with an earlier value.
        UpdateDataGridView(dgvColumns.net, CStr(cboInterface.SelectedItem), "")
    End Sub

    Private Sub cboInterface_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboInterface.GotFocus

    End Sub

    Private Sub cboInterface_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboInterface.SelectionChangeCommitted

    End Sub

    Private Sub cboBaudRate_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboBaudRate.GotFocus
        ' The current baud rate is stored so that SelectionChangeCommitted can ignore reselecting
        ' the same value.
        tmpBaudRate = cboBaudRate.SelectedItem.ToString
    End Sub
    Private Sub cboBaudRate_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboBaudRate.SelectionChangeCommitted
        ' A real change writes g_baudrate and updates tmpBaudRate, so that committing the same
        ' value again adds no snapshot. It then records the selection and a snapshot.
        If (cboBaudRate.SelectedItem.ToString <> tmpBaudRate) Then
            g_baudrate = CStr(cboBaudRate.SelectedItem)
            tmpBaudRate = cboBaudRate.SelectedItem.ToString
            SaveSelectedObjects()
            SaveSnapshot()
        End If
    End Sub

#End Region
#Region "frmview_rcm"
    Private Sub cboAmpID_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAmpID.GotFocus
        ' Same pattern as the baud rate: the stored value lets the commit handler skip unchanged
        ' picks.
        tmpAmpID = cboAmpID.SelectedItem.ToString
    End Sub

    Private Sub cboAmpID_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAmpID.SelectionChangeCommitted
        ' Only a different amp ID is sent to UpdateDataGridView. tmpAmpID is then updated so that
        ' a repeat of the same pick is ignored.
        If (cboAmpID.SelectedItem.ToString <> tmpAmpID) Then
            UpdateDataGridView(dgvColumns.ampid, CStr(cboAmpID.SelectedItem), "")
            tmpAmpID = cboAmpID.SelectedItem.ToString
        End If
    End Sub

    Private Sub txtAddress_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtAddress.Click
        ' Click and GotFocus both select all, so clicking into the box replaces the address
        ' instead of placing the caret mid-text.
        txtAddress.SelectAll()
    End Sub
    Private Sub txtAddress_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAddress.GotFocus
        txtAddress.SelectAll()
        tmpAddress = txtAddress.Text
    End Sub
    ''' <summary>
    ''' Filters address input. Backspace always passes. A digit passes while the text is at most 2
    ''' characters long or some text is selected, so the address stops at 3 digits: "12" accepts
    ''' "3", but "123" rejects a fourth digit unless part of it is selected. Every other key is
    ''' swallowed. Enter validates and commits a changed address. Escape calls DataGridView1Changed
    ''' before returning focus to the grid.
    ''' </summary>
    Private Sub txtAddress_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAddress.KeyPress
        Select Case Asc(e.KeyChar)
            Case 8  ' backspace
                e.Handled = False
                Return
            Case 48 To 57   ' figures 0 through 9
                If (txtAddress.Text.Length <= 2) Then
                    e.Handled = False
                ElseIf txtAddress.SelectionLength > 0 Then
                    e.Handled = False
                Else
                    e.Handled = True
                End If
                ' The flag is set even when the digit was rejected, so Leave will still validate
                ' and commit the text.
                g_ftaddc = True
            Case 13 ' return (enter)
                e.Handled = True
                If txtAddress.Text <> tmpAddress Then
                    ' If ValidateAddress fails, g_ftaddc stays set and focus stays in the box, so
                    ' the same check runs again on Leave.
                    If ValidateAddress() Then
                        UpdateDataGridView(dgvColumns.address, txtAddress.Text, "")
                        g_ftaddc = False
                        DataGridView1.Select()
                    End If
                End If
            Case 27 ' escape
                e.Handled = True
                g_ftaddc = False
                DataGridView1Changed()
                DataGridView1.Select()
            Case Else
                e.Handled = True
        End Select
    End Sub

    Private Sub txtAddress_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtAddress.Leave

        ' Commits on focus loss only after a digit was typed and ValidateAddress passes. Backspace
        ' does not set g_ftaddc, so deleting characters and then leaving commits nothing.
        If g_ftaddc = True Then
            If ValidateAddress() = True Then
                UpdateDataGridView(dgvColumns.address, txtAddress.Text, "")
                g_ftaddc = False
            End If
        End If
    End Sub

    Private Sub txtAmpname_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtAmpname.Click

    End Sub
    Private Sub txtAmpname_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtAmpname.TextChanged

    End Sub
    'save the inputstring so we can detect a change later
    Private Sub txtAmpname_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAmpname.GotFocus
        txtAmpname.SelectAll()
        tmpAmpname = txtAmpname.Text
    End Sub

    Private Sub txtAmpname_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAmpname.KeyPress
        ' Enter commits unless the text is the literal "*NOT EQUAL*" or matches the stored name.
        ' Focus stays in the box. When no commit happens, g_ftanc keeps its value, so an earlier
        ' keystroke still lets Leave commit.
        Select Case Asc(e.KeyChar)
            Case 13 'Return (enter)
                e.Handled = True
                If ((txtAmpname.Text <> "*NOT EQUAL*") And
                    (txtAmpname.Text <> tmpAmpname)) Then
                    g_ftanc = False
                    UpdateDataGridView(dgvColumns.name, txtAmpname.Text, "")
                End If
            Case 27 'escape
                e.Handled = True
                ' The flag is cleared before DataGridView1Changed and the focus move, so the Leave
                ' that follows does not commit the typed text.
                g_ftanc = False
                DataGridView1Changed()
                DataGridView1.Select()
            Case Else
                e.Handled = False
                g_ftanc = True
        End Select
    End Sub
    'we get control when we lose focus of this textbox
    Private Sub txtAmpname_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtAmpname.Leave
        ' No check against tmpAmpname or the "*NOT EQUAL*" literal is made here, so any typing
        ' followed by leaving the box is committed.
        If g_ftanc = True Then
            UpdateDataGridView(dgvColumns.name, txtAmpname.Text, "")
            g_ftanc = False
        End If
    End Sub

    Private Sub txtInputaname_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtInputaname.Click

    End Sub
    'save the inputstring so we can detect a change later
    Private Sub txtInputaname_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtInputaname.GotFocus
        txtInputaname.SelectAll()
        tmpInputaname = txtInputaname.Text
    End Sub
    Private Sub txtInputaname_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtInputaname.KeyPress
        ' Same rules as txtAmpname_KeyPress, applied to the inputaname column with the g_ftianc
        ' flag.
        Select Case Asc(e.KeyChar)
            Case 13 'Return (enter)
                e.Handled = True
                If ((txtInputaname.Text <> "*NOT EQUAL*") And
                    (txtInputaname.Text <> tmpInputaname)) Then
                    g_ftianc = False
                    UpdateDataGridView(dgvColumns.inputaname, txtInputaname.Text, "")
                End If
            Case 27 'escape
                e.Handled = True
                g_ftianc = False
                DataGridView1Changed()
                DataGridView1.Select()
            Case Else
                e.Handled = False
                g_ftianc = True
        End Select
    End Sub

    Private Sub txtInputaname_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtInputaname.Leave
        ' Commits typed text on focus loss without the "*NOT EQUAL*" or unchanged checks made on
        ' Enter.
        If g_ftianc = True Then
            UpdateDataGridView(dgvColumns.inputaname, txtInputaname.Text, "")
            g_ftianc = False
        End If
    End Sub

    Private Sub txtInputbname_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtInputbname.Click

    End Sub
    'save the inputstring so we can detect a change later
    Private Sub txtInputbname_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtInputbname.GotFocus
        txtInputbname.SelectAll()
        tmpInputbname = txtInputbname.Text
    End Sub
    Private Sub txtInputbname_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtInputbname.KeyPress
        ' Same rules as txtAmpname_KeyPress, applied to the inputbname column with the g_ftibnc
        ' flag.
        Select Case Asc(e.KeyChar)
            Case 13 'Return (enter)
                e.Handled = True
                If ((txtInputbname.Text <> "*NOT EQUAL*") And
                    (txtInputbname.Text <> tmpInputbname)) Then
                    g_ftibnc = False
                    UpdateDataGridView(dgvColumns.inputbname, txtInputbname.Text, "")
                End If
            Case 27 'escape
                e.Handled = True
                g_ftibnc = False
                DataGridView1Changed()
                DataGridView1.Select()
            Case Else
                e.Handled = False
                g_ftibnc = True
        End Select
    End Sub
    'we get control when we lose focus of this textbox
    Private Sub txtInputbname_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtInputbname.Leave
        ' As with the other name boxes, only the flag decides whether leaving commits the text.
        If g_ftibnc = True Then
            UpdateDataGridView(dgvColumns.inputbname, txtInputbname.Text, "")
            g_ftibnc = False
        End If
    End Sub
    Private Sub txtOutputaname_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtOutputaname.Click

    End Sub
    'save the inputstring so we can detect a change later
    Private Sub txtOutputaname_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOutputaname.GotFocus
        txtOutputaname.SelectAll()
        tmpOutputaname = txtOutputaname.Text
    End Sub
    Private Sub txtOutputaname_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtOutputaname.KeyPress
        ' Same rules as txtAmpname_KeyPress, applied to the outputaname column with the g_ftoanc
        ' flag.
        Select Case Asc(e.KeyChar)
            Case 13 'Return (enter)
                e.Handled = True
                If ((txtOutputaname.Text <> "*NOT EQUAL*") And (txtOutputaname.Text <> tmpOutputaname)) Then
                    g_ftoanc = False
                    UpdateDataGridView(dgvColumns.outputaname, txtOutputaname.Text, "")
                End If
            Case 27 'escape
                e.Handled = True
                g_ftoanc = False
                DataGridView1Changed()
                DataGridView1.Select()
            Case Else
                e.Handled = False
                g_ftoanc = True
        End Select
    End Sub
    Private Sub txtOutputaname_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtOutputaname.Leave
        ' Commits typed text when focus leaves, with no comparison against tmpOutputaname.
        If g_ftoanc = True Then
            UpdateDataGridView(dgvColumns.outputaname, txtOutputaname.Text, "")
            g_ftoanc = False
        End If
    End Sub

    Private Sub txtOutputbname_Click(ByVal sender As Object, ByVal e As EventArgs) Handles txtOutputbname.Click

    End Sub
    'save the inputstring so we can detect a change later
    Private Sub txtOutputbname_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOutputbname.GotFocus
        txtOutputbname.SelectAll()
        tmpOutputbname = txtOutputbname.Text
    End Sub
    Private Sub txtOutputbname_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtOutputbname.KeyPress
        ' Same rules as txtAmpname_KeyPress, applied to the outputbname column with the g_ftobnc
        ' flag.
        Select Case Asc(e.KeyChar)
            Case 13 'Return (enter)
                e.Handled = True
                If ((txtOutputbname.Text <> "*NOT EQUAL*") And (txtOutputbname.Text <> tmpOutputbname)) Then
                    g_ftobnc = False
                    UpdateDataGridView(dgvColumns.outputbname, txtOutputbname.Text, "")
                End If
            Case 27 'escape
                e.Handled = True
                g_ftobnc = False
                DataGridView1Changed()
                DataGridView1.Select()
            Case Else
                e.Handled = False
                g_ftobnc = True
        End Select
    End Sub
    'we get control when we lose focus of this textbox
    Private Sub txtOutputbname_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txtOutputbname.Leave
        ' Commits on focus loss whenever g_ftobnc was set by typing.
        If g_ftobnc = True Then
            UpdateDataGridView(dgvColumns.outputbname, txtOutputbname.Text, "")
            g_ftobnc = False
        End If
    End Sub

    Private Sub rdoAina_Click(ByVal sender As Object, ByVal e As EventArgs) Handles rdoAina.Click
        ' The handlers run on Click and act only when the button is now checked. Each passes its
        ' own Text as the outputaroute value, so the stored routes are the button captions.
        If rdoAina.Checked = True Then UpdateDataGridView(dgvColumns.outputaroute, rdoAina.Text, "")
    End Sub
    Private Sub rdoAinb_Click(ByVal sender As Object, ByVal e As EventArgs) Handles rdoAinb.Click
        If rdoAinb.Checked = True Then UpdateDataGridView(dgvColumns.outputaroute, rdoAinb.Text, "")
    End Sub
    Private Sub rdoAinab_Click(ByVal sender As Object, ByVal e As EventArgs) Handles rdoAinab.Click
        If rdoAinab.Checked = True Then UpdateDataGridView(dgvColumns.outputaroute, rdoAinab.Text, "")
    End Sub

    Private Sub rdoBina_Click(ByVal sender As Object, ByVal e As EventArgs) Handles rdoBina.Click
        ' Same as the channel A buttons, writing the button caption to the outputbroute column.
        If rdoBina.Checked = True Then UpdateDataGridView(dgvColumns.outputbroute, rdoBina.Text, "")
    End Sub
    Private Sub rdoBinb_Click(ByVal sender As Object, ByVal e As EventArgs) Handles rdoBinb.Click
        If rdoBinb.Checked = True Then UpdateDataGridView(dgvColumns.outputbroute, rdoBinb.Text, "")
    End Sub
    Private Sub rdoBinab_Click(ByVal sender As Object, ByVal e As EventArgs) Handles rdoBinab.Click
        If rdoBinab.Checked = True Then UpdateDataGridView(dgvColumns.outputbroute, rdoBinab.Text, "")
    End Sub
#End Region
#Region "Frmview_project"
    Private Sub chkIncludeSystemBlocks_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkIncludeSystemBlocks.CheckedChanged

        ' Turning system blocks off forces control layers off and locks that box; turning them on
        ' checks and enables it again. Setting chkIncludeControlLayers.Checked raises its
        ' CheckedChanged, which cascades to the panel options.
        If chkIncludeSystemBlocks.Checked = False Then
            chkIncludeControlLayers.Checked = False
            chkIncludeControlLayers.Enabled = False
        Else
            chkIncludeControlLayers.Checked = True
            chkIncludeControlLayers.Enabled = True
        End If

    End Sub
    Private Sub chkIncludeControlLayers_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkIncludeControlLayers.CheckedChanged
        ' Every panel option follows the control-layer box. Off clears and locks each checkbox. On
        ' checks all of them again, discarding any earlier individual choices. The two panel radio
        ' buttons are only enabled or disabled; their checked state is kept.
        If chkIncludeControlLayers.Checked = False Then
            chkCANorMutePanel.Checked = False
            chkCANorMutePanel.Enabled = False
            rdoCANPanel.Enabled = False
            rdoSystemMutePanel.Enabled = False

            chkMemoryPanel.Checked = False
            chkMemoryPanel.Enabled = False

            chkSupervisionPanel.Checked = False
            chkSupervisionPanel.Enabled = False

            chkAmpLevelPanels.Checked = False
            chkAmpLevelPanels.Enabled = False

            chkAmpEQPanels.Checked = False
            chkAmpEQPanels.Enabled = False

            chkAmpDelayPanels.Checked = False
            chkAmpDelayPanels.Enabled = False

            chkAmpTrimPanels.Checked = False
            chkAmpTrimPanels.Enabled = False
        Else
            chkCANorMutePanel.Checked = True
            chkCANorMutePanel.Enabled = True
            rdoCANPanel.Enabled = True
            rdoSystemMutePanel.Enabled = True

            chkMemoryPanel.Checked = True
            chkMemoryPanel.Enabled = True

            chkSupervisionPanel.Checked = True
            chkSupervisionPanel.Enabled = True

            chkAmpLevelPanels.Checked = True
            chkAmpLevelPanels.Enabled = True

            chkAmpEQPanels.Checked = True
            chkAmpEQPanels.Enabled = True

            chkAmpDelayPanels.Checked = True
            chkAmpDelayPanels.Enabled = True

            chkAmpTrimPanels.Checked = True
            chkAmpTrimPanels.Enabled = True
        End If

    End Sub
    Private Sub chkIncludeSupervisionLayer_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkIncludeSupervisionLayer.CheckedChanged
        ' Only enables or disables the two supervision radio buttons; whichever one is checked
        ' stays checked.
        If chkIncludeSupervisionLayer.Checked = False Then
            rdoBasicSupervisionPanel.Enabled = False
            rdoDetailedSupervisionPanel.Enabled = False

        Else
            rdoBasicSupervisionPanel.Enabled = True
            rdoDetailedSupervisionPanel.Enabled = True
        End If
    End Sub

    Private Sub chkFullScreenMode_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkFullScreenMode.CheckedChanged
        ' Outside full-screen mode the mouse option is forced on and locked. Turning full-screen
        ' on unlocks it but keeps its current check.
        If chkFullScreenMode.Checked = False Then
            chkEnableMouse.Checked = True
            chkEnableMouse.Enabled = False
        Else
            chkEnableMouse.Enabled = True
        End If
    End Sub
#End Region
#Region "FrmView_SystemBlocks"
    Private Sub SystemBlockToolStripMenuItem2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SystemBlockToolStripMenuItem2.Click
        CreateSystemBlock()
    End Sub
#End Region

#Region "FrmView_UserGroups"
    ''' <summary>
    ''' Bound through its Handles clause to GroupToolStripMenuItem2; the group items below are
    ''' likewise bound to the controls in their Handles clauses, not those their names suggest.
    ''' </summary>
    Private Sub CreateGroupToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GroupToolStripMenuItem2.Click
        CreateUserGroup()
    End Sub
    Private Sub RenameToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RenameGroupToolStripMenuItem.Click
        RenameUserGroup()
    End Sub
    Private Sub DeleteToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteGroupToolStripMenuItem.Click
        DeleteUserGroup()
    End Sub
    Private Sub AddSelectedDevicesToGroupToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddDeviceToolStripMenuItem1.Click
        DataGridView2_AddDevices()
    End Sub
    Private Sub RemoveSelectedDevicesFromGroupToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteDeviceToolStripMenuItem1.Click
        DataGridView2_DeleteDevices()
    End Sub
    Private Sub ToggleSelectedChAOutputsToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToggleSelectedChAOutputsToolStripMenuItem1.Click
        ' The ChA items pass 2 and the ChB items pass 3 to DataGridView2_ToggleOutputs; the
        ' DataGridView region uses the same pairs.
        DataGridView2_ToggleOutputs(2)
    End Sub
    Private Sub ToggleSelectedChBOutputsToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToggleSelectedChBOutputsToolStripMenuItem1.Click
        DataGridView2_ToggleOutputs(3)
    End Sub
    Private Sub btnCreateGroup_Click(ByVal sender As Object, ByVal e As EventArgs)
        CreateUserGroup()
    End Sub
    Private Sub btnDeleteGroup_Click(ByVal sender As Object, ByVal e As EventArgs)
        DeleteUserGroup()
    End Sub

#End Region

#Region "FrmView_DataGridView"

    Private Sub AddDeviceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddDeviceToolStripMenuItem.Click
        DataGridView2_AddDevices()
    End Sub
    Private Sub DeleteDeviceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteDeviceToolStripMenuItem.Click
        DataGridView2_DeleteDevices()
    End Sub
    Private Sub ToggleSelectedOutputsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToggleSelectedChAOutputsToolStripMenuItem.Click
        DataGridView2_ToggleOutputs(2)
    End Sub
    Private Sub ToggleSelectedChBOutputsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToggleSelectedChBOutputsToolStripMenuItem.Click
        DataGridView2_ToggleOutputs(3)
    End Sub
#End Region

#Region "Buttons"

    Private Sub NewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NewToolStripMenuItem.Click
        NewProject()
    End Sub

    Private Sub OpenToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenToolStripMenuItem.Click
        OpenProject()
    End Sub

    Private Sub MergeProjectToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MergeProjectToolStripMenuItem.Click
        MergeProject()
    End Sub

    Private Sub SaveToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveToolStripMenuItem.Click
        SaveProject()
    End Sub

    Private Sub SaveAsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveAsToolStripMenuItem.Click
        SaveProjectAs()
    End Sub


    Private Sub PrintToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrintToolStripMenuItem.Click

    End Sub

    Private Sub PrintPreviewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrintPreviewToolStripMenuItem.Click

    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExitToolStripMenuItem.Click
        CloseApplication()
    End Sub

    Private Sub UndoToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UndoToolStripMenuItem.Click
        ' Undo must run first because EnableUndoMenuItems reads the g_CurrentSnapshot value that
        ' Undo has just changed.
        Undo()
        EnableUndoMenuItems()
    End Sub

    Private Sub RedoToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RedoToolStripMenuItem.Click
        ' As with Undo, the menu state is refreshed only after Redo has moved the index.
        Redo()
        EnableUndoMenuItems()
    End Sub

    Private Sub CutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CutToolStripMenuItem.Click
        ClipboardCutData()
    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CopyToolStripMenuItem.Click
        ClipboardCopyData()
    End Sub

    Private Sub PasteToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PasteToolStripMenuItem.Click
        ' The menu paste uses the overload that inserts at the first selected row, or at the end
        ' when no row is selected.
        ClipboardPasteData()
    End Sub

#End Region
#End Region

End Class

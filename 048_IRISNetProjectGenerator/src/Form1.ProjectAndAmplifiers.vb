' Handles the project lifecycle of the form (new, open, merge, save) and adds, inserts, duplicates
' and deletes amplifier devices. Project state lives in shared globals, such as the device
' collection, user groups, the network interface list, counters and g_dirtyflag, plus a temp
' folder at m_TempPath that holds cfg folders named after devices or interfaces. Opening clears
' everything and loads the project text from a zip entry named like the archive or from a plain
' file, then refills the temp folder. Saving copies the globals back into g_ProjectFile,
' serializes it and zips it with the cfg folders that survive. Each edit sets g_dirtyflag and
' takes a snapshot, and New, Open and the recent-files list first offer to save while that flag is
' set.
#Region "Imports and comments"

Imports System.IO
Imports DataClasses

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Project: Delete temp"

    ''' <summary>
    ''' Removes the whole temp workspace; any error from the delete is swallowed, so a locked file
    ''' leaves the folder behind without a message.
    ''' </summary>
    Private Sub DeleteTemp()
        ' With no temp path set there is nothing to delete, and passing an empty path to the
        ' delete call is avoided.
        If String.IsNullOrEmpty(m_TempPath) Then
            Exit Sub
        End If
        If My.Computer.FileSystem.DirectoryExists(m_TempPath) Then
            Try
                My.Computer.FileSystem.DeleteDirectory(m_TempPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region "Project: New"

    '   Creates an empty project file

    Private Sub NewProject()

        ' SaveChanges returns False when the user cancels or a save does not complete, and then
        ' the current project is kept.
        If g_dirtyflag = True Then
            If SaveChanges() = False Then
                Exit Sub
            End If
        End If

        ClearProject()
        ' Selection and snapshot are taken after clearing, so the first undo state is the empty
        ' project.
        SaveSelectedObjects()
        SaveSnapshot()
    End Sub

#End Region

#Region "Project: Clear"

    '   Clears the project file and GUI

    Private Sub ClearProject()

        ' Title and g_projectfilename both use "Untitled"; SaveProject compares against that exact
        ' name to decide whether to ask for a file name.
        Me.Text = "Untitled - IRIS-Net Project Generator"

        '   Clear datagridviews

        DataGridView1.Rows.Clear()
        DataGridView2.Rows.Clear()

        '   Clear treeview

        TreeView2.Nodes.Clear()

        '   Clear global variables

        NetworkInterfaces.NetworkInterfaceList.Clear()
        ' Every collection and counter that LoadProjectFileFromStream or the amp routines depend
        ' on is reset here, so a later load starts from an empty state.
        g_RCMDeviceCollection.Clear()
        g_RCM24speakergroups.Clear()
        g_RCM26speakergroups.Clear()
        g_usergroups.Clear()
        ' Device numbering and bus addresses start again at 1; AddAmplifiers hands out g_address
        ' and raises it by one per amp.
        g_RCMDeviceNumber = 1
        g_address = 1
        ' g_numampsadded is the number of amps AddAmplifiers inserts per call, so it goes back to
        ' one.
        g_numampsadded = 1
        g_totalamps = 0
        g_dirtyflag = False
        g_projectfilename = "Untitled"
        g_PresetTitle = "Untitled Preset"
        txtPresetTitle.Text = g_PresetTitle
        g_systemblocknumber = 1
        ' Undo history is emptied together with the snapshot index so that undo cannot step into
        ' the previous project.
        g_CurrentSnapshot = 0
        g_UndoStack.Clear()
        g_SelectedObjectsStack.Clear()
        g_SelectedGroupObjectsStack.Clear()
        g_selectedtreenode = Nothing
        EnableUndoMenuItems()

        EnableGroupMenuItems()
        ClearUI()
        UpdateUI()
        ' The temp workspace is prepared last, after every list has been emptied.
        CreateTemp()

    End Sub

#End Region

#Region "Project: Open"

    '   Loads a selected project file

    Private Sub OpenProject()

        If g_dirtyflag = True Then
            If SaveChanges() = False Then
                Exit Sub
            End If
        End If

        Dim dlg As New OpenFileDialog()

        With dlg
            .RestoreDirectory = True
            ' Dialogs open in the template folder and accept only .dsg files, which may be zip
            ' archives or plain project text.
            .InitialDirectory = g_TEMPLATEPATH
            .Filter = "project generator files (*.dsg)|*.dsg"
            .FilterIndex = 1
            .FileName = ""
        End With

        '   display open file dialog

        If dlg.ShowDialog() = DialogResult.OK Then
            If Not dlg.FileName = "" Then
                OpenProject(dlg.FileName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The current project is cleared before reading, so a file that fails to load leaves an
    ''' emptied project and a warning instead of the previous one.
    ''' </summary>
    Private Sub OpenProject(ByVal filePath As String)
        Dim stream As StreamReader = Nothing
        Dim zip As New ZipHandler
        ClearProject()
        Try
            If zip.IsZipFile(filePath) Then
                ' The project text is the archive entry named like the archive file itself;
                ' SaveToZip writes the entry under that name.
                stream = zip.UnzipFileToMemory(Path.GetFileName(filePath), filePath)
                LoadProjectFileFromStream(stream.ReadToEnd())
                NetworkInterfaces.ReadN8000CfgDataFromFile(filePath)
                If Not My.Computer.FileSystem.DirectoryExists(m_TempPath) Then
                    CreateTemp()
                End If

                ' The whole archive is then extracted into the temp workspace so that the cfg
                ' subfolders are available to SaveToZip later.
                zip.UnzipFolderToDisc(filePath, m_TempPath)

                '   Delete interface cfg file(s)

                For Each tempFile As String In My.Computer.FileSystem.GetFiles(m_TempPath)
                    ' Only files directly in the temp folder are removed; the cfg subfolders
                    ' extracted from the archive stay.
                    My.Computer.FileSystem.DeleteFile(tempFile)
                Next

            Else

                '   read from file
                Dim fs As FileStream = File.OpenRead(filePath)
                ' Non-zip files are read as plain project text, the format that Save writes.
                stream = New StreamReader(fs)
                LoadProjectFileFromStream(stream.ReadToEnd())
                fs.Close()
            End If

            '   file load successful

            g_projectfilename = filePath
            ' Name, recent-files entry and title are set only after loading succeeded; any
            ' exception jumps to the warning instead.
            m_MruList.Add(filePath)
            Me.Text = Path.GetFileNameWithoutExtension(g_projectfilename) & " - IRIS-Net Project Generator"
            ' Selection and snapshot give undo a base state for the loaded project.
            SaveSelectedObjects()
            SaveSnapshot()
            UpdateUI()
        Catch ex As Exception
            MessageBox.Show("Unable to open selected file.", "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' The reader exists only if opening got that far, so it is checked before closing.
            If Not stream Is Nothing Then
                stream.Close()
            End If
        End Try
    End Sub

    Private Sub LoadProjectFileFromStream(ByVal stream As String)
        ' The loaded project replaces g_ProjectFile, and its collections become the working
        ' globals that the rest of the form edits.
        g_ProjectFile = g_ProjectFile.LoadFromStream(stream)
        NetworkInterfaces.NetworkInterfaceList = g_ProjectFile.NetworkInterfaceCollection
        g_RCMDeviceCollection = g_ProjectFile.RCMDeviceCollection
        g_usergroups = g_ProjectFile.UserGroupsCollection
        ' The next system block takes the number after the loaded ones.
        RenumberSystemBlocks()
        ' Counters continue after the loaded devices, for example 12 loaded devices give a next
        ' device number of 13 and a total of 12.
        g_RCMDeviceNumber = g_RCMDeviceCollection.Count + 1
        g_totalamps = g_RCMDeviceCollection.Count
        ' GetHighestAddress is called after the device list is in place, so it works on the loaded
        ' devices.
        GetHighestAddress()
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Pushes the working globals and the temp path back into g_ProjectFile before serializing,
    ''' since edits are made to the globals and not to g_ProjectFile; both callers in this form pass
    ''' True.
    ''' </summary>
    Private Function SaveProjectFileToStream(ByVal IgnoreN8000CfgData As Boolean) As String
        g_ProjectFile.TempPath = m_TempPath
        g_ProjectFile.baudrate = g_baudrate
        g_ProjectFile.net = g_net
        g_ProjectFile.presettitle = g_PresetTitle
        g_ProjectFile.NetworkInterfaceCollection = NetworkInterfaces.NetworkInterfaceList
        g_ProjectFile.RCMDeviceCollection = g_RCMDeviceCollection
        g_ProjectFile.UserGroupsCollection = g_usergroups
        Return g_ProjectFile.SerializeProjectFile(IgnoreN8000CfgData)
    End Function

    ''' <summary>
    ''' Picking a recent file uses the same save-changes guard as the menu commands before opening
    ''' it.
    ''' </summary>
    Private Sub m_MruList_ItemClicked(ByVal sender As Object, ByVal e As MruItemClickedEventArgs) Handles m_MruList.ItemClicked
        If g_dirtyflag = True Then
            If SaveChanges() = False Then
                Exit Sub
            End If
        End If
        OpenProject(e.FileName)
    End Sub

#End Region

#Region "Project: Merge"

    '   Merges g_ProjectFile into g_MergeProjectFile

    Private Sub MergeProject()
        ' Picks a second project and inserts its devices and groups into the current one without
        ' clearing it.
        Dim dlg As New OpenFileDialog
        Dim index As Integer
        Dim offset As Integer

        '   Display dialog box to select project file

        With dlg
            .RestoreDirectory = True
            .InitialDirectory = g_TEMPLATEPATH
            .Filter = "project generator files (*.dsg)|*.dsg"
            .FilterIndex = 1
            .FileName = ""
            .Title = "Merge Projects"
        End With

        If dlg.ShowDialog() = DialogResult.OK Then
            ' Both merge globals are reset first; OpenMergeProject leaves them Nothing when the
            ' file cannot be read, and the check below then ends the merge.
            g_MergeRCMDeviceCollection = Nothing
            g_MergeUsergroups = Nothing
            If Not dlg.FileName = "" Then

                '   Load project file to merge

                OpenMergeProject(dlg.FileName)
            End If
            If g_MergeRCMDeviceCollection Is Nothing OrElse g_MergeUsergroups Is Nothing Then
                Exit Sub
            End If

            '   Apply the changes

            If DataGridView1.SelectedRows.Count > 0 Then
                index = DataGridView1.SelectedRows.Count - 1
                ' Column 0 holds the 1-based device number, so subtracting one gives the 0-based
                ' insert position, e.g. device 5 selected gives 4 and the merged devices go in
                ' front of it.
                offset = CInt(DataGridView1.SelectedRows(index).Cells(0).Value) - 1
                MergeProject(offset)
            Else
                ' With no selection the devices are appended after the last row.
                MergeProject(DataGridView1.Rows.Count)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Inserts the merged devices at index, then remaps their group references and folds their
    ''' groups into g_usergroups by name.
    ''' </summary>
    Private Sub MergeProject(ByVal index As Integer)
        Dim newgroupnumber As Integer
        Dim merged As Boolean
        SaveSelectedObjects()

        '   the preset(s) and groupitems need to be updated with their new device numbers

        For j As Integer = g_MergeRCMDeviceCollection.Count To 1 Step -1
            If g_MergeUsergroups.Count > 0 Then
                For Each group As Group In g_MergeUsergroups
                    For Each groupitem As GroupItem In group.groupitems
                        If groupitem.devicenumber = g_MergeRCMDeviceCollection(j - 1).devicenumber Then
                            groupitem.devicenumber = index + j
                        End If
                    Next
                Next
            End If
        Next

        '   add the devices

        For Each device As RCMDevice In g_MergeRCMDeviceCollection
            ' Address and number are blanked so RenumberRCMDevices gives the inserted devices
            ' their place in the combined list.
            device.address = ""
            device.devicenumber = 0
            g_RCMDeviceCollection.Insert(index, device)
            ' Each later merged device goes right after the previous one, keeping their original
            ' order.
            index += 1
        Next

        '   renumber the devices

        RenumberRCMDevices()

        '   add the groups

        merged = False
        ' Groups that have no matching name are numbered after the existing groups, e.g. 4
        ' existing groups give 5, 6 and so on.
        newgroupnumber = g_usergroups.Count + 1

        For Each mergegroup As Group In g_MergeUsergroups
            For Each group As Group In g_usergroups
                ' A group with the same name takes the existing group number, and its items are
                ' appended to that group rather than creating a duplicate.
                If mergegroup.groupname = group.groupname Then
                    mergegroup.groupnumber = group.groupnumber
                    For Each groupitem As GroupItem In mergegroup.groupitems
                        groupitem.groupnumber = group.groupnumber
                        group.groupitems.Add(groupitem)
                    Next
                    merged = True
                    Exit For
                End If
            Next
            If merged = False Then
                mergegroup.groupnumber = newgroupnumber
                For Each groupitem As GroupItem In mergegroup.groupitems
                    groupitem.groupnumber = newgroupnumber
                Next
                g_usergroups.Add(mergegroup)
                newgroupnumber += 1
            Else
                ' The flag is reset for the next merged group, because it was set inside the inner
                ' loop only when a match was found.
                merged = False
            End If
        Next

        '   update system block output routing

        For Each group As Group In g_usergroups
            ' For each system block group, both outputs of every device listed in it are routed to
            ' that group's number, so merged devices follow their merged group.
            If group.grouptype = "systemblock" Then
                For Each groupitem As GroupItem In group.groupitems
                    For Each device As RCMDevice In g_RCMDeviceCollection
                        If device.devicenumber = groupitem.devicenumber Then
                            device.outputasystemblock = group.groupnumber
                            device.outputbsystemblock = group.groupnumber
                            ' Only the first device with the matching number is updated for each
                            ' group item.
                            Exit For
                        End If
                    Next
                Next
            End If
        Next

        '   snapshot the altered project file and update the UI

        g_dirtyflag = True
        ' The merge is marked unsaved and snapshotted as one undo step.
        SaveSnapshot()
        UpdateUI()

    End Sub

    ''' <summary>
    ''' Unlike OpenProject this neither clears the project nor extracts the archive's folders; only
    ''' the project entry is read.
    ''' </summary>
    Private Sub OpenMergeProject(ByVal filePath As String)
        Dim stream As StreamReader = Nothing
        Dim zip As New ZipHandler
        Try
            If zip.IsZipFile(filePath) Then
                stream = zip.UnzipFileToMemory(Path.GetFileName(filePath), filePath)
                MergeProjectFileFromStream(stream.ReadToEnd(), filePath)
            Else

                '   read from file
                Dim fs As FileStream = File.OpenRead(filePath)
                stream = New StreamReader(fs)
                MergeProjectFileFromStream(stream.ReadToEnd(), filePath)
                fs.Close()
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to open the selected file.", "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            If Not stream Is Nothing Then
                stream.Close()
            End If
        End Try

    End Sub

    Private Sub MergeProjectFileFromStream(ByVal stream As String, ByVal filePath As String)
        ' A separate ProjectFile is used so that g_ProjectFile stays untouched; only its device
        ' and group collections are handed to MergeProject through the merge globals.
        Dim mergeprojectfile As New ProjectFile
        mergeprojectfile.TempPath = m_TempPath
        mergeprojectfile.MergeFromStream(stream, filePath)
        g_MergeRCMDeviceCollection = mergeprojectfile.RCMDeviceCollection
        g_MergeUsergroups = mergeprojectfile.UserGroupsCollection
    End Sub

#End Region

#Region "Project: Save Changes"

    Private Function SaveChanges() As Boolean

        Dim dr As DialogResult = MessageBox.Show("Do you want to save your changes to " & System.IO.Path.GetFileNameWithoutExtension(g_projectfilename) & "?", "IRIS-Net Project Generator", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        ' Yes saves and lets the caller continue only if the save completed. No discards and lets
        ' the caller continue. Any other result, such as closing the box, returns False to stop it.
        If dr = Windows.Forms.DialogResult.Yes Then
            SaveProject()
            ' SaveProjectAs leaves the flag set when its dialog is cancelled, and SaveToZip leaves
            ' it set on an error, so either case stops the caller.
            Return g_dirtyflag = False
        ElseIf dr = Windows.Forms.DialogResult.No Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Project: Save"

    '   Saves ProjectFile to the project file with the global project file name

    Private Sub SaveProject()

        ' A project that was never saved still carries the name set by ClearProject and needs a
        ' file name first.
        If g_projectfilename = "Untitled" Then

            '   the project file has not been named and saved previously

            SaveProjectAs()

        Else

            '   the project file has a name

            SaveToZip(g_projectfilename)

        End If

    End Sub

#End Region

#Region "Project: Save As"

    '   Saves ProjectFile to a user-selected project file

    Private Sub SaveProjectAs()
        Dim dlg As New SaveFileDialog()

        With dlg
            .Title = "Save Project Template As"
            .Filter = "project generator files (*.dsg)|*.dsg"
            .FilterIndex = 1
            .InitialDirectory = g_TEMPLATEPATH
            .AddExtension = True
            ' The name and recent-files list change only when the user confirms, so cancelling
            ' keeps the previous name.
            .FileName = "*.dsg"
        End With

        If dlg.ShowDialog() = DialogResult.OK Then
            g_projectfilename = dlg.FileName
            SaveToZip(g_projectfilename)
            m_MruList.Add(g_projectfilename)
            Me.Text = Path.GetFileNameWithoutExtension(g_projectfilename) & " - IRIS-Net Project Generator"
        End If

    End Sub

#End Region

#Region "Project: Save to File"

    ''' <summary>
    ''' Writes the serialized project as plain text without cfg folders; OpenProject reads such a
    ''' file through its non-zip branch.
    ''' </summary>
    Private Sub Save(ByVal FileName As String)
        Try
            Dim writer As New StreamWriter(FileName)
            writer.Write(SaveProjectFileToStream(True))
            writer.Close()
            ' The flag is cleared only when the write finished without an exception.
            g_dirtyflag = False 'dirty flag set to false when file saved
        Catch ex As Exception
            MessageBox.Show("Error saving file.", "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Project: SaveToZip"

    '   Saves ProjectFile to the specified project file

    Private Sub SaveToZip(ByVal FileName As String)

        Dim tempDirectory As String
        Dim tempProjectFilename As String
        Dim zip As ZipHandler
        Dim folder As String
        Dim deviceidentifier As String

        Try

            '   this is to be sure we can write to the temp directory

            tempDirectory = System.IO.Path.GetDirectoryName(FileName) & "\temp\"
            ' The project entry gets the same file name as the archive, which is the entry
            ' OpenProject reads back.
            tempProjectFilename = tempDirectory & Path.GetFileName(FileName)
            zip = New ZipHandler()

            '   verify temp directory exists within the user-selected project file location

            Directory.CreateDirectory(tempDirectory)

            '   Copy directories (for device / interface cfg files) to \temp

            If My.Computer.FileSystem.DirectoryExists(m_TempPath) Then
                ' Each subfolder of the temp workspace is named by a device or interface
                ' identifier and holds its cfg files.
                For Each folder In My.Computer.FileSystem.GetDirectories(m_TempPath)

                    ' GetFileName on a folder path yields the last folder name, which is used as
                    ' the identifier.
                    deviceidentifier = Path.GetFileName(folder)

                    '   check if network interface or rcm device exists

                    If (Not NetworkInterfaces.NetworkInterfaceList.Contains(deviceidentifier)) AndAlso
                        (Not deviceidentifier.EndsWith("OriginalCfg")) Then

                        '   interface or device doesn't exist anymore
                        '   delete the associated directory

                        My.Computer.FileSystem.DeleteDirectory(folder, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Else

                        '   remove any cfg files from temp directory

                        For Each netInterface As NetworkInterface In NetworkInterfaces.NetworkInterfaceList
                            ' Folders of interfaces whose cfg is not embedded are removed from the
                            ' workspace, so they are not copied into the archive.
                            If folder.Contains(netInterface.InterfaceName) Then
                                If netInterface.N8000cfg.EmbeddedCfg = False Then
                                    My.Computer.FileSystem.DeleteDirectory(folder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                                End If
                            End If
                        Next

                    End If

                    '   Copy new / old files and filter out the interface OriginalCfg files

                    If My.Computer.FileSystem.DirectoryExists(folder) AndAlso
                        (Not deviceidentifier.EndsWith("OriginalCfg")) Then

                        ' Only folders that survived the clean-up are copied, and OriginalCfg
                        ' folders are never copied, though they stay in the workspace.
                        My.Computer.FileSystem.CreateDirectory(tempDirectory & "\" & deviceidentifier)
                        My.Computer.FileSystem.CopyDirectory(m_TempPath & "\" &
                                                              deviceidentifier, tempDirectory & "\" & deviceidentifier, True)
                    End If

                Next
            End If

            '   create temp project file

            Dim writer As New StreamWriter(tempProjectFilename)
            ' The project text is written into the staging folder before the cfg data so that both
            ' end up in the same archive.
            writer.Write(SaveProjectFileToStream(True))
            writer.Close()

            '   write n8000 cfg file to disc

            NetworkInterfaces.WriteN8000CfgDataToFile(tempDirectory)

            '   zip temp directory contents to the specified project file

            zip.ZipFolder(tempDirectory, FileName, "ARCHIV")

            '   delete temporary directory

            My.Computer.FileSystem.DeleteDirectory(tempDirectory, FileIO.DeleteDirectoryOption.DeleteAllContents)

            '   set the dirty flag to false

            g_dirtyflag = False
        Catch ex As Exception
            MessageBox.Show("Error saving file.", "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Project: Close"

    Private Sub CloseApplication()
        Me.Close()
    End Sub

#End Region

#Region "Insert Amplifiers"

    ''' <summary>
    ''' Inserts new amps in front of the selected device; does nothing without a selection.
    ''' </summary>
    Private Sub InsertAmplifiers()

        Dim index As Integer
        Dim net As NetworkInterface

        '   Only insert amps if one or more rows is selected

        If DataGridView1.SelectedRows.Count > 0 Then

            '   Display dialog to select amplifier type, id and amount

            If dlgAddAmplifiers.ShowDialog() = DialogResult.OK Then

                index = DataGridView1.SelectedRows.Count - 1
                ' SelectedRows(Count - 1) is the last entry of the selection collection; its
                ' device number minus one is the 0-based position, e.g. device 3 gives index 2.
                index = CInt(DataGridView1.SelectedRows(index).Cells(0).Value) - 1
                net = dlgAddAmplifiers.NetworkInterface

                '   Insert the device into the project file

                AddAmplifiers(index, net)

            End If
        End If

    End Sub

#End Region

#Region "Add Amplifiers"

    ''' <summary>
    ''' Appends new amps after the last row.
    ''' </summary>
    Private Sub AddAmplifiers()

        Dim net As NetworkInterface

        '   Display dialog to select amplifier type, id and amount

        If dlgAddAmplifiers.ShowDialog() = DialogResult.OK Then

            '   Add the device(s) to the project file

            net = dlgAddAmplifiers.NetworkInterface
            ' Rows.Count is used as the insert position, which puts the new devices after the
            ' existing ones.
            AddAmplifiers(DataGridView1.Rows.Count, net)

        End If

    End Sub

    ''' <summary>
    ''' Inserts g_numampsadded devices starting at index, each with the next bus address, and adds a
    ''' grid row at the same index so grid and collection stay aligned.
    ''' </summary>
    Private Sub AddAmplifiers(ByVal index As Integer, ByVal net As NetworkInterface)
        Dim i As Integer
        Dim device As RCMDevice

        SaveSelectedObjects()

        For i = 1 To g_numampsadded
            device = New RCMDevice()
            device.address = g_address.ToString
            device.ampid = g_ampid
            ' The device type follows from the amp id, see GetDeviceType.
            device.devicetype = GetDeviceType(device.ampid)
            device.networkinterface = net
            g_RCMDeviceCollection.Insert(index, device)
            AddDataGridViewRow(index, device)

            '   next insert position is after the amp just inserted

            g_address += 1
            index += 1
            ' Addresses stop at 250: with g_address at 249 and three amps added, they get 249, 250
            ' and 250.
            If g_address > 250 Then
                g_address = 250
            End If
            ' Both counters grow by one per amp, matching how LoadProjectFileFromStream sets them
            ' from the device count.
            g_totalamps += 1
            g_RCMDeviceNumber += 1
        Next

        '   renumber the project file starting with RCM #1

        RenumberRCMDevices()

        '   update UI and snapshot the project file

        g_dirtyflag = True
        ' All amps added in one call form a single undo step.
        SaveSnapshot()
        UpdateUI()

    End Sub

    ''' <summary>
    ''' Maps an amp id to its controller type; any id not in the list, including an empty one, gives
    ''' "RCM26".
    ''' </summary>
    Private Function GetDeviceType(ByVal ampid As String) As String

        '   RCM24's = P900RL, P900RT, P1200RL, P1200RT, P3000RL
        '   RCM26's = all others

        Select Case ampid
            Case "P900RL", "P900RT", "P1200RL", "P1200RT", "P3000RL"
                Return "RCM24"
            Case Else
                Return "RCM26"
        End Select

    End Function

#End Region

#Region "Duplicate Amplifiers"

    ''' <summary>
    ''' Copies the selected devices and inserts the copies after the first entry of the selection
    ''' collection.
    ''' </summary>
    Private Sub DuplicateAmplifiers()

        Dim index As Integer
        Dim copybuffer As RCMDeviceCollection
        Dim copyamp As RCMDevice

        '   Only insert amps if one or more rows is selected

        If DataGridView1.SelectedRows.Count > 0 Then

            '   Load selected amplifiers into amp buffer

            copybuffer = New RCMDeviceCollection()
            For Each row As DataGridViewRow In DataGridView1.SelectedRows
                For Each device As RCMDevice In g_RCMDeviceCollection

                    ' Each device is copied field by field so the buffer holds new device objects,
                    ' not the ones in g_RCMDeviceCollection.
                    copyamp = New RCMDevice()
                    copyamp.address = device.address
                    copyamp.ampid = device.ampid
                    copyamp.devicenumber = device.devicenumber
                    copyamp.devicetype = device.devicetype
                    copyamp.inputaname = device.inputaname
                    copyamp.inputbname = device.inputbname
                    copyamp.name = device.name
                    copyamp.networkinterface = device.networkinterface
                    copyamp.outputaname = device.outputaname
                    copyamp.outputaroute = device.outputaroute
                    copyamp.outputaspeaker = device.outputaspeaker
                    copyamp.outputaspeakersettings = device.outputaspeakersettings
                    copyamp.outputaspeakersettingspath = device.outputaspeakersettingspath
                    copyamp.outputasystemblock = device.outputasystemblock
                    copyamp.outputbname = device.outputbname
                    copyamp.outputbroute = device.outputbroute
                    copyamp.outputbspeaker = device.outputbspeaker
                    copyamp.outputbspeakersettings = device.outputbspeakersettings
                    copyamp.outputbspeakersettingspath = device.outputbspeakersettingspath
                    copyamp.outputbsystemblock = device.outputbsystemblock
                    copyamp.preset = device.preset

                    ' Only copies whose device number equals the row's column-0 value are kept,
                    ' which ties each selected row to its device.
                    If device.devicenumber = CInt(row.Cells(0).Value) Then
                        copybuffer.Add(copyamp)
                    End If

                Next
            Next

            '   paste buffer amps into the project file

            copybuffer.Reverse()

            ' Here the device number is not reduced by one, so for device 3 the copies start at
            ' position 3, right after that device.
            index = CInt(DataGridView1.SelectedRows(0).Cells(0).Value)
            SaveSelectedObjects()

            For Each copyamp In copybuffer

                ' Copies lose address, number and system block routing, so they are renumbered
                ' like new devices and start outside every system block.
                copyamp.address = ""
                copyamp.devicenumber = 0
                copyamp.outputasystemblock = 0
                copyamp.outputbsystemblock = 0
                g_RCMDeviceCollection.Insert(index, copyamp)
                index += 1

            Next

            '   renumber the devices

            RenumberRCMDevices()

            '   update UI and snapshot the project file

            g_dirtyflag = True
            ' The duplication is marked unsaved and snapshotted as a single undo step.
            SaveSnapshot()
            UpdateUI()

        End If

    End Sub

#End Region

#Region "Delete Amplifiers"

    ''' <summary>
    ''' Removes the selected amps only after the user confirms; does nothing without a selection.
    ''' </summary>
    Private Sub DeleteAmplifiers()

        '   Only remove amps if one or more rows is selected

        If DataGridView1.SelectedRows.Count > 0 Then

            If MessageBox.Show("Do you want to delete the selected amplifiers?", "Delete Amplifiers",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                '   Remove the amp(s) from the project file

                RemoveAmplifiers()

            End If
        End If

    End Sub

#End Region


End Class

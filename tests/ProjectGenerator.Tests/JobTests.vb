' Drives the main form as a user would, through its menus, buttons and dialogs, and then checks
' the global project state, the grids and the files written. Each dialog a click will open is
' answered in advance with Ui.Answer, one handler per dialog, in the order the dialogs appear.
' Most tests start from TwoAmps, which begins a new project, because the project lives in shared
' globals such as g_RCMDeviceCollection, g_usergroups and NetworkInterfaces and would otherwise
' carry over from earlier tests. Project, source and generated files go to one temporary folder,
' and each is deleted before it is written so that assertions see only this run's output.
Imports System.IO
Imports DataClasses
Imports IRIS_Net_Project_Generator

''' <summary>
''' The program's jobs, driven through Form1's menus and dialogs as a user would.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' This folder holds every file the tests write. TwoAmps creates it before any test saves.
    ''' </summary>
    Private Shared ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "PGTests")

    ''' <summary>
    ''' A fresh project holding one RCM24 (P900RL) and one RCM26 (Dynacord H 2500).
    ''' </summary>
    Private Shared Function TwoAmps() As Form1
        ' Project state is global, so a project left unsaved by an earlier test makes New prompt
        ' first. The queued No discards that project.
        Dim form = Ui.Main()
        If g_dirtyflag Then Ui.Answer(Click("No"))
        form.NewToolStripMenuItem.PerformClick()
        ' One pass is made per amplifier ID. NewProjectAddEditDeleteAmplifiers asserts that P900RL
        ' becomes an RCM24 and Dynacord H 2500 an RCM26.
        For Each ampid As String In {"P900RL", "Dynacord H 2500"}
            Ui.Answer(Sub(d)
                          Dim dlg = CType(d, dlgAddAmplifiers)
                          dlg.cboAmpID.SelectedItem = ampid
                          dlg.OK_Button.PerformClick()
                      End Sub)
            form.AddAmplifiersToolStripMenuItem.PerformClick()
        Next
        Directory.CreateDirectory(Work)
        Return form
    End Function

    Private Shared Sub SelectRows(ByVal form As Form1, ParamArray rows As Integer())
        ' The global selection flag is set before the grid selection is rebuilt. ClearSelection
        ' drops any earlier rows, so only the given zero-based rows stay selected.
        g_SelectionChangedFlag = True
        form.DataGridView1.ClearSelection()
        For Each r As Integer In rows
            form.DataGridView1.Rows(r).Selected = True
        Next
    End Sub

    <Fact>
    Public Sub NewProjectAddEditDeleteAmplifiers()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   Assert.Equal(New String() {"RCM24", "RCM26"}, g_RCMDeviceCollection.Select(Function(d) d.devicetype).ToArray)
                   ' UCC1 is the interface the new project gives its amplifiers.
                   Assert.Equal("UCC1", g_RCMDeviceCollection(1).networkinterface.InterfaceName)
                   SelectRows(form, 1)
                   ' An edit to column 3 on the selected row 1 renames the second amplifier.
                   Ui.Invoke("UpdateDataGridView", 3, "Stage left", "")
                   Assert.Equal("Stage left", g_RCMDeviceCollection(1).name)
                   Ui.Answer(Sub(d)
                                 ' Three more amplifiers bring the grid to five rows, numbered 0
                                 ' to 4.
                                 CType(d, dlgAddAmplifiers).udQty.Value = 3
                                 CType(d, dlgAddAmplifiers).OK_Button.PerformClick()
                             End Sub)
                   form.AddAmplifiersToolStripMenuItem.PerformClick()
                   ' Rows 1 and 3 as a click and a Ctrl+click leave them, with the current cell on row 3.
                   form.DataGridView1.CurrentCell = form.DataGridView1.Rows(2).Cells(1)
                   SelectRows(form, 0, 2)
                   Ui.Answer(Click("Yes"))
                   form.DeleteAmplifiersToolStripMenuItem.PerformClick()
                   ' The survivors were rows 1, 3 and 4. They keep addresses 2, 4 and 5, while
                   ' their device numbers close up to 1, 2 and 3.
                   Assert.Equal(New String() {"2", "4", "5"}, g_RCMDeviceCollection.Select(Function(d) d.address).ToArray)
                   Assert.Equal(New Integer() {1, 2, 3}, g_RCMDeviceCollection.Select(Function(d) d.devicenumber).ToArray)
                   ' Yes to the save prompt and then Cancel in Save As keeps the project.
                   Ui.Answer(Click("Yes"), Click("Cancel"))
                   form.NewToolStripMenuItem.PerformClick()
                   ' The cancelled Save As aborts the New, so all three rows remain.
                   Assert.Equal(3, form.DataGridView1.Rows.Count)
                   Ui.Answer(Click("No"))
                   form.NewToolStripMenuItem.PerformClick()
                   ' No discards the unsaved changes, and the grid empties.
                   Assert.Equal(0, form.DataGridView1.Rows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub GroupsAndSystemBlocks()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   ' Both amplifiers go into the user group "Front".
                   SelectRows(form, 0, 1)
                   Ui.Answer(Sub(d)
                                 CType(d, dlgAddGroups).txtGroupName.Text = "Front"
                                 CType(d, dlgAddGroups).OK_Button.PerformClick()
                             End Sub)
                   form.GroupToolStripMenuItem1.PerformClick()
                   ' Only the second amplifier goes into the system block.
                   SelectRows(form, 1)
                   Ui.Answer(Sub(d)
                                 CType(d, dlgAddSystemBlocks).txtGroupName.Text = "Delays"
                                 CType(d, dlgAddSystemBlocks).OK_Button.PerformClick()
                             End Sub)
                   form.SystemBlockToolStripMenuItem1.PerformClick()
                   Assert.Equal(2, g_usergroups.Count)
                   Dim block = g_usergroups.First(Function(g) g.grouptype = "systemblock")
                   ' The amplifier's output A stores the number of the block that holds it.
                   Assert.Equal(block.groupnumber, g_RCMDeviceCollection(1).outputasystemblock)
                   Dim file = Path.Combine(Work, "Blocks.dsg")
                   ' The file is deleted first, so the project reopened below is the one this run
                   ' saved.
                   IO.File.Delete(file)
                   Ui.Answer(ChooseFile(file, "Save"))
                   form.SaveAsToolStripMenuItem.PerformClick()
                   Ui.Answer(ChooseFile(file, "Open"))
                   ' The test reopens the saved project, so the steps that follow work on loaded
                   ' groups rather than the ones just built.
                   form.OpenToolStripMenuItem.PerformClick()
                   ' A second block holding a channel of the loaded one is refused when the prompt is cancelled.
                   SelectRows(form, 1)
                   Ui.Answer(Sub(d)
                                 CType(d, dlgAddSystemBlocks).txtGroupName.Text = "Rear"
                                 CType(d, dlgAddSystemBlocks).OK_Button.PerformClick()
                             End Sub,
                             Click("Cancel"))
                   form.SystemBlockToolStripMenuItem1.PerformClick()
                   ' The count is still two, because the cancelled prompt added nothing.
                   Assert.Equal(2, g_usergroups.Count)
                   ' The tree selection is set, and the global that holds the selected node is set
                   ' to the same node by hand. Once it is deleted, only "Front" is left, which
                   ' shows that this node is the system block.
                   form.TreeView2.SelectedNode = form.TreeView2.Nodes(0).Nodes(0)
                   g_selectedtreenode = form.TreeView2.SelectedNode
                   Ui.Answer(Click("Yes"))
                   Ui.Invoke("DeleteUserGroup")
                   Assert.Equal("Front", g_usergroups.Single.groupname)
                   ' Deleting the block resets the amplifier's block reference to 0.
                   Assert.Equal(0, g_RCMDeviceCollection(1).outputasystemblock)
                   ' Taking the second amplifier out of a new block in the groups grid frees it too.
                   SelectRows(form, 1)
                   Ui.Answer(Sub(d)
                                 CType(d, dlgAddSystemBlocks).txtGroupName.Text = "Rear"
                                 CType(d, dlgAddSystemBlocks).OK_Button.PerformClick()
                             End Sub)
                   form.SystemBlockToolStripMenuItem1.PerformClick()
                   form.DataGridView2.Rows(0).Selected = True
                   ' Removing the amplifier's row from the groups grid frees the amplifier, just
                   ' as deleting the whole block did.
                   form.DeleteDeviceToolStripButton.PerformClick()
                   Assert.Equal(0, g_RCMDeviceCollection(1).outputasystemblock)
               End Sub)
    End Sub

    <Fact>
    Public Sub ConfigureNetworkInterfaces()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   ' The queued answers cover three dialogs in turn: Add in the configure dialog,
                   ' the ETHERCAN type chosen in the edit dialog, and OK to close the configure
                   ' dialog.
                   Ui.Answer(Click("Add"),
                             Sub(d)
                                 Dim edit = CType(d, EditInterfacesDialog)
                                 edit.cboInterfaceType.SelectedItem = "ETHERCAN Interface"
                                 edit.btnOK.PerformClick()
                             End Sub,
                             Click("OK"))
                   form.btnConfigureInterfaces.PerformClick()
                   ' The list is ordered by name, so the new ECC1 comes before the existing UCC1.
                   Assert.Equal(New String() {"ECC1", "UCC1"}, NetworkInterfaces.GetNetworkInterfaceList.Cast(Of String).ToArray)
                   Assert.Equal("ETHERCAN_1", NetworkInterfaces.GetNetworkInterface("ECC1").HardwareConnection)
                   ' The interface combo box is refilled so that it offers both interfaces.
                   Assert.Equal(2, form.cboInterface.Items.Count)
               End Sub)
    End Sub

    ''' <summary>
    ''' Tools > Options pointed at a made-up IRIS-Net folder with one speaker settings file.
    ''' </summary>
    Private Shared Function SetOptions(ByVal form As Form1) As String
        Dim root = Path.Combine(Work, "IRIS-Net")
        Directory.CreateDirectory(Path.Combine(root, "Speaker Settings", "EV"))
        File.WriteAllText(Path.Combine(root, "Speaker Settings", "EV", "SX300.sps"), "*Trim=-3" & vbCrLf & "*XOver=HP,80 Hz,OFF,20000 Hz" & vbCrLf)
        File.WriteAllText(Path.Combine(root, "IRISnet.exe"), "")
        Ui.Answer(Sub(d)
                      Dim dlg = CType(d, dlgOptions)
                      dlg.txtTemplatePath.Text = Work
                      dlg.txtProgramPath.Text = root
                      dlg.txtProjectPath.Text = Work
                      dlg.txtSpeakerSettingsPath.Text = Path.Combine(root, "Speaker Settings")
                      ' P1200RL becomes the default amplifier ID, which OptionsAndBuildOptions
                      ' checks.
                      dlg.cboAmpID.SelectedItem = "P1200RL"
                      dlg.OK_Button.PerformClick()
                  End Sub)
        form.OptionsToolStripMenuItem.PerformClick()
        ' The IRIS-Net folder is returned, not the Speaker Settings path typed into the dialog.
        Return root
    End Function

    <Fact>
    Public Sub N8000InterfaceFromAnIrisNetFileIsSavedAndGenerated()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   Dim iris = Path.Combine(Work, "iris")
                   Directory.CreateDirectory(iris)
                   Directory.CreateDirectory(Path.Combine(iris, "N8000_7"))
                   IO.File.WriteAllText(Path.Combine(iris, "N8000_7", "presets.ds"), "preset=1")
                   ' The source project's main.ds declares an N8000 named N8000_7 at 10,20 with
                   ' its own settings lines, and its N8000_7 folder holds a presets file.
                   IO.File.WriteAllLines(Path.Combine(iris, "main.ds"), {"mfccontrol=N8000 N8000 ""N8000_7"" 0x54000000 10,20,59x34",
                                      "N8000_7*NCP.IPAddress=127.0.0.1", "N8000_7*NMLocal.SystemName=Hall", "N8000_7*layer=3", "N8000_7*connection=X"})
                   Dim source = Path.Combine(Work, "Site.ds")
                   IO.File.Delete(source)
                   ' The folder is packed into the .ds archive that the file chooser opens below.
                   Call New ZipHandler().ZipFolder(iris, source, "ARCHIV")
                   ' The answers come in order: Add, then the N8000 type taken from a file with
                   ' Browse, then the source archive in the chooser, then OK in the edit dialog,
                   ' then OK in the configure dialog.
                   Ui.Answer(Click("Add"),
                             Sub(d)
                                 Dim edit = CType(d, EditInterfacesDialog)
                                 edit.cboInterfaceType.SelectedItem = "N8000 CAN Interface"
                                 edit.rdoFile.Checked = True
                                 edit.btnBrowse.PerformClick()
                             End Sub,
                             ChooseFile(source, "Open"),
                             Sub(d) CType(d, EditInterfacesDialog).btnOK.PerformClick(),
                             Click("OK"))
                   form.btnConfigureInterfaces.PerformClick()
                   Dim n8000 = NetworkInterfaces.GetNetworkInterface("N8000_1")
                   ' The imported interface takes the free name N8000_1, and its configuration
                   ' keeps the source's lines.
                   Assert.Contains("N8000_7*layer=3", n8000.N8000cfg.DataToString)

                   Dim file = Path.Combine(Work, "Site.dsg")
                   IO.File.Delete(file)
                   Ui.Answer(ChooseFile(file, "Save"))
                   form.SaveAsToolStripMenuItem.PerformClick()
                   ' Save As stores the interface configuration in the archive as an entry named
                   ' N8000_1.ds.
                   Assert.Contains("N8000_1.ds", New ZipHandler().GetZipFileList(file))

                   ' The project named on the command line keeps its support files through Save and Generate.
                   Dim started = Ui.StartWith(file)
                   ' Opening the project at start-up restores the N8000 settings from the saved
                   ' file.
                   Assert.Contains("N8000_7*NCP.IPAddress=127.0.0.1", NetworkInterfaces.GetNetworkInterface("N8000_1").N8000cfg.DataToString)
                   ' The file is deleted so that the entry list checked next comes only from what
                   ' Save writes.
                   IO.File.Delete(file)
                   started.SaveToolStripMenuItem.PerformClick()
                   Assert.Contains("N8000_1/presets.ds", New ZipHandler().GetZipFileList(file))
                   Dim built = Path.Combine(Work, "Site-built.ds")
                   IO.File.Delete(built)
                   ' After the chooser, a further prompt is answered No.
                   Ui.Answer(ChooseFile(built, "Save"), Click("No"))
                   started.GenerateProjectToolStripMenuItem.PerformClick()
                   started.Close()
                   Dim main = New ZipHandler().UnzipFileToMemory("main.ds", built).ReadToEnd
                   ' Generation writes the device under its new name, moves it from 10,20 to 0,46
                   ' and keeps the 59x34 part of that line unchanged.
                   Assert.Contains("mfccontrol=N8000 N8000 ""N8000_1"" 0x54000000 0,46,59x34", main)
                   ' The source's connection X is replaced with NCPDLL_1.
                   Assert.Contains("N8000_1*connection=NCPDLL_1", main)
                   Assert.Contains("N8000_1/presets.ds", New ZipHandler().GetZipFileList(built))
               End Sub)
    End Sub

    <Fact>
    Public Sub OptionsAndBuildOptions()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   ' The test expects the speaker-settings global to hold the IRIS-Net folder that
                   ' SetOptions returns.
                   Assert.Equal(SetOptions(form), g_SPEAKERSETTINGSROOTPATH)
                   Assert.Equal("P1200RL", g_defaultampid)
                   ' Clearing system blocks also clears control layers and disables the amplifier
                   ' EQ panels option.
                   form.chkIncludeSystemBlocks.Checked = False
                   Assert.False(form.chkIncludeControlLayers.Checked)
                   Assert.False(form.chkAmpEQPanels.Enabled)
                   form.chkIncludeSystemBlocks.Checked = True
                   ' Setting system blocks again leaves the EQ panels option checked.
                   Assert.True(form.chkAmpEQPanels.Checked)
               End Sub)
    End Sub

    <Fact>
    Public Sub SpeakerSettingsReachTheGeneratedProject()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   SetOptions(form)
                   Dim folder = form.TreeView1.Nodes(0).Nodes(0)
                   ' The folder node is expanded before its first child is read.
                   folder.Expand()
                   SelectRows(form, 0, 1)
                   ' An edit to column 7 carries the node's text and full path, and it applies
                   ' SX300 to both selected amplifiers. On the second amplifier it sets output B's
                   ' settings and output A's name.
                   Ui.Invoke("UpdateDataGridView", 7, folder.Nodes(0).Text, folder.Nodes(0).FullPath)
                   Assert.Equal("SX300", g_RCMDeviceCollection(1).outputbspeakersettings)
                   Assert.Equal("SX300", g_RCMDeviceCollection(1).outputaname)
                   Dim file = Path.Combine(Work, "Speakers.ds")
                   IO.File.Delete(file)
                   ' The Save dialog is answered with the target file, and the prompt that follows
                   ' with No.
                   Ui.Answer(ChooseFile(file, "Save"), Click("No"))
                   form.GenerateProjectToolStripMenuItem.PerformClick()
                   Dim main = New ZipHandler().UnzipFileToMemory("main.ds", file).ReadToEnd
                   ' The -3 trim and the crossover come from SX300.sps. The compressor line is
                   ' also expected in the output, although the file does not set one.
                   Assert.Contains("RCM24_1*outputatrim=-3", main)
                   Assert.Contains("RCM24_1*outputbxover=HP,80 Hz,OFF,20000 Hz", main)
                   Assert.Contains("RCM24_1*outputacompressor=1,1/2.0,0 dB,5 ms,250 ms", main)
                   Assert.Contains("RCM26_2*outputbtrim=-3", main)
                   ' On the RCM26 the settings also reach the U02 output A.
                   Assert.Contains("RCM26_2*U02:outputatrim=-3", main)
               End Sub)
    End Sub

    <Fact>
    Public Sub SaveAndOpenProjectThroughMenuAndRecentFiles()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   SelectRows(form, 0)
                   Ui.Invoke("UpdateDataGridView", 3, "Saved amp", "")
                   Dim file = Path.Combine(Work, "Saved.dsg")
                   IO.File.Delete(file)
                   Ui.Answer(ChooseFile(file, "Save"))
                   form.SaveAsToolStripMenuItem.PerformClick()
                   ' Saving clears the dirty flag, so the New that follows needs no queued answer.
                   Assert.False(g_dirtyflag)
                   Assert.True(New ZipHandler().IsZipFile(file))
                   form.NewToolStripMenuItem.PerformClick()
                   Ui.Answer(ChooseFile(file, "Open"))
                   form.OpenToolStripMenuItem.PerformClick()
                   Assert.Equal("Saved amp", g_RCMDeviceCollection(0).name)
                   ' On load, the device's interface is the same object as the first entry in the
                   ' global interface list, not a copy.
                   Assert.Same(NetworkInterfaces.NetworkInterfaceList(0), g_RCMDeviceCollection(1).networkinterface)
                   form.NewToolStripMenuItem.PerformClick()
                   ' A recent-files entry is found by its text ending in a space and the file
                   ' name.
                   Dim recent = form.FileToolStripMenuItem.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text.EndsWith(" Saved.dsg"))
                   recent.PerformClick()
                   Assert.Equal(2, form.DataGridView1.Rows.Count)
                   ' Opening from the recent-files list also sets the current project file name.
                   Assert.Equal(file, g_projectfilename)
               End Sub)
    End Sub

    <Fact>
    Public Sub GenerateProjectWritesTheDevicesAndGroups()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   SelectRows(form, 0, 1)
                   Ui.Answer(Sub(d)
                                 CType(d, dlgAddGroups).txtGroupName.Text = "Hall"
                                 CType(d, dlgAddGroups).OK_Button.PerformClick()
                             End Sub)
                   form.GroupToolStripMenuItem1.PerformClick()
                   Dim file = Path.Combine(Work, "Hall.ds")
                   IO.File.Delete(file)
                   Ui.Answer(ChooseFile(file, "Save"), Click("No"))
                   form.GenerateProjectToolStripMenuItem.PerformClick()
                   Dim main = New ZipHandler().UnzipFileToMemory("main.ds", file).ReadToEnd
                   ' Each device is written as its type, an underscore and its device number.
                   Assert.Contains("control=0x00000000 RCM24 ""RCM24_1""", main)
                   Assert.Contains("control=0x00000000 RCM26 ""RCM26_2""", main)
                   Assert.Contains("RCM26_2*connection=PEAKCAN_1", main)
                   Assert.Contains("Hall", main)
                   Dim entries = New ZipHandler().GetZipFileList(file)
                   ' Besides main.ds, the generated archive carries mainp.ds plus bitmap and
                   ' control images.
                   Assert.Contains("mainp.ds", entries)
                   Assert.Contains("Bitmaps/pgLevelMute_bkgnd.bmp", entries)
                   Assert.Contains("Controls/FADER.bmp", entries)
               End Sub)
    End Sub

    <Fact>
    Public Sub CopyAndPasteAmplifiers()
        Ui.Run(Sub()
                   Dim form = TwoAmps()
                   SelectRows(form, 1)
                   form.CopyToolStripMenuItem.PerformClick()
                   SelectRows(form, 0)
                   ' Paste is enabled once the clipboard notifier sees the new contents.
                   Dim until = Date.Now.AddSeconds(5)
                   While Not form.PasteToolStripMenuItem.Enabled AndAlso Date.Now < until
                       Application.DoEvents()
                   End While
                   form.PasteToolStripMenuItem.PerformClick()
                   ' The copy is inserted at the selected row 0, ahead of the original RCM24.
                   Assert.Equal(New String() {"RCM26", "RCM24", "RCM26"}, g_RCMDeviceCollection.Select(Function(d) d.devicetype).ToArray)
                   ' The pasted amplifier has an empty address but keeps the interface of the
                   ' amplifier it was copied from.
                   Assert.Equal("", g_RCMDeviceCollection(0).address)
                   Assert.Equal("UCC1", g_RCMDeviceCollection(0).networkinterface.InterfaceName)
               End Sub)
    End Sub

    <Fact>
    Public Sub BaudRateChangeOfAnExistingInterfaceIsAChange()
        Ui.Run(Sub()
                   ' This test starts from a fresh interface list with one USB interface at 125
                   ' kBit/s instead of a TwoAmps project.
                   NetworkInterfaces.NetworkInterfaceList = New NetworkInterfaceCollection
                   NetworkInterfaces.Add("USB CAN Interface", "125 kBit/s")
                   Dim dlg As New ConfigureInterfacesDialog
                   Ui.Answer(Sub(d)
                                 dlg.cboBaudRate.SelectedItem = "500 kBit/s"
                                 ' Setting SelectedItem in code does not raise
                                 ' SelectionChangeCommitted, so the protected
                                 ' OnSelectionChangeCommitted is invoked by reflection to act as a
                                 ' user's pick.
                                 GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(dlg.cboBaudRate, {EventArgs.Empty})
                                 dlg.OK_Button.PerformClick()
                             End Sub)
                   dlg.ShowDialog()
                   Assert.Equal("500 kBit/s", NetworkInterfaces.GetNetworkInterface("UCC1").BaudRate)
                   ' A baud-rate change on an interface that already existed counts as a change to
                   ' the data.
                   Assert.True(dlg.DataChanged)
               End Sub)
    End Sub

End Class

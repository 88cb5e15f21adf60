' Connects the form's menu items, toolbar buttons and list context-menu entries to shared editing
' and project routines, and builds the IRIS-Net project archive. Several controls often call one
' routine, so they behave the same. GenerateProject checks device addresses, picks CAN driver
' names, asks where to save, and works out from the screen resolution how many layers each section
' needs. It then writes main.ds through writer routines that share the g_xlocation, g_ylocation
' and g_powerdelay globals as a drawing cursor, so each section resets them before its writer
' runs. Last, it zips the build folder to the chosen file, deletes the temporary files, and
' reports the result.
Imports System.IO
Imports DataClasses
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Event Handlers - Menu Items"

    ''' <summary>
    ''' Menu items only forward to shared routines, so the matching toolbar button or context-menu
    ''' entry runs the same code.
    ''' </summary>
    Private Sub SelectAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem.Click
        SelectAll()
    End Sub

    Private Sub InvertSelectionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InvertSelectionToolStripMenuItem.Click
        InvertSelection()
    End Sub

    Private Sub ClearSelectionToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearSelectionToolStripMenuItem1.Click
        ClearSelection()
    End Sub

    Private Sub AddAmplifiersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddAmplifiersToolStripMenuItem.Click
        AddAmplifiers()
    End Sub

    Private Sub InsertAmplifiersToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertAmplifiersToolStripMenuItem1.Click
        InsertAmplifiers()
    End Sub

    Private Sub DuplicateAmplifiersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DuplicateAmplifiersToolStripMenuItem.Click
        DuplicateAmplifiers()
    End Sub

    Private Sub DeleteAmplifiersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteAmplifiersToolStripMenuItem.Click
        DeleteAmplifiers()
    End Sub

    Private Sub ResequenceAddressesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResequenceAddressesToolStripMenuItem1.Click
        ResequenceAddresses()
    End Sub

    Private Sub SystemBlockToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SystemBlockToolStripMenuItem1.Click
        CreateSystemBlock()
    End Sub

    Private Sub GroupToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupToolStripMenuItem1.Click
        CreateUserGroup()
    End Sub

    Private Sub GenerateProjectToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GenerateProjectToolStripMenuItem.Click
        GenerateProject()
    End Sub

    Private Sub OptionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        ' The speaker settings tree nodes are rebuilt only when the options dialog is confirmed;
        ' Cancel leaves the tree unchanged.
        If dlgOptions.ShowDialog = Windows.Forms.DialogResult.OK Then
            AddSpeakerSettingsTreeNodes()
        End If
    End Sub

    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContentsToolStripMenuItem.Click
    End Sub

    Private Sub IndexToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub UserGuideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UserGuideToolStripMenuItem.Click
        Try
            ' The guide path is relative to the application's startup folder. Any failure to start
            ' it, such as a missing file or no program for PDFs, is caught and shown as a warning
            ' instead of ending the application.
            System.Diagnostics.Process.Start(Application.StartupPath + "\Help\user_guide.pdf")
        Catch ex As Exception
            MessageBox.Show("Unable to open the help file.", "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        ' Show rather than ShowDialog opens the about box modelessly, so the main form stays
        ' usable.
        dlgAbout.Show()
    End Sub

#End Region

#Region "Event Handlers - Toolstrip Buttons"

    Private Sub NewToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewToolStripButton.Click
        NewProject()
    End Sub

    Private Sub OpenToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenToolStripButton.Click
        OpenProject()
    End Sub

    Private Sub SaveToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToolStripButton.Click
        SaveProject()
    End Sub

    Private Sub PrintToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrintToolStripButton.Click

    End Sub

    Private Sub CutToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutToolStripButton.Click
        ClipboardCutData()
    End Sub

    Private Sub CopyToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripButton.Click
        ClipboardCopyData()
    End Sub

    Private Sub PasteToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripButton.Click
        ClipboardPasteData()
    End Sub

    Private Sub AboutToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripButton.Click
        dlgAbout.Show()
    End Sub

    Private Sub UndoToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UndoToolStripButton.Click
        Undo()
        ' Undo and redo change what can be undone next, so the enabled state of those items is
        ' refreshed after each one.
        EnableUndoMenuItems()
    End Sub

    Private Sub RedoToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RedoToolStripButton.Click
        Redo()
        EnableUndoMenuItems()
    End Sub

    ''' <summary>
    ''' Toolbar buttons call the same routines as the menu items above.
    ''' </summary>
    Private Sub AddStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddAmplifiersToolStripButton.Click
        AddAmplifiers()
    End Sub

    Private Sub InsertAmplifiersToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertAmplifiersToolStripButton.Click
        InsertAmplifiers()
    End Sub

    Private Sub DuplicateAmplifiersToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DuplicateAmplifiersToolStripButton.Click
        DuplicateAmplifiers()
    End Sub

    Private Sub DeleteStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteAmplifiersToolStripButton.Click
        DeleteAmplifiers()
    End Sub

    Private Sub ResequenceAddressesToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResequenceAddressesToolStripButton.Click
        ResequenceAddresses()
    End Sub

    Private Sub SelectAllStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllToolStripButton.Click
        SelectAll()
    End Sub

    Private Sub InvertSelectionStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InvertSelectionToolStripButton.Click
        InvertSelection()
    End Sub

    Private Sub ClearSelectionToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearSelectionToolStripButton.Click
        ClearSelection()
    End Sub

    Private Sub SystemBlockToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SystemBlockToolStripButton.Click
        CreateSystemBlock()
    End Sub

    Private Sub GroupToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupToolStripButton.Click
        CreateUserGroup()
    End Sub

    Private Sub RenameGroupToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RenameGroupToolStripButton.Click
        RenameUserGroup()
    End Sub

    Private Sub DeleteGroupToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteGroupToolStripButton.Click
        DeleteUserGroup()
    End Sub

    Private Sub AddDeviceToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddDeviceToolStripButton.Click
        ' These two buttons act on the second grid's device list rather than on the amplifier
        ' list.
        DataGridView2_AddDevices()
    End Sub

    Private Sub DeleteDeviceToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteDeviceToolStripButton.Click
        DataGridView2_DeleteDevices()
    End Sub

    Private Sub GenerateProjectStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GenerateProjectToolStripButton.Click
        GenerateProject()
    End Sub

#End Region

#Region "Event Handlers - Listboxes"

    ''' <summary>
    ''' Context-menu entries for the lists reuse the same clipboard, selection, amplifier and build
    ''' routines as the main menu and toolbar.
    ''' </summary>
    Private Sub CutToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutToolStripMenuItem1.Click
        ClipboardCutData()
    End Sub

    Private Sub CopyToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem1.Click
        ClipboardCopyData()
    End Sub

    Private Sub PasteToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem1.Click
        ClipboardPasteData()
    End Sub

    Private Sub SelectAllToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectAllToolStripMenuItem1.Click
        SelectAll()
    End Sub

    Private Sub InvertSelectionToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InvertSelectionToolStripMenuItem1.Click
        InvertSelection()
    End Sub

    Private Sub ClearSelectionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearSelectionToolStripMenuItem.Click
        ClearSelection()
    End Sub

    Private Sub AddToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddToolStripMenuItem.Click
        AddAmplifiers()
    End Sub

    Private Sub InsertAmplifiersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertAmplifiersToolStripMenuItem.Click
        InsertAmplifiers()
    End Sub

    Private Sub DuplicateAmplifiersToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DuplicateAmplifiersToolStripMenuItem1.Click
        DuplicateAmplifiers()
    End Sub

    Private Sub DeleteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteAmplifiersToolStripMenuItem1.Click
        DeleteAmplifiers()
    End Sub

    Private Sub ResequenceAddressesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResequenceAddressesToolStripMenuItem.Click
        ResequenceAddresses()
    End Sub

    Private Sub SystemBlockToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SystemBlockToolStripMenuItem.Click
        CreateSystemBlock()
    End Sub

    Private Sub GroupToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupToolStripMenuItem.Click
        CreateUserGroup()
    End Sub

    Private Sub GenerateProjectToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GenerateProjectToolStripMenuItem1.Click
        GenerateProject()
    End Sub

#End Region

#Region "Generate Project Code"

    ' Check whether all RCMs have assigned addresses before building the project
    Private Function DoAllRCMsHaveAddresses() As Boolean
        ' Returns True when every device has an address. If any address is blank, the user chooses
        ' between resequencing now (True) and stopping the build (False). An empty collection
        ' returns True with no prompt.
        Dim bRetVal As Boolean
        Dim ret As DialogResult

        bRetVal = True

        ' The loop keeps going after finding a blank address. Only the overall result is needed
        ' for the single prompt below.
        For Each rcm_device As RCMDevice In GlobalVariables.g_RCMDeviceCollection
            ' In Visual Basic a Nothing string also compares equal to "", so an unset address
            ' counts as missing too.
            If rcm_device.address = "" Then
                bRetVal = False
            End If
        Next

        If bRetVal = False Then
            ret = MessageBox.Show("Some devices do not have an address assigned to them." + Chr(13) + _
                                  "All devices must have an address before the project file can be generated," + Chr(13) + _
                                  "do you want the project generator to resequence addresses for you now?", _
                                  "IRIS-Net Project Generator", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If ret = Windows.Forms.DialogResult.Yes Then
                ResequenceAddresses()
                ' True is returned on the assumption that ResequenceAddresses fills every address;
                ' the collection is not checked again.
                Return True
            Else
                Return bRetVal
            End If
        Else
            Return bRetVal
        End If
    End Function

    ' Build IRIS-Net Project Files
    Private Sub GenerateProject()
        ' The list is cleared first so the error report at the end of this routine lists only
        ' entries added during this build.
        GlobalVariables.g_BuildErrorList.Clear()

        ' With no devices there is nothing to lay out, so the build stops silently before any
        ' dialog or temporary file.
        If GlobalVariables.g_RCMDeviceCollection.Count = 0 Then
            Exit Sub
        End If

        ' Check whether all RCMs have addresses before generating the project
        If DoAllRCMsHaveAddresses() = False Then
            Exit Sub
        End If

        ' Get Screen Parms
        Dim screen_sizey As Integer     'number of rows of amplifiers
        Dim screen_sizex As Integer     'number of columns of amplifiers

        ' g_net chooses the CAN driver names written into the project: UCC1, PCC1 and PCCARD1 all
        ' map to the PEAKCAN names and ECC1 to the ETHERCAN names. N8000 and any unknown value
        ' keep whatever names the globals already hold.
        Select Case (GlobalVariables.g_net)
            Case "UCC1"
                GlobalVariables.g_peakcan_1 = "PEAKCAN_1"
                GlobalVariables.g_peakcan = "PEAKCAN"
            Case "PCC1"
                GlobalVariables.g_peakcan_1 = "PEAKCAN_1"
                GlobalVariables.g_peakcan = "PEAKCAN"
            Case "PCCARD1"
                GlobalVariables.g_peakcan_1 = "PEAKCAN_1"
                GlobalVariables.g_peakcan = "PEAKCAN"
            Case "N8000"
                ' Leave IRIS-Net setting as is
            Case "ECC1"
                GlobalVariables.g_peakcan_1 = "ETHERCAN_1"
                GlobalVariables.g_peakcan = "ETHERCAN"
            Case Else
                ' Leave IRIS-Net setting as is
        End Select

        ' Open a save file dialog so user can choose a location and filename
        Dim save_dialog As New SaveFileDialog
        With save_dialog
            .Title = "Save IRIS-Net Project As"
            .Filter = "IRIS-Net Files (*.ds)|*.ds"
            .InitialDirectory = GlobalVariables.g_PROJECTSPATH
            .AddExtension = True
            ' The wildcard name starts the dialog filtered on .ds files, and AddExtension appends
            ' .ds if the user types a name without one.
            .FileName = "*.ds"
        End With

        ' Cancelling here ends the build before any progress display or temporary file is created.
        If save_dialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        ToolStripProgressBar1.Visible = True
        ToolStripStatusLabel1.Text = "Building Project..."
        ' DoEvents lets the progress bar and status text paint before the long synchronous build
        ' below.
        System.Windows.Forms.Application.DoEvents()

        ' Check whether any bad settings files were copied into the buildfiles\speaker settings directory
        Dim bCheckSettingsResult As Boolean = False

        ' m_TempPath is folder for all temp files needed to build project
        ' project files are written to 'buildfiles' folder and then zipped and copied to user selected location
        Dim buildFilesPath = m_TempPath + "\BuildFiles"
        Dim bitmapsPath = buildFilesPath + "\Bitmaps"
        Dim controlsPath = buildFilesPath + "\Controls"
        Dim speakerFilesPath = buildFilesPath + "\" + "Speaker Files"

        ' make sure directories exist
        My.Computer.FileSystem.CreateDirectory(bitmapsPath)
        ' My.Computer.FileSystem.CreateDirectory also creates missing parent folders and does not
        ' fail if a folder exists, so BuildFiles comes into being with its first subfolder.
        My.Computer.FileSystem.CreateDirectory(controlsPath)
        My.Computer.FileSystem.CreateDirectory(speakerFilesPath)

        ' copy bitmaps and controls to temp dirs
        WriteBitmaps(bitmapsPath)
        ' This one-argument overload is separate from the multi-argument WriteControls that later
        ' writes control layers into main.ds.
        WriteControls(controlsPath)

        ' y_sep is the height of one amplifier row. The RCM26 and RCM24 gaps are two and three
        ' rows (28 = 2 × 14, 42 = 3 × 14), which matches the 2 and 3 rows counted per device
        ' below. sge2 is the width of one amplifier column, and group_height the height of one
        ' group control row.
        Const y_sep As Integer = 14
        Const rcm26_gap As Integer = 28
        Const rcm24_gap As Integer = 42
        Const sge2 As Integer = 150
        Const group_height As Integer = 232

        Dim screen_num As Integer = 0
        Dim screen_res As Size
        screen_res = GetScreenResolution()
        ' Take current screen size into account when calculating how many layers of speakers will fit on screen.
        screen_sizex = CInt(Math.Floor((screen_res.Width - SCREENWIDTHMARGIN) / sge2))
        screen_sizey = CInt(Math.Floor((screen_res.Height - 243) / y_sep))

        ' Row counts snap down to 24, 36 or 48. For a height of 768, 525 / 14 gives 37, which
        ' becomes 36. Anything under 36 becomes 24, even when fewer rows fit, as with 480, which
        ' gives 16.
        Select Case screen_sizey
            Case Is < 36
                screen_sizey = 24
            Case Is < 48
                screen_sizey = 36
            Case Else
                screen_sizey = 48
        End Select

        ' Capacity is counted in rows across all columns. With 8 columns of 48 rows, a full layer
        ' holds 384 rows, or 192 RCM26 devices.
        Dim layer_max_amps As Integer = screen_sizex * screen_sizey
        Dim amp_total As Integer = 0
        Dim screen_amount As Integer = 1
        Dim screen_amount4 As Integer = 0
        Dim screen_amount7 As Integer = 0
        Dim screen_amount6 As Integer = 0
        Dim screen_amount5 As Integer = 0


        ' Work out number of screens required for amplifiers
        For Each rcm_device As RCMDevice In GlobalVariables.g_RCMDeviceCollection
            ' amp_total counts rows used, not devices: three for an RCM24 and two for any other
            ' type.
            If rcm_device.devicetype = "RCM24" Then
                amp_total += 3
            Else
                amp_total += 2
            End If

            ' Unless NetworkInterfaces.GetSize is exactly 59 by 34, the first screen loses one
            ' column to the CAN drivers (see the x offset after WriteCANData). Its limit is then
            ' (columns − 1) × rows, for example 7 × 48 = 336. The device that reaches the limit is
            ' counted on the old screen and its rows are dropped when the counter resets. VB's And
            ' does not short-circuit, so GetSize is evaluated on every pass.
            If screen_amount = 1 And Not (DataClasses.NetworkInterfaces.GetSize.Width = 59 And DataClasses.NetworkInterfaces.GetSize.Height = 34) Then
                If amp_total >= ((screen_sizex - 1) * screen_sizey) Then
                    amp_total = 0
                    screen_amount += 1
                End If
            ElseIf amp_total >= layer_max_amps Then
                amp_total = 0
                screen_amount += 1
            End If
        Next rcm_device

        ' Build Speaker Group definitions
        CreateSpeakerGroups()

        ' Work out maximum number of group layers required
        If chkIncludeGroups.Checked Or chkIncludeSystemBlocks.Checked Then
            ' The cursor is reset to the group section's start before GetNumGroupLayers uses it.
            ' screen_amount4 stays 0 when neither groups nor system blocks are included.
            GlobalVariables.g_xlocation = 0
            GlobalVariables.g_ylocation = 63
            screen_amount4 = GetNumGroupLayers(GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, screen_res)
        End If

        ' Work out maximum number of level and mute layers required
        If chkIncludeLevelMute.Checked Then
            Dim screen_sizex7 As Integer
            Dim screen_sizey7 As Integer
            Dim amp_count7 As Integer

            ' Each level and mute control takes a 137 by 173 cell, one per device. With 6 columns
            ' and 4 rows, a layer holds 24, so 50 devices need Ceiling(50 / 24) = 3 layers.
            screen_sizex7 = CInt(Math.Floor((screen_res.Width - SCREENWIDTHMARGIN) / 137))
            screen_sizey7 = CInt(Math.Floor((screen_res.Height - 243) / 173))
            amp_count7 = screen_sizex7 * screen_sizey7
            screen_amount7 = CInt(Math.Ceiling(GlobalVariables.g_RCMDeviceCollection.Count / amp_count7))
        End If

        ' Work out maximum number of supervision layers required
        If chkIncludeSupervisionLayer.Checked Then
            If rdoBasicSupervisionPanel.Checked Then
                Dim screen_sizex6 As Integer
                Dim screen_sizey6 As Integer
                Dim amp_count6 As Integer

                ' The basic supervision panel uses a 350 by 46 cell per device. The other panel
                ' style below uses 280 by 80, and both round the layer count up.
                screen_sizex6 = CInt(Math.Floor((screen_res.Width - SCREENWIDTHMARGIN) / 350))
                screen_sizey6 = CInt(Math.Floor((screen_res.Height - 243) / 46))
                amp_count6 = screen_sizex6 * screen_sizey6
                screen_amount6 = CInt(Math.Ceiling(GlobalVariables.g_RCMDeviceCollection.Count / amp_count6))
            Else
                Dim screen_sizex6 As Integer
                Dim screen_sizey6 As Integer
                Dim amp_count6 As Integer

                screen_sizex6 = CInt(Math.Floor((screen_res.Width - SCREENWIDTHMARGIN) / 280))
                screen_sizey6 = CInt(Math.Floor((screen_res.Height - 243) / 80))
                amp_count6 = screen_sizex6 * screen_sizey6
                screen_amount6 = CInt(Math.Ceiling(GlobalVariables.g_RCMDeviceCollection.Count / amp_count6))
            End If

        End If

        ' Work out maximum number of group control layers required
        If chkIncludeControlLayers.Checked Then
            ' Control layers stack one group per row of 232. A height of 1024 gives (1024 − 350) /
            ' 232 = 2.9, which truncates to 2 groups per layer.
            Dim screen_sizey5 As Integer = CInt(Math.Floor((screen_res.Height - 350) / (group_height)))

            ' The first speaker group is counted only when it has items, so 5 groups with an empty
            ' first one and 2 rows per layer need Ceiling(4 / 2) = 2 layers. Indexing (0) assumes
            ' the list left by CreateSpeakerGroups has at least one entry.
            If GlobalVariables.g_speakergroups(0).groupitems.Count > 0 Then
                screen_amount5 = CInt(Math.Ceiling(GlobalVariables.g_speakergroups.Count / screen_sizey5))
            Else
                screen_amount5 = CInt(Math.Ceiling((GlobalVariables.g_speakergroups.Count - 1) / screen_sizey5))
            End If
        End If

        ' Build the main.ds file, basic screen layer, group layers and level/mute layer
        Using outputfile As StreamWriter = File.CreateText(buildFilesPath + "\main.ds")
            ' The device loop below adds one per device, and the bar is set to full once main.ds
            ' has been written.
            ToolStripProgressBar1.Maximum = (GlobalVariables.g_RCMDeviceCollection.Count) * 2
            ToolStripProgressBar1.Value = 0

            ' Generate Main Form Data
            WriteFormData(outputfile, screen_amount, screen_amount4, screen_amount7, screen_amount6, screen_amount5)

            ' Output CAN 1 and 2 drivers
            GlobalVariables.g_xlocation = 0
            ' The CAN drivers are drawn at (0, 46). g_powerdelay starts at 150 and grows by 150
            ' after each device, so the first three devices are written with 150, 300 and 450.
            GlobalVariables.g_ylocation = 46
            GlobalVariables.g_powerdelay = 150
            WriteCANData(outputfile, 0, GlobalVariables.g_xlocation, GlobalVariables.g_ylocation)

            ' Amplifiers start in the second column (x = 150) beside the CAN drivers, or in the
            ' first column when the interface size is 59 by 34. In both cases y moves to 46 + 34 =
            ' 80, the top row used again whenever a column wraps.
            If (DataClasses.NetworkInterfaces.GetSize.Width = 59 And DataClasses.NetworkInterfaces.GetSize.Height = 34) Then
                GlobalVariables.g_xlocation = 0
            Else
                GlobalVariables.g_xlocation += sge2 '150
            End If
            GlobalVariables.g_ylocation += 34

            ' i is the number of the column being filled on the current screen, starting at 1
            ' after each screen change.
            Dim i As Integer = 1
            For Each rcm_device As RCMDevice In GlobalVariables.g_RCMDeviceCollection

                Dim bUsesSpeakerSettings As Boolean = False ' Used to determine whether input controls need to be created.
                Dim write_screen As Integer = screen_sizex

                If rcm_device.devicetype = "RCM24" Then
                    ' An RCM24's return value is read at the end of this loop pass, where it can
                    ' set bCheckSettingsResult.
                    bUsesSpeakerSettings = WriteRCM24Data(outputfile, screen_num, GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, rcm_device, buildFilesPath)
                    GlobalVariables.g_ylocation += rcm24_gap '42
                    ' A column is full when y reaches 80 + rows × 14. With 48 rows that is 752,
                    ' which 16 RCM24s (16 × 42 = 672) or 24 RCM26s (24 × 28) reach from 80.
                    If GlobalVariables.g_ylocation >= 80 + screen_sizey * y_sep Then
                        ' The first screen with a CAN-driver column moves on after screen_sizex −
                        ' 1 columns, which matches the count at the top. Other screens use all
                        ' screen_sizex columns. A new screen restarts at (0, 80) with i = 1, and a
                        ' new column on the same screen moves x right by 150.
                        If screen_num = 0 And Not (DataClasses.NetworkInterfaces.GetSize.Width = 59 And DataClasses.NetworkInterfaces.GetSize.Height = 34) And i >= screen_sizex - 1 Then
                            i = 1
                            screen_num += 1
                            GlobalVariables.g_ylocation = 80
                            GlobalVariables.g_xlocation = 0
                        Else
                            If i >= write_screen Then
                                i = 1
                                screen_num += 1
                                GlobalVariables.g_ylocation = 80
                                GlobalVariables.g_xlocation = 0
                            Else
                                i += 1
                                GlobalVariables.g_ylocation = 80
                                GlobalVariables.g_xlocation += sge2 '150
                            End If
                        End If
                    End If
                    GlobalVariables.g_powerdelay += sge2 '150

                ElseIf rcm_device.devicetype = "RCM26" Then
                    Dim bRCM26UsesSettings As Boolean = WriteRCM26Data(outputfile, screen_num, GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, rcm_device, buildFilesPath)

                    ' Check whether the project contains an RCM with any supported speaker settings
                    If bRCM26UsesSettings = True Then
                        ' Once set, bCheckSettingsResult stays True for the rest of the build. It
                        ' makes the final status report speaker settings errors.
                        If bCheckSettingsResult = False Then
                            bCheckSettingsResult = True
                        End If
                    End If

                    GlobalVariables.g_ylocation += rcm26_gap '28
                    If GlobalVariables.g_ylocation >= 80 + screen_sizey * y_sep Then
                        If screen_num = 0 And Not (DataClasses.NetworkInterfaces.GetSize.Width = 59 And DataClasses.NetworkInterfaces.GetSize.Height = 34) And i >= (screen_sizex - 1) Then
                            i = 1
                            screen_num += 1
                            GlobalVariables.g_ylocation = 80
                            GlobalVariables.g_xlocation = 0
                        Else
                            If i >= write_screen Then
                                i = 1
                                screen_num += 1
                                GlobalVariables.g_ylocation = 80
                                GlobalVariables.g_xlocation = 0
                            Else
                                i += 1
                                GlobalVariables.g_ylocation = 80
                                GlobalVariables.g_xlocation += sge2  '150
                            End If
                        End If
                    End If
                    GlobalVariables.g_powerdelay += sge2 '150 
                End If

                ' Progress advances once for every device. A device that is neither RCM24 nor
                ' RCM26 writes nothing and leaves the cursor and g_powerdelay unchanged.
                ToolStripProgressBar1.Value += 1
                If bUsesSpeakerSettings = True Then
                    bCheckSettingsResult = True
                End If
            Next rcm_device

            ' Generate Group Props label and Group Layer Push Buttons
            If chkIncludeGroups.Checked Or chkIncludeSupervisionLayer.Checked Then
                ' Layers are numbered in sequence: amplifier screens first, then group, level and
                ' mute, supervision and control layers. Each writer gets the running total of the
                ' layers before its section. This block runs when groups or the supervision layer
                ' are included.
                GlobalVariables.g_xlocation = 0
                GlobalVariables.g_ylocation = 63
                WriteGroups(outputfile, screen_amount, GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, screen_res)
            End If

            ' Generate Level and Mute Controls
            If chkIncludeLevelMute.Checked Then
                GlobalVariables.g_xlocation = 0
                GlobalVariables.g_ylocation = 63
                WriteLevelMuteControls(outputfile, screen_amount + screen_amount4, _
                                       GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, screen_res)
            End If

            ' Generate Supervision Layer Controls
            If chkIncludeSupervisionLayer.Checked Then
                GlobalVariables.g_xlocation = 0
                GlobalVariables.g_ylocation = 63
                WriteSupervisionControls(outputfile, _
                                        screen_amount + screen_amount4 + screen_amount7, _
                                        GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, screen_res)
            End If

            If chkIncludeControlLayers.Checked Then
                GlobalVariables.g_xlocation = 0
                GlobalVariables.g_ylocation = 45
                ' The second count passed here leaves out screen_amount6, while the first includes
                ' it. Control and system block layers both start after the supervision layers.
                WriteControls(outputfile, screen_amount + screen_amount4 + screen_amount7 + screen_amount6, _
                              GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, _
                              screen_amount + screen_amount4 + screen_amount7 + 1, _
                              screen_amount5)
                GlobalVariables.g_xlocation = 0
                GlobalVariables.g_ylocation = 170
                WriteSystemBlockControls(outputfile, screen_amount + screen_amount4 + screen_amount7 + screen_amount6, GlobalVariables.g_xlocation, GlobalVariables.g_ylocation, screen_res)
            End If

            outputfile.Close()
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Maximum
        End Using

        ' create IRIS-Net password file
        Using outputfile As StreamWriter = File.CreateText(buildFilesPath + "\password.ds")
            ' This file is not shipped as is. It is packed into mainp.ds below and then deleted
            ' before the folder is zipped.
            outputfile.WriteLine("password=Administrator,,1-32")
        End Using

        ' Write Ethernet configuration file if exists
        If My.Computer.FileSystem.DirectoryExists(m_TempPath) Then
            For Each NI As DataClasses.NetworkInterface In DataClasses.NetworkInterfaces.NetworkInterfaceList
                If NI.N8000cfg.UseCfg Then
                    ' Only interfaces marked UseCfg whose folder exists under the temporary path
                    ' are copied, and files already present in the build folder are overwritten.
                    If My.Computer.FileSystem.DirectoryExists(m_TempPath + "\" + NI.InterfaceName) Then
                        My.Computer.FileSystem.CreateDirectory(buildFilesPath + "\" + NI.InterfaceName)
                        My.Computer.FileSystem.CopyDirectory(m_TempPath + "\" + NI.InterfaceName, buildFilesPath + "\" + NI.InterfaceName, True)
                    End If
                End If
            Next
        End If

        ' Only a failed zip clears this flag. The flag decides the status text and whether opening
        ' IRIS-Net is offered.
        Dim m_BuildSuccess As Boolean = True

        ' Zip file up and move to user's selected location
        Try
            Dim zip_file As New DataClasses.ZipHandler

            ' Set passwords, add original folder name as a sub folder to keep all files together
            zip_file.ZipFile(buildFilesPath + "\password.ds", buildFilesPath + "\mainp.ds", "ARCHIV")
            My.Computer.FileSystem.DeleteFile(buildFilesPath + "\password.ds")
            zip_file.ZipFolder(buildFilesPath, save_dialog.FileName, "ARCHIV")
        Catch ex As Exception
            MessageBox.Show("The file you selected could not be written to." + Chr(13) + _
                            "It may be in use by another application or the files properties may be set as read-only." + Chr(13) + _
                            "Use a different file name, close the other application or check the files properties and try building the project again.", _
                            "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)
            m_BuildSuccess = False
        End Try

        ' Delete temp files
        Try
            ' Cleanup runs whether or not zipping succeeded. Failures only go to the console, so
            ' they never stop the status update. m_TempPath itself and the interface folders in it
            ' are not removed here.
            My.Computer.FileSystem.DeleteDirectory(buildFilesPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception
            Console.WriteLine(ex)
        End Try
        ToolStripProgressBar1.Visible = False

        ' A failed zip takes priority over the speaker-settings flag when choosing the status
        ' text.
        If Not m_BuildSuccess Then
            ToolStripStatusLabel1.Text = "Build failed"
        ElseIf bCheckSettingsResult = True Then
            ToolStripStatusLabel1.Text = "Build succeeded but the project has speaker settings errors"
        Else
            ToolStripStatusLabel1.Text = "Build succeeded"
        End If

        ' Report errors
        If GlobalVariables.g_BuildErrorList.Count > 0 Then
            Dim ErrorString As String = ""
            Dim nItemNum As Integer = 1
            For Each ErrorItem As String In GlobalVariables.g_BuildErrorList
                ErrorString = ErrorString + nItemNum.ToString + ": " + ErrorItem + Chr(13) + Chr(13)
                nItemNum += 1
            Next
            MessageBox.Show("Build contained the following errors." + Chr(13) + Chr(13) + ErrorString + "To avoid system damage DO NOT go online with this project until all reported errors have been rectified", _
                            "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Per the message below, IRIS-Net keeps at most 32 layers. The sum adds 1 to the counted
        ' layers, including screen_amount7.
        If screen_amount + screen_amount4 + screen_amount7 + screen_amount6 + screen_amount5 + 1 > 32 Then
            MessageBox.Show("This project has generated more than 32 layers." + Chr(13) + "Some layers will be lost if the project is opened in IRIS-Net." + Chr(13) + Chr(13) + _
                            "Hint: Try increasing the target screen resolution in the 'Build Options' tab and " + Chr(13) + "generate the project again.", _
                            "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Open the project in IRIS-Net application
        If m_BuildSuccess Then
            ' IRIS-Net is offered only after a successful zip. It is started from g_PROGRAMPATH
            ' with the projects folder as its working directory.
            If MessageBox.Show("Open project in IRIS-Net?", "IRIS-Net Project Generator", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Try
                    Dim PInfo As New ProcessStartInfo
                    PInfo.FileName = GlobalVariables.g_PROGRAMPATH.ToString + "\" + "IRISNet.exe"
                    ' The full path of the saved file is passed, in quotes so names with spaces
                    ' stay one argument.
                    PInfo.Arguments = """" + save_dialog.FileName + """"
                    PInfo.WorkingDirectory = GlobalVariables.g_PROJECTSPATH
                    System.Diagnostics.Process.Start(PInfo)
                Catch ex As Exception
                    ' Any failure to start the executable, such as a wrong program path, is caught
                    ' and shown as a message instead of ending the build routine.
                    MessageBox.Show("Unable to open the IRIS-Net application.", "IRIS-Net Project Generator", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Try
            End If
        End If
        ' Message boxes above are modal, so the build status text shows while they are open. This
        ' line then replaces it once the routine finishes.
        ToolStripStatusLabel1.Text = "Ready"

    End Sub

#End Region
End Class

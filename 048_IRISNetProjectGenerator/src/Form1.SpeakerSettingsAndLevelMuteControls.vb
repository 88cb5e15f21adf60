' Prepares speaker data for a generated control project and writes one level/mute panel per device
' into the project text, working on the shared GlobalVariables collections.
' CollateSpeakerGroupSettings handles one RCM device per call. It merges the device's two output
' channels into per-system-block group lists, keyed by speaker settings and device type, and
' builds comma-separated connection strings. UnpackspsFile and GetSpeakerFilePath both read the
' same device zip listing through ZipHandler: the first pulls the .sps into memory and copies
' speaker and FIR files to disk under filePath, the second reports the relative path of the first
' .spk entry. WriteLevelMuteControls loops over g_RCMDeviceCollection and tiles one panel per
' device across rows and layers.
Imports System.IO
Imports DataClasses


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Each group item stands for one (speaker settings, device type) pair inside a system block.
    ''' Its connection string gathers every device channel using that pair, so repeated calls for
    ''' different devices keep extending the same entries in g_speakergroups.
    ''' </summary>
    Private Sub CollateSpeakerGroupSettings(ByVal RCM As RCMDevice)
        ' will track the occurance of speaker changes to build a list of connections for group

        ' is speaker channel A - already present
        Dim ChannelAPresent As Boolean = False
        'is speaker channel B already present
        Dim ChannelBPresent As Boolean = False
        'is channel A add required
        Dim AddChannelAConnection As Boolean = False
        'positions
        Dim PositionA As Integer = 0
        ' PositionA and PositionB stay 0 unless a match is found. They are only read when the
        ' matching Present flag is True, so the 0 default never picks an item by mistake.
        Dim PositionB As Integer = 0
        Dim i As Integer = 0

        ' looking at speaker group A - if it has been selected by another device
        If GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems.Count > 0 Then
            ' When several items match, the index kept is the last match seen before the loop
            ' stops. Here the loop only stops early once both channels are found.
            For i = 0 To GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems.Count - 1
                If GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems(i).speakersettings = RCM.outputaspeakersettings And GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems(i).devicetype = RCM.devicetype Then
                    'speaker already present
                    ChannelAPresent = True
                    'record position
                    PositionA = i
                End If
                'speaker group B added output A select
                If RCM.outputasystemblock = RCM.outputbsystemblock Then
                    ' Channel B is checked in this loop only when both outputs sit in the same
                    ' system block. Otherwise it is searched in its own block's list below.
                    If GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems(i).speakersettings = RCM.outputbspeakersettings And GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems(i).devicetype = RCM.devicetype Then
                        'speaker already present
                        ChannelBPresent = True
                        'record position
                        PositionB = i
                    End If
                End If
                'exit early if both found
                If ChannelAPresent And ChannelBPresent Then
                    ' Exiting early is only possible when both outputs share a block. If the
                    ' blocks differ, ChannelBPresent cannot become True in this loop, so the whole
                    ' list is scanned.
                    Exit For
                End If
            Next
        End If

        ' looking at speaker group B - if it has been selected by another device
        If RCM.outputasystemblock <> RCM.outputbsystemblock Then
            ' This search uses the same match rule as for channel A (settings and device type),
            ' but against output B's block and settings.
            If GlobalVariables.g_speakergroups(RCM.outputbsystemblock).groupitems.Count > 0 Then
                For i = 0 To GlobalVariables.g_speakergroups(RCM.outputbsystemblock).groupitems.Count - 1
                    If GlobalVariables.g_speakergroups(RCM.outputbsystemblock).groupitems(i).speakersettings = RCM.outputbspeakersettings And GlobalVariables.g_speakergroups(RCM.outputbsystemblock).groupitems(i).devicetype = RCM.devicetype Then
                        'speaker already present
                        ChannelBPresent = True
                        'record position
                        PositionB = i
                    End If
                Next
            End If
        End If

        'now actually build the lists
        If Not ChannelAPresent = True Then
            'channelA is not present lets add it

            Dim GroupItem As GroupItem
            ' The connection format is devicetype_devicenumber.Channel. For a device type "Amp"
            ' with number 2 this gives "Amp_2.ChA".
            GroupItem = New GroupItem

            ' populate the group item
            With GroupItem
                .devicetype = RCM.devicetype
                .speakersettings = RCM.outputaspeakersettings
                .connection = RCM.devicetype & "_" & RCM.devicenumber.ToString & ".ChA"
            End With

            'if system block a = b and setting a =b as well lets add both a and b to the group list
            If RCM.outputasystemblock = RCM.outputbsystemblock And RCM.outputaspeakersettings = RCM.outputbspeakersettings Then

                With GroupItem
                    ' Same block and same settings means both channels belong to one group item.
                    ' The new item then holds both channels, e.g. "Amp_2.ChA,Amp_2.ChB". No
                    ' separate B entry is needed.
                    .connection = GroupItem.connection & "," & RCM.devicetype & "_" & RCM.devicenumber.ToString & ".ChB"
                End With

                'flag added channel B also 
                AddChannelAConnection = True
                ' Setting ChannelBPresent here sends the B step into its "present" branch.
                ' AddChannelAConnection then stops that branch from appending ChB a second time to
                ' an item that already has it.
                ChannelBPresent = True

            End If

            'add it to the list depending on system a
            GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems.Add(GroupItem)
        Else
            'channelA is present both A and B might also be present
            With GlobalVariables.g_speakergroups(RCM.outputasystemblock).groupitems(PositionA)
                ' An existing item for these settings gets this device's channel appended. For
                ' example, "Amp_1.ChA" becomes "Amp_1.ChA,Amp_2.ChA".
                .connection = .connection & "," & RCM.devicetype & "_" & RCM.devicenumber.ToString & ".ChA"
            End With
        End If

        ' This is reached with False only when no B match was found and B was not folded into a
        ' new A item above.
        If ChannelBPresent = False Then
            'channelB is not present lets add it

            Dim GroupItem As GroupItem
            GroupItem = New GroupItem

            ' populate the group item
            With GroupItem
                .devicetype = RCM.devicetype
                .speakersettings = RCM.outputbspeakersettings
                .connection = RCM.devicetype & "_" & RCM.devicenumber.ToString & ".ChB"
            End With
            ' The item goes into output B's block list, which may differ from the block channel A
            ' was added to.
            GlobalVariables.g_speakergroups(RCM.outputbsystemblock).groupitems.Add(GroupItem)
        Else
            'channelB is present 
            'if a has been added as well to the same group list element
            '   a =b and setting a=b
            If AddChannelAConnection = False Then
                ' PositionB was found before any item was added in this call. It still points at
                ' the same matching item, because the A step only appends to the end of a list or
                ' edits an existing item.
                With GlobalVariables.g_speakergroups(RCM.outputbsystemblock).groupitems(PositionB)
                    .connection = .connection & "," & RCM.devicetype & "_" & RCM.devicenumber.ToString & ".ChB"
                End With
            End If
        End If

        ' reset flags
        ChannelAPresent = False
        ChannelBPresent = False
        AddChannelAConnection = False

    End Sub

    ''' <summary>
    ''' Returns a reader over the .sps entry held in memory. As a side effect it extracts .spk files
    ''' under filePath\Speaker Files and any .gkf under filePath\FIR. The result is Nothing when the
    ''' zip listing is Nothing or has no .sps entry.
    ''' </summary>
    Private Function UnpackspsFile(spsFile As String, firFile As String, filePath As String) As StreamReader

        ' get device zip contents to list
        ' look for specific file types
        Dim zip As ZipHandler = New ZipHandler
        ' A Nothing list skips all extraction, and the method returns the initial Nothing reader.
        Dim List = zip.GetZipFileList(spsFile)
        Dim item As String
        Dim sps As StreamReader = Nothing

        If Not List Is Nothing Then
            ' unzip required files esp sps and any spk found at this stage
            For Each item In List
                ' The dispatch uses the entry's extension only. Entries with any other extension
                ' are ignored.
                Select Case System.IO.Path.GetExtension(item)
                    Case ".sps"
                        ' If the archive holds more than one .sps, each one overwrites sps, so the
                        ' last one listed is returned.
                        sps = zip.UnzipFileToMemory(item, spsFile)
                        
                    ' An entry path containing a separator is inside a folder in the archive. For
                    ' such entries the folder extraction is requested once per matching entry, not
                    ' once per archive.
                    Case ".spk"

                        ' speaker file - will be one per speaker file in a zip -?
                        ' may be in a zip archive in the zip
                        If item.Contains("\") OrElse item.Contains("/") Then
                            ' unzip entire folder to disc
                            zip.UnzipSPSfolderToDisc(spsFile, "Speaker Files", filePath)
                        Else
                            ' gather only the spk at root level
                            If My.Computer.FileSystem.FileExists(filePath & "\Speaker Files\" & item) = False Then
                                ' Root-level speaker files are only written if absent. A file
                                ' already extracted for an earlier device with the same name is
                                ' kept and not overwritten.
                                zip.UnZipFileToDisc(item, spsFile, filePath & "\Speaker Files\" & item)
                            End If
                        End If

                    ' The FIR file is saved under the caller-supplied firFile name, not the
                    ' entry's own name. Once it exists, later devices' .gkf entries are skipped.
                    Case ".gkf"
                        'only save to disc, first device sets the firfile name used by generator
                        If My.Computer.FileSystem.FileExists(filePath & "\FIR\" & firFile) = False Then
                            zip.UnZipFileToDisc(item, spsFile, filePath & "\FIR\" & firFile)
                        End If
                End Select
            Next
        End If

        'Return the ref to the sps 
        Return sps

    End Function

    ''' <summary>
    ''' Scans the same zip listing as UnpackspsFile and returns a relative path string for the first
    ''' .spk entry found. It returns Nothing when the listing is Nothing or contains no .spk.
    ''' </summary>
    Private Function GetSpeakerFilePath(spsFile As String) As String

        ' get device zip contents to list
        ' look for specific file types
        Dim zip As ZipHandler = New ZipHandler
        Dim List = zip.GetZipFileList(spsFile)
        Dim item As String
        Dim spkFilepath As String

        If Not List Is Nothing Then
            For Each item In List
                Select Case System.IO.Path.GetExtension(item)
                    ' Only the first .spk decides the result, because both branches below return
                    ' at once.
                    Case ".spk"
                        'get path from zip file
                        spkFilepath = System.IO.Path.GetDirectoryName(item)
                        If String.IsNullOrEmpty(spkFilepath) Then
                            ' A root-level entry maps to the Speaker Files folder that
                            ' UnpackspsFile uses for root-level .spk files, e.g. "a.spk" gives
                            ' ".\Speaker Files\a.spk".
                            Return ".\Speaker Files\" & System.IO.Path.GetFileName(item)
                        Else
                            ' A nested entry keeps its archive folder, e.g. "Speakers\a.spk" gives
                            ' ".\Speakers\a.spk".
                            Return ".\" & spkFilepath & "\" & System.IO.Path.GetFileName(item)
                        End If
                End Select
            Next
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Writes one panel definition per RCM device into the project text stream, starting at (x, y)
    ''' on the given layer. x, y and layer are ByVal, so the wrapping done here changes only the
    ''' local copies and is not returned to the caller.
    ''' </summary>
    Private Sub WriteLevelMuteControls(sw As System.IO.StreamWriter, layer As Integer, x As Integer, y As Integer, screenResolution As Drawing.Size)

        '*layer=2
        '*connection=PGEC DAC_1.ChA

        Dim i As Integer
        Dim controlname As String

        ' The loop counter is 1-based for names and captions. The device itself is read at index i
        ' - 1 below.
        For i = 1 To GlobalVariables.g_RCMDeviceCollection.Count

            ' Panel names are unique per device position, e.g. the third device gives
            ' pgLevelMute_3. Every child line below is prefixed with this name.
            controlname = "pgLevelMute_" & i.ToString

            ' The panel is 134x170 at the current x,y. That size sets the 137-pixel horizontal
            ' step and the 173-pixel row step used at the end of the loop body.
            sw.WriteLine("control=0x00000000 PANEL """ & controlname & """ 0x56000000 " & CStr(x) & "," & CStr(y) & ",134x170")
            sw.WriteLine(controlname & "*backgroundcolor=0xcdcdcdcd")
            sw.WriteLine(controlname & "*bitmap=.\Temp\Bitmaps\pgLevelMute_bkgnd.bmp")
            sw.WriteLine(controlname & "*usebackgroundcolor=no")
            ' Child control lines take the form panelname*control=... and
            ' panelname*childname*property=..., so each property line must repeat both the panel
            ' prefix and the child name.
            sw.WriteLine(controlname & "*control=0x00000000 FADER ""Fader_1"" 0x54000000 13,4,14x101")
            sw.WriteLine(controlname & "*Fader_1*bitmap=.\Temp\Controls\Fader.bmp")
            sw.WriteLine(controlname & "*Fader_1*fmt=")
            sw.WriteLine(controlname & "*Fader_1*function=ChA.Level")
            sw.WriteLine(controlname & "*Fader_1*interval=100")
            sw.WriteLine(controlname & "*Fader_1*knobheight=22")
            sw.WriteLine(controlname & "*Fader_1*properties=-80,6,0")
            sw.WriteLine(controlname & "*Fader_1*relative=0")
            sw.WriteLine(controlname & "*Fader_1*resolution=1")
            sw.WriteLine(controlname & "*Fader_1*setvalue=0")
            sw.WriteLine(controlname & "*Fader_1*values=")
            sw.WriteLine(controlname & "*Fader_1*valuescopy=")
            sw.WriteLine(controlname & "*Fader_1*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 FADER ""Fader_2"" 0x54000000 80,4,14x101")
            sw.WriteLine(controlname & "*Fader_2*bitmap=.\Temp\Controls\Fader.bmp")
            sw.WriteLine(controlname & "*Fader_2*fmt=")
            sw.WriteLine(controlname & "*Fader_2*function=ChB.Level")
            sw.WriteLine(controlname & "*Fader_2*interval=100")
            sw.WriteLine(controlname & "*Fader_2*knobheight=22")
            sw.WriteLine(controlname & "*Fader_2*properties=-80,6,0")
            sw.WriteLine(controlname & "*Fader_2*relative=0")
            sw.WriteLine(controlname & "*Fader_2*resolution=1")
            sw.WriteLine(controlname & "*Fader_2*setvalue=0")
            sw.WriteLine(controlname & "*Fader_2*values=")
            sw.WriteLine(controlname & "*Fader_2*valuescopy=")
            sw.WriteLine(controlname & "*Fader_2*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 BEDIT ""Edit_1"" 0x54000080 6,151,55x15")
            sw.WriteLine(controlname & "*Edit_1*alignment=center")
            sw.WriteLine(controlname & "*Edit_1*adoptsize=55x15")
            sw.WriteLine(controlname & "*Edit_1*backgroundcolor=0x004a4a4a")
            sw.WriteLine(controlname & "*Edit_1*bitmap=")
            ' The label shows the device position and channel, e.g. "3/ChA" for the third device.
            ' Edit_3 below does the same for ChB.
            sw.WriteLine(controlname & "*Edit_1*caption=" & i.ToString & "/ChA")
            sw.WriteLine(controlname & "*Edit_1*datatype=string")
            sw.WriteLine(controlname & "*Edit_1*fmt=%s")
            sw.WriteLine(controlname & "*Edit_1*font=MS Sans Serif,8,bold")
            sw.WriteLine(controlname & "*Edit_1*function=")
            sw.WriteLine(controlname & "*Edit_1*interval=1000")
            sw.WriteLine(controlname & "*Edit_1*margin=1")
            sw.WriteLine(controlname & "*Edit_1*textcolor=0x0080ffff")
            sw.WriteLine(controlname & "*Edit_1*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 BEDIT ""Edit_2"" 0x54000080 7,109,25x14")
            sw.WriteLine(controlname & "*Edit_2*alignment=center")
            sw.WriteLine(controlname & "*Edit_2*adoptsize=25x14")
            sw.WriteLine(controlname & "*Edit_2*backgroundcolor=0x00000000")
            sw.WriteLine(controlname & "*Edit_2*bitmap=")
            sw.WriteLine(controlname & "*Edit_2*caption=0.0")
            sw.WriteLine(controlname & "*Edit_2*datatype=float")
            sw.WriteLine(controlname & "*Edit_2*fmt=%.1f")
            sw.WriteLine(controlname & "*Edit_2*font=ms sans serif,8")
            sw.WriteLine(controlname & "*Edit_2*function=")
            sw.WriteLine(controlname & "*Edit_2*interval=50")
            sw.WriteLine(controlname & "*Edit_2*margin=1")
            sw.WriteLine(controlname & "*Edit_2*textcolor=0x0000ccff")
            ' Edit_2 and Edit_4 name Fader_1 and Fader_2 in their connection, which pairs each
            ' numeric display with the fader on its side.
            sw.WriteLine(controlname & "*Edit_2*connection=%n*Fader_1")
            sw.WriteLine(controlname & "*control=0x00000000 BEDIT ""Edit_3"" 0x54000080 73,151,55x15")
            sw.WriteLine(controlname & "*Edit_3*alignment=center")
            sw.WriteLine(controlname & "*Edit_3*adoptsize=55x15")
            sw.WriteLine(controlname & "*Edit_3*backgroundcolor=0x004a4a4a")
            sw.WriteLine(controlname & "*Edit_3*bitmap=")
            sw.WriteLine(controlname & "*Edit_3*caption=" & i.ToString & "/ChB")
            sw.WriteLine(controlname & "*Edit_3*datatype=string")
            sw.WriteLine(controlname & "*Edit_3*fmt=%s")
            sw.WriteLine(controlname & "*Edit_3*font=MS Sans Serif,8,bold")
            sw.WriteLine(controlname & "*Edit_3*function=")
            sw.WriteLine(controlname & "*Edit_3*interval=1000")
            sw.WriteLine(controlname & "*Edit_3*margin=1")
            sw.WriteLine(controlname & "*Edit_3*textcolor=0x0080ffff")
            sw.WriteLine(controlname & "*Edit_3*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 BEDIT ""Edit_4"" 0x54000080 74,109,25x14")
            sw.WriteLine(controlname & "*Edit_4*alignment=center")
            sw.WriteLine(controlname & "*Edit_4*adoptsize=25x14")
            sw.WriteLine(controlname & "*Edit_4*backgroundcolor=0x00000000")
            sw.WriteLine(controlname & "*Edit_4*bitmap=")
            sw.WriteLine(controlname & "*Edit_4*caption=0.0")
            sw.WriteLine(controlname & "*Edit_4*datatype=float")
            sw.WriteLine(controlname & "*Edit_4*fmt=%.1f")
            sw.WriteLine(controlname & "*Edit_4*font=ms sans serif,8")
            sw.WriteLine(controlname & "*Edit_4*function=")
            sw.WriteLine(controlname & "*Edit_4*interval=50")
            sw.WriteLine(controlname & "*Edit_4*margin=1")
            sw.WriteLine(controlname & "*Edit_4*textcolor=0x0000ccff")
            sw.WriteLine(controlname & "*Edit_4*connection=%n*Fader_2")
            sw.WriteLine(controlname & "*control=0x00000000 METER ""Meter_1"" 0x54000000 36,6,7x97")
            sw.WriteLine(controlname & "*Meter_1*bitmap=.\Temp\Controls\Meter.bmp")
            sw.WriteLine(controlname & "*Meter_1*combine=max")
            sw.WriteLine(controlname & "*Meter_1*function=ChA.Input.VU")
            sw.WriteLine(controlname & "*Meter_1*properties=-30,20")
            sw.WriteLine(controlname & "*Meter_1*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 METER ""Meter_2"" 0x54000000 103,6,7x97")
            sw.WriteLine(controlname & "*Meter_2*bitmap=.\Temp\Controls\Meter.bmp")
            sw.WriteLine(controlname & "*Meter_2*combine=max")
            sw.WriteLine(controlname & "*Meter_2*function=ChB.Input.VU")
            sw.WriteLine(controlname & "*Meter_2*properties=-30,20")
            sw.WriteLine(controlname & "*Meter_2*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 BTRISTATEBUTTON ""SwitchButton_1"" 0x54000000 6,129,55x16")
            sw.WriteLine(controlname & "*SwitchButton_1*bitmap=.\Temp\Controls\SWITCHBUTTON_red_55x16.bmp")
            sw.WriteLine(controlname & "*SwitchButton_1*caption=MUTE,MUTED")
            sw.WriteLine(controlname & "*SwitchButton_1*confirm=")
            sw.WriteLine(controlname & "*SwitchButton_1*confirmwhenpressed=")
            sw.WriteLine(controlname & "*SwitchButton_1*confirmwhenreleased=")
            sw.WriteLine(controlname & "*SwitchButton_1*font=ms sans serif,8")
            sw.WriteLine(controlname & "*SwitchButton_1*function=ChA.Mute")
            sw.WriteLine(controlname & "*SwitchButton_1*function1=")
            sw.WriteLine(controlname & "*SwitchButton_1*interval=1000")
            sw.WriteLine(controlname & "*SwitchButton_1*properties=0")
            sw.WriteLine(controlname & "*SwitchButton_1*textcolor=")
            sw.WriteLine(controlname & "*SwitchButton_1*textcolorwhenpressed=0x00000000")
            sw.WriteLine(controlname & "*SwitchButton_1*textcolorwhenreleased=0x00ffffff")
            sw.WriteLine(controlname & "*SwitchButton_1*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 BTRISTATEBUTTON ""SwitchButton_2"" 0x54000000 73,129,55x16")
            sw.WriteLine(controlname & "*SwitchButton_2*bitmap=.\Temp\Controls\SWITCHBUTTON_red_55x16.bmp")
            sw.WriteLine(controlname & "*SwitchButton_2*caption=MUTE,MUTED")
            sw.WriteLine(controlname & "*SwitchButton_2*confirm=")
            sw.WriteLine(controlname & "*SwitchButton_2*confirmwhenpressed=")
            sw.WriteLine(controlname & "*SwitchButton_2*confirmwhenreleased=")
            sw.WriteLine(controlname & "*SwitchButton_2*font=ms sans serif,8")
            sw.WriteLine(controlname & "*SwitchButton_2*function=ChB.Mute")
            sw.WriteLine(controlname & "*SwitchButton_2*function1=")
            sw.WriteLine(controlname & "*SwitchButton_2*interval=1000")
            sw.WriteLine(controlname & "*SwitchButton_2*properties=0")
            sw.WriteLine(controlname & "*SwitchButton_2*textcolor=")
            sw.WriteLine(controlname & "*SwitchButton_2*textcolorwhenpressed=0x00000000")
            sw.WriteLine(controlname & "*SwitchButton_2*textcolorwhenreleased=0x00ffffff")
            sw.WriteLine(controlname & "*SwitchButton_2*connection=%c")
            sw.WriteLine(controlname & "*control=0x00000000 BBUTTON ""PushButton_1"" 0x54000000 20,18,17x11")
            sw.WriteLine(controlname & "*PushButton_1*bitmap=.\Temp\Controls\PUSHBUTTON_zero2.bmp")
            sw.WriteLine(controlname & "*PushButton_1*caption=")
            sw.WriteLine(controlname & "*PushButton_1*captureaccel=1")
            sw.WriteLine(controlname & "*PushButton_1*captureperiod=100")
            sw.WriteLine(controlname & "*PushButton_1*confirm=")
            ' The two push buttons send a message to Fader_1 and Fader_2 respectively, by name in
            ' their click line.
            sw.WriteLine(controlname & "*PushButton_1*click=message=Fader_1*=0.0")
            sw.WriteLine(controlname & "*PushButton_1*dialogentries=")
            sw.WriteLine(controlname & "*PushButton_1*font=ms sans serif,8")
            sw.WriteLine(controlname & "*PushButton_1*function= ")
            sw.WriteLine(controlname & "*PushButton_1*interval=1000")
            sw.WriteLine(controlname & "*PushButton_1*mode=absolute")
            sw.WriteLine(controlname & "*PushButton_1*properties=0")
            sw.WriteLine(controlname & "*PushButton_1*textcolor=")
            sw.WriteLine(controlname & "*PushButton_1*textcolorwhenpressed=0x00000000")
            sw.WriteLine(controlname & "*PushButton_1*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(controlname & "*PushButton_1*connection=%n*Fader_1")
            sw.WriteLine(controlname & "*control=0x00000000 BBUTTON ""PushButton_2"" 0x54000000 87,18,17x11")
            sw.WriteLine(controlname & "*PushButton_2*bitmap=.\Temp\Controls\PUSHBUTTON_zero2.bmp")
            sw.WriteLine(controlname & "*PushButton_2*caption=")
            sw.WriteLine(controlname & "*PushButton_2*captureaccel=1")
            sw.WriteLine(controlname & "*PushButton_2*captureperiod=100")
            sw.WriteLine(controlname & "*PushButton_2*confirm=")
            sw.WriteLine(controlname & "*PushButton_2*click=message=Fader_2*=0.0")
            sw.WriteLine(controlname & "*PushButton_2*dialogentries=")
            sw.WriteLine(controlname & "*PushButton_2*font=ms sans serif,8")
            sw.WriteLine(controlname & "*PushButton_2*function= ")
            sw.WriteLine(controlname & "*PushButton_2*interval=1000")
            sw.WriteLine(controlname & "*PushButton_2*mode=absolute")
            sw.WriteLine(controlname & "*PushButton_2*properties=0")
            sw.WriteLine(controlname & "*PushButton_2*textcolor=")
            sw.WriteLine(controlname & "*PushButton_2*textcolorwhenpressed=0x00000000")
            sw.WriteLine(controlname & "*PushButton_2*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(controlname & "*PushButton_2*connection=%n*Fader_2")

            ' set layer
            sw.WriteLine(controlname & "*layer=" & layer.ToString)
            ' The panel's own connection uses the device type plus the loop position i, not the
            ' device's devicenumber field. The layer and connection lines follow the child
            ' controls inside the same panel block.
            sw.WriteLine(controlname & "*connection=" & GlobalVariables.g_RCMDeviceCollection(i - 1).devicetype & "_" & i.ToString)

            'increment the position
            x = x + 137
            ' The test checks whether a further panel would fit after the one just placed. For
            ' example, with a usable width of 1000 starting at x = 0, positions run 0, 137, ...
            ' 822; after the seventh panel x is 959 and 959 + 137 > 1000, so the row wraps. That
            ' gives seven panels per row.
            If (x + 137) > (screenResolution.Width - SCREENWIDTHMARGIN) Then
                ' A new row needs room for itself plus one more 173-pixel row. For example, with a
                ' usable height of 768 and rows starting at y = 63, rows go to 236, 409 and 582;
                ' at 582, 582 + 346 = 928 > 768, so the next panel moves to a new layer.
                If (y + 346) > CInt(Math.Floor(screenResolution.Height - SCREENHEIGHTMARGIN)) Then
                    'new page
                    layer = layer + 1
                    ' A new layer restarts at the top-left, with y reset to 63 rather than 0.
                    x = 0
                    y = 63
                Else
                    'new row
                    x = 0
                    ' Rows are spaced 173 pixels apart, which is the panel height of 170 plus a
                    ' 3-pixel gap, matching the horizontal spacing.
                    y = y + 173
                End If
            End If

        Next

    End Sub

End Class

' Writes the amplifier control section of a generated project description as plain text, one
' StreamWriter line per object or property. A single method walks the shared g_speakergroups list.
' For each group that has items it lays out one horizontal row of panels whose kinds are chosen by
' four form checkboxes: a master level panel, a master EQ panel nested under it, a master delay
' panel, and a block of per-speaker gain trim panels padded with grey bitmaps. Rows are stacked
' 232 units apart, and placement moves to a new layer at y = 170 once the next row would pass the
' screen height less SCREENHEIGHTMARGIN. The shared field g_TextboxCounter is read and advanced
' here, so textbox names continue from earlier writers and carry on into later ones.
Imports System.IO
Imports System.IO.Ports
Imports DataClasses

Partial Public Class Form1

    ''' <summary>
    ''' Writes every system block row for g_speakergroups to sw, starting at (x, y) on the given
    ''' layer. Because layer, x and y are passed ByVal, the moves made here stay local and the
    ''' caller does not learn where the last row ended or which layer was reached. Only the Height
    ''' of screenResolution is used, to decide when a new layer starts. The panel and bitmap
    ''' counters declared below restart at 1 on every call, so names such as pgMasterLevel_1 or
    ''' Bitmap_1 are unique only among the lines this call writes.
    ''' </summary>
    Private Sub WriteSystemBlockControls(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer, ByVal screenResolution As Size)

        ' Name of the panel being written. Every property line of a panel is prefixed with this
        ' name plus "*", so it must be set before the panel's header line and kept unchanged until
        ' that panel's last line.
        Dim strPrev_Group As String = ""
        ' "GROUP_" plus a group number. It is written as the closing connection line of each
        ' panel, so it must hold the right group before that line is reached.
        Dim strPreviousFullGroup As String = ""
        ' These counters number panels actually written, not group indexes. Numbering therefore
        ' stays gapless when groups are skipped for having no items or when a checkbox leaves a
        ' panel kind out.
        Dim MasterLevelCounter As Integer = 1
        Dim MasterEQCounter As Integer = 1
        Dim MasterDelayCounter As Integer = 1
        Dim GainTrimCounter As Integer = 1
        ' One counter serves both the 40-wide border bitmaps and the 67-wide filler bitmaps across
        ' all rows, so Bitmap_ names never repeat within this call.
        Dim BitmapCounter As Integer = 1
        ' Largest item count of any group. Each gain trim block is padded out to this many slots,
        ' so every row's trim block has the same width.
        Dim HighestGroupCount As Integer
        HighestGroupCount = 0
        Dim gcounter As Integer
        Dim gicounter As Integer
        ' Scans all groups first, because the padding for a group can only be decided once the
        ' largest group is known. For example, groups holding 3, 0 and 5 items give
        ' HighestGroupCount = 5. The empty group cannot raise the maximum.
        For gcounter = 0 To g_speakergroups.Count - 1
            If g_speakergroups(gcounter).groupitems.Count > HighestGroupCount Then HighestGroupCount = g_speakergroups(gcounter).groupitems.Count
        Next
        ' With an empty group list nothing at all is written, and HighestGroupCount stays 0.
        If g_speakergroups.Count > 0 Then
            For gcounter = 0 To g_speakergroups.Count - 1
                ' A group with no items produces no panels, and y is not advanced for it, so it
                ' leaves no blank row.
                If g_speakergroups(gcounter).groupitems.Count > 0 Then

                    ' Set per group. It is True when any item of this group has devicetype
                    ' "RCM24". It then selects the five-band EQ configuration and the delay range
                    ' that starts at 2, instead of the six-band configuration and the range that
                    ' starts at 0.
                    Dim RCMFlag As Boolean
                    RCMFlag = False
                    Dim rcmcounter As Integer
                    ' The loop never exits early or clears the flag, so a single matching item
                    ' anywhere in the group is enough. The match is an exact comparison of the
                    ' string against the literal.
                    For rcmcounter = 0 To g_speakergroups(gcounter).groupitems.Count - 1
                        If g_speakergroups(gcounter).groupitems(rcmcounter).devicetype = "RCM24" Then
                            RCMFlag = True
                        End If
                    Next

                    ' The level panel block also encloses the EQ block below, so EQ panels appear
                    ' only when both chkAmpLevelPanels and chkAmpEQPanels are checked. The delay
                    ' and trim blocks do not depend on this box.
                    If chkAmpLevelPanels.Checked = True Then
                        ' y = 170 marks the first row of a layer, since the wrap below resets y to
                        ' exactly 170. The header textbox is placed 16 units above it, at y − 16 =
                        ' 154 with height 16, so only the top row carries headers. If the caller
                        ' starts at another y, no header appears until the first wrap.
                        If y = 170 Then
                            ' Textbox names come from the shared g_TextboxCounter rather than a
                            ' local counter, so they stay unique across everything else written
                            ' into the same project.
                            sw.WriteLine("textbox=" & x & "," & y - 16 & ",85x16,Textbox_" & g_TextboxCounter.ToString())
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*application=")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*bitmap=")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*caption=Master Control")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*font=Arial,10")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*roundrect=no")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*size=auto")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*textbackgroundcolor=none")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*textcolor=0x00000000")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*layer=" & layer.ToString())
                            ' Advanced right after the textbox's last property line, so the next
                            ' textbox written anywhere gets a fresh name.
                            g_TextboxCounter += 1
                        End If

                        ' Used by both the level panel and the EQ panel of this group. The delay
                        ' block recomputes it, because this block may be skipped.
                        strPreviousFullGroup = "GROUP_" & g_speakergroups(gcounter).groupnumber.ToString()
                        strPrev_Group = "pgMasterLevel_" & MasterLevelCounter.ToString()
                        ' Header line for a 67 x 222 panel at (x, y). The child controls that
                        ' follow use small coordinates that fit inside that size, such as Edit_1
                        ' at 6,203 near the bottom edge.
                        sw.WriteLine("control=0x00000000 PANEL " & Chr(34) & strPrev_Group & Chr(34) & " 0x54000000 " & x & "," & y & ",67x222")
                        sw.WriteLine(strPrev_Group & "*bitmap=.\Temp\Bitmaps\pgMasterLevel_bkgnd.bmp")
                        sw.WriteLine(strPrev_Group & "*usebackgroundcolor=no")
                        sw.WriteLine(strPrev_Group & "*backgroundcolor=0xcdcdcdcd")
                        sw.WriteLine(strPrev_Group & "*control=0x00000010 BEDIT " & Chr(34) & "Edit_1" & Chr(34) & " 0x54000080 6,203,55x15")
                        sw.WriteLine(strPrev_Group & "*Edit_1*alignment=center")
                        sw.WriteLine(strPrev_Group & "*Edit_1*adoptsize=55x15")
                        sw.WriteLine(strPrev_Group & "*Edit_1*backgroundcolor=0x004a4a4a")
                        sw.WriteLine(strPrev_Group & "*Edit_1*bitmap=")

                        ' The caption is the group name exactly as stored in the group.
                        sw.WriteLine(strPrev_Group & "*Edit_1*caption=" & g_speakergroups(gcounter).groupname)

                        sw.WriteLine(strPrev_Group & "*Edit_1*datatype=string")
                        sw.WriteLine(strPrev_Group & "*Edit_1*fmt=")
                        sw.WriteLine(strPrev_Group & "*Edit_1*font=Small Fonts,7")
                        sw.WriteLine(strPrev_Group & "*Edit_1*function= ")
                        sw.WriteLine(strPrev_Group & "*Edit_1*interval=1000")
                        sw.WriteLine(strPrev_Group & "*Edit_1*margin=0")
                        sw.WriteLine(strPrev_Group & "*Edit_1*textcolor=0x0080ffff")
                        sw.WriteLine(strPrev_Group & "*Edit_1*connection=%c")
                        ' Master level fader with its own bitmap and properties, which differ from
                        ' the trim fader written later in the gain trim panels.
                        sw.WriteLine(strPrev_Group & "*control=0x00000010 FADER " & Chr(34) & "Fader_1" & Chr(34) & " 0x54000000 27,20,14x101")
                        sw.WriteLine(strPrev_Group & "*Fader_1*bitmap=.\Temp\Controls\FADER_Master.bmp")
                        sw.WriteLine(strPrev_Group & "*Fader_1*fmt=")
                        sw.WriteLine(strPrev_Group & "*Fader_1*function=Level")
                        sw.WriteLine(strPrev_Group & "*Fader_1*interval=100")
                        sw.WriteLine(strPrev_Group & "*Fader_1*knobheight=28")
                        sw.WriteLine(strPrev_Group & "*Fader_1*properties=-80,6,0")
                        sw.WriteLine(strPrev_Group & "*Fader_1*relative=0")
                        sw.WriteLine(strPrev_Group & "*Fader_1*resolution=1.0")
                        sw.WriteLine(strPrev_Group & "*Fader_1*setvalue=0")
                        sw.WriteLine(strPrev_Group & "*Fader_1*values=")
                        sw.WriteLine(strPrev_Group & "*Fader_1*valuescopy=")
                        sw.WriteLine(strPrev_Group & "*Fader_1*connection=%c")
                        ' Mute switch with a two-part caption, "MUTE,MUTED", for its two states.
                        sw.WriteLine(strPrev_Group & "*control=0x00000010 BTRISTATEBUTTON " & Chr(34) & "SwitchButton_2" & Chr(34) & " 0x54000000 6,181,55x16")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*bitmap=.\Temp\Controls\SWITCHBUTTON_red_55x16.bmp")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*caption=MUTE,MUTED")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*confirm=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*confirmwhenpressed=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*confirmwhenreleased=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*font=ms sans serif,8")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*function=Mute")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*function1=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*interval=1000")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*properties=0")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*textcolor=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*textcolorwhenpressed=0x00000000")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*textcolorwhenreleased=0x00ffffff")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_2*connection=%c")
                        ' Edit_2 is a small float readout shown with one decimal, per fmt=%.1f.
                        sw.WriteLine(strPrev_Group & "*control=0x00000010 BEDIT " & Chr(34) & "Edit_2" & Chr(34) & " 0x54000080 20,161,26x13")
                        sw.WriteLine(strPrev_Group & "*Edit_2*alignment=center")
                        sw.WriteLine(strPrev_Group & "*Edit_2*adoptsize=26x13")
                        sw.WriteLine(strPrev_Group & "*Edit_2*backgroundcolor=0x00000000")
                        sw.WriteLine(strPrev_Group & "*Edit_2*bitmap=")
                        sw.WriteLine(strPrev_Group & "*Edit_2*caption=0.0")
                        sw.WriteLine(strPrev_Group & "*Edit_2*datatype=float")
                        sw.WriteLine(strPrev_Group & "*Edit_2*fmt=%.1f")
                        sw.WriteLine(strPrev_Group & "*Edit_2*font=ms sans serif,8")
                        sw.WriteLine(strPrev_Group & "*Edit_2*function= ")
                        sw.WriteLine(strPrev_Group & "*Edit_2*interval=50")
                        sw.WriteLine(strPrev_Group & "*Edit_2*margin=1")
                        sw.WriteLine(strPrev_Group & "*Edit_2*textcolor=0x0000ccff")
                        ' This readout is tied to the fader by the full panel path. That path only
                        ' works because strPrev_Group still holds this panel's name at this point.
                        sw.WriteLine(strPrev_Group & "*Edit_2*connection=" & strPrev_Group & "*Fader_1")
                        ' Small zero button placed over the fader area.
                        sw.WriteLine(strPrev_Group & "*control=0x00000000 BBUTTON " & Chr(34) & "PushButton_1" & Chr(34) & " 0x54000000 37,37,17x11")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*bitmap=.\Temp\Controls\PUSHBUTTON_zero2.bmp")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*caption=")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*captureaccel=1")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*captureperiod=100")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*confirm=")
                        ' A click sends a message that sets Fader_1 to 0.0, the same value the
                        ' fader is given by setvalue=0.
                        sw.WriteLine(strPrev_Group & "*PushButton_1*click=message=Fader_1*=0.0")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*dialogentries=")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*font=ms sans serif,8")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*function= ")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*interval=1000")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*mode=absolute")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*properties=0")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*textcolor=")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*textcolorwhenpressed=0x00000000")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*textcolorwhenunpressed=0x00ffffff")
                        sw.WriteLine(strPrev_Group & "*PushButton_1*connection=%n*Fader_1")
                        ' Layer and group connection close the panel's property list. They are
                        ' written after all child controls, as in every other panel here.
                        sw.WriteLine(strPrev_Group & "*layer=" & layer.ToString())
                        sw.WriteLine(strPrev_Group & "*connection=" & strPreviousFullGroup)
                        ' Count and x are both advanced only after the panel is complete. The 67
                        ' added to x equals the panel width, so the next panel abuts it.
                        MasterLevelCounter += 1
                        x += 67


                        'Writes the Master EQ Control Panels
                        If chkAmpEQPanels.Checked = True Then

                            ' The EQ panel reuses the x just advanced past the level panel, and
                            ' the group connection set for it.
                            strPrev_Group = "pgMasterEQ_" & MasterEQCounter.ToString()
                            ' The EQ panel is 73 wide, 6 more than the level panel, and x later
                            ' advances by the same 73.
                            sw.WriteLine("control=0x00000000 PANEL " & Chr(34) & strPrev_Group & Chr(34) & " 0x54000000 " & x & "," & y & ",73x222")

                            sw.WriteLine(strPrev_Group & "*bitmap=.\Temp\Bitmaps\pgMasterEQ_bkgnd.bmp")
                            sw.WriteLine(strPrev_Group & "*usebackgroundcolor=no")
                            sw.WriteLine(strPrev_Group & "*backgroundcolor=0xcdcdcdcd")
                            sw.WriteLine(strPrev_Group & "*control=0x00000000 MINIEQ " & Chr(34) & "Mini Master EQ_1" & Chr(34) & " 0x54000000 4,58,65x65")
                            ' With an RCM24 in the group, the EQ uses filter=5 and five functions,
                            ' Master.Eq1 to Master.Eq5, with function5 left blank. Otherwise it
                            ' uses filter=6 and all six functions. Both variants keep the same
                            ' datatype, interval and connection.
                            If RCMFlag = True Then
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*config=Master EQ Amplifier")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*datatype=mastereq")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*filter=5")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function=Master.Eq1")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function1=Master.Eq2")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function2=Master.Eq3")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function3=Master.Eq4")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function4=Master.Eq5")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function5=")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*interval=1000")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*connection=%c")
                            Else
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*config=RCM26 Master EQ Amplifier")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*datatype=mastereq")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*filter=6")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function=Master.Eq1")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function1=Master.Eq2")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function2=Master.Eq3")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function3=Master.Eq4")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function4=Master.Eq5")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*function5=Master.Eq6")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*interval=1000")
                                sw.WriteLine(strPrev_Group & "*Mini Master EQ_1*connection=%c")
                            End If

                            sw.WriteLine(strPrev_Group & "*control=0x00000000 BBUTTON " & Chr(34) & "PushButton_1" & Chr(34) & " 0x54000000 9,181,55x16")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*bitmap=.\Temp\Controls\PUSHBUTTON_green_55x16.bmp")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*caption=Master EQ")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*captureaccel=1")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*captureperiod=100")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*confirm=")
                            ' The click template is chosen by the same flag, so the opened dialog
                            ' matches the band count configured above.
                            If RCMFlag = True Then
                                sw.WriteLine(strPrev_Group & "*PushButton_1*click=template=MasterEQUI " & Chr(34) & "%c - Master EQ " & Chr(34) & " %c")
                            Else
                                sw.WriteLine(strPrev_Group & "*PushButton_1*click=template=MasterEQUI6Band " & Chr(34) & "%c - Master EQ " & Chr(34) & " %c")
                            End If

                            ' The dialogentries list names the same four templates in both cases;
                            ' only the click template differs.
                            sw.WriteLine(strPrev_Group & "*PushButton_1*dialogentries=MasterEQUI6Band,MasterEQUI5Band,MasterEQUI4Band,MasterEQUI3Band")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*font=ms sans serif,8")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*function= ")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*interval=1000")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*mode=absolute")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*properties=0")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*textcolor=")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*textcolorwhenpressed=0x00000000")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*textcolorwhenunpressed=0x00ffffff")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*connection=%c")
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 BEDIT " & Chr(34) & "Edit_1" & Chr(34) & " 0x54000080 6,203,57x15")
                            sw.WriteLine(strPrev_Group & "*Edit_1*alignment=center")
                            sw.WriteLine(strPrev_Group & "*Edit_1*adoptsize=59x15")
                            sw.WriteLine(strPrev_Group & "*Edit_1*backgroundcolor=0x004a4a4a")
                            sw.WriteLine(strPrev_Group & "*Edit_1*bitmap=")
                            ' As on the level panel, the caption shows the group name.
                            sw.WriteLine(strPrev_Group & "*Edit_1*caption=" & g_speakergroups(gcounter).groupname)

                            sw.WriteLine(strPrev_Group & "*Edit_1*datatype=string")
                            sw.WriteLine(strPrev_Group & "*Edit_1*fmt=")
                            sw.WriteLine(strPrev_Group & "*Edit_1*font=Small Fonts,7")
                            sw.WriteLine(strPrev_Group & "*Edit_1*function= ")
                            sw.WriteLine(strPrev_Group & "*Edit_1*interval=1000")
                            sw.WriteLine(strPrev_Group & "*Edit_1*margin=0")
                            sw.WriteLine(strPrev_Group & "*Edit_1*textcolor=0x0080ffff")
                            sw.WriteLine(strPrev_Group & "*Edit_1*connection=%c")
                            sw.WriteLine(strPrev_Group & "*layer=" & layer.ToString())
                            ' Reuses the group connection set for the level panel of this same
                            ' group.
                            sw.WriteLine(strPrev_Group & "*connection=" & strPreviousFullGroup)
                            MasterEQCounter += 1
                            ' Moves past the 73-wide EQ panel.
                            x += 73
                        End If 'done writing master eq panels
                    End If

                    'Writes Master Delay Control Panels
                    If chkAmpDelayPanels.Checked = True Then
                        ' Recomputed here because the level block that normally sets it may have
                        ' been skipped when its checkbox is off.
                        strPreviousFullGroup = "GROUP_" & g_speakergroups(gcounter).groupnumber.ToString()
                        strPrev_Group = "pgMasterDelay_" & MasterDelayCounter.ToString()
                        ' The delay panel is also 73 wide, and x advances by 73 at the end of the
                        ' block.
                        sw.WriteLine("control=0x00000000 PANEL " & Chr(34) & strPrev_Group & Chr(34) & " 0x54000000 " & x & "," & y & ",73x222")

                        sw.WriteLine(strPrev_Group & "*bitmap=.\Temp\Bitmaps\pgMasterDelay_bkgnd.bmp")
                        sw.WriteLine(strPrev_Group & "*usebackgroundcolor=no")
                        sw.WriteLine(strPrev_Group & "*backgroundcolor=0xcdcdcdcd")
                        ' Bypass switch driving Master.Delay.Bypass. It carries properties=1,
                        ' where the mute switches carry 0.
                        sw.WriteLine(strPrev_Group & "*control=0x00000000 BTRISTATEBUTTON " & Chr(34) & "SwitchButton_1" & Chr(34) & " 0x54000000 9,181,55x16")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*bitmap=.\Temp\Controls\SWITCHBUTTON_turquoise_55x16.bmp")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*caption=Bypass,Bypassed")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*confirm=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*confirmwhenpressed=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*confirmwhenreleased=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*font=ms sans serif,8")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*function=Master.Delay.Bypass")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*function1=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*interval=1000")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*properties=1")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*textcolor=")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*textcolorwhenpressed=0x00000000")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*textcolorwhenreleased=0x00ffffff")
                        sw.WriteLine(strPrev_Group & "*SwitchButton_1*connection=%c")
                        sw.WriteLine(strPrev_Group & "*control=0x00000010 BEDIT " & Chr(34) & "Edit_1" & Chr(34) & " 0x54000080 6,203,57x15")
                        sw.WriteLine(strPrev_Group & "*Edit_1*alignment=center")
                        sw.WriteLine(strPrev_Group & "*Edit_1*adoptsize=59x15")
                        sw.WriteLine(strPrev_Group & "*Edit_1*backgroundcolor=0x004a4a4a")
                        sw.WriteLine(strPrev_Group & "*Edit_1*bitmap=")

                        ' The caption again shows the group name.
                        sw.WriteLine(strPrev_Group & "*Edit_1*caption=" & g_speakergroups(gcounter).groupname)

                        sw.WriteLine(strPrev_Group & "*Edit_1*datatype=string")
                        sw.WriteLine(strPrev_Group & "*Edit_1*fmt=")
                        sw.WriteLine(strPrev_Group & "*Edit_1*font=Small Fonts,7")
                        sw.WriteLine(strPrev_Group & "*Edit_1*function= ")
                        sw.WriteLine(strPrev_Group & "*Edit_1*interval=1000")
                        sw.WriteLine(strPrev_Group & "*Edit_1*margin=0")
                        sw.WriteLine(strPrev_Group & "*Edit_1*textcolor=0x0080ffff")
                        sw.WriteLine(strPrev_Group & "*Edit_1*connection=%c")
                        ' Spin editor for Master.Delay.Value, 55 wide and 20 high.
                        sw.WriteLine(strPrev_Group & "*control=0x00000000 SPINEDIT " & Chr(34) & "SpinEdit_1" & Chr(34) & " 0x54000000 9,156,55x20")
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*bitmap=")
                        ' The lower bound depends on RCMFlag. With an RCM24 in the group the range
                        ' is 2 to 1000 and the shown value starts at 2.0; otherwise it is 0 to
                        ' 1000 and starts at 0.0. The caption is kept equal to the lower bound in
                        ' both branches.
                        If RCMFlag = True Then
                            sw.WriteLine(strPrev_Group & "*SpinEdit_1*caption=2.0")
                            sw.WriteLine(strPrev_Group & "*SpinEdit_1*range=2,1000")
                        Else
                            sw.WriteLine(strPrev_Group & "*SpinEdit_1*caption=0.0")
                            sw.WriteLine(strPrev_Group & "*SpinEdit_1*range=0,1000")
                        End If
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*height=20")
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*interval=1000")
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*fmt=%.1f")
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*function=Master.Delay.Value")
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*properties=2")
                        ' A step of 0.1 matches the one-decimal format set by fmt=%.1f just above.
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*resolution=0.1")
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*width=55")
                        sw.WriteLine(strPrev_Group & "*SpinEdit_1*connection=%c")
                        ' A mini delay display bound to Master.Delay, in the same 65 x 65 slot
                        ' used by the mini EQ.
                        sw.WriteLine(strPrev_Group & "*control=0x00000000 MINIDELAY " & Chr(34) & "MiniDelay_1" & Chr(34) & " 0x54000000 4,58,65x65")
                        sw.WriteLine(strPrev_Group & "*MiniDelay_1*delay=1,2 ms")
                        sw.WriteLine(strPrev_Group & "*MiniDelay_1*function=Master.Delay")
                        sw.WriteLine(strPrev_Group & "*MiniDelay_1*interval=1000")
                        sw.WriteLine(strPrev_Group & "*MiniDelay_1*connection=%c")
                        sw.WriteLine(strPrev_Group & "*layer=" & layer.ToString())
                        sw.WriteLine(strPrev_Group & "*connection=" & strPreviousFullGroup)
                        MasterDelayCounter += 1
                        ' Moves past the 73-wide delay panel.
                        x += 73
                    End If 'Done writing Master Delay Control Panels

                    'Writes the Speaker Gain Trim Control Panels
                    If chkAmpTrimPanels.Checked = True Then
                        ' The trim block opens with a 40-wide grey bitmap. It is written, and x
                        ' advanced past it, before the header, so the "Speaker Trims" header
                        ' starts above the first trim panel rather than above the bitmap.
                        sw.WriteLine("bitmap=" & x & "," & y & ",40x222,Bitmap_" & BitmapCounter.ToString())
                        sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*application=")
                        sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*bitmap=.\Temp\Bitmaps\pgPanelGrey_40x222.bmp")
                        ' layer is concatenated without ToString here. VB string concatenation
                        ' produces the same text as layer.ToString().
                        sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*layer=" & layer)
                        BitmapCounter += 1
                        x += 40
                        If y = 170 Then
                            ' Same y − 16 placement as the Master Control header, 84 wide instead
                            ' of 85.
                            sw.WriteLine("textbox=" & x & "," & y - 16 & ",84x16,Textbox_" & g_TextboxCounter.ToString())
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*application=")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*bitmap=")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*caption=Speaker Trims")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*font=Arial,10")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*roundrect=no")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*size=auto")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*textbackgroundcolor=none")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*textcolor=0x00000000")
                            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString() & "*layer=" & layer.ToString())
                            g_TextboxCounter += 1
                        End If 'done writing the speaker trim textboxes

                        ' The caption for each trim panel comes from the item's speakersettings,
                        ' not from a name field.
                        Dim sensename As String
                        Dim smcounter As Integer
                        ' One trim panel per item, in list order. Each panel is 67 wide, the same
                        ' width as the filler bitmaps, so padding lines up with real panels.
                        For smcounter = 0 To g_speakergroups(gcounter).groupitems.Count - 1
                            sensename = g_speakergroups(gcounter).groupitems(smcounter).speakersettings
                            ' Uses the item's own groupnumber rather than the speaker group's, so
                            ' each trim panel connects to the group of its item.
                            strPreviousFullGroup = "GROUP_" & g_speakergroups(gcounter).groupitems(smcounter).groupnumber.ToString()
                            strPrev_Group = "pgGainTrim_" & GainTrimCounter.ToString()
                            sw.WriteLine("control=0x00000000 PANEL " & Chr(34) & strPrev_Group & Chr(34) & " 0x54000000 " & x & "," & y & ",67x222")
                            sw.WriteLine(strPrev_Group & "*bitmap=.\Temp\Bitmaps\pgMasterGainTrim_bkgnd.bmp")
                            sw.WriteLine(strPrev_Group & "*usebackgroundcolor=no")
                            sw.WriteLine(strPrev_Group & "*backgroundcolor=0xcdcdcdcd")
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 BEDIT " & Chr(34) & "Edit_1" & Chr(34) & " 0x54000080 6,203,55x15")
                            sw.WriteLine(strPrev_Group & "*Edit_1*alignment=center")
                            sw.WriteLine(strPrev_Group & "*Edit_1*adoptsize=55x15")
                            sw.WriteLine(strPrev_Group & "*Edit_1*backgroundcolor=0x004a4a4a")
                            sw.WriteLine(strPrev_Group & "*Edit_1*bitmap=")

                            ' The item's speakersettings value is written as is.
                            sw.WriteLine(strPrev_Group & "*Edit_1*caption=" & sensename)

                            sw.WriteLine(strPrev_Group & "*Edit_1*datatype=string")
                            sw.WriteLine(strPrev_Group & "*Edit_1*fmt=")
                            sw.WriteLine(strPrev_Group & "*Edit_1*font=Small Fonts,7")
                            sw.WriteLine(strPrev_Group & "*Edit_1*function= ")
                            sw.WriteLine(strPrev_Group & "*Edit_1*interval=1000")
                            sw.WriteLine(strPrev_Group & "*Edit_1*margin=0")
                            sw.WriteLine(strPrev_Group & "*Edit_1*textcolor=0x0080ffff")
                            sw.WriteLine(strPrev_Group & "*Edit_1*connection=%c")
                            ' Trim fader at 12,55, to the left of the meter at 36,58. It has its
                            ' own bitmap, knob height, properties and a 0.5 resolution.
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 FADER " & Chr(34) & "Fader_1" & Chr(34) & " 0x54000000 12,55,14x101")
                            sw.WriteLine(strPrev_Group & "*Fader_1*bitmap=.\Temp\Controls\FADER.bmp")
                            sw.WriteLine(strPrev_Group & "*Fader_1*fmt=")
                            sw.WriteLine(strPrev_Group & "*Fader_1*function=Trim")
                            sw.WriteLine(strPrev_Group & "*Fader_1*interval=100")
                            sw.WriteLine(strPrev_Group & "*Fader_1*knobheight=22")
                            sw.WriteLine(strPrev_Group & "*Fader_1*properties=-12,6,-3")
                            sw.WriteLine(strPrev_Group & "*Fader_1*relative=0")
                            sw.WriteLine(strPrev_Group & "*Fader_1*resolution=0.5")
                            sw.WriteLine(strPrev_Group & "*Fader_1*setvalue=0")
                            sw.WriteLine(strPrev_Group & "*Fader_1*values=")
                            sw.WriteLine(strPrev_Group & "*Fader_1*valuescopy=")
                            sw.WriteLine(strPrev_Group & "*Fader_1*connection=%c")
                            ' Output level meter beside the fader. Its property lines include a
                            ' connection line before the function and properties, and another
                            ' after them.
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 METER " & Chr(34) & "Meter_1" & Chr(34) & " 0x54000000 36,58,7x97")
                            sw.WriteLine(strPrev_Group & "*Meter_1*bitmap=.\Temp\Controls\Meter.bmp")
                            sw.WriteLine(strPrev_Group & "*Meter_1*combine=max")
                            sw.WriteLine(strPrev_Group & "*Meter_1*connection=")
                            sw.WriteLine(strPrev_Group & "*Meter_1*function=Output.VU")
                            sw.WriteLine(strPrev_Group & "*Meter_1*properties=-50,0")
                            sw.WriteLine(strPrev_Group & "*Meter_1*connection=%c")
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 BTRISTATEBUTTON " & Chr(34) & "SwitchButton_1" & Chr(34) & " 0x54000000 6,181,55x16")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*bitmap=.\Temp\Controls\SWITCHBUTTON_red_55x16.bmp")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*caption=MUTE,MUTED")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*confirm=")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*confirmwhenpressed=")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*confirmwhenreleased=")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*font=ms sans serif,8")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*function=Mute")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*function1=")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*interval=1000")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*properties=0")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*textcolor=")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*textcolorwhenpressed=0x00000000")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*textcolorwhenreleased=0x00ffffff")
                            sw.WriteLine(strPrev_Group & "*SwitchButton_1*connection=%c")
                            ' Three LEDs stacked above the meter at y = 37, 22 and 6, bound to
                            ' compressor, limiter and clip flags. All three use combine=or and
                            ' mode=0.
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 LED " & Chr(34) & "LED_1" & Chr(34) & " 0x54000000 34,37,11x11")
                            sw.WriteLine(strPrev_Group & "*LED_1*bitmap=.\Temp\Controls\LED_dark_yellow_o11.bmp")
                            sw.WriteLine(strPrev_Group & "*LED_1*combine=or")
                            sw.WriteLine(strPrev_Group & "*LED_1*function=Compressor.Flag")
                            sw.WriteLine(strPrev_Group & "*LED_1*interval=1000")
                            sw.WriteLine(strPrev_Group & "*LED_1*mode=0")
                            sw.WriteLine(strPrev_Group & "*LED_1*connection=%c")
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 LED " & Chr(34) & "LED_2" & Chr(34) & " 0x54000000 34,22,11x11")
                            sw.WriteLine(strPrev_Group & "*LED_2*bitmap=.\Temp\Controls\LED_black_blue_o11.bmp")
                            sw.WriteLine(strPrev_Group & "*LED_2*combine=or")
                            sw.WriteLine(strPrev_Group & "*LED_2*function=Limiter.Flag")
                            sw.WriteLine(strPrev_Group & "*LED_2*interval=1000")
                            sw.WriteLine(strPrev_Group & "*LED_2*mode=0")
                            sw.WriteLine(strPrev_Group & "*LED_2*connection=%c")
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 LED " & Chr(34) & "LED_3" & Chr(34) & " 0x54000000 34,6,11x11")
                            sw.WriteLine(strPrev_Group & "*LED_3*bitmap=.\Temp\Controls\LED_dark_red_o11.bmp")
                            sw.WriteLine(strPrev_Group & "*LED_3*combine=or")
                            ' LED_3 is given three function names in one comma-separated value.
                            sw.WriteLine(strPrev_Group & "*LED_3*function=ClipFlag,Channel.ClipFlag,Master.ClipFlag")
                            sw.WriteLine(strPrev_Group & "*LED_3*interval=1000")
                            sw.WriteLine(strPrev_Group & "*LED_3*mode=0")
                            sw.WriteLine(strPrev_Group & "*LED_3*connection=%c")
                            sw.WriteLine(strPrev_Group & "*control=0x00000010 BEDIT " & Chr(34) & "Edit_2" & Chr(34) & " 0x54000080 6,161,26x13")
                            sw.WriteLine(strPrev_Group & "*Edit_2*alignment=center")
                            sw.WriteLine(strPrev_Group & "*Edit_2*adoptsize=26x13")
                            sw.WriteLine(strPrev_Group & "*Edit_2*backgroundcolor=0x00000000")
                            sw.WriteLine(strPrev_Group & "*Edit_2*bitmap=")
                            sw.WriteLine(strPrev_Group & "*Edit_2*caption=0.0")
                            sw.WriteLine(strPrev_Group & "*Edit_2*datatype=float")
                            sw.WriteLine(strPrev_Group & "*Edit_2*fmt=%.1f")
                            sw.WriteLine(strPrev_Group & "*Edit_2*font=ms sans serif,8")
                            sw.WriteLine(strPrev_Group & "*Edit_2*function= ")
                            sw.WriteLine(strPrev_Group & "*Edit_2*interval=50")
                            sw.WriteLine(strPrev_Group & "*Edit_2*margin=1")
                            sw.WriteLine(strPrev_Group & "*Edit_2*textcolor=0x0000ccff")
                            ' Unlike the level panel, which spells out the full panel path, this
                            ' readout names its fader with the %n*Fader_1 form, the same form the
                            ' zero buttons use.
                            sw.WriteLine(strPrev_Group & "*Edit_2*connection=%n*Fader_1")
                            sw.WriteLine(strPrev_Group & "*control=0x00000000 BBUTTON " & Chr(34) & "PushButton_1" & Chr(34) & " 0x54000000 19,87,17x11")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*bitmap=.\Temp\Controls\PUSHBUTTON_zero2.bmp")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*caption=")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*captureaccel=1")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*captureperiod=100")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*confirm=")
                            ' Like the level panel's zero button, a click sends Fader_1 the value
                            ' 0.0.
                            sw.WriteLine(strPrev_Group & "*PushButton_1*click=message=Fader_1*=0.0")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*dialogentries=")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*font=ms sans serif,8")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*function= ")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*interval=1000")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*mode=absolute")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*properties=0")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*textcolor=")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*textcolorwhenpressed=0x00000000")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*textcolorwhenunpressed=0x00ffffff")
                            sw.WriteLine(strPrev_Group & "*PushButton_1*connection=%n*Fader_1")
                            sw.WriteLine(strPrev_Group & "*layer=" & layer.ToString())
                            sw.WriteLine(strPrev_Group & "*connection=" & strPreviousFullGroup)
                            ' One trim panel per item, so after the loop GainTrimCounter has grown
                            ' by the item count. Each panel moves x by 67.
                            GainTrimCounter += 1
                            x += 67
                        Next

                        'if there are less than the highest 'group item count' fill out the rest of the panel with grey bitmaps
                        If g_speakergroups(gcounter).groupitems.Count < HighestGroupCount Then
                            ' Runs HighestGroupCount − Count times. For a group of 3 with a
                            ' highest count of 5, gicounter takes the values 4 and 5, two filler
                            ' bitmaps are written, and x moves 134.
                            For gicounter = g_speakergroups(gcounter).groupitems.Count + 1 To HighestGroupCount
                                sw.WriteLine("bitmap=" & x & "," & y & ",67x222,Bitmap_" & BitmapCounter.ToString())
                                sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*application=")
                                sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*bitmap=.\Temp\Bitmaps\pgPanelGrey_67x222.bmp")
                                sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*layer=" & layer)
                                BitmapCounter += 1
                                x += 67
                            Next
                        End If 'done filling out 'grey panels' for each full speaker group

                        ' The closing 40-wide bitmap makes each trim block 40 + HighestGroupCount
                        ' × 67 + 40 wide whatever the item count. With a highest count of 5 that
                        ' is 415. With all four boxes on, a 3-item group's row thus ends at x = 67
                        ' + 73 + 73 + 415 = 628.
                        sw.WriteLine("bitmap=" & x & "," & y & ",40x222,Bitmap_" & BitmapCounter.ToString())
                        sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*application=")
                        sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*bitmap=.\Temp\Bitmaps\pgPanelGrey_40x222.bmp")
                        sw.WriteLine("Bitmap_" & BitmapCounter.ToString() & "*layer=" & layer)
                        BitmapCounter += 1
                        x += 40

                    End If 'done writing the Amplifier Gain Trim Control Panels

                    'Increment the y-axis and move on to the next layer if 'y' is getting too big for the screen
                    x = 0
                    ' Row pitch is 232, the 222 panel height plus a 10-unit gap. x was reset to 0
                    ' just above, so the next row starts at the left edge.
                    y += 232
                    ' Tests whether the row just positioned, plus its gap, still fits. For
                    ' example, with a screen height of 1080 and a margin of 0: rows go at 170, 402
                    ' and 634, then y becomes 866, and 866 + 232 = 1098 > 1080 forces a wrap,
                    ' giving three rows per layer.
                    If y + 232 > screenResolution.Height - SCREENHEIGHTMARGIN Then
                        ' Later panels, bitmaps and textboxes are written with this new layer
                        ' value. Because layer is ByVal, the caller's value is unchanged.
                        layer += 1
                        x = 0
                        ' Resetting to exactly 170 makes the header textboxes reappear on the
                        ' first row of the new layer.
                        y = 170
                    End If
                End If ' done writing systemBlock controls for a full speaker group
            Next 'next group

        End If 'done writing system block controls
    End Sub

End Class

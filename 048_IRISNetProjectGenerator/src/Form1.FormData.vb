' Writes the form section of a generated project file, line by line, to a StreamWriter supplied by
' the caller. The content depends on the form's check boxes and on the layer counts passed in.
' WriteFormData first emits fixed header settings, then one layer block per page in a fixed
' category order (amplifiers, groups, mutes, supervision, control), then a navigation page, and
' finally the close, navigation, back/forward and destination buttons. Control names come from the
' shared counters g_TextboxCounter and g_ButtonCounter, which this method resets to 1 and advances
' as it writes, so each "Textbox_n" and "PushButton_n" here gets its own number. Numbers on
' "layer=" lines are 1-based, while each control's "*layer=" property is that page minus one.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub WriteFormData(ByVal sw As System.IO.StreamWriter, ByVal numAmpLayers As Integer, ByVal numGroupLayers As Integer, ByVal numLevelMuteLayers As Integer, ByVal numSupervisionLayers As Integer, ByVal numControlLayers As Integer)

        ' The timestamp is turned into text with ToString, parsed back with CDate and converted to
        ' text again with CStr, so the "creationdate=" value follows the current culture's date
        ' and time format.
        Dim dt As DateTime = DateTime.Now
        Dim formattedDate As String = CStr(CDate(dt.ToString()))

        ' pagenumber starts at 1 and gains one for each category page written, so after the last
        ' category loop it is the navigation page's number. For example, 2 amplifier, 1 group, 1
        ' mute, 0 supervision and 1 control page, with those boxes ticked, leave pagenumber at 6.
        Dim pagenumber As Integer = 1
        Dim counter As Integer

        ' Both ID counters restart here, so the names from one call begin at Textbox_1 and
        ' PushButton_1 whatever earlier calls left in them.
        g_ButtonCounter = 1
        g_TextboxCounter = 1

        ' Set to latest version as default
        Dim VersionNumber As String = "2.0.0"

        ' Get the latest version number installed for this machine
        Try
            ' Registry.GetValue returns Nothing when the key or the value is absent, and then the
            ' default version above is kept. Any exception from either registry read is caught and
            ' ignored, which also leaves the default in place.
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\EVI Audio\IRIS-Net", "Version", Nothing) Is Nothing Then
            Else
                ' OpenSubKey reads the same value through the LocalMachine hive, and its text
                ' becomes the version on the first line written.
                VersionNumber = My.Computer.Registry.LocalMachine.OpenSubKey("Software\EVI Audio\IRIS-Net").GetValue("Version").ToString
            End If
        Catch ex As Exception

        End Try

        ' The header lines are written in a fixed order before any layer. Only the version,
        ' creation date, full-screen and cursor entries vary.
        sw.WriteLine("version=V " & VersionNumber)
        sw.WriteLine("password=Administrator,ten-SIRI,1")
        sw.WriteLine("F1=")
        sw.WriteLine("F2=")
        sw.WriteLine("F3=")
        sw.WriteLine("F4=")
        sw.WriteLine("autologin=no")
        sw.WriteLine("autoonline=no")
        sw.WriteLine("bandwidth=q")
        sw.WriteLine("creationdate=" & formattedDate)
        ' The full-screen box only switches the "fullscreen" entry; "toolbars=1" is written in
        ' both branches.
        If chkFullScreenMode.Checked = True Then
            sw.WriteLine("fullscreen=yes")
            sw.WriteLine("toolbars=1")
        Else
            sw.WriteLine("fullscreen=no")
            sw.WriteLine("toolbars=1")
        End If
        sw.WriteLine("goingonline=read")
        sw.WriteLine("grid=0")
        ' The entry is the inverse of the box: allowing the mouse writes hidecursor=no.
        If chkEnableMouse.Checked = True Then
            sw.WriteLine("hidecursor=no")
        Else
            sw.WriteLine("hidecursor=yes")
        End If
        sw.WriteLine("logview=0")
        sw.WriteLine("screensaver=0")
        sw.WriteLine("ui=")


        ' First create the amplifier level layers
        Dim CategoryCounter As Integer = 1
        Dim ampLayerCounter As Integer
        ' Amplifier pages always take page numbers 1 to numAmpLayers. When numAmpLayers is 0 the
        ' body does not run and no amplifier page is written.
        For ampLayerCounter = 1 To numAmpLayers
            ' The layer line carries the 1-based page number, the page name, the background bitmap
            ' and a colour. Every control placed on the page refers to it as that number minus
            ' one.
            sw.WriteLine("layer=" & ampLayerCounter.ToString & ",Amplifiers(" & ampLayerCounter.ToString & "),.\Temp\bitmaps\view_greybkgnd.bmp,0xffffff,")
            ' Textbox for IMPORTANT NOTE
            sw.WriteLine("textbox=178,43,444x17,Textbox_" & g_TextboxCounter.ToString)
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=NOTE: All parameters and settings can be accessed from this page!")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,11")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00000000")
            ' "*layer=" takes the zero-based page index, so the boxes of amplifier page 1 write
            ' layer=0.
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (ampLayerCounter - 1).ToString)
            ' The counter moves on right after a box's last property, so the next "textbox=" line
            ' gets a fresh name. Each amplifier page gets two note boxes, at y 43 and y 59, plus a
            ' bold heading at the top-left corner.
            g_TextboxCounter = g_TextboxCounter + 1
            ' Textbox for IMPORTANT NOTE
            sw.WriteLine("textbox=178,59,338x17,Textbox_" & g_TextboxCounter.ToString)
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=Password protect it to prevent unauthorised access.")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,11")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00000000")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (ampLayerCounter - 1).ToString)
            g_TextboxCounter = g_TextboxCounter + 1
            ' Textbox for AMPLIFIERS x
            sw.WriteLine("textbox=0,0,301x29,Textbox_" & g_TextboxCounter.ToString)
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
            ' CategoryCounter numbers the pages within one category. For amplifiers it always
            ' equals ampLayerCounter, since both start at 1 and rise together.
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=AMPLIFIERS " & CategoryCounter.ToString)
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,18,bold")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00800000")
            sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (ampLayerCounter - 1).ToString)
            g_TextboxCounter = g_TextboxCounter + 1

            CategoryCounter = CategoryCounter + 1
            ' pagenumber moves in step with the layer counter and stands at numAmpLayers + 1 when
            ' this loop ends.
            pagenumber = pagenumber + 1
        Next

        ' Now make the group pages if required
        If (chkIncludeGroups.Checked = True) Or (chkIncludeSystemBlocks.Checked = True) Then
            ' CategoryCounter restarts at 1 in each category, so captions read GROUPS 1, GROUPS 2
            ' and so on while page numbers carry on from where the amplifiers stopped.
            CategoryCounter = 1
            Dim groupLayerCounter As Integer
            ' Group pages follow the amplifier pages directly: with 2 amplifier and 3 group layers
            ' they are pages 3 to 5. Either the group box or the system block box is enough to
            ' write them.
            For groupLayerCounter = (numAmpLayers + 1) To (numAmpLayers + numGroupLayers)
                sw.WriteLine("layer=" & groupLayerCounter.ToString & ",Groups(" & CategoryCounter.ToString & "),.\Temp\bitmaps\view_greybkgnd.bmp,0xffffff,")
                ' Textbox for IMPORTANT NOTE
                sw.WriteLine("textbox=178,43,444x17,Textbox_" & g_TextboxCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=NOTE: All parameters and settings can be accessed from this page!")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,11")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00000000")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (groupLayerCounter - 1).ToString)
                g_TextboxCounter = g_TextboxCounter + 1
                ' Textbox for IMPORTANT NOTE
                sw.WriteLine("textbox=178,59,338x17,Textbox_" & g_TextboxCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=Password protect it to prevent unauthorised access.")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,11")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00000000")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (groupLayerCounter - 1).ToString)
                g_TextboxCounter = g_TextboxCounter + 1
                ' Textbox for GROUPS x
                sw.WriteLine("textbox=0,0,301x29,Textbox_" & g_TextboxCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=GROUPS " & CategoryCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,18,bold")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00800000")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (groupLayerCounter - 1).ToString)
                g_TextboxCounter = g_TextboxCounter + 1

                CategoryCounter = CategoryCounter + 1
                pagenumber = pagenumber + 1
            Next
        End If

        ' Now make the amplifier mutes layers
        If chkIncludeLevelMute.Checked = True Then
            CategoryCounter = 1
            Dim muteLayerCounter As Integer
            ' Each later category starts after the sum of all earlier counts. These offsets add
            ' every count passed in, whether or not the earlier categories' boxes are ticked, so
            ' the page numbers rest on the counts the caller supplies. Mute pages carry only a
            ' heading, with no note boxes.
            For muteLayerCounter = (numAmpLayers + numGroupLayers + 1) To (numAmpLayers + numGroupLayers + numLevelMuteLayers)
                sw.WriteLine("layer=" & muteLayerCounter.ToString & ",Mutes(" & CategoryCounter.ToString & "),.\Temp\bitmaps\view_greybkgnd.bmp,0xffffff,")
                ' Textbox for Mutes x
                sw.WriteLine("textbox=0,0,301x29,Textbox_" & g_TextboxCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=AMPLIFIER MUTES " & CategoryCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,18,bold")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00800000")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (muteLayerCounter - 1).ToString)
                g_TextboxCounter = g_TextboxCounter + 1

                CategoryCounter = CategoryCounter + 1
                pagenumber = pagenumber + 1
            Next
            ' Now call the routine to write the Online/Offline buttons for the level/mute screen
            WriteLevelMuteControlButtons(sw, g_ButtonCounter, (numAmpLayers + numGroupLayers + 1), (numAmpLayers + numGroupLayers + numLevelMuteLayers))
            ' The helper gets the current button ID and the first and last mute page. The counter
            ' is advanced here, after the call, so the IDs from the value passed in onward are not
            ' handed to the close button below.
            g_ButtonCounter = g_ButtonCounter + 2 ' There is an "okay" button also
        End If

        ' Now make the amplifier supervision layers
        If (chkIncludeSupervisionLayer.Checked = True) Then
            CategoryCounter = 1
            Dim supervisionLayerCounter As Integer
            ' Supervision pages follow the mute pages and, like them, carry only a heading.
            For supervisionLayerCounter = ((numAmpLayers + numGroupLayers + numLevelMuteLayers) + 1) To (numAmpLayers + numGroupLayers + numLevelMuteLayers + numSupervisionLayers)
                sw.WriteLine("layer=" & supervisionLayerCounter.ToString & ",Supervision(" & CategoryCounter.ToString & "),.\Temp\bitmaps\view_greybkgnd.bmp,0xffffff,")
                ' Textbox for Supervision x
                sw.WriteLine("textbox=0,0,301x29,Textbox_" & g_TextboxCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=AMPLIFIER SUPERVISION " & CategoryCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,18,bold")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00800000")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (supervisionLayerCounter - 1).ToString)
                g_TextboxCounter = g_TextboxCounter + 1

                CategoryCounter = CategoryCounter + 1
                pagenumber = pagenumber + 1
            Next
        End If

        ' Now make the Control block layers
        If chkIncludeControlLayers.Checked = True Then
            CategoryCounter = 1
            ' This flag limits the online/offline buttons to the first control page.
            Dim OnlineButtonFlag As Boolean = False
            Dim ControlLayerCounter As Integer
            ' Control pages are the last category. Their first page number, the four earlier
            ' counts plus one, is also the active layer chosen further down.
            For ControlLayerCounter = ((numAmpLayers + numGroupLayers + numLevelMuteLayers + numSupervisionLayers) + 1) To (numAmpLayers + numGroupLayers + numLevelMuteLayers + numSupervisionLayers + numControlLayers)
                sw.WriteLine("layer=" & ControlLayerCounter.ToString & ",Control(" & CategoryCounter.ToString & "),.\Temp\bitmaps\view_greybkgnd.bmp,0xffffff,")
                ' Textbox for Control x
                sw.WriteLine("textbox=0,0,301x29,Textbox_" & g_TextboxCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=CONTROL " & CategoryCounter.ToString)
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,18,bold")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00800000")
                sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (ControlLayerCounter - 1).ToString)
                g_TextboxCounter = g_TextboxCounter + 1
                If OnlineButtonFlag = False Then
                    ' The helper gets the zero-based index of the current page, the same
                    ' convention as the "*layer=" property of the text boxes.
                    WriteOnlineOfflineButtons(sw, ControlLayerCounter - 1)
                    OnlineButtonFlag = True
                End If

                CategoryCounter = CategoryCounter + 1

                ' After this loop pagenumber equals the pages of every category plus one, which is
                ' the navigation page written next.
                pagenumber = pagenumber + 1
            Next
        End If

        ' Write the navigation page
        sw.WriteLine("layer=" & pagenumber.ToString & ",Navigation,.\Temp\bitmaps\view_greybkgnd.bmp,0xffffff,")
        ' Textbox for Navigation x
        sw.WriteLine("textbox=0,0,301x29,Textbox_" & g_TextboxCounter.ToString)
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*application=")
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*bitmap=")
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*caption=NAVIGATION")
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*font=Arial,18,bold")
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*roundrect=no")
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*size=auto")
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textbackgroundcolor=none")
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*textcolor=0x00800000")
        ' The navigation heading uses pagenumber - 1, the zero-based index of the navigation page.
        ' pagenumber is not incremented afterwards, so it stays the navigation page number for all
        ' the buttons below.
        sw.WriteLine("Textbox_" & g_TextboxCounter.ToString & "*layer=" & (pagenumber - 1).ToString)
        g_TextboxCounter = g_TextboxCounter + 1

        ' Determine the active layer - it will be Amplifiers if no Controls were included, control otherwise
        If chkIncludeControlLayers.Checked = True Then
            ' With control layers the project opens on the first control page, otherwise on page
            ' 1. For counts of 2, 1, 1 and 0 plus one control page, this writes layeractive=5.
            sw.WriteLine("layeractive=" & (numAmpLayers + numGroupLayers + numLevelMuteLayers + numSupervisionLayers + 1).ToString & ",Control(1),.\Temp\bitmaps\view_greybkgnd.bmp,0x00ffffff")
        Else
            sw.WriteLine("layeractive=1,Amplifiers(1),.\Temp\bitmaps\view_greybkgnd.bmp,0x00ffffff")
        End If

        ' Write the close button
        sw.WriteLine("control=0x00000010 BBUTTON " & Chr(34) & "PushButton_" & g_ButtonCounter.ToString & Chr(34) & " 0x54000000 770,9,30x30")
        ' The close button takes the first button ID not already used above. Its "*layer=0-" range
        ' runs from index 0 to the navigation page's index, so it is placed on every page.
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*bitmap=\Controls\PUSHBUTTON_Close_30x30.bmp")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*caption=")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureaccel=1")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureperiod=100")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*confirm=Close project. Are you sure?")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*click=exit=1")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*dialogentries=")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*font=ms sans serif,8")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*function= ")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*mode=absolute")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*properties=0")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolor=")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenpressed=0x00000000")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenunpressed=0x00ffffff")
        ' For 6 pages this writes layer=0-5.
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*layer=0-" & (pagenumber - 1).ToString)
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*connection=")
        g_ButtonCounter = g_ButtonCounter + 1

        ' Write the Navigation button
        sw.WriteLine("control=0x00000000 BBUTTON " & Chr(34) & "PushButton_" & g_ButtonCounter.ToString & Chr(34) & " 0x44000000 659,9,110x30")
        ' The Navigation button spans every page in the same way as the close button.
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*bitmap=.\Temp\Controls\PUSHBUTTON_yellow_110x30.bmp")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*caption=Navigation")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureaccel=1")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureperiod=100")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*confirm=")
        ' changelayer takes the 1-based page number, unlike the zero-based "*layer=" ranges, so
        ' this click targets pagenumber itself.
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*click=changelayer=" & (pagenumber).ToString)
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*dialogentries=")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*font=ms sans serif,8")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*function=")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*interval=1000")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*mode=absolute")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*properties=0")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolor=")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenpressed=0x00000000")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenunpressed=0x00ffffff")
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*layer=0-" & (pagenumber - 1).ToString)
        sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*connection=")
        g_ButtonCounter = g_ButtonCounter + 1

        ' Write the navigation backwards and forwards buttons
        For counter = 1 To pagenumber
            ' Write the Back button
            sw.WriteLine("control=0x00000000 BBUTTON " & Chr(34) & "PushButton_" & g_ButtonCounter.ToString & Chr(34) & " 0x44000000 437,9,110x30")
            ' One back/forward pair is written for each page from 1 to pagenumber, the navigation
            ' page included. Each pair is placed only on its own page through its zero-based
            ' "*layer=" value.
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*bitmap=.\Temp\Controls\PUSHBUTTON_yellow_110x30.bmp")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*caption=<<-     Back")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureaccel=1")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureperiod=100")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*confirm=")
            ' The first page has nothing before it, so its Back button gets an empty click. On
            ' page 3, Back writes changelayer=2.
            If counter = 1 Then
                sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*click=")
            Else
                sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*click=changelayer=" & (counter - 1).ToString)
            End If
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*dialogentries=")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*font=ms sans serif,8")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*function=")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*interval=1000")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*mode=absolute")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*properties=0")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolor=")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenpressed=0x00000000")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenunpressed=0x00ffffff")
            ' counter - 1 is the zero-based index of the page that holds this button.
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*layer=" & (counter - 1).ToString)
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*connection=")
            g_ButtonCounter = g_ButtonCounter + 1

            ' Write the Next button
            sw.WriteLine("control=0x00000000 BBUTTON " & Chr(34) & "PushButton_" & g_ButtonCounter.ToString & Chr(34) & " 0x44000000 548,9,110x30")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*bitmap=.\Temp\Controls\PUSHBUTTON_yellow_110x30.bmp")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*caption=Forward     ->>")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureaccel=1")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*captureperiod=100")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*confirm=")
            ' The last page, the navigation page, gets an empty Forward click. Every other page
            ' jumps to counter + 1, so with 6 pages, page 5 goes forward to page 6.
            If counter = pagenumber Then
                sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*click=")
            Else
                sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*click=changelayer=" & (counter + 1).ToString)
            End If
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*dialogentries=")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*font=ms sans serif,8")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*function=")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*interval=1000")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*mode=absolute")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*properties=0")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolor=")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenpressed=0x00000000")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*layer=" & (counter - 1).ToString)
            sw.WriteLine("PushButton_" & g_ButtonCounter.ToString & "*connection=")
            g_ButtonCounter = g_ButtonCounter + 1
        Next

        ' Global variables used in the navigation button writing
        g_xlocation = 45
        ' The same globals go to every WriteNavigationButton call below, so any change the helper
        ' makes to them carries over to the next button.
        g_ylocation = 90

        ' Now write the destination buttons on the Navigation page
        Dim ButtonName As String

        Dim AmpNavigationCounter As Integer
        ' Destination buttons follow the same category order as the pages. Each call gets the
        ' 1-based page it opens, plus pagenumber, the navigation page number.
        CategoryCounter = 1
        For AmpNavigationCounter = 1 To numAmpLayers
            ButtonName = "Amplifiers (" & CategoryCounter.ToString & ")"
            ' Amplifier destinations use green, and the page number passed is simply the loop
            ' counter.
            WriteNavigationButton(sw, g_xlocation, g_ylocation, g_ButtonCounter, "green", ButtonName, AmpNavigationCounter, pagenumber)
            g_ButtonCounter = g_ButtonCounter + 1
            CategoryCounter = CategoryCounter + 1
        Next

        Dim GroupButtonName As String
        Dim GroupNavigationCounter As Integer
        ' Group buttons use the same condition and page range as the group pages, so each button
        ' matches a page written above.
        If (chkIncludeGroups.Checked = True) Or (chkIncludeSystemBlocks.Checked = True) Then
            CategoryCounter = 1
            For GroupNavigationCounter = (numAmpLayers + 1) To (numAmpLayers + numGroupLayers)
                GroupButtonName = "Groups (" & CategoryCounter.ToString & ")"
                WriteNavigationButton(sw, g_xlocation, g_ylocation, g_ButtonCounter, "green", GroupButtonName, GroupNavigationCounter, pagenumber)
                g_ButtonCounter = g_ButtonCounter + 1
                CategoryCounter = CategoryCounter + 1
            Next
        End If

        Dim MuteButtonName As String
        Dim MuteNavigationCounter As Integer
        If chkIncludeLevelMute.Checked = True Then
            CategoryCounter = 1
            ' Mute destinations reuse the mute page range computed for the mute pages.
            For MuteNavigationCounter = (numAmpLayers + numGroupLayers + 1) To (numAmpLayers + numGroupLayers + numLevelMuteLayers)
                MuteButtonName = "Mutes (" & CategoryCounter.ToString & ")"
                WriteNavigationButton(sw, g_xlocation, g_ylocation, g_ButtonCounter, "green", MuteButtonName, MuteNavigationCounter, pagenumber)
                g_ButtonCounter = g_ButtonCounter + 1
                CategoryCounter = CategoryCounter + 1
            Next
        End If

        Dim SupervisionButtonName As String
        Dim SupervisionNavigationCounter As Integer
        If (chkIncludeSupervisionLayer.Checked = True) Then
            CategoryCounter = 1
            For SupervisionNavigationCounter = ((numAmpLayers + numGroupLayers + numLevelMuteLayers) + 1) To (numAmpLayers + numGroupLayers + numLevelMuteLayers + numSupervisionLayers)
                SupervisionButtonName = "Supervision (" & CategoryCounter.ToString & ")"
                ' Supervision destinations use red, unlike the green of amplifiers, groups and
                ' mutes.
                WriteNavigationButton(sw, g_xlocation, g_ylocation, g_ButtonCounter, "red", SupervisionButtonName, SupervisionNavigationCounter, pagenumber)
                g_ButtonCounter = g_ButtonCounter + 1
                CategoryCounter = CategoryCounter + 1
            Next
        End If

        Dim ControlButtonName As String
        Dim ControlNavigationCounter As Integer
        If chkIncludeControlLayers.Checked = True Then
            CategoryCounter = 1
            For ControlNavigationCounter = ((numAmpLayers + numGroupLayers + numLevelMuteLayers + numSupervisionLayers) + 1) To (numAmpLayers + numGroupLayers + numLevelMuteLayers + numSupervisionLayers + numControlLayers)
                ControlButtonName = "Control (" & CategoryCounter.ToString & ")"
                ' Control destinations use yellow. g_ButtonCounter advances after each helper
                ' call, so every destination button gets its own PushButton ID.
                WriteNavigationButton(sw, g_xlocation, g_ylocation, g_ButtonCounter, "yellow", ControlButtonName, ControlNavigationCounter, pagenumber)
                g_ButtonCounter = g_ButtonCounter + 1
                CategoryCounter = CategoryCounter + 1
            Next
        End If

    End Sub

End Class

' Emits control definitions into a generated panel file through a StreamWriter, one control at a
' time. Each control is a "control=" header line with its type, quoted name, flags and "x,y,WxH"
' geometry, followed by "Name*property=value" lines keyed by that exact name. The level and mute
' buttons and the navigation buttons take their numbers and positions from the caller. The online
' and offline buttons draw on the shared g_ButtonCounter, and navigation buttons move the shared
' g_xlocation/g_ylocation layout cursor. WriteCANData writes network interface data first and then
' adds the online and offline buttons on the same layer.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Ports
Imports System.Security.Cryptography
Imports DataClasses

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Private Methods"

    ''' <summary>
    ''' Writes three controls side by side at y=29, each 110x30, at x=0, 111 and 222, which leaves a
    ''' 1-pixel gap between them. The first is a tri-state switch with the fixed name
    ''' SwitchButton_200. The other two are push buttons numbered buttonCounter and buttonCounter+1.
    ''' Because buttonCounter is passed ByVal, the increments inside stay local, so a caller that
    ''' needs the next free number must add two itself.
    ''' </summary>
    Private Sub WriteLevelMuteControlButtons(ByVal sw As StreamWriter, ByVal buttonCounter As Integer, ByVal layerFrom As Integer, ByVal layerTo As Integer)
        'level mute controls
        sw.WriteLine("control=0x00000000 BTRISTATEBUTTON ""SwitchButton_200"" 0x44000000 0,29,110x30")
        ' Each property line repeats the control name from the header exactly, which is how the
        ' property is tied to its control.
        sw.WriteLine("SwitchButton_200*bitmap=.\Temp\Controls\SWITCHBUTTON_red_110x30.bmp")
        sw.WriteLine("SwitchButton_200*caption=SYSTEM MUTE,MUTED")
        sw.WriteLine("SwitchButton_200*confirm=")
        ' The confirmation text is set only for the press that mutes, while confirmwhenreleased
        ' stays empty.
        sw.WriteLine("SwitchButton_200*confirmwhenpressed=Mute complete system. Are you sure?")
        sw.WriteLine("SwitchButton_200*confirmwhenreleased=")
        sw.WriteLine("SwitchButton_200*font=ms sans serif,8")
        ' A single switch targets both ChA.Mute and ChB.Mute, so one press mutes the two channels
        ' together.
        sw.WriteLine("SwitchButton_200*function=ChA.Mute,ChB.Mute")
        sw.WriteLine("SwitchButton_200*function1=")
        sw.WriteLine("SwitchButton_200*interval=1000")
        sw.WriteLine("SwitchButton_200*properties=0")
        sw.WriteLine("SwitchButton_200*textcolor=")
        sw.WriteLine("SwitchButton_200*textcolorwhenpressed=0x00000000")
        sw.WriteLine("SwitchButton_200*textcolorwhenreleased=0x00ffffff")
        ' Layer numbers come in 1-based and are written 0-based as a range; for example,
        ' layerFrom=2 and layerTo=5 produce "layer=1-4".
        sw.WriteLine("SwitchButton_200*layer=" + (layerFrom - 1).ToString + "-" + (layerTo - 1).ToString)
        ' All three controls share the GROUP_1 connection.
        sw.WriteLine("SwitchButton_200*connection=GROUP_1")

        sw.WriteLine("control=0x00000000 BBUTTON ""PushButton_" + buttonCounter.ToString + """ 0x44000000 111,29,110x30")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*bitmap=.\Temp\Controls\PUSHBUTTON_green_110x30.bmp")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*caption=All Faders to -80dB")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*captureaccel=1")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*captureperiod=100")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*confirm=Set all levels to -80dB. Are you sure?")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*click=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*dialogentries=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*font=ms sans serif,8")
        ' Mode absolute with properties=-80 sets both ChA.Level and ChB.Level to that value rather
        ' than shifting them by it.
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*function=ChA.Level,ChB.Level")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*interval=1000")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*mode=absolute")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*properties=-80")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolor=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolorwhenpressed=0x00000000")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolorwhenunpressed=0x00ffffff")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*layer=" + (layerFrom - 1).ToString + "-" + (layerTo - 1).ToString)
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*connection=GROUP_1")

        ' Moves to the next number so the second push button gets a name different from the first.
        buttonCounter = buttonCounter + 1
        sw.WriteLine("control=0x00000000 BBUTTON ""PushButton_" + buttonCounter.ToString + """ 0x44000000 222,29,110x30")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*bitmap=.\Temp\Controls\PUSHBUTTON_green_110x30.bmp")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*caption=All Faders to 0dB")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*captureaccel=1")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*captureperiod=100")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*confirm=Set all levels to 0dB. Are you sure?")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*click=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*dialogentries=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*font=ms sans serif,8")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*function=ChA.Level,ChB.Level")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*interval=1000")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*mode=absolute")
        ' Same as the -80 button, except the absolute target level written here is 0.
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*properties=0")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolor=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolorwhenpressed=0x00000000")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolorwhenunpressed=0x00ffffff")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*layer=" + (layerFrom - 1).ToString + "-" + (layerTo - 1).ToString)
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*connection=GROUP_1")
        buttonCounter = buttonCounter + 1

    End Sub

    ''' <summary>
    ''' Writes one push button at the given x,y whose click switches to layer changeLayerTo and
    ''' which itself sits on navigationLayer. changeLayerTo is written as given, but navigationLayer
    ''' is shifted down by one, so the two parameters are in different numberings. After writing, it
    ''' moves the shared layout cursor on to the next slot.
    ''' </summary>
    Private Sub WriteNavigationButton(ByVal sw As StreamWriter, ByVal x As Integer, ByVal y As Integer, ByVal buttonCounter As Integer, ByVal color As String, ByVal caption As String, ByVal changeLayerTo As Integer, ByVal navigationLayer As Integer)
        sw.WriteLine("control=0x00000000 BBUTTON ""PushButton_" + buttonCounter.ToString + """ 0x44000000 " + x.ToString + "," + y.ToString + ",110x30")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*bitmap=.\Temp\Controls\PUSHBUTTON_" + color + "_110x30.bmp")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*caption=" + caption)
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*captureaccel=1")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*captureperiod=100")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*confirm=")
        ' The click action changes layers instead of driving a channel function, so function=
        ' stays empty.
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*click=changelayer=" + changeLayerTo.ToString)
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*dialogentries=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*font=ms sans serif,8")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*function=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*interval=1000")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*mode=absolute")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*properties=0")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolor=")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolorwhenpressed=0x00000000")
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*textcolorwhenunpressed=0x00ffffff")
        ' The button appears only on its single navigation layer, converted from 1-based to
        ' 0-based.
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*layer=" + (navigationLayer - 1).ToString)
        ' The connection is left empty because this button only navigates and addresses no
        ' channel.
        sw.WriteLine("PushButton_" + buttonCounter.ToString + "*connection=")

        Dim bounds As Size = GetScreenResolution()
        ' Moves down by 32 pixels for the next button: the 30-pixel height plus a 2-pixel gap.
        g_ylocation = g_ylocation + 32
        ' Wraps to a new column when a further 64 pixels would pass the usable screen height,
        ' which is the floored height minus SCREENHEIGHTMARGIN. For example, if that limit is 700
        ' and g_ylocation becomes 652, then 716 > 700, so the cursor resets to y=90 and x moves
        ' right by 115 (110 width plus a 5-pixel gap).
        If g_ylocation + 64 > CInt(Math.Floor(bounds.Height - SCREENHEIGHTMARGIN)) Then
            g_ylocation = 90
            g_xlocation = g_xlocation + 115
        End If
    End Sub

    ''' <summary>
    ''' Writes an Online and an Offline push button side by side at y=9, with x=200 and x=311. They
    ''' are numbered from the shared g_ButtonCounter, and the counter is advanced after each one, so
    ''' the next writer continues without a name clash. Unlike the other writers here, layer is
    ''' written unchanged.
    ''' </summary>
    Private Sub WriteOnlineOfflineButtons(ByVal sw As StreamWriter, ByVal layer As Integer)

        'online control
        sw.WriteLine("control=0x00000000 BBUTTON ""PushButton_" + g_ButtonCounter.ToString + """ 0x44000000 200,9,110x30")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*bitmap=.\Temp\Controls\PUSHBUTTON_green_110x30.bmp")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*caption=Online")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*captureaccel=1")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*captureperiod=100")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*confirm=")
        ' online=1 switches the connection online; the offline button below sends online=0.
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*click=online=1")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*dialogentries=")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*font=ms sans serif,8")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*function=")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*interval=1000")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*mode=absolute")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*properties=0")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*textcolor=")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*textcolorwhenpressed=0x00000000")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*textcolorwhenunpressed=0x00ffffff")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*layer=" + layer.ToString)
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*connection=")
        ' Advancing the counter here gives the offline button its own name in the lines that
        ' follow.
        g_ButtonCounter = g_ButtonCounter + 1

        'offline control
        sw.WriteLine("control=0x00000000 BBUTTON ""PushButton_" + g_ButtonCounter.ToString + """ 0x44000000 311,9,110x30")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*bitmap=.\Temp\Controls\PUSHBUTTON_red_110x30.bmp")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*caption=Offline")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*captureaccel=1")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*captureperiod=100")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*confirm=")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*click=online=0")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*dialogentries=")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*font=ms sans serif,8")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*function=")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*interval=1000")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*mode=absolute")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*properties=0")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*textcolor=")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*textcolorwhenpressed=0x00000000")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*textcolorwhenunpressed=0x00ffffff")
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*layer=" + layer.ToString)
        sw.WriteLine("PushButton_" + g_ButtonCounter.ToString + "*connection=")
        ' Leaves g_ButtonCounter pointing at the next unused number for later controls.
        g_ButtonCounter = g_ButtonCounter + 1

    End Sub

    ''' <summary>
    ''' Writes nothing at all when no network interfaces are listed. In that case the online and
    ''' offline buttons are skipped too, since they only make sense alongside interface data.
    ''' </summary>
    Private Sub WriteCANData(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer)

        If NetworkInterfaces.NetworkInterfaceList.Count > 0 Then
            ' GenerateInterfaceData writes the interface controls to the same stream for this
            ' layer, starting at x,y, and returns a Point.
            Dim location As Point = NetworkInterfaces.GenerateInterfaceData(sw, layer, x, y)
            x = location.X : y = location.Y

            ' Written after the interface data so the buttons follow it in the file, on the same
            ' layer.
            WriteOnlineOfflineButtons(sw, layer)
        End If

    End Sub

#End Region
End Class

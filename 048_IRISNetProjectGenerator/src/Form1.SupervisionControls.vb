' Writes one amplifier supervision panel per entry in g_RCMDeviceCollection as text lines through
' the StreamWriter, using a compact layout when rdoBasicSupervisionPanel is checked and a larger
' one otherwise. Each device gets a top-level control line, then child controls and properties
' written with the panel name as a "name*" prefix, and the panel's own layer and connection lines
' come last. The x, y and layer values start from the arguments and are advanced inside the loop:
' each panel moves y down, and a panel that would pass the bottom margin starts a new column or,
' if no column fits, a new layer. The toolstrip progress bar is stepped once per device, so the
' caller must leave room in its range for the device count.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because x, y and layer are passed ByVal, the column and layer changes made here stay local
    ''' and the caller never sees where the last panel landed. The screenResolution height and
    ''' width, less the margin constants, decide when the layout wraps.
    ''' </summary>
    Private Sub WriteSupervisionControls(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer, ByVal screenResolution As Size)
        If rdoBasicSupervisionPanel.Checked = True Then
            ' The loop counter is 1-based because it appears in the names and captions; the device
            ' itself is read at index i - 1. An empty collection writes nothing and leaves the
            ' progress bar unchanged.
            For i As Integer = 1 To g_RCMDeviceCollection.Count
                ' The counter makes each panel name unique, for example "pgAmpSupervision_3" for
                ' the third device, so the prefixed child lines below cannot clash between
                ' devices.
                Dim strDevicePanel As String = "pgAmpSupervision_" & i.ToString
                Dim strSwitchButton As String = "SwitchButton_" & i.ToString
                ' The panel is 316x43 at the current x,y. Every following line that starts with
                ' strDevicePanel & "*" belongs to this panel until the next top-level control
                ' line.
                sw.WriteLine("control=0x00000000 PANEL """ & strDevicePanel & """ 0x54000000 " & x & "," & y & ",316x43")
                sw.WriteLine(strDevicePanel & "*bitmap=.\Temp\Bitmaps\pgAmpSupervision1_bkgnd.bmp")
                sw.WriteLine(strDevicePanel & "*usebackgroundcolor=no")
                sw.WriteLine(strDevicePanel & "*backgroundcolor=0xcdcdcdcd")

                ' Child positions are not offset by x or y and stay within the 316x43 box, so they
                ' are placed inside the panel rather than on the page.
                sw.WriteLine(strDevicePanel & "*control=0x00000000 BEDIT ""Edit_1"" 0x54000080 3,9,100x25")
                sw.WriteLine(strDevicePanel & "*Edit_1*alignment=left")
                sw.WriteLine(strDevicePanel & "*Edit_1*adoptsize=100x25")
                sw.WriteLine(strDevicePanel & "*Edit_1*backgroundcolor=0x004a4a4a")
                sw.WriteLine(strDevicePanel & "*Edit_1*bitmap=")
                ' The caption repeats the loop counter, so the first device reads "Amp #1"
                ' whatever its device type is.
                sw.WriteLine(strDevicePanel & "*Edit_1*caption=Amp #" & i.ToString)
                sw.WriteLine(strDevicePanel & "*Edit_1*datatype=string")
                sw.WriteLine(strDevicePanel & "*Edit_1*fmt=")
                sw.WriteLine(strDevicePanel & "*Edit_1*font=Arial,14")
                sw.WriteLine(strDevicePanel & "*Edit_1*function= ")
                sw.WriteLine(strDevicePanel & "*Edit_1*interval=1000")
                sw.WriteLine(strDevicePanel & "*Edit_1*margin=5")
                sw.WriteLine(strDevicePanel & "*Edit_1*textcolor=0x00ffffff")
                ' Every child control gets the same %c connection value. Only the panel line
                ' further down names a concrete device.
                sw.WriteLine(strDevicePanel & "*Edit_1*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_1"" 0x54000000 115,21,20x20")
                sw.WriteLine(strDevicePanel & "*LED_1*bitmap=.\Temp\Controls\LED_red_green_o20.bmp")
                sw.WriteLine(strDevicePanel & "*LED_1*combine=or")
                sw.WriteLine(strDevicePanel & "*LED_1*function=Online")
                sw.WriteLine(strDevicePanel & "*LED_1*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_1*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_1*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_2"" 0x54000000 157,21,37x15")
                sw.WriteLine(strDevicePanel & "*LED_2*bitmap=.\Temp\Controls\LED_green_red_o20.bmp")
                sw.WriteLine(strDevicePanel & "*LED_2*combine=or")
                ' Unlike the single-function LEDs around it, this LED lists four comma-separated
                ' functions under combine=or.
                sw.WriteLine(strDevicePanel & "*LED_2*function=StandbyFlag,ProtectFlag,ChA.ProtectFlag,ChB.ProtectFlag")
                sw.WriteLine(strDevicePanel & "*LED_2*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_2*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_2*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_3"" 0x54000000 200,21,20x20")
                sw.WriteLine(strDevicePanel & "*LED_3*bitmap=.\Temp\Controls\LED_green_red_o20.bmp")
                sw.WriteLine(strDevicePanel & "*LED_3*combine=or")
                sw.WriteLine(strDevicePanel & "*LED_3*function=Temperature.Flag")
                sw.WriteLine(strDevicePanel & "*LED_3*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_3*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_3*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_4"" 0x54000000 242,21,20x20")
                sw.WriteLine(strDevicePanel & "*LED_4*bitmap=.\Temp\Controls\LED_green_red_o20.bmp")
                sw.WriteLine(strDevicePanel & "*LED_4*combine=or")
                sw.WriteLine(strDevicePanel & "*LED_4*function=ChA.LoadState")
                sw.WriteLine(strDevicePanel & "*LED_4*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_4*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_4*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_5"" 0x54000000 285,21,20x20")
                sw.WriteLine(strDevicePanel & "*LED_5*bitmap=.\Temp\Controls\LED_green_red_o20.bmp")
                sw.WriteLine(strDevicePanel & "*LED_5*combine=or")
                sw.WriteLine(strDevicePanel & "*LED_5*function=ChB.LoadState")
                sw.WriteLine(strDevicePanel & "*LED_5*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_5*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_5*connection=%c")

                ' Layer and connection for the panel are written after all of its children, using
                ' the layer value as it stands for this device.
                sw.WriteLine(strDevicePanel & "*layer=" & layer.ToString())
                ' The connection joins the device type and the loop counter. The third device of
                ' type RCM24 gives "RCM24_3", so the number is the position in the collection, not
                ' a count per type.
                sw.WriteLine(strDevicePanel & "*connection=" & g_RCMDeviceCollection(i - 1).devicetype & "_" & i.ToString)

                ' The Find button is a separate top-level control, not a panel child. It sits just
                ' right of the panel at x + 316, the panel width, and 14 down from its top, so it
                ' needs its own layer and connection lines.
                sw.WriteLine("control=0x00000000 BTRISTATEBUTTON """ & strSwitchButton & """ 0x44000000 " & x + 316 & "," & y + 14 & ",26x16")
                sw.WriteLine(strSwitchButton & "*bitmap=.\Temp\Controls\SWITCHBUTTON_yellow_26x16.bmp")
                sw.WriteLine(strSwitchButton & "*caption=Find")
                sw.WriteLine(strSwitchButton & "*confirm=")
                sw.WriteLine(strSwitchButton & "*confirmwhenpressed=")
                sw.WriteLine(strSwitchButton & "*confirmwhenreleased=")
                sw.WriteLine(strSwitchButton & "*font=ms sans serif,8")
                sw.WriteLine(strSwitchButton & "*function=find")
                sw.WriteLine(strSwitchButton & "*function1=")
                sw.WriteLine(strSwitchButton & "*interval=1000")
                sw.WriteLine(strSwitchButton & "*properties=0")
                sw.WriteLine(strSwitchButton & "*textcolor=")
                sw.WriteLine(strSwitchButton & "*textcolorwhenpressed=0x00000000")
                sw.WriteLine(strSwitchButton & "*textcolorwhenreleased=0x00ffffff")

                sw.WriteLine(strSwitchButton & "*layer=" & layer.ToString())
                ' The button uses the same connection string as its panel, which ties it to the
                ' same device.
                sw.WriteLine(strSwitchButton & "*connection=" & g_RCMDeviceCollection(i - 1).devicetype & "_" & i.ToString)

                'next device display increment
                y = y + 46

                'Start a new column, or a new layer, near the bottom of the working area.
                If y + 46 > CInt(Math.Floor(screenResolution.Height - SCREENHEIGHTMARGIN)) Then
                    ' The step of 46 is the panel height of 43 plus a small gap. When the next
                    ' panel would pass the usable height, the layout checks whether two 350-wide
                    ' columns still fit from x. For example, with x = 700 and a usable width of
                    ' 1200, 700 + 700 > 1200, so a new layer starts; with x = 0 it moves to the
                    ' next column at 350.
                    If x + 700 > (screenResolution.Width - SCREENWIDTHMARGIN) Then
                        layer = layer + 1
                        x = 0
                        ' A new column or layer restarts at y = 63, not at the y the caller passed
                        ' in, so only the first column uses the caller's starting height.
                        y = 63
                    Else
                        x = x + 350
                        y = 63
                    End If
                End If

                ' Stepped once per device, after that device's lines are written.
                ToolStripProgressBar1.Value = ToolStripProgressBar1.Value + 1
            Next
        Else 'Enhanced supervison display 
            ' The enhanced layout uses the same loop and naming, but has no top-level button: the
            ' ID button is a child of the panel.
            For i As Integer = 1 To g_RCMDeviceCollection.Count
                Dim strDevicePanel As String = "pgAmpSupervision_" & i.ToString

                ' The panel is 263x76, so the vertical step below is 80 and the column step is
                ' 280.
                sw.WriteLine("control=0x00000000 PANEL """ & strDevicePanel & """ 0x54000000 " & x & "," & y & ",263x76")
                sw.WriteLine(strDevicePanel & "*bitmap=.\Temp\Bitmaps\pgAmpSupervision2_bkgnd.bmp")
                sw.WriteLine(strDevicePanel & "*usebackgroundcolor=no")
                sw.WriteLine(strDevicePanel & "*backgroundcolor=0xcdcdcdcd")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 BEDIT ""Edit_1"" 0x54000080 11,6,93x29")
                sw.WriteLine(strDevicePanel & "*Edit_1*alignment=left")
                sw.WriteLine(strDevicePanel & "*Edit_1*adoptsize=93x29")
                sw.WriteLine(strDevicePanel & "*Edit_1*backgroundcolor=0x004a4a4a")
                sw.WriteLine(strDevicePanel & "*Edit_1*bitmap=")
                sw.WriteLine(strDevicePanel & "*Edit_1*caption=Amp #" & i.ToString)
                sw.WriteLine(strDevicePanel & "*Edit_1*datatype=string")
                sw.WriteLine(strDevicePanel & "*Edit_1*fmt=")
                sw.WriteLine(strDevicePanel & "*Edit_1*font=Arial,14")
                sw.WriteLine(strDevicePanel & "*Edit_1*function= ")
                sw.WriteLine(strDevicePanel & "*Edit_1*interval=1000")
                sw.WriteLine(strDevicePanel & "*Edit_1*margin=5")
                sw.WriteLine(strDevicePanel & "*Edit_1*textcolor=0x00ffffff")
                sw.WriteLine(strDevicePanel & "*Edit_1*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_1"" 0x54000000 111,21,37x15")
                sw.WriteLine(strDevicePanel & "*LED_1*bitmap=.\Temp\Controls\power.bmp")
                sw.WriteLine(strDevicePanel & "*LED_1*combine=or")
                sw.WriteLine(strDevicePanel & "*LED_1*function=StandbyFlag")
                sw.WriteLine(strDevicePanel & "*LED_1*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_1*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_1*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_2"" 0x54000000 151,21,37x15")
                sw.WriteLine(strDevicePanel & "*LED_2*bitmap=.\Temp\Controls\fault.bmp")
                sw.WriteLine(strDevicePanel & "*LED_2*combine=or")
                sw.WriteLine(strDevicePanel & "*LED_2*function=ProtectFlag")
                sw.WriteLine(strDevicePanel & "*LED_2*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_2*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_2*connection=%c")

                ' This control polls at 5000 instead of the 1000 used by the other children. Its
                ' function line depends on the device type.
                sw.WriteLine(strDevicePanel & "*control=0x00000000 FADING ""Fading_1"" 0x50000000 191,21,37x15")
                sw.WriteLine(strDevicePanel & "*Fading_1*bitmap=.\Temp\Controls\temperature.bmp")
                sw.WriteLine(strDevicePanel & "*Fading_1*properties=25,100")
                sw.WriteLine(strDevicePanel & "*Fading_1*interval=5000")
                ' Only a device type exactly equal to "RCM24" gets the single temperature
                ' function; every other type gets the two-channel pair.
                If g_RCMDeviceCollection(i - 1).devicetype = "RCM24" Then
                    sw.WriteLine(strDevicePanel & "*Fading_1*function=temperature")
                Else
                    sw.WriteLine(strDevicePanel & "*Fading_1*function=chaoutputtemperature,chboutputtemperature")
                End If
                sw.WriteLine(strDevicePanel & "*Fading_1*connection=%c")

                ' This is the only child written with extended style 0x00020000 instead of
                ' 0x00000000.
                sw.WriteLine(strDevicePanel & "*control=0x00020000 BSTATIC ""DisplayValue_1"" 0x54000080 234,21,31x15")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*backgroundcolor=0")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*textcolor=0x00ccff")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*datatype=string")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*alignment=center")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*caption=")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*font=ms sans serif,8")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*function=LoadPreset")
                sw.WriteLine(strDevicePanel & "*DisplayValue_1*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 LED ""LED_3"" 0x54000000 10,56,37x15")
                sw.WriteLine(strDevicePanel & "*LED_3*bitmap=.\Temp\Controls\online2.bmp")
                sw.WriteLine(strDevicePanel & "*LED_3*combine=or")
                sw.WriteLine(strDevicePanel & "*LED_3*function=Online")
                sw.WriteLine(strDevicePanel & "*LED_3*interval=1000")
                sw.WriteLine(strDevicePanel & "*LED_3*mode=0")
                sw.WriteLine(strDevicePanel & "*LED_3*connection=%c")

                ' The ID button can keep the fixed name SwitchButton_1 because the unique panel
                ' prefix already separates devices.
                sw.WriteLine(strDevicePanel & "*control=0x00000000 BTRISTATEBUTTON ""SwitchButton_1"" 0x44000000 50,56,16x15")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*bitmap=.\Temp\Controls\id.bmp")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*caption=ID")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*confirm=")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*confirmwhenpressed=")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*confirmwhenreleased=")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*font=ms sans serif,8")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*function=find")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*function1=")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*interval=1000")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*properties=0")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*textcolor=")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*textcolorwhenpressed=0x00000000")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*textcolorwhenreleased=0x00000000")
                sw.WriteLine(strDevicePanel & "*SwitchButton_1*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 BEDIT ""Edit_2"" 0x54000080 71,56,34x15")
                sw.WriteLine(strDevicePanel & "*Edit_2*alignment=center")
                sw.WriteLine(strDevicePanel & "*Edit_2*adoptsize=34x16")
                sw.WriteLine(strDevicePanel & "*Edit_2*backgroundcolor=0x004a4a4a")
                sw.WriteLine(strDevicePanel & "*Edit_2*bitmap=")
                sw.WriteLine(strDevicePanel & "*Edit_2*caption=")
                sw.WriteLine(strDevicePanel & "*Edit_2*datatype=string")
                sw.WriteLine(strDevicePanel & "*Edit_2*fmt=")
                sw.WriteLine(strDevicePanel & "*Edit_2*font=ms sans serif,8")
                sw.WriteLine(strDevicePanel & "*Edit_2*function=Address")
                sw.WriteLine(strDevicePanel & "*Edit_2*interval=1000")
                sw.WriteLine(strDevicePanel & "*Edit_2*margin=0")
                sw.WriteLine(strDevicePanel & "*Edit_2*textcolor=0x00ffffff")
                sw.WriteLine(strDevicePanel & "*Edit_2*connection=%c")

                ' The caption holds four colon-separated labels, and pts gives four matching
                ' sub-rectangles, one per label, in the same order.
                sw.WriteLine(strDevicePanel & "*control=0x00000000 BRADIOBUTTON ""RadioButton_1"" 0x5000000b 111,56,70x15")
                sw.WriteLine(strDevicePanel & "*RadioButton_1*bitmap=.\Temp\Controls\monitor.bmp")
                sw.WriteLine(strDevicePanel & "*RadioButton_1*caption=A:B:A:B")
                sw.WriteLine(strDevicePanel & "*RadioButton_1*pts=0,0,16x15:18,0,16x15:37,0,16x15:55,0,16x15")
                sw.WriteLine(strDevicePanel & "*RadioButton_1*font=ms sans serif,8")
                sw.WriteLine(strDevicePanel & "*RadioButton_1*function=Monitor.Selection")
                sw.WriteLine(strDevicePanel & "*RadioButton_1*connection=%c")

                ' Both load-state image lists share one bitmap with count=3 and properties 0,1,2.
                ' They differ only in position and in polling ChA or ChB.
                sw.WriteLine(strDevicePanel & "*control=0x00000000 BIMAGELIST ""ImageList_1"" 0x50000000 188,56,37x15")
                sw.WriteLine(strDevicePanel & "*ImageList_1*bitmap=.\Temp\Controls\loadstate.bmp")
                sw.WriteLine(strDevicePanel & "*ImageList_1*count=3")
                sw.WriteLine(strDevicePanel & "*ImageList_1*properties=0,1,2")
                sw.WriteLine(strDevicePanel & "*ImageList_1*function=ChA.LoadState")
                sw.WriteLine(strDevicePanel & "*ImageList_1*interval=1000")
                sw.WriteLine(strDevicePanel & "*ImageList_1*connection=%c")

                sw.WriteLine(strDevicePanel & "*control=0x00000000 BIMAGELIST ""ImageList_2"" 0x50000000 228,56,37x15")
                sw.WriteLine(strDevicePanel & "*ImageList_2*bitmap=.\Temp\Controls\loadstate.bmp")
                sw.WriteLine(strDevicePanel & "*ImageList_2*count=3")
                sw.WriteLine(strDevicePanel & "*ImageList_2*properties=0,1,2")
                sw.WriteLine(strDevicePanel & "*ImageList_2*function=ChB.LoadState")
                sw.WriteLine(strDevicePanel & "*ImageList_2*interval=1000")
                sw.WriteLine(strDevicePanel & "*ImageList_2*connection=%c")

                ' As in the basic layout, the panel's layer and device connection follow all of
                ' its children.
                sw.WriteLine(strDevicePanel & "*layer=" & layer.ToString())
                ' This uses the same device type and counter form as the basic layout, for example
                ' "RCM24_1" for the first device.
                sw.WriteLine(strDevicePanel & "*connection=" & g_RCMDeviceCollection(i - 1).devicetype & "_" & i.ToString)

                'next device display increment
                y = y + 80

                'Start a new column, or a new layer, near the bottom of the working area.
                If y + 80 > CInt(Math.Floor(screenResolution.Height - SCREENHEIGHTMARGIN)) Then
                    ' Two 280-wide columns must fit from the current x for the layout to move
                    ' right. For example, x = 840 with a usable width of 1200 gives 840 + 560 >
                    ' 1200, so a new layer starts.
                    If x + 560 > (screenResolution.Width - SCREENWIDTHMARGIN) Then
                        layer = layer + 1
                        x = 0
                        ' As in the basic layout, each new layer restarts at x = 0 and y = 63.
                        y = 63
                    Else
                        x = x + 280
                        y = 63
                    End If
                End If

                ' Stepped once per device here too, so both layouts advance the bar by the
                ' collection count.
                ToolStripProgressBar1.Value = ToolStripProgressBar1.Value + 1
            Next
        End If
    End Sub
End Class

' Writes the control-panel section of a generated project text file: a row of up to three panels,
' each made of a PANEL header line followed by property lines and nested control definitions.
' WriteControls reads the form's checkboxes and radio button to choose which panels appear. It
' places them left to right from the given x and y, adding each written panel's width to x, and
' gives every panel the same layer range. The caller supplies an open StreamWriter and decides
' where this block lands in the file; nothing here opens, flushes or closes it. Names, child
' positions, bitmaps, captions and bound function names are literal strings, so calls differ only
' by position, layer numbers, the CAN connection value and the checked options.
Option Strict Off
Option Explicit On

Imports System.IO
Imports DataClasses.DataDefinitions

Partial Public Class Form1
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Appends panel definitions to sw in a fixed order: the CAN or power/mute panel, then the
    ''' memory panel, then the supervision panel, each only when its checkbox is ticked; with none
    ''' ticked nothing is written. x and y are the top-left of the first panel. x is ByVal, so the
    ''' advances made here stay local and the caller's value is unchanged. layer and
    ''' numControlLayers give the inclusive range written on each panel, for example layer 3 with
    ''' numControlLayers 2 gives "3-4". supervisionLayer is written only into the optional
    ''' supervision button. If a WriteLine throws, the exception propagates and the lines already
    ''' written stay in the stream.
    ''' </summary>
    Private Sub WriteControls(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer, ByVal supervisionLayer As Integer, ByVal numControlLayers As Integer)
        ' Each name is assigned once and then used both as the quoted name in its panel's header
        ' and as the prefix of every property line for that panel, so one assignment keeps them in
        ' step.
        Dim canInterface As String
        Dim powerMute As String
        Dim memoryPanel As String
        Dim supervisionPanel As String

        ' The first slot holds one of two panels, both 166x105. When rdoCANPanel is checked it
        ' holds the CAN interface panel, otherwise the power/mute panel. rdoCANPanel is read only
        ' when chkCANorMutePanel is ticked.
        If chkCANorMutePanel.Checked Then
            If rdoCANPanel.Checked Then
                canInterface = "pgCANInterface"
                ' The header is an unprefixed control= entry: the quoted panel name, then x and y
                ' joined by a comma, then the fixed size. With x 10 and y 20 it ends "0x54000000
                ' 10,20,166x105". The lines that follow use "Panel*property" for the panel itself,
                ' "Panel*control=" for a nested control, and "Panel*Child*property" for that
                ' child's settings.
                sw.WriteLine("control=0x00000000 PANEL """ & canInterface & """ 0x54000000 " & x & "," & y & ",166x105")
                ' Bitmap and control image paths are written as relative paths under .\Temp and
                ' are not checked for existence here.
                sw.WriteLine(canInterface & "*bitmap=.\Temp\Bitmaps\pgCANInterface_bkgnd.bmp")
                sw.WriteLine(canInterface & "*usebackgroundcolor=no")
                sw.WriteLine(canInterface & "*backgroundcolor=0xcdcdcdcd")
                ' Child positions such as 67,70 are constants that do not use x or y, so moving a
                ' panel changes only its header line. The combo box starts at 67 and is 90 wide,
                ' ending at 157 inside the 166-wide panel.
                sw.WriteLine(canInterface & "*control=0x00000000 BCOMBOBOX ""ComboBox_1"" 0x50000202 67,70,90x21")
                sw.WriteLine(canInterface & "*ComboBox_1*caption=125 KBit/s")
                sw.WriteLine(canInterface & "*ComboBox_1*datatype=string")
                ' Entries are separated by commas, so a rate such as 62.5 must use a dot. The
                ' caption on the line above is written separately from this list.
                sw.WriteLine(canInterface & "*ComboBox_1*entries=10 kBit/s,20 kBit/s,62.5 kBit/s,125 kBit/s,250 kBit/s,500 kBit/s")
                sw.WriteLine(canInterface & "*ComboBox_1*interval=1000")
                sw.WriteLine(canInterface & "*ComboBox_1*function=baudrate")
                sw.WriteLine(canInterface & "*ComboBox_1*properties=3")
                sw.WriteLine(canInterface & "*ComboBox_1*connection=%c")
                ' The CAN push button sits at 13,74 with size 26x16. Like every child control in
                ' this method, it gives %c as its connection, while the panel's own connection
                ' line at the end names a concrete value.
                sw.WriteLine(canInterface & "*control=0x00000000 BBUTTON ""PushButton_1"" 0x54000000 13,74,26x16")
                sw.WriteLine(canInterface & "*PushButton_1*bitmap=.\Temp\Controls\PUSHBUTTON_green_26x16.bmp")
                sw.WriteLine(canInterface & "*PushButton_1*caption=CAN")
                sw.WriteLine(canInterface & "*PushButton_1*captureaccel=1")
                sw.WriteLine(canInterface & "*PushButton_1*captureperiod=100")
                sw.WriteLine(canInterface & "*PushButton_1*confirm=")
                sw.WriteLine(canInterface & "*PushButton_1*click=*lbuttondblclk=%c")
                sw.WriteLine(canInterface & "*PushButton_1*dialogentries=")
                sw.WriteLine(canInterface & "*PushButton_1*font=ms sans serif,8")
                sw.WriteLine(canInterface & "*PushButton_1*function= ")
                sw.WriteLine(canInterface & "*PushButton_1*interval=1000")
                sw.WriteLine(canInterface & "*PushButton_1*mode=absolute")
                sw.WriteLine(canInterface & "*PushButton_1*properties=0")
                sw.WriteLine(canInterface & "*PushButton_1*textcolor=")
                sw.WriteLine(canInterface & "*PushButton_1*textcolorwhenpressed=0x00000000")
                sw.WriteLine(canInterface & "*PushButton_1*textcolorwhenunpressed=0x00ffffff")
                sw.WriteLine(canInterface & "*PushButton_1*connection=%c")
                ' DisplayValue_1 is bound to the function state and uses interval 250, a quarter
                ' of the 1000 written for the panel's other controls.
                sw.WriteLine(canInterface & "*control=0x00000000 BSTATIC ""DisplayValue_1"" 0x54000000 67,42,90x18")
                sw.WriteLine(canInterface & "*DisplayValue_1*alignment=center")
                sw.WriteLine(canInterface & "*DisplayValue_1*adoptsize=90x18")
                sw.WriteLine(canInterface & "*DisplayValue_1*backgroundcolor=0x00000000")
                sw.WriteLine(canInterface & "*DisplayValue_1*bitmap=")
                sw.WriteLine(canInterface & "*DisplayValue_1*caption=")
                sw.WriteLine(canInterface & "*DisplayValue_1*datatype=string")
                sw.WriteLine(canInterface & "*DisplayValue_1*fmt=%s")
                sw.WriteLine(canInterface & "*DisplayValue_1*font=MS Sans Serif,8")
                sw.WriteLine(canInterface & "*DisplayValue_1*function=state")
                sw.WriteLine(canInterface & "*DisplayValue_1*interval=250")
                sw.WriteLine(canInterface & "*DisplayValue_1*properties=")
                sw.WriteLine(canInterface & "*DisplayValue_1*textcolor=0x0000ccff")
                sw.WriteLine(canInterface & "*DisplayValue_1*connection=%c")
                ' The layer range runs inclusively from layer to layer + numControlLayers - 1.
                ' Every panel writes this same expression, so all panels in the row share it. A
                ' numControlLayers of 1 gives a single-layer range such as "3-3".
                sw.WriteLine(canInterface & "*layer=" & layer.ToString & "-" & (layer + numControlLayers - 1).ToString)
                ' Only the CAN panel takes its connection from GlobalVariables.g_peakcan_1; the
                ' power/mute, memory and supervision panels all write GROUP_1.
                sw.WriteLine(canInterface & "*connection=" & GlobalVariables.g_peakcan_1)
            Else
                powerMute = "pgSystemPowerMute"
                ' This panel has the same 166x105 size and the same x,y rule as the CAN panel, so
                ' x advances by the same amount whichever branch runs. Its header writes
                ' 0x56000000 where the other panels write 0x54000000.
                sw.WriteLine("control=0x00000000 PANEL """ & powerMute & """ 0x56000000 " & x & "," & y & ",166x105")
                sw.WriteLine(powerMute & "*bitmap=.\Temp\Bitmaps\pgSystemPowerMute_bkgnd.bmp")
                sw.WriteLine(powerMute & "*usebackgroundcolor=no")
                sw.WriteLine(powerMute & "*backgroundcolor=0xcdcdcdcd")
                ' The POWER switch sits at 29,29 at 55x16, and the larger mute switch sits below
                ' it at 29,62. LED_1 at 125,32 is bound to PowerFlag.
                sw.WriteLine(powerMute & "*control=0x00000000 BTRISTATEBUTTON ""SwitchButton_1"" 0x54000000 29,29,55x16")
                sw.WriteLine(powerMute & "*SwitchButton_1*bitmap=.\Temp\Controls\SWITCHBUTTON_yellow_55x16.bmp")
                sw.WriteLine(powerMute & "*SwitchButton_1*caption=POWER")
                sw.WriteLine(powerMute & "*SwitchButton_1*confirm=")
                sw.WriteLine(powerMute & "*SwitchButton_1*confirmwhenpressed=")
                ' The power switch puts its confirmation text only on the released line, while the
                ' mute switch below puts its text only on the pressed line. The remaining confirm
                ' keys of both switches are left empty.
                sw.WriteLine(powerMute & "*SwitchButton_1*confirmwhenreleased=Switch off complete system. Are you sure?")
                sw.WriteLine(powerMute & "*SwitchButton_1*font=ms sans serif,8")
                sw.WriteLine(powerMute & "*SwitchButton_1*function=Power")
                sw.WriteLine(powerMute & "*SwitchButton_1*function1=")
                sw.WriteLine(powerMute & "*SwitchButton_1*interval=1000")
                sw.WriteLine(powerMute & "*SwitchButton_1*properties=0")
                sw.WriteLine(powerMute & "*SwitchButton_1*textcolor=")
                sw.WriteLine(powerMute & "*SwitchButton_1*textcolorwhenpressed=0x00000000")
                sw.WriteLine(powerMute & "*SwitchButton_1*textcolorwhenreleased=0x00ffffff")
                sw.WriteLine(powerMute & "*SwitchButton_1*connection=%c")
                sw.WriteLine(powerMute & "*control=0x00000000 BTRISTATEBUTTON ""SwitchButton_2"" 0x54000000 29,62,110x30")
                sw.WriteLine(powerMute & "*SwitchButton_2*bitmap=.\Temp\Controls\SWITCHBUTTON_red_110x30.bmp")
                ' The caption holds two comma-separated texts, and the function line lists
                ' ChA.Mute and ChB.Mute, so one switch is bound to both channels.
                sw.WriteLine(powerMute & "*SwitchButton_2*caption=SYSTEM MUTE,MUTED")
                sw.WriteLine(powerMute & "*SwitchButton_2*confirm=")
                sw.WriteLine(powerMute & "*SwitchButton_2*confirmwhenpressed=Mute complete system. Are you sure?")
                sw.WriteLine(powerMute & "*SwitchButton_2*confirmwhenreleased=")
                sw.WriteLine(powerMute & "*SwitchButton_2*font=MS Sans Serif,10")
                sw.WriteLine(powerMute & "*SwitchButton_2*function=ChA.Mute,ChB.Mute")
                sw.WriteLine(powerMute & "*SwitchButton_2*function1=")
                sw.WriteLine(powerMute & "*SwitchButton_2*interval=1000")
                sw.WriteLine(powerMute & "*SwitchButton_2*properties=0")
                sw.WriteLine(powerMute & "*SwitchButton_2*textcolor=")
                sw.WriteLine(powerMute & "*SwitchButton_2*textcolorwhenpressed=0x00000000")
                sw.WriteLine(powerMute & "*SwitchButton_2*textcolorwhenreleased=0x00ffffff")
                sw.WriteLine(powerMute & "*SwitchButton_2*connection=%c")
                sw.WriteLine(powerMute & "*control=0x00000010 LED ""LED_1"" 0x54000000 125,32,11x11")
                sw.WriteLine(powerMute & "*LED_1*bitmap=.\Temp\Controls\LED_black_green_o11.bmp")
                ' combine=and is written here alongside a single function name; the supervision
                ' LEDs write combine=or alongside lists of names.
                sw.WriteLine(powerMute & "*LED_1*combine=and")
                sw.WriteLine(powerMute & "*LED_1*flash=0")
                sw.WriteLine(powerMute & "*LED_1*function=PowerFlag")
                sw.WriteLine(powerMute & "*LED_1*interval=1000")
                sw.WriteLine(powerMute & "*LED_1*invert=0")
                sw.WriteLine(powerMute & "*LED_1*connection=%c")
                sw.WriteLine(powerMute & "*layer=" & layer.ToString & "-" & (layer + numControlLayers - 1).ToString)
                sw.WriteLine(powerMute & "*connection=GROUP_1")
            End If

            ' This sits after either branch because both panels are 166 wide. Starting from x 10,
            ' the next panel's header gets 176. The addition is inside the outer If, so an
            ' unticked slot takes no space.
            x += 166
        End If

        ' The memory panel is 468x105 and holds two edit fields plus two rows of six preset
        ' buttons.
        If chkMemoryPanel.Checked Then
            memoryPanel = "pgRCM26MemoryPanel"
            ' The header uses the x left by the first slot, so this panel sits at the original x
            ' when the first slot is unticked.
            sw.WriteLine("control=0x00000000 PANEL """ & memoryPanel & """ 0x54000000 " & x & "," & y & ",468x105")
            sw.WriteLine(memoryPanel & "*bitmap=.\Temp\Bitmaps\pgRCM26MemoryPanel_bkgnd.bmp")
            sw.WriteLine(memoryPanel & "*usebackgroundcolor=no")
            sw.WriteLine(memoryPanel & "*backgroundcolor=0xcdcdcdcd")
            ' Edit_1 at 203,25 is 40x19 and is bound to LoadPreset. Its caption U01 uses the same
            ' preset code format that the buttons below send.
            sw.WriteLine(memoryPanel & "*control=0x00000010 BEDIT ""Edit_1"" 0x54000080 203,25,40x19")
            sw.WriteLine(memoryPanel & "*Edit_1*alignment=center")
            sw.WriteLine(memoryPanel & "*Edit_1*adoptsize=40x19")
            sw.WriteLine(memoryPanel & "*Edit_1*backgroundcolor=0x00000000")
            sw.WriteLine(memoryPanel & "*Edit_1*bitmap=")
            sw.WriteLine(memoryPanel & "*Edit_1*caption=U01")
            sw.WriteLine(memoryPanel & "*Edit_1*datatype=string")
            sw.WriteLine(memoryPanel & "*Edit_1*fmt=")
            sw.WriteLine(memoryPanel & "*Edit_1*font=arial,13,bold")
            sw.WriteLine(memoryPanel & "*Edit_1*function=LoadPreset")
            sw.WriteLine(memoryPanel & "*Edit_1*interval=1000")
            sw.WriteLine(memoryPanel & "*Edit_1*margin=5")
            sw.WriteLine(memoryPanel & "*Edit_1*textcolor=0x0000ccff")
            sw.WriteLine(memoryPanel & "*Edit_1*connection=%c")
            ' Edit_2 is bound to PresetTitle with the caption Untitled. It starts at 203 and is
            ' 253 wide, so it ends at 456 inside the 468-wide panel.
            sw.WriteLine(memoryPanel & "*control=0x00000010 BEDIT ""Edit_2"" 0x54000080 203,65,253x19")
            sw.WriteLine(memoryPanel & "*Edit_2*alignment=left")
            sw.WriteLine(memoryPanel & "*Edit_2*adoptsize=253x19")
            sw.WriteLine(memoryPanel & "*Edit_2*backgroundcolor=0x00000000")
            sw.WriteLine(memoryPanel & "*Edit_2*bitmap=")
            sw.WriteLine(memoryPanel & "*Edit_2*caption=Untitled")
            sw.WriteLine(memoryPanel & "*Edit_2*datatype=string")
            sw.WriteLine(memoryPanel & "*Edit_2*fmt=")
            sw.WriteLine(memoryPanel & "*Edit_2*font=arial,13")
            sw.WriteLine(memoryPanel & "*Edit_2*function=PresetTitle")
            sw.WriteLine(memoryPanel & "*Edit_2*interval=1000")
            sw.WriteLine(memoryPanel & "*Edit_2*margin=4")
            sw.WriteLine(memoryPanel & "*Edit_2*textcolor=0x0000ccff")
            sw.WriteLine(memoryPanel & "*Edit_2*connection=%c")
            ' Top row, green: PushButton_1 to PushButton_6 sit at x 9, 39, 69, 99, 129 and 159,
            ' spaced 30 apart, all at y 25 and 20x20. The last ends at 179, before the edit fields
            ' at 203.
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_1"" 0x54000000 9,25,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_1*bitmap=.\Temp\Controls\PUSHBUTTON_green_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_1*caption=01")
            sw.WriteLine(memoryPanel & "*PushButton_1*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_1*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_1*confirm=Change Existing Program. Are you sure?")
            ' Each top-row button's click loads one preset, in order, so PushButton_n loads U0n.
            ' Each writes the confirmation "Change Existing Program. Are you sure?".
            sw.WriteLine(memoryPanel & "*PushButton_1*click=*LoadPreset=U01")
            sw.WriteLine(memoryPanel & "*PushButton_1*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_1*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_1*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_1*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_1*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_1*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_1*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_1*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_1*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_1*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_2"" 0x54000000 39,25,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_2*bitmap=.\Temp\Controls\PUSHBUTTON_green_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_2*caption=02")
            sw.WriteLine(memoryPanel & "*PushButton_2*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_2*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_2*confirm=Change Existing Program. Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_2*click=*LoadPreset=U02")
            sw.WriteLine(memoryPanel & "*PushButton_2*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_2*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_2*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_2*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_2*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_2*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_2*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_2*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_2*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_2*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_3"" 0x54000000 69,25,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_3*bitmap=.\Temp\Controls\PUSHBUTTON_green_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_3*caption=03")
            sw.WriteLine(memoryPanel & "*PushButton_3*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_3*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_3*confirm=Change Existing Program. Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_3*click=*LoadPreset=U03")
            sw.WriteLine(memoryPanel & "*PushButton_3*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_3*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_3*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_3*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_3*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_3*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_3*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_3*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_3*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_3*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_4"" 0x54000000 99,25,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_4*bitmap=.\Temp\Controls\PUSHBUTTON_green_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_4*caption=04")
            sw.WriteLine(memoryPanel & "*PushButton_4*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_4*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_4*confirm=Change Existing Program. Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_4*click=*LoadPreset=U04")
            sw.WriteLine(memoryPanel & "*PushButton_4*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_4*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_4*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_4*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_4*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_4*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_4*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_4*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_4*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_4*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_5"" 0x54000000 129,25,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_5*bitmap=.\Temp\Controls\PUSHBUTTON_green_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_5*caption=05")
            sw.WriteLine(memoryPanel & "*PushButton_5*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_5*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_5*confirm=Change Existing Program. Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_5*click=*LoadPreset=U05")
            sw.WriteLine(memoryPanel & "*PushButton_5*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_5*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_5*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_5*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_5*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_5*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_5*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_5*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_5*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_5*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_6"" 0x54000000 159,25,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_6*bitmap=.\Temp\Controls\PUSHBUTTON_green_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_6*caption=06")
            sw.WriteLine(memoryPanel & "*PushButton_6*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_6*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_6*confirm=Change Existing Program. Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_6*click=*LoadPreset=U06")
            sw.WriteLine(memoryPanel & "*PushButton_6*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_6*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_6*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_6*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_6*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_6*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_6*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_6*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_6*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_6*connection=%c")
            ' Bottom row, red: PushButton_7 to PushButton_12 repeat the top row's columns at y 65
            ' with captions 01 to 06, but their clicks send SavePreset. PushButton_n saves
            ' U0(n-6); for example, PushButton_10 saves U04. A seventh column at x 189 would end
            ' at 209 and overlap the edit fields starting at 203.
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_7"" 0x54000000 9,65,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_7*bitmap=.\Temp\Controls\PUSHBUTTON_red_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_7*caption=01")
            sw.WriteLine(memoryPanel & "*PushButton_7*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_7*captureperiod=100")
            ' The save buttons carry their own confirmation text, "Overwrite Memory! Are you
            ' sure?", distinct from the load row's text.
            sw.WriteLine(memoryPanel & "*PushButton_7*confirm=Overwrite Memory! Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_7*click=*SavePreset=U01")
            sw.WriteLine(memoryPanel & "*PushButton_7*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_7*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_7*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_7*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_7*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_7*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_7*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_7*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_7*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_7*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_8"" 0x54000000 39,65,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_8*bitmap=.\Temp\Controls\PUSHBUTTON_red_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_8*caption=02")
            sw.WriteLine(memoryPanel & "*PushButton_8*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_8*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_8*confirm=Overwrite Memory! Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_8*click=*SavePreset=U02")
            sw.WriteLine(memoryPanel & "*PushButton_8*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_8*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_8*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_8*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_8*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_8*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_8*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_8*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_8*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_8*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_9"" 0x54000000 69,65,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_9*bitmap=.\Temp\Controls\PUSHBUTTON_red_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_9*caption=03")
            sw.WriteLine(memoryPanel & "*PushButton_9*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_9*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_9*confirm=Overwrite Memory! Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_9*click=*SavePreset=U03")
            sw.WriteLine(memoryPanel & "*PushButton_9*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_9*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_9*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_9*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_9*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_9*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_9*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_9*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_9*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_9*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_10"" 0x54000000 99,65,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_10*bitmap=.\Temp\Controls\PUSHBUTTON_red_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_10*caption=04")
            sw.WriteLine(memoryPanel & "*PushButton_10*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_10*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_10*confirm=Overwrite Memory! Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_10*click=*SavePreset=U04")
            sw.WriteLine(memoryPanel & "*PushButton_10*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_10*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_10*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_10*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_10*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_10*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_10*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_10*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_10*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_10*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_11"" 0x54000000 129,65,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_11*bitmap=.\Temp\Controls\PUSHBUTTON_red_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_11*caption=05")
            sw.WriteLine(memoryPanel & "*PushButton_11*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_11*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_11*confirm=Overwrite Memory! Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_11*click=*SavePreset=U05")
            sw.WriteLine(memoryPanel & "*PushButton_11*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_11*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_11*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_11*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_11*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_11*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_11*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_11*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_11*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_11*connection=%c")
            sw.WriteLine(memoryPanel & "*control=0x00000000 BBUTTON ""PushButton_12"" 0x54000000 159,65,20x20")
            sw.WriteLine(memoryPanel & "*PushButton_12*bitmap=.\Temp\Controls\PUSHBUTTON_red_20x20.bmp")
            sw.WriteLine(memoryPanel & "*PushButton_12*caption=06")
            sw.WriteLine(memoryPanel & "*PushButton_12*captureaccel=1")
            sw.WriteLine(memoryPanel & "*PushButton_12*captureperiod=100")
            sw.WriteLine(memoryPanel & "*PushButton_12*confirm=Overwrite Memory! Are you sure?")
            sw.WriteLine(memoryPanel & "*PushButton_12*click=*SavePreset=U06")
            sw.WriteLine(memoryPanel & "*PushButton_12*dialogentries=")
            sw.WriteLine(memoryPanel & "*PushButton_12*font=Arial,10")
            sw.WriteLine(memoryPanel & "*PushButton_12*function= ")
            sw.WriteLine(memoryPanel & "*PushButton_12*interval=1000")
            sw.WriteLine(memoryPanel & "*PushButton_12*mode=absolute")
            sw.WriteLine(memoryPanel & "*PushButton_12*properties=0")
            sw.WriteLine(memoryPanel & "*PushButton_12*textcolor=")
            sw.WriteLine(memoryPanel & "*PushButton_12*textcolorwhenpressed=0x00000000")
            sw.WriteLine(memoryPanel & "*PushButton_12*textcolorwhenunpressed=0x00ffffff")
            sw.WriteLine(memoryPanel & "*PushButton_12*connection=%c")
            ' The memory panel writes the same layer range and GROUP_1 connection as the
            ' power/mute panel.
            sw.WriteLine(memoryPanel & "*layer=" & layer.ToString & "-" & (layer + numControlLayers - 1).ToString)
            sw.WriteLine(memoryPanel & "*connection=GROUP_1")

            ' x now points past the memory panel. With the CAN slot ticked and a start of 10, x
            ' goes from 176 to 644, where the supervision panel is placed.
            x += 468
        End If

        ' The supervision panel is written last, so x is not advanced after it. Its two LEDs are
        ' always written; the layer button depends on chkIncludeSupervisionLayer.
        If chkSupervisionPanel.Checked Then
            supervisionPanel = "pgSystemSupervision"
            ' This header is also 166x105, so with all three panels ticked the row spans 166 + 468
            ' + 166 = 800 from the starting x.
            sw.WriteLine("control=0x00000000 PANEL """ & supervisionPanel & """ 0x54000000 " & x & "," & y & ",166x105")
            sw.WriteLine(supervisionPanel & "*bitmap=.\Temp\Bitmaps\pgSystemSupervision_bkgnd.bmp")
            sw.WriteLine(supervisionPanel & "*usebackgroundcolor=no")
            sw.WriteLine(supervisionPanel & "*backgroundcolor=0xcdcdcdcd")
            ' LED_1 lists five flags under combine=or: StandbyFlag, ProtectFlag, both channels'
            ' ProtectFlag and Temperature.Flag.
            sw.WriteLine(supervisionPanel & "*control=0x00000010 LED ""LED_1"" 0x54000000 33,36,20x20")
            sw.WriteLine(supervisionPanel & "*LED_1*bitmap=.\Temp\Controls\LED_green_red_o20.bmp")
            sw.WriteLine(supervisionPanel & "*LED_1*combine=or")
            sw.WriteLine(supervisionPanel & "*LED_1*function=StandbyFlag,ProtectFlag,ChA.ProtectFlag,ChB.ProtectFlag,Temperature.Flag")
            sw.WriteLine(supervisionPanel & "*LED_1*interval=1000")
            sw.WriteLine(supervisionPanel & "*LED_1*mode=0")
            sw.WriteLine(supervisionPanel & "*LED_1*connection=%c")
            ' LED_2 covers the LoadState of both channels, also with combine=or. Its control line
            ' writes 0x00000000 where LED_1 writes 0x00000010.
            sw.WriteLine(supervisionPanel & "*control=0x00000000 LED ""LED_2"" 0x54000000 110,36,20x20")
            sw.WriteLine(supervisionPanel & "*LED_2*bitmap=.\Temp\Controls\LED_green_red_o20.bmp")
            sw.WriteLine(supervisionPanel & "*LED_2*combine=or")
            sw.WriteLine(supervisionPanel & "*LED_2*function=ChA.LoadState,ChB.LoadState")
            sw.WriteLine(supervisionPanel & "*LED_2*interval=1000")
            sw.WriteLine(supervisionPanel & "*LED_2*mode=0")
            sw.WriteLine(supervisionPanel & "*LED_2*connection=%c")

            ' Only this block uses supervisionLayer. With the box unchecked, that argument is
            ' ignored and the panel holds just the two LEDs.
            If chkIncludeSupervisionLayer.Checked Then
                sw.WriteLine(supervisionPanel & "*control=0x00000000 BBUTTON ""PushButton_1"" 0x54000000 28,62,110x30")
                sw.WriteLine(supervisionPanel & "*PushButton_1*bitmap=.\Temp\Controls\PUSHBUTTON_red_110x30.bmp")
                sw.WriteLine(supervisionPanel & "*PushButton_1*caption=Supervision Layer")
                sw.WriteLine(supervisionPanel & "*PushButton_1*captureaccel=1")
                sw.WriteLine(supervisionPanel & "*PushButton_1*captureperiod=100")
                sw.WriteLine(supervisionPanel & "*PushButton_1*confirm=")
                ' The click value is changelayer= followed by the number as given. For example, a
                ' supervisionLayer of 7 writes "changelayer=7".
                sw.WriteLine(supervisionPanel & "*PushButton_1*click=changelayer=" & supervisionLayer.ToString)
                sw.WriteLine(supervisionPanel & "*PushButton_1*dialogentries=")
                sw.WriteLine(supervisionPanel & "*PushButton_1*font=ms sans serif,8")
                sw.WriteLine(supervisionPanel & "*PushButton_1*function=")
                sw.WriteLine(supervisionPanel & "*PushButton_1*interval=1000")
                sw.WriteLine(supervisionPanel & "*PushButton_1*mode=absolute")
                sw.WriteLine(supervisionPanel & "*PushButton_1*properties=0")
                sw.WriteLine(supervisionPanel & "*PushButton_1*textcolor=")
                sw.WriteLine(supervisionPanel & "*PushButton_1*textcolorwhenpressed=0x00000000")
                sw.WriteLine(supervisionPanel & "*PushButton_1*textcolorwhenunpressed=0x00ffffff")
                sw.WriteLine(supervisionPanel & "*PushButton_1*connection=%c")
            End If

            ' The layer and connection lines close the panel's block. They come after the optional
            ' button, so the block ends the same way whether or not the button was written.
            sw.WriteLine(supervisionPanel & "*layer=" & layer.ToString & "-" & (layer + numControlLayers - 1).ToString)
            sw.WriteLine(supervisionPanel & "*connection=GROUP_1")
        End If
    End Sub

End Class

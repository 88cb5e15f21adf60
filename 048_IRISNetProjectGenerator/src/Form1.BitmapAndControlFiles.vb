' Copies image resources embedded in the program into a folder as .bmp files: WriteBitmaps writes
' the page and panel backgrounds, and WriteControls writes the button, fader, LED and indicator
' images. Both methods turn the given folder into an absolute path first, then save one resource
' after another in a fixed order, naming each file after its resource. They share no state and can
' be called in either order, into the same folder or different ones. If any save fails, the files
' written before it stay on disk, the rest are skipped, and the exception is logged and rethrown
' to the caller.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Write Bitmaps "
    ''' <summary>
    ''' Writes each embedded background image into folderPath as a bitmap file named after its
    ''' resource. folderPath must already exist and should have no trailing separator, because every
    ''' name below adds its own separator.
    ''' </summary>
    Private Sub WriteBitmaps(ByVal folderPath As String)
        ' Image.Save writes through GDI+, which takes "/" but no "\" as separator off Windows.
        folderPath = IO.Path.GetFullPath(folderPath)
        ' The saves run one after another with no rollback, so an error on any line leaves the
        ' folder with only the files saved before it.
        Try
            ' For example, if the current directory is /home/u and folderPath is "out",
            ' GetFullPath gives "/home/u/out" and this line saves
            ' "/home/u/out/view_greybkgnd.bmp".
            My.Resources.view_greybkgnd.Save(folderPath & "/view_greybkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

            ' Page backgrounds, one per pgXxx page. Each file name copies its resource name
            ' exactly, so a renamed resource changes the file name written.
            My.Resources.pgLevelMute_bkgnd.Save(folderPath & "/pgLevelMute_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgAmpSupervision1_bkgnd.Save(folderPath & "/pgAmpSupervision1_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgAmpSupervision2_bkgnd.Save(folderPath & "/pgAmpSupervision2_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgSystemPowerMute_bkgnd.Save(folderPath & "/pgSystemPowerMute_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgCANInterface_bkgnd.Save(folderPath & "/pgCANInterface_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgRCM24MemoryPanel_bkgnd.Save(folderPath & "/pgRCM24MemoryPanel_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgRCM26MemoryPanel_bkgnd.Save(folderPath & "/pgRCM26MemoryPanel_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgSystemSupervision_bkgnd.Save(folderPath & "/pgSystemSupervision_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgMasterLevel_bkgnd.Save(folderPath & "/pgMasterLevel_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

            ' The master EQ, delay and gain-trim pages get their backgrounds from the same folder
            ' as the pages above.
            My.Resources.pgMasterEQ_bkgnd.Save(folderPath & "/pgMasterEQ_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgMasterDelay_bkgnd.Save(folderPath & "/pgMasterDelay_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgMasterGainTrim_bkgnd.Save(folderPath & "/pgMasterGainTrim_bkgnd.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

            ' The panel sizes in these names are part of the file name as written, so two sizes
            ' give two separate files rather than one shared file.
            My.Resources.pgPanelGrey_40x222.Save(folderPath & "/pgPanelGrey_40x222.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.pgPanelGrey_67x222.Save(folderPath & "/pgPanelGrey_67x222.bmp", System.Drawing.Imaging.ImageFormat.Bmp)


        Catch ex As Exception
            ' The exception is written to the console and passed on, so the caller learns that the
            ' set of images is incomplete.
            Console.WriteLine(ex)
            ' A bare Throw rethrows the same exception object with its original stack trace, so
            ' the caller sees which Save failed.
            Throw
        End Try
    End Sub
#End Region

#Region " Write Controls "
    ''' <summary>
    ''' Writes every control image resource into folderPath as a bitmap file named after the
    ''' resource. The folder must already exist because only files are created here, and folderPath
    ''' should have no trailing separator because each name below adds its own "/".
    ''' </summary>
    Private Sub WriteControls(ByVal folderPath As String)
        ' The path is resolved against the current directory at the moment of the call. This
        ' happens before the Try, so an error from resolving the path goes straight to the caller
        ' without being written to the console.
        folderPath = IO.Path.GetFullPath(folderPath)
        Try

            ' ImageFormat.Bmp makes each file a BMP, whatever format the resource was stored in,
            ' so the .bmp extension matches the file's contents.
            My.Resources.BTriStateButton.Save(folderPath & "/BTriStateButton.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.FADER.Save(folderPath & "/FADER.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.FADER_Master.Save(folderPath & "/FADER_Master.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.FADER_blue.Save(folderPath & "/FADER_blue.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.fault.Save(folderPath & "/fault.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.group.Save(folderPath & "/group.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.id.Save(folderPath & "/id.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            ' The LED images are written as separate files, one per colour pair and size suffix in
            ' the resource name.
            My.Resources.LED_black_blue_o11.Save(folderPath & "/LED_black_blue_o11.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.LED_black_green_o11.Save(folderPath & "/LED_black_green_o11.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.LED_dark_red_o11.Save(folderPath & "/LED_dark_red_o11.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.LED_dark_yellow_o11.Save(folderPath & "/LED_dark_yellow_o11.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.LED_green_red_o20.Save(folderPath & "/LED_green_red_o20.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.LED_red_green_o20.Save(folderPath & "/LED_red_green_o20.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            ' loadstate and loadstate2 are different resources and become two files. Neither
            ' replaces the other.
            My.Resources.loadstate.Save(folderPath & "/loadstate.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.loadstate2.Save(folderPath & "/loadstate2.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.Meter.Save(folderPath & "/Meter.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.monitor.Save(folderPath & "/monitor.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.online.Save(folderPath & "/online.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.online2.Save(folderPath & "/online2.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.power.Save(folderPath & "/power.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            ' The pushbutton images are written in groups by size. Each size suffix stays in the
            ' file name.
            My.Resources.PUSHBUTTON_Close_30x30.Save(folderPath & "/PUSHBUTTON_Close_30x30.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

            My.Resources.PUSHBUTTON_deactivated_20x20.Save(folderPath & "/PUSHBUTTON_deactivated_20x20.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_green_20x20.Save(folderPath & "/PUSHBUTTON_green_20x20.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_green_26x16.Save(folderPath & "/PUSHBUTTON_green_26x16.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_green_55x16.Save(folderPath & "/PUSHBUTTON_green_55x16.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_red_55x16.Save(folderPath & "/PUSHBUTTON_red_55x16.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_red_20x20.Save(folderPath & "/PUSHBUTTON_red_20x20.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

            ' The 110x30 pushbuttons follow the same pattern in four colours, and then the zero
            ' button is written.
            My.Resources.PUSHBUTTON_yellow_110x30.Save(folderPath & "/PUSHBUTTON_yellow_110x30.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_green_110x30.Save(folderPath & "/PUSHBUTTON_green_110x30.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_red_110x30.Save(folderPath & "/PUSHBUTTON_red_110x30.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_turquoise_110x30.Save(folderPath & "/PUSHBUTTON_turquoise_110x30.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.PUSHBUTTON_zero2.Save(folderPath & "/PUSHBUTTON_zero2.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

            ' Switch-button images are written with colour and size in their names, just like the
            ' pushbuttons above.
            My.Resources.SWITCHBUTTON_red_55x16.Save(folderPath & "/SWITCHBUTTON_red_55x16.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.SWITCHBUTTON_red_110x30.Save(folderPath & "/SWITCHBUTTON_red_110x30.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.SWITCHBUTTON_turquoise_55x16.Save(folderPath & "/SWITCHBUTTON_turquoise_55x16.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.SWITCHBUTTON_yellow_26x16.Save(folderPath & "/SWITCHBUTTON_yellow_26x16.bmp", System.Drawing.Imaging.ImageFormat.Bmp)
            My.Resources.SWITCHBUTTON_yellow_55x16.Save(folderPath & "/SWITCHBUTTON_yellow_55x16.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

            ' temperature is the last save, so its file appearing in the folder shows that every
            ' earlier save in this method succeeded.
            My.Resources.temperature.Save(folderPath & "/temperature.bmp", System.Drawing.Imaging.ImageFormat.Bmp)

        Catch ex As Exception
            ' A failure here is logged to the console and passed on, so the caller learns that
            ' not every control was written.
            Console.WriteLine(ex)
            ' The original exception is rethrown unchanged after logging, so the caller knows the
            ' set of control files is incomplete.
            Throw
        End Try
    End Sub
#End Region

End Class

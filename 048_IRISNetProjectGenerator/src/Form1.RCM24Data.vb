' Writes one RCM24 device block into a PRJ project file through a writer owned by the caller, as
' part of the main form. The block goes out in a fixed order: a control line, the general device
' parameters, the current settings (speaker lines plus 42 preset lines), user presets U01 to U08,
' and finally the baud rate and connection lines. Output A and B settings come from per-channel
' .sps speaker settings files, a built-in linear preset, or a .ds preset file, depending on the
' device fields and the g_speakerorpreset mode. Form-level globals supply the paths, power delay
' and preset title. The chkU02 to chkU08 checkboxes decide which user presets copy the current
' settings. Problems are added to g_BuildErrorList at most once each, and a failed speaker
' settings read is reported through the Boolean result.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Write Device Data Methods"

#Region "RCM24 Write Methods"

    ''' <summary>
    ''' Returns True only when opening or parsing either output's speaker settings file threw.
    ''' Layer, x and y are written as given into the control and layer lines. Every key line is
    ''' prefixed with presetname so that several device blocks can share one file. The writer is
    ''' written to but never closed here.
    ''' </summary>
    Private Function WriteRCM24Data(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer, _
                             ByVal RCM24 As DataClasses.RCMDevice, ByVal resourcesFilePath As String) As Boolean

        ''''''''''''''''''''''''''''''
        ' Define local variables '''''
        ''''''''''''''''''''''''''''''
        Dim presetprefix As String = "RCM24_"
        ' Built as "RCM24_" plus the device number, so device 7 gives "RCM24_7", and every later
        ' key becomes for example "RCM24_7*address=...".
        Dim presetname As String
        ' Set True only in the two speaker-file Catch blocks; it becomes the return value and
        ' triggers one build-log message near the end.
        Dim agbSPSError As Boolean

        ' The 21-entry common block used in speaker mode: index 0 is the header comment, 1 the
        ' title, 2 to 14 input delay and EQ, and 15 to 20 output level, mute and route.
        Dim preset() As String
        ' The full 43-entry default (indices 0 to 42), the same size as temppreset. It fills
        ' temppreset for a linear output A and is written for every unchecked user preset U02 to
        ' U08.
        Dim linearpreset() As String
        ' Twelve output A entries at fixed indices: 0 trim, 1 polarity, 2 compressor, 3 limiter, 4
        ' xover, 5 delay, 6 to 10 EQ1 to EQ5, and 11 speaker. The parser writes by these indices,
        ' and only 0 to 10 are copied into temppreset.
        Dim chnapreset() As String
        ' Uses the same index layout as chnapreset, for output B.
        Dim chnbpreset() As String
        ' Holds the 43 lines written as the device's current settings and again as user preset
        ' U01.
        Dim temppreset() As String

        Dim line As String
        Dim setting As String

        ' Shared by both channel blocks and starts as Nothing, so the first Finally can test it
        ' even when the StreamReader constructor throws.
        Dim spsfile As StreamReader = Nothing
        ' Left empty unless the settings file is a zip archive; while it is empty, the default
        ' speaker line stays in place.
        Dim speakerfilepath As String

        Dim gkffilename As String
        Dim gkffilepath As String

        Dim zipper As DataClasses.ZipHandler
        Dim datafile As StreamReader
        Dim readindex As Integer
        Dim writeindex As Integer
        ' Runs from 1 to 8 and supplies the single digit after "U0", so the preset names are U01
        ' to U08.
        Dim presetnumber As Integer
        Dim u01index As Integer
        Dim u02index As Integer
        Dim u02linearindex As Integer
        Dim u03index As Integer
        Dim u03linearindex As Integer
        Dim u04index As Integer
        Dim u04linearindex As Integer
        Dim u05index As Integer
        Dim u05linearindex As Integer
        Dim u06index As Integer
        Dim u06linearindex As Integer
        Dim u07index As Integer
        Dim u07linearindex As Integer
        Dim u08index As Integer
        Dim u08linearindex As Integer

        ''''''''''''''''''''''''''''''''''''''
        ' Set presetname '''''''''''''''''''''
        ' Build naming convention for preset
        ' RCM24 entries in IRIS-Net must begin with "RCM24_"
        ''''''''''''''''''''''''''''''''''''''

        presetname = presetprefix & RCM24.devicenumber.ToString
        ' Only the Catch blocks below change this, so False means both speaker-file reads finished
        ' or were skipped as Linear.
        agbSPSError = False

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        ' BEGIN device writes
        'Code below writes information to PRJ file
        'Values written to the file come from the chosen
        'options listed in the Project's Device Settings
        '''''''''''''''''''''''''''''''''''''''''''''''''''

        ''''''''''''''''''''''''''''''''''''''''''''''
        ' The following line writes a new line at the
        ' beginning of every new device
        ''''''''''''''''''''''''''''''''''''''''''''''
        sw.WriteLine("control=" & "0x00000000" & " RCM24 " & """" & presetname & """" & " 0x54000000 " & x & "," & y & ",150x42")

        'The following lines are used to write the general RCM24 device parameters
        sw.WriteLine(presetname & "*ChA.Speaker=,0")
        ' Placeholder speaker entries for both channels with an empty path and 0, matching the
        ' outputaspeaker and outputbspeaker defaults written further down.
        sw.WriteLine(presetname & "*ChB.Speaker=,0")
        ' Address and amp id come straight from the device object; the other general lines are
        ' fixed values apart from the names, layer and power delay.
        sw.WriteLine(presetname & "*address=" & RCM24.address.ToString)
        sw.WriteLine(presetname & "*ampid=" & RCM24.ampid.ToString)
        sw.WriteLine(presetname & "*bridged=0")
        sw.WriteLine(presetname & "*collect=1")
        ' Written empty here; the method writes a second *connection line from the network
        ' interface (or empty) at the very end.
        sw.WriteLine(presetname & "*connection=")
        sw.WriteLine(presetname & "*delaytemp=20")
        sw.WriteLine(presetname & "*errflagmask=")
        sw.WriteLine(presetname & "*globalerrormask=NONE")
        sw.WriteLine(presetname & "*gpi1off=0 ms,nothing")
        sw.WriteLine(presetname & "*gpi1on=0 ms,nothing")
        sw.WriteLine(presetname & "*gpi2off=0 ms,nothing")
        sw.WriteLine(presetname & "*gpi2on=0 ms,nothing")
        sw.WriteLine(presetname & "*gpo1off=0 ms,nothing")
        sw.WriteLine(presetname & "*gpo1on=0 ms,nothing")
        sw.WriteLine(presetname & "*gpo2off=0 ms,nothing")
        sw.WriteLine(presetname & "*gpo2on=0 ms,nothing")
        sw.WriteLine(presetname & "*groupaddressing=0")
        sw.WriteLine(presetname & "*groupmask=NONE")
        sw.WriteLine(presetname & "*hbtime=0 ms")
        ' The device starts on U01, and U01 is always written from temppreset below, whatever the
        ' checkboxes say.
        sw.WriteLine(presetname & "*initloadpreset=U01")
        sw.WriteLine(presetname & "*inputaname=" & RCM24.inputaname)
        sw.WriteLine(presetname & "*inputbname=" & RCM24.inputbname)
        ' Layer assignment is based on loop iteration added as a parameter into the function call
        sw.WriteLine(presetname & "*layer=" & layer.ToString)
        ' Doubled quotes emit literal quote marks, so the value reads template=Userpanel "%n
        ' Userpanel" %n, with %n kept as literal text.
        sw.WriteLine(presetname & "*lbuttondblclk=template=Userpanel ""%n Userpanel"" %n")
        sw.WriteLine(presetname & "*loadrangea=1 300")
        sw.WriteLine(presetname & "*loadrangeb=1 300")
        ' The device name and the input and output names are copied from the device object with no
        ' quoting or escaping.
        sw.WriteLine(presetname & "*name=" & RCM24.name)
        ' Both outputs are declared LIN here regardless of which speaker settings are applied to
        ' them.
        sw.WriteLine(presetname & "*outputacfg=LIN")
        sw.WriteLine(presetname & "*outputaname=" & RCM24.outputaname)
        sw.WriteLine(presetname & "*outputaspeaker=,0")
        sw.WriteLine(presetname & "*outputbcfg=LIN")
        sw.WriteLine(presetname & "*outputbname=" & RCM24.outputbname)
        sw.WriteLine(presetname & "*outputbspeaker=,0")
        sw.WriteLine(presetname & "*pilottonegain=-10 -10")
        sw.WriteLine(presetname & "*power=1")
        ' g_powerdelay is one form-level value, so every device written in a run gets the same
        ' delay, with " ms" appended.
        sw.WriteLine(presetname & "*powerdelay=" & g_powerdelay.ToString & " ms")
        sw.WriteLine(presetname & "*pilottonegenerator=00")
        sw.WriteLine(presetname & "*polltime=0 ms")
        sw.WriteLine(presetname & "*revision=")
        sw.WriteLine(presetname & "*rxjob1=0,nothing")
        sw.WriteLine(presetname & "*rxjob2=0,nothing")
        sw.WriteLine(presetname & "*rxjob3=0,nothing")
        sw.WriteLine(presetname & "*rxjob4=0,nothing")
        sw.WriteLine(presetname & "*rxjob5=0,nothing")
        sw.WriteLine(presetname & "*temperaturerange=110,10")
        sw.WriteLine(presetname & "*testgencontrol=1000 Hz,sine,post,mix,dd")
        sw.WriteLine(presetname & "*testgengain=0.0 dBu,0.0 dBu")
        sw.WriteLine(presetname & "*tolerance=10 %,0")
        sw.WriteLine(presetname & "*txjob1=0,0 ms,nothing")
        sw.WriteLine(presetname & "*txjob2=0,0 ms,nothing")
        sw.WriteLine(presetname & "*txjob3=0,0 ms,nothing")
        sw.WriteLine(presetname & "*txjob4=0,0 ms,nothing")
        sw.WriteLine(presetname & "*txjob5=0,0 ms,nothing")
        sw.WriteLine(presetname & "*vu1prm=0,0 ms,0 ms/dB,0 ms/dB,0 dB,0 dB,0 dB")
        sw.WriteLine(presetname & "*vu2prm=0,0 ms,0 ms/dB,0 ms/dB,0 dB,0 dB")

        ' The following lines are used to store the RCM24 device speaker settings
        ' into the project as 8 user presets for each RCM24
        ' Set the relevant speaker settings for each 
        '    RCM24 channel (output channel A and channel B)
        ' Use the project device settings page to view which
        '    RCM24 channels will use which presets

        '''''''''''''''''''''''''''''''''''''
        ' Set default linear preset values
        '''''''''''''''''''''''''''''''''''''
        linearpreset = {"// Preset RCM24", _
                        "*title=Linear", _
                        "*inputsumdelayex=1,1.9686667 ms", _
                        "*inputadelayex=1,1.9686667 ms", _
                        "*inputaeq1=1,PEQ,6 dB,62.5 Hz,0 dB,0.707", _
                        "*inputaeq2=1,PEQ,6 dB,250 Hz,0 dB,0.707", _
                        "*inputaeq3=1,PEQ,6 dB,1000 Hz,0 dB,0.707", _
                        "*inputaeq4=1,PEQ,6 dB,4000 Hz,0 dB,0.707", _
                        "*inputaeq5=1,PEQ,6 dB,16000 Hz,0 dB,0.707", _
                        "*inputbdelayex=1,1.9686667 ms", _
                        "*inputbeq1=1,PEQ,6 dB,62.5 Hz,0 dB,0.707", _
                        "*inputbeq2=1,PEQ,6 dB,250 Hz,0 dB,0.707", _
                        "*inputbeq3=1,PEQ,6 dB,1000 Hz,0 dB,0.707", _
                        "*inputbeq4=1,PEQ,6 dB,4000 Hz,0 dB,0.707", _
                        "*inputbeq5=1,PEQ,6 dB,16000 Hz,0 dB,0.707", _
                        "*outputalevel=0", _
                        "*outputatrim=0", _
                        "*outputamute=0", _
                        "*outputapolarity=0", _
                        "*outputaroute=IN A", _
                        "*outputacompressor=1,1/2.0,0 dB,5 ms,250 ms", _
                        "*outputalimiter=1,0 dB,100 ms", _
                        "*outputaxover=OFF,20 Hz,OFF,20000 Hz", _
                        "*outputadelayex=1,0 ms", _
                        "*outputaeq1=1,PEQ,6 dB,31.25 Hz,2 dB,0.707", _
                        "*outputaeq2=1,PEQ,6 dB,125 Hz,0 dB,0.707", _
                        "*outputaeq3=1,PEQ,6 dB,500 Hz,0 dB,0.707", _
                        "*outputaeq4=1,PEQ,6 dB,2000 Hz,0 dB,0.707", _
                        "*outputaeq5=1,PEQ,6 dB,8000 Hz,0 dB,0.707", _
                        "*outputblevel=0", _
                        "*outputbtrim=0", _
                        "*outputbmute=0", _
                        "*outputbpolarity=0", _
                        "*outputbroute=IN B", _
                        "*outputbcompressor=1,1/2.0,0 dB,5 ms,250 ms", _
                        "*outputblimiter=1,0 dB,100 ms", _
                        "*outputbxover=OFF,20 Hz,OFF,20000 Hz", _
                        "*outputbdelayex=1,0 ms", _
                        "*outputbeq1=1,PEQ,6 dB,31.25 Hz,2 dB,0.707", _
                        "*outputbeq2=1,PEQ,6 dB,125 Hz,0 dB,0.707", _
                        "*outputbeq3=1,PEQ,6 dB,500 Hz,0 dB,0.707", _
                        "*outputbeq4=1,PEQ,6 dB,2000 Hz,0 dB,0.707", _
                        "*outputbeq5=1,PEQ,6 dB,8000 Hz,0 dB,0.707"}

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Set common preset values for when a speaker settings file is chosen
        '   Note: lines excluded are the channel specific lines
        '     of each output channel (A or B)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        preset = {"// Preset RCM24", _
                  "*title=" & g_PresetTitle, _
                  "*inputsumdelayex=1,1.9686667 ms", _
                  "*inputadelayex=1,1.9686667 ms", _
                  "*inputaeq1=1,PEQ,6 dB,62.5 Hz,0 dB,0.707", _
                  "*inputaeq2=1,PEQ,6 dB,250 Hz,0 dB,0.707", _
                  "*inputaeq3=1,PEQ,6 dB,1000 Hz,0 dB,0.707", _
                  "*inputaeq4=1,PEQ,6 dB,4000 Hz,0 dB,0.707", _
                  "*inputaeq5=1,PEQ,6 dB,16000 Hz,0 dB,0.707", _
                  "*inputbdelayex=1,1.9686667 ms", _
                  "*inputbeq1=1,PEQ,6 dB,62.5 Hz,0 dB,0.707", _
                  "*inputbeq2=1,PEQ,6 dB,250 Hz,0 dB,0.707", _
                  "*inputbeq3=1,PEQ,6 dB,1000 Hz,0 dB,0.707", _
                  "*inputbeq4=1,PEQ,6 dB,4000 Hz,0 dB,0.707", _
                  "*inputbeq5=1,PEQ,6 dB,16000 Hz,0 dB,0.707", _
                  "*outputalevel=0", _
                  "*outputamute=0", _
                  "*outputaroute=" & RCM24.outputaroute, _
                  "*outputblevel=0", _
                  "*outputbmute=0", _
                  "*outputbroute=" & RCM24.outputbroute}

        ' The defaults are identical to output A's lines in linearpreset (indices 16 to 28). An
        ' output whose file is missing, unreadable or lacking a key therefore keeps linear values
        ' for the entries not yet parsed.
        chnapreset = {"*outputatrim=0", _
                      "*outputapolarity=0", _
                      "*outputacompressor=1,1/2.0,0 dB,5 ms,250 ms", _
                      "*outputalimiter=1,0 dB,100 ms", _
                      "*outputaxover=OFF,20 Hz,OFF,20000 Hz", _
                      "*outputadelayex=1,0 ms", _
                      "*outputaeq1=1,PEQ,6 dB,31.25 Hz,2 dB,0.707", _
                      "*outputaeq2=1,PEQ,6 dB,125 Hz,0 dB,0.707", _
                      "*outputaeq3=1,PEQ,6 dB,500 Hz,0 dB,0.707", _
                      "*outputaeq4=1,PEQ,6 dB,2000 Hz,0 dB,0.707", _
                      "*outputaeq5=1,PEQ,6 dB,8000 Hz,0 dB,0.707", _
                      "*outputaspeaker=,0"}

        ' Output B defaults, identical to linearpreset's output B lines. They stay in effect when
        ' output B is Linear, when its file fails, or when its file lacks a key.
        chnbpreset = {"*outputbtrim=0", _
                      "*outputbpolarity=0", _
                      "*outputbcompressor=1,1/2.0,0 dB,5 ms,250 ms", _
                      "*outputblimiter=1,0 dB,100 ms", _
                      "*outputbxover=OFF,20 Hz,OFF,20000 Hz", _
                      "*outputbdelayex=1,0 ms", _
                      "*outputbeq1=1,PEQ,6 dB,31.25 Hz,2 dB,0.707", _
                      "*outputbeq2=1,PEQ,6 dB,125 Hz,0 dB,0.707", _
                      "*outputbeq3=1,PEQ,6 dB,500 Hz,0 dB,0.707", _
                      "*outputbeq4=1,PEQ,6 dB,2000 Hz,0 dB,0.707", _
                      "*outputbeq5=1,PEQ,6 dB,8000 Hz,0 dB,0.707", _
                      "*outputbspeaker=,0"}

        ' Read output A speaker settings unless output A is linear
        If RCM24.outputaspeakersettings <> "Linear" Then
            '################################################
            ' Extract .sps speaker settings file here and
            'determine contents to set relevant presets
            '################################################

            Try
                ' Build file path
                gkffilepath = g_SPEAKERSETTINGSROOTPATH & "\" & RCM24.outputaspeakersettingspath & ".sps"
                ' Throws if the .sps file is missing. The Catch then sets the error flag and
                ' output A keeps its defaults.
                spsfile = New StreamReader(gkffilepath)

                ' Extract .gkf file name
                gkffilename = My.Computer.FileSystem.GetName(RCM24.outputaspeakersettingspath) & ".gkf"

                ' Extract appropriate .gkf file
                ' Check if file is a zipped file
                zipper = New DataClasses.ZipHandler
                ' Reset for each channel because this variable is shared with the output B block.
                speakerfilepath = ""

                ' For a zip archive, the plain reader is closed and replaced by the reader
                ' UnpackspsFile returns. The parse loop below reads whatever that reader yields,
                ' and the speaker path is taken from GetSpeakerFilePath.
                If zipper.IsZipFile(gkffilepath) Then
                    ' Closed before spsfile is reassigned, because once the variable points to the
                    ' new reader the first handle can no longer be closed.
                    spsfile.Close()
                    ' Unpack speaker settings file
                    ' Extract appropriate gkf file here
                    spsfile = UnpackspsFile(gkffilepath, gkffilename, resourcesFilePath)

                    ' Determine what speaker settings file will be used
                    ' Store path for later use
                    speakerfilepath = GetSpeakerFilePath(gkffilepath)
                End If

                ' Add speaker settings file to new line assigned to output config
                'If speaker file was specified
                If String.IsNullOrEmpty(speakerfilepath) Then
                    ' No speaker file path was found, keep the default line
                Else
                    ' Add .gkf location to new line written to PRJ
                    chnapreset(11) = "*outputaspeaker=" & speakerfilepath & ",1"
                End If

                ' Parse settings lines for output A
                While Not spsfile.EndOfStream
                    ' Reads to end of stream. A later line with the same key overwrites the slot
                    ' an earlier one filled.
                    line = spsfile.ReadLine

                    ' Skips empty lines and lines whose only '=' is at position 0 or that have no
                    ' '=' at all (LastIndexOf returns -1).
                    If Not line = "" AndAlso line.LastIndexOf("=") > 0 Then
                        ' The key is everything before the first '=' and is matched
                        ' case-sensitively, so "*Eq1=1,PEQ,..." gives "*Eq1". Keys not listed
                        ' below are ignored.
                        setting = line.Substring(0, line.IndexOf("="))

                        Select Case (setting)
                            Case "*Delay"
                                ' "*Delay=x" becomes "*delay=x" after the first two characters are
                                ' lowercased. Inserting "ex" at index 6, just after "*delay",
                                ' gives "*delayex=x", and the prefix then gives
                                ' "*outputadelayex=x".
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                line = line.Insert(6, "ex")
                                chnapreset(5) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Eq1"
                                ' For example, "*Eq1=1,PEQ,6 dB,..." becomes "*eq1=..." and then
                                ' "*outputaeq1=..."; the values after '=' are copied unchanged.
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(6) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Eq2"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(7) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Eq3"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(8) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Eq4"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(9) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Eq5"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(10) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Compressor"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(2) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Limiter"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(3) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Polarity"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(1) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Trim"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnapreset(0) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*XOver"
                                ' Three characters are lowercased here because the capital O in
                                ' "XOver" is the third one: "*XOver=..." becomes "*xover=..." and
                                ' then "*outputaxover=...".
                                line = line.ToLower.Substring(0, 3) & line.Substring(3)
                                chnapreset(4) = line.Insert(1, "outputa")
                                Exit Select
                            Case "*Speaker"
                                ' A "*Speaker" line in the file replaces the speaker line set from
                                ' speakerfilepath above, because parsing runs after that
                                ' assignment.
                                line = line.ToLower.Substring(0, 3) & line.Substring(3)
                                chnapreset(11) = line.Insert(1, "outputa")
                                Exit Select
                            ' This case blocks only the FIR bypass key; the device block is still
                            ' written and only a warning is logged.
                            Case "*Fir.Bypass"
                                'no fir filters allowed of any sort with RCM24 devices
                                'add warning message to build error log if Fir.Bypass command is encountered here
                                If Not g_BuildErrorList.Contains("Speaker Settings containing an FIR filter have " _
                                                                 & "been applied to RCM24 devices." & vbCr & "     FIR " _
                                                                 & "filters cannot be used with RCM24 devices.") Then

                                    ' The text added must match the Contains text exactly, and
                                    ' output B uses the same string. The warning therefore appears
                                    ' at most once in the build log however many devices or
                                    ' channels hit it.
                                    g_BuildErrorList.Add("Speaker Settings containing an FIR filter have been applied to " _
                                                         & "RCM24 devices." & vbCr & "     FIR filters cannot be used with " _
                                                         & "RCM24 devices.")
                                End If

                                Exit Select
                        End Select
                    End If
                End While
            Catch ex As Exception
                ' Entries parsed before the failure stay in chnapreset, so a read that throws
                ' partway leaves a mix of file values and defaults.
                agbSPSError = True
            Finally
                ' Runs whether or not the read succeeded; spsfile is still Nothing only if opening
                ' the first file threw.
                If spsfile IsNot Nothing Then spsfile.Close()
            End Try
        End If

        ' Read output B speaker settings unless output B is linear
        If RCM24.outputbspeakersettings <> "Linear" Then
            '##############################################
            ' Extract .sps speaker settings file here and
            ' then determine contents to set relevant presets
            '##############################################
            Try
                ' Build file path
                gkffilepath = g_SPEAKERSETTINGSROOTPATH & "\" & RCM24.outputbspeakersettingspath & ".sps"
                ' If this constructor throws, spsfile still refers to output A's reader (or
                ' Nothing), and the Finally below closes that reader again.
                spsfile = New StreamReader(gkffilepath)

                ' Extract .gkf file name
                gkffilename = My.Computer.FileSystem.GetName(RCM24.outputbspeakersettingspath) & ".gkf"

                ' Extract appropriate .gkf file
                ' Check if file is a zip file
                zipper = New DataClasses.ZipHandler
                ' Reset so that output A's zip-derived speaker path cannot carry over into output
                ' B's speaker line.
                speakerfilepath = ""

                ' The zip handling is the same as for output A: the plain reader is closed and
                ' replaced by the unpacked reader, and the speaker path is recorded.
                If zipper.IsZipFile(gkffilepath) Then
                    spsfile.Close()
                    ' Unpack speaker settings file
                    ' Extract appropriate gkf file here
                    spsfile = UnpackspsFile(gkffilepath, gkffilename, resourcesFilePath)

                    ' Determine what speaker settings file will be used
                    ' Store path for later use
                    speakerfilepath = GetSpeakerFilePath(gkffilepath)
                End If

                ' Add speaker settings file to new line assigned to output config
                'If speaker file was specified
                If String.IsNullOrEmpty(speakerfilepath) Then
                    ' No speaker file path was found, keep the default line
                Else
                    ' Add .gkf location to new line written to PRJ
                    chnbpreset(11) = "*outputbspeaker=" & speakerfilepath & ",1"
                End If

                ' Parse settings lines for output B
                While Not spsfile.EndOfStream
                    line = spsfile.ReadLine

                    If Not line = "" AndAlso line.LastIndexOf("=") > 0 Then
                        ' Keys are parsed exactly as for output A; only the "outputb" prefix and
                        ' the target array differ.
                        setting = line.Substring(0, line.IndexOf("="))

                        Select Case (setting)
                            Case "*Delay"
                                ' For example, "*Delay=x" becomes "*outputbdelayex=x" through the
                                ' same lowercase, insert "ex" at 6, then prefix sequence.
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                line = line.Insert(6, "ex")
                                chnbpreset(5) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Eq1"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(6) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Eq2"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(7) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Eq3"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(8) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Eq4"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(9) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Eq5"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(10) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Compressor"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(2) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Limiter"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(3) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Polarity"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(1) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Trim"
                                line = line.ToLower.Substring(0, 2) & line.Substring(2)
                                chnbpreset(0) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*XOver"
                                line = line.ToLower.Substring(0, 3) & line.Substring(3)
                                chnbpreset(4) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Speaker"
                                line = line.ToLower.Substring(0, 3) & line.Substring(3)
                                ' This overrides the speaker path line set from the zip branch
                                ' above.
                                chnbpreset(11) = line.Insert(1, "outputb")
                                Exit Select
                            Case "*Fir.Bypass"
                                'no fir filters allowed of any sort with RCM24 devices
                                'add warning message to build error log if Fir.Bypass command is encountered here
                                If Not g_BuildErrorList.Contains("Speaker Settings containing an FIR filter have " _
                                                                 & "been applied to RCM24 devices." & vbCr & "     FIR " _
                                                                 & "filters cannot be used with RCM24 devices.") Then

                                    ' This is the same text as in the output A block, so the
                                    ' Contains check de-duplicates across both channels.
                                    g_BuildErrorList.Add("Speaker Settings containing an FIR filter have been applied to " _
                                                         & "RCM24 devices." & vbCr & "     FIR filters cannot be used " _
                                                         & "with RCM24 devices.")
                                End If
                                Exit Select
                        End Select
                    End If
                End While
            Catch ex As Exception
                ' The shared flag means a failure on either output yields one return value and one
                ' log entry.
                agbSPSError = True
            Finally
                If spsfile IsNot Nothing Then spsfile.Close()
            End Try
        End If

        '################################
        ' Build the preset data here
        '################################

        ' Speaker projects combine the common values with the channel A and B speaker settings
        ' Otherwise a linear output A uses the linear preset, and any other device
        '   reads its preset from the device's associated preset file

        ReDim temppreset(42)
        ' In speaker mode, temppreset is assembled as preset at 0 to 20, chnapreset entries 0 to
        ' 10 at 21 to 31, and chnbpreset entries 0 to 10 at 32 to 42, filling all 43 slots. The
        ' comparison is exact and case-sensitive.
        If g_speakerorpreset = "speaker" Then
            ' The two speaker lines are written once here, ahead of the current settings, because
            ' index 11 of each channel array is not copied into temppreset.
            sw.WriteLine(presetname & chnapreset(11))
            sw.WriteLine(presetname & chnbpreset(11))
            'Copy common fields from preset to the destination array temppreset starting at index 0
            preset.CopyTo(temppreset, 0)
            'Copy channel A fields to the destination array starting at index 21
            Array.Copy(chnapreset, 0, temppreset, 21, 11)   'chnaname
            'Copy channel B fields to the destination array starting at index 32
            Array.Copy(chnbpreset, 0, temppreset, 32, 11)   'chnbname
        ElseIf RCM24.outputaspeakersettings = "Linear" Then
            ' Only output A's setting decides this branch; the whole linear preset is used,
            ' including output B's lines, whatever output B was set to.
            linearpreset.CopyTo(temppreset, 0)
        Else
            ' Open preset file and read values into the temppreset array
            ' Preset file path is set in globals based on the path the user set
            '   for the IRIS-Net project
            datafile = New StreamReader(g_PRESETPATH & "\" & RCM24.preset & ".ds")

            For readindex = 0 To temppreset.GetUpperBound(0)
                temppreset(readindex) = datafile.ReadLine
            Next
            datafile.Close()
        End If

        ' Copy data into device array starting after data node declarations...
        For writeindex = 1 To temppreset.GetUpperBound(0)
            ' Index 0 is skipped because it holds the "// Preset RCM24" header in the built-in
            ' arrays. For example, "*title=Linear" is written as "RCM24_7*title=Linear".
            sw.WriteLine(presetname & temppreset(writeindex))
        Next

        'Write user presets U01 - U08, using the linear preset where a preset is not checked
        For presetnumber = 1 To 8
            ' The Select runs once per pass, so the eight presets are written in order U01 to U08.
            Select Case presetnumber
                Case 1
                    For u01index = 1 To temppreset.GetUpperBound(0)
                        ' This splits the leading character from the key: "*outputalevel=0"
                        ' becomes "*" + "U01:" + "outputalevel=0", giving
                        ' "RCM24_7*U01:outputalevel=0".
                        sw.WriteLine(presetname & temppreset(u01index).Substring(0, 1) & "U0" _
                                     & presetnumber.ToString & ":" & temppreset(u01index).Substring(1))
                    Next
                    Exit Select
                Case 2
                    ' A checked box copies the current settings into this preset; an unchecked one
                    ' writes the linear default instead.
                    If chkU02.Checked = True Then
                        For u02index = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & temppreset(u02index).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & temppreset(u02index).Substring(1))
                        Next
                    Else
                        For u02linearindex = 1 To temppreset.GetUpperBound(0)
                            ' The bound comes from temppreset, which is safe here because
                            ' linearpreset also has 43 entries; an unchecked preset's title is
                            ' therefore "Linear".
                            sw.WriteLine(presetname & linearpreset(u02linearindex).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & linearpreset(u02linearindex).Substring(1))
                        Next
                    End If
                    Exit Select
                Case 3
                    ' U03 to U08 repeat U02's pattern; only the checkbox and the digit in "U0n:"
                    ' change.
                    If chkU03.Checked = True Then
                        For u03index = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & temppreset(u03index).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & temppreset(u03index).Substring(1))
                        Next
                    Else
                        For u03linearindex = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & linearpreset(u03linearindex).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & linearpreset(u03linearindex).Substring(1))
                        Next
                    End If
                    Exit Select
                Case 4
                    If chkU04.Checked = True Then
                        For u04index = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & temppreset(u04index).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & temppreset(u04index).Substring(1))
                        Next
                    Else
                        For u04linearindex = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & linearpreset(u04linearindex).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & linearpreset(u04linearindex).Substring(1))
                        Next
                    End If
                    Exit Select
                Case 5
                    If chkU05.Checked = True Then
                        For u05index = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & temppreset(u05index).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & temppreset(u05index).Substring(1))
                        Next
                    Else
                        For u05linearindex = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & linearpreset(u05linearindex).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & linearpreset(u05linearindex).Substring(1))
                        Next
                    End If
                    Exit Select
                Case 6
                    If chkU06.Checked = True Then
                        For u06index = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & temppreset(u06index).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & temppreset(u06index).Substring(1))
                        Next
                    Else
                        For u06linearindex = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & linearpreset(u06linearindex).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & linearpreset(u06linearindex).Substring(1))
                        Next
                    End If
                    Exit Select
                Case 7
                    If chkU07.Checked = True Then
                        For u07index = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & temppreset(u07index).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & temppreset(u07index).Substring(1))
                        Next
                    Else
                        For u07linearindex = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & linearpreset(u07linearindex).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & linearpreset(u07linearindex).Substring(1))
                        Next
                    End If
                    Exit Select
                Case 8
                    If chkU08.Checked = True Then
                        For u08index = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & temppreset(u08index).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & temppreset(u08index).Substring(1))
                        Next
                    Else
                        For u08linearindex = 1 To temppreset.GetUpperBound(0)
                            sw.WriteLine(presetname & linearpreset(u08linearindex).Substring(0, 1) & "U0" _
                                         & presetnumber.ToString & ":" & linearpreset(u08linearindex).Substring(1))
                        Next
                    End If
                    Exit Select
            End Select
        Next

        'The following lines are used to write the baud rate and connection parameters
        'Check for a valid networkinterface setting first,
        'since referencing a property of a NULL object would crash the program
        If RCM24.networkinterface IsNot Nothing Then
            ' String.Concat turns BaudRate and HardwareConnection into text. These lines come
            ' after all preset lines in the block.
            sw.WriteLine(String.Concat(presetname, "*baudrate=", RCM24.networkinterface.BaudRate))
            sw.WriteLine(String.Concat(presetname, "*connection=", RCM24.networkinterface.HardwareConnection))
        Else
            ' The keys are still written with empty values, so a device without an interface gets
            ' the same set of lines.
            sw.WriteLine(presetname & "*baudrate=")
            sw.WriteLine(presetname & "*connection=")

            'Add error outputs to errorlog file
            If Not g_BuildErrorList.Contains("Not all devices have been " _
                                             & "assigned to a network interface.") Then

                ' Logged once per build, however many devices lack a network interface.
                g_BuildErrorList.Add("Not all devices have been " _
                                     & "assigned to a network interface.")
            End If
        End If

        ' This is reported once in the log, while each call still returns its own flag so the
        ' caller can tell which device failed.
        If agbSPSError Then
            ' Log the error once
            If Not g_BuildErrorList.Contains("There was a problem opening " _
                                             & "one or more speaker settings files.") Then

                g_BuildErrorList.Add("There was a problem opening one or " _
                                     & "more speaker settings files.")
            End If
        End If

        ' True means at least one speaker settings file could not be opened or parsed, and the
        ' affected channel was written from defaults or partial values.
        Return agbSPSError
    End Function

#End Region

#End Region

End Class

Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set while UpdateGroupsDataGridView adds rows: Mono raises CellValueChanged for the values of
    ''' an added row, which would otherwise reload the grid from inside its own reload.
    ''' </summary>
    Private m_LoadingGroupRows As Boolean

#Region "RCM26 Write Methods"

    ''' <summary>
    ''' Writes one RCM26 block to sw in the order of its RCM24 twin: the control line, general
    ''' settings, the speaker lines, the main preset, user presets U01 to U08, then baud rate and
    ''' connection. Returns True when a speaker settings file for output A or B could not be read;
    ''' the block is still written, using the linear values for that channel. Unlike the RCM24,
    ''' FIR settings are kept.
    ''' </summary>
    Private Function WriteRCM26Data(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer, _
                             ByVal RCM26 As DataClasses.RCMDevice, ByVal resourcesFilePath As String) As Boolean

        Dim presetname As String = "RCM26_" & RCM26.devicenumber.ToString
        Dim agbSPSError As Boolean = False

        sw.WriteLine("control=" & "0x00000000" & " RCM26 " & """" & presetname & """" & " 0x54000000 " & x & "," & y & ",150x28")
        sw.WriteLine(presetname & "*address=" & RCM26.address)
        sw.WriteLine(presetname & "*ampid=" & RCM26.ampid)
        sw.WriteLine(presetname & "*initloadpreset=U01")
        sw.WriteLine(presetname & "*inputaname=" & RCM26.inputaname)
        sw.WriteLine(presetname & "*inputbname=" & RCM26.inputbname)
        sw.WriteLine(presetname & "*layer=" & layer.ToString)
        sw.WriteLine(presetname & "*lbuttondblclk=template=RCM26DSPUI ""%n - "" %n")
        sw.WriteLine(presetname & "*name=" & RCM26.name)
        sw.WriteLine(presetname & "*outputaname=" & RCM26.outputaname)
        sw.WriteLine(presetname & "*outputbname=" & RCM26.outputbname)
        sw.WriteLine(presetname & "*power=1")
        sw.WriteLine(presetname & "*powerdelay=" & g_powerdelay.ToString & " ms")

        ' Channel lines from the speaker settings; a linear output keeps the default speaker line.
        Dim chnapreset As List(Of String) = ReadRCM26SpeakerSettings(RCM26.outputaspeakersettings, RCM26.outputaspeakersettingspath, "outputa", resourcesFilePath, agbSPSError)
        Dim chnbpreset As List(Of String) = ReadRCM26SpeakerSettings(RCM26.outputbspeakersettings, RCM26.outputbspeakersettingspath, "outputb", resourcesFilePath, agbSPSError)

        Dim linearpreset As String() = {"// Preset RCM26", "*title=Linear", _
                                        "*outputalevel=0", "*outputamute=0", "*outputaroute=IN A", _
                                        "*outputblevel=0", "*outputbmute=0", "*outputbroute=IN B"}
        Dim temppreset As New List(Of String)(New String() {"// Preset RCM26", "*title=" & g_PresetTitle, _
                                        "*outputalevel=0", "*outputamute=0", "*outputaroute=" & RCM26.outputaroute, _
                                        "*outputblevel=0", "*outputbmute=0", "*outputbroute=" & RCM26.outputbroute})

        ' The speaker lines are written on their own, the other channel lines join the preset.
        For Each line As String In chnapreset.Concat(chnbpreset)
            If line.StartsWith("*outputaspeaker=") OrElse line.StartsWith("*outputbspeaker=") Then
                sw.WriteLine(presetname & line)
            Else
                temppreset.Add(line)
            End If
        Next

        For index As Integer = 1 To temppreset.Count - 1
            sw.WriteLine(presetname & temppreset(index))
        Next

        'Write user presets U01 - U08, using the linear preset where a preset is not checked
        Dim userpresets As CheckBox() = {Nothing, chkU02, chkU03, chkU04, chkU05, chkU06, chkU07, chkU08}
        For presetnumber As Integer = 1 To 8
            Dim source As IList(Of String) = temppreset
            If presetnumber > 1 AndAlso Not userpresets(presetnumber - 1).Checked Then source = linearpreset
            For index As Integer = 1 To source.Count - 1
                sw.WriteLine(presetname & source(index).Substring(0, 1) & "U0" & presetnumber.ToString & ":" & source(index).Substring(1))
            Next
        Next

        If RCM26.networkinterface IsNot Nothing Then
            sw.WriteLine(String.Concat(presetname, "*baudrate=", RCM26.networkinterface.BaudRate))
            sw.WriteLine(String.Concat(presetname, "*connection=", RCM26.networkinterface.HardwareConnection))
        Else
            sw.WriteLine(presetname & "*baudrate=")
            sw.WriteLine(presetname & "*connection=")
            If Not g_BuildErrorList.Contains("Not all devices have been " _
                                             & "assigned to a network interface.") Then
                g_BuildErrorList.Add("Not all devices have been " _
                                     & "assigned to a network interface.")
            End If
        End If

        If agbSPSError Then
            If Not g_BuildErrorList.Contains("There was a problem opening " _
                                             & "one or more speaker settings files.") Then
                g_BuildErrorList.Add("There was a problem opening one or " _
                                     & "more speaker settings files.")
            End If
        End If

        Return agbSPSError
    End Function

    ''' <summary>
    ''' Reads one output's .sps file (plain or zipped, as for the RCM24) into channel lines: each
    ''' "*Key=value" becomes "*outputakey=value" ("*Delay" becomes "*outputadelayex"). Sets
    ''' spsError when the file cannot be read.
    ''' </summary>
    Private Function ReadRCM26SpeakerSettings(ByVal speakersettings As String, ByVal settingspath As String, ByVal channel As String, _
                                              ByVal resourcesFilePath As String, ByRef spsError As Boolean) As List(Of String)
        Dim lines As New List(Of String)
        Dim speakerline As String = "*" & channel & "speaker=,0"
        If speakersettings <> "Linear" Then
            Dim spsfile As StreamReader = Nothing
            Try
                Dim spsfilepath As String = g_SPEAKERSETTINGSROOTPATH & "\" & settingspath & ".sps"
                spsfile = New StreamReader(spsfilepath)
                Dim zipper As New DataClasses.ZipHandler
                If zipper.IsZipFile(spsfilepath) Then
                    spsfile.Close()
                    spsfile = UnpackspsFile(spsfilepath, My.Computer.FileSystem.GetName(settingspath) & ".gkf", resourcesFilePath)
                    Dim speakerfilepath As String = GetSpeakerFilePath(spsfilepath)
                    If Not String.IsNullOrEmpty(speakerfilepath) Then speakerline = "*" & channel & "speaker=" & speakerfilepath & ",1"
                End If
                While Not spsfile.EndOfStream
                    Dim line As String = spsfile.ReadLine
                    If line.StartsWith("*") AndAlso line.IndexOf("=") > 1 Then
                        Dim setting As String = line.Substring(1, line.IndexOf("=") - 1).ToLower
                        If setting = "delay" Then setting = "delayex"
                        If setting = "speaker" Then
                            speakerline = "*" & channel & line.Substring(1, 1).ToLower & line.Substring(2)
                        Else
                            lines.Add("*" & channel & setting & line.Substring(line.IndexOf("=")))
                        End If
                    End If
                End While
            Catch ex As Exception
                spsError = True
            Finally
                If spsfile IsNot Nothing Then spsfile.Close()
            End Try
        End If
        lines.Add(speakerline)
        Return lines
    End Function

#End Region

End Class

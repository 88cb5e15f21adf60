' Loads saved user settings into the shared path globals, the network defaults and the
' build-option controls when the form opens, then sets up the recent-file list, the clipboard
' notifier and a fresh temp folder, and opens a project passed on the command line. On closing,
' the same values are written back to settings, but only after any unsaved project has been dealt
' with. The temp folder must exist before a command-line project is opened. The clipboard notifier
' is attached to the form's window handle and is attached again whenever that handle is recreated.
Imports IRIS_Net_Project_Generator.ClipboardChainNotifier
Imports DataClasses

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Declarations"

    ''' <summary>
    ''' Created in Form1_Load; its entry count is written back as DefaultMruCount when the form
    ''' closes.
    ''' </summary>
    Public WithEvents m_MruList As DataClasses.MruList
    ''' <summary>
    ''' Stays Nothing until Form1_Load creates it, so OnHandleCreated skips it during the form's
    ''' first handle creation.
    ''' </summary>
    Private WithEvents m_ClipChange As ClipboardChangeNotifier


#End Region

    ''' <summary>
    ''' Uses a 256-character buffer and passes its capacity as the size, then returns whatever
    ''' GetLongPathName wrote into the builder.
    ''' </summary>
    Public Shared Function ToLongPathName(ByVal shortName As String) As String
        Dim builder As New System.Text.StringBuilder(256)
        Dim size As UInteger = CUInt(builder.Capacity)

        GetLongPathName(shortName, builder, size)

        Return builder.ToString()
    End Function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Application.EnableVisualStyles()
        
        ToolStripManager.LoadSettings(Me)

        ' A setting that is empty or Nothing leaves the global at the value it already holds, so a
        ' fresh install keeps the built-in paths.
        If Not String.IsNullOrEmpty(My.Settings.DefaultProgramPath) Then g_PROGRAMPATH = My.Settings.DefaultProgramPath
        If Not String.IsNullOrEmpty(My.Settings.DefaultProjectsPath) Then g_PROJECTSPATH = My.Settings.DefaultProjectsPath
        If Not String.IsNullOrEmpty(My.Settings.DefaultSpeakerSettingsPath) Then g_SPEAKERSETTINGSPATH = My.Settings.DefaultSpeakerSettingsPath

        Dim di As New IO.DirectoryInfo(g_SPEAKERSETTINGSPATH)
        ' The root is the parent of the speaker settings folder, so "C:\X\Speakers" gives "C:\X".
        ' A drive root has no parent, so "C:\" stays as its own root.
        If di.Parent IsNot Nothing Then g_SPEAKERSETTINGSROOTPATH = di.Parent.FullName.ToString Else g_SPEAKERSETTINGSROOTPATH = di.FullName
        
        If Not String.IsNullOrEmpty(My.Settings.DefaultTemplatePath) Then g_TEMPLATEPATH = My.Settings.DefaultTemplatePath
        
        g_defaultampid = My.Settings.DefaultAmpID

        g_ampid = g_defaultampid
        cboAmpID.SelectedItem = g_defaultampid

        cboBaudRate.DataSource = DataClasses.NetworkInterfaces.GetBaudRateList()

        ' These shared defaults are read back from NetworkInterfaces when the form closes, so
        ' changes made elsewhere in the session are persisted.
        DataClasses.NetworkInterfaces.DefaultBaudRate = My.Settings.DefaultBaudRate
        DataClasses.NetworkInterfaces.DefaultNetworkInterface = My.Settings.DefaultNet

        g_MaxSnapshots = My.Settings.DefaultMaxSnapshots

        g_RememberBuildOptions = My.Settings.DefaultBuildOptions
        ' The build-option controls are restored only when the remember flag is set. FormClosing
        ' always saves their current states.
        If g_RememberBuildOptions Then
            chkIncludeGroups.Checked = My.Settings.DefaultIncludeGroups
            chkIncludeSystemBlocks.Checked = My.Settings.DefaultIncludeSystemBlocks
            chkIncludeLevelMute.Checked = My.Settings.DefaultIncludeLevelMute
            chkIncludeControlLayers.Checked = My.Settings.DefaultIncludeControlLayers
            chkCANorMutePanel.Checked = My.Settings.DefaultCANorMutePanel
            rdoSystemMutePanel.Checked = My.Settings.DefaultSystemMutePanel
            rdoCANPanel.Checked = My.Settings.DefaultCANPanel
            chkMemoryPanel.Checked = My.Settings.DefaultMemoryPanel
            chkSupervisionPanel.Checked = My.Settings.DefaultSupervisionPanel
            chkAmpLevelPanels.Checked = My.Settings.DefaultAmpLevelPanels
            chkAmpEQPanels.Checked = My.Settings.DefaultAmpEQPanels
            chkAmpDelayPanels.Checked = My.Settings.DefaultAmpDelayPanels
            chkAmpTrimPanels.Checked = My.Settings.DefaultAmpTrimPanels
            chkIncludeSupervisionLayer.Checked = My.Settings.DefaultIncludeSupervisionLayer
            rdoBasicSupervisionPanel.Checked = My.Settings.DefaultBasicSupervisionPanel
            rdoDetailedSupervisionPanel.Checked = My.Settings.DefaultDetailedSupervisionPanel
            chkFullScreenMode.Checked = My.Settings.DefaultFullScreen
            chkEnableMouse.Checked = My.Settings.DefaultEnableMouse
            cboScreenResolution.SelectedItem = My.Settings.DefaultScreenResolution
        End If

        g_PresetTitle = "Untitled Preset"

        ' The list is positioned from the File menu's item count minus two; with 8 items that
        ' gives 6.
        m_MruList = New DataClasses.MruList("Software\IRIS\IRISnet Project Generator\Recent File List", FileToolStripMenuItem, FileToolStripMenuItem.DropDownItems.Count - 2, My.Settings.DefaultMruCount)
        AddSpeakerSettingsTreeNodes()
        SaveSelectedObjects()
        SaveSnapshot()
        m_ClipChange = New ClipboardChangeNotifier

        'Assign the Form Handle to the notifier
        m_ClipChange.AssignHandle(Me.Handle)

        'Install the notifier handle into the ClipboardChain
        m_ClipChange.Install()

        ' The temp folder is created before any project from the command line is opened, which
        ' unzips its interface folders into it.
        CreateTemp()
        ' Only the first argument is used. Any failure while opening is swallowed, so the form
        ' stays on the untitled preset.
        If My.Application.CommandLineArgs.Count > 0 Then
            Try
                ' The first command line argument will be 
                'the full path to the file being queried
                OpenProject(System.IO.Path.GetFullPath(My.Application.CommandLineArgs(0)))  'context menu
            Catch ex As Exception
                'dont anything...
            End Try
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' When SaveChanges returns False, closing is cancelled. Settings are then not saved and
        ' the temp folder is kept.
        If g_dirtyflag Then
            If Not SaveChanges() Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ToolStripManager.SaveSettings(Me)

        My.Settings.DefaultProgramPath = g_PROGRAMPATH
        My.Settings.DefaultProjectsPath = g_PROJECTSPATH
        My.Settings.DefaultSpeakerSettingsPath = g_SPEAKERSETTINGSPATH
        My.Settings.DefaultTemplatePath = g_TEMPLATEPATH

        My.Settings.DefaultAmpID = g_defaultampid
        My.Settings.DefaultBaudRate = DataClasses.NetworkInterfaces.DefaultBaudRate
        My.Settings.DefaultNet = DataClasses.NetworkInterfaces.DefaultNetworkInterface

        My.Settings.DefaultMaxSnapshots = g_MaxSnapshots
        My.Settings.DefaultMruCount = m_MruList.NumberMruEntries

        My.Settings.DefaultBuildOptions = g_RememberBuildOptions
        My.Settings.DefaultIncludeGroups = chkIncludeGroups.Checked
        My.Settings.DefaultIncludeSystemBlocks = chkIncludeSystemBlocks.Checked
        My.Settings.DefaultIncludeLevelMute = chkIncludeLevelMute.Checked
        My.Settings.DefaultIncludeControlLayers = chkIncludeControlLayers.Checked
        My.Settings.DefaultCANorMutePanel = chkCANorMutePanel.Checked
        My.Settings.DefaultSystemMutePanel = rdoSystemMutePanel.Checked
        My.Settings.DefaultCANPanel = rdoCANPanel.Checked
        My.Settings.DefaultMemoryPanel = chkMemoryPanel.Checked
        My.Settings.DefaultSupervisionPanel = chkSupervisionPanel.Checked
        My.Settings.DefaultAmpLevelPanels = chkAmpLevelPanels.Checked
        My.Settings.DefaultAmpEQPanels = chkAmpEQPanels.Checked
        My.Settings.DefaultAmpTrimPanels = chkAmpTrimPanels.Checked
        My.Settings.DefaultAmpDelayPanels = chkAmpDelayPanels.Checked
        My.Settings.DefaultIncludeSupervisionLayer = chkIncludeSupervisionLayer.Checked
        My.Settings.DefaultBasicSupervisionPanel = rdoBasicSupervisionPanel.Checked
        My.Settings.DefaultDetailedSupervisionPanel = rdoDetailedSupervisionPanel.Checked
        My.Settings.DefaultFullScreen = chkFullScreenMode.Checked
        My.Settings.DefaultEnableMouse = chkEnableMouse.Checked
        ' When no resolution is selected, the previously stored value stays unchanged.
        If cboScreenResolution.SelectedItem IsNot Nothing Then My.Settings.DefaultScreenResolution = cboScreenResolution.SelectedItem.ToString

        ' The assignments above only change the in-memory settings; Save writes them to the user
        ' settings store.
        My.Settings.Save()
        ' Removes the folder that CreateTemp made. This runs last, after settings have been saved.
        DeleteTemp()
    End Sub

    ''' <summary>
    ''' When the form's window handle is recreated, the notifier is attached to the new handle and
    ''' installed again. On the first creation m_ClipChange is still Nothing, and Form1_Load
    ''' performs that first install.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)
        If Not m_ClipChange Is Nothing Then
            m_ClipChange.AssignHandle(Me.Handle)
            m_ClipChange.Install()
        End If
    End Sub


    Private Sub CreateTemp()
        ' Any earlier temp folder is removed first, so the new one starts empty. The sleep adds a
        ' 100 ms gap between the delete and the create.
        DeleteTemp()
        Threading.Thread.Sleep(100)
        My.Computer.FileSystem.CreateDirectory(m_TempPath)
        ' Shares the same folder with NetworkInterfaces so both use one temp location.
        DataClasses.NetworkInterfaces.TempPath = m_TempPath
    End Sub

End Class

' Lets the user edit application-wide options: four folder paths, the default amp ID, the default
' network interface and baud rate, the snapshot count, the size of the recent-file list and
' whether build options are remembered. Load copies the global values into private fields and
' controls, and the TextChanged handlers and Browse buttons keep the four path fields in step with
' their text boxes. Closing with any result other than Cancel runs a chain of checks in
' FormClosing that stops at the first failure. Only after every check passes are the values
' written back to the globals, Form1 and NetworkInterfaces.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Collections.Generic
Imports DataClasses

Public Class dlgOptions
    ''' <summary>
    ''' Working copies of the four paths. They are edited here and copied to the globals only after
    ''' FormClosing validates them, so Cancel leaves the globals untouched.
    ''' </summary>
    Dim m_TemplatePath As String
    Dim m_ProjectsPath As String
    Dim m_SpeakerSettingsPath As String
    Dim m_ProgramPath As String

    Private Sub dlgOptions_Load(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles Me.Load

        '//get the values
        m_TemplatePath = g_TEMPLATEPATH
        m_ProgramPath = g_PROGRAMPATH
        m_ProjectsPath = g_PROJECTSPATH
        m_SpeakerSettingsPath = g_SPEAKERSETTINGSPATH

        txtTemplatePath.Text = m_TemplatePath
        txtProgramPath.Text = m_ProgramPath
        txtProjectPath.Text = m_ProjectsPath
        txtSpeakerSettingsPath.Text = m_SpeakerSettingsPath

        cboAmpID.SelectedItem = g_defaultampid

        ' The interface list must be bound and selected before SetcboBaudRateState runs, because
        ' that method reads cboInterface.SelectedItem to decide whether a baud rate applies.
        cboInterface.DataSource = NetworkInterfaces.GetDefaultNetworkInterfaceList
        cboInterface.SelectedItem = NetworkInterfaces.DefaultNetworkInterface
        SetcboBaudRateState()

        ' The spinner shows one less than g_MaxSnapshots, and FormClosing adds the one back. For
        ' example, g_MaxSnapshots 11 shows 10, and saving 10 stores 11.
        spnSnapshots.Value = g_MaxSnapshots - 1
        spnMruCount.Value = Form1.m_MruList.NumberMruEntries
        txtTemplatePath.SelectAll()

        chkBuildOptions.Checked = g_RememberBuildOptions

    End Sub

    Private Sub dlgOptions_FormClosing(ByVal sender As System.Object, _
                                       ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Const MSG_CAPTION As String = "Options"

        ' Anything but Cancel, including the OK set by OK_Button_Click, runs the checks and the
        ' save.
        If Me.DialogResult <> Windows.Forms.DialogResult.Cancel Then

            ' Any exception in the checks or the save lands in the Catch, which keeps the dialog
            ' open. For example, an empty path text makes the DirectoryInfo constructor throw.
            Try
                Dim templatepath As DirectoryInfo = New DirectoryInfo(m_TemplatePath)
                Dim prgrampath As DirectoryInfo = New DirectoryInfo(m_ProgramPath)
                Dim prgramExe As FileInfo = New FileInfo(m_ProgramPath & "\IRISnet.exe") 'This should not be a hard coded value
                Dim projectspath As DirectoryInfo = New DirectoryInfo(m_ProjectsPath)
                Dim settingspath As DirectoryInfo = New DirectoryInfo(m_SpeakerSettingsPath)

                ' The checks run in a fixed order, and each Exit Sub stops at the first failure,
                ' so the user fixes one field at a time. e.Cancel keeps the dialog open, and
                ' Select puts the cursor in the offending box.
                If templatepath.Exists = False Then
                    MessageBox.Show("The project generator templates folder location you entered does not exist." & _
                                    Chr(13) & _
                                    "Please select a valid folder or create a new folder by clicking on 'Browse...'" & Chr(13) & _
                                    "and then clicking on 'Make New Folder' in the Browse For Folder dialog.", MSG_CAPTION, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    e.Cancel = True
                    txtTemplatePath.Select()
                    Exit Sub
                End If

                If prgrampath.Exists = False Then
                    MessageBox.Show("The IRIS-Net program folder location you entered does not exist." & _
                                    Chr(13) & _
                                    "Please select a valid folder.", MSG_CAPTION, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    e.Cancel = True
                    txtProgramPath.Select()
                    Exit Sub
                End If

                ' The folder existing is not enough: the executable must sit directly inside it.
                If prgramExe.Exists = False Then
                    MessageBox.Show("The IRIS-Net program folder location you entered does not contain a valid" & _
                                    Chr(13) & _
                                    "IRIS-Net application program. Please select a valid folder.", MSG_CAPTION, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    e.Cancel = True
                    txtProgramPath.Select()
                    Exit Sub
                End If

                If projectspath.Exists = False Then
                    MessageBox.Show("The IRIS-Net projects folder location you entered does not exist." & _
                                    Chr(13) & _
                                    "Please select a valid folder or create a new folder by clicking on 'Browse...'" & _
                                    Chr(13) & _
                                    "and then clicking on 'Make New Folder' in the Browse For Folder dialog.", MSG_CAPTION, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    e.Cancel = True
                    txtProjectPath.Select()
                    Exit Sub
                End If

                If settingspath.Exists = False Then
                    MessageBox.Show("The IRIS-Net speaker settings folder location you entered does not exist." & _
                                    Chr(13) & _
                                    "Please select a valid folder.", MSG_CAPTION, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    e.Cancel = True
                    txtSpeakerSettingsPath.Select()
                    Exit Sub
                End If

                ' Besides existing, the settings folder must hold at least one .sps file somewhere
                ' below one of its subfolders. Files directly inside it are not counted.
                If FindSpeakerSettingsFile(settingspath) = False Then
                    MessageBox.Show("The IRIS-Net speaker settings folder location you entered does not contain" & _
                                    Chr(13) & _
                                    "any speaker settings files. Please select a valid folder.", MSG_CAPTION, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    e.Cancel = True
                    txtSpeakerSettingsPath.Select()
                    Exit Sub
                End If

                Dim settingsDir As New DirectoryInfo(m_SpeakerSettingsPath)
                ' The saved settings root is the parent of the chosen folder; choosing
                ' C:\A\Settings stores C:\A. A drive root has no Parent, so the resulting
                ' exception is reported by the Catch.
                Dim settingsRoot As String = settingsDir.Parent.FullName.ToString
                ' Both combos are read before any global is written. A missing selection therefore
                ' throws here without leaving the options partly saved.
                Dim baudRate As String = cboBaudRate.SelectedItem.ToString
                Dim netInterface As String = cboInterface.SelectedItem.ToString

                '//save the values
                g_TEMPLATEPATH = m_TemplatePath
                g_PROGRAMPATH = m_ProgramPath
                g_PROJECTSPATH = m_ProjectsPath
                g_SPEAKERSETTINGSPATH = m_SpeakerSettingsPath
                g_SPEAKERSETTINGSROOTPATH = settingsRoot
                g_MaxSnapshots = CInt(spnSnapshots.Value) + 1
                Form1.m_MruList.NumberMruEntries = CInt(spnMruCount.Value)
                g_RememberBuildOptions = chkBuildOptions.Checked
                g_defaultampid = cboAmpID.Text

                ' The new default also becomes the current amp ID and is pushed into Form1's
                ' combo, so the main window shows it at once.
                g_ampid = g_defaultampid
                Form1.cboAmpID.SelectedItem = g_ampid

                NetworkInterfaces.DefaultBaudRate = baudRate
                NetworkInterfaces.DefaultNetworkInterface = netInterface

            Catch ex As Exception
                MessageBox.Show("One or more options have been left blank. Please give vaild entries for all options.", MSG_CAPTION, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.Cancel = True
            End Try

        End If

    End Sub

    ''' <summary>
    ''' An interface whose text starts with "N8000" or "P64" gets a disabled combo holding a single
    ''' "Not Available" item, and FormClosing then saves that text as DefaultBaudRate. Any other
    ''' interface rebinds the baud rate list and selects the saved default. DataSource is cleared
    ''' first because Items cannot be changed while a data source is bound.
    ''' </summary>
    Private Sub SetcboBaudRateState()
        If cboInterface.SelectedItem.ToString.StartsWith("N8000") _
        Or cboInterface.SelectedItem.ToString.StartsWith("P64") Then
            cboBaudRate.DataSource = Nothing
            cboBaudRate.Items.Clear()
            cboBaudRate.Items.Add("Not Available")
            cboBaudRate.SelectedIndex = 0
            cboBaudRate.Enabled = False
        Else
            cboBaudRate.DataSource = NetworkInterfaces.GetBaudRateList
            cboBaudRate.SelectedItem = NetworkInterfaces.DefaultBaudRate
            cboBaudRate.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Scans each immediate subfolder of dir, and everything beneath it through GetSpsFiles, and
    ''' returns True on the first .sps file found. Any exception is swallowed and yields False,
    ''' which FormClosing reports as a folder without settings files.
    ''' </summary>
    Private Function FindSpeakerSettingsFile(ByVal dir As DirectoryInfo) As Boolean

        Dim subDirs As DirectoryInfo()
        Dim diSubDir As DirectoryInfo
        Dim spsFiles As FileInfo()
        Dim spsFile As FileInfo

        Try
            subDirs = dir.GetDirectories()
            'For each sub-directory, get a list of files. 
            For Each diSubDir In subDirs
                spsFiles = GetSpsFiles(diSubDir)
                'List the names of all files in the specified directory.
                For Each spsFile In spsFiles
                    ' GetSpsFiles already filters by pattern. This check also excludes longer
                    ' extensions such as .spsx, which a three-letter wildcard can match.
                    If spsFile.Extension.ToLower = ".sps" Then
                        Return True
                    End If
                Next spsFile
            Next diSubDir

        Catch E As Exception
        End Try

        '//No file found
        Return False

    End Function

    ''' <summary>
    ''' Recursively gathers *.sps files from dir and all its descendants, depth first. An
    ''' UnauthorizedAccessException keeps what was already added and skips that folder's remaining
    ''' subfolders. Other exceptions propagate to FindSpeakerSettingsFile.
    ''' </summary>
    Private Function GetSpsFiles(ByVal dir As DirectoryInfo) As FileInfo()
        Dim found As New List(Of FileInfo)
        Try
            found.AddRange(dir.GetFiles("*.sps"))
            For Each subDir As DirectoryInfo In dir.GetDirectories()
                found.AddRange(GetSpsFiles(subDir))
            Next
        Catch ex As UnauthorizedAccessException
        End Try
        Return found.ToArray
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles OK_Button.Click

        ' Setting OK before Close is what makes FormClosing validate and save.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles Cancel_Button.Click

        ' Cancel makes FormClosing skip every check, so the edited fields are dropped.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub btnTemplatePath_Click(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) Handles btnTemplatePath.Click

        Dim folderBrowser As FolderBrowserDialog = New FolderBrowserDialog

        ' New folders are allowed here and for the projects folder, matching the warnings that
        ' suggest 'Make New Folder'. The program and speaker settings browsers disallow it, since
        ' those folders must already hold files.
        folderBrowser.ShowNewFolderButton = True
        ' The browser starts at the saved global, not at the current unsaved edit.
        folderBrowser.SelectedPath = g_TEMPLATEPATH
        folderBrowser.Description = "Select the default folder where you wish to store project " & _
                                    "generator templates. If the folder does not exist you can " & _
                                    "click on the 'Make New Folder' button to create it."

        If folderBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then

            ' Setting the text also fires TextChanged, which writes the same value to the field
            ' again.
            m_TemplatePath = folderBrowser.SelectedPath
            txtTemplatePath.Text = m_TemplatePath

        End If

    End Sub

    Private Sub txtPGFilePath_TextChanged(ByVal sender As System.Object, _
                                          ByVal e As System.EventArgs) Handles txtTemplatePath.TextChanged
        ' Typed edits reach the field on every change, so FormClosing validates whatever text is
        ' in the box.
        m_TemplatePath = txtTemplatePath.Text
    End Sub

    Private Sub btnProgamPath_Click(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs) Handles btnProgamPath.Click

        Dim folderBrowser As FolderBrowserDialog = New FolderBrowserDialog

        folderBrowser.ShowNewFolderButton = False
        folderBrowser.SelectedPath = g_PROGRAMPATH
        folderBrowser.Description = "Select the default IRIS-Net 'Program' folder you wish to use. " & _
                                    "This is the folder where the IRIS-Net application will be started from."

        If folderBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then
            m_ProgramPath = folderBrowser.SelectedPath
            txtProgramPath.Text = m_ProgramPath
        End If

    End Sub

    Private Sub txtProgramPath_TextChanged(ByVal sender As System.Object, _
                                           ByVal e As System.EventArgs) Handles txtProgramPath.TextChanged
        m_ProgramPath = txtProgramPath.Text
    End Sub

    Private Sub btnProjectPath_Click(ByVal sender As System.Object, _
                                     ByVal e As System.EventArgs) Handles btnProjectPath.Click

        Dim folderBrowser As FolderBrowserDialog = New FolderBrowserDialog

        folderBrowser.ShowNewFolderButton = True
        folderBrowser.SelectedPath = g_PROJECTSPATH
        folderBrowser.Description = "Select the default IRIS-Net 'Projects' folder you wish to use. " & _
                                    "This is the folder where the generated IRIS-Net project file " & _
                                    "will be saved. If the folder does not exist you can " & _
                                    "click on the 'Make New Folder' button to create it."

        If folderBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then

            m_ProjectsPath = folderBrowser.SelectedPath
            txtProjectPath.Text = m_ProjectsPath

        End If

    End Sub

    Private Sub txtProjectPath_TextChanged(ByVal sender As System.Object, _
                                           ByVal e As System.EventArgs) Handles txtProjectPath.TextChanged
        m_ProjectsPath = txtProjectPath.Text
    End Sub

    Private Sub btnSpeakerSettingsPath_Click(ByVal sender As System.Object, _
                                             ByVal e As System.EventArgs) Handles btnSpeakerSettingsPath.Click

        Dim folderBrowser As FolderBrowserDialog = New FolderBrowserDialog

        folderBrowser.ShowNewFolderButton = False
        folderBrowser.SelectedPath = g_SPEAKERSETTINGSPATH
        folderBrowser.Description = "Select the IRIS-Net 'Speaker Settings' folder you wish to use. " & _
                                    "This is the folder where speaker settings are stored"

        If folderBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then

            m_SpeakerSettingsPath = folderBrowser.SelectedPath
            txtSpeakerSettingsPath.Text = m_SpeakerSettingsPath

        End If

    End Sub

    Private Sub txtSpeakerSettingsPath_TextChanged(ByVal sender As System.Object, _
                                                   ByVal e As System.EventArgs) Handles txtSpeakerSettingsPath.TextChanged
        m_SpeakerSettingsPath = txtSpeakerSettingsPath.Text
    End Sub

    Private Sub spnSnapshots_GotFocus(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) Handles spnSnapshots.GotFocus
        ' Selects the shown digits on focus so that typing replaces the number instead of
        ' appending to it. The MRU spinner below does the same with two characters.
        spnSnapshots.Select(0, 3)
    End Sub

    Private Sub spnMruCount_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles spnMruCount.GotFocus
        spnMruCount.Select(0, 2)
    End Sub

    ''' <summary>
    ''' SelectionChangeCommitted fires only for user choices, not for the selection made in code
    ''' during Load, which is why Load calls SetcboBaudRateState itself.
    ''' </summary>
    Private Sub cboInterface_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboInterface.SelectionChangeCommitted
        SetcboBaudRateState()
    End Sub

End Class

' Holds the application-wide state in one module: install-based folder paths, default amplifier
' and network settings, device and group collections, undo and selection stacks, and the build
' error list. The folder paths are all built from one install folder, which GetProgramFilesFolder
' looks up in the registry when the module is first used. SelectedObjects and SelectedGroupObjects
' hold the current grid selection as row indices.
Imports System
Imports DataClasses
Imports System.Windows.Forms
Imports System.Collections.Specialized
Imports System.Security
Imports System.IO

''' <summary>
''' Row indices of the currently selected amplifier rows; g_SelectedObjects holds the live instance.
''' </summary>
Public Class SelectedObjects
    Public SelectedAmpRowIndex As New ArrayList
End Class
''' <summary>
''' Pairs the text of a selected group node with the row indices selected under it.
''' </summary>
Public Class SelectedGroupObjects
    Public SelectedGroupNode As String
    Public SelectedGroupRowIndex As New ArrayList
End Class
Module GlobalVariables
    ''' <summary>
    ''' Declared before the path fields because module fields are initialised in declaration order,
    ''' so every path below reuses this single registry lookup.
    ''' </summary>
    Private programFilesFolderPath As String = GetProgramFilesFolder()
    Public g_SPEAKERSETTINGSPATH As String = programFilesFolderPath & "\Speaker Settings"
    Public g_SPEAKERSETTINGSROOTPATH As String = programFilesFolderPath
    Public g_PRESETPATH As String = programFilesFolderPath
    Public g_PROJECTSPATH As String = programFilesFolderPath & "\Projects"
    Public g_PROGRAMPATH As String = programFilesFolderPath
    Public g_TEMPLATEPATH As String = programFilesFolderPath & "\Projects"


    Public g_projectfilename As String = "Untitled"
    Public g_PresetTitle As String = "Untitled Preset"
    Public g_MAXAMPS As Integer = 250
    Public g_numampsadded As Integer = 1
    Public g_totalamps As Integer = 0
    Public g_defaultbaudrate As String
    Public g_baudrate As String = "125 kBit/s"
    Public g_defaultnet As String
    Public g_net As String = "UCC1"
    Public g_peakcan_1 As String = "PEAKCAN_1"
    Public g_peakcan As String = "PEAKCAN"
    Public g_speakerorpreset As String = "speaker"
    Public g_ampid As String = "P3000RL"
    Public g_defaultampid As String
    Public g_RCMDeviceNumber As Integer = 1
    Public g_address As Integer = 1
    Public g_powerdelay As Decimal = 150
    Public g_RCMDeviceCollection As New RCMDeviceCollection
    Public g_MergeRCMDeviceCollection As New RCMDeviceCollection
    Public g_dirtyflag As Boolean = False
    Public g_ftptc As Boolean = False
    Public g_ftaddc As Boolean = False
    Public g_ftanc As Boolean = False
    Public g_ftianc As Boolean = False
    Public g_ftibnc As Boolean = False
    Public g_ftoanc As Boolean = False
    Public g_ftobnc As Boolean = False
    Public g_GroupName As String
    Public g_usergroups As New GroupCollection
    Public g_MergeUsergroups As New GroupCollection
    Public g_RCM24speakergroups As New GroupCollection
    Public g_RCM26speakergroups As New GroupCollection
    Public g_speakergroups As New GroupCollection
    Public g_xlocation As Integer = 0
    Public g_ylocation As Integer = 40
    Public g_selectedtreenode As New TreeNode
    Public g_lastnode As New TreeNode
    Public g_systemblocknumber As Integer = 1
    Public g_SelectedRows As DataGridViewSelectedRowCollection
    Public g_RememberBuildOptions As Boolean = True
    Public g_ButtonCounter As Integer = 1
    Public g_TextboxCounter As Integer = 1
    Public g_IncludeOutputA As Boolean
    Public g_IncludeOutputB As Boolean

    ''' <summary>
    ''' Microsoft.VisualBasic.Collection is one-based and untyped, so items in these stacks are
    ''' indexed from 1 and must be cast when read back.
    ''' </summary>
    Public g_UndoStack As New Microsoft.VisualBasic.Collection
    Public g_SelectedObjects As New SelectedObjects
    Public g_SelectedGroupObjects As New SelectedGroupObjects
    Public g_SelectedObjectsStack As New Microsoft.VisualBasic.Collection
    Public g_SelectedGroupObjectsStack As New Microsoft.VisualBasic.Collection
    Public g_MaxSnapshots As Integer = 10
    Public g_CurrentSnapshot As Integer = 0
    Public g_SelectionChangedFlag As Boolean = False

    Public g_NodeLabel As String
    Public g_ProjectFile As New ProjectFile
    Public g_BuildErrorList As New StringCollection

    ''' <summary>
    ''' Members take the values 0 through 12 in declaration order, with devicenum as 0 and net as
    ''' 12, so reordering them changes every value taken from this enum.
    ''' </summary>
    Public Enum dgvColumns
        devicenum
        address
        ampid
        name
        inputaname
        outputaroute
        outputaname
        outputaspeakersettings
        inputbname
        outputbroute
        outputbname
        outputbspeakersettings
        net
    End Enum

    Public Const SCREENWIDTHMARGIN As Integer = 24
    Public Const SCREENHEIGHTMARGIN As Integer = 180

    ''' <summary>
    ''' Starts from a fixed default path, then checks the native registry key and after that the
    ''' Wow6432Node key, which is where 32-bit installs are redirected on 64-bit Windows. The first
    ''' key that has an "Install Path" value wins. GetValue returns Nothing when the key or value is
    ''' absent, so missing keys fall through without throwing.
    ''' </summary>
    Private Function GetProgramFilesFolder() As String
        Dim folderPath As String = "C:\Program Files\LANSAVEX Audio\IRIS-Net"
        Try

            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\LANSAVEX Audio\IRIS-Net", "Install Path", Nothing) IsNot Nothing Then
                ' The GetValue check above has already shown that the key and value exist, so
                ' OpenSubKey is expected to find the key here.
                folderPath = My.Computer.Registry.LocalMachine.OpenSubKey("Software\LANSAVEX Audio\IRIS-Net").GetValue("Install Path").ToString
                Return folderPath
            ElseIf My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\LANSAVEX Audio\IRIS-Net", "Install Path", Nothing) IsNot Nothing Then
                folderPath = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\LANSAVEX Audio\IRIS-Net").GetValue("Install Path").ToString
                Return folderPath
            End If
        Catch ex As Exception
            Try
                folderPath = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\LANSAVEX Audio\IRIS Net"
                Return folderPath
            Catch exx As Exception
                Return folderPath
            End Try
        End Try
        ' Reached when neither registry key has an install path.
        Return folderPath
    End Function


End Module

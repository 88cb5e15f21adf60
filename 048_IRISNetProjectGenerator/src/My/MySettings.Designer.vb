Option Strict On
Option Explicit On

Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DefaultProjectsPath() As String
            Get
                Return CType(Me("DefaultProjectsPath"),String)
            End Get
            Set
                Me("DefaultProjectsPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DefaultSpeakerSettingsPath() As String
            Get
                Return CType(Me("DefaultSpeakerSettingsPath"),String)
            End Get
            Set
                Me("DefaultSpeakerSettingsPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("21")>  _
        Public Property DefaultMaxSnapshots() As Integer
            Get
                Return CType(Me("DefaultMaxSnapshots"),Integer)
            End Get
            Set
                Me("DefaultMaxSnapshots") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("P3000RL")>  _
        Public Property DefaultAmpID() As String
            Get
                Return CType(Me("DefaultAmpID"),String)
            End Get
            Set
                Me("DefaultAmpID") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("125 kBit/s")>  _
        Public Property DefaultBaudRate() As String
            Get
                Return CType(Me("DefaultBaudRate"),String)
            End Get
            Set
                Me("DefaultBaudRate") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("UCC1")>  _
        Public Property DefaultNet() As String
            Get
                Return CType(Me("DefaultNet"),String)
            End Get
            Set
                Me("DefaultNet") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DefaultProgramPath() As String
            Get
                Return CType(Me("DefaultProgramPath"),String)
            End Get
            Set
                Me("DefaultProgramPath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property DefaultTemplatePath() As String
            Get
                Return CType(Me("DefaultTemplatePath"),String)
            End Get
            Set
                Me("DefaultTemplatePath") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("4")>  _
        Public Property DefaultMruCount() As Integer
            Get
                Return CType(Me("DefaultMruCount"),Integer)
            End Get
            Set
                Me("DefaultMruCount") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultBuildOptions() As Boolean
            Get
                Return CType(Me("DefaultBuildOptions"),Boolean)
            End Get
            Set
                Me("DefaultBuildOptions") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultIncludeGroups() As Boolean
            Get
                Return CType(Me("DefaultIncludeGroups"),Boolean)
            End Get
            Set
                Me("DefaultIncludeGroups") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultIncludeSystemBlocks() As Boolean
            Get
                Return CType(Me("DefaultIncludeSystemBlocks"),Boolean)
            End Get
            Set
                Me("DefaultIncludeSystemBlocks") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultIncludeControlLayers() As Boolean
            Get
                Return CType(Me("DefaultIncludeControlLayers"),Boolean)
            End Get
            Set
                Me("DefaultIncludeControlLayers") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultCANorMutePanel() As Boolean
            Get
                Return CType(Me("DefaultCANorMutePanel"),Boolean)
            End Get
            Set
                Me("DefaultCANorMutePanel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultMemoryPanel() As Boolean
            Get
                Return CType(Me("DefaultMemoryPanel"),Boolean)
            End Get
            Set
                Me("DefaultMemoryPanel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultSupervisionPanel() As Boolean
            Get
                Return CType(Me("DefaultSupervisionPanel"),Boolean)
            End Get
            Set
                Me("DefaultSupervisionPanel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultAmpLevelPanels() As Boolean
            Get
                Return CType(Me("DefaultAmpLevelPanels"),Boolean)
            End Get
            Set
                Me("DefaultAmpLevelPanels") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultAmpTrimPanels() As Boolean
            Get
                Return CType(Me("DefaultAmpTrimPanels"),Boolean)
            End Get
            Set
                Me("DefaultAmpTrimPanels") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultAmpDelayPanels() As Boolean
            Get
                Return CType(Me("DefaultAmpDelayPanels"),Boolean)
            End Get
            Set
                Me("DefaultAmpDelayPanels") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultIncludeSupervisionLayer() As Boolean
            Get
                Return CType(Me("DefaultIncludeSupervisionLayer"),Boolean)
            End Get
            Set
                Me("DefaultIncludeSupervisionLayer") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultBasicSupervisionPanel() As Boolean
            Get
                Return CType(Me("DefaultBasicSupervisionPanel"),Boolean)
            End Get
            Set
                Me("DefaultBasicSupervisionPanel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DefaultDetailedSupervisionPanel() As Boolean
            Get
                Return CType(Me("DefaultDetailedSupervisionPanel"),Boolean)
            End Get
            Set
                Me("DefaultDetailedSupervisionPanel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DefaultFullScreen() As Boolean
            Get
                Return CType(Me("DefaultFullScreen"),Boolean)
            End Get
            Set
                Me("DefaultFullScreen") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultEnableMouse() As Boolean
            Get
                Return CType(Me("DefaultEnableMouse"),Boolean)
            End Get
            Set
                Me("DefaultEnableMouse") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Use current display settings")>  _
        Public Property DefaultScreenResolution() As String
            Get
                Return CType(Me("DefaultScreenResolution"),String)
            End Get
            Set
                Me("DefaultScreenResolution") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultIncludeLevelMute() As Boolean
            Get
                Return CType(Me("DefaultIncludeLevelMute"),Boolean)
            End Get
            Set
                Me("DefaultIncludeLevelMute") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultSystemMutePanel() As Boolean
            Get
                Return CType(Me("DefaultSystemMutePanel"),Boolean)
            End Get
            Set
                Me("DefaultSystemMutePanel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DefaultCANPanel() As Boolean
            Get
                Return CType(Me("DefaultCANPanel"),Boolean)
            End Get
            Set
                Me("DefaultCANPanel") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property DefaultAmpEQPanels() As Boolean
            Get
                Return CType(Me("DefaultAmpEQPanels"),Boolean)
            End Get
            Set
                Me("DefaultAmpEQPanels") = value
            End Set
        End Property
    End Class
End Namespace

Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' A project generator template (.dsg text): the interfaces, amplifiers and groups of a project,
''' kept as XmlSerializer XML.
''' </summary>
<Serializable()> _
Public Class ProjectFile
    Public baudrate As String = ""
    Public net As String = ""
    Public presettitle As String = ""
    Public NetworkInterfaceCollection As New NetworkInterfaceCollection
    Public RCMDeviceCollection As New RCMDeviceCollection
    Public UserGroupsCollection As New GroupCollection
    <XmlIgnore()> Public TempPath As String = ""

    Private Shared m_Serializer As New XmlSerializer(GetType(ProjectFile))
    Private Shared m_SerializerWithoutN8000Data As XmlSerializer = CreateSerializerWithoutN8000Data()

    Private Shared Function CreateSerializerWithoutN8000Data() As XmlSerializer
        Dim ignoreData As New XmlAttributeOverrides
        ignoreData.Add(GetType(N8000cfg), "DataToString", New XmlAttributes With {.XmlIgnore = True})
        Return New XmlSerializer(GetType(ProjectFile), ignoreData)
    End Function

    ''' <summary>
    ''' Reads a project from its text and links each device to its interface again.
    ''' </summary>
    Public Function LoadFromStream(ByVal stream As String) As ProjectFile
        Dim project As ProjectFile = CType(m_Serializer.Deserialize(New StringReader(stream)), ProjectFile)
        project.TempPath = Me.TempPath
        project.RCMDeviceCollection.LinkInterfaces(project.NetworkInterfaceCollection)
        Return project
    End Function

    ''' <summary>
    ''' The project as text; with IgnoreN8000CfgData the interfaces' configuration text is left
    ''' out (it is saved beside the project as one .ds file per interface).
    ''' </summary>
    Public Function SerializeProjectFile(ByVal IgnoreN8000CfgData As Boolean) As String
        RCMDeviceCollection.LinkIndexes(NetworkInterfaceCollection)
        Dim writer As New StringWriter
        If IgnoreN8000CfgData Then
            m_SerializerWithoutN8000Data.Serialize(writer, Me)
        Else
            m_Serializer.Serialize(writer, Me)
        End If
        Return writer.ToString
    End Function

    ''' <summary>
    ''' Takes the devices and groups of another project. Its interfaces join the current list
    ''' unless one of the same name is there already, which its devices then use.
    ''' </summary>
    Public Sub MergeFromStream(ByVal stream As String, ByVal filePath As String)
        Dim merged As ProjectFile = LoadFromStream(stream)
        For Each ni As NetworkInterface In merged.NetworkInterfaceCollection
            Dim existing As NetworkInterface = NetworkInterfaces.GetNetworkInterface(ni.InterfaceName)
            If existing Is Nothing Then
                If ni.N8000cfg IsNot Nothing AndAlso ni.N8000cfg.UseCfg Then
                    ni.GetDeviceDataFromPGFile(filePath)
                    Dim zip As New ZipHandler
                    If zip.IsZipFile(filePath) Then zip.UnzipSubfolderToDisc(filePath, ni.InterfaceName, ni.InterfaceName, TempPath)
                End If
                NetworkInterfaces.Add(ni)
                existing = ni
            End If
            For Each device As RCMDevice In merged.RCMDeviceCollection
                If device.networkinterface Is ni Then device.networkinterface = existing
            Next
        Next
        RCMDeviceCollection = merged.RCMDeviceCollection
        UserGroupsCollection = merged.UserGroupsCollection
    End Sub
End Class

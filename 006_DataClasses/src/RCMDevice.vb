' Holds one amplifier's settings, plus a collection of them that sorts by device number and
' converts to and from XML. The interface object is not serialized, so LinkIndexes writes each
' device's interface position into interfaceindex before saving. LinkInterfaces turns those
' positions back into objects after loading. Both must use the same interface list in the same
' order.
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' One amplifier (RCM24 or RCM26) of a project. The interface is stored as its index in the
''' project's interface list (interfaceindex), and linked back to the object on load.
''' </summary>
<Serializable()> _
Public Class RCMDevice
    Public devicenumber As Integer
    Public address As String = ""
    Public ampid As String = ""
    Public devicetype As String = ""
    Public name As String = ""
    Public inputaname As String = ""
    Public inputbname As String = ""
    Public outputaroute As String = "IN A"
    Public outputbroute As String = "IN B"
    Public outputaname As String = ""
    Public outputbname As String = ""
    Public outputaspeakersettings As String = "Linear"
    Public outputbspeakersettings As String = "Linear"
    Public outputaspeakersettingspath As String = ""
    Public outputbspeakersettingspath As String = ""
    Public outputaspeaker As String = ""
    Public outputbspeaker As String = ""
    Public outputasystemblock As Integer
    Public outputbsystemblock As Integer
    ''' <summary>
    ''' Not written to XML; interfaceindex carries it instead, so it is Nothing after deserializing
    ''' until LinkInterfaces runs.
    ''' </summary>
    <XmlIgnore()> Public networkinterface As NetworkInterface
    ''' <summary>
    ''' -1 means no interface.
    ''' </summary>
    Public interfaceindex As Integer = -1
    Public preset As String = ""
End Class

<Serializable()> _
Public Class RCMDeviceCollection
    Inherits GenericCollectionBase(Of RCMDevice)

    ''' <summary>
    ''' Orders the devices by device number.
    ''' </summary>
    Public Sub Sort()
        ' List.Sort is not stable, so devices with equal numbers may change their relative order.
        Dim list As New List(Of RCMDevice)(Me)
        list.Sort(Function(a, b) a.devicenumber.CompareTo(b.devicenumber))
        Me.Clear()
        For Each device As RCMDevice In list
            Me.Add(device)
        Next
    End Sub

    ''' <summary>
    ''' The devices as XML text (the clipboard format); interfaces travel as indexes into
    ''' NetworkInterfaces.NetworkInterfaceList.
    ''' </summary>
    Public Property Serialize() As String
        Get
            ' Indexes are refreshed first so they match the current objects and list order.
            LinkIndexes(NetworkInterfaces.NetworkInterfaceList)
            Dim writer As New StringWriter
            Dim serializer As New XmlSerializer(GetType(RCMDeviceCollection))
            serializer.Serialize(writer, Me)
            Return writer.ToString
        End Get
        Set(ByVal value As String)
            Dim serializer As New XmlSerializer(GetType(RCMDeviceCollection))
            Dim read As RCMDeviceCollection = CType(serializer.Deserialize(New StringReader(value)), RCMDeviceCollection)
            ' The devices that were read replace the whole content rather than being added to it.
            Me.Clear()
            For Each device As RCMDevice In read
                Me.Add(device)
            Next
            LinkInterfaces(NetworkInterfaces.NetworkInterfaceList)
        End Set
    End Property

    Friend Sub LinkIndexes(ByVal interfaces As NetworkInterfaceCollection)
        For Each device As RCMDevice In Me
            ' IndexOf yields -1 when the device's interface is not in the given list.
            device.interfaceindex = If(device.networkinterface Is Nothing, -1, interfaces.IndexOf(device.networkinterface))
        Next
    End Sub

    Friend Sub LinkInterfaces(ByVal interfaces As NetworkInterfaceCollection)
        For Each device As RCMDevice In Me
            ' Out-of-range indexes become Nothing, e.g. index 2 when there are only two interfaces
            ' (0 and 1), or the -1 default.
            If device.interfaceindex >= 0 AndAlso device.interfaceindex < interfaces.Count Then
                device.networkinterface = interfaces(device.interfaceindex)
            Else
                device.networkinterface = Nothing
            End If
        Next
    End Sub
End Class

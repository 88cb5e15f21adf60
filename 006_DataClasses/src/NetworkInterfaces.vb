Imports System.Drawing
Imports System.IO

''' <summary>
''' The project's list of network (CAN) interfaces and the defaults for new ones, shared by the
''' whole program. An instance held WithEvents receives the change events.
''' </summary>
Public Class NetworkInterfaces

    Public Shared Event BaseCollectionChanged()
    Public Shared Event NetworkInterfaceListChanged()
    Public Shared Event DefaultNetworkBaudRateChanged()
    Public Shared Event DefaultNetworkInterfaceChanged()

    Private Shared m_NetworkInterfaceList As New NetworkInterfaceCollection
    Private Shared m_DefaultNetworkInterfaceList As New DefaultNetworkInterfaceCollection
    Private Shared m_DefaultBaudRate As String = "125 kBit/s"
    Private Shared m_DefaultNetworkInterface As String = "USB CAN Interface"
    Private Shared m_TempPath As String = ""

    Public Shared Property NetworkInterfaceList() As NetworkInterfaceCollection
        Get
            Return m_NetworkInterfaceList
        End Get
        Set(ByVal value As NetworkInterfaceCollection)
            m_NetworkInterfaceList = value
            OnNetworkInterfaceListChanged()
        End Set
    End Property

    Public Shared Property TempPath() As String
        Get
            Return m_TempPath
        End Get
        Set(ByVal value As String)
            m_TempPath = value
        End Set
    End Property

    Public Shared Property DefaultBaudRate() As String
        Get
            Return m_DefaultBaudRate
        End Get
        Set(ByVal value As String)
            m_DefaultBaudRate = value
            RaiseEvent DefaultNetworkBaudRateChanged()
        End Set
    End Property

    ''' <summary>
    ''' An interface type; old codes such as "UCC1" are taken as their type, as NetworkInterface does.
    ''' </summary>
    Public Shared Property DefaultNetworkInterface() As String
        Get
            Return m_DefaultNetworkInterface
        End Get
        Set(ByVal value As String)
            m_DefaultNetworkInterface = New NetworkInterface(value, m_DefaultBaudRate).InterfaceType
            RaiseEvent DefaultNetworkInterfaceChanged()
        End Set
    End Property

    ''' <summary>
    ''' The interface types known, each with the prefix of the names given to its interfaces.
    ''' </summary>
    Public Shared ReadOnly Property DefaultNetworkInterfaceList() As DefaultNetworkInterfaceCollection
        Get
            Return m_DefaultNetworkInterfaceList
        End Get
    End Property

    ''' <summary>
    ''' Room the interfaces take at the top of the first layer: 59x34 for each.
    ''' </summary>
    Public Shared ReadOnly Property GetSize() As Size
        Get
            Return New Size(59, 34 * Math.Max(1, m_NetworkInterfaceList.Count))
        End Get
    End Property

    Public Shared Function GetDefaultNetworkInterfaceList() As IList
        If m_DefaultNetworkInterfaceList.Count = 0 Then
            m_DefaultNetworkInterfaceList.Add(New DefaultNetworkInterface("USB CAN Interface", "UCC"))
            m_DefaultNetworkInterfaceList.Add(New DefaultNetworkInterface("PCI CAN Interface", "PCC"))
            m_DefaultNetworkInterfaceList.Add(New DefaultNetworkInterface("PCMCIA CAN Interface", "PCCARD"))
            m_DefaultNetworkInterfaceList.Add(New DefaultNetworkInterface("N8000 CAN Interface", "N8000_"))
            m_DefaultNetworkInterfaceList.Add(New DefaultNetworkInterface("P64 CAN Interface", "P64_"))
            m_DefaultNetworkInterfaceList.Add(New DefaultNetworkInterface("ETHERCAN Interface", "ECC"))
        End If
        Return m_DefaultNetworkInterfaceList.ToList
    End Function

    Public Shared Function GetBaudRateList() As List(Of String)
        Return New List(Of String)(New String() {"10 kBit/s", "20 kBit/s", "62.5 kBit/s", "125 kBit/s", "250 kBit/s", "500 kBit/s"})
    End Function

    ''' <summary>
    ''' The names of the project's interfaces.
    ''' </summary>
    Public Shared Function GetNetworkInterfaceList() As IList
        Return m_NetworkInterfaceList.ToList
    End Function

    ''' <summary>
    ''' The type's name prefix with the lowest number not in use, e.g. "UCC1", then "UCC2".
    ''' </summary>
    Public Shared Function GetUniqueInterfaceName(ByVal Interface_Type As String) As String
        Dim prefix As String = Interface_Type
        GetDefaultNetworkInterfaceList()
        For Each item As DefaultNetworkInterface In m_DefaultNetworkInterfaceList
            If item.InterfaceType = Interface_Type Then prefix = item.InterfaceName
        Next
        Dim index As Integer = 1
        While m_NetworkInterfaceList.Contains(prefix & index.ToString)
            index += 1
        End While
        Return prefix & index.ToString
    End Function

    ''' <summary>
    ''' The prefix with the lowest number no interface uses as hardware connection, e.g. "PEAKCAN_1".
    ''' </summary>
    Public Shared Function GetUniqueHardwareConnection(ByVal prefix As String) As String
        Dim index As Integer = 1
        Do
            Dim used As Boolean = False
            For Each ni As NetworkInterface In m_NetworkInterfaceList
                If ni.HardwareConnection = prefix & index.ToString Then used = True
            Next
            If Not used Then Return prefix & index.ToString
            index += 1
        Loop
    End Function

    Public Shared Function Add(ByVal Network_Interface As NetworkInterface) As Integer
        Dim index As Integer = m_NetworkInterfaceList.Add(Network_Interface)
        OnNetworkInterfaceListChanged()
        Return index
    End Function

    Public Shared Function Add(ByVal Interface_Type As String, ByVal Baud_Rate As String) As Integer
        Return Add(New NetworkInterface(Interface_Type, Baud_Rate))
    End Function

    Public Shared Sub Remove(ByVal Interface_Name As String)
        Dim ni As NetworkInterface = m_NetworkInterfaceList.GetNetworkInterface(Interface_Name)
        If ni IsNot Nothing Then
            m_NetworkInterfaceList.Remove(ni)
            OnNetworkInterfaceListChanged()
        End If
    End Sub

    ''' <summary>
    ''' Puts the list back to the given interfaces.
    ''' </summary>
    Public Shared Sub Reset(ByVal Original As NetworkInterfaceCollection)
        m_NetworkInterfaceList.Clear()
        For Each ni As NetworkInterface In Original
            m_NetworkInterfaceList.Add(ni)
        Next
        OnNetworkInterfaceListChanged()
    End Sub

    Public Shared Function GetNetworkInterface(ByVal Interface_Name As String) As NetworkInterface
        Return m_NetworkInterfaceList.GetNetworkInterface(Interface_Name)
    End Function

    ''' <summary>
    ''' Folder of the interface's configuration source file, or Nothing when it has none.
    ''' </summary>
    Public Shared Function GetDirectory(ByVal Network_Interface As NetworkInterface) As String
        If Network_Interface Is Nothing OrElse Network_Interface.N8000cfg Is Nothing OrElse String.IsNullOrEmpty(Network_Interface.N8000cfg.SourceFile) Then Return Nothing
        Return Path.GetDirectoryName(Network_Interface.N8000cfg.SourceFile)
    End Function

    Public Shared Sub Sort()
        m_NetworkInterfaceList.Sort()
        OnNetworkInterfaceListChanged()
    End Sub

    Public Shared Function IndexOf(ByVal Network_Interface As NetworkInterface) As Integer
        Return m_NetworkInterfaceList.IndexOf(Network_Interface)
    End Function

    Public Shared Sub OnNetworkInterfaceListChanged()
        RaiseEvent BaseCollectionChanged()
        RaiseEvent NetworkInterfaceListChanged()
    End Sub

    ''' <summary>
    ''' Writes each interface into main.ds, one under the other from (x, y): a CAN driver for
    ''' PEAK and ETHERCAN interfaces; for an N8000/P64 interface with an embedded configuration,
    ''' that configuration laid out by BuildDeviceSettings. Returns where the next item starts.
    ''' </summary>
    Public Shared Function GenerateInterfaceData(ByVal sw As StreamWriter, ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer) As Point
        Dim dcsList As New DCScfgList
        For Each ni As NetworkInterface In m_NetworkInterfaceList
            If ni.N8000cfg IsNot Nothing AndAlso ni.N8000cfg.UseCfg AndAlso Not ni.N8000cfg.EmptyCfg AndAlso ni.N8000cfg.Data IsNot Nothing Then
                ni.DCSCfgList = dcsList
                Dim p As Point = ni.BuildDeviceSettings(layer, x, y)
                sw.Write(ni.N8000cfg.Data.ToString)
                x = p.X : y = p.Y
            Else
                sw.WriteLine("control=0x00000000 " & ni.HardwareType & " """ & ni.HardwareConnection & """ 0x54000000 " & x & "," & y & ",59x34")
                sw.WriteLine(ni.HardwareConnection & "*baudrate=" & ni.BaudRate)
                sw.WriteLine(ni.HardwareConnection & "*caption=" & ni.InterfaceName)
                sw.WriteLine(ni.HardwareConnection & "*layer=" & layer.ToString)
                sw.WriteLine(ni.HardwareConnection & "*connection=" & ni.InterfaceConnection)
                y += 34
            End If
        Next
        Return New Point(x, y)
    End Function

    ''' <summary>
    ''' Loads the configuration text of each interface that uses one from the project archive.
    ''' </summary>
    Public Shared Sub ReadN8000CfgDataFromFile(ByVal FilePath As String)
        For Each ni As NetworkInterface In m_NetworkInterfaceList
            If ni.N8000cfg IsNot Nothing AndAlso ni.N8000cfg.UseCfg Then ni.GetDeviceDataFromPGFile(FilePath)
        Next
    End Sub

    ''' <summary>
    ''' Saves the configuration text of each interface that uses one as &lt;InterfaceName&gt;.ds in
    ''' the folder (given with a trailing separator).
    ''' </summary>
    Public Shared Sub WriteN8000CfgDataToFile(ByVal FilePath As String)
        For Each ni As NetworkInterface In m_NetworkInterfaceList
            If ni.N8000cfg IsNot Nothing AndAlso ni.N8000cfg.UseCfg AndAlso ni.N8000cfg.Data IsNot Nothing Then ni.SaveDeviceDataToPGFile(FilePath)
        Next
    End Sub

End Class

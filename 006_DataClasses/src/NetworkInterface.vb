' Models one CAN network interface setting and a name-ordered collection of such settings. The
' typed constructor and EditInterface first normalize the requested type and baud rate against the
' NetworkInterfaces defaults. CreateNew then picks the hardware type and connection, and
' SetNewValues stores them with a fresh N8000cfg. For N8000 devices the configuration text flows
' in order: GetDeviceList lists the devices in a zipped IRISNet file's main.ds, and
' GetDeviceDataFromIRISNetFile copies the chosen device's lines into N8000cfg.Data.
' BuildDeviceSettings then renames and lays out those lines, and the PG file methods read or write
' Data as "<InterfaceName>.ds". BuildDeviceSettings needs DCSCfgList to be assigned first, because
' it records new DCS and PWS names there.
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Xml.Serialization
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Marked serializable; DCSCfgList and TempPath carry XmlIgnore, so XML serialization stores the
''' other public properties, including N8000cfg, but not those two.
''' </summary>
<Serializable()> _
Public Class NetworkInterface : Implements IComparable

    Private m_InterfaceType As String = ""
    Private m_InterfaceName As String = ""
    ''' <summary>
    ''' The default matches the value SetNewValues writes, so objects made by the parameterless
    ''' constructor and by CreateNew start with the same connection.
    ''' </summary>
    Private m_InterfaceConnection As String = "NCPDLL_1"
    Private m_BaudRate As String = ""
    Private m_HardwareType As String = ""
    Private m_HardwareConnection As String = ""
    Private m_Description As String = ""
    Private m_SourceDescription As String = ""
    ''' <summary>
    ''' Stays Nothing after the parameterless constructor until it is set, so methods that read
    ''' N8000cfg need it assigned first.
    ''' </summary>
    Private m_N8000cfg As N8000cfg
    ''' <summary>
    ''' Not created by any constructor here; it must be assigned through DCSCfgList before
    ''' BuildDeviceSettings runs, since that method adds entries to it.
    ''' </summary>
    Private m_DCScfgList As DCScfgList
    Private m_TempPath As String = ""

#Region "Events"

    Public Event DataChanged()

#End Region

#Region "Properties"

    Public Property InterfaceType() As String
        Get
            Return m_InterfaceType
        End Get
        Set(ByVal value As String)
            If value <> m_InterfaceType Then
                m_InterfaceType = value
            End If
        End Set
    End Property

    Public Property InterfaceName() As String
        Get
            Return m_InterfaceName
        End Get
        Set(ByVal value As String)
            If value <> m_InterfaceName Then
                m_InterfaceName = value
            End If
        End Set
    End Property

    Public Property InterfaceConnection() As String
        Get
            Return m_InterfaceConnection
        End Get
        Set(ByVal value As String)
            m_InterfaceConnection = value
        End Set
    End Property

    Public Property BaudRate() As String
        Get
            Return m_BaudRate
        End Get
        Set(ByVal value As String)
            If value <> m_BaudRate Then
                m_BaudRate = value
            End If
        End Set
    End Property

    Public Property HardwareType() As String
        Get
            Return m_HardwareType
        End Get
        Set(ByVal value As String)
            m_HardwareType = value
        End Set
    End Property

    Public Property HardwareConnection() As String
        Get
            Return m_HardwareConnection
        End Get
        Set(ByVal value As String)
            m_HardwareConnection = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            If value <> m_Description Then
                m_Description = value
            End If
        End Set
    End Property

    Public Property SourceDescription() As String
        Get
            Return m_SourceDescription
        End Get
        Set(ByVal value As String)
            If value <> m_SourceDescription Then
                m_SourceDescription = value
            End If
        End Set
    End Property

    Public Property N8000cfg() As N8000cfg
        Get
            Return m_N8000cfg
        End Get
        Set(ByVal value As N8000cfg)
            m_N8000cfg = value
        End Set
    End Property

    <XmlIgnore()> Public Property DCSCfgList() As DCScfgList
        Get
            Return m_DCScfgList
        End Get
        Set(ByVal Value As DCScfgList)
            m_DCScfgList = Value
        End Set
    End Property

    <XmlIgnore()> Public Property TempPath() As String
        Get
            Return m_TempPath
        End Get
        Set(ByVal value As String)
            m_TempPath = value
        End Set
    End Property


#End Region

#Region "Constructor Methods"

    ''' <summary>
    ''' Initializes a new Empty NetworkInterface.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new NetworkInterface as a deepcopy of an existing NetworkInterface object.
    ''' </summary>
    ''' <param name="NetworkInterface">The NetworkInterface Values to assign to the new NetworkInterface.</param>
    Public Sub New(ByVal NetworkInterface As NetworkInterface)
        ' Copies plain values through the properties; DCSCfgList and TempPath are not copied and
        ' stay at their defaults.
        Me.InterfaceType = NetworkInterface.InterfaceType
        Me.InterfaceName = NetworkInterface.InterfaceName
        Me.InterfaceConnection = NetworkInterface.InterfaceConnection
        Me.BaudRate = NetworkInterface.BaudRate
        Me.HardwareType = NetworkInterface.HardwareType
        Me.HardwareConnection = NetworkInterface.HardwareConnection
        Me.Description = NetworkInterface.Description
        Me.SourceDescription = NetworkInterface.SourceDescription
        ' Builds a new N8000cfg from the source's one through its copy constructor, so the copy
        ' gets its own configuration object and does not share the source's.
        Me.N8000cfg = New N8000cfg(NetworkInterface.N8000cfg)
    End Sub

    ''' <summary>
    ''' Initializes a new NetworkInterface and assigns the selected InterfaceType To the objects Configuration values.
    ''' </summary>
    ''' <param name="Interface_Type">The Interface type To set.</param>
    ''' <param name="Baud_Rate">The Baud rate To Set.</param>
    Public Sub New(ByVal Interface_Type As String, ByVal Baud_Rate As String)
        ' Loads the default interface list only when it is empty, so the membership test below has
        ' something to check against.
        If NetworkInterfaces.DefaultNetworkInterfaceList.Count = 0 Then
            NetworkInterfaces.GetDefaultNetworkInterfaceList()
        End If
        ' A baud rate not in the allowed list falls back to the default, e.g. "Foo" becomes
        ' NetworkInterfaces.DefaultBaudRate.
        If Not NetworkInterfaces.GetBaudRateList.Contains(Baud_Rate) Then
            Baud_Rate = NetworkInterfaces.DefaultBaudRate
        End If
        Select Case True
            ' A type already in the default list is used unchanged; other non-null types are
            ' mapped by prefix below.
            Case Not Interface_Type Is Nothing And NetworkInterfaces.DefaultNetworkInterfaceList.Contains(Interface_Type)
                CreateNew(Interface_Type, Baud_Rate)
            Case Not Interface_Type Is Nothing
                Select Case True
                    Case Interface_Type.StartsWith("UCC")
                        Interface_Type = "USB CAN Interface"
                        CreateNew(Interface_Type, Baud_Rate)
                    ' "PCCARD" must be tested before "PCC", because every "PCCARD..." string also
                    ' starts with "PCC" and would otherwise become a PCI interface.
                    Case Interface_Type.StartsWith("PCCARD")
                        Interface_Type = "PCMCIA CAN Interface"
                        CreateNew(Interface_Type, Baud_Rate)
                    Case Interface_Type.StartsWith("PCC")
                        Interface_Type = "PCI CAN Interface"
                        CreateNew(Interface_Type, Baud_Rate)
                    ' Unrecognized types reset both type and baud rate to defaults, discarding
                    ' even a valid baud rate given by the caller.
                    Case Else
                        Interface_Type = NetworkInterfaces.DefaultNetworkInterface
                        Baud_Rate = NetworkInterfaces.DefaultBaudRate
                        CreateNew(Interface_Type, Baud_Rate)
                        Exit Sub
                End Select
            Case Else
                Interface_Type = NetworkInterfaces.DefaultNetworkInterface
                Baud_Rate = NetworkInterfaces.DefaultBaudRate
                CreateNew(Interface_Type, Baud_Rate)
                Exit Sub
        End Select
    End Sub


    ''' <summary>
    ''' Apply new interface type and baud rate as Interface values.
    ''' </summary>
    Private Sub CreateNew(ByVal Interface_Type As String, ByVal Baud_Rate As String)
        ' The name is made unique per interface type by NetworkInterfaces, so two interfaces of
        ' one type get different names.
        Dim interfaceName As String = NetworkInterfaces.GetUniqueInterfaceName(Interface_Type)
        ' Validated again here because EditInterface calls this method directly, without the
        ' constructor's check.
        If Not NetworkInterfaces.GetBaudRateList.Contains(Baud_Rate) Then
            Baud_Rate = NetworkInterfaces.DefaultBaudRate
        End If
        Dim Hardware_Type As String = ""
        Dim Hardware_Connection As String = ""
        Dim sourceDescription As String = ""
        ' Starts False; a type outside the listed cases keeps empty hardware values and no
        ' configuration.
        Dim useCfg As Boolean
        Select Case Interface_Type
            Case "USB CAN Interface", "PCI CAN Interface", "PCMCIA CAN Interface"
                Hardware_Type = "PEAKCAN"
                ' PEAK-based types share one hardware type and get a unique "PEAKCAN_" connection
                ' from NetworkInterfaces.
                Hardware_Connection = NetworkInterfaces.GetUniqueHardwareConnection("PEAKCAN_")
                sourceDescription = "None"
                useCfg = False
            Case "N8000 CAN Interface"
                ' N8000 and P64 interfaces do not use a baud rate, use their own interface name as
                ' the hardware connection and are the only cases that enable a configuration.
                Baud_Rate = "Not Available"
                Hardware_Type = "N8000"
                Hardware_Connection = interfaceName
                sourceDescription = "Empty Configuration"
                useCfg = True
            Case "P64 CAN Interface"
                Baud_Rate = "Not Available"
                Hardware_Type = "P64"
                Hardware_Connection = interfaceName
                sourceDescription = "Empty Configuration"
                useCfg = True
            Case "ETHERCAN Interface"
                Hardware_Type = "ETHERCAN"
                Hardware_Connection = NetworkInterfaces.GetUniqueHardwareConnection("ETHERCAN_")
                sourceDescription = "None"
                useCfg = False
        End Select
        SetNewValues(Interface_Type, interfaceName, Baud_Rate, Hardware_Type, Hardware_Connection, sourceDescription, useCfg)
    End Sub
    ''' <summary>
    ''' Overwrites every setting, including a new N8000cfg built from useCfg, so any configuration
    ''' data held before is dropped.
    ''' </summary>
    Private Sub SetNewValues(ByVal Interface_Type As String, ByVal Interface_Name As String, ByVal Baud_Rate As String, ByVal Hardware_Type As String, ByVal Hardware_Connection As String, ByVal sourceDescription As String, ByVal useCfg As Boolean)
        Me.InterfaceType = Interface_Type
        Me.InterfaceName = Interface_Name
        Me.BaudRate = Baud_Rate
        Me.m_HardwareType = Hardware_Type
        Me.m_HardwareConnection = Hardware_Connection
        Me.SourceDescription = sourceDescription
        Me.N8000cfg = New N8000cfg(useCfg)
        ' Always resets the connection, so an edited interface loses a connection set earlier.
        Me.InterfaceConnection = "NCPDLL_1"
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Rebuilds the interface as if new: a new unique name, hardware values and an empty
    ''' configuration replace the current ones.
    ''' </summary>
    Public Sub EditInterface(ByVal Interface_Type As String, ByVal Baud_Rate As String)
        CreateNew(Interface_Type, Baud_Rate)
    End Sub

    Public Overrides Function ToString() As String
        Return Me.InterfaceName
    End Function


    ''' <summary>
    ''' Orders by InterfaceName using Visual Basic string comparison; obj must be a NetworkInterface
    ''' or the cast fails.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim otherName As String = CType(obj, NetworkInterface).InterfaceName
        Return If(Me.InterfaceName < otherName, -1, If(Me.InterfaceName > otherName, 1, 0))
    End Function

    ''' <summary>
    ''' Build List of N8000cfg Objects. Each object represents information for a DBC Device.
    ''' </summary>
    ''' <param name="Source">The name and full path of the IRISNet file</param>
    ''' <returns>A list of N8000cfg objects representing the device configurations and names for all Available devices.</returns>
    Public Shared Function GetDeviceList(ByVal Source As String) As ArrayList

        Dim TempString As String = ""
        Dim DeviceName As String = ""
        Dim Zip As New ZipHandler
        Dim Reader As StreamReader
        ' Holds the device currently being filled; it is added to the list once a name is set and
        ' then replaced by a fresh object.
        Dim DeviceDetails As New N8000cfg(True)
        Dim DeviceList As New ArrayList
        Dim ElementFound As Boolean = False
        ' A source that is not a zip file yields an empty list, so the method returns Nothing.
        If Zip.IsZipFile(Source) Then
            Reader = Zip.UnzipFileToMemory("main.ds", Source)
            While Not Reader.EndOfStream
                TempString = Reader.ReadLine()
                ' Only lines of the form "N8000_x*Key=value" are parsed; the device name is the
                ' text before the first asterisk.
                If TempString.StartsWith("N8000_") Then
                    DeviceName = TempString.Substring(0, TempString.IndexOf("*"))
                    Select Case True
                        Case TempString.StartsWith(DeviceName & "*NCP.IPAddress=")
                            If DeviceList.Count > 0 Then
                                For Each device As N8000cfg In DeviceList
                                    If device.DeviceName = DeviceName Then
                                        device.IPAddress = TempString.Substring(TempString.IndexOf("=") + 1)
                                        ElementFound = True
                                    End If
                                Next
                            End If
                            If DeviceList.Count = 0 Or ElementFound = False Then
                                DeviceDetails.DeviceName = DeviceName
                                DeviceDetails.IPAddress = TempString.Substring(TempString.IndexOf("=") + 1)
                                ElementFound = False
                            End If
                        ' Same update-or-create rule for the system name, so the IP address and
                        ' system name lines of one device end up in a single entry.
                        Case TempString.StartsWith(DeviceName & "*NMLocal.SystemName=")
                            If DeviceList.Count > 0 Then
                                For Each device As N8000cfg In DeviceList
                                    If device.DeviceName = DeviceName Then
                                        device.SystemName = TempString.Substring(TempString.IndexOf("=") + 1)
                                        ElementFound = True
                                    End If
                                Next
                            End If
                            If DeviceList.Count = 0 Or ElementFound = False Then
                                DeviceDetails.DeviceName = DeviceName
                                DeviceDetails.SystemName = TempString.Substring(TempString.IndexOf("=") + 1)
                                ElementFound = False
                            End If
                    End Select
                End If
                ' A named entry is added right after the line that created it, so later lines for
                ' the same device find it in the list.
                If Not String.IsNullOrEmpty(DeviceDetails.DeviceName) Then
                    DeviceList.Add(DeviceDetails)
                    DeviceDetails = New N8000cfg(True)
                End If
                ElementFound = False
            End While
            Reader.Close()
        End If

        If DeviceList.Count > 0 Then
            ' Sorting relies on N8000cfg's own comparison; an empty result is returned as Nothing,
            ' not as an empty list.
            DeviceList.Sort()
            Return DeviceList
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Copies selected Device configurations Data From the IRISNet File and stores Data in the 
    ''' m_N8000Cfg.Data StringWriter for Later use.
    ''' </summary>
    ''' <param name="FileName">The name of the iris net file to use.</param>
    ''' <param name="Source">The zip file containing the iris net file.</param>
    Public Sub GetDeviceDataFromIRISNetFile(ByVal FileName As String, ByVal Source As String)
        ' Only interfaces whose hardware connection starts with "N8000" and whose configuration is
        ' in use and not empty are filled; otherwise Data is left as it was.
        If Not Me.HardwareConnection.StartsWith("N8000") Then Exit Sub
        If Not Me.N8000cfg.UseCfg Or Me.N8000cfg.EmptyCfg Then
            Exit Sub
        End If
        Dim DeviceData As New StringWriter
        Dim PWSCfg As New List(Of String)
        Dim TempString As String = ""
        Dim Zip As New ZipHandler
        Dim Reader As StreamReader
        If Zip.IsZipFile(Source) Then
            Reader = Zip.UnzipFileToMemory(FileName, Source)
            While Not Reader.EndOfStream
                TempString = Reader.ReadLine
                ' Keeps N8000 control lines whose quoted name, the text between the first and last
                ' double quote, equals the device name exactly. A plain Contains would also match
                ' names like N8000_10 for N8000_1.
                If TempString.StartsWith("mfccontrol=N8000 N8000") Then
                    If TempString.Contains(Me.N8000cfg.DeviceName) Then
                        Dim p1 As Integer = TempString.IndexOf("""")
                        Dim p2 As Integer = TempString.LastIndexOf("""")
                        Dim controlName As String = TempString.Substring(p1 + 1, (p2 - 1) - p1)
                        If controlName = Me.N8000cfg.DeviceName Then
                            DeviceData.WriteLine(TempString)
                        End If
                    End If
                End If
                ' Keeps every property line whose name before the asterisk is the device itself.
                If TempString.Contains("*") Then
                    If TempString.Substring(0, TempString.IndexOf("*")) = Me.N8000cfg.DeviceName Then
                        DeviceData.WriteLine(TempString)
                    End If
                End If
                If Me.N8000cfg.IncludePWS = True Then
                    ' With IncludePWS set, notes the name of each DCS or PWS entry whose
                    ' connection points at this device, so its lines can be collected in a second
                    ' pass.
                    If (TempString.StartsWith("DCS") Or TempString.StartsWith("PWS")) And TempString.EndsWith("connection=" & Me.N8000cfg.DeviceName) Then
                        PWSCfg.Add(TempString.Substring(0, TempString.IndexOf("*")))
                    End If
                End If
            End While
            Reader.Close()
            If PWSCfg.Count > 0 Then
                ' The entry is read again from the start, because the DCS and PWS names are known
                ' only after the first pass.
                Reader = Zip.UnzipFileToMemory(FileName, Source)
                While Not Reader.EndOfStream
                    TempString = Reader.ReadLine
                    For Each pwsLine As String In PWSCfg
                        If TempString.StartsWith("mfccontrol") Then
                            If TempString.Contains(pwsLine) Then
                                ' Takes the name from four characters before the last underscore
                                ' up to the last quote. For "...\"DCS_12\"" this yields "DCS_12",
                                ' which assumes a three-letter prefix.
                                Dim p1 As Integer = TempString.LastIndexOf("_") - 4
                                Dim p2 As Integer = TempString.LastIndexOf("""")
                                Dim controlName As String = TempString.Substring(p1 + 1, (p2 - 1) - p1)
                                If controlName = pwsLine Then
                                    DeviceData.WriteLine(TempString)
                                End If
                            End If
                        End If
                        If TempString.Contains("*") Then
                            If TempString.Substring(0, TempString.IndexOf("*")) = pwsLine Then
                                DeviceData.WriteLine(TempString)
                            End If
                        End If
                    Next
                End While
                Reader.Close()
            End If

            ' Data is replaced only when the source is a zip file; the collected lines keep their
            ' order in the file.
            Me.N8000cfg.Data = DeviceData
        End If
    End Sub

    Public Sub GetIRISNetSupportFiles(ByVal Source As String, ByVal deviceName As String)

        Dim zip As New ZipHandler
        If zip.IsZipFile(Source) Then
            ' Passes the device name, this interface's name and TempPath to ZipHandler, so
            ' TempPath should be set before calling.
            zip.UnzipSubfolderToDisc(Source, deviceName, Me.m_InterfaceName, Me.m_TempPath)
        End If

    End Sub

    ''' <summary>
    ''' Rewrites Data for this interface and places its controls from position (x, y). It returns
    ''' the position where the next interface's controls should start.
    ''' </summary>
    Public Function BuildDeviceSettings(ByVal layer As Integer, ByVal x As Integer, ByVal y As Integer) As Point
        Dim FileReader As New StringReader(Me.N8000cfg.Data.ToString)
        Dim DataString As String = Me.N8000cfg.Data.ToString
        Dim TempString As String
        Dim NewData As New StringWriter
        Dim DCSDeviceName As String = "DCS_1"
        Dim PWSDeviceName As String = "PWS_1"
        Dim DCSDevices As New DCScfgList
        Do
            TempString = FileReader.ReadLine
            Dim data As String = Me.N8000cfg.Data.ToString
            If TempString Is Nothing Then
                Exit Do
            End If
            ' Every occurrence of the source device name becomes this interface's name, so the
            ' copied lines refer to the new interface.
            TempString = TempString.Replace(Me.N8000cfg.DeviceName, Me.InterfaceName)
            Dim startpos As Integer = TempString.IndexOf("=") + 1
            ' Counts the characters after the first "=", so Remove(startpos, pos) drops the whole
            ' value. E.g. "N8000_1*Type=N8000": "=" at 12, length 18, pos 5.
            Dim pos As Integer = TempString.Length - 1 - TempString.IndexOf("=")
            Select Case True
                Case TempString.StartsWith("mfccontrol")
                    ' A non-PWS control starts a new row when the current row already has items; a
                    ' row is 66 units high.
                    If Not TempString.Contains("PWS_") Then
                        If x > 0 Then
                            x = 0
                            y = y + 66
                        End If
                    End If
                    Dim len As Integer = TempString.Length - 1
                    Dim start As Integer = TempString.LastIndexOf(",")
                    Dim sizeSeparator As Integer = TempString.LastIndexOf("x")
                    ' The last space-separated token is treated as "x,y,WxH"; the text after the
                    ' last comma, the size, is kept and the position is replaced with the current
                    ' x and y.
                    Dim code As String = TempString.Substring(start + 1, len - start)
                    Dim old_x As Integer = TempString.Substring(start + 1, sizeSeparator - 1 - start)
                    Dim old_y As Integer = TempString.Substring(sizeSeparator + 1, len - sizeSeparator)
                    TempString = TempString.Substring(0, TempString.LastIndexOf(" ") + 1) & x.ToString & "," & y.ToString & "," & code
                    ' PWS controls sit side by side 29 apart and wrap once x passes 116, so a row
                    ' holds five: x = 0, 29, 58, 87, 116.
                    If TempString.Contains("PWS_") Then
                        x = x + 29
                        If x > 116 Then
                            x = 0
                            y = y + 66
                        End If
                    Else
                        ' Other controls stack vertically, moving y down by their own height, the
                        ' number after the last "x".
                        y = y + old_y
                    End If
                Case TempString.Contains("*Type=")
                    TempString = TempString.Remove(startpos, pos) & HardwareType
                Case TempString.Contains("*layer=")
                    TempString = TempString.Remove(startpos, pos) & layer.ToString
                ' Only this interface's own connection line is pointed at InterfaceConnection; the
                ' connection lines of DCS and PWS entries are left as they are.
                Case TempString.Contains("*connection=")
                    If TempString.StartsWith(Me.InterfaceName) Then
                        TempString = TempString.Remove(startpos, pos) & InterfaceConnection
                    End If
            End Select
            Select Case True
                Case TempString.Contains("DCS_")
                    If TempString.StartsWith("mfccontrol") Then
                        ' The control line of a DCS entry gets a name that is unique in the shared
                        ' DCSCfgList. The old-to-new pair is recorded both there and in the local
                        ' list used for this call.
                        Dim p1 As Integer = TempString.LastIndexOf("_") - 4
                        Dim p2 As Integer = TempString.LastIndexOf("""")
                        Dim oldName As String = TempString.Substring(p1 + 1, (p2 - 1) - p1)
                        DCSDeviceName = Me.m_DCScfgList.GetUniqueDeviceName("DCS_")
                        Me.m_DCScfgList.Add(New DCScfg(oldName, DCSDeviceName))
                        DCSDevices.Add(New DCScfg(oldName, DCSDeviceName))
                        TempString = TempString.Replace(oldName, DCSDeviceName)

                    Else
                        ' Property lines are renamed through the local mapping, which is filled
                        ' only by control lines read earlier in this call.
                        Dim newName As String = DCSDevices.GetDeviceName(TempString.Substring(0, TempString.IndexOf("*")))
                        TempString = TempString.Replace(TempString.Substring(0, TempString.IndexOf("*")), newName)
                    End If

                Case TempString.Contains("PWS_")
                    If TempString.StartsWith("mfccontrol") Then
                        Dim p1 As Integer = TempString.LastIndexOf("_") - 4
                        Dim p2 As Integer = TempString.LastIndexOf("""")

                        Dim oldName As String = TempString.Substring(p1 + 1, (p2 - 1) - p1)
                        ' PWS entries follow the same renaming as DCS entries, but with a "PWS_"
                        ' prefix.
                        PWSDeviceName = Me.m_DCScfgList.GetUniqueDeviceName("PWS_")
                        Me.m_DCScfgList.Add(New DCScfg(oldName, PWSDeviceName))
                        DCSDevices.Add(New DCScfg(oldName, PWSDeviceName))
                        TempString = TempString.Replace(oldName, PWSDeviceName)
                    Else
                        Dim newName As String = DCSDevices.GetDeviceName(TempString.Substring(0, TempString.IndexOf("*")))
                        TempString = TempString.Replace(TempString.Substring(0, TempString.IndexOf("*")), newName)
                    End If
            End Select
            NewData.WriteLine(TempString)
        Loop

        ' The rewritten text replaces Data, so calling this twice applies the renaming and layout
        ' to already rewritten lines.
        Me.N8000cfg.Data = NewData
        FileReader.Close()
        NewData.Close()
        ' Ends a partly filled row, so the returned point is always at the start of a free row.
        If x > 0 Then
            x = 0
            y = y + 66
        End If

        Return New Point(x, y)
    End Function

    Public Sub GetDeviceDataFromPGFile(ByVal Source As String)
        Dim DeviceData As New StringWriter
        Dim TempString As String = ""
        Dim Zip As New ZipHandler
        Dim Reader As StreamReader
        If Zip.IsZipFile(Source) Then

            ' Loads the whole entry "<InterfaceName>.ds", the same name SaveDeviceDataToPGFile
            ' writes. A source that is not a zip file leaves Data empty.
            Reader = Zip.UnzipFileToMemory(Me.InterfaceName & ".ds", Source)
            DeviceData.Write(Reader.ReadToEnd())
            Reader.Close()
        End If
        Me.N8000cfg.Data = DeviceData

    End Sub

    Public Sub SaveDeviceDataToPGFile(ByVal FilePath As String)
        ' FilePath is joined directly to the name, so it must already end with a path separator.
        Dim FileName As String = FilePath & Me.InterfaceName & ".ds"

        ' Writes the text of Data and replaces any existing file of the same name.
        Dim Writer As New StreamWriter(FileName)
        Writer.Write(Me.N8000cfg.Data)
        Writer.Close()
    End Sub


#End Region

End Class

''' <summary>
''' Keeps its items in ascending InterfaceName order as long as they are added through Add.
''' </summary>
<Serializable()> Public Class NetworkInterfaceCollection : Inherits GenericCollectionBase(Of NetworkInterface)

    Public Shadows Function Add(ByVal Network_Interface As NetworkInterface) As Integer
        Dim i As Integer = 0

        For i = 0 To Me.Count - 1
            ' Finds the first item whose name is not smaller than the new one. Inserting there
            ' keeps the order and puts a new duplicate before the existing equal names.
            If Me.Item(i).InterfaceName >= Network_Interface.InterfaceName Then
                Exit For
            End If
        Next

        ' When no such item exists, the loop leaves i equal to Count, so the item is appended. For
        ' an empty collection the item goes in at 0.
        If i > Me.Count - 1 Then
            MyBase.Add(Network_Interface)
        Else
            Me.Insert(i, Network_Interface)
        End If
        ' Returns the index where the item was placed.
        Return i
    End Function

    ''' <summary>
    ''' Re-adds every item through the ordered Add, giving an insertion sort. This restores the
    ''' order after names change or after items were inserted by other means.
    ''' </summary>
    Public Sub Sort()
        Dim tempList As New NetworkInterfaceCollection
        For Each item As NetworkInterface In Me
            tempList.Add(item)
        Next
        Me.Clear()
        For Each item As NetworkInterface In tempList
            Me.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Returns the first interface with exactly this name, or Nothing for a null or empty name or
    ''' when there is no match.
    ''' </summary>
    Public Function GetNetworkInterface(ByVal Interface_Name As String) As NetworkInterface
        Dim networks As NetworkInterface = Nothing
        If Not String.IsNullOrEmpty(Interface_Name) Then
            For Each Network As NetworkInterface In Me
                If Network.InterfaceName = Interface_Name Then
                    networks = Network
                    Exit For
                End If
            Next
        End If
        Return networks
    End Function

    ''' <summary>
    ''' Uses the same exact-name match as GetNetworkInterface; a null or empty name gives False.
    ''' </summary>
    Public Function Contains(ByVal Interface_Name As String) As Boolean
        Dim contain As Boolean = False
        If Not String.IsNullOrEmpty(Interface_Name) Then
            For Each Network As NetworkInterface In Me
                If Network.InterfaceName = Interface_Name Then
                    contain = True
                    Exit For
                End If
            Next
        End If
        Return contain
    End Function

    ''' <summary>
    ''' Returns the interface names in the collection's current order, as a new List(Of String).
    ''' </summary>
    Public Function ToList() As IList
        Dim nList As New List(Of String)
        For Each network As NetworkInterface In Me
            nList.Add(network.InterfaceName)
        Next
        Return nList
    End Function

End Class

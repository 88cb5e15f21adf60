' Holds device records that pair an original name with an assigned device name, and network
' interface records that pair a type with a name, each kept in a typed collection. The device list
' can propose the next free numbered name and can find a device name from an original name. The
' interface collection can say whether a type is present and can copy all types into a plain
' string list. ToString on each item class returns a single field, the device name or the
' interface type.
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization

<Serializable()> _
Public Class DCScfg
    Private m_DeviceName As String = ""
    Private m_OriginalName As String = ""

    Public Property DeviceName() As String
        Get
            Return m_DeviceName
        End Get
        Set(value As String)
            m_DeviceName = value
        End Set
    End Property

    Public Property OriginalName() As String
        Get
            Return m_OriginalName
        End Get
        Set(value As String)
            m_OriginalName = value
        End Set
    End Property


    Public Sub New()
        Me.DeviceName = ""
        Me.OriginalName = ""
    End Sub

    Public Sub New(ByVal DCS As DCScfg)
        Me.DeviceName = DCS.DeviceName
        Me.OriginalName = DCS.OriginalName

    End Sub

    ''' <summary>
    ''' The original name comes first and the device name second. Both are strings, so swapped
    ''' arguments at a call site still compile.
    ''' </summary>
    Public Sub New(ByVal Original_Name As String, ByVal Device_Name As String)
        Me.DeviceName = Device_Name
        Me.OriginalName = Original_Name
    End Sub
    Public Overrides Function ToString() As String
        Return Me.DeviceName
    End Function

End Class

<Serializable()> _
Public Class DCScfgList
    Inherits GenericCollectionBase(Of DCScfg)

    Public Overloads Sub Add(ByVal DCS As DCScfg)
        MyBase.Add(DCS)
    End Sub

    Public Overloads Sub Remove(ByVal DCS As DCScfg)
        MyBase.Remove(DCS)
    End Sub

    ''' <summary>
    ''' An empty list returns the suffix 1 straight away, which is the same result the scan would
    ''' give. For example, with "Dev1" and "Dev2" present, a request for "Dev" returns "Dev3".
    ''' </summary>
    Public Function GetUniqueDeviceName(ByVal Device_Name As String) As String
        If Me.Count = 0 Then
            Return Device_Name + "1"
        End If

        Return GetUniqueDeviceName(1, Device_Name)
    End Function

    ''' <summary>
    ''' Each hit on Device_Name plus index recurses with index + 1 and restarts the scan, so the
    ''' result is the lowest unused suffix from index upward. Gaps are reused: if only "Dev2"
    ''' exists, the result is "Dev1".
    ''' </summary>
    Private Function GetUniqueDeviceName(ByVal index As Integer, ByVal Device_Name As String) As String

        For Each DCS As DCScfg In Me
            If DCS.DeviceName = Device_Name & index.ToString() Then
                Return GetUniqueDeviceName(index + 1, Device_Name)
            End If
        Next

        Return Device_Name & index.ToString()
    End Function

    ''' <summary>
    ''' Returns the device name of the first entry with a matching original name, or an empty string
    ''' when none matches. An entry whose device name is empty therefore looks the same as no match.
    ''' </summary>
    Public Function GetDeviceName(ByVal Original_Name As String) As String
        Dim Device_Name As String = ""

        For Each DCS As DCScfg In Me
            If DCS.OriginalName = Original_Name Then
                Device_Name = DCS.DeviceName
                Return Device_Name
            End If
        Next

        Return ""
    End Function

End Class

Public Class DefaultNetworkInterface
    Private m_InterfaceType As String

    Public Property InterfaceType() As String
        Get
            Return m_InterfaceType
        End Get
        Set(value As String)
            m_InterfaceType = value
        End Set
    End Property
    Private m_InterfaceName As String

    Public Property InterfaceName() As String
        Get
            Return m_InterfaceName
        End Get
        Set(value As String)
            m_InterfaceName = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal InterfaceType As String, ByVal InterfaceName As String)
        Me.InterfaceType = InterfaceType
        Me.InterfaceName = InterfaceName
    End Sub
    Public Overrides Function ToString() As String
        Return Me.InterfaceType
    End Function

End Class
<Serializable()> _
Public Class DefaultNetworkInterfaceCollection
    Inherits GenericCollectionBase(Of DefaultNetworkInterface)

    ''' <summary>
    ''' A null or empty type returns False without scanning.
    ''' </summary>
    Public Function Contains(ByVal Interface_Type As String) As Boolean
        If Not String.IsNullOrEmpty(Interface_Type) Then
            For Each Item As DefaultNetworkInterface In Me
                If Item.InterfaceType = Interface_Type Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns a new, separate list of each item's ToString result, in collection order, exposed as
    ''' a non-generic IList.
    ''' </summary>
    Public Function ToList() As System.Collections.IList
        Dim interfaceTypes As New List(Of String)
        Dim Item As DefaultNetworkInterface
        For Each Item In Me
            interfaceTypes.Add(Item.ToString)
        Next
        Return interfaceTypes
    End Function

End Class

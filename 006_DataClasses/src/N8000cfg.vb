' Holds one device's configuration record: name, system, address, source file, four flags and the
' device's whole text configuration. The text lives in a StringWriter that XML serialization
' ignores, so the string property DataToString carries it instead, and setting that property
' rebuilds the writer. Instances sort by DeviceName and display as DeviceName.
Imports System.Xml.Serialization
Imports System.IO
<Serializable()> _
 Public Class N8000cfg
    Implements IComparable

    ''' <summary>
    ''' The string fields start as empty strings, so an object built with the parameterless
    ''' constructor never returns Nothing from these getters.
    ''' </summary>
    Private m_DeviceName As String = ""
    Private m_SystemName As String = ""
    Private m_IPAddress As String = ""
    Private m_SourceFile As String = ""
    Private m_UseCfg As Boolean
    Private m_EmptyCfg As Boolean
    Private m_EmbeddedCfg As Boolean
    Private m_IncludePWS As Boolean

    Public Property DeviceName() As String
        Get
            Return m_DeviceName
        End Get

        Set(ByVal Value As String)
            m_DeviceName = Value
        End Set
    End Property

    Public Property SystemName() As String
        Get
            Return m_SystemName
        End Get

        Set(ByVal Value As String)
            m_SystemName = Value
        End Set
    End Property

    Public Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get

        Set(ByVal Value As String)
            m_IPAddress = Value
        End Set
    End Property

    Public Property SourceFile() As String
        Get
            Return m_SourceFile
        End Get

        Set(ByVal Value As String)
            m_SourceFile = Value
        End Set
    End Property

    Public Property UseCfg() As Boolean
        Get
            Return m_UseCfg
        End Get

        Set(ByVal Value As Boolean)
            m_UseCfg = Value
        End Set
    End Property

    Public Property EmptyCfg() As Boolean
        Get
            Return m_EmptyCfg
        End Get

        Set(ByVal Value As Boolean)
            m_EmptyCfg = Value
        End Set
    End Property

    Public Property EmbeddedCfg() As Boolean
        Get
            Return m_EmbeddedCfg
        End Get

        Set(ByVal Value As Boolean)
            m_EmbeddedCfg = Value
        End Set
    End Property

    Public Property IncludePWS() As Boolean
        Get
            Return m_IncludePWS
        End Get

        Set(ByVal Value As Boolean)
            m_IncludePWS = Value
        End Set
    End Property
    Private m_Data As StringWriter

    'Holds whole ASCII config of UUT
    'This is to cut down on attributes that could a lead to hanled forgotten if
    'a new one is added. So instead of creating a case for every attribute of the
    'UUT config, we keep it whole.
    <System.Xml.Serialization.XmlIgnore()> _
    Public Property Data() As StringWriter
        Get
            Return m_Data
        End Get
        Set(ByVal Value As StringWriter)
            m_Data = Value
        End Set
    End Property

    Public Property DataToString() As String
        Get
            ' With no text loaded, an empty string is returned, so a freshly built object still
            ' serializes an empty value.
            If Data Is Nothing Then Return ""
            Return Data.ToString
        End Get
        Set(ByVal value As String)
            'Change data into string
            'Strip line feeds
            Dim sReader As New StringReader(value)
            Dim sWriter As New StringWriter
            Dim strData As String
            Do
                ' ReadLine accepts CR, LF or CRLF endings and returns an empty string for a blank
                ' line, so blank lines are kept.
                strData = sReader.ReadLine
                ' Nothing marks the end of the input.
                If strData Is Nothing Then Exit Do
                ' Each line is rewritten with the writer's own line ending, so "a" LF "b" becomes
                ' "a", newline, "b", newline, with a trailing newline added even when the input
                ' had none.
                sWriter.WriteLine(strData)
            Loop
            Data = sWriter
            sReader.Close()
        End Set
    End Property

    Private m_EmbeddedCfgChanged As Boolean = False

    Public Property EmbeddedCfgChanged() As Boolean
        Get
            Return m_EmbeddedCfgChanged
        End Get
        Set(ByVal Value As Boolean)
            m_EmbeddedCfgChanged = Value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal N8000cfg As N8000cfg)
        Me.DeviceName = N8000cfg.DeviceName
        Me.SystemName = N8000cfg.SystemName
        Me.IPAddress = N8000cfg.IPAddress
        Me.SourceFile = N8000cfg.SourceFile
        Me.UseCfg = N8000cfg.UseCfg
        Me.EmptyCfg = N8000cfg.EmptyCfg
        Me.EmbeddedCfg = N8000cfg.EmbeddedCfg
        Me.IncludePWS = N8000cfg.IncludePWS
        ' Only the reference is copied, so both objects share one StringWriter, and text written
        ' through either appears in both.
        Me.Data = N8000cfg.Data
    End Sub

    Public Sub New(ByVal UseConfig As Boolean)
        Me.DeviceName = ""
        Me.SystemName = ""
        Me.IPAddress = ""
        Me.SourceFile = ""
        Me.UseCfg = UseConfig
        ' These flags start True, and Data stays Nothing until text is assigned.
        Me.EmptyCfg = True
        Me.EmbeddedCfg = True
        Me.IncludePWS = True
    End Sub

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' The comparison is binary and case sensitive, so "abc" sorts after "ABC" because 'a' (97)
        ' is above 'A' (65). It returns -1, 0 or 1, and an argument that is not an N8000cfg makes
        ' the cast throw.
        Return StrComp(DeviceName, (CType(obj, N8000cfg)).DeviceName, CompareMethod.Binary)
    End Function

    Public Overrides Function ToString() As String
        ' Lists and combo boxes that show this object therefore display only the device name.
        Return DeviceName
    End Function

End Class

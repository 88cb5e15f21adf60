''' <summary>
''' A user group or system block ("usergroup" / "systemblock") and the device channels in it.
''' </summary>
<Serializable()> _
Public Class Group
    Public groupnumber As Integer
    Public groupname As String = ""
    Public grouptype As String = ""
    Public rootconnection As String = ""
    Public groupitems As New List(Of GroupItem)
End Class

''' <summary>
''' One device in a group, with the outputs it takes part with.
''' </summary>
<Serializable()> _
Public Class GroupItem
    Public devicenumber As Integer
    Public devicetype As String = ""
    Public speakersettings As String = ""
    Public connection As String = ""
    Public includeoutputa As Boolean
    Public includeoutputb As Boolean
    Public groupnumber As Integer
End Class

<Serializable()> _
Public Class GroupCollection
    Inherits GenericCollectionBase(Of Group)
End Class

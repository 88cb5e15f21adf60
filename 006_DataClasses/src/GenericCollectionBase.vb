' Extends BindingList with sorting by a property: ApplySortCore builds a GenericSortComparer from
' the requested property and direction, and ApplySortInternal sorts the underlying list in place.
' Before the first sort the current order is copied into a snapshot. RemoveSortCore later uses
' that snapshot to put the items back into their pre-sort order. The fields in the sorting region
' hold the state that the sort-related properties report to bound controls.
Imports System.Collections.Generic
Imports System.ComponentModel

''' <summary>
''' Generic collection class which provides a base for collection types operating on a specific
''' Type. It provides an implementation of IBindingList (via BindingList) and SortedCollection&lt;T>
''' (via sorting support).
''' </summary>
''' <typeparam name="T"></typeparam>
<Serializable()> _
Public Class GenericCollectionBase(Of T)
    Inherits BindingList(Of T)

    Public Sub New()
		' No-Op
	End Sub

#Region "Sorting implementation"
    ''' <summary>
    ''' False until a sort is applied; IsSortedCore reports it and RemoveSortCore checks it before
    ''' doing anything.
    ''' </summary>
    Private m_Sorted As New Boolean
    Private m_SortDirection As ListSortDirection = ListSortDirection.Ascending
    Private m_SortProperty As PropertyDescriptor = Nothing
    ''' <summary>
    ''' Pre-sort order snapshot; empty means no snapshot has been taken since the last sort removal.
    ''' </summary>
    Private m_OriginalCollection As New List(Of T)()

    Protected Overrides ReadOnly Property SupportsSortingCore() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property IsSortedCore() As Boolean
        Get
            Return m_Sorted
        End Get
    End Property
    Protected Overrides ReadOnly Property SortDirectionCore() As ListSortDirection
        Get
            Return m_SortDirection
        End Get
    End Property
    Protected Overrides ReadOnly Property SortPropertyCore() As PropertyDescriptor
        Get
            Return m_SortProperty
        End Get
    End Property

    ''' <summary>
    ''' Each element goes through Add, so each one raises its own list-change notification; a
    ''' Nothing array is ignored.
    ''' </summary>
    Public Sub AddRange(ByVal items As T())
        If (Not items Is Nothing) Then
            For Each Item As T In items
                Add(Item)
            Next
        End If
    End Sub

    Public Sub Reverse()
        If Count < 2 Then
            Return
        End If

        For i As Integer = 0 To Count
            Dim obj As T = Me(Count - 1)

            Insert(i, obj)
            RemoveAt(Count - 1)
        Next
    End Sub

    Protected Overrides Sub ApplySortCore(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection)
        ' Save current sort by information.
        m_SortDirection = direction
        m_SortProperty = prop

        Dim comparer As New GenericSortComparer(Of T)(prop, direction)

        ' Perform actual sorting.
        ApplySortInternal(comparer)
    End Sub

    Private Sub ApplySortInternal(ByVal comparer As GenericSortComparer(Of T))
        ' Only the first sort takes the snapshot, so sorting again by another property still
        ' restores the order from before any sorting.
        If (m_OriginalCollection.Count = 0) Then
            m_OriginalCollection.AddRange(Me)
        End If

        ' Sorting the inner list directly avoids one notification per moved item; if Items is not
        ' a List(Of T), nothing is sorted and IsSorted stays unchanged.
        Dim itemsList As List(Of T) = TryCast(Me.Items, List(Of T))

        If itemsList Is Nothing Then
            Return
        End If

        itemsList.Sort(comparer)
        m_Sorted = True
        ' One Reset event tells bound controls to reread the whole list.
        OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
    End Sub

    Protected Overrides Sub RemoveSortCore()
        If Not (m_Sorted) Then
            Return
        End If

        ' Example: snapshot [A, B, C] and current list [C, A, D], with B removed and D added; the
        ' loop yields [A, C], then D is appended, giving [A, C, D].
        Dim remaining As New List(Of T)(Me)
        Dim restored As New List(Of T)()
        For Each obj As T In m_OriginalCollection
            ' Remove drops only the first equal item, so duplicates are matched one per snapshot
            ' entry.
            If remaining.Remove(obj) Then
                restored.Add(obj)
            End If
        Next
        restored.AddRange(remaining)

        Me.Clear()
        For Each obj As T In restored
            Me.Add(obj)
        Next
        ' Clearing the snapshot lets the next sort take a fresh one; the sort direction is left as
        ' it was.
        m_OriginalCollection.Clear()
        m_SortProperty = Nothing

        m_Sorted = False
    End Sub

#End Region
End Class

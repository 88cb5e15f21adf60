' Compares two items by the value a PropertyDescriptor reads from each, for use by
' GenericCollectionBase when sorting. Compare fetches both values, then CompareValues orders them
' and reverses the sign for descending sorts.
Imports System.Collections.Generic
Imports System.ComponentModel

Public Class GenericSortComparer(Of T)
	Implements IComparer(Of T)

	Private m_PropDesc As PropertyDescriptor = Nothing
	Private m_Direction As ListSortDirection = ListSortDirection.Ascending

	Public Sub New(ByVal propDesc As PropertyDescriptor, ByVal direction As ListSortDirection)
		Me.m_PropDesc = propDesc
		Me.m_Direction = direction
	End Sub

	#Region "IComparer<T> Members"

	''' <summary>
	''' With no property descriptor the function ends without a Return and yields 0, so all items
	''' count as equal.
	''' </summary>
	Public Function Compare(ByVal x As T, ByVal y As T) As Integer Implements IComparer(Of T).Compare
		If (m_PropDesc IsNot Nothing) Then
			Dim xValue As Object = m_PropDesc.GetValue(x)
			Dim yValue As Object = m_PropDesc.GetValue(y)

			Return CompareValues(xValue, yValue, m_Direction)
		End If
	End Function

	#End Region

	Private Function CompareValues(ByVal xValue As Object, ByVal yValue As Object, ByVal direction As ListSortDirection) As Integer
        Dim retValue As New Integer

		' If only the second value is IComparable, its result is negated to keep the sign relative
		' to x; values that are neither are ordered by their text, and a pair with Nothing or
		' equal values gives 0.
		If TypeOf xValue Is IComparable Then
			retValue = DirectCast(xValue, IComparable).CompareTo(yValue)
		ElseIf TypeOf yValue Is IComparable Then
			retValue = (DirectCast(yValue, IComparable)).CompareTo(xValue) * -1
		Else
			If xValue IsNot Nothing AndAlso yValue IsNot Nothing AndAlso Not xValue.Equals(yValue) Then
				retValue = xValue.ToString().CompareTo(yValue.ToString())
			End If
		End If

		' Example: 3 against 5 gives -1 ascending and 1 descending.
		If direction = ListSortDirection.Ascending Then
			Return retValue
		Else
			Return retValue * -1
		End If
	End Function
End Class

Option Strict Off
Option Explicit On
''' <summary>
''' Items each stored under a key, in the order they were added; Fees and Insurances are made of
''' it. Where an argument is a String it is a key, and where it is a number it is a 0-based
''' position, as a list view's Index gives it.
''' </summary>
Public Class KeyedItems(Of T)
	Implements IEnumerable(Of T)

	Private mcolItems As New List(Of T)
	Private mcolKeys As New List(Of String)

	Public Sub Add(ByVal objItem As T, ByVal strKey As String)
		mcolItems.Add(objItem)
		mcolKeys.Add(strKey)
	End Sub

	Public ReadOnly Property Item(ByVal vntIndex As Object) As T
		Get
			Item = mcolItems(Position(vntIndex))
		End Get
	End Property

	Public Sub Remove(ByVal vntIndex As Object)
		Dim intI As Integer = Position(vntIndex)
		mcolItems.RemoveAt(intI)
		mcolKeys.RemoveAt(intI)
	End Sub

	''' <summary>
	''' Puts objItem in the place of the item stored under strKey, which keeps that key.
	''' </summary>
	Public Sub Amend(ByVal objItem As T, ByVal strKey As String)
		mcolItems(Position(strKey)) = objItem
	End Sub

	''' <summary>
	''' Stores every item again under its current ItemKey, so an item that was given its key after
	''' it was added, as the screens do when they list it, is found by that key.
	''' </summary>
	Public Sub Refresh()
		For intI As Integer = 0 To mcolItems.Count - 1
			mcolKeys(intI) = CObj(mcolItems(intI)).ItemKey
		Next
	End Sub

	' A missing key gives -1, which the list refuses.
	Private Function Position(ByVal vntIndex As Object) As Integer
		If TypeOf vntIndex Is String Then
			Position = mcolKeys.IndexOf(vntIndex)
		Else
			Position = CInt(vntIndex)
		End If
	End Function

	Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
		GetEnumerator = mcolItems.GetEnumerator()
	End Function

	Private Function GetEnumeratorObject() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
		GetEnumeratorObject = mcolItems.GetEnumerator()
	End Function

End Class

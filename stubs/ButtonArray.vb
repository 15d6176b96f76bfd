' A stand-in for the VB6 compatibility library's ButtonArray, which cannot be had here: buttons
' held under an index, with one Click event for them all.
Namespace Microsoft.VisualBasic.Compatibility.VB6

	Public Class ButtonArray
		Inherits System.ComponentModel.Component
		Implements System.ComponentModel.ISupportInitialize

		Private mcolButtons As New Dictionary(Of Short, Button)

		''' <summary>
		''' Raised for a click on any of the buttons, with that button as sender.
		''' </summary>
		Public Event Click As EventHandler

		Public Sub New(ByVal Container As System.ComponentModel.IContainer)
			Container.Add(Me)
		End Sub

		Public Sub SetIndex(ByVal o As Button, ByVal Index As Short)
			mcolButtons(Index) = o
			AddHandler o.Click, AddressOf ButtonClick
		End Sub

		Public Function GetIndex(ByVal o As Button) As Short
			For Each objPair As KeyValuePair(Of Short, Button) In mcolButtons
				If objPair.Value Is o Then Return objPair.Key
			Next
			Return -1
		End Function

		Default Public ReadOnly Property Item(ByVal Index As Short) As Button
			Get
				Return mcolButtons(Index)
			End Get
		End Property

		Private Sub ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
			RaiseEvent Click(sender, e)
		End Sub

		Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
		End Sub

		Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
		End Sub

	End Class

End Namespace

' A stand-in for the VB6 compatibility library's LabelArray, which cannot be had here: labels held
' under an index.
Namespace Microsoft.VisualBasic.Compatibility.VB6

	Public Class LabelArray
		Inherits System.ComponentModel.Component
		Implements System.ComponentModel.ISupportInitialize

		Private mcolLabels As New Dictionary(Of Short, Label)

		Public Sub New(ByVal Container As System.ComponentModel.IContainer)
			Container.Add(Me)
		End Sub

		Public Sub SetIndex(ByVal o As Label, ByVal Index As Short)
			mcolLabels(Index) = o
		End Sub

		Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
		End Sub

		Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
		End Sub

	End Class

End Namespace

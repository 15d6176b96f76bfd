' A stand-in for the VB6 compatibility library, which cannot be had here: the members SampleLite
' calls, doing their work through Microsoft.VisualBasic and System.Drawing.
Namespace Microsoft.VisualBasic.Compatibility.VB6

	Public Module Support

		''' <summary>
		''' Formats as Microsoft.VisualBasic's Format does, e.g. "00.0", "0.00" or "Short Date".
		''' </summary>
		Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
			Format = Strings.Format(Expression, Style)
		End Function

		''' <summary>
		''' Twips (1440 an inch) as pixels at the screen's horizontal resolution.
		''' </summary>
		Public Function TwipsToPixelsX(ByVal X As Double) As Double
			Using objGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
				TwipsToPixelsX = X * objGraphics.DpiX / 1440
			End Using
		End Function

	End Module

End Namespace

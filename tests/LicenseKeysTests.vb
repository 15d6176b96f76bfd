''' <summary>
''' Checks the key table: it holds 1000 keys, a key comes back different from that stored literal
''' yet the same on repeat and different from its neighbour, index 1001 throws, and random indexes
''' stay within 0 to 1000.
''' </summary>
Public Class LicenseKeysTests

	<Fact>
	Public Sub TableHoldsAThousandKeys()
		Assert.Equal(1000, LicenseKeys.GetLicenseKeyCount())
	End Sub

	<Fact>
	Public Sub KeysAreHandedOutEncrypted()
		LicenseKeys.InitialiseLicenseKeyNumbers()
		Dim strKey5 As String = LicenseKeys.GetLicenseKey(5)
		Assert.NotEqual("3DSF-4A8Y-WNWB-YZZ2", strKey5)
		Assert.Equal(strKey5, LicenseKeys.GetLicenseKey(5))
		Assert.NotEqual(strKey5, LicenseKeys.GetLicenseKey(6))
	End Sub

	<Fact>
	Public Sub KeyPastTheTableThrows()
		Assert.Throws(Of IndexOutOfRangeException)(Function() LicenseKeys.GetLicenseKey(1001))
	End Sub

	<Fact>
	Public Sub RandomIndexStaysWithinTheTable()
		For intI As Integer = 1 To 2000
			Dim intIndex As Short = LicenseKeys.GetRandomLicenseKeyIndex()
			Assert.InRange(intIndex, 0S, 1000S)
		Next
	End Sub

End Class

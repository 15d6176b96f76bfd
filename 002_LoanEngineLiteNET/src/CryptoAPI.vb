Option Strict Off
Option Explicit On
Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Encrypts a text under a key with AES. The key and the IV are both taken from a SHA-256 hash of
''' the key text, so the same text and key always give the same result, and callers can compare
''' results. The result is Base64, so it can be stored and shown as plain text.
''' </summary>
Public Class CryptoAPI

	Public Function Encrypt(ByVal strText As String, ByVal strKey As String) As String
		Dim bytHash() As Byte
		Dim bytIV(15) As Byte
		Dim bytText() As Byte

		' Nothing is treated as an empty text.
		If strText Is Nothing Then strText = ""
		If strKey Is Nothing Then strKey = ""

		Using objSHA As SHA256 = SHA256.Create(), objAES As Aes = Aes.Create()
			bytHash = objSHA.ComputeHash(Encoding.UTF8.GetBytes(strKey))
			Array.Copy(bytHash, bytIV, 16)
			objAES.Key = bytHash
			objAES.IV = bytIV
			bytText = Encoding.UTF8.GetBytes(strText)
			Using objEncryptor As ICryptoTransform = objAES.CreateEncryptor()
				Encrypt = Convert.ToBase64String(objEncryptor.TransformFinalBlock(bytText, 0, bytText.Length))
			End Using
		End Using
	End Function

End Class

Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Class CEncrypt
	'takes a string for an input
	'and returns an encryption of this string

	Function EncryptAES(ByVal stringToEncrypt As String) As String

		'use fixed initialization vector and key
		'this is to avoid the need to manage key data files
		Dim byteIV() As Byte = New Byte(15) {} 'placeholder IV
		Dim byteKey() As Byte = New Byte(31) {} 'placeholder key

		'create an AES instance
		Dim objAes As Aes = Aes.Create()
		objAes.Key = byteKey
		objAes.IV = byteIV

		'the IV is the same so that the data is always encrypted the same and can be searched.

		'use CFB mode
		objAes.Mode = CipherMode.CFB

		'get AES encryptor interface
		Dim objAESEncryptor As ICryptoTransform = objAes.CreateEncryptor()

		'encrypt the data
		Dim byteToEncrypt() As Byte = Encoding.ASCII.GetBytes(stringToEncrypt)
		Dim encrypted As String = Convert.ToBase64String(objAESEncryptor.TransformFinalBlock(byteToEncrypt, 0, byteToEncrypt.Length))

		'clear the AES provider
		objAes.Clear()

		Return encrypted

	End Function

	Function DecryptAES(ByVal encryptedString As String) As String

		'use fixed initialization vector and key
		'this is to avoid the need to manage key data files
		Dim byteIV() As Byte = New Byte(15) {} 'placeholder IV
		Dim byteKey() As Byte = New Byte(31) {} 'placeholder key

		'create an AES instance
		Dim objAes As Aes = Aes.Create()
		objAes.Key = byteKey
		objAes.IV = byteIV

		'use CFB mode
		objAes.Mode = CipherMode.CFB

		'get AES decryptor interface
		Dim AESDecryptor As ICryptoTransform = objAes.CreateDecryptor()

		'decript the data and convert to ASCII
		Dim byteToDecrypt() As Byte = Convert.FromBase64String(encryptedString)
		Dim byteDecoded() As Byte = AESDecryptor.TransformFinalBlock(byteToDecrypt, 0, byteToDecrypt.Length)
		Dim strDecoded As String = Encoding.ASCII.GetString(byteDecoded)

		'clear down and return the decoded data
		objAes.Clear()
		Return strDecoded
	End Function
End Class

Imports System
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AES-GCM helpers. Output layout is nonce (12 bytes), ciphertext (same length as input), then tag
''' (16 bytes). Example: 5 input bytes give 33 output bytes.
''' </summary>
Public Module AesGcmCrypto

	Public Function Encrypt(plainText As String, secret As String) As String
		If plainText.IsEmpty Then Return ""
		Return Convert.ToBase64String(Encrypt(Encoding.UTF8.GetBytes(plainText), secret))
	End Function

	''' <summary>
	''' The result can be passed straight to Decrypt with the same secret.
	''' </summary>
	Public Function Encrypt(data() As Byte, secret As String) As Byte()
		'Verifica los datos de entrada
		If data.IsEmpty Then Return Nothing

		Const NonceSize As Integer = 12
		' A fresh nonce per call, so the same input and secret never produce the same output.
		Dim nonce(NonceSize - 1) As Byte                        'Genera un vector de inicialización aleatoria (nonce) para el cifrado AES-GCM.
		RandomNumberGenerator.Fill(nonce)

		' The secret's UTF-8 bytes, padded with "0" and cut to 32, so a secret with accents or "ñ"
		' still gives the 32 key bytes AesGcm takes.
		Dim keybytes As Byte() = Encoding.UTF8.GetBytes(secret.PadRight(32, "0"c))            'Se requiere una clave de 32 bytes para AES-GCM, por lo que se recorta o rellena el secreto para que tenga ese tamaño
		Array.Resize(keybytes, 32)

		Dim cipherText(data.Length - 1) As Byte
		Dim tag(15) As Byte
		' The tag size of 16 must match the length of the tag array.
		Using aes As New AesGcm(keybytes, 16)
			aes.Encrypt(nonce, data, cipherText, tag)
		End Using

		Dim result(nonce.Length + cipherText.Length + tag.Length - 1) As Byte	'Unir los componentes del resultado
		Buffer.BlockCopy(nonce, 0, result, 0, nonce.Length)
		Buffer.BlockCopy(cipherText, 0, result, nonce.Length, cipherText.Length)
		Buffer.BlockCopy(tag, 0, result, nonce.Length + cipherText.Length, tag.Length)
		Return result

	End Function

	''' <summary>
	''' Input must be at least 28 bytes, the nonce plus the tag. A wrong secret or altered bytes
	''' make AesGcm.Decrypt throw a CryptographicException.
	''' </summary>
	Public Function Decrypt(encryptedData() As Byte, secret As String) As Byte()
		Dim nonce(11) As Byte
		Buffer.BlockCopy(encryptedData, 0, nonce, 0, 12)

		Dim tag(15) As Byte
		Buffer.BlockCopy(encryptedData, encryptedData.Length - 16, tag, 0, 16)

		Dim cipherText(encryptedData.Length - 12 - 16 - 1) As Byte
		Buffer.BlockCopy(encryptedData, 12, cipherText, 0, cipherText.Length)

		' Must derive the key exactly as Encrypt does, or the tag check fails.
		Dim keybytes As Byte() = Encoding.UTF8.GetBytes(secret.PadRight(32, "0"c))         'Se requiere una clave de 32 bytes para AES-GCM, por lo que se recorta o rellena el secreto para que tenga ese tamaño
		Array.Resize(keybytes, 32)

		Dim decryptedData(cipherText.Length - 1) As Byte
		Using aes As New AesGcm(keybytes, 16)
			aes.Decrypt(nonce, cipherText, tag, decryptedData)
		End Using

		Return decryptedData

	End Function

	''' <summary>
	''' Descifra un texto usando AES-GCM y devuelve el resultado en formato de texto.
	''' </summary>
	Public Function Decrypt(encryptedText As String, secret As String) As String
		Dim encryptedData As Byte() = Convert.FromBase64String(encryptedText)
		Dim decryptedData As Byte() = Decrypt(encryptedData, secret)
		Return Encoding.UTF8.GetString(decryptedData)
	End Function

End Module

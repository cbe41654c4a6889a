' Encrypts and decrypts strings with AES, using a key derived by PBKDF2-SHA512 from a passphrase.
' Encrypt returns Base64 of a 16-byte salt, a 16-byte random IV and the ciphertext, and Decrypt
' splits that layout apart and derives the key again from the stored salt. The salt is drawn once
' per process, so Encrypt can cache derived keys by passphrase. Decrypt always derives afresh,
' which lets it read text encrypted in an earlier run.
Imports System.Collections.Generic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class Crypt
	''' <summary>
	''' Keysize is a constant, so this still gets 16 random bytes even though it is declared later.
	''' </summary>
	Private Shared saltStringBytes As Byte() = GenerateRandomEntropy(Keysize)
	Private Const Keysize As Integer = 128
	Private Const DerivationIterations As Integer = 1000
	Private Shared sharedAes As Aes = System.Security.Cryptography.Aes.Create()
	Private Shared keyCache As New Dictionary(Of String, Byte())

	Public Shared Function Encrypt(ByVal plainText As String, ByVal passPhrase As String) As String
		Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
		Dim key As Byte()
		SyncLock keyCache
			If keyCache.ContainsKey(passPhrase) Then
				key = keyCache(passPhrase)
			Else
				' Derives a 16-byte key, which gives AES-128; PBKDF2 runs only on the first use of
				' each passphrase in this process.
				key = Rfc2898DeriveBytes.Pbkdf2(passPhrase, saltStringBytes, DerivationIterations, _
						HashAlgorithmName.SHA512, 16)
				keyCache.Add(passPhrase, key)
			End If
		End SyncLock
		Dim iv As Byte() = GenerateRandomEntropy(Keysize)
		Using cryptoTransform As ICryptoTransform = sharedAes.CreateEncryptor(key, iv)
			Using memoryStream As New MemoryStream()
				Using cryptoStream As New CryptoStream(memoryStream, cryptoTransform, CryptoStreamMode.Write)
					cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
					cryptoStream.FlushFinalBlock()
					' Bytes 0–15 hold the salt, 16–31 the IV and the rest the ciphertext, matching
					' the split in Decrypt.
					Return Convert.ToBase64String(saltStringBytes.Concat(iv).ToArray().Concat(memoryStream.ToArray()).ToArray())
				End Using
			End Using
		End Using
	End Function

	Public Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String) As String
		Dim allBytes As Byte() = Convert.FromBase64String(cipherText)
		Dim saltStringBytes As Byte() = allBytes.Take(16).ToArray()
		Dim ivStringBytes As Byte() = allBytes.Skip(16).Take(16).ToArray()
		Dim cipherTextBytes As Byte() = allBytes.Skip(32).Take(allBytes.Length - 32).ToArray()
		Dim key As Byte() = Rfc2898DeriveBytes.Pbkdf2(passPhrase, saltStringBytes, DerivationIterations, HashAlgorithmName.SHA512, 16)
		Using aesManaged As Aes = Aes.Create()
			Using cryptoTransform As ICryptoTransform = aesManaged.CreateDecryptor(key, ivStringBytes)
				Using memoryStream As New MemoryStream(cipherTextBytes)
					Using cryptoStream As New CryptoStream(memoryStream, cryptoTransform, CryptoStreamMode.Read)
						Using streamReader As New StreamReader(cryptoStream, Encoding.UTF8)
							Return streamReader.ReadToEnd()
						End Using
					End Using
				End Using
			End Using
		End Using
	End Function

	''' <summary>
	''' Genera una secuencia aleatoria de bits
	''' </summary>
	''' <param name="bits">Número de bits a generar</param>
	Private Shared Function GenerateRandomEntropy(bits As Integer) As Byte()
		' VB's "/" yields a Double, so 128 bits gives 16.0, an upper bound of 15, and 16 bytes.
		Dim random_bytes(bits / 8 - 1) As Byte
		Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
			rng.GetBytes(random_bytes)
		End Using

		Return random_bytes
	End Function
End Class

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module SharedRoutines

	''' <summary>
	''' Each read builds a new zero-length array. Decrypt returns one to signal failure, so callers
	''' should test the result's length.
	''' </summary>
	Public ReadOnly Property NullByteArray As Byte()
		Get
			Dim Bytes(-1) As Byte
			Return Bytes
		End Get
	End Property
	Public Function TextToBytes(Text As String) As Byte()
		' ASCII encoding turns any character above 127 into '?', so non-ASCII text does not
		' round-trip through BytesToText.
		Return Encoding.ASCII.GetBytes(Text)
	End Function
	Public Function BytesToText(Bytes() As Byte) As String
		Return New String(Encoding.ASCII.GetChars(Bytes))
	End Function
	''' <summary>
	''' Joins B and C first, then puts A in front, so the result is in the order A, B, C.
	''' </summary>
	Public Function ConcateBytes(A As Byte(), B As Byte(), C As Byte()) As Byte()
		Return ConcateBytes(A, ConcateBytes(B, C))
	End Function
	Public Function ConcateBytes(A As Byte(), B As Byte()) As Byte()
		' If both inputs are empty, the bounds are 0 To -1, which gives an empty array rather than
		' an error.
		Dim NewData(0 To A.Length + B.Length - 1) As Byte
		Array.Copy(A, NewData, A.Length)
		Array.Copy(B, 0, NewData, A.Length, B.Length)
		Return NewData
	End Function
	Public Function BytesToBase64(Data As Byte()) As String
		Return System.Convert.ToBase64String(Data)
	End Function
	Public Function Base64ToBytes(Data As String) As Byte()
		Return System.Convert.FromBase64String(Data)
	End Function

End Module

Public Class Crypto_Engine

	''' <summary>
	''' Tags for the records in a key file. The numbers are what gets written, so changing them
	''' makes existing key files unreadable.
	''' </summary>
	Public Enum KeyFileTypes As Integer
		Key = 0
		IV = 1
		PassSalt = 2
		PassHash = 3
	End Enum
	Public Enum FileDataTypes As Integer
		Name = 0
		Data = 1
	End Enum
	''' <summary>
	''' Tags for the records in an encrypted message. Decrypt matches records by these numbers, so
	''' existing values must stay fixed.
	''' </summary>
	Public Enum DataTypes As Integer
		Text = 0
		FileData = 1
		DataHash = 2
		PassHash = 3
		PassSalt = 4
		EncryptedData = 5
		IV = 6
	End Enum

	''' <summary>
	''' The key size in bits. A generated key file key is 256 / 8 = 32 bytes.
	''' </summary>
	Private Const KeySize As Integer = 256
	Private BlockSize As Integer
	''' <summary>
	''' Reads the block size in bits from a throwaway AES provider. AES always reports 128, so the
	''' IVs below are 128 / 8 = 16 bytes long.
	''' </summary>
	Sub New()
		Dim AES As New AesCryptoServiceProvider
		BlockSize = AES.BlockSize
		AES.Dispose()
	End Sub

#Region "Encrypt"
	Public Function Encrypt(ByVal Parameters As CryptoParams) As Byte()

		Dim DataToCompile As New List(Of Byte_Compiler.DataValue)
		Dim EncryptedData() As Byte
		Dim DataHash() As Byte
		' This 8-byte salt feeds both the password derivation and PassHash, and it is stored with
		' the message so Decrypt can repeat both.
		Dim PassSalt() As Byte = Crypto_Utils.GenerateRandBytes(8)
		Dim PassHash() As Byte

		Dim Key = GenerateKey(Parameters, PassSalt)

		If Parameters.UseKeyFile = True Then
			' Writes a new random key file whose key and IV are encrypted under the password key.
			' The data itself is then encrypted with the key file's own pair.
			Dim KeyFile = GenerateKeyFile(Parameters.KeyFileLoc, Key)
			' PassHash must be computed while Key still holds the password pair, because the next
			' line replaces Key with the key file pair. The hash ties password, key file and salt
			' together.
			PassHash = Crypto_Utils.ComputeHash(ConcateBytes(ConcateBytes(Key.Key, Key.IV), ConcateBytes(KeyFile.Key, KeyFile.IV), PassSalt))
			Key = KeyFile.Clone()
			KeyFile.Dispose()
		Else
			PassHash = Crypto_Utils.ComputeHash(ConcateBytes(Key.Key, Key.IV, PassSalt))
			'a raw key serves many messages, so each one gets its own random IV, stored with it
			If Parameters.UseKey = True Then
				Key.IV = Crypto_Utils.GenerateRandBytes(BlockSize / 8)
				DataToCompile.Add(New Byte_Compiler.DataValue(DataTypes.IV, Key.IV))
			End If
		End If

		EncryptedData = Crypto_Utils.CryptAES(Key, Parameters.Data, True)
		Parameters.Data = Nothing

		DataHash = Crypto_Utils.ComputeHash(EncryptedData)

		' Records are written as IV (raw key only), DataHash, PassHash, PassSalt, EncryptedData.
		' Decrypt picks them out by tag, so their order does not matter to it.
		DataToCompile.Add(New Byte_Compiler.DataValue(DataTypes.DataHash, DataHash))
		DataToCompile.Add(New Byte_Compiler.DataValue(DataTypes.PassHash, PassHash))
		DataToCompile.Add(New Byte_Compiler.DataValue(DataTypes.PassSalt, PassSalt))
		DataToCompile.Add(New Byte_Compiler.DataValue(DataTypes.EncryptedData, EncryptedData))

		Dim CompiledData() As Byte = Byte_Compiler.ByteCompilerEngine.CompileData(DataToCompile.ToArray)

		EncryptedData = Nothing
		PassSalt = Nothing
		DataHash = Nothing
		PassHash = Nothing
		Key.Dispose()

		Return CompiledData

	End Function

#End Region

#Region "Decrypt"

	Public Function Decrypt(ByVal Parameters As CryptoParams) As Byte()

		Dim DecryptedData As Byte() 'the value to return
		Dim EncryptedData() As Byte = NullByteArray 'the encrypted data
		Dim PassSalt() As Byte = NullByteArray 'the salt generated from when the encryption was made
		Dim DataHash() As Byte = NullByteArray 'the hash of the encrypted data
		Dim PassHash() As Byte = NullByteArray 'the hash of the key and the salt
		Dim MessageIV() As Byte = Nothing 'the IV of a message under a raw key; older messages have none

		' A record with an unknown tag is ignored, and a repeated tag keeps its last value. A
		' missing record stays an empty array.
		For Each DataValue In Byte_Compiler.ByteCompilerEngine.DecompileData(Parameters.Data)
			Select Case DataValue.DataType
				Case DataTypes.DataHash
					DataHash = DataValue.Data
				Case DataTypes.PassHash
					PassHash = DataValue.Data
				Case DataTypes.PassSalt
					PassSalt = DataValue.Data
				Case DataTypes.EncryptedData
					EncryptedData = DataValue.Data
				Case DataTypes.IV
					MessageIV = DataValue.Data
			End Select
		Next
		Parameters.Data = Nothing

		'now we check if the data is currupt
		If Crypto_Utils.CompareHash(EncryptedData, DataHash) = True Then

			Dim Key As New KeyPair

			Try
				' Every failure inside GetKey calls On_Error with ThrowAfter set to True. That
				' raises the event and throws, and the throw lands here, so Decrypt returns an
				' empty array instead of propagating it.
				Key = GetKey(Parameters, PassSalt, PassHash)
				' A stored message IV replaces the derived or supplied IV but keeps the key.
				' Encrypt writes one only on the raw-key path without a key file.
				If MessageIV IsNot Nothing Then Key = New KeyPair With {.Key = Key.Key, .IV = MessageIV}
			Catch

				DecryptedData = NullByteArray
				Return DecryptedData
			End Try

			Dim ToReturn() As Byte = NullByteArray

			Try
				ToReturn = Crypto_Utils.CryptAES(Key, EncryptedData, False)
			Catch ex As Exception
				' Passes False, so an AES failure is reported through the event and turned into an
				' empty result rather than an exception.
				On_Error(ErrorCode.SeeException, ex, False)

				DecryptedData = NullByteArray
				Return DecryptedData
			End Try
			EncryptedData = Nothing

			DecryptedData = ToReturn
		Else
		'Corrupt Data
			On_Error(ErrorCode.CorruptData, New ApplicationException("Encrypted data does not match hash!"), False)
			DecryptedData = NullByteArray
			Return DecryptedData
		End If
		Return DecryptedData

	End Function


	Private Function GetKey(Parameters As CryptoParams, ByVal PassSalt() As Byte, ByVal PassHash() As Byte) As KeyPair

		Dim PasswordKey As New KeyPair

		If Parameters.UseKey = True Then
			' With UseKey set, the password is not used at all. The supplied pair is checked
			' against PassHash like a derived one.
			PasswordKey = Parameters.Key
		Else
			' Must use the same salt, sizes and 1000 iterations as GenerateKey, or the derived
			' pair will not match the one used to encrypt.
			Crypto_Utils.MakeKeyAndIV(Parameters.Password, PassSalt, KeySize, BlockSize, PasswordKey.Key, PasswordKey.IV, 1000)
		End If

		If Parameters.UseKeyFile = True Then

			If File.Exists(Parameters.KeyFileLoc) = True Then

				Dim KeyFile As New KeyPair
				Dim KeyFileData() As Byte

				Try
					KeyFileData = My.Computer.FileSystem.ReadAllBytes(Parameters.KeyFileLoc)
				Catch
					On_Error(ErrorCode.NoAccessKeyFile, New ApplicationException("Can't Access the Key File!"), True)
					Return New KeyPair
				End Try

				' Verification has two stages. KeyFileHash, built with the file's own salt, shows
				' the file was made under this password key. After that, the decrypted key file
				' pair must reproduce the message's PassHash.
				Dim KeyFileSalt() As Byte = NullByteArray 'the salt stored in the key file
				Dim KeyFileHash() As Byte = NullByteArray 'hash of the password key and the salt, used to verify the user's key file

				Try
					For Each DataValue In Byte_Compiler.ByteCompilerEngine.DecompileData(KeyFileData)
						Select Case DataValue.DataType
							Case KeyFileTypes.PassSalt
								KeyFileSalt = DataValue.Data
							Case KeyFileTypes.PassHash
								KeyFileHash = DataValue.Data
							Case KeyFileTypes.Key
								KeyFile.Key = DataValue.Data
							Case KeyFileTypes.IV
								KeyFile.IV = DataValue.Data
						End Select
					Next
				Catch ex As Exception
					' Passes True, so a key file that cannot be parsed stops here with an
					' exception.
					On_Error(ErrorCode.SeeException, ex, True)
				End Try

				'The Key File Data is Okay, Now lets check if it's verified
				If Crypto_Utils.CompareHash(ConcateBytes(PasswordKey.Key, PasswordKey.IV, KeyFileSalt), KeyFileHash) = True Then
					Try
						' The stored key and IV were each encrypted under the password key in
						' GenerateKeyFile. Decrypting them gives the pair that actually encrypted
						' the message.
						KeyFile.Key = Crypto_Utils.CryptAES(PasswordKey, KeyFile.Key, False)
						KeyFile.IV = Crypto_Utils.CryptAES(PasswordKey, KeyFile.IV, False)
					Catch ex As Exception
						On_Error(ErrorCode.SeeException, ex, True)
						Return New KeyPair
					End Try
					'This file may be verified
					If Crypto_Utils.CompareHash(ConcateBytes(ConcateBytes(PasswordKey.Key, PasswordKey.IV), ConcateBytes(KeyFile.Key, KeyFile.IV), PassSalt), PassHash) Then
						'This key file is Correct!
						Return KeyFile
					Else
						On_Error(ErrorCode.IncorrectKeyFile, New ApplicationException("Incorrect Key File!"), True)
					End If
				Else
					On_Error(ErrorCode.InvalidKeyFile, New ApplicationException("Invalid Key File!"), True)
				End If
			Else
				On_Error(ErrorCode.NoAccessKeyFile, New ApplicationException("Can't find the Key File!"), True)
			End If

		Else

			' Recomputes the hash exactly as Encrypt did for a non-key-file message (key, IV,
			' salt) and compares it with the stored one.
			Dim PassHash2() As Byte = Crypto_Utils.ComputeHash(ConcateBytes(PasswordKey.Key, PasswordKey.IV, PassSalt))
			If Crypto_Utils.CompareHashes(PassHash2, PassHash) = True Then
				Return PasswordKey
			Else
				On_Error(ErrorCode.IncorrectKey, New ApplicationException("Incorrect Key!"), True)
			End If

		End If

		Return New KeyPair

	End Function

#End Region

#Region "Error Handling"
	Public Enum ErrorCode As Integer
		SeeException = 0
		CorruptData = 1
		IncorrectKey = 2
		IncorrectKeyFile = 3
		NoAccessKeyFile = 4
		InvalidKeyFile = 5
	End Enum
	Public Event OnError(Error_Code As ErrorCode, Ex As Exception)
	''' <summary>
	''' Handlers receive the specific code and exception, but when ThrowAfter is True the caller
	''' only gets a generic ApplicationException.
	''' </summary>
	Private Sub On_Error(ByVal Error_Code As ErrorCode, ByVal Ex As Exception, Optional ThrowAfter As Boolean = True)
		RaiseEvent OnError(Error_Code, Ex)
		If ThrowAfter = True Then
			Throw New ApplicationException("An error occured, and was reported.")
		End If
	End Sub

#End Region

#Region "Generate Key & KeyFile"
	Private Function GenerateKey(Parameters As CryptoParams, ByVal PassSalt() As Byte) As KeyPair

		' Returns a clone rather than the caller's pair, because Encrypt may overwrite the IV and
		' always disposes the pair it gets back.
		If Parameters.UseKey = True Then Return Parameters.Key.Clone()

		Dim PasswordKey As New KeyPair
		Crypto_Utils.MakeKeyAndIV(Parameters.Password, PassSalt, KeySize, BlockSize, PasswordKey.Key, PasswordKey.IV, 1000)
		Return PasswordKey

	End Function
	Private Function GenerateKeyFile(ByVal KeyFileLoc As String, ByVal Key As KeyPair) As KeyPair
		Dim KeyFile As New KeyPair
		' For example, this gives 256 / 8 = 32 random key bytes and 128 / 8 = 16 random IV bytes.
		KeyFile.Key = Crypto_Utils.GenerateRandBytes(KeySize / 8)
		KeyFile.IV = Crypto_Utils.GenerateRandBytes(BlockSize / 8)

		Dim KeyFileEncrypted As New KeyPair

		KeyFileEncrypted.Key = Crypto_Utils.CryptAES(Key, KeyFile.Key, True)
		KeyFileEncrypted.IV = Crypto_Utils.CryptAES(Key, KeyFile.IV, True)

		' This 16-byte salt belongs to the key file alone and is separate from the message's
		' 8-byte salt. GetKey rebuilds KeyFileHash from it.
		Dim PassSalt() As Byte = Crypto_Utils.GenerateRandBytes(16)

		Dim KeyFileHash() As Byte = Crypto_Utils.ComputeHash(ConcateBytes(Key.Key, Key.IV, PassSalt))
		Dim ToCompile As New List(Of Byte_Compiler.DataValue)
		ToCompile.Add(New Byte_Compiler.DataValue(KeyFileTypes.Key, KeyFileEncrypted.Key))
		ToCompile.Add(New Byte_Compiler.DataValue(KeyFileTypes.IV, KeyFileEncrypted.IV))
		ToCompile.Add(New Byte_Compiler.DataValue(KeyFileTypes.PassSalt, PassSalt))
		ToCompile.Add(New Byte_Compiler.DataValue(KeyFileTypes.PassHash, KeyFileHash))

		Dim Result() As Byte = Byte_Compiler.ByteCompilerEngine.CompileData(ToCompile.ToArray())
		' Passing False for append replaces any existing file at that path. A previous key file
		' there is lost, along with access to messages encrypted under it.
		My.Computer.FileSystem.WriteAllBytes(KeyFileLoc, Result, False)

		KeyFileEncrypted.Dispose()

		' Returns the plain pair for Encrypt to use. Only the encrypted copy has been written to
		' disk.
		Return KeyFile

	End Function


#End Region

End Class

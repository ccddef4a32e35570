Public Class KeyPair

    Public Property Key As Byte()
    Public Property IV As Byte()

    ''' <summary>
    ''' The byte arrays are copied, so the clone keeps its values after Dispose on the original.
    ''' This throws if Key or IV is Nothing.
    ''' </summary>
    Public Function Clone() As KeyPair
        Dim Ret As New KeyPair

        Ret.Key = Key.Clone
        Ret.IV = IV.Clone
        Return Ret
    End Function

    ''' <summary>
    ''' This only drops the references. Other holders of the same arrays still see the bytes.
    ''' </summary>
    Public Sub Dispose()
        Key = Nothing
        IV = Nothing
    End Sub

End Class

Public Class CryptoParams

    Public Property Password As String = ""
    Public Property Key As New KeyPair
    Public Property UseKey As Boolean = False
    Public Property Data As Byte()
    Public Property UseKeyFile As Boolean = False
    Public Property KeyFileLoc As String = ""

    ''' <summary>
    ''' Data is left as it is, and the KeyPair instance is emptied for anyone sharing it.
    ''' </summary>
    Public Sub Dispose()
        Password = ""
        Key.Dispose()
        UseKey = False
        UseKeyFile = False
        KeyFileLoc = ""
    End Sub

End Class

Public Class Diffie_Hellman_Manager
    Private DH_Provider As New System.Security.Cryptography.ECDiffieHellmanCng

    Public Sub New()
        ' With the Hash derivation and SHA-256, DeriveKeyMaterial yields 32 bytes, which is a
        ' 256-bit AES key.
        DH_Provider.KeyDerivationFunction = Security.Cryptography.ECDiffieHellmanKeyDerivationFunction.Hash
        DH_Provider.HashAlgorithm = Security.Cryptography.CngAlgorithm.Sha256
    End Sub

    'Retrieves the public key to be exchanged between the two parties
    Public Function GetPublicKey() As Byte()
        Return DH_Provider.PublicKey.ToByteArray
    End Function

    ''' <summary>
    ''' Both parties get the same IV without sending it, because it is the first IV_Size_Bytes
    ''' of the SHA-256 of the derived key. For example, 16 takes hash bytes 0 to 15, and a value
    ''' above 32 runs past the hash and throws. Crypto_Engine.Encrypt still gives each message
    ''' under the returned key a random IV of its own; this IV goes into the key check.
    ''' </summary>
    Public Function DeriveKey(ByVal OtherParty_PublicKey() As Byte, ByVal IV_Size_Bytes As Integer) As KeyPair
        Dim KP As New KeyPair
        Dim OtherPartyKey As System.Security.Cryptography.CngKey = Security.Cryptography.CngKey.Import(OtherParty_PublicKey, System.Security.Cryptography.CngKeyBlobFormat.EccPublicBlob)
        Dim Temp_IV(IV_Size_Bytes - 1) As Byte
        KP.Key = DH_Provider.DeriveKeyMaterial(OtherPartyKey)
        Dim Temp_ComputedHash() As Byte = Crypto_Utils.ComputeHash(KP.Key)

        For i = 0 To IV_Size_Bytes - 1
            Temp_IV(i) = Temp_ComputedHash(i)
        Next

        KP.IV = Temp_IV
        Return KP
    End Function

End Class

' Static helpers over .NET cryptography: one-call AES, random bytes, SHA-256 hashing and
' comparison, and PBKDF2 derivation of a key and IV from a password and salt.
Imports System
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Public Class Crypto_Utils

    Public Shared Function CryptAES(ByVal Key As KeyPair, ByVal InBytes() As Byte, ByVal Encrypt As Boolean) As Byte()
        Dim Transform As ICryptoTransform
        Dim AES As New AesCryptoServiceProvider()
        AES.Padding = PaddingMode.PKCS7

        If Encrypt = True Then Transform = AES.CreateEncryptor(Key.Key, Key.IV) Else Transform = AES.CreateDecryptor(Key.Key, Key.IV)

        Dim outbytes() As Byte
        Try
            ' The whole buffer is processed as one final block, so decrypting with a wrong key or
            ' bad padding throws here; the Finally still disposes both objects.
            outbytes = Transform.TransformFinalBlock(InBytes, 0, InBytes.Length)
        Finally
            Transform.Dispose()
            AES.Dispose()
        End Try
        InBytes = Nothing
        Return outbytes
    End Function

    Public Shared Function GenerateRandBytes(ByVal Length As Long) As Byte()
        Dim rndb As New RNGCryptoServiceProvider()
        ' The upper bound is Length - 1, so a Length of 0 gives an empty array.
        Dim Data(Length - 1) As Byte

        rndb.GetBytes(Data)
        rndb.Dispose()
        Return Data
    End Function

    Public Shared Function ComputeHash(ByVal Data() As Byte) As Byte()
        Dim SHA256Manager As New SHA256CryptoServiceProvider
        Return SHA256Manager.ComputeHash(Data)
    End Function

    Public Shared Function CompareHashes(ByVal Hash_A As Byte(), ByVal Hash_B As Byte()) As Boolean
        ' Arrays of different lengths are unequal without any bytes being compared, and the loop
        ' stops at the first byte that differs.
        If Hash_A.Length = Hash_B.Length Then
            For i = 0 To Hash_A.Length - 1
                If Hash_A(i) <> Hash_B(i) Then Return False
            Next
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function CompareHash(ByVal Data() As Byte, ByVal Hash() As Byte) As Boolean
        Return CompareHashes(ComputeHash(Data), Hash)
    End Function

#Region "PBKDF2"
    Public Shared Sub MakeKeyAndIV(ByVal Password As String, ByVal Salt() As Byte, ByVal Key_size_bits As Integer, ByVal Block_size_bits As Integer, ByRef Key As Byte(), ByRef IV As Byte(), Optional ByVal Iterations As UInt32 = 1000)
        Dim DerivedBytes As New Rfc2898DeriveBytes(Password, Salt, Iterations)

        ' Bits become bytes by integer division, so 256 gives a 32-byte key. The second GetBytes
        ' continues the same derived stream, so with 128 the IV is the next 16 bytes, and swapping
        ' the two calls would change both values.
        Key = DerivedBytes.GetBytes(Key_size_bits \ 8)
        IV = DerivedBytes.GetBytes(Block_size_bits \ 8)
    End Sub
#End Region

End Class

''' <summary>
''' Keeps a key and IV as two Secure_Bytes instances. SetKey copies them in from a
''' CryptoEngine.KeyPair, DeriveKeyPair builds a new KeyPair from the stored bytes, and Dispose
''' clears both and replaces them with empty instances.
''' </summary>
Public Class Secure_KeyPair
    Public Property Key As New Secure_Bytes
    Public Property IV As New Secure_Bytes

    Public Sub SetKey(ByVal KeyPair As CryptoEngine.KeyPair)
        Key.SetBytes(KeyPair.Key)
        IV.SetBytes(KeyPair.IV)
    End Sub

    Public Sub MakeReadOnly()
        Key.MakeReadOnly()
        IV.MakeReadOnly()
    End Sub

    Public Function DeriveKeyPair() As CryptoEngine.KeyPair
        Dim Ret As New CryptoEngine.KeyPair
        Ret.Key = Key.GetBytes
        Ret.IV = IV.GetBytes
        Return Ret
    End Function

    Public Sub Dispose()
        Key.Clear()
        IV.Clear()
        Key = New Secure_Bytes
        IV = New Secure_Bytes
    End Sub
End Class

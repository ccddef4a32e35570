' Signs and verifies hashes with ECDSA over CNG keys, and creates keys and their public halves.
' SignatureParamters carries either a private CngKey or an exported public blob, and IsPrivateKey
' says which. The shared SignatureManager functions dispatch on SignatureAlgorithm to a new
' private ECDSA_Manager on each call. GenerateNewKey yields private parameters, and GetPublicKey
' turns them into public ones that serve only for VerifyHash.
Imports System.Security.Cryptography

Namespace Signing

    Public Class SignatureParamters
        Public Property IsPrivateKey As Boolean = False 'When this is true, this is a private key that can be used for signing/verifying. when this is false, it is a public key that can be used for VERIFICATION ONLY
        Public Enum Type
            ECDSA
        End Enum
        Public Property SignatureAlgorithm As Type
        Public Property ECDSA_Key_PublicBlob As Byte()
        Public Property ECDSA_PrivateKey As CngKey
    End Class

    Public Class SignatureManager

        Private Class ECDSA_Manager
            ''' <summary>
            ''' Replaced on each call, and each SignatureManager function creates a fresh manager,
            ''' so no provider is kept between calls.
            ''' </summary>
            Private ECDSA_Prov As ECDsaCng

            Public Function SignHash(ByVal Params As SignatureParamters, ByVal Hash() As Byte) As Byte()
                ' The hash bytes are signed as given, and no hashing is done here.
                ECDSA_Prov = New ECDsaCng(Params.ECDSA_PrivateKey)
                Return ECDSA_Prov.SignHash(Hash)
            End Function

            Public Function VerifyHash(ByVal Params As SignatureParamters, ByVal SignedHash() As Byte, ByVal Hash() As Byte) As Boolean
                If Params.IsPrivateKey Then
                    ECDSA_Prov = New ECDsaCng(Params.ECDSA_PrivateKey)
                Else
                    ' Public parameters hold no CngKey, so the blob stored by GetPublicKey is
                    ' imported back into a key.
                    ECDSA_Prov = New ECDsaCng(CngKey.Import(Params.ECDSA_Key_PublicBlob, CngKeyBlobFormat.EccPublicBlob))
                End If
                Return ECDSA_Prov.VerifyHash(Hash, SignedHash)
            End Function

            Public Function GenerateNewKey() As CngKey
                ' 521 is the key size in bits, which puts the key on the NIST P-521 curve.
                ECDSA_Prov = New ECDsaCng(521)
                Return ECDSA_Prov.Key
            End Function

            Public Function GetPublicKey(ByVal Key As CngKey) As Byte()
                Return Key.Export(CngKeyBlobFormat.EccPublicBlob)
            End Function

        End Class

        'Hash is SHA256
        Public Shared Function SignHash(ByVal Params As SignatureParamters, ByVal Hash() As Byte) As Byte()
            ' Public-only parameters cannot sign, so they are refused before any algorithm is
            ' chosen.
            If Not Params.IsPrivateKey Then Throw New ApplicationException("A hash must be signed with a private key!")

            Select Case Params.SignatureAlgorithm
                Case SignatureParamters.Type.ECDSA
                    Dim ECDSA_Manager As New ECDSA_Manager
                    Return ECDSA_Manager.SignHash(Params, Hash)
                Case Else
                    ' Any algorithm other than ECDSA yields NullByteArray instead of a signature.
                    Return NullByteArray
            End Select
        End Function

        'Hash is SHA256
        Public Shared Function VerifyHash(ByVal Params As SignatureParamters, ByVal SignedHash() As Byte, ByVal Hash() As Byte) As Boolean

            Select Case Params.SignatureAlgorithm
                Case SignatureParamters.Type.ECDSA
                    Dim ECDSA_Manager As New ECDSA_Manager
                    Return ECDSA_Manager.VerifyHash(Params, SignedHash, Hash)
                Case Else
                    ' An unknown algorithm verifies as False instead of throwing.
                    Return False
            End Select
        End Function

        Public Shared Function GenerateNewKey(ByVal Algorithm As SignatureParamters.Type) As SignatureParamters
            Dim Ret As New SignatureParamters
            Ret.SignatureAlgorithm = Algorithm
            Ret.IsPrivateKey = True
            Select Case Algorithm
                Case SignatureParamters.Type.ECDSA
                    Dim ECDSA_Manager As New ECDSA_Manager
                    ' For any other algorithm, Ret comes back marked private but with no key set.
                    Ret.ECDSA_PrivateKey = ECDSA_Manager.GenerateNewKey
            End Select
            Return Ret
        End Function

        Public Shared Function GetPublicKey(ByVal PrivateParams As SignatureParamters) As SignatureParamters
            ' Parameters that are already public come back as the same object, not a copy.
            If Not PrivateParams.IsPrivateKey Then Return PrivateParams
            Dim Ret As New SignatureParamters
            Ret.SignatureAlgorithm = PrivateParams.SignatureAlgorithm
            Ret.IsPrivateKey = False
            If PrivateParams.SignatureAlgorithm = SignatureParamters.Type.ECDSA Then
                Dim ECDSA_Manager As New ECDSA_Manager
                ' Only the public blob goes into Ret; the private key object is not carried over.
                Ret.ECDSA_Key_PublicBlob = ECDSA_Manager.GetPublicKey(PrivateParams.ECDSA_PrivateKey)
            End If
            Return Ret
        End Function


    End Class

End Namespace

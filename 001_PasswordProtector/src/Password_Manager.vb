Imports System.ComponentModel
Imports CryptoEngine

Public Class Password_Manager
#Region "Major Variables"
    ''' <summary>
    ''' Stores all relevant data
    ''' </summary>
    ''' <remarks></remarks>
    WithEvents DB_Mgr As Database_Manager
    ''' <summary>
    ''' Passes the loading of names into a thread for quicker operation
    ''' </summary>
    ''' <remarks></remarks>
    WithEvents LoadNames_BW As New BackgroundWorker
    ''' <summary>
    ''' Passes the changing of password into a thread to prevent hanging
    ''' </summary>
    ''' <remarks></remarks>
    WithEvents ChangePass_BW As New BackgroundWorker
    ''' <summary>
    ''' Handles the launching of browser from the main thread
    ''' </summary>
    ''' <remarks></remarks>
    WithEvents URL_Launcher_BW As New BackgroundWorker
    Const KeySize As Integer = 256
    Private BlockSize As Integer
    ''' <summary>
    ''' Holds the Master Key
    ''' </summary>
    ''' <remarks></remarks>
    Private MasterKey As New Secure_KeyPair
    ''' <summary>
    ''' True when a Master Key has been set
    ''' </summary>
    ''' <remarks></remarks>
    Private KeySet As Boolean = False
    Private SetNewDatabase As Boolean = False
#End Region
#Region "Events"
    ''' <summary>
    ''' Called When ALL The Names Have Been Passed From The Database
    ''' </summary>
    ''' <param name="Items">Array of all found passwords</param>
    ''' <remarks></remarks>
    Public Event GetNamesAsyncResult(ByVal Items() As PasswordItem)
    ''' <summary>
    ''' When an error has occured
    ''' </summary>
    ''' <param name="Error_Code"></param>
    ''' <param name="Error_Data"></param>
    ''' <remarks></remarks>
    Public Event OnError(ByVal Error_Code As ErrorCode, ByVal Error_Data As Error_Reporting.ErrorData)
    ''' <summary>
    ''' When a new database is made/loaded (i.e will require a master key for decryption of the Password_Vault)
    ''' </summary>
    ''' <remarks></remarks>
    Public Event New_Database()
    ''' <summary>
    ''' Called when an Abort Load is Occur during loading of Database (user refuses to accept broken hash)
    ''' </summary>
    ''' <remarks></remarks>
    Public Event AbortLoad()
    ''' <summary>
    ''' Called when an Async operation is currently occuringb preventing full function of Password Manager
    ''' </summary>
    ''' <value>True if Password Vault is currently doing asynchronous operations</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LoadingAsyncOperation As Boolean
        Get
            ' URL_Launcher_BW is not counted, so opening a link never holds up vault operations.
            If LoadNames_BW.IsBusy Or ChangePass_BW.IsBusy Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Called when ChangePass Asynchronous operation is completed
    ''' </summary>
    ''' <param name="Success">Returns true if operation is successful, false otherwise</param>
    ''' <remarks></remarks>
    Public Event ChangePassComplete(ByVal Success As Boolean)
#End Region
#Region "Initialisation"
    ''' <summary>
    ''' Initialises All Variables Required For Class To Operate
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' AES fixes the block size at 128 bits, so BlockSize is 128 and IVs are 16 bytes.
        Dim Temp_AES As New System.Security.Cryptography.AesCryptoServiceProvider
        BlockSize = Temp_AES.BlockSize
        Temp_AES.Dispose()

        DB_Mgr = New Database_Manager
    End Sub
    ''' <summary>
    ''' Initialises All Variables Required For Class To Operate
    ''' </summary>
    ''' <param name="Database_Loc">The location of the encrypted database file</param>
    ''' <remarks></remarks>
    Public Sub Initialise(ByVal Database_Loc As String)
        DB_Mgr.Initialise(Database_Loc)
    End Sub
#End Region
#Region "Key Management"
#Region "Create"
    ''' <summary>
    ''' Creates A New Pass Key And Sets The New Pass Of Database
    ''' </summary>
    ''' <param name="Password">The new password to set</param>
    ''' <returns>Returns True On Success, False On Failure</returns>
    ''' <remarks></remarks>
    Public Function SetNewPass(ByVal Password As String) As Boolean
        Try
            '################## VERIFIED SECURE ##################
            Dim SK As New KeyPair
            ' PassSalt feeds key derivation and KeySalt salts the verification hash. Both are new
            ' on every call, so an old hash never matches the new password.
            Dim PassSalt As Byte() = Crypto_Utils.GenerateRandBytes(16)
            Dim KeySalt As Byte() = Crypto_Utils.GenerateRandBytes(16)
            Crypto_Utils.MakeKeyAndIV(Password, PassSalt, KeySize, BlockSize, SK.Key, SK.IV)

            Dim TestHash As Byte() = Crypto_Utils.ComputeHash(ConcateBytes(SK.Key, SK.IV, KeySalt))
            ' SetMetadata writes the database file immediately.
            DB_Mgr.SetMetadata(TestHash, KeySalt, PassSalt)
            MasterKey = New Secure_KeyPair
            MasterKey.SetKey(SK)
            KeySet = True
            SK.Dispose()
            Return True
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Creates A New Pass Key And Sets The New Pass Of Database
    ''' </summary>
    ''' <param name="Password">The new Password to set</param>
    ''' <param name="KeyFileLoc">The location of the Keyfile</param>
    ''' <returns>Returns True On Success, False On Failure</returns>
    ''' <remarks></remarks>
    Public Function SetNewPass(ByVal Password As String, ByVal KeyFileLoc As String) As Boolean
        Try
            '################## VERIFIED SECURE ##################
            Dim PasswordKey As New KeyPair
            Dim KeySalt As Byte() = Crypto_Utils.GenerateRandBytes(16)
            Dim PassSalt As Byte() = Crypto_Utils.GenerateRandBytes(16)
            Crypto_Utils.MakeKeyAndIV(Password, PassSalt, KeySize, BlockSize, PasswordKey.Key, PasswordKey.IV)

            ' The vault key is random and stored only in the key file, encrypted under the
            ' password key. MasterKey becomes this random key, not the password key.
            Dim DB_Key As KeyPair = GenerateKeyFile(KeyFileLoc, PasswordKey)
            ' The hash covers the password key, the key-file key and KeySalt together, so SetUpKey
            ' needs both the right password and the matching key file.
            Dim TestHash As Byte() = Crypto_Utils.ComputeHash(ConcateBytes(ConcateBytes(PasswordKey.Key, PasswordKey.IV), ConcateBytes(DB_Key.Key, DB_Key.IV), KeySalt))
            ' This is disposed only after GenerateKeyFile and the hash have used it.
            PasswordKey.Dispose()

            DB_Mgr.SetMetadata(TestHash, KeySalt, PassSalt)
            MasterKey = New Secure_KeyPair
            MasterKey.SetKey(DB_Key)
            KeySet = True
            DB_Key.Dispose()

            Return True
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
#End Region
#Region "Sets"
    ''' <summary>
    ''' Sets Up New Pass Key With Given Password
    ''' </summary>
    ''' <param name="Password">The password to set the key to</param>
    ''' <returns>Returns True if the key was set up, False on failure or incorrect password</returns>
    ''' <remarks></remarks>
    Public Function SetUpKey(ByVal Password As String) As Boolean
        Try
            '################## VERIFIED SECURE ##################
            Dim Metadata As Database_Manager.Metadata_Item = DB_Mgr.GetMetadata
            Dim PasswordKey As New KeyPair
            Dim PassSalt As Byte() = Metadata.PassSalt
            Dim KeySalt As Byte() = Metadata.KeySalt
            Dim Hash As Byte() = Metadata.KeyHash
            Crypto_Utils.MakeKeyAndIV(Password, PassSalt, KeySize, BlockSize, PasswordKey.Key, PasswordKey.IV)

            ' The password is correct only if hashing the derived key, IV and stored KeySalt
            ' reproduces the hash that SetNewPass saved.
            If Crypto_Utils.CompareHash(ConcateBytes(PasswordKey.Key, PasswordKey.IV, KeySalt), Hash) = True Then
                MasterKey = New Secure_KeyPair
                MasterKey.SetKey(PasswordKey)
                PasswordKey.Dispose()
                KeySet = True
                Return True
            Else
                MsgBox("Incorrect Password!", MsgBoxStyle.Exclamation)
                Return False
            End If
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sets Up New Pass Key With Given Key File
    ''' </summary>
    ''' <param name="Password">The password to set the key to</param>
    ''' <param name="KeyFileLoc">The location of the keyfile</param>
    ''' <returns>Returns True if the key was set up, False on failure, incorrect password or incorrect key file</returns>
    ''' <remarks></remarks>
    Public Function SetUpKey(ByVal Password As String, ByVal KeyFileLoc As String) As Boolean
        Try
            '################## VERIFIED SECURE ##################
            Dim Metadata As Database_Manager.Metadata_Item = DB_Mgr.GetMetadata
            Dim PasswordKey As New KeyPair
            Dim PassSalt As Byte() = Metadata.PassSalt
            Dim KeySalt As Byte() = Metadata.KeySalt
            Dim Hash As Byte() = Metadata.KeyHash
            Crypto_Utils.MakeKeyAndIV(Password, PassSalt, KeySize, BlockSize, PasswordKey.Key, PasswordKey.IV)

            Dim DB_KeyPair As KeyPair
            Try
                ' Reading the key file first checks the password against the file's own hash. A
                ' wrong password or a missing file throws, is already reported through OnError,
                ' and ends here as False.
                DB_KeyPair = GetKeyFromKeyFile(KeyFileLoc, PasswordKey)
            Catch ex As Exception
                Return False
            End Try
            ' This hash ties the password to one particular key file. A file made for another
            ' vault, even with the same password, decrypts but fails here.
            If Crypto_Utils.CompareHash(ConcateBytes(ConcateBytes(PasswordKey.Key, PasswordKey.IV), ConcateBytes(DB_KeyPair.Key, DB_KeyPair.IV), KeySalt), Hash) = True Then
                MasterKey = New Secure_KeyPair
                MasterKey.SetKey(DB_KeyPair)
                DB_KeyPair.Dispose()
                PasswordKey.Dispose()
                KeySet = True
                Return True
            Else
                MsgBox("Incorrect Key File!", MsgBoxStyle.Exclamation)
                Return False
            End If
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
#End Region
#Region "Recoveries"
#Region "Recovery Functions"
    Public Function SetRecoverPass(ByVal RecoverFile As String) As Integer
        Try
            '################### VERIFIED SECURE ##################
            If KeySet = False Then Return -1
            Dim SaltStr As String = BytesToBase64(Crypto_Utils.GenerateRandBytes(16))
            ' The raw count is 0 to 99999, taken from four random bytes. It is returned to the
            ' user and must be given back to RecoverPass, so only this raw value goes into the
            ' password text and salt below.
            Dim Iterations As UInteger = BitConverter.ToUInt32(Crypto_Utils.GenerateRandBytes(4), 0) Mod 100000
            Dim ActualIterations As UInteger = Iterations
            ' Small counts are raised to at least 1000, so derivation uses 1000 to 99999 rounds.
            ' For example, raw 437 derives with 1437 rounds, but 437 is what gets returned.
            ' RecoverPass repeats this exact step, so the two must stay identical.
            If ActualIterations < 1000 Then ActualIterations += 1000
            Dim RecoverKeys As New KeyPair
            ' The password text is the Base64 salt followed by the raw count in decimal. The salt
            ' is the hash of the ASCII bytes of that same text. RecoverPass rebuilds both from
            ' GetRecoveryString and the number the user supplies.
            Crypto_Utils.MakeKeyAndIV(SaltStr & Iterations, Crypto_Utils.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(SaltStr & Iterations)), KeySize, BlockSize, RecoverKeys.Key, RecoverKeys.IV, ActualIterations)
            ' The recovery file holds the current master key, encrypted under RecoverKeys, in the
            ' same tagged layout as a key file. This lets GetKeyFromKeyFile read it back.
            SaveKeyFile(RecoverFile, RecoverKeys, MasterKey.DeriveKeyPair)
            ' This is saved into the database metadata at once. A later call replaces it, and
            ' recovery files made before that can then no longer be opened.
            DB_Mgr.SetRecoveryString(SaltStr)
            ' The count is always below 100000, so it fits in an Integer. -1 is kept for failure.
            Return Iterations
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return -1
    End Function
    Public Function RecoverPass(ByVal Iterations As UInteger, ByVal RecoverFile As String) As Boolean
        Try
            ' Recovery only runs while the vault is locked. An unlocked vault returns False and
            ' leaves the file in place.
            If KeySet = True Then Return False
            Dim SaltStr As String = DB_Mgr.GetRecoveryString
            Dim ActualIterations As UInteger = Iterations
            If ActualIterations < 1000 Then ActualIterations += 1000
            Dim RecoverKeys As New KeyPair
            Crypto_Utils.MakeKeyAndIV(SaltStr & Iterations, Crypto_Utils.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(SaltStr & Iterations)), KeySize, BlockSize, RecoverKeys.Key, RecoverKeys.IV, ActualIterations)

            Dim RecoveredKey As KeyPair
            Try
                RecoveredKey = GetKeyFromKeyFile(RecoverFile, RecoverKeys)
            Catch ex As Exception
                Return False
            End Try
            ' This is reached only after the file decrypted and passed its hash check. Deleting it
            ' makes each recovery file single use.
            My.Computer.FileSystem.DeleteFile(RecoverFile)
            MasterKey = New Secure_KeyPair
            MasterKey.SetKey(RecoveredKey)
            ' Metadata is not touched here, so the stored hash and salts still match the existing
            ' password or key file.
            KeySet = True

            Return True
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
#End Region
#End Region
#Region "Changes"
    ''' <summary>
    ''' Asynchronously changes the password of the database
    ''' </summary>
    ''' <param name="NewPassword"></param>
    ''' <returns>Returns true on success, false on failiure</returns>
    ''' <remarks></remarks>
    Public Function ChangePass(ByVal NewPassword As String) As Boolean
        Try
            '##################### VERIFIED SECURE ######################
            If KeySet = False Then Return False 'This is Error Code 0
            ' The change is refused while names are loading or another change is running, because
            ' the worker rewrites every row.
            If LoadingAsyncOperation = True Then Return False
            ' This must be taken before SetNewPass replaces MasterKey. It is the only remaining
            ' copy of the key the items are still encrypted under, and it is handed to the worker.
            Dim OldKey As KeyPair = MasterKey.DeriveKeyPair
            Dim OldMetadata As Database_Manager.Metadata_Item = DB_Mgr.GetMetadata
            If SetNewPass(NewPassword) = True Then
                ' By now SetNewPass has saved the new salts and hash, but stored items stay under
                ' OldKey until ChangePass_BW_DoWork finishes and saves; if it fails, it puts the
                ' old metadata back. Recovery files made earlier hold the previous master key.
                ChangePass_BW.RunWorkerAsync({OldKey, OldMetadata})
                Return True
            Else
                Return False    '<- Failed, Don't Do Asychronous Operation
            End If
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Asynchronously changes the password of the database
    ''' </summary>
    ''' <param name="NewPassword"></param>
    ''' <param name="KeyFileLoc"></param>
    ''' <returns>Returns true on success, false on failure</returns>
    ''' <remarks></remarks>
    Public Function ChangePass(ByVal NewPassword As String, ByVal KeyFileLoc As String) As Boolean
        Try
            '##################### VERIFIED SECURE ######################
            If KeySet = False Then Return False 'This is Error Code 0
            If LoadingAsyncOperation = True Then Return False
            ' As in the password-only overload, this is the old master key. SetNewPass then writes
            ' a new key file with a new random vault key.
            Dim StoredKey As KeyPair = MasterKey.DeriveKeyPair
            Dim OldMetadata As Database_Manager.Metadata_Item = DB_Mgr.GetMetadata
            If SetNewPass(NewPassword, KeyFileLoc) = True Then
                ChangePass_BW.RunWorkerAsync({StoredKey, OldMetadata})
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Asynchonously called to encrypt all of the Database with the new MasterKey/Derived Key
    ''' </summary>
    ''' <param name="sender">BackgroundWorker calling function</param>
    ''' <param name="e">The args parsed (should contain the old Master Key and the old metadata)</param>
    ''' <remarks></remarks>
    Private Sub ChangePass_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ChangePass_BW.DoWork
        '################# VERIFIED SECURE ###################
        e.Result = True
        ' This is the old master key from ChangePass. MasterKey already holds the new one.
        Dim StoredPassKey As KeyPair = e.Argument(0)
        Dim OldItems As EncryptedPassItem() = {}
        Try
            OldItems = DB_Mgr.GetAllItems
            Dim PlainKey As KeyPair = MasterKey.DeriveKeyPair
            For Each Item As EncryptedPassItem In DB_Mgr.GetAllItems
                Item.Name = Crypto_Utils.CryptAES(StoredPassKey, Item.Name, False)
                Item.Username = Crypto_Utils.CryptAES(StoredPassKey, Item.Username, False)
                ' The stored item IV is itself encrypted under the master key. It must be
                ' decrypted here, before ItemKey is built from it.
                Item.IV = Crypto_Utils.CryptAES(StoredPassKey, Item.IV, False)
                Item.URL = Crypto_Utils.CryptAES(StoredPassKey, Item.URL, False)
                Item.Notes = Crypto_Utils.CryptAES(StoredPassKey, Item.Notes, False)
                Dim ItemKey As New KeyPair
                ' The per-item key is the master key bytes plus the item's own IV. The arrays are
                ' cloned so ItemKey holds its own copies.
                ItemKey.Key = StoredPassKey.Key.Clone
                ItemKey.IV = Item.IV.Clone
                Item.Password = Crypto_Utils.CryptAES(ItemKey, Item.Password, False)
                ItemKey.Dispose()

                ' Name and Username are encrypted with the master key's fixed IV, as AddPassword
                ' does. This keeps CheckName's ciphertext comparison valid under the new key.
                Item.Name = Crypto_Utils.CryptAES(PlainKey, Item.Name, True)
                Item.Username = Crypto_Utils.CryptAES(PlainKey, Item.Username, True)
                Item.URL = Crypto_Utils.CryptAES(PlainKey, Item.URL, True)
                Item.Notes = Crypto_Utils.CryptAES(PlainKey, Item.Notes, True)
                ItemKey = New KeyPair
                ItemKey.Key = PlainKey.Key.Clone
                ' Each item gets a fresh random IV of BlockSize / 8 bytes, which is 128 / 8 = 16.
                ItemKey.IV = Crypto_Utils.GenerateRandBytes(BlockSize / 8)
                Item.Password = Crypto_Utils.CryptAES(ItemKey, Item.Password, True)
                Item.IV = Crypto_Utils.CryptAES(PlainKey, ItemKey.IV, True)
                ItemKey.Dispose()

                ' SaveAfter is False so the file is written once after the loop, not once per
                ' item.
                DB_Mgr.Edit(Item, False)
            Next
            PlainKey.Dispose()
            DB_Mgr.SaveDB()
        Catch ex As Exception
            e.Result = False
            ' If any item throws, the items, the metadata and the master key go back to what they
            ' were, so the vault still opens as before the change.
            Try
                For Each Item As EncryptedPassItem In OldItems
                    DB_Mgr.Edit(Item, False)
                Next
                Dim OldMetadata As Database_Manager.Metadata_Item = e.Argument(1)
                DB_Mgr.SetMetadata(OldMetadata.KeyHash, OldMetadata.KeySalt, OldMetadata.PassSalt)
                MasterKey = New Secure_KeyPair
                MasterKey.SetKey(StoredPassKey)
            Catch RestoreEx As Exception
                ReportError(ErrorCode.SeeException, RestoreEx)
            End Try
            ReportError(ErrorCode.SeeException, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reports Completion of Changepass operation to user
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ChangePass_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ChangePass_BW.RunWorkerCompleted
        ' DoWork catches every exception, so Result always holds a Boolean here.
        RaiseEvent ChangePassComplete(e.Result)
    End Sub
#End Region
#Region "Master Key Functions"
    ''' <summary>
    ''' Generates a random key suitable for the password vault encryption
    ''' </summary>
    ''' <returns>Random key pair (2 keys, Key and InitialisationVector)</returns>
    ''' <remarks></remarks>
    Private Function GenerateRandomKey() As KeyPair
        '################### VERIFIED SECURE #################
        Dim ReturnKey As New KeyPair
        ' KeySize / 8 gives 32 key bytes, and BlockSize / 8 gives 16 IV bytes.
        ReturnKey.Key = Crypto_Utils.GenerateRandBytes(KeySize / 8)
        ReturnKey.IV = Crypto_Utils.GenerateRandBytes(BlockSize / 8)
        Return ReturnKey
    End Function
    ''' <summary>
    ''' Generates the key file with a the random password (incrediably secure file access)
    ''' </summary>
    ''' <param name="KeyFileLoc">Location of key file to save</param>
    ''' <param name="Key">Passkey to encrypt random key with</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GenerateKeyFile(ByVal KeyFileLoc As String, ByVal Key As KeyPair) As KeyPair
        '################ VERIFIED SECURE ###################
        Dim RandKey As KeyPair = GenerateRandomKey()
        Dim EncryptedKey As New KeyPair
        ' The random key is encrypted under the password key, so the file alone does not reveal
        ' the vault key.
        EncryptedKey.Key = Crypto_Utils.CryptAES(Key, RandKey.Key, True)
        EncryptedKey.IV = Crypto_Utils.CryptAES(Key, RandKey.IV, True)
        Dim TestHash As Byte()
        Dim KeySalt As Byte() = Crypto_Utils.GenerateRandBytes(16)
        TestHash = Crypto_Utils.ComputeHash(ConcateBytes(Key.Key, Key.IV, KeySalt))
        Dim Data As New List(Of Byte_Compiler.DataValue)
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.Key, EncryptedKey.Key))
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.IV, EncryptedKey.IV))
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.PassSalt, KeySalt))
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.PassHash, TestHash))

        ' Any existing file at KeyFileLoc is overwritten.
        My.Computer.FileSystem.WriteAllBytes(KeyFileLoc, Byte_Compiler.ByteCompilerEngine.CompileData(Data.ToArray), False)
        EncryptedKey.Dispose()
        ' The key is returned in plain form. The caller owns it and disposes it.
        Return RandKey
    End Function
    ''' <summary>
    ''' Saves a keyfile to the disk, encrypted with the supplied key
    ''' </summary>
    ''' <param name="KeyFileLoc">Location to save the keyfile</param>
    ''' <param name="Key">Key to encrypt the contents of the keyfile</param>
    ''' <param name="StoredKey">The key to be saved</param>
    ''' <remarks></remarks>
    Private Sub SaveKeyFile(ByVal KeyFileLoc As String, ByVal Key As KeyPair, ByVal StoredKey As KeyPair)
        '################## VERIFIED SECURE ################
        Dim EncryptedKey As New KeyPair
        EncryptedKey.Key = Crypto_Utils.CryptAES(Key, StoredKey.Key, True)
        EncryptedKey.IV = Crypto_Utils.CryptAES(Key, StoredKey.IV, True)
        Dim TestHash As Byte()
        Dim KeySalt As Byte() = Crypto_Utils.GenerateRandBytes(16)
        TestHash = Crypto_Utils.ComputeHash(ConcateBytes(Key.Key, Key.IV, KeySalt))
        Dim Data As New List(Of Byte_Compiler.DataValue)
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.Key, EncryptedKey.Key))
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.IV, EncryptedKey.IV))
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.PassSalt, KeySalt))
        Data.Add(New Byte_Compiler.DataValue(KeyFileTypes.PassHash, TestHash))

        My.Computer.FileSystem.WriteAllBytes(KeyFileLoc, Byte_Compiler.ByteCompilerEngine.CompileData(Data.ToArray), False)
        EncryptedKey.Dispose()
    End Sub
    ''' <summary>
    ''' Gets a key from a key file
    ''' </summary>
    ''' <param name="KeyFileLoc">Location of key file with key within</param>
    ''' <param name="Key">Key to decrypt key file</param>
    ''' <returns>Error on failure, key pair on success</returns>
    ''' <remarks></remarks>
    Private Function GetKeyFromKeyFile(ByVal KeyFileLoc As String, ByVal Key As KeyPair) As KeyPair
        '################ VERIFIED SECURE ################
        If System.IO.File.Exists(KeyFileLoc) = True Then
            Dim ReturnKey As New KeyPair
            Dim Data() As Byte
            Try
                Data = My.Computer.FileSystem.ReadAllBytes(KeyFileLoc)
            Catch ex As Exception
                ReportError(ErrorCode.NoAccessKeyFile, New ApplicationException("Can't Access the Key File!"))
                ' The real cause has already been reported via OnError. The empty exception only
                ' tells callers to stop.
                Throw New ApplicationException("")
            End Try
            Dim TestHash As Byte() = CryptoEngine.SharedRoutines.NullByteArray
            Dim KeyHash As Byte() = CryptoEngine.SharedRoutines.NullByteArray
            Try
                For Each Item As Byte_Compiler.DataValue In Byte_Compiler.ByteCompilerEngine.DecompileData(Data)
                    Select Case Item.DataType
                        Case KeyFileTypes.PassSalt
                            ' The PassSalt entry holds the salt and is read into TestHash. The
                            ' PassHash entry holds the hash.
                            TestHash = Item.Data
                        Case KeyFileTypes.PassHash
                            KeyHash = Item.Data
                        Case KeyFileTypes.Key
                            ReturnKey.Key = Item.Data
                        Case KeyFileTypes.IV
                            ReturnKey.IV = Item.Data
                    End Select
                Next
            Catch ex As Exception
                ReportError(ErrorCode.SeeException, ex)
            End Try

            ' The supplied key is checked against the file's salt and hash before any decryption.
            ' A wrong key is reported as IncorrectKey instead of yielding garbage bytes.
            If Crypto_Utils.CompareHash(ConcateBytes(Key.Key, Key.IV, TestHash), KeyHash) = True Then
                Try
                    ReturnKey.Key = Crypto_Utils.CryptAES(Key, ReturnKey.Key, False)
                    ReturnKey.IV = Crypto_Utils.CryptAES(Key, ReturnKey.IV, False)
                Catch ex As Exception
                    ReportError(ErrorCode.SeeException, ex)
                    ' A decryption failure is reported, and an empty KeyPair is returned instead
                    ' of throwing.
                    Return New KeyPair
                End Try

                Return ReturnKey
            Else
                ReportError(ErrorCode.IncorrectKey, New ApplicationException("Incorrect Key for this Key File!"))
                Throw New ApplicationException("")
            End If
        Else
            ReportError(ErrorCode.NoAccessKeyFile, New ApplicationException("Can't find the Key File!"))
            Throw New ApplicationException("")
        End If
    End Function
#End Region
#End Region
#Region "Main Functions"
#Region "Add, Edit, Delete"
    ''' <summary>
    ''' Disposes the key and ability to access the database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisposeKey()
        ' After this, every operation that checks KeySet refuses until SetUpKey or RecoverPass
        ' succeeds.
        MasterKey.Dispose()
        KeySet = False
    End Sub
    ''' <summary>
    ''' Adds a new password 
    ''' </summary>
    ''' <param name="PassItem">New Password</param>
    ''' <returns>Returns true if added successfully, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function AddPassword(ByVal PassItem As PasswordItem) As Boolean
        If KeySet = False Then
            ReportError(ErrorCode.SeeException, New ApplicationException("Attempted to modify database before MasterKey was set!"))
            Return False
        End If
        If PassItem.Name = "" Then
            MsgBox("You need a name to describe the password!", MsgBoxStyle.Information)
            Return False
        ElseIf PassItem.Password.Length = 0 Then
            MsgBox("There must be a password!", MsgBoxStyle.Information)
            Return False
        End If
        If PassItem.Username = "" Then
            MsgBox("No username has been provided. A defalut '[Not Set]' placeholder will be used instead.", MsgBoxStyle.Information)
            PassItem.Username = "[Not Set]"
        End If
        Try
            '######################## VERIFIED SECURE #################
            Dim Item As New EncryptedPassItem
            'Create keys to use to encrypt contents
            Dim PlainKeys As KeyPair = MasterKey.DeriveKeyPair
            'Apply a first layer of encryption to vaulue items
            Item.Name = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.Name), True)
            Item.Username = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.Username), True)
            ' The duplicate check works on ciphertext. Name is encrypted with the master key and
            ' its fixed IV, so equal names give equal bytes. Encrypting names with a random IV
            ' would defeat this check.
            If DB_Mgr.CheckName(Item.Name) Then
                MsgBox("The name '" & PassItem.Name & "' is already in use! Please select another name.", MsgBoxStyle.Information)
                Return False
            End If
            Item.URL = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.URL), True)
            Item.Notes = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.Notes), True)
            'Generate a new ItemKey (stored encryped within Item
            Dim ItemKeys As New KeyPair
            ' Only the password gets a random IV. That IV is stored, encrypted under the master
            ' key, in Item.IV.
            ItemKeys.Key = PlainKeys.Key
            ItemKeys.IV = Crypto_Utils.GenerateRandBytes(BlockSize / 8)
            Item.Password = Crypto_Utils.CryptAES(ItemKeys, TextToBytes(PassItem.Password.ToString), True)
            Item.IV = Crypto_Utils.CryptAES(PlainKeys, ItemKeys.IV, True)
            PlainKeys.Dispose()
            ' Encryption above has already used the current key; the wait only guards the write to
            ' DB_Mgr. After about two seconds the add is dropped and False is returned.
            If PauseForAsync() = False Then Return False 'Wait for Async ops to finish (if not success the leave)
            DB_Mgr.Add(Item, True)
            Return True
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Edits the password with the same Name and sets it as the new item password
    ''' </summary>
    ''' <param name="PassItem">The new Password ** MUST HAVE CORRECT ID AND UNIQUE NAME **</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EditPassword(ByVal PassItem As PasswordItem) As Boolean
        If KeySet = False Then
            ReportError(ErrorCode.SeeException, New ApplicationException("Attempted to modify database before MasterKey was set!"))
            Return False
        End If
        If PassItem.Name = "" Then
            MsgBox("You need a name to describe the password!", MsgBoxStyle.Information)
            Return False
        ElseIf PassItem.Password.Length = 0 Then
            MsgBox("There must be a password!", MsgBoxStyle.Information)
            Return False
        End If
        If PassItem.Username = "" Then
            MsgBox("No username has been provided. A defalut '[Not Set]' placeholder will be used instead.", MsgBoxStyle.Information)
            PassItem.Username = "[Not Set]"
        End If
        Try
            '######################## VERIFIED SECURE #################
            Dim Item As New EncryptedPassItem
            'Create keys to use to encrypt contents
            Dim PlainKeys As KeyPair = MasterKey.DeriveKeyPair
            ' The ID selects the row that Edit overwrites. If no row has it, nothing is written.
            Item.ID = PassItem.ID
            'Apply a first layer of encryption to vaulue items
            Item.Name = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.Name), True)
            Item.Username = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.Username), True)
            ' Passing the item's ID lets an edit keep its own name, while a name held by another
            ' row is still rejected.
            If DB_Mgr.CheckName(Item.Name, PassItem.ID) Then
                MsgBox("The name '" & PassItem.Name & "' is already in use! Please select another name.", MsgBoxStyle.Information)
                Return False
            End If
            Item.URL = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.URL), True)
            Item.Notes = Crypto_Utils.CryptAES(PlainKeys, TextToBytes(PassItem.Notes), True)
            'Generate a new ItemKey (stored encryped within Item
            Dim ItemKeys As New KeyPair
            ItemKeys.Key = PlainKeys.Key
            ItemKeys.IV = Crypto_Utils.GenerateRandBytes(BlockSize / 8)
            Item.Password = Crypto_Utils.CryptAES(ItemKeys, TextToBytes(PassItem.Password.ToString), True)
            Item.IV = Crypto_Utils.CryptAES(PlainKeys, ItemKeys.IV, True)
            PlainKeys.Dispose()
            If PauseForAsync() = False Then Return False 'Wait for Async ops to finish (if not success the leave)
            DB_Mgr.Edit(Item, True)
            Return True
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Deletes a password according to the index number array provided
    ''' </summary>
    ''' <param name="Index">Index number of the old password (NumberList.ID, not the ID of the password itself)</param>
    ''' <remarks></remarks>
    Public Sub DeletePassword(ByVal Index As Integer, Optional ByVal SaveAfter As Boolean = True)
        If KeySet = False Then
            ReportError(ErrorCode.SeeException, New ApplicationException("Attempted to modify database before Master Key was set!"))
            Exit Sub
        End If
        If PauseForAsync() = False Then Exit Sub 'Wait for Async ops to finish (if not success the leave)
        ' Index is the item's ID. An unknown ID deletes nothing.
        DB_Mgr.DeleteItem(Index, SaveAfter)
    End Sub
#End Region
#Region "Gets"
    ''' <summary>
    ''' Waits for all Async Operations to Complete (returns False if failed, True if success)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PauseForAsync() As Boolean
        Dim Counter As Integer = 0
        ' Polls every 100 ms and gives up after 20 tries, about two seconds. The calling thread is
        ' blocked meanwhile.
        While LoadingAsyncOperation = True
            Threading.Thread.Sleep(100)
            Counter += 1
            If Counter >= 20 Then
                MsgBox("An asynchronous operation is preventing the current operation from completing.", MsgBoxStyle.Exclamation)
                Return False
            End If
        End While
        Return True
    End Function
    ''' <summary>
    ''' Gets all the Passwords (without the password itself)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetNameListAsync()
        If PauseForAsync() = False Then Exit Sub
        LoadNames_BW.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' Gets a password given the index number array
    ''' </summary>
    ''' <param name="Index">Index number of password</param>
    ''' <returns>Decrypted Password Item</returns>
    ''' <remarks></remarks>
    Public Function GetPassword(ByVal Index As Integer) As PasswordItem
        Try
            If KeySet = False Then Throw New ApplicationException("Master Key not set!")
            '######################## VERIFIED SECURE #################
            If PauseForAsync() = False Then Return New PasswordItem
            ' Index is the item's ID and is mapped here to its row. An unknown ID returns an empty
            ' item.
            Dim RowIndex As Integer = DB_Mgr.GetRowIndex(Index)

            If (RowIndex = -1) Then Return New PasswordItem
            'Retreve the item at the index i of the array
            Dim RawItem As EncryptedPassItem = DB_Mgr.GetRow(RowIndex)
            Dim ReturnItem As New PasswordItem

            'Create keys to decrypt contents
            Dim PlainKeys As KeyPair = MasterKey.DeriveKeyPair
            ReturnItem.ID = RawItem.ID
            'Remove the first layer of encryption from vaulue items
            ReturnItem.Name = BytesToText(Crypto_Utils.CryptAES(PlainKeys, RawItem.Name, False))
            ReturnItem.Username = BytesToText(Crypto_Utils.CryptAES(PlainKeys, RawItem.Username, False))
            ReturnItem.URL = BytesToText(Crypto_Utils.CryptAES(PlainKeys, RawItem.URL, False))
            ReturnItem.Notes = BytesToText(Crypto_Utils.CryptAES(PlainKeys, RawItem.Notes, False))
            'Recover the ItemKey (stored encryped within the item) to decrypt the password itself
            Dim ItemKeys As New KeyPair
            ItemKeys.Key = PlainKeys.Key
            ItemKeys.IV = Crypto_Utils.CryptAES(PlainKeys, RawItem.IV, False)
            ReturnItem.Password.Append(BytesToText(Crypto_Utils.CryptAES(ItemKeys, RawItem.Password, False)))
            ItemKeys.Dispose()
            ' Marks that Password was filled. Items from GetNameList leave this unset.
            ReturnItem.IsPasswordSet = True
            PlainKeys.Dispose()
            Return ReturnItem
        Catch ex As Exception
            Dim ErrData As New Error_Reporting.ErrorData
            ErrData.Exception = ex
            ErrData.DataVals.Add("Index: " & Index)
            ErrData.DataVals.Add("Password Count: " & DB_Mgr.PasswordCount)
            ErrData.OtherInfo = "Occured at GetPassword(int Index)"
            ReportError(ErrorCode.SeeException, ErrData)
        End Try
        Return New PasswordItem
    End Function
    ''' <summary>
    ''' Gets the FULL vault and decrypts the Name and username only
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetNameList() As PasswordItem()
        Dim EncryptedNames As EncryptedPassItem() = Nothing
        Dim ReturnNames As New List(Of PasswordItem)
        ' A locked vault yields an empty array rather than an error.
        If KeySet = False Then Return ReturnNames.ToArray
        EncryptedNames = DB_Mgr.GetAllItems
        Dim PlainKeys As KeyPair = MasterKey.DeriveKeyPair
        Try
            ' Only Name and Username are decrypted. An error stops the loop, and the items
            ' decrypted so far are returned.
            For Each Item As EncryptedPassItem In EncryptedNames
                Dim NewItem As New PasswordItem
                NewItem.ID = Item.ID
                NewItem.Name = BytesToText(Crypto_Utils.CryptAES(PlainKeys, Item.Name, False))
                NewItem.Username = BytesToText(Crypto_Utils.CryptAES(PlainKeys, Item.Username, False))
                ReturnNames.Add(NewItem)
            Next
        Catch ex As Exception
            ReportError(ErrorCode.SeeException, ex)
        End Try
        PlainKeys.Dispose()
        Return ReturnNames.ToArray
    End Function
    ''' <summary>
    ''' Gets all the names of passwords 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadNames_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles LoadNames_BW.DoWork
        ' This runs on the worker thread. Errors inside GetNameList raise OnError from that
        ' thread, so handlers must marshal to the UI.
        e.Result = GetNameList()
    End Sub
    ''' <summary>
    ''' Gets all the Passwords (without the password itself)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadNames_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles LoadNames_BW.RunWorkerCompleted
        If IsNothing(e.Error) Then
            ' BackgroundWorker throws if Result is read after a failed DoWork, so Result is read
            ' only when Error is Nothing.
            RaiseEvent GetNamesAsyncResult(e.Result)
        Else
            ReportError(ErrorCode.SeeException, e.Error)
        End If
    End Sub
#End Region
#Region "Helper Functions"
    ''' <summary>
    ''' Checks if index number exists in database
    ''' </summary>
    ''' <param name="Index">Index Number to </param>
    ''' <returns>True if index is valid (exists), false otherwise</returns>
    ''' <remarks></remarks>
    Public Function IndexExists(ByVal Index As Integer) As Boolean
        If DB_Mgr.GetRowIndex(Index) = -1 Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region
#End Region
#Region "Error Reporting"
    Public Enum ErrorCode
        SeeException = 0
        CorruptData = 1
        IncorrectKey = 2
        IncorrectKeyFile = 3
        NoAccessKeyFile = 4
        InvalidKeyFile = 5
    End Enum
    ''' <summary>
    ''' Reports an error through the OnError event
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReportError(ByVal Error_Code As ErrorCode, ByVal Ex As Exception)
        Dim ErrData As New Error_Reporting.ErrorData
        ErrData.Exception = Ex
        ReportError(Error_Code, ErrData)
    End Sub
    ''' <summary>
    ''' Reports an error through the OnError event
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReportError(ByVal Error_Code As ErrorCode, ByVal ErrData As Error_Reporting.ErrorData)
        RaiseEvent OnError(Error_Code, ErrData)
    End Sub
    ''' <summary>
    ''' Reports an error through the OnError event
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReportError(ByVal Error_Code As ErrorCode)
        ReportError(Error_Code, New ApplicationException(""))
    End Sub
#End Region
#Region "URL Launching"
    ''' <summary>
    ''' Launches the given URL in the background
    ''' </summary>
    ''' <param name="URL">The URL to open</param>
    ''' <returns>True if the launch was started, False if another launch is in progress</returns>
    ''' <remarks></remarks>
    Public Function LaunchURL(ByVal URL As String) As Boolean
        If Not URL_Launcher_BW.IsBusy Then
            ' Only one launch runs at a time. While the previous one is still running this returns
            ' False and nothing is queued.
            URL_Launcher_BW.RunWorkerAsync(URL)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Opens the URL passed as argument
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub URL_Launcher_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles URL_Launcher_BW.DoWork
        Dim URL As String = e.Argument
        Try
            ' Process.Start opens the text with the shell's default handler. Failures are ignored.
            Process.Start(URL)
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Database Events"
    Private Sub DB_Mgr_AbortLoad() Handles DB_Mgr.AbortLoad
        RaiseEvent AbortLoad()
    End Sub
    Private Sub DB_Mgr_NewDatabase() Handles DB_Mgr.NewDatabase
        SetNewDatabase = True
        RaiseEvent New_Database()
    End Sub
    ''' <summary>
    ''' Saves the database to disk
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveDB()
        DB_Mgr.SaveDB()
    End Sub
#End Region
#Region "Database Manager"
    ''' <summary>
    ''' Stores the encrypted items and metadata in an XML database
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Database_Manager
        Private Main_DS As New DataSet("PasswordProtector_DB")
        Private Pass_Table As DataTable
        Private Meta_Table As DataTable

        Public Event NewDatabase()
        Public Event AbortLoad()

        ''' <summary>
        ''' Column names are the XML element names in the saved file. Renaming one makes CheckDB add
        ''' an empty column, and the old data is no longer read.
        ''' </summary>
        Private Const ID_ColStr As String = "ID"
        Private Const Name_ColStr As String = "Name"
        Private Const Username_ColStr As String = "Username"
        Private Const Password_ColStr As String = "Password"
        Private Const IV_ColStr As String = "IV"
        Private Const URL_ColStr As String = "URL"
        Private Const Notes_ColStr As String = "Notes"
        Private Const KeyHash_ColStr As String = "KeyHash"
        Private Const KeySalt_ColStr As String = "KeySalt"
        Private Const PassSalt_ColStr As String = "PassSalt"
        Private Const RecoveryString_ColStr As String = "RecoveryString"
        Private Const Version_ColStr As String = "Version"

        Private Database_Loc As String
        Private Initialised As Boolean = False
        Private Const Database_Version As UInteger = 2

        Public ReadOnly Property PasswordCount As Integer
            Get
                If Initialised Then
                    Return Pass_Table.Rows.Count
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Sub Initialise(ByVal DB_Loc As String)
            If System.IO.File.Exists(DB_Loc) Then
                Database_Loc = DB_Loc
                ' A mismatch only warns. Answering No raises AbortLoad and leaves the tables
                ' unloaded.
                If Not CheckHash() Then
                    If MsgBox("The Database file hash does not match the stored hash (i.e. the contents have been changed)!" & vbCrLf & "Do you want to continue loading the database?" & vbCrLf & vbCrLf & "(NOTE: doing so may result in errors during operation)", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Password Protector") = MsgBoxResult.No Then
                        RaiseEvent AbortLoad()
                        Exit Sub
                    End If
                End If
                LoadDB()
                If Meta_Table.Rows.Count = 0 OrElse Meta_Table.Rows(0).IsNull(KeyHash_ColStr) Then
                    RaiseEvent NewDatabase()
                End If
            Else
                ' A missing file starts an empty vault, written to disk at once so its hash is
                ' recorded.
                CreateNewDatabase(DB_Loc)
            End If
        End Sub

        Private Sub CreateNewDatabase(ByVal DB_Loc As String)
            Meta_Table = Main_DS.Tables.Add("Metadata")
            Meta_Table.Columns.Add(KeyHash_ColStr, GetType(String))
            Meta_Table.Columns.Add(KeySalt_ColStr, GetType(String))
            Meta_Table.Columns.Add(PassSalt_ColStr, GetType(String))
            Meta_Table.Columns.Add(RecoveryString_ColStr, GetType(String))
            Meta_Table.Columns.Add(Version_ColStr, GetType(UInteger))

            Pass_Table = Main_DS.Tables.Add("Passwords")
            Pass_Table.Columns.Add(ID_ColStr, GetType(Integer))
            Pass_Table.Columns.Add(Name_ColStr, GetType(String))
            Pass_Table.Columns.Add(Username_ColStr, GetType(String))
            Pass_Table.Columns.Add(Password_ColStr, GetType(String))
            Pass_Table.Columns.Add(IV_ColStr, GetType(String))
            Pass_Table.Columns.Add(URL_ColStr, GetType(String))
            Pass_Table.Columns.Add(Notes_ColStr, GetType(String))

            Database_Loc = DB_Loc
            SaveDB()
            RaiseEvent NewDatabase()
        End Sub

        Private Function CheckHash() As Boolean
            ' An empty setting, as on first run, skips the check.
            If My.Settings.DB_Hash <> "" Then
                Dim FileBytes As Byte()
                Dim StoredHash As Byte() = Base64ToBytes(My.Settings.DB_Hash)
                FileBytes = My.Computer.FileSystem.ReadAllBytes(Database_Loc)
                Return Crypto_Utils.CompareHash(FileBytes, StoredHash)
            Else
                Return True
            End If
        End Function

        Public Sub LoadDB()
            Dim ReaderSettings As New System.Xml.XmlReaderSettings
            ' With DTD processing prohibited and no resolver, reading never expands a DTD or
            ' fetches external resources.
            ReaderSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            ReaderSettings.XmlResolver = Nothing
            Using Reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(Database_Loc, ReaderSettings)
                ' ReadSchema restores the column types that WriteSchema stored in SaveDB.
                Main_DS.ReadXml(Reader, XmlReadMode.ReadSchema)
            End Using
            Pass_Table = Main_DS.Tables("Passwords")
            Meta_Table = Main_DS.Tables("Metadata")
            CheckDB()
        End Sub

        Private Sub CheckDB()
            Dim Changed As Boolean = False
            If Not Meta_Table.Columns.Contains(KeyHash_ColStr) Then
                Meta_Table.Columns.Add(KeyHash_ColStr, GetType(String))
                Changed = True
            End If
            If Not Meta_Table.Columns.Contains(KeySalt_ColStr) Then
                Meta_Table.Columns.Add(KeySalt_ColStr, GetType(String))
                Changed = True
            End If
            If Not Meta_Table.Columns.Contains(PassSalt_ColStr) Then
                Meta_Table.Columns.Add(PassSalt_ColStr, GetType(String))
                Changed = True
            End If
            If Not Meta_Table.Columns.Contains(RecoveryString_ColStr) Then
                Meta_Table.Columns.Add(RecoveryString_ColStr, GetType(String))
                Changed = True
            End If
            If Not Meta_Table.Columns.Contains(Version_ColStr) Then
                Meta_Table.Columns.Add(Version_ColStr, GetType(UInteger))
                Changed = True
            End If
            If Not Pass_Table.Columns.Contains(ID_ColStr) Then
                Pass_Table.Columns.Add(ID_ColStr, GetType(Integer))
                Changed = True
            End If
            If Not Pass_Table.Columns.Contains(Name_ColStr) Then
                Pass_Table.Columns.Add(Name_ColStr, GetType(String))
                Changed = True
            End If
            If Not Pass_Table.Columns.Contains(Username_ColStr) Then
                Pass_Table.Columns.Add(Username_ColStr, GetType(String))
                Changed = True
            End If
            If Not Pass_Table.Columns.Contains(Password_ColStr) Then
                Pass_Table.Columns.Add(Password_ColStr, GetType(String))
                Changed = True
            End If
            If Not Pass_Table.Columns.Contains(IV_ColStr) Then
                Pass_Table.Columns.Add(IV_ColStr, GetType(String))
                Changed = True
            End If
            If Not Pass_Table.Columns.Contains(URL_ColStr) Then
                Pass_Table.Columns.Add(URL_ColStr, GetType(String))
                Changed = True
            End If
            If Not Pass_Table.Columns.Contains(Notes_ColStr) Then
                Pass_Table.Columns.Add(Notes_ColStr, GetType(String))
                Changed = True
            End If
            SetVersion()
            ' The file is saved here only when a column was added.
            If Changed Then SaveDB()
        End Sub

        Private Sub CheckVersion()
            Dim Version As UInteger
            If Not IsNothing(Meta_Table.Rows(0)(Version_ColStr)) Then
                Version = CUInt(Meta_Table.Rows(0)(Version_ColStr))
            Else
                Version = 0
            End If
            If Version < 1 Then Exit Sub
            If Version < 2 Then
            End If
        End Sub

        Private Sub SetVersion()
            Dim Row As DataRow
            If Meta_Table.Rows.Count > 0 Then
                Row = Meta_Table.Rows(0)
            Else
                Row = Meta_Table.NewRow
                Meta_Table.Rows.Add(Row)
            End If
            ' The version is written on every load, and the metadata row is created if none
            ' exists. It reaches disk only with the next save.
            Row(Version_ColStr) = Database_Version
        End Sub

        Public Sub SaveDB()
            Main_DS.WriteXml(Database_Loc, XmlWriteMode.WriteSchema)
            ' The hash is taken from the file as written and kept in per-user settings. Any change
            ' made outside SaveDB makes CheckHash fail on the next load.
            Dim Hash As Byte() = Crypto_Utils.ComputeHash(My.Computer.FileSystem.ReadAllBytes(Database_Loc))
            My.Settings.DB_Hash = BytesToBase64(Hash)
            My.Settings.Save()
            Hash = Nothing
        End Sub

        Public Sub Add(ByVal Item As EncryptedPassItem, Optional ByVal SaveAfter As Boolean = True)
            Dim Row As DataRow = Pass_Table.NewRow
            ' A new row always gets the next free ID; any ID set on Item is ignored.
            Row(ID_ColStr) = GetNextAvailableIndex()
            Row(Password_ColStr) = BytesToBase64(Item.Password)
            Row(Username_ColStr) = BytesToBase64(Item.Username)
            Row(Name_ColStr) = BytesToBase64(Item.Name)
            Row(IV_ColStr) = BytesToBase64(Item.IV)
            Row(URL_ColStr) = BytesToBase64(Item.URL)
            Row(Notes_ColStr) = BytesToBase64(Item.Notes)
            Pass_Table.Rows.Add(Row)
            If SaveAfter Then SaveDB()
        End Sub

        Public Sub Edit(ByVal Item As EncryptedPassItem, Optional ByVal SaveAfter As Boolean = True)
            Dim RowIndex As Integer = GetRowIndex(Item.ID)
            Dim Row As DataRow
            If RowIndex >= 0 Then
                Row = Pass_Table.Rows(RowIndex)
                Row(Name_ColStr) = BytesToBase64(Item.Name)
                Row(Username_ColStr) = BytesToBase64(Item.Username)
                Row(Password_ColStr) = BytesToBase64(Item.Password)
                Row(IV_ColStr) = BytesToBase64(Item.IV)
                Row(URL_ColStr) = BytesToBase64(Item.URL)
                Row(Notes_ColStr) = BytesToBase64(Item.Notes)
                If SaveAfter Then SaveDB()
            End If
        End Sub

        Public Sub DeleteItem(ByVal Index As Integer, Optional ByVal SaveAfter As Boolean = True)
            DeleteRow(GetRowIndex(Index), SaveAfter)
        End Sub

        Public Sub DeleteRow(ByVal RowIndex As Integer, Optional ByVal SaveAfter As Boolean = True)
            ' This also absorbs the -1 that GetRowIndex returns for an unknown ID.
            If RowIndex < 0 Or RowIndex >= Pass_Table.Rows.Count Then Exit Sub
            Pass_Table.Rows(RowIndex).Delete()
            If SaveAfter Then SaveDB()
        End Sub

        Public Function GetItem(ByVal Index As Integer) As EncryptedPassItem
            Return GetRow(GetRowIndex(Index))
        End Function

        Public Function GetRow(ByVal RowIndex As Integer) As EncryptedPassItem
            Dim Item As EncryptedPassItem
            Dim Row As DataRow
            If RowIndex < 0 Or RowIndex >= Pass_Table.Rows.Count Then
                Return New EncryptedPassItem
            Else
                Row = Pass_Table.Rows(RowIndex)
                Item = New EncryptedPassItem
                Item.ID = CInt(Row(ID_ColStr))
                Item.Name = Base64ToBytes(CStr(Row(Name_ColStr)))
                Item.Username = Base64ToBytes(CStr(Row(Username_ColStr)))
                Item.Password = Base64ToBytes(CStr(Row(Password_ColStr)))
                Item.IV = Base64ToBytes(CStr(Row(IV_ColStr)))
                ' URL and Notes can be null in rows from older files where CheckDB added those
                ' columns. They then keep the empty default.
                If Not Row.IsNull(URL_ColStr) Then Item.URL = Base64ToBytes(CStr(Row(URL_ColStr)))
                If Not Row.IsNull(Notes_ColStr) Then Item.Notes = Base64ToBytes(CStr(Row(Notes_ColStr)))
                Return Item
            End If
        End Function

        Public Function GetAllItems() As EncryptedPassItem()
            Dim Items As New List(Of EncryptedPassItem)
            Dim Item As EncryptedPassItem
            For Each Row As DataRow In Pass_Table.Rows
                Item = New EncryptedPassItem
                Item.ID = CInt(Row(ID_ColStr))
                Item.Name = Base64ToBytes(CStr(Row(Name_ColStr)))
                Item.Username = Base64ToBytes(CStr(Row(Username_ColStr)))
                Item.Password = Base64ToBytes(CStr(Row(Password_ColStr)))
                Item.IV = Base64ToBytes(CStr(Row(IV_ColStr)))
                If Not Row.IsNull(URL_ColStr) Then Item.URL = Base64ToBytes(CStr(Row(URL_ColStr)))
                If Not Row.IsNull(Notes_ColStr) Then Item.Notes = Base64ToBytes(CStr(Row(Notes_ColStr)))
                Items.Add(Item)
            Next
            Return Items.ToArray
        End Function

        Public Function GetNextAvailableIndex() As Integer
            Try
                Dim Index As Integer = 0
                While True
                    ' Returns the lowest unused ID, so IDs of deleted items are reused. For
                    ' example, IDs 0, 1 and 3 give 2. Each probe is a full scan of the table.
                    If GetRowIndex(Index) = -1 Then Return Index
                    Index += 1
                End While
            Catch ex As Exception
            End Try
            Return -1
        End Function

        Public Function GetRowIndex(ByVal Index As Integer) As Integer
            Dim Row As DataRow
            For i As Integer = 0 To Pass_Table.Rows.Count - 1
                Row = Pass_Table.Rows(i)
                If Row(ID_ColStr) = Index Then Return i
            Next
            Return -1
        End Function

        Public Sub SetMetadata(ByVal KeyHash As Byte(), ByVal KeySalt As Byte(), ByVal PassSalt As Byte())
            Dim Row As DataRow
            If Meta_Table.Rows.Count > 0 Then
                Row = Meta_Table.Rows(0)
            Else
                Row = Meta_Table.NewRow
                Meta_Table.Rows.Add(Row)
            End If
            Row(KeyHash_ColStr) = BytesToBase64(KeyHash)
            Row(KeySalt_ColStr) = BytesToBase64(KeySalt)
            Row(PassSalt_ColStr) = BytesToBase64(PassSalt)
            ' Saves immediately, so the new hash and salts are on disk as soon as SetNewPass
            ' returns.
            SaveDB()
        End Sub

        Public Function GetMetadata() As Metadata_Item
            If Meta_Table.Rows.Count > 0 Then
                Dim Metadata As Metadata_Item
                Dim Row As DataRow = Meta_Table.Rows(0)
                Metadata = New Metadata_Item
                Metadata.KeyHash = Base64ToBytes(CStr(Row(KeyHash_ColStr)))
                Metadata.KeySalt = Base64ToBytes(CStr(Row(KeySalt_ColStr)))
                Metadata.PassSalt = Base64ToBytes(CStr(Row(PassSalt_ColStr)))
                Return Metadata
            Else
                ' Thrown for a vault with no metadata row; the SetUpKey overloads catch it and
                ' report it.
                Throw New ApplicationException("No Metadata present in database!")
            End If
        End Function

        Public Function CheckName(ByVal EncryptedName As Byte()) As Boolean
            Dim NameStr As String = BytesToBase64(EncryptedName)
            For Each Row As DataRow In Pass_Table.Rows
                If Row(Name_ColStr) = NameStr Then Return True
            Next
            Return False
        End Function

        Public Function CheckName(ByVal EncryptedName As Byte(), ByVal IgnoreIndex As Integer) As Boolean
            Dim NameStr As String = BytesToBase64(EncryptedName)
            For Each Row As DataRow In Pass_Table.Rows
                If Row(Name_ColStr) = NameStr Then
                    ' A match on the excluded ID is the edited item itself.
                    If Not (Row(ID_ColStr) = IgnoreIndex) Then Return True
                End If
            Next
            Return False
        End Function

        Public Sub SetRecoveryString(ByVal RecoveryStr As String)
            Dim Row As DataRow
            If Meta_Table.Rows.Count > 0 Then
                Row = Meta_Table.Rows(0)
            Else
                Row = Meta_Table.NewRow
                Meta_Table.Rows.Add(Row)
            End If
            Row(RecoveryString_ColStr) = RecoveryStr
            SaveDB()
        End Sub

        Public Function GetRecoveryString() As String
            If Meta_Table.Rows.Count > 0 Then
                If Not IsNothing(Meta_Table.Rows(0)(RecoveryString_ColStr)) Then Return CStr(Meta_Table.Rows(0)(RecoveryString_ColStr))
            End If
            ' With no metadata row, an empty salt string is returned.
            Return ""
        End Function

        Public Sub ClearDB()
            ' With no rows the upper bound is -1, which gives an empty array.
            Dim PassRows(Pass_Table.Rows.Count - 1) As DataRow
            ' Rows are copied first because Delete can remove rows from the collection being
            ' enumerated.
            Pass_Table.Rows.CopyTo(PassRows, 0)
            For Each Row As DataRow In PassRows
                Row.Delete()
            Next
            PassRows = Nothing
            Dim MetaRows(Meta_Table.Rows.Count - 1) As DataRow
            Meta_Table.Rows.CopyTo(MetaRows, 0)
            For Each Row As DataRow In MetaRows
                Row.Delete()
            Next
            MetaRows = Nothing
        End Sub

        Public Class Metadata_Item
            Public Sub New()
                KeyHash = CryptoEngine.SharedRoutines.NullByteArray
                KeySalt = CryptoEngine.SharedRoutines.NullByteArray
                PassSalt = CryptoEngine.SharedRoutines.NullByteArray
            End Sub
            Public Property KeyHash As Byte()
            Public Property KeySalt As Byte()
            Public Property PassSalt As Byte()
        End Class
    End Class
#End Region
#Region "Password Vault (Encrypted)"
    ''' <summary>
    ''' Stores an encrypted set of data
    ''' </summary>
    ''' <remarks></remarks>
    Private Class EncryptedPassItem
        ''' <summary>
        ''' -1 marks an item not read from a row, which is what GetRow returns for an out-of-range
        ''' index.
        ''' </summary>
        Public Property ID As Integer = -1
        Public Property Name As Byte()
        Public Property Username As Byte()
        Public Property Password As Byte()
        Public Property IV As Byte()
        Public Property URL As Byte()
        Public Property Notes As Byte()

        Public Sub New()
            Name = CryptoEngine.SharedRoutines.NullByteArray
            Username = CryptoEngine.SharedRoutines.NullByteArray
            Password = CryptoEngine.SharedRoutines.NullByteArray
            IV = CryptoEngine.SharedRoutines.NullByteArray
            URL = CryptoEngine.SharedRoutines.NullByteArray
            Notes = CryptoEngine.SharedRoutines.NullByteArray
        End Sub

        Public Sub Dispose()
            Name = Nothing
            Username = Nothing
            Password = Nothing
            IV = Nothing
            URL = Nothing
            Notes = Nothing
            ID = -1
        End Sub
    End Class

    ''' <summary>
    ''' These numbers are written as tags into key and recovery files. Changing them makes existing
    ''' files unreadable.
    ''' </summary>
    Public Enum KeyFileTypes As Integer
        Key = 0
        IV = 1
        PassSalt = 2
        PassHash = 3
    End Enum
#End Region
End Class

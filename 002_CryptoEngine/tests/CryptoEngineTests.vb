Imports System.Threading
Imports CryptoEngine
Imports CryptoEngine.Byte_Compiler

''' <summary>
''' xUnit makes a new instance per test, so each test has its own Dir and error list; Dispose
''' deletes the key files made there.
''' </summary>
Public Class CryptoEngineTests
    Implements IDisposable

    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ce-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Plain As Byte() = Text.Encoding.UTF8.GetBytes("The quick brown fox jumps over the lazy dog.")
    Private ReadOnly Errors As New List(Of Crypto_Engine.ErrorCode)
    ''' <summary>
    ''' WithEvents lets Engine_OnError handle OnError, so Errors records the codes in the order they
    ''' are raised.
    ''' </summary>
    Private WithEvents Engine As New Crypto_Engine

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    Private Sub Engine_OnError(Code As Crypto_Engine.ErrorCode, Ex As Exception) Handles Engine.OnError
        Errors.Add(Code)
    End Sub

    Private Function Params(Password As String, Data As Byte(), Optional KeyFile As String = Nothing) As CryptoParams
        ' Data is cloned, so each call gets its own array and Plain or an earlier ciphertext is
        ' never handed over directly.
        Dim P As New CryptoParams With {.Password = Password, .Data = CType(Data.Clone, Byte())}
        ' Key file names are resolved inside Dir.
        If KeyFile IsNot Nothing Then P.UseKeyFile = True : P.KeyFileLoc = Path.Combine(Dir, KeyFile)
        Return P
    End Function

    Private Function KeyParams(Key As KeyPair, Data As Byte(), Optional KeyFile As String = Nothing) As CryptoParams
        Dim P = Params("", Data, KeyFile)
        ' With UseKey the raw KeyPair is used and the password is left empty.
        P.UseKey = True : P.Key = Key
        Return P
    End Function

    <Fact>
    Public Sub Password_RoundTrip()
        Dim Encrypted = Engine.Encrypt(Params("secret", Plain))
        ' The encrypted bytes must differ from the plaintext.
        Assert.NotEqual(Plain, Encrypted)
        Assert.Equal(Plain, Engine.Decrypt(Params("secret", Encrypted)))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub KeyFile_RoundTrip()
        Dim Encrypted = Engine.Encrypt(Params("secret", Plain, "a.keyfile"))
        ' Encrypting with a key file path that does not exist yet creates the file.
        Assert.True(File.Exists(Path.Combine(Dir, "a.keyfile")))
        Assert.Equal(Plain, Engine.Decrypt(Params("secret", Encrypted, "a.keyfile")))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub RawKey_RoundTrip_WithTheSameKeyPair_AndANewIVEachMessage()
        ' 32 random key bytes and 16 random IV bytes, the sizes MakeKeyAndIV gives for 256 and 128
        ' bits.
        Dim Key As New KeyPair With {.Key = Crypto_Utils.GenerateRandBytes(32), .IV = Crypto_Utils.GenerateRandBytes(16)}
        Dim Encrypted = Engine.Encrypt(KeyParams(Key, Plain))
        Dim Again = Engine.Encrypt(KeyParams(Key, Plain))
        Assert.Equal(Plain, Engine.Decrypt(KeyParams(Key, Encrypted)))
        Assert.Equal(Plain, Engine.Decrypt(KeyParams(Key, Again)))
        ' Pulls the EncryptedData value out of the compiled layout; Single fails unless there is
        ' exactly one.
        Dim Cipher = Function(Data As Byte()) ByteCompilerEngine.DecompileData(Data).Single(Function(V) V.DataType = Crypto_Engine.DataTypes.EncryptedData).Data
        ' The same key pair encrypting the same plaintext twice must give different ciphertexts.
        Assert.NotEqual(Cipher(Encrypted), Cipher(Again))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub DecryptErrors_RaiseTheirCode_AndReturnEmpty()
        Dim Encrypted = Engine.Encrypt(Params("secret", Plain))
        Dim Corrupt = CType(Encrypted.Clone, Byte())
        ' Flips the lowest bit of the last byte to corrupt the data.
        Corrupt(Corrupt.Length - 1) = Corrupt(Corrupt.Length - 1) Xor CByte(1)
        ' Each failed Decrypt returns an empty array and raises one code through OnError.
        Assert.Empty(Engine.Decrypt(Params("secret", Corrupt)))
        Assert.Empty(Engine.Decrypt(Params("wrong", Encrypted)))

        Dim WithFileA = Engine.Encrypt(Params("secret", Plain, "a.keyfile"))
        Engine.Encrypt(Params("secret", Plain, "b.keyfile"))
        ' b.keyfile was made under another salt, so it does not belong to this password key.
        Assert.Empty(Engine.Decrypt(Params("secret", WithFileA, "b.keyfile")))
        ' A missing key file gets its own code, distinct from a key file that does not fit.
        Assert.Empty(Engine.Decrypt(Params("secret", WithFileA, "missing.keyfile")))

        ' Two key files made for one raw key both pass the password check; only one fits the data.
        Dim Key As New KeyPair With {.Key = Crypto_Utils.GenerateRandBytes(32), .IV = Crypto_Utils.GenerateRandBytes(16)}
        Dim WithFileC = Engine.Encrypt(KeyParams(Key, Plain, "c.keyfile"))
        Engine.Encrypt(KeyParams(Key, Plain, "d.keyfile"))
        ' The data was made with c.keyfile, so d.keyfile is refused even though the raw key is
        ' right.
        Assert.Empty(Engine.Decrypt(KeyParams(Key, WithFileC, "d.keyfile")))
        Assert.Equal(Plain, Engine.Decrypt(KeyParams(Key, WithFileC, "c.keyfile")))

        ' String.Join writes the enum names; the expected order is the corrupted byte, the wrong
        ' password, b.keyfile, the missing file and d.keyfile.
        Assert.Equal("CorruptData,IncorrectKey,InvalidKeyFile,NoAccessKeyFile,IncorrectKeyFile", String.Join(",", Errors))
    End Sub

    <Fact>
    Public Sub Manager_EncryptsFromData_DecryptsFileToFile_AndAbortsOnError()
        Dim Manager As New CryptoEngine_Manager
        ' One event serves both EncryptAsyncFinish and OperationAborted, so each wait ends on
        ' whichever of them fires.
        Dim Done As New AutoResetEvent(False)
        Dim Result As Byte() = Nothing, Aborted As Boolean = False
        AddHandler Manager.EncryptAsyncFinish, Sub(Data)
                                                   Result = Data
                                                   Done.Set()
                                               End Sub
        AddHandler Manager.OperationAborted, Sub()
                                                 Aborted = True
                                                 Done.Set()
                                             End Sub

        Manager.EncryptAsync(New CryptoEngine_Manager.Parameters With {.CryptoParameters = Params("secret", Plain)})
        Assert.True(Done.WaitOne(30000))
        Assert.False(Aborted)
        Dim InFile = Path.Combine(Dir, "in.enc"), OutFile = Path.Combine(Dir, "out.txt")
        File.WriteAllBytes(InFile, Result)

        ' Input and output here are files, so the Data passed in the parameters is empty.
        Manager.DecryptAsync(New CryptoEngine_Manager.Parameters With {.FileInput = True, .InputFileLoc = InFile,
            .FileOutput = True, .OutputFileLoc = OutFile, .CryptoParameters = Params("secret", {})})
        Assert.True(Done.WaitOne(30000))
        Assert.False(Aborted)
        Assert.Equal(Plain, File.ReadAllBytes(OutFile))

        Manager.DecryptAsync(New CryptoEngine_Manager.Parameters With {.FileInput = True, .InputFileLoc = InFile,
            .FileOutput = True, .OutputFileLoc = OutFile, .CryptoParameters = Params("wrong", {})})
        Assert.True(Done.WaitOne(30000))
        Assert.True(Aborted)
        ' The aborted decryption leaves the earlier output file as it was.
        Assert.Equal(Plain, File.ReadAllBytes(OutFile))
    End Sub

    <Fact>
    Public Sub Utils_AesHashesRandomAndByteHelpers()
        Dim Key As New KeyPair
        ' The call fills Key.Key and Key.IV; 256 and 128 bits give 32 and 16 bytes.
        Crypto_Utils.MakeKeyAndIV("pw", {1, 2, 3, 4, 5, 6, 7, 8}, 256, 128, Key.Key, Key.IV)
        Assert.Equal(32, Key.Key.Length)
        Assert.Equal(16, Key.IV.Length)
        Dim Cipher = Crypto_Utils.CryptAES(Key, Plain, True)
        Assert.Equal(Plain, Crypto_Utils.CryptAES(Key, Cipher, False))

        Assert.True(Crypto_Utils.CompareHash(Plain, Crypto_Utils.ComputeHash(Plain)))
        ' The hash of Plain must not match the ciphertext.
        Assert.False(Crypto_Utils.CompareHash(Cipher, Crypto_Utils.ComputeHash(Plain)))
        Assert.Equal(16, Crypto_Utils.GenerateRandBytes(16).Length)
        ' Zero requested bytes give an empty array.
        Assert.Empty(Crypto_Utils.GenerateRandBytes(0))

        ' ConcateBytes joins the arrays in argument order.
        Assert.Equal(New Byte() {1, 2, 3, 4}, ConcateBytes({1}, {2, 3}, {4}))
        Assert.Equal(Plain, Base64ToBytes(BytesToBase64(Plain)))
        Assert.Equal("abc", BytesToText(TextToBytes("abc")))
        Assert.Empty(NullByteArray)
    End Sub

    <Fact>
    Public Sub MakeKeyAndIV_DependsOnPasswordAndSalt()
        Dim A As New KeyPair, B As New KeyPair, C As New KeyPair, D As New KeyPair
        Crypto_Utils.MakeKeyAndIV("pw", {1, 2, 3, 4, 5, 6, 7, 8}, 256, 128, A.Key, A.IV)
        Crypto_Utils.MakeKeyAndIV("pw", {1, 2, 3, 4, 5, 6, 7, 8}, 256, 128, B.Key, B.IV)
        Crypto_Utils.MakeKeyAndIV("pX", {1, 2, 3, 4, 5, 6, 7, 8}, 256, 128, C.Key, C.IV)
        Crypto_Utils.MakeKeyAndIV("pw", {1, 2, 3, 4, 5, 6, 7, 9}, 256, 128, D.Key, D.IV)
        ' The same password and salt give the same key and IV every time.
        Assert.Equal(A.Key, B.Key)
        Assert.Equal(A.IV, B.IV)
        Assert.NotEqual(A.Key, C.Key)
        ' Changing one character of the password or the last byte of the salt changes the derived
        ' key, and the salt change also changes the IV.
        Assert.NotEqual(A.Key, D.Key)
        Assert.NotEqual(A.IV, D.IV)
    End Sub

    <Fact>
    Public Sub CompareHashes_DifferentLengthsOrBytes_DoNotMatch()
        Assert.True(Crypto_Utils.CompareHashes({1, 2, 3}, {1, 2, 3}))
        ' Arrays of different lengths never match, whichever side is longer.
        Assert.False(Crypto_Utils.CompareHashes({1, 2, 3}, {1, 2}))
        Assert.False(Crypto_Utils.CompareHashes({1, 2}, {1, 2, 3}))
        Assert.False(Crypto_Utils.CompareHashes({1, 2, 3}, {1, 2, 4}))
    End Sub

    <Fact>
    Public Sub ByteCompiler_RoundTripsEveryValue_InOrder()
        ' The empty value in the middle checks that zero-length data keeps its place in the order.
        Dim Values = {New DataValue(5, {1, 2, 3}), New DataValue(0, {}), New DataValue(3, Plain)}
        Dim Back = ByteCompilerEngine.DecompileData(ByteCompilerEngine.CompileData(Values))
        Assert.Equal(Values.Select(Function(V) V.DataType), Back.Select(Function(V) V.DataType))
        Assert.Equal(Values.Select(Function(V) V.Data), Back.Select(Function(V) V.Data))
    End Sub

    <Fact>
    Public Sub ByteCompiler_RejectsBytesThatAreNotALayout()
        Dim Compiled = ByteCompilerEngine.CompileData({New DataValue(1, {9, 9, 9, 9})})
        ' Dropping the last byte makes the length run past the data.
        Assert.ThrowsAny(Of Exception)(Sub() ByteCompilerEngine.DecompileData(Compiled.Take(Compiled.Length - 1).ToArray))
        ' Three bytes cannot hold a header.
        Assert.ThrowsAny(Of Exception)(Sub() ByteCompilerEngine.DecompileData({1, 2, 3}))
        ' The length bytes FF FF FF FF read as -1, which is rejected.
        Assert.ThrowsAny(Of Exception)(Sub() ByteCompilerEngine.DecompileData({1, 0, 0, 0, 255, 255, 255, 255}))
    End Sub
End Class

Imports CryptoEngine

''' <summary>
''' Encrypts a file with a password into FILE.enc, decrypts that into FILE.dec and compares it
''' with the input; then the same with a new key file, FILE.keyfile.
''' </summary>
Module Program

    ''' <summary>
    ''' Exit codes: 2 for wrong usage, 0 when both round trips match, 1 otherwise.
    ''' </summary>
    Function Main(Args As String()) As Integer
        If Args.Length <> 2 Then
            Console.WriteLine("Usage: CryptoEngine.Example FILE PASSWORD")
            Return 2
        End If
        Dim Engine As New Crypto_Engine
        ' Engine errors are reported through OnError and printed; the round trip then compares
        ' whatever bytes came back.
        AddHandler Engine.OnError, Sub(Code, Ex) Console.WriteLine("Error " & Code.ToString & ": " & Ex.Message)
        Dim AllMatch = RoundTrip(Engine, Args(0), Args(1), "")
        ' The non-short-circuit And runs the key-file round trip even when the password round trip
        ' failed, and 0 is returned only if both matched.
        AllMatch = RoundTrip(Engine, Args(0), Args(1), Args(0) & ".keyfile") And AllMatch
        Return If(AllMatch, 0, 1)
    End Function

    Function RoundTrip(Engine As Crypto_Engine, FileName As String, Password As String, KeyFile As String) As Boolean
        ' A fresh CryptoParams is built for each call; an empty KeyFile means UseKeyFile is False.
        Dim Params = Function(Data As Byte()) New CryptoParams With {.Password = Password, .Data = Data,
                                                                     .UseKeyFile = KeyFile <> "", .KeyFileLoc = KeyFile}
        Dim Input = File.ReadAllBytes(FileName)
        File.WriteAllBytes(FileName & ".enc", Engine.Encrypt(Params(Input)))
        ' Decryption reads FILE.enc back from disk, so the check covers what was actually written,
        ' not just the array in memory.
        File.WriteAllBytes(FileName & ".dec", Engine.Decrypt(Params(File.ReadAllBytes(FileName & ".enc"))))
        Dim Match = Input.SequenceEqual(File.ReadAllBytes(FileName & ".dec"))
        ' Prints one line per round trip naming the key used and whether the output matched.
        Console.WriteLine(If(KeyFile = "", "Password", "Password and key file " & KeyFile) & ": " &
                          If(Match, "the decrypted file matches the input", "the decrypted file DIFFERS from the input"))
        Return Match
    End Function

End Module

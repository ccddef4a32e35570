Imports Password_Protector

' Password_Manager keeps the vault file's hash in the one user setting DB_Hash, so the tests run
' one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test, so every test gets its own Dir, error list and
''' counters; Dispose deletes Dir with every vault and key file made in it.
''' </summary>
Public Class PasswordManagerTests
    Implements IDisposable

    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "pp-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Vault As String = Path.Combine(Dir, "Passwords.xml")
    ''' <summary>
    ''' The handlers attached in Open write to these fields, and every manager opened in one test
    ''' shares them, so NewDatabaseCount counts across all of that test's Open calls.
    ''' </summary>
    Private ReadOnly Errors As New List(Of Password_Manager.ErrorCode)
    Private NewDatabaseCount As Integer
    Private Names As PasswordItem()
    Private ChangeResult As Boolean?
    ''' <summary>
    ''' One Set releases one WaitOne and the event then resets, so each wait uses up exactly one
    ''' completion; the name-list and password-change handlers share this one event.
    ''' </summary>
    Private ReadOnly Finished As New AutoResetEvent(False)

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' Creates and opens a vault the way MainWindow does, recording its events.
    ''' </summary>
    Private Function Open(Optional File As String = Nothing) As Password_Manager
        ' The handlers are attached before Initialise, so a New_Database raised while opening is
        ' already counted (FirstStart expects 1 right after Open).
        Dim Manager As New Password_Manager
        AddHandler Manager.New_Database, Sub() NewDatabaseCount += 1
        AddHandler Manager.OnError, Sub(Code, Data) Errors.Add(Code)
        AddHandler Manager.GetNamesAsyncResult, Sub(Items)
                                                    Names = Items
                                                    Finished.Set()
                                                End Sub
        AddHandler Manager.ChangePassComplete, Sub(Success)
                                                   ChangeResult = Success
                                                   Finished.Set()
                                               End Sub
        ' Without a File argument every manager opens the same Vault path in Dir.
        Manager.Initialise(If(File, Vault))
        Return Manager
    End Function

    Private Function Item(Name As String, Optional Password As String = "pw1", Optional ID As Integer = -1) As PasswordItem
        ' ID -1 is what new entries get; edits pass the ID of an existing entry. Password is
        ' filled through Append, not assigned.
        Dim Ret As New PasswordItem With {.ID = ID, .Name = Name, .Username = Name & "-user", .URL = "https://" & Name & ".example", .Notes = "notes of " & Name}
        Ret.Password.Append(Password)
        Return Ret
    End Function

    Private Function NameList(Manager As Password_Manager) As String()
        Manager.GetNameListAsync()
        ' Waits up to 30 seconds for GetNamesAsyncResult; a timeout fails the test instead of
        ' hanging it.
        Assert.True(Finished.WaitOne(30000))
        ' Entry 1 named bank becomes "1:bank:bank-user"; sorting makes the comparison independent
        ' of the order the names arrive in.
        Return Names.Select(Function(N) N.ID & ":" & N.Name & ":" & N.Username).OrderBy(Function(N) N).ToArray
    End Function

    Private Sub WaitForChange()
        ' ChangeResult is a Boolean?, so both Nothing and False fail the second assertion.
        Assert.True(Finished.WaitOne(60000))
        Assert.True(ChangeResult)
    End Sub

    Private Function KeyFile(Name As String) As String
        ' Key files are kept in Dir so that Dispose removes them.
        Return Path.Combine(Dir, Name & ".keyfile")
    End Function

    <Fact>
    Public Sub FirstStart_CreatesVault_AndSetsPassword()
        Dim Manager = Open()
        Assert.Equal(1, NewDatabaseCount)
        Assert.True(File.Exists(Vault))
        Assert.True(Manager.SetNewPass("master"))

        ' A second vault path gives a separate vault; passing a key file path that does not exist
        ' yet makes SetNewPass create that file.
        Dim WithFile = Open(Path.Combine(Dir, "Other.xml"))
        Assert.True(WithFile.SetNewPass("master", KeyFile("new")))
        Assert.True(File.Exists(KeyFile("new")))
        WithFile.DisposeKey()
        ' After DisposeKey the manager is locked; the same password with the same key file unlocks
        ' it again.
        Assert.True(WithFile.SetUpKey("master", KeyFile("new")))
        Assert.Empty(Errors)
    End Sub

    <Fact>
    Public Sub StartAgain_BeforeAPasswordWasSet_IsANewDatabaseAgain()
        Open()
        ' Without a password set, the vault counts as new on each start: two opens, two
        ' New_Database events.
        Dim Again = Open()
        Assert.Equal(2, NewDatabaseCount)
        Assert.True(Again.SetNewPass("master"))
        Open()
        ' Once SetNewPass has run, the third open raises no New_Database event, so the count stays
        ' at 2.
        Assert.Equal(2, NewDatabaseCount)
    End Sub

    <Fact>
    Public Sub Unlock_AcceptsTheRightKeys_AndRefusesWrongOnes()
        Open().SetNewPass("master")
        Dim Manager = Open()
        Assert.False(Manager.SetUpKey("wrong"))
        Assert.True(Manager.SetUpKey("master"))

        Dim Other = Open(Path.Combine(Dir, "Other.xml"))
        Other.SetNewPass("master", KeyFile("other"))
        Dim WithFile = Open(Path.Combine(Dir, "WithFile.xml"))
        WithFile.SetNewPass("master", KeyFile("right"))
        WithFile.DisposeKey()
        ' Cleared so that only the three failed unlocks below are compared.
        Errors.Clear()
        Assert.False(WithFile.SetUpKey("wrong", KeyFile("right")))
        ' The key file belongs to another vault, so the right password with it is still refused.
        Assert.False(WithFile.SetUpKey("master", KeyFile("other")))
        Assert.False(WithFile.SetUpKey("master", KeyFile("missing")))
        ' Enum values are compared as integers; the expected order is the wrong password, the
        ' foreign key file, then the missing file.
        Assert.Equal({Password_Manager.ErrorCode.IncorrectKey, Password_Manager.ErrorCode.IncorrectKey,
                      Password_Manager.ErrorCode.NoAccessKeyFile}.Select(Function(C) CInt(C)), Errors.Select(Function(C) CInt(C)))
        Assert.True(WithFile.SetUpKey("master", KeyFile("right")))
    End Sub

    <Fact>
    Public Sub Lock_RefusesReadsAndChanges_UntilUnlocked()
        Dim Manager = Open()
        Manager.SetNewPass("master")
        Assert.True(Manager.AddPassword(Item("mail")))
        ' DisposeKey locks the vault; each call below must be refused without changing it.
        Manager.DisposeKey()

        Assert.False(Manager.AddPassword(Item("bank")))
        Assert.False(Manager.EditPassword(Item("mail", "changed", 0)))
        Assert.False(Manager.GetPassword(0).IsPasswordSet)
        Assert.Empty(Manager.GetNameList)
        ' DeletePassword returns nothing; only the read of entry 0 after unlocking shows that the
        ' entry survived.
        Manager.DeletePassword(0)
        Assert.False(Manager.ChangePass("other"))
        ' While locked, SetRecoverPass returns -1 instead of a recovery code.
        Assert.Equal(-1, Manager.SetRecoverPass(Path.Combine(Dir, "recover.keyfile")))

        Assert.True(Manager.SetUpKey("master"))
        Assert.Equal("pw1", Manager.GetPassword(0).Password.ToString)
    End Sub

    <Fact>
    Public Sub Entries_AddListReadEditDelete_AndSurviveReopening()
        Dim Manager = Open()
        Manager.SetNewPass("master")
        Assert.True(Manager.AddPassword(Item("mail")))
        Assert.True(Manager.AddPassword(Item("bank")))
        Assert.True(Manager.AddPassword(Item("shop")))
        ' A second entry with the name "bank" is refused even when its password differs.
        Assert.False(Manager.AddPassword(Item("bank", "other")))
        ' IDs are given 0, 1, 2 in the order the entries were added.
        Assert.Equal({"0:mail:mail-user", "1:bank:bank-user", "2:shop:shop-user"}.OrderBy(Function(N) N), NameList(Manager))

        Dim Bank = Manager.GetPassword(1)
        Assert.Equal({"bank", "bank-user", "pw1", "https://bank.example", "notes of bank"},
                     {Bank.Name, Bank.Username, Bank.Password.ToString, Bank.URL, Bank.Notes})
        Assert.True(Manager.EditPassword(Item("bank", "pw2", 1)))
        ' Renaming entry 1 to "mail", the name that entry 0 holds, is refused; renaming it to an
        ' unused name on the next line succeeds.
        Assert.False(Manager.EditPassword(Item("mail", "pw3", 1)))
        Assert.True(Manager.EditPassword(Item("bank2", "pw4", 1)))

        ' Both deletions pass False and are followed by an explicit SaveDB before the vault is
        ' reopened.
        Manager.DeletePassword(0, False)
        Manager.DeletePassword(2, False)
        Manager.SaveDB()

        Dim Reopened = Open()
        Assert.True(Reopened.SetUpKey("master"))
        ' Only ID 1 remains, and it keeps that ID after reopening.
        Assert.Equal({"1:bank2:bank2-user"}, NameList(Reopened))
        Assert.Equal("pw4", Reopened.GetPassword(1).Password.ToString)
        ' The lowest free ID is given to the next entry.
        Assert.True(Reopened.AddPassword(Item("new")))
        Assert.Equal({"0:new:new-user", "1:bank2:bank2-user"}, NameList(Reopened))
    End Sub

    <Fact>
    Public Sub ChangePass_ReencryptsEveryEntry_WithPasswordOrKeyFile()
        Dim Manager = Open()
        Manager.SetNewPass("old")
        Manager.AddPassword(Item("mail"))
        Manager.AddPassword(Item("bank", "pw2"))

        ' ChangePass returns True at once; the outcome arrives later through ChangePassComplete,
        ' which WaitForChange waits for.
        Assert.True(Manager.ChangePass("new"))
        WaitForChange()
        Dim Reopened = Open()
        ' After the change, the old password no longer opens the vault.
        Assert.False(Reopened.SetUpKey("old"))
        Assert.True(Reopened.SetUpKey("new"))
        Assert.Equal({"0:mail:mail-user", "1:bank:bank-user"}, NameList(Reopened))
        Assert.Equal("pw2", Reopened.GetPassword(1).Password.ToString)

        ' Cleared before each change so that the value checked belongs to the new change.
        ChangeResult = Nothing
        Assert.True(Reopened.ChangePass("newer", KeyFile("change")))
        WaitForChange()
        Dim WithFile = Open()
        ' The key file is now required: the password alone fails.
        Assert.False(WithFile.SetUpKey("new"))
        Assert.True(WithFile.SetUpKey("newer", KeyFile("change")))
        Assert.Equal("notes of bank", WithFile.GetPassword(1).Notes)
        Assert.Equal("pw2", WithFile.GetPassword(1).Password.ToString)

        ' A recovery file made before a change holds the earlier key: a change after recovering
        ' with it fails on the entries, and the vault still opens as it did.
        Dim RecoverFile = Path.Combine(Dir, "recover.keyfile"), Code = WithFile.SetRecoverPass(RecoverFile)
        ChangeResult = Nothing
        Assert.True(WithFile.ChangePass("newest"))
        WaitForChange()
        WithFile.DisposeKey()
        ' Recovery with the earlier file still unlocks the manager.
        Assert.True(WithFile.RecoverPass(CUInt(Code), RecoverFile))
        Assert.True(WithFile.ChangePass("lost"))
        ' The result is expected to be False here, which WaitForChange would reject, so the test
        ' waits on the event directly.
        Assert.True(Finished.WaitOne(60000))
        Assert.False(ChangeResult)
        Dim Restored = Open()
        ' The failed change leaves the vault opening with "newest" and its entries intact.
        Assert.True(Restored.SetUpKey("newest"))
        Assert.Equal("pw2", Restored.GetPassword(1).Password.ToString)
    End Sub

    <Fact>
    Public Sub Recovery_UnlocksWithCodeAndFile_ThenANewPasswordCanBeSet()
        Dim RecoverFile = Path.Combine(Dir, "recover.keyfile")
        Dim Manager = Open()
        Manager.SetNewPass("forgotten", KeyFile("lost"))
        Manager.AddPassword(Item("mail"))
        Dim Code = Manager.SetRecoverPass(RecoverFile)
        ' The recovery code is a number from 0 to 99999, so it has at most five digits.
        Assert.InRange(Code, 0, 99999)
        Assert.True(File.Exists(RecoverFile))
        Manager.DisposeKey()

        ' (Code + 1) Mod 100000 is always a different code in the same range; 99999, for example,
        ' wraps to 0.
        Assert.False(Manager.RecoverPass(CUInt((Code + 1) Mod 100000), RecoverFile))
        Assert.True(Manager.RecoverPass(CUInt(Code), RecoverFile))
        ' A successful recovery removes the recovery file.
        Assert.False(File.Exists(RecoverFile))
        ' After recovery a new password can be set without the lost key file; the reopened vault
        ' then needs only "remembered".
        Assert.True(Manager.ChangePass("remembered"))
        WaitForChange()

        Dim Reopened = Open()
        Assert.True(Reopened.SetUpKey("remembered"))
        Assert.Equal("pw1", Reopened.GetPassword(0).Password.ToString)
    End Sub

    <Fact>
    Public Sub LaunchURL_HandsTheUrlToTheSystem()
        Dim Marker = Path.Combine(Dir, "launched")
        Dim Script = Path.Combine(Dir, "open.sh")
        ' The "URL" is an executable script that creates Marker, so the test can see that the
        ' system ran what LaunchURL was given.
        File.WriteAllText(Script, "#!/bin/sh" & vbLf & "touch '" & Marker & "'" & vbLf)
        ' chmod makes the script executable, so this test needs a Unix-like system.
        Process.Start("chmod", "+x " & Script).WaitForExit()
        Assert.True(New Password_Manager().LaunchURL(Script))
        Dim Waited = 0
        ' Polls up to 100 times every 100 ms, about 10 seconds, because the launched process runs
        ' on its own.
        While Not File.Exists(Marker) And Waited < 100
            Thread.Sleep(100) : Waited += 1
        End While
        Assert.True(File.Exists(Marker))
    End Sub

    <Fact>
    Public Sub SecureBytesAndString_RoundTrip()
        Dim Bytes As New Secure_Bytes
        Bytes.SetBytes({0, 5, 171, 255})
        Bytes.AppendByte(16)
        Assert.Equal(New Byte() {0, 5, 171, 255, 16}, Bytes.GetBytes)
        Assert.Equal(5, Bytes.Length)
        Bytes.MakeReadOnly()
        ' After MakeReadOnly, AppendByte is ignored (Length stays 5), yet SetBytes on the next
        ' lines still replaces the content.
        Bytes.AppendByte(1)
        Assert.Equal(5, Bytes.Length)
        Bytes.SetBytes({7})
        Assert.Equal(New Byte() {7}, Bytes.GetBytes)

        Dim Str As New Secure_String
        ' Non-ASCII characters must come back unchanged.
        Str.SetString("pässwörd")
        Str.AppendChar("!"c)
        Assert.Equal("pässwörd!", Str.GetString.ToString)
        Str.MakeReadOnly()
        ' Clear still works after MakeReadOnly and empties the string.
        Str.Clear()
        Assert.Equal(0, Str.Length)
    End Sub
End Class

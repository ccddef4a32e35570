' Runs the main window of a password store: it keeps entries behind a master password, optionally
' paired with a key file, and lists, shows, copies, edits and deletes entries once unlocked. A
' LockState value in CurState drives the window. SetState applies each state to the controls, and
' UnlockClick moves between states as the user submits what was typed in Password_TB. Pass_Mgr
' does the storage work and reports back through events: the name list arrives asynchronously in
' GetNamesAsyncResult, errors arrive in OnError, and a password change finishes in
' ChangePassComplete. The key is disposed whenever the window locks, which happens on the Lock
' button, on hide and on each LockTimer tick.
Imports Feedback_Manager
Imports Error_Reporting
Imports System.IO

Partial Public Class PP_Win

    ''' <summary>
    ''' Declared first so that its initializer, GetHomeDir, fills DataDir before the Error_Mgr
    ''' initializer reads it. If it moved below Error_Mgr, the logger would get a path built from an
    ''' unset DataDir, which is just the bare file name.
    ''' </summary>
    Public HomeDir As String = GetHomeDir()
    ''' <summary>
    ''' Set only as a side effect of GetHomeDir. It ends with a backslash, so file names are
    ''' appended to it directly.
    ''' </summary>
    Private DataDir As String
    ''' <summary>
    ''' Holds the first typed entry of a new or changed master password until the confirm step
    ''' compares against it. It is cleared after each confirm attempt and on entering Unlocked.
    ''' </summary>
    Private Password As String
    ''' <summary>
    ''' WithEvents lets the Handles Pass_Mgr.* methods below receive New_Database, AbortLoad,
    ''' GetNamesAsyncResult, OnError and ChangePassComplete.
    ''' </summary>
    Public WithEvents Pass_Mgr As New Password_Manager

    ''' <summary>
    ''' Writes Error Log.txt into the Data folder. The error-log menu commands use this same logger.
    ''' </summary>
    Private Error_Mgr As New Error_Logger(DataDir & "Error Log.txt", "Password Protector", "PP", Me.ProductVersion)

    ''' <summary>
    ''' Locked and Unlocked are the resting states. The other four are two-step flows in which
    ''' Password_TB takes a password and then its confirmation.
    ''' </summary>
    Enum LockState
        Locked
        Unlocked
        SetNewPass
        ConfirmNewPass
        ChangePass
        ConfirmChangePass
    End Enum
    ''' <summary>
    ''' Starts as Locked and changes only through SetState, which keeps the controls in step with
    ''' it. UnlockClick, ChooseKeyFile_Btn_Click and the recover menu all branch on it.
    ''' </summary>
    Private CurState As LockState = LockState.Locked

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Called from the HomeDir field initializer, before the constructor body runs. Returns the
    ''' program folder under the user's roaming ApplicationData. As a side effect it sets DataDir to
    ''' the Data subfolder and creates that folder, together with its parents, so that later paths
    ''' under it resolve.
    ''' </summary>
    Private Function GetHomeDir() As String

        Dim RetDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\AlveRix\Password Protector\"
        DataDir = RetDir & "Data\"
        My.Computer.FileSystem.CreateDirectory(DataDir)

        Return RetDir

    End Function

    Private Sub PP_win_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown

        ' The feedback click handler is reused here with Nothing for both arguments, and it reads
        ' neither of them.
        If (e.KeyCode = Keys.F2) Then SendFeedbackToolStripMenuItem_Click(Nothing, Nothing)
        If (e.Control And (e.KeyCode = Keys.H)) Then HideShow()

    End Sub

    Private Sub PP_win_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try

            ' Opens Passwords.xml in the Data folder through Pass_Mgr. On any exception the error
            ' is logged, a message is shown and the application is asked to exit.
            Pass_Mgr.Initialise(DataDir & "Passwords.xml")

        Catch ex As Exception

            Error_Mgr.ErrorLog(ex)
            Error_Mgr.ErrorMsg("Failed to initialise Database!" & vbCrLf & "Password Protector will now exit.", True)
            Application.Exit()

        End Try

        Pass_Lb.Text = ""

        ' The tray icon copies the form's icon so both show the same image.
        Main_NI.Icon = Me.Icon

    End Sub

    Private Sub Pass_Mgr_NewDatabase() Handles Pass_Mgr.New_Database

        ' Puts the form into the first step of choosing a master password. UnlockClick then
        ' carries it through ConfirmNewPass.
        SetState(LockState.SetNewPass)

    End Sub

    Private Sub Pass_Mgr_AbortLoad() Handles Pass_Mgr.AbortLoad

        MsgBox("Loading database aborted! Password Protector will now exit.", MsgBoxStyle.Critical)
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Receives the result of GetNameListAsync. The list is rebuilt from scratch, so any selection
    ''' is lost and the selection-dependent buttons are disabled to match. Each row shows Name and
    ''' Username and keeps its PasswordItem in Tag; the other handlers read the ID from that Tag to
    ''' fetch the full entry.
    ''' </summary>
    Private Sub Pass_Mgr_GetNamesAsyncResult(Items() As PasswordItem) Handles Pass_Mgr.GetNamesAsyncResult

        Passwords_LV.Items.Clear()

        Edit_Btn.Enabled = False
        Del_Btn.Enabled = False
        ShowPass_Btn.Enabled = False
        CopyClipboard_Btn.Enabled = False

        Dim Item As PasswordItem
        Dim LViewItem As ListViewItem

        For Each Item In Items

            LViewItem = New ListViewItem(Item.Name)
            LViewItem.Tag = Item
            LViewItem.SubItems.Add(Item.Username)

            Passwords_LV.Items.Add(LViewItem)

        Next

    End Sub

    ''' <summary>
    ''' Maps Pass_Mgr error codes to messages for the user. DeserialError and NoDatabase are written
    ''' to the error log. The wrong-password and key-file codes only show a message box, so a failed
    ''' unlock attempt leaves no log entry.
    ''' </summary>
    Private Sub Pass_Mgr_OnError(Error_Code As Password_Manager.ErrorCode, Error_Data As Error_Reporting.ErrorData) Handles Pass_Mgr.OnError

        Select Case Error_Code

            Case Password_Manager.ErrorCode.DeserialError

                Error_Mgr.ErrorLog(Error_Data)
                Error_Mgr.ErrorMsg(Error_Data.Exception.Message, True)

            Case Password_Manager.ErrorCode.NoDatabase

                Error_Mgr.ErrorLog(Error_Data)
                MsgBox("THIS MESSAGE SHOULDN'T BE HERE", MsgBoxStyle.Critical)

            Case Password_Manager.ErrorCode.NoMatch_Password

                MsgBox("Incorrect Password!", MsgBoxStyle.Exclamation)

            Case Password_Manager.ErrorCode.NoMatch_Keyfile

                MsgBox("Incorrect Key File!", MsgBoxStyle.Exclamation)

            Case Password_Manager.ErrorCode.CantAccsKeyfile

                MsgBox("Can't access the Key File!", MsgBoxStyle.Exclamation)

            Case Password_Manager.ErrorCode.InvalidKeyfile

                MsgBox("Invalid Key File!", MsgBoxStyle.Exclamation)

        End Select

    End Sub

    ''' <summary>
    ''' Ends the change-password flow that ConfirmChangePass started after disabling the form; the
    ''' form is re-enabled here in both outcomes. On failure the application restarts, which runs
    ''' PP_win_Load and Initialise again.
    ''' </summary>
    Private Sub Pass_Mgr_ChangePassComplete(Success As Boolean) Handles Pass_Mgr.ChangePassComplete

        Me.Enabled = True

        If Success Then
            MsgBox("Successfully changed the password!", MsgBoxStyle.Information)
            SetState(LockState.Unlocked)
        Else
            MsgBox("Failed to change the password!" & vbCrLf & vbCrLf & "Password Protector will now restart.", MsgBoxStyle.Exclamation)
            Application.Restart()
        End If

    End Sub

    Private Sub PP_win_MouseEnter(sender As Object, e As EventArgs) Handles MyBase.MouseEnter

        ' Auto-lock works by hover: the timer is paused while the pointer is over the form and
        ' runs while the pointer is away.
        LockTimer.Stop()

    End Sub

    Private Sub PP_win_MouseLeave(sender As Object, e As EventArgs) Handles MyBase.MouseLeave

        LockTimer.Start()

    End Sub

    Private Sub LockTimer_Tick(sender As Object, e As EventArgs) Handles LockTimer.Tick

        ' Locks from whatever state is current, including the new-password and change-password
        ' steps. The timer keeps running until the pointer returns, so each further tick repeats
        ' the lock.
        SetState(LockState.Locked)

    End Sub

    Private Sub Passwords_LV_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Passwords_LV.MouseDoubleClick

        ' Double-clicking a row copies its password, the same as the copy button.
        CopyToClipboard()

    End Sub

    Private Sub Passwords_LV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Passwords_LV.SelectedIndexChanged

        ' The buttons that act on a selection follow whether any row is selected. Any shown
        ' password is hidden because it belonged to the previous selection.
        If (Passwords_LV.SelectedItems.Count <> 0) Then

            Edit_Btn.Enabled = True
            Del_Btn.Enabled = True

            ShowPass_Btn.Enabled = True
            CopyClipboard_Btn.Enabled = True

        Else

            Edit_Btn.Enabled = False
            Del_Btn.Enabled = False

            ShowPass_Btn.Enabled = False
            CopyClipboard_Btn.Enabled = False

        End If

        Pass_Lb.Text = ""
        ShowPass_Btn.Text = "Show Selected Password"

    End Sub

    Public Sub ReloadPassItems()

        ' Only starts the request. The list is filled later, by Pass_Mgr_GetNamesAsyncResult.
        Pass_Mgr.GetNameListAsync()

    End Sub

    '==================== Lock/Unlock ====================

    Private Sub Password_TB_KeyDown(sender As Object, e As KeyEventArgs) Handles Password_TB.KeyDown

        ' Enter runs the same step as clicking the button.
        If (e.KeyCode = Keys.Enter) Then UnlockClick()

    End Sub

    Private Sub Password_TB_TextChanged(sender As Object, e As EventArgs) Handles Password_TB.TextChanged

        ' Keeps Unlock_Btn disabled while the box is empty.
        If Password_TB.Text = "" Then Unlock_Btn.Enabled = False Else Unlock_Btn.Enabled = True

    End Sub

    Private Sub Unlock_Btn_Click(sender As Object, e As EventArgs) Handles Unlock_Btn.Click

        UnlockClick()

    End Sub

    ''' <summary>
    ''' Advances the LockState machine by one step, using Password_TB as input. Locked unlocks
    ''' through SetUpKey, and Unlocked locks. In the two-step flows the first click stores the entry
    ''' in Password and the second click compares against it. For example, typing "abc" then "abd"
    ''' fails the comparison and returns to the first step, while "abc" twice goes on to Pass_Mgr.
    ''' </summary>
    Private Sub UnlockClick()

        Select Case CurState

            Case LockState.Locked

                If UseKeyFile_CB.Checked Then

                    If (KeyFileLoc_TB.Text = "") Then
                        MsgBox("You need to select a key file!", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If

                    ' With a key file, SetUpKey gets both the password and the file path. The
                    ' state changes only if it returns True.
                    If Pass_Mgr.SetUpKey(Password_TB.Text, KeyFileLoc_TB.Text) Then SetState(LockState.Unlocked)

                Else

                    If Pass_Mgr.SetUpKey(Password_TB.Text) Then SetState(LockState.Unlocked)

                End If

                ' Both inputs are cleared whether or not the unlock succeeded, so a failed attempt
                ' starts again from empty boxes.
                Password_TB.Text = ""
                KeyFileLoc_TB.Text = ""

            Case LockState.Unlocked

                SetState(LockState.Locked)
                Pass_Mgr.DisposeKey()

            Case LockState.SetNewPass

                ' This is the first entry of a new master password; the confirmation is checked on
                ' the next click.
                Password = Password_TB.Text
                Password_TB.Text = ""
                SetState(LockState.ConfirmNewPass)

            Case LockState.ConfirmNewPass

                If (Password_TB.Text = Password) Then

                    If UseKeyFile_CB.Checked Then

                        If Not (KeyFileLoc_TB.Text = "") Then

                            ' On success the form unlocks and shows a tray balloon. On failure it
                            ' returns to the first entry step, and the clearing below discards the
                            ' typed password.
                            If Pass_Mgr.SetNewPass(Password, KeyFileLoc_TB.Text) Then

                                NotifyMsg("New Password successfully set!")
                                SetState(LockState.Unlocked)

                            Else

                                MsgBox("Set new password failed!", MsgBoxStyle.Exclamation)
                                SetState(LockState.SetNewPass)

                            End If

                        Else

                            MsgBox("You need to select a suitable location for the key file!", MsgBoxStyle.Exclamation)
                            ' Leaving here skips the clearing below, so Password and the typed
                            ' confirmation survive and the user can pick a location and click
                            ' again.
                            Exit Sub

                        End If

                    Else

                        If Pass_Mgr.SetNewPass(Password) Then

                            NotifyMsg("New Password successfully set!")
                            SetState(LockState.Unlocked)

                        Else

                            MsgBox("Set new password failed!", MsgBoxStyle.Exclamation)
                            SetState(LockState.SetNewPass)

                        End If

                    End If

                Else

                    MsgBox("Passwords do not match!", MsgBoxStyle.Exclamation)
                    SetState(LockState.SetNewPass)

                End If

                ' Reached after every outcome except a missing key-file location, so a stale first
                ' entry never carries over into a later confirm.
                Password = ""
                Password_TB.Text = ""

            Case LockState.ChangePass

                ' This is the first entry of the replacement password; the confirmation is checked
                ' on the next click.
                Password = Password_TB.Text
                Password_TB.Text = ""
                SetState(LockState.ConfirmChangePass)

            Case LockState.ConfirmChangePass

                If (Password_TB.Text = Password) Then

                    If UseKeyFile_CB.Checked Then

                        If (KeyFileLoc_TB.Text = "") Then
                            MsgBox("You need to select a suitable location for the key file!", MsgBoxStyle.Exclamation)
                            ' As in the new-password case, leaving here keeps both entries so the
                            ' user can choose a location and retry.
                            Exit Sub
                        End If

                        ' A True return means the change has started, and the form stays disabled
                        ' until Pass_Mgr raises ChangePassComplete. A False return ends the
                        ' application.
                        If Pass_Mgr.ChangePass(Password, KeyFileLoc_TB.Text) Then
                            Me.Enabled = False
                        Else
                            MsgBox("Failed to set new password!", MsgBoxStyle.Exclamation)
                            Application.Exit()
                        End If

                    Else

                        If Pass_Mgr.ChangePass(Password) Then
                            Me.Enabled = False
                        Else
                            MsgBox("Failed to set new password!", MsgBoxStyle.Exclamation)
                            Application.Exit()
                        End If

                    End If

                Else

                    MsgBox("Passwords do not match!", MsgBoxStyle.Exclamation)
                    ' A mismatch goes back to the first change step, which clears the list and the
                    ' label once more.
                    SetState(LockState.ChangePass)

                End If

                Password = ""
                Password_TB.Text = ""

        End Select

    End Sub

    ''' <summary>
    ''' Applies a state to the controls. Every call first disables the three state-dependent menu
    ''' items and sets the tray text to Locked, and each case then re-enables only what it needs.
    ''' The four flow states mostly change captions, so the other controls stay as the previous
    ''' state left them; for example, ConfirmNewPass keeps whatever Password_TB and key-file
    ''' settings SetNewPass had.
    ''' </summary>
    Friend Sub SetState(NewState As LockState)

        CurState = NewState

        ChangePasswordToolStripMenuItem.Enabled = False
        SettingsToolStripMenuItem.Enabled = False
        RecoverPasswordToolStripMenuItem.Enabled = False

        Main_NI.Text = "Password Protector - Locked"

        Select Case NewState

            Case LockState.Locked

                Unlock_Btn.Text = "Unlock"
                Password_TB.Enabled = True
                Unlock_Btn.Enabled = False
                ChangePasswordToolStripMenuItem.Enabled = False
                StoredPasses_GB.Enabled = False
                ' Clearing the list and disposing the key here means every route to Locked drops
                ' both the shown entries and Pass_Mgr's key. Those routes are the button, the
                ' timer and hiding the window.
                Passwords_LV.Items.Clear()
                Pass_Lb.Text = ""

                UseKeyFile_CB.Enabled = True
                Pass_Mgr.DisposeKey()

                ChooseKeyFile_Btn.Text = "Select Key File"

                RecoverPasswordToolStripMenuItem.Text = "Recover Password"
                RecoverPasswordToolStripMenuItem.Enabled = True

            Case LockState.Unlocked

                ' In this state Unlock_Btn serves as the Lock button.
                Unlock_Btn.Text = "Lock"
                Password_TB.Enabled = False
                Password_TB.Text = ""
                Password = ""

                UseKeyFile_CB.Enabled = False
                KeyFileLoc_TB.Enabled = False
                KeyFileLoc_TB.Text = ""
                ChooseKeyFile_Btn.Enabled = False

                StoredPasses_GB.Enabled = True

                Unlock_Btn.Enabled = True
                UseKeyFile_CB.Enabled = False
                ' Unchecking fires UseKeyFile_CB_CheckedChanged, which disables the key-file box
                ' and picker again.
                UseKeyFile_CB.Checked = False
                ChangePasswordToolStripMenuItem.Enabled = True

                ChooseKeyFile_Btn.Text = "Select Key File"

                ' Requests the entry list, which arrives asynchronously.
                ReloadPassItems()

                ' The same menu item serves two windows, and
                ' RecoverPasswordToolStripMenuItem_Click picks between them by CurState.
                RecoverPasswordToolStripMenuItem.Text = "Set Password Recovery"
                RecoverPasswordToolStripMenuItem.Enabled = True

                SettingsToolStripMenuItem.Enabled = True

                Main_NI.Text = "Password Protector - Unlocked"

            Case LockState.SetNewPass
                Unlock_Btn.Text = "Set New Password"

                ' In the setting states the key-file button chooses where to save a new key file
                ' rather than opening one; ChooseKeyFile_Btn_Click reads CurState for this.
                ChooseKeyFile_Btn.Text = "Save new Key File"

            Case LockState.ConfirmNewPass
                Unlock_Btn.Text = "Confirm Password"

            Case LockState.ChangePass
                Unlock_Btn.Text = "Set New Password"
                ' ChangePass is entered from Unlocked, where these controls were disabled. It
                ' re-enables them and hides the entries while the new password is typed.
                Password_TB.Enabled = True
                Unlock_Btn.Enabled = False
                StoredPasses_GB.Enabled = False
                Passwords_LV.Items.Clear()
                Pass_Lb.Text = ""

                UseKeyFile_CB.Enabled = True

                ChooseKeyFile_Btn.Text = "Save new Key File"

            Case LockState.ConfirmChangePass
                Unlock_Btn.Text = "Confirm Password"

        End Select

    End Sub


    '==================== Add / Edit / Delete / Show / Copy ====================

    Private Sub Add_Btn_Click(sender As Object, e As EventArgs) Handles Add_Btn.Click

        Add_Win.Show()

    End Sub

    Private Sub Edit_Btn_Click(sender As Object, e As EventArgs) Handles Edit_Btn.Click

        If (Passwords_LV.SelectedItems.Count <> 0) Then

            ' The Tag item comes from the name list. The full entry handed to Edit_Win is fetched
            ' again from Pass_Mgr by its ID.
            Dim LVItem As PasswordItem = Passwords_LV.SelectedItems.Item(0).Tag
            Dim Item As PasswordItem = Pass_Mgr.GetPassword(LVItem.ID)

            Edit_Win.Show()
            Edit_Win.SetData(Item)

        Else

            ' With no row selected, the selection buttons are disabled to match.
            Edit_Btn.Enabled = False
            Del_Btn.Enabled = False

            ShowPass_Btn.Enabled = False
            CopyClipboard_Btn.Enabled = False

        End If

        ' The shown password is hidden after each of these actions, so it does not stay on screen
        ' past the click.
        Pass_Lb.Text = ""
        ShowPass_Btn.Text = "Show Selected Password"

    End Sub

    Private Sub Del_Btn_Click(sender As Object, e As EventArgs) Handles Del_Btn.Click

        If (Passwords_LV.SelectedItems.Count <> 0) Then

            Dim PluralSuffix As String = ""

            ' Two or more selected rows give "items" in the prompt, and one row gives "item".
            If (Passwords_LV.SelectedItems.Count > 1) Then PluralSuffix = "s"

            If (MsgBox("Are you sure you what to delete the selected item" & PluralSuffix & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then

                Dim LVItem As ListViewItem
                Dim PwdItem As PasswordItem

                For Each LVItem In Passwords_LV.SelectedItems

                    PwdItem = LVItem.Tag
                    ' Each selected entry is deleted by its ID. SaveDB is then called once after
                    ' the loop, before the list is requested again.
                    Pass_Mgr.DeletePassword(PwdItem.ID, False)

                Next

                Pass_Mgr.SaveDB()
                ReloadPassItems()

            End If

        Else

            Edit_Btn.Enabled = False
            Del_Btn.Enabled = False

            ShowPass_Btn.Enabled = False
            CopyClipboard_Btn.Enabled = False

        End If

        Pass_Lb.Text = ""
        ShowPass_Btn.Text = "Show Selected Password"

    End Sub

    Private Sub ShowPass_Btn_Click(sender As Object, e As EventArgs) Handles ShowPass_Btn.Click

        ' The label's text doubles as the "shown" flag: non-empty means a password is showing, so
        ' the click hides it. A stored empty password leaves the label empty, so the next click
        ' takes the show path again.
        If (Pass_Lb.Text <> "") Then

            'Hide Password
            Pass_Lb.Text = ""
            ShowPass_Btn.Text = "Show Selected Password"

        Else

            If (Passwords_LV.SelectedItems.Count <> 0) Then

                Dim Item As PasswordItem = Passwords_LV.SelectedItems(0).Tag

                ' The full entry is fetched by ID; the list Tag is used only for its ID.
                Pass_Lb.Text = Pass_Mgr.GetPassword(Item.ID).Password

                ShowPass_Btn.Text = "Hide Selected Password"

            Else

                Edit_Btn.Enabled = False
                Del_Btn.Enabled = False

                ShowPass_Btn.Enabled = False
                CopyClipboard_Btn.Enabled = False

            End If

        End If

    End Sub

    Private Sub CopyClipboard_Btn_Click(sender As Object, e As EventArgs) Handles CopyClipboard_Btn.Click

        CopyToClipboard()

    End Sub

    Private Sub CopyToClipboard()

        ' Copies only the first selected row's password, even when several rows are selected.
        If (Passwords_LV.SelectedItems.Count <> 0) Then

            Dim Item As PasswordItem = Passwords_LV.SelectedItems(0).Tag
            Dim ItemPassword As String = Pass_Mgr.GetPassword(Item.ID).Password.ToString
            ' SetText throws on an empty string, so an empty password is not copied.
            If ItemPassword <> "" Then
                My.Computer.Clipboard.SetText(ItemPassword)
                MsgBox("Password copied to clipboard!", MsgBoxStyle.Information)
            End If

        Else

            Edit_Btn.Enabled = False
            Del_Btn.Enabled = False

            ShowPass_Btn.Enabled = False
            CopyClipboard_Btn.Enabled = False

        End If

        ' The shown password is also hidden here, since a double-click on the list passes through
        ' this method too.
        Pass_Lb.Text = ""
        ShowPass_Btn.Text = "Show Selected Password"

    End Sub


    '==================== Options / Key Files ====================

    Private Sub Options_Btn_Click(sender As Object, e As EventArgs) Handles Options_Btn.Click

        ' Shows the options menu 12 pixels right of and below the button's top-left corner.
        Options_CMS.Show(Options_Btn, 12, 12)

    End Sub

    Private Sub KeyFileLoc_TB_DragEnter(sender As Object, e As DragEventArgs) Handles KeyFileLoc_TB.DragEnter

        ' Only dragged files are accepted here, and the extension check happens on drop.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Link Else e.Effect = DragDropEffects.None

    End Sub

    Private Sub KeyFileLoc_TB_DragDrop(sender As Object, e As DragEventArgs) Handles KeyFileLoc_TB.DragDrop

        ' Only the first dropped file is used. Its path fills the box before the extension check
        ' runs.
        KeyFileLoc_TB.Text = CType(e.Data.GetData(DataFormats.FileDrop), Array).GetValue(0).ToString()

        Dim TryExt As String = KeyFileLoc_TB.Text
        TryExt = Path.GetExtension(TryExt)

        ' The check ignores case. "C:\Keys\home.KeyFile" gives ".KeyFile", which upper-cases to
        ' ".KEYFILE" and is kept; any other extension empties the box.
        If Not (TryExt.ToUpper() = ".KEYFILE") Then

            MsgBox("Not a valid key file!", MsgBoxStyle.Exclamation)
            KeyFileLoc_TB.Text = ""

        End If

    End Sub

    Private Sub ChangePasswordToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ChangePasswordToolStripMenuItem.Click

        ' Starts the two-step change flow. The menu item is enabled only while Unlocked.
        SetState(LockState.ChangePass)

    End Sub

    Private Sub RecoverPasswordToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RecoverPasswordToolStripMenuItem.Click

        ' Locked opens the recovery window and Unlocked opens the window that sets up recovery.
        ' The flow states do nothing here.
        If CurState = LockState.Locked Then
            RecoverPass_Win.Show()
        ElseIf CurState = LockState.Unlocked Then
            SetRecoverPass_Win.Show()
        Else

        End If

    End Sub

    Private Sub ResetToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ResetToolStripMenuItem.Click

        If (MsgBox("WARNING: This will delete all stored data, and you will have to set a new password. The operation cannot be reversed." & vbCrLf & vbCrLf & "Continue?", MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then

            ' Only Passwords.xml is deleted; the error log and the rest of the Data folder remain.
            ' The restart runs PP_win_Load again, which initialises Pass_Mgr without the file.
            If File.Exists(DataDir & "Passwords.xml") Then My.Computer.FileSystem.DeleteFile(DataDir & "Passwords.xml")
            Application.Restart()

        End If

    End Sub

    Private Sub HelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HelpToolStripMenuItem.Click

        MsgBox("Sorry! This feature is not working yet!")

    End Sub

    Private Sub SendErrorLogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendErrorLogToolStripMenuItem.Click

        Error_Mgr.SendErrLog()

    End Sub

    Private Sub OpenInEmailClientToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenInEmailClientToolStripMenuItem.Click

        Error_Mgr.SendErrLog()

    End Sub

    Private Sub OpenErrorLogWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenErrorLogWindowToolStripMenuItem.Click

    End Sub

    Private Sub ClearErrorLogToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearErrorLogToolStripMenuItem.Click

        Error_Mgr.DelErrLog()

    End Sub

    Private Sub SendFeedbackToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendFeedbackToolStripMenuItem.Click

        Dim Feedback_Form As New Feedback_Form("Password Protector", Me.ProductVersion, Me.Icon)

    End Sub

    Private Sub SettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SettingsToolStripMenuItem.Click

        Settings_Win.Show()

    End Sub

    Private Sub HideShowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HideShowToolStripMenuItem.Click

        HideShow()

    End Sub

    ''' <summary>
    ''' Hiding closes the add and edit windows and then locks, so hiding always locks while showing
    ''' never unlocks. The tray menu caption is set to the action its next click will take.
    ''' </summary>
    Public Sub HideShow()

        If Me.Visible Then
            Add_Win.Close()
            Edit_Win.Close()
            HideShowToolStripMenuItem1.Text = "Show"
            Me.Visible = False
            SetState(LockState.Locked)
        Else
            HideShowToolStripMenuItem1.Text = "Hide"
            Me.Visible = True
        End If

    End Sub

    Private Sub VersionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles VersionToolStripMenuItem.Click

        Version()

    End Sub

    Public Sub Version()

        MsgBox("Password Protector " & Me.ProductVersion & ", AlveRix 2012", MsgBoxStyle.Information)

    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click

        Application.Exit()

    End Sub

    Private Sub HideShowToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles HideShowToolStripMenuItem1.Click

        HideShow()

    End Sub

    Private Sub VersionToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles VersionToolStripMenuItem1.Click

        Version()

    End Sub

    Private Sub ExitToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem1.Click

        Application.Exit()

    End Sub

    Public Sub NotifyMsg(Text As String, Optional TimeOut As Integer = 5000)

        ' ShowBalloonTip rejects a negative timeout, so the sign is dropped: -3000 becomes 3000.
        TimeOut = Math.Abs(TimeOut)

        Main_NI.BalloonTipText = Text
        Main_NI.ShowBalloonTip(TimeOut)

    End Sub

    Private Sub Main_NI_DoubleClick(sender As Object, e As EventArgs) Handles Main_NI.DoubleClick

        HideShow()

    End Sub

    Private Sub UseKeyFile_CB_CheckedChanged(sender As Object, e As EventArgs) Handles UseKeyFile_CB.CheckedChanged

        ' The key-file path box and picker are usable only while the box is checked.
        KeyFileLoc_TB.Enabled = UseKeyFile_CB.Checked

        ChooseKeyFile_Btn.Enabled = UseKeyFile_CB.Checked

    End Sub

    Private Sub ChooseKeyFile_Btn_Click(sender As Object, e As EventArgs) Handles ChooseKeyFile_Btn.Click

        ' Locked needs an existing key file, so an open dialog is shown. The four password-setting
        ' states need a location for a new key file, so a save dialog is shown. Unlocked does
        ' nothing here.
        If (CurState = LockState.Locked) Then

            OpenFileDialog1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

            If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

                KeyFileLoc_TB.Text = OpenFileDialog1.FileName

            End If

            ' Clearing FileName keeps the next dialog from opening with the previous choice
            ' preselected.
            OpenFileDialog1.FileName = ""

        ElseIf (CurState = LockState.SetNewPass Or CurState = LockState.ConfirmNewPass Or CurState = LockState.ChangePass Or CurState = LockState.ConfirmChangePass) Then

            SaveFileDialog1.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

            If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then

                KeyFileLoc_TB.Text = SaveFileDialog1.FileName

            End If

            SaveFileDialog1.FileName = ""

        End If

    End Sub

End Class

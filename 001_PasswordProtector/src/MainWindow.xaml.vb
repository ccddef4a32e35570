' Runs the main window of a password store: it locks and unlocks the vault through Pass_Mgr, lists
' the stored items, and drives the add, edit, delete, copy and reveal actions. UnlockClick and
' SetState form a small state machine over LockState: UnlockClick reads the password box and
' key-file choice for the current state, and SetState rearranges the controls for the next state.
' Pass_Mgr reports back through events, so a new database leads to first-password setup, name
' lists refill the list view, and errors become message boxes. Hiding the window, the idle timer
' and the Lock button all lead to the Locked state. Storyboards slide the add/edit panel in and
' out, drop a cover over the list when locked, and show short notification banners.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports Error_Reporting
Imports CryptoEngine

Partial Public Class MainWindow : Inherits MahApps.Metro.Controls.MetroWindow

    ''' <summary>
    ''' Version string passed to the error logger, the feedback and error-log windows, and the
    ''' version box.
    ''' </summary>
    Public Const Ver As String = "2.1.0.0"
    ''' <summary>
    ''' Field initializers run in textual order, so this call sets DataDir and creates the folder
    ''' before Error_Mgr below builds its log path from DataDir.
    ''' </summary>
    Public HomeDir As String = GetHomeDir()
    ''' <summary>
    ''' DataDir is set only as a side effect of GetHomeDir. Password holds the first entry of a new
    ''' or changed password until the confirm step compares against it, and it is cleared
    ''' afterwards.
    ''' </summary>
    Private DataDir, Password As String
    ''' <summary>
    ''' Owns the password database and key. Its events (New_Database, AbortLoad,
    ''' GetNamesAsyncResult, OnError, ChangePassComplete) are handled below.
    ''' </summary>
    Public WithEvents Pass_Mgr As New Password_Manager
    WithEvents Main_NI As System.Windows.Forms.NotifyIcon
    WithEvents HideShow_NI_CMSI As System.Windows.Forms.ToolStripItem
    ''' <summary>
    ''' Relies on DataDir already being filled by the HomeDir initializer above; moving this field
    ''' above HomeDir would give a log path without the data folder.
    ''' </summary>
    Private Error_Mgr As New Error_Logger(DataDir & "Error Log.txt",
                                          "Password Protector",
                                          "PP",
                                          Ver)
    ''' <summary>
    ''' Idle auto-lock timer: started when the mouse leaves the window and stopped when it
    ''' re-enters.
    ''' </summary>
    WithEvents LockTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Starts as Locked, which matches the cover and tray text shown before any state change.
    ''' </summary>
    Private CurState As LockState = LockState.Locked
    Private ItemList As IList(Of PasswordItem)
    Private Close_Storyboard, Open_Storyboard, Unlock_Storyboard, Lock_Storyboard, _
        NotifyMessage_StoryBoard As Storyboard
    ''' <summary>
    ''' EditID carries the ID of the item being edited into EditItem; ClearAdd resets it to -1.
    ''' </summary>
    Private AddState As Boolean = True, EditID As Integer
    ''' <summary>
    ''' One-shot timer that clears the add/edit form after the panel's close animation has run.
    ''' </summary>
    WithEvents ClearTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Locked and Unlocked are the normal states. SetNewPass and ConfirmNewPass cover the first
    ''' password for a new database, and ChangePass and ConfirmChangePass cover replacing the
    ''' password while unlocked.
    ''' </summary>
    Public Enum LockState
        Locked = 0
        Unlocked = 1
        SetNewPass = 2
        ConfirmNewPass = 3
        ChangePass = 4
        ConfirmChangePass = 5
    End Enum

    ''' <summary>
    ''' Builds the application folder under the roaming application-data path, with a trailing
    ''' backslash, and as a side effect sets DataDir to its Data subfolder and creates that folder
    ''' (parents included) so later file paths can be concatenated directly.
    ''' </summary>
    Private Function GetHomeDir() As String
        GetHomeDir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\AlveRix\Password Protector\"
        DataDir = GetHomeDir & "Data\"
        My.Computer.FileSystem.CreateDirectory(DataDir)
    End Function

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' F2 opens the feedback window from anywhere in the window.
        If e.Key = Key.F2 Then SendFeedback_MI_Click(Nothing, Nothing)
        ' Ctrl+H toggles visibility; hiding also locks, see HideShow.
        If e.Key = Key.H And (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then HideShow()
    End Sub

    ''' <summary>
    ''' Controls and storyboards are created before the database is opened, because SetState, which
    ''' Pass_Mgr's event handlers call, touches Main_NI and the storyboards.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        InitialiseObjects()
        InitialiseAnimations()

        Try
            ' Any exception while opening the data file is logged and treated as fatal.
            Pass_Mgr.Initialise(DataDir & "Passwords.xml")
        Catch ex As Exception
            Error_Mgr.ErrorLog(ex)
            Error_Mgr.ErrorMsg("Failed to initialise Database!" & vbNewLine & "Password Protector will now exit.", True)
            Application.Current.Shutdown()
        End Try

        Password_TB.Focus()
    End Sub


    ''' <summary>
    ''' Builds the two timers and the tray icon with its menu. Handles for WithEvents fields are
    ''' attached when each field is assigned here.
    ''' </summary>
    Private Sub InitialiseObjects()

        LockTimer = New System.Windows.Forms.Timer
        ' 300000 ms is five minutes of the mouse being outside the window before the auto-lock
        ' fires.
        LockTimer.Interval = 300000
        ' Setting Enabled and then calling Stop leaves the timer stopped; MouseLeave and HideAdd
        ' start the timers later.
        LockTimer.Enabled = True
        LockTimer.Stop()

        ClearTimer = New System.Windows.Forms.Timer
        ' 1000 ms matches the one-second panel animation, so the fields are cleared only once the
        ' panel has slid away.
        ClearTimer.Interval = 1000
        ClearTimer.Enabled = True
        ClearTimer.Stop()

        Main_NI = New System.Windows.Forms.NotifyIcon
        Main_NI.Text = "Password Protector - Locked"
        ' Uses the icon embedded in the running executable for the tray.
        Main_NI.Icon = System.Drawing.Icon.ExtractAssociatedIcon(System.Windows.Forms.Application.ExecutablePath)
        Main_NI.Visible = True

        Main_NI.ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip
        ' Keeps a reference to the Hide item so HideShow can switch its text between Hide and
        ' Show.
        HideShow_NI_CMSI = Main_NI.ContextMenuStrip.Items.Add("Hide")
        ' A "-" text item is rendered as a separator by ContextMenuStrip.
        Main_NI.ContextMenuStrip.Items.Add("-")
        Main_NI.ContextMenuStrip.Items.Add("Version", Nothing, AddressOf Version)
        Main_NI.ContextMenuStrip.Items.Add("Exit", Nothing, AddressOf Quit)

        ' Double-clicking the tray icon toggles the window the same way Ctrl+H does.
        AddHandler Main_NI.DoubleClick, AddressOf HideShow

    End Sub

    Public Sub Quit()
        Application.Current.Shutdown()
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        ' Every way out closes this window, so the tray icon goes with it.
        Main_NI.Dispose()
    End Sub

    ''' <summary>
    ''' Raised when no database exists yet, so the user is asked to set the first password.
    ''' </summary>
    Private Sub Pass_Mgr_NewDatabase() Handles Pass_Mgr.New_Database
        SetState(LockState.SetNewPass)
    End Sub

    Private Sub Pass_Mgr_AbortLoad() Handles Pass_Mgr.AbortLoad
        MsgBox("Loading database aborted! Password Protector will now exit.", MsgBoxStyle.Critical)
        Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Copies the returned items into a fresh list and rebinds the list view, because a plain List
    ''' raises no change notifications.
    ''' </summary>
    Private Sub Pass_Mgr_GetNamesAsyncResult(Items() As PasswordItem) Handles Pass_Mgr.GetNamesAsyncResult
        ItemList = New List(Of PasswordItem)

        ' Rebinding clears the selection, so the buttons that need a selected item are disabled
        ' until SelectionChanged enables them again.
        Edit_Btn.IsEnabled = False
        Del_Btn.IsEnabled = False
        ShowPass_Btn.IsEnabled = False
        CopyClipboard_Btn.IsEnabled = False

        For Each Item As PasswordItem In Items
            ItemList.Add(Item)
        Next

        ' Setting ItemsSource to Nothing first forces the view to drop its old binding before the
        ' new list is attached.
        Passwords_LV.ItemsSource = Nothing
        Passwords_LV.ItemsSource = ItemList


    End Sub

    ''' <summary>
    ''' Maps each Pass_Mgr error code to a log entry, a message box, or both. Wrong-password and
    ''' key-file problems are only shown to the user, not logged.
    ''' </summary>
    Private Sub Pass_Mgr_OnError(ByVal Error_Code As Password_Manager.ErrorCode, ByVal Error_Data As ErrorData) Handles Pass_Mgr.OnError
        Select Case Error_Code
            Case Password_Manager.ErrorCode.SeeException
                Error_Mgr.ErrorLog(Error_Data)
                Error_Mgr.ErrorMsg(Error_Data.Exception.Message, True)
            Case Password_Manager.ErrorCode.CorruptData
                Error_Mgr.ErrorLog(Error_Data)
                MsgBox("THIS MESSAGE SHOULDN'T BE HERE", MsgBoxStyle.Critical)
            Case Password_Manager.ErrorCode.IncorrectKey
                MsgBox("Incorrect Password!", MsgBoxStyle.Exclamation)
            Case Password_Manager.ErrorCode.IncorrectKeyFile
                MsgBox("Incorrect Key File!", MsgBoxStyle.Exclamation)
            Case Password_Manager.ErrorCode.NoAccessKeyFile
                MsgBox("Can't access the Key File!", MsgBoxStyle.Exclamation)
            Case Password_Manager.ErrorCode.InvalidKeyFile
                MsgBox("Invalid Key File!", MsgBoxStyle.Exclamation)
        End Select
    End Sub

    ''' <summary>
    ''' Re-enables the window and, on success, returns to Unlocked; this is the only place a
    ''' completed password change reaches Unlocked.
    ''' </summary>
    Private Sub Pass_Mgr_ChangePassComplete(ByVal Success As Boolean) Handles Pass_Mgr.ChangePassComplete
        Me.IsEnabled = True
        If Success = True Then
            MsgBox("Successfully changed the password!", MsgBoxStyle.Information)
            SetState(LockState.Unlocked)
        Else
            MsgBox("Failed to change the password!" & vbNewLine & vbNewLine & "Password Protector will now restart.", MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' While the pointer is over the window the idle lock is paused.
    ''' </summary>
    Private Sub MainWindow_MouseEnter(sender As Object, e As EventArgs) _
                                   Handles MyBase.MouseEnter
        LockTimer.Stop()
    End Sub

    Private Sub MainWindow_MouseLeave(sender As Object, e As EventArgs) _
                                   Handles MyBase.MouseLeave
        LockTimer.Start()
    End Sub

    ''' <summary>
    ''' Locks and then stops, so the timer does not keep firing every five minutes while already
    ''' locked; the next MouseLeave restarts it.
    ''' </summary>
    Private Sub LockTimer_Tick(sender As Object, e As EventArgs) Handles LockTimer.Tick
        SetState(LockState.Locked)
        LockTimer.Stop()
    End Sub

    Private Sub Passwords_LV_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Passwords_LV.MouseDoubleClick
        ' Double-click copies the password and also opens the item's URL if it has one.
        CopyToClipboard(True)
    End Sub

    ''' <summary>
    ''' Every selection change also hides any revealed password, so a password shown for one item
    ''' never stays visible beside another.
    ''' </summary>
    Private Sub Passwords_LV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Passwords_LV.SelectionChanged
        If Passwords_LV.SelectedItems.Count <> 0 Then
            Edit_Btn.IsEnabled = True
            Del_Btn.IsEnabled = True
            ShowPass_Btn.IsEnabled = True
            CopyClipboard_Btn.IsEnabled = True
        Else
            Edit_Btn.IsEnabled = False
            Del_Btn.IsEnabled = False
            ShowPass_Btn.IsEnabled = False
            CopyClipboard_Btn.IsEnabled = False
        End If
        Pass_Lb.Content = ""
        ShowPass_Btn.Content = "Show Selected Password"
    End Sub

    ''' <summary>
    ''' Asks Pass_Mgr for the item list; the result arrives through the GetNamesAsyncResult handler
    ''' above.
    ''' </summary>
    Public Sub ReloadPassItems()
        Pass_Mgr.GetNameListAsync()
    End Sub

    ''' <summary>
    ''' Enter in the password box acts as the main button in every state.
    ''' </summary>
    Private Sub Password_TB_KeyDown(sender As Object, e As KeyEventArgs) Handles Password_TB.KeyDown
        If e.Key = Key.Enter Then
            UnlockClick()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the main button disabled while the box is empty. SetState also disables it, so after
    ''' each state change the user must type before continuing.
    ''' </summary>
    Private Sub Password_TB_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles Password_TB.PasswordChanged
        If Password_TB.Password = "" Then
            Unlock_Btn.IsEnabled = False
        Else
            Unlock_Btn.IsEnabled = True
        End If
    End Sub

    Private Sub Unlock_Btn_Click(sender As Object, e As EventArgs) _
                                  Handles Unlock_Btn.Click
        UnlockClick()
    End Sub

    ''' <summary>
    ''' Acts on the main button according to CurState. In the Locked state it tries the password,
    ''' alone or with a key file. In the Unlocked state the button locks. The set and change states
    ''' take the password in two steps, where the first entry is kept in Password and the second
    ''' must match it.
    ''' </summary>
    Private Sub UnlockClick()
        Select Case CurState
            Case LockState.Locked
                If UseKeyFile_CB.IsChecked = True Then 'Key File check
                    ' Returns before the inputs are cleared, so the typed password survives while
                    ' the user picks a key file.
                    If KeyFileLoc_TB.Text = "" Then
                        MsgBox("You need to select a key file!", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                    ' SetUpKey returns True only when the password (and key file) open the
                    ' database; failures are reported through OnError, and the state stays Locked.
                    If Pass_Mgr.SetUpKey(Password_TB.Password, KeyFileLoc_TB.Text) = True Then
                        SetState(LockState.Unlocked)
                    End If
                Else
                    If Pass_Mgr.SetUpKey(Password_TB.Password) = True Then
                        SetState(LockState.Unlocked)
                    End If
                End If
                ' The password and key-file path are wiped whether or not the unlock succeeded.
                Password_TB.Password = ""
                KeyFileLoc_TB.Text = ""
            Case LockState.Unlocked
                SetState(LockState.Locked)
                Pass_Mgr.DisposeKey()
            Case LockState.SetNewPass
                ' First entry: the password is stored, the box is cleared, and the next press is
                ' treated as confirmation.
                Password = Password_TB.Password
                Password_TB.Password = ""
                SetState(LockState.ConfirmNewPass)
            Case LockState.ConfirmNewPass
                If Password_TB.Password = Password Then
                    If UseKeyFile_CB.IsChecked = True Then
                        ' With no key-file location chosen, this returns early without clearing
                        ' Password or the box, so the user can choose a location and press again.
                        If KeyFileLoc_TB.Text <> "" Then
                            If Pass_Mgr.SetNewPass(Password, KeyFileLoc_TB.Text) = True Then
                                NotifyMsg("New Password successfully set!")
                                SetState(LockState.Unlocked)
                            Else
                                MsgBox("Set new password failed!", MsgBoxStyle.Exclamation)
                                ' A failed set returns to the first step, and Password is cleared
                                ' below, so both entries must be typed again.
                                SetState(LockState.SetNewPass)
                            End If
                        Else
                            MsgBox("You need to select a suitable location for the key file!", MsgBoxStyle.Exclamation)
                            Exit Sub
                        End If
                    Else
                        If Pass_Mgr.SetNewPass(Password) = True Then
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
                ' Reached after a match or a mismatch; the held password never outlives the
                ' confirm step.
                Password = ""
                Password_TB.Password = ""
            Case LockState.ChangePass
                ' Same two-step entry as SetNewPass, but leads to ChangePass on the database
                ' instead.
                Password = Password_TB.Password
                Password_TB.Password = ""
                SetState(LockState.ConfirmChangePass)
            Case LockState.ConfirmChangePass
                If Password_TB.Password = Password Then

                    If UseKeyFile_CB.IsChecked = True Then
                        If KeyFileLoc_TB.Text = "" Then
                            MsgBox("You need to select a suitable location for the key file!", _
                                       MsgBoxStyle.Exclamation)
                            Exit Sub
                        End If
                        ' A successful change is left to the ChangePassComplete handler, which
                        ' moves the window to Unlocked.
                        If Pass_Mgr.ChangePass(Password, KeyFileLoc_TB.Text) Then
                        Else
                            MsgBox("Failed to set new password!", MsgBoxStyle.Exclamation)
                            ' A change that fails at this point ends the application instead of
                            ' returning to a state.
                            Application.Current.Shutdown()
                        End If
                    Else
                        If Pass_Mgr.ChangePass(Password) = True Then
                        Else
                            MsgBox("Failed to set new password!", MsgBoxStyle.Exclamation)
                            Application.Current.Shutdown()
                        End If
                    End If
                Else
                    MsgBox("Passwords do not match!", MsgBoxStyle.Exclamation)
                    ' On mismatch the user restarts at the first entry of the change.
                    SetState(LockState.ChangePass)
                End If
                Password = ""
                Password_TB.Password = ""
        End Select

    End Sub

    ''' <summary>
    ''' Resets the shared controls first (main button, menu items, tray text, main panel width) and
    ''' then applies the settings of the new state. Any state that needs the button or menu items
    ''' enabled must turn them on again in its case.
    ''' </summary>
    Friend Sub SetState(ByVal NewState As LockState)
        CurState = NewState
        Unlock_Btn.IsEnabled = False
        ChgPass_MI.IsEnabled = False
        Settings_MI.IsEnabled = False
        RecoverPass_MI.IsEnabled = False
        Main_NI.Text = "Password Protector - Locked"
        ActivateMain()

        Select Case NewState
            ' Locking covers the list, unbinds its items, drops the key and turns the recovery
            ' menu into "Recover Password".
            Case LockState.Locked
                Unlock_Btn.Content = "Unlock"
                Password_TB.IsEnabled = True
                ChgPass_MI.IsEnabled = False
                Lock_Storyboard.Begin(Me)
                Passwords_LV.ItemsSource = Nothing
                Pass_Lb.Content = ""
                UseKeyFile_CB.IsEnabled = True
                ' The key is released every time the window locks, whatever led to the lock.
                Pass_Mgr.DisposeKey()
                ChooseKeyFile_Btn.Content = "Select Key File"
                RecoverPass_MI.Header = "Recover Password"
                RecoverPass_MI.IsEnabled = True
            ' Unlocking clears all password inputs, disables the key-file controls, uncovers the
            ' list and loads the item names.
            Case LockState.Unlocked
                Unlock_Btn.Content = "Lock"
                Password_TB.IsEnabled = False
                Password_TB.Password = ""
                Password = ""
                UseKeyFile_CB.IsEnabled = False
                KeyFileLoc_TB.IsEnabled = False
                KeyFileLoc_TB.Text = ""
                ChooseKeyFile_Btn.IsEnabled = False
                Unlock_Storyboard.Begin(Me)
                ' Enabled here explicitly because in this state the button means Lock and needs no
                ' typed password.
                Unlock_Btn.IsEnabled = True
                UseKeyFile_CB.IsEnabled = False
                UseKeyFile_CB.IsChecked = False
                ChgPass_MI.IsEnabled = True
                ChooseKeyFile_Btn.Content = "Select Key File"
                ReloadPassItems()
                RecoverPass_MI.Header = "Set Password Recovery"
                RecoverPass_MI.IsEnabled = True
                Settings_MI.IsEnabled = True
                Main_NI.Text = "Password Protector - Unlocked"
            Case LockState.SetNewPass
                Unlock_Btn.Content = " Set New" & vbNewLine & "Password"
                ChooseKeyFile_Btn.Content = "Save new Key File"
            Case LockState.ConfirmNewPass
                Unlock_Btn.Content = " Confirm" & vbNewLine & "Password"
            ' Covers and unbinds the list like Locked but keeps the key loaded, and opens the
            ' key-file option for saving a new file.
            Case LockState.ChangePass
                Unlock_Btn.Content = " Set New" & vbNewLine & "Password"
                Password_TB.IsEnabled = True
                Lock_Storyboard.Begin(Me)
                Passwords_LV.ItemsSource = Nothing
                Pass_Lb.Content = ""
                UseKeyFile_CB.IsEnabled = True
                ChooseKeyFile_Btn.Content = "Save new Key File"
            Case LockState.ConfirmChangePass
                Unlock_Btn.Content = " Confirm" & vbNewLine & "Password"
        End Select
    End Sub

    Private Sub Add_Btn_Click(sender As Object, e As RoutedEventArgs) Handles Add_Btn.Click
        ShowAddForm()
    End Sub

    Private Sub Edit_Btn_Click(sender As Object, e As RoutedEventArgs) _
                               Handles Edit_Btn.Click

        ' Only the first selected item is edited when several are selected.
        If Passwords_LV.SelectedItems.Count > 0 Then
            ShowEditForm(Pass_Mgr.GetPassword(Passwords_LV.SelectedItems(0).ID))
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation (with "s" added for several items), deletes each selected item, saves
    ''' once, and reloads. With nothing selected it just disables the item buttons.
    ''' </summary>
    Private Sub Del_Btn_Click(sender As Object, e As RoutedEventArgs) Handles Del_Btn.Click
        If Passwords_LV.SelectedItems.Count <> 0 Then
            Dim PluralSuffix As String = ""
            If Passwords_LV.SelectedItems.Count > 1 Then PluralSuffix = "s"
            If MsgBox("Are you sure you what to delete the selected item" & PluralSuffix & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The loop walks the list view's selection while Pass_Mgr deletes from its own
                ' store; the bound list is replaced only after the loop, by ReloadPassItems.
                For Each Item As PasswordItem In Passwords_LV.SelectedItems
                    Pass_Mgr.DeletePassword(Item.ID, False)
                Next
                Pass_Mgr.SaveDB()
                ReloadPassItems()
            End If

        Else
            Edit_Btn.IsEnabled = False
            Del_Btn.IsEnabled = False
            ShowPass_Btn.IsEnabled = False
            CopyClipboard_Btn.IsEnabled = False
        End If
        Pass_Lb.Content = ""
        ShowPass_Btn.Content = "Show Selected Password"
    End Sub

    ''' <summary>
    ''' The label doubles as the toggle flag: a non-empty label means a password is showing, so the
    ''' click hides it; otherwise the first selected item's password is fetched and shown.
    ''' </summary>
    Private Sub ShowPass_Btn_Click(sender As Object, e As RoutedEventArgs) Handles ShowPass_Btn.Click
        Dim SelectedItem As PasswordItem

        If Not (Pass_Lb.Content = "") Then
            Pass_Lb.Content = ""
            ShowPass_Btn.Content = "Show Selected Password"
        Else
            If Passwords_LV.SelectedItems.Count <> 0 Then
                SelectedItem = Passwords_LV.SelectedItems(0)
                Pass_Lb.Content = Pass_Mgr.GetPassword(SelectedItem.ID).Password.ToString
                ShowPass_Btn.Content = "Hide Selected Password"
            Else
                Edit_Btn.IsEnabled = False
                Del_Btn.IsEnabled = False
                ShowPass_Btn.IsEnabled = False
                CopyClipboard_Btn.IsEnabled = False
            End If
        End If
    End Sub

    Private Sub CopyClipboard_Btn_Click(sender As Object, e As RoutedEventArgs) Handles CopyClipboard_Btn.Click
        CopyToClipboard()
    End Sub

    ''' <summary>
    ''' Copies the first selected item's password to the clipboard. When LaunchURL is True
    ''' (double-click), it first opens the item's URL if one is set. The revealed password label is
    ''' reset in every case.
    ''' </summary>
    Private Sub CopyToClipboard(Optional ByVal LaunchURL As Boolean = False)
        Dim SelectedItem As PasswordItem
        Dim ReturnedItem As PasswordItem

        If Passwords_LV.SelectedItems.Count <> 0 Then
            SelectedItem = Passwords_LV.SelectedItems(0)
            ReturnedItem = Pass_Mgr.GetPassword(SelectedItem.ID)
            If LaunchURL = True Then
                If ReturnedItem.URL <> "" Then
                    Pass_Mgr.LaunchURL(ReturnedItem.URL)
                End If
            End If
            ' SetText throws on an empty string, so an empty password is not copied.
            If ReturnedItem.Password.Length <> 0 Then
                My.Computer.Clipboard.SetText(ReturnedItem.Password.ToString)
                NotifyMsg("Password copied to clipboard!")
            End If
        Else
            Edit_Btn.IsEnabled = False
            Del_Btn.IsEnabled = False
            ShowPass_Btn.IsEnabled = False
            CopyClipboard_Btn.IsEnabled = False
        End If
        Pass_Lb.Content = ""
        ShowPass_Btn.Content = "Show Selected Password"
    End Sub

    ''' <summary>
    ''' The key-file path box and chooser are enabled only while the checkbox is ticked.
    ''' </summary>
    Private Sub UseKeyFile_CB_Click(sender As Object, e As RoutedEventArgs) _
                                     Handles UseKeyFile_CB.Click
        If UseKeyFile_CB.IsChecked = True Then
            KeyFileLoc_TB.IsEnabled = True
            ChooseKeyFile_Btn.IsEnabled = True
        Else
            KeyFileLoc_TB.IsEnabled = False
            ChooseKeyFile_Btn.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' When locked, an existing key file is opened. In the set and change states a save location
    ''' for a new key file is chosen. In the Unlocked state the click does nothing.
    ''' </summary>
    Private Sub ChooseKeyFile_Btn_Click(sender As Object, e As EventArgs) Handles ChooseKeyFile_Btn.Click
        If CurState = LockState.Locked Then
            Dim Open_Dialog As New OpenFileDialog
            Open_Dialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            Open_Dialog.Filter = "Key Files|*.keyfile"
            If Open_Dialog.ShowDialog() = True Then KeyFileLoc_TB.Text = Open_Dialog.FileName
            Open_Dialog.FileName = ""
        ElseIf CurState = LockState.SetNewPass Or CurState = LockState.ConfirmNewPass _
        Or CurState = LockState.ChangePass Or CurState = LockState.ConfirmChangePass Then
            Dim Save_Dialog As New SaveFileDialog
            Save_Dialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            Save_Dialog.Filter = "Key Files|*.keyfile"
            If Save_Dialog.ShowDialog() = True Then KeyFileLoc_TB.Text = Save_Dialog.FileName
            Save_Dialog.FileName = ""
        End If

    End Sub

    Private Sub Options_Btn_Click(sender As Object, e As EventArgs) Handles Options_Btn.Click
        ' The options button opens its own context menu on a normal click.
        Options_Btn.ContextMenu.IsOpen = True
    End Sub

    Private Sub ChgPass_MI_Click(sender As Object, e As EventArgs) Handles ChgPass_MI.Click
        SetState(LockState.ChangePass)
    End Sub

    ''' <summary>
    ''' The same menu item recovers a forgotten password when locked and sets up recovery when
    ''' unlocked, matching the header SetState gives it.
    ''' </summary>
    Private Sub RecoverPass_MI_Click(sender As Object, e As EventArgs) _
            Handles RecoverPass_MI.Click
        If CurState = LockState.Locked Then
            Dim NewWin As New RecoverPass_Win
            ' The recovery window can move the main window to another state directly through this
            ' handler.
            AddHandler NewWin.SetState, AddressOf SetState
            AddHandler NewWin.RecoverPass, AddressOf HandleRecoverPass
            NewWin.Owner = Me
            NewWin.ShowDialog()
        ElseIf CurState = LockState.Unlocked Then
            Dim NewWin As New SetRecoverPass_Win
            AddHandler NewWin.SetRecoveryPass, AddressOf HandleSetRecoverPass
            NewWin.Owner = Me
            NewWin.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Runs recovery with the code and key file and hands the result back to the recovery window
    ''' through its callback. CUInt throws an OverflowException for a negative code.
    ''' </summary>
    Private Sub HandleRecoverPass(Code As Integer, KeyFileLoc As String, ResultFunc As Func(Of Boolean, Boolean))
        ResultFunc(Pass_Mgr.RecoverPass(CUInt(Code), KeyFileLoc))
    End Sub

    ''' <summary>
    ''' Creates recovery data at the given key-file location and passes the integer result back to
    ''' the window's callback.
    ''' </summary>
    Private Sub HandleSetRecoverPass(KeyFileLoc As String, ResultFunc As Func(Of Integer, Boolean))
        ResultFunc(Pass_Mgr.SetRecoverPass(KeyFileLoc))
    End Sub

    ''' <summary>
    ''' After a warning, deletes the data file and restarts, so the new instance finds no stored
    ''' database.
    ''' </summary>
    Private Sub Reset_MI_Click(sender As Object, e As EventArgs) Handles Reset_MI.Click
        If MsgBox("WARNING: This will delete all stored data, and you will have to set a new " & _
                      "password. The operation cannot be reversed." & vbNewLine & vbNewLine & _
                      "Continue?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            If System.IO.File.Exists(DataDir & "Passwords.xml") Then
                My.Computer.FileSystem.DeleteFile(DataDir & "Passwords.xml")
            End If
            ' The restart is requested before the current application shuts down.
            System.Windows.Forms.Application.Restart()
            Application.Current.Shutdown()
        End If
    End Sub

    Private Sub SendFeedback_MI_Click(sender As Object, e As EventArgs) Handles SendFeedback_MI.Click
        Dim NewWin As New Feedback_Win
        NewWin.SetVersion(Ver)
        ' Child windows open links through Pass_Mgr instead of doing it themselves.
        AddHandler NewWin.LaunchURL, AddressOf Pass_Mgr.LaunchURL
        NewWin.Owner = Me
        NewWin.ShowDialog()
    End Sub

    Private Sub SendErrLog_MI_Click(sender As Object, e As EventArgs) Handles SendErrLog_MI.Click
        Dim NewWin As New Error_Win
        ' Fills the error window with the version and the current log contents.
        NewWin.SetText(Ver, Error_Mgr.GetErrLog())
        AddHandler NewWin.LaunchURL, AddressOf Pass_Mgr.LaunchURL
        NewWin.Owner = Me
        NewWin.ShowDialog()
    End Sub

    Private Sub ClearErrLog_MI_Click(sender As Object, e As EventArgs) Handles ClearErrLog_MI.Click
        Error_Mgr.DelErrLog()
    End Sub

    Private Sub PPWebsite_MI_Click(sender As Object, e As EventArgs) Handles PPWebsite_MI.Click
        Pass_Mgr.LaunchURL("http:\\passwordprotector.example")
    End Sub

    Private Sub Settings_MI_Click(sender As Object, e As EventArgs) Handles Settings_MI.Click
        Dim NewWin As New Settings_Win
        NewWin.ShowDialog()
    End Sub

    Private Sub ShowHide_MI_Click(sender As Object, e As EventArgs) Handles ShowHide_MI.Click
        HideShow()

    End Sub

    ''' <summary>
    ''' Toggles the window and keeps the window menu and tray menu labels in step. Hiding always
    ''' locks, so a hidden window never holds an open vault.
    ''' </summary>
    Public Sub HideShow()
        If Me.IsVisible Then
            ShowHide_MI.Header = "Show"
            HideShow_NI_CMSI.Text = "Show"
            Me.Visibility = Windows.Visibility.Hidden
            SetState(LockState.Locked)
        Else
            ShowHide_MI.Header = "Hide"
            HideShow_NI_CMSI.Text = "Hide"
            Me.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub Version_MI_Click(sender As Object, e As EventArgs) Handles Version_MI.Click
        Version()
    End Sub

    Public Sub Version()
        MsgBox("Password Protector " & Ver & ", AlveRix 2013", MsgBoxStyle.Information)
    End Sub

    Private Sub Exit_MI_Click(sender As Object, e As EventArgs) Handles Exit_MI.Click
        Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Builds the storyboards. The open storyboard shrinks MainGrid from 500 to 0 while AddEditGrid
    ''' grows from 0 to 500, and the close storyboard reverses this. Each slide takes one second
    ''' with cubic easing. The storyboards find their targets by element name, so the names must
    ''' stay set in XAML.
    ''' </summary>
    Private Sub InitialiseAnimations()

        Dim openGrid_first_animation As New DoubleAnimation()
        Dim openGrid_second_animation As New DoubleAnimation()
        openGrid_first_animation.EasingFunction = New CubicEase()
        openGrid_second_animation.EasingFunction = New CubicEase()
        openGrid_first_animation.From = 500
        openGrid_first_animation.To = 0
        openGrid_second_animation.From = 0
        openGrid_second_animation.To = 500
        Dim animationDuration As Duration = New Duration(TimeSpan.FromSeconds(1))
        openGrid_first_animation.Duration = animationDuration
        openGrid_second_animation.Duration = animationDuration

        'Put both animations in the open storyboard and target the right elements
        Open_Storyboard = New Storyboard()
        Open_Storyboard.Children.Add(openGrid_first_animation)
        Open_Storyboard.Children.Add(openGrid_second_animation)
        Storyboard.SetTargetName(openGrid_first_animation, MainGrid.Name)
        Storyboard.SetTargetName(openGrid_second_animation, AddEditGrid.Name)
        Storyboard.SetTargetProperty(openGrid_first_animation, New PropertyPath(FrameworkElement.WidthProperty))
        Storyboard.SetTargetProperty(openGrid_second_animation, New PropertyPath(FrameworkElement.WidthProperty))

        Dim closeGrid_first_animation As New DoubleAnimation()
        Dim closeGrid_second_animation As New DoubleAnimation()
        closeGrid_first_animation.EasingFunction = New CubicEase()
        closeGrid_second_animation.EasingFunction = New CubicEase()
        closeGrid_first_animation.From = 0
        closeGrid_first_animation.To = 500
        closeGrid_second_animation.From = 500
        closeGrid_second_animation.To = 0
        closeGrid_first_animation.Duration = animationDuration
        closeGrid_second_animation.Duration = animationDuration

        'Put both animations in the close storyboard and target the right elements
        Close_Storyboard = New Storyboard()
        Close_Storyboard.Children.Add(closeGrid_first_animation)
        Close_Storyboard.Children.Add(closeGrid_second_animation)
        Storyboard.SetTargetName(closeGrid_first_animation, MainGrid.Name)
        Storyboard.SetTargetName(closeGrid_second_animation, AddEditGrid.Name)
        Storyboard.SetTargetProperty(closeGrid_first_animation, New PropertyPath(FrameworkElement.WidthProperty))
        Storyboard.SetTargetProperty(closeGrid_second_animation, New PropertyPath(FrameworkElement.WidthProperty))

        'Configure Notification Grid Animation
        Dim OpenNotifyGrid_first_animation As New DoubleAnimation
        Dim CloseNotifyGrid_second_animation As New DoubleAnimation

        OpenNotifyGrid_first_animation.EasingFunction = New CubicEase
        CloseNotifyGrid_second_animation.EasingFunction = New CubicEase

        OpenNotifyGrid_first_animation.From = 0
        OpenNotifyGrid_first_animation.To = 40
        CloseNotifyGrid_second_animation.From = 40
        CloseNotifyGrid_second_animation.To = 0
        OpenNotifyGrid_first_animation.Duration = animationDuration
        CloseNotifyGrid_second_animation.Duration = animationDuration

        ' BeginTime delays the closing animation inside the same storyboard; without it both
        ' animations would start together and fight over Height.
        CloseNotifyGrid_second_animation.BeginTime = TimeSpan.FromSeconds(5.0)

        NotifyMessage_StoryBoard = New Storyboard()
        NotifyMessage_StoryBoard.Children.Add(OpenNotifyGrid_first_animation)
        NotifyMessage_StoryBoard.Children.Add(CloseNotifyGrid_second_animation)
        Storyboard.SetTargetName(OpenNotifyGrid_first_animation, NotifyMessageGrid.Name)
        Storyboard.SetTargetName(CloseNotifyGrid_second_animation, NotifyMessageGrid.Name)
        Storyboard.SetTargetProperty(OpenNotifyGrid_first_animation, New PropertyPath(FrameworkElement.HeightProperty))
        Storyboard.SetTargetProperty(CloseNotifyGrid_second_animation, New PropertyPath(FrameworkElement.HeightProperty))


        InitialiseCoverAnimation()

    End Sub

    ''' <summary>
    ''' Sets up the cover over the item list: Unlock_Storyboard lowers CoverGrid's height from 500
    ''' to 0 to reveal the list, and Lock_Storyboard raises it back to 500.
    ''' </summary>
    Private Sub InitialiseCoverAnimation()
        Dim OpenGrid_first_animation As New DoubleAnimation
        Dim CloseGrid_second_animation As New DoubleAnimation

        OpenGrid_first_animation.EasingFunction = New CubicEase
        CloseGrid_second_animation.EasingFunction = New CubicEase

        OpenGrid_first_animation.From = 500
        OpenGrid_first_animation.To = 0
        CloseGrid_second_animation.From = 0
        CloseGrid_second_animation.To = 500

        Dim animationDuration As Duration = New Duration(TimeSpan.FromSeconds(1))

        OpenGrid_first_animation.Duration = animationDuration
        CloseGrid_second_animation.Duration = animationDuration

        Unlock_Storyboard = New Storyboard
        Unlock_Storyboard.Children.Add(OpenGrid_first_animation)
        Lock_Storyboard = New Storyboard
        Lock_Storyboard.Children.Add(CloseGrid_second_animation)

        Storyboard.SetTargetName(OpenGrid_first_animation, CoverGrid.Name)
        Storyboard.SetTargetName(CloseGrid_second_animation, CoverGrid.Name)
        Storyboard.SetTargetProperty(OpenGrid_first_animation, New PropertyPath(FrameworkElement.HeightProperty))
        Storyboard.SetTargetProperty(CloseGrid_second_animation, New PropertyPath(FrameworkElement.HeightProperty))

    End Sub

    Private Sub ShowAdd()
        Open_Storyboard.Begin(Me)
    End Sub

    ''' <summary>
    ''' The form fields are cleared by ClearTimer about one second later, after the slide-out, so
    ''' their contents do not visibly vanish mid-animation.
    ''' </summary>
    Private Sub HideAdd()
        Close_Storyboard.Begin(Me)
        ClearTimer.Start()
    End Sub

    ''' <summary>
    ''' Sets the panel widths directly, without animation, so every state change starts with the
    ''' list panel showing.
    ''' </summary>
    Private Sub ActivateMain()
        MainGrid.Width = 500
        AddEditGrid.Width = 0
    End Sub

    ''' <summary>
    ''' Stopped before clearing so the form is cleared only once for each HideAdd.
    ''' </summary>
    Private Sub ClearTimer_Tick(sender As Object, e As EventArgs) Handles ClearTimer.Tick
        ClearTimer.Stop()
        ClearAdd()
    End Sub

    ''' <summary>
    ''' Switches the shared panel to add mode, where the Add button is visible and AddState is True,
    ''' and slides it in.
    ''' </summary>
    Private Sub ShowAddForm()
        Add_Title_Lb.Content = "add"
        AddPassItem_Btn.Visibility = Windows.Visibility.Visible
        AddState = True
        ShowAdd()
    End Sub

    Private Sub Add_Back_Btn_Click(sender As Object, e As EventArgs) Handles Add_Back_Btn.Click
        HideAdd()
    End Sub

    ''' <summary>
    ''' Resets every form field and EditID. ItemPass_TB is emptied before ShowPass_CB is unticked,
    ''' so the plain-text box's change handler only copies an empty value back.
    ''' </summary>
    Private Sub ClearAdd()
        Name_TB.Text = ""
        Username_TB.Text = ""
        ItemPass_TB.Password = ""
        ClearItemPass_TB.Text = ""
        URL_TB.Text = ""
        Notes_RTB.Document = New System.Windows.Documents.FlowDocument
        EditID = -1
        ShowPass_CB.IsChecked = False
    End Sub

    ''' <summary>
    ''' Shows the password as plain text by copying it into a normal TextBox laid over the hidden
    ''' PasswordBox. Unticking clears the copy and shows the PasswordBox again.
    ''' </summary>
    Private Sub ShowPass_CB_Click(sender As Object, e As EventArgs) Handles ShowPass_CB.Click
        If ShowPass_CB.IsChecked = True Then
            ClearItemPass_TB.Text = ItemPass_TB.Password
            ItemPass_TB.Visibility = Windows.Visibility.Hidden
        Else
            ' IsChecked is already False here, so clearing the plain box does not wipe the real
            ' password through the TextChanged handler below.
            ClearItemPass_TB.Text = ""
            ItemPass_TB.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub ClearItemPass_TB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles ClearItemPass_TB.TextChanged
        ' Copies plain-text edits back into the PasswordBox only while the plain view is showing,
        ' so that box is the one read when saving.
        If ShowPass_CB.IsChecked = True Then
            ItemPass_TB.Password = ClearItemPass_TB.Text
        End If
    End Sub

    ''' <summary>
    ''' Launch is enabled only when a URL is present, and any URL edit enables the Save button.
    ''' </summary>
    Private Sub URL_TB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles URL_TB.TextChanged
        ItemChanged()
        If URL_TB.Text = "" Then
            Launch_Btn.IsEnabled = False
        Else
            Launch_Btn.IsEnabled = True
        End If
    End Sub

    Private Sub Launch_Btn_Click(sender As Object, e As EventArgs) Handles Launch_Btn.Click
        Pass_Mgr.LaunchURL(URL_TB.Text)
    End Sub

    Private Sub AddPassItem_Btn_Click(sender As Object, e As EventArgs) Handles AddPassItem_Btn.Click
        AddItem()
    End Sub

    ''' <summary>
    ''' Builds a new item from the form and, if Pass_Mgr accepts it, shows a banner, reloads the
    ''' list and closes the panel. On refusal the form stays open with its contents.
    ''' </summary>
    Private Sub AddItem()
        Dim AddingItem As New PasswordItem
        With AddingItem
            .Name = Name_TB.Text
            .Username = Username_TB.Text
            .Password.Append(ItemPass_TB.Password)
            .IsPasswordSet = True
            .URL = URL_TB.Text
            ' Reads the whole rich-text document as plain text; paragraph breaks come through as
            ' line breaks.
            Dim txtRange As New System.Windows.Documents.TextRange(Notes_RTB.Document.ContentStart, Notes_RTB.Document.ContentEnd)
            .Notes = txtRange.Text
        End With
        If Pass_Mgr.AddPassword(AddingItem) = True Then
            NotifyMsg("'" & AddingItem.Name & "' item added")
            ReloadPassItems()
            HideAdd()
        End If
    End Sub

    Private Sub Name_TB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Name_TB.TextChanged
        ItemChanged()
    End Sub

    Private Sub Username_TB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Username_TB.TextChanged
        ItemChanged()
    End Sub

    Private Sub ItemPass_TB_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles ItemPass_TB.PasswordChanged
        ItemChanged()
    End Sub

    Private Sub Notes_RTB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Notes_RTB.TextChanged
        ItemChanged()
    End Sub

    ''' <summary>
    ''' Enables Save after any form edit. The null check covers change events raised while the
    ''' window is still being built from XAML, before the button exists.
    ''' </summary>
    Public Sub ItemChanged()
        If Not IsNothing(EditPassItem_Btn) Then EditPassItem_Btn.IsEnabled = True
    End Sub

    Private Sub EditPassItem_Btn_Click(sender As Object, e As EventArgs) Handles EditPassItem_Btn.Click
        EditItem()
    End Sub

    ''' <summary>
    ''' Fills the shared panel with the item's fields in edit mode. Filling the fields raises
    ''' ItemChanged, so the Save button is disabled only after they are set, and Save becomes active
    ''' only after a real user edit.
    ''' </summary>
    Private Sub ShowEditForm(ByVal Item As PasswordItem)
        Add_Title_Lb.Content = "edit"
        AddPassItem_Btn.Visibility = Windows.Visibility.Hidden
        AddState = False
        EditID = Item.ID
        Name_TB.Text = Item.Name
        Username_TB.Text = Item.Username
        ItemPass_TB.Password = Item.Password.ToString
        URL_TB.Text = Item.URL
        Dim loadFlowDoc As New FlowDocument
        Dim loadPara As New Paragraph
        ' The notes are loaded as a single paragraph holding the stored text.
        loadPara.Inlines.Add(Item.Notes)
        loadFlowDoc.Blocks.Add(loadPara)
        Notes_RTB.Document = loadFlowDoc
        EditPassItem_Btn.IsEnabled = False
        ShowAdd()

    End Sub

    ''' <summary>
    ''' Builds a replacement item that carries the stored EditID and saves it through Pass_Mgr. On
    ''' success it shows a banner, reloads and closes the panel, following the same flow as AddItem.
    ''' </summary>
    Private Sub EditItem()
        Dim EditedItem As New PasswordItem
        With EditedItem
            .ID = EditID
            .Name = Name_TB.Text
            .Username = Username_TB.Text
            .Password.Append(ItemPass_TB.Password)
            .IsPasswordSet = True
            .URL = URL_TB.Text
            Dim txtRange As New System.Windows.Documents.TextRange(Notes_RTB.Document.ContentStart, Notes_RTB.Document.ContentEnd)
            .Notes = txtRange.Text
        End With
        If Pass_Mgr.EditPassword(EditedItem) = True Then
            NotifyMsg("'" & EditedItem.Name & "' item saved")
            ReloadPassItems()
            HideAdd()
        End If
    End Sub

    ''' <summary>
    ''' Shows the message in the banner and plays the open-wait-close storyboard; a new call
    ''' restarts the storyboard from the beginning.
    ''' </summary>
    Public Sub NotifyMsg(Message As String, Optional ByVal Timeout As Integer = 5000)
        Notify_Lb.Content = Message
        NotifyMessage_StoryBoard.Begin(Me)
    End Sub

    Private Sub HideShow_NI_CMSI_Click(sender As Object, e As EventArgs) Handles HideShow_NI_CMSI.Click
        HideShow()
    End Sub
End Class

' Collects a five-digit recovery code and a key file path, then runs the recovery on a
' BackgroundWorker so the window stays responsive. The worker raises RecoverPass with a callback,
' and handlers report success through RecoverPassResult into UnlockResult. When the work ends, the
' completion handler re-enables the inputs and shows the outcome. On success it raises
' SetState(ChangePass) and closes the window.
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Shell
Imports Microsoft.Win32

Public Class RecoverPass_Win

    Public Event RecoverPass(ByVal Code As Integer, ByVal KeyFileLoc As String, ByVal ResultFunc As Func(Of Boolean, Boolean))
    Public Event SetState(ByVal State As MainWindow.LockState)

    Private Sub RecoverPass_Win_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The window needs an Owner set before it is shown, because its icon is copied from there.
        Me.Icon = Me.Owner.Icon
    End Sub

#Region "Buttons and Controls"

    Private Sub ChooseKeyFile_Btn_Click(sender As Object, e As RoutedEventArgs) Handles ChooseKeyFile_Btn.Click
        Dim Open_Dialog As New OpenFileDialog
        Open_Dialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        Open_Dialog.Filter = "Key Files|*.keyfile"
        ' ShowDialog returns a nullable Boolean, so only an actual file choice updates the path;
        ' cancelling leaves the earlier text.
        If Open_Dialog.ShowDialog Then
            KeyFileLoc_TB.Text = Open_Dialog.FileName
        End If
        Open_Dialog.FileName = ""
    End Sub

    ''' <summary>
    ''' Both text boxes feed the same enable check.
    ''' </summary>
    Public Sub KeyFile_TB_TextChanged()
        Update_Unlock_Btn()
    End Sub

    Private Sub RecoveryCode_TB_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles RecoveryCode_TB.TextChanged
        Update_Unlock_Btn()
    End Sub

    Private Sub Update_Unlock_Btn()
        ' Whitespace counts as text here, so a blank-looking field still enables the button.
        If KeyFileLoc_TB.Text = "" Or RecoveryCode_TB.Text = "" Then
            Unlock_Btn.IsEnabled = False
        Else
            Unlock_Btn.IsEnabled = True
        End If
    End Sub

#End Region

#Region "Unlocking"

    Private WithEvents Unlock_BW As New BackgroundWorker
    Private Sub Unlock_Btn_Click(sender As Object, e As RoutedEventArgs) Handles Unlock_Btn.Click
        ' Clicks are ignored while a recovery is still running.
        If Unlock_BW.IsBusy = False Then
            Dim Code As UInteger
            Try
                ' CUInt throws on negative or non-numeric text, and codes above 99999 are pushed
                ' into the same Catch, so only 0 to 99999 gets through; for example, "123456" is
                ' rejected.
                Code = CUInt(RecoveryCode_TB.Text)
                If Code > 99999 Then Throw New ApplicationException
            Catch ex As Exception
                MsgBox("Invalid Recovery Code!", vbOKOnly + vbExclamation)
                Exit Sub
            End Try
            ' RunWorkerAsync takes a single argument, so the code and the path travel together in
            ' a two-element array.
            Dim Args(1) As Object
            Args(0) = Code : Args(1) = KeyFileLoc_TB.Text
            Unlock_BW.RunWorkerAsync(Args)
            ' These stay disabled until RunWorkerCompleted turns them back on.
            ProgressRing.IsActive = True
            Unlock_Btn.IsEnabled = False
            KeyFileLoc_TB.IsEnabled = False
            ChooseKeyFile_Btn.IsEnabled = False
        End If
    End Sub

    Private UnlockResult As Boolean

    ''' <summary>
    ''' Handed to RecoverPass handlers as their way to report a result; it stores the flag for the
    ''' completion handler and always returns True.
    ''' </summary>
    Public Function RecoverPassResult(ByVal Result As Boolean) As Boolean
        UnlockResult = Result : Return True
    End Function

    Private Sub Unlock_BW_DoWork(sender As Object, e As DoWorkEventArgs) Handles Unlock_BW.DoWork
        Dim Args As Object() = e.Argument
        ' This is raised on the worker thread, so handlers run off the UI thread. Converting the
        ' code back to Integer is safe because it is at most 99999.
        RaiseEvent RecoverPass(CInt(Args(0)), CStr(Args(1)), AddressOf RecoverPassResult)
    End Sub

    Private Sub Unlock_BW_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles Unlock_BW.RunWorkerCompleted
        ' This runs back on the UI thread, so controls can be touched here. A handler that threw
        ' is shown as the failure; otherwise UnlockResult holds the last value that a handler
        ' reported.
        ProgressRing.IsActive = False
        Unlock_Btn.IsEnabled = True
        KeyFileLoc_TB.IsEnabled = True
        ChooseKeyFile_Btn.IsEnabled = True
        If e.Error IsNot Nothing Then
            MsgBox("Recovery Unsuccessful." & vbNewLine & e.Error.Message, vbOKOnly + vbExclamation)
        ElseIf UnlockResult Then
            MsgBox("Successfully Recovered!", MsgBoxStyle.Information)
            ' The main window is switched to its password-change state before this window closes.
            RaiseEvent SetState(MainWindow.LockState.ChangePass)
            Me.Close()
        Else
            MsgBox("Recovery Unsuccessful.", vbOKOnly + vbExclamation)
        End If
    End Sub

#End Region

End Class

' Lets the user choose where a key file will be saved, then raises SetRecoveryPass on a background
' worker so an outside handler can set up recovery. The handler reports an integer by calling the
' SetRecoveryPassResult delegate it receives, which stores it in CodeResult. When the worker
' finishes, the completion handler re-enables the controls and shows that value as a five-digit
' code, or reports failure when the value is negative or the work threw.
Imports MahApps.Metro.Controls
Imports Microsoft.Win32
Imports System.ComponentModel

Public Class SetRecoverPass_Win

    '---------------------------------Variables---------------------------------
    Dim WithEvents Gen_BW As New BackgroundWorker
    ''' <summary>
    ''' Written through the result delegate while DoWork runs and read only in RunWorkerCompleted,
    ''' after the worker has finished.
    ''' </summary>
    Dim CodeResult As Integer

    'Events--------------------------------------------------------------------
    Public Event SetRecoveryPass(ByVal KeyFileLoc As String, ByVal ResultFunc As System.Func(Of Integer, Boolean))

    Private Sub SetRecoverPass_Win_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Expects the window to be shown with an Owner already set.
        Me.Icon = Me.Owner.Icon
    End Sub

    '-------------------------------Functions------------------------------------

    Private Sub ChooseKeyFile_Btn_Click(sender As Object, e As RoutedEventArgs) Handles ChooseKeyFile_Btn.Click
        Dim SaveFile As New SaveFileDialog
        SaveFile.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments 'Sets Default Location
        SaveFile.Filter = "Key Files|*.keyfile"

        If (SaveFile.ShowDialog()) Then
            KeyFileLoc_TB.Text = SaveFile.FileName
        End If

        SaveFile.FileName = "" 'Clears Name
    End Sub

    Private Sub GenRecoveryCode_Btn_Click(sender As Object, e As RoutedEventArgs) Handles GenRecoveryCode_Btn.Click
        If Not Gen_BW.IsBusy Then
            ' The path is passed as the worker argument because DoWork cannot read the TextBox
            ' from the worker thread; the controls stay disabled until completion.
            Gen_BW.RunWorkerAsync(KeyFileLoc_TB.Text)
            ProgressRing.IsActive = True
            ChooseKeyFile_Btn.IsEnabled = False
            KeyFileLoc_TB.IsEnabled = False
            GenRecoveryCode_Btn.IsEnabled = False
        End If
    End Sub

    'Output Delegate
    Public Function SetRecoveryPassResult(ByVal Val As Integer) As Boolean
        CodeResult = Val
        Return True
    End Function

    'Backgroundworker--------------------------------------------------------------
    Private Sub Gen_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Gen_BW.DoWork
        ' Raised on the worker thread, so handlers run there rather than on the UI thread.
        RaiseEvent SetRecoveryPass(e.Argument, AddressOf SetRecoveryPassResult)
    End Sub

    Private Sub Gen_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Gen_BW.RunWorkerCompleted
        'Gen Code is now complete
        ProgressRing.IsActive = False
        ChooseKeyFile_Btn.IsEnabled = True
        KeyFileLoc_TB.IsEnabled = True
        GenRecoveryCode_Btn.IsEnabled = True

        ' A negative value or a thrown exception counts as failure.
        If (CodeResult > -1) And (IsNothing(e.Error)) Then
            Dim ResultStr As String = CStr(CodeResult)

            ' Left-pads with zeros, e.g. 42 becomes "00042"; values of five or more digits are
            ' shown unchanged.
            Do Until ResultStr.Length >= 5
                ResultStr = "0" & ResultStr
            Loop

            RecoveryCode_Lb.Content = ResultStr
        Else
            MsgBox("Set up Recovery Failed!", MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub KeyFileLoc_TB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles KeyFileLoc_TB.TextChanged
        If KeyFileLoc_TB.Text = "" Then
            GenRecoveryCode_Btn.IsEnabled = False
        Else
            GenRecoveryCode_Btn.IsEnabled = True
        End If

    End Sub
End Class

''' <summary>
''' Runs Crypto_Engine encryption or decryption on a BackgroundWorker, optionally reading the input
''' from a file and writing the output to one. EncryptAsync and DecryptAsync check the input path,
''' store the chosen Operation and start the worker. DoWork then calls the engine, and
''' RunWorkerCompleted raises either OperationAborted or EncryptAsyncFinish. The Aborted flag is
''' shared by the engine's error handler, DoWork and the completion handler, and it is cleared only
''' after completion, so one run's failure cannot carry into the next.
''' </summary>
Public Class CryptoEngine_Manager
    Private WithEvents Crypt_BW As New System.ComponentModel.BackgroundWorker
    Private WithEvents CryptoEngine As New Crypto_Engine
    Public Event EncryptAsyncFinish(ByVal Data() As Byte)
    Public Event DecryptAsyncFinish(ByVal Data As String)
    Public Event OperationAborted()
    Public Event OnError(ByVal Ex As Exception)
    ''' <summary>
    ''' An engine error or an exception in DoWork sets this flag, which stops file output and makes
    ''' completion raise OperationAborted.
    ''' </summary>
    Private Aborted As Boolean = False
    ''' <summary>
    ''' Written before RunWorkerAsync and read inside DoWork; the IsBusy check keeps a second call
    ''' from changing it during a run.
    ''' </summary>
    Private Operation As AsyncOperation

    Public Class Parameters
        Public Property FileInput As Boolean = False
        Public Property InputFileLoc As String
        Public Property CryptoParameters As New CryptoParams
        Public Property FileOutput As Boolean = False
        Public Property OutputFileLoc As String
    End Class

    Public Enum AsyncOperation
        Encrypt
        Decrypt
    End Enum

    Public Sub EncryptAsync(ByVal Parameters As Parameters)
        ' A call made while a run is in progress is dropped silently and raises no event.
        If Crypt_BW.IsBusy Then Exit Sub
        If Parameters.FileInput Then
            If Not IO.File.Exists(Parameters.InputFileLoc) Then
                MsgBox("The selected input file does not exist!", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If

        Operation = AsyncOperation.Encrypt

        Crypt_BW.RunWorkerAsync(Parameters)
    End Sub

    Public Sub DecryptAsync(ByVal Parameters As Parameters)
        If Crypt_BW.IsBusy Then Exit Sub
        If Parameters.FileInput = True Then
            If Not IO.File.Exists(Parameters.InputFileLoc) Then
                MsgBox("The selected input file does not exist!", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If
        Operation = AsyncOperation.Decrypt
        Crypt_BW.RunWorkerAsync(Parameters)
    End Sub

    ''' <summary>
    ''' Every engine error sets Aborted, so completion raises OperationAborted. Only
    ''' SeeException passes on the exception, and the other codes show a message box.
    ''' </summary>
    Private Sub CryptoEngine_OnError(ByVal Error_Code As Crypto_Engine.ErrorCode, ByVal Ex As Exception) Handles CryptoEngine.OnError
        Aborted = True
        Select Case Error_Code
            Case Crypto_Engine.ErrorCode.SeeException
                RaiseEvent OnError(Ex)
            Case Crypto_Engine.ErrorCode.CorruptData
                MsgBox("The data provided is Corrupt!", MsgBoxStyle.Exclamation)
            Case Crypto_Engine.ErrorCode.IncorrectKey
                MsgBox("Incorrect Password!", MsgBoxStyle.Exclamation)
            Case Crypto_Engine.ErrorCode.IncorrectKeyFile
                MsgBox("Incorrect Key File!", MsgBoxStyle.Exclamation)
            Case Crypto_Engine.ErrorCode.NoAccessKeyFile
                MsgBox("Can't access the key file!", MsgBoxStyle.Exclamation)
            Case Crypto_Engine.ErrorCode.InvalidKeyFile
                MsgBox("Not a valid key file!", MsgBoxStyle.Exclamation)
        End Select
    End Sub

    Private Sub Crypt_BW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Crypt_BW.DoWork
        Try
            ' Preset so that a run which writes to a file, or which throws, completes with this
            ' value instead of the output.
            e.Result = NullByteArray
            Dim Params As Parameters = e.Argument
            ' The file contents replace any Data already on CryptoParameters, which is the same
            ' object the caller passed in.
            If Params.FileInput Then Params.CryptoParameters.Data = My.Computer.FileSystem.ReadAllBytes(Params.InputFileLoc)
            Dim output() As Byte
            If Operation = AsyncOperation.Encrypt Then output = CryptoEngine.Encrypt(Params.CryptoParameters) Else output = CryptoEngine.Decrypt(Params.CryptoParameters)
            If Params.FileOutput Then
                ' False overwrites an existing output file; a failed run leaves it as it was.
                If Not Aborted Then My.Computer.FileSystem.WriteAllBytes(Params.OutputFileLoc, output, False)
            Else
                e.Result = output
            End If
        Catch ex As Exception
            Aborted = True
            RaiseEvent OnError(ex)
        End Try
    End Sub

    Private Sub Crypt_BW_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Crypt_BW.RunWorkerCompleted
        If Aborted Then
            RaiseEvent OperationAborted()
        Else
            ' Decrypt runs also finish here, because this branch does not check Operation.
            RaiseEvent EncryptAsyncFinish(e.Result)
        End If
        ' Cleared after the events are raised, ready for the next run.
        Aborted = False
    End Sub

End Class

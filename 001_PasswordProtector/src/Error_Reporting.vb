Imports System.IO

Namespace Global.Error_Reporting

    ''' <summary>
    ''' An error with the values that were in play when it occurred.
    ''' </summary>
    Public Class ErrorData
        ''' <summary>
        ''' Exception may stay Nothing; ErrorLog then writes only the header line, the DataVals
        ''' lines and OtherInfo.
        ''' </summary>
        Public Property Exception As Exception
        ''' <summary>
        ''' Each string is written as its own line of the entry, in list order, after the
        ''' exception's lines.
        ''' </summary>
        Public Property DataVals As New List(Of String)
        Public Property OtherInfo As String = ""
    End Class

    ''' <summary>
    ''' Appends dated error entries to a log file and shows error messages.
    ''' </summary>
    Public Class Error_Logger
        ''' <summary>
        ''' All four are fixed by the constructor; every entry goes to the one LogFile path, and
        ''' ProgramName is also the caption of ErrorMsg's box.
        ''' </summary>
        Private ReadOnly LogFile, ProgramName, ShortName, Version As String

        Public Sub New(ByVal LogFile As String, ByVal ProgramName As String, ByVal ShortName As String, ByVal Version As String)
            Me.LogFile = LogFile
            Me.ProgramName = ProgramName
            Me.ShortName = ShortName
            Me.Version = Version
        End Sub

        ''' <summary>
        ''' Wraps a bare exception in ErrorData with no DataVals and an empty OtherInfo, so the
        ''' entry ends with a blank line where OtherInfo would be.
        ''' </summary>
        Public Sub ErrorLog(ByVal Ex As Exception)
            Dim Data As New ErrorData
            Data.Exception = Ex
            ErrorLog(Data)
        End Sub

        Public Sub ErrorLog(ByVal Data As ErrorData)
            Dim Entry As New Text.StringBuilder
            Entry.AppendLine("[" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "] " & ProgramName & " (" & ShortName & ") " & Version)
            If Data.Exception IsNot Nothing Then
                Entry.AppendLine(Data.Exception.GetType.FullName & ": " & Data.Exception.Message)
                ' StackTrace is Nothing for an exception that was never thrown, and AppendLine
                ' then writes only a line break.
                Entry.AppendLine(Data.Exception.StackTrace)
            End If
            For Each Line As String In Data.DataVals
                Entry.AppendLine(Line)
            Next
            Entry.AppendLine(Data.OtherInfo)
            ' AppendAllText creates the file when it is missing; the extra NewLine leaves a blank
            ' line between entries. An IO failure here is not caught and reaches the caller.
            File.AppendAllText(LogFile, Entry.ToString & Environment.NewLine)
        End Sub

        Public Sub ErrorMsg(ByVal Message As String, ByVal Critical As Boolean)
            ' Critical selects the critical icon, otherwise the exclamation icon.
            MsgBox(Message, If(Critical, MsgBoxStyle.Critical, MsgBoxStyle.Exclamation), ProgramName)
        End Sub

        ''' <summary>
        ''' The whole log, or an empty string when there is none.
        ''' </summary>
        Public Function GetErrLog() As String
            ' A missing file and an empty file both give "", so callers cannot tell them apart.
            If File.Exists(LogFile) Then Return File.ReadAllText(LogFile)
            Return ""
        End Function

        Public Sub DelErrLog()
            ' Nothing happens when the log is already gone.
            If File.Exists(LogFile) Then File.Delete(LogFile)
        End Sub
    End Class

End Namespace

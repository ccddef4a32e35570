Imports Error_Reporting

Public Class ErrorLoggerTests

    <Fact>
    Public Sub ErrorLog_AppendsEntries_ThatSendErrLogReads_AndDelErrLogRemoves()
        ' A new GUID in the name gives each run its own file in the temp folder, so the log starts
        ' out absent.
        Dim LogFile = Path.Combine(Path.GetTempPath(), "pp-log-" & Guid.NewGuid.ToString("N") & ".txt")
        Dim Logger As New Error_Logger(LogFile, "Password Protector", "PP", "2.1.0.0")
        ' With no file yet, GetErrLog falls back to the empty string.
        Assert.Equal("", Logger.GetErrLog())

        Logger.ErrorLog(New InvalidOperationException("first failure"))
        Dim Data As New ErrorData With {.Exception = New ApplicationException("second failure"), .OtherInfo = "Occured at GetPassword"}
        Data.DataVals.Add("Index: 3")
        Logger.ErrorLog(Data)

        Dim Log = Logger.GetErrLog()
        For Each Part In {"Password Protector", "2.1.0.0", "System.InvalidOperationException: first failure",
                          "System.ApplicationException: second failure", "Index: 3", "Occured at GetPassword"}
            Assert.Contains(Part, Log)
        Next
        ' Entries are appended, so the first failure logged appears earlier in the text than the
        ' second.
        Assert.True(Log.IndexOf("first failure") < Log.IndexOf("second failure"))

        Logger.DelErrLog()
        Assert.False(File.Exists(LogFile))
        ' Once the file is deleted, GetErrLog gives "" again.
        Assert.Equal("", Logger.GetErrLog())
    End Sub
End Class

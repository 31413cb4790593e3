' Writes marked entries through several log calls and checks where each one lands by file-name
' prefix. ENV_REGULAR_ is used for the application log, MON_MONTHLY_ for a prefixed monthly log,
' ENV_SIMPLE_ for Simple_Log, and AgentREGULAR_ under the agent log path for the Agent module. It
' then checks that deleting and reading refuse names that climb out of the log folder.
Imports TELRATEC

' The licence client logs too: both classes run in one collection, one after the other.
<Collection("Log")>
Public Class LoggingTests

    <Fact>
    Public Sub LogWritesToTheLogFolderWhereItCanBeListedReadAndDeleted()
        ' A fresh GUID makes the mark unique, so the search below finds this run's file even when
        ' older logs sit in the folder.
        Dim lMark As String = "log-entry-" & Guid.NewGuid().ToString("N")
        Utilities.Set_AppName_For_Log("TELRATECTests", False)
        Utilities.Log("TestApp", lMark)
        Dim lName As String = Utilities.Get_Log_Files_List().Select(Function(k) k.Key).
            First(Function(n) Utilities.Get_Log_File_Contents(n).Contains(lMark))
        Assert.Matches("^ENV_REGULAR_\d{6}_\[TELRATECTests\]\.log$", lName)
        Assert.Contains("TestApp   " & lMark, Utilities.Get_Log_File_Contents(lName))

        Utilities.Log("TestApp", Utilities.enumLogFileTypes.MONTHLY, lMark & "-monthly", "MON_")
        Utilities.Simple_Log(lMark & "-simple")
        Utilities.Log("Agent", lMark & "-agent")
        Dim lFiles As String() = Directory.GetFiles(Utilities.Get_Log_Path())
        Assert.Contains(lFiles, Function(f) Path.GetFileName(f).StartsWith("MON_MONTHLY_") AndAlso File.ReadAllText(f).Contains(lMark & "-monthly"))
        Assert.Contains(lFiles, Function(f) Path.GetFileName(f).StartsWith("ENV_SIMPLE_") AndAlso File.ReadAllText(f).Contains(lMark & "-simple"))
        Assert.Contains(Directory.GetFiles(Utilities.Get_Log_Path_Agent()), Function(f) Path.GetFileName(f).StartsWith("AgentREGULAR_") AndAlso File.ReadAllText(f).Contains(lMark & "-agent"))

        Dim lErr As String = Nothing
        Assert.False(Utilities.Delete_Log_File("../" & lName, lErr))
        Assert.Equal("Invalid log file name.", lErr)
        Assert.True(Utilities.Delete_Log_File(lName, lErr))
        ' Deleting the same file a second time reports a missing file, not a bad name.
        Assert.False(Utilities.Delete_Log_File(lName, lErr))
        Assert.Equal("Log file not found.", lErr)
        Assert.Equal("Invalid log file name.", Utilities.Get_Log_File_Contents("../../etc/passwd"))
    End Sub

End Class

''' <summary>
''' Deletes both log folders first, so each Utility log writer must recreate its folder and write an
''' entry ending in " : " and the message to a file named for today's date.
''' </summary>
Public Class UtilityTests

    <Fact>
    Public Sub EachLogWritesItsEntryToTheDaysFileInANewLogFolder()
        Dim logFolder As String = Path.Combine(Application.StartupPath, "Log")
        ' The action log goes under the AppDomain base directory, joined by plain concatenation,
        ' and not under Application.StartupPath like the other three logs.
        Dim actionFolder As String = AppDomain.CurrentDomain.BaseDirectory & "Log"
        If Directory.Exists(logFolder) Then Directory.Delete(logFolder, True)
        If Directory.Exists(actionFolder) Then Directory.Delete(actionFolder, True)
        Dim stamp As String = Date.Now.ToString("yyyyMMdd")

        Utility.SaveEventLogFile("event entry")
        Utility.SaveTransLogFile("transaction entry")
        Utility.SaveErrorLogFile("error entry")
        Utility.SaveActionLogFile("action entry")

        Assert.Contains(" : event entry", File.ReadAllText(Path.Combine(logFolder, "Event_Log_" & stamp & ".txt")))
        Assert.Contains(" : transaction entry", File.ReadAllText(Path.Combine(logFolder, "Trans_" & stamp & ".txt")))
        Assert.Contains(" : error entry", File.ReadAllText(Path.Combine(logFolder, "Error_" & stamp & ".Log")))
        Assert.Contains(" : action entry", File.ReadAllText(Path.Combine(actionFolder, "Action_" & stamp & ".Log")))
    End Sub

End Class

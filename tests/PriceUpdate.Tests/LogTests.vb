Imports System.IO

''' <summary>The event log beside the program, archived at 1 MB, and the error log.</summary>
Public Class LogTests

    <Fact>
    Public Sub EventLogIsWrittenBesideTheProgramAndArchivedAtOneMegabyte()
        Dim log As String = Path.Combine(TestDir, "logchk.txt")
        Dim archive As String = Path.Combine(TestDir, "Log_Archive", Now.ToString("dd-MMM-yyyy") & ".txt")
        ' Both files are deleted first, so the single-line check below sees only this test's
        ' message and the dated archive starts absent.
        File.Delete(log)
        File.Delete(archive)
        WriteToEventLog("first message")
        Assert.Equal(" first message", File.ReadAllLines(log).Single())
        Assert.False(File.Exists(archive))
        ' Appending 1,048,576 characters takes the log past 1 MB, so the next write must move the
        ' earlier content into the archive named by today's date.
        File.AppendAllText(log, New String("x"c, 1024 * 1024))
        WriteToEventLog("second message")
        Assert.StartsWith(" first message", File.ReadAllText(archive))
        Assert.EndsWith(" second message", File.ReadAllText(log).TrimEnd())

        WriteErrorLog("error text")
        Assert.Contains("error text", File.ReadAllText(Path.Combine(Application.StartupPath, "logs", "PriceUpdate_log.txt")))
    End Sub
End Class

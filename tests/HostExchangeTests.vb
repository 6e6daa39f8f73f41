''' <summary>
''' Checks how the main form exchanges files with its host and keeps its state between runs. The
''' heartbeat tick accepts man_dbtofile.tis only when both its day code and its folder match, and
''' answers by writing w_db_hb.wes. Any mismatch sets CanProcess to a reason, and the data-check
''' tick then pauses. CheckForFileMoving hands lines from the .tmp file to the .tis file only while
''' no .tis file is waiting. Save_TempData writes the watermark and the duplicate buffer, and the
''' next start reads them back while skipping malformed lines.
''' </summary>
Public Class HostExchangeTests
    <Fact>
    Public Sub HeartbeatIsAcceptedOnlyWithTheDayCodeAndFolder()
        CleanFolder()
        ' The form is never shown, so Load does not run and the tick handler is called directly.
        Dim f As New CalteRen.frmMain()
        f.TheConnection.CanProcess = "YES"
        Dim today = CInt(Now.DayOfWeek) + 89
        ' An accepted heartbeat leaves CanProcess as YES, writes the reply file and removes the
        ' host's file.
        Assert.StartsWith("HB Received", Heartbeat(f, today, Dir))
        Assert.Equal("YES", f.TheConnection.CanProcess)
        Assert.True(File.Exists(Path.Combine(Dir, "w_db_hb.wes")))
        Assert.False(File.Exists(Path.Combine(Dir, "man_dbtofile.tis")))
        ' A day code that is one off, or a folder with one extra character, is rejected, and
        ' CanProcess takes the refusal text.
        Assert.Equal("Invalid Heartbeat", Heartbeat(f, today + 1, Dir))
        Assert.Equal("Heartbeat not received", f.TheConnection.CanProcess)
        Assert.Equal("Invalid Heartbeat", Heartbeat(f, today, Dir & "x"))
        Assert.Equal("Heartbeat not received", f.TheConnection.CanProcess)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub DataCheckWithoutHeartbeatPausesAndRunsNoRoutine()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        Dim f = StartMain()
        Try
            f.TheConnection.CanProcess = "Heartbeat not received"
            ' When CanProcess is anything other than YES, the tick only shows the pause, so no
            ' routine runs and no watermark file appears.
            CallPrivate(f, "tmrdatacheck_Tick", f, EventArgs.Empty)
            Assert.EndsWith("Processing Paused: Heartbeat not received", CType(GetPrivate(f, "lblStatus"), Label).Text)
            Assert.False(File.Exists("w_db_Lastid.tis"))
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub HandOverAndSavedStateSurviveARestart()
        CleanFolder()
        Dim tmp = Path.Combine(Dir, "w_db_DatabaseCDR.tmp"), tis = Path.Combine(Dir, "w_db_DatabaseCDR.tis")
        Dim f As New CalteRen.frmMain()
        File.WriteAllText(tmp, "a")
        CallPrivate(f, "CheckForFileMoving")
        Assert.Equal("a", File.ReadAllText(tis))
        File.WriteAllText(tmp, "b")
        ' The .tis file is still present, so the second .tmp file stays where it is and the first
        ' hand-over is kept.
        CallPrivate(f, "CheckForFileMoving")
        Assert.Equal("a", File.ReadAllText(tis))
        Assert.True(File.Exists(tmp))

        f.TheConnection.LastCollectedValue = "2041"
        For Each added In {Now, Now.AddMinutes(-5)}
            f.Checklist_Working.Add(New CalteRen.frmMain.DuplicateChecking With {.uniqueid = added.Minute.ToString, .DatetimeOfCall = Now.Date, .CompleteRec = "x,y", .DateAdded = added})
        Next
        CallPrivate(f, "Save_TempData")
        ' A non-numeric watermark saved after the first save does not replace 2041 in
        ' w_db_Lastid.tis.
        f.TheConnection.LastCollectedValue = "ab12"
        CallPrivate(f, "Save_TempData")
        Assert.Equal("2041", File.ReadAllText("w_db_Lastid.tis"))
        f.Dispose()

        ' One line with too few fields is appended and one with unparsable dates is put first; the
        ' restart skips both and loads the two saved entries, oldest DateAdded first.
        File.AppendAllText(Path.Combine(Dir, "LastData.tis"), "only|three|fields" & vbCrLf)
        File.WriteAllText(Path.Combine(Dir, "LastData.tis"), "9|not a date|z|not a date" & vbCrLf & File.ReadAllText(Path.Combine(Dir, "LastData.tis")))
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        Dim g = StartMain()
        Try
            Assert.Equal(2, g.Checklist_Working.Count)
            Assert.True(g.Checklist_Working(0).DateAdded < g.Checklist_Working(1).DateAdded)
            Assert.Equal("x,y", g.Checklist_Working(0).CompleteRec)
            Assert.Equal("2041", g.TheConnection.LastCollectedValue)
        Finally
            StopMain(g)
        End Try
    End Sub

    <Fact>
    Public Sub DataCheckScrubsCallsEightHoursOlderThanTheNewest()
        CleanFolder()
        WriteSettings(0, "3306", "pbx", "cdr", "u", "p")
        Dim f = StartMain()
        Try
            ' The older call is nine hours before the newest one, which is more than eight hours,
            ' so the due tick drops it and rewrites LastData.tis with one line.
            For Each hours In {-9, 0}
                f.Checklist_Working.Add(New CalteRen.frmMain.DuplicateChecking With {.uniqueid = hours.ToString, .DatetimeOfCall = Now.AddHours(hours), .CompleteRec = "r", .DateAdded = Now.AddMinutes(hours)})
            Next
            Poll(f)
            Assert.Equal("0", f.Checklist_Working.Single().uniqueid)
            Assert.Single(File.ReadAllLines(Path.Combine(Dir, "LastData.tis")))
        Finally
            StopMain(f)
        End Try
    End Sub
End Class

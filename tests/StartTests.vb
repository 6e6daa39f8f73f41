''' <summary>
''' Checks that starting the main form loads the settings written by WriteSettings and w_db_qs.tis
''' into TheConnection, fills the defaults for the watermark (-1) and the date format, and enables
''' the tmrHB and tmrdatacheck timers. The second test calls ReadDBSettings on a form that was never
''' started and reads its ByRef flag back from the args array: False while every settings file
''' exists, True once w_db_Port.tis is deleted.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub LoadReadsSettingsAndStartsTimers()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        File.WriteAllText("w_db_qs.tis", "30000")
        Dim f = StartMain()
        Try
            Assert.Equal(3, f.TheConnection.routinenumber)
            Assert.Equal("127.0.0.1", f.TheConnection.IPAddress)
            Assert.Equal("3306", f.TheConnection.Port)
            Assert.Equal("pbx", f.TheConnection.dbName)
            Assert.Equal("cdr", f.TheConnection.tablename)
            Assert.Equal(30000, f.TheConnection.queryspeed)
            Assert.Equal("-1", f.TheConnection.LastCollectedValue)
            Assert.Equal("yyyy-MM-dd HH:mm:ss", f.TheConnection.DateTimeFormat)
            Assert.True(CType(GetPrivate(f, "tmrHB"), Timer).Enabled)
            Assert.True(CType(GetPrivate(f, "tmrdatacheck"), Timer).Enabled)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub ReadDBSettingsReportsAMissingFile()
        CleanFolder()
        WriteSettings(2, "3306", "pbx", "cdr", "u", "p")
        Dim f As New CalteRen.frmMain()
        Dim args() As Object = {False}
        CallPrivate(f, "ReadDBSettings", args)
        Assert.False(CBool(args(0)))
        File.Delete("w_db_Port.tis")
        CallPrivate(f, "ReadDBSettings", args)
        Assert.True(CBool(args(0)))
        f.Dispose()
    End Sub
End Class

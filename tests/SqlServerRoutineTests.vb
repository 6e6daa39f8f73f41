''' <summary>Routines 4 and 11 against the SQL Server stand-in (stubs/SqlServerStandIn) on a SQLite file the test writes.</summary>
Public Class SqlServerRoutineTests
    ''' <summary>Writes the SQLite file, starts the stand-in on it for user sa (password secret) and waits for port 1433.</summary>
    Private Shared Function StartStandIn(tables As String) As Process
        ' Deleting the file first makes each test's tables start from an empty database.
        File.Delete(Db)
        Sqlite(tables)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")
        ' The server runs under mono with the database path, user and password as arguments.
        Dim p = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & Db & """ sa secret") With {.UseShellExecute = False})
        ' Probes port 1433 up to 100 times, 100 ms apart, about ten seconds in all; each probe
        ' connection closes at once through Using.
        For tries = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", 1433)
                    Return p
                End Using
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' If the port never opens, the process is returned anyway and the test goes on.
        Return p
    End Function

    ''' <summary>
    ''' One file in the temp folder, shared by every test in this class.
    ''' </summary>
    Private Shared ReadOnly Db As String = Path.Combine(Path.GetTempPath(), "standin.sqlite")

    ''' <summary>Runs SQL on the stand-in's SQLite file.</summary>
    Private Shared Sub Sqlite(sql As String)
        ' Every caller passes several statements in one text, all run by the single
        ' ExecuteNonQuery.
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Db), cmd = cn.CreateCommand()
            cn.Open()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Stops the stand-in and forgets the program's pooled connections to it.</summary>
    Private Shared Sub StopStandIn(server As Process)
        server.Kill()
        server.WaitForExit()
        ' Clearing the pools drops connections to the killed server, so the next test's program
        ' opens fresh ones.
        Data.SqlClient.SqlConnection.ClearAllPools()
    End Sub

    Private Shared Function Start(routine As Integer, password As String) As CalteRen.frmMain
        ' Every test here uses port 1433, database LcsCDR, table SessionDetails and user sa; only
        ' the password varies.
        WriteSettings(routine, "1433", "LcsCDR", "SessionDetails", "sa", password)
        Return StartMain()
    End Function

    Private Const CallEx = "CREATE TABLE CallEx (CallID INTEGER, PhoneNumber TEXT, DialedDigits TEXT, ActualUserID TEXT, Calculated_Extension TEXT, Calculated_Duration TEXT, Calculated_StartedAt TEXT, PABXLine TEXT);"

    <Fact>
    Public Sub Routine11CollectsNewCallsOnce()
        CleanFolder()
        ' The seventh digit from the end is not 0, as in a month past a million calls.
        Dim id = Now.ToString("yyyyMM") & "001000101"
        ' The second row's id is computed by SQLite as id − 1.
        Dim server = StartStandIn(CallEx & "INSERT INTO CallEx VALUES (" & id & ", '+61299998888', '0299998888', 'u7', '201', '60', '2026-03-01 10:00:00', 'L1'), (" & id & " - 1, '201', '0400', 'u7', '201', '5', '2026-03-01 09:00:00', 'L1');")
        Dim f = Start(11, "secret")
        Try
            Dim lines = Poll(f)
            ' Lines come out in ascending id order, with PABXLine ahead of the start time, and the
            ' international PhoneNumber is cut to its last four digits.
            Assert.Equal({CStr(CLng(id) - 1) & ",201,0400,u7,201,5,L1,2026-03-01 09:00:00,", id & ",8888,0299998888,u7,201,60,L1,2026-03-01 10:00:00,"}, lines)
            ' The watermark is the highest id collected.
            Assert.Equal(id, File.ReadAllText("w_db_Lastid.tis"))
            Sqlite("INSERT INTO CallEx VALUES (" & id & " + 1, '201', '0500', 'u7', '201', '7', '2026-03-01 11:00:00', 'L1');")
            ' The row with id + 1 is appended at the end of the file.
            Assert.Equal(CStr(CLng(id) + 1) & ",201,0500,u7,201,7,L1,2026-03-01 11:00:00,", Poll(f).Last())
            Assert.Equal(3, Poll(f).Count)
            Sqlite("INSERT INTO CallEx VALUES (" & id & " + 2, '201', '0600', 'u7', '201', '8', '2026-03-01 12:00:00', 'L1');")
            ' With the output file held, the row with id + 2 is not written and the line count
            ' stays at 3.
            Assert.Equal(3, WhileOutputLocked(Sub() DueTick(f)).Count)
            ' The watermark stays at id + 1 until the row is actually written.
            Assert.Equal(CStr(CLng(id) + 1), File.ReadAllText("w_db_Lastid.tis"))
            Assert.Equal(4, Poll(f).Count)
        Finally
            StopMain(f)
            StopStandIn(server)
        End Try
    End Sub

    <Fact>
    Public Sub RefusedLoginWritesNothingAndKeepsTheWatermark()
        CleanFolder()
        ' The table holds one row of this month, so a working login would find it.
        Dim server = StartStandIn(CallEx & "INSERT INTO CallEx VALUES (" & Now.ToString("yyyyMM") & "000000101, '', '', '', '', '', '', '');")
        ' The stored watermark has the same 15-digit shape as the ids.
        File.WriteAllText("w_db_Lastid.tis", "202001000000001")
        ' The password does not match the one the server was started with, so the login is
        ' refused.
        Dim f = Start(11, "wrong")
        Try
            Assert.Empty(Poll(f))
            Assert.Equal("202001000000001", f.TheConnection.LastCollectedValue)
            Assert.Equal("202001000000001", File.ReadAllText("w_db_Lastid.tis"))
        Finally
            StopMain(f)
            StopStandIn(server)
        End Try
    End Sub

    <Fact>
    Public Sub Routine4CollectsBehindTheEditionCheck()
        CleanFolder()
        Dim server = StartStandIn("CREATE TABLE SessionDetails (SessionIdTime TEXT, InviteTime TEXT, ResponseTime TEXT, SessionEndTime TEXT, ServerId TEXT, User1Id INTEGER, User2Id INTEGER, ResponseCode INTEGER, DiagnosticId INTEGER);" &
            "CREATE TABLE Users (UserId INTEGER, UserUri TEXT); CREATE TABLE VoipDetails (SessionIdTime TEXT, FromNumberId INTEGER, ConnectedNumberId INTEGER); CREATE TABLE Phones (PhoneId INTEGER, PhoneUri TEXT);" &
            "INSERT INTO SessionDetails VALUES ('2026-03-01 10:00:00', '2026-03-01 10:00:00', '2026-03-01 10:00:05', '2026-03-01 10:01:05', 'S1', 1, 2, 200, 0), ('2026-03-01 11:00:00', '2026-03-01 11:00:00', '2026-03-01 11:00:05', '2026-03-01 11:01:05', 'S1', 1, 2, 200, 0), ('2026-03-01 09:00:00', '2026-03-01 09:00:00', NULL, NULL, 'S1', 1, 2, 487, 0);" &
            "INSERT INTO Users VALUES (1, 'ann@example.com'), (2, 'tel:0299998888'); INSERT INTO VoipDetails VALUES ('2026-03-01 10:00:00', 10, 11), ('2026-03-01 11:00:00', 10, 99), ('2026-03-01 09:00:00', 10, 11);" &
            "INSERT INTO Phones VALUES (10, 'tel:+61299990201'), (11, 'tel:0299998888');")
        WriteSettings(4, "1433", "LcsCDR", "SessionDetails", "sa", "secret")
        ' Routine 4 keeps a time as its watermark, and w_db_gmtcorrect.tis holds a shift of 2
        ' hours.
        File.WriteAllText("w_db_Lastid.tis", "2026-03-01 00:00:00")
        File.WriteAllText("w_db_gmtcorrect.tis", "2")
        Dim f = StartMain()
        Try
            ' Calls the routine method directly instead of waiting for the data-check tick.
            CallPrivate(f, "GoAndCheckForData_Routine4")
            ' 5 is response minus invite and 60 is end minus response, both in seconds; the end
            ' time 10:01:05 appears as 12:01:05, shifted by the 2 hours.
            Dim line = "2026-03-01 10:00:00,5,60,2026-03-01 12:01:05,2026-03-01 12:01:05,tel:+61299990201,299990201,tel:0299998888,S1,1,ann@example.com,2,tel:0299998888,10,11,2026-03-01 10:00:00,2026-03-01 10:00:05,2026-03-01 10:01:05,"
            ' Only the 10:00 session is written; the 11:00 session, whose ConnectedNumberId 99 has
            ' no Phones row, and the 487 session with NULL times are not.
            Assert.Equal({line}, Collected())
            ' The watermark becomes 04:01:05, six hours earlier than the written session's end.
            Assert.Equal("2026-03-01 04:01:05", File.ReadAllText("w_db_Lastid.tis"))
            Assert.Equal(1D, f.TheConnection.CallCount)
            ' A second run adds no line and leaves CallCount at 1.
            CallPrivate(f, "GoAndCheckForData_Routine4")
            Assert.Equal({line}, Collected())
            Assert.Equal(1D, f.TheConnection.CallCount)
        Finally
            StopMain(f)
            StopStandIn(server)
        End Try
    End Sub
End Class

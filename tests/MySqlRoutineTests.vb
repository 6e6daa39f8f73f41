''' <summary>Routines 1, 2, 3, 7, 8, 12 and 13 against MariaDB, each through the data-check tick.</summary>
Public Class MySqlRoutineTests
    ''' <summary>
    ''' Column order for the routine 1 table; every routine 1 INSERT below gives its values by
    ''' position in this order.
    ''' </summary>
    Private Const R1Table = "CREATE TABLE cdr (id INT, Acctid INT, Datetime DATETIME, Clid VARCHAR(40), Src VARCHAR(20), Dst VARCHAR(20), Dcontext VARCHAR(20), Srctrunk VARCHAR(20), Dstrunk VARCHAR(20), Lastapp VARCHAR(20), Lastdata VARCHAR(20), Duration INT, Billable INT, Disposition VARCHAR(20), Amaflags VARCHAR(20), Calltype VARCHAR(20), Accountcode VARCHAR(20), uniqueid VARCHAR(40));"
    ''' <summary>
    ''' Column order for the routine 2 table, used both by the routine 2 test and by the first half
    ''' of the tenant test.
    ''' </summary>
    Private Const R2Table = "CREATE TABLE cdr (calldate DATETIME, clid VARCHAR(40), src VARCHAR(20), dst VARCHAR(20), dcontext VARCHAR(20), channel VARCHAR(20), dstchannel VARCHAR(20), lastapp VARCHAR(20), lastdata VARCHAR(20), duration INT, billsec INT, disposition VARCHAR(20), amaflags INT, accountcode VARCHAR(20), uniqueid VARCHAR(40), userfield VARCHAR(20), tenant INT, billamount DECIMAL(8,2), linkedid VARCHAR(40));"
    ''' <summary>
    ''' Column order for the routine 7 table, used both by the routine 7 test and by the second half
    ''' of the tenant test.
    ''' </summary>
    Private Const R7Table = "CREATE TABLE calls (id INT, calltype VARCHAR(10), client_client_ID INT, client_Extension_id INT, client_name VARCHAR(20), extension_number VARCHAR(10), flow VARCHAR(10), channel VARCHAR(20), partyid INT, start DATETIME, answer DATETIME, duration INT, disposion VARCHAR(10), costext DECIMAL(8,2), application VARCHAR(10), callerid VARCHAR(20), callid VARCHAR(20), hangupcause INT);"

    ''' <summary>Starts the program on the given routine and database, with the new-table check off.</summary>
    Private Shared Function Start(routine As Integer, db As String, table As String) As CalteRen.frmMain
        ' Every routine test in this class connects on port 3306 as calteren with password secret;
        ' tests that need a refused login change the password on the loaded connection afterwards.
        WriteSettings(routine, "3306", db, table, "calteren", "secret")
        ' Created before start so the program stays on the table named here;
        ' NewTableCheckFollowsTheNewestCdrTable starts the program without this file and uses it
        ' to control the switch.
        File.WriteAllText("w_DontLookForNewTable.tis", "")
        Return StartMain()
    End Function

    <Fact>
    Public Sub Routine1CollectsNewCallsOnce()
        CleanFolder()
        Dim t = Ago(30)
        NewMariaDb("r1", R1Table & "INSERT INTO cdr VALUES (9, 1, '" & t & "', 'Bob, <201>', '201', '0311', 'internal', 't1', 't2', 'Dial', 'SIP/1', 90, 75, 'ANSWERED', '3', 'out', 'acc', 'u1');")
        ' Routine 1 keeps a time as its watermark; setting it 60 minutes back makes the
        ' 30-minute-old call count as new.
        File.WriteAllText("w_db_Lastid.tis", Ago(60))
        Dim f = Start(1, "r1", "cdr")
        Try
            Assert.Equal({"1," & t & ",Bob <201>,201,0311,internal,t1,t2,Dial,SIP/1,90,75,15,ANSWERED,3,out,acc,u1,"}, Poll(f))
            ' After collection the stored watermark is the call time minus eight hours, not the
            ' call time itself.
            Assert.Equal(CDate(t).AddHours(-8).ToString("yyyy-MM-dd HH:mm:ss"), File.ReadAllText("w_db_Lastid.tis"))
            ' A second poll still returns one line, so the same row is not written twice.
            Assert.Single(Poll(f))
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine1SSeriesKeyAndDndPairing()
        CleanFolder()
        ' Ago counts in minutes: the rows are 40, 34.5 and 30 minutes old, all from Dial, with *74
        ' and *074 as the dialled codes.
        NewMariaDb("r1", R1Table & "INSERT INTO cdr VALUES " &
                   "(21, 1, '" & Ago(40) & "', '', '201', '*74', '', '', '', 'Dial', '', 1, 1, '', '', '', '', 'u21')," &
                   "(22, 2, '" & Ago(34.5) & "', '', '201', '*074', '', '', '', 'Dial', '', 1, 1, '', '', '', '', 'u22')," &
                   "(23, 3, '" & Ago(30) & "', '', '202', '*074', '', '', '', 'Dial', '', 1, 1, '', '', '', '', 'u23');")
        File.WriteAllText("w_db_Lastid.tis", Ago(60))
        ' With s-series.tis present and the on and off codes listed in the two DND files, the
        ' routine pairs on and off events per extension.
        File.WriteAllText("s-series.tis", "")
        File.WriteAllText("w_DND_On.tis", "*74" & vbCrLf)
        File.WriteAllText("w_DND_OFF.tis", "*074" & vbCrLf)
        Dim f = Start(1, "r1", "cdr")
        Try
            Dim lines = Poll(f)
            Assert.Equal(2, lines.Count)
            ' The *74 row itself writes no line; the *074 row from 201 is the first line of
            ' output.
            Assert.StartsWith("22,", lines(0))
            ' Extension 201 dialled on at 40 minutes and off at 34.5 minutes: 5.5 minutes is 330
            ' seconds, appended as DNDEVENT330.
            Assert.EndsWith(",u22,DNDEVENT330", lines(0))
            Assert.StartsWith("23,", lines(1))
            ' Extension 202 dialled off with no earlier on from 202, so the pairing has no
            ' duration and appends DNDEVENTUNKNOWN.
            Assert.EndsWith(",u23,DNDEVENTUNKNOWN", lines(1))
            ' After the poll the DND_EVENTS folder holds no files.
            Assert.Empty(Directory.GetFiles(Path.Combine(Dir, "DND_EVENTS")))
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine2CollectsNewCallsOnce()
        CleanFolder()
        Dim t = Ago(20)
        NewMariaDb("r2", R2Table & "INSERT INTO cdr VALUES ('" & t & "', 'Ann', '301', '0400', 'ctx', 'SIP/301', 'SIP/trunk', 'Dial', 'x', 45, 30, 'ANSWERED', 3, 'acc', 'u1.1', 'uf', 3, 1.20, 'l1');")
        File.WriteAllText("w_db_Lastid.tis", Ago(60))
        File.WriteAllText("BICOM.txt", "")
        Dim f = Start(2, "r2", "cdr")
        Try
            ' The tenant and billamount columns do not appear in this line, and 15 is duration
            ' minus billsec (45 − 30).
            Assert.Equal({t & ",Ann,301,0400,ctx,SIP/301,SIP/trunk,Dial,x,45,30,15,ANSWERED,3,acc,u1.1,uf,l1,"}, Poll(f))
            Assert.Single(Poll(f))
            ' The password from the settings does not appear in the connection-string file the
            ' program writes.
            Assert.DoesNotContain("secret", File.ReadAllText("w_Connectionstring.txt"))
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine3CollectsNewRowsOnce()
        CleanFolder()
        ' Twelve hours old, which is past the ten-hour limit the comment at the sleep below relies
        ' on.
        Dim t = Ago(12 * 60)
        NewMariaDb("r3", "CREATE TABLE cdr (id INT, h323_conf_id VARCHAR(40), CLI VARCHAR(20), CLD VARCHAR(20), connect_time DATETIME, disconnect_cause INT, account_id VARCHAR(20), charged_amount DECIMAL(8,2), i_customer INT, call_id VARCHAR(40), i_account INT, charged_quantity INT, h323_incoming_conf_id VARCHAR(40));" &
                   "INSERT INTO cdr VALUES (1, 'c1', '0211', '0311', '" & t & "', 16, 'a#1', 1.50, 7, 'k1', 8, 60, 'in1');")
        ' The routine still collects when SQLConnection.txt holds text that is not a number.
        File.WriteAllText("SQLConnection.txt", "not a number")
        Dim f = Start(3, "r3", "cdr")
        Try
            ' The connect time leads the line, the id comes last, and the # in account_id is
            ' written as _.
            Assert.Equal({t & ",c1,0211,0311,16,a_1,1.50,7,k1,8,60,in1,1,"}, Poll(f))
            ' Routine 3 keeps the row id, not a time, as its watermark.
            Assert.Equal("1", File.ReadAllText("w_db_Lastid.tis"))
            ' A call over 10 hours old is keyed on the current time: the next poll comes a second later.
            Threading.Thread.Sleep(1100)
            Assert.Single(Poll(f))
            ' Two copies of row 1 under ids 2 and 3 give the next tick new rows to find.
            CopyRow("r3.cdr", "id", 1, 2)
            CopyRow("r3.cdr", "id", 1, 3)
            ' While another program holds the output file, no row is written and the watermark stays.
            Assert.Single(WhileOutputLocked(Sub() DueTick(f)))
            Assert.Equal("1", File.ReadAllText("w_db_Lastid.tis"))
            ' Once the file is free, the next poll writes both rows 2 and 3.
            Assert.Equal(3, Poll(f).Count)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine7CollectsNewRowsOnce()
        CleanFolder()
        ' The answer time is 30 seconds after the start time.
        Dim t = Ago(10), a = Ago(9.5)
        NewMariaDb("r7", R7Table & "INSERT INTO calls VALUES (5, 'out', 12, 4, 'O''Brien ""Acme""', '201', 'o', 'SIP/1', 2, '" & t & "', '" & a & "', 60, 'ANS', 0.30, 'Dial', '201', 'c5', 16);")
        Dim f = Start(7, "r7", "calls")
        Try
            ' Both times lead the line, and id 5 comes second to last, just before hangupcause 16.
            Assert.Equal({t & "," & a & ",out,12,4,OBrien Acme,201,o,SIP/1,2,60,ANS,0.30,Dial,201,5,16,"}, Poll(f))
            ' The watermark is the id of the last row written.
            Assert.Equal("5", File.ReadAllText("w_db_Lastid.tis"))
            Assert.Single(Poll(f))
            CopyRow("r7.calls", "id", 5, 6)
            ' With the output file held, the tick writes nothing: the file still has its one line.
            Assert.Single(WhileOutputLocked(Sub() DueTick(f)))
            Assert.Equal("5", File.ReadAllText("w_db_Lastid.tis"))
            Assert.Equal(2, Poll(f).Count)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine8CollectsNewRowsOnce()
        CleanFolder()
        Dim t = Ago(10), e = Ago(9)
        NewMariaDb("r8", "CREATE TABLE cdr (ID INT, calldate DATETIME, callend DATETIME, duration INT, connect_duration INT, progress_time INT, first_rtp_time INT, caller VARCHAR(20), caller_domain VARCHAR(20), caller_reverse VARCHAR(20), callername VARCHAR(20), callername_reverse VARCHAR(20), called VARCHAR(20), called_domain VARCHAR(20), called_reverse VARCHAR(20), sipcallerip INT, sipcallerport INT, sipcalledip INT, sipcalledport INT, whohanged VARCHAR(10), bye INT, lastSIPresponse_id INT, lastSIPresponseNum INT, reason_sip_cause INT, reason_sip_text_id INT, reason_q850_cause INT, reason_q850_text_id INT, sighup INT, dscp INT);" &
                   "INSERT INTO cdr VALUES (10, '" & t & "', '" & e & "', 60, 50, 2, 3, '201', 'a.b', '102', 'Ann', 'nnA', '0400', 'c.d', '0040', 111, 5060, 222, 5061, 'caller''s', 1, 4, 200, 16, 5, 16, 6, 0, 46);")
        Dim f = Start(8, "r8", "cdr")
        Try
            Dim lines = Poll(f)
            Assert.Single(lines)
            ' sipcallerip 111 appears third, right after the two times, as well as in its own
            ' place; only this leading part of the line is checked.
            Assert.StartsWith(t & "," & e & ",111,60,50,2,3,201,a.b,102,Ann,nnA,0400,c.d,0040,111,5060,222,5061,callers,1,", lines(0))
            Assert.Equal("10", File.ReadAllText("w_db_Lastid.tis"))
            Assert.Single(Poll(f))
            ' This table's key column is ID, so the copy is keyed on ID.
            CopyRow("r8.cdr", "ID", 10, 11)
            Assert.Single(WhileOutputLocked(Sub() DueTick(f)))
            Assert.Equal("10", File.ReadAllText("w_db_Lastid.tis"))
            Assert.Equal(2, Poll(f).Count)
        Finally
            StopMain(f)
        End Try
    End Sub

    Private Const R12Table = "CREATE TABLE cdr (id INT, Datetime DATETIME, Src VARCHAR(20), Srcname VARCHAR(20), Dst VARCHAR(20), Dcontext VARCHAR(20), Srctrunk VARCHAR(20), Dsttrunk VARCHAR(20), Lastapp VARCHAR(20), Duration INT, ringduration INT, talkduration INT, Disposition VARCHAR(20), Amaflags INT, Calltype VARCHAR(10), Accountcode VARCHAR(10), uniqueid VARCHAR(40));"

    ''' <summary>
    ''' Computed once when the class is set up, so every row R12Row builds carries the same
    ''' Datetime.
    ''' </summary>
    Private Shared ReadOnly T12 As String = Ago(5)

    Private Shared Function R12Row(id As Integer, lastapp As String) As String
        ' The table name carries its database, so the statement runs both in NewMariaDb and in the
        ' later bare MariaDb call.
        Return "INSERT INTO r12.cdr VALUES (" & id & ", '" & T12 & "', '201', 'Ann', '0400', 'ctx', 't1', 't2', '" & lastapp & "', 60, 5, 55, 'ANSWERED', 3, 'out', 'acc', 'u" & id & "');"
    End Function

    <Fact>
    Public Sub Routine12StartsAtTheNewestRowAndWritesOnlyDial()
        CleanFolder()
        ' Two Dial rows already exist before the program starts.
        NewMariaDb("r12", R12Table & R12Row(1, "Dial") & R12Row(2, "Dial"))
        Dim f = Start(12, "r12", "cdr")
        Try
            ' The first poll runs with a refused login.
            f.TheConnection.password = "wrong"
            Assert.Empty(Poll(f))
            ' The failed poll writes no line, yet the stored watermark is no longer 0.
            Assert.NotEqual("0", File.ReadAllText("w_db_Lastid.tis"))
            f.TheConnection.password = "secret"
            ' Only row 2, the newest row at start, is written; row 1 never is.
            Assert.Equal({"2," & T12 & ",201,Ann,0400,ctx,t1,t2,Dial,60,5,55,ANSWERED,3,out,acc,u2,"}, Poll(f))
            ' Playback row 3 and Dial row 4 arrive together; only the Dial row is appended.
            MariaDb(R12Row(3, "Playback") & R12Row(4, "Dial"))
            Dim lines = Poll(f)
            Assert.Equal(2, lines.Count)
            Assert.StartsWith("4,", lines(1))
            ' The watermark moves to 4, past the skipped Playback row.
            Assert.Equal("4", File.ReadAllText("w_db_Lastid.tis"))
            ' A further poll adds nothing.
            Assert.Equal(2, Poll(f).Count)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine13StartsAtTheNewestRowAndJoinsTheClip()
        CleanFolder()
        Dim t = Ago(5)
        ' {0} takes the id and {1} the uid through String.Format below.
        Dim row = "INSERT INTO cdr_cleaned VALUES ({0}, '{1}', '" & t & "', '201', '*21#', 't1', 'Ann', 't2', 'Bob', 'f', '1', 'out', 'ANSWERED', 0, 60, 55, 5);"
        NewMariaDb("cdr", "CREATE TABLE cdr_cleaned (id INT, uid VARCHAR(20), Datetime DATETIME, src VARCHAR(20), dst VARCHAR(20), srctrunk VARCHAR(20), srcname VARCHAR(20), dsttrunk VARCHAR(20), dstname VARCHAR(20), call_flow VARCHAR(10), call_flow_number VARCHAR(10), Call_type VARCHAR(10), disposition VARCHAR(20), is_group INT, duration INT, talk_duration INT, Ring_duration INT);" &
                   "CREATE TABLE cdr_clip (uid VARCHAR(20), accountcode VARCHAR(10)); INSERT INTO cdr_clip VALUES ('u3', '7788');" & String.Format(row, 1, "u1") & String.Format(row, 2, "u3"))
        Dim f = Start(13, "cdr", "cdr_cleaned")
        Try
            ' Only row 2, the newest at start, is written; its uid u3 is joined to accountcode
            ' 7788, and # in the dialled digits becomes _.
            Assert.Equal({"2," & t & ",201,*21_,t1,Ann,t2,Bob,f,1,out,ANSWERED,0,60,55,5,u3,7788,"}, Poll(f))
            MariaDb("INSERT INTO cdr.cdr_cleaned VALUES (3, 'u9', '" & Ago(1) & "', '', '', '', '', '', '', '', '', '', '', 0, 1, 1, 0);")
            Dim lines = Poll(f)
            Assert.Equal(2, lines.Count)
            ' A uid with no cdr_clip row is written with 0000 as its accountcode.
            Assert.EndsWith(",u9,0000,", lines(1))
            Assert.Equal(2, Poll(f).Count)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub TenantListsKeepOnlyTheirCalls()
        CleanFolder()
        Dim t = Ago(20)
        ' Three calls whose tenant values are NULL, 3 and 5.
        NewMariaDb("r2", R2Table & "INSERT INTO cdr VALUES ('" & Ago(21) & "', '', '300', '0400', '', '', '', 'Dial', '', 45, 30, '', 3, '', 'u0', 'uf', NULL, 0, '')," &
                   "('" & t & "', '', '301', '0400', '', '', '', 'Dial', '', 45, 30, '', 3, '', 'u1', 'uf', 3, 1.20, '')," &
                   "('" & Ago(19) & "', '', '302', '0400', '', '', '', 'Dial', '', 45, 30, '', 3, '', 'u2', 'uf', 5, 2.00, '');")
        File.WriteAllText("w_db_Lastid.tis", Ago(60))
        ' With UseAllFields.txt holding 3 and Vital.txt present, only the tenant 3 call is
        ' written; its line carries tenant and bill amount but drops userfield and linkedid.
        File.WriteAllText("UseAllFields.txt", "3")
        File.WriteAllText("Vital.txt", "")
        Dim f = Start(2, "r2", "cdr")
        Try
            Assert.Equal({t & ",,301,0400,,,,Dial,,45,30,15,,3,,u1,3,1.20,"}, Poll(f))
        Finally
            StopMain(f)
        End Try

        ' The second half starts a fresh folder and program for routine 7, reusing f.
        CleanFolder()
        Dim rows = ""
        For Each client In {12, 13, 15}
            ' Each row uses the client number both as id and as client_client_ID, and the trailing
            ' comma is trimmed below.
            rows &= "(" & client & ", 'out', " & client & ", 4, 'C', '201', 'o', '', 2, '" & Ago(10) & "', '" & Ago(10) & "', 60, 'ANS', 0, '', '', '', 16),"
        Next
        NewMariaDb("r7", R7Table & "INSERT INTO calls VALUES " & rows.TrimEnd(","c) & ";")
        ' A quoted and a bare value are both accepted: clients 12 and 15 are kept, 13 is dropped.
        File.WriteAllText("UseAllFields.txt", "'12', 15")
        f = Start(7, "r7", "calls")
        Try
            Dim lines = Poll(f)
            Assert.Equal(2, lines.Count)
            Assert.Contains(",out,12,", lines(0))
            Assert.Contains(",out,15,", lines(1))
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub WrongPasswordWritesNothingAndKeepsTheWatermark()
        CleanFolder()
        ' A table with no rows is enough, since the login fails first.
        NewMariaDb("r3", "CREATE TABLE cdr (id INT);")
        File.WriteAllText("w_db_Lastid.tis", "5")
        Dim f = Start(3, "r3", "cdr")
        f.TheConnection.password = "wrong"
        Try
            Assert.Empty(Poll(f))
            ' The refused login leaves the watermark unchanged both in memory and in the file.
            Assert.Equal("5", f.TheConnection.LastCollectedValue)
            Assert.Equal("5", File.ReadAllText("w_db_Lastid.tis"))
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub NewTableCheckFollowsTheNewestCdrTable()
        CleanFolder()
        NewMariaDb("pbxnew", "CREATE TABLE cdr_a (id INT);")
        ' MariaDB records table creation times to the second, so the wait makes cdr_b clearly
        ' newer than cdr_a.
        Threading.Thread.Sleep(1100)
        MariaDb("CREATE TABLE pbxnew.cdr_b (id INT);")
        File.WriteAllText("w_includetablename.tis", "")
        WriteSettings(3, "3306", "pbxnew", "cdr_a", "calteren", "secret")
        Dim f = StartMain()
        Try
            ' Created only after start, so startup runs without it, while the explicit check below
            ' sees it and keeps cdr_a.
            File.WriteAllText("w_DontLookForNewTable.tis", "")
            CallPrivate(f, "CheckForNewTables")
            Assert.Equal("cdr_a", f.TheConnection.tablename)
            File.Delete("w_DontLookForNewTable.tis")
            ' With the file gone, the poll moves the program to the newest table and stores its
            ' name.
            Poll(f)
            Assert.Equal("cdr_b", File.ReadAllText("w_db_TableName.tis"))
            Assert.Equal("cdr_b", f.TheConnection.tablename)
        Finally
            StopMain(f)
        End Try
    End Sub

    ''' <summary>The connections MariaDB holds open for the user calteren.</summary>
    Private Shared Function ServerConnections() As Integer
        ' -N drops the column header, so standard output is the bare count.
        Dim psi As New ProcessStartInfo("mariadb", "-N -e ""SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE USER = 'calteren'""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(psi)
            ' All output is read before waiting for exit, so a full pipe cannot stall the child
            ' process.
            Dim count = CInt(p.StandardOutput.ReadToEnd().Trim())
            p.WaitForExit()
            Return count
        End Using
    End Function

    <Fact>
    Public Sub DebugWindowShowsTableRowsAndBuffer()
        CleanFolder()
        NewMariaDb("r1", R1Table & "INSERT INTO cdr VALUES (1, 1, '" & Ago(30) & "', '', '201', '', '', '', '', 'Dial', '', 9, 9, '', '', '', '', 'u1')," &
                   "(2, 2, '" & Ago(20) & "', '', '202', '', '', '', '', 'Dial', '', 9, 9, '', '', '', '', 'u2'), (3, 3, '" & Ago(10) & "', '', '203', '', '', '', '', 'Dial', '', 9, 9, '', '', '', '', 'u3');")
        File.WriteAllText("w_db_Lastid.tis", Ago(60))
        File.WriteAllText("MustUseDebug.tis", "")
        Dim f = Start(1, "r1", "cdr")
        Dim d = DefaultForm("frmDebug")
        Try
            Poll(f)
            CallPrivate(f, "DebugToolStripMenuItem_Click", f, EventArgs.Empty)
            Assert.True(CType(GetPrivate(f, "DebugToolStripMenuItem"), ToolStripMenuItem).Available)
            Assert.True(File.Exists(Path.Combine(Dir, "w_db_debug.txt")))
            ' Limits the grid to 2 rows ordered by date-time; the direction button puts the newest
            ' first, so the first cell is id 3.
            CType(GetPrivate(d, "NumericUpDown1"), NumericUpDown).Value = 2
            CType(GetPrivate(d, "rdoDateTime"), RadioButton).Checked = True
            CType(GetPrivate(d, "btnDirection"), Button).PerformClick()
            CallPrivate(d, "GetData")
            Dim grid = CType(GetPrivate(d, "dgvDatabase"), DataGridView)
            ' DataGridView adds a blank new-row line when AllowUserToAddRows is on, so that line
            ' is not counted.
            Assert.Equal(2, grid.Rows.Count - If(grid.AllowUserToAddRows, 1, 0))
            Assert.Equal("3", grid.Rows(0).Cells(0).Value)
            ' The buffer list shows all three lines the poll collected.
            Assert.Equal(3, CType(GetPrivate(d, "lstbuffer"), ListBox).Items.Count)
            CType(GetPrivate(d, "CheckBox1"), CheckBox).Checked = True
            Assert.True(CType(GetPrivate(d, "tmrRefresh"), Timer).Enabled)
            ' A query that fails after the connection opened leaves no connection open at each refresh.
            CType(GetPrivate(d, "CheckBox1"), CheckBox).Checked = False
            ' A table that does not exist makes the query fail after the connection has opened.
            f.TheConnection.tablename = "missing"
            Dim before = ServerConnections()
            For n = 1 To 3
                CallPrivate(d, "GetData")
            Next
            ' The range allows one connection that the pool may keep, but not one per refresh.
            Assert.InRange(ServerConnections() - before, 0, 1)
        Finally
            ' The debug form is disposed before the main program is stopped.
            d.Dispose()
            StopMain(f)
        End Try
    End Sub
End Class

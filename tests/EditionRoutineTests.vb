''' <summary>
''' Routines 5, 6 and 9 (MariaDB) and 10 (PostgreSQL) run only behind the edition check
''' (ALBEDEX_LCU.exe). Each is tried behind it: settings are read from files as at the start, then
''' the routine's own function is called.
''' </summary>
Public Class EditionRoutineTests
    ''' <summary>
    ''' Routine 5's table, with columns in the order R5Row supplies its values, ending with tenant
    ''' and billamount.
    ''' </summary>
    Private Const R5Table = "CREATE TABLE cdr (AcctId INT, calldate DATETIME, clid VARCHAR(40), src VARCHAR(20), dst VARCHAR(20), dcontext VARCHAR(20), channel VARCHAR(20), dstchannel VARCHAR(20), lastapp VARCHAR(20), lastdata VARCHAR(20), duration INT, billsec INT, disposition VARCHAR(20), amaflags INT, accountcode VARCHAR(20), uniqueid VARCHAR(40), userfield VARCHAR(20), tenant INT, billamount DECIMAL(8,2));"

    ''' <summary>
    ''' The id sets the seconds of calldate through id Mod 10 and the uniqueid as "u" plus the id,
    ''' so 101 becomes second 01 and u101; the tenant fills the tenant column.
    ''' </summary>
    Private Shared Function R5Row(id As Integer, tenant As Integer) As String
        Return "INSERT INTO r5.cdr VALUES (" & id & ", '2026-03-01 10:00:0" & (id Mod 10) & "', 'Ann', '301', '0400', 'ctx', 'SIP/1', 'SIP/2', 'Dial', 'x', 45, 30, 'ANSWERED', 3, 'acc', 'u" & id & "', 'uf', " & tenant & ", 1.20);"
    End Function

    ''' <summary>
    ''' Writes the settings for the routine with the database user that NewMariaDb and NewFusionDb
    ''' create, then starts the form the way the program's start does.
    ''' </summary>
    Private Shared Function Start(routine As Integer, port As String, db As String, table As String) As CalteRen.frmMain
        WriteSettings(routine, port, db, table, "calteren", "secret")
        Return StartMain()
    End Function

    ''' <summary>
    ''' Calls the routine's function directly, without the tick or the edition check, and returns
    ''' every line collected so far, so counts include the lines from earlier runs.
    ''' </summary>
    Private Shared Function Run(f As CalteRen.frmMain, routine As Integer) As List(Of String)
        CallPrivate(f, "GoAndCheckForData_Routine" & routine)
        Return Collected()
    End Function

    <Fact>
    Public Sub WithoutTheEditionFileTheTickRefusesTheRoutine()
        CleanFolder()
        NewMariaDb("r5", R5Table & R5Row(101, 3))
        File.WriteAllText("UseAllFields.txt", "")
        File.WriteAllText("MustUseDebug.tis", "")
        Dim f = Start(5, "3306", "r5", "cdr")
        Try
            ' Poll runs a due tick with a valid heartbeat; without the edition file no line is
            ' written, and because MustUseDebug.tis is present the refusal is expected in
            ' w_db_debug.txt.
            Assert.Empty(Poll(f))
            Assert.Contains("Cannot run this routine on Dranolia Desktop", File.ReadAllText(Path.Combine(Dir, "w_db_debug.txt")))
            ' Routine 4 with Windows authentication, as Settings saves it, reaches the same check.
            File.Delete(Path.Combine(Dir, "w_db_debug.txt"))
            f.TheConnection.routinenumber = 4
            f.TheConnection.UseWinAuth = True
            f.TheConnection.UserName = ""
            f.TheConnection.password = ""
            ' The debug file was deleted just before, so this message must come from the second
            ' tick.
            Assert.Empty(Poll(f))
            Assert.Contains("Cannot run this routine on Dranolia Desktop", File.ReadAllText(Path.Combine(Dir, "w_db_debug.txt")))
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine5CollectsAboveTheWatermarkWithGmtCorrection()
        CleanFolder()
        ' Three rows lie above the watermark of 100, with tenants 3, 5 and 7; UseAllFields.txt
        ' lists only 3 and 7, so row 102 is skipped.
        NewMariaDb("r5", R5Table & R5Row(101, 3) & R5Row(102, 5) & R5Row(103, 7))
        File.WriteAllText("w_db_Lastid.tis", "100")
        File.WriteAllText("UseAllFields.txt", "3,7")
        Dim f = Start(5, "3306", "r5", "cdr")
        ' A GMT correction of 2 moves each call time two hours later in the output, from 10:00 to
        ' 12:00.
        f.TheConnection.GMTCorrect = 2
        Try
            ' In each line the value after duration 45 and billsec 30 is their difference, 15, and
            ' the lastdata value is left out.
            Assert.Equal({"2026-03-01 12:00:01,Ann,301,0400,ctx,SIP/1,SIP/2,Dial,45,30,15,ANSWERED,3,acc,u101,uf,3,1.20,",
                          "2026-03-01 12:00:03,Ann,301,0400,ctx,SIP/1,SIP/2,Dial,45,30,15,ANSWERED,3,acc,u103,uf,7,1.20,"}, Run(f, 5))
            ' The watermark becomes the highest id that was read, 103.
            Assert.Equal("103", File.ReadAllText("w_db_Lastid.tis"))
            ' Only row 104 lies above 103, so the second run adds one line to the two already
            ' collected.
            MariaDb(R5Row(104, 7))
            Dim lines = Run(f, 5)
            Assert.Equal(3, lines.Count)
            Assert.Contains(",u104,", lines(2))
        Finally
            StopMain(f)
        End Try
    End Sub

    Private Shared Function R6Row(seq As Integer, tenant As String, result As String) As String
        Return "INSERT INTO r6.calls VALUES ('" & tenant & "', " & seq & ", 1, 'in', 'v', 'u1', '" & result & "', NULL, 16, 'a', 'p1', '*21#', '0400', '201', 'Ann', '201', '2026-03-01 10:00:00', NULL, '2026-03-01 10:01:00', '2026-03-01 10:01:05', " & seq & ");"
    End Function

    <Fact>
    Public Sub Routine6CountsEachCallOnceAndRereadsFiveBack()
        CleanFolder()
        ' The first row has only c_id and Man_seq, both 0, and a null tenant, so the filter for t1
        ' in UseAllFields.txt leaves it out together with the t2 row.
        NewMariaDb("r6", "CREATE TABLE calls (c_tenant_id VARCHAR(10), c_id INT, c_seq INT, c_direction VARCHAR(5), c_type VARCHAR(5), c_pbxuser VARCHAR(10), c_result VARCHAR(10), c_rescode INT, c_q850code INT, c_ars VARCHAR(5), c_phoneid VARCHAR(10), c_number VARCHAR(20), c_real_number VARCHAR(20), c_pbx_number VARCHAR(20), c_user VARCHAR(20), c_real_pbx_number VARCHAR(20), c_start DATETIME, c_start_talking DATETIME, c_end DATETIME, InsertedDateTime DATETIME, Man_seq INT);" &
                   "INSERT INTO r6.calls (c_id, Man_seq) VALUES (0, 0);" & R6Row(1, "t1", "ok") & R6Row(2, "t2", "ok") & R6Row(3, "t1", "ok"))
        File.WriteAllText("UseAllFields.txt", "t1")
        Dim f = Start(6, "3307", "r6", "calls")
        Try
            ' Nothing listens on the port set: the routine reads nothing.
            Assert.Empty(Run(f, 6))
            f.TheConnection.Port = "3306"
            ' The '#' in the number comes out as '_', and null columns are written as ISDBNULL.
            Assert.Equal({"t1,1,1,in,v,u1,ok,a,16,ISDBNULL,p1,*21_,0400,201,Ann,201,2026-03-01 10:00:00,ISDBNULL,2026-03-01 10:01:00,2026-03-01 10:01:05,1,",
                          "t1,3,1,in,v,u1,ok,a,16,ISDBNULL,p1,*21_,0400,201,Ann,201,2026-03-01 10:00:00,ISDBNULL,2026-03-01 10:01:00,2026-03-01 10:01:05,3,"}, Run(f, 6))
            Assert.Equal(2D, f.TheConnection.CallCount)
            ' The saved value is five below the last Man_seq read, 3 − 5 = −2, so the next run
            ' reads these rows again.
            Assert.Equal("-2", f.TheConnection.LastCollectedValue)
            ' Rows read again without changes are neither written nor counted a second time.
            Assert.Equal(2, Run(f, 6).Count)
            Assert.Equal(2D, f.TheConnection.CallCount)
            ' A changed row inside the reread range is written again and counted, which gives
            ' three lines and a count of 3.
            MariaDb("UPDATE r6.calls SET c_result = 'changed' WHERE Man_seq = 3;")
            Dim lines = Run(f, 6)
            Assert.Equal(3, lines.Count)
            Assert.Contains(",changed,", lines(2))
            Assert.Equal(3D, f.TheConnection.CallCount)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub Routine9CollectsAboveTheWatermark()
        CleanFolder()
        ' The call time is ten minutes ago, formatted the way the database column stores it.
        Dim t = Ago(10)
        NewMariaDb("r9", "CREATE TABLE calls (unique_id INT, starttime DATETIME, ext VARCHAR(10), number VARCHAR(20), call_duration INT, ans_curation INT, call_direction VARCHAR(5));" &
                   "INSERT INTO calls VALUES (7, '" & t & "', '201', '0400', 60, 50, 'out');")
        Dim f = Start(9, "3306", "r9", "calls")
        Try
            Assert.Equal({t & ",201,0400,60,50,out,"}, Run(f, 9))
            Assert.Equal("7", File.ReadAllText("w_db_Lastid.tis"))
            MariaDb("INSERT INTO r9.calls VALUES (8, '" & t & "', '202', '0401', 5, 0, 'in');")
            ' While another stream holds the output file, the new row yields no new line and the
            ' watermark stays at 7, so the next run still collects row 8.
            Assert.Single(WhileOutputLocked(Sub() CallPrivate(f, "GoAndCheckForData_Routine9")))
            Assert.Equal("7", f.TheConnection.LastCollectedValue)
            Assert.Equal({t & ",201,0400,60,50,out,", t & ",202,0401,5,0,in,"}, Run(f, 9))
        Finally
            StopMain(f)
        End Try
    End Sub

    ''' <summary>Makes the PostgreSQL role calteren anew, with its own database holding schema fpbx and its call table.</summary>
    Private Shared RoleMade As Boolean

    ''' <summary>
    ''' RoleMade is shared, so the role and its database are dropped and made once per test run;
    ''' later calls only rebuild the schema and its table.
    ''' </summary>
    Private Shared Sub NewFusionDb(rows As String)
        If Not RoleMade Then Postgres("postgres", "DROP DATABASE IF EXISTS calteren WITH (FORCE); DROP ROLE IF EXISTS calteren; CREATE ROLE calteren LOGIN PASSWORD 'secret'; CREATE DATABASE calteren OWNER calteren;")
        RoleMade = True
        ' The grants follow CREATE TABLE because GRANT ON ALL TABLES covers only tables that
        ' already exist.
        Postgres("calteren", "DROP SCHEMA IF EXISTS fpbx CASCADE; CREATE SCHEMA fpbx; CREATE TABLE fpbx.v_xml_cdr (end_epoch BIGINT, domain_name TEXT, accountcode TEXT, direction TEXT, caller_id_number TEXT, destination_number TEXT, end_stamp TEXT, duration INT, billsec INT, leg TEXT, pin_number TEXT);" &
                 "GRANT USAGE ON SCHEMA fpbx TO calteren; GRANT SELECT ON ALL TABLES IN SCHEMA fpbx TO calteren; INSERT INTO fpbx.v_xml_cdr VALUES " & rows & ";")
    End Sub

    <Fact>
    Public Sub Routine10CollectsFromPostgreSql()
        CleanFolder()
        NewFusionDb("(1700000001, 'a.example', NULL, 'outbound', '201', '0400', '2026-03-01 10:00:00', 60, 50, 'a', '99')")
        File.WriteAllText("UseAllFields.txt", "")
        Dim f = Start(10, "5432", "fpbx", "v_xml_cdr")
        ' A GMT correction of −1 moves end_stamp back one hour, and pin_number is left out because
        ' AddPinNum.txt is absent.
        f.TheConnection.GMTCorrect = -1
        Try
            Assert.Equal({"1700000001,a.example,ISDBNULL,outbound,201,0400,2026-03-01 09:00:00,60,50,a,"}, Run(f, 10))
            ' The watermark is the end_epoch of the last row read.
            Assert.Equal("1700000001", File.ReadAllText("w_db_Lastid.tis"))
            ' Nothing lies above the watermark, so the rerun adds no line.
            Assert.Single(Run(f, 10))
            Postgres("calteren", "INSERT INTO fpbx.v_xml_cdr VALUES (1700000002, 'a.example', NULL, 'inbound', '202', '0400', '2026-03-01 11:00:00', 6, 5, 'a', '99');")
            ' As with routine 9, a locked output file writes nothing and keeps the watermark, so
            ' the next run picks up the new row.
            Assert.Single(WhileOutputLocked(Sub() CallPrivate(f, "GoAndCheckForData_Routine10")))
            Assert.Equal("1700000001", f.TheConnection.LastCollectedValue)
            Assert.Equal(2, Run(f, 10).Count)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub DomainListAndPinNumber()
        CleanFolder()
        NewFusionDb("(1700000001, 'a.example', 'x', 'in', '201', '0400', '2026-03-01 10:00:00', 60, 50, 'a', '99'), (1700000002, 'b.example', 'x', 'in', '202', '0400', '2026-03-01 10:00:00', 60, 50, 'a', '98')")
        ' The domain list is written with SQL quotes, so only b.example's row is read, and
        ' AddPinNum.txt appends its pin number, 98.
        File.WriteAllText("UseAllFields.txt", "'b.example'")
        File.WriteAllText("AddPinNum.txt", "")
        Dim f = Start(10, "5432", "fpbx", "v_xml_cdr")
        Try
            Assert.Equal({"1700000002,b.example,x,in,202,0400,2026-03-01 10:00:00,60,50,a,98,"}, Run(f, 10))
        Finally
            StopMain(f)
        End Try
    End Sub
End Class

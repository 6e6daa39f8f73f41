' Pulls call detail records newer than a stored timestamp from a MySQL table, turns each row into
' one comma-separated line appended to w_db_DatabaseCDR.tmp, and returns how many rows the query
' found. Marker files in the working folder switch on optional columns, tenant filtering and
' do-not-disturb tracking. Each marker is checked with a fresh file-system call, so the same
' markers must be present when the query is built and when rows are read, because row handling
' reads columns the query selects only under those markers. TheConnection.LastCollectedValue is
' both the query's lower bound and the value moved forward, while Checklist_Working keeps recently
' written records so the re-read window does not write them twice. GetDndEventFilePath maps a
' source number to its file under DND_EVENTS.
Imports MySql.Data.MySqlClient
Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Returns the number of rows fetched, not the number written, so rows skipped for tenant, DND
    ''' or duplicates still count. A failure while connecting, or while walking the rows outside the
    ''' per-row Try, returns 0.
    ''' </summary>
    Private Function GoAndCheckForData_Routine2() As Integer
        Dim counter As Integer = 0
        ' brkLine collects one record's fields joined by '#', and later becomes the
        ' comma-separated output line.
        Dim brkLine As String = ""
        Dim SQL As String = ""


        ' These are created up front; ds ends up holding the single table GetDataFromPBX, which
        ' the loop also reads through Tables(0).
        Dim conn As New MySqlConnection
        Dim comm As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        ' Set to True only when both marker files exist; DNDOn and DNDOff then hold the codes
        ' searched for in each row's dst.
        Dim CheckForDNDEvents As Boolean = False

        Dim DNDOn As String = ""
        Dim DNDOff As String = ""

        ' DND tracking runs only when both marker files exist. Their trimmed contents are matched
        ' as substrings of dst; a file that holds no code uses the default code.
        If My.Computer.FileSystem.FileExists("w_DND_On.tis") And My.Computer.FileSystem.FileExists("w_DND_OFF.tis") Then
            Try
                ' Each code is read in its own Try, so an unreadable file falls back to its
                ' default without affecting the other code. The inner existence check covers a
                ' file removed after the outer test.
                If My.Computer.FileSystem.FileExists("w_DND_On.tis") Then
                    DNDOn = My.Computer.FileSystem.ReadAllText("w_DND_On.tis").Trim
                    If DNDOn = "" Then DNDOn = "*74"
                Else
                    DNDOn = "*74"
                End If

            Catch ex As Exception
                DNDOn = "*74"
            End Try
            Try
                If My.Computer.FileSystem.FileExists("w_DND_OFF.tis") Then
                    DNDOff = My.Computer.FileSystem.ReadAllText("w_DND_OFF.tis").Trim
                    If DNDOff = "" Then DNDOff = "*074"
                Else
                    DNDOff = "*074"

                End If
            Catch ex As Exception
                DNDOff = "*074"
            End Try
            CheckForDNDEvents = True
        Else
            CheckForDNDEvents = False
        End If


        'Check if the date of the the records is valid.
        Try
            ' Replaces the stored lower bound when it cannot serve as a date: the first four
            ' characters must be numeric, and -1, 0 and blank values are rejected. A null value
            ' throws at Trim and lands in the Catch, which applies the same reset.
            If IsNumeric(Mid(TheConnection.LastCollectedValue, 1, 4)) = False Or TheConnection.LastCollectedValue = "-1" Or TheConnection.LastCollectedValue = "0" Or TheConnection.LastCollectedValue.Trim() = "" Then
                WriteToDebug("Last Value is Not numeric")
                ' The fallback uses the same yyyy-MM-dd HH:mm:ss text that ParseExact expects
                ' later and that the eight-hour rewind writes back.
                TheConnection.LastCollectedValue = Now.AddHours(-8).ToString("yyyy-MM-dd HH:mm:ss")
                WriteToDebug("Last Value is set to now=" & TheConnection.LastCollectedValue)

            End If


        Catch ex As Exception
            TheConnection.LastCollectedValue = Now.AddHours(-8).ToString("yyyy-MM-dd HH:mm:ss")
        End Try


        WriteToDebug("Starting 2")


        ' DATE_FORMAT returns calldate as fixed-width text, so the row loop can cut year, month,
        ' day, hour, minute and second at characters 1, 6, 9, 12, 15 and 18.
        SQL = "SELECT DATE_FORMAT(calldate,'%Y-%m-%d %H:%i:%S') calldate,clid,src,dst,dcontext,channel,dstchannel,lastapp,"
        SQL &= "lastdata,duration,billsec,disposition,amaflags,accountcode,"
        SQL &= "uniqueid "

        ' Optional columns are added in the same order, and under the same marker files, that the
        ' row loop reads them: userfield unless Vital.txt exists, tenant and billamount with
        ' UseAllFields.txt, and linkedid with BICOM.txt.
        If My.Computer.FileSystem.FileExists("Vital.txt") = False Then SQL &= ",userfield "
        If My.Computer.FileSystem.FileExists("UseAllFields.txt") Then
            WriteToDebug("1UAF -Using all fields was found")
            SQL &= ",tenant,billamount "
        End If

        If My.Computer.FileSystem.FileExists("BICOM.txt") Then
            WriteToDebug("1UAF2 -Using all fields was found BICOM")
            SQL &= ",linkedid "
        End If
        ' Database and table names are quoted with backticks, and any backtick inside a name is
        ' doubled so the name cannot close the identifier early.
        SQL &= "FROM `" & TheConnection.dbName.ToString().Replace("`", "``") & "`.`" & TheConnection.tablename.ToString().Replace("`", "``") & "` "

        ' The lower bound is passed as a parameter. Because the test is >=, the row at exactly the
        ' stored time is fetched again, and the duplicate check absorbs it.
        SQL &= "Where calldate >= @LastCollected "
        SQL &= " order by calldate "

        WriteToDebug("SQL:" & SQL)

        Dim ConnectionTimeOut As Integer

        ' The connect timeout is fixed at 90 seconds here. ConnectionTimeOut below sets only the
        ' command timeout, although the status text presents it as the wait.
        Dim ConnString As String = "Server='" & TheConnection.IPAddress.ToString() & "'; Port=" & TheConnection.Port.ToString() & "; Database=" & TheConnection.dbName.ToString() & "; Uid=" & TheConnection.UserName.ToString() & "; Pwd=" & TheConnection.password.ToString() & "; Connection Timeout=90; "
        conn.ConnectionString = ConnString
        ' On every call, appends the connection string to w_Connectionstring.txt, with the exact
        ' 'Pwd=<password>;' segment replaced by asterisks.
        My.Computer.FileSystem.WriteAllText("w_Connectionstring.txt", "Connect:" & ConnString.Replace("Pwd=" & TheConnection.password.ToString() & ";", "Pwd=****;") & vbCrLf, True)

        comm.CommandText = SQL
        comm.Parameters.AddWithValue("@LastCollected", TheConnection.LastCollectedValue.ToString())
        ' The command timeout defaults to 15 seconds, and SQLConnection.txt can supply another
        ' whole number of seconds. Example: a file holding ' 45 ' trims to 45. Text that CInt
        ' cannot convert, or an empty file, keeps 15.
        ConnectionTimeOut = 15
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim tst As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            tst = tst.TrimStart().TrimEnd()
            If tst = "" Then
                comm.CommandTimeout = ConnectionTimeOut
            Else
                Try
                    ConnectionTimeOut = CInt(tst)
                Catch ex As Exception

                End Try
                comm.CommandTimeout = ConnectionTimeOut
            End If
        Else
            comm.CommandTimeout = ConnectionTimeOut
        End If

        comm.Connection = conn

        ' The adapter runs the command on the connection opened just before Fill.
        da.SelectCommand = comm

        Try
            UpdateScreenText("Connecting (Please wait about " & ConnectionTimeOut.ToString & " sec)...", False)
            ' Fill loads every matching row into GetDataFromPBX before any row is processed. On
            ' any failure the connection is closed and 0 is returned, and LastCollectedValue keeps
            ' whatever value it had before the query.
            conn.Open()
            da.Fill(ds, "GetDataFromPBX")
            conn.Close()
            ' Runs on the whole table before any row is joined with '#' below.
            ReplaceHashInValues(ds.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", False)
        Catch ex As Exception
            conn.Close()
            UpdateScreenText("Problem getting data from MyPBX - Routine 2" & vbCrLf & "Full Exception -> " & ex.Message, True)
            Return 0
        End Try

        Try

            If ds.Tables("GetDataFromPBX").Rows.Count > 0 Then


                ' The tenant list is the contents of UseAllFields.txt, read as comma-separated
                ' integers. Example: '3, 7' yields 3 and 7. A value CInt cannot read stops the
                ' loop and keeps the tenants added before it. An empty file leaves the list empty,
                ' so every row is then skipped.
                Dim AllowedTenents As New List(Of Integer)
                If My.Computer.FileSystem.FileExists("UseAllFields.txt") Then

                    WriteToDebug("2UAF - Getting Tenent List")
                    Dim Tenents As String = ""
                    Tenents = My.Computer.FileSystem.ReadAllText("UseAllFields.txt", System.Text.Encoding.ASCII).Trim
                    WriteToDebug("2UAF - Tenent List=" & Tenents)
                    If Tenents.Trim() <> "" Then
                        Try
                            Dim ArrofTenents() As String = Tenents.Split(","c)

                            If UBound(ArrofTenents) >= 0 Then
                                For PosWork As Integer = 0 To UBound(ArrofTenents)
                                    AllowedTenents.Add(CInt(ArrofTenents(PosWork).Trim()))

                                    WriteToDebug("3UAF - Tenent " & PosWork.ToString & "=" & ArrofTenents(PosWork).Trim())
                                Next
                            End If
                        Catch ex As Exception
                            WriteToDebug("3UAF - Problem = " & ex.Message)
                        End Try

                    End If
                Else
                    WriteToDebug("No UseAllFields.txt file to reference 1")
                End If

                counter = ds.Tables("GetDataFromPBX").Rows.Count
                WriteToDebug("Found:" & counter.ToString())
                UpdateScreenText("Found " & counter.ToString() & " calls", True)
                ' Rows are handled in calldate order, as the query sorts them, and each row builds
                ' brkLine from scratch.
                For PosCounter As Integer = 0 To counter - 1
                    WriteToDebug("Checking " & PosCounter.ToString & " of " & counter.ToString())
                    Dim AllowedToprocess As Boolean = True
                    Dim CanProcessRecord As Boolean = True
                    brkLine = ""
                    ' A row whose tenant is not listed, or is null, is skipped before any output is
                    ' built.
                    If My.Computer.FileSystem.FileExists("UseAllFields.txt") Then

                        WriteToDebug("01UAF - Allowed Tenent Started")
                        Dim TenentInCDR As Integer = -1
                        If Not IsDBNull(ds.Tables(0).Rows(PosCounter).Item("tenant")) Then TenentInCDR = CInt(ds.Tables(0).Rows(PosCounter).Item("tenant"))
                        WriteToDebug("02UAF - Checking Tenent:" & TenentInCDR.ToString)
                        If AllowedTenents.IndexOf(TenentInCDR) >= 0 Then
                            WriteToDebug("03UAF - Found Tenent")
                        Else
                            WriteToDebug("04UAF - No Match")
                            AllowedToprocess = False
                        End If
                    Else
                        WriteToDebug("No UseAllFields.txt file to reference 2")
                    End If

                    If AllowedToprocess = True Then
                        WriteToDebug("05UAF - Moving on")
                        ' Any exception from here to the end of the row's work is swallowed, so
                        ' the failing row is dropped and the loop moves on.
                        Try

                            'Check the DateTime
                            Dim ThisDateTime As New DateTime
                            Try
                                ' ThisDateTime starts as the stored lower bound, and the row's own
                                ' calldate replaces it below. If that parse fails, it keeps this
                                ' value, which then stamps the duplicate entry and drives the
                                ' rewind.
                                ThisDateTime = DateTime.ParseExact(TheConnection.LastCollectedValue, "yyyy-MM-dd HH:mm:ss", Nothing)

                                WriteToDebug("Last Collected DT= " & ThisDateTime.ToString)

                            Catch ex As Exception
                                WriteToDebug("Prob converting dt = " & TheConnection.LastCollectedValue.ToString())
                                ' When the stored value does not match that exact pattern, the
                                ' current time is used instead, cut to whole seconds by the round
                                ' trip through text.
                                ThisDateTime = CDate(Now.ToString("yyyy-MM-dd HH:mm:ss"))
                            End Try

                            Try

                                'If so then currect hours
                                Dim MySQLDateTime As String = ds.Tables(0).Rows(PosCounter).Item("calldate").ToString()
                                WriteToDebug("Call Datetime " & MySQLDateTime)
                                ' Builds the call time from fixed positions in the DATE_FORMAT
                                ' text. Characters 12-13 give the hour and 18-19 give the seconds.
                                ' Any non-numeric slice throws and sends the row to the Catch,
                                ' which writes the raw calldate text instead.
                                Dim TmpNewDataDate As New DateTime(CInt(Mid(MySQLDateTime, 1, 4)), CInt(Mid(MySQLDateTime, 6, 2)), CInt(Mid(MySQLDateTime, 9, 2)), CInt(Mid(MySQLDateTime, 12, 2)), CInt(Mid(MySQLDateTime, 15, 2)), CInt(Mid(MySQLDateTime, 18, 2)))
                                If MySQLDateTime.Contains("PM") Then
                                    WriteToDebug("There is PM")
                                    If TmpNewDataDate.Hour > 12 Then
                                        'Do nothing
                                    Else
                                        TmpNewDataDate.AddHours(12)
                                    End If


                                Else
                                    WriteToDebug("No PM")

                                End If



                                ThisDateTime = TmpNewDataDate
                                ' The reformatted call time becomes the first field. On failure,
                                ' the raw text or Unknown_Date_Time takes its place, so the field
                                ' count stays the same.
                                brkLine &= ThisDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                WriteToDebug("Updated Last Collected DT= " & brkLine.ToString)

                            Catch ex As Exception
                                WriteToDebug("Caught Datetime prob")

                                Try
                                    brkLine &= (ds.Tables(0).Rows(PosCounter).Item("calldate").ToString()).TrimStart().TrimEnd() & "#"
                                Catch ex2 As Exception
                                    brkLine = brkLine & "Unknown_Date_Time#"
                                End Try
                            End Try
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("clid").ToString() & "#"


                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("src").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("dst").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("dcontext").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("channel").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("dstchannel").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("lastapp").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("lastdata").ToString() & "#"
                            ' Ring time is duration minus billsec. Example: duration 30 and
                            ' billsec 18 give 12, which is written after billsec. A null or
                            ' non-numeric value in either column throws and drops the row.
                            Dim ringtime As Integer = CInt(ds.Tables(0).Rows(PosCounter).Item("duration").ToString()) - CInt(ds.Tables(0).Rows(PosCounter).Item("billsec").ToString())
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("duration").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("billsec").ToString() & "#"

                            brkLine &= ringtime.ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("disposition").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("amaflags").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("accountcode").ToString() & "#"
                            brkLine &= ds.Tables(0).Rows(PosCounter).Item("uniqueid").ToString() & "#"
                            ' The field order here must match the SELECT list, and the optional
                            ' fields follow the same marker files as the query.
                            If My.Computer.FileSystem.FileExists("Vital.txt") = False Then brkLine &= ds.Tables(0).Rows(PosCounter).Item("userfield").ToString() & "#"

                            ' Unlike AllowedToprocess, this flag gates only the final write.
                            ' Without UseAllFields.txt it stays True.
                            Dim TenentAllowed As Boolean = True
                            If My.Computer.FileSystem.FileExists("UseAllFields.txt") Then
                                WriteToDebug("4UAF - Allowed Tenent Started")
                                TenentAllowed = False
                                brkLine &= ds.Tables(0).Rows(PosCounter).Item("tenant").ToString() & "#"
                                brkLine &= ds.Tables(0).Rows(PosCounter).Item("billamount").ToString() & "#"
                                Dim TenentInCDR As Integer = -1
                                TenentInCDR = CInt(ds.Tables(0).Rows(PosCounter).Item("tenant"))
                                WriteToDebug("4UAF - Checking Tenent:" & TenentInCDR.ToString)
                                If AllowedTenents.IndexOf(TenentInCDR) >= 0 Then
                                    WriteToDebug("4UAF - Found Tenent")
                                    TenentAllowed = True
                                Else
                                    WriteToDebug("4UAF - No Match")
                                End If
                            Else
                                WriteToDebug("No UseAllFields.txt file to reference 3")
                            End If

                            If My.Computer.FileSystem.FileExists("BICOM.txt") Then
                                WriteToDebug("4UAF BC - Getting linkedid")
                                brkLine &= ds.Tables(0).Rows(PosCounter).Item("linkedid").ToString() & "#"

                            Else
                                WriteToDebug("No BiCom.txt file to reference")
                            End If

                            ' Commas are removed from field values before the '#' separators
                            ' become commas, so a value cannot add a column. Example: 'Sales,
                            ' East' becomes 'Sales East'. Line breaks are stripped, CR-LF pairs
                            ' first, so each record stays on one line.
                            brkLine = brkLine.Replace(",", "")
                            brkLine = brkLine.Replace(vbCr & vbLf, "")
                            brkLine = brkLine.Replace(vbCr, "")
                            brkLine = brkLine.Replace(vbLf, "")
                            brkLine = brkLine.Replace("#", ",")

                            WriteToDebug("Complete Call Rec=" & brkLine)
                            ' A dst containing the on code stores the call time in the caller's
                            ' file and suppresses the record. A dst containing the off code reads
                            ' and deletes that file and appends the elapsed seconds. A dst
                            ' matching both codes takes both paths and ends writable.
                            If CheckForDNDEvents = True Then
                                If ds.Tables(0).Rows(PosCounter).Item("dst").ToString.Contains(DNDOn) Or ds.Tables(0).Rows(PosCounter).Item("dst").ToString.Contains(DNDOff) Then
                                    WriteToDebug("Checking DND events")
                                    If ds.Tables(0).Rows(PosCounter).Item("dst").ToString.Contains(DNDOn) Then

                                        If My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\DND_EVENTS\") = False Then _
                                            My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\DND_EVENTS\")

                                        ' The src value selects DND_EVENTS\<src>.txt. A src that
                                        ' would resolve outside that folder gives Nothing, so no
                                        ' file is written, but the record is still suppressed.
                                        Dim fp As String = GetDndEventFilePath(ds.Tables(0).Rows(PosCounter).Item("src").ToString)
                                        If fp IsNot Nothing Then
                                            ' Overwrites any earlier on time for the same source,
                                            ' so only the latest on event pairs with the next off
                                            ' event.
                                            My.Computer.FileSystem.WriteAllText(fp, ThisDateTime.ToString("yyyy-MM-dd HH:mm:ss"), False)
                                        End If
                                        CanProcessRecord = False ' Don't write the write info
                                    End If

                                    If ds.Tables(0).Rows(PosCounter).Item("dst").ToString.Contains(DNDOff) Then
                                        Dim PrevDateTime As String = ""
                                        Dim DiffBetweenOnOff As TimeSpan
                                        Dim fp As String = GetDndEventFilePath(ds.Tables(0).Rows(PosCounter).Item("src").ToString)
                                        ' The file is deleted after reading, so each stored on
                                        ' time pairs with at most one off event. A failed delete
                                        ' is ignored.
                                        If fp IsNot Nothing AndAlso My.Computer.FileSystem.FileExists(fp) Then
                                            PrevDateTime = My.Computer.FileSystem.ReadAllText(fp)
                                            PrevDateTime = PrevDateTime.Trim
                                            Try
                                                My.Computer.FileSystem.DeleteFile(fp)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        ' Elapsed time is this call's time minus the stored on
                                        ' time. Example: on at 10:00:00 and off at 10:05:30 give
                                        ' DNDEVENT330. It is appended after the separator
                                        ' conversion, so it follows the final comma as one more
                                        ' column. An unparsable stored time falls back to now.
                                        If PrevDateTime <> "" Then
                                            Dim PrevDT As DateTime
                                            Try
                                                PrevDT = DateTime.ParseExact(PrevDateTime, "yyyy-MM-dd HH:mm:ss", Nothing)
                                            Catch ex As Exception
                                                PrevDT = Now
                                            End Try
                                            Try
                                                DiffBetweenOnOff = ThisDateTime - PrevDT
                                            Catch ex As Exception

                                            End Try

                                            Try
                                                brkLine &= "DNDEVENT" & DiffBetweenOnOff.TotalSeconds.ToString
                                            Catch ex As Exception
                                                brkLine &= "DNDEVENT0"
                                            End Try
                                        Else
                                            brkLine &= "DNDEVENTUNKNOWN"
                                        End If
                                        CanProcessRecord = True  'Can Save the data as this is a record to save
                                    End If

                                Else
                                    'Not Checking for DND events
                                    WriteToDebug("Not Checking DND events 1")
                                    CanProcessRecord = True
                                End If
                            Else
                                WriteToDebug("Not Checking DND events 2")
                                CanProcessRecord = True
                            End If

                            WriteToDebug("4UAF - AllowedToprocess=" & TenentAllowed.ToString)
                            WriteToDebug("4BUAF - CanProcessRecord=" & CanProcessRecord.ToString)

                            ' Only rows that pass both the tenant check and the DND rule reach the
                            ' duplicate check and the output file.
                            If TenentAllowed = True And CanProcessRecord = True Then
                                Dim TempDuplicateCheck As New DuplicateChecking
                                TempDuplicateCheck.uniqueid = ds.Tables(0).Rows(PosCounter).Item("uniqueid").ToString()
                                ' A record's identity for duplicates is its uniqueid plus the call
                                ' time at whole-second precision, set by the text round trip.
                                TempDuplicateCheck.DatetimeOfCall = CDate(ThisDateTime.ToString("yyyy-MM-dd HH:mm:ss"))
                                TempDuplicateCheck.CompleteRec = brkLine


                                Try
                                    ' Moves the stored lower bound to eight hours before this
                                    ' call, so the next query re-reads that span. Example: a call
                                    ' at 14:20:00 sets 06:20:00. This runs for duplicates too, so
                                    ' after the loop the bound follows the last such row. If the
                                    ' call time was unreadable, the old bound moves back eight
                                    ' hours.
                                    ThisDateTime = ThisDateTime.AddHours(-8)
                                    TheConnection.LastCollectedValue = ThisDateTime.ToString("yyyy-MM-dd HH:mm:ss")
                                    WriteToDebug("Setting the Lastuniqueid back 8 hours:" & TheConnection.LastCollectedValue.ToString)
                                Catch ex As Exception

                                End Try

                                Dim AlreadySentRec As Boolean = False
                                ' Scans the whole list for an entry with the same uniqueid and
                                ' call time. Matches are logged, and the scan does not stop early.
                                For PosWork As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                    Dim WorkItem As DuplicateChecking = Checklist_Working.Item(PosWork)

                                    If WorkItem.uniqueid = TempDuplicateCheck.uniqueid And WorkItem.DatetimeOfCall = TempDuplicateCheck.DatetimeOfCall Then
                                        WriteToDebug("Found a Dup")
                                        WriteToDebug("ORGREC=" & WorkItem.uniqueid & "|" & WorkItem.DatetimeOfCall.ToString)
                                        WriteToDebug("DUPLIC=" & TempDuplicateCheck.uniqueid & "|" & TempDuplicateCheck.DatetimeOfCall.ToString)
                                        AlreadySentRec = True
                                    End If
                                Next
                                ' When the list has reached gbl_MaxBuffer, it is sorted by
                                ' DateAdded and the five oldest entries are dropped before the new
                                ' one is added. Example: with a maximum of 100, a full list drops
                                ' to 95 and then grows to 96.
                                If Checklist_Working.Count >= gbl_MaxBuffer Then

                                    Try
                                        Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        WriteToDebug("Made some space as list is longer than Max")
                                    Catch ex As Exception
                                        WriteToDebug("Prob with making space.EX=" & ex.Message)
                                    End Try
                                Else
                                    WriteToDebug("Last Data under Max")
                                End If
                                If AlreadySentRec = False Then

                                    ' Each new record is appended as one ASCII line. A failed
                                    ' write throws to the row's Catch before the record is
                                    ' counted.
                                    My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", brkLine & vbCrLf, True, System.Text.Encoding.ASCII)
                                    ' DateAdded is set only here, and it alone decides eviction
                                    ' order. A record is listed only once written, so one that
                                    ' could not be written is written when the 8 hours are read
                                    ' again.
                                    TempDuplicateCheck.DateAdded = Now
                                    Checklist_Working.Add(TempDuplicateCheck)
                                    UpdateScreenText("Sending To Dranolia", True)
                                    WriteToDebug("Sent data:" & brkLine)
                                    ' CallCount and lastCollected advance only for records
                                    ' actually written, never for duplicates.
                                    TheConnection.CallCount += 1
                                    TheConnection.lastCollected = Now

                                Else
                                    WriteToDebug("Already Sent Record")
                                    UpdateScreenText("Already Sent Record", False)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        ' CheckForFileMoving runs mid-loop at every index divisible by 1000,
                        ' starting at index 0. Rows skipped by the tenant check never reach this
                        ' test, so some of those indexes are passed over.
                        If PosCounter Mod 1000 = 0 Then
                            WriteToDebug("Gone through 1000 recs sending on and then continueing")
                            CheckForFileMoving()
                        End If

                    End If

                Next
                UpdateScreenText("Data submission complete", True)
                WriteToDebug("Saved TempData")
                ' Runs once after all rows, and only when the query returned rows.
                Save_TempData()
            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If
            ' Runs once more whether or not rows were found.
            CheckForFileMoving()
        Catch ex As Exception
            ' Reached when something outside the per-row Try fails, such as reading the tenant
            ' list; the count is then reset to 0.
            UpdateScreenText("Problem sending data - Routine 2" & vbCrLf & "Full Exception -> " & ex.Message, True)
            counter = 0
        End Try


        Return counter
    End Function

    ''' <summary>
    ''' Resolves DND_EVENTS\&lt;src&gt;.txt under the startup folder to a full path, or returns
    ''' Nothing when the result does not lie inside that folder. Example: src '1001' gives
    ''' ...\DND_EVENTS\1001.txt, while '..\x' resolves outside it and yields Nothing. The trailing
    ''' separator on baseDir stops a sibling folder whose name starts with DND_EVENTS from matching.
    ''' </summary>
    Private Function GetDndEventFilePath(ByVal src As String) As String
        Dim baseDir As String = System.IO.Path.GetFullPath(Application.StartupPath & "\DND_EVENTS\")
        Dim fullPath As String = System.IO.Path.GetFullPath(baseDir & src & ".txt")
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return fullPath
    End Function
End Class

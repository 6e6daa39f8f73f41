' Pulls call records newer than a stored timestamp from a MySQL table and appends each new one as
' a comma-separated line to a local CDR file, returning how many rows the query returned, or 0 if
' the query failed. TheConnection holds the connection settings and the LastCollectedValue cursor,
' which bounds each query and is moved to eight hours before the latest accepted call.
' Checklist_Working is shared across polls: it holds recently written calls so rows read again
' from that overlapping window are not written twice. Optional files change the behaviour:
' s-series.tis picks the key column, SQLConnection.txt sets the command timeout, and the two DND
' code files pair on/off dial codes into duration events.
Imports MySql.Data.MySqlClient

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Function GoAndCheckForData_Routine1() As Integer
        Dim timeSpentToGetDND As TimeSpan

        Dim cntCallsFound As Integer = 0
        Dim tmpDataSend As String = ""

        Dim Str As String = ""

        Dim conn As New MySqlConnection
        Dim cmd_MY As New MySqlCommand
        Dim da_MY As New MySqlDataAdapter
        Dim ds_MY As New DataSet

        Dim DND_ON As String = ""
        Dim DND_OFF As String = ""
        Dim AreDNDEventsFound As Boolean = False

        ' DND tracking runs only when both code files exist. Because existence is already checked,
        ' the literal codes below are used only when reading a file throws or it holds no code. The
        ' codes are trimmed, so a trailing line break in a file still matches.
        If My.Computer.FileSystem.FileExists("w_DND_On.tis") And My.Computer.FileSystem.FileExists("w_DND_OFF.tis") Then
            Try
                If My.Computer.FileSystem.FileExists("w_DND_On.tis") Then
                    DND_ON = My.Computer.FileSystem.ReadAllText("w_DND_On.tis").Trim
                    If DND_ON = "" Then DND_ON = "*74"
                Else
                    DND_ON = "*74"
                End If
            Catch ex As Exception
                DND_ON = "*74"
            End Try

            Try
                If My.Computer.FileSystem.FileExists("w_DND_OFF.tis") Then
                    DND_OFF = My.Computer.FileSystem.ReadAllText("w_DND_OFF.tis").Trim
                    If DND_OFF = "" Then DND_OFF = "*074"
                Else
                    DND_OFF = "*074"
                End If
            Catch ex As Exception
                DND_OFF = "*074"
            End Try

            AreDNDEventsFound = True
        Else
            AreDNDEventsFound = False
        End If

        Try
            ' VB's Or does not short-circuit, so every test runs. A Nothing cursor makes .Trim
            ' throw, and the catch applies the same reset. A value starting with four digits, as a
            ' yyyy-MM-dd HH:mm:ss year does, passes the numeric test.
            If Not IsNumeric(Mid(TheConnection.LastCollectedValue, 1, 4)) Or TheConnection.LastCollectedValue = "-1" Or TheConnection.LastCollectedValue = "0" Or TheConnection.LastCollectedValue.Trim = "" Then
                WriteToDebug("Last Value is Not numeric")
                ' Eight hours back matches the offset applied when the cursor advances, so a fresh
                ' start reads the same window a later poll would.
                TheConnection.LastCollectedValue = Now.AddHours(-8).ToString("yyyy-MM-dd HH:mm:ss")
                WriteToDebug("Last Value is set to now=" & TheConnection.LastCollectedValue)
            End If
        Catch ex As Exception
            TheConnection.LastCollectedValue = Now.AddHours(-8).ToString("yyyy-MM-dd HH:mm:ss")
        End Try


        Str = "SELECT "
        ' The key column differs between table layouts. The loop below reads the same file to pick
        ' the matching field, so both places must agree.
        If My.Computer.FileSystem.FileExists("s-series.tis") Then
            Str = Str & "id "
        Else
            Str = Str & "Acctid "
        End If
        ' DATE_FORMAT gives the row time as fixed-position text, which the loop slices by
        ' character position.
        Str = Str & ",DATE_FORMAT(Datetime,'%Y-%m-%d %H:%i:%S') Datetime,Clid,Src,Dst,Dcontext,Srctrunk,Dstrunk,Lastapp,Lastdata,"
        Str = Str & "Duration,Billable,Disposition,Amaflags,Calltype,Accountcode,uniqueid "
        ' Doubling backticks keeps configured database or table names inside the quoted
        ' identifiers.
        Str = Str & "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "` "
        ' The cursor is passed as a parameter, not concatenated. Rows equal to it are included, so
        ' the boundary call comes back and is caught by the duplicate check.
        Str = Str & "Where Datetime >= @LastCollected "
        Str = Str & " order by Datetime "
        WriteToDebug(Str)


        Dim strCstr As String = ""
        strCstr = "Server='" & TheConnection.IPAddress.ToString & "' "
        strCstr &= "; Port=" & TheConnection.Port.ToString
        strCstr &= "; Database=" & TheConnection.dbName.ToString
        strCstr &= "; Uid=" & TheConnection.UserName.ToString
        strCstr &= "; Pwd=" & TheConnection.password.ToString
        strCstr &= "; Connection Timeout=300 "
        strCstr &= "; "

        conn.ConnectionString = strCstr
        ' Only the masked form of the connection string goes to the debug log.
        WriteToDebug(strCstr.Replace("; Pwd=" & TheConnection.password.ToString, "; Pwd=*****"))


        cmd_MY.CommandText = Str
        cmd_MY.Parameters.AddWithValue("@LastCollected", TheConnection.LastCollectedValue.ToString)
        Dim cmdTimeOut As Integer = 120
        ' Surrounding whitespace is trimmed from the file's value. If CInt rejects the text,
        ' cmdTimeOut keeps 120, which is also what the status message reports.
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim tmpsqlconnecttime As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            tmpsqlconnecttime = tmpsqlconnecttime.TrimStart
            tmpsqlconnecttime = tmpsqlconnecttime.TrimEnd
            If tmpsqlconnecttime = "" Then
                'leave it alone
                cmd_MY.CommandTimeout = cmdTimeOut
            Else
                Try
                    cmdTimeOut = CInt(tmpsqlconnecttime)
                Catch ex As Exception

                End Try
                cmd_MY.CommandTimeout = cmdTimeOut
            End If
        Else
            cmd_MY.CommandTimeout = cmdTimeOut
        End If

        cmd_MY.Connection = conn
        da_MY.SelectCommand = cmd_MY


        Try
            UpdateScreenText("Connecting (Please wait about " & cmdTimeOut.ToString & " sec)...", False)
            conn.Open()
            ' The connection is closed straight after Fill, so everything below works on the
            ' in-memory table only.
            da_MY.Fill(ds_MY, "GetDataFromPBX")
            conn.Close()
            ' Runs on the filled table before any row is joined with '#' separators.
            ReplaceHashInValues(ds_MY.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", True)
        Catch ex As Exception
            conn.Close()
            WriteToDebug("Got Exception=" & ex.Message)
            UpdateScreenText("Problem getting data from MyPBX - Routine 1" & vbNewLine & "Full Exception -> " & ex.Message, True)
            System.Threading.Thread.Sleep(1000)
            WriteToDebug("Problem getting data from MyPBX - Routine 1" & vbNewLine & "Full Exception -> " & ex.Message)
            ' A failed connect or query returns 0 without touching the cursor, so the next poll
            ' retries the same window.
            GoAndCheckForData_Routine1 = 0
            Exit Function
        End Try



        '---For loop here
        Try
            If ds_MY.Tables.Item("GetDataFromPBX").Rows.Count > 0 Then
                cntCallsFound = ds_MY.Tables.Item("GetDataFromPBX").Rows.Count
                UpdateScreenText("Got " & cntCallsFound.ToString & " calls", False)
                For zz = 0 To cntCallsFound - 1
                    Dim dataIsGood As Boolean = True
                    tmpDataSend = ""

                    ' The query selects 17 columns, so this holds for every row it returns.
                    If ds_MY.Tables.Item("GetDataFromPBX").Columns.Count >= 16 Then
                        Try
                            If My.Computer.FileSystem.FileExists("s-series.tis") Then
                                tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("id").ToString & "#"
                            Else
                                tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("acctid").ToString & "#"
                            End If
                            ' Starts as the cursor's time, or the current time to the second if
                            ' the cursor will not parse. If the row's own time cannot be read
                            ' below, this value stands as the call time for duplicate checks and
                            ' DND files.
                            Dim currentcdrdatetime As DateTime = New DateTime
                            Try
                                currentcdrdatetime = DateTime.ParseExact(TheConnection.LastCollectedValue, "yyyy-MM-dd HH:mm:ss", Nothing)
                            Catch ex As Exception
                                currentcdrdatetime = CDate(Now.ToString("yyyy-MM-dd HH:mm:ss"))
                            End Try

                            Try
                                Dim TMPDataTimestamp As DateTime = New DateTime
                                TMPDataTimestamp = CDate(ds_MY.Tables(0).Rows(zz).Item("datetime"))
                                WriteToDebug("WEST DT: " & TMPDataTimestamp.ToString)

                                Dim tmpDT As String = ds_MY.Tables(0).Rows(zz).Item("datetime").ToString
                                WriteToDebug("tmpst " & tmpDT)
                                ' Slices the formatted text by position: chars 1-4 year, 6-7
                                ' month, 9-10 day, 12-13 hour, 15-16 minute, 18-19 second. Text
                                ' shorter or out of range throws, and the catch then appends the
                                ' raw value instead.
                                Dim stringToTime As New DateTime(CInt(Mid(tmpDT, 1, 4)), CInt(Mid(tmpDT, 6, 2)), CInt(Mid(tmpDT, 9, 2)), CInt(Mid(tmpDT, 12, 2)), CInt(Mid(tmpDT, 15, 2)), CInt(Mid(tmpDT, 18, 2)))


                                If tmpDT.Contains("PM") Then
                                    WriteToDebug("There is PM")
                                    If stringToTime.Hour > 12 Then
                                        'do nothing
                                    Else
                                        stringToTime.AddHours(12)
                                    End If
                                Else
                                    WriteToDebug("No PM")
                                End If


                                currentcdrdatetime = stringToTime
                                ' Reformatting here fixes the sent time to yyyy-MM-dd HH:mm:ss
                                ' whatever culture the row text came in.
                                tmpDataSend &= currentcdrdatetime.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                                WriteToDebug("Working" & tmpDataSend)
                            Catch ex As Exception
                                WriteToDebug("Caught Datetime prob")

                                Try
                                    tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("datetime").ToString.TrimStart.TrimEnd & "#"

                                Catch ex2 As Exception
                                    tmpDataSend &= "Unknown_Date_Time#"
                                End Try

                            End Try


                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("clid").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("src").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("dst").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("dcontext").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("srctrunk").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("dstrunk").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("lastapp").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("lastdata").ToString & "#"
                            ' A non-numeric duration or billable makes CInt throw. The catch at
                            ' the end of the row then drops the whole row. Example: duration 95,
                            ' billable 80 gives notbill 15, and the fields read 95,80,15.
                            Dim notbill As Integer = CInt(ds_MY.Tables(0).Rows(zz).Item("duration").ToString) - CInt(ds_MY.Tables(0).Rows(zz).Item("billable").ToString)
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("duration").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("billable").ToString & "#"
                            tmpDataSend &= notbill.ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("disposition").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("amaflags").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("calltype").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("accountcode").ToString & "#"
                            tmpDataSend &= ds_MY.Tables(0).Rows(zz).Item("uniqueid").ToString & "#"
                            ' Commas inside values are removed first, so a caller ID of "Smith, J"
                            ' goes out as "Smith J". Only then do the '#' separators become
                            ' commas, so any '#' still inside a value also becomes a separator.
                            ' The line keeps a trailing comma.
                            tmpDataSend = tmpDataSend.Replace(",", "")
                            tmpDataSend = tmpDataSend.Replace("#", ",")

                            If AreDNDEventsFound Then
                                ' A dialed DND code is detected by substring, so a dst that merely
                                ' contains the code also matches.
                                If ds_MY.Tables(0).Rows(zz).Item("dst").ToString.Contains(DND_ON) Or ds_MY.Tables(0).Rows(zz).Item("dst").ToString.Contains(DND_OFF) Then
                                    'theres DND
                                    If ds_MY.Tables(0).Rows(zz).Item("dst").ToString.Contains(DND_ON) Then
                                        'dnd on start
                                        If Not My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\DND_EVENTS\") Then
                                            My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\DND_EVENTS\")
                                        End If
                                        ' A DND-on row records its call time in a per-extension
                                        ' file and is not sent (dataIsGood False). A later DND-off
                                        ' row from the same src reads that file. When
                                        ' GetDndEventFilePath gives Nothing, no file is written.
                                        Dim dndOnFile As String = GetDndEventFilePath(ds_MY.Tables(0).Rows(zz).Item("src").ToString)
                                        If dndOnFile IsNot Nothing Then
                                            My.Computer.FileSystem.WriteAllText(dndOnFile, currentcdrdatetime.ToString("yyyy-MM-dd HH:mm:ss"), False)
                                        End If
                                        dataIsGood = False
                                    End If
                                    ' Checked after the on-branch, so a dst containing both codes
                                    ' writes the file and then consumes it at once, and that row
                                    ' is sent.
                                    If ds_MY.Tables(0).Rows(zz).Item("dst").ToString.Contains(DND_OFF) Then
                                        'dnd off 
                                        Dim dndStartdatetime As String = ""
                                        Dim dndOffFile As String = GetDndEventFilePath(ds_MY.Tables(0).Rows(zz).Item("src").ToString)
                                        If dndOffFile IsNot Nothing AndAlso My.Computer.FileSystem.FileExists(dndOffFile) Then
                                            dndStartdatetime = My.Computer.FileSystem.ReadAllText(dndOffFile)
                                            dndStartdatetime = dndStartdatetime.Trim
                                            Try
                                                ' The start file is removed once read, so each
                                                ' on-event pairs with at most one off-event. A
                                                ' failed delete is ignored.
                                                My.Computer.FileSystem.DeleteFile(dndOffFile)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        If dndStartdatetime <> "" Then
                                            'found the start time
                                            Dim dateTimeOnDND As DateTime
                                            Try
                                                ' Example: on recorded at 10:00:00 and off call at
                                                ' 10:02:30 gives 150 seconds, appended as
                                                ' DNDEVENT150 right after the trailing comma. An
                                                ' unreadable start time falls back to the current
                                                ' time.
                                                dateTimeOnDND = DateTime.ParseExact(dndStartdatetime, "yyyy-MM-dd HH:mm:ss", Nothing)
                                            Catch ex As Exception
                                                dateTimeOnDND = Now
                                            End Try
                                            Try
                                                timeSpentToGetDND = currentcdrdatetime - dateTimeOnDND
                                            Catch ex As Exception

                                            End Try
                                            Try
                                                tmpDataSend &= "DNDEVENT" & timeSpentToGetDND.TotalSeconds.ToString
                                            Catch ex As Exception
                                                tmpDataSend &= "DNDEVENT" & "0"
                                            End Try
                                        Else
                                            'didnt find file
                                            tmpDataSend &= "DNDEVENTUNKNOWN"
                                        End If
                                        dataIsGood = True
                                    End If
                                Else
                                    dataIsGood = True
                                End If
                            Else
                                dataIsGood = True
                            End If
                            If dataIsGood Then
                                Dim tmpdc As New DuplicateChecking
                                tmpdc.uniqueid = ds_MY.Tables(0).Rows(zz).Item("uniqueid").ToString
                                tmpdc.DatetimeOfCall = currentcdrdatetime
                                tmpdc.CompleteRec = tmpDataSend

                                Try
                                    ' The cursor moves for every accepted row, including
                                    ' duplicates. Rows come ordered by time, so after the loop it
                                    ' sits eight hours before the latest accepted call. Each poll
                                    ' therefore re-reads that window and relies on the duplicate
                                    ' check.
                                    currentcdrdatetime = currentcdrdatetime.AddHours(-8)
                                    TheConnection.LastCollectedValue = currentcdrdatetime.ToString("yyyy-MM-dd HH:mm:ss")
                                    WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                                Catch ex As Exception
                                End Try

                                Dim iscalldup As Boolean = False
                                ' A call counts as a duplicate only when both uniqueid and call
                                ' time match an entry already listed.
                                For w = Checklist_Working.Count - 1 To 0 Step -1
                                    Dim tmpdc2 As DuplicateChecking = Checklist_Working.Item(w)

                                    If tmpdc2.uniqueid = tmpdc.uniqueid And tmpdc2.DatetimeOfCall = tmpdc.DatetimeOfCall Then
                                        iscalldup = True
                                    End If
                                Next
                                ' Once the list reaches gbl_MaxBuffer, it is sorted by DateAdded
                                ' and its five oldest entries are removed. If fewer than five
                                ' exist, RemoveAt throws, and the catch leaves the remainder
                                ' trimmed. This happens after the duplicate test, so it does not
                                ' affect the current row.
                                If Checklist_Working.Count >= gbl_MaxBuffer Then
                                    Try
                                        Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                    Catch ex As Exception

                                    End Try
                                End If


                                If iscalldup = False Then
                                    UpdateScreenText("Sending to Dranolia", True)
                                    ' With zz at 0, 25, 50 and so on, the status shows progress
                                    ' through the fetched rows.
                                    If zz Mod 25 = 0 Then
                                        UpdateScreenText("Sending to Dranolia (" & zz.ToString & " of " & cntCallsFound.ToString & ")", True)
                                    End If
                                    ' Lines are appended in ASCII, so non-ASCII characters in
                                    ' values do not reach the file unchanged.
                                    My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", tmpDataSend & vbCrLf, True, System.Text.Encoding.ASCII)
                                    ' Listed only once written: a line that could not be written
                                    ' is written when the next poll reads the last 8 hours again.
                                    tmpdc.DateAdded = Now
                                    Checklist_Working.Add(tmpdc)

                                    ' Counts only lines written, while the function's return value
                                    ' counts every fetched row.
                                    TheConnection.CallCount += 1
                                    TheConnection.lastCollected = Now
                                End If

                            End If
                        Catch ex As Exception
                            WriteToDebug("Got Exception=" & ex.Message)
                        End Try

                    End If
                Next
                UpdateScreenText("Data submission complete", True)
                ' Runs only after the row loop, not when the poll found nothing.
                Save_TempData()

            Else

                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)


            End If

            ' Runs after both branches but is skipped if the outer try catches an exception first.
            CheckForFileMoving()

        Catch ex As Exception
            WriteToDebug("Got Exception=" & ex.Message)
        End Try

        ' The number of rows fetched, including DND-on rows, duplicates and rows dropped by
        ' errors, not the number of lines written.
        GoAndCheckForData_Routine1 = cntCallsFound
    End Function

End Class

' Polls a MySQL call-record table for rows at or after a saved id watermark, turns each row into
' one comma-separated line, and appends lines not seen before to a temp file that is later renamed
' for pickup. GoAndCheckForData_Routine13 seeds the watermark through R13_TryGetLastIDFromDB when
' none is set, masks # through ReplaceHashInValues, and checks each row against the shared
' Checklist_Working list. After a batch it calls Save_TempData to persist the watermark and that
' list, then CheckForFileMoving to publish the file. TheConnection carries the connection
' settings, watermark and counters these methods share. The remaining members look for a newer CDR
' table, unlock menus by password and defer closing the window.
Imports System.Threading
Imports MySql.Data.MySqlClient


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the number of rows fetched, not the number written: skipped duplicates and rows that
    ''' failed to format still count. It returns 0 when the query fails, when nothing is found, or
    ''' when the outer handler catches an error.
    ''' </summary>
    Private Function GoAndCheckForData_Routine13() As Integer
        Dim LoopCount As Integer = 0
        Dim WorkingStr As String = ""
        Dim qu As String = ""

        Dim dbConn As New MySqlConnection
        Dim dbComm As New MySqlCommand
        Dim DbAdapter As New MySqlDataAdapter
        Dim DStemp As New DataSet

        ' With no watermark yet, collection starts from the table's highest id, as routine 12 does.
        If TheConnection.LastCollectedValue = "-1" Or TheConnection.LastCollectedValue.Trim = "" Then
            ' An empty result means the lookup failed or the table is empty, and the watermark is
            ' then left unchanged.
            Dim strNewID As String = R13_TryGetLastIDFromDB()
            If strNewID <> "" Then
                TheConnection.LastCollectedValue = strNewID
                ' The seeded watermark is saved at once, so a restart reads it back instead of
                ' asking the database again.
                Save_TempData()
            End If
        End If

        ' DATE_FORMAT returns the call time as fixed-width text. The parser below relies on that:
        ' year at characters 1-4, month 6-7, day 9-10, hour 12-13, minute 15-16, second 18-19.
        qu = "SELECT cdr_cleaned.id, cdr_cleaned.uid, DATE_FORMAT(cdr_cleaned.Datetime,'%Y-%m-%d %H:%i:%S') Datetime, "
        qu += "cdr_cleaned.src, cdr_cleaned.dst, cdr_cleaned.srctrunk, cdr_cleaned.srcname, cdr_cleaned.dsttrunk, "
        qu += "cdr_cleaned.dstname, cdr_cleaned.call_flow, cdr_cleaned.call_flow_number, cdr_cleaned.Call_type, "
        qu += "cdr_cleaned.disposition, cdr_cleaned.is_group, cdr_cleaned.duration, cdr_cleaned.talk_duration, "
        qu += "cdr_cleaned.Ring_duration, cdr_clip.accountcode "
        qu += "FROM cdr.cdr_cleaned "
        ' The LEFT JOIN keeps calls that have no cdr_clip row. Their accountcode is null and is
        ' written as 0000 further down.
        qu += "LEFT JOIN cdr.cdr_clip ON cdr_cleaned.uid = cdr_clip.uid "
        ' Because of >=, the row holding the watermark id is fetched again on every poll. The
        ' duplicate check drops it as long as its id and call time are still in Checklist_Working.
        qu += "Where cdr_cleaned.id >= @LastCollectedValue "
        qu += "order by cdr_cleaned.id "

        WriteToDebug(qu)

        Dim connstring As String = ""
        ' This builds the same connection string as R13_TryGetLastIDFromDB, from the settings in
        ' TheConnection.
        connstring = "Server='" & TheConnection.IPAddress.ToString & "' "
        connstring += ("; Port=" & TheConnection.Port.ToString)
        connstring += "; Database=" & TheConnection.dbName.ToString
        connstring += "; Uid=" & TheConnection.UserName.ToString
        connstring += "; Pwd=" & TheConnection.password.ToString
        connstring += "; Connection Timeout=300 "
        connstring += "; "
        dbConn.ConnectionString = connstring

        ' The password is masked before the string goes to the debug log.
        WriteToDebug(connstring.Replace("; Pwd=" & TheConnection.password.ToString, "; Pwd=****"))

        dbComm.CommandText = qu
        ' The watermark is bound as a parameter, as a string, instead of being joined into the SQL
        ' text.
        dbComm.Parameters.AddWithValue("@LastCollectedValue", TheConnection.LastCollectedValue.ToString)
        Dim TimeOutVal As Integer = 120
        ' SQLConnection.txt is a relative path, so it resolves against the current working
        ' directory, not Application.StartupPath. Text that CInt cannot convert is ignored and the
        ' timeout stays 120 seconds. The same value is shown in the status text.
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim MyVal As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            MyVal = MyVal.TrimStart.TrimEnd
            If MyVal = "" Then
                dbComm.CommandTimeout = TimeOutVal
            Else
                Try
                    TimeOutVal = CInt(MyVal)
                Catch ex As Exception

                End Try
                dbComm.CommandTimeout = TimeOutVal
            End If
        Else
            dbComm.CommandTimeout = TimeOutVal
        End If

        dbComm.Connection = dbConn
        DbAdapter.SelectCommand = dbComm

        Try
            UpdateScreenText("Connecting (Please wait about " & TimeOutVal.ToString & " sec)...", False)
            dbConn.Open()
            ' The rows go into a table named GetDataFromPBX, and code below reads it both by that
            ' name and as Tables(0).
            DbAdapter.Fill(DStemp, "GetDataFromPBX")
            dbConn.Close()
            ' This must run before any line is built, because # is the field placeholder that
            ' later turns into commas.
            ReplaceHashInValues(DStemp.Tables("GetDataFromPBX"))

            UpdateScreenText("Connected!!!", True)
        Catch ex As Exception
            dbConn.Close()
            UpdateScreenText("Problem getting data from MyPBX - Routine 13" & vbCrLf & "Full Exception -> " & ex.Message, True)
            Threading.Thread.Sleep(1000)
            WriteToDebug("Problem getting data from Yaestar - Routine 13" & vbCrLf & "Full Exception -> " & ex.Message)
            ' Returning here leaves the watermark unchanged, so the next poll asks for the same
            ' rows again.
            Return 0
        End Try

        Try
            If DStemp.Tables("GetDataFromPBX").Rows.Count > 0 Then
                LoopCount = DStemp.Tables("GetDataFromPBX").Rows.Count
                UpdateScreenText("Got " & LoopCount.ToString & " calls", False)
                For i As Integer = 0 To LoopCount - 1
                    WorkingStr = ""
                    ' The query selects 18 columns, so this guard only protects against a result
                    ' with a different shape.
                    If DStemp.Tables("GetDataFromPBX").Columns.Count >= 16 Then
                        Try
                            ' The line holds 18 fields in this order: id, formatted time, the
                            ' fourteen call columns, uid and accountcode. Each field is followed
                            ' by #, so the finished line ends with a trailing comma.
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("id").ToString & "#"
                            Dim TheDateTime As New DateTime
                            Dim WorkDT As Date
                            Dim tmpStr As String
                            Dim tmpDT As DateTime
                            Try
                                ' If CDate or the fixed-position parse throws, the catch writes
                                ' the raw trimmed text instead. TheDateTime then keeps its default
                                ' DateTime value, and that value becomes part of the duplicate
                                ' key.
                                WorkDT = CDate(DStemp.Tables(0).Rows(i)("datetime"))
                                WriteToDebug("WEST DT: " & WorkDT.ToString)
                                tmpStr = DStemp.Tables(0).Rows(i)("datetime").ToString
                                WriteToDebug("tmpst " & tmpStr)
                                ' For text in the yyyy-mm-dd hh:mm:ss form, Mid(tmpStr, 12, 2) is
                                ' the two-digit hour. Any value that is not digits makes CInt
                                ' throw, which falls into the catch below.
                                tmpDT = New DateTime(CInt(Mid(tmpStr, 1, 4)), CInt(Mid(tmpStr, 6, 2)), CInt(Mid(tmpStr, 9, 2)), CInt(Mid(tmpStr, 12, 2)), CInt(Mid(tmpStr, 15, 2)), CInt(Mid(tmpStr, 18, 2)))
                                If tmpStr.Contains("PM") Then
                                    WriteToDebug("There is PM")
                                    If Not tmpDT.Hour > 12 Then
                                        tmpDT.AddHours(12)
                                    End If
                                Else
                                    WriteToDebug("No PM")
                                End If

                                TheDateTime = tmpDT
                                WorkingStr = WorkingStr & TheDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                WriteToDebug("Working" & WorkingStr)
                            Catch ex As Exception
                                WriteToDebug("Caught Datetime prob")
                                Try
                                    WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("datetime").ToString.TrimStart.TrimEnd & "#"
                                Catch ex2 As Exception
                                    WorkingStr += "Unknown_Date_Time#"
                                End Try
                            End Try
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("src").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("dst").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("srctrunk").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("srcname").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("dsttrunk").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("dstname").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("call_flow").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("call_flow_number").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("Call_type").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("disposition").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("is_group").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("duration").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("talk_duration").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("Ring_duration").ToString & "#"
                            WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("uid").ToString & "#"
                            Try
                                ' A missing clip record gives a null accountcode, written as the
                                ' literal 0000.
                                If IsDBNull(DStemp.Tables(0).Rows(i)("accountcode")) Then
                                    WorkingStr = WorkingStr & "0000#"
                                Else
                                    WorkingStr = WorkingStr & DStemp.Tables(0).Rows(i)("accountcode").ToString & "#"
                                End If
                            Catch ex As Exception
                                WorkingStr = WorkingStr & "0000#"
                            End Try

                            ' Commas inside values are removed first and only then does # become
                            ' the separator. For example, fields "a,b" and "c" become "a,b#c#",
                            ' then "ab#c#", then "ab,c,".
                            WorkingStr = WorkingStr.Replace(",", "")
                            WorkingStr = WorkingStr.Replace("#", ",")


                            WriteToDebug("Formatted Working str> " & WorkingStr)

                            ' A duplicate is a record with the same id and the same parsed call
                            ' time as one already in the working list.
                            Dim tmp_dc As New DuplicateChecking
                            tmp_dc.uniqueid = DStemp.Tables(0).Rows(i)("id").ToString
                            tmp_dc.DatetimeOfCall = TheDateTime
                            tmp_dc.CompleteRec = WorkingStr

                            'check for duplicates
                            Dim dup As Boolean = False
                            ' The scan covers the whole list without stopping early, so its cost
                            ' grows with the buffer size.
                            For y As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                Dim tmpDupcheck As DuplicateChecking = Checklist_Working(y)
                                If tmpDupcheck.uniqueid = tmp_dc.uniqueid And tmpDupcheck.DatetimeOfCall = tmp_dc.DatetimeOfCall Then
                                    dup = True
                                    WriteToDebug("Found prior record, this is a duplicate. Saved Rec>" & tmpDupcheck.uniqueid.ToString & "This Rec>" & tmp_dc.uniqueid.ToString)
                                End If
                            Next
                            ' Once the list reaches gbl_MaxBuffer, it is sorted oldest first by
                            ' DateAdded and the five oldest entries are dropped. For a maximum of
                            ' 100 the list falls to 95, and a new record then makes it 96. This
                            ' trim also runs when the current row is a duplicate. If fewer than
                            ' five entries exist, RemoveAt throws part way through and the
                            ' removals already made stay in place.
                            If Checklist_Working.Count >= gbl_MaxBuffer Then
                                Try
                                    Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    WriteToDebug("Max bufer removing from list.")
                                Catch ex As Exception
                                    'nothing
                                End Try
                            End If
                            If dup = False Then
                                'We have looked up a list and the value is not a duplicate
                                WriteToDebug("Sending new record>")
                                UpdateScreenText("Sending to Dranolia", True)
                                If i Mod 25 = 0 Then UpdateScreenText("Sending to Dranolia (" & i.ToString & " of " & LoopCount.ToString & ")", True)
                                ' Lines are appended in ASCII, so any non-ASCII character is
                                ' written as '?'. An IOException here skips the watermark update
                                ' below for this row.
                                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", WorkingStr & vbCrLf, True, System.Text.Encoding.ASCII)
                                ' DateAdded is set only on records that were written. It drives
                                ' both the buffer eviction and the order in which Save_TempData
                                ' persists the list.
                                tmp_dc.DateAdded = Now
                                Checklist_Working.Add(tmp_dc)
                                With TheConnection
                                    .CallCount += 1
                                    .lastCollected = Now
                                End With
                            End If
                            Try
                                If Not IsDBNull(DStemp.Tables(0).Rows(i)("id")) Then
                                    ' LastCollectedValue advances once the row is written, and
                                    ' also for rows that are skipped as duplicates. A null id
                                    ' leaves the previous value in place.
                                    TheConnection.LastCollectedValue = DStemp.Tables(0).Rows(i)("id").ToString
                                Else
                                    'Keep the old value...
                                End If
                                ' Logged every time, even when a null id left the watermark where
                                ' it was.
                                WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                            Catch ex As Exception

                            End Try
                        Catch ex As IO.IOException
                            ' A line that cannot be written ends the batch here, so the next poll
                            ' reads this row and the ones after it again.
                            Exit For
                        Catch ex As Exception
                            ' Any other error skips just this row and the loop goes on. Whether
                            ' the watermark moved depends on where the error was thrown.
                            WriteToDebug("Problem in Catch R13.Ex=" & ex.Message)
                        End Try
                    Else
                        WriteToDebug("Not enough fields in CDR")
                    End If
                Next
                UpdateScreenText("Data submission complete", True)
                ' Save_TempData also runs after the Exit For above. The watermark reached by the
                ' last written row is therefore persisted, and the next poll resumes from there.
                Save_TempData()
            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If
            ' This runs even when no rows came back, so a temp file left by an earlier poll can
            ' still be published.
            CheckForFileMoving()

        Catch ex As Exception
            UpdateScreenText("Problem sending data - Routine 13" & vbCrLf & "Full Exception -> " & ex.Message, True)
            LoopCount = 0
        End Try
        Return LoopCount
    End Function
    ''' <summary>
    ''' Returns the highest id of the configured table as a string, or "" on any failure. It queries
    ''' TheConnection.tablename, while the main query always reads cdr.cdr_cleaned.
    ''' </summary>
    Private Function R13_TryGetLastIDFromDB() As String
        Dim retVal As String = ""
        Dim dbConn As New MySqlConnection
        Dim dbComm As New MySqlCommand
        Dim DbAdapter As New MySqlDataAdapter
        Dim DStemp As New DataSet
        Dim cmdStr As String = ""

        cmdStr = "SELECT max(id) as LastDB_ID "
        ' Backticks inside the schema and table names are doubled, so each name stays a single
        ' quoted identifier.
        cmdStr += "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "`" & " "

        Dim connstring As String = ""
        connstring = "Server='" & TheConnection.IPAddress.ToString & "' "
        connstring += ("; Port=" & TheConnection.Port.ToString)
        connstring += "; Database=" & TheConnection.dbName.ToString
        connstring += "; Uid=" & TheConnection.UserName.ToString
        connstring += "; Pwd=" & TheConnection.password.ToString
        connstring += "; Connection Timeout=300 "
        connstring += "; "
        dbConn.ConnectionString = connstring

        dbComm.CommandText = cmdStr

        ' The timeout comes from SQLConnection.txt with the same rules as in the main routine.
        Dim TimeOutVal As Integer = 120
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim MyVal As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            MyVal = MyVal.TrimStart.TrimEnd
            If MyVal = "" Then
                dbComm.CommandTimeout = TimeOutVal
            Else
                Try
                    TimeOutVal = CInt(MyVal)
                Catch ex As Exception

                End Try
                dbComm.CommandTimeout = TimeOutVal
            End If
        Else
            dbComm.CommandTimeout = TimeOutVal
        End If

        dbComm.Connection = dbConn
        DbAdapter.SelectCommand = dbComm

        Try
            UpdateScreenText("Connecting (Please wait about " & TimeOutVal.ToString & " sec)...", False)
            dbConn.Open()
            DbAdapter.Fill(DStemp, "GetDataFromPBX")
            dbConn.Close()

            UpdateScreenText("Connected!!!", True)
        Catch ex As Exception
            dbConn.Close()
            UpdateScreenText("Problem getting data from MyPBX - Routine 13" & vbCrLf & "Full Exception -> " & ex.Message, True)
            Threading.Thread.Sleep(1000)
            WriteToDebug("Problem getting data from Yaestar - Routine 13" & vbCrLf & "Full Exception -> " & ex.Message)
            ' On a failed connection or query the caller gets "" and leaves its watermark
            ' unchanged.
            Return ""
        End Try
        Try
            If DStemp.Tables("GetDataFromPBX").Rows.Count > 0 Then
                Try
                    ' MAX on an empty table still returns one row, holding NULL. Its ToString
                    ' gives "", which the caller treats as no result.
                    retVal = DStemp.Tables(0).Rows(0)("LastDB_ID").ToString
                Catch ex As Exception
                    retVal = ""
                End Try
            End If
        Catch ex As Exception
            retVal = ""
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Saves the temp data.
    ''' </summary>
    Private Sub Save_TempData()
        Dim tempStr As String = ""
        Try
            ' The watermark is written only when its first four characters are numeric. For
            ' "12345", Mid gives "1234" and the value is saved. For "ab12" the value is only
            ' logged.
            Dim TempYear As String = Mid(TheConnection.LastCollectedValue, 1, 4)
            Try
                If IsNumeric(TempYear) Then
                    ' The file is overwritten each time, using a relative path in the working
                    ' directory, unlike the StartupPath files below.
                    My.Computer.FileSystem.WriteAllText("w_db_Lastid.tis", TheConnection.LastCollectedValue, False, System.Text.Encoding.ASCII)
                    WriteToDebug("Last Unique id saved as " & TheConnection.LastCollectedValue.ToString)
                Else
                    WriteToDebug("Last Unique id not saved as the first 4 were non-numeric.LastVal=" & TheConnection.LastCollectedValue.ToString)
                End If
            Catch ex As Exception
                WriteToDebug("Last Unique id not saved EX=" & ex.Message & "LastVal=" & TheConnection.LastCollectedValue.ToString)
            End Try

        Catch ex2 As Exception
            Try
                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_Lastid_DEBUG.txt", Now.ToString("yyyy-MM-dd HH:mm:ss") & ": Could not write file. LastColValue=" & TheConnection.LastCollectedValue.ToString & "   EX_Mess=" & ex2.Message & vbCrLf, True, System.Text.Encoding.ASCII)
            Catch ex3 As Exception

            End Try
        End Try
        tempStr = ""
        ' The list is written oldest first, one line per record in the form
        ' uniqueid|DatetimeOfCall|CompleteRec|DateAdded. Pipes are removed from CompleteRec so |
        ' stays the separator. Each line is appended to LastData.tmp.
        Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
        For Each element As DuplicateChecking In Checklist_Working
            element.CompleteRec = element.CompleteRec.Replace("|", "")
            tempStr = element.uniqueid.ToString & "|" & element.DatetimeOfCall.ToString & "|" & element.CompleteRec.ToString & "|" & element.DateAdded.ToString & vbCrLf
            My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\LastData.tmp", tempStr, True, System.Text.Encoding.ASCII)
        Next
        ' With an empty list no temp file is created, so the existing LastData.tis is left
        ' untouched.
        If My.Computer.FileSystem.FileExists(Application.StartupPath & "\LastData.tmp") Then
            ' The old copy is deleted before the rename because RenameFile does not replace an
            ' existing file. Between these two calls no LastData.tis exists.
            If My.Computer.FileSystem.FileExists(Application.StartupPath & "\LastData.tis") Then My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\LastData.tis")
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\LastData.tmp", "LastData.tis")

        End If

    End Sub
    ''' <summary>
    ''' Checks for file moving.
    ''' </summary>
    Private Sub CheckForFileMoving()
        ' The temp file is published only after the previous w_db_DatabaseCDR.tis is gone. Until
        ' then new lines keep collecting in the .tmp file, and the next call tries again.
        If Not My.Computer.FileSystem.FileExists(Application.StartupPath & "\w_db_DatabaseCDR.tis") And My.Computer.FileSystem.FileExists(Application.StartupPath & "\w_db_DatabaseCDR.tmp") Then
            My.Computer.FileSystem.RenameFile(Application.StartupPath & "\" & "w_db_DatabaseCDR.tmp", "w_db_DatabaseCDR.tis")
            UpdateScreenText("Moving tmp File", False)
        End If
    End Sub

    ''' <summary>
    ''' A # inside a text value would become one more separator when a line's # placeholders turn
    ''' into commas, so the routines have it written as _ instead.
    ''' </summary>
    Private Sub ReplaceHashInValues(ByVal table As DataTable)
        For Each row As DataRow In table.Rows
            For Each column As DataColumn In table.Columns
                ' Only string columns are changed, and null values are left alone. The formatted
                ' call time counts as a string here, since DATE_FORMAT returns text.
                If column.DataType Is GetType(String) AndAlso Not IsDBNull(row(column)) Then row(column) = row(column).ToString.Replace("#", "_")
            Next
        Next
    End Sub

    Private Sub PasswordToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasswordToolStripMenuItem.Click
        ' ShowDialog blocks until the password form closes, and only then is its PasswordEntered
        ' read.
        frmPassword.ShowDialog()
        Dim EnteredPassword As String = frmPassword.PasswordEntered
        ' The comparison ignores case because both sides are compared in upper case. The first
        ' password enables Settings. The second also shows the Super menu. Either one stamps
        ' TIS_Password with the current time.
        If EnteredPassword.ToUpper = "TIS" Or EnteredPassword.ToUpper = "!SUPPORT" Then
            If EnteredPassword.ToUpper = "TIS" Then
                SettingsToolStripMenuItem.Enabled = True
                TheConnection.TIS_Password = Now
            End If
            If EnteredPassword.ToUpper = "!SUPPORT" Then
                SuperToolStripMenuItem.Visible = True
                SettingsToolStripMenuItem.Enabled = True
                TheConnection.TIS_Password = Now
            End If
        Else
            ' A wrong entry sets TIS_Password ten minutes in the past.
            TheConnection.TIS_Password = Now.AddMinutes(-10)
        End If
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A close asked for while a tick runs is handled inside that tick's DoEvents, and under
        ' Mono the DoEvents takes the quit message it posts: the program would go on with no
        ' window. The window is hidden now and closed by the next data tick.
        If e.CloseReason = CloseReason.UserClosing And (Not tmrdatacheck.Enabled Or Not tmrHB.Enabled) Then
            ' Close reasons other than a user close, and a user close while both timers are
            ' enabled, let the form close at once.
            e.Cancel = True
            Hide()
            ' The data timer tick reads this flag and does the real close.
            gbl_CloseAtNextTick = True
        End If
    End Sub

    Private Sub DebugToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DebugToolStripMenuItem.Click
        frmDebug.Show()
    End Sub
    Private Sub CheckForNewTables()
        ' The presence of w_DontLookForNewTable.tis turns the whole check off.
        If My.Computer.FileSystem.FileExists("w_DontLookForNewTable.tis") = True Then
            WriteToDebug("Could not find the file")
            Exit Sub
        End If
        Dim qu As String = ""

        Dim dbConn As New MySqlConnection
        Dim dbComm As New MySqlCommand
        Dim DbAdapter As New MySqlDataAdapter
        Dim DStemp As New DataSet

        ' The query picks the single most recently created table whose name contains CDR, in any
        ' schema unless the filter below is added.
        qu = "SELECT TABLE_Name,CREATE_time FROM information_schema.TABLES "
        qu += "WHERE table_Name LIKE '%CDR%' "

        If My.Computer.FileSystem.FileExists("w_includetablename.tis") Then
            ' When w_includetablename.tis exists, the search is limited to schemas whose name
            ' contains the configured database name.
            qu += "and table_schema like @SchemaPattern "
            dbComm.Parameters.AddWithValue("@SchemaPattern", "%" & TheConnection.dbName.ToString & "%")
        End If
        qu += "ORDER BY CREATE_time DESC "
        qu += "LIMIT 1 "

        ' The query text is appended to w_db_Check.tis with a timestamp on every call.
        My.Computer.FileSystem.WriteAllText("w_db_Check.tis", "SQL " & Now.ToString("yyyy-MM-dd HH:mm:ss") & ":" & qu & vbCrLf, True)

        ' Unlike the routine above, this string leaves the server unquoted, enables the
        ' zero-datetime options, and uses a fixed 120-second command timeout.
        dbConn.ConnectionString = "Server=" & TheConnection.IPAddress.ToString & "; Port=" & TheConnection.Port.ToString & "; Database=" & TheConnection.dbName.ToString & "; Uid=" & TheConnection.UserName.ToString & "; Pwd=" & TheConnection.password.ToString & "; Convert Zero Datetime=True; Connection Timeout=300; Allow Zero Datetime=True;"
        dbComm.CommandText = qu
        dbComm.CommandTimeout = 120
        dbComm.Connection = dbConn
        DbAdapter.SelectCommand = dbComm

        Try
            UpdateScreenText("Checking Tbls...", False)
            dbConn.Open()
            DbAdapter.Fill(DStemp, "GetTablesFromPBX")
            dbConn.Close()

            UpdateScreenText("Checking Tbls!!!", False)
        Catch ex As Exception
            dbConn.Close()
            UpdateScreenText("Problem getting data from MyPBX - Table Check" & vbCrLf & "Full Exception -> " & ex.Message, True)
            Exit Sub
        End Try
        Try
            ' With no matching table, nothing changes. Errors after the query are swallowed.
            If DStemp.Tables("GetTablesFromPBX").Rows.Count > 0 Then
                Dim tmp As String = ""
                tmp = DStemp.Tables(0).Rows(0)("TABLE_Name").ToString
                ' A newer table name is written to w_db_TableName.tis and the settings are reread.
                ' Nothing changes when the name already matches.
                If tmp <> TheConnection.tablename Then
                    My.Computer.FileSystem.WriteAllText("w_db_TableName.tis", tmp, False, System.Text.Encoding.ASCII)
                    ReadDBSettings()
                Else
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class

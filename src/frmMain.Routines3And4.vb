' Two polling routines each read call records newer than a watermark held in TheConnection,
' flatten every row into one comma-separated line, and append the new lines to
' w_db_DatabaseCDR.tmp in the startup folder. Routine3 reads a MySQL table and filters on a rising
' id. Routine4 reads SQL Server session tables, filters on session time and reads back a window of
' hours each time. Both share Checklist_Working, a bounded list of recently written records keyed
' by id text plus call time, so rows read a second time are not written again. After each batch
' both call Save_TempData and then CheckForFileMoving, and both return the number of rows fetched.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Routines"

    ''' <summary>
    ''' Fetches up to 1000 rows with an id above TheConnection.LastCollectedValue and appends each
    ''' unseen row as a 13-field line. It returns the fetched row count, or 0 when no rows came back
    ''' or the connection or processing failed.
    ''' </summary>
    Private Function GoAndCheckForData_Routine3() As Integer

        Dim totalrows As Integer = 0
        Dim TempStr As String = ""
        Dim templine As String = ""
        Dim connection_to_db As New MySql.Data.MySqlClient.MySqlConnection
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter
        Dim ds As New DataSet


        ' A watermark of -1 becomes 0, so the first poll reads every row from the lowest id up.
        If TheConnection.LastCollectedValue = "-1" Then
            TheConnection.LastCollectedValue = 0
        End If

        If TheConnection.LastCollectedValue = "-1" Then
            Return 0
        End If

        ' ADD last selected ID TO the Where CLAUSE
        templine = "SELECT id,h323_conf_id, CLI, CLD, DATE_FORMAT(connect_time,'%Y-%m-%d %H:%i:%S') connect_time, disconnect_cause,account_id,charged_amount,"
        templine &= "i_customer,call_id,i_account,charged_quantity,h323_incoming_conf_id "
        ' The database and table names go straight into the SQL text. Only the watermark is sent
        ' as a parameter.
        templine &= "FROM `" & TheConnection.dbName.ToString & "`.`" & TheConnection.tablename.ToString & "` "
        templine &= "Where ID > @LastCollectedValue "
        ' The 1000-row cap means a large backlog is drained over several polls, each starting
        ' after the watermark left by the one before.
        templine &= " order by connect_time limit 1000 "

        ' The zero-datetime options let rows whose connect_time is all zeros load instead of
        ' making the fill throw.
        connection_to_db.ConnectionString = "Server=" & TheConnection.IPAddress.ToString() &
                                           "; Port=" & TheConnection.Port.ToString() &
                                           "; Database=" & TheConnection.dbName.ToString() &
                                           "; Uid=" & TheConnection.UserName.ToString() &
                                           "; Pwd=" & TheConnection.password.ToString() &
                                           "; Convert Zero Datetime=True; Allow Zero Datetime=True;"

        cmd.CommandText = templine
        cmd.Parameters.AddWithValue("@LastCollectedValue", TheConnection.LastCollectedValue.ToString)

        ' CHECK IF A TIMEOUT HAS BEEN SPECIFIED,
        ' IF NOT SPECIFIED DEFAULT TO 120.
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            ' The timeout file is looked up by a relative path, so it is resolved against the
            ' process's current directory rather than the startup folder.
            Dim tmpstring As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            tmpstring = tmpstring.TrimStart.TrimEnd
            If tmpstring = "" Then
                cmd.CommandTimeout = 120
            Else
                Dim TimeoutVal As Integer = 120
                Try
                    ' A file containing " 300 " gives a 300-second timeout after trimming, while
                    ' text such as "abc" fails CInt and falls back to 120.
                    TimeoutVal = CInt(tmpstring)
                Catch ex As Exception
                    TimeoutVal = 120
                End Try
                cmd.CommandTimeout = TimeoutVal
            End If
        Else
            cmd.CommandTimeout = 120

        End If

        cmd.Connection = connection_to_db
        da.SelectCommand = cmd

        Try
            UpdateScreenText("Connecting...", False)
            ' Open, Fill and Close run inside one Try. Any failure closes the connection, logs the
            ' message and ends the poll with 0, and the watermark is left as it was.
            connection_to_db.Open()
            da.Fill(ds, "GetDataFromPBX")
            connection_to_db.Close()
            ' This runs over every fetched value before the rows are joined with # separators
            ' below.
            ReplaceHashInValues(ds.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", False)
        Catch ex As Exception
            connection_to_db.Close()
            UpdateScreenText("Problem getting data from MyPBX - Routine 3" & vbCrLf & "Full Exception -> " & ex.Message, True)
            Return 0
        End Try

        Try
            ' An empty result skips the loop and Save_TempData. Both branches still reach
            ' CheckForFileMoving.
            If ds.Tables("GetDataFromPBX").Rows.Count > 0 Then
                totalrows = ds.Tables("GetDataFromPBX").Rows.Count
                UpdateScreenText("Found " & totalrows.ToString & " calls", True)
                For i As Integer = 0 To totalrows - 1
                    TempStr = ""

                    ' The query selects 13 columns, so this passes for any successful fill. A
                    ' table with fewer columns would skip each row without writing it.
                    If ds.Tables("GetDataFromPBX").Columns.Count >= 10 Then
                        ' An IOException ends the batch, as its handler notes. Any other exception
                        ' drops just this row, and its watermark update never runs.
                        Try

                            Dim DTDateTime As DateTime
                            DTDateTime = Nothing
                            Dim tmpdt As Date
                            Dim datetimetemp As String

                            Try
                                datetimetemp = ds.Tables(0).Rows(i)("connect_time").ToString

                                WriteToDebug("tmpst " & datetimetemp)

                                'This is an EXCELLENT example of how to manually build a date wtih Time
                                datetimetemp = datetimetemp.Replace(ControlChars.Quote, "") 'Strip any quotes.
                                ' Mid is 1-based, so for text shaped yyyy-MM-dd HH:mm:ss it takes
                                ' year 1-4, month 6-7, day 9-10, hour 12-13, minute 15-16 and
                                ' second 18-19. This matches the DATE_FORMAT pattern in the query.
                                tmpdt = New Date(CInt(Mid(datetimetemp, 1, 4)), CInt(Mid(datetimetemp, 6, 2)), CInt(Mid(datetimetemp, 9, 2)), CInt(Mid(datetimetemp, 12, 2)), CInt(Mid(datetimetemp, 15, 2)), CInt(Mid(datetimetemp, 18, 2)))
                                DTDateTime = tmpdt
                                TempStr &= DTDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"

                            Catch ex As Exception
                                Try
                                    ' If the text cannot be cut into a date, the raw trimmed value
                                    ' is written instead. DTDateTime then keeps its default
                                    ' minimum value, which the 10-hour check below replaces with
                                    ' the current time.
                                    TempStr &= ds.Tables(0).Rows(i)("connect_time").ToString.TrimStart.TrimEnd & "#"
                                Catch ex2 As Exception
                                    TempStr &= "Unknown_Date_Time#"
                                End Try

                            End Try

                            ' The field order after the time is conf id, CLI, CLD, disconnect
                            ' cause, account id, charged amount, i_customer, call_id, i_account,
                            ' charged quantity, incoming conf id and ID. Each field ends in #, so
                            ' the line ends with a trailing comma.
                            TempStr &= ds.Tables(0).Rows(i)("h323_conf_id").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("CLI").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("CLD").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("disconnect_cause").ToString & "#"

                            TempStr &= ds.Tables(0).Rows(i)("account_id").ToString & "#"

                            TempStr &= ds.Tables(0).Rows(i)("charged_amount").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("i_customer").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("call_id").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("i_account").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("charged_quantity").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("h323_incoming_conf_id").ToString & "#"
                            TempStr &= ds.Tables(0).Rows(i)("ID").ToString & "#"


                            ' Commas inside values are removed before # becomes the separator, so
                            ' a value such as "1,50" is written as "150". Line breaks are removed
                            ' so each record stays on one line.
                            TempStr = TempStr.Replace(",", "")
                            TempStr = TempStr.Replace(vbCrLf, "")
                            TempStr = TempStr.Replace(vbCr, "")
                            TempStr = TempStr.Replace(vbLf, "")
                            TempStr = TempStr.Replace("#", ",")

                            WriteToDebug("TempStr:" & TempStr)

                            Dim ThisCall As New DuplicateChecking
                            ThisCall.uniqueid = ds.Tables(0).Rows(i)("ID").ToString
                            ' Only the duplicate key gets this correction. TempStr was already
                            ' built, so the written line keeps the row's own time. A call 11 hours
                            ' old is keyed at the current time.
                            If DTDateTime < Now.AddHours(-10) Then
                                DTDateTime = Now()
                                My.Computer.FileSystem.WriteAllText("_working.txt", "Just corrected the datetime" & vbCrLf, True)
                            End If

                            ' Going through the string drops any fraction of a second that Now()
                            ' carries, so keys compare on whole seconds.
                            ThisCall.DatetimeOfCall = CDate(DTDateTime.ToString("yyyy-MM-dd HH:mm:ss"))
                            ThisCall.CompleteRec = TempStr

                            Dim AlreadyDone As Boolean = False
                            ' The whole list is scanned without stopping early. A match needs both
                            ' the id text and the call time to be equal.
                            For listid As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                Dim XC As DuplicateChecking = Checklist_Working(listid)
                                If XC.uniqueid = ThisCall.uniqueid And XC.DatetimeOfCall = ThisCall.DatetimeOfCall Then
                                    AlreadyDone = True
                                End If
                            Next

                            ' When the list has reached gbl_MaxBuffer, it is sorted by DateAdded
                            ' and the five oldest entries are removed before the new one is added.
                            ' With a limit of 100, a full list drops to 95. An error, such as
                            ' having fewer than five entries, is ignored.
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

                            If AlreadyDone = False Then
                                ' Only unseen rows are appended. ASCII encoding writes any
                                ' non-ASCII character as "?".
                                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp",
                                TempStr & vbCrLf, True, System.Text.Encoding.ASCII)
                                ' DateAdded is the stamp the eviction sort above uses, so the
                                ' oldest-written entries are removed first.
                                ThisCall.DateAdded = Now
                                Checklist_Working.Add(ThisCall)

                                UpdateScreenText("Sending To Dranolia", True)
                                WriteToDebug("Sent data:" & TempStr)
                                ' CallCount and lastCollected change only for lines actually
                                ' written, not for duplicates.
                                TheConnection.CallCount += 1
                                TheConnection.lastCollected = Now
                            Else
                                UpdateScreenText("Already Sent Record", False)
                            End If
                            Try
                                ' The watermark moves for every row, including duplicates, once its
                                ' line is written. After the loop it holds the id of the last row
                                ' in connect_time order.
                                TheConnection.LastCollectedValue = ds.Tables(0).Rows(i)("id").ToString
                                WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                            Catch ex As Exception
                            End Try
                        Catch ex As IO.IOException
                            ' A line that cannot be written ends the batch here, so the next poll
                            ' reads this row and the ones after it again.
                            Exit For
                        Catch ex As Exception
                        End Try
                    End If
                Next
                UpdateScreenText("Data submission complete", True)
                WriteToDebug("Saved TempData")
                ' Save_TempData runs after the loop even when an IOException cut the batch short.
                Save_TempData()
            Else
                WriteToDebug("No New Calls Found")

                UpdateScreenText("No New Calls Found", True)

            End If
            CheckForFileMoving()

        Catch ex As Exception
            UpdateScreenText("Problem sending data - Routine 3" & vbCrLf & "Full Exception -> " & ex.Message, True)
            ' A failure while processing returns 0 even if some lines were already written and the
            ' watermark had moved.
            totalrows = 0
        End Try
        ' This is the number of rows fetched, duplicates included. A connection or processing
        ' failure returns 0.
        Return totalrows
    End Function

    ''' <summary>
    ''' Reads SQL Server call sessions with a session time at or after the watermark and appends
    ''' each unseen one as an 18-field line. It returns the fetched row count, 0 when none came
    ''' back, or -10 when connecting or filling failed.
    ''' </summary>
    Private Function GoAndCheckForData_Routine4() As Integer
        WriteToDebug("Entered Routine 4")
        Dim totalrows As Integer = 0
        Dim TempStr As String = ""
        Dim templine As String = ""
        Dim connection_to_db As New SqlClient.SqlConnection
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet

        ' With no watermark yet, collection starts from the current local time, so earlier
        ' sessions are never read.
        If TheConnection.LastCollectedValue = "-1" Or TheConnection.LastCollectedValue.Trim = "" Then
            TheConnection.LastCollectedValue = Now.ToString("yyyy-MM-dd HH:mm:ss")
        End If

        If TheConnection.LastCollectedValue = "-1" Then
            WriteToDebug("Last Collected Value = -1")
            Return 0
        End If

        ' ADD last selected ID TO the Where CLAUSE
        WriteToDebug("Building SQL")
        templine = "SELECT SD.[SessionIdTime] as 'PK_SessionID' "
        ' Ringtime counts the seconds from invite to response, and Duration counts the seconds
        ' from response to session end.
        templine &= ",datediff(ss,[InviteTime],[ResponseTime]) as 'Ringtime' "
        templine &= ",datediff(ss,[ResponseTime],[SessionEndTime]) as 'Duration' "
        ' GMTCorrect is pasted in as whole hours. A value of 2 gives Dateandtime two hours after
        ' SessionEndTime.
        templine &= ",Dateadd(hh," & TheConnection.GMTCorrect.ToString & ",[SessionEndTime]) as 'Dateandtime' "
        templine &= ",PH1.PhoneUri as 'CompleteExtNum' "
        ' ExtNum is the last 9 characters of the calling phone's URI.
        templine &= ",right(PH1.PhoneUri,9) as 'ExtNum' "
        templine &= ",PH2.PhoneUri as 'NumberDialled' "
        templine &= ",SD.[ServerId] as 'Line' "
        templine &= ",SD.User1Id as 'ExtLookupID_SessionDet' "
        templine &= ",U1.UserUri as 'ExtName' "
        templine &= ",SD.User2Id as 'TelNumLookupID_SessionDet' "
        ' The tab characters appended here and two lines below act only as whitespace in the SQL.
        templine &= ",U2.UserUri as 'CompleteTelnum'" & vbTab
        templine &= ",PH1.PhoneId as 'PhoneLookupID1' "
        templine &= ",PH2.PhoneId as 'PhoneLookupID2'" & vbTab
        templine &= ",[InviteTime] as 'InitTime' "
        templine &= ",[ResponseTime] as 'StartTime' "
        templine &= ",[SessionEndTime] as 'Endtime' "
        templine &= ",[ResponseCode] "
        templine &= ",[DiagnosticId] "
        templine &= "FROM [LcsCDR].[dbo].[SessionDetails] SD "
        templine &= "left join [LcsCDR].[dbo].[Users] U1 on (U1.[UserId] = SD.User1Id) "
        templine &= "left join [LcsCDR].[dbo].[Users] U2 on (U2.[UserId] = SD.User2Id) "
        templine &= "left join [LcsCDR].[dbo].[VoipDetails] VDet on (VDet.SessionIdTime = SD.SessionIdTime) "
        templine &= "left join [LcsCDR].[dbo].[Phones] PH1 on (VDet.FromNumberId = PH1.PhoneId) "
        templine &= "left join [LcsCDR].[dbo].[Phones] PH2 on (VDet.ConnectedNumberId = PH2.PhoneId) "
        ' Sessions lacking either phone match are left out. The >= comparison means the boundary
        ' session is read again on every poll, and the duplicate list filters it out.
        templine &= "Where (PH1.PhoneId is not null and PH2.PhoneId is not null) and "
        templine &= "SD.SessionIdTime >=@LastCollectedValue "

        ' There is no row limit, so a poll returns every session from the watermark on.
        templine &= "order by SD.[SessionEndTime] "

        WriteToDebug("|" & templine & "|")

        ' Windows authentication sends no user name or password. Otherwise both are appended to
        ' the connection string.
        If TheConnection.UseWinAuth = True Then
            WriteToDebug("Using Win Auth")
            connection_to_db.ConnectionString = "Data Source=" + TheConnection.IPAddress.ToString() + ";" _
                                                       + "Initial Catalog=" + TheConnection.dbName.ToString() + ";" _
                                                       + "Persist Security Info=True;Integrated Security=SSPI"
        Else
            WriteToDebug("No Win Auth")
            connection_to_db.ConnectionString = "Data Source=" + TheConnection.IPAddress.ToString() + ";" _
                                                       + "Initial Catalog=" + TheConnection.dbName.ToString() + ";" _
                                                       + "Persist Security Info=True" _
                                                       + ";User ID=" & TheConnection.UserName & ";" _
                                                       + "Password=" & TheConnection.password

        End If
        ' Before the connection string is logged, a copy of it has any password replaced with
        ' asterisks.
        Dim LoggedConnection As New SqlClient.SqlConnectionStringBuilder(connection_to_db.ConnectionString)
        If LoggedConnection.Password <> "" Then LoggedConnection.Password = "*****"
        WriteToDebug("Connection String=" & LoggedConnection.ConnectionString)
        cmd.CommandText = templine
        cmd.Parameters.AddWithValue("@LastCollectedValue", TheConnection.LastCollectedValue.ToString)
        cmd.Connection = connection_to_db
        da.SelectCommand = cmd
        Try
            WriteToDebug("Opening Connection")
            connection_to_db.Open()
            WriteToDebug("Filling Dataset")
            da.Fill(ds, "microsoft_lnyc")
            connection_to_db.Close()
            ReplaceHashInValues(ds.Tables("microsoft_lnyc"))
            WriteToDebug("Connection Closed")
        Catch ex As Exception
            connection_to_db.Close()
            WriteToDebug("Got Error:" & ex.Message)
            ' Unlike Routine3, a connection or fill failure returns -10, which sets it apart from
            ' a poll that found no rows.
            Return -10
        End Try

        Try
            If ds.Tables("microsoft_lnyc").Rows.Count > 0 Then
                totalrows = ds.Tables("microsoft_lnyc").Rows.Count
                WriteToDebug("Got Records - " & totalrows.ToString)
                UpdateScreenText("Got " & totalrows.ToString & " calls", False)
                For i As Integer = 0 To totalrows - 1
                    TempStr = ""

                    ' The query selects exactly 19 columns, so this holds for any successful fill.
                    If ds.Tables("microsoft_lnyc").Columns.Count >= 19 Then
                        WriteToDebug("Got Correct columns")
                        Try
                            ' Dateandtime is computed from SessionEndTime, so in practice both are
                            ' null together, and such rows are logged and skipped.
                            If Not IsDBNull(ds.Tables(0).Rows(i)("Dateandtime")) Or Not IsDBNull(ds.Tables(0).Rows(i)("Endtime")) Then

                                TempStr &= ds.Tables(0).Rows(i)("PK_SessionID").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("Ringtime").ToString & "#"
                                WriteToDebug("DT not null")
                                TempStr &= ds.Tables(0).Rows(i)("Duration").ToString & "#"

                                ' The session time is written twice: this field uses the regional
                                ' ToString form, and the next one uses the fixed yyyy-MM-dd
                                ' HH:mm:ss form.
                                TempStr &= ds.Tables(0).Rows(i)("Dateandtime").ToString & "#"

                                Dim DTDateTime As DateTime
                                DTDateTime = Nothing
                                Try
                                    ' This seeds DTDateTime from the watermark, or from now if
                                    ' that does not parse. If the row's own time cannot be read
                                    ' below, this seed becomes the duplicate key and the basis of
                                    ' the next watermark.
                                    DTDateTime = DateTime.ParseExact(TheConnection.LastCollectedValue, "yyyy-MM-dd HH:mm:ss", Nothing)
                                Catch ex As Exception
                                    DTDateTime = CDate(Now.ToString("yyyy-MM-dd HH:mm:ss"))
                                End Try
                                Try
                                    WriteToDebug("Busy with Datetime")
                                    ' The cell is converted to Date implicitly. A value that will
                                    ' not convert jumps to the fallback that writes the raw text.
                                    Dim datetimetemp As Date = ds.Tables(0).Rows(i)("Dateandtime")
                                    WriteToDebug("WEST DT: " & datetimetemp.ToString)

                                    ' The row's own date is used, whatever the regional date format.
                                    ' Going through the string drops any fraction of a second.
                                    DTDateTime = CDate(datetimetemp.ToString("yyyy-MM-dd HH:mm:ss"))

                                    TempStr &= DTDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    WriteToDebug("Working" & TempStr)
                                Catch ex As Exception
                                    WriteToDebug("Caught Datetime prob")
                                    Try
                                        TempStr &= ds.Tables(0).Rows(i)("Dateandtime").ToString.TrimStart.TrimEnd & "#"
                                    Catch ex2 As Exception
                                        WriteToDebug("Proper Problem?!?!?!?")
                                        TempStr &= "Unknown_Date_Time#"
                                    End Try
                                End Try

                                ' ResponseCode and DiagnosticId are fetched but never written.
                                TempStr &= ds.Tables(0).Rows(i)("CompleteExtNum").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("ExtNum").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("NumberDialled").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("Line").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("ExtLookupID_SessionDet").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("ExtName").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("TelNumLookupID_SessionDet").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("CompleteTelnum").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("PhoneLookupID1").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("PhoneLookupID2").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("InitTime").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("StartTime").ToString & "#"
                                TempStr &= ds.Tables(0).Rows(i)("Endtime").ToString & "#"

                                ' Unlike Routine3, line breaks are not stripped here. Only commas
                                ' are removed before # becomes the separator.
                                TempStr = TempStr.Replace(",", "")
                                TempStr = TempStr.Replace("#", ",")

                                WriteToDebug("------ Result ---------")
                                WriteToDebug(TempStr)
                                WriteToDebug("--------------------")
                                Dim ThisCall As New DuplicateChecking
                                ' The key is the end-time text paired with the shifted time, not a
                                ' session id.
                                ThisCall.uniqueid = ds.Tables(0).Rows(i)("Endtime").ToString
                                ThisCall.DatetimeOfCall = DTDateTime
                                ThisCall.CompleteRec = TempStr

                                Try
                                    ' The watermark is set 8 hours before this row's time, so the
                                    ' next poll reads back an 8-hour window. A row at 14:00:00
                                    ' leaves 06:00:00 the same day. It moves for every non-null
                                    ' row, duplicates included, and the last row in end-time order
                                    ' wins.
                                    DTDateTime = DTDateTime.AddHours(-8)
                                    TheConnection.LastCollectedValue = DTDateTime.ToString("yyyy-MM-dd HH:mm:ss")
                                    WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)

                                    TheConnection.lastCollected = Now
                                Catch ex As Exception
                                End Try

                                Dim AlreadyDone As Boolean = False
                                ' The same whole-list duplicate scan and five-oldest eviction as
                                ' in Routine3 apply to the shared Checklist_Working.
                                For listid As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                    Dim XC As DuplicateChecking = Checklist_Working(listid)
                                    If XC.uniqueid = ThisCall.uniqueid And XC.DatetimeOfCall = ThisCall.DatetimeOfCall Then
                                        AlreadyDone = True
                                    End If
                                Next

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

                                If AlreadyDone = False Then
                                    WriteToDebug("Got a new record")
                                    UpdateScreenText("Sending to Dranolia", True)
                                    ' i counts every fetched row, duplicates and skipped rows
                                    ' included. The progress message appears when i is 0, 25, 50
                                    ' and so on, and only when that row is new.
                                    If ((i Mod 25) = 0) Then
                                        UpdateScreenText("Sending to Dranolia (" & i.ToString & " of " & totalrows.ToString & ")", True)
                                    End If
                                    ' If this write throws, the handler below logs PROBLEM R4-1
                                    ' and the loop carries on with the next row rather than
                                    ' stopping the batch as Routine3 does.
                                    My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp",
                                    TempStr & vbCrLf, True, System.Text.Encoding.ASCII)
                                    ' Listed only once written, so a line that could not be
                                    ' written is written when the 8 hours are read again.
                                    ThisCall.DateAdded = Now
                                    Checklist_Working.Add(ThisCall)
                                    TheConnection.CallCount += 1
                                    TheConnection.lastCollected = Now
                                End If
                            Else
                                WriteToDebug("Found a Null DT")
                            End If
                        Catch ex As Exception
                            ' Any failure in a row is logged and skipped. The watermark may
                            ' already have moved past it by then.
                            WriteToDebug("PROBLEM R4-1" & ex.Message)
                        End Try

                    End If
                Next

                UpdateScreenText("Data submission complete", True)
                WriteToDebug("Save TempData")
                ' Save_TempData and then CheckForFileMoving run after every successful fill,
                ' whether or not rows were found.
                Save_TempData()
            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)

            End If
            WriteToDebug("Moving CDR")
            CheckForFileMoving()

        Catch ex As Exception
            WriteToDebug("PROBLEM R4-2" & ex.Message)
        End Try
        ' Stats are refreshed on every path except the early -10 return.
        UpdateScreenStats()
        WriteToDebug("Finished R 4")

        ' The count includes skipped null-time rows and duplicates. After a PROBLEM R4-2 failure
        ' it still holds the fetched count, because totalrows is not reset there.
        Return totalrows
    End Function


#End Region

End Class

' Polls a call-record database for rows newer than a stored position and appends each row as one
' comma-separated line to w_db_DatabaseCDR.tmp in the startup folder. Routine 10 reads a
' PostgreSQL table through Npgsql keyed by end_epoch. Routine 11 reads [dbo].[CallEx] on SQL
' Server keyed by CallID, re-reads a margin behind the position and skips rows already held in
' Checklist_Working. Both take server details, the position LastCollectedValue and the call
' counters from TheConnection. Both run in the same order: seed the position, build the query,
' fill a DataSet and close, format and append each row, advance the position, then call
' Save_TempData and CheckForFileMoving.
Imports Npgsql

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the number of rows the query fetched, not the number written, or 0 when the fetch or
    ''' the row handling throws. TheConnection.LastCollectedValue is both the query's lower bound
    ''' and the value this method advances row by row.
    ''' </summary>
    Private Function GoAndCheckForData_Routine10() As Integer
        Dim aryDatFromSQL As String = ""
        Dim counter As Integer = 0
        Dim strSQL As String = ""


        Dim connection As New Npgsql.NpgsqlConnection
        Dim command As New Npgsql.NpgsqlCommand
        Dim dadapter As New Npgsql.NpgsqlDataAdapter
        Dim dset As New DataSet


        '================================================================
        '========MAKE SURE WE HAVE A START ID ============================
        '================================================================
        If TheConnection.LastCollectedValue = "-1" Then
            ' A stored value of -1 means no position exists yet, so a fixed starting end_epoch is
            ' put in its place and the first poll reads every row above it.
            TheConnection.LastCollectedValue = "1540000000"
        End If

        If TheConnection.LastCollectedValue = "-1" Then
            Return 0
        End If


        WriteToDebug("SQL= Starting now")

        '================================================================
        '========BUILD SQL QUERY TO GET DATE FROM THE PBX ================
        '================================================================
        strSQL = "Select end_epoch, domain_name, accountcode, direction, caller_id_number, "
        strSQL = strSQL & "destination_number, end_stamp,duration, billsec, leg  "
        ' The extra column is selected only while AddPinNum.txt exists. The row loop tests the
        ' same file before reading pin_number, so the query and the output line stay in step.
        If My.Computer.FileSystem.FileExists("AddPinNum.txt") Then
            strSQL = strSQL & ", pin_number "
        End If


        ' dbName and tablename qualify the table here. The connection string below names no
        ' database.
        strSQL = strSQL & "FROM " & TheConnection.dbName.ToString & "." & TheConnection.tablename.ToString & " "
        Dim DomainList As String = ""
        ' The file must exist, because this read sits outside any Try and an error here leaves the
        ' function to its caller. Its trimmed text goes verbatim inside IN ( ), so it must already
        ' be a valid list. Empty text drops the domain filter.
        DomainList = My.Computer.FileSystem.ReadAllText("UseAllFields.txt", System.Text.Encoding.ASCII).Trim

        ' The comparison is strict. With a stored value of 1600000100, only rows whose end_epoch
        ' is above 1600000100 come back.
        strSQL = strSQL & "Where end_epoch > " & TheConnection.LastCollectedValue & " "
        If Not DomainList = "" Then
            strSQL = strSQL & "and  domain_name in ("
            strSQL = strSQL & DomainList
            strSQL = strSQL & ")"
        End If

        ' Ascending order makes the last row handled in the loop the highest end_epoch, which is
        ' what the position is left at.
        strSQL = strSQL & "order by end_epoch "

        WriteToDebug("SQL=" & strSQL)


        connection.ConnectionString = "Server=" + TheConnection.IPAddress.ToString + "; Port=" & TheConnection.Port.ToString & "; User Id=" + TheConnection.UserName.ToString + "; Password=" + TheConnection.password.ToString + ";"

        ' Logs the same connection string with the password masked.
        WriteToDebug("ConStr=" & "Server=" + TheConnection.IPAddress.ToString + "; Port=" & TheConnection.Port.ToString & "; User Id=" + TheConnection.UserName.ToString + "; Password=****;")


        command.CommandText = strSQL
        ' The timeout in seconds comes from SQLConnection.txt. A missing file, blank text or text
        ' CInt cannot convert all give 120. " 300 " gives 300.
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim TempTimeOut As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            TempTimeOut = TempTimeOut.TrimStart.TrimEnd

            If TempTimeOut = "" Then
                command.CommandTimeout = 120
            Else
                Dim TempTimeOut2 As Integer = 120
                Try
                    TempTimeOut2 = CInt(TempTimeOut)
                Catch ex As Exception
                    TempTimeOut2 = 120
                End Try
                command.CommandTimeout = TempTimeOut2
            End If
        Else
            command.CommandTimeout = 120
        End If
        command.Connection = connection
        dadapter.SelectCommand = command
        Try
            UpdateScreenText("Connecting...", False)
            connection.Open()
            dadapter.Fill(dset, "GetDataFromPBX")
            ' The connection is closed straight after Fill, so the loop below works only on the
            ' in-memory table.
            connection.Close()
            ' Runs before rows are built, ahead of the step where # is used as the field marker.
            ReplaceHashInValues(dset.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", False)
        Catch ex As Exception
            connection.Close()
            WriteToDebug("Prob=>" & ex.Message)
            UpdateScreenText("Problem getting data from MyPBX - Routine 10" & vbNewLine & "Full Exception -> " & ex.Message, True)

            ' A failed connect or fill returns before any row is handled, so the position is
            ' unchanged and the next poll asks for the same rows.
            Return 0
        End Try

        Try
            WriteToDebug("1")
            If dset.Tables("GetDataFromPBX").Rows.Count > 0 Then
                WriteToDebug("2")
                counter = dset.Tables("GetDataFromPBX").Rows.Count
                WriteToDebug("3 - Found " & counter.ToString & " calls")
                UpdateScreenText("Found " & counter.ToString & " calls", True)
                For recCount As Integer = 0 To counter - 1 Step 1
                    aryDatFromSQL = ""
                    ' Rows are built only when at least five columns came back. A named column
                    ' that is missing throws instead, and the generic catch below skips that row.
                    If dset.Tables("GetDataFromPBX").Columns.Count >= 5 Then
                        Try
                            Dim TmpDateCall As New DateTime

                            ' a. end_epoch
                            ' b. domain_name
                            ' c. accountcode
                            ' d. direction
                            ' e. caller_id_number
                            ' f. destination_number
                            ' g. end_stamp
                            ' h. duration
                            ' i. billsec
                            ' j. leg
                            ' k. pin_number

                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("end_epoch").ToString & "#"
                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("domain_name").ToString & "#"


                            ' For these four fields a database null is written as the text
                            ' ISDBNULL. The other fields are written with ToString, which gives
                            ' empty text for a null.
                            If IsDBNull(dset.Tables(0).Rows(recCount).Item("accountcode")) Then
                                aryDatFromSQL = aryDatFromSQL & "ISDBNULL#"
                            Else
                                aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("accountcode").ToString & "#"
                            End If

                            If IsDBNull(dset.Tables(0).Rows(recCount).Item("direction")) Then
                                aryDatFromSQL = aryDatFromSQL & "ISDBNULL#"
                            Else
                                aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("direction").ToString & "#"
                            End If

                            If IsDBNull(dset.Tables(0).Rows(recCount).Item("caller_id_number")) Then
                                aryDatFromSQL = aryDatFromSQL & "ISDBNULL#"
                            Else
                                aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("caller_id_number").ToString & "#"
                            End If


                            If IsDBNull(dset.Tables(0).Rows(recCount).Item("destination_number")) Then
                                aryDatFromSQL = aryDatFromSQL & "ISDBNULL#"
                            Else
                                aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("destination_number").ToString & "#"
                            End If

                            Try
                                Dim tmp_starttime As String = dset.Tables(0).Rows(recCount).Item("end_stamp").ToString
                                WriteToDebug("tmp_starttime " & tmp_starttime)
                                tmp_starttime = tmp_starttime.Replace("""", "")
                                ' Mid is 1-based. It takes characters 1-4 as year, 6-7 as month,
                                ' 9-10 as day, 12-13 as hour, 15-16 as minute and 18-19 as second,
                                ' so end_stamp must have that fixed layout after quotes are
                                ' removed.
                                TmpDateCall = New DateTime(CInt(Mid(tmp_starttime, 1, 4)), CInt(Mid(tmp_starttime, 6, 2)), CInt(Mid(tmp_starttime, 9, 2)), CInt(Mid(tmp_starttime, 12, 2)), CInt(Mid(tmp_starttime, 15, 2)), CInt(Mid(tmp_starttime, 18, 2)))
                                Try
                                    ' Shifts the parsed time by GMTCorrect hours. "2" turns
                                    ' 11:30:00 into 13:30:00, "-5.5" moves it back five and a half
                                    ' hours, and a value that will not convert leaves the time
                                    ' unshifted.
                                    TmpDateCall = TmpDateCall.AddHours(Convert.ToDouble(TheConnection.GMTCorrect))
                                Catch ex As Exception

                                End Try


                                aryDatFromSQL = aryDatFromSQL & TmpDateCall.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            Catch ex As Exception
                                Try
                                    ' When parsing fails, the raw end_stamp text is written
                                    ' trimmed. If even that cannot be read, the placeholder
                                    ' Unknown_Date_Time is written instead.
                                    aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("end_stamp").ToString.TrimStart.TrimEnd & "#"
                                Catch ex3 As Exception
                                    aryDatFromSQL = aryDatFromSQL & "Unknown_Date_Time" & "#"
                                End Try

                            End Try


                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("duration").ToString & "#"


                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("billsec").ToString & "#"

                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("leg").ToString & "#"
                            If My.Computer.FileSystem.FileExists("AddPinNum.txt") Then
                                aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("pin_number").ToString & "#"
                            End If



                            ' Commas, line breaks and quotes are stripped before # becomes
                            ' the separator. A comma from the data therefore can't split a field,
                            ' and each record stays on one line.
                            aryDatFromSQL = aryDatFromSQL.Replace(",", "")
                            aryDatFromSQL = aryDatFromSQL.Replace(vbNewLine, "")
                            aryDatFromSQL = aryDatFromSQL.Replace(vbCr, "")
                            aryDatFromSQL = aryDatFromSQL.Replace(vbLf, "")
                            aryDatFromSQL = aryDatFromSQL.Replace("""", "")

                            ' Every field ends with #, so each line ends with a trailing comma.
                            ' "100#dom#ISDBNULL#" becomes "100,dom,ISDBNULL,".
                            aryDatFromSQL = aryDatFromSQL.Replace("#", ",")
                            aryDatFromSQL = aryDatFromSQL.Replace("'", "")

                            WriteToDebug("TempStr:" & aryDatFromSQL)


                            ' Appends one line in ASCII encoding. Characters outside ASCII are
                            ' written as "?".
                            My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", aryDatFromSQL & vbNewLine, True, System.Text.Encoding.ASCII)
                            ' The position moves only once the line is written.
                            Try

                                ' Because rows arrive in end_epoch order, the position rises
                                ' through the batch. A row skipped by the generic catch does not
                                ' move it, but any later row that succeeds moves it past that row.
                                TheConnection.LastCollectedValue = dset.Tables(0).Rows(recCount).Item("end_epoch").ToString
                                WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                            Catch ex3 As Exception

                            End Try


                            UpdateScreenText("Sending To Dranolia", True)
                            WriteToDebug("Sent data:" & aryDatFromSQL)


                            ' Counts only rows that reached the file and stamps the time of the
                            ' last one.
                            TheConnection.CallCount = TheConnection.CallCount + 1
                            TheConnection.lastCollected = Now

                        Catch ex As IO.IOException
                            ' A line that cannot be written ends the batch here, so the next poll
                            ' reads this row and the ones after it again.
                            Exit For
                        Catch ex As Exception


                        End Try
                    Else
                        WriteToDebug("Not enough columns")
                    End If

                Next
                UpdateScreenText("Data submission complete", True)

                WriteToDebug("Saved TempData")
                ' Called once per batch after the loop, and only when rows were found.
                Save_TempData()
            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If
            ' Runs whether or not rows were found, but not after a failed fetch or an error in the
            ' outer block.
            CheckForFileMoving()
        Catch ex As Exception
            UpdateScreenText("Problem sending data - Routine 10" & vbNewLine & "Full Exception -> " & ex.Message, True)
            counter = 0
        End Try

        Return counter

    End Function
    ''' <summary>
    ''' Returns the number of rows fetched, including any skipped as already sent, or 0 on a fetch
    ''' failure or an error in the outer block. CallID is the position kept in
    ''' TheConnection.LastCollectedValue.
    ''' </summary>
    Private Function GoAndCheckForData_Routine11() As Integer
        Dim aryDatFromSQL As String = ""
        Dim counter As Integer = 0
        Dim strSQL As String = ""


        Dim connection As New SqlClient.SqlConnection
        Dim command As New SqlClient.SqlCommand
        Dim dadapter As New SqlClient.SqlDataAdapter
        Dim dset As New DataSet


        '================================================================
        '========MAKE SURE WE HAVE A START ID ============================
        '================================================================
        If TheConnection.LastCollectedValue = "-1" Or TheConnection.LastCollectedValue.Trim = "" Then
            ' Seeds a missing or blank position with the current year and month followed by
            ' 000000001. The result is fifteen digits, so the tail arithmetic below has six digits
            ' to work on.
            TheConnection.LastCollectedValue = Now.ToString("yyyyMM") & "000000001"
        End If

        If TheConnection.LastCollectedValue = "-1" Then
            Return 0
        End If

        WriteToDebug("SQL= Starting now")
        Dim ActualFrom As String = ""
        Try
            Dim CallIdTail As Integer = 0
            ' Mid starting at Length-5 yields the last six characters. For 123456789004500 the
            ' tail is 4500, and it drops by 3000 to 1500.
            CallIdTail = CInt(Mid(TheConnection.LastCollectedValue, TheConnection.LastCollectedValue.Length - 5))
            If CallIdTail > 3000 Then
                CallIdTail = CallIdTail - 3000
            Else
                ' A tail of 3000 or less is clamped to zero rather than borrowing from the leading
                ' digits.
                CallIdTail = 0
            End If
            ' Rebuilds the lower bound with the reduced tail padded to six digits, so
            ' 123456789004500 becomes 123456789001500. Rows up to 3000 IDs behind the position are
            ' read again, which is why the duplicate check below exists. If the tail cannot be
            ' read as a number, ActualFrom stays empty.
            ActualFrom = Mid(TheConnection.LastCollectedValue, 1, TheConnection.LastCollectedValue.Length - 6) & CallIdTail.ToString.PadLeft(6, "0"c)
        Catch ex As Exception

        End Try


        '================================================================
        '========BUILD SQL QUERY TO GET DATE FROM THE PBX ================
        '================================================================
        strSQL = "Select CallID, PhoneNumber, DialedDigits, ActualUserID, Calculated_Extension, "
        strSQL = strSQL & "Calculated_Duration, Calculated_StartedAt,PABXLine  "
        strSQL = strSQL & "FROM [dbo].[CallEx] "
        strSQL = strSQL & "Where CallID > " & ActualFrom & " "

        strSQL = strSQL & "order by CallID "

        WriteToDebug("SQL=" & strSQL)


        ' Unlike Routine 10, the database is named here through Initial Catalog, and the table is
        ' fixed as [dbo].[CallEx].
        connection.ConnectionString = "Data Source=" & TheConnection.IPAddress.ToString & ";Initial Catalog=" & TheConnection.dbName.ToString & ";Persist Security Info=True;User ID=" & TheConnection.UserName & ";Password=" & TheConnection.password


        WriteToDebug("ConStr=" & "Data Source=" & TheConnection.IPAddress.ToString & ";Initial Catalog=" & TheConnection.dbName.ToString & ";Persist Security Info=True;User ID=" & TheConnection.UserName & ";Password=****")


        command.CommandText = strSQL
        ' Same timeout rule as Routine 10: 120 seconds unless SQLConnection.txt holds a whole
        ' number.
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim TempTimeOut As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            TempTimeOut = TempTimeOut.TrimStart.TrimEnd

            If TempTimeOut = "" Then
                command.CommandTimeout = 120
            Else
                Dim TempTimeOut2 As Integer = 120
                Try
                    TempTimeOut2 = CInt(TempTimeOut)
                Catch ex As Exception
                    TempTimeOut2 = 120
                End Try
                command.CommandTimeout = TempTimeOut2
            End If
        Else
            command.CommandTimeout = 120
        End If

        command.Connection = connection
        dadapter.SelectCommand = command
        Try
            WriteToDebug("Connecting")
            UpdateScreenText("Connecting...", False)
            WriteToDebug("Connected - About to open")
            connection.Open()
            WriteToDebug("Opened - About to fill")
            dadapter.Fill(dset, "GetDataFromPBX")
            WriteToDebug("Filling complete")
            ' As in Routine 10, the connection closes before any row is handled.
            connection.Close()
            ReplaceHashInValues(dset.Tables("GetDataFromPBX"))
            WriteToDebug("Closed")
            UpdateScreenText("Connected!!!", False)
        Catch ex As Exception
            connection.Close()
            WriteToDebug("Prob=>" & ex.Message)
            ' Connection errors often carry their detail in the inner exception, so that message
            ' is logged too.
            If ex.InnerException IsNot Nothing Then
                WriteToDebug("INNER=>" & ex.InnerException.Message)
            End If
            UpdateScreenText("Problem getting data from MyPBX - Routine 11" & vbNewLine & "Full Exception -> " & ex.Message, True)

            Return 0
        End Try

        Try
            WriteToDebug("1")
            If dset.Tables("GetDataFromPBX").Rows.Count > 0 Then
                WriteToDebug("2")
                counter = dset.Tables("GetDataFromPBX").Rows.Count
                WriteToDebug("3 - Found " & counter.ToString & " calls")
                UpdateScreenText("Found " & counter.ToString & " calls", True)
                For recCount As Integer = 0 To counter - 1 Step 1
                    aryDatFromSQL = ""
                    ' Eight columns are selected. The loop needs at least seven before it will
                    ' build a line.
                    If dset.Tables("GetDataFromPBX").Columns.Count >= 7 Then
                        Try
                            Dim TmpDateCall As New DateTime
                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("CallID").ToString & "#"
                            Dim TempStr As String = ""
                            TempStr = dset.Tables(0).Rows(recCount).Item("PhoneNumber").ToString


                            ' A PhoneNumber of twelve or more characters loses its first eight. A
                            ' fourteen-character value keeps its last six, and shorter values are
                            ' kept whole.
                            If TempStr.Length >= 12 Then
                                TempStr = Mid(TempStr, 9)
                            End If

                            aryDatFromSQL = aryDatFromSQL & TempStr & "#"
                            ' The output order differs from the SELECT: PABXLine comes before the
                            ' start time, which is last. Nulls become empty text, with no ISDBNULL
                            ' marker.
                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("DialedDigits").ToString & "#"
                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("ActualUserID").ToString & "#"
                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("Calculated_Extension").ToString & "#"
                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("Calculated_Duration").ToString & "#"
                            aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("PABXLine").ToString & "#"

                            Try
                                Dim tmpst = dset.Tables(0).Rows(recCount).Item("Calculated_StartedAt").ToString
                                WriteToDebug("tmpst " & tmpst)
                                ' Same fixed-position parse as Routine 10, but with no GMT shift.
                                ' On failure TmpDateCall keeps its default value, and that default
                                ' is what the duplicate check compares.
                                TmpDateCall = New DateTime(CInt(Mid(tmpst, 1, 4)), CInt(Mid(tmpst, 6, 2)), CInt(Mid(tmpst, 9, 2)), CInt(Mid(tmpst, 12, 2)), CInt(Mid(tmpst, 15, 2)), CInt(Mid(tmpst, 18, 2)))
                                aryDatFromSQL = aryDatFromSQL & TmpDateCall.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            Catch ex As Exception
                                Try
                                    aryDatFromSQL = aryDatFromSQL & dset.Tables(0).Rows(recCount).Item("Calculated_StartedAt").ToString.TrimStart.TrimEnd & "#"
                                Catch ex3 As Exception
                                    aryDatFromSQL = aryDatFromSQL & "Unknown_Date_Time" & "#"
                                End Try

                            End Try


                            aryDatFromSQL = aryDatFromSQL.Replace(",", "")
                            aryDatFromSQL = aryDatFromSQL.Replace(vbNewLine, "")
                            aryDatFromSQL = aryDatFromSQL.Replace(vbCr, "")
                            aryDatFromSQL = aryDatFromSQL.Replace(vbLf, "")
                            aryDatFromSQL = aryDatFromSQL.Replace("""", "")

                            aryDatFromSQL = aryDatFromSQL.Replace("#", ",")
                            aryDatFromSQL = aryDatFromSQL.Replace("'", "")

                            WriteToDebug("TempStr:" & aryDatFromSQL)


                            ' Holds the key of this row, CallID plus start time, together with the
                            ' finished line. DateAdded is set only when the row is written.
                            Dim TempDupObject As New DuplicateChecking
                            TempDupObject.uniqueid = dset.Tables(0).Rows(recCount).Item("CallID").ToString
                            TempDupObject.DatetimeOfCall = TmpDateCall
                            TempDupObject.CompleteRec = aryDatFromSQL
                            Dim FoundDup As Boolean = False

                            ' Scans the whole list with no early exit. Any entry matching both
                            ' CallID and start time marks the row as already sent.
                            For recUniqueCheck As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                Dim tmprec As DuplicateChecking = Checklist_Working(recUniqueCheck)
                                If tmprec.uniqueid = TempDupObject.uniqueid And tmprec.DatetimeOfCall = TempDupObject.DatetimeOfCall Then
                                    FoundDup = True
                                End If
                            Next

                            ' When the list has reached gbl_MaxBuffer, it is sorted oldest first
                            ' by DateAdded and the five oldest entries are removed. With a limit
                            ' of 100, a full list drops to 95 before this row is added. If fewer
                            ' than five exist, the catch stops the removal part-way. The trim runs
                            ' after the duplicate scan, so that scan saw the full list.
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


                            If FoundDup = False Then
                                ' The entry is added only after the write succeeds. A failed write
                                ' leaves the row unrecorded, so a later poll can still send it.
                                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", aryDatFromSQL & vbNewLine, True, System.Text.Encoding.ASCII)
                                TempDupObject.DateAdded = Now
                                Checklist_Working.Add(TempDupObject)

                                UpdateScreenText("Sending To Dranolia", True)
                                WriteToDebug("Sent data:" & aryDatFromSQL)


                                TheConnection.CallCount = TheConnection.CallCount + 1
                                TheConnection.lastCollected = Now
                            Else
                                UpdateScreenText("Already Sent Record", False)
                            End If
                            ' The position moves once the row is written or found already sent.
                            Try

                                TheConnection.LastCollectedValue = dset.Tables(0).Rows(recCount).Item("CallID").ToString
                                WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                            Catch ex3 As Exception

                            End Try

                        Catch ex As IO.IOException
                            ' A line that cannot be written ends the batch here, so the next poll
                            ' reads this row and the ones after it again.
                            Exit For
                        Catch ex As Exception
                            ' Any other error in building the row is logged and the loop moves on.
                            ' The position is not advanced for that row.
                            WriteToDebug("Problem in the data interp---EX=" & ex.Message)
                        End Try
                    Else
                        WriteToDebug("Not enough columns")
                    End If

                Next
                UpdateScreenText("Data submission complete", True)

                WriteToDebug("Saved TempData")
                ' Called once after the loop, and only when rows were found.
                Save_TempData()

            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If
            CheckForFileMoving()
        Catch ex As Exception
            UpdateScreenText("Problem sending data - Routine 11" & vbNewLine & "Full Exception -> " & ex.Message, True)
            counter = 0
        End Try

        ' Duplicates and rows skipped by errors are still included in this count.
        Return counter

    End Function


End Class

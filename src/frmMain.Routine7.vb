' Polls a MySQL call-record table for rows whose id is above the last id stored on TheConnection,
' fetching at most 1000 per call in id order and optionally only for client ids listed in a local
' file. Each row is flattened into one comma-separated line and appended to a temp file beside the
' executable, unless Checklist_Working already holds a record with the same id and call time.
' TheConnection carries the last id, call count and last-collected time from one poll to the next,
' while Checklist_Working is a size-capped list of recently written records. After the rows,
' Save_TempData and then CheckForFileMoving run, and the function returns the number of rows
' fetched.
Imports MySql.Data.MySqlClient ' ADD IN THE REFERENCE THEN YOU WILL BE ABLE TO IMPORT THIS NAMESPACE

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the number of rows the query returned, not the number written. It returns 0 when the
    ''' fetch fails, when nothing is new, or when the row-processing block throws.
    ''' </summary>
    Private Function GoAndCheckForData_Routine7() As Integer
        Dim i, returnval As Integer
        returnval = 0
        i = 0
        Dim sql As String = ""
        Dim mycon As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim ds As New DataSet

        If (TheConnection.LastCollectedValue = "-1") Then TheConnection.LastCollectedValue = (0)
        If TheConnection.LastCollectedValue = "-1" Then
            returnval = 0
        Else
            ' The two DATE_FORMAT columns come back as fixed-width text, which the row loop below
            ' cuts apart by character position instead of parsing by culture.
            sql = "SELECT id, calltype, client_client_ID, client_Extension_id, client_name, extension_number, flow, channel, partyid, "
            sql = sql & "DATE_FORMAT(start,'%Y-%m-%d %H:%i:%S') start_time,"
            sql = sql & "DATE_FORMAT(answer,'%Y-%m-%d %H:%i:%S') answer_time,"
            sql = sql & "duration, disposion, costext, application, callerid, callid, hangupcause "
            sql = sql & "FROM `" & TheConnection.dbName.ToString & "`.`" & TheConnection.tablename.ToString & "` "
            ' When UseAllFields.txt exists, its trimmed ASCII text is a comma-separated list of
            ' client ids. For example, "12, '15'" produces "in (@company0,@company1)" bound to
            ' "12" and "15". An empty file leaves only the id filter.
            If (My.Computer.FileSystem.FileExists("UseAllFields.txt")) Then
                Dim AllCompanies As String = ""
                AllCompanies = My.Computer.FileSystem.ReadAllText("UseAllFields.txt", System.Text.Encoding.ASCII).Trim
                sql = sql & "Where ID > @lastid "
                cmd.Parameters.AddWithValue("@lastid", TheConnection.LastCollectedValue)
                If (AllCompanies <> "") Then
                    sql = sql & "and  client_client_ID in ("
                    Dim companyIds() As String = AllCompanies.Split(","c)
                    For c = 0 To companyIds.Length - 1
                        If c > 0 Then sql = sql & ","
                        sql = sql & "@company" & c.ToString
                        cmd.Parameters.AddWithValue("@company" & c.ToString, companyIds(c).Trim.Trim("'"c))
                    Next
                    sql = sql & ")"
                End If
            Else
                sql = sql & "Where ID > @lastid "
                cmd.Parameters.AddWithValue("@lastid", TheConnection.LastCollectedValue.ToString)
            End If

            ' Ordering by id together with the advancing last id lets consecutive polls page
            ' through a large backlog 1000 rows at a time.
            sql = sql & "order by id limit 1000 "

            WriteToDebug("SQL=" & sql)
            ' The two Zero Datetime options let the connector read zero dates without throwing.
            mycon.ConnectionString = "Server=" & TheConnection.IPAddress.ToString & "; Port=" & TheConnection.Port.ToString & "; Database=" & TheConnection.dbName.ToString & "; Uid=" & TheConnection.UserName.ToString & "; Pwd=" & TheConnection.password.ToString & "; Convert Zero Datetime=True; Allow Zero Datetime=True;"

            cmd.CommandText = sql

            ' SQLConnection.txt, if present, holds the command timeout in seconds. Blank text, a
            ' missing file or text that CType cannot convert all give 120; " 45 " trims to 45.
            If (My.Computer.FileSystem.FileExists("SQLConnection.txt")) Then
                Dim myvalue As String
                myvalue = My.Computer.FileSystem.ReadAllText("SQLConnection.txt") ' gets command timeout
                myvalue = myvalue.TrimStart.TrimEnd
                If (myvalue = "") Then
                    cmd.CommandTimeout = 120
                Else
                    Dim myvalue2 As Integer
                    myvalue2 = 120
                    Try
                        myvalue2 = CType(myvalue, Integer)
                    Catch ex As Exception
                        myvalue2 = 120
                    End Try
                    cmd.CommandTimeout = myvalue2
                End If
            Else
                cmd.CommandTimeout = 120
            End If
            cmd.Connection = mycon


            da.SelectCommand = cmd

            Try
                UpdateScreenText("Connecting...", False)
                mycon.Open()
                ' The result goes into a table named GetDataFromPBX. Because it is the only table
                ' in ds, later code reaches the same table through Tables(0).
                da.Fill(ds, "GetDataFromPBX")
                mycon.Close()
                ' This runs on the whole table before any row is joined with '#' separators below.
                ReplaceHashInValues(ds.Tables("GetDataFromPBX"))
                UpdateScreenText("Connected!!!", False)
            Catch ex As Exception
                ' A failed fetch returns 0 without touching LastCollectedValue, so the next poll
                ' asks for the same rows again.
                mycon.Close()
                UpdateScreenText("Problem getting data from MyPBX - Routine 7" & vbCrLf & "Full Exception -> " & ex.Message, True)
                Return 0
            End Try

            Try

                If (ds.Tables("GetDataFromPBX").Rows.Count > 0) Then
                    i = ds.Tables("GetDataFromPBX").Rows.Count
                    UpdateScreenText("Found " & i.ToString & " calls", True)
                    For x As Integer = 0 To i - 1
                        Dim tempstr As String = ""
                        ' The column count belongs to the table, so this test passes or fails for
                        ' every row alike.
                        If (ds.Tables("GetDataFromPBX").Columns.Count >= 10) Then
                            ' Any other exception for a row than a failed write skips that row
                            ' silently, and nothing is written for it.
                            Try
                                ' Nothing here is Date.MinValue. After both time blocks, mytime
                                ' holds the answer time if it parsed, otherwise the start time if
                                ' that parsed, otherwise MinValue. That value becomes the
                                ' duplicate-check time.
                                Dim mytime As New Date
                                mytime = Nothing

                                Try
                                    Dim tmpstart As String
                                    Dim tmpstart1 As Date
                                    tmpstart = ds.Tables(0).Rows(x).Item("start_time").ToString()
                                    ' Converts the string into a datetime as I trust the date time format on the PC
                                    WriteToDebug("tmpst " & tmpstart)
                                    ' remove the " from date
                                    tmpstart = tmpstart.Replace("""", "")
                                    ' The positions follow the YYYY-MM-DD HH:MM:SS layout from the
                                    ' query: year at 1–4, month at 6–7, day at 9–10, hour at
                                    ' 12–13, minute at 15–16 and second at 18–19. A NULL column
                                    ' yields "", so CInt throws and the fallback below runs.
                                    tmpstart1 = New Date(CInt(Mid(tmpstart, 1, 4)), CInt(Mid(tmpstart, 6, 2)), CInt(Mid(tmpstart, 9, 2)), CInt(Mid(tmpstart, 12, 2)), CInt(Mid(tmpstart, 15, 2)), CInt(Mid(tmpstart, 18, 2)))
                                    mytime = tmpstart1
                                    tempstr = tempstr & mytime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                Catch ex As Exception
                                    Try
                                        ' If this column cannot be read either, the field becomes
                                        ' the literal placeholder, so every row still has exactly
                                        ' one start field.
                                        tempstr = tempstr & ds.Tables(0).Rows(x).Item("connect_time").ToString.TrimStart.TrimEnd & "#"
                                    Catch ex32 As Exception
                                        tempstr = tempstr & "Unknown_Date_Time" & "#"
                                    End Try
                                End Try

                                Try
                                    Dim tmpstart As String
                                    Dim tmpstart1 As Date
                                    tmpstart = ds.Tables(0).Rows(x).Item("answer_time").ToString()
                                    ' Converts the string into a datetime as I trust the date time format on the PC
                                    WriteToDebug("tmpst " & tmpstart)
                                    ' remove the " from date
                                    tmpstart = tmpstart.Replace("""", "")
                                    ' An unanswered call has a NULL answer_time. The parse then
                                    ' throws and mytime keeps the start time set above.
                                    tmpstart1 = New Date(CInt(Mid(tmpstart, 1, 4)), CInt(Mid(tmpstart, 6, 2)), CInt(Mid(tmpstart, 9, 2)), CInt(Mid(tmpstart, 12, 2)), CInt(Mid(tmpstart, 15, 2)), CInt(Mid(tmpstart, 18, 2)))
                                    mytime = tmpstart1
                                    tempstr = tempstr & mytime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                Catch ex As Exception
                                    Try
                                        tempstr = tempstr & ds.Tables(0).Rows(x).Item("connect_time").ToString.TrimStart.TrimEnd & "#"
                                    Catch ex32 As Exception
                                        tempstr = tempstr & "Unknown_Date_Time" & "#"
                                    End Try
                                End Try


                                ' The fields are appended in a fixed order after the two times,
                                ' ending with id and hangupcause, so each line has 17 fields and a
                                ' trailing separator.
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("calltype").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("client_client_ID").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("client_Extension_id").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("client_name").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("extension_number").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("flow").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("channel").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("partyid").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("duration").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("disposion").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("costext").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("application").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("callerid").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("id").ToString & "#"
                                tempstr = tempstr & ds.Tables(0).Rows(x).Item("hangupcause").ToString & "#"
                                ' Commas in the data are removed before '#' becomes the separator,
                                ' so a value cannot add a column. Line breaks are removed so each
                                ' record stays on one line.
                                tempstr = tempstr.Replace(",", "")
                                tempstr = tempstr.Replace(ControlChars.CrLf, "")
                                tempstr = tempstr.Replace(Chr(13), "")
                                tempstr = tempstr.Replace(Chr(10), "")
                                tempstr = tempstr.Replace("#", ",")
                                ' Quotes in the data are dropped, so they cannot split a field.
                                tempstr = tempstr.Replace("""", "")
                                tempstr = tempstr.Replace("'", "")

                                WriteToDebug("TempStr:" & tempstr)

                                Dim foundentry As Boolean
                                ' check if we can find the entry in the duplicate checking
                                Dim tmpdupchk As New DuplicateChecking
                                ' DataTable column lookup ignores case, so "ID" reads the same
                                ' column as "id".
                                tmpdupchk.uniqueid = ds.Tables(0).Rows(x).Item("ID").ToString

                                ' Any time older than ten hours, including MinValue from a row
                                ' whose dates did not parse, is replaced with the current time,
                                ' and a note is appended to _working.txt.
                                If (mytime < Now.AddHours(-10)) Then
                                    mytime = Now
                                    My.Computer.FileSystem.WriteAllText("_working.txt", "Just corrected the datetime" & ControlChars.CrLf, True)
                                End If
                                tmpdupchk.DatetimeOfCall = mytime.ToString("yyyy-MM-dd HH:mm:ss")
                                tmpdupchk.CompleteRec = tempstr


                                foundentry = False
                                ' A match needs both the same id and the same formatted call time.
                                ' The scan keeps going after a match but does not change the
                                ' result.
                                For z = Checklist_Working.Count - 1 To 0 Step -1
                                    Dim x2 As DuplicateChecking = Checklist_Working(z)

                                    If x2.uniqueid = tmpdupchk.uniqueid And x2.DatetimeOfCall = tmpdupchk.DatetimeOfCall Then
                                        foundentry = True
                                    End If
                                Next

                                ' Once the list reaches gbl_MaxBuffer, it is sorted oldest-first
                                ' by DateAdded and the five oldest are dropped. With a cap of 100,
                                ' the list goes from 100 to 95 and then to 96 after the add. With
                                ' fewer than five entries, RemoveAt throws and the empty Catch
                                ' ends the trimming early.
                                If Checklist_Working.Count >= gbl_MaxBuffer Then
                                    Try
                                        Checklist_Working.Sort(Function(a, b) a.DateAdded.CompareTo(b.DateAdded))
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                    Catch ex As Exception

                                    End Try

                                End If

                                If foundentry = False Then
                                    ' Each line is appended in ASCII. An IOException thrown here
                                    ' is caught by the handler at the end of the row, which stops
                                    ' the batch before this row is added to Checklist_Working or
                                    ' LastCollectedValue moves past it.
                                    My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", tempstr & ControlChars.CrLf, True, System.Text.Encoding.ASCII)
                                    ' DateAdded is set only for records actually written, which is
                                    ' the order the trimming above sorts by.
                                    tmpdupchk.DateAdded = Now
                                    Checklist_Working.Add(tmpdupchk)
                                    UpdateScreenText("Sending To Dranolia", True)
                                    WriteToDebug("Sent data:" & tempstr)

                                    ' The count and the last-collected time change only for newly
                                    ' written records, not for duplicates.
                                    TheConnection.CallCount += 1
                                    TheConnection.lastCollected = Now
                                Else
                                    UpdateScreenText("Already Sent Record", False)
                                End If
                                Try
                                    ' This advances for every row, including duplicates, once its
                                    ' line is written. After the batch it holds the highest id,
                                    ' because rows come back ordered by id.
                                    Me.TheConnection.LastCollectedValue = ds.Tables(0).Rows(x).Item("ID").ToString
                                    ' LastCollectedValue now holds the id of the row just handled.
                                    ' A row skipped by the silent handler does not move it.
                                    WriteToDebug("Updating Lastuniqueid:" & Me.TheConnection.LastCollectedValue.ToString)
                                Catch ex As Exception

                                End Try
                            Catch ex As IO.IOException
                                ' A line that cannot be written ends the batch here, so the next
                                ' poll reads this row and the ones after it again.
                                Exit For
                            Catch ex As Exception
                            End Try
                        End If

                    Next
                    ' These steps run even when the loop ended early on a write failure, because
                    ' Exit For only leaves the loop.
                    UpdateScreenText("Data submission complete", True)
                    WriteToDebug("Saved TempData")

                    ' Save_TempData runs once per non-empty batch, after every row has been
                    ' handled.
                    Save_TempData() ' save the last calls record just in case the program crashes

                Else
                    WriteToDebug("No New Calls Found")
                    UpdateScreenText("No New Calls Found", True)
                End If
                ' CheckForFileMoving runs after both an empty and a non-empty result, but is
                ' skipped if this block throws first.
                CheckForFileMoving()
            Catch ex As Exception
                UpdateScreenText("Problem sending data - Routine 7" & vbCrLf & "Full Exception -> " & ex.Message, True)
                ' Any exception in this block makes the function return 0, even though some rows
                ' may already have been written and the last id advanced.
                i = 0
            End Try

            returnval = i
        End If

        Return returnval
    End Function

End Class

' Polls a MySQL call-record table for rows whose Man_seq is at or above a stored resume point, and
' turns each row into one comma-separated line that is appended to a temporary file in the
' application folder. Each row passes an optional tenant filter read from UseAllFields.txt. It is
' then built with '#' separators that later become commas, and checked against the shared
' Checklist_Working buffer so that a line already written with the same Man_seq and content is
' skipped. TheConnection supplies the server settings and holds the resume point, call count and
' last-collected time, which this routine updates as rows are handled. After the batch,
' Save_TempData and CheckForFileMoving run, and the screen statistics are refreshed.
Imports MySql.Data.MySqlClient
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Goldtel-MYSQL"

    ''' <summary>
    ''' Returns -10 when opening the connection or filling the dataset fails. Otherwise it returns
    ''' the number of rows fetched, which includes duplicates and rows dropped by the tenant filter,
    ''' not only the lines written.
    ''' </summary>
    Private Function GoAndCheckForData_Routine6() As Integer
        WriteToDebug("Entered Routine 6")
        Dim RecordsFound As Integer = 0
        Dim completestring As String = ""
        Dim tmpstring As String = ""
        Dim cn As New MySql.Data.MySqlClient.MySqlConnection
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim d As New System.Data.DataSet
        ' A stored value of "-1" is turned into 0, so the query then starts from Man_seq 0 and
        ' reads every row in the table.
        If TheConnection.LastCollectedValue = "-1" Then TheConnection.LastCollectedValue = 0
        If TheConnection.LastCollectedValue = "-1" Then
            Return 0
        End If
        WriteToDebug("Building SQL")

        tmpstring = "SELECT c_tenant_id,c_id,c_seq,c_direction,c_type,c_pbxuser, "
        tmpstring &= "c_result,c_rescode,c_q850code,c_ars,c_phoneid,c_number,c_real_number,c_pbx_number, "
        tmpstring &= "c_user,c_real_pbx_number,"
        tmpstring &= "DATE_FORMAT(c_start,'%Y-%m-%d %H:%i:%S') c_start,"
        tmpstring &= "DATE_FORMAT(c_start_talking,'%Y-%m-%d %H:%i:%S') c_start_talking, "
        tmpstring &= "DATE_FORMAT(c_end,'%Y-%m-%d %H:%i:%S') c_end, "
        tmpstring &= "DATE_FORMAT(InsertedDateTime,'%Y-%m-%d %H:%i:%S') InsertedDateTime, "
        tmpstring &= "Man_seq "
        ' Database and table names cannot be bound as parameters, so each is wrapped in backticks,
        ' and any backtick inside the name is doubled to keep it within its quotes.
        tmpstring = tmpstring & "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "` "
        ' The comparison is >= rather than >, which is what lets the rows inside the five-sequence
        ' overlap set at the end of each row be read again on the next poll.
        tmpstring = tmpstring & "Where (Man_seq >= @LastCollectedValue) "
        ' Rows arrive in ascending Man_seq, so the resume point that is updated after each row
        ' ends up based on the highest sequence handled.
        tmpstring &= "order by Man_seq "

        WriteToDebug("|" & tmpstring & "|")

        cn.ConnectionString = "Server=" & TheConnection.IPAddress.ToString & "; Port=" & TheConnection.Port.ToString & "; Database=" & TheConnection.dbName.ToString & "; Uid=" & TheConnection.UserName.ToString & "; Pwd=" & TheConnection.password.ToString & "; Convert Zero Datetime=True; Allow Zero Datetime=True;"


        ' The string assigned in this branch replaces the one built just above. With integrated
        ' security, the user name and password are left out.
        If TheConnection.UseWinAuth = True Then
            WriteToDebug("Using Win Auth")
            cn.ConnectionString = "Data Source=" & TheConnection.IPAddress.ToString & ";Port=" & TheConnection.Port.ToString & ";Initial Catalog=" & TheConnection.dbName.ToString & ";Persist Security Info=True;Integrated Security=SSPI"
        Else
            WriteToDebug("No Win Auth")
            cn.ConnectionString = "Data Source=" & TheConnection.IPAddress.ToString & ";Port=" & TheConnection.Port.ToString & ";Initial Catalog=" & TheConnection.dbName.ToString & ";Persist Security Info=True;User ID=" & TheConnection.UserName & ";Password=" & TheConnection.password
        End If
        Dim logConnectionString As String = cn.ConnectionString
        Dim logPassword As String = TheConnection.password.ToString
        ' The password is masked wherever it occurs in the logged copy only. An empty password is
        ' skipped because String.Replace throws when the search string is empty.
        If Not String.IsNullOrEmpty(logPassword) Then logConnectionString = logConnectionString.Replace(logPassword, "*****")
        WriteToDebug("Connection String=" & logConnectionString)
        cmd.CommandText = tmpstring
        ' The resume point is bound in its string form, so the lower bound never has to be
        ' concatenated into the SQL text.
        cmd.Parameters.AddWithValue("@LastCollectedValue", TheConnection.LastCollectedValue.ToString)
        cmd.Connection = cn
        da.SelectCommand = cmd
        Try
            WriteToDebug("Opening Connection")
            cn.Open()
            WriteToDebug("Filling Dataset")
            ' The new dataset holds just this one named table, so the later references by name and
            ' by Tables(0) reach the same rows.
            da.Fill(d, "Goldtel")
            cn.Close()
            ' ReplaceHashInValues runs after the connection is closed and before any row is built,
            ' so it sees every value that will later be joined with '#' separators.
            ReplaceHashInValues(d.Tables("Goldtel"))
            WriteToDebug("Connection Closed")
        Catch ex As Exception
            ' On failure no line is written and the resume point is left unchanged, so the next
            ' poll repeats the same query.
            cn.Close()
            WriteToDebug("Got Error:" & ex.Message)
            Return -10
        End Try

        Try

            If d.Tables.Item("Goldtel").Rows.Count > 0 Then
                Dim allowedtenents As New List(Of String)
                ' The relative path resolves against the current working directory, while the
                ' output file is placed under Application.StartupPath.
                If My.Computer.FileSystem.FileExists("UseAllFields.txt") = True Then
                    WriteToDebug("2UAF - Getting Tenent List")
                    Dim tenentlist As String = ""
                    tenentlist = My.Computer.FileSystem.ReadAllText("UseAllFields.txt", System.Text.Encoding.ASCII).Trim
                    WriteToDebug("2UAF - Tenent List=" & tenentlist)
                    If tenentlist.Trim <> "" Then
                        '             UseAllFields.txt
                        'Tenent id
                        Try
                            ' Entries are split on commas and trimmed, so "12, 15" gives "12" and
                            ' "15". The tenant match later is an exact string comparison.
                            Dim arr_Commas() As String = tenentlist.Split(",")
                            If UBound(arr_Commas) < 0 Then
                            Else
                                For loopCommas As Integer = 0 To UBound(arr_Commas) Step 1
                                    allowedtenents.Add(arr_Commas(loopCommas).Trim)
                                    WriteToDebug("3UAF - Tenent " & loopCommas.ToString & "=" & arr_Commas(loopCommas).Trim)
                                Next
                            End If
                        Catch ex As Exception
                            WriteToDebug("3UAF - Problem = " & ex.Message)
                        End Try
                    End If
                End If

                ' RecordsFound is taken before any filtering or duplicate check, and it is the
                ' value returned.
                RecordsFound = d.Tables.Item("Goldtel").Rows.Count
                WriteToDebug("Got Records - " & RecordsFound.ToString)
                UpdateScreenText("Got " & RecordsFound.ToString & " calls", False)
                For loopcounter As Integer = 0 To RecordsFound - 1
                    completestring = ""
                    'If the count is less than 5 - then no good
                    If Not d.Tables.Item("Goldtel").Columns.Count < 5 Then
                        Dim tenent As String = ""

                        ' A null tenant id gives "", which matches no listed tenant.
                        tenent = d.Tables(0).Rows(loopcounter)("c_tenant_id").ToString

                        Dim tenentok As Boolean = True
                        ' The filter applies whenever the file exists. If the file is empty, the
                        ' allowed list stays empty, no tenant id can match, and every row is
                        ' skipped.
                        If My.Computer.FileSystem.FileExists("UseAllFields.txt") = True Then
                            WriteToDebug("01UAF - Allowed Tenent Started")
                            WriteToDebug("02UAF - Checking Tenent:" & tenent.ToString)
                            If allowedtenents.IndexOf(tenent) >= 0 Then
                                WriteToDebug("03UAF - Found Tenent")
                            Else
                                WriteToDebug("04UAF - No Match")
                                tenentok = False
                            End If
                        End If


                        If tenentok = True Then
                            WriteToDebug("Got Correct columns")
                            Try

                                ' The output order is set here, not by the SELECT: c_ars comes
                                ' before c_q850code and c_rescode, for example. Each of the
                                ' twenty-one fields is closed by '#', and moving one shifts the
                                ' column positions of every written line.
                                completestring = d.Tables(0).Rows(loopcounter)("c_tenant_id").ToString & "#"
                                completestring &= d.Tables(0).Rows(loopcounter)("c_id").ToString & "#"
                                completestring &= d.Tables(0).Rows(loopcounter)("c_seq").ToString & "#"
                                completestring &= d.Tables(0).Rows(loopcounter)("c_direction").ToString & "#"
                                completestring &= d.Tables(0).Rows(loopcounter)("c_type").ToString & "#"
                                completestring &= d.Tables(0).Rows(loopcounter)("c_pbxuser").ToString & "#"
                                completestring &= d.Tables(0).Rows(loopcounter)("c_result").ToString & "#"
                                completestring &= d.Tables(0).Rows(loopcounter)("c_ars").ToString & "#"

                                Try
                                    ' A null value is written as the literal ISDBNULL marker. A
                                    ' failure while reading the column writes the same marker, so
                                    ' the field count stays the same.
                                    If IsDBNull(d.Tables(0).Rows(loopcounter)("c_q850code")) Then
                                        completestring = completestring & "ISDBNULL#"
                                    Else
                                        completestring = completestring & d.Tables(0).Rows(loopcounter)("c_q850code").ToString & "#"
                                    End If
                                Catch ex As Exception
                                    completestring = completestring & "ISDBNULL#"
                                End Try

                                Try
                                    If IsDBNull(d.Tables(0).Rows(loopcounter)("c_rescode")) Then
                                        completestring = completestring & "ISDBNULL#"
                                    Else
                                        completestring = completestring & d.Tables(0).Rows(loopcounter)("c_rescode").ToString & "#"
                                    End If
                                Catch ex As Exception
                                    completestring = completestring & "ISDBNULL#"
                                End Try


                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_phoneid").ToString & "#"
                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_number").ToString & "#"
                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_real_number").ToString & "#"
                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_pbx_number").ToString & "#"
                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_user").ToString & "#"
                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_real_pbx_number").ToString & "#"
                                Try
                                    ' A null start time writes ISDBNULL. Any exception in this
                                    ' outer block appends nothing for this field.
                                    If IsDBNull(d.Tables(0).Rows(loopcounter)("c_start")) Then
                                        completestring = completestring & "ISDBNULL#"
                                    Else
                                        Dim finaldate As Date = Nothing
                                        Try
                                            Dim tmpst As String = d.Tables(0).Rows(loopcounter)("c_start").ToString
                                            WriteToDebug("tmpst " & tmpst)
                                            tmpst = tmpst.Replace("""", "")
                                            ' Quote marks are stripped first so the Mid positions
                                            ' line up with the DATE_FORMAT text: year 1-4, month
                                            ' 6-7, day 9-10, hour 12-13, minute 15-16, second
                                            ' 18-19. Parsing and reformatting gives the same
                                            ' layout with two-digit parts.
                                            Dim cell As New DateTime(CInt(Mid(tmpst, 1, 4)), CInt(Mid(tmpst, 6, 2)), CInt(Mid(tmpst, 9, 2)), CInt(Mid(tmpst, 12, 2)), CInt(Mid(tmpst, 15, 2)), CInt(Mid(tmpst, 18, 2)))
                                            finaldate = cell
                                            completestring = completestring & finaldate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                        Catch ex As Exception
                                            ' When the text cannot become a valid DateTime, for
                                            ' example when the month or day is zero, the trimmed
                                            ' raw text is written instead. Unknown_Date_Time is
                                            ' written only if reading the value also fails.
                                            Try
                                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_start").ToString.TrimStart.TrimEnd & "#"

                                            Catch ex2 As Exception
                                                completestring = completestring & "Unknown_Date_Time#"

                                            End Try
                                        End Try
                                    End If

                                Catch ex As Exception

                                End Try


                                Try
                                    ' Same parse-then-fallback pattern as the start time, but an
                                    ' exception in the outer block writes ISDBNULL rather than
                                    ' nothing.
                                    If IsDBNull(d.Tables(0).Rows(loopcounter)("c_start_talking")) Then
                                        completestring = completestring & "ISDBNULL#"
                                    Else
                                        Dim finaldate As Date = Nothing
                                        Try
                                            Dim tmpst As String = d.Tables(0).Rows(loopcounter)("c_start_talking").ToString
                                            WriteToDebug("tmpst " & tmpst)
                                            tmpst = tmpst.Replace("""", "")
                                            Dim cell As New DateTime(CInt(Mid(tmpst, 1, 4)), CInt(Mid(tmpst, 6, 2)), CInt(Mid(tmpst, 9, 2)), CInt(Mid(tmpst, 12, 2)), CInt(Mid(tmpst, 15, 2)), CInt(Mid(tmpst, 18, 2)))
                                            finaldate = cell
                                            completestring = completestring & finaldate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                        Catch ex As Exception
                                            Try
                                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_start_talking").ToString.TrimStart.TrimEnd & "#"

                                            Catch ex2 As Exception
                                                completestring = completestring & "Unknown_Date_Time#"

                                            End Try
                                        End Try
                                    End If

                                Catch ex As Exception
                                    completestring = completestring & "ISDBNULL#"
                                End Try

                                ' This is declared outside the try so it can be stored on the
                                ' duplicate record. It stays Nothing, which is DateTime.MinValue,
                                ' when c_end is null or cannot be parsed.
                                Dim finalCalledDateTime As Date = Nothing
                                Try
                                    If IsDBNull(d.Tables(0).Rows(loopcounter)("c_end")) Then
                                        completestring = completestring & "ISDBNULL#"
                                    Else
                                        Try
                                            Dim tmpst As String = d.Tables(0).Rows(loopcounter)("c_end").ToString
                                            WriteToDebug("tmpst " & tmpst)
                                            tmpst = tmpst.Replace("""", "")
                                            Dim cell As New DateTime(CInt(Mid(tmpst, 1, 4)), CInt(Mid(tmpst, 6, 2)), CInt(Mid(tmpst, 9, 2)), CInt(Mid(tmpst, 12, 2)), CInt(Mid(tmpst, 15, 2)), CInt(Mid(tmpst, 18, 2)))
                                            finalCalledDateTime = cell
                                            completestring = completestring & finalCalledDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                        Catch ex As Exception
                                            Try
                                                completestring = completestring & d.Tables(0).Rows(loopcounter)("c_end").ToString.TrimStart.TrimEnd & "#"

                                            Catch ex2 As Exception
                                                completestring = completestring & "Unknown_Date_Time#"

                                            End Try
                                        End Try
                                    End If

                                Catch ex As Exception
                                    completestring = completestring & "ISDBNULL#"
                                End Try

                                Try
                                    ' The insertion time follows the same parse, fallback and
                                    ' ISDBNULL rules as the other date fields.
                                    If IsDBNull(d.Tables(0).Rows(loopcounter)("InsertedDateTime")) Then
                                        completestring = completestring & "ISDBNULL#"
                                    Else
                                        Dim finaldate As Date = Nothing

                                        Try
                                            Dim tmpst As String = d.Tables(0).Rows(loopcounter)("InsertedDateTime").ToString
                                            WriteToDebug("tmpst " & tmpst)
                                            tmpst = tmpst.Replace("""", "")
                                            Dim cell As New DateTime(CInt(Mid(tmpst, 1, 4)), CInt(Mid(tmpst, 6, 2)), CInt(Mid(tmpst, 9, 2)), CInt(Mid(tmpst, 12, 2)), CInt(Mid(tmpst, 15, 2)), CInt(Mid(tmpst, 18, 2)))
                                            finaldate = cell
                                            completestring = completestring & finaldate.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                        Catch ex As Exception
                                            Try
                                                completestring = completestring & d.Tables(0).Rows(loopcounter)("InsertedDateTime").ToString.TrimStart.TrimEnd & "#"

                                            Catch ex2 As Exception
                                                completestring = completestring & "Unknown_Date_Time#"

                                            End Try
                                        End Try
                                    End If

                                Catch ex As Exception
                                    completestring = completestring & "ISDBNULL#"
                                End Try

                                ' Man_seq is both the last field of the line and the key used for
                                ' the duplicate check and the resume point.
                                completestring = completestring & d.Tables(0).Rows(loopcounter)("Man_seq").ToString & "#"

                                ' Commas inside values are removed before the '#' separators
                                ' become commas, so only separators end up as commas. For example,
                                ' "a,b#42#" becomes "ab#42#" and then "ab,42,". Every line ends
                                ' with a trailing comma because the last field is also closed.
                                completestring = completestring.Replace(",", "")

                                completestring = completestring.Replace("#", ",")
                                WriteToDebug("------ Result ---------")
                                WriteToDebug(completestring)
                                WriteToDebug("--------------------")
                                Dim nDuplicateRecord As New DuplicateChecking
                                nDuplicateRecord.uniqueid = d.Tables(0).Rows(loopcounter)("Man_seq").ToString
                                nDuplicateRecord.DatetimeOfCall = finalCalledDateTime
                                nDuplicateRecord.CompleteRec = completestring
                                Dim FoundDuplicate As Boolean = False
                                ' The whole buffer is scanned with no early exit. A duplicate
                                ' needs both the same Man_seq and an identical line, so a re-read
                                ' row whose fields have changed is written again.
                                For loopdup As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                    Dim dp As DuplicateChecking = Checklist_Working.Item(loopdup)
                                    If dp.uniqueid = nDuplicateRecord.uniqueid And dp.CompleteRec = nDuplicateRecord.CompleteRec Then
                                        FoundDuplicate = True
                                    End If
                                Next

                                ' Trimming happens before the new record is added, whether or not
                                ' it is a duplicate. The buffer is sorted oldest first by
                                ' DateAdded and the five oldest entries are dropped. With fewer
                                ' than five entries, RemoveAt throws after emptying the list and
                                ' the empty catch swallows the exception.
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


                                ' A duplicate writes nothing and leaves CallCount unchanged, but
                                ' the resume point below still moves.
                                If FoundDuplicate = True Then
                                Else
                                    WriteToDebug("Got a new record")

                                    UpdateScreenText("Sending to Dranolia", True)
                                    ' The counted progress text appears on rows 0, 25, 50 and so
                                    ' on, and only when that row is new.
                                    If loopcounter Mod 25 = 0 Then
                                        UpdateScreenText("Sending to Dranolia (" & loopcounter.ToString & " of " & RecordsFound.ToString & ")", True)
                                    End If
                                    ' Appends one ASCII line ending in CRLF, creating the file if
                                    ' needed. The buffer entry and counters are updated only after
                                    ' this returns. If the write throws, the row stays out of the
                                    ' buffer and is written on a later poll.
                                    My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\" & "w_db_DatabaseCDR.tmp", completestring & vbCrLf, True, System.Text.Encoding.ASCII)
                                    ' DateAdded is the key the buffer trim sorts on, so it is set
                                    ' just before the record joins the buffer.
                                    nDuplicateRecord.DateAdded = Now
                                    Checklist_Working.Add(nDuplicateRecord)
                                    ' A call is counted once, when its line is written.
                                    TheConnection.CallCount += 1
                                    TheConnection.lastCollected = Now

                                End If
                                Try
                                    ' The resume point is moved five sequences behind the latest
                                    ' Man_seq written, so the next run reads those rows again and the
                                    ' duplicate check drops them. For example, a last Man_seq of
                                    ' 1200 gives a next query of Man_seq >= 1195. This relies on
                                    ' Man_seq being an integer; any other value is ignored by the
                                    ' empty catch.
                                    TheConnection.LastCollectedValue = CInt(nDuplicateRecord.uniqueid) - 5
                                    WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                                    TheConnection.lastCollected = Now
                                Catch ex As Exception
                                End Try
                            Catch ex As IO.IOException
                                ' A line that cannot be written ends the batch here, so the next
                                ' poll reads this row and the ones after it again.
                                Exit For
                            Catch ex As Exception
                                ' Any other failure for a single record is logged, and the loop
                                ' moves on to the next row.
                                WriteToDebug("PROBLEM R6-1" & ex.Message)
                            End Try
                        End If
                    End If
                Next
                ' This is reached after the last row or after a failed write ends the loop early.
                UpdateScreenText("Data submission complete", True)
                WriteToDebug("Save TempData")
                ' Save_TempData runs only when the query returned rows.
                Save_TempData()
            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If
            WriteToDebug("Moving CDR")
            ' Runs whether or not rows were found, but is skipped when an exception reaches the
            ' outer catch.
            CheckForFileMoving()

        Catch ex As Exception
            ' A failure outside the per-row try ends processing of the remaining rows.
            WriteToDebug("PROBLEM R6-2" & ex.Message)

        End Try
        ' Runs on every path except the -10 return for a failed query.
        UpdateScreenStats()
        WriteToDebug("Finished R 6")
        ' The result is 0 when no rows were found, even though the screen and the file step have
        ' still been updated.
        Return RecordsFound
    End Function


#End Region


End Class

' Polls a MySQL call-record table for rows whose id is at or above a stored resume point. Each
' Dial row becomes a comma-separated line appended to a local temp file, and the resume point
' advances. When no usable resume point is stored, GoAndCheckForData_Routine12 first asks
' R12_TryGetLastIDFromDB for the table's highest id, then runs the ranged query. Both methods take
' host, credentials, database, table and resume value from TheConnection, and both read an
' optional command timeout from SQLConnection.txt. Checklist_Working is a bounded in-memory list
' of recently written rows that keeps re-read rows from being written twice.
Imports MySql.Data.MySqlClient
Imports System.Threading

Partial Public Class frmMain
    Inherits Form


    ''' <summary>
    ''' Returns the number of rows the query returned, which includes non-Dial rows and rows skipped
    ''' as already sent. It returns 0 when connecting or filling fails, or when the outer handler
    ''' around the row loop catches an error.
    ''' </summary>
    Private Function GoAndCheckForData_Routine12() As Integer
        Dim RecordsFound As Integer = 0
        Dim strWrite As String = ""

        Dim sqlstrSQLString As String = ""

        Dim cn As New MySqlConnection
        Dim sqlCmd As New MySqlCommand
        Dim sqlDta As New MySqlDataAdapter
        Dim dts As New DataSet

        'Now go fetch data from source ACD_SV
        'Check to see if we changed dbs, or did not have one to begin with
        If ((TheConnection.LastCollectedValue = "-1") Or (TheConnection.LastCollectedValue.Trim = "") Or TheConnection.LastCollectedValue.Contains(vbNullChar)) Then
            ' A resume value that is -1, blank or holds a null character is treated as absent. The
            ' table's current highest id then becomes the starting point, so older rows are not
            ' collected.
            WriteToDebug("Found a -1 or a blank")
            Dim strNewID As String = ""
            WriteToDebug("Trying to get a new ID")
            strNewID = R12_TryGetLastIDFromDB()
            WriteToDebug("After new ID=" & strNewID & "=")
            ' An empty result, from a failed connection or from an empty table whose MAX(id) is
            ' NULL, leaves the stored value as it is, and the query below runs with it.
            If (strNewID <> "") Then
                WriteToDebug("Saving new ID as Current")
                TheConnection.LastCollectedValue = strNewID
                WriteToDebug("Saving tmp data")
                ' Save_TempData is called here, before the fetch, so the seeded id is saved even
                ' if the fetch below fails and returns early.
                Save_TempData()
                WriteToDebug("Moving on with life with the new ID")
            Else
                WriteToDebug("New ID is ||")
            End If
        End If

        ' DATE_FORMAT fixes the Datetime text to a year-month-day, 24-hour form, which the
        ' fixed-position parsing in the row loop relies on. The select lists 17 columns, enough
        ' for the 16-column check below.
        sqlstrSQLString = "SELECT id, DATE_FORMAT(Datetime,'%Y-%m-%d %H:%i:%S') Datetime, Src, Srcname, Dst, Dcontext, Srctrunk, Dsttrunk, Lastapp, "
        sqlstrSQLString = sqlstrSQLString & "Duration, ringduration,talkduration, Disposition, Amaflags, Calltype, Accountcode, uniqueid "
        ' Backticks inside the database and table names are doubled so that each name stays one
        ' quoted identifier.
        sqlstrSQLString = sqlstrSQLString & "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "` "
        ' The bound is inclusive, so the row at the stored id is read again on every poll. The
        ' duplicate buffer below keeps it from being written a second time.
        sqlstrSQLString = sqlstrSQLString & "Where id >= @LastID "
        sqlstrSQLString = sqlstrSQLString & "order by id "
        WriteToDebug(sqlstrSQLString)

        Dim strConnString As String = ""
        ' The 300-second Connection Timeout limits only opening the connection; CommandTimeout,
        ' set below, limits the query itself.
        strConnString = "Server='" & TheConnection.IPAddress.ToString & "' "
        strConnString = strConnString & "; Port=" & TheConnection.Port.ToString
        strConnString = strConnString & "; Database=" & TheConnection.dbName.ToString
        strConnString = strConnString & "; Uid=" & TheConnection.UserName.ToString
        strConnString = strConnString & "; Pwd=" & TheConnection.password.ToString
        strConnString = strConnString & "; Connection Timeout=300 "
        strConnString = strConnString & "; "
        cn.ConnectionString = strConnString
        ' Only the exact substring "; Pwd=" plus the password is masked in the debug log.
        WriteToDebug(strConnString.Replace("; Pwd=" & TheConnection.password.ToString, "; Pwd=****"))
        sqlCmd.CommandText = sqlstrSQLString
        sqlCmd.Parameters.AddWithValue("@LastID", TheConnection.LastCollectedValue.ToString)
        Dim imyCommandTimeout As Integer = 120
        ' SQLConnection.txt, resolved against the working directory, overrides the 120-second
        ' command timeout. An empty or whitespace-only file keeps 120, and so does text that CInt
        ' cannot convert, such as "abc".
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim strTmp As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            strTmp = strTmp.TrimStart.TrimEnd
            If (strTmp = "") Then
                sqlCmd.CommandTimeout = imyCommandTimeout
            Else
                Try
                    imyCommandTimeout = CInt(strTmp)
                Catch ex As Exception

                End Try
                sqlCmd.CommandTimeout = imyCommandTimeout
            End If
        Else
            sqlCmd.CommandTimeout = imyCommandTimeout
        End If
        sqlCmd.Connection = cn

        sqlDta.SelectCommand = sqlCmd

        Try
            UpdateScreenText("Connecting (Please wait about " & imyCommandTimeout.ToString & " sec)...", False)
            cn.Open()
            ' Later steps find the result by the name GetDataFromPBX and also as Tables(0), which
            ' works because this DataSet holds only this one table.
            sqlDta.Fill(dts, "GetDataFromPBX")
            cn.Close()
            ' ReplaceHashInValues runs on the filled table before any field is joined with the "#"
            ' separators below.
            ReplaceHashInValues(dts.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", True)
        Catch ex As Exception
            cn.Close()
            UpdateScreenText("Problem getting data from MyPBX - Routine 12" & vbNewLine & "Full Exception -> " & ex.Message, True)
            Thread.Sleep(1000)
            WriteToDebug("Problem getting data from Yaestar - Routine 12" & vbNewLine & "Full Exception -> " & ex.Message)
            ' On failure nothing is written and the resume value stays as it was, so the next poll
            ' repeats the same range.
            Return 0
        End Try

        Try
            If dts.Tables("GetDataFromPBX").Rows.Count > 0 Then

                RecordsFound = dts.Tables("GetDataFromPBX").Rows.Count
                UpdateScreenText("Got " & RecordsFound.ToString & " calls", False)
                ' Rows arrive ordered by id, so the resume value moves forward in ascending order
                ' as the loop goes on.
                For xx As Integer = 0 To RecordsFound - 1
                    strWrite = ""
                    'Check colum count
                    If (dts.Tables("GetDataFromPBX").Columns.Count >= 16) Then
                        Try
                            ' Only rows whose lastapp is exactly "Dial", with matching case, are
                            ' written; other rows are logged and skipped.
                            If dts.Tables(0).Rows(xx).Item("lastapp").ToString = "Dial" Then
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("id").ToString & "#"
                                Dim DTCallTmp As New Date
                                Try
                                    Dim DateTimeOfCall As Date = dts.Tables(0).Rows(xx).Item("datetime")
                                    WriteToDebug("WEST DT: " & DateTimeOfCall.ToString)
                                    '2016-12-07 09:56:44
                                    Dim strDTTmp As String = dts.Tables(0).Rows(xx).Item("datetime").ToString
                                    WriteToDebug("tmpst " & strDTTmp)
                                    ' The fields are cut by position. For "2016-12-07 09:56:44",
                                    ' Mid(1,4)=2016, Mid(6,2)=12, Mid(9,2)=07, Mid(12,2)=09,
                                    ' Mid(15,2)=56 and Mid(18,2)=44. Text that is too short or not
                                    ' numeric throws, as can the conversion above, and lands in
                                    ' the fallback below.
                                    Dim testdatetime As New DateTime(CInt(Mid(strDTTmp, 1, 4)), CInt(Mid(strDTTmp, 6, 2)), CInt(Mid(strDTTmp, 9, 2)), CInt(Mid(strDTTmp, 12, 2)), CInt(Mid(strDTTmp, 15, 2)), CInt(Mid(strDTTmp, 18, 2)))
                                    If (strDTTmp.Contains("PM")) Then
                                        WriteToDebug("There is PM")
                                        If (testdatetime.Hour > 12) Then
                                            'Do nothing we are good
                                        Else
                                            testdatetime.AddHours(12)
                                        End If
                                    Else
                                        WriteToDebug("No PM")
                                    End If

                                    DTCallTmp = testdatetime
                                    strWrite = strWrite & DTCallTmp.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                                    WriteToDebug("Working" & strWrite)
                                Catch ex As Exception
                                    ' On a parse failure the trimmed raw datetime text is written
                                    ' instead, or Unknown_Date_Time if even that fails. DTCallTmp
                                    ' then keeps its default Date value, and the duplicate check
                                    ' compares that value.
                                    WriteToDebug("Caught Datetime prob")
                                    Try
                                        strWrite = strWrite & dts.Tables(0).Rows(xx).Item("datetime").ToString.TrimStart.TrimEnd & "#"
                                    Catch ex2 As Exception
                                        strWrite = strWrite & "Unknown_Date_Time" & "#"
                                    End Try
                                End Try
                                ' Every field is followed by "#", so the finished line ends with a
                                ' trailing separator.
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("src").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("Srcname").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("dst").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("dcontext").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("srctrunk").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("dsttrunk").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("lastapp").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("duration").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("ringduration").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("talkduration").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("disposition").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("amaflags").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("calltype").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("accountcode").ToString & "#"
                                strWrite = strWrite & dts.Tables(0).Rows(xx).Item("uniqueid").ToString & "#"

                                ' Commas inside values are removed first, and only then does each
                                ' "#" become a comma. For example, "42#2016-12-07 09:56:44#Sales,
                                ' East#" becomes "42,2016-12-07 09:56:44,Sales East,". In the
                                ' other order the separators would be stripped as well.
                                strWrite = strWrite.Replace(",", "")
                                strWrite = strWrite.Replace("#", ",")


                                'Start checking to see if we called back the same id, with the same time
                                '***********************************************************************************************************
                                Dim CheckingRec As New DuplicateChecking
                                ' The duplicate key is the row's id plus its parsed call time; the
                                ' field named uniqueid holds the id column, not the uniqueid
                                ' column.
                                CheckingRec.uniqueid = dts.Tables(0).Rows(xx).Item("id").ToString
                                CheckingRec.DatetimeOfCall = DTCallTmp
                                CheckingRec.CompleteRec = strWrite
                                Dim AlreadySent As Boolean = False
                                ' The whole list is scanned. Any entry with the same id and the
                                ' same time marks the row as already sent.
                                For xv As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                    Dim tmpCheck As DuplicateChecking = Checklist_Working(xv)
                                    If (tmpCheck.uniqueid = CheckingRec.uniqueid And tmpCheck.DatetimeOfCall = CheckingRec.DatetimeOfCall) Then
                                        AlreadySent = True
                                    End If
                                Next

                                ' Eviction runs before the new entry is added, once the list
                                ' reaches gbl_MaxBuffer. Sorting by DateAdded puts the oldest
                                ' entries first. If fewer than five entries exist, the removals
                                ' throw part way, the error is swallowed and the list is left
                                ' empty.
                                If Not Checklist_Working.Count < gbl_MaxBuffer Then
                                    Try
                                        'Remove oldest 5
                                        Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                        Checklist_Working.RemoveAt(0)
                                    Catch ex As Exception
                                        'Do Nothing
                                    End Try
                                End If
                                'Only add the db record if we got something unique 
                                If AlreadySent = False Then
                                    ' DateAdded sets the eviction order used when the buffer is
                                    ' full.
                                    '*************************************************************************************************
                                    UpdateScreenText("Sending to Dranolia", True)
                                    ' The progress count appears at row indexes 0, 25, 50 and so
                                    ' on, counting all fetched rows, not only the ones written.
                                    If xx Mod 25 = 0 Then
                                        UpdateScreenText("Sending to Dranolia (" & xx.ToString & " of " & RecordsFound.ToString & ")", True)
                                    End If
                                    ' The line is appended to w_db_DatabaseCDR.tmp in the startup
                                    ' folder. ASCII encoding turns any non-ASCII character into
                                    ' "?". An IOException here goes to the handler that ends the
                                    ' batch.
                                    My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\" & "w_db_DatabaseCDR.tmp", strWrite & vbNewLine, True, System.Text.Encoding.ASCII)
                                    ' A row joins the buffer only after its file write has
                                    ' succeeded, so a failed write leaves that row eligible on the
                                    ' next poll.
                                    CheckingRec.DateAdded = Now
                                    Checklist_Working.Add(CheckingRec)
                                    ' The call count and last-collected time change only for rows
                                    ' actually written, not for duplicates.
                                    TheConnection.CallCount += 1
                                    TheConnection.lastCollected = Now
                                End If
                                Try
                                    If Not IsDBNull(dts.Tables(0).Rows(xx).Item("id")) Then
                                        ' The resume point moves forward for every Dial row once it
                                        ' is written or found already sent, but never for non-Dial
                                        ' rows. It is only persisted by Save_TempData after the
                                        ' whole batch.
                                        TheConnection.LastCollectedValue = dts.Tables(0).Rows(xx).Item("id").ToString
                                    Else
                                        'Else do nothing.
                                    End If
                                    WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)

                                Catch ex As Exception
                                    'Do nothing
                                End Try
                            Else
                                WriteToDebug("Got a non Dial Event:" & dts.Tables(0).Rows(xx).Item("id").ToString & "|" & "EVENT NAME=" & dts.Tables(0).Rows(xx).Item("lastapp").ToString())
                            End If
                        Catch ex As IO.IOException
                            ' A line that cannot be written ends the batch here, so the next poll
                            ' reads this row and the ones after it again.
                            Exit For
                        Catch ex As Exception
                            ' Any other error abandons the rest of this row's processing, and the
                            ' loop continues with the next row.
                            WriteToDebug("Problem in Catch R12.Ex=" & ex.Message)
                        End Try

                    Else
                        WriteToDebug("Not enough fields in CDR")
                    End If
                Next

                UpdateScreenText("Data submission complete", True)
                ' Save_TempData also runs here when the loop ended early on an IOException, so the
                ' value saved is that of the last row handled.
                Save_TempData()


            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If

            ' This call runs after every successful fetch, whether or not any rows came back.
            CheckForFileMoving()
        Catch ex As Exception
            ' By the time an error is caught here, earlier rows may already have changed the
            ' resume value, the buffer and the temp file.
            UpdateScreenText("Problem sending data - Routine 12" & vbNewLine & "Full Exception -> " & ex.Message, True)
            RecordsFound = 0
        End Try

        Return RecordsFound

    End Function

    ''' <summary>
    ''' Returns the table's highest id as text. It returns an empty string when the connection or
    ''' query fails or when the result cannot be read, and the caller takes an empty string to mean
    ''' no id was found.
    ''' </summary>
    Private Function R12_TryGetLastIDFromDB() As String
        Dim sqlstrSQLString As String = ""
        Dim strReturn As String = ""

        Dim cn As New MySqlConnection
        Dim sqlCmd As New MySqlCommand
        Dim sqlDta As New MySqlDataAdapter
        Dim dts As New DataSet

        'Now go fetch data from source ACD_SV

        sqlstrSQLString = "SELECT max(id) as LastDB_ID "
        sqlstrSQLString = sqlstrSQLString & "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "` "

        Dim strConnString As String = ""
        strConnString = "Server='" & TheConnection.IPAddress.ToString & "' "
        strConnString = strConnString & "; Port=" & TheConnection.Port.ToString
        strConnString = strConnString & "; Database=" & TheConnection.dbName.ToString
        strConnString = strConnString & "; Uid=" & TheConnection.UserName.ToString
        strConnString = strConnString & "; Pwd=" & TheConnection.password.ToString
        strConnString = strConnString & "; Connection Timeout=300 "
        strConnString = strConnString & "; "
        cn.ConnectionString = strConnString

        ' The command has no parameters, because the query has no WHERE clause and scans the whole
        ' table.
        sqlCmd.CommandText = sqlstrSQLString
        ' The timeout follows the same SQLConnection.txt rule as in GoAndCheckForData_Routine12.
        Dim imyCommandTimeout As Integer = 120
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim strTmp As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            strTmp = strTmp.TrimStart.TrimEnd
            If (strTmp = "") Then
                sqlCmd.CommandTimeout = imyCommandTimeout
            Else
                Try
                    imyCommandTimeout = CInt(strTmp)
                Catch ex As Exception

                End Try
                sqlCmd.CommandTimeout = imyCommandTimeout
            End If
        Else
            sqlCmd.CommandTimeout = imyCommandTimeout
        End If
        sqlCmd.Connection = cn

        sqlDta.SelectCommand = sqlCmd

        Try
            UpdateScreenText("Connecting (Please wait about " & imyCommandTimeout.ToString & " sec)...", False)
            cn.Open()
            sqlDta.Fill(dts, "GetDataFromPBX")
            cn.Close()
            UpdateScreenText("Connected!!!", True)
        Catch ex As Exception
            cn.Close()
            UpdateScreenText("Problem getting data from MyPBX - Routine 12" & vbNewLine & "Full Exception -> " & ex.Message, True)
            Thread.Sleep(1000)
            WriteToDebug("Problem getting data from Yaestar - Routine 12" & vbNewLine & "Full Exception -> " & ex.Message)
            Return ""
        End Try

        Try
            If dts.Tables("GetDataFromPBX").Rows.Count > 0 Then
                Try
                    ' A NULL maximum, as an empty table gives, is read as DBNull, whose ToString
                    ' is an empty string.
                    strReturn = dts.Tables(0).Rows(0).Item("LastDB_ID").ToString
                Catch ex As Exception
                    strReturn = ""
                End Try

            End If

        Catch ex As Exception
            strReturn = ""
        End Try


        Return strReturn

    End Function

End Class

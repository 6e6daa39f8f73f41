Imports MySql.Data.MySqlClient
Imports System.Globalization

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    'This is very similar to the first procedure but instead relies on a auto incrementing column in the table

    Private Function GoAndCheckForData_Routine8() As Integer

        ' Pulls up to 1000 rows with ID above LastCollectedValue, appends each unseen row as
        ' one comma-separated line to w_db_DatabaseCDR.tmp and moves LastCollectedValue to the
        ' last ID written or found already sent.
        Dim iCnt As Integer = 0
        Dim tmpstr As String = ""
        Dim tmpSQL As String = ""
        Dim oConn As New MySqlConnection
        Dim oCmd As New MySqlCommand
        Dim oDA As New MySqlDataAdapter
        Dim oDS As New DataSet
        'Ok so here we do have something to work with.
        If TheConnection.LastCollectedValue = "-1" Then
            'spotty not set up
            TheConnection.LastCollectedValue = 0
        End If

        If TheConnection.LastCollectedValue = "-1" Then Return 0

        ' DATE_FORMAT makes the date columns come back as fixed-width "yyyy-mm-dd hh:mm:ss" text.
        ' The Mid calls further down depend on that layout: year at characters 1-4, month 6-7, day
        ' 9-10, hour 12-13, minute 15-16, second 18-19.
        tmpSQL = "SELECT ID, DATE_FORMAT(calldate,'%Y-%m-%d %H:%i:%S') calldate, DATE_FORMAT(callend,'%Y-%m-%d %H:%i:%S') callend ,  "
        tmpSQL = tmpSQL & "duration, connect_duration, progress_time, first_rtp_time, caller, caller_domain, caller_reverse, "
        tmpSQL = tmpSQL & "callername, callername_reverse, called, called_domain, called_reverse, sipcallerip, sipcallerport, "
        tmpSQL = tmpSQL & "sipcalledip, sipcalledport, whohanged, bye, lastSIPresponse_id, lastSIPresponseNum, reason_sip_cause, "
        tmpSQL = tmpSQL & "reason_sip_text_id, reason_q850_cause, reason_q850_text_id, sighup, dscp "
        ' Backticks in the database and table names are doubled, so a name cannot end the quoted
        ' identifier early. These names cannot be passed as parameters.
        tmpSQL = tmpSQL & "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "` "
        tmpSQL = tmpSQL & "Where ID > @LastID "
        ' Ordering by id together with the limit means each run continues where the last one
        ' stopped. A result of 1000 rows means more may still be waiting.
        tmpSQL = tmpSQL & "order by id limit 1000 "
        WriteToDebug("SQL=" & tmpSQL)

        Dim connstr As String
        ' The zero-datetime options let rows holding MySQL zero dates load into the DataSet
        ' instead of throwing while filling.
        connstr = "Server=" & TheConnection.IPAddress.ToString & "; Port=" & TheConnection.Port.ToString & "; Database=" & TheConnection.dbName.ToString & "; Uid=" & TheConnection.UserName.ToString & "; Pwd=" & TheConnection.password.ToString & "; Convert Zero Datetime=True; Allow Zero Datetime=True;"
        oConn.ConnectionString = connstr
        oCmd.CommandText = tmpSQL
        Dim lastIdValue As Decimal
        ' A numeric ID is bound as a number so the comparison is numeric. As text, "9" would sort
        ' after "10". Invariant culture keeps the parse the same on any regional setting.
        If Decimal.TryParse(TheConnection.LastCollectedValue, NumberStyles.Float, CultureInfo.InvariantCulture, lastIdValue) Then
            oCmd.Parameters.AddWithValue("@LastID", lastIdValue)
        Else
            ' A value that is not numeric is passed as text, and MySQL then decides how to compare
            ' it.
            oCmd.Parameters.AddWithValue("@LastID", TheConnection.LastCollectedValue)
        End If


        'Will allow the user to use a file called "SQLConnection.txt" that sets the connection timeout lenght
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") = True Then
            ' This path is relative to the current working directory, not Application.StartupPath
            ' like the output file.
            Dim tmpdata As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            tmpdata = tmpdata.TrimStart.TrimEnd
            If tmpdata = "" Then
                oCmd.CommandTimeout = 120
            Else
                Dim tmpvalue As Integer = 120
                'Check that the value can be used
                Try
                    ' Text that CInt cannot convert falls back to 120 seconds. A decimal value is
                    ' rounded to a whole number of seconds.
                    tmpvalue = CInt(tmpdata)

                Catch ex As Exception
                    tmpvalue = 120

                End Try
                oCmd.CommandTimeout = tmpvalue
            End If

        Else
            '120 seconds default value - The default is 30 seconds
            oCmd.CommandTimeout = 120
        End If

        oCmd.Connection = oConn
        oDA.SelectCommand = oCmd

        Try
            UpdateScreenText("Connecting...", False)
            oConn.Open()         'Open
            oDA.Fill(oDS, "GetDataFromPBX")      'Fetch the data
            oConn.Close()        'Close Connection
            ReplaceHashInValues(oDS.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", False)

        Catch ex As Exception
            oConn.Close()
            WriteToDebug("Prob=>" & ex.Message)
            UpdateScreenText("Problem getting data from MyPBX - Routine 8" & vbCrLf & "Full Exception -> " & ex.Message, True)
            ' Returning before any row is read leaves LastCollectedValue unchanged, so the next
            ' run asks for the same batch again.
            Return 0
        End Try

        Try
            If oDS.Tables("GetDataFromPBX").Rows.Count > 0 Then
                'ok we have some calls to process
                iCnt = oDS.Tables("GetDataFromPBX").Rows.Count
                UpdateScreenText("Found " & iCnt.ToString & " calls", True)

                For i As Integer = 0 To iCnt - 1

                    tmpstr = ""

                    ' Rows are only processed when the result has at least 10 columns. The query
                    ' selects 29.
                    If oDS.Tables("GetDataFromPBX").Columns.Count >= 10 Then
                        'ok this is the CDR record
                        Try
                            'Take a look at the DATE part
                            Dim tmpdatex As New DateTime
                            Dim AlreadySent As Boolean
                            'Do NOT put the \n and \r stuff in here just yet - Was interferring with the Time/Date creation
                            'change the format in the sql command instead so that this can work (DATE_FORMAT calldate,'%Y-%m-%d %H:%i:%S')as calldate
                            Try
                                Dim tmpDat As String
                                Dim tmpNewDatex As Date

                                tmpDat = oDS.Tables(0).Rows(i).Item("calldate").ToString
                                WriteToDebug("tmpst " & tmpDat)
                                tmpDat = tmpDat.Replace("""", "")
                                ' If parsing fails, tmpdatex keeps its default value. That value
                                ' is older than 10 hours, so the check further down replaces it
                                ' with Now.
                                tmpNewDatex = New Date(CInt(Mid(tmpDat, 1, 4)), CInt(Mid(tmpDat, 6, 2)), CInt(Mid(tmpDat, 9, 2)), CInt(Mid(tmpDat, 12, 2)), CInt(Mid(tmpDat, 15, 2)), CInt(Mid(tmpDat, 18, 2)))

                                tmpdatex = tmpNewDatex
                                tmpstr = tmpstr & tmpdatex.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            Catch ex3 As Exception
                                Try
                                    ' connect_time is not in the SELECT, so this Item call throws
                                    ' and the field becomes Unknown_Date_Time.
                                    tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("connect_time").ToString.TrimStart.TrimEnd() & "#"
                                Catch ex4 As Exception
                                    'Next try the unknown type
                                    tmpstr = tmpstr & "Unknown_Date_Time" & "#"
                                End Try
                            End Try

                            Try
                                Dim tmpDat As String
                                Dim tmpNewDatex As Date

                                tmpDat = oDS.Tables(0).Rows(i).Item("callend").ToString
                                WriteToDebug("tmpst " & tmpDat)
                                tmpDat = tmpDat.Replace("""", "")
                                tmpNewDatex = New Date(CInt(Mid(tmpDat, 1, 4)), CInt(Mid(tmpDat, 6, 2)), CInt(Mid(tmpDat, 9, 2)), CInt(Mid(tmpDat, 12, 2)), CInt(Mid(tmpDat, 15, 2)), CInt(Mid(tmpDat, 18, 2)))

                                ' This overwrites the call start, so the duplicate key
                                ' (DatetimeOfCall) is built from callend, not calldate.
                                tmpdatex = tmpNewDatex
                                tmpstr = tmpstr & tmpdatex.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            Catch ex3 As Exception
                                Try
                                    tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("connect_time").ToString.TrimStart.TrimEnd() & "#"
                                Catch ex4 As Exception
                                    'Next try the unknown type
                                    tmpstr = tmpstr & "Unknown_Date_Time" & "#"
                                End Try
                            End Try

                            'be careful as the file will be comma delimited - So remove the occurance of the comma in the data returned.
                            'complete record is needed for compare
                            WriteToDebug("TempStr 1:" & tmpstr)
                            ' The order of these appends sets the column order of the output line.
                            ' sipcallerip is written here and again further down, and removing
                            ' either copy shifts every later column.
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("sipcallerip").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("duration").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("connect_duration").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("progress_time").ToString & "#"


                            WriteToDebug("TempStr 2:" & tmpstr)
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("first_rtp_time").ToString & "#"

                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("caller").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("caller_domain").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("caller_reverse").ToString & "#"

                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("callername").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("callername_reverse").ToString & "#"

                            WriteToDebug("TempStr 3:" & tmpstr)
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("called").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("called_domain").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("called_reverse").ToString & "#"

                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("sipcallerip").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("sipcallerport").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("sipcalledip").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("sipcalledport").ToString & "#"

                            WriteToDebug("TempStr 4:" & tmpstr)
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("whohanged").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("bye").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("lastSIPresponse_id").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("lastSIPresponseNum").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("reason_sip_cause").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("reason_sip_text_id").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("reason_q850_cause").ToString & "#"

                            WriteToDebug("TempStr 5:" & tmpstr)
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("reason_q850_text_id").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("sighup").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("dscp").ToString & "#"


                            'This ensures that there are no COMMAS sitting in the file that could cause a delimiting issue later
                            tmpstr = tmpstr.Replace(",", "")
                            ' Line breaks are stripped so that each record takes exactly one line
                            ' of the file.
                            tmpstr = tmpstr.Replace(vbCrLf, "")
                            tmpstr = tmpstr.Replace(vbCr, "")
                            tmpstr = tmpstr.Replace(vbLf, "")
                            tmpstr = tmpstr.Replace("""", "")


                            ' This must run after commas are removed from the data, so the only
                            ' commas left are the separators. Every field ends with "#", so the
                            ' line ends with a trailing comma: "a#b#" becomes "a,b,".
                            tmpstr = tmpstr.Replace("#", ",")
                            ' An apostrophe in the data is dropped, like the quotes above.
                            tmpstr = tmpstr.Replace("'", "")
                            WriteToDebug("TempStr:" & tmpstr)

                            'GET A UNIQUE RECORD INITIATED HERE AND SEE IF I CAN USE IT TO REDUCE DATA BEING PUT INTO THE FILE 
                            Dim TmpCheck As New DuplicateChecking
                            TmpCheck.uniqueid = oDS.Tables(0).Rows(i).Item("ID").ToString
                            ' Any call time more than 10 hours before now, including an unparsed
                            ' date, is replaced with the current time. For those rows the
                            ' duplicate key depends on when the row is processed.
                            If tmpdatex < Now.AddHours(-10) Then
                                ' ---------------------------------------------------------------------------------------------------
                                ' This is supposed to correct the date error in Routine 7
                                ' ---------------------------------------------------------------------------------------------------
                                tmpdatex = Now
                                My.Computer.FileSystem.WriteAllText("_working.txt", "Just corrected the datetime" & vbCrLf, True)
                            End If
                            TmpCheck.DatetimeOfCall = tmpdatex.ToString("yyyy-MM-dd HH:mm:ss")
                            TmpCheck.CompleteRec = tmpstr


                            'NOW FOR THE NEW CHECKING OF THE RECORD --------------------------------------------------------
                            AlreadySent = False

                            ' This scans the whole list for every row and does not stop at the
                            ' first match, so at full size each row costs up to 30000 comparisons.
                            For mm As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                Dim inc As DuplicateChecking = Checklist_Working.Item(mm)

                                'Ok now to check for the need to update the value or not
                                If inc.uniqueid = TmpCheck.uniqueid And inc.DatetimeOfCall = TmpCheck.DatetimeOfCall Then
                                    'duplicate record you slacker
                                    AlreadySent = True
                                End If
                            Next

                            ' Trimming happens after the duplicate check, so the entries removed
                            ' here were still compared against the current row.
                            If Checklist_Working.Count >= gbl_MaxBuffer Then
                                'The idea is to remove 5 records every time the 30000 limit is hit
                                Try
                                    ' The sort reorders the whole list oldest first by DateAdded.
                                    ' The duplicate scan does not depend on order.
                                    Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                Catch ex As Exception
                                    'it failed just ignore it
                                End Try
                            End If


                            If AlreadySent = False Then
                                'This is the first record of it's type
                                'NOW FOR THE NOTIFICATION
                                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", tmpstr & vbCrLf, True, System.Text.Encoding.ASCII)
                                TmpCheck.DateAdded = Now
                                Checklist_Working.Add(TmpCheck)
                                UpdateScreenText("Sending To Dranolia", True)
                                WriteToDebug("Sent data:" & tmpstr)

                                ' CallCount and lastCollected only change for rows actually
                                ' written, not for duplicates.
                                TheConnection.CallCount += 1
                                TheConnection.lastCollected = DateAndTime.Now
                            Else
                                UpdateScreenText("Already Sent Record", False)
                            End If
                            'Finally update the last_call variable here for the next search
                            Try
                                ' The position moves forward once the row is written or found
                                ' already sent, so a row whose write throws is fetched again.
                                TheConnection.LastCollectedValue = oDS.Tables(0).Rows(i).Item("ID").ToString
                                WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                            Catch ex As Exception

                            End Try
                            Catch ex As IO.IOException
                                ' A line that cannot be written ends the batch here, so the next
                                ' poll reads this row and the ones after it again.
                                Exit For
                        Catch ex2 As Exception

                        End Try
                    End If

                Next

                'ok all done
                UpdateScreenText("Data submission complete", True)
                WriteToDebug("Saved TempData")
                ' Only called when the batch returned rows.
                Save_TempData()

            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If
            ' Runs whether or not any rows were found, but not when the query failed.
            CheckForFileMoving()
        Catch oerr As Exception
            UpdateScreenText("Problem sending data - Routine 8" & vbCrLf & "Full Exception -> " & oerr.Message, True)
            iCnt = 0
        End Try

        ' Counts rows fetched, including duplicates and rows that failed. It is 0 when there was
        ' no data and when the connection or processing failed.
        Return iCnt

    End Function

    'THIS IS THE MYSQL COMMAND
    Private Function GoAndCheckForData_Routine9() As Integer

        ' Same flow as Routine 8, for a table keyed by unique_id. DatetimeOfCall comes from starttime.
        Dim iCnt As Integer = 0
        Dim tmpstr As String = ""
        Dim tmpSQL As String = ""
        Dim oConn As New MySqlConnection
        Dim oCmd As New MySqlCommand
        Dim oDA As New MySqlDataAdapter
        Dim oDS As New DataSet
        'Ok so here we do have something to work with.
        If TheConnection.LastCollectedValue = "-1" Then
            'spotty not set up
            TheConnection.LastCollectedValue = 0
        End If

        If TheConnection.LastCollectedValue = "-1" Then Return 0

        WriteToDebug("SQL= Starting now")
        tmpSQL = "SELECT unique_id, DATE_FORMAT(starttime,'%Y-%m-%d %H:%i:%S') starttime, "
        tmpSQL = tmpSQL & "ext, number, call_duration, ans_curation, call_direction "
        tmpSQL = tmpSQL & "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "` "
        ' A strict > means a row committed later with a unique_id at or below the saved value is
        ' never picked up.
        tmpSQL = tmpSQL & "Where unique_id > @LastID "
        tmpSQL = tmpSQL & "order by unique_id limit 1000 "
        WriteToDebug("SQL=" & tmpSQL)

        Dim connstr As String
        connstr = "Server=" & TheConnection.IPAddress.ToString & "; Port=" & TheConnection.Port.ToString & "; Database=" & TheConnection.dbName.ToString & "; Uid=" & TheConnection.UserName.ToString & "; Pwd=" & TheConnection.password.ToString & "; Convert Zero Datetime=True; Allow Zero Datetime=True;"
        oConn.ConnectionString = connstr
        oCmd.CommandText = tmpSQL
        Dim lastIdValue As Decimal
        If Decimal.TryParse(TheConnection.LastCollectedValue, NumberStyles.Float, CultureInfo.InvariantCulture, lastIdValue) Then
            oCmd.Parameters.AddWithValue("@LastID", lastIdValue)
        Else
            oCmd.Parameters.AddWithValue("@LastID", TheConnection.LastCollectedValue)
        End If

        'Will allow the user to use a file called "SQLConnection.txt" that sets the connection timeout lenght
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") = True Then
            Dim tmpdata As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            tmpdata = tmpdata.TrimStart.TrimEnd
            If tmpdata = "" Then
                oCmd.CommandTimeout = 120
            Else
                Dim tmpvalue As Integer = 120
                'Check that the value can be used
                Try
                    tmpvalue = CInt(tmpdata)

                Catch ex As Exception
                    tmpvalue = 120

                End Try
                oCmd.CommandTimeout = tmpvalue
            End If

        Else
            '120 seconds default value - The default is 30 seconds
            oCmd.CommandTimeout = 120
        End If

        oCmd.Connection = oConn
        oDA.SelectCommand = oCmd


        Try
            UpdateScreenText("Connecting...", False)
            oConn.Open()         'Open
            oDA.Fill(oDS, "GetDataFromPBX")      'Fetch the data
            oConn.Close()        'Close Connection
            ReplaceHashInValues(oDS.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", False)

        Catch ex As Exception
            oConn.Close()
            WriteToDebug("Prob=>" & ex.Message)
            UpdateScreenText("Problem getting data from MyPBX - Routine 9" & vbCrLf & "Full Exception -> " & ex.Message, True)
            Return 0
        End Try

        Try
            If oDS.Tables("GetDataFromPBX").Rows.Count > 0 Then
                'ok we have some calls to process
                iCnt = oDS.Tables("GetDataFromPBX").Rows.Count
                UpdateScreenText("Found " & iCnt.ToString & " calls", True)

                For i As Integer = 0 To iCnt - 1
                    tmpstr = ""

                    ' The query selects 7 columns, so this check passes for every row returned.
                    If oDS.Tables("GetDataFromPBX").Columns.Count >= 5 Then
                        'ok this is the CDR record
                        Try
                            'Take a look at the DATE part
                            Dim tmpdatex As New DateTime
                            Dim AlreadySent As Boolean
                            'Do NOT put the \n and \r stuff in here just yet - Was interferring with the Time/Date creation
                            'change the format in the sql command instead so that this can work (DATE_FORMAT calldate,'%Y-%m-%d %H:%i:%S')as calldate
                            Try
                                Dim tmpDat As String
                                Dim tmpNewDatex As Date

                                tmpDat = oDS.Tables(0).Rows(i).Item("starttime").ToString
                                WriteToDebug("tmp_starttime " & tmpDat)
                                tmpDat = tmpDat.Replace("""", "")
                                ' Same fixed-position parse as Routine 8. If it fails, tmpdatex
                                ' stays at its default value and is later replaced with Now.
                                tmpNewDatex = New Date(CInt(Mid(tmpDat, 1, 4)), CInt(Mid(tmpDat, 6, 2)), CInt(Mid(tmpDat, 9, 2)), CInt(Mid(tmpDat, 12, 2)), CInt(Mid(tmpDat, 15, 2)), CInt(Mid(tmpDat, 18, 2)))

                                tmpdatex = tmpNewDatex
                                tmpstr = tmpstr & tmpdatex.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            Catch ex3 As Exception
                                Try
                                    ' The fallback writes the same starttime text unparsed. Only a
                                    ' failure to read the column gives Unknown_Date_Time.
                                    tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("starttime").ToString.TrimStart.TrimEnd() & "#"
                                Catch ex4 As Exception
                                    'Next try the unknown type
                                    tmpstr = tmpstr & "Unknown_Date_Time" & "#"
                                End Try
                            End Try


                            'be careful as the file will be comma delimited - So remove the occurance of the comma in the data returned.
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("ext").ToString & "#"
                            ' Output order is starttime, ext, number, call_duration, ans_curation,
                            ' call_direction, followed by a trailing comma.
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("number").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("call_duration").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("ans_curation").ToString & "#"
                            tmpstr = tmpstr & oDS.Tables(0).Rows(i).Item("call_direction").ToString & "#"

                            'This ensures that there are no COMMAS sitting in the file that could cause a delimiting issue later
                            tmpstr = tmpstr.Replace(",", "")
                            tmpstr = tmpstr.Replace(vbCrLf, "")
                            tmpstr = tmpstr.Replace(vbCr, "")
                            tmpstr = tmpstr.Replace(vbLf, "")
                            tmpstr = tmpstr.Replace("""", "")


                            ' The replacement order matters here as in Routine 8: commas are
                            ' removed from the data first, then "#" becomes the separator.
                            tmpstr = tmpstr.Replace("#", ",")
                            tmpstr = tmpstr.Replace("'", "")
                            WriteToDebug("TempStr:" & tmpstr)

                            'GET A UNIQUE RECORD INITIATED HERE AND SEE IF I CAN USE IT TO REDUCE DATA BEING PUT INTO THE FILE 
                            Dim TmpCheck As New DuplicateChecking
                            TmpCheck.uniqueid = oDS.Tables(0).Rows(i).Item("unique_id").ToString
                            If tmpdatex < Now.AddHours(-10) Then
                                ' ---------------------------------------------------------------------------------------------------
                                ' This is supposed to correct the date error in Routine 7
                                ' ---------------------------------------------------------------------------------------------------
                                tmpdatex = Now
                                My.Computer.FileSystem.WriteAllText("_working.txt", "Just corrected the datetime" & vbCrLf, True)
                            End If
                            TmpCheck.DatetimeOfCall = tmpdatex.ToString("yyyy-MM-dd HH:mm:ss")
                            TmpCheck.CompleteRec = tmpstr


                            'NOW FOR THE NEW CHECKING OF THE RECORD --------------------------------------------------------
                            AlreadySent = False

                            For mm As Integer = Checklist_Working.Count - 1 To 0 Step -1
                                Dim inc As DuplicateChecking = Checklist_Working.Item(mm)

                                'Ok now to check for the need to update the value or not
                                If inc.uniqueid = TmpCheck.uniqueid And inc.DatetimeOfCall = TmpCheck.DatetimeOfCall Then
                                    'duplicate record you slacker
                                    AlreadySent = True
                                End If
                            Next

                            ' Trimming happens after the duplicate check and uses the same list
                            ' and limit as Routine 8.
                            If Checklist_Working.Count >= gbl_MaxBuffer Then
                                'The idea is to remove 5 records every time the 30000 limit is hit
                                Try
                                    Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                    Checklist_Working.RemoveAt(0)
                                Catch ex As Exception
                                    'it failed just ignore it
                                End Try
                            End If

                            If AlreadySent = False Then
                                'This is the first record of it's type
                                'NOW FOR THE NOTIFICATION
                                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", tmpstr & vbCrLf, True, System.Text.Encoding.ASCII)
                                TmpCheck.DateAdded = Now
                                Checklist_Working.Add(TmpCheck)
                                UpdateScreenText("Sending To Dranolia", True)
                                WriteToDebug("Sent data:" & tmpstr)
                                TheConnection.CallCount += 1
                                TheConnection.lastCollected = DateAndTime.Now
                            Else
                                UpdateScreenText("Already Sent Record", False)
                            End If
                            'Finally update the last_call variable here for the next search
                            Try
                                ' As in Routine 8, the position moves forward once the row is
                                ' written or found already sent.
                                TheConnection.LastCollectedValue = oDS.Tables(0).Rows(i).Item("unique_id").ToString
                                WriteToDebug("Updating Lastuniqueid:" & TheConnection.LastCollectedValue.ToString)
                            Catch ex As Exception

                            End Try
                            Catch ex As IO.IOException
                                ' A line that cannot be written ends the batch here, so the next
                                ' poll reads this row and the ones after it again.
                                Exit For
                        Catch ex2 As Exception

                        End Try
                    End If
                Next

                UpdateScreenText("Data submission complete", True)
                WriteToDebug("Saved TempData")
                Save_TempData()

            Else
                WriteToDebug("No New Calls Found")
                UpdateScreenText("No New Calls Found", True)
            End If
            CheckForFileMoving()
        Catch oerr As Exception
            UpdateScreenText("Problem sending data - Routine 9" & vbCrLf & "Full Exception -> " & oerr.Message, True)
            iCnt = 0
        End Try

        ' Rows fetched, or 0 on no data or on connection or processing failure.
        Return iCnt

    End Function


End Class

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Routine5 Code"
    ''' <summary>
    ''' Connects to the database and starts pulling data for routine5
    ''' </summary>
    ''' <returns>The number of calls found</returns>
    Private Function GoAndCheckForData_Routine5() As Integer
        Dim RecordsFound As Integer = 0
        Dim tmpStr As String = ""
        Dim sqlc As String = ""
        Dim sqlcon As New MySql.Data.MySqlClient.MySqlConnection
        Dim mySqlCommand As New MySql.Data.MySqlClient.MySqlCommand
        Dim mySqlAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter

        Dim ds As New DataSet

        'Before we start, check we have a initial value for LastCollectedValue in the TheConnection object
        If TheConnection.LastCollectedValue = "-1" Or TheConnection.LastCollectedValue.Trim = "" Then
            'We have a problem!!
            'make a default!
            TheConnection.LastCollectedValue = "59000000"
        End If
        If TheConnection.LastCollectedValue = "-1" Then
            Return 0
        End If

        'Build up what we are doing.......
        Dim TenantList As String = ""
        TenantList = My.Computer.FileSystem.ReadAllText("UseAllFields.txt", System.Text.Encoding.ASCII).Trim
        WriteToDebug("Starting 5")
        sqlc = "SELECT DATE_FORMAT(calldate,'%Y-%m-%d %H:%i:%S') calldate,clid,src,dst,dcontext,channel,dstchannel,lastapp,"
        sqlc &= "lastdata,duration,billsec,disposition,amaflags,accountcode,"
        sqlc &= "uniqueid,userfield,tenant,billamount,AcctId "
        ' Names cannot be passed as parameters, so each name is wrapped in backticks, with any
        ' backtick inside it doubled.
        sqlc &= "FROM `" & TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & TheConnection.tablename.ToString.Replace("`", "``") & "` "

        sqlc &= "Where AcctId > @LastCollectedValue "

        ' The file text is inserted as written into the tenant IN list. An empty file means calls
        ' for all tenants are collected.
        If TenantList <> "" Then
            sqlc &= "and  tenant in ("
            sqlc &= TenantList
            sqlc &= ")"
        End If
        sqlc &= " order by AcctId "

        WriteToDebug("SQL:" & sqlc)
        Dim ConnString As String = "Server='" & TheConnection.IPAddress.ToString & "'; " & _
                "Port=" & TheConnection.Port.ToString & "; " & _
                "Database=" & TheConnection.dbName.ToString & "; " & _
                "Uid=" & TheConnection.UserName.ToString & "; " & _
                "Pwd=" & TheConnection.password.ToString & "; Connection Timeout=90; "
        sqlcon.ConnectionString = ConnString
        ' Only the exact "Pwd=<password>;" text is masked before the connection string is logged.
        My.Computer.FileSystem.WriteAllText("w_Connectionstring.txt", "Connect:" & ConnString.Replace("Pwd=" & TheConnection.password.ToString & ";", "Pwd=*****;") & vbCrLf, True)
        mySqlCommand.CommandText = sqlc
        mySqlCommand.Parameters.AddWithValue("@LastCollectedValue", TheConnection.LastCollectedValue.ToString)
        Dim NewSqlTimeOut As Integer = 15
        ' SQLConnection.txt sets the command timeout in seconds. If it is blank or not an integer,
        ' the default of 15 is kept, and the same value appears in the connecting message.
        If My.Computer.FileSystem.FileExists("SQLConnection.txt") Then
            Dim tmpSqlCN As String = My.Computer.FileSystem.ReadAllText("SQLConnection.txt")
            tmpSqlCN = tmpSqlCN.TrimStart.TrimEnd
            If tmpSqlCN = "" Then
                mySqlCommand.CommandTimeout = NewSqlTimeOut
            Else
                Try
                    NewSqlTimeOut = CInt(tmpSqlCN)
                Catch ex As Exception

                End Try
                mySqlCommand.CommandTimeout = NewSqlTimeOut
            End If
        Else
            mySqlCommand.CommandTimeout = NewSqlTimeOut
        End If

        mySqlCommand.Connection = sqlcon
        mySqlAdapter.SelectCommand = mySqlCommand

        Try
            UpdateScreenText("Connecting (Please wait about " & NewSqlTimeOut.ToString & " sec)...", False)
            sqlcon.Open()
            mySqlAdapter.Fill(ds, "GetDataFromPBX")

            sqlcon.Close()
            ReplaceHashInValues(ds.Tables("GetDataFromPBX"))
            UpdateScreenText("Connected!!!", False)
        Catch ex As Exception
            sqlcon.Close()
            UpdateScreenText("Problem getting data from MyPBX - Routine 5" & vbCrLf & "Full Exception -> " & ex.Message, True)
            Return 0
        End Try

        Try
            If ds.Tables("GetDataFromPBX").Rows.Count > 0 Then
                'We have data!!!
                RecordsFound = ds.Tables("GetDataFromPBX").Rows.Count
                WriteToDebug("Found:" & RecordsFound.ToString)
                UpdateScreenText("Found " & RecordsFound.ToString & " calls", True)
                For msc = 0 To RecordsFound - 1
                    tmpStr = ""
                    WriteToDebug("Checking " & msc.ToString & " of " & RecordsFound.ToString)
                    Try
                        Dim datestamp As DateTime = Nothing
                        Try
                            WriteToDebug("UAF - Building String")
                            Dim tmpST As String = ds.Tables(0).Rows(msc)("calldate").ToString
                            WriteToDebug("tmpst " & tmpST)

                            ' Mid is 1-based, and positions 1, 6, 9, 12, 15 and 18 match the
                            ' DATE_FORMAT pattern in the SELECT. Any parse failure falls to the
                            ' Catch below, which writes the raw calldate text instead.
                            Dim TestDate As New DateTime(CInt(Mid(tmpST, 1, 4)), CInt(Mid(tmpST, 6, 2)), CInt(Mid(tmpST, 9, 2)), CInt(Mid(tmpST, 12, 2)), CInt(Mid(tmpST, 15, 2)), CInt(Mid(tmpST, 18, 2)))

                            'Try to manip it into a proper date/time
                            If tmpST.Contains("PM") Then
                                WriteToDebug("There is PM")
                                If TestDate.Hour <= 12 Then
                                    '12 Hour clock is not corrected!
                                    TestDate.AddHours(12)
                                End If
                            Else
                                WriteToDebug("No PM")
                            End If

                            datestamp = TestDate

                            'Now for the GMT Correction!
                            Try
                                ' GMTCorrect is a number of hours and may be negative or
                                ' fractional. If it cannot be converted, the time is written
                                ' uncorrected.
                                datestamp = datestamp.AddHours(Convert.ToDouble(TheConnection.GMTCorrect))
                            Catch ex As Exception

                            End Try

                            tmpStr &= datestamp.ToString("yyyy-MM-dd HH:mm:ss") & "#"
                            WriteToDebug("Working" & tmpStr)
                        Catch ex As Exception
                            WriteToDebug("Caught Datetime prob")
                            Try
                                tmpStr &= ds.Tables(0).Rows(msc)("calldate").ToString.TrimStart.TrimEnd & "#"
                            Catch ex1 As Exception
                                'Could not do another thing!
                                tmpStr &= "Unknown_Date_Time#"
                            End Try

                        End Try


                        tmpStr &= ds.Tables(0).Rows(msc)("clid").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("src").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("dst").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("dcontext").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("channel").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("dstchannel").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("lastapp").ToString & "#"
                        ' Ring time is the unbilled part of the call, e.g. duration 45 and billsec
                        ' 30 give 15. If either value is not a whole number, this throws and the
                        ' row's Catch skips it with a debug entry: nothing is written, and the next
                        ' row written moves the last collected id past it.
                        Dim RingTime As Integer = CType(ds.Tables(0).Rows(msc)("duration").ToString, Integer) - CType(ds.Tables(0).Rows(msc)("billsec").ToString, Integer)
                        tmpStr &= ds.Tables(0).Rows(msc)("duration").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("billsec").ToString & "#"
                        tmpStr &= RingTime.ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("disposition").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("amaflags").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("accountcode").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("uniqueid").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("userfield").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("tenant").ToString & "#"
                        tmpStr &= ds.Tables(0).Rows(msc)("billamount").ToString & "#"


                        ' Commas and line breaks are stripped from the field values before the #
                        ' separators become commas, so each call stays one line with one comma per
                        ' field boundary, e.g. "Smith, J" is written as "Smith J".
                        tmpStr = tmpStr.Replace(",", "")
                        tmpStr = tmpStr.Replace(vbCrLf, "")
                        tmpStr = tmpStr.Replace(vbCr, "")
                        tmpStr = tmpStr.Replace(vbLf, "")
                        tmpStr = tmpStr.Replace("#", ",")
                        ' With ASCII encoding, any character outside ASCII is written as "?".
                        My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_DatabaseCDR.tmp", tmpStr & vbCrLf, True, System.Text.Encoding.ASCII)
                        ' Rows arrive ordered by AcctId, so the stored value is always the id of
                        ' the latest row written, and the next run asks only for ids above it.
                        TheConnection.LastCollectedValue = ds.Tables(0).Rows(msc)("AcctID").ToString
                        UpdateScreenText("Sending To Dranolia: " & msc.ToString, True)
                        WriteToDebug("Data Sent")
                        TheConnection.CallCount += 1
                        TheConnection.lastCollected = Now
                    Catch ex As IO.IOException
                        ' A line that cannot be written ends the batch here, so the next poll
                        ' reads this row and the ones after it again.
                        Exit For
                    Catch ex As Exception
                        WriteToDebug("Problem in Catch R5.Ex=" & ex.Message)
                    End Try

                    ' This runs at rows 0, 1000, 2000 and so on, so the temp file can be moved
                    ' during a large batch as well as after it.
                    If msc Mod 1000 = 0 Then
                        CheckForFileMoving()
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
        Catch ex As Exception
            UpdateScreenText("Problem sending data - Routine 5" & vbCrLf & "Full Exception -> " & ex.Message, True)
            RecordsFound = 0
        End Try

        ' This is the number of rows found, including rows that failed to write. It is 0 when
        ' nothing is found or the connection or processing fails.
        Return RecordsFound

    End Function

#End Region


End Class

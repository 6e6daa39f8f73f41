' Shows a debug view of call records read from a MySQL table whose location and credentials come
' from frmMain.TheConnection. GetData rebuilds the grid on load and on each timer tick, with the
' timer toggled by a checkbox. The routine number picks one of two query shapes and column
' layouts. After the grid it lists the entries of frmMain.Checklist_Working. The Asc/Desc button's
' caption is the only store of sort direction, and GetData reads it on its next run.
Imports MySql.Data.MySqlClient
Public Class frmDebug
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            tmrRefresh.Enabled = True
        Else
            tmrRefresh.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Clears the grid first, so a failed query leaves it empty rather than stale. If the routine
    ''' number is neither 1 nor 2, only the timestamp and buffer list are refreshed.
    ''' </summary>
    Private Sub GetData()
        dgvDatabase.Rows.Clear()


        '=============================================================================================
        '=====================Read the Database for the MYSQL PBX FreePBX============================'

        If frmMain.TheConnection.routinenumber = 1 Then
            Dim SQLQuery As String = ""

            Dim Conn As New MySqlConnection
            Dim Cmd As New MySqlCommand
            Dim dataadapter As New MySqlDataAdapter
            Dim ds As New DataSet

            ' Doubling backticks escapes them inside MySQL quoted identifiers, so a database or
            ' table name containing a backtick still forms one identifier.
            SQLQuery = "SELECT * FROM `" & frmMain.TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & frmMain.TheConnection.tablename.ToString.Replace("`", "``") & "` "

            ' The sort column and direction come from the radio buttons and the direction button's
            ' caption. If neither radio button is checked, no ORDER BY is added.
            If rdoUniqueID.Checked = True Then
                If btnDirection.Text = "Asc" Then
                    SQLQuery &= "order by uniqueid "
                Else
                    SQLQuery &= "order by uniqueid desc "
                End If
            End If
            If rdoDateTime.Checked = True Then
                If btnDirection.Text = "Asc" Then
                    SQLQuery &= "order by datetime "
                Else
                    SQLQuery &= "order by datetime desc "
                End If
            End If
            ' Only counts strictly between 1 and 2000 are used. For example, 50 gives "LIMIT 0,
            ' 50", while 1 or 2000 fall back to 10 rows.
            If NumericUpDown1.Value > 1 And NumericUpDown1.Value < 2000 Then
                SQLQuery &= "LIMIT 0, " & NumericUpDown1.Value.ToString
            Else
                SQLQuery &= "LIMIT 0, 10 "
            End If
            Conn.ConnectionString = "Server='" & frmMain.TheConnection.IPAddress.ToString & "'; Port=" & frmMain.TheConnection.Port.ToString & "; Database=" & frmMain.TheConnection.dbName.ToString & "; Uid=" & frmMain.TheConnection.UserName.ToString & "; Pwd=" & frmMain.TheConnection.password.ToString & ";"
            Cmd.CommandText = SQLQuery
            Cmd.Connection = Conn
            dataadapter.SelectCommand = Cmd
            ' If opening or filling fails, the method leaves here, so the timestamp and buffer
            ' list keep their previous values.
            Try
                Conn.Open()
                dataadapter.Fill(ds, "GetDataFromPBX")
                Conn.Close()
            Catch ex As Exception
                Conn.Close()
                Exit Sub
            End Try
            ' A CInt failure on any row ends the loop silently. Rows added before it stay in the
            ' grid.
            Try
                If ds.Tables("GetDataFromPBX").Rows.Count > 0 Then
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        Dim total As Integer = CInt(ds.Tables(0).Rows(i).Item("duration").ToString) - CInt(ds.Tables(0).Rows(i).Item("billable").ToString)
                        ' Fills 17 cells in the grid's column order. The Asterisk branch pads its
                        ' 16 fields with "Not Used" to match that count.
                        dgvDatabase.Rows.Add({ds.Tables(0).Rows(i).Item("acctid").ToString, ds.Tables(0).Rows(i).Item("datetime").ToString, ds.Tables(0).Rows(i).Item("clid").ToString, ds.Tables(0).Rows(i).Item("src").ToString, ds.Tables(0).Rows(i).Item("dst").ToString, ds.Tables(0).Rows(i).Item("dcontext").ToString, ds.Tables(0).Rows(i).Item("srctrunk").ToString, ds.Tables(0).Rows(i).Item("dstrunk").ToString, ds.Tables(0).Rows(i).Item("lastapp").ToString, ds.Tables(0).Rows(i).Item("lastdata").ToString, ds.Tables(0).Rows(i).Item("duration").ToString, ds.Tables(0).Rows(i).Item("billable").ToString, ds.Tables(0).Rows(i).Item("disposition").ToString, ds.Tables(0).Rows(i).Item("amaflags").ToString, ds.Tables(0).Rows(i).Item("calltype").ToString, ds.Tables(0).Rows(i).Item("accountcode").ToString, ds.Tables(0).Rows(i).Item("uniqueid").ToString})
                    Next
                End If
            Catch ex As Exception

            End Try
        End If
        '****************************End Of FREEPBX reading Of Database******************************'
        '=============================================================================================
        '=============================================================================================
        '=====================Read the Database for the MYSQL PBX Asterisk============================'

        If frmMain.TheConnection.routinenumber = 2 Then
            Dim SQLQuery As String = ""

            Dim Conn As New MySqlConnection
            Dim Cmd As New MySqlCommand
            Dim dataadapter As New MySqlDataAdapter
            Dim ds As New DataSet

            ' Names the columns explicitly, unlike the SELECT * above, because the grid cells are
            ' filled from these exact names.
            SQLQuery = "SELECT calldate,clid,src,dst,dcontext,channel,dstchannel,lastapp,"
            SQLQuery &= "lastdata,duration,billsec,disposition,amaflags,accountcode,"
            SQLQuery &= "uniqueid,userfield "
            SQLQuery &= "FROM `" & frmMain.TheConnection.dbName.ToString.Replace("`", "``") & "`.`" & frmMain.TheConnection.tablename.ToString.Replace("`", "``") & "` "
            ' This branch always sorts by uniqueid ascending and caps at 500 rows, ignoring the
            ' sort controls and the row count.
            SQLQuery &= " order by uniqueid LIMIT 0, 500 "
            ' The zero-datetime options let MySQL zero dates in calldate be read by the connector
            ' instead of raising an error during Fill.
            Conn.ConnectionString = "Server='" & frmMain.TheConnection.IPAddress.ToString & "'; Port=" & frmMain.TheConnection.Port.ToString & "; Database=" & frmMain.TheConnection.dbName.ToString & "; Uid=" & frmMain.TheConnection.UserName.ToString & "; Pwd=" & frmMain.TheConnection.password.ToString & "; Convert Zero Datetime=True; Allow Zero Datetime=True;"
            Cmd.CommandText = SQLQuery
            Cmd.Connection = Conn
            dataadapter.SelectCommand = Cmd
            Try
                Conn.Open()
                dataadapter.Fill(ds, "GetDataFromPBX")
                Conn.Close()
            Catch ex As Exception
                Conn.Close()
                Exit Sub
            End Try
            Try
                If ds.Tables("GetDataFromPBX").Rows.Count > 0 Then
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        Dim total As Integer = CInt(ds.Tables(0).Rows(i).Item("duration").ToString) - CInt(ds.Tables(0).Rows(i).Item("billsec").ToString)
                        dgvDatabase.Rows.Add({ds.Tables(0).Rows(i).Item("calldate").ToString, ds.Tables(0).Rows(i).Item("clid").ToString, ds.Tables(0).Rows(i).Item("src").ToString, ds.Tables(0).Rows(i).Item("dst").ToString, ds.Tables(0).Rows(i).Item("dcontext").ToString, ds.Tables(0).Rows(i).Item("channel").ToString, ds.Tables(0).Rows(i).Item("dstchannel").ToString, ds.Tables(0).Rows(i).Item("lastapp").ToString, ds.Tables(0).Rows(i).Item("lastdata").ToString, ds.Tables(0).Rows(i).Item("duration").ToString, ds.Tables(0).Rows(i).Item("billsec").ToString, ds.Tables(0).Rows(i).Item("disposition").ToString, ds.Tables(0).Rows(i).Item("amaflags").ToString, ds.Tables(0).Rows(i).Item("accountcode").ToString, ds.Tables(0).Rows(i).Item("uniqueid").ToString, ds.Tables(0).Rows(i).Item("userfield").ToString, "Not Used"})
                    Next
                End If
            Catch ex As Exception

            End Try
        End If
        '****************************End Of Asterisk reading Of Database******************************'
        '=============================================================================================
        lblLastUpdate.Text = Now.ToString("HH:mm:ss.fff")
        ' Each entry shows the call's date/time and uniqueid joined by "| ". The list is rebuilt
        ' from scratch on every refresh.
        lstbuffer.Items.Clear()
        For Each itm As frmMain.DuplicateChecking In frmMain.Checklist_Working
            lstbuffer.Items.Add(itm.DatetimeOfCall & "| " & itm.uniqueid)
        Next
    End Sub
    ''' <summary>
    ''' Runs only while the checkbox keeps the timer enabled. Each tick repeats the full query and
    ''' grid rebuild.
    ''' </summary>
    Private Sub tmrRefresh_Tick(sender As Object, e As EventArgs) Handles tmrRefresh.Tick
        GetData()

    End Sub

    Private Sub frmDebug_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        GetData()
    End Sub

    ''' <summary>
    ''' Toggling the caption is the whole state change. No refresh happens here, so the new
    ''' direction appears on the next load, tick or GetData call.
    ''' </summary>
    Private Sub btnDirection_Click(sender As Object, e As EventArgs) Handles btnDirection.Click
        If btnDirection.Text = "Asc" Then
            btnDirection.Text = "Desc"
        Else
            btnDirection.Text = "Asc"
        End If
    End Sub
End Class

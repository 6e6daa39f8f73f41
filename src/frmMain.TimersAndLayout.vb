' Drives the main form's two polling loops and its layout. tmrdatacheck runs the configured data
' routine once its next query time has passed, refreshes the table list for routines 1 to 3, and
' trims the duplicate-check buffer every 8 hours. tmrHB reads a heartbeat file that another
' process drops in the startup folder and sets TheConnection.CanProcess, which the data tick
' checks before doing any work. Each tick disables its own timer first and re-enables it at the
' end, so a tick never overlaps itself even when DoEvents or a modal dialog pumps messages. The
' two menu handlers pause the timers while a dialog is open.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub tmrdatacheck_Tick(sender As Object, e As EventArgs) Handles tmrdatacheck.Tick
        ' Closed only outside a heartbeat tick, so no DoEvents is left to take the quit message.
        If gbl_CloseAtNextTick And tmrHB.Enabled Then
            Close()
            Exit Sub
        End If
        tmrdatacheck.Enabled = False
        UpdateScreenText("Checking for Data", True)
        'check next query time
        If TheConnection.nextquerydatetime < Now Then
            ' Windows authentication needs no user name or password.
            If TheConnection.IPAddress <> "127.1.1.1" And (TheConnection.UseWinAuth Or TheConnection.UserName <> "" And TheConnection.password <> "") And TheConnection.routinenumber >= 1 Then
                ' CanProcess is written only by tmrHB_Tick, so data is fetched only after a
                ' heartbeat that passed its checks, or on the listed development machines.
                If TheConnection.CanProcess = "YES" Then
                    Dim returncode As Integer = 0
                    Select Case TheConnection.routinenumber

                        Case 1
                            returncode = GoAndCheckForData_Routine1()
                        Case 2
                            returncode = GoAndCheckForData_Routine2()
                        Case 3
                            returncode = GoAndCheckForData_Routine3()
                        Case 4
                            ' Routines 4, 5, 6, 9 and 10 all run only when LCUPresent is True;
                            ' otherwise they only report and log, and the tick still reschedules
                            ' normally.
                            If LCUPresent = True Then
                                returncode = GoAndCheckForData_Routine4()
                            Else
                                UpdateScreenText("Cannot run this routine on Dranolia Desktop - Contact Dranolia for more information.", True)
                                WriteToDebug("Main Chat (001) - Cannot run this routine on Dranolia Desktop")
                            End If
                        Case 5
                            If LCUPresent = True Then
                                returncode = GoAndCheckForData_Routine5()
                            Else
                                UpdateScreenText("Cannot run this routine on Dranolia Desktop - Contact Dranolia for more information.", True)
                                WriteToDebug("Main Chat (001) - Cannot run this routine on Dranolia Desktop")
                            End If
                        Case 6
                            If LCUPresent = True Then
                                returncode = GoAndCheckForData_Routine6()
                            Else
                                UpdateScreenText("Cannot run this routine on Dranolia Desktop - Contact Dranolia for more information.", True)
                                WriteToDebug("Main Chat (001) - Cannot run this routine on Dranolia Desktop")
                            End If
                        Case 7
                            returncode = GoAndCheckForData_Routine7()
                        Case 8
                            returncode = GoAndCheckForData_Routine8()
                        Case 9
                            If LCUPresent = True Then
                                returncode = GoAndCheckForData_Routine9()
                            Else
                                UpdateScreenText("Cannot run this routine on Dranolia Desktop - Contact Dranolia for more information.", True)
                                WriteToDebug("Main Chat (001) - Cannot run this routine on Dranolia Desktop")
                            End If
                        Case 10
                            If LCUPresent = True Then
                                returncode = GoAndCheckForData_Routine10()
                            Else
                                UpdateScreenText("Cannot run this routine on Dranolia Desktop - Contact Dranolia for more information.", True)
                                WriteToDebug("Main Chat (001) - Cannot run this routine on Dranolia Desktop")
                            End If
                        Case 11
                            returncode = GoAndCheckForData_Routine11()
                        Case 12
                            returncode = GoAndCheckForData_Routine12()
                        Case 13
                            returncode = GoAndCheckForData_Routine13()
                        Case Else
                            UpdateScreenText("Could not find a routine number", True)
                    End Select

                    If TheConnection.routinenumber = 1 Or TheConnection.routinenumber = 2 Or TheConnection.routinenumber = 3 Then
                        ' Runs on the first pass through here, while gbl_CheckTbls is 0, and
                        ' afterwards only when lastCollected is over 9 hours old. For example,
                        ' lastCollected at 01:00 triggers a check from just after 10:00.
                        If DateAdd(DateInterval.Hour, 9, TheConnection.lastCollected) < Now Or gbl_CheckTbls = 0 Then
                            gbl_CheckTbls = 1
                            CheckForNewTables()
                        End If
                    End If
                Else
                    ' The status text carries the heartbeat state, such as "Heartbeat not
                    ' received", so the reason for stopping is shown before exit.
                    UpdateScreenText("Processing Paused: " & TheConnection.CanProcess, True)
                    Application.Exit()
                    ' Nothing more runs in this tick: under Mono a DoEvents after Exit takes the quit
                    ' message, and the process would stay in its message loop with no window.
                    Exit Sub
                End If
            Else
                ' Reached when the address equals the fixed value tested above, the credentials
                ' are incomplete, or routinenumber is below 1. Because And binds tighter than Or,
                ' UseWinAuth on its own satisfies the credential test. The next query is still
                ' rescheduled, so the settings are checked again after queryspeed milliseconds.
                UpdateScreenText("Problem With DB Settings", True)
            End If
            'reschedule run
            TheConnection.nextquerydatetime = Now.AddMilliseconds(TheConnection.queryspeed)
        End If

        If gbl_LastScrubedBuffer <= DateAdd(DateInterval.Hour, -8, Now) Then
            ' Sorting by DateAdded puts the entry added last at the end, and its DatetimeOfCall
            ' becomes the reference for the cutoff below.
            Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))

            ' Walking backwards lets Remove shift only entries that have already been visited. An
            ' empty list skips the loop.
            For i = Checklist_Working.Count - 1 To 0 Step -1
                Dim dr As DuplicateChecking = Checklist_Working(i)
                Try
                    ' Drops calls more than 8 hours older than the last-added entry's call. For
                    ' example, if that call is at 20:00, every entry with a call before 12:00 is
                    ' removed. An error on one entry is ignored and the loop continues.
                    If dr.DatetimeOfCall < DateAdd(DateInterval.Hour, -8, Checklist_Working(Checklist_Working.Count - 1).DatetimeOfCall) Then
                        Checklist_Working.Remove(dr)
                    End If
                Catch ex As Exception

                End Try
            Next
            gbl_LastScrubedBuffer = Now
            ' The trimmed buffer is saved straight away, so the stored copy matches the list in
            ' memory.
            Save_TempData()

        End If


        UpdateScreenStats()
        UpdateScreenText("Next Data Retreival at " & TheConnection.nextquerydatetime.ToString("HH:mm:ss"), True)
        tmrdatacheck.Interval = 1000
        tmrdatacheck.Enabled = True
    End Sub


    Private Sub tmrHB_Tick(sender As Object, e As EventArgs) Handles tmrHB.Tick
        ' Held off while DoEvents and the 500 ms sleep below run, so a heartbeat tick cannot nest
        ' inside itself.
        tmrHB.Enabled = False
        Try
            ' On the three named machines the file handshake is skipped and processing is always
            ' allowed, polling every 5 seconds.
            If My.Computer.Name = "DEVPC1.example" Or My.Computer.Name = "DEVPC2.example" Or My.Computer.Name = "DEVPC3.example" Then
                tsDranoliaHB.Text = "Temp HB :" & Now.ToString("HH:mm:ss")
                TheConnection.CanProcess = "YES"
                TheConnection.Last_GoodHB = Now
                tmrHB.Interval = 5000
                tmrHB.Enabled = True
                Exit Sub
            Else
                tsDranoliaHB.BorderStyle = Border3DStyle.Bump
                Application.DoEvents()

                If Not My.Computer.FileSystem.FileExists(Application.StartupPath & "\w_db_hb.wes") Then
                    ' Writing to .tmp and then renaming means the .wes file appears only with its
                    ' full contents. It is written only when no .wes file already exists.
                    My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_hb.tmp", Now.ToString("yyyy-MM-dd HH:mm:ss"), False, System.Text.Encoding.ASCII)
                    My.Computer.FileSystem.RenameFile(Application.StartupPath & "\w_db_hb.tmp", "w_db_hb.wes")
                End If

                ' TIS_Password is used as a time here: the Settings menu is disabled once it is
                ' more than 5 minutes old.
                If DateAdd(DateInterval.Minute, 5, TheConnection.TIS_Password) < Now And SettingsToolStripMenuItem.Enabled = True Then
                    SettingsToolStripMenuItem.Enabled = False
                End If
                ' Any other CanProcess value, such as a paused state, falls to the timeout branch
                ' instead of reading the file.
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\man_dbtofile.tis") And (TheConnection.CanProcess = "YES" Or TheConnection.CanProcess = "Heartbeat not received") Then
                    Dim thisdata As String
                    Try
                        If My.Computer.FileSystem.FileExists(Application.StartupPath & "\man_dbtofile.tmp") Then
                            My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\man_dbtofile.tmp")
                        End If

                        ' Renaming claims the file before reading it. If the rename fails, the
                        ' whole check is retried in 5 seconds.
                        My.Computer.FileSystem.RenameFile(Application.StartupPath & "\man_dbtofile.tis", "man_dbtofile.tmp")
                    Catch ex1 As Exception
                        tmrHB.Interval = 5000
                        tmrHB.Enabled = True
                        Exit Sub
                    End Try
                    Try
                        thisdata = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\man_dbtofile.tmp")
                        My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\man_dbtofile.tmp")
                    Catch ex As Exception
                        ' A failed read leaves thisdata empty, so CanProcess is left unchanged on
                        ' this tick.
                        thisdata = ""
                    End Try
                    If thisdata <> "" Then
                        ' Field 3 must equal the startup path plus a trailing backslash, ignoring
                        ' case and surrounding spaces. A line with fewer than four fields, or a
                        ' non-numeric field 2, throws and is handled by the outer Catch.
                        Dim thisdata_array = thisdata.Split(",")

                        If thisdata_array(3).TrimStart.TrimEnd.ToUpper = (Application.StartupPath.ToUpper & "\") Then     ' Full Path
                            ' Field 2 minus 88 must equal DayOfWeek plus 1. For example, on Monday
                            ' DayOfWeek is 1, so field 2 must be 90.
                            If CInt(Now.DayOfWeek) + 1 = CInt(thisdata_array(2).TrimStart.TrimEnd) - 88 Then
                                tsDranoliaHB.Text = "HB Received:" & Now.ToString("HH:mm:ss")
                                TheConnection.CanProcess = "YES"
                                TheConnection.Last_GoodHB = Now
                            Else
                                TheConnection.CanProcess = "Heartbeat not received"
                                tsDranoliaHB.Text = "Invalid Heartbeat"
                            End If
                        Else
                            TheConnection.CanProcess = "Heartbeat not received"
                            tsDranoliaHB.Text = "Invalid Heartbeat"

                        End If
                        Try
                            My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\man_dbtofile.tmp")
                        Catch ex1 As Exception
                            tmrHB.Interval = 5000
                            tmrHB.Enabled = True
                            Exit Sub
                        End Try
                    End If
                Else
                    ' With no file to read, processing stops once the last good heartbeat is more
                    ' than 188 seconds old. For example, a heartbeat at 10:00:00 lapses at
                    ' 10:03:09.
                    If TheConnection.Last_GoodHB.AddSeconds(188) < Now Then
                        TheConnection.CanProcess = "Heartbeat not received"
                        tsDranoliaHB.Text = "Invalid Heartbeat"
                    End If
                End If
                System.Threading.Thread.Sleep(500)
                tsDranoliaHB.BorderStyle = Border3DStyle.RaisedOuter
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Any unexpected error still re-arms the timer, so heartbeat checking continues.
            tmrHB.Interval = 5000
            tmrHB.Enabled = True

            Exit Sub
        End Try
        ' Every path re-arms at 5 seconds. The designer's 5 ms interval only makes the first tick
        ' come soon after start.
        tmrHB.Interval = 5000
        tmrHB.Enabled = True
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        ' Both loops are paused while the modal About box is open and are restarted together
        ' afterwards.
        tmrHB.Enabled = False
        tmrdatacheck.Enabled = False
        frmAbout.ShowDialog()
        tmrHB.Enabled = True
        tmrdatacheck.Enabled = True
    End Sub

    Private Sub SuperToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SuperToolStripMenuItem.Click
        tmrdatacheck.Enabled = False
        ' Only the data loop is paused, so heartbeats keep updating CanProcess while this dialog
        ' is open.
        frmSuper.ShowDialog()
        tmrdatacheck.Enabled = True
        SuperToolStripMenuItem.Enabled = False
        ' The item is hidden after one use from here, and no code in this file shows it again.
        SuperToolStripMenuItem.Visible = False
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                ' components owns both timers, because they were created with Me.components, so
                ' disposing it also stops and releases them.
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasswordToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuslowstatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DebugToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tsCurrentDateTime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsDranoliaHB = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsTotalCalls = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsLastCallDateTime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.tmrdatacheck = New System.Windows.Forms.Timer(Me.components)
        Me.tmrHB = New System.Windows.Forms.Timer(Me.components)
        Me.SuperToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.SettingsToolStripMenuItem, Me.DebugToolStripMenuItem, Me.AboutToolStripMenuItem, Me.SuperToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(527, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PasswordToolStripMenuItem, Me.mnuslowstatus, Me.ToolStripMenuItem1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'PasswordToolStripMenuItem
        '
        Me.PasswordToolStripMenuItem.Name = "PasswordToolStripMenuItem"
        Me.PasswordToolStripMenuItem.Size = New System.Drawing.Size(134, 22)
        Me.PasswordToolStripMenuItem.Text = "Password"
        '
        'mnuslowstatus
        '
        Me.mnuslowstatus.CheckOnClick = True
        Me.mnuslowstatus.Name = "mnuslowstatus"
        Me.mnuslowstatus.Size = New System.Drawing.Size(134, 22)
        Me.mnuslowstatus.Text = "Slow Status"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(131, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(134, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(61, 20)
        Me.SettingsToolStripMenuItem.Text = "Settings"
        '
        'DebugToolStripMenuItem
        '
        Me.DebugToolStripMenuItem.Name = "DebugToolStripMenuItem"
        Me.DebugToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.DebugToolStripMenuItem.Text = "Debug"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsCurrentDateTime, Me.tsDranoliaHB, Me.tsTotalCalls, Me.tsLastCallDateTime})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 155)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(527, 24)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tsCurrentDateTime
        '
        Me.tsCurrentDateTime.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsCurrentDateTime.BorderStyle = System.Windows.Forms.Border3DStyle.RaisedOuter
        Me.tsCurrentDateTime.Name = "tsCurrentDateTime"
        Me.tsCurrentDateTime.Size = New System.Drawing.Size(64, 19)
        Me.tsCurrentDateTime.Text = "CurrentDT"
        '
        'tsDranoliaHB
        '
        Me.tsDranoliaHB.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsDranoliaHB.BorderStyle = System.Windows.Forms.Border3DStyle.RaisedOuter
        Me.tsDranoliaHB.Name = "tsDranoliaHB"
        Me.tsDranoliaHB.Size = New System.Drawing.Size(75, 19)
        Me.tsDranoliaHB.Text = "DranoliaHB"
        '
        'tsTotalCalls
        '
        Me.tsTotalCalls.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsTotalCalls.BorderStyle = System.Windows.Forms.Border3DStyle.RaisedOuter
        Me.tsTotalCalls.Name = "tsTotalCalls"
        Me.tsTotalCalls.Size = New System.Drawing.Size(70, 19)
        Me.tsTotalCalls.Text = "tsTotalCalls"
        '
        'tsLastCallDateTime
        '
        Me.tsLastCallDateTime.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.tsLastCallDateTime.BorderStyle = System.Windows.Forms.Border3DStyle.RaisedOuter
        Me.tsLastCallDateTime.Name = "tsLastCallDateTime"
        Me.tsLastCallDateTime.Size = New System.Drawing.Size(111, 19)
        Me.tsLastCallDateTime.Text = "tsLastCallDateTime"
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.lblStatus.Location = New System.Drawing.Point(0, 24)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(527, 131)
        Me.lblStatus.TabIndex = 2
        Me.lblStatus.Text = "Label1"
        '
        'tmrdatacheck
        '
        Me.tmrdatacheck.Interval = 1000
        '
        'tmrHB
        '
        Me.tmrHB.Interval = 5
        '
        'SuperToolStripMenuItem
        '
        Me.SuperToolStripMenuItem.Name = "SuperToolStripMenuItem"
        Me.SuperToolStripMenuItem.Size = New System.Drawing.Size(49, 20)
        Me.SuperToolStripMenuItem.Text = "Super"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(527, 179)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Dranolia DB To File"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

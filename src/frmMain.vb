' Runs a single-instance window that loads connection settings from small text files and shows
' status and call counters. On load, a named semaphore stops a second copy in the same folder from
' starting. The form then rebuilds the pending-record list from LastData.tis, reads the settings,
' and shows the settings dialog if any required file is missing. Finally it starts the heartbeat
' and data-check timers. TheConnection holds every setting and counter that the methods here read
' or write, so ReadDBSettings must run before the timers start.
Imports System.IO
Imports System.Text

''' <summary>
''' The main form. It allows one running copy per install folder, reloads pending records from
''' LastData.tis, reads settings from .tis files, then starts the heartbeat and data-check timers.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    '-----------------------------------------------------------------------
    'REVISION HISTORY
    '20 Apr 2026 - CalteRen Written
    '           - Routine 0 - This collects up any data from a certain date
    '           -           - This table only has a Lastidentifer ISN
    '           - Routine 1 - This collects up any new data after a certain date
    '           -           - This table only have a Lastdate field but a Lastcompid field
    '-----------------------------------------------------------------------
    Private Const version As String = " (Ver 2026 04 A) "
    Private Const gbl_MaxBuffer As Integer = 30000

    ''' <summary>
    ''' Set during load from whether an executable of that name is in the working directory; nothing
    ''' else here changes it.
    ''' </summary>
    Dim LCUPresent As Boolean = False

    Private TheMainHeading As String = "Dranolia DB To File"
    Private gbl_IAmFirst As Boolean
    Private gbl_AllowedtoDebug As Boolean = False
    Private gbl_CheckTbls As Decimal
    Private gbl_TimerTick As Integer
    Private gbl_CleanBuffer As Boolean
    Private gbl_LastScrubedBuffer As DateTime


    ''' <summary>
    ''' Kept in a field so the semaphore handle stays referenced for the life of the form, which
    ''' keeps the name registered while this copy runs.
    ''' </summary>
    Private TheFirstSemaphore As System.Threading.Semaphore = Nothing
    Private gblAlreadyRunning As Boolean = False
    Private gbl_CloseAtNextTick As Boolean = False

    ''' <summary>
    ''' Receives every value read by ReadDBSettings and supplies the counters and timestamps shown
    ''' by UpdateScreenStats.
    ''' </summary>
    Public TheConnection As A_DB_Connection

    ''' <summary>
    ''' Pending records restored from LastData.tis, ordered oldest DateAdded first once loading
    ''' finishes.
    ''' </summary>
    Public Checklist_Working As New List(Of DuplicateChecking)

    Private components As System.ComponentModel.IContainer

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasswordToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsCurrentDateTime As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsDranoliaHB As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsTotalCalls As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents tmrdatacheck As System.Windows.Forms.Timer
    Friend WithEvents mnuslowstatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrHB As System.Windows.Forms.Timer
    Friend WithEvents tsLastCallDateTime As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents DebugToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SuperToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Checks for the flag file on every call, so creating or deleting MustUseDebug.tis switches
    ''' logging and the Debug menu on or off while the program runs.
    ''' </summary>
    Private Sub WriteToDebug(TextToWrite As String)
        If My.Computer.FileSystem.FileExists("MustUseDebug.tis") Then
            DebugToolStripMenuItem.Visible = True
            gbl_AllowedtoDebug = True
        Else
            DebugToolStripMenuItem.Visible = False
            gbl_AllowedtoDebug = False
        End If
        If gbl_AllowedtoDebug Then
            Try
                ' Appends with only a time of day, so entries from different days can't be told
                ' apart by stamp; write errors are swallowed so logging never interrupts the
                ' caller.
                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_debug.txt", Now.ToString("HH:mm:ss") & ":" & TextToWrite & vbCrLf, True, System.Text.Encoding.ASCII)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the status bar from TheConnection and keeps the call counter bounded.
    ''' </summary>
    Private Sub UpdateScreenStats()
        tsCurrentDateTime.Text = Now.ToString("yyyy-MM-dd HH:mm:ss")

        ' The custom format puts a space between thousands, e.g. 12345 shows as "12 345".
        tsTotalCalls.Text = "Calls Collected:" & TheConnection.CallCount.ToString("### ##0")
        tsLastCallDateTime.Text = "Last Received:" & TheConnection.lastCollected.ToString("yyyy-MM-dd HH:mm:ss")
        ' The check comes after display, so a count of 1000001 is shown once and then restarts
        ' from 1 instead of 0.
        If TheConnection.CallCount > 1000000 Then
            TheConnection.CallCount = 1
        End If
    End Sub

    ''' <summary>
    ''' Shows a stamped message in the label and, when MustPassThrough is set, also hands it to
    ''' another reader through a file.
    ''' </summary>
    Private Sub UpdateScreenText(textToAdd As String, Optional MustPassThrough As Boolean = False)

        lblStatus.Text = Now.ToString("yyyy-MM-dd HH:mm:ss") & ":" & vbCrLf & textToAdd
        If MustPassThrough = True Then
            ' The .wes file acts as a one-slot mailbox: a new message is written only after the
            ' reader has removed the previous one, otherwise it is dropped.
            If Not My.Computer.FileSystem.FileExists(Application.StartupPath & "\w_db_status.wes") Then
                Dim WhatToWrite As String = ""
                WhatToWrite = Now.ToString("yyyy-MM-dd HH:mm:ss") & ": " & textToAdd
                WhatToWrite = WhatToWrite.Replace(vbCrLf, "|")
                ' Line breaks become "|" so the message fits on one line, and it is cut to at most
                ' 251 characters.
                WhatToWrite = Mid$(WhatToWrite, 1, 251)
                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\w_db_status.tmp", WhatToWrite, False, System.Text.Encoding.ASCII)
                ' Writing to .tmp first and then renaming means a reader never sees a half-written
                ' .wes file.
                My.Computer.FileSystem.RenameFile(Application.StartupPath & "\w_db_status.tmp", "w_db_status.wes")
            End If
        End If
        ' Lets the label repaint at once, since callers may keep the UI thread busy afterwards.
        Application.DoEvents()
        If mnuslowstatus.Checked And Visible Then
            ' Slow status mode blocks the UI thread for 2.5 seconds after every message shown.
            Threading.Thread.Sleep(2500)
        End If
    End Sub

    ''' <summary>
    ''' Resolves a host name through DNS and returns the first address as text, or an empty string
    ''' when resolution fails.
    ''' </summary>
    Public Function Lookup(ByVal IPAddToLookUp As String) As String
        Dim strResolvedIP As String = ""
        Dim objEntry As Net.IPHostEntry
        Dim objAddressList() As Net.IPAddress

        Try
            objEntry = Net.Dns.GetHostEntry(IPAddToLookUp)
            objAddressList = objEntry.AddressList
            ' An empty address list makes this index throw, which the Catch turns into the empty
            ' result.
            strResolvedIP = objAddressList(0).ToString()
        Catch ex As Exception
            strResolvedIP = ""
        End Try
        Return strResolvedIP
    End Function

    ''' <summary>
    ''' Relative names resolve against the current working directory. For each required file, a
    ''' missing file sets the Filesmissing flag, while a read or parse failure only falls back to a
    ''' default and does not set the flag.
    ''' </summary>
    Private Sub ReadDBSettings(Optional ByRef Filesmissing As Boolean = False)
        Dim ReadVal As String = ""
        Dim AnyNotFound As Boolean = False

        If My.Computer.FileSystem.FileExists("w_db_routine.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_routine.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                ' Text that isn't a whole number gives -1, which no numbered routine case below
                ' matches.
                TheConnection.routinenumber = CType(ReadVal, Integer)
            Catch ex As Exception
                TheConnection.routinenumber = -1
            End Try
        Else
            AnyNotFound = True
        End If

        If My.Computer.FileSystem.FileExists("w_db_username.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_username.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                TheConnection.UserName = ReadVal
            Catch ex As Exception
                TheConnection.UserName = ""
            End Try
        Else
            AnyNotFound = True
        End If


        If My.Computer.FileSystem.FileExists("w_db_password.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_password.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                TheConnection.password = ReadVal
            Catch ex As Exception
                TheConnection.password = ""
            End Try
        Else
            AnyNotFound = True
        End If

        If My.Computer.FileSystem.FileExists("w_db_dbname.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_dbname.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                TheConnection.dbName = ReadVal
            Catch ex As Exception
                TheConnection.dbName = "Unknown"
            End Try
        Else
            AnyNotFound = True
        End If

        If My.Computer.FileSystem.FileExists("w_db_gmtcorrect.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_gmtcorrect.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                TheConnection.GMTCorrect = ReadVal
            Catch ex As Exception
                TheConnection.GMTCorrect = 0
            End Try
        Else
            AnyNotFound = True
        End If


        If My.Computer.FileSystem.FileExists("w_db_ipaddress.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_ipaddress.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd


                ' Exactly three dots is treated as a literal IPv4 address. Any other dotted value
                ' goes through DNS; for example, a name with two dots becomes its first resolved
                ' address, or an empty string if lookup fails. A value with no dots is stored
                ' unchanged without a lookup.
                If ReadVal.Contains(".") Then
                    Dim DotCount As Integer = 0
                    For tmp As Integer = 0 To ReadVal.Length - 1
                        If ReadVal(tmp) = "." Then
                            DotCount += 1
                        End If
                    Next
                    If DotCount = 3 Then
                    Else
                        ReadVal = Lookup(ReadVal)
                    End If
                    TheConnection.IPAddress = ReadVal
                Else
                    TheConnection.IPAddress = ReadVal
                End If
            Catch ex As Exception
                ' Any exception while reading this file falls back to the loopback address.
                TheConnection.IPAddress = "127.0.0.1"
            End Try
        Else
            AnyNotFound = True
        End If

        If My.Computer.FileSystem.FileExists("w_db_TableName.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_TableName.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                TheConnection.tablename = ReadVal
            Catch ex As Exception
                TheConnection.tablename = "Unknown"
            End Try
        Else
            AnyNotFound = True
        End If


        If My.Computer.FileSystem.FileExists("w_db_Port.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_Port.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                TheConnection.Port = ReadVal
            Catch ex As Exception
                TheConnection.Port = ""
            End Try
        Else
            AnyNotFound = True
        End If

        ' This value is not trimmed and does not count as a missing file. An absent, unreadable or
        ' empty file all end in the same default format.
        If My.Computer.FileSystem.FileExists("w_db_DTFormat.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_DTFormat.tis")
                TheConnection.DateTimeFormat = ReadVal
            Catch ex As Exception
                TheConnection.DateTimeFormat = "yyyy-MM-dd HH:mm:ss"
            End Try
        Else
            TheConnection.DateTimeFormat = "yyyy-MM-dd HH:mm:ss"
        End If
        If TheConnection.DateTimeFormat = "" Then TheConnection.DateTimeFormat = "yyyy-MM-dd HH:mm:ss"

        ' LastCollectedValue is the resume point. Routines 1, 2 and 4 use a timestamp; the others
        ' use a number or an empty string.
        If My.Computer.FileSystem.FileExists("w_db_Lastid.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_Lastid.tis")
                ReadVal = ReadVal.TrimStart.TrimEnd
                'QUERY FOR SPECIAL CASES
                If ReadVal = "" Then
                    Select Case TheConnection.routinenumber
                        Case 0
                            TheConnection.LastCollectedValue = ReadVal
                        Case 1
                            TheConnection.LastCollectedValue = Now.AddHours(-6).ToString("yyyy-MM-dd HH:mm:ss")
                        Case 2
                            TheConnection.LastCollectedValue = Now.AddHours(-6).ToString("yyyy-MM-dd HH:mm:ss")
                        Case 3
                            TheConnection.LastCollectedValue = "0"
                        Case 4
                            TheConnection.LastCollectedValue = Now.AddHours(-6).ToString("yyyy-MM-dd HH:mm:ss")
                        Case 5
                            TheConnection.LastCollectedValue = "0"
                        Case 6
                            TheConnection.LastCollectedValue = "0"
                        Case 7
                            TheConnection.LastCollectedValue = "0"
                        Case 8
                            TheConnection.LastCollectedValue = "0"
                        Case 9
                            TheConnection.LastCollectedValue = "0"
                        Case 10
                            TheConnection.LastCollectedValue = "0"
                        Case 11
                            TheConnection.LastCollectedValue = "0"
                        Case 12
                            TheConnection.LastCollectedValue = "-1"
                        Case 13
                            TheConnection.LastCollectedValue = "-1"

                        Case Else
                            TheConnection.LastCollectedValue = "0"
                    End Select
                Else
                    TheConnection.LastCollectedValue = ReadVal
                End If
            Catch ex As Exception
                ' A read failure uses the current time for every routine, even those that
                ' otherwise expect a number.
                WriteToDebug("Exception reading last id:" & ex.Message)
                TheConnection.LastCollectedValue = Now.ToString("yyyy-MM-dd HH:mm:ss")

            End Try
        Else
            ' With no file, timestamp routines start from now and numeric ones from -1. A routine
            ' number outside 0 to 13 matches no case, so LastCollectedValue keeps whatever it held
            ' before.
            Select Case TheConnection.routinenumber
                Case 0
                    TheConnection.LastCollectedValue = "-1"
                Case 1
                    TheConnection.LastCollectedValue = Now.ToString("yyyy-MM-dd HH:mm:ss")
                Case 2
                    TheConnection.LastCollectedValue = Now.ToString("yyyy-MM-dd HH:mm:ss")
                Case 3
                    TheConnection.LastCollectedValue = "-1"
                Case 4
                    TheConnection.LastCollectedValue = Now.ToString("yyyy-MM-dd HH:mm:ss")
                Case 5
                    TheConnection.LastCollectedValue = "-1"

                Case 6
                    TheConnection.LastCollectedValue = "-1"
                Case 7
                    TheConnection.LastCollectedValue = "-1"
                Case 8
                    TheConnection.LastCollectedValue = "-1"
                Case 9
                    TheConnection.LastCollectedValue = "-1"
                Case 10
                    TheConnection.LastCollectedValue = "-1"
                Case 11
                    TheConnection.LastCollectedValue = "-1"
                Case 12
                    TheConnection.LastCollectedValue = "-1"
                Case 13
                    TheConnection.LastCollectedValue = "-1"
            End Select

            WriteToDebug("Could not find the file")
        End If
        ' An optional, non-empty display name replaces the default heading. A blank or unreadable
        ' file keeps the previous heading.
        If My.Computer.FileSystem.FileExists("DisplayName.txt") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("DisplayName.txt")
                ReadVal = ReadVal.TrimStart.TrimEnd

                If ReadVal <> "" Then
                    TheMainHeading = ReadVal & ": DranoliaDB "
                End If
            Catch ex As Exception

            End Try
        End If
        ' The caption is replaced, so a reload does not repeat the heading.
        Me.Text = TheMainHeading & version
        'Working out whether to use win authentication
        If My.Computer.FileSystem.FileExists("w_db_WinAu.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_WinAu.tis")
                ' The text is compared in upper case but not trimmed, so only content that is
                ' exactly "yes" in any letter case, with no trailing newline, turns Windows
                ' authentication on.
                If ReadVal.ToUpper = "YES" Then
                    TheConnection.UseWinAuth = True
                Else
                    TheConnection.UseWinAuth = False
                End If
            Catch ex As Exception
                TheConnection.UseWinAuth = False
            End Try
        Else
            'defaults to normal login
            TheConnection.UseWinAuth = False
        End If

        ' Set here, so only the eight required files above decide the flag. DTFormat, DisplayName,
        ' WinAu and qs are optional.
        Filesmissing = AnyNotFound
        ' Not trimmed; content that won't convert to an integer, or an absent file, gives 60000.
        If My.Computer.FileSystem.FileExists("w_db_qs.tis") Then
            Try
                ReadVal = My.Computer.FileSystem.ReadAllText("w_db_qs.tis")
                TheConnection.queryspeed = CType(ReadVal, Integer)
            Catch ex As Exception
                TheConnection.queryspeed = 60000
            End Try
        Else
            TheConnection.queryspeed = 60000
        End If

        ' These are reset on every call, so reopening the settings dialog also restarts the
        ' displayed call count from zero.
        TheConnection.CanProcess = "YES"

        TheConnection.CallCount = 0

        UpdateScreenText("Got Settings", False)

    End Sub

    ''' <summary>
    ''' Pauses the data-check timer while the modal dialog is open, reloads settings afterwards,
    ''' then restores the timer to its earlier state rather than always enabling it.
    ''' </summary>
    Private Sub SettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SettingsToolStripMenuItem.Click
        Dim WasEnabled As Boolean = tmrdatacheck.Enabled
        tmrdatacheck.Enabled = False
        frmSettings.ShowDialog()
        ReadDBSettings()
        tmrdatacheck.Enabled = WasEnabled
    End Sub


    ''' <summary>
    ''' Startup sequence: single-instance check, then restoring pending records, then settings, then
    ''' timers. Settings are read before the timers start, so every tick sees a filled
    ''' TheConnection.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SettingsToolStripMenuItem.Enabled = False
        SuperToolStripMenuItem.Visible = False

        gbl_CheckTbls = 0
        Checklist_Working.Clear()


        If My.Computer.FileSystem.FileExists("MustUseDebug.tis") Then
            DebugToolStripMenuItem.Visible = True
            gbl_AllowedtoDebug = True
        Else
            DebugToolStripMenuItem.Visible = False
            gbl_AllowedtoDebug = False
        End If

        ' Fails when another copy started from the same folder already holds the named semaphore.
        If Create_Check_Semaphore() = True Then
            'Good we can run
            gblAlreadyRunning = False
        Else
            'Problem already running
            gblAlreadyRunning = True
        End If

        Dim FilesMissing As Boolean

        ' The Else branch skips the rest of the setup, so the duplicate copy starts no timers
        ' while it closes.
        If gblAlreadyRunning = True Then
            Application.Exit()
        Else
            If My.Computer.FileSystem.FileExists("ALBEDEX_LCU.exe") Then
                LCUPresent = True
            Else
                LCUPresent = False
            End If

            Try
                ' Each line holds id|call date|record|date added.
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\LastData.tis") Then
                    'We could potentially have items left to process

                    Checklist_Working.Clear()
                    Using reader As StreamReader = New StreamReader(Application.StartupPath & "\LastData.tis", System.Text.Encoding.Default)
                        ' Continue reading until the end of the file is reached.
                        Do While reader.Peek() <> -1
                            ' Read each line.
                            Dim AString As String = reader.ReadLine()
                            Dim TheSplitString() As String = AString.Split("|")

                            ' Lines with any other field count are skipped, including records
                            ' whose own text contains a "|".
                            If TheSplitString.Count = 4 Then
                                Dim TmpWorking As New DuplicateChecking
                                TmpWorking.uniqueid = TheSplitString(0)
                                ' A line whose dates won't parse is skipped, and the read goes on.
                                Try
                                    TmpWorking.DatetimeOfCall = CDate(TheSplitString(1))
                                    TmpWorking.CompleteRec = TheSplitString(2)
                                    TmpWorking.DateAdded = CDate(TheSplitString(3))
                                    Checklist_Working.Add(TmpWorking)
                                Catch ex As Exception
                                End Try
                            End If
                        Loop
                    End Using
                    ' If an exception stops the read partway, the outer Catch keeps the entries
                    ' added so far but skips this sort.
                    Checklist_Working.Sort(Function(x, y) x.DateAdded.CompareTo(y.DateAdded))
                End If
            Catch ex As Exception

            End Try

            'Now we have our heading lets work out if we have settings
            ReadDBSettings(FilesMissing)

            ' Shows the settings dialog once and reloads; the timers start afterwards even if
            ' files are still missing.
            If FilesMissing = True Then
                frmSettings.ShowDialog()
                ReadDBSettings()
            End If

            UpdateScreenStats()

            gbl_TimerTick = 0

            ' Set one day in the past instead of now.
            gbl_LastScrubedBuffer = Now.AddDays(-1)

            ' The heartbeat ticks every 10 ms, and the data check every 5 seconds.
            tmrHB.Interval = 10
            tmrHB.Enabled = True
            TheConnection.nextquerydatetime = Now
            tmrdatacheck.Interval = 5000
            tmrdatacheck.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' The name is built from the startup folder, so copies in different folders can run side
    ''' by side. For example, "C:\Apps" gives "CAPPSDRANOLIAHTTP.EXE". Backslashes are removed
    ''' because they act as namespace separators in named kernel objects.
    ''' </summary>
    Private Function Create_Check_Semaphore() As Boolean
        ' Left False if the constructor throws, which makes the function report that a copy is
        ' already running.
        Dim createdNew As Boolean

        Dim semName As String = ""
        semName = Application.StartupPath & "DranoliaHttp.exe"
        semName = semName.Replace("\", "")
        semName = semName.Replace(":", "")
        semName = semName.ToUpper
        Try
            ' An initial and maximum count of 1 makes the semaphore act as a simple "name exists"
            ' marker. Only creation is tested; it is never waited on here.
            TheFirstSemaphore = New System.Threading.Semaphore(1, 1, semName, createdNew)
        Catch ex As Exception

        End Try
        ' createdNew is true only when this call created the semaphore. If the constructor
        ' throws, it stays False.
        If createdNew = True Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

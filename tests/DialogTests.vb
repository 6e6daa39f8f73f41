''' <summary>The dialogs, driven through their own controls while they show (under Xvfb).</summary>
Public Class DialogTests
    ''' <summary>
    ''' Looks up a control by its member name through GetPrivate, which tries a field first and then
    ''' a property, since WithEvents controls are kept as properties; CType throws if the member
    ''' holds another type.
    ''' </summary>
    Private Shared Function Control(Of T)(f As Form, name As String) As T
        Return CType(GetPrivate(f, name), T)
    End Function

    <Fact>
    Public Sub SettingsSavesTheFilesAndTheProgramReadsThemAgain()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        Dim f = StartMain()
        Try
            ' The data-check timer is switched off first so that no tick queries the database
            ' while the modal dialog is running.
            Dim timer = Control(Of Timer)(f, "tmrdatacheck")
            timer.Enabled = False
            ' The handler has to be queued before the menu click, because the click shows the
            ' dialog modally and only returns once btnSave closes it; WhenShown's timer fires
            ' inside that modal loop.
            WhenShown("frmSettings", Sub(s)
                                         Control(Of ComboBox)(s, "cboRoutineNumber").SelectedIndex = 1
                                         Control(Of CheckBox)(s, "chkRoutine1SSeries").Checked = True
                                         Control(Of TextBox)(s, "txtdatabasename").Text = "asterisk"
                                         Control(Of Button)(s, "btnSave").PerformClick()
                                     End Sub)
            CallPrivate(f, "SettingsToolStripMenuItem_Click", f, EventArgs.Empty)
            ' Index 1 of the routine list comes back as routine number 1, and the database name
            ' typed in the dialog is what the connection now holds.
            Assert.Equal(1, f.TheConnection.routinenumber)
            Assert.Equal("asterisk", f.TheConnection.dbName)
            ' The password field was never touched in the dialog, so its file keeps the value
            ' WriteSettings gave it, and the checked box creates the s-series marker file.
            Assert.Equal("p", File.ReadAllText("w_db_password.tis"))
            Assert.True(File.Exists("s-series.tis"))
            Assert.Equal("NO", File.ReadAllText("w_db_WinAu.tis"))
            Assert.Equal("60000", File.ReadAllText("w_db_qs.tis"))
            ' Saving leaves the data-check timer disabled, as the test set it.
            Assert.False(timer.Enabled)
        Finally
            ' Dropping the default dialog gives the next test a new instance instead of this one
            ' with its changed fields.
            DropDefault("frmSettings")
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsValidationSavesNothingAndClearEmptiesTheFields()
        CleanFolder()
        Dim s = DefaultForm("frmSettings")
        Try
            ' Shown without a modal loop, so the test can press buttons and read colours directly
            ' between steps.
            s.Show()
            Dim routine = Control(Of ComboBox)(s, "cboRoutineNumber"), user = Control(Of TextBox)(s, "txtusername"), ip = Control(Of TextBox)(s, "txtDatabaseIp")
            ip.Text = "127.0.0.1"
            For Each name In {"txtportnumber", "txtdatabasename", "txttablename", "txtpassword"}
                Control(Of TextBox)(s, name).Text = "x"
            Next
            user.Text = "u"
            ' Every text field is filled but no routine is chosen, so the routine list is the
            ' field marked red.
            Control(Of Button)(s, "btnSave").PerformClick()
            Assert.Equal(Color.Red, routine.BackColor)
            routine.SelectedIndex = 2
            user.Text = ""
            ' Once a routine is chosen, the emptied user name is the field marked red.
            Control(Of Button)(s, "btnSave").PerformClick()
            Assert.Equal(Color.Red, user.BackColor)
            ' With Windows authentication no user name or password is needed.
            routine.SelectedIndex = 4
            Control(Of CheckBox)(s, "chkUseWindowsAuth").Checked = True
            Control(Of TextBox)(s, "txtpassword").Text = ""
            ' The user name is still empty from the earlier step and the password is cleared; with
            ' Windows authentication checked, the check is expected to return False.
            Assert.False(CBool(CallPrivate(s, "validateTheUsersData")))
            Control(Of CheckBox)(s, "chkUseWindowsAuth").Checked = False
            Control(Of TextBox)(s, "txtpassword").Text = "x"
            user.Text = "u"
            ip.Text = "pbxhost"
            ' A host name instead of a numeric address raises a message box, and answering No
            ' leaves the address field marked red.
            WhenShown("MessageBoxForm", Sub(m) m.DialogResult = DialogResult.No)
            Control(Of Button)(s, "btnSave").PerformClick()
            Assert.Equal(Color.Red, ip.BackColor)
            ' None of the failed saves wrote a settings file, because CleanFolder emptied the
            ' folder and this test wrote none itself.
            Assert.Empty(Directory.GetFiles(Dir, "w_db_*.tis"))
            Control(Of Button)(s, "btnClear").PerformClick()
            ' Joining the three texts gives an empty string only when all three fields are empty.
            Assert.Equal("", ip.Text & user.Text & Control(Of TextBox)(s, "txtGmt").Text)
        Finally
            DropDefault("frmSettings")
        End Try
    End Sub

    ''' <summary>
    ''' Queues the answer for the password dialog, then opens it through the menu handler, which
    ''' blocks until OK closes it.
    ''' </summary>
    Private Shared Sub EnterPassword(f As CalteRen.frmMain, password As String)
        WhenShown("frmPassword", Sub(p)
                                     Control(Of TextBox)(p, "txtPassword").Text = password
                                     Control(Of Button)(p, "btnOK").PerformClick()
                                 End Sub)
        CallPrivate(f, "PasswordToolStripMenuItem_Click", f, EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub PasswordEnablesSettingsShowsSuperOrBackDates()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        Dim f = StartMain()
        Try
            Dim settings = Control(Of ToolStripMenuItem)(f, "SettingsToolStripMenuItem"), super = Control(Of ToolStripMenuItem)(f, "SuperToolStripMenuItem")
            ' A wrong password leaves Settings disabled and puts the password time about ten
            ' minutes back; the range of −10.1 to −9.9 minutes allows six seconds either way.
            EnterPassword(f, "guess")
            Assert.False(settings.Enabled)
            Assert.InRange(f.TheConnection.TIS_Password, Now.AddMinutes(-10.1), Now.AddMinutes(-9.9))
            ' The second password enables Settings but keeps the Super item hidden, and the third
            ' password reveals that item.
            EnterPassword(f, "tis")
            Assert.True(settings.Enabled)
            Assert.False(super.Available)
            EnterPassword(f, "!Support")
            Assert.True(super.Available)
            ' Moving the password time six minutes back makes the next valid heartbeat tick
            ' disable Settings again; the day code is the weekday number plus 89, for example 92
            ' on a Wednesday.
            f.TheConnection.TIS_Password = Now.AddMinutes(-6)
            Heartbeat(f, CInt(Now.DayOfWeek) + 89, Dir)
            Assert.False(settings.Enabled)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub SuperLeavesExistingFilesAloneAndSwitchesMarkers()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        ' Both marker files exist before the start, so the dialog should open with their boxes
        ' checked, while the absent BICOM marker leaves its box clear.
        File.WriteAllText("UseAllFields.txt", "3,7")
        File.WriteAllText("w_db_WinAu.tis", "YES")
        Dim f = StartMain()
        Dim opened As Boolean() = Nothing
        Try
            WhenShown("frmSuper", Sub(s)
                                      opened = {Control(Of CheckBox)(s, "chkWinAu").Checked, Control(Of CheckBox)(s, "chkUseAllFields").Checked, Control(Of CheckBox)(s, "chkBICOM").Checked}
                                      Control(Of CheckBox)(s, "chkBICOM").Checked = True
                                      Control(Of CheckBox)(s, "chkWinAu").Checked = False
                                      Control(Of Button)(s, "btnClose").PerformClick()
                                  End Sub)
            CallPrivate(f, "SuperToolStripMenuItem_Click", f, EventArgs.Empty)
            Assert.Equal({True, True, False}, opened)
            ' Closing keeps the existing field list unchanged, creates the BICOM marker for the
            ' newly checked box and deletes the Windows authentication file for the box that was
            ' cleared.
            Assert.Equal("3,7", File.ReadAllText("UseAllFields.txt"))
            Assert.True(File.Exists("BICOM.txt"))
            Assert.False(File.Exists("w_db_WinAu.tis"))
            ' The Super item is hidden again once the dialog has closed.
            Assert.False(Control(Of ToolStripMenuItem)(f, "SuperToolStripMenuItem").Available)
        Finally
            DropDefault("frmSuper")
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsTheYearAndTheBuffer()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        Dim f = StartMain()
        Dim shown As String() = Nothing
        Try
            ' The About dialog should count and list these two buffer entries, which it reads from
            ' the default main form.
            For Each id In {"1", "2"}
                f.Checklist_Working.Add(New CalteRen.frmMain.DuplicateChecking With {.uniqueid = id, .CompleteRec = "rec" & id, .DateAdded = Now})
            Next
            WhenShown("frmAbout", Sub(a)
                                      shown = {Control(Of Label)(a, "lblCopyrights").Text, Control(Of Label)(a, "lblBuffer").Text, CStr(Control(Of ListBox)(a, "lstBuffer").Items.Count)}
                                      Control(Of Button)(a, "Button1").PerformClick()
                                  End Sub)
            CallPrivate(f, "AboutToolStripMenuItem_Click", f, EventArgs.Empty)
            ' The label must end with the current year, so the expected text is built from
            ' Now.Year.
            Assert.EndsWith("Copyright 2013 - " & Now.Year, shown(0))
            Assert.Equal("There are 2 calls currently in buffer:", shown(1))
            Assert.Equal("2", shown(2))
            ' The heartbeat timer is running after the dialog closes.
            Assert.True(Control(Of Timer)(f, "tmrHB").Enabled)
        Finally
            DropDefault("frmAbout")
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub SlowStatusHoldsEachMessageAndExitCloses()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        Dim f = StartMain()
        Try
            Control(Of ToolStripMenuItem)(f, "mnuslowstatus").PerformClick()
            Dim watch = Stopwatch.StartNew()
            ' With slow status on, UpdateScreenText holds each message, so this single call must
            ' take between 2.4 and 5 seconds.
            CallPrivate(f, "UpdateScreenText", "held", False)
            Assert.InRange(watch.ElapsedMilliseconds, 2400L, 5000L)
            ' Exit disposes the main form; StopMain still runs on it afterwards to close the
            ' semaphore and drop the default form.
            Control(Of ToolStripMenuItem)(f, "ExitToolStripMenuItem").PerformClick()
            Assert.True(f.IsDisposed)
        Finally
            StopMain(f)
        End Try
    End Sub

    <Fact>
    Public Sub ExitDuringASlowStatusTickEndsTheProgram()
        CleanFolder()
        WriteSettings(3, "3306", "pbx", "cdr", "u", "p")
        ' A heartbeat file with the right day code and folder lets the first data-check tick reach
        ' its status text instead of pausing.
        File.WriteAllText("man_dbtofile.tis", "DRANOLIA,HB," & (CInt(Now.DayOfWeek) + 89) & "," & Dir & "\")
        ' The program runs on its own STA thread because My.Application.Run blocks in a message
        ' loop until the main form closes; IsBackground stops a hung loop from keeping the test
        ' host alive.
        Dim program As New Threading.Thread(
            Sub()
                Dim f = CType(DefaultForm("frmMain"), CalteRen.frmMain)
                Dim status = Control(Of Label)(f, "lblStatus"), chosen = False
                Control(Of ToolStripMenuItem)(f, "mnuslowstatus").Checked = True
                ' Exit is chosen from inside the first tick, where UpdateScreenText's DoEvents handles it.
                AddHandler status.TextChanged, Sub()
                                                   ' The chosen flag limits the action to the first
                                                   ' matching status text, and BeginInvoke posts the
                                                   ' click instead of running it inside the TextChanged
                                                   ' event.
                                                   If chosen OrElse Not status.Text.EndsWith("Checking for Data") Then Return
                                                   chosen = True
                                                   f.BeginInvoke(New MethodInvoker(Sub() Control(Of ToolStripMenuItem)(f, "ExitToolStripMenuItem").PerformClick()))
                                               End Sub
                ' The start: My.Application.Run makes frmMain the main form and runs the message loop.
                Dim app = GetType(CalteRen.frmMain).Assembly.GetType("CalteRen.My.MyProject").GetProperty("Application", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
                app.Run(New String() {})
                StopMain(f)
            End Sub) With {.IsBackground = True}
        program.SetApartmentState(Threading.ApartmentState.STA)
        program.Start()
        ' Join returning True within 30 seconds shows that Exit ended the message loop and Run
        ' returned.
        Assert.True(program.Join(30000))
    End Sub
End Class

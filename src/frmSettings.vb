''' <summary>
''' Lets the user view and edit database connection settings, each kept as a one-value text file
''' resolved against the current directory. On load, every control is filled from its file, with a
''' default used when the file is missing or unreadable. On save, validateTheUsersData paints bad
''' fields red, and the files are rewritten only when it reports no error, after which the form
''' closes. The Enter handlers clear the red as the user returns to a field, and the routine and
''' Windows-auth handlers show, hide, enable or disable the dependent controls. Load and save must
''' agree on file names and on value formats such as the routine number text, the millisecond speed
''' text and YES/NO.
''' </summary>
Public Class frmSettings

    ''' <summary>
    ''' Each setting is guarded by FileExists and a Try, so a missing or unreadable file falls back
    ''' to a default instead of stopping the load. Setting SelectedIndex and Checked here raises the
    ''' change handlers, so the visible and enabled state of the dependent controls follows the
    ''' loaded values.
    ''' </summary>
    Private Sub frmSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim str As String = ""
        If My.Computer.FileSystem.FileExists("w_db_routine.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_routine.tis")
                str = str.TrimStart.TrimEnd
                ' The trimmed text must match exactly, and the combo index equals the routine
                ' number, so the item order in cboRoutineNumber must match. "7" selects index 7,
                ' but "07" or "0" falls to Case Else and selects index 0, which validation rejects
                ' until the user picks a routine.
                Select Case str
                    Case "1"
                        ' Selecting index 1 raises SelectedIndexChanged, which shows the checkbox.
                        ' The lines below then set its visibility again from whether s-series.tis
                        ' exists, and the file's presence alone, not its content, stands for the
                        ' option being on.
                        cboRoutineNumber.SelectedIndex = 1
                        If My.Computer.FileSystem.FileExists("s-series.tis") = True Then
                            chkRoutine1SSeries.Checked = True
                            chkRoutine1SSeries.Visible = True
                        Else
                            chkRoutine1SSeries.Checked = False
                            chkRoutine1SSeries.Visible = False
                        End If
                    Case "2"
                        cboRoutineNumber.SelectedIndex = 2
                    Case "3"
                        cboRoutineNumber.SelectedIndex = 3
                    Case "4"
                        cboRoutineNumber.SelectedIndex = 4
                    Case "5"
                        cboRoutineNumber.SelectedIndex = 5
                    Case "6"
                        cboRoutineNumber.SelectedIndex = 6
                    Case "7"
                        cboRoutineNumber.SelectedIndex = 7
                    Case "8"
                        cboRoutineNumber.SelectedIndex = 8
                    Case "9"
                        cboRoutineNumber.SelectedIndex = 9
                    Case "10"
                        cboRoutineNumber.SelectedIndex = 10
                    Case "11"
                        cboRoutineNumber.SelectedIndex = 11
                    Case "12"
                        cboRoutineNumber.SelectedIndex = 12
                    Case "13"
                        cboRoutineNumber.SelectedIndex = 13
                    Case Else
                        cboRoutineNumber.SelectedIndex = 0
                End Select
            Catch ex As Exception
                ' A read failure is treated the same as an unknown routine: the placeholder index
                ' 0.
                cboRoutineNumber.SelectedIndex = 0
            End Try
        Else
            cboRoutineNumber.SelectedIndex = 0
        End If
        If My.Computer.FileSystem.FileExists("w_db_username.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_username.tis")
                txtusername.Text = str.TrimStart.TrimEnd
            Catch ex As Exception
                txtusername.Text = ""
            End Try
        Else
            txtusername.Text = ""
        End If
        If My.Computer.FileSystem.FileExists("w_db_password.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_password.tis")
                txtpassword.Text = str.TrimStart.TrimEnd
            Catch ex As Exception
                txtpassword.Text = ""
            End Try
        Else
            txtpassword.Text = ""
        End If

        If My.Computer.FileSystem.FileExists("w_db_dbname.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_dbname.tis")
                txtdatabasename.Text = str.TrimStart.TrimEnd
            Catch ex As Exception
                txtdatabasename.Text = ""
            End Try
        Else
            txtdatabasename.Text = ""
        End If
        If My.Computer.FileSystem.FileExists("w_db_ipaddress.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_ipaddress.tis")
                txtDatabaseIp.Text = str.TrimStart.TrimEnd
            Catch ex As Exception
                txtDatabaseIp.Text = ""
            End Try
        Else
            txtDatabaseIp.Text = ""
        End If
        If My.Computer.FileSystem.FileExists("w_db_TableName.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_TableName.tis")
                txttablename.Text = str.TrimStart.TrimEnd
            Catch ex As Exception
                txttablename.Text = ""
            End Try
        Else
            txttablename.Text = ""
        End If
        If My.Computer.FileSystem.FileExists("w_db_gmtcorrect.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_gmtcorrect.tis")
                ' The offset is kept as plain text; neither this load nor validation checks that
                ' it is a number.
                txtGmt.Text = str.TrimStart.TrimEnd
            Catch ex As Exception
                txtGmt.Text = "0"
            End Try
        Else
            txtGmt.Text = "0"
        End If
        If My.Computer.FileSystem.FileExists("w_db_Port.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_Port.tis")
                ' Unlike the other fields, the port text is not trimmed here, so a trailing
                ' newline in the file reaches the box; save trims it before writing.
                txtportnumber.Text = str
            Catch ex As Exception
                txtportnumber.Text = ""
            End Try
        Else
            txtportnumber.Text = ""
        End If
        ' Without this file the text box keeps its designer value. A file holding only whitespace
        ' gives the built-in default name, and a read failure leaves the box unchanged.
        If My.Computer.FileSystem.FileExists("DisplayName.txt") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("DisplayName.txt")
                str = str.TrimStart.TrimEnd
                If str <> "" Then
                    txtDisplayName.Text = str
                Else
                    txtDisplayName.Text = "CalteRen"
                End If
            Catch ex As Exception
            End Try
        End If
        If My.Computer.FileSystem.FileExists("w_db_WinAu.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_WinAu.tis")
                str = str.TrimStart.TrimEnd
                ' ToUpper makes "yes" and "Yes" count too; save writes only "YES" or "NO". Setting
                ' Checked raises CheckedChanged, which enables or disables the user name and
                ' password boxes.
                If str.ToUpper = "YES" Then
                    chkUseWindowsAuth.Checked = True
                Else
                    chkUseWindowsAuth.Checked = False
                End If
            Catch ex As Exception
                chkUseWindowsAuth.Checked = False
            End Try
        Else
            chkUseWindowsAuth.Checked = False
        End If
        ' Clearing first stops repeated loads from adding duplicates. The add order fixes indexes
        ' 0 to 4, which the Select below and the speed warning handler both rely on.
        cboQuerySpeed.Items.Clear()
        cboQuerySpeed.Items.Add(New ItemWithValue("Super Fast (5 Sec)", "5000"))
        cboQuerySpeed.Items.Add(New ItemWithValue("Fast (30 Sec)", "30000"))
        cboQuerySpeed.Items.Add(New ItemWithValue("Normal (1 min)", "60000"))
        cboQuerySpeed.Items.Add(New ItemWithValue("Slower (5 min)", "300000"))
        cboQuerySpeed.Items.Add(New ItemWithValue("Super Slow (10 min)", "600000"))
        If My.Computer.FileSystem.FileExists("w_db_qs.tis") = True Then
            Try
                str = My.Computer.FileSystem.ReadAllText("w_db_qs.tis")
                ' The text is compared untrimmed, so only the exact values save writes will match.
                ' A file holding "60000" followed by a newline falls to Case Else and gets index
                ' 2, Normal.
                Select Case str
                    Case "5000"
                        cboQuerySpeed.SelectedIndex = 0
                    Case "30000"
                        cboQuerySpeed.SelectedIndex = 1
                    Case "60000"
                        cboQuerySpeed.SelectedIndex = 2
                    Case "300000"
                        cboQuerySpeed.SelectedIndex = 3
                    Case "600000"
                        cboQuerySpeed.SelectedIndex = 4
                    Case Else
                        cboQuerySpeed.SelectedIndex = 2
                End Select
            Catch ex As Exception
                cboQuerySpeed.SelectedIndex = 2
            End Try
        Else
            cboQuerySpeed.SelectedIndex = 2
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one check fails, so the caller writes only on False. Every check
    ''' runs even after a failure, so all bad fields turn red in one pass. Nothing here resets a
    ''' colour; the Enter handlers do that.
    ''' </summary>
    Private Function validateTheUsersData() As Boolean
        Dim foundError As Boolean
        ' Index 0 is the placeholder that load selects for a missing or unknown routine, so it
        ' counts as no choice.
        If cboRoutineNumber.SelectedIndex <= 0 Then
            foundError = True
            cboRoutineNumber.BackColor = Color.Red
        End If
        If txtDatabaseIp.Text.TrimStart.TrimEnd = "" Then
            foundError = True
            txtDatabaseIp.BackColor = Color.Red
        End If
        If txtDatabaseIp.Text.Length < 7 Then
            foundError = True
            txtDatabaseIp.BackColor = Color.Red
        End If
        Dim count As Integer
        For i = 0 To txtDatabaseIp.Text.Length - 1
            If txtDatabaseIp.Text(i) = "." Then
                count = count + 1
            End If
        Next
        If count <> 3 Then
            If MessageBox.Show("The database IP address (" & txtDatabaseIp.Text.TrimStart.TrimEnd & ") you have entered is not a valid IP Address. " & vbCrLf & "Do you want to continue?", "Dranolia DB To File - Continue??", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                foundError = True
                txtDatabaseIp.BackColor = Color.Red
            End If
        End If
        If txtdatabasename.Text.TrimStart.TrimEnd = "" Then
            foundError = True
            txtdatabasename.BackColor = Color.Red
        End If
        ' With Windows authentication the user name and password boxes are disabled and not needed.
        If txtpassword.Text.TrimStart.TrimEnd = "" And Not chkUseWindowsAuth.Checked Then
            foundError = True
            txtpassword.BackColor = Color.Red
        End If
        ' The port is only required to be non-empty; it is not checked for being a number.
        If txtportnumber.Text.TrimStart.TrimEnd = "" Then
            foundError = True
            txtportnumber.BackColor = Color.Red
        End If
        If txttablename.Text.TrimStart.TrimEnd = "" Then
            foundError = True
            txttablename.BackColor = Color.Red
        End If
        If txtusername.Text.TrimStart.TrimEnd = "" And Not chkUseWindowsAuth.Checked Then
            foundError = True
            txtusername.BackColor = Color.Red
        End If

        Return foundError
    End Function

    ''' <summary>
    ''' Files are overwritten, not appended, in ASCII, so any non-ASCII character becomes a
    ''' substitute byte. On a validation error nothing is written and the form stays open with the
    ''' red fields showing.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim foundError As Boolean = False
        foundError = validateTheUsersData()
        If foundError = False Then 'Lets write all the information 
            Try
                ' Each index is written as the same number text that load's Select expects, which
                ' keeps the round trip stable.
                Select Case cboRoutineNumber.SelectedIndex
                    Case 1
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "1", False, System.Text.Encoding.ASCII)
                        ' The s-series file's presence is the flag, and its text is only a note. A
                        ' failed delete shows a message, but the rest of the save still goes on.
                        If chkRoutine1SSeries.Checked = True Then
                            My.Computer.FileSystem.WriteAllText("s-series.tis", "This file is used for setting field names when getting data", False)
                        Else
                            Try
                                If My.Computer.FileSystem.FileExists("s-series.tis") = True Then
                                    My.Computer.FileSystem.DeleteFile("s-series.tis")
                                End If
                            Catch ex As Exception
                                MessageBox.Show("Cannot delete the file s-series.tis")
                            End Try
                        End If
                    Case 2
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "2", False, System.Text.Encoding.ASCII)
                    Case 3
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "3", False, System.Text.Encoding.ASCII)
                    Case 4
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "4", False, System.Text.Encoding.ASCII)
                    Case 5
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "5", False, System.Text.Encoding.ASCII)
                    Case 6
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "6", False, System.Text.Encoding.ASCII)
                    Case 7
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "7", False, System.Text.Encoding.ASCII)
                    Case 8
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "8", False, System.Text.Encoding.ASCII)
                    Case 9
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "9", False, System.Text.Encoding.ASCII)
                    Case 10
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "10", False, System.Text.Encoding.ASCII)
                    Case 11
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "11", False, System.Text.Encoding.ASCII)
                    Case 12
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "12", False, System.Text.Encoding.ASCII)
                    Case 13
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "13", False, System.Text.Encoding.ASCII)
                    Case Else
                        My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "0", False, System.Text.Encoding.ASCII)
                End Select
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText("w_db_routine.tis", "0", False, System.Text.Encoding.ASCII)
            End Try

            ' Values are trimmed before they are written. With Windows authentication the user
            ' name and password are still written, possibly empty.
            My.Computer.FileSystem.WriteAllText("w_db_username.tis", txtusername.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            My.Computer.FileSystem.WriteAllText("w_db_password.tis", txtpassword.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            My.Computer.FileSystem.WriteAllText("w_db_dbname.tis", txtdatabasename.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            My.Computer.FileSystem.WriteAllText("w_db_ipaddress.tis", txtDatabaseIp.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            My.Computer.FileSystem.WriteAllText("w_db_TableName.tis", txttablename.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            My.Computer.FileSystem.WriteAllText("w_db_Port.tis", txtportnumber.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            ' The selected item's value is read late-bound and gives millisecond text such as
            ' "60000", matching load's Select cases.
            My.Computer.FileSystem.WriteAllText("w_db_qs.tis", cboQuerySpeed.SelectedItem.value.ToString.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            My.Computer.FileSystem.WriteAllText("w_db_gmtcorrect.tis", txtGmt.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            ' An empty box writes nothing, so the previous file stays and is reloaded next time.
            ' Only an exact "" is skipped: a box of spaces passes, is trimmed to empty and
            ' written, and load then shows the default name.
            If txtDisplayName.Text = "" Then
            Else
                My.Computer.FileSystem.WriteAllText("DisplayName.txt", txtDisplayName.Text.TrimStart.TrimEnd, False, System.Text.Encoding.ASCII)
            End If
            ' "YES" and "NO" are the values that load compares against.
            If chkUseWindowsAuth.Checked = True Then
                My.Computer.FileSystem.WriteAllText("w_db_WinAu.tis", "YES", False, System.Text.Encoding.ASCII)
            Else
                My.Computer.FileSystem.WriteAllText("w_db_WinAu.tis", "NO", False, System.Text.Encoding.ASCII)
            End If
            ' The form closes only after every file has been written.
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Only text boxes are cleared; the combos and checkboxes keep their state. The offset becomes
    ''' empty rather than load's default "0", and validation does not require it.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        txtDatabaseIp.Text = ""
        txtportnumber.Text = ""
        txtdatabasename.Text = ""
        txttablename.Text = ""
        txtusername.Text = ""
        txtpassword.Text = ""
        txtGmt.Text = ""
        txtDisplayName.Text = ""
    End Sub

    ''' <summary>
    ''' Each field that validation can paint red has an Enter handler like this one, so the red
    ''' clears as soon as the user goes back to fix it.
    ''' </summary>
    Private Sub txtDatabaseIp_Enter(sender As Object, e As EventArgs) Handles txtDatabaseIp.Enter
        txtDatabaseIp.BackColor = Color.White
    End Sub

    Private Sub txtportnumber_Enter(sender As Object, e As EventArgs) Handles txtportnumber.Enter
        txtportnumber.BackColor = Color.White
    End Sub


    Private Sub txtdatabasename_Enter(sender As Object, e As EventArgs) Handles txtdatabasename.Enter
        txtdatabasename.BackColor = Color.White
    End Sub

    Private Sub txttablename_Enter(sender As Object, e As EventArgs) Handles txttablename.Enter
        txttablename.BackColor = Color.White
    End Sub

    Private Sub txtusername_Enter(sender As Object, e As EventArgs) Handles txtusername.Enter
        txtusername.BackColor = Color.White
    End Sub

    Private Sub txtpassword_Enter(sender As Object, e As EventArgs) Handles txtpassword.Enter
        txtpassword.BackColor = Color.White
    End Sub

    Private Sub cboRoutineNumber_Enter(sender As Object, e As EventArgs) Handles cboRoutineNumber.Enter
        cboRoutineNumber.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' SelectionChangeCommitted fires only on a user's choice, not on the SelectedIndex assignment
    ''' in load, so a saved fast setting opens without a warning. Indexes 0 and 1 are the 5 second
    ''' and 30 second items.
    ''' </summary>
    Private Sub cboQuerySpeed_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cboQuerySpeed.SelectionChangeCommitted
        Select Case cboQuerySpeed.SelectedIndex
            Case 0
                MessageBox.Show("Please note that by using this setting you could place extra strain on your PBXs database." & vbCrLf & "It is recommended that you use the normal speed of 1 minute", "Please note!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Case 1
                MessageBox.Show("Please note that by using this setting you could place extra strain on your PBXs database." & vbCrLf & "It is recommended that you use the normal speed of 1 minute", "Please note!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Select
    End Sub

    ''' <summary>
    ''' The Windows authentication option is shown only for routine 4, and the s-series option only
    ''' for routine 1. This also runs when load sets the index.
    ''' </summary>
    Private Sub cboRoutineNumber_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboRoutineNumber.SelectedIndexChanged
        If cboRoutineNumber.SelectedIndex = 4 Then
            chkUseWindowsAuth.Visible = True
        Else
            chkUseWindowsAuth.Visible = False
        End If
        If cboRoutineNumber.SelectedIndex = 1 Then
            chkRoutine1SSeries.Visible = True
        Else
            chkRoutine1SSeries.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The disabled boxes pair with validation, which skips the user name and password checks while
    ''' this box is checked.
    ''' </summary>
    Private Sub chkUseWindowsAuth_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseWindowsAuth.CheckedChanged
        If chkUseWindowsAuth.Checked = True Then
            txtusername.Enabled = False
            txtpassword.Enabled = False
        Else
            txtusername.Enabled = True
            txtpassword.Enabled = True
        End If
    End Sub
End Class

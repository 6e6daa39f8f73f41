''' <summary>
''' Edits settings kept as marker files in the current working directory: each checkbox creates its
''' file when ticked and deletes it when unticked, and load ticks the boxes whose files exist. The
''' date-time and query-speed boxes also prompt for a value and write it into their file, but only
''' once their counter fields reach 1. The ticks made during load therefore restore the state
''' without prompting. Load then raises both counters to at least 1 so that later user ticks do
''' prompt.
''' </summary>
Public Class frmSuper
    ''' <summary>
    ''' Restores each checkbox from whether its marker file exists in the current working directory.
    ''' Setting Checked here raises the CheckedChanged handlers, which leave an existing file as it is.
    ''' </summary>
    Private Sub frmSuper_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If IO.File.Exists("w_db_DTFormat.tis") Then
            chkDTFormat.Checked = True
        End If
        If IO.File.Exists("w_db_WinAu.tis") Then
            chkWinAu.Checked = True
        End If
        If IO.File.Exists("UseAllFields.txt") Then
            chkUseAllFields.Checked = True
        End If
        If IO.File.Exists("BICOM.txt") Then
            chkBICOM.Checked = True
        End If
        If IO.File.Exists("w_DontLookForNewTable.tis") Then
            chkDontLookForNewTable.Checked = True
        End If
        If IO.File.Exists("w_db_qs.tis") Then
            chkQuerySpeed.Checked = True
        End If
        If IO.File.Exists("mustusedebug.tis") Then
            chkMustUseDebug.Checked = True
        End If
        ' If the file was absent, the box stayed unticked, no event ran and the counter is still
        ' 0; raising it to 1 here makes the user's first tick prompt.
        If iniLoadDTFormat < 1 Then
            iniLoadDTFormat = 1
        End If
        If iniLoadQuerySpeed < 1 Then
            iniLoadQuerySpeed = 1
        End If
    End Sub
    ''' <summary>
    ''' Counts CheckedChanged calls for chkDTFormat; while it is 0 the load-time restore is running,
    ''' so no prompt is shown and an existing file keeps its text.
    ''' </summary>
    Dim iniLoadDTFormat As Integer = 0
    ''' <summary>
    ''' Same role as iniLoadDTFormat, for chkQuerySpeed and w_db_qs.tis.
    ''' </summary>
    Dim iniLoadQuerySpeed As Integer = 0
    Private Sub chkDTFormat_CheckedChanged(sender As Object, e As EventArgs) Handles chkDTFormat.CheckedChanged
        If chkDTFormat.Checked = True And iniLoadDTFormat >= 1 Then
            Dim format = ""
            ' InputBox returns an empty string when the user cancels or enters nothing, so both
            ' cases fall back to the default pattern below.
            format = InputBox("Please enter the format that you require", "Date Time Format", "")
            If format = "" Then
                format = "yyyy-MM-dd HH:mm:ss"
            End If
            ' The file is created or emptied and then overwritten with the entered text, so each
            ' tick replaces any earlier format; the text is stored as typed, without checking it.
            IO.File.Create("w_db_DTFormat.tis").Close()
            IO.File.WriteAllText("w_db_DTFormat.tis", format)
        End If
        If chkDTFormat.Checked = False Then
            If IO.File.Exists("w_db_DTFormat.tis") Then
                IO.File.Delete("w_db_DTFormat.tis")
            End If
        End If
        ' Rises on every call, ticked or not; only whether it has reached 1 matters.
        iniLoadDTFormat += 1
    End Sub

    Private Sub chkWinAu_CheckedChanged(sender As Object, e As EventArgs) Handles chkWinAu.CheckedChanged
        ' Ticking only creates a missing file, so an existing one and its content are left as they
        ' are; unticking deletes the file if present.
        If chkWinAu.Checked And Not IO.File.Exists("w_db_WinAu.tis") Then
            IO.File.Create("w_db_WinAu.tis").Close()
        End If
        If chkWinAu.Checked = False Then
            If IO.File.Exists("w_db_WinAu.tis") Then
                IO.File.Delete("w_db_WinAu.tis")
            End If
        End If
    End Sub

    Private Sub chkUseAllFields_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseAllFields.CheckedChanged
        If chkUseAllFields.Checked And Not IO.File.Exists("UseAllFields.txt") Then
            IO.File.Create("UseAllFields.txt").Close()
        End If
        If chkUseAllFields.Checked = False Then
            If IO.File.Exists("UseAllFields.txt") Then
                IO.File.Delete("UseAllFields.txt")
            End If
        End If
    End Sub

    Private Sub chkBICOM_CheckedChanged(sender As Object, e As EventArgs) Handles chkBICOM.CheckedChanged
        If chkBICOM.Checked And Not IO.File.Exists("BICOM.txt") Then
            IO.File.Create("BICOM.txt").Close()
        End If
        If chkBICOM.Checked = False Then
            If IO.File.Exists("BICOM.txt") Then
                IO.File.Delete("BICOM.txt")
            End If
        End If
    End Sub

    Private Sub chkDontLookForNewTable_CheckedChanged(sender As Object, e As EventArgs) Handles chkDontLookForNewTable.CheckedChanged
        If chkDontLookForNewTable.Checked And Not IO.File.Exists("w_DontLookForNewTable.tis") Then
            IO.File.Create("w_DontLookForNewTable.tis").Close()
        End If
        If chkDontLookForNewTable.Checked = False Then
            If IO.File.Exists("w_DontLookForNewTable.tis") Then
                IO.File.Delete("w_DontLookForNewTable.tis")
            End If
        End If
    End Sub

    Private Sub chkQuerySpeed_CheckedChanged(sender As Object, e As EventArgs) Handles chkQuerySpeed.CheckedChanged
        If chkQuerySpeed.Checked = True And iniLoadQuerySpeed >= 1 Then
            Dim format = ""
            ' A cancelled or blank entry falls back to 60000 milliseconds.
            format = InputBox("Please enter the query speed", "Query Speed in milliseconds", "")
            If format = "" Then
                format = "60000"
            End If
            IO.File.Create("w_db_qs.tis").Close()
            Try
                ' CInt rejects non-numeric text such as "abc": the message is shown and the box is
                ' unticked, which removes the file. CInt also rounds, so 1500.6 is stored as 1501.
                IO.File.WriteAllText("w_db_qs.tis", CStr(CInt(format)))
            Catch ex As Exception
                MessageBox.Show("Please use a valid number")
                ' Unticking here re-enters this handler, which deletes the file and raises the
                ' counter; on return the check below finds no file, and the counter rises a second
                ' time.
                chkQuerySpeed.Checked = False
            End Try
        End If
        If chkQuerySpeed.Checked = False Then
            If IO.File.Exists("w_db_qs.tis") Then
                IO.File.Delete("w_db_qs.tis")
            End If
        End If
        iniLoadQuerySpeed += 1
    End Sub

    Private Sub chkMustUseDebug_CheckedChanged(sender As Object, e As EventArgs) Handles chkMustUseDebug.CheckedChanged
        ' Same create-if-missing, delete-on-untick pattern as chkWinAu, for MustUseDebug.tis.
        If chkMustUseDebug.Checked And Not IO.File.Exists("MustUseDebug.tis") Then
            IO.File.Create("MustUseDebug.tis").Close()
        End If
        If chkMustUseDebug.Checked = False Then
            If IO.File.Exists("MustUseDebug.tis") Then
                IO.File.Delete("MustUseDebug.tis")
            End If
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class

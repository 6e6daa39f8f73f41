Public Class frmSuper
    ''' <summary>
    ''' Restores each checkbox from whether its marker file exists in the current working directory.
    ''' Setting Checked here raises the CheckedChanged handlers, which leave an existing file as it is.
    ''' </summary>
    Private Sub frmSuper_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If IO.File.Exists("w_db_DTFormat.tis") Then
            chkBoxSuper1.Checked = True
        End If
        If IO.File.Exists("w_db_WinAu.tis") Then
            chkBoxSuper2.Checked = True
        End If
        If IO.File.Exists("UseAllFields.txt") Then
            chkBoxSuper3.Checked = True
        End If
        If IO.File.Exists("BICOM.txt") Then
            chkBoxSuper4.Checked = True
        End If
        If IO.File.Exists("w_DontLookForNewTable.tis") Then
            chkBoxSuper5.Checked = True
        End If
        If IO.File.Exists("w_db_qs.tis") Then
            chkBoxSuper6.Checked = True
        End If
        ' Checks a lowercase name; Windows file names ignore case, so this matches
        ' MustUseDebug.tis.
        If IO.File.Exists("mustusedebug.tis") Then
            chkBoxSuper7.Checked = True
        End If
        ' These run only after the checkboxes are restored, so the two prompting handlers see a
        ' zero counter during load and skip their input box. From here on, every user tick
        ' prompts.
        If iniLoad1 < 1 Then
            iniLoad1 = 1
        End If
        If iniLoad2 < 1 Then
            iniLoad2 = 1
        End If
    End Sub
    Dim iniLoad1 As Integer = 0
    Dim iniLoad2 As Integer = 0
    ''' <summary>
    ''' Once loaded, ticking writes the chosen format into the marker file and unticking removes it.
    ''' </summary>
    Private Sub chkBoxSuper1_CheckedChanged(sender As Object, e As EventArgs) Handles chkBoxSuper1.CheckedChanged
        If chkBoxSuper1.Checked = True And iniLoad1 >= 1 Then
            Dim format = ""
            format = InputBox("Please enter the format that you require", "Date Time Format", "")
            ' An empty answer, including Cancel, falls back to the default format.
            If format = "" Then
                format = "yyyy-MM-dd HH:mm:ss"
            End If
            ' Close releases the handle from Create before WriteAllText reopens the file.
            io.file.Create("w_db_DTFormat.tis").Close()
            io.file.WriteAllText("w_db_DTFormat.tis", format)
        End If
        If chkBoxSuper1.Checked = False Then
            If IO.File.Exists("w_db_DTFormat.tis") Then
                IO.File.Delete("w_db_DTFormat.tis")
            End If
        End If
        iniLoad1 += 1
    End Sub

    Private Sub chkBoxSuper2_CheckedChanged(sender As Object, e As EventArgs) Handles chkBoxSuper2.CheckedChanged
        If chkBoxSuper2.Checked And Not IO.File.Exists("w_db_WinAu.tis") Then
            IO.File.Create("w_db_WinAu.tis").Close()
        End If
        If chkBoxSuper2.Checked = False Then
            If IO.File.Exists("w_db_WinAu.tis") Then
                IO.File.Delete("w_db_WinAu.tis")
            End If
        End If
    End Sub

    Private Sub chkBoxSuper3_CheckedChanged(sender As Object, e As EventArgs) Handles chkBoxSuper3.CheckedChanged
        If chkBoxSuper3.Checked And Not IO.File.Exists("UseAllFields.txt") Then
            IO.File.Create("UseAllFields.txt").Close()
        End If
        If chkBoxSuper3.Checked = False Then
            If IO.File.Exists("UseAllFields.txt") Then
                IO.File.Delete("UseAllFields.txt")
            End If
        End If
    End Sub

    Private Sub chkBoxSuper4_CheckedChanged(sender As Object, e As EventArgs) Handles chkBoxSuper4.CheckedChanged
        If chkBoxSuper4.Checked And Not IO.File.Exists("BICOM.txt") Then
            IO.File.Create("BICOM.txt").Close()
        End If
        If chkBoxSuper4.Checked = False Then
            If IO.File.Exists("BICOM.txt") Then
                IO.File.Delete("BICOM.txt")
            End If
        End If
    End Sub

    Private Sub chkBoxSuper5_CheckedChanged(sender As Object, e As EventArgs) Handles chkBoxSuper5.CheckedChanged
        If chkBoxSuper5.Checked And Not IO.File.Exists("w_DontLookForNewTable.tis") Then
            IO.File.Create("w_DontLookForNewTable.tis").Close()
        End If
        If chkBoxSuper5.Checked = False Then
            If IO.File.Exists("w_DontLookForNewTable.tis") Then
                IO.File.Delete("w_DontLookForNewTable.tis")
            End If
        End If
    End Sub

    Private Sub chkBoxSuper6_CheckedChanged(sender As Object, e As EventArgs) Handles chkBoxSuper6.CheckedChanged
        If chkBoxSuper6.Checked = True And iniLoad2 >= 1 Then
            Dim format = ""
            format = InputBox("Please enter the query speed", "Query Speed in milliseconds", "")
            ' Empty or cancelled input means 60000 ms.
            If format = "" Then
                format = CStr(60000)
            End If
            IO.File.Create("w_db_qs.tis").Close()
            Try
                ' CInt rejects non-numeric text such as "abc": the message is shown and the box is
                ' unticked, which removes the file. CInt also rounds, so 1500.6 is stored as 1501.
                io.file.WriteAllText("w_db_qs.tis", CStr(CInt(format)))
            Catch ex As Exception
                MessageBox.Show("Please use a valid number")
                chkBoxSuper6.Checked = False
            End Try
        End If
        If chkBoxSuper6.Checked = False Then
            If IO.File.Exists("w_db_qs.tis") Then
                IO.File.Delete("w_db_qs.tis")
            End If
        End If
        iniLoad2 += 1
    End Sub

    Private Sub chkBoxSuper7_CheckedChanged(sender As Object, e As EventArgs) Handles chkBoxSuper7.CheckedChanged
        If chkBoxSuper7.Checked And Not IO.File.Exists("MustUseDebug.tis") Then
            IO.File.Create("MustUseDebug.tis").Close()
        End If
        If chkBoxSuper7.Checked = False Then
            If IO.File.Exists("MustUseDebug.tis") Then
                IO.File.Delete("MustUseDebug.tis")
            End If
        End If
    End Sub

    Private Sub btnSuper2_Click(sender As Object, e As EventArgs) Handles btnSuper2.Click
        Me.Close()
    End Sub
End Class

Public Class frmAbout
    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim thisyear As Integer = 0
        thisyear = Now.Year
        ' Clamps the year to at least 2014, so a clock set to 2013 still shows 2014.
        If thisyear < 2014 Then
            thisyear = 2014
        End If
        Dim tempText As String = lblCopyrights.Text
        ' Replaces the XXXXXX token in the designer text with that year.
        tempText = tempText.Replace("XXXXXX", thisyear.ToString)
        lblCopyrights.Text = tempText
        lblBuffer.Text = "There are " & frmMain.Checklist_Working.Count.ToString & " calls currently in buffer:"
        lstBuffer.Items.Clear()
        ' Adds one line per buffered call, as DateAdded|CompleteRec.
        For Each info As frmMain.DuplicateChecking In frmMain.Checklist_Working
            lstBuffer.Items.Add(CStr(info.DateAdded) & "|" & info.CompleteRec)
        Next
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class

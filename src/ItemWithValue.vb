''' <summary>
''' A list entry that shows its text and carries a value, as cboQuerySpeed in frmSettings uses it.
''' </summary>
Public Class ItemWithValue
    Public Property Text As String
    Public Property Value As String

    Public Sub New(ByVal text As String, ByVal value As String)
        Me.Text = text
        Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

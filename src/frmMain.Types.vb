' Declares two nested record types: a value-type structure of database connection settings with
' timing and counter fields, and a class of string and date properties for duplicate checking.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' As a Structure, it is copied on assignment and when read from a collection, so changed
    ''' fields must be written back to the holding variable or element.
    ''' </summary>
    Structure A_DB_Connection
        Dim routinenumber As Integer
        Dim IPAddress As String
        Dim Port As String
        Dim tablename As String
        Dim UserName As String
        Dim password As String
        Dim dbName As String
        Dim DateTimeFormat As String
        Dim LastCollectedValue As String
        Dim lastCollected As DateTime
        Dim CallCount As Decimal
        Dim CanProcess As String
        Dim TIS_Password As DateTime
        Dim Last_GoodHB As DateTime
        Dim queryspeed As Integer
        Dim nextquerydatetime As DateTime
        Dim GMTCorrect As Decimal
        Dim UseWinAuth As Boolean
    End Structure

    Public Class DuplicateChecking
        Public Property uniqueid As String
        Public Property DatetimeOfCall As DateTime
        Public Property CompleteRec As String
        Public Property DateAdded As DateTime

    End Class

End Class

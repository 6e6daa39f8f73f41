Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's own form the way its start does, in the test host's folder: settings are
''' read from the working directory and output goes to Application.StartupPath, so both are the same here.
''' </summary>
Public Module Harness
    Public ReadOnly Dir As String = Application.StartupPath

    ''' <summary>Empties the folder of the program's files and makes it the working directory.</summary>
    Public Sub CleanFolder()
        Environment.CurrentDirectory = Dir
        For Each f In Directory.GetFiles(Dir)
            Dim n = Path.GetFileName(f)
            If n.EndsWith(".tis") OrElse n.EndsWith(".wes") OrElse n.EndsWith(".tmp") OrElse n.EndsWith(".txt") Then File.Delete(f)
        Next
        If Directory.Exists(Path.Combine(Dir, "DND_EVENTS")) Then Directory.Delete(Path.Combine(Dir, "DND_EVENTS"), True)
    End Sub

    ''' <summary>Writes the settings files that the Settings dialog saves.</summary>
    Public Sub WriteSettings(routine As Integer, port As String, db As String, table As String, user As String, password As String)
        File.WriteAllText("w_db_routine.tis", routine.ToString)
        File.WriteAllText("w_db_ipaddress.tis", "127.0.0.1")
        File.WriteAllText("w_db_Port.tis", port)
        File.WriteAllText("w_db_dbname.tis", db)
        File.WriteAllText("w_db_TableName.tis", table)
        File.WriteAllText("w_db_username.tis", user)
        File.WriteAllText("w_db_password.tis", password)
        File.WriteAllText("w_db_gmtcorrect.tis", "0")
    End Sub

    Public Function CallPrivate(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(target, args)
    End Function

    ''' <summary>A field, or a control that WithEvents keeps as a property.</summary>
    Public Function GetPrivate(target As Object, name As String) As Object
        Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim fi = target.GetType().GetField(name, Flags)
        If fi IsNot Nothing Then Return fi.GetValue(target)
        Return target.GetType().GetProperty(name, Flags).GetValue(target)
    End Function

    ''' <summary>Creates frmMain and runs its Load handler, as the start does.</summary>
    Public Function StartMain() As CalteRen.frmMain
        Dim f As New CalteRen.frmMain()
        CallPrivate(f, "frmMain_Load", f, EventArgs.Empty)
        Return f
    End Function

    ''' <summary>Closes the form's one-copy semaphore, so the next test can start the program again.</summary>
    Public Sub StopMain(f As CalteRen.frmMain)
        Dim s = CType(GetPrivate(f, "TheFirstSemaphore"), Threading.Semaphore)
        If s IsNot Nothing Then s.Close()
        f.Dispose()
    End Sub
End Module

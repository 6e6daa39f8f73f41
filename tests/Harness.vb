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

    ''' <summary>The program's default forms (My.Forms): frmAbout and frmDebug read frmMain there.</summary>
    Public ReadOnly Property DefaultForms As Object
        Get
            Dim myProject = GetType(CalteRen.frmMain).Assembly.GetType("CalteRen.My.MyProject")
            Return myProject.GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        End Get
    End Property

    Public Function DefaultForm(name As String) As Form
        Return CType(DefaultForms.GetType().GetProperty(name).GetValue(DefaultForms), Form)
    End Function

    ''' <summary>Shows the default frmMain, whose Load handler starts the program, as the start does.</summary>
    Public Function StartMain() As CalteRen.frmMain
        Dim f = CType(DefaultForm("frmMain"), CalteRen.frmMain)
        f.Show()
        Return f
    End Function

    ''' <summary>Closes the one-copy semaphore and drops the default frmMain, so the next test can start again.</summary>
    Public Sub StopMain(f As CalteRen.frmMain)
        Dim s = CType(GetPrivate(f, "TheFirstSemaphore"), Threading.Semaphore)
        If s IsNot Nothing Then s.Close()
        DropDefault("frmMain")
    End Sub

    ''' <summary>Disposes a default form, so the next use makes a new one.</summary>
    Public Sub DropDefault(name As String)
        DefaultForms.GetType().GetProperty(name).SetValue(DefaultForms, Nothing)
    End Sub

    ''' <summary>Runs the data-check tick with its query due, and returns every line written so far.</summary>
    Public Function Poll(f As CalteRen.frmMain) As List(Of String)
        DueTick(f)
        Return Collected()
    End Function

    Public Sub DueTick(f As CalteRen.frmMain)
        Heartbeat(f, CInt(Now.DayOfWeek) + 89, Dir)
        f.TheConnection.nextquerydatetime = Now.AddSeconds(-1)
        CallPrivate(f, "tmrdatacheck_Tick", f, EventArgs.Empty)
    End Sub

    ''' <summary>Runs act while another program holds w_db_DatabaseCDR.tmp open, and returns every line written so far.</summary>
    Public Function WhileOutputLocked(act As Action) As List(Of String)
        Using locked As New FileStream(Path.Combine(Dir, "w_db_DatabaseCDR.tmp"), FileMode.Append, FileAccess.Write, FileShare.None)
            act()
        End Using
        Return Collected()
    End Function

    ''' <summary>Writes man_dbtofile.tis as the host does and runs the heartbeat tick; returns the status bar's heartbeat text.</summary>
    Public Function Heartbeat(f As CalteRen.frmMain, dayCode As Integer, folder As String) As String
        File.WriteAllText(Path.Combine(Dir, "man_dbtofile.tis"), "DRANOLIA,HB," & dayCode & "," & folder & "\")
        CallPrivate(f, "tmrHB_Tick", f, EventArgs.Empty)
        Return CType(GetPrivate(f, "tsDranoliaHB"), ToolStripStatusLabel).Text
    End Function

    ''' <summary>The lines handed on (w_db_DatabaseCDR.tis) and still waiting (.tmp).</summary>
    Public Function Collected() As List(Of String)
        Dim lines As New List(Of String)
        For Each ext In {".tis", ".tmp"}
            Dim p = Path.Combine(Dir, "w_db_DatabaseCDR" & ext)
            If File.Exists(p) Then lines.AddRange(File.ReadAllLines(p))
        Next
        Return lines
    End Function

    ''' <summary>Runs SQL as MariaDB's root through its command-line client.</summary>
    Public Sub MariaDb(sql As String)
        RunTool("mariadb", "", sql)
    End Sub

    ''' <summary>Runs SQL as PostgreSQL's superuser through psql.</summary>
    Public Sub Postgres(db As String, sql As String)
        RunTool("runuser", "-u postgres -- psql -v ON_ERROR_STOP=1 -q -d " & db, sql)
    End Sub

    Private Sub RunTool(tool As String, args As String, input As String)
        Dim psi As New ProcessStartInfo(tool, args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(tool & ": " & err)
        End Using
    End Sub

    ''' <summary>Adds a copy of a MariaDB table's row under a new id.</summary>
    Public Sub CopyRow(table As String, idColumn As String, fromId As Integer, toId As Integer)
        MariaDb("CREATE TEMPORARY TABLE " & table & "_copy SELECT * FROM " & table & " WHERE " & idColumn & " = " & fromId & "; UPDATE " & table & "_copy SET " & idColumn & " = " & toId & "; INSERT INTO " & table & " SELECT * FROM " & table & "_copy;")
    End Sub

    ''' <summary>Makes a MariaDB database anew with the given tables, for the user calteren (password secret).</summary>
    Public Sub NewMariaDb(db As String, tables As String)
        MariaDb("DROP DATABASE IF EXISTS `" & db & "`; CREATE DATABASE `" & db & "`; " &
                "CREATE USER IF NOT EXISTS 'calteren'@'%' IDENTIFIED BY 'secret'; GRANT ALL ON *.* TO 'calteren'@'%'; USE `" & db & "`; " & tables)
    End Sub

    ''' <summary>A date and time the given number of minutes before now.</summary>
    Public Function Ago(minutes As Double) As String
        Return Now.AddMinutes(-minutes).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>Runs act on the open form of the given type once it shows, from inside its modal loop.</summary>
    Public Sub WhenShown(typeName As String, act As Action(Of Form))
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each fm As Form In Application.OpenForms
                                   If fm.GetType().Name = typeName AndAlso fm.Visible Then
                                       t.Stop()
                                       act(fm)
                                       Return
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub
End Module

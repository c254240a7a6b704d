''' <summary>
''' Starts the real built program under Mono as a user does: a copy of its output in a folder whose
''' path holds a space (Mono then quotes the exe path, as OnStart expects), its own cfg, its own
''' databases loaded from stubs/*.sql, its own store folder, DISPLAY from the environment.
''' </summary>
Public NotInheritable Class ProgramRun
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    Private Const Server As String = "Host=127.0.0.1;Username=postgres;Password=postgres"
    Public ReadOnly Databases As New List(Of String)
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "wb run " & Guid.NewGuid().ToString("N"))
    Public ReadOnly Store As String
    Private Program As Process

    Public Sub New(Optional ByVal databaseCount As Integer = 1)
        Dim bin As String = Path.Combine(Root, "src", "bin", "Debug", "net48")
        Directory.CreateDirectory(Folder)
        ' Only files lying directly in the build output are copied, not its subfolders.
        For Each f As String In Directory.GetFiles(bin)
            File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        Store = Directory.CreateDirectory(Path.Combine(Folder, "store")).FullName
        For i As Integer = 1 To databaseCount
            Dim name As String = "wbtest_" & Guid.NewGuid().ToString("N")
            ' template0 is needed to ask for an encoding other than template1's; the N-format GUID
            ' is lowercase hex, so the name needs no quoting.
            Using conn As New NpgsqlConnection(Server & ";Database=postgres"), cmd As New NpgsqlCommand("CREATE DATABASE " & name & " TEMPLATE template0 ENCODING 'UTF8'", conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
            Databases.Add(name)
            For Each f As String In Directory.GetFiles(Path.Combine(Root, "stubs"), "*.sql").OrderBy(Function(x) x)
                ' ON_ERROR_STOP=1 makes psql stop at the first failing statement with a nonzero
                ' exit code, which the assert below turns into a failure; the scripts run in name
                ' order.
                Dim psi As New ProcessStartInfo("psql", {"-h", "127.0.0.1", "-U", "postgres", "-d", name, "-q", "-v", "ON_ERROR_STOP=1", "-f", f})
                psi.Environment("PGPASSWORD") = "postgres"
                Using p As Process = Process.Start(psi)
                    p.WaitForExit()
                    Assert.Equal(0, p.ExitCode)
                End Using
            Next
        Next
    End Sub

    Private Shared Function FindRoot(ByVal dir As String) As String
        ' Climbs one folder at a time from the test binary's folder; if no ancestor holds stubs,
        ' dir becomes Nothing at the filesystem root and Path.Combine throws.
        While Not Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        Return dir
    End Function

    Public Function ConnStr(Optional ByVal db As Integer = 0) As String
        ' Search Path=dbo lets unqualified table names, in both the program and the tests, resolve
        ' to the dbo schema.
        Return Server & ";Database=" & Databases(db) & ";Search Path=dbo"
    End Function

    ''' <summary>The cfg that OnStart reads, one line per database; extra lines replace or add settings.</summary>
    Public Function Cfg(ParamArray settings() As String) As String
        Dim lines As New List(Of String) From {"ExDbConnStr=" & ConnStr(), "TimerInterval=1", "CleanUpInterVal=1000", "DebugLevel=5",
                                               "CDOLibrary=" & Path.Combine(Folder, "Stubs.dll")}
        For i As Integer = 0 To Databases.Count - 1
            lines.Add("WbDbConnStr=" & ConnStr(i))
        Next
        For Each s As String In settings
            ' Each setting first removes every line with the same key. So Cfg("CleanUpInterVal=1")
            ' replaces CleanUpInterVal=1000, and Cfg("WbDbConnStr") with no '=' drops all database
            ' lines without adding one.
            lines.RemoveAll(Function(l) l.StartsWith(s.Split("="c)(0) & "="))
            If s.Contains("="c) Then lines.Add(s)
        Next
        Return String.Join(vbLf, lines) & vbLf
    End Function

    ''' <summary>Starts the program; with no cfg given, the default one.</summary>
    Public Sub Start(Optional ByVal cfgText As String = Nothing)
        File.WriteAllText(Path.Combine(Folder, "wbExchSyncServiceTmp.cfg"), If(cfgText, Cfg()))
        Dim psi As New ProcessStartInfo("mono", {Path.Combine(Folder, "wbExchSyncServiceTmp.exe")}) With {.WorkingDirectory = Folder}
        psi.Environment("BACKOFFICESTORAGE") = Store
        ' The stubs folder goes first on the colon-separated PATH, so commands looked up by name
        ' are found there before anywhere else.
        psi.Environment("PATH") = Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH")
        Program = Process.Start(psi)
    End Sub

    Public ReadOnly Property HasExited As Boolean
        Get
            Return Program.HasExited
        End Get
    End Property

    ''' <summary>The program's log file, c:\WbExchService.log in its working directory.</summary>
    Public Function Log() As String
        Dim f As String = Path.Combine(Folder, "c:\WbExchService.log")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    ''' <summary>
    ''' Polls every 200 ms until the deadline, then evaluates the condition once more for the
    ''' assert, so the condition may run one extra time and a late success still passes.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < until
            Threading.Thread.Sleep(200)
        End While
        Assert.True(condition(), "timed out waiting")
    End Sub

    ''' <summary>Waits until the program has started and then finished one more tick.</summary>
    Public Sub WaitForTicks(Optional ByVal count As Integer = 2)
        WaitFor(Function() Log().Contains("Data initialize"))
        ' With the default count of 2, this sleeps 3 seconds after the log line first appears.
        Threading.Thread.Sleep(count * 1500)
    End Sub

    ''' <summary>Runs SQL with @p0, @p1, ... and returns the first value of the first row.</summary>
    Public Function Sql(ByVal query As String, ParamArray args() As Object) As Object
        ' ExecuteScalar gives Nothing for no row and DBNull for a NULL value; count(*) comes back
        ' as a Long, hence the 1L and CLng in the tests.
        Return SqlOn(0, query, args)
    End Function

    Public Function SqlOn(ByVal db As Integer, ByVal query As String, ParamArray args() As Object) As Object
        Using conn As New NpgsqlConnection(ConnStr(db)), cmd As New NpgsqlCommand(query, conn)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("p" & i, args(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Writes an item file in the store; returns its URL.</summary>
    Public Function Item(ByVal relativePath As String, ParamArray properties() As String) As String
        Dim f As String = Path.Combine(Store, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        ' The lines are written as given, so they must already be in the item file's
        ' property=value form; the URL keeps relativePath's forward slashes.
        File.WriteAllLines(f, properties)
        Return "file://./backofficestorage/" & relativePath
    End Function

    ''' <summary>The file of a store URL.</summary>
    Public Function PathOf(ByVal url As String) As String
        Return Path.Combine(Store, url.Substring("file://./backofficestorage/".Length))
    End Function

    ''' <summary>The property lines of an appointment from now + days, one hour long.</summary>
    Public Shared Function Meeting(ByVal uid As String, ByVal subject As String, ByVal days As Integer, ParamArray attendees() As String) As String()
        Dim start As Date = Date.UtcNow.Date.AddDays(days).AddHours(10)
        Dim lines As New List(Of String) From {"urn:schemas:calendar:uid=" & uid, "urn:schemas:mailheader:subject=" & subject,
            "urn:schemas:calendar:dtstart=" & start.ToString("yyyy-MM-ddTHH:mm:ssZ"), "urn:schemas:calendar:dtend=" & start.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ssZ"),
            "urn:schemas:httpmail:priority=1", "http://schemas.microsoft.com/exchange/sensitivity=0", "urn:schemas:httpmail:textdescription=Agenda"}
        lines.AddRange(attendees.Select(Function(a) "attendee=" & a))
        Return lines.ToArray()
    End Function

    ''' <summary>Adds an active, synced user.</summary>
    Public Sub User(ByVal resId As Integer, ByVal email As String, Optional ByVal db As Integer = 0, Optional ByVal active As Integer = 1)
        ' @p0 serves both inserts; the second column of the RessMedarb row is fixed at 1.
        SqlOn(db, "INSERT INTO Ress VALUES (@p0, @p1, @p2); INSERT INTO RessMedarb VALUES (@p0, 1)", resId, email, active)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only a program that was started and is still running gets killed. Then each database is
        ' dropped WITH (FORCE), which ends the sessions still connected to it, and the folder
        ' holding the copied program and the store is removed.
        If Program IsNot Nothing AndAlso Not Program.HasExited Then
            Process.GetProcessById(Program.Id).Kill()
            Program.WaitForExit()
        End If
        Using conn As New NpgsqlConnection(Server & ";Database=postgres")
            conn.Open()
            For Each name As String In Databases
                Using cmd As New NpgsqlCommand("DROP DATABASE " & name & " WITH (FORCE)", conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Directory.Delete(Folder, True)
    End Sub
End Class

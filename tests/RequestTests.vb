''' <summary>The requests in MseTask (SyncWbData) and the "Scan all users" button, on item files and rows.</summary>
Public Class RequestTests
    Private Const Calendar As String = "a.test/MBX/alice/Calendar/"

    ''' <summary>
    ''' Blocks until no MseTask row still has MseTaskStatus 0. A row keeps status 0 while the
    ''' program has not processed it, so this waits for every queued request. Use it only after
    ''' Start, since nothing moves the status before then.
    ''' </summary>
    Private Shared Sub WaitRequestsDone(ByVal run As ProgramRun)
        ProgramRun.WaitFor(Function() CLng(run.Sql("SELECT count(*) FROM MseTask WHERE MseTaskStatus = 0")) = 0)
    End Sub

    ''' <summary>
    ''' Returns the rows staged by user scans as "alias:uid" pairs, sorted by alias then UID and
    ''' joined by commas, or "" when there are none. For example, rows (bob, UID-1) and (alice,
    ''' UID-1) give "alice:UID-1,bob:UID-1". Only rows with Origin 'UserScan' count, and db selects
    ''' which database is read.
    ''' </summary>
    Private Shared Function Scanned(ByVal run As ProgramRun, Optional ByVal db As Integer = 0) As String
        Return CStr(run.SqlOn(db, "SELECT coalesce(string_agg(Alias || ':' || UID, ',' ORDER BY Alias, UID), '') FROM wbExchangeSyncIn WHERE Origin = 'UserScan'"))
    End Function

    ''' <summary>
    ''' Inserts a Task from 09:00 to 10:00 two days ahead, plus its TaskRes row linking it to
    ''' resource resId. The TaskRes insert is positional, so its values follow that table's column
    ''' order. uid and url default to NULL, which means the booking starts with no known
    ''' appointment.
    ''' </summary>
    Private Shared Sub Booking(ByVal run As ProgramRun, ByVal taskId As Integer, ByVal resId As Integer, ByVal subject As String,
                               Optional ByVal origin As String = "WB", Optional ByVal uid As String = Nothing, Optional ByVal url As String = Nothing)
        run.Sql("INSERT INTO Task (TaskId, subject, StartDate, EndDate, text) VALUES (@p0, @p1, current_date + 2 + time '09:00', current_date + 2 + time '10:00', 'Job'); " &
                "INSERT INTO TaskRes VALUES (@p0, @p2, @p3, @p4, @p5)", taskId, subject, resId, origin, If(uid, CObj(DBNull.Value)), If(url, CObj(DBNull.Value)))
    End Sub

    ''' <summary>
    ''' Runs xdotool with the given arguments and returns its trimmed standard output. It waits for
    ''' the process to exit so the output is complete before returning.
    ''' </summary>
    Private Shared Function Xdotool(ParamArray args() As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.RedirectStandardOutput = True})
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    <Fact>
    Public Sub ScanOneUserStagesKnownAttendeesAndQueuesBookedTasks()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            run.User(11, "bob@a.test")
            ' One meeting lists two known users and one unknown address; bob's address carries a
            ' MAILTO: prefix.
            run.Item(Calendar & "m1.EML", ProgramRun.Meeting("UID-1", "Team", 1, "alice@a.test", "MAILTO:bob@a.test", "carol@a.test"))
            run.Item(Calendar & "m2.EML", ProgramRun.Meeting("UID-2", "Later", 60, "alice@a.test"))
            Booking(run, 1, 10, "Booked job")
            run.Sql("INSERT INTO MseTask (MseTaskType, ResId) VALUES (4, 10)")
            run.Start()
            ProgramRun.WaitFor(Function() Scanned(run) <> "")
            ' Only UID-1 is staged, once for each known user. bob matches despite the MAILTO:
            ' prefix, carol has no user row and is left out, and UID-2 does not appear.
            Assert.Equal("alice:UID-1,bob:UID-1", Scanned(run))
            ProgramRun.WaitFor(Function() Not IsDBNull(run.Sql("SELECT MseURL FROM TaskRes WHERE TaskId = 1")))
            ' The scan also queues exactly one type 5 request for alice's booked task 1, and that
            ' request writes the appointment whose URL is awaited above.
            Assert.Equal(1L, run.Sql("SELECT count(*) FROM MseTask WHERE MseTaskType = 5 AND TaskId = 1"))
            ' The written appointment's subject is the task subject with " [WB]" appended.
            Assert.Contains("urn:schemas:mailheader:subject=Booked job [WB]", File.ReadAllText(run.PathOf(CStr(run.Sql("SELECT MseURL FROM TaskRes WHERE TaskId = 1")))))
        End Using
    End Sub

    <Fact>
    Public Sub WriteBookedTaskCreatesThenUpdatesTheAppointment()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            run.User(11, "bob@a.test")
            ' Only alice's calendar folder exists, so bob has no reachable mailbox.
            Directory.CreateDirectory(Path.Combine(run.Store, Calendar))
            Booking(run, 1, 10, "Booked job")
            Booking(run, 2, 11, "Bob's job")
            ' Bob's request is queued twice, yet the log must hold his 1194 error exactly once.
            run.Sql("INSERT INTO MseTask (MseTaskType, ResId, TaskId) VALUES (5, 10, 1), (5, 11, 2), (5, 11, 2)")
            run.Start()
            ProgramRun.WaitFor(Function() Not IsDBNull(run.Sql("SELECT MseURL FROM TaskRes WHERE TaskId = 1")))
            Dim item As String = run.PathOf(CStr(run.Sql("SELECT MseURL FROM TaskRes WHERE TaskId = 1")))
            Assert.Contains("urn:schemas:calendar:uid=" & CStr(run.Sql("SELECT MseUID FROM TaskRes WHERE TaskId = 1")), File.ReadAllText(item))
            Assert.Contains("urn:schemas:mailheader:subject=Booked job [WB]", File.ReadAllText(item))

            ' A changed subject plus a new type 5 request must rewrite the same file at the stored
            ' MseURL; the folder still holds a single file afterwards.
            run.Sql("UPDATE Task SET subject = 'Moved job' WHERE TaskId = 1; INSERT INTO MseTask (MseTaskType, ResId, TaskId) VALUES (5, 10, 1)")
            WaitRequestsDone(run)
            Assert.Contains("urn:schemas:mailheader:subject=Moved job [WB]", File.ReadAllText(item))
            Assert.Single(Directory.GetFiles(Path.Combine(run.Store, Calendar)))
            Assert.Single(Text.RegularExpressions.Regex.Matches(run.Log(), "1194 Unable to access users Imailbox \(bob@a.test\)"))

            ' The stored URL no longer opens: the appointment is found by its UID.
            Dim moved As String = Path.Combine(run.Store, Calendar, "moved.EML")
            File.Move(item, moved)
            run.Sql("UPDATE Task SET subject = 'Found job' WHERE TaskId = 1; INSERT INTO MseTask (MseTaskType, ResId, TaskId) VALUES (5, 10, 1)")
            WaitRequestsDone(run)
            ' The appointment is updated in place at the path it was moved to.
            Assert.Contains("urn:schemas:mailheader:subject=Found job [WB]", File.ReadAllText(moved))

            ' Another item at the stored URL and none with the UID: a new appointment is written.
            File.Delete(moved)
            ' The old file name now holds an unrelated meeting with UID OTHER, and no item carries
            ' the task's UID.
            run.Item(Calendar & Path.GetFileName(item), ProgramRun.Meeting("OTHER", "Dentist", 1))
            run.Sql("INSERT INTO MseTask (MseTaskType, ResId, TaskId) VALUES (5, 10, 1)")
            WaitRequestsDone(run)
            Assert.Contains("urn:schemas:mailheader:subject=Dentist", File.ReadAllText(item))
            ' MseURL now points at a newly written item carrying the task's subject, while the
            ' unrelated item keeps its own subject.
            Assert.Contains("urn:schemas:mailheader:subject=Found job [WB]", File.ReadAllText(run.PathOf(CStr(run.Sql("SELECT MseURL FROM TaskRes WHERE TaskId = 1")))))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteAppointmentByUrlThenByUid()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            Dim a As String = run.Item(Calendar & "a.EML", ProgramRun.Meeting("A", "A [WB]", 1))
            Dim x As String = run.Item(Calendar & "x.EML", ProgramRun.Meeting("X", "Other", 1))
            Dim b As String = run.Item(Calendar & "b.EML", ProgramRun.Meeting("B", "B [WB]", 1))
            ' Three delete requests are queued. The first deletes A by its own URL. The second
            ' gives UID B with a URL that names x.EML, so b.EML goes and x.EML must stay. The
            ' third has neither UID nor URL and must log error 1102 with resource id 10.
            run.Sql("INSERT INTO MseTask (MseTaskType, ResId, MseUID, MseURL) VALUES (3, 10, 'A', @p0), (3, 10, 'B', @p1), (3, 10, NULL, NULL)", a, x)
            run.Start()
            WaitRequestsDone(run)
            Assert.False(File.Exists(run.PathOf(a)))
            Assert.False(File.Exists(run.PathOf(b)))
            Assert.True(File.Exists(run.PathOf(x)))
            Assert.Contains("1102 Unable to retrieve UID/URL from task record - (10)", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub CleanUpUserRemovesTaggedItemsBookingsAndRegistration()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            Dim tagged As String = run.Item(Calendar & "t.EML", ProgramRun.Meeting("T", "Booked job [WB]", 1))
            Dim own As String = run.Item(Calendar & "o.EML", ProgramRun.Meeting("O", "Dentist", 1))
            ' A file named WorkBookEventItem1.EML in the calendar is also expected to be removed
            ' by the cleanup.
            Dim registration As String = run.Item(Calendar & "WorkBookEventItem1.EML", "urn:schemas:mailheader:subject=event sink")
            run.User(11, "bob@a.test")
            Dim bobs As String = run.Item("a.test/MBX/bob/Calendar/t.EML", ProgramRun.Meeting("T2", "Bob's job [WB]", 1))
            Booking(run, 1, 10, "Booked job", uid:="T", url:=tagged)
            ' Task 1 is a WB booking tied to the tagged item, and task 2 has origin MSE. After
            ' cleanup, task 1 keeps its row with its UID and URL cleared, while task 2 is deleted
            ' entirely.
            Booking(run, 2, 10, "Imported", origin:="MSE", uid:="I", url:="file://./backofficestorage/i.EML")
            ' The request covers alice only, so bob's tagged item stays until his own request
            ' below.
            run.Sql("INSERT INTO MseTask (MseTaskType, ResId) VALUES (2, 10)")
            run.Start()
            WaitRequestsDone(run)
            Assert.False(File.Exists(run.PathOf(tagged)))
            Assert.False(File.Exists(run.PathOf(registration)))
            Assert.True(File.Exists(run.PathOf(own)))
            Assert.Equal(1L, run.Sql("SELECT count(*) FROM TaskRes WHERE TaskId = 1 AND MseUID IS NULL AND MseURL IS NULL"))
            Assert.Equal(0L, run.Sql("SELECT count(*) FROM Task WHERE TaskId = 2"))

            ' A failed database delete leaves the calendar untouched.
            run.Sql("ALTER FUNCTION mseDelUser RENAME TO mseDelUserGone; INSERT INTO MseTask (MseTaskType, ResId) VALUES (2, 11)")
            WaitRequestsDone(run)
            Assert.True(File.Exists(run.PathOf(bobs)))
            Assert.Contains("963 Error deleting user Exchange tasks", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub RescanUserCleansUpThenScans()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            Dim tagged As String = run.Item(Calendar & "t.EML", ProgramRun.Meeting("T", "Booked job [WB]", 1, "alice@a.test"))
            run.Item(Calendar & "o.EML", ProgramRun.Meeting("O", "Dentist", 1, "alice@a.test"))
            ' A type 0 request deletes alice's tagged item and then scans, so only the untagged
            ' meeting O is staged.
            run.Sql("INSERT INTO MseTask (MseTaskType, ResId) VALUES (0, 10)")
            run.Start()
            ProgramRun.WaitFor(Function() Scanned(run) <> "")
            Assert.Equal("alice:O", Scanned(run))
            Assert.False(File.Exists(run.PathOf(tagged)))
        End Using
    End Sub

    <Fact>
    Public Sub RescanAllUsersOfTheDatabase()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            run.User(11, "bob@a.test")
            run.Item(Calendar & "a.EML", ProgramRun.Meeting("A", "Alice's", 1, "alice@a.test"))
            run.Item("a.test/MBX/bob/Calendar/b.EML", ProgramRun.Meeting("B", "Bob's", 1, "bob@a.test"))
            ' With no ResId, a type 1 request covers every user of the database.
            run.Sql("INSERT INTO MseTask (MseTaskType) VALUES (1)")
            run.Start()
            ProgramRun.WaitFor(Function() Scanned(run) = "alice:A,bob:B")
        End Using
    End Sub

    <Fact>
    Public Sub ScanAllTrimsScansAndLogsToTheDatabase()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            run.Item(Calendar & "a.EML", ProgramRun.Meeting("A", "Alice's", 1, "alice@a.test"))
            ' An 8-day-old type 9 row with status 1 must be removed by the type 6 request.
            ' Completion is detected by a single EventLog row starting "Scanning All Done 0 ".
            run.Sql("INSERT INTO MseTask (MseTaskType, MseTaskStatus, CreateDate) VALUES (9, 1, localtimestamp - interval '8 days'); " &
                    "INSERT INTO MseTask (MseTaskType) VALUES (6)")
            run.Start()
            ProgramRun.WaitFor(Function() CLng(run.Sql("SELECT count(*) FROM EventLog WHERE Msg LIKE 'Scanning All Done 0 %'")) = 1)
            Assert.Equal("alice:A", Scanned(run))
            Assert.Equal(0L, run.Sql("SELECT count(*) FROM MseTask WHERE MseTaskType = 9"))
            Assert.DoesNotContain("174 Error", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ScanAllUsersButtonScansEveryDatabase()
        ' Two databases are used, and the second one is given the domain c.test.
        Using run As New ProgramRun(2)
            run.SqlOn(1, "UPDATE SysVariabler SET Vaerdi = 'c.test' WHERE VariableNavn = 'ExchangeDomainName'")
            run.User(10, "alice@a.test")
            run.User(20, "erin@c.test", db:=1)
            run.Item(Calendar & "a.EML", ProgramRun.Meeting("A", "Alice's", 1, "alice@a.test"))
            run.Item("c.test/MBX/erin/Calendar/e.EML", ProgramRun.Meeting("E", "Erin's", 1, "erin@c.test"))
            run.Start()
            ' No request rows are queued, so after the program has ticked nothing is scanned; only
            ' the button click below starts a scan.
            run.WaitForTicks()
            Assert.Equal("", Scanned(run))
            ' The button's centre is at (582, 483) of the 735 x 503 form; Mono scales the form to its font.
            Dim window As String = Xdotool("search", "--sync", "--name", "^Form1$").Split(vbLf)(0)
            ' The width and height are parsed from the "Geometry: WxH" line.
            Dim size() As String = Xdotool("getwindowgeometry", window).Split({"Geometry: "}, StringSplitOptions.None)(1).Trim().Split("x"c)
            ' The design-time centre is scaled to the actual size using integer division. For
            ' example, at 1470 x 1006 the click lands at 582·1470\735 = 1164 and 483·1006\503 =
            ' 966.
            Xdotool("mousemove", "--window", window, CStr(582 * CInt(size(0)) \ 735), CStr(483 * CInt(size(1)) \ 503), "click", "1")
            ProgramRun.WaitFor(Function() Scanned(run) = "alice:A,erin:E")
            ' The completion message must reach the EventLog table of database 0.
            Assert.Contains("Scanning Done", CStr(run.Sql("SELECT string_agg(Msg, ',') FROM EventLog")))
        End Using
    End Sub
End Class

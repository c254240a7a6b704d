''' <summary>
''' Runs the program with a clean-up interval of 1 and checks its clean-up pass: it stamps
''' ExchangeSyncLastAction with the current time, purges old MseTask rows while keeping newer ones,
''' and deletes a Task whose linked store item file is missing.
''' </summary>
Public Class CleanUpTests

    <Fact>
    Public Sub HeartbeatAndPurgeOfOldProcessedRequests()
        Using run As New ProgramRun()
            ' Two rows alike but for age sit either side of the 24-hour mark: the one 25 hours old
            ' must go and the one 23 hours old must stay.
            run.Sql("INSERT INTO MseTask (MseTaskType, MseTaskStatus, CreateDate) VALUES (9, 1, localtimestamp - interval '25 hours'), (9, 1, localtimestamp - interval '23 hours')")
            run.Start(run.Cfg("CleanUpInterVal=1"))
            ProgramRun.WaitFor(Function() CStr(run.Sql("SELECT Vaerdi FROM SysVariabler WHERE VariableNavn = 'ExchangeSyncLastAction'")) <> "")
            Dim stamp As Date = Date.ParseExact(CStr(run.Sql("SELECT Vaerdi FROM SysVariabler WHERE VariableNavn = 'ExchangeSyncLastAction'")),
                                                "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Assert.InRange(stamp, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
            ProgramRun.WaitFor(Function() CLng(run.Sql("SELECT count(*) FROM MseTask")) = 1)
            Assert.Equal(1L, run.Sql("SELECT count(*) FROM MseTask WHERE CreateDate > localtimestamp - interval '24 hours'"))
        End Using
    End Sub

    <Fact>
    Public Sub TaskWhoseAppointmentNoLongerOpensIsDeleted()
        Using run As New ProgramRun()
            run.User(10, "alice@a.test")
            Dim kept As String = run.Item("a.test/MBX/alice/Calendar/kept.EML", ProgramRun.Meeting("K", "Kept", 1))
            ' TaskRes row 1 points at the item file written above and row 2 at a URL with no file
            ' behind it, so only Task 1 may survive.
            run.Sql("INSERT INTO Task (TaskId, subject) VALUES (1, 'kept'), (2, 'gone'); " &
                    "INSERT INTO TaskRes VALUES (1, 10, 'MSE', 'K', @p0), (2, 10, 'MSE', 'G', @p1)",
                    kept, "file://./backofficestorage/a.test/MBX/alice/Calendar/gone.EML")
            run.Start(run.Cfg("CleanUpInterVal=1"))
            ProgramRun.WaitFor(Function() run.Log().Contains("1473 Task deleted"))
            Assert.Equal("1", CStr(run.Sql("SELECT string_agg(TaskId::text, ',') FROM Task")))
        End Using
    End Sub
End Class

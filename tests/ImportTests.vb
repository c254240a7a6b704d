''' <summary>
''' Stages rows in wbExchangeSyncIn and checks how the running program turns them into tasks. A row
''' for a known alias becomes one Task with a TaskRes carrying its UID and cut content. A later row
''' with the same UID updates that task, and one with IsDelete 1 removes it.
''' </summary>
Public Class ImportTests

    Private Shared Sub Stage(ByVal run As ProgramRun, ByVal uid As String, ByVal subject As String, ByVal userAlias As String,
                             Optional ByVal content As String = "Agenda", Optional ByVal isDelete As Integer = 0)
        run.Sql("INSERT INTO wbExchangeSyncIn (UID, Subject, StartDate, EndDate, Sensitivity, Content, Priority, Alias, URL, IsDelete, IsNew) " &
                "VALUES (@p0, @p1, '2030-01-02 10:00', '2030-01-02 11:00', 0, @p2, 1, @p3, 'file://./backofficestorage/x.EML', @p4, 1)",
                uid, subject, content, userAlias, isDelete)
    End Sub

    Private Shared Sub WaitAllDone(ByVal run As ProgramRun)
        ProgramRun.WaitFor(Function() CLng(run.Sql("SELECT count(*) FROM wbExchangeSyncIn WHERE Status = 0")) = 0)
    End Sub

    <Fact>
    Public Sub PendingRowsBecomeTasksUpdatesAndDeletions()
        Using run As New ProgramRun()
            ' A limit of 5 cuts U1's ten-character content to 01234.
            run.Sql("UPDATE SysVariabler SET Vaerdi = '5' WHERE VariableNavn = 'ExchangeMaxContentSize'")
            run.User(10, "alice@a.test")
            Stage(run, "U1", "Planning", "alice", content:="0123456789")
            Stage(run, "U2", "Written by us [WB]", "alice")
            ' Only U1 may get a TaskRes: U2's subject carries [WB], and no user has the alias zed.
            Stage(run, "U3", "Someone else's", "zed")
            run.Start()
            WaitAllDone(run)
            Assert.Equal(1L, run.Sql("SELECT count(*) FROM TaskRes"))
            Assert.Equal("01234", CStr(run.Sql("SELECT t.text FROM Task t JOIN TaskRes r USING (TaskId) WHERE r.MseUID = 'U1' AND r.ResId = 10 AND r.Origin = 'MSE'")))

            Stage(run, "U1", "Planning moved", "alice")
            WaitAllDone(run)
            Assert.Equal(1L, run.Sql("SELECT count(*) FROM Task"))
            Assert.Equal("Planning moved", CStr(run.Sql("SELECT subject FROM Task")))

            Stage(run, "U1", "Planning moved", "alice", isDelete:=1)
            WaitAllDone(run)
            Assert.Equal(0L, run.Sql("SELECT count(*) FROM Task"))
            ' All five staged rows end with Status 1, including the two that were not imported.
            Assert.Equal(5L, run.Sql("SELECT count(*) FROM wbExchangeSyncIn WHERE Status = 1"))
        End Using
    End Sub
End Class

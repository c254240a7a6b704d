<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts the program with its own ProgramRun, and the assembly attribute makes the tests
''' run one at a time.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartWithGoodSettingsInitializes()
        Using run As New ProgramRun()
            run.Start()
            ProgramRun.WaitFor(Function() run.Log().Contains("Data initialize"))
            Assert.DoesNotContain("174 ", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub MissingSettingLogsItsNumberAndLeavesTheTimerOff()
        Using run As New ProgramRun()
            ' Removing ExchangeAdminAlias must stop startup with error 202.
            run.Sql("DELETE FROM SysVariabler WHERE VariableNavn = 'ExchangeAdminAlias'")
            run.Sql("INSERT INTO MseTask (MseTaskType, ResId) VALUES (4, 1)")
            run.Start()
            ProgramRun.WaitFor(Function() run.Log().Contains("202 Parameter: ExchangeAdminAlias is missing"))
            ' The sleep gives a running timer time to act. The queued request must then still have
            ' status 0, and no initialisation is logged.
            Threading.Thread.Sleep(3000)
            Assert.DoesNotContain("Data initialize", run.Log())
            Assert.Equal(0, run.Sql("SELECT MseTaskStatus FROM MseTask"))
        End Using
    End Sub

    <Fact>
    Public Sub CfgWithoutCdoLibraryLogs707()
        Using run As New ProgramRun()
            run.Start(run.Cfg("CDOLibrary"))
            ' The expected 707 message names CDOLibrary as absent from the config file, and
            ' startup must stop before data initialisation.
            ProgramRun.WaitFor(Function() run.Log().Contains("707 'CDOLibrary' not in config file"))
            Assert.DoesNotContain("Data initialize", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub LoadsEveryActiveSyncedUserOfEachDatabaseAndDomain()
        Using run As New ProgramRun(2)
            ' The domain list is separated by ';', so each user of that database is loaded once
            ' per domain. bob has no domain part, carol is inactive, and dave is inserted directly
            ' with 0 in RessMedarb; neither carol nor dave may load.
            run.Sql("UPDATE SysVariabler SET Vaerdi = 'a.test;b.test' WHERE VariableNavn = 'ExchangeDomainName'")
            run.SqlOn(1, "UPDATE SysVariabler SET Vaerdi = 'c.test' WHERE VariableNavn = 'ExchangeDomainName'")
            run.User(10, "alice@a.test")
            run.User(11, "bob")
            run.User(12, "carol@a.test", active:=0)
            run.SqlOn(0, "INSERT INTO Ress VALUES (13, 'dave@a.test', 1); INSERT INTO RessMedarb VALUES (13, 0)")
            run.User(20, "erin@c.test", db:=1)
            ' At this debug level, the 550 line for each loaded user is expected in the log.
            run.Start(run.Cfg("DebugLevel=25"))
            ProgramRun.WaitFor(Function() run.Log().Contains("Data initialize"))
            Dim log As String = run.Log()
            For Each loaded As String In {"a.test User eMailAlias: alice", "b.test User eMailAlias: alice", "a.test User eMailAlias: bob",
                                          "b.test User eMailAlias: bob", "c.test User eMailAlias: erin"}
                Assert.Contains("550 User connid: " & loaded & " initialised", log)
            Next
            Assert.DoesNotContain("carol", log)
            Assert.DoesNotContain("dave", log)
        End Using
    End Sub

    <Fact>
    Public Sub CloseSystemEndsTheProgram()
        Using run As New ProgramRun()
            run.Start()
            ProgramRun.WaitFor(Function() run.Log().Contains("Data initialize"))
            Assert.False(run.HasExited)
            ' Setting Closesystem to '1' while the program is running must make the process exit.
            run.Sql("UPDATE SysVariabler SET Vaerdi = '1' WHERE VariableNavn = 'Closesystem'")
            ProgramRun.WaitFor(Function() run.HasExited)
        End Using
    End Sub
End Class

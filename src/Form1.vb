Imports System.Threading
''' <summary>
''' The form hosts the whole service: its Load event starts everything, and its rich text box rtb is
''' the on-screen log that WriteLog fills, marshalling to the form's thread when needed.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' WriteLog appends to this file on every call and ignores failures to open it, so a locked or
    ''' missing log file never stops a pass.
    ''' </summary>
    Const LogFileName = "c:\WbExchService.log"
    ''' <summary>
    ''' Prefixed to every log line, and passed as the first argument of MseEventLogUpdate when
    ''' WriteLog also writes to a database log.
    ''' </summary>
    Const Version = "1.1.0.5"
    Const LogPrefix = "WorkBook Exchange Synchronisation Service: "

    ''' <summary>
    ''' Connection to the appointment database that holds wbExchangeSyncIn. OpenExConn creates it
    ''' lazily, and SyncExData sets it to Nothing after a failure so that the next pass builds a new
    ''' one.
    ''' </summary>
    Private ExConn As ADODB.Connection
    ''' <summary>
    ''' Taken from the ExDbConnStr line of the config file; OpenExConn only uses it when it creates
    ''' a new connection object.
    ''' </summary>
    Private ExConnstring As String

    ''' <summary>
    ''' One entry per WbDbConnStr line of the config file, in file order, plus the copies
    ''' GetSysParms appends for each extra domain name. The array index is the dbidx or ConnId used
    ''' everywhere else.
    ''' </summary>
    Private WbConn() As stwbConn
    ''' <summary>
    ''' Holds every synced user across all databases; each position is a slot number returned by the
    ''' GetUserIdx functions. CleanUpUser frees a slot by setting its ConnId and ResId to -1, and
    ''' ScanUser can reuse it later; InitCalUser throws the whole table away and rebuilds it.
    ''' </summary>
    Private CalUser() As stCalUser

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the passes run off the form's
    ''' thread and reach the text box only through WriteLog's Invoke.
    ''' </summary>
    Private WithEvents tmr As System.Timers.Timer
    ''' <summary>
    ''' Held by a timer pass and by the scan button, so the two never use CalUser and WbConn at once.
    ''' </summary>
    Private ReadOnly PassLock As New Object
    ''' <summary>
    ''' Seconds between timer passes; OnStart multiplies it by 1000 for the timer's millisecond
    ''' Interval, and the config key TimerInterval can override it.
    ''' </summary>
    Private tmrInterval As Integer = 10
    ''' <summary>
    ''' Number of timer passes between calls to CleanUpMain; with the defaults 10 and 100, cleanup
    ''' runs roughly every 1000 seconds plus the time the passes themselves take.
    ''' </summary>
    Private CleanUpInterval As Integer = 100
    ''' <summary>
    ''' Counts passes since the last cleanup. SyncWbData sets it to CleanUpInterval after a full
    ''' scan, so that the same pass ends with CleanUpMain.
    ''' </summary>
    Private ActivateCount As Integer

    ''' <summary>
    ''' CleanUpMain deletes handled mseTask rows created more than this many hours ago.
    ''' </summary>
    Private KeepMseTaskHours As Integer = 24

    ''' <summary>
    ''' Values above 20 turn on the many verbose trace messages; the default 5 keeps them off unless
    ''' the DebugLevel key of the config file raises it.
    ''' </summary>
    Private DebugLevel As Integer = 5

    ''' <summary>
    ''' Largest pMaxContentSize over all databases, kept by GetSysParms; SyncExData uses it as the
    ''' chunk length when reading appointment text.
    ''' </summary>
    Private MaxContentSize As Integer

    ''' <summary>
    ''' One task link whose calendar URL could no longer be opened; wbCleanup collects these before
    ''' deleting the tasks.
    ''' </summary>
    Public Structure stDelRec
        Public ResId As Long
        Public MseUID As String
        Public MseURL As String
    End Structure

    Private Structure stCalUser
        ''' <summary>
        ''' Index into WbConn of the database, and so of the domain, this user belongs to; -1 marks
        ''' a freed slot.
        ''' </summary>
        Dim ConnId As Integer
        ''' <summary>
        ''' Mail address part before the @; it is matched case-insensitively against attendee
        ''' aliases and queue-row aliases.
        ''' </summary>
        Dim eMailAlias As String
        ''' <summary>
        ''' Resource id from the task database, used to find the slot again; -1 marks a slot freed
        ''' by CleanUpUser.
        ''' </summary>
        Dim ResId As Integer
        Dim MailBox As String ' URL
        ''' <summary>
        ''' Set after the first failed mailbox lookup in SyncWbData, so that this error is logged
        ''' only once per user until CalUser is rebuilt.
        ''' </summary>
        Dim ConnectionError As Boolean
    End Structure

    ''' <summary>
    ''' Connection and settings of one task database. GetSysParms fills most p fields through the
    ''' SysValGet procedure.
    ''' </summary>
    Private Structure stwbConn
        Dim ConnString As String
        ''' <summary>
        ''' Copying the structure copies this object reference, so the alias copies made in
        ''' GetSysParms share one open connection with their source entry.
        ''' </summary>
        Dim Conn As ADODB.Connection
        Dim pAdminAlias As String
        Dim pAppBody As String
        Dim pAppSubject As String
        Dim pDaysBefore As Integer
        Dim pDefaultJob As Integer
        Dim pPrivateJob As Integer
        Dim pExchSynActive As String
        Dim pScanBackDays As Integer
        Dim pScanForwardDays As Integer
        Dim pServerName As String
        ''' <summary>
        ''' After GetSysParms has split a semicolon list this holds a single domain, compared
        ''' case-insensitively with the part after @ in attendee addresses.
        ''' </summary>
        Dim pDomainName As String
        Dim pDebugOn As String
        Dim pMaxContentSize As Integer
        ''' <summary>
        ''' Text appended to the subject of appointments created from tasks; SyncExData and
        ''' CleanUpUser both use its presence to recognise such items.
        ''' </summary>
        Dim pWorkBookTag As String
    End Structure

    ''' <summary>
    ''' Builds a phrase such as " 1 hour, 2 minutes and 3 seconds" for the span between two times.
    ''' Hour, minute and second parts come from DateDiff, and a part is then lowered by one when the
    ''' end's minute or second, compared as two-digit text, is below the start's.
    ''' </summary>
    Function TimeDiffString(ByVal dtmStart As Object, ByVal dtmEnd As Object) As String
        On Error GoTo terr
        Dim lngHours As Integer, lngMins As Integer
        Dim lngSecs As Integer, strHours As String
        Dim strMins As String, strSecs As String

        lngHours = DateDiff("h", dtmStart, dtmEnd)
        lngMins = DateDiff("n", dtmStart, dtmEnd) Mod 60
        lngSecs = DateDiff("s", dtmStart, dtmEnd) Mod 60

        ' Format gives two-digit strings, so a text comparison orders them like numbers; "01"
        ' sorts before "58".
        If Format(dtmEnd, "mm") < Format(dtmStart, "mm") Then
            lngHours = lngHours - 1
        End If

        If Format(dtmEnd, "ss") < Format(dtmStart, "ss") Then
            lngMins = lngMins - 1
        End If


        ' A zero or negative part is dropped, so a span of under one second gives an empty string;
        ' each part that remains starts with a space.
        If lngHours <= 0 Then
            strHours = ""
        ElseIf lngHours = 1 Then
            strHours = " 1 hour"
        Else
            strHours = " " & lngHours & " hours"
        End If

        If lngMins <= 0 Then
            strMins = ""
        ElseIf lngMins = 1 Then
            strMins = " 1 minute"
        Else
            strMins = " " & lngMins & " minutes"
        End If

        If lngSecs <= 0 Then
            strSecs = ""
        ElseIf lngSecs = 1 Then
            strSecs = " 1 second"
        Else
            strSecs = " " & lngSecs & " seconds"
        End If

        ' Joins the parts: with all three the result is "h, m and s"; with hours and one other
        ' part it is "h and x"; without hours it is "m and s".
        If strMins <> "" And strSecs <> "" Then
            strMins = strMins & " and"
            If strHours <> "" Then strHours = strHours & ","
        ElseIf strHours <> "" And (strMins <> "" Or strSecs <> "") Then
            strHours = strHours & " and"
        End If

        TimeDiffString = strHours & strMins & strSecs
exit1:
        Exit Function
terr:
        ' Any error is shown in a message box, and the function then returns Nothing.
        MsgBox(Err.Description, , Err.Number)
        Resume exit1
    End Function

    ''' <summary>
    ''' Finds a user by alias across all databases and returns its database index and slot through
    ''' the ByRef arguments, both -1 when absent. The loop does not stop at a match, so if an alias
    ''' is in several slots the last one wins.
    ''' </summary>
    Private Sub GetUserIdxCrossDb(ByVal email As String, ByRef dbidx As Integer, ByRef uidx As Integer)

        dbidx = -1
        uidx = -1

        If Not IsNothing(CalUser) Then
            For n As Integer = 0 To UBound(CalUser)
                If String.Compare(CalUser(n).eMailAlias, email, True) = 0 Then
                    dbidx = CalUser(n).ConnId
                    uidx = n
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the slot of the user with this alias in database dbidx, or -1. Freed slots never
    ''' match because their ConnId is -1.
    ''' </summary>
    Private Function GetUserIdx(ByVal dbidx As Integer, ByVal email As String) As Integer
        If Not IsNothing(CalUser) Then
            For n As Integer = 0 To UBound(CalUser)
                If CalUser(n).ConnId = dbidx And String.Compare(CalUser(n).eMailAlias, email, True) = 0 Then
                    Return n
                End If
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Returns the slot of the user with this resource id in database dbidx, or -1; SyncWbData,
    ''' ScanUser and CleanUpUser locate users this way.
    ''' </summary>
    Private Function GetUserIdxByResId(ByVal dbidx As Integer, ByVal ResId As Integer) As Integer
        If Not IsNothing(CalUser) Then
            For n As Integer = 0 To UBound(CalUser)
                If CalUser(n).ConnId = dbidx And CalUser(n).ResId = ResId Then
                    Return n
                End If
            Next
        End If
        Return -1
    End Function


    ''' <summary>
    ''' Runs a stored procedure and returns its return value. P1 to P24 map in order to the
    ''' procedure's declared parameters, and after the call each argument that was passed also
    ''' receives its parameter's value, which is how output parameters come back.
    ''' </summary>
    Private Function ExecSp(ByVal objConn As ADODB.Connection, ByVal strProcName As String, Optional ByRef P1 As Object = Nothing, _
                                                 Optional ByRef P2 As Object = Nothing, Optional ByRef P3 As Object = Nothing, _
                                                 Optional ByRef P4 As Object = Nothing, Optional ByRef P5 As Object = Nothing, _
                                                 Optional ByRef P6 As Object = Nothing, Optional ByRef P7 As Object = Nothing, _
                                                 Optional ByRef P8 As Object = Nothing, Optional ByRef P9 As Object = Nothing, _
                                                 Optional ByRef P10 As Object = Nothing, Optional ByRef P11 As Object = Nothing, _
                                                 Optional ByRef P12 As Object = Nothing, Optional ByRef P13 As Object = Nothing, _
                                                 Optional ByRef P14 As Object = Nothing, Optional ByRef P15 As Object = Nothing, _
                                                 Optional ByRef P16 As Object = Nothing, Optional ByRef P17 As Object = Nothing, _
                                                 Optional ByRef P18 As Object = Nothing, Optional ByRef P19 As Object = Nothing, _
                                                 Optional ByRef P20 As Object = Nothing, Optional ByRef P21 As Object = Nothing, _
                                                 Optional ByRef P22 As Object = Nothing, Optional ByRef P23 As Object = Nothing, _
                                                 Optional ByRef P24 As Object = Nothing) As Integer


        Dim lngRows As Long
        Dim cmdTemp As New ADODB.Command

        Try

            With cmdTemp
                .CommandText = strProcName
                .CommandType = 4 'ADODB.CommandTypeEnum.adCmdStoredProc
                ' The command runs on the caller's connection; the timeout of 600 seconds allows a
                ' long procedure ten minutes before ADO gives up.
                .ActiveConnection = objConn
                .CommandTimeout = 600
                ' Asks the provider for the procedure's parameter list, so Item(0) is the return
                ' value and Item(n) is the nth declared parameter; passing more arguments than the
                ' procedure declares fails on Item.
                .Parameters.Refresh()

                ' A Nothing argument is skipped and its parameter keeps what the provider set.
                ' Callers that want an output back therefore pass a non-Nothing starting value,
                ' such as an empty string.
                If Not IsNothing(P1) Then .Parameters.Item(1).Value = P1
                If Not IsNothing(P2) Then .Parameters.Item(2).Value = P2
                If Not IsNothing(P3) Then .Parameters.Item(3).Value = P3
                If Not IsNothing(P4) Then .Parameters.Item(4).Value = P4
                If Not IsNothing(P5) Then .Parameters.Item(5).Value = P5
                If Not IsNothing(P6) Then .Parameters.Item(6).Value = P6
                If Not IsNothing(P7) Then .Parameters.Item(7).Value = P7
                If Not IsNothing(P8) Then .Parameters.Item(8).Value = P8
                If Not IsNothing(P9) Then .Parameters.Item(9).Value = P9
                If Not IsNothing(P10) Then .Parameters.Item(10).Value = P10
                If Not IsNothing(P11) Then .Parameters.Item(11).Value = P11
                If Not IsNothing(P12) Then .Parameters.Item(12).Value = P12
                If Not IsNothing(P13) Then .Parameters.Item(13).Value = P13
                If Not IsNothing(P14) Then .Parameters.Item(14).Value = P14
                If Not IsNothing(P15) Then .Parameters.Item(15).Value = P15
                If Not IsNothing(P16) Then .Parameters.Item(16).Value = P16
                If Not IsNothing(P17) Then .Parameters.Item(17).Value = P17
                If Not IsNothing(P18) Then .Parameters.Item(18).Value = P18
                If Not IsNothing(P19) Then .Parameters.Item(19).Value = P19
                If Not IsNothing(P20) Then .Parameters.Item(20).Value = P20
                If Not IsNothing(P21) Then .Parameters.Item(21).Value = P21
                If Not IsNothing(P22) Then .Parameters.Item(22).Value = P22
                If Not IsNothing(P23) Then .Parameters.Item(23).Value = P23

                If Not IsNothing(P24) Then .Parameters.Item(24).Value = P24

                ' SQL2000-forbedringer. recordsaffected turn off
                .Execute(, , 128)

                ' Return value of the procedure; GetSysParms and SyncWbData treat 0 as success.
                lngRows = .Parameters.Item(0).Value

                ' Values are copied back only into arguments that were passed. A database NULL
                ' comes back as Nothing, which SyncWbData checks on the returned Subject.
                If Not IsNothing(P1) Then If Not IsDBNull(.Parameters.Item(1).Value) Then P1 = .Parameters.Item(1).Value Else P1 = Nothing
                If Not IsNothing(P2) Then If Not IsDBNull(.Parameters.Item(2).Value) Then P2 = .Parameters.Item(2).Value Else P2 = Nothing
                If Not IsNothing(P3) Then If Not IsDBNull(.Parameters.Item(3).Value) Then P3 = .Parameters.Item(3).Value Else P3 = Nothing
                If Not IsNothing(P4) Then If Not IsDBNull(.Parameters.Item(4).Value) Then P4 = .Parameters.Item(4).Value Else P4 = Nothing
                If Not IsNothing(P5) Then If Not IsDBNull(.Parameters.Item(5).Value) Then P5 = .Parameters.Item(5).Value Else P5 = Nothing
                If Not IsNothing(P6) Then If Not IsDBNull(.Parameters.Item(6).Value) Then P6 = .Parameters.Item(6).Value Else P6 = Nothing
                If Not IsNothing(P7) Then If Not IsDBNull(.Parameters.Item(7).Value) Then P7 = .Parameters.Item(7).Value Else P7 = Nothing
                If Not IsNothing(P8) Then If Not IsDBNull(.Parameters.Item(8).Value) Then P8 = .Parameters.Item(8).Value Else P8 = Nothing
                If Not IsNothing(P9) Then If Not IsDBNull(.Parameters.Item(9).Value) Then P9 = .Parameters.Item(9).Value Else P9 = Nothing
                If Not IsNothing(P10) Then If Not IsDBNull(.Parameters.Item(10).Value) Then P10 = .Parameters.Item(10).Value Else P10 = Nothing
                If Not IsNothing(P11) Then If Not IsDBNull(.Parameters.Item(11).Value) Then P11 = .Parameters.Item(11).Value Else P11 = Nothing
                If Not IsNothing(P12) Then If Not IsDBNull(.Parameters.Item(12).Value) Then P12 = .Parameters.Item(12).Value Else P12 = Nothing
                If Not IsNothing(P13) Then If Not IsDBNull(.Parameters.Item(13).Value) Then P13 = .Parameters.Item(13).Value Else P13 = Nothing
                If Not IsNothing(P14) Then If Not IsDBNull(.Parameters.Item(14).Value) Then P14 = .Parameters.Item(14).Value Else P14 = Nothing
                If Not IsNothing(P15) Then If Not IsDBNull(.Parameters.Item(15).Value) Then P15 = .Parameters.Item(15).Value Else P15 = Nothing
                If Not IsNothing(P16) Then If Not IsDBNull(.Parameters.Item(16).Value) Then P16 = .Parameters.Item(16).Value Else P16 = Nothing
                If Not IsNothing(P17) Then If Not IsDBNull(.Parameters.Item(17).Value) Then P17 = .Parameters.Item(17).Value Else P17 = Nothing
                If Not IsNothing(P18) Then If Not IsDBNull(.Parameters.Item(18).Value) Then P18 = .Parameters.Item(18).Value Else P18 = Nothing
                If Not IsNothing(P19) Then If Not IsDBNull(.Parameters.Item(19).Value) Then P19 = .Parameters.Item(19).Value Else P19 = Nothing
                If Not IsNothing(P20) Then If Not IsDBNull(.Parameters.Item(20).Value) Then P20 = .Parameters.Item(20).Value Else P20 = Nothing
                If Not IsNothing(P21) Then If Not IsDBNull(.Parameters.Item(21).Value) Then P21 = .Parameters.Item(21).Value Else P21 = Nothing
                If Not IsNothing(P22) Then If Not IsDBNull(.Parameters.Item(22).Value) Then P22 = .Parameters.Item(22).Value Else P22 = Nothing
                If Not IsNothing(P23) Then If Not IsDBNull(.Parameters.Item(23).Value) Then P23 = .Parameters.Item(23).Value Else P23 = Nothing
                If Not IsNothing(P24) Then If Not IsDBNull(.Parameters.Item(24).Value) Then P24 = .Parameters.Item(24).Value Else P24 = Nothing

            End With
        Catch e As Exception
            ' Errors are logged here and rethrown, so the Catch around each ExecSp call handles a
            ' failed procedure.
            WriteLog("174 Error calling stored procedurte: " & strProcName & "Params = " & cmdTemp.Parameters.Count.ToString, e)
            Throw

        End Try

        Return lngRows

    End Function



    ''' <summary>
    ''' Opens every task database and reads its settings through SysValGet into its WbConn entry,
    ''' then expands semicolon-separated domain lists into extra entries. Returns False when a
    ''' database cannot be opened or a required setting comes back empty.
    ''' </summary>
    Private Function GetSysParms() As Boolean

        Dim strVal As String
        Dim Error2 As Integer = 0
        Dim WbIdx As Integer, DomainIdx As Integer

        strVal = ""
        DomainIdx = -1

        Try
            If Not IsNothing(WbConn) Then
                For WbIdx = 0 To UBound(WbConn)

                    ' OpenWbConn also creates the connection that InitCalUser and later passes
                    ' reuse, before the domain expansion below copies it into new entries.
                    If Not IsNothing(OpenWbConn(WbIdx)) Then

                        strVal = ""
                        ' This first read of ExchangeInUse only sets Error2 for the guard below;
                        ' its value is read again into pExchSynActive further down.
                        Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeInUse", strVal)

                        ' Each step runs only while the previous call returned 0. A non-zero
                        ' return skips the remaining settings of this database without returning
                        ' False, and the next database starts with a fresh first call.
                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeAdminAlias", strVal)
                            WbConn(WbIdx).pAdminAlias = strVal
                            ' An empty required value ends the whole set-up at once, before later
                            ' databases are read and before any domain expansion.
                            If Len(WbConn(WbIdx).pAdminAlias) = 0 Then
                                Call WriteLog("202 Parameter: ExchangeAdminAlias is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeServer", strVal)
                            WbConn(WbIdx).pServerName = strVal
                            If Len(WbConn(WbIdx).pServerName) = 0 Then
                                Call WriteLog("212 Parameter: ExchangeServer is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeDomainName", strVal)
                            WbConn(WbIdx).pDomainName = strVal
                            If Len(WbConn(WbIdx).pDomainName) = 0 Then
                                Call WriteLog("222 Parameter: ExchangeDomainName is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeWorkBookSubjectTag", strVal)
                            WbConn(WbIdx).pWorkBookTag = strVal
                            If Len(WbConn(WbIdx).pWorkBookTag) = 0 Then
                                Call WriteLog("232 Parameter: ExchangeWorkBookSubjectTag is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeAppointmentBody", strVal)
                            WbConn(WbIdx).pAppBody = strVal
                            If Len(WbConn(WbIdx).pAppBody) = 0 Then
                                Call WriteLog("242 Parameter: ExchangeAppointmentBody is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                        End If


                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeAppointmentSubject", strVal)
                            WbConn(WbIdx).pAppSubject = strVal
                            If Len(WbConn(WbIdx).pAppSubject) = 0 Then
                                Call WriteLog("252 Parameter: ExchangeAppointmentSubject is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeDaysBeforeDone", strVal)
                            If Len(strVal) = 0 Then
                                Call WriteLog("261 Parameter: ExchangeDaysBeforeDone is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                            ' CInt throws on non-numeric text; the Catch below then logs it and
                            ' makes the result False.
                            WbConn(WbIdx).pDaysBefore = CInt(strVal)
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeDefaultJob", strVal)
                            If Len(strVal) = 0 Then
                                Call WriteLog("271 Parameter: ExchangeDefaultJob is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                            WbConn(WbIdx).pDefaultJob = CInt(strVal)
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangePrivateJob", strVal)
                            If Len(strVal) = 0 Then
                                Call WriteLog("281 Parameter: ExchangePrivateJob is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                            WbConn(WbIdx).pPrivateJob = CInt(strVal)
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeInUse", strVal)
                            WbConn(WbIdx).pExchSynActive = strVal
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeScanDaysBack", strVal)
                            If Len(strVal) = 0 Then
                                Call WriteLog("297 Parameter: ExchangeScanDaysBack is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                            WbConn(WbIdx).pScanBackDays = CInt(strVal)
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeScanDaysForward", strVal)
                            If Len(strVal) = 0 Then
                                Call WriteLog("307 Parameter: ExchangeScanDaysForward is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                            WbConn(WbIdx).pScanForwardDays = CInt(strVal)
                        End If

                        If Error2 = 0 Then
                            strVal = ""
                            Error2 = ExecSp(WbConn(WbIdx).Conn, "SysValGet", "ExchangeMaxContentSize", strVal)
                            If Len(strVal) = 0 Then
                                Call WriteLog("317 Parameter: ExchangeMaxContentSize is missing")
                                GetSysParms = False
                                Exit Function
                            End If
                            WbConn(WbIdx).pMaxContentSize = CInt(strVal)
                            ' Keeps the largest limit seen over all databases in the shared
                            ' MaxContentSize.
                            If WbConn(WbIdx).pMaxContentSize > Me.MaxContentSize Then
                                MaxContentSize = WbConn(WbIdx).pMaxContentSize
                            End If
                        End If

                    Else
                        ' OpenWbConn has already logged why the database could not be opened.
                        GetSysParms = False
                        Exit Function
                    End If

                Next
            End If
        Catch ex As Exception
            WriteLog("330 Error in set-up parameter assignment", ex)
            ' Marks the failure but still lets the domain expansion below run on what was read.
            Error2 = -1
        End Try

        ' Add alias mailboxes as virtual DB connections

        If Not IsNothing(WbConn) Then
            ' The upper bound is taken before the loop, so entries appended below are not split
            ' again and are not visited by this loop.
            DomainIdx = UBound(WbConn)
            For WbIdx = 0 To DomainIdx
                If InStr(1, WbConn(WbIdx).pDomainName, ";", CompareMethod.Text) > 0 Then
                    Dim Ar() As String
                    Dim n As Integer
                    ' For pDomainName "d1;d2;d3" the entry keeps d1, and two copies carrying the
                    ' same connection, tag and other settings are appended, one with d2 and one
                    ' with d3.
                    Ar = Split(WbConn(WbIdx).pDomainName, ";")
                    WbConn(WbIdx).pDomainName = Trim(Ar(0))
                    Call WriteLog("Domaine name " & WbConn(WbIdx).pDomainName)
                    For n = 1 To Ar.Length - 1
                        ' An empty part, such as the one after a trailing semicolon, adds no
                        ' entry.
                        If Ar(n) <> "" Then
                            ' The copy gets a new index, so InitCalUser later loads the same
                            ' database's users once more under this index and its domain.
                            ReDim Preserve WbConn(UBound(WbConn) + 1)
                            WbConn(UBound(WbConn)) = WbConn(WbIdx)
                            WbConn(UBound(WbConn)).pDomainName = Trim(Ar(n))
                            Call WriteLog("Domaine name " & Trim(Ar(n)))
                        End If
                    Next
                End If
            Next
        End If


        ' The result follows Error2 as it stands after the loop: the last procedure return code,
        ' or -1 after an exception.
        GetSysParms = Error2 = 0
        Exit Function


    End Function

    ''' <summary>
    ''' True when any slot, in any database, has this alias, compared case-insensitively.
    ''' </summary>
    Private Function eMailActive(ByVal eMail As String) As Boolean
        For n As Integer = 0 To UBound(CalUser)
            If String.Compare(CalUser(n).eMailAlias, eMail, True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns Def when the value is Nothing or a database NULL, otherwise the value itself.
    ''' </summary>
    Private Function Nz(ByVal Inval As Object, ByVal Def As Object) As Object
        If Inval Is Nothing Or IsDBNull(Inval) Then
            Nz = Def
        Else
            Nz = Inval
        End If
    End Function
    ' Write log. If DbId >= 0 then also write to DB
    Public Delegate Sub TextCallback(ByVal Msg As String, ByVal e As System.Exception, ByVal Level As Integer, ByVal Database As Integer)

    ''' <summary>
    ''' Logs one message to the on-screen box, to the log file and, when DbId is a WbConn index, to
    ''' that database's log through MseEventLogUpdate; when an exception is given, its message is
    ''' appended.
    ''' </summary>
    Private Sub WriteLog(ByVal Msg As String, Optional ByVal e As System.Exception = Nothing, Optional ByVal Level As Integer = 1, Optional ByVal DbId As Integer = -1)

        Dim LogLine As String, Desc As String
        Dim WinCallBack As TextCallback

        Desc = ""

        ' When called from the timer thread, the call is re-run on the form's thread through
        ' Invoke, which blocks until it finishes; the text box is only touched on that thread.
        If rtb.InvokeRequired Then
            WinCallBack = New TextCallback(AddressOf WriteLog)
            Me.Invoke(WinCallBack, New Object() {Msg, e, Level, DbId})
        Else

            LogLine = Version & "/" & Format(Now, "yyyy-MM-dd HH:mm:ss") & ": " & Msg
            If Not (e Is Nothing) Then
                LogLine += " (" & e.Message & ")"
                Desc = e.Message
            End If

            LogLine = LogLine & vbCrLf

            ' The newest line goes on top of the box.
            rtb.Text = LogLine & rtb.Text

            ' Once the box holds more than 32000 characters, only the first 10000, which are the
            ' newest lines, are kept.
            If rtb.TextLength > 32000 Then
                rtb.Text = Mid(rtb.Text, 1, 10000)
            End If

            ' The file is opened with the fixed file number 2 in append mode for each message,
            ' while OnStart uses number 1 for the config file; every error here is swallowed.
            Try

                ' open file for debug

                FileOpen(2, LogFileName, OpenMode.Append)
                LogLine = Version & "/" & Format(Now, "yyyy-MM-dd HH:mm:ss") & ": " & Msg

                If Not (e Is Nothing) Then
                    LogLine += " (" & e.Message & ")"
                    Desc = e.Message
                End If

                Try
                    ' WriteLine writes the text as a quoted field and prefixes it with the current
                    ' time once more.
                    WriteLine(2, Now() & " - " & LogLine)
                    FileClose(2)
                Catch ex As Exception
                End Try
            Catch ex As Exception
                ' do not descrupt
            End Try

            ' Database logging is tried only for a valid index. A failure is logged again without
            ' DbId, so it cannot loop back into the database.
            If DbId >= 0 Then
                Try
                    ' Desc carries only the exception message, while Msg carries the plain text.
                    ExecSp(WbConn(DbId).Conn, "MseEventLogUpdate", Version, Msg, Desc)
                Catch ex As Exception
                    WriteLog("Error writing to DB Log")
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the shared appointment-database connection. It is created on first use or reopened
    ''' when closed (State 0); when opening fails the error is logged and Nothing is returned.
    ''' </summary>
    Private Function OpenExConn() As ADODB.Connection

        If ExConn Is Nothing Then

            Try
                ExConn = New ADODB.Connection
                ExConn.Open(ExConnstring)
                OpenExConn = ExConn
            Catch ex As Exception
                Call WriteLog("422 Cannot open new connection to Appointment database", ex)
                OpenExConn = Nothing
            End Try

        ElseIf ExConn.State = 0 Then

            Try
                ExConn.Open()
                OpenExConn = ExConn
            Catch ex As Exception
                Call WriteLog("432 Cannot open previously established connection to Appointment database", ex)
                OpenExConn = Nothing
            End Try

        Else
            ' Already open, so it is returned unchanged.
            Return ExConn
        End If


    End Function

    ''' <summary>
    ''' Same lazy opening as OpenExConn, applied to WbConn(Idx); callers check for Nothing and skip
    ''' that database for now. Idx must be a valid index.
    ''' </summary>
    Private Function OpenWbConn(ByVal Idx As Integer) As ADODB.Connection
        If Not WbConn Is Nothing Then
            ' Conn is Nothing before the first use and after SyncWbData drops it following an
            ' error; in both cases a fresh object is built from ConnString.
            If WbConn(Idx).Conn Is Nothing Then
                Try
                    WbConn(Idx).Conn = New ADODB.Connection
                    WbConn(Idx).Conn.ConnectionString = WbConn(Idx).ConnString
                    WbConn(Idx).Conn.Open()
                    OpenWbConn = WbConn(Idx).Conn
                Catch ex As Exception
                    If DebugLevel > 20 Then WriteLog("TUS : Connection string " & WbConn(Idx).ConnString)
                    Call WriteLog("450 Cannot open new connection to WorkBook database", ex)
                    OpenWbConn = Nothing
                End Try
            ElseIf WbConn(Idx).Conn.State = 0 Then
                Try
                    WbConn(Idx).Conn.Open()
                    OpenWbConn = WbConn(Idx).Conn
                Catch ex As Exception
                    Call WriteLog("460 Cannot open previously established connection to WorkBook database", ex)
                    OpenWbConn = Nothing
                End Try
            Else
                Return WbConn(Idx).Conn
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Rebuilds CalUser from every reachable task database, one slot per active user flagged for
    ''' calendar sync who has an e-mail address. Returns False as soon as a query fails, keeping the
    ''' users read so far.
    ''' </summary>
    Private Function InitCalUser() As Boolean
        Dim Idx As Integer
        Dim UserRs As ADODB.Recordset

        ' Clearing first means that freed slots and users who are no longer flagged drop out of
        ' the table.
        CalUser = Nothing

        If DebugLevel > 20 Then
            Call WriteLog("476 Enter InitCalUser", Nothing, 5)
            Call WriteLog("513 User List : ", Nothing, 2)

        End If


        If Not (WbConn Is Nothing) Then
            For Idx = 0 To UBound(WbConn)
                ' A database that cannot be opened is skipped, and its users simply get no slot.
                If Not IsNothing(OpenWbConn(Idx)) Then
                    Try
                        UserRs = New ADODB.Recordset
                        UserRs.Open("SELECT Ress.Email, RessMedarb.MedarbRessId FROM   RessMedarb        INNER JOIN Ress              ON   Ress.RessId = RessMedarb.MedarbRessId              AND  Ress.Email IS NOT NULL WHERE  ExternalCalenderSync = 1 AND AktivFlg = 1 ", WbConn(Idx).Conn, _
                        ADODB.CursorTypeEnum.adOpenDynamic, _
                        ADODB.LockTypeEnum.adLockBatchOptimistic, 1)

                        While Not UserRs.EOF

                            ' The array grows by one for each user read. ConnId records which
                            ' WbConn entry, and so which domain, the user belongs to.
                            If CalUser Is Nothing Then
                                ReDim CalUser(0)
                            Else
                                ReDim Preserve CalUser(UBound(CalUser) + 1)
                            End If

                            With CalUser(UBound(CalUser))
                                .ConnId = Idx
                                ' Keeps the part before the @, so "ab@x" gives "ab"; an address
                                ' without @ is used whole.
                                If InStr(1, UserRs.Fields(0).Value, "@", CompareMethod.Binary) > 0 Then
                                    .eMailAlias = Mid(UserRs.Fields(0).Value, 1, InStr(1, UserRs.Fields(0).Value, "@", CompareMethod.Binary) - 1)
                                Else
                                    .eMailAlias = UserRs.Fields(0).Value
                                End If
                                .ResId = UserRs.Fields(1).Value
                                If DebugLevel > 20 Then
                                    Call WriteLog(UserRs.Fields(0).Value & " - " & UserRs.Fields(1).Value, , 2)
                                End If
                            End With

                            If DebugLevel > 20 Then
                                Call WriteLog("550 User connid: " & WbConn(Idx).pDomainName & " User eMailAlias: " _
                                      & CalUser(UBound(CalUser)).eMailAlias & " initialised", , 2)
                            End If

                            UserRs.MoveNext()

                        End While

                        UserRs.Close()
                        UserRs = Nothing
                    Catch ex As Exception
                        Call WriteLog("515  Could not read mail recipients", ex)
                        Return False
                    End Try
                End If
            Next
            If DebugLevel > 20 Then
                Call WriteLog("521 User array initialised", , 2)
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' Calls mseCleanSyncDb with a cutoff date pScanBackDays before today, formatted yyyy-MM-dd;
    ''' with pScanBackDays = 30 that is the day 30 days ago. A failure is logged and ignored.
    ''' </summary>
    Private Sub CleanMseSyncDB(ByVal idx As Integer)
        Try
            ExecSp(WbConn(idx).Conn, "mseCleanSyncDb", Format(DateAdd(DateInterval.Day, -WbConn(idx).pScanBackDays, Now), "yyyy-MM-dd"))
        Catch ex As Exception
            Call WriteLog("585 Unable to run mseCleanSyncDb", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Start-up sequence: read the config file, load the database settings, build the user table,
    ''' then start the timer. An unreadable config file, a bad value in it or a missing CDOLibrary
    ''' ends the process through End.
    ''' </summary>
    Private Sub OnStart(ByVal args() As String)

        Dim ConfFile As String, Desc As String, CdoLibrary As String
        Dim Param As String, Value As String

        Desc = ""

        Try

            CdoLibrary = ""
            ConfFile = System.Environment.CommandLine
            ' The command line starts with a quote. For "dir\app.exe" the Mid from position 2,
            ' with the position of .exe minus one as length, gives dir\app., and appending cfg
            ' gives dir\app.cfg.
            ConfFile = Mid(ConfFile, 2, InStr(1, ConfFile, ".exe", CompareMethod.Binary) - 1) & "cfg"

            FileOpen(1, ConfFile, OpenMode.Input)

            Try
                While (Not EOF(1))
                    ' Input reads one field delimited by a comma or line end, so a value that
                    ' contains a comma is cut at the comma.
                    Input(1, Desc)
                    If InStr(1, Desc, "=", CompareMethod.Binary) > 0 Then
                        ' Splits at the first = only, so a connection string such as
                        ' WbDbConnStr=Provider=...; keeps its own = signs in Value.
                        Param = Mid(Desc, 1, InStr(1, Desc, "=", CompareMethod.Binary) - 1)
                        Value = Mid(Desc, InStr(1, Desc, "=", CompareMethod.Binary) + 1)
                        Select Case Param
                            Case "ExDbConnStr"
                                'Param is DB Connect string"
                                ExConnstring = Value
                            ' May appear several times. Each line adds one database in file order,
                            ' which fixes its dbidx.
                            Case "WbDbConnStr"
                                'Param is DB Connect string"
                                If WbConn Is Nothing Then
                                    ReDim WbConn(0)
                                Else
                                    ReDim Preserve WbConn(UBound(WbConn) + 1)
                                End If
                                WbConn(UBound(WbConn)).ConnString = Value
                            Case "TimerInterval"
                                ' Assigned from text by implicit conversion; non-numeric text
                                ' throws and ends the process through the Catch below.
                                tmrInterval = Value
                            Case "CleanUpInterVal"
                                CleanUpInterval = Value
                            Case "DebugLevel"
                                DebugLevel = Value
                            Case "CDOLibrary"
                                CdoLibrary = Value
                                ' The path must name an existing file, otherwise the process ends
                                ' here.
                                If Not System.IO.File.Exists(CdoLibrary) Then
                                    Call WriteLog("690 CDO NOT Installed")
                                    MsgBox("CDO NOT Installed")
                                    End
                                End If
                        End Select
                    End If
                End While
            Catch ex As Exception
                Call WriteLog("573 Error reading config file", ex)
                End
            End Try
            FileClose(1)

            ' A config file without any CDOLibrary line also ends the process.
            If Len(CdoLibrary) = 0 Then
                Call WriteLog("707 'CDOLibrary' not in config file")
                MsgBox("'CDOLibrary' not in config file")
                End
            End If

            ' On failure the timer is never created, so no passes run; the reason is already in
            ' the log.
            If Not GetSysParms() Then
                Exit Sub
            End If

            If Not InitCalUser() Then
                Exit Sub
            End If

            ' Created only after CalUser is built, so the first pass finds users in place;
            ' assigning the WithEvents field attaches tmr_Elapsed.
            tmr = New System.Timers.Timer
            tmr.Interval = 1000 * tmrInterval
            tmr.Enabled = True

        Catch ex As Exception
            Call WriteLog("585 Unable to open config file", ex)
            End
        End Try


        Call WriteLog("Data initialize", , 2)


    End Sub

    ''' <summary>
    ''' Reads one user's appointments in the scan window and queues one wbExchangeSyncIn row per
    ''' matching attendee for SyncExData to consume. It then calls mseInsertTask in the task
    ''' database for the same user and window. With createonly set, it only makes sure the user has
    ''' a slot.
    ''' </summary>
    Private Sub ScanUser(ByVal dbidx As Integer, ByVal Resid As Integer, Optional ByVal createonly As Boolean = False, Optional ByVal StartDate As Date = #1900-01-01#)

        Dim UserId As Integer
        Dim UserRs As ADODB.Recordset
        Dim n As Integer

        ' A user missing here, for example after CleanUpUser freed the slot, is loaded again from
        ' the database below.
        UserId = GetUserIdxByResId(dbidx, Resid)
        If DebugLevel > 20 Then
            Call WriteLog("TUS : Scanning user " & Resid & " Uidx " & UserId)
        End If

        If UserId < 0 Or createonly Then

            Try
                UserRs = New ADODB.Recordset
                UserRs.Open("SELECT Ress.Email FROM   RessMedarb        INNER JOIN Ress              ON   Ress.RessId = RessMedarb.MedarbRessId              AND  Ress.Email IS NOT NULL WHERE  ExternalCalenderSync = 1 AND    MedarbRessId = " & Resid.ToString, WbConn(dbidx).Conn)
                If Not UserRs.EOF Then
                    For n = 0 To UBound(CalUser)
                        ' Reuses the first slot freed by CleanUpUser (ResId -1); when none is free
                        ' and UserId is still -1, the array grows by one.
                        If CalUser(n).ResId < 0 Then
                            UserId = n
                            Exit For
                        End If
                    Next
                    If UserId < 0 Then
                        ReDim Preserve CalUser(UBound(CalUser) + 1)
                        UserId = UBound(CalUser)
                    End If
                    With CalUser(UserId)
                        .ResId = Resid
                        .ConnId = dbidx
                        .eMailAlias = IIf(InStr(1, UserRs.Fields(0).Value, "@", CompareMethod.Binary) > 0, _
                                                    Mid(UserRs.Fields(0).Value, 1, InStr(1, UserRs.Fields(0).Value, "@", CompareMethod.Binary) - 1), _
                                                    UserRs.Fields(0).Value)
                    End With
                Else
                    ' There is no flagged user with this resource id, so nothing is scanned and no
                    ' tasks are queued.
                    Call WriteLog("626 Invalid resource id supplied for scan: " & Resid.ToString)
                    UserRs.Close()
                    Exit Sub
                End If

                UserRs.Close()
                UserRs = Nothing

            Catch ex As Exception
                Call WriteLog("633 Unable to initialise user: " & Resid.ToString, ex)
                Exit Sub
            End Try

            Try
                Dim prs As New CDO.PersonClass
                ' Actually next statement just to register user???
                prs.DataSource.Open("mailto:" & CalUser(UserId).eMailAlias & "@" & WbConn(CalUser(UserId).ConnId).pDomainName)
                Dim mlb As CDO.IMailbox = prs.GetInterface("IMailbox")
                Dim strCmd As String = ""
                Dim reserror As Integer

                reserror = Shell(strCmd, AppWinStyle.Hide, True, 10000)
                If reserror <> 0 Then
                    Call WriteLog("648 Failed to register event: " & strCmd)
                Else
                    Call WriteLog("650 Added event: " & strCmd)
                End If
                prs = Nothing
                mlb = Nothing
            Catch ex As Exception

            End Try

        End If

        ' createonly stops here, before any calendar or task-database work. Request type 1 in
        ' SyncWbData uses it to load every user before the full scans.
        If createonly Then
            Exit Sub
        End If

        Try


            If DebugLevel > 20 Then
                Call WriteLog("TUS : Init Scanning user " & Resid & " Uidx " & UserId)
            End If

            ' Opening the person by mail address gives access to the mailbox, whose Calendar
            ' property is the URL of the calendar folder.
            Dim prs As New CDO.PersonClass
            ' Actually next statement just to register user???
            prs.DataSource.Open("mailto:" & CalUser(UserId).eMailAlias & "@" & WbConn(CalUser(UserId).ConnId).pDomainName)
            Dim mlb As CDO.IMailbox = prs.GetInterface("IMailbox")

            'Open the user's calendar folder as an ADODB record.
            Dim rstTemp As New ADODB.Record

            ' Opening the folder as a record provides the connection that the search below runs
            ' on.
            rstTemp.Open(mlb.Calendar)

            'Create another ADODB recordset, rstWork. We'll use this to read the appointments in the calendar on certain dates.
            Dim rstWork As New ADODB.Recordset

            Dim EndScanDate As String
            ' The default StartDate means the window starts pScanBackDays before today.
            If Not StartDate = #1900-01-01# Then
                EndScanDate = Format(StartDate, "yyyy-MM-dd")
            Else
                EndScanDate = Format(DateAdd(DateInterval.Day, -WbConn(CalUser(UserId).ConnId).pScanBackDays, Now), "yyyy-MM-dd")
            End If
            If DebugLevel > 20 Then
                Call WriteLog("TUS : Init Access to Exchange")
                Call WriteLog("TUS : End " & EndScanDate)
                Call WriteLog("TUS : Fra " & Format(DateAdd(DateInterval.Day, WbConn(CalUser(UserId).ConnId).pScanForwardDays, Now), "yyyy-MM-dd"))
            End If

            'Assign the active connection of the rstTemp record as the active connection of rstWork.
            rstWork.ActiveConnection = rstTemp.ActiveConnection

            ' The search below takes appointments that overlap the window: those ending on or
            ' after its start and starting on or before today plus pScanForwardDays. With 7 days
            ' back and 30 forward, an item that ended 8 days ago is left out, while one that
            ' starts in 29 days is read.
            If DebugLevel > 20 Then
                Call WriteLog("TUS : Init Connection to Exchange")
            End If

            ' SQL search must select Subject, dates and urn:schemas:calendar:uid which is used when return URL
            rstWork.Open("SELECT ""urn:schemas:calendar:dtend"",         " _
                        & """urn:schemas:mailheader:subject"",        " _
                        & """urn:schemas:calendar:dtstart"",        " _
                        & """urn:schemas:calendar:uid"",        " _
                        & """urn:schemas:calendar:busystatus"",        " _
                        & """urn:schemas:calendar:alldayevent"",        " _
                        & """urn:schemas:httpmail:priority"",        " _
                        & """http://schemas.microsoft.com/exchange/sensitivity"",        " _
                        & """urn:schemas:httpmail:textdescription"",        " _
                        & """http://schemas.microsoft.com/exchange/permanenturl"" FROM   scope('shallow traversal of """ & mlb.Calendar & """') WHERE  ""urn:schemas:calendar:dtend"" >= '" & EndScanDate & "' AND    ""urn:schemas:calendar:dtstart"" <= '" & Format(DateAdd(DateInterval.Day, WbConn(CalUser(UserId).ConnId).pScanForwardDays, Now), "yyyy-MM-dd") & "' ")

            ' Only the folder's connection is needed from here on.
            prs = Nothing
            mlb = Nothing

            If DebugLevel > 20 Then
                Call WriteLog("TUS : Init Access to Exchange - completed")
            End If

            ' With no appointments, no queue rows are written and the appointment database is not
            ' touched.
            If Not rstWork.EOF Then

                If DebugLevel > 20 Then
                    Call WriteLog("TUS : Init Access to Workbook ")
                End If

                Dim wbiRs As New ADODB.Recordset
                wbiRs.CursorLocation = 3 'ADODB.CursorLocationEnum.adUseClient

                If DebugLevel > 20 Then
                    Call WriteLog("TUS : Init Access to Workbook - IN PROGRESS")
                End If

                ' Opens the whole wbExchangeSyncIn table for adding rows. ExConn is used directly
                ' here, not through OpenExConn.
                wbiRs.Open("wbExchangeSyncIn", ExConn, 1, 2, 2)  'CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockPessimistic, CommandTypeEnum.adCmdTable


                If DebugLevel > 20 Then
                    Call WriteLog("TUS : Init Access to Workbook - completed")
                End If


                While Not rstWork.EOF
                    Dim rstMeeting As CDO.Appointment
                    Try
                        rstMeeting = New CDO.Appointment
                        ' Each appointment is reopened by its permanent URL as a CDO appointment
                        ' so that its attendee list can be read.
                        rstMeeting.DataSource.Open(rstWork.Fields("http://schemas.microsoft.com/exchange/permanenturl").Value)
                        If DebugLevel > 20 Then
                            Call WriteLog(rstWork.Fields("urn:schemas:mailheader:subject").Value & " - " & rstWork.Fields("urn:schemas:calendar:dtstart").Value)
                        End If
                        With rstMeeting
                            Dim i, AtdCount As Integer
                            Dim uidx As Integer
                            AtdCount = .Attendees.Count
                            ' The attendee collection is 1-based.
                            For i = 1 To AtdCount
                                Try
                                    Dim Atd As CDO.Attendee
                                    Dim at As Integer
                                    Dim Alias1, WbParm As String
                                    Dim insert As Boolean
                                    Dim d As Integer

                                    Atd = .Attendees(i)

                                    ' Get alias
                                    at = InStr(1, Atd.Address, "@", CompareMethod.Text)
                                    If at > 0 Then

                                        Alias1 = Mid(Atd.Address, 1, at - 1)
                                        ' Drops a leading "MAILTO:" of 7 characters, so
                                        ' "MAILTO:ab" becomes "ab".
                                        If InStr(1, Alias1, "MAILTO:") > 0 Then Alias1 = Mid(Alias1, 8)

                                        WbParm = Mid(Atd.Address, at + 1)

                                        insert = False

                                        If DebugLevel > 20 Then
                                            Call WriteLog("758 Insert/update-" & rstMeeting.Subject)
                                        End If

                                        ' Only the first WbConn entry whose domain equals the
                                        ' address's domain is searched for the alias; the Exit For
                                        ' below stops there whether or not the user was found.
                                        For d = 0 To UBound(WbConn)

                                            If String.Compare(WbParm, WbConn(d).pDomainName, True) = 0 Then
                                                For uidx = 0 To UBound(CalUser)
                                                    If CalUser(uidx).ConnId = d AndAlso String.Compare(CalUser(uidx).eMailAlias, Alias1, True) = 0 Then
                                                        insert = True
                                                        Exit For
                                                    End If
                                                Next
                                                Exit For
                                            End If
                                        Next

                                        If insert Then

                                            ' One row is written per synced attendee, so an
                                            ' appointment shared by two synced users is queued
                                            ' twice, each with its own Alias. Status 0 and IsNew 1
                                            ' let SyncExData pick the row up as an item to insert
                                            ' or update.
                                            wbiRs.AddNew()
                                            wbiRs.Fields("Status").Value = 0
                                            wbiRs.Fields("IsDelete").Value = 0
                                            wbiRs.Fields("IsNew").Value = 1
                                            wbiRs.Fields("UID").Value = rstWork.Fields("urn:schemas:calendar:uid").Value
                                            wbiRs.Fields("Subject").Value = .Subject
                                            wbiRs.Fields("StartDate").Value = rstWork.Fields("urn:schemas:calendar:dtstart").Value
                                            wbiRs.Fields("Sensitivity").Value = rstWork.Fields("http://schemas.microsoft.com/exchange/sensitivity").Value
                                            wbiRs.Fields("EndDate").Value = rstWork.Fields("urn:schemas:calendar:dtend").Value
                                            wbiRs.Fields("Content").Value = rstWork.Fields("urn:schemas:httpmail:textdescription").Value
                                            wbiRs.Fields("Priority").Value = rstWork.Fields("urn:schemas:httpmail:priority").Value
                                            wbiRs.Fields("Alias").Value = Alias1
                                            wbiRs.Fields("URL").Value = rstWork.Fields("http://schemas.microsoft.com/exchange/permanenturl").Value
                                            wbiRs.Fields("Origin").Value = "UserScan"
                                            wbiRs.Update()
                                        End If
                                    End If

                                    Atd = Nothing

                                Catch exx As Exception
                                    ' A failing attendee is logged, and the remaining attendees
                                    ' are still processed.
                                    Call WriteLog("769 Could not insert ins/upd record in database, attendee resid: " & Resid, exx)
                                End Try
                            Next
                        End With
                        rstMeeting = Nothing
                    Catch ex As Exception
                        Call WriteLog("767 Could not access attendee " & rstWork.Fields("urn:schemas:mailheader:subject").Value, ex)
                    End Try
                    rstWork.MoveNext()

                End While
                wbiRs.Close()
                wbiRs = Nothing
            End If

            rstWork.Close()
            rstWork = Nothing
            rstTemp.Close()

        Catch ex As Exception
            Call WriteLog("778 Unable to scan Exchange appointments for " & Resid, ex)
        End Try

        ' MSE calender scan
        Dim DaysBack As String, DaysForward As String, ScanFromDate As String

        ' This step has its own Try, so it runs even when the calendar scan above failed.
        Try

            DaysForward = WbConn(dbidx).pScanForwardDays.ToString
            DaysBack = WbConn(dbidx).pScanBackDays.ToString

            If Not StartDate = #1900-01-01# Then
                ScanFromDate = "'" & Format(StartDate, "yyyy-MM-dd") & "'"
            Else
                ScanFromDate = Format(DateAdd(DateInterval.Day, -WbConn(CalUser(UserId).ConnId).pScanBackDays, Now), "yyyy-MM-dd")
            End If

            If DebugLevel > 20 Then
                Call WriteLog("850 InsertTask - User id: " & CalUser(UserId).ResId & " pScanFoewardDays: " & DaysForward & " scanFromDate:" & ScanFromDate)
            End If


            Call ExecSp(WbConn(dbidx).Conn, "mseInsertTask", CalUser(UserId).ResId, DaysForward, ScanFromDate)


        Catch ex As Exception
            Call WriteLog("804 Unable to insert MSE Tasks", ex)
        End Try

        If DebugLevel > 20 Then
            Call WriteLog("TUS : End Scanning user ")
        End If

    End Sub

    Private Sub OnStop()


    End Sub


    ''' <summary>
    ''' Consumes the wbExchangeSyncIn rows with Status 0. Each row's alias is mapped to a user; a
    ''' delete calls mseDelTask, and any other row calls mseInsUpdTask with its times converted to
    ''' local time. Every row reached is then set to Status 1.
    ''' </summary>
    Private Sub SyncExData()
        Dim rs As New ADODB.Recordset

        Dim eMailAlias As String

        Dim FieldName As String
        Dim AppDate As Date
        Dim IsDelete As Boolean
        Dim IsNew As Boolean

        Dim uid As String, URL As String
        Dim Subject As String
        Dim dbidx As Integer, userid As Integer

        Try
            If Not OpenExConn() Is Nothing Then
                FieldName = ""
                If DebugLevel > 20 Then
                    Call WriteLog("SyncExData")
                End If
                ' 2 and 1 select pessimistic locking and a text command; the dynamic cursor lets
                ' Status be written back row by row.
                rs.Open("SELECT * FROM wbExchangeSyncIn WHERE Status = 0", ExConn, ADODB.CursorTypeEnum.adOpenDynamic, 2, 1) 'LockTypeEnum.adLockPessimistic, CommandTypeEnum.adCmdText
                While Not rs.EOF
                    uid = ""
                    Subject = ""
                    Try
                        ' FieldName follows the column being read, so the error log names the one
                        ' that failed; a NULL UID, for example, makes the log name UID.
                        FieldName = "Created"
                        AppDate = rs.Fields("Created").Value
                        FieldName = "IsDelete"
                        IsDelete = rs.Fields("IsDelete").Value
                        FieldName = "IsNew"
                        IsNew = rs.Fields("IsNew").Value
                        FieldName = "Alias"
                        eMailAlias = rs.Fields("Alias").Value
                        FieldName = "UID"
                        uid = rs.Fields("Uid").Value
                        FieldName = "URL"
                        URL = rs.Fields("Url").Value
                        FieldName = "Subject"
                        If Not IsDBNull(rs.Fields("Subject").Value) Then
                            Subject = rs.Fields("Subject").Value
                        End If

                        ' Sørg ved at sende problem record som forsøges slettet selvom det ikke er oprettet!!!!

                        Call GetUserIdxCrossDb(eMailAlias, dbidx, userid)
                        ' A row is acted on only when the cross-database lookup finds the alias
                        ' and the subject lacks that database's pWorkBookTag. Tagged items were
                        ' created from tasks by SyncWbData, so they are not sent back as tasks.
                        If dbidx >= 0 AndAlso InStr(1, Subject, WbConn(dbidx).pWorkBookTag, CompareMethod.Binary) = 0 Then
                            If IsDelete Then
                                Try
                                    ' A delete removes the task linked to this user and UID, then
                                    ' jumps straight to the status update.
                                    Call ExecSp(WbConn(dbidx).Conn, "mseDelTask", CalUser(userid).ResId, uid)
                                    Call WriteLog("892 WorkBook task deleted: " & URL, , 5)
                                Catch ex As Exception
                                    Call WriteLog("894 Could not delete task", ex)
                                End Try
                                GoTo ignore
                            End If

                            ' First InsertUpdate URL so we make sure it in not updated twice by insert from user search and insert from scan

                            Dim cAppdate As Date
                            Dim cEndDate As Date
                            Dim cSensitivity As Integer
                            Dim cContent As String
                            Dim cPriority As Integer

                            ' Insert new record


                            With TimeZone.CurrentTimeZone
                                ' Start and end are passed through the current time zone's
                                ' ToLocalTime before they are stored.
                                FieldName = "StartDate"
                                cAppdate = .ToLocalTime(rs.Fields("StartDate").Value)
                                FieldName = "Sensitivity"
                                cSensitivity = rs.Fields("Sensitivity").Value
                                FieldName = "EndDate"
                                cEndDate = .ToLocalTime(rs.Fields("EndDate").Value)
                                FieldName = "Priority"
                                ' Priority stays 1 when the column cannot be read as an integer,
                                ' for example when it is NULL.
                                cPriority = 1
                                Try
                                    cPriority = rs.Fields("Priority").Value
                                Catch exx As Exception
                                    ' If nothing then just skip since not mandatory

                                End Try
                                FieldName = "Content"
                                cContent = ""
                                Try
                                    ' Reads at most MaxContentSize of the description; any error
                                    ' leaves cContent empty.
                                    cContent = rs.Fields("Content").GetChunk(MaxContentSize).ToString()
                                Catch ext As Exception
                                    ' Content may be null
                                End Try

                            End With

                            If DebugLevel > 20 Then
                                Call WriteLog("mseInsUpdTask" & Subject)
                            End If
                            Try
                                Call ExecSp(WbConn(dbidx).Conn, "mseInsUpdTask", CalUser(userid).ResId, uid, URL, Subject, cAppdate, cEndDate, cSensitivity, cPriority, _
                                                                   cContent)
                            Catch exx As Exception
                                Call WriteLog("926 Could not insert/update task", exx)
                            End Try
                        End If
                    Catch ex As Exception
                        Call WriteLog("931 Value error on column: " & FieldName, ex)
                    End Try
' Every row reaching this point, whether processed, skipped or failed, is marked Status 1 and is
' not read again by later passes.
ignore:
                    ' Update status
                    Try
                        rs.Fields("Status").Value = 1
                        rs.Update()
                    Catch ex As Exception
                        Call WriteLog("940 Could not update status on exchange appointment record", ex)
                    End Try
                    rs.MoveNext()
                End While
                rs.Close()
                rs = Nothing
            End If
        Catch ex As Exception
            ' Dropping the connection makes the next OpenExConn build a new one.
            ExConn = Nothing
            Call WriteLog("951 Failed to retrieve data from appointment database", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Undoes the sync for one user for dates before StartDate; the default lies far in the future,
    ''' so it covers all dates. It deletes the user's tasks through mseDelUser, removes tagged
    ''' appointments from the calendar and clears task links. Unless told otherwise it also
    ''' deregisters the calendar event and frees the slot.
    ''' </summary>
    Private Sub CleanUpUser(ByVal dbidx As Integer, ByVal ResId As Integer, Optional ByVal nodelete As Boolean = False, Optional ByVal NoDeReg As Boolean = False, Optional ByVal StartDate As Date = #2100-01-01#)

        Dim userid As Integer

        userid = GetUserIdxByResId(dbidx, ResId)

        ' A user without a slot in this database is ignored entirely.
        If userid >= 0 Then
            ' MSE Should be deleted here!
            Try
                Call ExecSp(WbConn(dbidx).Conn, "mseDelUser", ResId)
            Catch ex As Exception
                Call WriteLog("963 Error deleting user Exchange tasks", ex)
                ' If the task-side delete fails, nothing in the calendar or in TaskRes is touched.
                Exit Sub
            End Try

            Try

                Dim prs As New CDO.PersonClass
                Dim mlb As CDO.IMailbox
                Dim rst As ADODB.Record
                Dim rstM As ADODB.Recordset


                prs.DataSource.Open("mailto:" & CalUser(userid).eMailAlias & "@" & WbConn(CalUser(userid).ConnId).pDomainName)
                mlb = prs.GetInterface("IMailbox")

                ' Delete the task events (subject carries the WorkBook tag)

                'Open the user's calendar folder as an ADODB record.
                rst = New ADODB.Record

                rst.Open(mlb.Calendar)

                rstM = New ADODB.Recordset

                rstM.ActiveConnection = rst.ActiveConnection

                ' The search below lists appointments starting before StartDate. Only those whose
                ' subject contains pWorkBookTag, that is items made from tasks, are deleted, so
                ' the user's own appointments stay.
                Call WriteLog("start - clean")

                rstM.Open("SELECT ""urn:schemas:mailheader:subject"" FROM   scope('shallow traversal of """ & mlb.Calendar & """') WHERE  ""urn:schemas:calendar:dtstart"" < '" & Format(StartDate, "yyyy-MM-dd") & "' ")

                prs = Nothing
                mlb = Nothing

                If Not rstM.EOF Then
                    Dim Subject As String
                    While Not rstM.EOF
                        If DebugLevel > 20 Then
                            Call WriteLog("TUS cleaning")
                        End If
                        If Len(rstM.Fields(0).Value) > 1 Then
                            Subject = rstM.Fields(0).Value
                        Else
                            Subject = "no subject"
                        End If

                        If Not IsDBNull(rstM.Fields(0).Value) Then
                            If InStr(1, rstM.Fields(0).Value, WbConn(dbidx).pWorkBookTag, CompareMethod.Binary) > 0 Then
                                ' After Delete the cursor still sits on the deleted row, so the
                                ' MoveNext below advances to the next one.
                                rstM.Delete()
                            End If
                        End If

                        If Not rstM.EOF Then rstM.MoveNext()

                    End While
                End If

                rstM.Close()
                rstM = Nothing
            Catch ex As Exception
                Call WriteLog("1003 Error Could not open user calendar:", ex)
            End Try

            Try
                Dim strSql As String
                ' Clears the appointment UID and URL on this user's task rows that start before
                ' StartDate and still carry a link, so none of them points at the removed items
                ' any longer.
                strSql = "UPDATE TaskRes " & _
                        "SET    MseUID = NULL, " & _
                        "       MseURL = NULL " & _
                        "FROM   TaskRes " & _
                        "       INNER JOIN Task " & _
                        "           ON  Task.TaskId = TaskRes.TaskId " & _
                        "           AND Task.StartDate < '" & Format(StartDate, "yyyy-MM-dd") & "' " & _
                        "WHERE  ResId = " & ResId.ToString & _
                        " AND    ( MseUID IS NOT NULL OR MseURL IS NOT NULL ) "

                WbConn(dbidx).Conn.Execute(strSql, , 1)

            Catch ex As Exception
                Call WriteLog("1020 Unable to reset URL/UID on user tasks - (" & ResId & ")", ex)
            End Try

            If Not NoDeReg Then
                Try
                    Dim prs As New CDO.PersonClass ' A person object corresponds to a specific-mailbox.
                    Dim mlb As CDO.IMailbox  ' The IMailbox interface corresponds to the mailbox itself, and we use it later in this code to open a calendar to read appointments.
                    Dim strCmd As String
                    Dim reserror As Integer

                    prs.DataSource.Open("mailto:" & CalUser(userid).eMailAlias & "@" & WbConn(CalUser(userid).ConnId).pDomainName)
                    mlb = prs.GetInterface("IMailbox")
                    ' Runs regevent.vbs through cscript to delete the event registration named
                    ' WorkBookEventItem1 in the calendar folder; with Wait set, Shell blocks for
                    ' at most 10 seconds.
                    strCmd = "cscript regevent.vbs delete """ & mlb.Calendar & "/WorkBookEventItem1"""

                    reserror = Shell(strCmd, AppWinStyle.Hide, True, 10000)
                    prs = Nothing
                    mlb = Nothing
                Catch ex As Exception
                    Call WriteLog("1041 Failed to de-registe event", ex)
                End Try
            End If

            ' A freed slot has ConnId and ResId -1, so no lookup by database finds it, and
            ' ScanUser can reuse it.
            If Not nodelete Then
                CalUser(userid).ConnId = -1
                CalUser(userid).ResId = -1
                CalUser(userid).eMailAlias = ""
            End If

        End If

    End Sub


    ''' <summary>
    ''' Processes one task database. If its Closesystem setting is 1 the whole process stops;
    ''' otherwise each MseTask request with status 0 is handled by its MseTaskType and then marked
    ''' handled. The types are: 0 clean up and rescan a user, 1 reload and rescan all users, 2 clean
    ''' up a user, 3 delete an appointment, 4 scan a user, 5 create or update a task's appointment,
    ''' 6 full scan.
    ''' </summary>
    Private Sub SyncWbData(ByVal Idx As Integer)

        Dim StartTime As Date
        Dim rs As ADODB.Recordset
        Dim Uid, Url As String
        Dim Subject, TaskBody As String
        Dim EndTime As Date
        Dim Msg As String
        Dim userid As Integer
        Dim error2 As Long
        Dim StartScanTime, EndScanTime As Date

        Try
            Msg = ""
            error2 = ExecSp(WbConn(Idx).Conn, "SysValGet", "Closesystem", Msg)
            ' End terminates the process at once, skipping the rest of the pass and the other
            ' databases.
            If error2 = 0 AndAlso Msg = "1" Then
                End
            End If
        Catch ex As Exception
            ' Dropping the connection makes the next OpenWbConn build a new one.
            WbConn(Idx).Conn = Nothing
            Call WriteLog("1127 Could not access Systabel", ex)
        End Try

        ' SQL2000 change - lacked OpType on open
        Try

            rs = New ADODB.Recordset
            ' 3 and 1 select optimistic locking and a text command. Changed fields are saved by
            ' ADO when the cursor moves to the next row.
            rs.Open("SELECT * FROM MseTask WHERE MseTaskStatus = 0", WbConn(Idx).Conn, ADODB.CursorTypeEnum.adOpenDynamic, 3, 1)  'LockTypeEnum.adLockOptimistic, cmdText

            Uid = ""
            Url = ""
            Subject = ""
            TaskBody = ""

            While Not rs.EOF

                Select Case rs.Fields("MseTaskType").Value 'TaskAction
                    Case 0
                        ' Should be scanned

                        If DebugLevel > 20 Then
                            Call WriteLog("TUS : Rescan User " & rs.Fields("ResId").Value)
                        End If
                        ' Type 0 first cleans up an existing user, which also frees the slot;
                        ' ScanUser then reloads the user and rescans the whole window.
                        userid = GetUserIdxByResId(Idx, rs.Fields("ResId").Value)
                        If userid >= 0 Then
                            Call CleanUpUser(Idx, rs.Fields("ResId").Value)
                        End If
                        Call ScanUser(Idx, rs.Fields("ResId").Value)

                    Case 1
                        If DebugLevel > 20 Then
                            Call WriteLog("TUS : Rescan all")
                        End If
                        ' Type 1 rebuilds CalUser, gives every user of this database a createonly
                        ' pass, and then runs a full scan of each.
                        InitCalUser()
                        If Not IsNothing(CalUser) Then
                            For userid = 0 To UBound(CalUser)
                                If CalUser(userid).ConnId = Idx Then
                                    Call ScanUser(Idx, CalUser(userid).ResId, True)
                                End If
                            Next
                            For userid = 0 To UBound(CalUser)
                                If CalUser(userid).ConnId = Idx Then
                                    Call ScanUser(Idx, CalUser(userid).ResId)
                                End If
                            Next
                        End If


                    Case 2
                        If DebugLevel > 20 Then
                            Call WriteLog("TUS : Clean User")
                        End If

                        ' Type 2 removes tagged appointments, links and the event registration for
                        ' all dates and frees the slot, without rescanning.
                        Call CleanUpUser(Idx, rs.Fields("ResId").Value, , , #2100-01-01#)

                    Case 3

                        If DebugLevel > 20 Then
                            Call WriteLog("TUS : Delete appointment")
                        End If

                        userid = GetUserIdxByResId(Idx, rs.Fields("ResId").Value)

                        ' Type 3 needs both a UID and a URL on the request. Value.ToString turns a
                        ' NULL into an empty string, and Exit Select leaves only the status
                        ' update.
                        If rs.Fields("MseUID").Value.ToString <> "" And rs.Fields("MseURL").Value.ToString <> "" Then
                            Uid = rs.Fields("MseUID").Value
                            Url = rs.Fields("MseURL").Value

                        Else
                            ' Retrieve from DB!!!!

                            Call WriteLog("1102 Unable to retrieve UID/URL from task record - (" & rs.Fields("ResId").Value & ")")

                            Exit Select
                        End If

                        Try
                            Dim rstTemp As New ADODB.Record
                            Try
                                ' 3 opens the item for reading and writing, and the item is
                                ' deleted only while it still carries the request's UID.
                                rstTemp.Open(Url, , 3)
                                If rstTemp.Fields("urn:schemas:calendar:uid").Value = Uid Then
                                    Try
                                        rstTemp.DeleteRecord("", False)
                                        Call WriteLog("1114 Appointment deleted: " & Url, , 5)
                                    Catch exx As Exception
                                        Call WriteLog("1106 Could not delete appointment - (" & rs.Fields("ResId").Value & ")", exx)
                                    End Try
                                Else
                                    ' Throw new error
                                    Throw New Exception("Dummy")
                                End If
                            Catch ex As Exception
                                ' Cannot open record, alias or by url .....
                                ' Find it from UID

                                Dim rstM As ADODB.Recordset
                                ' This is the fallback when the URL fails or points to another
                                ' item: the user's calendar is searched by UID and the first match
                                ' is deleted. Doubling the quotes keeps the UID a single literal
                                ' in the search text.
                                Dim prs As New CDO.PersonClass ' A person object corresponds to a specific-mailbox.
                                Dim mlb As CDO.IMailbox  ' The IMailbox interface corresponds to the mailbox itself, and we use it later in this code to open a calendar to read appointments.

                                prs.DataSource.Open("mailto:" & CalUser(userid).eMailAlias & "@" & WbConn(CalUser(userid).ConnId).pDomainName)
                                mlb = prs.GetInterface("IMailbox")

                                'Open the user's calendar folder as an ADODB record.
                                Dim rstCal As New ADODB.Record

                                rstCal.Open(mlb.Calendar)

                                rstM = New ADODB.Recordset

                                rstM.ActiveConnection = rstCal.ActiveConnection

                                rstCal.Close()
                                rstCal = Nothing

                                Try

                                    rstM.Open("SELECT * FROM   scope('shallow traversal of """ & mlb.Calendar & """') WHERE  ""urn:schemas:calendar:uid"" = '" & Replace(Uid, "'", "''") & "' ")

                                    If Not rstM.EOF Then

                                        Try
                                            rstM.Delete()
                                        Catch exx As Exception
                                            Call WriteLog("1145 Could not delete appointment found by UID - (" & rs.Fields("ResId").Value & ")", exx)
                                            Exit Select
                                        End Try

                                    End If

                                Catch exx As Exception
                                    Call WriteLog("1151 Could not search calendar folder for UID - (" & rs.Fields("ResId").Value & ")", exx)
                                    Exit Select
                                Finally
                                    ' Also runs when Exit Select leaves the Try, so the search
                                    ' recordset is closed on those paths too.
                                    rstM.Close()
                                    rstCal = Nothing
                                End Try
                                prs = Nothing
                                mlb = Nothing

                            End Try
                        Catch exf As Exception
                            Call WriteLog("1163 Could not find/delete appointment - (" & rs.Fields("ResId").Value & ")", exf)
                        End Try

                    Case 4
                        If DebugLevel > 20 Then
                            Call WriteLog("TUS : Scan user")
                        End If

                        ' Type 4 is a plain scan of the user, without the cleanup that type 0 does
                        ' first.
                        userid = GetUserIdxByResId(Idx, rs.Fields("ResId").Value)

                        ' read user tasks and scan user

                        Call ScanUser(Idx, rs.Fields("ResId").Value)

                    Case 5

                        ' Type 5 needs a loaded user; without one, the request is only marked
                        ' handled.
                        userid = GetUserIdxByResId(Idx, rs.Fields("ResId").Value)
                        If userid < 0 Then
                            Exit Select
                        End If


                        Dim Done As Boolean
                        Done = False
                        Try

                            ' Modify if existing or insert if new

                            Uid = "" : Url = "" : Subject = ""
                            StartTime = Date.MinValue : EndTime = Date.MinValue
                            TaskBody = "2"   ' If text is lost. 2=default busy

                            ' Every output starts as a non-Nothing value, because ExecSp binds and
                            ' copies back only such arguments. A NULL Subject comes back as
                            ' Nothing and ends the request.
                            Call ExecSp(WbConn(Idx).Conn, "MseGetTaskInfo", rs.Fields("ResId").Value, rs.Fields("TaskId").Value, Uid, Url, Subject, StartTime, EndTime, TaskBody)

                            If Subject Is Nothing Then
                                Exit Select
                            End If
                            ' The tag marks the appointment as made from a task, so SyncExData
                            ' skips it when a scan queues it again, and CleanUpUser can find and
                            ' delete it.
                            Subject = Subject & " " & WbConn(Idx).pWorkBookTag

                        Catch ex As Exception
                            Call WriteLog("1186 Unable to retrieve task info (Insert/update)", ex)
                            Exit Select
                        End Try

                        ' Added - the user may not be defined with calendar Exchange
                        Dim cUrl As String
                        Try
                            Dim prs As New CDO.PersonClass
                            Dim mlb As CDO.IMailbox

                            prs.DataSource.Open("mailto:" & CalUser(userid).eMailAlias & "@" & WbConn(CalUser(userid).ConnId).pDomainName)
                            mlb = prs.GetInterface("IMailbox")
                            cUrl = mlb.Calendar
                            prs = Nothing
                            mlb = Nothing

                            ' An empty calendar URL means the mailbox has no usable calendar. It
                            ' is logged only once per user, and this time also to the database log
                            ' of this Idx.
                            If Len(cUrl) = 0 Then
                                If Not CalUser(userid).ConnectionError Then
                                    Call WriteLog("1194 Unable to access users Imailbox (" & CalUser(userid).eMailAlias & "@" & _
                                            WbConn(CalUser(userid).ConnId).pDomainName & ")", , , Idx)
                                    CalUser(userid).ConnectionError = True
                                End If
                                Exit Select
                            End If

                        Catch ex As Exception
                            Call WriteLog("1199 Unable to open users mailbox (" & CalUser(userid).eMailAlias & "@" & _
                                        WbConn(CalUser(userid).ConnId).pDomainName & ")", ex)
                            Exit Select
                        End Try


                        ' With a stored UID the existing item is updated in place; only when no
                        ' item with that UID is found is a new one created below.
                        If Not Uid Is Nothing Then
                            If Len(Uid) > 0 Then
                                ' UID present
                                Try
                                    Dim rstMeeting As CDO.Appointment

                                    rstMeeting = New CDO.Appointment
                                    Dim wasOpen As Boolean
                                    Try
                                        wasOpen = False
                                        ' Opened read-write so the changed fields can be saved.
                                        rstMeeting.DataSource.Open(Url, , 3, , 0)
                                        ' Changes are saved only when the item at the stored URL
                                        ' still has the task's UID. Another item there counts as
                                        ' not found.
                                        If rstMeeting.Fields("urn:schemas:calendar:uid").Value = Uid Then
                                            wasOpen = True
                                            rstMeeting.Subject = Subject
                                            rstMeeting.StartTime = StartTime
                                            rstMeeting.EndTime = EndTime
                                            rstMeeting.TextBody = TaskBody
                                            rstMeeting.DataSource.Save()
                                        Else
                                            Throw New Exception("Item at URL has another UID")
                                        End If

                                    Catch exx As Exception
                                        ' An item that was found but failed to save is logged and
                                        ' still counted as done, so no second appointment is
                                        ' created. An item that was not found goes on to the UID
                                        ' search.
                                        If wasOpen Then
                                            Call WriteLog("1220 Unable to modify appointment", exx)
                                            Call WriteLog("1220 Task: " & rs.Fields("TaskId").Value.ToString & ", Res: " & rs.Fields("ResId").Value.ToString & ")")
                                            Call WriteLog("1220 URL" & Url)
                                            Call WriteLog("1220 Uidx, Subject " & userid.ToString & Subject)
                                        Else
                                            Call WriteLog("1220 Task not found in calander " & rs.Fields("TaskId").Value.ToString & " - " & Subject, exx)
                                            ' The Catch below searches the calendar for the UID.
                                            Throw
                                        End If

                                    Finally
                                        rstMeeting = Nothing
                                    End Try
                                    Done = True
                                Catch ex As Exception
                                    ' Problem in reading the record, so search for UID
                                    ' in calendar.
                                    Dim rstTemp As New ADODB.Record
                                    ' The folder is opened as a record to get the connection for
                                    ' the UID search.
                                    rstTemp.Open(cUrl)

                                    Dim rstM As New ADODB.Recordset

                                    rstM.ActiveConnection = rstTemp.ActiveConnection

                                    Try

                                        rstM.Open("SELECT ""http://schemas.microsoft.com/exchange/permanenturl"" FROM   scope('shallow traversal of """ & cUrl & """') WHERE  ""urn:schemas:calendar:uid"" = '" & Replace(Uid, "'", "''") & "' ")

                                        If Not rstM.EOF Then
                                            Try
                                                Dim rstMeeting As CDO.Appointment

                                                rstMeeting = New CDO.Appointment
                                                rstMeeting.DataSource.Open(rstM.Fields("http://schemas.microsoft.com/exchange/permanenturl").Value, , 3, , 0)
                                                rstMeeting.Subject = Subject
                                                rstMeeting.StartTime = StartTime
                                                rstMeeting.EndTime = EndTime
                                                rstMeeting.TextBody = TaskBody
                                                rstMeeting.DataSource.Save()

                                                Done = True
                                                rstMeeting = Nothing

                                            Catch exx As Exception
                                                Call WriteLog("1254 Could not update appointment found by UID", exx)
                                                Exit Select
                                            End Try
                                        Else
                                            ' Done stays False here, so a new appointment is
                                            ' created below.
                                            Call WriteLog("1258 Could not find appointment by UID, cUrl=" & cUrl)
                                        End If
                                        rstM.Close()
                                    Catch exx As Exception
                                        Call WriteLog("1262 Could not search calendar folder for UID", exx)
                                        Exit Select
                                    End Try

                                End Try

                            End If
                        End If

                        ' Insert record

                        If Not Done Then

                            ' With no UID, or no item carrying it, a new appointment is saved into
                            ' the calendar folder cUrl.
                            Try
                                Dim rstMeeting As CDO.Appointment
                                rstMeeting = New CDO.Appointment

                                rstMeeting.Subject = Subject
                                rstMeeting.StartTime = StartTime
                                rstMeeting.EndTime = EndTime
                                rstMeeting.TextBody = TaskBody
                                rstMeeting.DataSource.SaveToContainer(cUrl)

                                ' Get appointment UID and URL to mark the Task
                                Try
                                    Dim recNew As New ADODB.Record
                                    ' The saved item is reopened by its URL to read the UID the
                                    ' server gave it. mseMarkTask stores that UID and the URL on
                                    ' the task, so later updates and deletions can find the item.
                                    recNew.Open(rstMeeting.DataSource.SourceURL)


                                    Call ExecSp(WbConn(Idx).Conn, "mseMarkTask", rs.Fields("TaskId").Value, rs.Fields("ResId").Value, recNew.Fields("urn:schemas:calendar:uid").Value, rstMeeting.DataSource.SourceURL)

                                Catch exx As Exception
                                    ' Log error
                                    Call WriteLog("1289 Could not mark booking with appointment UID/URL", exx)
                                    Exit Select
                                End Try

                                rstMeeting = Nothing
                            Catch exy As Exception
                                Call WriteLog("1297 Could not find/delete appointment, alias: " & CalUser(userid).eMailAlias, exy)
                                Exit Select
                            End Try

                        End If

                    Case 6

                        If DebugLevel > 20 Then
                            Call WriteLog("TUS : Scan all")
                        End If

                        ' Type 6 first cleans the sync data of every reachable database, not only
                        ' this one, then rebuilds CalUser and scans the users of this database.
                        StartScanTime = TimeOfDay

                        If DebugLevel > 20 Then
                            Call WriteLog("Scanning startet " & Format(StartScanTime, "Short Time"))
                        End If

                        If Not WbConn Is Nothing Then
                            For i As Integer = 0 To UBound(WbConn)
                                If Not IsNothing(OpenWbConn(i)) Then
                                    Call CleanMseSyncDB(i)
                                End If
                            Next
                        End If

                        Call InitCalUser()
                        If Not IsNothing(CalUser) Then
                            For userid = 0 To UBound(CalUser)
                                If CalUser(userid).ConnId = Idx Then
                                    Call ScanUser(Idx, CalUser(userid).ResId)
                                End If
                            Next
                        End If


                        EndScanTime = TimeOfDay

                        If DebugLevel > 20 Then
                            Call WriteLog("Scanning ended " & Format(EndScanTime, "Short Time"))
                        End If
                        Call WriteLog("Scanning All Done " & CStr(Idx) & " " & Format(EndScanTime, "Short Time") & " Time used : " & TimeDiffString(StartScanTime, EndScanTime), , , Idx)
                        ' Setting the counter to CleanUpInterval makes the increment in
                        ' tmr_Elapsed reach the limit, so this pass ends with CleanUpMain.
                        ActivateCount = CleanUpInterval

                End Select


                Try

                    ' Every request that reaches here is marked handled, including those left
                    ' through Exit Select after an error.
                    rs.Fields("MseTaskStatus").Value = 1
                Catch ex As Exception
                    Call WriteLog("1325 Unable to update status on Exchange request record", ex)
                End Try

                rs.MoveNext()

            End While

            rs.Close()
        Catch ex As Exception
            ' The connection is dropped and rebuilt on the next pass, and the failure is logged
            ' with the entry's domain.
            WbConn(Idx).Conn = Nothing
            Call WriteLog("1333 Could not open Exchange request table " & WbConn(Idx).pDomainName, ex)
        End Try

    End Sub

    ''' <summary>
    ''' One synchronisation pass: queued appointment changes go into the task databases first, then
    ''' each task database's requests are handled, then the periodic cleanup runs when due.
    ''' </summary>
    Private Sub tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmr.Elapsed

        If DebugLevel > 20 Then
            Call WriteLog("TUS Timer start", , 2)
        End If

        ' The timer is stopped for the length of the pass so that passes never overlap; the next
        ' pass starts a full interval after this one ends.
        tmr.Enabled = False

        SyncLock PassLock
            Call SyncExData()
            If DebugLevel > 20 Then
                Call WriteLog("TUS Timer SyncEx completed", , 2)
            End If
            If Not WbConn Is Nothing Then
                For i As Integer = 0 To UBound(WbConn)
                    ' A database that cannot be opened is skipped for this pass and tried again on
                    ' the next.
                    If Not IsNothing(OpenWbConn(i)) Then
                        Call SyncWbData(i)
                        If DebugLevel > 20 Then
                            Call WriteLog("TUS Timer WBDate completed", , 2)
                        End If

                    End If
                Next
            End If

            ' With CleanUpInterval 100, cleanup runs on every hundredth pass.
            ActivateCount += 1
            If ActivateCount >= CleanUpInterval Then
                ActivateCount = 0
                Call CleanUpMain()
            End If
        End SyncLock

        tmr.Enabled = True
        If DebugLevel > 20 Then
            Call WriteLog("TUS Timer end", , 2)
        End If

    End Sub

    ''' <summary>
    ''' Start-up runs on the form's thread when the form loads; OnStart does not use its argument.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        OnStart(Nothing)

    End Sub

    ''' <summary>
    ''' For each database, writes a last-action timestamp to SysVariabler, then deletes handled
    ''' mseTask rows older than KeepMseTaskHours and runs wbCleanup. Conn is used directly, and each
    ''' loop sits in a single Try, so an error ends that loop for the remaining databases.
    ''' </summary>
    Private Sub CleanUpMain()
        ' Purge obsolete tasks from workbook

        If Not (WbConn Is Nothing) Then
            Try
                Dim i As Integer
                ' Alias copies share their source entry's connection, so the same database gets
                ' one statement per copy.
                For i = 0 To UBound(WbConn)
                    WbConn(i).Conn.Execute("UPDATE SysVariabler SET Vaerdi = dbo.FormatDate(GETDATE(),'¤YYYY-¤MM-¤DD ¤HH:¤NN:¤SS') WHERE VariableNavn = 'ExchangeSyncLastAction'", , -1)
                Next
            Catch ex As Exception
                Call WriteLog("1382 Could not update I am alive timestamp", ex)
            End Try


            Try

                Dim i As Integer
                For i = 0 To UBound(WbConn)
                    ' With KeepMseTaskHours 24, handled requests created more than 24 hours ago
                    ' are removed.
                    WbConn(i).Conn.Execute("DELETE mseTask WHERE MseTaskStatus = 1 AND " & _
                                    "CreateDate <= DATEADD(hh, -1 * " & _
                                    KeepMseTaskHours & " , GETDATE())")
                    Call wbCleanup(i)

                Next
            Catch ex As Exception
                Call WriteLog("1391 Could not delete obsolete mseTask records", ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes an entry to the Windows event log, first registering AppName as a source in LogName
    ''' if it is not one yet. Any error, such as lacking the rights to create a source, makes it
    ''' return False.
    ''' </summary>
    Public Function WriteToEventLog(ByVal Entry As String, _
                                Optional ByVal AppName As String = "wbExchangeScanEvent", _
                                Optional ByVal EventType As _
                                 EventLogEntryType = EventLogEntryType.Warning, _
                                Optional ByVal LogName As String = "Application") As Boolean
        Dim objEventLog As New EventLog
        Try
            'Register the App as an Event Source
            If Not EventLog.SourceExists(AppName) Then

                EventLog.CreateEventSource(AppName, LogName)

            End If

            objEventLog.Source = AppName

            'WriteEntry is overloaded; this is one
            'of 10 ways to call it
            objEventLog.WriteEntry(Entry, EventType)

            Return True

        Catch Ex As Exception
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Removes tasks whose linked appointment no longer opens. For every TaskRes row with Origin
    ''' 'MSE' and a UID, the MseURL is opened; each row whose URL fails is collected and then
    ''' deleted through MseDelTask.
    ''' </summary>
    Sub wbCleanup(ByVal dbidx As Integer)

        Dim i As Long
        Dim DeleteList() As stDelRec
        Dim rst As New ADODB.Recordset()
        Dim rec As ADODB.Record

        If DebugLevel > 20 Then
            Call WriteLog("1430 Cleaning up")
        End If

        Try
            ' The list starts with 101 entries and grows by 100 when full; i counts the entries
            ' used and starts at 0.
            ReDim DeleteList(100)
            rst.Open("SELECT ResId, MseURL, MseUID FROM dbo.TaskRes WHERE Origin = 'MSE' AND MseUID IS NOT NULL", _
                    WbConn(dbidx).Conn, ADODB.CursorTypeEnum.adOpenDynamic, 2, 1)  'LockTypeEnum.adLockPessimistic, cmdText
            While Not rst.EOF
                Try
                    rec = New ADODB.Record
                    ' Opening and then closing the record only tests whether it exists; any
                    ' failure, not only a missing item, queues the row.
                    rec.Open(rst.Fields("MseURL").Value)
                    rec.Close()
                Catch exa As Exception
                    ' For the 102nd failing row i is 101, beyond the upper bound 100, so the list
                    ' grows to 201 entries.
                    If i > UBound(DeleteList) Then
                        ReDim Preserve DeleteList(UBound(DeleteList) + 100)
                    End If
                    With DeleteList(i)
                        .MseUID = rst.Fields("MseUID").Value
                        .MseURL = rst.Fields("MseURL").Value
                        .ResId = rst.Fields("ResId").Value
                    End With
                    i += 1
                Finally
                    ' Runs in Finally so the cursor advances whether or not the open failed.
                    rst.MoveNext()
                End Try

            End While

            rst.Close()

            ' Deletes run only after the recordset is closed, and a failing delete does not stop
            ' the others.
            For n As Long = 0 To i - 1
                Try
                    Call ExecSp(WbConn(dbidx).Conn, "MseDelTask", DeleteList(n).ResId, DeleteList(n).MseUID)
                    Call WriteLog("1473 Task deleted (" & DeleteList(n).ResId & " - " & DeleteList(n).MseURL & ")")

                Catch xx As Exception
                    Call WriteLog("1475 Unable to delete task", xx)
                End Try

            Next

        Catch ex As Exception
            Call WriteLog("1479 Could open record set with exchange tasks", ex)
        End Try


    End Sub


    ''' <summary>
    ''' Runs a manual full scan of all users in all databases outside the timer, under the same
    ''' lock, and writes the duration to the database log of entry 0.
    ''' </summary>
    Private Sub ScanAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ScanAllButton.Click
        Dim StartScanTime, EndScanTime As Date

        ' A timer pass on a pool thread may hold the lock. DoEvents lets that pass write to the log
        ' through Invoke while the click waits for it to end.
        While Not Monitor.TryEnter(PassLock, 100)
            Application.DoEvents()
        End While
        Try
            StartScanTime = TimeOfDay
            Call WriteLog("Scanning startet " & Format(StartScanTime, "Short Time"))

            Call WriteLog("TUS : Scan all")


            ' Unlike request type 6, this scan does not clean the sync data first.
            Call InitCalUser()
            If Not IsNothing(CalUser) Then
                ' Databases are walked in index order, and within each one only the users whose
                ' ConnId matches are scanned.
                For i As Integer = 0 To UBound(WbConn)
                    For userid As Integer = 0 To UBound(CalUser)
                        If CalUser(userid).ConnId = i Then
                            Call ScanUser(i, CalUser(userid).ResId)
                        End If
                    Next
                Next
            End If


            EndScanTime = TimeOfDay
            Call WriteLog("Scanning ended " & Format(EndScanTime, "Short Time"))
            Call WriteLog("Scanning Done " & Format(EndScanTime, "Short Time") & " Time used : " & _
                       TimeDiffString(StartScanTime, EndScanTime), , , 0)
        Finally
            ' The lock is released in Finally, so a failing scan does not block later timer
            ' passes.
            Monitor.Exit(PassLock)
        End Try

    End Sub
End Class

' Runs as a minimized Windows Forms engine whose one-second timer polls a database and moves task
' work through fixed stages. The stages link observation photos and mail observation summaries,
' complete and score checklist answers, render report PDFs through a report service and file them
' into a dated folder tree. On Mondays they also build per-day weekly grids and reports, and they
' mail failed answers to department members. Each tick turns the timer off, runs the stages in
' order and turns it back on, so cycles never overlap. Tasks advance through their Processed flag
' and answers through their Managed flag, so a row handled once is not selected again. The warning
' directive silences the implicit string-to-Double conversions that the code relies on when
' reading query results.
#Disable Warning BC42016 ' Conversion from string to type 'Double' is not valid.
Imports System.IO
Imports System.IO.Directory
Imports ADODB
Public Class fNode
    ''' <summary>
    ''' Polling timer that drives every stage; tCycle_Tick turns it off while working and back on
    ''' afterwards, so each interval is counted from the end of the previous cycle, not its start.
    ''' </summary>
    Private WithEvents tCycle As New Timer
    ''' <summary>
    ''' Root of the synced folder that each downloaded PDF is also copied into; set once at load
    ''' with a trailing backslash so that swapping the local staging prefix for this value yields
    ''' the matching path under the root.
    ''' </summary>
    Private DrivePath As String = ""
    Private Sub fNode_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Me.Text = "Velnetix|Automator engine"
            Me.WindowState = FormWindowState.Minimized
            ' The trailing backslash added next lets TaskReport and BackdateDrive turn a staging
            ' path into a path under this root with a single Replace.
            DrivePath = System.Environment.GetEnvironmentVariable("OneDrive")
            DrivePath = DrivePath & "\"
            ' Starts polling once per second; the first cycle begins roughly a second after the
            ' form loads.
            tCycle.Interval = 1000
            tCycle.Enabled = True
            Exit Sub

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs one polling cycle, and does nothing unless ConnectServer returns True. Each stage sits
    ''' in its own Try, so a failure in one still lets the later stages run. Within a stage, an
    ''' exception ends that stage's loop, and rows not yet flagged Processed are picked up again by
    ''' the same query on a later tick.
    ''' </summary>
    Private Sub tCycle_Tick(sender As Object, e As EventArgs) Handles tCycle.Tick
        ' Turning the timer off first keeps a long cycle from being re-entered; DefaultAnswers
        ' calls Application.DoEvents, which could otherwise let a pending tick start inside the
        ' current one.
        tCycle.Enabled = False

        Try


            If ConnectServer() Then
                'Manage observations
                Try
                    Dim rsListDone As Recordset = Nothing
                    ' Stage one selects finished tasks that have at least one observation and are
                    ' neither cancelled, active nor processed.
                    rsListDone = RecordsetCreator("Select * FROM Tasks WHERE IDTask IN (Select DISTINCT IDTask FROM Observations) AND Cancelled = 0 AND Active = 0 AND Processed = 0")
                    If rsListDone.EOF Then
                        'Nothing to do
                    Else
                        Do While Not rsListDone.EOF
                            Dim IDTask As Double = rsListDone.Fields("IDTask").Value
                            Dim IDStore As Double = rsListDone.Fields("IDStore").Value
                            ' This lookup only confirms that an observation still exists for the
                            ' task; any value above zero counts as found.
                            Dim IDObservation As Double = RetrieveData("Select TOP 1 IDObservation FROM Observations WHERE IDTask = " & IDTask, "IDObservation", False, False)
                            If IDObservation > 0 Then
                                ' Photos are linked first, and the mail is then built and sent
                                ' inside its own Try, so a mail failure is logged without stopping
                                ' the Processed update below.
                                ManageObservations(IDTask)
                                Try
                                    Dim SendBody As String = CreateMailBody(IDTask)
                                    ' Only the first address that ObservationView gives for the
                                    ' task receives the summary.
                                    Dim ToMail As String = RetrieveData("Select TOP 1 Mail FROM ObservationView WHERE IDTask = " & IDTask, "Mail", False, False)
                                    SendMail(ToMail, SendBody, "Observation: " & IDTask, "", False, IDStore)
                                    Feedback(Nothing, "Managed observation " & IDTask, "")
                                Catch ex As Exception
                                    Feedback(ex, ex.Message, "")
                                End Try
                            End If
                            ' The task is flagged whether or not an observation was found or the
                            ' mail went out, so this stage attempts each task once.
                            ExecuteCommand("Update Tasks SET Processed = 1 WHERE IDTask = " & IDTask)
                            rsListDone.MoveNext()
                        Loop
                    End If
                    rsListDone.Close()
                Catch ex As Exception
                    Feedback(ex, ex.Message, "")
                End Try
                'Manage unpublished tasks
                Try
                    Dim rsList As Recordset = Nothing
                    ' Stage two selects ready, uncancelled, unprocessed tasks whose type is
                    ' neither a weekly report nor a capture.
                    rsList = RecordsetCreator("Select * FROM Tasks JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE Cancelled = 0 AND Ready = 1 AND Processed = 0 AND WeeklyReport = 0 AND IsCapture = 0")
                    If rsList.EOF Then
                        'Nothing to do
                    Else
                        Do While Not rsList.EOF
                            Dim IDTask As Double = rsList.Fields("IDTask").Value
                            Dim IDChecklist As Double = rsList.Fields("IDChecklist").Value
                            Dim IDPerson As Double = rsList.Fields("IDPerson").Value
                            Dim IDStore As Double = rsList.Fields("IDStore").Value
                            Feedback(Nothing, "Triggered task " & IDTask, "")
                            ' Answers are filled and scored before the report is produced; the
                            ' capture stage below leaves out this step.
                            DefaultAnswers(IDTask, IDChecklist)
                            TaskReport(IDTask, IDPerson, IDStore, False, False)
                            ' DefaultAnswers and TaskReport both catch their own exceptions, so
                            ' the flag is set even when one of them failed, and the task is not
                            ' tried again by this stage.
                            ExecuteCommand("Update Tasks SET Processed = 1 WHERE IDTask = " & IDTask)
                            Feedback(Nothing, "Task managed " & IDTask, "")
                            rsList.MoveNext()
                        Loop
                    End If
                    rsList.Close()

                Catch ex As Exception
                    ' Errors in this stage go only to the debug output, not to Feedback.
                    Debug.Print(ex.Message)
                End Try
                'Manage unpublished captures
                Try
                    Dim rsList As Recordset = Nothing
                    ' Stage three uses the same selection for capture types, which TaskReport
                    ' renders per store with the metrics template (IsMetric True) and without a
                    ' DefaultAnswers pass.
                    rsList = RecordsetCreator("Select * FROM Tasks JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE Cancelled = 0 AND Ready = 1 AND Processed = 0 AND WeeklyReport = 0 AND IsCapture = 1")
                    If rsList.EOF Then
                        'Nothing to do
                    Else
                        Do While Not rsList.EOF
                            Dim IDTask As Double = rsList.Fields("IDTask").Value
                            Dim IDChecklist As Double = rsList.Fields("IDChecklist").Value
                            Dim IDPerson As Double = rsList.Fields("IDPerson").Value
                            Dim IDStore As Double = rsList.Fields("IDStore").Value
                            Feedback(Nothing, "Triggered task " & IDTask, "")
                            TaskReport(IDTask, IDPerson, IDStore, True, False)
                            ExecuteCommand("Update Tasks SET Processed = 1 WHERE IDTask = " & IDTask)
                            Feedback(Nothing, "Task managed " & IDTask, "")
                            rsList.MoveNext()
                        Loop
                    End If
                    rsList.Close()

                Catch ex As Exception
                    Debug.Print(ex.Message)
                End Try
                'Manage weekly events
                Try
                    ' The weekly work runs on the first tick of Monday and is latched by bWeekly
                    ' until another weekday resets it.
                    If Weekday(Now, FirstDayOfWeek.Sunday) = vbMonday Then
                        If Not bWeekly Then
                            bWeekly = True
                            ' Weekly-type tasks are never selected by the two stages above, which
                            ' require WeeklyReport = 0, so this statement is what moves them to
                            ' Processed.
                            ExecuteCommand("Update Tasks SET Processed = 1 WHERE IDType IN (SELECT IDType FROM TaskTypes WHERE WeeklyReport = 1) AND Processed = 0")

                            ' DATEDIFF in weeks equal to 1 selects tasks completed in the previous
                            ' calendar week, as the database counts week boundaries; each gets its
                            ' answers filled and scored before any grid is built.
                            Dim rsData As Recordset = RecordsetCreator("Select * FROM Tasks JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE Cancelled = 0 AND WeeklyReport = 1 AND DATEDIFF(wk, Completed, GETDATE()) = 1")
                            If rsData.EOF Then
                                'Nothing to do
                            Else
                                Do While Not rsData.EOF
                                    Dim IDTask As Double = rsData.Fields("IDTask").Value
                                    Dim IDChecklist As Double = rsData.Fields("IDChecklist").Value
                                    Dim IDPerson As Double = rsData.Fields("IDPerson").Value
                                    Dim IDStore As Double = rsData.Fields("IDStore").Value
                                    Feedback(Nothing, "Weekly task " & IDTask, "")
                                    DefaultAnswers(IDTask, IDChecklist)
                                    rsData.MoveNext()
                                Loop
                            End If
                            rsData.Close()
                            ' One grid and report per distinct store, person and type; when two
                            ' people share a store and type, the grid is rebuilt once for each and
                            ' each person gets a report.
                            rsData = RecordsetCreator("Select DISTINCT IDStore, IDPerson, Tasks.IDType FROM Tasks JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE Cancelled = 0 AND WeeklyReport = 1 AND DATEDIFF(wk, Completed, GETDATE()) = 1")
                            If rsData.EOF Then
                                'Nothing to do
                            Else
                                Do While Not rsData.EOF
                                    Dim IDType As Double = rsData.Fields("IDType").Value
                                    Dim IDPerson As Double = rsData.Fields("IDPerson").Value
                                    Dim IDStore As Double = rsData.Fields("IDStore").Value
                                    ' Steps back from now to the latest Sunday. On a Monday that
                                    ' is yesterday, so WeekStart, six days earlier, is the
                                    ' previous Monday and the span covers the whole previous
                                    ' Monday-to-Sunday week.
                                    Dim WeekEnd As Date = Now
                                    Do While Not Weekday(WeekEnd, FirstDayOfWeek.Sunday) = vbSunday
                                        WeekEnd = DateAdd(DateInterval.Day, -1, WeekEnd)
                                    Loop
                                    Dim WeekLast As Date = WeekEnd
                                    Dim WeekStart As Date = DateAdd(DateInterval.Day, -6, WeekEnd)
                                    ' Assigning the formatted strings back to Date variables fixes
                                    ' the times, so the span runs from 00:00:00 on WeekStart to
                                    ' 23:59:59 on WeekLast; GenerateWeeklies relies on this to
                                    ' visit exactly seven days.
                                    WeekStart = Format(WeekStart, "yyyy-MM-dd 00:00:00")
                                    WeekLast = Format(WeekLast, "yyyy-MM-dd 23:59:59")

                                    ' The grid is built before the report, and IDTask 0 tells
                                    ' TaskReport to work from the store and type rather than from
                                    ' one task.
                                    GenerateWeeklies(IDStore, WeekStart, WeekLast, IDType)
                                    Feedback(Nothing, "Weekly task report for store " & IDStore, "")
                                    TaskReport(0, IDPerson, IDStore, False, True, IDType)
                                    rsData.MoveNext()
                                Loop
                            End If
                            rsData.Close()
                        End If
                    Else
                        ' Any tick on another weekday clears the latch, so the following Monday
                        ' runs the weekly work again.
                        bWeekly = False
                    End If
                Catch ex As Exception
                    Debug.Print(ex.Message)
                End Try

                ' Failed answers are handled last, so tasks flagged Processed earlier in this same
                ' cycle are already eligible for ManageCorrections.
                ManageCorrections()
            End If
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
        ' Re-enabled even after an error, since the outer Catch only logs it.
        tCycle.Enabled = True
    End Sub
    ''' <summary>
    ''' Rebuilds the Weeklies grid for one store, type and week. The grid has one row per question
    ''' of the type's checklist, and each row has three columns per weekday (pass flag, answer id,
    ''' value) filled from that day's answers. The work runs in three passes over the same question
    ''' list, delete, insert, then update, and each pass depends on the one before it.
    ''' </summary>
    Private Sub GenerateWeeklies(ByVal IDStore As Double, ByVal WeekStart As Date, ByVal WeekEnd As Date, ByVal IDType As Double)
        Try
            ' Store and type names are copied into the grid rows, so the delete and update below
            ' find rows by the cleaned type name rather than by IDType.
            Dim StoreName As String = RetrieveValue("Stores", "IDStore", "Store", IDStore)
            Dim TypeName As String = RetrieveValue("TaskTypes", "IDType", "TaskType", IDType)
            Dim IDChecklist As Double = RetrieveValue("TaskTypes", "IDType", "IDChecklist", IDType)
            ' Clearing any existing rows for this store, type and week first lets a rerun replace
            ' the grid instead of duplicating it; the dates are compared as yyyy-MM-dd text, so
            ' their time parts do not matter.
            ExecuteCommand("DELETE FROM Weeklies WHERE IDStore = " & IDStore & " AND TaskType = '" & CleanString(TypeName, False, False, False) & "' AND (FORMAT(WeekStart, 'yyyy-MM-dd') = '" & Format(WeekStart, "yyyy-MM-dd") & "') AND (FORMAT(WeekEnd, 'yyyy-MM-dd') = '" & Format(WeekEnd, "yyyy-MM-dd") & "')")
            Dim rsData As Recordset = Nothing
            rsData = RecordsetCreator("SELECT Sections.IDChecklist, Questions.IDQuestion FROM Questions INNER JOIN Sections ON Questions.IDSection = Sections.IDSection WHERE (Sections.IDChecklist = " & IDChecklist & ")")
            If rsData.EOF Then
                'Nothing to do
            Else
                Do While Not rsData.EOF
                    Dim IDQuestion As Double = rsData.Fields("IDQuestion").Value
                    ' Each new row holds only keys, names and the week span; the update pass below
                    ' fills the weekday columns.
                    ExecuteCommand("INSERT INTO Weeklies (IDStore, IDQuestion, Store, TaskType, WeekStart, WeekEnd) VALUES (" & IDStore & "," & IDQuestion & ", '" & CleanString(StoreName, False, False, False) & "', '" & CleanString(TypeName, False, False, False) & "', '" & Format(WeekStart, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(WeekEnd, "yyyy-MM-dd HH:mm:ss") & "')")
                    rsData.MoveNext()
                Loop
            End If
            rsData.Close()
            Try
                ' The question list is queried again because the first recordset was read to the
                ' end and closed.
                rsData = RecordsetCreator("SELECT Sections.IDChecklist, Questions.IDQuestion FROM Questions INNER JOIN Sections ON Questions.IDSection = Sections.IDSection WHERE (Sections.IDChecklist = " & IDChecklist & ")")
                If rsData.EOF Then
                    'Nothing to do
                Else
                    Do While Not rsData.EOF
                        Dim IDQuestion As Double = rsData.Fields("IDQuestion").Value
                        Try
                            Dim WeekDate As Date = WeekStart
                            ' With WeekStart at midnight and WeekEnd at 23:59:59, stepping one day
                            ' at a time visits seven dates, and the eighth step lands past WeekEnd
                            ' and ends the loop.
                            Do While WeekDate <= WeekEnd
                                ' With these defaults, a day that has no answer is written as pass
                                ' 0, answer 0 and value 0.
                                Dim bData As Boolean = False
                                Dim iPass As Integer = 0
                                Dim IDAnswer As Double = 0
                                Dim iValue As Double = 0
                                Try
                                    ' Looks for an answer from a task of this store completed on
                                    ' that date; if several tasks match, only the first row
                                    ' returned is used.
                                    Dim rsAnswer As Recordset = RecordsetCreator("SELECT IDAnswer, Response, Value FROM Answers WHERE IDQuestion = " & IDQuestion & " AND IDTask IN (SELECT IDTask FROM Tasks WHERE (FORMAT(Completed, 'yyyy-MM-dd') = '" & Format(WeekDate, "yyyy-MM-dd") & "') AND IDStore = " & IDStore & ")")
                                    If rsAnswer.EOF Then
                                        'Nothing to do
                                    Else
                                        IDAnswer = rsAnswer.Fields("IDAnswer").Value
                                        iValue = rsAnswer.Fields("Value").Value
                                        ' iPass becomes 1 only when Response compares equal to
                                        ' True; any other response leaves it at 0.
                                        If rsAnswer.Fields("Response").Value = True Then iPass = 1
                                        bData = True
                                    End If
                                    rsAnswer.Close()
                                Catch ex As Exception
                                    Feedback(ex, ex.Message, "")
                                End Try
                                ' When no task of the store was completed on that date, the code
                                ' tries a task assigned (Tasked) on that date instead.
                                If bData = False Then
                                    Try
                                        Dim rsAnswer As Recordset = RecordsetCreator("SELECT IDAnswer, Response, Value FROM Answers WHERE IDQuestion = " & IDQuestion & " AND IDTask IN (SELECT IDTask FROM Tasks WHERE (FORMAT(Tasked, 'yyyy-MM-dd') = '" & Format(WeekDate, "yyyy-MM-dd") & "') AND IDStore = " & IDStore & ")")
                                        If rsAnswer.EOF Then
                                            'Nothing to do
                                        Else
                                            IDAnswer = rsAnswer.Fields("IDAnswer").Value
                                            iValue = rsAnswer.Fields("Value").Value
                                            If rsAnswer.Fields("Response").Value = True Then iPass = 1
                                            bData = True
                                        End If
                                        rsAnswer.Close()
                                    Catch ex As Exception
                                        Feedback(ex, ex.Message, "")
                                    End Try
                                End If
                                ' Column names come from WeekdayName, so a Monday date updates
                                ' Monday, MondayAnswer and MondayValue. Passing
                                ' FirstDayOfWeek.Sunday to both Weekday and WeekdayName keeps the
                                ' day number and the name in step, and the names follow the
                                ' current culture. Rows are matched by question, store, type name
                                ' and week start date.
                                ExecuteCommand("UPDATE Weeklies SET " & WeekdayName(Weekday(WeekDate, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " = " & iPass & ", " & WeekdayName(Weekday(WeekDate, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & "Answer = " & IDAnswer & ", " & WeekdayName(Weekday(WeekDate, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & "Value = " & iValue & " WHERE IDQuestion = " & IDQuestion & " AND IDStore = " & IDStore & " AND TaskType = '" & CleanString(TypeName, False, False, False) & "' AND FORMAT(WeekStart, 'yyyy-MM-dd') = '" & Format(WeekStart, "yyyy-MM-dd") & "'")
                                WeekDate = DateAdd(DateInterval.Day, 1, WeekDate)
                            Loop
                        Catch ex As Exception
                            ' A failure on one question is logged and the loop continues with the
                            ' next question.
                            Feedback(ex, ex.Message, "")
                        End Try
                        rsData.MoveNext()
                    Loop
                End If
                rsData.Close()
            Catch ex As Exception
                Feedback(ex, ex.Message, "")
            End Try
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Links each observation of a task to the uploaded photos that carry the same GUID and flags
    ''' those photos processed; an observation with no matching photo updates nothing.
    ''' </summary>
    Private Sub ManageObservations(ByVal IDTask As Double)
        Try
            Dim rsData As Recordset = RecordsetCreator("Select * FROM Observations WHERE IDTask = " & IDTask)
            If rsData.EOF Then
                'Nothing to do
            Else
                Do While Not rsData.EOF
                    Dim IDObservation As Double = rsData.Fields("IDObservation").Value
                    Dim GUID As String = rsData.Fields("GUID").Value
                    ' Single quotes in the GUID are doubled so the value stays inside one SQL
                    ' string literal.
                    ExecuteCommand("Update AnswerPhotos SET IDObservation = " & IDObservation & ", Processed = 1 WHERE GUID = '" & GUID.Replace("'", "''") & "'")
                    rsData.MoveNext()
                Loop
            End If
            rsData.Close()
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Keeps one task of type id 13 per store per calendar month and deletes the others. For each
    ''' month 1 to 12 and each store that has tasks, the most recently completed task of that month
    ''' is kept, or, if none was completed in that month, the most recently tasked one.
    ''' DatePart(MONTH) ignores the year, so the same month of different years is pooled.
    ''' </summary>
    Private Sub FixMonthly()
        Try
            Dim i As Integer = 1
            Do While i <= 12
                ' The store list is queried again for each of the twelve months.
                Dim rsData As Recordset = RecordsetCreator("SELECT * FROM Stores WHERE IDStore IN (Select IDStore FROM Tasks)")
                If rsData.EOF Then
                    'Nothing to do
                Else
                    Do While Not rsData.EOF
                        Dim IDStore As Double = rsData.Fields("IDStore").Value
                        Dim IDTask As Double = RetrieveData("Select TOP 1 IDTask FROM Tasks WHERE IDStore = " & IDStore & " AND IDType = 13 AND DatePart(MONTH, Completed) = " & i & " ORDER BY Completed DESC", "IDTask", False, False)
                        ' A result of 0 is taken to mean that no task was completed in that month,
                        ' and the selection falls back to the Tasked date.
                        If IDTask = 0 Then
                            IDTask = RetrieveData("Select TOP 1 IDTask FROM Tasks WHERE IDStore = " & IDStore & " AND IDType = 13 AND DatePart(MONTH, Tasked) = " & i & " ORDER BY Tasked DESC", "IDTask", False, False)
                            If IDTask > 0 Then
                                ExecuteCommand("DELETE FROM Tasks WHERE IDStore = " & IDStore & " AND IDType = 13 AND DatePart(MONTH, Tasked) = " & i & " AND IDTask <> " & IDTask)
                            End If
                        Else
                            If IDTask > 0 Then
                                ' Only the other tasks completed in that month are deleted; tasks
                                ' in that month with no Completed value do not match and are left.
                                ExecuteCommand("DELETE FROM Tasks WHERE IDStore = " & IDStore & " AND IDType = 13 AND DatePart(MONTH, Completed) = " & i & " AND IDTask <> " & IDTask)
                            End If
                        End If
                        rsData.MoveNext()
                    Loop
                End If
                rsData.Close()
                i += 1
            Loop
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Builds the HTML observation summary for one task: the shared header, visit details from the
    ''' first ObservationView row, one numbered block per observation row, links for the odometer
    ''' photos and any signatures, then a closing. strBody is assigned only at the end, so any
    ''' exception is logged and an empty string is returned.
    ''' </summary>
    Private Function CreateMailBody(ByVal IDTask As Double) As String
        Dim strBody As String = ""
        Try
            Dim cHead As String = MakeHeader()
            Dim cMessage As String = ""
            Dim strIntroduction As String = "<h4><i>Please review and action the observed issues listed below:</i></h4>"
            Dim rsData As Recordset = RecordsetCreator("Select * FROM ObservationView WHERE IDTask = " & IDTask)
            If rsData.EOF Then
                'Nothing to do
            Else
                ' Visit details are read from the first row before the loop, and the loop then
                ' starts on that same row, so the first observation is included.
                Dim cStore As String = "<label><b>Store visited: </b></label><label>" & HtmlText(rsData.Fields("Store").Value) & "</label><br>"
                ' Started and Ended go through CDate before formatting, so those fields must hold
                ' values that convert to dates.
                Dim cVisitDate As String = "<label><b>Date: </b></label><label>" & Format(CDate(rsData.Fields("Started").Value), "dd/MM/yyyy") & "</label><br>"
                Dim cTimeIn As String = "<label><b>Time in: </b></label><label>" & Format(CDate(rsData.Fields("Started").Value), "HH:mm:ss") & "</label><br>"
                Dim cTimeOut As String = "<label><b>Time out: </b></label><label>" & Format(CDate(rsData.Fields("Ended").Value), "HH:mm:ss") & "</label><br>"
                Dim cSurveyor As String = "<label><b>Survey done by: </b></label><label>" & HtmlText(rsData.Fields("Surname").Value) & ", " & HtmlText(rsData.Fields("Name").Value) & "</label><br>"
                Dim cManager As String = "<label><b>Manager on duty: </b></label><label>" & HtmlText(rsData.Fields("Manager").Value) & "</label><br>"
                Dim cOdoStart As String = "<label><b>Odometer start: </b></label><label>" & HtmlText(rsData.Fields("OdoStart").Value) & "</label><br>"
                Dim cOdoEnd As String = "<label><b>Odometer end: </b></label><label>" & HtmlText(rsData.Fields("OdoEnd").Value) & "</label><br>"
                Dim cStoreIntel As String = "<br><br><label><b>Observations encountered</b></label><br><br><br>"

                cMessage &= cStore & cManager & cSurveyor & cVisitDate & cTimeIn & cTimeOut & cOdoStart & cOdoEnd & cStoreIntel
                Dim iCount As Integer = 1
                Do While Not rsData.EOF
                    Dim IDObservation As Double = rsData.Fields("IDObservation").Value
                    Dim Observation As String = rsData.Fields("Observation").Value
                    Dim Correction As String = rsData.Fields("Correction").Value
                    ' Deadline is inserted without HtmlText because it is built from a formatted
                    ' date, not free text.
                    Dim Deadline As String = Format(CDate(rsData.Fields("Deadline").Value), "dd/MM/yyyy HH:mm:ss")
                    Dim PhotoURL As String = ""
                    ' If the URL read throws, for example on a null that cannot be assigned to a
                    ' String, PhotoURL stays empty and the block is written without a photo link.
                    Try
                        PhotoURL = rsData.Fields("URL").Value
                    Catch ex As Exception

                    End Try
                    Dim cIssue As String = "<label><b>Observation :</b></label><label>" & iCount & "</label><br>"
                    Dim cObservation As String = "<label>" & HtmlText(Observation) & "</label><br>"
                    Dim cAction As String = "<label><b>Action plan</b><br></label><label>" & HtmlText(Correction) & "</label><br>"
                    Dim cDeadline As String = "<label><b>Completion date</b><br></label><label>" & Deadline & "</label><br>"
                    Dim cPhotoResults As String = ""
                    ' The photo link is shown as a styled button whose label is the encoded URL
                    ' text.
                    If PhotoURL <> "" Then cPhotoResults = "<label><b>Photo link:&#9</b></label><button style=""width:100% "" class=""btn"" rel=""noopener""><i class=""fa fa-download""></i> " & HtmlText(PhotoURL) & "</button>"
                    If PhotoURL <> "" Then
                        cMessage &= cIssue & cObservation & cAction & cDeadline & cPhotoResults & "<br><br><hr color=""orange""><br>"
                    Else
                        ' Without a photo, the block ends with one line break instead of two
                        ' before the separator.
                        cMessage &= cIssue & cObservation & cAction & cDeadline & "<br><hr color=""orange""><br>"
                    End If
                    iCount += 1
                    rsData.MoveNext()
                Loop
            End If
            rsData.Close()
            ' Photo and signature links are built in SQL by putting a fixed prefix before the
            ' stored GUID and adding a .jpg extension.
            Dim strOpenOdo As String = RetrieveData("SELECT 'http://lorlevo.net/Observed/' + dbo.AnswerPhotos.GUID + '.jpg' AS URL FROM AnswerPhotos WHERE IsOdo = 1 AND IsStart = 1 AND IDTask = " & IDTask, "URL", False, False)
            Dim strClosingOdo As String = RetrieveData("SELECT 'http://lorlevo.net/Observed/' + dbo.AnswerPhotos.GUID + '.jpg' AS URL FROM AnswerPhotos WHERE IsOdo = 1 AND IsStart = 0 AND IDTask = " & IDTask, "URL", False, False)
            Dim strOperationsSignature As String = RetrieveData("SELECT 'http://lorlevo.net/Observed/' + GUID + '.jpg' AS URL FROM SignaturesOps WHERE IDTask = " & IDTask, "URL", False, False)
            Dim strStoreSignature As String = RetrieveData("SELECT 'http://lorlevo.net/Observed/' + GUID + '.jpg' AS URL FROM SignaturesStore WHERE IDTask = " & IDTask, "URL", False, False)
            ' Both odometer buttons are always added, even when no odometer photo was found.
            cMessage = cMessage & "<label><b>Opening odometer:&#9</b></label><button style=""width:100% "" class=""btn"" rel=""noopener""><i class=""fa fa-download""></i> " & HtmlText(strOpenOdo) & "</button><br><br>"
            cMessage = cMessage & "<label><b>Closing odometer:&#9</b></label><button style=""width:100% "" class=""btn"" rel=""noopener""><i class=""fa fa-download""></i> " & HtmlText(strClosingOdo) & "</button><br><br>"
            ' Signature buttons are added only when the looked-up value contains HTTP once
            ' upper-cased, so a lookup that returned no link adds nothing.
            If strOperationsSignature.ToUpper.Contains("HTTP") Then cMessage = cMessage & "<label><b>Operations manager signature:&#9</b></label><button style=""width:100% "" class=""btn"" rel=""noopener""><i class=""fa fa-download""></i> " & HtmlText(strOperationsSignature) & "</button><br><br>"
            If strStoreSignature.ToUpper.Contains("HTTP") Then cMessage = cMessage & "<label><b>Store manager signature:&#9</b></label><button style=""width:100% "" class=""btn"" rel=""noopener""><i class=""fa fa-download""></i> " & HtmlText(strStoreSignature) & "</button><br><br>"
            Dim cSignature As String = "<label><b>Kind regards,</b></label><label><b>The Lorlevo Ops Team</b></label>"
            cMessage &= "<br>"
            ' MakeHeader leaves the body and html elements open, so they are closed here.
            strBody = cHead & cMessage & cSignature & "</body>
                                            </html>"
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
        Return strBody
    End Function
    ''' <summary>
    ''' Turns any field value into encoded HTML text. Convert.ToString gives an empty string for
    ''' Nothing and DBNull, so missing fields print blank, and a name containing an ampersand is
    ''' written as &amp;amp;.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        Return System.Net.WebUtility.HtmlEncode(Convert.ToString(value))
    End Function
    ''' <summary>
    ''' Returns the fixed HTML opening used by observation mails: a head with styles for buttons and
    ''' labels, a logo, the survey title and a rule. Any error leaves an empty string, and the body
    ''' and html elements stay open for the caller to close.
    ''' </summary>
    Private Function MakeHeader() As String
        Dim strBody As String = ""
        Try
            strBody = "<!DOCTYPE html>
                                    <html>
                                        <head>
                                            <link rel="" stylesheet"" type="" text/css"" href=""styles.css"">

                                                <meta name="" viewport"" content="" width=device-width, initial-scale=1"">
                                                    <!-- Add icon library -->
                                                    <link rel="" stylesheet"" href="" https://cdnjs.cloudflare.com/ajax/libs/font-awesome/4.7.0/css/font-awesome.min.css"">
                                                        <style>
                                        .btn {
                                          background-color: Orange;
                                          border: 1px solid #555555;
                                          color: white;
                                          padding: 12px 30px;
                                          cursor: pointer;
                                          font-size: 16px;
                                          border-radius: 8px;
                                        }
                                            h1 {text-align: center; font-family:verdana;font-size:24px}
                                            p {text-align: center;}
                                            div {text-align: left; font-family:verdana}
                                            label {text-align: left; font-family:verdana;font-size:12px}
                                        /* Darker background on mouse-over */
                                        .btn:hover {
                                          background-color: RoyalBlue;
                                        }
                                          .Head{
                                          float: left;
                                          text-align: center;
                                          }
                                        </style>

                                        </head>
                                        <body>
                                                <p><img src=""https://images.weserv.nl/?url=http://lorlevo.net/Images/MainLogo.jpg"" style=""width:240px;height:80px;""></p>
                                            <div class=""row"">
                                                    <h1>Store Site Survey</h1>
                                            </div>
                                            <hr>"
        Catch ex As Exception

        End Try
        Return strBody
    End Function
    ''' <summary>
    ''' Renders one report through the report service, downloads the PDF, copies it to the synced
    ''' root and into the filing tree, and mails it to the person. The flags choose the template and
    ''' parameters. By default it makes a visit report keyed by IDTask; IsMetric switches to a
    ''' per-store metrics report; IsWeekly switches to the checklist's own report for the previous
    ''' week, keyed by store, dates and type name, with IDTask normally 0.
    ''' </summary>
    Private Sub TaskReport(ByVal IDTask As Double, ByVal IDPerson As Double, ByVal IDStore As Double, Optional ByVal IsMetric As Boolean = False, Optional ByVal IsWeekly As Boolean = False, Optional ByVal IDType As Double = 0)
        Try
            Feedback(Nothing, "Creating report " & IDTask, "")
            ' Local staging folder for downloaded PDFs, created when absent.
            If Not Directory.Exists("C:\Lorlevo\") Then IO.Directory.CreateDirectory("C:\Lorlevo\")
            Dim oServer As New ReportService.SiloFunctions
            Dim StrReportPath As String = "C:\Reports\TMS\TIN.rpt"
            Dim StrNames As String = "IDTask"
            ' Names and values are parallel lists; the weekly branch below passes four of each,
            ' separated by semicolons.
            Dim StrValues As String = IDTask
            Dim TaskType As String = ""
            ' For a real task the type name comes from the task; in weekly runs IDTask is 0 and
            ' IDType supplies the name.
            If IDTask > 0 Then
                TaskType = RetrieveData("Select TaskType FROM Tasks JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE IDTask = " & IDTask, "TaskType", False, False)
            Else
                If IDType > 0 Then TaskType = RetrieveData("Select TaskType FROM TaskTypes WHERE IDType = " & IDType, "TaskType", False, False)
            End If
            If IsMetric Then
                StrNames = "IDStore"
                StrValues = IDStore
            End If
            If IsWeekly Then
                StrNames = "IDStore;DateFrom;DateTo;TaskType"
                Dim WeekEnd As Date = Now
                ' Same week rule as the weekly stage. Called on a Monday, DateFrom is the previous
                ' Monday at 00:00:00 and DateTo is yesterday at 23:59:59.
                Do While Not Weekday(WeekEnd, FirstDayOfWeek.Sunday) = vbSunday
                    WeekEnd = DateAdd(DateInterval.Day, -1, WeekEnd)
                Loop
                Dim WeekLast As Date = WeekEnd
                Dim WeekStart As Date = DateAdd(DateInterval.Day, -6, WeekEnd)
                StrValues = IDStore & ";" & Format(WeekStart, "yyyy-MM-dd 00:00:00") & ";" & Format(WeekLast, "yyyy-MM-dd 23:59:59") & ";" & TaskType
            End If
            Dim cDriveURL As String = ""
            ' This assignment replaces the path set at the top, so the visit template is the
            ' default and the two branches below override it.
            StrReportPath = "C:\Reports\Lorlevo\Visit.rpt"
            ' File names start with the task id and a kind marker and end with a new GUID, so
            ' repeated runs never reuse a name; weekly names start with 0.
            Dim strFileName As String = IDTask & "_TASK_" & Guid.NewGuid.ToString
            If IsMetric Then
                StrReportPath = "C:\Reports\Lorlevo\Metrics.rpt"
                strFileName = IDTask & "_CHECKLIST_" & Guid.NewGuid.ToString
            End If
            If IsWeekly Then
                Dim ReportName As String = RetrieveData("SELECT Checklists.Report FROM TaskTypes INNER JOIN Checklists ON TaskTypes.IDChecklist = Checklists.IDChecklist WHERE (TaskTypes.IDType = " & IDType & ")", "Report", False, False)
                ' The weekly template file is named by the Report column of the checklist linked
                ' to the type.
                StrReportPath = "C:\Reports\Lorlevo\" & ReportName & ".rpt"
                strFileName = IDTask & "_WEEK_" & Guid.NewGuid.ToString
            End If
            ' The string returned by the service is used as the download address of the rendered
            ' PDF.
            cDriveURL = oServer.PortalReport(StrReportPath, strFileName, StrNames, StrValues)
            oServer.Dispose()
            oServer = Nothing

            ' A fresh GUID names the local copy, independent of the file name sent to the service.
            Dim strFileURI As String = Guid.NewGuid.ToString
            Dim strLocalFile As String = "C:\Lorlevo\" & strFileURI & ".pdf"
            My.Computer.Network.DownloadFile(cDriveURL, strLocalFile)
            ' Replacing the staging prefix with DrivePath gives a second copy with the same GUID
            ' name under the synced root; this File.Copy does not overwrite, and the GUID keeps
            ' the name new.
            File.Copy(strLocalFile, strLocalFile.Replace("C:\Lorlevo\", DrivePath))
            Dim strEmail As String = RetrieveValue("Persons", "IDPerson", "Mail", IDPerson)
            Dim strStore As String = RetrieveValue("Stores", "IDStore", "Store", IDStore)
            ' The filed copy gets a readable name built from the store, type, person and date.
            ManageOneDrive(strStore, strLocalFile, IDTask, IDStore)
            ' Mail is sent only when the person's address contains an @, and it always carries the
            ' local PDF as an attachment.
            If strEmail.Contains("@") Then
                Dim cBody As String = "Dear team member,<b/><b/>

Please review the attached results for a store in your mandate.

Regards,<b/><b/>
The Lorlevo System"
                ' In test mode the body is replaced with one that marks the mail as a test.
                If My.Settings.TestMode Then cBody = "Dear team member,

THIS IS A TEST MAIL

Please review the attached results for a store in your mandate.

Regards,
The Lorlevo System"
                SendMail(strEmail, cBody, "Result from " & TaskType & ": " & strStore, strLocalFile, False, IDStore)
            End If
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Regenerates and files visit reports for ready, processed tasks whose type uses checklist id
    ''' 4, oldest Tasked first. For each task, answers are filled and rescored and the visit report
    ''' is rendered. When the service result does not contain ERROR, the PDF is downloaded, copied
    ''' to the synced root and filed; no mail is sent.
    ''' </summary>
    Private Sub BackdateDrive()
        Try
            Dim rsData As Recordset = RecordsetCreator("Select * From Tasks WHERE Ready = 1 AND Processed = 1 AND IDType IN (Select IDType FROM TaskTypes WHERE IDChecklist = 4) ORDER BY Tasked")
            If rsData.EOF Then
                'Nothing to do
            Else
                Do While Not rsData.EOF
                    Dim IDTask As Double = rsData.Fields("IDTask").Value
                    Dim IDStore As Double = rsData.Fields("IDStore").Value
                    ' The checklist id is looked up for each task from its type and passed to
                    ' DefaultAnswers.
                    Dim IDChecklist As Double = RetrieveData("SELECT TaskTypes.IDChecklist FROM Tasks INNER JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE (Tasks.IDTask = " & IDTask & ")", "IDChecklist", False, False)
                    DefaultAnswers(IDTask, IDChecklist)
                    Try
                        If Not Directory.Exists("C:\Lorlevo\") Then IO.Directory.CreateDirectory("C:\Lorlevo\")
                        Dim oServer As New ReportService.SiloFunctions
                        Dim StrReportPath As String = "C:\Reports\Lorlevo\Visit.rpt"
                        Dim StrNames As String = "IDTask"
                        Dim StrValues As String = IDTask
                        Dim cTaskPDF As String = ""
                        Dim strFileName As String = IDTask & "_TASK_" & Guid.NewGuid.ToString

                        cTaskPDF = oServer.PortalReport(StrReportPath, strFileName, StrNames, StrValues)
                        oServer.Dispose()
                        oServer = Nothing

                        ' A service result containing ERROR skips the download and filing for this
                        ' task only.
                        If Not cTaskPDF.Contains("ERROR") Then
                            Dim strFileURI As String = Guid.NewGuid.ToString
                            Dim strLocalFile As String = "C:\Lorlevo\" & strFileURI & ".pdf"
                            My.Computer.Network.DownloadFile(cTaskPDF, strLocalFile)
                            File.Copy(strLocalFile, strLocalFile.Replace("C:\Lorlevo\", DrivePath))
                            Dim strStore As String = RetrieveValue("Stores", "IDStore", "Store", IDStore)
                            Feedback(Nothing, "Creating report " & IDTask, "")
                            ManageOneDrive(strStore, strLocalFile, IDTask, IDStore)
                        End If
                    Catch ex As Exception
                        ' An error on one task is logged and the loop moves to the next task.
                        Feedback(ex, ex.Message, "")
                    End Try
                    rsData.MoveNext()
                Loop
            End If
            rsData.Close()
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Copies a report PDF into a dated tree under the PrimaryDrive setting: the year of Tasked,
    ''' then area, region, store and a lettered month folder. The file name joins store, type,
    ''' person and the Tasked date. For a task tasked in March, the file lands in the C. March
    ''' folder as Store_Type_Person_ddMMyyyy.pdf.
    ''' </summary>
    Private Sub ManageOneDrive(Store As String, Path As String, IDTask As Double, IDStore As Double)
        Try
            Dim Tasked As Date = RetrieveValue("Tasks", "IDTask", "Tasked", IDTask)
            Dim strRegion As String = RetrieveValue("Stores", "IDStore", "Region", IDStore)
            Dim strArea As String = RetrieveValue("Stores", "IDStore", "Area", IDStore)
            Dim TaskType As String = RetrieveData("Select TaskType FROM Tasks JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE IDTask = " & IDTask, "TaskType", False, False)
            Dim PersonName As String = RetrieveData("SELECT Persons.Name FROM Tasks INNER JOIN Persons ON Tasks.IDPerson = Persons.IDPerson WHERE (Tasks.IDTask = " & IDTask & ")", "Name", False, False)
            ' The setting is used directly as a prefix, so it must end with a path separator.
            Dim Drive As String = My.Settings.PrimaryDrive
            Dim cArea As String = Drive & Year(Tasked) & "\" & strArea & "\"
            Dim cRegion As String = cArea & strRegion & "\"
            Dim cStore As String = cRegion & Store & "\"
            Dim strMonthName As String = MonthName(Month(Tasked), False)
            ' The letters A to L make month folders sort in calendar order by name; a month name
            ' that MonthName returns in another language matches no case and is used unchanged.
            Select Case strMonthName
                Case "January"
                    strMonthName = "A. January"
                Case "February"
                    strMonthName = "B. February"
                Case "March"
                    strMonthName = "C. March"
                Case "April"
                    strMonthName = "D. April"
                Case "May"
                    strMonthName = "E. May"
                Case "June"
                    strMonthName = "F. June"
                Case "July"
                    strMonthName = "G. July"
                Case "August"
                    strMonthName = "H. August"
                Case "September"
                    strMonthName = "I. September"
                Case "October"
                    strMonthName = "J. October"
                Case "November"
                    strMonthName = "K. November"
                Case "December"
                    strMonthName = "L. December"
            End Select
            Dim cMonth As String = cStore & strMonthName & "\"

            Dim cFile As String = cMonth & Store & "_" & TaskType & "_" & PersonName & "_" & Format(Tasked, "ddMMyyyy") & ".pdf"
            ' CreateDirectory also creates missing parent folders, so creating cMonth before
            ' cStore still works and the later cStore check finds the folder already present.
            If Not Directory.Exists(cArea) Then IO.Directory.CreateDirectory(cArea)
            If Not Directory.Exists(cRegion) Then IO.Directory.CreateDirectory(cRegion)
            If Not Directory.Exists(cMonth) Then IO.Directory.CreateDirectory(cMonth)
            If Not Directory.Exists(cStore) Then IO.Directory.CreateDirectory(cStore)
            ' Overwrite is on, so a second report for the same store, type, person and day
            ' replaces the earlier file.
            File.Copy(Path, cFile, True)
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Completes and scores a task's checklist. It inserts an answer for each checklist question
    ''' that has none and resets every answer to the question's Pass default. It then applies
    ''' buffered responses and comments, links photos to answers, and writes totals to Tasks and a
    ''' Failed/Passed pair to Perform. The buffer must be applied after the reset, or the recorded
    ''' responses would be lost.
    ''' </summary>
    Private Sub DefaultAnswers(IDTask As Double, IDChecklist As Double)
        Try
            ' New answers take the question's Pass value as their response and an empty comment;
            ' questions that already have an answer are skipped, so a rerun inserts nothing new.
            ExecuteCommand("Insert Into Answers (IDTask, IDQuestion, Response, Comment) SELECT " & IDTask & " AS IDTask, Questions.IDQuestion, Pass AS Response, '' AS Comment FROM Questions INNER JOIN Sections ON Questions.IDSection = Sections.IDSection WHERE (Sections.IDChecklist = " & IDChecklist & ") AND (IDQuestion NOT IN (Select IDQuestion FROM Answers WHERE IDTask = " & IDTask & "))")
            ' Every answer of the task returns to its default, including answers set on an earlier
            ' run; the buffer pass below reapplies the recorded responses.
            ExecuteCommand("UPDATE Answers SET Response = Questions.Pass FROM Answers INNER JOIN Questions ON Answers.IDQuestion = Questions.IDQuestion WHERE (Answers.IDTask = " & IDTask & ")")
            Feedback(Nothing, "Managing answers " & IDTask, "")
            ' Buffered rows are applied in IDAnswer order, so when a question has several, the
            ' last one applied wins; only rows whose question already has an answer for this task
            ' are used.
            Dim rsData As Recordset = RecordsetCreator("Select * FROM AnswerBuffer WHERE IDQuestion IN (Select IDQuestion FROM Answers WHERE IDTask = " & IDTask & ") AND IDTask = " & IDTask & " ORDER BY IDAnswer")
            If rsData.EOF Then
                'Nothing to do
            Else
                Do While Not rsData.EOF
                    Dim IDAnswer As Double = rsData.Fields("IDAnswer").Value
                    Dim IDQuestion As Double = rsData.Fields("IDQuestion").Value
                    Dim IsChecked As String = rsData.Fields("IsChecked").Value
                    Dim Comment As String = rsData.Fields("Comment").Value
                    Dim nResponse As Integer = 0
                    ' Only the text YES, in any letter case, counts as checked and gives response
                    ' 1; any other text gives 0.
                    If IsChecked.ToUpper = "YES" Then nResponse = 1
                    ExecuteCommand("Update Answers SET Response = " & nResponse & ", Comment = '" & CleanString(Comment, False, False, False) & "' WHERE IDTask = " & IDTask & " AND IDQuestion = " & IDQuestion)
                    Dim UpdateAnswer As Double = RetrieveData("Select IDAnswer FROM Answers WHERE IDTask = " & IDTask & " AND IDQuestion = " & IDQuestion, "IDAnswer", False, False)
                    ExecuteCommand("Update AnswerBuffer SET Processed = 1 WHERE IDAnswer = " & IDAnswer)
                    rsData.MoveNext()
                Loop
            End If
            rsData.Close()
            Feedback(Nothing, "Managing photos " & IDTask, "")
            ' Each photo of this task is attached to the answer for its question.
            rsData = RecordsetCreator("Select * FROM AnswerPhotos WHERE IDQuestion IN (Select IDQuestion FROM Answers WHERE IDTask = " & IDTask & ") AND IDTask = " & IDTask)
            If rsData.EOF Then
                'Nothing to do
            Else
                Do While Not rsData.EOF
                    Dim IDPhoto As Double = rsData.Fields("IDPhoto").Value
                    Dim IDQuestion As Double = rsData.Fields("IDQuestion").Value
                    Dim UpdateAnswer As Double = RetrieveData("Select IDAnswer FROM Answers WHERE IDTask = " & IDTask & " AND IDQuestion = " & IDQuestion, "IDAnswer", False, False)
                    ExecuteCommand("Update AnswerPhotos SET Processed = 1, IDAnswer = " & UpdateAnswer & " WHERE IDPhoto = " & IDPhoto)
                    rsData.MoveNext()
                Loop
            End If
            rsData.Close()
            Dim nWeight As Integer = 10
            ' Issues counts failed answers and Answers counts all of them; below, Potential sums
            ' the weights of all answered questions and Score sums those that passed.
            Dim Issues As Integer = RetrieveData("Select COUNT(IDAnswer) AS Issues FROM Answers JOIN Questions ON Answers.IDQuestion = Questions.IDQuestion WHERE Response = 0 AND IDTask = " & IDTask, "Issues", False, False)
            Dim Answers As Integer = RetrieveData("Select COUNT(IDAnswer) AS Answers FROM Answers JOIN Questions ON Answers.IDQuestion = Questions.IDQuestion WHERE IDTask = " & IDTask, "Answers", False, False)
            Dim Potential As Integer = RetrieveData("Select SUM(Weight) AS Potential FROM Answers JOIN Questions ON Answers.IDQuestion = Questions.IDQuestion WHERE IDTask = " & IDTask, "Potential", False, False)
            Dim Score As Integer = RetrieveData("Select SUM(Weight) AS Score FROM Answers JOIN Questions ON Answers.IDQuestion = Questions.IDQuestion WHERE Response = 1 AND IDTask = " & IDTask, "Score", False, False)
            Dim Critical As Integer = RetrieveData("Select COUNT(DISTINCT Answers.IDQuestion) AS Critical FROM Answers JOIN Questions ON Answers.IDQuestion = Questions.IDQuestion WHERE Questions.IsCritical = 1 AND Response = 0 AND IDTask = " & IDTask, "Critical", False, False)
            ' Each failed critical question costs a flat 10 points. For example, Score 150 with 2
            ' failed critical questions gives CritTotal 20 and ActualScore 130, and with Potential
            ' 200, Failed is 70.
            Dim CritTotal As Integer = Critical * nWeight
            Dim ActualScore As Integer = Score - CritTotal
            Dim Average As Integer = RetrieveData("SELECT AVG(Correct) AS Average FROM AnswersPerSection WHERE IDTask = " & IDTask & " GROUP BY IDTask", "Average", False, False)
            Dim Failed As Integer = Potential - ActualScore
            Dim nRating As Double = 100
            ' Rating is the pass percentage and stays 100 when there are no issues, so no division
            ' happens when there are no answers. For example, 20 answers with 5 issues give (20 -
            ' 5) / 20 * 100 = 75.
            If Issues > 0 Then nRating = (Answers - Issues) / Answers * 100
            Dim Started As Date = Now()
            Try
                ' Started is the earliest buffered answer time; if that lookup throws, the task's
                ' Tasked time is used instead.
                Started = RetrieveData("Select TOP 1 Registered FROM AnswerBuffer WHERE IDTask = " & IDTask & " ORDER BY Registered", "Registered", False, False)
            Catch ex As Exception
                Started = RetrieveData("Select TOP 1 Tasked FROM Tasks WHERE IDTask = " & IDTask, "Tasked", False, False)
            End Try
            ' Status becomes Admin phase; TotalScore stores the score after critical deductions,
            ' and Critical stores the deduction in points rather than the number of questions.
            ExecuteCommand("Update Tasks SET Status = 'Admin phase', Issues = " & Issues & ", Answers = " & Answers & ", Rating = " & Format(nRating, "0.00") & ", Potential = " & Format(Potential, "0.00") & ", Score = " & Format(Score, "0.00") & ", Average = " & Format(Average, "0.00") & ", Started = '" & Format(Started, "yyyy-MM-dd HH:mm:ss") & "', TotalScore = " & ActualScore & ", Critical = " & CritTotal & " WHERE IDTask = " & IDTask)
            ' Existing Perform rows are cleared first, so a rerun replaces the Failed/Passed pair
            ' instead of adding another.
            ExecuteCommand("DELETE FROM Perform WHERE IDTask = " & IDTask)
            ExecuteCommand("INSERT INTO Perform (IDTask, Marker, Stat) VALUES (" & IDTask & ", 'Failed', " & Failed & ")")
            ExecuteCommand("INSERT INTO Perform (IDTask, Marker, Stat) VALUES (" & IDTask & ", 'Passed', " & ActualScore & ")")
            Feedback(Nothing, "Answers completed" & IDTask, "")
            ' DoEvents lets the form process pending messages between tasks, while the tick
            ' handler keeps the timer off.
            Application.DoEvents()
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Latch for the Monday weekly run. It is held only in memory and starts False, so starting the
    ''' engine on a Monday runs the weekly work on the first connected tick, even if it already ran
    ''' earlier that day.
    ''' </summary>
    Private bWeekly As Boolean = False
    ''' <summary>
    ''' Mails each failed, unmanaged answer of processed, inactive tasks to every member of the
    ''' question's department, then marks the answer managed with IDCorrection -1. Answers whose
    ''' question has no department above zero are marked managed without any mail, so each answer is
    ''' handled once.
    ''' </summary>
    Private Sub ManageCorrections()
        Try
            Dim rsData As Recordset = RecordsetCreator("SELECT Answers.IDAnswer, Answers.IDTask, Questions.IDQuestion, Questions.Question, Answers.Comment, Questions.IDDepartment FROM Answers INNER JOIN Questions ON Answers.IDQuestion = Questions.IDQuestion WHERE (Answers.Managed = 0) AND (Answers.Response = 0) AND Answers.IDTask IN (SELECT IDTask FROM Tasks WHERE Processed = 1 AND Active = 0)")
            If rsData.EOF Then
                'Nothing to do
            Else
                Do While Not rsData.EOF
                    Dim IDTask As Double = rsData.Fields("IDTask").Value
                    Dim IDAnswer As Double = rsData.Fields("IDAnswer").Value
                    Dim IDQuestion As Double = rsData.Fields("IDQuestion").Value
                    Dim IDDept As Double = rsData.Fields("IDDepartment").Value
                    Dim Comment As String = rsData.Fields("Comment").Value
                    Dim Question As String = rsData.Fields("Question").Value
                    ' Store and type come from the same joined query, run twice to read one column
                    ' each time.
                    Dim IDStore As Double = RetrieveData("SELECT Answers.IDAnswer, Tasks.IDTask, Tasks.IDStore, TaskTypes.TaskType FROM Answers INNER JOIN Tasks ON Answers.IDTask = Tasks.IDTask INNER JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE (Answers.IDAnswer = " & IDAnswer & ")", "IDStore", False, False)
                    Dim CheckType As String = RetrieveData("SELECT Answers.IDAnswer, Tasks.IDTask, Tasks.IDStore, TaskTypes.TaskType FROM Answers INNER JOIN Tasks ON Answers.IDTask = Tasks.IDTask INNER JOIN TaskTypes ON Tasks.IDType = TaskTypes.IDType WHERE (Answers.IDAnswer = " & IDAnswer & ")", "TaskType", False, False)
                    Dim strCompleted As String = RetrieveData("SELECT FORMAT(Tasks.Completed, 'yyyy-MM-dd') AS Completed FROM Tasks WHERE (IDTask = " & IDTask & ")", "Completed", False, False)
                    Dim strStore As String = RetrieveData("SELECT Store FROM Stores WHERE IDStore = " & IDStore, "Store", False, False)
                    Dim IDCorrection As Double = -1
                    ' A returned 0 is taken to mean there is no completion date, and today's date
                    ' is used in the subject instead.
                    If strCompleted = "0" Then strCompleted = Format(Now, "yyyy-MM-dd")
                    If IDDept > 0 Then
                        Dim rsPerson As Recordset = RecordsetCreator("SELECT Persons.Name, Persons.Mail, DepartmentPersons.IDDepartment FROM DepartmentPersons INNER JOIN Persons ON DepartmentPersons.IDPerson = Persons.IDPerson WHERE (DepartmentPersons.IDDepartment = " & IDDept & ")")
                        If rsPerson.EOF Then
                            'Nothing to do
                        Else
                            Do While Not rsPerson.EOF
                                Dim DeptName As String = rsPerson.Fields("Name").Value
                                Dim DeptMail As String = rsPerson.Fields("Mail").Value
                                ' The subject reads as type at store on yyyy-MM-dd, and it is the
                                ' same for every member of the department.
                                Dim cSubject As String = CheckType & " at " & strStore & " on " & strCompleted
                                Dim cBody As String = "Hi " & HtmlText(DeptName) & "<br><br>
Please address the following issue inside your mandate:<br>"

                                cBody = cBody & "<b>Task ID:" & IDTask & "</b><br>"
                                cBody = cBody & "<b>" & HtmlText(Question) & " = FAILED</b><br>"

                                cBody = cBody & HtmlText(Comment) & "<br>"
                                cBody = cBody & "<br>Regards<br>The assessment system"
                                ' Department mails have no attachment and pass 0 as the store id.
                                SendMail(DeptMail, cBody, cSubject, "", False, 0)
                                rsPerson.MoveNext()
                            Loop
                        End If
                        rsPerson.Close()
                    End If
                    ' The answer is marked managed even when no department member was found, so it
                    ' is not selected again.
                    ExecuteCommand("Update Answers SET IDCorrection = " & IDCorrection & ", Managed = 1 WHERE IDAnswer = " & IDAnswer)
                    rsData.MoveNext()
                Loop
            End If
            rsData.Close()
        Catch ex As Exception
            Feedback(ex, ex.Message, "")
        End Try
    End Sub
End Class

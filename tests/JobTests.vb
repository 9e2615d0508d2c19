' One test a job: each seeds the database, starts Automator.exe and checks what the tick did.
Public Class JobTests

    ''' <summary>
    ''' Run polls this as the stop condition for most jobs, because the tick sets Tasks.Processed
    ''' once it has finished the task.
    ''' </summary>
    Private Shared Function Processed(ByVal IDTask As Integer) As Boolean
        Return CBool(Sql("SELECT Processed FROM Tasks WHERE IDTask = @p0", IDTask))
    End Function

    <Fact>
    Public Sub StartOpensTheWindowWithItsTitle()
        Reset()
        Dim Windows As String = ""
        ' Run calls this every half second until it holds or a minute passes, so Windows keeps the
        ' last xwininfo listing for the assertion below.
        Run(Function()
                Using Tree As Process = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    Windows = Tree.StandardOutput.ReadToEnd()
                End Using
                Return Windows.Contains("Velnetix|Automator engine")
            End Function)
        ' xwininfo prints each window name in double quotes, so the quotes match the whole title
        ' and not part of a longer one.
        Assert.Contains("""Velnetix|Automator engine""", Windows)
    End Sub

    <Fact>
    Public Sub ObservationPassLinksPhotosAndMailsTheObservations()
        Reset()
        Sql("INSERT INTO Tasks (IDType, IDStore, IDPerson, Tasked, Started, Ended, Manager) VALUES (1, 1, 1, '2026-12-10 08:00', '2026-12-10 09:00', '2026-12-10 10:30', 'Carl')")
        ' The first observation's text holds < and &, which the mail must carry escaped as &lt;
        ' and &amp;.
        Sql("INSERT INTO Observations (IDTask, GUID, Observation, Correction, Deadline) VALUES (1, 'g-1', @p0, 'Move the boxes', '2026-12-12 17:00'), (1, 'g-2', 'Lights out', 'Replace bulbs', '2026-12-15 12:00')", "Boxes < 1m from exit & blocked")
        ' One photo for g-1 and two for g-2; each is linked to the observation with its GUID,
        ' which gives 1, 2, 2 by IDPhoto.
        Sql("INSERT INTO AnswerPhotos (IDTask, GUID) VALUES (1, 'g-1'), (1, 'g-2'), (1, 'g-2')")
        Run(Function() Processed(1))
        Assert.True(Processed(1))
        Assert.Equal("1 1,2 1,2 1", Sql("SELECT GROUP_CONCAT(CONCAT(IDObservation, ' ', Processed) ORDER BY IDPhoto) FROM AnswerPhotos"))
        Dim Mail As String = Mails().Single()
        Assert.Equal("Observation: 1", Header(Mail, "Subject"))
        ' A single mail for both observations goes to Ann, the task's person, and Bob, who runs
        ' its store.
        Assert.Equal("ann@example.test, bob@example.test", Header(Mail, "To"))
        ' Observations are numbered in order, and deadlines are shown day first: 2026-12-15 12:00
        ' appears as 15/12/2026 12:00:00.
        Assert.Matches("(?s)<label>1</label><br><label>Boxes &lt; 1m from exit &amp; blocked</label>.*Move the boxes.*12/12/2026 17:00:00.*" &
                       "<label>2</label><br><label>Lights out</label>.*Replace bulbs.*15/12/2026 12:00:00", Mail)
    End Sub

    ''' <summary>The visit's PDF in C:/Lorlevo and OneDrive, filed under PrimaryDrive, and mailed
    ''' to Ann with the manager in CC.</summary>
    Private Shared Sub AssertReport(ByVal Work As String, ByVal FileName As String, ByVal Report As String, ByVal Parameter As String, ByVal Subject As String)
        ' The path is built from the year, then the seeded store's Area, Region and name, then the
        ' month folder.
        Dim Pdf As String = File.ReadAllText(Path.Combine(PrimaryDrive, "2026", "Metro", "North", "Central", "L. December", FileName))
        Assert.Contains(Report, Pdf)
        ' The report service writes each parameter line as a PDF string in parentheses, so
        ' "(IDTask: 1)" matches the whole line.
        Assert.Contains("(" & Parameter & ")", Pdf)
        Assert.Single(Directory.GetFiles(Path.Combine(Work, "C:", "Lorlevo")))
        Assert.Single(Directory.GetFiles(Path.Combine(Work, "OneDrive")))
        Dim Mail As String = Mails().Single()
        Assert.Equal(Subject, Header(Mail, "Subject"))
        Assert.Equal("ann@example.test, bob@example.test", Header(Mail, "To"))
        Assert.Equal("manager@storegroup.example", Header(Mail, "Cc"))
        Assert.Contains("content-disposition: attachment", Mail)
    End Sub

    <Fact>
    Public Sub TaskPassScoresFilesAndMailsTheVisit()
        Reset()
        Sql("INSERT INTO Tasks (IDType, IDStore, IDPerson, Tasked, Ready) VALUES (1, 1, 1, '2026-12-10 08:00:00', 1)")
        ' Three buffered answers, for questions 1 to 3; 'No' counts as a failure whatever its
        ' case, and question 4 has no buffered answer.
        Sql("INSERT INTO AnswerBuffer (IDTask, IDQuestion, IsChecked, Comment, Registered) VALUES (1, 1, 'yes', 'très bien', '2026-12-10 09:15:00'), (1, 2, 'No', 'blocked', '2026-12-10 09:20:00'), (1, 3, 'yes', '', '2026-12-10 09:25:00')")
        Dim Work As String = Run(Function() Processed(1))
        Assert.True(Processed(1))
        ' All four questions get an answer row: the buffered ones with 1 or 0 and their comments,
        ' and question 4 with 1 and an empty comment.
        Assert.Equal("1 très bien,0 blocked,1 ,1 ", Sql("SELECT GROUP_CONCAT(CONCAT(Response, ' ', Comment) ORDER BY IDQuestion) FROM Answers WHERE IDTask = 1"))
        ' 4 answers, 1 issue; weights 10 + 30 + 40 of 100 passed, less 10 for the failed critical one.
        Assert.Equal("Admin phase 1 4 75 100 80 75 70 10 2026-12-10 09:15:00",
                     Sql("SELECT CONCAT_WS(' ', Status, Issues, Answers, Rating, Potential, Score, Average, TotalScore, Critical, Started) FROM Tasks"))
        ' Perform records the TotalScore of 70 as passed and the remaining 30 of the 100 as
        ' failed.
        Assert.Equal("Failed 30,Passed 70", Sql("SELECT GROUP_CONCAT(CONCAT(Marker, ' ', Stat) ORDER BY Marker) FROM Perform WHERE IDTask = 1"))
        ' The file name joins the store, the task type, the person's first name and the visit's
        ' date as ddMMyyyy.
        AssertReport(Work, "Central_Visit_Ann_10122026.pdf", "Visit.rpt", "IDTask: 1", "Result from Visit: Central")
    End Sub

    <Fact>
    Public Sub CapturePassFilesAndMailsTheStoreReportWithoutScoring()
        Reset()
        Sql("INSERT INTO Tasks (IDType, IDStore, IDPerson, Tasked, Ready) VALUES (2, 1, 1, '2026-12-10 08:00:00', 1)")
        Sql("INSERT INTO AnswerBuffer (IDTask, IDQuestion, IsChecked) VALUES (1, 1, 'yes')")
        Dim Work As String = Run(Function() Processed(1))
        Assert.True(Processed(1))
        ' A capture task builds no answers and gets no phase in Status; its report is Metrics.rpt
        ' keyed by IDStore rather than Visit.rpt keyed by IDTask.
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM Answers"))
        Assert.Equal("", Sql("SELECT Status FROM Tasks"))
        AssertReport(Work, "Central_Capture_Ann_10122026.pdf", "Metrics.rpt", "IDStore: 1", "Result from Capture: Central")
    End Sub

    ''' <summary>The Monday of the database's Sunday-first week, plus the days given.</summary>
    Private Shared Function ThisWeek(ByVal Days As Integer) As Date
        ' DAYOFWEEK counts Sunday as 1, so adding 2 - DAYOFWEEK lands on Monday: a Wednesday (4)
        ' goes back 2 days and a Sunday (1) goes forward 1.
        Return CDate(Sql("SELECT DATE_ADD(CURDATE(), INTERVAL 2 - DAYOFWEEK(CURDATE()) DAY)")).AddDays(Days)
    End Function

    <Fact>
    Public Sub WeeklyPassOnMondayBuildsWeekliesAndMailsTheWeek()
        Reset()
        Sql("INSERT INTO Stores (Store, IDPerson) VALUES ('East', 2)")
        ' A year before last week's Tuesday, in the same week of its year (SQL Server's DATEPART(wk)).
        Dim Week As Func(Of Date, Integer) = Function(d) Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday)
        ' 364 days is 52 whole weeks, so the weekday is kept; the next line then moves the date by
        ' 7 days for each week of difference in week number.
        Dim LastYear As Date = ThisWeek(-6).AddDays(-364)
        LastYear = LastYear.AddDays(7 * (Week(ThisWeek(-6)) - Week(LastYear)))
        ' Last week's Tuesday and Thursday, a pending task of this week, East's Tuesday, and the task of a year before.
        Sql("INSERT INTO Tasks (IDType, IDStore, IDPerson, Tasked, Completed) VALUES (3, 1, 1, @p0, @p0), (3, 1, 1, @p1, @p1), (3, 1, 1, @p2, NULL), (3, 2, 1, @p0, @p0), (3, 1, 1, @p3, @p3)", ThisWeek(-6), ThisWeek(-4), ThisWeek(0), LastYear)
        Sql("INSERT INTO Answers (IDTask, IDQuestion, Value) VALUES (1, 1, 4.5)")
        Sql("INSERT INTO AnswerBuffer (IDTask, IDQuestion, IsChecked) VALUES (1, 1, 'yes'), (1, 2, 'no'), (2, 1, 'no'), (2, 2, 'YES'), (4, 1, 'no'), (4, 2, 'yes'), (4, 3, 'yes'), (4, 4, 'no')")
        ' The clock is set to this week's Monday at 09:00, and Run stops once both store mails
        ' have arrived.
        Dim Work As String = Run(Function() Mails().Length > 1, ThisWeek(0).ToString("yyyy-MM-dd") & " 09:00:00")
        ' All five tasks are marked processed, including the pending one and the one from a year
        ' before.
        Assert.Equal(5L, Sql("SELECT COUNT(*) FROM Tasks WHERE Processed = 1"))
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM Answers WHERE IDTask = 5"))
        Dim Days As String = "SELECT GROUP_CONCAT(CONCAT(Tuesday, Thursday, ' ', TuesdayValue) ORDER BY IDQuestion) FROM Weeklies WHERE IDStore = @p0 AND Store = @p1 AND TaskType = 'Daily check' AND WeekStart = @p2"
        ' For each question, the Tuesday and Thursday flags come first, then TuesdayValue;
        ' question 1 keeps the 4.5 already in Answers, 'YES' counts as a pass, and the unanswered
        ' questions 3 and 4 come out as 0 and 1, the Pass values seeded for them.
        Assert.Equal("10 4.5,01 0,00 0,11 0", Sql(Days, 1, "Central", ThisWeek(-7)))
        ' East has only the Tuesday task 4, so every Thursday flag is 0.
        Assert.Equal("00 0,10 0,10 0,00 0", Sql(Days, 2, "East", ThisWeek(-7)))
        ' Each of the four Central rows points its Tuesday and Thursday answers at the rows built
        ' for tasks 1 and 2, and every other day and value is zero.
        Assert.Equal(4L, Sql("SELECT COUNT(*) FROM Weeklies W JOIN Answers A ON A.IDTask = 1 AND A.IDQuestion = W.IDQuestion JOIN Answers B ON B.IDTask = 2 AND B.IDQuestion = W.IDQuestion " &
            "WHERE W.TuesdayAnswer = A.IDAnswer AND W.ThursdayAnswer = B.IDAnswer AND W.ThursdayValue = 0 AND Sunday + SundayAnswer + SundayValue + Monday + MondayAnswer + MondayValue + " &
            "Wednesday + WednesdayAnswer + WednesdayValue + Friday + FridayAnswer + FridayValue + Saturday + SaturdayAnswer + SaturdayValue = 0"))
        Assert.Equal({"Result from Daily check: Central", "Result from Daily check: East"}, Mails().Select(Function(m) Header(m, "Subject")).OrderBy(Function(t) t))
        Dim Pdfs As String() = Directory.GetFiles(Path.Combine(Work, "C:", "Lorlevo"))
        Assert.Equal(2, Pdfs.Length)
        For Each Pdf As String In Pdfs.Select(AddressOf File.ReadAllText)
            Assert.Contains("Weekly.rpt", Pdf)
            ' DateFrom is last week's Monday at midnight, the same date as the WeekStart of the
            ' rows above.
            Assert.Contains("(DateFrom: " & ThisWeek(-7).ToString("yyyy-MM-dd") & " 00:00:00)", Pdf)
        Next
    End Sub

    <Fact>
    Public Sub WeeklyPassDoesNothingOnOtherDays()
        Reset()
        ' A daily-check task from last week, and a visit already processed whose failed answer
        ' feeds the corrections pass.
        Sql("INSERT INTO Tasks (IDType, IDStore, IDPerson, Tasked, Completed) VALUES (3, 1, 1, @p0, @p0), (1, 1, 1, @p0, @p0)", ThisWeek(-6))
        Sql("UPDATE Tasks SET Processed = 1 WHERE IDTask = 2")
        ' The corrections pass runs after the weekly one: once it has managed this answer, the
        ' weekly pass has had its turn.
        Sql("INSERT INTO Answers (IDTask, IDQuestion, Response) VALUES (2, 1, 0)")
        Run(Function() CBool(Sql("SELECT Managed FROM Answers")), ThisWeek(1).ToString("yyyy-MM-dd") & " 09:00:00")
        Assert.True(CBool(Sql("SELECT Managed FROM Answers")))
        Assert.False(Processed(1))
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM Weeklies"))
        Assert.Empty(Mails())
    End Sub

    <Fact>
    Public Sub CorrectionsPassMailsEachFailureToItsDepartment()
        Reset()
        Sql("INSERT INTO Persons (Name, Surname, Mail) VALUES ('Cleo', 'Stone', 'cleo@example.test')")
        Sql("INSERT INTO DepartmentPersons (IDDepartment, IDPerson) VALUES (7, 2), (7, 3)")
        ' Only question 2 belongs to department 7, whose members are Bob and Cleo.
        Sql("UPDATE Questions SET IDDepartment = 7 WHERE IDQuestion = 2")
        Sql("INSERT INTO Tasks (IDType, IDStore, IDPerson, Tasked, Completed, Processed) VALUES (1, 1, 1, '2026-12-10 08:00:00', '2026-12-10 11:00:00', 1)")
        ' Two failures, question 2 with a department and question 3 without one, and one pass.
        Sql("INSERT INTO Answers (IDTask, IDQuestion, Response, Comment) VALUES (1, 2, 0, 'Boxes in front'), (1, 3, 0, ''), (1, 4, 1, '')")
        Run(Function() CInt(Sql("SELECT COUNT(*) FROM Answers WHERE Managed = 1")) = 2)
        ' Both failures are managed with IDCorrection -1, and the passing answer stays at 0.
        Assert.Equal("1 -1,1 -1,0 0", Sql("SELECT GROUP_CONCAT(CONCAT(Managed, ' ', IDCorrection) ORDER BY IDAnswer) FROM Answers"))
        Dim Sent As String() = Mails()
        ' Each department member gets one mail for the failure of question 2; question 3 has no
        ' department and sends none.
        Assert.Equal({"bob@example.test", "cleo@example.test"}, Sent.Select(Function(m) Header(m, "To")).OrderBy(Function(t) t))
        For Each Mail As String In Sent
            Assert.Equal("Visit at Central on 2026-12-10", Header(Mail, "Subject"))
            Assert.Contains("<b>Task ID:1</b><br><b>Fire exit clear = FAILED</b><br>Boxes in front<br>", Mail)
        Next
    End Sub
End Class

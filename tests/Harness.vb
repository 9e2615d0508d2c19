' What the tests share: the database they seed, the Maildir the SMTP stand-in writes, and the
' program started as its users start it. scripts/run.sh test starts the services first.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Harness
    Private Const ConnectionString As String = "Server=127.0.0.1;Database=automator;User ID=automator;Password=automator"
    Private ReadOnly Tables As String() = {"Persons", "DepartmentPersons", "Stores", "Checklists", "Sections", "Questions", "TaskTypes", "Tasks",
        "Answers", "AnswerBuffer", "Observations", "AnswerPhotos", "SignaturesOps", "SignaturesStore", "Perform", "Rules", "Weeklies"}
    Private ReadOnly Settings As Global.Automator.My.MySettings = Global.Automator.My.MySettings.Default
    Public ReadOnly PrimaryDrive As String

    ''' <summary>Mono's settings provider reads no config file in the test's app domain, so the
    ''' values of App.config are copied into My.Settings, where FunctionBAS reads them.</summary>
    Sub New()
        Dim Section As Configuration.ClientSettingsSection = Configuration.ConfigurationManager.GetSection("applicationSettings/Automator.My.MySettings")
        For Each Setting As Configuration.SettingElement In Section.Settings
            Settings(Setting.Name) = Convert.ChangeType(Setting.Value.ValueXml.InnerText, Settings.Properties(Setting.Name).PropertyType)
        Next
        PrimaryDrive = Settings.PrimaryDrive.Replace("\", "/")
    End Sub

    Public Sub SetTestMode(ByVal Value As Boolean)
        Settings("TestMode") = Value
    End Sub

    ''' <summary>Runs SQL with its values as the parameters @p0, @p1, ...; answers the first value
    ''' of the first row.</summary>
    Public Function Sql(ByVal Text As String, ByVal ParamArray Values As Object()) As Object
        Using Connection As New MySqlConnection(ConnectionString)
            Connection.Open()
            Using Command As New MySqlCommand(Text, Connection)
                For i As Integer = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Empties the database, the Maildir and the filed reports, then seeds two persons,
    ''' a store run by Bob, a checklist of two sections and four questions, and three task types.</summary>
    Public Sub Reset()
        For Each Table As String In Tables
            Sql("TRUNCATE TABLE " & Table)
        Next
        For Each Mail As String In Directory.GetFiles(MailDir(), "*")
            File.Delete(Mail)
        Next
        If Directory.Exists(PrimaryDrive) Then Directory.Delete(PrimaryDrive, True)
        Sql("INSERT INTO Persons (Name, Surname, Mail) VALUES ('Ann', 'Smith', 'ann@example.test'), ('Bob', 'Jones', 'bob@example.test')")
        Sql("INSERT INTO Stores (Store, IDPerson, Region, Area) VALUES ('Central', 2, 'North', 'Metro')")
        Sql("INSERT INTO Checklists (Report) VALUES ('Weekly')")
        Sql("INSERT INTO Sections (IDChecklist) VALUES (1), (1)")
        Sql("INSERT INTO Questions (IDSection, Question, Pass, Weight, IsCritical) VALUES (1, 'Clean floor', 1, 10, 0), (1, 'Fire exit clear', 1, 20, 1), (2, 'Prices shown', 0, 30, 0), (2, 'Staff uniform', 1, 40, 0)")
        Sql("INSERT INTO TaskTypes (TaskType, IDChecklist, IsCapture, WeeklyReport) VALUES ('Visit', 1, 0, 0), ('Capture', 1, 1, 0), ('Daily check', 1, 0, 1)")
    End Sub

    Private Function MailDir() As String
        Return Path.Combine(Environment.GetEnvironmentVariable("AUTOMATOR_MAILDIR"), "new")
    End Function

    ''' <summary>The mails received, oldest first.</summary>
    Public Function Mails() As String()
        Return Directory.GetFiles(MailDir()).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Public Function Header(ByVal Mail As String, ByVal Name As String) As String
        Return Text.RegularExpressions.Regex.Match(Mail, "^" & Name & ": (.*?)\r?$", Text.RegularExpressions.RegexOptions.Multiline).Groups(1).Value
    End Function

    ''' <summary>Starts Automator.exe in a new working folder holding C:/Lorlevo, with MONO_IOMAP and
    ''' the OneDrive folder set, on the clock given (faketime) or the real one; stops it once Done
    ''' holds or a minute has passed. Answers the working folder.</summary>
    Public Function Run(ByVal Done As Func(Of Boolean), Optional ByVal Clock As String = Nothing) As String
        Dim Work As String = Path.Combine(Path.GetTempPath(), "automator-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Work, "C:", "Lorlevo"))
        Directory.CreateDirectory(Path.Combine(Work, "OneDrive"))
        Dim Info As New ProcessStartInfo("mono", """" & Environment.GetEnvironmentVariable("AUTOMATOR_EXE") & """") With {
            .UseShellExecute = False, .WorkingDirectory = Work}
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Info.EnvironmentVariables("OneDrive") = Path.Combine(Work, "OneDrive")
        If Clock IsNot Nothing Then
            ' What the faketime command sets, without its parent process.
            Info.EnvironmentVariables("LD_PRELOAD") = "/usr/$LIB/faketime/libfaketime.so.1"
            Info.EnvironmentVariables("FAKETIME") = "@" & Clock
        End If
        Using Program As Process = Process.Start(Info)
            Dim Deadline As Date = Now.AddMinutes(1)
            Try
                Do Until Done() OrElse Now > Deadline OrElse Program.HasExited
                    Threading.Thread.Sleep(500)
                Loop
            Finally
                If Not Program.HasExited Then Program.Kill()
                Program.WaitForExit()
            End Try
        End Using
        Return Work
    End Function
End Module

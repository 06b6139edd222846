Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the stand-ins that stubs/start-standins.sh starts, and runs the built service as the
''' README starts it.
''' </summary>
Module Stand
    Public ReadOnly Db As String = "Data Source=127.0.0.1,1433;Initial Catalog=CubeAD;User ID=svcuser;Password=local"
    Public ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function MailDir() As String
        Dim d = Here
        ' Walks up from the build folder until it reaches a folder that holds stubs. Trimming the
        ' trailing slash first makes GetDirectoryName drop a whole folder rather than only the
        ' slash.
        Do Until Directory.Exists(Path.Combine(d, "stubs"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return Path.Combine(d, ".run", "mail")
    End Function

    Public Function Mails() As String()
        Return Directory.GetFiles(MailDir()).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>
    ''' Every statement goes through ExecuteDataset and returns the first table, so SQL that selects
    ''' nothing ends in select 1 to give it one.
    ''' </summary>
    Public Function Rows(ByVal text As String, ParamArray p() As SqlParameter) As DataRowCollection
        Return SqlHelper.ExecuteDataset(Db, CommandType.Text, text, p).Tables(0).Rows
    End Function

    Public Function Run(ByVal program As String, ByVal args As String, Optional ByVal eventLog As String = "") As Process
        Dim psi As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Here}
        psi.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & eventLog
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Gives an empty string until the service has written to the Application log, so polling never
    ''' fails on a missing folder.
    ''' </summary>
    Public Function EventText(ByVal dir As String) As String
        Dim app = Path.Combine(dir, "Application")
        Return If(Directory.Exists(app), String.Join(vbLf, Directory.GetFiles(app).Select(Function(f) File.ReadAllText(f))), "")
    End Function

    ''' <summary>
    ''' Starts EmailingService.exe under mono-service, waits until the event log holds text as
    ''' often as asked, then stops it with SIGTERM (OnStop) and returns the log.
    ''' </summary>
    Public Function RunService(ByVal text As String, Optional ByVal times As Integer = 1) As String
        ' A fresh folder for each run keeps entries from earlier runs out of the count below.
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim service = Run("mono-service", $"--debug -l:{dir}.lock -d:{Here} EmailingService.exe", dir)
        Dim deadline = Now.AddSeconds(60)
        ' Text found n times splits into n + 1 pieces, so with times = 2 the loop ends at three
        ' pieces. After 60 seconds it stops waiting and leaves it to the asserts to fail.
        Do Until EventText(dir).Split({text}, StringSplitOptions.None).Length > times OrElse Now > deadline
            Thread.Sleep(200)
        Loop
        ' Waiting on kill makes sure the signal has gone out before the 30 second wait for the
        ' service to exit.
        Process.Start("kill", service.Id.ToString()).WaitForExit()
        Assert.True(service.WaitForExit(30000), "the service did not stop")
        Return EventText(dir)
    End Function
End Module

Public Class ServiceTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts with empty email and settings
    ''' tables and an empty mail folder.
    ''' </summary>
    Public Sub New()
        Rows("delete from ScheduledEmails; delete from Settings_Global; select 1")
        Array.ForEach(Directory.GetFiles(MailDir()), AddressOf File.Delete)
    End Sub

    Private Shared Sub Settings(ByVal mailServer As String, Optional ByVal office365 As Boolean = False)
        ' Stores 0 as the timer interval, which ConSettings reads as 5.
        Rows("insert into Settings_Global (ConnectionString, ServiceTimerInterval, MailServer, FromEmail, EmailPassword, UseOffice365, Office365Port, Office365ssl, MailUsername) " &
             "values (@Cnn, 0, @Server, 'service@example.com', 'secret', @Office365, 587, 1, 'mailuser'); select 1",
             New SqlParameter("@Cnn", Db), New SqlParameter("@Server", mailServer), New SqlParameter("@Office365", office365))
    End Sub

    ''' <summary>
    ''' Returns the new id. SCOPE_IDENTITY gives a decimal, hence the CInt, and a missing path is
    ''' sent explicitly as DBNull.
    ''' </summary>
    Private Shared Function Email(ByVal due As Date, ByVal receipients As String, Optional ByVal format As String = "text", Optional ByVal filePath As String = Nothing, Optional ByVal sent As Boolean = False) As Integer
        Return CInt(Rows("insert into ScheduledEmails (DateTimeToSend, sent, Subject, BodyText, Format, Receipients, FilePath) values (@Due, @Sent, 'Greetings', 'Hello there', @Format, @To, @Files); select SCOPE_IDENTITY()",
                         New SqlParameter("@Due", due), New SqlParameter("@Sent", sent), New SqlParameter("@Format", format),
                         New SqlParameter("@To", receipients), New SqlParameter("@Files", If(filePath, CObj(DBNull.Value))))(0)(0))
    End Function

    <Fact>
    Public Sub StartSendsOnlyTheDueUnsentRowsThroughThePlainBranch()
        Settings("127.0.0.1")
        Dim a = Path.GetTempFileName(), b = Path.GetTempFileName()
        ' The empty recipient entries and the trailing comma are dropped, the padded upper-case
        ' format still gives HTML, and both comma-separated paths are attached.
        Email(Now.AddMinutes(-1), "one@example.com,,two@example.com,", " HTML ", a & "," & b)
        Email(Now.AddDays(1), "three@example.com")
        Email(Now.AddMinutes(-1), "four@example.com", sent:=True)

        Assert.Contains("started", RunService("started"))

        Dim mail = Assert.Single(Mails())
        Assert.StartsWith("MAIL FROM: service@example.com" & vbLf & "RCPT TO: one@example.com, two@example.com" & vbLf & "LOGIN: mailuser" & vbLf & "TLS: False", mail)
        Assert.Contains("Subject: Greetings", mail)
        Assert.Contains("content-type: text/html", mail.ToLower())
        Assert.Contains("filename=" & Path.GetFileName(a), mail)
        Assert.Contains("filename=" & Path.GetFileName(b), mail)
        Dim table = Rows("select sent, sentatdatetime from ScheduledEmails order by id")
        ' Only the due unsent row changes: it is marked sent and stamped. The future row stays
        ' unsent, and the already sent row gets no timestamp.
        Assert.Equal({True, False, True}, table.Cast(Of DataRow).Select(Function(r) CBool(r("sent"))))
        Assert.False(IsDBNull(table(0)("sentatdatetime")))
        Assert.True(IsDBNull(table(1)("sentatdatetime")) AndAlso IsDBNull(table(2)("sentatdatetime")))
    End Sub

    <Fact>
    Public Sub Office365BranchSignsInAsFromEmailOverStartTls()
        Settings("localhost", office365:=True)
        Email(Now.AddMinutes(-1), "one@example.com")

        RunService("started")

        Dim mail = Assert.Single(Mails())
        ' Unlike the plain branch, this one signs in as FromEmail rather than MailUsername and
        ' turns TLS on. The format text gives text/plain.
        Assert.StartsWith("MAIL FROM: service@example.com" & vbLf & "RCPT TO: one@example.com" & vbLf & "LOGIN: service@example.com" & vbLf & "TLS: True", mail)
        Assert.Contains("content-type: text/plain", mail.ToLower())
        Assert.True(CBool(Rows("select sent from ScheduledEmails")(0)(0)))

        ' With no port stored, the branch uses the SMTP submission port.
        Rows("update Settings_Global set Office365Port = 0; select 1")
        Email(Now.AddMinutes(-1), "two@example.com")
        RunService("started")
        Assert.Contains(Mails(), Function(m) m.StartsWith("MAIL FROM: service@example.com" & vbLf & "RCPT TO: two@example.com" & vbLf & "LOGIN: service@example.com" & vbLf & "TLS: True"))
    End Sub

    <Fact>
    Public Sub ARefusedSendLeavesTheErrorOnTheUnsentRow()
        Settings("127.0.0.2")
        Email(Now.AddMinutes(-1), "one@example.com")

        RunService("started")

        Dim row = Rows("select sent, ErrorMessage from ScheduledEmails")(0)
        Assert.False(CBool(row("sent")))
        ' The row stays unsent, and its ErrorMessage ends with the refused server's address.
        Assert.EndsWith(" s:127.0.0.2", CStr(row("ErrorMessage")))
    End Sub

    <Fact>
    Public Sub ARowThatCannotBeBuiltIsLoggedAndTheOthersStillGo()
        Settings("127.0.0.1")
        ' The missing attachment stops only this message. The log names its id, and the second row
        ' is still sent.
        Dim bad = Email(Now.AddMinutes(-1), "one@example.com", filePath:="/nonexistent/report.pdf")
        Email(Now.AddMinutes(-1), "two@example.com")

        Assert.Contains("Sending failed for email id " & bad & " ", RunService("started"))

        Assert.Contains("RCPT TO: two@example.com" & vbLf, Assert.Single(Mails()))
    End Sub

    <Fact>
    Public Sub TheTimerRunsTheBatchAgainRightAfterTheStart()
        Settings("127.0.0.1")

        Dim log = RunService("Post emails", 2)

        Assert.Contains("Going into Post Emails", log)
        ' Split is case sensitive, so Going into Post Emails is not counted. Three pieces means
        ' two Post emails entries: one from the start and one from the timer.
        Assert.Equal(3, log.Split({"Post emails"}, StringSplitOptions.None).Length)
    End Sub

End Class

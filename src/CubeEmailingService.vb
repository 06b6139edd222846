' Runs as a Windows service that sends the e-mails queued in the ScheduledEmails table. On start
' it takes the connection string from application settings, sends one batch at once, then starts a
' timer whose callback sends a batch and reschedules itself. Each tick disposes its timer before
' sending and builds a fresh one afterwards, so the wait is counted from the end of a batch. Every
' batch reloads ConSettings first, so the SMTP settings and the interval come from the database at
' that moment. Failures go to the event log through Info, and rows that fail stay unsent for the
' next batch.
Imports System.ComponentModel

Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports System
Imports System.Net
Imports System.Net.Mail
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.Linq.Mapping

Imports EmailingService.General
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class CubeEmailingService

    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Rebuilt on every tick rather than left periodic; Nothing until CrankTimer runs.
    ''' </summary>
    Private WithEvents tCheck As System.Threading.Timer
    Private gen As New General

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point: hands one service instance to the service control manager, which then calls
    ''' OnStart and OnStop.
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New CubeEmailingService}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "FaxCubeEmailingService"
    End Sub

    ''' <summary>
    ''' Creates the timer only if none exists, otherwise does nothing. The first tick fires 10 ms
    ''' later and tCheck_Tick replaces this timer straight away, so the period given here does not
    ''' set the later schedule.
    ''' </summary>
    Public Sub CrankTimer()
        Try
            If tCheck Is Nothing Then
                tCheck = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf tCheck_Tick), Nothing, 10, ConSettings.ServiceTimerInterval * 6000)
            End If
        Catch ex As Exception
            ' Info objects are created only for their constructor's side effect of writing an
            ' event-log entry; these variables are never read, and here the failure is logged
            ' twice.
            Dim firstEntry As Info = New Info(Now & vbCrLf & "Timer Initilaization Failure " & ex.Message & ex.StackTrace)
            Dim secondEntry As Info = New Info(Now.ToString + "  Timer Initilaization Failure " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Protected Sub tCheck_Tick()
        Try
            'Tick Sub Routine
            Try
                ' Disposing first stops this timer from firing again while PostEmails runs.
                tCheck.Dispose()
                Dim tickEntry As Info = New Info(Now.ToString & " Going into Post Emails ")
                PostEmails()
                tCheck.Dispose()
                ' The next batch waits ServiceTimerInterval minutes from now, for example 5 ×
                ' 60000 = 300000 ms; the interval is read after PostEmails reloaded it, so a
                ' changed setting applies at once.
                tCheck = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf tCheck_Tick), Nothing, ConSettings.ServiceTimerInterval * 60000, ConSettings.ServiceTimerInterval * 60000)
            Catch tickEx As Exception
                ' After a failure the next attempt comes sooner: with an interval of 5 the due
                ' time is 5 × 6000 = 30000 ms, then the period is 300000 ms.
                tCheck = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf tCheck_Tick), Nothing, ConSettings.ServiceTimerInterval * 6000, ConSettings.ServiceTimerInterval * 60000)
                Dim tickFailureEntry As Info = New Info(Now.ToString + "  Tick Routine Failure " & tickEx.Message & tickEx.StackTrace)
            End Try
        Finally
            GC.Collect()
        End Try
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Seeds Ccnn so the first GetConnectionValues call can reach the settings table.
        ConSettings.Ccnn = My.Settings.CubeADConnectionString
        ' Sends a batch before the timer exists; it sits outside the Try below, but PostEmails
        ' catches its own exceptions.
        PostEmails()
        Try
            ' log a message to the event viewer
            Dim startedEntry As New Info(Now.ToString + "  started")
            ' The first tick fires 10 ms after this, so a second batch follows the one above
            ' almost immediately.
            CrankTimer()

        Catch exOnStart As Exception
            Dim onStartEntry As New Info(Now.ToString + "  onStart Sub Routine Failure " & exOnStart.Message & exOnStart.StackTrace)
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        Try
            ' If OnStart never created the timer, tCheck is Nothing and the resulting exception is
            ' logged below.
            tCheck.Dispose()
        Catch exOnStop As Exception
            Dim onStopEntry As New Info(Now.ToString + "  onStop Sub Routine Failure " & exOnStop.Message & exOnStop.StackTrace)
        End Try

    End Sub

    Private Sub PostEmails()

        Try
            ' Reloads settings on every batch; if the single settings row cannot be read, the
            ' outer Catch logs it and no mail is sent.
            ConSettings.GetConnectionValues()
            Dim batchEntry As Info = New Info(Now & vbCrLf & "Post emails")
            ' This context is used only to record SMTP error messages, which SubmitChanges in the
            ' Finally below saves.
            Dim db As New DBDataContext(ConSettings.Ccnn)
            Dim smtp As SmtpClient = New SmtpClient
            Dim dueEmails As New DataTable

            ' The Office 365 path sets the port, SSL and an explicit login of FromEmail with
            ' MailPassword; the other path sets only the host and MailUsername credentials,
            ' leaving port and SSL at the SmtpClient defaults.
            If ConSettings.UseOffice365 Then
                smtp.Host = ConSettings.MailServer
                smtp.Port = ConSettings.Office365Port
                smtp.EnableSsl = ConSettings.Office365ssl
                smtp.UseDefaultCredentials = False
                smtp.Credentials = New System.Net.NetworkCredential(ConSettings.FromEmail, ConSettings.MailPassword)
            Else
                smtp.Credentials = New System.Net.NetworkCredential(ConSettings.MailUsername, ConSettings.MailPassword)
                smtp.Host = ConSettings.MailServer
            End If

            Try
                ' Selects rows that are due and not yet sent. If this query fails, dueEmails stays
                ' an empty table and the batch sends nothing.
                Dim selectSql As String = "select * from ScheduledEmails where DateTimeToSend<=@Now and sent=0"
                dueEmails = SqlHelper.ExecuteDataset(ConSettings.Ccnn, CommandType.Text, selectSql, New SqlParameter("@Now", Now)).Tables(0)
            Catch queryEx As Exception
                Dim queryEntry As Info = New Info(Now & vbCrLf & "Post Failure - " & queryEx.Message & vbCrLf & queryEx.StackTrace)
            End Try


            Try
                For Each row As DataRow In dueEmails.Rows

                    Dim message As New MailMessage
                    Try
                        Dim retries As Integer = 0
                        ' Kept as text; used both as the update parameter and to find the entity
                        ' when recording an SMTP error.
                        Dim postid As String = CStr(row("id"))
                        message.From = New MailAddress(ConSettings.FromEmail)
                        ' Body and Subject are converted implicitly, so a NULL in either column
                        ' throws, lands in the row Catch and leaves the row unsent.
                        message.Body = row("BodyText")
                        message.Subject = row("Subject")
                        If row("FilePath") Is DBNull.Value = False Then
                            If row("FilePath").ToString <> "" Then
                                ' A comma-separated list of file paths, each attached as given
                                ' with no trimming; a missing file throws and the whole row is
                                ' skipped.
                                Dim filePaths As String = row("FilePath").ToString
                                For Each attach As String In filePaths.Split(",")
                                    message.Attachments.Add(New Mail.Attachment(attach))
                                Next

                            End If

                        End If

                        ' The check ignores case and surrounding spaces, so " HTML " sends an HTML
                        ' body; anything else, including an empty value, sends plain text.
                        If row("Format").ToString.ToLower.Trim.Equals("html") Then
                            message.IsBodyHtml = True
                        Else
                            message.IsBodyHtml = False
                        End If

                        ' Doubled commas are collapsed once and empty pieces are skipped below;
                        ' for example, "a@x,,b@y," becomes "a@x,b@y," and yields two recipients,
                        ' a@x and b@y.
                        Dim recipients As String = row("Receipients").ToString.Replace(",,", ",")

                        For Each recipient As String In recipients.Split(",")

                            If recipient <> "" Then
                                message.To.Add(recipient)
                            End If
                        Next

SendAgain:
                        Try
                            smtp.Send(message)
                            ' The sent=0 guard leaves a row that is already marked untouched, so
                            ' its first sent time is kept.
                            Dim updateSql As String = "update ScheduledEmails set sent=1,sentatdatetime=@Now where id=@Id and sent=0"
                            ' If this update throws, the general Catch below logs it, but the mail
                            ' has already gone and the row stays unsent, so the next batch selects
                            ' it again.
                            SqlHelper.ExecuteNonQuery(ConSettings.Ccnn, CommandType.Text, updateSql, New SqlParameter("@Now", Now), New SqlParameter("@Id", postid))
                        Catch smtpEx As SmtpException
                            ' retries starts at 0 and a retry happens while it is at most 3,
                            ' giving up to 5 send attempts in all.
                            If retries <= 3 Then
                                ' Resends the same MailMessage, with its recipients and
                                ' attachments, by jumping back to the label.
                                retries = retries + 1
                                GoTo SendAgain
                            Else
                                ' After the last failed attempt the error text is stored on the
                                ' row, which stays unsent and is selected again next batch;
                                ' SubmitChanges in the outer Finally writes the change.
                                Dim datarec As ScheduledEmail = (From q As ScheduledEmail In db.ScheduledEmails
                                                                              Where q.id = postid
                                                                              Select q).First()
                                datarec.ErrorMessage = smtpEx.Message & "-------" & If(smtpEx.InnerException Is Nothing, "", smtpEx.InnerException.Message) & " s:" & ConSettings.MailServer
                            End If


                        Catch writeEx As Exception
                            Dim writeEntry As Info = New Info(Now & vbCrLf & "Scheduled email Failed to write to Database  - " & writeEx.Message & vbCrLf & writeEx.StackTrace)
                        End Try

                    Catch rowEx As Exception
                        ' A failure here affects only this row; the loop continues with the next
                        ' one.
                        Dim rowEntry As Info = New Info(Now & vbCrLf & "Sending failed for email id " & row("id") & "  - " & rowEx.Message & vbCrLf & rowEx.StackTrace)
                    Finally
                        ' Closes the attachment files.
                        message.Dispose()
                    End Try
                Next


            Catch ex As Exception

                Dim batchFailureEntry As Info = New Info(Now & vbCrLf & "Scheduled email sending failed to process batch - " & ex.Message & vbCrLf & ex.StackTrace)
            Finally
                ' Runs even when the loop fails, so the client is released and the error messages
                ' recorded so far are saved.
                smtp.Dispose()
                db.SubmitChanges()
            End Try

        Catch exPosting As Exception

            Dim postingEntry As Info = New Info(Now.ToString + "  Post Emails Failure " & exPosting.Message & exPosting.StackTrace)

        End Try

    End Sub



end Class

''' <summary>
''' Each test starts its own SQL Server stand-in with the schema and the sample data.
''' </summary>
Public Class JobTests

  ''' <summary>
  ''' Common.Log writes to standard output, so redirecting the console into this writer lets the
  ''' tests assert on the log entries that Job writes.
  ''' </summary>
  Private ReadOnly log As New StringWriter
  Private ReadOnly settings As Common.Common

  Public Sub New()
    Console.SetOut(log)
    ' Port 0 lets the system pick a free port, and Start returns the one it bound. xUnit builds a
    ' new instance for each test, so each test gets a fresh in-memory database.
    Dim port = SqlServer.Start(0, "database/schema.sql", "database/sample-data.sql")
    settings = New Common.Common With {.DSN = "Server=127.0.0.1," & port & ";User Id=sa;Password=stand-in", .MaximalStartDuration = 60}
  End Sub

  ''' <summary>
  ''' Rows runs one of the Job calls that fill a DataSet and returns the rows of its first table.
  ''' </summary>
  Private Function Rows(fill As Action(Of DataSet)) As DataRow()
    Dim ds As New DataSet
    fill(ds)
    Return ds.Tables(0).Select()
  End Function

  Private Function LoadJob(type As JobType) As DataRow
    ' LoadJob gives the first job of a type. With the sample data, Batch yields job 1, the job
    ' that the counter and date tests check.
    Return Rows(Sub(ds) Job.LoadJobs(settings, type, ds))(0)
  End Function

  <Fact> Public Sub SendNotificationWritesFileLogsAndCounts()
    ' SendToFile appends, so the file is deleted first and the read below sees only this call's
    ' output.
    File.Delete("notifications.txt")
    Dim ds As New DataSet
    Job.GetNotifications(settings, 1, ds)
    Job.SendNotification(settings, 1, ds, "Fehler in ##PROG_NAME##", 1, JobType.Batch)
    Dim text = File.ReadAllText("notifications.txt")
    Assert.Contains("Betreff: Lohnlauf: Start verpasst", text)
    Assert.Contains("Meldung: Ein Job von Lohnlauf ist nicht gestartet.", text)
    Assert.Contains("Fehlermeldung:" & Environment.NewLine & "Fehler in Lohnlauf", text)
    Assert.Contains("EDKB10 Information: Sending Notification (ProgrammId: 1, JobId: 1", log.ToString)
    ' The count of 4 matches what SetNotificationCounter with False gives in its own test, so
    ' sending counts the notification the same way.
    Assert.Equal(4, CInt(LoadJob(JobType.Batch)("NotificationCounter")))
  End Sub

  <Fact> Public Sub SendNotificationMailsTheRecipient()
    Using smtp = SimpleSmtpServer.Start()
      ' SmtpHost keeps its default of localhost, so only the port has to point at the local mail
      ' server.
      settings.SmtpPort = smtp.Configuration.Port
      settings.MailSender = "scheduler@example.com"
      Dim ds As New DataSet
      Job.GetNotifications(settings, 2, ds)
      Job.SendNotification(settings, 2, ds, "", 2, JobType.Report)
      Dim mail = Assert.Single(smtp.ReceivedEmail)
      Assert.Equal("Archivierung: Fehler", mail.Subject)
      Assert.Equal("admin@example.com", mail.ToAddresses(0).Address)
    End Using
  End Sub

  <Fact> Public Sub SendNotificationRejectsAnUnknownType()
    Dim ds As New DataSet
    ' The table is built by hand with only the columns that SendNotification reads, and the type
    ' id 9 is not a value of NotificationType.
    ds.Tables.Add()
    For Each column In "Titel ProgrammName Meldung IsMitFehlerText eMail BenachrichtigungTypId".Split()
      ds.Tables(0).Columns.Add(column)
    Next
    ds.Tables(0).Rows.Add("T", "P", "M", False, "", 9)
    Dim ex = Assert.Throws(Of Exception)(Sub() Job.SendNotification(settings, 1, ds, "", 1, JobType.Batch))
    Assert.Equal("Der Benachrichtigungs-Typ 9 ist unbekannt", ex.Message)
    ' Nothing was logged, so the type is rejected before the log entry is written.
    Assert.Equal("", log.ToString)
  End Sub

  <Fact> Public Sub SendToFileAppends()
    ' GetTempFileName creates an empty file, and both entries appearing in order shows that the
    ' second call appended to the first.
    Dim path = IO.Path.GetTempFileName()
    Job.SendToFile(path, "Erster", "A")
    Job.SendToFile(path, "Zweiter", "B")
    Assert.Matches("(?s)Betreff: Erster.*Meldung: A.*Betreff: Zweiter.*Meldung: B", File.ReadAllText(path))
  End Sub

  <Fact> Public Sub GetNotificationsReturnsOnlyTheProgramsRows()
    Dim row = Assert.Single(Rows(Sub(ds) Job.GetNotifications(settings, 1, ds)))
    Assert.Equal("Lohnlauf", CStr(row("ProgrammName")))
  End Sub

  <Fact> Public Sub SetNextExecDateTimeMovesTheStartAndSetsTheFlag()
    Job.SetNextExecDateTime(settings.DSN, 1)
    Dim row = LoadJob(JobType.Batch)
    ' After the call the next start lies between 59 and 61 minutes from now, so the sample
    ' interval of job 1 is about an hour.
    Assert.InRange(CDate(row("NextStartDate")), Now.AddMinutes(59), Now.AddMinutes(61))
    Assert.True(CBool(row("IsNextStartDateCalculated")))
    ' Passing True here leaves IsNextStartDateCalculated False, which is what the assert below
    ' requires.
    Job.SetNextStartDateCalculated(settings.DSN, 1, True)
    Assert.False(CBool(LoadJob(JobType.Batch)("IsNextStartDateCalculated")))
  End Sub

  <Fact> Public Sub SetNotificationCounterCountsAndResets()
    Job.SetNotificationCounter(settings.DSN, 1, JobType.Batch, False)
    Assert.Equal(4, CInt(LoadJob(JobType.Batch)("NotificationCounter")))
    ' The False call counts up, and the True call resets the counter to 0.
    Job.SetNotificationCounter(settings.DSN, 1, JobType.Batch, True)
    Assert.Equal(0, CInt(LoadJob(JobType.Batch)("NotificationCounter")))
  End Sub

  <Fact> Public Sub GetFailedExecJobsListsJobsRecordedAsFailed()
    Job.SetJobLastRun(settings.DSN, 1, LastRun.Success)
    Job.SetJobLastRun(settings.DSN, 2, LastRun.Failed)
    ' Only job 2, recorded as Failed, is listed, and its LastRunDate is the time of that call.
    Dim row = Assert.Single(Rows(Sub(ds) Job.GetFailedExecJobs(settings, 1, ds)))
    Assert.Equal(2, CInt(row("JobId")))
    Assert.InRange(CDate(row("LastRunDate")), Now.AddMinutes(-1), Now)
  End Sub

  <Fact> Public Sub GetFailedStartJobsListsJobsOverdueByMoreThanTheMaximum()
    ' Job 1 is listed at 60 minutes but not at 180, so in the sample data it is overdue by more
    ' than one hour and less than three.
    Dim row = Assert.Single(Rows(Sub(ds) Job.GetFailedStartJobs(settings, 1, ds)))
    Assert.Equal(1, CInt(row("JobId")))
    settings.MaximalStartDuration = 180
    Assert.Empty(Rows(Sub(ds) Job.GetFailedStartJobs(settings, 1, ds)))
  End Sub

  <Fact> Public Sub SetIsRunningIsSeenByCheckIsRunning()
    Job.SetIsRunning(settings.DSN, 1, True)
    Assert.Equal(True, Job.CheckIsRunning(settings.DSN, 1))
    Job.SetIsRunning(settings.DSN, 1, False)
    Assert.Equal(False, Job.CheckIsRunning(settings.DSN, 1))
    ' An unknown program id gives DBNull rather than False.
    Assert.Equal(DBNull.Value, Job.CheckIsRunning(settings.DSN, 99))
  End Sub

  <Fact> Public Sub GetStartParameterReadsTheValueOrKeepsTheCallers()
    Dim value = "keiner"
    ' Job 2 has no command-line parameter, so the ByRef value keeps "keiner".
    Job.GetStartParameter(settings.DSN, 2, StartParameterType.CommandLine, value)
    Assert.Equal("keiner", value)
    Job.GetStartParameter(settings.DSN, 1, StartParameterType.CommandLine, value)
    Assert.Equal("/import lohn.csv", value)
  End Sub

  <Fact> Public Sub LoadJobsReturnsOnlyTheJobsOfTheType()
    ' Only job 2 has the Report type.
    Assert.Equal({2}, Rows(Sub(ds) Job.LoadJobs(settings, JobType.Report, ds)).Select(Function(r) CInt(r("JobId"))))
  End Sub

End Class

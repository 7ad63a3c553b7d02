''' <summary>
''' One pass of a scheduling program for program 1. Argument: the connection string.
''' </summary>
Module Program

  Sub Main(args As String())

    ' Program id 1 is used throughout: for the running flag, for the overdue check and for
    ' choosing the notifications to send.
    Const programmId As Integer = 1
    ' MaximalStartDuration is in minutes, so a job whose start is more than an hour overdue counts
    ' as a failed start.
    Dim settings As New Common.Common With {.DSN = args(0), .MaximalStartDuration = 60}

    Console.WriteLine("CheckIsRunning: " & Job.CheckIsRunning(settings.DSN, programmId).ToString)
    Job.SetIsRunning(settings.DSN, programmId, True)

    Dim jobs As New DataSet
    Job.LoadJobs(settings, Common.Common.JobType.Batch, jobs)
    For Each row As DataRow In jobs.Tables(0).Rows
      ' GetStartParameter leaves the caller's value in place when the job has no command-line
      ' parameter, so such a job prints ''.
      Dim parameter As String = ""
      Job.GetStartParameter(settings.DSN, row("JobId"), Common.Common.StartParameterType.CommandLine, parameter)
      Console.WriteLine("Job " & row("JobId") & " '" & row("JobName") & "', next start " & row("NextStartDate") & ", start parameter '" & parameter & "'")
    Next

    Dim failed As New DataSet
    Job.GetFailedStartJobs(settings, programmId, failed)
    For Each row As DataRow In failed.Tables(0).Rows
      Console.WriteLine("Failed start: job " & row("JobId"))
      Dim notifications As New DataSet
      ' The notifications are those of the program, not of the job, so every failed job sends to
      ' the same targets.
      Job.GetNotifications(settings, programmId, notifications)
      Job.SendNotification(settings, programmId, notifications, "Start überfällig", row("JobId"), row("JobTypId"))
      ' This prints the file named in NotiParamValue of the first notification row, which shows
      ' what SendNotification appended to it.
      Console.Write(File.ReadAllText(notifications.Tables(0).Rows(0)("NotiParamValue")))
    Next

    For Each row As DataRow In jobs.Tables(0).Rows
      Job.SetJobLastRun(settings.DSN, row("JobId"), Common.Common.LastRun.Success)
      Job.SetNextExecDateTime(settings.DSN, row("JobId"))
      Console.WriteLine("Job " & row("JobId") & " ran, next start set")
    Next

    Job.SetIsRunning(settings.DSN, programmId, False)

  End Sub

End Module

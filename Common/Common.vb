''' <summary>
''' Settings and services that the calling program hands to every job of DataAccess.Job.
''' </summary>
Public Class Common

  ' The values are the ids stored in the database.
  Public Enum JobType
    Batch = 1
    Report = 2
  End Enum

  Public Enum NotificationType
    File = 1
    EMail = 2
  End Enum

  Public Enum LastRun
    Success = 1
    Failed = 2
  End Enum

  Public Enum StartParameterType
    CommandLine = 1
  End Enum

  Public Property DSN As String
  ' Minutes a job may be overdue before GetFailedStartJobs lists it.
  Public Property MaximalStartDuration As Integer
  Public Property SmtpHost As String = "localhost"
  Public Property SmtpPort As Integer = 25
  Public Property MailSender As String

  Public Sub SendMail(ByVal recipient As String, ByVal subject As String, ByVal body As String)

    Using client As New SmtpClient(SmtpHost, SmtpPort)
      client.Send(MailSender, recipient, subject, body)
    End Using

  End Sub

  ' There is no Windows event log here: the entry goes to standard output.
  Public Sub Log(ByVal source As String, ByVal message As String, ByVal type As EventLogEntryType)

    Console.WriteLine(source & " " & type.ToString & ": " & message)

  End Sub

End Class

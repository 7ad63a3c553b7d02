' Wraps stored-procedure calls on the SQL Server database named by a connection string, and sends
' job notifications to a file or by mail. Each database method creates its own connection, runs
' one procedure and closes it; on failure it closes an open connection and rethrows.
' SendNotification formats and sends each notification row, logs, then calls
' SetNotificationCounter. SetNextExecDateTime runs SetNextStartDate and then
' SetNextStartDateCalculated with a false flag, on separate connections and outside any shared
' transaction, so the first update stays committed if the second fails.
Imports System
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Common.DataAccess
Imports Common

Public Class Job

  ''' <summary>
  ''' Sends every row of the first table in ds as one notification. With no tables, nothing is sent,
  ''' logged or reset. With a table of zero rows, the log entry and the counter update still run. An
  ''' unknown BenachrichtigungTypId throws and stops the loop. Rows already sent stay sent, and the
  ''' log and counter steps are skipped.
  ''' </summary>
  Public Shared Sub SendNotification(ByVal common As Common.Common, programmId As Integer, ByVal ds As DataSet, _
  ByVal errorMessage As String, ByVal jobId As Integer, ByVal jobType As Common.Common.JobType)

    Dim row As DataRow

    Try
      Dim message As String = ""
      Dim subject As String
      If ds.Tables.Count > 0 Then
        For Each row In ds.Tables(0).Rows
          ' For example, Titel "Fehler in ##PROG_NAME##" with ProgrammName "X" gives the subject
          ' "Fehler in X". A DBNull ProgrammName makes the CType cast throw.
          subject = row("Titel").ToString.Replace("##PROG_NAME##", CType(row("ProgrammName"), String))
          message = row("Meldung").ToString
          If CType(row("IsMitFehlerText"), Boolean) Then
            message = message & Environment.NewLine & Environment.NewLine & "Fehlermeldung:" & Environment.NewLine & errorMessage
          End If

          ' The placeholder is replaced after the error text is appended, so a ##PROG_NAME##
          ' inside errorMessage is replaced as well.
          message = message.Replace("##PROG_NAME##", CType(row("ProgrammName"), String))

          message = message & Environment.NewLine & Environment.NewLine

          ' The cast runs for every row, including file notifications, so a DBNull eMail throws
          ' even when no mail is sent.
          Dim sEmail As String = CType(row("eMail"), String)

          Select Case CType(row("BenachrichtigungTypId"), Integer)
            Case Global.Common.Common.NotificationType.File
              ' NotiParamValue holds the target file path for file notifications.
              Job.SendToFile(CType(row("NotiParamValue"), String), subject, message)


            Case Global.Common.Common.NotificationType.EMail
              common.SendMail(sEmail, subject, message)

            Case Else
              Throw New Exception("Der Benachrichtigungs-Typ " & row("BenachrichtigungTypId") & " ist unbekannt")
          End Select
        Next

        ' message is reassigned on each row, so the log holds only the last row's text, or an
        ' empty message when there were no rows.
        common.Log("EDKB10", "Sending Notification (ProgrammId: " & programmId.ToString & ", JobId: " & jobId.ToString & _
          ", Message: " & message & ") on " + System.DateTime.Now.ToString("G"), EventLogEntryType.Information)

        ' Reset JobCounter
        SetNotificationCounter(common.DSN, jobId, jobType, False)
      End If

    Catch ex As Exception

      Throw ex
    End Try
   
  End Sub
  ''' <summary>
  ''' Appends one block of date, subject, message and separator lines. FileMode.Append creates the
  ''' file when it is missing and already writes at its end.
  ''' </summary>
  Public Shared Sub SendToFile(ByVal filePath As String, ByVal subject As String, ByVal message As String)

    Try

      Dim fs As New FileStream(filePath, FileMode.Append, FileAccess.Write)
      Dim sw As New StreamWriter(fs)
      sw.BaseStream.Seek(0, SeekOrigin.End)

      ' The date is converted to text in the current culture's format.
      sw.WriteLine("Datum:   " & CType(System.DateTime.Now, String))
      sw.WriteLine("Betreff: " & subject)
      sw.WriteLine("Meldung: " & message)
      sw.WriteLine("-------------------------------------------")
      ' Closing the writer also closes the underlying FileStream.
      sw.Close()

    Catch ex As Exception

      Throw ex
    End Try

  End Sub
  ''' <summary>
  ''' SetNextStartDateCalculated runs only after SetNextStartDate succeeds. If SetNextStartDate
  ''' throws, the calculated flag is left untouched.
  ''' </summary>
  Public Shared Sub SetNextExecDateTime(ByVal dsn As String, ByVal jobId As Integer)

    Dim conn As SqlConnection = New SqlConnection(dsn)
    Dim cmd As SqlCommand

    Try

      cmd = New SqlCommand
      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "SetNextStartDate"
      cmd.Parameters.Add(New SqlParameter("@JobId", jobId))
      cmd.ExecuteNonQuery()
      conn.Close()

      SetNextStartDateCalculated(dsn, jobId, False)

    Catch ex As Exception
      ' This close-if-open guard recurs in every database method below. It releases the connection
      ' before the exception propagates to the caller.
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw ex
    End Try

  End Sub
  Public Shared Sub SetNextStartDateCalculated(ByVal dsn As String, ByVal jobId As Integer, ByVal resetFlag As Boolean)

    Dim conn As SqlConnection = New SqlConnection(dsn)
    Dim cmd As SqlCommand

    Try

      cmd = New SqlCommand
      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "SetNextStartDateCalculated"
      cmd.Parameters.Add(New SqlParameter("@JobId", jobId))
      cmd.Parameters.Add(New SqlParameter("@ResetFlag", resetFlag))
      cmd.ExecuteNonQuery()
      conn.Close()

    Catch ex As Exception
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw ex
    
    End Try
  
  End Sub
  Public Shared Sub SetNotificationCounter(ByVal dsn As String, ByVal jobId As Integer, _
  ByVal jobTypId As Common.Common.JobType, ByVal resetCounter As Boolean)

    Dim conn As SqlConnection = New SqlConnection(dsn)
    Dim cmd As SqlCommand

    Try

      cmd = New SqlCommand
      conn.Open()

      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "SetNotificationCounter"
      cmd.Parameters.Add(New SqlParameter("@JobId", jobId))
      cmd.Parameters.Add(New SqlParameter("@JobTypId", CType(jobTypId, Integer)))
      cmd.Parameters.Add(New SqlParameter("@Reset", resetCounter))
      cmd.ExecuteNonQuery()
      conn.Close()

    Catch ex As Exception
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw ex
    End Try

  End Sub

  ''' <summary>
  ''' Fill adds the result of GetNotifications to the caller's DataSet, which must already exist. If
  ''' that DataSet already has a table of the default name, the new rows are merged into it rather
  ''' than replacing it.
  ''' </summary>
  Public Shared Sub GetNotifications(ByVal common As Common.Common, ByVal programmId As Integer, ByRef notifications As DataSet)

    Dim conn As SqlConnection = New SqlConnection(common.DSN)

    Try

      Dim cmd As SqlCommand = New SqlCommand
      Dim sqlDA As New SqlDataAdapter

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "GetNotifications"
      cmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
      sqlDA.SelectCommand = cmd
      ' Each row is expected to carry the columns that SendNotification reads.
      sqlDA.Fill(notifications)
      conn.Close()

    Catch ex As Exception
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw ex
    End Try
  End Sub

  ''' <summary>
  ''' Fills the caller's DataSet from GetFailedExecutionJobs for one program. It follows the same
  ''' pattern as GetNotifications.
  ''' </summary>
  Public Shared Sub GetFailedExecJobs(ByVal common As Common.Common, ByVal programmId As Integer, ByRef failedExecjobs As DataSet)

    Dim conn As SqlConnection = New SqlConnection(common.DSN)

    Try

      Dim cmd As SqlCommand = New SqlCommand
      Dim sqlDA As New SqlDataAdapter

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "GetFailedExecutionJobs"
      cmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
      sqlDA.SelectCommand = cmd
      sqlDA.Fill(failedExecjobs)
      conn.Close()

    Catch ex As Exception
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw ex
    End Try
  End Sub
  ''' <summary>
  ''' Besides the program id, this passes common.MaximalStartDuration, the limit the procedure
  ''' applies to start times.
  ''' </summary>
  Public Shared Sub GetFailedStartJobs(ByVal common As Common.Common, ByVal programmId As Integer, ByRef failedStartjobs As DataSet)

    Dim conn As SqlConnection = New SqlConnection(common.DSN)

    Try

      Dim cmd As SqlCommand = New SqlCommand
      Dim sqlDA As New SqlDataAdapter

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "GetFailedStartJobs"
      cmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
      cmd.Parameters.Add(New SqlParameter("@MaxStartDuration", common.MaximalStartDuration))
      sqlDA.SelectCommand = cmd
      sqlDA.Fill(failedStartjobs)
      conn.Close()

    Catch ex As Exception
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw ex
    End Try
  End Sub

  ''' <summary>
  ''' The LastRun enum is sent as its integer value. The bare Throw in the catch rethrows the
  ''' original exception unchanged.
  ''' </summary>
  Public Shared Sub SetJobLastRun(dsn As String, jobId As Integer, jobLastRun As Common.Common.LastRun)

    Dim conn As SqlConnection = New SqlConnection(dsn)

    Try

      Dim cmd As SqlCommand = New SqlCommand

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "SetJobLastRun"
      cmd.Parameters.Add(New SqlParameter("@JobId", jobId))
      cmd.Parameters.Add(New SqlParameter("@LastRunType", CType(jobLastRun, Integer)))
      cmd.ExecuteNonQuery()
      conn.Close()

    Catch
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw
    End Try

  End Sub

  ''' <summary>
  ''' Writes the running flag for a whole program, keyed by programmId rather than by a job id.
  ''' </summary>
  Public Shared Sub SetIsRunning(ByVal dsn As String, ByVal programmId As Integer, ByVal isRunning As Boolean)

    Dim conn As SqlConnection = New SqlConnection(dsn)

    Try

      Dim cmd As SqlCommand = New SqlCommand

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "SetJobIsRunning"
      cmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
      cmd.Parameters.Add(New SqlParameter("@IsRunning", isRunning))
      cmd.ExecuteNonQuery()
      conn.Close()

    Catch
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw
    End Try
    
  End Sub

  ''' <summary>
  ''' Without an As clause, the function returns Object: the Bit output value is a Boolean, or
  ''' DBNull if the procedure leaves it unset. Callers must convert the result themselves.
  ''' </summary>
  Public Shared Function CheckIsRunning(ByVal dsn As String, ByVal programmId As Integer)

    Dim conn As SqlConnection = New SqlConnection(dsn)

    Try

      Dim cmd As SqlCommand = New SqlCommand

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "CheckIsRunning"
      cmd.Parameters.Add(New SqlParameter("@ProgrammId", programmId))
      ' The output parameter is read only after ExecuteNonQuery has returned, once the procedure
      ' has filled it.
      Dim p As SqlParameter = cmd.Parameters.Add("@IsRunning", SqlDbType.Bit)
      p.Direction = ParameterDirection.Output
      cmd.ExecuteNonQuery()
      conn.Close()

      Return p.Value

    Catch
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw
    End Try
  End Function

  ''' <summary>
  ''' Returns the first column of the first row through parameterValue. If there is no table or no
  ''' row, the caller's existing value is kept, so it acts as the default.
  ''' </summary>
  Public Shared Sub GetStartParameter(dsn As String, jobId As Integer, startParameterType As Common.Common.StartParameterType, ByRef parameterValue As String)

    Dim conn As SqlConnection = New SqlConnection(dsn)

    Try

      Dim cmd As SqlCommand = New SqlCommand
      Dim sqlDA As New SqlDataAdapter
      Dim ds As New DataSet

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "GetStartParameter"
      cmd.Parameters.Add(New SqlParameter("@JobId", jobId))
      cmd.Parameters.Add(New SqlParameter("@StartParameterTypId", CType(startParameterType, Integer)))
      sqlDA.SelectCommand = cmd
      sqlDA.Fill(ds)
      conn.Close()

      If ds.Tables.Count > 0 Then
        If ds.Tables(0).Rows.Count > 0 Then
          ' A DBNull value in that column makes the String cast throw, and the exception reaches
          ' the caller.
          parameterValue = CType(ds.Tables(0).Rows(0)(0), String)
        End If
      End If

    Catch ex As Exception
      If conn.State = ConnectionState.Open Then conn.Close()

      Throw ex
    End Try

  End Sub

  ''' <summary>
  ''' ds is passed ByVal, but it is a reference, so Fill adds the GetJobs rows for the job type to
  ''' the caller's DataSet object.
  ''' </summary>
  Public Shared Sub LoadJobs(common As Common.Common, jobType As Common.Common.JobType, ds As DataSet)

    Dim conn As SqlConnection = New SqlConnection(common.DSN)

    Try

      Dim cmd As SqlCommand = New SqlCommand
      Dim sqlDA As New SqlDataAdapter

      conn.Open()
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Connection = conn
      cmd.CommandText = "GetJobs"
      cmd.Parameters.Add(New SqlParameter("@JobTypId", CType(jobType, Integer)))

      sqlDA.SelectCommand = cmd
      sqlDA.Fill(ds)
      conn.Close()

    Catch ex As Exception
      If conn.State = ConnectionState.Open Then conn.Close()
      Throw ex
    End Try

  End Sub

End Class

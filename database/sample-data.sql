-- Sample rows for the example and the tests. Ids as in Common: JobTypId 1 Batch, 2 Report;
-- LastRunType 1 Success, 2 Failed; StartParameterTypId 1 CommandLine; BenachrichtigungTypId 1 File, 2 EMail.
INSERT INTO Programm (ProgrammId, ProgrammName, IsRunning) VALUES (1, 'Lohnlauf', 0), (2, 'Archivierung', 0);
INSERT INTO Job (JobId, ProgrammId, JobTypId, JobName, IntervallMinuten, NextStartDate, LastRunType, LastRunDate, NotificationCounter)
VALUES (1, 1, 1, 'Lohndaten einlesen', 60, DATEADD(MINUTE, -120, GETDATE()), 2, DATEADD(MINUTE, -180, GETDATE()), 3),
  (2, 1, 2, 'Lohnliste drucken', 1440, DATEADD(MINUTE, 60, GETDATE()), 1, DATEADD(MINUTE, -1380, GETDATE()), 0);
INSERT INTO StartParameter (JobId, StartParameterTypId, ParameterValue) VALUES (1, 1, '/import lohn.csv');
INSERT INTO Benachrichtigung (BenachrichtigungId, ProgrammId, BenachrichtigungTypId, Titel, Meldung, IsMitFehlerText, eMail, NotiParamValue)
VALUES (1, 1, 1, '##PROG_NAME##: Start verpasst', 'Ein Job von ##PROG_NAME## ist nicht gestartet.', 1, '', 'notifications.txt'),
  (2, 2, 2, '##PROG_NAME##: Fehler', 'Ein Job von ##PROG_NAME## ist fehlgeschlagen.', 0, 'admin@example.com', NULL);
GO

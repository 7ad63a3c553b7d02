-- Tables and stored procedures that DataAccess.Job calls (SQL Server; the stand-in in stubs/SqlServer runs it too).
CREATE TABLE Programm (ProgrammId INT PRIMARY KEY, ProgrammName NVARCHAR(100) NOT NULL, IsRunning BIT NOT NULL DEFAULT 0);
CREATE TABLE Job (JobId INT PRIMARY KEY, ProgrammId INT NOT NULL REFERENCES Programm (ProgrammId), JobTypId INT NOT NULL,
  JobName NVARCHAR(100) NOT NULL, IntervallMinuten INT NOT NULL, NextStartDate DATETIME NULL,
  IsNextStartDateCalculated BIT NOT NULL DEFAULT 0, LastRunType INT NULL, LastRunDate DATETIME NULL,
  NotificationCounter INT NOT NULL DEFAULT 0);
CREATE TABLE StartParameter (JobId INT NOT NULL REFERENCES Job (JobId), StartParameterTypId INT NOT NULL,
  ParameterValue NVARCHAR(400) NOT NULL);
CREATE TABLE Benachrichtigung (BenachrichtigungId INT PRIMARY KEY, ProgrammId INT NOT NULL REFERENCES Programm (ProgrammId),
  BenachrichtigungTypId INT NOT NULL, Titel NVARCHAR(200) NOT NULL, Meldung NVARCHAR(2000) NOT NULL,
  IsMitFehlerText BIT NOT NULL, eMail NVARCHAR(200) NOT NULL DEFAULT '', NotiParamValue NVARCHAR(400) NULL);
GO
CREATE PROCEDURE GetNotifications @ProgrammId INT AS
SELECT b.Titel, p.ProgrammName, b.Meldung, b.IsMitFehlerText, b.eMail, b.BenachrichtigungTypId, b.NotiParamValue
FROM Benachrichtigung b JOIN Programm p ON p.ProgrammId = b.ProgrammId WHERE b.ProgrammId = @ProgrammId;
GO
CREATE PROCEDURE SetNextStartDate @JobId INT AS
UPDATE Job SET NextStartDate = DATEADD(MINUTE, IntervallMinuten, GETDATE()) WHERE JobId = @JobId;
GO
CREATE PROCEDURE SetNextStartDateCalculated @JobId INT, @ResetFlag BIT AS
UPDATE Job SET IsNextStartDateCalculated = CASE WHEN @ResetFlag = 1 THEN 0 ELSE 1 END WHERE JobId = @JobId;
GO
CREATE PROCEDURE SetNotificationCounter @JobId INT, @JobTypId INT, @Reset BIT AS
UPDATE Job SET NotificationCounter = CASE WHEN @Reset = 1 THEN 0 ELSE NotificationCounter + 1 END
WHERE JobId = @JobId AND JobTypId = @JobTypId;
GO
CREATE PROCEDURE GetFailedExecutionJobs @ProgrammId INT AS
SELECT * FROM Job WHERE ProgrammId = @ProgrammId AND LastRunType = 2;
GO
CREATE PROCEDURE GetFailedStartJobs @ProgrammId INT, @MaxStartDuration INT AS
SELECT * FROM Job WHERE ProgrammId = @ProgrammId AND DATEDIFF(MINUTE, NextStartDate, GETDATE()) > @MaxStartDuration;
GO
CREATE PROCEDURE SetJobLastRun @JobId INT, @LastRunType INT AS
UPDATE Job SET LastRunType = @LastRunType, LastRunDate = GETDATE() WHERE JobId = @JobId;
GO
CREATE PROCEDURE SetJobIsRunning @ProgrammId INT, @IsRunning BIT AS
UPDATE Programm SET IsRunning = @IsRunning WHERE ProgrammId = @ProgrammId;
GO
CREATE PROCEDURE CheckIsRunning @ProgrammId INT, @IsRunning BIT OUTPUT AS
SET @IsRunning = (SELECT IsRunning FROM Programm WHERE ProgrammId = @ProgrammId);
GO
CREATE PROCEDURE GetStartParameter @JobId INT, @StartParameterTypId INT AS
SELECT ParameterValue FROM StartParameter WHERE JobId = @JobId AND StartParameterTypId = @StartParameterTypId;
GO
CREATE PROCEDURE GetJobs @JobTypId INT AS
SELECT * FROM Job WHERE JobTypId = @JobTypId;
GO

CREATE TABLE [dbo].[Appointments]([AppointmentID] [int] NOT NULL PRIMARY KEY, [AppointmentLastUpdated] [datetime] NULL);
CREATE TABLE [dbo].[Notes]([NoteID] [int] NOT NULL PRIMARY KEY, [NoteLastUpdated] [datetime] NULL);
CREATE TABLE [dbo].[Client]([ClientGUID] [uniqueidentifier] NOT NULL PRIMARY KEY);
CREATE TABLE [dbo].[Version]([DBVersion] [nvarchar](100) NOT NULL, [DBVersionV5] [int] NULL);
INSERT INTO [dbo].[Version](DBVersion, DBVersionV5) VALUES(N'4000', 5000);

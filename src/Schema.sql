-- The tables that the emailing service uses (SQL Server). Settings_Global holds one row.
CREATE TABLE dbo.Settings_Global (
    ConnectionString nvarchar(max),
    ServiceTimerInterval int NOT NULL DEFAULT 0,
    MailServer nvarchar(250),
    FromEmail nvarchar(250),
    EmailPassword nvarchar(250),
    CCEmail nvarchar(250),
    BCCEmail nvarchar(250),
    UseOffice365 bit NOT NULL DEFAULT 0,
    Office365Port int NOT NULL DEFAULT 0,
    Office365ssl bit NOT NULL DEFAULT 1,
    MailUsername nvarchar(250)
);
CREATE TABLE dbo.ScheduledEmails (
    id int IDENTITY(1,1) PRIMARY KEY,
    DateTimeToSend datetime NOT NULL,
    sent bit NOT NULL DEFAULT 0,
    sentatdatetime datetime,
    Subject nvarchar(max),
    BodyText nvarchar(max),
    Format nvarchar(50),
    Receipients nvarchar(max),
    FilePath nvarchar(max),
    ErrorMessage nvarchar(max)
);
CREATE TABLE dbo.[Error] (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Details ntext,
    Message ntext,
    ErrorDate datetime,
    CompanyID bigint,
    Username nvarchar(250)
);

-- Stand-in for the booking database and the staging table (SQL Server), for PostgreSQL: the tables
-- that Form1 and the procedures use, in schema dbo.
CREATE SCHEMA IF NOT EXISTS dbo;
SET search_path = dbo;

CREATE TABLE SysVariabler (VariableNavn varchar(100) PRIMARY KEY, Vaerdi varchar(4000));

CREATE TABLE Ress (RessId int PRIMARY KEY, Email varchar(200), AktivFlg int NOT NULL DEFAULT 1);

CREATE TABLE RessMedarb (MedarbRessId int PRIMARY KEY REFERENCES Ress, ExternalCalenderSync int NOT NULL DEFAULT 0);

CREATE TABLE Task (TaskId serial PRIMARY KEY, subject varchar(400), StartDate timestamp, EndDate timestamp,
                   text text, sensitivity int NOT NULL DEFAULT 0, priority int NOT NULL DEFAULT 1);

CREATE TABLE TaskRes (TaskId int REFERENCES Task ON DELETE CASCADE, ResId int, Origin varchar(10),
                      MseUID varchar(400), MseURL varchar(1000), PRIMARY KEY (TaskId, ResId));

CREATE TABLE MseTask (MseTaskId serial PRIMARY KEY, MseTaskType int NOT NULL, MseTaskStatus int NOT NULL DEFAULT 0,
                      ResId int, TaskId int, MseUID varchar(400), MseURL varchar(1000),
                      CreateDate timestamp NOT NULL DEFAULT localtimestamp(0));

CREATE TABLE EventLog (EventLogId serial PRIMARY KEY, Version varchar(20), Msg text, Description text,
                       Created timestamp NOT NULL DEFAULT localtimestamp(0));

CREATE TABLE wbExchangeSyncIn (Id serial PRIMARY KEY, Status int NOT NULL DEFAULT 0, IsDelete int NOT NULL DEFAULT 0,
                               IsNew int NOT NULL DEFAULT 0, UID varchar(400), Subject varchar(400), StartDate timestamp,
                               EndDate timestamp, Sensitivity int, Content text, Priority int, Alias varchar(100),
                               URL varchar(1000), Origin varchar(20), Created timestamp NOT NULL DEFAULT localtimestamp(0));

INSERT INTO SysVariabler (VariableNavn, Vaerdi) VALUES
    ('ExchangeInUse', '1'),
    ('ExchangeAdminAlias', 'admin'),
    ('ExchangeServer', 'localhost'),
    ('ExchangeDomainName', 'a.test'),
    ('ExchangeWorkBookSubjectTag', '[WB]'),
    ('ExchangeAppointmentBody', 'Booked task'),
    ('ExchangeAppointmentSubject', 'Booking'),
    ('ExchangeDaysBeforeDone', '1'),
    ('ExchangeDefaultJob', '1'),
    ('ExchangePrivateJob', '2'),
    ('ExchangeScanDaysBack', '7'),
    ('ExchangeScanDaysForward', '30'),
    ('ExchangeMaxContentSize', '1000'),
    ('Closesystem', '0'),
    ('ExchangeSyncLastAction', '');

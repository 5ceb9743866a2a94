-- Schema of the ICDAS2_1 database in PostgreSQL, standing in for SQL Server (see README):
-- the tables the services use and one function per procedure they call.
-- Every *_Time function returns its ...Diff column as 1 when the task is due (its last time
-- plus its period has passed) and 0 otherwise.

CREATE TABLE ApplicationSetup (
    ApplicationSetupId integer PRIMARY KEY DEFAULT 1,
    CompanyName varchar(100) NOT NULL DEFAULT '',
    SMTPAuthentication varchar(1) NOT NULL DEFAULT '1',
    SMTPEmail varchar(100) NOT NULL DEFAULT '',
    SMTPAddress varchar(100) NOT NULL DEFAULT '',
    SMTPUserName varchar(100) NOT NULL DEFAULT '',
    SMTPPassword varchar(200) NOT NULL DEFAULT '',
    SMTPEmailPort integer NOT NULL DEFAULT 25,
    CommunicationPort varchar(10) NOT NULL DEFAULT '1',
    Parity varchar(10) NOT NULL DEFAULT 'None',
    BaudRate integer NOT NULL DEFAULT 9600,
    DataBits integer NOT NULL DEFAULT 8,
    StopBits integer NOT NULL DEFAULT 1,
    SMSOption varchar(1) NOT NULL DEFAULT 'Y',
    SMSDelay integer NOT NULL DEFAULT 5,
    AutoEmail varchar(1) NOT NULL DEFAULT 'N',
    AutoSMS varchar(1) NOT NULL DEFAULT 'N',
    MKTTimeDaily timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    MKTTimeWeekly timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    MKTTimeMonthly timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    MovingMKTTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    BackupTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    TestEmailTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    TestSMSTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    ServerServiceStartTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    BackupLocalPath varchar(260) NOT NULL DEFAULT '',
    BackupRemotePath varchar(260) NOT NULL DEFAULT '',
    TestEmailAddress varchar(500) NOT NULL DEFAULT '',
    TestSMSMobileNo varchar(500) NOT NULL DEFAULT '',
    ServiceRestart integer NOT NULL DEFAULT 0,
    CommunicationStatus integer NOT NULL DEFAULT 0,
    ApplicationStatus timestamp,
    ActivationKeyType varchar(1) NOT NULL DEFAULT 'D',
    EmailSignature text NOT NULL DEFAULT ''
);

CREATE TABLE ServiceStatus (
    ServiceStatusId integer PRIMARY KEY,
    ServiceStepValue varchar(500) NOT NULL DEFAULT ''
);

CREATE TABLE ErrorLog (
    ErrorLogId serial PRIMARY KEY,
    ErrorLog text,
    ErrorStatus integer NOT NULL DEFAULT 0,
    ErrorDateTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0)
);

CREATE TABLE UserAuditTrail (
    UserAuditTrailId serial PRIMARY KEY,
    UserId varchar(20) NOT NULL,
    Activity text NOT NULL,
    ActivityDateTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0)
);

CREATE TABLE BusinessUnit (
    BusinessUnitId integer PRIMARY KEY,
    BusinessUnitName varchar(100) NOT NULL DEFAULT '',
    SoftKey varchar(200) NOT NULL DEFAULT ''
);

CREATE TABLE BranchMaster (
    BranchId serial PRIMARY KEY,
    BranchName varchar(100) NOT NULL DEFAULT '',
    BusinessUnitId integer NOT NULL DEFAULT 1 REFERENCES BusinessUnit,
    SupervisorEmailAddress varchar(500) NOT NULL DEFAULT '',
    EmailTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    ArchiveEmailReminderDate timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0)
);

-- EquipmentId is the equipment's network address.
CREATE TABLE EquipmentMaster (
    EquipmentMasterId serial PRIMARY KEY,
    EquipmentId varchar(50) NOT NULL,
    EquipmentName varchar(100) NOT NULL,
    BusinessUnitId integer NOT NULL DEFAULT 1 REFERENCES BusinessUnit,
    BranchId integer REFERENCES BranchMaster,
    IsActive integer NOT NULL DEFAULT 1,
    Version integer NOT NULL DEFAULT 400,
    EquipmentTypeGroup varchar(50) NOT NULL DEFAULT '',
    DoorAccessType varchar(50) NOT NULL DEFAULT '',
    BiometricIPAddress varchar(50) NOT NULL DEFAULT '',
    EquipmentAccessUserCode varchar(50) NOT NULL DEFAULT '',
    EquipmentAccessUserName varchar(100) NOT NULL DEFAULT '',
    TempratureLowerLimit numeric,
    TempratureLowerLowerLimit numeric,
    TempratureUpperLimit numeric,
    TempratureUpperUpperLimit numeric,
    HumidityLowerLimit numeric,
    HumidityLowerLowerLimit numeric,
    HumidityUpperLimit numeric,
    HumidityUpperUpperLimit numeric,
    SetLuxValue numeric,
    SetUVValue numeric,
    EquipmentLastLogDateTime timestamp,
    EquipmentLastMKTDateTime timestamp
);

CREATE TABLE EquipmentMasterParameter (
    EquipmentMasterParameterId serial PRIMARY KEY,
    EquipmentMasterId integer NOT NULL REFERENCES EquipmentMaster,
    ParameterName varchar(100) NOT NULL,
    ParameterType varchar(50) NOT NULL,
    ParameterResolution integer NOT NULL DEFAULT 0,
    ParameterRealValue numeric NOT NULL DEFAULT 0
);

CREATE TABLE EquipmentMasterAlarmAuditTrail (
    EquipmentMasterAlarmAuditTrailId serial PRIMARY KEY,
    EquipmentMasterId integer NOT NULL REFERENCES EquipmentMaster,
    AlarmLogDateTime timestamp NOT NULL,
    AlarmEvent text NOT NULL,
    AcknowledgeStatus integer NOT NULL DEFAULT 0,
    EmailStatus integer NOT NULL DEFAULT 0,
    SMSStatus integer NOT NULL DEFAULT 0
);

-- Status 0 pending, 1 sent, 2 failed.
CREATE TABLE EmailLog (
    EmailLogId serial PRIMARY KEY,
    EquipmentMasterId integer REFERENCES EquipmentMaster,
    EquipmentMasterAlarmAuditTrailId integer REFERENCES EquipmentMasterAlarmAuditTrail,
    EmailDateTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    EmailFromAddress varchar(100) NOT NULL DEFAULT '',
    EmailToAddress varchar(100) NOT NULL DEFAULT '',
    EmailSubject varchar(200) NOT NULL DEFAULT '',
    EmailMessage text NOT NULL DEFAULT '',
    EmailStatus integer NOT NULL DEFAULT 0,
    EmailErrorDesc text
);

CREATE TABLE SMSLog (
    SMSLogId serial PRIMARY KEY,
    EquipmentMasterId integer REFERENCES EquipmentMaster,
    EquipmentMasterAlarmAuditTrailId integer REFERENCES EquipmentMasterAlarmAuditTrail,
    SMSDateTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    SMSFrom varchar(50) NOT NULL DEFAULT '',
    MobileNo varchar(50) NOT NULL DEFAULT '',
    SMSMessage text NOT NULL DEFAULT '',
    SMSStatus integer NOT NULL DEFAULT 0,
    SMSErrorDesc text
);

INSERT INTO ApplicationSetup (CompanyName, SMTPEmail, SMTPAddress, SMTPPassword, SMTPEmailPort)
VALUES ('ICDAS', 'icdas@localhost', '127.0.0.1', 'clHcaCW5ygRG+OgjL10yxg==', 2525);
INSERT INTO ServiceStatus (ServiceStatusId) SELECT generate_series(1, 7);
INSERT INTO BusinessUnit (BusinessUnitId, BusinessUnitName) VALUES (1, 'ICDAS');

CREATE FUNCTION ApplicationSetup_EmailCheck() RETURNS SETOF ApplicationSetup
LANGUAGE sql AS $$ SELECT * FROM ApplicationSetup WHERE AutoEmail = 'Y' $$;

CREATE FUNCTION ApplicationSetup_SMSCheck() RETURNS SETOF ApplicationSetup
LANGUAGE sql AS $$ SELECT * FROM ApplicationSetup WHERE AutoSMS = 'Y' $$;

CREATE FUNCTION ApplicationSetup_BackupTime()
RETURNS TABLE (BackupDateDiff integer, BackupLocalPath varchar, BackupRemotePath varchar)
LANGUAGE sql AS $$
    SELECT CASE WHEN a.BackupTime + interval '1 day' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           a.BackupLocalPath, a.BackupRemotePath
    FROM ApplicationSetup a $$;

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
    SupervisorMobileNo varchar(500) NOT NULL DEFAULT '',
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

-- Each equipment logs into its own table EquipmentMasterLog_<EquipmentMasterId>, created with it.
CREATE FUNCTION EquipmentMaster_CreateLogTable() RETURNS trigger
LANGUAGE plpgsql AS $$
BEGIN
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I (
        LogDateTime timestamp NOT NULL,
        EquipmentMasterParameterId integer NOT NULL,
        ParameterValue numeric NOT NULL,
        ReviewStatus integer NOT NULL DEFAULT 0)', 'equipmentmasterlog_' || NEW.EquipmentMasterId);
    RETURN NEW;
END $$;

CREATE TRIGGER EquipmentMaster_LogTable AFTER INSERT ON EquipmentMaster
FOR EACH ROW EXECUTE FUNCTION EquipmentMaster_CreateLogTable();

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
    EmailFromAddress varchar(100),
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

-- MKT = 10000 / (-ln(mean(exp(-10000 / (T + 273.15))))) - 273.15 over the temperature values of
-- one equipment; MKTType is D (day), W (week, from Monday) or M (month).
CREATE TABLE EquipmentMasterMKT (
    EquipmentMasterId integer NOT NULL REFERENCES EquipmentMaster,
    MKTType varchar(1) NOT NULL,
    StartDate timestamp NOT NULL,
    EndDate timestamp NOT NULL,
    MKTValue numeric(10, 2) NOT NULL,
    PRIMARY KEY (EquipmentMasterId, MKTType, StartDate)
);

-- The moving MKT of the hour from each log time.
CREATE TABLE EquipmentMasterMovingMKT (
    EquipmentMasterId integer NOT NULL REFERENCES EquipmentMaster,
    FromDate timestamp NOT NULL,
    ToDate timestamp NOT NULL,
    MKTValue numeric(10, 2) NOT NULL,
    PRIMARY KEY (EquipmentMasterId, FromDate)
);

CREATE FUNCTION ApplicationSetup_MKTTime()
RETURNS TABLE (MKTTimeDailyDiff integer, MKTTimeWeeklyDiff integer, MKTTimeMonthlyDiff integer,
               MKTTimeDaily timestamp, MKTTimeWeekly timestamp, MKTTimeMonthly timestamp)
LANGUAGE sql AS $$
    SELECT CASE WHEN a.MKTTimeDaily + interval '1 day' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           CASE WHEN a.MKTTimeWeekly + interval '7 days' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           CASE WHEN a.MKTTimeMonthly + interval '1 month' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           a.MKTTimeDaily, a.MKTTimeWeekly, a.MKTTimeMonthly
    FROM ApplicationSetup a $$;

CREATE FUNCTION ApplicationSetup_MKTTime_Update(p_type varchar) RETURNS void
LANGUAGE sql AS $$
    UPDATE ApplicationSetup SET
        MKTTimeDaily = CASE WHEN p_type = 'D' THEN LOCALTIMESTAMP(0) ELSE MKTTimeDaily END,
        MKTTimeWeekly = CASE WHEN p_type = 'W' THEN LOCALTIMESTAMP(0) ELSE MKTTimeWeekly END,
        MKTTimeMonthly = CASE WHEN p_type = 'M' THEN LOCALTIMESTAMP(0) ELSE MKTTimeMonthly END $$;

CREATE FUNCTION ApplicationSetup_MovingMKTTime()
RETURNS TABLE (MovingMKTDiff integer, MovingMKTTime timestamp)
LANGUAGE sql AS $$
    SELECT CASE WHEN a.MovingMKTTime + interval '1 hour' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           a.MovingMKTTime
    FROM ApplicationSetup a $$;

CREATE FUNCTION ApplicationSetup_MovingMKTTime_Update() RETURNS void
LANGUAGE sql AS $$ UPDATE ApplicationSetup SET MovingMKTTime = LOCALTIMESTAMP(0) $$;

-- The active equipment of a business unit (0 all), or the one equipment p_id.
CREATE FUNCTION EquipmentMaster_ListData(p_id integer, p_branch integer, p_unit integer, p_type integer)
RETURNS SETOF EquipmentMaster
LANGUAGE sql AS $$
    SELECT * FROM EquipmentMaster
    WHERE IsActive = 1 AND (p_id = 0 OR EquipmentMasterId = p_id)
      AND (p_branch = 0 OR BranchId = p_branch) AND (p_unit = 0 OR BusinessUnitId = p_unit)
    ORDER BY EquipmentMasterId $$;

-- The active equipment, of one branch when p_branch is not 0.
CREATE FUNCTION EquipmentMaster_Populate(p_id integer, p_branch integer DEFAULT 0)
RETURNS SETOF EquipmentMaster
LANGUAGE sql AS $$ SELECT * FROM EquipmentMaster_ListData(p_id, p_branch, 0, 0) $$;

-- The MKT of the temperature logs of one equipment with p_from <= LogDateTime < p_to.
CREATE FUNCTION EquipmentMasterLog_MKT(p_id integer, p_from timestamp, p_to timestamp)
RETURNS numeric
LANGUAGE plpgsql AS $$
DECLARE v_mkt numeric;
BEGIN
    EXECUTE format('SELECT 10000 / (-ln(avg(exp(-10000 / (l.ParameterValue + 273.15))))) - 273.15
        FROM %I l JOIN EquipmentMasterParameter p USING (EquipmentMasterParameterId)
        WHERE p.ParameterType = ''Temperature'' AND l.LogDateTime >= $1 AND l.LogDateTime < $2',
        'equipmentmasterlog_' || p_id) INTO v_mkt USING p_from, p_to;
    RETURN v_mkt;
END $$;

-- The complete periods of one equipment that have logs and no MKT yet.
CREATE FUNCTION EquipmentMasterLogMKT_GetPending(p_id integer, p_type varchar)
RETURNS TABLE (StartDate timestamp, EndDate timestamp)
LANGUAGE plpgsql AS $$
DECLARE v_unit text := CASE p_type WHEN 'W' THEN 'week' WHEN 'M' THEN 'month' ELSE 'day' END;
BEGIN
    RETURN QUERY EXECUTE format('SELECT s, s + $1 FROM (SELECT DISTINCT date_trunc($2, LogDateTime) s FROM %I) p
        WHERE s + $1 <= LOCALTIMESTAMP AND NOT EXISTS (SELECT FROM EquipmentMasterMKT m
            WHERE m.EquipmentMasterId = $3 AND m.MKTType = $4 AND m.StartDate = p.s)
        ORDER BY s', 'equipmentmasterlog_' || p_id)
    USING ('1 ' || v_unit)::interval, v_unit, p_id, p_type;
END $$;

CREATE FUNCTION EquipmentMasterMKT_Manage(p_start timestamp, p_end timestamp, p_id integer, p_type varchar)
RETURNS void
LANGUAGE sql AS $$
    INSERT INTO EquipmentMasterMKT (EquipmentMasterId, MKTType, StartDate, EndDate, MKTValue)
    SELECT p_id, p_type, p_start, p_end, v FROM EquipmentMasterLog_MKT(p_id, p_start, p_end) v
    WHERE v IS NOT NULL
    ON CONFLICT (EquipmentMasterId, MKTType, StartDate) DO UPDATE SET MKTValue = EXCLUDED.MKTValue $$;

-- The log time to go on from: the last moving MKT window, else the first log.
CREATE FUNCTION EquipmentMasterLogMovingMKT_GetPending(p_id integer)
RETURNS TABLE (LogDateTime timestamp)
LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT COALESCE((SELECT max(FromDate) FROM EquipmentMasterMovingMKT
        WHERE EquipmentMasterId = $1), min(LogDateTime)) FROM %I HAVING count(*) > 0',
        'equipmentmasterlog_' || p_id) USING p_id;
END $$;

-- The distinct log times of one equipment from p_from to p_to.
CREATE FUNCTION EquipmentMasterLog_ListData(p_from timestamp, p_to timestamp, p_id integer)
RETURNS TABLE (LogDateTime timestamp)
LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT DISTINCT LogDateTime FROM %I
        WHERE LogDateTime BETWEEN $1 AND $2 ORDER BY 1', 'equipmentmasterlog_' || p_id)
    USING p_from, p_to;
END $$;

-- The window p_from to p_to takes both ends.
CREATE FUNCTION EquipmentMasterMovingMKT_Manage(p_from timestamp, p_to timestamp, p_id integer)
RETURNS void
LANGUAGE sql AS $$
    INSERT INTO EquipmentMasterMovingMKT (EquipmentMasterId, FromDate, ToDate, MKTValue)
    SELECT p_id, p_from, p_to, v FROM EquipmentMasterLog_MKT(p_id, p_from, p_to + interval '1 second') v
    WHERE v IS NOT NULL
    ON CONFLICT (EquipmentMasterId, FromDate) DO UPDATE SET MKTValue = EXCLUDED.MKTValue $$;

-- Clock-sync requests for the equipment, recorded for the equipment to act on.
CREATE TABLE EquipmentMasterSyncDate (
    EquipmentMasterSyncDateId serial PRIMARY KEY,
    EquipmentMasterId integer NOT NULL REFERENCES EquipmentMaster,
    RequestDateTime timestamp NOT NULL DEFAULT LOCALTIMESTAMP(0),
    UserId varchar(20) NOT NULL,
    Remark varchar(200) NOT NULL
);

CREATE FUNCTION ApplicationSetup_BackupTime_Update() RETURNS void
LANGUAGE sql AS $$ UPDATE ApplicationSetup SET BackupTime = LOCALTIMESTAMP(0) $$;

CREATE FUNCTION ApplicationSetup_ListData(p_id integer DEFAULT 0) RETURNS SETOF ApplicationSetup
LANGUAGE sql AS $$ SELECT * FROM ApplicationSetup $$;

CREATE FUNCTION ApplicationSetup_ServerServiceRestartTime()
RETURNS TABLE (ServerServiceStartTimeDiff integer, ServerServiceStartTime timestamp)
LANGUAGE sql AS $$
    SELECT CASE WHEN a.ServerServiceStartTime + interval '1 day' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           a.ServerServiceStartTime
    FROM ApplicationSetup a $$;

CREATE FUNCTION ApplicationSetup_ServerServiceRestartTime_Update(p_time timestamp) RETURNS void
LANGUAGE sql AS $$ UPDATE ApplicationSetup SET ServerServiceStartTime = p_time $$;

CREATE FUNCTION UserAuditTrail_Manage(p_user varchar, p_activity text) RETURNS void
LANGUAGE sql AS $$ INSERT INTO UserAuditTrail (UserId, Activity) VALUES (p_user, p_activity) $$;

-- The branches, or the one branch p_id.
CREATE FUNCTION BranchMaster_Populate(p_id integer) RETURNS SETOF BranchMaster
LANGUAGE sql AS $$ SELECT * FROM BranchMaster WHERE p_id = 0 OR BranchId = p_id ORDER BY BranchId $$;

CREATE FUNCTION BranchMaster_ListData(p_id integer, p_unit integer) RETURNS SETOF BranchMaster
LANGUAGE sql AS $$
    SELECT * FROM BranchMaster WHERE (p_id = 0 OR BranchId = p_id) AND (p_unit = 0 OR BusinessUnitId = p_unit)
    ORDER BY BranchId $$;

CREATE FUNCTION BranchMaster_SupervisorEmailTime(p_id integer)
RETURNS TABLE (SupervisorEmailDiff integer, EmailTime timestamp)
LANGUAGE sql AS $$
    SELECT CASE WHEN b.EmailTime + interval '1 day' <= LOCALTIMESTAMP THEN 1 ELSE 0 END, b.EmailTime
    FROM BranchMaster b WHERE b.BranchId = p_id $$;

CREATE FUNCTION BranchMaster_SupervisorEmailTime_Update(p_id integer) RETURNS void
LANGUAGE sql AS $$ UPDATE BranchMaster SET EmailTime = LOCALTIMESTAMP(0) WHERE BranchId = p_id $$;

-- The equipment whose clocks are to be synchronised: the active ones.
CREATE FUNCTION EquipmentMaster_SynDate_ListData(p_id integer, p_branch integer, p_unit integer, p_type integer)
RETURNS SETOF EquipmentMaster
LANGUAGE sql AS $$ SELECT * FROM EquipmentMaster_ListData(p_id, p_branch, p_unit, p_type) $$;

-- p_ids is a comma list of EquipmentMasterId.
CREATE FUNCTION EquipmentMaster_SyncDate_Manage(p_ids text, p_user varchar, p_remark varchar) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO EquipmentMasterSyncDate (EquipmentMasterId, UserId, Remark)
    SELECT id::integer, p_user, p_remark FROM unnest(string_to_array(p_ids, ',')) id $$;

-- The alarms of one equipment not yet acknowledged.
CREATE FUNCTION EquipmentMasterAlarmAuditTrail_ListData(p_alarm integer, p_id integer, p_type varchar)
RETURNS SETOF EquipmentMasterAlarmAuditTrail
LANGUAGE sql AS $$
    SELECT * FROM EquipmentMasterAlarmAuditTrail
    WHERE EquipmentMasterId = p_id AND AcknowledgeStatus = 0
    ORDER BY AlarmLogDateTime $$;

-- The first log time of one equipment with ReviewStatus p_status; no row when there is none.
CREATE FUNCTION EquipmentMasterLog_LogDateTime_Populate(p_id integer, p_status integer)
RETURNS TABLE (MINLogDateTime timestamp)
LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT min(LogDateTime) FROM %I WHERE ReviewStatus = $1 HAVING count(*) > 0',
        'equipmentmasterlog_' || p_id) USING p_status;
END $$;

-- Queues one mail that no alarm raised (test, supervisor and archive mail).
CREATE FUNCTION EmailLog_ManageTestMail(p_id integer, p_time timestamp, p_from varchar, p_to varchar,
    p_message text, p_status integer, p_subject varchar) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO EmailLog (EmailDateTime, EmailFromAddress, EmailToAddress, EmailMessage, EmailStatus, EmailSubject)
    VALUES (p_time, p_from, p_to, p_message, p_status, p_subject) $$;

CREATE FUNCTION ApplicationSetup_TestEmailTime()
RETURNS TABLE (TestEmailTimeDiff integer, TestEmailTime timestamp, TestEmailAddress varchar, SMTPEmail varchar)
LANGUAGE sql AS $$
    SELECT CASE WHEN a.TestEmailTime + interval '1 day' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           a.TestEmailTime, a.TestEmailAddress, a.SMTPEmail
    FROM ApplicationSetup a $$;

CREATE FUNCTION ApplicationSetup_TestEmailTime_Update() RETURNS void
LANGUAGE sql AS $$ UPDATE ApplicationSetup SET TestEmailTime = LOCALTIMESTAMP(0) $$;

CREATE FUNCTION ApplicationSetup_TestSMSTime()
RETURNS TABLE (TestSMSTimeDiff integer, TestSMSTime timestamp, TestSMSMobileNo varchar)
LANGUAGE sql AS $$
    SELECT CASE WHEN a.TestSMSTime + interval '1 day' <= LOCALTIMESTAMP THEN 1 ELSE 0 END,
           a.TestSMSTime, a.TestSMSMobileNo
    FROM ApplicationSetup a $$;

CREATE FUNCTION ApplicationSetup_TestSMSTime_Update() RETURNS void
LANGUAGE sql AS $$ UPDATE ApplicationSetup SET TestSMSTime = LOCALTIMESTAMP(0) $$;

-- Queues each alarm not yet queued once as mail, one per supervisor address of the equipment's
-- branch; ~PV1=01 stands for the equipment's first channel value.
CREATE FUNCTION EmailLog_Manage() RETURNS void
LANGUAGE sql AS $$
    WITH alarm AS (
        UPDATE EquipmentMasterAlarmAuditTrail SET EmailStatus = 1 WHERE EmailStatus = 0 RETURNING *)
    INSERT INTO EmailLog (EquipmentMasterId, EquipmentMasterAlarmAuditTrailId, EmailFromAddress,
        EmailToAddress, EmailSubject, EmailMessage)
    SELECT a.EquipmentMasterId, a.EquipmentMasterAlarmAuditTrailId, s.SMTPEmail, address,
           'ALARM - ' || e.EquipmentName,
           e.EquipmentName || '~' || to_char(a.AlarmLogDateTime, 'DD/MM/YYYY HH24:MI') || '~' || a.AlarmEvent || '~PV1=01'
    FROM alarm a JOIN EquipmentMaster e USING (EquipmentMasterId)
    JOIN BranchMaster b USING (BranchId) CROSS JOIN ApplicationSetup s
    CROSS JOIN unnest(string_to_array(b.SupervisorEmailAddress, ',')) address
    WHERE address <> '' $$;

-- The same as SMS, one per supervisor mobile number.
CREATE FUNCTION SMSLog_Manage() RETURNS void
LANGUAGE sql AS $$
    WITH alarm AS (
        UPDATE EquipmentMasterAlarmAuditTrail SET SMSStatus = 1 WHERE SMSStatus = 0 RETURNING *)
    INSERT INTO SMSLog (EquipmentMasterId, EquipmentMasterAlarmAuditTrailId, SMSFrom, MobileNo, SMSMessage)
    SELECT a.EquipmentMasterId, a.EquipmentMasterAlarmAuditTrailId, 'SYSTEM', mobile,
           e.EquipmentName || '~' || to_char(a.AlarmLogDateTime, 'DD/MM/YYYY HH24:MI') || '~' || a.AlarmEvent || '~PV1=01'
    FROM alarm a JOIN EquipmentMaster e USING (EquipmentMasterId)
    JOIN BranchMaster b USING (BranchId)
    CROSS JOIN unnest(string_to_array(b.SupervisorMobileNo, ',')) mobile
    WHERE mobile <> '' $$;

-- The pending alarm mail.
CREATE FUNCTION EmailLog_ListData() RETURNS SETOF EmailLog
LANGUAGE sql AS $$
    SELECT * FROM EmailLog WHERE EmailStatus = 0 AND EquipmentMasterAlarmAuditTrailId IS NOT NULL
    ORDER BY EmailLogId $$;

-- The pending mail that no alarm raised.
CREATE FUNCTION EmailLog_ListData_TestMail() RETURNS SETOF EmailLog
LANGUAGE sql AS $$
    SELECT * FROM EmailLog WHERE EmailStatus = 0 AND EquipmentMasterAlarmAuditTrailId IS NULL
    ORDER BY EmailLogId $$;

CREATE FUNCTION SMSLog_ListData() RETURNS SETOF SMSLog
LANGUAGE sql AS $$ SELECT * FROM SMSLog WHERE SMSStatus = 0 ORDER BY SMSLogId $$;

CREATE FUNCTION SMSLog_ManageTestSMS(p_id integer, p_time timestamp, p_from varchar, p_mobile varchar,
    p_message text, p_status integer) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO SMSLog (SMSDateTime, SMSFrom, MobileNo, SMSMessage, SMSStatus)
    VALUES (p_time, p_from, p_mobile, p_message, p_status) $$;

CREATE FUNCTION EquipmentMasterParameter_ListData(p_id integer) RETURNS SETOF EquipmentMasterParameter
LANGUAGE sql AS $$
    SELECT * FROM EquipmentMasterParameter WHERE EquipmentMasterId = p_id ORDER BY EquipmentMasterParameterId $$;

CREATE FUNCTION EquipmentMaster_CheckActiveEquipment(p_unit integer) RETURNS TABLE (ActiveEquipment integer)
LANGUAGE sql AS $$
    SELECT count(*)::integer FROM EquipmentMaster WHERE IsActive = 1 AND BusinessUnitId = p_unit $$;

CREATE FUNCTION EquipmentMasterAlarmAuditTrail_Manage(p_id integer, p_time timestamp, p_event text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO EquipmentMasterAlarmAuditTrail (EquipmentMasterId, AlarmLogDateTime, AlarmEvent)
    VALUES (p_id, p_time, p_event) $$;

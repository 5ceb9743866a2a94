-- Example data for trying the services (README): one branch, two equipment (at the equipment
-- stand-ins' addresses, a door reader on the first) with a temperature and a humidity channel
-- each, logs every 10 minutes from yesterday's start until now, and the MKT tasks made due. Load
-- it into a fresh database (database/start.sh --reset).
INSERT INTO BranchMaster (BranchName, SupervisorEmailAddress) VALUES ('Main store', 'supervisor@localhost');
INSERT INTO EquipmentMaster (EquipmentId, EquipmentName, BranchId, BiometricIPAddress,
    TempratureLowerLimit, TempratureUpperLimit, HumidityLowerLimit, HumidityUpperLimit) VALUES
    ('127.0.0.2', 'Cold room', 1, '127.0.0.4', 2, 8, 30, 60),
    ('127.0.0.3', 'Stability chamber', 1, '', 20, 30, 55, 65);
INSERT INTO EquipmentMasterParameter (EquipmentMasterId, ParameterName, ParameterType, ParameterResolution) VALUES
    (1, 'Temperature', 'Temperature', 1), (1, 'Humidity', 'Humidity', 1),
    (2, 'Temperature', 'Temperature', 1), (2, 'Humidity', 'Humidity', 1);
INSERT INTO EquipmentMasterLog_1 (LogDateTime, EquipmentMasterParameterId, ParameterValue)
SELECT t, p, CASE p WHEN 1 THEN 5 + 2 * sin(extract(epoch FROM t) / 3600) ELSE 45 END
FROM generate_series(date_trunc('day', LOCALTIMESTAMP) - interval '1 day', LOCALTIMESTAMP, interval '10 minutes') t,
     (VALUES (1), (2)) v(p);
INSERT INTO EquipmentMasterLog_2 (LogDateTime, EquipmentMasterParameterId, ParameterValue)
SELECT t, p, CASE p WHEN 3 THEN 25 + 3 * cos(extract(epoch FROM t) / 3600) ELSE 60 END
FROM generate_series(date_trunc('day', LOCALTIMESTAMP) - interval '1 day', LOCALTIMESTAMP, interval '10 minutes') t,
     (VALUES (3), (4)) v(p);
UPDATE ApplicationSetup SET MKTTimeDaily = LOCALTIMESTAMP - interval '1 day',
    MKTTimeWeekly = LOCALTIMESTAMP - interval '7 days', MKTTimeMonthly = LOCALTIMESTAMP - interval '1 month',
    MovingMKTTime = LOCALTIMESTAMP - interval '1 hour';

-- Seed of the stand-in SMS database (tables and columns as 013 reads them): two cardholders with a badge each.
CREATE TABLE IF NOT EXISTS Cardholder (CardholderID INTEGER PRIMARY KEY, FirstName TEXT, LastName TEXT, Image TEXT, Blocked INTEGER DEFAULT 0, Expiration TEXT, Activation TEXT, DeleteFlag INTEGER DEFAULT 0, ModifiedDateTime TEXT);
CREATE TABLE IF NOT EXISTS Badge (BadgeID INTEGER PRIMARY KEY, EncodedID TEXT, IssueCode INTEGER, DeleteFlag INTEGER DEFAULT 0, ModifiedDateTime TEXT);
CREATE TABLE IF NOT EXISTS ActiveBadge (BadgeID INTEGER, CardholderID INTEGER);
CREATE TABLE IF NOT EXISTS Area (AreaID INTEGER PRIMARY KEY, Caption TEXT);
CREATE TABLE IF NOT EXISTS Device (DeviceID INTEGER PRIMARY KEY, Caption TEXT, ParentID INTEGER, AreaID INTEGER, DeviceTypeID INTEGER);
CREATE TABLE IF NOT EXISTS Timezone (TimezoneID INTEGER PRIMARY KEY, Caption TEXT, DeleteFlag INTEGER DEFAULT 0);
CREATE VIEW IF NOT EXISTS vw_TimezoneUse AS SELECT TimezoneID, Caption FROM Timezone WHERE DeleteFlag = 0;
CREATE TABLE IF NOT EXISTS TimezoneInterval (TimezoneIntervalID INTEGER PRIMARY KEY, TimezoneID INTEGER, IntervalStart TEXT, IntervalStop TEXT, Sunday INTEGER, Monday INTEGER, Tuesday INTEGER, Wednesday INTEGER, Thursday INTEGER, Friday INTEGER, Saturday INTEGER, DeleteFlag INTEGER DEFAULT 0);
CREATE TABLE IF NOT EXISTS AreaAccess (AreaAccessID INTEGER PRIMARY KEY, CardholderID INTEGER, AreaID INTEGER, TimezoneID INTEGER, Blocked INTEGER DEFAULT 0, DeleteFlag INTEGER DEFAULT 0, ModifiedDateTime TEXT);
CREATE TABLE IF NOT EXISTS TransactionCode (TransactionCodeID INTEGER PRIMARY KEY, Caption TEXT, TransactionCodeHi INTEGER, TransactionCodeLo INTEGER);
CREATE TABLE IF NOT EXISTS CrdHistory (TrnHisID INTEGER PRIMARY KEY, TransactionDateTime TEXT, TransactionCodeID INTEGER, SystemID INTEGER, ControllerID INTEGER, DeviceID INTEGER, AreaID INTEGER, CardholderID INTEGER, EncodedID TEXT, IssueCode INTEGER, CardreadData INTEGER, KeyboardData INTEGER, FloorNumber INTEGER, SPMessageType INTEGER DEFAULT 0, CardholderName TEXT);
INSERT INTO Cardholder (CardholderID, FirstName, LastName, Blocked, Expiration, Activation, ModifiedDateTime) VALUES (3, 'Ada', 'Lovelace', 0, '2099-01-01 00:00:00', '2020-01-01 00:00:00', '2024-01-01 00:00:00'), (4, 'Alan', 'Turing', 1, '2099-01-01 00:00:00', '2020-01-01 00:00:00', '2024-01-01 00:00:00');
INSERT INTO Badge (BadgeID, EncodedID, IssueCode, ModifiedDateTime) VALUES (11, '1001', 1, '2024-01-01 00:00:00'), (12, '1002', 1, '2024-01-01 00:00:00');
INSERT INTO ActiveBadge VALUES (11, 3), (12, 4);
INSERT INTO Area VALUES (21, 'Lobby'), (22, 'Lab');
INSERT INTO Device VALUES (31, 'Front Reader', 5, 22, 1), (32, 'Back Reader', 5, 21, 1), (33, 'Panel', 0, 21, 2);
INSERT INTO Timezone (TimezoneID, Caption) VALUES (41, 'Always');
INSERT INTO TimezoneInterval VALUES (51, 41, '2000-01-01 08:00:00', '2000-01-01 17:00:00', 0, 1, 1, 1, 1, 1, 0, 0);
INSERT INTO AreaAccess (AreaAccessID, CardholderID, AreaID, TimezoneID, ModifiedDateTime) VALUES (61, 3, 22, 41, '2024-01-01 00:00:00');
INSERT INTO TransactionCode VALUES (1, 'Access Granted', 1, 1), (12, 'Access Denied Badge Not In Controller Memory', 2, 12), (17, 'Access Denied Badge Has Expired', 2, 17), (20, 'Access Denied Access To Area Not Permitted', 2, 20);
CREATE VIEW IF NOT EXISTS vw_CardholderActiveBadge AS SELECT a.CardholderID, a.BadgeID FROM ActiveBadge a JOIN Badge b ON b.BadgeID = a.BadgeID WHERE b.DeleteFlag = 0;
-- The SQL Server stand-in's stored procedures (stubs/SqlServerTds): gsp_InsertCrdHistory writes a card history row and hands back its id.
CREATE TABLE IF NOT EXISTS sys_procedures (name TEXT PRIMARY KEY, body TEXT);
INSERT OR REPLACE INTO sys_procedures VALUES ('gsp_InsertCrdHistory', 'INSERT INTO CrdHistory (TransactionDateTime, TransactionCodeID, SystemID, ControllerID, DeviceID, AreaID, CardholderID, EncodedID, IssueCode, CardreadData, KeyboardData, FloorNumber, CardholderName) VALUES (@TransactionDateTime, @TransactionCodeID, @SystemID, @ControllerID, @DeviceID, @AreaID, @CardholderID, @EncodedID, @IssueCode, @CardreadData, @KeyboardData, @FloorNumber, @CardholderName); SELECT last_insert_rowid() AS "@TrnHisID", @AreaID AS "@AssignedAreaID"');

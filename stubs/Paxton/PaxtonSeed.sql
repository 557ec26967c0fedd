-- Net2 server store for stubs/Paxton (the plug-in's "address" setting names this SQLite file): two people with cards.
CREATE TABLE Operators (OperatorID INT, Name TEXT, Password TEXT);
CREATE TABLE Users (UserID INTEGER PRIMARY KEY, AccessLevelID INT, DepartmentID INT, FirstName TEXT, MiddleName TEXT, Surname TEXT,
  Telephone TEXT, Extension TEXT, Fax TEXT, PIN TEXT, ActivationDate TEXT, ExpiryDate TEXT, Active INT DEFAULT 1,
  AntiPassbackUser INT DEFAULT 0, AlarmUser INT DEFAULT 0, LastUpdated TEXT, Picture BLOB);
CREATE TABLE Cards (CardNumber INT, UserID INT, CardTypeID INT, LostCard INT DEFAULT 0);
CREATE TABLE Areas (AreaID INT, AreaName TEXT);
CREATE TABLE AreasEx (AreaID INT, AreaName TEXT);
CREATE TABLE PeripheralNames (PeripheralID INT, PeripheralName TEXT, PeripheralType INT, SerialNumber INT, SubAddress INT);
CREATE TABLE Devices (ID INT, Address INT, DeviceName TEXT);
CREATE TABLE AreaGateways (PeripheralID INT, ToAreaID INT);
CREATE TABLE AccessLevels (AccessLevelID INT, AccessLevelName TEXT);
CREATE TABLE AccessLevelDetail (AccessLevelID INT, AreaID INT, TimezoneID INT);
CREATE TABLE Timezones (TimezoneID INT, Name TEXT);
CREATE TABLE Timeslots (SlotID INT, TimezoneID INT, DayNo INT, StartTime TEXT, EndTime TEXT);
CREATE TABLE EventsEx (EventID INTEGER PRIMARY KEY, EventTypeID INT, EventSubTypeID INT, EventTime TEXT, UserID INT, CardNumber INT,
  SerialNumber INT, SubAddress INT, PeripheralName TEXT, FirstName TEXT, Surname TEXT, EventDetails TEXT, AcuStatus INT);
INSERT INTO Operators VALUES (1, 'System engineer', 'net2');
INSERT INTO Users (UserID, AccessLevelID, FirstName, Surname, ActivationDate, ExpiryDate, LastUpdated) VALUES
  (5, 1, 'Ada', 'Lovelace', '2024-01-01 00:00:00', '2030-01-01 00:00:00', '2024-01-02 03:04:05'),
  (6, 1, 'Alan', 'Turing', '2024-01-01 00:00:00', '2030-01-01 00:00:00', '2024-01-03 03:04:05');
INSERT INTO Cards VALUES (1001, 5, 1, 0), (1002, 6, 1, 0);
INSERT INTO Areas VALUES (1, 'Outside'), (2, 'Office');
INSERT INTO Devices VALUES (10, 1234567, 'ACU 1');
INSERT INTO PeripheralNames VALUES (100, 'Front door', 0, 1234567, 0), (101, 'Front in', 1, 1234567, 1), (102, 'Front out', 1, 1234567, 2);
INSERT INTO AreaGateways VALUES (101, 2), (102, 1);
INSERT INTO AccessLevels VALUES (1, 'All hours, all doors');
INSERT INTO AccessLevelDetail VALUES (1, 101, 1), (1, 102, 1);
INSERT INTO Timezones VALUES (1, 'Working hours');
INSERT INTO Timeslots VALUES (1, 1, 0, '1970-01-01 08:00:00', '1970-01-01 17:00:00');

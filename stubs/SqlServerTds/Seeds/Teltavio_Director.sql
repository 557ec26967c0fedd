-- Seed of a CalriVan Director database (the views 034 reads, over tables of their own): two users with a card and an
-- authority each, a lost card, two areas, a door between them, a weekday schedule and two events at that door today.
CREATE TABLE IF NOT EXISTS Users (UserNumber INTEGER PRIMARY KEY, FirstName TEXT, LastName TEXT, AuthorityNumber INTEGER, CardNumber INTEGER, Phone TEXT, Email TEXT, InValidOn FLOAT, ValidOn FLOAT, Photo BLOB, UserInfo1 TEXT, UserInfoDropDown1 INTEGER, UserInfo2 TEXT, UserInfoDropDown2 INTEGER, UserInfo3 TEXT, UserInfoDropDown3 INTEGER, UserInfo4 TEXT, UserInfoDropDown4 INTEGER, UserInfo5 TEXT, UserInfoDropDown5 INTEGER, UserInfo6 TEXT, UserInfoDropDown6 INTEGER, UserInfo7 TEXT, UserInfoDropDown7 INTEGER, UserInfo8 TEXT, UserInfoDropDown8 INTEGER, UserInfo9 TEXT, UserInfoDropDown9 INTEGER, UserInfo10 TEXT, UserInfoDropDown10 INTEGER);
CREATE TABLE IF NOT EXISTS Authorities (AuthorityNumber INTEGER PRIMARY KEY, Name TEXT);
CREATE TABLE IF NOT EXISTS Areas (AreaNumber INTEGER PRIMARY KEY, Name TEXT);
CREATE TABLE IF NOT EXISTS Doors (DoorNumber INTEGER PRIMARY KEY, Name TEXT, Reader1Area INTEGER, Reader2Area INTEGER);
CREATE TABLE IF NOT EXISTS LostCards (LostCardID INTEGER PRIMARY KEY, CardNumber INTEGER, UserNumber INTEGER, DT FLOAT);
CREATE TABLE IF NOT EXISTS Schedules (ScheduleNumber INTEGER PRIMARY KEY, Name TEXT, W1Open INTEGER DEFAULT 0, W1Close INTEGER DEFAULT 0, W1Sunday BIT DEFAULT 0, W1Monday BIT DEFAULT 0, W1Tuesday BIT DEFAULT 0, W1Wednesday BIT DEFAULT 0, W1Thursday BIT DEFAULT 0, W1Friday BIT DEFAULT 0, W1Saturday BIT DEFAULT 0, W2Open INTEGER DEFAULT 0, W2Close INTEGER DEFAULT 0, W2Sunday BIT DEFAULT 0, W2Monday BIT DEFAULT 0, W2Tuesday BIT DEFAULT 0, W2Wednesday BIT DEFAULT 0, W2Thursday BIT DEFAULT 0, W2Friday BIT DEFAULT 0, W2Saturday BIT DEFAULT 0, W3Open INTEGER DEFAULT 0, W3Close INTEGER DEFAULT 0, W3Sunday BIT DEFAULT 0, W3Monday BIT DEFAULT 0, W3Tuesday BIT DEFAULT 0, W3Wednesday BIT DEFAULT 0, W3Thursday BIT DEFAULT 0, W3Friday BIT DEFAULT 0, W3Saturday BIT DEFAULT 0, W4Open INTEGER DEFAULT 0, W4Close INTEGER DEFAULT 0, W4Sunday BIT DEFAULT 0, W4Monday BIT DEFAULT 0, W4Tuesday BIT DEFAULT 0, W4Wednesday BIT DEFAULT 0, W4Thursday BIT DEFAULT 0, W4Friday BIT DEFAULT 0, W4Saturday BIT DEFAULT 0, W5Open INTEGER DEFAULT 0, W5Close INTEGER DEFAULT 0, W5Sunday BIT DEFAULT 0, W5Monday BIT DEFAULT 0, W5Tuesday BIT DEFAULT 0, W5Wednesday BIT DEFAULT 0, W5Thursday BIT DEFAULT 0, W5Friday BIT DEFAULT 0, W5Saturday BIT DEFAULT 0, W6Open INTEGER DEFAULT 0, W6Close INTEGER DEFAULT 0, W6Sunday BIT DEFAULT 0, W6Monday BIT DEFAULT 0, W6Tuesday BIT DEFAULT 0, W6Wednesday BIT DEFAULT 0, W6Thursday BIT DEFAULT 0, W6Friday BIT DEFAULT 0, W6Saturday BIT DEFAULT 0);
CREATE TABLE IF NOT EXISTS Events (EventID INTEGER PRIMARY KEY, EventDT FLOAT, UserNumber INTEGER, CardNumber INTEGER, DoorNumber INTEGER, AreaNumber INTEGER, DescriptionID INTEGER);
CREATE VIEW IF NOT EXISTS ViewUser AS SELECT * FROM Users;
CREATE VIEW IF NOT EXISTS ViewAuthority AS SELECT AuthorityNumber, Name FROM Authorities;
CREATE VIEW IF NOT EXISTS ViewArea AS SELECT AreaNumber, Name FROM Areas;
CREATE VIEW IF NOT EXISTS ViewDoor AS SELECT DoorNumber, Name, Reader1Area, Reader2Area FROM Doors;
CREATE VIEW IF NOT EXISTS ViewLostCard AS SELECT LostCardID, CardNumber, UserNumber, DT FROM LostCards;
CREATE VIEW IF NOT EXISTS ViewSchedules AS SELECT * FROM Schedules;
CREATE VIEW IF NOT EXISTS ViewEvents AS SELECT * FROM Events;
INSERT INTO Authorities VALUES (1, 'Day Shift'), (2, 'Night Shift');
INSERT INTO Users (UserNumber, FirstName, LastName, AuthorityNumber, CardNumber, Phone, Email, InValidOn, ValidOn) VALUES (5, 'Grace', 'Hopper', 1, 3005, '555', 'grace@example.com', 0, 0), (6, 'Edsger', 'Dijkstra', 2, 3006, '', '', 40000, 0);
INSERT INTO LostCards VALUES (1, 3099, 5, 45000.5);
INSERT INTO Areas VALUES (1, 'Yard'), (2, 'Hall');
INSERT INTO Doors VALUES (4, 'Hall Door', 1, 2);
INSERT INTO Schedules (ScheduleNumber, Name, W1Open, W1Close, W1Sunday, W1Monday, W1Tuesday, W1Wednesday, W1Thursday, W1Friday, W1Saturday) VALUES (7, 'Weekdays', 700, 1800, 0, 1, 1, 1, 1, 1, 0);
INSERT INTO Events VALUES (901, julianday('now', 'localtime') - 2415018.5, 5, 3005, 4, 2, 6144), (902, julianday('now', 'localtime') - 2415018.5, 6, 3006, 4, 2, 1);

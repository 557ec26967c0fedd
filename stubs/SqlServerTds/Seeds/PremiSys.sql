-- Seed of a PremiSys database (the tables 044 reads beside its API): access group 10 reaches door node 30 in time
-- zone node 40 through access level 1; card journal rows; the last access of cardholder 7 at reader "Gate In".
CREATE TABLE IF NOT EXISTS Node (Node_ID INTEGER PRIMARY KEY, Namespace_ID INTEGER, Name TEXT, Description TEXT, Modified_Timestamp DATETIME);
CREATE TABLE IF NOT EXISTS AccessGroup (AccessGroup_ID INTEGER PRIMARY KEY);
CREATE TABLE IF NOT EXISTS AccessGroupLevel (AccessGroup_ID INTEGER, AccessLvl_ID INTEGER);
CREATE TABLE IF NOT EXISTS AccessLevel (AccessLvl_ID INTEGER PRIMARY KEY, ActivationDate DATETIME, DeactivationDate DATETIME);
CREATE TABLE IF NOT EXISTS AccessLevelTimeZone (AccessLvl_ID INTEGER, TimeZone_ID INTEGER, ACR_ID INTEGER);
CREATE TABLE IF NOT EXISTS TimeZone (TimeZone_ID INTEGER PRIMARY KEY);
CREATE TABLE IF NOT EXISTS AccessControlReader (ACR_ID INTEGER PRIMARY KEY, Reader_Cfg_ID INTEGER);
CREATE TABLE IF NOT EXISTS UserJournalCard (ID INTEGER PRIMARY KEY, CardHolder_ID INTEGER, Card_Number TEXT, Action_Type TEXT, Modified_TimeStamp DATETIME);
CREATE TABLE IF NOT EXISTS card (Card_ID INTEGER PRIMARY KEY, CardHolder_ID INTEGER, LastAccessGranted_Time DATETIME, LastAccessGranted_SourceName TEXT);
INSERT INTO Node VALUES (10, 115, 'Staff', 'all staff', '2024-01-01 00:00:00'), (30, 70, 'Gate', '', '2024-01-01 00:00:00'), (40, 9, 'Always', '', '2024-01-01 00:00:00');
INSERT INTO AccessGroup VALUES (10);
INSERT INTO AccessGroupLevel VALUES (10, 1);
INSERT INTO AccessLevel VALUES (1, '1/1/1753 00:00:00.000', '1/1/1753 00:00:00.000');
INSERT INTO AccessLevelTimeZone VALUES (1, 40, 30);
INSERT INTO TimeZone VALUES (40);
INSERT INTO AccessControlReader VALUES (30, 0);
INSERT INTO UserJournalCard (CardHolder_ID, Card_Number, Action_Type, Modified_TimeStamp) VALUES (8, '808', 'Added', '2030-01-01 00:00:00');
INSERT INTO card (CardHolder_ID, LastAccessGranted_Time, LastAccessGranted_SourceName) VALUES (7, '2024-05-01 08:00:00', 'Gate In'), (7, '2024-04-01 08:00:00', 'Gate Out');

-- Seed of the AMAG multiMAX database (001): companies, cardholders with their cards (dbo views), readers (device
-- type 82), time codes with daily intervals, reader groups and access codes with their readers, and the access
-- rights of cardholders (schema Reporting), a face image, the transactions (ViewTxnTable, what a site's activity
-- pull query reads; ResponseMnemonic 17238 is an entry). Two cardholders: one with a lost card.
CREATE TABLE IF NOT EXISTS ViewCompany (CompanyID INTEGER, CompanyName TEXT);
CREATE TABLE IF NOT EXISTS ViewCardHolderTable (CardID INTEGER, FirstName TEXT, LastName TEXT, InitLet TEXT, CompanyID INTEGER, Visitor INTEGER, PersonIdentifier TEXT);
CREATE TABLE IF NOT EXISTS ViewCardInfoTable (CardInfoID INTEGER, CardID INTEGER, CardNumber INTEGER, ActiveDateTime TEXT, InactiveDateTime TEXT, ExpirationDateTime TEXT, Inactive INTEGER, ForcedInactive INTEGER, IndividualForcedInactive INTEGER, Lost INTEGER, StopBadge INTEGER, PINNumber TEXT, IDSCode TEXT, CardUsageRemaining INTEGER, CustomerCodeNumber INTEGER, CardIssueLevel INTEGER, SystemCode INTEGER);
CREATE TABLE IF NOT EXISTS ViewVisitorTable (CardID INTEGER, Status INTEGER, LastSignInDateTime DATETIME, LastSignOutDateTime DATETIME);
CREATE TABLE IF NOT EXISTS ViewTxnTable (TxnID INTEGER, DateTimeOfTxn DATETIME, CardID INTEGER, DeviceID INTEGER, ResponseMnemonic INTEGER);
CREATE TABLE IF NOT EXISTS AllDevicesInfoView (DeviceID INTEGER, DeviceName TEXT, DeviceType INTEGER);
CREATE TABLE IF NOT EXISTS "Reporting.CardHolderImage" (CardId INTEGER, FaceImage BLOB);
CREATE TABLE IF NOT EXISTS "Reporting.Readers" (ReaderID INTEGER, ReaderName TEXT);
CREATE TABLE IF NOT EXISTS "Reporting.TimeCodes" (TimeCodeID INTEGER, TimeCodeName TEXT);
CREATE TABLE IF NOT EXISTS "Reporting.TimeCodeDailyIntervals" (TimeCodeID INTEGER, DayOfWeek INTEGER, HourId INTEGER, StartTime TEXT, StopTime TEXT);
CREATE TABLE IF NOT EXISTS "Reporting.ReaderGroups" (ReaderGroupID INTEGER, ReaderGroupName TEXT);
CREATE TABLE IF NOT EXISTS "Reporting.ReaderByReaderGroups" (ReaderGroupId INTEGER, ReaderID INTEGER);
CREATE TABLE IF NOT EXISTS "Reporting.AccessCodes" (AccessCodeId INTEGER, AccessCodeName TEXT);
CREATE TABLE IF NOT EXISTS "Reporting.AccessCodesReaderGroups" (AccessCodeId INTEGER, ReaderGroupId INTEGER, TimeCodeId INTEGER);
CREATE TABLE IF NOT EXISTS "Reporting.AccessCodesReaders" (AccessCodeId INTEGER, ReaderId INTEGER, TimeCodeId INTEGER);
CREATE TABLE IF NOT EXISTS "Reporting.CardHolderAccessRightsReaderGroups" (CardID INTEGER, ReaderGroupID INTEGER, ReaderGroupName TEXT, TimeCodeID INTEGER);
CREATE TABLE IF NOT EXISTS "Reporting.CardHolderAccessRightsReaders" (CardID INTEGER, ReaderID INTEGER, TimeCodeID INTEGER);
CREATE TABLE IF NOT EXISTS "Reporting.CardHolderAccessRightsAccessCodes" (CardID INTEGER, AccessCodeID INTEGER);
INSERT INTO ViewCompany VALUES (7, 'Northwind');
INSERT INTO ViewCardHolderTable VALUES (101, 'Grace', 'Hopper', 'B', 7, 0, 'GH1'), (102, 'Linus', 'Pauling', '', 7, 0, 'LP2');
INSERT INTO ViewCardInfoTable VALUES (501, 101, 4401, '2024-01-01 00:00:00', NULL, '2030-01-01 00:00:00', 0, 0, 0, 0, 0, '1234', '', 0, 12, 0, 0),
  (502, 102, 4402, '2024-01-01 00:00:00', NULL, '2030-01-01 00:00:00', 0, 0, 0, 1, 0, '', '', 0, 12, 0, 0);
INSERT INTO AllDevicesInfoView VALUES (11, 'Gate In', 82), (12, 'Gate Out', 82), (13, 'Panel', 1);
INSERT INTO "Reporting.CardHolderImage" VALUES (101, X'FFD8FFE000104A46494600010100000100010000FFDB004300100B0C0E0C0A100E0D0E1211101318281A181616183123251D283A333D3C3933383740485C4E404457453738506D51575F626768673E4D71797064785C656763FFDB0043011112121815182F1A1A2F634238426363636363636363636363636363636363636363636363636363636363636363636363636363636363636363636363636363FFC00011080002000203012200021101031101FFC4001500010100000000000000000000000000000005FFC40014100100000000000000000000000000000000FFC4001501010100000000000000000000000000000506FFC40014110100000000000000000000000000000000FFDA000C03010002110311003F008A00B5E3FFD9');
INSERT INTO "Reporting.Readers" VALUES (11, 'Gate In'), (12, 'Gate Out');
INSERT INTO "Reporting.TimeCodes" VALUES (3, 'Weekdays');
INSERT INTO "Reporting.TimeCodeDailyIntervals" VALUES (3, 1, 1, '08:00', '17:00');
INSERT INTO "Reporting.ReaderGroups" VALUES (21, 'Gates');
INSERT INTO "Reporting.ReaderByReaderGroups" VALUES (21, 11), (21, 12);
INSERT INTO "Reporting.AccessCodes" VALUES (31, 'Staff');
INSERT INTO "Reporting.AccessCodesReaderGroups" VALUES (31, 21, 3);
INSERT INTO "Reporting.CardHolderAccessRightsReaderGroups" VALUES (101, 21, 'Gates', 3);
INSERT INTO "Reporting.CardHolderAccessRightsReaders" VALUES (101, 11, 3);
INSERT INTO "Reporting.CardHolderAccessRightsAccessCodes" VALUES (101, 31);
INSERT INTO ViewTxnTable VALUES (1, strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime', '-3 days'), 101, 11, 17238),
  (2, strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime', '-1 hours'), 101, 11, 17238), (3, strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime', '-50 minutes'), 102, 11, 17238);

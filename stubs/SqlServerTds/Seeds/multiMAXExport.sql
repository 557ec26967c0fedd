-- Seed of the AMAG multiMAXExport database (001): DataExportTable, the cardholder changes the partial sync reads
-- (RecordRequest 0, 1 or 72, stamped within the last day). Grace Hopper's card changed an hour ago; Linus Pauling's
-- export row is two days old.
CREATE TABLE IF NOT EXISTS DataExportTable (CardID INTEGER, LastName TEXT, FirstName TEXT, CardNumber INTEGER, CustomerCode INTEGER, CredentialNumber INTEGER, CardFormat INTEGER, SystemCode TEXT, RecordRequest INTEGER, ExportTimeStamp DATETIME);
INSERT INTO DataExportTable VALUES (101, 'Hopper', 'Grace', 4401, 12, 0, 0, '', 1, strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime', '-1 hours')),
  (102, 'Pauling', 'Linus', 4402, 12, 0, 0, '', 1, strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime', '-2 days'));

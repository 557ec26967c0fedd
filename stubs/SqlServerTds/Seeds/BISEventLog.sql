-- Seed of the Bosch BIS event log database (009, 011): the procedure Ralvaria_insertEvent writes an Events row.
CREATE TABLE IF NOT EXISTS sys_procedures (name TEXT PRIMARY KEY, body TEXT);
CREATE TABLE IF NOT EXISTS Events (address TEXT, accessGranted INTEGER, userKnown TEXT, creationTime TEXT, firstName TEXT, lastName TEXT, cardId TEXT, persId TEXT, cardNo TEXT, readerName TEXT, areaName TEXT, areaId TEXT, areaOldName TEXT, customCode TEXT);
INSERT OR REPLACE INTO sys_procedures VALUES ('Ralvaria_insertEvent', 'INSERT INTO Events VALUES (@addressIN, @accessGranted, @userKnown, @opcEventCreationTimeIN, @firstnameIN, @lastnameIN, @cardIdIN, @persIdIN, @cardNoIN, @readerNameIN, @areaNameIN, @areaIDIN, @areaOldNameIN, @customCodeIN)');

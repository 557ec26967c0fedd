-- Seed of a DSX AcsLog database (its EvnLog as 045 reads and writes it): Ada's card granted at the Lab In device an
-- hour ago, and an event of no card.
CREATE TABLE IF NOT EXISTS EvnLog (ID INTEGER PRIMARY KEY, TimeDate DATETIME, Loc INTEGER, Event INTEGER, Dev INTEGER, IO INTEGER, IOName TEXT, Code INTEGER, LName TEXT, FName TEXT, Opr TEXT, Ws TEXT);
INSERT INTO EvnLog (TimeDate, Loc, Event, Dev, IO, IOName, Code, LName, FName, Opr, Ws) VALUES (strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime', '-1 hours'), 1, 8, 11, -1, 'Lab In', 2001, 'Lovelace', 'Ada', '101', ''), (strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime', '-1 hours'), 1, 256, 0, -1, '', 0, '', '', '', '');

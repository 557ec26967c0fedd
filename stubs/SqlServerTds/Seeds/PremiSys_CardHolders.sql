-- Seed of a PremiSys CardHolders database (its cardholder journal as 044 reads it): cardholder 8 added.
CREATE TABLE IF NOT EXISTS UserJournalCardholders (ID INTEGER PRIMARY KEY, CardHolder_ID INTEGER, Action_Type TEXT, Modified_TimeStamp DATETIME);
INSERT INTO UserJournalCardholders (CardHolder_ID, Action_Type, Modified_TimeStamp) VALUES (8, 'Added', '2030-01-01 00:00:00');

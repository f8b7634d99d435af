-- The item database's tables that EvernoteSync reads and writes, for SQLite.
-- Text compares without letter case, as in the original database engine.
CREATE TABLE ¯Items (ID INTEGER PRIMARY KEY AUTOINCREMENT, Created DATETIME, ModifiedValue DATETIME, IDUser TEXT COLLATE NOCASE, HomeViewID INTEGER);
CREATE TABLE ¯fText (ItemID INTEGER, FieldID INTEGER, Value TEXT COLLATE NOCASE, Modified DATETIME);
CREATE TABLE ¯fYesNo (ItemID INTEGER, FieldID INTEGER, Value BOOLEAN, Modified DATETIME);
CREATE TABLE ¯fNumber (ItemID INTEGER, FieldID INTEGER, Value DOUBLE, Modified DATETIME);
CREATE TABLE ¯Tags (TagID INTEGER, ItemID INTEGER, Modified DATETIME);
CREATE TABLE ¯DBOptions (Param TEXT COLLATE NOCASE PRIMARY KEY, Value TEXT);

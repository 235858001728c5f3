-- Builds ContactCache.mdb, the empty call-history database: sqlite3 ContactCache.mdb < ContactCache.sql
CREATE TABLE Calls (Start DATETIME, Duration INTEGER, CallerTel VARCHAR(25), CalledTel VARCHAR(25), Direction VARCHAR(1), Missed INTEGER, Recorded INTEGER);

-- Builds Areas.lib, the host's location data:
--   sqlite3 Areas.lib < Areas.sql
CREATE TABLE Country (Id INTEGER PRIMARY KEY, Code TEXT, Name TEXT, CountryCode TEXT, LanguageCode TEXT, InternationalAccess TEXT, StdAccess TEXT);
CREATE TABLE Area (Id INTEGER PRIMARY KEY, CountryId INTEGER, Code TEXT, Name TEXT, NonGeographic INTEGER, DialingRule TEXT, OverlayCode TEXT, LocalAreas TEXT);
INSERT INTO Country VALUES (1, '44', 'United Kingdom', 'GB', 'en', '00', '0');
INSERT INTO Country VALUES (221, '1', 'United States', 'US', 'en', '011', '');
INSERT INTO Country VALUES (105, '39', 'Italy', 'IT', 'it', '00', '0');
INSERT INTO Country VALUES (177, '7', 'Russia', 'RU', 'ru', '810', '');
INSERT INTO Area VALUES (1, 1, '4420', 'London', 0, '', '', '');
INSERT INTO Area VALUES (2, 1, '44161', 'Manchester', 0, '', '', '');
INSERT INTO Area VALUES (3, 1, '44800', 'Freephone', 1, '', '', '');
INSERT INTO Area VALUES (4, 221, '1212', 'New York', 0, 'DD', '212,646,917', '');
INSERT INTO Area VALUES (5, 221, '1518', 'Albany', 0, '7', '', '518,838');
INSERT INTO Area VALUES (6, 105, '3906', 'Roma', 0, '', '', '');
INSERT INTO Area VALUES (7, 177, '7495', 'Moscow', 0, '', '', '');

-- Stand-in for the services database (sms_pro_service.accdb) that the point-of-sale program
-- creates and keeps; that program can't be had here. The README's start command and the tests
-- load it into an SQLite file for the engine stand-in, in Access type names. mwst_satz is the
-- id_intern of the rate: 2 = 19 %, 1 = 7 %.
CREATE TABLE dienstleistung (id INTEGER PRIMARY KEY, preis DOUBLE, mwst_satz LONG);
INSERT INTO dienstleistung (preis, mwst_satz) VALUES (25.00, 2), (39.90, 2), (12.50, 1), (8.99, 1);
CREATE TABLE version (id INTEGER PRIMARY KEY, main LONG, major LONG, minor LONG, patch LONG);
INSERT INTO version (main, major, minor, patch) VALUES (1, 0, 0, 5);

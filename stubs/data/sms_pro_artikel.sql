-- Stand-in for the articles database (sms_pro_artikel.accdb) that the point-of-sale program
-- creates and keeps; that program can't be had here. The README's start command and the tests
-- load it into an SQLite file for the engine stand-in, in Access type names. mwst_satz is the
-- id_intern of the rate: 2 = 19 %, 1 = 7 %.
CREATE TABLE artikel (id INTEGER PRIMARY KEY, preis DOUBLE, mwst_satz LONG);
INSERT INTO artikel (preis, mwst_satz) VALUES (14.95, 2), (119.00, 2), (5.35, 1), (21.40, 1);
CREATE TABLE version (id INTEGER PRIMARY KEY, main LONG, major LONG, minor LONG, patch LONG);
INSERT INTO version (main, major, minor, patch) VALUES (1, 0, 0, 5);

-- Stand-in for the configuration database (sms_pro_config.accdb) that the point-of-sale program
-- creates and keeps; that program can't be had here. The README's start command and the tests
-- load it into an SQLite file for the engine stand-in, in Access type names.
CREATE TABLE configType (id INTEGER PRIMARY KEY, typeCaption TEXT(50));
INSERT INTO configType (id, typeCaption) VALUES (1, 'Int32'), (2, 'Double'), (3, 'Boolean'), (4, 'String');
CREATE TABLE configuration (id INTEGER PRIMARY KEY, [key] TEXT(100), group_name TEXT(100), type_id LONG, value_int LONG, value_bool BIT, value_string MEMO, value_double DOUBLE);
INSERT INTO configuration ([key], group_name, type_id, value_int, value_bool, value_string, value_double) VALUES
  ('Filialnummer', 'Kasse', 1, 1, 0, '', 0),
  ('Belegdrucker', 'Kasse', 3, 0, 1, '', 0),
  ('Firmenname', '', 4, 0, 0, 'Salon Beispiel', 0);
CREATE TABLE version (id INTEGER PRIMARY KEY, main LONG, major LONG, minor LONG, patch LONG);
INSERT INTO version (main, major, minor, patch) VALUES (1, 0, 0, 2);

-- Stand-in for the system database (sms_pro_system.accdb) that the point-of-sale program creates
-- and keeps; that program can't be had here. The README's start command and the tests load it
-- into an SQLite file for the engine stand-in, in Access type names.
CREATE TABLE mwst_satz (id INTEGER PRIMARY KEY, id_intern LONG, bezeichnung TEXT(50), [value] DOUBLE, [default] BIT, income TEXT(10), expense TEXT(10), accountFrame TEXT(10), incomeProduct TEXT(10), expenseProduct TEXT(10));
INSERT INTO mwst_satz (id_intern, bezeichnung, [value], [default], income, expense, accountFrame, incomeProduct, expenseProduct) VALUES
  (2, '19%', 19, 1, '8400', '3400', 'SKR03', '8400', '3400'),
  (1, '7%', 7, 0, '8300', '3300', 'SKR03', '8300', '3300'),
  (2, '19%', 19, 0, '4400', '5400', 'SKR04', '4400', '5400'),
  (1, '7%', 7, 0, '4300', '5300', 'SKR04', '4300', '5300');
CREATE TABLE skr (id INTEGER PRIMARY KEY, konto TEXT(10), kontoname TEXT(100), beschreibung TEXT(255), kontentyp LONG, kontengruppe LONG, einnahme BIT, kontenrahmen TEXT(10), auswahl BIT, funktion LONG, vatset LONG, vat LONG);
INSERT INTO skr (konto, kontoname, beschreibung, kontentyp, kontengruppe, einnahme, kontenrahmen, auswahl, funktion, vatset, vat) VALUES
  ('1000', 'Kasse', 'Barbestand', 1, 1, 0, 'SKR03', 0, 0, 0, 0),
  ('8400', 'Erlöse 19% USt', 'Umsatzerlöse zum Regelsatz', 2, 8, 1, 'SKR03', 1, 0, 0, 19),
  ('8300', 'Erlöse 7% USt', 'Umsatzerlöse zum ermäßigten Satz', 2, 8, 1, 'SKR03', 1, 0, 0, 7),
  ('3400', 'Wareneingang 19% Vorsteuer', 'Einkauf zum Regelsatz', 3, 3, 0, 'SKR03', 1, 0, 0, 19),
  ('3300', 'Wareneingang 7% Vorsteuer', 'Einkauf zum ermäßigten Satz', 3, 3, 0, 'SKR03', 1, 0, 0, 7),
  ('1600', 'Kasse', 'Barbestand', 1, 1, 0, 'SKR04', 0, 0, 0, 0),
  ('4400', 'Erlöse 19% USt', 'Umsatzerlöse zum Regelsatz', 2, 4, 1, 'SKR04', 1, 0, 0, 19),
  ('4300', 'Erlöse 7% USt', 'Umsatzerlöse zum ermäßigten Satz', 2, 4, 1, 'SKR04', 1, 0, 0, 7),
  ('5400', 'Wareneingang 19% Vorsteuer', 'Einkauf zum Regelsatz', 3, 5, 0, 'SKR04', 1, 0, 0, 19),
  ('5300', 'Wareneingang 7% Vorsteuer', 'Einkauf zum ermäßigten Satz', 3, 5, 0, 'SKR04', 1, 0, 0, 7);
CREATE TABLE version (id INTEGER PRIMARY KEY, main LONG, major LONG, minor LONG, patch LONG);
INSERT INTO version (main, major, minor, patch) VALUES (1, 0, 0, 3);

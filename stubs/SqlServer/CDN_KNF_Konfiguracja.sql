-- SQL Server stand-in: the accounting system's configuration database, with two companies.
CREATE TABLE CDN.Bazy (Baz_BazID INTEGER PRIMARY KEY, Baz_Nazwa VARCHAR(255), Baz_NazwaBazy VARCHAR(255));
INSERT INTO CDN.Bazy (Baz_Nazwa, Baz_NazwaBazy) VALUES ('Firma Demo', 'CDN_Firma_Demo'), ('Firma Druga', 'CDN_Firma_Druga');

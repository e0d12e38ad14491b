-- SQL Server stand-in: a company database, with only the columns the program's SQL uses.
CREATE TABLE CDN.Kontrahenci (Knt_KntId INTEGER PRIMARY KEY, Knt_Kod VARCHAR(50), Knt_Nip VARCHAR(20), Knt_Nazwa1 VARCHAR(255), Knt_KodPocztowy VARCHAR(10), Knt_Miasto VARCHAR(40), Knt_Ulica VARCHAR(40));
INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nip, Knt_Nazwa1) VALUES ('!NIEOKREŚLONY!', '', '!NIEOKREŚLONY!');
CREATE TABLE CDN.FormyPlatnosci (FPl_FPlId INTEGER PRIMARY KEY, FPl_Nazwa VARCHAR(20));
INSERT INTO CDN.FormyPlatnosci (FPl_Nazwa) VALUES ('gotówka'), ('przelew'), ('kredyt');
CREATE TABLE CDN.VatNag (VaN_VaNID INTEGER PRIMARY KEY, VaN_Typ INTEGER, VaN_Dokument VARCHAR(30), VaN_DataWys DATETIME, VaN_DataOpe DATETIME, VaN_PodmiotID INTEGER, VaN_FPlId INTEGER, VaN_Opis VARCHAR(1024));
CREATE TABLE CDN.VatTab (VaT_VaTID INTEGER PRIMARY KEY, VaT_VaNID INTEGER, VaT_Stawka DECIMAL(5,2), VaT_Netto DECIMAL(15,2), VaT_VAT DECIMAL(15,2));

-- STAND-IN: katalog firmy Optimy (rejestry VAT, formy platnosci, kontrahenci, zapisy VAT)
CREATE TABLE CDN.Grupy (Gru_GruID INTEGER PRIMARY KEY, Gru_Typ INTEGER, Gru_Nazwa TEXT, Gru_Flaga INTEGER);
INSERT INTO CDN.Grupy (Gru_Typ, Gru_Nazwa, Gru_Flaga) VALUES (2, 'SPRZEDAŻ', 0), (2, 'SPRZEDAŻ UE', NULL), (2, 'ARCHIWUM', 1), (1, 'ZAKUP', 0);
CREATE TABLE CDN.FormyPlatnosci (FPl_FPlId INTEGER PRIMARY KEY, FPl_Nazwa TEXT);
INSERT INTO CDN.FormyPlatnosci (FPl_Nazwa) VALUES ('gotówka'), ('przelew');
CREATE TABLE CDN.Kontrahenci (Knt_KntId INTEGER PRIMARY KEY, Knt_Kod TEXT, Knt_Nip TEXT, Knt_Finalny INTEGER DEFAULT 0, Knt_Nazwa1 TEXT, Knt_Nazwa2 TEXT, Knt_Nazwa3 TEXT, Knt_Ulica TEXT, Knt_KodPocztowy TEXT, Knt_Miasto TEXT);
INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nip, Knt_Finalny, Knt_Nazwa1) VALUES ('!NIEOKREŚLONY!', '', 0, '!NIEOKREŚLONY!');
INSERT INTO CDN.Kontrahenci (Knt_Kod, Knt_Nip, Knt_Finalny, Knt_Nazwa1, Knt_Ulica, Knt_KodPocztowy, Knt_Miasto) VALUES ('ALFA', '5260250274', 0, 'Alfa Sp. z o.o.', 'Długa 1', '00-950', 'Warszawa');
CREATE TABLE CDN.VatNag (VaN_VaNID INTEGER PRIMARY KEY, VaN_Typ INTEGER, VaN_Rejestr TEXT, VaN_Dokument TEXT, VaN_PodID INTEGER, VaN_KntNazwa TEXT, VaN_KntNip TEXT, VaN_KntUlica TEXT, VaN_KntKodPocztowy TEXT, VaN_KntMiasto TEXT,
   VaN_DataZap TEXT, VaN_DataOpe TEXT, VaN_DataWys TEXT, VaN_FPlId INTEGER, VaN_Termin TEXT, VaN_Korekta INTEGER, VaN_KorektaDo TEXT);
CREATE TABLE CDN.VatTab (VaT_VaTID INTEGER PRIMARY KEY, VaT_VaNID INTEGER, VaT_Stawka REAL, VaT_Netto REAL, VaT_VAT REAL, VaT_Odliczenia INTEGER, VaT_RodzajZakupu INTEGER);

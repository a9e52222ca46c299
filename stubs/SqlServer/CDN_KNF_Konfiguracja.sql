-- STAND-IN: katalog konfiguracyjny Optimy z lista firm
CREATE TABLE CDN.Bazy (Baz_BazID INTEGER PRIMARY KEY, Baz_Nazwa TEXT, Baz_NazwaBazy TEXT);
INSERT INTO CDN.Bazy (Baz_Nazwa, Baz_NazwaBazy) VALUES ('Demo', 'CDN_Demo'), ('Druga', 'CDN_Druga');

CREATE TABLE dbo.lagerstand (artnr int NOT NULL, lagnr smallint NOT NULL, menge int NOT NULL, PRIMARY KEY (artnr, lagnr));
CREATE TABLE dbo.uploads (datei varchar(100), kunde int);

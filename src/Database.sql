-- Schema of the business database that the jobs use (MariaDB standing in for SQL Server)
CREATE TABLE tbl_S_ServiceBerechtigung01 (Lizenznummer VARCHAR(50), MobilKennung VARCHAR(50));

CREATE TABLE tbl_FA02_Lieferschein (LieferscheinNr VARCHAR(50) PRIMARY KEY, AdressenNr VARCHAR(50), Datum DATETIME, Betrag DECIMAL(12,2),
  Menge DOUBLE, geprueft02 BOOLEAN, ebLieferzeitraum VARCHAR(100), Text01 TEXT);
CREATE TABLE tbl_FA02_Lieferschein_Positionen (LieferscheinNr VARCHAR(50), Pos INT, Artikel_Nr VARCHAR(50), Menge DOUBLE,
  Preis DECIMAL(12,2), PosNachlass DOUBLE, Text01 TEXT, PRIMARY KEY (LieferscheinNr, Pos));

CREATE TABLE tbl_FA02_Rechnung (RechnungNr VARCHAR(50) PRIMARY KEY, AdressenNr VARCHAR(50), Datum DATETIME, Betrag DECIMAL(12,2),
  Menge DOUBLE, geprueft02 BOOLEAN, ebLieferzeitraum VARCHAR(100), Text01 TEXT);
CREATE TABLE tbl_FA02_Rechnung_Positionen (RechnungNr VARCHAR(50), Pos INT, Artikel_Nr VARCHAR(50), Menge DOUBLE,
  Preis DECIMAL(12,2), PosNachlass DOUBLE, Text01 TEXT, PRIMARY KEY (RechnungNr, Pos));

CREATE TABLE tbl_AD_Adressen (AdressenNr VARCHAR(50) PRIMARY KEY, Name1 VARCHAR(100), Ort VARCHAR(100), Rabatt DOUBLE,
  OK_Geprueft BOOLEAN);

-- 83 columns: ArtikelSenden sends columns 0 to 82
CREATE TABLE tbl_L2_Artikel (Artikel_Nr VARCHAR(50), AdressenNrLieferant VARCHAR(50), Text01 TEXT, Text02 TEXT, Text01_S TEXT,
  Preis DECIMAL(12,2),
  Feld01 TEXT, Feld02 TEXT, Feld03 TEXT, Feld04 TEXT, Feld05 TEXT, Feld06 TEXT, Feld07 TEXT, Feld08 TEXT,
  Feld09 TEXT, Feld10 TEXT, Feld11 TEXT, Feld12 TEXT, Feld13 TEXT, Feld14 TEXT, Feld15 TEXT, Feld16 TEXT,
  Feld17 TEXT, Feld18 TEXT, Feld19 TEXT, Feld20 TEXT, Feld21 TEXT, Feld22 TEXT, Feld23 TEXT, Feld24 TEXT,
  Feld25 TEXT, Feld26 TEXT, Feld27 TEXT, Feld28 TEXT, Feld29 TEXT, Feld30 TEXT, Feld31 TEXT, Feld32 TEXT,
  Feld33 TEXT, Feld34 TEXT, Feld35 TEXT, Feld36 TEXT, Feld37 TEXT, Feld38 TEXT, Feld39 TEXT, Feld40 TEXT,
  Feld41 TEXT, Feld42 TEXT, Feld43 TEXT, Feld44 TEXT, Feld45 TEXT, Feld46 TEXT, Feld47 TEXT, Feld48 TEXT,
  Feld49 TEXT, Feld50 TEXT, Feld51 TEXT, Feld52 TEXT, Feld53 TEXT, Feld54 TEXT, Feld55 TEXT, Feld56 TEXT,
  Feld57 TEXT, Feld58 TEXT, Feld59 TEXT, Feld60 TEXT, Feld61 TEXT, Feld62 TEXT, Feld63 TEXT, Feld64 TEXT,
  Feld65 TEXT, Feld66 TEXT, Feld67 TEXT, Feld68 TEXT, Feld69 TEXT, Feld70 TEXT, Feld71 TEXT, Feld72 TEXT,
  Feld73 TEXT, Feld74 TEXT, Feld75 TEXT, Feld76 TEXT, Feld77 TEXT,
  PRIMARY KEY (Artikel_Nr, AdressenNrLieferant));
CREATE TABLE tbl_L2_ArtikelSync (Artikel_Nr VARCHAR(50), AdressenNrLieferant VARCHAR(50), M1 BOOLEAN, M2 BOOLEAN,
  PRIMARY KEY (Artikel_Nr, AdressenNrLieferant));

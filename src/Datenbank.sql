-- Die Tabellen, die der Client liest und schreibt: nur die Spalten, die sein Code nennt, und Schlüssel.
CREATE TABLE tbl_S_ServiceBerechtigung01 (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    Lizenznummer VARCHAR(50) NULL,
    MobilKennung VARCHAR(50) NULL
);

CREATE TABLE tbl_AD_Adressen (
    AdressenNr INT PRIMARY KEY,
    AdressenArt INT NULL,
    Name_Vorname VARCHAR(100) NULL
);

CREATE TABLE tbl_S_Computer (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    ComputerName VARCHAR(100) NULL,
    Angemeldet BOOLEAN NULL,
    AdressenNr INT NULL
);

CREATE TABLE tbl_FA02_Rechnung (
    RechnungNr VARCHAR(20) PRIMARY KEY,
    geprueft02 INT NULL,
    MobilStatus INT NULL,
    MobilDatum DATETIME NULL,
    Adresse TEXT NULL,
    Info TEXT NULL,
    Freiertext TEXT NULL,
    Freiertext2 TEXT NULL,
    Freiertext4 TEXT NULL,
    Freiertext6 TEXT NULL
);

CREATE TABLE tbl_FA02_Rechnung_Positionen (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    RechnungNr VARCHAR(20) NULL,
    Text01 TEXT NULL,
    Langtext TEXT NULL
);

CREATE TABLE tbl_FA02_Lieferschein (
    LieferscheinNr VARCHAR(20) PRIMARY KEY,
    geprueft02 INT NULL,
    MobilStatus INT NULL,
    MobilDatum DATETIME NULL,
    Adresse TEXT NULL,
    Info TEXT NULL,
    Notiz TEXT NULL,
    Freiertext TEXT NULL,
    Freiertext2 TEXT NULL,
    Freiertext4 TEXT NULL,
    Freiertext6 TEXT NULL
);

CREATE TABLE tbl_FA02_Lieferschein_Positionen (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    LieferscheinNr VARCHAR(20) NULL,
    Text01 TEXT NULL,
    Langtext TEXT NULL
);

CREATE TABLE tbl_L2_Artikel (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    Artikel_Nr VARCHAR(50) NULL,
    Matchcode VARCHAR(100) NULL,
    AdressenNrLieferant VARCHAR(20) NULL,
    Bezeichnung VARCHAR(200) NULL,
    Langtext TEXT NULL,
    VK_Preis DECIMAL(18, 2) NULL,
    Gewicht DOUBLE NULL,
    Aktiv BOOLEAN NULL,
    GueltigAb DATETIME NULL
);

CREATE TABLE tbl_L2_ArtikelMatchcode (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    ID_Artikel INT NULL
);

CREATE TABLE tbl_L2_ArtikelEAN (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    ID_Artikel INT NULL
);

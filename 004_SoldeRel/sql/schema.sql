-- 004_SoldeRel: the tables and columns its statements use.
CREATE TABLE Impostazioni_Funzionamento (
    BaseURL_MyWellness nvarchar(200) NULL,
    UserName_MyWellness nvarchar(100) NULL,
    Pwd_MyWellness nvarchar(100) NULL,
    FacilityURL_MyWellness nvarchar(100) NULL,
    APIKey_MyWellness nvarchar(100) NULL
);

CREATE TABLE Tabella_Centri_MyWellness (
    Cd_Centro int NOT NULL PRIMARY KEY,
    FacilityURL nvarchar(100) NULL
);

CREATE TABLE Anagrafica_Citta (
    Codice_Citta int NOT NULL PRIMARY KEY,
    Descrizione nvarchar(100) NULL
);

CREATE TABLE Anagrafica_Clienti (
    Codice_Cliente nvarchar(20) NOT NULL PRIMARY KEY,
    Nome nvarchar(50) NULL,
    Cognome nvarchar(50) NULL,
    Sesso int NULL,
    Data_Nascita datetime NULL,
    EMail nvarchar(100) NULL,
    Indirizzo nvarchar(100) NULL,
    CAP nvarchar(10) NULL,
    Codice_Citta int NULL,
    Provincia nvarchar(5) NULL,
    Telefono nvarchar(30) NULL,
    Cellulare nvarchar(30) NULL,
    Foto nvarchar(255) NULL,
    Note_I nvarchar(max) NULL,
    Codice_Istruttore nvarchar(20) NULL,
    Codice_Consulente nvarchar(20) NULL,
    ID_MyWellness nvarchar(100) NULL,
    Data_MyWellness datetime NULL
);

CREATE TABLE Anagrafica_Istruttori (
    Codice_Istruttore nvarchar(20) NOT NULL PRIMARY KEY,
    Cognome nvarchar(50) NULL,
    Nome nvarchar(50) NULL,
    Data_Nascita datetime NULL,
    Sesso int NULL,
    Indirizzo nvarchar(100) NULL,
    Codice_Citta int NULL,
    CAP nvarchar(10) NULL,
    Provincia nvarchar(5) NULL,
    Telefono nvarchar(30) NULL,
    Cellulare nvarchar(30) NULL,
    Email nvarchar(100) NULL,
    ID_MyWellness nvarchar(100) NULL,
    Data_MyWellness datetime NULL,
    Attivo bit NOT NULL DEFAULT 1
);

CREATE TABLE Anagrafica_Consulenti (
    Codice_Consulente nvarchar(20) NOT NULL PRIMARY KEY,
    Cognome nvarchar(50) NULL,
    Nome nvarchar(50) NULL,
    Data_Nascita datetime NULL,
    Sesso int NULL,
    Indirizzo nvarchar(100) NULL,
    Codice_Citta int NULL,
    CAP nvarchar(10) NULL,
    Provincia nvarchar(5) NULL,
    Telefono nvarchar(30) NULL,
    Cellulare nvarchar(30) NULL,
    Email nvarchar(100) NULL,
    ID_MyWellness nvarchar(100) NULL,
    Data_MyWellness datetime NULL,
    Attivo bit NOT NULL DEFAULT 1
);

CREATE TABLE Anagrafica_Abbonamenti (
    Codice_Abbonamento nvarchar(20) NOT NULL PRIMARY KEY,
    MyWellness bit NOT NULL DEFAULT 0
);

CREATE TABLE Gestione_Iscrizioni (
    Codice_Iscrizione int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice_Cliente nvarchar(20) NOT NULL,
    Codice_Abbonamento nvarchar(20) NULL,
    Scaduta bit NOT NULL DEFAULT 0,
    Data_Inizio datetime NULL,
    Data_Fine datetime NULL,
    Data_Scadenza datetime NULL
);

CREATE TABLE Anagrafica_Pacchetti (
    Codice_Pacchetto nvarchar(20) NOT NULL PRIMARY KEY,
    MyWellness bit NOT NULL DEFAULT 0
);

CREATE TABLE Anagrafica_Pacchetti_Multipli (
    Codice_PacchettoM nvarchar(20) NOT NULL PRIMARY KEY,
    MyWellness bit NOT NULL DEFAULT 0
);

CREATE TABLE Gestione_Aggiunte (
    Codice_Cliente nvarchar(20) NOT NULL,
    Codice_Pacchetto nvarchar(20) NULL,
    Codice_PacchettoM nvarchar(20) NULL,
    Scaduta bit NOT NULL DEFAULT 0
);

CREATE TABLE Tabella_Gruppi_MyWellness (
    Cd_Gruppo int NOT NULL PRIMARY KEY,
    DesGruppo nvarchar(100) NULL
);

CREATE TABLE Gestione_Gruppi_MyWellness (
    Cd_Gruppo int NOT NULL,
    Tipologia int NOT NULL,
    Codice nvarchar(20) NOT NULL
);

CREATE TABLE Gestione_MyWellness (
    Cd_Centro int NOT NULL,
    Tipologia smallint NOT NULL,
    Codice nvarchar(20) NOT NULL,
    ID_MyWellness nvarchar(100) NULL
);

CREATE TABLE wTmp_Abbonati_Ieri (
    Codice_Cliente nvarchar(20) NULL,
    Descrizi nvarchar(100) NULL,
    DataRif datetime NULL
);

CREATE SYNONYM wTmp_Abbonati_Ieri_SQL FOR wTmp_Abbonati_Ieri;

CREATE TABLE wTmp_MyWellness (
    IDK int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice_Cliente nvarchar(20) NOT NULL,
    Ora_Presenza datetime NULL,
    Cd_Centro int NULL,
    Selezionato bit NOT NULL DEFAULT 0
);

CREATE TABLE MyWellness (
    ID_MyWellness nvarchar(100) NULL,
    Eliminato bit NOT NULL DEFAULT 0
);

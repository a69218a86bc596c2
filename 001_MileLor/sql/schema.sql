-- 001_MileLor: the tables and columns its statements use, typed as Form1.vb reads them.
-- The program writes the staging tables through the _SQL names and reads them through the plain ones.

CREATE TABLE Impostazioni_Funzionamento (
    User_FE varchar(50) NULL,
    Pwd_FE varchar(50) NULL,
    Licenza_FE varchar(50) NULL,
    Path_FE varchar(255) NULL
);

CREATE TABLE Tabella_ScadenzeFisse (
    Tipo_Scadenza int NOT NULL PRIMARY KEY,
    Scadenza varchar(100) NULL
);

CREATE TABLE Testate_FA (
    Codice varchar(20) NOT NULL,
    CodiceContatore varchar(10) NOT NULL,
    Sottotipo_FA int NULL,
    Data_Reg datetime NULL,
    Num_Doc_FE varchar(20) NULL,
    Data_Doc_FE datetime NULL,
    Codice_CUP_FE varchar(15) NULL,
    Codice_CIG_FE varchar(15) NULL,
    Nome_File_FE varchar(50) NULL,
    ID_Coda_FE int NULL,
    Stato_FE int NULL,
    Data_Agg_FE datetime NULL,
    Log_FE nvarchar(1000) NULL
);

CREATE TABLE Righe_FA (
    ID int NOT NULL PRIMARY KEY,
    Codice varchar(20) NOT NULL,
    CodiceContatore varchar(10) NOT NULL,
    ID_Movimento int NULL,
    Tipologia int NULL,
    Codice_Prodotto varchar(20) NULL,
    Cd_IVA int NULL,
    Cd_IVA_S int NULL,
    Aliquota_IVA decimal(5,2) NULL,
    Aliquota_IVA_S decimal(5,2) NULL,
    Prezzo_Unitario decimal(18,2) NULL,
    Sconto decimal(18,2) NULL,
    Qta decimal(18,2) NULL,
    Qta_FE decimal(18,2) NULL,
    Imponibile decimal(18,2) NULL,
    IVA decimal(18,2) NULL,
    IVA_S decimal(18,2) NULL,
    Codice_Prov varchar(20) NULL,
    CodiceContatore_Prov varchar(10) NULL,
    ID_Prov int NULL,
    DesManuale varchar(1000) NULL,
    ID_Pacchetto int NULL,
    Cd_Transazione int NULL,
    ID_Pagamento int NULL
);

CREATE TABLE PN_Movimenti (
    ID int NOT NULL PRIMARY KEY,
    CodiceN int NULL,
    ID_Scadenza int NULL,
    ID_TipoMC int NULL
);

CREATE TABLE wTmp_MovimentiPN (
    Selezionato int NULL,
    Codice varchar(20) NULL,
    Codice_Struttura varchar(10) NULL,
    Codice_Cliente varchar(20) NULL,
    Cd_Intestazione int NULL,
    Cd_Transazione int NULL,
    Data_Mov datetime NULL,
    DareAvere int NULL,
    Automatico int NULL,
    Causale varchar(500) NULL,
    Importo decimal(18,2) NULL,
    Importo_Provv decimal(18,2) NULL,
    Fatturato decimal(18,2) NULL,
    ImportoProvv_Sconto decimal(18,2) NULL,
    Nome varchar(100) NULL,
    DesVendita varchar(50) NULL,
    Data_Pagamento datetime NULL,
    Codice_Abbonamento varchar(20) NULL,
    Ora_Mov datetime NULL,
    Codice_Consulente varchar(15) NULL,
    Codice_Operatore varchar(15) NULL,
    Cd_Iva_S varchar(10) NULL,
    Codice2N int NULL,
    Tipologia int NULL
);

CREATE TABLE wTmp_Esporta_Fatture (
    Codice varchar(20) NULL,
    CodiceContatore varchar(10) NULL,
    Codice_Prodotto varchar(20) NULL,
    Tipologia int NULL,
    Cd_Iva int NULL,
    Aliquota_Iva decimal(5,2) NULL DEFAULT 0,
    Prezzo_Unitario decimal(18,2) NULL,
    Sconto decimal(18,2) NULL,
    Qta decimal(18,2) NULL,
    Imponibile decimal(18,2) NULL,
    IVA decimal(18,2) NULL DEFAULT 0,
    CodiceN int NULL DEFAULT 0,
    Codice_Prov varchar(20) NULL,
    CodiceContatore_Prov varchar(10) NULL,
    ID_Prov int NULL DEFAULT 0,
    Cd_Centro int NULL DEFAULT 0,
    DesProdotto varchar(1000) NULL,
    IdPag int NULL DEFAULT 0,
    Competenza int NULL DEFAULT 0,
    IDRiga int NULL DEFAULT 0,
    ID_Pagamento int NULL DEFAULT 0,
    Data_Acquisto datetime NULL,
    Num_Doc_FE varchar(20) NULL,
    Data_Doc_FE datetime NULL,
    Codice_CUP_FE varchar(15) NULL,
    Codice_CIG_FE varchar(15) NULL,
    Codice_Contabile varchar(10) NULL
);

CREATE SYNONYM wTmp_Esporta_Fatture_SQL FOR wTmp_Esporta_Fatture;

CREATE TABLE Gestione_Aggiunte (
    ID int NOT NULL PRIMARY KEY,
    Codice_Pacchetto varchar(20) NULL,
    Codice_PacchettoM varchar(20) NULL,
    Codice_Struttura varchar(20) NULL
);

CREATE TABLE Anagrafica_Pacchetti (
    Codice_Pacchetto varchar(20) NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Anagrafica_Pacchetti_Multipli (
    Codice_PacchettoM varchar(20) NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Anagrafica_Strutture (
    Codice_Struttura varchar(20) NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Anagrafica_Corsi (
    Codice_Corso varchar(20) NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Anagrafica_Servizi (
    Codice_Servizio varchar(20) NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Gestione_Iscrizioni (
    Cd_Iscrizione int NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Anagrafica_Abbonamenti (
    Codice_Abbonamento varchar(20) NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Anagrafica_Articoli (
    Codice_Articolo varchar(20) NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Tabella_MoneyCard (
    ID_TipoMC int NOT NULL PRIMARY KEY,
    Descrizi varchar(200) NULL
);

CREATE TABLE ScadenzeFisse_Dettaglio (
    ID_Scadenza int NOT NULL PRIMARY KEY,
    Scadenza varchar(200) NULL
);

CREATE TABLE wCab_TipiMovimenti (
    Codice_Tipo int NOT NULL PRIMARY KEY,
    Descrizione varchar(200) NULL
);

CREATE TABLE Tabella_IVA (
    Cd_IVA int NOT NULL PRIMARY KEY,
    Natura_FE varchar(5) NULL
);

CREATE TABLE Anagrafica_Intestazioni_FA (
    Cd_Intestazione int NOT NULL PRIMARY KEY,
    Nome varchar(100) NULL,
    Indirizzo varchar(100) NULL,
    CAP varchar(10) NULL,
    Comune varchar(100) NULL,
    Provincia varchar(50) NULL,
    Partita_IVA varchar(28) NULL,
    Codice_Fisc varchar(16) NULL,
    Regime_Fiscale varchar(4) NULL,
    IBAN varchar(34) NULL
);

CREATE TABLE Anagrafica_Citta (
    Codice_Citta int NOT NULL PRIMARY KEY,
    Descrizione varchar(100) NULL
);

CREATE TABLE Tabella_Nazionalita (
    Nazionalita int NOT NULL PRIMARY KEY,
    Codice varchar(2) NULL
);

CREATE TABLE Anagrafica_Clienti (
    Codice_Cliente varchar(20) NOT NULL PRIMARY KEY,
    Cognome varchar(100) NULL,
    Nome varchar(100) NULL,
    Indirizzo varchar(100) NULL,
    Cap varchar(10) NULL,
    Provincia varchar(50) NULL,
    Codice_Citta int NULL,
    Nazionalita int NULL,
    Codice_Fisc varchar(16) NULL,
    Partita_IVA varchar(28) NULL,
    EMailPEC_FE varchar(100) NULL,
    Codice_Destinatario_FE varchar(7) NULL
);

CREATE TABLE Anagrafica_Enti_Fattura (
    Codice_Ente varchar(20) NOT NULL PRIMARY KEY,
    Rag_Soc varchar(100) NULL,
    Indirizzo varchar(100) NULL,
    Cap varchar(10) NULL,
    Provincia varchar(50) NULL,
    Codice_Citta int NULL,
    Nazionalita int NULL,
    Codice_Fisc varchar(16) NULL,
    Partita_IVA varchar(28) NULL,
    Tipo_Ente varchar(20) NULL,
    EMailPEC_FE varchar(100) NULL,
    Codice_Destinatario_FE varchar(7) NULL
);

CREATE TABLE Contatori_Fatture_Testate (
    ID int NOT NULL,
    CodiceContatore varchar(10) NOT NULL
);

CREATE TABLE wTmp_VenditeTrans (
    Cd_Intestazione int NULL,
    Data_Transazione datetime NULL,
    Importo decimal(18,2) NULL
);

CREATE SYNONYM wTmp_VenditeTrans_SQL FOR wTmp_VenditeTrans;

CREATE TABLE Gestione_Pagamenti (
    ID int NOT NULL PRIMARY KEY,
    Tipo_Scadenza int NULL,
    Scadenza_Pagamento datetime NULL,
    Costo_Pagamento decimal(18,2) NULL,
    Cd_Transazione int NULL
);

CREATE TABLE Tabella_Pagamento (
    Cd_Pagamento int NOT NULL PRIMARY KEY,
    Pagamento varchar(50) NOT NULL,
    Codice_FE varchar(4) NULL
);

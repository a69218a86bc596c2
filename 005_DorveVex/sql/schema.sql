-- 005_DorveVex: the tables and columns its ServicePay jobs read and write (Form1.vb, Form1.ServicePay.vb, Form1.Helpers.vb).

CREATE TABLE Impostazioni_Funzionamento (
    APIKey_ServicePay nvarchar(100) NULL,
    Merchant_ServicePay nvarchar(50) NULL,
    SecretKey_ServicePay nvarchar(32) NULL,
    URL_ServicePay nvarchar(255) NULL,
    Codice_Operatore_Incassi nvarchar(20) NULL
);

CREATE TABLE Anagrafica_Intestazioni_FA (
    Cd_Intestazione int NOT NULL PRIMARY KEY,
    Merchant_ServicePay nvarchar(50) NULL
);

CREATE TABLE Anagrafica_Clienti (
    Codice_Cliente nvarchar(20) NOT NULL PRIMARY KEY,
    Cognome nvarchar(50) NULL,
    Nome nvarchar(50) NULL,
    EMail nvarchar(100) NULL,
    Cognome_G nvarchar(50) NULL,
    Nome_G nvarchar(50) NULL
);

-- One or more rows per sale (Cd_Transazione); their descriptions are sent joined.
CREATE TABLE Gestione_Vendite (
    Cd_Transazione int NOT NULL,
    Cd_Intestazione int NULL,
    Codice_Cliente nvarchar(20) NULL,
    Data_Transazione datetime NULL,
    DesVendita nvarchar(255) NULL,
    ID_ServicePay bigint NULL,
    Stato_ServicePay int NULL,
    Data_ServicePay datetime NULL
);

CREATE TABLE Tabella_Pagamento (
    Cd_Pagamento int NOT NULL PRIMARY KEY,
    Tipo_Integrazione int NULL
);

CREATE TABLE Gestione_Pagamenti (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Cd_Transazione int NOT NULL,
    Tipo_Scadenza int NULL,
    Scadenza_Pagamento datetime NULL,
    Costo_Pagamento money NULL,
    ID_ServicePay bigint NULL,
    Stato_ServicePay int NULL,
    Pagato bit NOT NULL DEFAULT 0,
    Data_Pagamento datetime NULL,
    Ora_Pagamento datetime NULL,
    Codice_Operatore nvarchar(20) NULL
);

-- Sales staged for a job. Cd_Intestazione is the Cd_Transazione of a previous sale (0: none).
CREATE TABLE wTmp_VenditeIncas (
    Cd_Transazione int NOT NULL,
    Cd_Intestazione int NOT NULL DEFAULT 0,
    IDRif bigint NULL,
    Tipologia int NULL,
    ID_Sessione int NULL
);

-- The code inserts under this name and reads under the plain one.
CREATE SYNONYM wTmp_VenditeIncas_SQL FOR wTmp_VenditeIncas;

-- Instalments found paid by op 7, for whatever reads them next.
CREATE TABLE wTmp_Scadenze (
    ID int NOT NULL,
    Importo money NULL
);

-- 003_BWMonitor: the tables its statements use, typed as the code reads them.
-- Zones shown on the board and their capacity.
CREATE TABLE Tabella_Zone_Terminali (ID_Zona int NOT NULL PRIMARY KEY, Descrizi_Zona nvarchar(50) NOT NULL, MaxPresenze int NOT NULL);
-- Exit terminals of each zone.
CREATE TABLE Gestione_Zone_Terminali (ID_Zona int NOT NULL, ID_Terminale int NOT NULL);
-- Entry terminal paired with each exit terminal.
CREATE TABLE Dettaglio_Terminali_Uscita (ID_Terminale int NOT NULL, ID_Terminale_Entrata int NOT NULL);
CREATE TABLE Dettaglio_Terminali (ID int NOT NULL PRIMARY KEY, Indirizzo int NOT NULL);
-- Entries (Data_Entrata holds the day at midnight) and exits.
CREATE TABLE Gestione_Entrate (ID_Entrata int NOT NULL PRIMARY KEY, Codice_Cliente nvarchar(20) NOT NULL, Data_Entrata datetime NOT NULL, IndTerminale int NOT NULL);
CREATE TABLE Gestione_Uscite (ID_Entrata int NOT NULL, Ora_Uscita datetime NULL);
-- End of each entry's time slot, as a time of day on 1900-01-01.
CREATE TABLE Controllo_Fascia_Oraria (ID_Entrata int NOT NULL, AOre datetime NULL);
-- Push service address (host:port) and centre name; the first row is read.
CREATE TABLE Impostazioni_Funzionamento (IP_Push nvarchar(100) NULL, Centro_Push nvarchar(100) NULL);
-- Work table of the push run: rows go in through wTmp_NotifichePush_SQL and are read from wTmp_NotifichePush.
CREATE TABLE wTmp_NotifichePush (Codice_Cliente nvarchar(20) NULL, Messaggio nvarchar(255) NULL);
CREATE SYNONYM wTmp_NotifichePush_SQL FOR wTmp_NotifichePush;

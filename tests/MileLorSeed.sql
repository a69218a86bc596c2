-- Rows MileLorTests puts into a fresh 001_MileLor database: one issuer, a person and an entity as customers,
-- invoice A1 10_1 (person, stamp, payment details), invoice A1 11_1 (entity, contract with CIG, grouped lines,
-- split payment) and credit note NC 12_1 reversing a line of 11_1. The tests set Path_FE themselves.
INSERT INTO Impostazioni_Funzionamento (User_FE, Pwd_FE, Licenza_FE) VALUES ('fe-user', 'fe-pwd', 'LIC-001');
INSERT INTO Tabella_ScadenzeFisse (Tipo_Scadenza, Scadenza) VALUES (1, 'Quota associativa annuale');
INSERT INTO Tabella_IVA (Cd_IVA, Natura_FE) VALUES (22, NULL);
INSERT INTO Tabella_IVA (Cd_IVA, Natura_FE) VALUES (90, 'N4');
INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione) VALUES ('ABB1', 'Abbonamento annuale');
INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Nome, Indirizzo, CAP, Comune, Provincia, Partita_IVA, Codice_Fisc, Regime_Fiscale, IBAN) VALUES (1, 'Palestra Sole SRL', 'Via Roma 1', '20100', 'Milano', 'MI', '01234567890', '01234567890', 'RF01', 'IT60X0542811101000000123456');
INSERT INTO Anagrafica_Citta (Codice_Citta, Descrizione) VALUES (1, 'Milano');
INSERT INTO Anagrafica_Citta (Codice_Citta, Descrizione) VALUES (2, 'Lodi');
INSERT INTO Tabella_Nazionalita (Nazionalita, Codice) VALUES (1, 'IT');
INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Indirizzo, Cap, Provincia, Codice_Citta, Nazionalita, Codice_Fisc) VALUES ('C1', 'Rossi', 'Mario', 'Via Verdi 2', '20121', 'MI', 1, 1, 'RSSMRA80A01F205X');
INSERT INTO Anagrafica_Enti_Fattura (Codice_Ente, Rag_Soc, Indirizzo, Cap, Provincia, Codice_Citta, Nazionalita, Codice_Fisc, Partita_IVA, Tipo_Ente, EMailPEC_FE, Codice_Destinatario_FE) VALUES ('E1', 'Comune di Lodi', 'Piazza Broletto 1', '26900', 'LO', 2, 1, '84507570152', '84507570152', 'PA', 'protocollo@pec.lodi.it', 'UFABCD');
INSERT INTO Contatori_Fatture_Testate (ID, CodiceContatore) VALUES (3, 'A1');
INSERT INTO Contatori_Fatture_Testate (ID, CodiceContatore) VALUES (4, 'NC');
INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Codice_FE) VALUES (1, 'Bonifico', 'MP05');
INSERT INTO Gestione_Pagamenti (ID, Tipo_Scadenza, Scadenza_Pagamento, Costo_Pagamento, Cd_Transazione) VALUES (1, 1, '2024-03-31', 122, 501);
INSERT INTO PN_Movimenti (ID, CodiceN, ID_Scadenza, ID_TipoMC) VALUES (700, 0, 0, 0);
INSERT INTO Testate_FA (Codice, CodiceContatore, Sottotipo_FA, Data_Reg) VALUES ('10_1', 'A1', 1, '2024-03-05');
INSERT INTO Testate_FA (Codice, CodiceContatore, Sottotipo_FA, Data_Reg, Num_Doc_FE, Data_Doc_FE, Codice_CUP_FE, Codice_CIG_FE) VALUES ('11_1', 'A1', 1, '2024-03-06', 'CT-7', '2024-01-10', 'J11B22000000001', 'Z1234567AB');
INSERT INTO Testate_FA (Codice, CodiceContatore, Sottotipo_FA, Data_Reg) VALUES ('12_1', 'NC', 2, '2024-03-20');
INSERT INTO Righe_FA (ID, Codice, CodiceContatore, ID_Movimento, Tipologia, Codice_Prodotto, Cd_IVA, Cd_IVA_S, Aliquota_IVA, Aliquota_IVA_S, Prezzo_Unitario, Sconto, Qta, Qta_FE, Imponibile, IVA, IVA_S, ID_Prov, DesManuale, ID_Pacchetto, Cd_Transazione, ID_Pagamento) VALUES (11, '10_1', 'A1', 0, 4, 'ABB1', 90, 0, 0, 0, 100, 0, 1, 0, 100, 0, 0, 0, NULL, 0, 501, 0);
INSERT INTO Righe_FA (ID, Codice, CodiceContatore, ID_Movimento, Tipologia, Codice_Prodotto, Cd_IVA, Cd_IVA_S, Aliquota_IVA, Aliquota_IVA_S, Prezzo_Unitario, Sconto, Qta, Qta_FE, Imponibile, IVA, IVA_S, ID_Prov, DesManuale, ID_Pacchetto, Cd_Transazione, ID_Pagamento) VALUES (12, '10_1', 'A1', 0, 10, NULL, 90, 0, 0, 0, 20, 0, 1, 0, 20, 0, 0, 0, NULL, 0, 0, 0);
INSERT INTO Righe_FA (ID, Codice, CodiceContatore, ID_Movimento, Tipologia, Codice_Prodotto, Cd_IVA, Cd_IVA_S, Aliquota_IVA, Aliquota_IVA_S, Prezzo_Unitario, Sconto, Qta, Qta_FE, Imponibile, IVA, IVA_S, ID_Prov, DesManuale, ID_Pacchetto, Cd_Transazione, ID_Pagamento) VALUES (21, '11_1', 'A1', 700, 2, 'NUOTO', 22, 0, 22, 0, 50, 0, 1, 0, 50, 11, 0, 0, 'Corso nuoto', 5, 0, 0);
INSERT INTO Righe_FA (ID, Codice, CodiceContatore, ID_Movimento, Tipologia, Codice_Prodotto, Cd_IVA, Cd_IVA_S, Aliquota_IVA, Aliquota_IVA_S, Prezzo_Unitario, Sconto, Qta, Qta_FE, Imponibile, IVA, IVA_S, ID_Prov, DesManuale, ID_Pacchetto, Cd_Transazione, ID_Pagamento) VALUES (22, '11_1', 'A1', NULL, 2, 'NUOTO', 22, 22, 22, 22, 30, 0, 1, 0, 30, 0, 6.6, 0, 'Corso nuoto', 5, 0, 0);
INSERT INTO Righe_FA (ID, Codice, CodiceContatore, ID_Movimento, Tipologia, Codice_Prodotto, Cd_IVA, Cd_IVA_S, Aliquota_IVA, Aliquota_IVA_S, Prezzo_Unitario, Sconto, Qta, Qta_FE, Imponibile, IVA, IVA_S, Codice_Prov, CodiceContatore_Prov, ID_Prov, DesManuale, ID_Pacchetto, Cd_Transazione, ID_Pagamento) VALUES (31, '12_1', 'NC', NULL, 2, 'NUOTO', 22, 0, 22, 0, 50, 0, 1, 0, 50, 11, 0, '11_1', 'A1', 21, NULL, 0, 0, 0);
INSERT INTO wTmp_MovimentiPN (Selezionato, Codice, Codice_Struttura, Codice_Cliente, Cd_Intestazione, Cd_Transazione, Data_Mov, DareAvere, Automatico, Causale, Importo, Importo_Provv, Fatturato, ImportoProvv_Sconto, Nome, Cd_Iva_S) VALUES (1, '10_1', 'A1', 'C1', 1, 42, '2024-03-05', 1, 0, 'Abbonamento marzo', 120, 0, 2, 0, 'Imposta di bollo', 'TP02');
INSERT INTO wTmp_MovimentiPN (Selezionato, Codice, Codice_Struttura, Codice_Cliente, Cd_Intestazione, Cd_Transazione, Data_Mov, DareAvere, Automatico, Importo, Importo_Provv, Fatturato, ImportoProvv_Sconto, Codice_Abbonamento, Ora_Mov, Codice_Consulente, Codice_Operatore) VALUES (1, '11_1', 'A1', 'E1', 1, 43, '2024-03-06', 1, 1, 97.6, 0, 0, 0, 'CT-7', '2024-01-10', 'J11B22000000001', 'Z1234567AB');
INSERT INTO wTmp_MovimentiPN (Selezionato, Codice, Codice_Struttura, Codice_Cliente, Cd_Intestazione, Cd_Transazione, Data_Mov, DareAvere, Automatico, Importo, Importo_Provv, Fatturato, ImportoProvv_Sconto) VALUES (1, '12_1', 'NC', 'E1', 1, 44, '2024-03-20', 2, 1, 61, 0, 0, 0);

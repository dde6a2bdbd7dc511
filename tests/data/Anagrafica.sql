-- Anagrafica.mdb: company 1, two companies with staff (one person in both), one company without,
-- and two persons in no company.
CREATE TABLE tabDitte (IDDitta INTEGER PRIMARY KEY, nome TEXT, via TEXT, numero TEXT, cap TEXT, comune TEXT, provincia TEXT, telefono TEXT, fax TEXT, email TEXT, sitoWeb TEXT, partitaIVA TEXT, "localitàCCIAA" TEXT, numeroCCIAA TEXT, "localitàAlboArtigiani" TEXT, numeroAlboArtigiani TEXT, codiceFiscale TEXT, note TEXT, settore INTEGER, flagInstallatore BIT, flagStudio BIT, flagDitta BIT, flagAltro BIT);
CREATE TABLE tabPersonaleDitte (IDDitta INTEGER, IDPersona INTEGER, IDQualifica INTEGER);
CREATE TABLE tabAnagrafica (IDPersona INTEGER PRIMARY KEY, cognome TEXT, nome TEXT, titolo INTEGER, albo INTEGER, "città" TEXT, nIscrizione TEXT, via TEXT, numero TEXT, cap TEXT, comune TEXT, provincia TEXT, telefono TEXT, cellulare TEXT, fax TEXT, email TEXT, codiceFiscale TEXT, nIscrizioneMinInt TEXT);
CREATE TABLE tabQualifica (IDQualifica INTEGER PRIMARY KEY, qualifica TEXT);
CREATE TABLE tabSettore (IDSettore INTEGER PRIMARY KEY, descrizione TEXT);
CREATE TABLE tabTitolo (IDTitolo INTEGER PRIMARY KEY, titolo TEXT);
CREATE TABLE tabAlbo (IDAlbo INTEGER PRIMARY KEY, albo TEXT);
INSERT INTO tabQualifica VALUES (1, 'Titolare'), (2, 'Tecnico');
INSERT INTO tabSettore VALUES (1, 'Impianti');
INSERT INTO tabTitolo VALUES (1, 'Ing.'), (2, 'Geom.');
INSERT INTO tabAlbo VALUES (1, 'Ingegneri');
INSERT INTO tabDitte VALUES (1, 'Ditta uno', 'Via 1', '1', '00001', 'Comune 1', 'P1', 'T1', 'F1', 'd1@x.it', 'w1', 'IVA1', 'L1', 'N1', 'LA1', 'NA1', 'CF1', 'Nota 1', 1, 1, 0, 0, 0);
INSERT INTO tabDitte VALUES (5, 'Impianti Rossi', 'Via Roma', '5', '00005', 'Milano', 'MI', '02-5', '02-6', 'rossi@x.it', 'rossi.it', 'IVA5', 'Milano', 'C5', 'Milano', 'A5', 'CF5', 'Nota 5', 1, 1, 1, 1, 0);
INSERT INTO tabDitte VALUES (7, 'Studio Bianchi', 'Via Po', '7', '00007', 'Torino', 'TO', '011-7', '011-8', 'bianchi@x.it', 'bianchi.it', 'IVA7', 'Torino', 'C7', 'Torino', 'A7', 'CF7', 'Nota 7', 1, 0, 1, 0, 1);
INSERT INTO tabDitte VALUES (9, 'Ditta Senza', 'Via Nove', '9', '00009', 'Pavia', 'PV', '0382', '0383', 'senza@x.it', 'senza.it', 'IVA9', 'Pavia', 'C9', 'Pavia', 'A9', 'CF9', 'Nota 9', 1, 0, 0, 0, 0);
INSERT INTO tabAnagrafica VALUES (1, 'Rossi', 'Mario', 1, 1, 'Milano', 'I1', 'Via A', '1', '10001', 'Milano', 'MI', 'T-1', 'C-1', 'F-1', 'mario@x.it', 'RSSMRA', 'M1');
INSERT INTO tabAnagrafica VALUES (2, 'Verdi', 'Luigi', 2, NULL, 'Monza', 'I2', 'Via B', '2', '10002', 'Monza', 'MB', 'T-2', 'C-2', 'F-2', 'luigi@x.it', 'VRDLGU', 'M2');
INSERT INTO tabAnagrafica VALUES (3, 'Neri', 'Anna', NULL, NULL, 'Lodi', 'I3', 'Via C', '3', '10003', 'Lodi', 'LO', 'T-3', 'C-3', 'F-3', 'anna@x.it', 'NRENNA', 'M3');
INSERT INTO tabAnagrafica VALUES (4, 'Gialli', 'Paolo', 1, 1, 'Como', 'I4', 'Via D', '4', '10004', 'Como', 'CO', 'T-4', 'C-4', 'F-4', 'paolo@x.it', 'GLLPLA', 'M4');
INSERT INTO tabAnagrafica VALUES (5, 'Blu', 'Sara', 2, NULL, 'Lecco', 'I5', 'Via E', '5', '10005', 'Lecco', 'LC', 'T-5', 'C-5', 'F-5', 'sara@x.it', 'BLUSRA', 'M5');
INSERT INTO tabPersonaleDitte VALUES (5, 1, 1), (5, 2, 2), (7, 3, 1), (7, 1, 2);

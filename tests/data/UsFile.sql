-- UsFile.data (EC700 version 5) and UsFile.sdf (version 6): the same two tables.
CREATE TABLE Professionisti (ID INTEGER PRIMARY KEY, Titolo TEXT, Cognome TEXT, Nome TEXT, IndirizzoVia TEXT, IndirizzoNum TEXT, IndirizzoComune TEXT, IndirizzoCAP TEXT, IndirizzoProvincia TEXT, Telefono TEXT, Email TEXT, OrdineAlbo TEXT, ProvinciaAlbo TEXT, NumeroAlbo TEXT);
CREATE TABLE RelTecnica (ID INTEGER PRIMARY KEY, Tipo INTEGER, Valore TEXT);

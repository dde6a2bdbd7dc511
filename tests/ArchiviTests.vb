''' <summary>
''' ACE2SQLCE: the Access user archive (USLibrary.data, ECDitte.dat and the 26 catalogues) into
''' ECLibrary.sdf.
''' </summary>
Public Class ArchiviTests

    ' Catalogue, work code, and its other tables as source=link.
    Private Shared ReadOnly Cataloghi() As String = {"Bruciatori 2", "Generatori 3", "Isolanti 5 SPESSORI=SPESSORI502", "Materiali 22",
        "Pannelli 21 ROTOLI=ROTOLI2103 TUBAZIONI=TUBAZIONI2102", "PannFotoVol 24", "PannSol 25",
        "Pompe 6 COEFFICIENTI=COEFFICIENTI604 CURVE=CURVE602 PUNTI=PUNTI603", "Refrigeratori 8",
        "Strutture 23 FREQUENZE=FREQUENZE2303 DETTAGLI=DETTAGLI2302", "Tubazioni 17 LINK_IMPIEGHI=LINK_IMPIEGHI",
        "Vari 16 DETTAGLI=DETTAGLI1602", "Idranti 27", "Sprinkler 26", "Valvole 15 GIRI=GIRI1502", "Radiatori 7", "Ventilconv 14",
        "Collettori 1", "CompL46 19", "ValvIntercett 12", "ValvSicurezza 13", "Scambiatori 9", "Uta 10", "VasiChiusi 11",
        "CompCentr 4", "Riduttori 20 LINK_FLUIDI=FLUIDI2002"}

    ' The fields of the catalogues at 2.7 that the upgrades and the links touch.
    Private Const PAGINE As String = "Pagina INTEGER PRIMARY KEY, Serie TEXT(255), Tipo TEXT(50), Modello TEXT(255), Materiale TEXT(255), " &
        "Descrizione TEXT(255), Descr TEXT(255), TipoDis TEXT(50), Categoria TEXT(50), Tipologia TEXT(50), Denominazione TEXT(255), " &
        "strTipoCombustibile TEXT(100), TipoCombRif INTEGER"
    Private Const DATI As String = "Codice INTEGER PRIMARY KEY, Pagina INTEGER, Tipo TEXT(50), Modello TEXT(255), Materiale TEXT(255), " &
        "Spessori TEXT(50), Note MEMO, DNAttacchiAcqua TEXT(20), Diametro TEXT(20), Portata_eq TEXT(20), Filettatura TEXT(20), " &
        "Marca TEXT(50), NumAttacchi TEXT(10), DiamNom TEXT(20)"
    Private Const ALTRE As String = "Codice INTEGER PRIMARY KEY, Pagina INTEGER, Descrizione TEXT(255), Fluido INTEGER"

    ' ECLibrary.sdf at 2.10: the same fields with those the Access upgrades add.
    Private Const SDF_PAGINE As String = PAGINE & ", Scheda nvarchar(255), Impiego integer, Caratterizzazione integer, Sottocategoria integer"
    Private Const SDF_DATI As String = DATI & ", Serie nvarchar(255), Scheda nvarchar(255), Costo nvarchar(255), PortK float, DpK float, " &
        "Descrizione nvarchar(255), KvMan float, KvIdr float, KLancia float, DNLancia nvarchar(50), FattK float, CV float, DT nvarchar(255), " &
        "DpKv float, PortKv float, EspK float, DpKvCaldo float, PortKvCaldo float, DpKvFreddo float, PortKvFreddo float, DpKvPost float, " &
        "PortKvPost float, Impiego integer, ConStratigrafia integer, RwIndiceUnico integer, LwIndiceUnico integer, Posizione integer"
    Private Const SDF_ALTRE As String = ALTRE & ", PortK float, DpK float, NormaRif nvarchar(255), HBugna smallint, CodMaterialeNEW nvarchar(10), Quantita float"

    ''' <summary>
    ''' A folder with USLibrary.data at 2.7 (no links yet), ECDitte.dat, the catalogues with a few
    ''' rows, and ECLibrary.sdf at the given version with a stale row.
    ''' </summary>
    Private Shared Function Archivio(ByVal strSdfVersion As String) As String
        Dim strDir = NewFolder()
        Dim lstSdf As New List(Of String) From {"CREATE TABLE DITTE0 (Codice integer PRIMARY KEY, Ditta nvarchar(100))",
            "CREATE TABLE Versione (Versione nvarchar(10))", "INSERT INTO Versione VALUES ('" & strSdfVersion & "')",
            "INSERT INTO DITTE0 VALUES (7, 'Vecchia')"}
        For Each strTable In {"PAGINE2800", "DATI2801", "IMMAGINI2203", "PREFERITI2204"}
            lstSdf.Add("CREATE TABLE " & strTable & " (" & If(strTable.StartsWith("PAGINE"), SDF_PAGINE, If(strTable.StartsWith("DATI"), SDF_DATI, SDF_ALTRE)) & ")")
        Next
        Exec(Path.Combine(strDir, "USLibrary.data"), "CREATE TABLE IMMAGINI2203 (" & ALTRE & "); CREATE TABLE PREFERITI2204 (" & ALTRE & "); " &
             "INSERT INTO IMMAGINI2203 VALUES (1, 1, 'foto', 0)")
        Exec(Path.Combine(strDir, "ECDitte.dat"), "CREATE TABLE DITTE (Codice INTEGER PRIMARY KEY, Ditta TEXT(100)); CREATE TABLE _DBInfo (Versione TEXT(10)); " &
             "INSERT INTO _DBInfo VALUES ('2.7'); INSERT INTO DITTE VALUES (1, 'Rossi'), (2, 'Bianchi')")
        For Each strCatalogo In Cataloghi
            Dim astrParts = strCatalogo.Split(" "c)
            Dim strSql = "CREATE TABLE _DBInfo (Versione TEXT(10)); INSERT INTO _DBInfo VALUES ('2.7'); " &
                "CREATE TABLE PAGINE (" & PAGINE & "); INSERT INTO PAGINE (Pagina, Serie, Materiale, Descrizione) VALUES (1, 'S-" & astrParts(0) & "', 'M', 'P-" & astrParts(0) & "'); " &
                "CREATE TABLE DATI (" & DATI & "); INSERT INTO DATI (Codice, Pagina, Note) VALUES (1, 1, 'Nota'); "
            lstSdf.Add("CREATE TABLE PAGINE" & astrParts(1) & "00 (" & SDF_PAGINE & ")")
            lstSdf.Add("CREATE TABLE DATI" & astrParts(1) & "01 (" & SDF_DATI & ")")
            For Each strOther In astrParts.Skip(2)
                strSql &= "CREATE TABLE " & strOther.Split("="c)(0) & " (" & ALTRE & "); INSERT INTO " & strOther.Split("="c)(0) & " VALUES (1, 1, 'x', 1); "
                lstSdf.Add("CREATE TABLE " & strOther.Split("="c)(1) & " (" & SDF_ALTRE & ")")
            Next
            Exec(Path.Combine(strDir, "EC" & astrParts(0) & ".dat"), strSql)
        Next
        ' Heat pumps with Impiego empty, 0 and 4; fuel texts; the fluids of a reducer page; a long note.
        Exec(Path.Combine(strDir, "ECPompe.dat"), "ALTER TABLE PAGINE ADD COLUMN Impiego INTEGER; INSERT INTO PAGINE (Pagina, Impiego) VALUES (2, 0), (3, 4)")
        Exec(Path.Combine(strDir, "ECBruciatori.dat"), "UPDATE PAGINE SET strTipoCombustibile = 'Metano'; " &
             "INSERT INTO PAGINE (Pagina, strTipoCombustibile) VALUES (2, 'gasolio'), (3, 'Legna e pellet'), (4, 'sconosciuto')")
        Exec(Path.Combine(strDir, "ECGeneratori.dat"), "UPDATE PAGINE SET TipoCombRif = 4; INSERT INTO PAGINE (Pagina, TipoCombRif, strTipoCombustibile) VALUES (2, 6, 'pellet')")
        Exec(Path.Combine(strDir, "ECRiduttori.dat"), "INSERT INTO LINK_FLUIDI VALUES (2, 1, 'y', 2)")
        Exec(Path.Combine(strDir, "ECVari.dat"), "INSERT INTO DATI (Codice, Pagina, Note) VALUES (2, 1, '" & New String("n"c, 4500) & "')")
        Exec(Path.Combine(strDir, "ECLibrary.sdf"), String.Join("; ", lstSdf))
        Return strDir
    End Function

    Private Shared Function Righe(ByVal strFile As String, ByVal strSql As String) As String()
        Return Query(strFile, strSql).Select(Function(r) String.Join(" ", r)).ToArray()
    End Function

    <Fact>
    Public Sub ConvertsTheAccessArchiveIntoTheSdfOnceAndReplacesOnARerun()
        Dim strDir = Archivio("2.10")
        Dim strSdf = Path.Combine(strDir, "ECLibrary.sdf")
        Assert.Equal(0, RunMiroTro(strDir, 120, "ACE2SQLCE", strDir))
        Assert.Equal({"2.15"}, Righe(strSdf, "SELECT Versione FROM Versione"))
        Dim astrBak = Directory.GetFiles(strDir, "ECLibrary.sdf.*.bak")
        Assert.Equal({"2.10"}, Righe(Assert.Single(astrBak), "SELECT Versione FROM Versione"))
        ' The catalogues and ECDitte.dat went up to 2.14 and USLibrary.data links them all.
        Assert.Equal({"2.14"}, Righe(Path.Combine(strDir, "ECDitte.dat"), "SELECT Versione FROM _DBInfo"))
        Assert.Equal({"0 S-Idranti"}, Righe(Path.Combine(strDir, "ECIdranti.dat"), "SELECT FattK, Serie FROM DATI"))
        Assert.Equal(66, Query(Path.Combine(strDir, "USLibrary.data"), "SELECT * FROM MSysObjects").Count)
        ' Every table was copied: the Access companies and the placeholder -1.
        Assert.Equal({"-1", "1", "2"}, Righe(strSdf, "SELECT Codice FROM DITTE0 ORDER BY Codice"))
        Assert.Equal({"1 15", "2 15", "3 4"}, Righe(strSdf, "SELECT Pagina, Impiego FROM PAGINE600 ORDER BY Pagina"))
        Assert.Equal({"1 1 1", "2 8 8", "3 160 128", "4 536870912 536870912"}, Righe(strSdf, "SELECT Pagina, Combustibile, CombustMain FROM PAGINE200 ORDER BY Pagina"))
        Assert.Equal({"1 1 1", "2 128 536870912"}, Righe(strSdf, "SELECT Pagina, Combustibile, CombustMain FROM PAGINE300 ORDER BY Pagina"))
        Assert.Equal({"1 3"}, Righe(strSdf, "SELECT Pagina, Impiego FROM PAGINE2000"))
        Assert.Equal({"4", "3000"}, Righe(strSdf, "SELECT length(Note) FROM DATI1601 ORDER BY Codice"))
        Assert.Equal({"foto"}, Righe(strSdf, "SELECT Descrizione FROM IMMAGINI2203"))
        ' The defaults and foreign keys of 2.11 and 2.12 (a copied row takes the defaults of the
        ' fields Access lacks), and the fields up to 2.14.
        Assert.Equal({"P-Strutture 1 1"}, Righe(strSdf, "SELECT Descrizione, Caratterizzazione, Sottocategoria FROM PAGINE2300"))
        Assert.Equal({"Posizione 2", "Tipo 1"}, Righe(strSdf, "SELECT name, dflt_value FROM pragma_table_info('DATI2601') WHERE dflt_value IS NOT NULL ORDER BY name"))
        Assert.Equal({"CONDRIF3102 DATI3101", "DATI2901 PAGINE2900", "DATI3001 PAGINE3000", "DATI3101 PAGINE3100", "PAGINE3000 DITTE0", "PAGINE3100 DITTE0"},
                     Righe(strSdf, "SELECT m.name, f.""table"" FROM sqlite_master m, pragma_foreign_key_list(m.name) f ORDER BY m.name"))
        Assert.Equal({"TelefonoCell"}, Righe(strSdf, "SELECT name FROM pragma_table_info('DATI2901') WHERE name = 'TelefonoCell'"))
        ' At 2.14 with rows, each table is replaced, not doubled.
        Exec(strSdf, "UPDATE Versione SET Versione = '2.14'")
        Assert.Equal(0, RunMiroTro(strDir, 120, "ACE2SQLCE", strDir))
        Assert.Equal({"-1", "1", "2"}, Righe(strSdf, "SELECT Codice FROM DITTE0 ORDER BY Codice"))
        Assert.Equal(3, Query(strSdf, "SELECT * FROM PAGINE600").Count)
        Assert.Equal({"2.15"}, Righe(strSdf, "SELECT Versione FROM Versione"))
        ' At 2.15 it is left as it was.
        Dim abytSdf = File.ReadAllBytes(strSdf)
        Assert.Equal(0, RunMiroTro(strDir, 120, "ACE2SQLCE", strDir))
        Assert.Equal(abytSdf, File.ReadAllBytes(strSdf))
    End Sub

    <Fact>
    Public Sub AFailedStepStopsTheConversionWhereItIs()
        ' A SQL CE step that fails (a field its default needs is missing) leaves 2.10 and the
        ' Access archive untouched.
        Dim strDir = Archivio("2.10")
        Exec(Path.Combine(strDir, "ECLibrary.sdf"), "ALTER TABLE DATI2601 DROP COLUMN Posizione")
        Assert.Equal(0, RunMiroTro(strDir, 120, "ACE2SQLCE", strDir))
        Assert.Equal({"2.10"}, Righe(Path.Combine(strDir, "ECLibrary.sdf"), "SELECT Versione FROM Versione"))
        Assert.Equal({"2.7"}, Righe(Path.Combine(strDir, "ECDitte.dat"), "SELECT Versione FROM _DBInfo"))
        ' A link that cannot reach its catalogue stops it before the Access upgrades; an Access step
        ' that fails (a field it changes is missing) stops it before the copy, at the version reached.
        For Each strCase In {"Uta", "Vari"}
            strDir = Archivio("2.14")
            If strCase = "Uta" Then File.Delete(Path.Combine(strDir, "ECUta.dat")) Else Exec(Path.Combine(strDir, "ECVari.dat"), "ALTER TABLE DATI DROP COLUMN Tipo")
            Assert.Equal(0, RunMiroTro(strDir, 120, "ACE2SQLCE", strDir))
            Assert.Equal({If(strCase = "Uta", "2.7", "2.9")}, Righe(Path.Combine(strDir, "ECDitte.dat"), "SELECT Versione FROM _DBInfo"))
            Assert.Equal({"2.14"}, Righe(Path.Combine(strDir, "ECLibrary.sdf"), "SELECT Versione FROM Versione"))
            Assert.Equal({"-1", "7"}, Righe(Path.Combine(strDir, "ECLibrary.sdf"), "SELECT Codice FROM DITTE0 ORDER BY Codice"))
        Next
        ' A step that an earlier run left half done adds only the fields still missing.
        strDir = Archivio("2.13")
        Exec(Path.Combine(strDir, "USLibrary.data"), "CREATE TABLE PAGINE2900 (Pagina INTEGER PRIMARY KEY, LuogoIscrAlboArtigiani TEXT(200))")
        Exec(Path.Combine(strDir, "ECLibrary.sdf"), "CREATE TABLE PAGINE2900 (Pagina integer PRIMARY KEY, LuogoIscrAlboArtigiani nvarchar(200)); CREATE TABLE DATI2901 (Codice integer PRIMARY KEY)")
        Assert.Equal(0, RunMiroTro(strDir, 120, "ACE2SQLCE", strDir))
        Assert.Equal({"2.14"}, Righe(Path.Combine(strDir, "ECDitte.dat"), "SELECT Versione FROM _DBInfo"))
        Assert.Equal({"Pagina", "LuogoIscrAlboArtigiani", "TipoDittaAltro", "NumIscrAlboArtigiani"}, Righe(Path.Combine(strDir, "USLibrary.data"), "SELECT name FROM pragma_table_info('PAGINE2900')"))
        Assert.Equal({"Pagina", "LuogoIscrAlboArtigiani", "NumIscrAlboArtigiani"}, Righe(Path.Combine(strDir, "ECLibrary.sdf"), "SELECT name FROM pragma_table_info('PAGINE2900')"))
        ' Without ECLibrary.sdf there is nothing to do, and no file is made.
        File.Delete(Path.Combine(strDir, "ECLibrary.sdf"))
        Assert.Equal(0, RunMiroTro(strDir, 120, "ACE2SQLCE", strDir))
        Assert.False(File.Exists(Path.Combine(strDir, "ECLibrary.sdf")))
    End Sub

End Class

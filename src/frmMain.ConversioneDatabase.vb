' Upgrades a user database schema one version at a time and moves existing data into the new
' layout. Each upgrade function sends a fixed sequence of SQL statements through eseguiComandoSQL.
' Any non-empty error text is turned into an exception, which stops the sequence and makes the
' function return False. The version row is written last, so it changes only when every earlier
' statement and helper call has completed. The helpers do the non-trivial data work: one
' guarantees a placeholder company row exists, one translates free-text fuel descriptions into bit
' flags once the new columns exist, and one adds a missing field to an Access DAO table
' definition.
Imports Microsoft.Office.Interop

Imports System.Data.Common

Imports EC_DLL = EcDLL

Imports System.Data.SqlServerCe
Imports System.Data.SqlClient

Imports VB = Microsoft.VisualBasic

Imports Valvano.EcDataObj

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Funzioni e Sub di conversione database"

    ''' <summary>
    ''' Upgrades from 2.11 to 2.12. It first runs the pump-usage update, then builds a three-level
    ''' hierarchy: model pages PAGINE3100 under DITTE0, model rows DATI3101 under the pages, and
    ''' reference conditions CONDRIF3102 under the model rows. It then adds fuel columns to
    ''' PAGINE200 and PAGINE300 and fills them. It returns True only if nothing threw, including
    ''' inside the called subs.
    ''' </summary>
    Private Function AggiornaDBUtenteSqlCe2_11to2_12(ByVal vobjCnn As DbConnection) As Boolean

        ' Holds the error text returned by eseguiComandoSQL; the code treats any non-empty value
        ' as a failed statement.
        Dim strErr As String = ""

        ' Every failure below, whether a thrown exception or an error string converted into one,
        ' lands in the single Catch, so later statements never run after a failure.
        Try

            Dim strSQL As String = ""

            'impieghi pompe
            UpdateImpieghiPompe2_11to2_12(vobjCnn)

            'crea tabella modelli pompe di calore(PAGINE) PAGINE3100
            strSQL = "CREATE TABLE [PAGINE3100] ([Pagina] integer, " _
                        & "[IDMarca] integer NULL, " _
                        & "[Serie] nvarchar(255) NULL, " _
                        & "[Servizio] integer NULL, " _
                        & "[TipoPompa] integer NULL, " _
                        & "[ModoFunz] integer NULL, " _
                        & "[Combustibile] integer NULL, " _
                        & "[TipoSorgenteFredda] integer NULL, " _
                        & "[TipoSorgenteCalda] integer NULL, " _
                        & "[UltimoAggiornamento] nvarchar(20) NULL, " _
                        & "[PathFileIMG] nvarchar(255) NULL, " _
                        & "[Scheda] nvarchar(255) NULL, " _
                        & "[Impiego] integer NULL, " _
                        & "[NoteCombustibili] nvarchar(50) NULL, " _
                        & "[CombustMain] integer NULL, " _
                        & "PRIMARY KEY([Pagina]))"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            ' Turning the error text into an exception is what skips the remaining statements, the
            ' version update among them.
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' The constraint can only be added after PAGINE3100 exists and needs DITTE0 to exist.
            ' Deleting or renumbering a company in DITTE0 then cascades to its pump model pages.
            strSQL = "ALTER TABLE [PAGINE3100] ADD CONSTRAINT FK_Codice_IDMarca FOREIGN KEY (IDMarca) REFERENCES [DITTE0](Codice) ON UPDATE CASCADE ON DELETE CASCADE"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'modelli Pdc (Dati, condizioni) (tabelle figlie di "PAGINA")
            'crea tabella modelli pompe di calore(PAGINE) DATI3101
            strSQL = "CREATE TABLE [DATI3101] ([Codice] integer, " _
                        & "[Pagina] integer NULL, " _
                        & "[Modello] nvarchar(255) NULL, " _
                        & "[TempCutOffMinFredda] float NULL, " _
                        & "[TempCutOffMaxFredda] float NULL, " _
                        & "[TempCutOffMinCalda] float NULL, " _
                        & "[TempCutOffMaxCalda] float NULL, " _
                        & "[COP] float NULL, " _
                        & "[GUE] float NULL, " _
                        & "[Pu] float NULL, " _
                        & "[EER] float NULL, " _
                        & "[PotFrig] float NULL, " _
                        & "[PotElettrAuxRisc] float NULL, " _
                        & "[PotElettrAuxRaffr] float NULL, " _
                        & "[Fmin] float NULL, " _
                        & "[CdElettr] float NULL, " _
                        & "[CcElettr] float NULL, " _
                        & "[CdNonElettr] float NULL, " _
                        & "[Note] nvarchar(3000), " _
                        & "[Certificazione] nvarchar(255) NULL, " _
                        & "[Prezzo] nvarchar(50) NULL, " _
                        & "[PathFileIMG] nvarchar(255) NULL, " _
                        & "[FuoriProduzione] smallint NULL, " _
                        & "[Ambienti] smallint NULL, " _
                        & "[AltroAmbiente] nvarchar(255) NULL, " _
                        & "[Norme] nvarchar(255) NULL, " _
                        & "[Scheda] nvarchar(255) NULL, " _
                        & "[Costo] nvarchar(255) NULL, " _
                        & "[EditFattCorr] bit NULL, " _
                        & "[FattCorr00] float NULL, " _
                        & "[FattCorr01] float NULL, " _
                        & "[FattCorr02] float NULL, " _
                        & "[FattCorr03] float NULL, " _
                        & "[FattCorr04] float NULL, " _
                        & "[FattCorr05] float NULL, " _
                        & "[FattCorr06] float NULL, " _
                        & "[FattCorr07] float NULL, " _
                        & "[FattCorr08] float NULL, " _
                        & "[FattCorr09] float NULL, " _
                        & "[FattCorr10] float NULL, " _
                        & "[EditAllFattCorr] bit NULL, " _
                        & "[FattCrMin] float NULL, " _
                        & "[EditFattCrMin] bit NULL, " _
                        & "[PrestEER100] float NULL, " _
                        & "[PrestEER75] float NULL, " _
                        & "[PrestEER50] float NULL, " _
                        & "[PrestEER25] float NULL, " _
                        & "[PrestEER20] float NULL, " _
                        & "[PrestEER15] float NULL, " _
                        & "[PrestEER10] float NULL, " _
                        & "[PrestEER5] float NULL, " _
                        & "[PrestEER2] float NULL, " _
                        & "[PrestEER1] float NULL, " _
                        & "[EditPrestEER20] bit NULL, " _
                        & "[EditPrestEER15] bit NULL, " _
                        & "[EditPrestEER10] bit NULL, " _
                        & "[EditPrestEER5] bit NULL, " _
                        & "[EditPrestEER2] bit NULL, " _
                        & "[EditPrestEER1] bit NULL, " _
                        & "[MetodoCalcolo] tinyint NULL, " _
                        & "[TempSorgFredda] float NULL, " _
                        & "[TempSorgCalda] float NULL, " _
                        & "[SCOP_average] float null, " _
                        & "[SCOP_warmer] float null, " _
                        & "[SCOP_colder] float null, " _
                        & "[SEER] float null, " _
                        & "[CodPompa] integer null, " _
                        & "[Kv] float null, " _
                        & "[DpKv] float null, " _
                        & "[PortKv] float null, " _
                        & "[TempGeneratore] float null, " _
                        & "PRIMARY KEY([Codice]))"
            ' DATI3101 has to be created before the next statement, because that statement
            ' attaches its foreign key to this table.
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)


            ' Ties each model row to its page. With ON DELETE CASCADE, removing a PAGINE3100 page
            ' removes its DATI3101 rows, and through the next constraint their CONDRIF3102 rows
            ' too.
            strSQL = "ALTER TABLE [DATI3101] ADD CONSTRAINT FK_Pagina_Pagina FOREIGN KEY (Pagina) REFERENCES [PAGINE3100](Pagina) ON UPDATE CASCADE ON DELETE CASCADE"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'condizioni di riferimento
            strSQL = "CREATE TABLE [CONDRIF3102] ([Codice] integer, " _
                        & "[Pagina] integer NULL, " _
                        & "[Pu] float NULL, " _
                        & "[COP_GUE] float NULL, " _
                        & "[TempSorgFredda] float NULL, " _
                        & "[TempSorgCalda] float NULL, " _
                        & "PRIMARY KEY([Codice]))"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' The column is named Pagina but it references DATI3101.Codice, not PAGINE3100.
            ' Reference conditions therefore belong to a single model row and are deleted with it.
            strSQL = "ALTER TABLE [CONDRIF3102] ADD CONSTRAINT FK_Codice_Pagina FOREIGN KEY (Pagina) REFERENCES [DATI3101](Codice) ON UPDATE CASCADE ON DELETE CASCADE"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'combustibile
            strSQL = "ALTER TABLE [PAGINE200] ADD COLUMN [Combustibile] INTEGER DEFAULT 0"
            ' Both fuel columns must exist on PAGINE200 and PAGINE300 before
            ' UpdateCombustibili2_11to2_12 runs, because its UPDATE statements write to them.
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "ALTER TABLE [PAGINE200] ADD COLUMN [CombustMain] INTEGER DEFAULT 0"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'combustibile
            strSQL = "ALTER TABLE [PAGINE300] ADD COLUMN [Combustibile] INTEGER DEFAULT 0"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "ALTER TABLE [PAGINE300] ADD COLUMN [CombustMain] INTEGER DEFAULT 0"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' Fills Combustibile and CombustMain from the existing text and legacy codes. This sub
            ' has no Try of its own, so its exceptions reach the Catch below and make the upgrade
            ' return False.
            UpdateCombustibili2_11to2_12(vobjCnn)

            ' Runs last on purpose: the stored version reaches 2.12 only after all schema and data
            ' steps have succeeded.
            strErr = eseguiComandoSQL("UPDATE Versione SET Versione = '2.12'", vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

        Catch ex As Exception
            ' The exception message is discarded; callers only learn success or failure from the
            ' Boolean.
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Upgrades from 2.10 to 2.11. For several columns it sets a default and backfills existing
    ''' NULLs. It then makes sure the placeholder company exists and updates the reducer data.
    ''' Finally it creates the registry tables PAGINE2900/DATI2901 and the boiler model tables
    ''' PAGINE3000/DATI3001, each child linked to its parent with cascading foreign keys.
    ''' </summary>
    Private Function AggiornaDBUtenteSqlCe2_10to2_11(ByVal vobjCnn As DbConnection) As Boolean

        Dim strErr As String = ""

        Try

            Dim strSQL As String = ""

            'impostazione dei valori di default (non previsto in SQL CE 3.1)
            strSQL = "ALTER TABLE [DETTAGLI1602] ALTER COLUMN [Quantita] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [DETTAGLI1602] SET [Quantita] = 1 WHERE [Quantita] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)


            strSQL = "ALTER TABLE [PAGINE2300] ALTER COLUMN [Tipo] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [PAGINE2300] SET [Tipo] = 1 WHERE [Tipo] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "ALTER TABLE [PAGINE2300] ALTER COLUMN [Caratterizzazione] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [PAGINE2300] SET [Caratterizzazione] = 1 WHERE [Caratterizzazione] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "ALTER TABLE [PAGINE2300] ALTER COLUMN [Sottocategoria] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [PAGINE2300] SET [Sottocategoria] = 1 WHERE [Sottocategoria] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)


            strSQL = "ALTER TABLE [DATI2301] ALTER COLUMN [Tipo] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [DATI2301] SET [Tipo] = 1 WHERE [Tipo] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "ALTER TABLE [DATI2301] ALTER COLUMN [ConStratigrafia] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [DATI2301] SET [ConStratigrafia] = 1 WHERE [ConStratigrafia] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "ALTER TABLE [DATI2301] ALTER COLUMN [RwIndiceUnico] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [DATI2301] SET [RwIndiceUnico] = 1 WHERE [RwIndiceUnico] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "ALTER TABLE [DATI2301] ALTER COLUMN [LwIndiceUnico] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [DATI2301] SET [LwIndiceUnico] = 1 WHERE [LwIndiceUnico] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)


            strSQL = "ALTER TABLE [PAGINE2400] ALTER COLUMN [Tipo] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [PAGINE2400] SET [Tipo] = 1 WHERE [Tipo] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)


            strSQL = "ALTER TABLE [PAGINE2500] ALTER COLUMN [Tipo] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [PAGINE2500] SET [Tipo] = 1 WHERE [Tipo] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)


            strSQL = "ALTER TABLE [DATI2601] ALTER COLUMN [Tipo] SET DEFAULT 1"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [DATI2601] SET [Tipo] = 1 WHERE [Tipo] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' Posizione is the one column in this group whose default and backfill value is 2
            ' instead of 1.
            strSQL = "ALTER TABLE [DATI2601] ALTER COLUMN [Posizione] SET DEFAULT 2"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            strSQL = "UPDATE [DATI2601] SET [Posizione] = 2 WHERE [Posizione] IS NULL"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'ditta fittizia
            If CheckDittaFittizia(vobjCnn).Length > 0 Then Throw New Exception(strErr)

            'update riduttori (tabelle condotti1604)
            UpdateRiduttori2_10to2_11(vobjCnn)

            'anagrafica (3 tabelle) PAGINE2900
            strSQL = "CREATE TABLE [PAGINE2900] ([Pagina] integer, " _
                        & "[NomeDitta] nvarchar(200) NULL, " _
                        & "[TipoDitta] integer NULL, " _
                        & "[Indirizzo] nvarchar(200) NULL, " _
                        & "[NumCivico] nvarchar(50) NULL, " _
                        & "[CAP] nvarchar(10) NULL, " _
                        & "[Comune] nvarchar(200) NULL, " _
                        & "[Provincia] nvarchar(100) NULL, " _
                        & "[Telefono] nvarchar(50) NULL, " _
                        & "[Fax] nvarchar(50) NULL, " _
                        & "[Email] nvarchar(100) NULL, " _
                        & "[PEC] nvarchar(100) NULL, " _
                        & "[SitoWeb] nvarchar(100) NULL, " _
                        & "[PartIVA] nvarchar(50) NULL, " _
                        & "[LuogoIscrRegImprese] nvarchar(200) NULL, " _
                        & "[NumIscrRegImprese] nvarchar(100) NULL, " _
                        & "[Settore] integer NULL, " _
                        & "[Note] nvarchar(3000) NULL, " _
                        & "[UltimoAggiornamento] nvarchar(20) NULL, " _
                        & "[PathFileIMG] nvarchar(255) NULL, " _
                        & "PRIMARY KEY([Pagina]))"
            ' The registry parent table is created before DATI2901, whose foreign key refers to
            ' PAGINE2900.Pagina.
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'DATI2901 (tab figlie di pagina)
            strSQL = "CREATE TABLE [DATI2901] ([Codice] integer, " _
                        & "[Pagina] integer NULL, " _
                        & "[Cognome] nvarchar(100) NULL, " _
                        & "[Nome] nvarchar(100) NULL, " _
                        & "[Titolo] nvarchar(100) NULL, " _
                        & "[OrdineAlbo] nvarchar(100) NULL, " _
                        & "[ProvinciaAlbo] nvarchar(100) NULL, " _
                        & "[NumeroAlbo] nvarchar(100) NULL, " _
                        & "[Indirizzo] nvarchar(200) NULL, " _
                        & "[NumCivico] nvarchar(50) NULL, " _
                        & "[CAP] nvarchar(10) NULL, " _
                        & "[Comune] nvarchar(200) NULL, " _
                        & "[Provincia] nvarchar(100) NULL, " _
                        & "[Telefono] nvarchar(50) NULL, " _
                        & "[Fax] nvarchar(50) NULL, " _
                        & "[Email] nvarchar(100) NULL, " _
                        & "[PEC] nvarchar(100) NULL, " _
                        & "[Qualifica] nvarchar(100) NULL, " _
                        & "[Settore] integer NULL, " _
                        & "[NumIscrL818] nvarchar(100) NULL, " _
                        & "[Note] nvarchar(3000) NULL, " _
                        & "PRIMARY KEY([Codice]))"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' The constraint name FK_Pagina_Pagina is also used on DATI3001 here and on DATI3101
            ' in the 2.12 upgrade. Each time it is attached to a different table.
            strSQL = "ALTER TABLE [DATI2901] ADD CONSTRAINT FK_Pagina_Pagina FOREIGN KEY (Pagina) REFERENCES [PAGINE2900](Pagina) ON UPDATE CASCADE ON DELETE CASCADE"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'crea tabella modelli caldaie (PAGINE) PAGINE3000
            strSQL = "CREATE TABLE [PAGINE3000] ([Pagina] integer, " _
                        & "[IDMarca] integer NULL, " _
                        & "[Descrizione] nvarchar(255) NULL, " _
                        & "[AnnoProduzione] smallint NULL, " _
                        & "[UltimoAggiornamento] nvarchar(20) NULL, " _
                        & "[PathFileIMG] nvarchar(255) NULL, " _
                        & "[Scheda] nvarchar(255) NULL, " _
                        & "[Impiego] integer NULL, " _
                        & "PRIMARY KEY([Pagina]))"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' Boiler model pages point to a company in DITTE0 and are deleted when that company is
            ' deleted. The placeholder company ensured earlier gives rows a valid IDMarca target.
            strSQL = "ALTER TABLE [PAGINE3000] ADD CONSTRAINT FK_Codice_IDMarca FOREIGN KEY (IDMarca) REFERENCES [DITTE0](Codice) ON UPDATE CASCADE ON DELETE CASCADE"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            'modelli caldaie (Dati, condizioni) (tabelle figlie di "PAGINA")
            'crea tabella modelli caldaie (PAGINE) DATI3001
            strSQL = "CREATE TABLE [DATI3001] ([Codice] integer, " _
                        & "[Pagina] integer NULL, " _
                        & "[Serie] nvarchar(255) NULL, " _
                        & "[Modello] nvarchar(255) NULL, " _
                        & "[ClasseReaz] nvarchar(20) NULL, " _
                        & "[CodOmologazione] nvarchar(50) NULL, " _
                        & "[Note] nvarchar(3000) NULL, " _
                        & "[Certificazione] nvarchar(255) NULL, " _
                        & "[Prezzo] nvarchar(50) NULL, " _
                        & "[PathFileIMG] nvarchar(255) NULL, " _
                        & "[FuoriProduzione] smallint NULL, " _
                        & "[Ambienti] smallint NULL, " _
                        & "[AltroAmbiente] nvarchar(255) NULL, " _
                        & "[Norme] nvarchar(255) NULL, " _
                        & "[Scheda] nvarchar(255) NULL, " _
                        & "[Costo] nvarchar(255) NULL, " _
                        & "[NumCertif] nvarchar(100) NULL, " _
                        & "[ClasseResist] int NULL, " _
                        & "PRIMARY KEY([Codice]))"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' Deleting a PAGINE3000 page cascades to its DATI3001 model rows.
            strSQL = "ALTER TABLE [DATI3001] ADD CONSTRAINT FK_Pagina_Pagina FOREIGN KEY (Pagina) REFERENCES [PAGINE3000](Pagina) ON UPDATE CASCADE ON DELETE CASCADE"
            strErr = eseguiComandoSQL(strSQL, vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

            ' The version is bumped only after every preceding statement has returned an empty
            ' error string.
            strErr = eseguiComandoSQL("UPDATE Versione SET Versione = '2.11'", vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

        Catch ex As Exception
            ' Any failure in the sequence, including from CheckDittaFittizia or
            ' UpdateRiduttori2_10to2_11, ends here as False.
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Makes sure DITTE0 contains the row with Codice = ID_DITTA_DUMMY, inserting it only when the
    ''' count is zero. Calling it repeatedly therefore inserts at most one row. It returns the
    ''' insert's error text, or an empty string when the row already existed or the insert
    ''' succeeded.
    ''' </summary>
    Friend Function CheckDittaFittizia(ByVal vobjCnn As DbConnection) As String
        Dim strRet As String = ""

        ' COUNT returns 0 or more. Only exactly 0 triggers the insert, so an existing row is never
        ' duplicated.
        If checkInt(SqlFieldEx(vobjCnn, String.Format("SELECT COUNT(Codice) FROM DITTE0 WHERE Codice = {0}", _
                                            SqlFormatField(ID_DITTA_DUMMY, VariantType.Integer)))) = 0 Then

            ' The doubled apostrophe escapes the quote inside the SQL string literal, so the
            ' stored description contains a single apostrophe.
            Dim strSQL As String = String.Format("INSERT INTO DITTE0 (Codice, Ditta) VALUES ({0}, 'ditta fittizia, serve per l''integrità referenziale: NON CANCELLARE!!!')", _
                                                 SqlFormatField(ID_DITTA_DUMMY, VariantType.Integer))
            strRet = eseguiComandoSQL(strSQL, vobjCnn)

        End If

        ' Empty means nothing failed; callers compare the length with zero.
        Return strRet
    End Function

    ''' <summary>
    ''' Converts fuel data in two passes, PAGINE200 and then PAGINE300. Each pass writes a bitmask
    ''' of every fuel recognised (Combustibile) and a single main fuel (CombustMain). Text matches
    ''' are case-insensitive substring tests on the lower-cased description. Rows are updated one by
    ''' one while the reader is open. A failed update throws out of the sub without being caught
    ''' here.
    ''' </summary>
    Private Sub UpdateCombustibili2_11to2_12(ByVal vobjCnn As DbConnection)
        Dim strSQL As String
        Dim intCombustibile, intOld, intMain As Integer
        Dim strTipoCombustibile As String

        'caldaie---------------------------------------------------------------------------------------------------------
        Dim dtrLeggi As DbDataReader = Nothing
        Dim strErr As String = ""

        strSQL = "SELECT Pagina, strTipoCombustibile FROM PAGINE200"
        ' This flag is passed to eseguiQuery and then to the matching chiudiDataReader call. The
        ' same variable is reused for the second query.
        Dim blnAlreadyOpen As Boolean = False
        dtrLeggi = eseguiQuery(strSQL, vobjCnn, blnAlreadyOpen)
        ' If no reader comes back, the loop is skipped but chiudiDataReader is still called below.
        If Not dtrLeggi Is Nothing Then
            Do While dtrLeggi.Read()

                ' checkString supplies the value to test; every later test works on its
                ' lower-cased form.
                strTipoCombustibile = checkString(dtrLeggi("strTipoCombustibile"))

                ' Reset for each row so flags from the previous row are never carried over.
                intCombustibile = COMBUSTIBILE_INVALID

                ' Methane matches the exact word "gas" or "gas " / "gas-", not any text containing
                ' "gas". For example, "gas naturale" contains "gas " and sets the methane bit,
                ' while "gasolio" matches none of these and only sets the gasolio bit further
                ' down.
                If strTipoCombustibile.ToLower.Contains("metano") OrElse _
                    strTipoCombustibile.ToLower = "gas" OrElse _
                    strTipoCombustibile.ToLower.Contains("gas ") OrElse _
                    strTipoCombustibile.ToLower.Contains("gas-") Then intCombustibile = intCombustibile Or COMBUSTIBILE_METANO_BIT

                ' "aria propanata" needs its own test because "propanata" does not contain
                ' "propano".
                If strTipoCombustibile.ToLower.Contains("propano") OrElse _
                    strTipoCombustibile.ToLower.Contains("aria propanata") Then intCombustibile = intCombustibile Or COMBUSTIBILE_PROPANO_BIT

                If strTipoCombustibile.ToLower.Contains("butano") Then intCombustibile = intCombustibile Or COMBUSTIBILE_BUTANO_BIT
                If strTipoCombustibile.ToLower.Contains("gasolio") Then intCombustibile = intCombustibile Or COMBUSTIBILE_GASOLIO_BIT
                ' The dotted form "g.p.l" also covers descriptions written as "G.P.L.".
                If strTipoCombustibile.ToLower.Contains("gpl") OrElse strTipoCombustibile.ToLower.Contains("g.p.l") Then intCombustibile = intCombustibile Or COMBUSTIBILE_GPL_BIT
                If strTipoCombustibile.ToLower.Contains("legna") Then intCombustibile = intCombustibile Or COMBUSTIBILE_LEGNAME_BIT
                ' Requiring the full phrase "olio combustibile" keeps a plain "gasolio", which
                ' also contains "olio", out of the fuel-oil bit.
                If strTipoCombustibile.ToLower.Contains("olio combustibile") OrElse strTipoCombustibile.ToLower.Contains("nafta") OrElse strTipoCombustibile.ToLower.Contains("emulsione") Then intCombustibile = intCombustibile Or COMBUSTIBILE_OLIO_BIT
                If strTipoCombustibile.ToLower.Contains("pellet") Then intCombustibile = intCombustibile Or COMBUSTIBILE_PELLET_BIT
                If strTipoCombustibile.ToLower.Contains("carbone") Then intCombustibile = intCombustibile Or COMBUSTIBILE_CARBONE_BIT
                If strTipoCombustibile.ToLower.Contains("biodiesel") Then intCombustibile = intCombustibile Or COMBUSTIBILE_BIODIESEL_BIT

                ' "vari" adds ALTRO next to any other recognised bits, e.g. "combustibili vari"
                ' gives ALTRO alone and "metano e vari" gives METANO plus ALTRO.
                If strTipoCombustibile.ToLower.Contains("vari") Then intCombustibile = intCombustibile Or COMBUSTIBILE_ALTRO_BIT

                ' After this line the mask is never INVALID: unmatched text becomes ALTRO alone.
                ' The chain below then picks the main fuel by fixed priority: methane, gasolio,
                ' GPL, oil, biodiesel, pellet, wood, coal, propane, butane. For example,
                ' "metano/gpl" sets both bits and gets methane as main.
                If intCombustibile = COMBUSTIBILE_INVALID Then intCombustibile = COMBUSTIBILE_ALTRO_BIT

                'combustibile principale
                If (intCombustibile And COMBUSTIBILE_METANO_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_METANO_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_GASOLIO_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_GASOLIO_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_GPL_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_GPL_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_OLIO_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_OLIO_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_BIODIESEL_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_BIODIESEL_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_PELLET_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_PELLET_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_LEGNAME_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_LEGNAME_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_CARBONE_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_CARBONE_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_PROPANO_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_PROPANO_BIT
                ElseIf (intCombustibile And COMBUSTIBILE_BUTANO_BIT) <> 0 Then
                    intMain = COMBUSTIBILE_BUTANO_BIT
                Else
                    ' Reached when none of the listed bits is set, which after the fallback above
                    ' means the mask holds only ALTRO.
                    intMain = COMBUSTIBILE_ALTRO_BIT

                End If

                'salvo
                strSQL = String.Format("UPDATE PAGINE200 SET Combustibile = {0}, CombustMain = {1} WHERE Pagina = {2}", _
                                       SqlFormatField(intCombustibile, VariantType.Integer), _
                                       SqlFormatField(intMain, VariantType.Integer), _
                                       SqlFormatField(dtrLeggi("Pagina"), VariantType.Integer))

                ' Each row is written as soon as it is classified, while the reader is still
                ' positioned on it.
                strErr = eseguiComandoSQL(strSQL, vobjCnn)

                ' The exception leaves the sub immediately and propagates to the calling upgrade
                ' function.
                If strErr.Length > 0 Then Throw New Exception(strErr)

            Loop
        End If

        ' The first reader is closed before dtrLeggi and the flag are reused for the PAGINE300
        ' query.
        chiudiDataReader(dtrLeggi, vobjCnn, blnAlreadyOpen)


        'generatori------------------------------------------------------------------------------------------------------
        strSQL = "SELECT Pagina, TipoCombRif, strTipoCombustibile FROM PAGINE300"
        dtrLeggi = eseguiQuery(strSQL, vobjCnn, blnAlreadyOpen)
        If Not dtrLeggi Is Nothing Then
            Do While dtrLeggi.Read()

                ' TipoCombRif is a legacy numeric code. Codes 0 to 5 each set one fuel bit and
                ' make it the main fuel. Code 6 sets only the main fuel, as ALTRO. In this pass
                ' the main fuel comes only from the code, and the text tests that follow only add
                ' bits.
                intOld = checkInt(dtrLeggi("TipoCombRif"))
                strTipoCombustibile = checkString(dtrLeggi("strTipoCombustibile"))

                ' Cleared per row so the legacy code and text of this row alone decide the mask.
                intCombustibile = COMBUSTIBILE_INVALID

                'prima i vecchi dati---------------------------------------------------------------------------------------
                Select Case intOld
                    Case 0 'Carbone solido
                        intCombustibile = intCombustibile Or COMBUSTIBILE_CARBONE_BIT
                        intMain = COMBUSTIBILE_CARBONE_BIT

                    Case 1 'Gasolio 
                        intCombustibile = intCombustibile Or COMBUSTIBILE_GASOLIO_BIT
                        intMain = COMBUSTIBILE_GASOLIO_BIT

                    Case 2 'Gpl
                        intCombustibile = intCombustibile Or COMBUSTIBILE_GPL_BIT
                        intMain = COMBUSTIBILE_GPL_BIT

                    Case 3 'Legna
                        intCombustibile = intCombustibile Or COMBUSTIBILE_LEGNAME_BIT
                        intMain = COMBUSTIBILE_LEGNAME_BIT

                    Case 4 'Metano/Gas naturale
                        intCombustibile = intCombustibile Or COMBUSTIBILE_METANO_BIT
                        intMain = COMBUSTIBILE_METANO_BIT

                    Case 5 'Olio combustibile
                        intCombustibile = intCombustibile Or COMBUSTIBILE_OLIO_BIT
                        intMain = COMBUSTIBILE_OLIO_BIT

                    Case 6 'ALTRO
                        ' Code 6 sets no bit. ALTRO enters the mask only through the fallback
                        ' below if the text adds nothing. For example, code 6 with text "pellet"
                        ' stores the pellet bit as Combustibile and ALTRO as CombustMain.
                        intMain = COMBUSTIBILE_ALTRO_BIT

                End Select

                'poi le descrizioni str-----------------------------------------------------------------------------------
                If strTipoCombustibile.ToLower.Contains("metano") OrElse _
                    strTipoCombustibile.ToLower = "gas" OrElse _
                    strTipoCombustibile.ToLower.Contains("gas ") OrElse _
                    strTipoCombustibile.ToLower.Contains("gas-") Then intCombustibile = intCombustibile Or COMBUSTIBILE_METANO_BIT

                ' Same text rules as the PAGINE200 pass, except that "vari" is not tested here.
                ' These bits are ORed onto whatever the legacy code already set, e.g. code 1 with
                ' text "metano" gives GASOLIO plus METANO with GASOLIO as main.
                If strTipoCombustibile.ToLower.Contains("propano") OrElse _
                    strTipoCombustibile.ToLower.Contains("aria propanata") Then intCombustibile = intCombustibile Or COMBUSTIBILE_PROPANO_BIT

                If strTipoCombustibile.ToLower.Contains("butano") Then intCombustibile = intCombustibile Or COMBUSTIBILE_BUTANO_BIT
                If strTipoCombustibile.ToLower.Contains("gasolio") Then intCombustibile = intCombustibile Or COMBUSTIBILE_GASOLIO_BIT
                If strTipoCombustibile.ToLower.Contains("gpl") OrElse strTipoCombustibile.ToLower.Contains("g.p.l") Then intCombustibile = intCombustibile Or COMBUSTIBILE_GPL_BIT
                If strTipoCombustibile.ToLower.Contains("legna") Then intCombustibile = intCombustibile Or COMBUSTIBILE_LEGNAME_BIT
                If strTipoCombustibile.ToLower.Contains("olio combustibile") OrElse strTipoCombustibile.ToLower.Contains("nafta") OrElse strTipoCombustibile.ToLower.Contains("emulsione") Then intCombustibile = intCombustibile Or COMBUSTIBILE_OLIO_BIT
                If strTipoCombustibile.ToLower.Contains("pellet") Then intCombustibile = intCombustibile Or COMBUSTIBILE_PELLET_BIT
                If strTipoCombustibile.ToLower.Contains("carbone") Then intCombustibile = intCombustibile Or COMBUSTIBILE_CARBONE_BIT
                If strTipoCombustibile.ToLower.Contains("biodiesel") Then intCombustibile = intCombustibile Or COMBUSTIBILE_BIODIESEL_BIT

                ' A row whose code set no bit and whose text matched nothing ends up with ALTRO as
                ' its only fuel.
                If intCombustibile = COMBUSTIBILE_INVALID Then intCombustibile = COMBUSTIBILE_ALTRO_BIT

                'salvo
                strSQL = String.Format("UPDATE PAGINE300 SET Combustibile = {0}, CombustMain = {1} WHERE Pagina = {2}", _
                                       SqlFormatField(intCombustibile, VariantType.Integer), _
                                       SqlFormatField(intMain, VariantType.Integer), _
                                       SqlFormatField(dtrLeggi("Pagina"), VariantType.Integer))

                ' One UPDATE per PAGINE300 row, using the mask and the main fuel chosen above.
                strErr = eseguiComandoSQL(strSQL, vobjCnn)

                If strErr.Length > 0 Then Throw New Exception(strErr)

            Loop
        End If

        ' Closes the second reader with the same flag that eseguiQuery received.
        chiudiDataReader(dtrLeggi, vobjCnn, blnAlreadyOpen)

    End Sub


    ''' <summary>
    ''' Adds a field to a DAO TableDef only if no field with that name exists yet. It returns True
    ''' only when a field was appended. It returns False when the field already existed or when any
    ''' error occurred; the inner and outer Try blocks swallow errors, so the caller cannot tell
    ''' these two cases apart. vintLenght is passed straight to CreateField, and the other options
    ''' are applied before appending.
    ''' </summary>
    Private Function AddField(tbdTable As Microsoft.Office.Interop.Access.Dao.TableDef, vstrName As String, vintType As Microsoft.Office.Interop.Access.Dao.DataTypeEnum, _
                              Optional vintLenght As Integer = 0, Optional vvntDefault As Object = Nothing, _
                              Optional vblnZeroLenght As Boolean = True, Optional vblnRequired As Boolean = False, _
                              Optional vblnAutoIncr As Boolean = False) As Boolean
        Try

            Dim fldObj As Microsoft.Office.Interop.Access.Dao.Field

            Dim blnMissing As Boolean

            ' An existence probe: indexing the Fields collection with an unknown name throws, and
            ' that exception is the signal that the field is missing.
            Try

                blnMissing = False

                ' The value is never used; the lookup exists only to raise or not raise.
                Dim dummy = tbdTable.Fields(vstrName)

            Catch ex As Exception

                blnMissing = True

            End Try

            If blnMissing Then

                ' The field is only created here, not yet added; the properties below must be set
                ' before Append.
                fldObj = tbdTable.CreateField(vstrName, vintType, vintLenght)

                If Not vvntDefault Is Nothing Then

                    fldObj.DefaultValue = vvntDefault

                End If

                ' AllowZeroLength is set only for text and memo fields, so for any other type
                ' vblnZeroLenght is ignored.
                If vintType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbText _
                   Or vintType = Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbMemo Then

                    fldObj.AllowZeroLength = vblnZeroLenght

                End If

                fldObj.Required = vblnRequired

                ' Assigning Attributes replaces any attribute value set at creation instead of
                ' combining with it.
                If vblnAutoIncr Then fldObj.Attributes = Microsoft.Office.Interop.Access.Dao.FieldAttributeEnum.dbAutoIncrField

                tbdTable.Fields.Append(fldObj)

                Return True

            End If

            ' The field already exists, so nothing is changed.
            Return False

        Catch ex As Exception
        End Try

        ' Only reached after an exception in the outer Try; the error is discarded and reported as
        ' False.
        Return False

    End Function

#End Region


End Class

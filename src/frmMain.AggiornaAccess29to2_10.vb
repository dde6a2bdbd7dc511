' Upgrades a user's archive from one schema level to the next. The function first creates two
' linked tables through the OleDb connection. It then opens each Access data file in the archive
' folder with DAO, one at a time, adds columns, lets existing text fields accept empty strings and
' fills the new columns. Within each file, columns are added before the statements that write
' them, and each file is closed before the next is opened. A separate routine totals one table's
' values per page and writes each total into another table through the shared query and command
' helpers.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports Microsoft.Office.Interop.Access
Imports Valvano.EcDataObj
Imports Valvano.EcSystem

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sums FLUIDI2002.Fluido per Pagina and stores each total in the Impiego column of the
    ''' PAGINE2000 row with the same Pagina. For example, rows (Pagina 4, Fluido 2) and (Pagina 4,
    ''' Fluido 3) produce an update setting Impiego = 5 where Pagina = 4. Pages with no FLUIDI2002
    ''' rows are not touched. The first non-empty message from eseguiComandoSQL ends the loop with
    ''' an exception, and updates already made stay applied.
    ''' </summary>
    Private Sub UpdateRiduttori2_10to2_11(ByVal vobjCnn As DbConnection)
        Dim objRecordset As DbDataReader = Nothing
        Dim strMsg As String = ""
        ' Given to eseguiQuery and later to chiudiDataReader together with the reader and
        ' connection, so the close step gets the same flag the query step used.
        Dim blnAlreadyOpen As Boolean = False

        ' The grouped sum is aliased Impiego so each row can be read by that name inside the loop.
        objRecordset = eseguiQuery("SELECT DISTINCT Pagina, SUM(Fluido) as Impiego from FLUIDI2002 GROUP BY Pagina", vobjCnn, blnAlreadyOpen)
        ' A Nothing reader means no pages are updated; the closing call after the block still
        ' runs.
        If Not objRecordset Is Nothing Then
            ' Each row carries one Pagina and the total of its Fluido values.
            While objRecordset.Read()
                ' Both values pass through checkInt and then SqlFormatField before they are joined
                ' into the statement text. The returned string is the only failure signal checked
                ' here.
                strMsg = eseguiComandoSQL("UPDATE PAGINE2000 SET Impiego = " & SqlFormatField(checkInt(objRecordset("Impiego")), VariantType.Integer) & _
                                            " WHERE Pagina = " & SqlFormatField(checkInt(objRecordset("Pagina")), VariantType.Integer), vobjCnn)
                ' A non-empty result is treated as the error text and becomes the exception
                ' message.
                If strMsg.Length > 0 Then
                    ' The reader is closed before throwing, because the throw skips the closing
                    ' call after the loop.
                    chiudiDataReader(objRecordset, vobjCnn, blnAlreadyOpen)
                    Throw New Exception(strMsg)
                End If
            End While
        End If
        ' Runs when the loop ends normally, including when the query returned Nothing.
        chiudiDataReader(objRecordset, vobjCnn, blnAlreadyOpen)

    End Sub

    ''' <summary>
    ''' Returns True only when every step finishes. A non-empty message from EcSqlExec or any
    ''' exception jumps to EndFunc, which skips the True assignment, so the default False is
    ''' returned. Changes made before a failure are not undone, including tables already created and
    ''' columns already added to earlier data files.
    ''' </summary>
    Private Function AggiornaDBUtenteAccess29to2_10(ByVal vobjCnn As OleDb.OleDbConnection) As Boolean
        ' One DAO engine opens every archive file in turn; objDatabase is reassigned to each new
        ' file after the previous one is closed.
        Dim objDBEngine As Dao.DBEngine = New Dao.DBEngine
        Dim strSQL As String
        ' Receives EcSqlExec's result; an empty string means the statement went through.
        Dim strMsg As String

        Try
            ' PAGINE2800 must exist first, because DATI2801 declares a foreign key that references
            ' its Pagina primary key.
            strSQL = "CREATE TABLE PAGINE2800 (Pagina INTEGER CONSTRAINT PKID PRIMARY KEY," & _
                                                "IDMarca INTEGER, " & _
                                                "Modello TEXT(255), " & _
                                                "Attacco TINYINT, " & _
                                                "UltimoAggiornamento TEXT(20), " & _
                                                "PathFileIMG TEXT(255), " & _
                                                "Scheda TEXT(255), " & _
                                                "Impiego INTEGER)"
            ' The returned string is checked instead of relying on an exception; a non-empty
            ' message stops the whole upgrade with a False result.
            strMsg = EcSqlExec(vobjCnn, strSQL)
            If strMsg.Length > 0 Then GoTo EndFunc

            ' The cascade rules mean that changing a PAGINE2800 page number updates the matching
            ' DATI2801 rows, and deleting the page removes them.
            strSQL = "CREATE TABLE DATI2801 (Codice INTEGER CONSTRAINT PKID PRIMARY KEY," & _
                                            "Pagina INTEGER, " & _
                                            "Descrizione TEXT(255), " & _
                                            "Diametro REAL, " & _
                                            "Lato1 REAL, " & _
                                            "Lato2 REAL, " & _
                                            "PortNom REAL, " & _
                                            "DPNom REAL, " & _
                                            "[Note] MEMO, " & _
                                            "Certificazione TEXT(255), " & _
                                            "Prezzo TEXT(50), " & _
                                            "PathFileIMG TEXT(255), " & _
                                            "FuoriProduzione SMALLINT, " & _
                                            "Ambienti SMALLINT, " & _
                                            "AltroAmbiente TEXT(255), " & _
                                            "Norme TEXT(255), " & _
                                            "Scheda TEXT(255), " & _
                                            "Costo TEXT(255), " & _
                                            "CONSTRAINT FKID_PAGINE2800 FOREIGN KEY (Pagina) REFERENCES PAGINE2800 (Pagina) ON UPDATE CASCADE ON DELETE CASCADE)"
            ' Same check as for the first table; if this step fails, PAGINE2800 stays created.
            strMsg = EcSqlExec(vobjCnn, strSQL)
            If strMsg.Length > 0 Then GoTo EndFunc

            ' From here on, changes go through DAO to separate files in the archive folder, not
            ' through vobjCnn. The OpenDatabase arguments open each file shared and writable,
            ' using the given connect string.
            Dim objDatabase As Dao.Database = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECVari.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            Dim objTabDef As Dao.TableDef

            'Struttura DB VARI
            objTabDef = objDatabase.TableDefs("DATI")
            ' Each AddField call passes True as its last argument; the return value is ignored
            ' everywhere except for FattK below.
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "PortK", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpK", Dao.DataTypeEnum.dbDouble, , , True)
            ' AllowZeroLength lets these existing text fields store an empty string. Looking up a
            ' field name the table lacks raises an error, which the Catch turns into a False
            ' result.
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef.Fields("Modello").AllowZeroLength = True
            objTabDef.Fields("Note").AllowZeroLength = True
            ' objTabDef is cleared before it points at the next table; the same pattern follows
            ' every table below.
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("DETTAGLI")
            objTabDef.Fields("Descrizione").AllowZeroLength = True
            objTabDef = Nothing
            ' Closed before objDatabase is reused for the next file; if an exception occurs before
            ' this line, the jump to EndFunc skips it.
            objDatabase.Close()

            'DB MATERIALI
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECMateriali.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            ' Only DATI gains Impiego in this file.
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            'Aggiorna il campo impiego con i dati esistenti
            objDatabase.Execute("UPDATE DATI SET Impiego = 1")
            ' Together with the previous statement, this sets Impiego to 1 on every row of both
            ' DATI and PAGINE, so existing records carry a value.
            objDatabase.Execute("UPDATE PAGINE SET Impiego = 1")
            objDatabase.Close()

            'DB Idranti
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECIdranti.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Descrizione", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "KvMan", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "KvIdr", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "KLancia", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DNLancia", Dao.DataTypeEnum.dbText, 50, , True)
            ' This is the only AddField whose result is tested, and the only one given 0 as its
            ' fourth argument. When it returns True, every row gets FattK 0 and this file's
            ' _DBInfo version row is set to '2.8'. When it returns False, both statements are
            ' skipped.
            If AddField(objTabDef, "FattK", Dao.DataTypeEnum.dbDouble, , 0, True) Then
                objDatabase.Execute("UPDATE DATI SET FattK = 0")
                objDatabase.Execute("UPDATE _DBInfo SET Versione = '2.8'")
            End If
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            'Aggiorna campo Serie (versione 2.8)
            objDatabase.Execute("UPDATE PAGINE, DATI SET DATI.Serie = PAGINE.Serie WHERE PAGINE.Pagina = DATI.Pagina")
            objDatabase.Close()

            'DB Sprinkler
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECSprinkler.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Descrizione", Dao.DataTypeEnum.dbText, 255, , True)
            objTabDef = Nothing
            ' Fills the new Serie column with '-' on every row, instead of copying it from PAGINE
            ' as the Idranti file does.
            objDatabase.Execute("UPDATE DATI SET Serie = '-'")
            objTabDef = objDatabase.TableDefs("PAGINE")
            ' Tipologia is added as a Long and then set for all pages below.
            AddField(objTabDef, "Tipologia", Dao.DataTypeEnum.dbLong, , , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            ' Every existing page gets Tipologia 1 right after the column is created.
            objDatabase.Execute("UPDATE PAGINE SET Tipologia = 1")
            objDatabase.Close()

            'DB Valvole
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECValvole.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            ' Valvole is the only file that gains CV, alongside the PortK and DpK pair also added
            ' to its GIRI table.
            AddField(objTabDef, "CV", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "PortK", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpK", Dao.DataTypeEnum.dbDouble, , , True)
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef.Fields("Modello").AllowZeroLength = True
            objTabDef.Fields("Diametro").AllowZeroLength = True
            objTabDef.Fields("Portata_eq").AllowZeroLength = True
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            ' The same '-' fill as for Sprinkler, run after Serie exists on DATI.
            objDatabase.Execute("UPDATE DATI SET Serie = '-'")
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef.Fields("Categoria").AllowZeroLength = True
            objTabDef = Nothing
            ' GIRI is the third table changed in this file; it gets the same PortK and DpK columns
            ' as DATI.
            objTabDef = objDatabase.TableDefs("GIRI")
            AddField(objTabDef, "PortK", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpK", Dao.DataTypeEnum.dbDouble, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB Radiatori
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECRadiatori.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "DT", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Descrizione", Dao.DataTypeEnum.dbText, 255, , True)
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef.Fields("Filettatura").AllowZeroLength = True
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef.Fields("Modello").AllowZeroLength = True
            objTabDef.Fields("Materiale").AllowZeroLength = True
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef = Nothing
            ' Here the page-level Materiale, not a Descrizione, is copied into the new
            ' DATI.Descrizione for rows with a matching Pagina; unmatched rows keep their value.
            objDatabase.Execute("UPDATE PAGINE, DATI SET DATI.Descrizione = PAGINE.Materiale WHERE PAGINE.Pagina = DATI.Pagina")
            objDatabase.Close()

            'DB Ventilconv
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECVentilconv.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Descrizione", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "PortK", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpK", Dao.DataTypeEnum.dbDouble, , , True)
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef.Fields("Filettatura").AllowZeroLength = True
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef.Fields("Modello").AllowZeroLength = True
            objTabDef.Fields("Descrizione").AllowZeroLength = True
            objTabDef = Nothing
            ' Copies PAGINE.Descrizione into the newly added DATI.Descrizione wherever Pagina
            ' matches.
            objDatabase.Execute("UPDATE PAGINE, DATI SET DATI.Descrizione = PAGINE.Descrizione WHERE PAGINE.Pagina = DATI.Pagina")
            objDatabase.Close()

            'DB Collettori
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECCollettori.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            ' Modello is added to DATI here, while five existing text fields are relaxed to accept
            ' empty strings.
            AddField(objTabDef, "Modello", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "PortK", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpK", Dao.DataTypeEnum.dbDouble, , , True)
            objTabDef.Fields("Marca").AllowZeroLength = True
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef.Fields("Diametro").AllowZeroLength = True
            objTabDef.Fields("NumAttacchi").AllowZeroLength = True
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            ' In this file Serie is added to PAGINE rather than DATI, and no update fills it
            ' afterward.
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB CompL46
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECCompL46.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            ' Modello and Serie are added to DATI without any update afterward, so existing rows
            ' are left with whatever AddField produces.
            AddField(objTabDef, "Modello", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB ValvIntercett
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECValvIntercett.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Descrizione", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB ValvSicurezza
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECValvSicurezza.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Descrizione", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "EspK", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "PortK", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpK", Dao.DataTypeEnum.dbDouble, , , True)
            objTabDef.Fields("Note").AllowZeroLength = True
            ' Every row gets EspK = 2 immediately after the column is added, before the PAGINE
            ' changes.
            objDatabase.Execute("UPDATE DATI SET EspK = 2")
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB Scambiatori
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECScambiatori.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            ' This file uses the DpKv and PortKv names instead of DpK and PortK.
            AddField(objTabDef, "DpKv", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "PortKv", Dao.DataTypeEnum.dbDouble, , , True)
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB UTA (Unità di trattamento aria)
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECUta.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            ' Three pairs of Dp/Port coefficients are added, one each for the Caldo, Freddo and
            ' Post variants; none is filled here.
            AddField(objTabDef, "DpKvCaldo", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "PortKvCaldo", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpKvFreddo", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "PortKvFreddo", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "DpKvPost", Dao.DataTypeEnum.dbDouble, , , True)
            AddField(objTabDef, "PortKvPost", Dao.DataTypeEnum.dbDouble, , , True)
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB VasiChiusi
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECVasiChiusi.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            objTabDef.Fields("Modello").AllowZeroLength = True
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            objDatabase.Close()

            'DB CompCentr (Compensatori Centrali)
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECCompCentr.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Descrizione", Dao.DataTypeEnum.dbText, 255, , True)
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            objTabDef = Nothing
            ' Copies each page's Descrizione onto the DATI rows sharing its Pagina, as for
            ' Ventilconv.
            objDatabase.Execute("UPDATE PAGINE, DATI SET DATI.Descrizione = PAGINE.Descrizione WHERE PAGINE.Pagina = DATI.Pagina")
            objDatabase.Close()

            'DB Riduttori
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECRiduttori.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            objTabDef = objDatabase.TableDefs("DATI")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Costo", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Serie", Dao.DataTypeEnum.dbText, 255, , True)
            objTabDef.Fields("Tipo").AllowZeroLength = True
            objTabDef.Fields("Modello").AllowZeroLength = True
            objTabDef.Fields("Diametro").AllowZeroLength = True
            objTabDef.Fields("Note").AllowZeroLength = True
            objTabDef = Nothing
            objTabDef = objDatabase.TableDefs("PAGINE")
            AddField(objTabDef, "Scheda", Dao.DataTypeEnum.dbText, 255, , True)
            AddField(objTabDef, "Impiego", Dao.DataTypeEnum.dbLong, , , True)
            ' Serie and Tipologia on PAGINE are set to accept empty strings before Serie is copied
            ' down to DATI below.
            objTabDef.Fields("Serie").AllowZeroLength = True
            objTabDef.Fields("Tipologia").AllowZeroLength = True
            objTabDef = Nothing
            ' Copies the page-level Serie onto each DATI row with the same Pagina, after
            ' DATI.Serie was added above.
            objDatabase.Execute("UPDATE PAGINE, DATI SET DATI.Serie = PAGINE.Serie WHERE PAGINE.Pagina = DATI.Pagina")
            objDatabase.Close()

            'DB Ditte
            objDatabase = objDBEngine.OpenDatabase(AddSlash(mstrArchUsPath) & "ECDitte.dat", False, False, ";pwd=ARCHIVE_DB_PASSWORD")
            ' The Ditte file gets no schema change; only its _DBInfo version row is set to '2.10',
            ' as the last step before success is recorded.
            objDatabase.Execute("UPDATE _DBInfo SET Versione = '2.10'")
            objDatabase.Close()

        Catch ex As Exception
            ' Any exception, such as a missing table or field or a file that fails to open, leaves
            ' through EndFunc, so the function returns False instead of raising the error to the
            ' caller.
            GoTo EndFunc
        End Try
        ' Reached only when no step jumped to EndFunc, so True means every statement and field
        ' change above completed.
        AggiornaDBUtenteAccess29to2_10 = True
EndFunc:
    End Function

End Class

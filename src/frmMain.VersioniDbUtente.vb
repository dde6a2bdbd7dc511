' Upgrades the user archive databases between schema versions, in two formats. For the Access
' `.dat` files, one method per version step opens each archive through DAO, adds columns to its
' tables, relaxes text fields to accept empty strings and stamps the new version into `_DBInfo`.
' For the SqlCE library, `CheckVersioneUS_SQLCE` reads the stored version and chains the step
' methods one after another, re-reading the version after each step. Each SqlCE step adds only the
' columns that are missing and writes its version number last. All step methods report success as
' a Boolean instead of letting exceptions escape.
Imports System.Data.Common
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Access.Dao
Imports Valvano.EcSystem
Imports Valvano.EcBase

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Metodi per la conversione automatica di versioni dei Db Utente"

    ''' <summary>
    ''' Aggiorna il Db Archivi Utente da ver. 2.8 a 2.9 (formato Access)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AggiornaDBUtenteAccess28to29() As Boolean
        ' A single DAO engine opens every archive in turn, and the shared `db` and `objTbl`
        ' variables are reused for each file.
        Dim dbEng As New DBEngine
        Dim db As Database
        Dim objTbl As TableDef

        ' Any exception from opening a file, finding a table or field, or altering it ends the
        ' whole upgrade with False. Files already altered before the failure keep their new
        ' columns.
        Try
            ' ECBruciatori.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECBruciatori.dat", False, False, ";pwd=DB_PASSWORD")
            ' Each product archive gets the same three text columns on `DATI` and two columns on
            ' `PAGINE`. Columns specific to each file follow, such as `Modello`, `Descrizione` or
            ' `DpKv`/`PortKv`.
            objTbl = db.TableDefs("DATI")
            ' The width passed is 255 for the text columns and 0 for numeric types such as
            ' `dbLong` and `dbDouble`, where a width does not apply.
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            ' The table reference is released before the next `TableDefs` lookup and before
            ' `db.Close`, so no `TableDef` outlives the database that owns it.
            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing
            ' Each archive is closed before the next file is opened. The next `OpenDatabase` call
            ' then assigns the shared `db` variable to a new file.
            db.Close()

            ' ECGeneratori.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECGeneratori.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "DpKv", DataTypeEnum.dbDouble, 0, Nothing, True, False, False)
            AddField(objTbl, "PortKv", DataTypeEnum.dbDouble, 0, Nothing, True, False, False)
            ' Setting `AllowZeroLength` on an existing text field lets rows store an empty string
            ' instead of requiring Null. The named field must already exist, or the lookup throws
            ' and the method returns False.
            objTbl.Fields("DNAttacchiAcqua").AllowZeroLength = True

            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECIsolanti.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECIsolanti.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Modello", DataTypeEnum.dbText, 255, Nothing, True, False, False)

            ' Three existing `DATI` fields of this archive are relaxed to accept empty strings.
            ' The other archives relax only the fields listed for them.
            objTbl.Fields("Materiale").AllowZeroLength = True
            objTbl.Fields("Spessori").AllowZeroLength = True
            objTbl.Fields("Note").AllowZeroLength = True

            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECMateriali.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECMateriali.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Modello", DataTypeEnum.dbText, 255, Nothing, True, False, False)

            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            ' In this archive the relaxed fields belong to `PAGINE`, not `DATI`, so they are set
            ' while `objTbl` still points to `PAGINE`.
            objTbl.Fields("Descr").AllowZeroLength = True
            objTbl.Fields("TipoDis").AllowZeroLength = True

            objTbl = Nothing

            db.Close()

            ' ECPannelli.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECPannelli.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            objTbl.Fields("Note").AllowZeroLength = True
            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECPannFotoVol
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECPannFotoVol.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Descrizione", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            objTbl.Fields("Note").AllowZeroLength = True
            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECPannSol
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECPannSol.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Descrizione", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            objTbl.Fields("Note").AllowZeroLength = True
            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECPompe.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECPompe.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECRefrigeratori.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECRefrigeratori.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "DpKv", DataTypeEnum.dbDouble, 0, Nothing, True, False, False)
            AddField(objTbl, "PortKv", DataTypeEnum.dbDouble, 0, Nothing, True, False, False)
            objTbl.Fields("Note").AllowZeroLength = True

            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECStrutture.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECStrutture.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Modello", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            objTbl.Fields("Note").AllowZeroLength = True

            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            ' For this archive `PAGINE` receives only `Scheda`, with no `Impiego` column. The
            ' extra work goes to the `DETTAGLI` table below.
            objTbl.Fields("Descr").AllowZeroLength = True

            objTbl = Nothing
            ' `DETTAGLI` exists only in this archive among those upgraded here. It gains a text
            ' column, an integer column and a 10-character text column.
            objTbl = db.TableDefs("DETTAGLI")
            AddField(objTbl, "NormaRif", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "HBugna", DataTypeEnum.dbInteger, 0, Nothing, True, False, False)
            AddField(objTbl, "CodMaterialeNEW", DataTypeEnum.dbText, 10, Nothing, True, False, False)
            objTbl = Nothing

            db.Close()

            ' ECTubazioni.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECTubazioni.dat", False, False, ";pwd=DB_PASSWORD")
            objTbl = db.TableDefs("DATI")
            AddField(objTbl, "Serie", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Costo", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Modello", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            objTbl.Fields("DiamNom").AllowZeroLength = True
            objTbl.Fields("Note").AllowZeroLength = True

            objTbl = Nothing
            objTbl = db.TableDefs("PAGINE")
            AddField(objTbl, "Scheda", DataTypeEnum.dbText, 255, Nothing, True, False, False)
            AddField(objTbl, "Impiego", DataTypeEnum.dbLong, 0, Nothing, True, False, False)
            objTbl.Fields("Denominazione").AllowZeroLength = True

            objTbl = Nothing

            db.Close()

            ' -------------------------------------------------------
            ' ECDitte.dat
            ' -------------------------------------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECDitte.dat", False, False, ";pwd=DB_PASSWORD")

            ' The 2.9 version stamp is written only to `_DBInfo` of `ECDitte.dat`. No schema
            ' change is made to that file in this step.
            db.Execute("UPDATE _DBInfo SET Versione = '2.9'")

            db.Close()
        Catch ex As Exception
            ' The caller sees only False, with no message, and the exception detail is discarded.
            Return False
        End Try

        ' True is returned only after every archive has been opened, altered and closed in
        ' sequence.
        Return True

    End Function

    ''' <summary>
    ''' Aggiorna il Db Archivi Utente da ver. 2.7 a 2.8 (formato Access)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AggiornaDBUtenteAccess27to28() As Boolean
        ' Same DAO pattern as the 2.8 to 2.9 step, applied here to `ECIdranti.dat` and
        ' `ECDitte.dat` only.
        Dim dbEng As New DBEngine
        Dim db As Database
        Dim objTbl As TableDef

        Try
            ' ECIdranti.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECIdranti.dat", False, False, ";pwd=DB_PASSWORD")
            ' The 2.8 schema change is a single numeric column on `DATI` of the hydrant archive.
            objTbl = db.TableDefs("DATI")

            ' Unlike the 2.9 step, a 0 is passed in the position where the other calls pass
            ' `Nothing`.
            AddField(objTbl, "FattK", DataTypeEnum.dbDouble, 0, 0, True, False, False)
            objTbl = Nothing

            ' Rows already in the table receive `FattK` = 0 explicitly, so existing records do not
            ' keep a Null in the new column.
            db.Execute("UPDATE DATI SET FattK = 0")
            ' This archive stores its own version in `_DBInfo` and is stamped 2.8 here, in
            ' addition to `ECDitte.dat` below.
            db.Execute("UPDATE _DBInfo SET Versione = '2.8'")

            db.Close()

            ' ECDitte.dat
            ' ------------------------
            db = dbEng.OpenDatabase(AddSlash(mstrArchUsPath) & "ECDitte.dat", False, False, ";pwd=DB_PASSWORD")
            ' `ECDitte.dat` is stamped 2.8 even though its schema does not change in this step.
            db.Execute("UPDATE _DBInfo SET Versione = '2.8'")
            db.Close()
        Catch ex As Exception
            ' Failure in either file returns False. If the first file succeeded, it stays at 2.8
            ' while `ECDitte.dat` may not.
            Return False
        End Try

        Return True

    End Function

#End Region

#Region "Metodi per il controllo e conversione automatica delle versioni dei Db Utente (SqlCE)"

    ''' <summary>
    ''' Legge la versione del Db Archivi Utente >> ECLibrary.sdf (formato SqlCE)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetVersioneUS_SQLCE() As String
        ' The empty string is what callers receive when the connection cannot be opened.
        Dim strVer As String = ""
        Dim blnAlreadyOpen As Boolean
        ' The path is the user archive folder plus the SqlCE file name constant, with `AddSlash`
        ' ensuring a separator between them.
        Dim cnnDB As DbConnection = apriConnessioneDB(AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_SQLCE)

        ' `blnAlreadyOpen` is filled by `apriConnessione` but is not read afterwards in this
        ' method.
        Call apriConnessione(cnnDB, blnAlreadyOpen)
        ' `AndAlso` skips the `State` check when no connection object was created.
        If ((Not cnnDB Is Nothing) AndAlso _
            (cnnDB.State = ConnectionState.Open)) Then
            ' Reads the first column of the `Versione` table's result and converts it to a String,
            ' for example "2.13".
            strVer = CStr(SqlFieldEx(cnnDB, "SELECT Versione FROM Versione", 0, VariantType.String))
        End If

        ' The connection is closed on both paths, whether or not the version was read.
        chiudiConnessione(cnnDB)

        ' The value returned is the raw text of the version field, with no comparison to the
        ' current version.
        Return strVer

    End Function

    ''' <summary>
    ''' Controlla il Db Archivi Utente >> ECLibrary.sdf (formato SqlCE)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CheckVersioneUS_SQLCE(Optional vblnShowError As Boolean = True) As Boolean
        ' `strVer` carries the version read from the database and is refreshed after every upgrade
        ' step.
        Dim strVer As String = ""
        Dim strMsg As String = ""
        ' Starts True, so a database already at the current version with the connection open
        ' returns True.
        Dim blnRet As Boolean = True
        Dim blnAlreadyOpen As Boolean
        Dim cnnDB As DbConnection = apriConnessioneDB(AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_SQLCE)

        ' Opens the same SqlCE library file as `GetVersioneUS_SQLCE`.
        Call apriConnessione(cnnDB, blnAlreadyOpen)
        If ((Not cnnDB Is Nothing) AndAlso _
            (cnnDB.State = ConnectionState.Open)) Then

            ' The steps below run in ascending order, and each one re-reads the version before the
            ' next `If` is tested. A database at 2.11, for example, runs `2_11to2_12`, then
            ' `2_12to2_13`, then `2_13to2_14` in a single call.
            strVer = CStr(SqlFieldEx(cnnDB, "SELECT Versione FROM Versione", 0, VariantType.String))
            ' Each step writes its new version only after its columns are added. If a step fails,
            ' `strVer` keeps the old value and every later `If` is skipped.
            If (strVer = DB_VERSION_2_10) Then
                blnRet = AggiornaDBUtenteSqlCe2_10to2_11(cnnDB)
                ' Re-reading the version here, rather than assuming success, lets the next `If`
                ' see what the step actually committed.
                strVer = CStr(SqlFieldEx(cnnDB, "SELECT Versione FROM Versione", 0, VariantType.String))
            End If
            ' `blnRet` takes the result of the last step that ran. The version comparison below
            ' then decides the final outcome.
            If (strVer = DB_VERSION_2_11) Then
                blnRet = AggiornaDBUtenteSqlCe2_11to2_12(cnnDB)
                strVer = CStr(SqlFieldEx(cnnDB, "SELECT Versione FROM Versione", 0, VariantType.String))
            End If
            If (strVer = DB_VERSION_2_12) Then
                blnRet = AggiornaDBUtenteSqlCe2_12to2_13(cnnDB)
                strVer = CStr(SqlFieldEx(cnnDB, "SELECT Versione FROM Versione", 0, VariantType.String))
            End If
            If (strVer = DB_VERSION_2_13) Then
                blnRet = AggiornaDBUtenteSqlCe2_13to2_14(cnnDB)
                strVer = CStr(SqlFieldEx(cnnDB, "SELECT Versione FROM Versione", 0, VariantType.String))
            End If

            ' Any version other than `DB_CURRENT_VERSION`, including an empty read or a failed
            ' step, forces False. `CheckDittaFittizia` still runs on the open connection
            ' afterwards, whatever the version outcome.
            If strVer <> DB_CURRENT_VERSION Then
                If (vblnShowError) Then
                    ' The message is built from the expected version, the version found and the
                    ' archive path. `ECStringFormat("\n\n")` supplies the blank-line separator
                    ' between the two parts.
                    strMsg = ECStringFormat(My.Resources.strDbErr05, DB_CURRENT_VERSION, strVer) & ECStringFormat("\n\n") & ECStringFormat(My.Resources.strDbErrPaths, AddSlash(Me.mstrArchUsPath))
                    ' The message box appears only when the caller asks for errors and the form is
                    ' not in silent mode. Either flag alone suppresses it.
                    If (Not Me.mblnSilent) Then MsgBox(strMsg, MsgBoxStyle.Exclamation, My.Resources.strMsgboxTitle)
                End If

                ' Set regardless of `vblnShowError`, so that flag changes only whether the user is
                ' told, not the result.
                blnRet = False
            End If

            ' Aggiornamento campi ditta fittizia
            ' ----------------------------------------------
            Call CheckDittaFittizia(cnnDB)
        Else
            ' A connection that could not be opened counts as a failed check. No upgrade step or
            ' `CheckDittaFittizia` runs in that case.
            blnRet = False
        End If

        ' Closed after all upgrade steps, which share this one connection.
        chiudiConnessione(cnnDB)

        ' Ritorna esito dell'operazione
        Return blnRet

    End Function

    ''' <summary>
    ''' Contains no schema change and only moves the stored version from its previous value to 2.15.
    ''' </summary>
    Private Function AggiornaDBUtenteSqlCe2_14to2_15(ByVal vobjCnn As DbConnection) As Boolean
        Dim strMsg As String = ""

        Try
            ' Aggiorna versione
            strMsg = eseguiComandoSQL("UPDATE Versione SET Versione = '2.15'", vobjCnn)
            ' `eseguiComandoSQL` signals failure through its returned text. A non-empty result is
            ' turned into an exception so the `Catch` returns False.
            If (strMsg.Length > 0) Then Throw New Exception(strMsg)

        Catch ex As Exception
            Return False
        Finally
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Adds two columns to `PAGINE2900` and one to `DATI2901`, then stamps 2.14. Every `ALTER` is
    ''' guarded, so re-running after a partial failure skips columns already present.
    ''' </summary>
    Private Function AggiornaDBUtenteSqlCe2_13to2_14(ByVal vobjCnn As DbConnection) As Boolean
        Dim strSQL As String
        Dim strMsg As String = ""

        Try
            ' Aggiunge campo a tabella PAGINE2900 (DB Ditte)
            strSQL = "ALTER TABLE PAGINE2900 ADD COLUMN LuogoIscrAlboArtigiani nvarchar(200) NULL"
            ' `EsisteCampo` skips the `ALTER` when the column already exists, which would
            ' otherwise make the command fail and abort the step.
            If Not EsisteCampo(vobjCnn, "PAGINE2900", "LuogoIscrAlboArtigiani") Then
                strMsg = eseguiComandoSQL(strSQL, vobjCnn)
                ' The first failing command stops the step, and the later columns and the version
                ' stamp are not applied.
                If (strMsg.Length > 0) Then Throw New Exception(strMsg)
            End If

            ' Aggiunge campo a tabella PAGINE2900 (DB Ditte)
            strSQL = "ALTER TABLE PAGINE2900 ADD COLUMN NumIscrAlboArtigiani nvarchar(100) NULL"
            If Not EsisteCampo(vobjCnn, "PAGINE2900", "NumIscrAlboArtigiani") Then
                strMsg = eseguiComandoSQL(strSQL, vobjCnn)
                If (strMsg.Length > 0) Then Throw New Exception(strMsg)
            End If

            ' Aggiunge campo a tabella DATI2901 (DB Ditte)
            strSQL = "ALTER TABLE DATI2901 ADD COLUMN TelefonoCell nvarchar(50) NULL"
            If Not EsisteCampo(vobjCnn, "DATI2901", "TelefonoCell") Then
                strMsg = eseguiComandoSQL(strSQL, vobjCnn)
                If (strMsg.Length > 0) Then Throw New Exception(strMsg)
            End If

            ' Aggiorna versione
            strMsg = eseguiComandoSQL("UPDATE Versione SET Versione = '2.14'", vobjCnn)
            ' The version is written last, so it reaches 2.14 only when all three columns exist.
            If (strMsg.Length > 0) Then Throw New Exception(strMsg)

        Catch ex As Exception
            ' Returning False leaves the version at 2.13. `CheckVersioneUS_SQLCE` then reports a
            ' mismatch with the current version.
            Return False
        Finally
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Aggiorna il Db Archivi Utente da ver. 2.12 (SqlCe) a 2.13
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AggiornaDBUtenteSqlCe2_12to2_13(ByVal vobjCnn As DbConnection) As Boolean
        ' Adds columns to three tables in the same guarded manner. Four columns are involved,
        ' including one on `IMMAGINI2203`, and 2.13 is written only after all of them succeed.
        Dim strSQL As String
        Dim strMsg As String = ""

        Try
            ' Aggiunge campo a tabella PAGINE2900 (DB Ditte)
            strSQL = "ALTER TABLE PAGINE2900 ADD COLUMN TipoDittaAltro nvarchar(100) NULL"
            ' The column check and the `ALTER` run on the connection owned by the caller. This
            ' method neither opens nor closes it.
            If Not EsisteCampo(vobjCnn, "PAGINE2900", "TipoDittaAltro") Then
                strMsg = eseguiComandoSQL(strSQL, vobjCnn)
                If (strMsg.Length > 0) Then Throw New Exception(strMsg)
            End If

            ' Aggiunge campo a tabella DATI2901 (DB Ditte)
            strSQL = "ALTER TABLE DATI2901 ADD COLUMN TipoAlbo integer NULL"
            ' A nullable integer column, so existing `DATI2901` rows simply hold Null after the
            ' `ALTER`.
            If Not EsisteCampo(vobjCnn, "DATI2901", "TipoAlbo") Then
                strMsg = eseguiComandoSQL(strSQL, vobjCnn)
                If (strMsg.Length > 0) Then Throw New Exception(strMsg)
            End If

            ' Aggiunge campo a tabella DATI2901 (DB Ditte)
            strSQL = "ALTER TABLE DATI2901 ADD COLUMN CodiceFiscale nvarchar(20) NULL"
            If Not EsisteCampo(vobjCnn, "DATI2901", "CodiceFiscale") Then
                strMsg = eseguiComandoSQL(strSQL, vobjCnn)
                If (strMsg.Length > 0) Then Throw New Exception(strMsg)
            End If

            ' Aggiunge campo a tabella Immagini 2203 (DB Preventivi Addizionali)
            strSQL = "ALTER TABLE IMMAGINI2203 ADD COLUMN Descrizione01 nvarchar(255) NULL"
            ' The same step also alters the images table, so one version number covers changes to
            ' several logical archives kept in the one SqlCE file.
            If Not EsisteCampo(vobjCnn, "IMMAGINI2203", "Descrizione01") Then
                strMsg = eseguiComandoSQL(strSQL, vobjCnn)
                If (strMsg.Length > 0) Then Throw New Exception(strMsg)
            End If

            ' Aggiorna versione
            strMsg = eseguiComandoSQL("UPDATE Versione SET Versione = '2.13'", vobjCnn)
            ' A failure here leaves all four columns added while the version stays 2.12. The next
            ' run re-enters this step and skips each column through `EsisteCampo`.
            If (strMsg.Length > 0) Then Throw New Exception(strMsg)

        Catch ex As Exception
            ' The exception text is dropped, and the caller learns of the failure only through the
            ' unchanged version number.
            Return False
        Finally
        End Try

        Return True
    End Function


#End Region

End Class

' Opens and closes OLE DB connections to the user archive databases, runs single queries and
' commands on them, and upgrades the ACE user database schema one version at a time.
' apriConnessione opens a connection only when it is not already open and reports that through
' rblnAlreadyOpen. SqlFieldEx, eseguiComandoSQL and chiudiDataReader use that flag together with
' CanKeepOpen to close only connections they opened themselves. Statements pass through AdjustSQL,
' which rewrites a few Access idioms when the provider is SQL CE. The frmMain fields mblnSilent,
' mstrError, mobjErrData and mstrArchUsPath are shared by every method here. CheckVersioneUS_ACE
' reads the Versione table, runs each upgrade step whose starting version matches, and reads the
' version again after each step.
Imports System.IO
Imports Valvano
Imports Valvano.EcBase
Imports Valvano.EcDataObj
Imports Valvano.EcSystem
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class frmMain
    Inherits Form

    'la usiamo solo nel caso di data sources in formato ACE + SQL 
    'quando viene passata in modalità silente si evita la visualizzazione di messaggi e le istanze 
    'di connessioni esclusive/condivise verso database sqlce restano aperte come nel caso di database condivis


#Region "Gestione database"
#Region "Gestione database - apertura/chiusura connessione (per comandi singoli)"

    ''' <summary>
    ''' Builds and opens a connection for a database file, picking the OLE DB provider from the file
    ''' extension; ACE and SQL CE files both get an OleDbConnection. It returns Nothing for an
    ''' unsupported extension or when EcDatabase reports an error, and shows a message only when
    ''' mblnSilent is False. The caller owns the returned connection and must close it.
    ''' </summary>
    Private Function apriConnessioneDB(ByVal vstrDBName As String) As Data.Common.DbConnection

        Dim strMsg As String
        Dim objCnn As Data.Common.DbConnection
        Dim blnError As Boolean = False

        Dim strProvider As String
        Dim strExt = IO.Path.GetExtension(vstrDBName)

        ' The extension is compared with plain string equality, so it must match the constant
        ' exactly, including letter case.
        If strExt = DB_EXTENSION_ACE Then

            'database in formato ACE   
            strProvider = OLEDB_PROVIDER_ACE
            objCnn = New OleDb.OleDbConnection()

        ElseIf strExt = DB_EXTENSION_SQLCE Then

            'database in formato SQL CE   
            strProvider = OLEDB_PROVIDER_SQLCE
            objCnn = New OleDb.OleDbConnection()

        Else
            If Not mblnSilent Then
                MsgBox(String.Concat("Errore: estensione non supportata: ", strExt), MsgBoxStyle.Exclamation,
                       My.Resources.strMsgboxTitle)
            End If
            Return Nothing
        End If

        Dim objErrData As eDataErr
        ' EcDatabase fills in and opens objCnn; any error text is left in mstrError, which the
        ' message below shows.
        objErrData = EcDatabase(objCnn, strProvider, vstrDBName, "", DB_PASSWORD, mstrError)

        If objErrData <> eDataErr.NoError Then
            blnError = True
        Else
            ' Only connections that CanKeepOpen allows to stay open get a second EcDatabase call
            ' with an extra False argument. A MultiUser result from that call closes the
            ' connection and is treated as a failure.
            If CanKeepOpen(objCnn) Then
                objErrData = EcDatabase(objCnn, strProvider, vstrDBName, "", DB_PASSWORD, mstrError, False)
                If objErrData = eDataErr.MultiUser Then
                    chiudiConnessione(objCnn)
                    blnError = True
                End If
            End If
        End If

        ' A failure returns Nothing rather than a half-opened connection. The message adds the
        ' archive path from mstrArchUsPath so the user can see which folder was used.
        If blnError Then
            strMsg = ECStringFormat(My.Resources.strDbErr01, vstrDBName, mstrError) &
                     ECStringFormat("\n\n") &
                     ECStringFormat(My.Resources.strDbErrPaths, mstrArchUsPath)
            If Not mblnSilent Then
                MsgBox(strMsg, MsgBoxStyle.Exclamation, My.Resources.strMsgboxTitle)
            End If
            Return Nothing
        Else
            Return objCnn
        End If

    End Function

    ''' <summary>
    ''' Returns False only for an OleDbConnection that uses the SQL CE provider and whose data
    ''' source is the SQL CE user database in mstrArchUsPath. Any other connection, including
    ''' Nothing, gets True. The callers below close a connection after their command only when this
    ''' returns False and they opened it themselves.
    ''' </summary>
    Friend Function CanKeepOpen(ByVal vobjConnection As Data.Common.DbConnection) As Boolean

        ' Both paths go through AddSlash and ToLower before they are compared, so the data source
        ' matches regardless of letter case.
        Dim blnKeepOpen As Boolean = True

        'nel caso di 
        ' - provider = OLEDB_PROVIDER_SQLCE
        ' - data source è il database utente USLibrary.sdf
        'la connessione al database può essere aperta una sola volta
        If Not vobjConnection Is Nothing _
           AndAlso CType(vobjConnection, OleDb.OleDbConnection).Provider = OLEDB_PROVIDER_SQLCE _
           AndAlso (AddSlash(vobjConnection.DataSource).ToLower = AddSlash(AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_SQLCE).ToLower) Then
            blnKeepOpen = False
        End If

        Return blnKeepOpen

    End Function

    ''' <summary>
    ''' Every exception from Close is discarded, including the one raised when the connection is
    ''' Nothing. Callers can therefore call this on a connection in any state.
    ''' </summary>
    Friend Sub chiudiConnessione(ByRef robjConnection As Data.Common.DbConnection)

        Try
            robjConnection.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the first field of the first row as a String, with no transaction.
    ''' </summary>
    Friend Function SqlFieldEx(ByVal vconData As Data.Common.DbConnection,
                               ByVal vstrSql As String) As Object

        Return SqlFieldEx(vconData, vstrSql, 0, VariantType.String, Nothing)

    End Function

    ''' <summary>
    ''' Same as the full overload below, with no transaction.
    ''' </summary>
    Friend Function SqlFieldEx(ByVal vconData As Data.Common.DbConnection,
                               ByVal vstrSql As String,
                               ByVal vintField As Short,
                               ByVal vintType As VariantType) As Object

        Return SqlFieldEx(vconData, vstrSql, vintField, vintType, Nothing)

    End Function

    ''' <summary>
    ''' Opens the connection if needed and runs the query through AdjustSQL. It returns Nothing when
    ''' the connection cannot be opened, so callers that cast the result must be ready for Nothing.
    ''' </summary>
    Friend Function SqlFieldEx(ByVal vconData As Data.Common.DbConnection,
                               ByVal vstrSql As String,
                               ByVal vintField As Short,
                               ByVal vintType As VariantType,
                               ByVal vobjTr As Data.Common.DbTransaction) As Object

        Dim blnAlreadyOpen As Boolean = False
        Dim objRes As Object = Nothing

        If apriConnessione(vconData, blnAlreadyOpen) Then
            objRes = EcDataObj.SqlField(vconData, AdjustSQL(vstrSql, vconData), vintField, vintType, vobjTr)
            ' The connection is closed here only if this call opened it and CanKeepOpen returns
            ' False. A connection that was already open stays open for its owner.
            If Not CanKeepOpen(vconData) AndAlso Not blnAlreadyOpen Then chiudiConnessione(vconData)
        End If

        Return objRes

    End Function

    ''' <summary>
    ''' Returns True when the connection is open, either because it already was or because this call
    ''' opened it. rblnAlreadyOpen tells the caller which case applied, so the caller knows whether
    ''' it must close the connection afterwards.
    ''' </summary>
    Friend Function apriConnessione(ByRef robjConnection As Data.Common.DbConnection,
                                    ByRef rblnAlreadyOpen As Boolean) As Boolean

        Dim blnError As Boolean = False
        Dim strMsg As String
        Dim strErr As String = ""

        ' An open connection is returned at once, without any further check.
        If robjConnection.State = ConnectionState.Open Then
            rblnAlreadyOpen = True
            Return True
        Else
            rblnAlreadyOpen = False
            ' For the SQL CE user database, which CanKeepOpen marks as not kept open, the open is
            ' retried in a loop because the file may briefly be in use.
            If Not CanKeepOpen(robjConnection) Then
                Dim zStart As Date = Now
                Do
                    Try
                        robjConnection.Open()
                        Exit Do
                    Catch ex As Exception
                        Threading.Thread.Sleep(200)
                        ' The loop waits 200 ms after each failed try, about five tries per
                        ' second. It stops once DateDiff counts more than 10 whole seconds since
                        ' zStart, which is roughly 11 seconds or about 55 tries. The last
                        ' exception message then goes into the timeout text.
                        If DateDiff(DateInterval.Second, zStart, Now()) > 10 Then
                            strErr = String.Format(My.Resources.strDbErrTimeout, ex.Message)
                            blnError = True
                            Exit Do
                        End If
                    End Try
                Loop
            Else
                ' Every other connection gets a single attempt, and its exception message is
                ' reported as it is.
                Try
                    robjConnection.Open()
                Catch ex As Exception
                    strErr = ex.Message
                    blnError = True
                End Try
            End If

            ' On failure the message names the connection's DataSource. Nothing is thrown, and the
            ' False return value is the only signal to the caller.
            If blnError Then
                strMsg = ECStringFormat(My.Resources.strDbErr02, robjConnection.DataSource, strErr) &
                         ECStringFormat("\n\n") &
                         ECStringFormat(My.Resources.strDbErrPaths, mstrArchUsPath)
                If Not mblnSilent Then
                    MsgBox(strMsg, MsgBoxStyle.Exclamation, My.Resources.strMsgboxTitle)
                End If
            End If

            Return Not blnError
        End If

    End Function

    ''' <summary>
    ''' Rewrites SQL only for OleDbConnections that use the SQL CE provider; any other connection
    ''' gets the text back unchanged. The replacements are plain text substitutions, each for
    ''' exactly three casings. For example, "SELECT Mid(Nome,1,2) FROM T WHERE Pagina Mod 2 = 0"
    ''' becomes "SELECT SUBSTRING(Nome,1,2) FROM T WHERE Pagina % 2 = 0". MOD is replaced only when
    ''' it has a space on both sides.
    ''' </summary>
    Private Function AdjustSQL(ByVal vstrSQL As String, ByVal vobjCnn As Data.Common.DbConnection) As String

        Dim strSQL As String = vstrSQL
        If TypeOf vobjCnn Is OleDb.OleDbConnection AndAlso
            CType(vobjCnn, OleDb.OleDbConnection).Provider = OLEDB_PROVIDER_SQLCE Then
            'SQLCE non supporta operatore MOD
            strSQL = strSQL.Replace(" MOD ", " % ").Replace(" mod ", " % ").Replace(" Mod ", " % ")
            'SQLCE non supporta la funzione INT
            strSQL = strSQL.Replace("INT(", "FLOOR(").Replace("int(", "FLOOR(").Replace("Int(", "FLOOR(")
            'SQLCE non supporta la funzione MID
            strSQL = strSQL.Replace("MID(", "SUBSTRING(").Replace("mid(", "SUBSTRING(").Replace("Mid(", "SUBSTRING(")
        End If

        Return strSQL

    End Function

    ''' <summary>
    ''' Opens the connection if needed, runs one command and closes it again under the same rule as
    ''' SqlFieldEx. The upgrade steps treat a non-empty return as an error.
    ''' </summary>
    Friend Function eseguiComandoSQL(ByVal vstrSql As String,
                                     ByVal vobjConnection As Data.Common.DbConnection) As String

        Dim strErr As String
        Dim blnAlreadyOpen As Boolean = False

        If apriConnessione(vobjConnection, blnAlreadyOpen) Then
            strErr = EcSqlExecEx(vobjConnection, vstrSql, 0)
            If Not CanKeepOpen(vobjConnection) AndAlso Not blnAlreadyOpen Then chiudiConnessione(vobjConnection)
            Return strErr
        End If

        ' Reached only when apriConnessione fails. A fixed non-empty text is returned so that
        ' callers testing Length > 0 see the failure.
        Return "eseguiComandoSQL error"

    End Function

    ''' <summary>
    ''' Runs with no transaction. This does not open or close the connection, so the caller must
    ''' make sure it is already open.
    ''' </summary>
    Friend Function EcSqlExecEx(ByRef rconDati As Data.Common.DbConnection,
                               ByVal vstrSql As String,
                               ByVal vlngAff As Int32) As String

        Return EcSqlExecEx(rconDati, vstrSql, vlngAff, Nothing)

    End Function

    ''' <summary>
    ''' Passes the statement through AdjustSQL before EcSqlExec, so the same SQL text works on ACE
    ''' and SQL CE connections.
    ''' </summary>
    Friend Function EcSqlExecEx(ByRef rconDati As Data.Common.DbConnection,
                               ByVal vstrSql As String,
                               ByVal vlngAff As Int32,
                               ByVal vTrans As Data.Common.DbTransaction) As String

        Return EcDataObj.EcSqlExec(rconDati, AdjustSQL(vstrSql, rconDati), vlngAff, vTrans)

    End Function

    ''' <summary>
    ''' Returns a forward-only reader, or Nothing when the connection cannot be opened. The caller
    ''' must pass the returned reader and the same rblnAlreadyOpen value to chiudiDataReader, which
    ''' decides whether the connection is closed.
    ''' </summary>
    Friend Function eseguiQuery(ByVal vstrSql As String,
                                ByRef robjConnection As Data.Common.DbConnection,
                                ByRef rblnAlreadyOpen As Boolean) As Data.Common.DbDataReader

        Dim drReader As Data.Common.DbDataReader = Nothing

        If apriConnessione(robjConnection, rblnAlreadyOpen) Then

            ' The result code is stored in the shared field mobjErrData, and any error text in
            ' mstrError, so the caller can inspect them after the call.
            mobjErrData = EcForwardOnly(drReader, AdjustSQL(vstrSql, robjConnection), robjConnection, mstrError)

            ' Only GenericError produces a message here; any other code is left to the caller to
            ' check through mobjErrData.
            If mobjErrData = eDataErr.GenericError Then
                If Not mblnSilent Then
                    MsgBox(My.Resources.strDbErr06 & vbNewLine & mstrError, MsgBoxStyle.Exclamation, My.Resources.strMsgboxTitle)
                End If
            End If

        End If

        Return drReader

    End Function

    ''' <summary>
    ''' Closes the reader first, discarding any error, and then closes the connection under the same
    ''' rule used by SqlFieldEx and eseguiComandoSQL.
    ''' </summary>
    Friend Sub chiudiDataReader(ByRef robjReader As Data.Common.DbDataReader,
                                ByRef robjConnection As Data.Common.DbConnection,
                                ByVal vblnAlreadyOpen As Boolean)

        Try
            If Not robjReader Is Nothing Then
                robjReader.Close()
            End If
        Catch ex As Exception

        End Try

        ' vblnAlreadyOpen must be the value that eseguiQuery returned, otherwise a connection
        ' owned by someone else could be closed.
        If Not CanKeepOpen(robjConnection) AndAlso Not vblnAlreadyOpen Then chiudiConnessione(robjConnection)

    End Sub

#End Region

    ''' <summary>
    ''' Turns Nothing and DBNull into an empty string; any other value is converted implicitly to
    ''' String.
    ''' </summary>
    Friend Function checkString(ByVal vstrStringa As Object) As String
        If vstrStringa Is Nothing OrElse vstrStringa Is DBNull.Value Then vstrStringa = String.Empty
        checkString = vstrStringa
    End Function

    ''' <summary>
    ''' True when a select can read the field. The upgrade steps add a field only when it is
    ''' missing, so a step that failed halfway can run again.
    ''' </summary>
    Friend Function EsisteCampo(ByVal vobjCnn As Data.Common.DbConnection, ByVal vstrTabella As String, ByVal vstrCampo As String) As Boolean
        Dim rs As Data.Common.DbDataReader = Nothing
        Dim strErr As String = ""
        ' The query selects no rows, so it only tests whether the column can be read. Only a
        ' ReadError result counts as missing, and any other code, GenericError included, counts as
        ' present. The statement goes straight to EcForwardOnly, without apriConnessione or
        ' AdjustSQL.
        Dim blnEsiste As Boolean = EcForwardOnly(rs, "SELECT " & vstrCampo & " FROM " & vstrTabella & " WHERE 1 = 0", vobjCnn, strErr) <> eDataErr.ReadError
        EcObjClose(rs)
        Return blnEsiste
    End Function

    ''' <summary>
    ''' Turns Nothing, DBNull and an empty string into 0; any other value is converted implicitly to
    ''' Integer.
    ''' </summary>
    Friend Function checkInt(ByVal vobjCampo As Object) As Integer
        If vobjCampo Is Nothing OrElse vobjCampo Is DBNull.Value OrElse vobjCampo.Equals(String.Empty) Then vobjCampo = 0
        checkInt = vobjCampo
    End Function

    ''' <summary>
    ''' Opens the ACE user database, upgrades it step by step and returns True only if the stored
    ''' version ends equal to DB_CURRENT_VERSION. Because the version is read again after each step,
    ''' a database at the oldest handled version passes through every following step in one call. A
    ''' step that fails leaves its starting version in place, so the later checks do not match and
    ''' the final comparison returns False.
    ''' </summary>
    Private Function CheckVersioneUS_ACE(Optional vblnShowError As Boolean = True) As Boolean

        Dim strVersioneDB As String = ""
        Dim strMsg As String
        Dim blnRet As Boolean = True

        ' apriConnessioneDB returns Nothing on any error, and that case skips every step and
        ' returns False.
        Dim objCnn As OleDb.OleDbConnection = CType(apriConnessioneDB(AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_ACE), OleDb.OleDbConnection)

        If objCnn Is Nothing Then
            blnRet = False
        Else

            ' The version is always read as a String from the first field of the Versione table.
            strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)

            ' The first two checks compare only the first three characters of the stored version,
            ' while the later checks compare the whole string.
            If strVersioneDB.Length >= 3 AndAlso strVersioneDB.Substring(0, 3) = DB_VERSION_27 Then
                'se è installato il database 2.7 procediamo all'aggiornamento alla versione 2.8
                blnRet = AggiornaDBUtenteAccess27to28()
                strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)
            End If

            If strVersioneDB.Length >= 3 AndAlso strVersioneDB.Substring(0, 3) = DB_VERSION_28 Then
                'se è installato il database 2.8 procediamo all'aggiornamento alla versione 2.9
                blnRet = AggiornaDBUtenteAccess28to29()
                strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)
            End If

            ' From this step on, the open connection is passed to the upgrade method, which runs
            ' its statements on it.
            If strVersioneDB = DB_VERSION_29 Then
                'se è installato il database 2.9 procediamo all'aggiornamento alla versione 2.10
                blnRet = AggiornaDBUtenteAccess29to2_10(objCnn)
                strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)
            End If

            If strVersioneDB = DB_VERSION_2_10 Then
                'se è installato il database 2.10 procediamo all'aggiornamento alla versione 2.11
                blnRet = AggiornaDBUtenteAccess2_10to2_11(objCnn)
                strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)
            End If

            If strVersioneDB = DB_VERSION_2_11 Then
                'se è installato il database 2.11 procediamo all'aggiornamento alla versione 2.12
                blnRet = AggiornaDBUtenteAccess2_11to2_12(objCnn)
                strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)
            End If

            If strVersioneDB = DB_VERSION_2_12 Then
                'se è installato il database 2.12 procediamo all'aggiornamento alla versione 2.13
                blnRet = AggiornaDBUtenteAccess2_12to2_13(objCnn)
                strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)
            End If

            If strVersioneDB = DB_VERSION_2_13 Then
                'se è installato il database 2.13 procediamo all'aggiornamento alla versione 2.14
                blnRet = AggiornaDBUtenteAccess2_13to2_14(objCnn)
                strVersioneDB = CType(SqlFieldEx(objCnn, "SELECT Versione FROM Versione", 0, VariantType.String), String)
            End If

            ' blnRet from the last step that ran is overwritten by this check, so the final stored
            ' version alone decides the result. vblnShowError and mblnSilent must both allow it
            ' before a message is shown.
            If strVersioneDB <> DB_CURRENT_VERSION Then
                If vblnShowError Then
                    strMsg = ECStringFormat(My.Resources.strDbErr04, DB_VERSION_27, strVersioneDB) &
                             ECStringFormat("\n\n") &
                             ECStringFormat(My.Resources.strDbErrPaths, mstrArchUsPath)
                    If Not mblnSilent Then
                        MsgBox(strMsg, MsgBoxStyle.Exclamation, My.Resources.strMsgboxTitle)
                    End If
                End If
                blnRet = False
            End If

        End If

        ' The connection opened at the start is closed on every path, including after a failed
        ' upgrade.
        EcDataObj.EcObjClose(objCnn)

        Return blnRet

    End Function

    ''' <summary>
    ''' Adds LuogoIscrAlboArtigiani and NumIscrAlboArtigiani to PAGINE2900 and TelefonoCell to
    ''' DATI2901, then sets 2.14. Any error ends the step with False. A field that a select can
    ''' already read is not added again.
    ''' </summary>
    Private Function AggiornaDBUtenteAccess2_13to2_14(vobjCnn As OleDb.OleDbConnection) As Boolean

        Dim strSql As String
        Dim strErr As String = ""

        'Applichiamo le modifiche al database US
        Try

            strSql = "ALTER TABLE PAGINE2900 ADD COLUMN LuogoIscrAlboArtigiani TEXT(200)"

            If Not EsisteCampo(vobjCnn, "PAGINE2900", "LuogoIscrAlboArtigiani") Then
                strErr = eseguiComandoSQL(strSql, vobjCnn)
                ' eseguiComandoSQL also returns non-empty text when it cannot open the connection,
                ' so that case ends the step as well.
                If strErr.Length > 0 Then Throw New Exception(strErr)
            End If

            strSql = "ALTER TABLE PAGINE2900 ADD COLUMN NumIscrAlboArtigiani TEXT(100)"

            If Not EsisteCampo(vobjCnn, "PAGINE2900", "NumIscrAlboArtigiani") Then
                strErr = eseguiComandoSQL(strSql, vobjCnn)
                If strErr.Length > 0 Then Throw New Exception(strErr)
            End If

            strSql = "ALTER TABLE DATI2901 ADD COLUMN TelefonoCell TEXT(50)"
            If Not EsisteCampo(vobjCnn, "DATI2901", "TelefonoCell") Then
                strErr = EcSqlExec(vobjCnn, strSql)
                If strErr.Length > 0 Then Throw New Exception(strErr)
            End If

            ' The version is written last, so a failure in any earlier ALTER leaves 2.13 in place
            ' and the next run adds the fields that are still missing.
            strErr = eseguiComandoSQL("UPDATE Versione SET Versione = '2.14'", vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

        Catch ex As Exception
            ' Any exception, including ones thrown by the helpers, is turned into False and the
            ' message is dropped. The caller only sees that the version did not advance.
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Every statement here throws on error, so the first failing ALTER ends the step with False
    ''' and leaves 2.12 recorded. A field that a select can already read is not added again.
    ''' </summary>
    Private Function AggiornaDBUtenteAccess2_12to2_13(vobjCnn As OleDb.OleDbConnection) As Boolean

        Dim strSql As String
        Dim strErr As String = ""

        'Applichiamo le modifiche al database US
        Try

            'enh #138 campo TipoDittaAltro per la pagina 1
            strSql = "ALTER TABLE PAGINE2900 ADD COLUMN TipoDittaAltro TEXT(100)"

            If Not EsisteCampo(vobjCnn, "PAGINE2900", "TipoDittaAltro") Then
                strErr = EcSqlExec(vobjCnn, strSql)
                If strErr.Length > 0 Then Throw New Exception(strErr)
            End If

            'enh #64 campo TipoAlbo & CodiceFiscale per la pagina 2
            strSql = "ALTER TABLE DATI2901 ADD COLUMN TipoAlbo INTEGER"

            If Not EsisteCampo(vobjCnn, "DATI2901", "TipoAlbo") Then
                strErr = EcSqlExec(vobjCnn, strSql)
                If strErr.Length > 0 Then Throw New Exception(strErr)
            End If
            strSql = "ALTER TABLE DATI2901 ADD COLUMN CodiceFiscale TEXT(20)"

            If Not EsisteCampo(vobjCnn, "DATI2901", "CodiceFiscale") Then
                strErr = EcSqlExec(vobjCnn, strSql)
                If strErr.Length > 0 Then Throw New Exception(strErr)
            End If

            'enh #159 campo Descrizione01 per le immagini della pagina Corsi
            strSql = "ALTER TABLE IMMAGINI2203 ADD COLUMN Descrizione01 TEXT(255)"
            If Not EsisteCampo(vobjCnn, "IMMAGINI2203", "Descrizione01") Then
                strErr = EcSqlExec(vobjCnn, strSql)
                If strErr.Length > 0 Then Throw New Exception(strErr)
            End If

            ' The version is written only after every ALTER above has run, so a failure leaves
            ' 2.12 and the next run retries only the missing fields.
            strErr = eseguiComandoSQL("UPDATE Versione SET Versione = '2.13'", vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Repairs Impiego values in PAGINE600, creates three related tables in the user database, adds
    ''' two fields to the PAGINE table of two other data files through DAO, updates fuel data, and
    ''' finally sets 2.12. Exceptions from the helpers or from DAO end the step with False and leave
    ''' the version at 2.11.
    ''' </summary>
    Private Function AggiornaDBUtenteAccess2_11to2_12(vobjCnn As OleDb.OleDbConnection) As Boolean

        Dim strSql As String
        Dim strErr As String = ""
        Dim objCreaDB As New DBEngine()
        Dim objTable As TableDef

        'Applichiamo le modifiche al database US
        Try

            'Aggiorniamo i dati corrotti all'interno della tabella PAGINE600 relative alle pompe di calore
            'impostando un impiego generico (buona_esec, cod=15)
            UpdateImpieghiPompe2_11to2_12(vobjCnn)

            'Creiamo le tabelle PAGINE3100 e DATI3101 per il database US (Bruciatori)
            'enh #81(09/11/2016)
            'enh #169 (30/09/2020)
            strSql = "CREATE TABLE PAGINE3100 (" &
                        "[Pagina] INTEGER CONSTRAINT PKID PRIMARY KEY," &
                        "[IDMarca] INTEGER, " &
                        "[Serie] TEXT(255), " &
                        "[Servizio] INTEGER, " &
                        "[TipoPompa] INTEGER, " &
                        "[ModoFunz] INTEGER, " &
                        "[Combustibile] INTEGER, " &
                        "[TipoSorgenteFredda] INTEGER, " &
                        "[TipoSorgenteCalda] INTEGER, " &
                        "[UltimoAggiornamento] TEXT(20), " &
                        "[PathFileIMG] TEXT(255), " &
                        "[Scheda] TEXT(255), " &
                        "[Impiego] INTEGER, " &
                        "[NoteCombustibili] TEXT(50), " &
                        "[CombustMain] INTEGER" &
                     ")"

            ' PAGINE3100 must be created first, because DATI3101 declares a cascading foreign key
            ' on it.
            strErr = EcSqlExec(vobjCnn, strSql)
            If strErr.Length > 0 Then
            End If

            ' DATI3101 rows reference PAGINE3100 by Pagina, and updates and deletes cascade to
            ' them.
            strSql = "CREATE TABLE DATI3101 ([Codice] INTEGER CONSTRAINT PKID PRIMARY KEY,[Pagina] INTEGER, [Modello] TEXT(255), [TempCutOffMinFredda] FLOAT, [TempCutOffMaxFredda] FLOAT, [TempCutOffMinCalda] FLOAT, [TempCutOffMaxCalda] FLOAT, [COP] FLOAT, [GUE] FLOAT, [Pu] FLOAT, [EER] FLOAT, [PotFrig] FLOAT, [PotElettrAuxRisc] FLOAT, [PotElettrAuxRaffr] FLOAT, [Fmin] FLOAT, [CdElettr] FLOAT, [CcElettr] FLOAT, [CdNonElettr] FLOAT,[Note] MEMO, [Certificazione] TEXT(255), [Prezzo] TEXT(50), [PathFileIMG] TEXT(255), [FuoriProduzione] SMALLINT, [Ambienti] SMALLINT,[AltroAmbiente] TEXT(255), [Norme] TEXT(255), [Scheda] TEXT(255), [Costo] TEXT(255), [EditFattCorr] bit, [FattCorr00] float, [FattCorr01] float, [FattCorr02] float, [FattCorr03] float, [FattCorr04] float, [FattCorr05] float, [FattCorr06] float,[FattCorr07] float, [FattCorr08] float, [FattCorr09] float, [FattCorr10] float, [EditAllFattCorr] bit, [FattCrMin] float NULL, [EditFattCrMin] bit NULL,[PrestEER100] float NULL, [PrestEER75] float NULL, [PrestEER50] float NULL, [PrestEER25] float NULL, [PrestEER20] float NULL, [PrestEER15] float NULL,[PrestEER10] float NULL, [PrestEER5] float NULL, [PrestEER2] float NULL, [PrestEER1] float NULL, [EditPrestEER20] bit NULL, [EditPrestEER15] bit NULL,[EditPrestEER10] bit NULL, [EditPrestEER5] bit NULL, [EditPrestEER2] bit NULL, [EditPrestEER1] bit NULL,[MetodoCalcolo] tinyint NULL, [TempSorgFredda] float NULL, [TempSorgCalda] float NULL,[SCOP_average] float null, [SCOP_warmer] float null, [SCOP_colder] float null, [SEER] float null, [CodPompa] integer null, [Kv] float null, [DpKv] float null, [PortKv] float null, [TempGeneratore] float null,CONSTRAINT FKID_PAGINE3100 FOREIGN KEY ([Pagina]) REFERENCES PAGINE3100 ([Pagina]) ON UPDATE CASCADE ON DELETE CASCADE)"

            strErr = EcSqlExec(vobjCnn, strSql)
            If strErr.Length > 0 Then
            End If

            'Creiamo la tabella CONDRIF3102 per il database US (Pompe calore/Bruciatori)
            strSql = "CREATE TABLE CONDRIF3102 ([Codice] INTEGER CONSTRAINT PKID PRIMARY KEY, [Pagina] INTEGER, [Pu] FLOAT, [COP_GUE] FLOAT, [TempSorgFredda] FLOAT, [TempSorgCalda] FLOAT, CONSTRAINT FKID_DATI3101 FOREIGN KEY ([Pagina]) REFERENCES DATI3101 ([Codice]) ON UPDATE CASCADE ON DELETE CASCADE)"

            ' CONDRIF3102 links its Pagina column to DATI3101.Codice and not to a page table, so
            ' it can only be created after DATI3101.
            strErr = EcSqlExec(vobjCnn, strSql)
            If strErr.Length > 0 Then
            End If

            'Aggiorniamo il database Bruciatori
            'enh #128(04/02/2018)
            'enh #169 (30/09/2020)
            Dim objBrucDB As Database = objCreaDB.OpenDatabase(AddSlash(mstrArchUsPath) & "ECBruciatori.dat",
                                                             False, False, ";pwd=YOUR_DB_PASSWORD")

            ' Both data files are opened through DAO in shared, writable mode, and each PAGINE
            ' table gets the two fields through AddField.
            objTable = objBrucDB.TableDefs("PAGINE")
            AddField(objTable, "Combustibile", DataTypeEnum.dbLong, 0, 0)
            AddField(objTable, "CombustMain", DataTypeEnum.dbLong, 0, 0)
            objTable = Nothing
            objBrucDB.Close()

            'Aggiorniamo il database Generatori
            'enh #128(04/02/2018)
            'enh #169 (30/09/2020)
            Dim objGeneDB As Database = objCreaDB.OpenDatabase(AddSlash(mstrArchUsPath) & "ECGeneratori.dat",
                                                             False, False, ";pwd=YOUR_DB_PASSWORD")

            objTable = objGeneDB.TableDefs("PAGINE")
            AddField(objTable, "Combustibile", DataTypeEnum.dbLong, 0, 0)
            AddField(objTable, "CombustMain", DataTypeEnum.dbLong, 0, 0)
            objTable = Nothing
            objGeneDB.Close()

            'enh #128(04/02/2018)
            UpdateCombustibili2_11to2_12(vobjCnn)

            ' The version is updated only after the other data files and the fuel data have been
            ' changed.
            strErr = eseguiComandoSQL("UPDATE Versione SET Versione = '2.12'", vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Gives every PAGINE600 row whose Impiego is 0 or NULL the value 15. If the count is 0, no
    ''' update is run. It throws on a failed update, which ends the calling step with False.
    ''' </summary>
    Private Sub UpdateImpieghiPompe2_11to2_12(ByVal vobjCnn As Data.Common.DbConnection)

        'Verifichiamo se ci sono record relativi alle pompe di calore senza impiego impostato
        Dim intCnt As Integer = CType(SqlFieldEx(vobjCnn, "SELECT Count (Pagina) FROM PAGINE600 WHERE Impiego=0 OR Impiego IS NULL", 0, VariantType.String), Integer)

        'Se si allora procediamo ad aggiornare l'impiego generico
        If intCnt > 0 Then
            Dim strErr = eseguiComandoSQL("UPDATE PAGINE600 SET Impiego = 15 WHERE Impiego=0 OR Impiego IS NULL", vobjCnn)
            If strErr.Length > 0 Then Throw New Exception(strErr)
        End If

    End Sub

    ''' <summary>
    ''' Updates reducer data in PAGINE500, creates the company tables PAGINE2900 and DATI2901 and
    ''' the tables PAGINE3000 and DATI3001, then sets 2.11. Only a failed version update, or an
    ''' exception from a helper, returns False.
    ''' </summary>
    Private Function AggiornaDBUtenteAccess2_10to2_11(vobjCnn As OleDb.OleDbConnection) As Boolean

        Dim strSql As String
        Dim strErr As String = ""

        'Applichiamo le modifiche al database US
        Try

            'Aggiorniamo i dati nella tabella PAGINE500 relativi ai Riduttori
            UpdateRiduttori2_10to2_11(vobjCnn)

            'Creiamo le tabelle PAGINE2900 e DATI2901 per il database US (Ditte)
            'e le tabelle PAGINE3000 e DATI3001 per il database US (Condensazione)
            'enh #82(25/11/2016)
            strSql = "CREATE TABLE PAGINE2900 ([Pagina] INTEGER CONSTRAINT PKID PRIMARY KEY," &
                        "[NomeDitta] TEXT(200), " &
                        "[TipoDitta] INTEGER, " &
                        "[Indirizzo] TEXT(200), " &
                        "[NumCivico] TEXT(50), " &
                        "[CAP] TEXT(10), " &
                        "[Comune] TEXT(200), " &
                        "[Provincia] TEXT(100), " &
                        "[Telefono] TEXT(50), " &
                        "[Fax] TEXT(50), " &
                        "[Email] TEXT(100), " &
                        "[PEC] TEXT(100), " &
                        "[SitoWeb] TEXT(100), " &
                        "[PartIVA] TEXT(50), " &
                        "[LuogoIscrRegImprese] TEXT(200), " &
                        "[NumIscrRegImprese] TEXT(100), " &
                        "[Settore] INTEGER, " &
                        "[Note] MEMO, " &
                        "[UltimoAggiornamento] TEXT(20), " &
                        "[PathFileIMG] TEXT(255)" &
                     ")"

            ' PAGINE2900 comes before DATI2901, whose foreign key on Pagina cascades updates and
            ' deletes from it.
            strErr = Valvano.EcDataObj.EcSqlExec(vobjCnn, strSql)
            If strErr.Length > 0 Then
            End If

            strSql = "CREATE TABLE DATI2901 ([Codice] INTEGER CONSTRAINT PKID PRIMARY KEY," &
                        "[Pagina] INTEGER, " &
                        "[Cognome] TEXT(100), " &
                        "[Nome] TEXT(100), " &
                        "[Titolo] TEXT(100), " &
                        "[OrdineAlbo] TEXT(100), " &
                        "[ProvinciaAlbo] TEXT(100), " &
                        "[NumeroAlbo] TEXT(100), " &
                        "[Indirizzo] TEXT(200), " &
                        "[NumCivico] TEXT(50), " &
                        "[CAP] TEXT(10), " &
                        "[Comune] TEXT(200), " &
                        "[Provincia] TEXT(100), " &
                        "[Telefono] TEXT(50), " &
                        "[Fax] TEXT(50), " &
                        "[Email] TEXT(100), " &
                        "[PEC] TEXT(100), " &
                        "[Qualifica] TEXT(100), " &
                        "[Settore] INTEGER, " &
                        "[NumIscrL818] TEXT(100), " &
                        "[Note] MEMO, " &
                        "CONSTRAINT FKID_PAGINE2900 FOREIGN KEY ([Pagina]) REFERENCES PAGINE2900 ([Pagina]) ON UPDATE CASCADE ON DELETE CASCADE" &
                     ")"

            strErr = EcSqlExec(vobjCnn, strSql)
            If strErr.Length > 0 Then
            End If

            'enh #83(14/12/2016) (09/02/2018)
            strSql = "CREATE TABLE PAGINE3000 ([Pagina] INTEGER CONSTRAINT PKID PRIMARY KEY," &
                        "[IDMarca] INTEGER, " &
                        "[Descrizione] TEXT(255), " &
                        "[AnnoProduzione] SMALLINT, " &
                        "[UltimoAggiornamento] TEXT(20), " &
                        "[PathFileIMG] TEXT(255), " &
                        "[Scheda] TEXT(255), " &
                        "[Impiego] INTEGER" &
                     ")"

            strErr = EcSqlExec(vobjCnn, strSql)
            If strErr.Length > 0 Then
            End If

            'enh #83(14/12/2016)
            strSql = "CREATE TABLE DATI3001 ([Codice] INTEGER CONSTRAINT PKID PRIMARY KEY," &
                        "[Pagina] INTEGER, " &
                        "[Serie] TEXT(255), " &
                        "[Modello] TEXT(255), " &
                        "[ClasseReaz] TEXT(20), " &
                        "[CodOmologazione] TEXT(50)," &
                        "[Note] MEMO, " &
                        "[Certificazione] TEXT(255), " &
                        "[Prezzo] TEXT(50), " &
                        "[PathFileIMG] TEXT(255), " &
                        "[FuoriProduzione] SMALLINT, " &
                        "[Ambienti] SMALLINT," &
                        "[AltroAmbiente] TEXT(255), " &
                        "[Norme] TEXT(255), " &
                        "[Scheda] TEXT(255), " &
                        "[Costo] TEXT(255), " &
                        "[NumCertif] TEXT(100), " &
                        "[ClasseResist] INTEGER, " &
                        "CONSTRAINT FKID_PAGINE3000 FOREIGN KEY ([Pagina]) REFERENCES PAGINE3000 ([Pagina]) ON UPDATE CASCADE ON DELETE CASCADE" &
                     ")"

            strErr = EcSqlExec(vobjCnn, strSql)
            If strErr.Length > 0 Then
            End If

            ' Unlike the later steps, this writes the version with EcSqlExec directly, without
            ' apriConnessione, so it relies on the connection CheckVersioneUS_ACE already opened.
            strErr = EcSqlExec(vobjCnn, "UPDATE Versione SET Versione = '2.11'")
            If strErr.Length > 0 Then Throw New Exception(strErr)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function
#End Region

End Class

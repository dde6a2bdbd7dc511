' Copies a user's archive tables from the Access (ACE) database into the SQL CE database in the
' same folder, then upgrades the SQL CE schema. ArchiviAccess2SqlCe drives the whole run. It
' resolves the folder into mstrArchUsPath, checks the SQL CE version and backs the file up. It
' opens SQL CE through EcDatabaseWithRetries and calls AggiornaLinks, which reads the same
' mstrArchUsPath, to rebuild the Access linked tables before any data is read. Each table is then
' emptied on the SQL CE side and refilled row by row. Every failure ends in a MsgBox unless
' mblnSilent is set.
Imports Valvano.EcSystem
Imports Valvano.EcDataObj
Imports Valvano.EcFunctions
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Order matters: backup, version checks, relinking, then the copy, and finally the 2.14→2.15
    ''' upgrade. Any failed step clears blnOk so the later steps are skipped. Errors thrown inside
    ''' are caught at the end and only reported; nothing is returned to the caller.
    ''' </summary>
    Private Sub ArchiviAccess2SqlCe()
        Dim strFileNameOldDB As String
        Dim strFileNameNewDB As String
        Dim rs As OleDbDataReader = Nothing
        Dim conOld As OleDbConnection
        Dim conNew As OleDbConnection
        Dim strCampi As String
        Dim strValori As String
        Dim intCount As Integer
        Dim intLoop1 As Integer
        Dim strVersione As String
        Dim rsNew As OleDbDataReader = Nothing
        Dim blnOk As Boolean
        Dim strTmp As String

        Try
            ' Index 0 of CommandLineArgs is the first argument, so a folder is taken from the
            ' command line only when at least two arguments are given. Otherwise it comes from the
            ' INI entry plus the user-archive subfolder.
            If My.Application.CommandLineArgs.Count > 1 Then
                mstrArchUsPath = My.Application.CommandLineArgs.Item(1)
            Else
                mstrArchUsPath = AddSlash(IniGetPath(ECARCH_INI_NAME, "ARCHDITTEUT", "") & ECARCH_US_FOLDER)
            End If
            ' An empty path is checked before Directory.Exists. AddSlash on an empty INI value
            ' plus the folder constant may still produce a non-empty relative path, which then
            ' fails the existence test.
            If mstrArchUsPath.Length = 0 Then
                If Not mblnSilent Then MsgBox("Errore: path archivi utente non valido o non specificato")
                Exit Sub
            ElseIf Not IO.Directory.Exists(mstrArchUsPath) Then
                If Not mblnSilent Then MsgBox("Errore: path archivi utente non valido (" & mstrArchUsPath & ")")
                Exit Sub
            End If
            ' Both database files are expected side by side in the same user-archive folder.
            strFileNameOldDB = AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_ACE
            strFileNameNewDB = AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_SQLCE
            blnOk = True
            ' The SQL CE file must already exist; this routine fills it but never creates it.
            If IO.File.Exists(strFileNameNewDB) Then
                strVersione = GetVersioneUS_SQLCE()
                ' An empty version string means the version could not be read. Only the versions
                ' listed below are migrated; any other version falls through silently with blnOk
                ' still True.
                If strVersione = "" Then
                    If Not mblnSilent Then MsgBox("Errore nella lettura della versione dell'archivio utente SQLCE")
                    blnOk = False
                ElseIf _
                    strVersione = DB_VERSION_2_10 OrElse strVersione = DB_VERSION_2_11 OrElse strVersione = DB_VERSION_2_12 OrElse _
                    strVersione = DB_VERSION_2_13 OrElse strVersione = DB_VERSION_2_14 Then
                    ' The backup name appends year, month, day, hour, minute and second
                    ' (yyyyMMddHHmmss) plus ".bak" to the SQL CE file name. Overwrite is True, so
                    ' two runs in the same second replace the earlier copy. A copy failure usually
                    ' means the file is locked, and it stops the migration.
                    Try
                        IO.File.Copy(strFileNameNewDB, strFileNameNewDB & "." & Now.Year.ToString("0000") & _
                                     Now.Month.ToString("00") & Now.Day.ToString("00") & Now.Hour.ToString("00") & _
                                     Now.Minute.ToString("00") & Now.Second.ToString("00") & ".bak", True)
                    Catch exc As Exception
                        If Not mblnSilent Then MsgBox("Errore copia di backup archivio utente, verificare che non sia in uso da qualcuno: " & exc.Message)
                        blnOk = False
                    End Try
                    If blnOk Then
                        ' The True argument is passed unchanged; only the Boolean result is used
                        ' to gate the rest.
                        blnOk = CheckVersioneUS_SQLCE(True)
                        If blnOk Then
                            conNew = New OleDbConnection
                            strTmp = ""
                            ' Only eDataErr.ReadError aborts here. Because the helper keeps
                            ' retrying for about ten seconds, a file briefly held by another
                            ' process does not fail at once.
                            If EcDatabaseWithRetries(conNew, OLEDB_PROVIDER_SQLCE, strFileNameNewDB, "", DB_PASSWORD, strTmp) = eDataErr.ReadError Then
                                Throw New Exception("Errore apertura db SQLCE (" & strFileNameNewDB & "): " & strTmp)
                            End If
                            ' With no Access file there is nothing to import, and control goes
                            ' straight to the schema upgrade at the end.
                            If IO.File.Exists(strFileNameOldDB) Then
                                ' False skips the validity probe, so the links are always deleted
                                ' and recreated before the copy. The tables read below then point
                                ' at the current .dat files.
                                blnOk = AggiornaLinks(False)
                                If blnOk Then
                                    blnOk = CheckVersioneUS_ACE(True)
                                    If blnOk Then
                                        conOld = New OleDbConnection
                                        Try
                                            ' Unlike the SQL CE connection, the Access file is
                                            ' opened in a single attempt.
                                            If EcDatabase(conOld, OLEDB_PROVIDER_ACE, strFileNameOldDB, "", DB_PASSWORD, strTmp) = eDataErr.ReadError Then
                                                Throw New Exception("Errore apertura db Access (" & strFileNameOldDB & "): " & strTmp)
                                            End If
                                            ' Each table listed in astrTables is copied by the
                                            ' same name, so the name must exist in both databases.
                                            For intLoop1 = astrTables.GetLowerBound(0) To astrTables.GetUpperBound(0)
                                                If EcForwardOnly(rs, "SELECT * FROM [" & astrTables(intLoop1) & "]", conOld, strTmp) = eDataErr.ReadError Then
                                                    Throw New Exception("Errore lettura dati db Access (" & strFileNameOldDB & "): " & strTmp)
                                                End If
                                                ' The destination table is emptied first, so running
                                                ' the migration again replaces the rows instead of
                                                ' duplicating them. If the DELETE fails, the whole
                                                ' copy is abandoned.
                                                strTmp = EcSqlExec(conNew, "DELETE FROM [" & astrTables(intLoop1) & "]", 0)
                                                If strTmp.Length > 0 Then
                                                    Throw New Exception("Errore cancellazione dati db SQLCE (" & strFileNameNewDB & "): " & strTmp)
                                                End If
                                                ' For each source row, a bracketed column list and a
                                                ' matching value list are built in the same field
                                                ' order. Columns are therefore matched by name, not
                                                ' by position in the destination.
                                                Do While rs.Read
                                                    strCampi = ""
                                                    strValori = ""
                                                    For intCount = 0 To rs.FieldCount - 1
                                                        strCampi = strCampi & "[" & rs.GetName(intCount) & "], "
                                                        ' Text longer than MEMO_FIELD_MAX_LEN is cut to that
                                                        ' length before formatting. With a limit of L, a
                                                        ' value of L+3 characters keeps its first L. NULLs
                                                        ' and non-string values go through SqlFormatField
                                                        ' with VariantType.Empty.
                                                        If Not rs.IsDBNull(intCount) AndAlso TypeOf rs.Item(intCount) Is String AndAlso rs.GetString(intCount).Length > MEMO_FIELD_MAX_LEN Then
                                                            strValori = strValori & SqlFormatField(rs.GetString(intCount).Substring(0, MEMO_FIELD_MAX_LEN), VariantType.String) & ", "
                                                        Else
                                                            strValori = strValori & SqlFormatField(rs.Item(intCount), VariantType.Empty) & ", "
                                                        End If
                                                    Next
                                                    ' Each entry was appended with ", ". Trimming the
                                                    ' space first and then the comma turns "[A], [B], "
                                                    ' into "[A], [B]".
                                                    strCampi = strCampi.TrimEnd()
                                                    strCampi = strCampi.TrimEnd(","c)
                                                    strValori = strValori.TrimEnd()
                                                    strValori = strValori.TrimEnd(","c)
                                                    strTmp = EcSqlExec(conNew, "INSERT INTO [" & astrTables(intLoop1) & "] (" & strCampi & ") VALUES (" & strValori & ")", 1)
                                                    'eventuali errori di inserimento vengono ignorati
                                                Loop
                                                ' The reader is closed before the next table reuses
                                                ' rs.
                                                EcObjClose(rs)
                                            Next
                                            ' After all tables are copied, a DITTE0 row with code
                                            ' ID_DITTA_DUMMY is added if missing, so rows that
                                            ' reference it keep referential integrity. The COUNT
                                            ' comes back as a string and CInt converts it.
                                            If CInt(SqlField(conNew, String.Format("SELECT COUNT(Codice) FROM DITTE0 WHERE Codice = {0}", SqlFormatField(ID_DITTA_DUMMY, VariantType.Integer)), 0, VariantType.String)) = 0 Then
                                                ' The doubled apostrophe escapes the quote inside
                                                ' the SQL string literal.
                                                Dim strSqlDitta As String = String.Format("INSERT INTO DITTE0 (Codice, Ditta) VALUES ({0}, '{1}')", SqlFormatField(ID_DITTA_DUMMY, VariantType.Integer), "ditta fittizia, serve per l''integrità referenziale: NON CANCELLARE!!!")
                                                strTmp = EcSqlExec(conNew, strSqlDitta, 1)
                                                If strTmp.Length > 0 Then
                                                    Throw New Exception("Errore inserimento ditta -1 db SQLCE (" & strFileNameNewDB & "): " & strTmp)
                                                End If
                                            End If

                                        Catch exc As Exception
                                            If Not mblnSilent Then MsgBox(exc.Message)
                                            EcObjClose(rs)
                                            blnOk = False
                                        End Try
                                        ' The Access connection is closed whether the copy
                                        ' succeeded or not.
                                        EcObjClose(conOld)
                                    Else
                                        ' Reached when CheckVersioneUS_ACE returns False; blnOk is
                                        ' already False here.
                                        If Not mblnSilent Then MsgBox("Errore di conversione archivio utente Access in " & strFileNameOldDB)
                                    End If
                                Else
                                    If Not mblnSilent Then MsgBox("Errore aggiornamento links archivio utente Access in " & strFileNameOldDB)
                                End If
                            End If
                            ' The SQL CE schema upgrade runs in two cases: after a successful
                            ' import, or when no Access file existed. It reuses the open SQL CE
                            ' connection before that connection is closed.
                            If blnOk Then
                                blnOk = AggiornaDBUtenteSqlCe2_14to2_15(conNew)
                            End If
                            EcObjClose(conNew)
                        Else
                            If Not mblnSilent Then MsgBox("Errore di conversione archivio utente SQLCE in " & strFileNameNewDB)
                        End If
                    End If
                End If
            ElseIf Not mblnSilent Then
                MsgBox("Errore: archivio utente SQLCE non trovato in " & strFileNameNewDB)
            End If

        Catch exc As Exception
            If Not mblnSilent Then MsgBox("MiroTro ACE2SQLCE error: " & exc.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calls EcDatabase every 200 ms until it returns eDataErr.Nop or more than 10 whole seconds
    ''' have passed. DateDiff counts seconds, so attempts can continue until the elapsed time
    ''' reaches 11 seconds. Both the code and rstrMsg returned are from the last attempt. For
    ''' example, if the first two attempts fail and the third succeeds, the result is Nop after
    ''' about 400 ms.
    ''' </summary>
    Private Function EcDatabaseWithRetries(ByRef rconDati As OleDb.OleDbConnection, vstrProvider As String,
                                           vstrDataSource As String, vstrUser As String, vstrPassword As String,
                                           ByRef rstrMsg As String) As eDataErr
        Dim rc As eDataErr
        Dim dteStart As Date

        ' The start time is taken once, so the total budget covers all attempts, including their
        ' own opening time.
        dteStart = Now
        Do
            rc = EcDatabase(rconDati, vstrProvider, vstrDataSource, vstrUser, vstrPassword, rstrMsg)
            If rc = eDataErr.Nop Then
                Exit Do
            End If
            Threading.Thread.Sleep(200)
        Loop While DateDiff(DateInterval.Second, dteStart, Now) <= 10
        Return rc
    End Function

    ''' <summary>
    ''' Recreates, through DAO, the linked tables inside the Access user archive. Each link points
    ''' to a table in a per-category ECxxx.dat file in the same folder. Returns False if the folder
    ''' or file is missing or if any DAO step throws. It returns True when the validity probe finds
    ''' the links working and nothing is rebuilt.
    ''' </summary>
    Private Function AggiornaLinks(vblnCheckValidity As Boolean) As Boolean
        ' astrTabelle and astrOpere are parallel arrays of 26 entries each, paired by index. For
        ' example, index 2 pairs "Isolanti" with "5" and produces PAGINE500, DATI501 and
        ' SPESSORI502, all linked into ECIsolanti.dat. Adding a category means adding to both
        ' arrays at the same position.
        Dim astrTabelle() As String = {"Bruciatori", "Generatori", "Isolanti", "Materiali", "Pannelli", "PannFotoVol", "PannSol", "Pompe", "Refrigeratori", "Strutture", "Tubazioni",
            "Vari", "Idranti", "Sprinkler", "Valvole", "Radiatori", "Ventilconv", "Collettori", "CompL46", "ValvIntercett", "ValvSicurezza", "Scambiatori", "Uta", "VasiChiusi", "CompCentr", "Riduttori"}
        Dim astrOpere() As String = {"2", "3", "5", "22", "21", "24", "25", "6", "8", "23", "17", "16", "27", "26", "15", "7", "14", "1", "19", "12", "13", "9", "10", "11", "4", "20"}
        Dim rs As OleDbDataReader = Nothing
        Dim DBA As Microsoft.Office.Interop.Access.Dao.DBEngine
        Dim dbaDatabase As Microsoft.Office.Interop.Access.Dao.Database
        Dim tdfTableDef As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim intLoop1 As Integer
        Dim strTabellaUtente As String
        Dim strSorgente As String
        Dim strTabellaLink As String
        Dim strRotoli As String
        Dim conArchUte As OleDbConnection
        Dim blnOk As Boolean
        Dim strTmp As String

        AggiornaLinks = True
        strSorgente = ""
        strTabellaLink = ""
        strRotoli = ""

        ' The DAO engine is created before the folder and file checks, even on the paths that
        ' return False.
        DBA = New Microsoft.Office.Interop.Access.Dao.DBEngine
        If IO.Directory.Exists(mstrArchUsPath) Then
            If IO.File.Exists(AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_ACE) Then
                Try
                    If vblnCheckValidity Then
                        strTmp = ""
                        blnOk = False
                        conArchUte = New OleDbConnection
                        ' Probe mode: the links count as broken if any of three linked tables
                        ' (DITTE0, PAGINE1600, FLUIDI2002) returns ReadError. Only then is blnOk
                        ' set and a relink done. If the Access file itself cannot be opened, no
                        ' relink happens, yet the function still returns True; the message is left
                        ' in mstrError.
                        If EcDatabase(conArchUte, OLEDB_PROVIDER_ACE, AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_ACE, "", DB_PASSWORD, mstrError) <> eDataErr.ReadError Then
                            If EcForwardOnly(rs, "SELECT Codice FROM DITTE0 WHERE Codice = 0", conArchUte, strTmp) = eDataErr.ReadError Then blnOk = True
                            EcObjClose(rs)
                            If Not blnOk Then
                                If EcForwardOnly(rs, "SELECT Pagina FROM PAGINE1600 WHERE Pagina = 0", conArchUte, strTmp) = eDataErr.ReadError Then blnOk = True
                                EcObjClose(rs)
                            End If
                            If Not blnOk Then
                                If EcForwardOnly(rs, "SELECT Codice FROM FLUIDI2002 WHERE Codice = 0", conArchUte, strTmp) = eDataErr.ReadError Then blnOk = True
                                EcObjClose(rs)
                            End If
                        End If
                        EcObjClose(conArchUte)
                    Else
                        ' Without the probe, relinking is unconditional.
                        blnOk = True
                    End If
                    If blnOk Then
                        ' The file is opened non-exclusive and read-write, with the archive
                        ' password in the connect string.
                        dbaDatabase = DBA.OpenDatabase(AddSlash(mstrArchUsPath) & ECARCH_USDB_NAME_ACE, False, False, ";pwd=" & DB_PASSWORD)
                        ' DITTE0 and Versione both link into ECDitte.dat, to its DITTE and _DBInfo
                        ' tables.
                        strSorgente = ";DATABASE=" & AddSlash(mstrArchUsPath) & "ECDitte.dat;pwd=<ATTACHED_DB_PASSWORD>"
                        ' Every link is deleted before it is recreated. The empty Catch lets a
                        ' missing link pass, so rerunning this is harmless, and Append never
                        ' collides with an existing name.
                        Try
                            dbaDatabase.TableDefs.Delete("DITTE0")
                        Catch
                        End Try
                        tdfTableDef = dbaDatabase.CreateTableDef("DITTE0", Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "DITTE", strSorgente)
                        dbaDatabase.TableDefs.Append(tdfTableDef)
                        Try
                            dbaDatabase.TableDefs.Delete("Versione")
                        Catch
                        End Try
                        tdfTableDef = dbaDatabase.CreateTableDef("Versione", Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "_DBInfo", strSorgente)
                        dbaDatabase.TableDefs.Append(tdfTableDef)
                        ' Every category gets a PAGINEnn00 link to PAGINE and a DATInn01 link to
                        ' DATI in ECcategory.dat, where nn is the matching astrOpere entry.
                        For intLoop1 = astrTabelle.GetLowerBound(0) To astrTabelle.GetUpperBound(0)
                            strSorgente = ";DATABASE=" & AddSlash(mstrArchUsPath) & "EC" & astrTabelle(intLoop1) & ".dat;pwd=<ATTACHED_DB_PASSWORD>"
                            strTabellaUtente = "PAGINE" & astrOpere(intLoop1) & "00"
                            strTabellaLink = "DATI" & astrOpere(intLoop1) & "01"
                            Try
                                dbaDatabase.TableDefs.Delete(strTabellaUtente)
                            Catch
                            End Try
                            tdfTableDef = dbaDatabase.CreateTableDef(strTabellaUtente, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "PAGINE", strSorgente)
                            dbaDatabase.TableDefs.Append(tdfTableDef)
                            Try
                                dbaDatabase.TableDefs.Delete(strTabellaLink)
                            Catch
                            End Try
                            tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "DATI", strSorgente)
                            dbaDatabase.TableDefs.Append(tdfTableDef)
                            ' Some categories have extra tables. For example, "Pannelli" (21) adds
                            ' ROTOLI2103 and TUBAZIONI2102, and "Pompe" (6) adds COEFFICIENTI604,
                            ' CURVE602 and PUNTI603.
                            Select Case astrTabelle(intLoop1)
                                Case "Isolanti"
                                    strTabellaLink = "SPESSORI" & astrOpere(intLoop1) & "02"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "SPESSORI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                Case "Pannelli"
                                    strRotoli = "ROTOLI" & astrOpere(intLoop1) & "03"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strRotoli)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strRotoli, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "ROTOLI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                    strTabellaLink = "TUBAZIONI" & astrOpere(intLoop1) & "02"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "TUBAZIONI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                Case "Pompe"
                                    strTabellaLink = "COEFFICIENTI" & astrOpere(intLoop1) & "04"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "COEFFICIENTI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                    strTabellaLink = "CURVE" & astrOpere(intLoop1) & "02"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "CURVE", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                    strTabellaLink = "PUNTI" & astrOpere(intLoop1) & "03"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "PUNTI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                Case "Strutture"
                                    strTabellaLink = "FREQUENZE" & astrOpere(intLoop1) & "03"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "FREQUENZE", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                    strTabellaLink = "DETTAGLI" & astrOpere(intLoop1) & "02"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "DETTAGLI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                Case "Tubazioni"
                                    ' This link name carries no number; it is the same as the
                                    ' source table name.
                                    strTabellaLink = "LINK_IMPIEGHI"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "LINK_IMPIEGHI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                Case "Vari"
                                    strTabellaLink = "DETTAGLI" & astrOpere(intLoop1) & "02"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "DETTAGLI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                Case "Valvole"
                                    strTabellaLink = "GIRI" & astrOpere(intLoop1) & "02"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "GIRI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                                Case "Riduttori"
                                    ' For "Riduttori" (20) the local name FLUIDI2002 differs from
                                    ' its source table LINK_FLUIDI. FLUIDI2002 is also one of the
                                    ' tables the validity probe queries.
                                    strTabellaLink = "FLUIDI" & astrOpere(intLoop1) & "02"
                                    Try
                                        dbaDatabase.TableDefs.Delete(strTabellaLink)
                                    Catch
                                    End Try
                                    tdfTableDef = dbaDatabase.CreateTableDef(strTabellaLink, Microsoft.Office.Interop.Access.Dao.TableDefAttributeEnum.dbAttachSavePWD, "LINK_FLUIDI", strSorgente)
                                    dbaDatabase.TableDefs.Append(tdfTableDef)
                            End Select
                        Next
                        ' Closing the database is only reached on full success; the Catch below
                        ' handles closing on failure.
                        dbaDatabase.Close()
                    End If
                Catch exc As Exception
                    If dbaDatabase IsNot Nothing Then dbaDatabase.Close()
                    AggiornaLinks = False
                End Try
            Else
                ' A missing Access file is reported as failure here, but ArchiviAccess2SqlCe only
                ' calls this method after checking that the file exists.
                AggiornaLinks = False
            End If
        Else
            AggiornaLinks = False
        End If
    End Function

End Class

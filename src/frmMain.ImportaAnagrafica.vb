' Copies firms and their operators from an external Access archive, Anagrafica.mdb, into the
' program's ECANAGR archive, giving each firm a new number after the highest IDDitta already
' stored. ImportaAnagrafica runs three queries in a fixed order over one OLE DB connection: first
' firms that have staff, joined with their people and lookup tables; then people linked to no
' firm, gathered under one synthetic firm; then firms with no staff. Each target record is built
' in a Hashtable keyed by field position and written with modArchivi.InsertDato. The counter
' w_IDDitta carries across all three passes and operator IDs are derived from it, so the order of
' the passes fixes the numbering.
Imports EcArch

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Runs only when vblnForce is True or the target firm table is empty. A missing source file, a
    ''' failed connection and a failed insert are reported by message unless mblnSilent is set. A
    ''' failed query or any other exception closes the reader and the connection and is passed on to
    ''' the caller.
    ''' </summary>
    Private Sub ImportaAnagrafica(ByVal vblnForce As Boolean)
        Dim rs As OleDb.OleDbDataReader = Nothing
        Dim cn As New OleDb.OleDbConnection
        Dim w_errore As String = ""
        Dim sSQL As String

        Dim w_PathFrom As String = Valvano.EcSystem.IniGet("Ec-Menu", "PERCORSI", "ARCHIVI", "")

        Dim MyMsg As New Valvano.EcMsg
        ' w_CodPersona and w_LastDittaImp hold the source IDPersona and IDDitta of the previous
        ' row. Their start value of -1 means there is no previous row yet, so the first row always
        ' opens a new firm.
        Dim w_CodPersona As Integer = -1

        Dim w_IDDitta As Integer = 10
        Dim w_LastDittaImp As Integer = -1
        ' w_vl builds the tipoditta bitmask, and w_np counts the operators placed in the current
        ' firm and drives their IDs. w_ditte and w_operatori are the totals shown at the end; they
        ' are incremented before each insert, so failed inserts are counted too.
        Dim w_vl As Integer
        Dim w_np As Integer
        Dim w_ditte As Integer = 0
        Dim w_operatori As Integer = 0

        MyMsg.MsgTitle = My.Application.Info.Title

        'leggo l'ultimo IDDitta presente in archivio
        modArchivi.FiltraDati(Valvano.EcDitte.eArcDB.ECANAGR, Valvano.EcDitte.eArcTable.tabDitte, Valvano.EcDitte.eArcType.Utente, "", "@" & 0 & "@ DESC")
        ' The preceding filter sorts tabDitte descending on field 0, so the current record, if
        ' there is one, holds the highest IDDitta. No record means the table is empty, and new
        ' firms are then numbered from 1.
        If modArchivi.CurrentRecord Is Nothing Then
            w_IDDitta = 0
        Else
            w_IDDitta = CInt(modArchivi.CurrentRecord(0))
        End If

        ' With the target already filled and vblnForce False, nothing is read and no summary is
        ' shown.
        If Not (vblnForce Or (w_IDDitta = 0)) Then Exit Sub

        w_PathFrom = Valvano.EcSystem.AddSlash(w_PathFrom) & "Anagrafica\Anagrafica.mdb"

        ' If the file is missing or the connection fails, no pass runs, but execution still
        ' reaches the close of cn and the final summary, which then reports 0 firms and 0
        ' operators.
        If Not (Valvano.EcSystem.ExistFile(w_PathFrom)) Then
            If Not (mblnSilent) Then MyMsg.Message("Archivio da cui importare non trovato:" & vbCr & w_PathFrom, "!", "")

        ElseIf Valvano.EcDataObj.EcDatabase(cn, OLEDB_PROVIDER_ACE, w_PathFrom, "", "ecanagr", w_errore) = Valvano.EcDataObj.eDataErr.DB_Failed Then
            If Not (mblnSilent) Then MyMsg.Message(w_errore, "x", "")

        Else

            ' Gives one row per firm-person link. Because the people and lookup tables are LEFT
            ' joined, a link with no matching person still returns the firm. Ordering by
            ' tabDitte.IDDitta keeps each firm's rows together, and the change-of-firm test in the
            ' loop relies on that. Columns whose names exist in several tables are read by
            ' qualified name, such as tabDitte.nome and tabAnagrafica.nome.
            sSQL = "SELECT * FROM ((((((tabPersonaleDitte INNER JOIN tabDitte ON tabPersonaleDitte.IDDitta = tabDitte.IDDitta) " & _
                   "LEFT JOIN tabAnagrafica ON tabPersonaleDitte.IDPersona = tabAnagrafica.IDPersona) " & _
                   "LEFT JOIN tabQualifica ON tabPersonaleDitte.IDQualifica = tabQualifica.IDQualifica) " & _
                   "LEFT JOIN tabSettore ON tabDitte.settore = tabSettore.IDSettore) " & _
                   "LEFT JOIN tabTitolo ON tabAnagrafica.titolo = tabTitolo.IDTitolo) " & _
                   "LEFT JOIN tabAlbo ON tabAnagrafica.albo = tabAlbo.IDAlbo) " & _
                   "ORDER BY tabDitte.IDDitta"


            Try
                Dim w_ErrSQL As String = ""
                Dim w_Ret As Valvano.EcDataObj.eDataErr = Valvano.EcDataObj.eDataErr.DB_Failed
                Dim w_hshRec As New Hashtable
                ' EcForwardOnly fills rs. DB_Failed is turned into an exception that the Catch
                ' below handles, and Empty_Set imports nothing.
                w_Ret = Valvano.EcDataObj.EcForwardOnly(rs, sSQL, cn, w_ErrSQL)


                Select Case w_Ret
                    Case Valvano.EcDataObj.eDataErr.DB_Failed
                        Throw New Exception(w_ErrSQL)


                    Case Valvano.EcDataObj.eDataErr.No_ERROR


                        Do While rs.Read
                            ' tabDitte.IDDitta
                            If w_LastDittaImp <> CInt(rs("tabDitte.IDDitta")) Then

                                ' A new firm starts when the source IDDitta differs from the
                                ' previous row's. The source ID is not kept: for example, with an
                                ' archive maximum of 4, source firms 7, 9 and 12 become 5, 6 and
                                ' 7. Resetting w_np restarts operator numbering for the new firm.
                                w_IDDitta = w_IDDitta + 1
                                w_ditte = w_ditte + 1
                                w_np = 0
                                ' Hashtable.Add throws on a key that already exists, so the table
                                ' is cleared before each record is built.
                                w_hshRec.Clear()
                                w_hshRec.Add(0, w_IDDitta) ' IDDitta
                                w_hshRec.Add(1, Valvano.EcBase.NullDef(rs("tabDitte.nome"), "")) ' nome
                                '-------------------------------------
                                w_vl = 0
                                ' tipoditta: flagInstallatore adds 2, flagStudio adds 1, and
                                ' flagDitta or flagAltro adds COMBUSTIBILE_EN_ELETTRICA_BIT once,
                                ' even when both are set. A null flag counts as False, so a firm
                                ' that is only installatore and studio gets 3.
                                If Valvano.EcBase.NullDef(rs("flagInstallatore"), False) Then w_vl = w_vl + 2
                                If Valvano.EcBase.NullDef(rs("flagStudio"), False) Then w_vl = w_vl + 1
                                If Valvano.EcBase.NullDef(rs("flagDitta"), False) OrElse Valvano.EcBase.NullDef(rs("flagAltro"), False) Then w_vl = w_vl + COMBUSTIBILE_EN_ELETTRICA_BIT

                                w_hshRec.Add(2, w_vl) 'tipoditta
                                '---------------------------------
                                w_hshRec.Add(3, Valvano.EcBase.NullDef(rs("tabDitte.via"), ""))
                                w_hshRec.Add(4, Valvano.EcBase.NullDef(rs("tabDitte.numero"), ""))
                                w_hshRec.Add(5, Valvano.EcBase.NullDef(rs("tabDitte.cap"), ""))
                                w_hshRec.Add(6, Valvano.EcBase.NullDef(rs("tabDitte.comune"), ""))
                                w_hshRec.Add(7, Valvano.EcBase.NullDef(rs("tabDitte.provincia"), ""))
                                w_hshRec.Add(8, Valvano.EcBase.NullDef(rs("tabDitte.telefono"), ""))
                                w_hshRec.Add(9, Valvano.EcBase.NullDef(rs("tabDitte.fax"), ""))

                                w_hshRec.Add(10, Valvano.EcBase.NullDef(rs("tabDitte.email"), ""))
                                ' Keys 11, 18 and 19 are always empty strings and key 16 is always
                                ' 0; none of them is filled from a source column.
                                w_hshRec.Add(11, "")
                                w_hshRec.Add(12, Valvano.EcBase.NullDef(rs("sitoWeb"), ""))
                                w_hshRec.Add(13, Valvano.EcBase.NullDef(rs("partitaIVA"), ""))
                                w_hshRec.Add(14, Valvano.EcBase.NullDef(rs("localitàCCIAA"), ""))
                                w_hshRec.Add(15, Valvano.EcBase.NullDef(rs("numeroCCIAA"), "")) ' numeroCCIAA

                                ' Keys 21 and 22 are added out of numeric order. The record is
                                ' looked up by key, so only the key numbers matter, not the order
                                ' of the Add calls.
                                w_hshRec.Add(21, Valvano.EcBase.NullDef(rs("localitàAlboArtigiani"), ""))
                                w_hshRec.Add(22, Valvano.EcBase.NullDef(rs("numeroAlboArtigiani"), "")) ' numeroAlboArtigiani


                                w_hshRec.Add(16, 0)
                                w_hshRec.Add(17, Valvano.EcBase.NullDef(rs("note"), "")) ' note
                                w_hshRec.Add(18, "")
                                w_hshRec.Add(19, "")

                                ' A failed insert only shows a message. The loop goes on, and the
                                ' following operators still receive this firm's new ID.
                                If Not (modArchivi.InsertDato(Valvano.EcDitte.eArcDB.ECANAGR, Valvano.EcDitte.eArcTable.tabDitte, w_hshRec)) Then
                                    If Not (mblnSilent) Then MyMsg.Message("Errore inserimento ditta - " & Valvano.EcBase.NullDef(rs("tabDitte.nome"), ""), "!", "")
                                End If
                            End If

                            ' A row whose person is null after the LEFT JOIN adds no operator. A
                            ' row is also skipped when it repeats both the person and the firm of
                            ' the row just before it; the rows are ordered only by firm, so this
                            ' test compares adjacent rows only.
                            If Not (Information.IsDBNull(rs("tabAnagrafica.IDPersona"))) Then
                                If w_CodPersona <> CInt(rs("tabAnagrafica.IDPersona")) Or w_LastDittaImp <> CInt(rs("tabDitte.IDDitta")) Then
                                    ' The cap of 99 keeps each firm's operator IDs inside its own
                                    ' block of 100. After 99, every further operator of that firm
                                    ' is reported and skipped.
                                    If w_np = 99 Then
                                        If Not (mblnSilent) Then MyMsg.Message("Superato num. max (99) operatori per ditta - " & Valvano.EcBase.NullDef(rs("cognome"), ""), "!", "")
                                    Else

                                        w_hshRec.Clear()
                                        w_np = w_np + 1
                                        w_operatori = w_operatori + 1
                                        ' IDOperatore = IDDitta * 100 + w_np. For example, the
                                        ' third operator of new firm 5 gets 503, and firm 5's
                                        ' operators can only use 501 to 599.
                                        w_hshRec.Add(0, w_IDDitta * 100 + w_np) ' IDOperatore
                                        w_hshRec.Add(1, w_IDDitta) ' IDDitta
                                        w_hshRec.Add(2, Valvano.EcBase.NullDef(rs("cognome"), "")) ' cognome
                                        w_hshRec.Add(3, Valvano.EcBase.NullDef(rs("tabAnagrafica.nome"), "")) ' nome
                                        w_hshRec.Add(4, Valvano.EcBase.NullDef(rs("tabTitolo.titolo"), "")) ' titolo

                                        w_hshRec.Add(5, Valvano.EcBase.NullDef(rs("tabAlbo.albo"), "")) ' Albo
                                        w_hshRec.Add(6, Valvano.EcBase.NullDef(rs("città"), "")) ' città
                                        w_hshRec.Add(7, Valvano.EcBase.NullDef(rs("nIscrizione"), "")) ' nIscrizione

                                        w_hshRec.Add(8, Valvano.EcBase.NullDef(rs("tabAnagrafica.via"), "")) ' via
                                        w_hshRec.Add(9, Valvano.EcBase.NullDef(rs("tabAnagrafica.numero"), "")) ' numero
                                        w_hshRec.Add(10, Valvano.EcBase.NullDef(rs("tabAnagrafica.cap"), "")) ' cap
                                        w_hshRec.Add(11, Valvano.EcBase.NullDef(rs("tabAnagrafica.comune"), "")) ' comune

                                        w_hshRec.Add(12, Valvano.EcBase.NullDef(rs("tabAnagrafica.provincia"), "")) ' provincia
                                        w_hshRec.Add(13, Valvano.EcBase.NullDef(rs("tabAnagrafica.telefono"), "")) ' telefono
                                        w_hshRec.Add(23, Valvano.EcBase.NullDef(rs("cellulare"), "")) ' cellulare
                                        w_hshRec.Add(14, Valvano.EcBase.NullDef(rs("tabAnagrafica.fax"), "")) ' fax
                                        w_hshRec.Add(15, Valvano.EcBase.NullDef(rs("tabAnagrafica.email"), "")) ' email

                                        w_hshRec.Add(22, Valvano.EcBase.NullDef(rs("tabAnagrafica.codiceFiscale"), "")) ' CodiceFiscale

                                        ' IDComb is empty, domicilio (key 18) is 0 and key 20 is
                                        ' empty. Key 17 takes the qualifica description from
                                        ' tabQualifica.
                                        w_hshRec.Add(16, "") ' IDComb
                                        w_hshRec.Add(17, Valvano.EcBase.NullDef(rs("qualifica"), ""))
                                        w_hshRec.Add(19, Valvano.EcBase.NullDef(rs("nIscrizioneMinInt"), "")) ' nIscrizioneMinInt
                                        w_hshRec.Add(18, 0) 'domicilio
                                        w_hshRec.Add(20, "")

                                        If Not (modArchivi.InsertDato(Valvano.EcDitte.eArcDB.ECANAGR, Valvano.EcDitte.eArcTable.tabOperatori, w_hshRec)) Then
                                            If Not (mblnSilent) Then MyMsg.Message("Errore inserimento operatore - " & Valvano.EcBase.NullDef(rs("cognome"), ""), "!", "")
                                        End If

                                    End If
                                End If
                            End If
                            ' Both values are updated after every row, including skipped rows.
                            ' NullDef turns a null IDPersona into -1, so the next row with a real
                            ' person always passes the change test.
                            w_LastDittaImp = Valvano.EcBase.NullDef(rs("tabDitte.IDDitta"), -1)
                            w_CodPersona = Valvano.EcBase.NullDef(rs("tabAnagrafica.IDPersona"), -1)
                        Loop


                    Case Valvano.EcDataObj.eDataErr.Empty_Set
                        'empty set


                End Select


            Catch ex As Exception
                ' The normal closes after the Try are skipped when an exception occurs, so the
                ' reader and the connection are closed here before the exception is passed on.
                Valvano.EcDataObj.EcObjClose(rs)
                Valvano.EcDataObj.EcObjClose(cn)
                Throw ex
            End Try

            ' The reader is closed before rs is reused for the next query on the same connection.
            Valvano.EcDataObj.EcObjClose(rs)

            '-----------------------------------------------------------------
            'importo i PROFESSIONISTI NON ASSOCIATI A DITTE tabPersonaleDitte.IDPersona

            sSQL = "SELECT * FROM (((tabAnagrafica LEFT JOIN tabTitolo ON tabAnagrafica.titolo = tabTitolo.IDTitolo) " & _
                   "LEFT JOIN tabAlbo ON tabAnagrafica.albo = tabAlbo.IDAlbo) " & _
                   "LEFT JOIN tabPersonaleDitte ON tabPersonaleDitte.IDPersona = tabAnagrafica.IDPersona) " & _
                   "WHERE tabPersonaleDitte.IDPersona IS NULL"


            ' Selects the people who have no row in tabPersonaleDitte; the LEFT JOIN leaves
            ' tabPersonaleDitte.IDPersona null for them. The synthetic firm is created only when
            ' this query returns rows (No_ERROR). Empty_Set creates nothing.
            Try
                Dim w_ErrSQL As String = ""
                Dim w_Ret As Valvano.EcDataObj.eDataErr = Valvano.EcDataObj.eDataErr.DB_Failed
                Dim w_hshRec As New Hashtable
                w_Ret = Valvano.EcDataObj.EcForwardOnly(rs, sSQL, cn, w_ErrSQL)


                Select Case w_Ret
                    Case Valvano.EcDataObj.eDataErr.DB_Failed
                        Throw New Exception(w_ErrSQL)


                    Case Valvano.EcDataObj.eDataErr.No_ERROR


                        '----------------------------------
                        ' CREO LA DITTA PER GLI OPERATORI INDIVIDUALI

                        w_IDDitta = w_IDDitta + 1
                        ' The synthetic firm takes the next number after the last firm of the
                        ' first pass. w_np is reset, so unlinked people are numbered from IDDitta
                        ' * 100 + 1.
                        w_ditte = w_ditte + 1
                        w_np = 0
                        w_hshRec.Clear()
                        w_hshRec.Add(0, w_IDDitta) ' IDDitta
                        w_hshRec.Add(1, "Ditta Operatori individuali") ' nome

                        ' 3 is the bitmask for installatore (2) plus studio (1), as built in the
                        ' first pass.
                        w_hshRec.Add(2, 3)
                        w_hshRec.Add(3, "") ' via

                        w_hshRec.Add(4, "") ' numero
                        w_hshRec.Add(5, "") ' cap

                        w_hshRec.Add(6, "") ' comune
                        w_hshRec.Add(7, "") ' provincia
                        w_hshRec.Add(8, "") ' telefono
                        w_hshRec.Add(9, "") ' fax

                        w_hshRec.Add(10, "") ' email
                        w_hshRec.Add(11, "")
                        w_hshRec.Add(12, "") ' sitoWeb
                        w_hshRec.Add(13, "") ' piva

                        w_hshRec.Add(14, "") ' localitàCCIAA
                        w_hshRec.Add(15, "")

                        w_hshRec.Add(16, 0)
                        w_hshRec.Add(17, "") ' note
                        w_hshRec.Add(18, "")
                        w_hshRec.Add(19, "")

                        If Not (modArchivi.InsertDato(Valvano.EcDitte.eArcDB.ECANAGR, Valvano.EcDitte.eArcTable.tabDitte, w_hshRec)) Then
                            If Not (mblnSilent) Then MyMsg.Message("Errore inserimento ditta - NUOVA", "!", "")
                        End If

                        ' Every unlinked person goes into this single firm. Beyond 99, each
                        ' remaining person is reported and skipped, so at most 99 people are
                        ' imported in this pass.
                        Do While rs.Read
                            '-----------------------------------
                            ' inserisco il professionista nella ditta degli operatori individuali

                            If w_np = 99 Then
                                If Not (mblnSilent) Then MyMsg.Message("Superato num. max (99) operatori per ditta - " & Valvano.EcBase.NullDef(rs("cognome"), ""), "!", "")
                            Else

                                w_hshRec.Clear()
                                w_np = w_np + 1
                                w_operatori = w_operatori + 1
                                w_hshRec.Add(0, w_IDDitta * 100 + w_np) ' IDOperatore
                                w_hshRec.Add(1, w_IDDitta) ' IDDitta
                                w_hshRec.Add(2, Valvano.EcBase.NullDef(rs("cognome"), "")) ' cognome
                                ' Column names are unqualified here except titolo and albo. Key 17
                                ' (qualifica) is empty because tabQualifica is not joined.
                                w_hshRec.Add(3, Valvano.EcBase.NullDef(rs("nome"), "")) ' nome
                                w_hshRec.Add(4, Valvano.EcBase.NullDef(rs("tabTitolo.titolo"), "")) ' titolo

                                w_hshRec.Add(5, Valvano.EcBase.NullDef(rs("tabAlbo.albo"), "")) ' Albo
                                w_hshRec.Add(6, Valvano.EcBase.NullDef(rs("città"), "")) ' città
                                w_hshRec.Add(7, Valvano.EcBase.NullDef(rs("nIscrizione"), "")) ' nIscrizione

                                w_hshRec.Add(8, Valvano.EcBase.NullDef(rs("via"), "")) ' via
                                w_hshRec.Add(9, Valvano.EcBase.NullDef(rs("numero"), "")) ' numero
                                w_hshRec.Add(10, Valvano.EcBase.NullDef(rs("cap"), "")) ' cap
                                w_hshRec.Add(11, Valvano.EcBase.NullDef(rs("comune"), "")) ' comune

                                w_hshRec.Add(12, Valvano.EcBase.NullDef(rs("provincia"), "")) ' provincia
                                w_hshRec.Add(13, Valvano.EcBase.NullDef(rs("telefono"), "")) ' telefono
                                w_hshRec.Add(23, Valvano.EcBase.NullDef(rs("cellulare"), "")) ' cellulare
                                w_hshRec.Add(14, Valvano.EcBase.NullDef(rs("fax"), "")) ' fax
                                w_hshRec.Add(15, Valvano.EcBase.NullDef(rs("email"), "")) ' email

                                w_hshRec.Add(22, Valvano.EcBase.NullDef(rs("codiceFiscale"), "")) ' CodiceFiscale

                                w_hshRec.Add(16, "") ' IDComb
                                w_hshRec.Add(17, "")
                                w_hshRec.Add(19, Valvano.EcBase.NullDef(rs("nIscrizioneMinInt"), "")) ' nIscrizioneMinInt
                                w_hshRec.Add(18, 0)
                                w_hshRec.Add(20, "")


                                If Not (modArchivi.InsertDato(Valvano.EcDitte.eArcDB.ECANAGR, Valvano.EcDitte.eArcTable.tabOperatori, w_hshRec)) Then
                                    If Not (mblnSilent) Then MyMsg.Message("Errore inserimento operatore - " & Valvano.EcBase.NullDef(rs("cognome"), ""), "!", "")
                                End If
                            End If
                        Loop


                    Case Valvano.EcDataObj.eDataErr.Empty_Set
                        'empty set


                End Select


            Catch ex As Exception
                Valvano.EcDataObj.EcObjClose(rs)
                Valvano.EcDataObj.EcObjClose(cn)
                Throw ex
            End Try


            Valvano.EcDataObj.EcObjClose(rs)

            '-----------------------------------------------------------------
            'importo le DITTE NON ASSOCIATE A PROFESSIONISTI tabPersonaleDitte.IDDitta

            sSQL = "SELECT * FROM tabDitte LEFT JOIN tabPersonaleDitte ON tabPersonaleDitte.IDDitta = tabDitte.IDDitta " & _
                   "WHERE tabPersonaleDitte.IDDitta IS NULL AND tabDitte.IDDitta<>1"

            ' Selects firms with no staff rows, leaving out the source firm whose IDDitta is 1.
            ' These firms continue the same numbering after the synthetic firm, if one was
            ' created. No operators are added, so w_np is not touched.
            Try
                Dim w_ErrSQL As String = ""
                Dim w_Ret As Valvano.EcDataObj.eDataErr = Valvano.EcDataObj.eDataErr.DB_Failed
                Dim w_hshRec As New Hashtable
                w_Ret = Valvano.EcDataObj.EcForwardOnly(rs, sSQL, cn, w_ErrSQL)


                Select Case w_Ret
                    Case Valvano.EcDataObj.eDataErr.DB_Failed
                        Throw New Exception(w_ErrSQL)


                    Case Valvano.EcDataObj.eDataErr.No_ERROR

                        Do While rs.Read

                            w_IDDitta = w_IDDitta + 1
                            w_ditte = w_ditte + 1
                            w_hshRec.Clear()
                            w_hshRec.Add(0, w_IDDitta) ' IDDitta
                            w_hshRec.Add(1, Valvano.EcBase.NullDef(rs("nome"), "")) ' nome
                            '-------------------------------------
                            w_vl = 0
                            ' Uses the same tipoditta bitmask as the first pass; for example, a
                            ' firm flagged only as studio gets 1.
                            If Valvano.EcBase.NullDef(rs("flagInstallatore"), False) Then w_vl = w_vl + 2
                            If Valvano.EcBase.NullDef(rs("flagStudio"), False) Then w_vl = w_vl + 1
                            If Valvano.EcBase.NullDef(rs("flagDitta"), False) OrElse Valvano.EcBase.NullDef(rs("flagAltro"), False) Then w_vl = w_vl + COMBUSTIBILE_EN_ELETTRICA_BIT

                            w_hshRec.Add(2, w_vl) 'tipoditta
                            '---------------------------------
                            w_hshRec.Add(3, Valvano.EcBase.NullDef(rs("via"), ""))
                            w_hshRec.Add(4, Valvano.EcBase.NullDef(rs("numero"), ""))
                            w_hshRec.Add(5, Valvano.EcBase.NullDef(rs("cap"), ""))
                            w_hshRec.Add(6, Valvano.EcBase.NullDef(rs("comune"), ""))
                            w_hshRec.Add(7, Valvano.EcBase.NullDef(rs("provincia"), ""))
                            w_hshRec.Add(8, Valvano.EcBase.NullDef(rs("telefono"), ""))
                            w_hshRec.Add(9, Valvano.EcBase.NullDef(rs("fax"), ""))
                            w_hshRec.Add(10, Valvano.EcBase.NullDef(rs("email"), ""))
                            w_hshRec.Add(11, "")
                            w_hshRec.Add(12, Valvano.EcBase.NullDef(rs("sitoWeb"), ""))
                            w_hshRec.Add(13, Valvano.EcBase.NullDef(rs("partitaIVA"), ""))
                            w_hshRec.Add(14, Valvano.EcBase.NullDef(rs("localitàCCIAA"), ""))
                            w_hshRec.Add(15, Valvano.EcBase.NullDef(rs("numeroCCIAA"), "")) ' numeroCCIAA
                            w_hshRec.Add(21, Valvano.EcBase.NullDef(rs("localitàAlboArtigiani"), ""))
                            w_hshRec.Add(22, Valvano.EcBase.NullDef(rs("numeroAlboArtigiani"), "")) ' numeroAlboArtigiani

                            w_hshRec.Add(16, 0)
                            w_hshRec.Add(17, Valvano.EcBase.NullDef(rs("note"), "")) ' note
                            w_hshRec.Add(18, "")
                            w_hshRec.Add(19, "")

                            If Not (modArchivi.InsertDato(Valvano.EcDitte.eArcDB.ECANAGR, Valvano.EcDitte.eArcTable.tabDitte, w_hshRec)) Then
                                If Not (mblnSilent) Then MyMsg.Message("Errore inserimento ditta - " & Valvano.EcBase.NullDef(rs("nome"), ""), "!", "")
                            End If

                        Loop


                    Case Valvano.EcDataObj.eDataErr.Empty_Set
                        'empty set


                End Select


            Catch ex As Exception
                Valvano.EcDataObj.EcObjClose(rs)
                Valvano.EcDataObj.EcObjClose(cn)
                Throw ex
            End Try

            ' Closes the last reader. The connection stays open until the shared close below.
            Valvano.EcDataObj.EcObjClose(rs)

        End If

        ' Every path that is not left by an exception reaches this close, including the paths for
        ' a missing file and a failed connection.
        Valvano.EcDataObj.EcObjClose(cn)

        ' The totals count attempted inserts, so firms or operators whose insert failed are
        ' included.
        If Not mblnSilent Then MyMsg.Message("Importazione terminata, inseriti:" & vbCr & w_ditte & " Ditte" & vbCr & w_operatori & " Operatori", "i", "")

    End Sub

End Class

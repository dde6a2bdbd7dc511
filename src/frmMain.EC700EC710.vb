' Migrates user data from older EC700 and EC710 files into the current formats. EC700UsFileV5toV6
' copies the Professionisti and RelTecnica rows from the Access archive into the SQL CE archive,
' but only into tables that are still empty. EC710V2toV3 finds an Ec610.mdb, either by unpacking a
' chosen .E10 file into a temp folder or in a folder given on the command line. The function
' overload of the same name reads that database into a DataModel tree: the job, then buildings,
' apartments, radiators and curves. It writes the tree to DataModel.xml beside the mdb, and
' EC710V2toV3_Model fills the job-level fields from each Lavoro row.
Imports System.IO
Imports Valvano
Imports Valvano.EcBase

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs only when both the Access file and the SQL CE file exist; otherwise it returns without
    ''' doing anything or showing a message. Each target table is filled only while it has no rows,
    ''' so running this again does not duplicate data already migrated.
    ''' </summary>
    Private Sub EC700UsFileV5toV6()
        Dim cnMAccess As OleDb.OleDbConnection = Nothing
        Dim cnSdf As OleDb.OleDbConnection = Nothing
        Dim objData As New Valvano.EcDataLoad

        Dim strFileMDB As String
        Dim strFileSDF As String
        Dim strError As String

        Dim blnProfessioniEmpty As Boolean
        Dim blnRelTecnicaEmpty As Boolean

        Dim objRd As OleDb.OleDbDataReader = Nothing
        Dim strSQL As String

        Try
            ' Each path comes from the ARCHIVIUT key of a different ini file. The old archive is
            ' read from UsFile.data and the new one is UsFile.sdf.
            strFileMDB = Valvano.EcSystem.AddSlash(Valvano.EcSystem.IniGetPath("EC700.INI", "ARCHIVIUT", "EC700")) & "UsFile.data"
            strFileSDF = Valvano.EcSystem.IniGetPath("EC700v6.INI", "ARCHIVIUT", "EC700v6") & "UsFile.sdf"

            If File.Exists(strFileMDB) = True AndAlso File.Exists(strFileSDF) = True Then
                cnSdf = New OleDb.OleDbConnection

                strError = ""
                ' An open reported as eDataErr.Err becomes an exception. The catch block turns it
                ' into a message and closes the connections.
                If EcDatabaseWithRetries(cnSdf, OLEDB_PROVIDER_SQLCE, strFileSDF, "", DB_PASSWORD, strError) = Valvano.EcDataObj.eDataErr.Err Then
                    Throw New Exception("Errore apertura db SQLCE (" & strFileSDF & "): " & strError)
                End If

                ' The two counts decide which tables still need data; a table with any rows is
                ' left untouched.
                blnProfessioniEmpty = checkInt(EcDataObj.SqlField(cnSdf, "SELECT COUNT(*) FROM Professionisti", 0, VariantType.Integer)) = 0
                blnRelTecnicaEmpty = checkInt(EcDataObj.SqlField(cnSdf, "SELECT COUNT(*) FROM RelTecnica", 0, VariantType.Integer)) = 0

                ' The Access source is opened only when at least one table needs data, so an
                ' already migrated archive never touches the old file.
                If blnProfessioniEmpty = True OrElse blnRelTecnicaEmpty = True Then
                    cnMAccess = New OleDb.OleDbConnection

                    If EcDataObj.EcDatabase(cnMAccess, OLEDB_PROVIDER_ACE, strFileMDB, "", DB_PASSWORD, strError) = Valvano.EcDataObj.eDataErr.Err Then
                        Throw New Exception("Errore apertura db Access (" & strFileMDB & "): " & strError)
                    End If

                    If blnProfessioniEmpty = True Then
                        strSQL = "SELECT * FROM Professionisti"
                        ' Rows are copied only when EcForwardOnly reports the reader as readable.
                        ' Otherwise the copy is skipped, but the reader is still closed below.
                        If EcDataObj.EcForwardOnly(objRd, strSQL, cnMAccess, strError) = Valvano.EcDataObj.eDataErr.Read Then
                            Do While objRd.Read = True
                                ' The field list is cleared for every row so that values loaded
                                ' for the previous record never leak into the next INSERT.
                                objData.SqlLoadClear()
                                objData.SqlLoad("Titolo", checkString(objRd.Item("Titolo")), VariantType.String)
                                objData.SqlLoad("Cognome", checkString(objRd.Item("Cognome")), VariantType.String)
                                objData.SqlLoad("Nome", checkString(objRd.Item("Nome")), VariantType.String)
                                objData.SqlLoad("IndirizzoVia", checkString(objRd.Item("IndirizzoVia")), VariantType.String)
                                objData.SqlLoad("IndirizzoNum", checkString(objRd.Item("IndirizzoNum")), VariantType.String)
                                objData.SqlLoad("IndirizzoComune", checkString(objRd.Item("IndirizzoComune")), VariantType.String)
                                objData.SqlLoad("IndirizzoCAP", checkString(objRd.Item("IndirizzoCAP")), VariantType.String)
                                objData.SqlLoad("IndirizzoProvincia", checkString(objRd.Item("IndirizzoProvincia")), VariantType.String)
                                objData.SqlLoad("Telefono", checkString(objRd.Item("Telefono")), VariantType.String)
                                objData.SqlLoad("Email", checkString(objRd.Item("Email")), VariantType.String)
                                objData.SqlLoad("OrdineAlbo", checkString(objRd.Item("OrdineAlbo")), VariantType.String)
                                objData.SqlLoad("ProvinciaAlbo", checkString(objRd.Item("ProvinciaAlbo")), VariantType.String)
                                objData.SqlLoad("NumeroAlbo", checkString(objRd.Item("NumeroAlbo")), VariantType.String)

                                ' SqlFormatInsert builds the INSERT from the fields just loaded,
                                ' and EcSqlExec returns error text, where an empty string means
                                ' success. The first failing row aborts the loop; no transaction
                                ' is opened here, so rows inserted before it stay in the target.
                                strSQL = objData.SqlFormatInsert("Professionisti")
                                strError = EcDataObj.EcSqlExec(cnSdf, strSQL, 0)
                                If strError.Length > 0 Then
                                    Throw New Exception("Errore inserimento dati: " & strError)
                                End If
                            Loop
                        End If
                        ' The reader is closed here because the same objRd variable is reopened
                        ' for RelTecnica below.
                        EcDataObj.EcObjClose(objRd)
                    End If

                    If blnRelTecnicaEmpty = True Then
                        strSQL = "SELECT * FROM RelTecnica"
                        If EcDataObj.EcForwardOnly(objRd, strSQL, cnMAccess, strError) = Valvano.EcDataObj.eDataErr.Read Then
                            Do While objRd.Read = True
                                objData.SqlLoadClear()
                                ' Tipo is the only non-text column copied; checkInt turns the
                                ' source value into an integer before the insert.
                                objData.SqlLoad("Tipo", checkInt(objRd.Item("Tipo")), VariantType.Integer)
                                objData.SqlLoad("Valore", checkString(objRd.Item("Valore")), VariantType.String)

                                strSQL = objData.SqlFormatInsert("RelTecnica")
                                strError = EcDataObj.EcSqlExec(cnSdf, strSQL, 0)
                                If strError.Length > 0 Then
                                    Throw New Exception("Errore inserimento dati: " & strError)
                                End If
                            Loop
                        End If
                        EcDataObj.EcObjClose(objRd)
                    End If

                    ' The Access connection is closed only on the path that opened it; the SQL CE
                    ' connection is closed in both cases just below.
                    EcDataObj.EcObjClose(cnMAccess)
                End If

                EcDataObj.EcObjClose(cnSdf)
            End If
        Catch ex As Exception
            ' When mblnSilent is set, the error is swallowed without a message. Either way the
            ' catch closes whichever of the reader and two connections were opened.
            If mblnSilent = False Then
                MsgBox("MiroTro EC700UsFileV5toV6 error: " & ex.Message)
            End If
            EcDataObj.EcObjClose(objRd)
            EcDataObj.EcObjClose(cnSdf)
            EcDataObj.EcObjClose(cnMAccess)
        End Try
    End Sub

    ''' <summary>
    ''' Handles two modes: an interactive one that unpacks a packed .E10 file, and one driven by the
    ''' command line that converts an already unpacked folder.
    ''' </summary>
    Private Sub EC710V2toV3()
        Try
            Dim strFileName As String

            strFileName = ""
            ' With a second argument, that argument is an unpacked job folder converted in place.
            ' DataModel.xml stays in the folder and Ec610.mdb is deleted once the conversion has
            ' worked. With no second argument, the user picks a packed .E10 file.
            If My.Application.CommandLineArgs.Count < 2 Then
                Dim objDlg As OpenFileDialog

                objDlg = New OpenFileDialog
                objDlg.Filter = "EC710 files (*.E10)|*.E10"
                objDlg.Multiselect = False
                If objDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                    strFileName = objDlg.FileName
                Else
                    strFileName = ""
                End If
                objDlg = Nothing

                If strFileName = "" Then
                    Throw New Exception("Occorre specificare il file da convertire!")
                End If

                If File.Exists(strFileName) = True Then
                    Dim strRadice As String
                    Dim strTempDir As String
                    Dim strDataBase As String

                    strRadice = Path.GetFileNameWithoutExtension(strFileName)
                    ' Every run unpacks into the same EC710X folder under the temp path. Ec610.mdb
                    ' is expected at the root of the archive.
                    strTempDir = EcSystem.TempPath() & "EC710X"
                    strDataBase = strTempDir & "\Ec610.mdb"
                    EcBase.Unzip(strFileName, strTempDir)

                    If File.Exists(strDataBase) = True Then
                        ' The conversion writes DataModel.xml next to Ec610.mdb. The mdb is then
                        ' deleted, and the XML is copied beside the original .E10 with the same
                        ' base name and the extension .E1001. For example, Job1.E10 gives
                        ' Job1.E1001 in the same folder.
                        EC710V2toV3(strDataBase)
                        ' The delete and copy run whatever the conversion returned. If
                        ' DataModel.xml was never written, File.Copy throws and the catch below
                        ' reports it.
                        File.Delete(strDataBase)
                        File.Copy(EcSystem.AddSlash(Path.GetDirectoryName(strDataBase)) & "DataModel.xml", EcSystem.AddSlash(Path.GetDirectoryName(strFileName)) & strRadice & ".E1001", True)
                    End If

                    ' Deletes the temp folder and all of its contents. An exception thrown earlier
                    ' skips this step, so the folder stays until the next run unpacks into it.
                    Directory.Delete(strTempDir, True)
                End If
            Else
                Dim strDataBase As String

                ' CommandLineArgs does not include the executable, so index 1 is the second
                ' argument: the folder that holds Ec610.mdb.
                strDataBase = My.Application.CommandLineArgs(1) & "\Ec610.mdb"
                If File.Exists(strDataBase) = True Then
                    ' A Nothing result means the conversion failed, so the source mdb is kept.
                    If EC710V2toV3(strDataBase) IsNot Nothing Then File.Delete(strDataBase)
                End If
            End If

        Catch ex As Exception
            If mblnSilent = False Then
                MsgBox("MiroTro EC710V2toV3 error: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DataModel from an Ec610.mdb and saves it as DataModel.xml in the same folder. It
    ''' returns the model, or Nothing when an exception is raised, which callers use to decide
    ''' whether to delete the mdb. The nested readers follow the hierarchy Edifici, Appartamenti,
    ''' Radiatori, RadCurve, each filtered by the numbers of its parents.
    ''' </summary>
    Private Function EC710V2toV3(strFMdb As String) As DataModel
        Dim objFS As DataModel
        Dim cnMAccess As New OleDb.OleDbConnection
        Dim strError As String
        Dim rsLav As OleDb.OleDbDataReader
        Dim rsEdi As OleDb.OleDbDataReader
        Dim rsApp As OleDb.OleDbDataReader
        Dim rsRad As OleDb.OleDbDataReader
        Dim rsRadCurve As OleDb.OleDbDataReader
        Dim strFMdbVersion As String
        Dim intSensTemp As Integer

        Try
            objFS = New DataModel

            strError = ""
            ' The failure is raised as an exception so the catch below shows it and the function
            ' returns Nothing.
            If EcDataObj.EcDatabase(cnMAccess, strFMdb, "", "edca", strError, True, False) = Valvano.EcDataObj.eDataErr.Err Then
                Throw New Exception("Errore apertura db Access (" & strFMdb & "): " & strError)
            End If

            ' The version string controls later reads. With version "1.0", building rows fill no
            ' Regolazione and no RadCurve rows are read.
            strFMdbVersion = EcDataObj.SqlField(cnMAccess, "SELECT Versione FROM Versione", 0, VariantType.String).ToString

            rsLav = Nothing
            rsEdi = Nothing
            rsApp = Nothing
            rsRad = Nothing
            rsRadCurve = Nothing

            'Stato Studio
            intSensTemp = CInt(EcDataObj.SqlField(cnMAccess, "SELECT TOP 1 SensoriTemperatura FROM Appartamenti INNER JOIN Radiatori ON Appartamenti.Numero=Radiatori.NumeroAppartamento AND Appartamenti.NumeroEdificio=Radiatori.NumeroEdificio WHERE CodiceDispositiviImpiegati='02' OR CodiceDispositiviImpiegati='03' OR CodiceDispositiviImpiegati='04' OR CodiceDispositiviImpiegati='05'", 0, VariantType.Byte))

            ' intSensTemp comes from the first apartment joined to a radiator whose device code is
            ' 02 to 05. Every Lavoro row is applied to the same objFS, so with several rows the
            ' last one wins.
            If EcDataObj.EcForwardOnly(rsLav, "SELECT * FROM Lavoro", cnMAccess, strError) = EcDataObj.eDataErr.Read Then
                Do While rsLav.Read = True
                    EC710V2toV3_Model(objFS, rsLav, intSensTemp)
                Loop
            End If
            EcDataObj.EcObjClose(rsLav)

            'lettura edifici
            If EcDataObj.EcForwardOnly(rsEdi, "SELECT * FROM Edifici ORDER BY Numero", cnMAccess, strError) = EcDataObj.eDataErr.Read Then
                ' Buildings are read in Numero order. Each one is added to the model before it is
                ' filled, so the job-level check below sees the count including the current
                ' building.
                Do While rsEdi.Read = True
                    Dim objBuild As New Edificio

                    objFS.Edifici.Add(objBuild)
                    EC710V2toV3_Model(objBuild, rsEdi)

                    If strFMdbVersion <> "1.0" Then
                        ' With a single circulation pump, the first building's row also fills the
                        ' job-level Regolazione. Later buildings, with a count above 1, only fill
                        ' their own.
                        If objFS.PompaCircolazioneUnica = True AndAlso objFS.Edifici.Count = 1 Then
                            EC710V2toV3_Model(objFS.Regolazione, rsEdi)
                        End If
                        EC710V2toV3_Model(objBuild.Regolazione, rsEdi)
                    End If

                    'lettura appartamenti
                    If EcDataObj.EcForwardOnly(rsApp, "SELECT * FROM Appartamenti WHERE NumeroEdificio=" & CInt(EcBase.NullDef(rsEdi.Item("Numero"), 0)) & " ORDER BY Numero", cnMAccess, strError) = EcDataObj.eDataErr.Read Then
                        ' Apartments are filtered by the building's Numero, and a null number
                        ' falls back to 0. The query is built by joining integer values into the
                        ' string.
                        Do While rsApp.Read = True
                            Dim objUI As New Appartamento

                            objBuild.Appartamenti.Add(objUI)
                            EC710V2toV3_Model(objUI, rsApp)

                            'lettura radiatori
                            If EcDataObj.EcForwardOnly(rsRad, "SELECT * FROM Radiatori WHERE NumeroEdificio=" & CInt(EcBase.NullDef(rsEdi.Item("Numero"), 0)) & " AND NumeroAppartamento=" & CInt(EcBase.NullDef(rsApp.Item("Numero"), 0)) & " ORDER BY Numero", cnMAccess, strError) = EcDataObj.eDataErr.Read Then
                                ' Radiators are keyed by both the building and the apartment
                                ' number, because apartment numbers repeat across buildings.
                                Do While rsRad.Read = True
                                    Dim objRad As New Radiatore

                                    objUI.Radiatori.Add(objRad)
                                    EC710V2toV3_Model(objRad, rsRad)

                                    ' Curves are keyed by building, apartment and radiator number.
                                    ' They are read only for files newer than version 1.0.
                                    If strFMdbVersion <> "1.0" Then
                                        'lettura radCurve
                                        If EcDataObj.EcForwardOnly(rsRadCurve, "SELECT * FROM RadCurve WHERE NumeroEdificio=" & CInt(EcBase.NullDef(rsEdi.Item("Numero"), 0)) & " AND NumeroAppartamento=" & CInt(EcBase.NullDef(rsApp.Item("Numero"), 0)) & " AND NumeroRadiatore=" & CInt(EcBase.NullDef(rsRad.Item("Numero"), 0)), cnMAccess, strError) = EcDataObj.eDataErr.Read Then
                                            Do While rsRadCurve.Read = True
                                                Dim objRadCurva As New RadCurva

                                                objRad.Curve.Add(objRadCurva)
                                                EC710V2toV3_Model(objRadCurva, rsRadCurve)
                                            Loop
                                        End If
                                        EcDataObj.EcObjClose(rsRadCurve)
                                    End If

                                Loop
                            End If
                            ' Each inner reader is closed after its loop, because the same
                            ' variable is reopened for the next parent row.
                            EcDataObj.EcObjClose(rsRad)
                        Loop
                    End If
                    EcDataObj.EcObjClose(rsApp)

                Loop
            End If
            EcDataObj.EcObjClose(rsEdi)
            EcDataObj.EcObjClose(cnMAccess)

            ' SetParents is called only after every collection has been filled, so it runs on the
            ' complete tree.
            objFS.SetParents()

            Dim objError As Exception

            objError = Nothing
            ' XmlSaveToFile returns errors through objError and does not throw. The innermost
            ' exception's message is shown, even in silent mode, and the model is still returned.
            EcBase.XmlSaveToFile(objFS, EcSystem.AddSlash(Path.GetDirectoryName(strFMdb)) & "DataModel.xml", False, objError)
            If objError IsNot Nothing Then
                While objError.InnerException IsNot Nothing
                    objError = objError.InnerException
                End While
                MsgBox("MiroTro EC710V2toV3 error: " & objError.Message, MsgBoxStyle.Exclamation)
            End If

            Return objFS

        Catch ex As Exception
            If mblnSilent = False Then
                MsgBox("MiroTro EC710V2toV3 error: " & ex.Message)
            End If
        End Try

        ' Reached only after an exception; the connection is closed here and Nothing is returned,
        ' so callers keep the source mdb.
        EcDataObj.EcObjClose(cnMAccess)

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies one Lavoro row onto the job-level model and always returns True. Columns that may be
    ''' missing are guarded with IsKey; the rest are read directly, so a missing one raises an
    ''' exception that the caller catches.
    ''' </summary>
    Private Function EC710V2toV3_Model(ByRef robjItem As DataModel, objReader As OleDb.OleDbDataReader, vintSensTemp As Integer) As Boolean
        With robjItem
            .NomeStudio = EcBase.NullDef(objReader.Item("NomeStudio"), "").ToString
            .IndirizzoStudio = EcBase.NullDef(objReader.Item("IndirizzoStudio"), "").ToString

            .NomeCommittente = EcBase.NullDef(objReader.Item("NomeCommittente"), "").ToString
            .IndirizzoCommittente = EcBase.NullDef(objReader.Item("IndirizzoCommittente"), "").ToString

            .NomeProgettista = EcBase.NullDef(objReader.Item("NomeProgettista"), "").ToString
            .IndirizzoProgettista = EcBase.NullDef(objReader.Item("IndirizzoProgettista"), "").ToString

            .NomeCondominio = EcBase.NullDef(objReader.Item("NomeCondominio"), "").ToString
            .IndirizzoCondominio = EcBase.NullDef(objReader.Item("IndirizzoCondominio"), "").ToString
            .CFCondominio = EcBase.NullDef(objReader.Item("CFCondominio"), "").ToString

            .MarcaContatoreDiretto = EcBase.NullDef(objReader.Item("MarcaContatoreDiretto"), "").ToString
            .TipoContatoreDiretto = EcBase.NullDef(objReader.Item("TipoContatoreDiretto"), "").ToString
            .ModelloContatoreDiretto = EcBase.NullDef(objReader.Item("ModelloContatoreDiretto"), "").ToString
            .MarcaContatoreCentrale = EcBase.NullDef(objReader.Item("MarcaContatoreCentrale"), "").ToString
            .TipoContatoreCentrale = EcBase.NullDef(objReader.Item("TipoContatoreCentrale"), "").ToString
            .ModelloContatoreCentrale = EcBase.NullDef(objReader.Item("ModelloContatoreCentrale"), "").ToString

            ' The indirect meter and thermostatic head columns go to the DefaultRad template. The
            ' source names differ: for example, MarcaTestinaTermostatica fills MarcaTestina.
            .DefaultRad.MarcaContatoreIndiretto = EcBase.NullDef(objReader.Item("MarcaContatoreIndiretto"), "").ToString
            .DefaultRad.TipoContatoreIndiretto = EcBase.NullDef(objReader.Item("TipoContatoreIndiretto"), "").ToString
            .DefaultRad.ModelloContatoreIndiretto = EcBase.NullDef(objReader.Item("ModelloContatoreIndiretto"), "").ToString
            .DefaultRad.MarcaTestina = EcBase.NullDef(objReader.Item("MarcaTestinaTermostatica"), "").ToString
            .DefaultRad.TipoTestina = EcBase.NullDef(objReader.Item("TipoTestinaTermostatica"), "").ToString
            .DefaultRad.ModelloTestina = EcBase.NullDef(objReader.Item("ModelloTestinaTermostatica"), "").ToString

            ' The stored sensor value is shifted down by one and clamped at zero before the enum
            ' cast. For example, 2 becomes 1, while 1 or 0 both become 0.
            .SensoriTemperatura = CType(Math.Max(vintSensTemp - 1, 0), eContSensoriTemperatura)
            .EnergiaPerUR = CDbl(EcBase.NullDef(objReader.Item("EnergiaPerUR"), 0))
            ' The energy value counts as user-edited only when it is positive, so a null or 0
            ' value gives False.
            .EditEnergiaPerUR = (.EnergiaPerUR > 0)
            .ContabilizzazioneSeparata = CBool(EcBase.NullDef(objReader.Item("ContabilizzazioneSeparata"), False))
            .UsoContatoreCentrale = CBool(EcBase.NullDef(objReader.Item("UsoContatoreCentrale"), False))
            ' Device codes map to the two flags: 01 sets direct meters only, 02 and 05 set heat
            ' cost allocators only, and 03 and 04 set both. Any other value, including null,
            ' clears both flags.
            Select Case EcBase.NullDef(objReader.Item("CodiceDispositiviImpiegati"), "").ToString
                Case "01"
                    .ContDiretti = True
                    .Ripartitori = False
                Case "02"
                    .ContDiretti = False
                    .Ripartitori = True
                Case "03"
                    .ContDiretti = True
                    .Ripartitori = True
                Case "04"
                    .ContDiretti = True
                    .Ripartitori = True
                Case "05"
                    .ContDiretti = False
                    .Ripartitori = True
                Case Else
                    .ContDiretti = False
                    .Ripartitori = False
            End Select
            ' These columns are read only when IsKey reports them on the reader; otherwise the
            ' properties keep the values they already had.
            If IsKey(objReader, "PompaCircolazioneUnica") = True Then
                .PompaCircolazioneUnica = CBool(EcBase.NullDef(objReader.Item("PompaCircolazioneUnica"), 0))
            End If
            If IsKey(objReader, "TipoV") = True Then
                ' Only "u" selects Ute. Any other value, including null (which defaults to "e"),
                ' selects Edi.
                .TipoV = If(EcBase.NullDef(objReader.Item("TipoV"), "e").ToString = "u", Valvano.EcDitte.eArcType.Ute, Valvano.EcDitte.eArcType.Edi)
            End If
            If IsKey(objReader, "CodeV") = True Then
                .CodeV = EcBase.NullDef(objReader.Item("CodeV"), "").ToString
            End If
            If IsKey(objReader, "PathLavoroEC700Millesimi") = True Then
                .PathLavoroEC700Millesimi = EcBase.NullDef(objReader.Item("PathLavoroEC700Millesimi"), "").ToString
            End If
            If IsKey(objReader, "PathLavoroEC700Previsionale") = True Then
                .PathLavoroEC700Previsionale = EcBase.NullDef(objReader.Item("PathLavoroEC700Previsionale"), "").ToString
            End If
        End With

        Return True
    End Function

End Class

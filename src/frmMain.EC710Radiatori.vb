' Copies rows read through an OleDbDataReader onto Radiatore and RadCurva objects when converting
' EC710 data, and holds the Dispose override and designer layout of frmMain. The Radiatore
' overload copies text, numeric and flag columns first, then remaps the stored integer codes, then
' derives the two tube diameters through DiametroTubo. That last step depends on the tube material
' already remapped earlier in the same call. Both overloads fill the object passed ByRef in place
' and return True, so any problem with a column surfaces as an exception. The form offers four
' option buttons and an ESEGUI button.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows.Forms
Imports EcLib2
Imports EcArch
Imports Valvano.EcBase

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the existing robjItem in place rather than building a new one. Any property whose
    ''' guarded column is absent keeps the value robjItem already had, so the result also depends on
    ''' how the caller prepared it.
    ''' </summary>
    Private Function EC710V2toV3_Model(ByRef robjItem As Radiatore,
                                       ByVal objReader As OleDbDataReader) As Boolean
        With robjItem
            ' Each text column passes through NullDef with an empty-string default and then
            ' ToString. These twenty are read without a guard, so a reader lacking any of them
            ' makes the indexer throw and the call stops partway.
            .Descrizione = NullDef(objReader("Descrizione"), "").ToString
            .MarcaRadiatore = NullDef(objReader("MarcaRadiatore"), "").ToString
            .ModelloRadiatore = NullDef(objReader("ModelloRadiatore"), "").ToString
            .TipoRadiatore = NullDef(objReader("TipoRadiatore"), "").ToString
            .Valvola.Marca = NullDef(objReader("MarcaValvola"), "").ToString
            .Valvola.Modello = NullDef(objReader("ModelloValvola"), "").ToString
            .Valvola.Tipo = NullDef(objReader("TipoValvola"), "").ToString
            .Valvola.Diametro = NullDef(objReader("DiametroValvola"), "").ToString
            .Detentore.Marca = NullDef(objReader("MarcaDetentore"), "").ToString
            .Detentore.Modello = NullDef(objReader("ModelloDetentore"), "").ToString
            .Detentore.Tipo = NullDef(objReader("TipoDetentore"), "").ToString
            .Detentore.Diametro = NullDef(objReader("DiametroDetentore"), "").ToString
            .MarcaTestina = NullDef(objReader("MarcaTestina"), "").ToString
            .ModelloTestina = NullDef(objReader("ModelloTestina"), "").ToString
            .TipoTestina = NullDef(objReader("TipoTestina"), "").ToString
            .MarcaContatoreIndiretto = NullDef(objReader("MarcaContatoreIndiretto"), "").ToString
            .ModelloContatoreIndiretto = NullDef(objReader("ModelloContatoreIndiretto"), "").ToString
            .TipoContatoreIndiretto = NullDef(objReader("TipoContatoreIndiretto"), "").ToString
            .DatiProgrammazione = NullDef(objReader("DatiProgrammazioneContatoreIndiretto"), "").ToString
            .NumeroSerieContatoreIndiretto = NullDef(objReader("NumeroSerieContatoreIndiretto"), "").ToString

            ' Columns guarded by IsKey are read only when that check returns True, so rows from
            ' sources without these columns still convert. In that case the property is left
            ' untouched.
            If IsKey(objReader, "Posiz") = True Then .Posiz = NullDef(objReader("Posiz"), "").ToString
            If IsKey(objReader, "CodiceRadiatore") = True Then .CodiceRadiatore = NullDef(objReader("CodiceRadiatore"), "").ToString
            If IsKey(objReader, "CodiceValvola") = True Then .Valvola.Codice = NullDef(objReader("CodiceValvola"), "").ToString
            If IsKey(objReader, "CodiceDetentore") = True Then .Detentore.Codice = NullDef(objReader("CodiceDetentore"), "").ToString

            If IsKey(objReader, "NomeImmagine") = True Then .NomeImmagine = NullDef(objReader("NomeImmagine"), "").ToString
            If IsKey(objReader, "NoteRadiatore") = True Then .NoteRadiatore = NullDef(objReader("NoteRadiatore"), "").ToString


            ' Numeric columns here use 0 as the NullDef default, and the same guard rule applies.
            If IsKey(objReader, "Portata") = True Then .Portata = NullDef(objReader("Portata"), 0)
            If IsKey(objReader, "KValvola") = True Then .KValvola = NullDef(objReader("KValvola"), 0)
            If IsKey(objReader, "KvRich") = True Then .KvRich = NullDef(objReader("KvRich"), 0)
            If IsKey(objReader, "KvScelto") = True Then .KvScelto = NullDef(objReader("KvScelto"), 0)

            If IsKey(objReader, "Esponente") = True Then .Esponente = NullDef(objReader("Esponente"), 0)

            ' These numeric columns are read unconditionally with a default of 0, so a missing
            ' column throws just as with the text block above.
            .LarghezzaRadiatore = NullDef(objReader("LarghezzaRadiatore"), 0)
            .AltezzaRadiatore = NullDef(objReader("AltezzaRadiatore"), 0)
            .ProfonditaRadiatore = NullDef(objReader("ProfonditaRadiatore"), 0)
            .QnUNI50 = NullDef(objReader("QnUNI50"), 0)
            .NumElementiRadiatore = NullDef(objReader("NumElementiRadiatore"), 0)
            .Valvola.LunghezzaTubo = NullDef(objReader("LunghezzaTuboValvola"), 0)
            .Detentore.LunghezzaTubo = NullDef(objReader("LunghezzaTuboDetentore"), 0)
            .AltezzaTestinaDaTerra = NullDef(objReader("AltezzaTestinaDaTerra"), 0)
            .DistanzaTestinaDalRadiatore = NullDef(objReader("DistanzaTestinaDalRadiatore"), 0)
            .DistanzaDalRadiatore = NullDef(objReader("DistanzaDalRadiatore"), 0)
            .Altezza = NullDef(objReader("Altezza"), 0)
            .AltezzaSulRadiatorePerc = NullDef(objReader("AltezzaSulRadiatorePerc"), 0)
            If IsKey(objReader, "DistPompa") = True Then .DistPompa = NullDef(objReader("DistPompa"), 0)
            If IsKey(objReader, "MaggValvola") = True Then .MaggValvola = NullDef(objReader("MaggValvola"), 0)
            If IsKey(objReader, "CoeffC_UNI10200") = True Then .CoeffC_UNI10200 = NullDef(objReader("CoeffC_UNI10200"), 0)
            If IsKey(objReader, "DeltaT") = True Then .DeltaT = NullDef(objReader("DeltaT"), 0)
            If IsKey(objReader, "EditPotenzaRadiatore") = True Then .EditPotenzaRadiatore = NullDef(objReader("EditPotenzaRadiatore"), False)
            If IsKey(objReader, "PotenzaRadiatore") = True Then .PotenzaRadiatore = NullDef(objReader("PotenzaRadiatore"), 0)

            ' This value is floored at -1 but not shifted, unlike the lines after it. A stored 3
            ' stays 3, a stored -4 becomes -1, and null gives 0.
            .TipologiaRadiatoreUNI10200 = Math.Max(-1, CInt(NullDef(objReader("TipologiaRadiatoreUNI10200"), 0)))
            ' Stored codes from here on are one higher than the target values, so each is lowered
            ' by one and floored at 0. A stored 3 becomes 2, while 1, 0 and null all become 0.
            .TipoCalcolo = Math.Max(CInt(NullDef(objReader("TipoCalcolo"), 0)) - 1, 0)

            .Valvola.Posizione = Math.Max(CInt(NullDef(objReader("PosizioneValvola"), 0)) - 1, 0)
            .Valvola.Tipologia = Math.Max(CInt(NullDef(objReader("TipologiaValvola"), 0)) - 1, 0)
            .Valvola.MaterialeTubo = Math.Max(CInt(NullDef(objReader("MaterialeTuboValvola"), 0)) - 1, 0)

            .Detentore.Posizione = Math.Max(CInt(NullDef(objReader("PosizioneDetentore"), 0)) - 1, 0)
            .Detentore.Tipologia = Math.Max(CInt(NullDef(objReader("TipologiaDetentore"), 0)) - 1, 0)
            .Detentore.MaterialeTubo = Math.Max(CInt(NullDef(objReader("MaterialeTuboDetentore"), 0)) - 1, 0)

            .TipoLettura = Math.Max(CInt(NullDef(objReader("TipoLettura"), 0)) - 1, 0)
            .TipoInstallazione = Math.Max(CInt(NullDef(objReader("TipoInstallazione"), 0)) - 1, 0)
            .PareteInstallazione = Math.Max(CInt(NullDef(objReader("PareteInstallazione"), 0)) - 1, 0)
            .PosizioneInstallazione = Math.Max(CInt(NullDef(objReader("PosizioneInstallazione"), 0)) - 1, 0)

            ' This must follow the MaterialeTubo assignments above, because DiametroTubo chooses
            ' the inch or millimetre table from the already shifted material. Moving it earlier
            ' would decode the code against whatever material robjItem held before.
            .Valvola.DiametroTubo = DiametroTubo(NullDef(objReader("DiametroTuboValvola"), "").ToString,
                                                         .Valvola.MaterialeTubo)
            .Detentore.DiametroTubo = DiametroTubo(NullDef(objReader("DiametroTuboDetentore"), "").ToString,
                                                           .Detentore.MaterialeTubo)

            ' Val reads the leading number of the text, so "" gives 0 and "2x" gives 2. Math.Max
            ' then turns any negative result into 0.
            .MontaggioTestinaTermostatica = Math.Max(Val(NullDef(objReader("MontaggioTestinaTermostatica"), "")), 0)
            .InstallazioneTestinaSulLatoValvola = NullDef(objReader("InstallazioneTestinaSulLatoValvola"), False)
            .InstallazioneTestinaSuPareteAdiacente = NullDef(objReader("InstallazioneTestinaSuPareteAdiacente"), False)

            If IsKey(objReader, "BloccoUnico") = True Then .BloccoUnico = NullDef(objReader("BloccoUnico"), False)
            If IsKey(objReader, "MontanteVista") = True Then .MontanteVista = NullDef(objReader("MontanteVista"), False)

            ' VERSIONE CON CODICE 2.9
            ' Montante collegato su impianto ad un ripartitore, quindi a circolazione forzata.
            ' Se vale MontanteVista il valore vale sicuramente "MontanteConRipartitore"
            If .MontanteVista = True Then
                ' This only ever sets True; when MontanteVista is False the earlier value is kept.
                ' A MontanteConRipartitore column read just below replaces this value, so the
                ' derivation matters only for rows without that column.
                .MontanteConRipartitore = True
            End If

            ' VERSIONE CON CODICE 2.10
            ' Montante a circolazione forzata
            If IsKey(objReader, "MontanteConRipartitore") = True Then .MontanteConRipartitore = NullDef(objReader("MontanteConRipartitore"), False)

        End With

        ' There is no False path, so callers learn of failures only through exceptions.
        Return True

    End Function

    ''' <summary>
    ''' Maps a two-digit diameter code to a tube size. Only Ferro uses the inch sizes "01" to "04",
    ''' and every other material uses the millimetre sizes "01" to "05". Matching is exact, so "1",
    ''' or "05" with Ferro, gives None.
    ''' </summary>
    Private Function DiametroTubo(vstrDiam As String,
                                  vintMateriale As eMaterialeTubo) As eDiamTubo

        Select Case vintMateriale
            Case eMaterialeTubo.Ferro
                Select Case vstrDiam
                    Case "01" : Return eDiamTubo.INCH_3_8
                    Case "02" : Return eDiamTubo.INCH_1_2
                    Case "03" : Return eDiamTubo.INCH_3_4
                    Case "04" : Return eDiamTubo.INCH_1_1
                End Select

            ' Every material other than Ferro falls here, including any value not named in
            ' eMaterialeTubo.
            Case Else
                Select Case vstrDiam
                    Case "01" : Return eDiamTubo.MILL_10
                    Case "02" : Return eDiamTubo.MILL_12
                    Case "03" : Return eDiamTubo.MILL_14
                    Case "04" : Return eDiamTubo.MILL_16
                    Case "05" : Return eDiamTubo.MILL_18
                End Select
        End Select

        ' This is also reached for an empty string, which is what a null diameter column becomes
        ' in EC710V2toV3_Model.
        Return eDiamTubo.None

    End Function

    ''' <summary>
    ''' Copies only Posizione as text and Kv with a default of 0. Every other RadCurva property
    ''' keeps its prior value, and both columns are read unguarded.
    ''' </summary>
    Private Function EC710V2toV3_Model(ByRef robjItem As RadCurva,
                                       ByVal objReader As OleDbDataReader) As Boolean
        With robjItem
            .Posizione = NullDef(objReader("Posizione"), "").ToString
            .Kv = NullDef(objReader("Kv"), 0)
        End With

        Return True

    End Function

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes base disposal run even if disposing the components throws.
        Try
            ' Components are disposed only on an explicit Dispose call, not during finalisation,
            ' and only when the container is not Nothing.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificato in Progettazione Windows Form.  
    'Non modificarlo mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.optAnagrafica = New System.Windows.Forms.RadioButton()
        Me.optAccess2SqlCe = New System.Windows.Forms.RadioButton()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.optEC700v5v6 = New System.Windows.Forms.RadioButton()
        Me.optEC710v2v3 = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'optAnagrafica
        '
        Me.optAnagrafica.AutoSize = True
        Me.optAnagrafica.Location = New System.Drawing.Point(12, 35)
        Me.optAnagrafica.Name = "optAnagrafica"
        Me.optAnagrafica.Size = New System.Drawing.Size(299, 17)
        Me.optAnagrafica.TabIndex = 2
        Me.optAnagrafica.Text = "Copia dati da 'Archivi Anagrafica' ad 'Archivio Componenti'"
        Me.optAnagrafica.UseVisualStyleBackColor = True
        '
        'optAccess2SqlCe
        '
        Me.optAccess2SqlCe.AutoSize = True
        Me.optAccess2SqlCe.Checked = True
        Me.optAccess2SqlCe.Location = New System.Drawing.Point(12, 12)
        Me.optAccess2SqlCe.Name = "optAccess2SqlCe"
        Me.optAccess2SqlCe.Size = New System.Drawing.Size(381, 17)
        Me.optAccess2SqlCe.TabIndex = 3
        Me.optAccess2SqlCe.TabStop = True
        Me.optAccess2SqlCe.Text = "Copia dati 'Archivi Componenti' dal formato Access al formato Sql Server CE"
        Me.optAccess2SqlCe.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(280, 153)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(120, 36)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "ESEGUI"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'optEC700v5v6
        '
        Me.optEC700v5v6.AutoSize = True
        Me.optEC700v5v6.Location = New System.Drawing.Point(12, 58)
        Me.optEC700v5v6.Name = "optEC700v5v6"
        Me.optEC700v5v6.Size = New System.Drawing.Size(367, 17)
        Me.optEC700v5v6.TabIndex = 5
        Me.optEC700v5v6.Text = "Copia archivi utente EC700 dalla versione 3,4,5 alla versione successiva"
        Me.optEC700v5v6.UseVisualStyleBackColor = True
        '
        'optEC710v2v3
        '
        Me.optEC710v2v3.AutoSize = True
        Me.optEC710v2v3.Location = New System.Drawing.Point(12, 81)
        Me.optEC710v2v3.Name = "optEC710v2v3"
        Me.optEC710v2v3.Size = New System.Drawing.Size(323, 17)
        Me.optEC710v2v3.TabIndex = 6
        Me.optEC710v2v3.Text = "Copia lavoro EC710 dalla versione 1,2 alla versione successiva"
        Me.optEC710v2v3.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(412, 201)
        Me.Controls.Add(Me.optEC710v2v3)
        Me.Controls.Add(Me.optEC700v5v6)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.optAccess2SqlCe)
        Me.Controls.Add(Me.optAnagrafica)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = " - UTILITA' DI CONVERSIONE ARCHIVI E LAVORI -"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

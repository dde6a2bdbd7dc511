' Copies the columns of the reader's current row onto an existing Regolazione, Edificio or
' Appartamento object through three overloads of EC710V2toV3_Model, chosen by the type of the
' object passed. The caller must already have moved the reader onto a row, and the object is
' filled in place rather than replaced. Each column goes through NullDef with a fallback of 0, an
' empty string, False or Now(). Every overload returns True on all of its paths.
Imports EcLib2
Imports Valvano
Imports MiroTro.Costanti
Imports MiroTro.Utility

Partial Public Class frmMain
    Inherits Form

#Region " Private Methods "

    ''' <summary>
    ''' Fills a Regolazione from its row. Numeric columns fall back to 0, text columns to an empty
    ''' string and flags to False.
    ''' </summary>
    Private Function EC710V2toV3_Model(ByRef robjItem As Regolazione, ByVal objReader As OleDb.OleDbDataReader) As Boolean

        With robjItem

            .DTpr = NullDef(objReader("DTpr"), 0)
            .DTpraa = NullDef(objReader("DTpraa"), 0)
            .DTpror = NullDef(objReader("DTpror"), 0)
            .DPminrad = NullDef(objReader("DPminrad"), 0)
            .DPtor = NullDef(objReader("DPtor"), 0)
            .DPvlvmax = NullDef(objReader("DPvlvmax"), 0)
            ' The single Kvagg value becomes one RadCurva labelled "1". Add appends it, so any
            ' items already in KvAggItems stay, and a second call on the same object leaves two
            ' entries.
            .KvAggItems.Add(New RadCurva("1", NullDef(objReader("Kvagg"), 0)))

            .Kvcont = NullDef(objReader("Kvcont"), 0)
            .Kvgen = NullDef(objReader("Kvgen"), 0)
            .Gpmpmax = NullDef(objReader("Gpmpmax"), 0)
            ' ToString runs after the fallback, so a null text column gives an empty string and
            ' never Nothing.
            .MarcaC = NullDef(objReader("MarcaC"), "").ToString()
            .MarcaG = NullDef(objReader("MarcaG"), "").ToString()
            .MarcaP = NullDef(objReader("MarcaP"), "").ToString()
            .ModelloC = NullDef(objReader("ModelloC"), "").ToString()
            .ModelloG = NullDef(objReader("ModelloG"), "").ToString()
            .ModelloP = NullDef(objReader("ModelloP"), "").ToString()
            .TipoC = NullDef(objReader("TipoC"), "").ToString()
            .TipoG = NullDef(objReader("TipoG"), "").ToString()
            .TipoP = NullDef(objReader("TipoP"), "").ToString()
            .Agg = NullDef(objReader("Agg"), False)
            .Contat = NullDef(objReader("Contat"), False)
            .Gener = NullDef(objReader("Gener"), False)
            .TipoImp = NullDef(objReader("TipoImp"), 0)


        End With

        ' No path returns False. If a column is missing, the reader's indexer raises an exception,
        ' so the caller gets no False result to test.
        Return True

    End Function

    ''' <summary>
    ''' Fills an Edificio with its address, central-meter data and administrator contact data. Every
    ''' text column falls back to an empty string.
    ''' </summary>
    Private Function EC710V2toV3_Model(ByRef robjItem As Edificio, ByVal objReader As OleDb.OleDbDataReader) As Boolean

        With robjItem

            .Descrizione = NullDef(objReader("Descrizione"), "").ToString
            .Via = NullDef(objReader("Via"), "").ToString
            .NumeroCivico = NullDef(objReader("NumeroCivico"), "").ToString
            .Comune = NullDef(objReader("Comune"), "").ToString
            .Provincia = NullDef(objReader("Provincia"), "").ToString
            .Cap = NullDef(objReader("Cap"), "").ToString
            .MarcaContatoreCentrale = NullDef(objReader("MarcaContatoreCentrale"), "").ToString
            .TipoContatoreCentrale = NullDef(objReader("TipoContatoreCentrale"), "").ToString
            .ModelloContatoreCentrale = NullDef(objReader("ModelloContatoreCentrale"), "").ToString
            .CognomeAmministratore = NullDef(objReader("CognomeAmministratore"), "").ToString
            .NomeAmministratore = NullDef(objReader("NomeAmministratore"), "").ToString
            .SocietaDiAmministrazione = NullDef(objReader("SocietaDiAmministrazione"), "").ToString
            .ViaAmministratore = NullDef(objReader("ViaAmministratore"), "").ToString
            .NumeroCivicoAmministratore = NullDef(objReader("NumeroCivicoAmministratore"), "").ToString

            .ComuneAmministratore = NullDef(objReader("ComuneAmministratore"), "").ToString
            .ProvinciaAmministratore = NullDef(objReader("ProvinciaAmministratore"), "").ToString
            .CapAmministratore = NullDef(objReader("CapAmministratore"), "").ToString
            .TelefonoAmministratore = NullDef(objReader("TelefonoAmministratore"), "").ToString
            .FaxAmministratore = NullDef(objReader("FaxAmministratore"), "").ToString
            .EmailAmministratore = NullDef(objReader("EmailAmministratore"), "").ToString
            ' The property and the column have different names: UsoContatoreEdificio is read from
            ' UsoContatoreCentrale.
            .UsoContatoreEdificio = NullDef(objReader("UsoContatoreCentrale"), False)

        End With

        Return True

    End Function

    ''' <summary>
    ''' Fills an Appartamento. Two zone columns are optional, and the device code is turned into a
    ''' pair of flags.
    ''' </summary>
    Private Function EC710V2toV3_Model(ByRef robjItem As Appartamento, ByVal objReader As OleDb.OleDbDataReader) As Boolean

        With robjItem

            .Descrizione = NullDef(objReader("Descrizione"), "").ToString
            .Scala = NullDef(objReader("Scala"), "").ToString
            .Piano = NullDef(objReader("Piano"), "").ToString
            .NomeOccupante = NullDef(objReader("NomeOccupante"), "").ToString
            .TelefonoOccupante = NullDef(objReader("TelefonoOccupante"), "").ToString
            .NomeProprietario = NullDef(objReader("NomeProprietario"), "").ToString
            .SocietaProprietario = NullDef(objReader("SocietaProprietario"), "").ToString
            .ViaProprietario = NullDef(objReader("ViaProprietario"), "").ToString
            .NumeroCivicoProprietario = NullDef(objReader("NumeroCivicoProprietario"), "").ToString
            .ComuneProprietario = NullDef(objReader("ComuneProprietario"), "").ToString
            .ProvinciaProprietario = NullDef(objReader("ProvinciaProprietario"), "").ToString
            .CapProprietario = NullDef(objReader("CapProprietario"), "").ToString
            .TelefonoProprietario = NullDef(objReader("TelefonoProprietario"), "").ToString
            .FaxProprietario = NullDef(objReader("FaxProprietario"), "").ToString
            .EmailProprietario = NullDef(objReader("EmailProprietario"), "").ToString
            .MarcaContatoreDiretto = NullDef(objReader("MarcaContatoreDiretto"), "").ToString
            .TipoContatoreDiretto = NullDef(objReader("TipoContatoreDiretto"), "").ToString
            .ModelloContatoreDiretto = NullDef(objReader("ModelloContatoreDiretto"), "").ToString

            ' The zone description is read only when IsKey returns True for that column. Otherwise
            ' DescZonaEC700 keeps whatever value it already had, so the caller's object decides
            ' the default.
            If IsKey(objReader, "DescZonaEC700") Then
                .DescZonaEC700 = NullDef(objReader("DescZonaEC700"), "").ToString
            End If

            ' A null survey date becomes the current time at the moment of conversion. CDate then
            ' turns the result into a Date.
            .DataRilievo = CDate(NullDef(objReader("DataRilievo"), Now()))
            .InserimentoManuale = NullDef(objReader("InserimentoManuale"), False)
            .PotenzaInstallata = NullDef(objReader("PotenzaInstallata"), 0)
            ' The column name ends in "Raffr" while the property ends in "Raff". Cooling is enabled
            ' first, since the power is ignored while it is disabled. Null or 0 gives False, and
            ' any other value gives True.
            .EnableRaffr = (NullDef(objReader("PotenzaInstallataRaffr"), 0) <> 0)
            .PotenzaInstallataRaff = NullDef(objReader("PotenzaInstallataRaffr"), 0)

            ' As with the description, NumeroZonaEC700 keeps its earlier value when IsKey returns
            ' False.
            If IsKey(objReader, "NumeroZonaEC700") Then
                .NumeroZonaEC700 = NullDef(objReader("NumeroZonaEC700"), 0)
            End If

            ' The code is matched as an exact string. "01" sets only ContDiretti, "02" and "05"
            ' set only Ripartitori, and "03" and "04" set both. A null becomes "" and falls to
            ' Case Else, as does any other text, such as "1" without its leading zero, which
            ' clears both flags.
            Select Case NullDef(objReader("CodiceDispositiviImpiegati"), "").ToString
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

            ' A null UsoCollettivo gives False.
            .UsoCollettivo = NullDef(objReader("UsoCollettivo"), False)

        End With

        ' This path always returns True, as in the other overloads.
        Return True

    End Function

#End Region

End Class

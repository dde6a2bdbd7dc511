Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Threading

''' <summary>
''' The job model's public calls, on a job built by hand: two buildings, three apartments of 1000
''' W each (one radiator each) and a valve curve on every radiator.
''' </summary>
Public Class ModelTests

    ''' <summary>
    ''' Building 1 gets one apartment and building 2 gets two (the inner loop runs 1 To intE). Each
    ''' radiator's power is typed in, its valve brand and code depend on the building, and its three
    ''' curve points rise in Kv.
    ''' </summary>
    Private Shared Function NuovoLavoro() As DataModel
        Dim objM As New DataModel
        objM.PompaCircolazioneUnica = True
        For intE = 1 To 2
            Dim objE As New Edificio(objM)
            objM.Edifici.Add(objE)
            For intA = 1 To intE
                Dim objA As New Appartamento(objE)
                objE.Appartamenti.Add(objA)
                ' The new radiator is added to the apartment by the next line.
                Dim objR = objM.NewRadiatore(objA)
                objA.Radiatori.Add(objR)
                objR.EditPotenzaRadiatore = True
                objR.PotenzaRadiatore = 1000
                objR.KValvola = 1
                objR.Valvola.Marca = If(intE = 1, "Alfa", "Beta")
                objR.Valvola.Codice = "V" & intE
                objR.Curve.Add(New RadCurva("1", 0.02))
                objR.Curve.Add(New RadCurva("2", 0.05))
                objR.Curve.Add(New RadCurva("3", 0.1))
            Next
        Next
        ' Links the hand-built tree once it is complete; the ownership test below relies on these
        ' parents.
        objM.SetParents()
        Return objM
    End Function

    <Fact>
    Public Sub RadiatorOutputFollowsSizesCoefficientsAndPipes()
        Dim objR As New Radiatore
        objR.TipoCalcolo = eTipoCalcPotenza.UNI_10200
        objR.TipologiaRadiatoreUNI10200 = eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo50mm
        objR.LarghezzaRadiatore = 80
        objR.AltezzaRadiatore = 600
        objR.ProfonditaRadiatore = 100
        Assert.Equal(18000, objR.CoeffC_UNI10200)
        Assert.Equal(159, objR.PotenzaRadiatore)
        ' 1/2" iron pipe, 1250 mm: 34 (34.49 rounded) * 1.25 = 42.5, rounded to even.
        objR.Valvola.MaterialeTubo = eMaterialeTubo.Ferro
        objR.Valvola.DiametroTubo = eDiamTubo.INCH_1_2
        objR.Valvola.LunghezzaTubo = 1250
        Assert.Equal(42, objR.Valvola.EmissioneTubo)
        Assert.Equal(201, objR.PotenzaTotale)
        ' EN 442: the rating at 60 K from the one at 50 K, and ten elements give about ten ratings.
        objR.TipoCalcolo = eTipoCalcPotenza.UNI_EN_442
        objR.QnUNI50 = 100
        objR.DeltaT = 50
        objR.NumElementiRadiatore = 10
        Assert.Equal(127, objR.Qn60C)
        Assert.InRange(objR.PotenzaRadiatore, 1265, 1275)
        Assert.NotEqual(0, objR.CoeffC_UNIEN442)
    End Sub

    <Fact>
    Public Sub ThousandthsAddUpTo1000AndCertificatesAreNumbered()
        Dim objM = NuovoLavoro()
        Assert.True(objM.CalcoloPotInstallataRisc())
        Dim adblM = objM.Appartamenti().Select(Function(a) a.MillesimiRisc).ToArray()
        ' Three equal powers give 1000/3 each. The remainder goes to the first apartment, 333.334
        ' + 333.333 + 333.333, so the sum is exactly 1000.
        Assert.Equal(New Double() {333.334, 333.333, 333.333}, adblM.Select(Function(d) Math.Round(d, 3)).ToArray())
        Assert.Equal(1000, Math.Round(adblM.Sum(), 6))
        ' No cooling power: nothing is shared out.
        Assert.False(objM.CalcoloPotInstallataRaff())
        Assert.True(objM.CalcoloNumeroCert())
        ' Certificates are numbered 1 to 3 in apartment order.
        Assert.Equal({1, 2, 3}, objM.Appartamenti().Select(Function(a) CInt(a.NumeroCert)).ToArray())
    End Sub

    <Fact>
    Public Sub TypedInValuesSurviveTheSavedJob()
        Dim objM = NuovoLavoro()
        objM.TipoV = Valvano.EcDitte.eArcType.Ute
        objM.Appartamenti()(0).InserimentoManuale = True
        objM.Appartamenti()(0).PotenzaInstallata = 1500
        objM.Radiatori()(0).EditK = True
        objM.Radiatori()(0).K = 0.8
        Dim strFile = Path.Combine(NewFolder(), "DataModel.xml")
        ' Saved by the library's XmlSaveToFile and read back with a plain XmlSerializer. Only the
        ' first apartment has a typed-in 1500; the other two read 1000, the power of their
        ' radiator.
        Assert.True(Valvano.EcBase.XmlSaveToFile(objM, strFile, False, Nothing))
        Using objStream = File.OpenRead(strFile)
            objM = CType(New Xml.Serialization.XmlSerializer(GetType(DataModel)).Deserialize(objStream), DataModel)
        End Using
        Assert.Equal({1500, 1000, 1000}, objM.Appartamenti().Select(Function(a) a.PotenzaInstallata).ToArray())
        Assert.Equal(0.8, objM.Radiatori()(0).K)
    End Sub

    Private Shared Function Preregola(ByVal intTipoImp As Byte) As DataModel
        ' Invariant culture, so the ToString of the expected position in the presetting test
        ' writes a dot whatever the machine's culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim objM = NuovoLavoro()
        With objM.Regolazione
            .DTpr = 20
            .DTpraa = 60
            .DPminrad = 10
            .TipoImp = intTipoImp
        End With
        ' CalcoloQrad takes a progress-reporting worker. An empty result means success; a result
        ' starting with "x" means it did not settle.
        Dim objWorker As New BackgroundWorker With {.WorkerReportsProgress = True}
        Assert.Equal("", objM.Regolazione.CalcoloQrad(objWorker))
        ' Settled, the flow is the radiators' flows added up, on the curve's scale.
        Assert.Equal(objM.Radiatori().Sum(Function(r) r.Portata) / 1000, objM.Regolazione.cGpr, 6)
        Return objM
    End Function

    <Fact>
    Public Sub ValvePresettingGivesEachRadiatorAPositionAndKv()
        ' 1000 W at DTpr 20 is 43 l/h; past the pipe's drop the Kv needed is a little under 43,
        ' about 0.042 on the curve's scale: the first point that reaches it is "2".
        For Each objR In Preregola(0).Radiatori()
            Assert.InRange(objR.KvRich, 40, 43)
            Assert.Equal("2", objR.Posiz)
            ' KvScelto is point "2", 0.05, scaled back by 1000: 50.
            Assert.Equal(50, objR.KvScelto, 6)
        Next
        ' With TipoImp 1 the position is read off the curve between "1" (0.02) and "2" (0.05).
        For Each objR In Preregola(1).Radiatori()
            ' Example: a KvRich of 41 gives 0.041, and (0.041 - 0.02) / 0.03 = 0.7, so the
            ' expected position is "1.7".
            Assert.Equal(Math.Round(1 + (objR.KvRich / 1000 - 0.02) / 0.03, 1).ToString(), objR.Posiz)
            Assert.Equal(objR.KvRich, objR.KvScelto, 6)
        Next
    End Sub

    <Fact>
    Public Sub APresettingThatNeverSettlesSaysSo()
        ' One radiator whose pick flips between two positions on every pass.
        Dim objE = NuovoLavoro().Edifici(0)
        Dim objR = objE.Radiatori()(0)
        objR.Curve.Clear()
        objR.Curve.Add(New RadCurva("1", 0.06))
        objR.Curve.Add(New RadCurva("2", 0.12))
        objE.Regolazione.DTpror = 20
        Assert.StartsWith("x", objE.Regolazione.CalcoloQrad(New BackgroundWorker With {.WorkerReportsProgress = True}))
    End Sub

    <Fact>
    Public Sub BillsOfMaterialsGroupAndCount()
        Dim objM = NuovoLavoro()
        ' Marks building 1's only radiator as the riser.
        objM.Radiatori()(0).MontanteVista = True
        ' The riser (building 1's only radiator) is left out of the Dist lists, not of the Group ones.
        Dim lstDist = objM.DistValvole()
        Assert.Equal({"Beta"}, lstDist.Select(Function(g) g.Marca).ToArray())
        Assert.Equal({2}, lstDist.Select(Function(g) g.Numero).ToArray())
        ' GroupValvole keeps the riser, so V1 still counts its one valve next to V2's two.
        Assert.Equal({"V2", "V1"}, objM.GroupValvole.Select(Function(g) g.Codice).ToArray())
        Assert.Equal({2, 1}, objM.GroupValvole.Select(Function(g) g.Numero).ToArray())
        Assert.Single(objM.DistRadiatori())
        Assert.Equal(3, objM.DistRadiatori()(0).NumElementiRadiatore)
    End Sub

    <Fact>
    Public Sub StatisticsCountTheWholeJobOrOneBuilding()
        Dim objM = NuovoLavoro()
        objM.Radiatori()(0).MontanteVista = True
        Dim objS = objM.Statistiche
        ' Radiatori is 2 and not 3 because the riser is counted under Montanti instead.
        Assert.Equal(2, objS.Edifici)
        Assert.Equal(3, objS.Appartamenti)
        Assert.Equal(2, objS.Radiatori)
        Assert.Equal(1, objS.Montanti)
        ' Setting Edificio to building 2 narrows every count to it: two apartments, two radiators,
        ' no riser.
        objS.Edificio = objM.Edifici(1)
        Assert.Equal(2, objS.Appartamenti)
        Assert.Equal(2, objS.Radiatori)
        Assert.Equal(0, objS.Montanti)
    End Sub

    <Fact>
    Public Sub NewAndClonedElementsBelongToTheirOwners()
        Dim objM = NuovoLavoro()
        objM.DefaultRad.MarcaRadiatore = "Gamma"
        Dim objA = objM.Appartamenti()(0)
        ' The apartment already holds one radiator, hence the number 2 in the description, and the
        ' brand is taken from DefaultRad.
        Dim objR = objM.NewRadiatore(objA)
        Assert.Equal("Nuovo radiatore 2", objR.Descrizione)
        Assert.Equal("Gamma", objR.MarcaRadiatore)
        Assert.Same(objA, objR.Parent)
        ' The new radiator gets its own valve, not the default's.
        Assert.NotSame(objM.DefaultRad.Valvola, objR.Valvola)
        ' The clone copies the apartments, radiators and valves and points each parent at its
        ' copy, and the copy still reaches the same model through GrandFather.
        Dim objE = CType(objM.Edifici(0).Clone(), Edificio)
        Dim objCopia = objE.Appartamenti(0)
        Assert.NotSame(objM.Edifici(0).Appartamenti(0), objCopia)
        Assert.Same(objE, objCopia.Parent)
        Assert.Same(objCopia, objCopia.Radiatori(0).Parent)
        Assert.Same(objCopia.Radiatori(0), objCopia.Radiatori(0).Valvola.Parent)
        Assert.Same(objM, objCopia.Radiatori(0).Valvola.GrandFather(GetType(DataModel)))
    End Sub

    <Fact>
    Public Sub DescriptionsAndTheRadiatorPicture()
        Dim objR As New Radiatore With {.MarcaRadiatore = "Alfa", .ModelloRadiatore = "S1", .TipoRadiatore = "600"}
        objR.TipoCalcolo = eTipoCalcPotenza.UNI_EN_442
        ' The long description puts marca, serie and modello on three vbCr-separated lines with
        ' padded labels; the single-line form joins them with " / ".
        Assert.Equal("Marca:   Alfa" & vbCr & "Serie:     S1" & vbCr & "Modello: 600", objR.DescrRadiatore)
        Assert.Equal("Alfa / S1 / 600", objR.DescrRadiatoreInRiga)
        ' With no image bytes the RTF is empty.
        Assert.Equal("", objR.RadImgRtf)
        ' The type, meter and head pictures are not in this build: no picture, no failure.
        Assert.Equal({"", "", ""}, {objR.TpRadUNI10200ImgRtf(1), objR.PosizioneContatoreIMG2Rtf, objR.PosizioneTestinaIMG2Rtf})
        Using objBmp As New Bitmap(40, 20), objStream As New MemoryStream
            objBmp.Save(objStream, ImageFormat.Png)
            objR.RadImmagine = objStream.ToArray()
        End Using
        ' A 40x20 PNG gives picw40 and pich20, goal sizes 3.75 times those (150 and 75), then the
        ' picture bytes in hex, starting with the PNG file's own first bytes.
        Assert.StartsWith("{\rtf1{\pict\pngblip\picw40\pich20\picwgoal150\pichgoal75 89504E47", objR.RadImgRtf)
    End Sub

End Class

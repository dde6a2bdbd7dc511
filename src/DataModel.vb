' Holds one whole heating project: header texts for the study, client, designer and condominium,
' the metering options, and the list of buildings from which every apartment and radiator is
' reached. Most scalar properties share one setter pattern: store the value only when it differs,
' then call SetModified and raise NotifyPropertyChanged. Appartamenti and Radiatori flatten
' Edifici into fresh lists on every call. The Dist and Group members group those lists into
' counted rows, and CalcoloPotInstallata turns installed power into thousandths that add up to
' 1000. NewRadiatore clones DefaultRad, which both constructors create together with Regolazione
' and Statistiche, passing Me as their parent.
Imports System.Xml.Serialization
Imports Valvano.ComboLib.modComboLib

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class DataModel
    Inherits Valvano.BaseDataModel

    ''' <summary>
    ''' Creates the three child objects with this model as their parent, so DefaultRad, Regolazione
    ''' and Statistiche are never Nothing after construction; the XML serializer can later replace
    ''' the first two through their public setters.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _DefaultRad = New Radiatore(Me)
        _Regolazione = New Regolazione(Me)
        _Statistiche = New Statistica(Me)
    End Sub

    ''' <summary>
    ''' Same setup as the parameterless constructor but attached to a parent element; any change to
    ''' the child objects created here must be made in both constructors.
    ''' </summary>
    Public Sub New(parent As Valvano.ElementoGenerico)
        MyBase.New(parent)
        _DefaultRad = New Radiatore(Me)
        _Regolazione = New Regolazione(Me)
        _Statistiche = New Statistica(Me)
    End Sub

    Private mstrNomeStudio As String = ""
    Public Property NomeStudio() As String
        Get
            Return mstrNomeStudio
        End Get
        Set(ByVal value As String)
            ' The inequality check keeps a binding that writes back an unchanged value from
            ' marking the model modified or raising a notification; with VB string comparison,
            ' Nothing and "" compare equal, so swapping one for the other counts as no change.
            If mstrNomeStudio <> value Then
                mstrNomeStudio = value
                SetModified()
                NotifyPropertyChanged("NomeStudio")
            End If
        End Set
    End Property

    Private mstrIndirizzoStudio As String = ""
    Public Property IndirizzoStudio() As String
        Get
            Return mstrIndirizzoStudio
        End Get
        Set(ByVal value As String)
            If mstrIndirizzoStudio <> value Then
                mstrIndirizzoStudio = value
                SetModified()
                NotifyPropertyChanged("IndirizzoStudio")
            End If
        End Set
    End Property

    Private mstrNomeCommittente As String = ""
    Public Property NomeCommittente() As String
        Get
            Return mstrNomeCommittente
        End Get
        Set(ByVal value As String)
            If mstrNomeCommittente <> value Then
                mstrNomeCommittente = value
                SetModified()
                NotifyPropertyChanged("NomeCommittente")
            End If
        End Set
    End Property

    Private mstrIndirizzoCommittente As String = ""
    Public Property IndirizzoCommittente() As String
        Get
            Return mstrIndirizzoCommittente
        End Get
        Set(ByVal value As String)
            If mstrIndirizzoCommittente <> value Then
                mstrIndirizzoCommittente = value
                SetModified()
                NotifyPropertyChanged("IndirizzoCommittente")
            End If
        End Set
    End Property

    Private mstrNomeProgettista As String = ""
    Public Property NomeProgettista() As String
        Get
            Return mstrNomeProgettista
        End Get
        Set(ByVal value As String)
            If mstrNomeProgettista <> value Then
                mstrNomeProgettista = value
                SetModified()
                NotifyPropertyChanged("NomeProgettista")
            End If
        End Set
    End Property

    Private mstrIndirizzoProgettista As String = ""
    Public Property IndirizzoProgettista() As String
        Get
            Return mstrIndirizzoProgettista
        End Get
        Set(ByVal value As String)
            If mstrIndirizzoProgettista <> value Then
                mstrIndirizzoProgettista = value
                SetModified()
                NotifyPropertyChanged("IndirizzoProgettista")
            End If
        End Set
    End Property

    Private mstrNomeCondominio As String = ""
    Public Property NomeCondominio() As String
        Get
            Return mstrNomeCondominio
        End Get
        Set(ByVal value As String)
            If mstrNomeCondominio <> value Then
                mstrNomeCondominio = value
                SetModified()
                NotifyPropertyChanged("NomeCondominio")
            End If
        End Set
    End Property

    Private mstrIndirizzoCondominio As String = ""
    Public Property IndirizzoCondominio() As String
        Get
            Return mstrIndirizzoCondominio
        End Get
        Set(ByVal value As String)
            If mstrIndirizzoCondominio <> value Then
                mstrIndirizzoCondominio = value
                SetModified()
                NotifyPropertyChanged("IndirizzoCondominio")
            End If
        End Set
    End Property

    Private mstrCFCondominio As String = ""
    Public Property CFCondominio() As String
        Get
            Return mstrCFCondominio
        End Get
        Set(ByVal value As String)
            If mstrCFCondominio <> value Then
                mstrCFCondominio = value
                SetModified()
                NotifyPropertyChanged("CFCondominio")
            End If
        End Set
    End Property

    Private mblnContDiretti As Boolean = False
    Public Property ContDiretti() As Boolean
        Get
            Return mblnContDiretti
        End Get
        Set(ByVal value As Boolean)
            ' Setting the current value again returns at once, before the apartment check, so no
            ' confirmation dialog appears.
            If mblnContDiretti = value Then Exit Property
            ' The apartments are checked against the proposed value paired with the current
            ' Ripartitori; if the user declines, the field keeps its old value and nothing is
            ' notified.
            If ControllaCoerenzaDispositiviAppartamenti(value, Me.Ripartitori) = False Then Exit Property
            mblnContDiretti = value
            SetModified()
            NotifyPropertyChanged("ContDiretti")
        End Set
    End Property

    Private mblnRipartitori As Boolean = False
    Public Property Ripartitori() As Boolean
        Get
            Return mblnRipartitori
        End Get
        Set(ByVal value As Boolean)
            If mblnRipartitori = value Then Exit Property
            ' Mirror of ContDiretti: the proposed value is paired with the current ContDiretti,
            ' and a refusal leaves the field unchanged.
            If ControllaCoerenzaDispositiviAppartamenti(Me.ContDiretti, value) = False Then Exit Property
            mblnRipartitori = value
            SetModified()
            NotifyPropertyChanged("Ripartitori")
        End Set
    End Property

    ''' <summary>
    ''' Returns True with no prompt when there are no apartments or every apartment accepts the
    ''' combination; otherwise it shows a Yes/No box and returns False only on No, so this model
    ''' setter can block on user input.
    ''' </summary>
    Private Function ControllaCoerenzaDispositiviAppartamenti(vblnContDiretti As Boolean, vblnRipartitori As Boolean) As Boolean
        Dim blnRes = True
        ' blnRes is overwritten on each pass, so the Exit For is what keeps a False result from
        ' being overwritten by a later apartment that passes.
        For Each objA In Appartamenti()
            blnRes = objA.ControllaCoerenzaDispositivi(vblnContDiretti, vblnRipartitori)
            If blnRes = False Then Exit For
        Next
        If blnRes = False Then
            If MsgBox("Attenzione: alcuni appartamenti utilizzano dispositivi diversi da quelli selezionati. Applicando questa modifica sarà necessario modificare le impostazioni di questi appartamenti. Si vuole continuare ugualmente?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.No Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a new list on each read, so callers can change the returned list without affecting
    ''' later reads; the middle constructor argument (the Sigla) is empty for every entry.
    ''' </summary>
    <XmlIgnore()> Public Shared ReadOnly Property ComboMontaggioTestina() As List(Of ComboTemplateListBase(Of eMontaggioTestina))
        Get
            Dim lst As New List(Of ComboTemplateListBase(Of eMontaggioTestina))
            lst.Add(New ComboTemplateListBase(Of eMontaggioTestina)(eMontaggioTestina.Con_volantino_manuale, "", "Con volantino manuale"))
            lst.Add(New ComboTemplateListBase(Of eMontaggioTestina)(eMontaggioTestina.Diretto_su_radiatore, "", "Diretto su radiatore"))
            lst.Add(New ComboTemplateListBase(Of eMontaggioTestina)(eMontaggioTestina.Diretto_su_radiatore_RINFORZATO, "", "Diretto su radiatore (tipo rinforzato)"))
            lst.Add(New ComboTemplateListBase(Of eMontaggioTestina)(eMontaggioTestina.Con_sensore_a_distanza, "", "Con sensore a distanza"))
            lst.Add(New ComboTemplateListBase(Of eMontaggioTestina)(eMontaggioTestina.Con_comando_a_distanza, "", "Con comando a distanza"))
            Return lst
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the entries whose Sigla is "F", the four inch sizes; the None entry has an empty
    ''' Sigla, so it appears only in ComboDiamAll.
    ''' </summary>
    <XmlIgnore()> Public Shared ReadOnly Property ComboDiamInch() As List(Of ComboTemplateListBase(Of eDiamTubo))
        Get
            Return (From o In ComboDiamAll Where o.Sigla = "F").ToList
        End Get
    End Property
    ''' <summary>
    ''' Keeps only the entries whose Sigla is "P", the five millimetre sizes from 10 to 18 mm.
    ''' </summary>
    <XmlIgnore()> Public Shared ReadOnly Property ComboDiamMill() As List(Of ComboTemplateListBase(Of eDiamTubo))
        Get
            Return (From o In ComboDiamAll Where o.Sigla = "P").ToList
        End Get
    End Property
    ''' <summary>
    ''' The Sigla is what ComboDiamInch and ComboDiamMill filter on; a new size must carry "F" or
    ''' "P" to show up in those lists.
    ''' </summary>
    <XmlIgnore()> Public Shared ReadOnly Property ComboDiamAll() As List(Of ComboTemplateListBase(Of eDiamTubo))
        Get
            Dim lst As New List(Of ComboTemplateListBase(Of eDiamTubo))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.None, "", "-"))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.INCH_3_8, "F", "3/8"""))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.INCH_1_2, "F", "1/2"""))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.INCH_3_4, "F", "3/4"""))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.INCH_1_1, "F", "1"""))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.MILL_10, "P", "10 mm"))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.MILL_12, "P", "12 mm"))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.MILL_14, "P", "14 mm"))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.MILL_16, "P", "16 mm"))
            lst.Add(New ComboTemplateListBase(Of eDiamTubo)(eDiamTubo.MILL_18, "P", "18 mm"))
            Return lst
        End Get
    End Property

    Private mstrMarcaContatoreDiretto As String = ""
    Public Property MarcaContatoreDiretto() As String
        Get
            Return mstrMarcaContatoreDiretto
        End Get
        Set(ByVal value As String)
            If mstrMarcaContatoreDiretto <> value Then
                mstrMarcaContatoreDiretto = value
                SetModified()
                NotifyPropertyChanged("MarcaContatoreDiretto")
            End If
        End Set
    End Property

    Private mstrTipoContatoreDiretto As String = ""
    Public Property TipoContatoreDiretto() As String
        Get
            Return mstrTipoContatoreDiretto
        End Get
        Set(ByVal value As String)
            If mstrTipoContatoreDiretto <> value Then
                mstrTipoContatoreDiretto = value
                SetModified()
                NotifyPropertyChanged("TipoContatoreDiretto")
            End If
        End Set
    End Property

    Private mstrModelloContatoreDiretto As String = ""
    Public Property ModelloContatoreDiretto() As String
        Get
            Return mstrModelloContatoreDiretto
        End Get
        Set(ByVal value As String)
            If mstrModelloContatoreDiretto <> value Then
                mstrModelloContatoreDiretto = value
                SetModified()
                NotifyPropertyChanged("ModelloContatoreDiretto")
            End If
        End Set
    End Property

    Private mblnEditEnergiaPerUR As Boolean = False
    Public Property EditEnergiaPerUR() As Boolean
        Get
            Return mblnEditEnergiaPerUR
        End Get
        Set(ByVal value As Boolean)
            If mblnEditEnergiaPerUR <> value Then
                mblnEditEnergiaPerUR = value
                SetModified()
                NotifyPropertyChanged("EditEnergiaPerUR")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The change check compares Doubles exactly, so a value that differs only by rounding noise
    ''' still counts as a change.
    ''' </summary>
    Private mdblEnergiaPerUR As Double = 0
    Public Property EnergiaPerUR() As Double
        Get
            Return mdblEnergiaPerUR
        End Get
        Set(ByVal value As Double)
            If mdblEnergiaPerUR <> value Then
                mdblEnergiaPerUR = value
                SetModified()
                NotifyPropertyChanged("EnergiaPerUR")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as Solo_Radiatori, so a new project uses that setting until it is changed.
    ''' </summary>
    Private mbytSensoriTemperatura As eContSensoriTemperatura = eContSensoriTemperatura.Solo_Radiatori
    Public Property SensoriTemperatura() As eContSensoriTemperatura
        Get
            Return mbytSensoriTemperatura
        End Get
        Set(ByVal value As eContSensoriTemperatura)
            If mbytSensoriTemperatura <> value Then
                mbytSensoriTemperatura = value
                SetModified()
                NotifyPropertyChanged("SensoriTemperatura")
                ' RipartSoloRadiatore is raised on the template radiator and on every radiator
                ' reachable now, so bindings that depend on this setting refresh even though the
                ' radiators themselves did not change.
                DefaultRad.NotifyPropertyChangedPublic("RipartSoloRadiatore")
                For Each objR In Radiatori()
                    objR.NotifyPropertyChangedPublic("RipartSoloRadiatore")
                Next
            End If
        End Set
    End Property

    Private mstrMarcaContatoreCentrale As String = ""
    Public Property MarcaContatoreCentrale() As String
        Get
            Return mstrMarcaContatoreCentrale
        End Get
        Set(ByVal value As String)
            If mstrMarcaContatoreCentrale <> value Then
                mstrMarcaContatoreCentrale = value
                SetModified()
                NotifyPropertyChanged("MarcaContatoreCentrale")
            End If
        End Set
    End Property

    Private mstrTipoContatoreCentrale As String = ""
    Public Property TipoContatoreCentrale() As String
        Get
            Return mstrTipoContatoreCentrale
        End Get
        Set(ByVal value As String)
            If mstrTipoContatoreCentrale <> value Then
                mstrTipoContatoreCentrale = value
                SetModified()
                NotifyPropertyChanged("TipoContatoreCentrale")
            End If
        End Set
    End Property

    Private mstrModelloContatoreCentrale As String = ""
    Public Property ModelloContatoreCentrale() As String
        Get
            Return mstrModelloContatoreCentrale
        End Get
        Set(ByVal value As String)
            If mstrModelloContatoreCentrale <> value Then
                mstrModelloContatoreCentrale = value
                SetModified()
                NotifyPropertyChanged("ModelloContatoreCentrale")
            End If
        End Set
    End Property

    Private mblnUsoContatoreCentrale As Boolean = False
    Public Property UsoContatoreCentrale() As Boolean
        Get
            Return mblnUsoContatoreCentrale
        End Get
        Set(ByVal value As Boolean)
            If mblnUsoContatoreCentrale <> value Then
                mblnUsoContatoreCentrale = value
                SetModified()
                NotifyPropertyChanged("UsoContatoreCentrale")
            End If
        End Set
    End Property

    Private mblnContabilizzazioneSeparata As Boolean = False
    Public Property ContabilizzazioneSeparata() As Boolean
        Get
            Return mblnContabilizzazioneSeparata
        End Get
        Set(ByVal value As Boolean)
            If mblnContabilizzazioneSeparata <> value Then
                mblnContabilizzazioneSeparata = value
                SetModified()
                NotifyPropertyChanged("ContabilizzazioneSeparata")
            End If
        End Set
    End Property

    Private mblnPompaCircolazioneUnica As Boolean = False
    Public Property PompaCircolazioneUnica() As Boolean
        Get
            Return mblnPompaCircolazioneUnica
        End Get
        Set(ByVal value As Boolean)
            If mblnPompaCircolazioneUnica <> value Then
                mblnPompaCircolazioneUnica = value
                SetModified()
                NotifyPropertyChanged("PompaCircolazioneUnica")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as -1 converted with CType rather than a chosen enum member, and the setter's change
    ''' check compares against it like any other value.
    ''' </summary>
    Private mbytTipoV As Valvano.EcDitte.eArcType = CType(-1, Valvano.EcDitte.eArcType)
    Public Property TipoV() As Valvano.EcDitte.eArcType
        Get
            Return mbytTipoV
        End Get
        Set(ByVal value As Valvano.EcDitte.eArcType)
            If mbytTipoV <> value Then
                mbytTipoV = value
                SetModified()
                NotifyPropertyChanged("TipoV")
            End If
        End Set
    End Property

    Private mstrCodeV As String = ""
    Public Property CodeV() As String
        Get
            Return mstrCodeV
        End Get
        Set(ByVal value As String)
            If mstrCodeV <> value Then
                mstrCodeV = value
                SetModified()
                NotifyPropertyChanged("CodeV")
            End If
        End Set
    End Property

    Private mstrPathLavoroEC700Millesimi As String = ""
    Public Property PathLavoroEC700Millesimi() As String
        Get
            Return mstrPathLavoroEC700Millesimi
        End Get
        Set(ByVal value As String)
            If mstrPathLavoroEC700Millesimi <> value Then
                mstrPathLavoroEC700Millesimi = value
                SetModified()
                NotifyPropertyChanged("PathLavoroEC700Millesimi")
            End If
        End Set
    End Property

    Private mstrPathLavoroEC700Previsionale As String = ""
    Public Property PathLavoroEC700Previsionale() As String
        Get
            Return mstrPathLavoroEC700Previsionale
        End Get
        Set(ByVal value As String)
            If mstrPathLavoroEC700Previsionale <> value Then
                mstrPathLavoroEC700Previsionale = value
                SetModified()
                NotifyPropertyChanged("PathLavoroEC700Previsionale")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the scalar properties, the setter swaps the list without SetModified or
    ''' NotifyPropertyChanged, and adding or removing buildings in the list raises nothing either.
    ''' </summary>
    Private _Edifici As New List(Of Edificio)
    Public Property Edifici() As List(Of Edificio)
        Get
            Return _Edifici
        End Get
        Set(ByVal value As List(Of Edificio))
            _Edifici = value
        End Set
    End Property

    ''' <summary>
    ''' Flattens buildings into apartments in list order; ToList makes a new list on each call, so
    ''' adding to or removing from the result does not change any building, though its items are the
    ''' live apartment objects.
    ''' </summary>
    Public Function Appartamenti() As List(Of Appartamento)
        Return (From o In Edifici Select lst = o.Appartamenti).SelectMany(Function(x) x).ToList
    End Function
    ''' <summary>
    ''' Goes through Appartamenti, so every call walks all buildings and apartments again; loops
    ''' that call it repeatedly repeat that work.
    ''' </summary>
    Public Function Radiatori() As List(Of Radiatore)
        Return (From o In Appartamenti() Select lst = o.Radiatori).SelectMany(Function(x) x).ToList
    End Function

    ''' <summary>
    ''' Restituisce il raggruppamento per dimensione e tipologia della valvole
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DistValvole() As List(Of ItemGroup)
        ' Radiators whose MontanteVista is True are left out. Radiators whose valves match on all
        ' six attributes fall into one group, and that group's size becomes Numero: three
        ' radiators with the same valve and one with a different diameter give two rows, with
        ' Numero 3 and 1.
        Dim qryDist = From objI In Radiatori() Where objI.MontanteVista = False
                                                           Select objI Group By Marca = objI.Valvola.Marca, Modello = objI.Valvola.Modello,
                Diametro = objI.Valvola.Diametro, TipolDescr = objI.Valvola.TipolDescr, MaterialeTubo = objI.Valvola.MaterialeTubo, Tipo = objI.Valvola.Tipo Into Group
        ' Sorted on the same six fields as the grouping key, so each row has a fixed place in the
        ' list whatever order the radiators were entered in.
        Return (From objR In qryDist Select New ItemGroup With {.Marca = objR.Marca, .Modello = objR.Modello, .Tipo = objR.Tipo, .Dimens = objR.Diametro, .MaterialeTubo = objR.MaterialeTubo, .Codice = objR.TipolDescr, .Numero = objR.Group.Count()}).OrderBy(
            Function(objR) objR.Marca).ThenBy(
            Function(objR) objR.Modello).ThenBy(
            Function(objR) objR.Dimens).ThenBy(
            Function(objR) objR.Codice).ThenBy(
            Function(objR) objR.MaterialeTubo).ThenBy(
            Function(objR) objR.Tipo).ToList
    End Function
    ''' <summary>
    ''' Restituisce il raggruppamento per dimensione e tipologia dei detentori
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DistDetentori() As List(Of ItemGroup)
        ' Same grouping and sorting as DistValvole, applied to the Detentore of each radiator that
        ' is not MontanteVista.
        Dim qryDist = From objI In Radiatori() Where objI.MontanteVista = False
                                                           Select objI Group By Marca = objI.Detentore.Marca, Modello = objI.Detentore.Modello,
                Diametro = objI.Detentore.Diametro, TipolDescr = objI.Detentore.TipolDescr, MaterialeTubo = objI.Detentore.MaterialeTubo, Tipo = objI.Detentore.Tipo Into Group
        Return (From objR In qryDist Select New ItemGroup With {.Marca = objR.Marca, .Modello = objR.Modello, .Tipo = objR.Tipo, .Dimens = objR.Diametro, .MaterialeTubo = objR.MaterialeTubo, .Codice = objR.TipolDescr, .Numero = objR.Group.Count()}).OrderBy(
            Function(objR) objR.Marca).ThenBy(
            Function(objR) objR.Modello).ThenBy(
            Function(objR) objR.Dimens).ThenBy(
            Function(objR) objR.Codice).ThenBy(
            Function(objR) objR.MaterialeTubo).ThenBy(
            Function(objR) objR.Tipo).ToList
    End Function
    ''' <summary>
    ''' Uses Radiatore objects only as carriers: only the four thermostatic-head fields are set, and
    ''' NumElementiRadiatore holds how many non-MontanteVista radiators share that combination, not
    ''' an element count.
    ''' </summary>
    Public Function DistTestine() As List(Of Radiatore)
        Dim qryDist = From objI In Radiatori() Where objI.MontanteVista = False
                                                                       Select objI Group By
                TipoTestina = objI.TipoTestina, MarcaTestina = objI.MarcaTestina, ModelloTestina = objI.ModelloTestina, MontaggioTestinaTermostatica = objI.MontaggioTestinaTermostatica Into Group
        Return (From objR In qryDist
                    Select New Radiatore With {.TipoTestina = objR.TipoTestina,
                    .MarcaTestina = objR.MarcaTestina,
                    .ModelloTestina = objR.ModelloTestina,
                    .MontaggioTestinaTermostatica = objR.MontaggioTestinaTermostatica,
                    .NumElementiRadiatore = objR.Group.Count()}).OrderBy(
            Function(objR) objR.MarcaTestina).ThenBy(
            Function(objR) objR.ModelloTestina).ThenBy(
            Function(objR) objR.TipoTestina).ThenBy(
            Function(objR) objR.MontaggioTestinaTermostatica).ToList
    End Function
    ''' <summary>
    ''' Same carrier approach as DistTestine for the installation type and indirect meter fields,
    ''' again with the group size stored in NumElementiRadiatore.
    ''' </summary>
    Public Function DistRipartitori() As List(Of Radiatore)
        Dim qryDist = From objI In Radiatori() Where objI.MontanteVista = False
                                                                       Select objI Group By
                TipoInstallazione = objI.TipoInstallazione, MarcaContatoreIndiretto = objI.MarcaContatoreIndiretto, ModelloContatoreIndiretto = objI.ModelloContatoreIndiretto Into Group
        Return (From objR In qryDist
                    Select New Radiatore With {
                    .TipoInstallazione = objR.TipoInstallazione,
                    .MarcaContatoreIndiretto = objR.MarcaContatoreIndiretto,
                    .ModelloContatoreIndiretto = objR.ModelloContatoreIndiretto,
                    .NumElementiRadiatore = objR.Group.Count()}).OrderBy(
            Function(objR) objR.MarcaContatoreIndiretto).ThenBy(
            Function(objR) objR.ModelloContatoreIndiretto).ThenBy(
            Function(objR) objR.TipoInstallazione).ToList
    End Function
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns>Restituisce il raggruppamento del numero e della tipologia dei radiatori</returns>
    ''' <remarks></remarks>
    Public Function DistRadiatori() As List(Of Radiatore)
        ' Unlike the other Dist methods, this one does not exclude MontanteVista radiators.
        ' Radiators are grouped only by their DescrRadiatoreInRiga text, which is copied into
        ' Descrizione, and the count goes into NumElementiRadiatore.
        Dim qryDist = From objI In Radiatori()
                                                                       Select objI Group By
                DescrRadiatoreInRiga = objI.DescrRadiatoreInRiga Into Group
        Return (From objR In qryDist
                    Select New Radiatore With {.Descrizione = objR.DescrRadiatoreInRiga, .NumElementiRadiatore = objR.Group.Count()}).OrderBy(Function(objR) objR.Descrizione).ToList
    End Function
    ''' <summary>
    ''' Ritorna i dispositivi diretti censiti
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DistContDiretti() As List(Of Edificio)
        ' Only buildings with UsoContatoreEdificio set are counted; the returned Edificio objects
        ' carry the three meter fields, and NumeroCivico holds the group size as a string, so a
        ' caller that needs a number must parse it.
        Dim qryDist = From objI In Edifici Where objI.UsoContatoreEdificio = True
                                                                       Select objI Group By
                TipoContatoreCentrale = objI.TipoContatoreCentrale, MarcaContatoreCentrale = objI.MarcaContatoreCentrale, ModelloContatoreCentrale = objI.ModelloContatoreCentrale Into Group
        Return (From objR In qryDist
                    Select New Edificio With {.TipoContatoreCentrale = objR.TipoContatoreCentrale,
                    .MarcaContatoreCentrale = objR.MarcaContatoreCentrale,
                    .ModelloContatoreCentrale = objR.ModelloContatoreCentrale,
                    .NumeroCivico = objR.Group.Count().ToString}).OrderBy(
            Function(objE) objE.MarcaContatoreCentrale).ThenBy(
            Function(objE) objE.ModelloContatoreCentrale).ThenBy(
            Function(objE) objE.TipoContatoreCentrale).ToList
    End Function
    ''' <summary>
    ''' Ritorna la tipologia dei dispositivi sotto forma di items
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DistContDirettiApp() As List(Of ItemGroup)
        ' Counts apartments with ContDiretti set, grouped by direct meter type, brand and model,
        ' and sorted by brand, model and type.
        Dim qryDist = From objI In Appartamenti() Where objI.ContDiretti = True
                                                                       Select objI Group By
                TipoContatoreDiretto = objI.TipoContatoreDiretto, MarcaContatoreDiretto = objI.MarcaContatoreDiretto, ModelloContatoreDiretto = objI.ModelloContatoreDiretto Into Group
        Return (From objR In qryDist
                    Select New ItemGroup With {.Tipo = objR.TipoContatoreDiretto, .Marca = objR.MarcaContatoreDiretto, .Modello = objR.ModelloContatoreDiretto,
                .Numero = objR.Group.Count()}).OrderBy(
                    Function(objE) objE.Marca).ThenBy(
                    Function(objE) objE.Modello).ThenBy(
                    Function(objE) objE.Tipo).ToList
    End Function
    ''' <summary>
    ''' Ritorna il raggruppamento per dimens e tipologia delle valvole
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore()> Public ReadOnly Property GroupValvole() As List(Of ItemGroup)
        Get
            ' Counts every radiator, MontanteVista included, that has a non-empty valve code. The
            ' rows are sorted by Codice before grouping, and the final OrderByDescending is
            ' stable, so groups with equal Numero stay in code order.
            Dim qryDist = From objI In Radiatori()
                             Where objI.Valvola.Codice.Length > 0
                             Order By objI.Valvola.Codice
                             Select objI Group By
                             Codice = objI.Valvola.Codice,
                             Marca = objI.Valvola.Marca, Modello = objI.Valvola.Modello, Tipo = objI.Valvola.Tipo, Diametro = objI.Valvola.Diametro Into Group
            Dim qryItems = From objR In qryDist
                   Select New ItemGroup With {.Codice = objR.Codice, .Marca = objR.Marca, .Modello = objR.Modello, .Tipo = objR.Tipo, .Dimens = objR.Diametro, .Numero = objR.Group.Count()}
            ' Most used valve first: with codes A x2, B x5 and C x2, the order is B, A, C.
            Return qryItems.OrderByDescending(Function(o) o.Numero).ToList
        End Get
    End Property
    ''' <summary>
    ''' Ritorna il raggruppamento per dimens e tipologia dei detentori
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore()> Public ReadOnly Property GroupDetentori() As List(Of ItemGroup)
        Get
            ' Same as GroupValvole for the Detentore: non-empty codes only, pre-sorted by code,
            ' and listed by descending count with ties in code order.
            Dim qryDist = From objI In Radiatori()
                             Where objI.Detentore.Codice.Length > 0
                             Order By objI.Detentore.Codice
                             Select objI Group By
                             Codice = objI.Detentore.Codice,
                             Marca = objI.Detentore.Marca, Modello = objI.Detentore.Modello, Tipo = objI.Detentore.Tipo, Diametro = objI.Detentore.Diametro Into Group
            Dim qryItems = From objR In qryDist
                   Select New ItemGroup With {.Codice = objR.Codice, .Marca = objR.Marca, .Modello = objR.Modello, .Tipo = objR.Tipo, .Dimens = objR.Diametro, .Numero = objR.Group.Count()}
            Return qryItems.OrderByDescending(Function(o) o.Numero).ToList
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property GroupRadiatori() As List(Of ItemGroup)
        Get
            ' Radiators without a CodiceRadiatore are skipped. There is no pre-sort here, so
            ' groups with equal counts keep the order in which each combination first appears in
            ' Radiatori().
            Dim qryDist = From objI In Me.Radiatori()
                         Where objI.CodiceRadiatore.Length > 0
                         Select objI Group By
                         CodiceRadiatore = objI.CodiceRadiatore,
                         MarcaRadiatore = objI.MarcaRadiatore, ModelloRadiatore = objI.ModelloRadiatore, TipoRadiatore = objI.TipoRadiatore, LarghezzaRadiatore = objI.LarghezzaRadiatore, AltezzaRadiatore = objI.AltezzaRadiatore, ProfonditaRadiatore = objI.ProfonditaRadiatore Into Group
            Dim qryItems = From objR In qryDist
                       Select New ItemGroup With {.Codice = objR.CodiceRadiatore, .Marca = objR.MarcaRadiatore, .Modello = objR.ModelloRadiatore, .Tipo = objR.TipoRadiatore,
                                                  .Dimens = String.Format("{0}/{1}/{2}", objR.LarghezzaRadiatore, objR.AltezzaRadiatore, objR.ProfonditaRadiatore),
                                                  .Numero = objR.Group.Count()}
            Return qryItems.OrderByDescending(Function(o) o.Numero).ToList
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Amministratore() As String
        Get
            ' Taken from the first building only; an empty string stands in when there are no
            ' buildings.
            Return If(Edifici.Count = 0, "", Edifici(0).Amministratore)
        End Get
    End Property
    'Il Radiatore di default è utilizzato per default quando si aggiunge un nuovo radiatore all'appartamento
    Private _DefaultRad As Radiatore
    ''' <summary>
    ''' Template that NewRadiatore clones; replacing it through the setter raises no notification
    ''' and does not mark the model modified.
    ''' </summary>
    Public Property DefaultRad() As Radiatore
        Get
            Return _DefaultRad
        End Get
        Set(ByVal value As Radiatore)
            _DefaultRad = value
        End Set
    End Property
    'Regolazione e statistiche -----------------------------------------------
    Private _Regolazione As Regolazione
    Public Property Regolazione() As Regolazione
        Get
            Return _Regolazione
        End Get
        Set(ByVal value As Regolazione)
            _Regolazione = value
        End Set
    End Property
    Private _Statistiche As Statistica
    ''' <summary>
    ''' Marked XmlIgnore, so it is not saved; after deserialization this holds the instance created
    ''' by the constructor.
    ''' </summary>
    <XmlIgnore()> Public Property Statistiche() As Statistica
        Get
            Return _Statistiche
        End Get
        Set(ByVal value As Statistica)
            _Statistiche = value
        End Set
    End Property
    ''' <summary>
    ''' Sum of the building values, 0 with no buildings; Enumerable.Sum over Integer throws
    ''' OverflowException if the total leaves the Integer range.
    ''' </summary>
    <XmlIgnore()> Public ReadOnly Property PotenzaInstallata() As Integer
        Get
            Return (From objE In Edifici Select p = objE.PotenzaInstallata).Sum
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property PotenzaInstallataRaff() As Integer
        Get
            Return (From objE In Edifici Select p = objE.PotenzaInstallataRaff).Sum
        End Get
    End Property
    ''' <summary>
    ''' Numbers apartments 1 to n across buildings in list order, continuing across buildings:
    ''' buildings with 3 and 2 apartments give 1,2,3 and 4,5. It always returns True.
    ''' </summary>
    Public Function CalcoloNumeroCert() As Boolean
        Dim i = 0
        For Each objE In Edifici
            For Each objA In objE.Appartamenti
                i = i + 1
                objA.NumeroCert = i
            Next
        Next
        Return True
    End Function
    Public Function CalcoloPotInstallataRisc() As Boolean
        Return CalcoloPotInstallata(True)
    End Function
    Public Function CalcoloPotInstallataRaff() As Boolean
        Return CalcoloPotInstallata(False)
    End Function
    ''' <summary>
    ''' The total comes from the building-level property and each share from the apartment-level
    ''' one. Whatever gap the rounding leaves is handed to the apartments with the largest share, so
    ''' the shares end up adding to 1000. Returns False without touching any apartment when the
    ''' total is zero or negative.
    ''' </summary>
    Private Function CalcoloPotInstallata(vblnH As Boolean) As Boolean
        Dim p1 = If(vblnH = True, PotenzaInstallata, PotenzaInstallataRaff)
        If p1 <= 0 Then Return False
        Dim t = 0.0
        Dim y = 0.0
        ' Starting at -1 means the first apartment with a non-negative share becomes the current
        ' maximum.
        Dim imax = -1.0
        Dim lstApp As New List(Of Appartamento)
        For Each objA In Appartamenti()
            t = If(vblnH = True, objA.PotenzaInstallata, objA.PotenzaInstallataRaff)
            ' Each share is per thousand of the total, rounded to three decimals: with a total of
            ' 3000 and three apartments of 1000 each, every t is 333.333 and y ends near 999.999.
            t = Math.Round(1000 * t / p1, 3)
            y = y + t
            ' A larger share restarts the list of leaders, and an exact tie joins it, so lstApp
            ' ends up holding every apartment that shares the largest value.
            If t > imax Then
                imax = t
                lstApp.Clear()
                lstApp.Add(objA)
            ElseIf t = imax Then
                lstApp.Add(objA)
            End If
            If vblnH = True Then
                objA.MillesimiRisc = t
            Else
                objA.MillesimiRaff = t
            End If
        Next
        ' h is the rounding gap; in the example above it is about 0.001. With no apartments the
        ' later division is by zero in Double arithmetic, which gives Infinity without an
        ' exception, and the loop below then does nothing.
        Dim h = 1000.0 - y
        ' The gap is split evenly among the leaders at three decimals: 0.001 over three leaders
        ' rounds to dt = 0.
        Dim dt = Math.Round(h / lstApp.Count, 3)
        ' ft is the part that the even split cannot cover, here the whole 0.001, and it goes only
        ' to the first leader.
        Dim ft = h - dt * lstApp.Count
        For Each objA In lstApp
            If vblnH = True Then
                objA.MillesimiRisc += (dt + ft)
            Else
                objA.MillesimiRaff += (dt + ft)
            End If
            ' Clearing ft after the first leader means only that apartment gets the extra amount,
            ' so the example ends with 333.334, 333.333 and 333.333.
            ft = 0
        Next
        Return True
    End Function
    ''' <summary>
    ''' Ritorna un nuovo radiatore settando il parent e gli diamo un nome progressivo
    ''' </summary>
    ''' <param name="vobjParent">Parent del radiatore</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NewRadiatore(vobjParent As Appartamento) As Radiatore
        'Utilizziamo il defautl radiatore
        Dim objR = CType(DefaultRad.Clone, Radiatore)
        ' The name uses the apartment's current count plus one, so two existing radiators give
        ' "Nuovo radiatore 3". The radiator is not added to the apartment's list here; the caller
        ' must add it, or the next call produces the same name.
        objR.Descrizione = "Nuovo radiatore " & (vobjParent.Radiatori.Count + 1).ToString
        ' Assigning Parent after cloning makes the new radiator belong to the given apartment
        ' rather than to whatever parent the clone carried.
        objR.Parent = vobjParent
        Return objR
    End Function
End Class

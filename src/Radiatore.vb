' Models one radiator as a bindable element that is stored as XML and derives its heat output from
' its own data. TipoCalcolo picks the path. UNI_10200 feeds the dimensions and a per-type
' coefficient into CalcolaPotenza. UNI_EN_442 rescales QnUNI50 through Qn60C, then either returns
' that for a single block or back-solves CoeffC_UNIEN442 and calls CalcolaPotenza with width times
' element count. Changing setters call SetModified and raise change notifications, also for
' dependent computed properties. PotenzaRadiatore, K and Kt accept writes only after their
' enabling flags are set, and Regolazione and the sensor mode are read through the Parent chain.
Imports System.Drawing
Imports System.Xml.Serialization
Imports System.IO
Imports Valvano


<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class Radiatore
    Inherits Valvano.ElementoGenerico
    'Dati Generali
    Private mstrDescrizione As String = ""
    'Dati Radiatore
    Private mbytTipoCalcolo As eTipoCalcPotenza = eTipoCalcPotenza.UNI_10200
    ''' <summary>
    ''' Width, height and depth are divided by 1000 in CalcolaPotenza and CoeffC_UNIEN442 before
    ''' use, so a stored 1000 counts as 1 in those formulas.
    ''' </summary>
    Private mintLarghezzaRadiatore As Integer = 0
    Private mintAltezzaRadiatore As Integer = 0
    Private mintProfonditaRadiatore As Integer = 0
    Private mintTipologiaRadiatoreUNI10200 As eTipologiaRadiatoreUNI10200 = eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo50mm
    Private mstrMarcaRadiatore As String = ""
    Private mstrModelloRadiatore As String = ""
    Private mstrTipoRadiatore As String = ""
    Private mstrMaterialeRadiatore As String = ""
    ''' <summary>
    ''' Input for the UNI EN 442 path; Qn60C rescales it by (60 / DeltaT) raised to Esponente, and
    ''' that result drives both PotenzaRadiatore for a single block and CoeffC_UNIEN442.
    ''' </summary>
    Private mintQnUNI50 As Integer = 0
    Private mintNumElementiRadiatore As Integer = 0
    Private mstrNoteRadiatore As String = ""
    Private mstrNomeImmagine As String = ""
    Private mobjRadImmagine() As Byte = Nothing
    Private mstrCodiceRadiatore As String = ""
    ''' <summary>
    ''' Read by CoeffC_UNI10200 only when the type is outside its fixed table, so writing it has no
    ''' visible effect while a listed type is selected.
    ''' </summary>
    Private mintCoeffC_UNI10200 As Integer = 0
    ''' <summary>
    ''' Exponent for the Qn60C rescaling; a value of 0 is treated there as 1.3, the same as this
    ''' default.
    ''' </summary>
    Private mdblEsponente As Double = 1.3
    Private mblnMontanteVista As Boolean = False
    Private mblnMontanteConRipartitore As Boolean = False
    Private mblnBloccoUnico As Boolean = False
    ''' <summary>
    ''' Divisor in the (60 / DeltaT) ratio of Qn60C; Qn60C returns 0 when it is 0 rather than
    ''' dividing by zero.
    ''' </summary>
    Private mintDeltaT As Integer = 50
    ''' <summary>
    ''' While this flag is set, PotenzaRadiatore returns mintPotenzaRadiatore instead of the
    ''' computed value, and its setter writes only while the flag is set.
    ''' </summary>
    Private mblnEditPotenzaRadiatore As Boolean = False
    Private mintPotenzaRadiatore As Integer = 0
    '
    Private _Curve As List(Of RadCurva)
    Private _Valvola As ValvDeten
    Private _Detentore As ValvDeten
    '
    Private mstrMarcaTestina As String = ""
    Private mstrModelloTestina As String = ""
    Private mstrTipoTestina As String = ""
    ''' <summary>
    ''' Combined with the two placement flags below by MontaggioTestinaTermostaticaAdapter into a
    ''' single selector value.
    ''' </summary>
    Private mintMontaggioTestinaTermostatica As eMontaggioTestina = eMontaggioTestina.Con_volantino_manuale
    Private mblnInstallazioneTestinaSulLatoValvola As Boolean = False
    Private mblnInstallazioneTestinaSuPareteAdiacente As Boolean = False
    Private mintAltezzaTestinaDaTerra As Integer = 0
    Private mintDistanzaTestinaDalRadiatore As Integer = 0
    '
    Private mstrMarcaContatoreIndiretto As String = ""
    Private mstrModelloContatoreIndiretto As String = ""
    Private mstrTipoContatoreIndiretto As String = ""
    Private mstrNumeroSerieContatoreIndiretto As String = ""
    '
    Private mdblKc1 As Double = 0.0
    Private mdblKc2 As Double = 0.0
    Private mdblKq As Double = 0.0
    Private mdblKt As Double = 0.0
    Private mdblK As Double = 0.0
    Private mblnK_Tamb16C As Boolean = False
    Private mblnEditK As Boolean = False
    '
    Private mstrTipoRadCostruttore As String = ""
    Private mstrDatiProgrammazione As String = ""
    Private mbytTipoLettura As eContTipoLettura = eContTipoLettura.Via_Radio
    ''' <summary>
    ''' Installation type, wall and side are read and written together through
    ''' TipoInstallazioneAdapter.
    ''' </summary>
    Private mbytTipoInstallazione As eContInstallazione = eContInstallazione.Diretto_su_Radiatore
    Private mbytPareteInstallazione As eContInstSuParete = eContInstSuParete.Parete_Radiatore
    Private mbytPosizioneInstallazione As ePosizioneSxDx = ePosizioneSxDx.Sinistra
    Private mintDistanzaDalRadiatore As Integer = 0
    Private mintAltezza As Integer = 0
    ''' <summary>
    ''' Percentage of AltezzaRadiatore used by AltezzaSulRadiatoreMM; the default 75 gives 450 for a
    ''' height of 600.
    ''' </summary>
    Private mbytAltezzaSulRadiatorePerc As Byte = 75
    Private mintDistPompa As Integer = 0
    Private mintMaggValvola As Integer = 0
    Private mdblKValvola As Double = 0
    Private mdblPortata As Double = 0
    Private mstrPosiz As String = ""
    Private mdblKvRich As Double = 0.0
    Private mdblKvScelto As Double = 0.0
    '
    Public Sub New()
        ' The base is built without a parent, and the overload below sets Parent afterwards. The
        ' curve list and both ValvDeten objects are created here, so Clone, PotenzaTubi, TipCurve
        ' and the ValvNull and DetnNull checks find sub-objects on a newly built radiator. Both
        ' ValvDeten instances receive this radiator as their owner.
        MyBase.New(Nothing)
        Curve = New List(Of RadCurva)
        Valvola = New ValvDeten(Me)
        Detentore = New ValvDeten(Me)
    End Sub
    ''' <summary>
    ''' Chains to the parameterless constructor first, so the sub-objects exist before Parent is
    ''' assigned. The parent is what Appartamento, Edificio, Regolazione and RipartSoloRadiatore
    ''' later navigate.
    ''' </summary>
    Public Sub New(ByVal vobjParent As ElementoGenerico)
        Me.New()
        Me.Parent = vobjParent
    End Sub
    Public Overrides Function Clone() As Object
        ' The base Clone produces the copy. Then the curve list is replaced by a new list of
        ' cloned curves, and Valvola and Detentore by what their own Clone returns, so the copy
        ' does not share the original's list. SetParents runs last, after the replacements, so it
        ' operates on the copy's new sub-objects.
        Dim objRadiatore As Radiatore = MyBase.Clone()
        objRadiatore.Valvola = Valvola.Clone
        objRadiatore.Detentore = Detentore.Clone
        objRadiatore.Curve = New List(Of RadCurva)
        For Each objCurva As RadCurva In Curve
            objRadiatore.Curve.Add(objCurva.Clone)
        Next
        objRadiatore.SetParents()
        Return objRadiatore
    End Function

    '
    'Proprieta
    '
    'Dati Generali
    Public Property Descrizione() As String
        Get
            Return mstrDescrizione
        End Get
        Set(ByVal Value As String)
            ' Setter pattern used throughout: an unchanged value returns with no side effects;
            ' otherwise the field is stored, SetModified is called and NotifyPropertyChanged
            ' raises the property's name.
            If mstrDescrizione <> Value Then
                mstrDescrizione = Value
                SetModified()
                NotifyPropertyChanged("Descrizione")
            End If
        End Set
    End Property

    '
    'Dati Radiatore
    Public Property TipoCalcolo() As eTipoCalcPotenza
        Get
            ' Selects the formula used by PotenzaRadiatore, and also controls
            ' TipologiaRadiatoreUNI10200, NumElementiRadiatore and both description properties.
            TipoCalcolo = mbytTipoCalcolo
        End Get
        Set(ByVal Value As eTipoCalcPotenza)
            If mbytTipoCalcolo <> Value Then
                mbytTipoCalcolo = Value
                SetModified()
                NotifyPropertyChanged("TipoCalcolo")
            End If
        End Set
    End Property
    Public Property LarghezzaRadiatore() As Integer
        Get
            LarghezzaRadiatore = mintLarghezzaRadiatore
        End Get
        Set(ByVal Value As Integer)
            If mintLarghezzaRadiatore <> Value Then
                mintLarghezzaRadiatore = Value
                SetModified()
                NotifyPropertyChanged("LarghezzaRadiatore")
                ' CoeffC_UNIEN442 is back-solved from all three dimensions, so width, height and
                ' depth changes each announce it as well.
                NotifyPropertyChanged("CoeffC_UNIEN442")
            End If
        End Set
    End Property
    Public Property AltezzaRadiatore() As Integer
        Get
            AltezzaRadiatore = mintAltezzaRadiatore
        End Get
        Set(ByVal Value As Integer)
            If mintAltezzaRadiatore <> Value Then
                mintAltezzaRadiatore = Value
                SetModified()
                NotifyPropertyChanged("AltezzaRadiatore")
                NotifyPropertyChanged("CoeffC_UNIEN442")
            End If
        End Set
    End Property
    Public Property ProfonditaRadiatore() As Integer
        Get
            ProfonditaRadiatore = mintProfonditaRadiatore
        End Get
        Set(ByVal Value As Integer)
            If mintProfonditaRadiatore <> Value Then
                mintProfonditaRadiatore = Value
                SetModified()
                NotifyPropertyChanged("ProfonditaRadiatore")
                NotifyPropertyChanged("CoeffC_UNIEN442")
            End If
        End Set
    End Property
    Public Property TipologiaRadiatoreUNI10200() As eTipologiaRadiatoreUNI10200
        Get
            ' Outside UNI 10200 mode the getter reports Nessuna. CoeffC_UNI10200, the three
            ' description lines and the image lookup then fall to their default branches, even
            ' though a listed type may still be stored.
            If (Me.TipoCalcoloUNI10200) Then
                TipologiaRadiatoreUNI10200 = mintTipologiaRadiatoreUNI10200
            Else
                Return eTipologiaRadiatoreUNI10200.Nessuna
            End If
        End Get
        Set(ByVal Value As eTipologiaRadiatoreUNI10200)
            ' The setter stores the value in any mode, so a type chosen while UNI EN 442 is active
            ' is kept but hidden until TipoCalcolo returns to UNI_10200.
            If mintTipologiaRadiatoreUNI10200 <> Value Then
                mintTipologiaRadiatoreUNI10200 = Value
                SetModified()
                NotifyPropertyChanged("TipologiaRadiatoreUNI10200")
                'protected Hosting and other event
                NotifyPropertyChanged("MontanteVista")
                ' Every property derived from the type is announced here. This includes
                ' PotenzaRadiatore, which depends on CoeffC_UNI10200, and DescrRadiatore, which
                ' joins the three type-description lines.
                NotifyPropertyChanged("CoeffC_UNI10200")
                NotifyPropertyChanged("TpRadUNI10200ReadOnlyCoeffC")
                NotifyPropertyChanged("TpRadUNI10200Img")
                NotifyPropertyChanged("TpRadUNI10200Descr0")
                NotifyPropertyChanged("TpRadUNI10200Descr1")
                NotifyPropertyChanged("TpRadUNI10200Descr2")
                NotifyPropertyChanged("PotenzaRadiatore")
                NotifyPropertyChanged("DescrRadiatore")
            End If
        End Set
    End Property
    Public Property MarcaRadiatore() As String
        Get
            MarcaRadiatore = mstrMarcaRadiatore
        End Get
        Set(ByVal Value As String)
            ' DescrRadiatore is also announced because its non-UNI 10200 form is built from brand,
            ' series and model.
            If mstrMarcaRadiatore <> Value Then
                mstrMarcaRadiatore = Value
                SetModified()
                NotifyPropertyChanged("MarcaRadiatore")
                'protected Hosting and other event
                NotifyPropertyChanged("DescrRadiatore")
            End If
        End Set
    End Property
    Public Property ModelloRadiatore() As String
        Get
            ModelloRadiatore = mstrModelloRadiatore
        End Get
        Set(ByVal Value As String)
            If mstrModelloRadiatore <> Value Then
                mstrModelloRadiatore = Value
                SetModified()
                NotifyPropertyChanged("ModelloRadiatore")
                'protected Hosting and other event
                NotifyPropertyChanged("DescrRadiatore")
            End If
        End Set
    End Property
    Public Property TipoRadiatore() As String
        Get
            TipoRadiatore = mstrTipoRadiatore
        End Get
        Set(ByVal Value As String)
            If mstrTipoRadiatore <> Value Then
                mstrTipoRadiatore = Value
                SetModified()
                NotifyPropertyChanged("TipoRadiatore")
                'protected Hosting and other event
                NotifyPropertyChanged("DescrRadiatore")
            End If
        End Set
    End Property
    Public Property MaterialeRadiatore() As String
        Get
            MaterialeRadiatore = mstrMaterialeRadiatore
        End Get
        Set(ByVal Value As String)
            If mstrMaterialeRadiatore <> Value Then
                mstrMaterialeRadiatore = Value
                SetModified()
                NotifyPropertyChanged("MaterialeRadiatore")
            End If
        End Set
    End Property
    Public Property QnUNI50() As Integer
        Get
            QnUNI50 = mintQnUNI50
        End Get
        Set(ByVal Value As Integer)
            If mintQnUNI50 <> Value Then
                mintQnUNI50 = Value
                SetModified()
                NotifyPropertyChanged("QnUNI50")
            End If
        End Set
    End Property
    Public Property NumElementiRadiatore() As Integer
        Get
            ' A single block under UNI EN 442 counts as one element. The stored count is left
            ' untouched, so it returns when BloccoUnico is cleared or the mode changes.
            If (Me.TipoCalcoloUNIEN442 AndAlso Me.BloccoUnico) Then
                NumElementiRadiatore = 1
            Else
                NumElementiRadiatore = mintNumElementiRadiatore
            End If
        End Get
        Set(ByVal Value As Integer)
            If mintNumElementiRadiatore <> Value Then
                mintNumElementiRadiatore = Value
                SetModified()
                NotifyPropertyChanged("NumElementiRadiatore")
            End If
        End Set
    End Property
    Public Property NoteRadiatore() As String
        Get
            NoteRadiatore = mstrNoteRadiatore
        End Get
        Set(ByVal Value As String)
            If mstrNoteRadiatore <> Value Then
                mstrNoteRadiatore = Value
                SetModified()
                NotifyPropertyChanged("NoteRadiatore")
                'protected Hosting and other event
                NotifyPropertyChanged("NotePresenti")
            End If
        End Set
    End Property
    Public Property NomeImmagine() As String
        Get
            NomeImmagine = mstrNomeImmagine
        End Get
        Set(ByVal Value As String)
            If mstrNomeImmagine <> Value Then
                mstrNomeImmagine = Value
                SetModified()
                NotifyPropertyChanged("NomeImmagine")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Serialized as base64 text in XML. The setter has no equality check, so every assignment,
    ''' even of the same array, calls SetModified and notifies.
    ''' </summary>
    <XmlElement(DataType:="base64Binary")>
    Public Property RadImmagine() As Byte()
        Get
            Return mobjRadImmagine
        End Get
        Set(ByVal Value As Byte())
            mobjRadImmagine = Value
            SetModified()
            NotifyPropertyChanged("RadImmagine")
        End Set
    End Property
    Public Property CodiceRadiatore() As String
        Get
            CodiceRadiatore = mstrCodiceRadiatore
        End Get
        Set(ByVal Value As String)
            If mstrCodiceRadiatore <> Value Then
                mstrCodiceRadiatore = Value
                SetModified()
                NotifyPropertyChanged("CodiceRadiatore")
            End If
        End Set
    End Property
    Public Property CoeffC_UNI10200() As Integer
        Get
            ' Every listed type has a fixed coefficient. Only types outside the list, such as
            ' Personalizzata or Nessuna, use the value stored through the setter.
            Select Case TipologiaRadiatoreUNI10200
                ' Example: Alluminio_MoltoAlettato yields 28100 whatever the stored field holds;
                ' switching to Personalizzata exposes the value last written through the setter.
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo50mm
                    CoeffC_UNI10200 = 18000
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo55mm
                    CoeffC_UNI10200 = 16900
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo55mm
                    CoeffC_UNI10200 = 18600
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo60mm
                    CoeffC_UNI10200 = 17600
                Case eTipologiaRadiatoreUNI10200.GhisaAcciaio_ColonneUnite
                    CoeffC_UNI10200 = 16900
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneLisce
                    CoeffC_UNI10200 = 20300
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneAlettate
                    CoeffC_UNI10200 = 21400
                Case eTipologiaRadiatoreUNI10200.Alluminio_MoltoAlettato
                    CoeffC_UNI10200 = 28100
                Case eTipologiaRadiatoreUNI10200.Alluminio_MediamenteAlettato
                    CoeffC_UNI10200 = 24800
                Case eTipologiaRadiatoreUNI10200.Alluminio_PocoAlettato
                    CoeffC_UNI10200 = 21400
                Case eTipologiaRadiatoreUNI10200.Acciaio_PiastraSenzaAlettatura
                    CoeffC_UNI10200 = 20300
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaPosteriore
                    CoeffC_UNI10200 = 23600
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaFraRanghi
                    CoeffC_UNI10200 = 22500
                Case eTipologiaRadiatoreUNI10200.TuboNudo_VerticaleOrizzontale
                    CoeffC_UNI10200 = 7000
                Case Else
                    CoeffC_UNI10200 = mintCoeffC_UNI10200
            End Select
        End Get
        Set(ByVal Value As Integer)
            ' Writes always land in the field, even for listed types whose getter ignores it; the
            ' notification fires, but the value read back is unchanged in that case.
            If mintCoeffC_UNI10200 <> Value Then
                mintCoeffC_UNI10200 = Value
                SetModified()
                NotifyPropertyChanged("CoeffC_UNI10200")
            End If
        End Set
    End Property
    Public Property Esponente() As Double
        Get
            Return mdblEsponente
        End Get
        Set(ByVal Value As Double)
            If mdblEsponente <> Value Then
                mdblEsponente = Value
                SetModified()
                NotifyPropertyChanged("Esponente")
            End If
        End Set
    End Property
    Public Property MontanteVista() As Boolean
        Get
            Return mblnMontanteVista
        End Get
        Set(ByVal Value As Boolean)
            If mblnMontanteVista <> Value Then
                mblnMontanteVista = Value
                SetModified()
                NotifyPropertyChanged("MontanteVista")
                ' MontanteWarn is derived from this flag and MontanteConRipartitore, so both
                ' setters announce it.
                NotifyPropertyChanged("MontanteWarn")
            End If
        End Set
    End Property
    Public Property MontanteConRipartitore() As Boolean
        Get
            Return mblnMontanteConRipartitore
        End Get
        Set(ByVal Value As Boolean)
            If mblnMontanteConRipartitore <> Value Then
                mblnMontanteConRipartitore = Value
                SetModified()
                NotifyPropertyChanged("MontanteConRipartitore")
                NotifyPropertyChanged("MontanteWarn")
            End If
        End Set
    End Property
    Public Property BloccoUnico() As Boolean
        Get
            Return mblnBloccoUnico
        End Get
        Set(ByVal Value As Boolean)
            If mblnBloccoUnico <> Value Then
                mblnBloccoUnico = Value
                SetModified()
                NotifyPropertyChanged("BloccoUnico")
                ' NumElementiRadiatore, PotenzaRadiatore and C_UNIEN442_Visible all read
                ' BloccoUnico, so they are announced together.
                NotifyPropertyChanged("NumElementiRadiatore")
                NotifyPropertyChanged("PotenzaRadiatore")
                NotifyPropertyChanged("C_UNIEN442_Visible")
            End If
        End Set
    End Property
    Public Property DeltaT() As Integer
        Get
            Return mintDeltaT
        End Get
        Set(ByVal Value As Integer)
            If mintDeltaT <> Value Then
                mintDeltaT = Value
                SetModified()
                NotifyPropertyChanged("DeltaT")
            End If
        End Set
    End Property
    Public Property EditPotenzaRadiatore() As Boolean
        Get
            Return mblnEditPotenzaRadiatore
        End Get
        Set(ByVal Value As Boolean)
            If mblnEditPotenzaRadiatore <> Value Then
                mblnEditPotenzaRadiatore = Value
                SetModified()
                NotifyPropertyChanged("EditPotenzaRadiatore")
            End If
        End Set
    End Property
    Public Property PotenzaRadiatore() As Integer
        Get
            ' The manual value wins when EditPotenzaRadiatore is set. Otherwise UNI_10200 passes
            ' the raw dimensions and the type coefficient to CalcolaPotenza. UNI_EN_442 returns
            ' Qn60C for a single block, or multiplies width by the element count before calling
            ' CalcolaPotenza with the back-solved coefficient. Any other mode value gives 0.
            If Me.EditPotenzaRadiatore Then
                PotenzaRadiatore = mintPotenzaRadiatore
            Else
                Select Case Me.TipoCalcolo
                    Case eTipoCalcPotenza.UNI_10200
                        Return Me.CalcolaPotenza(Me.LarghezzaRadiatore, Me.AltezzaRadiatore, Me.ProfonditaRadiatore, Me.CoeffC_UNI10200)
                    Case eTipoCalcPotenza.UNI_EN_442
                        If (Me.BloccoUnico) Then
                            Return Me.Qn60C
                        Else
                            ' Example with 50 x 600 x 100 per element and Qn60C of 100, where
                            ' CoeffC_UNIEN442 is 24751: ten elements give CalcolaPotenza(500, 600,
                            ' 100, 24751) = 1000, exactly 10 x 100. Five elements give 519 rather
                            ' than 500, because the 2 x P x A area term does not scale with the
                            ' count.
                            Return Me.CalcolaPotenza((Me.LarghezzaRadiatore * Me.NumElementiRadiatore), Me.AltezzaRadiatore, Me.ProfonditaRadiatore, Me.CoeffC_UNIEN442)
                        End If
                End Select
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)
            ' Ignored unless EditPotenzaRadiatore is already True, so callers must set the flag
            ' first or the value is dropped without notice.
            If ((mintPotenzaRadiatore <> Value) AndAlso Me.EditPotenzaRadiatore) Then
                mintPotenzaRadiatore = Value
                Me.SetModified()
                Me.NotifyPropertyChanged("PotenzaRadiatore")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Converts the three sizes to thousandths and forms the total face area of a box (MQ, twice
    ''' each pair product) and its volume (MC). It returns 314 x MQ plus the coefficient x MC.
    ''' Example: 1000 x 600 x 100 with coefficient 18000 gives MQ 1.52 and MC 0.06, so 477.28 + 1080
    ''' = 1557.28, returned as 1557.
    ''' </summary>
    Private Function CalcolaPotenza(ByVal vintLarghezza As Integer, ByVal vintAltezza As Integer, ByVal vintProfondita As Integer, ByVal vintCoeffC As Integer) As Integer
        Dim fltA As Double = (vintAltezza / 1000)
        Dim fltL As Double = (vintLarghezza / 1000)
        Dim fltP As Double = (vintProfondita / 1000)
        Dim fltMQ As Double = ((((2 * fltA * fltL) + (2 * fltL * fltP)) + (2 * fltP * fltA)))
        Dim FltMC As Double = (fltA * fltL * fltP)
        ' A zero in any dimension makes the volume 0, and the area is then forced to 0 too, so a
        ' flat or unset radiator gives 0 rather than an area-only output.
        If FltMC = 0 Then fltMQ = 0
        ' Math.Round rounds half to even by default, so 1556.5 would become 1556. The outer Round
        ' leaves the already rounded value unchanged before the conversion to Integer.
        Return Math.Round(Math.Round((314 * fltMQ) + (vintCoeffC * FltMC)))
    End Function
    '
    'Proprieta Readonly
    '
    <XmlIgnore()>
    Public ReadOnly Property C_UNIEN442_Visible As Boolean
        Get
            ' Hidden for a single block, because PotenzaRadiatore then uses Qn60C directly and
            ' does not read the back-solved coefficient.
            Return Not Me.BloccoUnico
        End Get
    End Property
    <XmlIgnore()> _
    Public ReadOnly Property MontanteWarn() As Boolean
        Get
            Return (MontanteVista AndAlso MontanteConRipartitore)
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TipoCalcoloUNI10200 As Boolean
        Get
            Return Me.TipoCalcolo = eTipoCalcPotenza.UNI_10200
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TipoCalcoloUNIEN442 As Boolean
        Get
            Return Me.TipoCalcolo = eTipoCalcPotenza.UNI_EN_442
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property PotenzaTubi() As Integer
        Get
            ' Adds the pipe emissions reported by Detentore and Valvola; PotenzaTotale then adds
            ' the radiator's own output to this sum.
            Return Me.Detentore.EmissioneTubo + Me.Valvola.EmissioneTubo
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property PotenzaTotale() As Integer
        Get
            Return PotenzaTubi() + PotenzaRadiatore
        End Get
    End Property
    '
    <XmlIgnore()>
    Public ReadOnly Property Immagine() As Boolean
        Get
            ' Not binds more loosely than Is in Visual Basic, so this reads as Not (RadImmagine Is
            ' Nothing): True whenever image bytes are stored, even an empty array.
            Return (Not (RadImmagine) Is Nothing)
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property NotePresenti() As String
        Get
            ' Returns the literal Si or No for display. A note made only of spaces still counts as
            ' present, because no Trim is applied.
            If NoteRadiatore.Length > 0 Then
                Return "Si"
            Else
                Return "No"
            End If
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TpRadUNI10200ReadOnlyCoeffC() As Boolean
        Get
            ' True for every fixed-coefficient type and also for Nessuna, so the coefficient is
            ' editable only for Personalizzata.
            Return TipologiaRadiatoreUNI10200 <> eTipologiaRadiatoreUNI10200.Personalizzata
        End Get
    End Property
    <XmlIgnore()>
    Default Public ReadOnly Property TipoUNI10200Img(ByVal vintCod As Integer) As Bitmap
        Get
            ' Default indexed property, so code can write radiatore(code) to get a bitmap. It
            ' returns Nothing for any code, and the callers below turn that into an empty string
            ' or a missing image.
            Return Nothing
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TpRadUNI10200Img() As Bitmap
        Get
            ' The enum value is passed as its integer code to the indexed lookup; in modes other
            ' than UNI 10200 that is the code of Nessuna.
            Return TipoUNI10200Img(TipologiaRadiatoreUNI10200)
        End Get
    End Property
    Public ReadOnly Property TpRadUNI10200ImgRtf(ByVal vintCod As Integer) As String
        Get
            'Immagine del RAD
            Dim objImg As Bitmap = TipoUNI10200Img(vintCod)
            ' A missing bitmap yields an empty string, so report templates can embed the result
            ' without checks; otherwise EcRTF renders the image at half its pixel width and
            ' height.
            If objImg Is Nothing Then Return ""
            Dim objEcRTF As New EcRTF
            Return objEcRTF.RtfPicturePNG(objImg, objImg.Width / 2, objImg.Height / 2)
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TpRadUNI10200Descr0() As String
        Get
            ' First of three description lines. Types outside the table, including the Nessuna
            ' reported outside UNI 10200 mode, get the personalised label here, while Descr1 and
            ' Descr2 return empty strings.
            Select Case TipologiaRadiatoreUNI10200
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo50mm
                    Return "Ghisa"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo55mm
                    Return "Ghisa"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo55mm
                    Return "Ghisa"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo60mm
                    Return "Ghisa"
                Case eTipologiaRadiatoreUNI10200.GhisaAcciaio_ColonneUnite
                    Return "Ghisa-Acciaio"
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneLisce
                    Return "Piastre ghisa"
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneAlettate
                    Return "Piastre ghisa"
                Case eTipologiaRadiatoreUNI10200.Alluminio_MoltoAlettato
                    Return "Alluminio"
                Case eTipologiaRadiatoreUNI10200.Alluminio_MediamenteAlettato
                    Return "Alluminio"
                Case eTipologiaRadiatoreUNI10200.Alluminio_PocoAlettato
                    Return "Alluminio"
                Case eTipologiaRadiatoreUNI10200.Acciaio_PiastraSenzaAlettatura
                    Return "Acciaio"
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaPosteriore
                    Return "Acciaio"
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaFraRanghi
                    Return "Acciaio"
                Case eTipologiaRadiatoreUNI10200.TuboNudo_VerticaleOrizzontale
                    Return "Tubo nudo"
                Case Else
                    Return "Tipologia personalizzata"
            End Select

        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TpRadUNI10200Descr1() As String
        Get
            Select Case TipologiaRadiatoreUNI10200
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo50mm
                    Return "Colonne piccole sezione < 30x30 mm"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo55mm
                    Return "Colonne piccole sezione < 30x30 mm"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo55mm
                    Return "Colonne grandi sezione > 30x30 mm"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo60mm
                    Return "Colonne grandi sezione > 30x30 mm"
                Case eTipologiaRadiatoreUNI10200.GhisaAcciaio_ColonneUnite
                    Return "Colonne unite da diaframma"
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneLisce
                    Return "Colonne liscie"
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneAlettate
                    Return "Colonne alettate"
                Case eTipologiaRadiatoreUNI10200.Alluminio_MoltoAlettato
                    Return "Molto alettato"
                Case eTipologiaRadiatoreUNI10200.Alluminio_MediamenteAlettato
                    Return "Mediamente alettato"
                Case eTipologiaRadiatoreUNI10200.Alluminio_PocoAlettato
                    Return "Poco alettato"
                Case eTipologiaRadiatoreUNI10200.Acciaio_PiastraSenzaAlettatura
                    Return "Piastra senza alettatura"
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaPosteriore
                    Return "Con alettatura posteriore"
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaFraRanghi
                    Return "Con alettatura fra i ranghi"
                Case eTipologiaRadiatoreUNI10200.TuboNudo_VerticaleOrizzontale
                    Return "Tubi verticali o orizzontali"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TpRadUNI10200Descr2() As String
        Get
            Select Case TipologiaRadiatoreUNI10200
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo50mm
                    Return "mozzo 50 mm codice 01"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonnePiccole_Mozzo55mm
                    Return "mozzo 55 mm codice 02"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo55mm
                    Return "mozzo 55 mm codice 03"
                Case eTipologiaRadiatoreUNI10200.Ghisa_ColonneGrandi_Mozzo60mm
                    Return "mozzo 60 mm codice 04"
                Case eTipologiaRadiatoreUNI10200.GhisaAcciaio_ColonneUnite
                    Return "Codice 05"
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneLisce
                    Return "Codice 06"
                Case eTipologiaRadiatoreUNI10200.PiastreGhisa_ColonneAlettate
                    Return "Codice 07"
                Case eTipologiaRadiatoreUNI10200.Alluminio_MoltoAlettato
                    Return "Codice 08"
                Case eTipologiaRadiatoreUNI10200.Alluminio_MediamenteAlettato
                    Return "Codice 09"
                Case eTipologiaRadiatoreUNI10200.Alluminio_PocoAlettato
                    Return "Codice 10"
                Case eTipologiaRadiatoreUNI10200.Acciaio_PiastraSenzaAlettatura
                    Return "Codice 11"
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaPosteriore
                    Return "Codice 12"
                Case eTipologiaRadiatoreUNI10200.Acciaio_AlettaturaFraRanghi
                    Return "Codice 13"
                Case eTipologiaRadiatoreUNI10200.TuboNudo_VerticaleOrizzontale
                    Return "Codice 14"
                Case Else
                    Return ""
            End Select
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property RadiatoreDescr As String
        Get
            ' Read-only alias of Descrizione, kept out of XML so the text is stored only once.
            Return Descrizione
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property DescrRadiatore As String
        Get
            ' UNI 10200 joins the three type-description lines with carriage returns. Other modes
            ' label three fields instead: Serie shows ModelloRadiatore and Modello shows
            ' TipoRadiatore. DescrRadiatoreInRiga builds the same content on one line.
            If Me.TipoCalcoloUNI10200 Then
                Return Me.TpRadUNI10200Descr0 & vbCr & Me.TpRadUNI10200Descr1 & vbCr & Me.TpRadUNI10200Descr2
            Else
                Return "Marca:   " & Me.MarcaRadiatore & vbCr & "Serie:     " & Me.ModelloRadiatore & vbCr & "Modello: " & Me.TipoRadiatore
            End If
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property DescrRadiatoreInRiga As String
        Get
            If Me.TipoCalcoloUNI10200 Then
                ' Single-line form, e.g. Ghisa Colonne piccole sezione < 30x30 mm mozzo 50 mm
                ' codice 01 for the first listed type.
                Return Me.TpRadUNI10200Descr0 & " " & Me.TpRadUNI10200Descr1 & " " & Me.TpRadUNI10200Descr2
            Else
                ' Brand, series and model joined with slashes; values A, B and C give A / B / C,
                ' and empty fields still leave their separators.
                Return Me.MarcaRadiatore & " / " & Me.ModelloRadiatore & " / " & Me.TipoRadiatore
            End If
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property RadImgRtf() As String
        Get
            ' The Using block disposes the bitmap that RadIMG creates once the RTF text is built,
            ' and the picture is emitted at a quarter of its pixel width and height. With no
            ' stored image RadIMG returns Nothing, and the result is an empty string.
            Using objRadIMG As Bitmap = RadIMG()
                If objRadIMG Is Nothing Then
                    Return ""
                Else
                    Dim objEcRTF As New EcRTF
                    Return objEcRTF.RtfPicturePNG(objRadIMG, objRadIMG.Width / 4, objRadIMG.Height / 4)
                End If
            End Using
        End Get
    End Property
    Public Function RadIMG() As Bitmap
        ' Each call decodes the stored bytes into a new Bitmap. The Bitmap reads its stream for as
        ' long as it lives, so the stream is left open.
        If Me.RadImmagine Is Nothing Then Return Nothing
        Dim memImmagineCorrente As MemoryStream = New MemoryStream(Me.RadImmagine)
        Dim objImgCorrente As Bitmap = New Bitmap(memImmagineCorrente)
        ' Clearing the local has no effect on the stream's lifetime. The caller owns the returned
        ' Bitmap and is responsible for disposing it, as RadImgRtf does.
        memImmagineCorrente = Nothing
        'Return Value
        RadIMG = objImgCorrente
    End Function

    '
    'Sottoelementi
    '
    Public Property Curve() As List(Of RadCurva)
        Get
            Return _Curve
        End Get
        Set(ByVal Value As List(Of RadCurva))
            ' The sub-object setters store the reference without SetModified or notifications,
            ' unlike the scalar properties; Clone uses them to install its new list and valve
            ' objects.
            _Curve = Value
        End Set
    End Property
    Public Property Valvola() As ValvDeten
        Get
            Return _Valvola
        End Get
        Set(ByVal Value As ValvDeten)
            _Valvola = Value
        End Set
    End Property
    Public Property Detentore() As ValvDeten
        Get
            Return _Detentore
        End Get
        Set(ByVal Value As ValvDeten)
            _Detentore = Value
        End Set
    End Property
    '
    Public Property MarcaTestina() As String
        Get
            MarcaTestina = mstrMarcaTestina
        End Get
        Set(ByVal Value As String)
            If mstrMarcaTestina <> Value Then
                mstrMarcaTestina = Value
                SetModified()
                NotifyPropertyChanged("MarcaTestina")
            End If
        End Set
    End Property
    Public Property ModelloTestina() As String
        Get
            ModelloTestina = mstrModelloTestina
        End Get
        Set(ByVal Value As String)
            If mstrModelloTestina <> Value Then
                mstrModelloTestina = Value
                SetModified()
                NotifyPropertyChanged("ModelloTestina")
            End If
        End Set
    End Property
    Public Property TipoTestina() As String
        Get
            TipoTestina = mstrTipoTestina
        End Get
        Set(ByVal Value As String)
            If mstrTipoTestina <> Value Then
                mstrTipoTestina = Value
                SetModified()
                NotifyPropertyChanged("TipoTestina")
            End If
        End Set
    End Property
    Public Property MontaggioTestinaTermostatica() As eMontaggioTestina
        Get
            MontaggioTestinaTermostatica = mintMontaggioTestinaTermostatica
        End Get
        Set(ByVal Value As eMontaggioTestina)
            If mintMontaggioTestinaTermostatica <> Value Then
                mintMontaggioTestinaTermostatica = Value
                SetModified()
                NotifyPropertyChanged("MontaggioTestinaTermostatica")
            End If
        End Set
    End Property
    <XmlIgnore()>
    Public Property MontaggioTestinaTermostaticaAdapter() As eMontaggioTestAdapter
        Get
            ' Flattens the mount type and the two placement flags into one enum for a single
            ' selector. The placement flags are read only for the two remote types. Example:
            ' Con_sensore_a_distanza with SuPareteAdiacente True and SulLatoValvola False reads as
            ' Sensore_PareteAdiac_LatoValvNO.
            Select Case Me.MontaggioTestinaTermostatica
                Case eMontaggioTestina.Con_volantino_manuale
                    Return eMontaggioTestAdapter.Con_volantino_manuale
                Case eMontaggioTestina.Diretto_su_radiatore
                    Return eMontaggioTestAdapter.Diretto_su_radiatore
                Case eMontaggioTestina.Diretto_su_radiatore_RINFORZATO
                    Return eMontaggioTestAdapter.Diretto_su_radiatore_RINFORZATO
                Case eMontaggioTestina.Con_sensore_a_distanza
                    If (Me.InstallazioneTestinaSuPareteAdiacente) Then
                        Return If(Me.InstallazioneTestinaSulLatoValvola, eMontaggioTestAdapter.Sensore_PareteAdiac_LatoValvSI, eMontaggioTestAdapter.Sensore_PareteAdiac_LatoValvNO)
                    Else
                        Return If(Me.InstallazioneTestinaSulLatoValvola, eMontaggioTestAdapter.Sensore_PareteRadiat_LatoValvSI, eMontaggioTestAdapter.Sensore_PareteRadiat_LatoValvNO)
                    End If
                Case eMontaggioTestina.Con_comando_a_distanza
                    If (Me.InstallazioneTestinaSuPareteAdiacente) Then
                        Return If(Me.InstallazioneTestinaSulLatoValvola, eMontaggioTestAdapter.Comando_PareteAdiac_LatoValvSI, eMontaggioTestAdapter.Comando_PareteAdiac_LatoValvNO)
                    Else
                        Return If(Me.InstallazioneTestinaSulLatoValvola, eMontaggioTestAdapter.Comando_PareteRadiat_LatoValvSI, eMontaggioTestAdapter.Comando_PareteRadiat_LatoValvNO)
                    End If
                Case Else
                    ' Any mount value outside the five listed ones reads as Con_volantino_manuale.
                    Return eMontaggioTestAdapter.Con_volantino_manuale
            End Select
        End Get
        Set(ByVal value As eMontaggioTestAdapter)
            ' Writes go through the public properties, so each changed piece calls SetModified and
            ' raises its own notification. A non-remote entry leaves the two placement flags as
            ' they were, so they reappear if a remote type is chosen later. A value not listed
            ' changes nothing.
            Select Case value
                Case eMontaggioTestAdapter.Con_volantino_manuale
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_volantino_manuale
                Case eMontaggioTestAdapter.Diretto_su_radiatore
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Diretto_su_radiatore
                Case eMontaggioTestAdapter.Diretto_su_radiatore_RINFORZATO
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Diretto_su_radiatore_RINFORZATO
                Case eMontaggioTestAdapter.Sensore_PareteRadiat_LatoValvNO
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_sensore_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = False
                    Me.InstallazioneTestinaSulLatoValvola = False
                Case eMontaggioTestAdapter.Sensore_PareteRadiat_LatoValvSI
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_sensore_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = False
                    Me.InstallazioneTestinaSulLatoValvola = True
                Case eMontaggioTestAdapter.Sensore_PareteAdiac_LatoValvNO
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_sensore_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = True
                    Me.InstallazioneTestinaSulLatoValvola = False
                Case eMontaggioTestAdapter.Sensore_PareteAdiac_LatoValvSI
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_sensore_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = True
                    Me.InstallazioneTestinaSulLatoValvola = True
                Case eMontaggioTestAdapter.Comando_PareteRadiat_LatoValvNO
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_comando_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = False
                    Me.InstallazioneTestinaSulLatoValvola = False
                Case eMontaggioTestAdapter.Comando_PareteRadiat_LatoValvSI
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_comando_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = False
                    Me.InstallazioneTestinaSulLatoValvola = True
                Case eMontaggioTestAdapter.Comando_PareteAdiac_LatoValvNO
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_comando_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = True
                    Me.InstallazioneTestinaSulLatoValvola = False
                Case eMontaggioTestAdapter.Comando_PareteAdiac_LatoValvSI
                    Me.MontaggioTestinaTermostatica = eMontaggioTestina.Con_comando_a_distanza
                    Me.InstallazioneTestinaSuPareteAdiacente = True
                    Me.InstallazioneTestinaSulLatoValvola = True
            End Select
        End Set
    End Property
    Public Property InstallazioneTestinaSulLatoValvola() As Boolean
        Get
            Return mblnInstallazioneTestinaSulLatoValvola
        End Get
        Set(ByVal Value As Boolean)
            If mblnInstallazioneTestinaSulLatoValvola <> Value Then
                mblnInstallazioneTestinaSulLatoValvola = Value
                SetModified()
                NotifyPropertyChanged("InstallazioneTestinaSulLatoValvola")
            End If
        End Set
    End Property
    Public Property InstallazioneTestinaSuPareteAdiacente() As Boolean
        Get
            Return mblnInstallazioneTestinaSuPareteAdiacente
        End Get
        Set(ByVal Value As Boolean)
            If mblnInstallazioneTestinaSuPareteAdiacente <> Value Then
                mblnInstallazioneTestinaSuPareteAdiacente = Value
                SetModified()
                NotifyPropertyChanged("InstallazioneTestinaSuPareteAdiacente")
            End If
        End Set
    End Property
    Public Property AltezzaTestinaDaTerra() As Integer
        Get
            Return mintAltezzaTestinaDaTerra
        End Get
        Set(ByVal Value As Integer)
            If mintAltezzaTestinaDaTerra <> Value Then
                mintAltezzaTestinaDaTerra = Value
                SetModified()
                NotifyPropertyChanged("AltezzaTestinaDaTerra")
            End If
        End Set
    End Property
    Public Property DistanzaTestinaDalRadiatore() As Integer
        Get
            Return mintDistanzaTestinaDalRadiatore
        End Get
        Set(ByVal Value As Integer)
            If mintDistanzaTestinaDalRadiatore <> Value Then
                mintDistanzaTestinaDalRadiatore = Value
                SetModified()
                NotifyPropertyChanged("DistanzaTestinaDalRadiatore")
            End If
        End Set
    End Property
    <XmlIgnore()>
    Public ReadOnly Property MontaggioTestinaADistanza() As Boolean
        Get
            ' True for the two remote mount types, the same cases in which the adapter reads the
            ' placement flags.
            Select Case MontaggioTestinaTermostatica
                Case eMontaggioTestina.Con_sensore_a_distanza, eMontaggioTestina.Con_comando_a_distanza
                    Return True
                Case Else
                    Return False
            End Select

        End Get
    End Property

    '
    Public Property MarcaContatoreIndiretto() As String
        Get
            MarcaContatoreIndiretto = mstrMarcaContatoreIndiretto
        End Get
        Set(ByVal Value As String)
            If mstrMarcaContatoreIndiretto <> Value Then
                mstrMarcaContatoreIndiretto = Value
                SetModified()
                NotifyPropertyChanged("MarcaContatoreIndiretto")
            End If
        End Set
    End Property
    Public Property ModelloContatoreIndiretto() As String
        Get
            ModelloContatoreIndiretto = mstrModelloContatoreIndiretto
        End Get
        Set(ByVal Value As String)
            If mstrModelloContatoreIndiretto <> Value Then
                mstrModelloContatoreIndiretto = Value
                SetModified()
                NotifyPropertyChanged("ModelloContatoreIndiretto")
            End If
        End Set
    End Property
    Public Property TipoContatoreIndiretto() As String
        Get
            TipoContatoreIndiretto = mstrTipoContatoreIndiretto
        End Get
        Set(ByVal Value As String)
            If mstrTipoContatoreIndiretto <> Value Then
                mstrTipoContatoreIndiretto = Value
                SetModified()
                NotifyPropertyChanged("TipoContatoreIndiretto")
            End If
        End Set
    End Property
    Public Property NumeroSerieContatoreIndiretto() As String
        Get
            NumeroSerieContatoreIndiretto = mstrNumeroSerieContatoreIndiretto
        End Get
        Set(ByVal Value As String)
            If mstrNumeroSerieContatoreIndiretto <> Value Then
                mstrNumeroSerieContatoreIndiretto = Value
                SetModified()
                NotifyPropertyChanged("NumeroSerieContatoreIndiretto")
            End If
        End Set
    End Property

    '
    Public Property Kc1() As Double
        Get
            Return mdblKc1
        End Get
        Set(ByVal Value As Double)
            If mdblKc1 <> Value Then
                mdblKc1 = Value
                SetModified()
                NotifyPropertyChanged("Kc1")
                ' K is derived from this factor, so its change is announced too; Kc2 and Kq do the
                ' same.
                NotifyPropertyChanged("K")
            End If
        End Set
    End Property
    Public Property Kc2() As Double
        Get
            Return mdblKc2
        End Get
        Set(ByVal Value As Double)
            If mdblKc2 <> Value Then
                mdblKc2 = Value
                SetModified()
                NotifyPropertyChanged("Kc2")
                NotifyPropertyChanged("K")
            End If
        End Set
    End Property
    Public Property Kq() As Double
        Get
            Return mdblKq
        End Get
        Set(ByVal Value As Double)
            If mdblKq <> Value Then
                mdblKq = Value
                SetModified()
                NotifyPropertyChanged("Kq")
                NotifyPropertyChanged("K")
            End If
        End Set
    End Property
    Public Property Kt() As Double
        Get
            ' Reads 0 whenever K_Tamb16C is off, even if a factor is stored. K substitutes 1 in
            ' that case, so the 0 never reaches its product.
            If Me.K_Tamb16C Then
                Return mdblKt
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Double)
            ' The write is dropped unless K_Tamb16C is already on, so that flag has to be enabled
            ' first, and it in turn needs RipartSoloRadiatore.
            If mdblKt <> Value AndAlso Me.K_Tamb16C Then
                mdblKt = Value
                Me.SetModified()
                Me.NotifyPropertyChanged("Kt")
                Me.NotifyPropertyChanged("K")
            End If
        End Set
    End Property
    Public Property EditK() As Boolean
        Get
            Return mblnEditK
        End Get
        Set(ByVal Value As Boolean)
            If mblnEditK <> Value Then
                mblnEditK = Value
                SetModified()
                Me.NotifyPropertyChanged("EditK")
                Me.NotifyPropertyChanged("K")
            End If
        End Set
    End Property
    Public Property K() As Double
        Get
            ' With EditK the stored manual value is returned. Otherwise K = (Kc1 if
            ' RipartSoloRadiatore, else Kc2) x Kq x (Kt if K_Tamb16C, else 1). Example: Kc1 0.9,
            ' Kq 1.1 and K_Tamb16C off give 0.99; with the flag on and Kt 1.05 the result is
            ' 1.0395.
            If Me.EditK Then
                Return mdblK
            Else
                Return ((If(Me.RipartSoloRadiatore, Me.Kc1, Me.Kc2) * Me.Kq) * If(Me.K_Tamb16C, Me.Kt, 1))
            End If
        End Get
        Set(ByVal Value As Double)
            ' Ignored unless EditK is set first, mirroring the PotenzaRadiatore override.
            If mdblK <> Value AndAlso Me.EditK Then
                mdblK = Value
                Me.SetModified()
                Me.NotifyPropertyChanged("K")
            End If
        End Set
    End Property
    Public Property K_Tamb16C() As Boolean
        Get
            ' The effective flag is the stored flag and RipartSoloRadiatore together, so it reads
            ' False under any other sensor mode while the stored choice is kept.
            Return (Me.RipartSoloRadiatore AndAlso mblnK_Tamb16C)
        End Get
        Set(ByVal Value As Boolean)
            ' Writes are refused unless RipartSoloRadiatore holds. That depends on the DataModel
            ' reached through GrandFather, so a radiator not yet under such a model cannot have
            ' this flag changed.
            If ((mblnK_Tamb16C <> Value) AndAlso Me.RipartSoloRadiatore) Then
                mblnK_Tamb16C = Value
                Me.SetModified()
                Me.NotifyPropertyChanged("K_Tamb16C")
                Me.NotifyPropertyChanged("K")
            End If
        End Set
    End Property

    Public Property TipoRadCostruttore() As String
        Get
            TipoRadCostruttore = mstrTipoRadCostruttore
        End Get
        Set(ByVal Value As String)
            If mstrTipoRadCostruttore <> Value Then
                mstrTipoRadCostruttore = Value
                SetModified()
                NotifyPropertyChanged("TipoRadCostruttore")

            End If
        End Set
    End Property
    Public Property DatiProgrammazione() As String
        Get
            DatiProgrammazione = mstrDatiProgrammazione
        End Get
        Set(ByVal Value As String)
            If mstrDatiProgrammazione <> Value Then
                mstrDatiProgrammazione = Value
                SetModified()
                NotifyPropertyChanged("DatiProgrammazione")

            End If
        End Set
    End Property
    Public Property TipoLettura() As eContTipoLettura
        Get
            TipoLettura = mbytTipoLettura
        End Get
        Set(ByVal Value As eContTipoLettura)
            If mbytTipoLettura <> Value Then
                mbytTipoLettura = Value
                SetModified()
                NotifyPropertyChanged("TipoLettura")
            End If
        End Set
    End Property
    Public Property TipoInstallazione() As eContInstallazione
        Get
            Return mbytTipoInstallazione
        End Get
        Set(ByVal Value As eContInstallazione)
            If mbytTipoInstallazione <> Value Then
                mbytTipoInstallazione = Value
                SetModified()
                NotifyPropertyChanged("TipoInstallazione")
            End If
        End Set
    End Property
    <XmlIgnore()>
    Public Property TipoInstallazioneAdapter() As eContInstallAdapter
        Get
            ' Combines installation type, wall and side into one enum, reading wall and side only
            ' for Su_Parete. Example: Su_Parete on Parete_Adiacente with Destra reads
            ' Su_Parete_Adiacente_aDestra, and any wall other than Parete_Adiacente is reported as
            ' the radiator wall.
            Select Case Me.TipoInstallazione
                Case eContInstallazione.Diretto_su_Radiatore
                    Return eContInstallAdapter.Diretto_su_Radiatore
                Case eContInstallazione.Su_Parete
                    If (Me.PareteInstallazione = eContInstSuParete.Parete_Adiacente) Then
                        Return If(Me.PosizioneInstallazione = ePosizioneSxDx.Destra, eContInstallAdapter.Su_Parete_Adiacente_aDestra, eContInstallAdapter.Su_Parete_Adiacente_aSinistra)
                    Else
                        Return If(Me.PosizioneInstallazione = ePosizioneSxDx.Destra, eContInstallAdapter.Su_Parete_Radiatore_aDestra, eContInstallAdapter.Su_Parete_Radiatore_aSinistra)
                    End If
                Case Else
                    ' Unknown installation types read as Diretto_su_Radiatore.
                    Return eContInstallAdapter.Diretto_su_Radiatore
            End Select
        End Get
        Set(ByVal value As eContInstallAdapter)
            ' Each wall entry sets all three underlying properties. Diretto_su_Radiatore leaves
            ' wall and side unchanged, so they return if a wall mount is selected again, and
            ' values outside the list change nothing.
            Select Case value
                Case eContInstallAdapter.Diretto_su_Radiatore
                    Me.TipoInstallazione = eContInstallazione.Diretto_su_Radiatore
                Case eContInstallAdapter.Su_Parete_Adiacente_aDestra
                    Me.TipoInstallazione = eContInstallazione.Su_Parete
                    Me.PareteInstallazione = eContInstSuParete.Parete_Adiacente
                    Me.PosizioneInstallazione = ePosizioneSxDx.Destra
                Case eContInstallAdapter.Su_Parete_Adiacente_aSinistra
                    Me.TipoInstallazione = eContInstallazione.Su_Parete
                    Me.PareteInstallazione = eContInstSuParete.Parete_Adiacente
                    Me.PosizioneInstallazione = ePosizioneSxDx.Sinistra
                Case eContInstallAdapter.Su_Parete_Radiatore_aDestra
                    Me.TipoInstallazione = eContInstallazione.Su_Parete
                    Me.PareteInstallazione = eContInstSuParete.Parete_Radiatore
                    Me.PosizioneInstallazione = ePosizioneSxDx.Destra
                Case eContInstallAdapter.Su_Parete_Radiatore_aSinistra
                    Me.TipoInstallazione = eContInstallazione.Su_Parete
                    Me.PareteInstallazione = eContInstSuParete.Parete_Radiatore
                    Me.PosizioneInstallazione = ePosizioneSxDx.Sinistra
            End Select
        End Set
    End Property
    Public Property PareteInstallazione() As eContInstSuParete
        Get
            Return mbytPareteInstallazione
        End Get
        Set(ByVal Value As eContInstSuParete)
            If mbytPareteInstallazione <> Value Then
                mbytPareteInstallazione = Value
                SetModified()
                NotifyPropertyChanged("PareteInstallazione")
            End If
        End Set
    End Property
    Public Property PosizioneInstallazione() As ePosizioneSxDx
        Get
            Return mbytPosizioneInstallazione
        End Get
        Set(ByVal Value As ePosizioneSxDx)
            If mbytPosizioneInstallazione <> Value Then
                mbytPosizioneInstallazione = Value
                SetModified()
                NotifyPropertyChanged("PosizioneInstallazione")
            End If
        End Set
    End Property
    Public Property DistanzaDalRadiatore() As Integer
        Get
            Return mintDistanzaDalRadiatore
        End Get
        Set(ByVal Value As Integer)
            If mintDistanzaDalRadiatore <> Value Then
                mintDistanzaDalRadiatore = Value
                SetModified()
                NotifyPropertyChanged("DistanzaDalRadiatore")
            End If
        End Set
    End Property
    Public Property Altezza() As Integer
        Get
            Altezza = mintAltezza
        End Get
        Set(ByVal Value As Integer)
            If mintAltezza <> Value Then
                mintAltezza = Value
                SetModified()
                NotifyPropertyChanged("Altezza")
            End If
        End Set
    End Property

    Public Property AltezzaSulRadiatorePerc() As Byte
        Get
            Return mbytAltezzaSulRadiatorePerc
        End Get
        Set(ByVal Value As Byte)
            If mbytAltezzaSulRadiatorePerc <> Value Then
                mbytAltezzaSulRadiatorePerc = Value
                SetModified()
                NotifyPropertyChanged("AltezzaSulRadiatorePerc")
            End If
        End Set
    End Property
    Public ReadOnly Property AltezzaSulRadiatoreMM() As Integer
        Get
            ' The / operator yields a Double, which is rounded half to even on conversion to
            ' Integer. Example: height 555 at 75% gives 416.25, returned as 416.
            Return (AltezzaRadiatore * AltezzaSulRadiatorePerc / 100)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property RipartSoloRadiatore() As Boolean
        Get
            ' True only when GrandFather returns a DataModel whose SensoriTemperatura is
            ' Radiatori_e_Ambiente. With no such object the result is False, which disables
            ' K_Tamb16C and makes K use Kc2.
            If Not GrandFather(GetType(DataModel)) Is Nothing Then
                Return DirectCast(GrandFather(GetType(DataModel)), DataModel).SensoriTemperatura = eContSensoriTemperatura.Radiatori_e_Ambiente
            Else
                Return False
            End If
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property RipartRadiatoreAmbiente() As Boolean
        Get
            ' Plain negation, so it is also True for a radiator with no DataModel above it.
            Return (Not RipartSoloRadiatore)
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property InstallazioneContatoreSuParete() As Boolean
        Get
            Return TipoInstallazione = eContInstallazione.Su_Parete
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property PosizioneContatoreIMG() As Bitmap
        Get
            Return Nothing
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property PosizioneContatoreIMG2Rtf() As String
        Get
            ' Full-size RTF picture, or an empty string when no bitmap is available.
            Dim objImg As Bitmap = PosizioneContatoreIMG
            If objImg Is Nothing Then Return ""
            Dim objEcRTF As New EcRTF
            Return objEcRTF.RtfPicturePNG(objImg, objImg.Width, objImg.Height)
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property PosizioneTestinaIMG2Rtf() As String
        Get
            Dim objImg As Bitmap = Nothing
            If objImg Is Nothing Then Return ""
            Dim objEcRTF As New EcRTF
            Return objEcRTF.RtfPicturePNG(objImg, objImg.Width, objImg.Height)
        End Get
    End Property
    Public Property DistPompa() As Integer
        Get
            Return mintDistPompa
        End Get
        Set(ByVal Value As Integer)
            If mintDistPompa <> Value Then
                mintDistPompa = Value
                SetModified()
                NotifyPropertyChanged("DistPompa")
            End If
        End Set
    End Property
    Public Property MaggValvola() As Integer
        Get
            Return mintMaggValvola
        End Get
        Set(ByVal Value As Integer)
            If mintMaggValvola <> Value Then
                mintMaggValvola = Value
                SetModified()
                NotifyPropertyChanged("MaggValvola")
            End If
        End Set
    End Property
    Public Property KValvola() As Double
        Get
            Return mdblKValvola
        End Get
        Set(ByVal Value As Double)
            If mdblKValvola <> Value Then
                mdblKValvola = Value
                SetModified()
                NotifyPropertyChanged("KValvola")
            End If
        End Set
    End Property
    Public Property Portata() As Double
        Get
            Return mdblPortata
        End Get
        Set(ByVal Value As Double)
            If mdblPortata <> Value Then
                mdblPortata = Value
                SetModified()
                NotifyPropertyChanged("Portata")
            End If
        End Set
    End Property

    Public Property Posiz() As String
        Get
            Return mstrPosiz
        End Get
        Set(ByVal Value As String)
            If mstrPosiz <> Value Then
                mstrPosiz = Value
                SetModified()
                NotifyPropertyChanged("Posiz")
            End If
        End Set
    End Property
    Public Property KvRich() As Double
        Get
            Return mdblKvRich
        End Get
        Set(ByVal Value As Double)
            If mdblKvRich <> Value Then
                mdblKvRich = Value
                SetModified()
                NotifyPropertyChanged("KvRich")
            End If
        End Set
    End Property

    Public Property KvScelto() As Double
        Get
            Return mdblKvScelto
        End Get
        Set(ByVal Value As Double)
            If mdblKvScelto <> Value Then
                mdblKvScelto = Value
                SetModified()
                NotifyPropertyChanged("KvScelto")
            End If
        End Set
    End Property

    '
    'Proprieta' ReadOnly
    '
    <XmlIgnore()>
    Public ReadOnly Property Qn60C() As Integer
        Get
            ' Rescales QnUNI50 by (60 / DeltaT) raised to Esponente, substituting 1.3 when
            ' Esponente is 0 and returning 0 when DeltaT is 0. Example: QnUNI50 800, DeltaT 50 and
            ' Esponente 1.3 give 800 x 1.2 ^ 1.3 = 800 x 1.26746 = 1013.97, returned as 1014.
            If DeltaT <> 0 Then
                If Esponente = 0 Then
                    Qn60C = Math.Round(CSng(QnUNI50) * (60 / CSng(DeltaT)) ^ 1.3F)
                Else
                    Qn60C = Math.Round(CSng(QnUNI50) * (60 / CSng(DeltaT)) ^ Esponente)
                End If
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property CoeffC_UNIEN442() As Integer
        Get
            ' Inverts CalcolaPotenza for a ten-element block. The width-bearing area and volume
            ' terms are scaled by 10, and the coefficient is chosen so that 314 x area +
            ' coefficient x volume equals 10 x Qn60C. Example: 50 x 600 x 100 with Qn60C 100 gives
            ' area 0.82 and volume 0.03, so (1000 - 257.48) / 0.03 = 24750.67, returned as 24751.
            Dim fltMQ As Single = (((2 * (AltezzaRadiatore / 1000.0F) * (LarghezzaRadiatore / 1000.0F)) * 10) + ((2 * (ProfonditaRadiatore / 1000.0F) * (LarghezzaRadiatore / 1000.0F)) * 10) + (2 * (ProfonditaRadiatore / 1000.0F) * (AltezzaRadiatore / 1000.0F)))
            Dim FltMC As Single = (AltezzaRadiatore / 1000.0F * (ProfonditaRadiatore / 1000.0F) * (LarghezzaRadiatore / 1000.0F)) * 10
            ' Any zero dimension makes the volume 0; the coefficient is then reported as 0 instead
            ' of dividing by zero.
            If FltMC <> 0 Then
                Return Math.Round(Math.Round(((10.0F * Qn60C - 314 * fltMQ) / FltMC)))
            Else
                Return 0
            End If
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property TipCurve() As String
        Get
            ' Builds a tooltip. The valve K comes first, then one line per curve with its position
            ' and Kv rounded to six decimals, separated by carriage returns. With no curves the
            ' result is empty, which TipCurveVisible uses to hide it.
            If Me.Curve.Count > 0 Then
                Dim strTip As String = "K valvola = " & CStr(Me.KValvola)
                For Each cCurva As RadCurva In Me.Curve
                    strTip = strTip & vbCr & cCurva.Posizione & " -> " & Math.Round(cCurva.Kv, 6).ToString
                Next
                Return strTip
            Else
                Return ""
            End If
        End Get
    End Property
    '
    <XmlIgnore()>
    Public ReadOnly Property TipCurveVisible As Boolean
        Get
            ' Rebuilds the whole tooltip string on every read, only to test its length.
            Return (Me.TipCurve.Length > 0)
        End Get
    End Property
    '
    <XmlIgnore()>
    Public ReadOnly Property AppartamentoDescr As String
        Get
            ' Returns empty strings instead of Nothing when the radiator is not under an
            ' Appartamento, so bindings and reports need no null checks; AppartamentoPiano and
            ' EdificioDescr follow the same rule.
            If Me.Appartamento Is Nothing Then
                Return ""
            Else
                Return Me.Appartamento.Descrizione
            End If
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property AppartamentoPiano As String
        Get
            If Me.Appartamento Is Nothing Then
                Return ""
            Else
                Return Me.Appartamento.Piano
            End If
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property EdificioDescr As String
        Get
            If Me.Edificio Is Nothing Then
                Return ""
            Else
                Return Me.Edificio.Descrizione
            End If
        End Get
    End Property
    '
    <XmlIgnore()>
    Public ReadOnly Property Qrad() As Double
        Get
            ' Scales the radiator output by (DTpraa / 60) ^ 1.3, using the Regolazione found
            ' through the parent chain and the fixed exponent 1.3 rather than Esponente. Example:
            ' output 1557 with DTpraa 60 stays 1557; with DTpraa 50 it becomes 1557 x 0.78898,
            ' about 1228.4.
            Return Me.PotenzaRadiatore * ((Me.Regolazione.DTpraa / 60) ^ 1.3)
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property CorrDistPompa() As Integer
        Get
            ' Maps DistPompa codes 1 and 2 to 75 and 100; every other value, including the default
            ' 0, maps to 50.
            Select Case Me.DistPompa
                Case 1
                    Return 75
                Case 2
                    Return 100
                Case Else
                    Return 50
            End Select
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property MarcaValvola() As String
        Get
            ' These pass-through accessors expose valve data as flat properties for lists and
            ' reports. They are kept out of XML because the same data is reachable through
            ' Valvola.
            Return Me.Valvola.Marca
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property ModelloValvola() As String
        Get
            Return Me.Valvola.Modello
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property TipoValvola() As String
        Get
            Return Me.Valvola.Tipo
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property DiametroValvola() As String
        Get
            Return Me.Valvola.Diametro
        End Get
    End Property

    '
    'Metodi pubblici
    '

    Public Function Appartamento() As Appartamento
        ' Returns Parent only when it is an Appartamento, so a radiator placed directly under a
        ' DataModel, or with no parent, gets Nothing.
        If TypeOf (Parent) Is Appartamento Then
            Appartamento = Parent
        Else
            Return Nothing
        End If
    End Function
    Public Function Edificio() As Edificio
        If TypeOf (Parent) Is Appartamento Then
            ' The Parent of the Appartamento is taken to be an Edificio; DirectCast throws
            ' InvalidCastException if it is some other type.
            Edificio = DirectCast(Me.Appartamento.Parent, Edificio)
        Else
            Return Nothing
        End If
    End Function
    Public Function Regolazione() As Regolazione
        ' Under an Appartamento, the DataModel above the building decides: with
        ' PompaCircolazioneUnica the model-wide Regolazione is used, otherwise the building's own.
        ' A radiator placed directly under a DataModel uses the model's, and any other parent
        ' yields Nothing.
        If TypeOf (Parent) Is Appartamento Then
            If DirectCast(Me.Edificio.Parent, DataModel).PompaCircolazioneUnica Then
                Return DirectCast(Me.Edificio.Parent, DataModel).Regolazione
            Else
                Return Me.Edificio.Regolazione
            End If
        ElseIf TypeOf (Parent) Is DataModel Then
            Return DirectCast(Parent, DataModel).Regolazione
        Else
            Return Nothing
        End If
    End Function

    '--------------------------------------------------
    'FUNZIONI FLAG PRESENZA VALVOLA/DETEN/CONTATORE IND
    <XmlIgnore()>
    Public ReadOnly Property ValvNull() As Boolean
        Get
            ' True when all four descriptive strings of Valvola are blank after trimming, in which
            ' case the valve is treated as absent; DetnNull applies the same test to Detentore.
            Return ((Me.Valvola.Marca.Trim.Length = 0) AndAlso (Me.Valvola.Modello.Trim.Length = 0) AndAlso (Me.Valvola.Tipo.Trim.Length = 0) AndAlso (Me.Valvola.Diametro.Trim.Length = 0))
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property DetnNull() As Boolean
        Get
            Return ((Me.Detentore.Marca.Trim.Length = 0) AndAlso (Me.Detentore.Modello.Trim.Length = 0) AndAlso (Me.Detentore.Tipo.Trim.Length = 0) AndAlso (Me.Detentore.Diametro.Trim.Length = 0))
        End Get
    End Property
    <XmlIgnore()>
    Public ReadOnly Property RiptNull() As Boolean
        Get
            ' Checks brand, model and type only. The serial number is not consulted, so a meter
            ' that has only a serial number still counts as empty.
            Return ((Me.MarcaContatoreIndiretto.Trim.Length = 0) AndAlso (Me.ModelloContatoreIndiretto.Trim.Length = 0) AndAlso (Me.TipoContatoreIndiretto.Trim.Length = 0))
        End Get
    End Property

End Class

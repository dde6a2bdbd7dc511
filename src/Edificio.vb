' Models one building of a condominium: its address, central meter, administrator contact details
' and four ConsumoInvol parameters, each held in a property whose setter ignores unchanged values
' and otherwise calls SetModified and raises a change notification. A building owns a list of
' apartments and a Regolazione built with the building itself as argument. Totals such as
' installed power, thousandths and radiator counts are not stored; they are recomputed on every
' read from the apartments. When Parent is set it is treated as a DataModel, which supplies the
' condominium name and address, the default description and the rule for whether the building
' meter is used. Clone copies the base object, gives the copy its own list of cloned apartments
' and then calls SetParents.
Imports Valvano

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class Edificio
    Inherits Valvano.ElementoGenerico

    ''' <summary>
    ''' String fields start as empty strings, so the getters and the composed address and name
    ''' properties return "" rather than Nothing for a building whose setters were never called.
    ''' </summary>
    Private mstrDescrizione As String = ""
    Private mstrVia As String = ""
    Private mstrNumeroCivico As String = ""
    Private mstrComune As String = ""
    Private mstrProvincia As String = ""
    Private mstrCap As String = ""
    Private mstrMarcaContatoreCentrale As String = ""
    Private mstrTipoContatoreCentrale As String = ""
    Private mstrModelloContatoreCentrale As String = ""
    ''' <summary>
    ''' The stored flag may differ from what UsoContatoreEdificio returns, because the getter can
    ''' override it to False based on the parent.
    ''' </summary>
    Private mblnUsoContatoreEdificio As Boolean = False
    Private mstrCognomeAmministratore As String = ""
    Private mstrNomeAmministratore As String = ""
    Private mstrSocietaDiAmministrazione As String = ""
    Private mstrViaAmministratore As String = ""
    Private mstrNumeroCivicoAmministratore As String = ""
    Private mstrComuneAmministratore As String = ""
    Private mstrProvinciaAmministratore As String = ""
    Private mstrCapAmministratore As String = ""
    Private mstrTelefonoAmministratore As String = ""
    Private mstrFaxAmministratore As String = ""
    Private mstrEmailAmministratore As String = ""
    ''' <summary>
    ''' The four ConsumoInvol fields start at zero and are only changed through the property setters
    ''' near the end of the class.
    ''' </summary>
    Private mbytConsumoInvolTipoCalc As Byte = 0
    Private mdblConsumoInvolFabbisogno As Double = 0
    Private mdblConsumoInvolFrazioneDist As Double = 0
    Private mdblConsumoInvolPerdite As Double = 0

    ''' <summary>
    ''' This constructor leaves the parent unset; XmlSerializer needs a public parameterless
    ''' constructor, and the XmlIgnore attributes show this class is serialized that way.
    ''' </summary>
    Public Sub New()
        MyBase.New(CType(Nothing, Valvano.ElementoGenerico))
        ' The list is created here, so Radiatori and the Sum-based totals work on an empty list
        ' (count and sums of 0) instead of failing on a new building.
        Appartamenti = New List(Of Appartamento)
        Regolazione = New Regolazione(Me)
    End Sub

    Public Sub New(vobjParent As Valvano.ElementoGenerico)
        ' Me.New() runs first so the apartment list and Regolazione exist before Parent is
        ' assigned.
        Me.New()

        Parent = vobjParent
        ' With no parent the description keeps its empty default and no numbering is attempted.
        If vobjParent Is Nothing Then Exit Sub

        ' The parent must be a DataModel, or the cast throws InvalidCastException. The number is
        ' the current building count plus one: with two buildings already in Edifici the
        ' description becomes "Nuovo edificio 3".
        Descrizione = "Nuovo edificio " & (CType(vobjParent, DataModel).Edifici.Count + 1).ToString()
    End Sub

    Public Overrides Function Clone() As Object
        ' The base Clone result is cast to Edificio. Its Appartamenti is then replaced, so the
        ' copy does not share the original's list.
        Dim objEdificio As Edificio = CType(MyBase.Clone(), Edificio)

        objEdificio.Appartamenti = New List(Of Appartamento)
        For Each objAppartamento In Appartamenti
            objEdificio.Appartamenti.Add(CType(objAppartamento.Clone(), Appartamento))
        Next

        ' SetParents is called only after the new list is filled, so it works on the cloned
        ' apartments and not on the original ones.
        objEdificio.SetParents()
        Return objEdificio
    End Function

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property NomeCondominio As String
        Get
            ' Without a parent this returns "" and no DataModel cast is attempted; the same guard
            ' is used in IndirizzoCondominio.
            If Parent Is Nothing Then Return ""
            Return CType(Parent, DataModel).NomeCondominio
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property IndirizzoCondominio As String
        Get
            If Parent Is Nothing Then Return ""
            Return CType(Parent, DataModel).IndirizzoCondominio
        End Get
    End Property

    Public Property Descrizione As String
        Get
            Return mstrDescrizione
        End Get
        Set
            ' VB string equality treats Nothing and "" as equal, so assigning Nothing while the
            ' field holds "" exits here with no modification mark and no notification. Every
            ' string setter below uses the same check.
            If mstrDescrizione = Value Then Exit Property
            mstrDescrizione = Value
            Me.SetModified()
            NotifyPropertyChanged("Descrizione")
        End Set
    End Property

    Public Property Via As String
        Get
            Return mstrVia
        End Get
        Set
            If mstrVia = Value Then Exit Property
            mstrVia = Value
            Me.SetModified()
            NotifyPropertyChanged("Via")
        End Set
    End Property

    Public Property NumeroCivico As String
        Get
            Return mstrNumeroCivico
        End Get
        Set
            If mstrNumeroCivico = Value Then Exit Property
            mstrNumeroCivico = Value
            Me.SetModified()
            NotifyPropertyChanged("NumeroCivico")
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property Indirizzo As String
        Get
            ' Joins street and number with one space, so "Roma" and "12" give "Roma 12". When both
            ' are empty the result is a single space, not "".
            Return Via & " " & NumeroCivico
        End Get
    End Property

    Public Property Comune As String
        Get
            Return mstrComune
        End Get
        Set
            If mstrComune = Value Then Exit Property
            mstrComune = Value
            Me.SetModified()
            NotifyPropertyChanged("Comune")
        End Set
    End Property

    Public Property Provincia As String
        Get
            Return mstrProvincia
        End Get
        Set
            If mstrProvincia = Value Then Exit Property
            mstrProvincia = Value
            Me.SetModified()
            NotifyPropertyChanged("Provincia")
        End Set
    End Property

    Public Property Cap As String
        Get
            Return mstrCap
        End Get
        Set
            If mstrCap = Value Then Exit Property
            mstrCap = Value
            Me.SetModified()
            NotifyPropertyChanged("Cap")
        End Set
    End Property

    Public Property MarcaContatoreCentrale As String
        Get
            Return mstrMarcaContatoreCentrale
        End Get
        Set
            If mstrMarcaContatoreCentrale = Value Then Exit Property
            mstrMarcaContatoreCentrale = Value
            Me.SetModified()
            NotifyPropertyChanged("MarcaContatoreCentrale")
        End Set
    End Property

    Public Property TipoContatoreCentrale As String
        Get
            Return mstrTipoContatoreCentrale
        End Get
        Set
            If mstrTipoContatoreCentrale = Value Then Exit Property
            mstrTipoContatoreCentrale = Value
            Me.SetModified()
            NotifyPropertyChanged("TipoContatoreCentrale")
        End Set
    End Property

    Public Property ModelloContatoreCentrale As String
        Get
            Return mstrModelloContatoreCentrale
        End Get
        Set
            If mstrModelloContatoreCentrale = Value Then Exit Property
            mstrModelloContatoreCentrale = Value
            Me.SetModified()
            NotifyPropertyChanged("ModelloContatoreCentrale")
        End Set
    End Property

    Public Property UsoContatoreEdificio As Boolean
        Get
            ' When a parent exists and separate accounting is off, the getter reports False
            ' whatever was stored. Without a parent the stored value is returned unchanged.
            If Parent IsNot Nothing AndAlso
                Not CType(Parent, DataModel).ContabilizzazioneSeparata Then Return False
            Return mblnUsoContatoreEdificio
        End Get
        Set
            ' The setter compares against the field, not the getter. A value stored while separate
            ' accounting is off is therefore kept and shows up again once the parent enables it.
            If mblnUsoContatoreEdificio = Value Then Exit Property
            mblnUsoContatoreEdificio = Value
            Me.SetModified()
            NotifyPropertyChanged("UsoContatoreEdificio")
        End Set
    End Property

    Public Property CognomeAmministratore As String
        Get
            Return mstrCognomeAmministratore
        End Get
        Set
            If mstrCognomeAmministratore = Value Then Exit Property
            mstrCognomeAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("CognomeAmministratore")
        End Set
    End Property

    Public Property NomeAmministratore As String
        Get
            Return mstrNomeAmministratore
        End Get
        Set
            If mstrNomeAmministratore = Value Then Exit Property
            mstrNomeAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("NomeAmministratore")
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property Amministratore As String
        Get
            ' Surname comes first, then the given name, separated by one space; an empty surname
            ' leaves a leading space.
            Return CognomeAmministratore & " " & NomeAmministratore
        End Get
    End Property

    Public Property SocietaDiAmministrazione As String
        Get
            Return mstrSocietaDiAmministrazione
        End Get
        Set
            If mstrSocietaDiAmministrazione = Value Then Exit Property
            mstrSocietaDiAmministrazione = Value
            Me.SetModified()
            NotifyPropertyChanged("SocietaDiAmministrazione")
        End Set
    End Property

    Public Property ViaAmministratore As String
        Get
            Return mstrViaAmministratore
        End Get
        Set
            If mstrViaAmministratore = Value Then Exit Property
            mstrViaAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("ViaAmministratore")
        End Set
    End Property

    Public Property NumeroCivicoAmministratore As String
        Get
            Return mstrNumeroCivicoAmministratore
        End Get
        Set
            If mstrNumeroCivicoAmministratore = Value Then Exit Property
            mstrNumeroCivicoAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("NumeroCivicoAmministratore")
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property IndirizzoAmministratore As String
        Get
            ' This uses the same street-plus-number composition as Indirizzo, applied to the
            ' administrator's fields.
            Return ViaAmministratore & " " & NumeroCivicoAmministratore
        End Get
    End Property

    Public Property ComuneAmministratore As String
        Get
            Return mstrComuneAmministratore
        End Get
        Set
            If mstrComuneAmministratore = Value Then Exit Property
            mstrComuneAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("ComuneAmministratore")
        End Set
    End Property

    Public Property ProvinciaAmministratore As String
        Get
            Return mstrProvinciaAmministratore
        End Get
        Set
            If mstrProvinciaAmministratore = Value Then Exit Property
            mstrProvinciaAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("ProvinciaAmministratore")
        End Set
    End Property

    Public Property CapAmministratore As String
        Get
            Return mstrCapAmministratore
        End Get
        Set
            If mstrCapAmministratore = Value Then Exit Property
            mstrCapAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("CapAmministratore")
        End Set
    End Property

    Public Property TelefonoAmministratore As String
        Get
            Return mstrTelefonoAmministratore
        End Get
        Set
            If mstrTelefonoAmministratore = Value Then Exit Property
            mstrTelefonoAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("TelefonoAmministratore")
        End Set
    End Property

    Public Property FaxAmministratore As String
        Get
            Return mstrFaxAmministratore
        End Get
        Set
            If mstrFaxAmministratore = Value Then Exit Property
            mstrFaxAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("FaxAmministratore")
        End Set
    End Property

    Public Property EmailAmministratore As String
        Get
            Return mstrEmailAmministratore
        End Get
        Set
            If mstrEmailAmministratore = Value Then Exit Property
            mstrEmailAmministratore = Value
            Me.SetModified()
            NotifyPropertyChanged("EmailAmministratore")
        End Set
    End Property

    Public Property ConsumoInvolTipoCalc As Byte
        Get
            Return mbytConsumoInvolTipoCalc
        End Get
        Set(value As Byte)
            ' The Byte is stored as given. No range or allowed-value check is made here.
            If mbytConsumoInvolTipoCalc = value Then Exit Property
            mbytConsumoInvolTipoCalc = value
            Me.SetModified()
            NotifyPropertyChanged("ConsumoInvolTipoCalc")
        End Set
    End Property

    Public Property ConsumoInvolFabbisogno As Double
        Get
            Return mdblConsumoInvolFabbisogno
        End Get
        Set(value As Double)
            ' Double comparison is exact, so any difference at all counts as a change. NaN never
            ' equals itself, so assigning NaN marks the building modified and notifies on every
            ' call. The two Double setters below behave the same way.
            If mdblConsumoInvolFabbisogno = value Then Exit Property
            mdblConsumoInvolFabbisogno = value
            Me.SetModified()
            NotifyPropertyChanged("ConsumoInvolFabbisogno")
        End Set
    End Property

    Public Property ConsumoInvolFrazioneDist As Double
        Get
            Return mdblConsumoInvolFrazioneDist
        End Get
        Set(value As Double)
            If mdblConsumoInvolFrazioneDist = value Then Exit Property
            mdblConsumoInvolFrazioneDist = value
            Me.SetModified()
            NotifyPropertyChanged("ConsumoInvolFrazioneDist")
        End Set
    End Property

    Public Property ConsumoInvolPerdite As Double
        Get
            Return mdblConsumoInvolPerdite
        End Get
        Set(value As Double)
            If mdblConsumoInvolPerdite = value Then Exit Property
            mdblConsumoInvolPerdite = value
            Me.SetModified()
            NotifyPropertyChanged("ConsumoInvolPerdite")
        End Set
    End Property

    ''' <summary>
    ''' This auto-property can be replaced as a whole, as Clone does. Unlike the computed totals it
    ''' is serialized.
    ''' </summary>
    Public Property Appartamenti As List(Of Appartamento)

    Public Function Radiatori() As List(Of Radiatore)
        ' Builds a new flat list on each call, apartment by apartment in list order. Adding to or
        ' removing from the result does not change any apartment, but the Radiatore objects are
        ' the same instances.
        Return Appartamenti.SelectMany(Function(a) a.Radiatori).ToList()
    End Function

    Public Property Regolazione As Regolazione

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property TotRadiatoriTestDist As Integer
        Get
            ' Each read rebuilds the full radiator list before counting. For example, apartments
            ' with 2, 0 and 4 radiators, three of them with MontaggioTestinaADistanza set, give 3.
            Return Radiatori().Where(Function(o) o.MontaggioTestinaADistanza).Count()
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
      Public ReadOnly Property TotRadiatoriRiptDist As Integer
        Get
            ' This counts radiators with InstallazioneContatoreSuParete set, using the same
            ' rebuild-then-count approach as TotRadiatoriTestDist.
            Return Radiatori().Where(Function(o) o.InstallazioneContatoreSuParete).Count()
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property PotenzaInstallata As Integer
        Get
            ' Enumerable.Sum over Integer uses checked arithmetic, so a total above
            ' Integer.MaxValue throws OverflowException instead of wrapping. An empty apartment
            ' list gives 0.
            Return Appartamenti.Sum(Function(o) o.PotenzaInstallata)
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property MillesimiRisc As Double
        Get
            ' A Double sum with no rounding: apartments with 120.5 and 79.5 give 200. Nothing here
            ' checks that the total reaches any particular value.
            Return Appartamenti.Sum(Function(o) o.MillesimiRisc)
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property PotenzaInstallataRaff As Integer
        Get
            ' This is the cooling counterpart of PotenzaInstallata, with the same checked Integer
            ' sum and the same 0 for an empty list.
            Return Appartamenti.Sum(Function(o) o.PotenzaInstallataRaff)
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property MillesimiRaff As Double
        Get
            ' This sums each apartment's MillesimiRaff as a Double, in the same way MillesimiRisc
            ' sums heating thousandths.
            Return Appartamenti.Sum(Function(o) o.MillesimiRaff)
        End Get
    End Property

End Class

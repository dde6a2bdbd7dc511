' Models one apartment in a building tree, with descriptive, occupant, owner and metering data and
' a list of Radiatore objects, under a parent that the constructor and Edificio() treat as an
' Edificio. Every settable property returns early when the value is unchanged, then stores it,
' calls SetModified and raises NotifyPropertyChanged with its own name, so change tracking and
' bound views react only to real changes. Some values are worked out on each read from the
' radiators, the parent Edificio or the DataModel root rather than stored; the read-only ones are
' XmlIgnore so only stored state is serialized. The Dist* functions turn the radiator list into
' sorted, counted ItemGroup rows, one kind of component per function.
Imports System.Xml.Serialization
Imports EC_HB_Library
Imports EdilLib
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class Appartamento
  Inherits Valvano.ElementoGenerico
#Region "Attributi"
  Private mstrDescrizione As String = ""
  Private mstrScala As String = ""
  Private mstrPiano As String = ""
  Private mstrNomeOccupante As String = ""
  Private mstrTelefonoOccupante As String = ""
  ''' <summary>
  ''' Defaults to the date on which the object is constructed; a value read during deserialization
  ''' replaces it.
  ''' </summary>
  Private mdtmDataRilievo As Date = Today
  ''' <summary>
  ''' Stored power is only returned while InserimentoManuale is True; otherwise PotenzaInstallata is
  ''' recomputed from the radiators and this field is kept but ignored.
  ''' </summary>
  Private mintPotenzaInstallata As Integer = 0
  Private mblnInserimentoManuale As Boolean = False
  Private mblnEnableRaffr As Boolean = False
  ''' <summary>
  ''' Kept while EnableRaffr is False, hidden behind a returned 0, and shown again once cooling is
  ''' re-enabled.
  ''' </summary>
  Private mintPotenzaInstallataRaff As Integer = 0
  Private mstrNomeProprietario As String = ""
  Private mstrSocietaProprietario As String = ""
  Private mstrViaProprietario As String = ""
  Private mstrNumeroCivicoProprietario As String = ""
  Private mstrComuneProprietario As String = ""
  Private mstrProvinciaProprietario As String = ""
  Private mstrCapProprietario As String = ""
  Private mstrTelefonoProprietario As String = ""
  Private mstrFaxProprietario As String = ""
  Private mstrEmailProprietario As String = ""
  ''' <summary>
  ''' This flag and mblnRipartitori are per-apartment choices, but their getters also consult the
  ''' DataModel root, so the stored value is not always what callers read.
  ''' </summary>
  Private mblnContDiretti As Boolean = False
  Private mblnRipartitori As Boolean = False
  Private mstrMarcaContatoreDiretto As String = ""
  Private mstrTipoContatoreDiretto As String = ""
  Private mstrModelloContatoreDiretto As String = ""
  Private mblnUsoCollettivo As Boolean = False
  Private mdblMillesimiRaff As Double = 0
  Private mdblMillesimiRisc As Double = 0
  Private mintNumeroZonaEC700 As Integer = 0
  Private mstrDescZonaEC700 As String = ""
#End Region

#Region "Costruttori"
  Public Sub New()
    ' No parent is set here, but the radiator list is always created, so sums and Dist* queries
    ' work on an empty list instead of Nothing; the public parameterless form is also what
    ' XmlSerializer needs.
    MyBase.New(Nothing)
    Radiatori = New List(Of Radiatore)
  End Sub
  Public Sub New(ByVal vobjParent As Valvano.ElementoGenerico)
    ' Chains to the parameterless constructor first so the radiator list exists before the parent
    ' is attached.
    Me.New()
    Parent = vobjParent
    If vobjParent IsNot Nothing Then
      ' The parent must be an Edificio or CType throws. With a parent that already holds 3
      ' apartments, the description becomes "Nuovo appartamento 4", counted at the moment of
      ' construction.
      Descrizione = "Nuovo appartamento " & (CType(vobjParent, Edificio).Appartamenti.Count + 1).ToString
    End If
  End Sub
  Public Overrides Function Clone() As Object
    ' The copy from the base Clone then gets its own new list, and each radiator is cloned into
    ' it, so editing radiators on the copy leaves the original's list and items alone.
    Dim objApp As Appartamento = MyBase.Clone
    objApp.Radiatori = New List(Of Radiatore)
    For Each objRad In Radiatori
      objApp.Radiatori.Add(objRad.Clone)
    Next
    ' Runs only after the cloned radiators are in the new list, so they are present when
    ' SetParents works on the copy.
    objApp.SetParents()
    Return objApp
  End Function
#End Region

#Region "Proprietà"
    Public Property Descrizione As String
    Get
      Return mstrDescrizione
    End Get
    Set(ByVal value As String)
      ' VB string equality treats Nothing and "" as equal, so assigning Nothing to an empty
      ' description exits here and the field keeps "". The same holds for every string setter in
      ' the class.
      If mstrDescrizione = value Then Exit Property

      mstrDescrizione = value
      SetModified()

      NotifyPropertyChanged("Descrizione")
    End Set
  End Property
  Public Property Scala As String
    Get
      Return mstrScala
    End Get
    Set(ByVal value As String)
      If mstrScala = value Then Exit Property

      mstrScala = value
      SetModified()

      NotifyPropertyChanged("Scala")
    End Set
  End Property
  Public Property Piano As String
    Get
      Return mstrPiano
    End Get
    Set(ByVal value As String)
      If mstrPiano = value Then Exit Property

      mstrPiano = value
      SetModified()

      NotifyPropertyChanged("Piano")
    End Set
  End Property
  Public Property NomeOccupante As String
    Get
      Return mstrNomeOccupante
    End Get
    Set(ByVal value As String)
      If mstrNomeOccupante = value Then Exit Property

      mstrNomeOccupante = value
      SetModified()

      NotifyPropertyChanged("NomeOccupante")
    End Set
  End Property
  Public Property TelefonoOccupante As String
    Get
      Return mstrTelefonoOccupante
    End Get
    Set(ByVal value As String)
      If mstrTelefonoOccupante = value Then Exit Property

      mstrTelefonoOccupante = value
      SetModified()

      NotifyPropertyChanged("TelefonoOccupante")
    End Set
  End Property
  Public Property DataRilievo As Date
    Get
      Return mdtmDataRilievo
    End Get
    Set(ByVal value As Date)
      ' Date equality includes the time part, so the same day with a different time counts as a
      ' change.
      If mdtmDataRilievo = value Then Exit Property

      mdtmDataRilievo = value
      SetModified()

      NotifyPropertyChanged("DataRilievo")
    End Set
  End Property
  Public Property InserimentoManuale As Boolean
    Get
      Return mblnInserimentoManuale
    End Get
    Set(ByVal value As Boolean)
      If mblnInserimentoManuale = value Then Exit Property

      mblnInserimentoManuale = value
      SetModified()

      NotifyPropertyChanged("InserimentoManuale")
    End Set
  End Property
  Public Property PotenzaInstallata As Integer
    Get
      ' The value returned depends on the mode. For example, radiators with PotenzaTotale 800,
      ' 1200 and 600 give 2600 when not manual, an empty list gives 0, and in manual mode the
      ' stored field is returned whatever the radiators hold.
      If InserimentoManuale Then
        Return mintPotenzaInstallata
      Else
        Return (From objRadiatore In Radiatori
               Select objRadiatore.PotenzaTotale).Sum
      End If
    End Get
    Set(ByVal value As Integer)
      ' Compares with the stored field, not the computed sum, so in automatic mode the result
      ' depends on what was stored earlier.
      If mintPotenzaInstallata = value Then Exit Property
      ' Writes are dropped silently while not in manual mode, so callers must set
      ' InserimentoManuale to True before assigning the power. Toggling InserimentoManuale changes
      ' what this getter returns, but only the InserimentoManuale notification is raised.
      If InserimentoManuale = False Then Exit Property

      mintPotenzaInstallata = value
      SetModified()

      NotifyPropertyChanged("PotenzaInstallata")
    End Set
  End Property
    Public Property EnableRaffr As Boolean
        Get
            Return mblnEnableRaffr
        End Get
        Set(value As Boolean)
            If mblnEnableRaffr = value Then Exit Property

            mblnEnableRaffr = value
            SetModified()

            NotifyPropertyChanged("EnableRaffr")
        End Set
    End Property
    Public Property PotenzaInstallataRaff As Integer
        Get
            ' With cooling disabled the getter returns 0 while the stored value is kept.
            If EnableRaffr Then
                Return mintPotenzaInstallataRaff
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If mintPotenzaInstallataRaff = value Then Exit Property
            ' Same ordering rule as PotenzaInstallata: set EnableRaffr to True first, or the
            ' assigned value is discarded without notice.
            If EnableRaffr = False Then Exit Property

            mintPotenzaInstallataRaff = value
            SetModified()

            NotifyPropertyChanged("PotenzaInstallataRaff")
        End Set
    End Property
    Public Property NomeProprietario As String
    Get
      Return mstrNomeProprietario
    End Get
    Set(ByVal value As String)
      If mstrNomeProprietario = value Then Exit Property

      mstrNomeProprietario = value
      SetModified()

      NotifyPropertyChanged("NomeProprietario")
    End Set
  End Property
  Public Property SocietaProprietario As String
    Get
      Return mstrSocietaProprietario
    End Get
    Set(ByVal value As String)
      If mstrSocietaProprietario = value Then Exit Property

      mstrSocietaProprietario = value
      SetModified()

      NotifyPropertyChanged("SocietaProprietario")
    End Set
  End Property
  Public Property ViaProprietario As String
    Get
      Return mstrViaProprietario
    End Get
    Set(ByVal value As String)
      If mstrViaProprietario = value Then Exit Property

      mstrViaProprietario = value
      SetModified()

      NotifyPropertyChanged("ViaProprietario")
    End Set
  End Property
  Public Property NumeroCivicoProprietario As String
    Get
      Return mstrNumeroCivicoProprietario
    End Get
    Set(ByVal value As String)
      If mstrNumeroCivicoProprietario = value Then Exit Property

      mstrNumeroCivicoProprietario = value
      SetModified()

      NotifyPropertyChanged("NumeroCivicoProprietario")
    End Set
  End Property
  <XmlIgnore>
  Public ReadOnly Property IndirizzoProprietario As String
    Get
      ' Joins street and number with one space, e.g. "Via Roma" and "12" give "Via Roma 12"; when
      ' both are empty the result is a single space.
      Return ViaProprietario & " " & NumeroCivicoProprietario
    End Get
  End Property
  Public Property ComuneProprietario As String
    Get
      Return mstrComuneProprietario
    End Get
    Set(ByVal value As String)
      If mstrComuneProprietario = value Then Exit Property

      mstrComuneProprietario = value
      SetModified()

      NotifyPropertyChanged("ComuneProprietario")
    End Set
  End Property
  Public Property ProvinciaProprietario As String
    Get
      Return mstrProvinciaProprietario
    End Get
    Set(ByVal value As String)
      If mstrProvinciaProprietario = value Then Exit Property

      mstrProvinciaProprietario = value
      SetModified()

      NotifyPropertyChanged("ProvinciaProprietario")
    End Set
  End Property
  Public Property CapProprietario As String
    Get
      Return mstrCapProprietario
    End Get
    Set(ByVal value As String)
      If mstrCapProprietario = value Then Exit Property

      mstrCapProprietario = value
      SetModified()

      NotifyPropertyChanged("CapProprietario")
    End Set
  End Property
  Public Property TelefonoProprietario As String
    Get
      Return mstrTelefonoProprietario
    End Get
    Set(ByVal value As String)
      If mstrTelefonoProprietario = value Then Exit Property

      mstrTelefonoProprietario = value
      SetModified()

      NotifyPropertyChanged("TelefonoProprietario")
    End Set
  End Property
  Public Property FaxProprietario As String
    Get
      Return mstrFaxProprietario
    End Get
    Set(ByVal value As String)
      If mstrFaxProprietario = value Then Exit Property

      mstrFaxProprietario = value
      SetModified()

      NotifyPropertyChanged("FaxProprietario")
    End Set
  End Property
  Public Property EmailProprietario As String
    Get
      Return mstrEmailProprietario
    End Get
    Set(ByVal value As String)
      If mstrEmailProprietario = value Then Exit Property

      mstrEmailProprietario = value
      SetModified()

      NotifyPropertyChanged("EmailProprietario")
    End Set
  End Property
  Public Property ContDiretti() As Boolean
    Get
      ' If Root() is Nothing, the null-conditional yields a Nothing Boolean?, the If treats it as
      ' not True, and the local flag is returned. If a root exists with ContDiretti False, the
      ' result is False whatever this apartment stores.
      If Not Root()?.ContDiretti Then Return False
      Return mblnContDiretti
    End Get
    Set(ByVal value As Boolean)
      If mblnContDiretti = value Then Exit Property

      mblnContDiretti = value
      SetModified()

      NotifyPropertyChanged("ContDiretti")
    End Set
  End Property
  Public Property Ripartitori() As Boolean
    Get
      ' Same gating as ContDiretti, using the root's Ripartitori flag.
      If Not Root()?.Ripartitori Then Return False
      Return mblnRipartitori
    End Get
    Set(ByVal value As Boolean)
      If mblnRipartitori = value Then Exit Property

      mblnRipartitori = value
      SetModified()

      NotifyPropertyChanged("Ripartitori")
    End Set
  End Property
  Public Function Root() As DataModel
    ' Returns what GrandFather gives for the DataModel type, or Nothing when it gives nothing, so
    ' callers such as the ContDiretti and Ripartitori getters must handle a missing root.
    If Me.GrandFather((GetType(DataModel))) IsNot Nothing Then Return Me.GrandFather((GetType(DataModel)))
    Return Nothing
  End Function
  ''' <summary>
  ''' Uses the effective, root-gated flags. The result is False only when the apartment uses a
  ''' device kind the arguments disallow; for example ContDiretti True with vblnCDiretti False gives
  ''' False. An apartment that uses neither kind always passes.
  ''' </summary>
  Public Function ControllaCoerenzaDispositivi(ByVal vblnCDiretti As Boolean, ByVal vblnRipartitori As Boolean) As Boolean
    If ContDiretti AndAlso vblnCDiretti = False Then Return False
    If Ripartitori AndAlso vblnRipartitori = False Then Return False
    Return True
  End Function
  Public Property MarcaContatoreDiretto As String
    Get
      Return mstrMarcaContatoreDiretto
    End Get
    Set(value As String)
      If mstrMarcaContatoreDiretto = value Then Exit Property

      mstrMarcaContatoreDiretto = value
      SetModified()

      NotifyPropertyChanged("MarcaContatoreDiretto")
    End Set
  End Property
  Public Property TipoContatoreDiretto As String
    Get
      Return mstrTipoContatoreDiretto
    End Get
    Set(value As String)
      If mstrTipoContatoreDiretto = value Then Exit Property

      mstrTipoContatoreDiretto = value
      SetModified()

      NotifyPropertyChanged("TipoContatoreDiretto")
    End Set
  End Property
  Public Property ModelloContatoreDiretto As String
    Get
      Return mstrModelloContatoreDiretto
    End Get
    Set(value As String)
      If mstrModelloContatoreDiretto = value Then Exit Property

      mstrModelloContatoreDiretto = value
      SetModified()

      NotifyPropertyChanged("ModelloContatoreDiretto")
    End Set
  End Property
  Public Property UsoCollettivo As Boolean
    Get
      Return mblnUsoCollettivo
    End Get
    Set(ByVal value As Boolean)
      If mblnUsoCollettivo = value Then Exit Property

      mblnUsoCollettivo = value
      SetModified()

      NotifyPropertyChanged("UsoCollettivo")
    End Set
  End Property
  <XmlIgnore>
  Public ReadOnly Property UsoPrivato As Boolean
    Get
      ' Derived from UsoCollettivo on each read and not serialized, so it can never disagree with
      ' it.
      Return Not UsoCollettivo
    End Get
  End Property
  Public Property MillesimiRaff As Double
    Get
      Return mdblMillesimiRaff
    End Get
    Set(ByVal value As Double)
      If mdblMillesimiRaff = value Then Exit Property

      mdblMillesimiRaff = value
      SetModified()

      NotifyPropertyChanged("MillesimiRaff")
    End Set
  End Property
  Public Property MillesimiRisc As Double
    Get
      Return mdblMillesimiRisc
    End Get
    Set(ByVal value As Double)
      If mdblMillesimiRisc = value Then Exit Property

      mdblMillesimiRisc = value
      SetModified()

      NotifyPropertyChanged("MillesimiRisc")
    End Set
  End Property
  Public Property NumeroZonaEC700 As Integer
    Get
      Return mintNumeroZonaEC700
    End Get
    Set(ByVal value As Integer)
      If mintNumeroZonaEC700 = value Then Exit Property

      mintNumeroZonaEC700 = value
      SetModified()

      NotifyPropertyChanged("NumeroZonaEC700")
    End Set
  End Property
  Public Property DescZonaEC700 As String
    Get
      Return mstrDescZonaEC700
    End Get
    Set(ByVal value As String)
      If mstrDescZonaEC700 = value Then Exit Property

      mstrDescZonaEC700 = value
      SetModified()

      NotifyPropertyChanged("DescZonaEC700")
    End Set
  End Property
  ''' <summary>
  ''' Created by the constructor and serialized with the apartment. Assigning Nothing makes the
  ''' power sums and every Dist* function except DistContDiretti throw.
  ''' </summary>
  Public Property Radiatori As List(Of Radiatore)
  ''' <summary>
  ''' Neither serialized nor change-tracked: assigning it raises no notification and does not call
  ''' SetModified.
  ''' </summary>
  <XmlIgnore>
  Public Property NumeroCert As Integer
  <XmlIgnore>
  Public ReadOnly Property PotenzaTotale As Integer
    Get
      ' Always sums the radiators, unlike PotenzaInstallata, which returns the manual value when
      ' InserimentoManuale is True.
      Return (From objRadiatore In Radiatori
                  Select Potenza = objRadiatore.PotenzaTotale).Sum
    End Get
  End Property
#End Region

#Region "Funzioni"
  Public Function Edificio() As Edificio
    ' Returns Nothing when there is no parent or the parent is of another type; EdificioDescr
    ' turns that case into an empty string.
    If TypeOf Parent Is Edificio Then Return Parent
    Return Nothing
  End Function
#End Region

#Region "Proprietà calcolate"
  <XmlIgnore>
  Public ReadOnly Property EdificioDescr As String
    Get
      If Edificio() Is Nothing Then Return ""
      Return Edificio().Descrizione
    End Get
  End Property
  <XmlIgnore>
  Public ReadOnly Property AppartamentoDescr As String
    Get
      Return Descrizione
    End Get
  End Property
#End Region

    Function DistValvole() As List(Of ItemGroup)
        ' Radiators with MontanteVista True are left out. The rest are grouped by the six valve
        ' fields together, so two radiators share a row only when all six match.
        Dim mqryDist = From objI In Radiatori _
               Where objI.MontanteVista = False _
                Group objI By objI.Valvola.Tipo, objI.Valvola.Marca, objI.Valvola.Modello, objI.Valvola.Diametro _
                   , objI.Valvola.TipolDescr, objI.Valvola.MaterialeTubo Into Group _
                   Select Tipo, Marca, Modello, Diametro, TipolDescr, MaterialeTubo, Group
        Dim moItem As ItemGroup
        Dim mcolItem As New List(Of ItemGroup)
        ' Sorting on all six keys makes the row order independent of the order of the radiators.
        ' For example, two identical valves and one with a different Diametro give two rows with
        ' Numero 2 and 1.
        For Each mobjItem In mqryDist.OrderBy(Function(objR) objR.Tipo) _
                               .ThenBy(Function(objR) objR.Marca) _
                               .ThenBy(Function(objR) objR.Modello) _
                               .ThenBy(Function(objR) objR.Diametro) _
                               .ThenBy(Function(objR) objR.TipolDescr) _
                               .ThenBy(Function(objR) objR.MaterialeTubo)
            moItem = New ItemGroup()
            moItem.Tipo = mobjItem.Tipo
            moItem.Marca = mobjItem.Marca
            moItem.Modello = mobjItem.Modello
            ' Field names do not line up: the valve diameter is stored in Dimens and TipolDescr in
            ' Codice, and reports reading ItemGroup rely on this mapping.
            moItem.Dimens = mobjItem.Diametro
            moItem.MaterialeTubo = mobjItem.MaterialeTubo
            moItem.Codice = mobjItem.TipolDescr
            moItem.Numero = mobjItem.Group.Count
            mcolItem.Add(moItem)
        Next
        Return mcolItem
    End Function
    Function DistDetentori() As List(Of ItemGroup)
        ' Same grouping, filter, ordering and field mapping as DistValvole, but the keys come from
        ' each radiator's Detentore.
        Dim mqryDist = From objI In Radiatori _
               Where objI.MontanteVista = False _
                Group objI By objI.Detentore.Tipo, objI.Detentore.Marca, objI.Detentore.Modello, objI.Detentore.Diametro _
                   , objI.Detentore.TipolDescr, objI.Detentore.MaterialeTubo Into Group _
                   Select Tipo, Marca, Modello, Diametro, TipolDescr, MaterialeTubo, Group
        Dim moItem As ItemGroup
        Dim mcolItem As New List(Of ItemGroup)
        For Each mobjItem In mqryDist.OrderBy(Function(objR) objR.Tipo) _
                               .ThenBy(Function(objR) objR.Marca) _
                               .ThenBy(Function(objR) objR.Modello) _
                               .ThenBy(Function(objR) objR.Diametro) _
                               .ThenBy(Function(objR) objR.TipolDescr) _
                               .ThenBy(Function(objR) objR.MaterialeTubo)
            moItem = New ItemGroup()
            moItem.Tipo = mobjItem.Tipo
            moItem.Marca = mobjItem.Marca
            moItem.Modello = mobjItem.Modello
            moItem.Dimens = mobjItem.Diametro
            moItem.MaterialeTubo = mobjItem.MaterialeTubo
            moItem.Codice = mobjItem.TipolDescr
            moItem.Numero = mobjItem.Group.Count
            mcolItem.Add(moItem)
        Next
        Return mcolItem
    End Function
    Function DistTestine() As List(Of ItemGroup)
        ' Grouped only by the three thermostatic-head fields on the radiator itself, so Dimens,
        ' Codice and MaterialeTubo are left at their ItemGroup defaults.
        Dim mqryDist = From objI In Radiatori _
               Where objI.MontanteVista = False _
                Group objI By objI.TipoTestina, objI.MarcaTestina, objI.ModelloTestina Into Group _
                   Select TipoTestina, MarcaTestina, ModelloTestina, Group
        Dim moItem As ItemGroup
        Dim mcolItem As New List(Of ItemGroup)
        For Each mobjItem In mqryDist.OrderBy(Function(objR) objR.TipoTestina) _
                               .ThenBy(Function(objR) objR.MarcaTestina) _
                               .ThenBy(Function(objR) objR.ModelloTestina)
            moItem = New ItemGroup()
            moItem.Tipo = mobjItem.TipoTestina
            moItem.Marca = mobjItem.MarcaTestina
            moItem.Modello = mobjItem.ModelloTestina
            moItem.Numero = mobjItem.Group.Count
            mcolItem.Add(moItem)
        Next
        Return mcolItem
    End Function
    Function DistRipartitori() As List(Of ItemGroup)
        ' Counts the indirect meters recorded per radiator. Like the other Dist* queries, it
        ' excludes MontanteVista radiators and leaves the unmapped ItemGroup fields at their
        ' defaults.
        Dim mqryDist = From objI In Radiatori _
               Where objI.MontanteVista = False _
                Group objI By objI.TipoContatoreIndiretto, objI.MarcaContatoreIndiretto, objI.ModelloContatoreIndiretto Into Group _
                   Select TipoContatoreIndiretto, MarcaContatoreIndiretto, ModelloContatoreIndiretto, Group
        Dim moItem As ItemGroup
        Dim mcolItem As New List(Of ItemGroup)
        For Each mobjItem In mqryDist.OrderBy(Function(objR) objR.TipoContatoreIndiretto) _
                               .ThenBy(Function(objR) objR.MarcaContatoreIndiretto) _
                               .ThenBy(Function(objR) objR.ModelloContatoreIndiretto)
            moItem = New ItemGroup()
            moItem.Tipo = mobjItem.TipoContatoreIndiretto
            moItem.Marca = mobjItem.MarcaContatoreIndiretto
            moItem.Modello = mobjItem.ModelloContatoreIndiretto
            moItem.Numero = mobjItem.Group.Count
            mcolItem.Add(moItem)
        Next
        Return mcolItem
    End Function
    Function DistContDiretti() As List(Of ItemGroup)
        ' Always returns exactly one row with Numero 1, built from the apartment-level
        ' direct-meter fields. It ignores the radiators and the ContDiretti flag, so callers
        ' decide whether the row applies.
        Dim moItem As New ItemGroup
        moItem.Tipo = TipoContatoreDiretto
        moItem.Marca = MarcaContatoreDiretto
        moItem.Modello = ModelloContatoreDiretto
        moItem.Numero = 1
        Return New List(Of ItemGroup) From {moItem}
    End Function
End Class

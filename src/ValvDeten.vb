' Holds the data of one element: four free-text fields, a code, a position, a typology, a pipe
' material, a pipe diameter and a pipe length. Each property setter acts only on a real change,
' marks the element modified and raises a change notification. When the parent is a Radiatore,
' changes to position and to the pipe fields also re-raise notifications on that parent. The
' read-only properties marked XmlIgnore are derived from the stored fields, so XML serialization
' writes only the stored values. A small attribute class that carries a description string follows
' the main class.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml.Serialization
Imports Valvano.ComboLib

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ValvDeten
    Inherits Valvano.ElementoGenerico

    ''' <summary>
    ''' These fields start as "" rather than Nothing, so the getters return an empty string until a
    ''' value is first set.
    ''' </summary>
    Private mstrMarca As String = ""
    Private mstrModello As String = ""
    Private mstrTipo As String = ""
    Private mstrDiametro As String = ""

    ''' <summary>
    ''' With these defaults EmissioneTubo returns 0, because the None diameter matches no case in
    ''' its tables.
    ''' </summary>
    Private mbytPosizione As ePosizioneSxDx = ePosizioneSxDx.Sinistra
    Private mbytTipologia As eTipologiaValvDeten = eTipologiaValvDeten.Dritta
    Private mbytMaterialeTubo As eMaterialeTubo = eMaterialeTubo.Ferro
    Private mbytDiametroTubo As eDiamTubo = eDiamTubo.None
    Private mintLunghezzaTubo As Integer = 0
    Private mstrCodice As String = ""

    ''' <summary>
    ''' The public parameterless constructor passes Nothing as the base argument and leaves Parent
    ''' unset; XmlSerializer needs a constructor of this form to rebuild the object.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing)
    End Sub
    ''' <summary>
    ''' Parent is assigned only after the base constructor has run through New(), so the base always
    ''' receives Nothing here.
    ''' </summary>
    Public Sub New(vobjParent As Valvano.ElementoGenerico)
        Me.New()
        Me.Parent = vobjParent
    End Sub

#Region "Dati Generali"

    Public Property Marca() As String
        Get
            Return mstrMarca
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing over an
            ' empty Marca is ignored; assigning the current value neither marks the element
            ' modified nor notifies.
            If mstrMarca <> value Then
                mstrMarca = value
                SetModified()
                NotifyPropertyChanged("Marca")
            End If
        End Set
    End Property
    Public Property Modello() As String
        Get
            Return mstrModello
        End Get
        Set(ByVal value As String)
            If mstrModello <> value Then
                mstrModello = value
                SetModified()
                NotifyPropertyChanged("Modello")
            End If
        End Set
    End Property
    Public Property Tipo() As String
        Get
            Return mstrTipo
        End Get
        Set(ByVal value As String)
            If mstrTipo <> value Then
                mstrTipo = value
                SetModified()
                NotifyPropertyChanged("Tipo")
            End If
        End Set
    End Property
    Public Property Diametro() As String
        Get
            Return mstrDiametro
        End Get
        Set(ByVal value As String)
            If mstrDiametro <> value Then
                mstrDiametro = value
                SetModified()
                NotifyPropertyChanged("Diametro")
            End If
        End Set
    End Property


    Public Property Posizione() As ePosizioneSxDx
        Get
            Return mbytPosizione
        End Get
        Set(ByVal value As ePosizioneSxDx)
            ' The TypeOf test is False when Parent is Nothing or of any other type, so only a
            ' Radiatore parent receives the extra notification.
            If mbytPosizione <> value Then
                mbytPosizione = value
                SetModified()
                NotifyPropertyChanged("Posizione")
                If TypeOf Parent Is Radiatore Then
                    CType(Parent, Radiatore).NotifyPropertyChangedPublic("PosizioneContatoreIMG")
                End If
            End If
        End Set
    End Property
    Public Property Tipologia() As eTipologiaValvDeten
        Get
            Return mbytTipologia
        End Get
        Set(ByVal value As eTipologiaValvDeten)
            If mbytTipologia <> value Then
                mbytTipologia = value
                SetModified()
                NotifyPropertyChanged("Tipologia")
            End If
        End Set
    End Property
    Public Property MaterialeTubo() As eMaterialeTubo
        Get
            Return mbytMaterialeTubo
        End Get
        Set(ByVal value As eMaterialeTubo)
            ' Changing the material does not reset DiametroTubo, so an inch diameter can remain
            ' selected under a millimetre material. In that case EmissioneTubo falls through to 0.
            If mbytMaterialeTubo <> value Then
                mbytMaterialeTubo = value
                SetModified()
                NotifyPropertyChanged("MaterialeTubo")
                ' The parent is told to refresh PotenzaTotale because the pipe fields set here
                ' feed EmissioneTubo; the diameter and length setters below do the same.
                If TypeOf Parent Is Radiatore Then
                    CType(Parent, Radiatore).NotifyPropertyChangedPublic("PotenzaTotale")
                End If
            End If
        End Set
    End Property
    Public Property DiametroTubo() As eDiamTubo
        Get
            Return mbytDiametroTubo
        End Get
        Set(ByVal value As eDiamTubo)
            If mbytDiametroTubo <> value Then
                mbytDiametroTubo = value
                SetModified()
                NotifyPropertyChanged("DiametroTubo")
                If TypeOf Parent Is Radiatore Then
                    CType(Parent, Radiatore).NotifyPropertyChangedPublic("PotenzaTotale")
                End If
            End If
        End Set
    End Property
    Public Property LunghezzaTubo() As Integer
        Get
            Return mintLunghezzaTubo
        End Get
        Set(ByVal value As Integer)
            ' Any integer is accepted, including zero or negative values; a zero length makes
            ' EmissioneTubo return 0 whatever the material and diameter.
            If mintLunghezzaTubo <> value Then
                mintLunghezzaTubo = value
                SetModified()
                NotifyPropertyChanged("LunghezzaTubo")
                If TypeOf Parent Is Radiatore Then
                    CType(Parent, Radiatore).NotifyPropertyChangedPublic("PotenzaTotale")
                End If
            End If
        End Set
    End Property


    Public Property Codice() As String
        Get
            Return mstrCodice
        End Get
        Set(ByVal value As String)
            If mstrCodice <> value Then
                mstrCodice = value
                SetModified()
                NotifyPropertyChanged("Codice")
            End If
        End Set
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property DiamTubi() As List(Of ComboTemplateListBase(Of eDiamTubo))
        Get
            ' Iron selects the inch list; every other material selects the millimetre list,
            ' matching the two branches of EmissioneTubo.
            Return If(MaterialeTubo = eMaterialeTubo.Ferro, DataModel.ComboDiamInch, DataModel.ComboDiamMill)
        End Get
    End Property
    <XmlIgnore()> _
    Public ReadOnly Property DiamTubiUM() As String
        Get
            ' The doubled quote is the VB escape for a single " character, which is used as the
            ' inch unit.
            Return If(MaterialeTubo = eMaterialeTubo.Ferro, """", "mm")
        End Get
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property TipolDoppiaSqEnabled() As Boolean
        Get
            ' Only A_squadra enables this; Dritta and Doppia_squadra both give False.
            Return Tipologia = eTipologiaValvDeten.A_squadra
        End Get
    End Property

    ''' <summary>
    ''' Emissione percentuale di 1 m di tubo in base al materiale, diametro e lunghezza (al de/idratatore)
    ''' </summary>
    <XmlIgnore()> _
    Public ReadOnly Property EmissioneTubo() As Integer
        Get
            ' Starting at 0 means any diameter not listed for the chosen material yields 0,
            ' whatever the length.
            Dim intPERC_OUT As Integer = 0
            Select Case MaterialeTubo
                Case eMaterialeTubo.Ferro
                    Select Case DiametroTubo       '   dblKLM       PERC      OUT 
                        Case eDiamTubo.INCH_3_8    '   0.2431976    4.54%      28.33
                            intPERC_OUT = 28
                        Case eDiamTubo.INCH_1_2    '   0.1184371    3.45%      34.49
                            intPERC_OUT = 34
                        Case eDiamTubo.INCH_3_4    '   0.0376187    2.49%      43.52
                            intPERC_OUT = 44
                        Case eDiamTubo.INCH_1_1      '   0.0093519    1.52%      55.18
                            intPERC_OUT = 55
                    End Select
                ' Every material other than Ferro shares the millimetre table. For example,
                ' MILL_14 gives 23, and a length of 2000 then returns 23*2000/1000 = 46.
                Case Else
                    Select Case DiametroTubo
                        Case eDiamTubo.MILL_10
                            intPERC_OUT = 16
                        Case eDiamTubo.MILL_12
                            intPERC_OUT = 20
                        Case eDiamTubo.MILL_14
                            intPERC_OUT = 23
                        Case eDiamTubo.MILL_16
                            intPERC_OUT = 27
                        Case eDiamTubo.MILL_18
                            intPERC_OUT = 29
                    End Select

            End Select

            ' Dividing by 1000 reads the length as millimetres against a per-metre figure; for
            ' example, 1/2" iron at 34 over 1250 gives 42.5, which Math.Round takes to 42
            ' (midpoint to even). The product is Integer by Integer, so an extremely long length
            ' overflows before the division.
            Return CInt(Math.Round(intPERC_OUT * LunghezzaTubo / 1000))
        End Get
    End Property


    <XmlIgnore()> _
    Public ReadOnly Property TipolDescr() As String
        Get
            Dim strReturn As String
            ' Values outside the three listed give an empty string. Only Doppia_squadra reads
            ' Posizione, and any value other than Destra is shown as sx.
            Select Case Tipologia
                Case eTipologiaValvDeten.Dritta
                    strReturn = "Dritta"
                Case eTipologiaValvDeten.A_squadra
                    strReturn = "A squadra"
                Case eTipologiaValvDeten.Doppia_squadra
                    strReturn = "Doppia sq. " & If(Posizione = ePosizioneSxDx.Destra, "dx", "sx")
                Case Else
                    strReturn = ""
            End Select
            Return strReturn
        End Get
    End Property
    <XmlIgnore()> _
    Public ReadOnly Property TipolDescrShort() As String
        Get
            Dim strReturn As String
            ' Uses the same case structure and fallback as TipolDescr, so the two descriptions
            ' stay aligned for each typology and position.
            Select Case Tipologia
                Case eTipologiaValvDeten.Dritta
                    strReturn = "Dir"
                Case eTipologiaValvDeten.A_squadra
                    strReturn = "Sq"
                Case eTipologiaValvDeten.Doppia_squadra
                    strReturn = "2sq-" & If(Posizione = ePosizioneSxDx.Destra, "Dx", "Sx")
                Case Else
                    strReturn = ""
            End Select
            Return strReturn
        End Get
    End Property
#End Region


End Class

''' <summary>
''' An attribute class whose only data is one description string, set through its single
''' constructor.
''' </summary>
Public Class DescrENumAttribute
    Inherits Attribute

    ''' <summary>
    ''' The "" initializer is overwritten by the constructor, so passing Nothing leaves Description
    ''' as Nothing.
    ''' </summary>
    Public Property Description As String = ""

    Public Sub New(ByVal vstrDescr As String)
        Me.Description = vstrDescr
    End Sub
End Class

' Counts radiators, valves, lockshields, ripartitori and thermostatic heads, either for the single
' Edificio selected or for every building of the parent DataModel. RadiatoriList picks the source
' radiators, and ValvoleTestine, Detentori and Ripartitori filter it. The count properties filter
' those lists again by type, position or mounting. ValvNull, DetnNull and RiptNull decide whether
' radiators with their own matching Null flag are included. Only Edificio and the three flags are
' serialized; every other value is recomputed on each read, so reading many counts rescans the
' radiators each time.
Imports System.Xml.Serialization

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class Statistica
    Inherits Valvano.ElementoGenerico

    ''' <summary>
    ''' This instance is a marker for "all buildings". TuttiEdif tests it by reference, so another
    ''' Edificio with the same Descrizione does not select all buildings.
    ''' </summary>
    Private mobjAllEdif As New Edificio

    Public Sub New()
        ' The object starts with no Parent, so Prj is Nothing until a parent is assigned.
        MyBase.New(Nothing)
        ' With all three flags True, every eligible radiator is counted regardless of its own
        ' ValvNull, DetnNull or RiptNull.
        Me.ValvNull = True
        Me.DetnNull = True
        Me.RiptNull = True
        Me.mobjAllEdif.Descrizione = "(tutti gli edifici)"
        ' The default selection is the all-buildings marker.
        Me.Edificio = Me.AllEdif
    End Sub
    Public Sub New(ByVal vobjParent As Valvano.ElementoGenerico)
        ' This constructor chains to the parameterless one so the flags and the default selection
        ' are set before Parent.
        Me.New()
        Me.Parent = vobjParent
    End Sub

    Public Property Edificio As Edificio
    Public Property ValvNull As Boolean
    Public Property DetnNull As Boolean
    Public Property RiptNull As Boolean

    <XmlIgnore()> Public ReadOnly Property AllEdif As Edificio
        Get
            Return Me.mobjAllEdif
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property TuttiEdif As Boolean
        Get
            ' Without a Parent this returns False, so the aggregate properties fall through to
            ' their single-Edificio branch.
            If Me.Parent Is Nothing Then
                Return False
            ElseIf ReferenceEquals(Me.Edificio, Me.AllEdif) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property Prj() As DataModel
        Get
            If Me.Parent Is Nothing Then
                Return Nothing
            Else
                ' CType throws InvalidCastException if Parent is not a DataModel.
                Return CType(Me.Parent, DataModel)
            End If
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Edifici() As Integer
        Get
            If Me.Parent Is Nothing Then
                ' Returning Nothing from an Integer property yields 0.
                Return Nothing
            Else
                Return Me.Prj.Edifici.Count
            End If
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Appartamenti As Integer
        Get
            If Me.TuttiEdif Then
                If Not Me.Parent Is Nothing Then
                    Return Me.Prj.Appartamenti().Count
                Else
                    Return Nothing
                End If
            Else
                ' This is the single-building branch, which counts only the selected Edificio's
                ' apartments.
                Return Me.Edificio.Appartamenti.Count
            End If
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Radiatori As Integer
        Get
            If Me.TuttiEdif Then
                If Not Me.Parent Is Nothing Then
                    ' Entries with MontanteVista set are excluded here and counted by Montanti, so
                    ' Radiatori plus Montanti equals the list's length. For example, 10 entries
                    ' with 3 flagged give 7 and 3.
                    Return Me.Prj.Radiatori().Where(Function(o) o.MontanteVista = False).Count
                Else
                    Return Nothing
                End If
            Else
                Return Me.Edificio.Radiatori().Where(Function(o) o.MontanteVista = False).Count
            End If
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property Montanti As Integer
        Get
            If Me.TuttiEdif Then
                If Not Me.Parent Is Nothing Then
                    Return Me.Prj.Radiatori().Where(Function(o) o.MontanteVista = True).Count
                Else
                    Return Nothing
                End If
            Else
                Return Me.Edificio.Radiatori().Where(Function(o) o.MontanteVista = True).Count
            End If
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property RadiatoriList As List(Of Radiatore)
        Get
            ' This list is the common source for ValvoleTestine, Detentori and Ripartitori, so it
            ' determines the scope of every count below.
            If Me.TuttiEdif Then
                If Not Me.Parent Is Nothing Then
                    Return Me.Prj.Radiatori()
                Else
                    Return New List(Of Radiatore)
                End If
            Else
                Return Me.Edificio.Radiatori()
            End If
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property ValvoleTestine As List(Of Radiatore)
        Get
            ' When ValvNull is True, all non-MontanteVista radiators count. When it is False,
            ' radiators whose own ValvNull is True are dropped. For example, 7 radiators with 2
            ' flagged give 7 or 5.
            If Me.ValvNull Then
                Return Me.RadiatoriList.Where(Function(o) o.MontanteVista = False).ToList
            Else
                Return Me.RadiatoriList.Where(Function(o) o.MontanteVista = False And o.ValvNull = False).ToList
            End If
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Detentori As List(Of Radiatore)
        Get
            ' This is the same rule as ValvoleTestine, but it is keyed on the DetnNull flags.
            If Me.DetnNull Then
                Return Me.RadiatoriList.Where(Function(o) o.MontanteVista = False).ToList
            Else
                Return Me.RadiatoriList.Where(Function(o) o.MontanteVista = False And o.DetnNull = False).ToList
            End If
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Ripartitori As List(Of Radiatore)
        Get
            If Me.RiptNull Then
                ' Unlike the other two lists, this one also keeps MontanteVista entries that have
                ' MontanteConRipartitore set. For example, 7 radiators plus 3 montanti, 1 of them
                ' with a ripartitore, give 8.
                Return Me.RadiatoriList.Where(Function(o) o.MontanteVista = False OrElse o.MontanteConRipartitore = True).ToList
            Else
                Return Me.RadiatoriList.Where(Function(o) (o.MontanteVista = False OrElse o.MontanteConRipartitore = True) And o.RiptNull = False).ToList
            End If
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property ValvTotl As Integer
        Get
            Return Me.ValvoleTestine.Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property ValvDirt As Integer
        Get
            ' The four valve counts add up to ValvTotl only when every entry's Valvola has one of
            ' these Tipologia and Posizione values.
            Return Me.ValvoleTestine.Where(Function(o) o.Valvola.Tipologia = eTipologiaValvDeten.Dritta).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property ValvSqua As Integer
        Get
            Return Me.ValvoleTestine.Where(Function(o) o.Valvola.Tipologia = eTipologiaValvDeten.A_squadra).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Valv2SqS As Integer
        Get
            ' Doppia_squadra valves are split by Posizione, so the Sinistra and Destra counts are
            ' kept apart.
            Return Me.ValvoleTestine.Where(Function(o) o.Valvola.Tipologia = eTipologiaValvDeten.Doppia_squadra And o.Valvola.Posizione = ePosizioneSxDx.Sinistra).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Valv2SqD As Integer
        Get
            Return Me.ValvoleTestine.Where(Function(o) o.Valvola.Tipologia = eTipologiaValvDeten.Doppia_squadra And o.Valvola.Posizione = ePosizioneSxDx.Destra).Count
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property DetnTotl As Integer
        Get
            Return Me.Detentori.Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property DetnDirt As Integer
        Get
            Return Me.Detentori.Where(Function(o) o.Detentore.Tipologia = eTipologiaValvDeten.Dritta).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property DetnSqua As Integer
        Get
            Return Me.Detentori.Where(Function(o) o.Detentore.Tipologia = eTipologiaValvDeten.A_squadra).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Detn2SqS As Integer
        Get
            ' The Detentore counts mirror the valve counts but read the Detentore of each radiator
            ' in Detentori.
            Return Me.Detentori.Where(Function(o) o.Detentore.Tipologia = eTipologiaValvDeten.Doppia_squadra AndAlso o.Detentore.Posizione = ePosizioneSxDx.Sinistra).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property Detn2SqD As Integer
        Get
            Return Me.Detentori.Where(Function(o) o.Detentore.Tipologia = eTipologiaValvDeten.Doppia_squadra AndAlso o.Detentore.Posizione = ePosizioneSxDx.Destra).Count
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property RiptTotl As Integer
        Get
            Return Me.Ripartitori.Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property RiptDirt As Integer
        Get
            ' RiptDirt and RiptPart split Ripartitori on InstallazioneContatoreSuParete being
            ' False or True, so for a Boolean flag they sum to RiptTotl.
            Return Me.Ripartitori.Where(Function(o) o.InstallazioneContatoreSuParete = False).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property RiptPart As Integer
        Get
            Return Me.Ripartitori.Where(Function(o) o.InstallazioneContatoreSuParete = True).Count
        End Get
    End Property

    <XmlIgnore()> Public ReadOnly Property TestTotl As Integer
        Get
            ' This reads the same list as ValvTotl, so the two totals are always equal. The
            ' thermostatic head figures are counted per radiator that carries a valve.
            Return Me.ValvoleTestine.Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property TestVlnt As Integer
        Get
            ' Each head count keeps only entries with one MontaggioTestinaTermostatica value.
            ' Their sum matches TestTotl only if every entry has one of the five values tested.
            Return Me.ValvoleTestine.Where(Function(o) o.MontaggioTestinaTermostatica = eMontaggioTestina.Con_volantino_manuale).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property TestDirt As Integer
        Get
            Return Me.ValvoleTestine.Where(Function(o) o.MontaggioTestinaTermostatica = eMontaggioTestina.Diretto_su_radiatore).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property TestDirR As Integer
        Get
            Return Me.ValvoleTestine.Where(Function(o) o.MontaggioTestinaTermostatica = eMontaggioTestina.Diretto_su_radiatore_RINFORZATO).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property TestSens As Integer
        Get
            Return Me.ValvoleTestine.Where(Function(o) o.MontaggioTestinaTermostatica = eMontaggioTestina.Con_sensore_a_distanza).Count
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property TestComd As Integer
        Get
            Return Me.ValvoleTestine.Where(Function(o) o.MontaggioTestinaTermostatica = eMontaggioTestina.Con_comando_a_distanza).Count
        End Get
    End Property

End Class

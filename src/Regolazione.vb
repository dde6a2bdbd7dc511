' Holds the input data for presetting the radiator valves of a heating circuit, and runs the
' iterative calculation that picks each radiator's setting. CalcoloQrad estimates the total flow
' cGpr, derives each radiator's available pressure from the pipe loss cDPtub, chooses a curve
' position and Kv, and sums the resulting flows. It repeats this until the estimate settles. The
' c-prefixed read-only properties are recomputed on every read from the inputs and cGpr, so they
' follow each update CalcoloQrad makes. Radiators come only from the parent, and DistRadiatori
' counts them per valve and chosen setting.
Imports System.Linq
Imports System.Drawing
Imports Valvano
Imports System.Xml.Serialization
Imports System.ComponentModel

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class Regolazione
    Inherits ElementoGenerico

    ''' <summary>
    ''' Input defaults; with DTpr 20 and DTpraa 60, LimitiPotenza yields the range 70-90.
    ''' </summary>
    Private mdblDPminrad As Double = 1
    Private mdblDPtor As Double = 3
    Private mdblDPvlvmax As Double = 3
    Private mintDTpr As Int32 = 20
    Private mintDTpraa As Int32 = 60
    Private mintDTpror As Int32 = 10
    Private mdblKvcont As Double = 0
    Private mdblKvgen As Double = 0
    Private mstrMarcaC As String = ""
    Private mstrMarcaG As String = ""
    Private mstrMarcaP As String = ""
    Private mstrModelloC As String = ""
    Private mstrModelloG As String = ""
    Private mstrModelloP As String = ""
    Private mstrTipoC As String = ""
    Private mstrTipoG As String = ""
    Private mstrTipoP As String = ""
    Private mblnAgg As Boolean = False
    Private mblnContat As Boolean = False
    Private mblnGener As Boolean = False
    Private mbytTipoImp As Byte = 0
    Private mdblGpmpmax As Double = 0
    Private mdblKvtor As Double = 0
    Private mblnEditKvtor As Boolean = False


    'Gestione Kv valvole aggiuntive
    Public Property KvAggItems As New List(Of RadCurva)

    ''' <summary>
    ''' Backing field of cGpr, the flow estimate that CalcoloQrad refines; changing it never marks
    ''' the object modified.
    ''' </summary>
    Private mdblGpr As Double = 0

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' The parent supplies the radiator list used by Radiatori, cQrad and CalcoloQrad, so it must
    ''' be set before any calculation.
    ''' </summary>
    Public Sub New(vobjParent As ElementoGenerico)
        Me.New()
        Me.Parent = vobjParent
    End Sub

    Public Property DPminrad() As Double
        Get
            DPminrad = mdblDPminrad
        End Get
        Set(ByVal Value As Double)
            ' Each setter follows one pattern: only a changed value is stored, marked modified and
            ' announced, so assigning the same value raises nothing.
            If mdblDPminrad <> Value Then
                mdblDPminrad = Value
                SetModified()
                NotifyPropertyChanged("DPminrad")
            End If
        End Set
    End Property

    Public Property DPtor() As Double
        Get
            DPtor = mdblDPtor
        End Get
        Set(ByVal Value As Double)
            If mdblDPtor <> Value Then
                mdblDPtor = Value
                SetModified()
                NotifyPropertyChanged("DPtor")
                ' cDPtor is derived from DPtor, so bindings to it are told to refresh as well.
                NotifyPropertyChanged("cDPtor")
            End If
        End Set
    End Property

    Public Property DPvlvmax() As Double
        Get
            DPvlvmax = mdblDPvlvmax
        End Get
        Set(ByVal Value As Double)
            If mdblDPvlvmax <> Value Then
                mdblDPvlvmax = Value
                SetModified()
                NotifyPropertyChanged("DPvlvmax")
            End If
        End Set
    End Property

    Public Property DTpr() As Int32
        Get
            DTpr = mintDTpr
        End Get
        Set(ByVal Value As Int32)
            If mintDTpr <> Value Then
                mintDTpr = Value
                SetModified()
                NotifyPropertyChanged("DTpr")
            End If
        End Set
    End Property

    Public Property DTpraa() As Int32
        Get
            DTpraa = mintDTpraa
        End Get
        Set(ByVal Value As Int32)
            If mintDTpraa <> Value Then
                mintDTpraa = Value
                SetModified()
                NotifyPropertyChanged("DTpraa")
            End If
        End Set
    End Property

    Public Property DTpror() As Int32
        Get
            DTpror = mintDTpror
        End Get
        Set(ByVal Value As Int32)
            If mintDTpror <> Value Then
                mintDTpror = Value
                SetModified()
                NotifyPropertyChanged("DTpror")
            End If
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property Kvagg() As Double
        Get
            ' Combines the extra valves as if in series: 1/sqrt(sum of 1/Kv²). Two items with Kv 2
            ' give sqrt(0.5) ≈ 0.707, so Kvagg ≈ 1.414.
            Dim dblVal As Double = Math.Sqrt(Me.KvAggItems.Sum(Function(o) 1 / Math.Pow(o.Kv, 2)))
            ' An empty list sums to 0; returning 0 avoids a division by zero and makes cDPagg
            ' return 0.
            If dblVal = 0 Then
                Return 0
            Else
                Return 1 / dblVal
            End If
        End Get
    End Property

    Public Property Kvcont() As Double
        Get
            Kvcont = mdblKvcont
        End Get
        Set(ByVal Value As Double)
            If mdblKvcont <> Value Then
                mdblKvcont = Value
                SetModified()
                NotifyPropertyChanged("Kvcont")
            End If
        End Set
    End Property

    Public Property Kvgen() As Double
        Get
            Kvgen = mdblKvgen
        End Get
        Set(ByVal Value As Double)
            If mdblKvgen <> Value Then
                mdblKvgen = Value
                SetModified()
                NotifyPropertyChanged("Kvgen")
            End If
        End Set
    End Property

    Public Property MarcaC() As String
        Get
            MarcaC = mstrMarcaC
        End Get
        Set(ByVal Value As String)
            If Not mstrMarcaC = Value Then
                mstrMarcaC = Value
                SetModified()
                NotifyPropertyChanged("MarcaC")
            End If
        End Set
    End Property

    Public Property MarcaG() As String
        Get
            MarcaG = mstrMarcaG
        End Get
        Set(ByVal Value As String)
            If Not mstrMarcaG = Value Then
                mstrMarcaG = Value
                SetModified()
                NotifyPropertyChanged("MarcaG")
            End If
        End Set
    End Property

    Public Property MarcaP() As String
        Get
            MarcaP = mstrMarcaP
        End Get
        Set(ByVal Value As String)
            If Not mstrMarcaP = Value Then
                mstrMarcaP = Value
                SetModified()
                NotifyPropertyChanged("MarcaP")
            End If
        End Set
    End Property

    Public Property ModelloC() As String
        Get
            ModelloC = mstrModelloC
        End Get
        Set(ByVal Value As String)
            If Not mstrModelloC = Value Then
                mstrModelloC = Value
                SetModified()
                NotifyPropertyChanged("ModelloC")
            End If
        End Set
    End Property

    Public Property ModelloG() As String
        Get
            ModelloG = mstrModelloG
        End Get
        Set(ByVal Value As String)
            If Not mstrModelloG = Value Then
                mstrModelloG = Value
                SetModified()
                NotifyPropertyChanged("ModelloG")
            End If
        End Set
    End Property

    Public Property ModelloP() As String
        Get
            ModelloP = mstrModelloP
        End Get
        Set(ByVal Value As String)
            If Not mstrModelloP = Value Then
                mstrModelloP = Value
                SetModified()
                NotifyPropertyChanged("ModelloP")
            End If
        End Set
    End Property

    Public Property TipoC() As String
        Get
            TipoC = mstrTipoC
        End Get
        Set(ByVal Value As String)
            If Not mstrTipoC = Value Then
                mstrTipoC = Value
                SetModified()
                NotifyPropertyChanged("TipoC")
            End If
        End Set
    End Property

    Public Property TipoG() As String
        Get
            TipoG = mstrTipoG
        End Get
        Set(ByVal Value As String)
            If Not mstrTipoG = Value Then
                mstrTipoG = Value
                SetModified()
                NotifyPropertyChanged("TipoG")
            End If
        End Set
    End Property

    Public Property TipoP() As String
        Get
            TipoP = mstrTipoP
        End Get
        Set(ByVal Value As String)
            If Not mstrTipoP = Value Then
                mstrTipoP = Value
                SetModified()
                NotifyPropertyChanged("TipoP")
            End If
        End Set
    End Property

    Public Property Agg() As Boolean
        Get
            Agg = mblnAgg
        End Get
        Set(ByVal Value As Boolean)
            If mblnAgg <> Value Then
                mblnAgg = Value
                SetModified()
                NotifyPropertyChanged("Agg")
            End If
        End Set
    End Property

    Public Property Contat() As Boolean
        Get
            Contat = mblnContat
        End Get
        Set(ByVal Value As Boolean)
            If mblnContat <> Value Then
                mblnContat = Value
                SetModified()
                NotifyPropertyChanged("Contat")
            End If
        End Set
    End Property

    Public Property Gener() As Boolean
        Get
            Gener = mblnGener
        End Get
        Set(ByVal Value As Boolean)
            If mblnGener <> Value Then
                mblnGener = Value
                SetModified()
                NotifyPropertyChanged("Gener")
            End If
        End Set
    End Property

    Public Property TipoImp() As Byte
        Get
            TipoImp = mbytTipoImp
        End Get
        Set(ByVal Value As Byte)
            If mbytTipoImp <> Value Then
                mbytTipoImp = Value
                SetModified()
                NotifyPropertyChanged("TipoImp")
            End If
        End Set
    End Property
    Public Property Gpmpmax() As Double
        Get
            Gpmpmax = mdblGpmpmax
        End Get
        Set(ByVal Value As Double)
            If mdblGpmpmax <> Value Then
                mdblGpmpmax = Value
                SetModified()
                NotifyPropertyChanged("Gpmpmax")
            End If
        End Set
    End Property
    Public Property Kvtor() As Double
        Get
            ' Unless edited by hand, Kvtor is the Kv that passes the design flow at DPtor. With
            ' cQrad 10000 and the defaults, cGpror is 860 and cDPtor is 0.3, so Kvtor =
            ' 860/(1000·0.548) ≈ 1.57; at cGpr 0.86, cDPtub then comes to about 3, equal to DPtor.
            If EditKvtor = False AndAlso cDPtor > 0 Then
                Return cGpror / (1000 * Math.Sqrt(cDPtor))
            Else
                Return mdblKvtor
            End If
        End Get
        Set(ByVal Value As Double)
            ' The value is stored even while EditKvtor is False, but the getter returns it only
            ' when EditKvtor is True or cDPtor is not positive.
            If mdblKvtor <> Value Then
                mdblKvtor = Value
                SetModified()
                NotifyPropertyChanged("Kvtor")
            End If
        End Set
    End Property

    Public Property EditKvtor() As Boolean
        Get
            Return mblnEditKvtor
        End Get
        Set(ByVal Value As Boolean)
            If mblnEditKvtor <> Value Then
                mblnEditKvtor = Value
                SetModified()
                NotifyPropertyChanged("EditKvtor")
            End If
        End Set
    End Property

    Public Function Radiatori() As List(Of Radiatore)
        ' A parent that is not a DataModel is cast to Edificio; with no parent the result is
        ' Nothing.
        If Not Me.Parent Is Nothing Then
            If TypeOf Me.Parent Is DataModel Then
                Return CType(Me.Parent, DataModel).Radiatori
            Else
                Return CType(Me.Parent, Edificio).Radiatori
            End If
        End If
        Return Nothing
    End Function

    Public Function CalcoloQrad(ByRef robjBckWrk As BackgroundWorker) As String
        ' ReportProgress needs the worker's WorkerReportsProgress set to True. Progress runs
        ' through 0 and 10, then 20-70 during the passes, then 90.
        robjBckWrk.ReportProgress(0, "Start")
        robjBckWrk.ReportProgress(10, "Start")
        Dim strRetVal As String = ""

        ' Starting at -1 keeps the first comparison against cGpr 0 from counting as converged.
        Dim dblOld As Double = -1
        Dim prgK As Integer = 0
        Dim dblGpr As Double = 0
        cGpr = 0
        'Iterazione per calcolo Gpr
        While True
            robjBckWrk.ReportProgress(CInt(20 + prgK / 20), "Iterazione n. " & prgK)
            ' Brings the flow summed over the radiators in the previous pass to the cGpr scale; on
            ' the first pass this is 0.
            cGpr = dblGpr
            cGpr = cGpr / 1000
            ' Stops when the estimate moves less than 1e-6 between passes, or after 1000 passes.
            If (Math.Abs(dblOld - cGpr) < 0.000001) OrElse prgK > 999 Then Exit While
            prgK += 1

            ' Takes only 5% of the step toward the new sum. On the first pass, from -1 toward 0,
            ' this gives -0.95; cDPtub squares cGpr, so the sign does not change the pressures.
            cGpr = dblOld + (cGpr - dblOld) * 0.05
            dblOld = cGpr
            ' Each pass rebuilds the total from every radiator, using the damped cGpr that cDPtub
            ' reads.
            dblGpr = 0

            For Each obj In Radiatori()
                ' DPminrad plus the share of pipe loss left after the CorrDistPompa percentage,
                ' divided by 10. DPminrad 1, cDPtub 3 and CorrDistPompa 0 give 0.4; CorrDistPompa
                ' 100 leaves 0.1.
                Dim dblDPtaratz As Double = (Me.DPminrad + cDPtub * (100 - obj.CorrDistPompa) / 100) / 10
                ' Kv needed to pass Qrad·0.86/DTpr at that pressure; Qrad 1000 with the defaults
                ' gives 43/sqrt(0.4) ≈ 68. If either guard fails, KvRich keeps its previous value.
                If Me.DTpr > 0 And dblDPtaratz > 0 Then
                    obj.KvRich = (obj.Qrad * 0.86) / Me.DTpr / Math.Sqrt(dblDPtaratz)
                End If
                If Me.TipoImp = 0 Then
                    Dim intI As Integer = 0
                    ' Curve Kv values are on a scale 1000 times smaller than KvRich. The scan
                    ' takes the first entry in list order that reaches KvRich/1000; with no match,
                    ' intI ends at Curve.Count.
                    For Each pvsc In obj.Curve
                        If pvsc.Kv >= obj.KvRich / 1000 Then
                            Exit For
                        Else
                            intI += 1
                        End If
                    Next
                    ' MaggValvola shifts the chosen entry by that many steps, and a result below
                    ' the first entry is clamped to 0.
                    intI += obj.MaggValvola
                    If intI < 0 Then intI = 0

                    ' Past the last entry, the position becomes "* F.S." and KvScelto is
                    ' 1000/(10·sqrt(KValvola)), for example 50 with KValvola 4. When KValvola is
                    ' not positive, KvScelto keeps its earlier value.
                    If intI > obj.Curve.Count - 1 Then
                        obj.Posiz = "* F.S."
                        If obj.KValvola > 0 Then
                            obj.KvScelto = 1000 / (10 * Math.Sqrt(obj.KValvola))
                        End If
                    Else
                        If intI = 0 Then
                            obj.Posiz = "* " & obj.Curve(intI).Posizione
                        Else
                            obj.Posiz = obj.Curve(intI).Posizione
                        End If
                        obj.KvScelto = 1000 * obj.Curve(intI).Kv
                    End If
                Else
                    ' Once the needed Kv reaches the same limit 1000/(10·sqrt(KValvola)), the
                    ' position is "* T.A." and KvScelto is capped there.
                    If obj.KvRich >= 1000 / (10 * Math.Sqrt(obj.KValvola)) Then
                        obj.Posiz = "* T.A."
                        obj.KvScelto = 1000 / (10 * Math.Sqrt(obj.KValvola))
                    Else
                        ' Curve.Count+2 rows of (Kv, position): row 0 is (0, 1), row 1 is (0, 0),
                        ' and each curve entry follows with its position parsed by Val_.
                        Dim aKv(obj.Curve.Count + 1, 1) As Double
                        aKv(0, 1) = 1
                        aKv(1, 0) = 0
                        aKv(1, 1) = 0
                        Dim intI As Integer = 2
                        For Each pvsc In obj.Curve
                            aKv(intI, 0) = pvsc.Kv
                            aKv(intI, 1) = Val_(pvsc.Posizione)
                            intI += 1
                        Next
                        ' The InterpolaXY result for KvRich/1000 is rounded to one decimal, and
                        ' KvScelto matches KvRich exactly.
                        obj.Posiz = Math.Round(InterpolaXY(obj.KvRich / 1000, 1, aKv), 1)
                        obj.KvScelto = obj.KvRich
                    End If
                End If
                ' Flow through the radiator is KvScelto·sqrt(dblDPtaratz); divided by 1000, the
                ' sum becomes the next pass's estimate.
                dblGpr += obj.KvScelto * Math.Sqrt(dblDPtaratz)
                obj.Portata = obj.KvScelto * Math.Sqrt(dblDPtaratz)
            Next
        End While
        robjBckWrk.ReportProgress(90, "Termine preregolazione. Attendere ...")
        If strRetVal.Length > 0 Then
            Return strRetVal
        ElseIf prgK > 999 Then
            Return "x" & Math.Abs(dblOld - cGpr).ToString("E")
        Else
            Return ""
        End If

    End Function

    '##############################################################################
    '-----Campi Calcolati--Campi Calcolati--Campi Calcolati--Campi Calcolati------
    '##############################################################################
    <XmlIgnore>
    Public Property cGpr() As Double
        Get
            cGpr = mdblGpr
        End Get
        Set(ByVal Value As Double)
            ' Only announced, never marked modified, since this value is computed and not
            ' serialized.
            If mdblGpr <> Value Then
                mdblGpr = Value
                NotifyPropertyChanged("cGpr")
            End If
        End Set
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPtor As Double
        Get
            ' Uses the same factor of 10 as dblDPtaratz; the default 3 gives 0.3.
            Return DPtor / 10
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cGpror As Double
        Get
            ' Qrad total 10000 with DTpror 10 gives 860. A non-positive DTpror yields 0, which
            ' also makes the computed Kvtor 0 and cDPtub 0.
            If Me.DTpror > 0 Then
                Return cQrad * 0.86 / Me.DTpror
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cGprt As Double
        Get
            ' Same as cGpror but with DTpr; the default 20 turns the 10000 example into 430.
            If Me.DTpr > 0 Then
                Return cQrad * 0.86 / Me.DTpr
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPgct As Double
        Get
            ' Each component loss is 0 when its flag is off or its Kv is not positive.
            Return cDPgen + cDPcont + cDPagg + cDPtub
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cQrad As Double
        Get
            ' Needs Parent set, because the list comes from Radiatori.
            Return Me.Radiatori.Sum(Function(o) o.Qrad)
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPtub As Double
        Get
            If Me.Kvtor > 0 Then
                ' 10·cGpr²/Kv², the same form used for the generator, meter and extra valves.
                Return 10 * Math.Pow(cGpr, 2) / Math.Pow(Me.Kvtor, 2)
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPgen As Double
        Get
            If Me.Gener And Me.Kvgen > 0 Then
                Return 10 * Math.Pow(cGpr, 2) / Math.Pow(Me.Kvgen, 2)
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPcont As Double
        Get
            If Me.Contat And Me.Kvcont > 0 Then
                Return 10 * Math.Pow(cGpr, 2) / Math.Pow(Me.Kvcont, 2)
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPagg As Double
        Get
            ' Kvagg is 0 for an empty KvAggItems, so enabling Agg without items adds no loss.
            If (Me.Agg And Me.Kvagg > 0) Then
                Return 10 * Math.Pow(cGpr, 2) / Math.Pow(Me.Kvagg, 2)
            Else
                Return 0
            End If
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPpr As Double
        Get
            ' Pressure the circuit needs: the component losses plus the minimum at the radiator.
            Return cDPgct + Me.DPminrad
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property cDPpmpG0 As Double
        Get
            ' cDPpr 5, Gpmpmax 2 and cGpr 0.5 give 5·2/2.5 = 4; the guard avoids a division by
            ' zero.
            If Gpmpmax + cGpr > 0 Then
                Return cDPpr * Gpmpmax / (Gpmpmax + cGpr)
            Else
                Return 0
            End If
        End Get
    End Property
    '#################################################################################
    '-----FINE Campi Calcolati----FINE Campi Calcolati---FINE Campi Calcolati---------
    '#################################################################################

    <XmlIgnore>
    Public ReadOnly Property cDTeff As Double
        Get
            ' cQrad 10000 and cGpr 0.86 give 8600/860 = 10. Nothing converts to 0 for a Double.
            If Not Me.cGpr = 0 Then
                Return (Me.cQrad * 0.86) / (Me.cGpr * 1000)
            Else
                Return Nothing
            End If
        End Get
    End Property

    <XmlIgnore>
    Public ReadOnly Property SemaforoDPpr() As Image
        Get
            Return Nothing
        End Get
    End Property
    <XmlIgnore>
    Public ReadOnly Property SemaforoDPpmpG0() As Image
        Get
            Return Nothing
        End Get
    End Property

    <XmlIgnore>
    Public ReadOnly Property LimitiPotenza() As String
        Get
            ' A range centred on DTpraa+20 and DTpr wide; the defaults give "70-90".
            Return String.Format("Potenza dei radiatori installati {0}-{1}", CInt(Math.Round(DTpraa + 20 - DTpr / 2, 0)), CInt(Math.Round(DTpraa + 20 + DTpr / 2, 0)))
        End Get
    End Property

    Public Function DistRadiatori() As List(Of ItemGroup)
        ' Leaves out radiators with MontanteVista True and groups the rest by Valvola.Marca,
        ' Modello, Diametro and Posiz, counting each group. Posiz is set by CalcoloQrad, so that
        ' must run first for current settings.
        Return (From objI In Radiatori() Where objI.MontanteVista = False
                Group By objI.Valvola.Marca, objI.Valvola.Modello, objI.Valvola.Diametro, objI.Posiz Into Group
                Select New ItemGroup With {.Marca = Marca, .Modello = Modello, .Dimens = Diametro, .Codice = Posiz, .Numero = Group.Count}).OrderBy(Function(objR) objR.Marca).ThenBy(Function(objR) objR.Modello).ThenBy(Function(objR) objR.Dimens).ThenBy(Function(objR) objR.Codice).ToList
    End Function

End Class
''' <summary>
''' One row of DistRadiatori, with Codice holding Posiz and Dimens holding Diametro. That query
''' leaves Tipo as Nothing and MaterialeTubo as Ferro.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class ItemGroup
    Public Property Numero As Integer
    Public Property Codice As String
    Public Property Marca As String
    Public Property Modello As String
    Public Property Tipo As String
    Public Property Dimens As String
    Public Property MaterialeTubo As eMaterialeTubo = eMaterialeTubo.Ferro
End Class

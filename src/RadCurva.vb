''' <summary>
''' Pairs a position label with a Kv value; Regolazione keeps a list of these and combines their Kv
''' values into one equivalent Kv. Each setter stores only a changed value, then marks the element
''' modified and raises a change notification.
''' </summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class RadCurva
    Inherits Valvano.ElementoGenerico
    Private mstrPosizione As String = ""
    Private mdblKv As Double = 0

    Public Sub New()
        MyBase.New(Nothing)
    End Sub
    ''' <summary>
    ''' Calls the parameterless constructor first, so the base has no parent. The values then go
    ''' through the setters, which also mark the object modified.
    ''' </summary>
    Public Sub New(ByVal vstrPos As String, ByVal vdblKv As Double)
        Me.New()
        Me.Posizione = vstrPos
        Me.Kv = vdblKv
    End Sub
    Public Property Posizione() As String
        Get
            Posizione = mstrPosizione
        End Get
        Set(ByVal Value As String)
            If Not mstrPosizione = Value Then
                mstrPosizione = Value
                SetModified()
                NotifyPropertyChanged("Posizione")
            End If
        End Set
    End Property

    Public Property Kv() As Double
        Get
            Kv = mdblKv
        End Get
        Set(ByVal Value As Double)
            If mdblKv <> Value Then
                mdblKv = Value
                SetModified()
                NotifyPropertyChanged("Kv")
            End If
        End Set
    End Property

End Class

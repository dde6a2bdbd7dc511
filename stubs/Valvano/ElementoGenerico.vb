' Stand-in for the maker's Valvano library (not available): the base classes of the job model.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml.Serialization

Namespace Global.Valvano

    ''' <summary>
    ''' Base of every element of the job model: knows its owner (Parent), raises PropertyChanged
    ''' and marks itself and its owners modified.
    ''' </summary>
    Public Class ElementoGenerico
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private mblnModified As Boolean = False

        Public Sub New(ByVal vobjParent As ElementoGenerico)
            Parent = vobjParent
        End Sub

        ''' <summary>
        ''' The owner; not serialised, so the saved model holds no loop.
        ''' </summary>
        <XmlIgnore()> Public Property Parent As ElementoGenerico

        Public Sub SetModified()
            mblnModified = True
            If Parent IsNot Nothing Then Parent.SetModified()
        End Sub

        Protected Sub NotifyPropertyChanged(ByVal vstrName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(vstrName))
        End Sub

        Public Sub NotifyPropertyChangedPublic(ByVal vstrName As String)
            NotifyPropertyChanged(vstrName)
        End Sub

        ''' <summary>
        ''' A shallow copy with no listeners; derived classes replace their children with clones.
        ''' </summary>
        Public Overridable Function Clone() As Object
            Dim objCopy = CType(MemberwiseClone(), ElementoGenerico)
            objCopy.PropertyChangedEvent = Nothing
            Return objCopy
        End Function

        ''' <summary>
        ''' Makes this element the Parent of each child it owns (the serialised read-write
        ''' properties holding an element or a list of elements), all the way down.
        ''' </summary>
        Public Sub SetParents()
            For Each objProp As PropertyInfo In Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If Not objProp.CanRead OrElse Not objProp.CanWrite OrElse objProp.GetIndexParameters().Length > 0 OrElse
                   objProp.Name = "Parent" OrElse objProp.IsDefined(GetType(XmlIgnoreAttribute), True) Then Continue For
                Dim objValue = objProp.GetValue(Me, Nothing)
                If TypeOf objValue Is ElementoGenerico Then
                    LinkChild(CType(objValue, ElementoGenerico))
                ElseIf TypeOf objValue Is IList Then
                    For Each objItem In CType(objValue, IList)
                        If TypeOf objItem Is ElementoGenerico Then LinkChild(CType(objItem, ElementoGenerico))
                    Next
                End If
            Next
        End Sub

        Private Sub LinkChild(ByVal vobjChild As ElementoGenerico)
            vobjChild.Parent = Me
            vobjChild.SetParents()
        End Sub

        ''' <summary>
        ''' The nearest owner of the given type, else Nothing.
        ''' </summary>
        Public Function GrandFather(ByVal vobjType As Type) As ElementoGenerico
            Dim objItem = Parent
            While objItem IsNot Nothing AndAlso Not vobjType.IsInstanceOfType(objItem)
                objItem = objItem.Parent
            End While
            Return objItem
        End Function

    End Class

    ''' <summary>
    ''' Base of a whole job model.
    ''' </summary>
    Public Class BaseDataModel
        Inherits ElementoGenerico

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Sub New(ByVal vobjParent As ElementoGenerico)
            MyBase.New(vobjParent)
        End Sub

    End Class

End Namespace

Namespace Global.Valvano.ComboLib

    Public Module modComboLib

        ''' <summary>
        ''' One entry of a combo list: a value, a short code and the text shown.
        ''' </summary>
        Public Class ComboTemplateListBase(Of T)
            Public Sub New(ByVal vobjValue As T, ByVal vstrSigla As String, ByVal vstrDescrizione As String)
                Value = vobjValue
                Sigla = vstrSigla
                Descrizione = vstrDescrizione
            End Sub
            Public ReadOnly Property Value As T
            Public ReadOnly Property Sigla As String
            Public ReadOnly Property Descrizione As String
        End Class

    End Module

End Namespace

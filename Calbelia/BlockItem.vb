' Holds an integer value and an item width, and raises PropertyChanged with the property's name
' after each assignment so that bound views refresh. The parameterless constructor starts Value at
' 9, and the other constructor starts it at the given state.
Imports System.ComponentModel

Public Class BlockItem
    Implements INotifyPropertyChanged

#Region "Declaration"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _Value As Integer
    Private _ItemWidth As Integer

#End Region

#Region "Property"
    ''' <summary>
    ''' Value
    ''' default value  = 9
    ''' </summary>
    Public Property Value() As Integer
        Get
            Return _Value
        End Get
        Set(ByVal value As Integer)
            _Value = value
            ' The event is raised on every set, even when the new value equals the old one.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Set
    End Property

    Public Property ItemWidth() As Integer
        Get
            Return _ItemWidth
        End Get
        Set(ByVal value As Integer)
            _ItemWidth = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ItemWidth"))
        End Set
    End Property

#End Region

    Public Sub New()
        MyBase.New()
        ' This goes through the setter, so the event fires, but no handler can be attached yet.
        Me.Value = 9
    End Sub

    Public Sub New(ByVal State As Integer)
        MyBase.New()
        Me.Value = State
    End Sub

End Class

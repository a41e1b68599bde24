Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Status light for the view. State and ToolTip are dependency properties that also raise
''' PropertyChanged for bindings that watch that interface.
''' </summary>
Public Class LedItem
    Inherits DependencyObject
    Implements INotifyPropertyChanged

#Region "State Property"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The ledstate will get or set the current state of the led. The legal value value between 0 to 3.
    ''' </summary>

    Public Shared ReadOnly StateProperty As DependencyProperty = DependencyProperty.Register("State", GetType(Integer), GetType(LedItem), New PropertyMetadata(0))
    ''' <summary>
    ''' PropertyChanged is raised only through this setter, and on every assignment even if the
    ''' value is unchanged. A SetValue call on StateProperty from elsewhere updates the value
    ''' without it. Values outside 0 to 3 are stored as given.
    ''' </summary>
    Public Property State() As Integer
        Get
            Return CType(GetValue(LedItem.StateProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(LedItem.StateProperty, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("State"))
        End Set
    End Property
#End Region


#Region "ToolTip Property"
    ''' <summary>
    ''' The text that will appear when the mouse will hover the led
    ''' </summary>
    Public Shared ReadOnly ToolTipProperty As DependencyProperty = DependencyProperty.Register("ToolTip", GetType(String), GetType(LedItem), New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' As with State, only assignments through this setter raise PropertyChanged.
    ''' </summary>
    Public Property ToolTip() As String
        Get
            Return CType(GetValue(LedItem.ToolTipProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LedItem.ToolTipProperty, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ToolTip"))
        End Set
    End Property

#End Region

    ''' <summary>
    ''' State starts at 0 and ToolTip keeps its registered default.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.State = 0
    End Sub


    Public Sub New(ByVal State As Integer, ByVal ToolTip As String)
        MyBase.New()
        Me.State = State
        Me.ToolTip = ToolTip
    End Sub

End Class

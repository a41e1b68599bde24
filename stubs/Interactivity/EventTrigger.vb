' A small stand-in for the Blend SDK interactivity (System.Windows.Interactivity / Microsoft.Expression.Interactions) written for this project.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Markup

''' <summary>
''' Runs its actions each time the element it is attached to raises the CLR event named by
''' EventName. The actions are the content of the trigger in XAML.
''' </summary>
<ContentProperty("Actions")>
Public Class EventTrigger
    Inherits DependencyObject

    Private _EventName As String
    Private AssociatedObject As DependencyObject

    Public ReadOnly Property Actions As New Collection(Of TriggerAction)

    ''' <summary>
    ''' The event is hooked once both the name and the element are known.
    ''' </summary>
    Public Property EventName() As String
        Get
            Return _EventName
        End Get
        Set(ByVal value As String)
            _EventName = value
            Hook()
        End Set
    End Property

    Friend Sub Attach(ByVal obj As DependencyObject)
        AssociatedObject = obj
        Hook()
    End Sub

    Private Sub Hook()
        If AssociatedObject Is Nothing OrElse String.IsNullOrEmpty(_EventName) Then Return
        Dim Info As EventInfo = AssociatedObject.GetType().GetEvent(_EventName)
        Dim Method As MethodInfo = GetType(EventTrigger).GetMethod("OnEvent", BindingFlags.NonPublic Or BindingFlags.Instance)
        Info.AddEventHandler(AssociatedObject, [Delegate].CreateDelegate(Info.EventHandlerType, Me, Method))
    End Sub

    Private Sub OnEvent(ByVal sender As Object, ByVal e As EventArgs)
        For Each Action As TriggerAction In Actions
            Action.Invoke(AssociatedObject, e)
        Next
    End Sub

End Class

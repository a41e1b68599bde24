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
    Private _AssociatedObject As DependencyObject
    Private HookedEvent As EventInfo
    Private Handler As [Delegate]

    Public ReadOnly Property Actions As New Collection(Of TriggerAction)

    ''' <summary>
    ''' The name of the event to listen to. Changing it while attached moves the handler to the
    ''' new event.
    ''' </summary>
    Public Property EventName() As String
        Get
            Return _EventName
        End Get
        Set(ByVal value As String)
            _EventName = value
            If _AssociatedObject IsNot Nothing Then
                Unhook()
                Hook()
            End If
        End Set
    End Property

    Public ReadOnly Property AssociatedObject() As DependencyObject
        Get
            Return _AssociatedObject
        End Get
    End Property

    Friend Sub Attach(ByVal obj As DependencyObject)
        If _AssociatedObject IsNot Nothing Then
            Throw New InvalidOperationException("The trigger is already attached to an element.")
        End If
        _AssociatedObject = obj
        Hook()
    End Sub

    Friend Sub Detach()
        Unhook()
        _AssociatedObject = Nothing
    End Sub

    Private Sub Hook()
        If String.IsNullOrEmpty(_EventName) Then Return
        Dim Info As EventInfo = _AssociatedObject.GetType().GetEvent(_EventName)
        If Info Is Nothing Then
            Throw New ArgumentException("Event '" & _EventName & "' was not found on type " & _AssociatedObject.GetType().FullName & ".")
        End If
        Dim Method As MethodInfo = GetType(EventTrigger).GetMethod("OnEvent", BindingFlags.NonPublic Or BindingFlags.Instance)
        Handler = [Delegate].CreateDelegate(Info.EventHandlerType, Me, Method)
        Info.AddEventHandler(_AssociatedObject, Handler)
        HookedEvent = Info
    End Sub

    Private Sub Unhook()
        If HookedEvent IsNot Nothing Then
            HookedEvent.RemoveEventHandler(_AssociatedObject, Handler)
            HookedEvent = Nothing
            Handler = Nothing
        End If
    End Sub

    Private Sub OnEvent(ByVal sender As Object, ByVal e As EventArgs)
        For Each Action As TriggerAction In Actions
            Action.Invoke(_AssociatedObject, e)
        Next
    End Sub

End Class

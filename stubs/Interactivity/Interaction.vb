' A small stand-in for the Blend SDK interactivity (System.Windows.Interactivity / Microsoft.Expression.Interactions) written for this project.
Imports System.Windows

''' <summary>
''' Holds the attached trigger collection of an element. XAML reads it through GetTriggers and
''' adds the triggers to the collection it returns. The dependency property is registered under
''' another name than "Triggers" so that the parser always goes through GetTriggers.
''' </summary>
Public NotInheritable Class Interaction

    Private Shared ReadOnly TriggersProperty As DependencyProperty = DependencyProperty.RegisterAttached("TriggerStore", GetType(TriggerCollection), GetType(Interaction), New PropertyMetadata(Nothing))

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the triggers of the element, creating the collection and attaching it to the
    ''' element on first use.
    ''' </summary>
    Public Shared Function GetTriggers(ByVal obj As DependencyObject) As TriggerCollection
        Dim Triggers As TriggerCollection = CType(obj.GetValue(TriggersProperty), TriggerCollection)
        If Triggers Is Nothing Then
            Triggers = New TriggerCollection(obj)
            obj.SetValue(TriggersProperty, Triggers)
        End If
        Return Triggers
    End Function

End Class

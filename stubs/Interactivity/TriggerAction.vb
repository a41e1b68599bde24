' A small stand-in for the Blend SDK interactivity (System.Windows.Interactivity / Microsoft.Expression.Interactions) written for this project.
Imports System.Windows

''' <summary>
''' Base of the actions a trigger runs. The trigger passes the element it is attached to and the
''' event arguments.
''' </summary>
Public MustInherit Class TriggerAction
    Inherits DependencyObject

    Protected Friend MustOverride Sub Invoke(ByVal target As DependencyObject, ByVal parameter As Object)

End Class

' A small stand-in for the Blend SDK interactivity (System.Windows.Interactivity / Microsoft.Expression.Interactions) written for this project.
Imports System.Collections.ObjectModel
Imports System.Windows

''' <summary>
''' The triggers of one element. A trigger is attached to the element when it is added.
''' </summary>
Public Class TriggerCollection
    Inherits Collection(Of EventTrigger)

    Private ReadOnly Owner As DependencyObject

    Friend Sub New(ByVal owner As DependencyObject)
        Me.Owner = owner
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As EventTrigger)
        MyBase.InsertItem(index, item)
        item.Attach(Owner)
    End Sub

End Class

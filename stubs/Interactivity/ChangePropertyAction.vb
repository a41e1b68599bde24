' A small stand-in for the Blend SDK interactivity (System.Windows.Interactivity / Microsoft.Expression.Interactions) written for this project.
Imports System.Reflection
Imports System.Windows

''' <summary>
''' Sets the property named by PropertyName of the element to Value: through its dependency
''' property when the element's type has a public Shared field "(PropertyName)Property" holding
''' one, else through the CLR property by reflection. Value is assigned as it is, not converted.
''' </summary>
Public Class ChangePropertyAction
    Inherits TriggerAction

    Public Shared ReadOnly PropertyNameProperty As DependencyProperty = DependencyProperty.Register("PropertyName", GetType(String), GetType(ChangePropertyAction), New PropertyMetadata(Nothing))
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(ChangePropertyAction), New PropertyMetadata(Nothing))

    Public Property PropertyName() As String
        Get
            Return CType(GetValue(PropertyNameProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(PropertyNameProperty, value)
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Protected Friend Overrides Sub Invoke(ByVal target As DependencyObject, ByVal parameter As Object)
        Dim Name As String = PropertyName
        If target Is Nothing OrElse String.IsNullOrEmpty(Name) Then Return
        Dim TargetType As Type = target.GetType()
        Dim Field As FieldInfo = TargetType.GetField(Name & "Property", BindingFlags.Public Or BindingFlags.Static Or BindingFlags.FlattenHierarchy)
        Dim Dp As DependencyProperty = Nothing
        If Field IsNot Nothing Then Dp = TryCast(Field.GetValue(Nothing), DependencyProperty)
        If Dp IsNot Nothing Then
            target.SetValue(Dp, Value)
            Return
        End If
        TargetType.GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance).SetValue(target, Value, Nothing)
    End Sub

End Class

Imports System.Windows
Public Class MessageBox

    ''' <summary>
    ''' Nothing casts to Nothing. Any other owner that is not a Window throws InvalidCastException.
    ''' </summary>
    Public Shared Function Show(ByVal MessageHeader As String, ByVal MessageText As String, ByVal button As MessageBoxButton, ByVal owner As Object) As MessageBoxResult

        Dim Message As New WindowMessageBox(MessageHeader, MessageText, button, CType(owner, Window))

        Return Message.ShowDialog

    End Function

    Public Shared Function Show(ByVal MessageHeader As String, ByVal MessageText As String, ByVal button As MessageBoxButton) As MessageBoxResult

        Dim Message As New WindowMessageBox(MessageHeader, MessageText, button)
        ' Parents the dialog to the application's first window.
        Message.Owner = Application.Current.Windows(0)

        Return Message.ShowDialog

    End Function

End Class

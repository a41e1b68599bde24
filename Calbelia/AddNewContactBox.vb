Imports System.Windows
''' <summary>
''' Opens the add-client window as a modal dialog owned by the first open window and returns its
''' result.
''' </summary>
Public Class AddNewContactBox

    Public Shared Function Show() As Object

        Dim AddNewContactWindow As New WindowAddClient
        AddNewContactWindow.Owner = Application.Current.Windows(0)

        Return AddNewContactWindow.ShowDialog

    End Function

End Class

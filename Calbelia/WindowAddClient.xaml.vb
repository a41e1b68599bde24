' Modal prompt for a new contact name. ShowDialog blocks until the window closes and then returns
' the text. OK or Enter stores the box's text, and Exit stores an empty string.
Imports System.Windows.Input

Partial Public Class WindowAddClient

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Function ShowDialog() As String
        MyBase.ShowDialog()
        TextBoxNewContact.Focus()
        Return UserResult
    End Function

    ''' <summary>
    ''' Stays Nothing if the window is closed any other way, since only these three handlers set it.
    ''' </summary>
    Private UserResult As String

    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonOk.Click
        UserResult = TextBoxNewContact.Text
        Me.Close()
    End Sub

    Private Sub ButtonExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonExit.Click
        UserResult = String.Empty
        Me.Close()
    End Sub

    Private Sub WindowAddClient_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        TextBoxNewContact.Focus()
    End Sub

    Private Sub TextBoxNewContact_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxNewContact.KeyUp
        If e.Key = Key.Enter Then
            UserResult = TextBoxNewContact.Text
            Me.Close()
        End If
    End Sub
End Class

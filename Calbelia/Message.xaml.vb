' A modal message dialog that shows text with either a single OK button or a Yes/No pair, and
' reports which button was pressed. Each button handler stores its result in UserResult and closes
' the window, and the shadowing ShowDialog reads that field once the modal loop ends.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class WindowMessageBox
    Inherits System.Windows.Window

    ''' <summary>
    ''' Holds MessageBoxResult.None until Yes or No is clicked, so OK, or closing the window any
    ''' other way, returns None.
    ''' </summary>
    Private UserResult As MessageBoxResult

    Public Sub New(ByVal MessageHeader As String, ByVal MessageText As String, ByVal Button As MessageBoxButton, ByVal owner As Window)
        ' Chains to the three-argument constructor so InitializeComponent runs before the owner is
        ' assigned.
        Me.New(MessageHeader, MessageText, Button)
        Me.Owner = owner
    End Sub

    Public Sub New(ByVal MessageHeader As String, ByVal MessageText As String, ByVal Button As MessageBoxButton)
        InitializeComponent()
        TextBlockMessage.Text = MessageText
        ' Any value other than OK, such as OKCancel or YesNoCancel, gets the Yes/No pair.
        If Button = MessageBoxButton.OK Then
            ButtonNo.Visibility = Windows.Visibility.Hidden
            ButtonYes.Visibility = Windows.Visibility.Hidden
            ButtonOk.Visibility = Windows.Visibility.Visible
        Else
            ButtonNo.Visibility = Windows.Visibility.Visible
            ButtonYes.Visibility = Windows.Visibility.Visible
            ButtonOk.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    ''' <summary>
    ''' Shadows rather than overrides, so the result is returned only when the call is made through
    ''' a WindowMessageBox reference; it blocks until a handler closes the window.
    ''' </summary>
    Public Shadows Function ShowDialog() As MessageBoxResult
        MyBase.ShowDialog()
        Return UserResult
    End Function

    Private Sub ButtonYes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonYes.Click
        UserResult = MessageBoxResult.Yes
        Me.Close()
    End Sub

    Private Sub ButtonNo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonNo.Click
        UserResult = MessageBoxResult.No
        Me.Close()
    End Sub
    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonOk.Click
        Me.Close()
    End Sub

    Private Sub WindowMessageBox_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Topmost = True
    End Sub
End Class

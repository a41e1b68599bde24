' A message popup whose caller starts the "ShiftWindow" storyboard through StartAnimationShift.
' The popup is made topmost only after that storyboard completes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class WindowNotifyMessage
    Inherits System.Windows.Window
    ''' <summary>
    ''' WithEvents binds the Completed handler to whichever storyboard is assigned here.
    ''' </summary>
    Private WithEvents StartAnimation As Storyboard

    Public Sub New(ByVal message As String)
        InitializeComponent()
        LabelMessage.Content = message
    End Sub

    Public Sub StartAnimationShift()
        StartAnimation = Me.FindResource("ShiftWindow")
        BeginStoryboard(StartAnimation)
    End Sub


    Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonClose.Click
        ' Closes at once, with no animation.
        Me.Close()
    End Sub


    Private Sub StartAnimation_Completed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartAnimation.Completed
        Me.Topmost = True
    End Sub
End Class

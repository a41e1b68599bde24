' Holds itself at 100 by 100 by resetting its size whenever it changes.
Partial Public Class Wait
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub UserControl_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles UserControl.SizeChanged
        Me.Width = 100
        Me.Height = 100
    End Sub

End Class

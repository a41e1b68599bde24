' A popup that shows one peer's upload and download progress and always leaves through the
' "ShiftWindowBack" storyboard. Close requests are cancelled while the window is still visible and
' turned into that animation, whose Completed handler then closes it. On load, the popup removes
' itself if another notify window already exists. ShowDialog reports whether the user asked to
' exit Calbelia.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.ComponentModel

Partial Public Class WindowNotify
    Inherits System.Windows.Window

    ''' <summary>
    ''' WithEvents makes each assignment in StartCloseAnimation rewire the Completed handler to the
    ''' storyboard just found.
    ''' </summary>
    Private WithEvents CloseAnimation As Storyboard
    ''' <summary>
    ''' Stays 0 unless ButtonCloseCalbelia sets it to 1.
    ''' </summary>
    Private ExitCode As Integer

    Public Sub New(ByVal PeerName As String, ByVal UploadPercentage As Double,
                   ByVal UploadTag As String, ByVal DownloadPercentage As Double, ByVal DownloadTag As String)
        InitializeComponent()
        ' Each progress bar carries its text label in Tag.
        Me.ProgressUpload.Value = UploadPercentage
        Me.ProgressUpload.Tag = UploadTag
        Me.ProgressDownload.Value = DownloadPercentage
        Me.ProgressDownload.Tag = DownloadTag
        labelName.Content = PeerName
    End Sub

    Public Sub StartCloseAnimation()
        CloseAnimation = FindResource("ShiftWindowBack")
        BeginStoryboard(CloseAnimation)
    End Sub


    Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonClose.Click
        StartCloseAnimation()
    End Sub


    ''' <summary>
    ''' This Close gets through the Closing check only if the storyboard has left Opacity at 0;
    ''' otherwise Closing starts the animation again.
    ''' </summary>
    Private Sub CloseAnimation_Completed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseAnimation.Completed
        Me.Close()
    End Sub

    Private Sub WindowNotify_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' A close before the fade has ended waits for it: the fade's end closes the window.
        If Opacity > 0 Then
            e.Cancel = True
            StartCloseAnimation()
        End If
    End Sub
    Private Sub WindowNotify_Deactivated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        ' Losing focus dismisses the popup, but only while it is still visible.
        If Opacity > 0 Then StartCloseAnimation()
    End Sub

    Private Sub WindowNotify_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Counts WindowNotify instances, this one included, as the windows are enumerated. With
        ' one popup already open, Count reaches 2 and Close is called, which in turn starts the
        ' fade-out.
        Dim Count As Integer = 0
        For Each win In Application.Current.Windows
            If TypeOf win Is WindowNotify Then
                Count += 1
            End If
            If Count > 1 Then
                Me.Close()
            Else
                Me.Focus()
            End If
        Next

    End Sub

    Private Sub ButtonCloseCalbelia_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonCloseCalbelia.Click
        ExitCode = 1
        StartCloseAnimation()
    End Sub

    ''' <summary>
    ''' Returns 1 only after Exit Calbelia was clicked, else 0. Shadows, so only through a
    ''' WindowNotify reference.
    ''' </summary>
    Public Shadows Function ShowDialog() As Integer
        MyBase.ShowDialog()
        Return ExitCode
    End Function
End Class

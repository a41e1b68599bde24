Imports System.Threading
Imports System.Net
Imports System.IO

Partial Public Class WindowUpdate
    ''' <summary>
    ''' Semicolon-separated list of file names. Each name is appended to UpdatePath to form its URL
    ''' and to the startup folder to form its local path, so "a.dll;b.exe" gives two passes of the
    ''' loop in StartUpdateAsync.
    ''' </summary>
    Private FileListToDownload As String = String.Empty
    Private UpdatePath As String = String.Empty
    Private UpdateThread As System.Threading.Thread

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to each new WebClient assigned in the loop.
    ''' The handlers reach the window only through the dispatcher.
    ''' </summary>
    Private WithEvents fileClient As WebClient

    ''' <summary>
    ''' Name of the file being processed. The worker loop sets it, and both event handlers read it
    ''' for their messages and paths.
    ''' </summary>
    Private FileInDownload As String
    ''' <summary>
    ''' Handshake between threads. The worker sets it and polls it, and the completion handler
    ''' clears it.
    ''' </summary>
    Private WaitDownload As Boolean = False
    ''' <summary>
    ''' Starts True and is only ever set to False on a failure path. MeClose reads it to choose the
    ''' final panel.
    ''' </summary>
    Private Success As Boolean = True

    ''' <summary>
    ''' Signatures matching UpdateLabel, MeClose and UpdateLabelProgress, so they can be passed to
    ''' Dispatcher.Invoke.
    ''' </summary>
    Private Delegate Sub HandleUpdateFile(ByVal FileName As String)
    Private Delegate Sub HandleClose()
    Private Delegate Sub HandleUpdateProgress(ByVal FileName As String, ByVal Percentage As Integer)

    Public Sub New(ByVal FileList As String, ByVal PathUpdate As String)
        MyBase.New()
        InitializeComponent()
        FileListToDownload = FileList
        UpdatePath = PathUpdate
    End Sub

    Private Sub WindowUpdate_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        StartUpdate()
    End Sub

    Private Sub StartUpdate()
        'Threading.
        UpdateThread = New System.Threading.Thread(AddressOf StartUpdateAsync)
        ' The update runs on its own thread, so the window stays responsive during the waits and
        ' sleeps.
        UpdateThread.Start()
    End Sub

    ''' <summary>
    ''' For each file, the steps are: drop any old backup, download to ".new", wait for the
    ''' completion handler to swap the files, then continue. A failure on one file is logged and the
    ''' loop moves on, and MeClose is reached on every path.
    ''' </summary>
    Private Sub StartUpdateAsync()
        Try
            Threading.Thread.Sleep(1000)
            Dim Files As String() = FileListToDownload.Split(";"c)
            For Each File As String In Files
                FileInDownload = File
                ' Removes a backup left by an earlier run, because File.Move in the completion
                ' handler throws if the ".old" target already exists.
                System.IO.File.Delete(System.Windows.Forms.Application.StartupPath & "\" & FileInDownload & ".old")

                fileClient = New WebClient
                Try
                    Dim myObject(0) As Object
                    myObject(0) = "Downloading " & FileInDownload & "..."
                    ' Invoke blocks until the UI thread has inserted this line at the top.
                    ' Progress updates then rewrite that same line.
                    System.Windows.Application.Current.Dispatcher.Invoke(New HandleUpdateFile(AddressOf UpdateLabel), myObject)

                    ' Only over HTTPS, whose certificate check vouches for the server.
                    If New Uri(UpdatePath & File).Scheme <> Uri.UriSchemeHttps Then Throw New WebException("the update path is not HTTPS")
                    ' Set before the download starts: a fast download's completion resets it.
                    WaitDownload = True
                    ' The download goes to a side file, so the existing file is untouched unless
                    ' the download finishes without error.
                    fileClient.DownloadFileAsync(New Uri(UpdatePath & File), System.Windows.Forms.Application.StartupPath & "\" & File & ".new")
                    ' The completion handler clears the flag only after the swap, so the next file
                    ' cannot start before this one is in place.
                    While WaitDownload = True
                        Threading.Thread.Sleep(500)
                    End While
                    fileClient.Dispose()
                Catch ex As Exception
                    Dim myObject(0) As Object
                    myObject(0) = "Download failed (" & ex.Message & ")"
                    System.Windows.Application.Current.Dispatcher.Invoke(New HandleUpdateFile(AddressOf UpdateLabel), myObject)
                    ' Marks the whole run as failed, but the loop still continues with the next
                    ' file.
                    Success = False
                End Try
                Threading.Thread.Sleep(1000)
            Next
        Catch ex As Exception
            ' Nested so that a failure while reporting cannot escape the thread.
            Try
                Dim myObject(0) As Object
                myObject(0) = "Download failed (" & ex.Message & ")"
                System.Windows.Application.Current.Dispatcher.Invoke(New HandleUpdateFile(AddressOf UpdateLabel), myObject)
                Success = False
            Catch ex2 As Exception
            End Try
        End Try
        ' Both catch blocks swallow their exceptions, so the end panel is always shown.
        System.Windows.Application.Current.Dispatcher.Invoke(New HandleClose(AddressOf MeClose))
    End Sub

    Private Sub MeClose()
        ButtonClose.Focus()
        CanvasEnd.Visibility = Windows.Visibility.Visible
        If Success = True Then
            CanvasOk.Visibility = Windows.Visibility.Visible
        Else
            CanvasKo.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub UpdateLabel(ByVal message As String)
        ' The newest line goes in at index 0, which is the entry UpdateLabelProgress overwrites.
        ListBoxUpdate.Items.Insert(0, message)
    End Sub

    Private Sub UpdateLabelProgress(ByVal message As String, ByVal Percentage As Integer)
        ListBoxUpdate.Items(0) = message
        ProgressBarUpdate.Value = Percentage
    End Sub

    ''' <summary>
    ''' On success, the handler shows 100 %, logs completion, and renames the current file to ".old"
    ''' and then ".new" to the real name. On error, it logs the message and marks failure.
    ''' </summary>
    Private Sub fileClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles fileClient.DownloadFileCompleted
        Try
            If e.Error Is Nothing Then
                Dim myObject2(1) As Object
                myObject2(0) = "Downloading " & FileInDownload & " (100 %)..."
                myObject2(1) = 100
                System.Windows.Application.Current.Dispatcher.Invoke(New HandleUpdateProgress(AddressOf UpdateLabelProgress), myObject2)
                Dim myObject(0) As Object
                myObject(0) = "Download of " & FileInDownload & " completed successfully."
                System.Windows.Application.Current.Dispatcher.Invoke(New HandleUpdateFile(AddressOf UpdateLabel), myObject)
            Else
                Dim myObject(0) As Object
                myObject(0) = "Download of " & FileInDownload & " failed (" & e.Error.Message & ")"
                System.Windows.Application.Current.Dispatcher.Invoke(New HandleUpdateFile(AddressOf UpdateLabel), myObject)
                Success = False
            End If
            If e.Error Is Nothing Then
                Try
                    ' A file new to the program has no original to keep.
                    If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\" & FileInDownload) Then System.IO.File.Move(System.Windows.Forms.Application.StartupPath & "\" & FileInDownload, System.Windows.Forms.Application.StartupPath & "\" & FileInDownload & ".old")
                    ' Runs after the backup rename has freed the target name.
                    System.IO.File.Move(System.Windows.Forms.Application.StartupPath & "\" & FileInDownload & ".new", System.Windows.Forms.Application.StartupPath & "\" & FileInDownload)
                Catch ex As Exception
                    ' The original goes back in place.
                    If System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\" & FileInDownload & ".old") AndAlso Not System.IO.File.Exists(System.Windows.Forms.Application.StartupPath & "\" & FileInDownload) Then System.IO.File.Move(System.Windows.Forms.Application.StartupPath & "\" & FileInDownload & ".old", System.Windows.Forms.Application.StartupPath & "\" & FileInDownload)
                    Success = False
                End Try
            End If
            ' Releases the worker's polling loop for both the success and the error outcome.
            WaitDownload = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub fileClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles fileClient.DownloadProgressChanged
        Try
            Dim myObject2(1) As Object
            myObject2(0) = "Downloading " & FileInDownload & " (" & e.ProgressPercentage & " %)..."
            myObject2(1) = e.ProgressPercentage
            ' Replaces the top list entry and sets the bar. Any exception is swallowed, so
            ' reporting never disturbs the download.
            System.Windows.Application.Current.Dispatcher.Invoke(New HandleUpdateProgress(AddressOf UpdateLabelProgress), myObject2)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonClose.Click
        ' The window closes only from this button, which MeClose focuses once the run has ended.
        Me.Close()
    End Sub
End Class

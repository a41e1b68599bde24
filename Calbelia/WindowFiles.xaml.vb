' Runs a window for one remote peer that shows the files shared with that peer and the files the
' peer offers, along with the download queue from the peer, its block requests and a cell bar for
' the file now downloading. The constructor fills both job lists from the client's blackboard and
' subscribes to its job events. Loaded adds the client's progress and file-list events, and
' Closing, unless cancelled, removes all of these handlers. Most event handlers pass their work to
' the UI thread through Dispatcher.Invoke and swallow any exception, while the real work runs in
' RefreshUI, RefreshProgressBarBlocks and the list updaters. The job that drives the bar is held
' in downloadingJob and is unhooked before another one is hooked in its place.
Imports fenrara
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Public Class WindowFiles

    ''' <summary>
    ''' Download job whose DownloadProgress event (and DownloadCompleted, when RefreshUI sets it) is
    ''' hooked to this window; UnhookDownloadingJob detaches these before the job is replaced and
    ''' when the window closes.
    ''' </summary>
    Private downloadingJob As P2PJobItemFileDownload
    ''' <summary>
    ''' Stays True until DownloadSelectedItems gets past its checks; while it is True, closing the
    ''' window with files selected in the download browser asks for confirmation.
    ''' </summary>
    Private downloadOfSelectedItemsYetToStart As Boolean = True

    ''' <summary>
    ''' Pixel width of one bar cell, computed in RefreshProgressBarBlocks and never below 2.
    ''' </summary>
    Private BlockWidth As Integer = 0
    ''' <summary>
    ''' Last status string drawn; SizeChanged redraws from it, and an empty status clears it.
    ''' </summary>
    Private BlockStatus As String = String.Empty
    ''' <summary>
    ''' Cells of the block bar, one BlockItem each; RefreshProgressBarBlocks reuses them while the
    ''' cell count stays the same.
    ''' </summary>
    Private WithEvents _Blocks As New ObservableCollection(Of BlockItem)
    ''' <summary>
    ''' Download jobs from this peer: the running one plus those from GetListOfLockedDownloads,
    ''' re-sorted by DownloadVariousCheck after each change.
    ''' </summary>
    Private WithEvents _DownloadingJobs As New SortableObservableCollection
    ''' <summary>
    ''' Block-request jobs, filled at start-up and then kept in step by the blackboard's upload
    ''' added and removed events.
    ''' </summary>
    Private WithEvents _UploadingJobs As New ObservableCollection(Of P2PJobItemBlockRequest)

    Public Property Blocks As ObservableCollection(Of BlockItem)
        Get
            Return _Blocks
        End Get
        Set(ByVal value As ObservableCollection(Of BlockItem))
            _Blocks = value
        End Set
    End Property

    Public Property DownloadingJobs As SortableObservableCollection
        Get
            Return _DownloadingJobs
        End Get
        Set(ByVal value As SortableObservableCollection)
            _DownloadingJobs = value
        End Set
    End Property

    Public Property UploadingJobs As ObservableCollection(Of P2PJobItemBlockRequest)
        Get
            Return _UploadingJobs
        End Get
        Set(ByVal value As ObservableCollection(Of P2PJobItemBlockRequest))
            _UploadingJobs = value
        End Set
    End Property

    ''' <summary>
    ''' Identifier of the peer this window shows; it is compared with job owners and event arguments
    ''' through ToUpper, so case does not matter, and its upper-cased form keys
    ''' ModuleMain.CollectionOfWindowPeer.
    ''' </summary>
    Property PeerID As String

    ''' <summary>
    ''' Both browsers get the same peer id and differ only in their ListType. Blackboard handlers
    ''' are attached here, and the client's progress and file-list events are left for Loaded. The
    ''' final direct call runs RefreshUI once through the dispatcher, so a download already running
    ''' shows up at once.
    ''' </summary>
    Sub New(ByVal PeerID As String, ByVal PeerOnline As Boolean)
        ' La chiamata è richiesta dalla finestra di progettazione.
        InitializeComponent()

        Me.PeerID = PeerID
        LabelPeer.Content = Me.PeerID

        UploadFileBrowser.Init(PeerID, ListType.SharedItems)
        DownloadFileBrowser.Init(PeerID, ListType.DownloadableItems)

        'Setup gestione nuova lista Download
        AddHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardDownloadJobAdded, AddressOf BlackBoardDownloadJobAddedHandler
        AddHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardDownloadJobRemoved, AddressOf BlackBoardDownloadJobRemovedHandler
        AddHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardDownloadJobChanged, AddressOf BlackBoardDownloadJobChangedHandler

        InitializeDownloadingJobs()

        'setup gestione lista Upload
        AddHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardUploadJobAdded, AddressOf BlackBoardUploadJobAddedHandler
        AddHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardUploadJobRemoved, AddressOf BlackBoardUploadJobRemovedHandler
        InitializeUploadingJobs()

        UploadProgressChangedHandler()
    End Sub

    ''' <summary>
    ''' Copies every block-request job the blackboard returns for this peer, then opens the upload
    ''' expander only when at least one was found.
    ''' </summary>
    Private Sub InitializeUploadingJobs()

        'gestione lista Upload
        For Each foundJob As P2PJobItemBlockRequest In ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(P2PJobItemBlockRequest), Me.PeerID)

            UploadingJobs.Add(foundJob)
        Next

        If UploadingJobs.Count = 0 Then
            ExpanderUpload.IsExpanded = False
        Else
            ExpanderUpload.IsExpanded = True
        End If

    End Sub

    ''' <summary>
    ''' Adds first the job for the file the client is now downloading from this peer, if
    ''' IsDownloadingFromPeer returns an id, then each job from GetListOfLockedDownloads, and
    ''' finally updates the header and sorts.
    ''' </summary>
    Private Sub InitializeDownloadingJobs()

        'Gestione nuova lista Download
        Dim IdOfFileDownloading As String = ModuleMain.CalbeliaClient.IsDownloadingFromPeer(PeerID)
        If IdOfFileDownloading <> String.Empty Then
            DownloadingJobs.Add(ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetDownloadJob(PeerID, IdOfFileDownloading))
        End If
        For Each jobItem As P2PJobItem In ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetListOfLockedDownloads(PeerID)
            ' DirectCast throws if the blackboard returns a job that is not a
            ' P2PJobItemFileDownload.
            DownloadingJobs.Add(DirectCast(jobItem, P2PJobItemFileDownload))
        Next
        DownloadVariousCheck()
    End Sub

    ''' <summary>
    ''' Receives every download job added to the blackboard and keeps only those whose FileOwner
    ''' matches this peer, ignoring case; for example, owner "peerA" matches PeerID "PEERA". This
    ''' handler updates the collection on the calling thread, without the dispatcher.
    ''' </summary>
    Private Sub BlackBoardDownloadJobAddedHandler(ByRef JobInvolved As P2PJobItemFileDownload)
        If JobInvolved.FileOwner.ToUpper = PeerID.ToUpper Then
            DownloadingJobs.Add(JobInvolved)
            DownloadVariousCheck()
        End If
    End Sub

    ''' <summary>
    ''' A change to any download job only triggers a recount and re-sort on the UI thread; the job
    ''' itself is not inspected.
    ''' </summary>
    Private Sub BlackBoardDownloadJobChangedHandler()
        Try
            Application.Current.Dispatcher.Invoke(New BlackBoardDownloadJobChangedHandlerDelegate(AddressOf DownloadVariousCheck))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the expander header from the job count (for example, 3 jobs give "Download queue (3
    ''' items in download)"), collapses the expander when the list is empty and re-sorts. Only the
    ''' empty case touches LabelDownload, because RefreshUI sets the running file's name.
    ''' </summary>
    Private Sub DownloadVariousCheck()
        If DownloadingJobs.Count = 0 Then
            LabelDownload.Content = "File in download (nothing)"
            ExpanderDownload.Header = "Download queue (no items in download)"
            ExpanderDownload.IsExpanded = False
        Else
            ExpanderDownload.Header = "Download queue (" & DownloadingJobs.Count & " items in download)"
            ExpanderDownload.IsExpanded = True
        End If
        DownloadingJobs.Sort()
    End Sub

    ''' <summary>
    ''' Any removed download job reaches here; RemoveDownloadJob drops it only if this list holds
    ''' it, so jobs of other peers fall through without an owner check.
    ''' </summary>
    Private Sub BlackBoardDownloadJobRemovedHandler(ByRef JobInvolved As P2PJobItemFileDownload)
        Try
            ' Dispatcher.Invoke blocks the raising thread until RemoveDownloadJob has run on the
            ' UI thread; exceptions from it, or from a shut-down dispatcher, are swallowed here.
            Application.Current.Dispatcher.Invoke(New BlackBoardDownloadJobRemovedHandlerDelegate(AddressOf RemoveDownloadJob), JobInvolved)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub RemoveDownloadJob(ByRef JobInvolved As P2PJobItemFileDownload)
        If DownloadingJobs.Contains(JobInvolved) Then
            DownloadingJobs.Remove(JobInvolved)
            DownloadVariousCheck()
        End If
    End Sub

    ''' <summary>
    ''' Passes the new block request to AddUploadJob on the UI thread.
    ''' </summary>
    Private Sub BlackBoardUploadJobAddedHandler(ByRef JobInvolved As P2PJobItemBlockRequest)
        Try
            Application.Current.Dispatcher.Invoke(New BlackBoardUploadJobAddedHandlerDelegate(AddressOf AddUploadJob), JobInvolved)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds the job, then sets the upload expander from the item count of UploadListLog rather than
    ''' of UploadingJobs.
    ''' </summary>
    Private Sub AddUploadJob(ByRef JobInvolved As P2PJobItemBlockRequest)
        UploadingJobs.Add(JobInvolved)
        If UploadListLog.Items.Count = 0 Then
            ExpanderUpload.IsExpanded = False
        Else
            ExpanderUpload.IsExpanded = True
        End If
    End Sub

    Private Sub BlackBoardUploadJobRemovedHandler(ByRef JobInvolved As P2PJobItemBlockRequest)
        Try
            Application.Current.Dispatcher.Invoke(New BlackBoardUploadJobRemovedHandlerDelegate(AddressOf RemoveUploadJob), JobInvolved)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removing a job this list does not hold does nothing; the expander is then reset from
    ''' UploadListLog's count, as in AddUploadJob.
    ''' </summary>
    Private Sub RemoveUploadJob(ByRef JobInvolved As P2PJobItemBlockRequest)
        If UploadingJobs.Contains(JobInvolved) Then UploadingJobs.Remove(JobInvolved)
        If UploadListLog.Items.Count = 0 Then
            ExpanderUpload.IsExpanded = False
        Else
            ExpanderUpload.IsExpanded = True
        End If
    End Sub

    ''' <summary>
    ''' Sends the share list to the peer if the upload browser reports a change, and asks before
    ''' dropping a download selection that was never started. Only after that does it deregister the
    ''' window and its handlers. If the user answers No, the close is cancelled before anything is
    ''' unhooked, so the window keeps receiving events.
    ''' </summary>
    Private Sub WindowFiles_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If UploadFileBrowser.IsUploadListModified Then
            ModuleMain.CalbeliaClient.ForceSendFileList(PeerID)
        End If
        If downloadOfSelectedItemsYetToStart = True AndAlso DownloadFileBrowser.mFileExplorer.SelectedFileList.Count > 0 Then
            If MessageBox.Show("", "The selected download are not started." & vbCrLf & "Are you sure?", MessageBoxButton.YesNo, Me) = MessageBoxResult.No Then
                e.Cancel = True
                Return
            End If
        End If
        ' Removes this window from ModuleMain's per-peer window collection, using the upper-cased
        ' peer id as the key.
        ModuleMain.CollectionOfWindowPeer.Remove(PeerID.ToUpper)
        ' The client and its jobs no longer call this window once it is closed.
        RemoveHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardDownloadJobAdded, AddressOf BlackBoardDownloadJobAddedHandler
        RemoveHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardDownloadJobRemoved, AddressOf BlackBoardDownloadJobRemovedHandler
        RemoveHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardDownloadJobChanged, AddressOf BlackBoardDownloadJobChangedHandler
        RemoveHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardUploadJobAdded, AddressOf BlackBoardUploadJobAddedHandler
        RemoveHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardUploadJobRemoved, AddressOf BlackBoardUploadJobRemovedHandler
        RemoveHandler ModuleMain.CalbeliaClient.UploadProgressChanged, AddressOf UploadProgressChangedHandler
        RemoveHandler ModuleMain.CalbeliaClient.DownloadProgressChanged, AddressOf DownloadProgressChangedHandler
        RemoveHandler ModuleMain.CalbeliaClient.RemoteFileListUpdated, AddressOf RemoteFileListUpdatedHandler
        UnhookDownloadingJob()
    End Sub

    ''' <summary>
    ''' With no job this does nothing. RemoveHandler for a handler that was never added has no
    ''' effect, so calling this after DownloadSelectedItems, which hooks only DownloadProgress,
    ''' raises no error.
    ''' </summary>
    Private Sub UnhookDownloadingJob()
        If downloadingJob Is Nothing Then Exit Sub
        RemoveHandler downloadingJob.DownloadProgress, AddressOf DownloadProgressChangedHandler
        RemoveHandler downloadingJob.DownloadCompleted, AddressOf DownloadCompletedHandler
    End Sub

    ''' <summary>
    ''' Keeps the window horizontally on the primary screen: with Left at 1800 and a width of 400 on
    ''' a 1920-pixel screen, Left becomes 1520, and a window wider than the screen ends at 0. It
    ''' then hooks the client events, draws the current download, requests the peer's file list and
    ''' calls HideWait on the main window.
    ''' </summary>
    Private Sub WindowFiles_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        If Me.Left + Me.ActualWidth > SystemParameters.PrimaryScreenWidth Then
            Me.Left = SystemParameters.PrimaryScreenWidth - Me.ActualWidth
        End If
        If Me.Left < 0 Then
            Me.Left = 0
        End If

        TabDownload.IsEnabled = True
        AddHandler ModuleMain.CalbeliaClient.UploadProgressChanged, AddressOf UploadProgressChangedHandler
        AddHandler ModuleMain.CalbeliaClient.DownloadProgressChanged, AddressOf DownloadProgressChangedHandler
        AddHandler ModuleMain.CalbeliaClient.RemoteFileListUpdated, AddressOf RemoteFileListUpdatedHandler

        RefreshUI()

        ' ButtonRequestFileList_Click calls the same method with True.
        ModuleMain.CalbeliaClient.RefreshFileListAsync(PeerID, False)

        ' Assumes the first window in Application.Current.Windows is the WindowMain; DirectCast
        ' throws otherwise, after the hooks above are already in place.
        DirectCast(Application.Current.Windows(0), WindowMain).HideWait()

    End Sub

    ''' <summary>
    ''' Redraws the bar from the stored status, so cell width and count follow the new size.
    ''' </summary>
    Private Sub WindowFiles_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
        RefreshProgressBarBlocks(BlockStatus)
    End Sub

    ''' <summary>
    ''' DragMove throws InvalidOperationException unless the left mouse button is down, for example
    ''' on a right click; the empty Catch ignores that.
    ''' </summary>
    Private Sub WindowFiles_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Try
            Me.DragMove()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonClose_Click() Handles ButtonClose.Click
        Me.Close()
    End Sub

    Private Sub ButtonMinimize_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonMinimize.Click
        Me.WindowState = Windows.WindowState.Minimized
    End Sub

    Private Sub ButtonMaximize_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonMaximize.Click
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking the peer label toggles between maximized and normal, the same as
    ''' ButtonMaximize.
    ''' </summary>
    Private Sub LabelPeer_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles LabelPeer.MouseDoubleClick
        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
    End Sub


    ''' <summary>
    ''' With no file downloading from this peer, the label and header show nothing and the bar is
    ''' cleared; downloadingJob and its hooks are then left as they were. Otherwise the label names
    ''' the file, the matching blackboard job replaces downloadingJob with both events hooked, and
    ''' the bar is drawn from its ReceivedBlockStatus.
    ''' </summary>
    Private Sub RefreshUI()
        Dim fileDowlaoding As String = ModuleMain.CalbeliaClient.IsDownloadingFromPeer(PeerID)
        If fileDowlaoding = String.Empty Then
            LabelDownload.Content = "File in download (nothing)"
            ExpanderDownload.Header = "Download queue (no items in download)"
            RefreshProgressBarBlocks(String.Empty)
        Else
            LabelDownload.Content = "File in download (" & fileDowlaoding & ")"
            ' The current job's progress and completion events are hooked here so the block
            ' bar follows it; the job hooked before is unhooked first, so each is hooked once.
            UnhookDownloadingJob()
            downloadingJob = ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetDownloadJob(PeerID, fileDowlaoding)
            AddHandler downloadingJob.DownloadProgress, AddressOf DownloadProgressChangedHandler
            AddHandler downloadingJob.DownloadCompleted, AddressOf DownloadCompletedHandler
            RefreshProgressBarBlocks(downloadingJob.ReceivedBlockStatus)
        End If
    End Sub

    ''' <summary>
    ''' Splits the status string into as many equal segments as there are cells. Each cell gets
    ''' value 9 if its segment contains a "9", else 0 if it contains a "0", else 1, so a "9"
    ''' anywhere in a segment outweighs a "0". Any exception is swallowed, leaving the bar as far as
    ''' it got.
    ''' </summary>
    Public Sub RefreshProgressBarBlocks(ByVal status As String)
        Try

            ' Clearing the stored status too means a later SizeChanged draws nothing.
            If status = String.Empty Then
                Blocks.Clear()
                BlockStatus = String.Empty
                Exit Sub
            End If

            If status <> BlockStatus Then
                BlockStatus = status
            End If
            ' A zero width would give zero cells; the stored status is drawn on the next
            ' SizeChanged or status update.
            If BlockStatus Is Nothing OrElse BlockStatus = String.Empty Then
                Exit Sub
            ElseIf ListBoxBlocks.ActualWidth = 0 Then
                Exit Sub
            End If

            ' CInt rounds half to even: a 300-pixel list with 40 status characters gives CInt(7.5)
            ' = 8 pixels per cell, while 500 characters give CInt(0.6) = 1, which is raised to 2
            ' below.
            BlockWidth = CInt(ListBoxBlocks.ActualWidth / BlockStatus.Length)

            If BlockWidth < 2 Then BlockWidth = 2

            ' Continuing the example: 300 / 8 = 37.5 rounds to 38 cells of 40 / 38 ≈ 1.05
            ' characters each, and with 500 characters, 300 / 2 gives 150 cells of ≈ 3.33
            ' characters.
            Dim NumberOfBlocks As Integer = CInt(ListBoxBlocks.ActualWidth / BlockWidth)
            Dim statusSegmentLength As Double = BlockStatus.Length / NumberOfBlocks
            ' If the list box already holds one item per block, the existing BlockItem objects
            ' are updated in place and nothing is added. Otherwise (a new width or status
            ' length) the list is cleared and the items are created again.
            If Blocks.Count <> NumberOfBlocks Then Blocks.Clear()
            ' This flag comes from the list box's item count, not from Blocks, and decides for the
            ' whole loop whether cells are created and added or reused by index.
            Dim newItem As Boolean = (ListBoxBlocks.Items.Count = 0)
            For i As Integer = 0 To NumberOfBlocks - 1
                Dim currentBlock As BlockItem
                If newItem Then currentBlock = New BlockItem Else currentBlock = Blocks(i)
                currentBlock.ItemWidth = BlockWidth
                ' Segment i starts at CInt(i * length) and is CInt(length) characters long: at
                ' 3.33, cell 149 reads characters 497 to 499, and at 1.05, cell 37 reads character
                ' 39 only, so some characters fall between segments.
                If BlockStatus.Substring(CInt(i * statusSegmentLength), CInt(statusSegmentLength)).Contains("9") Then
                    currentBlock.Value = 9
                ElseIf BlockStatus.Substring(CInt(i * statusSegmentLength), CInt(statusSegmentLength)).Contains("0") Then
                    currentBlock.Value = 0
                Else
                    currentBlock.Value = 1
                End If

                If newItem Then Blocks.Add(currentBlock)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any upload progress from the client triggers a full RefreshUI on the UI thread, which
    ''' redraws the download label and bar.
    ''' </summary>
    Private Sub UploadProgressChangedHandler()
        Try
            Application.Current.Dispatcher.Invoke(New HandleRefreshUploadProgressBarDelegate(AddressOf RefreshUI))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The upload browser's list is reloaded whether or not the user confirmed.
    ''' </summary>
    Private Sub UploadFileBrowser_RemoveEntireFolder(ByVal FolderName As String) Handles UploadFileBrowser.RemoveEntireFolder
        If MessageBox.Show("Remove shares", "Do you really want to remove ALL shares from the selected folder (" & FolderName & ")?", MessageBoxButton.YesNo, Me) = MessageBoxResult.Yes Then
            FileListManager.RemoveAllShareInFolder(PeerID, FolderName, ListType.SharedItems)
        End If
        UploadFileBrowser.ReloadShareList()
    End Sub

    ''' <summary>
    ''' Collects every file under the folder recursively, then adds each one to this peer's share
    ''' list with its name and current size, and saves the list once at the end.
    ''' </summary>
    Private Sub UploadFileBrowser_ShareEntireFolder(ByVal FolderName As String) Handles UploadFileBrowser.ShareEntireFolder
        If MessageBox.Show("Share all files", "Do you really want to share all files and subfolders in the selected folder (" & FolderName & ")?", MessageBoxButton.YesNo, Me) = MessageBoxResult.Yes Then
            Dim shareFileList As New List(Of String)
            Try
                ' The file list is built completely before anything is saved. If the 10000
                ' limit or an IO error is hit, the user is told, the method exits and the
                ' share list stays untouched.
                LoadAllListAndFolders(FolderName, shareFileList)
            Catch ex As Exception
                ' The too-many-files case has shown its own message.
                If TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IO.IOException Then MessageBox.Show("Share all files", ex.Message, MessageBoxButton.OK, Me)
                Exit Sub
            End Try

            Dim shareList As List(Of FileListItem) = FileListManager.GetShareFileList(PeerID, ListType.SharedItems)
            ' A peer with no saved list yet starts from an empty one.
            If shareList Is Nothing Then shareList = New List(Of FileListItem)
            For Each fileShared As String In shareFileList
                Dim NewFileItem As FileListItem
                NewFileItem.FileNameAndPath = fileShared
                ' The name is the text after the last backslash, so "C:\Music\a.mp3" gives
                ' "a.mp3"; a path without a backslash is kept whole, since LastIndexOf returns -1.
                NewFileItem.FileName = fileShared.Substring((fileShared.LastIndexOf("\") + 1))
                NewFileItem.FileSize = New IO.FileInfo(fileShared).Length
                FileListManager.AddShareToFileList(PeerID, NewFileItem, shareList)
            Next
            FileListManager.SaveShareFileList(PeerID, shareList, ListType.SharedItems)

            UploadFileBrowser.ReloadShareList()
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first, a folder's subfolders before its own files, adding full paths to
    ''' TotalList. The 10000 check runs after each folder is done, so it fires as soon as the
    ''' running total passes the limit: 9990 files in one subfolder plus 20 in the root make 10010
    ''' and throw. The exception unwinds every recursion level to the caller.
    ''' </summary>
    Private Sub LoadAllListAndFolders(ByVal SearchPath As String, ByRef TotalList As List(Of String))

        For Each Folder As String In IO.Directory.GetDirectories(SearchPath)
            LoadAllListAndFolders(Folder, TotalList)
        Next
        For Each file As String In IO.Directory.GetFiles(SearchPath)
            TotalList.Add(file)
        Next

        If TotalList.Count > 10000 Then
            MessageBox.Show("", "You are sharing too much files! Cannot add folder with more than 10.000 items.", MessageBoxButton.OK, Me)
            TotalList = New List(Of String)
            Throw New Exception("Too Much Files")
        End If

    End Sub

    ''' <summary>
    ''' Serves both the client's DownloadProgressChanged event and the hooked job's DownloadProgress
    ''' event; the status is drawn on the UI thread.
    ''' </summary>
    Private Sub DownloadProgressChangedHandler(ByVal PeerID As String, ByVal status As String)
        Try
            Application.Current.Dispatcher.Invoke(New HandleRefreshDownloadProgressBarDelegate(AddressOf RefreshDownloadProgressBar), PeerID, status)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Passes the updated list to RefreshDownloadList on the UI thread, which ignores updates for
    ''' other peers.
    ''' </summary>
    Private Sub RemoteFileListUpdatedHandler(ByVal PeerID As String, ByVal FileList As SortedList(Of String, FileListItem))
        Try
            Application.Current.Dispatcher.Invoke(New HandleRefreshDownloadListDelegate(AddressOf RefreshDownloadList), PeerID, FileList)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The engine has saved the peer's new list: the download browser is drawn again from it.
    ''' </summary>
    Private Sub RefreshDownloadList(ByVal PeerID As String, ByVal FileList As SortedList(Of String, FileListItem))
        If PeerID.ToUpper = Me.PeerID.ToUpper Then DownloadFileBrowser.mFileExplorer.CreateDownloadList(Me.PeerID)
    End Sub

    ''' <summary>
    ''' Raised by the hooked job; DownloadCompleted then runs on the UI thread.
    ''' </summary>
    Private Sub DownloadCompletedHandler(ByVal PeerID As String)
        Try
            Application.Current.Dispatcher.Invoke(New HandleDownloadCompletedHandlerDelegate(AddressOf DownloadCompleted), PeerID)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After the blackboard's UnlockDownloadJob, RefreshUI shows and hooks whatever download from
    ''' this peer is then running, or clears the bar.
    ''' </summary>
    Private Sub DownloadCompleted(ByVal PeerID As String)
        ModuleMain.CalbeliaClient.BlackBoardJobToDo.UnlockDownloadJob()
        RefreshUI()
    End Sub

    ''' <summary>
    ''' Matches the two-argument HandleRefreshDownloadProgressBarDelegate so it can be dispatched
    ''' with the peer id and status.
    ''' </summary>
    Private Sub RefreshDownloadProgressBar(ByVal PeerID As String, ByVal status As String)
        Try
            RefreshProgressBarBlocks(status)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonStartDownload_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonStartDownload.Click
        DownloadSelectedItems()
    End Sub

    ''' <summary>
    ''' Limits one request: with nothing selected it does nothing, more than 100 files are refused,
    ''' and 11 to 100 need a Yes (50 files prompt, 10 start at once). Each selected file is started
    ''' through the client, then the job of the first selected file is hooked for progress and the
    ''' progress tab is shown.
    ''' </summary>
    Private Sub DownloadSelectedItems()
        ' With nothing selected there is nothing to start.
        If DownloadFileBrowser.mFileExplorer.SelectedFileList.Count = 0 Then Exit Sub
        If DownloadFileBrowser.mFileExplorer.SelectedFileList.Count > 100 Then
            MessageBox.Show("", "You're trying to download too many files!" & vbCrLf & "Can not add more than 100 items to the download queue.", MessageBoxButton.OK, Me)
            Exit Sub
        ElseIf DownloadFileBrowser.mFileExplorer.SelectedFileList.Count > 10 AndAlso MessageBox.Show("", "You're adding " & DownloadFileBrowser.mFileExplorer.SelectedFileList.Count.ToString & " files to the download queue." & vbCrLf & "Are you sure?", MessageBoxButton.YesNo, Me) = MessageBoxResult.No Then
            Exit Sub
        End If
        ' Cleared before the downloads start, so Closing no longer warns about this selection.
        downloadOfSelectedItemsYetToStart = False
        For Each FileItem As FileListItem In DownloadFileBrowser.mFileExplorer.SelectedFileList
            ModuleMain.CalbeliaClient.StartFileDownload(PeerID, FileItem.FileNameAndPath, True)
        Next
        UnhookDownloadingJob()
        ' RefreshUI below replaces this job with the running one's if the client reports a
        ' download from this peer.
        downloadingJob = ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetDownloadJob(PeerID, DownloadFileBrowser.mFileExplorer.SelectedFileList(0).FileNameAndPath)
        If downloadingJob IsNot Nothing Then AddHandler downloadingJob.DownloadProgress, AddressOf DownloadProgressChangedHandler

        RefreshUI()
        TabProgress.IsSelected = True
        ListBoxBlocks.Focus()
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause; the button's CommandParameter carries the id of the
    ''' queued job to start. After a Yes, the running download is stopped, the chosen one is
    ''' unlocked and the queue is re-sorted.
    ''' </summary>
    Private Sub ButtonStartThisDownload_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim IdOfFileDownloading As String = ModuleMain.CalbeliaClient.IsDownloadingFromPeer(PeerID)
        If MessageBox.Show("Start download", "Start new download?" & vbCrLf & "The current download will be keep in queue and could be resumed later." & vbCrLf & "Are you sure?", MessageBoxButton.YesNo, Me) = MessageBoxResult.Yes Then
            ModuleMain.CalbeliaClient.StopFileDownload(PeerID, IdOfFileDownloading)
            ModuleMain.CalbeliaClient.UnlockFileDownload(PeerID, DirectCast(sender, Button).CommandParameter.ToString)
            DownloadingJobs.Sort()
        End If
    End Sub

    ''' <summary>
    ''' Aborts the download now running from this peer, taken from IsDownloadingFromPeer, rather
    ''' than one identified by the sender.
    ''' </summary>
    Private Sub ButtonAbortThisDownload_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim IdOfFileDownloading As String = ModuleMain.CalbeliaClient.IsDownloadingFromPeer(PeerID)
        If MessageBox.Show("Abort download", "Abort current download?" & vbCrLf & "The file in download will be deleted from disk." & vbCrLf & "Are you sure?", MessageBoxButton.YesNo, Me) = MessageBoxResult.Yes Then
            ModuleMain.CalbeliaClient.AbortFileDownload(PeerID, IdOfFileDownloading)
            RefreshUI()
        End If
    End Sub

    ''' <summary>
    ''' Opens Explorer on the client's download folder; a failure to start it is swallowed.
    ''' </summary>
    Private Sub ButtonOpenDlFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonOpenDlFolder.Click
        Try
            Dim startInfo As New ProcessStartInfo ' Create new ProcessStartInfo object.
            startInfo.FileName = "explorer.exe"

            startInfo.Arguments = ModuleMain.CalbeliaClient.GetPathDownloadedFiles
            Process.Start(startInfo) ' Run the program with the ProcessStartInfo object.
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonResendRequest_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonResendRequest.Click
        ModuleMain.CalbeliaClient.ResendPendingRequestBlock(PeerID)
    End Sub

    ''' <summary>
    ''' Asks once, then aborts every download from this peer and redraws.
    ''' </summary>
    Private Sub ButtonRemoveAllDownload_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonRemoveAllDownload.Click
        If MessageBox.Show("", "Do you really want to delete ALL downloads in queue?", MessageBoxButton.YesNo, Me) = MessageBoxResult.Yes Then
            ModuleMain.CalbeliaClient.AbortAllDownloads(PeerID)
            RefreshUI()
        End If
    End Sub

    Private Sub ButtonRequestFileList_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonRequestFileList.Click
        ModuleMain.CalbeliaClient.RefreshFileListAsync(PeerID, True)
    End Sub

#Region "Gestione Delegate"

    ''' <summary>
    ''' Delegate types used to pass handler methods to Dispatcher.Invoke; each one's parameter list
    ''' must match the method it is given.
    ''' </summary>
    Private Delegate Sub BlackBoardDownloadJobChangedHandlerDelegate()
    Private Delegate Sub BlackBoardDownloadJobRemovedHandlerDelegate(ByRef JobInvolved As P2PJobItemFileDownload)
    Private Delegate Sub BlackBoardInfoJobAddedHandlerDelegate(ByRef JobInvolved As P2PJobItemInfoRequest)
    Private Delegate Sub BlackBoardInfoJobRemovedHandlerDelegate(ByRef JobInvolved As P2PJobItemInfoRequest)
    Private Delegate Sub BlackBoardUploadJobAddedHandlerDelegate(ByRef JobInvolved As P2PJobItemBlockRequest)
    Private Delegate Sub BlackBoardUploadJobRemovedHandlerDelegate(ByRef JobInvolved As P2PJobItemBlockRequest)
    Private Delegate Sub HandleDownloadCompletedHandlerDelegate(ByVal PeerId As String)
    Private Delegate Sub HandleRefreshDownloadListDelegate(ByVal PeerID As String, ByVal FileList As SortedList(Of String, FileListItem))
    Private Delegate Sub HandleRefreshDownloadProgressBarDelegate(ByVal PeerId As String, ByVal status As String)
    Private Delegate Sub HandleRefreshUploadProgressBarDelegate()
    Private Delegate Sub InfoSendStartedHandlerDelegate(ByRef JobInfo As P2PJobItemInfoRequest)

#End Region

End Class

' Lets the user pick files and folders for one peer, in either shared or download mode, by linking
' a path breadcrumb (ActualPath) to a file explorer (mFileExplorer). Init must run first: it
' stores the peer ID, routes breadcrumb path changes to the explorer's refresh for that mode, and
' loads either the peer's shared list with the drives or the download list. Ticking a file in
' shared mode updates FileListManager, while in download mode it only edits the explorer's own
' selection. Folder ticks are passed to the host as events, and explorer navigation moves the
' breadcrumb.
Imports fenrara

Public Class UserControlFileBrowser
#Region "GENERAL"
    ''' <summary>
    ''' Set by Init and reused by ReloadShareList and by the shared-mode tick handler for every
    ''' FileListManager call.
    ''' </summary>
    Private peerID As String

#Region "EVENTI"
    Event ShareEntireFolder(ByVal SelectedFolder As String)
    Event RemoveEntireFolder(ByVal SelectedFolder As String)
#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Becomes True on any shared-mode file tick or any folder tick, and nothing in this class sets
    ''' it back to False.
    ''' </summary>
    Private _isUploadListModified As Boolean = False
    Public ReadOnly Property IsUploadListModified As Boolean
        Get
            Return _isUploadListModified
        End Get
    End Property

    Private Sub VoidFunct()


    End Sub


    Public Delegate Sub EmptyDelegate()
    ''' <summary>
    ''' Each call adds another PathChanged handler, so calling Init again makes each breadcrumb
    ''' change refresh the explorer once per call.
    ''' </summary>
    Public Sub Init(ByVal _peerID As String, ByVal TypeOfList As ListType)
        peerID = _peerID

        ' A ListType other than these two attaches no handler and leaves the explorer unloaded.
        If TypeOfList = ListType.SharedItems Then
            AddHandler ActualPath.PathChanged, AddressOf Path_PathChanged

            mFileExplorer.ListType = TypeOfList
            mFileExplorer.SelectedFileList = FileListManager.GetShareFileList(peerID, ListType.SharedItems)

            Me.mFileExplorer.LoadDrivesList()
        ElseIf TypeOfList = ListType.DownloadableItems Then
            AddHandler Me.ActualPath.PathChanged, AddressOf Path_DownloadPathChanged

            Me.mFileExplorer.ListType = TypeOfList
            Me.mFileExplorer.CreateDownloadList(peerID)
        End If



    End Sub

    Private Sub Path_DownloadPathChanged(ByVal NewPath As String)
        Me.mFileExplorer.RefreshDownloadPath(NewPath)
    End Sub

#End Region

    ''' <summary>
    ''' Replaces the explorer's selection with the list FileListManager now holds for this peer, so
    ''' peerID must already be set by Init.
    ''' </summary>
    Public Sub ReloadShareList()
        Me.mFileExplorer.SelectedFileList = FileListManager.GetShareFileList(peerID, ListType.SharedItems)
    End Sub

    Private Sub RefreshUI()
        Init(peerID, ListType.SharedItems)
    End Sub

    Private Sub Path_PathChanged(ByVal NewPath As String)
        mFileExplorer.RefreshPath(NewPath)
    End Sub

    ''' <summary>
    ''' Only marks the list as modified and notifies the host, which does the sharing or removal of
    ''' the folder's contents.
    ''' </summary>
    Private Sub mFileExplorer_FolderSelectionChanged(ByVal item As FileSystemItem) Handles mFileExplorer.FolderSelectionChanged
        _isUploadListModified = True
        If item.Selected = True Then
            RaiseEvent ShareEntireFolder(item.ItemPathName)
        Else
            RaiseEvent RemoveEntireFolder(item.ItemPathName)
        End If
    End Sub

    ''' <summary>
    ''' The CurrentPath setter only rebuilds the breadcrumb and raises no PathChanged, so this does
    ''' not loop back into the explorer's refresh.
    ''' </summary>
    Private Sub mFileExplorer_SelectionChanged(ByVal itemSelected As FileSystemItem) Handles mFileExplorer.SelectionChanged
        Me.ActualPath.CurrentPath = itemSelected.ItemPathName
    End Sub

    ''' <summary>
    ''' Shared mode saves the change through FileListManager right away, while download mode changes
    ''' only the explorer's in-memory SelectedFileList.
    ''' </summary>
    Private Sub mFileExplorer_ItemSelected(ByVal itemSelected As FileSystemItem) Handles mFileExplorer.ItemSelected
        Try
            If mFileExplorer.ListType = ListType.SharedItems Then

                Dim newShare As FileListItem
                newShare.FileName = itemSelected.ItemName
                newShare.FileNameAndPath = itemSelected.ItemPathName
                newShare.FileSize = itemSelected.SizeValue
                If itemSelected.Selected = True Then
                    FileListManager.AddShareToFileList(peerID, newShare, ListType.SharedItems)
                Else
                    FileListManager.RemoveShareFromFileList(peerID, newShare, ListType.SharedItems)
                End If
                _isUploadListModified = True
            Else
                Dim item As FileListItem
                item.FileName = itemSelected.ItemName
                item.FileNameAndPath = itemSelected.ItemPathName
                item.FileSize = itemSelected.SizeValue
                If itemSelected.Selected Then
                    ' The Contains checks keep the same item from being added twice and skip
                    ' Remove when the item is absent.
                    If mFileExplorer.SelectedFileList.Contains(item) = False Then
                        mFileExplorer.SelectedFileList.Add(item)
                    End If
                Else
                    If mFileExplorer.SelectedFileList.Contains(item) = True Then
                        mFileExplorer.SelectedFileList.Remove(item)
                    End If
                End If
                ' The list is changed in place, so the explorer is asked to redraw its selection
                ' afterwards.
                mFileExplorer.RefreshSelectedCollection()
            End If
        Catch ex As Exception
            ' Any failure while toggling is shown in a message box owned by the window that hosts
            ' this control, instead of going back to the explorer.
            MessageBox.Show("", ex.Message, System.Windows.MessageBoxButton.OK, System.Windows.Window.GetWindow(Me))
        End Try

    End Sub

End Class

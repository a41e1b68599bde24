Imports fenrara

''' <summary>
''' Lists the drives, folders and files of this computer (RefreshPath) or the peer's list as a tree
''' of folders built from its "\" separated paths (RefreshDownloadPath), each row with a check box.
''' A double click on a folder opens it.
''' </summary>
Public Class FileExplorer

    Public Event ItemSelected(ByVal item As FileSystemItem)
    Public Event FolderSelectionChanged(ByVal item As FileSystemItem)
    Public Event SelectionChanged(ByVal item As FileSystemItem)

    Public Property ListType As ListType

    Private peerFiles As New List(Of FileListItem)
    Private _SelectedFileList As New List(Of FileListItem)

    ''' <summary>
    ''' The files whose check box is marked. Nothing (a peer with no saved list) counts as empty.
    ''' </summary>
    Public Property SelectedFileList As List(Of FileListItem)
        Get
            Return _SelectedFileList
        End Get
        Set(ByVal value As List(Of FileListItem))
            If value Is Nothing Then value = New List(Of FileListItem)
            _SelectedFileList = value
            RefreshSelectedCollection()
        End Set
    End Property

    Public Sub LoadDrivesList()
        Dim list As New List(Of FileSystemItem)
        For Each drive As String In IO.Directory.GetLogicalDrives()
            list.Add(New FileSystemItem With {.ItemName = drive, .ItemPathName = drive, .IsFolder = True})
        Next
        ShowItems(list)
        RaiseEvent SelectionChanged(New FileSystemItem With {.ItemPathName = String.Empty})
    End Sub

    ''' <summary>
    ''' An empty path lists the drives; any other is a folder path ending with "\".
    ''' </summary>
    Public Sub RefreshPath(ByVal folderPath As String)
        If folderPath = String.Empty Then
            LoadDrivesList()
            Exit Sub
        End If
        Dim list As New List(Of FileSystemItem)
        Try
            For Each folder As String In IO.Directory.GetDirectories(folderPath)
                list.Add(New FileSystemItem With {.ItemName = IO.Path.GetFileName(folder), .ItemPathName = folder & "\", .IsFolder = True})
            Next
            For Each file As String In IO.Directory.GetFiles(folderPath)
                list.Add(New FileSystemItem With {.ItemName = IO.Path.GetFileName(file), .ItemPathName = file, .SizeValue = New IO.FileInfo(file).Length})
            Next
        Catch ex As Exception
            ' A folder that cannot be read shows what was read before the error.
        End Try
        ShowItems(list)
    End Sub

    Public Sub CreateDownloadList(ByVal peerID As String)
        peerFiles = FileListManager.GetShareFileList(peerID, fenrara.ListType.DownloadableItems)
        If peerFiles Is Nothing Then peerFiles = New List(Of FileListItem)
        RefreshDownloadPath(String.Empty)
        RaiseEvent SelectionChanged(New FileSystemItem With {.ItemPathName = String.Empty})
    End Sub

    ''' <summary>
    ''' Shows the folders and files of the peer's list directly under folderPath. Example: under
    ''' "C:\a\", the file "C:\a\b\c.txt" gives the folder "b" (path "C:\a\b\").
    ''' </summary>
    Public Sub RefreshDownloadPath(ByVal folderPath As String)
        Dim list As New List(Of FileSystemItem)
        Dim folders As New List(Of String)
        For Each f As FileListItem In peerFiles
            If f.FileNameAndPath IsNot Nothing AndAlso f.FileNameAndPath.StartsWith(folderPath, StringComparison.OrdinalIgnoreCase) Then
                Dim rest As String = f.FileNameAndPath.Substring(folderPath.Length)
                Dim cut As Integer = rest.IndexOf("\"c)
                If cut < 0 Then
                    list.Add(New FileSystemItem With {.ItemName = rest, .ItemPathName = f.FileNameAndPath, .SizeValue = f.FileSize})
                ElseIf Not folders.Contains(rest.Substring(0, cut)) Then
                    ' Folders come first, in the order met.
                    folders.Add(rest.Substring(0, cut))
                    list.Insert(folders.Count - 1, New FileSystemItem With {.ItemName = rest.Substring(0, cut), .ItemPathName = folderPath & rest.Substring(0, cut + 1), .IsFolder = True, .Checkable = False})
                End If
            End If
        Next
        ShowItems(list)
    End Sub

    ''' <summary>
    ''' A file is checked when it is in SelectedFileList, a folder when something below it is.
    ''' </summary>
    Public Sub RefreshSelectedCollection()
        For Each item As FileSystemItem In ListBoxItems.Items
            item.Selected = Listed(item.ItemPathName, item.IsFolder)
        Next
    End Sub

    Private Function Listed(ByVal itemPath As String, ByVal below As Boolean) As Boolean
        Return SelectedFileList.Exists(Function(f) f.FileNameAndPath IsNot Nothing AndAlso
            If(below, f.FileNameAndPath.StartsWith(itemPath, StringComparison.OrdinalIgnoreCase), f.FileNameAndPath.Equals(itemPath, StringComparison.OrdinalIgnoreCase)))
    End Function

    Private Sub ShowItems(ByVal list As List(Of FileSystemItem))
        ListBoxItems.ItemsSource = list
        RefreshSelectedCollection()
    End Sub

    Private Sub CheckBox_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim item As FileSystemItem = sender.DataContext
        If item.IsFolder Then
            RaiseEvent FolderSelectionChanged(item)
        Else
            RaiseEvent ItemSelected(item)
            ' The check marks come from SelectedFileList, so it follows the change (in download
            ' mode the browser has made it already).
            If Not item.Selected Then
                SelectedFileList.RemoveAll(Function(f) item.ItemPathName.Equals(f.FileNameAndPath, StringComparison.OrdinalIgnoreCase))
            ElseIf Not Listed(item.ItemPathName, False) Then
                SelectedFileList.Add(New FileListItem With {.FileName = item.ItemName, .FileNameAndPath = item.ItemPathName, .FileSize = item.SizeValue})
            End If
        End If
        RefreshSelectedCollection()
    End Sub

    Private Sub ListBoxItems_MouseDoubleClick() Handles ListBoxItems.MouseDoubleClick
        Dim item As FileSystemItem = TryCast(ListBoxItems.SelectedItem, FileSystemItem)
        If item Is Nothing OrElse Not item.IsFolder Then Exit Sub
        If Me.ListType = fenrara.ListType.SharedItems Then
            RefreshPath(item.ItemPathName)
        Else
            RefreshDownloadPath(item.ItemPathName)
        End If
        RaiseEvent SelectionChanged(item)
    End Sub

End Class

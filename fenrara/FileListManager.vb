Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The file lists kept per peer: the files shared with that peer (SharedItems) and the files that
''' peer offers (DownloadableItems). One XML file per peer, upper-cased, and list type.
''' </summary>
Public Class FileListManager

    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(List(Of FileListItem)))

    Private Shared Function GetFileName(ByVal peer As String, ByVal type As ListType) As String
        Return Constants.PATHFILELIST & peer.ToUpper & "_" & type.ToString & ".xml"
    End Function

    ''' <summary>
    ''' Nothing when no list of that type is kept for the peer.
    ''' </summary>
    Public Shared Function GetShareFileList(ByVal peer As String, ByVal type As ListType) As List(Of FileListItem)
        Try
            If Not File.Exists(GetFileName(peer, type)) Then Return Nothing
            Using reader As New StreamReader(GetFileName(peer, type))
                Return DirectCast(Serializer.Deserialize(reader), List(Of FileListItem))
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Sub SaveShareFileList(ByVal peer As String, ByVal list As List(Of FileListItem), ByVal type As ListType)
        Using writer As New StreamWriter(GetFileName(peer, type))
            Serializer.Serialize(writer, list)
        End Using
    End Sub

    Public Shared Sub AddShareToFileList(ByVal peer As String, ByVal item As FileListItem, ByVal type As ListType)
        Dim list As List(Of FileListItem) = GetShareFileList(peer, type)
        If list Is Nothing Then list = New List(Of FileListItem)
        AddShareToFileList(peer, item, list)
        SaveShareFileList(peer, list, type)
    End Sub

    ''' <summary>
    ''' Adds to the given list only; a file already there (same FileNameAndPath) is not added twice.
    ''' </summary>
    Public Shared Sub AddShareToFileList(ByVal peer As String, ByVal item As FileListItem, ByVal list As List(Of FileListItem))
        If Not list.Exists(Function(f As FileListItem) f.FileNameAndPath = item.FileNameAndPath) Then list.Add(item)
    End Sub

    Public Shared Sub RemoveShareFromFileList(ByVal peer As String, ByVal item As FileListItem, ByVal type As ListType)
        Dim list As List(Of FileListItem) = GetShareFileList(peer, type)
        If list Is Nothing Then Exit Sub
        list.RemoveAll(Function(f As FileListItem) f.FileNameAndPath = item.FileNameAndPath)
        SaveShareFileList(peer, list, type)
    End Sub

    ''' <summary>
    ''' Removes every file under the folder, subfolders included.
    ''' </summary>
    Public Shared Sub RemoveAllShareInFolder(ByVal peer As String, ByVal folder As String, ByVal type As ListType)
        Dim list As List(Of FileListItem) = GetShareFileList(peer, type)
        If list Is Nothing Then Exit Sub
        Dim prefix As String = folder.TrimEnd("\"c, "/"c)
        list.RemoveAll(Function(f As FileListItem) f.FileNameAndPath.StartsWith(prefix & "\") OrElse f.FileNameAndPath.StartsWith(prefix & "/"))
        SaveShareFileList(peer, list, type)
    End Sub

End Class

' Observable list of peers. Sort reorders it in place by PeerItem.CompareTo through Move calls,
' and GetItem finds a peer by name ignoring case, or returns Nothing.
Imports System.Collections.ObjectModel


Public Class SortablePeersObservableCollection
    Inherits ObservableCollection(Of PeerItem)
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Sort()
        Try
            Dim sortableList As List(Of PeerItem) = New List(Of PeerItem)(Items)
            sortableList.Sort()
            For Each peer As PeerItem In sortableList
                Move(IndexOf(peer), sortableList.IndexOf(peer))
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetItem(ByVal peerId As String) As PeerItem
        Try
            Dim found As PeerItem = Nothing
            For Each peer As PeerItem In Me
                ' A peer whose name is Nothing throws here, so the catch returns Nothing even if a
                ' later peer would match.
                If peer.PeerName.ToUpper() = peerId.ToUpper() Then
                    found = peer
                    Exit For
                End If
            Next
            Return found
        Catch
            Return Nothing
        End Try
    End Function

End Class

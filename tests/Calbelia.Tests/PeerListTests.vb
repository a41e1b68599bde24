Imports Calbelia
Imports Xunit

''' <summary>
''' The rules the windows rest on: the order of the peer list and of the download queue, finding a
''' peer whatever the case of its name, and what each peer state allows.
''' </summary>
Public Class PeerListTests

    ''' <summary>
    ''' Builds a PeerItem with the given name, with its state set through the Status property.
    ''' </summary>
    Private Shared Function Peer(ByVal name As String, ByVal status As PeerItem.PeerState) As PeerItem
        Return New PeerItem(name) With {.Status = status}
    End Function

    <Fact>
    Public Sub PeersSortDownloadingAuthorizedWaitingBlockedThenByName()
        ' "d" is added before "c". After sorting, "c" comes first, which shows that peers in the
        ' same state are ordered by name.
        Dim list As New SortablePeersObservableCollection From {Peer("a", PeerItem.PeerState.BLOCKED), Peer("b", PeerItem.PeerState.WAITINGAUTH), Peer("d", PeerItem.PeerState.AUTHORIZED), Peer("c", PeerItem.PeerState.AUTHORIZED), Peer("z", PeerItem.PeerState.DOWNLOADING)}
        list.Sort()
        Assert.Equal({"z", "c", "d", "b", "a"}, list.Select(Function(p As PeerItem) p.PeerName))
    End Sub

    <Fact>
    Public Sub PeerIsFoundWhateverTheCaseOfItsName()
        ' GetItem matches names whatever their case and returns Nothing for a name not in the
        ' list.
        Dim list As New SortablePeersObservableCollection From {Peer("alice@localhost", PeerItem.PeerState.AUTHORIZED)}
        Assert.Same(list(0), list.GetItem("ALICE@LOCALHOST"))
        Assert.Null(list.GetItem("bob@localhost"))
    End Sub

    <Fact>
    Public Sub StateDecidesWhatThePeerMenuAllows()
        ' Each array holds the three menu flags for one state. A waiting peer can get the request
        ' again and be blocked. A blocked peer allows none of the three. An authorized peer allows
        ' blocking and the detail action.
        Dim item As PeerItem = Peer("p", PeerItem.PeerState.WAITINGAUTH)
        Assert.Equal({True, True, False}, {item.MenuResendRequestEnabled, item.MenuBlockPeerEnabled, item.DetailActionEnabled})
        item.Status = PeerItem.PeerState.BLOCKED
        Assert.Equal({False, False, False}, {item.MenuResendRequestEnabled, item.MenuBlockPeerEnabled, item.DetailActionEnabled})
        item.Status = PeerItem.PeerState.AUTHORIZED
        Assert.Equal({False, True, True}, {item.MenuResendRequestEnabled, item.MenuBlockPeerEnabled, item.DetailActionEnabled})
    End Sub

    <Fact>
    Public Sub ActiveDownloadSortsBeforeQueuedOnes()
        ' An unlocked download sorts before a locked one, whichever side of CompareTo it is on.
        ' Two locked downloads still compare unequal, with queued before queuedToo.
        Dim active As New fenrara.P2PJobItemFileDownload("P", "b", "1")
        Dim queued As New fenrara.P2PJobItemFileDownload("P", "a", "2") With {.Locked = True}
        Dim queuedToo As New fenrara.P2PJobItemFileDownload("P", "c", "3") With {.Locked = True}
        Assert.True(active.CompareTo(queued) < 0)
        Assert.True(queued.CompareTo(active) > 0)
        Assert.True(queued.CompareTo(queuedToo) < 0)
    End Sub

End Class

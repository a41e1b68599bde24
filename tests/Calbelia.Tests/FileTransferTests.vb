Imports System.IO
Imports Xunit

''' <summary>
''' File lists, downloads and uploads between two authorized clients over the local mail servers.
''' Bob shares a file smaller than a block and one of four blocks (three whole and a short last).
''' </summary>
Public Class FileTransferTests
    Implements IDisposable

    ''' <summary>
    ''' Not ReadOnly, because some tests stop Alice and replace her with a new client that keeps her
    ''' data.
    ''' </summary>
    Private Alice As PeerHost
    Private ReadOnly Bob As PeerHost
    ''' <summary>
    ''' Bob's identity as a peer key, used by Alice in every call that names Bob.
    ''' </summary>
    Private ReadOnly Bobs As String = PeerHost.Id("bob")
    Private ReadOnly SmallFile As String
    Private ReadOnly BigFile As String

    ''' <summary>
    ''' Each test starts from empty mailboxes, two running and mutually authorized clients, and
    ''' Bob's two files shared with Alice. The big file is 3 × DEFAULTBLOCKSIZE + 1000 bytes, so it
    ''' has four blocks, the last one of 1000 bytes; that is why the status strings have four
    ''' characters.
    ''' </summary>
    Public Sub New()
        PeerHost.EmptyMailboxes()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "calbelia-bob")
        Directory.CreateDirectory(folder)
        SmallFile = WriteRandomFile(Path.Combine(folder, "small.txt"), 1000)
        BigFile = WriteRandomFile(Path.Combine(folder, "big.bin"), 3 * fenrara.Constants.DEFAULTBLOCKSIZE + 1000)
        Alice = PeerHost.Create("alice")
        Bob = PeerHost.Create("bob")
        Alice.Start("alice")
        Bob.Start("bob")
        PeerHost.Authorize(Alice, "alice", Bob, "bob")
        Bob.Share(PeerHost.Id("alice"), SmallFile)
        Bob.Share(PeerHost.Id("alice"), BigFile)
    End Sub

    ''' <summary>
    ''' Runs after every test, so the clients' loops never outlive their test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Alice.Stop()
        Bob.Stop()
    End Sub

    Private Shared Function WriteRandomFile(ByVal name As String, ByVal size As Long) As String
        Dim data(CInt(size) - 1) As Byte
        ' The Random is unseeded, so contents differ on every run. Each download is checked
        ' against the source file itself.
        Call New Random().NextBytes(data)
        File.WriteAllBytes(name, data)
        Return name
    End Function

    ''' <summary>
    ''' Where a download of the file lands: its path kept under Alice's download folder.
    ''' </summary>
    Private Function Downloaded(ByVal file As String) As String
        ' The path is appended without its leading "/". For example, /tmp/calbelia-bob/big.bin
        ' maps to PathDownload & "tmp/calbelia-bob/big.bin", so PathDownload must already end in a
        ' separator.
        Return CStr(Alice.Get("PathDownload")) & file.TrimStart("/"c)
    End Function

    <Fact>
    Public Sub FileListReachesPeerAskedOrNot()
        ' The first request returns True and brings both files. Asking again returns False, yet a
        ' list that Bob pushes unasked with ForceSendFileList is still taken, and the count rises
        ' to 3.
        Assert.True(CBool(Alice.Call("RefreshFileListAsync", Bobs, False)))
        Assert.True(Alice.WaitFor("RemoteFileListUpdated:" & Bobs & ":2"))
        Assert.Equal({SmallFile, BigFile}, Alice.RemoteFiles(Bobs))
        Assert.False(CBool(Alice.Call("RefreshFileListAsync", Bobs, False)))
        Bob.Share(PeerHost.Id("alice"), WriteRandomFile(SmallFile & ".copy", 10))
        Bob.Call("ForceSendFileList", PeerHost.Id("alice"))
        Assert.True(Alice.WaitFor("RemoteFileListUpdated:" & Bobs & ":3"))
    End Sub

    <Fact>
    Public Sub SecondDownloadWaitsLockedAndBothLandEqual()
        ' Only one download runs per peer. The second waits locked (status starting with "L")
        ' until the first job is gone, which is signalled by a status of Nothing.
        Alice.Call("StartFileDownload", Bobs, BigFile, True)
        Alice.Call("StartFileDownload", Bobs, SmallFile, True)
        Assert.StartsWith("L", Alice.DownloadStatus(Bobs, SmallFile))
        Assert.True(PeerHost.WaitUntil(Function() Alice.DownloadStatus(Bobs, BigFile) Is Nothing, 120))
        Assert.Equal(File.ReadAllBytes(BigFile), File.ReadAllBytes(Downloaded(BigFile)))
        Assert.True(PeerHost.WaitUntil(Function() Alice.DownloadStatus(Bobs, SmallFile) Is Nothing))
        Assert.Equal(File.ReadAllBytes(SmallFile), File.ReadAllBytes(Downloaded(SmallFile)))
    End Sub

    ''' <summary>
    ''' Bob downloads a two-block file from Alice meanwhile. Alice's file loop is paused from the
    ''' moment her first download has asked all its blocks until her upload loop, sending Bob a
    ''' block after that download finished, has removed it: the second must still start.
    ''' </summary>
    <Fact>
    Public Sub QueueMovesOnWhenUploadLoopRemovesFinishedDownload()
        ' The file has two blocks, so Bob's download makes two upload requests at Alice. They are
        ' held by her paused upload loop until the big download has finished, and are only then
        ' served, removing that finished download.
        Dim alicesFile As String = WriteRandomFile(Path.Combine(Path.GetTempPath(), "calbelia-alice.bin"), fenrara.Constants.DEFAULTBLOCKSIZE + 1000)
        Alice.Share(Bobs, alicesFile)
        Alice.Call("SetPauseUploadRequestCheck", True)
        Bob.Call("SetPauseUploadRequestCheck", True)
        Bob.Call("StartFileDownload", PeerHost.Id("alice"), alicesFile, True)
        Alice.Call("StartFileDownload", Bobs, BigFile, True)
        Alice.Call("StartFileDownload", Bobs, SmallFile, True)
        Assert.True(PeerHost.WaitUntil(Function() Alice.DownloadStatus(Bobs, BigFile) = "9999"))
        ' The file loop is paused only after all four blocks are asked ("9999"), so the queue can
        ' move on only through the upload loop.
        Alice.Call("SetPauseFileCheck", True)
        Assert.True(PeerHost.WaitUntil(Function() Alice.UploadRequests(alicesFile) = 2))
        Bob.Call("SetPauseUploadRequestCheck", False)
        Assert.True(PeerHost.WaitUntil(Function() File.Exists(Downloaded(BigFile)), 120))
        Alice.Call("SetPauseUploadRequestCheck", False)
        Assert.True(PeerHost.WaitUntil(Function() Alice.UploadRequests(alicesFile) < 2))
        Alice.Call("SetPauseFileCheck", False)
        Assert.True(PeerHost.WaitUntil(Function() Alice.DownloadStatus(Bobs, SmallFile) Is Nothing))
        Assert.Equal(File.ReadAllBytes(BigFile), File.ReadAllBytes(Downloaded(BigFile)))
        Assert.Equal(File.ReadAllBytes(SmallFile), File.ReadAllBytes(Downloaded(SmallFile)))
    End Sub

    <Fact>
    Public Sub AbortDeletesPartialFileAndPeersRequests()
        ' With Bob's upload loop paused, all four requests stay queued at Bob. The abort must
        ' remove Alice's job and her temporary files, and must make Bob drop the requests.
        Bob.Call("SetPauseUploadRequestCheck", True)
        Alice.Call("StartFileDownload", Bobs, BigFile, True)
        Assert.True(PeerHost.WaitUntil(Function() Bob.UploadRequests(BigFile) = 4))
        Assert.Equal("9999", Alice.DownloadStatus(Bobs, BigFile))
        Alice.Call("AbortFileDownload", Bobs, BigFile)
        Assert.Null(Alice.DownloadStatus(Bobs, BigFile))
        Assert.Empty(Directory.GetFiles(CStr(Alice.Call("GetPathTempDownloadedFiles"))))
        Assert.True(PeerHost.WaitUntil(Function() Bob.UploadRequests(BigFile) = 0))
    End Sub

    <Fact>
    Public Sub UserStartsQueuedDownloadNow()
        ' Stopping the running download and unlocking the queued one lets the small file run at
        ' once, while the big one goes back to locked.
        Alice.Call("StartFileDownload", Bobs, BigFile, True)
        Alice.Call("StartFileDownload", Bobs, SmallFile, True)
        Alice.Call("StopFileDownload", Bobs, BigFile)
        Alice.Call("UnlockFileDownload", Bobs, SmallFile)
        Assert.Equal(SmallFile, Alice.Call("IsDownloadingFromPeer", Bobs))
        Assert.StartsWith("L", Alice.DownloadStatus(Bobs, BigFile))
        Assert.True(PeerHost.WaitUntil(Function() Alice.DownloadStatus(Bobs, SmallFile) Is Nothing))
        Assert.Equal(File.ReadAllBytes(SmallFile), File.ReadAllBytes(Downloaded(SmallFile)))
    End Sub

    <Fact>
    Public Sub RemoveAllDownloadsAbortsEveryFileOfPeer()
        Bob.Call("SetPauseUploadRequestCheck", True)
        Alice.Call("StartFileDownload", Bobs, BigFile, True)
        Alice.Call("StartFileDownload", Bobs, SmallFile, True)
        Assert.True(PeerHost.WaitUntil(Function() Bob.UploadRequests(BigFile) = 4))
        ' The queued download is removed along with the running one.
        Alice.Call("AbortAllDownloads", Bobs)
        Assert.Null(Alice.DownloadStatus(Bobs, BigFile))
        Assert.Null(Alice.DownloadStatus(Bobs, SmallFile))
        Assert.True(PeerHost.WaitUntil(Function() Bob.UploadRequests(BigFile) = 0))
    End Sub

    ''' <summary>
    ''' Resending makes the pending blocks needed, the next file check asks them again, and the
    ''' owner keeps one request per block.
    ''' </summary>
    <Fact>
    Public Sub ResendAsksPendingBlocksAgain()
        Bob.Call("SetPauseUploadRequestCheck", True)
        Alice.Call("StartFileDownload", Bobs, BigFile, True)
        Assert.True(PeerHost.WaitUntil(Function() Bob.UploadRequests(BigFile) = 4))
        ' With the file loop paused, the resend only turns the asked blocks back to '0'. Bob is
        ' paused so that the next request stays in his mailbox as a single message asking all four
        ' blocks again.
        Alice.Call("SetPauseFileCheck", True)
        Threading.Thread.Sleep(1500)
        Alice.Call("ResendPendingRequestBlock", Bobs)
        Assert.Equal("0000", Alice.DownloadStatus(Bobs, BigFile))
        Bob.Call("PauseClient")
        Alice.Call("SetPauseFileCheck", False)
        Assert.True(PeerHost.WaitUntil(Function() PeerHost.MessageCount("bob") = 1))
        Assert.Equal("9999", Alice.DownloadStatus(Bobs, BigFile))
        ' After Bob reads that message his upload loop stays paused. The count stays at 4, so a
        ' block asked twice gives one request.
        Bob.Call("ResumeClient")
        Bob.Call("SetPauseUploadRequestCheck", True)
        Assert.True(PeerHost.WaitUntil(Function() PeerHost.MessageCount("bob") = 0))
        Threading.Thread.Sleep(1000)
        Assert.Equal(4, Bob.UploadRequests(BigFile))
    End Sub

    <Fact>
    Public Sub QueuedDownloadResumesInNewClient()
        ' The download is saved by a client whose loops never ran. A later client with the same
        ' data picks it up and completes it.
        Alice.Stop()
        Alice = PeerHost.Create("alice", keepData:=True)
        Alice.Start("alice", startLoops:=False)
        Alice.Call("StartFileDownload", Bobs, SmallFile, True)
        Alice.Stop()
        Alice = PeerHost.Create("alice", keepData:=True)
        Alice.Start("alice")
        Assert.True(PeerHost.WaitUntil(Function() Alice.DownloadStatus(Bobs, SmallFile) Is Nothing))
        Assert.Equal(File.ReadAllBytes(SmallFile), File.ReadAllBytes(Downloaded(SmallFile)))
    End Sub

    ''' <summary>
    ''' Logging off while the job loop waits in a handler for the window: StopClient returns
    ''' within seconds and saves the download as it stands (queued again, its blocks asked).
    ''' </summary>
    <Fact>
    Public Sub StopClientDoesNotWaitForHandlerAndSavesJobs()
        Bob.Call("SetPauseUploadRequestCheck", True)
        Alice.Call("StartFileDownload", Bobs, BigFile, True)
        Assert.True(PeerHost.WaitUntil(Function() Alice.DownloadStatus(Bobs, BigFile) = "9999"))
        ' Alice's handlers are held, so refreshing the list leaves her job loop waiting inside a
        ' handler while she logs off. Stop must still return within 10 seconds, and the saved job
        ' comes back locked with its four blocks still asked.
        Alice.HoldHandlersUntilStopped()
        Alice.Call("RefreshFileListAsync", Bobs, False)
        Assert.True(Alice.WaitFor("RemoteFileListUpdated:" & Bobs & ":2"))
        Alice.Call("StopFileDownload", Bobs, BigFile)
        Dim started As Date = Now
        Alice.Stop()
        Assert.InRange((Now - started).TotalSeconds, 0, 10)
        Alice = PeerHost.Create("alice", keepData:=True)
        Alice.Start("alice", startLoops:=False)
        Assert.Equal("L9999", Alice.DownloadStatus(Bobs, BigFile))
    End Sub

End Class

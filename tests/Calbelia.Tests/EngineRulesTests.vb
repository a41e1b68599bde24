Imports System.IO
Imports fenrara
Imports Xunit

''' <summary>
''' The rules the transfers rest on: blocks, block status, file lists and saved jobs.
''' </summary>
Public Class EngineRulesTests

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "calbelia-rules")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the pending-jobs folder is emptied before
    ''' every test. Without this, jobs saved by an earlier test would come back in
    ''' LoadPendingJobsFromFile and break the count of 2 in SavedJobsComeBackFromPendingJobs.
    ''' </summary>
    Public Sub New()
        Constants.Init("rules@test", Path.Combine(Folder, "Downloaded"))
        For Each saved As String In Directory.GetFiles(Constants.PATHPENDINGJOBS)
            File.Delete(saved)
        Next
    End Sub

    Private Function WriteFile(ByVal name As String, ByVal size As Integer) As String
        Dim data(size - 1) As Byte
        ' Random is seeded with the size, so a given name and size always give the same bytes. The
        ' two tests that write a.bin with 2500 bytes therefore produce identical files.
        Call New Random(size).NextBytes(data)
        File.WriteAllBytes(Path.Combine(Folder, name), data)
        Return Path.Combine(Folder, name)
    End Function

    <Fact>
    Public Sub FileIsSplitInNumberedBlocksWithShortLastBlock()
        ' With 2500 bytes and 1000-byte blocks there are 3 blocks: two whole ones and a last one
        ' of 2500 - 2000 = 500 bytes. GetBlockAndMD5 adds the 16 bytes of an MD5 hash, giving
        ' 1016, while GetBlock returns the bare data. Blocks are numbered from 1, and 0 or 4 give
        ' Nothing.
        Dim reader As New FileManagerReader(WriteFile("a.bin", 2500), 1000)
        Assert.Equal(3, reader.NumberOfBlocks)
        Assert.Equal(500, reader.NumberOfBytesOfLastBlock)
        Assert.Equal(1016, reader.GetBlockAndMD5(1).Length)
        Assert.Equal(500, reader.GetBlock(3).Length)
        Assert.Null(reader.GetBlock(0))
        Assert.Null(reader.GetBlock(4))
        reader.FinalizeRead()
        ' An 800-byte file is smaller than the 1000-byte block, so it is one block. This is the
        ' case in which SendInfo answers INFOANDDATARECEIVED with the whole file.
        Dim small As New FileManagerReader(WriteFile("b.bin", 800), 1000)
        Assert.True(small.IsFileSmallerThanAttachment)
        Assert.Equal(1, small.NumberOfBlocks)
        small.FinalizeRead()
        Assert.Throws(Of FileNotFoundException)(Function() New FileManagerReader(Path.Combine(Folder, "missing.bin"), 1000))
    End Sub

    ''' <summary>
    ''' Builds a block as the owner would send it, with info matching the 2500-byte file (3 blocks,
    ''' last one 500). The subject and body are Nothing because only the properties are read.
    ''' </summary>
    Private Shared Function Block(ByVal number As Integer, ByVal data() As Byte) As P2PJobItemBlockReceived
        Return New P2PJobItemBlockReceived("OWNER", Nothing, Nothing) With {.FilePathName = "C:\docs\a.bin", .FileSize = 2500, .TotalBlocks = 3, .LastBlockSize = 500, .BlockNumber = number, .Attachment = data}
    End Function

    ''' <summary>
    ''' A block whose MD5 does not match stays needed; when every block is in, the file lands under
    ''' the download folder with the owner's path and the job is removed.
    ''' </summary>
    <Fact>
    Public Sub BadBlockStaysNeededAndLastBlockCompletes()
        Dim source As String = WriteFile("a.bin", 2500)
        Dim reader As New FileManagerReader(source, 1000)
        ' With MantainPath the owner's path is kept below the download folder: C:\docs\a.bin lands
        ' at PATHDOWNLOAD\C\docs\a.bin, as checked at the end of the test.
        Dim download As New P2PJobItemFileDownload("OWNER", "C:\docs\a.bin", Nothing) With {.MantainPath = True}
        Dim completed As String = Nothing
        AddHandler download.DownloadCompleted, Sub(peer As String) completed = peer
        Dim corrupted() As Byte = reader.GetBlockAndMD5(2)
        ' Flipping the lowest bit of the first byte makes the data disagree with its MD5. The
        ' block is refused, and the status keeps one '0' per block, block 1 first.
        corrupted(0) = CByte(corrupted(0) Xor 1)
        download.AddBlock(Block(2, corrupted))
        Assert.Equal("000", download.ReceivedBlockStatus)
        ' Blocks may arrive in any order. After blocks 2 and 1 the status is "110", and Status
        ' reports 200 / 3 = 66.7 % formatted with one decimal.
        download.AddBlock(Block(2, reader.GetBlockAndMD5(2)))
        download.AddBlock(Block(1, reader.GetBlockAndMD5(1)))
        Assert.Equal("110", download.ReceivedBlockStatus)
        Assert.Equal("2/3 blocks (" & (200 / 3).ToString("0.0") & " %)", download.Status)
        Assert.Null(completed)
        ' The last missing block completes the file. DownloadCompleted is raised with the owner's
        ' name, and the job is marked ToRemove.
        download.AddBlock(Block(3, reader.GetBlockAndMD5(3)))
        reader.FinalizeRead()
        Assert.Equal("OWNER", completed)
        Assert.True(download.ToRemove)
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(Path.Combine(Constants.PATHDOWNLOAD, "C", "docs", "a.bin")))
    End Sub

    ''' <summary>
    ''' Requested blocks turn 9; CleanBlockPending makes them needed again only once the interval
    ''' has passed, CleanSequenceBlockPending at once.
    ''' </summary>
    <Fact>
    Public Sub PendingBlocksAreNeededAgainAfterInterval()
        Dim download As New P2PJobItemFileDownload("BOB@LOCALHOST", "/tmp/x.bin", Nothing)
        ' The values describe the same 2500-byte file: size 2500, last block 500, total 3 blocks.
        download.LoadInfo(2500, 500, 3)
        ' The connection settings are plain port 25 with no SSL and no authentication, toward the
        ' local test mail host.
        Dim smtp As New SmtpClientSSL(PeerHost.MailHost, 25, False, False, "alice@localhost", PeerHost.Password)
        Dim sequence As String = Nothing
        ' With a limit of 2, blocks 1 and 2 are asked. The call returns 2 and writes "1;2" into
        ' sequence, and both blocks are marked '9' (asked, not yet received).
        Assert.Equal(2, download.RequestBlockSequence(smtp, "alice@localhost", 2, sequence))
        Assert.Equal("1;2", sequence)
        Assert.Equal("990", download.ReceivedBlockStatus)
        Assert.Equal(2, download.GetNumberOfBlockPending)
        ' Straight after the request the interval has not passed, so the asked blocks stay '9'.
        ' CleanSequenceBlockPending(1) then frees block 1 at once. GetBlockSequenceNeeded(5) lists
        ' the needed blocks 1 and 3 and stops at the count that exists.
        download.CleanBlockPending()
        Assert.Equal("990", download.ReceivedBlockStatus)
        download.CleanSequenceBlockPending(1)
        Assert.Equal("090", download.ReceivedBlockStatus)
        Assert.Equal("1;3", download.GetBlockSequenceNeeded(5))
        ' When the '9's were set through ReceivedBlockStatus and not by a request, the first
        ' CleanBlockPending turns them back to '0' and keeps the received '1'.
        Dim reloaded As New P2PJobItemFileDownload("BOB@LOCALHOST", "/tmp/y.bin", Nothing) With {.TotalBlocks = 3, .ReceivedBlockStatus = "919"}
        reloaded.CleanBlockPending()
        Assert.Equal("010", reloaded.ReceivedBlockStatus)
    End Sub

    ''' <summary>
    ''' The window's rows follow their jobs: a block that arrives changes the active download's
    ''' progress, its end unlocks the owner's next download (its buttons change), and pausing an
    ''' upload changes its status.
    ''' </summary>
    <Fact>
    Public Sub RowsHearOfBlocksUnlockAndPause()
        Dim reader As New FileManagerReader(WriteFile("c.bin", 2500), 1000)
        Dim board As New BlackBoardMessage()
        Dim active As New P2PJobItemFileDownload("OWNER", "C:\docs\c.bin", Nothing)
        Dim queued As New P2PJobItemFileDownload("OWNER", "C:\docs\d.bin", Nothing) With {.Locked = True}
        Dim upload As New P2PJobItemBlockRequest("PEER", "CALBELIA BLOCKREQUEST", "<Info/>")
        Dim changed As New List(Of String)
        ' Each notification is recorded as "UID.PropertyName", so the assertions can tell which
        ' row changed and which property changed.
        Dim record As ComponentModel.PropertyChangedEventHandler = Sub(sender As Object, e As ComponentModel.PropertyChangedEventArgs) changed.Add(DirectCast(sender, P2PJobItem).UID & "." & e.PropertyName)
        ' Through the classes' events: under Mono a cast to an interface of the download loads PresentationCore.
        AddHandler active.PropertyChanged, record
        AddHandler queued.PropertyChanged, record
        AddHandler upload.PropertyChanged, record
        For Each job As P2PJobItem In {active, queued, upload}
            board.AddItem(job)
        Next
        ' One block into the active download notifies only its Status and PercentageCompleted.
        ' Distinct allows a property to fire more than once.
        active.AddBlock(Block(1, reader.GetBlockAndMD5(1)))
        Assert.Equal({active.UID & ".Status", active.UID & ".PercentageCompleted"}, changed.Distinct)
        changed.Clear()
        active.AddBlock(Block(2, reader.GetBlockAndMD5(2)))
        active.AddBlock(Block(3, reader.GetBlockAndMD5(3)))
        reader.FinalizeRead()
        ' The finished download is dropped from the board first. UnlockDownloadJob then frees the
        ' owner's queued download, which notifies its Status and both button states; Subset checks
        ' that all three appear among the recorded names.
        board.RemoveItemToRemove()
        board.UnlockDownloadJob("OWNER")
        Assert.False(queued.Locked)
        Assert.Subset(New HashSet(Of String)(changed), New HashSet(Of String)({queued.UID & ".Status", queued.UID & ".ButtonStartStatus", queued.UID & ".ButtonAbortStatus"}))
        ' Locking the uploads of PEER changes the Status of its block request.
        board.LockUploadJobs("PEER")
        Assert.Contains(upload.UID & ".Status", changed)
    End Sub

    <Fact>
    Public Sub FileListKeepsOneEntryPerPathAndRemovesWholeFolders()
        ' A peer with no list gives Nothing, not an empty list, which is why IsSharedWithSender
        ' tests for Nothing.
        Assert.Null(FileListManager.GetShareFileList("nobody@test", ListType.SharedItems))
        For Each path As String In {"C:\docs\a.txt", "C:\docs\a.txt", "C:\docs\sub\b.txt", "C:\docsx\c.txt"}
            Dim item As FileListItem
            item.FileNameAndPath = path
            FileListManager.AddShareToFileList("peer@test", item, ListType.SharedItems)
        Next
        ' The duplicate path is stored once, so 3 entries remain. The peer is found whatever the
        ' case of the address, and the DownloadableItems list is kept apart from SharedItems.
        Assert.Equal(3, FileListManager.GetShareFileList("PEER@TEST", ListType.SharedItems).Count)
        Assert.Null(FileListManager.GetShareFileList("peer@test", ListType.DownloadableItems))
        ' Removing C:\docs takes a.txt and sub\b.txt but keeps C:\docsx\c.txt, so the match is on
        ' the folder, not on the text prefix.
        FileListManager.RemoveAllShareInFolder("peer@test", "C:\docs", ListType.SharedItems)
        Assert.Equal({"C:\docsx\c.txt"}, FileListManager.GetShareFileList("peer@test", ListType.SharedItems).Select(Function(f As FileListItem) f.FileNameAndPath))
    End Sub

    ''' <summary>
    ''' Saved jobs come back from the pending-jobs folder with their UID and properties.
    ''' </summary>
    <Fact>
    Public Sub SavedJobsComeBackFromPendingJobs()
        Dim board As New BlackBoardMessage()
        Dim download As New P2PJobItemFileDownload("OWNER", "C:\docs\a.bin", Nothing) With {.Locked = True, .MantainPath = True, .TotalBlocks = 4, .FileSize = 3000, .ReceivedBlockStatus = "1090", .InfoLoaded = True}
        ' The reload after AddItem shows that adding a job is enough for it to be found in the
        ' pending-jobs folder.
        board.AddItem(download)
        board.AddItem(New P2PJobItemBlockRequest("PEER", "CALBELIA BLOCKREQUEST", "<Info/>") With {.FilePathName = "/tmp/b.bin", .RequestedBlock = 3, .Paused = True})
        Dim reloaded As New BlackBoardMessage()
        reloaded.LoadPendingJobsFromFile()
        Assert.Equal(2, reloaded.ItemCount)
        Dim back As P2PJobItemFileDownload = reloaded.GetDownloadJob("OWNER", "C:\docs\a.bin")
        Assert.Equal(download.UID, back.UID)
        ' The reloaded download keeps its UID, its block status with '9's and '0's, its flags, its
        ' sizes and its FileCode.
        Assert.Equal({"1090", "True", "True", "4", "3000", download.FileCode}, {back.ReceivedBlockStatus, back.Locked.ToString, back.MantainPath.ToString, back.TotalBlocks.ToString, back.FileSize.ToString, back.FileCode})
        Dim request As P2PJobItemBlockRequest = DirectCast(reloaded.GetAllItems(GetType(P2PJobItemBlockRequest))(0), P2PJobItemBlockRequest)
        Assert.Equal({"PEER", "/tmp/b.bin", "3", "True"}, {request.From, request.FilePathName, request.RequestedBlock.ToString, request.Paused.ToString})
    End Sub

End Class

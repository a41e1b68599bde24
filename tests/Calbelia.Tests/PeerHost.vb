Imports System.IO
Imports System.Threading
Imports fenrara
Imports MailKit.Net.Pop3
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A peer of the tests: a Client in its own AppDomain (Constants and FileListManager are shared per
''' domain), pointed at the local mail servers through the program's own settings class and started
''' as StartCalbelia starts it. Its events are recorded as "Event:argument" lines.
''' </summary>
Public Class PeerHost
    Inherits MarshalByRefObject

    Public Const MailHost As String = "127.0.0.1"
    Public Const Password As String = "secret"
    Private WithEvents Peer As Client
    Private ReadOnly Events As New List(Of String)
    Public LoginErrorCode As Integer
    Private HoldHandlers As Boolean
    Private ReadOnly Stopped As New ManualResetEvent(False)

    ''' <summary>
    ''' user@localhost in a new domain; its folder is emptied first unless keepData.
    ''' </summary>
    Public Shared Function Create(ByVal user As String, Optional ByVal keepData As Boolean = False) As PeerHost
        Dim domain As AppDomain = AppDomain.CreateDomain(user & Guid.NewGuid.ToString, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim host As PeerHost = DirectCast(domain.CreateInstanceAndUnwrap(GetType(PeerHost).Assembly.FullName, GetType(PeerHost).FullName), PeerHost)
        If Not keepData Then host.DeleteData(user)
        Return host
    End Function

    Public Shared Function Id(ByVal user As String) As String
        Return (user & "@localhost").ToUpper
    End Function

    Private Sub DeleteData(ByVal user As String)
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Calbelia", Id(user))
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' True when both servers took the login. With startLoops the four checks start, the POP check
    ''' only without onDisk.
    ''' </summary>
    Public Function Start(ByVal user As String, Optional ByVal password As String = PeerHost.Password, Optional ByVal popPort As Integer = 110, Optional ByVal onDisk As Boolean = False, Optional ByVal startLoops As Boolean = True) As Boolean
        Dim settings As New Calbelia.MySettings()
        settings("SmtpServer") = MailHost
        settings("SmtpPort") = 25
        settings("PopServer") = MailHost
        settings("PopPort") = popPort
        settings("AutoOpenFolder") = False
        Peer = New Client(user & "@localhost", password, user & "@localhost", password, False, False, settings, LoginErrorCode, String.Empty, onDisk)
        Peer.LoadUIDLList()
        Peer.LoadAuthPeerList()
        Peer.LoadWaitPeerList()
        Peer.LoadBlockPeerList()
        If startLoops Then
            If Not onDisk Then Peer.StartPOPCheck()
            Peer.StartFileCheck()
            Peer.StartJobToDoCheck()
            Peer.StartUploadRequestCheck()
        End If
        Return Peer.POPOnline AndAlso Peer.SMTPOnline
    End Function

    ''' <summary>
    ''' Calls a method of the client with arguments that cross domains (strings, numbers, booleans).
    ''' </summary>
    Public Function [Call](ByVal member As String, ByVal ParamArray args() As Object) As Object
        Return CallByName(Peer, member, CallType.Method, args)
    End Function

    Public Function [Get](ByVal member As String) As Object
        Return CallByName(Peer, member, CallType.Get)
    End Function

    Public Sub Share(ByVal withPeer As String, ByVal file As String)
        Dim item As FileListItem
        item.FileName = Path.GetFileName(file)
        item.FileNameAndPath = file
        item.FileSize = New FileInfo(file).Length
        FileListManager.AddShareToFileList(withPeer, item, ListType.SharedItems)
    End Sub

    Public Function RemoteFiles(ByVal peer As String) As List(Of String)
        Dim list As List(Of FileListItem) = FileListManager.GetShareFileList(peer, ListType.DownloadableItems)
        If list Is Nothing Then Return Nothing
        Return list.Select(Function(f As FileListItem) f.FileNameAndPath).ToList
    End Function

    ''' <summary>
    ''' The download's status string, or Nothing once it has left the blackboard.
    ''' </summary>
    Public Function DownloadStatus(ByVal owner As String, ByVal file As String) As String
        Dim download As P2PJobItemFileDownload = Peer.BlackBoardJobToDo.GetDownloadJob(owner, file)
        If download Is Nothing Then Return Nothing
        Return If(download.Locked, "L", "") & download.ReceivedBlockStatus
    End Function

    Public Function UploadRequests(ByVal file As String) As Integer
        Return Peer.BlackBoardJobToDo.GetAllItems(GetType(P2PJobItemBlockRequest)).Where(Function(j As P2PJobItem) DirectCast(j, P2PJobItemBlockRequest).FilePathName = file AndAlso Not DirectCast(j, P2PJobItemBlockRequest).ToRemove).Count
    End Function

    Public Function JobCount() As Integer
        Return Peer.BlackBoardJobToDo.ItemCount
    End Function

    Public Sub [Stop]()
        If Peer IsNot Nothing Then Peer.StopClient()
        Stopped.Set()
    End Sub

    ''' <summary>
    ''' From now on the RemoteFileListUpdated handler waits until Stop has returned (30 s at most),
    ''' as a window's Dispatcher.Invoke waits for the UI thread that is logging off.
    ''' </summary>
    Public Sub HoldHandlersUntilStopped()
        HoldHandlers = True
    End Sub

    Private Sub Record(ByVal text As String)
        SyncLock Events
            Events.Add(text)
        End SyncLock
    End Sub

    Public Function HasEvent(ByVal text As String) As Boolean
        SyncLock Events
            Return Events.Contains(text)
        End SyncLock
    End Function

    ''' <summary>
    ''' Makes the two peers contacts of each other through the authorization messages.
    ''' </summary>
    Public Shared Sub Authorize(ByVal asking As PeerHost, ByVal askingUser As String, ByVal answering As PeerHost, ByVal answeringUser As String)
        asking.Call("SendAuthorizationRequest", answeringUser & "@localhost")
        answering.WaitFor("AuthorizationRequest:" & Id(askingUser))
        answering.Call("AddAuthorizedPeer", Id(askingUser))
        asking.WaitFor("PeerAdded:" & Id(answeringUser) & ":1")
    End Sub

    Public Function WaitFor(ByVal text As String, Optional ByVal seconds As Integer = 60) As Boolean
        Return WaitUntil(Function() HasEvent(text), seconds)
    End Function

    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 60) As Boolean
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Return False
            Thread.Sleep(250)
        Loop
        Return True
    End Function

    Private Sub Peer_AuthorizationRequest(ByVal PeerName As String) Handles Peer.AuthorizationRequest
        Record("AuthorizationRequest:" & PeerName)
    End Sub

    Private Sub Peer_RemoteFileListUpdated(ByVal PeerID As String, ByVal FileList As SortedList(Of String, FileListItem)) Handles Peer.RemoteFileListUpdated
        Record("RemoteFileListUpdated:" & PeerID & ":" & FileList.Count)
        If HoldHandlers Then Stopped.WaitOne(30000)
    End Sub

    Private Sub Peer_IdleTrigger() Handles Peer.IdleTrigger
        Record("IdleTrigger")
    End Sub

    Private Sub Peer_PeerAdded(ByVal PeerName As String, ByVal Status As Integer) Handles Peer.PeerAdded
        Record("PeerAdded:" & PeerName & ":" & Status)
    End Sub

    Private Sub Peer_PeerRemoved(ByVal PeerName As String) Handles Peer.PeerRemoved
        Record("PeerRemoved:" & PeerName)
    End Sub

    ''' <summary>
    ''' Deletes every message of the mailboxes, so that a test starts with none.
    ''' </summary>
    Public Shared Sub EmptyMailboxes()
        For Each user As String In {"alice", "bob"}
            Using pop As New Pop3Client()
                pop.Connect(MailHost, 110, False)
                pop.Authenticate(user, Password)
                If pop.Count > 0 Then pop.DeleteMessages(0, pop.Count)
                pop.Disconnect(True)
            End Using
        Next
    End Sub

    Public Shared Function MessageCount(ByVal user As String) As Integer
        Using pop As New Pop3Client()
            pop.Connect(MailHost, 110, False)
            pop.Authenticate(user, Password)
            MessageCount = pop.Count
            pop.Disconnect(True)
        End Using
    End Function

End Class

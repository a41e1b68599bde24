Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports MailKit.Net.Pop3
Imports MailKit.Security
Imports MimeKit

''' <summary>
''' The engine: logs in to the POP3 and SMTP servers, keeps the peer lists, and runs four loops
''' around the job blackboard: POP check (messages become jobs), job check (received jobs are
''' done), file check (downloads ask for info and blocks) and upload-request check (blocks are
''' sent). Peer names are kept upper-cased.
''' </summary>
Public Class Client
    Implements IClient

#Region "EVENTI DA GUI"
    ''' <summary>
    ''' Raised on the job loop's background thread, with the received list keyed by each file's
    ''' path, so a path sent twice keeps its last entry.
    ''' </summary>
    Public Event RemoteFileListUpdated(ByVal PeerID As String, ByVal FileList As SortedList(Of String, FileListItem)) Implements IClient.RemoteFileListUpdated
    Public Event IdleTrigger() Implements IClient.IdleTrigger
    ''' <summary>
    ''' Carries four digits, one per POP stage, built by CheckIncomingMessages.
    ''' </summary>
    Public Event SetLedStatus(ByVal status As String) Implements IClient.SetLedStatus
    Public Event LogMessage(ByVal message As String) Implements IClient.LogMessage
    Public Event LogMessageTab(ByVal message As String, ByVal TabIndex As FormLog.TabEnum) Implements IClient.LogMessageTab
    Public Event DebugMessage(ByVal message As String) Implements IClient.DebugMessage
    Public Event P2PFileBlockReceived(ByVal FileID As Long, ByVal TotalBlock As Long, ByVal CurrentBlock As Long) Implements IClient.P2PFileBlockReceived
    ''' <summary>
    ''' Raised on the job loop's thread after JobLock is released, so a handler may show a dialog
    ''' and call back into this class.
    ''' </summary>
    Public Event AuthorizationRequest(ByVal PeerName As String) Implements IClient.AuthorizationRequest
    Public Event UploadProgressChanged() Implements IClient.UploadProgressChanged
    Public Event DownloadProgressChanged(ByVal PeerID As String, ByVal status As String) Implements IClient.DownloadProgressChanged
    Public Event DownloadingMessage(ByVal Sender As String) Implements IClient.DownloadingMessage
    Public Event DownloadingMessageStopped(ByVal Sender As String) Implements IClient.DownloadingMessageStopped
    Public Event UploadingMessage(ByVal Recipient As String) Implements IClient.UploadingMessage
    Public Event UploadingMessageStopped(ByVal Recipient As String) Implements IClient.UploadingMessageStopped
    Public Event NotifyNumberOfMessageInMailbox(ByVal value As Integer) Implements IClient.NotifyNumberOfMessageInMailbox
    Public Event NotifyDlSpeed(ByVal value As Integer) Implements IClient.NotifyDlSpeed
    Public Event NotifyUlSpeed(ByVal value As Integer) Implements IClient.NotifyUlSpeed
    ''' <summary>
    ''' Status is one of the BLOCKED, AUTHORIZED or WAITINGAUTH values below.
    ''' </summary>
    Public Event PeerAdded(ByVal PeerName As String, ByVal Status As Integer) Implements IClient.PeerAdded
    Public Event PeerRemoved(ByVal PeerName As String) Implements IClient.PeerRemoved
    Public Event PeerModified(ByVal PeerName As String) Implements IClient.PeerModified
#End Region

    ''' <summary>
    ''' The values PeerAdded carries, as the GUI's PeerItem.PeerState reads them.
    ''' </summary>
    Private Const BLOCKED As Integer = 0
    Private Const AUTHORIZED As Integer = 1
    Private Const WAITINGAUTH As Integer = 3

    ''' <summary>
    ''' The message types that arrive as jobs, and the jobs they become.
    ''' </summary>
    Private Shared ReadOnly JobTypes As New Dictionary(Of String, Type) From {
        {"AUTHREQUEST", GetType(P2PJobItemAuthRequest)}, {"FILELISTREQUEST", GetType(P2PJobItemFileListRequest)},
        {"FILELISTRECEIVED", GetType(P2PJobItemFileListReceived)}, {"INFOREQUEST", GetType(P2PJobItemInfoRequest)},
        {"INFORECEIVED", GetType(P2PJobItemInfoReceived)}, {"INFOANDDATARECEIVED", GetType(P2PJobItemInfoAndDataReceived)},
        {"BLOCKSEQUENCEREQUEST", GetType(P2PJobItemBlockSequenceRequest)}, {"BLOCKREQUEST", GetType(P2PJobItemBlockRequest)},
        {"BLOCKRECEIVED", GetType(P2PJobItemBlockReceived)}, {"ABORT", GetType(P2PJobItemAbortReceived)}}
    ''' <summary>
    ''' Shared by every client; FillJob uses it for any job property of type List(Of FileListItem)
    ''' named in a message body.
    ''' </summary>
    Private Shared ReadOnly ShareListSerializer As New XmlSerializer(GetType(List(Of FileListItem)))

    Private _popUser As String
    Private _popPassword As String
    Private _clientID As String
    Private _debug As Boolean
    Private _log As Boolean
    ''' <summary>
    ''' Read by key on each use, so AutoOpenDlFolder, MAILSTORAGESIZE and the POP interval follow
    ''' changes made after start.
    ''' </summary>
    Private _settings As ApplicationSettingsBase
    Private _url As String
    ''' <summary>
    ''' Set when the site is first opened, so CheckIfOpenSite answers True at most once per Client.
    ''' </summary>
    Private _siteOpened As Boolean
    Private _smtpManager As SmtpClientSSL
    Private _popOnline As Boolean
    Private _smtpOnline As Boolean
    ''' <summary>
    ''' Set from the server's capabilities at the first login; when True, CheckIncomingMessages
    ''' reads headers before fetching a whole message.
    ''' </summary>
    Private _allowTOP As Boolean
    ''' <summary>
    ''' Keeps IdleTrigger to a single raise, after the first POP check.
    ''' </summary>
    Private _idleRaised As Boolean
    ''' <summary>
    ''' UIDs of messages left on the server that are not to be read again; the file is rewritten
    ''' each time one is added.
    ''' </summary>
    Private _uidlList As New List(Of String)
    ''' <summary>
    ''' The three peer lists are matched by upper-cased comparison, because entries loaded from file
    ''' keep the case they were saved with while MovePeer adds them upper-cased.
    ''' </summary>
    Private _authPeerList As New List(Of String)
    Private _waitPeerList As New List(Of String)
    Private _blockPeerList As New List(Of String)
    ''' <summary>
    ''' WithEvents, so DownloadJobAdded handles the blackboard's download-added event.
    ''' </summary>
    Private WithEvents _blackBoard As New BlackBoardMessage
    ''' <summary>
    ''' Serialises the loops' work on the blackboard and the lists. The GUI's calls don't take it,
    ''' and StopClient waits for it only a short while, so a handler that waits for the GUI thread
    ''' can't hang the program.
    ''' </summary>
    Private ReadOnly JobLock As New Object
    ''' <summary>
    ''' Messages given to LoadFromEML, processed by the job loop.
    ''' </summary>
    Private ReadOnly DroppedMessages As New Concurrent.ConcurrentQueue(Of MimeMessage)
    ''' <summary>
    ''' Peers served since the upload loop last went round them all.
    ''' </summary>
    Private ReadOnly ServedPeers As New List(Of String)
    ''' <summary>
    ''' Created in the constructor but started only by the Start methods.
    ''' </summary>
    Private _popCheck As CheckLoop
    Private _jobToDoCheck As CheckLoop
    Private _fileCheck As CheckLoop
    Private _uploadRequestCheck As CheckLoop

    ''' <summary>
    ''' Logs in to POP (unless MailServerOnDisk: then messages arrive only through LoadFromEML) and
    ''' SMTP, and loads the pending jobs. LoginErrorCode: -3 the POP server can't be reached, -2 it
    ''' refused the login for another reason than the password, -1 it refused the password.
    ''' </summary>
    Sub New(ByVal POPUser As String, ByVal POPPassword As String, ByVal ClientID As String, ByVal ClientPassword As String, ByVal DebugEnabled As Boolean, ByVal LogEnabled As Boolean,
            ByVal Settings As ApplicationSettingsBase, ByRef LoginErrorCode As Integer, ByVal URL As String, ByVal MailServerOnDisk As Boolean)
        _popUser = POPUser
        _popPassword = POPPassword
        _clientID = ClientID
        _debug = DebugEnabled
        _log = LogEnabled
        _settings = Settings
        _url = URL
        ' Constants is set up first; the list methods below build their file paths from
        ' Constants.PATHCLIENT.
        Constants.Init(ClientID, CStr(Settings("DLFolder")))
        Constants.INTERVALBETWEENPROCESSSAMEBLOCKREQUEST = CInt(Settings("INTERVALBETWEENPROCESSSAMEBLOCKREQUEST"))
        _smtpManager = New SmtpClientSSL(CStr(Settings("SmtpServer")), CInt(Settings("SmtpPort")), CBool(Settings("SmtpSSL")), CBool(Settings("SmtpAuth")), ClientID, ClientPassword)
        ' Stays 0 when MailServerOnDisk skips POP; otherwise ConnectPop rewrites it stage by
        ' stage.
        LoginErrorCode = 0
        If MailServerOnDisk Then
            ' With no server to check, POP counts as online and _allowTOP stays False.
            _popOnline = True
        Else
            Try
                ' A failing login throws here after ConnectPop has set LoginErrorCode; the catch
                ' below logs it and leaves _popOnline False, but construction goes on.
                Using pop As Pop3Client = ConnectPop(LoginErrorCode)
                    ' Only this first login reads the capabilities; later checks reuse the flag.
                    _allowTOP = (pop.Capabilities And Pop3Capabilities.Top) <> 0
                    pop.Disconnect(True)
                End Using
                _popOnline = True
            Catch ex As Exception
                WriteDebug("POP login: " & ex.Message)
            End Try
        End If
        ' Tested whatever the POP result was.
        _smtpOnline = _smtpManager.TestConnection()
        ' Pending jobs are restored before any loop exists to act on them.
        _blackBoard.LoadPendingJobsFromFile()
        ' The interval function is called after each round, so a changed setting applies at the
        ' next wait; a setting of 60 gives 60000 ms.
        _popCheck = New CheckLoop(AddressOf CheckIncomingMessages, Function() 1000 * CInt(_settings("INTERVALBETWEENINCOMINGMESSAGECHECK")))
        ' Jobs and upload requests are polled every 200 ms, downloads every second.
        _jobToDoCheck = New CheckLoop(AddressOf CheckJobsToDo, Function() 200)
        _fileCheck = New CheckLoop(AddressOf CheckFiles, Function() 1000)
        _uploadRequestCheck = New CheckLoop(AddressOf CheckUploadRequests, Function() 200)
    End Sub

#Region "Properties"
    Public ReadOnly Property SMTPOnline() As Boolean Implements IClient.SMTPOnline
        Get
            Return _smtpOnline
        End Get
    End Property

    Public ReadOnly Property POPOnline() As Boolean Implements IClient.POPOnline
        Get
            Return _popOnline
        End Get
    End Property

    Public ReadOnly Property DownloadList() As ArrayList Implements IClient.DownloadList
        Get
            ' A new ArrayList on each call: changing it leaves the blackboard's list alone, though
            ' the jobs in it are the same objects.
            Return New ArrayList(_blackBoard.GetListOfDownloadingJobs())
        End Get
    End Property

    Public ReadOnly Property UploadList() As ArrayList Implements IClient.UploadList
        Get
            ' Pending uploads are the block requests still on the blackboard.
            Return New ArrayList(_blackBoard.GetAllItems(GetType(P2PJobItemBlockRequest)))
        End Get
    End Property

    ''' <summary>
    ''' The live blackboard, shared with the loops.
    ''' </summary>
    Public ReadOnly Property BlackBoardJobToDo() As BlackBoardMessage Implements IClient.BlackBoardJobToDo
        Get
            Return _blackBoard
        End Get
    End Property

    ''' <summary>
    ''' The size of the blocks this client serves its files in.
    ''' </summary>
    Public ReadOnly Property BlockSize() As Long Implements IClient.BlockSize
        Get
            ' Also the divisor in MaximumBlocksInFlight and the size sent with file info.
            Return Constants.DEFAULTBLOCKSIZE
        End Get
    End Property

    Public ReadOnly Property AllowTOP() As Boolean Implements IClient.AllowTOP
        Get
            Return _allowTOP
        End Get
    End Property

    Public ReadOnly Property PathDownload() As String Implements IClient.PathDownload
        Get
            Return Constants.PATHDOWNLOAD
        End Get
    End Property

    Public ReadOnly Property AutoOpenDlFolder() As Boolean Implements IClient.AutoOpenDlFolder
        Get
            ' Read on each call, so a changed setting applies to the next completed download.
            Return CBool(_settings("AutoOpenFolder"))
        End Get
    End Property

    ''' <summary>
    ''' This and the three peer-list properties return the live lists, not copies, and callers use
    ''' them without taking JobLock.
    ''' </summary>
    Public ReadOnly Property UIDLList As List(Of String) Implements IClient.UIDLList
        Get
            Return _uidlList
        End Get
    End Property

    Public ReadOnly Property AuthPeerList As List(Of String) Implements IClient.AuthPeerList
        Get
            Return _authPeerList
        End Get
    End Property

    Public ReadOnly Property WaitPeerList As List(Of String) Implements IClient.WaitPeerList
        Get
            Return _waitPeerList
        End Get
    End Property

    Public ReadOnly Property BlockPeerList As List(Of String) Implements IClient.BlockPeerList
        Get
            Return _blockPeerList
        End Get
    End Property
#End Region

#Region "Lists"
    ''' <summary>
    ''' Each list is a text file of the client's folder, one entry per line.
    ''' </summary>
    Private Shared Sub LoadList(ByVal list As List(Of String), ByVal name As String)
        ' Cleared first, so a missing file leaves an empty list; blank lines are skipped and
        ' entries keep the case they were saved with.
        list.Clear()
        If File.Exists(Constants.PATHCLIENT & name) Then list.AddRange(File.ReadAllLines(Constants.PATHCLIENT & name).Where(Function(l As String) l <> String.Empty))
    End Sub

    Private Shared Sub SaveList(ByVal list As List(Of String), ByVal name As String)
        ' Overwrites the whole file with the list's current entries, one per line.
        File.WriteAllLines(Constants.PATHCLIENT & name, list.ToArray)
    End Sub

    Public Sub LoadUIDLList() Implements IClient.LoadUIDLList
        LoadList(_uidlList, "UIDLList.txt")
    End Sub

    Public Sub LoadAuthPeerList() Implements IClient.LoadAuthPeerList
        LoadList(_authPeerList, "AuthPeerList.txt")
    End Sub

    Public Sub LoadWaitPeerList() Implements IClient.LoadWaitPeerList
        LoadList(_waitPeerList, "WaitPeerList.txt")
    End Sub

    Public Sub LoadBlockPeerList() Implements IClient.LoadBlockPeerList
        LoadList(_blockPeerList, "BlockPeerList.txt")
    End Sub

    Public Sub SaveUIDLList() Implements IClient.SaveUIDLList
        SaveList(_uidlList, "UIDLList.txt")
    End Sub

    Public Sub SaveAuthPeerList() Implements IClient.SaveAuthPeerList
        SaveList(_authPeerList, "AuthPeerList.txt")
    End Sub

    Public Sub SaveWaitPeerList() Implements IClient.SaveWaitPeerList
        SaveList(_waitPeerList, "WaitPeerList.txt")
    End Sub

    Public Sub SaveBlockPeerList() Implements IClient.SaveBlockPeerList
        SaveList(_blockPeerList, "BlockPeerList.txt")
    End Sub

    ''' <summary>
    ''' A peer that changes list leaves the others (PeerRemoved) and joins this one (PeerAdded
    ''' with its state).
    ''' </summary>
    Private Sub MovePeer(ByVal peer As String, ByVal target As List(Of String), ByVal state As Integer)
        ' Upper-cased so each entry this method adds has one form.
        peer = peer.ToUpper
        ' Removing first keeps the peer in one list only; the GUI thus sees PeerRemoved and then
        ' PeerAdded.
        If ContainsPeer(peer) Then RemovePeer(peer)
        target.Add(peer)
        ' All three files are written, since the peer may have left any of them.
        SavePeerLists()
        RaiseEvent PeerAdded(peer, state)
    End Sub

    Private Sub RemovePeer(ByVal peer As String)
        For Each list As List(Of String) In {_authPeerList, _waitPeerList, _blockPeerList}
            ' Removes every case variant of the name from all three lists.
            list.RemoveAll(Function(p As String) p.ToUpper = peer.ToUpper)
        Next
        SavePeerLists()
        RaiseEvent PeerRemoved(peer.ToUpper)
    End Sub

    Private Sub SavePeerLists()
        SaveAuthPeerList()
        SaveWaitPeerList()
        SaveBlockPeerList()
    End Sub

    Private Shared Function ListContains(ByVal list As List(Of String), ByVal peer As String) As Boolean
        ' Both sides are upper-cased, so "abc" matches "ABC".
        Return list.Exists(Function(p As String) p.ToUpper = peer.ToUpper)
    End Function

    Public Function ContainsPeer(ByVal PeerID As String) As Boolean Implements IClient.ContainsPeer
        ' True if the peer is in any of the three lists, whatever its state.
        Return ListContains(_authPeerList, PeerID) OrElse ListContains(_waitPeerList, PeerID) OrElse ListContains(_blockPeerList, PeerID)
    End Function

    Public Function GetPeerName() As String Implements IClient.GetPeerName
        ' The peer name is the client ID given at start.
        Return _clientID
    End Function
#End Region

#Region "Authorization"
    ''' <summary>
    ''' Its messages are dropped from now on, and its upload jobs paused.
    ''' </summary>
    Public Sub BlockPeer(ByVal PeerName As String) Implements IClient.BlockPeer
        ' Moved to the blocked list first, so ProcessMessage drops its messages from then on.
        MovePeer(PeerName, _blockPeerList, BLOCKED)
        _blackBoard.LockUploadJobs(PeerName)
    End Sub

    Public Sub RemoveAuthorizedPeer(ByVal PeerName As String) Implements IClient.RemoveAuthorizedPeer
        RemovePeer(PeerName)
    End Sub

    ''' <summary>
    ''' Authorizes the peer, resumes its upload jobs and tells it so.
    ''' </summary>
    Public Sub AddAuthorizedPeer(ByVal PeerName As String) Implements IClient.AddAuthorizedPeer
        MovePeer(PeerName, _authPeerList, AUTHORIZED)
        ' The name is upper-cased as MovePeer stored it.
        _blackBoard.UnlockUploadJobs(PeerName.ToUpper)
        ' The grant goes out after the local lists have changed.
        SendAutorizationToPeer(PeerName)
    End Sub

    Public Sub SendAutorizationToPeer(ByVal PeerName As String) Implements IClient.SendAutorizationToPeer
        ' The receiving client acts on an AUTHGRANTED body only if it was waiting for our answer.
        _smtpManager.SendMessageSSL(_clientID, PeerName, P2PJobItem.InfoBody("AUTHGRANTED"), False, False, "")
    End Sub

    Public Sub DenyAuthorization(ByVal PeerName As String) Implements IClient.DenyAuthorization
        ' The receiving client drops us only if it was waiting for our answer.
        _smtpManager.SendMessageSSL(_clientID, PeerName, P2PJobItem.InfoBody("AUTHDENIED"), False, False, "")
    End Sub

    ''' <summary>
    ''' The peer waits for its answer in WaitPeerList, unless it is already authorized.
    ''' </summary>
    Public Sub SendAuthorizationRequest(ByVal PeerName As String) Implements IClient.SendAuthorizationRequest
        ' Example: a blocked peer is moved to the wait list, a waiting peer is only asked again,
        ' and an authorized peer stays authorized but still gets the request.
        If Not ListContains(_authPeerList, PeerName) AndAlso Not ListContains(_waitPeerList, PeerName) Then MovePeer(PeerName, _waitPeerList, WAITINGAUTH)
        _smtpManager.SendMessageSSL(_clientID, PeerName, P2PJobItem.InfoBody("AUTHREQUEST"), False, False, "")
    End Sub

    Public Sub SendAuthorizationRequestAsync(ByVal PeerName As String) Implements IClient.SendAuthorizationRequestAsync
        ' Sent on a background thread so the caller doesn't wait for SMTP; the result is not
        ' reported.
        Call New Thread(Sub() SendAuthorizationRequest(PeerName)) With {.IsBackground = True}.Start()
    End Sub
#End Region

#Region "Loops"
    Public Sub StartPOPCheck() Implements IClient.StartPOPCheck
        _popCheck.Start()
    End Sub

    Public Sub StopPOPCheck() Implements IClient.StopPOPCheck
        _popCheck.Stop()
    End Sub

    ''' <summary>
    ''' True makes the loop skip its work but keep waiting its interval, until set False.
    ''' </summary>
    Public Sub SetPausePOPCheck(ByVal startStop As Boolean) Implements IClient.SetPausePOPCheck
        _popCheck.Paused = startStop
    End Sub

    Public Sub StartFileCheck() Implements IClient.StartFileCheck
        _fileCheck.Start()
    End Sub

    Public Sub StopFileCheck() Implements IClient.StopFileCheck
        _fileCheck.Stop()
    End Sub

    Public Sub SetPauseFileCheck(ByVal startStop As Boolean) Implements IClient.SetPauseFileCheck
        _fileCheck.Paused = startStop
    End Sub

    Public Sub StartJobToDoCheck() Implements IClient.StartJobToDoCheck
        _jobToDoCheck.Start()
    End Sub

    Public Sub StopJobToDoCheck() Implements IClient.StopJobToDoCheck
        _jobToDoCheck.Stop()
    End Sub

    Public Sub SetPauseJobToDoCheck(ByVal startStop As Boolean) Implements IClient.SetPauseJobToDoCheck
        _jobToDoCheck.Paused = startStop
    End Sub

    Public Sub StartUploadRequestCheck() Implements IClient.StartUploadRequestCheck
        _uploadRequestCheck.Start()
    End Sub

    Public Sub StopUploadRequestCheck() Implements IClient.StopUploadRequestCheck
        _uploadRequestCheck.Stop()
    End Sub

    Public Sub SetPauseUploadRequestCheck(ByVal startStop As Boolean) Implements IClient.SetPauseUploadRequestCheck
        _uploadRequestCheck.Paused = startStop
    End Sub

    ''' <summary>
    ''' Ends the loops, then saves the jobs and the lists. A loop still at work may be waiting for
    ''' the window that called this, holding JobLock: the saving waits for it only a short while.
    ''' </summary>
    Public Sub StopClient() Implements IClient.StopClient
        Dim checks() As CheckLoop = {_popCheck, _jobToDoCheck, _fileCheck, _uploadRequestCheck}
        For Each check As CheckLoop In checks
            ' A first pass with no wait tells all four loops to end at once, so they wind down
            ' together.
            check.Stop(0)
        Next
        ' The second pass shares one 3-second deadline: if the first loop takes 2 s to end, the
        ' others get 1 s between them.
        Dim waitUntil As Date = Now.AddSeconds(3)
        For Each check As CheckLoop In checks
            check.Stop(CInt(Math.Max(0, (waitUntil - Now).TotalMilliseconds)))
        Next
        ' Saving goes on even when a loop still holds JobLock after 1 s; the lock is released only
        ' if it was taken.
        Dim locked As Boolean = Monitor.TryEnter(JobLock, 1000)
        Try
            _blackBoard.SaveJobs()
            SaveUIDLList()
            SavePeerLists()
        Finally
            If locked Then Monitor.Exit(JobLock)
        End Try
    End Sub

    Public Sub PauseClient() Implements IClient.PauseClient
        SetPausePOPCheck(True)
        SetPauseJobToDoCheck(True)
        SetPauseFileCheck(True)
        SetPauseUploadRequestCheck(True)
    End Sub

    Public Sub ResumeClient() Implements IClient.ResumeClient
        SetPausePOPCheck(False)
        SetPauseJobToDoCheck(False)
        SetPauseFileCheck(False)
        SetPauseUploadRequestCheck(False)
    End Sub

    ''' <summary>
    ''' One background loop: does its work, then waits its interval, until stopped. Paused, it
    ''' only waits.
    ''' </summary>
    Private Class CheckLoop
        Private ReadOnly Work As Action
        Private ReadOnly Interval As Func(Of Integer)
        Private LoopThread As Thread
        ''' <summary>
        ''' Cleared by Stop; the thread checks it between rounds and during each wait.
        ''' </summary>
        Private Running As Boolean
        ''' <summary>
        ''' Read at each round; while True the loop only waits.
        ''' </summary>
        Public Paused As Boolean

        Sub New(ByVal work As Action, ByVal interval As Func(Of Integer))
            Me.Work = work
            Me.Interval = interval
        End Sub

        Public Sub Start()
            ' A second Start while running starts no second thread.
            If Running Then Exit Sub
            Running = True
            LoopThread = New Thread(AddressOf Run) With {.IsBackground = True}
            LoopThread.Start()
        End Sub

        ''' <summary>
        ''' Tells the loop to end and waits for it wait milliseconds at most.
        ''' </summary>
        Public Sub [Stop](Optional ByVal wait As Integer = 3000)
            Running = False
            ' Join is skipped when Stop runs on the loop's own thread, which cannot wait for
            ' itself to end.
            If LoopThread IsNot Nothing AndAlso LoopThread IsNot Thread.CurrentThread Then LoopThread.Join(wait)
        End Sub

        Private Sub Run()
            Do While Running
                If Not Paused Then
                    Try
                        ' Any exception from the work is swallowed so the loop keeps running; the
                        ' work must report its own errors.
                        Work()
                    Catch ex As Exception
                    End Try
                End If
                ' The interval is asked again each round.
                Dim waitUntil As Date = Now.AddMilliseconds(Interval())
                ' Sleeping in 50 ms steps lets Stop end even a long wait, such as a minute-long
                ' POP interval, within about 50 ms.
                Do While Running AndAlso Now < waitUntil
                    Thread.Sleep(50)
                Loop
            Loop
        End Sub
    End Class
#End Region

#Region "Incoming messages"
    Private Shared Function IsProgramMessage(ByVal subject As String) As Boolean
        ' The subject must start with MAILSUBJECT followed by a space; a Nothing subject is never
        ' the program's.
        Return subject IsNot Nothing AndAlso subject.StartsWith(Constants.MAILSUBJECT & " ")
    End Function

    Private Function ConnectPop(ByRef LoginErrorCode As Integer) As Pop3Client
        Dim pop As New Pop3Client()
        Try
            ' The code is set before each step, so an exception leaves the code of the step that
            ' failed: -3 on connect, -2 on login.
            LoginErrorCode = -3
            ' PopSSL gives SecureSocketOptions.Auto, letting MailKit choose the TLS mode;
            ' otherwise the connection is plain.
            pop.Connect(CStr(_settings("PopServer")), CInt(_settings("PopPort")), If(CBool(_settings("PopSSL")), SecureSocketOptions.Auto, SecureSocketOptions.None))
            LoginErrorCode = -2
            pop.Authenticate(_popUser, _popPassword)
            LoginErrorCode = 0
            Return pop
        Catch ex As AuthenticationException
            ' MailKit's AuthenticationException is a refused login, marked -1 before rethrowing.
            LoginErrorCode = -1
            ' The client is disposed before rethrowing, so a caller gets either a logged-in client
            ' or an exception.
            pop.Dispose()
            Throw
        Catch ex As Exception
            pop.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Login, LIST, UIDL and retrieve, each stage a digit of the LED status (0 idle, 1 running, 2
    ''' done, 3 failed). The program's messages become jobs and are deleted; the others are left
    ''' alone and their UIDL remembered, so they are not read again.
    ''' </summary>
    Private Sub CheckIncomingMessages()
        ' Counts the stages finished, for the failure LED code below.
        Dim stage As Integer = 0
        Try
            ' Login running.
            RaiseEvent SetLedStatus("1000")
            ' The literal 0 is passed for the ByRef code, so the stage code is dropped here; the
            ' LED digits report the stage instead.
            Using pop As Pop3Client = ConnectPop(0)
                stage = 1
                RaiseEvent SetLedStatus("2100")
                ' Sizes share the message index i with the UIDs.
                Dim sizes As IList(Of Integer) = pop.GetMessageSizes()
                RaiseEvent NotifyNumberOfMessageInMailbox(sizes.Count)
                stage = 2
                RaiseEvent SetLedStatus("2210")
                Dim uids As IList(Of String) = pop.GetMessageUids()
                stage = 3
                RaiseEvent SetLedStatus("2221")
                ' Messages are handled by index; DeleteMessage only marks a message, and the
                ' server removes it at the QUIT sent by Disconnect(True).
                For i As Integer = 0 To uids.Count - 1
                    ' Messages already judged foreign are skipped without any download.
                    If _uidlList.Contains(uids(i)) Then Continue For
                    Dim sender As String = String.Empty
                    ' With TOP only the headers come down first, so foreign mail is never fetched
                    ' whole and the sender is known for the events; without TOP the sender stays
                    ' empty and ProcessMessage decides.
                    If _allowTOP Then
                        Dim headers As HeaderList = pop.GetMessageHeaders(i)
                        If Not IsProgramMessage(headers(HeaderId.Subject)) Then
                            RememberUIDL(uids(i))
                            Continue For
                        End If
                        ' The first From mailbox, upper-cased like the peer lists.
                        sender = InternetAddressList.Parse(headers(HeaderId.From)).Mailboxes.First.Address.ToUpper
                    End If
                    RaiseEvent DownloadingMessage(sender)
                    Dim started As Date = Now
                    Dim message As MimeMessage = pop.GetMessage(i)
                    ' KB per second: a 51200-byte message fetched in 0.5 s gives 50 / 0.5 = 100;
                    ' the 0.001 s floor keeps a very fast fetch from dividing by zero.
                    RaiseEvent NotifyDlSpeed(CInt(sizes(i) / 1024 / Math.Max(0.001, (Now - started).TotalSeconds)))
                    ' ProcessMessage's answer decides: True deletes the message, False remembers
                    ' its UID.
                    If ProcessMessage(message) Then pop.DeleteMessage(i) Else RememberUIDL(uids(i))
                    RaiseEvent DownloadingMessageStopped(sender)
                Next
                pop.Disconnect(True)
            End Using
            RaiseEvent SetLedStatus("2222")
        Catch ex As Exception
            ' Finished stages show 2, the failing one 3, the rest 0: a failure at stage 2 gives
            ' "22" & "3" & "0" = "2230", at login "3000".
            RaiseEvent SetLedStatus("222".Substring(0, stage) & "3" & "000".Substring(stage))
            WriteDebug("POP check: " & ex.Message)
        End Try
        ' Raised once, after the first check, whether it worked or not.
        If Not _idleRaised Then
            _idleRaised = True
            RaiseEvent IdleTrigger()
        End If
    End Sub

    Private Sub RememberUIDL(ByVal uid As String)
        ' The file is saved at once, so a restart won't read the message again.
        _uidlList.Add(uid)
        SaveUIDLList()
    End Sub

    ''' <summary>
    ''' True when the message is the program's. Its body, &lt;Info&gt;&lt;Type&gt;...&lt;/Info&gt;, becomes
    ''' a job on the blackboard, or moves the sender between the lists (AUTHGRANTED, AUTHDENIED).
    ''' A blocked peer's messages are dropped, and only authorized peers are answered.
    ''' </summary>
    Private Function ProcessMessage(ByVal message As MimeMessage) As Boolean
        ' False leaves the message on the server and has its UID remembered.
        If Not IsProgramMessage(message.Subject) OrElse message.From.Mailboxes.Count = 0 Then Return False
        Dim from As String = message.From.Mailboxes.First.Address.ToUpper
        Try
            SyncLock JobLock
                ' A blocked peer's message returns True, so it is deleted unread.
                If ListContains(_blockPeerList, from) Then Return True
                Dim info As New XmlDocument()
                ' With no resolver, DTDs or external entities in the body fetch nothing.
                info.XmlResolver = Nothing
                info.LoadXml(message.TextBody)
                ' A body with no Type element throws here; the catch below logs it and the message
                ' still counts as handled.
                Dim type As String = info.DocumentElement("Type").InnerText.Trim
                WriteLog(type & " from " & from)
                Select Case type
                    Case "AUTHGRANTED"
                        ' A grant counts only from a peer we asked; otherwise it is ignored.
                        If ListContains(_waitPeerList, from) Then MovePeer(from, _authPeerList, AUTHORIZED)
                    Case "AUTHDENIED"
                        If ListContains(_waitPeerList, from) Then RemovePeer(from)
                    Case Else
                        ' Unknown types are dropped, and only AUTHREQUEST is taken from a peer not
                        ' yet authorized.
                        If Not JobTypes.ContainsKey(type) OrElse (type <> "AUTHREQUEST" AndAlso Not ListContains(_authPeerList, from)) Then Return True
                        ' Each job type needs a constructor taking the sender, subject and body; a
                        ' mismatch throws into the catch below.
                        Dim job As P2PJobItemP2P = DirectCast(Activator.CreateInstance(JobTypes(type), from, message.Subject, message.TextBody), P2PJobItemP2P)
                        FillJob(job, info.DocumentElement, message)
                        ' A block request already on the blackboard is not added twice.
                        If TypeOf job Is P2PJobItemBlockRequest AndAlso _blackBoard.CheckIfUploadJobIsPresent(DirectCast(job, P2PJobItemBlockRequest)) Then Return True
                        _blackBoard.AddItem(job)
                End Select
            End SyncLock
        Catch ex As Exception
            WriteDebug("Message from " & from & " not understood: " & ex.Message)
        End Try
        ' Every program message, even one that failed to parse, returns True and so is deleted
        ' rather than read again.
        Return True
    End Function

    ''' <summary>
    ''' Sets each property the body names; ShareList is an XML list, RequestedBlocks a list of block
    ''' numbers separated by ";", and Attachment the message's attachment.
    ''' </summary>
    Private Shared Sub FillJob(ByVal job As P2PJobItemP2P, ByVal info As XmlElement, ByVal message As MimeMessage)
        ' Child elements are matched to job properties by name.
        For Each field As XmlElement In info.ChildNodes.OfType(Of XmlElement)()
            Dim prop As Reflection.PropertyInfo = job.GetType.GetProperty(field.Name)
            ' Names with no writable property are ignored.
            If prop Is Nothing OrElse Not prop.CanWrite Then Continue For
            If prop.PropertyType Is GetType(List(Of FileListItem)) Then
                ' Only the first child element is read as the list; an empty element leaves the
                ' property as it was.
                If field.SelectSingleNode("*") IsNot Nothing Then prop.SetValue(job, ShareListSerializer.Deserialize(New XmlNodeReader(field.SelectSingleNode("*"))), Nothing)
            ElseIf prop.PropertyType Is GetType(List(Of String)) Then
                ' "3;7;12" gives "3", "7" and "12"; empty text gives one empty string.
                prop.SetValue(job, New List(Of String)(field.InnerText.Split(";"c)), Nothing)
            Else
                ' Other values convert with the invariant culture, so "1.5" reads the same on any
                ' machine; a value that doesn't convert throws to ProcessMessage.
                prop.SetValue(job, Convert.ChangeType(field.InnerText, prop.PropertyType, CultureInfo.InvariantCulture), Nothing)
            End If
        Next
        ' Only the first attachment part is used, decoded from its transfer encoding into bytes.
        Dim attachment As MimePart = message.Attachments.OfType(Of MimePart)().FirstOrDefault
        ' Set only on jobs that declare an Attachment property.
        If attachment IsNot Nothing AndAlso job.GetType.GetProperty("Attachment") IsNot Nothing Then
            Using data As New MemoryStream()
                attachment.Content.DecodeTo(data)
                job.GetType.GetProperty("Attachment").SetValue(job, data.ToArray, Nothing)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' True when the file is one of the program's messages; the job loop processes it as soon as
    ''' it can, as if it had been fetched.
    ''' </summary>
    Public Function LoadFromEML(ByVal EMLFileName As String) As Boolean Implements IClient.LoadFromEML
        ' Any error reading or parsing the file gives False.
        Try
            Return QueueMessage(MimeMessage.Load(EMLFileName))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The second parameter only tells this overload apart; the text is encoded as UTF-8 and parsed
    ''' as a whole message.
    ''' </summary>
    Public Function LoadFromEML(ByVal emlContent As String, ByVal [void] As Boolean) As Boolean Implements IClient.LoadFromEML
        Try
            Using content As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(emlContent))
                Return QueueMessage(MimeMessage.Load(content))
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function QueueMessage(ByVal message As MimeMessage) As Boolean
        ' Only the subject is checked here; sender, lists and body are checked when the job loop
        ' calls ProcessMessage.
        If Not IsProgramMessage(message.Subject) Then Return False
        ' The concurrent queue lets any thread hand messages to the job loop without taking
        ' JobLock.
        DroppedMessages.Enqueue(message)
        Return True
    End Function
#End Region

#Region "Jobs"
    ''' <summary>
    ''' The received jobs, in the order they are done; downloads and block requests stay on the
    ''' blackboard for the file and upload loops.
    ''' </summary>
    Private Shared ReadOnly ReceivedJobTypes() As Type = {GetType(P2PJobItemAuthRequest), GetType(P2PJobItemFileListRequest), GetType(P2PJobItemFileListReceived),
        GetType(P2PJobItemInfoRequest), GetType(P2PJobItemInfoReceived), GetType(P2PJobItemInfoAndDataReceived), GetType(P2PJobItemBlockSequenceRequest),
        GetType(P2PJobItemBlockReceived), GetType(P2PJobItemAbortReceived)}

    Private Sub CheckJobsToDo()
        Dim dropped As MimeMessage = Nothing
        ' Dropped messages are processed first; the answer is unused, since they have no copy on a
        ' server to delete.
        Do While DroppedMessages.TryDequeue(dropped)
            ProcessMessage(dropped)
        Loop
        ' Each type is drained before the next, in ReceivedJobTypes order.
        For Each jobType As Type In ReceivedJobTypes
            Do
                Dim job As P2PJobItem
                SyncLock JobLock
                    job = _blackBoard.GetItem(jobType)
                    ' The inner loop ends only when the blackboard gives no item of this type.
                    If job Is Nothing Then Exit Do
                    If Not TypeOf job Is P2PJobItemAuthRequest Then DoJob(job)
                End SyncLock
                ' Raised outside the lock: the GUI answers it with a dialog.
                If TypeOf job Is P2PJobItemAuthRequest Then RequestAuthorization(DirectCast(job, P2PJobItemAuthRequest).From)
            Loop
        Next
    End Sub

    ''' <summary>
    ''' A peer already authorized gets its grant again; otherwise the user is asked.
    ''' </summary>
    Private Sub RequestAuthorization(ByVal peer As String)
        If ListContains(_authPeerList, peer) Then SendAutorizationToPeer(peer) Else RaiseEvent AuthorizationRequest(peer)
    End Sub

    Private Sub DoJob(ByVal job As P2PJobItem)
        ' Select Case True takes the first case whose type matches, so if one job type derives
        ' from another, the case listed first handles it.
        Select Case True
            Case TypeOf job Is P2PJobItemFileListRequest
                DirectCast(job, P2PJobItemFileListRequest).SendFileList(_smtpManager, _clientID)
            Case TypeOf job Is P2PJobItemFileListReceived
                Dim received As P2PJobItemFileListReceived = DirectCast(job, P2PJobItemFileListReceived)
                received.SaveFileList()
                ' Keyed by path, so a path sent twice keeps its last item.
                Dim fileList As New SortedList(Of String, FileListItem)
                For Each item As FileListItem In received.ShareList
                    fileList(item.FileNameAndPath) = item
                Next
                RaiseEvent RemoteFileListUpdated(received.From, fileList)
            Case TypeOf job Is P2PJobItemInfoRequest
                ' The info is sent with this client's block size.
                DirectCast(job, P2PJobItemInfoRequest).SendInfo(_smtpManager, _clientID, BlockSize)
            Case TypeOf job Is P2PJobItemInfoAndDataReceived
                Dim info As P2PJobItemInfoAndDataReceived = DirectCast(job, P2PJobItemInfoAndDataReceived)
                ' A reply for a download no longer on the blackboard is ignored.
                Dim download As P2PJobItemFileDownload = _blackBoard.GetDownloadJob(info.From, info.FilePathName)
                If download IsNot Nothing Then
                    download.LoadInfoAndData(info)
                    ' A finished download unlocks the owner's next queued download.
                    If download.ToRemove Then _blackBoard.UnlockDownloadJob(download.FileOwner)
                End If
            Case TypeOf job Is P2PJobItemInfoReceived
                Dim info As P2PJobItemInfoReceived = DirectCast(job, P2PJobItemInfoReceived)
                Dim download As P2PJobItemFileDownload = _blackBoard.GetDownloadJob(info.From, info.FilePathName)
                If download IsNot Nothing Then download.LoadInfo(info.FileSize, info.LastBlockSize, info.TotalBlocks)
            Case TypeOf job Is P2PJobItemBlockSequenceRequest
                For Each request As P2PJobItemBlockRequest In DirectCast(job, P2PJobItemBlockSequenceRequest).GetBlockRequests()
                    ' Requests already present are skipped, as in ProcessMessage.
                    If Not _blackBoard.CheckIfUploadJobIsPresent(request) Then _blackBoard.AddItem(request)
                Next
            Case TypeOf job Is P2PJobItemBlockReceived
                Dim block As P2PJobItemBlockReceived = DirectCast(job, P2PJobItemBlockReceived)
                Dim download As P2PJobItemFileDownload = _blackBoard.GetDownloadJob(block.From, block.FilePathName)
                If download IsNot Nothing Then
                    download.AddBlock(block)
                    RaiseEvent P2PFileBlockReceived(CLng(download.FileCode), download.TotalBlocks, block.BlockNumber)
                    If download.ToRemove Then _blackBoard.UnlockDownloadJob(download.FileOwner)
                End If
            Case TypeOf job Is P2PJobItemAbortReceived
                Dim abort As P2PJobItemAbortReceived = DirectCast(job, P2PJobItemAbortReceived)
                ' Drops what the peer had asked for that file, then clears the items marked for
                ' removal.
                _blackBoard.RemoveAllRequests(abort.From, abort.FilePathName)
                _blackBoard.RemoveItemToRemove()
        End Select
    End Sub
#End Region

#Region "Downloads"
    ''' <summary>
    ''' Never more blocks in flight than MAILSTORAGESIZE MB of the peer's mailbox holds, at least one.
    ''' </summary>
    Private Function MaximumBlocksInFlight() As Integer
        ' MB times 1048576 is done in Long, then divided by the block size: 10 MB with 1 MB blocks
        ' gives 10; a block bigger than the storage gives 0 and so 1.
        Return CInt(Math.Max(1, CLng(_settings("MAILSTORAGESIZE")) * 1048576 \ BlockSize))
    End Function

    ''' <summary>
    ''' Each active download asks for its info, then for the blocks it needs; finished downloads
    ''' leave (their owner's next queued download was unlocked when they finished).
    ''' </summary>
    Private Sub CheckFiles()
        SyncLock JobLock
            ' All under JobLock, so the job loop can't change a download while its requests go
            ' out.
            For Each download As P2PJobItemFileDownload In _blackBoard.GetListOfDownloadingJobs()
                ' Locked downloads wait their turn; finished ones wait for the removal below.
                If download.Locked OrElse download.ToRemove Then Continue For
                If Not download.InfoLoaded Then
                    ' Info is asked the first time, and again once
                    ' INTERVALBETWEENPROCESSSAMEBLOCKREQUEST seconds pass without an answer: with
                    ' 300, a request 6 minutes old is sent again.
                    If Not download.WaitingInfoArrival OrElse DateDiff(DateInterval.Second, download.LastRequestTimeStamp, Now) >= Constants.INTERVALBETWEENPROCESSSAMEBLOCKREQUEST Then download.RequestInfo(_smtpManager, _clientID)
                Else
                    ' Pending blocks are cleaned before they are counted.
                    download.CleanBlockPending()
                    ' Example: a maximum of 10 with 7 pending asks for 3 more; 0 or less asks for
                    ' none.
                    Dim free As Integer = MaximumBlocksInFlight() - CInt(download.GetNumberOfBlockPending)
                    ' Receives the requested sequence; it is not used here.
                    Dim sequence As String = String.Empty
                    If free > 0 Then download.RequestBlockSequence(_smtpManager, _clientID, free, sequence)
                End If
            Next
            ' Removal runs after the loop, not while it walks the list.
            _blackBoard.RemoveItemToRemove()
        End SyncLock
    End Sub

    Private Sub DownloadJobAdded(ByRef JobInvolved As P2PJobItemFileDownload) Handles _blackBoard.BlackBoardDownloadJobAdded
        ' The handlers run on whatever thread the download raises its events on.
        AddHandler JobInvolved.DownloadProgress, AddressOf DownloadJobProgress
        AddHandler JobInvolved.DownloadCompleted, AddressOf DownloadJobCompleted
    End Sub

    Private Sub DownloadJobProgress(ByVal PeerId As String, ByVal status As String)
        RaiseEvent DownloadProgressChanged(PeerId, status)
        ' The peer's row changes too, so the GUI redraws it.
        RaiseEvent PeerModified(PeerId)
    End Sub

    ''' <summary>
    ''' Opens the download folder when AutoOpenFolder, and the site once when CheckIfOpenSite.
    ''' </summary>
    Private Sub DownloadJobCompleted(ByVal PeerId As String)
        Try
            ' A failure here is only logged.
            If AutoOpenDlFolder Then Process.Start(Constants.PATHDOWNLOAD)
            If CheckIfOpenSite() Then
                ' Marked before the start, so a start that fails is not tried again.
                _siteOpened = True
                Process.Start(_url)
            End If
        Catch ex As Exception
            WriteDebug("Download completed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The site given at start is opened once per session.
    ''' </summary>
    Public Function CheckIfOpenSite() As Boolean Implements IClient.CheckIfOpenSite
        Return Not String.IsNullOrEmpty(_url) AndAlso Not _siteOpened
    End Function

    ''' <summary>
    ''' Queues the download; it stays locked while another download from that owner is active.
    ''' </summary>
    Public Sub StartFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String, ByVal MantainPath As Boolean) Implements IClient.StartFileDownload
        ' Upper-cased to match the sender names jobs are made with.
        FileOwner = FileOwner.ToUpper
        ' A second request for the same file is ignored.
        If _blackBoard.IsDownloadInProgress(FileOwner, FileNamePath) Then Exit Sub
        Dim download As New P2PJobItemFileDownload(FileOwner, FileNamePath, Nothing)
        download.MantainPath = MantainPath
        ' Locked when the blackboard already returns a download for that owner, so each owner
        ' serves one file at a time.
        download.Locked = _blackBoard.GetDownloadJob(FileOwner, False) IsNot Nothing
        _blackBoard.AddItem(download)
        RaiseEvent PeerModified(FileOwner)
    End Sub

    ''' <summary>
    ''' Tells the owner, deletes the partial file and removes the job.
    ''' </summary>
    Public Sub AbortFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String) Implements IClient.AbortFileDownload
        Dim download As P2PJobItemFileDownload = _blackBoard.GetDownloadJob(FileOwner, FileNamePath)
        If download Is Nothing Then Exit Sub
        ' The owner is told before the partial file is deleted.
        download.SendAbort(_smtpManager, _clientID, False)
        download.DeleteFromDisk()
        download.ToRemove = True
        _blackBoard.RemoveItemToRemove()
        ' Lets the owner's next queued download start.
        _blackBoard.UnlockDownloadJob(FileOwner)
    End Sub

    Public Sub AbortAllDownloads(ByVal FileOwner As String) Implements IClient.AbortAllDownloads
        Dim downloads As List(Of P2PJobItemFileDownload) = _blackBoard.GetListOfDownloadingJobs(FileOwner.ToUpper)
        If downloads.Count = 0 Then Exit Sub
        ' One abort message, sent through the first download with its last argument True, stands
        ' for all of them.
        downloads(0).SendAbort(_smtpManager, _clientID, True)
        For Each download As P2PJobItemFileDownload In downloads
            download.DeleteFromDisk()
        Next
        _blackBoard.RemoveAllDownloads(FileOwner.ToUpper)
        _blackBoard.RemoveItemToRemove()
    End Sub

    ''' <summary>
    ''' The download stays queued, locked.
    ''' </summary>
    Public Sub StopFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String) Implements IClient.StopFileDownload
        Dim download As P2PJobItemFileDownload = _blackBoard.GetDownloadJob(FileOwner, FileNamePath)
        ' CheckFiles skips locked downloads, so nothing more is asked until UnlockFileDownload.
        If download IsNot Nothing Then download.Locked = True
    End Sub

    Public Sub UnlockFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String) Implements IClient.UnlockFileDownload
        Dim download As P2PJobItemFileDownload = _blackBoard.GetDownloadJob(FileOwner, FileNamePath)
        ' The next file check takes it up again.
        If download IsNot Nothing Then download.Locked = False
    End Sub

    ''' <summary>
    ''' The active download asks again, at the next file check, for its info or pending blocks.
    ''' </summary>
    Public Sub ResendPendingRequestBlock(ByVal FileOwner As String) Implements IClient.ResendPendingRequestBlock
        Dim download As P2PJobItemFileDownload = _blackBoard.GetDownloadJob(FileOwner, False)
        If download Is Nothing Then Exit Sub
        ' With the flag cleared, a download still waiting for its info asks again at once.
        download.WaitingInfoArrival = False
        ' Clears the pending blocks so they count as free at the next check.
        download.CleanSequenceBlockPending(download.TotalBlocks)
    End Sub

    Public Function IsDownloadingFromPeer(ByVal PeerID As String) As String Implements IClient.IsDownloadingFromPeer
        Return _blackBoard.GetFileNameOfDownloadInProgress(PeerID.ToUpper)
    End Function

    Public Function TotalBlockDownloadingFromPeer(ByVal PeerID As String) As Long Implements IClient.TotalBlockDownloadingFromPeer
        Return _blackBoard.GetTotalBlockForDownloadInProgress(PeerID.ToUpper)
    End Function

    Public Function GetXMLPath() As String Implements IClient.GetXMLPath
        Return Constants.PATHFILELIST
    End Function

    Public Function GetPathDownloadedFiles() As String Implements IClient.GetPathDownloadedFiles
        Return Constants.PATHDOWNLOAD
    End Function

    Public Function GetPathTempDownloadedFiles() As String Implements IClient.GetPathTempDownloadedFiles
        Return Constants.PATHTEMP
    End Function
#End Region

#Region "Uploads"
    ''' <summary>
    ''' Sends the next block request, taking the peers in turn. A request is done after one try:
    ''' a block that does not arrive is asked again by the peer.
    ''' </summary>
    Private Sub CheckUploadRequests()
        Dim request As P2PJobItemBlockRequest
        SyncLock JobLock
            ' ServedPeers is passed so those peers are passed over: peer A with three requests and
            ' B with one are served A, B, A, A.
            request = _blackBoard.GetItemOfTypeP2PJobItemBlockRequest(ServedPeers)
            If request Is Nothing AndAlso ServedPeers.Count > 0 Then
                ' When only served peers have requests left, a new round starts.
                ServedPeers.Clear()
                request = _blackBoard.GetItemOfTypeP2PJobItemBlockRequest(ServedPeers)
            End If
            If request Is Nothing Then Exit Sub
            ServedPeers.Add(request.From.ToUpper)
            ' Marked under the lock; the mail is sent outside it so the other loops aren't held up
            ' during the send.
            request.SendBlockInProgress = True
        End SyncLock
        RaiseEvent UploadingMessage(request.From)
        ' A request marked for removal meanwhile is not sent; the speed is reported only when the
        ' send returned True.
        If Not request.ToRemove AndAlso request.SendBlock(_smtpManager, _clientID) Then RaiseEvent NotifyUlSpeed(CInt(request.UploadSpeed))
        RaiseEvent UploadingMessageStopped(request.From)
        SyncLock JobLock
            request.SendBlockInProgress = False
            ' Removed whether the send worked or not.
            request.ToRemove = True
            _blackBoard.RemoveItemToRemove()
        End SyncLock
        RaiseEvent UploadProgressChanged()
    End Sub
#End Region

#Region "File lists"
    ''' <summary>
    ''' Without Force, the list is asked only when none from that peer is kept.
    ''' </summary>
    Public Function RefreshFileListAsync(ByVal PeerID As String, ByVal Force As Boolean) As Boolean Implements IClient.RefreshFileListAsync
        ' False means nothing was asked; True means a thread was started, not that the mail went
        ' out.
        If Not Force AndAlso FileListManager.GetShareFileList(PeerID, ListType.DownloadableItems) IsNot Nothing Then Return False
        Call New Thread(Sub() RefreshFileList(New Object() {PeerID})) With {.IsBackground = True}.Start()
        Return True
    End Function

    ''' <summary>
    ''' paramRefresh(0) is the peer whose list is asked.
    ''' </summary>
    Public Function RefreshFileList(ByVal paramRefresh() As Object) As Boolean Implements IClient.RefreshFileList
        ' The result is whether SMTP took the message.
        Return _smtpManager.SendMessageSSL(_clientID, CStr(paramRefresh(0)), P2PJobItem.InfoBody("FILELISTREQUEST"), False, False, "")
    End Function

    Public Sub RefreshFileListAllPeers(Optional ByVal Async As Boolean = False) Implements IClient.RefreshFileListAllPeers
        ' A copy is walked, so the list can change while requests go out.
        For Each peer As String In _authPeerList.ToArray
            If Async Then RefreshFileListAsync(peer, True) Else RefreshFileList(New Object() {peer})
        Next
    End Sub

    ''' <summary>
    ''' Sends the peer the list shared with it, unasked.
    ''' </summary>
    Public Sub ForceSendFileList(ByVal ToPeer As String) Implements IClient.ForceSendFileList
        ' The request job is built here and used once; it never goes on the blackboard.
        Call New P2PJobItemFileListRequest(ToPeer.ToUpper, Nothing, Nothing).SendFileList(_smtpManager, _clientID)
    End Sub
#End Region

    Private Sub WriteLog(ByVal message As String)
        If Not _log Then Exit Sub
        ' Each line goes both to the plain log event and to the Log tab.
        RaiseEvent LogMessage(message)
        RaiseEvent LogMessageTab(message, FormLog.TabEnum.Log)
    End Sub

    Private Sub WriteDebug(ByVal message As String)
        If Not _debug Then Exit Sub
        ' Each line goes both to the debug event and to the Debug tab.
        RaiseEvent DebugMessage(message)
        RaiseEvent LogMessageTab(message, FormLog.TabEnum.Debug)
    End Sub

End Class

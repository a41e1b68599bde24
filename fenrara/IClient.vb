' Declares the contract between a peer-to-peer file-sharing client and its user interface. Events
' carry progress, logging, peer-list and mailbox changes outward as plain strings and numbers.
' Properties and Load/Save pairs expose the client's settings and four peer-name lists. Start,
' Stop and pause members drive four separate background checks. The remaining members start and
' control downloads and refresh remote file lists.
Imports System.Windows.Threading
Imports System.Data.SqlClient


Public Interface IClient


#Region "EVENTI DA GUI"
    ''' <summary>
    ''' Handlers receive only strings, numbers and a SortedList keyed by string, so a listener never
    ''' needs the client's job objects; FileList arrives whole for one PeerID.
    ''' </summary>
    Event RemoteFileListUpdated(ByVal PeerID As String, ByVal FileList As SortedList(Of String, FileListItem))
    Event IdleTrigger()
    Event SetLedStatus(ByVal status As String)
    Event LogMessage(ByVal message As String)
    ''' <summary>
    ''' Same as LogMessage, but also names the log tab to use through the FormLog.TabEnum type.
    ''' </summary>
    Event LogMessageTab(ByVal message As String, ByVal TabIndex As FormLog.TabEnum)
    Event DebugMessage(ByVal message As String)
    ''' <summary>
    ''' Progress for one file is CurrentBlock against TotalBlock, so 25 and 100 would mean a quarter
    ''' done; the signature does not say whether counting starts at 0 or 1.
    ''' </summary>
    Event P2PFileBlockReceived(ByVal FileID As Long, ByVal TotalBlock As Long, ByVal CurrentBlock As Long)
    Event AuthorizationRequest(ByVal PeerName As String)
    Event UploadProgressChanged()

    Event DownloadProgressChanged(ByVal PeerID As String, ByVal status As String)
    Event DownloadingMessage(ByVal Sender As String)
    Event DownloadingMessageStopped(ByVal Sender As String)
    Event UploadingMessage(ByVal Recipient As String)
    Event UploadingMessageStopped(ByVal Recipient As String)
    Event NotifyNumberOfMessageInMailbox(ByVal value As Integer)
    Event NotifyDlSpeed(ByVal value As Integer)
    Event NotifyUlSpeed(ByVal value As Integer)
    Event PeerAdded(ByVal PeerName As String, ByVal Status As Integer)
    Event PeerRemoved(ByVal PeerName As String)
    Event PeerModified(ByVal PeerName As String)
#End Region

    ''' <summary>
    ''' Read-only status flags for the sending and receiving mail links.
    ''' </summary>
    ReadOnly Property SMTPOnline() As Boolean
    ReadOnly Property POPOnline() As Boolean
    ReadOnly Property DownloadList() As ArrayList
    ReadOnly Property UploadList() As ArrayList
    ReadOnly Property BlackBoardJobToDo() As BlackBoardMessage

    'PUBLIC PROPERTIES
    'property per accedere alle info utente
    ReadOnly Property BlockSize() As Long
    ReadOnly Property AllowTOP() As Boolean
    ReadOnly Property PathDownload() As String
    ReadOnly Property AutoOpenDlFolder() As Boolean
    'Property
    ReadOnly Property UIDLList As List(Of String)
    ''' <summary>
    ''' Each of these lists, and UIDLList above, has a matching Load and Save member below, so its
    ''' contents can be reloaded and persisted apart from the other lists.
    ''' </summary>
    ReadOnly Property AuthPeerList As List(Of String)
    ReadOnly Property WaitPeerList As List(Of String)
    ReadOnly Property BlockPeerList As List(Of String)
    'Load
    Sub LoadUIDLList()
    Sub LoadAuthPeerList()
    Sub LoadWaitPeerList()
    Sub LoadBlockPeerList()
    'Save
    Sub SaveUIDLList()
    Sub SaveAuthPeerList()
    Sub SaveWaitPeerList()
    Sub SaveBlockPeerList()
    'Methods
    Sub BlockPeer(ByVal PeerName As String)
    Sub RemoveAuthorizedPeer(ByVal PeerName As String)
    Sub AddAuthorizedPeer(ByVal PeerName As String)
    ''' <summary>
    ''' SendAuthorizationRequest and SendAuthorizationRequestAsync take the same argument and differ
    ''' only in their blocking variant, so callers choose by whether they can wait.
    ''' </summary>
    Sub SendAutorizationToPeer(ByVal PeerName As String)
    Sub DenyAuthorization(ByVal PeerName As String)
    Sub SendAuthorizationRequest(ByVal PeerName As String)
    Sub SendAuthorizationRequestAsync(ByVal PeerName As String)


    'Method
    Sub StartPOPCheck()
    Sub StopPOPCheck()
    ''' <summary>
    ''' The POP, file, job-to-do and upload-request checks each get Start, Stop and a Boolean pause
    ''' setter; which value of startStop pauses is decided by the implementing class.
    ''' </summary>
    Sub SetPausePOPCheck(ByVal startStop As Boolean)

    Sub StartFileCheck()
    Sub StopFileCheck()
    Sub SetPauseFileCheck(ByVal startStop As Boolean)

    Sub StartJobToDoCheck()
    Sub StopJobToDoCheck()
    Sub SetPauseJobToDoCheck(ByVal startStop As Boolean)

    Sub StartUploadRequestCheck()
    Sub StopUploadRequestCheck()
    Sub SetPauseUploadRequestCheck(ByVal startStop As Boolean)

    ''' <summary>
    ''' A download is keyed by FileOwner plus FileNamePath, and Abort, Stop and Unlock take that
    ''' same pair; AbortAllDownloads takes only the owner, so it covers every file from that peer.
    ''' </summary>
    Sub StartFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String, ByVal MantainPath As Boolean)
    Sub AbortFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String)
    Sub AbortAllDownloads(ByVal FileOwner As String)
    Sub StopFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String)
    Sub UnlockFileDownload(ByVal FileOwner As String, ByVal FileNamePath As String)
    Sub ResendPendingRequestBlock(ByVal FileOwner As String)
    Sub ForceSendFileList(ByVal ToPeer As String)

    Sub StopClient()
    Sub PauseClient()
    Sub ResumeClient()

    ''' <summary>
    ''' RefreshFileList takes its arguments as an untyped Object array, so callers and the
    ''' implementation must agree on element order and types; RefreshFileListAsync takes them typed.
    ''' </summary>
    Sub RefreshFileListAllPeers(Optional ByVal Async As Boolean = False)
    Function RefreshFileList(ByVal paramRefresh() As Object) As Boolean
    Function RefreshFileListAsync(ByVal PeerID As String, ByVal Force As Boolean) As Boolean

    Function ContainsPeer(ByVal PeerID As String) As Boolean
    ''' <summary>
    ''' Returns a String rather than a Boolean, so callers must not treat it as a flag.
    ''' </summary>
    Function IsDownloadingFromPeer(ByVal PeerID As String) As String
    Function TotalBlockDownloadingFromPeer(ByVal PeerID As String) As Long

    Function GetXMLPath() As String
    Function GetPathDownloadedFiles() As String
    Function GetPathTempDownloadedFiles() As String
    Function GetPeerName() As String
    Function CheckIfOpenSite() As Boolean
    Function LoadFromEML(ByVal EMLFileName As String) As Boolean
    ''' <summary>
    ''' The extra Boolean exists only to tell this overload apart from the one above, because both
    ''' would otherwise take a single String.
    ''' </summary>
    Function LoadFromEML(ByVal emlContent As String, ByVal [void] As Boolean) As Boolean

End Interface

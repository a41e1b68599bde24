''' <summary>
''' Tracks one download, keyed by FileOwner and FilePathName. LoadInfo or LoadInfoAndData fills in
''' the file size, block size and block count; InfoLoaded and WaitingInfoArrival record that step.
''' RequestInfo, RequestBlock and RequestBlockSequence send requests through an SmtpClientSSL passed
''' by reference. RequestBlockSequence also hands back the requested sequence through its ByRef
''' string. AddBlock takes each received block. The pending and downloaded counters,
''' ReceivedBlockStatus and the two Clean methods track outstanding blocks. LoadInfo takes the total
''' as Long while TotalBlocks is Integer. DownloadProgress and DownloadCompleted report each
''' download to its listeners.
''' </summary>
Public Interface IP2PJobItemFileDownload
    Inherits IP2PJobItem

    ReadOnly Property Status() As String
    ReadOnly Property PercentageCompleted() As Double
    ReadOnly Property ButtonAbortStatus() As System.Windows.Visibility
    ReadOnly Property ButtonStartStatus() As System.Windows.Visibility

    Property FileCode() As String
    Property FileOwner() As String
    Property FilePathName() As String
    Property TotalBlocks() As Integer
    Property BlockSize() As Long
    Property FileSize() As Long
    Property LastBlockSize() As Long
    Property InfoLoaded() As Boolean
    Property LastRequestTimeStamp() As Date
    Property ReceivedBlockStatus() As String
    Property WaitingInfoArrival() As Boolean
    Property Locked() As Boolean
    Property ToRemove() As Boolean
    Property MantainPath() As Boolean

    Sub AddBlock(ByVal jobItem As P2PJobItemBlockReceived)
    Sub LoadInfo(ByVal _fileSize As Long, ByVal _lastBlockSize As Long, ByVal _totalBlocks As Long)
    Sub LoadInfoAndData(ByVal jobItem As P2PJobItemInfoAndDataReceived)
    Sub CleanBlockPending()
    Sub CleanSequenceBlockPending(ByVal NumberOfBlocks As Integer)
    Sub DeleteFromDisk()
    Function RequestInfo(ByRef SmtpManager As SmtpClientSSL, ByVal _smtpUser As String) As Boolean
    Function RequestBlock(ByRef SmtpManager As SmtpClientSSL, ByVal _smtpUser As String) As Long
    Function RequestBlockSequence(ByRef SmtpManager As SmtpClientSSL, ByVal smtpUser As String, ByVal MaximumNumberOfSimultaneousRequest As Integer, ByRef blockSequenceToRequest As String) As Integer
    Function SendAbort(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String, ByVal ForAll As Boolean) As Boolean
    Function GetNumberOfBlockPending() As Long
    Function GetNumberOfBlockDownloaded() As Long
    Function GetBlockSequenceNeeded(ByVal NumberOfBlocks As Integer) As String

    Event DownloadProgress(ByVal PeerId As String, ByVal status As String)
    Event DownloadCompleted(ByVal PeerId As String)

End Interface

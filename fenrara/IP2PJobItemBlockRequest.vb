''' <summary>
''' Single-block request. PausedSince records when Paused was set.
''' </summary>
Public Interface IP2PJobItemBlockRequest
    Inherits IP2PJobItemP2P


    Property FilePathName() As String
    Property FileSize() As Long
    Property TotalBlocks() As Integer
    Property RequestedBlock() As Integer
    Property BlockSize() As Long
    Property LastBlockSize() As Long
    Property ToRemove() As Boolean
    Property Paused() As Boolean
    Property SendBlockInProgress() As Boolean
    ''' <summary>
    ''' These three are read-only through this interface, so callers holding it cannot assign
    ''' UploadSpeed, PausedSince or Status.
    ''' </summary>
    ReadOnly Property UploadSpeed() As Double
    ReadOnly Property PausedSince() As Date
    ReadOnly Property Status() As String

    ''' <summary>
    ''' The SMTP client is passed ByRef, so an implementation may replace the caller's client
    ''' instance as well as use it to send the block.
    ''' </summary>
    Function SendBlock(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String) As Boolean
End Interface

''' <summary>
''' A peer's request for several blocks of one file, listed as strings; SendBlock sends them through
''' an SmtpClientSSL passed by reference, and the read-only flags report progress and speed.
''' </summary>
Public Interface IP2PJobItemBlockSequenceRequest
    Inherits IP2PJobItemP2P

    Property FilePathName() As String
    Property FileSize() As Long
    Property TotalBlocks() As Integer
    Property RequestedBlocks() As List(Of String)
    Property BlockSize() As Long
    Property LastBlockSize() As Long
    Property ToRemove() As Boolean
    ReadOnly Property SendBlockInProgress() As Boolean
    ReadOnly Property UploadSpeed() As Double

    Function SendBlock(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String) As Boolean
End Interface

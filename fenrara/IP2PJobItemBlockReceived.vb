''' <summary>
''' One received data block, carrying its bytes in Attachment with its block number, byte range and
''' the whole file's size and block layout.
''' </summary>
Public Interface IP2PJobItemBlockReceived
    Inherits IP2PJobItemP2P


    Property FilePathName() As String
    Property FileSize() As Long
    Property TotalBlocks() As Integer
    Property BlockSize() As Long
    Property LastBlockSize() As Long
    Property BlockNumber() As Integer
    Property BlockPosFrom() As Long
    Property BlockPosTo() As Long

    Property Attachment() As Byte()


End Interface

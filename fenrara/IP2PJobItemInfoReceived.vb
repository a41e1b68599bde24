''' <summary>
''' Received size and block layout of one requested file.
''' </summary>
Public Interface IP2PJobItemInfoReceived
    Inherits IP2PJobItemP2P

    Property FilePathName() As String
    Property FileSize() As Long
    Property TotalBlocks() As Long
    Property LastBlockSize() As Long


End Interface

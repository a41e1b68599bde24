''' <summary>
''' A received abort notice for one transfer, naming the file through FilePathName.
''' </summary>
Public Interface IP2PJobItemAbortReceived
    Inherits IP2PJobItemP2P


    Property FilePathName() As String

End Interface

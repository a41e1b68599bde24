''' <summary>
''' A received list of a peer's shared files, which SaveFileList persists.
''' </summary>
Public Interface IP2PJobItemFileListReceived
    Inherits IP2PJobItemP2P

    Property ShareList() As List(Of FileListItem)

    Sub SaveFileList()
End Interface

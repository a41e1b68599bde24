''' <summary>
''' The base contract for every job item: a string UID that ForceUID can replace, text
''' serialization, and a FileManagerReader built over a file.
''' </summary>
Public Interface IP2PJobItem
    ReadOnly Property UID() As String
    Function GenerateFileReaderFromFile(ByVal attachmentSize As Long, ByVal filename As String, Optional ByVal filenameIsCrypted As Boolean = False) As FileManagerReader
    Function SerializeJob() As String
    Sub ForceUID(ByVal newUID As String)
End Interface

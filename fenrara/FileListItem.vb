''' <summary>
''' One shared file. Public fields so that XmlSerializer writes and reads it as it is.
''' </summary>
Public Structure FileListItem
    Public FileName As String
    Public FileNameAndPath As String
    Public FileSize As Long
End Structure

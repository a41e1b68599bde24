''' <summary>
''' A peer's request for this client's file list, answered by SendFileList.
''' </summary>
Public Interface IP2PJobItemFileListRequest
    Inherits IP2PJobItemP2P


    Sub SendFileList(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String)
End Interface

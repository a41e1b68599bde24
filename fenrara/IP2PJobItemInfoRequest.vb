''' <summary>
''' A peer's request for file info; SendInfo replies over mail and returns an Integer.
''' </summary>
Public Interface IP2PJobItemInfoRequest
    Inherits IP2PJobItemP2P


    Property FilePathName() As String
    ReadOnly Property UploadSpeed() As Double

    Function SendInfo(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String, ByVal attachmentSize As Long) As Integer
End Interface

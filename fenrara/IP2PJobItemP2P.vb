''' <summary>
''' Adds the mail sender, subject and body to the base job item contract.
''' </summary>
Public Interface IP2PJobItemP2P
    Inherits IP2PJobItem

    Property From() As String
    Property MailSubject() As String
    Property MailBody() As String
End Interface

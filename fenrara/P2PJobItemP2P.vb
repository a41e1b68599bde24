''' <summary>
''' A job that travels as e-mail: who sent it, and the subject and body of its message.
''' </summary>
Public Class P2PJobItemP2P
    Inherits P2PJobItem
    Implements IP2PJobItemP2P

    Protected _from As String
    Private _mailSubject As String
    Private _mailBody As String

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        _from = From
        _mailSubject = Subject
        _mailBody = Body
    End Sub

    Public Property From() As String Implements IP2PJobItemP2P.From
        Get
            Return _from
        End Get
        Set(ByVal value As String)
            _from = value
        End Set
    End Property

    Public Property MailSubject() As String Implements IP2PJobItemP2P.MailSubject
        Get
            Return _mailSubject
        End Get
        Set(ByVal value As String)
            _mailSubject = value
        End Set
    End Property

    Public Property MailBody() As String Implements IP2PJobItemP2P.MailBody
        Get
            Return _mailBody
        End Get
        Set(ByVal value As String)
            _mailBody = value
        End Set
    End Property

    ''' <summary>
    ''' A file is served only to a peer it is shared with.
    ''' </summary>
    Protected Function IsSharedWithSender(ByVal filePathName As String) As Boolean
        Dim sharedItems As List(Of FileListItem) = FileListManager.GetShareFileList(_from, ListType.SharedItems)
        Return sharedItems IsNot Nothing AndAlso sharedItems.Exists(Function(f As FileListItem) f.FileNameAndPath = filePathName)
    End Function

End Class

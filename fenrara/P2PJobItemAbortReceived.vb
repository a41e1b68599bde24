''' <summary>
''' The peer aborted the download of FilePathName (ABORTEVERYDOWNLOADSFORPEER: of every file).
''' </summary>
Public Class P2PJobItemAbortReceived
    Inherits P2PJobItemP2P
    Implements IP2PJobItemAbortReceived

    Private _FilePathName As String

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Property FilePathName() As String Implements IP2PJobItemAbortReceived.FilePathName
        Get
            Return _FilePathName
        End Get
        Set(ByVal value As String)
            _FilePathName = value
        End Set
    End Property

End Class

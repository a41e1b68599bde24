''' <summary>
''' Holds a file list received from a peer and stores it as that peer's downloadable items. The list
''' starts empty and may be replaced through ShareList before SaveFileList is called.
''' </summary>
Public Class P2PJobItemFileListReceived
    Inherits P2PJobItemP2P
    Implements IP2PJobItemFileListReceived

    Private _ShareList As List(Of FileListItem)
    Sub New(From As String, Subject As String, Body As String)
        MyBase.New(From, Subject, Body)
        _ShareList = New List(Of FileListItem)
    End Sub


    Public Property ShareList() As List(Of FileListItem) Implements IP2PJobItemFileListReceived.ShareList
        Get
            Return _ShareList
        End Get
        Set(ByVal value As List(Of FileListItem))
            _ShareList = value
        End Set
    End Property

    Public Sub SaveFileList() Implements IP2PJobItemFileListReceived.SaveFileList
        ' A failed save reaches the caller, which then reports no updated list.
        Try
            ' A list set to Nothing is skipped silently rather than saved.
            If _ShareList Is Nothing Then Exit Sub
            ' Upper-casing the sender keys the list the same way the request handler keys its
            ' lookup.
            FileListManager.SaveShareFileList(Me.From.ToUpper(), _ShareList, ListType.DownloadableItems)
        Catch ex As Exception
            Throw
        End Try

    End Sub

End Class

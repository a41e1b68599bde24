''' <summary>
''' A peer asks for several blocks of one file; the job loop turns it into one block request per
''' block.
''' </summary>
Public Class P2PJobItemBlockSequenceRequest
    Inherits P2PJobItemP2P
    Implements IP2PJobItemBlockSequenceRequest

    Private _FilePathName As String
    Private _FileSize As Long
    Private _TotalBlocks As Integer
    ''' <summary>
    ''' Block numbers are stored as text. GetBlockRequests converts each one with CInt, so every
    ''' entry must parse as an integer or the conversion throws.
    ''' </summary>
    Private _RequestedBlocks As New List(Of String)
    Private _BlockSize As Long
    Private _LastBlockSize As Long
    ''' <summary>
    ''' True only while SendBlock works through the blocks. It is read-only from outside.
    ''' </summary>
    Private _SendBlockInProgress As Boolean
    ''' <summary>
    ''' Holds the speed of the last block attempted, not an average over the sequence.
    ''' </summary>
    Private _uploadSpeed As Double

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Property FilePathName() As String Implements IP2PJobItemBlockSequenceRequest.FilePathName
        Get
            Return _FilePathName
        End Get
        Set(ByVal value As String)
            _FilePathName = value
        End Set
    End Property

    Public Property FileSize() As Long Implements IP2PJobItemBlockSequenceRequest.FileSize
        Get
            Return _FileSize
        End Get
        Set(ByVal value As Long)
            _FileSize = value
        End Set
    End Property

    Public Property TotalBlocks() As Integer Implements IP2PJobItemBlockSequenceRequest.TotalBlocks
        Get
            Return _TotalBlocks
        End Get
        Set(ByVal value As Integer)
            _TotalBlocks = value
        End Set
    End Property

    Public Property RequestedBlocks() As List(Of String) Implements IP2PJobItemBlockSequenceRequest.RequestedBlocks
        Get
            Return _RequestedBlocks
        End Get
        Set(ByVal value As List(Of String))
            _RequestedBlocks = value
        End Set
    End Property

    Public Property BlockSize() As Long Implements IP2PJobItemBlockSequenceRequest.BlockSize
        Get
            Return _BlockSize
        End Get
        Set(ByVal value As Long)
            _BlockSize = value
        End Set
    End Property

    Public Property LastBlockSize() As Long Implements IP2PJobItemBlockSequenceRequest.LastBlockSize
        Get
            Return _LastBlockSize
        End Get
        Set(ByVal value As Long)
            _LastBlockSize = value
        End Set
    End Property

    ''' <summary>
    ''' Maps onto the base class's RemoveFlag, as in the single block request.
    ''' </summary>
    Public Property ToRemove() As Boolean Implements IP2PJobItemBlockSequenceRequest.ToRemove
        Get
            Return RemoveFlag
        End Get
        Set(ByVal value As Boolean)
            RemoveFlag = value
        End Set
    End Property

    Public ReadOnly Property SendBlockInProgress() As Boolean Implements IP2PJobItemBlockSequenceRequest.SendBlockInProgress
        Get
            Return _SendBlockInProgress
        End Get
    End Property

    Public ReadOnly Property UploadSpeed() As Double Implements IP2PJobItemBlockSequenceRequest.UploadSpeed
        Get
            Return _uploadSpeed
        End Get
    End Property

    ''' <summary>
    ''' One block request per requested block, from the same peer for the same file.
    ''' </summary>
    Public Function GetBlockRequests() As List(Of P2PJobItemBlockRequest)
        ' Each call builds new request objects, so pausing or flagging one of them does not carry
        ' over to a later call.
        Dim requests As New List(Of P2PJobItemBlockRequest)
        For Each block As String In _RequestedBlocks
            ' Each request keeps the sequence's sender, subject and body, so its SendBlock replies
            ' to the same peer and checks sharing for that peer.
            Dim request As New P2PJobItemBlockRequest(_from, MailSubject, MailBody)
            request.FilePathName = _FilePathName
            request.FileSize = _FileSize
            request.TotalBlocks = _TotalBlocks
            ' The list order is kept: entries "1", "2" and "5" give three requests for blocks 1, 2
            ' and 5 in that order.
            request.RequestedBlock = CInt(block)
            request.BlockSize = _BlockSize
            request.LastBlockSize = _LastBlockSize
            requests.Add(request)
        Next
        Return requests
    End Function

    ''' <summary>
    ''' Sends every requested block in turn; False when any of them was not sent.
    ''' </summary>
    Public Function SendBlock(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String) As Boolean Implements IP2PJobItemBlockSequenceRequest.SendBlock
        ' The flag starts True, so an empty list returns True without sending anything.
        Dim sent As Boolean = True
        _SendBlockInProgress = True
        For Each request As P2PJobItemBlockRequest In GetBlockRequests()
            ' A failure does not stop the loop. For blocks 1, 2 and 5 where 2 fails, blocks 1 and
            ' 5 are still sent and the result is False.
            If Not request.SendBlock(smtpManager, smtpUser) Then sent = False
            ' Copied after every attempt. A failed request never sets its speed, so a failure
            ' makes this 0 until the next success.
            _uploadSpeed = request.UploadSpeed
        Next
        _SendBlockInProgress = False
        Return sent
    End Function

End Class

Imports System.ComponentModel

''' <summary>
''' A peer asks for one block of a file shared with it; the upload loop answers it with SendBlock.
''' </summary>
Public Class P2PJobItemBlockRequest
    Inherits P2PJobItemP2P
    Implements IP2PJobItemBlockRequest
    Implements INotifyPropertyChanged

    Private _FilePathName As String
    Private _FileSize As Long
    Private _TotalBlocks As Integer
    ''' <summary>
    ''' A 1-based block number. It comes from the BLOCKREQUEST body or from GetBlockRequests, and it
    ''' is the block SendBlock reads and names in its reply.
    ''' </summary>
    Private _RequestedBlock As Integer
    ''' <summary>
    ''' SendBlock builds its file reader with this size, so the block read for RequestedBlock is cut
    ''' the way the requester counts blocks.
    ''' </summary>
    Private _BlockSize As Long
    Private _LastBlockSize As Long
    Private _Paused As Boolean
    ''' <summary>
    ''' Holds when the request last went from not paused to paused. Unpausing leaves the old value
    ''' in place.
    ''' </summary>
    Private _PausedSince As Date
    ''' <summary>
    ''' Only the property setter changes this; SendBlock does not set it itself. Each change
    ''' refreshes Status.
    ''' </summary>
    Private _SendBlockInProgress As Boolean
    ''' <summary>
    ''' Holds the KBPerSecond figure of the last successful send. A failed send leaves the previous
    ''' value.
    ''' </summary>
    Private _uploadSpeed As Double

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Property FilePathName() As String Implements IP2PJobItemBlockRequest.FilePathName
        Get
            Return _FilePathName
        End Get
        Set(ByVal value As String)
            _FilePathName = value
        End Set
    End Property

    Public Property FileSize() As Long Implements IP2PJobItemBlockRequest.FileSize
        Get
            Return _FileSize
        End Get
        Set(ByVal value As Long)
            _FileSize = value
        End Set
    End Property

    Public Property TotalBlocks() As Integer Implements IP2PJobItemBlockRequest.TotalBlocks
        Get
            Return _TotalBlocks
        End Get
        Set(ByVal value As Integer)
            _TotalBlocks = value
        End Set
    End Property

    Public Property RequestedBlock() As Integer Implements IP2PJobItemBlockRequest.RequestedBlock
        Get
            Return _RequestedBlock
        End Get
        Set(ByVal value As Integer)
            _RequestedBlock = value
        End Set
    End Property

    Public Property BlockSize() As Long Implements IP2PJobItemBlockRequest.BlockSize
        Get
            Return _BlockSize
        End Get
        Set(ByVal value As Long)
            _BlockSize = value
        End Set
    End Property

    Public Property LastBlockSize() As Long Implements IP2PJobItemBlockRequest.LastBlockSize
        Get
            Return _LastBlockSize
        End Get
        Set(ByVal value As Long)
            _LastBlockSize = value
        End Set
    End Property

    ''' <summary>
    ''' Maps onto the base class's RemoveFlag.
    ''' </summary>
    Public Property ToRemove() As Boolean Implements IP2PJobItemBlockRequest.ToRemove
        Get
            Return RemoveFlag
        End Get
        Set(ByVal value As Boolean)
            RemoveFlag = value
        End Set
    End Property

    Public Property Paused() As Boolean Implements IP2PJobItemBlockRequest.Paused
        Get
            Return _Paused
        End Get
        Set(ByVal value As Boolean)
            ' Only a change from not paused to paused stamps the time, so setting True twice keeps
            ' the first stamp.
            If value AndAlso Not _Paused Then _PausedSince = Now
            _Paused = value
            ' Raised for "Status" rather than "Paused" because Status is the text whose value
            ' depends on this flag.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
        End Set
    End Property

    Public Property SendBlockInProgress() As Boolean Implements IP2PJobItemBlockRequest.SendBlockInProgress
        Get
            Return _SendBlockInProgress
        End Get
        Set(ByVal value As Boolean)
            _SendBlockInProgress = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
        End Set
    End Property

    Public ReadOnly Property UploadSpeed() As Double Implements IP2PJobItemBlockRequest.UploadSpeed
        Get
            Return _uploadSpeed
        End Get
    End Property

    Public ReadOnly Property PausedSince() As Date Implements IP2PJobItemBlockRequest.PausedSince
        Get
            Return _PausedSince
        End Get
    End Property

    Public ReadOnly Property Status() As String Implements IP2PJobItemBlockRequest.Status
        Get
            ' Paused wins over an ongoing send. A request paused while sending block 3 of 10 still
            ' shows "Paused".
            If _Paused Then Return "Paused"
            ' For example, "Sending block 3 of 10". Without a send in progress, the next line
            ' gives "Waiting: block 3 of 10".
            If _SendBlockInProgress Then Return "Sending block " & _RequestedBlock & " of " & _TotalBlocks
            Return "Waiting: block " & _RequestedBlock & " of " & _TotalBlocks
        End Get
    End Property

    ''' <summary>
    ''' Sends BLOCKRECEIVED with the block and its MD5 as attachment. False when the file is not
    ''' shared with the peer, the block can't be read or the message can't be sent.
    ''' </summary>
    Public Function SendBlock(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String) As Boolean Implements IP2PJobItemBlockRequest.SendBlock
        ' Both checks come before any reader is opened. A file that is not shared with the sender,
        ' or that is missing on disk, is never read.
        If Not IsSharedWithSender(_FilePathName) OrElse Not IO.File.Exists(_FilePathName) Then Return False
        Dim reader As FileManagerReader
        Try
            ' If the reader cannot be built, SendBlock returns False instead of letting the
            ' exception escape.
            reader = GenerateFileReaderFromFile(_BlockSize, _FilePathName)
        Catch ex As Exception
            Return False
        End Try
        Try
            ' The result holds the block bytes followed by their MD5, which is the layout
            ' WriteBlock on the receiving side checks. Nothing means the block could not be read.
            Dim data() As Byte = reader.GetBlockAndMD5(_RequestedBlock)
            If data Is Nothing Then Return False
            ' Timing starts before the body is built, so the speed covers building the body as
            ' well as the SMTP send.
            Dim started As Date = Now
            ' The size, count and block figures come from the owner's reader, not from the
            ' request. The receiver's LoadInfo therefore gets the owner's view of the file.
            Dim body As String = InfoBody("BLOCKRECEIVED", "FilePathName", _FilePathName, "FileSize", reader.FileLength, "TotalBlocks", reader.NumberOfBlocks, "BlockSize", reader.BlockSize, "LastBlockSize", reader.NumberOfBytesOfLastBlock,
                                          "BlockNumber", _RequestedBlock, "BlockPosFrom", reader.GetBlockStartPosition(_RequestedBlock), "BlockPosTo", reader.GetBlockEndPosition(_RequestedBlock))
            ' The reply goes to the requesting peer, _from, with an attachment named after the
            ' block, such as "block7". A failed send returns False and leaves the speed unchanged.
            If Not smtpManager.SendMessageSSL(smtpUser, _from, body, True, False, "block" & _RequestedBlock, data) Then Return False
            ' The speed is measured over data.Length, which includes the 16 MD5 bytes.
            _uploadSpeed = KBPerSecond(data.Length, started)
            Return True
        Finally
            ' Finally runs on every exit after the reader exists, including the early Return False
            ' on a missing block, so the file is always released.
            reader.FinalizeRead()
        End Try
    End Function

End Class

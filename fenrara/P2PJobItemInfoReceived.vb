''' <summary>
''' The owner's answer to an info request: size, block count and size of the last block.
''' </summary>
Public Class P2PJobItemInfoReceived
    Inherits P2PJobItemP2P
    Implements IP2PJobItemInfoReceived

    ''' <summary>
    ''' These four fields carry the values SendInfo writes into the answer body: the owner's path,
    ''' reader.FileLength, reader.NumberOfBlocks and reader.NumberOfBytesOfLastBlock. For a
    ''' 2500-byte file read in 1000-byte blocks, that gives FileSize 2500, TotalBlocks 3 and
    ''' LastBlockSize 500, as the reader test asserts.
    ''' </summary>
    Private _FilePathName As String
    Private _FileSize As Long
    Private _TotalBlocks As Long
    Private _LastBlockSize As Long

    ''' <summary>
    ''' Only the message fields are kept here. The four info properties stay at Nothing or 0 until
    ''' they are set.
    ''' </summary>
    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Property FilePathName() As String Implements IP2PJobItemInfoReceived.FilePathName
        Get
            Return _FilePathName
        End Get
        Set(ByVal value As String)
            _FilePathName = value
        End Set
    End Property

    Public Property FileSize() As Long Implements IP2PJobItemInfoReceived.FileSize
        Get
            Return _FileSize
        End Get
        Set(ByVal value As Long)
            _FileSize = value
        End Set
    End Property

    Public Property TotalBlocks() As Long Implements IP2PJobItemInfoReceived.TotalBlocks
        Get
            Return _TotalBlocks
        End Get
        Set(ByVal value As Long)
            _TotalBlocks = value
        End Set
    End Property

    ''' <summary>
    ''' Equals the block size when the file divides evenly. For the 3000-byte, 1000-byte-block case
    ''' that is 1000, not 0.
    ''' </summary>
    Public Property LastBlockSize() As Long Implements IP2PJobItemInfoReceived.LastBlockSize
        Get
            Return _LastBlockSize
        End Get
        Set(ByVal value As Long)
            _LastBlockSize = value
        End Set
    End Property

End Class

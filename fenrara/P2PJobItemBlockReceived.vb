''' <summary>
''' One block of a file in download: its place in the file and, as attachment, its bytes
''' followed by their MD5.
''' </summary>
Public Class P2PJobItemBlockReceived
    Inherits P2PJobItemP2P
    Implements IP2PJobItemBlockReceived

    ''' <summary>
    ''' The path as the sender names it in the BLOCKRECEIVED body. AddBlock does not read it, so
    ''' choosing the matching download job is left to whoever calls AddBlock.
    ''' </summary>
    Private _FilePathName As String
    Private _FileSize As Long
    ''' <summary>
    ''' AddBlock passes TotalBlocks, FileSize and LastBlockSize to LoadInfo. A block that arrives
    ''' before any info can therefore set up the download on its own.
    ''' </summary>
    Private _TotalBlocks As Integer
    ''' <summary>
    ''' LoadInfo works out its own block size from FileSize, LastBlockSize and TotalBlocks, so this
    ''' value is not what places the block in the file.
    ''' </summary>
    Private _BlockSize As Long
    Private _LastBlockSize As Long
    ''' <summary>
    ''' The number is 1-based and comes from the sender's RequestedBlock. WriteBlock ignores numbers
    ''' below 1 or above TotalBlocks.
    ''' </summary>
    Private _BlockNumber As Integer
    ''' <summary>
    ''' These are the byte bounds the sender's reader reports for the block. WriteBlock positions
    ''' the block by BlockNumber times its own block size instead.
    ''' </summary>
    Private _BlockPosFrom As Long
    Private _BlockPosTo As Long
    ''' <summary>
    ''' The block's bytes followed by 16 MD5 bytes. For a 1000-byte block the array holds 1016
    ''' bytes, and WriteBlock rejects any other length.
    ''' </summary>
    Private _Attachment() As Byte

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Property FilePathName() As String Implements IP2PJobItemBlockReceived.FilePathName
        Get
            Return _FilePathName
        End Get
        Set(ByVal value As String)
            _FilePathName = value
        End Set
    End Property

    Public Property FileSize() As Long Implements IP2PJobItemBlockReceived.FileSize
        Get
            Return _FileSize
        End Get
        Set(ByVal value As Long)
            _FileSize = value
        End Set
    End Property

    Public Property TotalBlocks() As Integer Implements IP2PJobItemBlockReceived.TotalBlocks
        Get
            Return _TotalBlocks
        End Get
        Set(ByVal value As Integer)
            _TotalBlocks = value
        End Set
    End Property

    Public Property BlockSize() As Long Implements IP2PJobItemBlockReceived.BlockSize
        Get
            Return _BlockSize
        End Get
        Set(ByVal value As Long)
            _BlockSize = value
        End Set
    End Property

    Public Property LastBlockSize() As Long Implements IP2PJobItemBlockReceived.LastBlockSize
        Get
            Return _LastBlockSize
        End Get
        Set(ByVal value As Long)
            _LastBlockSize = value
        End Set
    End Property

    Public Property BlockNumber() As Integer Implements IP2PJobItemBlockReceived.BlockNumber
        Get
            Return _BlockNumber
        End Get
        Set(ByVal value As Integer)
            _BlockNumber = value
        End Set
    End Property

    Public Property BlockPosFrom() As Long Implements IP2PJobItemBlockReceived.BlockPosFrom
        Get
            Return _BlockPosFrom
        End Get
        Set(ByVal value As Long)
            _BlockPosFrom = value
        End Set
    End Property

    Public Property BlockPosTo() As Long Implements IP2PJobItemBlockReceived.BlockPosTo
        Get
            Return _BlockPosTo
        End Get
        Set(ByVal value As Long)
            _BlockPosTo = value
        End Set
    End Property

    Public Property Attachment() As Byte() Implements IP2PJobItemBlockReceived.Attachment
        Get
            Return _Attachment
        End Get
        Set(ByVal value As Byte())
            _Attachment = value
        End Set
    End Property

End Class

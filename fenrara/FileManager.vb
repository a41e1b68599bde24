Imports System.Security.Cryptography

''' <summary>
''' Block arithmetic of a file split for sending. Blocks are numbered from 1.
''' </summary>
Public Class FileManager
    Protected _fileName As String
    Protected _filePathAndName As String
    Protected _maximumBlockSize As Long
    Protected _fileLength As Long
    Protected _numberOfBlocks As Long
    Protected _blockSize As Long
    Protected _numberOfBytesOfLastBlock As Long

    ''' <summary>
    ''' The block size asked for, or DEFAULTBLOCKSIZE when none was given.
    ''' </summary>
    Public ReadOnly Property MaximumBlockSize() As Long
        Get
            If _maximumBlockSize <= 0 Then Return Constants.DEFAULTBLOCKSIZE
            Return _maximumBlockSize
        End Get
    End Property

    Public ReadOnly Property FileLength() As Long
        Get
            Return _fileLength
        End Get
    End Property

    Public ReadOnly Property NumberOfBlocks() As Long
        Get
            Return _numberOfBlocks
        End Get
    End Property

    Public ReadOnly Property BlockSize() As Long
        Get
            Return _blockSize
        End Get
    End Property

    Public ReadOnly Property NumberOfBytesOfLastBlock() As Long
        Get
            Return _numberOfBytesOfLastBlock
        End Get
    End Property

    ''' <summary>
    ''' The 16-byte MD5 digest of the bytes.
    ''' </summary>
    Public Shared Function CalculateMD5(ByVal bytes() As Byte) As Byte()
        Using md5 As MD5 = MD5.Create()
            Return md5.ComputeHash(bytes)
        End Using
    End Function

End Class

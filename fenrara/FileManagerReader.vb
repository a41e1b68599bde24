' Reads a file in fixed-size, 1-based blocks on top of the size fields held by FileManager. The
' constructor opens the file for shared reading and derives the block count, the block size and
' the size of the last block, which can be shorter. Every read seeks from the start before
' reading, so blocks can be fetched in any order from the one reader. FinalizeRead closes the
' reader and its stream, and reads after that fail.
Imports System.IO

Public Class FileManagerReader
    Inherits FileManager

    ''' <summary>
    ''' Kept open for the life of the instance; it wraps the file stream below.
    ''' </summary>
    Private binaryReader As BinaryReader
    Private fileStreamToSend As FileStream

    Public ReadOnly Property IsFileSmallerThanAttachment() As Boolean
        Get
            Return _isFileSmallerThanAttachment
        End Get
    End Property
    ''' <summary>
    ''' True when the whole file fits in one block.
    ''' </summary>
    Private _isFileSmallerThanAttachment As Boolean

    Sub New(ByVal FilePathAndName As String)
        _fileName = FilePathAndName
        CreateInstance(FilePathAndName)
    End Sub
    Sub New(ByVal FilePathAndName As String, ByVal MaximumSizeOfBlocks As Long)
        _filePathAndName = FilePathAndName
        _maximumBlockSize = MaximumSizeOfBlocks
        CreateInstance(FilePathAndName)
    End Sub
    Private Sub CreateInstance(ByVal FilePathAndName As String)
        Try
            fileStreamToSend = New FileStream(FilePathAndName, FileMode.Open, FileAccess.Read, FileShare.Read)
            binaryReader = New BinaryReader(fileStreamToSend)
            _fileLength = fileStreamToSend.Length
            ' A file of exactly MaximumBlockSize bytes, or an empty file, stays one block; an
            ' empty file gives one block of zero bytes.
            If _fileLength <= MaximumBlockSize Then
                _numberOfBlocks = 1
                _blockSize = _fileLength
                _numberOfBytesOfLastBlock = _fileLength
                _isFileSmallerThanAttachment = True
            Else
                ' Example: 2500 bytes with 1000-byte blocks gives 3 blocks, and the last holds
                ' 2500 - 2000 = 500 bytes; 3000 bytes give 3 blocks, the last a whole one.
                _numberOfBlocks = (_fileLength + MaximumBlockSize - 1) \ MaximumBlockSize
                _blockSize = MaximumBlockSize
                _numberOfBytesOfLastBlock = _fileLength - (_numberOfBlocks - 1) * MaximumBlockSize
                _isFileSmallerThanAttachment = False
            End If

        Catch ex As System.Exception
            ' A file that can't be opened gives no reader: the caller learns it here.
            Throw
        End Try
    End Sub

    Public Function GetBlock(ByVal BlockNumber As Long) As Byte()
        Try
            ' Block numbers start at 1, so 0 and any number past the count give Nothing.
            If BlockNumber > _numberOfBlocks Or BlockNumber = 0 Then Return Nothing
            ' The last block is sent to GetLastBlock because it may hold fewer bytes than
            ' _blockSize.
            If BlockNumber = _numberOfBlocks Then Return GetLastBlock()
            binaryReader.BaseStream.Seek(_blockSize * (BlockNumber - 1), SeekOrigin.Begin)
            ' A failed seek or read, such as after FinalizeRead, gives an empty array rather than
            ' Nothing.
            Return binaryReader.ReadBytes(CInt(_blockSize))
        Catch ex As System.Exception
            Return New Byte() {}
        End Try
    End Function

    Public Function GetBlockAndMD5(ByVal Number As Long) As Byte()
        Try
            Dim block() As Byte = GetBlock(Number)
            ' The result is the block bytes followed by what CalculateMD5 returns for them; any
            ' failure gives Nothing.
            Return Decoder.ConcatenateTwoBytesArray(block, CalculateMD5(block))
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
    Public Function GetLastBlock() As Byte()
        Try
            binaryReader.BaseStream.Seek(_blockSize * (_numberOfBlocks - 1), SeekOrigin.Begin)
            Return binaryReader.ReadBytes(CInt(NumberOfBytesOfLastBlock))
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function
    Public Function GetLastBlockAndMD5() As Byte()
        Try
            Dim block() As Byte = GetLastBlock()
            Return Decoder.ConcatenateTwoBytesArray(block, CalculateMD5(block))
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function

    Public Function GetBlockStartPosition(ByVal blockNumber As Long) As Long
        Try
            If blockNumber > _numberOfBlocks Then Return -1
            ' Example: block 3 with 1000-byte blocks starts at offset 2000.
            Return _blockSize * (blockNumber - 1)
        Catch ex As System.Exception
            Return -1
        End Try
    End Function
    Public Function GetBlockEndPosition(ByVal blockNumber As Long) As Long
        Try
            If blockNumber > _numberOfBlocks Then Return -1
            ' The end offset is exclusive, e.g. block 2 of 1000-byte blocks ends at 2000; the last
            ' block ends at the end of the file.
            If blockNumber = _numberOfBlocks Then Return _fileLength
            Return _blockSize * (blockNumber - 1) + _blockSize
        Catch ex As System.Exception
            Return -1
        End Try
    End Function

    Public Sub FinalizeRead()
        Try
            ' Closing the BinaryReader also closes the FileStream under it; errors here are
            ' ignored.
            binaryReader.Close()
        Catch ex As System.Exception
        End Try
    End Sub


End Class

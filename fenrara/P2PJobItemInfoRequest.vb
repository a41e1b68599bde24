''' <summary>
''' A peer asks for the size and block count of a file shared with it.
''' </summary>
Public Class P2PJobItemInfoRequest
    Inherits P2PJobItemP2P
    Implements IP2PJobItemInfoRequest

    Private _FilePathName As String
    Private _uploadSpeed As Double

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Property FilePathName() As String Implements IP2PJobItemInfoRequest.FilePathName
        Get
            Return _FilePathName
        End Get
        Set(ByVal value As String)
            _FilePathName = value
        End Set
    End Property

    Public ReadOnly Property UploadSpeed() As Double Implements IP2PJobItemInfoRequest.UploadSpeed
        Get
            Return _uploadSpeed
        End Get
    End Property

    ''' <summary>
    ''' Answers INFORECEIVED, or INFOANDDATARECEIVED with the whole file and its MD5 when the file
    ''' fits one block. Returns the number of blocks of the file, or 0 when nothing was sent.
    ''' </summary>
    Public Function SendInfo(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String, ByVal attachmentSize As Long) As Integer Implements IP2PJobItemInfoRequest.SendInfo
        If Not IsSharedWithSender(_FilePathName) OrElse Not IO.File.Exists(_FilePathName) Then Return 0
        Dim reader As FileManagerReader
        Try
            reader = GenerateFileReaderFromFile(attachmentSize, _FilePathName)
        Catch ex As Exception
            Return 0
        End Try
        Try
            Dim whole As Boolean = reader.IsFileSmallerThanAttachment
            Dim started As Date = Now
            Dim data() As Byte = If(whole, reader.GetBlockAndMD5(1), Nothing)
            Dim sent As Boolean = smtpManager.SendMessageSSL(smtpUser, _from, InfoBody(If(whole, "INFOANDDATARECEIVED", "INFORECEIVED"), "FilePathName", _FilePathName, "FileSize", reader.FileLength, "TotalBlocks", reader.NumberOfBlocks, "LastBlockSize", reader.NumberOfBytesOfLastBlock), whole, False, "block1", data)
            If whole Then _uploadSpeed = KBPerSecond(data.Length, started)
            If sent Then Return CInt(reader.NumberOfBlocks) Else Return 0
        Finally
            reader.FinalizeRead()
        End Try
    End Function

End Class

Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The download of one file from its owner. ReceivedBlockStatus has one character per block:
''' 0 still needed, 9 requested and pending, 1 received. The blocks are written at their place in
''' a temp file, which moves to the download folder once every block is 1.
''' </summary>
Public Class P2PJobItemFileDownload
    Inherits P2PJobItem
    Implements IP2PJobItemFileDownload
    Implements IComparable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Names the temp file under PATHTEMP. When none is given, the constructor derives it from
    ''' owner and path.
    ''' </summary>
    Private _FileCode As String
    Private _FileOwner As String
    Private _FilePathName As String
    Private _TotalBlocks As Integer
    Private _BlockSize As Long
    Private _FileSize As Long
    Private _LastBlockSize As Long
    ''' <summary>
    ''' While False, LoadInfo runs its setup. Once True, later info from blocks or replies is
    ''' ignored.
    ''' </summary>
    Private _InfoLoaded As Boolean
    ''' <summary>
    ''' Set when info is asked for and whenever blocks are marked pending.
    ''' </summary>
    Private _LastRequestTimeStamp As Date
    ''' <summary>
    ''' Empty until LoadInfo. While empty, every count is 0 and no block can be requested or
    ''' written.
    ''' </summary>
    Private _ReceivedBlockStatus As String = String.Empty
    Private _WaitingInfoArrival As Boolean
    ''' <summary>
    ''' True means the download is queued: Status shows "Queued", the start button is visible, and
    ''' CompareTo sorts the job after the active one.
    ''' </summary>
    Private _Locked As Boolean
    ''' <summary>
    ''' When True, Complete rebuilds the owner's folder path under the download folder instead of
    ''' keeping only the file name.
    ''' </summary>
    Private _MantainPath As Boolean
    ''' <summary>
    ''' When each pending block was requested. Not saved: the pending blocks of a reloaded job count
    ''' as old.
    ''' </summary>
    Private RequestTimes As New Dictionary(Of Integer, Date)

    Public Event DownloadProgress(ByVal PeerId As String, ByVal status As String) Implements IP2PJobItemFileDownload.DownloadProgress
    Public Event DownloadCompleted(ByVal PeerId As String) Implements IP2PJobItemFileDownload.DownloadCompleted

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Tells the job's row in the window that what it shows has changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal ParamArray names() As String)
        ' Raises one event per name so that every dependent column of the row refreshes.
        For Each name As String In names
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Next
    End Sub

    ''' <summary>
    ''' Without a FileCode, one is made from owner and path: a positive number, so that it also
    ''' serves as the file's ID.
    ''' </summary>
    Sub New(ByVal FileOwner As String, ByVal FilePathName As String, ByVal FileCode As String)
        _FileOwner = FileOwner
        _FilePathName = FilePathName
        _FileCode = FileCode
        ' A code that is given, even an empty one, is kept as it is. Only Nothing triggers the
        ' derived code.
        If _FileCode Is Nothing AndAlso FilePathName IsNot Nothing Then
            ' Takes the first 8 bytes of the MD5 of "owner|path" as an Int64. Masking with
            ' Long.MaxValue clears the sign bit, so the text never starts with a minus sign.
            _FileCode = (BitConverter.ToInt64(FileManager.CalculateMD5(Text.Encoding.UTF8.GetBytes(FileOwner & "|" & FilePathName)), 0) And Long.MaxValue).ToString
        End If
    End Sub

    Private ReadOnly Property TempFileName() As String
        Get
            ' The code is appended directly to PATHTEMP with no separator added.
            Return Constants.PATHTEMP & _FileCode
        End Get
    End Property

    Public ReadOnly Property Status() As String Implements IP2PJobItemFileDownload.Status
        Get
            ' Locked is checked first, so a queued job shows "Queued" even after its info has
            ' loaded.
            If _Locked Then Return "Queued"
            If Not _InfoLoaded Then Return "Waiting info..."
            ' With 3 of 8 blocks received this reads "3/8 blocks (37.5 %)".
            Return GetNumberOfBlockDownloaded() & "/" & _TotalBlocks & " blocks (" & PercentageCompleted.ToString("0.0") & " %)"
        End Get
    End Property

    Public ReadOnly Property PercentageCompleted() As Double Implements IP2PJobItemFileDownload.PercentageCompleted
        Get
            ' Returns 0 instead of dividing by zero when there are no blocks or no info yet.
            If Not _InfoLoaded OrElse _TotalBlocks = 0 Then Return 0
            Return 100 * GetNumberOfBlockDownloaded() / _TotalBlocks
        End Get
    End Property

    ''' <summary>
    ''' The active download can be aborted. Computed here, with no field of this type, so that
    ''' PresentationCore is only loaded when a view asks.
    ''' </summary>
    Public ReadOnly Property ButtonAbortStatus() As System.Windows.Visibility Implements IP2PJobItemFileDownload.ButtonAbortStatus
        Get
            ' This is the exact opposite of ButtonStartStatus, so a row always shows exactly one
            ' of the two buttons.
            If _Locked Then Return System.Windows.Visibility.Collapsed Else Return System.Windows.Visibility.Visible
        End Get
    End Property

    ''' <summary>
    ''' A queued download can be started.
    ''' </summary>
    Public ReadOnly Property ButtonStartStatus() As System.Windows.Visibility Implements IP2PJobItemFileDownload.ButtonStartStatus
        Get
            If _Locked Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Get
    End Property

    Public Property FileCode() As String Implements IP2PJobItemFileDownload.FileCode
        Get
            Return _FileCode
        End Get
        Set(ByVal value As String)
            _FileCode = value
        End Set
    End Property

    Public Property FileOwner() As String Implements IP2PJobItemFileDownload.FileOwner
        Get
            Return _FileOwner
        End Get
        Set(ByVal value As String)
            _FileOwner = value
        End Set
    End Property

    Public Property FilePathName() As String Implements IP2PJobItemFileDownload.FilePathName
        Get
            Return _FilePathName
        End Get
        Set(ByVal value As String)
            _FilePathName = value
        End Set
    End Property

    Public Property TotalBlocks() As Integer Implements IP2PJobItemFileDownload.TotalBlocks
        Get
            Return _TotalBlocks
        End Get
        Set(ByVal value As Integer)
            _TotalBlocks = value
        End Set
    End Property

    Public Property BlockSize() As Long Implements IP2PJobItemFileDownload.BlockSize
        Get
            Return _BlockSize
        End Get
        Set(ByVal value As Long)
            _BlockSize = value
        End Set
    End Property

    Public Property FileSize() As Long Implements IP2PJobItemFileDownload.FileSize
        Get
            Return _FileSize
        End Get
        Set(ByVal value As Long)
            _FileSize = value
        End Set
    End Property

    Public Property LastBlockSize() As Long Implements IP2PJobItemFileDownload.LastBlockSize
        Get
            Return _LastBlockSize
        End Get
        Set(ByVal value As Long)
            _LastBlockSize = value
        End Set
    End Property

    Public Property InfoLoaded() As Boolean Implements IP2PJobItemFileDownload.InfoLoaded
        Get
            Return _InfoLoaded
        End Get
        Set(ByVal value As Boolean)
            _InfoLoaded = value
        End Set
    End Property

    Public Property LastRequestTimeStamp() As Date Implements IP2PJobItemFileDownload.LastRequestTimeStamp
        Get
            Return _LastRequestTimeStamp
        End Get
        Set(ByVal value As Date)
            _LastRequestTimeStamp = value
        End Set
    End Property

    Public Property ReceivedBlockStatus() As String Implements IP2PJobItemFileDownload.ReceivedBlockStatus
        Get
            Return _ReceivedBlockStatus
        End Get
        Set(ByVal value As String)
            _ReceivedBlockStatus = value
        End Set
    End Property

    Public Property WaitingInfoArrival() As Boolean Implements IP2PJobItemFileDownload.WaitingInfoArrival
        Get
            Return _WaitingInfoArrival
        End Get
        Set(ByVal value As Boolean)
            _WaitingInfoArrival = value
        End Set
    End Property

    Public Property Locked() As Boolean Implements IP2PJobItemFileDownload.Locked
        Get
            Return _Locked
        End Get
        Set(ByVal value As Boolean)
            _Locked = value
            ' Status and both button visibilities depend on Locked, so all three are refreshed
            ' together.
            NotifyPropertyChanged("Status", "ButtonStartStatus", "ButtonAbortStatus")
        End Set
    End Property

    Public Property ToRemove() As Boolean Implements IP2PJobItemFileDownload.ToRemove
        Get
            Return RemoveFlag
        End Get
        Set(ByVal value As Boolean)
            RemoveFlag = value
        End Set
    End Property

    Public Property MantainPath() As Boolean Implements IP2PJobItemFileDownload.MantainPath
        Get
            Return _MantainPath
        End Get
        Set(ByVal value As Boolean)
            _MantainPath = value
        End Set
    End Property

    ''' <summary>
    ''' The active download sorts before the queued ones, then by path.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim other As P2PJobItemFileDownload = DirectCast(obj, P2PJobItemFileDownload)
        ' An active job (False) compared with a queued one (True) gives -1, which puts the active
        ' job first.
        If _Locked <> other.Locked Then Return If(_Locked, 1, -1)
        ' Jobs in the same state are ordered by String.Compare on their paths, where a Nothing
        ' path sorts before any text.
        Return String.Compare(_FilePathName, other.FilePathName)
    End Function

    ''' <summary>
    ''' Takes the file's info once: every block becomes needed and the temp file gets its size.
    ''' </summary>
    Public Sub LoadInfo(ByVal _fileSize As Long, ByVal _lastBlockSize As Long, ByVal _totalBlocks As Long) Implements IP2PJobItemFileDownload.LoadInfo
        If Me._InfoLoaded Then Exit Sub
        Me._FileSize = _fileSize
        Me._LastBlockSize = _lastBlockSize
        Me._TotalBlocks = CInt(_totalBlocks)
        ' Every block but the last has the same size. For example, 2500 bytes with a 500-byte last
        ' block and 3 blocks gives (2500-500)\2 = 1000. A single block spans the whole file.
        If Me._TotalBlocks > 1 Then Me._BlockSize = (_fileSize - _lastBlockSize) \ (Me._TotalBlocks - 1) Else Me._BlockSize = _fileSize
        ' Each block starts as '0', meaning still needed.
        Me._ReceivedBlockStatus = New String("0"c, Me._TotalBlocks)
        ' FileMode.Create truncates any existing temp file with the same code, then SetLength
        ' reserves room so blocks can be written in any order.
        Using temp As New FileStream(TempFileName, FileMode.Create)
            temp.SetLength(_fileSize)
        End Using
        Me._InfoLoaded = True
        Me._WaitingInfoArrival = False
        ' The event carries the whole status string rather than a count.
        RaiseEvent DownloadProgress(_FileOwner, Me._ReceivedBlockStatus)
        NotifyPropertyChanged("Status", "PercentageCompleted")
    End Sub

    Public Sub LoadInfoAndData(ByVal jobItem As P2PJobItemInfoAndDataReceived) Implements IP2PJobItemFileDownload.LoadInfoAndData
        LoadInfo(jobItem.FileSize, jobItem.LastBlockSize, jobItem.TotalBlocks)
        ' The attachment of an info-and-data reply is written as block 1, with the same size and
        ' MD5 checks as any other block.
        WriteBlock(1, jobItem.Attachment)
    End Sub

    Public Sub AddBlock(ByVal jobItem As P2PJobItemBlockReceived) Implements IP2PJobItemFileDownload.AddBlock
        ' LoadInfo does nothing once info is loaded, so calling it here costs nothing for later
        ' blocks.
        LoadInfo(jobItem.FileSize, jobItem.LastBlockSize, jobItem.TotalBlocks)
        WriteBlock(jobItem.BlockNumber, jobItem.Attachment)
    End Sub

    ''' <summary>
    ''' The attachment is the block followed by its MD5. A block of the wrong size or digest stays
    ''' needed; a good one is written at its place and marked received.
    ''' </summary>
    Private Sub WriteBlock(ByVal number As Integer, ByVal attachment() As Byte)
        ' Out-of-range and already received blocks are dropped without any event, so a duplicate
        ' cannot undo a block that is already written.
        If number < 1 OrElse number > _TotalBlocks OrElse _ReceivedBlockStatus(number - 1) = "1"c Then Exit Sub
        Dim status() As Char = _ReceivedBlockStatus.ToCharArray
        ' Any arrival first clears the pending '9'. A block that then fails its checks becomes
        ' needed again and can be asked for anew.
        status(number - 1) = "0"c
        ' Only the last block uses LastBlockSize. Block 3 of 3 with LastBlockSize 500 must arrive
        ' as 516 bytes.
        Dim expected As Long = If(number = _TotalBlocks, _LastBlockSize, _BlockSize)
        If attachment IsNot Nothing AndAlso attachment.Length = expected + 16 Then
            Dim data(CInt(expected) - 1) As Byte
            Dim md5(15) As Byte
            Buffer.BlockCopy(attachment, 0, data, 0, data.Length)
            Buffer.BlockCopy(attachment, data.Length, md5, 0, 16)
            If FileManager.CalculateMD5(data).SequenceEqual(md5) Then
                Using temp As New FileStream(TempFileName, FileMode.Open, FileAccess.Write)
                    ' The offset is the block index times BlockSize, so block 3 with 1000-byte
                    ' blocks starts at byte 2000.
                    temp.Seek((number - 1) * _BlockSize, SeekOrigin.Begin)
                    temp.Write(data, 0, data.Length)
                End Using
                status(number - 1) = "1"c
            End If
        End If
        _ReceivedBlockStatus = New String(status)
        ' The request time is dropped whether the block was good or bad.
        RequestTimes.Remove(number)
        RaiseEvent DownloadProgress(_FileOwner, _ReceivedBlockStatus)
        NotifyPropertyChanged("Status", "PercentageCompleted")
        ' Complete runs once every character is '1'. For example, "1111" leaves an empty string,
        ' while "1191" does not.
        If _ReceivedBlockStatus.Replace("1", "") = String.Empty Then Complete()
    End Sub

    ''' <summary>
    ''' Moves the temp file to the download folder, keeping the owner's path under it when
    ''' MantainPath, then removes the job.
    ''' </summary>
    Private Sub Complete()
        ' Colons are removed and both slash kinds split the path, so "C:\docs\a.txt" gives the
        ' parts "C", "docs" and "a.txt".
        Dim parts() As String = _FilePathName.Replace(":", "").Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
        ' By default only the last part is kept, giving PATHDOWNLOAD followed by "a.txt".
        Dim target As String = Constants.PATHDOWNLOAD & parts(parts.Length - 1)
        If _MantainPath Then target = Constants.PATHDOWNLOAD & String.Join(Path.DirectorySeparatorChar, parts)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        ' A file already at the target is deleted and replaced by the download.
        If File.Exists(target) Then File.Delete(target)
        File.Move(TempFileName, target)
        RaiseEvent DownloadCompleted(_FileOwner)
        ' The job flags itself for removal once the file has been moved.
        ToRemove = True
    End Sub

    Public Sub CleanBlockPending() Implements IP2PJobItemFileDownload.CleanBlockPending
        ' Uses the whole block count as the limit but resets only blocks that have been pending
        ' too long.
        ResetPending(_TotalBlocks, True)
    End Sub

    Public Sub CleanSequenceBlockPending(ByVal NumberOfBlocks As Integer) Implements IP2PJobItemFileDownload.CleanSequenceBlockPending
        ' Resets the first NumberOfBlocks pending blocks, however recently they were asked for.
        ResetPending(NumberOfBlocks, False)
    End Sub

    ''' <summary>
    ''' Makes up to count pending blocks needed again: all of them, or only those requested more
    ''' than INTERVALBETWEENPROCESSSAMEBLOCKREQUEST seconds ago.
    ''' </summary>
    Private Sub ResetPending(ByVal count As Integer, ByVal onlyOld As Boolean)
        Dim status() As Char = _ReceivedBlockStatus.ToCharArray
        For i As Integer = 0 To status.Length - 1
            ' The scan starts at block 1, so it is always the earliest pending blocks that get
            ' reset.
            If count <= 0 Then Exit For
            ' A pending block with no recorded time, as after a reload, counts as old and is
            ' reset.
            If status(i) = "9"c AndAlso (Not onlyOld OrElse Not RequestTimes.ContainsKey(i + 1) OrElse DateDiff(DateInterval.Second, RequestTimes(i + 1), Now) >= Constants.INTERVALBETWEENPROCESSSAMEBLOCKREQUEST) Then
                status(i) = "0"c
                count -= 1
            End If
        Next
        _ReceivedBlockStatus = New String(status)
    End Sub

    Public Sub DeleteFromDisk() Implements IP2PJobItemFileDownload.DeleteFromDisk
        If File.Exists(TempFileName) Then File.Delete(TempFileName)
    End Sub

    Public Function RequestInfo(ByRef SmtpManager As SmtpClientSSL, ByVal _smtpUser As String) As Boolean Implements IP2PJobItemFileDownload.RequestInfo
        ' The timestamp is set even when the send fails.
        _LastRequestTimeStamp = Now
        ' WaitingInfoArrival is True only if the INFOREQUEST message actually went out.
        _WaitingInfoArrival = SmtpManager.SendMessageSSL(_smtpUser, _FileOwner, InfoBody("INFOREQUEST", "FilePathName", _FilePathName), False, False, "")
        Return _WaitingInfoArrival
    End Function

    ''' <summary>
    ''' Asks for the first needed block alone; returns its number, or 0 when none was asked.
    ''' </summary>
    Public Function RequestBlock(ByRef SmtpManager As SmtpClientSSL, ByVal _smtpUser As String) As Long Implements IP2PJobItemFileDownload.RequestBlock
        Dim block As String = GetBlockSequenceNeeded(1)
        ' Returns 0 without sending anything when no block is needed. Block numbers start at 1, so
        ' 0 is never a real block.
        If block = String.Empty OrElse Not SmtpManager.SendMessageSSL(_smtpUser, _FileOwner, InfoBody("BLOCKREQUEST", "FilePathName", _FilePathName, "FileSize", _FileSize, "TotalBlocks", _TotalBlocks, "RequestedBlock", block, "BlockSize", _BlockSize, "LastBlockSize", _LastBlockSize), False, False, "") Then Return 0
        ' Blocks are marked pending only after a successful send, so a failed send leaves them
        ' needed.
        MarkPending(block)
        Return CLng(block)
    End Function

    ''' <summary>
    ''' Asks in one message for up to MaximumNumberOfSimultaneousRequest needed blocks; returns how
    ''' many were asked.
    ''' </summary>
    Public Function RequestBlockSequence(ByRef SmtpManager As SmtpClientSSL, ByVal smtpUser As String, ByVal MaximumNumberOfSimultaneousRequest As Integer, ByRef blockSequenceToRequest As String) As Integer Implements IP2PJobItemFileDownload.RequestBlockSequence
        ' The ByRef string reaches the caller even when the send fails and 0 is returned.
        blockSequenceToRequest = GetBlockSequenceNeeded(MaximumNumberOfSimultaneousRequest)
        If blockSequenceToRequest = String.Empty OrElse Not SmtpManager.SendMessageSSL(smtpUser, _FileOwner, InfoBody("BLOCKSEQUENCEREQUEST", "FilePathName", _FilePathName, "FileSize", _FileSize, "TotalBlocks", _TotalBlocks, "RequestedBlocks", blockSequenceToRequest, "BlockSize", _BlockSize, "LastBlockSize", _LastBlockSize), False, False, "") Then Return 0
        MarkPending(blockSequenceToRequest)
        ' The count comes from the list, so "1;2;5" gives 3.
        Return blockSequenceToRequest.Split(";"c).Length
    End Function

    Private Sub MarkPending(ByVal blocks As String)
        Dim status() As Char = _ReceivedBlockStatus.ToCharArray
        For Each block As String In blocks.Split(";"c)
            status(CInt(block) - 1) = "9"c
            ' Records the request time that ResetPending later compares against
            ' INTERVALBETWEENPROCESSSAMEBLOCKREQUEST.
            RequestTimes(CInt(block)) = Now
        Next
        _ReceivedBlockStatus = New String(status)
        _LastRequestTimeStamp = Now
    End Sub

    Public Function SendAbort(ByRef smtpManager As SmtpClientSSL, ByVal smtpUser As String, ByVal ForAll As Boolean) As Boolean Implements IP2PJobItemFileDownload.SendAbort
        ' With ForAll, the marker ABORTEVERYDOWNLOADSFORPEER takes the place of the path and
        ' stands for every file from this peer.
        Return smtpManager.SendMessageSSL(smtpUser, _FileOwner, InfoBody("ABORT", "FilePathName", If(ForAll, "ABORTEVERYDOWNLOADSFORPEER", _FilePathName)), False, False, "")
    End Function

    Public Function GetNumberOfBlockPending() As Long Implements IP2PJobItemFileDownload.GetNumberOfBlockPending
        ' Counts '9' characters, meaning blocks that were requested but have not arrived.
        Return _ReceivedBlockStatus.Count(Function(c As Char) c = "9"c)
    End Function

    Public Function GetNumberOfBlockDownloaded() As Long Implements IP2PJobItemFileDownload.GetNumberOfBlockDownloaded
        ' Counts '1' characters. Both counts are 0 before LoadInfo because the status string is
        ' still empty.
        Return _ReceivedBlockStatus.Count(Function(c As Char) c = "1"c)
    End Function

    ''' <summary>
    ''' The numbers of the first needed blocks, at most NumberOfBlocks, as "1;2;5".
    ''' </summary>
    Public Function GetBlockSequenceNeeded(ByVal NumberOfBlocks As Integer) As String Implements IP2PJobItemFileDownload.GetBlockSequenceNeeded
        Dim blocks As New List(Of String)
        For i As Integer = 0 To _ReceivedBlockStatus.Length - 1
            ' The count caps the result. With status "1900" and NumberOfBlocks 5 the result is
            ' "3;4".
            If blocks.Count >= NumberOfBlocks Then Exit For
            If _ReceivedBlockStatus(i) = "0"c Then blocks.Add(CStr(i + 1))
        Next
        ' An empty list joins to String.Empty, which both request methods treat as nothing to ask
        ' for.
        Return String.Join(";", blocks)
    End Function

End Class

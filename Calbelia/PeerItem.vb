' Represents one peer as a bindable row: every property setter raises PropertyChanged with the
' property's name, and assigning Status also rewrites the menu and action flags to match that
' state. CompareTo orders peers by status rank and then by name, and the peers collection's Sort
' relies on that ordering. RefreshUploadPercentage and RefreshDownloadPercentage read the shared
' job board at ModuleMain.CalbeliaClient.BlackBoardJobToDo for this PeerName and write the results
' into the progress and label properties, so PeerName must be set before either is called.
Imports System.ComponentModel

Public Class PeerItem
    Implements INotifyPropertyChanged
    Implements IComparable

    ''' <summary>
    ''' Declared order gives these the values 0 to 3, but CompareTo does not use the numbers; it
    ''' ranks DOWNLOADING, AUTHORIZED, WAITINGAUTH and BLOCKED from first to last.
    ''' </summary>
    Enum PeerState
        BLOCKED         ' = 0
        AUTHORIZED      ' = 1
        DOWNLOADING      ' = 2
        WAITINGAUTH     ' = 3
    End Enum
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Every setter calls this, and it raises the event even when the value is unchanged, so each
    ''' assignment refreshes bindings.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Sorts by status rank first (DOWNLOADING, AUTHORIZED, WAITINGAUTH, BLOCKED) and by name
    ''' within one status. The branch is chosen on the other item's status. For example, Me
    ''' AUTHORIZED against y WAITINGAUTH takes the WAITINGAUTH case and returns -1, so the
    ''' authorized peer comes first; swapped, Me WAITINGAUTH against y AUTHORIZED takes the
    ''' AUTHORIZED case and returns 1.
    ''' </summary>
    Public Function CompareTo(ByVal y As Object) As Integer Implements IComparable.CompareTo
        Try
            If Me.Status = CType(y, PeerItem).Status Then
                ' String.Compare is case-sensitive and culture-aware, and it ranks a Nothing name
                ' before any other string.
                Return String.Compare(Me.PeerName, CType(y, PeerItem).PeerName)
            Else
                Select Case CType(y, PeerItem).Status
                    Case PeerState.DOWNLOADING
                        Return 1
                    Case PeerState.AUTHORIZED
                        If Me.Status = PeerState.DOWNLOADING Then
                            Return -1
                        Else
                            Return 1
                        End If
                    Case PeerState.WAITINGAUTH
                        If Me.Status = PeerState.DOWNLOADING Or Me.Status = PeerState.AUTHORIZED Then
                            Return -1
                        Else
                            Return 1
                        End If
                    ' This branch is reached only when Me has a different status, so any peer that
                    ' is not blocked precedes a blocked one.
                    Case PeerState.BLOCKED
                        Return -1
                    Case Else
                        Return -1
                End Select

            End If
        Catch ex As Exception
            ' Taken when y is not a PeerItem (the cast fails) or is Nothing (reading its Status
            ' fails); the item is then reported as sorting first.
            Return -1
        End Try
    End Function

    Private _PeerName As String
    Public Property PeerName() As String
        Get
            Return _PeerName
        End Get
        Set(ByVal value As String)
            _PeerName = value
            NotifyPropertyChanged("PeerName")
        End Set
    End Property

    Private _BorderDetailActionEnabled As Boolean
    Public Property BorderDetailActionEnabled() As Boolean
        Get
            Return _BorderDetailActionEnabled
        End Get
        Set(ByVal value As Boolean)
            _BorderDetailActionEnabled = value
            NotifyPropertyChanged("BorderDetailActionEnabled")
        End Set
    End Property

    Private _ScaleActionEnabled As Boolean = True
    Public Property ScaleActionEnabled() As Boolean
        Get
            Return _ScaleActionEnabled
        End Get
        Set(ByVal value As Boolean)
            _ScaleActionEnabled = value
            NotifyPropertyChanged("ScaleActionEnabled")
        End Set
    End Property

    Private _HeightActionEnabled As Boolean = True
    Public Property HeightActionEnabled() As Boolean
        Get
            Return _HeightActionEnabled
        End Get
        Set(ByVal value As Boolean)
            _HeightActionEnabled = value
            NotifyPropertyChanged("HeightActionEnabled")
        End Set
    End Property

    Private _OverlapActionEnabled As Boolean = True
    Public Property OverlapActionEnabled() As Boolean
        Get
            Return _OverlapActionEnabled
        End Get
        Set(ByVal value As Boolean)
            _OverlapActionEnabled = value
            NotifyPropertyChanged("OverlapActionEnabled")
        End Set
    End Property

    Private _DetailActionEnabled As Boolean = True
    Public Property DetailActionEnabled() As Boolean
        Get
            Return _DetailActionEnabled
        End Get
        Set(ByVal value As Boolean)
            _DetailActionEnabled = value
            NotifyPropertyChanged("DetailActionEnabled")
        End Set
    End Property

    Private _PercentageCompleted As Double
    Public Property PercentageCompleted() As Double
        Get
            Return _PercentageCompleted
        End Get
        Set(ByVal value As Double)
            _PercentageCompleted = value
            NotifyPropertyChanged("PercentageCompleted")
        End Set
    End Property

    Private _UploadCompleted As Double
    Public Property UploadCompleted() As Double
        Get
            Return _UploadCompleted
        End Get
        Set(ByVal value As Double)
            _UploadCompleted = value
            NotifyPropertyChanged("UploadCompleted")
        End Set
    End Property


    Private _DownloadLabel As String
    Public Property DownloadLabel() As String
        Get
            Return _DownloadLabel
        End Get
        Set(ByVal value As String)
            _DownloadLabel = value
            NotifyPropertyChanged("DownloadLabel")
        End Set
    End Property


    Private _UploadLabel As String
    Public Property UploadLabel() As String
        Get
            Return _UploadLabel
        End Get
        Set(ByVal value As String)
            _UploadLabel = value
            NotifyPropertyChanged("UploadLabel")
        End Set
    End Property

    Private _MenuRemovePeerEnabled As Boolean = True
    Public Property MenuRemovePeerEnabled() As Boolean
        Get
            Return _MenuRemovePeerEnabled
        End Get
        Set(ByVal value As Boolean)
            _MenuRemovePeerEnabled = value
            NotifyPropertyChanged("MenuRemovePeerEnabled")
        End Set
    End Property

    Private _MenuResendRequestEnabled As Boolean = True
    Public Property MenuResendRequestEnabled() As Boolean
        Get
            Return _MenuResendRequestEnabled
        End Get
        Set(ByVal value As Boolean)
            _MenuResendRequestEnabled = value
            NotifyPropertyChanged("MenuResendRequestEnabled")
        End Set
    End Property

    Private _MenuBlockPeerEnabled As Boolean
    Public Property MenuBlockPeerEnabled() As Boolean
        Get
            Return _MenuBlockPeerEnabled
        End Get
        Set(ByVal value As Boolean)
            _MenuBlockPeerEnabled = value
            NotifyPropertyChanged("MenuBlockPeerEnabled")
        End Set
    End Property

    ''' <summary>
    ''' The initializer sets the field without running the setter, so a new item keeps the flag
    ''' defaults declared on each field until Status is first assigned.
    ''' </summary>
    Private _Status As PeerState = PeerState.WAITINGAUTH
    Public Property Status() As PeerState
        Get
            Return _Status
        End Get
        Set(ByVal value As PeerState)
            _Status = value
            ' DOWNLOADING and AUTHORIZED enable every flag except resend. WAITINGAUTH enables the
            ' three menu entries and disables all detail actions. BLOCKED leaves only remove
            ' enabled. A value outside the four members changes no flags.
            Select Case _Status
                Case PeerState.DOWNLOADING
                    Me.MenuRemovePeerEnabled = True
                    Me.MenuResendRequestEnabled = False
                    Me.MenuBlockPeerEnabled = True
                    Me.BorderDetailActionEnabled = True
                    Me.ScaleActionEnabled = True
                    Me.HeightActionEnabled = True
                    Me.DetailActionEnabled = True
                    Me.OverlapActionEnabled = True

                Case PeerState.WAITINGAUTH
                    Me.MenuRemovePeerEnabled = True
                    Me.MenuResendRequestEnabled = True
                    Me.MenuBlockPeerEnabled = True
                    Me.BorderDetailActionEnabled = False
                    Me.ScaleActionEnabled = False
                    Me.HeightActionEnabled = False
                    Me.DetailActionEnabled = False
                    Me.OverlapActionEnabled = False

                Case PeerItem.PeerState.AUTHORIZED
                    Me.MenuRemovePeerEnabled = True
                    Me.MenuResendRequestEnabled = False
                    Me.MenuBlockPeerEnabled = True
                    Me.BorderDetailActionEnabled = True
                    Me.ScaleActionEnabled = True
                    Me.HeightActionEnabled = True
                    Me.DetailActionEnabled = True
                    Me.OverlapActionEnabled = True

                Case PeerItem.PeerState.BLOCKED
                    Me.MenuRemovePeerEnabled = True
                    Me.MenuResendRequestEnabled = False
                    Me.MenuBlockPeerEnabled = False
                    Me.BorderDetailActionEnabled = False
                    Me.ScaleActionEnabled = False
                    Me.HeightActionEnabled = False
                    Me.DetailActionEnabled = False
                    Me.OverlapActionEnabled = False

            End Select
            ' Raised after the flag setters, so a handler reacting to Status already sees the
            ' matching flags.
            NotifyPropertyChanged("Status")
        End Set
    End Property

    Private _IsDownloading As Boolean = False
    Public Property IsDownloading() As Boolean
        Get
            Return _IsDownloading
        End Get
        Set(ByVal value As Boolean)
            _IsDownloading = value
            NotifyPropertyChanged("IsDownloading")
        End Set
    End Property

    Private _IsUploading As Boolean = False
    Public Property IsUploading() As Boolean
        Get
            Return _IsUploading
        End Get
        Set(ByVal value As Boolean)
            _IsUploading = value
            NotifyPropertyChanged("IsUploading")
        End Set
    End Property

    ''' <summary>
    ''' Peer to download from
    ''' </summary>
    Public Sub New(ByVal PeerName As String)

        Me.PeerName = PeerName
    End Sub

    ''' <summary>
    ''' PeerName stays Nothing until it is assigned. Until then, RefreshUploadPercentage fails at
    ''' ToUpper and its catch leaves the upload values unchanged, and the peers collection's GetItem
    ''' returns Nothing when it reaches this item.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The total comes from the upload counter for this peer. The remaining count sums the block,
    ''' info, auth and file-list requests still on the job board for this peer name. Any exception
    ''' is swallowed and leaves UploadCompleted and UploadLabel as they were.
    ''' </summary>
    Public Sub RefreshUploadPercentage()
        Try
            Dim TotUpload As Integer
            ' The counter is keyed by the upper-cased name, while GetAllItems below gets PeerName
            ' as it stands; a missing key leaves TotUpload at 0.
            If ModuleMain.CalbeliaClient.BlackBoardJobToDo.CounterOfUploadJobDone.ContainsKey(Me.PeerName.ToUpper) Then
                TotUpload = ModuleMain.CalbeliaClient.BlackBoardJobToDo.CounterOfUploadJobDone(Me.PeerName.ToUpper)
            End If
            Dim RemainingJobs As Integer
            RemainingJobs = ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(fenrara.P2PJobItemBlockRequest), Me.PeerName).Count
            RemainingJobs += ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(fenrara.P2PJobItemInfoRequest), Me.PeerName).Count
            RemainingJobs += ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(fenrara.P2PJobItemAuthRequest), Me.PeerName).Count
            RemainingJobs += ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(fenrara.P2PJobItemFileListRequest), Me.PeerName).Count
            If TotUpload > 0 Then
                ' VB's / divides as Double, so a total of 10 with 4 remaining gives 100 * 6 / 10 =
                ' 60 and the label "6/10". The TotUpload > 0 check keeps this division from
                ' running on zero.
                Me.UploadCompleted = 100 * (TotUpload - RemainingJobs) / TotUpload
                Me.UploadLabel = (TotUpload - RemainingJobs).ToString & "/" & TotUpload.ToString
            Else
                Me.UploadCompleted = 0
                Me.UploadLabel = "Nothing to Upload"
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up the file this peer is currently downloading and reports the job's own percentage
    ''' only once its info has loaded; before that it reports 0 with a waiting label. Exceptions are
    ''' swallowed and leave the previous values.
    ''' </summary>
    Public Sub RefreshDownloadPercentage()
        Try
            Dim FileNameToGet As String
            FileNameToGet = ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetFileNameOfDownloadInProgress(Me.PeerName)

            ' VB's = treats Nothing as equal to String.Empty, so a Nothing file name also counts
            ' as nothing in download.
            If FileNameToGet = String.Empty Then
                Me.PercentageCompleted = 0
                Me.DownloadLabel = "Nothing in download"
            Else

                Dim DwjobItem As fenrara.P2PJobItemFileDownload
                DwjobItem = ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetDownloadJob(Me.PeerName, FileNameToGet)
                ' When no job is found for that file name, PercentageCompleted and DownloadLabel
                ' keep their previous values.
                If Not DwjobItem Is Nothing Then
                    If DwjobItem.InfoLoaded Then
                        Me.PercentageCompleted = DwjobItem.PercentageCompleted
                        ' Uses the Double's default ToString, so 42.5 becomes "42.5 %", formatted
                        ' in the current culture.
                        Me.DownloadLabel = Me.PercentageCompleted.ToString & " %"
                    Else
                        Me.PercentageCompleted = 0
                        Me.DownloadLabel = "Waiting info..."
                    End If

                End If

            End If


        Catch ex As Exception

        End Try

    End Sub

End Class

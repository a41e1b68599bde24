' Keeps the in-memory list of peer-to-peer jobs and mirrors it to one file per job under
' Constants.PATHPENDINGJOBS, named by the job's UID. AddItem is the only place jobs enter
' Repository: it stores them, updates per-peer request counters, wires removal events and rewrites
' the job files. LoadPendingJobsFromFile rebuilds jobs from those files, and InitLoadInProgress
' holds back the rewrites until loading ends. Most queries are Find or FindAll with exact type
' checks, so list order decides which match comes back and subclasses are not matched. Download
' and block request jobs are usually flagged with ToRemove or Paused and only leave the list in
' RemoveItemToRemove, while GetItem removes the job it returns at once.
Imports System.Xml
Imports System.IO

Public Class BlackBoardMessage
    ''' <summary>
    ''' Kept in insertion order; every Find below returns the earliest matching job, so the order in
    ''' which jobs were added decides which one callers get.
    ''' </summary>
    Private Repository As List(Of P2PJobItem)
    ''' <summary>
    ''' The Added events are raised by AddItem. The Removed events are forwarded from each job's own
    ''' JobRemoved event, wired in AddItem. DownloadJobChanged is raised by
    ''' UnlockDownloadJob(OwnerName) or by RaiseEventBlackBoardDownloadJobChanged.
    ''' </summary>
    Public Event BlackBoardDownloadJobAdded(ByRef JobInvolved As P2PJobItemFileDownload)
    Public Event BlackBoardDownloadJobRemoved(ByRef JobInvolved As P2PJobItemFileDownload)
    Public Event BlackBoardDownloadJobChanged()
    Public Event BlackBoardUploadJobAdded(ByRef JobInvolved As P2PJobItemBlockRequest)
    Public Event BlackBoardUploadJobRemoved(ByRef JobInvolved As P2PJobItemBlockRequest)
    ''' <summary>
    ''' True only while LoadPendingJobsFromFile runs, so that AddItem does not rewrite every job
    ''' file once per loaded job.
    ''' </summary>
    Dim InitLoadInProgress As Boolean = False
    ''' <summary>
    ''' Keyed by the upper-cased sender of auth, block, file-list and info request jobs and counting
    ''' how many were added; nothing in this class decrements or clears it.
    ''' </summary>
    Public CounterOfUploadJobDone As New SortedList(Of String, Integer)

    Sub New()
        Repository = New List(Of P2PJobItem)
    End Sub

    Public ReadOnly Property ItemCount As Integer
        Get
            Return Repository.Count()
        End Get
    End Property

    Private Sub RemoveItem(ByVal item As P2PJobItem)
        ' The file is deleted before the list entry, so if the delete throws the job stays in
        ' memory; File.Delete itself does not throw when the file is already gone.
        File.Delete(Constants.PATHPENDINGJOBS & item.UID)
        Repository.Remove(item)
    End Sub

    Public Sub SaveJobs()
        For Each I As P2PJobItem In Repository
            ' TypeOf also matches any class implementing the interface; such jobs are never
            ' written, so they live only in memory and are not reloaded by
            ' LoadPendingJobsFromFile.
            If Not TypeOf I Is IP2PJobItemFileListReceived Then Decoder.SaveStringToFile(Constants.PATHPENDINGJOBS & I.UID, I.SerializeJob())
        Next
    End Sub

    Public Sub LoadPendingJobsFromFile()
        Try
            InitLoadInProgress = True
            ' Every file in the folder is treated as a saved job, whatever its name or extension.
            For Each jobFile As String In Directory.GetFiles(Constants.PATHPENDINGJOBS, "*.*")
                Try
                    Dim item As Object = Nothing

                    ' this is a temporary solution waiting for new encoding format
                    Dim reader As New StringReader(Decoder.ReadStringFromFile(jobFile))
                    Dim out As New System.Xml.XmlDocument()
                    ' With no resolver, external entities and DTDs named in the file are not
                    ' fetched while parsing.
                    out.XmlResolver = Nothing
                    out.Load(reader)

                    If out.NodeType = XmlNodeType.Document Then
                        Dim listInfo As XmlNodeList = out.GetElementsByTagName("Info")
                        ' The first Info element must exist and its children are read in order.
                        ' P2PType has to come before Property: otherwise item is still Nothing
                        ' when a property is set, the call throws, and the file is deleted.
                        For Each element As XmlElement In listInfo.Item(0).ChildNodes
                            Select Case element.Name
                                Case "P2PType"
                                    ' args(2) declares three elements, all Nothing, so Activator
                                    ' looks for a constructor taking three parameters and passes
                                    ' Nothing to each.
                                    Dim args(2) As String
                                    ' The type name comes from the file. If Type.GetType cannot
                                    ' resolve it, it returns Nothing, CreateInstance throws and
                                    ' the file is deleted.
                                    item = Activator.CreateInstance(System.Type.GetType(Decoder.ConvertBase64ToString(element.ChildNodes(0).InnerText)), args)
                                Case "Property"
                                    For Each prop As XmlElement In element.ChildNodes
                                        Dim name As String = prop.Name
                                        ' Each property element holds the Base64 value as its
                                        ' first child and the Base64 type name as its second.
                                        Dim value As String = Decoder.ConvertBase64ToString(prop.ChildNodes(0).InnerText)
                                        Dim type As String = Decoder.ConvertBase64ToString(prop.ChildNodes(1).InnerText)
                                        Dim typedValue As Object = Nothing
                                        ' Only these five type names are converted; any other type
                                        ' name leaves typedValue as Nothing, and Nothing is what
                                        ' gets passed to the setter.
                                        Select Case type
                                            Case GetType(String).ToString
                                                typedValue = value
                                            Case GetType(Date).ToString
                                                ' Convert.ChangeType parses with the current
                                                ' culture; a value that does not parse throws, and
                                                ' the whole job file is deleted.
                                                typedValue = Convert.ChangeType(value, TypeCode.DateTime)
                                            Case GetType(Boolean).ToString
                                                typedValue = Convert.ChangeType(value, TypeCode.Boolean)
                                            Case GetType(Long).ToString
                                                typedValue = Convert.ChangeType(value, TypeCode.Int64)
                                            Case GetType(Integer).ToString
                                                typedValue = Convert.ChangeType(value, TypeCode.Int32)
                                        End Select

                                        ' Properties that are missing or read-only are skipped,
                                        ' except UID, which goes through ForceUID with the raw
                                        ' string. The call is late-bound because item is declared
                                        ' as Object.
                                        If Not item.GetType.GetProperty(name) Is Nothing AndAlso item.GetType.GetProperty(name).CanWrite Then
                                            item.GetType.GetProperty(name).SetValue(item, typedValue, Nothing)
                                        ElseIf name = "UID" Then
                                            item.ForceUID(value)
                                        End If

                                    Next
                            End Select
                        Next
                    End If
                    ' Block requests are loaded only when no job already has the same sender, path
                    ' and block number, so duplicate files load only once. Their files are kept,
                    ' not deleted.
                    If Not (item.GetType Is GetType(P2PJobItemBlockRequest)) Then
                        AddItem(DirectCast(item, P2PJobItem))
                    Else
                        If Not CheckIfUploadJobIsPresent(DirectCast(item, P2PJobItemBlockRequest)) Then AddItem(DirectCast(item, P2PJobItem))
                    End If
                Catch ex As Exception
                    ' Any failure while reading, parsing or building a job deletes its file, so
                    ' that file is dropped rather than retried on the next load. AddItem catches
                    ' its own exceptions, so a failure inside it does not reach here.
                    Try
                        File.Delete(jobFile)
                    Catch

                    End Try
                End Try

            Next
        Catch ex As Exception
        Finally
            ' Reset in Finally so that later AddItem calls save again even if listing the folder
            ' failed.
            InitLoadInProgress = False
        End Try
    End Sub

    Public Sub AddItem(ByVal itemToAdd As P2PJobItem)
        Try
            ' The job is stored before any wiring. If a later step throws, the exception is
            ' swallowed and the job remains in Repository.
            Repository.Add(itemToAdd)
            ' TypeOf matches subclasses here, unlike the exact GetType checks used in the queries
            ' below.
            If TypeOf itemToAdd Is P2PJobItemFileDownload Then
                AddHandler itemToAdd.JobRemoved, AddressOf RaiseEventBlackBoardDownloadJobRemoved
                RaiseEvent BlackBoardDownloadJobAdded(DirectCast(itemToAdd, P2PJobItemFileDownload))
            Else
                If TypeOf itemToAdd Is P2PJobItemAuthRequest Then
                    ' Counts per upper-cased sender: a first auth request from "peerA" creates key
                    ' "PEERA" with 1, and a second one from "PEERA" raises it to 2.
                    If Not CounterOfUploadJobDone.ContainsKey(DirectCast(itemToAdd, P2PJobItemAuthRequest).From.ToUpper) Then
                        CounterOfUploadJobDone.Add(DirectCast(itemToAdd, P2PJobItemAuthRequest).From.ToUpper, 1)
                    Else
                        CounterOfUploadJobDone(DirectCast(itemToAdd, P2PJobItemAuthRequest).From.ToUpper) += 1
                    End If
                ElseIf TypeOf itemToAdd Is P2PJobItemBlockRequest Then
                    If Not CounterOfUploadJobDone.ContainsKey(DirectCast(itemToAdd, P2PJobItemBlockRequest).From.ToUpper) Then
                        CounterOfUploadJobDone.Add(DirectCast(itemToAdd, P2PJobItemBlockRequest).From.ToUpper, 1)
                    Else
                        CounterOfUploadJobDone(DirectCast(itemToAdd, P2PJobItemBlockRequest).From.ToUpper) += 1
                    End If

                    ' Only downloads and block requests get removal forwarding and an Added event;
                    ' auth, file-list and info requests are only counted, and any other job type
                    ' is only stored.
                    AddHandler itemToAdd.JobRemoved, AddressOf RaiseEventBlackBoardUploadJobRemoved
                    RaiseEvent BlackBoardUploadJobAdded(DirectCast(itemToAdd, P2PJobItemBlockRequest))
                ElseIf TypeOf itemToAdd Is P2PJobItemFileListRequest Then
                    If Not CounterOfUploadJobDone.ContainsKey(DirectCast(itemToAdd, P2PJobItemFileListRequest).From.ToUpper) Then
                        CounterOfUploadJobDone.Add(DirectCast(itemToAdd, P2PJobItemFileListRequest).From.ToUpper, 1)
                    Else
                        CounterOfUploadJobDone(DirectCast(itemToAdd, P2PJobItemFileListRequest).From.ToUpper) += 1
                    End If
                ElseIf TypeOf itemToAdd Is P2PJobItemInfoRequest Then
                    If Not CounterOfUploadJobDone.ContainsKey(DirectCast(itemToAdd, P2PJobItemInfoRequest).From.ToUpper) Then
                        CounterOfUploadJobDone.Add(DirectCast(itemToAdd, P2PJobItemInfoRequest).From.ToUpper, 1)
                    Else
                        CounterOfUploadJobDone(DirectCast(itemToAdd, P2PJobItemInfoRequest).From.ToUpper) += 1
                    End If
                End If
            End If
            ' This rewrites every saved job, not only the new one. It comes after the handlers and
            ' add events, so a failed save leaves the job working; the next save writes it.
            If Not InitLoadInProgress Then SaveJobs()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Attached to each download's JobRemoved in AddItem; it passes the job on to the blackboard's
    ''' listeners.
    ''' </summary>
    Public Sub RaiseEventBlackBoardDownloadJobRemoved(ByRef JobInvolved As P2PJobItemFileDownload)
        RaiseEvent BlackBoardDownloadJobRemoved(JobInvolved)
    End Sub
    ''' <summary>
    ''' Public so that code outside this class can signal that a download changed.
    ''' </summary>
    Public Sub RaiseEventBlackBoardDownloadJobChanged()
        RaiseEvent BlackBoardDownloadJobChanged()
    End Sub
    ''' <summary>
    ''' Attached to each block request's JobRemoved in AddItem.
    ''' </summary>
    Public Sub RaiseEventBlackBoardUploadJobRemoved(ByRef JobInvolved As P2PJobItemBlockRequest)
        RaiseEvent BlackBoardUploadJobRemoved(JobInvolved)
    End Sub

    Public Function IsBlackboardEmpty() As Boolean
        If Repository.Count = 0 Then Return True Else Return False
    End Function

    Public Function BlackboardContainJobRemovable() As Boolean
        ' True when at least one job is neither exactly a download nor exactly a block request;
        ' subclasses of those two also count as such jobs.
        If Repository.Find(Function(j As P2PJobItem) (Not j.GetType Is GetType(P2PJobItemFileDownload) AndAlso Not j.GetType Is GetType(P2PJobItemBlockRequest))) Is Nothing Then Return False Else Return True
    End Function

    Public Function GetItem(ByVal typeToGet As Type) As P2PJobItem
        Try
            ' Takes the earliest job of exactly this type and removes it through RemoveItem, file
            ' included, so each job is handed out once. Returns Nothing when none matches or the
            ' delete throws.
            Dim item As P2PJobItem = Repository.Find(Function(j As P2PJobItem) (j.GetType Is typeToGet))
            If Not item Is Nothing Then
                RemoveItem(item)
            End If
            Return item
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetAllItems() As List(Of P2PJobItem)
        Try
            ' A new list, so callers can change it without touching Repository; the jobs
            ' themselves are shared.
            Dim listToreturn As New List(Of P2PJobItem)
            For Each I As P2PJobItem In Repository
                listToreturn.Add(I)
            Next

            Return listToreturn
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Function GetAllItems(ByVal typeToGet As Type) As List(Of P2PJobItem)
        Try
            ' FindAll also returns a new list; it is empty, not Nothing, when no job matches.
            Return Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is typeToGet))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Function GetAllItems(ByVal typeToGet As Type, ByVal PeerID As String) As List(Of P2PJobItem)
        Try
            If typeToGet Is GetType(P2PJobItemBlockRequest) Then
                ' Sender is compared without case. The cast to P2PJobItemP2P runs only for jobs of
                ' typeToGet; if that type does not derive from it, the cast throws and Nothing is
                ' returned. Block requests flagged ToRemove are left out.
                Return Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is typeToGet AndAlso DirectCast(j, P2PJobItemP2P).From.ToUpper = PeerID.ToUpper AndAlso Not DirectCast(j, P2PJobItemBlockRequest).ToRemove))
            Else
                Return Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is typeToGet AndAlso DirectCast(j, P2PJobItemP2P).From.ToUpper = PeerID.ToUpper))
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Function GetItemOfTypeP2PJobItemBlockRequest(ByVal NotFrom As List(Of String)) As P2PJobItemBlockRequest
        Try
            ' NotFrom must hold upper-cased peer IDs, since it is checked against From.ToUpper.
            ' The job is returned but stays in Repository, unlike GetItem.
            Dim item As P2PJobItem = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso Not DirectCast(j, P2PJobItemBlockRequest).ToRemove AndAlso DirectCast(j, P2PJobItemBlockRequest).From.ToUpper IsNot Nothing AndAlso Not DirectCast(j, P2PJobItemBlockRequest).Paused AndAlso Not NotFrom.Contains(DirectCast(j, P2PJobItemBlockRequest).From.ToUpper)))
            If item Is Nothing Then
                'if there is none other valid than we pick out even from a blocked peer
                item = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemP2P).From.ToUpper IsNot Nothing AndAlso Not DirectCast(j, P2PJobItemBlockRequest).Paused AndAlso Not NotFrom.Contains(DirectCast(j, P2PJobItemP2P).From.ToUpper)))

            End If
            Return item
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function CheckIfUploadJobIsPresent(ByVal jobToCheck As P2PJobItemBlockRequest) As Boolean
        ' Two block requests count as the same job when sender and path match without case and the
        ' block number is equal.
        Dim job As P2PJobItem = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).From.ToUpper = jobToCheck.From.ToUpper AndAlso DirectCast(j, P2PJobItemBlockRequest).FilePathName.ToUpper = jobToCheck.FilePathName.ToUpper AndAlso DirectCast(j, P2PJobItemBlockRequest).RequestedBlock = jobToCheck.RequestedBlock))
        If Not job Is Nothing Then Return True Else Return False
    End Function

    Public Function GetFileNameOfDownloadInProgress(ByVal Owner As String) As String
        Try
            Dim fileName As String = String.Empty
            ' Owner is compared with case here. The result is the path of the earliest download
            ' that is neither flagged ToRemove nor Locked; String.Empty means there is none.
            Dim item As P2PJobItem = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner = Owner AndAlso Not DirectCast(j, P2PJobItemFileDownload).ToRemove AndAlso Not DirectCast(j, P2PJobItemFileDownload).Locked))
            If Not item Is Nothing Then Return DirectCast(item, P2PJobItemFileDownload).FilePathName Else Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Function IsDownloadInProgress(ByVal Owner As String, ByVal FileNamePath As String) As Boolean
        Try
            ' Exact, case-sensitive match on owner and path; locked downloads and those flagged
            ' ToRemove still count as in progress.
            Dim item As P2PJobItem = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner = Owner AndAlso DirectCast(j, P2PJobItemFileDownload).FilePathName = FileNamePath))
            If Not item Is Nothing Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IsPeerDownloadJobNotLocked(ByVal Owner As String) As Boolean
        Try
            ' A peer with no block requests counts as not locked. A peer with at least one
            ' unpaused request also returns True.
            If Not (Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).From.ToUpper = Owner.ToUpper)) Is Nothing) Then
                ' If every request of the peer is paused, no Return runs, so the function returns
                ' False, the default Boolean value.
                If Not (Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).From.ToUpper = Owner.ToUpper AndAlso Not DirectCast(j, P2PJobItemBlockRequest).Paused))) Is Nothing Then Return True
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetTotalBlockForDownloadInProgress(ByVal owner As String) As Long
        Try
            ' -1 means the owner has no unlocked download. Downloads flagged ToRemove are still
            ' considered.
            Dim item As P2PJobItem = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner = owner AndAlso DirectCast(j, P2PJobItemFileDownload).Locked = False))
            If Not item Is Nothing Then Return DirectCast(item, P2PJobItemFileDownload).TotalBlocks Else Return -1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Function GetTotalBlocksWaitedFromPeer(ByVal owner As String) As Long
        Try
            Dim total As Long = -1
            For Each job As P2PJobItem In Repository
                Dim I As P2PJobItemFileDownload = TryCast(job, P2PJobItemFileDownload)
                ' Adds the pending block count of every download whose FileOwner equals owner
                ' exactly, whether locked or flagged ToRemove.
                If I IsNot Nothing AndAlso I.FileOwner = owner Then
                    total += I.GetNumberOfBlockPending
                End If
            Next
            Return total
        Catch ex As Exception
            Return -1
        End Try
    End Function

    Public Function GetDownloadJob(ByVal Owner As String, ByVal FileNamePath As String) As P2PJobItemFileDownload
        Try
            ' Both owner and path are compared without case; downloads that are locked or flagged
            ' ToRemove still match.
            Return Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner.ToUpper = Owner.ToUpper AndAlso DirectCast(j, P2PJobItemFileDownload).FilePathName.ToUpper = FileNamePath.ToUpper))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetDownloadJob(ByVal Owner As String, ByVal EvenIfLocked As Boolean) As P2PJobItemFileDownload

        Try
            Dim item As P2PJobItem

            If EvenIfLocked Then
                ' With EvenIfLocked set, the Locked state is ignored, but downloads flagged
                ' ToRemove are skipped.
                item = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner.ToUpper = Owner.ToUpper AndAlso Not DirectCast(j, P2PJobItemFileDownload).ToRemove))


            Else
                ' Without it, only unlocked downloads match, and a download already flagged
                ' ToRemove can still be returned.
                item = Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner.ToUpper = Owner.ToUpper AndAlso DirectCast(j, P2PJobItemFileDownload).Locked = False))
            End If
            Return item
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Function GetDownloadJob(ByVal FilePathName As String) As P2PJobItemFileDownload
        Try
            ' Matches on the exact path alone, so the first download of that path is returned
            ' whatever its owner.
            Return Repository.Find(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FilePathName = FilePathName))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetListOfLockedDownloads(ByVal Owner As String) As List(Of P2PJobItem)
        Try
            ' Owner is compared with case; only locked downloads not flagged ToRemove are listed.
            Return Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner = Owner AndAlso Not DirectCast(j, P2PJobItemFileDownload).ToRemove AndAlso DirectCast(j, P2PJobItemFileDownload).Locked))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetNumberOfJobOfType(ByVal typeToGet As Type) As Integer
        Return Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is typeToGet)).Count

    End Function



    Public Sub RemoveAllDownloads(ByVal Owner As String)
        Try
            Dim downloads As List(Of P2PJobItem) = Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner = Owner))
            For Each I As P2PJobItemFileDownload In downloads
                ' Only flags the download; it leaves the list and loses its file when
                ' RemoveItemToRemove runs.
                I.ToRemove() = True
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Sub RemoveAllRequests(ByVal Owner As String, ByVal FileNamePath As String)
        Try
            ' From is compared with case here, unlike LockUploadJobs. The path
            ' ABORTEVERYDOWNLOADSFORPEER, in any case, selects every request of that peer. Or
            ' evaluates both sides, and each is safe on its own.
            Dim requests As List(Of P2PJobItem) = Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).From = Owner AndAlso (DirectCast(j, P2PJobItemBlockRequest).FilePathName = FileNamePath Or FileNamePath.ToUpper = "ABORTEVERYDOWNLOADSFORPEER".ToUpper)))
            For Each I As P2PJobItemBlockRequest In requests
                I.ToRemove() = True
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Sub RemoveItemToRemove()
        Try
            ' A block request paused for 60 * 48 = 2880 minutes or more is flagged. DateDiff
            ' counts minute boundaries crossed, so a request paused 47 hours 59 minutes ago gives
            ' 2879 and is kept.
            For Each I As P2PJobItem In Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).Paused))
                If DirectCast(I, P2PJobItemBlockRequest).Paused AndAlso DateDiff(DateInterval.Minute, DirectCast(I, P2PJobItemBlockRequest).PausedSince, Now) >= (60 * 48) Then DirectCast(I, P2PJobItemBlockRequest).ToRemove = True
            Next

            ' And-type operators bind tighter than Or, so this reads as (download and ToRemove) or
            ' (block request and ToRemove). FindAll returns a separate list, so RemoveItem can
            ' change Repository inside the loop. RemoveItem raises no event of its own.
            For Each I As P2PJobItem In Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).ToRemove Or j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).ToRemove))
                RemoveItem(I)
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Function GetListOfDownloadingJobs() As List(Of P2PJobItemFileDownload)
        Try
            Dim ListToreturn As New List(Of P2PJobItemFileDownload)
            ' Copies into a typed list; on failure an empty list comes back, not Nothing, unlike
            ' GetAllItems.
            Dim downloads As List(Of P2PJobItem) = Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload)))
            For Each I As P2PJobItemFileDownload In downloads
                ListToreturn.Add(I)
            Next
            Return ListToreturn
        Catch ex As Exception
            Return New List(Of P2PJobItemFileDownload)
        End Try
    End Function
    Public Function GetListOfDownloadingJobs(ByVal Owner As String) As List(Of P2PJobItemFileDownload)
        Try
            Dim ListToreturn As New List(Of P2PJobItemFileDownload)
            ' Owner is compared with case here.
            Dim downloads As List(Of P2PJobItem) = Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemFileDownload) AndAlso DirectCast(j, P2PJobItemFileDownload).FileOwner = Owner))
            For Each I As P2PJobItemFileDownload In downloads
                ListToreturn.Add(I)
            Next
            Return ListToreturn
        Catch ex As Exception
            Return New List(Of P2PJobItemFileDownload)
        End Try
    End Function
    Public Sub LockUploadJobs(ByVal Owner As String)
        Try
            Dim requests As List(Of P2PJobItem) = Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).From.ToUpper = Owner.ToUpper))
            For Each I As P2PJobItemBlockRequest In requests
                ' Paused requests are skipped by GetItemOfTypeP2PJobItemBlockRequest and become
                ' removable by RemoveItemToRemove once their pause is 48 hours old.
                I.Paused = True
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Sub UnlockUploadJobs(ByVal Owner As String)
        Try
            ' Owner is compared without case, as in LockUploadJobs.
            Dim requests As List(Of P2PJobItem) = Repository.FindAll(Function(j As P2PJobItem) (j.GetType Is GetType(P2PJobItemBlockRequest) AndAlso DirectCast(j, P2PJobItemBlockRequest).From.ToUpper = Owner.ToUpper))
            For Each I As P2PJobItemBlockRequest In requests
                I.Paused = False
            Next
        Catch ex As Exception
        End Try
    End Sub


    Public Sub UnlockDownloadJob()
        Try
            If Not Me.IsBlackboardEmpty Then
                ' Collects owners with locked downloads and owners with unlocked ones, ignoring
                ' downloads flagged ToRemove; owners are compared with case.
                Dim listOfLockedOwners As New List(Of String)
                Dim listOfNotLockedOwners As New List(Of String)
                For I As Integer = 0 To Repository.Count - 1
                    If Repository(I).GetType Is GetType(P2PJobItemFileDownload) AndAlso Not DirectCast(Repository(I), P2PJobItemFileDownload).ToRemove Then
                        Dim owner As String = (DirectCast(Repository(I), P2PJobItemFileDownload)).FileOwner
                        If DirectCast(Repository(I), P2PJobItemFileDownload).Locked Then
                            If Not listOfLockedOwners.Contains(owner) Then listOfLockedOwners.Add(owner)
                        Else
                            If Not listOfNotLockedOwners.Contains(owner) Then listOfNotLockedOwners.Add(owner)
                        End If
                    End If
                Next
                ' Unlocks one download per owner who has no unlocked ones. With A: D1 locked, D2
                ' locked and B: D3 locked, D4 unlocked, only D1 is unlocked, and B is left as it
                ' is.
                For Each Lo As String In listOfLockedOwners
                    If Not listOfNotLockedOwners.Contains(Lo) Then
                        ' GetDownloadJob with EvenIfLocked returns the owner's first download
                        ' in list order that is not to be removed.
                        GetDownloadJob(Lo, True).Locked = False
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub UnlockDownloadJob(ByVal OwnerName As String)
        Try
            If Not Me.IsBlackboardEmpty Then
                Dim listOfLockedOwners As New List(Of String)
                Dim listOfNotLockedOwners As New List(Of String)
                For I As Integer = 0 To Repository.Count - 1
                    ' Same procedure as the overload without arguments, but limited to one owner
                    ' and compared without case, so each list holds at most the upper-cased name.
                    If Repository(I).GetType Is GetType(P2PJobItemFileDownload) AndAlso Not DirectCast(Repository(I), P2PJobItemFileDownload).ToRemove AndAlso ((DirectCast(Repository(I), P2PJobItemFileDownload)).FileOwner.ToUpper = OwnerName.ToUpper) Then
                        If DirectCast(Repository(I), P2PJobItemFileDownload).Locked Then
                            If Not listOfLockedOwners.Contains(OwnerName.ToUpper) Then listOfLockedOwners.Add(OwnerName.ToUpper)
                        Else
                            If Not listOfNotLockedOwners.Contains(OwnerName.ToUpper) Then listOfNotLockedOwners.Add(OwnerName.ToUpper)
                        End If
                    End If
                Next
                For Each Lo As String In listOfLockedOwners
                    If Not listOfNotLockedOwners.Contains(Lo.ToUpper) Then
                        ' The lookup without case finds the owner's downloads whatever case
                        ' FileOwner uses.
                        GetDownloadJob(Lo.ToUpper, True).Locked = False
                    End If
                Next
                ' Raised whenever the blackboard is not empty, even if no download was unlocked.
                RaiseEvent BlackBoardDownloadJobChanged()
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class

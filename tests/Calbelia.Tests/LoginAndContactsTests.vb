Imports System.IO
Imports MailKit.Net.Smtp
Imports MimeKit
Imports Xunit

''' <summary>
''' Log in, contacts and authorization between two clients over the local mail servers.
''' </summary>
Public Class LoginAndContactsTests
    Implements IDisposable

    Private Alice As PeerHost
    Private Bob As PeerHost

    Public Sub New()
        PeerHost.EmptyMailboxes()
        Alice = PeerHost.Create("alice")
        Bob = PeerHost.Create("bob")
    End Sub

    ''' <summary>
    ''' Runs after every test, even one that never started a client; PeerHost.Stop allows that
    ''' because it skips a missing client. Stop also releases a RemoteFileListUpdated handler held
    ''' by HoldHandlersUntilStopped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Alice.Stop()
        Bob.Stop()
    End Sub

    ''' <summary>
    ''' Reads a list property of Alice's client right away through CallByName. It returns the list
    ''' as it stands at that moment and does not poll. Tests that must wait wrap their checks in
    ''' WaitFor or WaitUntil.
    ''' </summary>
    Private Function Wait(ByVal list As String) As List(Of String)
        Return DirectCast(Alice.Get(list), List(Of String))
    End Function

    <Fact>
    Public Sub BothPeersLogIn()
        ' Start is true only when both the POP and the SMTP login succeed, and a LoginErrorCode of
        ' 0 means no error. The IdleTrigger event shows that the started checks have run.
        Assert.True(Alice.Start("alice"))
        Assert.True(Bob.Start("bob"))
        Assert.Equal(0, Alice.LoginErrorCode)
        Assert.True(Alice.WaitFor("IdleTrigger"))
    End Sub

    <Fact>
    Public Sub LoginErrorsAreReported()
        ' startLoops is False because a failed login has no checks to start. Each cause has its
        ' own code: a wrong password gives -1, and an unreachable POP port (port 1 here) gives -3.
        Assert.False(Alice.Start("alice", "wrong", startLoops:=False))
        Assert.False(CBool(Alice.Get("POPOnline")))
        Assert.Equal(-1, Alice.LoginErrorCode)
        Assert.False(Bob.Start("bob", popPort:=1, startLoops:=False))
        Assert.Equal(-3, Bob.LoginErrorCode)
    End Sub

    <Fact>
    Public Sub GrantedRequestMovesPeerFromWaitToAuthList()
        Alice.Start("alice")
        Bob.Start("bob")
        ' The request puts Bob on Alice's wait list before any mail reaches him. Peer ids are the
        ' upper-case addresses that PeerHost.Id builds, for example "BOB@LOCALHOST".
        Alice.Call("SendAuthorizationRequest", "bob@localhost")
        Assert.Contains(PeerHost.Id("bob"), Wait("WaitPeerList"))
        Assert.True(Bob.WaitFor("AuthorizationRequest:" & PeerHost.Id("alice")))
        ' Bob's grant travels back by mail. Alice then raises PeerAdded with status 1 and moves
        ' Bob from her wait list to her auth list, while Bob already lists Alice.
        Bob.Call("AddAuthorizedPeer", PeerHost.Id("alice"))
        Assert.True(Alice.WaitFor("PeerAdded:" & PeerHost.Id("bob") & ":1"))
        Assert.Empty(Wait("WaitPeerList"))
        Assert.Contains(PeerHost.Id("bob"), Wait("AuthPeerList"))
        Assert.Contains(PeerHost.Id("alice"), DirectCast(Bob.Get("AuthPeerList"), List(Of String)))
    End Sub

    <Fact>
    Public Sub DeniedRequestTakesPeerOffWaitList()
        Alice.Start("alice")
        Bob.Start("bob")
        Alice.Call("SendAuthorizationRequest", "bob@localhost")
        Assert.True(Bob.WaitFor("AuthorizationRequest:" & PeerHost.Id("alice")))
        ' A denial also comes back by mail. It takes Bob off Alice's wait list without putting him
        ' on her auth list, so both of her lists end empty.
        Bob.Call("DenyAuthorization", PeerHost.Id("alice"))
        Assert.True(Alice.WaitFor("PeerRemoved:" & PeerHost.Id("bob")))
        Assert.Empty(Wait("WaitPeerList"))
        Assert.Empty(Wait("AuthPeerList"))
    End Sub

    <Fact>
    Public Sub PauseStopsFetchingUntilResume()
        Alice.Start("alice")
        Bob.Start("bob")
        ' Paused after its first POP check, which a pause does not interrupt.
        Assert.True(Bob.WaitFor("IdleTrigger"))
        Bob.Call("PauseClient")
        Alice.Call("SendAuthorizationRequest", "bob@localhost")
        ' The request sits in Bob's mailbox. It is still there after 3 s, which shows that a
        ' paused client fetches nothing. After ResumeClient it is fetched and raised as usual.
        Assert.True(PeerHost.WaitUntil(Function() PeerHost.MessageCount("bob") = 1))
        Threading.Thread.Sleep(3000)
        Assert.Equal(1, PeerHost.MessageCount("bob"))
        Bob.Call("ResumeClient")
        Assert.True(Bob.WaitFor("AuthorizationRequest:" & PeerHost.Id("alice")))
    End Sub

    <Fact>
    Public Sub BlockedPeersMessageIsDropped()
        Alice.Start("alice")
        Bob.Start("bob")
        ' Blocking works for a peer that is on no contact list, and takes effect at once.
        Bob.Call("BlockPeer", PeerHost.Id("alice"))
        Assert.Contains(PeerHost.Id("alice"), DirectCast(Bob.Get("BlockPeerList"), List(Of String)))
        Assert.True(Bob.WaitFor("IdleTrigger"))
        Bob.Call("PauseClient")
        Alice.Call("SendAuthorizationRequest", "bob@localhost")
        Assert.True(PeerHost.WaitUntil(Function() PeerHost.MessageCount("bob") = 1))
        Bob.Call("ResumeClient")
        ' After resume the blocked peer's mail is fetched and deleted, so the count drops to 0.
        ' The extra second gives the client time to raise an event or queue a job if it ever did.
        Assert.True(PeerHost.WaitUntil(Function() PeerHost.MessageCount("bob") = 0))
        Threading.Thread.Sleep(1000)
        Assert.False(Bob.HasEvent("AuthorizationRequest:" & PeerHost.Id("alice")))
        Assert.Equal(0, Bob.JobCount)
    End Sub

    <Fact>
    Public Sub RemovedContactIsNoLongerAnswered()
        Alice.Start("alice")
        Bob.Start("bob")
        ' Authorize makes the two peers contacts through real request and grant mails. The removal
        ' raises PeerRemoved before the call returns, so HasEvent is checked without waiting.
        PeerHost.Authorize(Alice, "alice", Bob, "bob")
        Bob.Call("RemoveAuthorizedPeer", PeerHost.Id("alice"))
        Assert.True(Bob.HasEvent("PeerRemoved:" & PeerHost.Id("alice")))
        Assert.Empty(DirectCast(Bob.Get("AuthPeerList"), List(Of String)))
        Bob.Call("PauseClient")
        Alice.Call("RefreshFileListAsync", PeerHost.Id("bob"), True)
        Assert.True(PeerHost.WaitUntil(Function() PeerHost.MessageCount("bob") = 1))
        Bob.Call("ResumeClient")
        ' Alice's file list request reaches Bob and is deleted after resume. Once Alice is no
        ' longer a contact, no reply comes back within 3 s.
        Assert.True(PeerHost.WaitUntil(Function() PeerHost.MessageCount("bob") = 0))
        Threading.Thread.Sleep(3000)
        Assert.False(Alice.HasEvent("RemoteFileListUpdated:" & PeerHost.Id("bob") & ":0"))
    End Sub

    <Fact>
    Public Sub ListsComeBackInNewClient()
        Alice.Start("alice")
        Bob.Start("bob")
        PeerHost.Authorize(Alice, "alice", Bob, "bob")
        ' The block list takes an address that was never a contact and stores it in upper case.
        Bob.Call("BlockPeer", "carol@localhost")
        Bob.Stop()
        ' keepData keeps Bob's data folder, and Start's Load calls read the saved lists back.
        ' startLoops False keeps fetched mail from changing the lists before they are checked.
        Bob = PeerHost.Create("bob", keepData:=True)
        Bob.Start("bob", startLoops:=False)
        Assert.Equal({PeerHost.Id("alice")}, DirectCast(Bob.Get("AuthPeerList"), List(Of String)))
        Assert.Equal({"CAROL@LOCALHOST"}, DirectCast(Bob.Get("BlockPeerList"), List(Of String)))
    End Sub

    <Fact>
    Public Sub EmlFileIsProcessedLikeFetchedMessage()
        ' With onDisk the POP check is not started, so messages arrive only through LoadFromEML. A
        ' path to an .eml file is handled like a fetched message.
        Bob.Start("bob", onDisk:=True)
        Dim eml As String = Path.GetTempFileName()
        File.WriteAllText(eml, "From: alice@localhost" & vbCrLf & "To: bob@localhost" & vbCrLf & "Subject: CALBELIA AUTHREQUEST" & vbCrLf & vbCrLf & "<Info><Type>AUTHREQUEST</Type></Info>" & vbCrLf)
        Assert.True(CBool(Bob.Call("LoadFromEML", eml)))
        Assert.True(Bob.WaitFor("AuthorizationRequest:" & PeerHost.Id("alice")))
        ' The second call passes the message text itself with a True argument. A subject that is
        ' not the program's makes LoadFromEML return False.
        Assert.False(CBool(Bob.Call("LoadFromEML", "Subject: hello" & vbCrLf & vbCrLf & "not ours" & vbCrLf, True)))
    End Sub

    ''' <summary>
    ''' A mail that is not the program's stays in the mailbox and its UIDL is remembered; one from a
    ''' peer that is no contact, or that can't be read, is deleted and becomes no job.
    ''' </summary>
    <Fact>
    Public Sub OnlyProgramMessagesOfContactsBecomeJobs()
        Bob.Start("bob")
        Using smtp As New SmtpClient()
            smtp.Connect(PeerHost.MailHost, 25, MailKit.Security.SecureSocketOptions.None)
            ' Three mails from a non-contact are sent: a plain mail, a well-formed file list
            ' request, and an info request whose XML is cut off.
            For Each subjectAndBody As String() In {({"hello", "plain mail"}), ({"CALBELIA FILELISTREQUEST", "<Info><Type>FILELISTREQUEST</Type></Info>"}), ({"CALBELIA INFOREQUEST", "<Info><Type>"})}
                Dim message As New MimeMessage()
                message.From.Add(MailboxAddress.Parse("alice@localhost"))
                message.To.Add(MailboxAddress.Parse("bob@localhost"))
                message.Subject = subjectAndBody(0)
                message.Body = New TextPart("plain") With {.Text = subjectAndBody(1)}
                smtp.Send(message)
            Next
            smtp.Disconnect(True)
        End Using
        ' Only the plain mail may stay: it leaves 1 UIDL and 1 message in the mailbox, while the
        ' other two are deleted. The 2 s pause shows that nothing later adds a UIDL or a job.
        Assert.True(PeerHost.WaitUntil(Function() DirectCast(Bob.Get("UIDLList"), List(Of String)).Count = 1 AndAlso PeerHost.MessageCount("bob") = 1))
        Threading.Thread.Sleep(2000)
        Assert.Equal(1, DirectCast(Bob.Get("UIDLList"), List(Of String)).Count)
        Assert.Equal(0, Bob.JobCount)
    End Sub

End Class

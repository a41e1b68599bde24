Imports fenrara
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media

Public Class WindowMain
    Inherits Window

#Region "Variables usate per la NotifyIcon"

    ''' <summary>
    ''' Tray icon for the whole session. ModifyStatus swaps its image and text, Closing clears it,
    ''' and its MouseClick and MouseDoubleClick handlers are the way back to a hidden window.
    ''' </summary>
    Private WithEvents calbeliaNotifyIcon As System.Windows.Forms.NotifyIcon = New System.Windows.Forms.NotifyIcon()
    ''' <summary>
    ''' Win32 message send, used only by the tray double-click handler to send a message to this
    ''' window's own handle after the window is made visible again.
    ''' </summary>
    Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, _
                ByVal Msg As UInt32, _
                ByVal wParam As IntPtr, _
                ByVal lParam As IntPtr) As IntPtr

#End Region

#Region "variable used on this form"

    ''' <summary>
    ''' Set only by ModifyStatus and True while logged in. ButtonClose_Click reads it to choose
    ''' between hiding and closing, and the tray summary reads it to decide whether to ask the
    ''' client for the user's peer name.
    ''' </summary>
    Private connectedToServer As Boolean = False

    ''' <summary>
    ''' Set to True by PeerSelected when a peer in WAITINGAUTH state is chosen; this class never
    ''' resets it.
    ''' </summary>
    Private peerToPeerSessionRequested As Boolean = False
    ''' <summary>
    ''' True from construction until WindowMain_Loaded starts. Every settings handler (the
    ''' checkboxes and the LostFocus handlers) returns early while it is True, so control changes
    ''' made before load do not write settings.
    ''' </summary>
    Private formLoading As Boolean = True

    ''' <summary>
    ''' Handed to StartCalbelia on every login attempt. This class never assigns it, so it carries
    ''' its default False.
    ''' </summary>
    Private MailServerOnDisk As Boolean
    ''' <summary>
    ''' Busy overlay placed in LayoutRoot by TryConnection and PeerSelected. TryConnection removes
    ''' it itself, while after PeerSelected it stays until HideWait is called.
    ''' </summary>
    Private myWait As Wait
    ''' <summary>
    ''' Last tray summary dialog, kept so a tray double-click can close it before restoring the
    ''' window.
    ''' </summary>
    Private myNotify As WindowNotify

    ''' <summary>
    ''' Four status lights, all starting at state 0. SetLedStatus sets each one from a single
    ''' character of a status string, and WindowMain_Loaded adds them to LedInfo in this order.
    ''' </summary>
    Public LedLogin As New LedItem(0, "Login")
    Public LedList As New LedItem(0, "List of messages")
    Public LedUIDL As New LedItem(0, "List of UID")
    Public LedRetrieve As New LedItem(0, "Message retrieve")

    ''' <summary>
    ''' Peer rows shown in the window. InitializePeerList fills it and the Peer* handlers keep it
    ''' current, always on the UI thread.
    ''' </summary>
    Private WithEvents _PeerList As New SortablePeersObservableCollection
    ''' <summary>
    ''' Holds the four LedItem fields once the window has loaded.
    ''' </summary>
    Private WithEvents _LedInfo As New ObservableCollection(Of LedItem)

    ''' <summary>
    ''' The setter replaces the whole collection; because the backing field is WithEvents, the new
    ''' instance takes over the event wiring.
    ''' </summary>
    Public Property PeerList() As SortablePeersObservableCollection
        Get
            Return _PeerList
        End Get
        Set(value As SortablePeersObservableCollection)
            _PeerList = value
        End Set
    End Property

    Public Property LedInfo() As ObservableCollection(Of LedItem)
        Get
            Return _LedInfo
        End Get
        Set(value As ObservableCollection(Of LedItem))
            _LedInfo = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Runs an empty delegate synchronously at Background priority. The dispatcher first processes
    ''' all pending higher-priority work, such as layout, rendering and input, so the window
    ''' repaints during a long operation on the UI thread.
    ''' </summary>
    Public Sub DoEvents()
        ' try to avoid the screen freeze
        System.Windows.Application.Current.Dispatcher.Invoke( _
        System.Windows.Threading.DispatcherPriority.Background, _
        New ThreadStart(AddressOf DoNothing))
    End Sub


    ''' <summary>
    ''' Empty target for DoEvents; its only job is to be queued at Background priority.
    ''' </summary>
    Public Sub DoNothing()
    End Sub
#Region "Eventhandler e routine principali"

    ''' <summary>
    ''' Places the window at 90% of the primary screen width minus its own width, vertically
    ''' centred. For example, a 1920x1080 screen and a 300x600 window give Left 1428 and Top 240. If
    ''' another process with the same name is running, the application shuts down unless
    ''' ModuleMain.SessionDebug is set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        Left = (0.9 * SystemParameters.PrimaryScreenWidth) - Me.Width
        Top = (SystemParameters.PrimaryScreenHeight - Me.Height) / 2

        Dim currentProcess = Process.GetCurrentProcess
        If Not ModuleMain.SessionDebug AndAlso System.Diagnostics.Process.GetProcessesByName(currentProcess.ProcessName).Length > 1 Then
            Application.Current.Shutdown()
        Else
            ' Order matters: user.config is seeded before anything reads settings, and the update
            ' info is fetched before WindowMain_Loaded compares versions.
            Call UpgradeUserSettings()

            ' The setup menu, the size panel and the toolbar start hidden; the toolbar becomes
            ' visible only after a successful login.
            BorderSizer.Visibility = Visibility.Hidden
            BorderSetup.Visibility = Visibility.Hidden
            CanvasToolbar.Visibility = Visibility.Hidden

            Call LoadInfoFromXMLUrl()
        End If
    End Sub

    ''' <summary>
    ''' Connects the window to the client in ModuleMain.CalbeliaClient, so it may only run after
    ''' StartCalbelia has succeeded. Most client events go through the dispatcher wrappers below.
    ''' The two border MouseLeave handlers are also attached here rather than through Handles.
    ''' </summary>
    Private Sub InitializeEventHandler()
        AddHandler BorderSetup.MouseLeave, AddressOf BorderSetup_MouseLeave
        AddHandler BorderSizer.MouseLeave, AddressOf BorderSizer_MouseLeave
        AddHandler ModuleMain.CalbeliaClient.DownloadingMessage, AddressOf calbeliaClient_DownloadingMessage
        AddHandler ModuleMain.CalbeliaClient.DownloadingMessageStopped, AddressOf calbeliaClient_DownloadingMessageStopped
        AddHandler ModuleMain.CalbeliaClient.UploadingMessage, AddressOf calbeliaClient_UploadingMessage
        AddHandler ModuleMain.CalbeliaClient.UploadingMessageStopped, AddressOf calbeliaClient_UploadingMessageStopped
        AddHandler ModuleMain.CalbeliaClient.NotifyNumberOfMessageInMailbox, AddressOf calbeliaClient_NotifyNumberOfMessageInMailbox
        AddHandler ModuleMain.CalbeliaClient.NotifyUlSpeed, AddressOf calbeliaClient_NotifyUlSpeed
        AddHandler ModuleMain.CalbeliaClient.NotifyDlSpeed, AddressOf calbeliaClient_NotifyDlSpeed
        AddHandler ModuleMain.CalbeliaClient.SetLedStatus, AddressOf SetLedStatusHandler

        AddHandler ModuleMain.CalbeliaClient.IdleTrigger, AddressOf IdleTriggerHandler

        AddHandler ModuleMain.CalbeliaClient.PeerAdded, AddressOf PeerAddedHandle
        AddHandler ModuleMain.CalbeliaClient.PeerRemoved, AddressOf PeerRemovedHandle
        AddHandler ModuleMain.CalbeliaClient.PeerModified, AddressOf PeerModifiedHandle

        ' Blackboard job events are wired straight to handlers that do not go through the
        ' dispatcher, so those handlers run on whatever thread raises the events.
        AddHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardUploadJobAdded, AddressOf BlackBoardUploadJobAddedHandler
        AddHandler ModuleMain.CalbeliaClient.BlackBoardJobToDo.BlackBoardDownloadJobRemoved, AddressOf BlackBoardDownloadJobRemovedHandler
        AddHandler ModuleMain.CalbeliaClient.AuthorizationRequest, AddressOf AuthorizationRequestHandler
        CanvasToolbar.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Fills the update fields in ModuleMain from a remote XML document whose first Info element
    ''' holds URL, VERSION, FILELIST and UPDATEPATH children. Other child names are ignored, and a
    ''' missing child leaves its field untouched.
    ''' </summary>
    Private Sub LoadInfoFromXMLUrl()

        Try

            Dim doc As XmlDocument

            doc = New XmlDocument()
            ' With no resolver, DTDs and external entities referenced by the downloaded document
            ' are not fetched.
            doc.XmlResolver = Nothing
            doc.Load("https://www.updates.example/info.xml")

            ' validation of the xml file
            If doc.NodeType = XmlNodeType.Document Then

                ' reading stream
                Dim xn As XmlNodeList
                Dim xnNode As XmlElement
                xn = doc.GetElementsByTagName("Info")
                ' Each child is cast to XmlElement, so a comment or text node under Info, or a
                ' document with no Info element at all, throws and lands in the Catch.
                For Each xnNode In xn.Item(0).ChildNodes
                    Select Case xnNode.Name
                        Case "URL"
                            ModuleMain.URLDOWNLOADCOMPLETED = xnNode.InnerText
                        Case "VERSION"
                            ModuleMain.LastReleasedVersion = xnNode.InnerText
                        Case "FILELIST"
                            ModuleMain.FileListUpdate = xnNode.InnerText
                        Case "UPDATEPATH"
                            ModuleMain.UpdatePath = xnNode.InnerText
                    End Select
                Next

            End If

        Catch ex As Exception
            ' On any failure the released version is made equal to the installed one. The version
            ' check in WindowMain_Loaded then sees no update, and startup continues normally.
            ModuleMain.URLDOWNLOADCOMPLETED = "http://www.updates.example"
            ModuleMain.LastReleasedVersion = ActuallyInstalledVersion
        End Try

    End Sub

    Private Delegate Sub HandleIdleTriggerHandlerDelegate()
    ''' <summary>
    ''' Raised by the client when it is idle; marshals to the UI thread, which hides the window.
    ''' Exceptions from the call are ignored.
    ''' </summary>
    Private Sub IdleTriggerHandler()
        Try
            Application.Current.Dispatcher.Invoke(
            New HandleIdleTriggerHandlerDelegate(AddressOf IdleTriggerHandle))
        Catch ex As Exception
            ' not worth doing something aout it
        End Try

    End Sub
    Private Sub IdleTriggerHandle()
        If Not (Me.Visibility = Windows.Visibility.Hidden) Then
            Me.Visibility = Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Takes the busy overlay left by PeerSelected out of LayoutRoot and forgets it.
    ''' </summary>
    Public Sub HideWait()
        LayoutRoot.Children.Remove(myWait)
        myWait = Nothing
    End Sub
    ''' <summary>
    ''' Enter in the user name moves focus to the password box, and Enter there starts a login, so
    ''' the form can be completed from the keyboard.
    ''' </summary>
    Private Sub TextBoxUserName_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TextBoxUserName.KeyUp
        If e.Key = System.Windows.Input.Key.Enter Then
            PasswordBoxPassword.Focus()
        End If
    End Sub

    Private Sub PasswordBoxPassword_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles PasswordBoxPassword.KeyUp
        If e.Key = System.Windows.Input.Key.Enter Then
            TryConnection()
        End If
    End Sub

    ''' <summary>
    ''' While a client exists, two drop sources are accepted. The first is a raw message stream in
    ''' the RFC 822 data format, read whole as text. The second is a dropped file whose name ends in
    ''' .eml, in any case. Only the first dropped file is considered.
    ''' </summary>
    Private Sub WindowMain_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.Drop

        If Not (ModuleMain.CalbeliaClient Is Nothing) Then
            If e.Data.GetDataPresent("Internet Message (rfc822/rfc1522)") Then
                Dim bodyText As String
                Dim messageStream As MemoryStream
                Dim sr As StreamReader

                messageStream = e.Data.GetData("Internet Message (rfc822/rfc1522)")
                sr = New StreamReader(messageStream)
                bodyText = sr.ReadToEnd()
                ' The raw message text goes with True as the second argument; the file case below
                ' passes only the path.
                If ModuleMain.CalbeliaClient.LoadFromEML(bodyText, True) Then
                    MessageBox.Show("", "File dropped successfully. It will be processed as soon as possible.", MessageBoxButton.OK, Me)
                End If

            Else
                Dim fileName As String
                If e.Data.GetDataPresent(DataFormats.FileDrop) AndAlso Not e.Data.GetData(DataFormats.FileDrop)(0) Is Nothing Then


                    fileName = e.Data.GetData(DataFormats.FileDrop)(0)
                    ' The extension test takes the text after the last dot. For example,
                    ' "Inbox.Mail.eml" gives ".eml", which is uppercased to ".EML" and accepted;
                    ' "readme" has no dot and is rejected.
                    If Not fileName Is Nothing AndAlso fileName.LastIndexOf(".") >= 0 AndAlso fileName.Substring(fileName.LastIndexOf(".")).ToUpper = ".EML" Then
                        If Not (ModuleMain.CalbeliaClient Is Nothing) Then
                            If ModuleMain.CalbeliaClient.LoadFromEML(fileName) Then
                                MessageBox.Show("", "File dropped successfully. It will be processed as soon as possible.", MessageBoxButton.OK, Me)
                            End If
                        Else
                            MessageBox.Show("", "The file is valid, but you have to login before drop it.", MessageBoxButton.OK, Me)
                        End If
                    Else
                        MessageBox.Show("", "The file you are trying to drop is not a valid .eml file.", MessageBoxButton.OK, Me)
                    End If

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs once when the window is shown. It shows CanvasLogged and hides CanvasConnect (the same
    ''' pair LogoffUser restores), marks the status offline and loads settings into the controls. It
    ''' then either offers an update and shuts down, or tidies up, optionally logs in and fills the
    ''' info labels.
    ''' </summary>
    Private Sub WindowMain_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            ' Cleared first, so from here on the settings handlers no longer ignore checkbox and
            ' focus events.
            formLoading = False
            CanvasConnect.Visibility = Visibility.Hidden
            CanvasLogged.Visibility = Visibility.Visible
            Call ModifyStatus(False)
            CalbeliaSettings.Load()
            Call LoadSettings()

            ' Focus lands on the first empty field: the password box if a user name is stored, or
            ' the login button if both are stored.
            If TextBoxUserName.Text <> String.Empty Then
                PasswordBoxPassword.Focus()
            Else
                TextBoxUserName.Focus()
            End If

            If PasswordBoxPassword.Password <> String.Empty Then
                ButtonLogin.Focus()
            End If

            ' Any difference in version counts, not only a newer release. The application shuts
            ' down whether or not the user accepts; WindowUpdate is shown modally with the file
            ' list and path read by LoadInfoFromXMLUrl.
            If LastReleasedVersion <> ActuallyInstalledVersion Then
                If MessageBox.Show("UPDATE", "There is a new version availlable. Update now?", MessageBoxButton.YesNo, Me) = MessageBoxResult.Yes Then
                    Me.Visibility = Windows.Visibility.Hidden
                    Dim updatedialog As New WindowUpdate(FileListUpdate, UpdatePath)
                    updatedialog.ShowDialog()
                End If
                Application.Current.Shutdown()

            Else
                Try
                    Dim fileToDelete As String
                    Dim filesToDelete() As String

                    ' Files with the .old extension in the startup folder are deleted on runs
                    ' where no update is pending. Any error, such as a file in use, stops the loop
                    ' and is ignored.
                    filesToDelete = IO.Directory.GetFiles(System.Windows.Forms.Application.StartupPath, "*.old")

                    For Each fileToDelete In filesToDelete
                        System.IO.File.Delete(fileToDelete)
                    Next

                Catch ex As Exception

                End Try
                ' Auto-logon needs the option checked plus both fields filled in.
                If CheckBoxAutoLogon.IsChecked And (TextBoxUserName.Text <> String.Empty And PasswordBoxPassword.Password <> String.Empty) Then
                    TryConnection()
                End If

                ' Toggling Topmost brings the window in front of others without leaving it always
                ' on top.
                Topmost = True
                Topmost = False

                ' The info labels show "n.a." until the client reports values through the Notify
                ' handlers.
                SliderSize.Value = 50
                LabelInfoMail.Content = "Number of messages in mailbox n.a."
                LabelInfoDlSpeed.Content = "Last message downloaded speed n.a."
                LabelInfoUlSpeed.Content = "Last message uploaded speed n.a."
                LabelInfo.Content = My.Application.Info.Description + " " + ActuallyInstalledVersion

                ' The order of adding fixes the display order and matches the character positions
                ' read by SetLedStatus.
                LedInfo.Add(LedLogin)
                LedInfo.Add(LedList)
                LedInfo.Add(LedUIDL)
                LedInfo.Add(LedRetrieve)
            End If

        Catch ex As Exception
            MessageBox.Show("", ex.Message, MessageBoxButton.OK, Me)
        End Try

    End Sub


    ''' <summary>
    ''' Logs off, which stops the client and closes every peer window, then removes the tray icon so
    ''' it does not linger after exit. Errors are ignored, so they cannot stop the window from
    ''' closing.
    ''' </summary>
    Private Sub WindowMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try

            Call LogoffUser()
            calbeliaNotifyIcon.Icon = Nothing
            calbeliaNotifyIcon.Visible = False
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' While online the window only hides to the tray. While offline it asks for confirmation,
    ''' closes, and then End terminates the process at once.
    ''' </summary>
    Private Sub ButtonClose_Click() Handles ButtonClose.Click
        If connectedToServer Then
            Me.Visibility = Windows.Visibility.Hidden
        Else
            If MessageBox.Show("", "Are you sure you want to close calbelia?", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                Me.Close()
                End
            End If
        End If

    End Sub

    Private Sub ButtonMinimize_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonMinimize.Click
        Me.Visibility = Windows.Visibility.Hidden
    End Sub


    ''' <summary>
    ''' DragMove throws unless the left button is down, so presses of other buttons end in the empty
    ''' Catch.
    ''' </summary>
    Private Sub WindowMain_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Try
            DragMove()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the password watermark text block only while the box is empty.
    ''' </summary>
    Private Sub PasswordBoxPassword_PasswordChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles PasswordBoxPassword.PasswordChanged
        If PasswordBoxPassword.Password <> String.Empty Then
            TextBlockPasswordWatermark.Visibility = Windows.Visibility.Hidden

        Else
            TextBlockPasswordWatermark.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Tag 2 means running (green body, pause icons) and Tag 1 means paused (yellow body, play
    ''' icon). Each click flips between them and tells the client. Tag 0, set by LogoffUser with the
    ''' button disabled, matches no case.
    ''' </summary>
    Private Sub ButtonPlay_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonPlay.Click
        Select Case ButtonPlay.Tag
            Case 1
                ButtonPlay.Tag = 2
                PlayBody.Fill = Me.FindResource("BrushPlayBodyGreen")
                PlayBody.Stroke = Me.FindResource("BrushPlayBodyBorderGreen")
                IconPause1.Visibility = Visibility.Visible
                IconPause2.Visibility = Visibility.Visible
                IconPlay.Visibility = Visibility.Hidden
                CalbeliaClient.ResumeClient()
            Case 2
                ButtonPlay.Tag = 1
                PlayBody.Fill = Me.FindResource("BrushPlayBodyYellow")
                PlayBody.Stroke = Me.FindResource("BrushPlayBodyBorderYellow")
                IconPause1.Visibility = Visibility.Hidden
                IconPause2.Visibility = Visibility.Hidden
                IconPlay.Visibility = Visibility.Visible
                CalbeliaClient.PauseClient()
        End Select


    End Sub

    ''' <summary>
    ''' Closing the setup menu when the pointer leaves it re-enables ButtonSetup, which
    ''' ButtonSetup_Click disabled while the menu is open.
    ''' </summary>
    Private Sub BorderSetup_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ButtonSetup.IsEnabled = True
        BorderSetup.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ButtonSetup_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonSetup.Click
        ButtonSetup.IsEnabled = False
        BorderSetup.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Both menu entries close the menu first and then open WindowSetup on a tab: 0 for mail, 1 for
    ''' the other settings.
    ''' </summary>
    Private Sub ButtonSetupMail_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonSetupMail.Click
        ButtonSetup.IsEnabled = True
        BorderSetup.Visibility = Windows.Visibility.Hidden
        ShowSetup(0)
    End Sub

    Private Sub ButtonSetupLogin_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonSetupLogin.Click
        ButtonSetup.IsEnabled = True
        BorderSetup.Visibility = Windows.Visibility.Hidden
        ShowSetup(1)
    End Sub

    ''' <summary>
    ''' AddNewContactBox.Show returns the address to invite; an empty string means nothing is sent.
    ''' </summary>
    Private Sub ButtonAddPeer_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonAddPeer.Click

        Dim contactAddress As String = AddNewContactBox.Show
        If contactAddress <> String.Empty Then
            CalbeliaClient.SendAuthorizationRequest(contactAddress)
        End If
    End Sub


    Private Sub ButtonLogoff_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonLogoff.Click
        If MessageBox.Show("", "Are you sure you want to logoff?", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
            LogoffUser()
        End If
    End Sub

    ''' <summary>
    ''' The size panel follows the same pattern as the setup menu: opening disables the button, and
    ''' MouseLeave re-enables it.
    ''' </summary>
    Private Sub ButtonChangeSize_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonChangeSize.Click
        ButtonChangeSize.IsEnabled = False
        BorderSizer.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub BorderSizer_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ButtonChangeSize.IsEnabled = True
        BorderSizer.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

#Region "gestione grafica dati"

    ''' <summary>
    ''' Status changes come from a client thread; the handler marshals them to the UI thread and
    ''' drops any exception.
    ''' </summary>
    Private Delegate Sub HandleSetLedStatusDelegate(status As String)

    Private Sub SetLedStatusHandler(status As String)
        Try
            Application.Current.Dispatcher.Invoke(
                New HandleSetLedStatusDelegate(AddressOf SetLedStatus),
                New Object() {status})

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads four single-digit states by position: character 0 for login, 1 for list, 2 for UIDL
    ''' and 3 for retrieve. For example, "2103" sets 2, 1, 0 and 3. A string shorter than four
    ''' characters, or a non-digit, makes Substring or CInt throw.
    ''' </summary>
    Private Sub SetLedStatus(status As String)
        LedLogin.State = CInt(status.Substring(0, 1))
        LedList.State = CInt(status.Substring(1, 1))
        LedUIDL.State = CInt(status.Substring(2, 1))
        LedRetrieve.State = CInt(status.Substring(3, 1))

    End Sub

    ''' <summary>
    ''' There is no Try here, so an exception from Invoke reaches the client code that raised the
    ''' event. The Stopped variant below swallows it instead.
    ''' </summary>
    Private Sub calbeliaClient_DownloadingMessage(Sender As String)

        Application.Current.Dispatcher.Invoke(
            New HandleDownloadingMessageDelegate(AddressOf DownloadingMessage),
            New Object() {Sender})
    End Sub


    Private Sub calbeliaClient_DownloadingMessageStopped(Sender As String)

        Try
            Application.Current.Dispatcher.Invoke(
                New HandleDownloadingMessageStoppedDelegate(AddressOf DownloadingMessageStopped),
                New Object() {Sender})

        Catch ex As Exception
        End Try
    End Sub

    Private Sub calbeliaClient_UploadingMessage(Sender As String)

        Application.Current.Dispatcher.Invoke(
            New HandleUploadingMessageDelegate(AddressOf UploadingMessage),
            New Object() {Sender})
    End Sub

    Public Sub calbeliaClient_UploadingMessageStopped(Sender As String)

        Try
            Application.Current.Dispatcher.Invoke(
                New HandleUploadingMessageStoppedDelegate(AddressOf UploadingMessageStopped),
                New Object() {Sender})

        Catch ex As Exception
        End Try
    End Sub

    Private Delegate Sub HandleDownloadingMessageDelegate(PeerName As String)
    Private Delegate Sub HandleDownloadingMessageStoppedDelegate(PeerName As String)
    Private Delegate Sub HandleUploadingMessageDelegate(PeerName As String)
    Private Delegate Sub HandleUploadingMessageStoppedDelegate(PeerName As String)
    Private Delegate Sub HandleWriteLogPeerDelegate(Sender As String, message As String)

    ''' <summary>
    ''' The four handlers below look a peer up by the sender name. Any exception from the lookup or
    ''' the update, such as for a name not in PeerList, is swallowed and the list is left as it was.
    ''' </summary>
    Private Sub DownloadingMessage(Sender As String)
        Try
            PeerList.GetItem(Sender).IsDownloading = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DownloadingMessageStopped(Sender As String)
        Try
            PeerList.GetItem(Sender).IsDownloading = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After the flag changes, the peer's upload percentage is refreshed so its row reflects the
    ''' new state.
    ''' </summary>
    Private Sub UploadingMessage(Sender As String)
        Try
            PeerList.GetItem(Sender).IsUploading = True
            PeerList.GetItem(Sender).RefreshUploadPercentage()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UploadingMessageStopped(Sender As String)
        Try
            PeerList.GetItem(Sender).IsUploading = False
            PeerList.GetItem(Sender).RefreshUploadPercentage()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Like the speed events below, the count is marshalled to the UI thread with no Try.
    ''' </summary>
    Private Sub calbeliaClient_NotifyNumberOfMessageInMailbox(value As Integer)
        Application.Current.Dispatcher.Invoke(
                New HandleNotifyNumberOfMessageInMailbox(AddressOf MessageInMailBox),
                New Object() {value})

    End Sub


    Private Delegate Sub HandleNotifyNumberOfMessageInMailbox(value As Integer)
    Private Delegate Sub HandleNotifyUlSpeed(value As Integer)
    Private Delegate Sub HandleNotifyDlSpeed(value As Integer)

    ''' <summary>
    ''' For example, 12 shows "Number of messages in mailbox: 12".
    ''' </summary>
    Private Sub MessageInMailBox(value As Integer)
        LabelInfoMail.Content = "Number of messages in mailbox: " + value.ToString()

    End Sub

    Private Sub calbeliaClient_NotifyUlSpeed(value As Integer)
        Application.Current.Dispatcher.Invoke(
                New HandleNotifyUlSpeed(AddressOf MessageUlSpeed),
                New Object() {value})

    End Sub

    ''' <summary>
    ''' Takes a Double although the delegate passes an Integer; VB widens the value. Zero or
    ''' negative speeds keep the previous text, so the "n.a." label stays until the first positive
    ''' report. For example, 250 gives "Last message uploaded at 250 KB/s".
    ''' </summary>
    Private Sub MessageUlSpeed(value As Double)
        If value > 0 Then
            LabelInfoUlSpeed.Content = "Last message uploaded at " + value.ToString + " KB/s"

        End If

    End Sub

    Private Sub calbeliaClient_NotifyDlSpeed(value As Integer)
        Application.Current.Dispatcher.Invoke(
                New HandleNotifyDlSpeed(AddressOf MessageDlSpeed),
                New Object() {value})

    End Sub

    ''' <summary>
    ''' Applies the same rule as MessageUlSpeed, for downloads.
    ''' </summary>
    Private Sub MessageDlSpeed(value As Double)
        If value > 0 Then
            LabelInfoDlSpeed.Content = "Last message downloaded at " + value.ToString + " KB/s"

        End If
    End Sub

#End Region

#Region "gestione peer list"

    ''' <summary>
    ''' Keeps AUTHORIZED and DOWNLOADING in step with the blackboard. A peer with a download in
    ''' progress (a non-empty file name) becomes DOWNLOADING, and one without returns to AUTHORIZED;
    ''' WAITINGAUTH and BLOCKED are left alone. The entry PeerList holds under the same name then
    ''' gets both percentages refreshed. Any error is swallowed.
    ''' </summary>
    Private Sub CheckPeerState(ByRef PeerToCheck As PeerItem)
        Try
            Dim nameDL As String = CalbeliaClient.BlackBoardJobToDo.GetFileNameOfDownloadInProgress(PeerToCheck.PeerName)

            Select Case PeerToCheck.Status
                Case PeerItem.PeerState.DOWNLOADING
                    If nameDL = String.Empty Then
                        PeerToCheck.Status = PeerItem.PeerState.AUTHORIZED
                    End If
                Case PeerItem.PeerState.AUTHORIZED
                    If Not (nameDL = String.Empty) Then
                        PeerToCheck.Status = PeerItem.PeerState.DOWNLOADING
                    End If
            End Select

            Dim peerToModify As PeerItem = PeerList.GetItem(PeerToCheck.PeerName)

            If Not (peerToModify Is Nothing) Then
                peerToModify.RefreshUploadPercentage()
                peerToModify.RefreshDownloadPercentage()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens or focuses a peer's file window. Windows are keyed by the upper-cased name in
    ''' ModuleMain.CollectionOfWindowPeer, so names differing only in case share one window.
    ''' AUTHORIZED builds WindowFiles with the upper-cased name and True; DOWNLOADING uses the name
    ''' as given and False. WAITINGAUTH only sets peerToPeerSessionRequested, and BLOCKED does
    ''' nothing.
    ''' </summary>
    Private Sub PeerSelected(SelectedPeer As PeerItem)

        Dim myPeerWindow As WindowFiles

        Select Case SelectedPeer.Status
            Case PeerItem.PeerState.AUTHORIZED
                If Not ModuleMain.CollectionOfWindowPeer.ContainsKey(SelectedPeer.PeerName.ToUpper) Then
                    ' The busy overlay is added, and painted through DoEvents, before the window
                    ' is built. It is not removed here; HideWait removes it.
                    myWait = New Wait()

                    myWait.SetValue(Window.LeftProperty, CType(150, Double))
                    myWait.SetValue(Window.TopProperty, CType(140, Double))
                    LayoutRoot.Children.Add(myWait)
                    DoEvents()

                    myPeerWindow = New WindowFiles(SelectedPeer.PeerName.ToUpper, True)
                    ModuleMain.CollectionOfWindowPeer.Add(SelectedPeer.PeerName.ToUpper, myPeerWindow)
                    ' Prefers docking to the left of the main window with 39 pixels of overlap.
                    ' For example, Left 100, main width 300 and peer width 400 give -261, so the
                    ' right side is tried: 100+300-39 = 361. If 361+400 fits the screen width the
                    ' window goes there; otherwise it is centred on the main window at
                    ' 100-(400-300)/2 = 50.
                    Dim LeftPos As Integer = Me.Left - myPeerWindow.Width + 39
                    If LeftPos < 0 Then
                        LeftPos = Me.Left + Me.Width - 39
                        If LeftPos + myPeerWindow.Width > SystemParameters.PrimaryScreenWidth Then
                            myPeerWindow.Left = Me.Left - (myPeerWindow.Width - Me.Width) / 2
                        Else
                            myPeerWindow.Left = Me.Left + Me.Width - 39
                        End If
                    Else
                        myPeerWindow.Left = LeftPos

                    End If
                    ' In both cases the top is 34 pixels below the main window's top.
                    myPeerWindow.Top = Me.Top + 34
                    myPeerWindow.Show()
                Else
                    ModuleMain.CollectionOfWindowPeer.Item(SelectedPeer.PeerName.ToUpper).Focus()

                End If

            Case PeerItem.PeerState.DOWNLOADING
                ' Uses the same placement as the AUTHORIZED branch, with the overlay at a
                ' different offset.
                If Not ModuleMain.CollectionOfWindowPeer.ContainsKey(SelectedPeer.PeerName.ToUpper) Then
                    myWait = New Wait()

                    myWait.SetValue(Window.LeftProperty, CType(110, Double))
                    myWait.SetValue(Window.TopProperty, CType(210, Double))
                    LayoutRoot.Children.Add(myWait)
                    DoEvents()

                    myPeerWindow = New WindowFiles(SelectedPeer.PeerName, False)

                    ModuleMain.CollectionOfWindowPeer.Add(SelectedPeer.PeerName.ToUpper, myPeerWindow)
                    Dim LeftPos As Integer = Me.Left - myPeerWindow.Width + 39
                    If LeftPos < 0 Then
                        LeftPos = Me.Left + Me.Width - 39
                        If LeftPos + myPeerWindow.Width > SystemParameters.PrimaryScreenWidth Then
                            myPeerWindow.Left = Me.Left - (myPeerWindow.Width - Me.Width) / 2
                        Else
                            myPeerWindow.Left = Me.Left + Me.Width - 39
                        End If
                    Else
                        myPeerWindow.Left = LeftPos

                    End If
                    myPeerWindow.Top = Me.Top + 34
                    myPeerWindow.Show()
                Else
                    ModuleMain.CollectionOfWindowPeer.Item(SelectedPeer.PeerName.ToUpper).Focus()

                End If

            ' No window is opened for a peer still waiting for authorization.
            Case PeerItem.PeerState.WAITINGAUTH
                DoEvents()
                peerToPeerSessionRequested = True

        End Select

    End Sub


    ''' <summary>
    ''' Rebuilds the peer rows from the client's three lists in the order authorized, waiting,
    ''' blocked, skipping empty names, then sorts once at the end. Authorized peers start as
    ''' DOWNLOADING when the blackboard has a download in progress for them. DoEvents after each add
    ''' keeps the window responsive for long lists. An error stops the rebuild part-way and is
    ''' swallowed.
    ''' </summary>
    Private Sub InitializePeerList()
        Try
            PeerList.Clear()

            For Each peer In CalbeliaClient.AuthPeerList
                If peer <> String.Empty Then
                    Dim newPeer As PeerItem = New PeerItem(peer)
                    newPeer.PercentageCompleted = 0

                    If CalbeliaClient.BlackBoardJobToDo.GetFileNameOfDownloadInProgress(peer) = String.Empty Then
                        newPeer.Status = PeerItem.PeerState.AUTHORIZED
                    Else
                        newPeer.Status = PeerItem.PeerState.DOWNLOADING
                    End If

                    PeerList.Add(newPeer)
                    Call CheckPeerState(newPeer)
                    DoEvents()
                End If
            Next

            For Each peer In CalbeliaClient.WaitPeerList
                If peer <> String.Empty Then
                    Dim newPeer As PeerItem = New PeerItem(peer)
                    newPeer.PercentageCompleted = 0

                    newPeer.Status = PeerItem.PeerState.WAITINGAUTH

                    PeerList.Add(newPeer)
                    ' For waiting and blocked peers, CheckPeerState leaves the status alone but
                    ' still refreshes the entry's percentages.
                    Call CheckPeerState(newPeer)
                    DoEvents()
                End If
            Next

            For Each peer In CalbeliaClient.BlockPeerList
                If peer <> String.Empty Then
                    Dim newPeer As PeerItem = New PeerItem(peer)
                    newPeer.PercentageCompleted = 0

                    newPeer.Status = PeerItem.PeerState.BLOCKED

                    PeerList.Add(newPeer)
                    Call CheckPeerState(newPeer)
                    DoEvents()
                End If
            Next

            PeerList.Sort()

            DoEvents()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called by the client on its thread; Invoke runs PeerAdded on the UI thread and waits for it
    ''' to finish.
    ''' </summary>
    Private Sub PeerAddedHandle(PeerName As String, Status As PeerItem.PeerState)

        Application.Current.Dispatcher.Invoke(
            New HandlePeerAddedDelegate(AddressOf PeerAdded),
            New Object() {PeerName, Status})

    End Sub

    ''' <summary>
    ''' AUTHORIZED and DOWNLOADING from the client are treated alike, and the blackboard decides
    ''' between them, as in InitializePeerList. Any status not listed below leaves the new item's
    ''' Status at its default.
    ''' </summary>
    Private Sub PeerAdded(PeerName As String, Status As PeerItem.PeerState)
        Dim newPeer As PeerItem = New PeerItem(PeerName)
        newPeer.PercentageCompleted = 0

        Select Case Status
            Case PeerItem.PeerState.AUTHORIZED, PeerItem.PeerState.DOWNLOADING
                If CalbeliaClient.BlackBoardJobToDo.GetFileNameOfDownloadInProgress(PeerName) = String.Empty Then
                    newPeer.Status = PeerItem.PeerState.AUTHORIZED
                Else
                    newPeer.Status = PeerItem.PeerState.DOWNLOADING
                End If
            Case PeerItem.PeerState.BLOCKED
                newPeer.Status = PeerItem.PeerState.BLOCKED
            Case PeerItem.PeerState.WAITINGAUTH
                newPeer.Status = PeerItem.PeerState.WAITINGAUTH

        End Select

        ' The row is added first and sorted after a DoEvents, so it briefly appears at the end
        ' before moving to its place.
        PeerList.Add(newPeer)
        DoEvents()
        PeerList.Sort()

    End Sub

    Private Delegate Sub HandlePeerAddedDelegate(PeerName As String, status As PeerItem.PeerState)

    Private Sub PeerRemovedHandle(PeerName As String)
        Application.Current.Dispatcher.Invoke(
            New HandlePeerRemovedDelegate(AddressOf PeerRemoved),
            New Object() {PeerName})

    End Sub
    ''' <summary>
    ''' Removes the entry whose name matches. There is no Try, so errors propagate through Invoke to
    ''' the client.
    ''' </summary>
    Private Sub PeerRemoved(PeerName As String)

        PeerList.Remove(PeerList.GetItem(PeerName))
    End Sub
    Private Delegate Sub HandlePeerRemovedDelegate(PeerName As String)


    Private Sub PeerModifiedHandle(PeerName As String)
        Application.Current.Dispatcher.Invoke(
            New HandlePeerModifiedDelegate(AddressOf PeerModified),
            New Object() {PeerName})

    End Sub
    ''' <summary>
    ''' Recomputes the peer's state and resorts, so a change of state moves the row.
    ''' </summary>
    Private Sub PeerModified(PeerName As String)

        Try
            CheckPeerState(PeerList.GetItem(PeerName))
            PeerList.Sort()

        Catch ex As Exception

        End Try
    End Sub
    Private Delegate Sub HandlePeerModifiedDelegate(PeerName As String)

    ''' <summary>
    ''' Runs on the thread that raises the blackboard event. It refreshes the upload percentage of
    ''' the requesting peer when that peer is in the list.
    ''' </summary>
    Private Sub BlackBoardUploadJobAddedHandler(ByRef JobInvolved As P2PJobItemBlockRequest)
        If Not PeerList.GetItem(JobInvolved.From) Is Nothing Then
            PeerList.GetItem(JobInvolved.From).RefreshUploadPercentage()
        End If


    End Sub

    ''' <summary>
    ''' A finished download may end the DOWNLOADING state, so the owner's state is rechecked. This
    ''' handler also runs outside the dispatcher.
    ''' </summary>
    Private Sub BlackBoardDownloadJobRemovedHandler(ByRef JobInvolved As P2PJobItemFileDownload)
        If Not PeerList.GetItem(JobInvolved.FileOwner) Is Nothing Then
            CheckPeerState(PeerList.GetItem(JobInvolved.FileOwner))
        End If

    End Sub

#End Region

#Region "gestione setup"

    Private Sub UpgradeUserSettings()

        Dim tw As XmlTextWriter

        Try
            Dim configFileName As String = "user.config"
            Dim configFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Calbelia"
            Directory.CreateDirectory(configFolder)

            If Not File.Exists(configFolder + "\" + configFileName) Then
                ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8.
                tw = New XmlTextWriter(configFolder + "\" + configFileName, Nothing)

                tw.WriteStartElement("Settings")

                For Each setting As Configuration.SettingsProperty In My.Settings.Properties
                    If setting.Name.ToUpper = "PASSWORD" Or setting.Name.ToUpper = "DIFFPASSWORD" Then
                        tw.WriteElementString(setting.Name, ConvertStringToBase64(CryptSring(CType(My.Settings.Item(setting.Name), String), True)))
                    Else
                        tw.WriteElementString(setting.Name, CType(My.Settings.Item(setting.Name), String))
                    End If
                Next
                tw.WriteEndElement()
                tw.Close()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clicking the setup text opens the mail tab, like the setup menu's mail entry.
    ''' </summary>
    Private Sub TextBoxSetup_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles TextBoxSetup.MouseDown
        ShowSetup(0)
    End Sub

    ''' <summary>
    ''' The dialog is modal and owned by this window. selTab 0 focuses TabMail and 1 focuses
    ''' TabVarious; any other value keeps WindowSetup's default tab.
    ''' </summary>
    Private Sub ShowSetup(selTab As Integer)
        Dim mydialog As New WindowSetup

        mydialog.Owner = Me

        Select Case selTab
            Case 0
                mydialog.TabMail.Focus()
            Case 1
                mydialog.TabVarious.Focus()
        End Select

        mydialog.ShowDialog()

    End Sub

    ''' <summary>
    ''' Copies stored settings into the controls. The password box Tag carries prompt text only
    ''' while the box is empty, the same rule PasswordBoxPassword_LostFocus applies.
    ''' </summary>
    Private Sub LoadSettings()
        TextBoxUserName.Text = CalbeliaSettings.UserName
        PasswordBoxPassword.Password = CalbeliaSettings.Password
        CheckBoxAutoLogon.IsChecked = CalbeliaSettings.AutoLogon
        CheckBoxSavePassword.IsChecked = CalbeliaSettings.SavePassword
        CheckBoxUsername.IsChecked = CalbeliaSettings.RememberUsername
        If PasswordBoxPassword.Password <> "" Then
            PasswordBoxPassword.Tag = ""
        Else
            PasswordBoxPassword.Tag = "type your password here"
        End If

        TextBoxUserName.Focus()

    End Sub

    ''' <summary>
    ''' The checkbox handlers keep a chain: auto-logon needs the saved password, which needs the
    ''' remembered user name. Checking a box checks the ones it needs, and unchecking a box unchecks
    ''' the ones that need it. Each change is saved at once, and the nested IsChecked changes raise
    ''' their own handlers, which save as well.
    ''' </summary>
    Private Sub CheckBoxUsername_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxUsername.Checked
        If formLoading Then
            Exit Sub
        End If
        CalbeliaSettings.UserName = TextBoxUserName.Text
        CalbeliaSettings.RememberUsername = True

        CalbeliaSettings.Save()

    End Sub

    Private Sub CheckBoxUsername_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxUsername.Unchecked
        If formLoading Then
            Exit Sub
        End If
        ' Forgetting the user name also drops the saved password and auto-logon, through their
        ' Unchecked handlers.
        CalbeliaSettings.UserName = String.Empty
        CalbeliaSettings.RememberUsername = False
        CheckBoxSavePassword.IsChecked = False
        CheckBoxAutoLogon.IsChecked = False

        CalbeliaSettings.Save()

    End Sub

    ''' <summary>
    ''' Saving the password needs the user name remembered, so that box is checked too, and its
    ''' handler stores the current user name.
    ''' </summary>
    Private Sub CheckBoxSavePassword_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxSavePassword.Checked
        If formLoading Then
            Exit Sub
        End If
        CalbeliaSettings.Password = PasswordBoxPassword.Password
        CalbeliaSettings.SavePassword = True
        CheckBoxUsername.IsChecked = True

        CalbeliaSettings.Save()

    End Sub

    Private Sub CheckBoxSavePassword_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxSavePassword.Unchecked
        If formLoading Then
            Exit Sub
        End If
        CalbeliaSettings.Password = String.Empty
        CalbeliaSettings.SavePassword = False
        CheckBoxAutoLogon.IsChecked = False

        CalbeliaSettings.Save()

    End Sub

    ''' <summary>
    ''' Checking SavePassword and Username first runs their handlers, which store the current
    ''' password and user name before AutoLogon is saved.
    ''' </summary>
    Private Sub CheckBoxAutoLogon_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxAutoLogon.Checked
        If formLoading Then
            Exit Sub
        End If
        CheckBoxSavePassword.IsChecked = True
        CheckBoxUsername.IsChecked = True

        CalbeliaSettings.AutoLogon = True

        CalbeliaSettings.Save()
    End Sub

    Private Sub CheckBoxAutoLogon_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles CheckBoxAutoLogon.Unchecked
        If formLoading Then
            Exit Sub
        End If
        CalbeliaSettings.AutoLogon = False

        CalbeliaSettings.Save()
    End Sub

    ''' <summary>
    ''' Keeps a saved password in step with edits, but only when saving is enabled.
    ''' </summary>
    Private Sub PasswordBoxPassword_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles PasswordBoxPassword.LostFocus
        If formLoading Then
            Exit Sub
        End If

        If PasswordBoxPassword.Password <> "" Then
            PasswordBoxPassword.Tag = ""
            If CalbeliaSettings.SavePassword Then
                CalbeliaSettings.Password = PasswordBoxPassword.Password

                CalbeliaSettings.Save()

            End If
        Else
            PasswordBoxPassword.Tag = "type your password here"
        End If
    End Sub

    ''' <summary>
    ''' Does the same for the user name when RememberUsername is set; save errors are shown to the
    ''' user.
    ''' </summary>
    Private Sub TextBoxUserName_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles TextBoxUserName.LostFocus
        Try
            If formLoading Then
                Exit Sub
            End If
            If CalbeliaSettings.RememberUsername Then
                CalbeliaSettings.UserName = TextBoxUserName.Text

                CalbeliaSettings.Save()

            End If
        Catch ex As Exception
            MessageBox.Show("", ex.Message, MessageBoxButton.OK, Me)
        End Try


    End Sub

#End Region

#Region "gestione log dei messaggi"

#End Region

    Private Sub ButtonLogin_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonLogin.Click
        TryConnection()
    End Sub

    ''' <summary>
    ''' Shows the busy overlay and lets it paint, then calls StartCalbelia with the typed
    ''' credentials and MailServerOnDisk. Success switches canvases, wires the client events and
    ''' sets the play button to running (Tag 2). MAXATTACHMENTSIZE opens WindowSetup once the
    ''' overlay is removed, then returns. Any other result is reported by ErrNumber: -1 password, -2
    ''' user name, -3 connection, anything else a generic message. The peer list is rebuilt for
    ''' every result except MAXATTACHMENTSIZE.
    ''' </summary>
    Private Sub TryConnection()
        Dim ErrNumber As Integer
        myWait = New Wait()

        myWait.SetValue(Window.LeftProperty, CType(110, Double))
        myWait.SetValue(Window.TopProperty, CType(210, Double))
        LayoutRoot.Children.Add(myWait)
        Call DoEvents()

        Dim configNotOk As Boolean = False

        ' The typed user name goes into labelName before the attempt, whatever the outcome.
        labelName.Content = TextBoxUserName.Text

        Select Case StartCalbelia(TextBoxUserName.Text, PasswordBoxPassword.Password, MailServerOnDisk, ErrNumber)
            Case fenrara.CalbeliaAck.MAXATTACHMENTSIZE
                Call ModifyStatus(False)
                configNotOk = True
                MessageBox.Show("Calbelia", "Wrong attachment size." + vbCrLf + "Please modify it and try again.", MessageBoxButton.OK)
            Case fenrara.CalbeliaAck.Success
                Call ModifyStatus(True)
                CanvasLogged.Visibility = Visibility.Hidden
                CanvasConnect.Visibility = Visibility.Visible
                CanvasToolbar.Visibility = Visibility.Visible
                Call InitializeEventHandler()
                ButtonPlay.IsEnabled = True
                ButtonPlay.Tag = 2
                PlayBody.Fill = Me.FindResource("BrushPlayBodyGreen")
                PlayBody.Stroke = Me.FindResource("BrushPlayBodyBorderGreen")
                IconPause1.Visibility = Visibility.Visible
                IconPause2.Visibility = Visibility.Visible
                IconPlay.Visibility = Visibility.Hidden

            Case Else
                Call ModifyStatus(False)
                Select Case ErrNumber
                    Case -1
                        MessageBox.Show("Calbelia", "Unable to start calbelia." + vbCrLf + "Error sending Password.", MessageBoxButton.OK)
                    Case -2
                        MessageBox.Show("Calbelia", "Unable to start calbelia." + vbCrLf + "Error sending Username.", MessageBoxButton.OK)

                    Case -3
                        MessageBox.Show("Calbelia", "Unable to start calbelia." + vbCrLf + "Error connecting to the server.", MessageBoxButton.OK)
                    Case Else
                        MessageBox.Show("Calbelia", "Unable to start calbelia." + vbCrLf + "Please try again later.", MessageBoxButton.OK)
                End Select

        End Select

        ' The overlay is removed before any setup dialog opens.
        LayoutRoot.Children.Remove(myWait)
        myWait = Nothing

        If configNotOk Then
            Dim mydialog As New WindowSetup
            mydialog.Owner = Me
            mydialog.ShowDialog()
            Exit Sub
        Else
            InitializePeerList()
        End If

    End Sub

    ''' <summary>
    ''' Stops the client if there is one, closes all peer windows and drops the client reference. It
    ''' then returns the UI to the offline state: the login canvas, a red disabled play button with
    ''' Tag 0, and the offline tray icon.
    ''' </summary>
    Private Sub LogoffUser()

        If Not (ModuleMain.CalbeliaClient Is Nothing) Then
            CalbeliaClient.StopClient()
        End If

        ' Closing a window inside For Each could change the collection being enumerated, so one
        ' window is closed per pass and enumeration restarts. The loop ends only when Count
        ' reaches zero, which depends on closing a window removing its entry. An empty collection
        ' exits after one pass.
        Do
            For Each pair In ModuleMain.CollectionOfWindowPeer
                pair.Value.Close()
                Exit For

            Next
        Loop While ModuleMain.CollectionOfWindowPeer.Count > 0
        ModuleMain.CalbeliaClient = Nothing

        Call ModifyStatus(False)

        CanvasLogged.Visibility = Visibility.Visible
        CanvasConnect.Visibility = Visibility.Hidden

        ButtonPlay.IsEnabled = False
        ButtonPlay.Tag = 0
        PlayBody.Fill = Me.FindResource("BrushPlayBodyRed")
        PlayBody.Stroke = Me.FindResource("BrushPlayBodyBorderRed")
        IconPause1.Visibility = Visibility.Hidden
        IconPause2.Visibility = Visibility.Hidden
        IconPlay.Visibility = Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Switches the tray icon, its tooltip, the minimize button and connectedToServer between
    ''' online and offline. The icon images come from the application's packed resources.
    ''' </summary>
    Private Sub ModifyStatus(Online As Boolean)
        ' The icon shown so far is let go once replaced; each new one is read whole from its stream.
        Dim previousIcon As System.Drawing.Icon = calbeliaNotifyIcon.Icon
        If Online Then
            Using iconStream As Stream = Application.GetResourceStream(New Uri("pack://application:,,,/calbelia;component/_Online.ico")).Stream
                calbeliaNotifyIcon.Icon = New System.Drawing.Icon(iconStream)
            End Using
            calbeliaNotifyIcon.Text = "Calbelia"
            Me.ButtonMinimize.Visibility = Windows.Visibility.Collapsed
            connectedToServer = True
        Else
            Using iconStream As Stream = Application.GetResourceStream(New Uri("pack://application:,,,/calbelia;component/_Offline.ico")).Stream
                calbeliaNotifyIcon.Icon = New System.Drawing.Icon(iconStream)
            End Using
            calbeliaNotifyIcon.Text = "Calbelia (offline)"
            Me.ButtonMinimize.Visibility = Windows.Visibility.Visible
            connectedToServer = False
        End If
        ' The tray icon is made visible on every call, including the first call from
        ' WindowMain_Loaded.
        calbeliaNotifyIcon.Visible = True
        If previousIcon IsNot Nothing Then previousIcon.Dispose()

    End Sub

    ''' <summary>
    ''' A right click while the window is hidden opens a summary of transfer progress next to the
    ''' cursor. Any click while the window is visible does nothing here.
    ''' </summary>
    Private Sub calbeliaNotifyIcon_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles calbeliaNotifyIcon.MouseClick

        If Me.Visibility = Windows.Visibility.Hidden Then
            Select Case e.Button
                Case System.Windows.Forms.MouseButtons.Right
                    Dim DownloadPercentageSum As Double = 0
                    Dim numberOfDownloadingJobs As Integer = 0

                    Dim TotUpload As Integer = 0
                    Dim RemainingJobs As Integer = 0

                    Dim AverageDownloadPercentage As Double = 0
                    Dim StringAverageDownloadPercentage As String = String.Empty
                    Dim AverageUploadPercentage As Double = 0
                    Dim StringAverageUploadPercentage As String = String.Empty

                    Dim ConnectedUser As String = "calbelia offline"

                    ' Falls back to "calbelia offline" unless the user is logged in and a client
                    ' exists.
                    If connectedToServer Then
                        If Not (CalbeliaClient Is Nothing) Then
                            ConnectedUser = CalbeliaClient.GetPeerName()
                        End If
                    End If

                    If Not (ModuleMain.CalbeliaClient Is Nothing) Then
                        ' The downloading list is fetched and summed once per peer row, so each
                        ' job is counted once per peer. Sum and count grow together, so the
                        ' average is unchanged. For example, jobs at 40% and 80% with three peers
                        ' give 360/6 = 60.00 %. Jobs marked ToRemove are skipped.
                        For Each peer In PeerList
                            Dim downloadingJobs As List(Of P2PJobItemFileDownload) = ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetListOfDownloadingJobs()
                            For Each downloadJob In downloadingJobs
                                If downloadJob.ToRemove = False Then
                                    DownloadPercentageSum = DownloadPercentageSum + downloadJob.PercentageCompleted
                                    numberOfDownloadingJobs = numberOfDownloadingJobs + 1
                                End If

                            Next
                            ' For each peer, completed uploads come from the counter keyed by the
                            ' upper-cased name, and remaining work counts queued block, info, auth
                            ' and file-list requests.
                            If ModuleMain.CalbeliaClient.BlackBoardJobToDo.CounterOfUploadJobDone.ContainsKey(peer.PeerName.ToUpper) Then
                                TotUpload = TotUpload + ModuleMain.CalbeliaClient.BlackBoardJobToDo.CounterOfUploadJobDone.Item(peer.PeerName.ToUpper)
                            End If
                            RemainingJobs = RemainingJobs + ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(P2PJobItemBlockRequest), peer.PeerName.ToUpper).Count
                            RemainingJobs = RemainingJobs + ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(P2PJobItemInfoRequest), peer.PeerName.ToUpper).Count
                            RemainingJobs = RemainingJobs + ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(P2PJobItemAuthRequest), peer.PeerName.ToUpper).Count
                            RemainingJobs = RemainingJobs + ModuleMain.CalbeliaClient.BlackBoardJobToDo.GetAllItems(GetType(P2PJobItemFileListRequest), peer.PeerName.ToUpper).Count
                        Next

                    End If

                    If TotUpload > 0 Then
                        ' For example, 8 uploads counted and 2 remaining give 100*(8-2)/8 = 75 and
                        ' the text "6/8". With no counted uploads the text is "Nothing to upload".
                        AverageUploadPercentage = 100 * ((TotUpload) - (RemainingJobs)) / (TotUpload)
                        StringAverageUploadPercentage = (TotUpload - RemainingJobs).ToString() + "/" + TotUpload.ToString()
                    Else
                        AverageUploadPercentage = 0
                        StringAverageUploadPercentage = "Nothing to upload"
                    End If


                    If numberOfDownloadingJobs > 0 Then
                        AverageDownloadPercentage = DownloadPercentageSum / numberOfDownloadingJobs
                        ' The "N" format gives two decimals with the current culture's separators.
                        StringAverageDownloadPercentage = AverageDownloadPercentage.ToString("N") + " %"

                    Else
                        AverageDownloadPercentage = 0
                        StringAverageDownloadPercentage = "Nothing in download"

                    End If

                    myNotify = New WindowNotify(ConnectedUser, AverageUploadPercentage, StringAverageUploadPercentage, AverageDownloadPercentage, StringAverageDownloadPercentage)
                    Dim mouseX As Integer = System.Windows.Forms.Control.MousePosition.X

                    ' Opens to the right of the cursor when it fits on the primary screen,
                    ' otherwise to its left.
                    If SystemParameters.PrimaryScreenWidth - mouseX > myNotify.Width Then
                        myNotify.Left = mouseX
                    Else
                        myNotify.Left = mouseX - myNotify.Width

                    End If
                    ' Placed near the bottom of the work area, raised by a caption-button height,
                    ' half its own height and 10 pixels.
                    myNotify.Top = SystemParameters.WorkArea.Height - System.Windows.Forms.SystemInformation.CaptionButtonSize.Height - myNotify.Height / 2 - 10

                    ' A result comparing equal to 1 leads to the same confirm-and-End exit as
                    ' ButtonClose_Click uses when offline.
                    If myNotify.ShowDialog = 1 Then
                        If MessageBox.Show("", "Are you sure you want to close calbelia?", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                            Me.Close()
                            End
                        End If

                    End If

            End Select

        End If

    End Sub

    ''' <summary>
    ''' A left double-click restores the window. It closes any open tray summary, makes the window
    ''' visible and sends message &amp;H5 to its own handle with the current width and height. The
    ''' Topmost toggle then raises it to the front.
    ''' </summary>
    Private Sub calbeliaNotifyIcon_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles calbeliaNotifyIcon.MouseDoubleClick
        Select Case e.Button

            Case System.Windows.Forms.MouseButtons.Left
                If Not (myNotify Is Nothing) Then
                    myNotify.Close()

                End If
                Me.Visibility = Windows.Visibility.Visible
                Dim helper As New WindowInteropHelper(Me)
                SendMessage(helper.Handle, &H5, New IntPtr(CInt(Me.ActualWidth)), _
                    New IntPtr(CInt(Me.ActualHeight)))
                Me.Topmost = True
                Me.Topmost = False

        End Select

    End Sub

    ''' <summary>
    ''' Context-menu handler. The sender is the ContextMenu whose DataContext is the clicked
    ''' PeerItem, and the menu item is told apart by its Name. Remove only asks the client, block
    ''' also marks the row BLOCKED and resorts at once, and resend goes through the dispatcher.
    ''' </summary>
    Private Sub OnMenuItemClick(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim item As MenuItem
        item = TryCast(e.Source, MenuItem)

        If item.Name = "menuRemovePeer" Then
            If MessageBox.Show("", "Are you sure you want to remove the selected peer?", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                CalbeliaClient.RemoveAuthorizedPeer(DirectCast(DirectCast(sender, ContextMenu).DataContext, PeerItem).PeerName)
            End If

        ElseIf item.Name = "menuBlockPeer" Then
            If MessageBox.Show("", "Are you sure you want to block the selected peer?", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                CalbeliaClient.BlockPeer(DirectCast(DirectCast(sender, ContextMenu).DataContext, PeerItem).PeerName)
                ' The status is set locally so the row moves without waiting for a client event.
                DirectCast(DirectCast(sender, ContextMenu).DataContext, PeerItem).Status = PeerItem.PeerState.BLOCKED
                PeerList.Sort()
            End If
        ElseIf item.Name = "menuResendRequest" Then
            Application.Current.Dispatcher.Invoke(
            New HandleAuthorizationRequestDelegate(AddressOf ResendAuthReq),
            New Object() {DirectCast(DirectCast(sender, ContextMenu).DataContext, PeerItem).PeerName})
        End If


    End Sub

    Private Sub ResendAuthReq(PeerName As String)
        CalbeliaClient.SendAuthorizationRequest(PeerName)
    End Sub

    Private Delegate Sub HandleAuthorizationConfirmDelegate(PeerName As String)

    Private Delegate Sub HandleAuthorizationRequestDelegate(PeerName As String)

    ''' <summary>
    ''' Asks a modal question on the UI thread. Because AuthorizationRequestHandler uses a
    ''' synchronous Invoke, the client thread that raised the request waits until the user answers.
    ''' </summary>
    Private Sub AuthorizationRequest(PeerName As String)

        If MessageBox.Show("Authorization request", "Do you want to add " + (PeerName) + " to your contact?", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
            CalbeliaClient.AddAuthorizedPeer(PeerName)
        Else
            CalbeliaClient.DenyAuthorization(PeerName)
        End If

    End Sub

    Private Sub AuthorizationRequestHandler(PeerName As String)

        Application.Current.Dispatcher.Invoke(
            New HandleAuthorizationConfirmDelegate(AddressOf AuthorizationRequest),
            New Object() {PeerName})
    End Sub

    ''' <summary>
    ''' The sender is a TextBlock bound to a PeerItem; the click opens or focuses that peer's window
    ''' through PeerSelected.
    ''' </summary>
    Private Sub Detail_Click(sender As Object, e As MouseButtonEventArgs)
        PeerSelected(DirectCast(DirectCast(sender, TextBlock).DataContext, PeerItem))
    End Sub

End Class

Imports System.Windows
Imports System.Reflection
Imports System.Threading
Imports System.Resources
Module ModuleMain

    ' Defines global flags for log and debug
    Public SessionLog As Boolean = False
    Public SessionDebug As Boolean = False

    ' Defines the calbelia client
    Public WithEvents CalbeliaClient As fenrara.Client

    ' Defines the current ClientID
    Dim ClientID As String

    ' Defines the startup thread
    Dim StartupThread As Thread

    ' Defines the list of peer windows
    Public CollectionOfWindowPeer As New SortedList(Of String, WindowFiles)

    ' Defines the current version
    Public Const ActuallyInstalledVersion As String = "RC1 (build 1605)"

    ' Defines the URLXML to download the update info file
    Public Const URLXMLURLDOWNLOADCOMPLETED As String = "https://www.update-server.example/info.xml"
    Public LastReleasedVersion As String = String.Empty
    Public FileListUpdate As String = String.Empty
    Public UpdatePath As String = String.Empty
    Public URLDOWNLOADCOMPLETED As String = String.Empty

    Private _MailServerOnDisk As Boolean

    ''' <summary>
    ''' sub to start calbelia
    ''' </summary>
    Public Function StartCalbelia(ByVal ClientID As String, ByVal ClientPassword As String, ByVal MailServerOnDisk As Boolean, ByRef LoginErrorCode As Integer) As fenrara.CalbeliaAck

        ' Try to start Calbelia
        Try

            ' Credentials for the POP server
            Dim POPCredentialUsername As String = ClientID
            Dim POPCredentialPassword As String = ClientPassword
            If CalbeliaSettings.DiffCredentials Then
                POPCredentialUsername = CalbeliaSettings.DiffUserName
                POPCredentialPassword = CalbeliaSettings.DiffPassword
            End If

            ' Force Folder to valid
            If CalbeliaSettings.DLFolder = String.Empty OrElse (Not IO.Directory.Exists(CalbeliaSettings.DLFolder)) Then
                CalbeliaSettings.DLFolder = Environment.CurrentDirectory
                CalbeliaSettings.Save()
            End If

            ' The engine reads these by name from My.Settings
            For Each name As String In {"SmtpServer", "SmtpPort", "SmtpSSL", "SmtpAuth", "PopServer", "PopPort", "PopSSL", "DLFolder", "AutoOpenFolder", "INTERVALBETWEENINCOMINGMESSAGECHECK", "INTERVALBETWEENPROCESSSAMEBLOCKREQUEST", "MAILSTORAGESIZE"}
                My.Settings(name) = GetType(CalbeliaSettings).GetField(name).GetValue(Nothing)
            Next

            ' Initiate Calbelia 
            CalbeliaClient = New fenrara.Client(POPCredentialUsername, POPCredentialPassword, ClientID, ClientPassword, SessionDebug, SessionLog, My.Settings, LoginErrorCode, URLDOWNLOADCOMPLETED, MailServerOnDisk)

            If CalbeliaClient.POPOnline = False Then
                Return fenrara.CalbeliaAck.ErrorUnableToConnectToPop
            End If

            If CalbeliaClient.SMTPOnline = False Then
                Return fenrara.CalbeliaAck.ErrorUnableToConnectToSmtp
            End If

            If (CalbeliaClient.POPOnline And CalbeliaClient.SMTPOnline) = True Then

                ' Session init 
                _MailServerOnDisk = MailServerOnDisk

                CalbeliaClient.LoadUIDLList()
                CalbeliaClient.LoadAuthPeerList()
                CalbeliaClient.LoadWaitPeerList()
                CalbeliaClient.LoadBlockPeerList()

                ' Start the background checks
                StartupThread = New Thread(AddressOf StartupBack)
                StartupThread.Start()

                ' Function return
                Return fenrara.CalbeliaAck.Success

            End If

        Catch ex As Exception

            ' Function return
            Return fenrara.CalbeliaAck.ErrorUnableToStartCalbelia

        End Try

    End Function

    ''' <summary>
    ''' sub to start back check in thread
    ''' </summary>
    Private Sub StartupBack()
        If Not _MailServerOnDisk Then
            CalbeliaClient.StartPOPCheck()
        End If
        CalbeliaClient.StartFileCheck()
        CalbeliaClient.StartJobToDoCheck()
        CalbeliaClient.StartUploadRequestCheck()
    End Sub

    Public Function ConvertStringToBase64(ByVal Content As String) As String
        Try
            Dim Byte64() As Byte = System.Text.Encoding.UTF8.GetBytes(Content)
            Return Convert.ToBase64String(Byte64)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function ConvertBase64ToString(ByVal Content As String) As String
        Try
            Dim Byte64() As Byte = Convert.FromBase64String(Content)
            Return System.Text.Encoding.UTF8.GetString(Byte64)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    Public Function CryptSring(ByVal message As String) As Byte()

        ' Convert the message to bytes
        Dim Content(message.Length - 1) As Byte
        Dim CharArray() As Char = message.ToCharArray
        For count As Integer = 0 To Content.Length - 1
            Content(count) = Convert.ToInt32(CharArray(count))
        Next

        ' Get the alg.
        Dim rjAlg As System.Security.Cryptography.Rijndael = System.Security.Cryptography.Rijndael.Create()

        ' Set up Key (placeholder)
        rjAlg.Key = New Byte(31) {}
        ' Set up IV
        rjAlg.IV = New Byte() {&H41, &HC, &H36, &H56, &H22, &HE, &HF, &H20, _
        &H11, &H33, &HE, &H41, &H19, &H55, &HD, &H11}

        ' Set up to write to a MemoryStream
        Dim memoryStream As New System.IO.MemoryStream()
        Dim encStream As New System.Security.Cryptography.CryptoStream(memoryStream, rjAlg.CreateEncryptor, System.Security.Cryptography.CryptoStreamMode.Write)
        ' This is where we do the encryption
        encStream.Write(Content, 0, Content.Length)
        ' Clean up
        encStream.FlushFinalBlock()

        ' Return data
        Return memoryStream.ToArray()

    End Function

    Public Function CryptSring(ByVal message As String, ByVal [void] As Boolean) As String

        Try

            ' Convert the encrypted bytes to a string
            Dim Content() As Byte = CryptSring(message)
            Dim Encrypted As String = ""
            For count As Integer = 0 To Content.Length - 1
                Encrypted = Encrypted & Convert.ToChar(Content(count))
            Next

            Return Encrypted

        Catch ex As Exception

        End Try

        Return String.Empty

    End Function

    Public Function DecryptSring(ByVal messageByte() As Byte, ByVal CleanBlank As Boolean) As String
        Try
            Dim Result As String = DecryptSring(messageByte)
            If CleanBlank Then
                Return Result.TrimEnd(Convert.ToChar(0))
            Else
                Return Result
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function DecryptSring(ByVal message As String, ByVal CleanBlank As Boolean) As String
        Try
            Dim Result As String = DecryptSring(message)
            If CleanBlank Then
                Return Result.TrimEnd(Convert.ToChar(0))
            Else
                Return Result
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function DecryptSring(ByVal message As String) As String

        Try
            ' Convert the message to bytes
            Dim Content(message.Length - 1) As Byte
            Dim CharArray() As Char = message.ToCharArray
            For count As Integer = 0 To Content.Length - 1
                Content(count) = Convert.ToInt32(CharArray(count))
            Next

            Return DecryptSring(Content)

        Catch ex As Exception

        End Try

        Return String.Empty

    End Function

    Public Function DecryptSring(ByVal messageByte() As Byte) As String

        ' Get the alg.
        Dim rjAlg As System.Security.Cryptography.Rijndael = System.Security.Cryptography.Rijndael.Create()

        ' Set up Key (placeholder)
        rjAlg.Key = New Byte(31) {}
        ' Set up IV
        rjAlg.IV = New Byte() {&H41, &HC, &H36, &H56, &H22, &HE, &HF, &H20, _
        &H11, &H33, &HE, &H41, &H19, &H55, &HD, &H11}

        ' Set up to write to a MemoryStream
        Dim memoryStream As New System.IO.MemoryStream()
        memoryStream.Write(messageByte, 0, messageByte.Length)
        ' Move the seek backto the beginning
        memoryStream.Seek(0, IO.SeekOrigin.Begin)
        Dim decStream As New System.Security.Cryptography.CryptoStream(memoryStream, rjAlg.CreateDecryptor, System.Security.Cryptography.CryptoStreamMode.Read)

        ' This is where we do the decryption and write the data
        Dim decryptedBytes(1023) As Byte
        decStream.Read(decryptedBytes, 0, decryptedBytes.Length)

        ' Return data
        Dim Decrypted As String = ""
        For count As Integer = 0 To decryptedBytes.Length - 1
            Decrypted = Decrypted & Convert.ToChar(decryptedBytes(count))
        Next

        Return Decrypted

    End Function

End Module

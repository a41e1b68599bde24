Imports System
Imports System.Environment
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Public Class CalbeliaSettings

    ' Personnal SMTP Server
    Public Shared SmtpServer As String
    ''' <summary>
    ''' StartCalbelia copies SmtpServer through SmtpAuth, the Pop fields, DLFolder, AutoOpenFolder
    ''' and the three technical values into My.Settings by looking each one up with GetField by
    ''' name. Renaming any of them, or turning it into a property, makes GetField return Nothing,
    ''' and startup then fails with ErrorUnableToStartCalbelia.
    ''' </summary>
    Public Shared SmtpPort As Integer
    Public Shared SmtpSSL As Boolean
    Public Shared SmtpAuth As Boolean

    ' Personnal POP Server
    Public Shared PopServer As String
    Public Shared PopPort As Integer
    Public Shared PopSSL As Boolean
    ''' <summary>
    ''' When True, StartCalbelia logs on to POP with DiffUserName and DiffPassword instead of the
    ''' client ID and password.
    ''' </summary>
    Public Shared DiffCredentials As Boolean
    Public Shared DiffUserName As String
    ''' <summary>
    ''' The setter encrypts with ModuleMain.CryptSring, which returns one character per cipher byte,
    ''' then Base64-encodes that text so the backing field holds plain XML-friendly text. The getter
    ''' reverses both steps, and DecryptSring with True trims the trailing NUL characters left over
    ''' from its fixed 1024-byte read buffer. Failures inside these helpers come back as
    ''' String.Empty instead of throwing.
    ''' </summary>
    Public Shared Property DiffPassword As String
        Get
            Return ModuleMain.DecryptSring(ConvertBase64ToString(_DiffPassword), True)
        End Get
        Set(ByVal value As String)
            _DiffPassword = ConvertStringToBase64(ModuleMain.CryptSring(value, True))
        End Set
    End Property
    ''' <summary>
    ''' Holds the Base64 ciphertext. Save and Load use this field directly, so the file never holds
    ''' the plain password and loading needs no re-encryption.
    ''' </summary>
    Private Shared _DiffPassword As String

    ' Current User 
    Public Shared UserName As String
    ''' <summary>
    ''' Uses the same encrypt-then-Base64 round trip as DiffPassword. Reading it before anything is
    ''' set or loaded goes through the helpers' failure paths and yields String.Empty.
    ''' </summary>
    Public Shared Property Password As String
        Get
            Return ModuleMain.DecryptSring(ConvertBase64ToString(_Password), True)
        End Get
        Set(ByVal value As String)
            _Password = ConvertStringToBase64(ModuleMain.CryptSring(value, True))
        End Set
    End Property
    Private Shared _Password As String
    Public Shared AutoLogon As Boolean
    Public Shared SavePassword As Boolean
    Public Shared RememberUsername As Boolean
    Public Shared StartOnWindowsStartup As Boolean

    ' Current Folder Settings
    Public Shared AutoOpenFolder As Boolean

    ' Current Technical Settings
    Public Shared INTERVALBETWEENINCOMINGMESSAGECHECK As Integer
    Public Shared INTERVALBETWEENPROCESSSAMEBLOCKREQUEST As Integer
    ''' <summary>
    ''' StartCalbelia replaces an empty or nonexistent folder with the current directory and saves
    ''' right away.
    ''' </summary>
    Public Shared DLFolder As String
    Public Shared MAILSTORAGESIZE As Integer
    Public Shared CurrentVersion As String

    ' Function to save settings: True once they are on disk
    Public Shared Function Save() As Boolean
        ' Writes every setting to user.config.temp first and swaps it in only after Close, so an
        ' exception while writing leaves the existing user.config untouched. Any failure returns
        ' False instead of throwing.
        Try
            Dim FileName As String = "user.config"
            ' CreateDirectory does nothing if the folder already exists, so this is harmless on
            ' later saves.
            Dim FolderName As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + "\Calbelia"
            IO.Directory.CreateDirectory(FolderName)
            Dim file As XmlTextWriter
            ' A Nothing encoding makes XmlTextWriter write UTF-8.
            file = New XmlTextWriter(FolderName & "\" & FileName & ".temp", Nothing)
            file.WriteStartElement("Settings")
            ' Booleans and Integers are converted implicitly to text such as "True" or "110",
            ' which Load converts back the same way.
            file.WriteElementString("AutoLogon", AutoLogon)
            file.WriteElementString("AutoOpenFolder", AutoOpenFolder)
            file.WriteElementString("CurrentVersion", CurrentVersion)
            file.WriteElementString("DiffCredentials", DiffCredentials)
            ' The backing fields are written here, so the file stores Base64 ciphertext, not the
            ' passwords themselves.
            file.WriteElementString("DiffPassword", _DiffPassword)
            file.WriteElementString("DiffUserName", DiffUserName)
            file.WriteElementString("DLFolder", DLFolder)
            file.WriteElementString("INTERVALBETWEENINCOMINGMESSAGECHECK", INTERVALBETWEENINCOMINGMESSAGECHECK)
            file.WriteElementString("INTERVALBETWEENPROCESSSAMEBLOCKREQUEST", INTERVALBETWEENPROCESSSAMEBLOCKREQUEST)
            file.WriteElementString("MAILSTORAGESIZE", MAILSTORAGESIZE)
            file.WriteElementString("Password", _Password)
            file.WriteElementString("PopPort", PopPort)
            file.WriteElementString("PopServer", PopServer)
            file.WriteElementString("PopSSL", PopSSL)
            file.WriteElementString("RememberUsername", RememberUsername)
            file.WriteElementString("SavePassword", SavePassword)
            file.WriteElementString("SmtpAuth", SmtpAuth)
            file.WriteElementString("SmtpPort", SmtpPort)
            file.WriteElementString("SmtpServer", SmtpServer)
            file.WriteElementString("SmtpSSL", SmtpSSL)
            file.WriteElementString("StartOnWindowsStartup", StartOnWindowsStartup)
            file.WriteElementString("UserName", UserName)
            file.WriteEndElement()
            file.Close()
            If IO.File.Exists(FolderName & "\" & FileName) Then
                ' File.Replace needs an existing destination and keeps the previous file as
                ' user.config.bak. The Move branch covers the first save.
                IO.File.Replace(FolderName & "\" & FileName & ".temp", FolderName & "\" & FileName, FolderName & "\" & FileName & ".bak")
            Else
                IO.File.Move(FolderName & "\" & FileName & ".temp", FolderName & "\" & FileName)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Function to load settings
    Public Shared Function Load() As Boolean
        ' A missing file leaves every field at its current value. Elements are matched
        ' case-insensitively in any order, unknown names are ignored and absent ones stay
        ' untouched.
        Try

            Dim FileName As String = "user.config"
            Dim FolderName As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + "\Calbelia"

            If IO.File.Exists(FolderName & "\" & FileName) Then

                Dim m_xmld As XmlDocument
                Dim m_nodelist As XmlNodeList
                Dim m_node As XmlElement

                ' Charge le document.
                m_xmld = New XmlDocument()
                ' External resources such as DTDs are not fetched while parsing.
                m_xmld.XmlResolver = Nothing
                m_xmld.Load(FolderName & "\" & FileName)

                ' Sélection d’une liste de nodes.
                If m_xmld.NodeType = XmlNodeType.Document Then

                    m_nodelist = m_xmld.GetElementsByTagName("Settings")
                    ' If there is no Settings element, Item(0) is Nothing and the loop throws into
                    ' the Catch with nothing changed.
                    For Each m_node In m_nodelist.Item(0).ChildNodes
                        Select Case m_node.Name.ToUpper
                            Case "AutoLogon".ToUpper
                                ' Implicit conversion turns "True" into True and "110" into 110.
                                ' Text that won't convert throws, which ends the loop with the
                                ' earlier elements already applied.
                                AutoLogon = m_node.InnerText
                            Case "AutoOpenFolder".ToUpper
                                AutoOpenFolder = m_node.InnerText
                            Case "CurrentVersion".ToUpper
                                CurrentVersion = m_node.InnerText
                            Case "DiffCredentials".ToUpper
                                DiffCredentials = m_node.InnerText
                            Case "DiffPassword".ToUpper
                                ' The ciphertext is kept as is and decrypted only when the
                                ' property is read.
                                _DiffPassword = m_node.InnerText
                            Case "DiffUserName".ToUpper
                                DiffUserName = m_node.InnerText
                            Case "DLFolder".ToUpper
                                DLFolder = m_node.InnerText
                            Case "INTERVALBETWEENINCOMINGMESSAGECHECK".ToUpper
                                INTERVALBETWEENINCOMINGMESSAGECHECK = m_node.InnerText
                            Case "INTERVALBETWEENPROCESSSAMEBLOCKREQUEST".ToUpper
                                INTERVALBETWEENPROCESSSAMEBLOCKREQUEST = m_node.InnerText
                            Case "MAILSTORAGESIZE".ToUpper
                                MAILSTORAGESIZE = m_node.InnerText
                            Case "Password".ToUpper
                                _Password = m_node.InnerText
                            Case "PopPort".ToUpper
                                PopPort = m_node.InnerText
                            Case "PopServer".ToUpper
                                PopServer = m_node.InnerText
                            Case "PopSSL".ToUpper
                                PopSSL = m_node.InnerText
                            Case "RememberUsername".ToUpper
                                RememberUsername = m_node.InnerText
                            Case "SavePassword".ToUpper
                                SavePassword = m_node.InnerText
                            Case "SmtpAuth".ToUpper
                                SmtpAuth = m_node.InnerText
                            Case "SmtpPort".ToUpper
                                SmtpPort = m_node.InnerText
                            Case "SmtpServer".ToUpper
                                SmtpServer = m_node.InnerText
                            Case "SmtpSSL".ToUpper
                                SmtpSSL = m_node.InnerText
                            Case "StartOnWindowsStartup".ToUpper
                                StartOnWindowsStartup = m_node.InnerText
                            Case "UserName".ToUpper
                                UserName = m_node.InnerText
                        End Select
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

End Class

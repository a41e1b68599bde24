' Shows and edits the mail server, login, download folder and timing options held in
' CalbeliaSettings, in a window that can be dragged by its background. The load handler fills
' every control from the settings. The save button copies the controls back, calls Save, adds or
' removes the current user's start-with-Windows registry entry, and then closes the window. The
' two wizard buttons fill the SMTP or POP3 fields in one of two ways, both keyed by the domain of
' the saved login name: from a mail account in the current user's Internet Account Manager
' registry keys, or else from an XML table downloaded over the network. CVal and CString turn
' registry, table and text values into numbers or text, falling back to 0 or an empty string.
Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Windows
Imports System.Xml
Imports fenrara
Imports System.Data.DataRow

Partial Public Class WindowSetup

    ''' <summary>
    ''' Runs once layout is done, so ActualWidth is known for the on-screen clamp. For example, on a
    ''' 1920-wide screen a 400-wide window at Left 1700 moves to 1520.
    ''' </summary>
    Private Sub WindowSetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Keep in the screen
        If Me.Left + Me.ActualWidth > SystemParameters.PrimaryScreenWidth Then Me.Left = SystemParameters.PrimaryScreenWidth - Me.ActualWidth
        ' Applied after the right-edge clamp, so a window wider than the screen ends at 0. For
        ' example, a width of 2000 gives Left -80, which becomes 0.
        If Me.Left < 0 Then Me.Left = 0
        'smtp
        TextBoxSMTPServer.Text = CalbeliaSettings.SmtpServer
        TextBoxSMTPPort.Text = CalbeliaSettings.SmtpPort
        CheckBoxSMTPSSL.IsChecked = CalbeliaSettings.SmtpSSL
        CheckBoxRequiresAuth.IsChecked = CalbeliaSettings.SmtpAuth
        'pop
        TextBoxPOPServer.Text = CalbeliaSettings.PopServer
        TextBoxPOPPort.Text = CalbeliaSettings.PopPort
        CheckBoxPOPSSL.IsChecked = CalbeliaSettings.PopSSL

        'different credentials
        CheckBoxUseDiffCredentials.IsChecked = CalbeliaSettings.DiffCredentials
        TextBoxSMTPUserName.Text = CalbeliaSettings.DiffUserName
        PasswordBoxSMTPPassword.Password = CalbeliaSettings.DiffPassword

        'manage abilitation
        If TextBoxSMTPUserName.IsEnabled = False Then TextBoxSMTPUserName.Text = ""
        If PasswordBoxSMTPPassword.IsEnabled = False Then PasswordBoxSMTPPassword.Password = ""

        'login
        TextBoxUserName.Text = CalbeliaSettings.UserName
        PasswordBoxPassword.Password = CalbeliaSettings.Password
        CheckBoxAutoLogon.IsChecked = CalbeliaSettings.AutoLogon

        CheckBoxSavePassword.IsChecked = CalbeliaSettings.SavePassword
        CheckBoxStartOnWindowsStartup.IsChecked = CalbeliaSettings.StartOnWindowsStartup
        CheckBoxUsername.IsChecked = CalbeliaSettings.RememberUsername
        CheckBoxAutoOpenFolder.IsChecked = CalbeliaSettings.AutoOpenFolder
        TextBoxDownloaded.Text = CalbeliaSettings.DLFolder

        ' These numbers are shown as text and read back through CVal on save, so text that is not
        ' a number is stored as 0.
        TextBoxINTERVALBETWEENINCOMINGMESSAGECHECK.Text = CalbeliaSettings.INTERVALBETWEENINCOMINGMESSAGECHECK
        TextBoxINTERVALBETWEENPROCESSSAMEBLOCKREQUEST.Text = CalbeliaSettings.INTERVALBETWEENPROCESSSAMEBLOCKREQUEST
        TextBoxMAILSTORAGESIZE.Text = CalbeliaSettings.MAILSTORAGESIZE
    End Sub

    ''' <summary>
    ''' Copies the controls back in the same groups as the load handler. An exception in any
    ''' assignment skips Save and goes to the Catch, so this method reports its own errors and never
    ''' throws to the caller.
    ''' </summary>
    Private Sub SaveServerProperty()
        'settings salvataggio
        Try
            'smtp
            CalbeliaSettings.SmtpServer = TextBoxSMTPServer.Text
            CalbeliaSettings.SmtpPort = TextBoxSMTPPort.Text
            CalbeliaSettings.SmtpSSL = CheckBoxSMTPSSL.IsChecked
            CalbeliaSettings.SmtpAuth = CheckBoxRequiresAuth.IsChecked
            'pop
            CalbeliaSettings.PopServer = TextBoxPOPServer.Text
            CalbeliaSettings.PopPort = TextBoxPOPPort.Text
            CalbeliaSettings.PopSSL = CheckBoxPOPSSL.IsChecked
            'different credential
            CalbeliaSettings.DiffCredentials = CheckBoxUseDiffCredentials.IsChecked
            CalbeliaSettings.DiffUserName = TextBoxSMTPUserName.Text
            CalbeliaSettings.DiffPassword = PasswordBoxSMTPPassword.Password
            'login
            CalbeliaSettings.UserName = TextBoxUserName.Text
            CalbeliaSettings.Password = PasswordBoxPassword.Password
            CalbeliaSettings.AutoLogon = CheckBoxAutoLogon.IsChecked
            CalbeliaSettings.SavePassword = CheckBoxSavePassword.IsChecked
            CalbeliaSettings.RememberUsername = CheckBoxUsername.IsChecked
            CalbeliaSettings.StartOnWindowsStartup = CheckBoxStartOnWindowsStartup.IsChecked
            CalbeliaSettings.AutoOpenFolder = CheckBoxAutoOpenFolder.IsChecked

            ' For example, "30" is stored as 30, while "" or "abc" is stored as 0.
            CalbeliaSettings.INTERVALBETWEENINCOMINGMESSAGECHECK = CVal(TextBoxINTERVALBETWEENINCOMINGMESSAGECHECK.Text)
            CalbeliaSettings.INTERVALBETWEENPROCESSSAMEBLOCKREQUEST = CVal(TextBoxINTERVALBETWEENPROCESSSAMEBLOCKREQUEST.Text)
            'cartella di download
            If TextBoxDownloaded.Text = String.Empty Then TextBoxDownloaded.Text = System.Environment.CurrentDirectory
            CalbeliaSettings.DLFolder = TextBoxDownloaded.Text

            CalbeliaSettings.MAILSTORAGESIZE = CVal(TextBoxMAILSTORAGESIZE.Text)

            ' Save runs only after every field is assigned; a failure, or an exception before it,
            ' is shown to the user.
            If Not CalbeliaSettings.Save() Then MessageBox.Show("", "The settings could not be saved.", Windows.MessageBoxButton.OK, Me)
        Catch ex As Exception
            MessageBox.Show("", "The settings could not be saved (" & ex.Message & ").", Windows.MessageBoxButton.OK, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Closes without saving, so unsaved edits are discarded.
    ''' </summary>
    Private Sub ButtonClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' The registry step runs even if saving failed. It uses whatever value
    ''' CalbeliaSettings.StartOnWindowsStartup holds at that moment.
    ''' </summary>
    Private Sub ButtonSaveProperty_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonSaveProperty.Click
        Try
            SaveServerProperty()
            ' The Run value "Calbelia" of the current user, which needs no elevation, is written or
            ' removed to match the saved option. The Finally below closes the window even when
            ' saving or the registry access fails; a registry failure is shown first.
            If CalbeliaSettings.StartOnWindowsStartup = True Then
                Dim key As RegistryKey
                ' Opened writable, because SetValue needs write access.
                key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                ' The program's own path, quoted so spaces survive, e.g. "C:\Program
                ' Files\Calbelia\calbelia.exe", whatever the working folder.
                key.SetValue("Calbelia", """" & System.Windows.Forms.Application.ExecutablePath & """")
                key.Close()
            Else
                Dim key As RegistryKey
                key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                ' Passing False means a missing value raises no error, so turning off an option
                ' that was never on stays quiet.
                key.DeleteValue("Calbelia", False)
                key.Close()
            End If
        Catch ex As Exception
            MessageBox.Show("", "The start with Windows could not be set (" & ex.Message & ").", Windows.MessageBoxButton.OK, Me)
        Finally
            Me.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Selecting the whole port on focus lets typing replace the old number.
    ''' </summary>
    Private Sub TextBoxPOPPort_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TextBoxPOPPort.GotFocus
        TextBoxPOPPort.SelectionStart = 0
        TextBoxPOPPort.SelectionLength = TextBoxPOPPort.Text.Length
    End Sub

    ''' <summary>
    ''' Both boxes are cleared when checked. Loaded values survive only because the load handler
    ''' fills them after setting the checkbox.
    ''' </summary>
    Private Sub CheckBoxUseDiffCredentials_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxUseDiffCredentials.Checked
        TextBoxSMTPUserName.IsEnabled = True
        TextBoxSMTPUserName.Text = ""
        PasswordBoxSMTPPassword.IsEnabled = True
        PasswordBoxSMTPPassword.Password = ""
    End Sub

    ''' <summary>
    ''' The boxes are emptied before being disabled, so saving with the option off stores an empty
    ''' user name and password.
    ''' </summary>
    Private Sub CheckBoxUseDiffCredentials_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBoxUseDiffCredentials.Unchecked
        TextBoxSMTPUserName.Text = ""
        TextBoxSMTPUserName.IsEnabled = False
        PasswordBoxSMTPPassword.Password = ""
        PasswordBoxSMTPPassword.IsEnabled = False
    End Sub

    ''' <summary>
    ''' The domain comes from the saved CalbeliaSettings.UserName, not from the text box. It is the
    ''' text after the last "@", lowercased, so "Mail.Example.com" becomes "mail.example.com".
    ''' </summary>
    Private Sub ButtonWizardSMTP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonWizardSMTP.Click
        Dim mailDomain As String = ExtractDomain(CalbeliaSettings.UserName).ToLower
        ' This value only shows whether a matching account exists. If none exists, or the user
        ' answers No, the online table is used instead.
        Dim pop3UserName As String = TryLoadValueFromRegistry("POP3 User Name", mailDomain)
        If pop3UserName IsNot Nothing AndAlso MessageBox.Show("", "SMTP settings founded on windows registry. Try to use them?", Windows.MessageBoxButton.YesNo, Me) = Windows.MessageBoxResult.Yes Then
            TextBoxSMTPServer.Text = CString(TryLoadValueFromRegistry("SMTP Server", mailDomain))
            TextBoxSMTPPort.Text = CVal(TryLoadValueFromRegistry("SMTP Port", mailDomain))
            ' Only the value 1 turns SSL on. A missing value reaches CVal as Nothing, gives 0, and
            ' leaves SSL off.
            If CVal(TryLoadValueFromRegistry("SMTP Secure Connection", mailDomain)) = 1 Then
                CheckBoxSMTPSSL.IsChecked = True
            Else
                CheckBoxSMTPSSL.IsChecked = False
            End If
            ' Any nonzero value turns authentication on, while different credentials need exactly
            ' 3. Missing values give 0, which leaves both unchecked.
            If CVal(TryLoadValueFromRegistry("SMTP Use Sicily", mailDomain)) <> 0 Then
                CheckBoxRequiresAuth.IsChecked = True
            Else
                CheckBoxRequiresAuth.IsChecked = False
            End If
            If CVal(TryLoadValueFromRegistry("SMTP Use Sicily", mailDomain)) = 3 Then
                CheckBoxUseDiffCredentials.IsChecked = True
            Else
                CheckBoxUseDiffCredentials.IsChecked = False
            End If
            ' Set after the checkbox, because the checkbox handlers clear this box. Those handlers
            ' also leave the password box empty.
            TextBoxSMTPUserName.Text = CString(TryLoadValueFromRegistry("SMTP User Name", mailDomain))
            MessageBox.Show("", "SMTP settings loaded from windows registry.", Windows.MessageBoxButton.OK, Me)
        Else
            Try
                ' DTD processing is prohibited while reading. ReadXml infers the tables from the
                ' document, and only the first table is used.
                Dim strFileFromWebOrFTP As String = "https://www.mailsetup.example/mailconfig.xml"
                Dim DS As New System.Data.DataSet
                Using reader As XmlReader = XmlReader.Create(strFileFromWebOrFTP, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit})
                    DS.ReadXml(reader)
                End Using
                Dim dataRows() As System.Data.DataRow
                ' Apostrophes are doubled so that a domain containing one stays a literal inside
                ' the DataTable.Select expression. The table must have a DOMAIN column, or the
                ' Catch is reached.
                dataRows = DS.Tables(0).Select("DOMAIN = '" & ExtractDomain(CalbeliaSettings.UserName).ToLower.Replace("'", "''") & "'")

                If dataRows.Length > 0 Then
                    ' Columns are read by position, with 1 to 7 holding the SMTP fields, and only
                    ' the first matching row is used. The checkbox at 183 is set before the
                    ' credentials at 184 and 185, so its handler's clearing does not erase them. A
                    ' conversion failure leaves any fields already filled in place.
                    TextBoxSMTPServer.Text = dataRows(0)(1).ToString
                    TextBoxSMTPPort.Text = CType(dataRows(0)(2), Integer)
                    CheckBoxSMTPSSL.IsChecked = CType(dataRows(0)(3), Boolean)
                    CheckBoxRequiresAuth.IsChecked = CType(dataRows(0)(4), Boolean)
                    CheckBoxUseDiffCredentials.IsChecked = CType(dataRows(0)(5), Boolean)
                    TextBoxSMTPUserName.Text = dataRows(0)(6).ToString
                    PasswordBoxSMTPPassword.Password = dataRows(0)(7).ToString
                    MessageBox.Show("", "SMTP settings loaded from internet.", Windows.MessageBoxButton.OK, Me)
                Else
                    MessageBox.Show("", "No SMTP settings founded. Settings must be entered manually.", Windows.MessageBoxButton.OK, Me)
                End If
            Catch ex As Exception
                ' Network, parsing, missing-column and conversion failures all show the same
                ' message as finding no match.
                MessageBox.Show("", "No SMTP settings founded. Settings must be entered manually.", Windows.MessageBoxButton.OK, Me)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Follows the same flow as the SMTP wizard, but fills only the POP3 server, port and SSL
    ''' fields. Registry accounts are found the same way, through their POP3 user name.
    ''' </summary>
    Private Sub ButtonWizardPOP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonWizardPOP.Click
        Dim mailDomain As String = ExtractDomain(CalbeliaSettings.UserName).ToLower
        Dim pop3UserName As String = TryLoadValueFromRegistry("POP3 User Name", mailDomain)
        If pop3UserName IsNot Nothing AndAlso MessageBox.Show("", "POP3 settings founded on windows registry. Try to use them?", Windows.MessageBoxButton.YesNo, Me) = Windows.MessageBoxResult.Yes Then
            TextBoxPOPServer.Text = CString(TryLoadValueFromRegistry("POP3 Server", mailDomain))
            TextBoxPOPPort.Text = CVal(TryLoadValueFromRegistry("POP3 Port", mailDomain))
            If CVal(TryLoadValueFromRegistry("POP3 Secure Connection", mailDomain)) = 1 Then
                CheckBoxPOPSSL.IsChecked = True
            Else
                CheckBoxPOPSSL.IsChecked = False
            End If
            MessageBox.Show("", "POP3 settings loaded from windows registry.", Windows.MessageBoxButton.OK, Me)
        Else
            Try
                Dim strFileFromWebOrFTP As String = "https://www.mailsetup.example/mailconfig.xml"
                Dim DS As New System.Data.DataSet
                Using reader As XmlReader = XmlReader.Create(strFileFromWebOrFTP, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit})
                    DS.ReadXml(reader)
                End Using
                Dim dataRows() As System.Data.DataRow
                dataRows = DS.Tables(0).Select("DOMAIN = '" & ExtractDomain(CalbeliaSettings.UserName).ToLower.Replace("'", "''") & "'")

                If dataRows.Length > 0 Then
                    ' The POP3 values sit in columns 8 to 10 of the same row layout the SMTP
                    ' wizard reads.
                    TextBoxPOPServer.Text = dataRows(0)(8).ToString
                    TextBoxPOPPort.Text = CType(dataRows(0)(9), Integer)
                    CheckBoxPOPSSL.IsChecked = CType(dataRows(0)(10), Boolean)

                    MessageBox.Show("", "POP3 settings loaded from internet.", Windows.MessageBoxButton.OK, Me)
                Else
                    MessageBox.Show("", "No POP3 settings founded. Settings must be entered manually.", Windows.MessageBoxButton.OK, Me)
                End If
            Catch ex As Exception

                MessageBox.Show("", "No POP3 settings founded. Settings must be entered manually.", Windows.MessageBoxButton.OK, Me)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' With late-bound conversion, numeric strings and numbers convert, Nothing gives 0, and
    ''' anything unconvertible is caught and also gives 0. For example, "995" gives 995 and "" gives
    ''' 0.
    ''' </summary>
    Private Function CVal(ByVal value As Object) As Integer
        Try
            Return CType(value, Integer)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A Nothing value throws in ToString, so missing registry values become an empty string.
    ''' </summary>
    Private Function CString(ByVal value As Object) As String
        Try
            Return value.ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The return type is Object. Each account subkey is checked in enumeration order, and the
    ''' first whose POP3 User Name contains "@" plus the domain supplies the requested value. It
    ''' returns Nothing when that account lacks the value or no account matches. Because the test is
    ''' a Contains check, a longer domain that starts with the same text also matches.
    ''' </summary>
    Private Function TryLoadValueFromRegistry(ByVal name As String, ByVal mailDomain As String)
        Dim userkey As RegistryKey
        userkey = Registry.CurrentUser
        userkey = userkey.OpenSubKey("Software\\Microsoft\\Internet Account Manager\\Accounts")
        ' The Accounts key is opened read-only. It is absent when no accounts were ever created.
        If userkey Is Nothing Then Return Nothing
        ' Each key opened here is closed before the function returns.
        Using userkey
            For Each subkey In userkey.GetSubKeyNames
                Using account As RegistryKey = userkey.OpenSubKey(subkey)
                    Dim pop3User As Object = account.GetValue("POP3 User Name")
                    If pop3User IsNot Nothing AndAlso pop3User.ToString.ToLower.Contains("@" & mailDomain) Then
                        Return account.GetValue(name)
                    End If
                End Using
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' With no "@", LastIndexOf returns -1, so the whole string comes back. With several "@"
    ''' characters, only the part after the last one is returned.
    ''' </summary>
    Private Function ExtractDomain(ByVal mail As String) As String
        Return mail.Substring(mail.LastIndexOf("@") + 1)
    End Function

    ''' <summary>
    ''' DragMove throws unless the left button is down, so presses of the other buttons are
    ''' swallowed here and do nothing.
    ''' </summary>
    Private Sub WindowSetup_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Try
            Me.DragMove()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A cancelled dialog leaves SelectedPath empty, so the current folder text is kept.
    ''' </summary>
    Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonBrowse.Click
        Dim select_folder As New System.Windows.Forms.FolderBrowserDialog
        select_folder.ShowDialog()
        If select_folder.SelectedPath <> String.Empty Then TextBoxDownloaded.Text = select_folder.SelectedPath
    End Sub
End Class

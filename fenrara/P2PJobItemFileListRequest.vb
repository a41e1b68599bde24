''' <summary>
''' Answers a peer's request for its file list by reading the items shared with that peer, wrapping
''' them as XML in a FILELISTRECEIVED message and emailing it back over SSL. Sending is tried up to
''' five times, half a second apart, stopping at the first success.
''' </summary>
Public Class P2PJobItemFileListRequest
    Inherits P2PJobItemP2P
    Implements IP2PJobItemFileListRequest

    Sub New(From As String, Subject As String, Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Sub SendFileList(ByRef smtpManager As SmtpClientSSL, smtpUser As String) Implements IP2PJobItemFileListRequest.SendFileList
        Dim SharedItems As List(Of FileListItem)
        SharedItems = FileListManager.GetShareFileList(Me.From.ToUpper(), ListType.SharedItems)

        Dim textWriter As IO.TextWriter
        textWriter = New IO.StringWriter()
        textWriter.WriteLine("<Info>" & vbCrLf)

        textWriter.WriteLine("   <Type>FILELISTRECEIVED</Type>" & vbCrLf)
        textWriter.WriteLine("   <ShareList>")

        ' With no shared list the reply still goes out, with an empty ShareList element.
        If SharedItems IsNot Nothing Then
            Dim myWriter As IO.StringWriter
            Dim mySerializer As Xml.Serialization.XmlSerializer
            mySerializer = New Xml.Serialization.XmlSerializer(GetType(List(Of FileListItem)))
            myWriter = New System.IO.StringWriter()
            ' The serialized text begins with an XML declaration line, and the next statement cuts
            ' everything before the first newline, so the list's root element nests directly
            ' inside ShareList.
            mySerializer.Serialize(myWriter, SharedItems)
            'DO NOT INDENT
            textWriter.Write(myWriter.ToString().Remove(0, myWriter.ToString().IndexOf(myWriter.NewLine)))
        End If
        textWriter.WriteLine("</ShareList>" & vbCrLf)
        textWriter.WriteLine("</Info>")
        Dim sendCount As Integer
        sendCount = 0
        Do
            sendCount += 1
            ' A False result triggers a retry. After the fifth failure the loop ends without
            ' telling the caller.
            If smtpManager.SendMessageSSL(smtpUser, _from, textWriter.ToString(), False, False, "") Then Exit Do
            If sendCount = 5 Then Exit Do
            Threading.Thread.Sleep(500)
        Loop
    End Sub
End Class

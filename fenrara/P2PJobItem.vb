Imports System.Globalization
Imports System.Reflection
Imports System.Security
Imports System.Text

''' <summary>
''' Base of every job: its UID, its saved form for the pending-jobs folder and the JobRemoved event.
''' </summary>
Public Class P2PJobItem
    Implements IP2PJobItem

    ''' <summary>
    ''' The property types SerializeJob writes, the ones LoadPendingJobsFromFile converts back.
    ''' </summary>
    Private Shared ReadOnly SavedTypes() As Type = {GetType(String), GetType(Date), GetType(Boolean), GetType(Long), GetType(Integer)}

    Private _UID As String = Guid.NewGuid.ToString
    Private _toRemove As Boolean

    ''' <summary>
    ''' Raised once, when ToRemove of the job becomes True.
    ''' </summary>
    Public Event JobRemoved(ByRef JobInvolved As P2PJobItem)

    Public ReadOnly Property UID() As String Implements IP2PJobItem.UID
        Get
            Return _UID
        End Get
    End Property

    Public Sub ForceUID(ByVal newUID As String) Implements IP2PJobItem.ForceUID
        _UID = newUID
    End Sub

    ''' <summary>
    ''' Backs the ToRemove property of the jobs that have one.
    ''' </summary>
    Protected Property RemoveFlag() As Boolean
        Get
            Return _toRemove
        End Get
        Set(ByVal value As Boolean)
            Dim raise As Boolean = value AndAlso Not _toRemove
            _toRemove = value
            If raise Then RaiseEvent JobRemoved(Me)
        End Set
    End Property

    ''' <summary>
    ''' A crypted file name is the Base64 of the name.
    ''' </summary>
    Public Function GenerateFileReaderFromFile(ByVal attachmentSize As Long, ByVal filename As String, Optional ByVal filenameIsCrypted As Boolean = False) As FileManagerReader Implements IP2PJobItem.GenerateFileReaderFromFile
        If filenameIsCrypted Then filename = Decoder.ConvertBase64ToString(filename)
        Return New FileManagerReader(filename, attachmentSize)
    End Function

    ''' <summary>
    ''' &lt;Info&gt;&lt;P2PType&gt; with the Base64 full type name, then &lt;Property&gt; with one element
    ''' per writable String, Date, Boolean, Long or Integer property (and the UID), each holding
    ''' &lt;Value&gt; and &lt;Type&gt; in Base64.
    ''' </summary>
    Public Function SerializeJob() As String Implements IP2PJobItem.SerializeJob
        Dim out As New StringBuilder("<Info><P2PType>" & Decoder.ConvertStringToBase64(Me.GetType.FullName) & "</P2PType><Property>")
        out.Append(SerializeProperty("UID", _UID, GetType(String)))
        For Each prop As PropertyInfo In Me.GetType.GetProperties()
            ' CanWrite is asked first, so the type of a read-only property is never loaded.
            If prop.CanWrite AndAlso prop.GetIndexParameters.Length = 0 AndAlso Array.IndexOf(SavedTypes, prop.PropertyType) >= 0 Then
                out.Append(SerializeProperty(prop.Name, prop.GetValue(Me, Nothing), prop.PropertyType))
            End If
        Next
        Return out.Append("</Property></Info>").ToString
    End Function

    Private Shared Function SerializeProperty(ByVal name As String, ByVal value As Object, ByVal type As Type) As String
        Return "<" & name & "><Value>" & Decoder.ConvertStringToBase64(Convert.ToString(value)) & "</Value><Type>" & Decoder.ConvertStringToBase64(type.ToString) & "</Type></" & name & ">"
    End Function

    ''' <summary>
    ''' The body of a message between peers: &lt;Info&gt;&lt;Type&gt;type&lt;/Type&gt; then one element per
    ''' name and value pair.
    ''' </summary>
    Friend Shared Function InfoBody(ByVal type As String, ByVal ParamArray nameValue() As Object) As String
        Dim body As New StringBuilder("<Info><Type>" & type & "</Type>")
        For i As Integer = 0 To nameValue.Length - 2 Step 2
            body.Append("<" & CStr(nameValue(i)) & ">" & SecurityElement.Escape(Convert.ToString(nameValue(i + 1), CultureInfo.InvariantCulture)) & "</" & CStr(nameValue(i)) & ">")
        Next
        Return body.Append("</Info>").ToString
    End Function

    Protected Shared Function KBPerSecond(ByVal bytes As Long, ByVal started As Date) As Double
        Return bytes / 1024 / Math.Max(0.001, (Now - started).TotalSeconds)
    End Function

End Class

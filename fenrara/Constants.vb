Imports System.IO

''' <summary>
''' Folders and values of the running client, set once by Init when the Client starts. Every path
''' ends with a separator. They are Shared, so one client per process (or AppDomain).
''' </summary>
Public Class Constants
    ''' <summary>
    ''' 512 KB: the block size a file is served in, and the size up to which a file travels whole.
    ''' </summary>
    Public Const DEFAULTBLOCKSIZE As Long = 524288
    ''' <summary>
    ''' Every message of the program carries a subject that starts with this word.
    ''' </summary>
    Public Const MAILSUBJECT As String = "CALBELIA"

    Public Shared PATHCLIENT As String
    Public Shared PATHPENDINGJOBS As String
    Public Shared PATHFILELIST As String
    Public Shared PATHTEMP As String
    Public Shared PATHDOWNLOAD As String
    ''' <summary>
    ''' Seconds after which a requested block that has not arrived is needed again.
    ''' </summary>
    Public Shared INTERVALBETWEENPROCESSSAMEBLOCKREQUEST As Integer = 60

    Public Shared Sub Init(ByVal clientID As String, ByVal downloadFolder As String)
        PATHCLIENT = CreateFolder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Calbelia", clientID.ToUpper))
        PATHPENDINGJOBS = CreateFolder(PATHCLIENT & "PendingJobs")
        PATHFILELIST = CreateFolder(PATHCLIENT & "FileList")
        PATHTEMP = CreateFolder(PATHCLIENT & "Temp")
        If String.IsNullOrEmpty(downloadFolder) Then downloadFolder = PATHCLIENT & "Download"
        PATHDOWNLOAD = CreateFolder(downloadFolder)
    End Sub

    Private Shared Function CreateFolder(ByVal folder As String) As String
        Directory.CreateDirectory(folder)
        Return folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

End Class

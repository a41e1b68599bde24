''' <summary>
''' Log destinations named by the LogMessageTab event.
''' </summary>
Public Class FormLog
    Public Enum TabEnum
        Log = 0
        Debug
    End Enum
End Class

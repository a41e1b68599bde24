Imports System.ComponentModel

''' <summary>
''' One row of the FileExplorer: a drive, a folder (ItemPathName ends with "\") or a file. It uses
''' no WPF type.
''' </summary>
Public Class FileSystemItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property ItemName As String
    Public Property ItemPathName As String
    Public Property SizeValue As Long
    Public Property IsFolder As Boolean
    ''' <summary>
    ''' False for the folders of the peer's list, whose check box does nothing.
    ''' </summary>
    Public Property Checkable As Boolean = True

    Private _Selected As Boolean
    Public Property Selected As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            _Selected = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Selected"))
        End Set
    End Property

    Public ReadOnly Property SizeText As String
        Get
            If IsFolder Then Return "folder"
            Return Format(SizeValue / 1024, "#,0") & " KB"
        End Get
    End Property

End Class

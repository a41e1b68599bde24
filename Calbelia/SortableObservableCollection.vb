' Observable list of file download jobs whose Sort reorders them in place by their default
' comparison, using Move so bindings see moves rather than a reset.
Imports System.Collections.ObjectModel

Public Class SortableObservableCollection
    Inherits ObservableCollection(Of fenrara.P2PJobItemFileDownload)
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Sort()
        Dim sortableList As List(Of fenrara.P2PJobItemFileDownload) = New List(Of fenrara.P2PJobItemFileDownload)(Items)
        sortableList.Sort()
        For Each job As fenrara.P2PJobItemFileDownload In sortableList
            Move(IndexOf(job), sortableList.IndexOf(job))
        Next
    End Sub


End Class

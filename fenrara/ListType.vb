''' <summary>
''' Chooses between the items that can be downloaded and the items that are shared.
''' </summary>
Public Enum ListType
    DownloadableItems = 0
    SharedItems
End Enum

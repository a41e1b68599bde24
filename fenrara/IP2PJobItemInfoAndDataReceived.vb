''' <summary>
''' Info about a received file that also carries a first payload in Attachment.
''' </summary>
Public Interface IP2PJobItemInfoAndDataReceived
    Inherits IP2PJobItemInfoReceived


    Property Attachment() As Byte()


End Interface

''' <summary>
''' The answer for a file that fits one block: the info and the whole file followed by its MD5.
''' </summary>
Public Class P2PJobItemInfoAndDataReceived
    Inherits P2PJobItemInfoReceived
    Implements IP2PJobItemInfoAndDataReceived

    Private _Attachment() As Byte

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

    Public Property Attachment() As Byte() Implements IP2PJobItemInfoAndDataReceived.Attachment
        Get
            Return _Attachment
        End Get
        Set(ByVal value As Byte())
            _Attachment = value
        End Set
    End Property

End Class

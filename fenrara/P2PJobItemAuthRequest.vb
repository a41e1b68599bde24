''' <summary>
''' A peer asks to be added to the contacts; the user answers through AddAuthorizedPeer or
''' DenyAuthorization.
''' </summary>
Public Class P2PJobItemAuthRequest
    Inherits P2PJobItemP2P

    Sub New(ByVal From As String, ByVal Subject As String, ByVal Body As String)
        MyBase.New(From, Subject, Body)
    End Sub

End Class

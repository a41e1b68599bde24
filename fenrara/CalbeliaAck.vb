''' <summary>
''' What StartCalbelia answers after trying to start a client.
''' </summary>
Public Enum CalbeliaAck
    Success = 0
    ErrorUnableToConnectToPop
    ErrorUnableToConnectToSmtp
    ErrorUnableToStartCalbelia
    MAXATTACHMENTSIZE
End Enum

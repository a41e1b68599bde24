''' <summary>
''' What StartCalbelia answers after trying to start a client.
''' </summary>
Public Enum CalbeliaAck
    Success = 0
    ErrorUnableToConnectToPop
    ErrorUnableToConnectToStmp
    ErrorUnableToStartCalbelia
    MAXATTACHMENTSIZE
End Enum

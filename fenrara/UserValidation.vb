''' <summary>
''' Result of a user check; explicit values 0, 1 and 2 keep stored numbers stable.
''' </summary>
Public Enum UserValidation
    INVALIDUSER = 0
    INVALIDPASSWORD = 1
    VALIDUSERANDPASSWORD = 2
End Enum

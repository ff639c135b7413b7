''' <summary>
''' How a sign-in with a licence key ended: granted, refused by the relay, or the relay not reached.
''' </summary>
Public Enum E_SignInResult
    Ok
    Refused
    Offline
End Enum

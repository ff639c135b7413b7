''' <summary>
''' Log level shared by every part. The parts name the same level differently, so each name that
''' stands for one level carries that level's value.
''' </summary>
Public Enum E_Level As Integer
    Debug = 0
    Trace = Debug
    L_Debug = Debug
    cs = Debug

    Info = 1
    Information = Info
    L_Info = Info
    um = Info
    cp = Info
    M_EventSuccess = Info

    Warning = 2
    Warn = Warning
    L_Warn = Warning
    wn = Warning
    ir = Warning
    Alert = Warning

    [Error] = 3
    Errors = [Error]
    ERR = [Error]
    er = [Error]
    es = [Error]
    L_Error = [Error]
    Fault = [Error]
    Exception = [Error]
    M_SetError = [Error]
    M_UnpredictedError = [Error]

    Critical = 4
End Enum

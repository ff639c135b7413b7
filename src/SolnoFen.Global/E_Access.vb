''' <summary>
''' A module's access state. Names that the parts use for one state carry that state's value.
''' </summary>
Public Enum E_Access As Integer
    Unknown = 0

    Locked = 1
    Unauthorized = Locked

    Licensed = 2
    Active = Licensed
    Granted = Licensed
    Full = Licensed
    Authorized = Licensed

    Trial = 3
    Preview = Trial
    Sponsored = Trial

    Expired = 4
    Blocked = 5
    ActiveElsewhere = 6
    NothingRecalled = 7
    Unmanaged = 8
End Enum

' Marks a time as a check-in, a check-out, or neither.
Namespace Support
Public Enum CheckInOut
    [CheckIn]
    [CheckOut]
    [Neither]
End Enum
End Namespace

' Lists attendance outcomes: no error, zero or illogical rounding results, missing out time.
Namespace Support
Public Enum AttendStatus
    [NoError]
    RoundingResultZero
    RoundingResultIllogical
    NoOutTime
End Enum
End Namespace

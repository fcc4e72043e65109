' Names three levels of data: everything, scheduling, or attendance.
Namespace Support
Public Enum DataDepth
    [Everything]
    [Scheduling]
    [Attendance]
End Enum
End Namespace

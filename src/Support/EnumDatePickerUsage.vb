Namespace Support
''' <summary>
''' Values are explicit and not consecutive: 102, 104 and 113 are unassigned, and the members ending
''' in ED take 114 to 118. Changing a number changes which member any previously saved integer maps
''' to, so keep each number fixed. The trailing comments describe identifier ranges in the database
''' design, not these member values.
''' </summary>
Public Enum EnumDatePickerUsage
    'This usage is based on the Usage property of the DatePicker and tells whether the date selection boxes are for an Employee or the account as a whole.
    BetweenWWeekMonthYear = 100         '"a,z,d,a,g,w,w,w" from 100 to 174
    QuarterWAllMonths = 101         '"a,a,a,a,a,a,w" from 104, 109, 114, 119
    QuartersWThisLast = 103         '"a,a,a,w" from 102, 107, 112, 117
    BetweenWWeekMonth = 105         '"a,z,d,a,g,w,w" from 101 to 173
    SingleDate = 106         'single dates were allocated the far left column of the new database design and subsequently assigned INT numbers from 1 to 99.  In other words, a single date does not have a DateTimeId in the new database design.
    DayOfWeek = 107         'starting at 24 in the new database design
    MonthAndYear = 108         'Therefore, the only time there is a zero or a minus 1 in the first (or DateTimeId) column is when it's one of the others such as BetweenWWeekMonthYear.
    WeekOf = 109         'If a timecard or PR file using the calendar field holds a value for one of the "odd" data column groups at all, it will hold a zero for all of the odd, singular entities like DayOfWeek (unless it is selecting from a list of days).
    DateWLogic = 110
    PayPeriods = 111
    AsOfDate = 112
    BetweenWWeekMonthYearED = 114         'these are new "options" tied to a variable start date and variable end date as well as whether they pay that option for the employee across the board (like periodic payments) or not.
    BetweenWWeekMonthED = 115         'These types of payments come in variable number of payments per year or per quarter or per pay period per employee.
    WeekOfED = 116
    AsOfDateED = 117
    QuartersWThisLastPayPeriodED = 118         'The structure will be the same as for the similar intervals but will in all likelyhood turn on a mask such as an identity that is not yet determined to apply to the process being described by the few lines above here.
End Enum
End Namespace

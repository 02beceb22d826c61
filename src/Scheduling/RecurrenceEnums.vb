Namespace Scheduling
    ''' <summary>
    ''' How a schedule repeats. Serialize stores the name of the member, so the names are data.
    ''' </summary>
    Public Enum RecurrenceKind
        EveryXDays
        Weekly
        Monthly
    End Enum

    ''' <summary>
    ''' The week of the month a weekday falls in. GetWeekOfMonth returns the count of today's weekday
    ''' so far (0 for the first), 6 for a fifth and 5 for a fourth with none after it, so First to
    ''' Fourth are 0 to 3, FourthLast is 5 and FifthLast is 6. Serialize stores the names.
    ''' </summary>
    Public Enum RecurrenceUnit
        First = 0
        Second = 1
        Third = 2
        Fourth = 3
        Fifth = 4
        FourthLast = 5
        FifthLast = 6
        Last = 7
    End Enum
End Namespace

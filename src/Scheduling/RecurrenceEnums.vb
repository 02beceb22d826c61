Namespace Scheduling
    Public Enum RecurrenceKind
        EveryXDays
        Weekly
        Monthly
    End Enum

    ''' Values 0..3, 5, 6 are implied by RecurrenceSchedule.GetWeekOfMonth (CType(occurrence, RecurrenceUnit)).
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

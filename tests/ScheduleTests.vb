''' <summary>
''' Scheduling.RecurrenceSchedule: whether it is due now, and storing and restoring it.
''' </summary>
Public Class ScheduleTests

    Private Shared Function Units(ByVal ParamArray names() As Scheduling.RecurrenceUnit) As Object()
        Return names.Cast(Of Object)().ToArray()
    End Function

    <Xunit.Fact>
    Public Sub MatchesScheduleStepsFromTheAnchorThenReachesTheWeekOfMonth()
        ' Every 2 days from 3 days ago: no step lands on today, so it is not due.
        Dim s As New Scheduling.RecurrenceSchedule(Scheduling.RecurrenceKind.EveryXDays, Now.AddHours(-3), 2, Today.AddDays(-3))
        Xunit.Assert.False(s.MatchesSchedule())
        ' An anchor after today never steps onto today.
        s.AnchorDate = Today.AddDays(1)
        Xunit.Assert.False(s.MatchesSchedule())
        ' Without an interval (the three-argument form) it never steps, so it is not due, and returns.
        Dim noInterval As New Scheduling.RecurrenceSchedule(Scheduling.RecurrenceKind.EveryXDays, Now, New ArrayList())
        Xunit.Assert.False(SqlTests.Bounded(Function() noInterval.MatchesSchedule()))
        ' Due (4 days ago, or today itself): the time check formats both times with a hidden format,
        ' so they agree whatever the time; GetWeekOfMonth then builds its dates with a hidden
        ' separator, which CDate refuses.
        For Each anchor In {Today.AddDays(-4), Today}
            s.AnchorDate = anchor
            Xunit.Assert.Throws(Of InvalidCastException)(Function() s.MatchesSchedule())
        Next
        ' Other kinds pass the interval check on any day and reach the same point.
        s.Type = Scheduling.RecurrenceKind.Weekly
        s.AnchorDate = Today.AddDays(1)
        Xunit.Assert.Throws(Of InvalidCastException)(Function() s.MatchesSchedule())
    End Sub

    <Xunit.Fact>
    Public Sub SerializeAndDeserializeRoundTripPlainAndEncrypted()
        Dim days As New ArrayList From {DayOfWeek.Monday, DayOfWeek.Friday}
        Dim picked As New ArrayList From {Scheduling.RecurrenceUnit.Second, Scheduling.RecurrenceUnit.Last}
        Dim source As New Scheduling.RecurrenceSchedule(Scheduling.RecurrenceKind.Weekly, #1/15/2024 10:30:45 AM#, days, picked)
        source.EveryXDays = 3
        source.AnchorDate = #2/1/2024#
        For Each encrypt In {False, True}
            Dim stored = source.Serialize(encrypt)
            If encrypt Then
                Xunit.Assert.DoesNotContain("Monday", Text.Encoding.UTF8.GetString(Convert.FromBase64String(stored)))
            Else
                Xunit.Assert.Contains(">Monday<", stored)
            End If
            Dim copy As New Scheduling.RecurrenceSchedule()
            copy.Deserialize(stored, encrypt)
            Xunit.Assert.Equal(New Object() {DayOfWeek.Monday, DayOfWeek.Friday}, copy.GetWeekDays().ToArray())
            Xunit.Assert.Equal(Units(Scheduling.RecurrenceUnit.Second, Scheduling.RecurrenceUnit.Last), copy.GetUnits().ToArray())
            Xunit.Assert.Equal(#1/15/2024 10:30:45 AM#, copy.Time)
            Xunit.Assert.Equal(3, copy.EveryXDays)
            Xunit.Assert.Equal(#2/1/2024#, copy.AnchorDate)
            Xunit.Assert.True(copy.IsInitialized)
            ' The stored kind name is compared with hidden strings, so it reads back as EveryXDays.
            Xunit.Assert.Equal(Scheduling.RecurrenceKind.EveryXDays, copy.Type)
        Next
        ' Protected text read as plain XML does not parse.
        Dim other As New Scheduling.RecurrenceSchedule()
        Xunit.Assert.ThrowsAny(Of Xml.XmlException)(Sub() other.Deserialize(source.Serialize(True), False))
    End Sub

    <Xunit.Fact>
    Public Sub DayAndUnitListsAreStoredByNameAndParsedLeniently()
        ' A new schedule holds all seven weekdays and seven units (no Fifth).
        Dim stored = New Scheduling.RecurrenceSchedule(Scheduling.RecurrenceKind.Monthly, Now, 1, Today).Serialize(False)
        Dim copy As New Scheduling.RecurrenceSchedule()
        copy.Deserialize(stored, False)
        Xunit.Assert.Equal([Enum].GetValues(GetType(DayOfWeek)).Cast(Of Object)().ToArray(), copy.GetWeekDays().ToArray())
        Xunit.Assert.Equal(Units(Scheduling.RecurrenceUnit.First, Scheduling.RecurrenceUnit.Second, Scheduling.RecurrenceUnit.Third,
            Scheduling.RecurrenceUnit.Fourth, Scheduling.RecurrenceUnit.FourthLast, Scheduling.RecurrenceUnit.FifthLast, Scheduling.RecurrenceUnit.Last), copy.GetUnits().ToArray())

        ' Names are read back in any case; unknown text becomes Monday or First.
        stored = stored.Replace(">Sunday<", ">someday<").Replace(">Friday<", ">FRIDAY<").Replace(">Third<", ">third<").Replace(">Fourth<", ">Fifth<").Replace(">Last<", ">latest<")
        copy.Deserialize(stored, False)
        Xunit.Assert.Equal(New Object() {DayOfWeek.Monday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday}, copy.GetWeekDays().ToArray())
        Xunit.Assert.Equal(Units(Scheduling.RecurrenceUnit.First, Scheduling.RecurrenceUnit.Second, Scheduling.RecurrenceUnit.Third,
            Scheduling.RecurrenceUnit.Fifth, Scheduling.RecurrenceUnit.FourthLast, Scheduling.RecurrenceUnit.FifthLast, Scheduling.RecurrenceUnit.First), copy.GetUnits().ToArray())

        ' A schedule without lists stores no rows for them, and restoring that leaves the lists as they were.
        copy.Deserialize(New Scheduling.RecurrenceSchedule().Serialize(False), False)
        Xunit.Assert.Equal(7, copy.GetWeekDays().Count)
        Xunit.Assert.Equal(7, copy.GetUnits().Count)
        Xunit.Assert.Equal(Date.MinValue, copy.Time)
    End Sub
End Class

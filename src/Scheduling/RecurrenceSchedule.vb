' Holds a recurring run schedule (a kind, a time of day, allowed weekdays, allowed week-of-month
' units and an optional day interval from an anchor date) and decides whether the current moment
' matches it. MatchesSchedule reads the clock itself. It checks the interval through
' IsDueByInterval and compares the run time with Now through a shared resource format. It then
' asks GetWeekOfMonth which occurrence of today's weekday this is, and checks that unit and the
' weekday against the lists. Serialize and Deserialize round-trip the state through a three-table
' DataSet as XML, optionally Base64-wrapped through General, and both take every table, column and
' key name from GetResourceString, so they must keep using the same ids.
Imports System.IO
Imports System.Xml
Imports CompanyContactUpdater

Namespace Scheduling
    ''' <summary>
    ''' As a Structure, copies share the same weekday and unit ArrayList objects but not the scalar
    ''' fields. A default value has Nothing lists, a zero interval and IsInitialized False, since
    ''' only the constructors set it True.
    ''' </summary>
    Friend Structure RecurrenceSchedule

#Region "Fields"
        Private _type As RecurrenceKind
        Private _time As DateTime
        Private _weekDays As ArrayList
        Private _units As ArrayList
        Private _everyXDays As Integer
        Private _anchorDate As DateTime
        Private _isInitialized As Boolean
        Private _flag As Boolean
        ''' <summary>
        ''' Scratch tables rebuilt on every Serialize and replaced on every Deserialize; no other
        ''' method reads them.
        ''' </summary>
        Private _daysTable As DataTable
        Private _unitsTable As DataTable
        Private _settingsTable As DataTable
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Allows all seven weekdays and every unit except Fifth. GetWeekOfMonth turns a Fifth
        ''' count into FifthLast, so these lists restrict nothing and only the interval and run time
        ''' decide.
        ''' </summary>
        Public Sub New(kind As RecurrenceKind, runTime As DateTime, interval As Integer, _
        anchor As DateTime)
            Me._type = kind
            Me._time = runTime
            Me._everyXDays = interval
            Me._anchorDate = anchor
            Me._units = New ArrayList()
            Me._units.Add(RecurrenceUnit.First)
            Me._units.Add(RecurrenceUnit.Second)
            Me._units.Add(RecurrenceUnit.Third)
            Me._units.Add(RecurrenceUnit.Fourth)
            Me._units.Add(RecurrenceUnit.FourthLast)
            Me._units.Add(RecurrenceUnit.FifthLast)
            Me._units.Add(RecurrenceUnit.Last)
            Me._weekDays = New ArrayList()
            Me._weekDays.Add(DayOfWeek.Sunday)
            Me._weekDays.Add(DayOfWeek.Monday)
            Me._weekDays.Add(DayOfWeek.Tuesday)
            Me._weekDays.Add(DayOfWeek.Wednesday)
            Me._weekDays.Add(DayOfWeek.Thursday)
            Me._weekDays.Add(DayOfWeek.Friday)
            Me._weekDays.Add(DayOfWeek.Saturday)
            Me._isInitialized = True
            Me._flag = False
        End Sub

        ''' <summary>
        ''' Keeps the caller's list object itself, so later changes to it change this schedule. The
        ''' interval and anchor stay at their default values.
        ''' </summary>
        Public Sub New(kind As RecurrenceKind, runTime As DateTime, days As ArrayList)
            Me._type = kind
            Me._time = runTime
            Me._weekDays = days
            Me._units = New ArrayList()
            Me._units.Add(RecurrenceUnit.First)
            Me._units.Add(RecurrenceUnit.Second)
            Me._units.Add(RecurrenceUnit.Third)
            Me._units.Add(RecurrenceUnit.Fourth)
            Me._units.Add(RecurrenceUnit.FourthLast)
            Me._units.Add(RecurrenceUnit.FifthLast)
            Me._units.Add(RecurrenceUnit.Last)
            Me._isInitialized = True
            Me._flag = False
        End Sub

        ''' <summary>
        ''' Both lists are stored by reference, so the caller and this schedule share them.
        ''' </summary>
        Public Sub New(kind As RecurrenceKind, runTime As DateTime, days As ArrayList, units As ArrayList)
            Me._type = kind
            Me._time = runTime
            Me._weekDays = days
            Me._units = units
            Me._isInitialized = True
            Me._flag = False
        End Sub

#End Region

#Region "Properties"
        Public Property IsInitialized() As Boolean
            Get
                Return Me._isInitialized
            End Get
            Set(value As Boolean)
                Me._isInitialized = value
            End Set
        End Property

        Public Property [Type]() As RecurrenceKind
            Get
                Return Me._type
            End Get
            Set(value As RecurrenceKind)
                Me._type = value
            End Set
        End Property

        Public Property Time() As DateTime
            Get
                Return Me._time
            End Get
            Set(value As DateTime)
                Me._time = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored list itself, not a copy, so changing it changes every copy of this
        ''' structure that shares the list.
        ''' </summary>
        Public Function GetWeekDays() As ArrayList
            Return _weekDays
        End Function

        Public Sub SetWeekDays(value As ArrayList)
            _weekDays = value
        End Sub

        Public Function GetUnits() As ArrayList
            Return _units
        End Function

        Public Sub SetUnits(value As ArrayList)
            _units = value
        End Sub

        Public Property EveryXDays() As Integer
            Get
                Return _everyXDays
            End Get
            Set(value As Integer)
                _everyXDays = value
            End Set
        End Property

        Public Property AnchorDate() As DateTime
            Get
                Return _anchorDate
            End Get
            Set(value As DateTime)
                _anchorDate = value
            End Set
        End Property
#End Region

#Region "Functions"
        ''' <summary>
        ''' Applies only to the EveryXDays kind; other kinds pass straight through to the time and
        ''' calendar checks.
        ''' </summary>
        Private Function IsDueByInterval() As Boolean
            Dim nextDate As DateTime

            If Me._type = RecurrenceKind.EveryXDays Then

                nextDate = Me.AnchorDate.Date

                ' Steps forward from the anchor date in whole intervals until it reaches or passes
                ' today. The schedule is due only when a step lands exactly on today. Example:
                ' anchor on the 1st with interval 3 is due on the 1st, 4th, 7th and so on. An
                ' anchor after today never enters the loop and is not due; an interval below 1 never
                ' steps, so it is due on the anchor date alone.
                Do While nextDate.Ticks < Now.Date.Ticks AndAlso Me._everyXDays > 0

                    nextDate = nextDate.AddDays(Me._everyXDays)

                Loop

                If nextDate.Date = Now.Date Then
                    Return True
                End If
                Return False

            End If

            ' Any kind other than EveryXDays has no interval to honour, so it is always due here.
            Return True
        End Function

        ''' <summary>
        ''' Returns True only when every check passes, in this order: interval, run time,
        ''' week-of-month unit, weekday. Each check reads Now on its own, so a call that crosses a
        ''' day or time boundary can compare against slightly different moments.
        ''' </summary>
        Public Function MatchesSchedule() As Boolean
            Dim week As RecurrenceUnit

            If Not Me.IsDueByInterval() Then
                Return False
            End If

            ' Both sides are formatted with the same resource format string, so only the parts
            ' that format keeps must match. The caller must poll within that window or the run is
            ' missed.
            If Me._time.ToString(GetResourceString(56854)) <> Now.ToString(GetResourceString(56854)) Then
                Return False
            End If

            week = Me.GetWeekOfMonth()

            ' A fourth occurrence with no later one is matched only through Last, not through
            ' Fourth. Example: the 25th is a Friday in a 30-day month; with Fridays on the 4th,
            ' 11th and 18th it is the fourth, no Friday follows, so Fourth alone in the units does
            ' not match but Last does.
            If week = RecurrenceUnit.FourthLast Then
                If Me._units.IndexOf(RecurrenceUnit.Last) <= -1 Then
                    Return False
                End If
                If Me._weekDays.IndexOf(Now.DayOfWeek) <= -1 Then
                    Return False
                End If
                Return True

            ElseIf week = RecurrenceUnit.FifthLast Then
                If Me._units.IndexOf(RecurrenceUnit.Last) <= -1 Then
                    Return False
                End If
                If Me._weekDays.IndexOf(Now.DayOfWeek) <= -1 Then
                    Return False
                End If
                Return True

            ElseIf Me._units.IndexOf(Me.GetWeekOfMonth()) <= -1 Then
                Return False
            End If

            If Me._weekDays.IndexOf(Now.DayOfWeek) <= -1 Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Counts how many times today's weekday has occurred from the 1st through today. The count
        ''' starts at -1, so the result is zero-based, and it is cast straight to RecurrenceUnit, so
        ''' its meaning rests on the enum's numeric values. Example: on Tuesday the 15th, Tuesdays
        ''' fall on the 1st, 8th and 15th, so the count ends at 2.
        ''' </summary>
        Private Function GetWeekOfMonth() As RecurrenceUnit
            Dim targetDay As DayOfWeek
            Dim dayNumber As Integer
            Dim occurrence As Integer
            Dim foundLater As Boolean
            Dim current As DateTime
            Dim todayNumber As Integer
            Dim lastDay As Integer

            current = Now
            targetDay = current.DayOfWeek
            occurrence = -1
            foundLater = False
            current = Now
            todayNumber = current.Day

            For dayNumber = 1 To todayNumber
                ' Each day is rebuilt as text from year, month and day joined by a resource
                ' separator and parsed with CDate, so it relies on the current culture reading
                ' that text as the intended date.
                current = CDate(Now.Year & GetResourceString(6776) & Now.Month & GetResourceString(6776) & dayNumber)
                If current.DayOfWeek = targetDay Then
                    occurrence += 1
                End If
            Next

            ' A fifth occurrence falls on the 29th or later, so no month has another after it. It
            ' is mapped to FifthLast without waiting for the later scan.
            If occurrence = RecurrenceUnit.Fifth Then
                occurrence = RecurrenceUnit.FifthLast
            End If

            current = Now
            todayNumber = current.Day
            lastDay = DateTime.DaysInMonth(Now.Year, Now.Month)

            ' Looks for another day with today's weekday after today; if none exists, today is the
            ' last such weekday of the month.
            For dayNumber = todayNumber + 1 To lastDay
                current = CDate(Now.Year & GetResourceString(6776) & Now.Month & GetResourceString(6776) & dayNumber)
                If current.DayOfWeek = targetDay Then
                    foundLater = True
                End If
            Next

            ' Only a fourth occurrence needs relabelling here. A third occurrence falls by the
            ' 21st, so another one always follows within even a 28-day month.
            If Not foundLater And occurrence = RecurrenceUnit.Fourth Then
                occurrence = RecurrenceUnit.FourthLast
            End If

            Return CType(occurrence, RecurrenceUnit)
        End Function

        ''' <summary>
        ''' Writes days and units as one-column tables with one row per item, and the scalar fields
        ''' as name/value rows in a settings table; a Nothing list writes no rows. With encrypt True
        ''' the XML goes through General.WrapForStorage, whose result is cast to a byte array and
        ''' returned as Base64, and Deserialize must then be called with encrypted True.
        ''' </summary>
        Public Function Serialize(encrypt As Boolean) As String

            Dim result As String
            Dim data As DataSet
            Dim column As DataColumn
            Dim row As DataRow
            Dim index As Integer
            Dim xml As String

            data = New DataSet()

            Me._daysTable = New DataTable
            Me._daysTable.TableName = GetResourceString(56866)
            Me._unitsTable = New DataTable
            Me._unitsTable.TableName = GetResourceString(56882)
            Me._settingsTable = New DataTable
            Me._settingsTable.TableName = GetResourceString(56908)

            column = New DataColumn
            column.Caption = GetResourceString(56938)
            column.ColumnName = GetResourceString(56938)
            Me._daysTable.Columns.Add(column)

            column = New DataColumn
            column.Caption = GetResourceString(56948)
            column.ColumnName = GetResourceString(56948)
            Me._unitsTable.Columns.Add(column)

            column = New DataColumn
            column.Caption = GetResourceString(2042)
            column.ColumnName = GetResourceString(2042)
            Me._settingsTable.Columns.Add(column)

            column = New DataColumn
            column.Caption = GetResourceString(34838)
            column.ColumnName = GetResourceString(34838)
            Me._settingsTable.Columns.Add(column)

            If Me._weekDays IsNot Nothing Then
                For index = 0 To Me._weekDays.Count - 1
                    row = Me._daysTable.NewRow()
                    row(0) = Me._weekDays(index)
                    Me._daysTable.Rows.Add(row)
                Next
            End If

            If Me._units IsNot Nothing Then
                For index = 0 To Me._units.Count - 1
                    row = Me._unitsTable.NewRow()
                    row(0) = Me._units(index)
                    Me._unitsTable.Rows.Add(row)
                Next
            End If

            row = Me._settingsTable.NewRow()
            row(GetResourceString(2042)) = GetResourceString(34818)
            row(GetResourceString(34838)) = Me._type
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow()
            row(GetResourceString(2042)) = GetResourceString(56968)
            row(GetResourceString(34838)) = Me._time
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow()
            row(GetResourceString(2042)) = GetResourceString(56980)
            row(GetResourceString(34838)) = Me._everyXDays
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow()
            row(GetResourceString(2042)) = GetResourceString(57004)
            row(GetResourceString(34838)) = Me._anchorDate
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow()
            row(GetResourceString(2042)) = GetResourceString(57028)
            row(GetResourceString(34838)) = Me._isInitialized
            Me._settingsTable.Rows.Add(row)

            row = Me._settingsTable.NewRow()
            row(GetResourceString(2042)) = GetResourceString(57058)
            row(GetResourceString(34838)) = Me._flag
            Me._settingsTable.Rows.Add(row)

            data.Tables.Add(Me._daysTable)
            data.Tables.Add(Me._unitsTable)
            data.Tables.Add(Me._settingsTable)

            xml = data.GetXml()

            ' Detaches the tables from the local DataSet, since a DataTable can belong to only one
            ' DataSet at a time.
            data.Tables.Remove(Me._daysTable)
            data.Tables.Remove(Me._unitsTable)
            data.Tables.Remove(Me._settingsTable)

            If encrypt Then
                result = Convert.ToBase64String(CType(General.WrapForStorage(xml), Byte()))
            Else
                result = xml
            End If

            Return result
        End Function

        ''' <summary>
        ''' Overwrites only what the XML contains. A missing table, such as one from a list that
        ''' wrote no rows, leaves that list unchanged, and a setting row whose key matches none of
        ''' the six names is ignored. Unrecognised day, unit and kind text falls back to Monday,
        ''' First and EveryXDays.
        ''' </summary>
        Public Sub Deserialize(xml As String, encrypted As Boolean)
            Dim data As DataSet
            Dim reader As StringReader
            Dim safeReader As XmlTextReader
            Dim index As Integer
            Dim lastDay As Integer
            Dim lastUnit As Integer
            Dim lastSetting As Integer
            Dim key As String

            data = New DataSet()

            ' Reverses the Base64 and General.WrapForStorage step of Serialize. The flag must
            ' match how the text was written, because plain XML has characters outside Base64 and
            ' makes FromBase64String throw.
            If encrypted Then
                xml = CStr(General.UnwrapFromStorage(Convert.FromBase64String(xml)))
            End If

            ' The reader skips whitespace nodes, refuses DTDs and has no resolver, so the XML is
            ' read without DTD processing or external resolution.
            reader = New StringReader(xml)
            safeReader = New XmlTextReader(reader)
            safeReader.WhitespaceHandling = WhitespaceHandling.None
            safeReader.DtdProcessing = DtdProcessing.Prohibit
            safeReader.XmlResolver = Nothing
            data.ReadXml(safeReader)

            Me._daysTable = data.Tables(GetResourceString(56866))
            Me._unitsTable = data.Tables(GetResourceString(56882))
            Me._settingsTable = data.Tables(GetResourceString(56908))

            If Me._daysTable IsNot Nothing Then
                Me._weekDays = New ArrayList()
                lastDay = Me._daysTable.Rows.Count - 1
                For index = 0 To lastDay
                    Me._weekDays.Add(Me.ParseDayOfWeek(CStr(Me._daysTable.Rows(index)(0))))
                Next
            End If

            If Me._unitsTable IsNot Nothing Then
                Me._units = New ArrayList()
                lastUnit = Me._unitsTable.Rows.Count - 1
                For index = 0 To lastUnit
                    Me._units.Add(Me.ParseUnit(CStr(Me._unitsTable.Rows(index)(0))))
                Next
            End If

            If Me._settingsTable IsNot Nothing Then
                lastSetting = Me._settingsTable.Rows.Count - 1
                For index = 0 To lastSetting

                    ' Keys pass through General.ReadStoredText before being compared with the same
                    ' resource names Serialize wrote.
                    key = CStr(General.ReadStoredText(Me._settingsTable.Rows(index)(GetResourceString(2042))))

                    If key = GetResourceString(34818) Then
                        Me._type = Me.ParseKind(CStr(Me._settingsTable.Rows(index)(GetResourceString(34838))))
                    ElseIf key = GetResourceString(56968) Then
                        ' Values come back from the XML as text and are converted with CDate, CInt
                        ' and CBool. Text that cannot be converted throws, and CDate reads dates
                        ' in the current culture.
                        Me._time = CDate(Me._settingsTable.Rows(index)(GetResourceString(34838)))
                    ElseIf key = GetResourceString(56980) Then
                        Me._everyXDays = CInt(Me._settingsTable.Rows(index)(GetResourceString(34838)))
                    ElseIf key = GetResourceString(57004) Then
                        Me._anchorDate = CDate(Me._settingsTable.Rows(index)(GetResourceString(34838)))
                    ElseIf key = GetResourceString(57028) Then
                        Me._isInitialized = CBool(Me._settingsTable.Rows(index)(GetResourceString(34838)))
                    ElseIf key = GetResourceString(57058) Then
                        Me._flag = CBool(Me._settingsTable.Rows(index)(GetResourceString(34838)))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Matching is case-sensitive against resource strings, unlike the day and unit parsers,
        ''' which compare upper-cased enum names.
        ''' </summary>
        Private Function ParseKind(value As String) As RecurrenceKind

            Select Case value

                Case GetResourceString(57072)

                    Return RecurrenceKind.EveryXDays

                Case GetResourceString(57086)

                    Return RecurrenceKind.Weekly

                Case GetResourceString(57102)

                    Return RecurrenceKind.Monthly

                Case Else

                    Return RecurrenceKind.EveryXDays

            End Select
        End Function

        Private Function ParseDayOfWeek(value As String) As DayOfWeek

            ' Compares upper-cased text with upper-cased DayOfWeek names, so case does not matter.
            ' Any other text, a number included, becomes Monday.
            Select Case value.ToUpper()

                Case DayOfWeek.Sunday.ToString().ToUpper()

                    Return DayOfWeek.Sunday

                Case DayOfWeek.Monday.ToString().ToUpper()

                    Return DayOfWeek.Monday

                Case DayOfWeek.Tuesday.ToString().ToUpper()

                    Return DayOfWeek.Tuesday

                Case DayOfWeek.Wednesday.ToString().ToUpper()
                    Return DayOfWeek.Wednesday

                Case DayOfWeek.Thursday.ToString().ToUpper()

                    Return DayOfWeek.Thursday

                Case DayOfWeek.Friday.ToString().ToUpper()

                    Return DayOfWeek.Friday

                Case DayOfWeek.Saturday.ToString().ToUpper()

                    Return DayOfWeek.Saturday

                Case Else

                    Return DayOfWeek.Monday

            End Select
        End Function

        ''' <summary>
        ''' Case-insensitive like the day parser; any other text becomes First. Fifth is accepted
        ''' here even though GetWeekOfMonth never yields it.
        ''' </summary>
        Private Function ParseUnit(value As String) As RecurrenceUnit

            Select Case value.ToUpper()

                Case RecurrenceUnit.First.ToString().ToUpper()

                    Return RecurrenceUnit.First

                Case RecurrenceUnit.Second.ToString().ToUpper()

                    Return RecurrenceUnit.Second

                Case RecurrenceUnit.Third.ToString().ToUpper()

                    Return RecurrenceUnit.Third

                Case RecurrenceUnit.Fourth.ToString().ToUpper()

                    Return RecurrenceUnit.Fourth

                Case RecurrenceUnit.Fifth.ToString().ToUpper()

                    Return RecurrenceUnit.Fifth

                Case RecurrenceUnit.FourthLast.ToString().ToUpper()

                    Return RecurrenceUnit.FourthLast

                Case RecurrenceUnit.FifthLast.ToString().ToUpper()

                    Return RecurrenceUnit.FifthLast

                Case RecurrenceUnit.Last.ToString().ToUpper()

                    Return RecurrenceUnit.Last

                Case Else

                    Return RecurrenceUnit.First

            End Select
        End Function

        ''' <summary>
        ''' All table, column, key and format names in this structure come through here, and CStr
        ''' turns whatever the lookup returns into a string.
        ''' </summary>
        Private Shared Function GetResourceString(id As Integer) As String
            Return CStr(Global.Resources.ResourceLookup.GetString(id))
        End Function
#End Region

    End Structure
End Namespace

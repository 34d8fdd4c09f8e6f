' Holds a read-only backtest date range. The explicit-dates constructor marks the range as type 4,
' while the counting constructor accepts only types 0 to 3 and steps back from the end date by the
' matching unit. Type 0 can count weekdays only, through AddBusinessDays. Both constructors
' stretch the end date to the last second of its day. GetStartDateAdjustedForUSHolidays widens
' only type-0 ranges.
Option Strict On

Namespace DataStructures

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' A date range over which a backtest runs, given either by explicit start and
    ''' end dates or by an end date and a number of days, weeks, months or years.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Structure pcBacktestHistoryRange
        Private _startDate As Date
        Private _endDate As Date
        Private _dateRangeType As Integer
        Private _numberOfPeriods As Integer

        Public Sub New(ByVal theStartDate As DateTime, ByVal theEndDate As DateTime)
            ' Type 4 is set only here; the other constructor throws for any type outside 0 to 3.
            _dateRangeType = 4
            _endDate = theEndDate
            ' Adding a day and taking one second off moves a midnight end date to 23:59:59 of the
            ' same day, e.g. 5 March 00:00 becomes 5 March 23:59:59, so bars on the last day are
            ' included.
            _endDate = _endDate.AddDays(1)
            _endDate = _endDate.AddSeconds(-1)
            _startDate = theStartDate
            _numberOfPeriods = 0
        End Sub

        Public Sub New(ByVal theEndDate As Date, ByVal theDateRangeType As Integer, ByVal theUnitCount As Integer, ByVal useBusenessDaysOnly As Boolean)
            _dateRangeType = theDateRangeType
            _endDate = theEndDate
            _numberOfPeriods = theUnitCount

            Select Case DateRangeType
                Case 0
                    If useBusenessDaysOnly Then
                        ' Only Saturdays and Sundays are skipped here; holidays still count as
                        ' business days.
                        _startDate = AddBusinessDays(_endDate, -1 * NumberOfPeriods)
                    Else
                        _startDate = EndDate.AddDays(-1 * NumberOfPeriods)
                    End If
                Case 1
                    ' Weeks are seven calendar days each, so 2 weeks back from a Friday lands on
                    ' the Friday 14 days earlier.
                    _startDate = _endDate.AddDays(-1 * NumberOfPeriods * 7)
                Case 2
                    _startDate = _endDate.AddMonths(-1 * NumberOfPeriods)
                Case 3
                    _startDate = _endDate.AddYears(-1 * NumberOfPeriods)
                Case Else
                    Throw New ArgumentOutOfRangeException("Invalid Range Type: " & Convert.ToString(theDateRangeType))
            End Select

            ' The end-of-day stretch comes after the start is computed, so the count back runs
            ' from the end date as passed in.
            _endDate = _endDate.AddDays(1)
            _endDate = _endDate.AddSeconds(-1)
        End Sub

        Public ReadOnly Property StartDate() As Date
            Get
                Return _startDate
            End Get
        End Property

        Public ReadOnly Property EndDate() As Date
            Get
                Return _endDate
            End Get
        End Property

        Public ReadOnly Property DateRangeType() As Integer
            Get
                Return _dateRangeType
            End Get
        End Property

        Public ReadOnly Property NumberOfPeriods() As Integer
            Get
                Return _numberOfPeriods
            End Get
        End Property

        ''' <summary>
        ''' Adjusts the start date to ensure enough days for USHolidayRule.
        ''' </summary>
        Public Function GetStartDateAdjustedForUSHolidays() As DateTime
            If (Me.DateRangeType <> 0) Then
                Return _startDate
            Else
                ' Adds one year to the span for each 365 days, then CInt rounds to nearest: a
                ' 100-day range gives 1.27 and then 1, and a 200-day range gives 1.55 and then 2.
                ' Nine extra days per year are then taken off the start, so 2 years means 18 days
                ' earlier.
                Dim numberOfYears As Integer = CInt(((_endDate - _startDate).TotalDays / 365) + 1)
                Return _startDate - TimeSpan.FromDays(numberOfYears * 9)
            End If
        End Function

        Public Function ToTimeSpan() As TimeSpan
            ' Measured from start to the stretched end, so a one-day explicit range is one day
            ' less one second.
            Return New TimeSpan(_endDate.Ticks - _startDate.Ticks)
        End Function

        Private Shared Function AddBusinessDays(ByVal [date] As DateTime, ByVal days As Integer) As DateTime
            ' A zero count returns the date unchanged, even when it falls on a weekend.
            If days = 0 Then
                Return [date]

            Else
                ' A weekend date moves forward to Monday and days is reduced by one, or for a
                ' negative count moves back to Friday and days is increased by one.
                If days > 0 AndAlso [date].DayOfWeek = DayOfWeek.Saturday Then
                    [date] = [date].AddDays(2) : days = days - 1

                ElseIf days > 0 AndAlso [date].DayOfWeek = DayOfWeek.Sunday Then
                    [date] = [date].AddDays(1) : days = days - 1

                ElseIf [date].DayOfWeek = DayOfWeek.Saturday Then
                    [date] = [date].AddDays(-1) : days = days + 1

                ElseIf [date].DayOfWeek = DayOfWeek.Sunday Then
                    [date] = [date].AddDays(-2) : days = days + 1
                End If


                ' Integer division truncates toward zero, so whole weeks move the date by 7
                ' calendar days per 5 business days, and Mod keeps the remainder's sign. For
                ' example, from a Wednesday with days -7: one week back gives the prior Wednesday,
                ' the remainder is -2, and 3 - 2 = 1 lands on Monday, which is seven weekdays
                ' earlier.
                [date] = [date].AddDays((days \ 5) * 7)
                Dim extraDays As Integer = days Mod 5

                ' A positive remainder that would run past Friday skips the weekend: Thursday (4)
                ' plus 3 exceeds 5, so 5 days are added and the result is Tuesday.
                If ([date].DayOfWeek + extraDays) > DayOfWeek.Friday Then
                    extraDays += 2
                End If

                ' A negative remainder that would carry back past Monday skips the weekend too.
                If ([date].DayOfWeek + extraDays) < DayOfWeek.Monday Then
                    extraDays -= 2
                End If

                Return [date].AddDays(extraDays)
            End If

        End Function

    End Structure

End Namespace

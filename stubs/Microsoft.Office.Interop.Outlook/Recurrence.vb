' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: RecurrencePattern and the calculation of its occurrence dates.
Namespace Microsoft.Office.Interop.Outlook

    Public Class RecurrencePattern
        Private mEnd As Date = ItemCore.NoDate
        Private mNoEnd As Boolean = True
        Private mCount As Integer

        ' As Outlook does for a plain item: weekly on the start's weekday, every week, no end date.
        Friend Sub New(start As Date, finish As Date)
            RecurrenceType = OlRecurrenceType.olRecursWeekly : Interval = 1 : Instance = 1
            DayOfWeekMask = CType(1 << start.DayOfWeek, OlDaysOfWeek) : DayOfMonth = start.Day : MonthOfYear = start.Month
            StartTime = start : EndTime = finish : PatternStartDate = start.Date
        End Sub

        Public Property RecurrenceType As OlRecurrenceType
        ''' <summary>Days, weeks, months or years between occurrences; 0 counts as 1.</summary>
        Public Property Interval As Integer
        Public Property DayOfWeekMask As OlDaysOfWeek
        Public Property DayOfMonth As Integer
        Public Property MonthOfYear As Integer
        ''' <summary>1-4, or 5 for the last one (MonthNth, YearNth).</summary>
        Public Property Instance As Integer
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property PatternStartDate As Date

        ''' <summary>With Occurrences set, the date of the last occurrence. Setting it ends the series by date.</summary>
        Public Property PatternEndDate As Date
            Get
                If mCount > 0 AndAlso Not mNoEnd Then
                    Dim all = Dates()
                    If all.Count > 0 Then Return all.Last()
                End If
                Return mEnd
            End Get
            Set(value As Date)
                mEnd = value : mCount = 0 : mNoEnd = False
            End Set
        End Property

        Public Property NoEndDate As Boolean
            Get
                Return mNoEnd
            End Get
            Set(value As Boolean)
                mNoEnd = value
                If value Then mCount = 0
            End Set
        End Property

        ''' <summary>Setting a count above 0 ends the series after that many occurrences.</summary>
        Public Property Occurrences As Integer
            Get
                Return mCount
            End Get
            Set(value As Integer)
                mCount = value
                If value > 0 Then mNoEnd = False
            End Set
        End Property

        ' The occurrence dates from PatternStartDate: Occurrences of them, or up to PatternEndDate (inclusive)
        ' when Occurrences is 0. An endless series (NoEndDate) stops two years after today (or after its start,
        ' if that is later); no series gives more than 1000 dates unless Occurrences asks for more.
        Friend Function Dates() As List(Of Date)
            Dim result As New List(Of Date)
            Dim first = PatternStartDate.Date, every = Math.Max(1, Interval)
            Dim last = If(mNoEnd, If(first > Date.Today, first, Date.Today).AddYears(2), If(mCount > 0, Date.MaxValue.AddYears(-1), mEnd.Date))
            Dim max = If(mCount > 0 AndAlso Not mNoEnd, mCount, 1000)
            Dim mask = If(DayOfWeekMask = OlDaysOfWeek.olNone, 1 << first.DayOfWeek, CInt(DayOfWeekMask))
            Dim period = 0
            Do
                Dim candidates As New List(Of Date)
                Select Case RecurrenceType
                    Case OlRecurrenceType.olRecursDaily
                        candidates.Add(first.AddDays(period * every))
                    Case OlRecurrenceType.olRecursWeekly
                        Dim sunday = first.AddDays(-first.DayOfWeek + 7 * every * period)
                        For i = 0 To 6
                            If (mask And (1 << i)) <> 0 Then candidates.Add(sunday.AddDays(i))
                        Next
                    Case OlRecurrenceType.olRecursMonthly, OlRecurrenceType.olRecursMonthNth
                        Dim month = New Date(first.Year, first.Month, 1).AddMonths(period * every)
                        candidates.Add(If(RecurrenceType = OlRecurrenceType.olRecursMonthly, DayIn(month), NthDay(month, mask)))
                    Case Else ' yearly; an Interval given in months (12, 24, ...) is taken as years
                        Dim years = If(every >= 12, every \ 12, every)
                        Dim month = New Date(first.Year + period * years, Math.Min(12, Math.Max(1, MonthOfYear)), 1)
                        candidates.Add(If(RecurrenceType = OlRecurrenceType.olRecursYearly, DayIn(month), NthDay(month, mask)))
                End Select
                For Each d In candidates
                    If d > last OrElse result.Count >= max Then Return result
                    If d >= first Then result.Add(d)
                Next
                period += 1
            Loop
        End Function

        ' DayOfMonth in that month, or the month's last day when the month is shorter.
        Private Function DayIn(month As Date) As Date
            Return month.AddDays(Math.Min(Math.Max(1, DayOfMonth), Date.DaysInMonth(month.Year, month.Month)) - 1)
        End Function

        ' The Instance-th day of the month whose weekday is in the mask (Instance 5 = the last such day).
        Private Function NthDay(month As Date, mask As Integer) As Date
            Dim days = Enumerable.Range(0, Date.DaysInMonth(month.Year, month.Month)).Select(Function(i) month.AddDays(i)).Where(Function(d) (mask And (1 << d.DayOfWeek)) <> 0).ToList()
            Return If(Instance >= 5, days.Last(), days(Math.Min(Math.Max(1, Instance), days.Count) - 1))
        End Function
    End Class

End Namespace

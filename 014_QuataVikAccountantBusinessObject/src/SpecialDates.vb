''' <summary>
''' The first and last days of the current and the previous week, month, quarter and year,
''' counted from today. Weeks start on Monday.
''' </summary>
Friend Module SpecialDates

    Private Function WeekStart(d As Date) As Date
        Return d.Date.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
    End Function

    Private Function QuarterStart(d As Date) As Date
        Return New Date(d.Year, ((d.Month - 1) \ 3) * 3 + 1, 1)
    End Function

    Public Function WEEK_BEGIN() As Date
        Return WeekStart(Date.Today)
    End Function

    Public Function WEEK_END() As Date
        Return WeekStart(Date.Today).AddDays(6)
    End Function

    Public Function PREVIOUS_WEEK_BEGIN() As Date
        Return WeekStart(Date.Today).AddDays(-7)
    End Function

    Public Function PREVIOUS_WEEK_END() As Date
        Return WeekStart(Date.Today).AddDays(-1)
    End Function

    Public Function MONTH_BEGIN() As Date
        Return New Date(Date.Today.Year, Date.Today.Month, 1)
    End Function

    Public Function MONTH_END() As Date
        Return MONTH_BEGIN().AddMonths(1).AddDays(-1)
    End Function

    Public Function PREVIOUS_MONTH_BEGIN() As Date
        Return MONTH_BEGIN().AddMonths(-1)
    End Function

    Public Function PREVIOUS_MONTH_END() As Date
        Return MONTH_BEGIN().AddDays(-1)
    End Function

    Public Function QUARTE_BEGIN() As Date
        Return QuarterStart(Date.Today)
    End Function

    Public Function QUARTE_END() As Date
        Return QuarterStart(Date.Today).AddMonths(3).AddDays(-1)
    End Function

    Public Function PREVIOUS_QUARTE_BEGIN() As Date
        Return QuarterStart(Date.Today).AddMonths(-3)
    End Function

    Public Function PREVIOUS_QUARTE_END() As Date
        Return QuarterStart(Date.Today).AddDays(-1)
    End Function

    Public Function YEAR_BEGIN() As Date
        Return New Date(Date.Today.Year, 1, 1)
    End Function

    Public Function YEAR_END() As Date
        Return New Date(Date.Today.Year, 12, 31)
    End Function

    Public Function PREVIOUS_YEAR_BEGIN() As Date
        Return New Date(Date.Today.Year - 1, 1, 1)
    End Function

    Public Function PREVIOUS_YEAR_END() As Date
        Return New Date(Date.Today.Year - 1, 12, 31)
    End Function

End Module

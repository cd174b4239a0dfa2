''' <summary>
''' Ready-made dates relative to today: beginnings and ends of the current and the previous week
''' (Monday to Sunday), month, quarter and year.
''' </summary>
Public Module SpecialDates

    Public ReadOnly Property WEEK_BEGIN As Date
        Get
            Dim d As Date = Date.Today
            Return d.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
        End Get
    End Property

    Public ReadOnly Property WEEK_END As Date
        Get
            Return WEEK_BEGIN.AddDays(6)
        End Get
    End Property

    Public ReadOnly Property MONTH_BEGIN As Date
        Get
            Return New Date(Date.Today.Year, Date.Today.Month, 1)
        End Get
    End Property

    Public ReadOnly Property MONTH_END As Date
        Get
            Return MONTH_BEGIN.AddMonths(1).AddDays(-1)
        End Get
    End Property

    Public ReadOnly Property QUARTE_BEGIN As Date
        Get
            Return New Date(Date.Today.Year, ((Date.Today.Month - 1) \ 3) * 3 + 1, 1)
        End Get
    End Property

    Public ReadOnly Property QUARTE_END As Date
        Get
            Return QUARTE_BEGIN.AddMonths(3).AddDays(-1)
        End Get
    End Property

    Public ReadOnly Property YEAR_BEGIN As Date
        Get
            Return New Date(Date.Today.Year, 1, 1)
        End Get
    End Property

    Public ReadOnly Property YEAR_END As Date
        Get
            Return New Date(Date.Today.Year, 12, 31)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_WEEK_BEGIN As Date
        Get
            Return WEEK_BEGIN.AddDays(-7)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_WEEK_END As Date
        Get
            Return WEEK_BEGIN.AddDays(-1)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_MONTH_BEGIN As Date
        Get
            Return MONTH_BEGIN.AddMonths(-1)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_MONTH_END As Date
        Get
            Return MONTH_BEGIN.AddDays(-1)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_QUARTE_BEGIN As Date
        Get
            Return QUARTE_BEGIN.AddMonths(-3)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_QUARTE_END As Date
        Get
            Return QUARTE_BEGIN.AddDays(-1)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_YEAR_BEGIN As Date
        Get
            Return YEAR_BEGIN.AddYears(-1)
        End Get
    End Property

    Public ReadOnly Property PREVIOUS_YEAR_END As Date
        Get
            Return YEAR_BEGIN.AddDays(-1)
        End Get
    End Property

    ''' <summary>
    ''' The first day of the last Days days, today included.
    ''' </summary>
    Public Function LAST_X_DAY_INTERVAL_BEGIN(Days As Short) As Date
        Return Date.Today.AddDays(1 - Days)
    End Function

End Module

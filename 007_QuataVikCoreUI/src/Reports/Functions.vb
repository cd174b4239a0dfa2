Namespace Reports
    ''' <summary>
    ''' Period modes of the user activity report. By month (the default) each row carries the month
    ''' of its operations in the OpPeriod column; in table mode that column is hidden.
    ''' </summary>
    Public Module Functions
        Public Const ModeMonth As Integer = 0
        Public Const ModeTable As Integer = 1

        Public ReadOnly Property DefaultMode As Integer
            Get
                Return ModeMonth
            End Get
        End Property

        Public Function ModeTab(ByVal mode As Integer) As Boolean
            Return mode = ModeTable
        End Function

        ''' <summary>
        ''' The first day of the current month by month; no period in table mode.
        ''' </summary>
        Public Function DefaultPeriod(ByVal mode As Integer) As Nullable(Of DateTime)
            If ModeTab(mode) Then Return Nothing
            Return New DateTime(Today.Year, Today.Month, 1)
        End Function

        ''' <summary>
        ''' The month's name and the year, e.g. "March 2024"; empty without a period.
        ''' </summary>
        Public Function Caption(ByVal period As Nullable(Of DateTime), ByVal mode As Integer) As String
            If ModeTab(mode) OrElse Not period.HasValue Then Return String.Empty
            Return period.Value.MonthName() & " " & period.Value.Year.ToString()
        End Function
    End Module
End Namespace

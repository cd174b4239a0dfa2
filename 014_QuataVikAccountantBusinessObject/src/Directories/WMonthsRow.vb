' Pairs a month label with a decimal count of days.
Namespace Directories

    Public Class WMonthsRow

        Public Property Month As String

        Public Property Days As Decimal

    End Class
End Namespace

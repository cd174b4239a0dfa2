' Holds the totals of a fee and hold report together with its detail rows, and provides a comparer
' that orders those rows by type and then by code.
Namespace Reports

	Public Class WTotalReport

		Public FeesSumm As Decimal = 0
		Public HoldsSumm As Decimal = 0
		Public NetSumm As Decimal = 0
		Public PayedSumm As Decimal = 0

		Public PrePayedSumm As Decimal = 0

		Public RepWg911Base As Decimal = 0
		Public WgAllIncTxBase As Decimal = 0

		Public RepWg903For943 As Decimal = 0
		Public RepWg906For943 As Decimal = 0
		Public RepWg911For943 As Decimal = 0
		Public RepWg943 As Decimal = 0

		Public RepWg903For942 As Decimal = 0
		Public RepWg906For942 As Decimal = 0
		Public RepWg911For942 As Decimal = 0
		Public RepWg942 As Decimal = 0

		Public RepWg911 As Decimal = 0
		Public WgAllIncTx As Decimal = 0

		Public HasAsterisk As Boolean
		''' <summary>
		''' Detail rows, which can be sorted with CompareWTotalReportRows.
		''' </summary>
		Public WTotalReportRows As New List(Of WTotalReportRow)
	End Class

	Public Class WTotalReportRow
		Public FeeHoldType As String
		Public FeeHoldCode As String
		Public FeeHoldCaption As String
		Public Summa As Decimal
		''' <summary>
		''' Marks a row to be shown with an asterisk.
		''' </summary>
		Public IsWithAsterisk As Boolean = False
	End Class

	Public Class CompareWTotalReportRows
		Implements IComparer(Of WTotalReportRow)

		''' <summary>
		''' Uses String.CompareTo, a culture-sensitive comparison, first on FeeHoldType and then on
		''' FeeHoldCode. A null type on x would throw.
		''' </summary>
		Function Compare(x As WTotalReportRow, y As WTotalReportRow) As Integer Implements IComparer(Of WTotalReportRow).Compare
			Dim xType As String
			Dim yType As String

			xType = x.FeeHoldType
			yType = y.FeeHoldType

			Dim result As Integer = xType.CompareTo(yType)

			' If the types are equal, compare by codes.
			If (result <> 0) Then
				Return result
			Else
				Return x.FeeHoldCode.CompareTo(y.FeeHoldCode)
			End If
		End Function
	End Class

End Namespace

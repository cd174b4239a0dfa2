' Builds a read-only snapshot of a social benefit calculation document, with all the work done
' once in the constructor. It copies header and analytic fields from the WG_SocBenefitCalc and
' looks up the employee's name, position and department in the server cache. It fills the
' average-wage grid and the day-payment grid, then derives the average daily earnings, the formula
' text and the benefit total from the document's rows.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.PrintUtils
Imports QuataVik.Core.DateExtension
Imports QuataVik.Core.DecimalExtension
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Strings

Public Class BenefitCalcPrint
	Implements IAnalyticable

	Property Company As CompanyRequisites
	Property DocDate As String = String.Empty
	Property DocDateToSymbol As String = String.Empty
	Property DocNum As String = String.Empty
	Property Comment As String = String.Empty
	Property Employee As New VacCalcEmployeeInfo
	Property Formula As String = String.Empty
	Property TotalFor12Months As Decimal = Decimal.Zero
	Property BenefitSumm As Decimal = Decimal.Zero
	Property Groove As New BindingList(Of BenCalcDaySumms)
	Property AverageWagesList As New BindingList(Of BenCalcGridRow)
	Property AnalyticGroup1Code As String = String.Empty Implements IAnalyticable.AnalyticGroup1Code
	Property AnalyticGroup1Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup1Caption
	Property AnalyticGroup2Code As String = String.Empty Implements IAnalyticable.AnalyticGroup2Code
	Property AnalyticGroup2Caption As String = String.Empty Implements IAnalyticable.AnalyticGroup2Caption

	Public Sub New(ByVal Doc As WG_SocBenefitCalc, ByVal BOS As BusinessObjectsServer)
		Dim rowMonth As Date
		Dim TotalSumm As Decimal = 0, BenefitBonusSumm As Decimal = 0
		Dim NumberOfMonth As Int16 = 0
		Dim AverageDaySumm As Decimal = 0, BenefitSumm As Decimal = 0
		Dim StrMonth As String = String.Empty, StrYear As String = String.Empty

		' Comparing a Date with Nothing tests for the default date, so an unset date leaves both
		' date strings empty.
		If Doc.DocDate <> Nothing Then
			DocDateToSymbol = Doc.DocDate.DateToSymbol(False, True)
			DocDate = Doc.DocDate.FormatDDMMYY
		End If
		DocNum = Doc.DocNum
		Comment = Doc.Comment
		AnalyticGroup1Code = Doc.AnalyticGroup1
		AnalyticGroup2Code = Doc.AnalyticGroup2
		AnalyticGroup1Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup1, True)
		AnalyticGroup2Caption = Utils.GetAnalyticCaptionByCode(BOS, Doc.AnalyticGroup2, False)
		If Not String.IsNullOrWhiteSpace(Doc.EmplCode) Then
			' Inner join of cached employees with the DEPARTMENTS list on department code; an
			' employee whose department code is missing from that list yields no row, so Employee
			' keeps its defaults.
			Dim EmplInfo = BOS.Cache.Employees.GetList.Join(BOS.Cache.CodeCaptionCache("DEPARTMENTS").GetList(),
										  Function(E As EmployeesCacheRow) E.DepartmentCode, Function(D As CodeCaptionPairsRow) D.Code,
										  Function(E, D) New With {E, D}).
			Where(Function(e) e.E.EmployeeCode = Doc.EmplCode).
			Select(Function(e) New With {.Name = e.E.Caption, e.E.Position, e.E.PositionCode, .Section = e.D.Caption, .SectionCode = e.E.DepartmentCode})
			If EmplInfo.Count <> 0 Then
				With Me.Employee
					.Name = EmplInfo.ElementAtOrDefault(0).Name
					.Code = Doc.EmplCode
					.Position.Name = EmplInfo.ElementAtOrDefault(0).Position
					.Position.Code = EmplInfo.ElementAtOrDefault(0).PositionCode
					.Section.Code = EmplInfo.ElementAtOrDefault(0).SectionCode
					.Section.Name = EmplInfo.ElementAtOrDefault(0).Section
				End With
			End If
		End If
		For Each row In Doc.AvgSummsList
			With AverageWagesList.AddNew
				' AvgYearMonth is read by position: characters 1–4 are the year and 6–7 the month,
				' so "2023-04" gives 1 April 2023; a shorter or non-numeric value makes CInt
				' throw.
				rowMonth = DateSerial(CInt(Mid(row.AvgYearMonth, 1, 4)), CInt(Mid(row.AvgYearMonth, 6, 2)), 1)
				BOS.CS.GetStringMonthYear(rowMonth, True, StrMonth, StrYear)
				.Month = StrMonth
				.Year = StrYear
				.Summ = row.AvgSumm
				If row.AvgInclude Then
					.IncludeInAvg = "+"
					NumberOfMonth += 1
					TotalSumm += .Summ
				End If
				' Bonus sums are added from every row, whether or not the month is included in the
				' average.
				BenefitBonusSumm += row.AvgBonusSumm
				.Comment = row.AvgComment
			End With
		Next

		'время рассчитывать Средний дневной заработок
		If NumberOfMonth <> 0 Then
			' Example: included months totalling 36000 over 3 months, with bonuses of 1200, give
			' 12000 + 100 = 12100. Bonuses are divided by 12 no matter how many months are
			' included.
			AverageDaySumm = ((TotalSumm / NumberOfMonth) + (BenefitBonusSumm / 12)).RoundAs(2)
		Else
			AverageDaySumm = (BenefitBonusSumm / 12).RoundAs(2)
		End If
		' With a zero coefficient the local benefit stays 0 rather than dividing by zero; this
		' local value only feeds the formula.
		If Doc.WGAvgCoeff <> 0 Then
			BenefitSumm = (AverageDaySumm / Doc.WGAvgCoeff).RoundAs(2)
		End If
		TotalFor12Months = TotalSumm.RoundAs(2)
		Formula = BOS.CS.CreateFormula(TotalSumm, BenefitBonusSumm, NumberOfMonth, AverageDaySumm, BenefitSumm, Doc.WGAvgCoeff, Doc.DocType, Doc.BenefitType, False)
		' Me is needed because the local BenefitSumm shadows the property. The printed total is
		' the sum of the day rows, rounded after summing, so it can differ slightly from the sum
		' of the rounded row amounts below.
		Me.BenefitSumm = Doc.DaySummList.Sum(Function(row) row.Summ).RoundAs(2)

		'Таблица оплаты за ... дней

		rowMonth = CDate(Doc.PeriodStart)
		For Each row In Doc.DaySummList
			With Me.Groove.AddNew
				.Month_AtEmpl_AtNatBudget = row.YearMonth
				.WorkingDays = CStr(row.WorkingDays)
				.Days = CStr(row.Day)
				.Summ = row.Summ.RoundAs(2)
				rowMonth = DateAdd(DateInterval.Month, 1, rowMonth)
			End With
		Next

		' Company requisites are loaded from the server after all document data has been copied.
		Me.Company = New CompanyRequisites(BOS)
	End Sub
End Class

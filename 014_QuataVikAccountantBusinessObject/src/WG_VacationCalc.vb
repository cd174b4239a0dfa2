' Handles a payroll calculation document for one employee that covers vacation pay, social benefit
' and vacation compensation, with behaviour chosen by DocType. Benefit and compensation fields are
' reached by casting this instance to WG_SocBenefitCalc or WG_VacCompensation. The body is written
' by FillBody and read by ParseBody. The average-wage month rows and the fact period live in
' separate tables reached through stored procedures: Load reads the rows, Store deletes and
' rewrites them, and a full Delete removes them. Store resolves the employee ID from EmplCode,
' runs the date, entry and row checks, posts wage entries through WGEngine and then calls the base
' Store.
Imports System.Data.SqlClient
Public Class WG_VacationCalc
    Inherits Document

    ''' <summary>
    ''' Reporting period. Store accepts both dates set with end not before start, or neither set,
    ''' except benefit documents, which need both. It writes the period through asp_addWGFactPeriod
    ''' only when both are set and the save is not a draft.
    ''' </summary>
    Public Property PeriodStart() As Nullable(Of DateTime)
    Public Property PeriodEnd() As Nullable(Of DateTime)
    ''' <summary>
    ''' Expense account code passed to every entry row that Store posts.
    ''' </summary>
    Public Property SyntExpAcc As String
    ''' <summary>
    ''' When this is not blank, vacation postings for later months route the 942 row through this
    ''' account and give the 943 row both accounts; otherwise both rows use only SyntExpAcc.
    ''' </summary>
    Public Property SyntTransitAcc As String
    ''' <summary>
    ''' Average wage carried into every posted entry row; Store rejects negative values.
    ''' </summary>
    Public Property WGAvgWage() As Decimal
    ''' <summary>
    ''' Coefficient passed to the vacation and compensation entry rows. It is stored in the body
    ''' only for vacation documents, and Store rejects negative values.
    ''' </summary>
    Public Property WGAvgCoeff() As Decimal
    Public Property WGDailyAvg() As Decimal
    ''' <summary>
    ''' Month count stored in the body only for vacation documents; Store rejects negatives.
    ''' </summary>
    Public Property WGMonthQty() As Integer
    ''' <summary>
    ''' Employee code entered by the user. GettingIdentifiersFromCodes turns it into EmplIDRespIn,
    ''' and Store requires it to be non-blank and present in the employee cache.
    ''' </summary>
    Public Property EmplCode() As String = ""
    ''' <summary>
    ''' Per-month day and amount rows indexed by position. Vacation documents need exactly three
    ''' rows (current, next and third month). Benefit documents other than code 946 need exactly
    ''' four, which ParseBody also reads back.
    ''' </summary>
    Public Property DaySummList() As New List(Of MonthsDaySumm)
    ''' <summary>
    ''' Average-wage month rows filled by Load from asp_LoadWGAverageList and written back row by
    ''' row in Store.
    ''' </summary>
    Public Property AvgSummsList() As New List(Of WGAvgWagesSpecificationRow)
    ''' <summary>
    ''' Rebuilt as a one-element list holding EmplIDRespIn before the employee's transactions are
    ''' dropped in Store and Delete.
    ''' </summary>
    Public Property EmplIDList() As List(Of Integer)

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Guid.Empty makes the other constructor skip Load, so this builds a new, unsaved
        ' document.
        MyClass.New(BOS, Guid.Empty)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True, "")
        ' Only a real ID triggers Load, which fills the base fields and then the average-wage
        ' rows.
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
    End Sub


    Protected Overrides Sub FillBody(ByVal bodyWriter As QuataVik.Core.DocumentBodyWriter)
        ' The common fields are written first; ParseBody reads them in the same order.
        CommonFillBody(bodyWriter)
        With bodyWriter
            .WriteDecimal("AvgWage", WGAvgWage)
            .WriteString("ExpenseSyntAcc", SyntExpAcc)
            .WriteString("TransitSyntAcc", SyntTransitAcc)
            .WriteDate("PeriodStart", PeriodStart)
            .WriteDate("PeriodEnd", PeriodEnd)
            ' Compensation documents stop here and store no month rows in the body.
            If DocType = DocumentType.WG_VacationCalcDoc OrElse DocType = DocumentType.WG_SocBenefitCalcDoc Then
                If DocType = DocumentType.WG_SocBenefitCalcDoc Then
                    ' A benefit document is this same instance as a WG_SocBenefitCalc, so the cast
                    ' exposes its BenefitType and Timesheet.
                    Dim doc As WG_SocBenefitCalc = Me
                    .WriteString("BenefitType", doc.BenefitType)
                    .WriteString("Timesheet", doc.Timesheet)
                Else
                    .WriteDecimal("AvgCoeff", WGAvgCoeff)
                    .WriteDecimal("AvgDaily", WGDailyAvg)
                    .WriteInteger("AvgMonthQty", WGMonthQty)
                End If
                ' Each row is written under keys suffixed with its index; the row at index 1 gives
                ' YearMonth1, WorkingDays1, Day1 and Summ1. The list count decides how many sets
                ' are written.
                For i As Integer = 0 To DaySummList.Count - 1
                    .WriteString("YearMonth" & i, DaySummList(i).YearMonth)
                    .WriteInteger("WorkingDays" & i, DaySummList(i).WorkingDays)
                    .WriteInteger("Day" & i, DaySummList(i).Day)
                    .WriteDecimal("Summ" & i, DaySummList(i).Summ)
                Next
            End If
        End With
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As QuataVik.Core.DocumentBodyReader)
        ' Mirrors FillBody: the common fields are read first, then the same key names.
        CommonParseBody(bodyReader)
        With bodyReader
            WGAvgWage = .GetDecimal("AvgWage")
            SyntExpAcc = .GetString("ExpenseSyntAcc")
            SyntTransitAcc = .GetString("TransitSyntAcc")
            PeriodStart = .GetDate("PeriodStart")
            PeriodEnd = .GetDate("PeriodEnd")
            If DocType = DocumentType.WG_VacationCalcDoc OrElse DocType = DocumentType.WG_SocBenefitCalcDoc Then
                Dim cnt As Integer
                ' cnt is the last index read, not a count: 2 reads rows 0 to 2 (three rows) for
                ' vacation, and 3 reads rows 0 to 3 (four rows) for benefits. These match the row
                ' counts Store requires.
                If DocType = DocumentType.WG_VacationCalcDoc Then
                    cnt = 2
                    WGAvgCoeff = .GetDecimal("AvgCoeff")
                    WGDailyAvg = .GetDecimal("AvgDaily")
                    WGMonthQty = .GetInteger("AvgMonthQty")
                Else
                    Dim doc As WG_SocBenefitCalc = Me
                    doc.BenefitType = .GetString("BenefitType")
                    doc.Timesheet = .GetString("Timesheet")
                    cnt = 3
                End If
                Dim daymonthsumm As MonthsDaySumm
                ' Rows are appended to DaySummList, so the positions match the indexes they were
                ' written under.
                For i As Integer = 0 To cnt

                    daymonthsumm = New MonthsDaySumm()
                    daymonthsumm.YearMonth = .GetString("YearMonth" & i)
                    ' WorkingDays is read back only for benefit documents; vacation rows keep the
                    ' default 0 even though FillBody writes the key for them too.
                    If DocType = DocumentType.WG_SocBenefitCalcDoc Then
                        daymonthsumm.WorkingDays = .GetInteger("WorkingDays" & i)
                    End If
                    daymonthsumm.Day = .GetInteger("Day" & i)
                    daymonthsumm.Summ = .GetDecimal("Summ" & i)
                    DaySummList.Add(daymonthsumm)
                Next
            End If
        End With
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        ' In convert mode the ID is not looked up from the code, so EmplIDRespIn keeps whatever
        ' value it already holds.
        If Not BOS.ConvertMode Then
            EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, EmplCode, Nothing)
        End If
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        ' Fills EmplCode from the stored employee ID, the reverse of GettingIdentifiersFromCodes.
        EmplCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn, Nothing)
    End Sub

    Public Overrides Sub Load(mISN As Guid)
        MyBase.Load(mISN)
        ' The average rows are read only when the list is still empty, so calling Load again on
        ' the same instance does not duplicate them.
        If AvgSummsList.Count = 0 Then
            Dim row As WGAvgWagesSpecificationRow
            Using SQLComm As New SqlClient.SqlCommand()
                SQLComm.Connection = BOS.Connection
                SQLComm.CommandType = CommandType.StoredProcedure
                SQLComm.CommandText = "asp_LoadWGAverageList"
                With SQLComm
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                    Using SQLReader As SqlDataReader = .ExecuteReader
                        With SQLReader
                            ' Column ordinals are looked up once before the loop. The typed
                            ' getters then require each column to be non-null and of the matching
                            ' type, such as a 16-bit integer for fROWNUM and fCOMMENTCODE.
                            Dim fYEARMONTH As Integer = .GetOrdinal("fYEARMONTH")
                            Dim fSUMM As Integer = .GetOrdinal("fSUMM")
                            Dim fINCLUDE As Integer = .GetOrdinal("fINCLUDE")
                            Dim fBONUSSUMM As Integer = .GetOrdinal("fBONUSSUMM")
                            Dim fCOMMENT As Integer = .GetOrdinal("fCOMMENT")
                            Dim fCOMMENTCODE As Integer = .GetOrdinal("fCOMMENTCODE")
                            Dim fROWNUM As Integer = .GetOrdinal("fROWNUM")
                            While .Read

                                row = New WGAvgWagesSpecificationRow()
                                row.RowNum = .GetInt16(fROWNUM)
                                row.AvgYearMonth = .GetString(fYEARMONTH)
                                row.AvgSumm = .GetDecimal(fSUMM)
                                row.AvgInclude = .GetBoolean(fINCLUDE)
                                row.AvgBonusSumm = .GetDecimal(fBONUSSUMM)
                                row.AvgComment = .GetString(fCOMMENT)
                                row.AvgCommentCode = .GetInt16(fCOMMENTCODE)
                                AvgSummsList.Add(row)
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub


    Public Overrides Sub Store(ByVal sr As QuataVik.Core.StoreRequest)
        ' Runs before validation so the checks and the stored body see the cleaned text.
        RemoveIllegalChars()
        If Not BOS.ConvertMode Then
            Dim WGCalcDocType As String = DecodeDocType(DocType, False)
            Dim WGCalcDate As DateTime = BOS.CS.WGCalcDate
            ' Calculation-date and working-period checks apply to documents already in the
            ' database and to non-draft saves; a first-time draft skips them.
            If StoredInDb OrElse Not sr.MakeDraft Then
                BOS.CS.CheckWGCalcDate(DocDate, WGCalcDocType, False, True, "Date")
                BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
            End If
            ' EmplIDRespIn must be resolved here because every later entry check, the HR order
            ' check and the posted rows use the ID rather than the code.
            GettingIdentifiersFromCodes()
            If StoredInDb OrElse Not sr.MakeDraft Then
                If DocType = DocumentType.WG_VacationCalcDoc Then
                    BOS.CS.CheckEntriesSingle(WGCalcDate, EmplIDRespIn, False, Nothing)
                    ' For vacation the entry check is repeated for the first day of each later
                    ' month that has an amount. If the calculation month is 12, Month + 1 gives
                    ' 13, and DateSerial rolls that into January of the next year.
                    If DaySummList(1).Summ > 0 Then
                        BOS.CS.CheckEntriesSingle(DateSerial(Year(WGCalcDate), Month(WGCalcDate) + 1, 1), EmplIDRespIn, False, Nothing)
                    End If
                    If DaySummList(2).Summ > 0 Then
                        BOS.CS.CheckEntriesSingle(DateSerial(Year(WGCalcDate), Month(WGCalcDate) + 2, 1), EmplIDRespIn, False, Nothing)
                    End If
                Else
                    BOS.CS.CheckEntriesSingle(EmplIDRespIn, False, Nothing)
                End If
            End If
            ' These code checks run only for documents that have not been stored yet. The vacation
            ' case checks code 942 here; its 943, 947 and 948 checks run further down after the
            ' month rows are validated.
            If Not StoredInDb Then
                Select Case DocType
                    Case DocumentType.WG_VacationCalcDoc
                        BOS.CS.CheckVacation942Code(EmplIDRespIn, Common.CommonConst.CheckVacationTypes.Vacation)
                    Case DocumentType.WG_SocBenefitCalcDoc
                        BOS.CS.CheckVacation942Code(EmplIDRespIn, Common.CommonConst.CheckVacationTypes.BenefitCalc)
                        BOS.CS.CheckVacation943Code(EmplIDRespIn, WGCalcDate, Common.CommonConst.CheckVacationTypes.BenefitCalc, Common.CommonConst.CheckMonthsForward.One)
                    Case DocumentType.WG_VacCompensationDoc
                        BOS.CS.CheckVacation942Code(EmplIDRespIn, Common.CommonConst.CheckVacationTypes.VacCompensation)
                        BOS.CS.CheckVacation943Code(EmplIDRespIn, WGCalcDate, Common.CommonConst.CheckVacationTypes.VacCompensation, Common.CommonConst.CheckMonthsForward.One)
                        BOS.CS.CheckVacation947Code(EmplIDRespIn, Common.CommonConst.CheckVacationTypes.VacCompensation)
                        BOS.CS.CheckVacation948Code(EmplIDRespIn, WGCalcDate, Common.CommonConst.CheckVacationTypes.VacCompensation)
                End Select
            End If
            ' Both dates set requires end not before start. Exactly one set throws and points the
            ' user at the missing field, such as PeriodEnd when only PeriodStart is filled.
            ' Neither set is an error only for benefit documents.
            If PeriodStart.HasValue AndAlso PeriodEnd.HasValue Then
                If PeriodEnd.Value < PeriodStart.Value Then Throw New ASException(QuataVik.Core.Resources.ValidateWrongPeriod, "PeriodEnd")
            ElseIf PeriodStart.HasValue OrElse PeriodEnd.HasValue Then
                Throw New ASException(Resources.ValidUserPeriod, If(PeriodStart.HasValue, "PeriodEnd", "PeriodStart"))
            Else
                If DocType = DocumentType.WG_SocBenefitCalcDoc Then Throw New ASException(Resources.ValidateEmptyDatePeriod, "PeriodStart")
            End If
            ' With the HR system option on, a non-draft save needs an order that includes the
            ' employee on the document date.
            If Not sr.MakeDraft AndAlso BOS.Params.WgUseHRSystem AndAlso Not BOS.CS.HasEmployeeInOrderByDate(EmplIDRespIn, DocDate) Then Throw New ASException(String.Format(Resources.InOrderNotExist, EmplCode), "EmplList")
            If WGMonthQty < 0 Then Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgOptionVacationMonthQTY), "MonthQty")
            If WGAvgCoeff < 0 Then Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgShortAverageCoeff), "AvgCoeff")
            If String.IsNullOrWhiteSpace(EmplCode) Then Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Employee), "EmplCode")
            ' The employee must exist in the cache even after the code has passed the non-blank
            ' check.
            Dim empl As Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(EmplCode, True)
            If empl Is Nothing Then
                Throw New ASException(String.Format(Resources.EmployeeNotExist, EmplCode), "EmplCode")
            End If
            If WGDailyAvg < 0 Then Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgAverageByDay), "DailyAvg")
            If WGAvgWage < 0 Then Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgAverageWages), "AvgWage")
            ' Month-row rules differ by type: benefits check by benefit code, vacation checks
            ' three fixed rows, and the final branch checks the compensation instance's own Day
            ' and Summ.
            If DocType = DocumentType.WG_SocBenefitCalcDoc Then
                Dim doc As WG_SocBenefitCalc = Me
                If String.IsNullOrWhiteSpace(doc.BenefitType) Then Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, Resources.WgInsBenefit), "BenefitType")
                Dim benefitsList As List(Of QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow) = BOS.Data.GetBenefitTypesDataProviderInnerDir.Execute(Nothing)
                Dim benefitExist As Boolean = False
                ' The benefit code must appear among the codes returned by the benefit-type data
                ' provider; the first match ends the scan.
                For Each row As QuataVik.Core.DirectoriesInner.CodeCaptionPairsRow In benefitsList
                    If row.Code = doc.BenefitType Then
                        benefitExist = True
                        Exit For
                    End If
                Next

                If Not benefitExist Then Throw New ASException(String.Format(Resources.BenefitNotExist, doc.BenefitType), "BenefitType")
                ' Benefit code 946 allows up to 999 days per row and requires the non-zero day
                ' rows to form one unbroken run, with no empty row inside the run; rows before the
                ' run may be empty. Days 0, 5, 3 pass, but days 5, 0, 3 throw at the third row
                ' because an empty row followed a filled one. The amounts across all rows must not
                ' total zero.
                If doc.BenefitType = "946" Then
                    Dim summ As Decimal = 0
                    Dim wasSumm As Boolean = False
                    Dim wasEmptySumm As Boolean = False
                    For Each row As WG_VacationCalc.MonthsDaySumm In DaySummList
                        summ += row.Summ
                        If row.Day > 999 Then Throw New ASException(Resources.ValidateDays, "DaySummList")
                        If row.Day <> 0 Then
                            wasSumm = True
                            If wasEmptySumm Then
                                Throw New ASException(Resources.FillDayAndSummsByOrder, "DaySummList")
                            End If
                        Else
                            If wasSumm Then wasEmptySumm = True
                        End If
                    Next
                    If summ = 0 Then Throw New ASException(QuataVik.Core.Resources.ValidateAmountGTZero, "DaySummList")
                Else
                    ' Other benefit codes need exactly besc rows, each with non-negative days and
                    ' amount, and a total amount above zero.
                    Dim besc As Integer = 4
                    If DaySummList.Count = besc Then
                        Dim totSumm = 0D
                        For Each row As WG_VacationCalc.MonthsDaySumm In DaySummList
                            If row.Day < 0 Then
                                Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgListEntryDay), "DaySummList")
                            End If
                            If row.Summ < 0 Then
                                Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, QuataVik.Core.Resources.Summa), "DaySummList")
                            End If
                            totSumm += row.Summ
                        Next
                        If totSumm = 0D Then
                            Throw New ASException(QuataVik.Core.Resources.ValidateAmountGTZero, "DaySummList")
                        End If
                    Else
                        Throw New ASException(String.Format(Resources.ErrDaySummListCount, besc))
                    End If
                End If
            ElseIf DocType = DocumentType.WG_VacationCalcDoc Then
                ' Vacation needs three rows. The current month must have a positive amount. The
                ' later months may be zero but not negative, and a third-month amount needs a
                ' next-month amount too: amounts 100, 0, 50 are rejected.
                If DaySummList.Count = 3 Then
                    If DaySummList(0).Day < 0 Then
                        Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgSummVacationCurrMonth), "DaySummList")
                    End If
                    If DaySummList(1).Day < 0 Then
                        Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgSummVacationNextMonth), "DaySummList")
                    End If
                    If DaySummList(2).Day < 0 Then
                        Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.ThirdMonthDay), "DaySummList")
                    End If
                    If DaySummList(0).Summ <= 0 Then
                        Throw New ASException(Resources.ValidateCurMonthSummPositive, "DaySummList")
                    End If
                    If DaySummList(1).Summ < 0 Then
                        Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.NextMonthSumm), "DaySummList")
                    End If
                    If DaySummList(2).Summ < 0 Then
                        Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.ThirdMonthSumm), "DaySummList")
                    End If
                    If DaySummList(2).Summ <> 0 AndAlso DaySummList(1).Summ = 0 Then
                        Throw New ASException(Resources.WgVacThirdMonthSummValid, "DaySummList")
                    End If
                Else
                    Throw New ASException(String.Format(Resources.ErrDaySummListCount, 3))
                End If
                ' The forward range for the 943 check follows the furthest month that has an
                ' amount: the third month gives Three, the next month gives Two, and
                ' otherwise One is used.
                If Not StoredInDb Then
                    If DaySummList(2).Summ <> 0 Then
                        BOS.CS.CheckVacation943Code(EmplIDRespIn, WGCalcDate, Common.CommonConst.CheckVacationTypes.Vacation, Common.CommonConst.CheckMonthsForward.Three)
                    ElseIf DaySummList(1).Summ <> 0 Then
                        BOS.CS.CheckVacation943Code(EmplIDRespIn, WGCalcDate, Common.CommonConst.CheckVacationTypes.Vacation, Common.CommonConst.CheckMonthsForward.Two)
                    Else
                        BOS.CS.CheckVacation943Code(EmplIDRespIn, WGCalcDate, Common.CommonConst.CheckVacationTypes.Vacation, Common.CommonConst.CheckMonthsForward.One)
                    End If
                    ' The 947 and 948 checks run, like the 943 check, only for documents not
                    ' stored yet.
                    BOS.CS.CheckVacation947Code(EmplIDRespIn, Common.CommonConst.CheckVacationTypes.Vacation)
                    BOS.CS.CheckVacation948Code(EmplIDRespIn, WGCalcDate, Common.CommonConst.CheckVacationTypes.Vacation)
                End If
            Else
                ' Compensation documents keep their own Day and Summ on the WG_VacCompensation
                ' instance instead of using the month rows.
                Dim VacComp As WG_VacCompensation = Me
                If VacComp.Day < 0 Then
                    Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, Resources.WgListEntryDay), "DaySummList")
                End If
                If VacComp.Summ < 0 Then
                    Throw New ASException(String.Format(Resources.FAFieldCantBeNegative, QuataVik.Core.Resources.Summa), "DaySummList")
                End If
            End If
        End If
        ' When ProcessStoreMode returns True, the whole write section below, including
        ' MyBase.Store, is skipped.
        If Not ProcessStoreMode(sr) Then
            ' Re-saving a stored document first removes its average rows, fact period and the
            ' employee's transactions, so the rewrites below do not add duplicates.
            If StoredInDb Then
                DeleteWGAverageList()
                DeleteWGFactPeriod()
                EmplIDList = New List(Of Integer)
                EmplIDList.Add(EmplIDRespIn)
                WGEngine.DeleteTrans(EmplIDRespIn)
            End If
            ' For vacation and benefit documents the document total is the sum of the month-row
            ' amounts; rows of 100, 40 and 0 give 140.
            If DocType <> DocumentType.WG_VacCompensationDoc Then
                Summ = 0D
                For Each row As WG_VacationCalc.MonthsDaySumm In DaySummList
                    Summ += row.Summ
                Next
            End If
            ' Wage entries are posted only for non-draft saves outside convert mode.
            If Not BOS.ConvertMode AndAlso Not sr.MakeDraft Then
                If DocType = DocumentType.WG_VacationCalcDoc Then
                    Dim tr As Boolean = False
                    ' tr decides whether later-month vacation postings go through the transit
                    ' account.
                    If Not String.IsNullOrWhiteSpace(SyntTransitAcc) Then
                        tr = True
                    End If
                    ' When the next month has an amount, the current month posts a 941 row with no
                    ' period date. The next month posts a 942 row on the document date and a 943
                    ' row on the first of the next month, both carrying that first day as their
                    ' period.
                    If DaySummList(1).Summ > 0 Then
                        WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, "941", DaySummList(0).Day, 0D, DaySummList(0).Summ, WGAvgWage, Nothing, Nothing, WGAvgCoeff, SyntExpAcc, "", False, ISN, "", "", 0D)
                        If tr Then
                            WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, "942", DaySummList(1).Day, 0D, DaySummList(1).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 1, 1), WGAvgCoeff, "", SyntTransitAcc, True, ISN, "", "", 0D)
                            WGEngine.AddWGEntriesRow(DateSerial(Year(DocDate), Month(DocDate) + 1, 1), EmplIDRespIn, "943", DaySummList(1).Day, 0D, DaySummList(1).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 1, 1), WGAvgCoeff, SyntExpAcc, SyntTransitAcc, True, ISN, "", "", 0D)
                        Else
                            WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, "942", DaySummList(1).Day, 0D, DaySummList(1).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 1, 1), WGAvgCoeff, SyntExpAcc, "", False, ISN, "", "", 0D)
                            WGEngine.AddWGEntriesRow(DateSerial(Year(DocDate), Month(DocDate) + 1, 1), EmplIDRespIn, "943", DaySummList(1).Day, 0D, DaySummList(1).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 1, 1), WGAvgCoeff, SyntExpAcc, "", False, ISN, "", "", 0D)
                        End If
                    Else
                        ' When only the current month has an amount, a single 941 row is posted
                        ' with the document date as its period.
                        WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, "941", DaySummList(0).Day, 0D, DaySummList(0).Summ, WGAvgWage, Nothing, DocDate, WGAvgCoeff, SyntExpAcc, "", False, ISN, "", "", 0D)
                    End If
                    ' The third month repeats the next-month pair of rows, dated on the first day
                    ' two months after the document month. DateSerial rolls month 11 plus 2 into
                    ' January of the next year.
                    If DaySummList(2).Summ > 0 Then
                        If tr Then
                            WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, "942", DaySummList(2).Day, 0D, DaySummList(2).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 2, 1), WGAvgCoeff, "", SyntTransitAcc, True, ISN, "", "", 0D)
                            WGEngine.AddWGEntriesRow(DateSerial(Year(DocDate), Month(DocDate) + 2, 1), EmplIDRespIn, "943", DaySummList(2).Day, 0D, DaySummList(2).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 2, 1), WGAvgCoeff, SyntExpAcc, SyntTransitAcc, tr, ISN, "", "", 0D)
                        Else
                            WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, "942", DaySummList(2).Day, 0D, DaySummList(2).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 2, 1), WGAvgCoeff, SyntExpAcc, "", False, ISN, "", "", 0D)
                            WGEngine.AddWGEntriesRow(DateSerial(Year(DocDate), Month(DocDate) + 2, 1), EmplIDRespIn, "943", DaySummList(2).Day, 0D, DaySummList(2).Summ, WGAvgWage, Nothing, DateSerial(Year(DocDate), Month(DocDate) + 2, 1), WGAvgCoeff, SyntExpAcc, "", False, ISN, "", "", 0D)
                        End If
                    End If
                ElseIf DocType = DocumentType.WG_SocBenefitCalcDoc Then
                    Dim doc As WG_SocBenefitCalc = Me
                    ' A benefit posts one row under its benefit code, with the days of all rows
                    ' added up, the document total, the first of the document month as period, and
                    ' a zero coefficient.
                    Dim dayCnt As Integer = 0
                    For Each row As WG_VacationCalc.MonthsDaySumm In DaySummList
                        dayCnt += row.Day
                    Next
                    WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, doc.BenefitType, dayCnt, 0D, Summ, WGAvgWage, Nothing, New DateTime(DocDate.Year, DocDate.Month, 1), 0D, SyntExpAcc, "", False, ISN, "", "", 0D)
                Else
                    Dim VacComp As WG_VacCompensation = Me
                    ' Compensation posts a 945 row only for a positive amount.
                    If VacComp.Summ > 0 Then
                        WGEngine.AddWGEntriesRow(DocDate, EmplIDRespIn, "945", VacComp.Day, 0D, VacComp.Summ, WGAvgWage, Nothing, Nothing, WGAvgCoeff, SyntExpAcc, "", False, ISN, "", "", 0D)
                    End If
                End If
            End If
            ' Nothing is written for the period when either date is missing, which Store allows
            ' for vacation and compensation documents.
            If Not sr.MakeDraft AndAlso PeriodStart.HasValue AndAlso PeriodEnd.HasValue Then
                Using SQLComm As New SqlClient.SqlCommand()
                    SQLComm.Connection = BOS.Connection
                    SQLComm.CommandType = CommandType.StoredProcedure
                    SQLComm.CommandText = "asp_addWGFactPeriod"
                    With SQLComm
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = PeriodStart
                        .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = PeriodEnd
                        .ExecuteNonQuery()
                    End With
                End Using
            End If
            ' Rows are renumbered from 0 in list order, and the RowNum read by Load is not reused.
            ' Three rows loaded as 5, 7 and 9 are written back as 0, 1 and 2.
            Dim Ord As Short = 0
            For Each row As WG_VacationCalc.WGAvgWagesSpecificationRow In AvgSummsList
                Using SQLComm As New SqlClient.SqlCommand()
                    SQLComm.Connection = BOS.Connection
                    SQLComm.CommandType = CommandType.StoredProcedure
                    SQLComm.CommandText = "asp_addWGAverageList"
                    With SQLComm
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = Ord
                        .Parameters.Add("@YearMonth", SqlDbType.NVarChar, 7).Value = row.AvgYearMonth
                        .Parameters.Add("@Summa", SqlDbType.Money).Value = row.AvgSumm
                        .Parameters.Add("@Include", SqlDbType.Bit).Value = row.AvgInclude
                        .Parameters.Add("@BonusSumma", SqlDbType.Money).Value = row.AvgBonusSumm
                        .Parameters.Add("@Comment", SqlDbType.NVarChar, 50).Value = row.AvgComment
                        .Parameters.Add("@CommentCode", SqlDbType.SmallInt).Value = row.AvgCommentCode
                        ' The parameter was already given the value before the increment, so each
                        ' row keeps its own number.
                        Ord += 1
                        .ExecuteNonQuery()
                    End With
                End Using
            Next
            If Not BOS.ConvertMode Then
                If Not sr.MakeDraft Then
                    ' The entries added above become transactions only for non-draft saves.
                    WGEngine.WGMakeTransactions()
                End If
                ' With the immediate salary option on, the employee's salary is recalculated and
                ' its transactions made, even for drafts.
                If BOS.Params.WgCalcSalaryAtOnce Then
                    WGEngine.CalcSalaryForOneEmployee(EmplIDRespIn, True, True)
                    WGEngine.WGMakeTransactions()
                End If
            End If
            ' The base document is stored last, after the wage entries and side tables have been
            ' written.
            MyBase.Store(sr)
        End If
    End Sub

    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        ' A vacation document is blocked from deletion while entries exist that are based on its
        ' 943 rows; this check comes before any other validation.
        If DocType = DocumentType.WG_VacationCalcDoc Then Check943Entries()
        ValidateDelete()
        ' The average rows and fact period are removed only on a full delete; a plain delete
        ' leaves them in their tables.
        If IsFullDelete Then
            DeleteWGAverageList()
            DeleteWGFactPeriod()
        End If
        MyBase.Delete(IsFullDelete)
        EmplIDList = New List(Of Integer)
        EmplIDList.Add(EmplIDRespIn)
        ' The employee's transactions are dropped after the base delete, and salary is
        ' recalculated for that employee when the immediate option is on.
        WGEngine.DeleteTrans(EmplIDRespIn)
        If BOS.Params.WgCalcSalaryAtOnce Then WGEngine.CalcSalary(EmplIDList, 0)
    End Sub

    Private Sub ValidateDelete()
        Dim WGCalcDocType As String = DecodeDocType(DocType, False)
        ' Calculation-date and entry checks apply only to live documents; the working-period check
        ' applies to every document.
        If Not IsDraftOrDeleted Then
            BOS.CS.CheckWGCalcDate(DocDate, WGCalcDocType, False, True, "Date")
            BOS.CS.CheckEntriesSingle(EmplIDRespIn, False, Nothing)
            Dim WGCalcDate As DateTime = BOS.Params.WgCalcDate.Value
            Dim calcMonthNDate As DateTime = DateSerial(Year(WGCalcDate), Month(WGCalcDate), 1)
            Dim calcMonthNPrevMonthDate As Date = DateAdd("d", -1, DateSerial(Year(WGCalcDate), Month(WGCalcDate) + 1, 1))
        End If
        BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
    End Sub

    Friend Overrides Function Clone() As Document
        ' Copying is not supported for these wage documents; any attempt raises an error.
        Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.NotExistCopyForWGDocs)
    End Function

    Protected Sub DeleteWGAverageList()
        Using SQLComm As New SqlCommand()
            With SQLComm
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteWGAverageList"
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    Protected Sub DeleteWGFactPeriod()
        Using SQLComm As New SqlCommand()
            With SQLComm
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteWGFactPeriod"
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        ' Export produces one exchange object filled by CopyDocForExport, returned as a
        ' single-element array.
        Dim VacDocInner As New QuataVik.Accountant.BusinessObjects.Exchange.WGVacationCalc
        CopyDocForExport(VacDocInner)
        Return New Core.Exchange.ExchangeBase() {VacDocInner}
    End Function

    Protected Sub CopyDocForExport(ByVal VacDocInner As QuataVik.Accountant.BusinessObjects.Exchange.WGVacationCalc)
        With VacDocInner
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Comment = Comment
            .EmployeeCode = EmplCode
            .PeriodEnd = PeriodEnd
            .PeriodStart = PeriodStart
            .AverageCoefficient = WGAvgCoeff
            .AverageWage = WGAvgWage
            .DailyAverage = WGDailyAvg
            .MonthQuantity = WGMonthQty
            .SyntExpenseAccount = SyntExpAcc
            .SyntTransitAccount = SyntTransitAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .MonthAverageSpecification = New List(Of BusinessObjects.Exchange.WGAvgWagesSpecificationRow)
            Dim WGAvgWagesSpecificationRowInner As BusinessObjects.Exchange.WGAvgWagesSpecificationRow
            Dim MonthsDaySummInner As BusinessObjects.Exchange.MonthsDaySumm
            ' Each average row is copied with its month, amounts, include flag and comment code;
            ' the comment text and RowNum are not part of the exported row.
            For Each row As WGAvgWagesSpecificationRow In AvgSummsList
                WGAvgWagesSpecificationRowInner = New BusinessObjects.Exchange.WGAvgWagesSpecificationRow()
                WGAvgWagesSpecificationRowInner.AverageYearMonth = row.AvgYearMonth
                WGAvgWagesSpecificationRowInner.AverageAmount = row.AvgSumm
                WGAvgWagesSpecificationRowInner.AverageInclude = row.AvgInclude
                WGAvgWagesSpecificationRowInner.AverageBonusAmount = row.AvgBonusSumm
                WGAvgWagesSpecificationRowInner.AverageCommentCode = row.AvgCommentCode
                .MonthAverageSpecification.Add(WGAvgWagesSpecificationRowInner)
            Next
            .MonthsDaySpecification = New List(Of BusinessObjects.Exchange.MonthsDaySumm)
            ' Month rows are exported with their year-month, day and amount; WorkingDays is not
            ' carried over.
            For Each row As MonthsDaySumm In DaySummList
                MonthsDaySummInner = New BusinessObjects.Exchange.MonthsDaySumm()
                MonthsDaySummInner.YearMonth = row.YearMonth
                MonthsDaySummInner.Day = row.Day
                MonthsDaySummInner.Amount = row.Summ
                .MonthsDaySpecification.Add(MonthsDaySummInner)
            Next
            ' IsDraft takes IsDraftOrDeleted, so a deleted document is exported with both flags
            ' set.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
        End With
    End Sub

    ''' <summary>
    ''' Looks up the account code for a fee-hold code in WFEESHOLDS. It returns the first matching
    ''' row's value, or an empty string when no row matches.
    ''' </summary>
    Public Function GetExpAcc(ByVal FeeHoldCode As String) As String
        Using sqlCmd As New SqlClient.SqlCommand
            sqlCmd.Connection = BOS.Connection
            sqlCmd.CommandText = "SELECT fACCCODE FROM WFEESHOLDS WHERE fCODE = @Code "

            ' The code is sent as a fixed three-character value, matching codes such as those
            ' posted by Store.
            sqlCmd.Parameters.Add("@Code", SqlDbType.NChar, 3).Value = FeeHoldCode
            Using sqlReader As SqlDataReader = sqlCmd.ExecuteReader
                With sqlReader
                    If sqlReader.Read Then
                        Return .GetString(.GetOrdinal("fACCCODE"))
                    Else
                        Return ""
                    End If
                End With
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Finds ledger entries whose base is the base of one of this document's 943 wage rows, where
    ''' that base is a different document from this one. Any such row blocks the delete.
    ''' </summary>
    Private Sub Check943Entries()
        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandText = " SELECT fBASE " & vbCrLf & _
                              " FROM ENTRIES " & vbCrLf & _
                              " WHERE fBASE IN " & vbCrLf & _
                              "    (" & vbCrLf & _
                              "     SELECT fBASE " & vbCrLf & _
                              "     FROM WENTRIES " & vbCrLf & _
                              "     WHERE fOPISN=@ISN AND fFEEHOLD=@FH943 AND fOPISN<>fBASE" & vbCrLf & _
                              "    ) "
            cmd.Parameters.Add("@FH943", SqlDbType.NChar, 3).Value = "943"
            cmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN

            Using dt As SqlDataReader = cmd.ExecuteReader()
                ' Any row at all is enough to refuse the delete; the values read are not used.
                If dt.HasRows Then
                    Throw New ASException(Resources.ExistFH943Entries)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Grid row for one month of the average-wage specification, loaded by Load, written by Store
    ''' and exported by CopyDocForExport.
    ''' </summary>
    Public Class WGAvgWagesSpecificationRow
        Inherits Core.DocumentGridRow

        Sub New()
            ' AvgYearMonth starts as an empty string rather than Nothing; the other properties
            ' keep their defaults.
            AvgYearMonth = ""

        End Sub
        <QuataVik.Core.DocumentGridColumnAttribute("AvgYearMonth")> _
        Public Property AvgYearMonth() As String

        <QuataVik.Core.DocumentGridColumnAttribute("AvgSumm")> _
        Public Property AvgSumm() As Decimal

        <QuataVik.Core.DocumentGridColumnAttribute("AvgInclude")> _
        Public Property AvgInclude() As Boolean

        <QuataVik.Core.DocumentGridColumnAttribute("AvgBonusSumm")> _
        Public Property AvgBonusSumm() As Decimal

        <QuataVik.Core.DocumentGridColumnAttribute("AvgComment")> _
        Public Property AvgComment() As String

        <QuataVik.Core.DocumentGridColumnAttribute("AvgCommentCode")> _
        Public Property AvgCommentCode() As Short

        <QuataVik.Core.DocumentGridColumnAttribute("RowNum")> _
        Public Property RowNum() As Short

        ''' <summary>
        ''' The shared constructor runs once per type before first use, registering non-negative
        ''' checks for the two amount columns.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(WGAvgWagesSpecificationRow), False,
                                       New Dictionary(Of String, Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                                            {"AvgSumm", AddressOf ValidateAvgSumm},
                                            {"AvgBonusSumm", AddressOf ValidateAvgBonusSumm}})
        End Sub

        Private Shared Sub ValidateAvgSumm(ByVal row As WGAvgWagesSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.AvgSumm, info, Core.Resources.Summa)
        End Sub

        Private Shared Sub ValidateAvgBonusSumm(ByVal row As WGAvgWagesSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.AvgBonusSumm, info, Resources.SummWithPartial)
        End Sub

    End Class

    ''' <summary>
    ''' Grid row for one month of days and amount, serialized by index in the document body and used
    ''' by position in Store.
    ''' </summary>
    Public Class MonthsDaySumm
        Inherits Core.DocumentGridRow

        <QuataVik.Core.DocumentGridColumnAttribute("YearMonth")>
        Public Property YearMonth() As String

        <QuataVik.Core.DocumentGridColumnAttribute("WorkingDays")>
        Public Property WorkingDays() As Integer

        <QuataVik.Core.DocumentGridColumnAttribute("Day")>
        Public Property Day() As Integer

        <QuataVik.Core.DocumentGridColumnAttribute("Summ")>
        Public Property Summ() As Decimal

        ''' <summary>
        ''' Registers non-negative checks for Day, Summ and WorkingDays once for the type;
        ''' WorkingDays is added after the initializer to the same dictionary.
        ''' </summary>
        Shared Sub New()
            Dim validators As New Dictionary(Of String, Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                                            {"Day", AddressOf ValidateDay},
                                            {"Summ", AddressOf ValidateSumm}}
            validators.Add("WorkingDays", AddressOf ValidateWorkingDays)
            RegisterPropertyValidators(GetType(MonthsDaySumm), False, validators)
        End Sub

        Private Shared Sub ValidateDay(row As MonthsDaySumm, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.Day, info, Resources.WgListEntryDay)
        End Sub

        Private Shared Sub ValidateSumm(row As MonthsDaySumm, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.Summ, info, Core.Resources.Summa)
        End Sub

        Private Shared Sub ValidateWorkingDays(row As MonthsDaySumm, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.WorkingDays, info, Resources.WorkingDays)
        End Sub

    End Class

End Class

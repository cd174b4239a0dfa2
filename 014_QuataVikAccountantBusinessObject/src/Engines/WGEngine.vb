' Computes monthly payroll entries for employees, stores them in the WENTRIES table, and keeps
' each employee's HR history (department, position, hire and dismissal data) in step with HR
' documents. CalcSalary clears the shared WGEntriesRowsList and calls CalcSalaryForOneEmployee for
' each employee. That method deletes the month's earlier calculated rows, gets net salary, debt
' and tax amounts from CalcTaxes, and queues one row per non-zero result through AddWGEntriesRow.
' WGMakeTransactions then inserts every queued row with one stored-procedure call per row.
' CalcTaxes grosses up hour-rated entries through CalcBackAndCoeffSumm, which calls
' CalcNetSummWitSocialTaxes repeatedly until the net converges. Every database call uses
' BOS.Connection, and the methods that read the base document's ISN need the constructor that
' takes a Document.
Imports QuataVik.Core

Namespace Engines
''' <summary>
''' One instance collects rows across AddWGEntriesRow calls and keeps the 942 check state between
''' them, so the same instance should be used from the calculation through WGMakeTransactions.
''' </summary>
Public Class WGEngine
    ''' <summary>
    ''' AddWGEntriesRow fills this queue and WGMakeTransactions reads it. It is cleared at the start
    ''' of CalcSalary, or by CalcSalaryForOneEmployee when asked to clear it. WGMakeTransactions
    ''' does not empty it, so calling it again without clearing inserts the same rows a second time.
    ''' </summary>
    Protected Friend WGEntriesRowsList As New List(Of WGEntriesRow)

    ''' <summary>
    ''' Set to True when a 942 row is added and never reset for the life of the instance.
    ''' AddWGEntriesRow uses it with sFHAverageCalc942 to refuse a later 943 row that has the same
    ''' average-wages setting.
    ''' </summary>
    Private bFH942Code As Boolean

    ''' <summary>
    ''' Holds the FHAverageWages value of the most recent 942 row added by this instance, so a later
    ''' 943 row can be compared against it.
    ''' </summary>
    Private sFHAverageCalc942 As String

    ''' <summary>
    ''' Source of the connection, the calculation parameters (WgCalcDate, WgRoundDegree, tax
    ''' percents), the caches, and the CS() helper that loads WENTRIES rows.
    ''' </summary>
    Protected BOS As BusinessObjectsServer
    ''' <summary>
    ''' Stays Nothing when the one-argument constructor is used. AddWGEntriesRow and
    ''' WGMakeTransactions test for that case. DeleteTrans, DeleteHRDocTrans and
    ''' UpdateWENTRIESRowsAfterGenerateSyntEntries read its properties without a test, so they need
    ''' a document.
    ''' </summary>
    Private mBaseDocument As Document

    ''' <summary>
    ''' Input row for the CalcSalary overload that takes rows. That overload reads only EmplID;
    ''' Department is carried but not used there.
    ''' </summary>
    Public Class WGCalcSalaryRow
        Inherits QuataVik.Core.DocumentGridRow
        Public EmplID As Integer
        Public Department As String
    End Class

    ''' <summary>
    ''' In-memory copy of one WENTRIES row. The FH fields are copied from the WFEESHOLDS record for
    ''' the row's fee/hold code, and the Empl fields come from the employee cache when
    ''' AddWGEntriesRow builds the row. WGMakeTransactions passes nearly every field to its own
    ''' stored-procedure parameter.
    ''' </summary>
    Public Class WGEntriesRow
        Inherits QuataVik.Core.DocumentGridRow

        Public dDate As Date           'wentries.fDate
        Public FactDATE As Date       'wentries.fFACTDATE
        Public VacDate As Object       'wentries.fVACDATE

        Public SummaR As Decimal    'Նախատեսվածքի գումարը
        Public Summa As Decimal
        Public SummaIncTax As Decimal
        ''' <summary>
        ''' AddWGEntriesRow fills this with the employee social amount when both the code and the
        ''' employee have the social flag, or with the reduced employer pension for code 900. The
        ''' payment calculation stores the social share here.
        ''' </summary>
        Public SummMandPens As Decimal
        Public SummStampFee As Decimal

        Public EmplID As Integer                                            'wentries.fEMPLID

        Public Department As String

        Public FeeHold As String
        Public FHType As String
        Public TabCode As String
        Public Coeff As Decimal
        Public FHVarrs As Boolean
        Public FHIncomeTax As Boolean
        Public FHCalcDue As Boolean
        Public FHTradeunionDues As Boolean = False
        Public FHIncomeType As String
        Public FHReducedIncome As Boolean
        Public FHAverageWages As String
        Public FHMandPens As Boolean = False
        Public FHEmplPens As Boolean
        Public FHEmployeeSocial As Boolean = False
        Public FHEmployerSocial As Boolean = False

        Public EmplRezidence As Boolean
        Public EmplIncomeTax As Boolean
        Public EmplReducePension As Boolean
        Public EmplStampFee As String = ""
        Public EmplParticipation As String
        Public EmplEmplPerc As Decimal = 0
        Public EmplEmplSumm As Decimal = 0
        Public EmplTradeUnionPerc As Decimal = 0
        Public EmplEmployeeSocial As Boolean = False
        Public EmplEmployerSocial As Boolean = False

        Public GenDays As Decimal
        Public GenHours As Decimal

        Public Days As Decimal
        Public Hours As Decimal
        Public PaidBy As String
        Public Acc As String
        Public AccCorr As String
        ''' <summary>
        ''' -1 means no partner is attached. AddWGEntriesRow sets PartID or PartIDCor only for some
        ''' codes, and the -1 is passed to the procedure unchanged.
        ''' </summary>
        Public PartID As Integer = -1
        Public PartIDCor As Integer = -1
        Public AnalyticGroup1 As String
        Public AnalyticGroup2 As String
        Public SplitVacEntries As Boolean

        ''' <summary>
        ''' Key of the stored WENTRIES row. CalcTaxes uses it to write recalculated SummaR values
        ''' back through asp_editWentries_CalcTaxes3.
        ''' </summary>
        Public RowID As Integer
        Public Base As Guid
        ''' <summary>
        ''' AddWGEntriesRow always sets Base equal to OPISN. The payment calculation uses OPISN to
        ''' find the stored 971 row it updates.
        ''' </summary>
        Public OPISN As Guid

        Public EmplCode As String = ""
        Public EmplName As String = ""
    End Class

    ''' <summary>
    ''' Document-bound constructor. The document supplies the analytic groups, the OPISN for non-tax
    ''' rows, and the ISN used by the delete and update methods.
    ''' </summary>
    Protected Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal Document As Document)
        Me.BOS = BOS
        Me.mBaseDocument = Document
    End Sub

    ''' <summary>
    ''' Constructor without a document. AddWGEntriesRow then takes OPISN from its argument or a new
    ''' Guid, and WGMakeTransactions sends empty analytic groups.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.BOS = BOS
    End Sub

    ''' <summary>
    ''' Count is ByRef and is only incremented, so the caller receives its starting value plus the
    ''' number of employees whose calculation changed something. Rows are queued per employee, and
    ''' nothing is inserted until all employees have been processed.
    ''' </summary>
    Sub CalcSalary(ByVal EmplIDsList As List(Of Integer), Optional ByRef Count As Integer = 0)
        Dim bCalc As Boolean

        ' Clear WGEntriesRowsList for one account calculation
        WGEntriesRowsList.Clear()

        For Each EmplID As Integer In EmplIDsList
            bCalc = CalcSalaryForOneEmployee(EmplID)
            If bCalc Then
                Count += 1
            End If
        Next

        ' Create transactions
        WGMakeTransactions()
    End Sub

    ''' <summary>
    ''' Same flow as the list-of-IDs overload, but the count is local and discarded. Each row
    ''' contributes only its EmplID.
    ''' </summary>
    Protected Friend Sub CalcSalary(ByVal EmplRowsList As List(Of WGEngine.WGCalcSalaryRow))

        Dim bCalc As Boolean
        Dim Count As Integer = 0

        ' Clear WGEntriesRowsList for one account calculation
        WGEntriesRowsList.Clear()

        For Each EmplRow As WGEngine.WGCalcSalaryRow In EmplRowsList
            bCalc = CalcSalaryForOneEmployee(EmplRow.EmplID)
            If bCalc Then
                Count += 1
            End If
        Next

        ' Create transactions
        WGMakeTransactions()

    End Sub

    ' Calc salary for ONE employee only
    Protected Friend Function CalcSalaryForOneEmployee(ByVal EmplID As Integer, _
                                                              Optional ByVal bClearWGEntriesRowsList As Boolean = False, _
                                                              Optional ByVal DeleteCalc As Boolean = True) As Boolean

        ' Օգտագործվող փոփոխականների նկարագրություները տես NetSalaryTaxesCalculations.xlsx ֆայլում 

        Dim curNetSalary As Decimal         'Զուտ աշխատավարձը                        
        Dim curDebtSumm As Decimal          'Պարտքի գումարը (եթե այն պետք է գանձվի աշխատավարձից)
        Dim curTradeUnionSumm As Decimal    'Արհմիության անդամավճարի գումարը
        Dim curTradeUnionBaseSumm As Decimal    'Գումարը որից պետք է գանձել արհմիության անդամավճարը
        Dim curIncTaxSumm As Decimal        'Եկամտի հարկի գումարը
        Dim curIncTaxBaseSumm As Decimal    'Գումարը որից պետք է գանձել եկամտի հարկը
        Dim curMandPensSumm As Decimal      'Պարտադիր կուտակային կենսաթոշակի գումարը
        Dim curMandPensBaseSumm As Decimal  'Գումարը որից պետք է գանձել կուտակային կենսաթոշակը
        Dim curEmplPensSumm As Decimal      'Աշխատողական կուտակային կենսաթոշակի գումարը
        Dim curEmplPensBaseSumma As Decimal 'Գումարը որից պետք է գանձել աշխատողական կուտակային կենսաթոշակը
        Dim curEmployeeSocialSumm As Decimal    'Աշխատակազմի կողմից սոցիալական վճարների գումարը
        Dim curEmployeeSocialBaseSumm As Decimal    'Գումարը որից պետք է գանձել Աշխատակազմի կողմից սոցիալական վճարները
        Dim curEmployerSocialSumm As Decimal    'Աշխատանքային դեպքերի համար նախատեսված կողմից սոցիալական վճարների գումարը
        Dim curEmployerSocialBaseSumm As Decimal    'Գումարը որից պետք է գանձել աշխատանքային դեպքերի համար նախատեսված կողմից սոցիալական վճարները
        Dim curTaxableEmployerPens As Decimal     'Պարտադիր կուտակային կենսաթոշակին գումարը հաշվվող աշխատողական կուտակային կենսաթոշակի գումարը
        Dim curStampFeeSumm As Decimal
        Dim sStampFeeFHCode As String = String.Empty       'Նախատեսվածքի օժանդակությունների նախատեվածքներից կտրվող գանձապետական տուրքի նախատևածքի կոդը
        Dim FactDate As Date                'Կատարման ամսաթիվը
        Dim dFirstCalcDate As Date          'Առաջին հաշվարկի ամսաթիվը


        ' The calculation date comes from the WgCalcDate parameter, not from an argument. New rows
        ' are dated on the first of that month; for example, the 17th of a month becomes the 1st
        ' of the same month. The deletion uses that first day as well.
        FactDate = BOS.Params().WgCalcDate
        dFirstCalcDate = DateSerial(Year(FactDate), Month(FactDate), 1)
        ' Callers that batch several employees leave this False so earlier employees' rows stay
        ' queued. A single standalone calculation can pass True to start from an empty queue.
        If bClearWGEntriesRowsList Then WGEntriesRowsList.Clear()

        ' The result becomes True if the deletion removed any rows or if at least one new row is
        ' queued below. That lets CalcSalary count an employee whose old rows were removed even
        ' when no new row is produced.
        CalcSalaryForOneEmployee = False
        ' The old rows must be removed before CalcTaxes runs, because CalcTaxes excludes the tax
        ' and result codes when it loads and would otherwise ignore old rows. Without the
        ' deletion, a second run would leave the old tax rows in place and add new ones beside
        ' them.
        If DeleteCalc Then
            Using AccountantSqlCommand As New SqlClient.SqlCommand
                With AccountantSqlCommand
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_deleteWentries_CalcOneSalary1"
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dFirstCalcDate
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    ' Delete WEntries rows
                    .ExecuteNonQuery()

                    ' The procedure reports through the @RowCount output how many rows it removed.
                    ' Any positive number marks the employee as changed.
                    If CInt(.Parameters("@RowCount").Value) > 0 Then CalcSalaryForOneEmployee = True
                End With
            End Using
        End If

        ' ------------------- Handle Employee Additional Taxes ---------------------- 
        ' Get employee taxes

        CalcTaxes(EmplID, _
                curNetSalary, _
                curDebtSumm, _
                curTradeUnionSumm, _
                curTradeUnionBaseSumm, _
                curIncTaxSumm, _
                curIncTaxBaseSumm, _
                curMandPensSumm, _
                curMandPensBaseSumm, _
                curEmplPensSumm, _
                curEmplPensBaseSumma, _
                curEmployeeSocialSumm, _
                curEmployeeSocialBaseSumm, _
                curEmployerSocialSumm, _
                curEmployerSocialBaseSumm, _
                curTaxableEmployerPens, _
                curStampFeeSumm, _
                sStampFeeFHCode _
            )


        ' ------------------- Create debt transactions --------------------
        If curDebtSumm <> 0 Then
            ' CalcTaxes returns debt as the sum of negative net salaries from the previous month,
            ' so it is negative. Abs makes both amounts positive; for example, a net of -150 last
            ' month gives a 905 row of 150.
            CalcSalaryForOneEmployee = True
            AddWGEntriesRow(FactDate, EmplID, "905", 0, 0, System.Math.Abs(curDebtSumm), System.Math.Abs(curDebtSumm), dFirstCalcDate)
        End If

        ' --------------------- Create trade union transactions --------------
        If curTradeUnionSumm <> 0 OrElse curTradeUnionBaseSumm <> 0 Then
            ' Write WENTRIES row
            CalcSalaryForOneEmployee = True
            ' A row is written when either the amount or its base is non-zero. A base with zero
            ' tax still produces a row, which keeps the base on record. Summa carries the base,
            ' and SummaR carries the amount.
            AddWGEntriesRow(FactDate, EmplID, "904", 0, 0, curTradeUnionSumm, curTradeUnionBaseSumm, dFirstCalcDate)
        End If

        ' -------------------------------- Create Income tax transactions ---------------------- 
        If curIncTaxSumm <> 0 OrElse curIncTaxBaseSumm <> 0 Then
            ' Write WENTRIES row
            CalcSalaryForOneEmployee = True
            ' The income tax row uses code 911. SummaR holds the tax and Summa holds the base it
            ' was taken from, and the same amount-and-base pattern holds for the pension and
            ' social rows that follow.
            AddWGEntriesRow(FactDate, EmplID, "911", 0, 0, curIncTaxSumm, curIncTaxBaseSumm, dFirstCalcDate)
        End If

        ' ---------------------- Create Pension transactions ----------------
        If curMandPensSumm <> 0 OrElse curMandPensBaseSumm <> 0 Then
            ' Write WENTRIES row
            CalcSalaryForOneEmployee = True
            ' Mandatory pension row with code 903. It is written only when CalcTaxes returns a
            ' non-zero amount or base.
            AddWGEntriesRow(FactDate, EmplID, "903", 0, 0, curMandPensSumm, curMandPensBaseSumm, dFirstCalcDate)
        End If

        ' --------------------------------------- Create Employee Social Taxes transactions ------------------------------
        If curEmployeeSocialSumm <> 0 OrElse curEmployeeSocialBaseSumm <> 0 Then
            ' Write WENTRIES row
            CalcSalaryForOneEmployee = True
            ' Employee social contribution row with code 907. In CalcNetSummWitSocialTaxes this
            ' amount is also deducted from the income-tax base before the tax is taken.
            AddWGEntriesRow(FactDate, EmplID, "907", 0, 0, curEmployeeSocialSumm, curEmployeeSocialBaseSumm, dFirstCalcDate)

        End If

        ' --------------------------------------- Create Employer Social Taxes transactions ------------------------------
        If curEmployerSocialSumm <> 0 OrElse curEmployerSocialBaseSumm <> 0 Then
            ' Write WENTRIES row
            CalcSalaryForOneEmployee = True
            ' Employer social row with code 987. AddWGEntriesRow debits the configured employer
            ' social expense account for it, and the amount does not reduce net salary.
            AddWGEntriesRow(FactDate, EmplID, "987", 0, 0, curEmployerSocialSumm, curEmployerSocialBaseSumm, dFirstCalcDate)
        End If

        ' ------------------------------- Create Employer Pension transactions --------------------- 
        If curEmplPensSumm <> 0 OrElse curEmplPensBaseSumma <> 0 Then
            ' Write WENTRIES row 
            CalcSalaryForOneEmployee = True
            ' Employer pension row with code 900. The named argument passes the taxable employer
            ' pension, which AddWGEntriesRow stores in SummMandPens for this code.
            AddWGEntriesRow(FactDate, EmplID, "900", 0, 0, curEmplPensSumm, curEmplPensBaseSumma, dFirstCalcDate, SummaEmployerPensReduced:=curTaxableEmployerPens)
        End If

        ' --------------------------------------- Աշխատավարձ
        If curNetSalary <> 0 Then
            ' Write WENTRIES row
            CalcSalaryForOneEmployee = True
            ' Net salary row with code 951. A negative net is stored as it is, and next month's
            ' net calculation reads negative 951 rows of the previous month as debt that it holds
            ' back.
            AddWGEntriesRow(FactDate, EmplID, "951", 0, 0, curNetSalary, curNetSalary, dFirstCalcDate)
        End If

        ' --------------------------------------- Create Stamp fee transactions ------------------------------
        If curStampFeeSumm <> 0 AndAlso Not String.IsNullOrWhiteSpace(sStampFeeFHCode) Then
            ' Both a non-zero amount and a non-blank code are required, because the code itself
            ' becomes the row's fee/hold code.
            CalcSalaryForOneEmployee = True
            ' Write WENTRIES row
            AddWGEntriesRow(FactDate, EmplID, sStampFeeFHCode, 0, 0, curStampFeeSumm, curStampFeeSumm, dFirstCalcDate)
        End If

    End Function

    ' Calc income and social taxes by actual payments for selected employee 
    Sub CalcIncomeAndSocTaxByPaymentsForOneEmpl(ByVal EmplID As Integer, ByVal CalcDate As Date, Optional ByVal calcSalary As Boolean = True)
        ' These three totals count what has already been assigned to earlier payment rows. When
        ' the month has a salary row, they let later payment rows be limited to what remains.
        Dim sIncTaxOnPayment As Decimal         'Ստուգվող օրվա դրությամբ վճարված գումարի հարկվող մասի չափը որը չի արտահայտված տոկոսներով
        Dim sMandPensOnPayment As Decimal       'Ստուգվող օրվա դրությամբ վճարված գումարի կուտակային կենսաթոշակը որը չի արտահայտված տոկոսներով
        Dim sStampFeeOnPayment As Decimal       'Ստուգվող օրվա դրությամբ վճարված գումարի հարկվող աշխատողական կուտակային մասի չափը որը չի արտահայտված տոկոսներով
        Dim WGEntriesRows As New List(Of WGEntriesRow)
        Dim dDateBegin As Date
        Dim dDateEnd As Date
        Dim dIncomeTaxPercent As Decimal
        Dim cmd2 As String
        Dim HasSALARY As Boolean

        ' First and last day of the calculation month. Month + 1 in December rolls DateSerial into
        ' January of the next year, and subtracting one day gives the month's last day, for
        ' example the 29th of February in a leap year.
        dDateBegin = DateSerial(Year(CalcDate), Month(CalcDate), 1)
        dDateEnd = DateAdd("d", -1, DateSerial(Year(CalcDate), Month(CalcDate) + 1, 1))

        sIncTaxOnPayment = 0
        sMandPensOnPayment = 0
        sStampFeeOnPayment = 0

        Dim sIncTaxSummLastSameEmpl As Decimal
        Dim sMandatoryPensionSummLastSamEmpl As Decimal
        Dim sStampFeeProportionsumm As Decimal
        Dim sStampFeesumm As Decimal


        dIncomeTaxPercent = BOS.Params().WgIncomeTaxPercent
        sIncTaxSummLastSameEmpl = 0
        sMandatoryPensionSummLastSamEmpl = 0
        sStampFeeProportionsumm = 0
        sStampFeesumm = 0

        HasSALARY = False

        ' The salary is recalculated first when asked, so the totals read below are current.
        ' CalcIncomeTaxByPayments passes False because it has already called CheckCalcSalarySingle
        ' itself.
        If calcSalary Then
            BOS.CS().CheckCalcSalarySingle(EmplID, CalcDate, True)
        End If

        Using SummSqlCommand As New SqlClient.SqlCommand
            With SummSqlCommand
                .Connection = BOS.Connection
                ' Sums SummR for the month's rows that are either not of type 9, or whose fee/hold
                ' code matches the condition CreateListCondition builds from the listed codes.
                ' GROUP BY fEMPLID yields no row when nothing matches, so Read returns False and
                ' the sum stays 0 instead of reading a null.
                cmd2 = "SELECT Sum(fSUMMR) AS SummR " & _
                        "FROM WENTRIES " & _
                        "WHERE fDATE BETWEEN @DateBegin AND @DateEnd " & _
                              "AND fEMPLID = @EmplID " & _
                              "AND (fFHTYPE <> '9' " & _
                              "   OR " & StringExtension.CreateListCondition("+ 920 921 922 924 941 942 945 946 947", "fFEEHOLD", " ", False) & _
                                   " ) " & _
                        "GROUP BY fEMPLID "


                .CommandText = cmd2
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dDateBegin
                .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dDateEnd

                ' Get employee taxes
                Using DocReader As SqlClient.SqlDataReader = .ExecuteReader
                    If DocReader.Read Then
                        sStampFeeProportionsumm = DocReader.GetDecimal(DocReader.GetOrdinal("SummR"))
                    End If
                End Using

            End With
        End Using

        ' Loads the month's 911, 907, 951 and 987 rows in document order. For 911 and 951 the last
        ' row's SummaR wins, because the value is assigned rather than added. The 907 and 987
        ' amounts are added into one social total.
        WGEntriesRows = BOS.CS().LoadWEntriesRowsByDocOrderNum(EmplID, dDateBegin, dDateEnd, _
                                                                StringExtension.CreateListCondition("+ 911 907 951 987", "fFEEHOLD", " ", True))
        'Assign employees opportunity income
        For Each WGEntriesRow As WGEntriesRow In WGEntriesRows
            Select Case WGEntriesRow.FeeHold
                Case "911"
                    sIncTaxSummLastSameEmpl = WGEntriesRow.SummaR
                Case "951"
                    sStampFeesumm = WGEntriesRow.SummaR
                    HasSALARY = True
                Case "907", "987"
                    sMandatoryPensionSummLastSamEmpl += WGEntriesRow.SummaR
            End Select
        Next

        ' The 971 rows of the month are the payment rows that the loop below assigns tax and
        ' social shares to.
        WGEntriesRows = BOS.CS().LoadWEntriesRowsByDocOrderNum(EmplID, dDateBegin, dDateEnd, _
                                                                StringExtension.CreateListCondition("+ 971", "fFEEHOLD", " ", True))

        'Assign employees actual payment

        For Each Row As WGEntriesRow In WGEntriesRows

            ' With no net salary row, each payment row receives the whole month's totals. The
            ' running totals are not advanced in this branch, so the subtractions leave the full
            ' values.
            If Not HasSALARY Then
                Row.SummaIncTax = sIncTaxSummLastSameEmpl - sIncTaxOnPayment
                Row.SummMandPens = sMandatoryPensionSummLastSamEmpl - sMandPensOnPayment
                Row.SummStampFee = sStampFeeProportionsumm - sStampFeeOnPayment

            Else
                ' A payment's share is its amount divided by itself plus the net salary. For
                ' example, a payment of 300 against a net of 700 gives 0.3, so an income tax of
                ' 100 assigns 30 to it. A zero denominator falls back to a full share.
                Dim curProportionPercent As Decimal = 1
                If Row.SummaR + sStampFeesumm <> 0 Then
                    curProportionPercent = Row.SummaR / (Row.SummaR + sStampFeesumm)
                Else
                    curProportionPercent = 1
                End If

                Dim iRoundDegree As Integer = BOS.Params().WgRoundDegree
                Row.SummaIncTax = (curProportionPercent * sIncTaxSummLastSameEmpl).RoundAs(iRoundDegree)
                Row.SummMandPens = (curProportionPercent * sMandatoryPensionSummLastSamEmpl).RoundAs(iRoundDegree)

                ' Caps the payment's income tax at what remains unassigned, so rounding across
                ' several payments cannot push the total above the month's income tax.
                If Row.SummaIncTax > sIncTaxSummLastSameEmpl - sIncTaxOnPayment Then
                    Row.SummaIncTax = sIncTaxSummLastSameEmpl - sIncTaxOnPayment
                End If

                ' The gross for the payment is rebuilt as its tax plus the paid amount plus its
                ' social share. For example, 30 + 300 + 15 gives 345, which is later sent as
                ' @GrossSumm.
                Row.SummStampFee = Row.SummaIncTax + Row.SummaR + Row.SummMandPens

                ' Advances the running totals so that the next payment row's cap is measured
                ' against what is still left.
                sIncTaxOnPayment += Row.SummaIncTax
                sMandPensOnPayment += Row.SummMandPens
                sStampFeeOnPayment += Row.SummStampFee
            End If
        Next
        ' Writes each 971 row's assigned tax, gross and social share back through the stored
        ' procedure, matched by its OPISN. The parameters are created once and only their values
        ' change per row.
        Using AccountantSqlCommand = New SqlClient.SqlCommand()
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_editWentries_CalcIncTaxByPay"
                .Parameters.Add("@IncTaxSumm", SqlDbType.Money)
                .Parameters.Add("@GrossSumm", SqlDbType.Money)
                .Parameters.Add("@SocTaxSumm", SqlDbType.Money)
                .Parameters.Add("@EmplID", SqlDbType.Money).Value = EmplID
                .Parameters.Add("@OpISN", SqlDbType.UniqueIdentifier)

                For Each row As WGEntriesRow In WGEntriesRows
                    If row.FeeHold = "971" Then
                        .Parameters("@IncTaxSumm").Value = row.SummaIncTax
                        .Parameters("@GrossSumm").Value = row.SummStampFee
                        .Parameters("@SocTaxSumm").Value = row.SummMandPens
                        .Parameters("@OpISN").Value = row.OPISN
                        .ExecuteNonQuery()
                    End If
                Next
            End With

        End Using
    End Sub

    ' Calc income tax by actual payments
    Sub CalcIncomeTaxByPayments(ByVal EmplIDsList As List(Of Integer), _
                                    ByVal CalcDate As Date, _
                                    Optional ByRef Count As Integer = 0)
        ' Only employees for whom CheckCalcSalarySingle returns True are counted and recalculated
        ' by payments. Any exception is rethrown as an ASException that carries only the original
        ' message.
        Dim bCalc As Boolean

        Try

            For Each EmplID As Integer In EmplIDsList
                bCalc = BOS.CS().CheckCalcSalarySingle(EmplID, CalcDate, False)
                If bCalc Then
                    Count += 1
                    CalcIncomeAndSocTaxByPaymentsForOneEmpl(EmplID, CalcDate, False)
                End If
            Next
        Catch ex As Exception
            Throw New ASException(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the net salary, debt, income tax and social amounts through ByRef arguments.
    ''' Pension, trade union and stamp fee are not calculated here: the varrs branch sets them to
    ''' zero and the end clears the stamp fee. When hour-rated (FHVarrs) rows exist, it grosses up
    ''' their SummaR to match their target amounts, saves those values, and reloads before the final
    ''' calculation.
    ''' </summary>
    Private Sub CalcTaxes(ByVal EmplID As Integer, _
                          ByRef NetSalary As Decimal, _
                          ByRef Debt As Decimal, _
                          ByRef TradeUnionSumm As Decimal, _
                          ByRef TradeUnionBaseSumm As Decimal, _
                          ByRef IncTaxSumm As Decimal, _
                          ByRef IncTaxBaseSumm As Decimal, _
                          ByRef MandPensSumm As Decimal, _
                          ByRef MandPensBaseSumm As Decimal, _
                          ByRef EmployerPensSumm As Decimal, _
                          ByRef EmployerPensBaseSumm As Decimal, _
                          ByRef EmployeeSocialSumm As Decimal, _
                          ByRef EmployeeSocialBaseSumm As Decimal, _
                          ByRef EmployerSocialSumm As Decimal, _
                          ByRef EmployerSocialBaseSumm As Decimal, _
                          ByRef TaxableEmployerPens As Decimal, _
                          ByRef StampFeeSumm As Decimal, _
                          ByRef StampFeeFHCode As String)
        Dim CalcDate As Date
        Dim iRoundDegree As Integer
        Dim dDateBegin As Date
        Dim dDateEnd As Date
        Dim FactList As List(Of WGEntriesRow)
        Dim curSumm As Decimal
        Dim iVarrsCount As Integer
        Dim iRowCount As Integer

        CalcDate = BOS.Params().WgCalcDate
        iRoundDegree = BOS.Params().WgRoundDegree
        dDateBegin = DateSerial(Year(CalcDate), Month(CalcDate), 1)
        dDateEnd = DateAdd("d", -1, DateSerial(Year(CalcDate), Month(CalcDate) + 1, 1))
        FactList = New List(Of WGEntriesRow)
        curSumm = 0
        iVarrsCount = 0

        ' Loads the month's rows excluding the tax and result codes, which this method produces
        ' rather than reads. Each FHVarrs row found adds to iVarrsCount.
        FactList = BOS.CS().LoadWEntriesRows(EmplID, dDateBegin, dDateEnd, _
                                             StringExtension.CreateListCondition("- 900 903 905 906 907 989 987 951 948 904 911", "fFEEHOLD", " ", True))
        For Each Row As WGEntriesRow In FactList
            If Row.FHVarrs Then
                iVarrsCount += 1
                If Not String.IsNullOrWhiteSpace(Row.TabCode) Then
                    ' Prorates by hours worked against the norm. For example, a Summa of 100000
                    ' with 80 hours of a 160-hour norm gives 50000, and a Coeff of 1.5 then gives
                    ' 75000. A row with a tab code and zero GenHours raises a
                    ' DivideByZeroException.
                    curSumm = Row.Summa * Row.Hours / Row.GenHours
                Else
                    curSumm = Row.Summa
                End If
                If Row.Coeff <> 0 AndAlso Row.Coeff <> 1 Then
                    curSumm = (curSumm * Row.Coeff).RoundAs(iRoundDegree)
                Else
                    curSumm = curSumm.RoundAs(iRoundDegree)
                End If
                Row.Summa = curSumm
                ' SummaR is zeroed so the net computed next excludes these rows.
                ' CalcBackAndCoeffSumm then solves for their SummaR.
                Row.SummaR = 0
            End If
        Next

        FactList = BOS.CS().LoadWEntriesRows(EmplID, dDateBegin, dDateEnd, _
                                             StringExtension.CreateListCondition("- 905 951 904 900 903 906 907 989 987 911", "fFEEHOLD", " ", True))
        For Each Row As WGEntriesRow In FactList
            If Row.FHVarrs Then
                iVarrsCount += 1
                If Not String.IsNullOrWhiteSpace(Row.TabCode) Then
                    curSumm = Row.Summa * Row.Hours / Row.GenHours
                Else
                    curSumm = Row.Summa
                End If
                If Row.Coeff <> 0 AndAlso Row.Coeff <> 1 Then
                    curSumm = (curSumm * Row.Coeff).RoundAs(iRoundDegree)
                Else
                    curSumm = curSumm.RoundAs(iRoundDegree)
                End If
                Row.Summa = curSumm
                Row.SummaR = 0
            End If
        Next

        ' The first net pass uses the back-calculation flag, so 971/973 rows and last month's debt
        ' are left out. Its result is the baseline net of all other entries that
        ' CalcBackAndCoeffSumm needs.
        If iVarrsCount > 0 Then
            NetSalary = CalcNetSummWitSocialTaxes(FactList, EmplID, Debt, IncTaxSumm, IncTaxBaseSumm, _
                                                  EmployeeSocialSumm, EmployeeSocialBaseSumm, _
                                                  EmployerSocialSumm, EmployerSocialBaseSumm, True)
            ' CalcNetSummWitSocialTaxes adds into its base and debt outputs with +=. These are
            ' reset so the final pass does not count the first pass twice.
            Debt = 0
            TradeUnionSumm = 0
            TradeUnionBaseSumm = 0
            IncTaxSumm = 0
            IncTaxBaseSumm = 0
            MandPensBaseSumm = 0
            MandPensSumm = 0
            EmployerPensBaseSumm = 0
            EmployerPensSumm = 0
            TaxableEmployerPens = 0
            StampFeeSumm = 0
            EmployeeSocialSumm = 0
            EmployeeSocialBaseSumm = 0
            EmployerSocialSumm = 0
            EmployerSocialBaseSumm = 0

            ' Adjusts the SummaR of FHVarrs rows in FactList in place; the rows are objects, so
            ' the changes are visible here.
            CalcBackAndCoeffSumm(FactList, EmplID, NetSalary)

            Using AccountantSqlCommand As New SqlClient.SqlCommand
                With AccountantSqlCommand
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_editWentries_CalcTaxes3"
                    ' Writes every row's SummaR back by RowID. The parameters are added again and
                    ' cleared on each pass because the same command is reused.
                    For Each Row As WGEntriesRow In FactList
                        .Parameters.Add("@Summ", SqlDbType.Money).Value = Row.SummaR
                        .Parameters.Add("@RowID", SqlDbType.Int).Value = Row.RowID
                        .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                        .ExecuteNonQuery()
                        iRowCount = CInt(.Parameters("@RowCount").Value)
                        .Parameters.Clear()
                    Next
                End With
            End Using

            ' Reloads from the database so the final calculation uses the values just stored.
            FactList = BOS.CS().LoadWEntriesRows(EmplID, dDateBegin, dDateEnd, _
                                                 StringExtension.CreateListCondition("- 905 951 904 900 903 911 906 907 987 989", "fFEEHOLD", " ", True))
        End If

        ' The final pass includes 971/973 deductions and last month's debt. It returns the net
        ' salary that becomes the 951 row.
        NetSalary = CalcNetSummWitSocialTaxes(FactList, EmplID, Debt, IncTaxSumm, IncTaxBaseSumm, _
                                              EmployeeSocialSumm, EmployeeSocialBaseSumm, _
                                              EmployerSocialSumm, EmployerSocialBaseSumm, False)
        StampFeeSumm = 0
        StampFeeFHCode = ""
    End Sub

    ''' <summary>
    ''' Variant of the net calculation that also handles trade union holds, 942/943 adjustments to
    ''' income tax, social and stamp fee, and a stamp fee result. Its ByRef bases and DebtSumm
    ''' accumulate with +=, so callers start them at zero.
    ''' </summary>
    Private Function CalcNetSummWitoutPension(ByVal sFactList As List(Of WGEntriesRow), _
                                              ByVal EmplID As Integer, _
                                              ByRef DebtSumm As Decimal, _
                                              ByRef TradeUnionSumm As Decimal, _
                                              ByRef IncTaxSumm As Decimal, _
                                              ByRef TradeUnionBaseSumm As Decimal, _
                                              ByRef IncTaxBaseSumm As Decimal, _
                                              ByRef StampFeeSumm As Decimal, _
                                              ByRef StampFeeType As String, _
                                              Optional ByVal bForBackAndVacationCalc As Boolean = False, _
                                              Optional ByVal bForCalc942IncTax As Boolean = False) As Decimal
        Dim CalcDate As Date
        Dim dDateBegin As Date
        Dim dDateEnd As Date
        Dim iRoundDegree As Integer
        Dim curStampFee As Decimal
        Dim curGrossSumm As Decimal
        Dim curHoldSumm As Decimal
        Dim curPaidIncTaxSumm As Decimal
        Dim curTaxableSumm As Decimal
        Dim cur942IncTax As Decimal
        Dim cur943IncTax As Decimal
        Dim cur942MandPens As Decimal
        Dim cur943MandPens As Decimal
        Dim cur942StampFee As Decimal
        Dim cur943StampFee As Decimal
        Dim sStampFeeType1 As String
        Dim sStampFeeType2 As String
        Dim curIncTaxBase As Decimal
        Dim dIncomeTaxPercent As Decimal

        CalcDate = BOS.Params().WgCalcDate
        dDateBegin = DateSerial(Year(CalcDate), Month(CalcDate), 1)
        dDateEnd = DateAdd("d", -1, DateSerial(Year(CalcDate), Month(CalcDate) + 1, 1))
        iRoundDegree = BOS.Params().WgRoundDegree
        curStampFee = 0
        curGrossSumm = 0
        curHoldSumm = 0
        curPaidIncTaxSumm = 0
        curTaxableSumm = 0
        cur942IncTax = 0
        cur943IncTax = 0
        cur942MandPens = 0
        cur943MandPens = 0
        cur942StampFee = 0
        cur943StampFee = 0
        sStampFeeType1 = ""
        sStampFeeType2 = ""

        For Each Row As WGEntriesRow In sFactList
            ' Rows of type 2 and rows with codes 971 and 973 are deductions. All other rows are
            ' earnings that feed the gross and the tax bases.
            If Row.FHType = "2" OrElse Row.FeeHold = "971" OrElse Row.FeeHold = "973" Then
                If Row.FeeHold = "971" OrElse Row.FeeHold = "973" Then
                    ' In back-calculation mode 971/973 rows are skipped, so payments already made
                    ' do not distort the gross-up target.
                    If Not bForBackAndVacationCalc Then
                        If Not Row.FHCalcDue Then
                            curHoldSumm += Row.SummaR
                        End If
                        If Row.FHIncomeTax Then
                            curPaidIncTaxSumm += Row.SummaR
                        End If
                    End If
                Else
                    If Not Row.FHCalcDue Then
                        curHoldSumm += Row.SummaR
                    End If
                    If Row.FHIncomeTax Then
                        curPaidIncTaxSumm += Row.SummaR
                    End If
                End If
            Else
                If Row.FHIncomeTax AndAlso Not Row.FHReducedIncome Then
                    ' With bForCalc942IncTax False, a 942 row takes the ElseIf branch and adds to
                    ' IncTaxBaseSumm only, not to the taxable sum. With it True, 942 rows follow
                    ' the normal path. 943 and 948 stay out of the base, and 948 stays out of the
                    ' taxable sum.
                    If bForCalc942IncTax OrElse Row.FeeHold <> "942" OrElse bForCalc942IncTax AndAlso Row.FeeHold <> "942" Then
                        If Row.FeeHold <> "943" AndAlso Row.FeeHold <> "948" Then
                            IncTaxBaseSumm += Row.SummaR
                        End If
                        If Row.EmplIncomeTax AndAlso Row.FeeHold <> "948" Then
                            curTaxableSumm += Row.SummaR
                        End If
                    ElseIf Row.FeeHold = "942" Then
                        IncTaxBaseSumm += Row.SummaR
                    End If
                End If
                ' With bForCalc942IncTax True only 943 rows add to these totals. Otherwise each
                ' 942 and 943 row contributes its own income tax, social and stamp fee amounts.
                If Not bForCalc942IncTax OrElse Row.FeeHold = "943" OrElse Row.FeeHold = "948" Then
                    If Row.FeeHold = "942" Then
                        cur942IncTax += Row.SummaIncTax
                        cur942MandPens += Row.SummMandPens
                        cur942StampFee += Row.SummStampFee
                    End If
                    If Row.FeeHold = "943" Then
                        cur943IncTax += Row.SummaIncTax
                        cur943MandPens += Row.SummMandPens
                        cur943StampFee += Row.SummStampFee
                    End If
                End If
                ' Rows flagged FHCalcDue are left out of the gross, so they do not raise net pay.
                If Not Row.FHCalcDue Then
                    curGrossSumm += Row.SummaR
                End If
            End If
        Next

        TradeUnionBaseSumm = TradeUnionBaseSumm.RoundAs(iRoundDegree)

        If Not bForBackAndVacationCalc Then
            ' Reads the previous month's 951 rows. The day before the first of this month is the
            ' previous month's last day, so in January this reaches back into December of the
            ' previous year.
            sFactList = BOS.CS().LoadWEntriesRows(EmplID, _
                                                  DateSerial(Year(DateAdd("d", -1, dDateBegin)), Month(DateAdd("d", -1, dDateBegin)), 1), _
                                                  DateAdd("d", -1, dDateBegin), _
                                                  StringExtension.CreateListCondition("951", "fFEEHOLD", " ", True))
            For Each PrevRow As WGEntriesRow In sFactList
                ' A negative net salary last month is withheld now. For example, -200 adds 200 to
                ' holds and -200 to DebtSumm, which CalcSalaryForOneEmployee later writes as a
                ' positive 905 row.
                If PrevRow.SummaR < 0 Then
                    curHoldSumm += System.Math.Abs(PrevRow.SummaR)
                    DebtSumm += PrevRow.SummaR
                End If
            Next
            DebtSumm = DebtSumm.RoundAs(iRoundDegree)
        End If

        IncTaxSumm = 0
        If curPaidIncTaxSumm <> 0 Then
            curTaxableSumm = curTaxableSumm - curPaidIncTaxSumm
        End If
        curIncTaxBase = curTaxableSumm
        dIncomeTaxPercent = BOS.Params().WgIncomeTaxPercent
        ' Tax equals the taxable sum minus income-taxed deductions, times the percent, rounded to
        ' 2 places and then to WgRoundDegree. The 942 tax is then added and the 943 tax
        ' subtracted. For example, 200000 at 20% gives 40000, which with 3000 and 1000 becomes
        ' 42000.
        IncTaxSumm = (curIncTaxBase * dIncomeTaxPercent / 100).RoundAs(2)
        IncTaxSumm = IncTaxSumm.RoundAs(iRoundDegree)
        IncTaxSumm = (IncTaxSumm + cur942IncTax - cur943IncTax).RoundAs(iRoundDegree)

        curHoldSumm += IncTaxSumm + TradeUnionSumm

        ' A stamp fee is returned only when the income-tax base is positive. The first non-blank
        ' type is used, and the 942 stamp fee minus the 943 stamp fee is added to it.
        If IncTaxBaseSumm > 0 Then
            If Not String.IsNullOrWhiteSpace(sStampFeeType1) Then
                StampFeeType = sStampFeeType1
                StampFeeSumm = curStampFee
            ElseIf Not String.IsNullOrWhiteSpace(sStampFeeType2) Then
                StampFeeType = sStampFeeType2
                StampFeeSumm = curStampFee
            Else
                StampFeeType = ""
                StampFeeSumm = 0
            End If
            StampFeeSumm += cur942StampFee - cur943StampFee
        Else
            StampFeeType = ""
            StampFeeSumm = 0
        End If

        ' Net equals the gross of earnings without FHCalcDue minus all holds, including income tax
        ' and trade union.
        Return curGrossSumm - curHoldSumm
    End Function

    ''' <summary>
    ''' Used by CalcTaxes and by each iteration of CalcBackAndCoeffSumm. The return value depends
    ''' only on the rows and the parameters, while the base and debt outputs grow with each call.
    ''' bForBackAndVacationCalc drops 971/973 rows and last month's debt.
    ''' </summary>
    Private Function CalcNetSummWitSocialTaxes(ByVal sFactList As List(Of WGEntriesRow), _
                                               ByVal EmplID As Integer, _
                                               ByRef DebtSumm As Decimal, _
                                               ByRef IncTaxSumm As Decimal, _
                                               ByRef IncTaxBaseSumm As Decimal, _
                                               ByRef EmployeeSocialSumm As Decimal, _
                                               ByRef EmployeeSocialBaseSumm As Decimal, _
                                               ByRef EmployerSocialSumm As Decimal, _
                                               ByRef EmployerSocialBaseSumm As Decimal, _
                                               Optional ByVal bForBackAndVacationCalc As Boolean = False) As Decimal
        Dim CalcDate As Date
        Dim dDateBegin As Date
        Dim dDateEnd As Date
        Dim iRoundDegree As Integer
        Dim curGrossSumm As Decimal
        Dim curHoldSumm As Decimal
        Dim curPaidIncTaxSumm As Decimal
        Dim curTaxableSumm As Decimal
        Dim curEmployeeSocialTaxable As Decimal
        Dim curEmployerSocialTaxable As Decimal
        Dim curIncTaxBase As Decimal
        Dim dIncomeTaxPercent As Decimal

        CalcDate = BOS.Params().WgCalcDate
        dDateBegin = DateSerial(Year(CalcDate), Month(CalcDate), 1)
        dDateEnd = DateAdd("d", -1, DateSerial(Year(CalcDate), Month(CalcDate) + 1, 1))
        iRoundDegree = BOS.Params().WgRoundDegree
        curGrossSumm = 0
        curHoldSumm = 0
        curPaidIncTaxSumm = 0
        curTaxableSumm = 0
        curEmployeeSocialTaxable = 0
        curEmployerSocialTaxable = 0

        For Each Row As WGEntriesRow In sFactList
            If Row.FHType = "2" OrElse Row.FeeHold = "971" OrElse Row.FeeHold = "973" Then
                If Row.FeeHold = "971" OrElse Row.FeeHold = "973" Then
                    If Not bForBackAndVacationCalc Then
                        If Not Row.FHCalcDue Then
                            curHoldSumm += Row.SummaR
                        End If
                        If Row.FHIncomeTax Then
                            curPaidIncTaxSumm += Row.SummaR
                        End If
                    End If
                Else
                    If Not Row.FHCalcDue Then
                        curHoldSumm += Row.SummaR
                    End If
                    If Row.FHIncomeTax Then
                        curPaidIncTaxSumm += Row.SummaR
                    End If
                End If
            Else
                ' Reduced-income rows are left out of income tax entirely. 948 rows are left out
                ' of the reported base but still count as taxable when the employee pays income
                ' tax.
                If Row.FHIncomeTax AndAlso Not Row.FHReducedIncome Then
                    If Row.FeeHold <> "948" Then
                        IncTaxBaseSumm += Row.SummaR
                    End If
                    If Row.EmplIncomeTax Then
                        curTaxableSumm += Row.SummaR
                    End If
                End If
                If Not Row.FHCalcDue Then
                    curGrossSumm += Row.SummaR
                End If
                ' Each social base collects rows flagged for that contribution. The taxable part
                ' counts only when the employee's matching social flag is also set.
                If Row.FHEmployeeSocial Then
                    EmployeeSocialBaseSumm += Row.SummaR
                    If Row.EmplEmployeeSocial Then
                        curEmployeeSocialTaxable += Row.SummaR
                    End If
                End If
                If Row.FHEmployerSocial Then
                    EmployerSocialBaseSumm += Row.SummaR
                    If Row.EmplEmployerSocial Then
                        curEmployerSocialTaxable += Row.SummaR
                    End If
                End If
            End If
        Next

        ' Same previous-month debt rule as the pension-free variant: negative 951 amounts add to
        ' holds and to DebtSumm. Back-calculation passes skip it.
        If Not bForBackAndVacationCalc Then
            sFactList = BOS.CS().LoadWEntriesRows(EmplID, _
                                                  DateSerial(Year(DateAdd("d", -1, dDateBegin)), Month(DateAdd("d", -1, dDateBegin)), 1), _
                                                  DateAdd("d", -1, dDateBegin), _
                                                  StringExtension.CreateListCondition("951", "fFEEHOLD", " ", True))
            For Each PrevRow As WGEntriesRow In sFactList
                If PrevRow.SummaR < 0 Then
                    curHoldSumm += System.Math.Abs(PrevRow.SummaR)
                    DebtSumm += PrevRow.SummaR
                End If
            Next
            DebtSumm = DebtSumm.RoundAs(iRoundDegree)
        End If

        IncTaxSumm = 0
        If curPaidIncTaxSumm <> 0 Then
            curTaxableSumm = curTaxableSumm - curPaidIncTaxSumm
        End If
        curIncTaxBase = curTaxableSumm

        EmployeeSocialSumm = 0
        EmployerSocialSumm = 0

        ' Social contributions apply only from WgSocTaxBeginDate on. Reading .Value throws an
        ' InvalidOperationException if that parameter has no value.
        If CalcDate >= BOS.Params().WgSocTaxBeginDate.Value Then
            Dim dEmployeeSocialTaxPercent As Decimal = BOS.Params().WgEmployeeSocialTaxPercent
            ' Employee social comes off the income-tax base before the tax is taken. For example,
            ' a taxable 100000 at 5% gives 5000, leaving 95000, and at 20% the tax is 19000. A
            ' zero base stays zero.
            EmployeeSocialSumm = (curEmployeeSocialTaxable * dEmployeeSocialTaxPercent / 100).RoundAs(2)
            If curIncTaxBase <> 0 Then
                curIncTaxBase = curIncTaxBase - EmployeeSocialSumm
            End If
            EmployeeSocialSumm = EmployeeSocialSumm.RoundAs(iRoundDegree)

            ' Employer social is calculated for the caller but is not added to holds, so it does
            ' not change the net returned.
            Dim dEmployerSocialTaxPercent As Decimal = BOS.Params().WgEmployerSocialTaxPercent
            EmployerSocialSumm = (curEmployerSocialTaxable * dEmployerSocialTaxPercent / 100).RoundAs(2)
            EmployerSocialSumm = EmployerSocialSumm.RoundAs(iRoundDegree)
        End If

        dIncomeTaxPercent = BOS.Params().WgIncomeTaxPercent
        IncTaxSumm = (curIncTaxBase * dIncomeTaxPercent / 100).RoundAs(2)
        IncTaxSumm = IncTaxSumm.RoundAs(iRoundDegree)

        ' Only income tax and employee social join the holds here, on top of deductions and any
        ' debt.
        curHoldSumm += IncTaxSumm + EmployeeSocialSumm

        Return curGrossSumm - curHoldSumm
    End Function

    ''' <summary>
    ''' Iteratively raises the SummaR of FHVarrs rows until the net they add on top of
    ''' NetOfGrossesSumm equals the sum of their Summa values, within 0.01. It runs at most 21
    ''' passes and keeps the last adjusted values if it does not converge.
    ''' </summary>
    Private Sub CalcBackAndCoeffSumm(ByRef sFactList As List(Of WGEntriesRow), ByVal EmplID As Integer, ByVal NetOfGrossesSumm As Decimal)
        Dim curSummTotal As Decimal = 0
        Dim curSummRTotal As Decimal = 0
        Dim curNetSumm As Decimal
        Dim curDebtSumm As Decimal = 0
        Dim curIncTaxSumm As Decimal = 0
        Dim curIncTaxBaseSumm As Decimal = 0
        Dim curEmployeeSocialSumm As Decimal = 0
        Dim curEmployeeSocialBaseSumm As Decimal = 0
        Dim curEmployerSocialSumm As Decimal = 0
        Dim curEmployerSocialBaseSumm As Decimal = 0
        Dim curHoldSumm As Decimal = 0
        Dim curDiffBase As Decimal
        Dim i As Integer = 0
        Dim iRoundDegree As Integer = BOS.Params().WgRoundDegree

        ' An empty list leaves every row unchanged.
        If sFactList.Count > 0 Then
            Dim SummArray(sFactList.Count) As Decimal

            For Each Row As WGEntriesRow In sFactList
                If Row.FHVarrs Then
                    curSummTotal += Row.Summa.RoundAs(iRoundDegree)
                    ' The starting value for each hour-rated row is its Summa times 1.28, rounded.
                    ' The loop below corrects it from there.
                    Row.SummaR = CDec(Row.Summa * 1.28).RoundAs(iRoundDegree)
                    curSummRTotal += Row.SummaR
                End If
                If Row.FHType = "2" Then
                    curHoldSumm += Row.SummaR
                End If
                i += 1
            Next

            ' The target is the net these rows must add: the total of their Summa values.
            curDiffBase = curSummTotal
            i = 0
            Do
                curNetSumm = CalcNetSummWitSocialTaxes(sFactList, EmplID, curDebtSumm, curIncTaxSumm, curIncTaxBaseSumm, _
                                                       curEmployeeSocialSumm, curEmployeeSocialBaseSumm, _
                                                       curEmployerSocialSumm, curEmployerSocialBaseSumm, True)
                ' Stops once the net above the baseline matches the target, either exactly or
                ' within 0.01.
                If curNetSumm - NetOfGrossesSumm = curDiffBase OrElse System.Math.Abs(curNetSumm - NetOfGrossesSumm - curDiffBase) < 0.01 Then
                    Exit Do
                End If

                For Each Row As WGEntriesRow In sFactList
                    If Row.FHVarrs Then
                        ' The excess is spread across rows in proportion to their SummaR. For
                        ' example, rows of 128000 and 64000 with a 3000 excess lose 2000 and 1000.
                        Row.SummaR = (Row.SummaR - Row.SummaR / curSummRTotal * (curNetSumm - NetOfGrossesSumm - curDiffBase)).RoundAs(iRoundDegree)
                    End If
                Next

                ' The total is kept in step with the reduced rows so the next pass uses current
                ' proportions.
                curSummRTotal = curSummRTotal - (curNetSumm - NetOfGrossesSumm - curDiffBase)
                curNetSumm = CalcNetSummWitSocialTaxes(sFactList, EmplID, curDebtSumm, curIncTaxSumm, curIncTaxBaseSumm, _
                                                       curEmployeeSocialSumm, curEmployeeSocialBaseSumm, _
                                                       curEmployerSocialSumm, curEmployerSocialBaseSumm, True)
                i += 1
            Loop While i <= 20
            i = 0
        End If
    End Sub

    ''' <summary>
    ''' For each listed employee, calls the stored procedure with the month's first day and the base
    ''' document's ISN. This requires the document-bound constructor.
    ''' </summary>
    Protected Friend Sub UpdateWENTRIESRowsAfterGenerateSyntEntries(ByVal EmplList As List(Of WG_SyntEntries.SyntEntriesSpecificationRow), ByVal CalcDate As Date)
        Dim dDateBegin As Date = DateSerial(Year(CalcDate), Month(CalcDate), 1)

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_updateWEntriesRowAfterSyntEntries"
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dDateBegin
                .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .Parameters.Add("@EmplID", SqlDbType.Int)

                For Each EmplRow As WG_SyntEntries.SyntEntriesSpecificationRow In EmplList
                    .Parameters("@EmplID").Value = EmplRow.EmplID
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds one row from the employee cache and the fee/hold settings, picks its accounts by
    ''' code, sets its working-time norm and per-row tax, and queues it for WGMakeTransactions.
    ''' Nothing is written to WENTRIES here.
    ''' </summary>
    Protected Friend Sub AddWGEntriesRow(ByVal FactDATE As Date, _
                                         ByVal EmplID As Integer, _
                                         ByVal strFeeHold As String, _
                                         ByVal cDays As Decimal, _
                                         ByVal curHours As Decimal, _
                                         ByVal SummaR As Decimal, _
                                         ByVal SummaOrd As Decimal, _
                                         Optional ByVal CalcDate As Date? = Nothing, _
                                         Optional ByVal VACDate As Date? = Nothing, _
                                         Optional ByVal CoeffForVacSocBen As Decimal = -1, _
                                         Optional ByVal strExpAcc As String = "", _
                                         Optional ByVal strAccCorr As String = "", _
                                         Optional ByVal SplitVacEntries As Boolean = False, _
                                         Optional ByVal OPISN As Guid = Nothing, _
                                         Optional ByVal Department As String = "", _
                                         Optional ByVal PaidBy As String = "", _
                                         Optional ByVal SummaEmployerPensReduced As Decimal = 0)
        Dim sSalaryAcc As String = ""
        Dim sFHAcc As String = ""
        Dim iPartnerID As Integer = -1
        Dim EntriesRow As New WGEntriesRow
        Dim curHoursInDay As Decimal = 0
        Dim curTabel As Decimal = 0
        Dim iType As Integer
        Dim iReducedIncome As Integer
        Dim iIncomeType As Integer
        Dim iCoeff As Integer
        Dim iTabCode As Integer
        Dim iAccCode As Integer
        Dim iVarrs As Integer
        Dim iCalcDue As Integer
        Dim iIncomeTax As Integer
        Dim iTradeUnionDues As Integer
        Dim iAverageWages As Integer
        Dim iMandatoryPension As Integer
        Dim iEmployerPension As Integer
        Dim iEmployeeSocial As Integer
        Dim iEmployerSocial As Integer
        Dim Employee As Directories.EmployeesCacheRow

        With EntriesRow
            .FactDATE = FactDATE
            ' Without CalcDate the row is dated on the first of FactDATE's month.
            If Not IsNothing(CalcDate) Then
                .dDate = CalcDate.Value
            Else
                .dDate = DateSerial(Year(FactDATE), Month(FactDATE), 1)
            End If

            If Not IsNothing(VACDate) Then
                .VacDate = VACDate
            Else
                .VacDate = DBNull.Value
            End If

            If mBaseDocument IsNot Nothing Then
                .AnalyticGroup1 = mBaseDocument.AnalyticGroup1
                .AnalyticGroup2 = mBaseDocument.AnalyticGroup2
            End If

            .SplitVacEntries = SplitVacEntries

            ' Tax and result codes get a new OPISN for each row. Other codes take the document's
            ' ISN, or without a document the OPISN argument or a new Guid.
            If strFeeHold = "911" OrElse strFeeHold = "906" OrElse strFeeHold = "907" OrElse strFeeHold = "989" OrElse _
               strFeeHold = "900" OrElse strFeeHold = "903" OrElse strFeeHold = "904" OrElse strFeeHold = "905" OrElse _
               strFeeHold = "987" OrElse strFeeHold = "951" Then
                .OPISN = Guid.NewGuid()
            ElseIf IsNothing(mBaseDocument) Then
                If OPISN <> Guid.Empty Then
                    .OPISN = OPISN
                Else
                    .OPISN = Guid.NewGuid()
                End If
            Else
                .OPISN = mBaseDocument.ISN
            End If
            .Base = .OPISN
            .EmplID = EmplID

            ' An unknown employee ID stops the row with an ASException naming that ID.
            Employee = BOS.Cache.Employees().GetEmployeeByID(EmplID, True)
            If Employee Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, CStr(EmplID)))
            End If

            ' With the HR system on, the department is the one in force on FactDATE. Otherwise it
            ' is the argument, or the employee's default when the argument is blank.
            If BOS.Params().WgUseHRSystem Then
                .Department = BOS.CS().GetEmplDepartmentByDate(FactDATE, EmplID)
            ElseIf String.IsNullOrWhiteSpace(Department) Then
                .Department = Employee.DepartmentCode
            Else
                .Department = Department
            End If

            .EmplTradeUnionPerc = Employee.TradeUnionPerc
            .EmplParticipation = Employee.Participation
            .EmplEmplPerc = Employee.EmployerPerc
            .EmplEmplSumm = Employee.EmployerSumm
            sSalaryAcc = Employee.SalaryAcc
            .EmplRezidence = Employee.Resident
            .EmplIncomeTax = Employee.IncomeTax
            .EmplEmployeeSocial = Employee.EmployeeSocial
            .EmplEmployerSocial = Employee.EmployerSocial
            .FeeHold = strFeeHold
            iPartnerID = Employee.PartnerID

            Using FHSqlCommand As New SqlClient.SqlCommand
                FHSqlCommand.Connection = BOS.Connection
                ' Reads the code's settings from WFEESHOLDS. If the code is not found, Read
                ' returns False, so the FH fields keep their defaults and sFHAcc stays empty.
                FHSqlCommand.CommandText = " SELECT fTYPE, fREDUCEDINCOME, fINCOMETYPE, fCOEFF, fTABCODE, fVARRS " & _
                                           " , fINCOMETAX, fCALCDUE, fTRADEUNIONDUES, fAVERAGEWAGES " & _
                                           " , fMANDATORYPENSION, fEMPLOYERPENSION, fEMPLOYEESOCIAL, fEMPLOYERSOCIAL, fACCCODE " & _
                                           " FROM WFEESHOLDS WHERE fCODE = @FeeHold "
                With FHSqlCommand
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = strFeeHold
                    Using FHReader As SqlClient.SqlDataReader = .ExecuteReader
                        With FHReader
                            iType = .GetOrdinal("fTYPE")
                            iReducedIncome = .GetOrdinal("fREDUCEDINCOME")
                            iIncomeType = .GetOrdinal("fINCOMETYPE")
                            iCoeff = .GetOrdinal("fCOEFF")
                            iTabCode = .GetOrdinal("fTABCODE")
                            iAccCode = .GetOrdinal("fACCCODE")
                            iIncomeTax = .GetOrdinal("fINCOMETAX")
                            iVarrs = .GetOrdinal("fVARRS")
                            iCalcDue = .GetOrdinal("fCALCDUE")
                            iTradeUnionDues = .GetOrdinal("fTRADEUNIONDUES")
                            iAverageWages = .GetOrdinal("fAVERAGEWAGES")
                            iMandatoryPension = .GetOrdinal("fMANDATORYPENSION")
                            iEmployerPension = .GetOrdinal("fEMPLOYERPENSION")
                            iEmployeeSocial = .GetOrdinal("fEMPLOYEESOCIAL")
                            iEmployerSocial = .GetOrdinal("fEMPLOYERSOCIAL")

                            If .Read Then
                                EntriesRow.FHType = .GetString(iType)
                                EntriesRow.FHReducedIncome = .GetBoolean(iReducedIncome)
                                EntriesRow.FHIncomeType = .GetString(iIncomeType)
                                EntriesRow.Coeff = .GetDecimal(iCoeff)
                                EntriesRow.TabCode = .GetString(iTabCode)
                                EntriesRow.FHIncomeTax = .GetBoolean(iIncomeTax)
                                EntriesRow.FHVarrs = .GetBoolean(iVarrs)
                                EntriesRow.FHCalcDue = .GetBoolean(iCalcDue)
                                EntriesRow.FHTradeunionDues = .GetBoolean(iTradeUnionDues)
                                EntriesRow.FHMandPens = .GetBoolean(iMandatoryPension)
                                EntriesRow.FHEmployeeSocial = .GetBoolean(iEmployeeSocial)
                                EntriesRow.FHEmployerSocial = .GetBoolean(iEmployerSocial)
                                EntriesRow.FHAverageWages = .GetString(iAverageWages)
                                EntriesRow.FHEmplPens = .GetBoolean(iEmployerPension)
                                sFHAcc = .GetString(iAccCode)
                            End If
                        End With
                    End Using
                End With
            End Using

            ' Acc and AccCorr are the two sides of the entry. PartID goes with Acc and PartIDCor
            ' with AccCorr, and each stays -1 unless a case sets it.
            Select Case .FeeHold
                Case "905", "951"
                    .Acc = ""
                    .AccCorr = ""
                Case "900"
                    .Acc = ""
                    .AccCorr = sFHAcc
                    .SummMandPens = SummaEmployerPensReduced
                Case "946"
                    .Acc = sFHAcc
                    .AccCorr = sSalaryAcc
                    .PartIDCor = iPartnerID
                Case "920", "921", "922", "924"
                    .Acc = strExpAcc
                    .AccCorr = sSalaryAcc
                    .PartIDCor = iPartnerID
                Case "903", "904", "911", "971"
                    If Not String.IsNullOrWhiteSpace(strExpAcc) Then
                        .Acc = strExpAcc
                    Else
                        .Acc = sSalaryAcc
                    End If
                    .PartID = iPartnerID
                    If String.IsNullOrWhiteSpace(strAccCorr) Then
                        .AccCorr = sFHAcc
                    Else
                        .AccCorr = strAccCorr
                    End If
                Case "990", "991"
                    .Acc = ""
                    .AccCorr = ""
                Case "941", "944", "945"
                    .Acc = strExpAcc
                    .AccCorr = sSalaryAcc
                    .PartIDCor = iPartnerID
                Case "942"
                    ' For a split 942 entry, Acc is the correspondent account argument. The
                    ' partner is attached only when that account's Ident flag is True. The 943
                    ' case mirrors this on the AccCorr side.
                    If SplitVacEntries Then
                        .Acc = strAccCorr
                        If BOS.Cache.Accounts().GetAccountByCode(strAccCorr, True).Ident Then
                            .PartID = iPartnerID
                        End If
                    Else
                        .Acc = strExpAcc
                    End If
                    .AccCorr = sSalaryAcc
                    .PartIDCor = iPartnerID
                Case "943"
                    If SplitVacEntries Then
                        .AccCorr = strAccCorr
                        If BOS.Cache.Accounts().GetAccountByCode(strAccCorr, True).Ident Then
                            .PartIDCor = iPartnerID
                        End If
                    Else
                        .AccCorr = sSalaryAcc
                        .PartIDCor = iPartnerID
                    End If
                    .Acc = strExpAcc
                Case "947"
                    .Acc = sFHAcc
                    .AccCorr = sSalaryAcc
                    .PartIDCor = iPartnerID
                Case "906"
                    .Acc = sSalaryAcc
                    .PartID = iPartnerID
                    .AccCorr = sFHAcc
                Case "907"
                    .Acc = sSalaryAcc
                    .PartID = iPartnerID
                    .AccCorr = sFHAcc
                Case "987"
                    ' Employer social uses the expense account from the parameters, not one passed
                    ' by the caller.
                    .Acc = BOS.Params().WgEmployerSocialTaxExpenseAcc
                    .AccCorr = sFHAcc
                Case Else
                    ' For other codes, type 1 places the code's account on Acc and the salary
                    ' account on AccCorr, with the partner on the AccCorr side. Any other type
                    ' reverses the two.
                    If .FHType = "1" Then
                        .Acc = sFHAcc
                        .AccCorr = sSalaryAcc
                        .PartIDCor = iPartnerID
                    Else
                        .Acc = sSalaryAcc
                        .PartID = iPartnerID
                        .AccCorr = sFHAcc
                    End If
            End Select

            If Not String.IsNullOrWhiteSpace(.TabCode) Then
                ' GetTabelInformation returns the norm and sets the hours per day. At 1 hour per
                ' day the norm counts as hours; otherwise it counts as days. For example, 22 days
                ' at 8 hours gives 176 hours.
                curTabel = BOS.CS().GetTabelInformation(CStr(Month(.dDate)), .TabCode, curHoursInDay)
                If curHoursInDay = 1 Then
                    .GenDays = 0
                    .GenHours = curTabel
                Else
                    .GenDays = curTabel
                    .GenHours = (curHoursInDay * .GenDays).RoundAs(2)
                End If
            ElseIf StringExtension.Inlist(.FeeHold, "920", "921", "922", "924", "946", "947", "948", "941", "942", "943", "945") Then
                .GenDays = CoeffForVacSocBen
                .Coeff = 0
            End If

            .Days = cDays
            .Hours = curHours

            ' 971 amounts are kept unrounded, while all other codes round to WgRoundDegree.
            If .FeeHold = "971" Then
                .SummaR = SummaR
            Else
                .SummaR = SummaR.RoundAs(BOS.Params().WgRoundDegree)
            End If
            .Summa = SummaOrd
            .PaidBy = PaidBy

            ' Per-row employee social share. For code 900 this replaces SummaEmployerPensReduced
            ' when both flags are set.
            If .FHEmployeeSocial AndAlso Employee.EmployeeSocial Then
                .SummMandPens = (.SummaR * BOS.Params().WgEmployeeSocialTaxPercent / 100).RoundAs(BOS.Params().WgRoundDegree)
            End If

            If .FHIncomeTax AndAlso Employee.IncomeTax Then
                ' Per-row income tax is taken after the social share. For example, 100000 with
                ' 5000 of social at 20% gives 19000.
                .SummaIncTax = ((.SummaR - .SummMandPens) * BOS.Params().WgIncomeTaxPercent / 100).RoundAs(BOS.Params().WgRoundDegree)
            End If

            ' A 943 row is refused when this instance has already queued a 942 row with the same
            ' average-wages setting, unless that setting is "0".
            If strFeeHold = "942" Then
                bFH942Code = True
                sFHAverageCalc942 = .FHAverageWages
            ElseIf strFeeHold = "943" AndAlso bFH942Code AndAlso sFHAverageCalc942 = .FHAverageWages AndAlso .FHAverageWages <> "0" Then
                Throw New ASException(String.Format(Resources.Resources.Wg942and943CodesIsInvalid, Resources.Resources.FeesHoldsAverageWages))
            End If
        End With

        WGEntriesRowsList.Add(EntriesRow)
    End Sub

    ''' <summary>
    ''' CheckForDemo runs before anything is inserted. Each queued row is then inserted in list
    ''' order with a fresh parameter set, and an empty list inserts nothing.
    ''' </summary>
    Protected Friend Sub WGMakeTransactions()
        BOS.CS().CheckForDemo(Common.CommonConst.DemoCheck.WGCalc)

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addWEntriesRow"

                For Each Row As WGEntriesRow In WGEntriesRowsList
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = Row.dDate
                    .Parameters.Add("@FactDate", SqlDbType.SmallDateTime).Value = Row.FactDATE
                    .Parameters.Add("@VacDate", SqlDbType.SmallDateTime).Value = Row.VacDate
                    .Parameters.Add("@OpISN", SqlDbType.UniqueIdentifier).Value = Row.OPISN
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = Row.EmplID
                    .Parameters.Add("@Department", SqlDbType.NChar, 3).Value = Row.Department
                    .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = Row.FeeHold
                    .Parameters.Add("@FHType", SqlDbType.Char, 1).Value = Row.FHType
                    .Parameters.Add("@FHVARRS", SqlDbType.Bit).Value = Row.FHVarrs
                    .Parameters.Add("@FHINCOMETAX", SqlDbType.Bit).Value = Row.FHIncomeTax
                    .Parameters.Add("@FHCALCDUE", SqlDbType.Bit).Value = Row.FHCalcDue
                    .Parameters.Add("@FHTRADEUNIONDUES", SqlDbType.Bit).Value = Row.FHTradeunionDues
                    .Parameters.Add("@FHINCOMETYPE", SqlDbType.Char, 1).Value = Row.FHIncomeType
                    .Parameters.Add("@FHREDUCEDINCOME", SqlDbType.Bit).Value = Row.FHReducedIncome
                    .Parameters.Add("@FHAVERAGEWAGES", SqlDbType.Char, 1).Value = Row.FHAverageWages
                    .Parameters.Add("@FHEMPLOYEESOCIAL", SqlDbType.Bit).Value = Row.FHEmployeeSocial
                    .Parameters.Add("@FHEMPLOYERSOCIAL", SqlDbType.Bit).Value = Row.FHEmployerSocial
                    .Parameters.Add("@FHMANDPENS", SqlDbType.Bit).Value = Row.FHMandPens
                    .Parameters.Add("@FHEMPLPENS", SqlDbType.Bit).Value = Row.FHEmplPens
                    .Parameters.Add("@EMPLREZIDENT", SqlDbType.Bit).Value = Row.EmplRezidence
                    .Parameters.Add("@EMPLINCOMETAX", SqlDbType.Bit).Value = Row.EmplIncomeTax
                    .Parameters.Add("@EMPLREDUCEPENSION", SqlDbType.Bit).Value = Row.EmplReducePension
                    .Parameters.Add("@EMPLTRADEUNIONPERC", SqlDbType.SmallMoney).Value = Row.EmplTradeUnionPerc
                    .Parameters.Add("@EMPLPARTICIPATION", SqlDbType.Char, 1).Value = Row.EmplParticipation
                    .Parameters.Add("@EMPLEmployerPerc", SqlDbType.SmallMoney).Value = Row.EmplEmplPerc
                    .Parameters.Add("@EMPLEmployerSumm", SqlDbType.Money).Value = Row.EmplEmplSumm
                    .Parameters.Add("@EMPLEMPLOYEESOCIAL", SqlDbType.Bit).Value = Row.EmplEmployeeSocial
                    .Parameters.Add("@EMPLEMPLOYERSOCIAL", SqlDbType.Bit).Value = Row.EmplEmployerSocial
                    .Parameters.Add("@GenDays", SqlDbType.SmallMoney).Value = Row.GenDays
                    .Parameters.Add("@GenHours", SqlDbType.Money).Value = Row.GenHours
                    .Parameters.Add("@Days", SqlDbType.SmallMoney).Value = Row.Days
                    .Parameters.Add("@Hours", SqlDbType.Money).Value = Row.Hours
                    .Parameters.Add("@Tabcode", SqlDbType.NChar, 2).Value = Row.TabCode
                    .Parameters.Add("@Coeff", SqlDbType.Money).Value = Row.Coeff
                    .Parameters.Add("@Summ", SqlDbType.Money).Value = Row.Summa
                    .Parameters.Add("@SummR", SqlDbType.Money).Value = Row.SummaR
                    .Parameters.Add("@SummIncTax", SqlDbType.Money).Value = Row.SummaIncTax
                    .Parameters.Add("@SummMandPens", SqlDbType.Money).Value = Row.SummMandPens
                    .Parameters.Add("@SummStampFee", SqlDbType.Money).Value = Row.SummStampFee
                    .Parameters.Add("@PaidBy", SqlDbType.Char, 1).Value = Row.PaidBy
                    .Parameters.Add("@EMPLSTAMPFEE", SqlDbType.Char, 1).Value = Row.EmplStampFee
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Row.Acc
                    .Parameters.Add("@AccCorr", SqlDbType.NVarChar, 12).Value = Row.AccCorr
                    .Parameters.Add("@Base", SqlDbType.UniqueIdentifier).Value = Row.Base
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = Row.PartID
                    .Parameters.Add("@PartIDCor", SqlDbType.Int).Value = Row.PartIDCor
                    ' The analytic groups come from the document rather than from the row's own
                    ' fields, and are empty without a document.
                    .Parameters.Add("@Analytic1", SqlDbType.NVarChar, 12).Value = If(mBaseDocument Is Nothing, "", mBaseDocument.AnalyticGroup1)
                    .Parameters.Add("@Analytic2", SqlDbType.NVarChar, 12).Value = If(mBaseDocument Is Nothing, "", mBaseDocument.AnalyticGroup2)
                    .Parameters.Add("@SplitVacEntries", SqlDbType.Bit).Value = Row.SplitVacEntries
                    .ExecuteNonQuery()
                    .Parameters.Clear()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' With -1 it removes all of the document's rows; with an ID it removes only that employee's
    ''' rows. It returns True when anything was deleted and requires a base document.
    ''' </summary>
    Protected Friend Function DeleteTrans(Optional ByVal EmplID As Integer = -1) As Boolean
        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                If EmplID <> -1 Then
                    .CommandText = "asp_deleteWEntriesRowsForEmployee"
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                Else
                    .CommandText = "asp_deleteWEntriesRowsForDoc"
                End If
                .Parameters.Add("@OpISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                DeleteTrans = CInt(.Parameters("@RowCount").Value) > 0
            End With
        End Using
    End Function

    ''' <summary>
    ''' Inserts one department history record for the order. The current department is set
    ''' separately by the UpdateEmpl methods.
    ''' </summary>
    Protected Friend Sub HRAddDepChangeOrder(ByVal ISN As Guid, ByVal EmplId As Integer, ByVal OrderDate As Date, ByVal OrderNum As String, ByVal Department As String)
        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addWEmplDepHI"
                .Parameters.Add("@ORDERDATE", SqlDbType.SmallDateTime).Value = OrderDate
                .Parameters.Add("@ORDERNUM", SqlDbType.NVarChar, 16).Value = OrderNum
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@DEPARTMENT", SqlDbType.NChar, 3).Value = Department
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Inserts one position history record for the order, mirroring the department version.
    ''' </summary>
    Protected Friend Sub HRAddPositionChangeOrder(ByVal ISN As Guid, ByVal EmplId As Integer, ByVal OrderDate As Date, ByVal OrderNum As String, ByVal Position As String)
        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addWEmplPositionHI"
                .Parameters.Add("@ORDERDATE", SqlDbType.SmallDateTime).Value = OrderDate
                .Parameters.Add("@ORDERNUM", SqlDbType.NVarChar, 16).Value = OrderNum
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@POSITION", SqlDbType.NChar, 3).Value = Position
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' When bDefault is set, the default accrual is updated first. If asp_addWOrder then reports
    ''' status 2, an ASException names the existing code, after that update has already run.
    ''' </summary>
    Protected Friend Sub HRAddOrderSumms(ByVal ISN As Guid, ByVal EmplId As Integer, ByVal OrderDate As Date, ByVal FeeHold As String, ByVal Summ As Decimal, Optional ByVal bDefault As Boolean = False)
        If bDefault Then
            BOS.CS().UpdateDefaultAccrualForEmployee(EmplId, FeeHold, OrderDate)
        End If

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_addWOrder"
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = OrderDate
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHold
                .Parameters.Add("@Summ", SqlDbType.Decimal).Value = Summ
                .Parameters.Add("@Default", SqlDbType.Bit).Value = bDefault
                .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                If CInt(.Parameters("@Status").Value) = 2 Then
                    Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, FeeHold, Resources.Resources.EmplFessHolds))
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The stored department is kept unless it is missing. If no hire date is stored, or the new
    ''' DateOn is later, the new date, order number and department replace it. Both updates then run
    ''' on the same command.
    ''' </summary>
    Protected Friend Sub UpdateEmplCurrentDepAnddateOn(ByVal EmplId As Integer, ByVal Department As String, ByVal OrderNum As String, ByVal DateOn As Date)
        Dim sDepartment As String = ""
        Dim dDateOn As Date = Nothing
        Dim sOrderNum As String = ""
        Dim bHasDepartment As Boolean

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            AccountantSqlCommand.Connection = BOS.Connection
            AccountantSqlCommand.CommandType = CommandType.StoredProcedure
            With AccountantSqlCommand
                bHasDepartment = BOS.CS().GetEmplLastDepartment(EmplId, sDepartment)
                Dim bHasDateOn As Boolean = BOS.CS().GetEmplLastDateOn(EmplId, dDateOn, sOrderNum)

                If Not bHasDepartment Then
                    sDepartment = Department
                End If

                If bHasDateOn Then
                    If dDateOn < DateOn Then
                        dDateOn = DateOn
                        sOrderNum = OrderNum
                        sDepartment = Department
                    End If
                Else
                    dDateOn = DateOn
                    sOrderNum = OrderNum
                    sDepartment = Department
                End If

                .CommandText = "asp_EditOnlyEmplDep"
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@DEPARTMENT", SqlDbType.NChar, 3).Value = sDepartment
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                .Parameters.Clear()

                .CommandText = "asp_EditOnlyEmplDateON"
                .Parameters.Add("@DATEON", SqlDbType.SmallDateTime).Value = dDateOn
                .Parameters.Add("@INORDERNUM", SqlDbType.NVarChar, 16).Value = sOrderNum
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes the last department from history only when one exists and is not blank; otherwise the
    ''' current value is left as it is.
    ''' </summary>
    Protected Friend Sub UpdateEmplCurrentDep(ByVal EmplId As Integer)
        Dim sDepartment As String = ""

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                If BOS.CS().GetEmplLastDepartment(EmplId, sDepartment) AndAlso Not String.IsNullOrWhiteSpace(sDepartment) Then
                    .CommandText = "asp_EditOnlyEmplDep"
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                    .Parameters.Add("@DEPARTMENT", SqlDbType.NChar, 3).Value = sDepartment
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Always writes the last position from history, even when none was found. A blank position
    ''' clears the current one with a null start date.
    ''' </summary>
    Protected Friend Sub UpdateEmplCurrentPos(ByVal EmplId As Integer)
        Dim sPosition As String = ""
        Dim dPositionStart As Date = Nothing

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                BOS.CS().GetEmplLastPosition(EmplId, sPosition, dPositionStart)
                .CommandText = "asp_EditOnlyEmplPos"
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@POSITION", SqlDbType.NChar, 3).Value = sPosition
                If String.IsNullOrWhiteSpace(sPosition) Then
                    .Parameters.Add("@POSITIONSTART", SqlDbType.SmallDateTime).Value = DBNull.Value
                Else
                    .Parameters.Add("@POSITIONSTART", SqlDbType.SmallDateTime).Value = dPositionStart
                End If
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Writes the last hire date and order number only when GetEmplLastDateOn finds one.
    ''' </summary>
    Protected Friend Sub UpdateEmplCurrentDateOn(ByVal EmplId As Integer)
        Dim dDateOn As Date = Nothing
        Dim sOrderNum As String = ""

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                If BOS.CS().GetEmplLastDateOn(EmplId, dDateOn, sOrderNum) Then
                    .CommandText = "asp_EditOnlyEmplDateON"
                    .Parameters.Add("@DATEON", SqlDbType.SmallDateTime).Value = dDateOn
                    .Parameters.Add("@INORDERNUM", SqlDbType.NVarChar, 16).Value = sOrderNum
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                End If
            End With
        End Using
    End Sub

    Protected Friend Sub HRUpdateCurrentEmplDateOff(ByVal EmplId As Integer)
        Dim sOffOrderNum As String = ""
        Dim dDateOff As Date? = Nothing

        BOS.CS().GetEmplLastDateOff(EmplId, sOffOrderNum, dDateOff)

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_EditOnlyEmplDateOff"
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                ' With no dismissal left in history, @DateOff is set to DBNull and the current
                ' dismissal date is cleared.
                .Parameters.Add("@DateOff", SqlDbType.SmallDateTime).Value = IIf(dDateOff.HasValue, dDateOff, DBNull.Value)
                .Parameters.Add("@OffOrderNum", SqlDbType.NVarChar, 16).Value = sOffOrderNum
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Clears the employee's current position and its start date.
    ''' </summary>
    Protected Friend Sub HRUpdateSetEmptyEmplCurrentPos(ByVal EmplId As Integer)
        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_EditOnlyEmplPos"
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@POSITIONSTART", SqlDbType.SmallDateTime).Value = DBNull.Value
                .Parameters.Add("@POSITION", SqlDbType.NChar, 3).Value = ""
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Removes the document's orders and department and position history, and returns True if any
    ''' rows went. When ExistHRDoc returns False for this in-order document, it is treated as the
    ''' first one: deletion is refused while a payroll document exists for the employee, and the
    ''' current fields are not recomputed.
    ''' </summary>
    Protected Friend Function DeleteHRDocTrans() As Boolean
        Dim bFirstInOrder As Boolean = False
        Dim iRowCount As Integer

        If mBaseDocument.DocType = DocumentType.HR_InOrderDoc AndAlso _
           Not modDocs.ExistHRDoc(BOS, mBaseDocument.ISN, DocumentType.HR_InOrderDoc, mBaseDocument.EmplIDRespIn) Then
            bFirstInOrder = True
            If modDocs.ExistWGDoc(BOS, mBaseDocument.EmplIDRespIn) Then
                Throw New ASException(Resources.Resources.ExistWGDocWithEmployee)
            End If
        ElseIf mBaseDocument.DocType = DocumentType.HR_TransferOrderDoc AndAlso _
               Not modDocs.ExistHRDoc(BOS, mBaseDocument.ISN, DocumentType.HR_TransferOrderDoc, mBaseDocument.EmplIDRespIn) AndAlso _
               Not modDocs.ExistHRDoc(BOS, Guid.Empty, DocumentType.HR_InOrderDoc, mBaseDocument.EmplIDRespIn) AndAlso _
               modDocs.ExistWGDoc(BOS, mBaseDocument.EmplIDRespIn) Then
            Throw New ASException(Resources.Resources.ExistWGDocWithEmployee)
        End If

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                ' The three deletions share @ISN and @RowCount. Each count is read straight after
                ' its call, before the next call overwrites it.
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mBaseDocument.ISN
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                .CommandText = "asp_deleteDocWOrder"
                .ExecuteNonQuery()
                iRowCount = CInt(.Parameters("@RowCount").Value)

                .CommandText = "asp_deleteWEmplDepHI"
                .ExecuteNonQuery()
                iRowCount += CInt(.Parameters("@RowCount").Value)

                .CommandText = "asp_deleteWEmplPositionHI"
                .ExecuteNonQuery()
                iRowCount += CInt(.Parameters("@RowCount").Value)
            End With

            ' After the history rows are removed, the current position, department, dismissal date
            ' (for off orders) and hire date are rebuilt from what remains.
            If Not bFirstInOrder Then
                UpdateEmplCurrentPos(mBaseDocument.EmplIDRespIn)
                UpdateEmplCurrentDep(mBaseDocument.EmplIDRespIn)
                If mBaseDocument.DocType = DocumentType.HR_OffOrderDoc Then
                    HRUpdateCurrentEmplDateOff(mBaseDocument.EmplIDRespIn)
                End If
                UpdateEmplCurrentDateOn(mBaseDocument.EmplIDRespIn)
            End If

            DeleteHRDocTrans = iRowCount > 0
        End Using
    End Function

    ''' <summary>
    ''' Updates the department history, then updates the position history or deletes it when
    ''' Position is blank. The parameters are cleared in between, and True is returned if either
    ''' step changed rows.
    ''' </summary>
    Protected Friend Function UpdateHRHIRows(ByVal EmplID As Integer, ByVal DateOn As Date, ByVal OrderNum As String, ByVal Department As String, ByVal PosStartDate As Date, ByVal Position As String) As Boolean
        Dim iRowCount As Integer

        Using AccountantSqlCommand As New SqlClient.SqlCommand
            With AccountantSqlCommand
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_updateWEmplDepHIByEmpl"
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@ORDERDATE", SqlDbType.SmallDateTime).Value = DateOn
                .Parameters.Add("@ORDERNUM", SqlDbType.NVarChar, 16).Value = OrderNum
                .Parameters.Add("@DEPARTMENT", SqlDbType.NChar, 3).Value = Department
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                iRowCount = CInt(.Parameters("@RowCount").Value)
                .Parameters.Clear()

                If String.IsNullOrWhiteSpace(Position) Then
                    .CommandText = "asp_deleteWEmplPositionHIEmpl"
                Else
                    .CommandText = "asp_updateWEmplPositionHIByEmpl"
                    .Parameters.Add("@ORDERDATE", SqlDbType.SmallDateTime).Value = PosStartDate
                    .Parameters.Add("@POSITION", SqlDbType.NChar, 3).Value = Position
                End If
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                iRowCount += CInt(.Parameters("@RowCount").Value)
            End With

            UpdateHRHIRows = iRowCount > 0
        End Using
    End Function

End Class
End Namespace

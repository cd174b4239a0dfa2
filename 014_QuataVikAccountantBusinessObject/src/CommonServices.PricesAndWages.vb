' Stores and reads item prices, employee wage orders and stock-availability data through the
' shared myBOS connection, caches and parameters. StorePrices matches up to three typed price rows
' for one service or material against new values through a price-list data provider. StoreWages
' writes one order per employee through a stored procedure. FillConstFHSumms and
' GetEmployeeFHSumma read the latest order dated on or before a given date, and FillConstFHSumms
' passes amounts to CalcBackAndCoeffSummForOneFeeHold, which applies a coefficient and can search
' for a gross amount whose net after social and income tax equals the entered amount. The
' remaining members look up prices by date or build SQL text, including an availability query
' assembled from optional flags.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Data.SqlClient

Partial Public Class CommonServices
    Inherits CommonServicesBase

    ''' <summary>
    ''' Type "1" carries Price, "2" RetailPrice and "3" CurrPrice in CurrCode, and types 1 and 2 use
    ''' myBOS.NCC as their currency. For each type, an existing row is edited, or deleted when the
    ''' new value is zero. With no existing row, a new one is added only when the value is non-zero,
    ''' so a zero value with no row writes nothing.
    ''' </summary>
    Public Sub StorePrices(IsServicePriceList As Boolean, PriceListsRowColls As List(Of PriceListsRow), ServID_Or_MTID As Integer, ServCode_Or_MTCode As String, Price As Decimal, RetailPrice As Decimal, CurrCode As String, CurrPrice As Decimal)
        ' Used as the date of added rows only when the list is Nothing or empty. Otherwise it ends
        ' as the Date of the last element in list order, not the greatest date, so rows ordered
        ' later-then-earlier give the earlier date.
        Dim LastOneTimeDate As Date = #1/1/2001#
        Dim FoundSalePrice As Boolean = False
        Dim FoundRetailPrice As Boolean = False
        Dim FoundCurrencyPrice As Boolean = False
	
		'Ապահովում ենք, որ եթե տարբեր տեսակի գները կցուցադրվեն տարբեր ամսաթվով, ապա բոլոր գների ամսաթվերը լինի
		'տվյալ ծառայության կամ ապրանքի համար վերջին մուտքագրված գնացուցակի նույն ամսաթվի գինը
        If PriceListsRowColls IsNot Nothing AndAlso PriceListsRowColls.Count > 0 Then
            For Each PriceListsRow As PriceListsRow In PriceListsRowColls
                LastOneTimeDate = PriceListsRow.Date
                ' Codes other than "1", "2" and "3" set no flag, so those rows are never edited or
                ' deleted below.
                Select Case PriceListsRow.Type
                    Case "1"
                        FoundSalePrice = True
                    Case "2"
                        FoundRetailPrice = True
                    Case "3"
                        FoundCurrencyPrice = True
                End Select
            Next
        End If

        ' IsServicePriceList chooses between the service and material price lists. Every add, edit
        ' and delete below goes through this one provider.
        Dim PriceListsDataProvider = myBOS.Data.GetPriceListsDataProvider(IsServicePriceList, ServID_Or_MTID)

        If FoundSalePrice Then
            For Each PriceListsRow As PriceListsRow In PriceListsRowColls
                If PriceListsRow.Type = "1" Then
                    If Price = 0 Then
                        ' The row is identified by its own date, type, the national currency code
                        ' and its TS value.
                        PriceListsDataProvider.Delete(PriceListsRow.Date, ServID_Or_MTID, PriceListsRow.Type, myBOS.NCC, PriceListsRow.TS)
                    Else
                        ' Old and new date, type and currency are passed as the same values, so
                        ' only the price changes.
                        PriceListsDataProvider.Edit(PriceListsRow.Date, PriceListsRow.Date, ServID_Or_MTID, PriceListsRow.Type, PriceListsRow.Type, myBOS.NCC, myBOS.NCC, Price, PriceListsRow.TS, ServCode_Or_MTCode)
                    End If
                    ' Stops at the first sale-price row, so at most one such row is changed per
                    ' call even if the list holds several.
                    Exit For
                End If
            Next
        ElseIf Price <> 0 Then
            ' Reached only when the list had no type "1" row. A zero Price is treated as no price
            ' and adds nothing.
            PriceListsDataProvider.Add(LastOneTimeDate, ServID_Or_MTID, "1", myBOS.NCC, Price, ServCode_Or_MTCode)
        End If

        If FoundRetailPrice Then
            For Each PriceListsRow As PriceListsRow In PriceListsRowColls
                If PriceListsRow.Type = "2" Then
                    If RetailPrice = 0 Then
                        PriceListsDataProvider.Delete(PriceListsRow.Date, ServID_Or_MTID, PriceListsRow.Type, myBOS.NCC, PriceListsRow.TS)
                    Else
                        PriceListsDataProvider.Edit(PriceListsRow.Date, PriceListsRow.Date, ServID_Or_MTID, PriceListsRow.Type, PriceListsRow.Type, myBOS.NCC, myBOS.NCC, RetailPrice, PriceListsRow.TS, ServCode_Or_MTCode)
                    End If
                    Exit For
                End If
            Next
        ElseIf RetailPrice <> 0 Then
            ' Same rule as for the sale price: the retail row is added only when no type "2" row
            ' existed and RetailPrice is non-zero.
            PriceListsDataProvider.Add(LastOneTimeDate, ServID_Or_MTID, "2", myBOS.NCC, RetailPrice, ServCode_Or_MTCode)
        End If

        If FoundCurrencyPrice Then
            For Each PriceListsRow As PriceListsRow In PriceListsRowColls
                If PriceListsRow.Type = "3" Then
                    If CurrPrice = 0 Then
                        ' The delete uses the row's own CurrCode, not the CurrCode argument, so it
                        ' matches the stored row even if the caller passed another currency.
                        PriceListsDataProvider.Delete(PriceListsRow.Date, ServID_Or_MTID, PriceListsRow.Type, PriceListsRow.CurrCode, PriceListsRow.TS)
                    Else
                        ' Unlike types 1 and 2, the currency can change here, from the row's
                        ' CurrCode to the CurrCode argument.
                        PriceListsDataProvider.Edit(PriceListsRow.Date, PriceListsRow.Date, ServID_Or_MTID, PriceListsRow.Type, PriceListsRow.Type, PriceListsRow.CurrCode, CurrCode, CurrPrice, PriceListsRow.TS, ServCode_Or_MTCode)
                    End If
                    Exit For
                End If
            Next
        ElseIf CurrPrice <> 0 AndAlso Not String.IsNullOrWhiteSpace(CurrCode) Then
            ' A currency row also needs a non-blank CurrCode. A non-zero CurrPrice with a blank
            ' code is dropped.
            PriceListsDataProvider.Add(LastOneTimeDate, ServID_Or_MTID, "3", CurrCode, CurrPrice, ServCode_Or_MTCode)
        End If

    End Sub

    ''' <summary>
    ''' A single command is reused for every row. FeeHold, the fixed date and ISN are bound once, so
    ''' each execution sends the same ISN and date, and only EmplID, Summ and Default change. An
    ''' empty list executes nothing. ExecuteNonQuery does not open myBOS.Connection, so it must
    ''' already be open.
    ''' </summary>
    Public Sub StoreWages(EmplListsRows As List(Of EmployeeOrdersRow), FeeHoldCode As String)
        Using cmdOrderInsert As SqlCommand = New SqlCommand
            With cmdOrderInsert
                .Connection = myBOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = "asp_addoreditWOrder"

                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = #1/1/2001#
                ' The Guid is created once, before the loop, not once per employee.
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
                .Parameters.Add("@EmplID", SqlDbType.Int)
                .Parameters.Add("@Summ", SqlDbType.Money)
                .Parameters.Add("@Default", SqlDbType.Bit)
                For Each EmployeeOrdersRow As EmployeeOrdersRow In EmplListsRows
                    .Parameters("@EmplID").Value = EmployeeOrdersRow.EmplID
                    .Parameters("@Summ").Value = EmployeeOrdersRow.Summa
                    .Parameters("@Default").Value = EmployeeOrdersRow.IsDefault
                    .ExecuteNonQuery()
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' For each row, copies the latest order amount dated on or before mDate into Summa and SummaR.
    ''' Rows with no such order keep their earlier values. The fee/hold's coefficient, VarRs flag
    ''' and timesheet code then decide whether SummaR is recalculated and whether Days and Hours are
    ''' filled.
    ''' </summary>
    Public Sub FillConstFHSumms(EmplListsRows As List(Of WG_ConstFeeHold.WGConstFeeHoldSpecificationRow), mDate As Date, FeeHoldCode As String)

        Dim fSUMMAOrdinal As Integer
        Dim FCOEFFOrdinal As Integer
        Dim TABCODEOrdinal As Integer
        Dim FVARRSOrdinal As Integer
        ' These come from the WFEESHOLDS join on the single FeeHoldCode, so each employee that has
        ' an order returns the same values. They keep the values from the last row read, and stay
        ' at these defaults when no employee has an order.
        Dim fCoeff As Decimal = 0
        Dim fVarRs As Boolean = False
        Dim TabeliCode As String = ""
        ' Passed to GetTabelInformation on every iteration and read right after the call to decide
        ' how Days and Hours are split. It starts at 0.
        Dim KoeffWH As Decimal

        Using cmd As SqlCommand = New SqlCommand
            With cmd
                .Connection = myBOS.Connection
                ' TOP(1) with ORDER BY fDATE DESC picks the newest order not later than @Date.
                ' isnull turns a missing timesheet into an empty TABCODE, so GetString below never
                ' reads NULL.
                .CommandText = " SELECT TOP(1) O.fSUMMA, F.fCOEFF, F.fVARRS, isnull(T.fCODE, '') AS TABCODE " &
                                     " FROM WORDERS AS O " &
                                     "        INNER JOIN WFEESHOLDS AS F " &
                                     "                ON (O.fFEEHOLD = F.fCODE) " &
                                     "   LEFT OUTER JOIN WTABELS AS T " &
                                     "                ON (F.fTABCODE = T.fCODE) " &
                                     " WHERE fFEEHOLD = @FeeHold AND fEMPLID = @EmplID AND fDATE <= @Date " &
                                     " ORDER BY fDATE DESC "
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                .Parameters.Add("@EmplID", SqlDbType.Int)
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mDate
                For Each EmplListsRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In EmplListsRows
                    .Parameters("@EmplID").Value = EmplListsRow.EmplID
                    ' Each reader is disposed before the next ExecuteReader on the same
                    ' connection. Without that, SqlClient would reject a second open reader there
                    ' unless multiple active result sets are enabled.
                    Using reader = .ExecuteReader
                        With reader
                            fSUMMAOrdinal = .GetOrdinal("fSUMMA")
                            FCOEFFOrdinal = .GetOrdinal("fCOEFF")
                            TABCODEOrdinal = .GetOrdinal("TABCODE")
                            FVARRSOrdinal = .GetOrdinal("fVARRS")
                            If .Read() Then
                                fCoeff = .GetDecimal(FCOEFFOrdinal)
                                TabeliCode = .GetString(TABCODEOrdinal)
                                fVarRs = .GetBoolean(FVARRSOrdinal)
                                EmplListsRow.Summa = .GetDecimal(fSUMMAOrdinal)
                                ' SummaR starts equal to Summa and is replaced only by the
                                ' recalculation below.
                                EmplListsRow.SummaR = EmplListsRow.Summa
                            End If
                        End With
                    End Using
                Next
            End With
        End Using

        ' AndAlso binds tighter than OrElse, so this reads fVarRs OrElse (fCoeff <> 0 AndAlso
        ' fCoeff <> 1). For example, fCoeff 1.5 recalculates, while fCoeff 1 with fVarRs False
        ' does not. Rows without an order are also recalculated from their existing Summa.
        If fVarRs OrElse fCoeff <> 0 AndAlso fCoeff <> 1 Then
            For Each EmplListsRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In EmplListsRows
                EmplListsRow.SummaR = myBOS.CS.CalcBackAndCoeffSummForOneFeeHold(FeeHoldCode, EmplListsRow.EmplID, EmplListsRow.Summa)
            Next
        End If

        If Not String.IsNullOrWhiteSpace(TabeliCode) Then
            For Each EmplListsRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In EmplListsRows
                ' The arguments do not depend on the row, so every row gets the same Days for the
                ' month of mDate. With KoeffWH 1 the figure moves to Hours and Days becomes 0, for
                ' example 22 gives Hours 22 and Days 0. With KoeffWH 8 it gives Hours 176.00 and
                ' Days stays 22.
                EmplListsRow.Days = GetTabelInformation(Month(mDate), TabeliCode, KoeffWH)
                If KoeffWH = 1 Then
                    EmplListsRow.Hours = EmplListsRow.Days
                    EmplListsRow.Days = 0
                Else
                    EmplListsRow.Hours = (EmplListsRow.Days * KoeffWH).RoundAs(2)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 and leaves IsDefault untouched when the employee has no order for the fee/hold
    ''' dated on or before mDate. Otherwise it returns the newest such order's amount and default
    ''' flag.
    ''' </summary>
    Public Function GetEmployeeFHSumma(FeeHoldCode As String, EmplID As Integer, mDate As Date, Optional ByRef IsDefault As Boolean = False) As Decimal
        GetEmployeeFHSumma = 0
        Using cmd As SqlCommand = New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandText = " SELECT TOP(1) fSUMMA, fDEFAULT " &
                                  " FROM WORDERS " &
                                  " WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold AND fDATE <= @Date " &
                                  " ORDER BY fDATE DESC"
            With cmd
                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHoldCode
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = mDate
                Using Reader As SqlDataReader = .ExecuteReader
                    With Reader
                        If .Read Then
                            GetEmployeeFHSumma = .GetDecimal(.GetOrdinal("fSUMMA"))
                            IsDefault = .GetBoolean(.GetOrdinal("fDEFAULT"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Sums fSUMMR only for the exact date. When nothing matches, GROUP BY yields no row and
    ''' ExecuteScalar returns Nothing, which the implicit conversion to Decimal turns into 0.
    ''' </summary>
    Public Function GetSummForCalcSalary(EmplId As Integer, FeeHold As String, [Date] As Date) As Decimal
        Using cmd As SqlCommand = New SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandText = " SELECT SUM(fSUMMR) " &
                                      " FROM WENTRIES " &
                                      " WHERE fEMPLID = @EmplID AND fFEEHOLD = @FeeHold AND fDATE = @Date " &
                                      " GROUP BY fEMPLID "

                .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplId
                .Parameters.Add("@FeeHold", SqlDbType.NChar, 3).Value = FeeHold
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = [Date]
                Return .ExecuteScalar()
            End With
        End Using
    End Function

    ''' <summary>
    ''' Multiplies SummOrd by the fee/hold coefficient and rounds it to WgRoundDegree. When the
    ''' fee/hold has VarRs set, it then searches by halving for a gross amount ex whose net, after
    ''' employee social tax and income tax, lies within 0.01 of that amount. Throws ASException when
    ''' the employee is not in the cache.
    ''' </summary>
    Public Function CalcBackAndCoeffSummForOneFeeHold(FeeHoldCode As String, EmplID As Integer, SummOrd As Decimal) As Decimal
        Dim curWFeesHoldsRow As New WFeesHoldsRow
        Dim SummRAbd As Decimal
        Dim SummR As Decimal
        Dim i As Decimal
        Dim n As Decimal
        Dim incometax As Decimal
        Dim employeesocial As Decimal
        Dim ex As Decimal
        ' Both settings are percentages and are divided by 100 in the loop. The social rate is
        ' read from WgEmployeeSocialTaxPercent.
        Dim UnitaxIncomePer As Decimal = myBOS.Params.WgIncomeTaxPercent
        Dim UnitaxEmployerSocialPer As Decimal = myBOS.Params.WgEmployeeSocialTaxPercent

        Dim curEmployeesCacheRow As EmployeesCacheRow = myBOS.Cache.Employees.GetEmployeeByID(EmplID, True)
        If curEmployeesCacheRow Is Nothing Then
            Throw New ASException(String.Format(Resources.Resources.EmployeeIDNotExist, EmplID))
        End If

        curWFeesHoldsRow = GetFeeHoldProperties(FeeHoldCode, False)

        ' A coefficient of 0 or 1 counts as no coefficient. For example, SummOrd 1000 with Coeff
        ' 1.2 gives 1200 before rounding.
        If Not String.IsNullOrWhiteSpace(curWFeesHoldsRow.Code) AndAlso curWFeesHoldsRow.Coeff <> 0 AndAlso curWFeesHoldsRow.Coeff <> 1 Then
            SummR = (SummOrd * curWFeesHoldsRow.Coeff).RoundAs(myBOS.Params.WgRoundDegree)
        Else
            SummR = SummOrd.RoundAs(myBOS.Params.WgRoundDegree)
        End If

        'Մինչև հետհաշվարկի հաշվելը՝ սովորական նախահաշվվելու սկզբունքով է հաշվարկվում գումար՝ SummR-ը՝
        'սկզբնական աշխատավարձ ստացողի աշխատավարձը, նրանից հաշվվելիք հարկերով զբաղվելու համար
        If Not String.IsNullOrWhiteSpace(curWFeesHoldsRow.Code) AndAlso curWFeesHoldsRow.VarRs AndAlso SummR <> 0 Then
            ' The search keeps SummRAbd as the upper bound, n as the lower bound and i as the
            ' target net. The bounds start at twice the net and the net itself.
            SummRAbd = SummR * 2
            'Մինչեւ հետհաշվարկի գումարը հաշելը՝ սովորական նախահաշվվելու սկզբունքով կհաշվվի գումար՝ SummR-ը՝
            'սկզբնական աշխատավարձ ստացողի աշխատավարձը, նրանից հաշվվելիք հարկերով զբաղվելու համար
            n = SummR
            i = SummR
            ex = SummR * 1.28

            ' At most 2001 passes. If none converges, SummR keeps its value from before the loop.
            For s As Integer = 0 To 2000
                incometax = 0
                employeesocial = 0
                ' Social tax applies only when both the fee/hold and the employee have the flag.
                ' It is computed on the candidate gross ex and rounded to 2 places.
                If curWFeesHoldsRow.EmployeeSocial AndAlso curEmployeesCacheRow.EmployeeSocial Then
                    employeesocial = ((ex * UnitaxEmployerSocialPer) / 100).RoundAs(2)
                End If
                ' Income tax is charged on ex minus the social tax and is skipped entirely for
                ' ReducedIncome fee/holds.
                If curWFeesHoldsRow.IncomeTax AndAlso curEmployeesCacheRow.IncomeTax AndAlso Not curWFeesHoldsRow.ReducedIncome Then
                    incometax = (((ex - employeesocial) * UnitaxIncomePer) / 100).RoundAs(2)
                End If
                ' Converged once the net is within 0.01 of the target. For example, with target
                ' 100, 20% income tax and no social tax, ex 125 gives tax 25 and net 100, so SummR
                ' becomes 125 rounded to WgRoundDegree.
                If Math.Abs(CDec(ex - incometax - employeesocial - i)) < 0.01 Then
                    SummR = ex.RoundAs(myBOS.Params.WgRoundDegree)
                    Exit For
                End If
                ' Net too high means ex becomes the new upper bound and the next guess is the
                ' midpoint toward n. If that midpoint equals ex, the search cannot move, so it
                ' stops and leaves SummR unchanged.
                If (ex - incometax - employeesocial).RoundAs(2) > i Then
                    If ex = ((ex + n) / 2).RoundAs(2) Then
                        Exit For
                    Else
                        SummRAbd = ex
                        ex = ((SummRAbd + n) / 2).RoundAs(2)
                    End If
                ElseIf (ex - incometax - employeesocial).RoundAs(2) < i Then
                    ' Net too low means ex becomes the new lower bound n and the next guess moves
                    ' halfway toward SummRAbd. It stops when the guess would not change.
                    If ex = ((SummRAbd + ex) / 2).RoundAs(2) Then
                        Exit For
                    Else
                        n = ex
                        ex = ((SummRAbd + n) / 2).RoundAs(2)
                    End If
                End If
            Next
        End If

        ' Equals the coefficient-adjusted amount unless the search above converged.
        Return SummR

    End Function

    ''' <summary>
    ''' Materials use the material procedure and every other ItemType uses the service procedure.
    ''' The result is fPRICE from the first returned row, or 0 when none is returned.
    ''' </summary>
    Public Function GetItemPriceByDate([Date] As Date, ItemType As Short, PriceType As String, CurrCode As String, ItemID As Integer) As Decimal
        GetItemPriceByDate = 0
        Using cmd As SqlCommand = New SqlCommand
            With cmd
                .Connection = myBOS.Connection
                .CommandType = System.Data.CommandType.StoredProcedure
                If ItemType = InvoiceRowType.Materials Then
                    .CommandText = "asp_getMTPriceByDate"
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = ItemID
                Else
                    .CommandText = "asp_getServPriceByDate"
                    .Parameters.Add("@ServID", SqlDbType.Int).Value = ItemID
                End If

                .Parameters.Add("@PriceType", SqlDbType.Char, 1).Value = PriceType
                .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = [Date]
                Using Reader As SqlDataReader = .ExecuteReader
                    With Reader
                        If .Read Then
                            GetItemPriceByDate = .GetDecimal(.GetOrdinal("fPRICE"))
                        End If
                    End With
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Builds the command without executing it, so the caller runs and disposes it. It returns
    ''' per-material, per-storage balances as of dAsOfDate: quantity and cost sums are signed by
    ''' fDBCR, with 0 subtracting and any other value adding. Optional flags add columns, joins,
    ''' filters and the matching GROUP BY entries, and the table hints keep literal #Lock# markers
    ''' that are not replaced here.
    ''' </summary>
    Friend Function CreateRSForMTAvailability(dAsOfDate As Date, ByVal Storage As String, ByVal MaterialGroup As String, intMTID As Integer, ByVal syntheticAcc As String, Optional ByVal showByDifferentAcc As Boolean = False, Optional ByVal showByDiffParties As Boolean = False, Optional ByVal minQtys As String = "", Optional ByVal onlyForTAccount As Boolean = False, Optional ByVal onlyForTurnOver As Boolean = False,
                                             Optional ByVal partyBase As Guid = Nothing, Optional ByVal partyRow As Integer = -1, Optional showAlsoBadRows As Boolean = False, Optional ByVal priceListType As String = "", Optional ByVal currencyCode As String = "") As SqlCommand
        ' The same column text is used in the SELECT, wrapped with a default of "0", and in the
        ' GROUP BY, so the two lists stay in step.
        Dim addingConcatSubstrInColumns As String = ConvertValuesToMaxDatePriceColumns(priceListType)

        CreateRSForMTAvailability = New SqlCommand
        With CreateRSForMTAvailability
            .Connection = myBOS.Connection
            .CommandTimeout = myBOS.ReportQueryTimeout
            If Not String.IsNullOrWhiteSpace(priceListType) Then
                ' For each material, MAX is taken over text made of the yyyymmdd date (style 112)
                ' followed by the price. Because the date prefix sorts first, the greatest text
                ' belongs to the latest row not after @Date, whatever its price. Type 3 only
                ' considers rows in @CurrCode.
                .CommandText = " With RECENTPRICES  " &
                            "AS  " &
                            "(SELECT fMTID  " &
                            ", MAX( " &
                            "CASE fTYPE                     " &
                            "WHEN 1 " &
                            "THEN CONVERT(char(8),fDATE,112)+CONVERT(varchar(20),fPRICE)  " &
                            "				  ELSE NULL " &
                            "	    END" &
                            ") AS MAXDatePrice_t1  " &
                            "    , MAX( " &
                            "CASE fTYPE  " &
                            "				 WHEN 2 " &
                            "THEN CONVERT(char(8),fDATE,112)+CONVERT(varchar(20),fPRICE) " &
                            "				  ELSE NULL " &
                            "		END" &
                            ") AS MAXDatePrice_t2  " &
                            ", MAX( " &
                            "CASE fTYPE  " &
                            "				 WHEN 3 " &
                            "THEN (CASE WHEN fCUR = @CurrCode THEN CONVERT(char(8),fDATE,112)+CONVERT(varchar(20),fPRICE) ELSE NULL END) " &
                            "				  ELSE NULL " &
                            "	   END" &
                            ") AS MAXDatePrice_t3  " &
                            "FROM MTPRICELIST  " &
                            "WHERE  fDATE <= @Date  " &
                            "GROUP BY fMTID)  "
                ' Falls back to BOS.NCC() when no currency is given. The parameter is added only
                ' when the CTE that uses it is present.
                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = If(String.IsNullOrWhiteSpace(currencyCode), BOS.NCC(), currencyCode)
            End If
            ' Appended directly after the CTE, which must be followed by the statement that uses
            ' it. For example, a receipt of 10 with fDBCR 1 and an issue of 4 with fDBCR 0 give
            ' QTY 6.
            .CommandText &= " SELECT   H.fMTID, H.fSTORAGE " &
                            ", SUM(H.fQTY      * (CASE H.fDBCR WHEN 0 THEN -1 ELSE 1 END)) AS QTY " &
                            ", SUM(H.fCOSTSUMM * (CASE H.fDBCR WHEN 0 THEN -1 ELSE 1 END)) AS COSTSUMM " &
                            ", SUM(H.fCOSTVATSUMM * (CASE H.fDBCR WHEN 0 THEN -1 ELSE 1 END)) AS COSTVATSUMM " &
                            ", M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fEXPORTEDB2B, M.fEXPMETHOD, CAST(DATALENGTH(fIMAGE) AS int) " &
                            " AS fIMAGELEN " &
                            ", IsNull(M.fBODY, '') AS EXTBODY "
            If Not String.IsNullOrWhiteSpace(priceListType) Then
                .CommandText &= ", " & AddingIsNullSubstringClauseToColumns(addingConcatSubstrInColumns, "0")
            End If
            ' Each column added for parties must also appear in the party part of the GROUP BY
            ' below, or the query fails.
            If showByDiffParties Then
                .CommandText &=
                   ", H.fPARTYBASE, H.fPARTYROW " &
                   ", P.fDATE AS INDATE, P.fPARTID AS PARTID " &
                   ", IsNull(D.fDOCNUM, '') AS fDOCNUM, IsNull(D.fDOCTYPE, 0) AS fDOCTYPE " &
                   ", IsNull(PPART.fPARTCODE, '') AS PARTYPARTCODE " &
                   ", IsNull(PPART.fCAPTION, '') AS PARTYPARTCAPTION " &
                   ", IsNull(PPART.fTAXCODE, '') AS PARTYPARTTAXCODE" &
                   ", P.fCOST, P.fCOSTVAT "
            End If
            If showByDifferentAcc Then
                .CommandText &= ", H.fACC "
            End If
            If Not String.IsNullOrWhiteSpace(minQtys) Then
                .CommandText &= ", M.fMINQTY, M.fMAXQTY "
            End If
            .CommandText &=
                   " FROM MTHI AS H WITH(#Lock#) " &
                   "   INNER JOIN MATERIALS AS M WITH(#Lock#) " &
                   "           ON (H.fMTID = M.fMTID) "
            If Not String.IsNullOrWhiteSpace(priceListType) Then
                .CommandText &=
                   "   LEFT OUTER JOIN RECENTPRICES AS R " &
                   "           ON H.fMTID = R.fMTID "
            End If
            If showByDiffParties Then
                .CommandText &=
                   "        INNER JOIN PARTIES AS P WITH(#Lock#) " &
                   "                ON (H.fPARTYBASE = P.fPARTYBASE " &
                   "               AND  H.fPARTYROW = P.fPARTYROW) " &
                   "   LEFT OUTER JOIN PARTNERS AS PPART WITH(#Lock#) " &
                   "                ON (P.fPARTID = PPART.fPARTID) " &
                   "   LEFT OUTER JOIN DOCUMENTS AS D WITH(#Lock#) " &
                   "                ON (H.fPARTYBASE = D.fISN) "
            End If
            ' The group join is added only when no specific material is requested, which matches
            ' the group condition added in the WHERE clause. A positive intMTID ignores
            ' MaterialGroup.
            If intMTID <= 0 AndAlso Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                .CommandText &=
                   "   INNER JOIN MATERGRP AS GR WITH(#Lock#) " &
                   "           ON (GR.fCODE = M.fGROUP) "
            End If
            .CommandText &=
                   " WHERE H.fDATE <= @Date "
            .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dAsOfDate
            If Not String.IsNullOrWhiteSpace(Storage) Then
                .CommandText &= " AND H.fSTORAGE = @Storage "
                .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = Storage
            End If
            If intMTID > 0 Then
                .CommandText &= " AND H.fMTID = @MTID "
                .Parameters.Add("@MTID", SqlDbType.Int).Value = intMTID
            ElseIf Not String.IsNullOrWhiteSpace(MaterialGroup) Then
                ' The group must exist in the cache, because its Path is needed to match
                ' subgroups.
                Dim curMTGroupCache As MTGroupRow = myBOS.Cache.MTGroup.GetMTGroupByCode(MaterialGroup, True)
                If curMTGroupCache Is Nothing Then
                    Throw New ASException(String.Format(Resources.Resources.MTGroupCodeNotExist, MaterialGroup.Trim()))
                End If
                .CommandText &=
                   " AND (GR.fCODE = @MTGroup " &
                   "OR GR.fPATH LIKE @Path) "
                .Parameters.Add("@MTGroup", SqlDbType.NChar, 5).Value = MaterialGroup
                ' Matches the group itself by code, and its descendants whose path begins with
                ' this group's path followed by "!".
                .Parameters.Add("@Path", SqlDbType.NVarChar, 50).Value = curMTGroupCache.Path.Trim() & "!%"
            End If
            If Not String.IsNullOrWhiteSpace(syntheticAcc) Then
                .CommandText &= " AND H.fACC = @Account "
                .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = syntheticAcc
            End If
            ' With the defaults, partyBase is an empty Guid and partyRow is -1. Callers setting
            ' onlyForTAccount are expected to pass real values.
            If onlyForTAccount Then
                .CommandText &= " AND H.fPARTYBASE = @PartyBase AND H.fPARTYROW = @PartyRow "
                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = partyBase
                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = partyRow
            End If
            ' Every non-aggregated SELECT column must be listed here, which is why each optional
            ' branch below mirrors an earlier SELECT branch.
            .CommandText &=
                   "  GROUP BY H.fMTID, H.fSTORAGE "
            If Not String.IsNullOrWhiteSpace(priceListType) Then
                .CommandText &= ", " & addingConcatSubstrInColumns
            End If
            If showByDifferentAcc Then
                .CommandText &= ", H.fACC "
            End If
            If showByDiffParties Then
                .CommandText &=
                   ", H.fPARTYBASE, H.fPARTYROW " &
                   ", P.fDATE, P.fPARTID, D.fDOCNUM, D.fDOCTYPE " &
                   ", PPART.fPARTCODE, PPART.fCAPTION, PPART.fTAXCODE" &
                   ", P.fCOST, P.fCOSTVAT "
            End If
            If Not String.IsNullOrWhiteSpace(minQtys) Then
                .CommandText &= ", M.fMINQTY, M.fMAXQTY "
            End If
            .CommandText &= ", M.fMTCODE, M.fCAPTION, M.fUNIT, M.fGROUP, M.fEXPORTEDB2B, M.fEXPMETHOD, cast(DATALENGTH(fIMAGE) AS int), M.fBODY "
            ' onlyForTurnOver skips HAVING, so rows with zero balances are kept.
            If Not onlyForTurnOver Then
                .CommandText &= " HAVING ( "
                ' A blank minQtys keeps non-zero balances, and "1" keeps balances at or below a
                ' non-zero minimum. Any other value adds no quantity filter but still selects the
                ' min and max columns.
                If String.IsNullOrWhiteSpace(minQtys) Then
                    .CommandText &= " Sum(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 else 1 END)) <> 0 "
                ElseIf minQtys = "1" Then
                    .CommandText &= " (Sum(H.fQTY * (CASE H.fDBCR WHEN 0 then -1 else 1 END)) <= M.fMINQTY AND M.fMINQTY <> 0) "
                Else
                    .CommandText &= " 1 = 1 "
                End If
                ' Also keeps rows whose quantity filter fails but whose cost or VAT cost sums are
                ' non-zero.
                If showAlsoBadRows Then
                    .CommandText &= " OR Sum(H.fCOSTSUMM * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) <> 0  OR Sum(H.fCOSTVATSUMM * (CASE H.fDBCR WHEN 0 then -1 ELSE 1 END)) <> 0 "
                End If
                .CommandText &= ") "
            End If
            .CommandText &=
               "   ORDER BY M.fMTCODE, H.fSTORAGE "
        End With
    End Function

    ''' <summary>
    ''' Wraps each value from SplitSelected in brackets and joins them with ", ", then trims the
    ''' trailing separator. For example, values A and B give "[A], [B]", and an empty list gives "".
    ''' </summary>
    Public Function ConvertValuesToPivotColumns(values As String) As String
        ConvertValuesToPivotColumns = ""
        Dim periodSelectedVals As List(Of String) = values.SplitSelected()
        For Each selVal In periodSelectedVals
            ConvertValuesToPivotColumns &= "[" & selVal & "], "
        Next
        If Not String.IsNullOrWhiteSpace(ConvertValuesToPivotColumns) Then
            ConvertValuesToPivotColumns = ConvertValuesToPivotColumns.Substring(0, ConvertValuesToPivotColumns.Length - 2)
        End If
    End Function

End Class

' Part of the CommonServices class that reads prices, exchange rates, stock by party, and account
' remainders straight from the database, and does VAT and revaluation arithmetic on them. Each
' query runs on myBOS.Connection and reads only the first row or a single aggregate.
' GetExchangeRates feeds CalcRevaluateSum, which also calls the GetLastEntriesDate and GetRem
' overloads of the same class. The UpdateNextNumber methods write through stored procedures and
' then touch a myBOS.Cache timestamp. SplitRem turns one signed remainder into a debit/credit
' pair.
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Web.Services.Protocols
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.FixedAssets
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region "Shared Friend Functions"

    ''' <summary>
    ''' Возвращает запас партии на сегодня
    ''' </summary>
    Public Function ExistAvailByParty(ByVal PartyBase As Guid, ByVal PartyRow As Integer, ByVal MTID As Integer) As Decimal
        ' Stays 0 only if the reader yields no row. The aggregate query always returns one row, so
        ' the normal exit is the Return inside the Read branch.
        Dim Quantity As Decimal = 0

        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection

            ' Sums quantities over every MTHI row of this party row and item, with no date filter.
            ' Rows with fDBCR = 0 count as outflow (negated) and all others as inflow. IsNull
            ' turns the NULL sum of zero matching rows into 0. Example: inflows 10 and 5 with an
            ' outflow of 3 give 12.
            cmd.CommandText =
                " SELECT IsNull(SUM(fQTY * (CASE fDBCR WHEN 0 then -1 ELSE 1 END)), 0) AS fTOTALQTY " &
                " FROM MTHI " &
                " WHERE fPARTYBASE = @PartyBase and fPARTYROW = @PartyRow AND fMTID = @MTID "

            With cmd.Parameters
                .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = PartyBase
                .Add("@PartyRow", SqlDbType.Int).Value = PartyRow
                .Add("@MTID", SqlDbType.Int).Value = MTID
            End With

            Using dr As SqlDataReader = cmd.ExecuteReader
                If dr.Read Then
                    Quantity = dr.GetDecimal(dr.GetOrdinal("fTOTALQTY"))
                    Return Quantity
                End If
            End Using
        End Using

        Return Quantity
    End Function

    ''' <summary>
    ''' Returns the fISN of each saved document of the listed types whose MTINVOICELIST rows
    ''' disagree with their summed SALES rows. The list is ordered by document date, then fISN.
    ''' DISTINCT on (fDATE, fISN) keeps one entry per document even when several of its rows match.
    ''' </summary>
    Private Function GetDocISNForCleanUpList(ByVal Accuracy As Decimal) As List(Of Guid)
        Dim res As New List(Of Guid)

        Using command As New SqlCommand
            With command
                .Connection = myBOS.Connection
                .CommandTimeout = 6000
                ' The SL common table expression totals SALES quantity and currency sum per
                ' (fBASE, fROWID). The LEFT JOIN then leaves SL.fBASE NULL for invoice rows that
                ' have no sales at all, and such rows are always selected.
                .CommandText = _
                    "With SL As " & _
                    "(" & _
                    "    Select fBASE, fROWID " & _
                    "    , SUM(fQTY) As fTOTALQTY, SUM(fCURSUMM) As fTOTALCURSUMM " & _
                    "    FROM SALES " & _
                    "    GROUP BY fBASE, fROWID " & _
                    ") " & _
                    "Select DISTINCT D.fDATE, D.fISN " & _
                    "FROM MTINVOICELIST As L " & _
                    "       INNER JOIN DOCUMENTS As D  " & _
                    "               On (L.fISN = D.fISN) " & _
                    "  LEFT OUTER JOIN SL  " & _
                    "               On (L.fISN = SL.fBASE And L.fROWID = SL.fROWID) " & _
                    "WHERE D.fDOCSTATE = " & CByte(QuataVik.Accountant.BusinessObjects.DocumentState.Saved) & " " & _
                    StringExtension.CreateListCondition("+ " & CByte(5) & " " & CByte(20), "D.fDOCTYPE", " ", True) & "  And " & _
                    "(SL.fBASE Is NULL Or L.fQUANTITY <> SL.fTOTALQTY Or "
                ' Accuracy decides how the sum comparison is closed. With 0, any sum difference
                ' selects the row. Otherwise only a nonzero difference no larger than Accuracy
                ' counts. Example: with Accuracy 0.05, sums of 100.00 vs 99.97 qualify, but 100.00
                ' vs 99.00 do not, unless the quantity also differs or the sales are missing.
                If Accuracy = 0 Then
                    .CommandText += " " & _
                    "        L.fSUMMA1 <> SL.fTOTALCURSUMM ) "
                Else
                    .CommandText += " " & _
                    "   (ABS(L.fSUMMA1 - SL.fTOTALCURSUMM) <= @Accuracy And " & _
                    "         L.fSUMMA1 <> SL.fTOTALCURSUMM )) "
                End If
                .CommandText += " ORDER BY D.fDATE, D.fISN "
                ' The parameter is added in both branches, although the Accuracy = 0 text never
                ' references it.
                .Parameters.Add("@Accuracy", SqlDbType.Money).Value = Accuracy
            End With

            Using dr As SqlDataReader = command.ExecuteReader
                With dr
                    While .Read
                        res.Add(.GetGuid(.GetOrdinal("fISN")))
                    End While
                End With
            End Using
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Compares after trimming both the pattern and each element, so " A " matches "A". An empty
    ''' array has UBound -1, so the loop does not run and the result is False.
    ''' </summary>
    Public Function IsIn(ByVal sPattern As String, ByVal Arr() As String) As Boolean
        Dim i As Integer

        sPattern = sPattern.Trim()
        For i = 0 To UBound(Arr)
            If Arr(i).Trim() = sPattern Then
                Return True
            End If
        Next i

        Return False
    End Function

    ''' <summary>
    ''' Возвращает размер НДС по типу НДС
    ''' </summary>
    Public Function CalcVATAmountByType(ByVal BaseSumma As Decimal, ByVal VATType As String, Optional ByVal Precision As Integer = 2) As Decimal
        ' The system VAT rate is a percentage. Example with 20: type "1" adds VAT on top, so 1000
        ' gives 200. Type "2" extracts VAT from a VAT-inclusive amount, so 1200 * 20 / 120 gives
        ' 200.
        Dim mVatRateSys As Decimal = myBOS.Params.VAT

        Select Case VATType
            Case "1"
                Return ( _
                    BaseSumma * mVatRateSys / 100 _
                ).RoundAs(Precision)
            Case "2"
                Return ( _
                    BaseSumma * mVatRateSys / (100 + mVatRateSys) _
                ).RoundAs(Precision)
            ' Type "5" uses the separate VATIncluded percentage applied directly to the base under
            ' the Armenian localization. Elsewhere it behaves exactly like type "2". Any other
            ' type yields 0 without rounding.
            Case "5"
                If SettingsHelper.Localization = Localizations.Armenia Then
                    Return ( _
                        BaseSumma * myBOS.Params.VATIncluded / 100 _
                    ).RoundAs(Precision)
                Else
                    Return ( _
                        BaseSumma * mVatRateSys / (100 + mVatRateSys) _
                    ).RoundAs(Precision)
                End If
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Only type "1" produces VAT here. It is the VATIncluded percentage of the base, rounded to
    ''' precision, and every other type returns 0.
    ''' </summary>
    Public Function CalcVATAmountByTypeRetial(ByVal baseSumma As Decimal, ByVal vatType As String, Optional ByVal precision As Integer = 2) As Decimal
        If vatType = "1" Then
            Return (baseSumma * myBOS.Params.VATIncluded / 100).RoundAs(precision)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Выдает цену на дату
    ''' </summary>
    ''' <param name="MTID">ID номенклатур</param>
    ''' <param name="Date">Дата (до которой или равняется)</param>
    ''' <param name="PriceType">Тип цены</param>
    ''' <param name="CurrCode">Валюта (NULL - основная валюта)</param>
    Public Function GetPriceByDate(ByVal MTID As Integer, ByVal [Date] As Date, ByVal PriceType As String, Optional ByVal CurrCode As String = Nothing) As Decimal
        ' A Nothing currency means the national currency myBOS.NCC, so callers pass a code only
        ' for foreign prices.
        If CurrCode Is Nothing Then
            CurrCode = myBOS.NCC
        End If
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection
                ' TOP(1) with fDATE DESC picks the most recent price dated on or before the given
                ' date for this item, type and currency. If no such row exists, the method returns
                ' 0 rather than failing.
                .CommandText = _
                        " Select TOP(1) fPRICE " & _
                        " FROM MTPRICELIST " & _
                        " WHERE fMTID = @MTID And fDATE <= @Date " & _
                        "   And fTYPE = @PriceType And fCUR = @CurrCode " & _
                        " ORDER BY fDATE DESC "
                With .Parameters
                    .Add("@MTID", SqlDbType.Int).Value = MTID
                    .Add("@Date", SqlDbType.SmallDateTime).Value = [Date]
                    .Add("@PriceType", System.Data.SqlDbType.Char, 1).Value = PriceType
                    .Add("@CurrCode", System.Data.SqlDbType.NChar, 3).Value = CurrCode
                End With
            End With

            Using dr As SqlDataReader = cmd.ExecuteReader
                With dr
                    If .Read Then
                        Return .GetDecimal(.GetOrdinal("fPRICE"))
                    Else
                        Return 0
                    End If
                End With
            End Using
        End Using
    End Function

    Public Function GetMTPriceByPriceType(ByVal PriceType As String, ByVal MTID As Integer, ByVal [Date] As Date) As Decimal
        ' Reaches the same kind of data as GetPriceByDate, but through the price-list data
        ' provider, filtered by end date, type and item, and with no currency filter.
        With myBOS.Data.GetPriceListsDataProvider(False, MTID)
            .DateEnd = [Date]
            .Type = PriceType
            .ServOrMTID = MTID
            Dim rows = .Execute(Nothing)
            ' The newest row by Date wins. An empty result returns 0, the same convention as
            ' GetPriceByDate.
            Dim res = (From row In rows
                       Order By row.Date Descending
                       Take 1)
            If res.Count <= 0 Then
                Return 0
            End If
            Return res(0).Price
        End With
    End Function

    Public Sub GetExchangeRates(ByVal CurrCode As String, ByVal dDate As Date, ByRef ExChngRate As Decimal, ByRef ExChngBase As Decimal, Optional ByRef RateDate As Date = Nothing)
        Using cmd As New SqlCommand
            With cmd
                .Connection = myBOS.Connection
                ' Takes the latest rate dated on or before dDate and returns it through the ByRef
                ' arguments. fBASE is the number of currency units the rate is quoted for, and it
                ' is used as a divisor by CalcRevaluateSum. RateDate reports which day's rate was
                ' actually found.
                .CommandText = _
                    " Select TOP(1) fRATE, fBASE, fDATE " & _
                    " FROM CURREXCHG " & _
                    " WHERE fCUR = @CurrCode And fDATE <= @Date " & _
                    " ORDER BY fDATE DESC "

                .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = CurrCode
                .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = dDate

                Using dr As SqlDataReader = .ExecuteReader
                    With dr
                        If .Read Then
                            ExChngRate = .GetDecimal(.GetOrdinal("fRATE"))
                            ExChngBase = .GetDecimal(.GetOrdinal("fBASE"))
                            RateDate = .GetDateTime(.GetOrdinal("fDATE"))
                        Else
                            ' A missing rate is an error, not zero, because callers divide by the
                            ' base.
                            Throw New ASException( _
                                String.Format( _
                                    Resources.Resources.ErrEmptyCurrExchangeWithParams, _
                                    CurrCode, dDate.FormatDDMMYY() _
                                ) _
                            )
                        End If
                    End With
                End Using
            End With
        End Using
    End Sub

    Public Function CalcRevaluateSum( _
                        ByVal SyntheticAcc As String, _
                        ByVal intPartID As Integer, _
                        ByVal CurrCode As String, _
                        ByVal dRVL_Date As Date, _
                        ByVal PrevDayRate As Boolean, _
                        ByVal BaseISN As Guid, _
                        Optional ByVal PartCode As String = "", _
                        Optional ByVal Analytic1 As String = "", _
                        Optional ByVal Analytic2 As String = "" _
                    ) As Decimal
        ' Filling in either analytic value switches both the last-date lookup and the remainder
        ' lookup to their analytic overloads. An intPartID of -1 means no partner.
        Dim withAnalytic As Boolean = Not String.IsNullOrWhiteSpace(Analytic1) OrElse Not String.IsNullOrWhiteSpace(Analytic2)
        Dim mRate, mBase, dDBRem, DAmRem As Decimal
        mRate = 0 : mBase = 0 : dDBRem = 0 : DAmRem = 0

        ' Revaluation applies only to foreign currency, so the national currency is rejected up
        ' front.
        If CurrCode = myBOS.NCC Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.RvlAMDisntCurrency, myBOS.NCC))
        End If

        Dim LastEntriesDate As Date
        If withAnalytic Then
            LastEntriesDate = GetLastEntriesDate(SyntheticAcc, intPartID, Analytic1, Analytic2, CurrCode, BaseISN, "R")
        Else
            LastEntriesDate = If(intPartID = -1, GetLastEntriesDate(SyntheticAcc, CurrCode, BaseISN, "R"), GetLastEntriesDate(SyntheticAcc, intPartID, CurrCode, BaseISN, "R"))
        End If

        ' A revaluation ("R") entry dated on or after dRVL_Date blocks a new one. The message
        ' names the partner code with the account in brackets when a partner is given, otherwise
        ' just the account.
        If LastEntriesDate >= dRVL_Date Then
            Throw New ASException(String.Format(Resources.Resources.RvlExistsRVLByLateDate, If(intPartID = -1, SyntheticAcc.Trim, PartCode.Trim & "(" & SyntheticAcc.Trim & ")") _
                        , CurrCode.Trim, LastEntriesDate.FormatDDMMYY))
        Else
            If withAnalytic Then
                ' Only the analytic branch distinguishes an empty BaseISN. Both non-analytic paths
                ' call the ForAccNetting variants whatever BaseISN holds.
                If BaseISN = Nothing Then
                    GetRemByPartAndAnalytics(SyntheticAcc, intPartID, Analytic1, Analytic2, CurrCode, dRVL_Date, DAmRem, dDBRem)
                Else
                    GetRemByPartAndAnalyticsForAccNetting(SyntheticAcc, intPartID, Analytic1, Analytic2, CurrCode, dRVL_Date, BaseISN, DAmRem, dDBRem)
                End If
            Else
                If intPartID = -1 Then
                    GetRemByAccountForAccNetting(SyntheticAcc, CurrCode, dRVL_Date, BaseISN, DAmRem, dDBRem)
                Else
                    GetRemByPartnerForAccNetting(SyntheticAcc, intPartID, CurrCode, dRVL_Date, BaseISN, DAmRem, dDBRem)
                End If
            End If

            ' With PrevDayRate, the rate is looked up for the day before the revaluation date.
            ' GetExchangeRates still falls back to the latest earlier rate.
            GetExchangeRates(CurrCode, If(PrevDayRate, dRVL_Date.AddDays(-1), dRVL_Date), mRate, mBase)

            ' Converts the currency remainder at the found rate, rounds, and subtracts the
            ' recorded remainder. Example: remainder 100, rate 400, base 1, recorded 39500 gives
            ' 40000 - 39500 = 500.
            Return (((DAmRem * mRate) / mBase).RoundAs(2) - dDBRem).RoundAs(2)
        End If
    End Function

    ''' <summary>
    ''' Writes the next document number for a settlement account and currency through a stored
    ''' procedure. Strings longer than the declared parameter sizes are cut to those sizes by
    ''' ADO.NET.
    ''' </summary>
    Public Sub UpdateNextNumberForSettlAccount(ByVal SettlAccount As String, ByVal Curr As String, ByVal NextNum As String)
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_UpdateNextNumberForSettlAccount"
            With cmd.Parameters
                .Add("@Account", SqlDbType.NVarChar, 22).Value = SettlAccount
                .Add("@Curr", SqlDbType.NChar, 3).Value = Curr
                .Add("@NextNum", SqlDbType.NVarChar, 13).Value = NextNum
            End With
            cmd.ExecuteNonQuery()
        End Using
        ' Runs after the write completes, so the cached bank-account timestamp is refreshed only
        ' once the database holds the new number.
        myBOS.Cache.AccountInBanks.UpdateTS()
    End Sub

    ''' <summary>
    ''' Writes the next incoming cash document number for a cash desk code of up to 8 characters,
    ''' then refreshes the cash-desk cache timestamp.
    ''' </summary>
    Public Sub UpdateNextNumberForCashIn(ByVal CashDesk As String, ByVal NextNumIn As String)
        Using cmd As New SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_UpdateNextNumberIn"
            With cmd.Parameters
                .Add("@Code", SqlDbType.NVarChar, 8).Value = CashDesk
                .Add("@NextNumIn", SqlDbType.NVarChar, 13).Value = NextNumIn
            End With
            cmd.ExecuteNonQuery()
        End Using
        myBOS.Cache.Cashes.UpdateTS()
    End Sub

    ''' <summary>
    ''' Writes the next outgoing number, the counterpart of UpdateNextNumberForCashIn, through a
    ''' different procedure but touching the same cache.
    ''' </summary>
    Public Sub UpdateNextNumberForCashOut(ByVal CashDesk As String, ByVal NextNumOut As String)
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = myBOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_UpdateNextNumberOut"
            With cmd.Parameters
                .Add("@Code", SqlDbType.NVarChar, 8).Value = CashDesk
                .Add("@NextNumOut", SqlDbType.NVarChar, 13).Value = NextNumOut
            End With
            cmd.ExecuteNonQuery()
        End Using
        myBOS.Cache.Cashes.UpdateTS()
    End Sub

    ''' <summary>
    ''' A positive remainder means debit. Account type "1" keeps the whole value on the debit side
    ''' even when negative, so -50 gives DbRem -50. Type "2" puts the negated value on credit, so
    ''' -50 gives CrRem 50.
    ''' </summary>
    Public Sub SplitRem(ByVal Remd As Decimal, _
            ByRef DbRem As Decimal, ByRef CrRem As Decimal, _
            ByVal SyntheticAccountType As String)
        Select Case SyntheticAccountType
            Case "1"
                DbRem = Remd
                CrRem = 0
            Case "2"
                DbRem = 0
                CrRem = -Remd
            ' Any other type splits by sign: -50 gives DbRem 0 and CrRem 50, while 0 lands on
            ' debit.
            Case Else
                If Remd >= 0 Then
                    DbRem = Remd
                    CrRem = 0
                Else
                    DbRem = 0
                    CrRem = -Remd
                End If
        End Select
    End Sub

#End Region

End Class

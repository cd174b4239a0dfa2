' Converts amounts between currencies at the document date's exchange rates, and builds flat
' export lists of account turnovers and grouped transaction journal totals. ROE picks a target
' currency from the current calculation row's pattern values and lets GetROE do the rate
' arithmetic. Each export method runs a data provider over a date range and reshapes its rows into
' simple records. Each record is tagged with a short type code and keyed by fixed-width account
' and currency text. Small private holder classes at the end carry currency and NCC amount pairs,
' each starting at zero.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Text

Imports Self = QuataVik.Accountant.BusinessObjects.FormulaEngine

#End Region

Partial Public Class FormulaEngine

#Region "Methods: Currency"

    ''' <summary>
    ''' Callers see the result as an OLE Automation Double (R8) value, the type formulas compute
    ''' in. The Decimal from GetROE is narrowed to Double on return.
    ''' </summary>
    Public Function ROE(sum As Decimal) As <MarshalAs(UnmanagedType.R8)> Double
        ' cur1 is always BOS.NCC, so GetROE skips the source rate lookup and the sum is converted
        ' from BOS.NCC into cur2.
        Dim cur1 As String = BOS.NCC
        Dim cur2 As String = BOS.NCC

        ' Keys are a mode prefix joined to CalcRowNum, so each calculation row has its own
        ' currencies. The debit currency is tried first.
        If DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrDB) & CalcRowNum) Then
            cur2 = DictPatternValues(GetPrephix(PatternCalcMode.CurrDB) & CalcRowNum)
            If String.IsNullOrWhiteSpace(cur2) Then
                cur2 = BOS.NCC
            End If
            ' A debit currency equal to BOS.NCC, or a blank one, falls through to the credit
            ' currency, so a credit-side currency can still drive the conversion.
            If cur2 = BOS.NCC Then
                If DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum) Then
                    cur2 = DictPatternValues(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum)
                    If String.IsNullOrWhiteSpace(cur2) Then
                        cur2 = BOS.NCC
                    End If
                End If
            End If
        ElseIf DictPatternValues.ContainsKey(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum) Then
            ' Only reached when the row has no debit currency key at all.
            cur2 = DictPatternValues(GetPrephix(PatternCalcMode.CurrCR) & CalcRowNum)
            If String.IsNullOrWhiteSpace(cur2) Then
                cur2 = BOS.NCC
            End If
        End If
        ' GetROE has already rounded to two places, so narrowing to Double only changes
        ' representation.
        Return CType(GetROE(cur1, cur2, sum), Double)
    End Function

    ''' <summary>
    ''' Converts Sum from Cur1 to Cur2 at mParamDocDate rates. A currency equal to BOS.NCC, or a
    ''' blank one, keeps rate and scale at 1, so it acts as the identity.
    ''' </summary>
    Private Function GetROE(Cur1 As String, Cur2 As String, Sum As Decimal) As Decimal
        Dim CurrencyROE1 = 1D
        Dim CurrencyScale1 = 1D
        ' Double-quote characters are stripped first, so a quoted BOS.NCC code compares equal to
        ' an unquoted one.
        Cur1 = Replace(Cur1, """", "")
        If Cur1 <> BOS.NCC AndAlso Not String.IsNullOrWhiteSpace(Cur1) Then
            BOS.CS.GetExchangeRates(Cur1, mParamDocDate, CurrencyROE1, CurrencyScale1)
        End If

        Dim CurrencyROE2 = 1D
        Dim CurrencyScale2 = 1D
        Cur2 = Replace(Cur2, """", "")
        If Cur2 <> BOS.NCC AndAlso Not String.IsNullOrWhiteSpace(Cur2) Then
            BOS.CS.GetExchangeRates(Cur2, mParamDocDate, CurrencyROE2, CurrencyScale2)
        End If
        ' The sum is taken to BOS.NCC through Cur1's rate per scale, then out through Cur2's.
        ' Example: Sum 1000, Cur1 identity, Cur2 rate 400 per scale 1 gives 1000 / 400 = 2.5.
        Return ((((Sum * CurrencyROE1) / CurrencyScale1) / CurrencyROE2) * CurrencyScale2).RoundAs(2)
    End Function

#End Region

#Region "Methods: TurnOverExport / TransactionExport"

    ''' <summary>
    ''' Emits up to four rows per provider row: FDB and FCR for debit and credit turnover, and RDB
    ''' and RCR for debit and credit end remainder. Each row appears only when its NCC amount is
    ''' nonzero.
    ''' </summary>
    Public Function GetTurnOverExportList(BeginDate As Date, EndDate As Date) As List(Of TurnOverExportRow)
        Dim dataProvider As New SyntheticAccountsTurnoversDataProvider(BOS)
        With dataProvider
            .DateBegin = BeginDate
            .DateEnd = EndDate
            .ShowLastLevel = True
            .ReportCurrTypes = "3"
            .SyntAccBalanceTypes = "3"
        End With
        Dim result = dataProvider.Execute
        Dim returnValue As New List(Of TurnOverExportRow)
        For Each turnOverRow In result
            ' Example: a row with NCC debit turnover 500 and every other NCC amount zero yields a
            ' single FDB row.
            If turnOverRow.TurnOverDbNCC <> 0 Then
                Dim turnOverExportRow As New TurnOverExportRow
                ' The account code, converted with FromArmenianUnicode and left-aligned to 12
                ' characters, is followed by the currency code, giving a fixed-width key.
                turnOverExportRow.AccAndCur = turnOverRow.AccCode.FromArmenianUnicode().LeftAlign(12) +
                                              turnOverRow.CurrCode.FromArmenianUnicode()
                turnOverExportRow.Summ = turnOverRow.TurnOverDbNCC
                turnOverExportRow.Type = "FDB"
                ' The currency amount is copied even when it is zero. Only the NCC amount decides
                ' whether the row exists.
                turnOverExportRow.CurSumm = turnOverRow.TurnOverDbCurr
                returnValue.Add(turnOverExportRow)
            End If
            If turnOverRow.TurnOverCrNCC <> 0 Then
                Dim turnOverCrExportRow As New TurnOverExportRow
                turnOverCrExportRow.AccAndCur = turnOverRow.AccCode.FromArmenianUnicode().LeftAlign(12) +
                                                turnOverRow.CurrCode.FromArmenianUnicode()
                turnOverCrExportRow.Summ = turnOverRow.TurnOverCrNCC
                turnOverCrExportRow.Type = "FCR"
                turnOverCrExportRow.CurSumm = turnOverRow.TurnOverCrCurr
                returnValue.Add(turnOverCrExportRow)
            End If
            If turnOverRow.EndRemDbNCC <> 0 Then
                Dim endRemDbExportRow As New TurnOverExportRow
                endRemDbExportRow.AccAndCur = turnOverRow.AccCode.FromArmenianUnicode().LeftAlign(12) +
                                              turnOverRow.CurrCode.FromArmenianUnicode()
                endRemDbExportRow.Summ = turnOverRow.EndRemDbNCC
                endRemDbExportRow.Type = "RDB"
                endRemDbExportRow.CurSumm = turnOverRow.EndRemDbCurr
                returnValue.Add(endRemDbExportRow)
            End If
            If turnOverRow.EndRemCrNCC <> 0 Then
                Dim endRemCrExportRow As New TurnOverExportRow
                endRemCrExportRow.AccAndCur = turnOverRow.AccCode.FromArmenianUnicode().LeftAlign(12) +
                                              turnOverRow.CurrCode.FromArmenianUnicode()
                endRemCrExportRow.Summ = turnOverRow.EndRemCrNCC
                endRemCrExportRow.Type = "RCR"
                endRemCrExportRow.CurSumm = turnOverRow.EndRemCrCurr
                returnValue.Add(endRemCrExportRow)
            End If
        Next
        Return returnValue
    End Function

    ''' <summary>
    ''' Groups the journal for the date range by debit account, credit account, debit currency and
    ''' credit currency. Each group yields a SUM row followed by a CNT row.
    ''' </summary>
    Public Function GetTransactionJournalExportList(BeginDate As Date,
                                                    EndDate As Date) _
        As List(Of TransactionExportRow)
        Dim provider = BOS.Data.GetTransactionsJournalDataProvider()
        With provider
            .DateBegin = BeginDate
            .DateEnd = EndDate
        End With
        Dim transactionRows = provider.Execute
        ' Sum totals Summ and curSum totals CurrSumm within each group. Count is the number of
        ' journal rows in the group.
        Dim groupTransRowsByAccAndCur = From pTransaction In transactionRows
                                        Group By _
                                            pTransaction.AccountCodeDb, pTransaction.AccountCodeCr,
                                                pTransaction.CurrCodeDb, pTransaction.CurrCodeCr _
                                            Into g = Group,
                                                Count, Sum(pTransaction.Summ), curSum = Sum(pTransaction.CurrSumm)
        Dim result As New List(Of TransactionExportRow)
        For Each transData In groupTransRowsByAccAndCur
            Dim transactionExportRowSum As New TransactionExportRow
            ' Both account codes are left-aligned to 12 characters, then both currency codes are
            ' appended without padding.
            transactionExportRowSum.AccDBCRAndCurDBCR =
                transData.AccountCodeDb.FromArmenianUnicode().
                    LeftAlign(12) +
                transData.AccountCodeCr.FromArmenianUnicode().LeftAlign(12) +
                transData.CurrCodeDb.FromArmenianUnicode() +
                transData.CurrCodeCr.FromArmenianUnicode()
            transactionExportRowSum.Value1 = transData.Sum
            transactionExportRowSum.Value2 = transData.curSum
            transactionExportRowSum.Type = "SUM"
            result.Add(transactionExportRowSum)

            Dim transactionExportRowCnt As New TransactionExportRow
            transactionExportRowCnt.AccDBCRAndCurDBCR =
                transData.AccountCodeDb.FromArmenianUnicode().
                    LeftAlign(12) +
                transData.AccountCodeCr.FromArmenianUnicode().LeftAlign(12) +
                transData.CurrCodeDb.FromArmenianUnicode() +
                transData.CurrCodeCr.FromArmenianUnicode()
            ' The CNT row stores the group count in both value fields. Example: three journal rows
            ' for one key give 3 and 3.
            transactionExportRowCnt.Value1 = transData.Count
            transactionExportRowCnt.Value2 = transData.Count
            transactionExportRowCnt.Type = "CNT"
            result.Add(transactionExportRowCnt)
        Next


        Return result
    End Function

#End Region

#Region "TurnOverExportRow"

    ''' <summary>
    ''' Type holds FDB, FCR, RDB or RCR. Summ is the NCC amount and CurSumm is the matching currency
    ''' amount.
    ''' </summary>
    Public Class TurnOverExportRow
        Public AccAndCur As String
        Public Summ As Decimal
        Public Type As String
        Public CurSumm As Decimal?
    End Class

    ''' <summary>
    ''' For SUM rows Value1 and Value2 hold the NCC and currency totals. For CNT rows both hold the
    ''' count.
    ''' </summary>
    Public Class TransactionExportRow
        Public AccDBCRAndCurDBCR As String
        Public Value1 As Decimal
        Public Value2 As Decimal
        Public Type As String
    End Class

#End Region

#Region "RemainsCurrAndNCC & TurnOversDbCrCurrAndNCC"

    ''' <summary>
    ''' A new instance starts with zero remainders and SyntAccountType "3".
    ''' </summary>
    Private Class RemainsCurrAndNCC

        Public Property RemainCurr As Decimal = 0
        Public Property RemainNCC As Decimal = 0
        Public Property SyntAccountType As String = "3"

    End Class

    ''' <summary>
    ''' Holds debit and credit turnovers, each as a currency and NCC pair, all starting at zero.
    ''' </summary>
    Private Class TurnOversCurrAndNCC

        Public Property DebitTurnCurr As Decimal = 0
        Public Property CreditTurnCurr As Decimal = 0
        Public Property DebitTurnNCC As Decimal = 0
        Public Property CreditTurnNCC As Decimal = 0

    End Class

    ''' <summary>
    ''' Holds one turnover as a currency amount and an NCC amount, both starting at zero.
    ''' </summary>
    Private Class TurnOversDbCrCurrAndNCC

        Public Property TurnCurr As Decimal = 0
        Public Property TurnNCC As Decimal = 0

    End Class

#End Region

End Class

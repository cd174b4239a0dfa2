' Formula functions return turnovers between a debit and a credit account, and partner remainders
' on accounts, as Doubles for formula callers. Each public function reads its optional ParamArray
' by position and resolves missing dates through GetStartDate or GetLastDate. It then calls one of
' two private aggregators: TurnByDebitAndCreditAccounts, or the chain PartnersRemains,
' GetPartnerRemainBySyntAccounts, GetPartnerRemainByLeafAccount. Both paths memoise service
' results in shared dictionaries, keyed by a delimited string of every input. Each entry holds the
' currency and the national-currency figure together, so a plain variant and a Cur variant called
' with the same key inputs reuse one entry.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports QuataVik.Accountant.BusinessObjects.Classifiers
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Servers

Partial Public Class FormulaEngine

#Region "Private members"

#End Region

    ''' <summary>
    ''' Optional arguments are start date, end date, debit currency code, and a fourth value passed
    ''' on as the credit-side currency code. Returns the national-currency amount, handed to COM
    ''' callers as a Double (R8), the type formulas compute in.
    ''' </summary>
    Public Function TurnDbCr(ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pDBegin As Object = Nothing
        Dim pDEnd As Object = Nothing
        Dim pCurrCode As String = ""
        Dim pExtFilter As String = ""

        ' Arguments are read by position. A Nothing array, an empty one (UBound -1) or a Nothing
        ' element keeps the default, so a formula can skip a middle argument by passing Nothing.
        ' CDate and CStr throw when an element cannot be converted.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pDBegin = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pDEnd = CDate(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                pCurrCode = CStr(Arr(2))
            End If
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then
                pExtFilter = CStr(Arr(3))
            End If
        End If

        ' Omitted dates reach GetStartDate and GetLastDate as Nothing, so the default period is
        ' whatever those helpers choose.
        Dim pDateBegin As Date = GetStartDate(pDBegin)
        Dim pDateEnd As Date = GetLastDate(pDEnd)

        ' The first argument True selects the national-currency turnover. CDbl narrows the
        ' Decimal, which can lose digits beyond what a Double holds.
        Return CDbl(TurnByDebitAndCreditAccounts(True, SyntAccountDb, SyntAccountCr, pDateBegin, pDateEnd, pCurrCode, pExtFilter))
    End Function

    ''' <summary>
    ''' Returns the turnover in the currency itself rather than national currency. CurrCode serves
    ''' as both the debit and the credit currency, and the optional arguments are only the start and
    ''' end date.
    ''' </summary>
    Public Function CurTurnDbCr(ByVal CurrCode As String, ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pDBegin As Object = Nothing
        Dim pDEnd As Object = Nothing

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pDBegin = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pDEnd = CDate(Arr(1))
            End If
        End If

        Dim pDateBegin As Date = GetStartDate(pDBegin)
        Dim pDateEnd As Date = GetLastDate(pDEnd)

        ' Passing CurrCode twice means the cache key repeats it, so this call shares an entry with
        ' TurnDbCr only when TurnDbCr gets the same code in both its third and fourth arguments.
        Return CDbl(TurnByDebitAndCreditAccounts(False, SyntAccountDb, SyntAccountCr, pDateBegin, pDateEnd, CurrCode, CurrCode))
    End Function

    ''' <summary>
    ''' Same as CurTurnDbCr, but the debit and credit sides may carry different currency codes.
    ''' </summary>
    Public Function CurTurnDbCrExt(ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, ByVal CurrCodeDb As String, ByVal CurrCodeCr As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pDBegin As Object = Nothing
        Dim pDEnd As Object = Nothing

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pDBegin = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pDEnd = CDate(Arr(1))
            End If
        End If

        Dim pDateBegin As Date = GetStartDate(pDBegin)
        Dim pDateEnd As Date = GetLastDate(pDEnd)

        Return CDbl(TurnByDebitAndCreditAccounts(False, SyntAccountDb, SyntAccountCr, pDateBegin, pDateEnd, CurrCodeDb, CurrCodeCr))
    End Function

    ''' <summary>
    ''' Memoises one turnover query and returns either its currency figure or its national-currency
    ''' figure.
    ''' </summary>
    Private Function TurnByDebitAndCreditAccounts(ByVal IsNCC As Boolean, ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal CurrCodeDb As String, ByVal CurrCodeCr As String) As Decimal
        ' Every input is part of the key, so changing any of them misses the cache. Dates enter
        ' the key through their default string conversion, so two dates that differ only in time
        ' of day give different keys.
        Dim pkey As String = "TurnDbCr" & ColKeyDelimiter & SyntAccountDb & ColKeyDelimiter & SyntAccountCr & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & CurrCodeDb & ColKeyDelimiter & CurrCodeCr

        ' On a miss, the currency and national-currency turnovers are requested in one call and
        ' cached together, so a later call asking for the other figure with the same inputs does
        ' not go back to the service.
        If Not DictForPreventDoubleCalcAccountTurnDbCr.ContainsKey(pkey) Then
            Dim pDbTurnCurr As Decimal = 0
            Dim pDbTurnNCC As Decimal = 0
            ' The two zero-initialised locals go to the service and are stored exactly as they
            ' come back. Nothing in this code removes an entry, so a cached value is reused for as
            ' long as the dictionary keeps it.
            BOS.CS.GetTurnByDebitAndCreditAccounts(SyntAccountDb, SyntAccountCr, CurrCodeDb, CurrCodeCr, StartDate, EndDate, pDbTurnCurr, pDbTurnNCC, -1, -1)
            Dim pDictItem As New TurnOversDbCrCurrAndNCC
            pDictItem.TurnCurr = pDbTurnCurr
            pDictItem.TurnNCC = pDbTurnNCC
            DictForPreventDoubleCalcAccountTurnDbCr.Add(pkey, pDictItem)
        End If
        ' IsNCC False returns the currency turnover and True returns the national-currency
        ' turnover, both from the same cached item.
        If Not IsNCC Then
            Return DictForPreventDoubleCalcAccountTurnDbCr(pkey).TurnCurr
        Else
            Return DictForPreventDoubleCalcAccountTurnDbCr(pkey).TurnNCC
        End If
    End Function

    ''' <summary>
    ''' Credit-side national-currency remainder for a comma-separated list of partner codes. The
    ''' optional arguments, by position, are synthetic account, date and currency code.
    ''' </summary>
    Public Function RemCrAn(ByVal Partners As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pRDate As Object = Nothing
        Dim pSyntAcc As String = ""
        Dim pCurrCode As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pSyntAcc = CStr(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pRDate = CDate(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                pCurrCode = CStr(Arr(2))
            End If
        End If

        Dim pDate As Date
        ' Only when called from a pattern with no date given is mCurrentDate used directly. In
        ' every other case GetLastDate resolves the date, including a missing one.
        If IsCallingFromPattern AndAlso IsNothing(pRDate) Then
            pDate = mCurrentDate
        Else
            pDate = GetLastDate(pRDate)
        End If

        ' IsNCC True with IsDebit False sums the credit part of each partner's national-currency
        ' remainder.
        Return CDbl(PartnersRemains(True, False, Partners, pDate, pSyntAcc, pCurrCode))
    End Function

    ''' <summary> Описание: Отдаёт дебет по счёту на определённый дату и с учётом данного Контрагента. Т.е. сальдо по счёту. </summary>
    Public Function RemDbAn(ByVal Partners As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pRDate As Object = Nothing
        Dim pSyntAcc As String = ""
        Dim pCurrCode As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pSyntAcc = CStr(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pRDate = CDate(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                pCurrCode = CStr(Arr(2))
            End If
        End If

        Dim pDate As Date
        If IsCallingFromPattern AndAlso IsNothing(pRDate) Then
            pDate = mCurrentDate
        Else
            pDate = GetLastDate(pRDate)
        End If

        ' The same as RemCrAn except that IsDebit True picks the debit part of each partner's
        ' remainder.
        Return CDbl(PartnersRemains(True, True, Partners, pDate, pSyntAcc, pCurrCode))
    End Function

    ''' <summary> Описание: Отдаёт кредит по счёту на определённый дату и с учётом данного Контрагента. Т.е. сальдо по счёту. </summary>
    Public Function CurRemCrAn(ByVal CurrCode As String, ByVal Partners As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pRDate As Object = Nothing
        Dim pSyntAcc As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pSyntAcc = CStr(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pRDate = CDate(Arr(1))
            End If
        End If

        ' Unlike RemCrAn, there is no pattern branch, so a missing date always goes through
        ' GetLastDate.
        Dim pDate As Date = GetLastDate(pRDate)

        ' IsNCC False sums the remainder in CurrCode itself rather than its national-currency
        ' equivalent.
        Return CDbl(PartnersRemains(False, False, Partners, pDate, pSyntAcc, CurrCode))
    End Function

    Public Function CurRemDbAn(ByVal CurrCode As String, ByVal Partners As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pRDate As Object = Nothing
        Dim pSyntAcc As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pSyntAcc = CStr(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pRDate = CDate(Arr(1))
            End If
        End If

        Dim pDate As Date = GetLastDate(pRDate)

        ' Debit counterpart of CurRemCrAn, with the same argument order and date handling.
        Return CDbl(PartnersRemains(False, True, Partners, pDate, pSyntAcc, CurrCode))
    End Function

    ''' <summary> Отдаёт кредит по счёту на определённый дату и с учётом Контрагентов по группах. </summary>
    Public Function RemCrByAnGroup(ByVal PartnerGroups As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pDate As Object = Nothing
        Dim pSynthAcc As String = ""
        Dim pCurrCode As String = ""

        ' The positional order differs from RemCrAn: the date comes first, then the synthetic
        ' account, then the currency code.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pSynthAcc = CStr(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                pCurrCode = CStr(Arr(2))
            End If
        End If

        Dim pDateBegin As Date = GetLastDate(pDate)

        ' Partners is passed empty so that PartnersRemains takes the group branch and asks the
        ' service for the partner codes in PartnerGroups.
        Return CDbl(PartnersRemains(True, False, "", pDateBegin, pSynthAcc, pCurrCode, PartnerGroups))
    End Function

    ''' <summary> Отдаёт кредит по счёту на на начало указанного периода и с учётом Контрагентов по группах. </summary>
    Public Function RemCrByAnGroupS(ByVal PartnerGroups As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pBeginDate As Object = Nothing
        Dim pSynthAcc As String = ""
        Dim pCurrCode As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pBeginDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pSynthAcc = CStr(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                pCurrCode = CStr(Arr(2))
            End If
        End If

        Dim pBD As Date = GetStartDate(pBeginDate)

        'начальный остаток на дату отсчета
        Dim PBD_1 As Date = pBD.AddDays(-1)
        ' Example: a start that resolves to the first day of a month gives the remainder as of the
        ' last day of the previous month, which is the opening balance of the period.
        Return CDbl(PartnersRemains(True, False, "", PBD_1, pSynthAcc, pCurrCode, PartnerGroups))
    End Function

    Public Function RemDbByAnGroup(ByVal PartnerGroups As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pDate As Object = Nothing
        Dim pSynthAcc As String = ""
        Dim pCurrCode As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pSynthAcc = CStr(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                pCurrCode = CStr(Arr(2))
            End If
        End If

        Dim pDateBegin As Date = GetLastDate(pDate)

        ' Debit counterpart of RemCrByAnGroup, taking its arguments in the same order.
        Return CDbl(PartnersRemains(True, True, "", pDateBegin, pSynthAcc, pCurrCode, PartnerGroups))
    End Function

    ''' <summary> Отдаёт дебет по счёту на на начало указанного периода и с учётом Контрагентов по группах. </summary>
    Public Function RemDbByAnGroupS(ByVal PartnerGroups As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pBeginDate As Object = Nothing
        Dim pSynthAcc As String = ""
        Dim pCurrCode As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pBeginDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pSynthAcc = CStr(Arr(1))
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                pCurrCode = CStr(Arr(2))
            End If
        End If

        Dim pBD As Date = GetStartDate(pBeginDate)

        'начальный остаток на дату отсчета
        Dim PBD_1 As Date = pBD.AddDays(-1)
        ' Same one-day shift as RemCrByAnGroupS, but it sums the debit part of each partner's
        ' remainder.
        Return CDbl(PartnersRemains(True, True, "", PBD_1, pSynthAcc, pCurrCode, PartnerGroups))
    End Function

    Public Function CurRemCrByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pDate As Object = Nothing
        Dim pSynthAcc As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pSynthAcc = CStr(Arr(1))
            End If
        End If

        Dim pDateBegin As Date = GetLastDate(pDate)

        ' Currency-side credit remainder over partner groups. CurrCode is both the leaf-account
        ' filter and the currency of the summed figure.
        Return CDbl(PartnersRemains(False, False, "", pDateBegin, pSynthAcc, CurrCode, PartnerGroups))

    End Function

    Public Function CurRemDbByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, ByVal ParamArray Arr As Object()) As <MarshalAs(UnmanagedType.R8)> Double
        Dim pDate As Object = Nothing
        Dim pSynthAcc As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                pDate = CDate(Arr(0))
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                pSynthAcc = CStr(Arr(1))
            End If
        End If

        Dim pDateBegin As Date = GetLastDate(pDate)

        ' Debit counterpart of CurRemCrByAnGroup.
        Return CDbl(PartnersRemains(False, True, "", pDateBegin, pSynthAcc, CurrCode, PartnerGroups))
    End Function

    ''' <summary>
    ''' Sums one side of the remainder over a set of partners. The set comes either from individual
    ''' codes or from groups, and the resulting Decimal is what every Rem function returns.
    ''' </summary>
    Private Function PartnersRemains(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal Partners As String, ByVal RemDate As Date, ByVal SyntAccount As String, ByVal CurrCode As String, Optional ByVal PartnerGroups As String = "") As Decimal
        Dim pSumRemain As Decimal = 0
        Dim pDbRemainCurr As Decimal = 0
        Dim pDbRemainNCC As Decimal = 0
        Dim mChildLeafAccountsList As ReadOnlyCollection(Of AccountsCacheRow) = Nothing

        ' A non-blank account is resolved first. A non-leaf account is expanded once into its leaf
        ' accounts for CurrCode, and the per-partner calls below reuse that list. A leaf account
        ' leaves the list Nothing, and an unknown code returns zero at once.
        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            Dim acc = BOS.Cache.Accounts.GetAccountByCode(SyntAccount, True)
            If acc IsNot Nothing AndAlso Not acc.Leaf Then
                mChildLeafAccountsList = BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
            ElseIf acc Is Nothing Then 'если нужен счёт которого нет в списке - выходим
                Return pSumRemain
            End If
        End If
        Dim PartnerList As New List(Of String)
        ' Exactly one of Partners or PartnerGroups must be non-blank. If both or neither are
        ' given, PartnerList stays empty, the loop never runs, and the result is 0.
        If String.IsNullOrWhiteSpace(PartnerGroups) AndAlso Not String.IsNullOrWhiteSpace(Partners) Then
            Dim parts() As String = Split(Partners.Trim, ",")

            For Each partner As String In parts
                PartnerList.Add(partner)
            Next

        ElseIf String.IsNullOrWhiteSpace(Partners) AndAlso Not String.IsNullOrWhiteSpace(PartnerGroups) Then
            PartnerList = BOS.CS.GetPartnerCodeByGroups(PartnerGroups, ",")
        End If

        For Each partner In PartnerList
            Dim pRemainForPartner = GetPartnerRemainBySyntAccounts(partner, RemDate, SyntAccount, CurrCode, mChildLeafAccountsList)

            ' The chosen figure, national or in currency, is split with SplitRem for each partner
            ' before summing, so partners are not netted against each other. Despite their names,
            ' the first output feeds the debit sum and the second feeds the credit sum.
            If IsNCC Then
                BOS.CS.SplitRem(pRemainForPartner.RemainNCC, pDbRemainCurr, pDbRemainNCC, "3")
            Else
                BOS.CS.SplitRem(pRemainForPartner.RemainCurr, pDbRemainCurr, pDbRemainNCC, "3")
            End If
            If IsDebit Then
                pSumRemain += pDbRemainCurr
            Else
                pSumRemain += pDbRemainNCC
            End If

        Next
        Return pSumRemain

    End Function

    ''' <summary>
    ''' Returns a partner's currency and national-currency remainder at RemDate in one of three
    ''' ways. A blank account sums every row the service lists for the partner. A leaf account, with
    ''' the list Nothing, delegates to GetPartnerRemainByLeafAccount. A non-leaf account sums the
    ''' leaves in mChildLeafAccountsList.
    ''' </summary>
    Private Function GetPartnerRemainBySyntAccounts(ByVal Partner As String, ByVal RemDate As Date, ByVal SyntAccount As String, CurrCode As String, mChildLeafAccountsList As ReadOnlyCollection(Of AccountsCacheRow)) As RemainsCurrAndNCC

        ' The key format matches the one in GetPartnerRemainByLeafAccount, and both methods use
        ' DictForPreventDoubleCalcAccountRemain. A leaf result cached by either method is
        ' therefore found by the other, while sums for a blank or non-leaf account sit under their
        ' own account text.
        Dim pkey As String = "PartRem" & ColKeyDelimiter & Partner & ColKeyDelimiter & RemDate & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & CurrCode
        If Not DictForPreventDoubleCalcAccountRemain.ContainsKey(pkey) Then
            Dim pDbRemainCurr As Decimal = 0, pDbRemainNCC As Decimal = 0
            Dim pSumRemain As RemainsCurrAndNCC
            Dim partrow = BOS.Cache.Partners.GetPartnerByCode(Partner, True)
            ' An unknown partner gives an empty remainder and nothing is cached, so a later call
            ' looks the partner up again.
            If partrow Is Nothing Then Return New RemainsCurrAndNCC()
            If String.IsNullOrWhiteSpace(SyntAccount) Then 'надо по всем активным счетам выбраного контрагента
                Dim pList = BOS.CS.GetPartnerRemainsRows(partrow.PartID, CurrCode)
                For Each item In pList
                    ' Each row's own account code and currency code are used here rather than the
                    ' requested CurrCode.
                    pSumRemain = GetPartnerRemainByLeafAccount(Partner, partrow.PartID, RemDate, item.AccCode, item.CurrCode)
                    pDbRemainCurr += pSumRemain.RemainCurr
                    pDbRemainNCC += pSumRemain.RemainNCC
                Next
                Dim pSumResult As New RemainsCurrAndNCC
                pSumResult.RemainCurr = pDbRemainCurr
                pSumResult.RemainNCC = pDbRemainNCC
                DictForPreventDoubleCalcAccountRemain.Add(pkey, pSumResult)
                Return pSumResult
            ElseIf mChildLeafAccountsList Is Nothing Then 'что бы не расчитывать mChildLeafAccountsList по много раз для каждого контрагента
                ' This branch stores nothing itself, because the callee caches under the identical
                ' key.
                Return GetPartnerRemainByLeafAccount(Partner, partrow.PartID, RemDate, SyntAccount, CurrCode)
            Else ''суммируем остаток по всем счетам которые указаны в mChildLeafAccountsList
                For Each item In mChildLeafAccountsList
                    ' Each leaf account is paired with the requested CurrCode, unlike the
                    ' blank-account branch.
                    pSumRemain = GetPartnerRemainByLeafAccount(Partner, partrow.PartID, RemDate, item.Acc, CurrCode)
                    pDbRemainCurr += pSumRemain.RemainCurr
                    pDbRemainNCC += pSumRemain.RemainNCC
                Next
                Dim pSumResult As New RemainsCurrAndNCC
                pSumResult.RemainCurr = pDbRemainCurr
                pSumResult.RemainNCC = pDbRemainNCC
                DictForPreventDoubleCalcAccountRemain.Add(pkey, pSumResult)
                Return pSumResult
            End If
        Else
            ' A cache hit returns the stored pair without checking whether the partner still
            ' exists.
            Return DictForPreventDoubleCalcAccountRemain.Item(pkey)
        End If
    End Function

    ''' <summary>
    ''' Fetches and caches one partner's remainder on one account at RemDate. The service receives
    ''' the numeric PartID, while the key uses the partner code.
    ''' </summary>
    Private Function GetPartnerRemainByLeafAccount(ByVal Partner As String, ByVal PartID As Integer, ByVal RemDate As Date, ByVal SyntAccount As String, CurrCode As String) As RemainsCurrAndNCC

        Dim pkey As String = "PartRem" & ColKeyDelimiter & Partner & ColKeyDelimiter & RemDate & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & CurrCode
        If Not DictForPreventDoubleCalcAccountRemain.ContainsKey(pkey) Then
            Dim pDbRemainCurr As Decimal = 0
            Dim pDbRemainNCC As Decimal = 0
            ' Both figures are stored together, so national-currency and currency callers share
            ' the entry.
            BOS.CS.GetRemByPartner(SyntAccount, PartID, CurrCode, RemDate, pDbRemainCurr, pDbRemainNCC)

            Dim pDictItem As New RemainsCurrAndNCC
            pDictItem.RemainCurr = pDbRemainCurr
            pDictItem.RemainNCC = pDbRemainNCC
            DictForPreventDoubleCalcAccountRemain.Add(pkey, pDictItem)
        End If
        Return DictForPreventDoubleCalcAccountRemain.Item(pkey)
    End Function

End Class

' Partner-level turnover and analytic-remainder functions for the formula engine, exposed to
' formulas as public functions that return Double and take trailing optional arguments through
' ParamArray. Each public function reads its optional arguments by position, skips entries that
' are Nothing, turns dates into a period through GetStartDate and GetLastDate, and hands off to a
' private worker or a BOS.CS call. The private workers build a text key from every input and keep
' results in DictForPreventDoubleCalcAccountTurn or DictForPreventDoubleCalcAccountTurnDbCr, so
' repeated formula cells with the same arguments reach the server only once. Early exits for
' unknown partners return zero without storing anything in those dictionaries.
Imports System.Collections.ObjectModel
Imports QuataVik.Core.GE
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents

Partial Public Class FormulaEngine

#Region "Partners Turn"

    ''' <summary>
    ''' Returns a partner's debit and credit turnovers in both the transaction currency and NCC for
    ''' one period. It sums leaf-level results from GetPartnerTurnOverByLeafAccount in one of three
    ''' ways: over the partner's remainder rows when SyntAccount is blank, over
    ''' mChildLeafAccountsList when one is given, or over the single account SyntAccount when the
    ''' list is Nothing.
    ''' </summary>
    Private Function GetPartnerTurnOversBySyntAccounts(ByVal Partner As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal SyntAccount As String, ByVal CurrCode As String, ByVal mChildLeafAccountsList As ReadOnlyCollection(Of AccountsCacheRow)) As TurnOversCurrAndNCC
        ' The key format is the same as the one in GetPartnerTurnOverByLeafAccount and uses the
        ' same dictionary. A cached entry for an account code can therefore be a single leaf
        ' result or a sum over children, whichever was stored first. Dates are joined as text, so
        ' the key follows the current culture's date format.
        Dim key As String = "PartTurn" & ColKeyDelimiter & Partner & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & CurrCode
        If Not DictForPreventDoubleCalcAccountTurn.ContainsKey(key) Then
            Dim DebitTurnCurr As Decimal = 0
            Dim CreditTurnCurr As Decimal = 0
            Dim DebitTurnNCC As Decimal = 0
            Dim CreditTurnNCC As Decimal = 0
            Dim Part As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(Partner, True)
            ' An unknown partner code returns a new, empty result that is not stored in the cache,
            ' so every later call looks the partner up again.
            If Part Is Nothing Then Return New TurnOversCurrAndNCC
            If String.IsNullOrWhiteSpace(SyntAccount) Then
                ' all remains and turns accounts calculating
                Dim PartRemlist As List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode) = BOS.CS.GetPartnerRemainsRows(Part.PartID, CurrCode)
                For Each partrem In PartRemlist
                    ' Example: rows for two accounts with debit turnovers of 100 and 50 give a
                    ' DebitTurnCurr of 150. The other three amounts are summed the same way.
                    Dim tover = GetPartnerTurnOverByLeafAccount(Partner, Part.PartID, StartDate, EndDate, partrem.AccCode, partrem.CurrCode)
                    DebitTurnCurr += tover.DebitTurnCurr
                    CreditTurnCurr += tover.CreditTurnCurr
                    DebitTurnNCC += tover.DebitTurnNCC
                    CreditTurnNCC += tover.CreditTurnNCC
                Next
                Dim res As New TurnOversCurrAndNCC
                res.DebitTurnCurr = DebitTurnCurr
                res.CreditTurnCurr = CreditTurnCurr
                res.DebitTurnNCC = DebitTurnNCC
                res.CreditTurnNCC = CreditTurnNCC
                ' The total is stored under the blank-account key. A later call for the same
                ' partner, period and currency returns it without asking the server for the
                ' remainder rows again.
                DictForPreventDoubleCalcAccountTurn.Add(key, res)
                Return res
            Else
                If mChildLeafAccountsList Is Nothing Then
                    ' With no child list the leaf method builds the same key as this method, so
                    ' that call does the caching and nothing is added here.
                    Return GetPartnerTurnOverByLeafAccount(Partner, Part.PartID, StartDate, EndDate, SyntAccount, CurrCode)
                Else
                    ' Every child leaf is queried with the caller's CurrCode. The sum is cached
                    ' under the parent account code, while each child result is cached under its
                    ' own code.
                    For Each accinf As AccountsCacheRow In mChildLeafAccountsList
                        Dim tover = GetPartnerTurnOverByLeafAccount(Partner, Part.PartID, StartDate, EndDate, accinf.Acc, CurrCode)
                        DebitTurnCurr += tover.DebitTurnCurr
                        CreditTurnCurr += tover.CreditTurnCurr
                        DebitTurnNCC += tover.DebitTurnNCC
                        CreditTurnNCC += tover.CreditTurnNCC
                    Next

                    Dim res As New TurnOversCurrAndNCC
                    res.DebitTurnCurr = DebitTurnCurr
                    res.CreditTurnCurr = CreditTurnCurr
                    res.DebitTurnNCC = DebitTurnNCC
                    res.CreditTurnNCC = CreditTurnNCC
                    DictForPreventDoubleCalcAccountTurn.Add(key, res)
                    Return res
                End If
            End If
        Else
            ' A cached entry returns at once, before the partner lookup, so the partner cache is
            ' not consulted again.
            Return DictForPreventDoubleCalcAccountTurn.Item(key)
        End If
    End Function

    ''' <summary>
    ''' Fetches one account's turnovers for one partner from the server and caches them. Partner is
    ''' used only in the key, and PartID is what the server call receives.
    ''' </summary>
    Private Function GetPartnerTurnOverByLeafAccount(ByVal Partner As String, ByVal PartID As Integer, ByVal StartDate As Date,
                                                     ByVal EndDate As Date, ByVal SyntAccount As String, ByVal CurrCode As String) As TurnOversCurrAndNCC
        Dim key As String = "PartTurn" & ColKeyDelimiter & Partner & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & CurrCode
        If Not DictForPreventDoubleCalcAccountTurn.ContainsKey(key) Then
            Dim DebitTurnCurr As Decimal = 0
            Dim CreditTurnCurr As Decimal = 0
            Dim DebitTurnNCC As Decimal = 0
            Dim CreditTurnNCC As Decimal = 0
            ' The four Decimal locals are filled by the call through ByRef arguments, and their
            ' starting values of zero stay in place if the call does not set them.
            BOS.CS.GetTurnByPartner(SyntAccount, PartID, CurrCode, StartDate, EndDate, DebitTurnCurr, CreditTurnCurr, DebitTurnNCC, CreditTurnNCC)
            Dim turn As New TurnOversCurrAndNCC()
            turn.DebitTurnCurr = DebitTurnCurr
            turn.CreditTurnCurr = CreditTurnCurr
            turn.DebitTurnNCC = DebitTurnNCC
            turn.CreditTurnNCC = CreditTurnNCC
            DictForPreventDoubleCalcAccountTurn.Add(key, turn)
        End If
        ' Always reads back from the dictionary, so a value that was just added and a value stored
        ' earlier by GetPartnerTurnOversBySyntAccounts under the same key are returned the same
        ' way.
        Return DictForPreventDoubleCalcAccountTurn.Item(key)
    End Function

    ''' <summary>
    ''' Turnover for all partners in one or more partner groups, as NCC. The optional arguments, in
    ''' order, are start date, end date, debit account, credit account, debit currency and credit
    ''' currency. It differs from TurnDbByAnGroup only in passing False as the first argument of
    ''' GetTurnByPartnerGroups.
    ''' </summary>
    Public Function TurnCrByAnGroup(ByVal PartnerGroups As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim StartDat As Object = Nothing
        Dim EndDat As Object = Nothing
        Dim SyntAccountDb As String = ""
        Dim SyntAccountCr As String = ""
        Dim CurrCodeDb As String = ""
        Dim CurrCodeCr As String = ""
        ' A position that is missing or holds Nothing keeps its default: Nothing for a date, or an
        ' empty string for an account or currency. Each present date is converted with CDate,
        ' which throws if the value cannot be read as a date.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    StartDat = CDate(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    EndDat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    SyntAccountDb = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If Not IsNothing(Arr(3)) Then
                    SyntAccountCr = CStr(Arr(3))
                End If
            End If
            If UBound(Arr) >= 4 Then
                If Not IsNothing(Arr(4)) Then
                    CurrCodeDb = CStr(Arr(4))
                End If
            End If
            If UBound(Arr) >= 5 Then
                If Not IsNothing(Arr(5)) Then
                    CurrCodeCr = CStr(Arr(5))
                End If
            End If
        End If
        ' An absent date reaches GetStartDate or GetLastDate as Nothing, and those helpers decide
        ' the period bound.
        Dim StartDate As Date = GetStartDate(StartDat)
        Dim EndDate As Date = GetLastDate(EndDat)
        Dim TurnCurr As Decimal = 0
        Dim TurnNCC As Decimal = 0
        Dim PartnerCodes As String = ""
        ' Group codes are split on commas, and the partner codes they yield are joined with a
        ' trailing space after each one. For example, codes A and B become "A B ".
        For Each code As String In BOS.CS.GetPartnerCodeByGroups(PartnerGroups, ",")
            PartnerCodes = PartnerCodes & code & " "
        Next
        ' Nothing from this call is cached, so every evaluation reaches the server. TurnCurr is
        ' filled but not returned.
        BOS.CS.GetTurnByPartnerGroups(False, PartnerCodes, StartDate, EndDate, SyntAccountDb, CurrCodeDb, SyntAccountCr, CurrCodeCr, TurnCurr, TurnNCC)
        Return TurnNCC
    End Function

    ''' <summary>
    ''' Same argument layout and flow as TurnCrByAnGroup. Only the first flag passed to
    ''' GetTurnByPartnerGroups differs.
    ''' </summary>
    Public Function TurnDbByAnGroup(ByVal PartnerGroups As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim StartDat As Object = Nothing
        Dim EndDat As Object = Nothing
        Dim SyntAccountDb As String = ""
        Dim SyntAccountCr As String = ""
        Dim CurrCodeDb As String = ""
        Dim CurrCodeCr As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    StartDat = CDate(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    EndDat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    SyntAccountDb = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If Not IsNothing(Arr(3)) Then
                    SyntAccountCr = CStr(Arr(3))
                End If
            End If
            If UBound(Arr) >= 4 Then
                If Not IsNothing(Arr(4)) Then
                    CurrCodeDb = CStr(Arr(4))
                End If
            End If
            If UBound(Arr) >= 5 Then
                If Not IsNothing(Arr(5)) Then
                    CurrCodeCr = CStr(Arr(5))
                End If
            End If
        End If
        Dim StartDate As Date = GetStartDate(StartDat)
        Dim EndDate As Date = GetLastDate(EndDat)
        Dim TurnCurr As Decimal = 0
        Dim TurnNCC As Decimal = 0
        Dim PartnerCodes As String = ""
        For Each code As String In BOS.CS.GetPartnerCodeByGroups(PartnerGroups, ",")
            PartnerCodes = PartnerCodes & code & " "
        Next
        BOS.CS.GetTurnByPartnerGroups(True, PartnerCodes, StartDate, EndDate, SyntAccountDb, CurrCodeDb, SyntAccountCr, CurrCodeCr, TurnCurr, TurnNCC)
        Return TurnNCC
    End Function

    ''' <summary>
    ''' Turnover between a debit-side partner and a credit-side partner, returned as NCC. The
    ''' optional arguments use the same six-position layout as the group functions.
    ''' </summary>
    Public Function TurnDbCrAn(ByVal PartnerDb As String, ByVal PartnerCr As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim StartDat As Object = Nothing
        Dim EndDat As Object = Nothing
        Dim SyntAccountDb As String = ""
        Dim SyntAccountCr As String = ""
        Dim CurrCodeDb As String = ""
        Dim CurrCodeCr As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    StartDat = CDate(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    EndDat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    SyntAccountDb = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If Not IsNothing(Arr(3)) Then
                    SyntAccountCr = CStr(Arr(3))
                End If
            End If
            If UBound(Arr) >= 4 Then
                If Not IsNothing(Arr(4)) Then
                    CurrCodeDb = CStr(Arr(4))
                End If
            End If
            If UBound(Arr) >= 5 Then
                If Not IsNothing(Arr(5)) Then
                    CurrCodeCr = CStr(Arr(5))
                End If
            End If
        End If
        Dim StartDate As Date = GetStartDate(StartDat)
        Dim EndDate As Date = GetLastDate(EndDat)
        ' True selects the NCC amount from the cached pair.
        Return PartnerTurnByDebitAndCreditAccounts(True, PartnerDb, PartnerCr, StartDate, EndDate, SyntAccountDb, SyntAccountCr, CurrCodeDb, CurrCodeCr)
    End Function

    ''' <summary>
    ''' Transaction-currency turnover between two partners, where one currency code applies to both
    ''' sides. The optional arguments are start date, end date, debit account and credit account.
    ''' </summary>
    Public Function CurTurnDbCrAn(ByVal CurrCode As String, ByVal PartnerDb As String, ByVal PartnerCr As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim StartDat As Object = Nothing
        Dim EndDat As Object = Nothing
        Dim SyntAccountDb As String = ""
        Dim SyntAccountCr As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    StartDat = CDate(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    EndDat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    SyntAccountDb = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If Not IsNothing(Arr(3)) Then
                    SyntAccountCr = CStr(Arr(3))
                End If
            End If
        End If
        Dim StartDate As Date = GetStartDate(StartDat)
        Dim EndDate As Date = GetLastDate(EndDat)
        ' Passing CurrCode on both sides produces the same cache key as CurTurnDbCrAnExt called
        ' with two equal currency codes, so the two functions share that entry.
        Return PartnerTurnByDebitAndCreditAccounts(False, PartnerDb, PartnerCr, StartDate, EndDate, SyntAccountDb, SyntAccountCr, CurrCode, CurrCode)
    End Function

    ''' <summary>
    ''' Like CurTurnDbCrAn, but with separate debit and credit currency codes. Both partner codes
    ''' come before both currency codes in the argument list.
    ''' </summary>
    Public Function CurTurnDbCrAnExt(ByVal PartnerDb As String, ByVal PartnerCr As String, ByVal CurrCodeDB As String, ByVal CurrCodeCr As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim StartDat As Object = Nothing
        Dim EndDat As Object = Nothing
        Dim SyntAccountDb As String = ""
        Dim SyntAccountCr As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    StartDat = CDate(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    EndDat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    SyntAccountDb = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If Not IsNothing(Arr(3)) Then
                    SyntAccountCr = CStr(Arr(3))
                End If
            End If
        End If
        Dim StartDate As Date = GetStartDate(StartDat)
        Dim EndDate As Date = GetLastDate(EndDat)
        ' False selects the transaction-currency amount.
        Return PartnerTurnByDebitAndCreditAccounts(False, PartnerDb, PartnerCr, StartDate, EndDate, SyntAccountDb, SyntAccountCr, CurrCodeDB, CurrCodeCr)
    End Function

    ''' <summary>
    ''' Looks up both partners, asks the server for the turnover where the debit and credit sides
    ''' match the given accounts, currencies and partner IDs, and caches the amounts in both
    ''' currencies. IsNCC only chooses which cached amount to return.
    ''' </summary>
    Private Function PartnerTurnByDebitAndCreditAccounts(ByVal IsNCC As Boolean, ByVal PartnerDb As String, ByVal PartnerCr As String,
ByVal StartDate As Date, ByVal EndDate As Date, ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, ByVal CurrCodeDb As String, ByVal CurrCodeCr As String) As Decimal
        ' IsNCC is not part of the key. Calls that differ only in the currency they want share one
        ' entry and one server call. For example, TurnDbCrAn followed by CurTurnDbCrAnExt with
        ' matching arguments queries the server once.
        Dim key As String = "PartTurnDbCr" & ColKeyDelimiter & PartnerDb & ColKeyDelimiter & PartnerCr & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & SyntAccountDb & ColKeyDelimiter & SyntAccountCr & ColKeyDelimiter & CurrCodeDb & ColKeyDelimiter & CurrCodeCr
        If Not DictForPreventDoubleCalcAccountTurnDbCr.ContainsKey(key) Then
            ' A value of -1 means no partner filter on that side. A blank code also leaves -1, and
            ' an unknown partner code on either side returns a zero result.
            Dim PartID As Integer = -1
            Dim PartIDCr As Integer = -1
            Dim Part As PartnersCacheRow = Nothing
            ' Part is reused for the credit lookup below. Only PartID and PartIDCr carry the
            ' results forward.
            If Not String.IsNullOrWhiteSpace(PartnerDb) Then
                Part = BOS.Cache.Partners.GetPartnerByCode(PartnerDb, True)
                If Not Part Is Nothing Then
                    PartID = Part.PartID
                Else
                    ' This early return skips the cache, so the lookup is repeated on every call
                    ' with the same unknown code.
                    Return 0D
                End If
            End If
            If Not String.IsNullOrWhiteSpace(PartnerCr) Then
                Part = BOS.Cache.Partners.GetPartnerByCode(PartnerCr, True)
                If Not Part Is Nothing Then
                    PartIDCr = Part.PartID
                Else
                    Return 0D
                End If
            End If

            ' When both partner codes are blank, this returns zero without calling the server and
            ' without caching the result.
            If PartID = -1 AndAlso PartIDCr = -1 Then
                Return 0D
            End If

            Dim DebitTurnCurr As Decimal = 0
            Dim DebitTurnNCC As Decimal = 0

            ' DebitTurnCurr and DebitTurnNCC are filled by this call. Despite their names they
            ' hold the single turnover that matches both sides.
            BOS.CS.GetTurnByDebitAndCreditAccounts(SyntAccountDb, SyntAccountCr, CurrCodeDb, CurrCodeCr, StartDate, EndDate, DebitTurnCurr, DebitTurnNCC, PartID, PartIDCr)

            Dim turn As New TurnOversDbCrCurrAndNCC()
            turn.TurnCurr = DebitTurnCurr
            turn.TurnNCC = DebitTurnNCC
            DictForPreventDoubleCalcAccountTurnDbCr.Add(key, turn)
        End If
        ' Every path that reaches this point has an entry under key, either one found earlier or
        ' the one just added.
        If IsNCC Then
            Return DictForPreventDoubleCalcAccountTurnDbCr.Item(key).TurnNCC
        Else
            Return DictForPreventDoubleCalcAccountTurnDbCr.Item(key).TurnCurr
        End If
    End Function

#End Region

#Region "Analytic Remains"

    ''' <summary>
    ''' Credit analytic remainder for one or more first-level analytics. The optional arguments are
    ''' partner code, date and currency code, in that order. Passing True and False to
    ''' Analytic1sRemains selects the credit side.
    ''' </summary>
    Public Function RemCrAn1(ByVal Analytic1s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim Dat As Object = Nothing
        Dim Partner As String = ""
        Dim CurrCode As String = ""
        ' An absent partner or currency stays an empty string and is passed on unchanged.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    Partner = CStr(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    Dat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    CurrCode = CStr(Arr(2))
                End If
            End If
        End If

        Dim LastDate As Date
        ' When the engine runs from a pattern and no date was given, the remainder is taken at
        ' mCurrentDate instead of the date chosen by GetLastDate.
        If IsCallingFromPattern AndAlso IsNothing(Dat) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(Dat)
        End If
        ' Nothing is cached here. Any reuse of results depends on Analytic1sRemains.
        Return Analytic1sRemains(True, False, Analytic1s, LastDate, Partner, CurrCode)
    End Function

    ''' <summary>
    ''' Same as RemCrAn1, but for second-level analytics, through Analytic2sRemains.
    ''' </summary>
    Public Function RemCrAn2(ByVal Analytic2s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim Dat As Object = Nothing
        Dim Partner As String = ""
        Dim CurrCode As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    Partner = CStr(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    Dat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    CurrCode = CStr(Arr(2))
                End If
            End If
        End If
        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(Dat) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(Dat)
        End If
        Return Analytic2sRemains(True, False, Analytic2s, LastDate, Partner, CurrCode)
    End Function

    ''' <summary>
    ''' Debit counterpart of RemCrAn1. The only difference is True as the second flag.
    ''' </summary>
    Public Function RemDbAn1(ByVal Analytic1s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim Dat As Object = Nothing
        Dim Partner As String = ""
        Dim CurrCode As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    Partner = CStr(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    Dat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    CurrCode = CStr(Arr(2))
                End If
            End If
        End If

        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(Dat) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(Dat)
        End If
        ' Here the second flag is True. For RemCrAn1 it is False.
        Return Analytic1sRemains(True, True, Analytic1s, LastDate, Partner, CurrCode)
    End Function

    ''' <summary>
    ''' Debit counterpart of RemCrAn2, with the same argument layout and date rule.
    ''' </summary>
    Public Function RemDbAn2(ByVal Analytic2s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim Dat As Object = Nothing
        Dim Partner As String = ""
        Dim CurrCode As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    Partner = CStr(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    Dat = CDate(Arr(1))
                End If
            End If
            If UBound(Arr) >= 2 Then
                If Not IsNothing(Arr(2)) Then
                    CurrCode = CStr(Arr(2))
                End If
            End If
        End If
        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(Dat) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(Dat)
        End If
        Return Analytic2sRemains(True, True, Analytic2s, LastDate, Partner, CurrCode)
    End Function

    ''' <summary>
    ''' Credit remainder for first-level analytics in a fixed currency given as the first argument.
    ''' The optional arguments are only partner code and date.
    ''' </summary>
    Public Function CurRemCrAn1(ByVal CurrCode As String, ByVal Analytic1s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim Dat As Object = Nothing
        Dim Partner As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 Then
                If Not IsNothing(Arr(0)) Then
                    Partner = CStr(Arr(0))
                End If
            End If
            If UBound(Arr) >= 1 Then
                If Not IsNothing(Arr(1)) Then
                    Dat = CDate(Arr(1))
                End If
            End If
        End If
        Dim LastDate As Date

        ' Unlike the Rem functions, this ignores IsCallingFromPattern, so a missing date always
        ' goes through GetLastDate, even when called from a pattern.
        LastDate = GetLastDate(Dat)
        ' The first flag is False, where the Rem functions pass True. The second flag is False,
        ' which selects the credit side as in RemCrAn1.
        Return Analytic1sRemains(False, False, Analytic1s, LastDate, Partner, CurrCode)
    End Function

#End Region


End Class

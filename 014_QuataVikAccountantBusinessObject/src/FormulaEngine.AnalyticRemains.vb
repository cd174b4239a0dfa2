' Formula functions that return analytic-group balances and synthetic-account turnovers to formula
' and COM callers as Double. Balance requests go from the public CurRem functions to
' Analytic1sRemains or Analytic2sRemains. These split the comma-separated analytic codes, replace
' a non-leaf synthetic account by its leaf accounts, and call the per-analytic and
' per-leaf-account helpers, which get the figures from BOS.CS.GetRemByPartAndAnalytics. Every
' level stores its results in the shared DictForPreventDoubleCalcAccountRemain under a text key,
' so repeated formula calls reuse earlier figures. Each signed remain is then split by SplitRem
' and one side is summed. Turnover functions read a date range and filters, then sum one turnover
' figure per listed synthetic account.
Imports System.Collections.ObjectModel

Partial Public Class FormulaEngine

#Region "Functions"

#Region "CurRemDebAnal"

    ''' <summary>
    ''' Credit balance, in currency amounts, of the listed group 2 analytic codes at a date. The sum
    ''' is kept as Decimal and converted to Double only on return. The MarshalAs attribute exposes
    ''' the result to COM callers as a Double (R8).
    ''' </summary>
    Public Function CurRemCrAn2(ByVal CurrCode As String, ByVal Analytic2s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        ' Optional arguments are read by position. Arr(0) is passed to Analytic2sRemains as its
        ' SyntAccount filter. Arr(1) is converted with CType to Date and handed to GetLastDate. A
        ' missing or Nothing entry keeps the defaults: an empty string and Nothing.
        Dim AnalyticGroup2Code As String = ""
        Dim LastRemDate As Object = Nothing
        Dim RemDate As Date
        Dim Remain As Decimal
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then AnalyticGroup2Code = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastRemDate = CType(Arr(1), Date)
        End If
        RemDate = GetLastDate(LastRemDate)
        ' IsNCC False selects the currency remain of each analytic, and IsDebit False adds the
        ' credit part of each split.
        Remain = Analytic2sRemains(False, False, Analytic2s, RemDate, AnalyticGroup2Code, CurrCode)
        Return CDbl(Remain)
    End Function

    ''' <summary>
    ''' Debit balance, in currency amounts, of the comma-separated group 1 analytic codes at a date;
    ''' Arr(0) is the optional synthetic account filter and Arr(1) the optional date, read as in
    ''' CurRemCrAn2.
    ''' </summary>
    Public Function CurRemDbAn1(ByVal CurrCode As String, ByVal Analytic1s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim AnalyticGroup1Code As String = ""
        Dim LastRemDate As Object = Nothing
        Dim RemDate As Date
        Dim Remain As Decimal
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then AnalyticGroup1Code = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastRemDate = CType(Arr(1), Date)
        End If
        RemDate = GetLastDate(LastRemDate)
        ' False, True: currency remains, debit side.
        Remain = Analytic1sRemains(False, True, Analytic1s, RemDate, AnalyticGroup1Code, CurrCode)
        Return CDbl(Remain)
    End Function

    ''' <summary>
    ''' Debit balance, in currency amounts, of the comma-separated group 2 analytic codes at a date;
    ''' the optional arguments are read as in CurRemCrAn2, and only IsDebit differs from it.
    ''' </summary>
    Public Function CurRemDbAn2(ByVal CurrCode As String, ByVal Analytic2s As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim AnalyticGroup2Code As String = ""
        Dim LastRemDate As Object = Nothing
        Dim RemDate As Date
        Dim Remain As Decimal
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then AnalyticGroup2Code = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastRemDate = CType(Arr(1), Date)
        End If
        RemDate = GetLastDate(LastRemDate)
        Remain = Analytic2sRemains(False, True, Analytic2s, RemDate, AnalyticGroup2Code, CurrCode)
        Return CDbl(Remain)
    End Function

#End Region

#Region "GetAnalytic"
    ''' <summary>
    ''' Returns the caption of the group 1 analytic with this code from the cache, or an empty
    ''' string when the lookup yields Nothing, so a formula gets text rather than an error for an
    ''' unknown code.
    ''' </summary>
    Public Function GetAnalytic1NameByCode(ByVal Analytic1Code As String) As String

        Dim AnGr1Row As Directories.AnalyticGroup1CacheRow
        AnGr1Row = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1Code, True)
        If AnGr1Row IsNot Nothing Then
            Return AnGr1Row.Caption
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Group 2 counterpart of GetAnalytic1NameByCode, with the same empty-string result for an
    ''' unknown code.
    ''' </summary>
    Public Function GetAnalytic2NameByCode(ByVal Analytic2Code As String) As String

        Dim AnGr2Row As Directories.AnalyticGroup2CacheRow
        AnGr2Row = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2Code, True)
        If AnGr2Row IsNot Nothing Then
            Return AnGr2Row.Caption
        Else
            Return ""
        End If

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Sums one side of the remains of several group 1 analytic codes at RemDate. IsNCC picks the
    ''' RemainNCC or the RemainCurr amount of each code, and IsDebit picks whether the debit or the
    ''' credit part from SplitRem is added. A blank SyntAccount means no account filter.
    ''' </summary>
    Private Function Analytic1sRemains(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal Analytic1s As String, ByVal RemDate As Date,
                                       ByVal SyntAccount As String, ByVal CurrCode As String) As Decimal
        Dim Remain As Decimal = 0.0
        Dim RemD, RemC As Decimal
        RemD = 0 : RemC = 0
        Dim RemRow As RemainsCurrAndNCC
        Dim mChildLeafAccountsList As ReadOnlyCollection(Of Directories.AccountsCacheRow) = Nothing
        ' With a blank SyntAccount, mChildLeafAccountsList stays Nothing and the lower level
        ' gathers accounts by analytic code. A leaf account is used as it is, and a non-leaf
        ' account is replaced by its leaf descendants for CurrCode. An account code missing from
        ' the cache makes the function return 0 at once.
        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            Dim ActCacheRow As Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(SyntAccount, True)
            If ActCacheRow IsNot Nothing Then
                If Not ActCacheRow.Leaf Then
                    mChildLeafAccountsList = BOS.Cache.Accounts.GetList(QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf,
                                                                    Directories.ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                End If
            Else
                Return Remain
            End If
        End If

        Dim AnalyticList As New List(Of String)
        If Not String.IsNullOrWhiteSpace(Analytic1s) Then
            ' Only the whole string is trimmed, so each code is taken exactly as written between
            ' commas. Duplicates are kept: "A,A" adds A's side twice, though the second lookup is
            ' answered from the dictionary.
            Dim arrAnalytic As String() = Split(Analytic1s.Trim, ",")
            For Each item In arrAnalytic
                AnalyticList.Add(item)
            Next
        End If
        For Each Analytic1 As String In AnalyticList
            RemRow = GetAnalytic1RemainBySyntAccounts(Analytic1, RemDate, SyntAccount, CurrCode, mChildLeafAccountsList)
            If IsNCC Then
                ' RemD and RemC are read right after this call, so the sum relies on SplitRem
                ' writing the two parts of the signed remain into them.
                BOS.CS.SplitRem(RemRow.RemainNCC, RemD, RemC, "3")
            Else
                BOS.CS.SplitRem(RemRow.RemainCurr, RemD, RemC, "3")
            End If

            ' For example, if SplitRem gives a debit part of 200 for code A and 0 for code B, a
            ' debit call over "A,B" returns 200.
            If IsDebit Then
                Remain += RemD
            Else
                Remain += RemC
            End If
        Next

        Return Remain
    End Function

    ''' <summary>
    ''' Mirrors Analytic1sRemains step for step, with group 2 codes resolved through
    ''' GetAnalytic2RemainBySyntAccounts.
    ''' </summary>
    Private Function Analytic2sRemains(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal Analytic2s As String, ByVal RemDate As Date,
                                       ByVal SyntAccount As String, ByVal CurrCode As String) As Decimal
        Dim Remain As Decimal = 0.0
        Dim RemD, RemC As Decimal
        RemD = 0 : RemC = 0
        Dim RemRow As RemainsCurrAndNCC
        Dim mChildLeafAccountsList As ReadOnlyCollection(Of Directories.AccountsCacheRow) = Nothing
        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            Dim ActCacheRow As Directories.AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(SyntAccount, True)
            If ActCacheRow IsNot Nothing Then
                If Not ActCacheRow.Leaf Then
                    mChildLeafAccountsList = BOS.Cache.Accounts.GetList(QuataVik.Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf,
                                                                    Directories.ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                End If
            Else
                Return Remain
            End If
        End If

        Dim AnalyticList As New List(Of String)
        If Not String.IsNullOrWhiteSpace(Analytic2s) Then
            Dim arrAnalytic As String() = Split(Analytic2s.Trim, ",")
            For Each item In arrAnalytic
                AnalyticList.Add(item)
            Next
        End If
        For Each Analytic2 As String In AnalyticList
            RemRow = GetAnalytic2RemainBySyntAccounts(Analytic2, RemDate, SyntAccount, CurrCode, mChildLeafAccountsList)
            If IsNCC Then
                BOS.CS.SplitRem(RemRow.RemainNCC, RemD, RemC, "3")
            Else
                BOS.CS.SplitRem(RemRow.RemainCurr, RemD, RemC, "3")
            End If

            If IsDebit Then
                Remain += RemD
            Else
                Remain += RemC
            End If
        Next

        Return Remain
    End Function

    ''' <summary>
    ''' Returns the currency and NCC remains of one group 1 analytic at RemDate. The result is
    ''' memoized in DictForPreventDoubleCalcAccountRemain under a key built from the analytic, date,
    ''' account and currency.
    ''' </summary>
    Private Function GetAnalytic1RemainBySyntAccounts(ByVal Analytic1 As String, ByVal RemDate As Date, ByVal SyntAccount As String,
                                                     ByVal CurrCode As String, ByVal mChildLeafAccountsList As ReadOnlyCollection(Of Directories.AccountsCacheRow)) As RemainsCurrAndNCC
        ' This key has the same layout as the one GetAnalyticRemainByLeafAccount builds when
        ' Analytic2 is blank, so a leaf account passed here shares one dictionary entry with the
        ' leaf-level call.
        Dim keyDic As String = "Analytic1Rem" & ColKeyDelimiter & Analytic1 & ColKeyDelimiter & RemDate & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & CurrCode
        Dim DebitNCC As Decimal = 0, DebitCurr As Decimal = 0
        If Not DictForPreventDoubleCalcAccountRemain.ContainsKey(keyDic) Then
            DebitCurr = 0
            DebitNCC = 0
            Dim analyticCacheRow As Directories.AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Analytic1, True)
            ' An unknown analytic code yields zero remains and nothing is cached, so the cache
            ' lookup is repeated on each later call with that code.
            If analyticCacheRow Is Nothing Then
                Return New RemainsCurrAndNCC
            End If
            Dim RemRow As RemainsCurrAndNCC
            ' Without an account filter, accounts and currencies come from the rows
            ' GetAnalytic1RemainsRows returns for this analytic and CurrCode. Each row's own
            ' AccCode and CurrCode go to the leaf-level call; rows for accounts A1 and A2 give two
            ' leaf entries whose remains are summed.
            If String.IsNullOrWhiteSpace(SyntAccount) Then
                Dim AnalyticRemains As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = BOS.CS.GetAnalytic1RemainsRows(Analytic1, CurrCode)
                For Each AnRemRow As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode In AnalyticRemains
                    RemRow = GetAnalyticRemainByLeafAccount(Analytic1, "", -1, RemDate, AnRemRow.AccCode, AnRemRow.CurrCode)
                    DebitCurr += RemRow.RemainCurr
                    DebitNCC += RemRow.RemainNCC
                Next
                RemRow = New RemainsCurrAndNCC With {.RemainCurr = DebitCurr, .RemainNCC = DebitNCC}
                DictForPreventDoubleCalcAccountRemain.Add(keyDic, RemRow)
                Return RemRow
            ElseIf mChildLeafAccountsList Is Nothing Then
                Return GetAnalyticRemainByLeafAccount(Analytic1, "", -1, RemDate, SyntAccount, CurrCode)
            Else
                ' For a non-leaf account, the remains of its leaf children are summed. Each child
                ' is cached under its own key, and the total is cached under the synthetic
                ' account's key, so a later call for either level skips the calculation.
                For Each item As Directories.AccountsCacheRow In mChildLeafAccountsList
                    RemRow = GetAnalyticRemainByLeafAccount(Analytic1, "", -1, RemDate, item.Acc, CurrCode)
                    DebitCurr += RemRow.RemainCurr
                    DebitNCC += RemRow.RemainNCC
                Next
                RemRow = New RemainsCurrAndNCC With {.RemainCurr = DebitCurr, .RemainNCC = DebitNCC}
                DictForPreventDoubleCalcAccountRemain.Add(keyDic, RemRow)
                Return RemRow
            End If
        Else
            Return DictForPreventDoubleCalcAccountRemain(keyDic)
        End If
    End Function

    ''' <summary>
    ''' Group 2 counterpart of GetAnalytic1RemainBySyntAccounts with the "Analytic2Rem" key prefix;
    ''' the code goes in the Analytic2 position of the leaf-level call, with Analytic1 left empty.
    ''' </summary>
    Private Function GetAnalytic2RemainBySyntAccounts(ByVal Analytic2 As String, ByVal RemDate As Date, ByVal SyntAccount As String,
                                                       ByVal CurrCode As String, ByVal mChildLeafAccountsList As ReadOnlyCollection(Of Directories.AccountsCacheRow)) As RemainsCurrAndNCC
        Dim keyDic As String = "Analytic2Rem" & ColKeyDelimiter & Analytic2 & ColKeyDelimiter & RemDate & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & CurrCode
        Dim DebitNCC As Decimal = 0, DebitCurr As Decimal = 0
        If Not DictForPreventDoubleCalcAccountRemain.ContainsKey(keyDic) Then
            DebitCurr = 0
            DebitNCC = 0
            Dim analyticCacheRow As Directories.AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Analytic2, True)
            If analyticCacheRow Is Nothing Then
                Return New RemainsCurrAndNCC
            End If
            Dim RemRow As RemainsCurrAndNCC
            If String.IsNullOrWhiteSpace(SyntAccount) Then
                ' Rows come from GetAnalytic2RemainsRows, and each row's own account and currency
                ' are used, as in the group 1 version.
                Dim AnalyticRemains As List(Of ListOfSelectedSyntheticAccAndAnalyticAndCurrCode) = BOS.CS.GetAnalytic2RemainsRows(Analytic2, CurrCode)
                For Each AnRemRow As ListOfSelectedSyntheticAccAndAnalyticAndCurrCode In AnalyticRemains
                    RemRow = GetAnalyticRemainByLeafAccount("", Analytic2, -1, RemDate, AnRemRow.AccCode, AnRemRow.CurrCode)
                    DebitCurr += RemRow.RemainCurr
                    DebitNCC += RemRow.RemainNCC
                Next
                RemRow = New RemainsCurrAndNCC With {.RemainCurr = DebitCurr, .RemainNCC = DebitNCC}
                DictForPreventDoubleCalcAccountRemain.Add(keyDic, RemRow)
                Return RemRow
            ElseIf mChildLeafAccountsList Is Nothing Then
                Return GetAnalyticRemainByLeafAccount("", Analytic2, -1, RemDate, SyntAccount, CurrCode)
            Else
                For Each item As Directories.AccountsCacheRow In mChildLeafAccountsList
                    RemRow = GetAnalyticRemainByLeafAccount("", Analytic2, -1, RemDate, item.Acc, CurrCode)
                    DebitCurr += RemRow.RemainCurr
                    DebitNCC += RemRow.RemainNCC
                Next
                RemRow = New RemainsCurrAndNCC With {.RemainCurr = DebitCurr, .RemainNCC = DebitNCC}
                DictForPreventDoubleCalcAccountRemain.Add(keyDic, RemRow)
                Return RemRow
            End If
        Else
            Return DictForPreventDoubleCalcAccountRemain(keyDic)
        End If
    End Function

    ''' <summary>
    ''' Fetches the remain of one analytic on one account and currency at RemDate from
    ''' BOS.CS.GetRemByPartAndAnalytics, at most once per key. The key prefix depends on whether
    ''' Analytic2 is blank, so each caller passes exactly one of the two codes.
    ''' </summary>
    Private Function GetAnalyticRemainByLeafAccount(ByVal Analytic1 As String, ByVal Analytic2 As String, ByVal PartID As Integer,
                                                    ByVal RemDate As Date, ByVal SyntAccount As String, ByVal CurrCode As String) As RemainsCurrAndNCC
        Dim keyDic As String = ""
        If String.IsNullOrWhiteSpace(Analytic2) Then
            keyDic = "Analytic1Rem" & ColKeyDelimiter & Analytic1
        Else
            keyDic = "Analytic2Rem" & ColKeyDelimiter & Analytic2
        End If
        ' PartID is not part of the key. Every call in this file passes -1, so an entry matches
        ' its key only while that holds.
        keyDic = keyDic & ColKeyDelimiter & RemDate & ColKeyDelimiter & SyntAccount & ColKeyDelimiter & CurrCode
        If Not DictForPreventDoubleCalcAccountRemain.ContainsKey(keyDic) Then
            Dim DebitCurr As Decimal = 0
            Dim DebitNCC As Decimal = 0
            ' DebitCurr and DebitNCC start at 0 and are read right after the call, so the result
            ' relies on it writing the currency and NCC remains into them.
            BOS.CS.GetRemByPartAndAnalytics(SyntAccount, PartID, Analytic1, Analytic2, CurrCode, RemDate, DebitCurr, DebitNCC)
            Dim RemRow As New RemainsCurrAndNCC With {.RemainCurr = DebitCurr, .RemainNCC = DebitNCC}
            DictForPreventDoubleCalcAccountRemain.Add(keyDic, RemRow)
        End If
        ' Reading back from the dictionary returns the same figures whether they were just added
        ' or stored by an earlier call.
        Return DictForPreventDoubleCalcAccountRemain(keyDic)
    End Function

#Region "Սալդո 5000 անալիտիկային խմբի կտրվածքով"

    ''' <summary>
    ''' Վերադարձնում է ըստ նշված բաժինների և անալիտիկ խմբերի սինթետիկայի դեբետային շրջանառությունների գումարը։
    ''' Սկզբնական և վերջնական ամսաթվի միջակայքում։
    ''' Սկզբնական պարամետրերը.
    ''' 1) Սինթետիկ հաշիվներ
    ''' 2) Սկզբնական ամսաթիվ
    ''' 3) Վերջնական ամսաթիվ
    ''' 4) Բաժին
    ''' 5) Անալիտիկ 1
    ''' 6) Անալիտիկ 2
    ''' </summary>
    Public Function TurnDbAccGr(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        ' Arr(0) and Arr(1) bound the period through GetStartDate and GetLastDate. Arr(2) is the
        ' part code, and Arr(3) and Arr(4) are the group 1 and group 2 analytic codes. Missing
        ' entries stay Nothing or empty.
        Dim StartDate As Object = Nothing
        Dim LastDate As Object = Nothing
        Dim PartCode As String = ""
        Dim Analytic1Code As String = ""
        Dim Analytic2Code As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CType(Arr(0), Date)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastDate = CType(Arr(1), Date)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then PartCode = CStr(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then Analytic1Code = CStr(Arr(3))
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then Analytic2Code = CStr(Arr(4))
        End If
        Dim BeginDate As Date = GetStartDate(StartDate)
        Dim EndDate As Date = GetLastDate(LastDate)
        ' True, True requests NCC debit turnovers. PartCode fills the helper's last parameter,
        ' which the helper forwards as the CurrCode argument of GetSyntAccAndAnalyticsTurnByNode.
        Return CDbl(SyntAccountTurnOversByAnalyticsGroup(True, True, SyntAccounts, Analytic1Code, Analytic2Code, BeginDate, EndDate, PartCode))
    End Function

    ''' <summary>
    ''' Վերադարձնում է ըստ նշված բաժինների և անալիտիկ խմբերի սինթետիկայի կրեդիտային շրջանառությունների գումարը։
    ''' Սկզբնական և վերջնական ամսաթվի միջակայքում։
    ''' Սկզբնական պարամետրերը.
    ''' 1) Սինթետիկ հաշիվներ
    ''' 2) Սկզբնական ամսաթիվ
    ''' 3) Վերջնական ամսաթիվ
    ''' 4) Բաժին
    ''' 5) Անալիտիկ 1
    ''' 6) Անալիտիկ 2
    ''' </summary>
    Public Function TurnCrAccGr(ByVal SyntAccounts As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim LastDate As Object = Nothing
        Dim PartCode As String = ""
        Dim Analytic1Code As String = ""
        Dim Analytic2Code As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CType(Arr(0), Date)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastDate = CType(Arr(1), Date)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then PartCode = CStr(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then Analytic1Code = CStr(Arr(3))
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then Analytic2Code = CStr(Arr(4))
        End If
        Dim BeginDate As Date = GetStartDate(StartDate)
        Dim EndDate As Date = GetLastDate(LastDate)
        ' Same path as TurnDbAccGr except IsDebit is False, so NCC credit turnovers are summed.
        Return CDbl(SyntAccountTurnOversByAnalyticsGroup(True, False, SyntAccounts, Analytic1Code, Analytic2Code, BeginDate, EndDate, PartCode))
    End Function

    ''' <summary>
    ''' Վերադարձնում է ըստ նշված բաժինների և անալիտիկ խմբերի գումարը դեբետ/կրեդիտ շրջանառությունների բանաձեւի սկզբունքով։
    ''' </summary>
    Public Function TurnDbCrAccGr(ByVal SyntAccountDb As String, ByVal SyntAccountCr As String, ByVal ParamArray Arr() As Object) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.R8)> Double
        ' Arr(3) is a currency code here. Arr(4) to Arr(7) are the debit-side group 1 and group 2
        ' codes followed by the credit-side ones, so formulas must pass them in that order.
        Dim StartDate As Object = Nothing
        Dim LastDate As Object = Nothing
        Dim PartCode As String = ""
        Dim CurrCode As String = ""
        Dim AnalyticDebAn1Code As String = ""
        Dim AnalyticDebAn2Code As String = ""
        Dim AnalyticCredAn1Code As String = ""
        Dim AnalyticCredAn2Code As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CType(Arr(0), Date)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastDate = CType(Arr(1), Date)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then PartCode = CStr(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then CurrCode = CStr(Arr(3))
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then AnalyticDebAn1Code = CStr(Arr(4))
            If UBound(Arr) >= 5 AndAlso Not IsNothing(Arr(5)) Then AnalyticDebAn2Code = CStr(Arr(5))
            If UBound(Arr) >= 6 AndAlso Not IsNothing(Arr(6)) Then AnalyticCredAn1Code = CStr(Arr(6))
            If UBound(Arr) >= 7 AndAlso Not IsNothing(Arr(7)) Then AnalyticCredAn2Code = CStr(Arr(7))
        End If
        ' The period is resolved as in TurnDbAccGr before the debit and credit accounts, their
        ' analytic codes, the part and the currency are handed on together.
        Dim BeginDate As Date = GetStartDate(StartDate)
        Dim EndDate As Date = GetLastDate(LastDate)

        Return CDbl(TurnByDebitAndCreditAccAndAnalyticGroups(True, SyntAccountDb, SyntAccountCr, AnalyticDebAn1Code, AnalyticDebAn2Code,
                                                            AnalyticCredAn1Code, AnalyticCredAn2Code, BeginDate, EndDate, PartCode, CurrCode))
    End Function

    ''' <summary>
    ''' Adds one turnover figure over every comma-separated synthetic account: IsNCC picks NCC or
    ''' currency figures, and IsDebit the debit or credit turnover. SyntAccounts must not be Nothing
    ''' because Trim is called on it, and only the whole list is trimmed.
    ''' </summary>
    Private Function SyntAccountTurnOversByAnalyticsGroup(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal SyntAccounts As String, ByVal AnalyticGroup1 As String,
                                                         ByVal AnalyticGroup2 As String, ByVal StartDate As Date, ByVal EndDate As Date,
                                                         ByVal CurrCode As String) As Decimal
        Dim Turn As TurnOversCurrAndNCC
        Dim SyntTurnOver As Decimal = 0.0, SyntTurnOverNCC As Decimal = 0.0
        Dim arrSyntAcc As String() = Split(SyntAccounts.Trim, ",")
        For Each item In arrSyntAcc
            ' Each account is passed exactly as written between the commas, together with the same
            ' analytic codes, currency and period.
            Turn = GetSyntAccAndAnalyticsTurnByNode(item, AnalyticGroup1, AnalyticGroup2, CurrCode, StartDate, EndDate)
            If IsNCC Then
                If IsDebit Then
                    SyntTurnOverNCC = Turn.DebitTurnNCC
                Else
                    SyntTurnOverNCC = Turn.CreditTurnNCC
                End If
            Else
                If IsDebit Then
                    SyntTurnOverNCC = Turn.DebitTurnCurr
                Else
                    SyntTurnOverNCC = Turn.CreditTurnCurr
                End If
            End If
            ' SyntTurnOverNCC holds the chosen figure in all four cases, currency figures
            ' included. For example, "5000,5100" with NCC debit turnovers of 100 and 250 returns
            ' 350.
            SyntTurnOver += SyntTurnOverNCC
        Next
        Return SyntTurnOver
    End Function

#End Region

End Class

Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Registries
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.BusinessObjects.ReportsStorage
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.BusinessObjects.Security
Imports System.Runtime.InteropServices

Partial Public Class FormulaEngine

#Region "Private"

    Private Function GetSyntAccAndAnalyticsTurnByNode(SyntAccount As String, AnalyticGroup1 As String,
                                                  AnalyticGroup2 As String, CurrCode As String,
                                                  StartDate As Date, EndDate As Date) As TurnOversCurrAndNCC
        Dim GroupKey As String
        ' IsNullOrWhiteSpace treats Nothing, "" and spaces alike, so a blank group adds no text
        ' to the key and all three forms share one cache entry.
        If String.IsNullOrWhiteSpace(AnalyticGroup1) AndAlso String.IsNullOrWhiteSpace(AnalyticGroup2) Then
            ' "Turn" plus the delimiter equals the "Turn||" literal in the leaf function, so
            ' both functions build the same key from the same inputs and share one dictionary.
            ' A leaf account reached here is cached under this very key by the leaf call, so
            ' the next call here is a hit. If the two key formats drift apart, leaf accounts
            ' will be recomputed.
            GroupKey = "Turn" + ColKeyDelimiter + SyntAccount + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        ElseIf Not String.IsNullOrWhiteSpace(AnalyticGroup1) AndAlso Not String.IsNullOrWhiteSpace(AnalyticGroup2) Then
            GroupKey = "Turn" + ColKeyDelimiter + SyntAccount + ColKeyDelimiter + AnalyticGroup1 + ColKeyDelimiter + AnalyticGroup2 + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        ElseIf Not String.IsNullOrWhiteSpace(AnalyticGroup1) Then
            GroupKey = "Turn" + ColKeyDelimiter + SyntAccount + ColKeyDelimiter + AnalyticGroup1 + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        Else
            GroupKey = "Turn" + ColKeyDelimiter + SyntAccount + ColKeyDelimiter + ColKeyDelimiter + AnalyticGroup2 + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        End If

        ' Dictionary.Add throws on a duplicate key, so this check must test the same key that
        ' is added below.
        If Not DictForPreventDoubleCalcAccountTurn.ContainsKey(GroupKey) Then
            Dim Acc As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(SyntAccount, True)
            If Acc IsNot Nothing Then
                If Acc.Leaf Then
                    GetSyntAccAndAnalyticsTurnByNode = GetSyntAccAndAnalyticsTurnOverByLeaf(SyntAccount, AnalyticGroup1, AnalyticGroup2, StartDate, EndDate, CurrCode)
                Else
                    Dim r As TurnOversCurrAndNCC
                    Dim DebitTurnCurr As Decimal = 0
                    Dim CreditTurnCurr As Decimal = 0
                    Dim DebitTurnNCC As Decimal = 0
                    Dim CreditTurnNCC As Decimal = 0
                    ' Only leaf accounts under SyntAccount with this currency code are
                    ' requested. If intermediate nodes were listed too, their leaves'
                    ' turnovers would be counted twice.
                    For Each i As AccountsCacheRow In BOS.Cache.Accounts().GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                        r = GetSyntAccAndAnalyticsTurnOverByLeaf(i.Acc, AnalyticGroup1, AnalyticGroup2, StartDate, EndDate, CurrCode)
                        DebitTurnCurr += r.DebitTurnCurr
                        CreditTurnCurr += r.CreditTurnCurr
                        DebitTurnNCC += r.DebitTurnNCC
                        CreditTurnNCC += r.CreditTurnNCC
                    Next
                    r = New TurnOversCurrAndNCC
                    r.DebitTurnCurr = DebitTurnCurr
                    r.CreditTurnCurr = CreditTurnCurr
                    r.DebitTurnNCC = DebitTurnNCC
                    r.CreditTurnNCC = CreditTurnNCC
                    ' The parent total is the sum of its leaves. For example, leaves with
                    ' debit 100 and 250 give a node debit of 350. The total is stored under
                    ' the parent's key, and each child is also cached under its own code by
                    ' the leaf call, so a later request for one child is a hit.
                    DictForPreventDoubleCalcAccountTurn.Add(GroupKey, r)
                    GetSyntAccAndAnalyticsTurnByNode = r
                End If
            Else
                ' An unknown account code returns a new empty result that is never cached, so
                ' every call with that code looks the account up again.
                GetSyntAccAndAnalyticsTurnByNode = New TurnOversCurrAndNCC
            End If
        Else
            GetSyntAccAndAnalyticsTurnByNode = DictForPreventDoubleCalcAccountTurn(GroupKey)
        End If
    End Function

    Private Function TurnByDebitAndCreditAccAndAnalyticGroups(IsNCC As Boolean, SyntAccountDb As String, SyntAccountCr As String,
                                                              AnalyticGroupDb1 As String, AnalyticGroupDb2 As String,
                                                              AnalyticGroupCr1 As String, AnalyticGroupCr2 As String,
                                                              StartDate As Date, EndDate As Date, CurrCodeDb As String,
                                                              CurrCodeCr As String) As Decimal
        Dim Key As String
        ' Unlike the single-account key, every group is written here, blank or not, so each
        ' argument keeps its own slot in the key. A Nothing part concatenates as an empty
        ' string.
        Key = "TurnDbCr||" + SyntAccountDb + ColKeyDelimiter + SyntAccountCr + ColKeyDelimiter + AnalyticGroupDb1 +
                ColKeyDelimiter + AnalyticGroupDb2 + ColKeyDelimiter + AnalyticGroupCr1 + ColKeyDelimiter + AnalyticGroupCr2 +
                ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCodeDb + ColKeyDelimiter + CurrCodeCr
        If Not DictForPreventDoubleCalcAccountTurnDbCr.ContainsKey(Key) Then
            Dim TurnCurr As Decimal = 0
            Dim TurnNCC As Decimal = 0
            ' The currency and NCC amounts come from one call and are cached together, so
            ' asking for the other one later with the same arguments does not query again.
            BOS.CS.GetTurnByDebitAndCreditAccAndAnalytics(SyntAccountDb, SyntAccountCr, AnalyticGroupDb1, AnalyticGroupDb2, AnalyticGroupCr1,
                                                          AnalyticGroupCr2, CurrCodeDb, CurrCodeCr, StartDate, EndDate, TurnCurr, TurnNCC, -1, -1)
            Dim r As TurnOversDbCrCurrAndNCC
            r = New TurnOversDbCrCurrAndNCC
            r.TurnCurr = TurnCurr
            r.TurnNCC = TurnNCC
            DictForPreventDoubleCalcAccountTurnDbCr.Add(Key, r)

        End If
        ' IsNCC is not part of the key; it only picks which of the two cached amounts is
        ' returned.
        If Not IsNCC Then
            TurnByDebitAndCreditAccAndAnalyticGroups = DictForPreventDoubleCalcAccountTurnDbCr(Key).TurnCurr
        Else
            TurnByDebitAndCreditAccAndAnalyticGroups = DictForPreventDoubleCalcAccountTurnDbCr(Key).TurnNCC
        End If
    End Function

    Private Function GetSyntAccAndAnalyticsTurnOverByLeaf(SyntAccount As String, AnalyticGroup1 As String,
                                                  AnalyticGroup2 As String, StartDate As Date, EndDate As Date, CurrCode As String) As TurnOversCurrAndNCC

        Dim GroupKey As String
        If String.IsNullOrWhiteSpace(AnalyticGroup1) AndAlso String.IsNullOrWhiteSpace(AnalyticGroup2) Then
            GroupKey = "Turn||" + SyntAccount + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        ElseIf Not String.IsNullOrWhiteSpace(AnalyticGroup1) AndAlso Not String.IsNullOrWhiteSpace(AnalyticGroup2) Then
            GroupKey = "Turn||" + SyntAccount + ColKeyDelimiter + AnalyticGroup1 + ColKeyDelimiter + AnalyticGroup2 + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        ElseIf Not String.IsNullOrWhiteSpace(AnalyticGroup1) Then
            GroupKey = "Turn||" + SyntAccount + ColKeyDelimiter + AnalyticGroup1 + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        Else
            GroupKey = "Turn||" + SyntAccount + ColKeyDelimiter + ColKeyDelimiter + AnalyticGroup2 + ColKeyDelimiter + StartDate + ColKeyDelimiter + EndDate + ColKeyDelimiter + CurrCode
        End If

        If Not DictForPreventDoubleCalcAccountTurn.ContainsKey(GroupKey) Then
            ' The totals start at zero, and that is what gets cached for any total the call
            ' does not set.
            Dim DebitTurnCurr As Decimal = 0
            Dim CreditTurnCurr As Decimal = 0
            Dim DebitTurnNCC As Decimal = 0
            Dim CreditTurnNCC As Decimal = 0
            BOS.CS.GetTurnByAccAndAlayticGroups(SyntAccount, AnalyticGroup1, AnalyticGroup2, CurrCode, StartDate, EndDate, DebitTurnCurr,
                                                CreditTurnCurr, DebitTurnNCC, CreditTurnNCC)
            Dim r As TurnOversCurrAndNCC
            r = New TurnOversCurrAndNCC
            r.DebitTurnCurr = DebitTurnCurr
            r.CreditTurnCurr = CreditTurnCurr
            r.DebitTurnNCC = DebitTurnNCC
            r.CreditTurnNCC = CreditTurnNCC
            DictForPreventDoubleCalcAccountTurn.Add(GroupKey, r)

        End If
        Return DictForPreventDoubleCalcAccountTurn(GroupKey)
    End Function

#End Region

#Region "Public Methods"


#Region "Materials"
    Public Function MTRemSum(Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim ToDate As Object = Nothing
        Dim SetupCode As String = ""
        Dim StSummType As SummaTypes

        ' Arr is positional: 0 is the date, 1 the setup code, 2 the sum type. Nothing in a
        ' slot keeps the default, so a later slot can be given without the earlier ones. A
        ' value that cannot be converted to Date, String or Short makes CType throw.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                ToDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                SetupCode = CType(Arr(1), String)
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                ' The Short is converted to SummaTypes implicitly. When the slot is absent or
                ' Nothing, StSummType stays at the enum's zero value.
                StSummType = CType(Arr(2), Short)
            End If
        End If

        Dim LastDate As Date = GetLastDate(ToDate)

        Return MTRemainsSumm(StSummType, LastDate, SetupCode, Materials)
    End Function

    Public Function MTGroupRemSum(MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim ToDate As Object = Nothing
        Dim SetupCode As String = ""
        Dim StSummType As SummaTypes
        Dim re As Decimal

        ' Same slots as MTRemSum, so single and group versions accept identical arguments.
        ' Keep the two in step when adding a slot.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                ToDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                SetupCode = CType(Arr(1), String)
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                StSummType = CType(Arr(2), Short)
            End If
        End If

        Dim LastDate As Date = GetLastDate(ToDate)

        ' MTGroups is split on commas. Each material code returned is added once per
        ' occurrence, and an empty list gives 0. LastDate is resolved once before the loop, so
        ' every material uses the same date.
        For Each MTCode As String In BOS.CS().GetMTCodeByGroups(MTGroups, ",")
            re += MTRemainsSumm(StSummType, LastDate, SetupCode, MTCode)
        Next
        ' The total is accumulated in Decimal and only converted to Double on return.
        Return re
    End Function

    ''' <summary>
    ''' Կոդի հիման վրա վերադարձնում է մատերիալի անվանումը
    ''' </summary>
    ''' <param name="MTCode">Մատերիալի կոդ</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Boolean := True  - ծածկագրի անվանումը կլրացվի լրիվ սանդղակով, 
    '''            False - կրճատ սանդղակով
    ''' </code></param>
    ''' <returns>Ծածկագիր</returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>

    Public Function GetMTNameByCode(ByVal MTCode As String, ByVal ParamArray Arr() As Object) As String
        Dim CodeLevels As Boolean = False
        ' AndAlso stops before UBound when Arr is Nothing, since UBound on Nothing throws.
        If Not IsNothing(Arr) _
            AndAlso UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
            ' True selects FullCaption, and False or an absent slot selects Caption.
            CodeLevels = CType(Arr(0), Boolean)
        End If

        Dim row As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByCode(MTCode, True)
        If row IsNot Nothing Then
            If CodeLevels Then
                Return row.FullCaption
            Else
                Return row.Caption
            End If
        Else
            ' An unknown material code returns an empty string rather than Nothing.
            Return ""
        End If

    End Function

    Public Function GetMTCodeByName(ByVal MTName As String, ByVal ParamArray Arr() As Object) As String
        Dim FullName As Boolean = False
        If Not IsNothing(Arr) _
            AndAlso UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
            ' True makes the lookup match the full name instead of the short name.
            FullName = CType(Arr(0), Boolean)
        End If
        Return GetMTCodeByNameOrFullName(BOS, MTName, FullName)
    End Function

    ''' <summary>
    '''Կոդի կամ նույնականացուիչի համապատասխան նյութի քանակը մնացորդի
    '''Քանակը մնացորդ էլեմենտում նշված աղյուսակի դաշտի տարբերակով:
    ''' </summary>
    ''' <param name="Materials">Մատերիալների կոդեր</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ընթացիկ ամիսը
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as String -  ծածկագրի մնացորդի կարգավորում
    ''' </code></param>
    ''' <returns>Քանակ Մնացորդի դաշտ</returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Public Function MTRemCount(Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim ToDate As Object = Nothing
        Dim SetupCode As String = ""

        ' Only two slots are read here. There is no sum type, and any further values are
        ' ignored.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                ToDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                SetupCode = CType(Arr(1), String)
            End If
        End If

        Dim LastDate As Date = GetLastDate(ToDate)

        Return MTRemainsCount(LastDate, SetupCode, Materials)
    End Function

    ''' <summary>
    '''Խմբերի տվյալ մակարդակի կոդի կամ նույնականացուիչի համապատասխան նյութերի քանակի մնացորդի գումարը
    ''' </summary>
    ''' <param name="MTGroups"></param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ընթացիկ ամիսը
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as String -  ծածկագրի մնացորդի կարգավորում
    ''' </code></param>
    ''' <returns>Քանակ Մնացորդի դաշտ</returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Public Function MTGroupRemCount(MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim ToDate As Object = Nothing
        Dim SetupCode As String = ""

        ' Same two slots as MTRemCount.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                ToDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                SetupCode = CType(Arr(1), String)
            End If
        End If

        Dim LastDate As Date = GetLastDate(ToDate)

        Dim re As Decimal
        For Each MTCode As String In BOS.CS().GetMTCodeByGroups(MTGroups, ",")
            re += MTRemainsCount(LastDate, SetupCode, MTCode)
        Next
        Return re
    End Function
    ''' <summary>
    '''Կոդի կամ նույնականացուիչի համապատասխան նյութի մնացորդի
    '''Գումարը նշված գնային տեսակի կանխիկ գնային աղյուսակի համար սըսփեթներում տեղադրված գյուղի ID-ն (0 – գնման գին, 1 գծային գին…)
    ''' </summary>
    ''' <param name="PriceType">Կանխիկ գնային տեսակի կոդ</param>
    ''' <param name="Materials">Նյութի կոդ</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ընթացիկ ամիսը
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as String -  ծածկագրի մնացորդի կարգավորում
    ''' </code></param>
    ''' <returns>Քանակ * Գին մնացորդները </returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Function MTRemPriceSum(PriceType As String, Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        ' This function has no access modifier. A class member declared that way is Public in
        ' Visual Basic, so it is exposed like the others.
        Dim ToDate As Object = Nothing
        Dim SetupCode As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                ToDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                SetupCode = CType(Arr(1), String)
            End If
        End If

        Dim LastDate As Date = GetLastDate(ToDate)

        ' PriceType is the first parameter here but is passed last to MTRemainsPriceSum; keep
        ' that order if either signature changes.
        Return MTRemainsPriceSum(LastDate, SetupCode, Materials, PriceType)

    End Function


    ''' <summary>
    '''Խմբերի տվյալ մակարդակի կոդի կամ նույնականացուիչի համապատասխան նյութի և նշված գնային տեսակի կանխիկ գնային աղյուսակի համար սըսփեթներում տեղադրված գյուղի ID-ն (0 – գնման գին, 1 գծային գին…)
    '''մնացորդի գումարի գումարը նշված գնային տեսակի կանխիկ գնային աղյուսակի սըսփեթներում տեղադրված գյուղի ID-ն (0 – գնման գին, 1 գծային գին…)
    ''' </summary>
    ''' <param name="PriceType">Կանխիկ գնային տեսակի կոդ</param>
    ''' <param name="MTGroups">Նյութի կոդ</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ընթացիկ ամիսը
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as String -  ծածկագրի մնացորդի կարգավորում
    ''' </code></param>
    ''' <returns>Քանակ * Գին մնացորդները </returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Function MTGroupRemPriceSum(PriceType As String, MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim ToDate As Object = Nothing
        Dim SetupCode As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                ToDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                SetupCode = CType(Arr(1), String)
            End If
        End If

        Dim LastDate As Date = GetLastDate(ToDate)

        Dim re As Decimal
        For Each MTCode As String In BOS.CS().GetMTCodeByGroups(MTGroups, ",")
            ' Same argument order as MTRemPriceSum, with PriceType passed last for each
            ' material code.
            re += MTRemainsPriceSum(LastDate, SetupCode, MTCode, PriceType)
        Next
        Return re
    End Function

    ''' <summary>
    '''Կոդի կամ նույնականացուիչի համապատասխան նյութի Մուտքի գումարը
    '''սկզբնական թվերի մուտքագրման դեպքում սըսփեթի մեջ նշված թվականի
    '''թուղթը կհամարվի մուտքի տող գծի թղթակից թվականի
    '''համապատասխան թղթով: Երբ նշվում է սկզբնական թվե-
    ''' </summary>
    ''' <param name="Materials">Նյութի կոդ</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ըստ թվականի ուղարկվի համակարգ օգտագործելու սկզբնաթիվ
    '''                                       , NULL - սկզբից
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as Date := { = NULL -  ըստ սկզբնաթվի սկզբի նախորդ մնացորդ
    '''                           , = 01.02.2008, ըստ փետրվարի սկզբի տվյալ տարվա մնացորդը},
    '''       Index(2) as String -  փաստաթղթի տեսակ (ANU Menu)
    '''       Index(3) as String -  Արժույթի կոդ
    '''       Index(4) as SummaTypes := { = 0 - Կանխիկ արժեք
    '''                                 , = 1 - Սկզբնաական արժեք}
    ''' </code></param>
    ''' <returns>Ըստ նշված պայմանների Ցույց տալ մուտքի գումարը նյութով</returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Public Function MTTurnInSum(Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim DocType As String = ""
        Dim SetupCode As String = ""
        Dim StSummType As SummaTypes
        ' Slots: 0 start date, 1 end date, 2 document type, 3 passed on as SetupCode, 4 sum
        ' type. Slot 3 is used as the setup code in the call below.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                StartDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                EndDate = CType(Arr(1), Date)
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                DocType = CType(Arr(2), String)
            End If
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then
                SetupCode = CType(Arr(3), String)
            End If
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then
                StSummType = CType(Arr(4), Short)
            End If
        End If
        ' Each bound is resolved on its own, with StartDate or EndDate still Nothing when not
        ' given.
        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)

        ' Every incoming-movement function here passes True as the last argument. Group and
        ' single versions must pass the same value to agree.
        Return MTTurnSum(StSummType, FirstDate, LastDate, DocType, Materials, SetupCode, True)
    End Function


    ''' <summary>
    '''Խմբերի տվյալ մակարդակի կոդի կամ նույնականացուիչի համապատասխան նյութերի մուտքի գումարը
    '''սկզբնական թվերի մուտքագրման դեպքում սըսփեթի մեջ նշված թվականի
    '''թուղթը կհամարվի մուտքի տող գծի թղթակից թվականի
    '''համապատասխան թղթով: Երբ նշվում է սկզբնական թվե-
    ''' </summary>
    ''' <param name="MTGroups">Նյութի կոդ</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ըստ թվականի ուղարկվի համակարգ օգտագործելու սկզբնաթիվ
    '''                                       , NULL - սկզբից
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as Date := { = NULL -  ըստ սկզբնաթվի սկզբի նախորդ մնացորդ
    '''                           , = 01.02.2008, ըստ փետրվարի սկզբի տվյալ տարվա մնացորդը},
    '''       Index(2) as String -  փաստաթղթի տեսակ (ANU Menu)
    '''       Index(3) as String -  Արժույթի կոդ
    '''       Index(4) as SummaTypes := { = 0 - Կանխիկ արժեք
    '''                                 , = 1 - Սկզբնաական արժեք}
    ''' </code></param>
    ''' <returns>Ըստ նշված պայմանների Ցույց տալ մուտքի գումարը նյութերով</returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Public Function MTGroupTurnInSum(MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim DocType As String = ""
        Dim SetupCode As String = ""
        Dim StSummType As SummaTypes
        ' Same five slots as MTTurnInSum, so group and single versions accept identical
        ' arguments.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                StartDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                EndDate = CType(Arr(1), Date)
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                DocType = CType(Arr(2), String)
            End If
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then
                SetupCode = CType(Arr(3), String)
            End If
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then
                StSummType = CType(Arr(4), Short)
            End If
        End If
        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)

        Dim re As Decimal
        ' FirstDate and LastDate are resolved once, so all materials in the groups share one
        ' period. The result for an empty group list is 0.
        For Each MTCode As String In BOS.CS().GetMTCodeByGroups(MTGroups, ",")
            re += MTTurnSum(StSummType, FirstDate, LastDate, DocType, MTCode, SetupCode, True)
        Next
        Return re
    End Function
    ''' <summary>
    '''Կոդի կամ նույնականացուիչի համապատասխան նյութի Մուտքի տեղաշարժը քանակի դաշտի տարբերակով 
    ''' </summary>
    ''' <param name="Materials">Նյութի կոդ</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ըստ թվականի ուղարկվի համակարգ օգտագործելու սկզբնաթիվ
    '''                                       , NULL - սկզբից
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as Date := { = NULL -  ըստ սկզբնաթվի սկզբի նախորդ մնացորդ
    '''                           , = 01.02.2008, ըստ փետրվարի սկզբի տվյալ տարվա մնացորդը},
    '''       Index(2) as String -  փաստաթղթի տեսակ (ANU Menu)
    '''       Index(3) as String -  Արժույթի կոդ
    ''' </code></param>
    ''' <returns>Ըստ նշված պայմանների Ցույց տալ մուտքի տևլաշարժի տարեկան թվի Քանակի դաշտը նյութով</returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Public Function MTTurnInCount(Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim DocType As String = ""
        Dim SetupCode As String = ""
        ' Four slots only: start date, end date, document type, setup code. There is no sum
        ' type, and any fifth value is ignored.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                StartDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                EndDate = CType(Arr(1), Date)
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                DocType = CType(Arr(2), String)
            End If
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then
                SetupCode = CType(Arr(3), String)
            End If
        End If
        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)

        Return MTTurnCount(FirstDate, LastDate, DocType, Materials, SetupCode, True)
    End Function


    ''' <summary>
    '''Խմբերի տվյալ մակարդակի կոդի կամ նույնականացուիչի համապատասխան նյութերի Մուտքի տեղաշարժը քանակի դաշտի տարբերակի գումարը
    ''' </summary>
    ''' <param name="MTGroups">Նյութի կոդ</param>
    ''' <param name="Arr">Պարամետրերի դինամիկ զանգված
    ''' <code>Index(0) as Date := { = NULL -  ըստ թվականի ուղարկվի համակարգ օգտագործելու սկզբնաթիվ
    '''                                       , NULL - սկզբից
    '''            = 01.02.2008 – 2008թ փետրվար ամսվա մնացորդ}, 
    '''       Index(1) as Date := { = NULL -  ըստ սկզբնաթվի սկզբի նախորդ մնացորդ
    '''                           , = 01.02.2008, ըստ փետրվարի սկզբի տվյալ տարվա մնացորդը},
    '''       Index(2) as String -  փաստաթղթի տեսակ (ANU Menu)
    '''       Index(3) as String -  Արժույթի կոդ
    ''' </code></param>
    ''' <returns>Ըստ նշված պայմանների Ցույց տալ մուտքի տևլաշարժի տարեկան թվի Քանակի դաշտը նյութով</returns>
    ''' <remarks>Առանձին մնացած արժեքների համար պետք նշել Nothing</remarks>
    Public Function MTGroupTurnInCount(MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim DocType As String = ""
        Dim SetupCode As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then
                StartDate = CType(Arr(0), Date)
            End If
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then
                EndDate = CType(Arr(1), Date)
            End If
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then
                DocType = CType(Arr(2), String)
            End If
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then
                SetupCode = CType(Arr(3), String)
            End If
        End If
        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)

        Dim re As Decimal
        ' Quantities are summed per material code in Decimal. A code returned twice is added
        ' twice.
        For Each MTCode As String In BOS.CS().GetMTCodeByGroups(MTGroups, ",")
            re += MTTurnCount(FirstDate, LastDate, DocType, MTCode, SetupCode, True)
        Next
        Return re
    End Function
#End Region

#End Region

End Class

' Computes partner figures for formulas: closing balances filtered by one or two analytic codes,
' and debit or credit turnovers over a date range. Each public function unpacks its optional
' positional ParamArray arguments over defaults, resolves dates and forwards to one of two private
' workers, with flags that choose national versus transaction currency and debit versus credit
' side. PartnersAnalyticsRemains expands a non-leaf account into leaf accounts, totals each
' partner's balance across them, splits that net balance into debit and credit parts and adds the
' chosen part. PartnersTurnOvers builds its partner codes from a list or from groups and adds each
' partner's chosen turnover. Remainder functions called with IsCallingFromPattern set and no date
' use the shared mCurrentDate instead of GetLastDate.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Partial Public Class FormulaEngine

#Region "Դրամական արտահատություններ /PE/ Պատվիրատուների դասդիմումների մնացորդ /PartRemDbByAn1//PartRemDbByAn2//PartRemCrByAn1//PartRemCrByAn2//Partners/"

    ''' <summary>
    ''' Debit balance in national currency, filtered by Analytic1. The optional trailing
    ''' arguments are, in order: Analytic2, account code, date, currency code. A Nothing entry
    ''' keeps its default, so a middle argument can be skipped. A date that CDate cannot convert
    ''' throws InvalidCastException. The Decimal result is returned as Double and marshaled to
    ''' COM as R8.
    ''' </summary>
    Public Function PartRemDbByAn1(ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        ' Defaults for absent or Nothing arguments; an empty Synt makes the worker read all of the
        ' partner's remainder rows, and an empty Valuta is still passed on as CurrCode.
        Dim Analytic2 As String = ""
        Dim RemDate As Object = Nothing
        Dim Synt As String = ""
        Dim Valuta As String = ""

        ' A ParamArray given no extra arguments arrives as an empty array with UBound -1, so every
        ' guard below fails and all defaults stay; the IsNothing test matters only when Nothing is
        ' passed for the whole array.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Analytic2 = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then Synt = CType(Arr(1), String)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then RemDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then Valuta = CType(Arr(3), String)
        End If

        Dim LastDate As Date
        ' Only an omitted date falls back to mCurrentDate, and only while IsCallingFromPattern is
        ' set; an explicit date, or any call outside a pattern, goes through GetLastDate, which
        ' then receives Nothing when no date was given.
        If IsCallingFromPattern AndAlso IsNothing(RemDate) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(RemDate)
        End If
        ' Both flags True: the national-currency net balance of each partner is split and its
        ' debit part summed, while Valuta is still forwarded as the currency filter.
        Return PartnersAnalyticsRemains(IsNCC:=True, IsDebit:=True, Partners:=Partners, Analytic1:=Analytic1, Analytic2:=Analytic2, RemDate:=LastDate, SyntAccount:=Synt, CurrCode:=Valuta)
    End Function

    ''' <summary>
    ''' Same as PartRemDbByAn1 with the analytic roles swapped: the fixed argument filters
    ''' Analytic2, the first optional one becomes Analytic1, and the rest keep the order account
    ''' code, date, currency code.
    ''' </summary>
    Public Function PartRemDbByAn2(ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim Analytic1 As String = ""
        Dim RemDate As Object = Nothing
        Dim Synt As String = ""
        Dim Valuta As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Analytic1 = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then Synt = CType(Arr(1), String)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then RemDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then Valuta = CType(Arr(3), String)
        End If

        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(RemDate) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(RemDate)
        End If
        ' Same flags as PartRemDbByAn1, so both return a national-currency debit balance and
        ' differ only in which analytic is fixed.
        Return PartnersAnalyticsRemains(IsNCC:=True, IsDebit:=True, Partners:=Partners, Analytic1:=Analytic1, Analytic2:=Analytic2, RemDate:=LastDate, SyntAccount:=Synt, CurrCode:=Valuta)
    End Function

    ''' <summary>
    ''' The currency is a fixed first parameter, so only three optional entries remain: Analytic2,
    ''' account code, date. IsNCC False makes the worker split the transaction-currency sum and
    ''' IsDebit False keeps its credit part.
    ''' </summary>
    Public Function CurPartRemCrByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim Analytic2 As String = ""
        Dim RemDate As Object = Nothing
        Dim Synt As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Analytic2 = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then Synt = CType(Arr(1), String)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then RemDate = CDate(Arr(2))
        End If

        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(RemDate) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(RemDate)
        End If
        Return PartnersAnalyticsRemains(IsNCC:=False, IsDebit:=False, Partners:=Partners, Analytic1:=Analytic1, Analytic2:=Analytic2, RemDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode)
    End Function

    ''' <summary>
    ''' Transaction-currency credit balance filtered by Analytic2; the optional arguments are
    ''' Analytic1, account code, date.
    ''' </summary>
    Public Function CurPartRemCrByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim Analytic1 As String = ""
        Dim RemDate As Object = Nothing
        Dim Synt As String = ""
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Analytic1 = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then Synt = CType(Arr(1), String)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then RemDate = CDate(Arr(2))
        End If

        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(RemDate) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(RemDate)
        End If
        Return PartnersAnalyticsRemains(IsNCC:=False, IsDebit:=False, Partners:=Partners, Analytic1:=Analytic1, Analytic2:=Analytic2, RemDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode)
    End Function

    ''' <summary>
    ''' Debit counterpart of CurPartRemCrByAn1 with the same arguments; IsDebit True keeps the debit
    ''' part of each partner's split balance.
    ''' </summary>
    Public Function CurPartRemDbByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim Analytic2 As String = ""
        Dim RemDate As Object = Nothing
        Dim Synt As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Analytic2 = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then Synt = CType(Arr(1), String)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then RemDate = CDate(Arr(2))
        End If

        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(RemDate) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(RemDate)
        End If
        Return PartnersAnalyticsRemains(IsNCC:=False, IsDebit:=True, Partners:=Partners, Analytic1:=Analytic1, Analytic2:=Analytic2, RemDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode)
    End Function

    ''' <summary>
    ''' Debit counterpart of CurPartRemCrByAn2, with Analytic1 as the first optional argument.
    ''' </summary>
    Public Function CurPartRemDbByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim Analytic1 As String = ""
        Dim RemDate As Object = Nothing
        Dim Synt As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Analytic1 = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then Synt = CType(Arr(1), String)
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then RemDate = CDate(Arr(2))
        End If

        Dim LastDate As Date
        If IsCallingFromPattern AndAlso IsNothing(RemDate) Then
            LastDate = mCurrentDate
        Else
            LastDate = GetLastDate(RemDate)
        End If

        Return PartnersAnalyticsRemains(IsNCC:=False, IsDebit:=True, Partners:=Partners, Analytic1:=Analytic1, Analytic2:=Analytic2, RemDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode)
    End Function

    'Պատվիրատուների անալիտիկների մնացորդը, գործարքի արժույթով՝ ՊԲԳԱ-ի կամ ՊԲԃԱ-ի դեպքում
    'Isnco – ՆԿԿ-ի ցույց տալու կարգաբերումը,
    'IsDebit – դեբետի կամ կրեդիտի ցույց տալու կարգաբերումը,
    'Partners – պատվիրատուի կոդը,
    'Analytic1,Analytic2 - անալիտիկայի կոդերը կարող են գտնվել որոշակի բազմահատվածի տրված կոդի մեջ,
    'synt – նույսական հաշվի հաշվեկշռային հաշվի կոդը,
    'RemDate – ամսաթիվը և կարող է անհայտ փոփոխական լինել, որը ներառում է ժամանակաընթացքը, որի արդյունքում կարող է օգտագործված լինել հաշվետու ժամանակահատվածի սահմաններից դուրս մնացորդի բացահայտումը, որի դեպքում կազմակերպվում է գրանցումների նախագիծ, այսինքն բանաձևի փոփոխական կարող է անհայտ լինել, սակայն հաշվարկի արդյունքը կարող է այն դեպքում միայն որոշվել, երբ այն արդեն DateValue  տեսքի պատճենով ներառված կլինի մոդելի մեջ’,
    'CurrCode - արժույթի կոդը,
    Private Function PartnersAnalyticsRemains(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal Partners As String, ByVal Analytic1 As String, ByVal Analytic2 As String, ByVal RemDate As Date, ByVal SyntAccount As String, ByVal CurrCode As String) As Decimal
        ' Scratch receiver: each GetRemByPartAndAnalytics call in a loop writes its two outputs
        ' here, and they are then added into the per-partner sums.
        Dim Remains As New RemainsCurrAndNCC
        Dim Debit As Decimal = 0
        Dim Credit As Decimal = 0
        Dim Total As Decimal = 0
        ' Stays Nothing unless SyntAccount names an existing non-leaf account; whether it is
        ' Nothing picks the branch inside the partner loop.
        Dim Accounts As ReadOnlyCollection(Of AccountsCacheRow) = Nothing
        Dim SumCurr, SumNCC As Decimal
        Dim Account As AccountsCacheRow

        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            Account = BOS.Cache.Accounts().GetAccountByCode(SyntAccount, True)
            If Account IsNot Nothing Then
                ' A non-leaf account is replaced by the leaf accounts GetList returns for it and
                ' CurrCode; a leaf account leaves Accounts as Nothing and is queried directly in
                ' the loop.
                If Not Account.Leaf Then
                    Accounts = BOS.Cache.Accounts().GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                End If
            Else
                ' An account code that is given but not found ends the call with 0 before any
                ' partner is read; it is not ignored.
                Return Total
            End If
        End If

        ' Only the whole list is trimmed before splitting on commas, so each code is looked up
        ' exactly as written between commas: "P1,P2" gives P1 and P2, while "P1, P2" gives P1 and
        ' " P2".
        For Each PartCode As String In Split(Partners.Trim(), ",")
            Dim Partner As PartnersCacheRow = BOS.Cache.Partners().GetPartnerByCode(PartCode, True)
            ' Codes with no cached partner are skipped and add nothing.
            If Partner IsNot Nothing Then
                ' Sums restart for every partner because each partner's net balance is split on
                ' its own below.
                SumCurr = 0
                SumNCC = 0
                If String.IsNullOrWhiteSpace(SyntAccount) Then
                    ' With no account code the rows are fetched for CurrCode, but each query then
                    ' uses the row's own AccCode and CurrCode.
                    Dim RemRows As List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode) = BOS.CS().GetPartnerRemainsRows(Partner.PartID, CurrCode)
                    For Each RemRow As ListOfSelectedSyntheticAccAndPartnerAndCurrCode In RemRows
                        BOS.CS().GetRemByPartAndAnalytics(RemRow.AccCode, Partner.PartID, Analytic1, Analytic2, RemRow.CurrCode, RemDate, Remains.RemainCurr, Remains.RemainNCC)
                        SumCurr = Decimal.Add(SumCurr, Remains.RemainCurr)
                        SumNCC = Decimal.Add(SumNCC, Remains.RemainNCC)
                    Next
                ElseIf Accounts Is Nothing Then
                    ' Leaf account given: a single query writes straight into SumCurr and SumNCC,
                    ' so nothing is accumulated.
                    BOS.CS().GetRemByPartAndAnalytics(SyntAccount, Partner.PartID, Analytic1, Analytic2, CurrCode, RemDate, SumCurr, SumNCC)
                Else
                    For Each LeafAccount As AccountsCacheRow In Accounts
                        BOS.CS().GetRemByPartAndAnalytics(LeafAccount.Acc, Partner.PartID, Analytic1, Analytic2, CurrCode, RemDate, Remains.RemainCurr, Remains.RemainNCC)
                        SumCurr = Decimal.Add(SumCurr, Remains.RemainCurr)
                        SumNCC = Decimal.Add(SumNCC, Remains.RemainNCC)
                    Next
                End If
                ' IsNCC chooses which currency sum is split; the other sum is computed but not
                ' used.
                If IsNCC Then
                    BOS.CS().SplitRem(SumNCC, Debit, Credit, "3")
                Else
                    BOS.CS().SplitRem(SumCurr, Debit, Credit, "3")
                End If
                ' Since the split happens per partner before adding, opposing balances of
                ' different partners are not netted against each other; each partner adds only the
                ' chosen side of its own split.
                If IsDebit Then
                    Total = Decimal.Add(Total, Debit)
                Else
                    Total = Decimal.Add(Total, Credit)
                End If
            End If
        Next
        ' Stays 0 when no listed code matches a cached partner.
        Return Total
    End Function

    ''' <summary>
    ''' National-currency credit turnover for listed partners; the optional order is account code,
    ''' start date, end date, currency code, with the account first, unlike the remainder functions.
    ''' </summary>
    Public Function TurnCrAn(ByVal Partners As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim Synt As String = ""
        Dim Valuta As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Synt = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then StartDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then EndDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then Valuta = CType(Arr(3), String)
        End If

        ' Turnover ranges do not use mCurrentDate: both ends go through GetStartDate and
        ' GetLastDate, which receive Nothing for omitted dates.
        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)
        ' PartnerGroups is empty, so the worker builds its codes from Partners alone; a blank
        ' Partners yields 0.
        Return PartnersTurnOvers(IsNCC:=True, IsDebit:=False, Partners:=Partners, StartDate:=FirstDate, EndDate:=LastDate, SyntAccount:=Synt, CurrCode:=Valuta, PartnerGroups:="")
    End Function

    ''' <summary>
    ''' Debit twin of TurnCrAn with the same argument order.
    ''' </summary>
    Public Function TurnDbAn(ByVal Partners As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim Synt As String = ""
        Dim Valuta As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Synt = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then StartDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then EndDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then Valuta = CType(Arr(3), String)
        End If

        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)
        Return PartnersTurnOvers(IsNCC:=True, IsDebit:=True, Partners:=Partners, StartDate:=FirstDate, EndDate:=LastDate, SyntAccount:=Synt, CurrCode:=Valuta, PartnerGroups:="")
    End Function

    ''' <summary>
    ''' Transaction-currency credit turnover: the currency is a fixed first argument and the
    ''' optional list is account code, start date, end date.
    ''' </summary>
    Public Function CurTurnCrAn(ByVal CurrCode As String, ByVal Partners As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim Synt As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Synt = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then StartDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then EndDate = CDate(Arr(2))
        End If

        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)
        Return PartnersTurnOvers(IsNCC:=False, IsDebit:=False, Partners:=Partners, StartDate:=FirstDate, EndDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode, PartnerGroups:="")
    End Function

    ''' <summary>
    ''' Debit twin of CurTurnCrAn with the same argument order.
    ''' </summary>
    Public Function CurTurnDbAn(ByVal CurrCode As String, ByVal Partners As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim Synt As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Synt = CType(Arr(0), String)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then StartDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then EndDate = CDate(Arr(2))
        End If

        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)
        Return PartnersTurnOvers(IsNCC:=False, IsDebit:=True, Partners:=Partners, StartDate:=FirstDate, EndDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode, PartnerGroups:="")
    End Function

    ''' <summary>
    ''' Group variant: partners come from PartnerGroups, and the optional order changes to start
    ''' date, end date, account code.
    ''' </summary>
    Public Function CurTurnCrByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim Synt As String = ""

        If Not IsNothing(Arr) Then
            ' Here a value in the first slot that CDate cannot convert throws before the account
            ' code is read.
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CDate(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then EndDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then Synt = CType(Arr(2), String)
        End If

        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)
        ' Partners is passed empty so the worker takes the group branch; an empty PartnerGroups
        ' then leaves no codes and the result is 0.
        Return PartnersTurnOvers(IsNCC:=False, IsDebit:=False, Partners:="", StartDate:=FirstDate, EndDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode, PartnerGroups:=PartnerGroups)
    End Function

    ''' <summary>
    ''' Debit twin of CurTurnCrByAnGroup with the same argument order.
    ''' </summary>
    Public Function CurTurnDbByAnGroup(ByVal CurrCode As String, ByVal PartnerGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim Synt As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CDate(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then EndDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then Synt = CType(Arr(2), String)
        End If

        Dim FirstDate As Date = GetStartDate(StartDate)
        Dim LastDate As Date = GetLastDate(EndDate)
        Return PartnersTurnOvers(IsNCC:=False, IsDebit:=True, Partners:="", StartDate:=FirstDate, EndDate:=LastDate, SyntAccount:=Synt, CurrCode:=CurrCode, PartnerGroups:=PartnerGroups)
    End Function

    ''' <summary>
    ''' Unlike PartnersAnalyticsRemains, turnovers are added as returned with no per-partner split,
    ''' and partner codes are not checked against the partner cache here.
    ''' </summary>
    Private Function PartnersTurnOvers(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal Partners As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal SyntAccount As String, ByVal CurrCode As String, ByVal PartnerGroups As String) As Decimal
        Dim TurnOvers As TurnOversCurrAndNCC
        Dim Turn As Decimal = 0
        Dim Total As Decimal = 0
        Dim Accounts As ReadOnlyCollection(Of AccountsCacheRow) = Nothing
        Dim PartCodes As List(Of String)

        ' Same account resolution as the remainder worker: an unknown code returns 0 at once, and
        ' a non-leaf code is expanded into leaf accounts for CurrCode.
        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            Dim Account As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(SyntAccount, True)
            If Account IsNot Nothing Then
                If Not Account.Leaf Then
                    Accounts = BOS.Cache.Accounts().GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                End If
            Else
                Return Total
            End If
        End If

        PartCodes = New List(Of String)
        ' Exactly one of Partners and PartnerGroups must be non-blank; when both are filled or
        ' both blank, PartCodes stays empty and the total stays 0.
        If String.IsNullOrWhiteSpace(PartnerGroups) AndAlso Not String.IsNullOrWhiteSpace(Partners) Then
            For Each PartCode As String In Split(Partners.Trim(), ",")
                PartCodes.Add(PartCode)
            Next
        ElseIf String.IsNullOrWhiteSpace(Partners) AndAlso Not String.IsNullOrWhiteSpace(PartnerGroups) Then
            ' The empty list is replaced by whatever GetPartnerCodeByGroups returns for the
            ' comma-separated groups.
            PartCodes = BOS.CS().GetPartnerCodeByGroups(PartnerGroups, ",")
        End If

        For Each PartCode As String In PartCodes
            ' The helper gets both the account code and the expanded leaf list, Nothing for a leaf
            ' or blank account, and returns all four turnover figures; the two flags then pick
            ' one.
            TurnOvers = GetPartnerTurnOversBySyntAccounts(PartCode, StartDate, EndDate, SyntAccount, CurrCode, Accounts)
            If IsNCC Then
                If IsDebit Then
                    Turn = TurnOvers.DebitTurnNCC
                Else
                    Turn = TurnOvers.CreditTurnNCC
                End If
            ElseIf IsDebit Then
                Turn = TurnOvers.DebitTurnCurr
            Else
                Turn = TurnOvers.CreditTurnCurr
            End If
            ' Example: codes P1 and P2 with national-currency debit turnovers of 150 and 50 give a
            ' TurnDbAn result of 200.
            Total = Decimal.Add(Total, Turn)
        Next
        Return Total
    End Function

#End Region

End Class

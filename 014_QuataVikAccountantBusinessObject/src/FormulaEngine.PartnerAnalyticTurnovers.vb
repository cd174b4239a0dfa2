' Computes partner turnovers and remains filtered by analytics, as formula functions that return
' Double. Each public function reads its optional arguments by position from a ParamArray and
' turns the optional dates into a period through GetStartDate and GetLastDate. It then hands
' everything to a shared private worker, choosing the national-currency or currency figure and
' debit or credit through two Boolean flags. PartnersAnalyticsTurnOvers looks up the account in
' BOS.Cache.Accounts, resolves each comma-separated partner code through BOS.Cache.Partners, asks
' BOS.CS for turnovers per account and sums the chosen figure across partners. The two remains
' functions instead send their values to PartnersAnalyticsRemains, with an end date only.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.GE.GeneralExecutive
Imports QuataVik.Accountant.BusinessObjects.BackOffice
Imports QuataVik.Accountant.BusinessObjects.Enums
Imports System.DateTime
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Partial Public Class FormulaEngine

#Region "Partners Analytics Turnovers & Remains in CurrCode & Nominal"

    ''' <summary>
    ''' Credit turnover in the national currency. Optional arguments by position are account,
    ''' currency code, start date, end date and sort expression. The Decimal total is widened to
    ''' Double and reaches COM callers as a Double (R8).
    ''' </summary>
    Public Function PartTurnCrByAn1(ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        ' These are the defaults used when a position is absent or Nothing; StartDate and EndDate
        ' are Object so that Nothing can stand for "no date given".
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim CurrCode As String = ""
        Dim SortExpr As String = ""

        ' A ParamArray with no values passed arrives as an empty array whose UBound is -1, so
        ' every guard below fails and all defaults stay; an explicit Nothing in any position also
        ' keeps that default, which lets a caller skip a middle argument.
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then CurrCode = CStr(Arr(1))
            ' CDate throws InvalidCastException when a date position holds a value that cannot
            ' convert to a date.
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SortExpr = CStr(Arr(4))
        End If

        ' GetStartDate and GetLastDate receive Nothing when no date was given, so the default
        ' period comes from them.
        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        ' The flags True, False make the worker return the national-currency credit figure.
        Return PartnersAnalyticsTurnOvers(True, False, Partners, Analytic1, SyntAccount, BeginPeriod, EndPeriod, CurrCode, SortExpr)
    End Function

    ''' <summary>
    ''' Same optional positions and national-currency credit flags as PartTurnCrByAn1, but the
    ''' analytic value given here travels in the worker's Analytic2 slot.
    ''' </summary>
    Public Function PartTurnCrByAn2(ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim CurrCode As String = ""
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then CurrCode = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SortExpr = CStr(Arr(4))
        End If

        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        Return PartnersAnalyticsTurnOvers(True, False, Partners, SyntAccount, Analytic2, BeginPeriod, EndPeriod, CurrCode, SortExpr)
    End Function

    ''' <summary>
    ''' Debit counterpart of PartTurnCrByAn1: same optional positions, with IsDebit True so that the
    ''' worker returns the national-currency debit turnover.
    ''' </summary>
    Public Function PartTurnDbByAn1(ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim CurrCode As String = ""
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then CurrCode = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SortExpr = CStr(Arr(4))
        End If

        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        Return PartnersAnalyticsTurnOvers(True, True, Partners, Analytic1, SyntAccount, BeginPeriod, EndPeriod, CurrCode, SortExpr)
    End Function

    ''' <summary>
    ''' Debit counterpart of PartTurnCrByAn2, passing its analytic value in the Analytic2 slot with
    ''' IsDebit True.
    ''' </summary>
    Public Function PartTurnDbByAn2(ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim CurrCode As String = ""
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then CurrCode = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SortExpr = CStr(Arr(4))
        End If

        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        Return PartnersAnalyticsTurnOvers(True, True, Partners, SyntAccount, Analytic2, BeginPeriod, EndPeriod, CurrCode, SortExpr)
    End Function

    ''' <summary>
    ''' Currency variant: the currency code is a required leading argument, and the optional
    ''' positions are account, sort expression, start date and end date.
    ''' </summary>
    Public Function CurPartTurnCrByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            ' Position 1 holds the sort expression here, not the currency code as in
            ' PartTurnCrByAn1, so a call moved between the two families needs its arguments
            ' reordered.
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then SortExpr = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
        End If

        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        ' IsNCC False makes the worker return the currency credit turnover; CurrCode goes in the
        ' worker's CurrCode slot.
        Return PartnersAnalyticsTurnOvers(False, False, Partners, Analytic1, SyntAccount, BeginPeriod, EndPeriod, SortExpr, CurrCode)
    End Function

    ''' <summary>
    ''' Same as CurPartTurnCrByAn1, with the analytic value in the worker's Analytic2 slot.
    ''' </summary>
    Public Function CurPartTurnCrByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then SortExpr = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
        End If

        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        Return PartnersAnalyticsTurnOvers(False, False, Partners, SyntAccount, Analytic2, BeginPeriod, EndPeriod, SortExpr, CurrCode)
    End Function

    ''' <summary>
    ''' Currency debit turnover: same argument order as CurPartTurnCrByAn1, with IsDebit True.
    ''' </summary>
    Public Function CurPartTurnDbByAn1(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then SortExpr = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
        End If

        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        Return PartnersAnalyticsTurnOvers(False, True, Partners, Analytic1, SyntAccount, BeginPeriod, EndPeriod, SortExpr, CurrCode)
    End Function

    ''' <summary>
    ''' Currency debit turnover with the analytic value in the worker's Analytic2 slot.
    ''' </summary>
    Public Function CurPartTurnDbByAn2(ByVal CurrCode As String, ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim StartDate As Object = Nothing
        Dim EndDate As Object = Nothing
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then SortExpr = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then StartDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then EndDate = CDate(Arr(3))
        End If

        Dim BeginPeriod As DateTime = GetStartDate(StartDate)
        Dim EndPeriod As DateTime = GetLastDate(EndDate)

        Return PartnersAnalyticsTurnOvers(False, True, Partners, SyntAccount, Analytic2, BeginPeriod, EndPeriod, SortExpr, CurrCode)
    End Function

    ''' <summary>
    ''' Sums, over every partner code found in the cache, one of four turnovers for the period:
    ''' debit or credit, in national currency (IsNCC True) or in currency. Partners must not be
    ''' Nothing, because Trim is called on it directly; an account code that is not in the cache
    ''' ends the call with 0 before any partner is read.
    ''' </summary>
    Private Function PartnersAnalyticsTurnOvers(ByVal IsNCC As Boolean, ByVal IsDebit As Boolean, ByVal Partners As String, ByVal Analytic1 As String, ByVal Analytic2 As String, ByVal StartDate As DateTime,
                                                ByVal EndDate As DateTime, ByVal SyntAccount As String, ByVal CurrCode As String) As Decimal
        ' This holder's four members are read back right after each GetTurnByPartnerAndAnalytics
        ' call in the loops and added to the per-partner sums; one instance serves every partner
        ' and account.
        Dim TurnOversCurrAndNCC As New TurnOversCurrAndNCC
        Dim ResTurnOver As Decimal = 0
        Dim Total As Decimal = 0
        ' Stays Nothing for a blank or leaf account; it is filled only for a non-leaf account, and
        ' the list is then shared by all partners.
        Dim AccountsCol As ReadOnlyCollection(Of AccountsCacheRow) = Nothing

        ' A blank SyntAccount means no account filter: turnovers are then gathered per account
        ' from each partner's remains rows further down.
        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            Dim Acc As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(SyntAccount, True)
            If Not IsNothing(Acc) Then
                If Not Acc.Leaf Then
                    ' A non-leaf account is expanded once into the leaf accounts listed under it
                    ' for CurrCode, so the turnovers below are read from leaves and summed.
                    AccountsCol = BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, SyntAccount, CurrCode, False, True)
                End If
            Else
                ' The account code is not in the cache, so 0 is returned without looking at any
                ' partner.
                Return Total
            End If
        End If
        ' Only the whole string is trimmed, so for "P1, P2" the second code is looked up as " P2",
        ' keeping its space; an empty string yields one empty code.
        Dim PartArr() As String = Split(Partners.Trim, ",")
        For Each PartCode As String In PartArr
            Dim PartRow As PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(PartCode, True)
            ' Codes the cache does not know are skipped and add nothing, while a code listed twice
            ' is counted twice.
            If Not IsNothing(PartRow) Then
                ' The per-partner sums restart at zero for each partner, so one partner's figures
                ' never carry into the next.
                Dim DebitTurn As Decimal = 0
                Dim CreditTurn As Decimal = 0
                Dim DebitTurnCurr As Decimal = 0
                Dim CreditTurnCurr As Decimal = 0
                If String.IsNullOrWhiteSpace(SyntAccount) Then
                    ' Each remains row pairs an account with a currency; the row's own CurrCode,
                    ' not the parameter, is passed to the turnover call.
                    Dim BalRows As List(Of ListOfSelectedSyntheticAccAndPartnerAndCurrCode) = BOS.CS.GetPartnerRemainsRows(PartRow.PartID, CurrCode)
                    For Each Row As ListOfSelectedSyntheticAccAndPartnerAndCurrCode In BalRows
                        With BOS.CS
                            .GetTurnByPartnerAndAnalytics(Row.AccCode, PartRow.PartID, Analytic1, Analytic2, Row.CurrCode, StartDate, EndDate, TurnOversCurrAndNCC.DebitTurnCurr, TurnOversCurrAndNCC.CreditTurnCurr, TurnOversCurrAndNCC.DebitTurnNCC, TurnOversCurrAndNCC.CreditTurnNCC)
                            DebitTurnCurr = DebitTurnCurr + TurnOversCurrAndNCC.DebitTurnCurr
                            DebitTurn = DebitTurn + TurnOversCurrAndNCC.DebitTurnNCC
                            CreditTurnCurr = CreditTurnCurr + TurnOversCurrAndNCC.CreditTurnCurr
                            CreditTurn = CreditTurn + TurnOversCurrAndNCC.CreditTurnNCC
                        End With
                    Next
                Else
                    If IsNothing(AccountsCol) Then
                        ' Leaf account: a single call writes the four turnovers straight into the
                        ' per-partner variables, with no summing.
                        BOS.CS.GetTurnByPartnerAndAnalytics(SyntAccount, PartRow.PartID, Analytic1, Analytic2, CurrCode, StartDate, EndDate, DebitTurnCurr, CreditTurnCurr, DebitTurn, CreditTurn)
                    Else
                        ' Non-leaf account: each leaf's turnovers are added, e.g. leaves with
                        ' national-currency credit 40 and 60 give CreditTurn 100 for this partner.
                        For Each AccRow As AccountsCacheRow In AccountsCol
                            With BOS.CS
                                .GetTurnByPartnerAndAnalytics(AccRow.Acc, PartRow.PartID, Analytic1, Analytic2, CurrCode, StartDate, EndDate, TurnOversCurrAndNCC.DebitTurnCurr, TurnOversCurrAndNCC.CreditTurnCurr, TurnOversCurrAndNCC.DebitTurnNCC, TurnOversCurrAndNCC.CreditTurnNCC)
                                DebitTurnCurr = DebitTurnCurr + TurnOversCurrAndNCC.DebitTurnCurr
                                DebitTurn = DebitTurn + TurnOversCurrAndNCC.DebitTurnNCC
                                CreditTurnCurr = CreditTurnCurr + TurnOversCurrAndNCC.CreditTurnCurr
                                CreditTurn = CreditTurn + TurnOversCurrAndNCC.CreditTurnNCC
                            End With
                        Next
                    End If
                End If
                ' The flags pick exactly one of the four per-partner figures; the other three are
                ' gathered but not used.
                If IsNCC Then
                    If IsDebit Then
                        ResTurnOver = DebitTurn
                    Else
                        ResTurnOver = CreditTurn
                    End If
                Else
                    If IsDebit Then
                        ResTurnOver = DebitTurnCurr
                    Else
                        ResTurnOver = CreditTurnCurr
                    End If
                End If
                ' Worked example: partners P1 and P2 with national-currency credit 100 and 50,
                ' under flags True, False, give a Total of 150.
                Total = Total + ResTurnOver
            End If
        Next
        ' Returned as Decimal; the public wrappers widen it to Double.
        Return Total
    End Function

    ''' <summary>
    ''' Credit remains by the first analytic as of a single date: the optional positions are
    ''' account, currency code, end date and sort expression, with no start date.
    ''' </summary>
    Public Function PartRemCrByAn1(ByVal Partners As String, ByVal Analytic1 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim EndDate As Object = Nothing
        Dim CurrCode As String = ""
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then CurrCode = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then EndDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then SortExpr = CStr(Arr(3))
        End If

        ' When IsCallingFromPattern is set and no end date was passed, the remains are taken at
        ' mCurrentDate; otherwise GetLastDate decides. The If operator evaluates only the chosen
        ' branch, so GetLastDate is not called in the first case.
        Dim EndPeriod As DateTime = If(IsCallingFromPattern AndAlso IsNothing(EndDate), mCurrentDate, GetLastDate(EndDate))

        ' Uses the same leading True, False pair as PartTurnCrByAn1, here handed to
        ' PartnersAnalyticsRemains.
        Return PartnersAnalyticsRemains(True, False, Partners, Analytic1, SyntAccount, EndPeriod, CurrCode, SortExpr)
    End Function

    ''' <summary>
    ''' Same as PartRemCrByAn1, but the analytic value goes to PartnersAnalyticsRemains as the fifth
    ''' argument rather than the fourth.
    ''' </summary>
    Public Function PartRemCrByAn2(ByVal Partners As String, ByVal Analytic2 As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim SyntAccount As String = ""
        Dim EndDate As Object = Nothing
        Dim CurrCode As String = ""
        Dim SortExpr As String = ""

        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then SyntAccount = CStr(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then CurrCode = CStr(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then EndDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then SortExpr = CStr(Arr(3))
        End If

        ' Same end-date rule as in PartRemCrByAn1.
        Dim EndPeriod As DateTime = If(IsCallingFromPattern AndAlso IsNothing(EndDate), mCurrentDate, GetLastDate(EndDate))

        Return PartnersAnalyticsRemains(True, False, Partners, SyntAccount, Analytic2, EndPeriod, CurrCode, SortExpr)
    End Function


#End Region

End Class

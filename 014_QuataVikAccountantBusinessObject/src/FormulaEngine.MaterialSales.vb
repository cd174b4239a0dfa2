' Implements material sales, stock-balance, stock-value and turnover formulas for the formula
' engine. The public sales functions take optional trailing arguments, normalise the period
' through GetStartDate and GetLastDate, and sum as Decimal before returning a Double. The private
' helpers split comma-separated storage, material and account lists and add up one lookup per
' combination. The per-material lookups all share DictForPreventDoubleCalcMTRemTurn as a cache.
' Each kind of lookup uses its own key prefix, so balance counts, balance sums and prices never
' collide in that cache.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Records
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
#Region "Imports for Flee"
Imports Ciloci.Flee
Imports Ciloci.Flee.CalcEngine
Imports Ciloci.Flee.Util
Imports System.Math
#End Region
Imports System.Runtime.InteropServices

Partial Public Class FormulaEngine

#Region "IFormulaEngine Members"


    ''' <summary>
    ''' Optional arguments come in the order Partner, start date, last date, PrGroup, SummaType, so
    ''' the partner is first here but third in the other sales functions. A missing or Nothing
    ''' argument keeps its default: an empty string, a Nothing date, or the enum's zero value for
    ''' SummaType. A non-date value in a date slot makes CDate throw. The result is marshalled as an
    ''' 8-byte real.
    ''' </summary>
    Public Function MTCostSaleSumByPartner(ByVal Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim LastDate As Object = Nothing
        Dim Partner As String = ""
        Dim PrGroup As String = ""
        Dim SummaType As CommonConst.SummaTypes
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then Partner = Arr(0)
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then StartDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then LastDate = CDate(Arr(2))
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then PrGroup = Arr(3)
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SummaType = CType(Arr(4), CommonConst.SummaTypes)
        End If
        Dim StartDateD As Date = GetStartDate(StartDate)
        Dim LastDateD As Date = GetLastDate(LastDate)
        ' The empty string sits between PrGroup and Partner in GetMTCostSaleSumByPartner's
        ' parameter list. Materials is passed through whole, not split here.
        Return Convert.ToDouble(GetMTCostSaleSumByPartner(SummaType, Materials, StartDateD, LastDateD, PrGroup, "", Partner))
    End Function

    ''' <summary>
    ''' Optional arguments come in the order start date, last date, Partner, PrGroup, SummaType,
    ''' with the same defaults as the other sales functions. bGetQty is forwarded to GetMTSaleSum
    ''' for each material.
    ''' </summary>
    Public Function MTGroupSaleSum(ByVal bGetQty As Boolean, ByVal MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim LastDate As Object = Nothing
        Dim Partner As String = ""
        Dim PrGroup As String = ""
        Dim SummaType As CommonConst.SummaTypes
        Dim Sum As Decimal = 0
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CDate(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then Partner = Arr(2)
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then PrGroup = Arr(3)
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SummaType = CType(Arr(4), CommonConst.SummaTypes)
        End If
        Dim StartDateD As Date = GetStartDate(StartDate)
        Dim LastDateD As Date = GetLastDate(LastDate)

        Dim strMTs As List(Of String)
        ' The group string is expanded into material codes with a comma as separator. Each code is
        ' then summed separately, so a group of codes A and B gives GetMTSaleSum(A) +
        ' GetMTSaleSum(B).
        strMTs = BOS.CS().GetMTCodeByGroups(MTGroups, ",")
        For Each mt In strMTs
            ' PrGroup goes in the last slot with an empty string before it.
            ' MTGroupSaleSumByPRGroup uses the opposite placement.
            Sum += GetMTSaleSum(bGetQty, SummaType, mt, StartDateD, LastDateD, Partner, "", PrGroup)
        Next
        ' The total is built as Decimal and converted to Double only once, at the end.
        Return Convert.ToDouble(Sum)
    End Function

    ''' <summary>
    ''' Same argument order as MTGroupSaleSum, but the whole Materials string goes to a single
    ''' GetMTSaleSum call instead of being expanded by group.
    ''' </summary>
    Public Function MTSaleSumByPRGroup(ByVal bGetQty As Boolean, ByVal Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim LastDate As Object = Nothing
        Dim Partner As String = ""
        Dim PrGroup As String = ""
        Dim SummaType As CommonConst.SummaTypes
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CDate(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then Partner = Arr(2)
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then PrGroup = Arr(3)
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SummaType = CType(Arr(4), CommonConst.SummaTypes)
        End If
        Dim StartDateD As Date = GetStartDate(StartDate)
        Dim LastDateD As Date = GetLastDate(LastDate)
        ' PrGroup takes the slot before the empty string, unlike MTGroupSaleSum.
        Return Convert.ToDouble(GetMTSaleSum(bGetQty, SummaType, Materials, StartDateD, LastDateD, Partner, PrGroup, ""))
    End Function

    ''' <summary>
    ''' Combines the group expansion of MTGroupSaleSum with the PrGroup placement of
    ''' MTSaleSumByPRGroup, adding one GetMTSaleSum result for each material code in the groups.
    ''' </summary>
    Public Function MTGroupSaleSumByPRGroup(ByVal bGetQty As Boolean, ByVal MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        Dim StartDate As Object = Nothing
        Dim LastDate As Object = Nothing
        Dim Partner As String = ""
        Dim PrGroup As String = ""
        Dim SummaType As CommonConst.SummaTypes
        Dim Sum As Decimal = 0
        If Not IsNothing(Arr) Then
            If UBound(Arr) >= 0 AndAlso Not IsNothing(Arr(0)) Then StartDate = CDate(Arr(0))
            If UBound(Arr) >= 1 AndAlso Not IsNothing(Arr(1)) Then LastDate = CDate(Arr(1))
            If UBound(Arr) >= 2 AndAlso Not IsNothing(Arr(2)) Then Partner = Arr(2)
            If UBound(Arr) >= 3 AndAlso Not IsNothing(Arr(3)) Then PrGroup = Arr(3)
            If UBound(Arr) >= 4 AndAlso Not IsNothing(Arr(4)) Then SummaType = CType(Arr(4), CommonConst.SummaTypes)
        End If
        Dim StartDateD As Date = GetStartDate(StartDate)
        Dim LastDateD As Date = GetLastDate(LastDate)

        Dim strMTs As List(Of String)
        strMTs = BOS.CS().GetMTCodeByGroups(MTGroups, ",")
        For Each mt In strMTs
            Sum += GetMTSaleSum(bGetQty, SummaType, mt, StartDateD, LastDateD, Partner, PrGroup, "")
        Next
        Return Convert.ToDouble(Sum)
    End Function

    ''' <summary>
    ''' Adds balance quantities at RemDate for every material in the list. When storages are given,
    ''' it adds one per-storage quantity for each pair of material and known storage. When no
    ''' storages are given, it adds the material's overall quantity instead. Storage codes that
    ''' GetStorageByCode does not resolve add nothing.
    ''' </summary>
    Private Function MTRemainsCount(ByVal RemDate As DateTime, ByVal Storages As String, ByVal Materials As String) As Decimal
        Dim Count As Decimal = 0

        Dim strStorages As String
        Dim tmpArr() As String
        Dim lstStorages As New List(Of String)
        If Not String.IsNullOrWhiteSpace(Storages) Then
            ' Each code after a comma is trimmed too, so "01, 02" looks up "01" and "02".
            tmpArr = Split(Storages.Trim, ",")
            For Each strStorages In tmpArr
                lstStorages.Add(strStorages.Trim)
            Next
        End If
        ' Materials must not be Nothing, because Trim is called on it directly.
        tmpArr = Split(Materials.Trim, ",")
        For Each strMTs In tmpArr
            ' With storages "S1,S2" and materials "M1", the result is the M1 quantity in S1 plus
            ' the M1 quantity in S2.
            If lstStorages.Count > 0 Then
                For Each st In lstStorages
                    If BOS.Cache.Storages.GetStorageByCode(st, True) IsNot Nothing Then
                        Count = Count + GetMTRemainCountByStorage(strMTs, RemDate, st)
                    End If
                Next
            Else
                Count = Count + GetMTRemainCount(strMTs, RemDate)
            End If
        Next
        Return Count
    End Function

    ''' <summary>
    ''' The result is cached under a key built from the material, the date and the storage, so a
    ''' repeated request in the same engine skips the BOS.CS call. The date is interpolated as text,
    ''' so two values that differ only in time of day get separate entries.
    ''' </summary>
    Private Function GetMTRemainCountByStorage(ByVal MT As String, ByVal RemDate As Date, ByVal Storage As String) As Decimal
        Dim key = $"MTRemCount{ColKeyDelimiter}{MT}{ColKeyDelimiter}{RemDate}{ColKeyDelimiter}{Storage}"
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(key) Then
            Dim m = BOS.Cache.Materials.GetMaterialByCode(MT)
            If m IsNot Nothing Then
                Dim val = BOS.CS.GetMTRemQtyByStorage(RemDate, m.MTID, Storage)
                DictForPreventDoubleCalcMTRemTurn.Add(key, val)
            Else
                ' An unknown material returns 0 without caching, so it is looked up again on every
                ' call.
                Return 0
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn(key)
    End Function

    ''' <summary>
    ''' Same as GetMTRemainCountByStorage, but without the storage segment in the key, so the
    ''' overall quantity and the per-storage quantities are cached separately.
    ''' </summary>
    Private Function GetMTRemainCount(ByVal MT As String, ByVal RemDate As Date) As Decimal
        Dim key = $"MTRemCount{ColKeyDelimiter}{MT}{ColKeyDelimiter}{RemDate}"
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(key) Then
            Dim m = BOS.Cache.Materials.GetMaterialByCode(MT)
            If m IsNot Nothing Then
                Dim val = BOS.CS.GetMTRemQty(RemDate, m.MTID)
                DictForPreventDoubleCalcMTRemTurn.Add(key, val)
            Else
                Return 0
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn(key)
    End Function

    ''' <summary>
    ''' Values balance stock as the rounded product of price and quantity. The price comes from
    ''' GetPriceByDate for the price type at RemDate, and the quantities come from the cached count
    ''' helpers. Materials not found in the cache are skipped completely.
    ''' </summary>
    Private Function MTRemainsPriceSum(ByVal RemDate As DateTime, ByVal Storages As String, ByVal Materials As String, ByVal PriceType As String) As Decimal
        Dim Cnt As Decimal = 0
        Dim Sum As Decimal = 0

        Dim strStorages As String
        Dim tmpArr() As String
        Dim lstStorages As New List(Of String)

        If Not String.IsNullOrWhiteSpace(Storages) Then
            tmpArr = Split(Storages.Trim, ",")
            For Each strStorages In tmpArr
                lstStorages.Add(strStorages.Trim)
            Next
        End If
        tmpArr = Split(Materials.Trim, ",")
        For Each strMTs In tmpArr
            Dim m = BOS.Cache.Materials.GetMaterialByCode(strMTs)
            If m IsNot Nothing Then
                If lstStorages.Count > 0 Then
                    For Each st In lstStorages
                        ' Unlike the other helpers, this storage lookup is called without the
                        ' second argument.
                        If BOS.Cache.Storages.GetStorageByCode(st) IsNot Nothing Then
                            Cnt = Me.GetMTRemainCountByStorage(strMTs, RemDate, st)
                            ' Each price times quantity is rounded to two decimals with RoundAs
                            ' before it is added. The total is therefore a sum of rounded lines,
                            ' which can differ from rounding the unrounded total. Prices are not
                            ' cached here and are fetched again for every storage.
                            Sum = Sum + (BOS.CS.GetPriceByDate(m.MTID, RemDate, PriceType) * Cnt).RoundAs(2)
                        End If
                    Next
                Else
                    Cnt = Me.GetMTRemainCount(strMTs, RemDate)
                    Sum = Sum + (BOS.CS.GetPriceByDate(m.MTID, RemDate, PriceType) * Cnt).RoundAs(2)
                End If
            End If
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' Public cached price lookup sharing the dictionary with the balance helpers under the
    ''' MTPriceByPriceType prefix. An unknown material returns 0 and is not cached.
    ''' </summary>
    Public Function GetMTPriceByPriceType(mtCode As String, priceType As String, [date] As Date) As Decimal
        Dim key = $"MTPriceByPriceType{ColKeyDelimiter}{mtCode}{ColKeyDelimiter}{priceType}{ColKeyDelimiter}{[date]}"
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(key) Then
            Dim m = BOS.Cache.Materials.GetMaterialByCode(mtCode)
            If m Is Nothing Then Return 0
            Dim val = BOS.CS.GetMTPriceByPriceType(priceType, m.MTID, [date])
            DictForPreventDoubleCalcMTRemTurn.Add(key, val)
        End If
        Return DictForPreventDoubleCalcMTRemTurn(key)
    End Function


    ''' <summary>
    ''' Adds turnover amounts over every combination of material, storage and account that resolves.
    ''' Storage codes are trimmed, but account codes are kept exactly as split. An account marked
    ''' Leaf is used directly. Any other account is replaced by each account that GetList returns
    ''' for the Leaf node type and that code. Empty strings are passed for a storage or account
    ''' dimension that was not supplied.
    ''' </summary>
    Private Function MTTurnSum(ByVal SummaType As CommonConst.SummaTypes, ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal Storages As String, ByVal Materials As String, ByVal SyntAccounts As String, ByVal IsIncome As Boolean) As Decimal
        Dim Sum As Decimal = 0

        Dim lstStorages As New List(Of String)
        Dim lstSyntAccounts As New List(Of String)

        Dim strStorages As String
        Dim strSyntAccounts As String
        Dim strMTs As String

        Dim tmpArr() As String
        If Not String.IsNullOrWhiteSpace(Storages) Then
            tmpArr = Split(Storages.Trim, ",")
            For Each strStorages In tmpArr
                lstStorages.Add(strStorages.Trim)
            Next
        End If

        If Not String.IsNullOrWhiteSpace(SyntAccounts) Then
            tmpArr = Split(SyntAccounts.Trim, ",")
            For Each strSyntAccounts In tmpArr
                lstSyntAccounts.Add(strSyntAccounts)
            Next
        End If

        Dim Acc As AccountsCacheRow

        ' Example: material "M1", storages "S1,S2" and a non-leaf account with two leaf accounts
        ' give four GetMTTurnSumm calls, one for each storage and leaf account.
        tmpArr = Split(Materials.Trim, ",")
        For Each strMTs In tmpArr
            If lstStorages.Count > 0 Then
                For Each st In lstStorages
                    If BOS.Cache.Storages.GetStorageByCode(st, True) IsNot Nothing Then
                        If lstSyntAccounts.Count > 0 Then
                            For Each sa In lstSyntAccounts
                                Acc = BOS.Cache.Accounts.GetAccountByCode(sa, True)
                                ' Unresolved account codes add nothing rather than failing.
                                If Acc IsNot Nothing Then
                                    If Acc.Leaf Then
                                        Sum = Sum + GetMTTurnSumm(SummaType, strMTs, StartDate, EndDate, IsIncome, st, sa)
                                    Else
                                        For Each aAcc In BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, sa, "", False, True)
                                            Sum = Sum + GetMTTurnSumm(SummaType, strMTs, StartDate, EndDate, IsIncome, st, aAcc.Acc)
                                        Next
                                    End If
                                End If
                            Next
                        Else
                            Sum = Sum + GetMTTurnSumm(SummaType, strMTs, StartDate, EndDate, IsIncome, st, "")
                        End If
                    End If
                Next
            ElseIf lstSyntAccounts.Count > 0 Then
                For Each sa In lstSyntAccounts
                    Acc = BOS.Cache.Accounts.GetAccountByCode(sa, True)
                    If Acc IsNot Nothing Then
                        If Acc.Leaf Then
                            Sum = Sum + GetMTTurnSumm(SummaType, strMTs, StartDate, EndDate, IsIncome, "", sa)
                        Else
                            For Each aAcc In BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, sa, "", False, True)
                                Sum = Sum + GetMTTurnSumm(SummaType, strMTs, StartDate, EndDate, IsIncome, "", aAcc.Acc)
                            Next
                        End If
                    End If
                Next

            Else
                ' With neither storages nor accounts, there is one call per material with both
                ' filters empty.
                Sum = Sum + GetMTTurnSumm(SummaType, strMTs, StartDate, EndDate, IsIncome, "", "")
            End If
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' Follows MTTurnSum step for step but adds GetMTTurnCount results, so it has no SummaType. Any
    ''' change to the expansion rules needs to be mirrored in both methods to keep quantities and
    ''' amounts consistent.
    ''' </summary>
    Private Function MTTurnCount(ByVal StartDate As DateTime, ByVal EndDate As DateTime, ByVal Storages As String, ByVal Materials As String, ByVal SyntAccounts As String, ByVal IsIncome As Boolean) As Decimal
        Dim Count As Decimal = 0

        Dim lstStorages As New List(Of String)
        Dim lstSyntAccounts As New List(Of String)

        Dim strStorages As String
        Dim strSyntAccounts As String
        Dim strMTs As String

        Dim tmpArr() As String
        If Not String.IsNullOrWhiteSpace(Storages) Then
            tmpArr = Split(Storages.Trim, ",")
            For Each strStorages In tmpArr
                lstStorages.Add(strStorages.Trim)
            Next
        End If

        If Not String.IsNullOrWhiteSpace(SyntAccounts) Then
            tmpArr = Split(SyntAccounts.Trim, ",")
            For Each strSyntAccounts In tmpArr
                lstSyntAccounts.Add(strSyntAccounts)
            Next
        End If

        Dim Acc As AccountsCacheRow

        tmpArr = Split(Materials.Trim, ",")
        For Each strMTs In tmpArr
            If lstStorages.Count > 0 Then
                For Each st In lstStorages
                    If BOS.Cache.Storages.GetStorageByCode(st, True) IsNot Nothing Then
                        If lstSyntAccounts.Count > 0 Then
                            For Each sa In lstSyntAccounts
                                Acc = BOS.Cache.Accounts.GetAccountByCode(sa, True)
                                If Acc IsNot Nothing Then
                                    If Acc.Leaf Then
                                        Count = Count + GetMTTurnCount(strMTs, StartDate, EndDate, IsIncome, st, sa)
                                    Else
                                        For Each aAcc In BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, sa, "", False, True)
                                            Count += GetMTTurnCount(strMTs, StartDate, EndDate, IsIncome, st, aAcc.Acc)
                                        Next
                                    End If
                                End If
                            Next
                        Else
                            Count = Count + GetMTTurnCount(strMTs, StartDate, EndDate, IsIncome, st, "")
                        End If
                    End If
                Next
            ElseIf lstSyntAccounts.Count > 0 Then
                For Each sa In lstSyntAccounts
                    Acc = BOS.Cache.Accounts.GetAccountByCode(sa, True)
                    If Acc IsNot Nothing Then
                        If Acc.Leaf Then
                            Count = Count + GetMTTurnCount(strMTs, StartDate, EndDate, IsIncome, "", sa)
                        Else
                            For Each aAcc In BOS.Cache.Accounts.GetList(ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, sa, "", False, True)
                                Count += GetMTTurnCount(strMTs, StartDate, EndDate, IsIncome, "", aAcc.Acc)
                            Next
                        End If
                    End If
                Next
            Else
                Count = Count + GetMTTurnCount(strMTs, StartDate, EndDate, IsIncome, "", "")
            End If
        Next
        Return Count
    End Function

    ''' <summary>
    ''' The amount counterpart of MTRemainsCount: it adds balance sums for SummaType, per known
    ''' storage when storages are given, otherwise per material overall. Although the accumulator is
    ''' named Count, it holds an amount.
    ''' </summary>
    Private Function MTRemainsSumm(ByVal SummaType As CommonConst.SummaTypes, ByVal RemDate As DateTime, ByVal Storages As String, ByVal Materials As String) As Decimal
        Dim Count As Decimal = 0
        Dim strStorages As String
        Dim tmpArr() As String
        Dim lstStorages As New List(Of String)
        If Not String.IsNullOrWhiteSpace(Storages) Then
            tmpArr = Split(Storages.Trim, ",")
            For Each strStorages In tmpArr
                lstStorages.Add(strStorages.Trim)
            Next
        End If
        tmpArr = Split(Materials.Trim, ",")
        For Each strMTs In tmpArr
            If lstStorages.Count > 0 Then
                For Each st In lstStorages
                    If BOS.Cache.Storages.GetStorageByCode(st, True) IsNot Nothing Then
                        Count = Count + GetMTRemainSummByStorage(SummaType, strMTs, RemDate, st)
                    End If
                Next
            Else
                ' GetMTRemainSumm is called in the same way as GetMTRemainSummByStorage, but
                ' without a storage.
                Count = Count + GetMTRemainSumm(SummaType, strMTs, RemDate)
            End If
        Next
        Return Count
    End Function

    ''' <summary>
    ''' SummaType is part of the cache key, so each summa type of the same material, date and
    ''' storage is cached separately. The MTRemSum prefix keeps these entries apart from the
    ''' MTRemCount quantity entries.
    ''' </summary>
    Private Function GetMTRemainSummByStorage(ByVal SummaType As CommonConst.SummaTypes, ByVal MT As String, ByVal RemDate As Date, ByVal Storage As String) As Decimal
        Dim key = $"MTRemSum{ColKeyDelimiter}{SummaType}{ColKeyDelimiter}{MT}{ColKeyDelimiter}{RemDate}{ColKeyDelimiter}{Storage}"
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(key) Then
            Dim m = BOS.Cache.Materials.GetMaterialByCode(MT)
            If m IsNot Nothing Then
                Dim val = BOS.CS.GetMTRemSumByStorage(SummaType, RemDate, m.MTID, Storage)
                DictForPreventDoubleCalcMTRemTurn.Add(key, val)
            Else
                ' An unknown material returns 0 and leaves the cache untouched.
                Return 0
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn(key)
    End Function

#End Region

End Class

' Formula functions that read material stock figures from BOS.CS: remainders, turnovers,
' per-operation turnovers, moves between storages, and sales. Each leaf function resolves a
' material code to MTID through BOS.Cache.Materials, builds a string key from a prefix and its
' arguments joined by ColKeyDelimiter, and memoizes the Decimal result in
' DictForPreventDoubleCalcMTRemTurn, so a repeated reference hits the service once. Aggregating
' functions split comma-separated code lists, skip codes the cache does not know, and add up the
' leaf results. A code the cache cannot resolve yields Nothing, which is 0 for Decimal, and is not
' stored, so every call looks it up again.
Imports Ciloci.Flee
Imports Ciloci.Flee.CalcEngine
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core

Partial Public Class FormulaEngine

    'Получение остатка МЦ
    Private Function GetMTRemainSumm(SummaType As CommonConst.SummaTypes, MT As String, RemDate As Date) As Decimal
        ' Dates enter the key through VB's Date-to-String conversion, so two calls share an entry
        ' only if type, material and date render identically. The prefix keeps remainder keys
        ' apart from the turnover keys held in the same dictionary.
        Dim sKey As String = "MTRemSum" & ColKeyDelimiter & SummaType & ColKeyDelimiter & MT & ColKeyDelimiter & RemDate

        ' The material lookup and service query run only on a cache miss; on a hit the stored
        ' value is returned without touching BOS.Cache or BOS.CS.
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim RemSumm As Decimal = BOS.CS.GetMTRemSum(SummaType, RemDate, MaterialRow.MTID)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, RemSumm)
            Else
                ' Unknown material code: Nothing converts to 0D for a Decimal return, and nothing
                ' is cached, so a later call repeats the lookup.
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    'Получение оборота МЦ
    Private Function GetMTTurnSumm(ByVal SummaType As CommonConst.SummaTypes, ByVal MT As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal IsIncome As Boolean, Optional ByVal Storage As String = "", Optional ByVal SyntAccount As String = "") As Decimal
        ' IsIncome picks the In or Out prefix, so incoming and outgoing turnovers with otherwise
        ' identical arguments are cached separately.
        Dim sKey As String = If(IsIncome, "MTTurnInSum" & ColKeyDelimiter, "MTTurnOutSum" & ColKeyDelimiter) & SummaType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate

        If Not String.IsNullOrWhiteSpace(Storage) Then sKey &= ColKeyDelimiter & Storage
        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            ' With an account but no storage, an extra delimiter leaves an empty storage slot so
            ' keys stay distinct. With delimiter D, storage "60" alone ends the key in D60, while
            ' account "60" alone ends it in DD60.
            If String.IsNullOrWhiteSpace(Storage) Then sKey &= ColKeyDelimiter
            sKey &= ColKeyDelimiter & SyntAccount
        End If

        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                ' Storage and SyntAccount go to the service exactly as received; only non-blank
                ' values become part of the key.
                Dim TurnSumm As Decimal = BOS.CS.GetMTTurnSum(SummaType, StartDate, EndDate, MaterialRow.MTID, Storage, SyntAccount, IsIncome)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnSumm)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function


    'Получение оборота МЦ
    Private Function GetMTTurnCount(ByVal MT As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal IsIncome As Boolean, Optional ByVal Storage As String = "", Optional ByVal SyntAccount As String = "") As Decimal
        ' Quantity counterpart of GetMTTurnSumm, with the same key layout minus the sum type,
        ' since BOS.CS.GetMTTurnQty takes none.
        Dim sKey As String = If(IsIncome, "MTTurnInCount" & ColKeyDelimiter, "MTTurnOutCount" & ColKeyDelimiter) & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate

        If Not String.IsNullOrWhiteSpace(Storage) Then sKey &= ColKeyDelimiter & Storage
        If Not String.IsNullOrWhiteSpace(SyntAccount) Then
            If String.IsNullOrWhiteSpace(Storage) Then sKey &= ColKeyDelimiter
            sKey &= ColKeyDelimiter & SyntAccount
        End If

        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim TurnCount As Decimal = BOS.CS.GetMTTurnQty(StartDate, EndDate, MaterialRow.MTID, Storage, SyntAccount, IsIncome)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnCount)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function


    'Получение оборота МЦ по типу операции
    Private Function GetMTTurnOperSum(ByVal SummaType As CommonConst.SummaTypes, ByVal Materials As String, ByVal OpType As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal Storages As String) As Decimal
        ' The result starts at 0, so a material list whose storages are all unknown returns 0.
        GetMTTurnOperSum = 0
        Dim ListStorages As New List(Of String)
        If Not String.IsNullOrWhiteSpace(Storages) Then
            ' Storage codes are trimmed one by one, so "S1, S2" yields S1 and S2.
            For Each Sklad In Split(Storages.Trim, ",")
                ListStorages.Add(Sklad.Trim)
            Next
        End If
        For Each MT In Split(Materials.Trim, ",")
            ' A non-empty storage list switches each material to per-storage queries that are
            ' added together. An empty list queries the material across all storages in one call.
            If ListStorages.Count > 0 Then
                For Each Sklad As String In ListStorages
                    ' Unknown storage codes are skipped. A duplicated code is added once per
                    ' occurrence, so "S1,S1" counts S1 twice.
                    If BOS.Cache.Storages.GetStorageByCode(Sklad, True) IsNot Nothing Then
                        GetMTTurnOperSum += GetMTTurnOperSummByStorage(SummaType, MT, OpType, StartDate, EndDate, Sklad)
                    End If
                Next
            Else
                ' Without storages, the per-material total comes from GetMTTurnOperSumm in a
                ' single cached query.
                GetMTTurnOperSum += GetMTTurnOperSumm(SummaType, MT, OpType, StartDate, EndDate)
            End If
        Next
    End Function

    'Получение оборота МЦ по типу операции
    Private Function GetMTTurnOperSummByStorage(ByVal SummaType As CommonConst.SummaTypes, ByVal MT As String, ByVal OpType As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal Storage As String) As Decimal
        ' Same prefix as GetMTTurnOperSumm but with a trailing storage segment, so per-storage and
        ' all-storage results never share a key.
        Dim sKey As String = "MTTurnOperSum" & ColKeyDelimiter & SummaType & ColKeyDelimiter & OpType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & Storage

        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                ' The material goes to the service as MTID, while the storage goes as its code
                ' string.
                Dim TurnSumm As Decimal = BOS.CS.GetMTTurnOperSumByStorage(SummaType, MaterialRow.MTID, OpType, StartDate, EndDate, Storage)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnSumm)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    'Получение оборота МЦ по типу операции
    Private Function GetMTTurnOperSumm(ByVal SummaType As CommonConst.SummaTypes, ByVal MT As String, ByVal OpType As String, ByVal StartDate As Date, ByVal EndDate As Date) As Decimal
        Dim sKey As String = "MTTurnOperSum" & ColKeyDelimiter & SummaType & ColKeyDelimiter & OpType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate

        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim TurnSumm As Decimal = BOS.CS.GetMTTurnOperSum(SummaType, MaterialRow.MTID, OpType, StartDate, EndDate)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnSumm)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    'Получение оборота МЦ по типу операции
    Private Function GetMTTurnOperCount(ByVal Materials As String, ByVal OpType As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal Storages As String) As Decimal
        ' Mirrors GetMTTurnOperSum for quantities, with the same storage parsing, skipping and
        ' summing rules.
        GetMTTurnOperCount = 0
        Dim ListStorages As New List(Of String)
        If Not String.IsNullOrWhiteSpace(Storages) Then
            For Each Sklad In Split(Storages.Trim, ",")
                ListStorages.Add(Sklad.Trim)
            Next
        End If

        For Each MT In Split(Materials.Trim, ",")
            If ListStorages.Count > 0 Then
                For Each Sklad As String In ListStorages
                    If BOS.Cache.Storages.GetStorageByCode(Sklad, True) IsNot Nothing Then
                        GetMTTurnOperCount += GetMTTurnOperQtyByStorage(MT, OpType, StartDate, EndDate, Sklad)
                    End If
                Next
            Else
                ' GetMTTurnOperQty takes OpType before MT, unlike the by-storage variant; the
                ' arguments here follow that order.
                GetMTTurnOperCount += GetMTTurnOperQty(OpType, MT, StartDate, EndDate)
            End If
        Next
    End Function

    'Получение оборота МЦ по типу операции
    Private Function GetMTTurnOperQtyByStorage(ByVal MT As String, ByVal OpType As String, ByVal StartDate As Date, ByVal EndDate As Date, ByVal Storage As String) As Decimal
        ' The MTTurnOperQty prefix and the absence of a sum type keep quantity results apart from
        ' the MTTurnOperSum keys in the shared dictionary.
        Dim sKey As String = "MTTurnOperQty" & ColKeyDelimiter & OpType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & Storage

        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim TurnCount As Decimal = BOS.CS.GetMTTurnOperQtyByStorage(MaterialRow.MTID, OpType, StartDate, EndDate, Storage)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnCount)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    'Получение оборота МЦ по типу операции
    Private Function GetMTTurnOperQty(ByVal OpType As String, ByVal MT As String, ByVal StartDate As Date, ByVal EndDate As Date) As Decimal
        Dim sKey As String = "MTTurnOperQty" & ColKeyDelimiter & OpType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate

        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim TurnCount As Decimal = BOS.CS.GetMTTurnOperQty(MaterialRow.MTID, OpType, StartDate, EndDate)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnCount)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)

    End Function

    'Получение перемещений МЦ
    Private Function MTMoveSum(SummaType As CommonConst.SummaTypes, StorageIn As String, StorageOut As String, StartDate As Date, EndDate As Date, Materials As String) As Decimal
        ' Unlike the operation sums, a blank material list is checked first and returns 0 without
        ' splitting.
        MTMoveSum = 0
        If Not String.IsNullOrWhiteSpace(Materials) Then
            For Each MT In Split(Materials.Trim, ",")
                ' Storage codes are passed through unparsed and unchecked; only the material is
                ' validated, inside GetMTMoveSumm.
                MTMoveSum += GetMTMoveSumm(SummaType, StorageIn, StorageOut, MT, StartDate, EndDate)
            Next
        End If
    End Function

    'Получение перемещений МЦ
    Private Function GetMTMoveSumm(SummaType As CommonConst.SummaTypes, StorageIn As String, StorageOut As String, MT As String, StartDate As Date, EndDate As Date) As Decimal
        ' StorageIn precedes StorageOut in the key, so a move from A to B and a move from B to A
        ' are cached separately.
        Dim sKey As String = "MTMoveSum" & ColKeyDelimiter & SummaType & ColKeyDelimiter & StorageIn & ColKeyDelimiter & StorageOut & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim MoveSumm As Decimal = BOS.CS.GetMTMoveSum(SummaType, MaterialRow.MTID, StorageIn, StorageOut, StartDate, EndDate)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, MoveSumm)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    ''' <summary>
    ''' Quantity form of GetMTMoveSumm, cached under MTMoveQty without a sum type; an unknown
    ''' material gives 0 and is not cached.
    ''' </summary>
    Private Function GetMTMoveQty(StorageIn As String, StorageOut As String, MT As String, StartDate As Date, EndDate As Date) As Decimal
        Dim sKey As String = "MTMoveQty" & ColKeyDelimiter & StorageIn & ColKeyDelimiter & StorageOut & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim MoveQty As Decimal = BOS.CS.GetMTMoveQty(MaterialRow.MTID, StorageIn, StorageOut, StartDate, EndDate)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, MoveQty)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    ''' <summary>
    ''' Adds GetMTMoveQty over the comma-separated materials for one storage pair; blank input
    ''' returns 0.
    ''' </summary>
    Private Function MTMoveCount(StorageIn As String, StorageOut As String, StartDate As Date, EndDate As Date, Materials As String) As Decimal
        MTMoveCount = 0
        If Not String.IsNullOrWhiteSpace(Materials) Then
            For Each MT In Split(Materials.Trim, ",")
                MTMoveCount += GetMTMoveQty(StorageIn, StorageOut, MT, StartDate, EndDate)
            Next
        End If
    End Function

    ''' <summary>
    ''' Sales figure for materials, optionally filtered by storages and partners, with bGetQty
    ''' passed unchanged to every leaf query. Each material, storage and partner code is checked
    ''' against BOS.Cache first, and unknown codes are skipped. The result is therefore the sum over
    ''' valid combinations only.
    ''' </summary>
    Private Function GetMTSaleSum(bGetQty As Boolean, SummaType As CommonConst.SummaTypes, Materials As String, StartDate As Date, EndDate As Date, Storages As String, PartnerGroups As String, Partners As String) As Decimal
        GetMTSaleSum = 0
        Dim ListPartners As New List(Of String)
        Dim ListStorages As New List(Of String)

        If Not String.IsNullOrWhiteSpace(Storages) Then
            For Each Sklad In Split(Storages.Trim, ",")
                ListStorages.Add(Sklad.Trim)
            Next
        End If

        ' Partners come from one source only: the explicit list when no groups are given, or
        ' BOS.CS.GetPartnerCodeByGroups when no partners are given. If both or neither are filled,
        ' the list stays empty and no partner filter applies.
        If String.IsNullOrWhiteSpace(PartnerGroups) AndAlso Not String.IsNullOrWhiteSpace(Partners) Then
            For Each Partner In Split(Partners.Trim, ",")
                ListPartners.Add(Partner.Trim())
            Next
        ElseIf String.IsNullOrWhiteSpace(Partners) AndAlso Not String.IsNullOrWhiteSpace(PartnerGroups) Then
            ' The list returned by the group lookup replaces the empty one; its codes are still
            ' checked one by one against the partner cache below.
            ListPartners = BOS.CS.GetPartnerCodeByGroups(PartnerGroups, ",")
        End If

        For Each MT In Split(Materials.Trim, ",")
            If BOS.Cache.Materials.GetMaterialByCode(MT, True) Is Nothing Then Continue For

            ' Four paths follow: storage and partner, storage only, partner only, or neither, each
            ' calling the matching cached leaf. Example: two known materials with storages S1,S2
            ' and no partners give four GetMTTurnSaleSumByStorage results added together.
            If ListStorages.Count > 0 Then
                For Each Sklad As String In ListStorages
                    If BOS.Cache.Storages.GetStorageByCode(Sklad, True) Is Nothing Then Continue For

                    If ListPartners.Count = 0 Then
                        GetMTSaleSum += GetMTTurnSaleSumByStorage(bGetQty, SummaType, MT, StartDate, EndDate, Sklad)
                    Else
                        For Each Partner As String In ListPartners
                            ' An unknown partner code is skipped rather than failing the whole
                            ' sum.
                            If BOS.Cache.Partners.GetPartnerByCode(Partner, True) Is Nothing Then Continue For
                            GetMTSaleSum += GetMTTurnSaleSumByStoragePartner(bGetQty, SummaType, MT, StartDate, EndDate, Sklad, Partner)
                        Next
                    End If
                Next
            Else
                If ListPartners.Count = 0 Then
                    GetMTSaleSum += GetMTTurnSaleSum(bGetQty, SummaType, MT, StartDate, EndDate)
                Else
                    For Each Partner As String In ListPartners
                        If BOS.Cache.Partners.GetPartnerByCode(Partner, True) Is Nothing Then Continue For
                        GetMTSaleSum += GetMTTurnSaleSumByPartner(bGetQty, SummaType, MT, StartDate, EndDate, Partner)
                    Next
                End If

            End If

        Next

    End Function

    ''' <summary>
    ''' Cost-of-sales by partner. Partner resolution matches GetMTSaleSum, but the loops run only
    ''' over partners, so an empty partner list returns 0. The list is empty when both or neither of
    ''' Partners and PartnerGroups are filled.
    ''' </summary>
    Private Function GetMTCostSaleSumByPartner(SummaType As CommonConst.SummaTypes, Materials As String, StartDate As Date, EndDate As Date, Storages As String, PartnerGroups As String, Partners As String) As Decimal
        GetMTCostSaleSumByPartner = 0
        Dim ListPartners As New List(Of String)
        Dim ListStorages As New List(Of String)
        If Not String.IsNullOrWhiteSpace(Storages) Then
            For Each Sklad In Split(Storages.Trim, ",")
                ListStorages.Add(Sklad.Trim)
            Next
        End If

        If String.IsNullOrWhiteSpace(PartnerGroups) AndAlso Not String.IsNullOrWhiteSpace(Partners) Then
            For Each Partner In Split(Partners.Trim, ",")
                ListPartners.Add(Partner.Trim())
            Next
        ElseIf String.IsNullOrWhiteSpace(Partners) AndAlso Not String.IsNullOrWhiteSpace(PartnerGroups) Then
            ListPartners = BOS.CS.GetPartnerCodeByGroups(PartnerGroups, ",")
        End If

        ' With storages, each valid material-storage-partner triple is passed to
        ' GetMTCostSaleSumByStoragePartner; without storages, the per-partner leaf below is used.
        If ListStorages.Count > 0 Then
            For Each MT In Split(Materials.Trim, ",")
                If BOS.Cache.Materials.GetMaterialByCode(MT, True) Is Nothing Then Continue For
                For Each Sklad As String In ListStorages
                    If BOS.Cache.Storages.GetStorageByCode(Sklad, True) Is Nothing Then Continue For
                    For Each Partner As String In ListPartners
                        If BOS.Cache.Partners.GetPartnerByCode(Partner, True) Is Nothing Then Continue For
                        GetMTCostSaleSumByPartner += GetMTCostSaleSumByStoragePartner(SummaType, MT, StartDate, EndDate, Sklad, Partner)
                    Next
                Next
            Next
        Else
            For Each MT In Split(Materials.Trim, ",")
                If BOS.Cache.Materials.GetMaterialByCode(MT, True) Is Nothing Then Continue For
                For Each Partner As String In ListPartners
                    If BOS.Cache.Partners.GetPartnerByCode(Partner, True) Is Nothing Then Continue For
                    ' Five arguments bind to the per-partner overload below, not to this
                    ' seven-argument aggregate, so this call is not recursive.
                    GetMTCostSaleSumByPartner += GetMTCostSaleSumByPartner(SummaType, MT, StartDate, EndDate, Partner)
                Next
            Next
        End If

    End Function


    ''' <summary>
    ''' Unfiltered sale leaf: resolves the material to MTID and caches per bGetQty, sum type,
    ''' material and period.
    ''' </summary>
    Private Function GetMTTurnSaleSum(bGetQty As Boolean, SummaType As CommonConst.SummaTypes, MT As String, StartDate As Date, EndDate As Date) As Decimal
        ' bGetQty is passed to the query and is also part of this key.
        Dim sKey As String = "MTTurnSaleSum" & ColKeyDelimiter & bGetQty & ColKeyDelimiter & SummaType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate

        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim TurnSumm As Decimal = BOS.CS.GetMTTurnSaleSum(bGetQty, SummaType, MaterialRow.MTID, StartDate, EndDate)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnSumm)
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    Private Function GetMTTurnSaleSumByStorage(bGetQty As Boolean, SummaType As CommonConst.SummaTypes, MT As String, StartDate As Date, EndDate As Date, Storage As String) As Decimal
        Dim sKey As String = "MTTurnSaleSumByStorage" & ColKeyDelimiter & bGetQty & ColKeyDelimiter & SummaType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & Storage
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            ' This leaf rechecks the storage in the cache even though GetMTSaleSum already skips
            ' unknown storages. A direct call with an unknown storage therefore also yields 0
            ' without caching.
            If MaterialRow IsNot Nothing AndAlso
               BOS.Cache.Storages.GetStorageByCode(Storage, True) IsNot Nothing Then
                Dim TurnSumm As Decimal = BOS.CS.GetMTTurnSaleSumByStorage(bGetQty, SummaType, MaterialRow.MTID, StartDate, EndDate, Storage)
                DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnSumm)
            Else
                Return Nothing
            End If
        End If

        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function
    Private Function GetMTTurnSaleSumByPartner(bGetQty As Boolean, SummaType As CommonConst.SummaTypes, MT As String, StartDate As Date, EndDate As Date, Partner As String) As Decimal
        Dim sKey As String = "MTTurnSaleSumByPartner" & ColKeyDelimiter & bGetQty & ColKeyDelimiter & SummaType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & Partner
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                ' The partner is resolved to PartID for the query, while the key keeps the partner
                ' code. A missing material and a missing partner both return 0 uncached.
                Dim PartnerRow = BOS.Cache.Partners.GetPartnerByCode(Partner, True)
                If PartnerRow IsNot Nothing Then
                    Dim TurnSumm As Decimal = BOS.CS.GetMTTurnSaleSumByPartner(bGetQty, SummaType, MaterialRow.MTID, StartDate, EndDate, PartnerRow.PartID)
                    DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnSumm)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

    ''' <summary>
    ''' Per-partner overload of GetMTCostSaleSumByPartner, told apart from the aggregate by its
    ''' parameter list. The MTCostSaleSumByPartner prefix has no bGetQty segment because this query
    ''' takes none.
    ''' </summary>
    Private Function GetMTCostSaleSumByPartner(SummaType As CommonConst.SummaTypes, MT As String, StartDate As Date, EndDate As Date, Partner As String) As Decimal
        Dim sKey As String = "MTCostSaleSumByPartner" & ColKeyDelimiter & SummaType & ColKeyDelimiter & MT & ColKeyDelimiter & StartDate & ColKeyDelimiter & EndDate & ColKeyDelimiter & Partner
        If Not DictForPreventDoubleCalcMTRemTurn.ContainsKey(sKey) Then
            Dim MaterialRow = BOS.Cache.Materials.GetMaterialByCode(MT, True)
            If MaterialRow IsNot Nothing Then
                Dim PartnerRow = BOS.Cache.Partners.GetPartnerByCode(Partner, True)
                If PartnerRow IsNot Nothing Then
                    Dim TurnSumm As Decimal = BOS.CS.GetMTCostSaleSumByPartner(SummaType, MaterialRow.MTID, StartDate, EndDate, PartnerRow.PartID)
                    DictForPreventDoubleCalcMTRemTurn.Add(sKey, TurnSumm)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If
        Return DictForPreventDoubleCalcMTRemTurn.Item(sKey)
    End Function

End Class

''' <summary>
''' Defines three document classes on the shared FAREC_RVL_PRTInner base. Each turns the gap between
''' an asset's old and new financial sums into system-generated debit/credit entries, and each
''' exports its own fields into an exchange object. Each GenerateSystemEntries starts from the list
''' returned by the base class. When FAOperList has items, it then gets from
''' boS.CS.GetPreviousSyntAccountsByOpID the row holding the balance and depreciation accounts in
''' effect for the first operation. It adds its own entries, all in the currency boS.NCC. Analytic
''' codes are written to an entry side only when the account looked up in boS.Cache.Accounts has the
''' matching Analytic1 or Analytic2 flag set. Clone builds a fresh instance of the same class for
''' CopyDoc to fill, and PrepareToExport returns a one-element array.
''' </summary>
Public Class FAREC_Reconstruction
    Inherits FAREC_RVL_PRTInner

#Region "Конструируторы"
    ''' <summary>
    ''' Конструируторы
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <remarks></remarks>
    Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
    End Sub

    ''' <summary>
    ''' The second overload also hands the Guid mISN to the base constructor; the other overload
    ''' passes only the server.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, mISN)
    End Sub

#End Region

#Region "СКОПИРОВАТЬ В НОВЫЙ ДОКУМЕНТ"
    ''' <summary>
    ''' The result has the same concrete type and the same server as this document, so later
    ''' overrides such as GenerateSystemEntries behave as on the source; CopyDoc moves the field
    ''' values.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New FAREC_Reconstruction(boS)
        CopyDoc(newDoc)
        Return newDoc
    End Function
#End Region

#Region "Системные проводки"

    ''------------------------------------------------------------------------------------------------
    ''Процедура составления системных проводок
    ''------------------------------------------------------------------------------------------------
    Public Overrides Function GenerateSystemEntries() As System.Collections.Generic.List(Of EntriesEngine.EntriesRow)

        'в связи с необходимостью контроля корректности учета в балансовых счетах необходимо переопределять эту процедуру в наследниках для доработки (FARVL, FALIQ) 

        '-----------------------------------------
        'Родительский системы проводки
        '-----------------------------------------
        Dim tempBindingList As List(Of EntriesEngine.EntriesRow) = MyBase.GenerateSystemEntries
        ' Stays Nothing when FAOperList is empty, and every later expression that reads it falls
        ' back to an empty string in that case.
        Dim previousMoveRowWithSyntAccounts As QuataVik.Accountant.BusinessObjects.FAMOV_Movement.FAMoveSpecificationRow = Nothing

        '-----------------------------------------
        'Системные проводки по реконструкции
        '-----------------------------------------
        Dim recExpAccount As String = boS.Params.FARECExpAccount
        '-----------------------------------------

        If FAOperList.Count Then 'Показываем текущий состав аналитик в случае пользовательского их изменения или операции реконструкции
            ' A nonzero Count converts to True. Only the first operation's OpID is used, together
            ' with InvNumID, to find the accounts in effect for that operation.
            previousMoveRowWithSyntAccounts = boS.CS.GetPreviousSyntAccountsByOpID(InvNumID, FAOperList(0).OpID)
        End If

        ' The debit-side account is resolved here only to read its analytic flags; without a
        ' previous row there is nothing to look up, so the flags count as unset.
        Dim prevSyntAccount As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = If(previousMoveRowWithSyntAccounts IsNot Nothing, boS.Cache.Accounts.GetAccountByCode(previousMoveRowWithSyntAccounts.BalSyntAccount, True), Nothing)
        ' Read once so the credit side's analytic flags come from the account configured in
        ' boS.Params.FARECExpAccount.
        Dim recExpSyntAccount As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = boS.Cache.Accounts.GetAccountByCode(recExpAccount, True)

        ' Exactly one entry is appended, whatever the sums: debit the previous balance account and
        ' credit the configured expense account. SummNCC is the signed difference, so old 1000 and
        ' new 1250 give 250, while old 1000 and new 900 give -100 on the same accounts.
        tempBindingList.Add(New EntriesEngine.EntriesRow(Me) With {
                                                    .SyntAccountCodeDb = If(previousMoveRowWithSyntAccounts IsNot Nothing, previousMoveRowWithSyntAccounts.BalSyntAccount, ""),
                                                    .PartCodeDb = "", .Analytic1CodeDb = If(prevSyntAccount IsNot Nothing AndAlso prevSyntAccount.Analytic1, AnalyticGroup1, ""), .Analytic2CodeDb = If(prevSyntAccount IsNot Nothing AndAlso prevSyntAccount.Analytic2, AnalyticGroup2, ""), .CurrCodeDb = boS.NCC,
                                                    .SyntAccountCodeCr = recExpAccount,
                                                    .PartCodeCr = "", .Analytic1CodeCr = If(recExpSyntAccount IsNot Nothing AndAlso recExpSyntAccount.Analytic1, AnalyticGroup1, ""), .Analytic2CodeCr = If(recExpSyntAccount IsNot Nothing AndAlso recExpSyntAccount.Analytic2, AnalyticGroup2, ""), .CurrCodeCr = boS.NCC,
                                                    .SummNCC = (NewFinBalSum - OldFinBalSum),
                                                    .SummCurr = .SummNCC,
                                                    .Comment = Comment, .IsSystemGenerated = True
                                                    })
        ' Unlike the other two classes, this override appends its entry without calling
        ' CompactEntries on the list.
        Return tempBindingList
    End Function

#End Region

#Region "ПЕЧАТНЫЕ ФОРМЫ И ЭКСПОРТ"
    ''' <summary>
    ''' Only the balance sums and useful lives are exported for this document type; depreciation and
    ''' liquidation sums do not appear in this mapping.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        '-----------------------------------
        'Формируем ссылку на текущий экземпляр документа
        '----------------------------------
        Dim exchDoc As New QuataVik.Accountant.BusinessObjects.Exchange.FAReconstuction
        With exchDoc
            '-----------------------------------
            'ЗАГОЛОВОЧНАЯ ЧАСТЬ ДОКУМЕНТА
            '-----------------------------------
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .InvNumCode = InvNumCode
            .Department = Department
            .ResponsePersonCode = ResponsePersonCode
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            '-----------------------------------
            .NewFinBalSum = NewFinBalSum
            .NewFinUsefulLife = NewFinUslLife
            .OldFinBalSum = OldFinBalSum
            .OldFinUsefulLife = OldFinUslLife
            .NewTaxBalSum = NewTaxBalSum
            .NewTaxUsefulLife = NewTaxUslLife
            .OldTaxBalSum = OldTaxBalSum
            .OldTaxUsefulLife = OldTaxUslLife
            ' IsDraft takes the combined IsDraftOrDeleted value, so a deleted document is also
            ' exported as a draft, with IsDeleted reported separately.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' The flag is set from EntryState checked against the two system-generated states,
            ' processed and draft.
            .DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            '-----------------------------------
            'ТАБЛИЧНАЯ ЧАСТЬ ДОКУМЕНТА
            '-----------------------------------
            .ManualEntriesList = GetManualEntriesList()
            '-----------------------------------
        End With
        '-----------------------------------
        Return {exchDoc}
    End Function

#End Region

End Class

''' <summary>
''' The revaluation document's entries depend on the sign of two differences, balance and
''' depreciation, giving up to two entries per call.
''' </summary>
Public Class FARVL_Revaluation
    Inherits FAREC_RVL_PRTInner

#Region "Конструируторы"
    ''' <summary>
    ''' Конструируторы
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <remarks></remarks>
    Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
    End Sub

    ''' <summary>
    ''' Same overload pattern as the other classes: the Guid goes straight to the base constructor.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, mISN)
    End Sub

#End Region

#Region "СКОПИРОВАТЬ В НОВЫЙ ДОКУМЕНТ"
    ''' <summary>
    ''' Creates a FARVL_Revaluation rather than a base instance, so the copy keeps this class's
    ''' entry generation and export.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New FARVL_Revaluation(boS)
        CopyDoc(newDoc)
        Return newDoc
    End Function
#End Region

#Region "Системные проводки"

    ''------------------------------------------------------------------------------------------------
    ''Процедура составления системных проводок
    ''------------------------------------------------------------------------------------------------
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        ' Revaluation entries are appended after whatever the base class produced, so the list
        ' mixes both sources before compaction.
        Dim tempBindingList As List(Of EntriesEngine.EntriesRow) = MyBase.GenerateSystemEntries
        Dim previousMoveRowWithSyntAccounts As QuataVik.Accountant.BusinessObjects.FAMOV_Movement.FAMoveSpecificationRow = Nothing

        ' Same lookup as the other classes; with no operations the previous row stays Nothing, and
        ' entries get empty codes for the previous accounts.
        If FAOperList.Count Then 'Показываем текущий состав аналитик в случае пользовательского их изменения или операции реконструкции
            previousMoveRowWithSyntAccounts = boS.CS.GetPreviousSyntAccountsByOpID(InvNumID, FAOperList(0).OpID)
        End If
        '-----------------------------------------
        'Системные проводки по переоценке
        '-----------------------------------------
        GenerateRevaluationSystemEntries(tempBindingList, previousMoveRowWithSyntAccounts)
        '-----------------------------------------
        CompactEntries(tempBindingList)
        ' CompactEntries runs over the whole list, including the base class's rows, before it is
        ' returned.
        Return tempBindingList
    End Function

    ''' <summary>
    ''' Fills the given list in place; the balance and depreciation pairs are decided independently,
    ''' so zero, one or two entries are added.
    ''' </summary>
    Private Sub GenerateRevaluationSystemEntries(ByVal entriesBindingList As List(Of EntriesEngine.EntriesRow),
        ByVal previousMoveRowWithSyntAccounts As QuataVik.Accountant.BusinessObjects.FAMOV_Movement.FAMoveSpecificationRow)

        ' Both amounts are taken as absolute values because direction is expressed by swapping
        ' debit and credit below, not by sign.
        Dim Summ As Decimal = Math.Abs(NewFinBalSum - OldFinBalSum)
        ' Example: old depreciation 300 and new 360 give 60; old 360 and new 300 also give 60, and
        ' only the branch chosen differs.
        Dim FinDepSumm As Decimal = Math.Abs(NewFinDepSum - OldFinDepSum)
        '---------------------------------------------------------------------------
        'Настраиваем счета
        '---------------------------------------------------------------------------
        Dim revBalAccount As String = boS.Params.FARVLBalAccount
        ' Start empty so that an unknown revaluation account or unset flags leave its analytic
        ' codes blank.
        Dim revAnalytic1 As String = ""
        Dim revAnalytic2 As String = ""
        ' The revaluation account's flags are read once here and reused for every entry, on
        ' whichever side that account appears.
        Dim syntAccount As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = boS.Cache.Accounts.GetAccountByCode(revBalAccount, True)
        '---------------------------------------------------------------------------
        If syntAccount IsNot Nothing Then
            If syntAccount.Analytic1 Then revAnalytic1 = AnalyticGroup1
            If syntAccount.Analytic2 Then revAnalytic2 = AnalyticGroup2
        End If
        ' From here only revAnalytic1 and revAnalytic2 carry the result; the cache row is no
        ' longer needed.
        syntAccount = Nothing
        '---------------------------------------------------------------------------
        Dim prevBalSynthAccount As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = Nothing
        Dim prevDepSynthAccount As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow = Nothing
        ' Both previous accounts are resolved only when a previous row exists; otherwise their
        ' Nothing values make the analytic expressions yield empty strings.
        If previousMoveRowWithSyntAccounts IsNot Nothing Then
            prevBalSynthAccount = boS.Cache.Accounts.GetAccountByCode(previousMoveRowWithSyntAccounts.BalSyntAccount, True)
            prevDepSynthAccount = boS.Cache.Accounts.GetAccountByCode(previousMoveRowWithSyntAccounts.DepSyntAccount, True)
        End If
        '---------------------------------------------------------------------------

        '----------------------------------
        'БУ-переоценка с увеличением стоимости
        '-----------------------------------
        If (NewFinBalSum > OldFinBalSum) Then
            ' Increase in balance value, e.g. old 1000 and new 1200: debit the previous balance
            ' account and credit the revaluation account for 200.
            Dim newEntry As New EntriesEngine.EntriesRow(Me)
            With newEntry
                ' Without a previous row the debit account and its analytics are simply not
                ' assigned.
                If previousMoveRowWithSyntAccounts IsNot Nothing Then
                    .SyntAccountCodeDb = previousMoveRowWithSyntAccounts.BalSyntAccount
                    .Analytic1CodeDb = If(prevBalSynthAccount IsNot Nothing AndAlso prevBalSynthAccount.Analytic1, AnalyticGroup1, "")
                    .Analytic2CodeDb = If(prevBalSynthAccount IsNot Nothing AndAlso prevBalSynthAccount.Analytic2, AnalyticGroup2, "")
                End If
                .PartCodeDb = ""
                .CurrCodeDb = boS.NCC
                .SyntAccountCodeCr = revBalAccount
                .PartCodeCr = ""
                .Analytic1CodeCr = revAnalytic1
                .Analytic2CodeCr = revAnalytic2
                .CurrCodeCr = boS.NCC
                .SummNCC = Summ
                .SummCurr = .SummNCC
                .Comment = Comment
                .IsSystemGenerated = True
            End With
            ' Entries are added in a fixed order: balance entry first, then depreciation entry.
            entriesBindingList.Add(newEntry)
            '----------------------------------
            'БУ-переоценка с уменьшением стоимости
            '-----------------------------------
        ElseIf (NewFinBalSum < OldFinBalSum) Then
            ' Decrease in balance value mirrors the increase case, e.g. old 1200 and new 1000:
            ' debit the revaluation account and credit the previous balance account for 200.
            Dim newEntry As New EntriesEngine.EntriesRow(Me)
            With newEntry
                .SyntAccountCodeDb = revBalAccount
                .PartCodeDb = ""
                .Analytic1CodeDb = revAnalytic1
                .Analytic2CodeDb = revAnalytic2
                .CurrCodeDb = boS.NCC
                ' The credit side uses the previous balance account's own flags, which may differ
                ' from those of the revaluation account.
                If previousMoveRowWithSyntAccounts IsNot Nothing Then
                    .SyntAccountCodeCr = previousMoveRowWithSyntAccounts.BalSyntAccount
                    .Analytic1CodeCr = If(prevBalSynthAccount IsNot Nothing AndAlso prevBalSynthAccount.Analytic1, AnalyticGroup1, "")
                    .Analytic2CodeCr = If(prevBalSynthAccount IsNot Nothing AndAlso prevBalSynthAccount.Analytic2, AnalyticGroup2, "")
                End If
                .PartCodeCr = ""
                .CurrCodeCr = boS.NCC
                .SummNCC = Summ
                .SummCurr = .SummNCC
                .Comment = Comment
                .IsSystemGenerated = True
            End With
            ' Equal old and new balance sums skip both branches, so no balance entry is produced.
            entriesBindingList.Add(newEntry)
        End If

        '----------------------------------
        'БУ-переоценка с увеличением амортизации
        '-----------------------------------
        If (NewFinDepSum > OldFinDepSum) Then
            ' Increase in depreciation, e.g. old 300 and new 360: debit the revaluation account
            ' and credit the previous depreciation account for 60.
            Dim newEntry As New EntriesEngine.EntriesRow(Me)
            With newEntry
                ' The revaluation account sits on the debit side here, opposite to the balance
                ' increase case.
                .SyntAccountCodeDb = revBalAccount
                .PartCodeDb = ""
                .Analytic1CodeDb = revAnalytic1
                .Analytic2CodeDb = revAnalytic2
                .CurrCodeDb = boS.NCC
                If previousMoveRowWithSyntAccounts IsNot Nothing Then
                    .SyntAccountCodeCr = previousMoveRowWithSyntAccounts.DepSyntAccount
                    .Analytic1CodeCr = If(prevDepSynthAccount IsNot Nothing AndAlso prevDepSynthAccount.Analytic1, AnalyticGroup1, "")
                    .Analytic2CodeCr = If(prevDepSynthAccount IsNot Nothing AndAlso prevDepSynthAccount.Analytic2, AnalyticGroup2, "")
                End If
                .PartCodeCr = ""
                .CurrCodeCr = boS.NCC
                ' The depreciation amount comes from FinDepSumm, never from the balance
                ' difference.
                .SummNCC = FinDepSumm
                .SummCurr = .SummNCC
                .Comment = Comment
                .IsSystemGenerated = True
            End With
            entriesBindingList.Add(newEntry)
            '----------------------------------
            'БУ-переоценка с уменьшением амортизации
            '-----------------------------------
        ElseIf (NewFinDepSum < OldFinDepSum) Then
            ' Decrease in depreciation, e.g. old 360 and new 300: debit the previous depreciation
            ' account and credit the revaluation account for 60.
            Dim newEntry As New EntriesEngine.EntriesRow(Me)
            With newEntry
                ' Analytics on the debit side follow the previous depreciation account's flags,
                ' resolved earlier as prevDepSynthAccount.
                If previousMoveRowWithSyntAccounts IsNot Nothing Then
                    .SyntAccountCodeDb = previousMoveRowWithSyntAccounts.DepSyntAccount
                    .Analytic1CodeDb = If(prevDepSynthAccount IsNot Nothing AndAlso prevDepSynthAccount.Analytic1, AnalyticGroup1, "")
                    .Analytic2CodeDb = If(prevDepSynthAccount IsNot Nothing AndAlso prevDepSynthAccount.Analytic2, AnalyticGroup2, "")
                End If
                .PartCodeDb = ""
                .CurrCodeDb = boS.NCC
                .SyntAccountCodeCr = revBalAccount
                .PartCodeCr = ""
                .Analytic1CodeCr = revAnalytic1
                .Analytic2CodeCr = revAnalytic2
                .CurrCodeCr = boS.NCC
                .SummNCC = FinDepSumm
                .SummCurr = .SummNCC
                .Comment = Comment
                .IsSystemGenerated = True
            End With
            ' Equal depreciation sums add nothing, so a document changing only the balance yields
            ' a single revaluation entry.
            entriesBindingList.Add(newEntry)
        End If
    End Sub

#End Region

    '''' - ПЕЧАТНЫЕ ФОРМЫ И ЭКСПОРТ
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        '-----------------------------------
        'Формируем ссылку на текущий экземпляр документа
        '----------------------------------
        Dim exchDoc As New QuataVik.Accountant.BusinessObjects.Exchange.FARevaluation
        ' The revaluation export carries the most figures of the three: balance, useful life,
        ' depreciation and liquidation sums, for both the financial and tax sets.
        With exchDoc
            '-----------------------------------
            'ЗАГОЛОВОЧНАЯ ЧАСТЬ ДОКУМЕНТА
            '-----------------------------------
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .InvNumCode = InvNumCode
            .Department = Department
            .ResponsePersonCode = ResponsePersonCode
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            '-----------------------------------
            .NewFinBalSum = NewFinBalSum
            ' Old and new values are exported side by side so the receiving side holds both states
            ' of the asset.
            .NewFinUsefulLife = NewFinUslLife
            .NewFinDepSum = NewFinDepSum
            .NewFinLiqSum = NewFinLiqSum
            .OldFinBalSum = OldFinBalSum
            .OldFinUsefulLife = OldFinUslLife
            .OldFinDepSum = OldFinDepSum
            .OldFinLiqSum = OldFinLiqSum
            .NewTaxBalSum = NewTaxBalSum
            .NewTaxUsefulLife = NewTaxUslLife
            .NewTaxDepSum = NewTaxDepSum
            .NewTaxLiqSum = NewTaxLiqSum
            .OldTaxBalSum = OldTaxBalSum
            .OldTaxUsefulLife = OldTaxUslLife
            .OldTaxDepSum = OldTaxDepSum
            .OldTaxLiqSum = OldTaxLiqSum
            ' Same draft and deletion mapping as in the other exports: IsDraft also covers deleted
            ' documents.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' The flag is set from EntryState checked against the two system-generated states.
            .DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            '-----------------------------------
            'ТАБЛИЧНАЯ ЧАСТЬ ДОКУМЕНТА
            '-----------------------------------
            .ManualEntriesList = GetManualEntriesList()
            '-----------------------------------
        End With
        '-----------------------------------
        Return {exchDoc}
    End Function
End Class

''' <summary>
''' The partial liquidation document splits the balance reduction between the depreciation account
''' and a configured liquidation expense account.
''' </summary>
Public Class FAPRT_PartialLiquidation
    Inherits FAREC_RVL_PRTInner

#Region "Конструируторы"
    ''' <summary>
    ''' Конструируторы
    ''' </summary>
    ''' <param name="BOS"></param>
    ''' <remarks></remarks>
    Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
    End Sub

    ''' <summary>
    ''' The Guid overload just forwards both arguments to the base class.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, mISN)
    End Sub

#End Region

#Region "СКОПИРОВАТЬ В НОВЫЙ ДОКУМЕНТ"
    ''' <summary>
    ''' Creates a FAPRT_PartialLiquidation so the copy keeps this class's entry generation.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New FAPRT_PartialLiquidation(boS)
        CopyDoc(newDoc)
        Return newDoc
    End Function
#End Region

#Region "Системные проводки"

    ''------------------------------------------------------------------------------------------------
    ''Процедура составления системных проводок
    ''------------------------------------------------------------------------------------------------
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        ' The base class's entries come first; the partial liquidation entries are appended after
        ' them.
        Dim tempBindingList As List(Of EntriesEngine.EntriesRow) = MyBase.GenerateSystemEntries
        Dim previousMoveRowWithSyntAccounts As QuataVik.Accountant.BusinessObjects.FAMOV_Movement.FAMoveSpecificationRow = Nothing

        ' With no operations there is no previous row, and the generated entries leave the
        ' previous account codes unset.
        If FAOperList.Count Then 'Показываем текущий состав аналитик в случае пользовательского их изменения или операции реконструкции
            previousMoveRowWithSyntAccounts = boS.CS.GetPreviousSyntAccountsByOpID(InvNumID, FAOperList(0).OpID)
        End If
        '-----------------------------------------
        'Системные проводки по частичной ликвидации
        '-----------------------------------------
        GeneratePartialLiqSystemEntries(tempBindingList, previousMoveRowWithSyntAccounts)

        ' The list was already passed to CompactEntries inside GeneratePartialLiqSystemEntries, so
        ' it is returned as is.
        Return tempBindingList
    End Function

    ''' <summary>
    ''' Compares the size of the balance change with the size of the depreciation change to decide
    ''' which entries to add, then calls CompactEntries on the whole list.
    ''' </summary>
    Private Sub GeneratePartialLiqSystemEntries(ByVal entriesBindingList As List(Of EntriesEngine.EntriesRow),
        ByVal previousMoveRowWithSyntAccounts As QuataVik.Accountant.BusinessObjects.FAMOV_Movement.FAMoveSpecificationRow)

        ' Both differences are absolute values, so the branches below compare sizes only; the sign
        ' matters only in the pure-depreciation entry.
        Dim summNCC As Decimal = Math.Abs(NewFinBalSum - OldFinBalSum)
        Dim summNCCDep As Decimal = Math.Abs(NewFinDepSum - OldFinDepSum)

        ' The four codes default to empty and are filled only from the previous accounts' flags,
        ' so without a previous row they stay empty.
        Dim balAnalytic1 As String = ""
        Dim balAnalytic2 As String = ""
        Dim depAnalytic1 As String = ""
        Dim depAnalytic2 As String = ""

        Dim syntAccount As QuataVik.Accountant.BusinessObjects.Directories.AccountsCacheRow
        ' The same variable is reused for two lookups: first the previous balance account, then
        ' the previous depreciation account.
        If previousMoveRowWithSyntAccounts IsNot Nothing Then
            syntAccount = (boS.Cache.Accounts.GetAccountByCode(previousMoveRowWithSyntAccounts.BalSyntAccount, True))
            If syntAccount IsNot Nothing Then
                If syntAccount.Analytic1 Then balAnalytic1 = AnalyticGroup1
                If syntAccount.Analytic2 Then balAnalytic2 = AnalyticGroup2
            End If

            syntAccount = (boS.Cache.Accounts.GetAccountByCode(previousMoveRowWithSyntAccounts.DepSyntAccount, True))
            If syntAccount IsNot Nothing Then
                If syntAccount.Analytic1 Then depAnalytic1 = AnalyticGroup1
                If syntAccount.Analytic2 Then depAnalytic2 = AnalyticGroup2
            End If
        End If

        Dim liqAccount As String = boS.Params.FAOFFPRTExpAcc
        ' syntAccount now refers to the liquidation account, and all later analytic expressions
        ' built from it read this account's flags.
        syntAccount = boS.Cache.Accounts.GetAccountByCode(liqAccount, True)

        ' Only depreciation changed, or both changed: handled here; a change in the balance alone
        ' falls to the ElseIf below.
        If summNCCDep > 0 Then 'Есть амортизация!
            ' Balance unchanged: one entry on the previous depreciation account, with an empty
            ' credit account code.
            If summNCC = 0 Then 'Чистая амортизация
                Dim newEntry As New EntriesEngine.EntriesRow(Me)
                With newEntry
                    If previousMoveRowWithSyntAccounts IsNot Nothing Then
                        .SyntAccountCodeDb = previousMoveRowWithSyntAccounts.DepSyntAccount
                        .Analytic1CodeDb = depAnalytic1
                        .Analytic2CodeDb = depAnalytic2
                    End If
                    .PartCodeDb = ""
                    .CurrCodeDb = boS.NCC
                    .SyntAccountCodeCr = ""
                    .PartCodeCr = ""
                    .CurrCodeCr = boS.NCC
                    ' Unlike the other amounts, this one is signed: old depreciation 400 and new
                    ' 300 give -100.
                    .SummNCC = NewFinDepSum - OldFinDepSum
                    .SummCurr = .SummNCC
                    .Comment = Comment
                    .IsSystemGenerated = True
                End With
                entriesBindingList.Add(newEntry)
            Else '--Остаточная стоимость есть

                'Убираем остаточную стоимость в расходы
                Dim newEntry As New EntriesEngine.EntriesRow(Me)
                ' The write-off amount is the smaller of the two changes, e.g. balance change 300
                ' and depreciation change 200 give 200, debiting depreciation and crediting
                ' balance.
                With newEntry
                    If previousMoveRowWithSyntAccounts IsNot Nothing Then
                        .SyntAccountCodeDb = previousMoveRowWithSyntAccounts.DepSyntAccount
                        .Analytic1CodeDb = depAnalytic1
                        .Analytic2CodeDb = depAnalytic2
                        .SyntAccountCodeCr = previousMoveRowWithSyntAccounts.BalSyntAccount
                        .Analytic1CodeCr = balAnalytic1
                        .Analytic2CodeCr = balAnalytic2
                    End If
                    .PartCodeDb = ""
                    .CurrCodeDb = boS.NCC
                    .PartCodeCr = ""
                    .CurrCodeCr = boS.NCC
                    ' Taking the smaller value keeps this entry within both changes; any remainder
                    ' goes to one of the two entries below.
                    .SummNCC = If(summNCC > summNCCDep, summNCCDep, summNCC)
                    .SummCurr = .SummNCC
                    .Comment = Comment
                    .IsSystemGenerated = True
                End With
                entriesBindingList.Add(newEntry)

                ' Balance change larger than depreciation change: the rest is booked as an
                ' expense, e.g. 300 - 200 = 100 debited to the liquidation account.
                If summNCC > summNCCDep Then 'Было уменьшение остаточной стоимости
                    Dim liqEntry As New EntriesEngine.EntriesRow(Me)
                    With liqEntry
                        .SyntAccountCodeDb = liqAccount
                        .Analytic1CodeDb = If(syntAccount IsNot Nothing AndAlso syntAccount.Analytic1, AnalyticGroup1, "")
                        .Analytic2CodeDb = If(syntAccount IsNot Nothing AndAlso syntAccount.Analytic2, AnalyticGroup2, "")
                        .PartCodeDb = ""
                        .CurrCodeDb = boS.NCC
                        If previousMoveRowWithSyntAccounts IsNot Nothing Then
                            .SyntAccountCodeCr = previousMoveRowWithSyntAccounts.BalSyntAccount
                            .Analytic1CodeCr = balAnalytic1
                            .Analytic2CodeCr = balAnalytic2
                        End If
                        .PartCodeCr = ""
                        .CurrCodeCr = boS.NCC
                        ' Always positive here, because this branch runs only when summNCC exceeds
                        ' summNCCDep.
                        .SummNCC = summNCC - summNCCDep
                        .SummCurr = .SummNCC
                        .Comment = Comment
                        .IsSystemGenerated = True
                    End With
                    entriesBindingList.Add(liqEntry)
                ElseIf summNCC < summNCCDep Then '--Было увеличение остаточной стоимости
                    ' Depreciation change larger, e.g. balance change 150 and depreciation change
                    ' 200: a further entry of 50 on the depreciation account with an empty credit
                    ' account. Equal changes add neither entry.
                    Dim depEntry As New EntriesEngine.EntriesRow(Me)
                    With depEntry
                        If previousMoveRowWithSyntAccounts IsNot Nothing Then
                            .SyntAccountCodeDb = previousMoveRowWithSyntAccounts.DepSyntAccount
                            .Analytic1CodeDb = depAnalytic1
                            .Analytic2CodeDb = depAnalytic2
                        End If
                        .PartCodeDb = ""
                        .CurrCodeDb = boS.NCC
                        .SyntAccountCodeCr = ""
                        .PartCodeCr = ""
                        .CurrCodeCr = boS.NCC
                        .SummNCC = summNCCDep - summNCC
                        .SummCurr = .SummNCC
                        .Comment = Comment
                        .IsSystemGenerated = True
                    End With
                    entriesBindingList.Add(depEntry)
                End If
            End If
        ElseIf Math.Abs(NewFinBalSum - OldFinBalSum) > 0 Then 'Нет амортизации только вернули деньги
            ' No depreciation change but the balance changed: the full difference goes from the
            ' previous balance account to the liquidation account.
            Dim newEntry As New EntriesEngine.EntriesRow(Me)
            With newEntry
                .SyntAccountCodeDb = liqAccount
                .Analytic1CodeDb = If(syntAccount IsNot Nothing AndAlso syntAccount.Analytic1, AnalyticGroup1, "")
                .Analytic2CodeDb = If(syntAccount IsNot Nothing AndAlso syntAccount.Analytic2, AnalyticGroup2, "")
                .PartCodeDb = ""
                .CurrCodeDb = boS.NCC
                If previousMoveRowWithSyntAccounts IsNot Nothing Then
                    .SyntAccountCodeCr = previousMoveRowWithSyntAccounts.BalSyntAccount
                    .Analytic1CodeCr = balAnalytic1
                    .Analytic2CodeCr = balAnalytic2
                End If
                .PartCodeCr = ""
                .CurrCodeCr = boS.NCC
                ' Recomputed but equal to summNCC, e.g. old 1000 and new 800 give 200.
                .SummNCC = Math.Abs(NewFinBalSum - OldFinBalSum)
                .SummCurr = .SummNCC
                .Comment = Comment
                .IsSystemGenerated = True
            End With
            entriesBindingList.Add(newEntry)
        End If
        ' Runs once after all branches, over every entry in the list, including the base class's
        ' rows.
        CompactEntries(entriesBindingList)
    End Sub

#End Region

    ' '' - ПЕЧАТНЫЕ ФОРМЫ И ЭКСПОРТ
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        '-----------------------------------
        'Формируем ссылку на текущий экземпляр документа
        '----------------------------------
        Dim exchDoc As New QuataVik.Accountant.BusinessObjects.Exchange.FAPartialLiquidation
        ' Exports the balance, useful life and depreciation sums for both sets, but no liquidation
        ' sums, unlike the revaluation export.
        With exchDoc
            '-----------------------------------
            'ЗАГОЛОВОЧНАЯ ЧАСТЬ ДОКУМЕНТА
            '-----------------------------------
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .InvNumCode = InvNumCode
            .Department = Department
            .ResponsePersonCode = ResponsePersonCode
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            '-----------------------------------
            .NewFinBalSum = NewFinBalSum
            .NewFinUsefulLife = NewFinUslLife
            .NewFinDepSum = NewFinDepSum
            .OldFinBalSum = OldFinBalSum
            .OldFinUsefulLife = OldFinUslLife
            .OldFinDepSum = OldFinDepSum
            .NewTaxBalSum = NewTaxBalSum
            .NewTaxUsefulLife = NewTaxUslLife
            .NewTaxDepSum = NewTaxDepSum
            .OldTaxBalSum = OldTaxBalSum
            .OldTaxUsefulLife = OldTaxUslLife
            .OldTaxDepSum = OldTaxDepSum
            ' Same draft mapping as in the other exports: deleted documents are also marked as
            ' drafts.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            .DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            '-----------------------------------
            'ТАБЛИЧНАЯ ЧАСТЬ ДОКУМЕНТА
            '-----------------------------------
            .ManualEntriesList = GetManualEntriesList()
            '-----------------------------------
        End With
        '-----------------------------------
        Return {exchDoc}
    End Function

End Class

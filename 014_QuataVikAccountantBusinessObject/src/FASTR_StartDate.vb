' Holds a document that sets starting values for fixed-asset inventory items: useful life,
' liquidation value and whether depreciation runs, on the financial and tax scales, with a
' deferred-income life shown alongside. Load rebuilds the grid rows by adding each calculation row
' stored through FAEngine to the item's remainders. Store checks the rows and turns each one into
' a calculation row holding the difference from the item's current remainders, plus a depreciation
' row. It then writes an operation row and those rows through FAEngine, rewrites each item's
' remainder record and only then calls the base Store. The delete paths undo the remainder changes
' by recomputing them from the item's last calculation documents. Drafts go through StoreToDraft
' into separate draft tables instead.
Imports QuataVik.Core

''' <summary>
''' Задание начальных данных
''' </summary>
Public Class FASTR_StartDate
    Inherits Document

#Region "Declarations"

    ''' <summary>
    ''' Rows the user edits in the grid. Load appends to this list, and Store refuses an empty list
    ''' unless it is saving a draft.
    ''' </summary>
    Public Property FASTRList As List(Of FASTRSpecificationRow)
    ''' <summary> Список строк с операциями по конкретному документу. Типизированный аналог свойства OpIDList. </summary>
    Protected Friend Property FAOperList As List(Of FAEngine.FAOperationRow)
    ''' <summary>
    ''' Calculation rows for this document; each holds the difference between the entered values and
    ''' the item's remainders, not absolute values. Store and StoreToDraft replace the whole list.
    ''' </summary>
    Protected Friend Property FACalcList As List(Of FAEngine.FACalcRow)
    ''' <summary>
    ''' Depreciation rows for this document, one per item after a posting Store. Their financial
    ''' sums give the document Summ and the system entries.
    ''' </summary>
    Protected Friend Property FAAMTList As List(Of FAEngine.FAAMTRow)
    ''' <summary>
    ''' Set once new operation, calc or AMT rows have been written, so that after MyBase.Store the
    ''' three lists are copied back to FAEngine.
    ''' </summary>
    Private IsReloadFAEngineLists As Boolean = False

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Guid.Empty makes the other constructor skip Load, so the result is an unsaved document with
    ''' empty lists.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True)
        ' The lists are created before Load because Load appends to FASTRList rather than
        ' replacing it.
        FAOperList = New List(Of FAEngine.FAOperationRow)
        FASTRList = New List(Of FASTRSpecificationRow)
        FACalcList = New List(Of FAEngine.FACalcRow)
        FAAMTList = New List(Of FAEngine.FAAMTRow)
        If mISN <> Guid.Empty Then Load(mISN)
        ' Captured once, after any load; Store uses it to decide whether every grid row is fully
        ' validated.
        StateNewOrDraftOrDeleted = Not StoredInDb OrElse Me.IsDraftOrDeleted
    End Sub

#End Region

#Region "Document functions"

    ''' <summary>
    ''' Only the common header fields go through the body writer and reader; the specification rows
    ''' are rebuilt in Load from the FAEngine lists.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
    End Sub

    ''' <summary>
    ''' Adds up only FinDepSum, so tax depreciation has no effect on the document total. Example:
    ''' rows of 120.50 and 79.50 give 200.00, and an empty list gives 0.
    ''' </summary>
    Private Function CalcFAAMTListSumm() As Decimal
        Dim currentSumm As Decimal = 0
        For Each tmpFAAMTRow In FAAMTList
            currentSumm += tmpFAAMTRow.FinDepSum
        Next
        Return currentSumm
    End Function

    Public Overrides Sub Load(ByVal mISN As Guid)
        ' The FAEngine lists are read only after the base load has run for this ID.
        MyBase.Load(mISN)
        FAOperList = FAEngine.FAOperList
        FACalcList = FAEngine.FACalcList
        ' Calc rows store differences, so the shown value is remainder plus difference. Example: a
        ' FinUslLifeRem of 24 with a stored FinUslLife of 12 shows 36.
        For Each tmpFACalc In FACalcList
            Dim tmpFASTRRow As New FASTRSpecificationRow(Me)
            tmpFASTRRow.InvNumID = tmpFACalc.InvNumID
            tmpFASTRRow.InvNumCode = tmpFACalc.InvNumCode
            tmpFASTRRow.InvNumCaption = tmpFACalc.InvNumCaption
            tmpFASTRRow.RowNum = tmpFACalc.RowNum
            With tmpFASTRRow
                Dim tmpFAInvNumState As FAInvNumState
                ' A draft or deleted document has no posted operation, so the item's latest state
                ' is the base. A posted document uses the remainders calculated up to its own
                ' operation ID, so later operations do not change what it shows.
                If Me.IsDraftOrDeleted Then
                    tmpFAInvNumState = BOS.CS.GetFAInvNumLastState(tmpFACalc.InvNumID)
                Else
                    tmpFAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(tmpFACalc.InvNumID, New FAInvNumState, tmpFACalc.OpID, False)
                End If
                ' CType to Short throws OverflowException if the sum falls outside the Int16
                ' range.
                .FinUslLife = CType(tmpFAInvNumState.FinUslLifeRem + tmpFACalc.FinUslLife, Short)
                .FinLiqSum = tmpFAInvNumState.FinLiqRem + tmpFACalc.FinLiqSum
                .FinIsDepreciate = tmpFACalc.FinIsDepreciate
                .TaxUslLife = CType(tmpFAInvNumState.TaxUslLifeRem + tmpFACalc.TaxUslLife, Short)
                .TaxLiqSum = tmpFAInvNumState.TaxLiqRem + tmpFACalc.TaxLiqSum
                .TaxIsDepreciate = tmpFACalc.TaxIsDepreciate
                .DefIncUslLife = CType(tmpFAInvNumState.DefIncUslLifeRem + tmpFACalc.DefIncUslLife, Short)
                .DefIncIsDepreciate = tmpFACalc.DefIncIsDepreciate
            End With
            FASTRList.Add(tmpFASTRRow)
        Next
        FAAMTList = FAEngine.FAAMTList
    End Sub

    ''' <summary>
    ''' Order matters here: period check, row checks, calculation rows, entries, order number,
    ''' rewrite or reversal of the item records, FAEngine writes, base Store, and finally copying
    ''' the lists back to FAEngine.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        Dim IsOpEquals As Boolean = False
        ' The document date must fall in an open working period; "Date" names the field the error
        ' is reported against.
        BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

        RemoveIllegalChars()

        ' An empty list is allowed only for drafts, because posting needs at least one item to
        ' compute from.
        If Not sr.MakeDraft AndAlso FASTRList.Count = 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty,
                                    Resources.Resources.FAInvNumsUnion), "FASTRList")
        End If
        ' Rows of a document already posted skip full grid validation; the duplicate check below
        ' runs in every case.
        If StateNewOrDraftOrDeleted Then DocumentGridRow.ValidateList(FASTRList, Nothing, Nothing)
        ValidateRepeatedRows()
        Dim newFAOperList As List(Of FAEngine.FAOperationRow) = New List(Of FAEngine.FAOperationRow)
        If Not sr.MakeDraft Then
            ' Calculation rows are rebuilt only when posting a new document or a draft. Re-saving
            ' a posted document keeps its calc and AMT lists and later updates only the operation
            ' row.
            If Not StoredInDb OrElse Me.IsDraftOrDeleted Then
                Dim newOperationRow As New FAEngine.FAOperationRow
                newOperationRow.Date = DocDate
                ' StoreToDraft writes the same operation code.
                newOperationRow.Op = "STR"
                newFAOperList.Add(newOperationRow)
                Dim newFACalcList As New List(Of FAEngine.FACalcRow)
                Dim newFACalcRow As FAEngine.FACalcRow
                Dim dFinUslLife As Int16 ' на сколько отличается новый срок использования от остатка в связи с прошлыми выполненными расчетами (он сброшен в 0 в последнем расчете), для которых сейчас документ оформляется в переделанном виде
                Dim dTaxUslLife As Int16
                Dim dFinUslLifeManual As Int16 ' на сколько отличается новый срок использования от остатка в связи с предыдущими оформлениями в режиме редактирования элемента, их нельзя не учитывать, так как OpIDList в конверсионном режиме пустой
                Dim dTaxUslLifeManual As Int16
                Dim TotalFinUslLife As Int16
                Dim TotalTaxUslLife As Int16
                Dim newFAAMTList As List(Of FAEngine.FAAMTRow) = New List(Of FAEngine.FAAMTRow)
                Dim tmpFAAMT As FAEngine.FAAMTRow
                ' These are declared once outside the loop and passed to CalcDepreciation for each
                ' item; the values they hold after that call are stored on the AMT row and the
                ' grid row.
                Dim FinDepSum As Decimal = 0
                Dim TaxDepSum As Decimal = 0

                For Each tmpFASTRRow In FASTRList
                    'формирование строки списка расчетов и сопутствующий расчет ДатаПоследнегоРасчета в строке FAInvNum и расчета в связи с введением начальных сумм
                    newFACalcRow = New FAEngine.FACalcRow
                    With newFACalcRow
                        'строка "FAEngine.FACalcRow" не содержит поля InvNum, но содержит поля InvNumID и InvNumCode, которые могут не заполняться одновременно
                        .InvNumID = If(tmpFASTRRow.InvNumID > 0, tmpFASTRRow.InvNumID, GetInvNumIDFromInvNumCode(BOS, tmpFASTRRow.InvNumCode, Nothing))
                        tmpFASTRRow.InvNumID = .InvNumID
                        .InvNumCode = tmpFASTRRow.InvNumCode
                        ' The exclusive transaction lock on the item is taken before its state is
                        ' read, so the remainders used for the differences come from under the
                        ' lock.
                        BOS.AppLock("FAInvNum", .InvNumID.ToString, String.Format(Resources.Resources.FAInvNumResourceLocked, .InvNumCode), "Exclusive", "Transaction", 0, "public")

                        tmpFASTRRow.FAInvNumLastState = BOS.CS.GetFAInvNumLastState(.InvNumID)

                        ' A last state of "4" stops the store with the FAInvNumAlreadyIsOFF
                        ' message. A depreciation run after DocDate is refused, since this
                        ' document would fall before it. A run on the same date sets IsOpEquals,
                        ' which later decides whether the order number is renewed.
                        If tmpFASTRRow.FAInvNumLastState.State = "4" Then
                            Throw New ASException(String.Format(Resources.Resources.FAInvNumAlreadyIsOFF, tmpFASTRRow.InvNumCode))
                        ElseIf tmpFASTRRow.FAInvNumLastState.AMTLastDate > DocDate Then
                            Throw New ASException(String.Format(Resources.Resources.FAOpDateOpLastDate, tmpFASTRRow.InvNumCode, tmpFASTRRow.FAInvNumLastState.AMTLastDate.FormatDDMMYY), "Date")
                        ElseIf tmpFASTRRow.FAInvNumLastState.AMTLastDate = DocDate Then
                            IsOpEquals = True
                        End If

                        dFinUslLife = 0
                        dTaxUslLife = 0
                        dFinUslLifeManual = 0
                        dTaxUslLifeManual = 0

                        With tmpFASTRRow.FAInvNumLastState
                            If .FinIsDepreciate Then        'если ранее был запущен расчет, то изменения коснутся последней выполненной операции до изменений, которую нужно дополнить расчетом второй операцией
                                ' DateDiff "m" counts the calendar-month boundaries between the
                                ' last calculation and DocDate. The manual adjustment is minus
                                ' that count, capped at the remainder. Example: remainder 10 and 3
                                ' months give -3; remainder 2 and 3 months give -2, so the total
                                ' cannot go below 0.
                                dFinUslLife = CType(DateAndTime.DateDiff("m", .FinCalcLastDate, DocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), Int16)
                                If dFinUslLife <> 0 Then
                                    If .FinUslLifeRem - dFinUslLife >= 0 Then
                                        dFinUslLifeManual = CType(-dFinUslLife, Int16)
                                    Else
                                        dFinUslLifeManual = CType(-.FinUslLifeRem, Int16)
                                    End If
                                End If
                            End If

                            If .TaxIsDepreciate Then
                                ' The tax scale uses the same month count and cap, based on
                                ' TaxCalcLastDate and TaxUslLifeRem.
                                dTaxUslLife = CType(DateAndTime.DateDiff("m", .TaxCalcLastDate, DocDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1), Int16)
                                If dTaxUslLife <> 0 Then
                                    If .TaxUslLifeRem - dTaxUslLife >= 0 Then
                                        dTaxUslLifeManual = CType(-dTaxUslLife, Int16)
                                    Else
                                        dTaxUslLifeManual = CType(-.TaxUslLifeRem, Int16)
                                    End If
                                End If
                            End If
                        End With

                        ' The remainder after the elapsed months are taken off: the base the
                        ' entered life is compared with. With remainder 10 and adjustment -3 this
                        ' is 7.
                        TotalFinUslLife = CType(tmpFASTRRow.FAInvNumLastState.FinUslLifeRem + dFinUslLifeManual, Int16)
                        TotalTaxUslLife = CType(tmpFASTRRow.FAInvNumLastState.TaxUslLifeRem + dTaxUslLifeManual, Int16)

                        ' In convert mode the difference is simply entered life minus current
                        ' remainder. Otherwise the item must have a last financial calculation
                        ' document, or the store fails as if the item did not exist.
                        If BOS.ConvertMode Then
                            .FinUslLife = CType(tmpFASTRRow.FinUslLife - tmpFASTRRow.FAInvNumLastState.FinUslLifeRem, Int16)
                        Else
                            Dim FAOwner As Boolean
                            Dim FARegPlanLastCalcDocGuid As Guid
                            BOS.CS.GetFAFinLastCalcDocument(tmpFASTRRow.InvNumID, FAOwner, FARegPlanLastCalcDocGuid, Nothing, True)
                            If FARegPlanLastCalcDocGuid = Guid.Empty Then Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist, tmpFASTRRow.InvNumCode.Trim))
                            Dim tmpFASOperationCalcSumms As FAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(tmpFASTRRow.InvNumID, New FAInvNumState, BOS.CS.GetMaxOpIDByDocGuid(FARegPlanLastCalcDocGuid), True)
                            ' Difference = adjustment + (current remainder - remainder at the last
                            ' calculation document) + (entered - total). Example: adjustment -3,
                            ' remainder 10 now and 12 at that document, total 7 and entered 20
                            ' give -3 - 2 + 13 = 8.
                            .FinUslLife = CType(dFinUslLifeManual + (tmpFASTRRow.FAInvNumLastState.FinUslLifeRem - tmpFASOperationCalcSumms.FinUslLifeRem) + (tmpFASTRRow.FinUslLife - TotalFinUslLife), Int16)
                        End If

                        If BOS.ConvertMode Then
                            .TaxUslLife = CType(tmpFASTRRow.TaxUslLife - tmpFASTRRow.FAInvNumLastState.TaxUslLifeRem, Int16)
                        Else
                            Dim TaxOwner As Boolean
                            Dim TaxRegPlanLastCalcDocGuid As System.Guid
                            BOS.CS.GetFATaxLastCalcDocument(tmpFASTRRow.InvNumID, TaxOwner, TaxRegPlanLastCalcDocGuid, Nothing, True)
                            If TaxRegPlanLastCalcDocGuid = Guid.Empty Then Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist, tmpFASTRRow.InvNumCode.Trim))
                            Dim tmpFAOperationCalcSumms As FAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(tmpFASTRRow.InvNumID, New FAInvNumState, BOS.CS.GetMaxOpIDByDocGuid(TaxRegPlanLastCalcDocGuid), True)
                            ' The tax difference is built the same way from the last tax
                            ' calculation document and the tax remainders.
                            .TaxUslLife = CType(dTaxUslLifeManual + (tmpFASTRRow.FAInvNumLastState.TaxUslLifeRem - tmpFAOperationCalcSumms.TaxUslLifeRem) + (tmpFASTRRow.TaxUslLife - TotalTaxUslLife), Int16)
                        End If

                        Dim IsOpFinEquals As Boolean = True
                        ' Liquidation values are also stored as differences from the current
                        ' remainders; entering the current value gives 0.
                        .FinLiqSum = tmpFASTRRow.FinLiqSum - tmpFASTRRow.FAInvNumLastState.FinLiqRem
                        .TaxLiqSum = tmpFASTRRow.TaxLiqSum - tmpFASTRRow.FAInvNumLastState.TaxLiqRem
                        .FinIsDepreciate = tmpFASTRRow.FinIsDepreciate
                        .TaxIsDepreciate = tmpFASTRRow.TaxIsDepreciate
                        ' A scale counts as unchanged only when the entered life equals the
                        ' adjusted total, the liquidation difference is 0 and the depreciate flag
                        ' matches the item's state (the Xor is False). Otherwise the flag keeps
                        ' the value the new calc row already had.
                        If tmpFASTRRow.FinUslLife = TotalFinUslLife AndAlso .FinLiqSum = 0 AndAlso Not (.FinIsDepreciate Xor tmpFASTRRow.FAInvNumLastState.FinIsDepreciate) Then .FinIsDataChanged = False
                        If tmpFASTRRow.TaxUslLife = TotalTaxUslLife AndAlso .TaxLiqSum = 0 AndAlso Not (.TaxIsDepreciate Xor tmpFASTRRow.FAInvNumLastState.TaxIsDepreciate) Then .TaxIsDataChanged = False
                        ' A row that changes nothing on either scale stops the store, naming its
                        ' code.
                        If Not .FinIsDataChanged AndAlso Not .TaxIsDataChanged Then
                            If IsOpFinEquals Then Throw New ASException(String.Format(Resources.Resources.FAOpSTREquels, .InvNumCode), "FASTRList")
                        End If

                        ' The flags are copied to the grid row because the remainder update below
                        ' reads them from there, not from the calc row.
                        tmpFASTRRow.FinIsDataChanged = .FinIsDataChanged
                        tmpFASTRRow.TaxIsDataChanged = .TaxIsDataChanged
                        tmpFASTRRow.DefIncIsDataChanged = .DefIncIsDataChanged
                    End With
                    newFACalcList.Add(newFACalcRow)

                    ' One AMT row per item carries the department, responsible employee and
                    ' expense account from the current state. GenerateSystemEntries later debits
                    ' that expense account.
                    tmpFAAMT = New FAEngine.FAAMTRow
                    With tmpFAAMT
                        .InvNumID = tmpFASTRRow.InvNumID
                        .Department = tmpFASTRRow.FAInvNumLastState.Department
                        .EmplIDResp = tmpFASTRRow.FAInvNumLastState.EmplIDResp
                        .ExpSyntAccount = tmpFASTRRow.FAInvNumLastState.ExpSyntAccount
                        BOS.CS.CalcDepreciation(DocDate, .InvNumID, tmpFASTRRow.FAInvNumLastState,
                                FinDepSum, TaxDepSum)
                        ' Balance minus full depreciation minus this run's depreciation must still
                        ' cover the new liquidation value (old remainder plus difference).
                        ' Example: balance 1000, depreciation 600 plus 100 leave 300, so entering
                        ' 350 fails.
                        If tmpFASTRRow.FAInvNumLastState.FinBalRem - tmpFASTRRow.FAInvNumLastState.FinFullDepRem - FinDepSum - tmpFASTRRow.FAInvNumLastState.FinLiqRem - newFACalcRow.FinLiqSum < 0 Then
                            Throw New ASException(String.Format(Resources.Resources.InvalidLiqSum,
                                    tmpFASTRRow.InvNumCode,
                                    Resources.Resources.FAFinLiquidationValue))
                        End If
                        ' The same check is made on the tax figures, with its own message caption.
                        If tmpFASTRRow.FAInvNumLastState.TaxBalRem - tmpFASTRRow.FAInvNumLastState.TaxFullDepRem - TaxDepSum - tmpFASTRRow.FAInvNumLastState.TaxLiqRem - newFACalcRow.TaxLiqSum < 0 Then
                            Throw New ASException(String.Format(Resources.Resources.InvalidLiqSum,
                                    tmpFASTRRow.InvNumCode,
                                    Resources.Resources.FATaxLiquidationValue))
                        End If
                        .FinDepSum = FinDepSum
                        .TaxDepSum = TaxDepSum
                        tmpFASTRRow.FinDepSum = FinDepSum
                        tmpFASTRRow.TaxDepSum = TaxDepSum
                        .IsOpAMT = True
                        newFAAMTList.Add(tmpFAAMT)
                    End With 'tmpFAAMT
                Next 'tmpFASTRRow
                ' The document's lists are replaced only after every row has passed, so an
                ' exception leaves the previous lists in place.
                FACalcList = newFACalcList
                FAAMTList = newFAAMTList
            End If
        End If
        ' Entries are rebuilt only when asked for and the regeneration check passes. An import in
        ' the regenerate-or-delete mode clears the entry list without adding new entries.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim newWiringEntries As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each tmpEntry In newWiringEntries
                AddNewEntry(tmpEntry)
            Next
        ElseIf sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
            SetNewEntryList()
        End If
        ' When ProcessStoreMode reports the save as handled, the rest is skipped, including the
        ' base Store.
        If Not ProcessStoreMode(sr) Then
            ' A new document or a changed date gets a fresh order number. On the same date as an
            ' item's last depreciation, the number is also renewed if another document for any of
            ' the rows has a higher one.
            If Not StoredInDb OrElse DocDate <> OldDocDate Then
                DocOrderNum = GetDocOrderNum()
            ElseIf Not sr.MakeDraft Then
                If IsOpEquals Then
                    For Each tmpFASTRRow In FASTRList
                        If ExistsDocWithBiggerOrderNum(BOS, tmpFASTRRow.InvNumID, tmpFASTRRow.InvNumCode, DocDate, DocOrderNum) Then
                            DocOrderNum = GetDocOrderNum()
                            Exit For
                        End If
                    Next
                End If
            End If
            ' A stored draft first has its draft records removed. A posted document being turned
            ' into a draft has its effects undone by InnerDelete for all items (-1), while the
            ' document itself is kept.
            If StoredInDb Then
                If Me.IsDraftOrDeleted Then
                    InnerDeleteDraft(False, False, -1)
                ElseIf sr.MakeDraft Then
                    InnerDelete(False, False, -1)
                End If
            End If

            If Not sr.MakeDraft Then
                Summ = CalcFAAMTListSumm()
                ' Re-saving a posted document only updates the existing operation row; the calc,
                ' AMT and remainder data stay as they were.
                If StoredInDb AndAlso Not Me.IsDraftOrDeleted Then
                    FAEngine.UpdateFAOperationRow(FAOperList)
                Else
                    ' The operation row must be inserted first, because its generated OpID is
                    ' stamped on every calc and AMT row before they are inserted.
                    Dim newOpID As Int64 = -1
                    FAEngine.AddFAOperationRow(newFAOperList)
                    newOpID = newFAOperList(0).OpID
                    For Each tmpFACalcRow In FACalcList
                        tmpFACalcRow.OpID = newOpID
                    Next
                    FAEngine.AddFACalcRow(FACalcList)
                    For Each tmpFAAMTRow In FAAMTList
                        tmpFAAMTRow.OpID = newOpID
                    Next
                    FAEngine.AddFAAMTRow(FAAMTList)
                    Dim FinUsefulDepSum As Decimal = 0
                    Dim TaxUsefulDepSum As Decimal = 0
                    Dim DefIncUsefulDepSum As Decimal = 0
                    ' Each item's remainder record is rewritten from the state read during
                    ' calculation, together with this document's figures.
                    For Each tmpFASTRRow In FASTRList
                        With tmpFASTRRow.FAInvNumLastState
                            ' New accumulated financial depreciation = full depreciation so far +
                            ' this run's sum. Example: 600 + 100 = 700.
                            FinUsefulDepSum = .FinFullDepRem + tmpFASTRRow.FinDepSum
                            ' The liquidation remainders become the entered absolute values, which
                            ' are then passed to UpdateFARestNew.
                            .FinLiqRem = tmpFASTRRow.FinLiqSum
                            TaxUsefulDepSum = .TaxFullDepRem + tmpFASTRRow.TaxDepSum
                            DefIncUsefulDepSum = .DefIncFullDepRem + tmpFASTRRow.DefIncDepSum
                            .TaxLiqRem = tmpFASTRRow.TaxLiqSum
                            ' For each scale whose data changed, the calculation date becomes
                            ' DocDate, the life becomes the entered value and the depreciation
                            ' remainder becomes the new accumulated sum. An unchanged scale keeps
                            ' its stored values.
                            FAEngine.UpdateFARestNew(tmpFASTRRow.InvNumID, .MoveLastDate, .State,
                                                     .Department, .EmplIDResp,
                                                     .BalSyntAccount, .DepSyntAccount, .ExpSyntAccount,
                                                     .DefIncBalSyntAccount, .DefIncDepSyntAccount,
                                                     .DefIncExpSyntAccount,
                                                     If(tmpFASTRRow.FinIsDataChanged, DocDate, .FinCalcLastDate),
                                                     .FinBalRem, tmpFASTRRow.FinIsDepreciate,
                                                     .FinLiqRem, If(tmpFASTRRow.FinIsDataChanged, tmpFASTRRow.FinUslLife, .FinUslLifeRem),
                                                     If(tmpFASTRRow.FinIsDataChanged, FinUsefulDepSum, .FinDepRem),
                                                     If(tmpFASTRRow.TaxIsDataChanged, DocDate, .TaxCalcLastDate), .TaxBalRem, tmpFASTRRow.TaxIsDepreciate,
                                                     .TaxLiqRem, If(tmpFASTRRow.TaxIsDataChanged, tmpFASTRRow.TaxUslLife, .TaxUslLifeRem),
                                                     If(tmpFASTRRow.TaxIsDataChanged, TaxUsefulDepSum, .TaxDepRem),
                                                     If(tmpFASTRRow.DefIncIsDataChanged, DocDate, .DefIncCalcLastDate), .DefIncBalRem, tmpFASTRRow.DefIncIsDepreciate,
                                                     If(tmpFASTRRow.DefIncIsDataChanged, tmpFASTRRow.DefIncUslLife, .DefIncUslLifeRem),
                                                     If(tmpFASTRRow.DefIncIsDataChanged, DefIncUsefulDepSum, .DefIncDepRem), DocDate, FinUsefulDepSum, TaxUsefulDepSum, DefIncUsefulDepSum)
                        End With
                    Next
                    ' The document now points at the new operation row, and the flag makes the
                    ' lists go back to FAEngine after the base Store.
                    FAOperList = newFAOperList
                    IsReloadFAEngineLists = True
                End If
            Else
                ' Drafts carry no total; StoreToDraft writes their operation and draft rows.
                Summ = 0
                StoreToDraft()
            End If
            ' A single-row document records that item's ID as CrPartnerID; any other count stores
            ' -1.
            If FASTRList.Count = 1 Then
                CrPartnerID = FASTRList(0).InvNumID
            Else
                CrPartnerID = -1
            End If
            MyBase.Store(sr)
            ' The lists are copied back after the base Store, and not at all in convert mode.
            If IsReloadFAEngineLists AndAlso Not BOS.ConvertMode Then
                FAEngine.FAOperList = FAOperList
                FAEngine.FACalcList = FACalcList
                FAEngine.FAAMTList = FAAMTList
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares every pair of rows by trimmed code and skips a row only when it meets itself. "A1 "
    ''' and "A1" count as duplicates; each pair is checked twice, so the cost grows with the square
    ''' of the row count.
    ''' </summary>
    Private Sub ValidateRepeatedRows()
        For Each tmpFASTRRow In FASTRList
            Dim InvNumCode As String = tmpFASTRRow.InvNumCode
            For Each tmpCheckFASTRRow In FASTRList
                If tmpFASTRRow Is tmpCheckFASTRRow Then Continue For
                If InvNumCode.Trim = tmpCheckFASTRRow.InvNumCode.Trim Then Throw New ASException(String.Format(Resources.Resources.ValidFAInvNumCodeDuplicated, InvNumCode), "FASTRList")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Удаление соответствующей строки списка ОС таблицы FAInvNum
    ''' </summary>
    Public Sub DeleteOneRecord(ByVal intInvNumID As Integer)
        ' Undoes the document for one item by removing only that item's transactions; the document
        ' itself is never deleted here.
        If Me.IsDraftOrDeleted Then
            InnerDeleteDraft(False, False, intInvNumID)
        Else
            InnerDelete(False, False, intInvNumID)
        End If
    End Sub

    ''' <summary>
    ''' A draft never changed any item's remainders, so removing it is enough. A posted document has
    ''' its item remainders recomputed in InnerDelete.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If Me.IsDraftOrDeleted Then
            InnerDeleteDraft(IsFullDelete)
        Else
            InnerDelete(IsFullDelete)
        End If
    End Sub

    ''' <summary>
    ''' With intInvNumID -1 every row is handled; any other value limits the work to that item.
    ''' Transactions are removed first, so the remainders recomputed afterwards leave this document
    ''' out.
    ''' </summary>
    Private Sub InnerDelete(ByVal IsFullDelete As Boolean, Optional ByVal IsDeleteDocument As Boolean = True,
            Optional intInvNumID As Integer = -1)
        ' Locks and checks each affected item before anything is read or deleted.
        ValidateDeleteOrMakeDraft(intInvNumID)
        Dim FAInvNumStateFromOperations As FAInvNumState
        ' Keyed by item ID; a repeated ID would make Add throw, and ValidateRepeatedRows keeps
        ' codes unique when storing.
        Dim FAInvNumStateDictionary As Dictionary(Of Integer, FAInvNumState) = New Dictionary(Of Integer, FAInvNumState)
        For Each tmpFASTRRow In FASTRList
            If intInvNumID = -1 OrElse tmpFASTRRow.InvNumID = intInvNumID Then
                tmpFASTRRow.FAInvNumLastState = BOS.CS.GetFAInvNumLastState(tmpFASTRRow.InvNumID)
                FAInvNumStateDictionary.Add(tmpFASTRRow.InvNumID, tmpFASTRRow.FAInvNumLastState)
            End If
        Next
        ' The liquidation differences of this document are taken off the state found for each
        ' item.
        For Each tmpFACalcRow In FACalcList
            If intInvNumID = -1 OrElse tmpFACalcRow.InvNumID = intInvNumID Then
                FAInvNumStateFromOperations = New FAInvNumState
                If FAInvNumStateDictionary.TryGetValue(tmpFACalcRow.InvNumID,
                        FAInvNumStateFromOperations) Then
                    FAInvNumStateFromOperations.FinLiqRem -= tmpFACalcRow.FinLiqSum
                    FAInvNumStateFromOperations.TaxLiqRem -= tmpFACalcRow.TaxLiqSum
                End If
            End If
        Next
        ' This document's depreciation sums are taken off the full-depreciation remainders in the
        ' same way.
        For Each tmpFAAMTRow In FAAMTList
            If intInvNumID = -1 OrElse tmpFAAMTRow.InvNumID = intInvNumID Then
                FAInvNumStateFromOperations = New FAInvNumState
                If FAInvNumStateDictionary.TryGetValue(tmpFAAMTRow.InvNumID,
                        FAInvNumStateFromOperations) Then
                    FAInvNumStateFromOperations.FinFullDepRem -= tmpFAAMTRow.FinDepSum
                    FAInvNumStateFromOperations.TaxFullDepRem -= tmpFAAMTRow.TaxDepSum
                End If
            End If
        Next

        ' A whole-document delete removes the document through the base class. Otherwise only the
        ' FA transactions go, for all items or for one.
        If intInvNumID = -1 Then
            If IsDeleteDocument Then
                MyBase.Delete(IsFullDelete)
            Else
                FAEngine.DeleteTrans(True, -1)
            End If
        Else
            FAEngine.DeleteTrans(True, intInvNumID)
        End If

        Dim FinDepSumUptoOpID As Decimal = 0
        Dim TaxDepSumUptoOpID As Decimal = 0
        Dim DefIncDepSumUptoOpID As Decimal = 0
        Dim CalcDate As Date
        Dim FinOwner As Boolean
        Dim FinRegPlanLastCalcDocGuid As Guid
        Dim FinABFARegPlanCalcDocGuid As Guid
        Dim FinLastCalcDate As Date
        Dim TaxOwner As Boolean
        Dim TaxRegPlanLastCalcDocGuid As Guid
        Dim TaxLastCalcDate As Date
        Dim IsDefIncBalanceDepreciate As Boolean
        Dim LastAMTDate As Date

        For Each pair In FAInvNumStateDictionary
            Dim tmpFAInvNumState As FAInvNumState = pair.Value
            If intInvNumID = -1 OrElse tmpFAInvNumState.InvNumID = intInvNumID Then
                ' After the deletion, the item's last financial and tax calculation documents show
                ' where its history now ends. A missing one stops the process as if the item did
                ' not exist.
                BOS.CS.GetFAFinLastCalcDocument(tmpFAInvNumState.InvNumID, FinOwner, FinRegPlanLastCalcDocGuid, FinLastCalcDate, False)
                BOS.CS.GetFATaxLastCalcDocument(tmpFAInvNumState.InvNumID, TaxOwner, TaxRegPlanLastCalcDocGuid, TaxLastCalcDate, False)
                IsDefIncBalanceDepreciate = False
                CalcDate = Nothing
                If FinRegPlanLastCalcDocGuid = Guid.Empty OrElse
                        (TaxRegPlanLastCalcDocGuid = Guid.Empty OrElse (IsDefIncBalanceDepreciate AndAlso FinABFARegPlanCalcDocGuid = Guid.Empty)) Then
                    Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist,
                            tmpFAInvNumState.InvNumCode.Trim))
                End If
                ' The life remainders and depreciation totals are taken up to the highest
                ' operation ID of those calculation documents.
                Dim FinMaxOpID As Int64 = BOS.CS.GetMaxOpIDByDocGuid(FinRegPlanLastCalcDocGuid)
                Dim TaxMaxOpID As Int64 = BOS.CS.GetMaxOpIDByDocGuid(TaxRegPlanLastCalcDocGuid)
                Dim FAOperationFinCalcSumms As FAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(tmpFAInvNumState.InvNumID, New FAInvNumState, FinMaxOpID, True)
                Dim FAOperationTaxCalcSumms As FAInvNumState = BOS.CS.GetCalcSummsUpToByOpID(tmpFAInvNumState.InvNumID, New FAInvNumState, TaxMaxOpID, True)
                Dim FAInvNumLastState As New FAInvNumState
                BOS.CS.GetFALastAMTDocument(tmpFAInvNumState.InvNumID, tmpFAInvNumState.InvNumCode, Guid.Empty,
                        LastAMTDate, 0)
                BOS.CS.GetFinDepreciationSummsUptoOpID(tmpFAInvNumState.InvNumID, FinMaxOpID, FinDepSumUptoOpID)
                BOS.CS.GetTaxDepreciationSummsUptoOpID(tmpFAInvNumState.InvNumID, TaxMaxOpID, TaxDepSumUptoOpID)

                ' The remainder record is rewritten with the dates, owner flags, lives and
                ' depreciation totals just recomputed, and with LastAMTDate from the latest
                ' remaining depreciation document.
                FAEngine.UpdateFARestNew(tmpFAInvNumState.InvNumID, tmpFAInvNumState.MoveLastDate, tmpFAInvNumState.State,
                        tmpFAInvNumState.Department, tmpFAInvNumState.EmplIDResp,
                        tmpFAInvNumState.BalSyntAccount, tmpFAInvNumState.DepSyntAccount, tmpFAInvNumState.ExpSyntAccount,
                        tmpFAInvNumState.DefIncBalSyntAccount, tmpFAInvNumState.DefIncDepSyntAccount, tmpFAInvNumState.DefIncExpSyntAccount,
                        FinLastCalcDate, tmpFAInvNumState.FinBalRem, FinOwner,
                        tmpFAInvNumState.FinLiqRem, FAOperationFinCalcSumms.FinUslLifeRem,
                        FinDepSumUptoOpID, TaxLastCalcDate,
                        tmpFAInvNumState.TaxBalRem, TaxOwner,
                        tmpFAInvNumState.TaxLiqRem, FAOperationTaxCalcSumms.TaxUslLifeRem,
                        TaxDepSumUptoOpID, If(CalcDate = Nothing,
                        tmpFAInvNumState.DefIncCalcLastDate, CalcDate), tmpFAInvNumState.DefIncBalRem, IsDefIncBalanceDepreciate,
                        FAInvNumLastState.DefIncUslLifeRem, DefIncDepSumUptoOpID, LastAMTDate, tmpFAInvNumState.FinFullDepRem, tmpFAInvNumState.TaxFullDepRem,
                        tmpFAInvNumState.DefIncFullDepRem)
            End If
        Next
        ' A whole-document delete that is not a full delete saves the document again as a draft,
        ' so it stays in the draft tables.
        If intInvNumID = -1 Then
            If IsDeleteDocument AndAlso Not IsFullDelete Then StoreToDraft()
        End If
    End Sub

    ''' <summary>
    ''' Each affected item is locked exclusively for the transaction before the service checks
    ''' whether this document may be removed for it.
    ''' </summary>
    Private Sub ValidateDeleteOrMakeDraft(Optional ByVal intInvNumID As Integer = -1)
        For Each tmpFASTRRow In FASTRList
            If intInvNumID = -1 OrElse tmpFASTRRow.InvNumID = intInvNumID Then
                BOS.AppLock("FAInvNum", tmpFASTRRow.InvNumID.ToString, String.Format(Resources.Resources.FAInvNumResourceLocked, tmpFASTRRow.InvNumCode), "Exclusive", "Transaction", 0, "public")
                BOS.CS.ValidateDeleteDocByInvNumID(tmpFASTRRow.InvNumID, tmpFASTRRow.InvNumCode, Me)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Функция подготовки данных для помещения в резерв (черновик) документа и подготавливает рекорды в таблицах FAOperations, FADraftAMT,
    ''' FADraftCalc перед тем как помещать документ в резерв (черновик)
    ''' </summary>
    Private Sub StoreToDraft()
        ' The operation row is inserted first so that its OpID can key the draft calc and draft
        ' AMT rows written below.
        Dim newFAOperList As List(Of FAEngine.FAOperationRow) = New List(Of FAEngine.FAOperationRow)
        ' Using Business Object FAOperationRow
        Dim newOperationRow As New FAEngine.FAOperationRow
        newOperationRow.Date = DocDate
        newOperationRow.Op = "STR"
        newFAOperList.Add(newOperationRow)
        FAEngine.AddFAOperationRow(newFAOperList)
        Dim newOpID As Int64 = newFAOperList(0).OpID
        Dim newFAAmortSpecificationList As New List(Of FAAMT_Amortisation.FAAmortSpecificationRow)
        Dim newFAAmortSpecificationRow As FAAMT_Amortisation.FAAmortSpecificationRow
        Dim newFACalcList As New List(Of FAEngine.FACalcRow)
        Dim newFACalcRow As FAEngine.FACalcRow
        For Each tmpFASTRRow In FASTRList
            ' Using Business Object FACalcRow
            newFACalcRow = New FAEngine.FACalcRow
            With newFACalcRow
                ' Unlike Store, the ID is always looked up again from the code, so a code changed
                ' in the grid takes effect here.
                tmpFASTRRow.InvNumID = GetInvNumIDFromInvNumCode(BOS, tmpFASTRRow.InvNumCode, Nothing)
                .InvNumID = tmpFASTRRow.InvNumID
                .InvNumCode = tmpFASTRRow.InvNumCode
                BOS.AppLock("FAInvNum", .InvNumID.ToString, String.Format(Resources.Resources.FAInvNumResourceLocked, .InvNumCode), "Exclusive", "Transaction", 0, "public")
                tmpFASTRRow.FAInvNumLastState = BOS.CS.GetFAInvNumLastState(.InvNumID)
                ' Draft differences are plain entered-minus-remainder values, with no adjustment
                ' for months elapsed since the last calculation.
                .FinUslLife = CType(tmpFASTRRow.FinUslLife - tmpFASTRRow.FAInvNumLastState.FinUslLifeRem, Int16)
                .TaxUslLife = CType(tmpFASTRRow.TaxUslLife - tmpFASTRRow.FAInvNumLastState.TaxUslLifeRem, Int16)
                .FinLiqSum = tmpFASTRRow.FinLiqSum - tmpFASTRRow.FAInvNumLastState.FinLiqRem
                .TaxLiqSum = tmpFASTRRow.TaxLiqSum - tmpFASTRRow.FAInvNumLastState.TaxLiqRem
                .FinIsDepreciate = tmpFASTRRow.FinIsDepreciate
                .TaxIsDepreciate = tmpFASTRRow.TaxIsDepreciate
            End With
            newFACalcList.Add(newFACalcRow)
            ' The draft AMT rows carry only the item ID; no depreciation is calculated for a
            ' draft.
            newFAAmortSpecificationRow = New FAAMT_Amortisation.FAAmortSpecificationRow(Me)
            newFAAmortSpecificationRow.InvNumID = tmpFASTRRow.InvNumID
            newFAAmortSpecificationList.Add(newFAAmortSpecificationRow)
        Next
        ' The draft calc rows become the document's list so the flag can push them to FAEngine
        ' after the base Store.
        FACalcList = newFACalcList
        FAEngine.AddFADraftCalcRow(newOpID, FACalcList)
        FAEngine.AddFADraftAMTRow(newOpID, newFAAmortSpecificationList)
        FAOperList = newFAOperList
        IsReloadFAEngineLists = True
    End Sub

    ''' <summary>
    ''' Only removes the document or its draft transactions; no remainders are recomputed, because a
    ''' draft never changed them.
    ''' </summary>
    Private Sub InnerDeleteDraft(ByVal IsFullDelete As Boolean, Optional ByVal IsDeleteDocument As Boolean = True,
            Optional intInvNumID As Integer = -1)
        If intInvNumID = -1 Then
            If IsDeleteDocument Then
                MyBase.Delete(IsFullDelete)
            Else
                FAEngine.DeleteTrans(True, -1)
            End If
        Else
            FAEngine.DeleteTrans(True, intInvNumID)
        End If
    End Sub

    ''' <summary>
    ''' The copy is a new unsaved document with the header fields and copied rows; operation, calc
    ''' and AMT lists start empty and are rebuilt when it is stored.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newFASTR_StartDate As New FASTR_StartDate(BOS)

        With newFASTR_StartDate
            .DocDate = DocDate
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            For Each FASTRRow In FASTRList
                Dim newFASTRRow As New FASTRSpecificationRow(newFASTR_StartDate)
                FASTRRow.Clone(newFASTRRow)
                newFASTR_StartDate.FASTRList.Add(newFASTRRow)
            Next
            ' Stored entries are copied only when the setting allows it, the entries were edited
            ' by hand and at least one exists; otherwise the copy gets system entries when stored.
            If BOS.Params.CopyDocumentEntries AndAlso
                    Me.EntryState = EntryStates.ManualEdited AndAlso
                    GetStoredEntriesList.Count > 0 Then
                For Each wFEr In GetStoredEntriesList
                    .AddNewEntry(wFEr.Clone(newFASTR_StartDate))
                Next
            End If
        End With
        Return newFASTR_StartDate
    End Function

    ''' <summary>
    ''' One entry per AMT row with a non-zero financial depreciation: debit the row's expense
    ''' account, credit the depreciation account from the item's previous movement. CompactEntries
    ''' then runs on the list before it is returned.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim newEntriesList As New List(Of EntriesEngine.EntriesRow)
        Dim prevFAMoveSpecificationRow As FAMOV_Movement.FAMoveSpecificationRow = Nothing
        Dim tmpPrevExpSyntAccountRow As Directories.AccountsCacheRow
        Dim tmpPrevDepSyntAccountRow As Directories.AccountsCacheRow
        Dim newEntriesRow As EntriesEngine.EntriesRow
        ' An empty operation list means nothing has been posted yet. In that case no previous
        ' movement is looked up, so the credit account and its analytics stay blank.
        Dim IsAddingNewDoc As Boolean = Me.FAOperList.Count = 0
        BOS.Cache.Accounts.ReloadIfNecessary()
        For Each tmpFAAmtRow In Me.FAAMTList
            ' Rows with no financial depreciation, or not marked as depreciation rows, give no
            ' entry.
            If tmpFAAmtRow.FinDepSum = 0 OrElse Not tmpFAAmtRow.IsOpAMT Then Continue For
            If Not IsAddingNewDoc Then prevFAMoveSpecificationRow = BOS.CS.GetPreviousSyntAccountsByOpID(tmpFAAmtRow.InvNumID, Me.FAOperList(0).OpID)
            tmpPrevExpSyntAccountRow = BOS.Cache.Accounts.GetAccountByCode(tmpFAAmtRow.ExpSyntAccount, False)
            If prevFAMoveSpecificationRow Is Nothing Then
                tmpPrevDepSyntAccountRow = Nothing
            Else
                tmpPrevDepSyntAccountRow = BOS.Cache.Accounts.GetAccountByCode(prevFAMoveSpecificationRow.DepSyntAccount, False)
            End If
            With newEntriesList
                newEntriesRow = New EntriesEngine.EntriesRow(Me)
                With newEntriesRow
                    .SyntAccountCodeDb = tmpFAAmtRow.ExpSyntAccount
                    .PartCodeDb = ""
                    ' An analytic code is filled only when the account is found in the cache and
                    ' requires that analytic; otherwise it is left empty.
                    .Analytic1CodeDb = If(tmpPrevExpSyntAccountRow IsNot Nothing AndAlso tmpPrevExpSyntAccountRow.Analytic1, AnalyticGroup1, "")
                    .Analytic2CodeDb = If(tmpPrevExpSyntAccountRow IsNot Nothing AndAlso tmpPrevExpSyntAccountRow.Analytic2, AnalyticGroup2, "")
                    .CurrCodeDb = BOS.NCC
                    .SyntAccountCodeCr = If(prevFAMoveSpecificationRow Is Nothing, "", prevFAMoveSpecificationRow.DepSyntAccount)
                    .PartCodeCr = ""
                    .Analytic1CodeCr = If(tmpPrevDepSyntAccountRow IsNot Nothing AndAlso tmpPrevDepSyntAccountRow.Analytic1, AnalyticGroup1, "")
                    .Analytic2CodeCr = If(tmpPrevDepSyntAccountRow IsNot Nothing AndAlso tmpPrevDepSyntAccountRow.Analytic2, AnalyticGroup2, "")
                    .CurrCodeCr = BOS.NCC
                    ' Both amounts are the national-currency depreciation, since the entry is in
                    ' national currency on both sides.
                    .SummNCC = tmpFAAmtRow.FinDepSum
                    .SummCurr = .SummNCC
                    .Comment = Comment
                    .IsSystemGenerated = True
                End With
                .Add(newEntriesRow)
            End With 'newEntriesList
        Next
        CompactEntries(newEntriesList)
        Return newEntriesList
    End Function

    ''' <summary>
    ''' Exports the header and one row per grid row; items are identified only by code, not by ID.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim exportObject As New Exchange.FASTR
        exportObject.DocumentDate = DocDate
        exportObject.DocumentNumber = DocNum
        exportObject.AnalyticGroup1 = AnalyticGroup1
        exportObject.AnalyticGroup2 = AnalyticGroup2
        exportObject.Comment = Comment
        exportObject.Specification = New List(Of Exchange.FASTRSpecificationRow)
        Dim exportSpecificationRow As Exchange.FASTRSpecificationRow
        For Each tmpFASTRRow In FASTRList
            exportSpecificationRow = New Exchange.FASTRSpecificationRow
            exportSpecificationRow.InvNumCode = tmpFASTRRow.InvNumCode
            exportSpecificationRow.FinUsefulLife = tmpFASTRRow.FinUslLife
            exportSpecificationRow.FinLiqSum = tmpFASTRRow.FinLiqSum
            exportSpecificationRow.FinIsDepreciate = tmpFASTRRow.FinIsDepreciate
            exportSpecificationRow.TaxUsefulLife = tmpFASTRRow.TaxUslLife
            exportSpecificationRow.TaxLiqSum = tmpFASTRRow.TaxLiqSum
            exportSpecificationRow.TaxIsDepreciate = tmpFASTRRow.TaxIsDepreciate
            exportObject.Specification.Add(exportSpecificationRow)
        Next
        exportObject.IsDraft = Me.IsDraftOrDeleted
        exportObject.IsDeleted = Me.IsDeleted
        ' System entries count as present for either of the two system-generated entry states.
        exportObject.DocHasSystemEntries = CShort(Me.EntryState).Inlist(CShort(EntryStates.SystemGenerated_Processed), CShort(EntryStates.SystemGenerated_Draft))
        exportObject.ManualEntriesList = Me.GetManualEntriesList()
        Return {exportObject}
    End Function

#End Region

#Region "FASTR Business Object"

    ''' <summary>
    ''' A grid row for one item. Setters of validated columns act only when the value changes and
    ''' then reset that column's forced-validation bit.
    ''' </summary>
    Public Class FASTRSpecificationRow
        Inherits DocumentGridRow

        Private _invNumCode As String = String.Empty
        Private _finUslLife As Int16
        Private _finLiqSum As Decimal
        Private _taxUslLife As Int16
        Private _taxLiqSum As Decimal
        Private _defIncUslLife As Int16

        <DocumentGridColumn("InvNumCode")>
        Public Property InvNumCode As String
            Get
                Return _invNumCode
            End Get
            Set(value As String)
                ' An unchanged value skips the reset, so reassigning the same code keeps the
                ' validation state.
                If _invNumCode <> value Then
                    ResetForceValidationBit("InvNumCode")
                    _invNumCode = value
                End If
            End Set
        End Property

        <DocumentGridColumn("InvNumID")>
        Public Property InvNumID As Integer

        <DocumentGridColumn("FinIsDataChanged")>
        Public Property FinIsDataChanged As Boolean

        <DocumentGridColumn("FinUslLife")>
        Public Property FinUslLife As Int16
            Get
                Return _finUslLife
            End Get
            Set(value As Int16)
                If _finUslLife <> value Then
                    ResetForceValidationBit("FinUslLife")
                    _finUslLife = value
                End If
            End Set
        End Property

        <DocumentGridColumn("FinLiqSum")>
        Public Property FinLiqSum As Decimal
            Get
                Return _finLiqSum
            End Get
            Set(value As Decimal)
                If _finLiqSum <> value Then
                    ResetForceValidationBit("FinLiqSum")
                    _finLiqSum = value
                End If
            End Set
        End Property

        <DocumentGridColumn("FinIsDepreciate")>
        Public Property FinIsDepreciate As Boolean

        <DocumentGridColumn("TaxIsDataChanged")>
        Public Property TaxIsDataChanged As Boolean

        <DocumentGridColumn("TaxUslLife")>
        Public Property TaxUslLife As Int16
            Get
                Return _taxUslLife
            End Get
            Set(value As Int16)
                If _taxUslLife <> value Then
                    ResetForceValidationBit("TaxUslLife")
                    _taxUslLife = value
                End If
            End Set
        End Property

        <DocumentGridColumn("TaxLiqSum")>
        Public Property TaxLiqSum As Decimal
            Get
                Return _taxLiqSum
            End Get
            Set(value As Decimal)
                If _taxLiqSum <> value Then
                    ResetForceValidationBit("TaxLiqSum")
                    _taxLiqSum = value
                End If
            End Set
        End Property

        <DocumentGridColumn("TaxIsDepreciate")>
        Public Property TaxIsDepreciate As Boolean

        <DocumentGridColumn("DefIncIsDataChanged")>
        Public Property DefIncIsDataChanged As Boolean

        <DocumentGridColumn("DefIncUslLife")>
        Public Property DefIncUslLife As Int16
            Get
                Return _defIncUslLife
            End Get
            Set(value As Int16)
                ' No validator is registered for this column, so a change does not reset any
                ' validation bit.
                If _defIncUslLife <> value Then
                    _defIncUslLife = value
                End If
            End Set
        End Property

        <DocumentGridColumn("DefIncLiqSum")>
        Public Property DefIncLiqSum As Decimal = 0

        <DocumentGridColumn("DefIncIsDepreciate")>
        Public Property DefIncIsDepreciate As Boolean

        <DocumentGridColumn("RowNum")>
        Public Property RowNum As Integer

        Public Property InvNumCaption As String = ""
        ''' <summary>
        ''' Empty after Load; Store, StoreToDraft and InnerDelete fill it with the item's latest
        ''' state, and Store's remainder update reads it.
        ''' </summary>
        Public Property FAInvNumLastState As FAInvNumState
        ''' <summary>
        ''' Set in Store from CalcDepreciation and added to the full depreciation remainder when the
        ''' item record is rewritten.
        ''' </summary>
        Public Property FinDepSum As Decimal = 0
        Public Property TaxDepSum As Decimal = 0
        Public Property DefIncDepSum As Decimal = 0

        ''' <summary>
        ''' Runs once per type and registers one validator per checked column; the keys match the
        ''' column names set by the attributes.
        ''' </summary>
        Shared Sub New()
            Dim validators = New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo))() From
                {
                    {"InvNumCode", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateCode(CType(row, FASTRSpecificationRow), info)},
                    {"FinUslLife", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateFinUslLife(CType(row, FASTRSpecificationRow), info)},
                    {"FinLiqSum", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateFinLiqSum(CType(row, FASTRSpecificationRow), info)},
                    {"TaxUslLife", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateTaxUslLife(CType(row, FASTRSpecificationRow), info)},
                    {"TaxLiqSum", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateTaxLiqSum(CType(row, FASTRSpecificationRow), info)}
                }
            RegisterPropertyValidators(GetType(FASTRSpecificationRow), True, validators)
        End Sub

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub

        Private Shared Sub ValidateCode(ByVal row As FASTRSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' The code is looked up only when the empty check left no critical error, so a blank
            ' code gives just the empty-field message.
            PropertyValidators.EmptyStringValidate(row.InvNumCode, info, Resources.Resources.FAInvNum)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateInvNumCode(CType(row.PO.BOSBase, BusinessObjectsServer), row.InvNumCode, info)
            End If
        End Sub

        Private Shared Sub ValidateFinUslLife(ByVal row As FASTRSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' Line breaks are removed from the caption so the non-negative message reads as one
            ' line; a zero life passes.
            PropertyValidators.NonNegativeValidate(row.FinUslLife, info, Resources.Resources.FAFinUsefulLife.Replace(vbCrLf, String.Empty))
        End Sub

        Private Shared Sub ValidateFinLiqSum(ByVal row As FASTRSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.FinLiqSum, info, Resources.Resources.FAFinLiquidationValue.Replace(vbCrLf, String.Empty))
        End Sub

        Private Shared Sub ValidateTaxUslLife(ByVal row As FASTRSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.TaxUslLife, info, Resources.Resources.FATaxUsefulLife.Replace(vbCrLf, String.Empty))
        End Sub

        Private Shared Sub ValidateTaxLiqSum(ByVal row As FASTRSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.TaxLiqSum, info, Resources.Resources.FATaxLiquidationValue.Replace(vbCrLf, String.Empty))
        End Sub
    End Class

#End Region 'FASTR Business Object
End Class 'FASTR Document

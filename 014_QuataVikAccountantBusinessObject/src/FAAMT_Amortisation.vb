' Records depreciation (amortisation) of fixed assets, one specification row per asset. On load,
' the rows are rebuilt from the lists that FaEngine holds for the document. A first save or a save
' from draft runs these steps in order: check each asset, compute its financial and tax sums with
' CalcDepreciation, and write an operation row, optional calc rows, AMT rows and updated rest
' state through FAEngine. The entries are built from the same rows. Delete and the move to draft
' reverse those rest updates from the stored AMT and calc rows. Draft saves write draft rows
' instead. The document's copies of the operation, calc and AMT lists are pushed back to FAEngine
' only after the base Store succeeds.
Imports QuataVik.Core

''' <summary>
''' FAAmortList is the user-editable specification. FAOperList, FACalcList and FAAMTList mirror what
''' is stored for the document. Load fills them from FAEngine, Store rebuilds them, and InnerDelete
''' reads them to undo the stored effects, so they must describe the current stored state whenever
''' Delete runs.
''' </summary>
Public Class FAAMT_Amortisation
    Inherits Document

#Region "Document-specific properties"

    ''' <summary>
    ''' Признак что документ является финализирующим 
    ''' </summary>
    ''' <returns></returns>
    Public Property FinalizeSystemSign As String = String.Empty

    ''' <summary>
    ''' Признак что при удалении или превести документ в чорновик можно удалять документы созданные Системой №13 Финализация ОЗ
    ''' </summary>
    ''' <returns></returns>
    Public Property AllowDeleteOrMakeDraftFinalizeSystemDoc As Boolean = False

    ''' <summary>
    ''' Спецификация
    ''' </summary>
    ''' <returns></returns>
    Public Property FAAmortList As New List(Of FAAmortSpecificationRow)()


    ''' <summary>
    ''' GenerateSystemEntries treats an empty list as a document with no stored operation yet. When
    ''' a posted document is stored again, Store passes this list to UpdateFAOperationRow instead of
    ''' adding a new operation.
    ''' </summary>
    Protected Friend Property FAOperList As List(Of FaEngine.FAOperationRow) = New List(Of FaEngine.FAOperationRow)()
    ''' <summary>
    ''' Список на изменениe аналитики необходимо менять для того, чтоб создать новые записи
    ''' </summary>
    ''' <returns></returns>
    Protected Friend Property FACalcList As List(Of FaEngine.FACalcRow) = New List(Of FaEngine.FACalcRow)()

    ''' <summary>
    ''' Список на перевод в АМТ для тех основных средств у которых есть учет
    ''' </summary>
    ''' <returns></returns>
    Protected Friend Property FAAMTList As New List(Of FaEngine.FAAMTRow)

    ''' <summary>
    ''' StoreToDraft and the posting branch of Store set this flag once they have written a new
    ''' operation. Store then copies the three lists back into FAEngine after MyBase.Store.
    ''' </summary>
    Dim IsReloadFAEngineLists As Boolean = False
#End Region

#Region "Service"
    ''' <summary>
    ''' Passing Guid.Empty skips Load, so this builds an empty, unsaved document.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer)
        Me.New(bos, Guid.Empty)
    End Sub

    ''' <summary>
    ''' When isn is not Guid.Empty, the stored document is loaded before any state flag is computed,
    ''' so the flags describe the loaded document.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer, isn As Guid)
        MyBase.New(bos, True, "")
        If isn <> Guid.Empty Then
            Load(isn)
        End If
        ' Store runs row validation and duplicate checks only when this flag is True, so documents
        ' that were posted and are stored again skip them.
        StateNewOrDraftOrDeleted = Not [StoredInDb] OrElse IsDraftOrDeleted
        ' Row validators pass this value to the leaf-account check, so account validation also
        ' uses it for new and draft documents only.
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            ''Сбросим время проверки, чтобы при первом же использовании кешей Справочник, но после загрузки документа
            ''произошла проверка изменений в Справочниках
            bos.Cache.Accounts().ReloadIfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' Only FinalizeSystemSign is written besides the common body.
    ''' AllowDeleteOrMakeDraftFinalizeSystemDoc is not persisted, so it starts False on every
    ''' instance and must be set before each delete or move to draft.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteString("FinalizeSystemSign", FinalizeSystemSign)
    End Sub

    ''' <summary>
    ''' Reads back the same key that FillBody writes, so a key renamed in one method must be renamed
    ''' in the other.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            FinalizeSystemSign = .GetString("FinalizeSystemSign")
        End With
    End Sub
    ''' <summary>
    ''' Adds only the financial depreciation sums and ignores the tax sums. An empty specification
    ''' gives 0. Store uses the result as the document Summ.
    ''' </summary>
    Private Function CalcFAMortListSumm() As Decimal
        Return FAAmortList.Sum(Function(row) row.FinAMTDepSum)
    End Function

    ''' <summary>
    ''' Outside ConvertMode, the three lists are taken from FAEngine and the specification is
    ''' rebuilt from the AMT rows. In ConvertMode, the lists keep their initial empty values.
    ''' </summary>
    Public Overrides Sub Load(isn As Guid)
        MyBase.Load(isn)
        Dim faOpAmtRow As FAAmortSpecificationRow
        If Not BOS.ConvertMode Then
            FAOperList = Me.FAEngine.FAOperList
            FACalcList = Me.FAEngine.FACalcList
            FAAMTList = Me.FAEngine.FAAMTList
            ' перебор списка на перевод в АМТ для наполнения списка
            ' FAAmortList Спецификации формы
            For Each faAmtRow In FAAMTList
                ' Each AMT row maps to one specification row. FinDepSum becomes FinAMTDepSum and
                ' TaxDepSum becomes TaxAMTDepSum. FAInvNumLastState and DefIncAMTDepSum are not
                ' set here; Store fills the state before it uses it.
                faOpAmtRow = New FAAmortSpecificationRow(Me)
                faOpAmtRow.InvNumID = faAmtRow.InvNumID
                faOpAmtRow.InvNumCode = faAmtRow.InvNumCode
                faOpAmtRow.InvNumCaption = faAmtRow.InvNumCaption
                faOpAmtRow.ExpSyntAccount = faAmtRow.ExpSyntAccount
                faOpAmtRow.FinAMTDepSum = faAmtRow.FinDepSum
                faOpAmtRow.TaxAMTDepSum = faAmtRow.TaxDepSum
                Me.FAAmortList.Add(faOpAmtRow)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The save order is: validate, recompute and build lists (posting only), regenerate entries,
    ''' let ProcessStoreMode end early, assign the order number, remove the old stored data, write
    ''' the new data or the draft, call the base Store, then push the lists back to FAEngine.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)
        Dim isOSAMT As Boolean = False
        ' The value "1" marks a finalizing document. Its depreciation sums are forced to zero
        ' after calculation, but it still produces calc rows that shorten the remaining useful
        ' life.
        Dim IsFinalizingAMT As Boolean = FinalizeSystemSign = "1"

        'Удаляем ненужные неотображаемые символы из строковых полей записей Спецификации 
        RemoveIllegalChars()
        ' ConvertMode skips the working-period check, the empty-list check and all row validation.
        If Not BOS.ConvertMode Then
            'Проверяем чтоб не редактировали оперативно закрытие периода
            BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")
            'Проверяем на пустую спецификацию
            If Not sr.MakeDraft AndAlso (FAAmortList.Count = 0) Then
                ' An empty specification is allowed only when saving as a draft.
                Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Resources.Resources.FAInvNumsUnion), "FAAmortList")
            End If
            ' Row validation must run before ValidateRepeatedRows, so that codes are already
            ' checked before duplicates are compared.
            If StateNewOrDraftOrDeleted Then
                'При записи новых документов или документов в чорновик обновляем кешь 
                BOS.Cache.Accounts().ReloadIfNecessary()
                'Проверяем все записи спецификации перед проверкой на повторение
                DocumentGridRow.ValidateList(FAAmortList, , False)
                'Проверяем все записи Спецификации на повторение
                ValidateRepeatedRows()
            End If
        End If
        'Создаем новый список для заполнения измененной даты по основным документам
        Dim AllfAOperList As New List(Of FaEngine.FAOperationRow)
        ' Depreciation is recomputed only on a real posting of a new document or one coming back
        ' from draft or deleted. Storing an already posted document again keeps the existing rows
        ' and sums.
        If Not sr.MakeDraft Then
            If Not [StoredInDb] OrElse IsDraftOrDeleted Then
                ' The single AMT operation for the document carries DocDate. Its OpID is filled
                ' later by AddFAOperationRow and is stamped onto the calc and AMT rows.
                AllfAOperList.Add(New FaEngine.FAOperationRow With {.Date = DocDate, .Op = "AMT"})
                ' These totals are declared once for the whole loop, and each row copies them
                ' immediately after its own CalcDepreciation call.
                Dim FinAMTDepSum As Decimal = 0
                Dim TaxAMTDepSum As Decimal = 0
                For Each faAmtRow In FAAmortList
                    If Not BOS.ConvertMode Then
                        ' The ID is looked up again from the code because the code is the field
                        ' the user edits. Each asset is then locked for the rest of the save.
                        faAmtRow.InvNumID = GetInvNumIDFromInvNumCode(BOS, faAmtRow.InvNumCode)
                        BOS.AppLock("FAInvNum", faAmtRow.InvNumID.ToString(), String.Format(Resources.Resources.FAInvNumResourceLocked, faAmtRow.InvNumCode))
                    End If
                    ' The asset's last stored state is kept on the row. The calc rows, the AMT
                    ' rows and the rest update below all read it.
                    faAmtRow.FAInvNumLastState = BOS.CS.GetFAInvNumLastState(faAmtRow.InvNumID)
                    ' A last state of "4" stops the save with the FAInvNumAlreadyIsOFF message.
                    If faAmtRow.FAInvNumLastState.State = "4" Then
                        Throw New ASException(String.Format(Resources.Resources.FAInvNumAlreadyIsOFF, faAmtRow.FAInvNumLastState.InvNumCode))
                    End If
                    ' An asset already depreciated after DocDate cannot be depreciated again on an
                    ' earlier date. A later date passes, and an equal date passes but sets
                    ' isOSAMT.
                    If faAmtRow.FAInvNumLastState.AMTLastDate > DocDate Then
                        Throw New ASException(String.Format(Resources.Resources.FAOpDateOpLastDate, faAmtRow.InvNumCode, faAmtRow.FAInvNumLastState.AMTLastDate.FormatDDMMYY), "Date")
                    End If
                    ' isOSAMT later decides whether a stored document keeping its date must take a
                    ' new order number after other documents of the same day.
                    If faAmtRow.FAInvNumLastState.AMTLastDate = DocDate Then
                        isOSAMT = True
                    End If
                    If Not BOS.ConvertMode Then
                        ' CalcDepreciation receives DocDate, the asset and its last state, and the
                        ' row takes the two totals it leaves. A finalizing document then
                        ' overwrites both with zero.
                        Call BOS.CS.CalcDepreciation(DocDate, faAmtRow.InvNumID, faAmtRow.FAInvNumLastState, FinAMTDepSum, TaxAMTDepSum)
                        faAmtRow.FinAMTDepSum = FinAMTDepSum 'Для каждого ОС подсчитываем амортизацию и засовываем в список спецификации
                        faAmtRow.TaxAMTDepSum = TaxAMTDepSum
                        If IsFinalizingAMT Then
                            faAmtRow.FinAMTDepSum = 0
                            faAmtRow.TaxAMTDepSum = 0
                        End If
                    End If
                Next
                ' Calc rows that change the remaining life are built only in ConvertMode or for a
                ' finalizing document. The local FACalcList hides the property until it is
                ' assigned after the loop.
                If BOS.ConvertMode OrElse IsFinalizingAMT Then
                    'Заполнение Списка в таблице справочника кешера для расчета амортизации 
                    Dim FACalcList As New List(Of FaEngine.FACalcRow)
                    For Each faAmtRow In FAAmortList
                        ' The flags are reset for every row, so one asset's result cannot leak
                        ' into the next.
                        Dim FinIsDataChanged, TaxIsDataChanged, DefIncIsDataChanged As Boolean
                        FinIsDataChanged = False : TaxIsDataChanged = False : DefIncIsDataChanged = False
                        Dim faCalcRow As New FaEngine.FACalcRow
                        With faCalcRow
                            .InvNumID = faAmtRow.InvNumID
                            .FinIsDepreciate = faAmtRow.FAInvNumLastState.FinIsDepreciate
                            .TaxIsDepreciate = faAmtRow.FAInvNumLastState.TaxIsDepreciate
                            Dim FinUslLife, TaxUslLife As Short
                            ' DefIncIsDataChanged is set True here for every row. The test before
                            ' adding therefore always passes, and each specification row produces
                            ' one calc row.
                            FinUslLife = 0 : TaxUslLife = 0 : DefIncIsDataChanged = True
                            'Проверяем на начисление финансового учета и если начисляется, то
                            If .FinIsDepreciate Then
                                ' DateDiff with "m" counts month boundaries crossed, not full
                                ' months. For example, 31 Jan to 1 Mar gives 2, and a date in the
                                ' same month gives 0, which skips the life change.
                                FinUslLife = DateDiff("m", faAmtRow.FAInvNumLastState.FinCalcLastDate, DocDate)
                                'Если есть месяца за которые можно начислить амортизацию, сумма АМТ не нулевая
                                'и сумма износа еще не была начислена до конца, то надо изменить срок на то количество месяцев,
                                '                                                            за которые его можно списать на расходы
                                If FinUslLife <> 0 AndAlso faAmtRow.FinAMTDepSum <> 0 AndAlso faAmtRow.FAInvNumLastState.FinFullDepRem < faAmtRow.FAInvNumLastState.FinBalRem Then
                                    'Если кол-во месяцев за которые можно начислить амортизацию -
                                    'Полезное использование - ЭлементОС.УслИспользованияОст при начислении больше 0, то начисляем,
                                    '                                                            иначе списываем остаток ЭлементОС.УслИспользованияОст
                                    .FinUslLife = If(faAmtRow.FAInvNumLastState.FinUslLifeRem - FinUslLife >= 0, -FinUslLife, -faAmtRow.FAInvNumLastState.FinUslLifeRem)
                                    'уменьшаем значение Элемент ОС.УслИспользованияОст на начисляемый полезный срок использования знаменатель
                                    faAmtRow.FAInvNumLastState.FinUslLifeRem += .FinUslLife
                                    ' This flag makes the rest update write DocDate as
                                    ' FinCalcLastDate and the accumulated total as FinDepRem.
                                    FinIsDataChanged = True
                                End If
                            End If 'Расчет для финансового
                            'Проверяем на начисление налогового учета и если начисляется, то
                            If .TaxIsDepreciate Then
                                ' The tax side uses its own last calc date, so the month count can
                                ' differ from the financial one.
                                TaxUslLife = DateDiff("m", faAmtRow.FAInvNumLastState.TaxCalcLastDate, DocDate)
                                'Проверки при расчете налогового учета аналогичны финансовому
                                If TaxUslLife <> 0 AndAlso faAmtRow.TaxAMTDepSum <> 0 AndAlso faAmtRow.FAInvNumLastState.TaxFullDepRem < faAmtRow.FAInvNumLastState.TaxBalRem Then
                                    ' The stored value is negative and never exceeds the remaining
                                    ' life. With a remaining life of 10 and 3 months, 10 - 3 = 7 ≥
                                    ' 0 gives -3. With a remaining life of 2 and 3 months, it
                                    ' gives -2.
                                    .TaxUslLife = If(faAmtRow.FAInvNumLastState.TaxUslLifeRem - TaxUslLife >= 0, -TaxUslLife, -faAmtRow.FAInvNumLastState.TaxUslLifeRem)
                                    ' Adding the negative value lowers the remaining life in the
                                    ' kept state: 10 becomes 7, or 2 becomes 0. The rest update
                                    ' later writes this value.
                                    faAmtRow.FAInvNumLastState.TaxUslLifeRem += .TaxUslLife
                                    TaxIsDataChanged = True
                                End If
                            End If
                            ' The flags copied onto the calc row are read back through FACalcDic
                            ' when the rest is updated, and InnerDelete uses the row's life values
                            ' to restore the remaining life.
                            If FinIsDataChanged OrElse TaxIsDataChanged OrElse DefIncIsDataChanged OrElse IsFinalizingAMT Then
                                .FinIsDataChanged = FinIsDataChanged : .TaxIsDataChanged = TaxIsDataChanged : .DefIncIsDataChanged = DefIncIsDataChanged
                                FACalcList.Add(faCalcRow)
                            End If
                        End With
                    Next
                    ' Replaces the property only in this branch. In the other branch, FACalcList
                    ' keeps what Load gave it.
                    Me.FACalcList = FACalcList

                Else 'Не ConvertMode
                    ' The loop walks backwards so that removing a row does not shift rows not yet
                    ' visited. Rows whose financial, tax and deferred-income sums are all zero
                    ' produce nothing and are dropped.
                    For i As Integer = FAAmortList.Count - 1 To 0 Step -1
                        If FAAmortList(i).FinAMTDepSum = 0 AndAlso FAAmortList(i).TaxAMTDepSum = 0 AndAlso FAAmortList(i).DefIncAMTDepSum = 0 Then
                            FAAmortList.Remove(FAAmortList(i))
                        End If
                    Next
                    ' If every row was dropped, nothing would be posted, so the save is rejected.
                    If FAAmortList.Count = 0 Then
                        Throw New ASException(Core.Resources.OperationNotWritten, "Date")
                    End If
                End If
                'Проходим в цикле и преходим в АМТ инвентарные номера
                FAAMTList.Clear()
                ' The AMT rows are rebuilt from the surviving specification rows. Department and
                ' responsible employee come from each asset's last state, not from the user.
                Dim rowFABalRest As FAAmortSpecificationRow
                Dim Row As FaEngine.FAAMTRow
                For Each rowFABalRest In FAAmortList
                    Row = New FaEngine.FAAMTRow()
                    Row.InvNumID = rowFABalRest.InvNumID
                    Row.Department = rowFABalRest.FAInvNumLastState.Department
                    Row.EmplIDResp = rowFABalRest.FAInvNumLastState.EmplIDResp
                    Row.ExpSyntAccount = rowFABalRest.ExpSyntAccount
                    Row.FinDepSum = rowFABalRest.FinAMTDepSum
                    Row.TaxDepSum = rowFABalRest.TaxAMTDepSum
                    ' Every AMT row this document writes is marked as an AMT operation.
                    Row.IsOpAMT = True
                    FAAMTList.Add(Row)
                Next
            End If
        End If
        'Генерируем системные проводки
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            ' The entries are built from the sums just computed. On a first save FAOperList is
            ' still empty at this point, so no previous accounts are looked up.
            Dim EntriesList As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            'Изначально нужно обнулить наш список проводок чтоб не дублировались
            SetNewEntryList()
            ' The entry list has just been cleared, so each regenerated entry is added once.
            For Each Entry In EntriesList
                AddNewEntry(Entry)
            Next
        ElseIf sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
            ' An import in this mode clears the entries without generating new ones.
            SetNewEntryList()
        End If

        ' When ProcessStoreMode returns True, Store ends here. Nothing below runs: no number, no
        ' engine writes, no base Store.
        If ProcessStoreMode(sr) Then Exit Sub

        ' A new document, or one whose date changed, always gets a fresh order number for its
        ' date.
        If Not [StoredInDb] OrElse DocDate <> OldDocDate Then
            DocOrderNum = GetDocOrderNum()
            'Если переносим линии ведем новый номер документа
        ElseIf Not sr.MakeDraft AndAlso isOSAMT Then
            ' One asset with a later-numbered document on the same date is enough to renumber, so
            ' the loop stops at the first match.
            For Each rowFARestOp In FAAmortList
                If ExistsDocWithBiggerOrderNum(BOS, rowFARestOp.InvNumID, rowFARestOp.InvNumCode, DocDate, DocOrderNum) Then
                    DocOrderNum = GetDocOrderNum() : Exit For
                End If
            Next
        End If
        ' Before new data is written, the old stored effects are removed. A draft loses its draft
        ' data; a posted document being turned into a draft is reversed by InnerDelete without
        ' deleting the document.
        If [StoredInDb] Then
            If IsDraftOrDeleted Then
                InnerDeleteDraft(False)
            ElseIf sr.MakeDraft Then
                InnerDelete(False, False)
            End If
        End If
        ' A draft keeps Summ at 0. A posted document takes the financial total only.
        If Not sr.MakeDraft Then
            Summ = CalcFAMortListSumm()
            ' Storing a posted document again only updates its existing operation rows. Calc rows,
            ' AMT rows and the asset rest are left as they are.
            If [StoredInDb] AndAlso Not IsDraftOrDeleted Then
                Call Me.FAEngine.UpdateFAOperationRow(FAOperList)
            Else
                '================================ Начало сторируем основные данные

                Call Me.FAEngine.AddFAOperationRow(AllfAOperList)
                ' Only the first operation's ID is used. AddFAOperationRow must have filled it for
                ' the rows below.
                Dim opId As Long = AllfAOperList.Item(0).OpID

                'Стораинг FATypes_FACalc
                Dim FACalcDic As New Dictionary(Of Integer, FaEngine.FACalcRow)
                ' FACalcDic indexes the calc rows by asset for the rest update. Dictionary.Add
                ' throws if two calc rows share an InvNumID.
                If BOS.ConvertMode OrElse IsFinalizingAMT Then
                    If FACalcList.Count <> 0 Then
                        For Each calcRow In FACalcList
                            calcRow.OpID = opId
                            FACalcDic.Add(calcRow.InvNumID, calcRow)
                        Next
                        Call Me.FAEngine.AddFACalcRow(FACalcList)
                    End If
                End If

                'Стораинг FATypes_FAAMT
                For Each faRowAmt In FAAMTList
                    ' Every AMT row is tied to the new operation before it is written.
                    faRowAmt.OpID = opId
                Next
                Call Me.FAEngine.AddFAAMTRow(FAAMTList)

                'Стораинг FAInvNumTypes_FARest
                Dim TotalsDic As New Dictionary(Of Integer, FaEngine.FACalcRow)
                Dim FinFullDepRem As Decimal = 0
                Dim TaxFullDepRem As Decimal = 0
                Dim DefIncFullDepRem As Decimal = 0
                Dim IsFinCalcLastDateChanged As Boolean = False
                Dim IsTaxCalcLastDateChanged As Boolean = False
                Dim IsDefIncCalcLastDateChanged As Boolean = False
                Dim faCalcRow As New FaEngine.FACalcRow
                Dim faInvNumLastState As FAInvNumState
                ' Each asset's rest state is written once, with the calc flags deciding which
                ' dates and sums move forward.
                For Each faAmtRow In FAAmortList
                    faInvNumLastState = faAmtRow.FAInvNumLastState
                    faCalcRow = New FaEngine.FACalcRow
                    IsFinCalcLastDateChanged = False
                    IsTaxCalcLastDateChanged = False
                    IsDefIncCalcLastDateChanged = False

                    If BOS.ConvertMode OrElse IsFinalizingAMT Then
                        ' Outside ConvertMode and finalizing, both flags stay False. The stored
                        ' calc dates and the FinDepRem/TaxDepRem values then stay unchanged, and
                        ' only the full totals and the last date advance.
                        If FACalcDic.Count <> 0 AndAlso FACalcDic.TryGetValue(faInvNumLastState.InvNumID, faCalcRow) Then
                            IsFinCalcLastDateChanged = faCalcRow.FinIsDataChanged
                            IsTaxCalcLastDateChanged = faCalcRow.TaxIsDataChanged
                        End If
                    End If

                    ' The new total is the previous total plus this document's sum. For example,
                    ' 1000 + 150 = 1150. A finalizing document adds 0.
                    FinFullDepRem = faInvNumLastState.FinFullDepRem + faAmtRow.FinAMTDepSum
                    TaxFullDepRem = faInvNumLastState.TaxFullDepRem + faAmtRow.TaxAMTDepSum

                    ' The DocDate that follows the deferred-income values fills the same argument
                    ' slot that InnerDelete later refills with the date from GetFALastAMTDocument.
                    ' The last three arguments are the new full totals.
                    Call Me.FAEngine.UpdateFARestNew(faAmtRow.InvNumID, _
                                                     faInvNumLastState.MoveLastDate, _
                                                     faInvNumLastState.State, _
                                                     faInvNumLastState.Department, _
                                                     faInvNumLastState.EmplIDResp, _
                                                     faInvNumLastState.BalSyntAccount, _
                                                     faInvNumLastState.DepSyntAccount, _
                                                     faInvNumLastState.ExpSyntAccount, _
                                                     faInvNumLastState.DefIncBalSyntAccount, _
                                                     faInvNumLastState.DefIncDepSyntAccount, _
                                                     faInvNumLastState.DefIncExpSyntAccount, _
                                                     If(Not IsFinCalcLastDateChanged, faInvNumLastState.FinCalcLastDate, DocDate), _
                                                     faInvNumLastState.FinBalRem, _
                                                     faInvNumLastState.FinIsDepreciate, _
                                                     faInvNumLastState.FinLiqRem, _
                                                     faInvNumLastState.FinUslLifeRem, _
                                                     If(Not IsFinCalcLastDateChanged, faInvNumLastState.FinDepRem, FinFullDepRem), _
                                                     If(Not IsTaxCalcLastDateChanged, faInvNumLastState.TaxCalcLastDate, DocDate), _
                                                     faInvNumLastState.TaxBalRem, _
                                                     faInvNumLastState.TaxIsDepreciate, _
                                                     faInvNumLastState.TaxLiqRem, _
                                                     faInvNumLastState.TaxUslLifeRem, _
                                                     If(Not IsTaxCalcLastDateChanged, faInvNumLastState.TaxDepRem, TaxFullDepRem), _
                                                     If(Not IsDefIncCalcLastDateChanged, faInvNumLastState.DefIncCalcLastDate, DocDate), _
                                                     faInvNumLastState.DefIncBalRem, _
                                                     faInvNumLastState.DefIncIsDepreciate, _
                                                     faInvNumLastState.DefIncUslLifeRem, _
                                                     If(Not IsDefIncCalcLastDateChanged, faInvNumLastState.DefIncDepRem, DefIncFullDepRem), _
                                                     DocDate, _
                                                     FinFullDepRem, TaxFullDepRem, DefIncFullDepRem)

                Next
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'Загружаем коллекции основных данных
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                FAOperList = AllfAOperList
                ' The flag makes the new lists reach FAEngine after the base Store.
                IsReloadFAEngineLists = True

            End If
        Else
            ' StoreToDraft writes a fresh operation and the draft rows, and locks each asset.
            Summ = 0
            'При отправлении в черновик записываем данные в таблицу черновиков
            StoreToDraft()
        End If
        ' The asset ID is kept as CrPartnerID only when the document has exactly one row.
        ' Otherwise -1 is stored.
        If FAAmortList.Count = 1 Then
            CrPartnerID = FAAmortList(0).InvNumID
        Else
            CrPartnerID = -1
        End If
        ' The lists are pushed to FAEngine only after the base Store returns, so an exception
        ' inside it leaves the engine lists untouched.
        MyBase.Store(sr)

        ''обнолвяем даннные для engin при отмене операции проводке
        If IsReloadFAEngineLists AndAlso Not BOS.ConvertMode Then
            ' In ConvertMode the engine lists are never replaced.
            Me.FAEngine.FAOperList = FAOperList
            Me.FAEngine.FACalcList = FACalcList
            Me.FAEngine.FAAMTList = FAAMTList
        End If
    End Sub

    ''' <summary>
    ''' Compares every pair of rows by trimmed code, so "A1" and "A1 " count as duplicates. The
    ''' first repeat found stops the save and reports the untrimmed code.
    ''' </summary>
    Private Sub ValidateRepeatedRows()
        Dim s As String
        For Each row1 In FAAmortList
            s = row1.InvNumCode
            For Each row2 In FAAmortList
                If row1 Is row2 Then Continue For
                If s.Trim() = row2.InvNumCode.Trim() Then
                    Throw New ASException(String.Format(Resources.Resources.ValidFAInvNumCodeDuplicated, s), "FAAmortList")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reverses one asset's stored effects and leaves the document itself in place. The draft path
    ''' is chosen the same way as in Delete.
    ''' </summary>
    Public Sub DeleteOneRecord(invNumId As Integer)
        If IsDraftOrDeleted Then
            InnerDeleteDraft(False, IsDeleteDocument:=False, intInvNumID:=invNumId)
        Else
            InnerDelete(isFullDelete:=False, isDeleteDocument:=False, invNumId:=invNumId)
        End If
    End Sub
    'Перед удалением проверяем возможность удаления
    Public Overrides Sub Delete(Optional ByVal isFullDelete As Boolean = False)
        If IsDraftOrDeleted Then
            InnerDeleteDraft(isFullDelete)
        Else
            InnerDelete(isFullDelete)
        End If
    End Sub

    ''' <summary>
    ''' With invNumId -1 every asset is reversed; otherwise only the asset with that ID is. Checks
    ''' and locks come first, then the asset states are rebuilt, the transactions are deleted, and
    ''' the rest state is written back.
    ''' </summary>
    Private Sub InnerDelete(ByVal isFullDelete As Boolean, Optional ByVal isDeleteDocument As Boolean = True, Optional ByVal invNumId As Integer = -1)
        ValidateDeleteOrMakeDraft(invNumId)

        ' A finalizing document can be reversed only after AllowDeleteOrMakeDraftFinalizeSystemDoc
        ' is set on this instance.
        If FinalizeSystemSign = "1" AndAlso Not AllowDeleteOrMakeDraftFinalizeSystemDoc Then
            Throw New ASException(Resources.Resources.FACantDeleteOrMakeDraftSystemAmortDoc)
        End If

        Dim isArrangements As Boolean
        Dim faInvNumLastState As FAInvNumState
        Dim FullFinRemList As New Dictionary(Of Integer, FAInvNumState)

        ' Subtracts this document's sums from the current state, for example 1150 - 150 = 1000.
        ' Two AMT rows for the same InvNumID would make Dictionary.Add throw.
        For Each amtRow In FAAMTList
            If invNumId = -1 OrElse amtRow.InvNumID = invNumId Then
                faInvNumLastState = BOS.CS.GetFAInvNumLastState(amtRow.InvNumID)
                faInvNumLastState.FinFullDepRem -= amtRow.FinDepSum
                faInvNumLastState.TaxFullDepRem -= amtRow.TaxDepSum
                FullFinRemList.Add(amtRow.InvNumID, faInvNumLastState)
            End If
        Next

        ' Calc rows exist only when this document changed the remaining life. Their presence also
        ' decides, further down, whether dates and sums are taken from earlier calc documents.
        isArrangements = FACalcList.Count <> 0

        If isArrangements Then
            For Each faCalcRow In FACalcList
                If invNumId = -1 OrElse faCalcRow.InvNumID = invNumId Then
                    faInvNumLastState = New FAInvNumState
                    ' Subtracting the negative life change gives the months back. For example, a
                    ' remaining life of 7 with FinUslLife -3 returns to 10.
                    If FullFinRemList.TryGetValue(faCalcRow.InvNumID, faInvNumLastState) Then
                        faInvNumLastState.FinUslLifeRem -= faCalcRow.FinUslLife
                        faInvNumLastState.TaxUslLifeRem -= faCalcRow.TaxUslLife
                    End If
                End If
            Next
        End If

        ' The stored transactions are deleted before the rest is recomputed, so the lookups below
        ' no longer see this document.
        If invNumId = -1 Then
            If isDeleteDocument Then
                MyBase.Delete(isFullDelete)
            Else
                Me.FAEngine.DeleteTrans(True)
            End If
        Else
            Me.FAEngine.DeleteTrans(True, invNumId)
        End If


        Dim IsFinIsDepreciate, IsTaxIsDepreciate As Boolean
        Dim FinDepSum, TaxDepSum As Decimal
        Dim FinCalcLastDate, TaxCalcLastDate As Date
        FinDepSum = 0 : TaxDepSum = 0
        Dim FinMoveLastDate As Date
        Dim tempFinDocOrder As Guid
        Dim tempTaxDocOrder As Guid
        Dim tempDate As Date
        For Each kvp In FullFinRemList 'Этот список Основных Средств заполняется в начале процедуры
            faInvNumLastState = kvp.Value
            If invNumId = -1 OrElse faInvNumLastState.InvNumID = invNumId Then
                ' The last remaining AMT document supplies the move-last date written back for the
                ' asset.
                BOS.CS.GetFALastAMTDocument(faInvNumLastState.InvNumID, faInvNumLastState.InvNumCode, Guid.Empty, FinMoveLastDate, 0)
                If isArrangements Then
                    ' After a life change, the calc dates and the depreciation sums are rebuilt
                    ' from the latest calc documents. Both the financial and the tax one must
                    ' exist.
                    BOS.CS.GetFAFinLastCalcDocument(faInvNumLastState.InvNumID, IsFinIsDepreciate, tempFinDocOrder, FinCalcLastDate, True)
                    BOS.CS.GetFATaxLastCalcDocument(faInvNumLastState.InvNumID, IsTaxIsDepreciate, tempTaxDocOrder, TaxCalcLastDate, True)
                    ' tempDate is only ever set to Date.MinValue, so the deferred-income calc date
                    ' written below always comes from the state.
                    tempDate = Date.MinValue
                    If tempFinDocOrder = Guid.Empty OrElse tempTaxDocOrder = Guid.Empty Then
                        'Для начисления необходимо наличие первоначального ввода остатка основного средства
                        Throw New ASException(String.Format(Resources.Resources.FAInvNumNotExist, faInvNumLastState.InvNumCode.Trim))
                    End If
                    ' The sums are totalled up to the highest operation of each calc document.
                    BOS.CS.GetFinDepreciationSummsUptoOpID(faInvNumLastState.InvNumID, BOS.CS.GetMaxOpIDByDocGuid(tempFinDocOrder), FinDepSum)
                    BOS.CS.GetTaxDepreciationSummsUptoOpID(faInvNumLastState.InvNumID, BOS.CS.GetMaxOpIDByDocGuid(tempTaxDocOrder), TaxDepSum)
                Else
                    ' Without calc rows, the flags, sums and dates already in the state are
                    ' written back unchanged.
                    IsFinIsDepreciate = faInvNumLastState.FinIsDepreciate
                    IsTaxIsDepreciate = faInvNumLastState.TaxIsDepreciate

                    FinDepSum = faInvNumLastState.FinDepRem
                    TaxDepSum = faInvNumLastState.TaxDepRem


                    FinCalcLastDate = faInvNumLastState.FinCalcLastDate
                    TaxCalcLastDate = faInvNumLastState.TaxCalcLastDate
                End If
                ' Writes the restored state with the reduced full totals computed at the start of
                ' this method.
                Me.FAEngine.UpdateFARestNew(faInvNumLastState.InvNumID, faInvNumLastState.MoveLastDate, _
                                            faInvNumLastState.State, faInvNumLastState.Department, _
                                            faInvNumLastState.EmplIDResp, faInvNumLastState.BalSyntAccount, _
                                            faInvNumLastState.DepSyntAccount, faInvNumLastState.ExpSyntAccount, _
                                            faInvNumLastState.DefIncBalSyntAccount, faInvNumLastState.DefIncDepSyntAccount, _
                                            faInvNumLastState.DefIncExpSyntAccount, _
                                            FinCalcLastDate, faInvNumLastState.FinBalRem, _
                                            IsFinIsDepreciate, faInvNumLastState.FinLiqRem, _
                                            faInvNumLastState.FinUslLifeRem, FinDepSum, _
                                            TaxCalcLastDate, faInvNumLastState.TaxBalRem, _
                                            IsTaxIsDepreciate, faInvNumLastState.TaxLiqRem, _
                                            faInvNumLastState.TaxUslLifeRem, TaxDepSum, If(tempDate = Date.MinValue, faInvNumLastState.DefIncCalcLastDate, tempDate), faInvNumLastState.DefIncBalRem, faInvNumLastState.DefIncIsDepreciate, faInvNumLastState.DefIncUslLifeRem, _
                                            faInvNumLastState.DefIncDepRem, FinMoveLastDate, faInvNumLastState.FinFullDepRem, faInvNumLastState.TaxFullDepRem, faInvNumLastState.DefIncFullDepRem)

            End If
        Next kvp
        'Если документ не удаляется полностью после каждой операции удаления делаем запись в Черновик
        If invNumId = -1 AndAlso isDeleteDocument AndAlso Not isFullDelete Then
            ' An ordinary delete of the whole document keeps a draft copy. A full delete, a
            ' single-asset delete and a move to draft do not write one here.
            StoreToDraft()
        End If

    End Sub

    ''' <summary>
    ''' Each affected asset is locked before ValidateDeleteDocByInvNumID checks it, so its state
    ''' cannot change between the check and the delete.
    ''' </summary>
    Private Sub ValidateDeleteOrMakeDraft(Optional invNumId As Integer = -1)
        For Each amtRow In FAAmortList
            If invNumId <> -1 AndAlso amtRow.InvNumID <> invNumId Then Continue For
            'Блокировка записи в справочнике Основные Средства
            BOS.AppLock("FAInvNum", amtRow.InvNumID.ToString(), String.Format(Resources.Resources.FAInvNumResourceLocked, amtRow.InvNumCode))
            BOS.CS.ValidateDeleteDocByInvNumID(amtRow.InvNumID, amtRow.InvNumCode, Me)
        Next
    End Sub

    ''' <summary>
    ''' Draft rows get an operation of their own. FAOperList then holds that operation, and the flag
    ''' makes Store push it to FAEngine.
    ''' </summary>
    Private Sub StoreToDraft()
        Dim AllfAOperList As New List(Of FaEngine.FAOperationRow)
        AllfAOperList.Add(New FaEngine.FAOperationRow() With {.Date = DocDate, .Op = "AMT"})
        Call Me.FAEngine.AddFAOperationRow(AllfAOperList)
        Dim opId As Long = AllfAOperList.Item(0).OpID
        'Чтобы не заблокировать объект повторно запишем код объекта в код идентификатор
        For Each amtRow In FAAmortList
            ' IDs are resolved again from the codes, since a draft may hold codes that were never
            ' posted.
            amtRow.InvNumID = GetInvNumIDFromInvNumCode(BOS, amtRow.InvNumCode)
            BOS.AppLock("FAInvNum", amtRow.InvNumID.ToString(), String.Format(Resources.Resources.FAInvNumResourceLocked, amtRow.InvNumCode))
        Next
        'Сохраняем данные в таблицу FATypes_FADraftAMT 
        Me.FAEngine.AddFADraftAMTRow(opId, FAAmortList)
        'Сохраняем в документе список созданных операций
        FAOperList = AllfAOperList
        IsReloadFAEngineLists = True
    End Sub

    ''' <summary>
    ''' For a finalizing document without the allow flag, removal is still allowed in one case: a
    ''' single asset is targeted (by ID, or as the only row) and its last AMT document is missing or
    ''' is an AMT or start-date document.
    ''' </summary>
    Private Sub InnerDeleteDraft(ByVal IsFullDelete As Boolean, Optional IsDeleteDocument As Boolean = True, Optional ByVal intInvNumID As Integer = -1)
        'Финализирующий документ, созданный системой, без разрешения удалять нельзя
        If FinalizeSystemSign = "1" AndAlso Not AllowDeleteOrMakeDraftFinalizeSystemDoc Then
            Dim IsAllowDeleteFinDraft As Boolean = False
            Dim checkInvNumID As Integer = intInvNumID
            'Для документа с одним пунктом спецификации проверяем соответствует ли документ тому чтоб данные можно удалять
            If checkInvNumID <> -1 OrElse FAAmortList.Count = 1 Then
                If checkInvNumID = -1 Then checkInvNumID = FAAmortList(0).InvNumID
                'Проверяем последний документ АМТ по основному средству
                Dim DocOrder As Guid
                Try
                    ' Exceptions from the lookup are ignored. An unset DocOrder stays Guid.Empty,
                    ' which the next test treats as permission to delete.
                    CType(BOS.CS, CommonServices).GetFALastAMTDocument(checkInvNumID, String.Empty, DocOrder, Date.MinValue, 0)
                Catch ex As Exception
                End Try
                '   Если последнего документа нет или он нужного типа, то можно удалять
                If DocOrder = Guid.Empty OrElse BOS.CS.GetDocumentDocType(DocOrder).Inlist(DocumentType.FAAMT_AmortisationDoc, DocumentType.FASTR_StartDateDoc) Then
                    IsAllowDeleteFinDraft = True
                End If
            End If
            If Not IsAllowDeleteFinDraft Then Throw New ASException(Resources.Resources.FACantDeleteOrMakeDraftSystemAmortDoc)
        End If
        ' Same split as InnerDelete: the whole document, its transactions only, or one asset's
        ' transactions.
        If intInvNumID = -1 Then
            If IsDeleteDocument Then
                MyBase.Delete(IsFullDelete)
            Else
                Me.FAEngine.DeleteTrans(True)
            End If
        Else
            Me.FAEngine.DeleteTrans(True, intInvNumID)
        End If
    End Sub

    ''' <summary>
    ''' True when this document stored no calc rows, meaning it did not change any asset's remaining
    ''' life.
    ''' </summary>
    Public ReadOnly Property IsCalcListEmpty As Boolean
        Get
            Return FACalcList.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' The copy is a new unsaved document with the header and rows. FinalizeSystemSign is not
    ''' copied, so the copy is never a finalizing document.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New FAAMT_Amortisation(BOS)
        With newDoc
            .DocDate = DocDate
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            Dim newRow As FAAmortSpecificationRow
            For Each row In FAAmortList
                newRow = New FAAmortSpecificationRow(newDoc)
                row.Clone(newRow)
                .FAAmortList.Add(newRow)
            Next
            ' Entries are copied only when the parameter is on and the entries were edited by
            ' hand. Otherwise the copy generates its own entries when stored.
            If BOS.Params().CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each entry In GetStoredEntriesList
                    .AddNewEntry(entry.Clone(newDoc))
                Next
            End If
        End With
        Return newDoc
    End Function

    ''' <summary>
    ''' Builds one entry per row with a nonzero financial sum. The debit is the expense account; the
    ''' credit is the depreciation account of the asset's previous operation. Tax sums produce no
    ''' entries.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim entriesList As New List(Of EntriesEngine.EntriesRow)
        Dim prevAccounts As FAMOV_Movement.FAMoveSpecificationRow = Nothing
        Dim expAccount, depAccount As Directories.AccountsCacheRow
        ' With no stored operation, prevAccounts stays Nothing, so the credit account and its
        ' analytics are empty strings.
        Dim isNewOperation As Boolean = FAOperList.Count = 0
        BOS.Cache.Accounts().ReloadIfNecessary()
        For Each row In FAAmortList
            If row.FinAMTDepSum <> 0 Then
                If Not isNewOperation Then
                    prevAccounts = BOS.CS.GetPreviousSyntAccountsByOpID(row.InvNumID, FAOperList(0).OpID)
                End If
                expAccount = BOS.Cache.Accounts().GetAccountByCode(row.ExpSyntAccount, False)
                If prevAccounts Is Nothing Then
                    depAccount = Nothing
                Else
                    depAccount = BOS.Cache.Accounts().GetAccountByCode(prevAccounts.DepSyntAccount, False)
                End If
                Dim entry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = row.ExpSyntAccount, .PartCodeDb = String.Empty}
                With entry
                    ' Analytic groups are written only when the account is found in the cache and
                    ' requires that analytic.
                    .Analytic1CodeDb = If(expAccount IsNot Nothing AndAlso expAccount.Analytic1, AnalyticGroup1, String.Empty)
                    .Analytic2CodeDb = If(expAccount IsNot Nothing AndAlso expAccount.Analytic2, AnalyticGroup2, String.Empty)
                    .CurrCodeDb = BOS.NCC()
                    .SyntAccountCodeCr = If(prevAccounts IsNot Nothing, prevAccounts.DepSyntAccount, String.Empty)
                    .PartCodeCr = String.Empty
                    .Analytic1CodeCr = If(depAccount IsNot Nothing AndAlso depAccount.Analytic1, AnalyticGroup1, String.Empty)
                    .Analytic2CodeCr = If(depAccount IsNot Nothing AndAlso depAccount.Analytic2, AnalyticGroup2, String.Empty)
                    .CurrCodeCr = BOS.NCC()
                    .SummNCC = row.FinAMTDepSum
                    .SummCurr = .SummNCC
                    .Comment = Comment
                    .IsSystemGenerated = True
                End With
                entriesList.Add(entry)
            End If
        Next
        ' The list goes through CompactEntries before it is returned to Store.
        CompactEntries(entriesList)
        Return entriesList
    End Function

    ''' <summary>
    ''' Only the codes and expense accounts of the rows are exported. No depreciation sums are
    ''' exported, only the draft, deleted and entry-state flags and the manual entries.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim exportDoc As New Exchange.FAAMT()
        With exportDoc
            .DocumentDate = DocDate
            .DocumentNumber = DocNum
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            .Specification = New List(Of Exchange.FAAMTSpecificationRow)()
            Dim exportRow As Exchange.FAAMTSpecificationRow
            For Each row In FAAmortList
                exportRow = New Exchange.FAAMTSpecificationRow() With {.InvNumCode = row.InvNumCode, .ExpSyntAccount = row.ExpSyntAccount}
                .Specification.Add(exportRow)
            Next
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            .DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.ManualEdited)
            .ManualEntriesList = GetManualEntriesList()
        End With
        Return New Core.Exchange.ExchangeBase() {exportDoc}
    End Function

#End Region

#Region "Document-specific subclasses"

    ''' <summary>
    ''' Rows are validated through validators registered once per type. Only InvNumCode and
    ''' ExpSyntAccount have validators.
    ''' </summary>
    Public Class FAAmortSpecificationRow
        Inherits DocumentGridRow

        Private _invNumCode As String = String.Empty
        <DocumentGridColumnAttribute("Code")> _
        Public Property InvNumCode() As String
            Get
                Return _invNumCode
            End Get
            Set(ByVal value As String)
                ' Returning early on an equal value keeps the validation bit set. A real change
                ' resets it, so the code is validated again.
                If _invNumCode = value Then Exit Property
                ResetForceValidationBit("InvNumCode")
                _invNumCode = value
            End Set
        End Property
        ''' <summary>
        ''' Unlike the code, setting the ID does not reset validation. Store and StoreToDraft
        ''' overwrite it from the code.
        ''' </summary>
        Private _InvNumID As Integer
        <DocumentGridColumnAttribute("InvNumID")> _
        Public Property InvNumID() As Integer
            Get
                Return _InvNumID
            End Get
            Set(value As Integer)
                _InvNumID = value
            End Set
        End Property
        Private _FinAMTDepSum As Decimal
        <DocumentGridColumnAttribute("FinAMTDepSum")> _
        Public Property FinAMTDepSum() As Decimal
            Get
                Return _FinAMTDepSum
            End Get
            Set(ByVal value As Decimal)
                _FinAMTDepSum = value
            End Set
        End Property
        Private _TaxAMTDepSum As Decimal
        <DocumentGridColumnAttribute("TaxAMTDepSum")> _
        Public Property TaxAMTDepSum() As Decimal
            Get
                Return _TaxAMTDepSum
            End Get
            Set(ByVal value As Decimal)
                _TaxAMTDepSum = value
            End Set
        End Property
        Private _DefIncAMTDepSum As Decimal
        <DocumentGridColumnAttribute("DefIncAMTDepSum")> _
        Public Property DefIncAMTDepSum() As Decimal
            Get
                Return _DefIncAMTDepSum
            End Get
            Set(ByVal value As Decimal)
                _DefIncAMTDepSum = value
            End Set
        End Property
        Private _expSyntAccount As String = String.Empty
        <DocumentGridColumnAttribute("ExpSyntAccount")> _
        Public Property ExpSyntAccount() As String
            Get
                Return _expSyntAccount
            End Get
            Set(ByVal value As String)
                ' Same early return as InvNumCode: a real change resets the validation bit for the
                ' expense account.
                If _expSyntAccount = value Then Exit Property
                ResetForceValidationBit("ExpSyntAccount")
                _expSyntAccount = value
            End Set
        End Property
        Private _defIncExpSyntAccount As String = String.Empty
        <DocumentGridColumnAttribute("DefIncExpSyntAccount")> _
        Public Property DefIncExpSyntAccount() As String
            Get
                Return _defIncExpSyntAccount
            End Get
            Set(ByVal value As String)
                If _defIncExpSyntAccount = value Then Exit Property
                ResetForceValidationBit("DefIncExpSyntAccount")
                _defIncExpSyntAccount = value
            End Set
        End Property

        Public Property RowNum As Integer
        Public Property InvNumCaption As String
        ''' <summary>
        ''' Not serialized by this row. Store fills it from GetFAInvNumLastState before it is used.
        ''' </summary>
        Public Property FAInvNumLastState As FAInvNumState
        ''' <summary>
        ''' Runs once per type and maps each validated column name to its check.
        ''' </summary>
        Shared Sub New()
            Dim validators As New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo))

            validators.Add("InvNumCode", Sub(row, info) ValidateCode(CType(row, FAAmortSpecificationRow), info))
            validators.Add("ExpSyntAccount", Sub(row, info) ValidateExpSyntAccount(CType(row, FAAmortSpecificationRow), info))
            DocumentGridRow.RegisterPropertyValidators(GetType(FAAmortSpecificationRow), True, validators)
        End Sub

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
            InvNumCaption = String.Empty
        End Sub

        ''' <summary>
        ''' The code is checked against the directory only when the empty-string check raised no
        ''' critical error.
        ''' </summary>
        Private Shared Sub ValidateCode(row As FAAmortSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.InvNumCode, info, Core.Resources.Code)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateInvNumCode(row.PO.BOSBase, row.InvNumCode, info)
            End If
        End Sub

        ''' <summary>
        ''' A blank account gets only the empty-string error. A non-blank one must be a leaf
        ''' account, checked with the owner's cache-relevance setting.
        ''' </summary>
        Private Shared Sub ValidateExpSyntAccount(row As FAAmortSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.ExpSyntAccount, info, Core.Resources.Account)
            If Not String.IsNullOrWhiteSpace(row.ExpSyntAccount) Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.ExpSyntAccount, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

    End Class

#End Region

End Class

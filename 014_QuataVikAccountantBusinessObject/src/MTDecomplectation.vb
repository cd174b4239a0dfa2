' Models a decomplectation document that expenses a quantity of one complect material from one
' storage and takes in its listed component materials on another storage. The nested row type
' holds each component line and registers per-column validators that the document runs before
' storing new, draft or deleted documents. Store drives the whole save in a fixed order: checks,
' code resolution, entry regeneration, draft-list upkeep, the stock movement in InnerSave, the
' component rows write, then the base save. InnerSave splits the expensed cost over the components
' in proportion to their SummaPart, and GenerateSystemEntries turns the selected parties and the
' stored income lines into accounting entries.
Option Strict On
Imports QuataVik.Core

Public Class MTDecomplectation
    Inherits Document


    ''' <summary>
    ''' One component line of the specification; the columns marked with DocumentGridColumn are the
    ''' ones the grid and the registered validators work with.
    ''' </summary>
    Class MTDecomplectationSpecificationRow
        Inherits DocumentGridRow
        <DocumentGridColumn("MTCode")>
        Public Property MTCode As String
            Get
                Return _mtCode
            End Get
            Set
                ' Returning early on an unchanged value keeps the forced-validation flag set when
                ' the same value is assigned again, for example while loading rows from the
                ' reader.
                If _mtCode = Value Then Return
                ResetForceValidationBit(NameOf(MTCode)) 'Значение было изменено => сбрасываем флаги принудительной проверки!
                _mtCode = Value
            End Set
        End Property
        Private _mtCode As String = String.Empty
        <DocumentGridColumn("MTID")>
        Public Property MTID As Int32 = -1
        <DocumentGridColumn("RowNum")>
        Public Property RowNum As Int16
        <DocumentGridColumn("Quantity")>
        Public Property Quantity As Decimal
            Get
                Return _quantity
            End Get
            Set
                If _quantity = Value Then Return
                ResetForceValidationBit(NameOf(Quantity)) 'Значение было изменено => сбрасываем флаги принудительной проверки!
                _quantity = Value
            End Set
        End Property
        Private _quantity As Decimal = 0
        <DocumentGridColumn("PricePart")>
        Public Property PricePart As Decimal
            Get
                Return _pricePart
            End Get
            Set
                If _pricePart = Value Then Return
                ResetForceValidationBit(NameOf(PricePart)) 'Значение было изменено => сбрасываем флаги принудительной проверки!
                _pricePart = Value
            End Set
        End Property
        Private _pricePart As Decimal = 0
        <DocumentGridColumn("SummaPart")>
        Public Property SummaPart As Decimal
            Get
                Return _summaPart
            End Get
            Set
                If _summaPart = Value Then Return
                ResetForceValidationBit(NameOf(SummaPart)) 'Значение было изменено => сбрасываем флаги принудительной проверки!
                _summaPart = Value
            End Set
        End Property
        Private _summaPart As Decimal = 0
        <DocumentGridColumn("SyntAcc")>
        Public Property SyntAcc As String
            Get
                Return _syntAcc
            End Get
            Set
                If _syntAcc = Value Then Return
                ResetForceValidationBit(NameOf(SyntAcc)) 'Значение было изменено => сбрасываем флаги принудительной проверки!
                _syntAcc = Value
            End Set
        End Property
        Private _syntAcc As String = String.Empty
        <DocumentGridColumn("RowID")>
        Public Property RowID As Int32
        ''' <summary>
        ''' Filled from the quantity unit of the material and read by ValidateQuantity; while it is
        ''' False the quantity must be a whole number.
        ''' </summary>
        Public Property UnitFraction As Boolean = False
        Public Property MTName As String = ""
        Public Property FullName As String = ""
        Public Property UnitBrief As String = ""
        ''' <summary>
        ''' Runs once for the type, so each of the five checked columns gets its validator
        ''' registered a single time for all rows; columns not in the dictionary, such as RowID and
        ''' the display names, are never validated.
        ''' </summary>
        Shared Sub New()
            Core.DocumentGridRow.RegisterPropertyValidators(GetType(MTDecomplectationSpecificationRow), True, New Dictionary(Of String, Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                {NameOf(MTCode), Sub(row, info) ValidateMTCode(CType(row, MTDecomplectationSpecificationRow), info)},
                {NameOf(Quantity), Sub(row, info) ValidateQuantity(CType(row, MTDecomplectationSpecificationRow), info)},
                {NameOf(PricePart), Sub(row, info) ValidatePricePart(CType(row, MTDecomplectationSpecificationRow), info)},
                {NameOf(SummaPart), Sub(row, info) ValidateSummaPart(CType(row, MTDecomplectationSpecificationRow), info)},
                {NameOf(SyntAcc), Sub(row, info) ValidateSyntAcc(CType(row, MTDecomplectationSpecificationRow), info)}
                                                                           })
        End Sub


        ''' <summary>
        ''' The persistable object passed here becomes row.PO, which the validators use to reach the
        ''' server and the cache relevance flag.
        ''' </summary>
        Public Sub New(ByVal po As Core.PersistableObject)
            MyBase.New(po)
        End Sub

        Private Shared Sub ValidateMTCode(row As MTDecomplectationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.EmptyStringValidate(row.MTCode, info, Core.Resources.Code)
            ' A critical error from the empty check stops here, so the material lookup never runs
            ' on a blank code.
            If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then Exit Sub
            ' Passes the document's CheckDBCacheRelevance flag, which the constructor sets True
            ' only for new, draft or deleted documents.
            PropertyValidator.ValidateMaterial(DirectCast(row.PO.BOSBase, BusinessObjectsServer), row.MTCode, info, row.PO.CheckDBCacheRelevance)
        End Sub
        Private Shared Sub ValidateQuantity(row As MTDecomplectationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.PositiveValidate(row.Quantity, info, Core.Resources.Quantity)
            ' Fix drops the fraction, so 2.5 compared with 2 fails and a unit without fractions
            ' gets a critical error; this replaces any text set by the positive check just before.
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub
        Private Shared Sub ValidatePricePart(row As MTDecomplectationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.PositiveValidate(row.PricePart, info, Resources.Resources.SummaPart)
        End Sub
        Private Shared Sub ValidateSummaPart(row As MTDecomplectationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.PositiveValidate(row.SummaPart, info, Resources.Resources.SummPart)
        End Sub
        Private Shared Sub ValidateSyntAcc(row As MTDecomplectationSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.EmptyStringValidate(row.SyntAcc, info, Core.Resources.Account)
            ' A blank account already has its error from the empty check, so the leaf-account
            ' lookup is skipped.
            If String.IsNullOrWhiteSpace(row.SyntAcc) Then Exit Sub
            PropertyValidator.ValidateLeafAccount(DirectCast(row.PO.BOSBase, BusinessObjectsServer), row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
        End Sub
    End Class

    ''' <summary>
    ''' Creates a new, unsaved document; Guid.Empty tells the other constructor not to load
    ''' anything.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyClass.New(BOS, Guid.Empty)
    End Sub

    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos, True, "")

        ' Load runs before the state flags are set, so StoredInDb and IsDraftOrDeleted already
        ' reflect the loaded document.
        If isn <> Guid.Empty Then Load(isn)

        Me.StateNewOrDraftOrDeleted = (Not Me.StoredInDb OrElse Me.IsDraftOrDeleted)
        ' The flag is True for new, draft or deleted documents and is what the row validators pass
        ' on to the material and account lookups.
        Me.CheckDBCacheRelevance = Me.StateNewOrDraftOrDeleted 'Только для документов в базе и не проведених или удаленных заполним справочники актуальными данными
        ' For a posted document stored in the database, the material and account caches are
        ' reloaded here once.
        If Not Me.CheckDBCacheRelevance Then
            bos.Cache.Materials.ReloadIfNecessary()
            bos.Cache.Accounts.ReloadIfNecessary()
        End If

    End Sub

    ''' <summary>
    ''' Заполняет XML строку, используемую в качестве тела документа, данными документа
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As Core.DocumentBodyWriter)
        ' The common header fields go first, then the fields of this document type under their own
        ' keys, which ParseBody reads back.
        Me.CommonFillBody(bodyWriter)
        bodyWriter.WriteString("StorageExpense", Me.StorageExpense)
        bodyWriter.WriteString("StorageIncome", Me.StorageIncome)
        bodyWriter.WriteDecimal("Qty", Me.Quantity)
        bodyWriter.WriteString("TransitAcc", Me.TransitSyntAcc)
        bodyWriter.WriteString("PartyContext", Me.PartyMethod)
        bodyWriter.WriteInteger("MaxRowId", Me.MaxRowID)
    End Sub

    ''' <summary>
    ''' Заполняет данные документа на основе XML строки, используемой в качестве тела документа
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As Core.DocumentBodyReader)
        Me.CommonParseBody(bodyReader)
        With bodyReader
            Me.StorageExpense = .GetString("StorageExpense")
            Me.StorageIncome = .GetString("StorageIncome")
            Me.Quantity = .GetDecimal("Qty")
            Me.TransitSyntAcc = .GetString("TransitAcc")
            Me.PartyMethod = .GetString("PartyContext")
            ' Runs after CommonParseBody, so the header is in place before these document-specific
            ' fields are read.
            Me.MaxRowID = .GetInteger("MaxRowID")
        End With
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        ' Resolves only the complect material; component codes and IDs are resolved row by row in
        ' Store.
        Me.MTComplectCode = modDocs.GetMaterialCodeFromMaterialID(Me.BOS, Me.MTID)
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        ' Called by InnerSave just before the expense so that MTID matches the current
        ' MTComplectCode.
        Me.MTID = modDocs.GetMaterialIDFromMaterialCode(Me.BOS, Me.MTComplectCode)
    End Sub

    ''' <summary>
    ''' Загружает заголовок и спецификацию из базы данных
    ''' </summary>
    ''' <param name="isn">ID документа</param>
    Overrides Sub Load(ByVal isn As Guid)
        ' The base load runs first; the selected parties list is then restored from the posted
        ' expense data or from the draft list, and left untouched for deleted documents or in
        ' ConvertMode.
        MyBase.Load(isn)
        If Not Me.BOS.ConvertMode Then
            If Not Me.IsDraftOrDeleted Then
                Me.MTExpDocSelectedPartiesList = Me.BOS.CS.RestoreMTExpDocSpecList(isn)
            ElseIf Not Me.IsDeleted Then
                Me.MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(isn)
            End If
        End If
        ' When rows are already present the database read is skipped, so the rows are never added
        ' twice.
        If Me.ComplectPartsList.Count <> 0 Then Exit Sub

        Dim specRow As MTDecomplectationSpecificationRow

        Using cmd = New SqlClient.SqlCommand
            cmd.Connection = Me.BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_LoadMTDecomplectationList"
            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
            End With

            Using rdr = cmd.ExecuteReader

                ' Ordinals are looked up once before the loop instead of by column name for every
                ' row.
                Dim MTIDOrdinal As Int32 = rdr.GetOrdinal("fMTID")
                Dim MTCodeOrdinal As Int32 = rdr.GetOrdinal("fMTCODE")
                Dim MTNameOrdinal As Int32 = rdr.GetOrdinal("fMTNAME")
                Dim FullCaptionOrdinal As Int32 = rdr.GetOrdinal("fFULLCAPTION")
                Dim UnitBriefOrdinal As Int32 = rdr.GetOrdinal("fUNITBRIEF")
                Dim UnitFractionOrdinal As Int32 = rdr.GetOrdinal("fUNITFRACTION")
                Dim QuantityOrdinal As Int32 = rdr.GetOrdinal("fQUANTITY")
                Dim PricePartOrdinal As Int32 = rdr.GetOrdinal("fPRICEPART")
                Dim SummaPartOrdinal As Int32 = rdr.GetOrdinal("fSUMMAPART")
                Dim AccOrdinal As Int32 = rdr.GetOrdinal("fACC")
                Dim RowIDOrdinal As Int32 = rdr.GetOrdinal("fROWID")
                Dim RowNumOrdinal As Int32 = rdr.GetOrdinal("fROWNUM")

                ' Цикл по строкам таблицы	
                While rdr.Read

                    ' Each row is created with this document as its owner, which is how its
                    ' validators later reach the server.
                    specRow = New MTDecomplectationSpecificationRow(Me)
                    With specRow
                        .MTID = rdr.GetInt32(MTIDOrdinal)
                        .MTCode = rdr.GetString(MTCodeOrdinal)
                        .MTName = rdr.GetString(MTNameOrdinal)
                        .FullName = rdr.GetString(FullCaptionOrdinal)
                        .UnitBrief = rdr.GetString(UnitBriefOrdinal)
                        .UnitFraction = rdr.GetBoolean(UnitFractionOrdinal)
                        .Quantity = rdr.GetDecimal(QuantityOrdinal)
                        .PricePart = rdr.GetDecimal(PricePartOrdinal)
                        .SummaPart = rdr.GetDecimal(SummaPartOrdinal)
                        .SyntAcc = rdr.GetString(AccOrdinal)
                        .RowID = rdr.GetInt32(RowIDOrdinal)
                        .RowNum = rdr.GetInt16(RowNumOrdinal)
                    End With
                    ' Rows are added in the order the procedure returns them; their RowNum is kept
                    ' as read but is renumbered when the document is stored.
                    Me.ComplectPartsList.Add(specRow)

                End While
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Записывает документ в базу
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As Core.StoreRequest)
        ' Preparation comes before any check: text is cleaned, the material engine is initialised
        ' and the document date must fall in an open working period.
        Me.RemoveIllegalChars()

        MTEngine.Initialize()

        Me.BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")

        ' Drafts may be saved without components or storages; a posted document needs all three.
        If Not sr.MakeDraft Then
            If Me.ComplectPartsList.Count = 0 Then Throw New Core.ASException(String.Format(Core.Resources.NamedListIsEpmty, Resources.Resources.MTComplectsParts), NameOf(ComplectPartsList))
            If String.IsNullOrWhiteSpace(Me.StorageExpense) Then Throw New Core.ASException(Core.Resources.ValidEmptyExpenseStorage, NameOf(StorageExpense))
            If String.IsNullOrWhiteSpace(Me.StorageIncome) Then Throw New Core.ASException(String.Format(Core.Resources.FieldIsEmpty, Resources.Resources.InStorage), NameOf(StorageIncome))
        End If

        ' Runs for drafts too, so two identical component lines are refused in every store mode.
        ValidateRepeatedRows()

        Dim mtRow As MTDecomplectationSpecificationRow
        Dim materialCache As Directories.MaterialsCacheRow
        Dim qntUnitRow As Directories.QntUnitsRow

        ' Only new, draft or deleted documents are re-checked and re-resolved; a posted document
        ' keeps the codes and IDs it was stored with.
        If Me.StateNewOrDraftOrDeleted Then
            Me.BOS.Cache.Materials.ReloadIfNecessary()
            Me.BOS.Cache.QntUnits.ReloadIfNecessary()
            For Each mtRow In Me.ComplectPartsList
                ' A component equal to the complect material itself is refused.
                If mtRow.MTCode = Me.MTComplectCode Then
                    Throw New Core.ASException(Resources.Resources.InvalidCodeInMTComplectation, NameOf(ComplectPartsList))
                End If
                materialCache = Nothing
                ' Also returns the material cache row, which supplies the unit needed to set
                ' UnitFraction before the list is validated.
                mtRow.MTID = modDocs.GetMaterialIdFromCode(Me.BOS, mtRow.MTCode, materialCache, False)
                If materialCache IsNot Nothing Then
                    qntUnitRow = Me.BOS.Cache.QntUnits.GetQntUnitByCode(materialCache.Unit, False)
                    If qntUnitRow IsNot Nothing Then mtRow.UnitFraction = qntUnitRow.Fraction
                End If
            Next
            Me.BOS.Cache.Accounts.ReloadIfNecessary()
            ' Validation comes last in this block because ValidateQuantity reads the UnitFraction
            ' just set and the account validator needs the reloaded account cache.
            Core.DocumentGridRow.ValidateList(Me.ComplectPartsList, Nothing, False)
        End If

        ' Entries are rebuilt only when requested and allowed; the new list replaces the existing
        ' entries one by one.
        If sr.RegenerateEntries AndAlso Me.ValidateOnRegenerateSystemEntries(sr) Then
            Dim entriesList = Me.GenerateSystemEntries
            Me.SetNewEntryList()
            For Each entryRow In entriesList
                Me.AddNewEntry(entryRow)
            Next
        ElseIf sr.IsImported AndAlso sr.StoreMode = Core.StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then 'При импорте и очистке существующих документов все старые проводки не включаем в измененный список.
            'Иначе они могут не удалиться по причине совпадения
            Me.SetNewEntryList()
        End If

        ' Some store modes need nothing beyond the entry handling above, and the stock and
        ' specification writes are then skipped.
        If Me.ProcessStoreMode(sr) Then Exit Sub 'Достигнут результат необходимый sr.StoreMode, просто выходим

        ' A new document or one whose date changed gets a fresh order number; an unchanged date
        ' keeps the old one.
        If Not Me.StoredInDb OrElse Date.Compare(Me.DocDate, Me.OldDocDate) <> 0 Then DocOrderNum = Me.GetDocOrderNum()
        ' Stored component rows are removed here because the loop at the end writes the whole list
        ' again.
        If Me.StoredInDb AndAlso Me.StateNewOrDraftOrDeleted Then Me.DeleteMTDecomplectationList()
        ' Going to draft from a posted document removes its stock transactions, saving a draft
        ' again clears the old draft parties list, and posting a draft also clears that list.
        If sr.MakeDraft Then
            If Not Me.IsDraftOrDeleted Then
                If Me.StoredInDb Then
                    MTEngine.DeleteTrans(True)
                End If
            ElseIf Not Me.IsDeleted Then
                modDocs.DeleteMTExpDraftList(Me.BOS, Me.ISN)
            End If
        ElseIf Me.IsDraft Then
            'Иначе существует документ уже в режиме ЧП, то очищаем данные временного списка выбранных партий
            modDocs.DeleteMTExpDraftList(Me.BOS, Me.ISN)
        End If

        ' In a draft with manual party choice, the chosen parties are saved to the draft list so
        ' that Load can restore them; parties with zero expense quantity are left out.
        If sr.MakeDraft AndAlso Me.PartyMethod = Core.Resources.PartySelected Then
            For Each partyRow In MTExpDocSelectedPartiesList
                If partyRow.ExpQty <> 0 Then
                    Using cmd = New SqlClient.SqlCommand
                        cmd.Connection = Me.BOS.Connection
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "asp_addMTExpDraftList"
                        With cmd.Parameters
                            .Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                            .Add("@RowID", SqlDbType.Int).Value = partyRow.GridRow
                            .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = partyRow.Base
                            .Add("@PartyRow", SqlDbType.Int).Value = partyRow.Row
                            .Add("@Quantity", SqlDbType.Money).Value = partyRow.ExpQty
                            .Add("@Summa", SqlDbType.Money).Value = partyRow.ExpSumma
                            .Add("@Acc", SqlDbType.NVarChar, 12).Value = partyRow.SyntAcc
                            cmd.ExecuteNonQuery()
                        End With
                    End Using
                End If
            Next
        End If
        ' Posting a draft or deleted document passes True so that InnerSave runs the full expense
        ' and income again even though the document is already stored.
        If Not sr.MakeDraft AndAlso Me.IsDraftOrDeleted Then
            Me.InnerSave(True)
        ElseIf Not sr.MakeDraft Then
            Me.InnerSave()
        End If
        ' With no components, or for a posted document whose specification is not rewritten, only
        ' the base save remains.
        If Me.ComplectPartsList.Count = 0 OrElse Not Me.StateNewOrDraftOrDeleted Then
            MyBase.Store(sr)
            Exit Sub
        End If
        ' Rows are renumbered from 0 in list order when written, so the stored RowNum reflects the
        ' current order; RowID is written unchanged and links each row to its income line.
        Dim i As Int16 = 0
        For Each Row In Me.ComplectPartsList
            Using cmd = New SqlClient.SqlCommand
                cmd.Connection = Me.BOS.Connection
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "asp_addMTDecomplectationList"
                With cmd.Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                    .Add("@MTID", SqlDbType.Int).Value = Row.MTID
                    .Add("@RowNum", SqlDbType.SmallInt).Value = i
                    .Add("@Quantity", SqlDbType.Money).Value = Row.Quantity
                    .Add("@PricePart", SqlDbType.Money).Value = Row.PricePart
                    .Add("@SummaPart", SqlDbType.Money).Value = Row.SummaPart
                    .Add("@Acc", SqlDbType.NVarChar, 12).Value = Row.SyntAcc
                    .Add("@RowID", SqlDbType.Int).Value = Row.RowID
                    i += CType(1, Int16)
                    cmd.ExecuteNonQuery()
                End With
            End Using
        Next Row
        ' The base save runs after the stock movement and the specification rows are written.
        MyBase.Store(sr)

    End Sub
    ''' <summary>
    ''' Moves the stock: the complect quantity is expensed from StorageExpense and each component is
    ''' taken in on StorageIncome at its share of the expensed cost; without components nothing is
    ''' done.
    ''' </summary>
    Private Sub InnerSave(Optional ByVal IsNotMakeDraftFromDraftMode As Boolean = False)
        Dim IncomeISN As Guid
        Dim IncomeRow As Int32
        If Me.ComplectPartsList.Count = 0 Then Exit Sub
        ' The full movement runs only for an unsaved document or when Store forces it for a draft
        ' or deleted one; an edited posted document only refreshes its stock lines.
        If Not Me.StoredInDb OrElse IsNotMakeDraftFromDraftMode Then

            Dim ExpenseMethod As String
            Dim outMTEntriesList As New List(Of Engines.MTEngine.PartyRow)
            Dim summaNCC As Decimal
            Dim VATSumma As Decimal
            ExpenseMethod = ""

            'Чтоб на UI можно было выводить в форме выбора партий их количество.
            MTEngine.MTExpSelectedPartiesList = Me.MTExpDocSelectedPartiesList

            ' Both storages are checked by the engine before any stock is moved.
            MTEngine.CheckParamValues(Me.StorageExpense, "")
            MTEngine.CheckParamValues(Me.StorageIncome, "")

            Dim mtRow As Directories.MaterialsCacheRow = Me.BOS.Cache.Materials.GetMaterialByCode(Me.MTComplectCode, True)
            ' An unknown complect code leaves the expense method empty.
            If mtRow IsNot Nothing Then ExpenseMethod = mtRow.ExpenseMethod
            Me.GettingIdentifiersFromCodes()
            ' Expenses the complect quantity; the engine fills outMTEntriesList with the parties
            ' used and summaNCC with their total cost in national currency, choosing parties
            ' itself when PartyMethod is automatic selection.
            MTEngine.Expense(Me.StorageExpense, Me.MTID, Me.MTComplectCode, ExpenseMethod, Me.Quantity, 0, 0,
                        Me.BOS.NCC, 0, 0, -1, Me.StorageIncome, "D", (Me.PartyMethod = Core.Resources.AutoSelection), outMTEntriesList, summaNCC)

            ' The document total becomes the cost of the expensed complect.
            Me.Summ = summaNCC
            For Each partyRow In outMTEntriesList
                VATSumma += partyRow.ExpVATSumm
            Next

            Dim specLeftTransSumma As Decimal = 0
            Dim specLeftTransVATSumma As Decimal = 0

            Dim decomplectSumma As Decimal = Me.ComplectPartsList.Sum(Function(row) row.SummaPart)
            ' With every SummaPart zero the divisor becomes 1 to avoid dividing by zero; every row
            ' but the last then gets 0 and the last row takes the whole cost.
            If decomplectSumma = 0 Then decomplectSumma = 1

            Dim currentDecomplectSpecTransSumma As Decimal
            Dim currentDecomplectSpecTransVATSumma As Decimal
            Dim specTransCommingPrice As Decimal

            For Each decomplectingSpecRow In Me.ComplectPartsList
                ' The last row takes what the earlier rounded shares leave, so the shares always
                ' add up to summaNCC and VATSumma: for summaNCC 100 and three parts of 1 each, the
                ' rows get 33.33, 33.33 and 100 - 66.66 = 33.34.
                If decomplectingSpecRow Is Me.ComplectPartsList(Me.ComplectPartsList.Count - 1) Then
                    currentDecomplectSpecTransSumma = summaNCC - specLeftTransSumma
                    currentDecomplectSpecTransVATSumma = VATSumma - specLeftTransVATSumma
                Else
                    currentDecomplectSpecTransSumma = (summaNCC * decomplectingSpecRow.SummaPart / decomplectSumma).RoundAs(2)
                    currentDecomplectSpecTransVATSumma = (VATSumma * decomplectingSpecRow.SummaPart / decomplectSumma).RoundAs(2)

                    specLeftTransSumma += currentDecomplectSpecTransSumma
                    specLeftTransVATSumma += currentDecomplectSpecTransVATSumma
                End If

                ' Unit price of the new party, rounded to four places: 33.33 over a quantity of 3
                ' gives 11.11.
                specTransCommingPrice = (currentDecomplectSpecTransSumma / decomplectingSpecRow.Quantity).RoundAs(4)

                ' The document ISN and the row's RowID identify the new party and its income line,
                ' so each component gets its own party.
                IncomeISN = Me.ISN
                IncomeRow = decomplectingSpecRow.RowID
                MTEngine.CreateParty(decomplectingSpecRow.MTID, Me.DocDate, -1, specTransCommingPrice, specTransCommingPrice, False,
                                      IncomeISN, IncomeRow, IncomeISN, IncomeRow)

                MTEngine.Income(Me.StorageIncome, IncomeISN, IncomeRow, decomplectingSpecRow.SyntAcc,
                                                         Me.BOS.NCC, decomplectingSpecRow.MTID, decomplectingSpecRow.Quantity,
                                                         currentDecomplectSpecTransSumma, currentDecomplectSpecTransVATSumma,
                                                         currentDecomplectSpecTransSumma,
                                                         IncomeRow, -1, Me.StorageExpense, "D", 0, 0, 0, False)
            Next

        Else ' документ уже есть в базе и редактируется, изменения в выбранных партиях не допускаеться => обновление строки расхода не требуется
            'обновляем строки прихода и расхода
            MTEngine.UpdateMTHIRows()

        End If
    End Sub

    ''' <summary>
    ''' Two lines count as repeated when their trimmed code, their price part and their trimmed
    ''' account all match; quantity and SummaPart are ignored.
    ''' </summary>
    Protected Overridable Sub ValidateRepeatedRows()
        For Each currentRow In Me.ComplectPartsList
            Dim mtCode As String = currentRow.MTCode.Trim
            Dim price As Decimal = currentRow.PricePart
            Dim acc As String = currentRow.SyntAcc.Trim
            ' Each pair is compared from both sides; the first match found throws, naming its
            ' code, price and account.
            For Each row In Me.ComplectPartsList
                If (currentRow IsNot row) AndAlso mtCode = row.MTCode.Trim AndAlso price = row.PricePart _
                    AndAlso acc = row.SyntAcc.Trim Then
                    Throw New Core.ASException(String.Format(Resources.Resources.ValidMtIncomeAccAndPricePart, mtCode, price.ToString, acc), NameOf(ComplectPartsList))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Удаляет документ из базы данных
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        ' On a full delete the component rows are removed first, then the base delete runs.
        If IsFullDelete Then Me.DeleteMTDecomplectationList()
        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' Removes every stored component row of this document by its ISN.
    ''' </summary>
    Private Sub DeleteMTDecomplectationList()
        Using cmd = New SqlClient.SqlCommand
            cmd.Connection = Me.BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteMTDecomplectationList"
            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                cmd.ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds a new unsaved document with this one's header fields and copies of its component
    ''' rows; number, ISN and stock data are not copied.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newMTDecomplectation As New MTDecomplectation(Me.BOS)
        With newMTDecomplectation
            .DocDate = Me.DocDate
            .MTComplectCode = Me.MTComplectCode
            .StorageIncome = Me.StorageIncome
            .StorageExpense = Me.StorageExpense
            .Comment = Me.Comment
            .Quantity = Me.Quantity
            .TransitSyntAcc = Me.TransitSyntAcc
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .PartyMethod = Me.PartyMethod

            Dim COMPROW As MTDecomplectation.MTDecomplectationSpecificationRow
            For Each actionRow In Me.ComplectPartsList
                ' Each copied row is created with the new document as owner, so its validators
                ' reach the new document's server and flags.
                COMPROW = New MTDecomplectationSpecificationRow(newMTDecomplectation)
                actionRow.Clone(COMPROW)
                newMTDecomplectation.ComplectPartsList.Add(COMPROW)
            Next

            .MaxRowID = Me.MaxRowID
            If Not Me.IsDraftOrDeleted Then
                ' The parties are read from the database under this document's ISN, not copied
                ' from the list in memory; for a deleted document the new list stays empty.
                .MTExpDocSelectedPartiesList = Me.BOS.CS.RestoreMTExpDocSpecList(Me.ISN)
            ElseIf Not Me.IsDeleted Then
                .MTExpDocSelectedPartiesList = Me.BOS.CS.RestoreMTExpDraftList(Me.ISN)
            End If

            ' With automatic selection the parties are dropped, so the engine picks them again
            ' when the copy is posted.
            If Me.PartyMethod = Core.Resources.AutoSelection Then .MTExpDocSelectedPartiesList.Clear() 'Не копируем документы в автоматическом режиме

            ' Manual entries are copied only when the server parameter allows it and this
            ' document's entries were edited by hand.
            If Me.BOS.Params.CopyDocumentEntries AndAlso Me.EntryState = EntryStates.ManualEdited AndAlso Me.GetStoredEntriesList.Count > 0 Then
                For Each entryRow In Me.GetStoredEntriesList
                    .AddNewEntry(entryRow.Clone(newMTDecomplectation))
                Next
            End If
        End With

        Return newMTDecomplectation
    End Function

    ''' <summary>
    ''' Maps the header and each component line to the exchange type; RowID and MTID are not
    ''' exported, the code stands for the material.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim exchangeMTDecomplectation As New Exchange.MTDecomplectation

        With exchangeMTDecomplectation
            .DocumentNumber = Me.DocNum
            .DocumentDate = Me.DocDate

            .MTComplectCode = Me.MTComplectCode
            .StorageIncome = Me.StorageIncome
            .StorageExpense = Me.StorageExpense
            .Comment = Me.Comment
            .Quantity = Me.Quantity
            .TransitSyntAccount = Me.TransitSyntAcc
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .PartyMethod = Me.PartyMethod

            .Specification = New List(Of Exchange.MTDecomplectationSpecificationRow)
            Dim exchangeMTDecomplectationRow As Exchange.MTDecomplectationSpecificationRow
            For Each specificationRow In Me.ComplectPartsList
                exchangeMTDecomplectationRow = New Exchange.MTDecomplectationSpecificationRow
                With exchangeMTDecomplectationRow
                    .Code = specificationRow.MTCode
                    .Quantity = specificationRow.Quantity
                    .PricePart = specificationRow.PricePart
                    .AmountPart = specificationRow.SummaPart
                    .Account = specificationRow.SyntAcc
                End With
                .Specification.Add(exchangeMTDecomplectationRow)
            Next

            ' A deleted document is exported with IsDraft set as well as IsDeleted.
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            .DocHasSystemEntries = (Me.EntryState = EntryStates.SystemGenerated_Processed) OrElse (Me.EntryState = EntryStates.SystemGenerated_Draft)
            .ManualEntriesList = Me.GetManualEntriesList
        End With

        Return {exchangeMTDecomplectation}
    End Function

    ''' <summary>
    ''' Builds two groups of entries through the transit account: each selected party's cost is
    ''' moved from the party's account to the transit account, then each stored income line's cost
    ''' is moved from the transit account to that line's account.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim entriesCollection As New List(Of EntriesEngine.EntriesRow)

        Dim analytic1 As String = ""
        Dim analytic2 As String = ""
        Dim creditAnalytic1 As String = ""
        Dim creditAnalytic2 As String = ""

        Dim accountCache As Directories.AccountsCacheRow
        Me.BOS.Cache.Accounts.ReloadIfNecessary()

        If Me.ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(Me.TransitSyntAcc) Then
            accountCache = Me.BOS.Cache.Accounts.GetAccountByCode(Me.TransitSyntAcc, False)
            If accountCache IsNot Nothing Then
                ' Analytics are filled only for account levels that use them, and only when
                ' analytics are enabled and a transit account is set.
                analytic1 = If(accountCache.Analytic1, Me.AnalyticGroup1.Trim, "")
                analytic2 = If(accountCache.Analytic2, Me.AnalyticGroup2.Trim, "")
            End If
        End If

        With entriesCollection
            For Each mtPartyRow In Me.MTExpDocSelectedPartiesList
                ' Parties with no expense sum produce no entry.
                If mtPartyRow.ExpSumma = 0 Then Continue For

                creditAnalytic1 = ""
                creditAnalytic2 = ""
                If Me.ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(mtPartyRow.SyntAcc) Then
                    accountCache = Me.BOS.Cache.Accounts.GetAccountByCode(mtPartyRow.SyntAcc, False)
                    If accountCache IsNot Nothing Then
                        creditAnalytic1 = If(accountCache.Analytic1, Me.AnalyticGroup1.Trim, "")
                        creditAnalytic2 = If(accountCache.Analytic2, Me.AnalyticGroup2.Trim, "")
                    End If
                End If
                .Add(New EntriesEngine.EntriesRow(Me) With {
                     .SyntAccountCodeDb = Me.TransitSyntAcc,
                     .PartCodeDb = "",
                     .Analytic1CodeDb = analytic1,
                     .Analytic2CodeDb = analytic2,
                     .CurrCodeDb = Me.BOS.NCC,
                     .SyntAccountCodeCr = mtPartyRow.SyntAcc,
                     .PartCodeCr = "",
                     .Analytic1CodeCr = creditAnalytic1,
                     .Analytic2CodeCr = creditAnalytic2,
                     .CurrCodeCr = Me.BOS.NCC,
                     .SummNCC = mtPartyRow.ExpSumma,
                     .SummCurr = .SummNCC,
                     .Comment = Me.Comment,
                     .Op = "M",
                     .IsSystemGenerated = True
                     })

            Next

            ' The transit analytics are copied before the loop below reuses analytic1 and
            ' analytic2 for each income line's account.
            creditAnalytic1 = analytic1
            creditAnalytic2 = analytic2

            Dim accCode As String
            Dim summa As Decimal

            Using sqlCmd As New SqlClient.SqlCommand
                With sqlCmd
                    .Connection = Me.BOS.Connection
                    .CommandText =
                      " SELECT H.fACC, H.fCOSTSUMM, C.fANALYTIC1, C.fANALYTIC2 " &
                      " FROM MTHI AS H " &
                      " INNER JOIN CHARTOFACC AS C " &
                      "         ON H.fACC = C.fACC " &
                      " WHERE fBASE = @ISN AND fDBCR = 1 " &
                      " ORDER BY fTRANS "

                    With .Parameters
                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                    End With

                    Using rdr = .ExecuteReader
                        Dim accOrdinal As Integer = rdr.GetOrdinal("fACC")
                        Dim SummaOrdinal As Integer = rdr.GetOrdinal("fCOSTSUMM")
                        Dim fAnalytic1Ordinal As Integer = rdr.GetOrdinal("fANALYTIC1")
                        Dim fAnalytic2Ordinal As Integer = rdr.GetOrdinal("fANALYTIC2")

                        While rdr.Read
                            summa = rdr.GetDecimal(SummaOrdinal)
                            accCode = rdr.GetString(accOrdinal)
                            If rdr.GetBoolean(fAnalytic1Ordinal) Then analytic1 = Me.AnalyticGroup1.Trim Else analytic1 = ""
                            If rdr.GetBoolean(fAnalytic2Ordinal) Then analytic2 = Me.AnalyticGroup2.Trim Else analytic2 = ""
                            entriesCollection.Add(New EntriesEngine.EntriesRow(Me) With {
                                 .SyntAccountCodeDb = accCode,
                                 .PartCodeDb = "",
                                 .Analytic1CodeDb = analytic1,
                                 .Analytic2CodeDb = analytic2,
                                 .CurrCodeDb = Me.BOS.NCC,
                                 .SyntAccountCodeCr = Me.TransitSyntAcc,
                                 .PartCodeCr = "",
                                 .Analytic1CodeCr = creditAnalytic1,
                                 .Analytic2CodeCr = creditAnalytic2,
                                 .CurrCodeCr = Me.CurrCode,
                                 .SummNCC = summa,
                                 .SummCurr = .SummNCC,
                                 .Comment = Me.Comment,
                                 .Op = "M",
                                 .IsSystemGenerated = True
                                })
                        End While
                    End Using
                End With
            End Using
        End With

        ' Entries built above are merged by CompactEntries before the list is returned.
        modDocs.CompactEntries(entriesCollection)
        Return entriesCollection
    End Function


    ''' <summary>
    ''' Written to and read from the document body together with the other header fields.
    ''' </summary>
    Public Property MaxRowID As Integer
    ''' <summary>
    ''' Счет расхода склада, куда списываются материалы, предназначенные к разукомплектации
    ''' </summary>
    Public Property StorageExpense As String = ""

    ''' <summary>
    ''' Счет склада, куда попадают приходные строки, полученные в результате разукомплектации
    ''' </summary>
    Public Property StorageIncome As String = ""
    ''' <summary>
    ''' The complect material being broken up; InnerSave and GettingIdentifiersFromCodes turn it
    ''' into MTID.
    ''' </summary>
    Public Property MTComplectCode As String = ""
    ''' <summary>
    ''' количество материалов в документе
    ''' </summary>
    Public Property Quantity As Decimal

    ''' <summary>
    ''' The account every entry passes through on its way from the expensed parties to the income
    ''' lines.
    ''' </summary>
    Public Property TransitSyntAcc As String = ""

    ''' <summary>
    ''' Compared with the PartySelected and AutoSelection resources to decide whether the engine
    ''' chooses parties itself and whether a draft saves the chosen ones.
    ''' </summary>
    Public Property PartyMethod As String

    ''' <summary>
    ''' Cпецификация документа "Разукомплектация"
    ''' </summary>
    Public Property ComplectPartsList As New List(Of MTDecomplectationSpecificationRow)

    ''' <summary>
    ''' The parties expensed for the complect; Load and Clone fill it from the database, InnerSave
    ''' hands it to the engine, and GenerateSystemEntries turns its nonzero sums into entries.
    ''' </summary>
    Public MTExpDocSelectedPartiesList As New List(Of Engines.MTEngine.PartyRow)

End Class

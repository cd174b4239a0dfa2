' Holds a stock revaluation document: each row takes a party's quantity out at its old cost and
' brings it back in at a new cost, and accounting entries record the difference. Header values
' travel through FillBody and ParseBody, while rows are read and written by the
' asp_*MTRevaluationList stored procedures. Load fills MTList, and for drafts refreshes costs and
' VAT from the current party state. Store then validates the rows, rebuilds
' MTExpDocSelectedPartiesList from MTList, and either keeps a draft expense list or drives
' MTEngine through Expense, CreateParty and Income. GenerateSystemEntries turns the same rows into
' entries against RevaluationSyntAcc, with an extra balancing entry for price-formation type "3".
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.XtraEditors.DXErrorProvider


''' <summary>
''' The document's header lives in its body values, and its rows live in MTList. The engine-facing
''' copy of the rows is MTExpDocSelectedPartiesList, rebuilt on every full Store, so edits made to
''' that list directly do not survive a store.
''' </summary>
Public Class MTRevaluation
    Inherits Document

#Region "Document body values"

    ''' <summary>
    ''' Parties chosen for expense. Load restores it from the posted spec list or the draft list.
    ''' Store clears and refills it from MTList, hands it to MTEngine before Expense, and writes it
    ''' to the draft list when storing as a draft.
    ''' </summary>
    Public MTExpDocSelectedPartiesList As List(Of PartyRow)
    ''' <summary>Вид документа формирования состава и цен ТМЦ</summary>
    Public Property PriceFormationOpType As String = ""
    ''' <summary>Коэффициэнт</summary>
    Public Property Coefficient As Decimal
    ''' <summary>Дата состояния</summary>
    Public Property PriceTypeDate As Date?
    ''' <summary>Состояние цен</summary>
    Public Property PriceType As String = ""
    ''' <summary>Распределяемая сумма</summary>
    Public Property DistrSum As Decimal = 0
    ''' <summary>Распределяемая сумма по </summary>
    Public Property DistrSumBy As String = ""
    ''' <summary>По учетной суммме с учетом НДС</summary>
    Public Property DistrOnVATSums As Boolean = False
    ''' <summary>Цена</summary>
    Public Property Price As Decimal = 0
    ''' <summary>Счет выбывания, обязательный счет</summary>
    Public Property RevaluationSyntAcc As String = ""

    ''' <summary>
    ''' Specification rows. Load reads them from the database only while the list is empty. Store
    ''' validates, persists and posts from them, and GenerateSystemEntries produces one entry per
    ''' row.
    ''' </summary>
    Public Property MTList() As List(Of MTRevaluationSpecificationRow)

#End Region

#Region " Initialization "

    Public Sub New(bos As BusinessObjectsServer)
        Me.New(bos, Guid.Empty)
    End Sub

    ''' <summary>
    ''' Guid.Empty means a new, unsaved document and skips Load. StateNewOrDraftOrDeleted is
    ''' computed after Load, because StoredInDb and IsDraftOrDeleted reflect the loaded state; Store
    ''' later relies on this flag to decide whether rows are rewritten.
    ''' </summary>
    Public Sub New(bos As BusinessObjectsServer, isn As Guid)
        MyBase.New(bos)
        Coefficient = 1
        MTExpDocSelectedPartiesList = New List(Of PartyRow)
        MTList = New List(Of MTRevaluationSpecificationRow)
        If Not isn = Guid.Empty Then Load(isn)

        StateNewOrDraftOrDeleted = (Not StoredInDb OrElse IsDraftOrDeleted)

        ' Row validators read CheckDBCacheRelevance through row.PO, so new and draft documents
        ' check caches during each validation. Posted documents instead reload the material and
        ' account caches once, below.
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        'For new document always need to check DB cashes relevance
        If Not CheckDBCacheRelevance Then
            bos.Cache.Materials().ReloadIfNecessary()
            bos.Cache.Accounts().ReloadIfNecessary()
        End If
    End Sub

#End Region

#Region "Overrides methods"

    ''' <summary>
    ''' Each key written here must match the key ParseBody reads. RevaluationSyntAcc is kept under
    ''' "RvlAcc", so renaming either side would leave stored documents unreadable for that value.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)

        bodyWriter.WriteString("PriceFormationOpType", PriceFormationOpType)
        bodyWriter.WriteDecimal("Coefficient", Coefficient)
        bodyWriter.WriteDate("PriceTypeDate", PriceTypeDate)
        bodyWriter.WriteString("PriceType", PriceType)
        bodyWriter.WriteDecimal("DistrSum", DistrSum)
        bodyWriter.WriteString("DistrSumBy", DistrSumBy)
        bodyWriter.WriteBoolean("DistrOnVATSums", DistrOnVATSums)
        bodyWriter.WriteDecimal("Price", Price)
        bodyWriter.WriteString("RvlAcc", RevaluationSyntAcc)

    End Sub

    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            PriceFormationOpType = .GetString("PriceFormationOpType")
            Coefficient = .GetDecimal("Coefficient")
            PriceTypeDate = .GetDate("PriceTypeDate")
            PriceType = .GetString("PriceType")
            DistrSum = .GetDecimal("DistrSum")
            DistrSumBy = .GetString("DistrSumBy")
            DistrOnVATSums = .GetBoolean("DistrOnVATSums")
            Price = .GetDecimal("Price")
            RevaluationSyntAcc = .GetString("RvlAcc")
            ' In convert mode, identifiers are resolved from codes only after every body value has
            ' been read.
            If BOS.ConvertMode Then
                GettingIdentifiersFromCodes()
            End If
        End With
    End Sub

    ''' <summary>
    ''' The base Load runs first so that IsDraftOrDeleted is valid. Posted documents restore the
    ''' expense spec list, drafts restore the draft list, and deleted documents keep whatever list
    ''' they already had. Convert mode skips this step.
    ''' </summary>
    Public Overrides Sub Load(ByVal isn As System.Guid)
        MyBase.Load(isn)
        If Not BOS.ConvertMode Then
            If Not IsDraftOrDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDocSpecList(isn)
            ElseIf Not IsDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS().RestoreMTExpDraftList(isn)
            End If
        End If

        ' Rows are read only into an empty list, so a second Load on a document that already has
        ' rows does not duplicate them.
        If MTList.Count = 0 Then
            Dim row As MTRevaluationSpecificationRow
            Dim fROWNUM, fMTID, fSTORAGE, fMTCODE, fMTNAME, fFULLCAPTION, fUNITBRIEF, fUNITFRACTION, fQUANTITY As Integer
            Dim fEXPMETHOD, MTEXPMETHOD, fCOST, fNEWCOST, fACC, fINCOMEDATE, fINCOMEDOC, fINCOMEDOCNUM As Integer
            Dim fROWID, fPARTYBASE, fPARTYROW, fPARTID As Integer

            Using Command As New SqlCommand
                Command.Connection = BOS.Connection
                Command.CommandType = CommandType.StoredProcedure
                Command.CommandText = "asp_LoadMTRevaluationList"
                With Command
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
                    Using Reader As SqlDataReader = .ExecuteReader
                        With Reader
                            ' Column ordinals are resolved once before the read loop, and every
                            ' ordinal must exist in the procedure's result set or GetOrdinal
                            ' throws.
                            fROWNUM = .GetOrdinal("fROWNUM")
                            fMTID = .GetOrdinal("fMTID")
                            fSTORAGE = .GetOrdinal("fSTORAGE")
                            fMTCODE = .GetOrdinal("fMTCODE")
                            fMTNAME = .GetOrdinal("fMTNAME")
                            fFULLCAPTION = .GetOrdinal("fFULLCAPTION")
                            fUNITBRIEF = .GetOrdinal("fUNITBRIEF")
                            fUNITFRACTION = .GetOrdinal("fUNITFRACTION")
                            fQUANTITY = .GetOrdinal("fQUANTITY")
                            fEXPMETHOD = .GetOrdinal("fEXPMETHOD")
                            MTEXPMETHOD = .GetOrdinal("MTEXPMETHOD")
                            fCOST = .GetOrdinal("fCOST")
                            fNEWCOST = .GetOrdinal("fNEWCOST")
                            fACC = .GetOrdinal("fACC")
                            fINCOMEDATE = .GetOrdinal("fINCOMEDATE")
                            fINCOMEDOC = .GetOrdinal("fINCOMEDOC")
                            fINCOMEDOCNUM = .GetOrdinal("fINCOMEDOCNUM")
                            fROWID = .GetOrdinal("fROWID")
                            fPARTYBASE = .GetOrdinal("fPARTYBASE")
                            fPARTYROW = .GetOrdinal("fPARTYROW")
                            fPARTID = .GetOrdinal("fPARTID")

                            While .Read
                                row = New MTRevaluationSpecificationRow(Me)
                                ' RowNum is read as Int16, matching the SmallInt @RowNum that
                                ' Store writes.
                                row.RowNum = .GetInt16(fROWNUM)
                                row.MTID = .GetInt32(fMTID)
                                row.MTCode = .GetString(fMTCODE)
                                row.MTName = .GetString(fMTNAME)
                                row.FullName = .GetString(fFULLCAPTION)
                                row.Storage = .GetString(fSTORAGE)
                                ' Quantity and both costs are rounded to 4 decimal places as they
                                ' are loaded.
                                row.Quantity = .GetDecimal(fQUANTITY).RoundAs(4)
                                row.UnitBrief = .GetString(fUNITBRIEF)
                                row.UnitFraction = .GetBoolean(fUNITFRACTION)
                                row.Cost = .GetDecimal(fCOST).RoundAs(4)
                                row.NewCost = .GetDecimal(fNEWCOST).RoundAs(4)
                                row.SyntAcc = .GetString(fACC)
                                row.IncomeDate = .GetDateTime(fINCOMEDATE)
                                ' IncomeDoc is a display string: the decoded document type, two
                                ' spaces, "N " and the income document number.
                                row.IncomeDoc = modDocs.DecodeDocType(.GetByte(fINCOMEDOC), False) & "  N " & .GetString(fINCOMEDOCNUM)
                                row.RowID = .GetInt32(fROWID)
                                row.PartyBase = .GetGuid(fPARTYBASE)
                                row.PartyRow = .GetInt32(fPARTYROW)
                                row.PartID = .GetInt32(fPARTID)
                                ' Drafts take the expense method from the MTEXPMETHOD column, and
                                ' other documents take it from fEXPMETHOD.
                                If Me.IsDraft Then
                                    row.ExpenseMethod = .GetString(MTEXPMETHOD)
                                Else
                                    row.ExpenseMethod = .GetString(fEXPMETHOD)
                                End If
                                Me.MTList.Add(row)
                            End While
                        End With
                    End Using
                End With
            End Using

            ' A draft has not yet been expensed, so its cost, sums and expensable quantity are
            ' refreshed from the current party state.
            If Me.IsDraft Then
                RefreshPartyData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each row, builds a PartyRow keyed by PartyBase, PartyRow and account, with the row
    ''' quantity as ExpQty, and lets CS.RefreshPartyData fill it for the row's storage. The row then
    ''' receives Cost, CostSumm from Summa, VATSumm from ExpVATSumm and ExpQuantity from ExpQty;
    ''' Store uses the last two to scale VAT.
    ''' </summary>
    Public Sub RefreshPartyData()
        Dim party As New PartyRow
        For Each row In MTList
            party = New PartyRow
            party.Base = row.PartyBase
            party.Row = row.PartyRow
            party.SyntAcc = row.SyntAcc
            party.ExpQty = row.Quantity
            BOS.CS().RefreshPartyData(party, row.Storage)
            row.Cost = party.Cost
            row.CostSumm = party.Summa
            row.VATSumm = party.ExpVATSumm
            row.ExpQuantity = party.ExpQty
        Next
    End Sub

    ''' <summary>
    ''' The order matters: clean and initialise, check the period, optionally regenerate entries,
    ''' then, unless ProcessStoreMode handled the request, validate, rewrite rows, maintain draft
    ''' lists, post stock movements, set Summ and finally store the base document.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        Dim ADD_MTID As Guid
        Dim ADD_PARTID As Integer
        Dim InitCost As Decimal
        Dim NewCost As Decimal
        Dim party As PartyRow
        Dim remVATSumm As Decimal
        Dim newVATSumm As Decimal

        Dim ADD_MTExpDocSelectedPartyList As New List(Of PartyRow)

        RemoveIllegalChars()
        ' MTEngine is initialised before any DeleteTrans, Expense, CreateParty, Income or
        ' UpdateMTHIRows call made later in this method.
        MTEngine.Initialize()

        If Not BOS.ConvertMode Then
            BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")
        End If

        ' The entry list is replaced only when regeneration is requested and its validation
        ' passes. Otherwise the existing entries are kept.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim newEntryList As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each nextEntry As EntriesEngine.EntriesRow In newEntryList
                AddNewEntry(nextEntry)
            Next
        End If

        ' When ProcessStoreMode returns True, everything below is skipped, including MyBase.Store.
        If Not ProcessStoreMode(sr) Then
            If Not BOS.ConvertMode Then
                ' An order number is assigned to a new document, or again when the document date
                ' has changed.
                If Not StoredInDb OrElse DocDate <> OldDocDate Then
                    DocOrderNum = GetDocOrderNum()
                End If
            End If

            ' Every row gets an expense method, filled from the material when blank. The two flags
            ' record whether method "5" and any other method have been seen, and once both are set
            ' the store throws. For example, methods "5" then "1" fail on the second row, so all
            ' rows must share one kind.
            Dim expMethodByDocTmf As Boolean = False
            Dim expMethodByMatM As Boolean = False
            For Each row As MTRevaluationSpecificationRow In MTList
                If String.IsNullOrWhiteSpace(row.ExpenseMethod) Then
                    row.ExpenseMethod = BOS.CS.GetMaterialExpMethodByID(row.MTID)
                End If
                If row.ExpenseMethod = "5" Then
                    expMethodByDocTmf = True
                Else
                    expMethodByMatM = True
                End If
                If expMethodByDocTmf Then
                    If expMethodByMatM Then
                        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.BaseDocNotExist)
                    End If
                End If
            Next

            ' Rebuilds the party list from scratch. Qty and ExpQty are both the row quantity,
            ' Summa and ExpSumma are both CostSumm, and GridRow carries RowID back to the
            ' specification row.
            MTExpDocSelectedPartiesList.Clear()

            For Each row As MTRevaluationSpecificationRow In MTList
                party = New PartyRow
                party.Base = row.PartyBase
                party.Row = row.PartyRow
                party.GridRow = row.RowID
                party.Qty = row.Quantity
                party.ExpQty = party.Qty
                party.Cost = row.Cost
                party.Summa = row.CostSumm
                party.ExpSumma = party.Summa
                party.MTID = row.MTID
                party.SyntAcc = row.SyntAcc
                party.IncomeDate = row.IncomeDate
                Me.MTExpDocSelectedPartiesList.Add(party)
            Next

            ' Stored rows are rewritten only for new, draft or deleted documents. Old rows are
            ' deleted first because every row is inserted again below.
            If StateNewOrDraftOrDeleted Then
                If StoredInDb Then
                    'Удаляем старые спецификации
                    DeleteMTRevaluationList()
                End If

                ' Caches are reloaded before the row list is validated, so materials and accounts
                ' are checked against current data.
                If Not BOS.ConvertMode Then
                    ' перегружаем кеш счетов и материалов если их необходимо перечитать
                    BOS.Cache.Materials().ReloadIfNecessary()
                    BOS.Cache.Accounts().ReloadIfNecessary()
                    ' проверяем справочники документа (материалы, счета) на актуальность
                    DocumentGridRow.ValidateList(MTList, "MTList", False)
                End If
            End If

            ' удаляем доки ДМТЗ
            If sr.MakeDraft Then
                ' When storing as a draft, a posted stored document has its stock transactions
                ' removed, and an existing draft drops its old draft list before the list is
                ' re-added below. When posting a draft, its draft list is removed.
                If Not IsDraftOrDeleted Then
                    If StoredInDb Then
                        MTEngine.DeleteTrans(True) ' удаление проводок при удалении документа
                    End If
                ElseIf Not IsDeleted Then
                    modDocs.DeleteMTExpDraftList(BOS, ISN)
                End If
            ElseIf IsDraft Then
                modDocs.DeleteMTExpDraftList(BOS, ISN)
            End If

            ' добавляем документ для ДМТЗ и материал-группы
            If sr.MakeDraft Then
                ' Only parties with a nonzero expense quantity are written to the draft list.
                For Each row As PartyRow In MTExpDocSelectedPartiesList
                    If row.ExpQty <> 0 Then 'Мы больше 2016.02 не добавляем записей с нулевым количеством для выбывания.
                        Using cm As New SqlCommand
                            With cm
                                .Connection = BOS.Connection
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = "asp_addMTExpDraftList"
                                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                .Parameters.Add("@RowID", SqlDbType.Int).Value = row.GridRow
                                .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = row.Base
                                .Parameters.Add("@PartyRow", SqlDbType.Int).Value = row.Row
                                .Parameters.Add("@Quantity", SqlDbType.Money).Value = row.ExpQty
                                .Parameters.Add("@Summa", SqlDbType.Money).Value = row.ExpSumma
                                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAcc
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End If
                Next
            End If

            ' Each row is checked before insertion: a negative quantity, a fractional quantity on
            ' a unit without fractions, or NewCost of zero or less throws. Example: 2.5 on a
            ' whole-unit material fails.
            If StateNewOrDraftOrDeleted Then
                Dim RowNum As Int16 = 0
                For Each row As MTRevaluationSpecificationRow In MTList
                    Using Cm As New SqlCommand
                        With Cm
                            If row.Quantity < 0 Then Throw New ASException(String.Format(Resources.Resources.QuantityIsPositiveForMT, row.MTCode))
                            If row.Quantity <> Fix(row.Quantity) AndAlso Not row.UnitFraction Then
                                Throw New ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode))
                            End If
                            If row.NewCost <= 0 Then Throw New ASException(String.Format(Resources.Resources.PriceIsPositiveForMT, row.MTCode))
                            .Connection = BOS.Connection()
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_addMTRevaluationList"
                            .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                            ' Stored row numbers are reassigned from 0 in list order, regardless
                            ' of each row's RowNum.
                            .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = RowNum
                            .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = row.Storage
                            .Parameters.Add("@MTID", SqlDbType.Int).Value = row.MTID
                            .Parameters.Add("@Quantity", SqlDbType.Money).Value = row.Quantity
                            .Parameters.Add("@Cost", SqlDbType.Money).Value = row.Cost
                            .Parameters.Add("@NewCost", SqlDbType.Money).Value = row.NewCost
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAcc
                            .Parameters.Add("@ExpMethod", SqlDbType.Char, 1).Value = row.ExpenseMethod
                            .Parameters.Add("@RowID", SqlDbType.Int).Value = row.RowID
                            .Parameters.Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = row.PartyBase
                            .Parameters.Add("@PartyRow", SqlDbType.Int).Value = row.PartyRow
                            ' The increment comes after @RowNum is bound, so the first row is
                            ' stored as 0.
                            RowNum += 1
                            .ExecuteNonQuery()
                        End With
                    End Using
                Next
            End If

            ' One running value is passed to every Expense call of this store.
            remVATSumm = 0

            ' A draft or deleted document is being posted. Each row is expensed from its party and
            ' then received again at the new cost into a party created under this document's ISN
            ' and RowID, whatever its expense method.
            If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
                If MTList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                    MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                    For Each row As MTRevaluationSpecificationRow In MTList
                        MTEngine.Expense(row.Storage, row.MTID, row.MTCode, row.ExpenseMethod, row.Quantity, 0, 0, BOS.NCC, 0, row.RowID, row.PartID, row.SyntAcc, "P", False, ADD_MTExpDocSelectedPartyList, remVATSumm)
                        ADD_MTID = ISN
                        ADD_PARTID = row.RowID
                        ' Line sums are rounded to 2 places. Example: quantity 4, Cost 12.5 and
                        ' NewCost 15 give InitCost 50.00 and NewCost 60.00.
                        InitCost = (row.Quantity * row.Cost).RoundAs(2)
                        NewCost = (row.Quantity * row.NewCost).RoundAs(2)

                        ' VAT follows the share of the expensable quantity. With VATSumm 18,
                        ' ExpQuantity 6 and Quantity 4 the result is 12; equal quantities keep 18;
                        ' and a zero ExpQuantity gives 0 instead of dividing by zero.
                        If row.Quantity = row.ExpQuantity Then
                            newVATSumm = row.VATSumm
                        ElseIf row.ExpQuantity <> 0 Then
                            newVATSumm = ((row.VATSumm / row.ExpQuantity) * row.Quantity)
                        Else
                            newVATSumm = 0
                        End If

                        ' With DistrOnVATSums set, VAT is scaled by the cost ratio, so 12 * 60 /
                        ' 50 = 14.40. A zero InitCost skips the scaling to avoid dividing by zero.
                        If DistrOnVATSums AndAlso InitCost <> 0 Then
                            newVATSumm = ((NewCost / InitCost) * newVATSumm)
                        End If
                        newVATSumm = newVATSumm.RoundAs(2)

                        MTEngine.CreateParty(row.MTID, row.IncomeDate, row.PartID, row.Cost, row.Cost, False, ADD_MTID, ADD_PARTID, row.PartyBase, row.PartyRow)
                        MTEngine.Income(row.Storage, ADD_MTID, ADD_PARTID, row.SyntAcc, BOS.NCC, row.MTID, row.Quantity, NewCost, newVATSumm, NewCost, row.RowID, row.PartID, row.Storage, "P", 0, 0, 0, False)
                    Next
                End If
            ElseIf Not sr.MakeDraft AndAlso Not BOS.ConvertMode Then
                ' A new document posted straight away follows the same expense and VAT steps. Rows
                ' with method "5", however, receive stock back into their original party
                ' (PartyBase, PartyRow) instead of a new one. A document already stored and posted
                ' only calls UpdateMTHIRows.
                If Not StoredInDb Then
                    MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                    For Each row As MTRevaluationSpecificationRow In MTList
                        MTEngine.Expense(row.Storage, row.MTID, row.MTCode, row.ExpenseMethod, row.Quantity, 0, 0, BOS.NCC, 0, row.RowID, row.PartID, row.SyntAcc, "P", False, ADD_MTExpDocSelectedPartyList, remVATSumm)
                        InitCost = (row.Quantity * row.Cost).RoundAs(2)
                        NewCost = (row.Quantity * row.NewCost).RoundAs(2)
                        If row.Quantity = row.ExpQuantity Then
                            newVATSumm = row.VATSumm
                        ElseIf row.ExpQuantity <> 0 Then
                            newVATSumm = ((row.VATSumm / row.ExpQuantity) * row.Quantity)
                        Else
                            newVATSumm = 0
                        End If

                        If DistrOnVATSums AndAlso InitCost <> 0 Then
                            newVATSumm = ((NewCost / InitCost) * newVATSumm)
                        End If
                        newVATSumm = newVATSumm.RoundAs(2)

                        If row.ExpenseMethod <> "5" Then
                            ADD_MTID = ISN
                            ADD_PARTID = row.RowID

                            MTEngine.CreateParty(row.MTID, row.IncomeDate, row.PartID, row.Cost, row.Cost, False, ADD_MTID, ADD_PARTID, row.PartyBase, row.PartyRow)
                        Else
                            ADD_MTID = row.PartyBase
                            ADD_PARTID = row.PartyRow
                        End If
                        MTEngine.Income(row.Storage, ADD_MTID, ADD_PARTID, row.SyntAcc, BOS.NCC, row.MTID, row.Quantity, NewCost, newVATSumm, NewCost, row.RowID, row.PartID, row.Storage, "P", 0, 0, 0, False)
                    Next
                Else
                    ' Обновляем строки приходов со способом выбытия "По коллекциям" для вновь приходуемой партии
                    MTEngine.UpdateMTHIRows()
                End If
            End If

            ' Summ is the document total at the new cost, rounded to 2 places. It is set before
            ' MyBase.Store so that the stored header includes it.
            Summ = MTList.Sum(Function(row) row.Quantity * row.NewCost).RoundAs(2)
            MyBase.Store(sr)
        End If
    End Sub

    ''' <summary>
    ''' Only a full delete removes the stored specification rows, and it does so before the base
    ''' deletion.
    ''' </summary>
    Public Overrides Sub Delete(Optional isFullDelete As Boolean = False)
        If isFullDelete Then
            DeleteMTRevaluationList()
        End If
        MyBase.Delete(isFullDelete)
    End Sub

    Private Sub DeleteMTRevaluationList()
        Using Cm As New SqlCommand
            With Cm
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteMTRevaluationList"
                With .Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                End With
                Cm.ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The copy is built with the single-argument constructor, so it is new and unsaved. Header
    ''' values, analytics and the comment are copied, and each row is cloned into a row owned by the
    ''' copy. Manually edited entries are copied only when the CopyDocumentEntries parameter allows
    ''' it and stored entries exist.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New MTRevaluation(BOS)
        With newDoc
            .PriceFormationOpType = PriceFormationOpType
            .Coefficient = Coefficient
            .PriceTypeDate = PriceTypeDate
            .PriceType = PriceType
            .DistrSum = DistrSum
            .DistrSumBy = DistrSumBy
            .DistrOnVATSums = DistrOnVATSums
            .Price = Price
            .RevaluationSyntAcc = RevaluationSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment

            Dim row As MTRevaluationSpecificationRow
            For Each elem As MTRevaluationSpecificationRow In MTList
                row = New MTRevaluationSpecificationRow(newDoc)
                elem.Clone(row)
                newDoc.MTList.Add(row)
            Next

            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each ent As EntriesEngine.EntriesRow In GetStoredEntriesList
                    .AddNewEntry(ent.Clone(newDoc))
                Next
            End If

        End With
        Return newDoc
    End Function
    ''' <summary>
    ''' Produces one entry per row for Quantity * |NewCost - Cost|, rounded to 2 places. A price
    ''' drop debits RevaluationSyntAcc and credits the material account, and a rise reverses them.
    ''' Example: 4 * |15 - 12.5| = 10.00, debited to the row's account and credited to
    ''' RevaluationSyntAcc.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As System.Collections.Generic.List(Of EntriesEngine.EntriesRow)
        Dim SummNCC As Decimal = 0
        Dim newEntriesList As New List(Of EntriesEngine.EntriesRow)
        Dim newEntry As EntriesEngine.EntriesRow
        BOS.Cache.Accounts.ReloadIfNecessary()

        Dim an1 As String = String.Empty
        Dim an2 As String = String.Empty
        ' Analytics on the revaluation side are filled only when analytics are enabled and that
        ' account carries the matching analytic flag; otherwise they stay empty.
        If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(RevaluationSyntAcc) Then
            Dim rvlAcc As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(RevaluationSyntAcc, False)
            If rvlAcc IsNot Nothing Then
                If rvlAcc.Analytic1 Then an1 = AnalyticGroup1
                If rvlAcc.Analytic2 Then an2 = AnalyticGroup2
            End If
        End If

        Dim an_1 As String
        Dim an_2 As String

        For Each materialRow In MTList
            an_1 = String.Empty
            an_2 = String.Empty
            ' Material-side analytics are looked up only when both the revaluation account and the
            ' row account are set.
            If Not String.IsNullOrWhiteSpace(RevaluationSyntAcc) AndAlso Not String.IsNullOrWhiteSpace(materialRow.SyntAcc) Then
                Dim acc As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(materialRow.SyntAcc, False)
                If acc IsNot Nothing Then
                    If acc.Analytic1 Then an_1 = AnalyticGroup1
                    If acc.Analytic2 Then an_2 = AnalyticGroup2
                End If
            End If

            ' Using the absolute difference keeps SummNCC non-negative, and the comparisons below
            ' choose which side is debited.
            SummNCC = (materialRow.Quantity * Math.Abs(materialRow.NewCost - materialRow.Cost)).RoundAs(2)
            newEntry = New EntriesEngine.EntriesRow(Me)

            newEntry.SyntAccountCodeDb = If(materialRow.NewCost < materialRow.Cost, RevaluationSyntAcc, materialRow.SyntAcc)
            newEntry.PartCodeDb = String.Empty
            newEntry.Analytic1CodeDb = If(materialRow.NewCost < materialRow.Cost, an1, an_1)
            newEntry.Analytic2CodeDb = If(materialRow.NewCost < materialRow.Cost, an2, an_2)
            newEntry.CurrCodeDb = BOS.NCC
            newEntry.SyntAccountCodeCr = If(materialRow.NewCost < materialRow.Cost, materialRow.SyntAcc, RevaluationSyntAcc)
            newEntry.PartCodeCr = String.Empty
            newEntry.Analytic1CodeCr = If(materialRow.NewCost < materialRow.Cost, an_1, an1)
            newEntry.Analytic2CodeCr = If(materialRow.NewCost < materialRow.Cost, an_2, an2)
            newEntry.CurrCodeCr = BOS.NCC
            newEntry.SummNCC = SummNCC
            newEntry.SummCurr = SummNCC
            newEntry.Comment = Comment
            newEntry.Op = "M"
            newEntry.IsSystemGenerated = True
            newEntriesList.Add(newEntry)

        Next

        CompactEntries(newEntriesList)

        ' The total is taken after CompactEntries and adds amounts from both directions.
        Dim revlSumm As Decimal = newEntriesList.Sum(Function(row) row.SummNCC).RoundAs(2)

        ' For type "3", DistrSum minus that total is booked between RevaluationSyntAcc and the
        ' VarianceAcc parameter. Example: DistrSum 100 and total 90 give delta 10, debiting
        ' VarianceAcc and crediting RevaluationSyntAcc; a delta of -5 debits RevaluationSyntAcc
        ' and credits VarianceAcc 5.
        If PriceFormationOpType = CStr(3) Then ' Выравнивание
            Dim delta As Decimal = DistrSum - revlSumm
            If delta <> 0 Then
                Dim varianceAcc As String = BOS.Params().VarianceAcc
                Dim a1 As String = String.Empty
                Dim a2 As String = String.Empty
                If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(varianceAcc) Then
                    Dim vA As AccountsCacheRow = BOS.Cache.Accounts().GetAccountByCode(varianceAcc, False)
                    If vA IsNot Nothing Then
                        If vA.Analytic1 Then a1 = AnalyticGroup1
                        If vA.Analytic2 Then a2 = AnalyticGroup2
                    End If
                End If
                newEntriesList.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = If(delta < 0, RevaluationSyntAcc, varianceAcc),
                                                                        .PartCodeDb = String.Empty,
                                                                        .Analytic1CodeDb = If(delta < 0, an1, a1),
                                                                        .Analytic2CodeDb = If(delta < 0, an2, a2),
                                                                        .CurrCodeDb = BOS.NCC,
                                                                        .SyntAccountCodeCr = If(delta < 0, varianceAcc, RevaluationSyntAcc),
                                                                        .PartCodeCr = String.Empty,
                                                                        .Analytic1CodeCr = If(delta < 0, a1, an1),
                                                                        .Analytic2CodeCr = If(delta < 0, a2, an2),
                                                                        .CurrCodeCr = BOS.NCC,
                                                                        .SummNCC = Math.Abs(delta),
                                                                        .SummCurr = .SummNCC,
                                                                        .Comment = Comment,
                                                                        .Op = "M",
                                                                        .IsSystemGenerated = True})

            End If
        End If
        Return newEntriesList
    End Function

#End Region

#Region "MTExpDocSpecificationRow"

    ''' <summary>
    ''' One specification row. The setters of MTCode, Quantity, NewCost and SyntAcc reset their
    ''' force-validation bit only when the value actually changes. These four properties are the
    ''' ones given validators in the shared constructor.
    ''' </summary>
    Public Class MTRevaluationSpecificationRow
        Inherits DocumentGridRow


        <DocumentGridColumn("RowNum")>
        Public Property RowNum As Short

        <DocumentGridColumn("Storage")>
        Public Property Storage As String = ""

        Private _mtCode As String = String.Empty

        <DocumentGridColumn("Code")>
        Public Property MTCode As String
            Get
                Return _mtCode
            End Get
            Set(ByVal value As String)
                If _mtCode <> value Then
                    ResetForceValidationBit("MTCode")
                    _mtCode = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Defaults to -1 until a material is assigned.
        ''' </summary>
        <DocumentGridColumn("MTID")>
        Public Property MTID As Integer = -1

        Private _quantity As Decimal = 0

        <DocumentGridColumn("QTY")>
        Public Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
            Set(ByVal Value As Decimal)
                If _quantity <> Value Then
                    ResetForceValidationBit("Quantity")
                    _quantity = Value
                End If
            End Set
        End Property

        <DocumentGridColumn("Cost")>
        Public Property Cost As Decimal

        Private _newCost As Decimal = 0

        <DocumentGridColumn("NewCost")>
        Public Property NewCost() As Decimal
            Get
                Return _newCost
            End Get
            Set(ByVal Value As Decimal)
                If _newCost <> Value Then
                    ResetForceValidationBit("NewCost")
                    _newCost = Value
                End If
            End Set
        End Property

        Private _syntAcc As String = String.Empty

        <DocumentGridColumn("SyntAcc")>
        Public Property SyntAcc() As String
            Get
                Return _syntAcc
            End Get
            Set(ByVal Value As String)
                If _syntAcc <> Value Then
                    ResetForceValidationBit("SyntAcc")
                    _syntAcc = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Дата прихода 
        ''' </summary>
        <DocumentGridColumn("IncomeDate")>
        Public Property IncomeDate As Date

        ''' <summary>
        ''' Документ прихода
        ''' </summary>
        <DocumentGridColumn("IncomeDoc")>
        Public Property IncomeDoc As String = ""

        ''' <summary>
        ''' Отображение выбранного способа выбывания
        ''' </summary>
        <DocumentGridColumn("Expense")>
        Public Property ExpenseMethod As String = ""

        <DocumentGridColumn("RowId")>
        Public Property RowID As Integer

        <DocumentGridColumn("PartyBase")>
        Public Property PartyBase As Guid

        <DocumentGridColumn("PartyRow")>
        Public Property PartyRow As Integer

        <DocumentGridColumn("PartID")>
        Public Property PartID As Integer

        Public Property UnitFraction As Boolean = False

        Public Property MTName As String = ""

        Public Property FullName As String = ""

        Public Property UnitBrief As String = ""

        ''' <summary>
        ''' These values are not grid columns. RefreshPartyData fills them, and Store uses CostSumm
        ''' for party sums and VATSumm with ExpQuantity for VAT scaling.
        ''' </summary>
        Public Property CostSumm As Decimal
        Public Property VATSumm As Decimal
        Public Property ExpQuantity As Decimal

        ''' <summary>
        ''' Registers the four property validators once for this row type, keyed by property name.
        ''' </summary>
        Shared Sub New()
            DocumentGridRow.RegisterPropertyValidators(GetType(MTRevaluationSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, ErrorInfo)) From {
                                                {"MTCode", AddressOf ValidateCode},
                                                {"Quantity", AddressOf ValidateQuantity},
                                                 {"NewCost", AddressOf ValidateNewCost},
                                                {"SyntAcc", AddressOf ValidateSyntAcc}
                                                })
        End Sub

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' The material is looked up only after the empty-code check leaves no critical error, and
        ''' that lookup follows the owning document's cache-relevance flag.
        ''' </summary>
        Private Shared Sub ValidateCode(ByVal row As MTRevaluationSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType <> ErrorType.Critical Then
                PropertyValidator.ValidateMaterial(DirectCast(row.PO.BOSBase, BusinessObjectsServer), row.MTCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        Private Shared Sub ValidateNewCost(ByVal row As MTRevaluationSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.PositiveValidate(row.NewCost, info, QuataVik.Core.Resources.NewPrice)
        End Sub

        ''' <summary>
        ''' Quantity must be positive. A fractional value on a whole-unit material becomes a
        ''' critical error, so 2.5 fails when UnitFraction is False.
        ''' </summary>
        Private Shared Sub ValidateQuantity(ByVal row As MTRevaluationSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        ''' <summary>
        ''' A non-empty account must also pass the leaf-account check, which follows the owning
        ''' document's cache-relevance flag.
        ''' </summary>
        Private Shared Sub ValidateSyntAcc(ByVal row As MTRevaluationSpecificationRow, ByVal info As ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.SyntAcc, info, QuataVik.Core.Resources.Account)
            If info.ErrorType <> ErrorType.Critical Then
                PropertyValidator.ValidateLeafAccount(DirectCast(row.PO.BOSBase, BusinessObjectsServer), row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub
    End Class
#End Region

End Class

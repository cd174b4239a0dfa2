' Writes off material values from a storage to an expense account, holding header fields, a list
' of specification rows and the specific stock parties chosen for those rows. The constructor
' loads the rows and party selections from the database, then records the new/draft/deleted state
' that Store relies on later. Store validates, resolves material ids, reverses or runs the
' material engine's expense, rewrites the specification and draft-party tables, and finishes with
' the base document save. The selected-party list links the methods: Load, Store, Clone and
' GenerateSystemEntries all read it, and system entries are built from its per-party sums.
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
''' <summary>
''' Header fields travel through FillBody/ParseBody, while specification rows and party selections
''' live in their own tables reached through stored procedures.
''' </summary>
Public Class MTExpense
    Inherits Document
    ''' <summary>
    ''' МЦ, выбранные документом для списания
    ''' </summary>
    Public MTExpDocSelectedPartiesList As List(Of PartyRow)

    ''' <summary>
    ''' Guid.Empty skips loading, so both lists stay empty and the state flags see an unsaved
    ''' document.
    ''' </summary>
    Public Sub New(ByVal bos As BusinessObjectsServer)
        Me.New(bos, Guid.Empty)
    End Sub
    ''' <summary>
    ''' Both lists must exist before Load, because Load fills MTList only while it is empty and
    ''' reads the party list while building rows.
    ''' </summary>
    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos)

        MTExpDocSelectedPartiesList = New List(Of PartyRow)
        MTList = New List(Of MTExpenseSpecificationRow)

        If isn <> Guid.Empty Then
            Load(isn)
        End If

        ' Runs after Load so the flags reflect the loaded draft or deleted status rather than the
        ' defaults.
        ReloadCaches()
    End Sub

    ''' <summary>
    ''' Records once whether the specification may still change; the flag is not recalculated later,
    ''' so Store uses the state the document had when it was created or loaded.
    ''' </summary>
    Private Sub ReloadCaches()
        StateNewOrDraftOrDeleted = (Not StoredInDb) OrElse IsDraftOrDeleted
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        ' The materials cache is reloaded here only for a posted document; for editable ones the
        ' true flag is passed on to ValidateMaterial by the row validator instead.
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Materials.ReloadIfNecessary()
        End If
    End Sub

    Private _MaxRowId As Integer
    ''' <summary>
    ''' Serialized in the body; in convert mode ParseBody sets it to the row count after
    ''' renumbering, otherwise it keeps the value read.
    ''' </summary>
    Public Property MaxRowId() As Integer
        Get
            Return _MaxRowId
        End Get
        Set(ByVal Value As Integer)
            _MaxRowId = Value
        End Set
    End Property

    ''' <summary>
    ''' Storage code passed to RefreshPartyData, MTEngine.CheckParamValues and MTEngine.Expense.
    ''' </summary>
    Private _Storage As String = String.Empty
    Public Property Storage() As String
        Get
            Return _Storage
        End Get
        Set(ByVal value As String)
            _Storage = value
        End Set
    End Property

    ''' <summary>
    ''' Debit account of generated entries; when not blank, Store requires it to exist and to be a
    ''' leaf.
    ''' </summary>
    Private _ExpenseSyntAcc As String = String.Empty
    ''' <summary>
    ''' Счет расходования
    ''' </summary>
    Public Property ExpenseSyntAcc() As String
        Get
            Return _ExpenseSyntAcc
        End Get
        Set(ByVal value As String)
            _ExpenseSyntAcc = value
        End Set
    End Property

    Private _Trust As String = String.Empty
    Public Property Trust() As String
        Get
            Return _Trust
        End Get
        Set(ByVal value As String)
            _Trust = value
        End Set
    End Property

    Private _Mediator As String = String.Empty
    Public Property Mediator() As String
        Get
            Return _Mediator
        End Get
        Set(ByVal value As String)
            _Mediator = value
        End Set
    End Property

    Private _Machine As String = String.Empty
    Public Property Machine() As String
        Get
            Return _Machine
        End Get
        Set(ByVal value As String)
            _Machine = value
        End Set
    End Property

    Private _Chief As String = String.Empty
    Public Property Chief() As String
        Get
            Return _Chief
        End Get
        Set(ByVal value As String)
            _Chief = value
        End Set
    End Property

    Private _Allower As String = String.Empty
    Public Property Allower() As String
        Get
            Return _Allower
        End Get
        Set(ByVal value As String)
            _Allower = value
        End Set
    End Property

    Private _Demand As String = String.Empty
    Public Property Demand() As String
        Get
            Return _Demand
        End Get
        Set(ByVal value As String)
            _Demand = value
        End Set
    End Property

    Private _MTList As List(Of MTExpenseSpecificationRow)
    ''' <summary>
    ''' Список расходуемых материальных ценностей
    ''' </summary>
    Public Property MTList() As List(Of MTExpenseSpecificationRow)
        Get
            Return _MTList
        End Get
        Set(ByVal value As List(Of MTExpenseSpecificationRow))
            _MTList = value
        End Set
    End Property


    ''' <summary>
    ''' Writes the header after the common fields. Keys such as ExpenseAcc, ChiefAcc and Demond
    ''' differ from the property names and are the ones ParseBody reads back.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)

        bodyWriter.WriteString("Storage", Storage)
        bodyWriter.WriteString("ExpenseAcc", ExpenseSyntAcc)
        bodyWriter.WriteString("Trust", Trust)
        bodyWriter.WriteString("Mediator", Mediator)
        bodyWriter.WriteString("Machine", Machine)
        bodyWriter.WriteString("ChiefAcc", Chief)
        bodyWriter.WriteString("Allower", Allower)
        bodyWriter.WriteString("Demond", Demand)
        bodyWriter.WriteInteger("MaxRowId", MaxRowId)
    End Sub

    ''' <summary>
    ''' Restores the header from the body; the specification normally comes from its own table in
    ''' Load, and comes from the body's MTLIST only in convert mode.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)

        With bodyReader
            Storage = .GetString("Storage")
            ExpenseSyntAcc = .GetString("ExpenseAcc")
            Trust = .GetString("Trust")
            Mediator = .GetString("Mediator")
            Machine = .GetString("Machine")
            Chief = .GetString("ChiefAcc")
            Allower = .GetString("Allower")
            Demand = .GetString("Demond")
            MaxRowId = .GetInteger("MaxRowID")
            ' Converted rows get sequential RowNum and RowId starting at zero, and MaxRowId
            ' becomes the row count: for three rows the ids are 0, 1, 2 and MaxRowId is 3. An
            ' empty list leaves MaxRowId as read.
            If BOS.ConvertMode Then
                MTList = .GetList(Of MTExpenseSpecificationRow)("MTLIST", Function() New MTExpenseSpecificationRow(Me))

                Dim i As Int16 = 0

                For Each mtRow As MTExpenseSpecificationRow In MTList
                    mtRow.RowNum = i
                    mtRow.RowId = i
                    i += 1
                    If i = MTList.Count Then MaxRowId = i
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Loads the base document, then the party selections, then the specification rows, in that
    ''' order because draft row sums are computed from the parties.
    ''' </summary>
    Public Overrides Sub Load(isn As Guid)
        MyBase.Load(isn)

        ' Posted documents restore parties from the document specification list and drafts from
        ' the draft list; deleted documents restore none, and convert mode skips this step.
        If Not BOS.ConvertMode Then
            If Not IsDraftOrDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDocSpecList(isn)
            ElseIf Not IsDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(isn)
            End If
        End If

        ' Rows are read from the database only when none are present, so a list already filled by
        ' ParseBody in convert mode is kept.
        If MTList.Count = 0 Then
            Dim newMTSpecRow As MTExpenseSpecificationRow

            ' Each draft party goes through RefreshPartyData with the document's storage before
            ' the row sums below read its ExpQty and Cost.
            If IsDraft Then
                For Each pRow In MTExpDocSelectedPartiesList
                    BOS.CS.RefreshPartyData(pRow, Storage)
                Next
            End If

            Using cmdGet As New SqlClient.SqlCommand
                With cmdGet
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_LoadMTExpenseList"
                    With .Parameters
                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
                    End With
                    Using sdr As SqlClient.SqlDataReader = .ExecuteReader
                        With sdr
                            ' Ordinals are looked up once before the loop; MTEXPMETHOD supplies
                            ' the expense method for drafts and fEXPMETHOD for other documents.
                            Dim MTIDOrd As Int32 = .GetOrdinal("fMTID")
                            Dim nameOrd As Int32 = .GetOrdinal("fMTNAME")
                            Dim fullNameOrd As Int32 = .GetOrdinal("fFULLCAPTION")
                            Dim unitBriefOrd As Int32 = .GetOrdinal("fUNITBRIEF")
                            Dim quantityOrd As Int32 = .GetOrdinal("fQUANTITY")
                            Dim summaOrd As Int32 = .GetOrdinal("fSUMMA")
                            Dim expMethodOrd As Int32 = .GetOrdinal("fEXPMETHOD")
                            Dim MTExpMethodOrd As Int32 = .GetOrdinal("MTEXPMETHOD")  'метод для загрузки проекта
                            Dim rowIdOrd As Int32 = .GetOrdinal("fROWID")
                            Dim rowNumOrd As Int32 = .GetOrdinal("fROWNUM")
                            Dim mtCodeOrd As Int32 = .GetOrdinal("fMTCODE")
                            Dim partyMethodOrd As Int32 = .GetOrdinal("fPARTYMETHOD")
                            Dim unitFractionOrd As Int32 = .GetOrdinal("fUNITFRACTION")
                            While .Read
                                newMTSpecRow = New MTExpenseSpecificationRow(Me)
                                newMTSpecRow.RowNum = .GetInt16(rowNumOrd)
                                newMTSpecRow.MTID = .GetInt32(MTIDOrd)
                                newMTSpecRow.MTName = .GetString(nameOrd)
                                newMTSpecRow.FullName = .GetString(fullNameOrd)
                                newMTSpecRow.UnitBrief = .GetString(unitBriefOrd)
                                newMTSpecRow.Quantity = .GetDecimal(quantityOrd)
                                newMTSpecRow.RowId = .GetInt32(rowIdOrd)
                                If IsDraft Then
                                    newMTSpecRow.ExpenseMethod = .GetString(MTExpMethodOrd)
                                Else
                                    newMTSpecRow.ExpenseMethod = .GetString(expMethodOrd)
                                End If
                                ' For a draft row with chosen parties the sum is rebuilt from
                                ' those parties, rounding each product with RoundAs(2) before
                                ' adding: parties of 1.5 × 10.333 = 15.4995 and 2 × 3.005 = 6.01
                                ' give 15.50 + 6.01 = 21.51. All other rows take the stored
                                ' fSUMMA.
                                If IsDraft AndAlso .GetBoolean(partyMethodOrd) Then
                                    Dim mtPredicate As New MTRowFindPredicate(newMTSpecRow.RowId)
                                    Dim ts As List(Of PartyRow) = MTExpDocSelectedPartiesList.FindAll(AddressOf mtPredicate.FindGridRowInList)
                                    For Each tpartyrow As PartyRow In ts
                                        newMTSpecRow.Summa = newMTSpecRow.Summa + (tpartyrow.ExpQty * tpartyrow.Cost).RoundAs(2)
                                    Next
                                Else
                                    newMTSpecRow.Summa = .GetDecimal(summaOrd)
                                End If
                                newMTSpecRow.MTCode = .GetString(mtCodeOrd)
                                ' The stored bit becomes one of two resource strings,
                                ' PartySelected or AutoSelection, which the rest of the class
                                ' compares against.
                                newMTSpecRow.PartyMethod = If(.GetBoolean(partyMethodOrd), QuataVik.Core.Resources.PartySelected, QuataVik.Core.Resources.AutoSelection)
                                If IsDeleted Then
                                    'no editing => no showing
                                    newMTSpecRow.PartyMethod = QuataVik.Core.Resources.AutoSelection
                                End If
                                newMTSpecRow.UnitFraction = .GetBoolean(unitFractionOrd)
                                MTList.Add(newMTSpecRow)
                            End While
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Adds up Summa over every row, so an empty list gives 0; Store assigns the result to Summ.
    ''' </summary>
    Private Function CalcMTListSumm() As Decimal
        CalcMTListSumm = 0
        For Each rowItem In MTList
            CalcMTListSumm = CalcMTListSumm + rowItem.Summa
        Next
    End Function

    ''' <summary>
    ''' Order matters here: validation and material id resolution come first, then entry
    ''' regeneration, then, unless ProcessStoreMode handles the request, clearing old detail rows,
    ''' writing draft parties or running the expense, rewriting the specification, setting Summ and
    ''' finally the base save.
    ''' </summary>
    Public Overrides Sub Store(sr As StoreRequest)
        Dim partiesInDocList As New List(Of PartyRow)
        Dim partiesList As List(Of PartyRow)
        Dim storedDocQty As Decimal
        Dim la As Directories.AccountsCacheRow
        Dim m As Directories.MaterialsCacheRow
        Dim ma As Material

        RemoveIllegalChars()
        MTEngine.Initialize()

        If Not BOS.ConvertMode Then
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")

            'Проверка счета расходования
            If Not String.IsNullOrWhiteSpace(ExpenseSyntAcc) Then
                ' A missing account raises AccNotExist, and a non-leaf account raises the
                ' accumulating-account error.
                la = BOS.Cache.Accounts.GetAccountByCode(ExpenseSyntAcc, True)
                If la Is Nothing Then
                    Throw New ASException(String.Format(Resources.Resources.AccNotExist, ExpenseSyntAcc.Trim), "ExpenseSyntAcc")
                ElseIf Not la.Leaf Then
                    Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, ExpenseSyntAcc.Trim), "ExpenseSyntAcc")
                End If
            End If

            'Проверка - нахождения в ТЧ-1 номенклатуры
            If Not sr.MakeDraft AndAlso MTList.Count = 0 Then
                Throw New ASException(Resources.Resources.ValidateEmptyMtList, "MTList")
            End If
        End If

        ' Material ids are re-resolved from codes only while the specification is editable; a
        ' posted document keeps the ids it was loaded with.
        If StateNewOrDraftOrDeleted Then
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.QntUnits.ReloadIfNecessary()
            m = Nothing
            ma = New Material(BOS)
            For Each mtSpecRow In Me.MTList
                mtSpecRow.MTID = GetMaterialIdFromCode(BOS, mtSpecRow.MTCode, m, False)
                ' In convert mode an unknown code (MTID -1) creates a material through
                ' GetNewMaterialDocument and copies its unit fraction, and its expense method if
                ' blank, into the row; the cache reload lets later rows with the same code find
                ' it.
                If BOS.ConvertMode AndAlso mtSpecRow.MTID = -1 Then
                    If mtSpecRow.MTID = -1 Then
                        mtSpecRow.MTID = GetNewMaterialDocument(BOS, mtSpecRow.MTCode, mtSpecRow.MTName, mtSpecRow.ExpenseMethod, ma)
                    End If
                    'заполнение полей строки документа
                    mtSpecRow.UnitFraction = ma.UnitFraction
                    If String.IsNullOrWhiteSpace(mtSpecRow.ExpenseMethod) Then mtSpecRow.ExpenseMethod = ma.ExpenseMethod
                    BOS.Cache.Materials.ReloadIfNecessary()
                ElseIf m IsNot Nothing Then
                    If String.IsNullOrWhiteSpace(mtSpecRow.ExpenseMethod) Then mtSpecRow.ExpenseMethod = m.ExpenseMethod
                    Dim qu As Directories.QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(m.Unit, False)
                    If qu IsNot Nothing Then
                        mtSpecRow.UnitFraction = qu.Fraction
                    End If
                End If
            Next

            If Not BOS.ConvertMode Then
                ' Row validators run after MTID and UnitFraction are set, so the quantity check
                ' sees the right unit.
                DocumentGridRow.ValidateList(MTList, "MTList", False)
            End If
        End If

        ' Entries are regenerated only on request and when validation passes. An imported
        ' store that regenerates no entries instead starts with an empty entry list.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim en As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each ente As EntriesEngine.EntriesRow In en
                AddNewEntry(ente)
            Next
        ElseIf (sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries) Then
            SetNewEntryList()
        End If

        ' Full save path, taken when ProcessStoreMode reports it did not handle the request
        ' itself.
        If Not ProcessStoreMode(sr) Then
            If Not BOS.ConvertMode Then
                ' The order number is reassigned on a first save or when the date has changed.
                If Not StoredInDb OrElse DocDate <> OldDocDate Then
                    DocOrderNum = GetDocOrderNum()
                End If
            End If

            ' Stored specification rows are deleted because every row is inserted again further
            ' down for editable documents.
            If StoredInDb AndAlso StateNewOrDraftOrDeleted Then
                DeleteMTExpenseList(BOS, ISN)
            End If

            ' Making a draft from a posted document reverses its material transactions with
            ' DeleteTrans(True); re-saving a draft drops its old draft party list, which is
            ' rewritten below, and posting a draft drops that list as well.
            If sr.MakeDraft Then
                If Not IsDraftOrDeleted Then
                    If StoredInDb Then
                        MTEngine.DeleteTrans(True)
                    End If
                ElseIf Not IsDeleted Then
                    DeleteMTExpDraftList(BOS, ISN)
                End If
            ElseIf IsDraft Then
                DeleteMTExpDraftList(BOS, ISN)
            End If

            ' For a draft, each party with a positive expense quantity that belongs to a
            ' PartySelected row is saved with its grid row, base, row, quantity, sum and account,
            ' so Load can restore the selection.
            If sr.MakeDraft Then
                For Each r As MTExpenseSpecificationRow In MTList
                    If r.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                        Dim mtPredicate As New MTRowFindPredicate(r.RowId)
                        partiesList = MTExpDocSelectedPartiesList.FindAll(AddressOf mtPredicate.FindGridRowGtZeroQtyInList)
                        For Each tp As PartyRow In partiesList
                            Using cmd As New Data.SqlClient.SqlCommand
                                With cmd
                                    .Connection = BOS.Connection()
                                    .CommandType = CommandType.StoredProcedure
                                    .CommandText = "asp_addMTExpDraftList"
                                    With .Parameters
                                        CType(.Add("@ISN", SqlDbType.UniqueIdentifier), SqlClient.SqlParameter).Value = ISN
                                        CType(.Add("@RowID", SqlDbType.Int), SqlClient.SqlParameter).Value = tp.GridRow
                                        CType(.Add("@PartyBase", SqlDbType.UniqueIdentifier), SqlClient.SqlParameter).Value = tp.Base
                                        CType(.Add("@PartyRow", SqlDbType.Int), SqlClient.SqlParameter).Value = tp.Row
                                        CType(.Add("@Quantity", SqlDbType.Money), SqlClient.SqlParameter).Value = tp.ExpQty
                                        CType(.Add("@Summa", SqlDbType.Money), SqlClient.SqlParameter).Value = tp.ExpSumma
                                        CType(.Add("@Acc", SqlDbType.NVarChar, 12), SqlClient.SqlParameter).Value = tp.SyntAcc
                                    End With
                                    .ExecuteNonQuery()
                                End With
                            End Using
                        Next
                    End If
                Next
            End If

            ' storedDocQty is passed to every Expense call, and its value after the call becomes
            ' that row's Summa.
            storedDocQty = 0
            ' Posting a draft or deleted document runs the expense for each row, passing the
            ' selected parties to MTEngine; the flag argument is true for AutoSelection rows.
            If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then

                If MTList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                    MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                    MTEngine.CheckParamValues(Storage, String.Empty)
                    For Each mtSpecRow In Me.MTList
                        MTEngine.Expense(Storage, mtSpecRow.MTID, mtSpecRow.MTCode, mtSpecRow.ExpenseMethod, mtSpecRow.Quantity, 0, 0, BOS.NCC, 0, mtSpecRow.RowId, -1, ExpenseSyntAcc, "E", mtSpecRow.PartyMethod = QuataVik.Core.Resources.AutoSelection, partiesInDocList, storedDocQty)
                        mtSpecRow.Summa = storedDocQty
                    Next
                End If
            Else

                ' For a non-draft save, a new document is expensed the same way, while an already
                ' stored posted document only calls UpdateMTHIRows with the current expense
                ' account.
                If Not sr.MakeDraft AndAlso MTList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                    If Not StoredInDb Then
                        MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
                        MTEngine.CheckParamValues(Storage, String.Empty)
                        For Each mtSpecRow In Me.MTList
                            MTEngine.Expense(Storage, mtSpecRow.MTID, mtSpecRow.MTCode, mtSpecRow.ExpenseMethod, mtSpecRow.Quantity, 0, 0, BOS.NCC, 0, mtSpecRow.RowId, -1, ExpenseSyntAcc, "E", mtSpecRow.PartyMethod = QuataVik.Core.Resources.AutoSelection, partiesInDocList, storedDocQty)
                            mtSpecRow.Summa = storedDocQty
                        Next
                    Else
                        MTEngine.UpdateMTHIRows(-1, ExpenseSyntAcc)
                    End If
                End If
            End If


            ' Rows are written with RowNum renumbered 0, 1, 2 in list order while RowId is kept,
            ' so party selections matched by RowId still find their rows.
            If StateNewOrDraftOrDeleted Then
                Dim rowNum As Int16 = 0

                For Each mtSpecRow As MTExpenseSpecificationRow In Me.MTList
                    Using cmdAdd As New SqlClient.SqlCommand
                        With cmdAdd
                            .Connection = BOS.Connection
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_addMTExpenseList"
                            With .Parameters
                                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                .Add("@MTID", SqlDbType.Int).Value = mtSpecRow.MTID
                                .Add("@RowNum", SqlDbType.SmallInt).Value = rowNum
                                .Add("@Quantity", SqlDbType.Money).Value = mtSpecRow.Quantity
                                ' An auto-selected draft row is saved with a zero sum, because for
                                ' such rows Summa is filled by MTEngine.Expense only at posting.
                                If sr.MakeDraft AndAlso mtSpecRow.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                                    mtSpecRow.Summa = 0
                                End If
                                .Add("@Summa", SqlDbType.Money).Value = mtSpecRow.Summa
                                .Add("@ExpMethod", SqlDbType.Char, 1).Value = mtSpecRow.ExpenseMethod
                                .Add("@RowID", SqlDbType.Int).Value = mtSpecRow.RowId
                                ' The bit is true only for a non-blank method other than
                                ' AutoSelection, and Load maps it back to PartySelected.
                                .Add("@PartyMethod", SqlDbType.Bit).Value = Not String.IsNullOrWhiteSpace(mtSpecRow.PartyMethod) AndAlso mtSpecRow.PartyMethod <> QuataVik.Core.Resources.AutoSelection
                            End With
                            rowNum += 1
                            .ExecuteNonQuery()
                        End With
                    End Using
                Next
            End If

            ' Summ is recalculated after the expense has updated the row sums.
            If Not BOS.ConvertMode Then
                'Расчет суммы документа
                Summ = CalcMTListSumm()
            End If

            'Сохраняем в базу
            MyBase.Store(sr)
        End If
    End Sub

    ''' <summary>
    ''' Specification rows are removed only on a full delete; otherwise they remain, and Load still
    ''' reads them for a deleted document.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If IsFullDelete Then
            DeleteMTExpenseList(BOS, ISN)
        End If

        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' Copies header fields and rows into a new unsaved document; DocNum and ISN are not copied.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newDoc As New MTExpense(BOS)
        With newDoc
            .DocDate = DocDate
            .Storage = Storage
            .ExpenseSyntAcc = ExpenseSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            .Trust = Trust
            .Mediator = Mediator
            .Machine = Machine
            .Chief = Chief
            .Allower = Allower
            .Demand = Demand
            .MaxRowId = MaxRowId
            ' Party selections are read from the database under this document's ISN rather than
            ' from the in-memory list, so unsaved selection changes are not carried over.
            If Not IsDraftOrDeleted Then
                .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDocSpecList(ISN)
            ElseIf Not IsDeleted Then
                .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(ISN)
            End If
            Dim newRow As MTExpenseSpecificationRow
            For Each row As MTExpenseSpecificationRow In MTList
                newRow = New MTExpenseSpecificationRow(newDoc)
                row.Clone(newRow)
                ' Auto-selected rows start with a zero sum and lose any parties linked to their
                ' RowId, since their parties and sum come from the expense at posting.
                If newRow.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                    newRow.Summa = 0
                    .MTExpDocSelectedPartiesList.RemoveAll(AddressOf New MTRowFindPredicate(newRow.RowId).FindGridRowInList)
                End If
                .MTList.Add(newRow)
            Next

            ' Entries are copied only when the parameter allows it, the entries were edited by
            ' hand and some are stored; system entries are left to regeneration.
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each entry As EntriesEngine.EntriesRow In GetStoredEntriesList
                    .AddNewEntry(entry.Clone(newDoc))
                Next
            End If
        End With

        Return newDoc
    End Function

    ''' <summary>
    ''' Maps header and rows onto one exchange object and returns it as a one-element array.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim objExport As New Exchange.MTExpense
        With objExport
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Comment = Comment
            .Storage = Storage
            .ExpenseSyntAccount = ExpenseSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Trust = Trust
            .Mediator = Mediator
            .Machine = Machine
            .ChiefAccountant = Chief
            .Allower = Allower
            .Demand = Demand
            .Specification = New List(Of Exchange.MTExpenseSpecificationRow)
            Dim newSpecRow As Exchange.MTExpenseSpecificationRow
            For Each specRow As MTExpense.MTExpenseSpecificationRow In MTList
                newSpecRow = New Exchange.MTExpenseSpecificationRow
                newSpecRow.MTCode = specRow.MTCode
                newSpecRow.Quantity = specRow.Quantity
                newSpecRow.Amount = specRow.Summa
                newSpecRow.ExpenseMethod = specRow.ExpenseMethod
                newSpecRow.PartyMethod = specRow.PartyMethod
                .Specification.Add(newSpecRow)
            Next

            ' IsDraft is true for deleted documents as well, and IsDeleted tells the two apart.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            ' DocHasSystemEntries is true for either system-generated state, while manual entries
            ' are exported separately.
            .DocHasSystemEntries = EntryState.Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            .ManualEntriesList = GetManualEntriesList()
        End With
        Return {objExport}
    End Function

    ''' <summary>
    ''' Builds one entry per selected party with a nonzero expense sum, debiting the document's
    ''' expense account and crediting the party's account, both in BOS.NCC for the same amount.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim en As New List(Of EntriesEngine.EntriesRow)
        Dim a As Directories.AccountsCacheRow
        Dim sa1code As String = String.Empty
        Dim sa2Code As String = String.Empty
        Dim ca1Code As String = String.Empty
        Dim ca2Code As String = String.Empty

        BOS.Cache.Accounts.ReloadIfNecessary()
        With en
            For Each r In MTExpDocSelectedPartiesList
                If r.ExpSumma <> 0 Then
                    sa1code = String.Empty
                    sa2Code = String.Empty
                    'аналитики по дебету
                    If ParamAnalyticsCount <> 0 Then
                        If Not String.IsNullOrWhiteSpace(ExpenseSyntAcc) Then
                            a = BOS.Cache.Accounts.GetAccountByCode(ExpenseSyntAcc, False)
                            If a IsNot Nothing Then
                                sa1code = If(a.Analytic1, AnalyticGroup1.Trim, String.Empty)
                                sa2Code = If(a.Analytic2, AnalyticGroup2.Trim, String.Empty)
                            End If

                        End If
                        ca1Code = String.Empty
                        ca2Code = String.Empty
                        If Not String.IsNullOrWhiteSpace(r.SyntAcc.Trim()) Then
                            a = BOS.Cache.Accounts.GetAccountByCode(r.SyntAcc.Trim(), False)
                            If a IsNot Nothing Then
                                ca1Code = If(a.Analytic1, AnalyticGroup1.Trim, String.Empty)
                                ca2Code = If(a.Analytic2, AnalyticGroup2.Trim, String.Empty)
                            End If
                        End If
                    End If
                    ' SummCurr copies SummNCC because both sides use the national currency.
                    .Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = ExpenseSyntAcc, .PartCodeDb = String.Empty, .Analytic1CodeDb = sa1code, .Analytic2CodeDb = sa2Code, .CurrCodeDb = BOS.NCC, .SyntAccountCodeCr = r.SyntAcc, .PartCodeCr = String.Empty, .Analytic1CodeCr = ca1Code, .Analytic2CodeCr = ca2Code, .CurrCodeCr = BOS.NCC, .SummNCC = r.ExpSumma, .SummCurr = .SummNCC, .Comment = Comment, .Op = "M", .IsSystemGenerated = True})
                End If
            Next
            ' The list passes through CompactEntries before being returned.
            CompactEntries(en)
        End With
        Return en
    End Function


    ''' <summary>
    ''' One specification line; the column attributes name its grid columns, and validators are
    ''' registered once per type.
    ''' </summary>
    Public Class MTExpenseSpecificationRow
        Inherits DocumentGridRow


        ''' <summary>
        ''' Registers validators for MTCode and Quantity the first time the type is used; no other
        ''' property of this class gets a validator here.
        ''' </summary>
        Shared Sub New()
            DocumentGridRow.RegisterPropertyValidators(GetType(MTExpenseSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo))() From {
                {"MTCode", AddressOf ValidateCode},
                {"Quantity", AddressOf ValidateQuantity}
                                  })

        End Sub

        ''' <summary>
        ''' The material check runs only when the empty-code check left no critical error; the
        ''' parent's CheckDBCacheRelevance flag, true for new, draft or deleted documents, is passed
        ''' through.
        ''' </summary>
        Private Shared Sub ValidateCode(row As MTExpenseSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            QuataVik.Core.PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        ''' <summary>
        ''' After the positive check, a unit without fractions rejects non-whole amounts: 2.5 has
        ''' Fix 2, so it becomes a critical error naming the code, while 3.0 passes.
        ''' </summary>
        Private Shared Sub ValidateQuantity(row As MTExpenseSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        Private _mtCode As String = String.Empty
        <DocumentGridColumnAttribute("Code")>
        Public Property MTCode() As String
            Get
                Return _mtCode
            End Get
            Set(ByVal Value As String)
                ' The force-validation bit is reset only on a real change, so assigning the same
                ' code leaves the validation state alone.
                If _mtCode <> Value Then
                    ResetForceValidationBit("MTCode")
                    _mtCode = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' -1 means no material has been resolved; in convert mode Store creates the material when
        ''' it sees this value.
        ''' </summary>
        Private _MTID As Int32 = -1
        <DocumentGridColumnAttribute("MTID")>
        Public Property MTID() As Int32
            Get
                Return _MTID
            End Get
            Set(ByVal Value As Int32)
                _MTID = Value
            End Set
        End Property

        ''' <summary>
        ''' Store writes the list position to the database instead of this value.
        ''' </summary>
        Private _RowNum As Int16
        <DocumentGridColumnAttribute("RowNum")>
        Public Property RowNum() As Int16
            Get
                Return _RowNum
            End Get
            Set(ByVal Value As Int16)
                _RowNum = Value
            End Set
        End Property

        Private _quantity As Decimal = 0
        <DocumentGridColumnAttribute("QTY")>
        Public Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
            Set(ByVal Value As Decimal)
                ' As with MTCode, the force-validation bit is reset only when the quantity
                ' actually changes.
                If _quantity <> Value Then
                    ResetForceValidationBit("Quantity")
                    _quantity = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Holds the party sum or stored value after loading, the engine's result after posting,
        ''' and zero for auto-selected draft rows.
        ''' </summary>
        Private _Summa As Decimal
        <DocumentGridColumnAttribute("Summa")>
        Public Property Summa() As Decimal
            Get
                Return _Summa
            End Get
            Set(ByVal Value As Decimal)
                _Summa = Value
            End Set
        End Property

        Private _ExpenseMethod As String = String.Empty
        <DocumentGridColumnAttribute("Expense")>
        Public Property ExpenseMethod() As String  '( 'Метод списания' ),
            Get
                Return _ExpenseMethod
            End Get
            Set(ByVal Value As String)
                _ExpenseMethod = Value
            End Set
        End Property

        ''' <summary>
        ''' Row key that links the row to its selected parties through MTRowFindPredicate; unlike
        ''' RowNum, Store saves it unchanged.
        ''' </summary>
        Private _RowId As Int32
        <DocumentGridColumnAttribute("RowId")>
        Public Property RowId() As Int32
            Get
                Return _RowId
            End Get
            Set(ByVal Value As Int32)
                _RowId = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds PartySelected or AutoSelection, and stays Nothing until one is set.
        ''' </summary>
        Private _PartyMethod As String
        <DocumentGridColumnAttribute("PartyMethod")>
        Public Property PartyMethod() As String
            Get
                Return _PartyMethod
            End Get
            Set(ByVal Value As String)
                _PartyMethod = Value
            End Set
        End Property

        ''' <summary>
        ''' Set from fUNITFRACTION on load or from the unit's Fraction flag in Store, and read by
        ''' ValidateQuantity.
        ''' </summary>
        Private _UnitFraction As Boolean = False
        Public Property UnitFraction() As Boolean
            Get
                Return _UnitFraction
            End Get
            Set(ByVal Value As Boolean)
                _UnitFraction = Value
            End Set
        End Property

        Private _MTName As String = String.Empty
        Public Property MTName() As String
            Get
                Return _MTName
            End Get
            Set(Value As String)
                _MTName = Value
            End Set
        End Property

        Private _FullName As String = String.Empty
        Public Property FullName() As String
            Get
                Return _FullName
            End Get
            Set(Value As String)
                _FullName = Value
            End Set
        End Property

        Private _UnitBrief As String = String.Empty
        Public Property UnitBrief() As String
            Get
                Return _UnitBrief
            End Get
            Set(Value As String)
                _UnitBrief = Value
            End Set
        End Property

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub
    End Class
End Class

' Represents a material write-off document whose lines live in QWList and whose chosen stock
' parties live in QWExpDocSelectedPartiesList; lines and parties are matched by RowID. Load
' restores the parties through BOS.CS and reads the lines with asp_LoadMTExpenseList. Store
' resolves materials and validates lines, then handles the transition between draft and posted
' states. It writes draft party choices and runs QWEngine.Expense to set line amounts. It then
' rewrites the line table, totals Summ and calls MyBase.Store. Clone, PrepareToExport and
' GenerateSystemEntries build a copy, an exchange object and a single off-balance entry from the
' same lines.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.modDocs
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports System.Data.SqlClient


Public Class QWOff
    Inherits Document


    ''' <summary>
    ''' Party rows chosen for lines, matched to a line through MTRowFindPredicate on RowID. Load and
    ''' Clone fill it from the posted or draft list. Store passes it to QWEngine and writes its
    ''' entries as draft rows.
    ''' </summary>
    Public QWExpDocSelectedPartiesList As New List(Of PartyRow)

    ''' <summary>
    ''' Written to and read from the document body. In convert mode ParseBody sets it to the number
    ''' of parsed rows.
    ''' </summary>
    Public Property MaxRowId As Integer

    Public Property Department As String = ""

    ''' <summary>
    ''' Code form of EmplIDRespIn, converted both ways by the two Getting… overrides. Store resolves
    ''' the employee ID used for expensing from this code.
    ''' </summary>
    Public Property ResponsePersonCode As String = ""

    Public Property QWList As New List(Of QWOffSpecificationRow)


    Public Sub New(bos As BusinessObjectsServer)
        ' Guid.Empty skips loading, giving a new, unsaved document.
        Me.New(bos, Guid.Empty)
    End Sub

    ' Creates another instance of the QWOff and (optionally) loads data into the instance 
    Public Sub New(bos As BusinessObjectsServer, isn As Guid)
        MyBase.New(bos, True, "")
        If isn <> Guid.Empty Then
            Load(isn)
        End If
        ' Computed after Load so it reflects the stored state. It decides in Store whether lines
        ' are re-resolved and rewritten. CheckDBCacheRelevance also feeds material validation, and
        ' for posted documents the materials cache is refreshed here instead.
        Me.StateNewOrDraftOrDeleted = Not StoredInDb OrElse IsDraftOrDeleted
        Me.CheckDBCacheRelevance = Me.StateNewOrDraftOrDeleted
        If Not Me.CheckDBCacheRelevance Then BOS.Cache.Materials.ReloadIfNecessary()
    End Sub

    ''' <summary>
    ''' Beyond the common fields only Department and MaxRowId go into the body; lines are written to
    ''' their own table by Store.
    ''' </summary>
    Protected Overrides Sub FillBody(bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)

        bodyWriter.WriteString("Department", Me.Department)
        bodyWriter.WriteInteger("MaxRowId", Me.MaxRowId)
    End Sub

    Protected Overrides Sub ParseBody(bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)

        Dim br = bodyReader
        Me.Department = br.GetString("Department")
        Me.MaxRowId = br.GetInteger("MaxRowID")

        ' Only in convert mode does the body also carry the responsible person code and the line
        ' list. The employee ID is then resolved from that code.
        If BOS.ConvertMode Then
            Me.ResponsePersonCode = br.GetString("ResponsPerson")
            GettingIdentifiersFromCodes()

            Me.QWList = br.GetList("QWLIST", Function() New QWOffSpecificationRow(Me))

            ' Rows are renumbered from zero, with RowNum and RowID made equal. For three rows they
            ' become 0, 1, 2 and MaxRowId becomes 3 at the last row. An empty list leaves MaxRowId
            ' as read from the body.
            Dim nn As Short = 0
            For Each r In Me.QWList
                r.RowNum = nn : r.RowID = nn
                nn += 1
                If nn = Me.QWList.Count Then Me.MaxRowId = nn
            Next
        End If
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        Me.ResponsePersonCode = GetEmployeeCodeFromEmployeeID(BOS, Me.EmplIDRespIn, Nothing)
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        Me.EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, Me.ResponsePersonCode, Nothing)
    End Sub

    ''' <summary>
    ''' Sum of the line amounts, or 0 when there are no lines. Used for the document total and for
    ''' the system entry amount.
    ''' </summary>
    Private Function CalcQWListSumm() As Decimal
        CalcQWListSumm = 0
        For Each d In QWList
            CalcQWListSumm = CalcQWListSumm + d.Summa
        Next
    End Function

    ''' <summary>
    ''' After the base load, parties come from the posted specification list for posted documents or
    ''' the draft list for drafts. Deleted documents keep whatever list they already hold. Convert
    ''' mode restores no parties.
    ''' </summary>
    Public Overrides Sub Load(isn As Guid)
        MyBase.Load(isn)

        If Not BOS.ConvertMode Then
            If Not IsDraftOrDeleted Then
                Me.QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDocSpecList(isn)
            Else
                If Not IsDeleted Then
                    Me.QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDraftList(isn)
                End If
            End If
        End If


        ' Lines are read from the database only while QWList is empty, so rows already present are
        ' not duplicated.
        If QWList.Count = 0 Then
            Dim r As QWOffSpecificationRow
            Dim ipMTID, ipMTName, ipFULLCAPTION, ipUNITBRIEF, ipQUANTITY, ipSUMMA, ipEXPMETHOD,
                ipMTEXPMETHOD, ipROWID, ipROWNUM, ipMTCODE, ipUNITFRACTION, ipPARTYMETHOD As Integer
            ' For drafts each selected party is refreshed against the current department and
            ' responsible employee before line amounts are rebuilt from it below.
            If IsDraft Then
                For Each p In QWExpDocSelectedPartiesList
                    BOS.CS.RefreshQWPartyData(p, Department, EmplIDRespIn)
                Next
            End If

            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = BOS.Connection
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_LoadMTExpenseList"
                    With .Parameters
                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
                    End With
                    Using rd As SqlClient.SqlDataReader = .ExecuteReader
                        With rd
                            ' Column ordinals are resolved once before the read loop.
                            ipMTID = rd.GetOrdinal("fMTID") : ipMTName = rd.GetOrdinal("fMTNAME")
                            ipFULLCAPTION = rd.GetOrdinal("fFULLCAPTION") : ipUNITBRIEF = rd.GetOrdinal("fUNITBRIEF")
                            ipQUANTITY = rd.GetOrdinal("fQUANTITY") : ipSUMMA = rd.GetOrdinal("fSUMMA")
                            ipEXPMETHOD = rd.GetOrdinal("fEXPMETHOD") : ipMTEXPMETHOD = rd.GetOrdinal("MTEXPMETHOD")
                            ipROWID = rd.GetOrdinal("fROWID") : ipROWNUM = rd.GetOrdinal("fROWNUM")
                            ipMTCODE = rd.GetOrdinal("fMTCODE") : ipUNITFRACTION = rd.GetOrdinal("fUNITFRACTION")
                            ipPARTYMETHOD = rd.GetOrdinal("fPARTYMETHOD")

                            Do While rd.Read

                                r = New QWOffSpecificationRow(Me)
                                r.RowNum = rd.GetInt16(ipROWNUM)
                                r.MTID = rd.GetInt32(ipMTID)
                                r.MTName = rd.GetString(ipMTName)
                                r.FullName = rd.GetString(ipFULLCAPTION)
                                r.UnitBrief = rd.GetString(ipUNITBRIEF)
                                r.Quantity = rd.GetDecimal(ipQUANTITY)
                                r.RowID = rd.GetInt32(ipROWID)
                                ' Drafts take the expense method from the MTEXPMETHOD column;
                                ' other states take the one stored on the line in fEXPMETHOD.
                                If IsDraft Then
                                    r.ExpenseMethod = rd.GetString(ipMTEXPMETHOD)
                                Else
                                    r.ExpenseMethod = rd.GetString(ipEXPMETHOD)
                                End If
                                ' Draft lines with chosen parties recompute their amount from
                                ' those parties, each rounded to 2 places. Example: 2 × 1.255 =
                                ' 2.51 and 3 × 0.333 = 0.999 → 1.00, so Summa = 3.51. All other
                                ' lines use the stored fSUMMA.
                                If IsDraft AndAlso rd.GetBoolean(ipPARTYMETHOD) Then
                                    Dim pr As New MTRowFindPredicate(r.RowID)
                                    Dim rates As List(Of PartyRow) = QWExpDocSelectedPartiesList.FindAll(AddressOf pr.FindGridRowInList)
                                    For Each mt In rates
                                        r.Summa += (mt.ExpQty * mt.Cost).RoundAs(2)
                                    Next
                                Else
                                    r.Summa = rd.GetDecimal(ipSUMMA)
                                End If
                                r.MTCode = rd.GetString(ipMTCODE)
                                r.UnitFraction = rd.GetBoolean(ipUNITFRACTION)
                                ' PartyMethod holds one of two resource strings, and other code
                                ' compares it by equality. Deleted documents always show auto
                                ' selection.
                                r.PartyMethod = If(rd.GetBoolean(ipPARTYMETHOD), QuataVik.Core.Resources.PartySelected, QuataVik.Core.Resources.AutoSelection)
                                If IsDeleted Then r.PartyMethod = QuataVik.Core.Resources.AutoSelection
                                Me.QWList.Add(r)
                            Loop
                        End With
                    End Using
                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds an unsaved copy with the header and lines. Auto-selected lines get a zero amount and
    ''' lose their parties, because expensing on store fills them again. Party-selected lines keep
    ''' their amounts and parties.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim res As New QWOff(BOS)
        With res
            .DocDate = DocDate
            .Department = Department
            .ResponsePersonCode = ResponsePersonCode
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            .MaxRowId = Me.MaxRowId
            ' Parties are restored from the database for this document's ISN rather than copied
            ' from memory. For a deleted source the copy keeps its own empty list.
            If Not IsDraftOrDeleted Then
                .QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDocSpecList(Me.ISN)
            Else
                If Not IsDeleted Then
                    .QWExpDocSelectedPartiesList = BOS.CS.RestoreQWExpDraftList(Me.ISN)
                End If
            End If
            For Each di In QWList
                Dim r As New QWOffSpecificationRow(res)
                di.Clone(r)
                If r.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                    r.Summa = 0
                    .QWExpDocSelectedPartiesList.RemoveAll(AddressOf New MTRowFindPredicate(r.RowID).FindGridRowInList)
                End If
                .QWList.Add(r)
            Next
            ' Entries are copied only when the CopyDocumentEntries parameter is on and the source
            ' entries were edited by hand; otherwise the copy gets its entries when it is stored.
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso Me.GetStoredEntriesList.Count > 0 Then
                For Each d In Me.GetStoredEntriesList
                    .AddNewEntry(d.Clone(res))
                Next
            End If
        End With
        Return res
    End Function

    ' Stores QWOff in DB
    Public Overrides Sub Store(sr As StoreRequest)
        ' Store order: validate and resolve lines, prepare entries, clean up rows left by the
        ' previous state, write draft parties, expense, rewrite lines, total, then call the base
        ' store.
        Dim SelectedPartiesList As List(Of PartyRow)
        Dim ExpensedPartiesList As New List(Of PartyRow)
        Dim QW As Decimal
        Dim entriesRegenerated As Boolean = False

        RemoveIllegalChars()
        ' The engine is initialized before any DeleteTrans, Expense or UpdateQWHIRows call below.
        QWEngine.Initialize()

        If Not BOS.ConvertMode Then
            BOS.CS.CheckWorkingPeriod(Me.DocDate, True, "Date")
        End If

        ' A posted document must have at least one line; a draft may be empty.
        If Not sr.MakeDraft AndAlso QWList.Count = 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, QuataVik.Core.Resources.ItemList), "QWList")
        End If

        ' Lines are re-resolved only for new, draft or deleted documents; posted documents keep
        ' their stored lines. Each line gets its material ID from its code and its fraction flag
        ' from the material's unit. A blank expense method is taken from the material.
        If Me.StateNewOrDraftOrDeleted Then
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.QntUnits.ReloadIfNecessary()
            Dim mt As New Material(BOS)
            For Each r In Me.QWList
                Dim mtr As MaterialsCacheRow = Nothing
                r.MTID = GetMaterialIdFromCode(BOS, r.MTCode, mtr, False)
                If mtr IsNot Nothing Then
                    Dim q = BOS.Cache.QntUnits.GetQntUnitByCode(mtr.Unit, False)
                    If q IsNot Nothing Then
                        r.UnitFraction = q.Fraction
                    End If
                    If String.IsNullOrWhiteSpace(r.ExpenseMethod) Then
                        r.ExpenseMethod = mtr.ExpenseMethod
                    End If
                Else
                    ' In convert mode an unknown code (MTID -1) creates a new material document,
                    ' and the cache is reloaded so later lines can find it.
                    If BOS.ConvertMode AndAlso r.MTID = -1 Then
                        r.MTID = GetNewMaterialDocument(BOS, r.MTCode, r.MTName, r.ExpenseMethod, mt)
                        r.UnitFraction = mt.UnitFraction
                        If String.IsNullOrWhiteSpace(r.ExpenseMethod) Then
                            r.ExpenseMethod = mt.ExpenseMethod
                        End If
                        BOS.Cache.Materials.ReloadIfNecessary()
                    End If
                End If
            Next
            If Not BOS.ConvertMode Then
                DocumentGridRow.ValidateList(QWList, Nothing, False)
            End If
        End If

        ' Entries generated here use the line amounts as they stand before expensing, which is why
        ' entriesRegenerated is kept.
        If sr.RegenerateEntries AndAlso Me.ValidateOnRegenerateSystemEntries(sr) Then
            entriesRegenerated = True
            Dim di As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            Me.SetNewEntryList()
            For Each d In di
                AddNewEntry(d)
            Next
        ElseIf sr.IsImported AndAlso sr.StoreMode = StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
            Me.SetNewEntryList()
        End If

        ' When ProcessStoreMode returns True, none of the rest runs, including MyBase.Store.
        If Not ProcessStoreMode(sr) Then

            If Not BOS.ConvertMode Then
                ' The order number is taken for a first store or when the date changed.
                If Not StoredInDb OrElse DocDate <> OldDocDate Then
                    DocOrderNum = GetDocOrderNum()
                End If
            End If

            ' Old line rows are deleted only when they are about to be rewritten in the block
            ' further down.
            If StoredInDb AndAlso Me.StateNewOrDraftOrDeleted Then DeleteMTExpenseList(BOS, ISN)
            ' Posted to draft: the engine's transactions are deleted. Draft to draft, and draft to
            ' posted: the old draft party rows are deleted. Deleted documents and posted-to-posted
            ' stores delete nothing here.
            If sr.MakeDraft AndAlso Not IsDraftOrDeleted Then
                If StoredInDb Then
                    QWEngine.DeleteTrans(True)
                End If
            Else
                If sr.MakeDraft AndAlso Not IsDeleted Then
                    DeleteQWExpDraftList(BOS, ISN)
                Else
                    If Not sr.MakeDraft AndAlso IsDraft Then
                        DeleteQWExpDraftList(BOS, ISN)
                    End If
                End If
            End If

            ' A draft save writes one asp_addQWExpDraftList row per party chosen for a
            ' PartySelected line, using the parties FindGridRowGtZeroQtyInList matches. Load later
            ' reads them back through RestoreQWExpDraftList.
            If sr.MakeDraft Then
                For Each r In Me.QWList
                    If r.PartyMethod = QuataVik.Core.Resources.PartySelected Then
                        Dim pr As New MTRowFindPredicate(r.RowID)
                        SelectedPartiesList = Me.QWExpDocSelectedPartiesList.FindAll(AddressOf pr.FindGridRowGtZeroQtyInList)
                        For Each p In SelectedPartiesList
                            Using cmd As New SqlCommand
                                With cmd
                                    .Connection = BOS.Connection
                                    .CommandType = CommandType.StoredProcedure
                                    .CommandText = "asp_addQWExpDraftList"
                                    With .Parameters
                                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                        .Add("@RowID", SqlDbType.Int).Value = p.GridRow
                                        .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = p.Base
                                        .Add("@PartyRow", SqlDbType.Int).Value = p.Row
                                        .Add("@Quantity", SqlDbType.Money).Value = p.ExpQty
                                        .Add("@Summa", SqlDbType.Money).Value = p.ExpSumma
                                    End With
                                    .ExecuteNonQuery()
                                End With
                            End Using
                        Next
                    End If
                Next
            End If

            Dim EmplID As Integer = GetEmployeeIDFromEmployeeCode(BOS, Me.ResponsePersonCode, Nothing)


            ' Expensing runs when leaving the draft or deleted state and for a posted document
            ' stored for the first time. After each Expense call, QW is read back as that line's
            ' amount. An already stored posted document only calls UpdateQWHIRows. Convert mode
            ' expenses nothing.
            QW = 0
            If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
                If QWList.Count <> 0 Then
                    If Not BOS.ConvertMode Then
                        QWEngine.qwExpSelectedPartiesList = Me.QWExpDocSelectedPartiesList
                        QWEngine.CheckParamValues(Me.Department, "")
                        For Each row In QWList
                            QWEngine.Expense(Me.Department, EmplID, row.MTID, row.MTCode, row.ExpenseMethod, row.Quantity,
                                         row.RowID, "QWO", ExpensedPartiesList, row.PartyMethod = QuataVik.Core.Resources.AutoSelection, QW, "")
                            row.Summa = QW
                        Next
                    End If
                End If
            Else
                If Not sr.MakeDraft Then
                    If QWList.Count <> 0 Then
                        If Not BOS.ConvertMode Then
                            If Not StoredInDb Then
                                QWEngine.qwExpSelectedPartiesList = Me.QWExpDocSelectedPartiesList
                                QWEngine.CheckParamValues(Me.Department, "")
                                For Each row In Me.QWList
                                    QWEngine.Expense(Me.Department, EmplID, row.MTID, row.MTCode, row.ExpenseMethod,
                                                 row.Quantity, row.RowID, "QWO", ExpensedPartiesList, row.PartyMethod = QuataVik.Core.Resources.AutoSelection, QW, "")
                                    row.Summa = QW
                                Next
                            Else
                                QWEngine.UpdateQWHIRows(-1, "")
                            End If
                        End If
                    End If
                End If
            End If

            ' Lines are rewritten in list order with RowNum renumbered from 0, so lines A, B, C
            ' get 0, 1, 2 whatever their previous numbers, while RowID is kept. Auto-selected
            ' lines in a draft are stored with a zero amount. The PartyMethod bit is set only for
            ' a non-blank value other than auto selection.
            If Me.StateNewOrDraftOrDeleted Then
                Dim nn As Short = 0
                For Each MR In Me.QWList
                    Using cmd As New SqlCommand()
                        With cmd
                            .Connection = BOS.Connection
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_addMTExpenseList"
                            With .Parameters
                                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = Me.ISN
                                .Add("@MTID", SqlDbType.Int).Value = MR.MTID
                                .Add("@RowNum", SqlDbType.SmallInt).Value = nn
                                .Add("@Quantity", SqlDbType.Money).Value = MR.Quantity
                                If sr.MakeDraft AndAlso MR.PartyMethod = QuataVik.Core.Resources.AutoSelection Then
                                    MR.Summa = 0
                                End If
                                .Add("@Summa", SqlDbType.Money).Value = MR.Summa
                                .Add("@ExpMethod", SqlDbType.Char, 1).Value = MR.ExpenseMethod
                                .Add("@RowID", SqlDbType.Int).Value = MR.RowID
                                .Add("@PartyMethod", SqlDbType.Bit).Value = Not String.IsNullOrWhiteSpace(MR.PartyMethod) AndAlso MR.PartyMethod <> QuataVik.Core.Resources.AutoSelection
                            End With
                            nn += 1S
                            .ExecuteNonQuery()
                        End With
                    End Using
                Next
            End If
            If Not BOS.ConvertMode Then
                ' The total is taken from the amounts just set by expensing.
                Me.Summ = CalcQWListSumm()
                ' Regenerated entries are rebuilt from the line amounts set by expensing.
                If entriesRegenerated Then
                    Me.SetNewEntryList()
                    For Each d In GenerateSystemEntries()
                        AddNewEntry(d)
                    Next
                End If
            End If
            MyBase.Store(sr)
        End If
    End Sub

    ''' <summary>
    ''' A full delete also removes the stored line rows; otherwise only the base delete runs.
    ''' </summary>
    Public Overrides Sub Delete(Optional IsFullDelete As Boolean = False)
        If IsFullDelete Then
            DeleteMTExpenseList(BOS, Me.ISN)
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' Maps the header and lines by codes into a single exchange object. A deleted document is also
    ''' exported with IsDraft set.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim rv As New Exchange.QWOFF
        With rv
            .DocumentNumber = Me.DocNum
            .DocumentDate = Me.DocDate
            .Comment = Me.Comment

            .DepartmentCode = Me.Department
            .EmployeeCode = Me.ResponsePersonCode
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2

            .Specification = New List(Of Exchange.QWOffSpecificationRow)
            Dim rs As Exchange.QWOffSpecificationRow
            For Each s In Me.QWList
                rs = New Exchange.QWOffSpecificationRow
                rs.MTCode = s.MTCode
                rs.Quantity = s.Quantity
                rs.Amount = s.Summa
                rs.ExpenseMethod = s.ExpenseMethod
                rs.PartyMethod = s.PartyMethod
                .Specification.Add(rs)
            Next
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            ' True for either system-generated entry state.
            .DocHasSystemEntries = Me.EntryState.Inlist(EntryStates.SystemGenerated_Draft, EntryStates.SystemGenerated_Processed)
            .ManualEntriesList = GetManualEntriesList()
        End With
        Return {rv}
    End Function

    ''' <summary>
    ''' Returns one entry debiting the OffBalanceCorAcc parameter account and crediting the
    ''' QWOffBalanceAcc one. Both the national and currency amounts equal the line total, and both
    ''' sides use the national currency. Analytic codes are filled only for an account found in the
    ''' cache whose Analytic1 or Analytic2 flag is set; otherwise they are blank.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        GenerateSystemEntries = New List(Of EntriesEngine.EntriesRow)
        Dim syntCodeDb As String = BOS.Params.OffBalanceCorAcc
        Dim syntCodeCr As String = BOS.Params.QWOffBalanceAcc
        BOS.Cache.Accounts.ReloadIfNecessary()
        Dim acDb As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(syntCodeDb, False)
        Dim acCr As AccountsCacheRow = BOS.Cache.Accounts.GetAccountByCode(syntCodeCr, False)
        Dim QWSumm As Decimal = CalcQWListSumm()
        GenerateSystemEntries.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = syntCodeDb, .PartCodeDb = "",
                                  .Analytic1CodeDb = If(acDb IsNot Nothing AndAlso acDb.Analytic1, AnalyticGroup1, ""), .Analytic2CodeDb = If(acDb IsNot Nothing AndAlso acDb.Analytic2, AnalyticGroup2, ""),
                                  .CurrCodeDb = BOS.NCC, .SyntAccountCodeCr = syntCodeCr, .PartCodeCr = "",
                                  .Analytic1CodeCr = If(acCr IsNot Nothing AndAlso acCr.Analytic1, AnalyticGroup1, ""), .Analytic2CodeCr = If(acCr IsNot Nothing AndAlso acCr.Analytic2, AnalyticGroup2, ""),
                                  .CurrCodeCr = BOS.NCC, .SummNCC = QWSumm, .SummCurr = QWSumm,
                                  .Comment = Me.Comment, .Op = "M",
                                  .IsSystemGenerated = True})
    End Function

    ''' <summary>
    ''' One write-off line; the attributes map properties to grid columns.
    ''' </summary>
    Public Class QWOffSpecificationRow
        Inherits DocumentGridRow

        Private _mtCode As String
        Private _quantity As Decimal

        Sub New(po As PersistableObject)
            MyBase.New(po)
            _mtCode = String.Empty

            ' -1 marks a line whose material is not yet resolved; Store checks for it in convert
            ' mode.
            MTID = -1

            _quantity = 0

            ExpenseMethod = ""
            UnitFraction = False
            MTName = ""
            FullName = ""
            UnitBrief = ""
        End Sub

        <DocumentGridColumn("Code")> Public Property MTCode As String
            Set(value As String)
                ' Validation state is reset only on a real change, so assigning the same code
                ' again keeps it.
                If Me._mtCode <> value Then
                    Me.ResetForceValidationBit("MTCode")
                    Me._mtCode = value
                End If
            End Set
            Get
                Return Me._mtCode
            End Get
        End Property

        <DocumentGridColumn("MTID")> Public Property MTID As Integer

        <DocumentGridColumn("RowNum")> Public Property RowNum As Short


        <DocumentGridColumn("QTY")> Public Property Quantity As Decimal
            Set(value As Decimal)
                ' As with MTCode, only a changed quantity resets its validation state.
                If Me._quantity <> value Then
                    Me.ResetForceValidationBit("Quantity")
                    Me._quantity = value
                End If
            End Set
            Get
                Return Me._quantity
            End Get

        End Property


        <DocumentGridColumn("Summa")> Public Property Summa As Decimal

        <DocumentGridColumn("Expense")> Public Property ExpenseMethod As String

        <DocumentGridColumn("RowId")> Public Property RowID As Integer

        <DocumentGridColumn("PartyMethod")> Public Property PartyMethod As String

        Public Property UnitFraction As Boolean

        Public Property MTName As String

        Public Property FullName As String

        Public Property UnitBrief As String

        ''' <summary>
        ''' The material lookup runs only if the emptiness check found no critical error. It uses
        ''' the owner's CheckDBCacheRelevance flag.
        ''' </summary>
        Private Shared Sub ValidateCode(row As QWOffSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        Private Shared Sub ValidateQuantity(row As QWOffSpecificationRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
            ' Units without fractions reject non-whole quantities: 2.5 gives Fix(2.5) = 2 ≠ 2.5, a
            ' critical error that replaces any text set by the positive check.
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        ''' <summary>
        ''' Registers the MTCode and Quantity validators once for this row type, keyed by property
        ''' name.
        ''' </summary>
        Shared Sub New()
            DocumentGridRow.RegisterPropertyValidators(GetType(Accountant.BusinessObjects.QWOff.QWOffSpecificationRow), True,
                                                       New Generic.Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                                                           {"MTCode", New Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)(Sub(row, info) ValidateCode(row, info))},
                                                           {"Quantity", New Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)(Sub(row, info) ValidateQuantity(row, info))}
                                                       })
        End Sub

    End Class

End Class

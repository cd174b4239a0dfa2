' Models an import customs declaration whose specification rows point at rows of base income
' documents and whose per-code totals hold the customs value, duty percent and VAT percent. Load
' reads the header through the base class and both lists through stored procedures, then refreshes
' draft rows against their base documents. Store checks base documents and accounts, recomputes
' rows and the document total, and can regenerate entries. It then writes overhead expenses
' through MTEngine, tagging fee shares with RowID + 15000, rewrites both lists and calls the base
' Store last. GenerateSystemEntries reads the MTHI rows keyed by this document's ISN and uses that
' offset to split fee postings from duty postings.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.MTIncome

Public Class MTImportDeclaration
    Inherits Document

#Region "Columns"
    ''' <summary>
    ''' Backing value kept in the document body by FillBody and ParseBody and carried over by Clone.
    ''' </summary>
    Private _MaxRowId As Integer

    Public Property MaxRowId() As Integer
        Get
            Return _MaxRowId
        End Get
        Set(ByVal Value As Integer)
            _MaxRowId = Value
        End Set
    End Property

    ''' <summary>
    ''' Partner code that GettingIdentifiersFromCodes turns into PartnerID and PartnerName. Store
    ''' passes the matching partner ID to every overhead expense, and entries use the code as the
    ''' party on accounts whose Ident flag is set.
    ''' </summary>
    Private _CustomsCode As String = ""

    Public Property CustomsCode() As String
        Get
            CustomsCode = _CustomsCode
        End Get
        Set(ByVal Value As String)
            _CustomsCode = Value
        End Set
    End Property

    ''' <summary>
    ''' One fee for the whole document. Store spreads it across rows as separate overhead expenses,
    ''' and GenerateSystemEntries credits CustomsFeeSyntAcc with it.
    ''' </summary>
    Private _CustomsFee As Decimal = 0

    Public Property CustomsFee() As Decimal
        Get
            CustomsFee = _CustomsFee
        End Get
        Set(ByVal Value As Decimal)
            _CustomsFee = Value
        End Set
    End Property

    ''' <summary>
    ''' Credit account for fee postings. It may be blank; if it is filled in, Store requires an
    ''' existing leaf account.
    ''' </summary>
    Private _CustomsFeeSyntAcc As String = ""

    Public Property CustomsFeeSyntAcc() As String
        Get
            CustomsFeeSyntAcc = _CustomsFeeSyntAcc
        End Get
        Set(ByVal Value As String)
            _CustomsFeeSyntAcc = Value
        End Set
    End Property

    ''' <summary>
    ''' Credit account for duty postings from MTHI rows and for the balancing duty entry. It follows
    ''' the same blank-or-leaf rule in Store.
    ''' </summary>
    Private _CustomsDutySyntAcc As String = ""

    Public Property CustomsDutySyntAcc() As String
        Get
            CustomsDutySyntAcc = _CustomsDutySyntAcc
        End Get
        Set(ByVal Value As String)
            _CustomsDutySyntAcc = Value
        End Set
    End Property

    ''' <summary>
    ''' Credit account of the entry that carries the sum of all TotalCustomsValue amounts against
    ''' the off-balance correspondent account.
    ''' </summary>
    Private _CustomsValueSyntAcc As String = ""

    Public Property CustomsValueSyntAcc() As String
        Get
            CustomsValueSyntAcc = _CustomsValueSyntAcc
        End Get
        Set(ByVal Value As String)
            _CustomsValueSyntAcc = Value
        End Set
    End Property

    ''' <summary>
    ''' Debit account of the VAT entry that is produced only when VAT is kept out of cost.
    ''' </summary>
    Private _DbVATSyntAcc As String = ""


    Public Property DbVATSyntAcc() As String
        Get
            DbVATSyntAcc = _DbVATSyntAcc
        End Get
        Set(ByVal Value As String)
            _DbVATSyntAcc = Value
        End Set
    End Property

    ''' <summary>
    ''' Credit account of every VAT entry. Its Ident and analytic flags decide the party and
    ''' analytic codes on that side.
    ''' </summary>
    Private _CrVATSyntAcc As String = ""

    Public Property CrVATSyntAcc() As String
        Get
            CrVATSyntAcc = _CrVATSyntAcc
        End Get
        Set(ByVal Value As String)
            _CrVATSyntAcc = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored, exported and cloned with the header; the shown calculations never read it.
    ''' </summary>
    Private _DeclarationNumber As String = ""

    Public Property DeclarationNumber() As String
        Get
            DeclarationNumber = _DeclarationNumber
        End Get
        Set(ByVal Value As String)
            _DeclarationNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Distribution mode kept as a string. A value of "1" spreads amounts by row Summa, and any
    ''' other value spreads them by Quantity. The constructor and ParseBody assign the integer 1,
    ''' which becomes "1", and every comparison uses CStr(1).
    ''' </summary>
    Private _DistrSumBy As String = ""

    Public Property DistrSumBy() As String
        Get
            DistrSumBy = _DistrSumBy
        End Get
        Set(ByVal Value As String)
            _DistrSumBy = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, duty and VAT together go into cost in the overhead expense and are split apart
    ''' again in entries. When False, VAT is passed separately and posted between the two VAT
    ''' accounts.
    ''' </summary>
    Private _IncludeVATInCost As Boolean

    Public Property IncludeVATInCost() As Boolean
        Get
            IncludeVATInCost = _IncludeVATInCost
        End Get
        Set(ByVal Value As Boolean)
            _IncludeVATInCost = Value
        End Set
    End Property


#End Region

#Region "Lists"
    ''' <summary>
    ''' Specification rows. Each one names a base document row through BaseISN and BaseRowID, and
    ''' its RowID keys the MTHI rows created for it.
    ''' </summary>
    Private _MTList As List(Of MTImportDeclarationSpecificationRow)

    Public Property MTList() As List(Of MTImportDeclarationSpecificationRow)
        Get
            MTList = _MTList
        End Get
        Set(ByVal Value As List(Of MTImportDeclarationSpecificationRow))
            _MTList = Value
        End Set
    End Property

    ''' <summary>
    ''' Per-code totals, matched to specification rows by trimmed CNFEACode. RefreshMTList derives
    ''' row duty and VAT from them, and GenerateSystemEntries sums their customs value.
    ''' </summary>
    Private _SummsList As List(Of MTImportDeclarationSummsRow)

    Public Property SummsList() As List(Of MTImportDeclarationSummsRow)
        Get
            SummsList = _SummsList
        End Get
        Set(ByVal Value As List(Of MTImportDeclarationSummsRow))
            _SummsList = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Creates a new, unsaved declaration; Guid.Empty skips Load.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' The lists must exist before Load because Load appends to them and reads only while MTList is
    ''' empty. ReloadCaches runs after Load because it depends on StoredInDb and the draft state
    ''' that Load sets.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True)
        ' Defaults distribution to row amounts.
        DistrSumBy = 1
        MTList = New List(Of MTImportDeclarationSpecificationRow)
        SummsList = New List(Of MTImportDeclarationSummsRow)
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
        ReloadCaches()
    End Sub

    ''' <summary>
    ''' New, draft and deleted documents set CheckDBCacheRelevance, which the row validators
    ''' receive. For stored posted documents it stays False, and the material and account caches are
    ''' reloaded here instead.
    ''' </summary>
    Private Sub ReloadCaches()
        StateNewOrDraftOrDeleted = (Not StoredInDb OrElse IsDraftOrDeleted)
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Materials().ReloadIfNecessary()
            BOS.Cache.Accounts().ReloadIfNecessary()
        End If
    End Sub


    ''' <summary>
    ''' Writes only the header fields into the document body; the two lists go to their own tables
    ''' in Store. Each key written here must match a key that ParseBody reads.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteDecimal("CustomsFee", CustomsFee)
        bodyWriter.WriteString("CustomsFeeSyntAcc", CustomsFeeSyntAcc)
        bodyWriter.WriteString("CustomsDutySyntAcc", CustomsDutySyntAcc)
        bodyWriter.WriteString("CustomsValueSyntAcc", CustomsValueSyntAcc)
        bodyWriter.WriteString("DbVATSyntAcc", DbVATSyntAcc)
        bodyWriter.WriteString("CrVATSyntAcc", CrVATSyntAcc)
        bodyWriter.WriteString("DeclarationNumber", DeclarationNumber)
        bodyWriter.WriteString("DistrSumBy", DistrSumBy)
        bodyWriter.WriteBoolean("IncludeVATInCost", IncludeVATInCost)
        bodyWriter.WriteInteger("MaxRowId", MaxRowId)
    End Sub

    ''' <summary>
    ''' Reads the same keys that FillBody writes. A blank DistrSumBy falls back to "1", so
    ''' distribution is never left undefined.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            CustomsFee = .GetDecimal("CustomsFee")
            CustomsFeeSyntAcc = .GetString("CustomsFeeSyntAcc")
            CustomsDutySyntAcc = .GetString("CustomsDutySyntAcc")
            CustomsValueSyntAcc = .GetString("CustomsValueSyntAcc")
            DbVATSyntAcc = .GetString("DbVATSyntAcc")
            CrVATSyntAcc = .GetString("CrVATSyntAcc")
            DeclarationNumber = .GetString("DeclarationNumber")
            DistrSumBy = .GetString("DistrSumBy")
            If String.IsNullOrWhiteSpace(DistrSumBy) Then
                DistrSumBy = 1
            End If
            IncludeVATInCost = .GetBoolean("IncludeVATInCost")
            MaxRowId = .GetInteger("MaxRowId")
        End With
    End Sub

    ''' <summary>
    ''' Builds CustomsCode from PartnerID before the document is shown or exported.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        CustomsCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
    End Sub

    ''' <summary>
    ''' Resolves CustomsCode back to PartnerID. PartnerName becomes empty when no partner object is
    ''' returned.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        Dim partnerObj As Partner = Nothing
        PartnerID = GetPartnerIDFromPartnerCode(BOS, CustomsCode, partnerObj)
        PartnerName = If(partnerObj Is Nothing, "", partnerObj.Caption)
    End Sub

#Region "CRUD"
    ''' <summary>
    ''' Loads the header through the base class, then both lists, but only while MTList is empty, so
    ''' a second Load on the same object does not duplicate rows. Draft documents are then
    ''' re-synchronised with their base documents.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As Guid)
        MyBase.Load(mISN)
        If MTList.Count = 0 Then
            Dim obj As MTImportDeclarationSpecificationRow
            Dim objSummsRow As MTImportDeclarationSummsRow
            ' One command serves both procedures, so the @ISN parameter added here is reused for
            ' the per-code totals.
            Using command As New SqlCommand()
                With command
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_LoadMTImportDeclarationList"
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                    Using reader As SqlDataReader = .ExecuteReader()
                        With reader
                            ' Column ordinals are looked up once before the loop instead of by
                            ' name on every row.
                            Dim fIDcolumn As Integer = .GetOrdinal("fMTID")
                            Dim fCodeColumn As Integer = .GetOrdinal("fMTCODE")
                            Dim fNameColumn As Integer = .GetOrdinal("fMTNAME")
                            Dim fCNFEACodeColumn As Integer = .GetOrdinal("fCPACODE")
                            Dim fUnitBriefColumn As Integer = .GetOrdinal("fUNITBRIEF")
                            Dim fUnitFractionColumn As Integer = .GetOrdinal("fUNITFRACTION")
                            Dim fQuantityColumn As Integer = .GetOrdinal("fQUANTITY")
                            Dim fSummaColumn As Integer = .GetOrdinal("fSUMMA")
                            Dim fCustomsDutyColumn As Integer = .GetOrdinal("fCUSTOMSDUTY")
                            Dim fVATSummaColumn As Integer = .GetOrdinal("fVATSUMMA")
                            Dim fSyntAccColumn As Integer = .GetOrdinal("fACC")
                            Dim fStorageColumn As Integer = .GetOrdinal("fSTORAGE")
                            Dim fBaseISNColumn As Integer = .GetOrdinal("fBASEISN")
                            Dim fBaseRowIDColumn As Integer = .GetOrdinal("fBASEROWID")
                            Dim fIncomeDateColumn As Integer = .GetOrdinal("fINCOMEDATE")
                            Dim fIncomeDocColumn As Integer = .GetOrdinal("fINCOMEDOCNUM")
                            Dim fRowIDColumn As Integer = .GetOrdinal("fROWID")
                            Dim fRowNumColumn As Integer = .GetOrdinal("fROWNUM")

                            Do While .Read()
                                obj = New MTImportDeclarationSpecificationRow(Me)
                                obj.MTID = .GetInt32(fIDcolumn)
                                obj.MTCode = .GetString(fCodeColumn)
                                obj.MTName = .GetString(fNameColumn)
                                obj.CNFEACode = .GetString(fCNFEACodeColumn)
                                obj.UnitBrief = .GetString(fUnitBriefColumn)
                                obj.UnitFraction = .GetBoolean(fUnitFractionColumn)
                                obj.Quantity = .GetDecimal(fQuantityColumn)
                                obj.Summa = .GetDecimal(fSummaColumn)
                                obj.CustomsDuty = .GetDecimal(fCustomsDutyColumn)
                                obj.VATSumma = .GetDecimal(fVATSummaColumn)
                                obj.SyntAcc = .GetString(fSyntAccColumn)
                                obj.IncomeStorage = .GetString(fStorageColumn)
                                obj.BaseISN = .GetGuid(fBaseISNColumn)
                                obj.BaseRowID = .GetInt32(fBaseRowIDColumn)
                                obj.IncomeDate = .GetDateTime(fIncomeDateColumn)
                                obj.IncomeDoc = .GetString(fIncomeDocColumn)
                                ' Builds the display label from a resource prefix, adding " N "
                                ' and the number only when the base document number is not blank.
                                obj.IncomeDoc = QuataVik.Core.Resources.DocMTIncomeShort & If(String.IsNullOrWhiteSpace(obj.IncomeDoc), "", " N " & obj.IncomeDoc)
                                obj.RowID = .GetInt32(fRowIDColumn)
                                obj.RowNum = .GetInt16(fRowNumColumn)
                                MTList.Add(obj)
                            Loop
                        End With
                    End Using
                    ' The first reader is closed by its Using block before this second
                    ' ExecuteReader; a connection cannot keep two readers open at once unless
                    ' multiple active result sets are enabled.
                    .CommandText = "asp_LoadMTImportDeclarationSummsList"
                    Using reader As SqlDataReader = .ExecuteReader()
                        With reader
                            Dim fCNFEACodeColumn As Integer = .GetOrdinal("fCPACODE")
                            Dim fTotalCustomsValueColumn As Integer = .GetOrdinal("fTOTALCUSTOMSVALUE")
                            Dim fTotalCustomsDutyPercentColumn As Integer = .GetOrdinal("fTOTALCUSTOMSDUTYPERCENT")
                            Dim fTotalVATPercentColumn As Integer = .GetOrdinal("fTOTALVATPERCENT")
                            Do While .Read()
                                objSummsRow = New MTImportDeclarationSummsRow()
                                objSummsRow.CNFEACode = .GetString(fCNFEACodeColumn)
                                objSummsRow.TotalCustomsValue = .GetDecimal(fTotalCustomsValueColumn)
                                objSummsRow.TotalCustomsDutyPercent = .GetDecimal(fTotalCustomsDutyPercentColumn)
                                objSummsRow.TotalVATPercent = .GetDecimal(fTotalVATPercentColumn)
                                SummsList.Add(objSummsRow)
                            Loop
                        End With
                    End Using
                End With
            End Using
            ' Draft rows can be out of date with their base documents, so quantity, amount,
            ' account and storage are pulled again. Rows whose base row no longer exists are
            ' dropped.
            If IsDraft Then
                RefreshMTList()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates and saves the declaration. The order is: base document checks, account checks,
    ''' material re-resolution, optional refresh, total, entries, then, unless ProcessStoreMode
    ''' takes over, order number, list cleanup, overhead expenses, list rewrite and the base Store.
    ''' Any failed check throws ASException naming the field it applies to before anything is
    ''' written.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        ' Stays -1 when no overhead expenses are written.
        Dim customsPartnerID As Integer = -1
        Me.RemoveIllegalChars()
        ' The engine is initialised before the DeleteTrans, OverheadExpense and UpdateMTHIRows
        ' calls made later in this method.
        MTEngine.Initialize()
        Dim baseDoc As Document
        Dim baseISNList As New List(Of Guid)
        ' Each distinct base document is loaded and checked once. The collected ISNs are reused
        ' later for the party-operation check, so this loop must finish before that check runs.
        For Each row As MTImportDeclarationSpecificationRow In MTList
            If Not baseISNList.Contains(row.BaseISN) Then
                If row.BaseISN = Guid.Empty Then
                    Throw New ASException(Resources.Resources.BaseISNEmpty, "MTList")
                End If
                baseDoc = BOS.CS().LoadDocument(row.BaseISN, False)
                If baseDoc Is Nothing Then
                    Throw New ASException(QuataVik.Core.Resources.BaseDocNotExist, "MTList")
                ElseIf DocDate < baseDoc.DocDate Then
                    Throw New ASException(Resources.Resources.MTImportDeclarationInvalidDate, "MTList")
                ElseIf Not sr.MakeDraft AndAlso baseDoc.IsDraftOrDeleted Then
                    If baseDoc.IsDeleted Then
                        Throw New ASException(QuataVik.Core.Resources.ErrBaseDocDeletedState, "MTList")
                    Else
                        Throw New ASException(QuataVik.Core.Resources.BaseDocIsDraft, "MTList")
                    End If
                End If
                baseISNList.Add(row.BaseISN)
            End If
        Next
        BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")
        Dim accObj As AccountsCacheRow
        BOS.Cache.Accounts().ReloadIfNecessary()
        ' Each of the five account fields is optional. A filled-in field must name an account that
        ' exists and is a leaf, not an accumulating account, or the store is rejected for that
        ' field.
        If Not String.IsNullOrWhiteSpace(CustomsFeeSyntAcc) Then
            accObj = BOS.Cache.Accounts().GetAccountByCode(CustomsFeeSyntAcc, False)
            If accObj Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, CustomsFeeSyntAcc.Trim()), "CustomsFeeSyntAcc")
            ElseIf Not accObj.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, CustomsFeeSyntAcc.Trim()), "CustomsFeeSyntAcc")
            End If
        End If
        If Not String.IsNullOrWhiteSpace(CustomsDutySyntAcc) Then
            accObj = BOS.Cache.Accounts().GetAccountByCode(CustomsDutySyntAcc, False)
            If accObj Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, CustomsDutySyntAcc.Trim()), "CustomsDutySyntAcc")
            ElseIf Not accObj.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, CustomsDutySyntAcc.Trim()), "CustomsDutySyntAcc")
            End If
        End If
        If Not String.IsNullOrWhiteSpace(CustomsValueSyntAcc) Then
            accObj = BOS.Cache.Accounts().GetAccountByCode(CustomsValueSyntAcc, False)
            If accObj Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, CustomsValueSyntAcc.Trim()), "CustomsValueSyntAcc")
            ElseIf Not accObj.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, CustomsValueSyntAcc.Trim()), "CustomsValueSyntAcc")
            End If
        End If
        If Not String.IsNullOrWhiteSpace(DbVATSyntAcc) Then
            accObj = BOS.Cache.Accounts().GetAccountByCode(DbVATSyntAcc, False)
            If accObj Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, DbVATSyntAcc.Trim()), "DbVATSyntAcc")
            ElseIf Not accObj.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, DbVATSyntAcc.Trim()), "DbVATSyntAcc")
            End If
        End If
        If Not String.IsNullOrWhiteSpace(CrVATSyntAcc) Then
            accObj = BOS.Cache.Accounts().GetAccountByCode(CrVATSyntAcc, False)
            If accObj Is Nothing Then
                Throw New ASException(String.Format(Resources.Resources.AccNotExist, CrVATSyntAcc.Trim()), "CrVATSyntAcc")
            ElseIf Not accObj.Leaf Then
                Throw New ASException(String.Format(Resources.Resources.ErrEntEnAccIsAccumulate, CrVATSyntAcc.Trim()), "CrVATSyntAcc")
            End If
        End If
        ' For new, draft or deleted documents, each row's MTID is re-resolved from MTCode.
        ' UnitFraction is refreshed from the material's unit, so the quantity validator and the
        ' rows written below use current directory data.
        If Me.StateNewOrDraftOrDeleted Then
            BOS.Cache.QntUnits().ReloadIfNecessary()
            BOS.Cache.Materials().ReloadIfNecessary()
            Dim obj As MaterialsCacheRow = Nothing
            Dim qntUnit As QntUnitsRow
            For Each row As MTImportDeclarationSpecificationRow In MTList
                row.MTID = GetMaterialIdFromCode(BOS, row.MTCode, obj, False)
                If obj IsNot Nothing Then
                    qntUnit = BOS.Cache.QntUnits().GetQntUnitByCode(obj.Unit, False)
                    If qntUnit IsNot Nothing Then
                        row.UnitFraction = qntUnit.Fraction
                    End If
                End If
            Next
        End If
        ' Refreshes when a draft is being posted, and always for imported documents, so posted
        ' values follow the base documents.
        If (IsDraft AndAlso Not sr.MakeDraft) OrElse sr.IsImported Then
            RefreshMTList()
        End If
        If Me.StateNewOrDraftOrDeleted Then
            ' The document total is the fee plus every row's duty and VAT, whether or not VAT
            ' goes into cost, summed after any refresh. Example: a fee of 50 plus rows of
            ' 100/20 and 200/40 gives 410.
            Summ = CustomsFee
            For Each row As MTImportDeclarationSpecificationRow In MTList
                Summ += row.CustomsDuty + row.VATSumma
            Next
            ' Runs the row validators over the whole list before anything is written.
            DocumentGridRow.ValidateList(MTList, Nothing, False)
        End If
        ' Entries are rebuilt only when the request asks for it and
        ' ValidateOnRegenerateSystemEntries agrees; the new list replaces the current entries.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim lst As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each entry As EntriesEngine.EntriesRow In lst
                AddNewEntry(entry)
            Next
        End If
        ' Everything below, including the base Store, runs only when ProcessStoreMode returns
        ' False.
        If Not ProcessStoreMode(sr) Then
            ' A new order number is taken for a first save or when the document date has changed.
            If Not StoredInDb OrElse DocDate <> OldDocDate Then
                DocOrderNum = GetDocOrderNum()
            End If
            ' Stored lists are deleted here for new, draft or deleted states because the same
            ' states rewrite them further down; without this, rows would be inserted twice.
            If StoredInDb AndAlso Me.StateNewOrDraftOrDeleted Then
                DeleteMTImportDeclarationLists()
            End If
            ' Turning a posted document back into a draft removes its engine transactions.
            If sr.MakeDraft AndAlso Not IsDraftOrDeleted AndAlso StoredInDb Then
                MTEngine.DeleteTrans(True)
            End If
            ' Before a first posting, each base document is checked for party operations through
            ' ExistOpsWithPartyForMTOverheadExpDoc at this date. The first base document found is
            ' named in the error with its type, number and date.
            If Not sr.MakeDraft AndAlso (Not StoredInDb OrElse IsDraftOrDeleted) Then
                Dim pDoc As Document
                For Each baseISN As Guid In baseISNList
                    If ExistOpsWithPartyForMTOverheadExpDoc(BOS, DocDate, baseISN) Then
                        pDoc = BOS.CS().LoadDocument(baseISN, False)
                        Throw New ASException(String.Format(Resources.Resources.ValidateMTOverhedExpDocStore, "(" & BOS.CS().GetPartyDocDescription(pDoc.DocType, pDoc.DocNum) & ", " & QuataVik.Core.Resources.DateShort & " " & FormatDDMMYY(pDoc.DocDate) & ")"), "MTList")
                    End If
                Next
            End If
            ' Overhead expenses are written only when there are rows and the document is being
            ' posted. A first posting creates them; an already posted document only has its MTHI
            ' rows updated with the partner.
            If MTList.Count <> 0 AndAlso Not sr.MakeDraft Then
                customsPartnerID = GetPartnerIDFromPartnerCode(BOS, CustomsCode, Nothing)
                If IsDraftOrDeleted OrElse Not StoredInDb Then
                    Dim isCreated As Boolean = False
                    Dim sumRemSum As Decimal = 0
                    Dim allCustomsFeeRem As Decimal = 0
                    Dim unitsSum As Decimal = 0
                    ' The distribution base is the sum of Summa when DistrSumBy is "1", otherwise
                    ' the sum of Quantity.
                    For Each row In MTList
                        If DistrSumBy = CStr(1) Then
                            unitsSum += row.Summa
                        Else
                            unitsSum += row.Quantity
                        End If
                    Next
                    ' Every row except the last gets its rounded share of the fee, and the last
                    ' row gets CustomsFee minus the shares already given, so the shares add up
                    ' exactly. Example: a fee of 100 over equal amounts 1, 1, 1 gives 33.33, 33.33
                    ' and 34.34 minus 1.01, that is 33.34. A single row receives the whole fee.
                    For Each row In MTList
                        If row Is MTList(MTList.Count - 1) Then
                            allCustomsFeeRem = CustomsFee - sumRemSum
                        Else
                            If DistrSumBy = CStr(1) Then
                                allCustomsFeeRem = (row.Summa / unitsSum * CustomsFee).RoundAs(2)
                            Else
                                allCustomsFeeRem = (row.Quantity / unitsSum * CustomsFee).RoundAs(2)
                            End If
                            sumRemSum += allCustomsFeeRem
                        End If

                        ' The row's duty-and-VAT expense is written only when either amount is
                        ' positive. With IncludeVATInCost the cost argument is duty plus VAT and
                        ' the separate VAT argument is 0; without it the cost is duty alone and
                        ' VAT is passed separately.
                        If row.CustomsDuty > 0 OrElse row.VATSumma > 0 Then
                            If MTEngine.OverheadExpense(row.BaseISN, row.MTID, row.IncomeStorage, row.SyntAcc, row.Quantity, row.CustomsDuty + If(IncludeVATInCost, row.VATSumma, 0), If(IncludeVATInCost, 0, row.VATSumma), row.BaseRowID, customsPartnerID, row.RowID, "B") Then
                                isCreated = True
                            End If
                        End If
                        ' The fee share is written as its own expense under RowID + 15000.
                        ' GenerateSystemEntries relies on that offset to tell fee postings from
                        ' duty postings.
                        If allCustomsFeeRem > 0 Then
                            If MTEngine.OverheadExpense(row.BaseISN, row.MTID, row.IncomeStorage, row.SyntAcc, row.Quantity, allCustomsFeeRem, 0, row.BaseRowID, customsPartnerID, row.RowID + 15000, "B") Then
                                isCreated = True
                            End If
                        End If
                    Next
                    ' At least one OverheadExpense call must report success, otherwise posting is
                    ' refused.
                    If Not isCreated Then
                        Throw New ASException(Resources.Resources.ValidateRemForOverheadExp)
                    End If
                Else
                    ' Already posted documents keep their expenses, and only the partner on their
                    ' MTHI rows is updated.
                    MTEngine.UpdateMTHIRows(customsPartnerID, "")
                End If
            End If

            ' Lists are rewritten for the same states whose stored lists were deleted above.
            ' Parameters are declared once, and only their values change per row.
            If StateNewOrDraftOrDeleted Then
                If MTList.Count <> 0 Then
                    Dim cntr As Short = 0
                    Using command As New SqlCommand()
                        With command
                            .Connection = BOS.Connection()
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_addMTImportDeclarationList"
                            .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                            .Parameters.Add("@RowNum", SqlDbType.SmallInt)
                            .Parameters.Add("@MTID", SqlDbType.Int)
                            .Parameters.Add("@CPACode", SqlDbType.NVarChar, 10)
                            .Parameters.Add("@Quantity", SqlDbType.Money)
                            .Parameters.Add("@Summa", SqlDbType.Money)
                            .Parameters.Add("@CustomsDuty", SqlDbType.Money)
                            .Parameters.Add("@VATSumma", SqlDbType.Money)
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12)
                            .Parameters.Add("@Storage", SqlDbType.NChar, 3)
                            .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier)
                            .Parameters.Add("@BaseRowID", SqlDbType.Int)
                            .Parameters.Add("@RowID", SqlDbType.Int)
                            For Each obj As MTImportDeclarationSpecificationRow In MTList
                                ' RowNum is the zero-based position in MTList at store time, not
                                ' the value read during Load.
                                .Parameters("@RowNum").Value = cntr
                                .Parameters("@MTID").Value = obj.MTID
                                .Parameters("@CPACode").Value = obj.CNFEACode.Trim()
                                .Parameters("@Quantity").Value = obj.Quantity
                                .Parameters("@Summa").Value = obj.Summa
                                .Parameters("@CustomsDuty").Value = obj.CustomsDuty
                                .Parameters("@VATSumma").Value = obj.VATSumma
                                .Parameters("@Acc").Value = obj.SyntAcc
                                .Parameters("@Storage").Value = obj.IncomeStorage
                                .Parameters("@BaseISN").Value = obj.BaseISN
                                .Parameters("@BaseRowID").Value = obj.BaseRowID
                                .Parameters("@RowID").Value = obj.RowID
                                cntr += 1
                                .ExecuteNonQuery()
                            Next
                        End With
                    End Using
                End If
                ' Totals rows are written only when some specification row still carries the same
                ' trimmed code, or always when saving a draft. A posted document therefore drops
                ' totals whose rows were all removed.
                If SummsList.Count <> 0 Then
                    Using command As New SqlCommand()
                        With command
                            .Connection = BOS.Connection()
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "asp_addMTImportDeclarationSummsList"
                            .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                            .Parameters.Add("@CPACode", SqlDbType.NVarChar, 10)
                            .Parameters.Add("@TotalCustomsValue", SqlDbType.Money)
                            .Parameters.Add("@TotalCustomsDutyPercent", SqlDbType.SmallMoney)
                            .Parameters.Add("@TotalVATPercent", SqlDbType.SmallMoney)
                            For Each obj As MTImportDeclarationSummsRow In SummsList
                                If MTList.Exists(Function(x) x.CNFEACode.Trim() = obj.CNFEACode.Trim()) OrElse sr.MakeDraft Then
                                    .Parameters("@CPACode").Value = obj.CNFEACode.Trim()
                                    .Parameters("@TotalCustomsValue").Value = obj.TotalCustomsValue
                                    .Parameters("@TotalCustomsDutyPercent").Value = obj.TotalCustomsDutyPercent
                                    .Parameters("@TotalVATPercent").Value = obj.TotalVATPercent
                                    .ExecuteNonQuery()
                                End If
                            Next
                        End With
                    End Using
                End If
            End If
            ' The base Store runs last, after the expenses and lists for this document have been
            ' written.
            MyBase.Store(sr)
        End If
    End Sub


    ''' <summary>
    ''' Re-synchronises rows with their base income documents and then recomputes duty and VAT for
    ''' every code whose rows changed. The loop runs backwards so that RemoveAt does not shift rows
    ''' that are still to be visited. Base documents are cached by ISN, including a Nothing result,
    ''' so each is loaded at most once.
    ''' </summary>
    Private Sub RefreshMTList()
        Dim mtIncomes As New Dictionary(Of Guid, MTIncomeGE)
        Dim mtInRow As MTIncome.MTIncomeSpecificationRow
        Dim cNFEACodes As New List(Of String)
        Dim baseDoc As MTIncomeGE
        For i = MTList.Count - 1 To 0 Step -1
            Dim row As MTImportDeclarationSpecificationRow = MTList(i)
            baseDoc = Nothing
            If mtIncomes.ContainsKey(row.BaseISN) Then
                mtIncomes.TryGetValue(row.BaseISN, baseDoc)
            Else
                baseDoc = BOS.CS().LoadDocument(row.BaseISN, False)
                mtIncomes.Add(row.BaseISN, baseDoc)
            End If
            If baseDoc IsNot Nothing Then
                ' A row matches only when both the base row ID and the material ID agree. With no
                ' match the row is removed and its code is queued for recalculation.
                mtInRow = baseDoc.MTList.Find(Function(x) x.RowID = row.BaseRowID AndAlso x.MTID = row.MTID)
                If mtInRow Is Nothing Then
                    If Not cNFEACodes.Contains(row.CNFEACode.Trim()) Then
                        cNFEACodes.Add(row.CNFEACode.Trim())
                    End If
                    MTList.RemoveAt(i)
                Else
                    row.SyntAcc = mtInRow.SyntAcc
                    row.IncomeStorage = baseDoc.Storage
                    row.Quantity = mtInRow.Quantity
                    Dim oldSumma As Decimal = row.Summa
                    ' When the base document has VATType "2" and the row is marked VAT, the VAT
                    ' amount computed for that type is taken out before conversion. Conversion is
                    ' Summa × CurrExChngRate ÷ CurrExChngBase rounded to 2 places; for example, 10
                    ' at rate 385.25 and base 1 gives 3852.50.
                    If baseDoc.VATType = "2" AndAlso mtInRow.VAT Then
                        row.Summa = ((mtInRow.Summa - BOS.CS().CalcVATAmountByType(mtInRow.Summa, "2", 2)) * baseDoc.CurrExChngRate / baseDoc.CurrExChngBase).RoundAs(2)
                    Else
                        row.Summa = (mtInRow.Summa * baseDoc.CurrExChngRate / baseDoc.CurrExChngBase).RoundAs(2)
                    End If
                    ' Only a changed Summa, or a removal above, queues the code for recalculation.
                    If oldSumma <> row.Summa AndAlso Not cNFEACodes.Contains(row.CNFEACode.Trim()) Then
                        cNFEACodes.Add(row.CNFEACode.Trim())
                    End If
                End If
            End If
        Next
        Dim rows As List(Of Integer)
        Dim allSumRem As Decimal
        Dim prevCustomsDuty As Decimal
        Dim prevVATSumma As Decimal
        Dim rowCustomsDuty As Decimal
        Dim rowVATSumma As Decimal
        Dim distrValue As Decimal
        ' For each queued code that has a totals row, duty is TotalCustomsValue × duty percent,
        ' and VAT is (value + duty) × VAT percent, each rounded. Both are spread over that code's
        ' rows by Summa or Quantity, and the last row takes the remainder. Example: value 1000,
        ' 10% duty, 20% VAT gives duty 100 and VAT 220. Rows of 300 and 700 then get 30/66 and
        ' 70/154.
        For Each cnfeaCode As String In cNFEACodes
            Dim summObj = SummsList.Find(Function(p) p.CNFEACode.Trim() = cnfeaCode)
            If summObj IsNot Nothing Then
                allSumRem = 0
                rows = New List(Of Integer)
                For i As Integer = 0 To MTList.Count - 1
                    If MTList(i).CNFEACode.Trim() = cnfeaCode Then
                        If DistrSumBy = CStr(1) Then
                            allSumRem += MTList(i).Summa
                        Else
                            allSumRem += MTList(i).Quantity
                        End If
                        rows.Add(i)
                    End If
                Next
                ' A code with no remaining rows or a zero distribution base is skipped, which also
                ' avoids dividing by zero.
                If rows.Count > 0 AndAlso allSumRem > 0 Then
                    prevCustomsDuty = 0
                    prevVATSumma = 0
                    rowCustomsDuty = (summObj.TotalCustomsValue * summObj.TotalCustomsDutyPercent / 100).RoundAs(2)
                    rowVATSumma = ((summObj.TotalCustomsValue + rowCustomsDuty) * summObj.TotalVATPercent / 100).RoundAs(2)
                    For Each rowInd As Integer In rows
                        With MTList(rowInd)
                            If .CNFEACode.Trim() = summObj.CNFEACode.Trim() Then
                                ' The last row is found by its index, and it absorbs rounding so
                                ' each code's rows add up exactly to the computed totals.
                                If rowInd = rows(rows.Count - 1) Then
                                    .CustomsDuty = rowCustomsDuty - prevCustomsDuty
                                    .VATSumma = rowVATSumma - prevVATSumma
                                Else
                                    distrValue = If(DistrSumBy = CStr(1), .Summa, .Quantity)
                                    .CustomsDuty = (rowCustomsDuty / allSumRem * distrValue).RoundAs(2)
                                    .VATSumma = (rowVATSumma / allSumRem * distrValue).RoundAs(2)
                                    prevCustomsDuty += .CustomsDuty
                                    prevVATSumma += .VATSumma
                                End If
                            End If
                        End With
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A full delete also removes both list tables; any other delete leaves them and defers to the
    ''' base class.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If IsFullDelete Then
            DeleteMTImportDeclarationLists()
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

    ''' <summary>
    ''' Both procedures take only the document ISN, so the same command and parameter are reused for
    ''' the second call.
    ''' </summary>
    Private Sub DeleteMTImportDeclarationLists()
        Using command As New SqlCommand()
            With command
                .Connection = BOS.Connection()
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteMTImportDeclarationList"
                With command
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                    .ExecuteNonQuery()
                    .CommandText = "asp_deleteMTImportDeclarationSummsList"
                    .ExecuteNonQuery()
                End With
            End With
        End Using
    End Sub

#End Region

#Region "Covertor"
    ''' <summary>
    ''' Maps the header, rows and per-code totals into a single exchange object and returns it as a
    ''' one-element array. DocHasSystemEntries is set when EntryState, converted to Short, is 2 or
    ''' 3, and manual entries are exported as well.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim obj As New Exchange.MTImportDeclaration()
        With obj
            .DocumentDate = DocDate
            .DocumentNumber = DocNum
            .CustomsCode = Me.CustomsCode
            .CustomsFee = Me.CustomsFee
            .CustomsFeeAccօunt = Me.CustomsFeeSyntAcc
            .CustomsDutyAccount = Me.CustomsDutySyntAcc
            .CustomsValueAccount = Me.CustomsValueSyntAcc
            .DebitVATAccount = Me.DbVATSyntAcc
            .CreditVATAccount = Me.CrVATSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .DeclarationNumber = Me.DeclarationNumber
            .DistributeAmountBy = Me.DistrSumBy
            .IncludeVATInCost = Me.IncludeVATInCost
            .Comment = Me.Comment
            .Specification = New List(Of Exchange.MTImportDeclarationSpecificationRow)
            Dim exOBJ As Exchange.MTImportDeclarationSpecificationRow
            For Each row As MTImportDeclarationSpecificationRow In Me.MTList
                exOBJ = New Exchange.MTImportDeclarationSpecificationRow() With {.Code = row.MTCode, .CNFEA = row.CNFEACode, .Quantity = row.Quantity, .Amount = row.Summa, .CustomsDuty = row.CustomsDuty, .AmountVAT = row.VATSumma}
                exOBJ.BaseISN = row.BaseISN.ToString
                exOBJ.BaseRowID = row.BaseRowID
                .Specification.Add(exOBJ)
            Next
            .AmountsList = New List(Of Exchange.MTImportDeclarationAmountsRow)
            For Each row As MTImportDeclarationSummsRow In Me.SummsList
                .AmountsList.Add(New Exchange.MTImportDeclarationAmountsRow() With {.CNFEA = row.CNFEACode, .TotalCustomsValue = row.TotalCustomsValue, .TotalCustomsDutyPercent = row.TotalCustomsDutyPercent, .TotalVATPercent = row.TotalVATPercent})
            Next
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
            .DocHasSystemEntries = CShort(Me.EntryState).Inlist(New Short() {2, 3})
            .ManualEntriesList = Me.GetManualEntriesList()
        End With
        Return New QuataVik.Core.Exchange.ExchangeBase() {obj}
    End Function
    ''' <summary>
    ''' Builds a new unsaved declaration through the constructor without an ISN, so nothing is
    ''' loaded. It copies the header fields and both lists, but not the document number. Stored
    ''' entries are copied only when the CopyDocumentEntries parameter is on and this document's
    ''' entries are ManualEdited and not empty.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim res As New MTImportDeclaration(BOS)
        With res
            .DocDate = DocDate
            .CustomsCode = CustomsCode
            .CustomsFee = CustomsFee
            .CustomsFeeSyntAcc = CustomsFeeSyntAcc
            .CustomsDutySyntAcc = CustomsDutySyntAcc
            .CustomsValueSyntAcc = CustomsValueSyntAcc
            .DbVATSyntAcc = DbVATSyntAcc
            .CrVATSyntAcc = CrVATSyntAcc
            .DeclarationNumber = DeclarationNumber
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            .IncludeVATInCost = IncludeVATInCost
            Dim newRow As MTImportDeclarationSpecificationRow
            For Each row In MTList
                newRow = New MTImportDeclarationSpecificationRow(res)
                ' The row copies its values into a row owned by the clone, so the clone's rows do
                ' not share an owner with this document.
                row.Clone(newRow)
                .MTList.Add(newRow)
            Next
            For Each summRow As MTImportDeclarationSummsRow In SummsList
                .SummsList.Add(New MTImportDeclarationSummsRow() With {.CNFEACode = summRow.CNFEACode, .TotalCustomsValue = summRow.TotalCustomsValue, .TotalCustomsDutyPercent = summRow.TotalCustomsDutyPercent, .TotalVATPercent = summRow.TotalVATPercent})
            Next
            .DistrSumBy = DistrSumBy
            .MaxRowId = MaxRowId
            If BOS.Params().CopyDocumentEntries Then
                If EntryState = EntryStates.ManualEdited AndAlso Me.GetStoredEntriesList.Count > 0 Then
                    For Each e As EntriesEngine.EntriesRow In Me.GetStoredEntriesList()
                        .AddNewEntry(e.Clone(res))
                    Next e
                End If
            End If
        End With
        Return res
    End Function
#End Region

#Region "Entries"
    ''' <summary>
    ''' Builds system entries from MTHI rows keyed by this ISN. Each row debits its own account and
    ''' credits the fee or duty account, with VAT credited to CrVATSyntAcc. After compaction,
    ''' balancing entries cover any difference between the declaration rows and the MTHI amounts.
    ''' Separate entries follow for VAT when it is not in cost, for the fee remainder, and for the
    ''' total customs value.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim currRowID As Integer
        Dim res As New List(Of EntriesEngine.EntriesRow)
        Dim allSummsCustomsFee As Decimal = 0
        Dim allSummsCustomsDuty As Decimal = 0
        Dim allSumsVAT As Decimal = 0
        Dim syntAcc As String
        Dim analytic1Code As String
        Dim analytic2Code As String
        Dim partDB As String = ""
        Dim partCR As String = ""
        Dim analytic1DB As String = ""
        Dim analytic1CR As String = ""
        Dim analytic2DB As String = ""
        Dim analytic2CR As String = ""
        Dim accObj As Directories.AccountsCacheRow
        BOS.Cache.Accounts().ReloadIfNecessary()
        ' The fee account's flags decide the credit-side party and analytics of fee entries.
        ' Despite their names, partDB and the analytic DB values fill the credit side of duty
        ' entries below. A blank or unknown account leaves these codes empty.
        accObj = BOS.Cache.Accounts().GetAccountByCode(CustomsFeeSyntAcc.Trim, False)
        If accObj IsNot Nothing Then
            If accObj.Ident Then
                partCR = CustomsCode.Trim
            End If
            If accObj.Analytic1 Then
                analytic1CR = AnalyticGroup1.Trim
            End If
            If accObj.Analytic2 Then
                analytic2CR = AnalyticGroup2.Trim
            End If
        End If
        accObj = BOS.Cache.Accounts().GetAccountByCode(CustomsDutySyntAcc.Trim, False)
        If accObj IsNot Nothing Then
            If accObj.Ident Then
                partDB = CustomsCode.Trim
            End If
            If accObj.Analytic1 Then
                analytic1DB = AnalyticGroup1.Trim
            End If
            If accObj.Analytic2 Then
                analytic2DB = AnalyticGroup2.Trim
            End If
        End If
        ' Holds the CrVATSyntAcc account; its flags fill the credit side of every VAT entry built
        ' here.
        Dim vatDbAccObj = BOS.Cache.Accounts().GetAccountByCode(CrVATSyntAcc.Trim, False)
        Using command As New SqlCommand()
            command.Connection = BOS.Connection()
            ' Joining the chart of accounts supplies the analytic flags of each MTHI debit
            ' account. Rows come in fTRANS order.
            command.CommandText = " SELECT H.fACC, H.fCOSTSUMM, H.fCOSTVATSUMM, C.fANALYTIC1, C.fANALYTIC2, H.fROWID  FROM MTHI AS H  INNER JOIN CHARTOFACC AS C          ON H.fACC = C.fACC  WHERE H.fBASE = @ISN  ORDER BY H.fTRANS "
            command.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            Using reader As SqlDataReader = command.ExecuteReader()
                With reader
                    Dim fSyntAccColumn As Integer = .GetOrdinal("fACC")
                    Dim fCostSummColumn As Integer = .GetOrdinal("fCOSTSUMM")
                    Dim fCostVATSummColumn As Integer = .GetOrdinal("fCOSTVATSUMM")
                    Dim fAnalytic1Column As Integer = .GetOrdinal("fANALYTIC1")
                    Dim fAnalytic2Column As Integer = .GetOrdinal("fANALYTIC2")
                    Dim fRowIDColumn As Integer = .GetOrdinal("fROWID")
                    Dim currSumm As Decimal
                    Dim currVATSumm As Decimal
                    Dim tmpMTImportDeclMTHIRow As MTImportDeclarationSpecificationRow
                    Dim vatToCost As Decimal
                    Dim vatToCostRatio As Decimal

                    Do While .Read()
                        syntAcc = .GetString(fSyntAccColumn)
                        analytic1Code = If(.GetBoolean(fAnalytic1Column), AnalyticGroup1.Trim, "")
                        analytic2Code = If(.GetBoolean(fAnalytic2Column), AnalyticGroup2.Trim, "")
                        currSumm = .GetDecimal(fCostSummColumn)
                        currVATSumm = 0
                        currRowID = .GetInt32(fRowIDColumn)
                        ' Row IDs from 15000 up are the fee shares that Store wrote with that
                        ' offset; all other rows are duty or VAT postings.
                        If currRowID >= 15000 Then
                            allSummsCustomsFee += currSumm
                        Else
                            ' When VAT is in cost, a positive MTHI cost is split by taking the
                            ' row's VAT out. A negative cost is split in the row's duty-to-VAT
                            ' proportion. Example: duty 100, VAT 20, cost -60 gives ratio 120/60 =
                            ' 2, so duty -50 and VAT -10. A row with no matching specification row
                            ' or no VAT keeps its whole cost as duty.
                            If IncludeVATInCost Then
                                tmpMTImportDeclMTHIRow = MTList.Find(Function(p) p.RowID = currRowID)
                                If tmpMTImportDeclMTHIRow IsNot Nothing Then
                                    If tmpMTImportDeclMTHIRow.VATSumma > 0 Then
                                        If currSumm > 0 Then
                                            currVATSumm = tmpMTImportDeclMTHIRow.VATSumma
                                            currSumm -= tmpMTImportDeclMTHIRow.VATSumma
                                        ElseIf currSumm < 0 Then
                                            vatToCost = tmpMTImportDeclMTHIRow.VATSumma + tmpMTImportDeclMTHIRow.CustomsDuty
                                            vatToCostRatio = (vatToCost / (-currSumm)).RoundAs(4)
                                            currVATSumm = currSumm
                                            currSumm = -(tmpMTImportDeclMTHIRow.CustomsDuty / vatToCostRatio).RoundAs(2)
                                            currVATSumm -= currSumm
                                        End If

                                    End If
                                End If
                            ElseIf currSumm < 0 Then
                                currVATSumm = -.GetDecimal(fCostVATSummColumn)
                            End If
                            allSummsCustomsDuty += currSumm
                            allSumsVAT += currVATSumm
                        End If
                        ' Zero amounts produce no entry. The credit account and the default
                        ' comment depend on whether the row is a fee share or a duty posting.
                        If currSumm <> 0 Then
                            res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = syntAcc, .PartCodeDb = "", .Analytic1CodeDb = analytic1Code, .Analytic2CodeDb = analytic2Code, .CurrCodeDb = BOS.NCC,
                           .SyntAccountCodeCr = If(currRowID >= 15000, CustomsFeeSyntAcc, CustomsDutySyntAcc), .PartCodeCr = If(currRowID >= 15000, partCR, partDB), .Analytic1CodeCr = If(currRowID >= 15000, analytic1CR, analytic1DB), .Analytic2CodeCr = If(currRowID >= 15000, analytic2CR, analytic2DB), .CurrCodeCr = BOS.NCC,
                           .SummNCC = currSumm, .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), If(currRowID >= 15000, Resources.Resources.CustomsFee, Resources.Resources.CustomsDuty), Me.Comment), .Op = "M", .IsSystemGenerated = True})
                        End If
                        If currVATSumm <> 0 Then
                            res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = syntAcc, .PartCodeDb = "", .Analytic1CodeDb = analytic1Code, .Analytic2CodeDb = analytic2Code, .CurrCodeDb = BOS.NCC,
                           .SyntAccountCodeCr = CrVATSyntAcc.Trim, .PartCodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Ident, CustomsCode.Trim, ""), .Analytic1CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic1, AnalyticGroup1.Trim, ""), .Analytic2CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic2, AnalyticGroup2.Trim, ""), .CurrCodeCr = BOS.NCC,
                           .SummNCC = currVATSumm, .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), QuataVik.Core.Resources.OptionsVAT, Me.Comment), .Op = "M", .IsSystemGenerated = True})
                        End If

                    Loop
                End With
            End Using
        End Using
        ' Entries built from MTHI rows are compacted before the balancing entries are appended, so
        ' those are not merged with them.
        CompactEntries(res)
        ' If the rows' total duty differs from the duty found in MTHI rows, the difference is
        ' credited to the duty account with a blank debit. Example: rows total 150 and MTHI holds
        ' 120, so 30 is added.
        Dim allSummsCustomsDutyRem As Decimal = 0
        Dim allSumsVATRem As Decimal = 0
        For Each row In MTList
            allSummsCustomsDutyRem += row.CustomsDuty
        Next
        If allSummsCustomsDutyRem <> allSummsCustomsDuty Then
            res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = "", .PartCodeDb = "", .Analytic1CodeDb = "", .Analytic2CodeDb = "", .CurrCodeDb = BOS.NCC,
                                                                .SyntAccountCodeCr = CustomsDutySyntAcc.Trim, .PartCodeCr = partDB, .Analytic1CodeCr = analytic1DB, .Analytic2CodeCr = analytic2DB, .CurrCodeCr = BOS.NCC,
                                                                .SummNCC = (allSummsCustomsDutyRem - allSummsCustomsDuty), .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), Resources.Resources.CustomsDuty, Me.Comment), .Op = "M", .IsSystemGenerated = True})
        End If

        For Each row In MTList
            allSumsVATRem += row.VATSumma
        Next
        ' With VAT in cost, only the gap between the rows' VAT and the VAT split out of MTHI rows
        ' is credited. Without it, that gap is posted from DbVATSyntAcc to CrVATSyntAcc when the
        ' rows carry VAT, and the MTHI VAT is credited with a blank debit. Example: rows 200 and
        ' MTHI 0 give one 200 entry between the two VAT accounts.
        If IncludeVATInCost Then
            If allSumsVATRem <> allSumsVAT Then
                res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = "", .PartCodeDb = "", .Analytic1CodeDb = "", .Analytic2CodeDb = "", .CurrCodeDb = BOS.NCC,
                                                                .SyntAccountCodeCr = CrVATSyntAcc.Trim, .PartCodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Ident, CustomsCode.Trim, ""), .Analytic1CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic1, AnalyticGroup1.Trim, ""), .Analytic2CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic2, AnalyticGroup2.Trim, ""), .CurrCodeCr = BOS.NCC,
                                                                .SummNCC = (allSumsVATRem - allSumsVAT), .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), QuataVik.Core.Resources.OptionsVAT, Me.Comment), .Op = "M", .IsSystemGenerated = True})
            End If
        Else
            If allSumsVATRem > 0 Then
                accObj = BOS.Cache.Accounts().GetAccountByCode(DbVATSyntAcc.Trim, False)
                res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = DbVATSyntAcc.Trim, .PartCodeDb = If(accObj IsNot Nothing AndAlso accObj.Ident, CustomsCode.Trim, ""), .Analytic1CodeDb = If(accObj IsNot Nothing AndAlso accObj.Analytic1, AnalyticGroup1.Trim, ""), .Analytic2CodeDb = If(accObj IsNot Nothing AndAlso accObj.Analytic2, AnalyticGroup2.Trim, ""), .CurrCodeDb = BOS.NCC,
                                                                    .SyntAccountCodeCr = CrVATSyntAcc.Trim, .PartCodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Ident, CustomsCode.Trim, ""), .Analytic1CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic1, AnalyticGroup1.Trim, ""), .Analytic2CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic2, AnalyticGroup2.Trim, ""), .CurrCodeCr = BOS.NCC,
                                                                    .SummNCC = (allSumsVATRem - allSumsVAT), .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), QuataVik.Core.Resources.OptionsVAT, Me.Comment), .Op = "M", .IsSystemGenerated = True})
            End If
            If allSumsVAT > 0 Then
                res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = "", .PartCodeDb = "", .Analytic1CodeDb = "", .Analytic2CodeDb = "", .CurrCodeDb = BOS.NCC,
                                                                .SyntAccountCodeCr = CrVATSyntAcc.Trim, .PartCodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Ident, CustomsCode.Trim, ""), .Analytic1CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic1, AnalyticGroup1.Trim, ""), .Analytic2CodeCr = If(vatDbAccObj IsNot Nothing AndAlso vatDbAccObj.Analytic2, AnalyticGroup2.Trim, ""), .CurrCodeCr = BOS.NCC,
                                                                .SummNCC = allSumsVAT, .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), QuataVik.Core.Resources.OptionsVAT, Me.Comment), .Op = "M", .IsSystemGenerated = True})
            End If
        End If
        ' Any part of CustomsFee not covered by fee-share MTHI rows is credited to the fee account
        ' with a blank debit.
        If (CustomsFee - allSummsCustomsFee) <> 0 Then
            res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = "", .PartCodeDb = "", .Analytic1CodeDb = "", .Analytic2CodeDb = "", .CurrCodeDb = BOS.NCC,
                                                                .SyntAccountCodeCr = CustomsFeeSyntAcc.Trim, .PartCodeCr = partCR, .Analytic1CodeCr = analytic1CR, .Analytic2CodeCr = analytic2CR, .CurrCodeCr = BOS.NCC,
                                                                .SummNCC = (CustomsFee - allSummsCustomsFee), .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), Resources.Resources.CustomsFee, Me.Comment), .Op = "M", .IsSystemGenerated = True})
        End If


        ' A positive total of customs values is posted once, from the off-balance correspondent
        ' account in the parameters to CustomsValueSyntAcc. Each side's party and analytics follow
        ' its own account's flags.
        Dim allSummsCustomsValue As Decimal = 0
        For Each summRow As MTImportDeclarationSummsRow In SummsList
            allSummsCustomsValue += summRow.TotalCustomsValue
        Next
        If allSummsCustomsValue > 0 Then
            Dim offBalanceCorAcc = BOS.Params.OffBalanceCorAcc.Trim
            accObj = BOS.Cache.Accounts().GetAccountByCode(offBalanceCorAcc, False)
            Dim customsValueAcc = BOS.Cache.Accounts().GetAccountByCode(CustomsValueSyntAcc.Trim, False)

            res.Add(New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = offBalanceCorAcc, .PartCodeDb = "", .Analytic1CodeDb = If(accObj IsNot Nothing AndAlso accObj.Analytic1, AnalyticGroup1.Trim, ""), .Analytic2CodeDb = If(accObj IsNot Nothing AndAlso accObj.Analytic2, AnalyticGroup2.Trim, ""), .CurrCodeDb = BOS.NCC,
                                                                .SyntAccountCodeCr = CustomsValueSyntAcc.Trim, .PartCodeCr = If(customsValueAcc IsNot Nothing AndAlso customsValueAcc.Ident, CustomsCode.Trim, ""), .Analytic1CodeCr = If(customsValueAcc IsNot Nothing AndAlso customsValueAcc.Analytic1, AnalyticGroup1.Trim, ""), .Analytic2CodeCr = If(customsValueAcc IsNot Nothing AndAlso customsValueAcc.Analytic2, AnalyticGroup2.Trim, ""), .CurrCodeCr = BOS.NCC,
                                                                .SummNCC = allSummsCustomsValue, .SummCurr = .SummNCC, .Comment = If(String.IsNullOrWhiteSpace(Me.Comment), Resources.Resources.CustomsValue, Me.Comment), .Op = "M", .IsSystemGenerated = True})
        End If

        Return res
    End Function

#End Region

#Region "IDocumentGridRow"

    ''' <summary>
    ''' Grid row for one imported material line. BaseISN and BaseRowID tie it to a base income
    ''' document row. RowID keys its MTHI rows, with RowID + 15000 used for its fee share. Several
    ''' setters call ResetForceValidationBit for their column only when the value actually changes.
    ''' </summary>
    Public Class MTImportDeclarationSpecificationRow
        Inherits DocumentGridRow

#Region "IDocumentGridRowColumns"
        Private _RowNum As Int16
        <DocumentGridColumn("RowNum")>
        Public Property RowNum() As Int16
            Get
                RowNum = _RowNum
            End Get
            Set(ByVal Value As Int16)
                _RowNum = Value
            End Set
        End Property
        Private _mtCode As String
        <DocumentGridColumn("MTCode")>
        Public Property MTCode() As String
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
        ''' Holds -1 until a material ID is read from the database or resolved from MTCode in Store.
        ''' </summary>
        Private _MTID As Integer = -1
        <DocumentGridColumn("MTID")>
        Public Property MTID() As Integer
            Get
                Return _MTID
            End Get
            Set(ByVal value As Integer)
                _MTID = value
            End Set
        End Property

        Private _CNFEACode As String = ""
        <DocumentGridColumn("CNFEACode")>
        Public Property CNFEACode() As String
            Get
                Return _CNFEACode
            End Get
            Set(ByVal value As String)
                _CNFEACode = value
            End Set
        End Property

        Private _quantity As Decimal
        <DocumentGridColumn("Quantity")>
        Public Property Quantity() As Decimal
            Get
                Return _quantity
            End Get
            Set(ByVal value As Decimal)
                If _quantity <> value Then
                    ResetForceValidationBit("Quantity")
                    _quantity = value
                End If
            End Set
        End Property
        Private _Summa As Decimal
        <DocumentGridColumn("Summa")>
        Public Property Summa() As Decimal
            Get
                Return _Summa
            End Get
            Set(ByVal value As Decimal)
                _Summa = value
            End Set
        End Property
        Private _customsDuty As Decimal
        <DocumentGridColumn("CustomsDuty")>
        Public Property CustomsDuty() As Decimal
            Get
                Return _customsDuty
            End Get
            Set(ByVal value As Decimal)
                If _customsDuty <> value Then
                    ResetForceValidationBit("CustomsDuty")
                    _customsDuty = value
                End If
            End Set
        End Property
        Private _vatSumma As Decimal
        <DocumentGridColumn("VATSumma")>
        Public Property VATSumma() As Decimal
            Get
                Return _vatSumma
            End Get
            Set(ByVal value As Decimal)
                If _vatSumma <> value Then
                    ResetForceValidationBit("VATSumma")
                    _vatSumma = value
                End If
            End Set
        End Property
        Private _syntAcc As String = String.Empty
        <DocumentGridColumn("SyntAcc")>
        Public Property SyntAcc() As String
            Get
                Return _syntAcc
            End Get
            Set(ByVal value As String)
                If _syntAcc <> value Then
                    ResetForceValidationBit("SyntAcc")
                    _syntAcc = value
                End If
            End Set
        End Property
        Private _BaseISN As Guid
        <DocumentGridColumn("BaseISN")>
        Public Property BaseISN() As Guid
            Get
                Return _BaseISN
            End Get
            Set(ByVal Value As Guid)
                _BaseISN = Value
            End Set
        End Property
        Private _BaseRowID As Integer
        <DocumentGridColumn("BaseRowID")>
        Public Property BaseRowID() As Integer
            Get
                Return _BaseRowID
            End Get
            Set(ByVal Value As Integer)
                _BaseRowID = Value
            End Set
        End Property
        Private _IncomeDate As Date
        <DocumentGridColumn("IncomeDate")>
        Public Property IncomeDate() As Date
            Get
                Return _IncomeDate
            End Get
            Set(ByVal Value As Date)
                _IncomeDate = Value
            End Set
        End Property
        Private _IncomeDoc As String = ""
        <DocumentGridColumn("IncomeDoc")>
        Public Property IncomeDoc() As String
            Get
                Return _IncomeDoc
            End Get
            Set(ByVal Value As String)
                _IncomeDoc = Value
            End Set
        End Property
        Private _IncomeStorage As String = ""
        <DocumentGridColumn("IncomeStorage")>
        Public Property IncomeStorage() As String
            Get
                Return _IncomeStorage
            End Get
            Set(ByVal Value As String)
                _IncomeStorage = Value
            End Set
        End Property
        ''' <summary>
        ''' Looked up by GenerateSystemEntries to split MTHI costs. It must stay below 15000 for the
        ''' fee-share offset to stay distinguishable.
        ''' </summary>
        Private _RowID As Integer
        <DocumentGridColumn("RowId")>
        Public Property RowID() As Integer
            Get
                Return _RowID
            End Get
            Set(ByVal Value As Integer)
                _RowID = Value
            End Set
        End Property

        Private _MTName As String = ""

        Public Property MTName() As String
            Get
                Return _MTName
            End Get
            Set(ByVal Value As String)
                _MTName = Value
            End Set
        End Property


        Private _UnitBrief As String = ""

        Public Property UnitBrief() As String
            Get
                Return _UnitBrief
            End Get

            Set(ByVal Value As String)
                _UnitBrief = Value
            End Set
        End Property

        Private _UnitFraction As Boolean = False

        Public Property UnitFraction() As Boolean
            Get
                Return _UnitFraction
            End Get

            Set(ByVal Value As Boolean)
                _UnitFraction = Value
            End Set
        End Property


        ''' <summary>
        ''' Register validators.
        ''' </summary>
        Shared Sub New()
            ' The following validators validate this row only.
            RegisterPropertyValidators(GetType(MTImportDeclarationSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {{"MTCode", AddressOf ValidateCode}, {"Quantity", AddressOf ValidateQuantity}, {"CustomsDuty", AddressOf ValidateCustomsDuty}, {"VATSumma", AddressOf ValidateVATSumma}, {"SyntAcc", AddressOf ValidateSyntAcc}})
        End Sub

        ''' <summary>
        ''' The owning document is passed in so that validators can reach its server and
        ''' CheckDBCacheRelevance through PO.
        ''' </summary>
        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' Validates <see cref="MTCode" />.
        ''' </summary>
        Private Shared Sub ValidateCode(ByVal row As MTImportDeclarationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' The material lookup runs only when the empty-code check did not already raise a
            ' critical error.
            PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub


        ''' <summary>
        ''' Validates <see cref="Quantity" />.
        ''' </summary>
        Private Shared Sub ValidateQuantity(ByVal row As MTImportDeclarationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' Quantity must be positive, and it must be whole unless the unit allows fractions.
            ' For example, 2.5 fails because Fix gives 2. UnitFraction comes from the database on
            ' Load and is refreshed from the material's unit in Store.
            PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        ''' <summary>
        ''' Validates <see cref="CustomsDuty" />.
        ''' </summary>
        Private Shared Sub ValidateCustomsDuty(ByVal row As MTImportDeclarationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' Zero duty is accepted; only negative values are rejected.
            PropertyValidators.NonNegativeValidate(row.CustomsDuty, info, Resources.Resources.CustomsDuty)
        End Sub

        ''' <summary>
        ''' Validates <see cref="VATSumma" />.
        ''' </summary>
        Private Shared Sub ValidateVATSumma(ByVal row As MTImportDeclarationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.VATSumma, info, QuataVik.Core.Resources.SummaVAT)
        End Sub


        ''' <summary>
        ''' Validates <see cref="SyntAcc" />.
        ''' </summary>
        Private Shared Sub ValidateSyntAcc(ByVal row As MTImportDeclarationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' The row account is optional; a filled-in value must be a leaf account.
            If Not String.IsNullOrWhiteSpace(row.SyntAcc) Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Totals for one code. Code comparisons elsewhere always trim both sides, so trailing spaces
    ''' do not break the match with specification rows.
    ''' </summary>
    Public Class MTImportDeclarationSummsRow
        Private _CNFEACode As String = ""

        Public Property CNFEACode() As String
            Get
                CNFEACode = _CNFEACode
            End Get
            Set
                _CNFEACode = Value
            End Set
        End Property
        Private _TotalCustomsValue As Decimal = 0

        Public Property TotalCustomsValue() As Decimal
            Get
                TotalCustomsValue = _TotalCustomsValue
            End Get
            Set
                _TotalCustomsValue = Value
            End Set
        End Property
        Private _TotalCustomsDutyPercent As Decimal = 0

        Public Property TotalCustomsDutyPercent() As Decimal
            Get
                TotalCustomsDutyPercent = _TotalCustomsDutyPercent
            End Get
            Set
                _TotalCustomsDutyPercent = Value
            End Set
        End Property
        Private _TotalVATPercent As Decimal = 0

        Public Property TotalVATPercent() As Decimal
            Get
                TotalVATPercent = _TotalVATPercent
            End Get
            Set
                _TotalVATPercent = Value
            End Set
        End Property

    End Class

#End Region

End Class

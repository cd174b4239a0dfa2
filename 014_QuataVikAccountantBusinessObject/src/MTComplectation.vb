' Holds a complectation document that assembles one complect material from a list of material and
' service rows. Material rows are expensed from StorageExpense through MTEngine, and their costs
' plus the service amounts become the cost of a new complect party received into StorageIncome.
' Load reads the specification and the selected expense parties; Store runs validation, entries,
' transactions, the draft party list and the specification table in a fixed order. The selected
' party list is shared by Load, StoreDataToTable, StoreDraftList, Clone and GenerateSystemEntries.
' GenerateSystemEntries posts every expensed party and service to the transit account, then moves
' the total to the complect account.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Directories

Public Class MTComplectation
    Inherits Document

#Region "Properties"
    ''' <summary>
    ''' Parties chosen for material rows, matched to specification rows by their grid row. It is
    ''' restored from the posted spec list or the draft list, and handed to MTEngine before
    ''' expensing.
    ''' </summary>
    Public MTExpDocSelectedPartiesList As List(Of MTEngine.PartyRow)
    ''' <summary>
    ''' Persisted in the body. In convert mode ParseBody sets it to the number of parsed rows.
    ''' </summary>
    Public Property MaxRowId As Integer
    Public Property StorageExpense As String = String.Empty
    Public Property StorageIncome As String = String.Empty
    ''' <summary>
    ''' Code of the material being assembled. MTID is resolved from it by
    ''' GettingIdentifiersFromCodes, and no material row may use the same code.
    ''' </summary>
    Public Property MTComplectCode As String = String.Empty
    ''' <summary>
    ''' Number of complect units produced. StoreDataToTable divides the total cost by it to get the
    ''' unit cost.
    ''' </summary>
    Public Property Quantity As Decimal
    ''' <summary>
    ''' Leaf account debited by the final complect entry.
    ''' </summary>
    Public Property ComplectSyntAcc As String = String.Empty
    ''' <summary>
    ''' Optional leaf account. Parties and services are posted to it before the total is moved to
    ''' the complect account.
    ''' </summary>
    Public Property TransitSyntAcc As String = String.Empty
    Public Property ComplectPartsList As List(Of MTComplectationSpecificationRow)

    ''' <summary>
    ''' One specification row. ItemType "1" is treated as a material and any other value as a
    ''' service by the validators, Load and Store.
    ''' </summary>
    Public Class MTComplectationSpecificationRow
        Inherits DocumentGridRow

        Private _itemType As String = String.Empty
        <DocumentGridColumnAttribute("Type")>
        Public Property ItemType() As String
            Get
                Return _itemType
            End Get
            Set(ByVal value As String)
                ' The validation bit is reset only when the value really changes, so assigning the
                ' same value keeps the current validation state.
                If _itemType <> value Then
                    ResetForceValidationBit("ItemType")
                    _itemType = value
                End If
            End Set
        End Property

        Private _itemCode As String = String.Empty
        <DocumentGridColumnAttribute("Code")>
        Public Property ItemCode() As String
            Get
                Return _itemCode
            End Get
            Set(ByVal value As String)
                If _itemCode <> value Then
                    ResetForceValidationBit("ItemCode")
                    _itemCode = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Starts at -1. ValidationComplectParts resolves it from ItemCode before the row is
        ''' stored.
        ''' </summary>
        <DocumentGridColumnAttribute("ItemID")>
        Public Property ItemID() As Integer = -1

        <DocumentGridColumnAttribute("RowNum")>
        Public Property RowNum() As Int16

        Private _quantity As Decimal = 0
        <DocumentGridColumnAttribute("QTY")>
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

        <DocumentGridColumnAttribute("Summa")>
        Public Property Summa() As Decimal
        <DocumentGridColumnAttribute("Expense")>
        Public Property ExpenseMethod() As String = String.Empty

        Private _syntAcc As String = String.Empty
        <DocumentGridColumnAttribute("Acc")>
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

        ''' <summary>
        ''' Holds Core.Resources.PartySelected or AutoSelection for materials and is empty for
        ''' services. It is stored as a bit that is true only for a non-blank value other than
        ''' AutoSelection.
        ''' </summary>
        <DocumentGridColumnAttribute("PartyMethod")>
        Public Property PartyMethod As String
        ''' <summary>
        ''' Stable row key used to match parties to this row. RowNum is only the display order and
        ''' is renumbered on store.
        ''' </summary>
        <DocumentGridColumnAttribute("RowId")>
        Public Property RowID As Integer
        Public Property MTCode As String = String.Empty
        Public Property MTID As Integer = -1
        Public Property ServCode As String = String.Empty
        Public Property ServID As Integer = -1
        ''' <summary>
        ''' True when the item's unit allows fractional quantities. ValidateQuantity rejects
        ''' fractions when it is false.
        ''' </summary>
        Public Property UnitFraction As Boolean = False
        Public Property ItemName As String = String.Empty
        Public Property UnitBrief As String = String.Empty

        ''' <summary>
        ''' Registers the per-property validators once for the row type. The grid and
        ''' DocumentGridRow.ValidateList look them up by the property names used in the setters.
        ''' </summary>
        Shared Sub New()
            DocumentGridRow.RegisterPropertyValidators(GetType(MTComplectationSpecificationRow), True,
                New Dictionary(Of String, Action(Of DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From {
                    {"ItemType", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateItemType(DirectCast(row, MTComplectationSpecificationRow), info)},
                    {"ItemCode", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateItemCode(DirectCast(row, MTComplectationSpecificationRow), info)},
                    {"Quantity", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateQuantity(DirectCast(row, MTComplectationSpecificationRow), info)},
                    {"SyntAcc", Sub(row As DocumentGridRow, info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo) ValidateSyntAcc(DirectCast(row, MTComplectationSpecificationRow), info)}
                })
        End Sub

        Public Sub New(po As PersistableObject)
            MyBase.New(po)
        End Sub

        Private Shared Sub ValidateItemType(ByVal row As MTComplectationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.ItemType, info, Core.Resources.TypeWord)
        End Sub

        ''' <summary>
        ''' The directory lookup runs only when the code is non-empty. A critical empty-code error
        ''' is left as it is, without a second message.
        ''' </summary>
        Private Shared Sub ValidateItemCode(ByVal row As MTComplectationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.ItemCode, info, Core.Resources.Code)
            If info.ErrorType <> DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then
                If row.ItemType = "1" Then
                    PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.ItemCode, info, row.PO.CheckDBCacheRelevance)
                Else
                    PropertyValidator.ValidateService(row.PO.BOSBase, row.ItemCode, info, row.PO.CheckDBCacheRelevance)
                End If
            End If
        End Sub

        ''' <summary>
        ''' A fractional quantity is critical when the unit has no fractions. For example, 2.5 gives
        ''' Fix = 2, which differs from 2.5, so the row fails; 3.0 passes.
        ''' </summary>
        Private Shared Sub ValidateQuantity(ByVal row As MTComplectationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Quantity, info, Core.Resources.Quantity)
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                If row.ItemType = "1" Then
                    info.ErrorText = String.Format(Resources.MTQntUnitHavntFractionalPart, row.ItemCode)
                Else
                    info.ErrorText = String.Format(Resources.ServiceQntUnitHavntFractionalPart, row.ItemCode)
                End If
            End If
        End Sub

        Private Shared Sub ValidateSyntAcc(ByVal row As MTComplectationSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' The account is optional on a row. When it is given, it must be a leaf account.
            If Not String.IsNullOrWhiteSpace(row.SyntAcc) Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

    End Class
#End Region

#Region "Constructor"
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' StateNewOrDraftOrDeleted is computed after Load, so it reflects the stored status. Posted
    ''' documents get their material, service and account caches refreshed here, because their
    ''' validators skip the relevance check.
    ''' </summary>
    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos, True, "")
        MTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        ComplectPartsList = New List(Of MTComplectationSpecificationRow)
        If isn <> Guid.Empty Then Load(isn)
        StateNewOrDraftOrDeleted = Not StoredInDb OrElse IsDraftOrDeleted
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            bos.Cache.Materials().ReloadIfNecessary()
            bos.Cache.Services().ReloadIfNecessary()
            bos.Cache.Accounts().ReloadIfNecessary()
        End If
    End Sub

    Protected Overrides Function GetExtensionDefinition() As Core.MetaData.DocumentExtensionDefinition
        Return BOS.MetaDataInfo.GetDocumentExtensionDefinition("MTComplectation")
    End Function
#End Region

#Region "Parse & Fill Body"
    ''' <summary>
    ''' Writes the header fields after the common ones. ParseBody reads them back under the same
    ''' keys.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As Core.DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        With bodyWriter
            .WriteString("StorageExpense", StorageExpense)
            .WriteString("StorageIncome", StorageIncome)
            .WriteDecimal("Qty", Quantity)
            .WriteString("ComplectAcc", ComplectSyntAcc)
            .WriteString("TransitAcc", TransitSyntAcc)
            .WriteInteger("MaxRowId", MaxRowId)
        End With
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As Core.DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            StorageExpense = .GetString("StorageExpense")
            StorageIncome = .GetString("StorageIncome")
            Quantity = .GetDecimal("Qty")
            ComplectSyntAcc = .GetString("ComplectAcc")
            TransitSyntAcc = .GetString("TransitAcc")
            MaxRowId = .GetInteger("MaxRowId")
            ' Convert mode also reads the complect code and the specification list from the body,
            ' normalises item types and numbers rows from zero.
            If BOS.ConvertMode Then
                MTComplectCode = .GetString("MTComplect")
                GettingIdentifiersFromCodes()
                ComplectPartsList = .GetList(Of MTComplectationSpecificationRow)("MTLIST", Function() New MTComplectationSpecificationRow(Me))
                Dim count As Int16 = 0
                For Each row In ComplectPartsList
                    ' A blank or "1" type becomes material "1"; any other value becomes service
                    ' "2".
                    If String.IsNullOrWhiteSpace(row.ItemType) OrElse row.ItemType = "1" Then
                        row.ItemType = "1"
                    Else
                        row.ItemType = "2"
                    End If
                    row.RowNum = count
                    row.RowID = count
                    count += 1
                    ' After the last row, MaxRowId equals the row count. With three rows, RowNum
                    ' and RowID become 0, 1 and 2, and MaxRowId becomes 3. An empty list leaves
                    ' the parsed MaxRowId.
                    If count = ComplectPartsList.Count Then MaxRowId = count
                Next
            End If
        End With
    End Sub
#End Region

    Protected Overrides Sub GettingCodesFromIdentifiers()
        MTComplectCode = GetMaterialCodeFromMaterialID(BOS, MTID)
    End Sub

    Protected Overrides Sub GettingIdentifiersFromCodes()
        MTID = GetMaterialIDFromMaterialCode(BOS, MTComplectCode)
    End Sub

    ''' <summary>
    ''' Restores the party selection first, because the draft amounts computed below depend on it.
    ''' The specification is queried only when the list is still empty.
    ''' </summary>
    Public Overrides Sub Load(isn As Guid)
        MyBase.Load(isn)
        ' Posted documents read the stored expense parties and drafts read the draft list. Deleted
        ' documents keep the empty list made by the constructor.
        If Not BOS.ConvertMode Then
            If Not IsDraftOrDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDocSpecList(isn)
            ElseIf Not IsDeleted Then
                MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(isn)
            End If
        End If

        If ComplectPartsList.Count = 0 Then
            Dim row As MTComplectationSpecificationRow
            ' Draft parties are refreshed against the current expense storage, since a draft has
            ' no posted transactions that fix their data.
            If IsDraft Then
                For Each party As MTEngine.PartyRow In MTExpDocSelectedPartiesList
                    BOS.CS.RefreshPartyData(party, StorageExpense)
                Next
            End If
            Using command As New SqlCommand
                command.Connection = BOS.Connection
                ' Each list row is left-joined to both materials and services by ID. The CASE
                ' columns pick the code, caption and unit brief by item type, so an ID present in
                ' both directories still yields the right item. IsNull turns missing joins into ""
                ' or 0.
                command.CommandText = " WITH         MT (fMTID, fMTCODE, fBRIEF, fFRACTION, fCAPTION, MTEXPMETHOD) " _
                                   & " AS (SELECT fMTID, fMTCODE, fBRIEF, fFRACTION           , MATERIALS.fCAPTION, MATERIALS.fEXPMETHOD " _
                                   & "     FROM MATERIALS " _
                                   & "        INNER JOIN QNTUNIT                ON (fCODE = fUNIT) " _
                                   & "    ) " _
                                   & " ,       SERV (fSERVID, fSERVCODE, fBRIEF, fFRACTION, fCAPTION) " _
                                   & " AS (SELECT fSERVID, fSERVCODE, fBRIEF, fFRACTION, SERVICES.fCAPTION " _
                                   & "     FROM SERVICES " _
                                   & "       INNER JOIN QNTUNIT                ON (fCODE = fUNIT) " _
                                   & "    ) " _
                                   & " SELECT " _
                                   & "  LIST.fITEMTYPE, LIST.fITEMID , LIST.fQUANTITY, LIST.fSUMMA , LIST.fACC , LIST.fEXPMETHOD " _
                                   & ", LIST.fROWNUM , LIST.fROWID , LIST.fPARTYMETHOD , IsNull(  MT.fFRACTION, 0) AS fMTUNITFRACTION, " _
                                   & "IsNull(MT.MTEXPMETHOD, '') AS MTEXPMETHOD , IsNull(SERV.fFRACTION, 0) AS fSERVUNITFRACTION , " _
                                   & "fMTCODE      = (CASE WHEN fITEMTYPE = @MaterialType                         THEN IsNull(MT.fMTCODE, '') ELSE ''                   END) , " _
                                   & "fSERVCODE    = (CASE WHEN fITEMTYPE = @ServiceType                         THEN IsNull(SERV.fSERVCODE, '') ELSE ''                   END) , " _
                                   & "fMTCAPTION   = (CASE WHEN fITEMTYPE = @MaterialType                         THEN IsNull(MT.fCAPTION, '') ELSE ''                   END) , " _
                                   & "fSERVCAPTION = (CASE WHEN fITEMTYPE = @ServiceType                         THEN IsNull(SERV.fCAPTION, '') ELSE ''                   END) , " _
                                   & "fMTBRIEF     = (CASE WHEN fITEMTYPE = @MaterialType                         THEN IsNull(MT.fBRIEF, '') ELSE ''                   END) , " _
                                   & "fSERVBRIEF   = (CASE WHEN fITEMTYPE = @ServiceType                         THEN IsNull(SERV.fBRIEF, '') ELSE ''                   END) " _
                                   & " FROM MTCOMPLECTATIONLIST AS LIST " _
                                   & "   LEFT OUTER JOIN MT                 ON (LIST.fITEMID = MT.fMTID) " _
                                   & "   LEFT OUTER JOIN SERV                 ON (LIST.fITEMID = SERV.fSERVID) " _
                                   & " WHERE fISN = @ISN " _
                                   & " ORDER BY fROWNUM "
                With command.Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
                    .Add("@MaterialType", SqlDbType.Char, 1).Value = "1"
                    .Add("@ServiceType", SqlDbType.Char, 1).Value = "2"
                End With
                Using reader = command.ExecuteReader
                    With reader
                        Dim itemTypeIndex = .GetOrdinal("fITEMTYPE")
                        Dim itemIDIndex = .GetOrdinal("fITEMID")
                        Dim quantityIndex = .GetOrdinal("fQUANTITY")
                        Dim summaIndex = .GetOrdinal("fSUMMA")
                        Dim accIndex = .GetOrdinal("fACC")
                        Dim expMethodIndex = .GetOrdinal("fEXPMETHOD")
                        Dim expMtMethodIndex = .GetOrdinal("MTEXPMETHOD")
                        Dim rowIdIndex = .GetOrdinal("fROWID")
                        Dim rowNumIndex = .GetOrdinal("fROWNUM")
                        Dim partyMethodIndex = .GetOrdinal("fPARTYMETHOD")
                        Dim codeIndex = .GetOrdinal("fMTCODE")
                        Dim mtCaptionIndex = .GetOrdinal("fMTCAPTION")
                        Dim mtBriefIndex = .GetOrdinal("fMTBRIEF")
                        Dim mtUnitFractionIndex = .GetOrdinal("fMTUNITFRACTION")
                        Dim codeServIndex = .GetOrdinal("fSERVCODE")
                        Dim servCaptionIndex = .GetOrdinal("fSERVCAPTION")
                        Dim servBriefIndex = .GetOrdinal("fSERVBRIEF")
                        Dim servUnitFractionIndex = .GetOrdinal("fSERVUNITFRACTION")

                        While .Read
                            row = New MTComplectationSpecificationRow(Me)
                            row.ItemType = .GetString(itemTypeIndex)
                            row.ItemID = .GetInt32(itemIDIndex)
                            row.RowNum = .GetInt16(rowNumIndex)
                            row.Quantity = .GetDecimal(quantityIndex)
                            row.SyntAcc = .GetString(accIndex)
                            row.RowID = .GetInt32(rowIdIndex)
                            ' Material rows copy their code and ID into both the generic and the
                            ' material fields, so the grid and the engine read the same values.
                            If row.ItemType = "1" Then
                                row.MTCode = .GetString(codeIndex)
                                row.ItemCode = row.MTCode
                                row.MTID = row.ItemID
                                row.PartyMethod = If(.GetBoolean(partyMethodIndex), Core.Resources.PartySelected, Core.Resources.AutoSelection)
                                ' Deleted documents have no party selection, so their rows fall
                                ' back to automatic selection.
                                If IsDeleted Then
                                    row.PartyMethod = Core.Resources.AutoSelection
                                End If
                                row.ItemName = .GetString(mtCaptionIndex)
                                row.UnitBrief = .GetString(mtBriefIndex)
                                row.UnitFraction = .GetBoolean(mtUnitFractionIndex)
                                ' Drafts take the expense method from the material card and posted
                                ' documents take the stored one.
                                If IsDraft Then
                                    row.ExpenseMethod = .GetString(expMtMethodIndex)
                                Else
                                    row.ExpenseMethod = .GetString(expMethodIndex)
                                End If
                                ' A draft row with selected parties gets its amount rebuilt from
                                ' them. For example, parties with ExpQty 3 and Cost 1.234, and
                                ' ExpQty 1 and Cost 2, add RoundAs(2) of 3.702 and 2 to Summa,
                                ' which starts at 0.
                                If IsDraft AndAlso row.PartyMethod = Core.Resources.PartySelected Then
                                    Dim expRowPredicate As New MTRowFindPredicate(row.RowID)
                                    For Each party As MTEngine.PartyRow In MTExpDocSelectedPartiesList.FindAll(AddressOf expRowPredicate.FindGridRowInList)
                                        row.Summa += (party.ExpQty * party.Cost).RoundAs(2)
                                    Next
                                Else
                                    row.Summa = .GetDecimal(summaIndex)
                                End If
                            Else
                                row.ServCode = .GetString(codeServIndex)
                                row.ItemCode = row.ServCode
                                row.ServID = row.ItemID
                                row.Summa = .GetDecimal(summaIndex)
                                row.PartyMethod = String.Empty
                                row.ItemName = .GetString(servCaptionIndex)
                                row.UnitBrief = .GetString(servBriefIndex)
                                row.UnitFraction = .GetBoolean(servUnitFractionIndex)
                            End If
                            ComplectPartsList.Add(row)
                        End While
                    End With
                End Using
            End Using
        End If
    End Sub

#Region "Store"
    ''' <summary>
    ''' The order matters: validation and entries come first; when ProcessStoreMode does not handle
    ''' the request, old transactions and lists are removed before the new ones are written, and
    ''' Summ is recomputed after StoreToTable has set the material amounts.
    ''' </summary>
    Public Overrides Sub Store(sr As Core.StoreRequest)
        RemoveIllegalChars()
        MTEngine.Initialize()
        DocValidation(sr)
        AddOrSetEntries(sr)
        If Not ProcessStoreMode(sr) Then
            If Not BOS.ConvertMode Then
                ' The order number is assigned again for a new document or when the date changes.
                If Not StoredInDb OrElse DocDate <> OldDocDate Then
                    DocOrderNum = GetDocOrderNum()
                End If
            End If
            ' A stored new, draft or deleted document gets its specification rows deleted, because
            ' StoreMTComplectationList inserts them again.
            If StoredInDb AndAlso StateNewOrDraftOrDeleted Then DeleteMTComplectationList()
            DeleteTransactionsOrDraftList(sr)
            StoreDraftList(sr)
            StoreToTable(sr)
            StoreMTComplectationList(sr)
            If Not BOS.ConvertMode Then Summ = CalcComplectPartsListSumm()
            MyBase.Store(sr)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The account cache is refreshed before the header check, which looks accounts up. Materials
    ''' and services are refreshed only when rows will be resolved.
    ''' </summary>
    Private Sub DocValidation(ByVal sr As Core.StoreRequest)
        If Not BOS.ConvertMode Then
            BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
        End If
        BOS.Cache.Accounts().ReloadIfNecessary()
        ValidationComplectInfo()
        If StateNewOrDraftOrDeleted Then
            BOS.Cache.Materials().ReloadIfNecessary()
            BOS.Cache.Services().ReloadIfNecessary()
        End If
        ValidationComplectParts(sr)
        ' The grid validators run only outside convert mode and only for documents whose rows are
        ' re-resolved.
        If Not BOS.ConvertMode AndAlso StateNewOrDraftOrDeleted Then DocumentGridRow.ValidateList(ComplectPartsList, Nothing, False)
    End Sub

    Private Sub ValidationComplectInfo()
        ' The income storage is always required. The expense storage is checked only when it is
        ' given, and ValidationComplectParts demands it when materials exist.
        If BOS.Cache.Storages().GetStorageByCode(StorageIncome, True) Is Nothing Then
            Throw New ASException(String.Format(Resources.StorageNotExist, StorageIncome.Trim), "StorageIncome")
        End If
        If Not String.IsNullOrWhiteSpace(StorageExpense) Then
            If BOS.Cache.Storages().GetStorageByCode(StorageExpense, True) Is Nothing Then
                Throw New ASException(String.Format(Resources.StorageNotExist, StorageExpense.Trim), "StorageExpense")
            End If
        End If
        Dim complect As ComplectsRow
        Dim complectDicprovider = New ComplectsDataProvider(BOS, MTComplectCode)
        complect = complectDicprovider.Execute(Nothing).FirstOrDefault()
        ' A blank complect code is rejected even if the provider returns a row.
        If String.IsNullOrWhiteSpace(MTComplectCode) OrElse complect Is Nothing Then
            Throw New ASException(String.Format(Core.Resources.CodeNotExistDir, MTComplectCode.Trim, Core.Resources.Complects), "MTComplectCode")
        End If
        ' The complect account must exist and be a leaf. The transit account gets the same checks
        ' only when it is given.
        Dim accountRow = BOS.Cache.Accounts().GetAccountByCode(ComplectSyntAcc, False)
        If accountRow Is Nothing Then
            Throw New ASException(String.Format(Resources.AccNotExist, ComplectSyntAcc.Trim), "ComplectSyntAcc")
        End If
        If Not accountRow.Leaf Then
            Throw New ASException(String.Format(Resources.ErrEntEnAccIsAccumulate, ComplectSyntAcc.Trim), "ComplectSyntAcc")
        End If
        If Not String.IsNullOrWhiteSpace(TransitSyntAcc) Then
            accountRow = BOS.Cache.Accounts().GetAccountByCode(TransitSyntAcc, False)
            If accountRow Is Nothing Then
                Throw New ASException(String.Format(Resources.AccNotExist, TransitSyntAcc.Trim), "TransitSyntAcc")
            End If
            If Not accountRow.Leaf Then
                Throw New ASException(String.Format(Resources.ErrEntEnAccIsAccumulate, TransitSyntAcc.Trim), "TransitSyntAcc")
            End If
        End If
    End Sub

    Private Sub ValidationComplectParts(ByVal sr As Core.StoreRequest)
        ' Drafts may have no rows and no expense storage. A posted document needs rows, and needs
        ' an expense storage as soon as any material row exists. Outside convert mode, posting a
        ' new, draft or deleted document also needs a nonzero Quantity, as StoreDataToTable
        ' divides by it.
        If Not sr.MakeDraft Then
            If ComplectPartsList.Count = 0 Then
                Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, Core.Resources.ItemList), "ComplectPartsList")
            End If
            If Not BOS.ConvertMode AndAlso StateNewOrDraftOrDeleted AndAlso Quantity = 0 Then
                Dim quantityInfo As New DevExpress.XtraEditors.DXErrorProvider.ErrorInfo()
                PropertyValidators.PositiveValidate(Quantity, quantityInfo, Core.Resources.Quantity)
                Throw New ASException(quantityInfo.ErrorText, "Quantity")
            End If
            If String.IsNullOrWhiteSpace(StorageExpense) Then
                For Each row In ComplectPartsList
                    If row.ItemType = "1" Then
                        Throw New ASException(Core.Resources.ValidEmptyExpenseStorage, "StorageExpense")
                    End If
                Next
            End If
        End If

        ' Rows are re-resolved only for new, draft or deleted documents. Posted rows keep the IDs
        ' and units they were stored with.
        If StateNewOrDraftOrDeleted Then
            BOS.Cache.QntUnits().ReloadIfNecessary()
            Dim mt = New Material(BOS)
            Dim serv = New Service(BOS)
            For Each row In ComplectPartsList
                If row.ItemType = "1" Then
                    ' A complect may not list its own material as a part.
                    If row.ItemCode = MTComplectCode Then Throw New ASException(Resources.InvalidCodeInMTComplectation, "ComplectPartsList")
                    Dim materialRow As MaterialsCacheRow = Nothing
                    row.ItemID = GetMaterialIdFromCode(BOS, row.ItemCode, materialRow, False)
                    If materialRow IsNot Nothing Then
                        ' A blank expense method is filled from the material card, and
                        ' UnitFraction is taken from the material's unit when that unit is found.
                        If String.IsNullOrWhiteSpace(row.ExpenseMethod) Then
                            row.ExpenseMethod = materialRow.ExpenseMethod
                        End If

                        Dim materialUnit = BOS.Cache.QntUnits.GetQntUnitByCode(materialRow.Unit, False)
                        If materialUnit IsNot Nothing Then
                            row.UnitFraction = materialUnit.Fraction
                        End If
                    ElseIf BOS.ConvertMode AndAlso row.ItemID = -1 Then
                        row.ItemID = GetNewMaterialDocument(BOS, row.ItemCode, row.ItemName, row.ExpenseMethod, mt)
                        row.UnitFraction = mt.UnitFraction
                        If String.IsNullOrWhiteSpace(row.ExpenseMethod) Then
                            row.ExpenseMethod = mt.ExpenseMethod
                        End If
                        BOS.Cache.Materials().ReloadIfNecessary()
                    End If
                Else
                    Dim serviceRow As ServicesCacheRow = Nothing
                    row.ItemID = GetServiceIdFromCode(BOS, row.ItemCode, serviceRow, False)
                    If serviceRow IsNot Nothing Then
                        Dim serviceUnit = BOS.Cache.QntUnits.GetQntUnitByCode(serviceRow.Unit, False)
                        If serviceUnit IsNot Nothing Then
                            row.UnitFraction = serviceUnit.Fraction
                        End If
                    ElseIf BOS.ConvertMode AndAlso row.ItemID = -1 Then
                        row.ItemID = GetNewServiceDocument(BOS, row.ItemCode, row.ItemName, row.UnitBrief, serv)
                        row.UnitFraction = serv.UnitFraction
                        BOS.Cache.Services().ReloadIfNecessary()
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Regenerating replaces the entry list with freshly generated system entries. An import in the
    ''' regenerate-or-delete mode only clears the list.
    ''' </summary>
    Private Sub AddOrSetEntries(ByVal sr As Core.StoreRequest)
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim generatedEntries As List(Of EntriesEngine.EntriesRow) = GenerateSystemEntries()
            SetNewEntryList()
            For Each entry In generatedEntries
                AddNewEntry(entry)
            Next
        ElseIf sr.IsImported AndAlso sr.StoreMode = Core.StoreMode.WithRegenerateSystemEntriesOrDeleteEntries Then
            SetNewEntryList()
        End If
    End Sub

    ''' <summary>
    ''' Saving a stored posted document as a draft removes its MTEngine transactions. Re-saving a
    ''' draft removes its old draft list, which StoreDraftList writes again. Posting a draft removes
    ''' the draft list.
    ''' </summary>
    Private Sub DeleteTransactionsOrDraftList(ByVal sr As Core.StoreRequest)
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
    End Sub

    ''' <summary>
    ''' Posting a draft or deleted document, or a new one, writes the full transactions. Re-posting
    ''' a stored posted document only updates the existing rows through UpdateMTHIRows. Nothing is
    ''' written for drafts, empty lists or in convert mode.
    ''' </summary>
    Private Sub StoreToTable(ByVal sr As Core.StoreRequest)
        If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
            If ComplectPartsList.Count <> 0 AndAlso Not BOS.ConvertMode Then
                StoreDataToTable()
            End If
        ElseIf Not sr.MakeDraft AndAlso ComplectPartsList.Count <> 0 AndAlso Not BOS.ConvertMode Then
            If Not StoredInDb Then
                StoreDataToTable()
            Else
                MTEngine.UpdateMTHIRows()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expenses each material row from the expense storage and keeps the parties' amount as the row
    ''' Summa. It then creates one complect party keyed by ISN and receives Quantity units of the
    ''' complect into the income storage at the full Summ.
    ''' </summary>
    Private Sub StoreDataToTable()
        Dim curCost As Decimal
        Dim summParties As Decimal = 0
        Dim complectVat As Decimal = 0
        Dim partiesList = New List(Of MTEngine.PartyRow)
        ' The engine must get the selected parties before Expense runs, because rows with
        ' PartySelected expense from this list.
        MTEngine.MTExpSelectedPartiesList = MTExpDocSelectedPartiesList
        If ComplectPartsList.Exists(Function(x) x.ItemType = "1") Then
            MTEngine.CheckParamValues(StorageExpense, String.Empty)
        End If
        For Each row In ComplectPartsList
            If row.ItemType = "1" Then
                ' Auto-selection is requested when PartyMethod is AutoSelection. summParties and
                ' partiesList come back filled for this row and give its amount and VAT.
                MTEngine.Expense(StorageExpense, row.ItemID, row.ItemCode, row.ExpenseMethod,
                                 row.Quantity, 0, 0, BOS.NCC, 0, row.RowID, -1, StorageIncome, "K",
                                 row.PartyMethod = Core.Resources.AutoSelection, partiesList, summParties)
                row.Summa = summParties
                For Each party In partiesList
                    complectVat += party.ExpVATSumm
                Next
            End If
        Next
        Dim complParty As Guid = ISN
        Dim partyRow As Integer = 0
        GettingIdentifiersFromCodes()
        ' Summ includes service amounts, which are not expensed, so the complect cost covers both
        ' materials and services.
        Summ = CalcComplectPartsListSumm()
        ' Unit cost is rounded to four places. For example, Summ 100 and Quantity 3 give 33.3333.
        ' Quantity is nonzero here only because ValidationComplectParts rejects zero when the
        ' document is posted.
        curCost = (Summ / Quantity).RoundAs(4)
        MTEngine.CreateParty(MTID, DocDate, -1, curCost, curCost, False,
                             complParty, partyRow, complParty, partyRow)

        MTEngine.Income(StorageIncome, complParty, partyRow, ComplectSyntAcc, BOS.NCC, MTID, Quantity, Summ, complectVat,
                        Summ, partyRow, -1, StorageExpense, "K", 0, 0, 0, False)
    End Sub


    ''' <summary>
    ''' Only draft saves write the party list, one stored procedure call per party that the
    ''' predicate picks for each PartySelected row.
    ''' </summary>
    Private Sub StoreDraftList(ByVal sr As Core.StoreRequest)
        If sr.MakeDraft Then
            For Each row In ComplectPartsList
                If row.PartyMethod = Core.Resources.PartySelected Then
                    Dim expRowPredicate As New MTRowFindPredicate(row.RowID)
                    Dim expRowStatemen As List(Of MTEngine.PartyRow) = MTExpDocSelectedPartiesList.FindAll(AddressOf expRowPredicate.FindGridRowGtZeroQtyInList)
                    For Each party In expRowStatemen
                        Using command As New SqlCommand
                            command.Connection = BOS.Connection
                            command.CommandType = CommandType.StoredProcedure
                            command.CommandText = "asp_addMTExpDraftList"
                            With command.Parameters
                                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                .Add("@RowID", SqlDbType.Int).Value = party.GridRow
                                .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = party.Base
                                .Add("@PartyRow", SqlDbType.Int).Value = party.Row
                                .Add("@Quantity", SqlDbType.Money).Value = party.ExpQty
                                .Add("@Summa", SqlDbType.Money).Value = party.ExpSumma
                                .Add("@Acc", SqlDbType.NVarChar, 12).Value = party.SyntAcc
                                command.ExecuteNonQuery()
                            End With
                        End Using
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rows are written only for new, draft or deleted documents, after DeleteMTComplectationList
    ''' has cleared the old ones. RowNum is renumbered 0, 1, 2 in list order while RowID is kept.
    ''' </summary>
    Private Sub StoreMTComplectationList(ByVal sr As Core.StoreRequest)
        If ComplectPartsList.Count <> 0 AndAlso StateNewOrDraftOrDeleted Then
            Dim countBase As Int16 = 0
            For Each row In ComplectPartsList
                Using command As New SqlCommand
                    command.Connection = BOS.Connection
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "asp_addMTComplectationList"
                    With command.Parameters
                        .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Add("@ItemType", SqlDbType.Char, 1).Value = row.ItemType
                        .Add("@ItemID", SqlDbType.Int).Value = row.ItemID
                        .Add("@RowNum", SqlDbType.SmallInt).Value = countBase
                        .Add("@Quantity", SqlDbType.Money).Value = row.Quantity
                        ' A draft material row with automatic selection is stored with Summa 0, so
                        ' Load reads 0 back for it.
                        If row.ItemType = "1" AndAlso sr.MakeDraft AndAlso row.PartyMethod = Core.Resources.AutoSelection Then
                            row.Summa = 0
                        End If
                        .Add("@Summa", SqlDbType.Money).Value = row.Summa
                        .Add("@ExpMethod", SqlDbType.Char, 1).Value = row.ExpenseMethod
                        .Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAcc
                        .Add("@PartyMethod", SqlDbType.Bit).Value = Not String.IsNullOrWhiteSpace(row.PartyMethod) AndAlso row.PartyMethod <> Core.Resources.AutoSelection
                        .Add("@RowID", SqlDbType.Int).Value = row.RowID
                        countBase += 1
                        command.ExecuteNonQuery()
                    End With
                End Using
            Next
        End If
    End Sub

#Region "Delete"
    ''' <summary>
    ''' A full delete removes the specification rows before the base document is deleted.
    ''' </summary>
    Public Overrides Sub Delete(Optional isFullDelete As Boolean = False)
        If isFullDelete Then
            DeleteMTComplectationList()
        End If
        MyBase.Delete(isFullDelete)
    End Sub

    Private Sub DeleteMTComplectationList()
        Using command As New SqlCommand
            command.Connection = BOS.Connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "asp_deleteMTComplectationList"
            With command.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                command.ExecuteNonQuery()
            End With
        End Using
    End Sub
#End Region

    Private Function CalcComplectPartsListSumm() As Decimal
        Return ComplectPartsList.Sum(Function(row) row.Summa)
    End Function

    ''' <summary>
    ''' Copies the header, rows, party selection and, when allowed, manual entries into a new
    ''' unsaved document. The source ISN is not copied.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim newMTComplectation As New MTComplectation(BOS)
        With newMTComplectation
            .DocDate = DocDate
            .MTComplectCode = MTComplectCode
            .StorageIncome = StorageIncome
            .StorageExpense = StorageExpense
            .Comment = Comment
            .Quantity = Quantity
            .ComplectSyntAcc = ComplectSyntAcc
            .TransitSyntAcc = TransitSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .MaxRowId = MaxRowId
            If Not IsDraftOrDeleted Then
                .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDocSpecList(ISN)
            ElseIf Not IsDeleted Then
                .MTExpDocSelectedPartiesList = BOS.CS.RestoreMTExpDraftList(ISN)
            End If
            For Each row In ComplectPartsList
                Dim Complect = New MTComplectationSpecificationRow(newMTComplectation)
                row.Clone(Complect)
                ' Auto-selected rows lose their amount and parties, so only manually chosen
                ' parties carry over to the copy.
                If Complect.PartyMethod = Core.Resources.AutoSelection Then
                    Complect.Summa = 0
                    Dim expRowPredicate As New MTRowFindPredicate(Complect.RowID)
                    .MTExpDocSelectedPartiesList.RemoveAll(AddressOf expRowPredicate.FindGridRowInList)
                End If
                newMTComplectation.ComplectPartsList.Add(Complect)
            Next
            If HasExtension Then
                .Extension = Extension.Clone()
            End If
            ' Entries are copied only when the parameter allows it, the entries were edited by
            ' hand and stored entries exist.
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each enrty In GetStoredEntriesList
                    .AddNewEntry(enrty.Clone(newMTComplectation))
                Next
            End If
        End With
        Return newMTComplectation
    End Function

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim complect As New Exchange.MTComplectation
        With complect
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .MTComplectCode = MTComplectCode
            .StorageIncome = StorageIncome
            .StorageExpense = StorageExpense
            .Comment = Comment
            .Quantity = Quantity
            .ComplectSyntAccount = ComplectSyntAcc
            .TransitSyntAccount = TransitSyntAcc
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Specification = New List(Of Exchange.MTComplectationSpecificationRow)
            For Each row In ComplectPartsList
                .Specification.Add(New Exchange.MTComplectationSpecificationRow() With {.ItemType = row.ItemType, .ItemCode = row.ItemCode, .Quantity = row.Quantity, .Amount = row.Summa, .SyntAccount = row.SyntAcc, .ExpenseMethod = row.ExpenseMethod, .PartyMethod = row.PartyMethod})
            Next
            ' Deleted documents are exported as drafts too, and IsDeleted tells the two apart.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
            .DocHasSystemEntries = CShort(EntryState).Inlist(EntryStates.SystemGenerated_Processed, EntryStates.SystemGenerated_Draft)
            .ManualEntriesList = GetManualEntriesList()
            If HasExtension Then
                .Extension = Extension.ToExchange("http://www.vendor.example/Accountant/6.0")
            End If
        End With
        Return {complect}
    End Function

    ''' <summary>
    ''' Builds the entries: each expensed party and each service debits the transit account and
    ''' credits its own account, and CompactEntries merges them. A final entry debits the complect
    ''' account and credits transit for Summ.
    ''' </summary>
    Public Overrides Function GenerateSystemEntries() As List(Of EntriesEngine.EntriesRow)
        Dim generatedEntries As New List(Of EntriesEngine.EntriesRow)
        Dim cacheRow As AccountsCacheRow
        Dim dbAnalytic1 As String = String.Empty
        Dim dbAnalytic2 As String = String.Empty
        Dim crAnalytic1 As String
        Dim crAnalytic2 As String

        BOS.Cache.Accounts().ReloadIfNecessary()
        ' Analytic codes are filled only when analytics are in use and the account has the
        ' matching flag. For example, a transit account with Analytic1 set and Analytic2 not set
        ' gives dbAnalytic1 = AnalyticGroup1.Trim and dbAnalytic2 = "".
        If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(TransitSyntAcc) Then
            cacheRow = BOS.Cache.Accounts.GetAccountByCode(TransitSyntAcc, False)
            If cacheRow IsNot Nothing Then
                dbAnalytic1 = If(cacheRow.Analytic1, AnalyticGroup1.Trim, String.Empty)
                dbAnalytic2 = If(cacheRow.Analytic2, AnalyticGroup2.Trim, String.Empty)
            End If
        End If

        For Each party As MTEngine.PartyRow In MTExpDocSelectedPartiesList
            ' Parties with zero amount produce no entry.
            If party.ExpSumma <> 0 Then
                crAnalytic1 = String.Empty
                crAnalytic2 = String.Empty
                If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(party.SyntAcc) Then
                    cacheRow = BOS.Cache.Accounts.GetAccountByCode(party.SyntAcc, False)
                    If cacheRow IsNot Nothing Then
                        crAnalytic1 = If(cacheRow.Analytic1, AnalyticGroup1.Trim, String.Empty)
                        crAnalytic2 = If(cacheRow.Analytic2, AnalyticGroup2.Trim, String.Empty)
                    End If
                End If
                Dim entry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = TransitSyntAcc,
                    .PartCodeDb = String.Empty,
                    .Analytic1CodeDb = dbAnalytic1,
                    .Analytic2CodeDb = dbAnalytic2,
                    .CurrCodeDb = BOS.NCC,
                    .SyntAccountCodeCr = party.SyntAcc,
                    .PartCodeCr = String.Empty,
                    .Analytic1CodeCr = crAnalytic1,
                    .Analytic2CodeCr = crAnalytic2,
                    .CurrCodeCr = BOS.NCC,
                    .SummNCC = party.ExpSumma}
                entry.SummCurr = entry.SummNCC
                entry.Comment = Comment
                entry.Op = "M"
                entry.IsSystemGenerated = True
                generatedEntries.Add(entry)
            End If
        Next

        ' Service rows credit their own account with the row Summa. Material rows are covered by
        ' the party entries above.
        For Each row In ComplectPartsList
            If row.ItemType = "2" Then
                crAnalytic1 = String.Empty
                crAnalytic2 = String.Empty
                If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(row.SyntAcc) Then
                    cacheRow = BOS.Cache.Accounts.GetAccountByCode(row.SyntAcc, False)
                    If cacheRow IsNot Nothing Then
                        crAnalytic1 = If(cacheRow.Analytic1, AnalyticGroup1.Trim, String.Empty)
                        crAnalytic2 = If(cacheRow.Analytic2, AnalyticGroup2.Trim, String.Empty)
                    End If
                End If
                Dim entry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = TransitSyntAcc,
                            .PartCodeDb = String.Empty,
                            .Analytic1CodeDb = dbAnalytic1,
                            .Analytic2CodeDb = dbAnalytic2,
                            .CurrCodeDb = BOS.NCC,
                            .SyntAccountCodeCr = row.SyntAcc,
                            .PartCodeCr = String.Empty,
                            .Analytic1CodeCr = crAnalytic1,
                            .Analytic2CodeCr = crAnalytic2,
                            .CurrCodeCr = BOS.NCC,
                            .SummNCC = row.Summa}
                entry.SummCurr = entry.SummNCC
                entry.Comment = Comment
                entry.Op = "M"
                entry.IsSystemGenerated = True
                generatedEntries.Add(entry)
            End If
        Next
        CompactEntries(generatedEntries)
        ' The transit analytics are saved as the credit side before dbAnalytic1 and dbAnalytic2
        ' are overwritten with the complect account's analytics.
        crAnalytic1 = dbAnalytic1
        crAnalytic2 = dbAnalytic2
        If ParamAnalyticsCount <> 0 AndAlso Not String.IsNullOrWhiteSpace(ComplectSyntAcc) Then
            cacheRow = BOS.Cache.Accounts.GetAccountByCode(ComplectSyntAcc, False)
            If cacheRow IsNot Nothing Then
                dbAnalytic1 = If(cacheRow.Analytic1, AnalyticGroup1.Trim, String.Empty)
                dbAnalytic2 = If(cacheRow.Analytic2, AnalyticGroup2.Trim, String.Empty)
            End If
        End If

        Dim complectEntry As New EntriesEngine.EntriesRow(Me) With {.SyntAccountCodeDb = ComplectSyntAcc,
                .PartCodeDb = String.Empty,
                .Analytic1CodeDb = dbAnalytic1,
                .Analytic2CodeDb = dbAnalytic2,
                .CurrCodeDb = BOS.NCC,
                .SyntAccountCodeCr = TransitSyntAcc,
                .PartCodeCr = String.Empty,
                .Analytic1CodeCr = crAnalytic1,
                .Analytic2CodeCr = crAnalytic2,
                .CurrCodeCr = BOS.NCC,
                .SummNCC = Summ}
        complectEntry.SummCurr = complectEntry.SummNCC
        complectEntry.Comment = Comment
        complectEntry.Op = "M"
        complectEntry.IsSystemGenerated = True
        generatedEntries.Add(complectEntry)
        Return generatedEntries
    End Function
End Class

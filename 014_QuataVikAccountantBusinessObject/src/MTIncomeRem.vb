' Keeps a material income document: a header plus a list of specification rows, each naming a
' storage, a material code, a quantity, amounts and an account. Load reads the rows through the
' asp_LoadMTIncomeRemList procedure after the base document loads. Store re-resolves and validates
' the rows, posts material parties and income through MTEngine when the save is not a draft, and
' rewrites the rows through asp_addMTIncomeRemList. The constructor computes
' StateNewOrDraftOrDeleted after any load. That flag then decides whether Store revalidates and
' rewrites the specification or only updates existing parties.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.XtraEditors
Imports Res = QuataVik.Accountant.BusinessObjects.Resources.Resources

''' <summary>
''' Document whose header fields are serialized through FillBody and ParseBody, while MTList rows
''' are kept in their own table through stored procedures.
''' </summary>
Public Class MTIncomeRem
    Inherits Document

#Region "Specification"
    ''' <summary>
    ''' One specification row. Each validated setter calls ResetForceValidationBit for its property
    ''' only when the value really changes, so assigning an equal value leaves the row's validation
    ''' state alone.
    ''' </summary>
    Public Class MTIncomeRemSpecificationRow
        Inherits DocumentGridRow
        <DocumentGridColumn("Storage")> _
        Public Property Storage As String
            Get
                Return _storage
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and "" as equal, so assigning Nothing over
                ' the default empty string is a no-op and resets nothing.
                If _storage <> value Then
                    MyBase.ResetForceValidationBit("Storage")
                    _storage = value
                End If
            End Set
        End Property
        Private _storage As String = String.Empty

        <DocumentGridColumn("Code")> _
        Public Property [MTCode] As String
            Get
                Return _mtCode
            End Get
            Set(value As String)
                If _mtCode <> value Then
                    MyBase.ResetForceValidationBit("MTCode")
                    _mtCode = value
                End If
            End Set
        End Property
        Private _mtCode As String = String.Empty

        ''' <summary>
        ''' RowNum is filled by Load but never written back: Store sends the row's list position
        ''' instead.
        ''' </summary>
        <DocumentGridColumn("RowNum")> _
        Public Property [RowNum] As Short


        ''' <summary>
        ''' Store overwrites MTID from MTCode for new, draft or deleted documents, so the -1 default
        ''' only survives until then.
        ''' </summary>
        <DocumentGridColumn("MTID")> _
        Public Property [MTID] As Integer = -1

        <DocumentGridColumn("QTY")> _
        Public Property [Quantity] As Decimal
            Get
                Return _quantity
            End Get
            Set(value As Decimal)
                If _quantity <> value Then
                    MyBase.ResetForceValidationBit("Quantity")
                    _quantity = value
                End If
            End Set
        End Property
        Private _quantity As Decimal

        <DocumentGridColumn("Cost")> _
        Public Property [Cost] As Decimal
            Get
                Return _cost
            End Get
            Set(value As Decimal)
                If _cost <> value Then
                    MyBase.ResetForceValidationBit("Cost")
                    _cost = value
                End If
            End Set
        End Property
        Private _cost As Decimal

        <DocumentGridColumn("Summa")> _
        Public Property Summa As Decimal
            Get
                Return _summa
            End Get
            Set(value As Decimal)
                If _summa <> value Then
                    MyBase.ResetForceValidationBit("Summa")
                    _summa = value
                End If
            End Set
        End Property
        Private _summa As Decimal

        <DocumentGridColumn("VATSumma")>
        Public Property VATSumma As Decimal
            Get
                Return _vatSumma
            End Get
            Set(value As Decimal)
                If _vatSumma <> value Then
                    MyBase.ResetForceValidationBit("VATSumma")
                    _vatSumma = value
                End If
            End Set
        End Property
        Private _vatSumma As Decimal

        <DocumentGridColumn("Acc")> _
        Public Property SyntAcc As String
            Get
                Return _syntAcc
            End Get
            Set(value As String)
                If _syntAcc <> value Then
                    MyBase.ResetForceValidationBit("SyntAcc")
                    _syntAcc = value
                End If
            End Set
        End Property
        Private _syntAcc As String = String.Empty

        ''' <summary>
        ''' RowID is the row key passed to MTEngine for party and income. For a new document in
        ''' archivation mode, Store renumbers it 0, 1, 2 and so on in list order.
        ''' </summary>
        <DocumentGridColumn("RowId")> _
        Public Property [RowID] As Integer

        ''' <summary>
        ''' False means quantities must be whole until Load or Store sets this from the material's
        ''' unit.
        ''' </summary>
        Public Property [UnitFraction] As Boolean = False

        ''' <summary>
        ''' These descriptive fields are only filled by Load. Store does not write them, and Clone
        ''' and export rely on Row.Clone and on the mapped fields only.
        ''' </summary>
        Public Property [MTName] As String = ""
        Public Property [FullName] As String = ""
        Public Property [UnitBrief] As String = ""
        Public Property [MTVAT] As Boolean = False

        ''' <summary>
        ''' Runs once per type and maps property names to validators. The keys must match the names
        ''' given to ResetForceValidationBit in the setters, or the bit reset and the check target
        ''' different properties.
        ''' </summary>
        Shared Sub New()
            RegisterPropertyValidators(GetType(MTIncomeRemSpecificationRow), True, New Dictionary(Of String, Action(Of DocumentGridRow, DXErrorProvider.ErrorInfo)) From {{"Storage", AddressOf ValidateStorage}, _
                                                                                                                                                                 {"MTCode", AddressOf ValidateCode}, _
                                                                                                                                                                 {"Quantity", AddressOf ValidateQuantity}, _
                                                                                                                                                                 {"Cost", AddressOf ValidateCost}, _
                                                                                                                                                                 {"Summa", AddressOf ValidateSumma}, _
                                                                                                                                                                  {"VATSumma", AddressOf ValidateVATSumma}, _
                                                                                                                                                                 {"SyntAcc", AddressOf ValidateSyntAcc}})

        End Sub

        Public Sub New(ByVal po As PersistableObject)
            MyBase.New(po)
        End Sub

        ''' <summary>
        ''' The lookup check runs only when the empty check has not already raised a critical error,
        ''' so a blank storage reports "empty" rather than "not found". CheckDBCacheRelevance from
        ''' the owning document is passed to the lookup.
        ''' </summary>
        Private Shared Sub ValidateStorage(row As MTIncomeRemSpecificationRow, info As DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.Storage, info, QuataVik.Core.Resources.Storage)
            If info.ErrorType <> DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateStorage(row.PO.BOSBase, row.Storage, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        ''' <summary>
        ''' Same two-stage pattern as storage: an emptiness check, then a material lookup by code.
        ''' </summary>
        Private Shared Sub ValidateCode(row As MTIncomeRemSpecificationRow, info As DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.MTCode, info, QuataVik.Core.Resources.Code)
            If info.ErrorType <> DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        ''' <summary>
        ''' Cost may be zero; only negative values fail.
        ''' </summary>
        Private Shared Sub ValidateCost(row As MTIncomeRemSpecificationRow, info As DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.Cost, info, $"{QuataVik.Core.Resources.Price} {QuataVik.Core.Resources.WithoutVAT}")
        End Sub

        ''' <summary>
        ''' The fraction check runs after the positive check and overwrites its result. For example,
        ''' -1.5 with a whole-number unit gets the fractional-part message, since Fix(-1.5) is -1.
        ''' </summary>
        Private Shared Sub ValidateQuantity(row As MTIncomeRemSpecificationRow, info As DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Quantity, info, QuataVik.Core.Resources.Quantity)
            ' Example: 2.5 with UnitFraction False gives Fix = 2, and 2.5 differs from 2, so it is
            ' critical. 3.0 passes.
            If Not row.UnitFraction AndAlso (row.Quantity <> Fix(row.Quantity)) Then
                info.ErrorType = DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Res.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub


        ''' <summary>
        ''' Unlike Cost and VATSumma, the net amount must be strictly positive.
        ''' </summary>
        Private Shared Sub ValidateSumma(ByVal row As MTIncomeRemSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.PositiveValidate(row.Summa, info, $"{QuataVik.Core.Resources.Summa} {QuataVik.Core.Resources.WithoutVAT}")
        End Sub

        ''' <summary>
        ''' After the emptiness check, the account must exist and be a leaf account.
        ''' </summary>
        Private Shared Sub ValidateSyntAcc(row As MTIncomeRemSpecificationRow, info As DXErrorProvider.ErrorInfo)
            PropertyValidators.EmptyStringValidate(row.SyntAcc, info, QuataVik.Core.Resources.Account)
            If info.ErrorType <> DXErrorProvider.ErrorType.Critical Then
                PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
            End If
        End Sub

        Private Shared Sub ValidateVATSumma(ByVal row As MTIncomeRemSpecificationRow, ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            PropertyValidators.NonNegativeValidate(row.VATSumma, info, QuataVik.Core.Resources.SummaVAT)
        End Sub

    End Class

#End Region
    ''' <summary>
    ''' PartnerCode is the editable form. GettingIdentifiersFromCodes turns it into PartnerID, and
    ''' GettingCodesFromIdentifiers does the reverse.
    ''' </summary>
    Public Property Storage As String = ""
    Public Property PartnerCode As String = ""
    Public Property CreateType As String = ""
    ''' <summary>
    ''' Persisted in the body and copied by Clone, but not changed anywhere here.
    ''' </summary>
    Public Property MaxRowId As Integer
    Public Property MTList As List(Of MTIncomeRemSpecificationRow)

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' CreateType defaults to "1" and the currency to the server's NCC before loading. A non-empty
    ''' isn loads an existing document.
    ''' </summary>
    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos, True)
        CreateType = CStr(1)
        CurrCode = bos.NCC
        MTList = New List(Of MTIncomeRemSpecificationRow)()
        If isn <> Guid.Empty Then
            Load(isn)
        End If
        ' Computed after Load so that StoredInDb and the draft or deleted flags describe the
        ' loaded document; a fresh document is always treated as new.
        StateNewOrDraftOrDeleted = (Not StoredInDb) OrElse IsDraftOrDeleted
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        ' Posted documents refresh the storage, material and account caches now. New or draft ones
        ' defer this to Store, which reloads them before validating.
        If Not CheckDBCacheRelevance Then
            bos.Cache.Storages.ReloadIfNecessary()
            bos.Cache.Materials.ReloadIfNecessary()
            bos.Cache.Accounts.ReloadIfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' The keys written here must match the ones ParseBody reads, including the "MaxRowID"
    ''' spelling.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteString("CreateType", CreateType)
        bodyWriter.WriteString("Storage", Storage)
        bodyWriter.WriteInteger("MaxRowID", MaxRowId)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        CommonParseBody(bodyReader)
        With bodyReader
            CreateType = .GetString("CreateType")
            Storage = .GetString("Storage")
            MaxRowId = .GetInteger("MaxRowID")
        End With
    End Sub

    Protected Overrides Sub GettingCodesFromIdentifiers()
        PartnerCode = GetPartnerCodeFromPartnerID(BOS, PartnerID, Nothing)
    End Sub

    ''' <summary>
    ''' Besides the partner, Summ is recomputed from the rows, so the header total follows the
    ''' specification.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        PartnerID = GetPartnerIDFromPartnerCode(BOS, PartnerCode, Nothing)
        Summ = CalcMTListSumm()
    End Sub

    ''' <summary>
    ''' Rows are read only when MTList is still empty, so calling Load again on the same instance
    ''' does not duplicate the specification.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As Guid)
        MyBase.Load(mISN)
        If MTList.Count = 0 Then
            Dim SC As New SqlCommand
            Try
                SC.Connection = BOS.Connection
                SC.CommandType = CommandType.StoredProcedure
                SC.CommandText = "asp_LoadMTIncomeRemList"
                With SC
                    .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                    Dim row As MTIncomeRemSpecificationRow
                    Using rdr As SqlDataReader = .ExecuteReader
                        With rdr
                            ' Column ordinals are resolved once before the loop rather than on
                            ' each row.
                            Dim C_STORAGE As Integer = .GetOrdinal("fSTORAGE")
                            Dim C_MTID As Integer = .GetOrdinal("fMTID")
                            Dim C_MTNAME As Integer = .GetOrdinal("fMTNAME")
                            Dim C_FULLCAPTION As Integer = .GetOrdinal("fFULLCAPTION")
                            Dim C_UNITBRIEF As Integer = .GetOrdinal("fUNITBRIEF")
                            Dim C_COST As Integer = .GetOrdinal("fCOST")
                            Dim C_QUANTITY As Integer = .GetOrdinal("fQUANTITY")
                            Dim C_SUMMA As Integer = .GetOrdinal("fSUMMA")
                            Dim C_VATSUMMA As Integer = .GetOrdinal("fVATSUMMA")
                            Dim C_ACC As Integer = .GetOrdinal("fACC")
                            Dim C_ROWID As Integer = .GetOrdinal("fROWID")
                            Dim C_ROWNUM As Integer = .GetOrdinal("fROWNUM")
                            Dim C_MTCODE As Integer = .GetOrdinal("fMTCODE")
                            Dim C_UNITFRACTION As Integer = .GetOrdinal("fUNITFRACTION")
                            Dim C_VAT As Integer = .GetOrdinal("fVAT")
                            Do While .Read
                                ' The row is owned by this document. Validators reach BOSBase and
                                ' CheckDBCacheRelevance through row.PO.
                                row = New MTIncomeRemSpecificationRow(Me)
                                row.RowNum = .GetInt16(C_ROWNUM)
                                row.Storage = .GetString(C_STORAGE)
                                row.MTID = .GetInt32(C_MTID)
                                row.MTName = .GetString(C_MTNAME)
                                row.FullName = .GetString(C_FULLCAPTION)
                                row.UnitBrief = .GetString(C_UNITBRIEF)
                                ' These assignments go through the setters, so each changed value
                                ' also resets that property's validation bit.
                                row.Cost = .GetDecimal(C_COST)
                                row.Quantity = .GetDecimal(C_QUANTITY)
                                row.Summa = .GetDecimal(C_SUMMA)
                                row.VATSumma = .GetDecimal(C_VATSUMMA)
                                row.SyntAcc = .GetString(C_ACC)
                                row.RowID = .GetInt32(C_ROWID)
                                row.MTCode = .GetString(C_MTCODE)
                                row.UnitFraction = .GetBoolean(C_UNITFRACTION)
                                row.MTVAT = .GetBoolean(C_VAT)
                                MTList.Add(row)
                            Loop
                        End With
                    End Using
                End With
            Finally
                ' Disposal sits in Finally so the command is released even when the reader or a
                ' column read throws.
                SC.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Order: clean text, check the list and working period, recompute the total, revalidate rows,
    ''' regenerate entries, handle store mode, write MTEngine transactions, rewrite rows, then let
    ''' the base class store the header.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As StoreRequest)
        MyBase.RemoveIllegalChars()
        MTEngine.Initialize()
        ' An empty specification is allowed only when saving as a draft.
        If Not sr.MakeDraft AndAlso MTList.Count = 0 Then
            Throw New ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty, Res.MTLIST), "MTList")
        End If
        BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
        Summ = CalcMTListSumm()
        ' Only new, draft or deleted documents have their rows re-resolved and validated. Posted
        ' documents keep their stored rows.
        If StateNewOrDraftOrDeleted Then
            BOS.Cache.Storages.ReloadIfNecessary()
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.Accounts.ReloadIfNecessary()
            BOS.Cache.QntUnits.ReloadIfNecessary()
            Dim ACRow As AccountsCacheRow
            Dim MTCRow As MaterialsCacheRow = Nothing
            Dim MT As New Material(BOS)
            For Each row In MTList
                MTCRow = Nothing
                ' MTID is refreshed from MTCode. The lookup returns the material's cache row
                ' through MTCRow, reset first so a previous row's result cannot leak into this
                ' one.
                row.MTID = GetMaterialIdFromCode(BOS, row.MTCode, MTCRow, False)
                If MTCRow IsNot Nothing Then
                    ' UnitFraction is taken from the material's unit before ValidateList, so the
                    ' whole-number check uses the current unit. An unknown unit leaves the old
                    ' value.
                    Dim QURow As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(MTCRow.Unit, False)
                    If QURow IsNot Nothing Then row.UnitFraction = QURow.Fraction
                End If
                ' A blank account is not checked here. ValidateList's SyntAcc validator reports it
                ' as empty instead.
                If Not String.IsNullOrWhiteSpace(row.SyntAcc) Then
                    ACRow = BOS.Cache.Accounts.GetAccountByCode(row.SyntAcc, False)
                    If ACRow Is Nothing Then Throw New ASException(String.Format(Res.AccNotExist, row.SyntAcc.Trim), "MTList")
                    If Not ACRow.Leaf Then Throw New ASException(String.Format(Res.ErrEntEnAccIsAccumulate, row.SyntAcc.Trim), "MTList")
                End If
            Next
            ' Runs the registered property validators over every row after IDs and units have been
            ' refreshed.
            DocumentGridRow.ValidateList(MTList, Nothing, False)
        End If

        ' Entries are rebuilt only when asked and the regeneration check passes. SetNewEntryList
        ' starts a fresh list before the generated entries are added.
        If sr.RegenerateEntries AndAlso ValidateOnRegenerateSystemEntries(sr) Then
            Dim EL = GenerateSystemEntries()
            SetNewEntryList()
            For Each Ent In EL
                AddNewEntry(Ent)
            Next
        End If
        ' When ProcessStoreMode returns True, Store ends here, before any MTEngine calls, row
        ' writes or the base store.
        If ProcessStoreMode(sr) Then Exit Sub
        ' A new document, or one whose date changed, gets a fresh order number.
        If (Not StoredInDb) OrElse DocDate <> OldDocDate Then DocOrderNum = GetDocOrderNum()
        ' Old specification rows are removed before the block below inserts the current list
        ' again.
        If StoredInDb AndAlso StateNewOrDraftOrDeleted Then DeleteMTIncomeRemList()
        ' Turning a stored posted document back into a draft is refused when CreateType is "2".
        ' Otherwise its transactions are removed through DeleteTrans.
        If sr.MakeDraft AndAlso (Not IsDraftOrDeleted) AndAlso StoredInDb Then
            If CreateType = CStr(2) Then
                Throw New ASException(Res.ArchivationMTQWRemDraftNotPermitted)
            Else
                MTEngine.DeleteTrans(True)
            End If
        End If
        If MTList.Count <> 0 Then
            Dim CruCode As String = PartnerCode
            ' The partner ID is resolved once here and used by every party and income call below.
            Dim FOPartnerID As Integer = GetPartnerIDFromPartnerCode(BOS, CruCode, Nothing)
            ' Posting a former draft: every row gets a new party and an income record.
            If (sr.MakeDraft = False AndAlso IsDraftOrDeleted) Then
                For Each row In MTList
                    Dim MIID As Guid = Me.ISN
                    Dim MIRowID As Integer = row.RowID
                    Dim price As Decimal

                    ' The price is the gross amount per unit, rounded to 2 places. For example,
                    ' Summa 100 plus VATSumma 20 over quantity 3 gives 40. The zero guard avoids
                    ' dividing by zero.
                    If row.Quantity <> 0 Then
                        price = ((row.Summa + row.VATSumma) / row.Quantity).RoundAs(2)

                    End If
                    ' The document ISN and the row's RowID are used both as the party's own keys
                    ' and as its source keys. VATSumma > 0 is passed as a Boolean flag.
                    MTEngine.CreateParty(row.MTID, DocDate, FOPartnerID, row.Cost, price, row.VATSumma > 0, MIID, MIRowID, MIID, MIRowID)
                    MTEngine.Income(row.Storage, MIID, MIRowID, row.SyntAcc, CurrCode, row.MTID, row.Quantity, row.Summa, row.VATSumma, row.Summa, row.RowID, FOPartnerID, "", "A", 0, 0, 0, False)

                Next
            ElseIf Not sr.MakeDraft Then
                Dim ARowID As Integer = 0
                For Each row In MTList
                    Dim MIID As Guid = Me.ISN
                    Dim MIRowID As Integer = row.RowID
                    Dim price As Decimal
                    If Not StoredInDb Then
                        ' In archivation mode a new document's RowIDs are reassigned in list
                        ' order, and the new value is used both for MTEngine and for the row
                        ' insert below.
                        If BOS.ArchivationMode Then
                            row.RowID = ARowID
                            MIRowID = row.RowID
                            ARowID += 1
                        End If

                        If row.Quantity <> 0 Then
                            price = ((row.Summa + row.VATSumma) / row.Quantity).RoundAs(2)

                        End If
                        MTEngine.CreateParty(row.MTID, DocDate, FOPartnerID, row.Cost, price, row.VATSumma > 0, MIID, MIRowID, MIID, MIRowID)
                        MTEngine.Income(row.Storage, MIID, MIRowID, row.SyntAcc, CurrCode, row.MTID, row.Quantity, row.Summa, row.VATSumma, row.Summa, row.RowID, FOPartnerID, "", "A", 0, 0, 0, False)
                    Else
                        MTEngine.UpdateParty(FOPartnerID, row.RowID)
                    End If
                Next
                ' After the per-row party updates, a stored document's related rows are updated
                ' with the partner as well.
                If StoredInDb Then
                    MTEngine.UpdateMTHIRows(FOPartnerID, "")
                End If
            End If
        End If
        ' Rows are inserted in list order. @RowNum takes the position 0, 1, 2 and so on, not the
        ' row's RowNum property. Storage is sent as NChar(3) and the account as NVarChar(12).
        If StateNewOrDraftOrDeleted Then
            Dim ListRowNum As Short = 0
            For Each row In MTList
                Using SC As New SqlCommand()
                    SC.Connection = BOS.Connection
                    SC.CommandType = CommandType.StoredProcedure
                    SC.CommandText = "asp_addMTIncomeRemList"
                    With SC
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        .Parameters.Add("@Storage", SqlDbType.NChar, 3).Value = row.Storage
                        .Parameters.Add("@MTID", SqlDbType.Int).Value = row.MTID
                        .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = ListRowNum
                        .Parameters.Add("@Cost", SqlDbType.Money).Value = row.Cost
                        .Parameters.Add("@Quantity", SqlDbType.Money).Value = row.Quantity
                        .Parameters.Add("@Summa", SqlDbType.Money).Value = row.Summa
                        .Parameters.Add("@VATSumma", SqlDbType.Money).Value = row.VATSumma
                        .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAcc
                        .Parameters.Add("@RowID", SqlDbType.Int).Value = row.RowID
                        ListRowNum += 1
                        .ExecuteNonQuery()
                    End With
                End Using
            Next
        End If
        ' The base document is stored last, after the rows and transactions.
        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' Sums the net Summa of every row, without VAT. An empty list gives 0.
    ''' </summary>
    Private Function CalcMTListSumm() As Decimal
        CalcMTListSumm = 0
        For Each row In MTList
            CalcMTListSumm += row.Summa
        Next
    End Function

    ''' <summary>
    ''' Specification rows are physically removed only on a full delete; otherwise only the base
    ''' deletion runs.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If IsFullDelete Then
            DeleteMTIncomeRemList()
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

    Private Sub DeleteMTIncomeRemList()
        Using SC As New SqlCommand
            SC.Connection = BOS.Connection
            SC.CommandType = CommandType.StoredProcedure
            SC.CommandText = "asp_deleteMTIncomeRemList"
            With SC
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds a new, unsaved document through the one-argument constructor, so it has an empty ISN
    ''' and CreateType "1". It copies header fields and row copies owned by the clone, but not
    ''' DocNum or CurrCode.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim res As New MTIncomeRem(BOS)
        res.DocDate = DocDate
        res.Storage = Storage
        res.PartnerCode = PartnerCode
        res.AnalyticGroup1 = AnalyticGroup1
        res.AnalyticGroup2 = AnalyticGroup2
        res.Comment = Comment
        res.MaxRowId = MaxRowId
        For Each Row In Me.MTList
            Dim MT As New MTIncomeRemSpecificationRow(res)
            Row.Clone(MT)
            res.MTList.Add(MT)
        Next
        Return res
    End Function


#Region "Import Export."

    ''' <summary>
    ''' Maps the document to one exchange record: Cost becomes Price, Summa becomes Amount and
    ''' VATSumma becomes VATAmount. MTID, RowID and the descriptive fields are not exported.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim Doc As New Exchange.MTIncomeRem
        With Doc
            .DocumentNumber = Me.DocNum
            .DocumentDate = Me.DocDate
            .Storage = Me.Storage
            .PartnerCode = Me.PartnerCode
            .AnalyticGroup1 = Me.AnalyticGroup1
            .AnalyticGroup2 = Me.AnalyticGroup2
            .Comment = Me.Comment
            .Specification = New List(Of Exchange.MTIncomeRemSpecificationRow)
            Dim Row As Exchange.MTIncomeRemSpecificationRow
            For Each rec In Me.MTList
                Row = New Exchange.MTIncomeRemSpecificationRow
                Row.Storage = rec.Storage
                Row.Code = rec.MTCode
                Row.Quantity = rec.Quantity
                Row.Price = rec.Cost
                Row.Amount = rec.Summa
                Row.VATAmount = rec.VATSumma
                Row.Account = rec.SyntAcc
                .Specification.Add(Row)
            Next
            ' IsDraft is set for deleted documents as well as drafts, since it comes from
            ' IsDraftOrDeleted.
            .IsDraft = Me.IsDraftOrDeleted
            .IsDeleted = Me.IsDeleted
        End With
        Return {Doc}
    End Function

#End Region

End Class

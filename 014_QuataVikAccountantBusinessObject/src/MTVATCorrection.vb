' Records VAT corrections for material parties: each row names a storage, material, account and
' party, and carries the old and new VAT amounts for that party. The constructor takes the VAT
' percent from the server parameters and loads a stored document when given a non-empty key. Load
' reads the rows through a stored procedure and, for drafts, refreshes them from current party
' data. Store validates the rows, posts each row's difference NewVATSumm minus VATSumm through
' MTEngine, rewrites the row list and sets the document sum before calling the base Store.
' StateNewOrDraftOrDeleted, set in the constructor, decides whether rows are revalidated and
' rewritten.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Engines

Public Class MTVATCorrection
    Inherits Document

    ''' <summary>
    ''' Starts from BOS.Params.VAT, is replaced by ParseBody for stored documents, and is copied by
    ''' Clone.
    ''' </summary>
    Public Property VATPercent As Decimal
    ''' <summary>
    ''' Specification rows; Load fills it only while it is empty, so a second Load adds no
    ''' duplicates.
    ''' </summary>
    Public Property MTList As List(Of MTVATCorrectionSpecificationRow)

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        ' Guid.Empty marks a new document, so the other constructor skips Load.
        Me.New(BOS, System.Guid.Empty)
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(BOS, True, "")
        VATPercent = BOS.Params.VAT
        MTList = New List(Of MTVATCorrectionSpecificationRow)()
        If Not isn = Guid.Empty Then
            Load(isn)
        End If
        ' CheckDBCacheRelevance is passed to the row validators; for a posted document it is
        ' False, and the material and account caches are reloaded here instead.
        StateNewOrDraftOrDeleted = Not StoredInDb OrElse IsDraftOrDeleted
        CheckDBCacheRelevance = StateNewOrDraftOrDeleted
        If Not CheckDBCacheRelevance Then
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.Accounts.ReloadIfNecessary()
        End If
    End Sub

    ''' <summary>
    ''' FillBody and ParseBody must use the same "VATPercent" key, or the value is lost when the
    ''' body is read back.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As QuataVik.Core.DocumentBodyWriter)
        CommonFillBody(bodyWriter)
        bodyWriter.WriteDecimal("VATPercent", VATPercent)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As QuataVik.Core.DocumentBodyReader)
        CommonParseBody(bodyReader)
        VATPercent = bodyReader.GetDecimal("VATPercent")
    End Sub

    Public Overrides Sub Load(ByVal isn As Guid)
        MyBase.Load(isn)
        ' Rows already in memory are kept, and the database is not queried again.
        If MTList.Count = 0 Then
            Dim row As MTVATCorrectionSpecificationRow
            Using com = New SqlCommand()
                com.Connection = BOS.Connection
                com.CommandType = CommandType.StoredProcedure
                com.CommandText = "asp_LoadMTVATCorrectionList"
                With com.Parameters
                    .Add("@ISN", SqlDbType.UniqueIdentifier).Value = isn
                End With
                Using reader = com.ExecuteReader()
                    With reader
                        ' Ordinals are resolved once, before the loop; GetOrdinal throws if the
                        ' procedure stops returning one of these columns.
                        Dim ROWNUMindex = .GetOrdinal("fROWNUM")
                        Dim STORAGEindex = .GetOrdinal("fSTORAGE")
                        Dim MTIDindex = .GetOrdinal("fMTID")
                        Dim CODEindex = .GetOrdinal("fMTCODE")
                        Dim NAMEindex = .GetOrdinal("fMTNAME")
                        Dim UNITindex = .GetOrdinal("fUNITBRIEF")
                        Dim UNITFRACTIONindex = .GetOrdinal("fUNITFRACTION")
                        Dim QNTindex = .GetOrdinal("fQUANTITY")
                        Dim EXPMETHODindex = .GetOrdinal("fMTEXPMETHOD")
                        Dim COSTSUMMAindex = .GetOrdinal("fCOSTSUMMA")
                        Dim VATSUMMAindex = .GetOrdinal("fVATSUMMA")
                        Dim NEWVATSUMMAindex = .GetOrdinal("fNEWVATSUMMA")
                        Dim ACCindex = .GetOrdinal("fACC")
                        Dim INDATEindex = .GetOrdinal("fINCOMEDATE")
                        Dim INDOCindex = .GetOrdinal("fINCOMEDOC")
                        Dim INDOCNUMindex = .GetOrdinal("fINCOMEDOCNUM")
                        Dim ROWIDindex = .GetOrdinal("fROWID")
                        Dim PARTYBASEindex = .GetOrdinal("fPARTYBASE")
                        Dim PARTYROWindex = .GetOrdinal("fPARTYROW")
                        Dim PartIDindex = .GetOrdinal("fPARTID")
                        While .Read()
                            row = New MTVATCorrectionSpecificationRow(Me)
                            ' Typed getters need the exact SQL types and throw on NULL; only the
                            ' income date is null-checked.
                            row.RowNum = .GetInt16(ROWNUMindex)
                            row.Storage = .GetString(STORAGEindex)
                            row.MTID = .GetInt32(MTIDindex)
                            row.MTCode = .GetString(CODEindex)
                            row.MTName = .GetString(NAMEindex)
                            row.ExpenseMethod = .GetString(EXPMETHODindex)
                            row.UnitBrief = .GetString(UNITindex)
                            row.UnitFraction = .GetBoolean(UNITFRACTIONindex)
                            row.Quantity = .GetDecimal(QNTindex)
                            row.CostSumm = .GetDecimal(COSTSUMMAindex)
                            row.VATSumm = .GetDecimal(VATSUMMAindex)
                            row.NewVATSumm = .GetDecimal(NEWVATSUMMAindex)
                            row.SyntAcc = .GetString(ACCindex)
                            row.RowID = .GetInt32(ROWIDindex)
                            row.PartyBase = .GetGuid(PARTYBASEindex)
                            row.PartyRow = .GetInt32(PARTYROWindex)
                            ' A PartyRow of -2 reads neither income date nor document, -1 reads
                            ' only the date, and any other value reads both.
                            If row.PartyRow <> -2 Then
                                If .IsDBNull(INDATEindex) Then
                                    row.IncomeDate = Nothing
                                Else
                                    row.IncomeDate = .GetDateTime(INDATEindex)
                                End If
                                If row.PartyRow <> -1 Then
                                    ' The number is stored first and then wrapped: with number
                                    ' "17" the result is the decoded type followed by "  N 17";
                                    ' with a blank number it is the decoded type alone.
                                    row.IncomeDoc = .GetString(INDOCNUMindex)
                                    row.IncomeDoc = modDocs.DecodeDocType(.GetByte(INDOCindex), False) & If(String.IsNullOrWhiteSpace(row.IncomeDoc), "", "  N " & row.IncomeDoc)
                                End If
                            End If
                            row.PartID = .GetInt32(PartIDindex)
                            MTList.Add(row)
                        End While
                    End With
                End Using
            End Using
            ' Only drafts take quantity, cost and VAT sums from current party data; posted
            ' documents keep the stored values.
            If IsDraft Then
                RefreshPartyData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh PartyRow for each row, keyed by party base, party row and account. BOS.CS
    ''' fills it for the row's storage, and its Qty, Summa and VATSumm are copied back onto the row.
    ''' The instance created before the loop is replaced on the first pass.
    ''' </summary>
    Public Sub RefreshPartyData()
        Dim PartyRow = New Engines.MTEngine.PartyRow()
        For Each row In MTList
            PartyRow = New Engines.MTEngine.PartyRow
            PartyRow.Base = row.PartyBase
            PartyRow.Row = row.PartyRow
            PartyRow.SyntAcc = row.SyntAcc
            BOS.CS.RefreshPartyData(PartyRow, row.Storage)
            row.Quantity = PartyRow.Qty
            row.CostSumm = PartyRow.Summa
            row.VATSumm = PartyRow.VATSumm
        Next
    End Sub

    ''' <summary>
    ''' Steps run in order: strip illegal characters, initialize the engine, then check that DocDate
    ''' lies in the working period before anything is written.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As QuataVik.Core.StoreRequest)
        RemoveIllegalChars()
        MTEngine.Initialize()
        BOS.CS.CheckWorkingPeriod(DocDate, True, "Date")
        If StateNewOrDraftOrDeleted Then
            BOS.Cache.Materials.ReloadIfNecessary()
            BOS.Cache.Accounts.ReloadIfNecessary()
            For Each row In MTList
                ' MTID is looked up again from the code before validation, so an edited code takes
                ' effect.
                row.MTID = modDocs.GetMaterialIdFromCode(BOS, row.MTCode, Nothing, False)
            Next
            Core.DocumentGridRow.ValidateList(MTList, "MTList", False)
        End If
        ' When ProcessStoreMode returns True, nothing below runs, including the base Store.
        If Not ProcessStoreMode(sr) Then
            ' A new order number is taken for a document never stored or whose date has changed.
            If Not StoredInDb OrElse DocDate <> OldDocDate Then
                DocOrderNum = GetDocOrderNum()
            End If
            ' Turning a posted, stored document into a draft removes its transactions.
            If sr.MakeDraft AndAlso Not IsDraftOrDeleted AndAlso StoredInDb Then
                MTEngine.DeleteTrans(True)
            End If
            If MTList.Count <> 0 Then
                ' A draft or deleted document being posted gets one correction per row. Example:
                ' VATSumm 20 and NewVATSumm 18 post -2.
                If Not sr.MakeDraft AndAlso IsDraftOrDeleted Then
                    For Each row In MTList
                        MTEngine.VATCorrection(row.PartyBase, row.PartyRow, row.MTID, row.ExpenseMethod, row.Storage,
                                               row.SyntAcc, row.NewVATSumm - row.VATSumm, row.PartID, row.RowID)
                    Next
                ElseIf Not sr.MakeDraft Then
                    ' A new document posted directly posts its rows the same way; an already
                    ' posted, stored document only updates its existing rows.
                    If Not StoredInDb Then
                        For Each row In MTList
                            MTEngine.VATCorrection(row.PartyBase, row.PartyRow, row.MTID, row.ExpenseMethod, row.Storage,
                                                       row.SyntAcc, row.NewVATSumm - row.VATSumm, row.PartID, row.RowID)
                        Next
                    Else
                        MTEngine.UpdateMTHIRows()
                    End If
                End If
                ' Rows are rewritten only in editable states: the stored list is deleted first, so
                ' re-inserting cannot duplicate rows.
                If StateNewOrDraftOrDeleted Then
                    If StoredInDb Then
                        DeleteMTVATCorrectionList()
                    End If
                    ' RowNum is renumbered from 0 in list order; the RowNum values read by Load
                    ' are not reused.
                    Dim NRow As Short = 0
                    For Each row In MTList
                        Using com = New SqlCommand()
                            com.Connection = BOS.Connection
                            com.CommandType = CommandType.StoredProcedure
                            com.CommandText = "asp_addMTVATCorrectionList"
                            With com.Parameters
                                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                                .Add("@RowNum", SqlDbType.SmallInt).Value = NRow
                                .Add("@Storage", SqlDbType.NChar, 3).Value = row.Storage
                                .Add("@MTID", SqlDbType.Int).Value = row.MTID
                                .Add("@Quantity", SqlDbType.Money).Value = row.Quantity
                                .Add("@CostSumma", SqlDbType.Money).Value = row.CostSumm
                                .Add("@VATSumma", SqlDbType.Money).Value = row.VATSumm
                                .Add("@NewVATSumma", SqlDbType.Money).Value = row.NewVATSumm
                                .Add("@Acc", SqlDbType.NVarChar, 12).Value = row.SyntAcc
                                .Add("@RowID", SqlDbType.Int).Value = row.RowID
                                .Add("@PartyBase", SqlDbType.UniqueIdentifier).Value = row.PartyBase
                                .Add("@PartyRow", SqlDbType.Int).Value = row.PartyRow
                            End With
                            ' The value for @RowNum is already bound, so incrementing before the
                            ' execute does not shift numbering.
                            NRow += CType(1, Short)
                            com.ExecuteNonQuery()
                        End Using
                    Next
                End If
                ' The document sum is the total VAT difference. Example: rows 20 to 18 and 10 to
                ' 12.5 give -2 + 2.5 = 0.5. Summ is left unchanged when there are no rows.
                Summ = MTList.Sum(Function(row) row.NewVATSumm - row.VATSumm).RoundAs(2)
            End If
            MyBase.Store(sr)
        End If
    End Sub

    ''' <summary>
    ''' The row list is deleted only on a full delete; otherwise the rows stay for the base Delete
    ''' to handle.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal fullDelete As Boolean = False)
        If fullDelete Then
            DeleteMTVATCorrectionList()
        End If
        MyBase.Delete(fullDelete)
    End Sub

    Private Sub DeleteMTVATCorrectionList()
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deleteMTVATCorrectionList"
            With cmd.Parameters
                .Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
            End With
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds an unsaved copy: the one-argument constructor loads nothing, so only the header
    ''' fields and rows copied here carry over.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        Dim MTVC = New MTVATCorrection(BOS)
        With MTVC
            .VATPercent = VATPercent
            .AnalyticGroup1 = AnalyticGroup1
            .AnalyticGroup2 = AnalyticGroup2
            .Comment = Comment
            For Each row In MTList
                ' Each copied row gets the clone as its owner, so its validators use the clone's
                ' state.
                Dim MTVCR = New MTVATCorrectionSpecificationRow(MTVC)
                row.Clone(MTVCR)
                MTVC.MTList.Add(MTVCR)
            Next
            ' Entries are copied only when the parameter allows it and the source entries were
            ' edited by hand.
            If BOS.Params.CopyDocumentEntries AndAlso EntryState = EntryStates.ManualEdited AndAlso GetStoredEntriesList.Count > 0 Then
                For Each entry In GetStoredEntriesList
                    .AddNewEntry(entry.Clone(MTVC))
                Next
            End If
        End With
        Return MTVC
    End Function

    ''' <summary>
    ''' Grid row of the specification; changes to the code, quantity, account and new VAT clear
    ''' their force-validation bits through the setters.
    ''' </summary>
    Public Class MTVATCorrectionSpecificationRow
        Inherits Core.DocumentGridRow

        <Core.DocumentGridColumn("RowNum")>
        Public Property RowNum As Short
        <Core.DocumentGridColumn("Storage")>
        Public Property Storage As String = ""
        Dim _mtCode As String = String.Empty
        <Core.DocumentGridColumn("Code")>
        Public Property MTCode As String
            Set(ByVal Value As String)
                ' The bit is cleared only when the value really changes; setting the same value
                ' leaves it as it is.
                If _mtCode <> Value Then
                    ResetForceValidationBit("MTCode")
                    _mtCode = Value
                End If
            End Set
            Get
                Return _mtCode
            End Get
        End Property
        <Core.DocumentGridColumn("MTID")>
        Public Property MTID As Integer = -1
        Dim _quantity As Decimal = 0
        <Core.DocumentGridColumn("Quantity")>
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
        <Core.DocumentGridColumn("Summa")>
        Public Property Summa() As Decimal
        Dim _SyntAcc As String = String.Empty
        <Core.DocumentGridColumn("SyntAcc")>
        Public Property SyntAcc As String
            Set(ByVal Value As String)
                If _SyntAcc <> Value Then
                    ResetForceValidationBit("SyntAcc")
                    _SyntAcc = Value
                End If
            End Set
            Get
                Return _SyntAcc
            End Get
        End Property
        <Core.DocumentGridColumn("CostSumm")>
        Public Property CostSumm() As Decimal
        <Core.DocumentGridColumn("VATSumm")>
        Public Property VATSumm() As Decimal
        Dim _newVATSum As Decimal = 0
        <Core.DocumentGridColumn("NewVATSumm")>
        Public Property NewVATSumm() As Decimal
            Get
                Return _newVATSum
            End Get
            Set(ByVal value As Decimal)
                If _newVATSum <> value Then
                    ResetForceValidationBit("NewVATSumm")
                    _newVATSum = value
                End If
            End Set
        End Property
        <Core.DocumentGridColumn("IncomeDate")>
        Public Property IncomeDate As Date?
        <Core.DocumentGridColumn("IncomeDoc")>
        Public Property IncomeDoc As String = ""
        <Core.DocumentGridColumn("RowID")>
        Public Property RowID As Integer
        <Core.DocumentGridColumn("PartyBase")>
        Public Property PartyBase As Guid
        <Core.DocumentGridColumn("PartyRow")>
        Public Property PartyRow As Integer
        <Core.DocumentGridColumn("PartID")>
        Public Property PartID As Integer

        Public Property MTName As String = ""
        Public Property ExpenseMethod As String = ""
        Public Property UnitBrief As String = ""
        Public Property UnitFraction As Boolean = False

        ''' <summary>
        ''' Registers the four validators once per row type, keyed by property name to match the
        ''' setters' ResetForceValidationBit calls.
        ''' </summary>
        Shared Sub New()
            DocumentGridRow.RegisterPropertyValidators(GetType(MTVATCorrectionSpecificationRow), True,
                New Dictionary(Of String, Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)) From
                {
                   {"MTCode", New Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)(AddressOf ValidateCode)},
                   {"Quantity", New Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)(AddressOf ValidateQuantity)},
                   {"SyntAcc", New Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)(AddressOf ValidateSyntAcc)},
                   {"NewVATSumm", New Action(Of Core.DocumentGridRow, DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)(AddressOf ValidateNewVATSumm)}
                })

        End Sub

        Public Sub New(ByVal po As Core.PersistableObject)
            MyBase.New(po)
        End Sub

        Private Shared Sub ValidateCode(ByVal row As MTVATCorrectionSpecificationRow,
                                        ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.EmptyStringValidate(row.MTCode, info, Core.Resources.Code)
            ' An empty code is already critical, so the material lookup is skipped.
            If info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical Then Exit Sub
            PropertyValidator.ValidateMaterial(row.PO.BOSBase, row.MTCode, info, row.PO.CheckDBCacheRelevance)
        End Sub

        Private Shared Sub ValidateQuantity(ByVal row As MTVATCorrectionSpecificationRow,
                                            ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.PositiveValidate(row.Quantity, info, Core.Resources.Quantity)
            ' Example: quantity 2.5 for a unit without fractions gives Fix 2, which differs, so
            ' the row is marked critical.
            If Not row.UnitFraction AndAlso row.Quantity <> Fix(row.Quantity) Then
                info.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical
                info.ErrorText = String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, row.MTCode)
            End If
        End Sub

        Private Shared Sub ValidateSyntAcc(ByVal row As MTVATCorrectionSpecificationRow,
                                           ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            Core.PropertyValidators.EmptyStringValidate(row.SyntAcc, info, Core.Resources.Account)
            ' A blank account was already reported by the empty-string check, so the leaf-account
            ' check is skipped.
            If String.IsNullOrWhiteSpace(row.SyntAcc) Then Exit Sub
            PropertyValidator.ValidateLeafAccount(row.PO.BOSBase, row.SyntAcc, info, row.PO.CheckDBCacheRelevance)
        End Sub

        Private Shared Sub ValidateNewVATSumm(ByVal row As MTVATCorrectionSpecificationRow,
                                              ByVal info As DevExpress.XtraEditors.DXErrorProvider.ErrorInfo)
            ' The new VAT amount is checked only for being positive; the old VATSumm has no
            ' validator.
            Core.PropertyValidators.PositiveValidate(row.NewVATSumm, info, Resources.Resources.NewVATAmount)
        End Sub
    End Class
End Class

' Holds one shared, lazily built table of per-type settings for the accounting business objects,
' filled once from the static constructor. Initialize registers each concrete type with a
' DocumentProperties record, and Register derives the draft and entry flags from that record's
' document type code. The instance properties then look up the object's runtime type in that
' table, so any object answers the same way as every other object of its class. Types registered
' without a document type act as directories and carry only a log id. A separate plain row type
' carries goods lines for a document grid.
Imports QuataVik.Core

Public Class AccountantPersistableObject
    Inherits PersistableObject
    ''' <summary>
    ''' Kept as well as being passed to the base constructor, so subclasses can reach the server
    ''' without going through the base class.
    ''' </summary>
    Protected BOS As BusinessObjectsServer

    Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
        Me.BOS = BOS
    End Sub

    ''' <summary>
    ''' Keyed by exact runtime type and shared by all instances. Every property getter below indexes
    ''' it with Me.GetType, so a subclass that was never registered throws a KeyNotFoundException on
    ''' first access.
    ''' </summary>
    Protected Friend Shared Properties As Dictionary(Of Type, DocumentProperties)
    ''' <summary>
    ''' Holds only the document-based entries, keyed by document type, and shares the same
    ''' DocumentProperties objects as Properties.
    ''' </summary>
    Protected Friend Shared DocProperties As Dictionary(Of DocumentType, DocumentProperties)
    Shared Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' The Nothing check makes any later call a no-op. Without it, a second run would rebuild the
    ''' maps and re-add the same keys.
    ''' </summary>
    Friend Shared Sub Initialize()
        If Properties Is Nothing Then
            Properties = New Dictionary(Of Type, DocumentProperties)
            DocProperties = New Dictionary(Of DocumentType, DocumentProperties)

            ' Entries with no DocType keep code 0. Register then clears all four flags, so these
            ' objects are not document-based and are not added to DocProperties.
            Register(GetType(SyntheticAccount), New DocumentProperties())
            ' DirLogID is set only on these directory entries. All the others keep the default 0,
            ' which DirectoryLogID returns for them.
            Register(GetType(Partner), New DocumentProperties() With {.DirLogID = 1})
            Register(GetType(Service), New DocumentProperties() With {.DirLogID = 2})
            Register(GetType(Material), New DocumentProperties() With {.DirLogID = 3})
            Register(GetType(Employee), New DocumentProperties() With {.DirLogID = 4})
            Register(GetType(AccountingDatabase), New DocumentProperties())
            Register(GetType(PatternDefinition), New DocumentProperties())

            Register(GetType(MemOrder), New DocumentProperties() With {.DocType = DocumentType.MemOrderDoc})
            Register(GetType(PayOrd), New DocumentProperties() With {.DocType = DocumentType.PayOrdDoc})
            Register(GetType(CashIn), New DocumentProperties() With {.DocType = DocumentType.CashInDoc})
            Register(GetType(CashOut), New DocumentProperties() With {.DocType = DocumentType.CashOutDoc})
            Register(GetType(MTInvoiceGE), New DocumentProperties() With {.DocType = DocumentType.MTInvoiceDoc})
            Register(GetType(MTInvoiceUnitGE), New DocumentProperties() With {.DocType = DocumentType.MTInvoiceUnitGEDoc})
            Register(GetType(MTReturnToSupplierGE), New DocumentProperties() With {.DocType = DocumentType.MTReturnToSupplierDoc})
            Register(GetType(MTIncomeGE), New DocumentProperties() With {.DocType = DocumentType.MTIncomeDoc})
            Register(GetType(MTMoveGE), New DocumentProperties() With {.DocType = DocumentType.MTMoveDoc})
            Register(GetType(MTInvoiceRetailGE), New DocumentProperties() With {.DocType = DocumentType.MTInvoiceRetailDoc})
            Register(GetType(MTReturnFromCustomer), New DocumentProperties() With {.DocType = DocumentType.MTReturnFromCustomerDoc})
            Register(GetType(InvoiceForPay), New DocumentProperties() With {.DocType = DocumentType.InvoiceForPayDoc})
            Register(GetType(Reconciliation), New DocumentProperties() With {.DocType = DocumentType.ReconciliationDoc})
            Register(GetType(MTIncomeRem), New DocumentProperties() With {.DocType = DocumentType.MTIncomeRemDoc})
            Register(GetType(MTExpense), New DocumentProperties() With {.DocType = DocumentType.MTExpenseDoc})
            Register(GetType(CurrencyConversion), New DocumentProperties() With {.DocType = DocumentType.CurrencyConversionDoc})
            Register(GetType(QWIncome), New DocumentProperties() With {.DocType = DocumentType.QWIncomeDoc})
            Register(GetType(QWIncomeRem), New DocumentProperties() With {.DocType = DocumentType.QWIncomeRemDoc})
            Register(GetType(QWExploit), New DocumentProperties() With {.DocType = DocumentType.QWExploitDoc})
            Register(GetType(QWMove), New DocumentProperties() With {.DocType = DocumentType.QWMoveDoc})
            Register(GetType(QWOff), New DocumentProperties() With {.DocType = DocumentType.QWOffDoc})
            Register(GetType(MTRevaluation), New DocumentProperties() With {.DocType = DocumentType.MTRevaluationDoc})
            Register(GetType(MTVATCorrection), New DocumentProperties() With {.DocType = DocumentType.MTVATCorrectionDoc})
            Register(GetType(MTOverheadExp), New DocumentProperties() With {.DocType = DocumentType.MTOverheadExpDoc})
            Register(GetType(MTImportDeclaration), New DocumentProperties() With {.DocType = DocumentType.MTImportDeclarationDoc})
            Register(GetType(MTStockTaking), New DocumentProperties() With {.DocType = DocumentType.MTStockTakingDoc})
            Register(GetType(MTComplectation), New DocumentProperties() With {.DocType = DocumentType.MTComplectationDoc})
            Register(GetType(MTDecomplectation), New DocumentProperties() With {.DocType = DocumentType.MTDeComplectationDoc})
            Register(GetType(FAStockTaking), New DocumentProperties() With {.DocType = DocumentType.FAStockTakingDoc})
            Register(GetType(ReceivedService), New DocumentProperties() With {.DocType = DocumentType.ReceivedServiceDoc})
            Register(GetType(SyntAccRevaluation), New DocumentProperties() With {.DocType = DocumentType.SyntAccRevaluationDoc})
            Register(GetType(PartnerRevaluation), New DocumentProperties() With {.DocType = DocumentType.PartnerRevaluationDoc})
            Register(GetType(SyntAccPartGroupRevaluation), New DocumentProperties() With {.DocType = DocumentType.SyntAccPartGroupRevaluationDoc})

            Register(GetType(InvNum), New DocumentProperties() With {.DocType = DocumentType.FAPUR_PurchaseDoc})
            Register(GetType(FAPPP_PurchasePutting), New DocumentProperties() With {.DocType = DocumentType.FAPPP_PurchasePuttingDoc})
            Register(GetType(FAPIO_PuttingIntoOperation), New DocumentProperties() With {.DocType = DocumentType.FAPIO_PuttingIntoOperationDoc})
            Register(GetType(FAAMT_Amortisation), New DocumentProperties() With {.DocType = DocumentType.FAAMT_AmortisationDoc})
            Register(GetType(FAMOV_Movement), New DocumentProperties() With {.DocType = DocumentType.FAMOV_MovementDoc})
            Register(GetType(FATMP_TemporaryDemounting), New DocumentProperties() With {.DocType = DocumentType.FATMP_TemporaryDemountingDoc})
            Register(GetType(FARIO_ReturnInOperation), New DocumentProperties() With {.DocType = DocumentType.FARIO_ReturnInOperationDoc})
            Register(GetType(FAREC_Reconstruction), New DocumentProperties() With {.DocType = DocumentType.FAREC_ReconstructionDoc})
            Register(GetType(FARVL_Revaluation), New DocumentProperties() With {.DocType = DocumentType.FARVL_RevaluationDoc})
            Register(GetType(FAPRT_PartialLiquidation), New DocumentProperties() With {.DocType = DocumentType.FAPRT_PartialLiquidationDoc})
            Register(GetType(FASTR_StartDate), New DocumentProperties() With {.DocType = DocumentType.FASTR_StartDateDoc})
            Register(GetType(FAOFF_WriteOff), New DocumentProperties() With {.DocType = DocumentType.FAOFF_WriteOffDoc})

            Register(GetType(WG_ConstFeeHold), New DocumentProperties() With {.DocType = DocumentType.WG_ConstFeeHoldDoc})
            Register(GetType(WG_AutoFeeHold), New DocumentProperties() With {.DocType = DocumentType.WG_AutoFeeHoldDoc})
            Register(GetType(WG_SocBenefitCalc), New DocumentProperties() With {.DocType = DocumentType.WG_SocBenefitCalcDoc})
            Register(GetType(WG_Absences), New DocumentProperties() With {.DocType = DocumentType.WG_AbsencesDoc})
            Register(GetType(WG_Payments), New DocumentProperties() With {.DocType = DocumentType.WG_PaymentDoc})
            Register(GetType(WG_PaymentsFromAccount), New DocumentProperties() With {.DocType = DocumentType.WG_PaymentsFromAccDoc})
            Register(GetType(WG_SyntEntries), New DocumentProperties() With {.DocType = DocumentType.WG_SyntEntriesDoc})

            Register(GetType(HR_InOrder), New DocumentProperties() With {.DocType = DocumentType.HR_InOrderDoc})
            Register(GetType(HR_TransferOrder), New DocumentProperties() With {.DocType = DocumentType.HR_TransferOrderDoc})
            Register(GetType(HR_OffOrder), New DocumentProperties() With {.DocType = DocumentType.HR_OffOrderDoc})
            Register(GetType(WG_AffirmWages), New DocumentProperties() With {.DocType = DocumentType.WG_AffirmWages})
        End If
    End Sub

    ''' <summary>
    ''' Changes the passed record in place before storing it. The flags are derived in a fixed order
    ''' because each later rule reads the results of the earlier ones. Add throws on a repeated type
    ''' or a repeated document type, so each class and each code can be registered only once.
    ''' </summary>
    Private Shared Sub Register(ByVal mType As Type, ByVal DocProp As DocumentProperties)
        With DocProp
            ' Code 0 means a directory-style object. For example, Partner gets AllowStoreAsDraft,
            ' AllowCreateAnyEntries, AllowGenerateSystemEntries and
            ' AllowRegenerateSystemEntriesWhenStoreAsDraft all False, with DirLogID 1.
            If .DocType = 0 Then
                .AllowStoreAsDraft = False
                .AllowCreateAnyEntries = False
                .AllowGenerateSystemEntries = False
                .AllowRegenerateSystemEntriesWhenStoreAsDraft = False
            Else
                ' Codes are compared as Short values against the listed numbers. A code in the
                ' list loses draft storage but keeps its other defaults for the rules below.
                If .DocType.Inlist(New Short() {56, 59, 90, 92, 91, 50}) Then .AllowStoreAsDraft = False
                If .DocType.Inlist(New Short() {77, 79, 18, 16, 74, 75, 51, 52, 54, 56, 90, 92, 91, 50}) Then .AllowCreateAnyEntries = False
                ' Handled by enum name rather than by number, and it clears both draft storage and
                ' entry creation.
                If .DocType = DocumentType.MTInvoiceUnitGEDoc Then
                    .AllowCreateAnyEntries = False
                    .AllowStoreAsDraft = False
                End If
                ' Must run after the two rules above, since it reads AllowCreateAnyEntries. A type
                ' that cannot create any entries can never generate system entries. MemOrder and
                ' MTVATCorrection lose system entries even though they may still create entries.
                If (Not .AllowCreateAnyEntries) OrElse .DocType = DocumentType.MemOrderDoc OrElse .DocType = DocumentType.MTVATCorrectionDoc Then .AllowGenerateSystemEntries = False
                If (Not .AllowStoreAsDraft OrElse Not .AllowCreateAnyEntries OrElse Not .AllowGenerateSystemEntries) OrElse _
                    .DocType.Inlist(New Short() {5, 7, 8, 11, 12, 13, 17, 78, 20, 15, 80, _
                                                 72, 73, 33, 34, 35, 36, 37, 38, 39, 40, 41, 42}) Then
                    If Not .DocType.Inlist(New Short() {59, 57, 58}) Then _
                        .AllowRegenerateSystemEntriesWhenStoreAsDraft = False
                End If
                ' Only reached for non-zero codes, so DocProperties never has a key of 0.
                DocProperties.Add(.DocType, DocProp)
            End If
            Properties.Add(mType, DocProp)
        End With
    End Sub

    ''' <summary>
    ''' All of these getters read the shared record rather than instance state, so the value cannot
    ''' differ between two objects of the same class.
    ''' </summary>
    Public Overrides ReadOnly Property AllowStoreAsDraft As Boolean
        Get
            Return Properties(Me.GetType).AllowStoreAsDraft
        End Get
    End Property

    Public ReadOnly Property AllowCreateAnyEntries As Boolean
        Get
            Return Properties(Me.GetType).AllowCreateAnyEntries
        End Get
    End Property

    Public ReadOnly Property AllowGenerateSystemEntries As Boolean
        Get
            Return Properties(Me.GetType).AllowGenerateSystemEntries
        End Get
    End Property

    Public ReadOnly Property AllowRegenerateSystemEntriesWhenStoreAsDraft As Boolean
        Get
            Return Properties(Me.GetType).AllowRegenerateSystemEntriesWhenStoreAsDraft
        End Get
    End Property

    Public ReadOnly Property DocType As DocumentType
        Get
            Return Properties(Me.GetType).DocType
        End Get
    End Property

    ''' <summary>
    ''' Derived from the stored code. It is True exactly for the entries registered with a DocType
    ''' and False for directory and other code-0 types.
    ''' </summary>
    Public Overrides ReadOnly Property DocBased As Boolean
        Get
            Return DocType <> 0
        End Get
    End Property

    Public Overrides ReadOnly Property DirectoryLogID As Byte
        Get
            Return Properties(Me.GetType).DirLogID
        End Get
    End Property

    ''' <summary>
    ''' Overloads the base Delete by signature. With the default False, nothing is done at this
    ''' level. Only a full delete calls the base DeleteFromAttachments.
    ''' </summary>
    Public Overridable Overloads Sub Delete(Optional ByVal isFullDelete As Boolean = False)
        If isFullDelete Then MyBase.DeleteFromAttachments()
    End Sub
End Class

''' <summary>
''' Mutable settings record. New instances start permissive, with every Allow flag True, DocType 0
''' and DirLogID 0. Register narrows the flags before the record is stored.
''' </summary>
Public Class DocumentProperties
    ''' <summary>
    ''' Zero is the sentinel for "not document-based" that Register and DocBased both test.
    ''' </summary>
    Public Property DocType As DocumentType = CType(0, DocumentType)
    Public Property AllowStoreAsDraft As Boolean = True
    Public Property AllowCreateAnyEntries As Boolean = True
    Public Property AllowGenerateSystemEntries As Boolean = True
    Public Property AllowRegenerateSystemEntriesWhenStoreAsDraft As Boolean = True
    Public Property DirLogID As Byte = 0
End Class

''' <summary>
''' A flat data row for a document grid, with no behaviour of its own. Text fields start as empty
''' strings, so a new row holds no Nothing text values.
''' </summary>
Public Class RSWayBillGoodsRow
    Inherits DocumentGridRow
    Property Id As Long
    Property Code As String = ""
    Property Name As String = ""
    Property UnitId As Integer
    Property UnitText As String = ""
    Property Quantity As Decimal
    Property Price As Decimal
    Property Amount As Decimal
    Property BarCode As String = ""
    Property QuantityExt As Decimal
    Property VATType As String = ""
    ''' <summary>
    ''' Defaults to 1 rather than 0, so a row whose coefficient is never set still holds a non-zero
    ''' value.
    ''' </summary>
    Property Coeff As Decimal = 1
    ''' <summary>
    ''' The InternalItem fields sit apart from Id, Code and Name. Those fields describe the line as
    ''' received, while these hold a matched local item with its own code, caption and unit texts.
    ''' </summary>
    Property InternalItemID As Integer
    Property InternalItemCode As String = ""
    Property InternalItemCaption As String = ""
    Property InternalItemUnit As String = ""
    Property InternalItemUnitName As String = ""
End Class

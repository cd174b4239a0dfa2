' Dialog window tied to an owning invoice window that works with the invoice's specification rows
' and its list of selected parties. Each constructor copies the caller's document settings into
' private fields and clones the document's selected parties into a list owned by this window. Only
' after that does it call InnerInitialize, so that step can read every field. The many
' document-specific fields come in groups of document, specification list and source row; the
' shown constructors fill only the invoice group and leave the rest at their defaults.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports DevExpress.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.GeExtention
Imports QuataVik.Accountant.WPFClients
Imports QuataVik.Core
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports QuataVik.Accountant.BusinessObjects.Kp

Partial Public Class MTQWSelectPartyWindow
    Inherits DXWindow

    Public Property AddedRows As Integer

    ''' <summary>
    ''' Declared WithEvents so that handler methods can attach to the grid and its table view
    ''' through Handles clauses.
    ''' </summary>
    Private WithEvents PartiesGrid As DocumentGridControl
    Private WithEvents PartiesTableView As DevExpress.Xpf.Grid.TableView

    Private MTCodeSelectedPartiesList As List(Of MTEngine.PartyRow)
    ''' <summary>
    ''' A new list, so adding or removing entries here leaves the document's own list untouched;
    ''' both constructors fill it with one Clone() per document row, in the same order.
    ''' </summary>
    Private mMTExpDocSelectedPartiesList As List(Of MTEngine.PartyRow)


    Private Const RegistryKey As String = "MTQWSelectPartyWindow"

#Region "Constructors"
    ''' <summary>
    ''' Constructor for a wholesale invoice owner. InitializeComponent runs first so the XAML
    ''' elements exist, and InnerInitialize runs last so every field below is set before it reads
    ''' them.
    ''' </summary>
    Public Sub New(Mode As DialogWindowMode,
                   InvoiceWindow As MTInvoiceGEWindow,
                   DocDate As Date,
                   Storage As String,
                   CurrCode As String,
                   DiscountPercent As Decimal,
                   IsEnableVAT As Boolean,
                   IsUseDiscount As Boolean,
                   MaxRowId As Integer,
                   VATType As String,
                   MTInvoicesList As BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow),
                   MTInvoiceGrid As DocumentGridControl,
                   Optional ByVal SourceRow As MTInvoiceRetail.MTInvoiceSpecificationRow = Nothing)
        InitializeComponent()

        mMode = Mode
        mDocDate = DocDate
        mStorage = Storage
        mCurrCode = CurrCode
        mDiscountPercent = DiscountPercent
        mIsEnableVAT = IsEnableVAT
        mIsUseDiscount = IsUseDiscount
        ' Computed once here: true only when the document is stored in the database and is neither
        ' a draft nor deleted; later changes to the document's state are not picked up.
        IsStoreInDbAndAlsoNotIsDraft = InvoiceWindow.Doc.StoredInDb AndAlso Not InvoiceWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        mMTInvoicesList = MTInvoicesList
        mMTDocGrid = MTInvoiceGrid

        mMTInvoiceDoc = InvoiceWindow.Doc

        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)

        ' The DirectCast throws InvalidCastException unless Doc is an MTInvoiceRetail, and For
        ' Each throws if the party list is Nothing, so the owner must supply both.
        For Each Party As MTEngine.PartyRow In DirectCast(InvoiceWindow.Doc, MTInvoiceRetail).MTExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(Party.Clone())
        Next
        mDocType = mMTInvoiceDoc.DocType

        ' Only this constructor sets the flag; the retail constructor leaves it at its False
        ' initializer, which is how later code can tell the two owners apart.
        IsDocTypeInvoice = True
        Me.Owner = InvoiceWindow
        mMTInvoiceSourceRow = SourceRow
        ' True when the optional SourceRow argument was omitted, since its default is Nothing.
        IsNothingSourceRow = SourceRow Is Nothing

        InnerInitialize()

    End Sub

    ''' <summary>
    ''' Constructor for a retail invoice owner. It takes no currency code, so mCurrCode keeps its
    ''' field initializer, and it fills mMTInvoiceRetailDoc instead of mMTInvoiceDoc.
    ''' </summary>
    Public Sub New(mode As DialogWindowMode,
                   InvoiceWindow As MTInvoiceRetailGEWindow,
                   DocDate As Date,
                   Storage As String,
                   DiscountPercent As Decimal,
                   IsEnableVAT As Boolean,
                   IsUseDiscount As Boolean,
                   MaxRowId As Integer,
                   MTInvoicesList As BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow),
                   MTInvoiceGrid As DocumentGridControl,
                   Optional ByVal SourceRow As MTInvoiceRetail.MTInvoiceSpecificationRow = Nothing)
        InitializeComponent()

        mMode = mode
        mDocDate = DocDate
        mStorage = Storage
        mDiscountPercent = DiscountPercent
        mIsEnableVAT = IsEnableVAT
        mIsUseDiscount = IsUseDiscount
        IsStoreInDbAndAlsoNotIsDraft = InvoiceWindow.Doc.StoredInDb AndAlso Not InvoiceWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        mMTInvoicesList = MTInvoicesList
        mMTDocGrid = MTInvoiceGrid

        mMTInvoiceRetailDoc = InvoiceWindow.Doc
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        For Each Party As MTEngine.PartyRow In DirectCast(InvoiceWindow.Doc, MTInvoiceRetail).MTExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(Party.Clone())
        Next
        mDocType = mMTInvoiceRetailDoc.DocType

        ' Making the invoice window the WPF Owner keeps this dialog above it and minimizes or
        ' closes it along with the owner.
        Me.Owner = InvoiceWindow
        mMTInvoiceSourceRow = SourceRow
        IsNothingSourceRow = SourceRow Is Nothing

        InnerInitialize()

    End Sub


#End Region

    Private WithEvents DD_ItemType As DropDownControl
    Private WithEvents DD_Storage As DropDownControl
    Private WithEvents DD_FADep As DropDownControl
    Private WithEvents DD_Empl As DropDownControl
    Private WithEvents DD_ItemCode As DropDownControl
    Private TE_ItemName As TextEditExt
    Private TE_Unit As TextEditExt
    Private WithEvents CE_Quantity As PopupCalcEditExt
    Private WithEvents CE_InitPrice As PopupCalcEditExt
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    Private WithEvents CE_DiscountPrice As PopupCalcEditExt
    Private WithEvents CE_Summa As PopupCalcEditExt
    Private WithEvents CHK_VAT As CheckEditExt
    Private WithEvents CHK_Party As CheckEditExt
    Private LI_CHK_Party As LayoutItemWithRequired
    Private DD_ExpSyntAcc As DropDownControl
    Private DD_IncSyntAcc As DropDownControl
    Private AvailableQuantityCol As DocumentGridColumn
    Private ExpQuantityCol As DocumentGridColumn

    Private mMode As DialogWindowMode
    Private mDocDate As Date
    ''' <summary>
    ''' Field initializers run before the constructor body, so the wholesale constructor replaces
    ''' this value with its CurrCode argument while the retail one keeps it.
    ''' </summary>
    Private mCurrCode As String = Main.BOS.NCC()
    ''' <summary>
    ''' Both constructors overwrite this default with the caller's discount percent.
    ''' </summary>
    Private mDiscountPercent As Decimal = 0
    Private mOldItemCode As String = ""
    Private mDocType As DocumentType
    Private mMTDocGrid As DocumentGridControl
    Private IsStoreInDbAndAlsoNotIsDraft As Boolean
    ''' <summary>
    ''' No shown code assigns these mode and document-type flags, so they keep their declared
    ''' defaults, which are False where none is given.
    ''' </summary>
    Private IsAllowAddRowAndNotViewMode As Boolean
    Private IsDocTypeInvoice As Boolean = False
    Private IsDocTypeInvoiceOrRetail As Boolean = False
    Private IsDocTypeMtRetToSup As Boolean = False
    Private IsDocTypeQW As Boolean = False
    Private IsEditableMode As Boolean
    Private IsChangedQuantityFromGrid As Boolean = False
    Private IsNothingSourceRow As Boolean
    ''' <summary>
    ''' Only one of these two document fields is set per instance, depending on which constructor
    ''' ran; the other stays Nothing.
    ''' </summary>
    Private mMTInvoiceDoc As MTInvoiceGE
    Private mMTInvoiceRetailDoc As MTInvoiceRetailGE
    Private mMTMoveDoc As MTMoveGE
    Private mMTRetToSupDoc As MTReturnToSupplierGE
    ''' <summary>
    ''' Each further document kind gets three fields: the document, its bound list of specification
    ''' rows, and the row being edited. In the shown constructors all of these stay Nothing.
    ''' </summary>
    Private mMTRetToSupList As BindingList(Of MTReturnToSupplierGE.MTRetToSupSpecificationRow)
    Private mMTRetToSupSourceRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow
    ''' <summary>
    ''' Shared with the caller rather than copied, so any rows this window adds or removes in this
    ''' BindingList appear in the invoice's own specification list.
    ''' </summary>
    Private mMTInvoicesList As BindingList(Of MTInvoiceRetail.MTInvoiceSpecificationRow)
    Private mMTInvoiceSourceRow As MTInvoiceRetail.MTInvoiceSpecificationRow
    Private mIsEnableVAT As Boolean = False
    Private mIsUseDiscount As Boolean
    Private mMTExpenseDoc As MTExpense
    Private mMTExpenseList As BindingList(Of MTExpense.MTExpenseSpecificationRow)
    Private mMTExpenseSourceRow As MTExpense.MTExpenseSpecificationRow
    Private mMTMoveList As BindingList(Of MTMove.MTMoveSpecificationRow)
    Private mMTMoveSourceRow As MTMove.MTMoveSpecificationRow
    Private mPriceListType As String = ""
    Private qwExploitDoc As QWExploit
    Private qwExploitList As BindingList(Of QWExploit.QWExploitSpecificationRow)
    Private mQWExploitSourceRow As QWExploit.QWExploitSpecificationRow
    Private mDepartmentExpenseAcc As String = ""
    Private mtComplectationDoc As MTComplectation
    Private mtComplectationList As BindingList(Of MTComplectation.MTComplectationSpecificationRow)
    Private mMTComplectationSourceRow As MTComplectation.MTComplectationSpecificationRow
    Private mQWMoveDoc As QWMove
    Private mQWMoveList As BindingList(Of QWMove.QWMoveSpecificationRow)
    Private mQWMoveSourceRow As QWMove.QWMoveSpecificationRow
    ''' <summary>
    ''' Last group, for the off-write document, with the same document, list and source row pattern;
    ''' it stays Nothing when an invoice constructor is used.
    ''' </summary>
    Private mQWOffDoc As QWOff
    Private mQWOffList As BindingList(Of QWOff.QWOffSpecificationRow)
    Private mQWOffSourceRow As QWOff.QWOffSpecificationRow

End Class

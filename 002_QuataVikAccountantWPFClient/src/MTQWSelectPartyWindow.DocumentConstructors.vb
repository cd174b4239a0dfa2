' Provides seven constructors for a party-selection dialog, one for each kind of owning document
' window. Each constructor copies the caller's date, context values, specification list, grid and
' optional source row into fields. It records whether the document is stored and not a draft, and
' makes the calling window the owner. The fields shared by all kinds, mMTDocGrid and
' mMTExpDocSelectedPartiesList, are filled the same way each time, while only the document, list
' and source-row fields for the given kind are assigned and the rest keep their defaults. Every
' constructor ends with InnerInitialize, so it runs after all of these fields are set.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports System.ComponentModel

Partial Public Class MTQWSelectPartyWindow
    Inherits DevExpress.Xpf.Core.DXWindow

#Region "Properties"

#Region "MT Move"
#End Region

#Region "MT Return To Supplier"

#End Region

#Region "MT Expense"
#End Region

#Region "MT Move"
#End Region

#Region "MT Expense And Move"
#End Region
#Region "QW Exploit"
#End Region

#Region "MT Complectation"
#End Region
#Region "QW Move"
#End Region
#Region "QW Off"
#End Region

#End Region
#Region "Support Methods"

#Region "MT Move"
    ''' <summary>
    ''' Used for MTMove documents, and the only constructor that takes a price list type, which is
    ''' kept in mPriceListType.
    ''' </summary>
    Public Sub New(ByVal mode As DialogWindowMode, ByVal MoveWindow As MTMoveGEWindow, ByVal DocDate As Date, ByVal Storage As String, ByVal PriceListType As String, ByVal MaxRowId As Integer, ByVal MTMoveList As BindingList(Of MTMove.MTMoveSpecificationRow), ByVal MTMoveGrid As DocumentGridControl, Optional ByVal SourceRow As MTMove.MTMoveSpecificationRow = Nothing)
        InitializeComponent()
        mMode = mode
        mDocDate = DocDate
        mStorage = Storage
        mPriceListType = PriceListType
        ' Taken once at construction: True only when the document is stored in the database and is
        ' neither a draft nor deleted, so a stored draft gives False. Later changes to the
        ' document do not update this value.
        IsStoreInDbAndAlsoNotIsDraft = MoveWindow.Doc.StoredInDb AndAlso Not MoveWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        mMTMoveList = MTMoveList
        mMTDocGrid = MTMoveGrid

        mMTMoveDoc = MoveWindow.Doc
        ' Filled with the result of Clone on each row, so adding or removing entries here leaves
        ' the document's own list unchanged. An empty document list gives an empty list here.
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        ' Doc is cast to MTMove to reach its MTExpDocSelectedPartiesList, and the cast throws if
        ' the window holds a document of another type.
        For Each row As MTEngine.PartyRow In CType(MoveWindow.Doc, MTMove).MTExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(row.Clone)
        Next

        mDocType = mMTMoveDoc.DocType

        ' Setting Owner ties the dialog to the calling window in WPF, which keeps it above that
        ' window.
        Owner = MoveWindow
        mMTMoveSourceRow = SourceRow
        ' Records whether the optional source row was passed: leaving it out, or passing Nothing,
        ' gives True.
        IsNothingSourceRow = SourceRow Is Nothing
        ' Called last, after every field above has been assigned.
        InnerInitialize()

    End Sub
#End Region
#Region "MT Sale (Return To Supplier)"
    ''' <summary>
    ''' Used for return-to-supplier documents, and the only constructor that takes a VAT flag,
    ''' stored in mIsEnableVAT. It takes no price list type.
    ''' </summary>
    Public Sub New(ByVal mode As DialogWindowMode, ByVal MTRetToSupWindow As MTReturnToSupplierGEWindow, ByVal DocDate As Date, ByVal Storage As String, ByVal IsEnableVAT As Boolean, ByVal MaxRowId As Integer, ByVal MTRetToSupList As BindingList(Of MTReturnToSupplierGE.MTRetToSupSpecificationRow), ByVal MTRetToSupGrid As DocumentGridControl, Optional ByVal SourceRow As MTReturnToSupplierGE.MTRetToSupSpecificationRow = Nothing)
        InitializeComponent()
        mMode = mode
        mDocDate = DocDate
        mStorage = Storage
        IsStoreInDbAndAlsoNotIsDraft = MTRetToSupWindow.Doc.StoredInDb AndAlso Not MTRetToSupWindow.Doc.IsDraftOrDeleted
        mIsEnableVAT = IsEnableVAT
        mMaxRowId = MaxRowId
        mMTRetToSupList = MTRetToSupList
        mMTDocGrid = MTRetToSupGrid

        mMTRetToSupDoc = MTRetToSupWindow.Doc
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        ' Uses the same cast-then-clone copy as the move constructor, here through
        ' MTReturnToSupplierGE.
        For Each row As MTEngine.PartyRow In CType(MTRetToSupWindow.Doc, MTReturnToSupplierGE).MTExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(row.Clone)
        Next

        mDocType = mMTRetToSupDoc.DocType

        Owner = MTRetToSupWindow
        mMTRetToSupSourceRow = SourceRow
        IsNothingSourceRow = SourceRow Is Nothing
        InnerInitialize()

    End Sub
#End Region
#Region "MT Expense"
    Public Sub New(ByVal mode As DialogWindowMode, ByVal ExpenseWindow As MTExpenseWindow, ByVal DocDate As Date, ByVal Storage As String, ByVal MaxRowId As Integer, ByVal MTExpenseList As BindingList(Of MTExpense.MTExpenseSpecificationRow), ByVal MTExpenseGrid As DocumentGridControl, Optional ByVal SourceRow As MTExpense.MTExpenseSpecificationRow = Nothing)
        InitializeComponent()
        mMode = mode
        mDocDate = DocDate
        mStorage = Storage
        IsStoreInDbAndAlsoNotIsDraft = ExpenseWindow.Doc.StoredInDb AndAlso Not ExpenseWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        mMTExpenseList = MTExpenseList
        mMTDocGrid = MTExpenseGrid

        mMTExpenseDoc = ExpenseWindow.Doc
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        ' Here the document's list is read directly, without a cast.
        For Each row As MTEngine.PartyRow In ExpenseWindow.Doc.MTExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(row.Clone)
        Next

        mDocType = mMTExpenseDoc.DocType

        Owner = ExpenseWindow
        mMTExpenseSourceRow = SourceRow
        IsNothingSourceRow = SourceRow Is Nothing
        InnerInitialize()

    End Sub
#End Region
#Region "QW Exploit"
    ''' <summary>
    ''' Used for QWExploit documents. It takes a department expense account in place of a VAT flag
    ''' or price list type.
    ''' </summary>
    Public Sub New(ByVal mode As DialogWindowMode, ByVal QWExploitWindow As QWExploitWindow, ByVal DocDate As Date, ByVal Storage As String, ByVal DepartmentExpenseAcc As String, ByVal MaxRowId As Integer, ByVal QWExploitSpecList As BindingList(Of QWExploit.QWExploitSpecificationRow), ByVal QWExploitGrid As DocumentGridControl, Optional ByVal SourceRow As QWExploit.QWExploitSpecificationRow = Nothing)
        InitializeComponent()
        mMode = mode
        mDocDate = DocDate
        mStorage = Storage
        mDepartmentExpenseAcc = DepartmentExpenseAcc
        ' The only constructor that sets mCurrCode, read from Main.BOS.NCC when the dialog is
        ' built.
        mCurrCode = Main.BOS.NCC
        IsStoreInDbAndAlsoNotIsDraft = QWExploitWindow.Doc.StoredInDb AndAlso Not QWExploitWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        ' For this kind, the list and document fields are named qwExploitList and qwExploitDoc
        ' instead of following the m-prefix pattern.
        qwExploitList = QWExploitSpecList
        mMTDocGrid = QWExploitGrid

        qwExploitDoc = QWExploitWindow.Doc
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        For Each row As MTEngine.PartyRow In QWExploitWindow.Doc.MTExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(row.Clone)
        Next

        mDocType = qwExploitDoc.DocType

        Owner = QWExploitWindow
        mQWExploitSourceRow = SourceRow
        IsNothingSourceRow = SourceRow Is Nothing
        InnerInitialize()

    End Sub
#End Region
#Region "MT Complectation"
    ''' <summary>
    ''' Used for MTComplectation documents, with the same steps as the expense constructor but its
    ''' own list, document and source-row fields.
    ''' </summary>
    Public Sub New(ByVal mode As DialogWindowMode, ByVal ComplectationWindow As MTComplectationWindow, ByVal DocDate As Date, ByVal Storage As String, ByVal MaxRowId As Integer, ByVal MTComplectationSpecList As BindingList(Of MTComplectation.MTComplectationSpecificationRow), ByVal MTComplectationGrid As DocumentGridControl, Optional ByVal SourceRow As MTComplectation.MTComplectationSpecificationRow = Nothing)
        InitializeComponent()
        mMode = mode
        mDocDate = DocDate
        mStorage = Storage
        IsStoreInDbAndAlsoNotIsDraft = ComplectationWindow.Doc.StoredInDb AndAlso Not ComplectationWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        mtComplectationList = MTComplectationSpecList
        mMTDocGrid = MTComplectationGrid

        mtComplectationDoc = ComplectationWindow.Doc
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        For Each row As MTEngine.PartyRow In ComplectationWindow.Doc.MTExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(row.Clone)
        Next

        mDocType = mtComplectationDoc.DocType

        Owner = ComplectationWindow
        mMTComplectationSourceRow = SourceRow
        IsNothingSourceRow = SourceRow Is Nothing
        InnerInitialize()

    End Sub
#End Region
#Region "QW Move"
    ''' <summary>
    ''' Used for QWMove documents. It takes FADep and Employee instead of a storage, so mStorage is
    ''' not assigned here.
    ''' </summary>
    Public Sub New(ByVal mode As DialogWindowMode, ByVal QWMoveWindow As QWMoveWindow, ByVal DocDate As Date, ByVal FADep As String, ByVal Employee As String, ByVal MaxRowId As Integer, ByVal QWMoveList As BindingList(Of QWMove.QWMoveSpecificationRow), ByVal QWMoveGrid As DocumentGridControl, Optional ByVal SourceRow As QWMove.QWMoveSpecificationRow = Nothing)
        InitializeComponent()
        mMode = mode
        mDocDate = DocDate
        mFADep = FADep
        mEmployee = Employee
        IsStoreInDbAndAlsoNotIsDraft = QWMoveWindow.Doc.StoredInDb AndAlso Not QWMoveWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        mQWMoveList = QWMoveList
        mMTDocGrid = QWMoveGrid

        mQWMoveDoc = QWMoveWindow.Doc
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        ' The QW document exposes QWExpDocSelectedPartiesList, but its clones go into the same
        ' mMTExpDocSelectedPartiesList field used by the MT kinds.
        For Each row As MTEngine.PartyRow In QWMoveWindow.Doc.QWExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(row.Clone)
        Next

        mDocType = mQWMoveDoc.DocType

        Owner = QWMoveWindow
        mQWMoveSourceRow = SourceRow
        IsNothingSourceRow = SourceRow Is Nothing
        InnerInitialize()

    End Sub
#End Region
#Region "QW Off"
    ''' <summary>
    ''' Used for QWOff documents, and mirrors the QWMove constructor step for step with its own
    ''' list, document and source-row fields.
    ''' </summary>
    Public Sub New(ByVal mode As DialogWindowMode, ByVal QWOffWindow As QWOffWindow, ByVal DocDate As Date, ByVal FADep As String, ByVal Employee As String, ByVal MaxRowId As Integer, ByVal QWOffList As BindingList(Of QWOff.QWOffSpecificationRow), ByVal QWOffGrid As DocumentGridControl, Optional ByVal SourceRow As QWOff.QWOffSpecificationRow = Nothing)
        InitializeComponent()
        mMode = mode
        mDocDate = DocDate
        mFADep = FADep
        mEmployee = Employee
        IsStoreInDbAndAlsoNotIsDraft = QWOffWindow.Doc.StoredInDb AndAlso Not QWOffWindow.Doc.IsDraftOrDeleted
        mMaxRowId = MaxRowId
        mQWOffList = QWOffList
        mMTDocGrid = QWOffGrid

        mQWOffDoc = QWOffWindow.Doc
        mMTExpDocSelectedPartiesList = New List(Of MTEngine.PartyRow)
        For Each row As MTEngine.PartyRow In QWOffWindow.Doc.QWExpDocSelectedPartiesList
            mMTExpDocSelectedPartiesList.Add(row.Clone)
        Next

        mDocType = mQWOffDoc.DocType

        Owner = QWOffWindow
        mQWOffSourceRow = SourceRow
        IsNothingSourceRow = SourceRow Is Nothing
        ' As in every constructor, called only once all fields are set.
        InnerInitialize()

    End Sub
#End Region
#End Region

End Class

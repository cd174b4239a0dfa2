' Shows fixed-asset inventory numbers as a grid and as a drop-down list, and sends each grid
' action to an InvNumDocumentWindow or a dialog. The constructor uses ShortMode to pick both the
' data provider and the column set. Most Allow* properties follow the inherited AllowOperation
' flag, while the drop-down add and edit buttons follow a separate access check stored at
' construction. Edit, View, CreateCopy and the drop-down Edit load a document and give it to the
' window as PPP_InvNumDoc or PUR_InvNumDoc, depending on its DocType. InitContextFunctions adds
' context menu entries for group purchase, the documents journal, editing only the code, and group
' editing of selected rows.
Imports System.Windows.Input
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Action
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Accountant.WPFClient.Reports
Imports Resources = QuataVik.Accountant.BusinessObjects.Resources.Resources
Namespace Directories
Public Class FAInvNumsDataView : Inherits DataView(Of FAInvNumsRow, BusinessObjectsServer)

    ''' <summary>
    ''' Result of the fixed-assets access check, taken once in the constructor. It drives only
    ''' AddNewEnabled and EditEnabled for the drop-down buttons and does not depend on
    ''' AllowOperation.
    ''' </summary>
    Private mAllowOperationWithAdditionButtons As Boolean

    ''' <summary>
    ''' ShortMode (True by default) is passed to GetFAInvNumsDataProvider and also decides how many
    ''' columns are built. The old-code drop-down in myFuncEditOnlyInvNumCode uses short mode.
    ''' </summary>
    Sub New(Optional ByVal ShortMode As Boolean = True)
        MyBase.New()
        DataProvider = BOS.Data.GetFAInvNumsDataProvider(ShortMode)

        mAllowOperationWithAdditionButtons = BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAFixedAssets, False)

        With Columns

            ' The Card column changes position. Full mode gives Card, InvNumCode, Caption, Type,
            ' and so on; short mode gives InvNumCode, Caption, Card, Type.
            If Not ShortMode Then
                .Add("Card", Resources.FACard)
            End If
            .Add("InvNumCode", Resources.FAInvNum)

            .Add("Caption", Core.Resources.Name)

            If ShortMode Then
                .Add("Card", Resources.FACard)
            End If

            .Add("Type", Resources.FAType)

            ' These columns exist only in full mode, so short mode shows exactly four columns.
            If Not ShortMode Then
                .Add("PurchasingType", Resources.PurchasingType)
                .Add("PartCode", Core.Resources.Supplier)
                .Add("PartAcc", Resources.MatakararAccount)
                ' The value returned by Add is cast to DataColumn so a day/month/year Format can
                ' be set on this column; ExpDate below is handled the same way.
                CType(.Add("DateIn", Core.Resources.IncomeDate), DataColumn).Format = "dd/MM/yyyy"
                .Add("DocNum", Core.Resources.DocNumber)
                .Add("DocState", Core.Resources.State)
                .Add("Maker", Resources.FAMaker)
                .Add("MakeYear", Resources.FAMakeYear)
                .Add("SerialNum", Resources.FASerialNumber)
                .Add("Passport", Resources.FAPassport)
                .Add("Brand", Resources.FABrand)
                .Add("Descr", Resources.FADescr)
                .Add("BalAcc", Resources.FAFirstCostAcc)
                .Add("DepAcc", Resources.FAAmortAcc)
                .Add("ExpAcc", Resources.ExpAcc)
                CType(.Add("ExpDate", Resources.ExploitDate), DataColumn).Format = "dd/MM/yyyy"
                .Add("Department", Resources.FAWhereabouts)
                .Add("EmplCode", Resources.FAPersonInCharge)
                .Add("FullCaption", Core.Resources.FullCaption)
            End If
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return Resources.FAFixedAssets
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "FAInvNums"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "FixedAssets_Lists_InvNums"
        End Get
    End Property


    ''' <summary>
    ''' Sets an ascending sort on InvNumCode only when the panel has no sort yet, so a sort the user
    ''' has chosen survives later loads.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        With dvp
            If Not .IsSorted Then
                .ColumnSortOrder("InvNumCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub
    ''' <summary>
    ''' Add, edit, delete, copy and export all return the inherited AllowOperation flag. View and
    ''' document history always return True.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property
    Public Overrides ReadOnly Property AllowEdit() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property
    Public Overrides ReadOnly Property AllowView() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AllowExport() As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    ''' <summary>
    ''' Requests the loading indicator on every load of this view.
    ''' </summary>
    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property

    ''' <summary>
    ''' Opens a new, empty InvNum without a modal dialog, in the inventory-number folder. dvpID is
    ''' set only when there is a current panel.
    ''' </summary>
    Public Overrides Sub Add()
        Dim Window As New InvNumDocumentWindow
        Window.PUR_InvNumDoc = New InvNum(BOS)
        Window.Folder = InvNumDocumentWindow.CardFolder.FolderInvNum
        If CurrentViewPanel IsNot Nothing Then Window.dvpID = CurrentViewPanel.Id
        Window.Show(False)
    End Sub

    ''' <summary>
    ''' Loads the focused row's document by its Base with False as the second argument.
    ''' Purchase-putting documents go to PPP_InvNumDoc; every other type goes to PUR_InvNumDoc.
    ''' Nothing happens when there is no panel or no focused row.
    ''' </summary>
    Public Overrides Sub Edit()
        If CurrentViewPanel IsNot Nothing Then
            Dim Row As FAInvNumsRow = CurrentViewPanel.FocusedRow()
            If Not Row Is Nothing Then
                Dim frm As New InvNumDocumentWindow
                Dim Doc As Document = BOS.CS().LoadDocument(Row.Base, False)
                If Doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                    frm.PPP_InvNumDoc = Doc
                Else
                    frm.PUR_InvNumDoc = Doc
                End If
                frm.Folder = InvNumDocumentWindow.CardFolder.FolderInvNum
                frm.dvpID = CurrentViewPanel.Id
                frm.Show(False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works the same way as Edit, except that it passes True to Show.
    ''' </summary>
    Public Overrides Sub View()
        If CurrentViewPanel IsNot Nothing Then
            Dim Row As FAInvNumsRow = CurrentViewPanel.FocusedRow()
            If Not Row Is Nothing Then
                Dim frm As New InvNumDocumentWindow
                Dim Doc As Document = BOS.CS().LoadDocument(Row.Base, False)
                If Doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                    frm.PPP_InvNumDoc = Doc
                Else
                    frm.PUR_InvNumDoc = Doc
                End If
                frm.Folder = InvNumDocumentWindow.CardFolder.FolderInvNum
                frm.dvpID = CurrentViewPanel.Id
                frm.Show(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Differs from Edit only in passing True as the second LoadDocument argument. The loaded
    ''' document then follows the same DocType routing and is shown with Show(False).
    ''' </summary>
    Public Overrides Sub CreateCopy()
        If CurrentViewPanel IsNot Nothing Then
            Dim Row As FAInvNumsRow = CurrentViewPanel.FocusedRow()
            If Not Row Is Nothing Then
                Dim frm As New InvNumDocumentWindow
                Dim Doc As Document = BOS.CS().LoadDocument(Row.Base, True)
                If Doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                    frm.PPP_InvNumDoc = Doc
                Else
                    frm.PUR_InvNumDoc = Doc
                End If
                frm.Folder = InvNumDocumentWindow.CardFolder.FolderInvNum
                frm.dvpID = CurrentViewPanel.Id
                frm.Show(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' DeleteDocument is called on the row's Base. Only a True result leads to the panel's Update
    ''' call for that InvNumID.
    ''' </summary>
    Public Overrides Sub Delete()
        If CurrentViewPanel IsNot Nothing Then
            With CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    Dim Row As FAInvNumsRow = CurrentViewPanel.FocusedRow()
                    If Not Row Is Nothing Then
                        If DeleteDocument(Row.Base, Nothing, False) Then
                            .Update(Row.InvNumID, True)
                        End If
                    End If
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Opens the document log for the focused row's Base document.
    ''' </summary>
    Public Overrides Sub DocumentHistory()
        If CurrentViewPanel IsNot Nothing Then
            Dim row As FAInvNumsRow = CurrentViewPanel.FocusedRow()
            If row IsNot Nothing Then
                Dim reportViewer As New Core.UI.Reports.DocumentLogDataView(row.Base)
                reportViewer.Show(False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the context entries from the current state. Group purchase needs both the
    ''' FAFixedAssets and the FAGroupPurchase access checks to pass. Documents and code editing
    ''' appear only when a row is focused, and code editing also needs AllowEditCodeOfDirectories
    ''' for the current user. EditSelected needs AllowOperation and at least one selected row, and
    ''' is preceded by a separator.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If CurrentViewPanel IsNot Nothing Then
            With CurrentViewPanel
                If BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAFixedAssets, False) Then
                    If BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAGroupPurchase, True) Then
                        .AddContextFunction("ContextFunctions", "FAGroupPurchase", Resources.FAGroupPurchase, AddressOf myFuncFAGroupPurchase, "", "", True, True)
                    End If
                End If
                If Not IsNothing(.FocusedRow) Then
                    If BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FADocumentsJournal, True) Then
                        .AddContextFunction("ContextFunctions", "Documents", Core.Resources.Documents, AddressOf myFuncShowFADocuments, "journal_16.png", "", False, True)
                    End If

                    If BOS.Params.AllowEditCodeOfDirectories(BOS.UserId) Then
                        .AddContextFunction("ContextFunctions", "EditOnlyInvNumCode", Resources.EditInventoryNumberCode, AddressOf myFuncEditOnlyInvNumCode, "", "", True, True)
                    End If
                End If
                If AllowOperation AndAlso .GetSelectedAny() Then
                    .AddContextSeparator("EditSelected")
                    .AddContextFunction("ContextFunctions", "EditSelected", Core.Resources.EditSelected, AddressOf EditSelected, "groupEdit_16.png", "", True, True)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Opens the fixed-asset documents journal, filtered to the focused row's InvNumCode. The
    ''' journal's AllowOperation uses the FADocumentsJournal check with False as the last argument,
    ''' while the menu entry used True.
    ''' </summary>
    Private Sub myFuncShowFADocuments()
        If CurrentViewPanel IsNot Nothing Then
            Dim row As FAInvNumsRow = CurrentViewPanel.FocusedRow()
            If row IsNot Nothing Then
                Dim reportViewer As New DocumentsJournalDataView("FADOCUMENT", "", Common.CommonConst.TaxInvoiceTypes.ReturnBase, False)
                reportViewer.AllowOperation = BOS.UserAccess(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FADocumentsJournal, False)
                reportViewer.InvNumCode = row.InvNumCode
                reportViewer.Show(True, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a dialog with a read-only old-code drop-down and a new-code field of up to 12
    ''' characters, which matches ValueMemberLength. The document type flag, old code and ISN are
    ''' stored in dialog.Properties so that EditOnlyInvNumCodeValidation can reload and change the
    ''' document. The change itself happens in that validation handler, not after ShowDialog
    ''' returns.
    ''' </summary>
    Private Sub myFuncEditOnlyInvNumCode()
        If CurrentViewPanel IsNot Nothing Then
            Dim invNumRow As FAInvNumsRow = CurrentViewPanel.FocusedRow()
            If invNumRow IsNot Nothing Then
                Dim dialog As New DialogWindow(Nothing)
                dialog.Caption = Resources.EditInventoryNumberCode
                dialog.AddDropDownControl("OldInvNumCode", Core.Resources.OldCode, New FAInvNumsDataView(True), True, False, False, True, -1).IsReadOnly = True
                Dim newInvNumCode As TextEditExt = dialog.AddStringControl("NewInvNumCode", Core.Resources.NewCode, 12, True, False)

                Dim doc As Document = BOS.CS().LoadDocument(invNumRow.Base, False)

                ' The same DocType test used for window routing decides how the old code is read
                ' and which EditOnlyInvNumCode is called later.
                Dim isPPPDoc As Boolean = doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc
                dialog.Properties.Add("IsPPPDoc", isPPPDoc)
                If isPPPDoc Then
                    ' The purchase-putting document's InvNumCode is read through its InvNum view.
                    Dim PPPDoc As FAPPP_PurchasePutting = doc
                    dialog.Value("OldInvNumCode") = CType(PPPDoc, InvNum).InvNumCode
                Else
                    Dim invNumDoc As InvNum = doc
                    dialog.Value("OldInvNumCode") = invNumDoc.InvNumCode
                End If
                ' Keeps a copy of the old code next to the document identity in the dialog's
                ' property bag.
                dialog.Properties.Add("OldInvNumCode", dialog.Value("OldInvNumCode"))
                dialog.Properties.Add("DocISN", doc.ISN)

                ' Puts focus on the new-code field when the dialog opens, because the old code
                ' cannot be edited.
                dialog.SetFocusOnActivation = newInvNumCode
                AddHandler dialog.WindowValidation, AddressOf EditOnlyInvNumCodeValidation
                dialog.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the selected rows before the dialog is shown. After the user confirms, each row is
    ''' reloaded as a fresh InvNum by InvNumID and stored on its own. EditOnefaInvNum catches its
    ''' own errors, so one failure does not stop the loop and the wait cursor is always reset. All
    ''' collected errors are shown together, and then every selected row is refreshed, including
    ''' rows that failed.
    ''' </summary>
    Protected Sub EditSelected()
        Dim selectedRows As List(Of FAInvNumsRow) = CurrentViewPanel.GetSelectedRows(Of FAInvNumsRow)()
        Dim errorRepViewer As New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "GroupEditfaInvNums")
        Dim dialog As New DialogWindow(Nothing)
        With dialog
            .Caption = Core.Resources.EditSelected
            .Name = "EditSelectedFAInvNums"
            Dim changeDemandFields As List(Of String) = AddControlsInEditSelectedDialog(dialog)
            ' The lambda captures the dialog and the list of change-demand field names for the
            ' group-edit validation.
            AddHandler .WindowValidation, Sub() GroupEditDialogValidation(dialog, changeDemandFields)
            If .ShowDialog Then
                Mouse.OverrideCursor = Cursors.Wait
                For Each row As FAInvNumsRow In selectedRows
                    EditOnefaInvNum(dialog, New InvNum(BOS, row.InvNumID), errorRepViewer)
                Next
                Mouse.OverrideCursor = Nothing
                If errorRepViewer.HasErrors Then
                    errorRepViewer.Show(False, True)
                End If
                For Each row As FAInvNumsRow In selectedRows
                    CurrentViewPanel.Update(row.InvNumID, True)
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Adds four change-demand drop-downs: type and the first-cost, amortization and expense
    ''' accounts. The three account lists use identical chart-of-accounts settings. The returned
    ''' list names the same four fields, in the same order, for GroupEditDialogValidation.
    ''' </summary>
    Private Function AddControlsInEditSelectedDialog(ByVal dialog As DialogWindow) As List(Of String)
        Dim changeDemandFields As New List(Of String)
        changeDemandFields.AddRange(New String() {"Type", "BalAcc", "DepAcc", "ExpAcc"})

        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "Type", Resources.FAType, New FATypesListDataView("", True), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "BalAcc", Resources.FAFirstCostAcc, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "DepAcc", Resources.FAAmortAcc, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "ExpAcc", Resources.ExpAcc, New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All, "", "", False, True), False, False, False, True, -1, Nothing, True)

        Return changeDemandFields
    End Function

    ''' <summary>
    ''' Dialog values are applied before BeginTrans, so an error while applying them never opens a
    ''' transaction. Each object is stored in its own transaction, marked IsGroupEdited and logged
    ''' with the EditSelected text. On failure, rollback happens only if a transaction is still
    ''' active, and the exception is recorded in the error viewer instead of being rethrown.
    ''' </summary>
    Private Sub EditOnefaInvNum(ByVal dialog As DialogWindow, ByVal faInvNum As InvNum, ByVal errorRepViewer As EnumerateErrorsReportViewer)
        Try
            ApplyValuesFromEditSelectedDialog(dialog, faInvNum)
            BOS.BeginTrans()
            faInvNum.Store(New StoreRequest With {.IsGroupEdited = True, .DocLogComment = Core.Resources.EditSelected})
            BOS.CommitTrans()

        Catch ex As Exception
            If BOS.ActiveTrans Then
                BOS.RollBackTrans()
            End If
            errorRepViewer.AddError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the fields the user marked as changed, so other properties keep their stored
    ''' values. The dialog keys BalAcc, DepAcc and ExpAcc map to BalSyntAccount, DepSyntAccount and
    ''' ExpSyntAccount.
    ''' </summary>
    Private Sub ApplyValuesFromEditSelectedDialog(ByVal dialog As DialogWindow, ByVal faInvNum As InvNum)
        With faInvNum

            If DialogChangeDemandControls.IsFieldChanged(dialog, "Group") Then
                .Group = dialog.Value("Group")
            End If
            If DialogChangeDemandControls.IsFieldChanged(dialog, "Type") Then
                .Type = dialog.Value("Type")
            End If
            If DialogChangeDemandControls.IsFieldChanged(dialog, "BalAcc") Then
                .BalSyntAccount = dialog.Value("BalAcc")
            End If
            If DialogChangeDemandControls.IsFieldChanged(dialog, "DepAcc") Then
                .DepSyntAccount = dialog.Value("DepAcc")
            End If
            If DialogChangeDemandControls.IsFieldChanged(dialog, "ExpAcc") Then
                .ExpSyntAccount = dialog.Value("ExpAcc")
            End If
        End With
    End Sub
    ''' <summary>
    ''' Runs as the dialog's WindowValidation handler and performs the actual code change. Both
    ''' codes are compared after trimming, so "A1 " against "A1" counts as unchanged and is
    ''' rejected. Any exception is reported through Settings.ErrorHandler, marks the validation
    ''' invalid and moves focus to the new-code field, which keeps the dialog open. After a
    ''' successful change, the row is refreshed in the current panel.
    ''' </summary>
    Private Sub EditOnlyInvNumCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim newInvNumCode As String = DirectCast(dialog.Value("NewInvNumCode"), String).Trim()
            If newInvNumCode = DirectCast(dialog.Value("OldInvNumCode"), String).Trim() Then
                Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
            End If

            ' Reloads the document by the stored ISN instead of reusing the copy loaded when the
            ' dialog was opened, so a deletion made in between is caught.
            Dim doc As Document = BOS.CS().LoadDocument(CType(dialog.Properties("DocISN"), Guid), False)
            If doc.IsDeleted Then
                Throw New ASException(Core.Resources.DocIsDeleted)
            End If

            If DirectCast(dialog.Properties("IsPPPDoc"), Boolean) Then
                Dim PPPDoc As FAPPP_PurchasePutting = doc
                ' The code change runs in its own transaction. If it throws, the catch below shows
                ' the error but does not roll back.
                BOS.BeginTrans()
                PPPDoc.EditOnlyInvNumCode(newInvNumCode)
                BOS.CommitTrans()
                If CurrentViewPanel IsNot Nothing Then CurrentViewPanel.Update(CType(PPPDoc, InvNum).InvNumID, True)
            Else
                Dim invNumDoc As InvNum = doc
                BOS.BeginTrans()
                invNumDoc.EditOnlyInvNumCode(newInvNumCode)
                BOS.CommitTrans()
                If CurrentViewPanel IsNot Nothing Then CurrentViewPanel.Update(invNumDoc.InvNumID, True)
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewInvNumCode")
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as Add, except that GroupPurchase is set to True before the window is
    ''' shown.
    ''' </summary>
    Private Sub myFuncFAGroupPurchase()
        Dim Window As New InvNumDocumentWindow
        Window.GroupPurchase = True
        Window.PUR_InvNumDoc = New InvNum(BOS)
        Window.Folder = InvNumDocumentWindow.CardFolder.FolderInvNum
        If CurrentViewPanel IsNot Nothing Then Window.dvpID = CurrentViewPanel.Id
        Window.Show(False)
    End Sub

    Protected Overrides ReadOnly Property DropDownSupported() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Twelve characters, the same limit as the new-code field in the code-edit dialog.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 12
    End Function

    ''' <summary>
    ''' The drop-down stores InvNumCode as its value and Caption as its comment. AddNew, Edit and
    ''' Validate return the same pair.
    ''' </summary>
    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        Return Data(Index).InvNumCode
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Return Data(Index).Caption
    End Function

    Protected Overrides ReadOnly Property AddNewSupported() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Uses the access flag stored in the constructor, not AllowOperation. EditEnabled below does
    ''' the same.
    ''' </summary>
    Protected Overrides ReadOnly Property AddNewEnabled() As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property
    Protected Overrides ReadOnly Property EditSupported() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property EditEnabled() As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property
    ''' <summary>
    ''' Shows a modal window for a new InvNum with the given owner and position. On OK, the new code
    ''' and caption are returned through Value and Comment. On cancel, both are left unchanged and
    ''' the result is False.
    ''' </summary>
    Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
        Dim mInvNumDocumentWindow As New InvNumDocumentWindow
        mInvNumDocumentWindow.PUR_InvNumDoc = New InvNum(BOS)
        With mInvNumDocumentWindow
            .Owner = Owner
            .Top = Top
            .Left = Left
            If .ShowDialog Then
                AddNew = True
                Value = .PUR_InvNumDoc.InvNumCode
                Comment = .PUR_InvNumDoc.Caption
            Else
                AddNew = False
            End If
        End With
        mInvNumDocumentWindow = Nothing
    End Function

    ''' <summary>
    ''' Finds the document by building an InvNum from the code in Value and loading it by that
    ''' object's ISN. The same DocType routing then applies. On OK, the code and caption are read
    ''' back from whichever window property was filled, so a changed code is returned to the caller.
    ''' </summary>
    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
        Dim frmInvNumDocumentWindow As New InvNumDocumentWindow
        Dim Doc As Document = BOS.CS().LoadDocument(New InvNum(BOS, Value).ISN, False)
        Dim isPPPDoc As Boolean = Doc.DocType = DocumentType.FAPPP_PurchasePuttingDoc
        With frmInvNumDocumentWindow
            If isPPPDoc Then
                .PPP_InvNumDoc = Doc
            Else
                .PUR_InvNumDoc = Doc
            End If
            .Owner = Owner
            .Top = Top
            .Left = Left
            If .ShowDialog() Then
                Edit = True
                If isPPPDoc Then
                    Value = CType(.PPP_InvNumDoc, InvNum).InvNumCode
                    Comment = CType(.PPP_InvNumDoc, InvNum).Caption
                Else
                    Value = .PUR_InvNumDoc.InvNumCode
                    Comment = .PUR_InvNumDoc.Caption
                End If
            Else
                Edit = False
            End If
        End With
    End Function

    ''' <summary>
    ''' Returns False for an unknown code and leaves Comment and RealValue unchanged. Otherwise
    ''' RealValue becomes the row's stored code; for example, typing "0001  " looks up "0001" and
    ''' returns that row's InvNumCode.
    ''' </summary>
    Protected Overrides Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
        Dim faInvNumRow As FAInvNumsRow = GetRowByValue(Value)

        If faInvNumRow Is Nothing Then
            Validate = False
        Else
            Comment = faInvNumRow.Caption
            RealValue = faInvNumRow.InvNumCode
            Validate = True
        End If
    End Function

    ''' <summary>
    ''' RTrim removes only trailing spaces, so leading spaces still take part in the lookup. The
    ''' cast requires the DataProvider to be the FAInvNumsDataProvider type.
    ''' </summary>
    Public Overrides Function GetRowByValue(ByVal Value As String) As FAInvNumsRow
        Value = RTrim(Value)
        Return CType(DataProvider, FAInvNumsDataProvider).GetRowByCode(Value)
    End Function
    ''' <summary>
    ''' Exports the document behind the row, identified by its Base.
    ''' </summary>
    Public Overrides Function PrepareToExport(row As FAInvNumsRow) As Core.Exchange.ExchangeBase()
        Return PrepareDocumentToExport(row.Base)
    End Function
End Class
End Namespace

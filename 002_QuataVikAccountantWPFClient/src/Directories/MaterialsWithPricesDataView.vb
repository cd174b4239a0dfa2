' Shows the materials directory, with wholesale and retail prices, as a grid data view and routes
' the user's commands on it to material documents and related views. The constructor fixes the
' column set and the image and log options, and later overrides read those choices together with
' the focused or selected rows of CurrentViewPanel. Single-row commands load a Material by the
' focused row's MTId and open it in a MaterialDocumentWindow. Group commands loop over the
' selected rows, store each material in its own transaction and collect failures in one errors
' report before updating the rows in the panel. A drop-down mode maps material codes to captions
' for lookup fields, and a nested dialog class supplies the parameters window.
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.Reports
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core.UI.Converters
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories
''' <summary>
''' Grid view over MaterialsRowWithPrices rows; the row type given to DataView is the type that
''' Data, DataProvider and GetRowByValue work with, while commands cast focused and selected rows to
''' MaterialsRow.
''' </summary>
Public Class MaterialsWithPricesDataView
    Inherits DataView(Of BusinessObjects.Directories.MaterialsRowWithPrices, BusinessObjects.BusinessObjectsServer)

    ''' <summary>
    ''' Set once in the constructor from the count of view definitions for the "Products" group and
    ''' returned by DialogSupported, so the parameters dialog is offered only when at least one
    ''' definition exists.
    ''' </summary>
    Private mDialogSupported As Boolean
    ''' <summary>
    ''' Result of the Materials access check made in the constructor; it enables the add and edit
    ''' buttons of the drop-down lookup, separately from AllowOperation, which gates the grid
    ''' commands.
    ''' </summary>
    Private mAllowOperationWithAdditionButtons As Boolean
    ''' <summary>
    ''' Kept from the constructor so that the image column, card view and image tooltips agree: all
    ''' three are off when images are not shown.
    ''' </summary>
    Private mShowImages As Boolean

    ''' <summary>
    ''' IsAddLogsColumns is passed to the data provider and also adds the user and change-date
    ''' columns, so one flag drives both; ShowImages controls the image column, card view and
    ''' tooltips.
    ''' </summary>
    Public Sub New(Optional ByVal IsAddLogsColumns As Boolean = False, _
                   Optional ByVal ShowImages As Boolean = True)
        ' DataViewGroup is an override that returns a constant, so it can be read here before any
        ' field is set.
        mDialogSupported = BOS.CS.GetDataViewDefinitionsCount(DataViewGroup) > 0

        ' The provider must be assigned before anything reads DataProvider.Schema, such as Caption
        ' and LoadingIndication.
        DataProvider = BOS.Data.GetMaterialsWithPricesDataProvider(IsAddLogsColumns)
        mShowImages = ShowImages
        mAllowOperationWithAdditionButtons = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials, False)

        ' Each column is keyed by a field name with a localized header; the numeric columns get
        ' their format from GetNumberFormat with the same precision and scale pairs that the
        ' group-edit numeric controls use (7, 4 for Coeff and 14, 4 for MinQty).
        With Columns
            .Add("MTCode", Core.Resources.Code)
            .Add("Caption", Core.Resources.Name)
            .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
            .Add("Group", Core.Resources.Group)
            .Add("CPACode", Core.Resources.ADGGAAClassification)
            .Add("SyntAcc", Core.Resources.Account)
            .Add("Price", BusinessObjects.Resources.Resources.WholeSalePriceWithNCC).Format = GetNumberFormat(18, 4)
            .Add("RetailPrice", BusinessObjects.Resources.Resources.RetailSalePriceWithNCC).Format = GetNumberFormat(18, 4)
            .Add("Description", Core.Resources.Specification)
            .Add("BarCode", Core.Resources.BarCode)
            .Add("ExternalCode", Core.Resources.ExternalCode)
            .Add("ExpenseMethod", Core.Resources.MTExpenseMethod)
            .Add("Coeff", Core.Resources.OverHeadExpCoeff).Format = GetNumberFormat(7, 4)
            .Add("MinQty", Core.Resources.MinQty).Format = GetNumberFormat(14, 4)
            .Add("VAT", Core.Resources.OptionsVAT)
            .Add("FullCaption", Core.Resources.FullCaption)
            ' The log columns appear only when the provider was also asked for them, since the
            ' same constructor flag drives both.
            If IsAddLogsColumns Then
                .Add("UserName", Core.Resources.UserName)
                ' Day, month and two-digit year followed by 24-hour time with seconds.
                .Add("ChangeDate", Core.Resources.LastChange).Format = "dd/MM/yy H:mm:ss"
            End If
            .Add("MTSaleIncomeAcc", BusinessObjects.Resources.Resources.SaleIncomeAcc)
            .Add("MTRetailSaleIncomeAcc", BusinessObjects.Resources.Resources.RetailSaleIncomeAcc)
            .Add("MTSaleExpenseAcc", BusinessObjects.Resources.Resources.SaleExpenseAcc)

            ' The grid column shows the ImageExists flag through BooleanToImageExists rather than
            ' the picture itself; the picture is fetched on demand in ToolTipContent.
            If ShowImages Then
                With .Add("ImageExists", Core.Resources.Image)
                    .Converter = New BooleanToImageExists
                    .Format = "Image"
                End With
            End If
        End With

        ' AllowEdit returns AllowOperation; the extension definition is loaded only in that case,
        ' so for other users mDocExtensionDef stays Nothing and both the extension group-edit menu
        ' entry and its command do nothing.
        If AllowEdit Then
            mDocExtensionDef = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Products")
        End If
    End Sub

    ''' <summary>
    ''' Uses the default materials caption unless the schema names a data view extension, in which
    ''' case the schema's own caption is shown.
    ''' </summary>
    Public Overrides Function Caption() As String
        If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
            Return BusinessObjects.Resources.Resources.Materials
        Else
            Return DataProvider.Schema.Caption
        End If
    End Function
    ''' <summary>
    ''' Name and DataViewGroup both return "Products"; the same key is used for the document
    ''' extension definition in the constructor, and the nested dialog takes its name from Name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Products"
        End Get
    End Property
    Public Overrides ReadOnly Property DataViewGroup As String
        Get
            Return "Products"
        End Get
    End Property

    ''' <summary>
    ''' Card view is tied to the ShowImages constructor option.
    ''' </summary>
    Public Overrides Function CardViewAllowed() As Boolean
        Return mShowImages
    End Function

    ''' <summary>
    ''' The three card templates are looked up by key in the application resources; FindResource
    ''' throws if a key is missing.
    ''' </summary>
    Public Overrides Function GetCardHeaderTemplate() As System.Windows.DataTemplate
        Return CType(System.Windows.Application.Current.FindResource("MtCardHeaderTemplate"), System.Windows.DataTemplate)
    End Function

    Public Overrides Function GetCardTemplate() As System.Windows.DataTemplate
        Return CType(System.Windows.Application.Current.FindResource("MtCardTemplate"), System.Windows.DataTemplate)
    End Function

    Public Overrides Function GetCardPrintTemplate() As System.Windows.DataTemplate
        Return CType(System.Windows.Application.Current.FindResource("MtCardPrintTemplate"), System.Windows.DataTemplate)
    End Function

    ''' <summary>
    ''' Builds the hover preview for a row's image. The sender must be an Image, or the CType cast
    ''' throws; a Tag that is not a MaterialsRow makes TryCast return Nothing.
    ''' </summary>
    Public Overrides Function ToolTipContent(ByVal sender As System.Object) As System.Windows.Controls.ToolTip
        Dim row As BusinessObjects.Directories.MaterialsRow = TryCast(CType(sender, System.Windows.Controls.Image).Tag, BusinessObjects.Directories.MaterialsRow)

        ' No tooltip at all when images are hidden or the tag holds no material row.
        If IsNothing(row) OrElse Not mShowImages Then
            Return Nothing
        End If

        Dim rowId As Integer = row.MtId

        ' The image is loaded on first hover and cached on the row, so later hovers reuse it; a
        ' zero-length result is cached too and is not loaded again, while a Nothing result is
        ' retried on the next hover.
        If IsNothing(row.Image) Then
            row.Image = BOS.CS.LoadMTImage(rowId)
        End If

        ' An image still Nothing or empty after loading yields a text-only tooltip instead of an
        ' empty editor.
        If IsNothing(row.Image) OrElse row.Image.Length < 1 Then
            Return New System.Windows.Controls.ToolTip() With {.Content = Core.Resources.NoImage}
        End If

        ' The preview is labelled with the row caption above a read-only 200 by 200 image editor
        ' that never opens a load dialog on click.
        Dim result As New LayoutItemWithRequired()
        result.LabelPosition = LayoutItemLabelPosition.Top
        result.Label = row.Caption

        Dim content As New DevExpress.Xpf.Editors.ImageEdit
        content.IsReadOnly = True
        content.ShowLoadDialogOnClickMode = DevExpress.Xpf.Editors.ShowLoadDialogOnClickMode.Never
        content.EditMode = DevExpress.Xpf.Editors.EditMode.InplaceInactive
        content.EditValue = row.Image
        content.Width = 200.0
        content.Height = 200.0
        content.VerticalAlignment = System.Windows.VerticalAlignment.Stretch
        content.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        result.Content = content

        Return New System.Windows.Controls.ToolTip() With {.Content = result}
    End Function

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Warehouse_Lists_Materials"
        End Get
    End Property

    ''' <summary>
    ''' Add, edit, delete and copy all follow the single AllowOperation flag, while viewing and
    ''' history are always allowed.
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
    ''' <summary>
    ''' Applies a default ascending sort by code only when the panel has no sort of its own, so a
    ''' sort chosen by the user is kept across loads.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        With dvp
            If Not .IsSorted Then .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
        End With
    End Sub

    ''' <summary>
    ''' Plain material lists always show load indication; views with a data view extension defer to
    ''' the base behaviour.
    ''' </summary>
    Public Overrides ReadOnly Property LoadingIndication As LoadIndication
        Get
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return LoadIndication.Allways
            Else
                Return MyBase.LoadingIndication
            End If
        End Get
    End Property

    ''' <summary>
    ''' Opens an empty Material in a modeless window; the panel Id is handed on only when a panel
    ''' exists.
    ''' </summary>
    Public Overrides Sub Add()
        Dim wnd As New MaterialDocumentWindow
        wnd.Doc = New BusinessObjects.Material(BOS)
        If Not CurrentViewPanel Is Nothing Then
            wnd.dvpID = CurrentViewPanel.Id
        End If
        wnd.Show(False)
    End Sub
    ''' <summary>
    ''' Edit, View and CreateCopy share one pattern: take the focused row, load the Material by its
    ''' MTId and open it in a window tied to the panel; they differ only in the Show argument and,
    ''' for copy, in cloning the loaded document.
    ''' </summary>
    Public Overrides Sub Edit()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim oid As Integer = row.MTId
                Dim wnd As New MaterialDocumentWindow

                wnd.Doc = New BusinessObjects.Material(BOS, oid, False, True)
                wnd.dvpID = CurrentViewPanel.Id

                wnd.Show(False)
            End If
        End If
    End Sub
    Public Overrides Sub View()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim oid As Integer = row.MTId
                Dim wnd As New MaterialDocumentWindow

                wnd.Doc = New BusinessObjects.Material(BOS, oid, False, True)
                wnd.dvpID = CurrentViewPanel.Id

                ' Show(True) here against Show(False) in Edit is the only difference between
                ' viewing and editing in this class.
                wnd.Show(True)
            End If
        End If
    End Sub


    Public Overrides Sub CreateCopy()

        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim oid As Integer = row.MTId
                Dim doc As BusinessObjects.Material
                Dim wnd As New MaterialDocumentWindow

                ' The copy is made from a freshly loaded document, so it reflects the stored
                ' material rather than the grid row.
                doc = New BusinessObjects.Material(BOS, oid, False, True)

                ' Only the clone goes to the window; the loaded original is not shown or changed.
                wnd.Doc = doc.Clone()
                wnd.dvpID = CurrentViewPanel.Id

                wnd.Show(False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the material, runs ValidateDelete before asking, and adds a warning to the prompt when
    ''' NCC comes back True; the delete runs only on an explicit Yes, and No is the default button.
    ''' </summary>
    Public Overrides Sub Delete()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim oid As Integer = row.MTId
                Dim doc As BusinessObjects.Material
                Dim NCC As Boolean
                doc = New BusinessObjects.Material(BOS, oid, False, True)
                ' ValidateDelete fills NCC by reference; an exception it throws ends the command
                ' before the prompt appears.
                doc.ValidateDelete(NCC)
                Dim Message As String = String.Format(Core.Resources.ConfRecordDel, doc.MTCode)

                If NCC Then
                    ' The MTCodeHasAlsoComplect line comes first, then the usual confirmation
                    ' text, separated by a CRLF.
                    Message = String.Format(BusinessObjects.Resources.Resources.MTCodeHasAlsoComplect, doc.MTCode) & vbCrLf &
                        Message
                End If

                If MessageBox.Show(Message, CommonConst.ProgramName(),
                                                System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    doc.Delete(False)
                    ' The panel is told about the deleted id only after Delete returns.
                    CurrentViewPanel.Update(doc.MTId, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the directory change log for the focused material, keyed by the row's MtId.
    ''' </summary>
    Public Overrides Sub DocumentHistory()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim documentLogDataView As New QuataVik.Accountant.WPFClient.Reports.DirectoriesLogDataView(3, row.MtId)
                documentLogDataView.Show(False, True)
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property DialogSupported() As Boolean
        Get
            Return mDialogSupported
        End Get
    End Property
    ''' <summary>
    ''' The parameters dialog opens only on a first show; in refresh mode it returns False without
    ''' showing anything.
    ''' </summary>
    Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        If Not IsRefreshMode Then
            Dim DialogWindow As MaterialsDialog = New MaterialsDialog(Me)
            Return DialogWindow.ShowDialog(UseParamValues, IsRefreshMode)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the context menu from the current focus and selection; most entries also check
    ''' their own access right, so the menu varies with both the user and the rows.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Not CurrentViewPanel Is Nothing Then
            With CurrentViewPanel
                ' Group delete needs delete permission and at least one selected row, and a
                ' separator follows it.
                If Me.AllowDelete AndAlso .GetSelectedAny() Then
                    .AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected, AddressOf DeleteSelectedRows, "groupDelete_16.png", "", False, True)
                    .AddContextSeparator("ContextFunctions")
                End If

                ' The price list and complectation entries act on the focused row only.
                If Not IsNothing(.FocusedRow) Then
                    If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTPriceList, True) Then
                        .AddContextFunction("ContextFunctions", "ShowPriceList", Core.Resources.Prices, AddressOf myFuncShowPriceList, "", "", False, True)
                    End If

                    If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTComplectsParts, True) Then
                        .AddContextFunction("ContextFunctions", "ShowComplectPart", QuataVik.Accountant.BusinessObjects.Resources.Resources.MTComplectation, AddressOf myFuncShowComplectPart, "", "", False, True)
                    End If
                End If

                ' Creating an income document works from either the focused row or a selection,
                ' matching CreateNewMTIncomeDoc, which prefers the selection when there is one.
                If Not IsNothing(.FocusedRow) OrElse .GetSelectedAny Then
                    If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTIncome, True) Then
                        .AddContextFunction("ContextFunctions", "CreateDoc", Core.Resources.CreateDoc, AddressOf CreateNewMTIncomeDoc, "", "", False, True)
                    End If

                End If

                If Not IsNothing(.FocusedRow) Then
                    .AddContextSeparator("ContextFunctions")
                    .AddContextFunction("ContextFunctions", "GoodsReports", Core.Resources.Reports, AddressOf myFuncGoodsReports, "report_16.png", "", True, True)
                    If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTDocumentsJournal, True) Then
                        .AddContextFunction("ContextFunctions", "Documents", Core.Resources.Documents, AddressOf myFuncShowMaterialDocuments, "journal_16.png", "", False, True)
                    End If

                    ' Code editing depends on a per-user parameter rather than an access right.
                    If BOS.Params.AllowEditCodeOfDirectories(BOS.UserId) Then
                        .AddContextFunction("ContextFunctions", "EditOnlyMTCode", Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyMTCode, "", "", True, True)
                    End If
                End If

                ' The suppliers entry is added whatever the focus; myFuncShowPartnersMT does
                ' nothing without a focused row.
                If BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.PartnersMT, True) Then
                    .AddContextFunction("ContextFunctions", "ShowPartnersMT", Core.Resources.Suppliers, AddressOf myFuncShowPartnersMT, "", "", False, True)
                End If
                ' The waybill barcode import is offered only when BOS.IsAdmin is True.
                If BOS.IsAdmin Then
                    .AddContextSeparator("ContextFunctions")
                    .AddContextFunction("ContextFunctions", "Import_eWayBillBarCodes", Core.GE.Resources.Import_eWayBillBarCodes, AddressOf Import_eWayBillBarCodes, "RS_Logo_16.png", "RS_Logo_32.png", True, True)
                End If
                ' Group edit needs AllowOperation and a selection; the extension group edit is
                ' added under its own group only when the extension definition was loaded in the
                ' constructor.
                If Me.AllowOperation AndAlso .GetSelectedAny Then
                    .AddContextSeparator("EditSelected")
                    .AddContextFunction("ContextFunctions", "EditSelected", Core.Resources.EditSelected, AddressOf EditSelected, "groupEdit_16.png", "", True, True)

                    If mDocExtensionDef IsNot Nothing Then
                        .AddContextFunction("GoodsGroupEdit", "ProductExtensionsGroupEdit", Core.Resources.ExtensionsFieldsGroupEdit, AddressOf ProductExtensionsGroupEdit, "groupEdit_16.png", "", True, True)
                    End If
                End If

            End With
        End If
    End Sub

    ''' <summary>
    ''' Child views get AllowOperation only when the user has both the specific right and the
    ''' Materials right, so editing there needs both; the suppliers and price list commands follow
    ''' the same rule.
    ''' </summary>
    Private Sub myFuncShowComplectPart()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim dv As MTComplectsPartsDataView = New MTComplectsPartsDataView(row.MTId)
                dv.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTComplectsParts, False) AndAlso BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials, False)

                dv.Show(False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a new income document with one specification row per chosen material and opens it in
    ''' its document window. With no selection it uses the focused row; with a selection it uses all
    ''' selected rows and ignores focus.
    ''' </summary>
    Private Sub CreateNewMTIncomeDoc()
        Dim doc As New BusinessObjects.MTIncomeGE(BOS)

        ' The lambda captures i by reference, so each row gets the counter value at the moment it
        ' is created; i is raised after each add, giving RowIds 0, 1, 2 for three materials and
        ' MaxRowId 3.
        Dim i As Integer = 0
        Dim addRow = New Func(Of BusinessObjects.Directories.MaterialsRow, BusinessObjects.MTIncome.MTIncomeSpecificationRow)(Function(currentRow As BusinessObjects.Directories.MaterialsRow) As BusinessObjects.MTIncome.MTIncomeSpecificationRow
                                                                                                                                  Dim newRow = New BusinessObjects.MTIncome.MTIncomeSpecificationRow(doc)
                                                                                                                                  With newRow
                                                                                                                                      .RowId = i
                                                                                                                                      .MtId = currentRow.MTID
                                                                                                                                      .MtCode = currentRow.MTCode
                                                                                                                                      .MtName = currentRow.Caption
                                                                                                                                      .UnitBrief = currentRow.UnitBrief
                                                                                                                                      ' Every new line starts with quantity 1, and the
                                                                                                                                      ' material's VAT flag is copied so the VAT sum below
                                                                                                                                      ' can pick out the taxable lines.
                                                                                                                                      .Quantity = 1
                                                                                                                                      .VAT = currentRow.VAT
                                                                                                                                      .SyntAcc = currentRow.SyntAcc
                                                                                                                                      .CPACode = currentRow.CPACode
                                                                                                                                      ' Summa is Cost times Quantity rounded to 2 decimal
                                                                                                                                      ' places.
                                                                                                                                      .Summa = DecimalExtension.RoundAs(.Cost * .Quantity, 2)
                                                                                                                                  End With
                                                                                                                                  Return newRow
                                                                                                                              End Function)

        Try
            With doc
                ' Storage is set only when the user has a non-blank default storage; otherwise the
                ' document keeps the value it was created with.
                Dim defStorage As String = BOS.Params.DefaultStorage(BOS.UserId)
                .DocDate = Settings.HostingEnvironment.CurrentDate
                If Not String.IsNullOrWhiteSpace(defStorage) Then
                    .Storage = defStorage
                End If
                .PartnerSyntAcc = BOS.Params.CreditForMTAcc
                .PrePaymentSyntAcc = BOS.Params.DepositMTAcc
                ' Without a panel no rows are added and MaxRowId stays 0.
                If Not CurrentViewPanel Is Nothing Then
                    If Not CurrentViewPanel.GetSelectedAny Then
                        Dim mtRow As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
                        If Not mtRow Is Nothing Then
                            .MTList.Add(addRow(mtRow))
                            i += 1
                        End If
                    Else
                        For Each mtRow As BusinessObjects.Directories.MaterialsRow In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Directories.MaterialsRow)()
                            .MTList.Add(addRow(mtRow))
                            i += 1
                        Next
                    End If
                End If
                ' MaxRowId equals the number of rows added, one more than the highest RowId.
                .MaxRowId = i

                Dim vatValue = BOS.Params.VAT
                ' VAT is taken out of VAT-inclusive amounts as Summa * rate / (100 + rate): with
                ' rate 20 and Summa 120 that is 120 * 20 / 120 = 20. Only rows flagged VAT count,
                ' and the total is rounded to 2 places.
                .SummVAT = DecimalExtension.RoundAs(.MTList.Where(Function(row) row.VAT).Sum(Function(row) (row.Summa * vatValue) / (100 + vatValue)), 2)
                ' Summ totals all rows whatever their VAT flag.
                .Summ = DecimalExtension.RoundAs(.MTList.Sum(Function(row) row.Summa), 2)
            End With

            Dim wnd = modDocumentWindow.GetDocumentWindow(doc)
            wnd.Show(False)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Opens the suppliers view for the focused material, filtered by its code.
    ''' </summary>
    Private Sub myFuncShowPartnersMT()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim dv As New PartnersMTDataView(False)
                dv.ItemCode = row.MTCode
                dv.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.PartnersMT, False) AndAlso BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials, False)
                dv.Show(False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every selected material after one confirmation, each in its own transaction. Unlike
    ''' Delete, ValidateDelete is not called and no complectation warning is shown.
    ''' </summary>
    Private Sub DeleteSelectedRows()
        If Not CurrentViewPanel Is Nothing Then
            If MessageBox.Show(Core.Resources.ConfirmSelectedRowsDelete, CommonConst.ProgramName(),
                                                System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                ' Wait cursor for the whole loop, cleared after the last row.
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                For Each row As BusinessObjects.Directories.MaterialsRow In CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Directories.MaterialsRow)()
                    BOS.BeginTrans()
                    Dim doc = New BusinessObjects.Material(BOS, row.MTID, False, True)
                    doc.Delete(False)
                    ' The panel is told about each id inside the transaction, before CommitTrans.
                    CurrentViewPanel.Update(row.MTID, True)
                    BOS.CommitTrans()
                Next

                System.Windows.Input.Mouse.OverrideCursor = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the price lists of the focused material; it uses Show(True, True) where the suppliers
    ''' and complectation views use Show(False, True).
    ''' </summary>
    Private Sub myFuncShowPriceList()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim dv As New PriceListsDataView(False, row.MTID)
                dv.AllowOperation = BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTPriceList, False) AndAlso BOS.UserAccess(SubSystemTypes.MaterialsSS, NavigationBarCommands.Materials, False)
                dv.Show(True, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Asks for a new code for the focused material in a small dialog; the change itself is made in
    ''' the validation handler, and a failure there marks the validation invalid.
    ''' </summary>
    Private Sub myFuncEditOnlyMTCode()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)

            If Not row Is Nothing Then
                Dim dialog As New DialogWindow(Nothing) With {.Caption = Core.Resources.EditCodeOfDirectories & " - " & BusinessObjects.Resources.Resources.MaterialValue}

                ' The current code is shown in a read-only materials drop-down, so the user can
                ' see it but not change it.
                Dim oldMTCodeTextEdit As DropDownControl = dialog.AddDropDownControl("OldMTCode", Core.Resources.OldCode, New MaterialsDataView(False, True, False), True, False, False, True, -1)
                oldMTCodeTextEdit.IsReadOnly = True
                ' The 20-character limit matches ValueMemberLength below.
                Dim newMTCodeTextEdit As TextEditExt = dialog.AddStringControl("NewMTCode", Core.Resources.NewCode, 20, True, False)

                dialog.Value("OldMTCode") = row.MTCode
                dialog.SetFocusOnActivation = newMTCodeTextEdit
                AddHandler dialog.WindowValidation, AddressOf EditOnlyMTCodeValidation
                dialog.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Trims both codes before comparing, so a new code that differs only in surrounding spaces
    ''' counts as unchanged and raises NewCodeEqualToOldCode.
    ''' </summary>
    Private Sub EditOnlyMTCodeValidation(dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim newMTCodeValue As String = DirectCast(dialog.Value("NewMTCode"), String).Trim
            ' The material is reloaded by the old code held in the dialog, not from the grid row.
            Dim materials As New BusinessObjects.Material(BOS, DirectCast(dialog.Value("OldMTCode"), String), False, True)
            If newMTCodeValue = materials.MTCode.Trim Then
                Throw New QuataVik.Core.ASException(Core.Resources.NewCodeEqualToOldCode)
            End If
            ' The code change runs in a transaction, and the panel row is updated by MTID
            ' afterwards.
            BOS.BeginTrans()
            materials.EditOnlyMTCode(newMTCodeValue)
            BOS.CommitTrans()
            If Not CurrentViewPanel Is Nothing Then
                CurrentViewPanel.Update(materials.MTID, True)
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewMTCode")
        End Try
    End Sub

#Region "Materials Reports"
    ''' <summary>
    ''' Opens the material reports for the focused row's code; errors go to the shared handler.
    ''' </summary>
    Private Sub myFuncGoodsReports()
        Try
            If Not CurrentViewPanel Is Nothing Then
                Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
                If Not row Is Nothing Then
                    MaterialReports(row.MTCode, QuataVik.Core.UI.Settings.HostingEnvironment())
                End If
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the materials document journal filtered to the focused row's code; its AllowOperation
    ''' comes from AllowOperationOrView rather than UserAccess.
    ''' </summary>
    Private Sub myFuncShowMaterialDocuments()
        If Not CurrentViewPanel Is Nothing Then
            Dim row As BusinessObjects.Directories.MaterialsRow = CType(CurrentViewPanel.FocusedRow, BusinessObjects.Directories.MaterialsRow)
            If Not row Is Nothing Then
                Dim DocumentsJournal As New QuataVik.Accountant.WPFClient.Reports.DocumentsJournalDataView("MTDOCUMENT", "", Accountant.BusinessObjects.Common.CommonConst.TaxInvoiceTypes.ReturnBase, False)

                DocumentsJournal.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTDocumentsJournal, False)
                DocumentsJournal.MtCode = row.MTCode

                DocumentsJournal.Show(True, True)
            End If
        End If
    End Sub

#End Region

#Region " GroupEdit "

    ''' <summary>
    ''' Builds a dialog of change-demand controls, then applies only the fields the user marked as
    ''' changed to every selected material. Each material is loaded fresh and stored in its own
    ''' transaction, and failures are collected so that one bad row does not stop the rest.
    ''' </summary>
    Protected Sub EditSelected()
        ' The selection is captured before the dialog opens, so the rows edited are those selected
        ' at that moment.
        Dim selectedRows As List(Of BusinessObjects.Directories.MaterialsRow) = CurrentViewPanel.GetSelectedRows(Of BusinessObjects.Directories.MaterialsRow)()
        Dim errorsReport As New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "GroupEditMaterials")
        Dim dialogWindow As DialogWindow = New DialogWindow(Nothing)

        With dialogWindow
            .Caption = Core.Resources.EditSelected
            .Name = "EditSelectedMaterials"
            ' The returned names are the dialog keys, handed to the validation handler below.
            Dim fieldNames As List(Of String) = AddControlsInEditSelectedDialog(dialogWindow)

            ' The handler ignores the event arguments and validates through
            ' GroupEditDialogValidation with the captured dialog and field names.
            AddHandler .WindowValidation, New DialogWindow.WindowValidationEventHandler(Sub()

                                                                                            GroupEditDialogValidation(dialogWindow, fieldNames)

                                                                                        End Sub)

            ' Nothing is changed when the dialog is cancelled.
            If dialogWindow.ShowDialog() Then
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                For Each materialsRow As BusinessObjects.Directories.MaterialsRow In selectedRows
                    EditOneProduct(dialogWindow, New BusinessObjects.Material(BOS, materialsRow.MTID, False, True), errorsReport)
                Next

                System.Windows.Input.Mouse.OverrideCursor = Nothing
                ' Errors are shown in one report after all rows have been processed.
                If errorsReport.HasErrors() Then
                    errorsReport.Show(False, True)
                End If

                ' Every selected row is updated in the panel, including those whose store failed.
                For Each materialsRow As BusinessObjects.Directories.MaterialsRow In selectedRows
                    CurrentViewPanel.Update(materialsRow.MTID, True)
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Creates one change-demand control per editable field and returns the same keys;
    ''' ApplyValuesFromEditSelectedDialog reads the values back by these names, so a key added here
    ''' must also be handled there.
    ''' </summary>
    Private Function AddControlsInEditSelectedDialog(dialog As DialogWindow) As List(Of String)
        ' The expense method key is "ExpMethod", while the grid column is "ExpenseMethod" and the
        ' Material property is ExpenseMethod.
        Dim result As List(Of String) = New List(Of String) From {"Group",
                    "CPACode",
                    "SyntAcc",
                    "MTSaleIncomeAcc",
                    "MTRetailSaleIncomeAcc",
                    "MTSaleExpenseAcc",
                    "ExpMethod",
                    "VAT",
                    "Coeff",
                    "MinQty"}

        ' Account drop-downs list only partner-identified accounts when ShowPartIdentAccounts is
        ' on and all other accounts otherwise; the same choice applies to all four account fields.
        Dim chartOfAccountsType As BusinessObjects.Directories.ChartOfAccountsPartnerIdentType = If(BOS.Params.ShowPartIdentAccounts, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.PartnerIdent, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent)

        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "Group", Core.Resources.Group, New MTGroupDataView("", True), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "CPACode", Core.Resources.ADGGAAClassification, New CPACodesDataView(CommonConstants.Classifiers.CPA), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "SyntAcc", Core.Resources.Account, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, chartOfAccountsType, "", "", False, True), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "MTSaleIncomeAcc", BusinessObjects.Resources.Resources.SaleIncomeAcc, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, chartOfAccountsType, "", "", False, True), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "MTRetailSaleIncomeAcc", BusinessObjects.Resources.Resources.RetailSaleIncomeAcc, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, chartOfAccountsType, "", "", False, True), False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "MTSaleExpenseAcc", BusinessObjects.Resources.Resources.SaleExpenseAcc, New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.All, chartOfAccountsType, "", "", False, True), False, False, False, True, -1, Nothing, True)

        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "ExpMethod", Core.Resources.MTExpenseMethod, New MTExpenseMethodsDataView, False, False, False, True, -1, Nothing, True)
        DialogChangeDemandControls.AddChangeDemandBooleanControl(dialog, "VAT", Core.Resources.OptionsVAT, False, Nothing)

        ' The precision pairs 7, 4 and 14, 4 match the grid formats of the same columns.
        DialogChangeDemandControls.AddChangeDemandNumericControl(dialog, "Coeff", Core.Resources.OverHeadExpCoeff, 7, 4, True, False, True, False, Nothing)
        DialogChangeDemandControls.AddChangeDemandNumericControl(dialog, "MinQty", Core.Resources.MinQty, 14, 4, False, False, True, False, Nothing)

        Return result
    End Function


    ''' <summary>
    ''' Applies the dialog values and stores one material in its own transaction. On failure it
    ''' rolls back only when a transaction is still active, because the error can come from
    ''' ApplyValuesFromEditSelectedDialog before BeginTrans as well as from Store after it.
    ''' </summary>
    Private Sub EditOneProduct(dialog As DialogWindow, product As BusinessObjects.Material, errorRepViewer As EnumerateErrorsReportViewer)

        Try
            ApplyValuesFromEditSelectedDialog(dialog, product)

            BOS.BeginTrans()

            ' The store is flagged as a group edit and logged with the EditSelected comment.
            product.Store(New StoreRequest() With {.IsGroupEdited = True, .DocLogComment = Core.Resources.EditSelected})
            BOS.CommitTrans()
        Catch ex As Exception
            If BOS.ActiveTrans() Then
                BOS.RollBackTrans()
            End If

            errorRepViewer.AddError(ex, New Guid, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the fields whose change-demand control is marked as changed, so every other
    ''' property of each material keeps its stored value.
    ''' </summary>
    Private Sub ApplyValuesFromEditSelectedDialog(dialog As DialogWindow, product As BusinessObjects.Material)

        With product
            If DialogChangeDemandControls.IsFieldChanged(dialog, "Group") Then

                .Group = CType(dialog.Value("Group"), String)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "CPACode") Then

                .CPACode = CType(dialog.Value("CPACode"), String)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "SyntAcc") Then

                .SyntAcc = CType(dialog.Value("SyntAcc"), String)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "MTSaleIncomeAcc") Then

                .MTSaleIncomeAcc = CType(dialog.Value("MTSaleIncomeAcc"), String)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "MTRetailSaleIncomeAcc") Then

                .MTRetailSaleIncomeAcc = CType(dialog.Value("MTRetailSaleIncomeAcc"), String)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "MTSaleExpenseAcc") Then

                .MTSaleExpenseAcc = CType(dialog.Value("MTSaleExpenseAcc"), String)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "ExpMethod") Then

                .ExpenseMethod = CType(dialog.Value("ExpMethod"), String)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "VAT") Then

                .VAT = CType(dialog.Value("VAT"), Boolean)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "Coeff") Then

                .Coeff = CType(dialog.Value("Coeff"), Decimal)
            End If

            If DialogChangeDemandControls.IsFieldChanged(dialog, "MinQty") Then

                .MinQTY = CType(dialog.Value("MinQty"), Decimal)
            End If
        End With
    End Sub

#End Region

#Region "Gnerated Ext"
    ''' <summary>
    ''' Loaded in the constructor only when AllowEdit holds; Nothing disables the extension group
    ''' edit.
    ''' </summary>
    Private mDocExtensionDef As QuataVik.Core.MetaData.DocumentExtensionDefinition
    ''' <summary>
    ''' The same list is handed to ConstructExtensionUIDialog, the validation check and
    ''' ApplyExtensionValuesFromDialog, so all three work on the same items.
    ''' </summary>
    Private mExtensionDataItems As List(Of QuataVik.Core.MetaData.DataItem)

    ''' <summary>
    ''' Unlike EditSelected, this falls back to the focused row when nothing is selected; otherwise
    ''' it follows the same load, store, report and update sequence.
    ''' </summary>
    Private Sub ProductExtensionsGroupEdit()
        If mDocExtensionDef Is Nothing Then
            Return
        End If

        Dim selectedRows As List(Of BusinessObjects.Directories.MaterialsRow) = New List(Of BusinessObjects.Directories.MaterialsRow)
        Dim errorsReport As New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "ProductExtensionsGroupEdit")
        Dim dialogWindow = New DialogWindow(Nothing)
        AddHandler dialogWindow.WindowValidation, New DialogWindow.WindowValidationEventHandler(AddressOf GroupEditExtDialogValidation)
        With CurrentViewPanel
            If .GetSelectedAny Then
                selectedRows = .GetSelectedRows(Of BusinessObjects.Directories.MaterialsRow)()
            Else
                selectedRows.Add(CType(.FocusedRow, BusinessObjects.Directories.MaterialsRow))
            End If
        End With
        dialogWindow.Caption = Core.Resources.EditSelected
        dialogWindow.Name = "ProductExtensionsGroupEdit"
        ' The dialog controls are built from the extension definition before ShowDialog.
        MetaDataModule.ConstructExtensionUIDialog(mDocExtensionDef, mExtensionDataItems, dialogWindow, BusinessObjects.Resources.Resources.Materials)

        If dialogWindow.ShowDialog() Then
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            For Each materialsRow As BusinessObjects.Directories.MaterialsRow In selectedRows
                EditOneProductExt(New BusinessObjects.Material(BOS, materialsRow.MTID, False, True), dialogWindow, errorsReport)
            Next

            System.Windows.Input.Mouse.OverrideCursor = Nothing
            If errorsReport.HasErrors() Then
                errorsReport.Show(False, True)
            End If

            For Each materialsRow As BusinessObjects.Directories.MaterialsRow In selectedRows
                CurrentViewPanel.Update(materialsRow.MTID, True)
            Next
        End If
    End Sub

    Private Sub GroupEditExtDialogValidation(dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        MetaDataModule.CheckGroupEditExtDialogValidation(mExtensionDataItems, dialog, args)
    End Sub

    ''' <summary>
    ''' Differs from EditOneProduct in that the store is not flagged as a group edit and only the
    ''' exception message is recorded.
    ''' </summary>
    Private Sub EditOneProductExt(productDoc As BusinessObjects.Material, dialog As DialogWindow, errorRepViewer As EnumerateErrorsReportViewer)

        Try
            MetaDataModule.ApplyExtensionValuesFromDialog(productDoc, mExtensionDataItems, dialog)
            BOS.BeginTrans()

            productDoc.Store(New StoreRequest() With {.DocLogComment = Core.Resources.DocExtensionsGroupEdit})

            BOS.CommitTrans()
        Catch ex As Exception
            If BOS.ActiveTrans() Then
                BOS.RollBackTrans()
            End If

            errorRepViewer.AddError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Imports waybill barcodes through the eWayBills client: the identity is fetched and the
    ''' service user checked first, and the import window runs only if that check passes. Using
    ''' disposes the client on every path, the early return included.
    ''' </summary>
    Private Sub Import_eWayBillBarCodes()
        Dim rsProvider As New Core.UI.GE.GE.RSIdentityProvider()
        Using eWayBillsClient As New Core.GE.eWayBillsClient(Core.GE.eWayBillsClientBufferSize.Big, AddressOf rsProvider.GetRSIdentity)
            eWayBillsClient.GetUserIdentity()

            If Not eWayBillsClient.CheckServiceUser() Then
                Return
            End If
            'Вызываем страницу импорта
            Dim importWnd = New ProgressImportWayBillBarCodes(eWayBillsClient)
            importWnd.ShowDialog()

            Dim importedCount = importWnd.ImportedCount
            Dim importedErrorsCount = importWnd.ImportedErrorsCount

            ' A non-zero imported count refreshes the panel and reports both counts; a zero count
            ' shows the no-data message, even if errors were counted.
            If importedCount <> 0 Then

                If Not CurrentViewPanel Is Nothing Then
                    CurrentViewPanel.Refresh(False)
                End If

                MessageBox.Show(String.Format(Core.Resources.ImportCompletedWithErrors, importedCount, importedErrorsCount), Core.Resources.ImportSuccessfullyCompleted)
            Else
                MessageBox.Show(Core.GE.Resources.NoDataForImport, Core.GE.Resources.Import_eWayBillBarCodes)
            End If

        End Using
    End Sub
#End Region

    ''' <summary>
    ''' In drop-down mode the value is the material code, up to 20 characters, and the comment is
    ''' the caption.
    ''' </summary>
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        Return 20
    End Function

    ''' <summary>
    ''' Index points into Data; the code is returned as stored, while GetRowByValue trims trailing
    ''' spaces before looking a code up.
    ''' </summary>
    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        Dim res As String
        Dim CurRow As BusinessObjects.Directories.MaterialsRow = CType(Me.Data(Index), BusinessObjects.Directories.MaterialsRow)
        res = CurRow.MTCode
        Return res
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Dim res As String
        Dim CurRow As BusinessObjects.Directories.MaterialsRow = CType(Me.Data(Index), BusinessObjects.Directories.MaterialsRow)
        res = CurRow.Caption
        Return res
    End Function

    Protected Overrides ReadOnly Property AddNewSupported As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The lookup's add and edit buttons are always supported but enabled only with the Materials
    ''' right checked in the constructor.
    ''' </summary>
    Protected Overrides ReadOnly Property AddNewEnabled As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property
    Protected Overrides ReadOnly Property EditSupported As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property EditEnabled As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property
    ''' <summary>
    ''' Opens a modal new-material window at the given position; on OK it returns the new code and
    ''' caption through the ByRef parameters, otherwise it leaves them unchanged and returns False.
    ''' </summary>
    Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String,
                                        ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
        Dim wnd As New MaterialDocumentWindow
        wnd.Doc = New BusinessObjects.Material(BOS)
        wnd.Owner = Owner
        wnd.Top = Top
        wnd.Left = Left
        If wnd.ShowDialog() Then
            AddNew = True
            Value = wnd.Doc.MTCode
            Comment = wnd.Doc.Caption
        Else
            AddNew = False
        End If
        wnd = Nothing
    End Function

    ''' <summary>
    ''' Loads the material by the current code in Value rather than by id; the code may change in
    ''' the window, so on OK Value is replaced with the stored code.
    ''' </summary>
    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String,
                                      ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
        Dim wnd As New MaterialDocumentWindow
        wnd.Doc = New BusinessObjects.Material(BOS, Value, False, True)
        wnd.Owner = Owner
        wnd.Top = Top
        wnd.Left = Left
        If wnd.ShowDialog() Then
            Edit = True
            Value = wnd.Doc.MTCode
            Comment = wnd.Doc.Caption
        Else
            Edit = False
        End If
        wnd = Nothing
    End Function

    ''' <summary>
    ''' Resolves a typed code to a row; on success Comment gets the caption and RealValue the stored
    ''' code, and on failure both are left untouched.
    ''' </summary>
    Protected Overrides Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
        Dim CurRow As BusinessObjects.Directories.MaterialsRow = GetRowByValue(Value)
        If CurRow Is Nothing Then
            Validate = False
        Else
            Comment = CurRow.Caption
            RealValue = CurRow.MTCode
            Validate = True
        End If
    End Function

    Public Overrides Function GetRowByValue(Value As String) As BusinessObjects.Directories.MaterialsRowWithPrices
        ' Only trailing spaces are removed; the cast relies on the provider assigned in the
        ' constructor.
        Value = RTrim(Value)
        Return DirectCast(DataProvider, BusinessObjects.Directories.MaterialsWithPricesDataProvider).GetRowByCode(Value)
    End Function

    ''' <summary>
    ''' Parameters dialog opened by ShowDialog; Prepare takes its name and help id from the owning
    ''' view.
    ''' </summary>
    Private Class MaterialsDialog
        Inherits DataViewParametersDialogWindow
        Private mDataView As MaterialsWithPricesDataView

        Public Sub New(ByVal dataView As MaterialsWithPricesDataView)
            MyBase.New(dataView, Nothing)
            mDataView = dataView
        End Sub


        Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
            Caption = BusinessObjects.Resources.Resources.Materials
            Name = mDataView.Name
            HelpId = mDataView.HelpID
        End Sub
    End Class

#Region "Export Members "
    ''' <summary>
    ''' Export follows AllowOperation, and each exported row is reloaded as a Material by id before
    ''' PrepareToExport.
    ''' </summary>
    Public Overrides ReadOnly Property AllowExport As Boolean
        Get
            Return AllowOperation
        End Get
    End Property
    Public Overrides Function PrepareToExport(row As BusinessObjects.Directories.MaterialsRowWithPrices) As Core.Exchange.ExchangeBase()
        Return New BusinessObjects.Material(BOS, row.MTID, False, True).PrepareToExport
    End Function
#End Region

End Class
End Namespace

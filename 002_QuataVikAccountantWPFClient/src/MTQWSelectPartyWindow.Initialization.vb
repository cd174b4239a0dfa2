' Builds the dialog for entering one item row of an accounting document and for choosing the stock
' lots, or parties, that the row draws from. InnerInitialize first derives document-type flags
' from mDocType, because every later branch reads them. It then decides which editors exist, which
' data view feeds each picker and which values are fixed by the document, and places them in
' layout groups. Next it builds the parties grid, calls Load, and applies the ExpMethod and
' dialog-mode restrictions, which need those controls to exist already. GetTitle composes the
' window caption from the document type, the document date and the mode.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Partial Public Class MTQWSelectPartyWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    ' Other Members


#Region "Controls"
#End Region


#Region "Initialization / Localization of the window"
    ''' <summary>
    ''' Creates and configures every control of the dialog in a fixed order: flags, then editors,
    ''' then the parties grid, then Load, then restrictions. Several fields (DD_ItemType, DD_FADep,
    ''' DD_Empl, DD_Storage, CE_InitPrice, the discount editors, CE_Summa, CHK_VAT and the account
    ''' pickers) are only created for some document types. Code that reads them must use the same
    ''' conditions.
    ''' </summary>
    Private Sub InnerInitialize()
        ' The settings path is converted through ImageSourceConverter. TryCast leaves the icon as
        ' Nothing if the converted object is not an ImageSource.
        Dim ErrImage As ImageSource = TryCast(New ImageSourceConverter().ConvertFromString(SettingsHelper.AppIconPath), ImageSource)
        Me.Icon = ErrImage

        ' Sets the added-row counter to zero each time the window is initialized.
        AddedRows = 0

        ' Adding rows is allowed only when the document grid permits it and the dialog is not in
        ' view mode.
        IsAllowAddRowAndNotViewMode = mMTDocGrid.AllowAdd AndAlso mMode <> DialogWindowMode.ViewMode
        IsDocTypeInvoiceOrRetail = mDocType.Inlist(DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc)
        IsDocTypeMtRetToSup = mDocType = DocumentType.MTReturnToSupplierDoc
        IsDocTypeQW = mDocType.Inlist(DocumentType.QWOffDoc, DocumentType.QWMoveDoc)

        LayoutControl.ScrollBars = DevExpress.Xpf.Core.ScrollBars.Auto

        Title = GetTitle()

        NextButton.Content = QuataVik.Core.Resources.NextWord
        OkButton.Content = QuataVik.Core.Resources.Ok
        CancelButton.Content = QuataVik.Core.Resources.Cancel

        ' Invoice, retail invoice, complectation and return-to-supplier rows use a two-column
        ' layout. The left box holds what identifies the item, and the right box holds quantity,
        ' price and sum. For other types the three groups stay Nothing, and items are placed with
        ' that Nothing parent.
        Dim isUseRows As Boolean = IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc OrElse IsDocTypeMtRetToSup

        Dim MainGroup As LayoutGroup = Nothing
        Dim LeftGroup As LayoutGroup = Nothing
        Dim RightGroup As LayoutGroup = Nothing
        If isUseRows Then
            MainGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
            MainGroup.VerticalAlignment = VerticalAlignment.Top
            LeftGroup = AddLayoutGroup(MainGroup, LayoutGroupView.GroupBox, Orientation.Vertical, "")
            LeftGroup.HorizontalAlignment = HorizontalAlignment.Stretch
            LeftGroup.VerticalAlignment = VerticalAlignment.Stretch
            RightGroup = AddLayoutGroup(MainGroup, LayoutGroupView.GroupBox, Orientation.Vertical, "")
            RightGroup.HorizontalAlignment = HorizontalAlignment.Stretch
            RightGroup.VerticalAlignment = VerticalAlignment.Stretch
        End If

        Dim layoutItem As LayoutItemWithRequired

        ' The item-type picker exists only for invoices and complectation. Invoices list row types
        ' for the plain or the retail invoice, chosen by IsDocTypeInvoice. Complectation lists
        ' part types.
        If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc Then
            DD_ItemType = New DropDownControl With {.Name = "ItemType"}
            layoutItem = AddLayoutItem(QuataVik.Core.Resources.TypeWord, LeftGroup)
            CommonEventHandlers.AddIsRequiredBinding(DD_ItemType, layoutItem)
            With DD_ItemType
                If IsDocTypeInvoiceOrRetail Then
                    .DataView = New DirectoriesInner.InvoiceRowTypesDataView(If(IsDocTypeInvoice, CommonConst.InvoiceTypes.Invoice, CommonConst.InvoiceTypes.InvoiceRetail))
                Else
                    .DataView = New DirectoriesInner.ComplectPartTypesDataView(False)
                End If
                .Owner = Me
                .Width = .RecommendedWidth
                .IsRequired = True
            End With
            layoutItem.Content = DD_ItemType
        End If

        ' For QW off and move documents, department and employee are preset from mFADep and
        ' mEmployee and are locked. This is the same pair that filters the QW availability list
        ' used for the item code below.
        If IsDocTypeQW Then
            DD_FADep = New DropDownControl
            layoutItem = AddLayoutItem(QuataVik.Accountant.BusinessObjects.Resources.Resources.FADepartmentOut, MainGroup)
            CommonEventHandlers.AddIsRequiredBinding(DD_FADep, layoutItem)
            With DD_FADep
                .DataView = New Directories.FADepartmentsListDataView(True)
                .Owner = Me
                .Width = .RecommendedWidth
                .IsRequired = True
                .Code = mFADep
                .IsReadOnly = True
                .IsEnabled = False
            End With
            layoutItem.Content = DD_FADep


            DD_Empl = New DropDownControl
            layoutItem = AddLayoutItem(QuataVik.Accountant.BusinessObjects.Resources.Resources.FAEmployeeOut, MainGroup)
            CommonEventHandlers.AddIsRequiredBinding(DD_Empl, layoutItem)
            With DD_Empl
                .DataView = New Directories.EmployeesDataView(True, "", True)
                .Owner = Me
                .Width = .RecommendedWidth
                .IsRequired = True
                .Code = mEmployee
                .IsReadOnly = True
                .IsEnabled = False
            End With
            layoutItem.Content = DD_Empl
        Else
            ' The storage can be picked only for invoices and returns to supplier. Every other
            ' non-QW type gets mStorage, and the picker is locked. This matches the storage that
            ' filters the MT availability list below.
            DD_Storage = New DropDownControl
            layoutItem = AddLayoutItem(QuataVik.Core.Resources.Storage, If(isUseRows, LeftGroup, MainGroup))
            CommonEventHandlers.AddIsRequiredBinding(DD_Storage, layoutItem)
            With DD_Storage
                .DataView = New Directories.StoragesDataView()
                .Owner = Me
                .Width = .RecommendedWidth
                .IsRequired = True
                If Not IsDocTypeInvoiceOrRetail AndAlso Not IsDocTypeMtRetToSup Then
                    .Code = mStorage
                    .IsReadOnly = True
                    .IsEnabled = False
                End If
            End With
            layoutItem.Content = DD_Storage
        End If

        DD_ItemCode = New DropDownControl With {.Name = "ItemCode"}
        layoutItem = AddLayoutItem(QuataVik.Core.Resources.Code, If(isUseRows, LeftGroup, MainGroup))
        CommonEventHandlers.AddIsRequiredBinding(DD_ItemCode, layoutItem)
        With DD_ItemCode
            .AllowAdditionButtons = True
            .CodeWidth = 12
            ' The code picker shows its own comment text only in the single-column layout.
            .ShowComment = Not isUseRows
            ' Invoices, view mode and rows already stored and not drafts get the full materials
            ' list. QW types get availability by date, department and employee. All other types
            ' get MT availability by date, storage and price-list type.
            If IsDocTypeInvoiceOrRetail OrElse mMode = DialogWindowMode.ViewMode OrElse IsStoreInDbAndAlsoNotIsDraft Then
                .DataView = New Directories.MaterialsDataView(False, True, False)
            ElseIf IsDocTypeQW Then
                .DataView = New QWAvailabilityListDataView(mDocDate, mFADep, mEmployee)
            Else
                .DataView = New Reports.MTAvailabilityListDataView(mDocDate, mStorage, mPriceListType, Nothing)
            End If

            .Owner = Me
            .Width = .RecommendedWidth
            .IsRequired = True
        End With
        layoutItem.Content = DD_ItemCode

        layoutItem = AddLayoutItem(QuataVik.Core.Resources.Name, If(isUseRows, LeftGroup, MainGroup))
        TE_ItemName = New TextEditExt
        CommonEventHandlers.AddIsRequiredBinding(TE_ItemName, layoutItem)
        With TE_ItemName
            .IsRequired = True
            ' The name and unit boxes are read-only for every type. They are enabled, so that
            ' their text is shown active, only for invoices.
            .IsReadOnly = True
            .IsEnabled = IsDocTypeInvoiceOrRetail
            ' Invoices allow 255 characters and other types 200. Width is computed from MaxLength
            ' afterwards, so changing the limit also resizes the box.
            .MaxLength = If(IsDocTypeInvoiceOrRetail, 255, 200)
            .MinWidth = 20
            .Width = UI.SizeCalculator.WidthForString(.MaxLength)
        End With
        layoutItem.Content = TE_ItemName

        layoutItem = AddLayoutItem(QuataVik.Core.Resources.Unit, If(isUseRows, LeftGroup, MainGroup))
        TE_Unit = New TextEditExt
        CommonEventHandlers.AddIsRequiredBinding(TE_Unit, layoutItem)
        With TE_Unit
            .IsRequired = True
            .IsReadOnly = True
            .IsEnabled = IsDocTypeInvoiceOrRetail
            .MaxLength = 6
            .MinWidth = 5
            .Width = UI.SizeCalculator.WidthForString(.MaxLength)
        End With
        layoutItem.Content = TE_Unit

        layoutItem = AddLayoutItem(QuataVik.Core.Resources.Quantity, If(isUseRows, RightGroup, MainGroup))
        CE_Quantity = New PopupCalcEditExt
        CommonEventHandlers.AddIsRequiredBinding(CE_Quantity, layoutItem)
        With CE_Quantity
            .Name = "Quantity"
            ' The quantity mask allows 14 digits with 4 decimals. Precision and display width use
            ' the same figures, so they should be changed together.
            .Mask = DecimalExtension.GetCurrencyFormat(14, 4)
            .Precision = 4
            .IsRequired = True
            .AllowNegativeNumbers = False
            .Width = UI.SizeCalculator.WidthForNumber(14)
        End With
        layoutItem.Content = CE_Quantity

        ' Price is asked only where the row carries its own price, which means invoices and
        ' returns to supplier. The discount pair appears only when mIsUseDiscount is set.
        If IsDocTypeInvoiceOrRetail OrElse IsDocTypeMtRetToSup Then
            layoutItem = AddLayoutItem(QuataVik.Core.Resources.Price, RightGroup)
            CE_InitPrice = New PopupCalcEditExt
            CommonEventHandlers.AddIsRequiredBinding(CE_InitPrice, layoutItem)
            With CE_InitPrice
                .Mask = DecimalExtension.GetCurrencyFormat(18, 4)
                .Precision = 4
                .IsRequired = True
                .AllowNegativeNumbers = False
                .Width = UI.SizeCalculator.WidthForNumber(18)
            End With
            layoutItem.Content = CE_InitPrice

            If mIsUseDiscount Then
                layoutItem = AddLayoutItem(QuataVik.Core.Resources.DiscountPercent, RightGroup)
                CE_DiscountPercent = New PopupCalcEditExt
                CommonEventHandlers.AddIsRequiredBinding(CE_DiscountPercent, layoutItem)
                With CE_DiscountPercent
                    .Mask = DecimalExtension.GetCurrencyFormat(6, 2)
                    .Precision = 2
                    ' Unlike the price fields, the discount percent accepts negative values and is
                    ' not required. It starts at the document's mDiscountPercent.
                    .AllowNegativeNumbers = True
                    .Width = UI.SizeCalculator.WidthForNumber(6)
                    .Value = mDiscountPercent
                End With
                layoutItem.Content = CE_DiscountPercent



                layoutItem = AddLayoutItem(QuataVik.Core.Resources.DiscountedPrice, RightGroup)
                CE_DiscountPrice = New PopupCalcEditExt
                CommonEventHandlers.AddIsRequiredBinding(CE_DiscountPrice, layoutItem)
                With CE_DiscountPrice
                    .Mask = DecimalExtension.GetCurrencyFormat(18, 4)
                    .Precision = 4
                    .IsRequired = True
                    .AllowNegativeNumbers = False
                    .Width = UI.SizeCalculator.WidthForNumber(18)
                End With
                layoutItem.Content = CE_DiscountPrice
            End If

        End If

        ' This condition matches isUseRows, so RightGroup always exists here. The label becomes
        ' the discounted sum for invoices with discount. The sum is required only for invoices.
        If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.MTComplectationDoc OrElse IsDocTypeMtRetToSup Then
            layoutItem = AddLayoutItem(If(IsDocTypeInvoiceOrRetail AndAlso mIsUseDiscount, QuataVik.Accountant.BusinessObjects.Resources.Resources.DiscountSumm, QuataVik.Core.Resources.Summa), RightGroup)
            CE_Summa = New PopupCalcEditExt
            CommonEventHandlers.AddIsRequiredBinding(CE_Summa, layoutItem)
            With CE_Summa
                .Mask = DecimalExtension.GetCurrencyFormat(16, 2)
                .Precision = 2
                .IsRequired = IsDocTypeInvoiceOrRetail
                .AllowNegativeNumbers = False
                .Width = UI.SizeCalculator.WidthForNumber(16)
            End With
            layoutItem.Content = CE_Summa


            If IsDocTypeInvoiceOrRetail OrElse IsDocTypeMtRetToSup Then
                ' The VAT checkbox appears only for invoices and returns when mIsEnableVAT is set,
                ' and it starts unchecked.
                If mIsEnableVAT Then
                    layoutItem = AddLayoutItem(QuataVik.Core.Resources.OptionsVAT, RightGroup)
                    CHK_VAT = New CheckEditExt()
                    CommonEventHandlers.AddIsRequiredBinding(CHK_VAT, layoutItem)
                    With CHK_VAT
                        .IsChecked = False
                        .Focusable = True
                    End With
                    layoutItem.Content = CHK_VAT
                End If
            End If

        End If

        ' One chart-of-accounts view of leaf accounts is built once and shared by both the expense
        ' and the income account pickers.
        Dim ExpIncSyntAccounts = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, "", "", False, True)
        ' The expense account is used by invoices and QW exploitation documents. Its label differs
        ' between the two, and it is placed with a Nothing parent rather than in the row groups.
        If IsDocTypeInvoiceOrRetail OrElse mDocType = DocumentType.QWExploitDoc Then
            DD_ExpSyntAcc = New DropDownControl
            layoutItem = AddLayoutItem(If(IsDocTypeInvoiceOrRetail, QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpAcc, QuataVik.Accountant.BusinessObjects.Resources.Resources.BriefAccExpense), Nothing)
            CommonEventHandlers.AddIsRequiredBinding(DD_ExpSyntAcc, layoutItem)
            With DD_ExpSyntAcc
                .DataView = ExpIncSyntAccounts
                .Owner = Me
                .Width = .RecommendedWidth
            End With
            layoutItem.Content = DD_ExpSyntAcc
        End If

        ' The income account label depends on the type: earnings for invoices, input for moves,
        ' and a plain account label for complectation. These are the only types admitted by the
        ' condition, so the empty default text is always replaced.
        If IsDocTypeInvoiceOrRetail OrElse mDocType.Inlist(DocumentType.MTMoveDoc, DocumentType.MTComplectationDoc) Then
            DD_IncSyntAcc = New DropDownControl
            Dim IncSyntAccText = ""
            If IsDocTypeInvoiceOrRetail Then
                IncSyntAccText = QuataVik.Accountant.BusinessObjects.Resources.Resources.EarnAcc
            ElseIf mDocType = DocumentType.MTMoveDoc Then
                IncSyntAccText = QuataVik.Accountant.BusinessObjects.Resources.Resources.InputAcc
            ElseIf mDocType = DocumentType.MTComplectationDoc Then
                IncSyntAccText = QuataVik.Core.Resources.Account
            End If
            layoutItem = AddLayoutItem(IncSyntAccText, Nothing)
            CommonEventHandlers.AddIsRequiredBinding(DD_IncSyntAcc, layoutItem)
            With DD_IncSyntAcc
                .DataView = ExpIncSyntAccounts
                .Owner = Me
                .Width = .RecommendedWidth
            End With
            layoutItem.Content = DD_IncSyntAcc
        End If

        ' The party checkbox shares a horizontal group with an empty, non-focusable item,
        ' LI_CHK_Party. The ExpMethod check below locks that item together with the checkbox.
        Dim PartyGroup As LayoutGroup = AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal, "")
        layoutItem = AddLayoutItem(QuataVik.Core.Resources.Party, PartyGroup)
        CHK_Party = New CheckEditExt
        CommonEventHandlers.AddIsRequiredBinding(CHK_Party, layoutItem)
        With CHK_Party
            .IsChecked = False
            .Focusable = True
        End With
        layoutItem.Content = CHK_Party

        LI_CHK_Party = AddLayoutItem("", PartyGroup)
        LI_CHK_Party.Focusable = False

        ' The grid cannot add, delete or duplicate rows and shows no buttons. Date, cost and
        ' availability are read-only, so ExpQty, the quantity taken from each lot, is the only
        ' column left editable. The field names given here are used again below to hide or relabel
        ' columns.
        PartiesGrid = New DocumentGridControl With {.Owner = Me}
        LayoutControl.Children.Add(PartiesGrid)
        PartiesGrid.AllowAdd = False
        PartiesGrid.AllowDelete = False
        PartiesGrid.AllowDublicate = False
        PartiesGrid.ShowButtons = False
        PartiesGrid.AddDateColumn("IncomeDate", If(IsDocTypeQW, QuataVik.Accountant.BusinessObjects.Resources.Resources.ExploitationDateShort, QuataVik.Core.Resources.IncomeDateShort), False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        PartiesGrid.AddNumberColumn("Cost", QuataVik.Core.Resources.MtCurCost, 18, 4, False, False, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        AvailableQuantityCol = PartiesGrid.AddNumberColumn("Qty", QuataVik.Core.Resources.Availability, 14, 4, False, True, True, False)
        AvailableQuantityCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        ExpQuantityCol = PartiesGrid.AddNumberColumn("ExpQty", QuataVik.Core.Resources.Quantity, 14, 4, False, True, True, False)
        ' QW documents have no account column.
        If Not IsDocTypeQW Then PartiesGrid.AddStringColumn("SyntAcc", QuataVik.Core.Resources.Account, 12, True).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        PartiesGrid.AddStringColumn("Comment", If(IsDocTypeQW, QuataVik.Accountant.BusinessObjects.Resources.Resources.ExploitDoc, QuataVik.Core.Resources.IncomeDoc), 50, True).AllowEditing = DevExpress.Utils.DefaultBoolean.False

        ' Keeps the grid's table view in its own field for use by other members.
        PartiesTableView = PartiesGrid.View

        PartiesGrid.HorizontalAlignment = HorizontalAlignment.Stretch
        PartiesGrid.VerticalAlignment = VerticalAlignment.Stretch

        ' Minimum size is scaled through SizeCalculator from a 680 by 430 base.
        MinWidth = UI.SizeCalculator.Width(680)
        MinHeight = UI.SizeCalculator.Height(430)

        ' Load runs only after every control and grid column exists. The ExpMethod checks that
        ' follow read a value that is not assigned in this method.
        Load()

        ' With expense method "3" or "4", the per-lot quantity column and the party checkbox are
        ' locked.
        If ExpMethod = "3" OrElse ExpMethod = "4" Then
            ExpQuantityCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            CHK_Party.IsReadOnly = True
            LI_CHK_Party.IsReadOnly = True
        End If

        ' View mode hides Next and OK and makes everything read-only. Edit mode only hides Next,
        ' and it locks the parties grid when the row is stored and not a draft.
        If mMode = DialogWindowMode.ViewMode Then
            NextButton.Visibility = Visibility.Collapsed
            OkButton.Visibility = Visibility.Collapsed
            SetReadOnly()
        ElseIf mMode = DialogWindowMode.EditMode Then
            NextButton.Visibility = Visibility.Collapsed
            If IsStoreInDbAndAlsoNotIsDraft Then SetPartiesGridReadOnly(True)
        End If

        ' With expense method "5", the date and comment columns are hidden and the cost column is
        ' relabelled as the current price.
        If ExpMethod = "5" Then
            PartiesGrid.Grid.Columns("IncomeDate").Visible = False
            PartiesGrid.Grid.Columns("Comment").Visible = False
            PartiesGrid.Grid.Columns("Cost").Header = QuataVik.Accountant.BusinessObjects.Resources.Resources.Currentprice
        End If

        ' Fonts are applied after all controls are created, so every control above gets them.
        UI.Settings.SetFonts(Me)

        ' The Ctrl+Enter handler of the grid is attached last, after the grid is fully configured.
        AddHandler PartiesGrid.ControlEnterPressed, AddressOf OnGridControlEnterPressed
    End Sub

    ''' <summary>
    ''' Concatenates three parts: a row caption chosen by document type, the document date in
    ''' brackets, and a mode caption. A document type or mode not listed adds nothing for its part.
    ''' For example, an MT expense row in edit mode gives the MTExpRow text, then " [" with the
    ''' formatted mDocDate and "]", then CaptionEdit.
    ''' </summary>
    Private Function GetTitle() As String
        Dim Result As String = ""

        Select Case mDocType
            ' For invoices, IsDocTypeInvoice chooses between the plain and the retail invoice row
            ' caption.
            Case DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc ' Счет фактура операции
                Result += If(IsDocTypeInvoice, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTInvoiceRowCaption, QuataVik.Accountant.BusinessObjects.Resources.Resources.MTInvoiceRetailRowCaption)
            Case DocumentType.MTExpenseDoc, DocumentType.MTMoveDoc, DocumentType.QWExploitDoc ' Расходъ материалов, Вводный остаток или Заявка
                Result += QuataVik.Accountant.BusinessObjects.Resources.Resources.MTExpRow
            Case DocumentType.MTComplectationDoc
                Result += QuataVik.Accountant.BusinessObjects.Resources.Resources.MTExpenseRow
            Case DocumentType.QWOffDoc, DocumentType.QWMoveDoc
                Result += QuataVik.Accountant.BusinessObjects.Resources.Resources.QWExpenseRow
        End Select

        ' The date is always appended, even when no type caption was added.
        Result += " [" & DateExtension.FormatDDMMYY(mDocDate) & "]"

        Select Case mMode
            Case DialogWindowMode.NewMode, DialogWindowMode.NewMode
                Result += QuataVik.Core.Resources.CaptionNew
            Case DialogWindowMode.EditMode
                Result += QuataVik.Core.Resources.CaptionEdit
            Case DialogWindowMode.ViewMode
                Result += QuataVik.Core.Resources.CaptionView
            Case DialogWindowMode.DeleteMode
                Result += QuataVik.Core.Resources.CaptionDelete
        End Select

        Return Result
    End Function

#End Region


#Region "XamlBind"

#End Region


End Class

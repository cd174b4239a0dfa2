' Shows a b2b purchase order in a document window where almost nothing can be edited. ConstructUI
' builds the header fields, a products grid with its total, and tabs for the supplier, buyer,
' delivery and mediator. OnEdit and OnView then fill these from Doc through LoadDataToControls and
' lock the fields that were left editable. The grid is bound to a list of copied lines, not to
' Doc.Lines itself. The only action that changes data is Reject: for a Sent order it asks the b2b
' service to set Rejected, reloads Doc by id, refills the controls, clears the changed flag and
' refreshes any open list panel.
Imports System.ComponentModel
Imports System.Windows
Imports QuataVik.Core.UI.DocumentGridControl
Imports QuataVik.b2b
Public Class b2bPurchaseOrderWindow
    Inherits PODocumentWindow(Of b2bPurchaseOrder)

    ''' <summary>
    ''' Header controls. The number, state and comment are made read-only when built. The three
    ''' dates are locked only later, in SetReadOnlyOnEditOnView.
    ''' </summary>
    Private mDocNum As TextEditExt
    Private mCreationDate As DateEditControl
    Private mDeliveryDate As DateEditControl
    Private mModifiedDate As DateEditControl
    Private mStateName As TextEditExt
    Private mComment As TextEditExt
    Private mTotalSum As PopupCalcEditExt

    ''' <summary>
    ''' Supplier tab fields. All are read-only from construction and are filled from Doc.Supplier.
    ''' </summary>
    Private mSupplierLegalName As TextEditExt
    Private mSupplierTIN As TextEditExt
    Private mSupplierPassport As TextEditExt
    Private mSupplierLegalAddress As TextEditExt
    Private mSupplierBankName As TextEditExt
    Private mSupplierBankAccount As TextEditExt
    Private mSupplierAdditionalInfo As MemoEditControl

    ''' <summary>
    ''' Buyer tab fields. Like the supplier fields, all are read-only and are filled from Doc.Buyer.
    ''' </summary>
    Private mBuyerLegalName As TextEditExt
    Private mBuyerTIN As TextEditExt
    Private mBuyerPassport As TextEditExt
    Private mBuyerLegalAddress As TextEditExt
    Private mBuyerBankName As TextEditExt
    Private mBuyerBankAccount As TextEditExt
    Private mBuyerAdditionalInfo As MemoEditControl

    ''' <summary>
    ''' Delivery tab fields, declared Protected so derived windows can reach them. Their tab is
    ''' collapsed in ConstructUI, but LoadDataToControls still fills them.
    ''' </summary>
    Protected mMethod As TextEditExt
    Protected mSupplyLocation As TextEditExt
    Protected mDeliveryLocation As TextEditExt
    Protected mCarrierName As TextEditExt
    Protected mCarrierPassport As TextEditExt
    Protected mCarNumber As TextEditExt
    Protected mShippingAmount As PopupCalcEditExt

    ''' <summary>
    ''' Mediator tab fields, filled from Doc.Delivery.Mediator. Their tab is also collapsed, yet
    ''' they are still loaded.
    ''' </summary>
    Protected mMediatorLegalName As TextEditExt
    Protected mMediatorTIN As TextEditExt
    Protected mMediatorPassport As TextEditExt
    Protected mMediatorLegalAddress As TextEditExt
    Protected mMediatorBankName As TextEditExt
    Protected mMediatorBankAccount As TextEditExt
    Protected mMediatorAdditionalInfo As MemoEditControl

    Private WithEvents mProductsGrid As DocumentGridControl
    Private WithEvents mProductsTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Holds separate b2bLine instances made in LoadDataToControls. The grid shows these objects
    ''' rather than the ones in Doc.Lines.
    ''' </summary>
    Private mProductsList As BindingList(Of b2bPurchaseOrder.b2bLine)

    ''' <summary>
    ''' Replaces Doc with a new b2bPurchaseOrder built from the current document's Guid. The
    ''' controls are not refreshed here, so a caller must run LoadDataToControls afterwards, as the
    ''' Reject handler does.
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()
        Me.Doc = New b2bPurchaseOrder(Settings.HostingEnvironment.BOS, Doc.IdAsGuid)
    End Sub

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return Core.Resources.PurchaseOrder
        End Get
    End Property

    ''' <summary>
    ''' The base construction runs first, and the window's own controls and tabs are added after it.
    ''' The Process/Reject ribbon items are created only when the window is not read-only, so
    ''' BarButtonReject stays Nothing otherwise.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        If Me.IsReadOnly = False Then
            AddProcessedItemsToRibbon()
        End If

        ' Controls passed Nothing as their group sit outside the tab control created below. 12 and
        ' 32 are the length limits given to the number and state fields.
        mDocNum = AddStringControl(Nothing, Core.Resources.DocNumber, False, 12, HorizontalAlignment.Left)
        mDocNum.IsReadOnly = True
        mCreationDate = AddDateControl(Nothing, Core.Resources.CreationDate, True, False, HorizontalAlignment.Left)
        mDeliveryDate = AddDateControl(Nothing, Core.Resources.DeliveryDate, False, False, HorizontalAlignment.Left)
        mModifiedDate = AddDateControl(Nothing, Core.Resources.LastModifyDate, False, False, HorizontalAlignment.Left)
        mStateName = AddStringControl(Nothing, Core.Resources.State, False, 32, HorizontalAlignment.Left)
        mStateName.IsReadOnly = True
        mComment = AddStringControl(Nothing, Core.Resources.Comment, False, 50, HorizontalAlignment.Left)
        mComment.IsReadOnly = True


        ' Every tab below (Products, Supplier, Buyer, Delivery, Mediator) is added to this one tab
        ' control in that order. The string passed with each tab is its name key.
        Dim LControl As DevExpress.Xpf.Core.DXTabControl = AddTabControl(Nothing)


        Dim ProductGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(LControl, Core.Resources.Products, "Products")


        ' Each column's first argument is the b2bLine property it binds to, such as "Code" or
        ' "Quantity". Renaming a property on b2bLine therefore breaks the binding here.
        mProductsGrid = AddGrid(ProductGroup, Core.Resources.Products, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        mProductsGrid.ShowColHeaderIn2Lines = True
        mProductsTableView = mProductsGrid.View

        Dim CodeProducts As DocumentGridColumn = mProductsGrid.AddStringColumn("Code", Core.Resources.Code, 20, True)
        CodeProducts.AllowEditing = DevExpress.Utils.DefaultBoolean.True
        CodeProducts.Width = 190

        Dim NameProducts As DocumentGridColumn = mProductsGrid.AddStringColumn("Name", Core.Resources.Name, 250, True)
        NameProducts.AllowEditing = DevExpress.Utils.DefaultBoolean.True
        NameProducts.Width = 225
        Dim MDimMU As DocumentGridColumn = mProductsGrid.AddStringColumn("Unit", Core.Resources.MeasureUnit, 6, True)
        MDimMU.AllowEditing = DevExpress.Utils.DefaultBoolean.True
        MDimMU.Width = 66
        ' Quantity keeps 3 decimals, and the money and percent columns keep 2. AllowEditing is
        ' switched on per column, but the whole grid is set read-only once OnEdit or OnView runs.
        mProductsGrid.AddNumberColumn("Quantity", Core.Resources.Quantity, 13, 3, False, True, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.True
        mProductsGrid.AddNumberColumn("Price", Core.Resources.Price, 16, 2, False, False, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.True
        mProductsGrid.AddNumberColumn("Discount", Core.Resources.DiscountPercent, 6, 2, False, False, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.True
        mProductsGrid.AddNumberColumn("DiscountedPrice", Core.Resources.DiscountedPrice, 16, 2, False, False, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.True
        mProductsGrid.AddNumberColumn("Amount", Core.Resources.Summa, 16, 2, False, True, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.True
        mProductsGrid.AddNumberColumn("VAT", Core.Resources.IncludedVAT, 16, 2, False, True, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.True

        ' The list is created empty here. Each LoadDataToControls call clears it and fills it
        ' again, then hands it to the grid.
        mProductsList = New BindingList(Of b2bPurchaseOrder.b2bLine)

        ' The total is placed in the Products tab under the grid. It is read-only and shows
        ' Doc.TotalAmount as stored, not a sum of the grid rows.
        mTotalSum = AddNumericControl(ProductGroup, Core.Resources.TotalSum, False, 16, 2, False, True, HorizontalAlignment.Right)
        mTotalSum.IsReadOnly = True

        Dim tabItemSupplier As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(LControl, Core.Resources.Supplier, "Supplier")
        mSupplierLegalName = AddStringControl(tabItemSupplier, Core.Resources.Name, False, 100, HorizontalAlignment.Stretch)
        mSupplierLegalName.IsReadOnly = True
        mSupplierLegalAddress = AddStringControl(tabItemSupplier, Core.Resources.LegalAddresses, False, 100, HorizontalAlignment.Stretch)
        mSupplierLegalAddress.IsReadOnly = True
        mSupplierTIN = AddStringControl(tabItemSupplier, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
        mSupplierTIN.IsReadOnly = True
        mSupplierPassport = AddStringControl(tabItemSupplier, Core.Resources.Passport, False, 50, HorizontalAlignment.Stretch)
        mSupplierPassport.IsReadOnly = True
        mSupplierBankName = AddStringControl(tabItemSupplier, Core.Resources.Bank, False, 255, HorizontalAlignment.Stretch)
        mSupplierBankName.IsReadOnly = True
        mSupplierBankAccount = AddStringControl(tabItemSupplier, Core.Resources.SettlementAccount, False, 22, HorizontalAlignment.Stretch)
        mSupplierBankAccount.IsReadOnly = True
        mSupplierAdditionalInfo = AddMemoControl(tabItemSupplier, Core.Resources.AdditionalInfo, False, 255, HorizontalAlignment.Stretch)
        mSupplierAdditionalInfo.IsReadOnly = True

        Dim tabItemBuyer As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(LControl, Core.Resources.Buyer, "Buyer")
        mBuyerLegalName = AddStringControl(tabItemBuyer, Core.Resources.Name, False, 100, HorizontalAlignment.Stretch)
        mBuyerLegalName.IsReadOnly = True
        mBuyerLegalAddress = AddStringControl(tabItemBuyer, Core.Resources.LegalAddresses, False, 100, HorizontalAlignment.Stretch)
        mBuyerLegalAddress.IsReadOnly = True
        mBuyerTIN = AddStringControl(tabItemBuyer, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
        mBuyerTIN.IsReadOnly = True
        mBuyerPassport = AddStringControl(tabItemBuyer, Core.Resources.Passport, False, 50, HorizontalAlignment.Stretch)
        mBuyerPassport.IsReadOnly = True
        mBuyerBankName = AddStringControl(tabItemBuyer, Core.Resources.Bank, False, 255, HorizontalAlignment.Stretch)
        mBuyerBankName.IsReadOnly = True
        mBuyerBankAccount = AddStringControl(tabItemBuyer, Core.Resources.SettlementAccount, False, 22, HorizontalAlignment.Stretch)
        mBuyerBankAccount.IsReadOnly = True
        mBuyerAdditionalInfo = AddMemoControl(tabItemBuyer, Core.Resources.AdditionalInfo, False, 255, HorizontalAlignment.Stretch)
        mBuyerAdditionalInfo.IsReadOnly = True

        Dim tabItemDelivery As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(LControl, Core.Resources.Delivery, "DeliveryInfo")
        ' These captions are literal strings rather than resource entries, but the tab holding
        ' them is collapsed below.
        mMethod = AddStringControl(tabItemDelivery, "Method", False, 50, HorizontalAlignment.Stretch)
        mMethod.IsReadOnly = True
        mSupplyLocation = AddStringControl(tabItemDelivery, "SupplyLocation", False, 50, HorizontalAlignment.Stretch)
        mSupplyLocation.IsReadOnly = True
        mDeliveryLocation = AddStringControl(tabItemDelivery, "DeliveryLocation", False, 50, HorizontalAlignment.Stretch)
        mDeliveryLocation.IsReadOnly = True
        mCarrierName = AddStringControl(tabItemDelivery, "CarrierName", False, 50, HorizontalAlignment.Stretch)
        mCarrierName.IsReadOnly = True
        mCarrierPassport = AddStringControl(tabItemDelivery, "CarrierPassport", False, 50, HorizontalAlignment.Stretch)
        mCarrierPassport.IsReadOnly = True
        mCarNumber = AddStringControl(tabItemDelivery, "CarNumber", False, 50, HorizontalAlignment.Stretch)
        mCarNumber.IsReadOnly = True
        mShippingAmount = AddNumericControl(tabItemDelivery, "ShippingAmount", False, 16, 2, False, True, HorizontalAlignment.Left)
        mShippingAmount.IsReadOnly = True
        ' Casting Parent to DXTabItem assumes AddTabedGroup places the group directly inside a tab
        ' item; the cast throws otherwise. Collapsing hides the whole Delivery tab while its
        ' fields stay loaded.
        CType(tabItemDelivery.Parent, DevExpress.Xpf.Core.DXTabItem).Visibility = Windows.Visibility.Collapsed

        Dim tabItemMediator As DevExpress.Xpf.LayoutControl.LayoutGroup = AddTabedGroup(LControl, Core.Resources.Mediator, "Mediator")
        mMediatorLegalName = AddStringControl(tabItemMediator, Core.Resources.Name, False, 100, HorizontalAlignment.Stretch)
        mMediatorLegalName.IsReadOnly = True
        mMediatorLegalAddress = AddStringControl(tabItemMediator, Core.Resources.LegalAddresses, False, 100, HorizontalAlignment.Stretch)
        mMediatorLegalAddress.IsReadOnly = True
        mMediatorTIN = AddStringControl(tabItemMediator, Core.Resources.OptionsTaxCode, False, 20, HorizontalAlignment.Stretch)
        mMediatorTIN.IsReadOnly = True
        mMediatorPassport = AddStringControl(tabItemMediator, Core.Resources.Passport, False, 50, HorizontalAlignment.Stretch)
        mMediatorPassport.IsReadOnly = True
        mMediatorBankName = AddStringControl(tabItemMediator, Core.Resources.Bank, False, 255, HorizontalAlignment.Stretch)
        mMediatorBankName.IsReadOnly = True
        mMediatorBankAccount = AddStringControl(tabItemMediator, Core.Resources.SettlementAccount, False, 22, HorizontalAlignment.Stretch)
        mMediatorBankAccount.IsReadOnly = True
        mMediatorAdditionalInfo = AddMemoControl(tabItemMediator, Core.Resources.AdditionalInfo, False, 255, HorizontalAlignment.Stretch)
        mMediatorAdditionalInfo.IsReadOnly = True
        ' The Mediator tab is hidden in the same way as the Delivery tab.
        CType(tabItemMediator.Parent, DevExpress.Xpf.Core.DXTabItem).Visibility = Windows.Visibility.Collapsed

        SetFocusOnActivation = mCreationDate
        MinWidth = SizeCalculator.Width(500)
        MinHeight = SizeCalculator.Height(250)
        ' RegistryKey is assigned before RestoreSettings, which runs last with 500 and 480 as its
        ' two size arguments.
        RegistryKey = "b2bPurchaseOrder"
        RestoreSettings(500, 480)
    End Sub

    ''' <summary>
    ''' Base edit handling runs first, then the controls are filled from Doc, then they are locked.
    ''' Because of this order, the flags set in SetReadOnlyOnEditOnView are the last ones applied
    ''' here.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        Call LoadDataToControls()
        SetReadOnlyOnEditOnView()
    End Sub

    ''' <summary>
    ''' Returns False for every call, whatever state the document is in.
    ''' </summary>
    Protected Overrides Function AllowNewAfterSave() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Same sequence as OnEdit, so edit mode and view mode show the same locked controls.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        Call LoadDataToControls()
        SetReadOnlyOnEditOnView()
    End Sub
    'Скрываем эелмент управления вне зависимости от прав доступа
    Private Sub SetReadOnlyOnEditOnView()
        Me.mCreationDate.IsReadOnly = True
        Me.mDeliveryDate.IsReadOnly = True
        Me.mModifiedDate.IsReadOnly = True
        Me.mStateName.IsReadOnly = True
        Me.mComment.IsReadOnly = True
        Me.mProductsGrid.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies every Doc value into its control. Doc.Supplier, Doc.Buyer, Doc.Delivery and
    ''' Doc.Delivery.Mediator are dereferenced directly, so each must be non-null or this throws
    ''' partway through filling the controls.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Me.Doc
            mDocNum.EditValue = .Number
            mCreationDate.EditValue = .CreationDate
            mDeliveryDate.EditValue = .DeliveryDate
            mModifiedDate.EditValue = .ModifiedDate
            mStateName.Text = .StateName
            mComment.Text = .Comment

            mSupplierLegalName.Text = .Supplier.LegalName
            mSupplierTIN.Text = .Supplier.TIN
            mSupplierPassport.Text = .Supplier.Passport
            mSupplierLegalAddress.Text = .Supplier.LegalAddress
            mSupplierBankName.Text = .Supplier.BankName
            mSupplierBankAccount.Text = .Supplier.BankAccount
            mSupplierAdditionalInfo.Text = .Supplier.AdditionalInfo

            mBuyerLegalName.Text = .Buyer.LegalName
            mBuyerTIN.Text = .Buyer.TIN
            mBuyerPassport.Text = .Buyer.Passport
            mBuyerLegalAddress.Text = .Buyer.LegalAddress
            mBuyerBankName.Text = .Buyer.BankName
            mBuyerBankAccount.Text = .Buyer.BankAccount
            mBuyerAdditionalInfo.Text = .Buyer.AdditionalInfo

            mMethod.Text = .Delivery.Method
            mSupplyLocation.Text = .Delivery.SupplyLocation
            mDeliveryLocation.Text = .Delivery.DeliveryLocation
            mCarrierName.Text = .Delivery.CarrierName
            mCarrierPassport.Text = .Delivery.CarrierPassport
            mCarNumber.Text = .Delivery.CarNumber
            mShippingAmount.EditValue = .Delivery.Amount

            mMediatorLegalName.Text = .Delivery.Mediator.LegalName
            mMediatorTIN.Text = .Delivery.Mediator.TIN
            mMediatorPassport.Text = .Delivery.Mediator.Passport
            mMediatorLegalAddress.Text = .Delivery.Mediator.LegalAddress
            mMediatorBankName.Text = .Delivery.Mediator.BankName
            mMediatorBankAccount.Text = .Delivery.Mediator.BankAccount
            mMediatorAdditionalInfo.Text = .Delivery.Mediator.AdditionalInfo

            ' Clearing first keeps rows from piling up when this runs again, for example after a
            ' reject. An order with no lines leaves the grid empty.
            mProductsList.Clear()
            For Each l As b2bPurchaseOrder.b2bLine In .Lines
                Dim line As New b2bPurchaseOrder.b2bLine
                ' Each source line is handed to Clone along with a fresh instance, and only the
                ' fresh one goes into the list. The grid and Doc.Lines therefore never share row
                ' objects.
                l.Clone(line)
                mProductsList.Add(line)
            Next
            ' Assigning ItemsSource after the loop binds the grid to the list once it is fully
            ' built.
            mProductsGrid.ItemsSource = mProductsList

            mTotalSum.EditValue = .TotalAmount

        End With
    End Sub

    ''' <summary>
    ''' Answers False for every store request, whatever StoreRequest carries.
    ''' </summary>
    Protected Overrides Function BeforeStore(sr As StoreRequest) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Refreshes the list panel that this window is tied to through dvpID. If no such panel is
    ''' found, nothing happens; otherwise the row for this document's Guid is updated.
    ''' </summary>
    Private Sub UpdateDataViewPanel()
        Dim dvp As DataViewPanel = Settings.HostingEnvironment.FindDataViewPanel(Me.dvpID)
        If dvp IsNot Nothing Then
            dvp.Update(Me.Doc.IdAsGuid, True)
        End If
    End Sub

    Private WithEvents BarSubItemsProcessed As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarButtonReject As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' Gives BarButtonReject two links: one in RibbonPageGroupActions and one inside the Process
    ''' submenu. Either link raises the same ItemClick handler. AddRibbonPageGroupActions runs
    ''' before RibbonPageGroupActions is used below.
    ''' </summary>
    Private Sub AddProcessedItemsToRibbon()
        AddRibbonPageGroupActions()

        BarSubItemsProcessed = New DevExpress.Xpf.Bars.BarSubItem
        With BarSubItemsProcessed
            .Content = Core.Resources.Process
            .KeyGesture = New Windows.Input.KeyGesture(System.Windows.Input.Key.I, System.Windows.Input.ModifierKeys.Control)
            .Glyph = Settings.GetImage("action_16.png", False, "")
            .LargeGlyph = Settings.GetImage("action_32.png", False, "")
        End With

        BarButtonReject = New DevExpress.Xpf.Bars.BarButtonItem()
        With BarButtonReject
            .Content = Core.Resources.Reject
            .Glyph = Settings.GetImage("action_16.png", False, "")
            .LargeGlyph = Settings.GetImage("action_32.png", False, "")
        End With
        RibbonPageGroupActions.ItemLinks.Add(BarButtonReject.CreateLink())

        ' A link can sit in only one container, so the submenu gets its own link instead of the
        ' one added to the page group above.
        Dim bil As DevExpress.Xpf.Bars.BarItemLink = BarButtonReject.CreateLink()
        bil.MergeType = DevExpress.Xpf.Bars.BarItemMergeType.Add
        BarSubItemsProcessed.ItemLinks.Add(bil)
        ' The submenu is registered with the BarManager and then placed on the ribbon toolbar
        ' through its own link.
        BarManager.Items.Add(BarSubItemsProcessed)
        Ribbon.ToolbarItemLinks.Add(BarSubItemsProcessed.CreateLink)
    End Sub

    ''' <summary>
    ''' Does nothing unless the order is in the Sent state; other states ignore the click without a
    ''' message.
    ''' </summary>
    Private Sub BarButtonReject_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonReject.ItemClick
        If Doc.State = b2b.PurchaseOrderState.Sent Then
            Try
                ' The client is created per click and disposed by Using, even when the state
                ' change throws.
                Using b2bClient As b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient
                    b2bClient.AuthenticationProvider = Settings.HostingEnvironment.BOS
                    ' Sends the state change for this document's Guid, with the configured B2B
                    ' actor id and Rejected as the new state. The last argument is Nothing.
                    b2bClient.ChangePurchaseOrderState(Settings.HostingEnvironment.BOS.CoreParams.B2BActorId, Doc.IdAsGuid, PurchaseOrderState.Rejected, Nothing)
                End Using
                ' Doc is reloaded, the controls are refilled and the changed flag is cleared, in
                ' that order, so the window shows the state the service now holds. The list panel
                ' is refreshed last.
                ReLoadPersistableObject()
                LoadDataToControls()
                IsChanged = False
                UpdateDataViewPanel()
            Catch ex As System.Exception
                Settings.ErrorHandler(ex)
            End Try
        End If


    End Sub


End Class

' Provides the edit, view and new-record window for a partner record, mapping the Partner object's
' fields and two row collections to editors, grids and ribbon reports. ConstructUI builds the
' ribbon and controls once. OnNew, OnEdit and OnView then copy Doc into the controls through
' LoadDataToControls. On save, BeforeStore may cancel for a duplicate tax code, FillDocument
' copies the controls back into Doc, and AfterStore advances the next partner code, logs history
' and enables the partner report buttons. The report and journal buttons all open views filtered
' by the partner's code.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Ribbon
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Settings
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI.GE
Imports QuataVik.Core.GE
''' <summary>
''' The window is generic over Partner, so Doc is typed as Partner everywhere below, and the base
''' class drives the New, Edit, View and Store overrides.
''' </summary>
Public Class PartnerDocumentWindow
    Inherits PODocumentWindow(Of Partner)

    ''' <summary>
    ''' BE_Code, BE_TaxCode and TE_Caption are declared WithEvents because the Handles clauses below
    ''' attach to their MagicClick and EditValueChanging events; the other editors have no handlers
    ''' here.
    ''' </summary>
    Private WithEvents BE_Code As ButtonEditExt
    Private WithEvents BE_TaxCode As ButtonEditExt
    Private WithEvents TE_Caption As TextEditExt
    Private TE_FullCaption As TextEditExt
    Private DD_Type As DropDownControl
    Private CEC_VATPayer As CheckEditExt
    Private TE_Address As TextEditExt
    Private TE_BusinessAddress As TextEditExt
    Private TE_ManagerFIO As TextEditExt
    Private CB_ManagerPost As ComboBoxEditExt
    Private TE_ChAccFIO As TextEditExt
    Private CB_ChAccPost As ComboBoxEditExt
    Private TE_PartStateRegister As TextEditExt
    Private CEC_Foreign As CheckEditExt
    Private TE_MainAim As TextEditExt
    Private TE_Phone As TextEditExt
    Private TE_Email As TextEditExt
    Private TE_Contract As TextEditExt
    Private DC_ContractDate As DateEditControl
    Private CE_SaleDiscountPercent As PopupCalcEditExt

    ''' <summary>
    ''' The grid and its TableView are declared WithEvents so the AddingRow, DublicatingRow and
    ''' cell-value handlers in the SettlementAccounts region can bind to them.
    ''' </summary>
    Private WithEvents SettlementAccountsGrid As DocumentGridControl
    Private WithEvents SettlementAccountsTableView As TableView
    ''' <summary>
    ''' Working copy of the partner's settlement accounts, used as the grid's ItemsSource. It is
    ''' filled from Doc in LoadDataToControls and written back to Doc only in FillDocument, so grid
    ''' edits do not reach Doc before a store.
    ''' </summary>
    Private SettlementAccounts As BindingList(Of Partner.PartnerSettlementAccount)

    Private WithEvents BusinessAddressesGrid As DocumentGridControl
    Private WithEvents BusinessAddressesTableView As TableView
    ''' <summary>
    ''' Working copy of the extra business addresses shown in the grid. Rows with IsDefault set are
    ''' never put into it.
    ''' </summary>
    Private BusinessAddresses As BindingList(Of Partner.PartnerBusinessAddressRow)

    ''' <summary>
    ''' These columns are kept as fields so the cell handlers can compare e.Column by reference:
    ''' SettlementAccountColumn triggers the bank-name lookup, and DefaultColumn triggers the
    ''' single-default rule.
    ''' </summary>
    Private SettlementAccountColumn As DocumentGridColumn
    Private DefaultColumn As DocumentGridColumn

#Region "Common"

    ''' <summary>
    ''' Replaces Doc with a fresh load of the same PartID, discarding any unsaved in-memory changes
    ''' to the object.
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()
        Doc = New Partner(Main.BOS, Doc.PartID, True)
    End Sub

    ''' <summary>
    ''' The window title comes from the localized partner resource string.
    ''' </summary>
    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return Core.Resources.Partner
        End Get
    End Property

    ''' <summary>
    ''' Key that the base window uses to open the matching help topic.
    ''' </summary>
    Overrides ReadOnly Property HelpID() As String
        Get
            Return "Accounting_Lists_Partners"
        End Get
    End Property

    ''' <summary>
    ''' Builds every control once. The mode overrides (OnNew, OnEdit, OnView, OnNewAfterSave) only
    ''' fill or lock these controls, so any control they touch must be created here first.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        ' Must run before the StoredInDb check, because AddItemsToRibbon is where the six
        ' BarButton fields are created. Setting IsEnabled on them earlier would hit Nothing.
        AddItemsToRibbon()

        ' A partner that has not been stored yet has no records for the reports to show. Its
        ' report and journal buttons stay disabled until AfterStore or the next load enables them.
        If Not Doc.StoredInDb Then
            BarButtonTAccount.IsEnabled = False
            BarButtonRemains.IsEnabled = False
            BarButtonPartnerTurnOver.IsEnabled = False
            BarButtonTransactionsJournal.IsEnabled = False
            BarButtonDraftEntriesJournal.IsEnabled = False
            BarButtonDocumentsJournal.IsEnabled = False
        End If

        ' The length 12 given here matches the width passed to NextDocNum(12) in AfterStore, so
        ' generated codes fit the editor.
        BE_Code = AddButtonEditControl(Nothing, Core.Resources.Code, True, 12)
        BE_Code.AllowMagicButton = True
        BE_Code.MagicToolTip = Core.Resources.CodeNextNumbers
        ' The shared handler trims the edit value on change, so surrounding spaces do not reach
        ' Doc or the duplicate tax-code check.
        AddHandler BE_Code.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

        ' The magic button on the tax code runs BE_TaxCode_MagicClick, which fetches the name and
        ' VAT status for the entered code.
        BE_TaxCode = AddButtonEditControl(Nothing, Core.Resources.OptionsTaxCode, False, 20, 2)
        BE_TaxCode.AllowMagicButton = True
        BE_TaxCode.MagicToolTip = Core.GE.Resources.GetNameFromTIN
        AddHandler BE_TaxCode.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged

        TE_Caption = AddStringControl(Nothing, Core.Resources.Name, True, 50)
        TE_FullCaption = AddStringControl(Nothing, Core.Resources.FullCaption, False, 255)

        ' The group drop-down is bound through its Code property, both in LoadDataToControls and
        ' in FillDocument.
        DD_Type = AddDropDownControl(Nothing, Core.Resources.Group, False, New PartnerGroupDataView, True)

        'Extension
        Dim documentExtensionDefinition As DocumentExtensionDefinition = Main.BOS.MetaDataInfo().GetDocumentExtensionDefinition("Partner")
        ' Extension fields defined in metadata for "Partner" are added in two passes: this call
        ' runs before the tab control is created, and ConstructExtensionTabedUI runs after it with
        ' the tab control passed in.
        ConstructExtensionUI(documentExtensionDefinition)

        ' Three tabs follow: General (scalar fields), settlement accounts (grid), and additional
        ' business addresses (grid).
        Dim TC_Terms As DXTabControl = AddTabControl()
        Dim G_General As LayoutGroup = AddTabedGroup(TC_Terms, Core.Resources.General, "Tab_General")

        CEC_VATPayer = AddBooleanControl(G_General, BusinessObjects.Resources.Resources.VATPayer, HorizontalAlignment.Left)

        CEC_Foreign = AddBooleanControl(G_General, BusinessObjects.Resources.Resources.ForeignPartner, HorizontalAlignment.Left)

        TE_Address = AddStringControl(G_General, Core.Resources.LegalAddresses, False, 255)
        TE_BusinessAddress = AddStringControl(G_General, Core.Resources.BusinessAddresses, False, 255)

        TE_ManagerFIO = AddStringControl(G_General, Core.Resources.ManagerFIO, False, 50)
        ' The combo suggestions are the captions from the manager-position data provider. The
        ' control accepts free text, and its Text is what FillDocument stores.
        CB_ManagerPost = AddComboBoxControl(G_General, Core.Resources.ManagerPost, 32, False, From row As CodeCaptionPairsRow In Main.BOS.Data.GetManagerPositionsDataProviderInnerDir.Execute() Select row.Caption)

        TE_ChAccFIO = AddStringControl(G_General, Core.Resources.ChAccFIO, False, 50)
        CB_ChAccPost = AddComboBoxControl(G_General, Core.Resources.AccountantPost, 32, False, From row As CodeCaptionPairsRow In Main.BOS.Data.GetChiefAccPositionsDataProviderInnerDir.Execute() Select row.Caption)
        ' TE_PartStateRegister exists only under Armenian localization. Every later access to it
        ' is guarded by the same check, because otherwise the field is Nothing.
        If SettingsHelper.Localization = Localizations.Armenia Then
            TE_PartStateRegister = AddStringControl(G_General, BusinessObjects.Resources.Resources.PartStateRegister, False, 32)
        End If

        TE_MainAim = AddStringControl(G_General, Core.Resources.PaymentMainAim, False, 50)
        TE_Phone = AddStringControl(G_General, Core.Resources.PhoneNumber, False, 50)
        TE_Email = AddStringControl(G_General, Core.Resources.EMailShort, False, 129)
        TE_Contract = AddStringControl(G_General, Core.Resources.Contract, False, 50, HorizontalAlignment.Left)
        DC_ContractDate = AddDateControl(G_General, Core.Resources.ContractDate, False, False, HorizontalAlignment.Left)

        ' The discount is read and written through the Value property, not EditValue, in both
        ' LoadDataToControls and FillDocument.
        CE_SaleDiscountPercent = AddNumericControl(G_General, BusinessObjects.Resources.Resources.SaleDiscountPercent, False, 5, 2, False, True, HorizontalAlignment.Left)

        Dim G_Settlement_Accounts As LayoutGroup = AddTabedGroup(TC_Terms, Core.Resources.SettlementAccounts, "Tab_Settlement_Accounts")
        SettlementAccountsGrid = AddGrid(G_Settlement_Accounts, Core.Resources.SettlementAccounts, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        SettlementAccountsTableView = SettlementAccountsGrid.View
        ' The column bound to "SettlAccount" triggers the bank-name lookup in
        ' SettlementAccountsTableView_CellValueChanged.
        SettlementAccountColumn = SettlementAccountsGrid.AddStringColumn("SettlAccount", Core.Resources.Account, 22, True)
        SettlementAccountColumn.Width = 150
        SettlementAccountsGrid.AddStringColumn("Caption", Core.Resources.Name, 50, True).Width = 250
        ' The boolean "IsDefault" column is kept exclusive by
        ' SettlementAccountsTableView_CellValueChanging, so at most one checked row stays checked.
        DefaultColumn = SettlementAccountsGrid.AddBooleanColumn("IsDefault", Core.Resources.Fixed)
        DefaultColumn.Width = 100
        ' The list is created empty here and attached to the grid only in LoadDataToControls.
        SettlementAccounts = New BindingList(Of Partner.PartnerSettlementAccount)

        Dim G_Business_Addresses As LayoutGroup = AddTabedGroup(TC_Terms, Core.Resources.AdditionalBusAddrList, "Tab_Additional_addresses")
        BusinessAddressesGrid = AddGrid(G_Business_Addresses, Core.Resources.BusinessAddresses, HorizontalAlignment.Stretch, VerticalAlignment.Stretch, False)
        BusinessAddressesTableView = BusinessAddressesGrid.View
        BusinessAddressesGrid.AddStringColumn("Caption", Core.Resources.BusinessAddresses, 255, True).Width = 500
        BusinessAddresses = New BindingList(Of Partner.PartnerBusinessAddressRow)

        ' This second extension pass receives TC_Terms, so it can add its own tabs next to the
        ' three built above.
        ConstructExtensionTabedUI(documentExtensionDefinition, TC_Terms)

        ' The minimum width goes through SizeCalculator, so the 430 is scaled rather than used as
        ' raw pixels.
        MinWidth = SizeCalculator.Width(430)

        RegistryKey = "Partner"

        ' Saved window settings are read under the "Partner" registry key set just above. The
        ' second argument is 570 under Georgian localization and 590 otherwise.
        RestoreSettings(700, If(SettingsHelper.Localization = Localizations.Georgia, 570, 590))
    End Sub

    ''' <summary>
    ''' Fills controls from the newly created Doc, then replaces its code with the next suggested
    ''' partner code.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
        ' Runs after LoadDataToControls, so the generated code overwrites whatever PartCode the
        ' fresh Doc carried.
        SetNextDocumentNumber()
        ' An empty caption marks a blank new record. A Doc that arrives with a caption keeps its
        ' loaded chief accountant post and extension values instead of the defaults.
        If String.IsNullOrWhiteSpace(TE_Caption.EditValue) Then
            CB_ChAccPost.Text = Core.Resources.ChAccPost1
            SetExtensionDefaultValues()
        End If
    End Sub

    ''' <summary>
    ''' Loads an existing partner for editing. Its code is locked, and the visit is logged to the
    ''' history list.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        ' The code identifies an existing partner, so it cannot be edited. OnNewAfterSave unlocks
        ' it again for the next new record.
        BE_Code.IsReadOnly = True
        SetFocusOnActivation = TE_Caption

        Dim s As String = ""
        ' The history text is "<Partner> <code> - <caption> [<current date/time>]". The same
        ' string is passed as both text arguments, and AfterStore builds it the same way.
        s = Core.Resources.Partner & " " & Doc.PartCode & " - " & Doc.Caption & " [" & Date.Now & "]"
        WriteDirectoryItemInHistory(HistoryItemTypes.Partner, Doc.PartID, s, s)
    End Sub

    ''' <summary>
    ''' Starts a new record in the same window after a save. Controls are reset one by one instead
    ''' of through LoadDataToControls.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        ' Doc is replaced before calling the base, so the base logic and the reads of VATPayer and
        ' Foreign below see the new object, not the one just saved.
        Doc = New Partner(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        ' Undoes the lock that OnEdit may have set.
        BE_Code.IsReadOnly = False
        TE_Caption.EditValue = ""
        TE_FullCaption.EditValue = ""
        BE_TaxCode.EditValue = ""
        TE_Address.EditValue = ""
        TE_BusinessAddress.EditValue = ""
        TE_ManagerFIO.EditValue = ""
        CB_ManagerPost.Text = ""
        TE_ChAccFIO.EditValue = ""
        If SettingsHelper.Localization = Localizations.Armenia Then
            TE_PartStateRegister.EditValue = ""
        End If
        TE_MainAim.EditValue = ""
        TE_Phone.EditValue = ""
        TE_Email.EditValue = ""
        TE_Contract.EditValue = ""
        DC_ContractDate.EditValue = Nothing
        ' The discount is cleared through EditValue with a Decimal zero, while loading and saving
        ' use Value.
        CE_SaleDiscountPercent.EditValue = 0D
        ' The two check boxes take the new Doc's defaults instead of being forced to False.
        CEC_VATPayer.IsChecked = Doc.VATPayer
        CEC_Foreign.IsChecked = Doc.Foreign
        ' Clearing the bound lists empties both grids without reassigning ItemsSource.
        SettlementAccounts.Clear()
        BusinessAddresses.Clear()

        SetExtensionDefaultValues()

        'Journals
        BarButtonTAccount.IsEnabled = False
        BarButtonRemains.IsEnabled = False
        BarButtonPartnerTurnOver.IsEnabled = False
        BarButtonTransactionsJournal.IsEnabled = False
        BarButtonDraftEntriesJournal.IsEnabled = False
        BarButtonDocumentsJournal.IsEnabled = False
    End Sub


    ''' <summary>
    ''' View mode loads the data and then sets IsReadOnly on every editor, both grids and, if
    ''' present, the extension controls.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_Code.IsReadOnly = True
        TE_Caption.IsReadOnly = True
        TE_FullCaption.IsReadOnly = True
        DD_Type.IsReadOnly = True
        BE_TaxCode.IsReadOnly = True
        CEC_VATPayer.IsReadOnly = True
        TE_Address.IsReadOnly = True
        TE_BusinessAddress.IsReadOnly = True
        TE_ManagerFIO.IsReadOnly = True
        CB_ManagerPost.IsReadOnly = True
        TE_ChAccFIO.IsReadOnly = True
        CB_ChAccPost.IsReadOnly = True
        If SettingsHelper.Localization = Localizations.Armenia Then
            TE_PartStateRegister.IsReadOnly = True
        End If
        CEC_Foreign.IsReadOnly = True
        TE_MainAim.IsReadOnly = True
        TE_Phone.IsReadOnly = True
        TE_Email.IsReadOnly = True
        TE_Contract.IsReadOnly = True
        DC_ContractDate.IsReadOnly = True
        CE_SaleDiscountPercent.IsReadOnly = True
        SettlementAccountsGrid.IsReadOnly = True
        BusinessAddressesGrid.IsReadOnly = True

        ' Extension controls are locked only when the Doc actually has an extension.
        If Doc.HasExtension Then
            SetExtensionUIReadOnly(True)
        End If
    End Sub

    ''' <summary>
    ''' Copies every Doc field into its control. The two row collections are copied into the
    ''' window's BindingLists, so grid edits stay off Doc until FillDocument.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_Code.EditValue = .PartCode
            TE_Caption.EditValue = .Caption
            TE_FullCaption.EditValue = .FullCaption
            ' The group drop-down takes the stored type code, not a display text.
            DD_Type.Code = .Type
            BE_TaxCode.EditValue = .TaxCode
            CEC_VATPayer.IsChecked = .VATPayer
            TE_Address.EditValue = .Address
            TE_BusinessAddress.EditValue = .BusinessAddress
            'Manager
            TE_ManagerFIO.EditValue = .ManagerFIO
            CB_ManagerPost.Text = .ManagerPost
            'ChiefAcc
            TE_ChAccFIO.EditValue = .ChiefaccFIO
            CB_ChAccPost.Text = .ChiefaccPost
            'Partner
            If SettingsHelper.Localization = Localizations.Armenia Then
                TE_PartStateRegister.EditValue = .PartStateRegister
            End If
            CEC_Foreign.IsChecked = .Foreign
            TE_MainAim.EditValue = .MainAIM
            TE_Phone.EditValue = .Phone
            TE_Email.EditValue = .Email
            TE_Contract.EditValue = .Contract
            DC_ContractDate.EditValue = .ContractDate
            CE_SaleDiscountPercent.Value = .SaleDiscountPercent
            'SettlementAccounts
            SettlementAccounts.Clear()
            For Each item As Partner.PartnerSettlementAccount In .SettlementAccounts
                SettlementAccounts.Add(item)
            Next
            ' ItemsSource is reassigned on each load. The list object is the same one the
            ' AddingRow and DublicatingRow handlers append to.
            SettlementAccountsGrid.ItemsSource = SettlementAccounts
            'BusinessAddresses
            BusinessAddresses.Clear()
            For Each item As Partner.PartnerBusinessAddressRow In .PartnerBusinessAddresses
                ' Rows flagged IsDefault are left out of the grid, so it lists only the
                ' non-default business addresses. FillDocument applies the same filter when
                ' writing back.
                If Not item.IsDefault Then
                    BusinessAddresses.Add(item)
                End If
            Next
            BusinessAddressesGrid.ItemsSource = BusinessAddresses

            'Extension
            If .HasExtension Then
                LoadDataToExtensionControls()
            End If
        End With
    End Sub

    ''' <summary>
    ''' The magic button reloads the next suggested code and selects it, so typing replaces it.
    ''' </summary>
    Private Sub BE_Code_MagicClick() Handles BE_Code.MagicClick
        SetNextDocumentNumber()
        BE_Code.SelectAll()
    End Sub

    ''' <summary>
    ''' Reads the next partner code from the shared parameters. AfterStore advances that parameter
    ''' after a new partner is stored.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_Code.EditValue = Main.BOS.Params.NextPartner
    End Sub

    ''' <summary>
    ''' Looks up the partner name and VAT-payer flag for the entered tax code through the remote
    ''' service client, and fills both caption fields with the name.
    ''' </summary>
    Private Sub BE_TaxCode_MagicClick() Handles BE_TaxCode.MagicClick
        ' Nothing is requested if the tax code fails validation or is blank.
        If Not BE_TaxCode.DoValidate OrElse String.IsNullOrWhiteSpace(BE_TaxCode.Text) Then Return
        Dim s As String = ""
        Dim wcfIdentity As New Core.UI.GE.GE.RSIdentityProvider(Me)
        Try
            ' The identity callback from RSIdentityProvider is passed to the client. If
            ' GetNameFromTIN throws, IsVATPayer is not reached and the check box keeps its value.
            Using SR As New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf wcfIdentity.GetRSIdentity)
                s = SR.GetNameFromTIN(BE_TaxCode.Text)
                CEC_VATPayer.IsChecked = SR.IsVATPayer(BE_TaxCode.Text)
            End Using
        Catch ex As Exception
            ' Errors are reported through ErrorHandler and not rethrown. s then stays empty, so
            ' the captions below stay unchanged.
            ErrorHandler(ex)
        End Try
        ' Only a non-blank name overwrites the captions. Both are validated right after being set,
        ' so their validation state matches the new text.
        If Not String.IsNullOrWhiteSpace(s) Then
            TE_Caption.EditValue = s
            TE_Caption.DoValidate()
            TE_FullCaption.EditValue = s
            TE_FullCaption.DoValidate()
        End If
    End Sub

    ''' <summary>
    ''' Copies the new caption into the full caption only while the full caption is blank. Once the
    ''' full caption holds text, later caption changes leave it alone.
    ''' </summary>
    Private Sub TE_Caption_EditValueChanging(ByVal sender As Object, ByVal e As EditValueChangingEventArgs) Handles TE_Caption.EditValueChanging
        If String.IsNullOrWhiteSpace(TE_FullCaption.EditValue) Then TE_FullCaption.EditValue = e.NewValue
    End Sub

#End Region

#Region "SettlementAccounts"

    ''' <summary>
    ''' Keeps at most one default settlement account. When a row's IsDefault cell is being set to
    ''' True, every other row is cleared and redrawn. Setting a row to False does nothing here.
    ''' </summary>
    Private Sub SettlementAccountsTableView_CellValueChanging(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles SettlementAccountsTableView.CellValueChanging
        If e.Column Is DefaultColumn AndAlso CBool(e.Value) Then
            For i As Integer = 0 To SettlementAccounts.Count - 1 Step 1
                ' The loop walks list positions, but the grid works with row handles, so each
                ' index is converted before it is compared with e.RowHandle and before RefreshRow.
                Dim rowHandle As Integer = SettlementAccountsGrid.Grid.GetRowHandleByListIndex(i)
                ' The edited row is skipped. Its new True value is committed by the grid itself
                ' after this Changing event. Example: with three rows and row 2 being checked,
                ' rows 0 and 1 get IsDefault = False.
                If rowHandle = e.RowHandle Then Continue For
                SettlementAccounts(i).IsDefault = False
                SettlementAccountsGrid.Grid.RefreshRow(rowHandle)
            Next
        End If
    End Sub

    ''' <summary>
    ''' After the account number in a row changes, the row's Caption is replaced with the bank name
    ''' found for that account.
    ''' </summary>
    Private Sub SettlementAccountsTableView_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles SettlementAccountsTableView.CellValueChanged
        If e.Column Is SettlementAccountColumn Then
            Dim partnerSettlAcc As Partner.PartnerSettlementAccount = CType(e.Row, Partner.PartnerSettlementAccount)
            Dim account As String = partnerSettlAcc.SettlAccount
            ' A blank account, or an account with no bank match, leaves the existing caption as it
            ' is.
            If String.IsNullOrWhiteSpace(account) Then Exit Sub
            Dim bankCaption As String = Main.BOS.CS().GetBankCaptionBySettlementAccount(account)
            If String.IsNullOrWhiteSpace(bankCaption) Then Exit Sub
            partnerSettlAcc.Caption = bankCaption
        End If
    End Sub

    ''' <summary>
    ''' New rows are appended to the bound list, and their list index is returned to the grid as the
    ''' row to show.
    ''' </summary>
    Private Sub SettlementAccountsGrid_AddingRow(ByVal sender As Object, ByVal e As DocumentGridAddingRowEventArgs) Handles SettlementAccountsGrid.AddingRow
        Dim bankAccount As New Partner.PartnerSettlementAccount
        SettlementAccounts.Add(bankAccount)
        ' The first account added to an empty list becomes the default automatically. Later rows
        ' start unchecked.
        If SettlementAccounts.Count = 1 Then bankAccount.IsDefault = True
        e.rowNumber = SettlementAccounts.Count - 1
    End Sub

    ''' <summary>
    ''' Copies the selected row into a new row at the end of the list.
    ''' </summary>
    Private Sub SettlementAccountsGrid_DublicatingRow(ByVal sender As Object, ByVal e As DocumentGridDublicatingRowEventArgs) Handles SettlementAccountsGrid.DublicatingRow
        Dim row As Partner.PartnerSettlementAccount = CType(SettlementAccountsGrid.Grid.GetRow(e.rowHandle), Partner.PartnerSettlementAccount)
        ' A handle that does not map to a row, for example when nothing is selected, adds nothing.
        If row Is Nothing Then Exit Sub

        Dim newRow As New Partner.PartnerSettlementAccount
        row.Clone(newRow)
        ' The copy is never the default, so duplicating the default account cannot create a second
        ' default.
        newRow.IsDefault = False
        SettlementAccounts.Add(newRow)
        e.newRowNumber = SettlementAccounts.Count - 1
    End Sub

#End Region

#Region "BusinessAddresses"

    ''' <summary>
    ''' Appends an empty address row and reports its index as the row number for the grid.
    ''' </summary>
    Private Sub BusinessAddressesGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles BusinessAddressesGrid.AddingRow
        Dim rowValue As New Partner.PartnerBusinessAddressRow
        BusinessAddresses.Add(rowValue)
        e.rowNumber = BusinessAddresses.Count - 1
    End Sub

    ''' <summary>
    ''' Clones the selected address row and appends it. A handle with no row adds nothing.
    ''' </summary>
    Private Sub BusinessAddressesGrid_DublicatingRow(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles BusinessAddressesGrid.DublicatingRow
        Dim row As Partner.PartnerBusinessAddressRow = CType(BusinessAddressesGrid.Grid.GetRow(e.rowHandle), Partner.PartnerBusinessAddressRow)
        If row Is Nothing Then Exit Sub

        Dim newRow As New Partner.PartnerBusinessAddressRow
        row.Clone(newRow)
        BusinessAddresses.Add(newRow)
        e.newRowNumber = BusinessAddresses.Count - 1
    End Sub

#End Region

#Region "Store"

    ''' <summary>
    ''' Allows the base window to offer export of this record to XML.
    ''' </summary>
    Protected Overrides Function AllowExportToXml() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Pre-save check. If another partner already has this tax code, the user must confirm.
    ''' Answering No cancels the store and returns focus to the tax code.
    ''' </summary>
    Protected Overrides Function BeforeStore(ByVal sr As StoreRequest) As Boolean
        Dim invalidPartner As String = ""
        ' invalidPartner is passed to TaxCodeExists along with this record's code, and is then
        ' shown in the message. The dialog's default result is No, so dismissing it cancels the
        ' save.
        If Main.BOS.CS.TaxCodeExists(BE_Code.EditValue, BE_TaxCode.EditValue, invalidPartner) AndAlso _
         QuataVik.Core.UI.MessageBox.Show(String.Format(Core.Resources.DublicateTaxCode, BE_TaxCode.EditValue, invalidPartner), _
                        CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            SetFocusAfterInvalidSave = BE_TaxCode
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the controls back into Doc. Text values are taken from each editor's Text. The date
    ''' stays EditValue, so an empty date passes Nothing.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .PartCode = BE_Code.Text
            .Caption = TE_Caption.Text
            .FullCaption = TE_FullCaption.Text
            .Type = DD_Type.Code
            .TaxCode = BE_TaxCode.Text
            .VATPayer = CEC_VATPayer.IsChecked
            .Address = TE_Address.Text
            .BusinessAddress = TE_BusinessAddress.Text
            'Manager
            .ManagerPost = CB_ManagerPost.Text
            .ManagerFIO = TE_ManagerFIO.Text
            'ChiefAcc
            .ChiefaccPost = CB_ChAccPost.Text
            .ChiefaccFIO = TE_ChAccFIO.Text
            'Partner
            If SettingsHelper.Localization = Localizations.Armenia Then
                .PartStateRegister = TE_PartStateRegister.Text
            End If
            .Foreign = CEC_Foreign.IsChecked
            .MainAIM = TE_MainAim.Text
            .Phone = TE_Phone.Text
            .Email = TE_Email.Text
            .Contract = TE_Contract.Text
            .ContractDate = DC_ContractDate.EditValue
            .SaleDiscountPercent = CE_SaleDiscountPercent.Value
            'SettlementAccounts
            .SettlementAccounts.Clear()
            ' Doc's collection is cleared and refilled from the grid list, so deleted grid rows
            ' are gone from Doc too.
            For Each item As Partner.PartnerSettlementAccount In SettlementAccounts
                .SettlementAccounts.Add(item)
            Next
            'BusinessAddresses
            .PartnerBusinessAddresses.Clear()
            ' Only non-default address rows are copied into the cleared collection, matching the
            ' filter used when loading.
            For Each item As Partner.PartnerBusinessAddressRow In BusinessAddresses
                If Not item.IsDefault Then
                    .PartnerBusinessAddresses.Add(item)
                End If
            Next
            'Extension
            If .HasExtension Then
                FillExtension()
            End If
        End With
    End Sub

    ''' <summary>
    ''' After a successful store: for a new partner the shared next code is advanced, the history
    ''' entry is written, the list panel is told to refresh this partner, and the report buttons are
    ''' enabled.
    ''' </summary>
    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            If isNewDocument Then
                ' The next code is derived from the code just stored, with 12 as the width
                ' argument, the same length allowed for BE_Code.
                Main.BOS.Params.NextPartner = .PartCode.NextDocNum(12)
            End If

            Dim s As String = ""
            s = Core.Resources.Partner & " " & Doc.PartCode & " - " & Doc.Caption & " [" & Date.Now & "]"
            WriteDirectoryItemInHistory(HistoryItemTypes.Partner, Doc.PartID, s, s)

            ' The list panel is found by dvpID. If it is not open, no refresh is attempted.
            Dim viewPanel As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            Dim AllowGridUpdate As Boolean = True
            If viewPanel IsNot Nothing Then
                viewPanel.Update(.PartID, AllowGridUpdate)
            End If
        End With

        'Journals
        BarButtonTAccount.IsEnabled = True
        ' Enabled unconditionally because the partner now exists in storage. Buttons the user
        ' lacks permission for have no ribbon links, so they stay hidden anyway.
        BarButtonRemains.IsEnabled = True
        BarButtonPartnerTurnOver.IsEnabled = True
        BarButtonTransactionsJournal.IsEnabled = True
        BarButtonDraftEntriesJournal.IsEnabled = True
        BarButtonDocumentsJournal.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Maps a field name to the control that edits it, so the base can focus that control. Any name
    ''' not listed returns Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Code"
                Return BE_Code
            Case "BusinessAddresses"
                Return TE_BusinessAddress
            Case "SettlementAccounts"
                Return SettlementAccountsGrid
            Case "BusinessAddressesList"
                Return BusinessAddressesGrid
            Case "Type"
                Return DD_Type
            Case "TaxCode"
                Return BE_TaxCode
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region "Ribbon"

    ''' <summary>
    ''' Creates the report and journal buttons, two toolbar sub-menus, and their links. Each button
    ''' object is created even without permission, so the IsEnabled lines elsewhere never hit
    ''' Nothing. Links are added only when AllowOperationOrView permits it.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        'Reports
        AddRibbonPageGroupReportes()
        'Journals
        AddRibbonPageGroupJournals()
        ' The two sub-menus are created unconditionally and added to the toolbar even if no button
        ' gets a link.
        BarSubItemReports = New BarSubItem
        BarSubItemJournals = New BarSubItem
        'Reports
        BarSubItemReports.Content = ""
        BarSubItemReports.Glyph = GetImage("report_16.png")
        BarSubItemReports.LargeGlyph = GetImage("report_32.png")
        'Journals
        BarSubItemJournals.Content = ""
        BarSubItemJournals.Glyph = GetImage("journal_16.png")
        BarSubItemJournals.LargeGlyph = GetImage("journal_32.png")


        'Remains 
        BarButtonRemains = New BarButtonItem
        ' The permission check here passes True as the last argument, while the click handler
        ' passes False when it sets AllowOperation.
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains, True) Then
            With BarButtonRemains
                .Content = BusinessObjects.Resources.Resources.Balance
                .Glyph = GetImage("report_16.png")
                .LargeGlyph = GetImage("report_32.png")
            End With
            ' Each permitted button gets two separate links: one in the ribbon page group, and one
            ' in the toolbar sub-menu.
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonRemains.CreateLink)
            Dim barItemLink As BarItemLink = BarButtonRemains.CreateLink
            ' The Replace merge type lets this link merge into the toolbar's report sub-menu.
            barItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(barItemLink)
        End If
        'TurnOver
        BarButtonPartnerTurnOver = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersTurnOvers, True) Then
            With BarButtonPartnerTurnOver
                .Content = Core.Resources.TurnOver
                .Glyph = GetImage("report_16.png")
                .LargeGlyph = GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonPartnerTurnOver.CreateLink)
            Dim barItemLink As BarItemLink = BarButtonPartnerTurnOver.CreateLink
            barItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(barItemLink)
        End If
        'TAccount
        BarButtonTAccount = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, True) Then
            With BarButtonTAccount
                .Content = BusinessObjects.Resources.Resources.TAccount
                .Glyph = GetImage("report_16.png")
                .LargeGlyph = GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonTAccount.CreateLink)
            Dim barItemLink As BarItemLink = BarButtonTAccount.CreateLink
            barItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(barItemLink)
        End If
        'Transactions 
        BarButtonTransactionsJournal = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersTransactionsJournal, True) Then
            With BarButtonTransactionsJournal
                .Content = BusinessObjects.Resources.Resources.Transactions
                .Glyph = GetImage("report_16.png")
                .LargeGlyph = GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonTransactionsJournal.CreateLink)
            Dim barItemLink As BarItemLink = BarButtonTransactionsJournal.CreateLink
            barItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(barItemLink)
        End If
        'DraftEntries 
        BarButtonDraftEntriesJournal = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersDraftEntriesJournal, True) Then
            With BarButtonDraftEntriesJournal
                .Content = BusinessObjects.Resources.Resources.DraftEntries
                .Glyph = GetImage("report_16.png")
                .LargeGlyph = GetImage("report_32.png")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonDraftEntriesJournal.CreateLink)
            Dim barItemLink As BarItemLink = BarButtonDraftEntriesJournal.CreateLink
            barItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(barItemLink)
        End If

        'Documents
        BarButtonDocumentsJournal = New BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonDocumentsJournal
                .Content = Core.Resources.Documents
                .Glyph = GetImage("journal_16.png")
                .LargeGlyph = GetImage("journal_32.png")
            End With
            RibbonPageGroupJournals.ItemLinks.Add(BarButtonDocumentsJournal.CreateLink)
            Dim barItemLink As BarItemLink = BarButtonDocumentsJournal.CreateLink
            barItemLink.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(barItemLink)
        End If

        ' The sub-menus must be registered with the BarManager before their links are added to the
        ' ribbon toolbar.
        BarManager.Items.Add(BarSubItemReports)
        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)
    End Sub

    ''' <summary>
    ''' These fields are assigned in AddItemsToRibbon. Until ConstructUI calls it, they are Nothing.
    ''' </summary>
    Private WithEvents BarSubItemReports As BarSubItem
    Private WithEvents BarSubItemJournals As BarSubItem
    Private RibbonPageGroupJournals As RibbonPageGroup

    ''' <summary>
    ''' WithEvents lets the ItemClick handlers below bind through Handles. Each button is created in
    ''' AddItemsToRibbon.
    ''' </summary>
    Private WithEvents BarButtonTAccount As BarButtonItem
    Private WithEvents BarButtonRemains As BarButtonItem
    Private WithEvents BarButtonPartnerTurnOver As BarButtonItem
    Private WithEvents BarButtonTransactionsJournal As BarButtonItem
    Private WithEvents BarButtonDraftEntriesJournal As BarButtonItem
    Private WithEvents BarButtonDocumentsJournal As BarButtonItem


    ''' <summary>
    ''' Opens the all-documents journal filtered to this partner. Unlike the other handlers, it
    ''' reads the code from Doc.PartCode rather than BE_Code.Text.
    ''' </summary>
    Private Sub BarButtonAllDocsJournal_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonDocumentsJournal.ItemClick
        Dim journal As New DocumentsJournalDataView("ALLDOCUMENT", "", CommonConst.TaxInvoiceTypes.ReturnBase, False)
        journal.AllowOperation = Main.BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, False)
        ' Doc.PartCode is the stored code, so unsaved edits to the code field do not change the
        ' filter.
        journal.PartnerCode = Doc.PartCode
        journal.Show()
    End Sub

    ''' <summary>
    ''' Opens the partner balance view for the code currently in BE_Code, with names shown.
    ''' </summary>
    Private Sub BarButtonRemains_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonRemains.ItemClick
        Dim remainsView As New PartnersRemainsDataView(False)
        remainsView.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains, False)
        remainsView.PartnerCode = BE_Code.Text
        ' The "1" strings are fixed filter values passed to the view as-is; the turnover handler
        ' sets the same two properties to the same values.
        remainsView.ReportCurrTypes = "1"
        remainsView.SyntAccBalanceTypes = "1"
        remainsView.ShowNames = True
        remainsView.Show()
    End Sub

    Private Sub BarButtonPartnerTurnOver_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonPartnerTurnOver.ItemClick
        Dim view As New PartnersTurnOverDataView(False)
        view.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersTurnOvers, False)
        view.PartnerCode = BE_Code.Text
        view.ReportCurrTypes = "1"
        view.SyntAccBalanceTypes = "1"
        view.ShowNames = True
        view.Show()
    End Sub

    Private Sub BarButtonTAccount_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonTAccount.ItemClick
        Dim report As New TAccountReportViewer(True, False, False, Nothing, False, False, False)
        report.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, False)
        report.PartnerCode = BE_Code.Text
        report.ReportCurrTypes = "1"
        report.Show()
    End Sub

    ''' <summary>
    ''' Opens the transactions journal. The debit and credit partner filters are both set to this
    ''' partner's code, with PartnerCodeSign set to False.
    ''' </summary>
    Private Sub BarButtonTransactionsJournal_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonTransactionsJournal.ItemClick
        Dim transJournal As New TransactionsJournalDataView(True, False)
        transJournal.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersTransactionsJournal, False)
        transJournal.PartnerCodeDb = BE_Code.Text
        transJournal.PartnerCodeCr = transJournal.PartnerCodeDb
        transJournal.PartnerCodeSign = False
        transJournal.Show()
    End Sub

    ''' <summary>
    ''' Opens the same journal type with its second constructor flag set to True, filtered like the
    ''' transactions journal but also by a document state.
    ''' </summary>
    Private Sub BarButtonDraftEntriesJournal_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles BarButtonDraftEntriesJournal.ItemClick
        Dim v As New TransactionsJournalDataView(True, True)
        v.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersDraftEntriesJournal, False)
        v.PartnerCodeDb = BE_Code.Text
        v.PartnerCodeCr = v.PartnerCodeDb
        v.PartnerCodeSign = False
        ' 2 ^ 0 evaluates to 1, which is converted to Byte and then to the string "1".
        v.DocState = CType(2 ^ 0, Byte).ToString
        v.Show()
    End Sub

    ''' <summary>
    ''' Creates the "other" ribbon page and the journals group only if they are missing, so repeated
    ''' calls add nothing.
    ''' </summary>
    Protected Sub AddRibbonPageGroupJournals()
        If RibbonPageOther Is Nothing Then
            AddOtherRibbonPage()
        End If
        ' The group cannot be collapsed and is captioned with the localized journals text.
        If RibbonPageGroupJournals Is Nothing Then
            RibbonPageGroupJournals = New RibbonPageGroup
            RibbonPageGroupJournals.AllowCollapse = False
            RibbonPageOther.Groups.Add(RibbonPageGroupJournals)
            RibbonPageGroupJournals.Caption = Core.Resources.Journals
        End If
    End Sub

#End Region

End Class

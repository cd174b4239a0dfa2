' Provides the window for creating, editing and viewing one material record: it lays out the code,
' names, unit, group, classification, accounts, prices, picture and extension fields, and adds
' ribbon buttons that open reports and journals filtered by the material code. ConstructUI creates
' every control. The OnNew, OnEdit and OnView hooks rely on those controls, copy Doc into them
' through LoadDataToControls, and then set their mode. Saving runs through BeforeStore, which may
' refuse or ask about an account, FillDocument, which copies controls back into Doc, and
' AfterStore, which advances the next code, writes history, refreshes the list panel and enables
' the report buttons. The report and journal buttons stay disabled until the record is stored, and
' they are disabled again after the window switches to a fresh record.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Xpf.Bars

''' <summary>
''' Editing window bound to a Material business object held in Doc by the generic base class.
''' </summary>
Public Class MaterialDocumentWindow
	Inherits PODocumentWindow(Of Material)

	''' <summary>
	''' Declared WithEvents so BE_Code_MagicClick can handle the magic button. It becomes read-only
	''' in edit and view mode.
	''' </summary>
	Private WithEvents BE_Code As ButtonEditExt
	''' <summary>
	''' Declared WithEvents so its EditValueChanging handler can copy the name into an empty full
	''' caption.
	''' </summary>
	Private WithEvents TE_Caption As TextEditExt
	Private TE_FullCaption As TextEditExt
	Private TE_BarCode As TextEditExt
	Private DD_Unit As DropDownControl
	Private DD_Group As DropDownControl
	Private DD_CPACode As DropDownControl
    Private DD_SyntAcc As DropDownControl
    ''' <summary>
    ''' Group box holding all four price controls. It stays collapsed until EnabledPrices(True)
    ''' runs, and DD_CurrCode_EditValueChanged acts only while it is visible.
    ''' </summary>
    Private lgPrices As DevExpress.Xpf.LayoutControl.LayoutGroup
    Private CE_Price, CE_RetailPrice As PopupCalcEditExt
    ''' <summary>
    ''' Declared WithEvents because a change of currency locks or unlocks CE_CurrPrice.
    ''' </summary>
    Private WithEvents DD_CurrCode As DropDownControl
    Private CE_CurrPrice As PopupCalcEditExt
	Private CE_OverHeadExpDistrCoeff As PopupCalcEditExt
	Private TE_Description As MemoEditControl
	Private CE_MinQTY As PopupCalcEditExt
	Private DD_ExpMethod As DropDownControl
	Private TE_ExternalCode As TextEditExt
	Private CEC_VAT As CheckEditExt
	''' <summary>
	''' Expense method as it was loaded. BeforeStore compares it with the dropdown to detect a
	''' change to or from method "5".
	''' </summary>
	Private mExpMethod As String
    Private DD_MTSaleIncomeAcc As DropDownControl
    Private DD_MTRetailSaleIncomeAcc As DropDownControl
    Private DD_MTSaleExpenseAcc As DropDownControl

    ''' <summary>
    ''' The bar items are created in AddItemsToRibbon. Each button is created even when its
    ''' permission check fails, so the IsEnabled assignments elsewhere always have an object.
    ''' </summary>
    Private WithEvents BarSubItemReports As DevExpress.Xpf.Bars.BarSubItem
    Private WithEvents BarSubItemJournals As DevExpress.Xpf.Bars.BarSubItem
    Private RibbonPageGroupJournals As DevExpress.Xpf.Ribbon.RibbonPageGroup
    'Reports
    Private WithEvents BarButtonAvailability As BarButtonItem
    Private WithEvents BarButtonTurnOvers As BarButtonItem
    Private WithEvents BarButtonTAccount As BarButtonItem
    'Journals 
    Private WithEvents BarButtonOpJournal As BarButtonItem
    Private WithEvents BarButtonSalesJournal As BarButtonItem
    Private WithEvents BarButtonMTDocumentsJournal As BarButtonItem

	''' <summary>
	''' Replaces Doc with a Material rebuilt from the current MTID, which discards unsaved changes
	''' held in the object.
	''' </summary>
	Protected Overrides Sub ReLoadPersistableObject()
		Doc = New Material(Main.BOS, Doc.MTID, False, True)
	End Sub

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Lists_Materials"
        End Get
    End Property

    Protected Overrides ReadOnly Property Caption As String
		Get
			Return BusinessObjects.Resources.Resources.MaterialValue
		End Get
	End Property

	''' <summary>
	''' Builds the full layout. The order matters: the ribbon buttons must exist before their
	''' enabled state is set, and CE_CurrPrice must exist before its width is copied.
	''' </summary>
	Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()

        ' LG1 is a horizontal row with the vertical field column on the left and the picture group
        ' beside it, pinned to the top-left.
        Dim LG1 = AddLayoutGroup(Nothing, , Orientation.Horizontal)
        Dim LG_Left = AddLayoutGroup(LG1, , Orientation.Vertical)
        Dim LG_Picture = AddLayoutGroup(LG1, , Orientation.Horizontal)
        LG_Picture.VerticalAlignment = System.Windows.VerticalAlignment.Top
        LG_Picture.HorizontalAlignment = System.Windows.HorizontalAlignment.Left

        'Snimka
       
        With MyImageEdit
            ' The context menu is always shown, and clicking never opens a load dialog, so images
            ' are loaded only through that menu.
            .ShowMenu = True
            .ShowMenuMode = DevExpress.Xpf.Editors.ShowMenuMode.Always
            .ShowLoadDialogOnClickMode = DevExpress.Xpf.Editors.ShowLoadDialogOnClickMode.Never
            .IsTabStop = False
            .Height = 120
            .Width = 120
            .Stretch = Windows.Media.Stretch.Uniform
        End With
        LG_Picture.Children.Add(MyImageEdit)
        AddHandler MyImageEdit.EditValueChanged, AddressOf CommonEventHandlers.ConvertImageEditValueChanged

        ' Must come before the StoredInDb check below, because that check touches the buttons this
        ' call creates.
        AddItemsToRibbon()

        ' A record that is not yet stored has no operations to report on, so every report and
        ' journal button starts disabled. AfterStore enables them after the first save.
        If Not Doc.StoredInDb Then
            BarButtonAvailability.IsEnabled = False
            BarButtonTurnOvers.IsEnabled = False
            BarButtonTAccount.IsEnabled = False
            BarButtonOpJournal.IsEnabled = False
            BarButtonSalesJournal.IsEnabled = False
            BarButtonMTDocumentsJournal.IsEnabled = False
        End If

        ' The 20 passed here matches the length given to NextDocNum in AfterStore. Keep them in
        ' step if either changes.
        BE_Code = AddButtonEditControl(LG_Left, Core.Resources.Code, True, 20, 1, Windows.HorizontalAlignment.Left)
        ' The magic button is handled by BE_Code_MagicClick, which fills in the next free material
        ' code.
        BE_Code.AllowMagicButton = True
        BE_Code.MagicToolTip = Core.Resources.CodeNextNumbers
        AddHandler BE_Code.EditValueChanged, AddressOf QuataVik.Core.UI.CommonEventHandlers.TrimEditValueChanged

        TE_Caption = AddStringControl(LG_Left, Core.Resources.Name, True, 200, HorizontalAlignment.Stretch)
        TE_FullCaption = AddStringControl(LG_Left, Core.Resources.FullCaption, False, 255, HorizontalAlignment.Stretch)
        DD_Unit = AddDropDownControl(LG_Left, BusinessObjects.Resources.Resources.QntUnit, True, New Directories.QntUnitsDataView, True, HorizontalAlignment.Stretch)
        DD_Group = AddDropDownControl(LG_Left, Core.Resources.Group, False, New Directories.MTGroupDataView("", True), True, HorizontalAlignment.Stretch)
        DD_CPACode = AddDropDownControl(LG_Left, Core.Resources.ADGGAAClassification, False, New Directories.CPACodesDataView(CommonConstants.Classifiers.CPA), False, HorizontalAlignment.Stretch)
        ' The account list filter depends on the ShowPartIdentAccounts parameter: when it is true
        ' only partner-identified accounts are offered, otherwise all accounts except them. The
        ' three account dropdowns on the accounts tab use the same filter.
        DD_SyntAcc = AddDropDownControl(Nothing, Core.Resources.Account, False, New Directories.ChartOfAccountsListDataView(True, , If(Main.BOS.Params().ShowPartIdentAccounts(), ChartOfAccountsPartnerIdentType.PartnerIdent, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), , , False, True), False, HorizontalAlignment.Stretch)

        Dim DXTabControl = AddTabControl(Nothing)
        Dim LGGeneralTab = AddTabedGroup(DXTabControl, Core.Resources.General, "Tab_General")
        ' The price group starts hidden (EnabledPrices(False) below). It is shown by OnNew,
        ' OnNewAfterSave, or LoadPricesFromDb when the price lookup succeeds.
        lgPrices = AddLayoutGroup(LGGeneralTab, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Orientation.Vertical, Core.Resources.Prices)
        CE_Price = AddNumericControl(lgPrices, BusinessObjects.Resources.Resources.WholeSalePriceWithNCC, False, 18, 4, False, True)
        CE_RetailPrice = AddNumericControl(lgPrices, BusinessObjects.Resources.Resources.RetailSalePriceWithNCC, False, 18, 4, False, True)
        DD_CurrCode = AddDropDownControl(lgPrices, Core.Resources.Currency, False, New CurrencyDataView(True, True))
        CE_CurrPrice = AddNumericControl(lgPrices, BusinessObjects.Resources.Resources.WholeSalePriceWithCurrency, False, 18, 4, False, True)
        EnabledPrices(False)

        Dim LG_Other = AddLayoutGroup(LGGeneralTab, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Orientation.Vertical, Core.Resources.Other)
        CE_MinQTY = AddNumericControl(LG_Other, Core.Resources.MinQty, False, 14, 4, , True)
        TE_Description = AddMemoControl(LG_Other, Core.Resources.Specification, False, 255, HorizontalAlignment.Stretch)
        TE_BarCode = AddStringControl(LG_Other, Core.Resources.BarCode & " (F2)", False, 20)
        TE_ExternalCode = AddStringControl(LG_Other, Core.Resources.ExternalCode, False, 20)

        CE_OverHeadExpDistrCoeff = AddNumericControl(LG_Other, Core.Resources.OverHeadExpCoeff, True, 8, 4, , True)
        ' Matches the coefficient field's width to the currency price field so the two columns
        ' line up.
        CE_OverHeadExpDistrCoeff.Width = CE_CurrPrice.Width
        ' Required expense method. Code "5" has special handling: OnNew defaults to it, and
        ' BeforeStore checks any change to or from it.
        DD_ExpMethod = AddDropDownControl(LG_Other, Core.Resources.MTExpenseMethod, True, New DirectoriesInner.MTExpenseMethodsDataView, False, HorizontalAlignment.Stretch)
        CEC_VAT = AddBooleanControl(LG_Other, Core.Resources.OptionsVAT)

        ' The accounts tab caption gets the CaptionNew suffix only while DBVersion is 7006 or
        ' lower. For example, 7006 adds the suffix and 7007 does not.
        Dim strDBVersionDep As String = If(Main.BOS.CoreParams().DBVersion > 7006, "", Core.Resources.CaptionNew)
        Dim LGAccountTab = AddTabedGroup(DXTabControl, BusinessObjects.Resources.Resources.IncomeExpenseAccounts & strDBVersionDep, "Tab_Accounts")
        DD_MTSaleIncomeAcc = AddDropDownControl(LGAccountTab, BusinessObjects.Resources.Resources.SaleIncomeAcc, False, New Directories.ChartOfAccountsListDataView(True, , If(Main.BOS.Params().ShowPartIdentAccounts(), ChartOfAccountsPartnerIdentType.PartnerIdent, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), , , False, True), False, HorizontalAlignment.Stretch)
        DD_MTRetailSaleIncomeAcc = AddDropDownControl(LGAccountTab, BusinessObjects.Resources.Resources.RetailSaleIncomeAcc, False, New Directories.ChartOfAccountsListDataView(True, , If(Main.BOS.Params().ShowPartIdentAccounts(), ChartOfAccountsPartnerIdentType.PartnerIdent, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), , , False, True), False, HorizontalAlignment.Stretch)
        DD_MTSaleExpenseAcc = AddDropDownControl(LGAccountTab, BusinessObjects.Resources.Resources.SaleExpenseAcc, False, New Directories.ChartOfAccountsListDataView(True, , If(Main.BOS.Params().ShowPartIdentAccounts(), ChartOfAccountsPartnerIdentType.PartnerIdent, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), , , False, True), False, HorizontalAlignment.Stretch)


        ' Adds the extension fields defined for "Product", both inline and as extra tabs in the
        ' same tab control.
        Dim DED = Main.BOS.MetaDataInfo.GetDocumentExtensionDefinition("Product")
        ConstructExtensionUI(DED)
        ConstructExtensionTabedUI(DED, DXTabControl)

        RegistryKey = "Material"
		' The second size argument is 650 under Georgia localization and 610 under any other.
		RestoreSettings(625, If(SettingsHelper.Localization() = Localizations.Georgia, 650, 610))
	End Sub

    ''' <summary>
    ''' Created with the window instead of in ConstructUI. FillDocument reads its EditValue back
    ''' into Doc.Img.
    ''' </summary>
    Private MyImageEdit As New DevExpress.Xpf.Editors.ImageEdit()

    ''' <summary>
    ''' Adds a button with the given glyph and tooltip to the edit control. Content is set only when
    ''' one is passed. The ButtonInfo is returned so the caller can attach a handler or change it
    ''' further.
    ''' </summary>
    Private Function AddButtonInfoToButtonEdit(ByVal buttonEdit As ButtonEditExt, ByVal glyph As DevExpress.Xpf.Editors.GlyphKind, ByVal Optional tooltip As String = "", Optional ByVal content As Object = Nothing) As DevExpress.Xpf.Editors.ButtonInfo
        Dim showMaterialTurnOver As New DevExpress.Xpf.Editors.ButtonInfo() With {
            .GlyphKind = glyph,
            .ToolTip = tooltip
        }
        If content IsNot Nothing Then
            showMaterialTurnOver.Content = content
        End If
        buttonEdit.Buttons.Add(showMaterialTurnOver)
        Return showMaterialTurnOver
    End Function

    ''' <summary>
    ''' New record: loads the defaults Doc already holds, then overwrites the code with the next
    ''' number from the parameters.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
        SetNextDocumentNumber()
        ' With no name preset, the expense method defaults to "5".
        If String.IsNullOrWhiteSpace(TE_Caption.EditValue) Then DD_ExpMethod.Code = "5"

        With Doc
            ' Each price is copied only when it is nonzero, so zero leaves the control as it is.
            ' The currency code is set only together with a nonzero currency price.
            If .RetailPrice <> 0 Then CE_RetailPrice.EditValue = .RetailPrice
            If .Price <> 0 Then CE_Price.EditValue = .Price
            If .CurrPrice <> 0 Then
                CE_CurrPrice.EditValue = .CurrPrice
                DD_CurrCode.Code = .CurrCode
            End If
        End With

        ' New records always show the price group, unlike edit and view, where LoadPricesFromDb
        ' decides.
        EnabledPrices(True)

        'Размерности
        SetExtensionDefaultValues()
    End Sub

	''' <summary>
	''' Edit mode: the code cannot be changed once the material is stored, and focus goes to the
	''' name.
	''' </summary>
	Protected Overrides Sub OnEdit()

        MyBase.OnEdit()
		LoadDataToControls()
		BE_Code.IsReadOnly = True
		SetFocusOnActivation = TE_Caption

		' Prices are not part of LoadDataToControls. They are read separately, and only this
		' lookup can make the price group visible for a stored record.
		LoadPricesFromDb()

        'history
        Dim entryValue As String = ""
        ' The history entry is built from the short material label, code, name and the current
        ' time, and the same text is passed for both history values.
        entryValue = BusinessObjects.Resources.Resources.MaterialValueShort & " " & Doc.MTCode & " - " & Doc.Caption & " [" & Date.Now & "]"
        WriteDirectoryItemInHistory(HistoryItemTypes.Material, Doc.MTID, entryValue, entryValue)
    End Sub

    ''' <summary>
    ''' F2 jumps to the bar code field, which the "(F2)" suffix on its label advertises. It does
    ''' nothing in view mode, where that field is read-only.
    ''' </summary>
    Protected Overrides Sub OnF2()
        If Not TE_BarCode.IsReadOnly Then SetFocus(TE_BarCode, True)
    End Sub

    ''' <summary>
    ''' Fills the price controls only when IsAloneOrAbsentPricesByDate returns true; the rows it
    ''' returns are then mapped by Type. Type "1" fills CE_Price, "2" fills CE_RetailPrice, and "3"
    ''' fills CE_CurrPrice together with its currency. Other types are ignored. When the call
    ''' returns false, the group stays collapsed and the controls are untouched.
    ''' </summary>
    Private Sub LoadPricesFromDb()
        Dim MatPricesRows As New List(Of PriceListsRow)

        If Main.BOS.CS().IsAloneOrAbsentPricesByDate(False, Doc.MTID, MatPricesRows) Then
            For Each row In MatPricesRows
                Select Case row.Type
                    Case "2"
                        CE_RetailPrice.EditValue = row.Price
                    Case "1"
                        CE_Price.EditValue = row.Price
                    Case "3"
                        CE_CurrPrice.EditValue = row.Price
                        DD_CurrCode.Code = row.CurrCode
                End Select
            Next

            EnabledPrices(True)
        End If
    End Sub

    Protected Overrides Sub OnNewAfterSave()
        ' Doc is replaced before the base call, so the base class and every step below work on the
        ' new empty record.
        Doc = New Material(Main.BOS)
        MyBase.OnNewAfterSave()
        SetNextDocumentNumber()
        ' The previous record's code was locked in edit mode, so it is unlocked for the new one.
        BE_Code.IsReadOnly = False
        TE_Caption.EditValue = ""
        TE_FullCaption.EditValue = ""
        TE_ExternalCode.Text = ""
        MyImageEdit.EditValue = Nothing
        EnabledPrices(True)
        SetExtensionDefaultValues()

        ' The new Doc is not stored yet, so the buttons are disabled again exactly as in
        ' ConstructUI.
        BarButtonMTDocumentsJournal.IsEnabled = False
        BarButtonAvailability.IsEnabled = False
        BarButtonTurnOvers.IsEnabled = False
        BarButtonTAccount.IsEnabled = False
        BarButtonOpJournal.IsEnabled = False
        BarButtonSalesJournal.IsEnabled = False
    End Sub

    ''' <summary>
    ''' View mode: after loading, every own control is made read-only. Extension controls are locked
    ''' only when the record has extensions.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_Code.IsReadOnly = True
        DD_Unit.IsReadOnly = True
        DD_Group.IsReadOnly = True
        DD_CPACode.IsReadOnly = True
        TE_Caption.IsReadOnly = True
        TE_FullCaption.IsReadOnly = True
        TE_BarCode.IsReadOnly = True
        DD_SyntAcc.IsReadOnly = True
        TE_Description.IsReadOnly = True
        CE_MinQTY.IsReadOnly = True
        DD_ExpMethod.IsReadOnly = True
        TE_ExternalCode.IsReadOnly = True
        CEC_VAT.IsReadOnly = True

        CE_RetailPrice.IsReadOnly = True
        CE_Price.IsReadOnly = True
        CE_CurrPrice.IsReadOnly = True
        DD_CurrCode.IsReadOnly = True
        CE_OverHeadExpDistrCoeff.IsReadOnly = True
        DD_MTSaleIncomeAcc.IsReadOnly = True
        DD_MTSaleExpenseAcc.IsReadOnly = True
        DD_MTRetailSaleIncomeAcc.IsReadOnly = True

        ' Prices are still loaded so they can be seen. The price group appears only if the lookup
        ' succeeds.
        LoadPricesFromDb()
        If Doc.HasExtension Then
            SetExtensionUIReadOnly(True)
        End If
    End Sub

	''' <summary>
	''' Copies every field of Doc into its control except the prices, which OnNew and
	''' LoadPricesFromDb handle.
	''' </summary>
	Private Sub LoadDataToControls()
		With Doc
			BE_Code.EditValue = .MTCode
			TE_Caption.EditValue = .Caption
			TE_FullCaption.EditValue = .FullCaption
			TE_BarCode.EditValue = .BarCode
			DD_Unit.Code = .Unit
			DD_Group.Code = .Group
			DD_CPACode.Code = .CPACode
			DD_SyntAcc.Code = .SyntAcc
			TE_Description.Text = .Description
			CE_MinQTY.EditValue = .MinQTY
			DD_ExpMethod.Code = .ExpenseMethod
			' Records the loaded expense method as the baseline BeforeStore compares against.
			mExpMethod = .ExpenseMethod
			TE_ExternalCode.EditValue = .ExternalCode
			CEC_VAT.IsChecked = .VAT
			' The picture is replaced only when Img holds at least one byte (UBound > -1). With
			' Nothing or an empty array, the control keeps whatever it already shows.
			If Not IsNothing(.Img) AndAlso UBound(.Img) > -1 Then
                MyImageEdit.EditValue = .Img
                MyImageEdit.UpdateLayout()
			End If
			CE_OverHeadExpDistrCoeff.EditValue = .Coeff

			DD_MTSaleIncomeAcc.Code = .MTSaleIncomeAcc
			DD_MTSaleExpenseAcc.Code = .MTSaleExpenseAcc
			DD_MTRetailSaleIncomeAcc.Code = .MTRetailSaleIncomeAcc
			If .HasExtension Then LoadDataToExtensionControls()
		End With
	End Sub

    ''' <summary>
    ''' Replaces the typed code with the next free number and selects it so the user can type over
    ''' it.
    ''' </summary>
    Private Sub BE_Code_MagicClick() Handles BE_Code.MagicClick
        SetNextDocumentNumber()
        BE_Code.SelectAll()
    End Sub

    ''' <summary>
    ''' Reads the suggested code from the NextMaterial parameter, which AfterStore advances after
    ''' each new record is saved.
    ''' </summary>
    Private Sub SetNextDocumentNumber()
        BE_Code.EditValue = Main.BOS.Params().NextMaterial
    End Sub

    ''' <summary>
    ''' Hides or shows the whole price group instead of disabling it. Hidden prices still go into
    ''' Doc through FillDocument.
    ''' </summary>
    Private Sub EnabledPrices(ByVal IsEnabled As Boolean)
        lgPrices.Visibility = If(IsEnabled, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Acts only while the price group is visible. A blank or invalid currency forces the currency
    ''' price to 0 and locks it. A valid currency unlocks it. The price is then revalidated so its
    ''' error state follows the currency.
    ''' </summary>
    Private Sub DD_CurrCode_EditValueChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_CurrCode.EditValueChanged
        If lgPrices.Visibility = Windows.Visibility.Visible Then
            If String.IsNullOrWhiteSpace(DD_CurrCode.Code) OrElse Not DD_CurrCode.DoValidate() Then
                CE_CurrPrice.IsReadOnly = True
                CE_CurrPrice.EditValue = 0D
            Else
                CE_CurrPrice.IsReadOnly = False
            End If

            CE_CurrPrice.DoValidate()
        End If
    End Sub

    ''' <summary>
    ''' Copies the incoming name into the full caption only while the full caption is blank. Once it
    ''' holds any text, it is left alone.
    ''' </summary>
    Private Sub TE_Caption_EditValueChanging(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangingEventArgs) Handles TE_Caption.EditValueChanging
        If String.IsNullOrWhiteSpace(TE_FullCaption.EditValue) Then TE_FullCaption.EditValue = e.NewValue
    End Sub

    Protected Overrides Function AllowExportToXml() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs the pre-save checks. Throwing aborts the save, and returning True lets it continue.
    ''' </summary>
    Protected Overrides Function BeforeStore(ByVal sr As StoreRequest) As Boolean
        With Doc
            ' Only for a stored record whose expense method changed to or from "5". For example,
            ' "5" to "1" is checked, but "1" to "2" is not.
            If .StoredInDb AndAlso mExpMethod <> DD_ExpMethod.Code _
                AndAlso (mExpMethod = "5" OrElse DD_ExpMethod.Code = "5") Then

                Try
                    ' If operations forbid the change, the dropdown is reset to the loaded method
                    ' before the exception propagates, so the user sees the valid value.
                    Doc.CheckOperationsWithMT()
                Catch ex As ASException
                    DD_ExpMethod.Code = mExpMethod
                    Throw ex
                End Try
            End If

            ' For a stored record with an account, the cached material is looked up. If it is
            ' missing, the save fails with the material ID in the message.
            If .StoredInDb AndAlso Not String.IsNullOrWhiteSpace(.SyntAcc) Then
                Dim mt As MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByID(.MTID, True)
                If mt Is Nothing Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialIDNotExist, CStr(.MTID)))
                Else
                    ' When the cached material had no account but ExistsSyntAccMTHI reports
                    ' existing entries, the user is asked (default No). Yes sets
                    ' UpdateSyntAccInMTHI. No clears the account so it is not saved.
                    If String.IsNullOrWhiteSpace(mt.SyntAcc) AndAlso Main.BOS.CS().ExistsSyntAccMTHI(.MTID) Then
                        If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.ReplaceMTEmptyAcc, BE_Code.EditValue.ToString.Trim, .SyntAcc), _
                                           CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                            .UpdateSyntAccInMTHI = True
                        Else
                            .SyntAcc = ""
                        End If
                    End If

                End If
            End If
        End With
        Return True
    End Function

    ''' <summary>
    ''' Copies the controls back into Doc: text boxes via Text, dropdowns via Code, numbers via
    ''' Value.
    ''' </summary>
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .MTCode = BE_Code.Text
            .Unit = DD_Unit.Code
            .Group = DD_Group.Code
            .CPACode = DD_CPACode.Code
            .Caption = TE_Caption.Text
            .FullCaption = TE_FullCaption.Text
            .BarCode = TE_BarCode.Text
            .SyntAcc = DD_SyntAcc.Code
            .Description = TE_Description.Text
            .ExpenseMethod = DD_ExpMethod.Code
            .ExternalCode = TE_ExternalCode.Text
            .VAT = CEC_VAT.IsChecked.Value
            .Price = CE_Price.Value
            .RetailPrice = CE_RetailPrice.Value
            .CurrCode = DD_CurrCode.Code
            .CurrPrice = CE_CurrPrice.Value
            ' Reset on every fill. Only the Yes answer in BeforeStore sets this flag to True.
            .UpdateSyntAccInMTHI = False
            .Coeff = CE_OverHeadExpDistrCoeff.Value
            .MinQTY = CE_MinQTY.Value

            .MTSaleExpenseAcc = DD_MTSaleExpenseAcc.Code
            .MTSaleIncomeAcc = DD_MTSaleIncomeAcc.Code
            .MTRetailSaleIncomeAcc = DD_MTRetailSaleIncomeAcc.Code

            ' The image is first assigned directly. If that throws, an InteropBitmap is re-encoded
            ' as a JPEG at quality 50 and stored as bytes. If the value is not an InteropBitmap,
            ' Img keeps its earlier value. If encoding fails, Img becomes Nothing.
            Try
                .Img = MyImageEdit.EditValue
            Catch ex As Exception
                Try
                    Dim img1 As BitmapSource = TryCast(MyImageEdit.EditValue, System.Windows.Interop.InteropBitmap)
                    If Not IsNothing(img1) Then
                        Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder()
                        encoder.Frames.Add(BitmapFrame.Create(img1))
                        encoder.QualityLevel = 50

                        Using MS As New System.IO.MemoryStream()
                            encoder.Save(MS)
                            .Img = MS.ToArray
                        End Using

                    End If
                Catch exx As Exception
                    .Img = Nothing
                End Try
            End Try

            If .HasExtension Then FillExtension()
        End With
    End Sub

	''' <summary>
	''' After a successful save, updates the shared state and unlocks the reports.
	''' </summary>
	Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Doc
            ' Only a newly created material advances the NextMaterial parameter, computed from the
            ' saved code with the same length of 20 used by the code field.
            If isNewDocument Then 
                Main.BOS.Params.NextMaterial = StringExtension.NextDocNum(.MTCode, 20)
            End If

            Dim entryValue As String = ""
            entryValue = BusinessObjects.Resources.Resources.MaterialValueShort & " " & Doc.MTCode & " - " & Doc.Caption & " [" & Date.Now & "]"

            WriteDirectoryItemInHistory(HistoryItemTypes.Material, Doc.MTID, entryValue, entryValue)

            ' Refreshes the row for this material in the list panel identified by dvpID, if that
            ' panel is still open.
            Dim dvp As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If dvp IsNot Nothing Then
                dvp.Update(.MTID, True)
            End If

        End With

        ' The record now exists in the database, so the report and journal buttons are enabled.
        BarButtonMTDocumentsJournal.IsEnabled = True
        BarButtonAvailability.IsEnabled = True
        BarButtonTurnOvers.IsEnabled = True
        BarButtonTAccount.IsEnabled = True
        BarButtonOpJournal.IsEnabled = True
        BarButtonSalesJournal.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Maps a field name to its control and returns Nothing for any name not listed. Note the
    ''' spelling "MinQty" for the minimum quantity field.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As System.Windows.Controls.Control
        Select Case name
            Case "Code" : Return BE_Code
            Case "Caption" : Return TE_Caption
            Case "Unit" : Return DD_Unit
            Case "ExpenseMethod" : Return DD_ExpMethod
            Case "Group" : Return DD_Group
            Case "SyntAcc" : Return DD_SyntAcc
            Case "CurrCode" : Return DD_CurrCode
            Case "Price" : Return CE_Price
            Case "RetailPrice" : Return CE_RetailPrice
            Case "CurrPrice" : Return CE_CurrPrice
            Case "BarCode" : Return TE_BarCode
            Case "ExternalCode" : Return TE_ExternalCode
            Case "VAT" : Return CEC_VAT
            Case "MinQty" : Return CE_MinQTY
            Case "Coeff" : Return CE_OverHeadExpDistrCoeff
            Case "CPACode" : Return DD_CPACode
            Case "MTSaleIncomeAcc" : Return DD_MTSaleIncomeAcc
            Case "MTSaleExpenseAcc" : Return DD_MTSaleExpenseAcc
            Case "MTRetailSaleIncomeAcc" : Return DD_MTRetailSaleIncomeAcc
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the ribbon entries. Each button is created unconditionally but is configured and
    ''' linked only when AllowOperationOrView permits it. A permitted button gets two links: one in
    ''' its ribbon group and one with MergeType Replace in the toolbar drop-down.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        MyBase.AddRibbonPageGroupReportes()
        AddRibbonPageGroupJournals()

        BarSubItemReports = New BarSubItem()
        BarSubItemJournals = New BarSubItem()

        With BarSubItemReports
            .Content = ""
            .Glyph = Settings.GetImage("report_16.png", False, "")
            .LargeGlyph = Settings.GetImage("report_32.png", False, "")
        End With

        With BarSubItemJournals
            .Content = ""
            .Glyph = Settings.GetImage("journal_16.png", False, "")
            .LargeGlyph = Settings.GetImage("journal_32.png", False, "")
        End With
        ' The documents journal is the only item placed under the journals group. The operations
        ' and sales journals go into the reports group and drop-down.
        BarButtonMTDocumentsJournal = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTDocumentsJournal, True) Then
            With BarButtonMTDocumentsJournal
                .Content = Core.Resources.Documents
                .Glyph = Settings.GetImage("journal_16.png", False, "")
                .LargeGlyph = Settings.GetImage("journal_32.png", False, "")
            End With
            RibbonPageGroupJournals.ItemLinks.Add(BarButtonMTDocumentsJournal.CreateLink())

            Dim MTDocumentsJournal1 = BarButtonMTDocumentsJournal.CreateLink()
            MTDocumentsJournal1.MergeType = BarItemMergeType.Replace
            BarSubItemJournals.ItemLinks.Add(MTDocumentsJournal1)
        End If

        BarButtonAvailability = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTAvailability, True) Then
            With BarButtonAvailability
                .Content = BusinessObjects.Resources.Resources.MatRepAvail
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonAvailability.CreateLink())

            Dim MTSaleReport1 = BarButtonAvailability.CreateLink()
            MTSaleReport1.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(MTSaleReport1)
        End If


        BarButtonTurnOvers = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTurnOvers, True) Then
            With BarButtonTurnOvers
                .Content = BusinessObjects.Resources.Resources.MTTurnOver
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonTurnOvers.CreateLink())

            Dim MTSaleReport2 = BarButtonTurnOvers.CreateLink()
            MTSaleReport2.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(MTSaleReport2)
        End If

        BarButtonTAccount = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, True) Then
            With BarButtonTAccount
                .Content = BusinessObjects.Resources.Resources.MaterialTAccount
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonTAccount.CreateLink())

            Dim MTSaleReport3 = BarButtonTAccount.CreateLink()
            MTSaleReport3.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(MTSaleReport3)
        End If

        BarButtonOpJournal = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, True) Then
            With BarButtonOpJournal
                .Content = BusinessObjects.Resources.Resources.MTOperations
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonOpJournal.CreateLink())

            Dim MTSaleReport4 = BarButtonOpJournal.CreateLink()
            MTSaleReport4.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(MTSaleReport4)
        End If

        BarButtonSalesJournal = New BarButtonItem()
        If Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.SalesJournal, True) Then
            With BarButtonSalesJournal
                .Content = Core.Resources.Sales
                .Glyph = Settings.GetImage("report_16.png", False, "")
                .LargeGlyph = Settings.GetImage("report_32.png", False, "")
            End With
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonSalesJournal.CreateLink())

            Dim MTSaleReport9 = BarButtonSalesJournal.CreateLink()
            MTSaleReport9.MergeType = BarItemMergeType.Replace
            BarSubItemReports.ItemLinks.Add(MTSaleReport9)
        End If

        ' Both drop-downs are registered and placed on the toolbar even if no permitted item was
        ' added to them.
        BarManager.Items.Add(BarSubItemReports)
        BarManager.Items.Add(BarSubItemJournals)

        Ribbon.ToolbarItemLinks.Add(BarSubItemReports.CreateLink())
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink())
    End Sub
    ''' <summary>
    ''' Each click handler opens its report for the code currently shown in BE_Code. AllowOperation
    ''' is taken from the same permission check with False as its third argument, while the ribbon
    ''' build passes True.
    ''' </summary>
    Private Sub BarButtonMTDocumentsJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonMTDocumentsJournal.ItemClick
        Dim DV_ARDocumentsJournal As New Reports.DocumentsJournalDataView("MTDOCUMENT", "", CommonConst.TaxInvoiceTypes.ReturnBase, False)
        DV_ARDocumentsJournal.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTDocumentsJournal, False)
        DV_ARDocumentsJournal.MTCode = BE_Code.Text
        DV_ARDocumentsJournal.Show(True, False)
    End Sub

    Private Sub BarButtonMTAvailability_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonAvailability.ItemClick
        Dim DV_MTAvailability As New Reports.MTAvailabilityDataView(Nothing)
        DV_MTAvailability.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTAvailability, False)
        DV_MTAvailability.MaterialCode = BE_Code.Text
        DV_MTAvailability.Show(True, False)
    End Sub

    Private Sub BarButtonMTTurnOvers_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonTurnOvers.ItemClick
        Dim DV_MTTurnOvers As New Reports.MTTurnOversDataView(Nothing)
        DV_MTTurnOvers.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTurnOvers, False)
        DV_MTTurnOvers.MaterialCode = BE_Code.Text
        ' The turnovers report is opened with an empty subtotal type.
        DV_MTTurnOvers.SubTotalType = ""
        DV_MTTurnOvers.Show(True, False)
    End Sub
    Private Sub BarButtonMTTAccount_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonTAccount.ItemClick
        Dim Report As New Reports.MTTAccountReportViewer(False, False, Nothing)
        Report.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
        Report.MaterialCode = BE_Code.Text
        Report.Show(True, False)
    End Sub

    Private Sub BarButtonMTOperationsJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonOpJournal.ItemClick
        Dim DV_MTOperationTurnOvers As New Reports.MTOperationsJournalDataView(Nothing)
        DV_MTOperationTurnOvers.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, False)
        DV_MTOperationTurnOvers.MaterialCode = BE_Code.Text
        DV_MTOperationTurnOvers.Show(True, False)
    End Sub

    Private Sub BarButtonSalesJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonSalesJournal.ItemClick
        Dim DV_SalesJournal As New Reports.SalesJournalDataView()
        DV_SalesJournal.AllowOperation = Main.BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.SalesJournal, False)
        DV_SalesJournal.MaterialCode = BE_Code.Text
        DV_SalesJournal.Show(True, False)
    End Sub

    ''' <summary>
    ''' Creates the Other page if needed, and then the journals group only once, so repeated calls
    ''' add no duplicate group.
    ''' </summary>
    Protected Sub AddRibbonPageGroupJournals()
        If RibbonPageOther Is Nothing Then AddOtherRibbonPage()

        If RibbonPageGroupJournals Is Nothing Then
            RibbonPageGroupJournals = New DevExpress.Xpf.Ribbon.RibbonPageGroup()
            RibbonPageGroupJournals.AllowCollapse = False
            RibbonPageOther.Groups.Add(RibbonPageGroupJournals)
            RibbonPageGroupJournals.Caption = Core.Resources.Journals
        End If
    End Sub
 End Class

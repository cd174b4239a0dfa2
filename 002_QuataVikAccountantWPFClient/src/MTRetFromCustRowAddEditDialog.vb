' Implements a modal dialog that adds, edits or shows one MTInvoiceSpecificationRow of the owning
' return window's document, and writes the result into the caller's binding list and grid. The
' constructor stores the document, list, grid and settings. Invoke builds the editors, omitting
' the discount, VAT and cost editors when their flags are off, then shows the dialog. On
' activation the editors are filled from the source row and locked according to mode. Change
' handlers keep quantity, prices, discount, sums, cost and VAT sum consistent, and share the
' _editableMode flag so that one handler's writes do not start the others. Validation copies the
' editors into a new or the source row, and Next clears the editors for another row.
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.MTInvoiceRetail
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System.Linq
Imports DevExpress.Xpf.Core.Native
Imports QuataVik.Accountant.BusinessObjects.Resources

Public Class MTRetFromCustRowAddEditDialog
    Inherits DialogWindow

#Region "Properties"
    ''' <summary>
    ''' Counts rows appended during this dialog's lifetime; each successful save in New mode adds
    ''' one, including saves made before pressing Next.
    ''' </summary>
    Property AddedRows As Integer
    ''' <summary>
    ''' Editors created in Invoke. The discount, VAT-checkbox and cost editors exist only when their
    ''' flags are set and stay Nothing otherwise, so every use of them must check the same flag
    ''' first.
    ''' </summary>
    Private WithEvents DD_ItemType As DropDownControl
    Private WithEvents DD_Storage As DropDownControl
    Private WithEvents DD_ItemCode As DropDownControl
    Private TE_ItemName As TextEditExt
    Private TE_UnitBrief As TextEditExt
    Private WithEvents CE_Quantity As PopupCalcEditExt
    Private WithEvents CE_InitPrice As PopupCalcEditExt
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    Private WithEvents CE_DiscountPrice As PopupCalcEditExt
    Private WithEvents CE_Summa As PopupCalcEditExt
    Private CEC_VAT As CheckEditExt
    Private WithEvents CE_CostPrice As PopupCalcEditExt
    Private WithEvents CE_CostSumma As PopupCalcEditExt
    Private CE_VATSumma As PopupCalcEditExt
    Private DD_CostSyntAcc As DropDownControl
    Private DD_ExpSyntAcc As DropDownControl
    Private DD_IncSyntAcc As DropDownControl
    Private _mtRetFromCustGrid As DocumentGridControl
    Private _mtRetFromCustList As System.ComponentModel.BindingList(Of MTInvoiceSpecificationRow)
    Private ReadOnly _sourceRow As MTInvoiceSpecificationRow
    Private ReadOnly _doc As MTInvoiceRetail
    Private ReadOnly _discountPercent As Decimal
    Private ReadOnly _useDiscount As Boolean
    ''' <summary>
    ''' _maxRowId is the RowID the next appended row will take and grows by one per append. _rowId
    ''' is the id chosen for the row now being entered; WindowActivated and Next copy it from
    ''' _maxRowId in New mode. For example, with MaxRowId 7 the first saved row gets 7, and after
    ''' Next the second gets 8.
    ''' </summary>
    Private _maxRowId As Integer
    Private _rowId As Integer
    ''' <summary>
    ''' Set once in the constructor. In Edit mode a document that is stored and not a draft locks
    ''' every editor except the expense and income accounts.
    ''' </summary>
    Private ReadOnly _storedInDbAndNotDraft As Boolean

    ''' <summary>
    ''' Re-entrancy guard. Handlers clear it before writing to other editors and set it again
    ''' afterwards, so those writes do not start another recalculation. It is also false while
    ''' WindowActivated and Next fill the editors.
    ''' </summary>
    Private _editableMode As Boolean
    Private ReadOnly _VATTypeExists As Boolean
    Private ReadOnly _constVAT As Decimal
    ''' <summary>
    ''' Whether the cost sum produces a VAT sum. It is taken from the source row or from the
    ''' material's VAT flag and copied back to the row on save; it has no editor of its own.
    ''' </summary>
    Private MTVAT As Boolean = False
    ''' <summary>
    ''' Default storage code. It is put into an empty Storage editor when the item type becomes "1".
    ''' </summary>
    Private ReadOnly _storage As String
    Private ReadOnly _VATType As String
    Private ReadOnly _withBaseDoc As Boolean
#End Region

    Sub New(ByVal Mode As DialogWindowMode, ByVal ReturnFromCustomerWindow As MTReturnFromCustomerWindow,
            ByVal Storage As String, ByVal VATType As String, ByVal DiscountPercent As Decimal,
            ByVal UseDiscount As Boolean, ByVal MaxRowId As Integer,
            ByVal MTRetFromCustList As System.ComponentModel.BindingList(Of MTInvoiceSpecificationRow),
            ByVal MTRetFromCustGrid As DocumentGridControl, ByVal WithBaseDoc As Boolean,
            Optional SourceRow As MTInvoiceSpecificationRow = Nothing)

        ' The owner is set explicitly from the return window rather than passed to the base
        ' constructor.
        MyBase.New(Nothing)

        Me.Mode = Mode
        Me.Owner = ReturnFromCustomerWindow
        Caption = QuataVik.Accountant.BusinessObjects.Resources.Resources.DocMTReturnFromCustomer
        HelpId = ReturnFromCustomerWindow.HelpID

        AddedRows = 0
        Me._doc = ReturnFromCustomerWindow.Doc
        ' Evaluated once here, so a later change to the document's draft state does not alter
        ' which editors are locked.
        Me._storedInDbAndNotDraft = Me._doc.StoredInDb AndAlso Not (Me._doc.IsDraftOrDeleted)
        Me._storage = Storage
        Me._VATType = VATType
        ' The VAT checkbox is created, filled and saved only when the VAT type is "1" or "2".
        Me._VATTypeExists = Me._VATType.Inlist({"1", "2"})
        Me._discountPercent = DiscountPercent
        Me._useDiscount = UseDiscount
        Me._maxRowId = MaxRowId
        Me._mtRetFromCustList = MTRetFromCustList
        Me._mtRetFromCustGrid = MTRetFromCustGrid
        Me._withBaseDoc = WithBaseDoc
        Me._sourceRow = SourceRow
        ' The VAT rate is read once here and used by UpdateVATSumma for every cost-sum change.
        _constVAT = Main.BOS.Params.VAT
    End Sub

    Public Function Invoke() As Boolean?
        ' Editors are added in display order. Optional ones are skipped according to _useDiscount,
        ' _VATTypeExists and _withBaseDoc, and the same tests guard all later access to them.
        DD_ItemType = AddDropDownControl("ItemType", QuataVik.Core.Resources.TypeWord,
                                         New InvoiceRowTypesDataView(2), True, False, False, True)
        DD_Storage = AddDropDownControl("Storage", QuataVik.Core.Resources.Storage,
                                        New Directories.StoragesDataView, True, False, False, True)
        DD_ItemCode = AddDropDownControl("ItemCode", QuataVik.Core.Resources.Code,
                                         New Directories.MaterialsDataView(False, True, False),
                                         True, True, False, True, DirectoryConst.ItemSmallCodeLength)
        TE_ItemName = AddStringControl("ItemName", QuataVik.Core.Resources.Name,
                                       DirectoryConst.FullNameLength, True, False)
        TE_UnitBrief = AddStringControl("UnitBrief", QuataVik.Core.Resources.Unit,
                                        DirectoryConst.UnitBriefLength, True, False)
        CE_Quantity = AddNumericControl("Quantity", QuataVik.Core.Resources.Quantity,
                                        DirectoryConst.ItemQuantityLength, DirectoryConst.ItemQuantityScale, True,
                                        False)
        CE_InitPrice = AddNumericControl("InitPrice", QuataVik.Core.Resources.Price,
                                         DirectoryConst.ItemPriceLength, DirectoryConst.ItemPriceScale, True, False)
        If _useDiscount Then
            CE_DiscountPercent = AddNumericControl("DiscountPercent", QuataVik.Core.Resources.DiscountPercent,
                                                   DirectoryConst.ItemDiscountLength, 2, False, True)
            CE_DiscountPrice = AddNumericControl("DiscountPrice", QuataVik.Core.Resources.DiscountedPrice,
                                                 18, 4, True, False)
        End If
        ' The Summa caption switches to the discounted-sum label when discounts are used, because
        ' the sum is then computed from the discounted price.
        CE_Summa = AddNumericControl("Summa",
                                     If(_useDiscount, QuataVik.Accountant.BusinessObjects.Resources.Resources.DiscountSumm, QuataVik.Core.Resources.Summa),
                                     16, 2, True, False)
        If _VATTypeExists Then
            CEC_VAT = AddBooleanControl("VAT", QuataVik.Core.Resources.OptionsVAT, False)
        End If
        If Not _withBaseDoc Then
            CE_CostPrice = AddNumericControl("CostPrice",
                                     QuataVik.Accountant.BusinessObjects.Resources.Resources.SelfCostWithoutVAT, 18, 4, True, False)
            CE_CostSumma = AddNumericControl("CostSumma",
                                         QuataVik.Accountant.BusinessObjects.Resources.Resources.SelfCostSumWithoutVAT, 16, 2, True, False)
            ' VAT sum is the only cost editor that is not required. UpdateVATSumma fills it only
            ' when MTVAT is set; otherwise it keeps whatever is entered.
            CE_VATSumma = AddNumericControl("VATSumma",
                                         QuataVik.Accountant.BusinessObjects.Resources.Resources.CostVATSumm, 16, 2, False, False)
            DD_CostSyntAcc = AddDropDownControl("CostSyntAcc", QuataVik.Accountant.BusinessObjects.Resources.Resources.CostSyntAcc,
                                                 New Directories.ChartOfAccountsListDataView,
                                                 False, False, False, True)
        End If
        DD_ExpSyntAcc = AddDropDownControl("ExpenseSyntAcc", QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpAcc,
                                             New Directories.ChartOfAccountsListDataView,
                                             False, False, False, True)
        DD_IncSyntAcc = AddDropDownControl("IncomeSyntAcc", QuataVik.Accountant.BusinessObjects.Resources.Resources.EarnAcc,
                                             New Directories.ChartOfAccountsListDataView,
                                             False, False, False, True)

        ' Returns the dialog result only after the user closes the dialog. Fields are filled
        ' later, in WindowActivated.
        Return ShowDialog()
    End Function

    Private Sub MTRetFromCustRowAddEditDialog_WindowActivated(ByVal window As DialogWindow) _
        Handles Me.WindowActivated

        ' Cleared while loading so that setting ItemCode does not reload directory data over the
        ' row's stored values. ItemType's change handler is not gated by this flag, which is why
        ' ItemType is assigned first: its clearing runs before the other values are loaded.
        _editableMode = False

        If _sourceRow IsNot Nothing Then
            With _sourceRow
                ' A source row in New mode is a template: its values are copied in, but the new
                ' row takes the next free id instead of the source's RowID.
                _rowId = If(Mode = DialogWindowMode.NewMode, _maxRowId, .RowID)
                DD_ItemType.Code = .ItemType
                DD_Storage.Code = .Storage
                DD_ItemCode.Code = .ItemCode
                TE_ItemName.Text = .ItemName
                TE_UnitBrief.Text = .UnitBrief
                ' Item type "3" always gets a 4-decimal quantity mask. Other types get 4 decimals
                ' if the unit is fractional and 0 decimals if it is not, so a whole-unit item
                ' cannot be given 2.5.
                If .ItemType = "3" Then
                    CE_Quantity.Mask = 14.GetCurrencyFormat(4)
                Else
                    CE_Quantity.Mask = If(.UnitFraction, 14.GetCurrencyFormat(4), 9.GetCurrencyFormat(0))
                End If
                CE_Quantity.Value = .Quantity
                CE_InitPrice.Value = .InitPrice
                If _useDiscount Then
                    CE_DiscountPercent.Value = .Discount
                    CE_DiscountPrice.Value = .Price
                End If
                CE_Summa.Value = .Summa
                If _VATTypeExists Then
                    CEC_VAT.IsChecked = .VAT
                End If
                If Not _withBaseDoc Then
                    CE_CostPrice.Value = .CostPrice
                    CE_CostSumma.Value = .CostSumma
                    MTVAT = .MTVAT
                    CE_VATSumma.Value = .VATSumma
                    DD_CostSyntAcc.Code = .CostSyntAcc
                End If
                DD_ExpSyntAcc.Code = .ExpenseSyntAcc
                DD_IncSyntAcc.Code = .IncomeSyntAcc

                If Mode = DialogWindowMode.ViewMode Then
                    SetReadOnly()
                ElseIf Mode = DialogWindowMode.EditMode Then
                    ' For a stored, non-draft document only the expense and income accounts stay
                    ' editable. For a row tied to a base document, only item type and code are
                    ' locked.
                    If _storedInDbAndNotDraft Then
                        SetReadOnly()

                        DD_ExpSyntAcc.IsReadOnly = False
                        DD_IncSyntAcc.IsReadOnly = False

                    ElseIf _withBaseDoc Then
                        DD_ItemType.IsReadOnly = True
                        DD_ItemCode.IsReadOnly = True
                    End If
                End If
            End With
        ElseIf Mode = DialogWindowMode.NewMode Then
            _rowId = _maxRowId
            DD_ItemType.Code = 1
        End If

        ' New rows start at Storage; existing rows start at the item code.
        If Mode = DialogWindowMode.NewMode Then
            SetFocus(DD_Storage)
        Else
            SetFocus(DD_ItemCode)
        End If

        ' Re-enabled only after all editors are populated, so later user edits drive the
        ' recalculation handlers.
        _editableMode = True

    End Sub

    ''' <summary>
    ''' Locks every editor that exists. The optional ones are checked against the same flags used in
    ''' Invoke, because they are Nothing otherwise.
    ''' </summary>
    Private Sub SetReadOnly()
        DD_ItemType.IsReadOnly = True
        DD_Storage.IsReadOnly = True
        DD_ItemCode.IsReadOnly = True
        TE_ItemName.IsReadOnly = True
        TE_UnitBrief.IsReadOnly = True
        CE_Quantity.IsReadOnly = True
        CE_InitPrice.IsReadOnly = True

        If _useDiscount Then
            CE_DiscountPercent.IsReadOnly = True
            CE_DiscountPrice.IsReadOnly = True
        End If

        CE_Summa.IsReadOnly = True
        If _VATTypeExists Then
            CEC_VAT.IsReadOnly = True
        End If
        If Not _withBaseDoc Then
            CE_CostPrice.IsReadOnly = True
            CE_CostSumma.IsReadOnly = True
            CE_VATSumma.IsReadOnly = True
            DD_CostSyntAcc.IsReadOnly = True
        End If
        DD_ExpSyntAcc.IsReadOnly = True
        DD_IncSyntAcc.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Any item-type change clears everything except Storage, then switches the item-code source
    ''' and editor states to match the new type. The trailing DoValidate refreshes the validation
    ''' state even when the type is blank.
    ''' </summary>
    Private Sub DD_ItemType_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) _
        Handles DD_ItemType.EditValueChanged

        CleanAllFieldExceptStorage()
        If Not String.IsNullOrWhiteSpace(DD_ItemType.Code) AndAlso DD_ItemType.DoValidate() Then
            ChangeItemCodeColumnAdditonalView()
        End If
        DD_ItemType.DoValidate()
    End Sub

    ''' <summary>
    ''' Replaces the standard drop-down with a modal browser. Type "1" browses materials and other
    ''' types browse asset card folders. The browser opens at the drop-down's position with the
    ''' current code preselected.
    ''' </summary>
    Private Sub DD_ItemCode_ClickDropDown(ByVal sender As Object, ByVal e As DropDownControlEventArgs) _
        Handles DD_ItemCode.ClickDropDown

        Dim browserDataView As IDataView = Nothing
        If DD_ItemType.Code = "1" Then
            browserDataView = New Directories.MaterialsDataView(False, True)
        Else
            browserDataView = New Reports.FACardFoldersDataView("4", True)
        End If

        If browserDataView IsNot Nothing Then

            Dim resultBrowserDlg = New ModalBrowser(browserDataView, False) _
                With {.LookUpValue = DD_ItemCode.Code, .Owner = e.Owner, .Left = e.Left, .Top = e.Top}

            If resultBrowserDlg.Show Then
                ' The chosen row's index is mapped back to a code through the same data view, so
                ' the code comes from the list the browser actually showed.
                DD_ItemCode.Code = browserDataView.ValueMember(resultBrowserDlg.SelectedRowIndex)
            End If

        End If

        ' Cancelling stops the control from opening its own list after the browser has handled the
        ' selection.
        e.Cancel = True

    End Sub

    ''' <summary>
    ''' Unlike EditValueChanged this handler is not gated by _editableMode. For non-material types
    ''' it refreshes only the name and leaves the unit and income account alone.
    ''' </summary>
    Private Sub DD_ItemCode_EditAdditionalValueChanged(ByVal sender As Object) _
        Handles DD_ItemCode.EditAdditionalValueChanged

        If Not String.IsNullOrWhiteSpace(DD_ItemType.Code) AndAlso DD_ItemType.DoValidate() Then
            Try
                If DD_ItemType.Code = "1" Then
                    UpdateMaterialData()
                Else
                    Dim inv = New InvNum(Main.BOS, DD_ItemCode.Code)
                    ' The full caption is preferred; the short caption is used when the full one
                    ' is blank.
                    TE_ItemName.Text = If(String.IsNullOrWhiteSpace(inv.FullCaption), inv.Caption, inv.FullCaption)
                End If
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End If

    End Sub

    Private Sub DD_ItemCode_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) _
        Handles DD_ItemCode.EditValueChanged

        ' A blank or invalid code clears the name and unit even while loading. A valid code
        ' reloads directory data only in editable mode, so opening an existing row keeps its saved
        ' values.
        If Not String.IsNullOrWhiteSpace(DD_ItemCode.Code) AndAlso DD_ItemCode.DoValidate() Then
            If _editableMode Then
                Try
                    If DD_ItemType.Code = "1" Then
                        UpdateMaterialData()
                    Else
                        Dim inv = New InvNum(Main.BOS, DD_ItemCode.Code)

                        TE_ItemName.Text = If(String.IsNullOrWhiteSpace(inv.FullCaption), inv.Caption, inv.FullCaption)
                        ' Non-material items have no unit, and their income account is always
                        ' reset to the parameter default.
                        TE_UnitBrief.Text = String.Empty
                        DD_IncSyntAcc.Code = Main.BOS.Params.ProfitsAccFromFASale
                        DD_IncSyntAcc.DoValidate()
                    End If
                Catch ex As Exception
                    ErrorHandler(ex)
                End Try
            End If
        Else
            TE_ItemName.Text = String.Empty
            TE_UnitBrief.Text = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' Fills name, unit and quantity mask from the material and resets quantity, sum and cost
    ''' values to zero. The price is kept. The material's VAT flag drives both the checkbox and
    ''' MTVAT, and its account becomes the cost account.
    ''' </summary>
    Private Sub UpdateMaterialData()
        Dim mt As Material = New Material(Main.BOS, DD_ItemCode.Code, False)
        If mt IsNot Nothing Then

            With mt
                TE_ItemName.Text = If(String.IsNullOrWhiteSpace(.FullCaption), .Caption, .FullCaption)
                TE_UnitBrief.Text = .UnitBrief
                CE_Quantity.Mask = If(.UnitFraction,
                                      DecimalExtension.GetCurrencyFormat(14, 4),
                                      DecimalExtension.GetCurrencyFormat(9, 0))
                ' Because _editableMode is true here, zeroing the quantity runs the quantity
                ' handler, which also recomputes the sums as zero.
                CE_Quantity.EditValue = Decimal.Zero
                CE_Summa.EditValue = Decimal.Zero
                If Me._VATTypeExists Then
                    Me.CEC_VAT.IsChecked = .VAT
                End If
                If Not Me._withBaseDoc Then
                    Me.CE_CostPrice.EditValue = Decimal.Zero
                    Me.CE_CostSumma.EditValue = Decimal.Zero
                    Me.MTVAT = .VAT
                    Me.CE_VATSumma.EditValue = Decimal.Zero
                    Me.DD_CostSyntAcc.Code = .SyntAcc
                End If
            End With

        End If
    End Sub

    Private Sub CE_Quantity_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles CE_Quantity.EditValueChanged

        ' Sum is the effective price times quantity, rounded to 2 places. The effective price is
        ' the discounted price when discounts are on and the initial price otherwise. For example,
        ' price 170 and quantity 3 give 510.00. Without a base document the cost sum and VAT sum
        ' follow the same quantity.
        If (e.NewValue IsNot Nothing) AndAlso _editableMode Then
            _editableMode = False
            CE_Summa.EditValue = (If(_useDiscount, CE_DiscountPrice.Value, CE_InitPrice.Value) *
                                  CE_Quantity.Value).RoundAs(2)
            CE_Summa.DoValidate()
            If Not _withBaseDoc Then
                CE_CostSumma.EditValue = (Me.CE_CostPrice.Value * CE_Quantity.Value).RoundAs(2)
                CE_CostSumma.DoValidate()
                Me.UpdateVATSumma()
            End If
            _editableMode = True
        End If

    End Sub

    Private Sub CE_InitPrice_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles CE_InitPrice.EditValueChanged

        If (e.NewValue IsNot Nothing) AndAlso _editableMode Then
            _editableMode = False
            ' The discounted price is recomputed from the new initial price and the current
            ' percent. For example, 200 with 15 percent gives 200 - 30 = 170.0000, and the sum
            ' then uses that price.
            If _useDiscount Then
                CE_DiscountPrice.EditValue = (CDec(e.NewValue) - CDec(e.NewValue) * CE_DiscountPercent.Value / 100).
                    RoundAs(4)
                CE_DiscountPrice.DoValidate()
                CE_Summa.EditValue = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
            Else
                CE_Summa.EditValue = (CE_InitPrice.Value * CE_Quantity.Value).RoundAs(2)
            End If
            CE_Summa.DoValidate()
            _editableMode = True
        End If

    End Sub

    Private Sub CE_DiscountPercent_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles CE_DiscountPercent.EditValueChanged

        If (e.NewValue IsNot Nothing) AndAlso _editableMode Then
            _editableMode = False

            ' Allowed percent is -999.99 to 100; negative values raise the price, so -10 on 200
            ' gives 220. Out-of-range input shows a message and restores the old value. The
            ' restore does not re-enter because the guard is already cleared.
            If CDec(e.NewValue) < -999.99D OrElse CDec(e.NewValue) > 100 Then

                QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.ValidatePercent, CStr(-999.99D),
                                              CStr(100D)), CommonConst.ProgramName(), MessageBoxButton.OK,
                                           MessageBoxImage.Error)
                e.Handled = True
                CE_DiscountPercent.EditValue = CDec(e.OldValue)
                CE_DiscountPercent.DoValidate()
            Else
                ' The discounted price is initial price times (1 - percent/100), rounded to 4
                ' places, and the sum is that price times quantity, rounded to 2.
                CE_DiscountPrice.EditValue = (CE_InitPrice.Value - CE_InitPrice.Value * CDec(e.NewValue) / 100).
                    RoundAs(4)
                CE_DiscountPrice.DoValidate()
                CE_Summa.EditValue = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
                CE_Summa.DoValidate()
            End If

            _editableMode = True
        End If

    End Sub

    Private Sub CE_DiscountPrice_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles CE_DiscountPrice.EditValueChanged

        If (e.NewValue IsNot Nothing) AndAlso _editableMode Then
            _editableMode = False
            ' With no initial price, the initial price is derived backwards as discounted price *
            ' 100 / (100 - percent). For example, 80 at 20 percent gives 100.0000. A percent of
            ' exactly 100 is first reset to 0 so the divisor cannot be zero.
            If CE_InitPrice.Value = 0 Then
                If CE_DiscountPercent.Value = 100 Then CE_DiscountPercent.EditValue = 0D
                CE_InitPrice.EditValue = (CDec(e.NewValue) * 100 / (100 - CE_DiscountPercent.Value)).RoundAs(4)
                CE_InitPrice.DoValidate()
            Else
                ' Otherwise the percent is derived instead: 100 * (initial - discounted) /
                ' initial, rounded to 2. For example, 200 and 150 give 25.00. A result outside
                ' -999.99..100, such as 2500 against 200 giving -1150, restores the previous
                ' discounted price.
                Dim disc = (100 * (CE_InitPrice.Value - CDec(e.NewValue)) / CE_InitPrice.Value).RoundAs(2)
                If disc < -999.99D OrElse disc > 100 Then
                    CE_DiscountPrice.EditValue = CDec(e.OldValue)
                    CE_DiscountPrice.DoValidate()
                Else
                    CE_DiscountPercent.EditValue = disc
                    CE_DiscountPercent.DoValidate()
                End If


                CE_DiscountPercent.DoValidate()
            End If
            ' The sum is recomputed in every branch from whatever discounted price is now in the
            ' editor.
            CE_Summa.EditValue = (CE_DiscountPrice.Value * CE_Quantity.Value).RoundAs(2)
            CE_Summa.DoValidate()
            _editableMode = True
        End If

    End Sub

    Private Sub CE_Summa_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles CE_Summa.EditValueChanged

        ' Backward calculation from a typed sum needs a positive quantity to divide by. With
        ' quantity 0 the typed sum is kept and no price is changed.
        If (e.NewValue IsNot Nothing) AndAlso _editableMode AndAlso (CE_Quantity.Value > 0) Then
            _editableMode = False
            If _useDiscount Then
                ' The discounted price becomes sum / quantity (for example 100 / 4 = 25.0000).
                ' Then either the initial price is derived from the percent, as in the
                ' discounted-price handler, or the percent is derived from the existing initial
                ' price.
                CE_DiscountPrice.EditValue = (CDec(e.NewValue) / CE_Quantity.Value).RoundAs(4)
                CE_DiscountPrice.DoValidate()
                If CE_InitPrice.Value = 0 Then
                    If CE_DiscountPercent.Value = 100 Then CE_DiscountPercent.EditValue = 0D
                    CE_InitPrice.EditValue = (CE_DiscountPrice.Value * 100 /
                                              (100 - CE_DiscountPercent.Value)).RoundAs(4)
                    CE_InitPrice.DoValidate()
                Else
                    CE_DiscountPercent.EditValue = (100 * (CE_InitPrice.Value - CE_DiscountPrice.Value) /
                                                    CE_InitPrice.Value).RoundAs(2)
                    CE_DiscountPercent.DoValidate()
                End If
            Else
                ' Without discounts the typed sum fixes the initial price directly as sum /
                ' quantity, rounded to 4 places.
                CE_InitPrice.EditValue = (CDec(e.NewValue) / CE_Quantity.Value).RoundAs(4)
                CE_InitPrice.DoValidate()
            End If
            _editableMode = True
        End If

    End Sub

    Private Sub CE_CostPrice_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles CE_CostPrice.EditValueChanged
        If (e.NewValue IsNot Nothing) AndAlso _editableMode Then
            _editableMode = False
            ' Cost sum is cost price times quantity, rounded to 2; for example, 12.5 × 3 = 37.50.
            ' The VAT sum then follows the new cost sum.
            CE_CostSumma.EditValue = (Me.CE_CostPrice.Value * Me.CE_Quantity.Value).RoundAs(2)
            CE_CostSumma.DoValidate()
            Me.UpdateVATSumma()
            _editableMode = True
        End If
    End Sub

    Private Sub CE_CostSumma_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) _
        Handles CE_CostSumma.EditValueChanged

        ' Like the sales sum, a typed cost sum is turned back into a unit cost only when quantity
        ' is positive.
        If (e.NewValue IsNot Nothing) AndAlso _editableMode AndAlso (Me.CE_Quantity.Value > 0) Then
            _editableMode = False
            Me.CE_CostPrice.EditValue = (Me.CE_CostSumma.Value / CE_Quantity.Value). _
                RoundAs(4)
            Me.CE_CostPrice.DoValidate()

            Me.UpdateVATSumma()
            _editableMode = True
        End If

    End Sub

    ''' <summary>
    ''' Only when MTVAT is set, VAT sum = cost sum × rate / 100, rounded to 2. For example, 37.50 at
    ''' a rate of 20 gives 7.50. When MTVAT is clear, the VAT sum editor is left unchanged.
    ''' </summary>
    Private Sub UpdateVATSumma()
        If Me.MTVAT Then
            Me.CE_VATSumma.EditValue = (Me.CE_CostSumma.Value * _constVAT / 100).RoundAs(2)
            Me.CE_VATSumma.DoValidate()
        End If
    End Sub

    Private Sub MTRetFromCustRowAddEditDialog_WindowValidation(window As DialogWindow,
                                                               args As DialogWindowValidationArgs) _
        Handles Me.WindowValidation

        Try
            ' An invalid item type or a negative initial price moves focus to that editor and
            ' returns before any row is built or changed.
            If Not Me.DD_ItemType.DoValidate() Then
                DD_ItemType.InnerCodeEdit.Focus()
                Return
            End If

            If CE_InitPrice.Value < 0 Then
                SetFocus(CE_InitPrice)
                Return
            End If

            Dim mtReturnFromCustomerRow As MTInvoiceSpecificationRow
            If Mode = DialogWindowMode.NewMode Then
                ' In Add mode the new row is appended to the list only after its fields are
                ' filled, so it is the last item of the list below.
                mtReturnFromCustomerRow = New MTInvoiceSpecificationRow(_doc)
            Else
                ' Edit mode writes straight into the caller's source row object and appends
                ' nothing to the list.
                mtReturnFromCustomerRow = _sourceRow
            End If

            ' Created up front but used only in New mode, to tell the grid which list index was
            ' appended.
            Dim addRowParams As New DocumentGridAddingRowEventArgs(_mtRetFromCustGrid)

            With mtReturnFromCustomerRow

                .ItemType = DD_ItemType.Code
                .Storage = DD_Storage.Code
                .ItemCode = DD_ItemCode.Code

                ' Type "1" rows take their ids and unit fraction from the material; other types
                ' take their id from the inventory-number lookup and are never fractional. ItemID
                ' mirrors whichever id applies.
                If .ItemType = "1" Then
                    Dim mtMaterial As Material = New Material(Main.BOS, DD_ItemCode.Code, False)
                    .MTID = mtMaterial.MTID
                    .ItemID = .MTID
                    .MTCode = .ItemCode
                    .UnitFraction = mtMaterial.UnitFraction
                Else
                    Dim inv =
                           New InvNum(Main.BOS,
                                      DD_ItemCode.Code)
                    .InvNumID = inv.InvNumID
                    .ItemID = .InvNumID
                    .InvNumCode = .ItemCode
                    .UnitFraction = False
                End If

                .ItemName = TE_ItemName.Text
                .UnitBrief = TE_UnitBrief.Text
                .Quantity = CE_Quantity.Value
                .InitPrice = CE_InitPrice.Value
                If _useDiscount Then
                    .Discount = CE_DiscountPercent.Value
                    .Price = CE_DiscountPrice.Value
                Else
                    ' Without discounts the stored price equals the initial price, and the stored
                    ' discount is left as it was.
                    .Price = .InitPrice
                End If

                .Summa = CE_Summa.Value
                ' Cost and VAT fields are written only without a base document, and VAT only when
                ' the checkbox exists. In Edit mode the row otherwise keeps its earlier values for
                ' these fields.
                If Not Me._withBaseDoc Then
                    .CostPrice = CE_CostPrice.Value
                    .CostSumma = CE_CostSumma.Value
                    .MTVAT = Me.MTVAT
                    .VATSumma = CE_VATSumma.Value
                    .CostSyntAcc = DD_CostSyntAcc.Code
                End If
                If Me._VATTypeExists Then
                    .VAT = CEC_VAT.IsChecked.Value
                End If
                .ExpenseSyntAcc = DD_ExpSyntAcc.Code
                .IncomeSyntAcc = DD_IncSyntAcc.Code

                ' The row takes the reserved id before the counter advances, so the next row after
                ' Next gets the following id. The grid is told the appended row's index, which is
                ' Count - 1 once the row has been added.
                If Mode = DialogWindowMode.NewMode Then
                    .RowID = _rowId
                    _maxRowId += 1
                    AddedRows += 1
                    _mtRetFromCustList.Add(mtReturnFromCustomerRow)
                    addRowParams.rowNumber = _mtRetFromCustList.Count - 1
                    _mtRetFromCustGrid.InnerAddRow(addRowParams)
                End If
            End With

            ' Totals are refreshed and pending grid edits are committed in both modes, so in-place
            ' edits to the source row also show up in the grid's totals.
            _mtRetFromCustGrid.Grid.UpdateTotalSummary()
            _mtRetFromCustGrid.View.CommitEditing()

        Catch ex As System.Exception
            ' Any failure while building or adding the row marks the dialog invalid. In New mode
            ' focus then goes to the item code.
            ErrorHandler(ex)
            args.isValid = False
            If Mode = DialogWindowMode.NewMode Then
                args.SetFocusWhenInvalidSave = DD_ItemCode
            End If
        End Try

    End Sub

    Private Sub MTRetFromCustRowAddEditDialog_NextPressed(window As DialogWindow) _
        Handles Me.NextPressed

        ' Clearing with the guard off stops the zeroed editors from recalculating each other.
        _editableMode = False

        ' Passing False keeps the item code, name, unit and MTVAT, so only quantities, prices,
        ' sums and costs are reset for the next row. The next row reuses the newly advanced id.
        CleanAllFieldExceptStorage(False)
        _rowId = _maxRowId

        SetFocus(DD_ItemCode)

        _editableMode = True

    End Sub

#Region "Implementation"
    ''' <summary>
    ''' Switches the item-code source and editor states to match the item type. Type "1" uses
    ''' materials: name and unit come from the directory, storage and the cost editors are required,
    ''' and account defaults are filled in. Other types use asset card folders: name and unit are
    ''' typed by hand, and storage, cost editors and expense account are disabled.
    ''' </summary>
    Private Sub ChangeItemCodeColumnAdditonalView()
        If DD_ItemType.Code = "1" Then
            DD_ItemCode.DataView = New Directories.MaterialsDataView(False, True)
            TE_ItemName.IsReadOnly = True
            ' Name and unit are read-only either way. They are shown enabled only in View mode,
            ' where everything is locked anyway.
            TE_ItemName.IsEnabled = (Mode = DialogWindowMode.ViewMode)
            TE_UnitBrief.IsReadOnly = True
            TE_UnitBrief.IsEnabled = (Mode = DialogWindowMode.ViewMode)
            TE_UnitBrief.IsRequired = True
            DD_Storage.IsReadOnly = False
            DD_Storage.IsEnabled = True
            DD_Storage.IsRequired = True
            If String.IsNullOrWhiteSpace(DD_Storage.Code) Then DD_Storage.Code = _storage
            If Not _withBaseDoc Then
                CE_CostPrice.IsReadOnly = False
                CE_CostPrice.IsEnabled = True
                CE_CostPrice.IsRequired = True
                CE_CostSumma.IsReadOnly = False
                CE_CostSumma.IsEnabled = True
                CE_CostSumma.IsRequired = True
                CE_VATSumma.IsReadOnly = False
                CE_VATSumma.IsEnabled = True
                DD_CostSyntAcc.IsReadOnly = False
                DD_CostSyntAcc.IsEnabled = True
                DD_CostSyntAcc.IsRequired = True
            End If

            DD_ExpSyntAcc.IsReadOnly = False
            DD_ExpSyntAcc.IsEnabled = True
            ' The expense account is defaulted only when empty, while the income account is always
            ' overwritten with the return default.
            If String.IsNullOrWhiteSpace(DD_ExpSyntAcc.Code) Then DD_ExpSyntAcc.Code = Main.BOS.Params.MTSaleExpenseAcc
            DD_IncSyntAcc.Code = Main.BOS.Params.ReturnFromCustomerIncAcc

        Else
            DD_ItemCode.DataView = New Reports.FACardFoldersDataView("4", True)
            ' Non-material quantities always allow 4 decimals, matching the mask used for item
            ' type "3" in WindowActivated.
            CE_Quantity.Mask = DecimalExtension.GetCurrencyFormat(14, 4)
            TE_ItemName.IsReadOnly = False
            TE_ItemName.IsEnabled = True
            TE_UnitBrief.IsReadOnly = False
            TE_UnitBrief.IsEnabled = True
            TE_UnitBrief.IsRequired = False
            DD_Storage.IsReadOnly = True
            DD_Storage.IsEnabled = False
            DD_Storage.IsRequired = False
            If Not _withBaseDoc Then
                CE_CostPrice.IsReadOnly = True
                CE_CostPrice.IsEnabled = False
                CE_CostPrice.IsRequired = False
                CE_CostSumma.IsReadOnly = True
                CE_CostSumma.IsEnabled = False
                CE_CostSumma.IsRequired = False
                CE_VATSumma.IsReadOnly = True
                CE_VATSumma.IsEnabled = False
                DD_CostSyntAcc.IsReadOnly = True
                DD_CostSyntAcc.IsEnabled = False
                DD_CostSyntAcc.IsRequired = False
            End If

            DD_ExpSyntAcc.IsReadOnly = True
            DD_ExpSyntAcc.IsEnabled = False
        End If

        ' The IsRequired flags changed above, so these editors are revalidated to update their
        ' validation state.
        DD_Storage.DoValidate()
        TE_UnitBrief.DoValidate()
        If Not Me._withBaseDoc Then
            Me.CE_CostPrice.DoValidate()
            Me.CE_CostSumma.DoValidate()
            Me.DD_CostSyntAcc.DoValidate()
        End If
    End Sub

    ''' <summary>
    ''' Resets the row values after an item-type change or Next. The storage and the item type are
    ''' always kept; the item code, name, unit and MTVAT are kept only when cleanItemCodeField is
    ''' False.
    ''' </summary>
    Private Sub CleanAllFieldExceptStorage(Optional ByVal cleanItemCodeField As Boolean = True)

        If cleanItemCodeField Then
            DD_ItemCode.Code = String.Empty
            TE_ItemName.Text = String.Empty
            TE_UnitBrief.Text = String.Empty
            MTVAT = False
        End If

        CE_Quantity.EditValue = Decimal.Zero
        CE_InitPrice.EditValue = Decimal.Zero

        If _useDiscount Then
            CE_DiscountPercent.EditValue = Decimal.Zero
            CE_DiscountPrice.EditValue = Decimal.Zero
        End If
        CE_Summa.EditValue = Decimal.Zero

        If Not _withBaseDoc Then
            CE_CostPrice.EditValue = Decimal.Zero
            CE_CostSumma.EditValue = Decimal.Zero
            CE_VATSumma.EditValue = Decimal.Zero
            DD_CostSyntAcc.Code = String.Empty
        End If

        ' Accounts follow the current type. Type "1" fills only blank accounts with defaults, so
        ' user choices survive Next. Other types clear the expense account and always reset the
        ' income account.
        If DD_ItemType.Code = "1" Then
            If String.IsNullOrWhiteSpace(DD_ExpSyntAcc.Code) Then
                DD_ExpSyntAcc.Code = Main.BOS.Params.MTSaleExpenseAcc
            End If
            If String.IsNullOrWhiteSpace(DD_IncSyntAcc.Code) Then
                DD_IncSyntAcc.Code = Main.BOS.Params.ReturnFromCustomerIncAcc
            End If
        Else
            DD_ExpSyntAcc.Code = String.Empty
            DD_IncSyntAcc.Code = Main.BOS.Params.ProfitsAccFromFASale
        End If

    End Sub

#End Region

End Class

' Fills and controls a dialog that edits one item row and the stock parties (batches) the row is
' drawn from. The row comes either from an invoice source row or from a material-move source row.
' The loaders copy the stored row into the editors and return the item type and party method to
' the caller. SetReadOnly and the item-type handler then decide which editors stay editable. Edits
' in the parties grid feed their quantity total back into the quantity editor. The window size and
' state are saved to the current user's registry on close and restored on load.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core.UI


Partial Public Class MTQWSelectPartyWindow
    Inherits DevExpress.Xpf.Core.DXWindow
#Region "Private Const"
    ''' <summary>
    ''' Fallback size, in the units SizeCalculator scales from. It is passed to RestoreWindowSize
    ''' and also used directly when no saved settings can be read.
    ''' </summary>
    Private Const DefaultWidth As Double = 920.0
    Private Const DefaultHeight As Double = 530.0


#Region "Create Field"

#End Region
#End Region

#Region "Controls"
#End Region

#Region "Variables"
#End Region


#Region "Load"
    ''' <summary>
    ''' Copies mMTInvoiceSourceRow into the editors. ItemType and PartyMethod are ByRef outputs for
    ''' the caller. A new row takes mMaxRowId as its id; an existing row keeps its own id, and its
    ''' current item code is remembered in mOldItemCode.
    ''' </summary>
    Private Sub InnerLoadForInvoice(ByRef ItemType As String, ByRef PartyMethod As String)
        With mMTInvoiceSourceRow
            If mMode = DialogWindowMode.NewMode Then
                mRowID = mMaxRowId
            Else
                mRowID = .RowID
                mOldItemCode = .ItemCode
            End If

            DD_ItemType.Code = .ItemType

            DD_Storage.Code = .Storage

            DD_ItemCode.Code = .ItemCode
            TE_ItemName.Text = .ItemName
            TE_Unit.Text = .UnitBrief
            CE_Quantity.Value = .Quantity


            ' Fixed-asset rows skip the fractional check and the mask here; their mask is set to
            ' (14,4) when the type's lookup is chosen.
            If DD_ItemType.Code <> CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
                ' Applies only while the row is editable and not already stored as a non-draft,
                ' and only when the unit forbids fractions. Fix truncates toward zero, so 2.7
                ' becomes 2 and -2.7 becomes -2, and the user is told which item was affected.
                If mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not .UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value) Then 'AC-3278
                    Core.UI.MessageBox.Show(String.Format(If(DD_ItemType.Code = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials), BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, BusinessObjects.Resources.Resources.ServiceQntUnitHavntFractionalPart), .ItemCode), BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                    CE_Quantity.Value = Fix(CE_Quantity.Value)
                End If
                ' Units with fractions get a 14-digit mask with 4 decimals; other units get 9
                ' digits with no decimals, so the truncated value fits the mask.
                CE_Quantity.Mask = Core.DecimalExtension.GetCurrencyFormat(CShort(If(.UnitFraction, 14, 9)), CShort(If(.UnitFraction, 4, 0)))
            End If

            CE_InitPrice.Value = .InitPrice
            ' The discount editors are only filled when discounts are in use; otherwise they keep
            ' whatever they held.
            If mIsUseDiscount Then
                CE_DiscountPercent.Value = .Discount
                CE_DiscountPrice.Value = .Price
            End If
            CE_Summa.Value = .Summa
            ItemType = DD_ItemType.Code
            PartyMethod = .PartyMethod
            ' A new materials row never starts with an explicitly chosen party; it is switched to
            ' automatic selection, and only the returned value changes, not the source row.
            If mMode = DialogWindowMode.NewMode AndAlso ItemType = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) AndAlso PartyMethod = Core.Resources.PartySelected Then
                PartyMethod = Core.Resources.AutoSelection
            End If
            If mIsEnableVAT Then CHK_VAT.IsChecked = .VAT

            DD_ExpSyntAcc.Code = .ExpenseSyntAcc
            DD_IncSyntAcc.Code = .IncomeSyntAcc
            ExpMethod = .ExpenseMethod
        End With
    End Sub

    ''' <summary>
    ''' Does the same as the invoice loader for a material-move row. There is no item type here, so
    ''' the fractional-quantity check and the mask always apply.
    ''' </summary>
    Private Sub InnerLoadForMTMove(ByRef PartyMethod As String)
        With mMTMoveSourceRow
            If mMode = DialogWindowMode.NewMode Then
                mRowID = mMaxRowId
            Else
                mRowID = .RowID
                mOldItemCode = .MTCode
            End If

            DD_ItemCode.Code = .MTCode
            TE_ItemName.Text = .MTName
            TE_Unit.Text = .UnitBrief
            CE_Quantity.Value = .Quantity
            If mMode <> DialogWindowMode.ViewMode AndAlso Not IsStoreInDbAndAlsoNotIsDraft AndAlso Not .UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value) Then 'AC-3278
                Core.UI.MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTQntUnitHavntFractionalPart, .MTCode), BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
                CE_Quantity.Value = Fix(CE_Quantity.Value)
            End If
            CE_Quantity.Mask = Core.DecimalExtension.GetCurrencyFormat(CShort(If(.UnitFraction, 14, 9)), CShort(If(.UnitFraction, 4, 0)))

            DD_IncSyntAcc.Code = .IncomeSyntAcc
            PartyMethod = .PartyMethod
            ' As for invoices, a new row with an explicitly chosen party is switched to automatic
            ' selection, but here without checking the item type.
            If mMode = DialogWindowMode.NewMode AndAlso PartyMethod = Core.Resources.PartySelected Then
                PartyMethod = Core.Resources.AutoSelection
            End If
            ExpMethod = .ExpenseMethod
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Locks the editors that identify the row and its quantity, the party checkbox and the parties
    ''' grid. Which price, VAT and account editors are locked depends on the document type and the
    ''' mode.
    ''' </summary>
    Private Sub SetReadOnly()
        If IsDocTypeInvoiceOrRetail OrElse mDocType = BusinessObjects.DocumentType.MTComplectationDoc Then
            DD_ItemType.IsReadOnly = True
            DD_Storage.IsReadOnly = True
        End If

        DD_ItemCode.IsReadOnly = True
        TE_ItemName.IsReadOnly = True
        TE_Unit.IsReadOnly = True
        CE_Quantity.IsReadOnly = True

        If IsDocTypeInvoiceOrRetail Then
            CE_InitPrice.IsReadOnly = True
            If mIsUseDiscount Then
                CE_DiscountPercent.IsReadOnly = True
                CE_DiscountPrice.IsReadOnly = True
            End If
            CE_Summa.IsReadOnly = True

        End If
        If IsDocTypeInvoiceOrRetail OrElse IsDocTypeMtRetToSup Then
            If mIsEnableVAT Then
                CHK_VAT.IsReadOnly = True
            End If
        End If

        If IsDocTypeInvoiceOrRetail OrElse mDocType = BusinessObjects.DocumentType.MTMoveDoc Then
            If IsDocTypeInvoiceOrRetail AndAlso DD_ItemType.Code <> CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                ' For non-material invoice or retail rows, the expense account is also locked once
                ' the document is stored and is not a draft; in every other case only view mode
                ' locks it.
                DD_ExpSyntAcc.IsReadOnly = mMode = DialogWindowMode.ViewMode OrElse IsStoreInDbAndAlsoNotIsDraft
            Else
                DD_ExpSyntAcc.IsReadOnly = mMode = DialogWindowMode.ViewMode
            End If
        End If

        If IsDocTypeInvoiceOrRetail OrElse mDocType = BusinessObjects.DocumentType.MTMoveDoc Then
            DD_IncSyntAcc.IsReadOnly = mMode = DialogWindowMode.ViewMode
        End If
        ' For complectation documents this overrides the earlier income-account setting: the
        ' account is locked for materials rows or in view mode, and the sum is always locked.
        If mDocType = BusinessObjects.DocumentType.MTComplectationDoc Then
            DD_IncSyntAcc.IsReadOnly = DD_ItemType.Code = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) OrElse mMode = DialogWindowMode.ViewMode
            CE_Summa.IsReadOnly = True
        End If

        CHK_Party.IsReadOnly = True
        LI_CHK_Party.IsReadOnly = True

        ' Passing True also hides the available-quantity column.
        SetPartiesGridReadOnly(True)
    End Sub


    ''' <summary>
    ''' Creates a left-aligned layout item with the given caption. It goes into the given group, or
    ''' into the root LayoutControl when none is given, and is returned so the caller can set its
    ''' content.
    ''' </summary>
    Private Function AddLayoutItem(ByVal Caption As String, Optional ByVal container As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing) As Core.UI.LayoutItemWithRequired
        Dim retValue As New Core.UI.LayoutItemWithRequired
        retValue.Label = Caption
        If container Is Nothing Then
            LayoutControl.Children.Add(retValue)
        Else
            container.Children.Add(retValue)
        End If
        retValue.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        Return retValue
    End Function

    ''' <summary>
    ''' Creates a layout group with the given view and orientation. The header is set only when it
    ''' is not blank, and the group is added to the given container or to the root LayoutControl.
    ''' </summary>
    Private Function AddLayoutGroup(ByVal container As DevExpress.Xpf.LayoutControl.LayoutGroup, Optional ByVal view As DevExpress.Xpf.LayoutControl.LayoutGroupView = Nothing, Optional ByVal Orientation As System.Windows.Controls.Orientation = System.Windows.Controls.Orientation.Horizontal, Optional ByVal Header As String = "") As DevExpress.Xpf.LayoutControl.LayoutGroup
        Dim retValue As New DevExpress.Xpf.LayoutControl.LayoutGroup
        retValue.View = view
        retValue.Orientation = Orientation
        If Not String.IsNullOrWhiteSpace(Header) Then retValue.Header = Header
        If container Is Nothing Then
            LayoutControl.Children.Add(retValue)
        Else
            container.Children.Add(retValue)
        End If
        Return retValue
    End Function

#Region "Party Table Events"
    ''' <summary>
    ''' Finds the list entry behind the edited grid row by matching row handles, scanning from the
    ''' last index down. A value above the party's available Qty, or below zero, resets ExpQty to
    ''' the full Qty: with Qty 10, entering 12 or -1 gives 10.
    ''' </summary>
    Private Sub PartiesTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles PartiesTableView.CellValueChanged
        If e.Column Is ExpQuantityCol Then
            For i As Integer = MTCodeSelectedPartiesList.Count - 1 To 0 Step -1
                Dim RowHandle As Integer = PartiesGrid.Grid.GetRowHandleByListIndex(i)
                If RowHandle = e.RowHandle Then
                    If CDec(e.Value) > MTCodeSelectedPartiesList(i).Qty OrElse CDec(e.Value) < 0 Then MTCodeSelectedPartiesList(i).ExpQty = MTCodeSelectedPartiesList(i).Qty
                    PartiesGrid.Grid.RefreshRow(RowHandle)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refreshing first makes the total summary of the quantity column up to date before it is
    ''' copied into the quantity editor. The flag is True only for the duration of that assignment,
    ''' so anything reacting to the quantity change sees that the grid caused it.
    ''' </summary>
    Private Sub PartiesTableView_RowUpdated(sender As Object, e As DevExpress.Xpf.Grid.RowEventArgs) Handles PartiesTableView.RowUpdated
        PartiesGrid.Grid.RefreshData()
        IsChangedQuantityFromGrid = True
        CE_Quantity.EditValue = CDec(Me.ExpQuantityCol.TotalSummaries.Item(0).Value)
        IsChangedQuantityFromGrid = False
    End Sub

    ''' <summary>
    ''' Setting DialogResult to False closes the dialog as cancelled.
    ''' </summary>
    Private Sub PartiesGrid_EscapePressed(ByVal sender As Object, ByVal e As System.EventArgs) Handles PartiesGrid.EscapePressed
        Me.DialogResult = False
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' Enter in the grid commits the pending cell edit, so RowUpdated recomputes the total
    ''' quantity.
    ''' </summary>
    Private Sub OnGridControlEnterPressed(ByVal sender As Object, ByVal e As EventArgs)
        PartiesTableView.CommitEditing()
    End Sub
#End Region

    ''' <summary>
    ''' Reads the size and state from the per-user subkey for this window. State "0" means
    ''' maximized; any other value, including the default "1" used when the value is absent, means
    ''' normal. If the key is missing or reading throws, the scaled default size is used.
    ''' </summary>
    Private Sub RestoreSettings()
        Dim FindDefault As Boolean = False
        Try
            Dim RegistryKeys As Microsoft.Win32.RegistryKey
            RegistryKeys = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(QuataVik.Core.SettingsHelper.RegistryKey + "\" + "MTQWSelectPartyWindow", False)

            If RegistryKeys Is Nothing Then
                FindDefault = True
            Else
                Core.UI.Settings.RestoreWindowSize(Me, RegistryKeys, DefaultWidth, DefaultHeight)

                If RegistryKeys.GetValue("State", "1").ToString() = "0" Then
                    WindowState = System.Windows.WindowState.Maximized
                Else
                    WindowState = System.Windows.WindowState.Normal
                End If
                RegistryKeys.Close()
            End If
        Catch ex As Exception
            FindDefault = True
        End Try

        If FindDefault Then
            Me.Width = Core.UI.SizeCalculator.Width(DefaultWidth)
            Me.Height = Core.UI.SizeCalculator.Height(DefaultHeight)
        End If
    End Sub

    ''' <summary>
    ''' CreateSubKey opens the key or creates it. Width and height are written only in the normal
    ''' state, so a maximized close keeps the last normal size. A minimized window writes nothing,
    ''' and any error is swallowed so closing is never blocked.
    ''' </summary>
    Private Sub StoreSettings()
        Try
            Dim RegistryKeys As Microsoft.Win32.RegistryKey
            RegistryKeys = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(QuataVik.Core.SettingsHelper.RegistryKey + "\" + "MTQWSelectPartyWindow")

            If Not RegistryKeys Is Nothing Then
                If WindowState = System.Windows.WindowState.Normal Then
                    RegistryKeys.SetValue("Width", Me.Width.ToString)
                    RegistryKeys.SetValue("Height", Me.Height.ToString)
                    RegistryKeys.SetValue("State", "1")
                ElseIf WindowState = System.Windows.WindowState.Maximized Then
                    RegistryKeys.SetValue("State", "0")
                End If
                RegistryKeys.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

#Region "Events"
    Private Sub MTQWSelectPartyWindow_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Settings are saved only when an earlier handler has not cancelled the close.
        If Not e.Cancel Then StoreSettings()
    End Sub

    ''' <summary>
    ''' Restores the size, then focuses the item code. Because AndAlso binds tighter than OrElse,
    ''' focus moves to an empty storage field for materials rows on invoice or retail documents, or
    ''' for any return-to-supplier document.
    ''' </summary>
    Private Sub MTQWSelectPartyWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        RestoreSettings()
        DD_ItemCode.InnerCodeEdit.Focus()
        If IsDocTypeInvoiceOrRetail AndAlso DD_ItemType.Code = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) OrElse IsDocTypeMtRetToSup Then
            If String.IsNullOrWhiteSpace(DD_Storage.Code) Then DD_Storage.InnerCodeEdit.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Committing on every change raises CellValueChanged and RowUpdated at once, so the clamp and
    ''' the quantity total follow typing without leaving the cell.
    ''' </summary>
    Private Sub PartiesTableView_CellValueChanging(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles PartiesTableView.CellValueChanging
        PartiesTableView.CommitEditing()
    End Sub

    ''' <summary>
    ''' Modifiers must equal Control exactly, so Ctrl+Shift combinations are ignored. Ctrl+F4 closes
    ''' the window. Ctrl+Enter accepts in view mode, acts as OK in edit mode and as Next in new
    ''' mode. Errors go to the shared error handler.
    ''' </summary>
    Private Sub MTQWSelectPartyWindow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        Try
            If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                e.Handled = True
                Me.Close()
                Exit Sub
            ElseIf e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                e.Handled = True
                If mMode = DialogWindowMode.ViewMode Then
                    Me.DialogResult = True
                ElseIf mMode = DialogWindowMode.EditMode Then
                    OkButton_Click(sender, e)
                ElseIf mMode = DialogWindowMode.NewMode Then
                    NextButton_Click(sender, e)
                End If
            End If
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Parties are cleared using the previous type value before the fields are reset. The lookup
    ''' for the item code is switched only for a non-blank, valid type, and the type is validated
    ''' again afterwards to refresh its error state.
    ''' </summary>
    Private Sub DD_ItemType_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_ItemType.EditValueChanged
        CleanSelectedPartiesList(CStr(e.OldValue))
        CleanAllFieldExceptStorage(True)

        If Not String.IsNullOrWhiteSpace(DD_ItemType.Code) AndAlso DD_ItemType.DoValidate() Then
            ChangeItemCodeColumnAdditonalView(DD_ItemType.Code)
        End If

        DD_ItemType.DoValidate()
    End Sub

    ''' <summary>
    ''' Chooses the item-code lookup for the type, then sets which fields are editable, required or
    ''' defaulted for that type.
    ''' </summary>
    Private Sub ChangeItemCodeColumnAdditonalView(ByVal TypeValue As String)
        If TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
            DD_ItemCode.DataView = New Directories.MaterialsDataView(False, True, False)

        ElseIf TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services) Then

            DD_ItemCode.DataView = New Directories.ServicesDataView(True, IsDocTypeInvoiceOrRetail)

        ElseIf TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
            DD_ItemCode.DataView = New Reports.FACardFoldersDataView("4", True)
            CE_Quantity.Mask = Core.DecimalExtension.GetCurrencyFormat(14, 4)
        End If

        ' On invoice or retail documents, fixed-asset rows take a free-text name and an optional
        ' unit. Materials lock the name, services leave it editable, and both lock and require the
        ' unit. The locked editors are enabled only in view mode.
        If IsDocTypeInvoiceOrRetail Then
            If TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
                TE_ItemName.Text = ""
                TE_ItemName.IsReadOnly = False
                TE_ItemName.IsEnabled = True
                TE_Unit.Text = ""
                TE_Unit.IsReadOnly = False
                TE_Unit.IsRequired = False
                TE_Unit.IsEnabled = True

            Else
                If TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    TE_ItemName.IsReadOnly = True
                    TE_ItemName.IsEnabled = mMode = DialogWindowMode.ViewMode
                Else
                    TE_ItemName.IsReadOnly = False
                    TE_ItemName.IsEnabled = True
                End If
                TE_Unit.IsReadOnly = True
                TE_Unit.IsRequired = True
                TE_Unit.IsEnabled = mMode = DialogWindowMode.ViewMode
            End If
            TE_Unit.DoValidate()
        End If

        ' Materials rows require a storage. In complectation documents their income account and
        ' sum are cleared and disabled; in other documents the storage and expense account become
        ' editable, and a blank expense account is filled from the program parameters.
        If TypeValue = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
            DD_Storage.IsRequired = True
            If mDocType = BusinessObjects.DocumentType.MTComplectationDoc Then
                DD_IncSyntAcc.Code = ""
                DD_IncSyntAcc.IsReadOnly = True
                DD_IncSyntAcc.IsEnabled = False
                CE_Summa.Value = 0
                CE_Summa.IsReadOnly = True
                CE_Summa.IsEnabled = False
            Else
                DD_Storage.IsReadOnly = False
                DD_Storage.IsEnabled = True
                DD_ExpSyntAcc.IsReadOnly = False
                DD_ExpSyntAcc.IsEnabled = True

                If String.IsNullOrWhiteSpace(DD_ExpSyntAcc.Code) Then
                    DD_ExpSyntAcc.Code = Main.BOS.Params.MTSaleExpenseAcc
                End If
            End If

            ' A blank income account is defaulted from the sales account for invoices and from the
            ' retail sales account for retail documents.
            If IsDocTypeInvoiceOrRetail AndAlso String.IsNullOrWhiteSpace(DD_IncSyntAcc.Code) Then DD_IncSyntAcc.Code = If(IsDocTypeInvoice, Main.BOS.Params.MTSaleIncomeAcc, Main.BOS.Params.MTRetailSaleIncomeAcc)

            ' A blank storage is filled with the window's storage.
            If String.IsNullOrWhiteSpace(DD_Storage.Code) Then DD_Storage.Code = mStorage

            CHK_Party.IsReadOnly = False
            CHK_Party.IsEnabled = True
            PartiesGrid.IsReadOnly = False
        Else
            DD_Storage.Code = ""
            DD_Storage.IsReadOnly = True
            DD_Storage.IsEnabled = False
            DD_Storage.IsRequired = False
            If mDocType = BusinessObjects.DocumentType.MTComplectationDoc Then
                DD_IncSyntAcc.IsReadOnly = False
                DD_IncSyntAcc.IsEnabled = True
                CE_Summa.IsReadOnly = False
                CE_Summa.IsEnabled = True
            Else
                DD_ExpSyntAcc.Code = ""
                DD_ExpSyntAcc.IsReadOnly = True
                DD_ExpSyntAcc.IsEnabled = False
            End If

            CHK_Party.IsReadOnly = True
            CHK_Party.IsEnabled = False
            SetPartiesGridReadOnly(False)

            CleanParties()
        End If

        DD_Storage.DoValidate()

        ' The party checkbox is reset on every type change. CHK_Party_Changed is called directly
        ' because assigning the value it already has raises no change event.
        CHK_Party.IsChecked = False

        CHK_Party_Changed()
    End Sub

    ''' <summary>
    ''' Always makes the grid read-only; the parameter only decides whether the available-quantity
    ''' column is also hidden.
    ''' </summary>
    Private Sub SetPartiesGridReadOnly(Optional ByVal IsChangeAvailableQuantityColVisibilty As Boolean = True)
        PartiesGrid.IsReadOnly = True
        If IsChangeAvailableQuantityColVisibilty Then AvailableQuantityCol.Visible = False
    End Sub

    ''' <summary>
    ''' Replaces the default dropdown for invoice, retail, complectation and return-to-supplier
    ''' documents, and e.Cancel suppresses the built-in one. Other document types keep the default
    ''' behaviour.
    ''' </summary>
    Private Sub DD_ItemCode_ClickDropDown(ByVal sender As Object, ByVal e As Core.UI.DropDownControlEventArgs) Handles DD_ItemCode.ClickDropDown
        If IsDocTypeInvoiceOrRetail OrElse mDocType = BusinessObjects.DocumentType.MTComplectationDoc OrElse IsDocTypeMtRetToSup Then
            Dim DataView As Core.UI.IDataView = Nothing
            If Not IsDocTypeMtRetToSup Then
                If DD_ItemType.Code = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Materials) Then
                    If mDocType = BusinessObjects.DocumentType.MTComplectationDoc Then
                        ' Complectation lists availability for the window's storage, not for the
                        ' storage chosen in the editor.
                        DataView = New Reports.MTAvailabilityListDataView(mDocDate, mStorage, "", Nothing)
                    Else
                        ' For the national currency or a blank currency the mode argument is "1"
                        ' on invoices and "2" otherwise; any other currency uses "3".
                        If mCurrCode = Main.BOS.NCC OrElse String.IsNullOrWhiteSpace(mCurrCode) Then _
                            DataView = New Reports.MTAvailabilityListDataView(mDocDate, DD_Storage.Code, If(IsDocTypeInvoice, "1", "2"), mCurrCode) _
                        Else _
                        DataView = New Reports.MTAvailabilityListDataView(mDocDate, DD_Storage.Code, "3", mCurrCode)
                    End If

                ElseIf DD_ItemType.Code = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.Services) Then
                    DataView = New Directories.ServicesDataView(True, IsDocTypeInvoiceOrRetail)
                ElseIf DD_ItemType.Code = CStr(BusinessObjects.Common.CommonConst.InvoiceRowType.FixedAssets) Then
                    DataView = New Reports.FACardFoldersDataView("4", True)
                End If
            Else
                ' Return-to-supplier documents always list availability, using the same currency
                ' rule as above.
                If mCurrCode = Main.BOS.NCC OrElse String.IsNullOrWhiteSpace(mCurrCode) Then _
                    DataView = New Reports.MTAvailabilityListDataView(mDocDate, DD_Storage.Code, If(IsDocTypeInvoice, "1", "2"), mCurrCode) _
                Else _
                DataView = New Reports.MTAvailabilityListDataView(mDocDate, DD_Storage.Code, "3", mCurrCode)
            End If

            If DataView IsNot Nothing Then
                ' The browser opens at the dropdown's position with the current code preselected.
                ' When a row is chosen, the code is taken from the view's value member at the
                ' selected index.
                Dim ModalBrowser As New Core.UI.ModalBrowser(DataView, False)
                ModalBrowser.LookUpValue = DD_ItemCode.Code
                ModalBrowser.Owner = e.Owner
                ModalBrowser.Left = e.Left
                ModalBrowser.Top = e.Top
                Dim IsSelected As Boolean = ModalBrowser.Show(False)
                If IsSelected Then DD_ItemCode.Code = DataView.ValueMember(ModalBrowser.SelectedRowIndex)
            End If
            e.Cancel = True
        End If
    End Sub


#End Region

End Class

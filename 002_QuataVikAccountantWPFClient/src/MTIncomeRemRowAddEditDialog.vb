' A modal dialog adds, edits or shows one specification row of a material income document, working
' on the row list and grid that the caller passes in. Invoke builds the editors and shows the
' window. Activation fills them from the source row, or from defaults for a new row. While the
' user edits, quantity, cost and sum recompute one another and the VAT sum, and the IsEditableMode
' flag keeps changes made by code from setting off further recalculation. On validation the values
' are written to a row, and in new mode that row is appended to the shared list and grid.
Imports System.ComponentModel
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.Resources
Imports DevExpress.Xpf.Editors
Imports QuataVik.Core
Imports QuataVik.Accountant.WPFClient.Directories

Public Class MTIncomeRemRowAddEditDialog

    Inherits DialogWindow

    ''' <summary>
    ''' Counts the rows appended during validation in new mode; it starts at zero in the constructor
    ''' and can be read after the dialog closes.
    ''' </summary>
    Public Property AddedRows() As Integer

    Private DD_Storage As DropDownControl

    Private WithEvents DD_MTCode As DropDownControl
    Private TE_MTName As TextEditExt
    Private TE_MTUnit As TextEditExt
    Private WithEvents CE_Quantity As PopupCalcEditExt
    Private WithEvents CE_Cost As PopupCalcEditExt
    Private WithEvents CE_Summa As PopupCalcEditExt
    Private CE_VATSumma As PopupCalcEditExt
    Private DD_SyntAcc As DropDownControl

    ''' <summary>
    ''' RowID for the next new row, raised by one after each append: if 5 is passed, the first saved
    ''' row gets 5 and a row saved after Next gets 6.
    ''' </summary>
    Private mMaxRowId As Integer
    Private mMTIncomeRemList As BindingList(Of MTIncomeRem.MTIncomeRemSpecificationRow)
    Private mMTIncomeRemGrid As DocumentGridControl
    Private mRowID As Integer
    Private mStorage As String

    Private sourceRow As MTIncomeRem.MTIncomeRemSpecificationRow
    Private doc As MTIncomeRem

    ''' <summary>
    ''' False while the code itself fills or resets editors, so the change handlers skip
    ''' recalculation and the material lookup.
    ''' </summary>
    Private IsEditableMode As Boolean
    ''' <summary>
    ''' Fixed in the constructor; when it is false and a source row exists, every editor is made
    ''' read-only.
    ''' </summary>
    Private IsAllowAddRowAndNotViewMode As Boolean
    ''' <summary>
    ''' VAT percentage from the application parameters, used by UpdateVATSumma.
    ''' </summary>
    Private mConstVAT As Decimal
    ''' <summary>
    ''' Whether the chosen material carries VAT; it comes from the source row or the material
    ''' lookup, and the VAT sum is recomputed only when it is true.
    ''' </summary>
    Private MTVAT As Boolean = False

    Public Sub New(mode As DialogWindowMode, IncomeWindow As MTIncomeRemWindow, MaxRowId As Integer,
                   MTIncomeRemList As BindingList(Of MTIncomeRem.MTIncomeRemSpecificationRow),
                   MTIncomeRemGrid As DocumentGridControl, Storage As String,
                   Optional SourceRow As MTIncomeRem.MTIncomeRemSpecificationRow = Nothing)
        MyBase.New(Nothing)

        Me.Mode = mode
        AddedRows = 0
        mMaxRowId = MaxRowId
        mMTIncomeRemList = MTIncomeRemList
        mMTIncomeRemGrid = MTIncomeRemGrid
        mStorage = Storage
        IsAllowAddRowAndNotViewMode = mMTIncomeRemGrid.AllowAdd AndAlso mode <> DialogWindowMode.ViewMode
        mConstVAT = BOS.Params.VAT

        Owner = IncomeWindow
        doc = IncomeWindow.Doc
        ' May be Nothing; in NewMode a given row only supplies starting values, because validation
        ' creates a fresh row object and leaves this one unchanged.
        sourceRow = SourceRow
        Caption = BusinessObjects.Resources.Resources.MTIncomeRemRowCaption
        HelpId = IncomeWindow.HelpId

    End Sub

    ''' <summary>
    ''' The activation and change handlers use these editor fields, so they are all created here
    ''' before ShowDialog; the result of ShowDialog is returned as is.
    ''' </summary>
    Public Shadows Function Invoke() As Boolean?
        DD_Storage = AddDropDownControl("Storage", Storage, New StoragesDataView(), True, False, False, True, -1)
        DD_MTCode = AddDropDownControl("MTCode", Code, New Directories.MaterialsDataView(False, True, True), True, True, False, True, 12)
        TE_MTName = AddStringControl("MTName", QuataVik.Core.Resources.Name, 200, True, False)
        TE_MTUnit = AddStringControl("UnitBrief", Unit, 6, True, False)

        ' Name and unit are display-only and are filled from the material; they are enabled only
        ' in ViewMode.
        TE_MTName.IsReadOnly = True
        TE_MTName.IsEnabled = Mode = DialogWindowMode.ViewMode

        TE_MTUnit.IsReadOnly = True
        TE_MTUnit.IsEnabled = Mode = DialogWindowMode.ViewMode

        CE_Quantity = AddNumericControl("Quantity", Quantity, 14, 4, True, False, True, False)
        CE_Cost = AddNumericControl("Cost", Price & " " & WithoutVAT, 18, 4, True, False, True, False)
        CE_Summa = AddNumericControl("Summa", Summa & " " & WithoutVAT, 16, 2, True, False, True, False)
        CE_VATSumma = AddNumericControl("VATSumma", SummaVAT, 16, 2, False, False, True, False)
        ' Offers only leaf accounts, and accounts with partner identification only when the
        ' ShowPartIdentAccounts parameter is set.
        Dim AccData = New ChartOfAccountsListDataView(True, BusinessObjects.Directories.ChartOfAccountsNodeType.Leaf, If(BOS.Params.ShowPartIdentAccounts, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.All, BusinessObjects.Directories.ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True)
        DD_SyntAcc = AddDropDownControl("SyntAcc", Account, AccData, True, False, False, True, -1)
        Return MyBase.ShowDialog()
    End Function

    Private Sub IncomeRemRow_WindowActivated(window As DialogWindow) Handles Me.WindowActivated
        ' Keeps the DD_MTCode handler from reloading the material over the stored name, unit and
        ' account, and keeps the sum from being recomputed from values that are only partly
        ' loaded.
        IsEditableMode = False
        If Not sourceRow Is Nothing Then
            With sourceRow
                ' A template row in new mode takes the next free id rather than its own.
                If Mode = DialogWindowMode.NewMode Then
                    mRowID = mMaxRowId
                Else
                    mRowID = .RowID
                End If
                DD_Storage.Code = .Storage
                DD_MTCode.Code = .MTCode
                TE_MTName.Text = .MTName
                TE_MTUnit.Text = .UnitBrief
                CE_Quantity.Value = .Quantity
                ' Fractional units pass 14 and 4 to the mask, other units pass 9 and 0.
                CE_Quantity.Mask = GetCurrencyFormat(If(.UnitFraction, 14, 9), If(.UnitFraction, 4, 0))
                CE_Cost.Value = .Cost
                CE_Summa.Value = .Summa
                MTVAT = .MTVAT
                CE_VATSumma.Value = .VATSumma
                DD_SyntAcc.Code = .SyntAcc
                ' Locks only rows that come from a source row; an empty new dialog is never locked
                ' here.
                If Not IsAllowAddRowAndNotViewMode Then SetReadOnly()
            End With
        Else
            If Mode = DialogWindowMode.NewMode Then
                mRowID = mMaxRowId
                DD_Storage.Code = mStorage
                DD_SyntAcc.Code = ""
            End If
        End If
        SetFocus(DD_MTCode, True)
        IsEditableMode = True
    End Sub

    Private Sub SetReadOnly()
        DD_Storage.IsReadOnly = True
        DD_MTCode.IsReadOnly = True
        TE_MTName.IsReadOnly = True
        TE_MTUnit.IsReadOnly = True
        CE_Quantity.IsReadOnly = True
        CE_Cost.IsReadOnly = True
        CE_Summa.IsReadOnly = True
        CE_VATSumma.IsReadOnly = True
        DD_SyntAcc.IsReadOnly = True
    End Sub

    Private Sub DD_MTCode_EditAdditionalValueChanged(sender As Object) Handles DD_MTCode.EditAdditionalValueChanged
        UpdateMaterialData()
    End Sub

    Private Sub DD_MTCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_MTCode.EditValueChanged
        ' An empty or invalid code clears name, unit and account even while loading; a valid code
        ' reloads the material only outside loading.
        If Not String.IsNullOrWhiteSpace(DD_MTCode.Code) AndAlso DD_MTCode.DoValidate() Then
            If IsEditableMode Then UpdateMaterialData()
        Else
            TE_MTName.Text = ""
            TE_MTUnit.Text = ""
            DD_SyntAcc.Code = ""
        End If
    End Sub

    Private Sub UpdateMaterialData()
        Try
            ' Any failure of the lookup is reported and leaves the fields as they were.
            Dim result = New Material(BOS, DD_MTCode.Code, False, True)
            TE_MTName.Text = result.Caption
            TE_MTUnit.Text = result.UnitBrief
            MTVAT = result.VAT
            DD_SyntAcc.Code = result.SyntAcc
            CE_Quantity.Mask = GetCurrencyFormat(If(result.UnitFraction, 14, 9), If(result.UnitFraction, 4, 0))
            ' For a unit without fractions the quantity is truncated, 2.75 becoming 2; the
            ' quantity handler then recomputes the sum.
            If Not result.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value) Then CE_Quantity.EditValue = Fix(CE_Quantity.Value)
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub CE_Quantity_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Quantity.EditValueChanged
        ' The flag is cleared while Summa is set, so the sum handler does not derive the cost back
        ' from the rounded sum: cost 1.2345 × quantity 3 = 3.7035, which gives 3.70.
        If e.NewValue IsNot Nothing AndAlso IsEditableMode Then
            IsEditableMode = False
            CE_Summa.EditValue = (CE_Cost.Value * CE_Quantity.Value).RoundAs(2)
            CE_Summa.DoValidate()
            UpdateVATSumma()
            IsEditableMode = True
        End If
    End Sub

    Private Sub CE_Cost_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Cost.EditValueChanged
        If e.NewValue IsNot Nothing AndAlso IsEditableMode Then
            IsEditableMode = False
            ' Same formula as the quantity handler, so changing either factor gives the same sum.
            CE_Summa.EditValue = (CE_Cost.Value * CE_Quantity.Value).RoundAs(2)
            CE_Summa.DoValidate()
            UpdateVATSumma()
            IsEditableMode = True
        End If
    End Sub

    Private Sub CE_Summa_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Summa.EditValueChanged
        ' The Quantity > 0 check avoids division by zero; with zero quantity an edited sum changes
        ' neither cost nor VAT. A sum of 10.00 over quantity 3 gives cost 3.3333.
        If e.NewValue IsNot Nothing AndAlso IsEditableMode AndAlso CE_Quantity.Value > 0 Then
            IsEditableMode = False
            CE_Cost.EditValue = (CE_Summa.Value / CE_Quantity.Value).RoundAs(4)
            CE_Cost.DoValidate()
            UpdateVATSumma()
            IsEditableMode = True
        End If
    End Sub

    Private Sub UpdateVATSumma()
        If MTVAT Then
            ' VAT is taken on the sum without VAT, so 100.00 at 20 gives 20.00; for a material
            ' without VAT the field keeps whatever value it had.
            CE_VATSumma.EditValue = (CE_Summa.Value * mConstVAT / 100).RoundAs(2)
            CE_VATSumma.DoValidate()
        End If
    End Sub

    Private Sub IncomeRemRow_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
        Try
            ' This local hides the field; in NewMode it is a fresh row, so a template row stays
            ' unchanged.
            Dim sourceRow As MTIncomeRem.MTIncomeRemSpecificationRow
            If Mode = DialogWindowMode.NewMode Then
                sourceRow = New MTIncomeRem.MTIncomeRemSpecificationRow(doc)
            Else
                sourceRow = Me.sourceRow
            End If
            Dim args1 = New DocumentGridAddingRowEventArgs(mMTIncomeRemGrid)
            With sourceRow
                ' The material is looked up again for ID, code and fraction flag; an invalid code
                ' throws here and the save fails.
                Dim mat = New Material(BOS, DD_MTCode.Code, False, True)
                .Storage = DD_Storage.Code
                .MTID = mat.MTID
                .MTCode = mat.MTCode
                .MTName = TE_MTName.Text
                .UnitBrief = TE_MTUnit.Text
                .UnitFraction = mat.UnitFraction
                .Quantity = CE_Quantity.Value
                .Cost = CE_Cost.Value
                .Summa = CE_Summa.Value
                .MTVAT = MTVAT
                .VATSumma = CE_VATSumma.Value
                .SyntAcc = DD_SyntAcc.Code

                ' Only new rows are numbered, counted and added; an edit changes the existing row
                ' object in place.
                If Mode = DialogWindowMode.NewMode Then
                    .RowID = mRowID
                    mMaxRowId += 1
                    AddedRows += 1
                    ' The new row is appended only once its fields are filled, so a failed
                    ' save leaves no empty row, and it is the last item for rowNumber.
                    mMTIncomeRemList.Add(sourceRow)
                    args1.rowNumber = mMTIncomeRemList.Count - 1
                    mMTIncomeRemGrid.InnerAddRow(args1)
                End If
            End With
            ' Totals are refreshed in both modes, since quantity or sum may have changed.
            mMTIncomeRemGrid.Grid.UpdateTotalSummary()
            mMTIncomeRemGrid.View.CommitEditing()
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
            ' Any exception marks the save invalid; in new mode focus then returns to the material
            ' code.
            args.isValid = False
            If Mode = DialogWindowMode.NewMode Then
                args.SetFocusWhenInvalidSave = DD_MTCode
            End If
        End Try

    End Sub

    Private Sub IncomeRemRow_NextPressed(window As DialogWindow) Handles Me.NextPressed
        ' Clears the amounts with recalculation off; storage, material and account stay, and
        ' mRowID takes the counter already raised by the last save.
        IsEditableMode = False
        CE_Quantity.EditValue = 0D
        CE_Cost.EditValue = 0D
        CE_Summa.EditValue = 0D
        CE_VATSumma.EditValue = 0D
        mRowID = mMaxRowId
        SetFocus(DD_MTCode, True)
        IsEditableMode = True
    End Sub

End Class

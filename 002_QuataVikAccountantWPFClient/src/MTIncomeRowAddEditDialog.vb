' A dialog adds, copies, edits or views one specification row of a material or QW income document
' and writes the result into the bound row list and grid. Invoke builds the editors and shows the
' dialog. WindowActivated then fills them from the source row or from defaults. While the user
' edits, quantity, price, discount and sum recompute one another through change handlers guarded
' by IsEditableMode. Validation copies the editors into a row and, for a new row, appends it and
' advances MaxRowId, and NextPressed clears the numbers for the next entry.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.MTIncome
Imports Quatavik.Core
Imports QuataVik.Core.UI

Public Class MTIncomeRowAddEditDialog : Inherits DialogWindow
    Private WithEvents DD_MTCode As DropDownControl
    Private TE_MTName As TextEditExt
    Private TE_MTUnit As TextEditExt
    Private WithEvents CE_Quantity As PopupCalcEditExt
    Private WithEvents CE_InitialCost As PopupCalcEditExt
    Private WithEvents CE_DiscountPercent As PopupCalcEditExt
    Private WithEvents CE_Cost As PopupCalcEditExt
    Private WithEvents CE_Summa As PopupCalcEditExt
    Private CHK_VAT As CheckEditExt
    Private DD_SyntAcc As DropDownControl
    ''' <summary>
    ''' Id given to the next new row; validation increments it after each append, so successive
    ''' entries made with Next get distinct ids.
    ''' </summary>
    Private MaxRowId As Integer
    Private MTIncomeList As ComponentModel.BindingList(Of MTIncomeSpecificationRow)
    Private MTIncomeGrid As DocumentGridControl
    ''' <summary>
    ''' Count of rows appended during this dialog session, starting at 0.
    ''' </summary>
    Public Property AddedRows As Integer
    ''' <summary>
    ''' Re-entrancy guard: false while code itself sets editor values, so the change handlers below
    ''' do not cascade into each other or overwrite values being loaded.
    ''' </summary>
    Private IsEditableMode As Boolean
    Private RowID As Integer
    ''' <summary>
    ''' Row being edited or viewed; in NewMode a non-Nothing row serves as a template to copy, and
    ''' Nothing means a blank new row.
    ''' </summary>
    Private ReadOnly m_SourceRow As MTIncomeSpecificationRow
    Private ReadOnly doc As BusinessObjects.Document
    ''' <summary>
    ''' Default account used for non-material (QW) documents when no account is chosen.
    ''' </summary>
    Private ReadOnly ExpSyntAccQW As String
    Private ReadOnly IsMTIncomeDoc As Boolean
    Private ReadOnly IsEnableVAT As Boolean
    Private ReadOnly DiscountExists As Boolean
    Private ReadOnly DiscountPercent As Decimal
    Private ReadOnly IsAllowAddRowAndNotViewMode As Boolean

    Public Sub New(mode As DialogWindowMode, IncomeWindow As MTIncomeWindow, MaxRowId As Integer, ByVal MTIncomeList As ComponentModel.BindingList(Of MTIncomeSpecificationRow), MTIncomeGrid As DocumentGridControl, IsMTIncomeDoc As Boolean, IsEnableVAT As Boolean, DiscountExists As Boolean, DiscountPercent As Decimal, ExpSyntAccQW As String, Optional SourceRow As MTIncomeSpecificationRow = Nothing)
        MyBase.New(Nothing)
        Me.Mode = mode
        Me.AddedRows = 0
        Me.MaxRowId = MaxRowId
        Me.MTIncomeList = MTIncomeList
        Me.MTIncomeGrid = MTIncomeGrid
        Me.IsMTIncomeDoc = IsMTIncomeDoc
        Me.IsEnableVAT = IsEnableVAT
        Me.DiscountExists = DiscountExists
        Me.DiscountPercent = DiscountPercent
        Me.ExpSyntAccQW = ExpSyntAccQW
        ' When the grid forbids adding or the dialog only views, a loaded source row is made
        ' read-only on activation.
        Me.IsAllowAddRowAndNotViewMode = Me.MTIncomeGrid.AllowAdd AndAlso Mode <> DialogWindowMode.ViewMode
        Owner = IncomeWindow
        doc = IncomeWindow.Doc
        m_SourceRow = SourceRow
        Caption = If(Me.IsMTIncomeDoc, BusinessObjects.Resources.Resources.MTIncomeRowCaption, BusinessObjects.Resources.Resources.QWIncomeRowCaption)
        HelpId = IncomeWindow.HelpID
    End Sub

    Public Sub New(mode As DialogWindowMode, IncomeWindow As MTIncomeGEWindow, MaxRowId As Integer, ByVal MTIncomeList As ComponentModel.BindingList(Of MTIncomeSpecificationRow), MTIncomeGrid As DocumentGridControl, IsEnableVAT As Boolean, DiscountExists As Boolean, DiscountPercent As Decimal, Optional SourceRow As MTIncomeSpecificationRow = Nothing)
        MyBase.New(Nothing)
        Me.Mode = mode
        Me.AddedRows = 0
        Me.MaxRowId = MaxRowId
        Me.MTIncomeList = MTIncomeList
        Me.MTIncomeGrid = MTIncomeGrid
        Me.IsEnableVAT = IsEnableVAT
        Me.DiscountExists = DiscountExists
        Me.DiscountPercent = DiscountPercent
        ' This owner window always treats the document as a material income, so caption, account
        ' list and account rules follow that branch.
        Me.IsMTIncomeDoc = True
        Me.IsAllowAddRowAndNotViewMode = Me.MTIncomeGrid.AllowAdd AndAlso Mode <> DialogWindowMode.ViewMode
        Owner = IncomeWindow
        m_SourceRow = SourceRow
        Caption = BusinessObjects.Resources.Resources.MTIncomeRowCaption
        HelpId = IncomeWindow.HelpID
    End Sub

    Public Function Invoke() As Boolean?
        ' All editors must exist before ShowDialog, because WindowActivated and every change
        ' handler use them.
        DD_MTCode = AddDropDownControl("MTCode", Core.Resources.Code, New Directories.MaterialsDataView(False, True, True), True, True, False, True, 12)
        TE_MTName = AddStringControl("MTName", Core.Resources.Name, 200, True, False)
        TE_MTUnit = AddStringControl("UnitBrief", Core.Resources.Unit, 6, True, False)

        ' Name and unit are always read-only because they are filled from the chosen material;
        ' they appear enabled only in view mode.
        TE_MTName.IsReadOnly = True
        TE_MTName.IsEnabled = (Mode = DialogWindowMode.ViewMode)
        TE_MTUnit.IsReadOnly = True
        TE_MTUnit.IsEnabled = (Mode = DialogWindowMode.ViewMode)
        CE_Quantity = AddNumericControl("Quantity", Core.Resources.Quantity, 14, 4, True, False, True, False)
        ' Without a discount only CE_Cost is created, and CE_InitialCost and CE_DiscountPercent
        ' stay Nothing, which is why every later use checks DiscountExists.
        If DiscountExists Then
            CE_InitialCost = AddNumericControl("InitialCost", Core.Resources.Price, 18, 4, True, False, True, False)
            CE_DiscountPercent = AddNumericControl("Discount", Core.Resources.DiscountPercent, 6, 2, False, False, True, False)
            CE_Cost = AddNumericControl("Cost", Core.Resources.DiscountedPrice, 18, 4, True, False, True, False)
        Else
            CE_Cost = AddNumericControl("Cost", Core.Resources.Price, 18, 4, True, False, True, False)
        End If
        CE_Summa = AddNumericControl("Summa", Core.Resources.Summa, 16, 2, True, False, True, False)
        ' CHK_VAT likewise stays Nothing unless VAT is enabled.
        If IsEnableVAT Then CHK_VAT = AddBooleanControl("VAT", Core.Resources.OptionsVAT, False)

        Dim accView As Directories.ChartOfAccountsListDataView
        ' Only leaf accounts are listed; material documents include partner-ident accounts only
        ' when the parameter allows it, other documents always exclude them.
        If IsMTIncomeDoc Then
            accView = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, If(Main.BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", False, True)
        Else
            accView = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent, "", "", False, True)
        End If
        DD_SyntAcc = AddDropDownControl("SyntAcc", If(IsMTIncomeDoc, Core.Resources.Account, BusinessObjects.Resources.Resources.BriefAccExpense), accView, True, False, False, True, -1)

        Return ShowDialog()
    End Function

    Private Sub IncomeRow_WindowActivated(window As DialogWindow) Handles MyBase.WindowActivated
        ' Filling runs with the guard off, so loaded values do not trigger recalculation or a
        ' material lookup that would replace the stored name, unit and account.
        Me.IsEditableMode = False

        If m_SourceRow IsNot Nothing Then
            With m_SourceRow
                ' NewMode with a source row is a copy: it takes the next free id instead of the
                ' source's id.
                If Me.Mode = DialogWindowMode.NewMode Then
                    Me.RowID = Me.MaxRowId
                Else
                    Me.RowID = .RowID
                End If

                DD_MTCode.Code = .MTCode
                TE_MTName.Text = .MTName
                TE_MTUnit.Text = .UnitBrief
                CE_Quantity.Value = .Quantity
                ' Fractional units allow 4 decimals in 14 digits; whole units allow 9 digits and
                ' no decimals.
                CE_Quantity.Mask = QuataVik.Core.DecimalExtension.GetCurrencyFormat(CShort(If(.UnitFraction, 14, 9)), CShort(If(.UnitFraction, 4, 0)))

                If DiscountExists Then
                    CE_InitialCost.Value = .InitialCost
                    CE_DiscountPercent.Value = .Discount
                End If
                CE_Cost.Value = .Cost
                CE_Summa.Value = .Summa
                If IsEnableVAT Then CHK_VAT.IsChecked = .VAT
                DD_SyntAcc.Code = .SyntAcc
                If Not IsAllowAddRowAndNotViewMode Then
                    SetReadOnly()
                End If
            End With
        ElseIf Mode = DialogWindowMode.NewMode Then
            Me.RowID = Me.MaxRowId
            DD_SyntAcc.Code = If(IsMTIncomeDoc, "", ExpSyntAccQW)
            If IsEnableVAT Then CHK_VAT.IsChecked = True
            If DiscountExists Then CE_DiscountPercent.Value = DiscountPercent
        End If
        SetFocus(DD_MTCode, True)

        Me.IsEditableMode = True
    End Sub

    Private Sub SetReadOnly()
        Me.DD_MTCode.IsReadOnly = True
        Me.TE_MTName.IsReadOnly = True
        Me.TE_MTUnit.IsReadOnly = True
        Me.CE_Quantity.IsReadOnly = True
        If DiscountExists Then
            Me.CE_InitialCost.IsReadOnly = True
            Me.CE_DiscountPercent.IsReadOnly = True
        End If
        Me.CE_Cost.IsReadOnly = True
        Me.CE_Summa.IsReadOnly = True
        If IsEnableVAT Then CHK_VAT.IsReadOnly = True
        ' The account stays editable only for non-material documents outside view mode.
        Me.DD_SyntAcc.IsReadOnly = Mode = DialogWindowMode.ViewMode OrElse IsMTIncomeDoc
    End Sub

    ''' <summary>
    ''' This path reloads material data without checking IsEditableMode.
    ''' </summary>
    Private Sub DD_MTCode_EditAdditionalValueChanged(sender As Object) Handles DD_MTCode.EditAdditionalValueChanged
        UpdateMaterialData()
    End Sub

    Private Sub DD_MTCode_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_MTCode.EditValueChanged
        ' An empty or invalid code clears the name, unit and account instead of looking up a
        ' material.
        If Not String.IsNullOrWhiteSpace(Me.DD_MTCode.Code) AndAlso Me.DD_MTCode.DoValidate Then
            If Me.IsEditableMode Then UpdateMaterialData()
        Else
            Me.TE_MTName.Text = ""
            Me.TE_MTUnit.Text = ""
            Me.DD_SyntAcc.Code = ""
        End If
    End Sub

    Private Sub UpdateMaterialData()
        Try
            ' Any failure while loading is passed to Settings.ErrorHandler, and fields already
            ' assigned keep their new values.
            Dim MTData As New Material(Main.BOS, Me.DD_MTCode.Code, False, True)
            Me.TE_MTName.Text = MTData.Caption
            Me.TE_MTUnit.Text = MTData.UnitBrief
            ' Material documents always take the account from the material; others keep the user's
            ' account and fall back to the default only when it is empty.
            If IsMTIncomeDoc Then
                Me.DD_SyntAcc.Code = MTData.SyntAcc
            Else
                If String.IsNullOrWhiteSpace(Me.DD_SyntAcc.Code) Then Me.DD_SyntAcc.Code = ExpSyntAccQW
            End If
            If IsEnableVAT Then Me.CHK_VAT.IsChecked = MTData.VAT
            CE_Quantity.Mask = QuataVik.Core.DecimalExtension.GetCurrencyFormat(CShort(If(MTData.UnitFraction, 14, 9)), CShort(If(MTData.UnitFraction, 4, 0)))
            ' Switching to a whole-number unit truncates the quantity, e.g. 2.75 becomes 2 (Fix
            ' truncates toward zero), and this edit fires the quantity handler, which recomputes
            ' the sum.
            If Not MTData.UnitFraction AndAlso CE_Quantity.Value <> Fix(CE_Quantity.Value) Then
                CE_Quantity.EditValue = Fix(CE_Quantity.Value)
            End If
            MTData = Nothing
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sum = price × quantity through RoundAs(2); e.g. 3 × 12.3456 = 37.0368 before rounding.
    ''' </summary>
    Private Sub CE_Quantity_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_Quantity.EditValueChanged
        If e.NewValue IsNot Nothing AndAlso IsEditableMode Then
            Me.IsEditableMode = False
            CE_Summa.EditValue = (Me.CE_Cost.Value * Me.CE_Quantity.Value).RoundAs(2)
            CE_Summa.DoValidate()
            Me.IsEditableMode = True
        End If
    End Sub

    ''' <summary>
    ''' Shared by initial price and discount: price = initial × (1 − percent/100) through
    ''' RoundAs(4), then the sum; e.g. 200 at 15% gives 170, and with quantity 3 the sum is 510.
    ''' </summary>
    Private Sub CE_InitialCost_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_InitialCost.EditValueChanged, CE_DiscountPercent.EditValueChanged
        If e.NewValue IsNot Nothing AndAlso IsEditableMode Then
            Me.IsEditableMode = False
            Me.CE_Cost.EditValue = (Me.CE_InitialCost.Value * (1 - Me.CE_DiscountPercent.Value / 100)).RoundAs(4)
            Me.CE_Cost.DoValidate()
            Me.CE_Summa.EditValue = (Me.CE_Cost.Value * Me.CE_Quantity.Value).RoundAs(2)
            Me.CE_Summa.DoValidate()
            Me.IsEditableMode = True
        End If
    End Sub

    Private Sub CE_Cost_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_Cost.EditValueChanged
        If e.NewValue IsNot Nothing AndAlso IsEditableMode Then
            Me.IsEditableMode = False
            Me.CE_Summa.EditValue = (Me.CE_Cost.Value * Me.CE_Quantity.Value).RoundAs(2)
            Me.CE_Summa.DoValidate()
            ' The discount is derived back from the price only when the initial price is nonzero,
            ' avoiding division by zero; e.g. initial 200 and price 170 give 15.
            If DiscountExists AndAlso Me.CE_InitialCost.Value <> 0 Then
                Me.CE_DiscountPercent.EditValue = (100 * (Me.CE_InitialCost.Value - Me.CE_Cost.Value) / Me.CE_InitialCost.Value).RoundAs(2)
                Me.CE_DiscountPercent.DoValidate()
            End If
            Me.IsEditableMode = True
        End If
    End Sub

    Private Sub CE_Summa_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CE_Summa.EditValueChanged
        ' The price is sum ÷ quantity, so nothing is recomputed unless quantity is positive; e.g.
        ' sum 510 and quantity 3 give price 170.
        If e.NewValue IsNot Nothing AndAlso IsEditableMode AndAlso Me.CE_Quantity.Value > 0 Then
            Me.IsEditableMode = False
            If DiscountExists Then
                Me.CE_Cost.EditValue = (Me.CE_Summa.Value / Me.CE_Quantity.Value).RoundAs(4)
                Me.CE_Cost.DoValidate()
                ' If an initial price exists the discount is derived from it; otherwise the
                ' initial price is derived from the price and discount, e.g. 170 at 15% gives 200.
                If Me.CE_InitialCost.Value <> 0 Then
                    Me.CE_DiscountPercent.EditValue = (100 * (Me.CE_InitialCost.Value - Me.CE_Cost.Value) / Me.CE_InitialCost.Value).RoundAs(2)
                ElseIf Me.CE_DiscountPercent.Value <> 100 Then
                    Me.CE_InitialCost.EditValue = (Me.CE_Cost.Value * 100 / (100 - Me.CE_DiscountPercent.Value)).RoundAs(4)
                Else
                    ' At 100% the divisor (100 − percent) would be zero, so the discount is reset
                    ' and the initial price is set equal to the price.
                    Me.CE_DiscountPercent.EditValue = 0D
                    Me.CE_InitialCost.EditValue = Me.CE_Cost.Value
                End If
            Else
                Me.CE_Cost.EditValue = (Me.CE_Summa.Value / Me.CE_Quantity.Value).RoundAs(4)
                Me.CE_Cost.DoValidate()
            End If
            Me.IsEditableMode = True
        End If
    End Sub


    ''' <summary>
    ''' Runs when the dialog is confirmed; NewMode builds a fresh row, other modes write straight
    ''' into the source row.
    ''' </summary>
    Private Sub IncomeRow_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
        Try
            Dim MTIncomeRow As MTIncomeSpecificationRow
            ' In Copy mode a new row is appended to the list once it is filled. Other modes
            ' overwrite the source row in place.
            If Mode = DialogWindowMode.NewMode Then
                MTIncomeRow = New MTIncomeSpecificationRow(doc)
            Else
                MTIncomeRow = m_SourceRow
            End If
            Dim args2 As New DocumentGridAddingRowEventArgs(MTIncomeGrid)

            With MTIncomeRow
                ' The material is reloaded, so id, code and unit fraction come from the directory,
                ' while name and unit come from the editors.
                Dim mt = New Material(Main.BOS, Me.DD_MTCode.Code, False, True)
                .MTID = mt.MTID
                .MTCode = mt.MTCode
                .UnitFraction = mt.UnitFraction
                .MTName = TE_MTName.Text
                .UnitBrief = TE_MTUnit.Text
                .Quantity = CE_Quantity.Value
                If DiscountExists Then
                    .InitialCost = CE_InitialCost.Value
                    .Discount = CE_DiscountPercent.Value
                Else
                    ' Without a discount the initial price mirrors the price and Discount is left
                    ' unchanged.
                    .InitialCost = CE_Cost.Value
                End If
                .Cost = CE_Cost.Value
                .Summa = CE_Summa.Value
                If IsEnableVAT Then .VAT = CHK_VAT.IsChecked.Value
                .SyntAcc = Me.DD_SyntAcc.Code

                ' Only new rows are appended; MaxRowId is advanced so that NextPressed hands the
                ' following entry the next id.
                If Mode = DialogWindowMode.NewMode Then
                    .RowID = RowID
                    MaxRowId += 1
                    AddedRows += 1
                    Me.MTIncomeList.Add(MTIncomeRow)
                    ' The grid is told the index of the row just appended to the list.
                    args2.rowNumber = MTIncomeList.Count - 1
                    MTIncomeGrid.InnerAddRow(args2)
                End If
            End With

            ' Totals are refreshed and grid editing committed for both new and edited rows.
            MTIncomeGrid.Grid.UpdateTotalSummary()
            MTIncomeGrid.View.CommitEditing()

        Catch ex As Exception
            Settings.ErrorHandler(ex)
            ' Any failure keeps the dialog open by marking it invalid; for a new row, focus
            ' returns to the code field.
            args.isValid = False
            If Mode = DialogWindowMode.NewMode Then args.SetFocusWhenInvalidSave = DD_MTCode
        End Try
    End Sub

    ''' <summary>
    ''' Clears only the numeric editors, with the guard off so zeroing does not recalculate;
    ''' material, name, unit, account and VAT are kept for the next entry, whose id is the MaxRowId
    ''' already advanced by validation.
    ''' </summary>
    Private Sub IncomeRow_NextPressed(window As DialogWindow) Handles MyBase.NextPressed
        Me.IsEditableMode = False
        CE_Quantity.EditValue = 0D
        If DiscountExists Then
            CE_InitialCost.EditValue = 0D
            CE_DiscountPercent.EditValue = 0D
        End If
        CE_Cost.EditValue = 0D
        CE_Summa.EditValue = 0D

        Me.RowID = Me.MaxRowId
        SetFocus(DD_MTCode, True)

        Me.IsEditableMode = True
    End Sub
End Class

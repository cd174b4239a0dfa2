' A modal dialog adds, copies or edits one material row of a decomplectation specification. The
' constructor keeps the shared specification list and grid, decides whether changes are allowed,
' and loads the parts of the complect material. Invoke builds the editors and shows the window.
' Activation fills the editors from the source row, and picking a material code fills in name,
' unit, account and default quantity and price from those parts. The IsEditableMode flag stops
' quantity, price and sum from recalculating each other in a loop. Validation writes the row back
' in place or appends it to the list and grid, and the Next handler prepares for another entry.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.MTDeComplectation
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Editors

Public Class MTDeComplRowAddEditDialog
    Inherits DialogWindow

#Region "Private Members"
    Private WithEvents DD_MTCode As DropDownControl
    Private TE_MTName, TE_MTUnit As TextEditExt
    Private WithEvents CE_Quantity As PopupCalcEditExt
    Private WithEvents CE_PricePart As PopupCalcEditExt
    Private WithEvents CE_SummPart As PopupCalcEditExt
    Private WithEvents DD_AccCode As DropDownControl

    ''' <summary>
    ''' Loaded only when changes are allowed and the complect material is found in the cache;
    ''' otherwise it stays Nothing, and every part lookup returns Nothing.
    ''' </summary>
    Private MTComplectPartsRows As List(Of MTComplectsPartsRow) = Nothing
    Private mMTComplectsRow As MTComplectsPartsRow = Nothing
    ''' <summary>
    ''' Row ID to give the next appended row; it grows by one per appended row, so several entries
    ''' made through Next get distinct IDs.
    ''' </summary>
    Private mMaxRowID As Integer
    ''' <summary>
    ''' -1 means no material is chosen yet.
    ''' </summary>
    Private mSourceItemID As Integer = -1
    Private mComplectCode As String
    Private mComplectQuantity As Decimal
    Private mMTDecomplectationList As BindingList(Of MTDecomplectationSpecificationRow)
    Private mMTDecomplectationGrid As DocumentGridControl

    Private mRowID As Integer

    ''' <summary>
    ''' Code of the row being edited; the duplicate check uses it so keeping the same code gives no
    ''' warning.
    ''' </summary>
    Private mOldItemCode As String = ""

    Private mSourceRow As MTDecomplectationSpecificationRow
    Private doc As MTDecomplectation
    ''' <summary>
    ''' False while code fills the editors, so their EditValueChanged handlers neither recalculate
    ''' nor reload material data; set back to True afterwards.
    ''' </summary>
    Private IsEditableMode As Boolean
    Private IsAllowAddRowAndNotViewMode As Boolean

#End Region

#Region "Public Members"
    ''' <summary>
    ''' Counts the rows appended to the list while this dialog is open, including those added after
    ''' Next.
    ''' </summary>
    Public Property AddedRows As Integer
#End Region

#Region "Public Constructor"

    ''' <summary>
    '''     Initializes a new instance of the <see cref="MTDeComplRowAddEditDialog" /> class.
    ''' </summary>
    Public Sub New(mode As DialogWindowMode, DeComplectationWindow As MTDecomplectationWindow, MaxRowID As Integer,
                   ComplectCode As String, ComplectQuantity As Decimal,
                   MTDecomplectationList As BindingList(Of MTDecomplectationSpecificationRow),
                   MTDecomplectationGrid As DocumentGridControl,
                   Optional SourceRow As MTDecomplectationSpecificationRow = Nothing)
        MyBase.New(Nothing)
        Me.Mode = mode
        AddedRows = 0

        mComplectCode = ComplectCode
        mComplectQuantity = ComplectQuantity
        mMaxRowID = MaxRowID


        mMTDecomplectationList = MTDecomplectationList
        mMTDecomplectationGrid = MTDecomplectationGrid
        ' And binds tighter than Or, so this reads (not stored Or draft/deleted) And not view
        ' mode; a stored, non-draft document opens existing rows read-only and loads no parts.
        IsAllowAddRowAndNotViewMode = (Not DeComplectationWindow.Doc.StoredInDb Or DeComplectationWindow.Doc.IsDraftOrDeleted) _
            And Mode <> DialogWindowMode.ViewMode
        If IsAllowAddRowAndNotViewMode Then
            Dim complectMaterial As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByCode(mComplectCode, True)

            If Not complectMaterial Is Nothing Then
                MTComplectPartsRows = BOS.Data().GetMTComplectsPartsDataProvider(complectMaterial.MTID).Execute(Nothing)
            End If
        End If
        Me.Owner = DeComplectationWindow
        doc = DeComplectationWindow.Doc
        mSourceRow = SourceRow
        Caption = BusinessObjects.Resources.Resources.MTComplectPart

        HelpId = DeComplectationWindow.HelpID
    End Sub

#End Region
#Region "Public Methods"

    Public Overloads Function Invoke() As Boolean?

        ' The editors are created here, before ShowDialog, because the WindowActivated handler
        ' fills them.
        DD_MTCode = AddDropDownControl("MTCode", Core.Resources.Code, New Directories.MaterialsDataView(False, True, True), True, True, False, True, 12)

        TE_MTName = AddStringControl("MTName", Core.Resources.Name, 200, , True)
        TE_MTName.IsReadOnly = True

        TE_MTUnit = AddStringControl("UnitBrief", Core.Resources.Unit, 6, , True)
        TE_MTUnit.IsReadOnly = True

        CE_Quantity = AddNumericControl("Quantity", Core.Resources.Quantity, 14, 4, True)

        CE_PricePart = AddNumericControl("PricePart", BusinessObjects.Resources.Resources.SummaPart, DecimalExtension.Size17With3D, 3, True)
        CE_SummPart = AddNumericControl("SummPart", BusinessObjects.Resources.Resources.SummPart, DecimalExtension.Size17With3D, 3, True)

        DD_AccCode = AddDropDownControl("SyntAcc", Core.Resources.Account, New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, If(BOS.Params.ShowPartIdentAccounts, ChartOfAccountsPartnerIdentType.All, ChartOfAccountsPartnerIdentType.AllExceptPartnerIdent), "", "", , True),
                                       True, False, False, True, -1)

        Return ShowDialog()
    End Function

    Private Sub DecomplectationRow_WindowActivated(window As DialogWindow) Handles MyBase.WindowActivated
        IsEditableMode = False
        If Not mSourceRow Is Nothing Then
            With mSourceRow
                If Mode = DialogWindowMode.NewMode Then
                    ' A source row in new mode acts as a template: its values are copied, but the
                    ' row gets a fresh ID and mOldItemCode stays empty.
                    mRowID = mMaxRowID
                Else
                    mRowID = .RowID
                    mOldItemCode = .MTCode
                End If

                DD_MTCode.Code = .MTCode
                TE_MTName.Text = .MTName
                TE_MTUnit.Text = .UnitBrief

                mSourceItemID = .MTID

                CE_Quantity.Value = .Quantity
                ' Units with fractions allow 14 digits with 4 decimals; other units allow 9 digits
                ' and no decimals.
                CE_Quantity.Mask = DecimalExtension.GetCurrencyFormat(If(.UnitFraction, 14S, 9S), If(.UnitFraction, 4S, 0S))
                CE_PricePart.Value = .PricePart

                CE_SummPart.Value = .SummaPart
                DD_AccCode.Code = .SyntAcc

                ' Skipped in view mode, where MTComplectPartsRows is Nothing anyway.
                If Not String.IsNullOrWhiteSpace(DD_MTCode.Code) AndAlso Mode <> DialogWindowMode.ViewMode Then
                    mMTComplectsRow = GetComplectPartsRowBySourceID(mSourceItemID)
                End If

                If Not IsAllowAddRowAndNotViewMode Then
                    SetReadOnly()
                End If

            End With
        Else
            If Mode = DialogWindowMode.NewMode Then
                mRowID = mMaxRowID
            End If
            mSourceItemID = -1
        End If
        SetFocus(DD_MTCode, True)

        ' Only from here on do user edits trigger recalculation and material reloads.
        IsEditableMode = True
    End Sub

    Private Sub SetReadOnly()
        DD_MTCode.IsReadOnly = True
        TE_MTName.IsReadOnly = True
        TE_MTUnit.IsReadOnly = True

        CE_Quantity.IsReadOnly = True
        CE_PricePart.IsReadOnly = True
        CE_SummPart.IsReadOnly = True
        DD_AccCode.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Unlike EditValueChanged, this path reloads material data without checking IsEditableMode.
    ''' </summary>
    Private Sub DD_MTCode_EditAdditionalValueChanged(sender As Object) Handles DD_MTCode.EditAdditionalValueChanged
        UpdateMaterialData()
    End Sub

    Private Sub DD_MTCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_MTCode.EditValueChanged
        ' An empty or failed code clears the fields taken from the material and drops the material
        ' link. A valid code set while IsEditableMode is False (during activation) keeps the
        ' stored values instead of reloading them.
        If Not String.IsNullOrWhiteSpace(DD_MTCode.Code) AndAlso DD_MTCode.DoValidate Then
            If IsEditableMode Then
                UpdateMaterialData()
            End If
        Else
            TE_MTName.Text = ""
            TE_MTUnit.Text = ""
            DD_AccCode.Code = ""
            mSourceItemID = -1
            mMTComplectsRow = Nothing
        End If
    End Sub

    Private Sub UpdateMaterialData()
        Try
            Dim material As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByCode(DD_MTCode.Code, True)

            If material Is Nothing Then
                Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_MTCode.Code))
            End If
            With material
                IsEditableMode = False

                mSourceItemID = .MTID
                TE_MTName.Text = .Caption
                TE_MTUnit.Text = .UnitBrief

                ' Defaults come from the matching part row. For example, part QTY 2 with complect
                ' quantity 3 gives quantity 6 (rounded to 4 decimals), with the part's SummPart as
                ' price.
                mMTComplectsRow = GetComplectPartsRowBySourceID(mSourceItemID)
                If Not mMTComplectsRow Is Nothing Then
                    CE_Quantity.EditValue = (mMTComplectsRow.QTY * mComplectQuantity).RoundAs(4)
                    CE_PricePart.EditValue = mMTComplectsRow.SummPart
                Else
                    CE_Quantity.EditValue = 0D
                    CE_PricePart.EditValue = 0D
                End If

                ' Still inside the suppressed block, so this sum does not trigger the
                ' back-calculation of price. For example, price 1.25 × quantity 6 = 7.5, rounded
                ' to 3 decimals.
                CE_SummPart.EditValue = (CE_PricePart.Value * CE_Quantity.Value).RoundAs(3)
                CE_SummPart.DoValidate()
                DD_AccCode.Code = .SyntAcc
                IsEditableMode = True
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Linear search that returns the first part whose MTSourceID matches, or Nothing when no parts
    ''' were loaded or none match.
    ''' </summary>
    Private Function GetComplectPartsRowBySourceID(SourceID As Integer) As MTComplectsPartsRow
        Dim result As MTComplectsPartsRow = Nothing
        If Not MTComplectPartsRows Is Nothing Then
            For Each PartRow In MTComplectPartsRows
                If PartRow.MTSourceID = SourceID Then
                    result = PartRow
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    Private Sub CE_Quantity_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_Quantity.EditValueChanged
        ' Sum = price × quantity, rounded to 3 decimals. The flag is cleared around the update so
        ' the sum handler does not recompute price in turn.
        If Not e.NewValue Is Nothing AndAlso IsEditableMode Then
            IsEditableMode = False
            CE_SummPart.EditValue = (CE_PricePart.Value * CE_Quantity.Value).RoundAs(3)
            CE_SummPart.DoValidate()
            IsEditableMode = True
        End If

    End Sub

    Private Sub CE_PricePart_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_PricePart.EditValueChanged
        If Not e.NewValue Is Nothing AndAlso IsEditableMode Then
            IsEditableMode = False

            ' Same rule as for a quantity change: a new price recomputes the sum from price ×
            ' quantity.
            CE_SummPart.EditValue = (CE_PricePart.Value * CE_Quantity.Value).RoundAs(3)
            CE_SummPart.DoValidate()
            IsEditableMode = True
        End If

    End Sub

    Private Sub CE_SummPart_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_SummPart.EditValueChanged
        If Not e.NewValue Is Nothing AndAlso IsEditableMode Then
            ' Reverse direction: price = sum / quantity, rounded to 3 decimals (sum 10, quantity 3
            ' gives 3.333). It is skipped when quantity is zero or less, which avoids dividing by
            ' zero.
            If CE_Quantity.Value > 0 Then
                IsEditableMode = False
                CE_PricePart.EditValue = (CE_SummPart.Value / CE_Quantity.Value).RoundAs(3)
                CE_PricePart.DoValidate()
                IsEditableMode = True
            End If
        End If

    End Sub

    Private Sub DecomplectationRow_WindowValidation(window As DialogWindow, args As DialogWindowValidationArgs) Handles MyBase.WindowValidation

        Try
            ' A part may not be the complect material itself; codes are compared after trimming.
            If DD_MTCode.Code.Trim = mComplectCode.Trim Then
                Throw New ASException(BusinessObjects.Resources.Resources.InvalidCodeInMTComplectation)
            End If

            For Each mDRow As MTDecomplectationSpecificationRow In mMTDecomplectationList
                If RTrim(DD_MTCode.Code) = RTrim(mDRow.MTCode) Then
                    ' AndAlso binds tighter than OrElse. In new mode any row with the same code
                    ' asks; in edit mode it asks only when another row has the code and the code
                    ' was changed. Answering No leaves without writing anything.
                    If mDRow.RowID <> mRowID AndAlso Mode = DialogWindowMode.EditMode AndAlso
                    RTrim(DD_MTCode.Code) <> RTrim(mOldItemCode) OrElse Mode = DialogWindowMode.NewMode Then
                        If MessageBox.Show(String.Format(BusinessObjects.Resources.Resources.MTCodeRepeatedInList, DD_MTCode.Code.Trim), CommonConst.ProgramName(), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.Yes) = System.Windows.MessageBoxResult.No Then
                            Return
                        End If
                    End If
                End If
            Next

            ' In edit mode the existing row object, already in the list, is updated in place, so
            ' it is not added again.
            Dim sRow As MTDecomplectationSpecificationRow
            If Mode = DialogWindowMode.NewMode Then
                sRow = New MTDecomplectationSpecificationRow(doc)
            Else
                sRow = mSourceRow
            End If
            Dim rArgs As New DocumentGridAddingRowEventArgs(mMTDecomplectationGrid)
            With sRow
                ' The material is read again from the cache; name, unit and account are taken from
                ' it, while quantity, price and sum come from the editors.
                Dim material As MaterialsCacheRow = BOS.Cache.Materials().GetMaterialByCode(DD_MTCode.Code, True)
                If material Is Nothing Then
                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_MTCode.Code))
                End If
                .MTID = material.MTID
                .MTCode = material.MTCode
                .MTName = material.Caption
                .UnitBrief = material.UnitBrief
                .SyntAcc = material.SyntAcc
                .Quantity = CE_Quantity.Value
                .PricePart = CE_PricePart.Value
                .SummaPart = CE_SummPart.Value

                If Mode = DialogWindowMode.NewMode Then
                    ' The row takes the reserved ID, then the counter moves on for a possible Next
                    ' entry.
                    .RowID = mRowID
                    mMaxRowID += 1
                    AddedRows += 1
                    ' The new row is appended only once its fields are filled, so a failed
                    ' save leaves no empty row, and its index is the last one.
                    mMTDecomplectationList.Add(sRow)
                    rArgs.rowNumber = mMTDecomplectationList.Count - 1
                    mMTDecomplectationGrid.InnerAddRow(rArgs)
                End If
            End With
            ' Runs in both modes, so grid totals reflect added and edited rows alike.
            mMTDecomplectationGrid.Grid.UpdateTotalSummary()
            mMTDecomplectationGrid.View.CommitEditing()

        Catch ex As Exception
            Settings.ErrorHandler(ex)

            ' Marking the validation invalid keeps the dialog open; in new mode focus goes back to
            ' the code editor.
            args.isValid = False
            If Mode = DialogWindowMode.NewMode Then
                args.SetFocusWhenInvalidSave = DD_MTCode
            End If
        End Try

    End Sub

    Private Sub DecomplectationRow_NextPressed(window As DialogWindow) Handles MyBase.NextPressed
        ' Numbers are cleared with recalculation suppressed and the next row ID is reserved. Code,
        ' name, unit and account keep their values.
        IsEditableMode = False
        CE_Quantity.EditValue = 0D
        CE_PricePart.EditValue = 0D
        CE_SummPart.EditValue = 0D
        mRowID = mMaxRowID

        SetFocus(DD_MTCode, True)
        IsEditableMode = True
    End Sub


#End Region

End Class

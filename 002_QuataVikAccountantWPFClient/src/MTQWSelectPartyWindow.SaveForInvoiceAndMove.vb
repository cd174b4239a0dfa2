' Copies the dialog's editor values into a specification row of either an invoice or a stock-move
' document. In new mode each method creates a row bound to the current document, appends it to the
' matching list and returns its index through MTListCount. Otherwise it edits the source row in
' place. Both methods read the same editors and mRowID, so the form must be filled in before
' either is called.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports DevExpress.Xpf.Editors

Partial Public Class MTQWSelectPartyWindow
    Inherits DevExpress.Xpf.Core.DXWindow


#Region " Створення дочірніх форм "

#End Region


#Region " Видаткова накладна "

  ''' <summary>
  ''' In edit mode MTListCount is left as the caller passed it. In new mode mDocType picks the
  ''' owning document; if it matches neither type, the row passed in is the one added to the list.
  ''' </summary>
  Private Sub InnerSaveForIncoice(ByRef MTInvoiceRow As MTInvoiceRetail.MTInvoiceSpecificationRow, ByRef MTListCount As Integer)
    If mMode = DialogWindowMode.NewMode Then
      If (mDocType = DocumentType.MTInvoiceDoc) Then
        MTInvoiceRow = New MTInvoiceRetail.MTInvoiceSpecificationRow(mMTInvoiceDoc)
      ElseIf (mDocType = DocumentType.MTInvoiceRetailDoc) Then
        MTInvoiceRow = New MTInvoiceRetail.MTInvoiceSpecificationRow(mMTInvoiceRetailDoc)
      End If
      mMTInvoicesList.Add(MTInvoiceRow)
      MTListCount = mMTInvoicesList.Count - 1

    Else
      MTInvoiceRow = mMTInvoiceSourceRow
    End If

    With MTInvoiceRow
      .ItemType = DD_ItemType.Code
      .Storage = DD_Storage.Code
      .ItemCode = DD_ItemCode.Code

      ' The item type picks the catalogue lookup: "1" is a material, "2" a service, "3" an
      ' inventory number. Each lookup sets ItemID from its own ID and copies ItemCode into its own
      ' code field. Any other type sets only the fields below.
      Select Case .ItemType
        Case "1"
          Dim mMaterial As New Material(BOS, DD_ItemCode.Code, False, True)
          .MTID = mMaterial.MTID : .ItemID = .MTID : .MTCode = .ItemCode
          .VAT = mMaterial.VAT : .UnitFraction = mMaterial.UnitFraction : .ExpenseMethod = mMaterial.ExpenseMethod

        Case "2"
          Dim mService As New Service(BOS, DD_ItemCode.Code, False, True)
          .ServID = mService.ServID : .ItemID = .ServID : .VAT = mService.VAT : .ServCode = .ItemCode
          .UnitFraction = mService.UnitFraction : .ExpenseMethod = "" : .EnvFeePercent = 0

        Case "3"
          Dim mInvNum As New InvNum(BOS, DD_ItemCode.Code)
          .InvNumID = mInvNum.InvNumID : .ItemID = .InvNumID : .InvNumCode = .ItemCode
          .UnitFraction = False : .ExpenseMethod = "" : .EnvFeePercent = 0

      End Select

      .EnvFeeSumma = 0

      .ItemName = TE_ItemName.Text
      .UnitBrief = TE_Unit.Text
      .Quantity = CE_Quantity.Value
      .InitPrice = CE_InitPrice.Value

      ' Without a discount the price equals the initial price, and Discount keeps its earlier
      ' value.
      If mIsUseDiscount Then
        .Discount = CE_DiscountPercent.Value
        .Price = CE_DiscountPrice.Value
      Else
        .Price = .InitPrice
      End If

      .Summa = CE_Summa.Value
      ' The VAT flag from the lookup stays unless VAT editing is enabled.
      If mIsEnableVAT Then .VAT = CHK_VAT.IsChecked.Value

      .ExpenseSyntAcc = DD_ExpSyntAcc.Code
      .IncomeSyntAcc = DD_IncSyntAcc.Code

      ' Only materials carry a party selection method.
      If .ItemType = "1" Then
        .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault(), Core.Resources.PartySelected, Core.Resources.AutoSelection)
      Else
        .PartyMethod = ""
      End If


      .RowID = mRowID
    End With

  End Sub

#End Region


#Region " Переміщення запасів "

  Private Sub InnerSaveForMTMove(ByRef MTMoveRow As MTMove.MTMoveSpecificationRow, ByRef MTListCount As Integer)
    If mMode = DialogWindowMode.NewMode Then
      MTMoveRow = New MTMove.MTMoveSpecificationRow(mMTMoveDoc)
      mMTMoveList.Add(MTMoveRow)
      MTListCount = mMTMoveList.Count - 1

    Else
      MTMoveRow = mMTMoveSourceRow
    End If

    With MTMoveRow
      .MTCode = DD_ItemCode.Code

      ' The code read back from the material record replaces the code just taken from the
      ' drop-down.
      Dim mMaterial As New Material(BOS, DD_ItemCode.Code, False, True)
      .MTID = mMaterial.MTID : .MTCode = mMaterial.MTCode : .UnitFraction = mMaterial.UnitFraction : .ExpenseMethod = mMaterial.ExpenseMethod

      .MTName = TE_ItemName.Text
      .UnitBrief = TE_Unit.Text
      .Quantity = CE_Quantity.Value
      .IncomeSyntAcc = DD_IncSyntAcc.Code
      .PartyMethod = If(CHK_Party.IsChecked.GetValueOrDefault(), Core.Resources.PartySelected, Core.Resources.AutoSelection)
      .RowID = mRowID
    End With

  End Sub

#End Region


End Class

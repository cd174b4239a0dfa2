' Turns one imported XML element into a material income document, then saves it and records the
' outcome in a report list. Header children are copied onto the document. Each specification row
' has its material, unit and quantity checked, and its cost and totals derived. Partner and
' prepayment accounts are taken from the parameters and cleared when their currency does not fit
' the document. The document is stored inside a transaction, and the result is added as a row to
' RepRows while the counters passed by reference are updated.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Reporting
Imports QuataVik.Core.GE.Common
Imports System.Xml.Linq
Imports QuataVik.Accountant.BusinessObjects.Directories

Partial Public Class CommonServices
  Inherits CommonServicesBase

#Region "Import From AS Trade"

  ''' <summary>
  ''' Child elements are handled in document order, so some values must come first: VATType must
  ''' precede Specification for VAT to accumulate, and within a row Code must precede Unit and
  ''' Quantity, and Price must precede DiscountPrice. A bad date, number or Guid makes CDate, CDec
  ''' or New Guid throw, and the Catch turns that into a failure row.
  ''' </summary>
  Sub XMLImportTradeMTIncomeDoc6(ByVal Doc As XElement, ByVal RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)
    Dim myDoc = New MTIncomeGE(myBOS)
    Try
      With myDoc
        For Each item In Doc.Elements()
          Select Case item.Name.LocalName
            Case "DocumentDate"
              ' DocumentDate fills both the document date and the invoice date.
              .DocDate = CDate(item.Value)
              .InvoiceDate = CDate(item.Value)
            Case "DocumentNumber"
              .DocNum = item.Value.Trim()
            Case "Storage"
              .Storage = item.Value.Trim()
              ' A blank storage code, or one missing from the cache, aborts the import with a
              ' message.
              If String.IsNullOrWhiteSpace(.Storage) Then
                Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Storage))
              End If
              If IsNothing(myBOS.Cache.Storages().GetStorageByCode(.Storage, True)) Then
                Throw New ASException(String.Format(Resources.Resources.StorageNotExist, myDoc.Storage))
              End If
            Case "CurrencyCode"
              .CurrCode = item.Value.Trim()
            Case "CurrencyExchangeRate"
              .CurrExChngRate = CDec(item.Value)
            Case "CurrencyExchangeBase"
              .CurrExChngBase = CDec(item.Value)
            Case "VATType"
              .VATType = item.Value.Trim()
            Case "PartnerCode"
              .PartnerCode = item.Value.Trim()
              ' An unknown partner code is not an error; the code is kept and PartnerName stays
              ' unset.
              Dim myPartner = myBOS.Cache.Partners().GetPartnerByCode(.PartnerCode, True)
              If IsNothing(myPartner) Then
                Exit Select
              End If
              .PartnerName = myPartner.Caption
            Case "InvoiceNumber"
              .InvoiceNumber = item.Value.Trim()
            Case "Comment"
              .Comment = item.Value.Trim()
            Case "Trust"
              .Trust = item.Value.Trim()
            Case "MediatorCaption"
              .Mediator = item.Value.Trim()
            Case "Machine"
              .Machine = item.Value.Trim()
            Case "ChiefAccountant"
              .Chief = item.Value.Trim()
            Case "Allower"
              .Allower = item.Value.Trim()
            Case "Response"
              .Response = item.Value.Trim()
            Case "ISN"
              ' A blank ISN is ignored, but a malformed one throws.
              If Not String.IsNullOrWhiteSpace(item.Value) Then
                .OverWriteISN_OnlyForConvert = New Guid(item.Value.Trim())
              End If
            Case "Specification"
              ' i numbers rows from zero and ends as the row count, which becomes MaxRowId.
              Dim i As Integer = 0
              For Each subitem In item.Elements()
                Dim myRow = New MTIncome.MTIncomeSpecificationRow(myDoc)
                ' myMat is reset for each row, so Unit and Quantity checks only apply when Code
                ' came earlier in the same row.
                Dim myMat As MaterialsCacheRow = Nothing
                With myRow
                  For Each subsubItem In subitem.Elements()
                    Select Case subsubItem.Name.LocalName
                      Case "Code"
                        .MTCode = subsubItem.Value.Trim()
                        myMat = myBOS.Cache.Materials().GetMaterialByCode(.MTCode, True)
                        If IsNothing(myMat) Then
                          Exit Select
                        End If
                        .SyntAcc = myMat.SyntAcc
                      Case "Unit"
                        ' The unit is only compared when the material is known; a mismatch after
                        ' trimming throws.
                        If IsNothing(myMat) OrElse myMat.Unit.Trim() = subsubItem.Value.Trim() Then
                          Exit Select
                        End If
                        Throw New ASException(String.Format(Resources.Resources.QntUnitMismatch, myMat.MTCode, subsubItem.Value.Trim(), myMat.Unit.Trim()))
                      Case "Quantity"
                        .Quantity = CDec(subsubItem.Value).RoundAs(4)
                        If IsNothing(myMat) Then
                          Exit Select
                        End If
                        Dim myQntUnit = myBOS.Cache.QntUnits().GetQntUnitByCode(myMat.Unit, True)
                        ' Whole-number check: with a non-fractional unit, 3.0 passes because
                        ' Fix(3.0) = 3, while 2.5 throws. An unknown unit skips the check.
                        If IsNothing(myQntUnit) OrElse myQntUnit.Fraction OrElse .Quantity = Fix(.Quantity) Then
                          Exit Select
                        End If
                        Throw New ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, myMat.MTCode))
                      Case "Price"
                        .InitialCost = CDec(subsubItem.Value).RoundAs(4)
                      Case "Discount"
                        .Discount = CDec(subsubItem.Value).RoundAs(2)
                      Case "DiscountPrice"
                        .Cost = CDec(subsubItem.Value).RoundAs(4)
                        ' When Price is absent or zero, the discounted price becomes the initial
                        ' cost with no discount. For example, DiscountPrice 12.5 gives InitialCost
                        ' 12.5 and Discount 0.
                        If .InitialCost <> 0 Then
                          Exit Select
                        End If
                        .Discount = 0
                        .InitialCost = .Cost
                      Case "Amount"
                        .Summa = CDec(subsubItem.Value).RoundAs(2)
                        ' If no cost is known yet, it is derived from the amount. For example,
                        ' Summa 100 and Quantity 8 give Cost 12.5. A zero quantity skips this to
                        ' avoid dividing by zero, but the amount is still added to the document
                        ' total.
                        If .Cost = 0 AndAlso .Quantity <> 0 Then
                          .Cost = (.Summa / .Quantity).RoundAs(4)
                          .Discount = 0
                          .InitialCost = .Cost
                        End If
                        myDoc.Summ += .Summa
                      Case "VAT"
                        .VAT = CBool(subsubItem.Value.Trim())
                        ' VAT is summed only for VAT types "1" and "2", on rows flagged VAT with a
                        ' non-zero amount, rounded to 2 places.
                        If myDoc.VATType.Inlist("1", "2") AndAlso .VAT AndAlso .Summa <> 0 Then
                          myDoc.SummVAT += CalcVATAmountByType(.Summa, myDoc.VATType, 2)
                        End If
                    End Select
                  Next subsubItem
                  ' RowNum and RowID are set after all of the row's fields, from the same counter.
                  .RowNum = CShort(i)
                  .RowID = i
                End With
                i += 1
                .MTList.Add(myRow)
              Next subitem
              .MaxRowId = i
            Case "ShippingType"
              .ShippingType = item.Value.Trim()
            Case "ShippingAddressStart"
              .ShippingAddressStart = item.Value.Trim()
            Case "ShippingAddressEnd"
              .ShippingAddressEnd = item.Value.Trim()
            Case "TransportType"
              .TransportType = item.Value.Trim()
            Case "DriverID"
              .DriverID = item.Value.Trim()
            Case "DriverPerson"
              .DriverPerson = item.Value.Trim()
            Case "CarNumber"
              .CarNumber = item.Value.Trim()
            Case "ShippingTrailer"
              .ShippingTrailer = item.Value.Trim()
            Case "ShippingCostsType"
              .ShippingCostsType = item.Value.Trim()
            Case "ShippingCostsSumm"
              .ShippingCostsSumm = CDec(item.Value.Trim())
            Case "ShippingStartDate"
              ' An unparsable ShippingStartDate is skipped silently, unlike DocumentDate, which
              ' throws.
              If IsDate(item.Value.Trim()) Then
                .ShippingStartDate = CDate(item.Value.Trim())
              End If
            Case "SubmittPerson"
              .SubmittPerson = item.Value.Trim()
            Case "ReceiverPerson"
              .ReceiverPerson = item.Value.Trim()
            Case "WayBillN"
              .WayBillN = item.Value.Trim()
            Case "WayBillID"
              .WayBillID = item.Value.Trim()
            Case "InvoiceN"
              .InvoiceN = item.Value.Trim()
            Case "InvoiceID"
              .InvoiceID = item.Value.Trim()
            Case "RSWayBillState"
              .RSWayBillState = GECommon.SetRSWayBillState(item.Value.Trim())
            Case "RSWayBillStatus"
              .RSWayBillStatus = GECommon.SetRSWayBillStatus(item.Value.Trim())
            Case "RSInvoiceState"
              .RSInvoiceState = GECommon.SetRSInvoiceState(item.Value.Trim())
            Case "RSInvoiceStatus"
              .RSInvoiceStatus = GECommon.SetRSInvoiceStatus(item.Value.Trim())
          End Select
        Next item

        ' These accounts are chosen after the loop so that CurrCode is already known. An account
        ' whose currency list lacks the document currency is cleared; an account code missing from
        ' the cache is kept.
        .PartnerSyntAcc = myBOS.Params().CreditForMTAcc
        If Not String.IsNullOrWhiteSpace(.PartnerSyntAcc) Then
          Dim accountRow = myBOS.Cache.Accounts().GetAccountByCode(.PartnerSyntAcc, True)
          If Not IsNothing(accountRow) AndAlso Not accountRow.CurrString.Contains(.CurrCode) Then
            .PartnerSyntAcc = ""
          End If
        End If

        .PrePaymentSyntAcc = myBOS.Params().DepositMTAcc
        If Not String.IsNullOrWhiteSpace(.PrePaymentSyntAcc) Then
          Dim accountRow = myBOS.Cache.Accounts().GetAccountByCode(.PrePaymentSyntAcc, True)
          If Not IsNothing(accountRow) AndAlso Not accountRow.CurrString.Contains(.CurrCode) Then
            .PrePaymentSyntAcc = ""
          End If
        End If

        ' Store runs inside a transaction; if it throws, the Catch rolls it back.
        myBOS.BeginTrans()
        .Store(New StoreRequest With {.IsImported = True, .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment})
        myBOS.CommitTrans()
        ' The report identifies the document by its date in DDMMYY form followed by its number.
        RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes, .Type = Core.Resources.DocMTIncomeShort, .DocNumOrCode = myDoc.DocDate.FormatDDMMYY() & ", " & myDoc.DocNum, .Reason = ""})
        SuccImpCount += 1
      End With
    Catch ex As Exception
      ' Any failure during parsing, validation or storing lands here. A failure row carrying the
      ' exception message is added and MatchedCount is incremented instead of SuccImpCount.
      myBOS.RollBackTrans()
      If Not IsNothing(myDoc) Then
        RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No, .Type = Core.Resources.DocMTIncomeShort, .DocNumOrCode = myDoc.DocDate.FormatDDMMYY() & ", " & myDoc.DocNum,
                                                       .Reason = ex.Message})
        MatchedCount += 1
      End If
    End Try
  End Sub

#End Region

End Class

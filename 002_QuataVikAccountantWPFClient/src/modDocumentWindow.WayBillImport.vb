' Turns one waybill read from the RS service into a new MTInvoiceGE document that can be saved as
' an invoice. TryImportWayBills first rejects waybill types 4 and 6 and waybills with a negative
' status. For the rest it copies header data, maps waybill and linked-invoice states, adds one row
' per goods line, and resolves the buyer partner. It then computes totals and fills accounts and
' supplier details from the caller's arguments. Problems come back through ErrorMessage; the
' function returns Nothing unless the document was built.
Imports QuataVik.Core
Imports QuataVik.Core.UI.GE.GE

Partial Module modDocumentWindow

    ''' <summary>
    ''' Returns the built invoice, or Nothing when the waybill is rejected or an exception occurs;
    ''' in both cases ErrorMessage explains why. A returned invoice can still carry a non-empty
    ''' ErrorMessage when some goods lines failed, so callers must check both values.
    ''' </summary>
    Friend Function TryImportWayBills(ByVal eWayBill As Core.GE.eWayBills.WayBill,
                                      ByVal RSIdentityProvider As RSIdentityProvider,
                                      ByVal SupplierBusinessAddress As String,
                                      ByVal SupplierSettlAcc As String,
                                      ByVal SupplierMngPost As String,
                                      ByVal SupplierMngName As String,
                                      ByVal SupplierChiefAccPost As String,
                                      ByVal SupplierChiefAccName As String,
                                      ByVal VATSyntAcc As String,
                                      ByVal mQntUnitsRowList As List(Of BusinessObjects.Directories.QntUnitsRow),
                                      ByVal StorageCode As String,
                                      ByRef ErrorMessage As String) As BusinessObjects.MTInvoiceGE

        ' Reset so that a clean return leaves an empty message unless a goods line reports a
        ' problem later.
        ErrorMessage = ""
        Dim mMTInvoice As BusinessObjects.MTInvoiceGE
        ' Running row counter shared with AddMTToList across all goods lines; its final value
        ' becomes MaxRowId.
        Dim mRowId As Integer = 0
        Dim invoice As eInvoicing.Invoce = Nothing
        Try
            ' Types 4 and 6 are refused by name only: the matching resource text is formatted into
            ' the message, no document is created, and the function falls through to Return
            ' Nothing.
            If CShort(eWayBill.Type).Inlist(4, 6) Then

                Dim ShippingType As String = ""

                If eWayBill.Type = 4 Then
                    ShippingType = Core.GE.Resources.Distribution
                ElseIf eWayBill.Type = 6 Then
                    ShippingType = Core.GE.Resources.SubWayBill
                End If
                ErrorMessage = String.Format(Core.GE.Resources.ShippingTypeNotSupport, ShippingType)
            ElseIf eWayBill.Status < 0 Then
                ' - փաստաթուղթը հաստատված չէ
                ErrorMessage = Core.GE.Resources.DocumentIsCanceled
            Else
                mMTInvoice = New BusinessObjects.MTInvoiceGE(Main.BOS)
                ' The third argument is True only for waybill status 2; header fields such as
                ' WayBillN are filled by this call before DocNum reads them.
                InheritFromRSWayBillToInvoice(eWayBill, mMTInvoice, eWayBill.Status = 2)

                With mMTInvoice
                    .DocNum = .WayBillN.ToString.Trim

                    '* Եթե ստատուսը դեռ սահմանված չէ ընդունելֆմ կամ չեղարկված ենք համարում
                    If eWayBill.Status <= 0 Then
                        ' A status of 0 is imported as a draft; for positive statuses the state
                        ' set by InheritFromRSWayBillToInvoice is kept.
                        If eWayBill.Status = 0 Then ' Սևագիր
                            .RSWayBillState = Core.GE.Common.RSWayBillStates.DraftState
                        Else ' Ջնջված  Սպասարկող ծառայությունը սահմանում է 0 դեռ գործարքաթուղթը կարող է չեղարկված լինել սա թեև դեռ ծանուցված չէ
                            .RSWayBillState = Core.GE.Common.RSWayBillStates.CanceledState
                        End If
                    End If

                    ' Confirmation takes priority over the state; if the waybill is neither
                    ' confirmed nor active or closed, RSWayBillStatus is left as it was already
                    ' set.
                    If eWayBill.IsConfirmed Then
                        .RSWayBillStatus = Core.GE.Common.RSWayBillStatuses.ConfirmedStatus
                    ElseIf .RSWayBillState = Core.GE.Common.RSWayBillStates.ActiveState Then
                        .RSWayBillStatus = Core.GE.Common.RSWayBillStatuses.OnTheWay
                    ElseIf .RSWayBillState = Core.GE.Common.RSWayBillStates.ClosedState Then
                        .RSWayBillStatus = Core.GE.Common.RSWayBillStatuses.OnTheWay
                    End If

                    ' An InvoiceId of 0 means no linked tax invoice, so all invoice fields keep
                    ' their defaults.
                    If eWayBill.InvoiceId <> 0 Then
                        .InvoiceID = eWayBill.InvoiceId.ToString
                        invoice = GetInvoice(RSIdentityProvider, eWayBill.InvoiceId, False, False, False)
                        If invoice IsNot Nothing Then
                            ' The displayed invoice number is the trimmed series, with the number
                            ' appended only when it is positive; for example, series "AB" and
                            ' number 123 give "AB 123", while number 0 gives just "AB".
                            .InvoiceN = invoice.Series.Trim
                            If invoice.Number > 0 Then .InvoiceN = .InvoiceN & " " & invoice.Number.ToString
                            ' Each RS invoice status code maps to a pair of state and status.
                            ' Codes not listed here, such as 5 or 6, leave both fields unchanged.
                            Select Case invoice.Status
                                Case 0
                                    .RSInvoiceState = Core.GE.Common.RSInvoiceStates.CreatedState
                                    .RSInvoiceStatus = Core.GE.Common.RSInvoiceStatuses.Received


                                Case 1
                                    .RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
                                    .RSInvoiceStatus = Core.GE.Common.RSInvoiceStatuses.Received


                                Case 4

                                    .RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
                                    .RSInvoiceStatus = Core.GE.Common.RSInvoiceStatuses.ConfirmedStatus

                                Case 2, 3
                                    .RSInvoiceState = Core.GE.Common.RSInvoiceStates.SendedToBuyerState
                                    .RSInvoiceStatus = Core.GE.Common.RSInvoiceStatuses.ConfirmedStatus

                                Case 7
                                    .RSInvoiceState = Core.GE.Common.RSInvoiceStates.CanceledState
                                    .RSInvoiceStatus = Core.GE.Common.RSInvoiceStatuses.Received

                                Case 8
                                    .RSInvoiceState = Core.GE.Common.RSInvoiceStates.CanceledState
                                    .RSInvoiceStatus = Core.GE.Common.RSInvoiceStatuses.ConfirmedStatus

                                Case -1
                                    .RSInvoiceState = Core.GE.Common.RSInvoiceStates.DeletedState
                                    .RSInvoiceStatus = Core.GE.Common.RSInvoiceStatuses.Received

                            End Select

                        Else
                            ' A linked invoice that cannot be fetched aborts the whole import; the
                            ' Catch block turns this into ErrorMessage and the function returns
                            ' Nothing.
                            Throw New QuataVik.Core.ASException(Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
                        End If

                    End If

                    .ShippingType = eWayBill.Type.ToString

                    ' Comparing a number with Nothing in VB compares it with zero, so a transport
                    ' type of 0 is stored as an empty string.
                    If eWayBill.TransportType <> Nothing Then
                        .TransportType = eWayBill.TransportType.ToString
                        ' Only type 4 carries free text, which is copied as the transport caption.
                        If eWayBill.TransportType = 4 Then
                            .TransportOtherCaption = eWayBill.TransportText.Trim()
                        End If
                    Else
                        .TransportType = ""
                    End If


                    .CarNumber = eWayBill.CarNumber

                    .ShippingCostsSumm = eWayBill.TransportCost

                    .ShippingAddressStart = eWayBill.StartAddress
                    .ShippingAddressEnd = eWayBill.EndAddress


                    mMTInvoice.Storage = StorageCode

                    If eWayBill.TransportCostPayer <> Nothing Then
                        ' The payer codes are swapped: RS payer 2 becomes "1" and any other
                        ' non-zero payer becomes "2"; a payer of 0 leaves ShippingCostsType
                        ' untouched.
                        .ShippingCostsType = If(eWayBill.TransportCostPayer = 2, CStr(1), CStr(2))
                    End If

                    .SubmittPerson = eWayBill.ReceptionInfo
                    .ReceiverPerson = eWayBill.ReceiverInfo
                    .Comment = eWayBill.Comment

                    ' A buyer whose TIN the service does not verify is marked foreign; the same
                    ' rule applies to the driver below.
                    .BuyerForeign = Not eWayBill.CheckBuyerTIN
                    mMTInvoice.BuyerTaxCode = eWayBill.BuyerTIN
                    mMTInvoice.BuyerName = eWayBill.BuyerName
                    ' The buyer's business address is taken from the delivery end address, because
                    ' the waybill supplies no separate buyer address.
                    mMTInvoice.BuyerBusinessAddress = .ShippingAddressEnd
                    .DriverID = eWayBill.DriverTIN
                    .DriverPerson = eWayBill.DriverName
                    .DriverForeign = Not eWayBill.CheckDriverTIN

                    For Each Goods In eWayBill.Goods
                        ' A failing line is skipped but does not stop the import. Most branches
                        ' below overwrite ErrorMessage, so usually only the last failing line's
                        ' message survives.
                        If Not AddMTToList(mQntUnitsRowList, mMTInvoice, Goods, mRowId, False, False) Then
                            If String.IsNullOrWhiteSpace(Goods.BarCode) Then
                                If Goods.UnitText Is Nothing OrElse String.IsNullOrWhiteSpace(Goods.UnitText) Then
                                    ' The unit message is set only when UnitId is not positive and
                                    ' is not 99; the empty-barcode text is then appended in either
                                    ' case.
                                    If Goods.UnitId <> 99 AndAlso Goods.UnitId <= 0 Then ErrorMessage = String.Format(Core.Resources.FieldIsEmpty, BusinessObjects.Resources.Resources.QntUnit)
                                    ErrorMessage &= " " & String.Format(Core.Resources.FieldIsEmpty, Core.Resources.BarCode)
                                Else
                                    ErrorMessage = String.Format(BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, BusinessObjects.Resources.Resources.QntUnit, If(Goods.UnitText Is Nothing, "", Goods.UnitText.Trim), Core.Resources.MeasureUnits)
                                End If
                            Else
                                ' Barcodes longer than 20 characters after trimming are reported
                                ' as too long instead of as unknown materials.
                                If Goods.BarCode.Trim.Length > 20 Then
                                    ErrorMessage = String.Format(Core.Resources.FieldLengthExceeded, Core.Resources.BarCode, Goods.BarCode.Trim, 20S)
                                Else
                                    ErrorMessage = String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, Goods.BarCode.Trim)
                                End If
                            End If

                        End If
                    Next
                    .MaxRowId = mRowId
                    ' The VAT type defaults to "2" and switches to "3" only when the buyer is
                    ' found as a partner who is not a VAT payer; if no partner is found, BuyerCode
                    ' stays unset.
                    .VATType = "2"

                    Dim b As BusinessObjects.Partner = GetPartnerDoc(.BuyerTaxCode, .BuyerName, .ShippingAddressEnd, False, "")
                    If b IsNot Nothing Then
                        .BuyerCode = b.PartCode
                        If Not b.VATPayer Then .VATType = "3"
                    End If

                    ' Called after every row is added and VATType is final, so the totals are
                    ' computed from those final values.
                    CalcSummAndSummVAT(mMTInvoice)

                    Dim SaleDbAccount = Main.BOS.Params.SaleDbAccount
                    ' Account defaults from the global parameters replace the inherited values
                    ' only when they are non-blank.
                    If Not String.IsNullOrWhiteSpace(SaleDbAccount) Then .BuyerSyntAcc = SaleDbAccount

                    Dim PrePaymentSyntAcc = Main.BOS.Params.GetDepositAcc
                    If Not String.IsNullOrWhiteSpace(PrePaymentSyntAcc) Then .PrePaymentSyntAcc = PrePaymentSyntAcc

                    .SupplierBusinessAddress = SupplierBusinessAddress
                    .SupplierSettlAcc = SupplierSettlAcc
                    .SupplierMngPost = SupplierMngPost
                    .SupplierMngName = SupplierMngName
                    .SupplierChiefAccPost = SupplierChiefAccPost
                    .SupplierChiefAccName = SupplierChiefAccName

                    .VATSyntAcc = VATSyntAcc

                End With

                Return mMTInvoice
            End If

        Catch ex As Exception
            ' Any exception, including the missing-invoice one above, ends up here; its message
            ' replaces any goods-line errors already collected.
            ErrorMessage = ex.Message
        End Try
        Return Nothing
    End Function

End Module

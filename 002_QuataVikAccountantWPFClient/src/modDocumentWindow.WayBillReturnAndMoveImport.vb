' Builds local accounting documents from electronic waybills fetched through the RS identity
' provider: a customer-return document and a material move document. Both import functions follow
' the same path. They reject canceled waybills, copy the header through an Inherit helper, then
' map the waybill state and status and copy the transport, driver and comment fields. Each good is
' then passed to a row helper that finds or creates the material. A shared RowID counter is passed
' by reference so that rows are numbered consecutively and MaxRowId can be set afterwards. A good
' that cannot be added writes to ErrorMessage but does not stop the loop.
Imports System.Linq
Imports System.Web.Services.Description
Imports QuataVik.Accountant.WPFClient.Services.Cloud
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Windows
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.Docs
Imports QuataVik.Core.GE
Imports QuataVik.Core.UI.GE.GE
Imports Arm.Systems.Saft.GE
Imports System.Reflection
Imports Arm.Systems.Saft
Imports Arm.Systems.Saft.Transfer
Imports DevExpress.CodeParser
Imports System.ServiceModel
Imports QuataVik.AccountantGE.BusinessObjects.Requests
Imports DevExpress.Mvvm.Native
Imports System.Xml.Serialization
Imports DevExpress.Internal
Imports System.ComponentModel.Design
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit.Layout
Imports QuataVik.Accountant.BusinessObjects.Directories.DirectoriesLists
Imports QuataVik.Accountant.WPFClient.Services
Imports QuataVik.AccountantGE.BusinessObjects
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.GE.eWayBills

Partial Module modDocumentWindow

    ''' <summary>
    ''' Returns a filled return-from-customer document, or Nothing with ErrorMessage set. That
    ''' happens when the waybill is canceled or when any step throws, including a linked invoice
    ''' that cannot be fetched.
    ''' </summary>
    Friend Function TryImportMTRetFromCustWayBills(eWayBill As eWayBills.WayBill, RSIdentityProvider As RSIdentityProvider, SupplierBusinessAddress As String, SupplierSettlAcc As String,
                                             SupplierMngPost As String, SupplierMngName As String, SupplierChiefAccPost As String, SupplierChiefAccName As String,
                                             VATSyntAcc As String, mQntUnitsRowList As List(Of QntUnitsRow),
                                             StorageCode As String, ByRef ErrorMessage As String) As MTReturnFromCustomer

        ' Row counter handed ByRef to AddMTToList, which uses it as the row ID and then increments
        ' it. After the loop it equals the number of rows added.
        Dim RowID As Integer = 0
        Dim RSInvoice As eInvoicing.Invoce = Nothing
        ErrorMessage = ""
        Try
            ' A negative status builds nothing; control falls through to the final Return Nothing
            ' with the canceled message.
            If eWayBill.Status < 0 Then
                ErrorMessage = Core.GE.Resources.DocumentIsCanceled
            Else
                Dim myRetFromCustomer As New MTReturnFromCustomer(Main.BOS)
                With myRetFromCustomer

                    ' The last argument is True only when the waybill status is exactly 2.
                    InheritFromRSWayBillToInvoice(eWayBill, myRetFromCustomer, eWayBill.Status = 2)

                    .DocNum = .WayBillN.ToString.Trim
                    ' Status 0 forces the draft state; for positive statuses the state is left as
                    ' the Inherit call set it.
                    If eWayBill.Status <= 0 Then
                        If eWayBill.Status = 0 Then
                            .RSWayBillState = RSWayBillStates.DraftState
                        Else
                            .RSWayBillState = RSWayBillStates.CanceledState
                        End If
                    End If
                    ' Confirmation takes priority; otherwise both active and closed states map to
                    ' OnTheWay, and any other state leaves the status unchanged.
                    If eWayBill.IsConfirmed Then
                        .RSWayBillStatus = RSWayBillStatuses.ConfirmedStatus
                    ElseIf .RSWayBillState = RSWayBillStates.ActiveState Then
                        .RSWayBillStatus = RSWayBillStatuses.OnTheWay
                    ElseIf .RSWayBillState = RSWayBillStates.ClosedState Then
                        .RSWayBillStatus = RSWayBillStatuses.OnTheWay
                    End If
                    ' An InvoiceId of 0 means no linked invoice. A nonzero id whose invoice cannot
                    ' be fetched throws, and the catch turns the whole import into a failure.
                    If eWayBill.InvoiceId <> 0 Then
                        .InvoiceID = eWayBill.InvoiceId.ToString
                        RSInvoice = GetInvoice(RSIdentityProvider, eWayBill.InvoiceId, False, False, False)
                        If RSInvoice Is Nothing Then
                            Throw New ASException(Core.GE.Resources.InvoiceDocumentAbsentInRSGE)
                        Else
                            ' Invoice number is the trimmed series plus the number when it is
                            ' positive, e.g. series "AB" and number 15 give "AB 15", while number
                            ' 0 gives just "AB".
                            .InvoiceN = RSInvoice.Series.Trim
                            If RSInvoice.Number > 0 Then .InvoiceN &= " " & RSInvoice.Number.ToString
                            ' Forwarded, Rejected, Confirmed and Proposed all map to the
                            ' confirmed-plus state with confirmed status; ConfirmedPlus maps to
                            ' the created state with confirmed status. Statuses not listed leave
                            ' both fields unset.
                            Select Case RSInvoice.Status
                                Case eInvoicing.InvoiceStatus.Draft
                                    .RSInvoiceState = RSInvoiceStates.CreatedState
                                    .RSInvoiceStatus = RSInvoiceStatuses.None
                                Case eInvoicing.InvoiceStatus.Forwarded
                                    .RSInvoiceState = RSInvoiceStates.ConfirmedPlusState
                                    .RSInvoiceStatus = RSInvoiceStatuses.ConfirmedStatus
                                Case eInvoicing.InvoiceStatus.Rejected
                                    .RSInvoiceState = RSInvoiceStates.ConfirmedPlusState
                                    .RSInvoiceStatus = RSInvoiceStatuses.ConfirmedStatus
                                Case eInvoicing.InvoiceStatus.Confirmed, eInvoicing.InvoiceStatus.Proposed
                                    .RSInvoiceState = RSInvoiceStates.ConfirmedPlusState
                                    .RSInvoiceStatus = RSInvoiceStatuses.ConfirmedStatus
                                Case eInvoicing.InvoiceStatus.Revoked
                                    .RSInvoiceState = RSInvoiceStates.CreatedState
                                    .RSInvoiceStatus = RSInvoiceStatuses.None
                                Case eInvoicing.InvoiceStatus.ConfirmedPlus
                                    .RSInvoiceState = RSInvoiceStates.CreatedState
                                    .RSInvoiceStatus = RSInvoiceStatuses.ConfirmedStatus
                                Case eInvoicing.InvoiceStatus.Deleted
                                    .RSInvoiceState = RSInvoiceStates.CanceledState
                                    .RSInvoiceStatus = RSInvoiceStatuses.None
                            End Select
                        End If
                    End If
                    .ShippingType = eWayBill.Type.ToString
                    ' A transport type of 0 clears the field; the free-text caption is copied only
                    ' for the Other type.
                    If eWayBill.TransportType <> 0 Then
                        .TransportType = eWayBill.TransportType.ToString
                        If eWayBill.TransportType = GEConst.TransportTypes.Other Then
                            .TransportOtherCaption = eWayBill.TransportText.Trim
                        End If
                    Else
                        .TransportType = ""
                    End If
                    .CarNumber = eWayBill.CarNumber
                    .ShippingCostsSumm = eWayBill.TransportCost
                    .ShippingAddressStart = eWayBill.StartAddress
                    .ShippingAddressEnd = eWayBill.EndAddress
                    .Storage = StorageCode
                    ' A payer of 0 leaves ShippingCostsType untouched; the supplier gives "1", and
                    ' any other nonzero payer gives "2".
                    If eWayBill.TransportCostPayer <> 0 Then
                        .ShippingCostsType = If(eWayBill.TransportCostPayer = GEConst.TransportCostPayer.Suplier, CStr(1), CStr(2))
                    End If
                    .SubmittPerson = eWayBill.ReceptionInfo
                    .ReceiverPerson = eWayBill.ReceiverInfo
                    .Comment = eWayBill.Comment
                    ' Foreign flags are the inverse of the TIN check flags. The buyer's business
                    ' address is taken from the shipping end address.
                    .BuyerForeign = Not eWayBill.CheckBuyerTIN
                    .BuyerTaxCode = eWayBill.BuyerTIN
                    .BuyerName = eWayBill.BuyerName
                    .BuyerBusinessAddress = .ShippingAddressEnd
                    .DriverID = eWayBill.DriverTIN
                    .DriverPerson = eWayBill.DriverName
                    .DriverForeign = Not eWayBill.CheckDriverTIN


                    ' Goods go through AddMTToList with IsReturn True, so each row also gets the
                    ' material's cost account. When a good fails, the message depends on what is
                    ' missing: no barcode, a unit text not found in the list, a barcode over 20
                    ' characters, or an unknown material. A later failing good replaces an earlier
                    ' message.
                    For Each GoodRow In eWayBill.Goods
                        If Not AddMTToList(mQntUnitsRowList, myRetFromCustomer, GoodRow, RowID, False, True) Then
                            If String.IsNullOrWhiteSpace(GoodRow.BarCode) Then
                                If GoodRow.UnitText Is Nothing OrElse String.IsNullOrWhiteSpace(GoodRow.UnitText) Then
                                    ' With no barcode and no unit text, a unit id of 0 gives the
                                    ' empty-unit message followed by the empty-barcode message.
                                    ' Unit id 99 skips the unit part, so only " " plus the
                                    ' empty-barcode message is appended to ErrorMessage.
                                    If GoodRow.UnitId <> 99 AndAlso GoodRow.UnitId <= 0 Then
                                        ErrorMessage = String.Format(Core.Resources.FieldIsEmpty, Accountant.BusinessObjects.Resources.Resources.QntUnit)
                                    End If
                                    ErrorMessage &= " " & String.Format(Core.Resources.FieldIsEmpty, Core.Resources.BarCode)
                                Else
                                    ErrorMessage = String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.QntUnit, If(GoodRow.UnitText Is Nothing, "", GoodRow.UnitText.Trim), Core.Resources.MeasureUnits)
                                End If
                            Else
                                If GoodRow.BarCode.Trim.Length > 20 Then
                                    ErrorMessage = String.Format(Core.Resources.FieldLengthExceeded, Core.Resources.BarCode, GoodRow.BarCode.Trim, CShort(20))
                                Else
                                    ErrorMessage = String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, GoodRow.BarCode.Trim)
                                End If
                            End If
                        End If
                    Next
                    .MaxRowId = RowID
                    ' VATType starts as "2" and becomes "3" only when a partner is found and is
                    ' not a VAT payer. When no partner is found it stays "2" and BuyerCode is not
                    ' set.
                    .VATType = "2"
                    Dim mPartner As Partner = GetPartnerDoc(.BuyerTaxCode, .BuyerName, .ShippingAddressEnd, False, "")
                    If Not mPartner Is Nothing Then
                        .BuyerCode = mPartner.PartCode
                        If Not mPartner.VATPayer Then .VATType = "3"
                    End If
                    ' This runs after the partner lookup, so the totals are computed under the
                    ' final VATType.
                    CalcSummAndSummVAT(myRetFromCustomer)
                    ' The sale debit account and the deposit account override the document's
                    ' values only when the parameters hold non-blank text.
                    Dim tmpAcc As String = Main.BOS.Params().SaleDbAccount
                    If Not String.IsNullOrWhiteSpace(tmpAcc) Then
                        .BuyerSyntAcc = tmpAcc
                    End If
                    Dim PrePaymentSyntAcc As String = Main.BOS.Params().GetDepositAcc
                    If Not String.IsNullOrWhiteSpace(PrePaymentSyntAcc) Then
                        .PrePaymentSyntAcc = PrePaymentSyntAcc
                    End If
                    ' Supplier details come directly from the caller's arguments and are assigned
                    ' last, after the totals.
                    .SupplierBusinessAddress = SupplierBusinessAddress
                    .SupplierSettlAcc = SupplierSettlAcc
                    .SupplierMngPost = SupplierMngPost
                    .SupplierMngName = SupplierMngName
                    .SupplierChiefAccPost = SupplierChiefAccPost
                    .SupplierChiefAccName = SupplierChiefAccName
                    .VATSyntAcc = VATSyntAcc

                End With
                Return myRetFromCustomer
            End If

        Catch ex As Exception
            ' Any exception, including the missing-invoice ASException, becomes the error text,
            ' and the function returns Nothing.
            ErrorMessage = ex.Message
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a material move document from a waybill. Unlike the return import, a canceled waybill
    ''' returns an empty new document rather than Nothing, so callers must check ErrorMessage as
    ''' well as the result.
    ''' </summary>
    Friend Function TryImportMTMoveWayBills(eWayBill As eWayBills.WayBill, RSIdentityProvider As RSIdentityProvider,
                                            SupplierChiefAccName As String, mQntUnitsRowList As List(Of QntUnitsRow),
                                            StorageExpenseCode As String, ByRef ErrorMessage As String) As MTMoveGE
        Dim myMTMove As MTMoveGE
        Dim RowID As Integer = 0
        ErrorMessage = ""

        Try
            myMTMove = New MTMoveGE(Main.BOS)
            With myMTMove
                If eWayBill.Status < 0 Then
                    ErrorMessage = Core.GE.Resources.DocumentIsCanceled
                    ' The document is returned before any waybill data is copied into it, with
                    ' only the canceled message set.
                    Return myMTMove
                End If
                ' The last argument is True only for waybill status 2, the same as in the return
                ' import.
                InheritFromRSWayBillToMTMove(eWayBill, myMTMove, eWayBill.Status = 2)

                .DocNum = .WayBillN.ToString.Trim
                If eWayBill.Status <= 0 Then
                    If eWayBill.Status = 0 Then
                        .RSWayBillState = RSWayBillStates.DraftState
                    Else
                        .RSWayBillState = RSWayBillStates.CanceledState
                    End If
                End If
                If eWayBill.IsConfirmed Then
                    .RSWayBillStatus = RSWayBillStatuses.ConfirmedStatus
                ElseIf .RSWayBillState = RSWayBillStates.ActiveState Then
                    .RSWayBillStatus = RSWayBillStatuses.OnTheWay
                ElseIf .RSWayBillState = RSWayBillStates.ClosedState Then
                    .RSWayBillStatus = RSWayBillStatuses.OnTheWay
                End If
                .ShippingType = eWayBill.Type.ToString
                If eWayBill.TransportType <> 0 Then
                    .TransportType = eWayBill.TransportType.ToString
                    If eWayBill.TransportType = GEConst.TransportTypes.Other Then
                        .TransportOtherCaption = eWayBill.TransportText.Trim
                    End If
                Else
                    .TransportType = ""
                End If
                .CarNumber = eWayBill.CarNumber
                .ShippingCostsSumm = eWayBill.TransportCost
                .ShippingAddressStart = eWayBill.StartAddress
                .ShippingAddressEnd = eWayBill.EndAddress
                .StorageExpense = StorageExpenseCode
                ' The expense storage comes from the caller, while the receiving storage is
                ' resolved from the waybill's end address.
                .StorageIncome = GetStorageCodeByAddress(.ShippingAddressEnd)
                ' Any nonzero cost payer gives "1" here, whereas the return import distinguishes
                ' supplier from other payers.
                If eWayBill.TransportCostPayer <> 0 Then
                    .ShippingCostsType = CStr(1)
                End If
                .SubmittPerson = eWayBill.ReceptionInfo
                .ReceiverPerson = eWayBill.ReceiverInfo
                .Comment = eWayBill.Comment
                .DriverID = eWayBill.DriverTIN
                .DriverPerson = eWayBill.DriverName
                .DriverForeign = Not eWayBill.CheckDriverTIN
                ' Same per-good error selection as in the return import, but rows are added
                ' through AddMTToMTMoveList.
                For Each GoodRow In eWayBill.Goods
                    If Not AddMTToMTMoveList(mQntUnitsRowList, myMTMove, GoodRow, RowID) Then
                        If String.IsNullOrWhiteSpace(GoodRow.BarCode) Then
                            If GoodRow.UnitText Is Nothing OrElse String.IsNullOrWhiteSpace(GoodRow.UnitText) Then
                                If GoodRow.UnitId <> 99 AndAlso GoodRow.UnitId <= 0 Then
                                    ErrorMessage = String.Format(Core.Resources.FieldIsEmpty, Accountant.BusinessObjects.Resources.Resources.QntUnit)
                                End If
                                ErrorMessage &= " " & String.Format(Core.Resources.FieldIsEmpty, Core.Resources.BarCode)
                            Else
                                ErrorMessage = String.Format(Accountant.BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, Accountant.BusinessObjects.Resources.Resources.QntUnit, If(GoodRow.UnitText Is Nothing, "", GoodRow.UnitText.Trim), Core.Resources.MeasureUnits)
                            End If
                        Else
                            If GoodRow.BarCode.Trim.Length > 20 Then
                                ErrorMessage = String.Format(Core.Resources.FieldLengthExceeded, Core.Resources.BarCode, GoodRow.BarCode.Trim, CShort(20))
                            Else
                                ErrorMessage = String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, GoodRow.BarCode.Trim)
                            End If
                        End If
                    End If
                Next
                .MaxRowId = RowID
                ' The move document's Chief field receives the supplier's chief accountant name.
                .Chief = SupplierChiefAccName
            End With
            Return myMTMove
        Catch ex As Exception
            ' Exceptions become the error text and Nothing is returned; a canceled waybill, by
            ' contrast, returns a document.
            ErrorMessage = ex.Message
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds one specification row for a waybill good and returns False only when no material can be
    ''' found or created; a rejected row is not added and the counter is not advanced. The document
    ''' must actually be an MTInvoiceRetail, because Storage and MTList are reached through a CType
    ''' cast.
    ''' </summary>
    Private Function AddMTToList(mQntUnitsRowList As List(Of QntUnitsRow), mMTInvoiceDoc As MTInvoiceGE, mGoodRow As eWayBills.Good,
                                      ByRef mMaxRowID As Integer, IsAlsoAddServicesRows As Boolean, Optional IsReturn As Boolean = False) As Boolean
        Dim result As Boolean = True

        Dim QntUnitRow As QntUnitsRow
        Dim MaterialCacheRow As MaterialsCacheRow = Nothing
        Dim mMTInvoiceRow As MTInvoiceRetail.MTInvoiceSpecificationRow = New MTInvoiceRetail.MTInvoiceSpecificationRow(mMTInvoiceDoc)

        mMTInvoiceRow.ItemCode = mGoodRow.BarCode.Trim

        ' A result of -1 means the barcode maps to no material ID, so the trimmed barcode is then
        ' tried as a material code.
        Dim mItemID As Integer = Main.BOS.CS().GetMaterialIDByBarCode(mMTInvoiceRow.ItemCode)

        If mItemID <> -1 Then
            MaterialCacheRow = Main.BOS.Cache.Materials().GetMaterialByID(mItemID, True)
        Else
            MaterialCacheRow = Main.BOS.Cache.Materials().GetMaterialByCode(mMTInvoiceRow.ItemCode, True)
        End If


        If Not MaterialCacheRow Is Nothing Then
            Dim QntUnitCode As String = GetUnitCodeByUnitIDOrText(mQntUnitsRowList, CShort(mGoodRow.UnitId), mGoodRow.UnitText)
            ' A cached material whose unit differs from the waybill's resolved unit code is
            ' discarded. For example, a material in "kg" against a waybill unit resolving to "pc"
            ' goes to the new-material path instead.
            If MaterialCacheRow.Unit.Trim <> QntUnitCode.Trim Then MaterialCacheRow = Nothing
        End If
        If Not MaterialCacheRow Is Nothing Then
            mMTInvoiceRow.MTCode = MaterialCacheRow.MTCode
            mMTInvoiceRow.ItemID = MaterialCacheRow.MTID
            QntUnitRow = Main.BOS.Cache.QntUnits().GetQntUnitByCode(MaterialCacheRow.Unit, True)
            ' The unit fraction always comes from the material's own unit, even when the caption
            ' below is taken from the waybill.
            mMTInvoiceRow.UnitFraction = QntUnitRow.Fraction
            ' The unit caption is chosen in this order: the waybill's own unit text, then the
            ' list unit whose UnitID matches the waybill unit id, then the material's unit.
            ' Unit id 99 or a non-positive id skips the list lookup.
            If mGoodRow.UnitText IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(mGoodRow.UnitText) Then
                mMTInvoiceRow.UnitBrief = mGoodRow.UnitText.LeftAlign(6).Trim
            Else
                ' List lookup uses the first entry whose UnitID equals the waybill unit id; if no
                ' entry matches, the material's unit brief is used.
                If mGoodRow.UnitId > 0 AndAlso mGoodRow.UnitId <> 99 Then
                    Dim mUnitRowEnumerator As IEnumerable(Of QntUnitsRow) = _
                        From UnitRow In mQntUnitsRowList
                        Where UnitRow.UnitID = mGoodRow.UnitId
                        Select UnitRow
                    If mUnitRowEnumerator.Count <> 0 Then
                        mMTInvoiceRow.UnitBrief = mUnitRowEnumerator(0).Brief
                    Else
                        mMTInvoiceRow.UnitBrief = QntUnitRow.Brief
                    End If
                Else
                    mMTInvoiceRow.UnitBrief = QntUnitRow.Brief
                End If
            End If

            ' An existing material gets item type "1", automatic party selection, the document's
            ' storage and the sale income and expense accounts from the parameters. The cost
            ' account is filled only for returns.
            mMTInvoiceRow.ItemType = CStr(1)
            mMTInvoiceRow.PartyMethod = Core.Resources.AutoSelection
            mMTInvoiceRow.Storage = CType(mMTInvoiceDoc, MTInvoiceRetail).Storage
            mMTInvoiceRow.ExpenseMethod = MaterialCacheRow.ExpenseMethod
            mMTInvoiceRow.IncomeSyntAcc = Main.BOS.Params().MTSaleIncomeAcc
            mMTInvoiceRow.ExpenseSyntAcc = Main.BOS.Params().MTSaleExpenseAcc
            If IsReturn Then mMTInvoiceRow.CostSyntAcc = MaterialCacheRow.SyntAcc

        Else
            ' Fallback that tries to create or obtain a material for the good; its unit caption
            ' comes from the material's unit, not from the waybill text.
            Dim NewMat As Material = TryGetNewMaterial(mQntUnitsRowList, mGoodRow, False, "")
            If Not NewMat Is Nothing Then
                mMTInvoiceRow.MTCode = NewMat.MTCode
                mMTInvoiceRow.ItemID = NewMat.MTID
                QntUnitRow = Main.BOS.Cache.QntUnits().GetQntUnitByCode(NewMat.Unit, True)
                mMTInvoiceRow.UnitFraction = QntUnitRow.Fraction
                mMTInvoiceRow.UnitBrief = QntUnitRow.Brief
                mMTInvoiceRow.ItemType = CStr(1)
                mMTInvoiceRow.PartyMethod = Core.Resources.AutoSelection
                mMTInvoiceRow.Storage = CType(mMTInvoiceDoc, MTInvoiceRetail).Storage
                mMTInvoiceRow.ExpenseMethod = NewMat.ExpenseMethod
                mMTInvoiceRow.IncomeSyntAcc = Main.BOS.Params().MTSaleIncomeAcc
                mMTInvoiceRow.ExpenseSyntAcc = Main.BOS.Params().MTSaleExpenseAcc
                If IsReturn Then mMTInvoiceRow.CostSyntAcc = NewMat.SyntAcc
            Else
                ' Neither lookup nor creation succeeded; the row object is dropped without being
                ' added to the document.
                result = False
            End If
        End If

        If result Then
            mMTInvoiceRow.ItemName = mGoodRow.Name
            ' Quantity, price and amount are copied from the waybill as given, and Summa is not
            ' recomputed from quantity times price.
            mMTInvoiceRow.Quantity = mGoodRow.Quantity
            mMTInvoiceRow.InitPrice = mGoodRow.Price
            mMTInvoiceRow.Price = mMTInvoiceRow.InitPrice
            mMTInvoiceRow.Summa = mGoodRow.Amount
            ' The row's VAT flag is True only when the waybill VATType is 0.
            mMTInvoiceRow.VAT = mGoodRow.VATType = 0
            mMTInvoiceRow.RowID = mMaxRowID
            ' The ID is assigned before the increment, so rows are numbered 0, 1, 2 and so on;
            ' after three rows the caller's counter is 3.
            mMaxRowID += 1
            CType(mMTInvoiceDoc, MTInvoiceRetail).MTList.Add(mMTInvoiceRow)
        End If
        Return result
    End Function

End Module

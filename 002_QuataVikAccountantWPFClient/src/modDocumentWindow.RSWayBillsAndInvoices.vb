' Copies the number, dates, times, driver and state of an RS waybill onto local invoice, retail
' invoice and move documents, and wraps one-shot calls to the eWayBills and eInvoicing service
' clients. Each service helper creates its own client in a Using block and supplies identity
' through the RSIdentityProvider callback. It calls the service only when CheckServiceUser passes,
' and otherwise returns its default of Nothing or -1. IncludeServices builds on GetWayBill to
' compare a retail invoice's service lines with the waybill's goods. GetPartnerDoc resolves a
' buyer to a Partner by tax code, or creates one inside a BOS transaction and advances the next
' partner number.
Imports System.Drawing.Printing
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjectsServer
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.eWayBills
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports DevExpress.Data
Imports DevExpress.Mvvm.Native
Imports DevExpress.Xpo.DB
Imports QuataVik.Accountant.GE.Resources

Partial Module modDocumentWindow

#Region " Downstream "
    'Inherrit data RSWayBill -> InvoiceDoc
    Friend Sub InheritFromRSWayBillToInvoice(RSWayBill As WayBill, MTInvoiceDoc As MTInvoiceGE, IsAlsoClose As Boolean)
        ' Each optional waybill field is copied only when it has a value, so a missing date leaves
        ' the document's existing value in place rather than clearing it. IsAlsoClose alone
        ' decides whether the document ends up in ClosedState or ActiveState.
        With RSWayBill

            MTInvoiceDoc.WayBillN = .WayBillNumber
            MTInvoiceDoc.WayBillID = .Id.ToString
            If .ActivateDate.HasValue Then
                MTInvoiceDoc.ActivatedDate = .ActivateDate
                ' Formatting as "yyyy-MM-ddTHH:mm" and taking the right five characters keeps only
                ' the clock part, so a moment at 14:05 yields "...T14:05" and then "14:05".
                MTInvoiceDoc.ActivatedTime = Right(Format(.ActivateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If
            If .CreateDate.HasValue Then
                ' DateSerial rebuilds the date from year, month and day, dropping the time of day;
                ' the time is kept separately in CreatedTime.
                MTInvoiceDoc.DocDate = DateSerial(.CreateDate.Value.Year, .CreateDate.Value.Month, .CreateDate.Value.Day)
                MTInvoiceDoc.CreatedTime = Right(Format(.CreateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If
            If .BeginDate.HasValue Then
                MTInvoiceDoc.ShippingStartDate = .BeginDate
                MTInvoiceDoc.ShippingStartTime = Right(Format(.BeginDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If


            ' The driver name is taken only for a non-foreign driver whose waybill TIN is not
            ' blank, so a foreign driver keeps the name already on the document.
            If Not MTInvoiceDoc.DriverForeign AndAlso Not String.IsNullOrWhiteSpace(.DriverTIN) Then
                MTInvoiceDoc.DriverPerson = .DriverName
            End If

            If .DeliveryDate.HasValue Then
                MTInvoiceDoc.ShippingEndDate = .DeliveryDate
                MTInvoiceDoc.ShippingEndTime = Right(Format(.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If IsAlsoClose Then
                MTInvoiceDoc.RSWayBillState = RSWayBillStates.ClosedState
                ' Closed date and time are written only on the closing path; when the document is
                ' set Active, any earlier closed values are left as they were.
                If .CloseDate.HasValue Then
                    MTInvoiceDoc.ClosedDate = .CloseDate
                    MTInvoiceDoc.ClosedTime = Right(Format(.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                End If
            Else
                MTInvoiceDoc.RSWayBillState = RSWayBillStates.ActiveState
            End If

        End With
    End Sub

    ''' <summary>
    ''' Same steps as the MTInvoiceGE overload, applied to a retail invoice; the overload is chosen
    ''' by the type of the second argument.
    ''' </summary>
    Friend Sub InheritFromRSWayBillToInvoice(RSWayBill As WayBill, MTInvoiceRetailDoc As MTInvoiceRetailGE, IsAlsoClose As Boolean)
        With RSWayBill

            MTInvoiceRetailDoc.WayBillN = .WayBillNumber
            MTInvoiceRetailDoc.WayBillID = .Id.ToString
            If .ActivateDate.HasValue Then
                MTInvoiceRetailDoc.ActivatedDate = .ActivateDate
                MTInvoiceRetailDoc.ActivatedTime = Right(Format(.ActivateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If
            If .CreateDate.HasValue Then
                MTInvoiceRetailDoc.DocDate = DateSerial(.CreateDate.Value.Year, .CreateDate.Value.Month, .CreateDate.Value.Day)
                MTInvoiceRetailDoc.CreatedTime = Right(Format(.CreateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If
            If .BeginDate.HasValue Then
                MTInvoiceRetailDoc.ShippingStartDate = .BeginDate
                MTInvoiceRetailDoc.ShippingStartTime = Right(Format(.BeginDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If


            If Not MTInvoiceRetailDoc.DriverForeign AndAlso Not String.IsNullOrWhiteSpace(.DriverTIN) Then
                MTInvoiceRetailDoc.DriverPerson = .DriverName
            End If

            If .DeliveryDate.HasValue Then
                MTInvoiceRetailDoc.ShippingEndDate = .DeliveryDate
                MTInvoiceRetailDoc.ShippingEndTime = Right(Format(.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If IsAlsoClose Then
                MTInvoiceRetailDoc.RSWayBillState = RSWayBillStates.ClosedState
                If .CloseDate.HasValue Then
                    MTInvoiceRetailDoc.ClosedDate = .CloseDate
                    MTInvoiceRetailDoc.ClosedTime = Right(Format(.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                End If
            Else
                MTInvoiceRetailDoc.RSWayBillState = RSWayBillStates.ActiveState
            End If

        End With
    End Sub

    ''' <summary>
    ''' Same field mapping and state rule as the invoice overloads, for a move document.
    ''' </summary>
    Friend Sub InheritFromRSWayBillToMTMove(RSWayBill As WayBill, MTMoveDoc As MTMoveGE, IsAlsoClose As Boolean)
        With RSWayBill

            MTMoveDoc.WayBillN = .WayBillNumber
            MTMoveDoc.WayBillID = .Id.ToString
            If .ActivateDate.HasValue Then
                MTMoveDoc.ActivatedDate = .ActivateDate
                MTMoveDoc.ActivatedTime = Right(Format(.ActivateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If
            If .CreateDate.HasValue Then
                MTMoveDoc.DocDate = DateSerial(.CreateDate.Value.Year, .CreateDate.Value.Month, .CreateDate.Value.Day)
                MTMoveDoc.CreatedTime = Right(Format(.CreateDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If
            If .BeginDate.HasValue Then
                MTMoveDoc.ShippingStartDate = .BeginDate
                MTMoveDoc.ShippingStartTime = Right(Format(.BeginDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If


            If Not MTMoveDoc.DriverForeign AndAlso Not String.IsNullOrWhiteSpace(.DriverTIN) Then
                MTMoveDoc.DriverPerson = .DriverName
            End If

            If .DeliveryDate.HasValue Then
                MTMoveDoc.ShippingEndDate = .DeliveryDate
                MTMoveDoc.ShippingEndTime = Right(Format(.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
            End If

            If IsAlsoClose Then
                MTMoveDoc.RSWayBillState = RSWayBillStates.ClosedState
                If .CloseDate.HasValue Then
                    MTMoveDoc.ClosedDate = .CloseDate
                    MTMoveDoc.ClosedTime = Right(Format(.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                End If
            Else
                MTMoveDoc.RSWayBillState = RSWayBillStates.ActiveState
            End If

        End With
    End Sub

    ''' <summary>
    ''' When IsAlsoSendToBuyer is set, the status change to Forwarded is sent before the invoice is
    ''' read, so the returned invoice is fetched after that change. Returns Nothing if the
    ''' service-user check fails.
    ''' </summary>
    Friend Function GetInvoice(RSIdentityProvider As Core.UI.GE.GE.RSIdentityProvider, InvoiceID As Integer, Optional IsAlsoSendToBuyer As Boolean = False, Optional LoadGoods As Boolean = False, Optional DecodeTINs As Boolean = False) As eInvoicing.Invoce
        Dim ResultInvoice As eInvoicing.Invoce = Nothing
        Using RSInvoiceServiceClient As New eInvoicingClient(eWayBillsClientBufferSize.Small, New RSIdentityCallback(AddressOf RSIdentityProvider.GetRSIdentity))
            ' Identity is requested before the service-user check, and every service call below
            ' runs only when that check returns True.
            Call RSInvoiceServiceClient.GetUserIdentity()
            If RSInvoiceServiceClient.CheckServiceUser() Then
                If IsAlsoSendToBuyer Then
                    Call RSInvoiceServiceClient.ChangeInvoiceStatus(InvoiceID, eInvoicing.InvoiceStatus.Forwarded)
                End If
                ResultInvoice = RSInvoiceServiceClient.GetInvoice(InvoiceID, LoadGoods, DecodeTINs)
            End If
        End Using
        Return ResultInvoice
    End Function

    Friend Function GetWayBill(RSIdentityProvider As Core.UI.GE.GE.RSIdentityProvider, WayBillID As String) As WayBill
        Dim ResultWayBill As WayBill = Nothing
        Using RSWayBillServiceClient As New eWayBillsClient(eWayBillsClientBufferSize.Small, New RSIdentityCallback(AddressOf RSIdentityProvider.GetRSIdentity))
            Call RSWayBillServiceClient.GetUserIdentity()
            If RSWayBillServiceClient.CheckServiceUser() Then
                ' CInt throws on an empty or non-numeric string, so WayBillID must hold the
                ' numeric ID, as written from .Id.ToString by the inherit methods above.
                ResultWayBill = RSWayBillServiceClient.LoadWayBillByID(CInt(WayBillID))
            End If
        End Using
        Return ResultWayBill
    End Function

    Friend Function ReferWayBillToInvoice(RSIdentityProvider As Core.UI.GE.GE.RSIdentityProvider, WayBillId As Integer, InvoiceID As Integer) As Integer
        ' Stays -1 when the service-user check fails; otherwise the service's return value is
        ' passed back unchanged.
        Dim ResultWayBillID As Integer = -1
        Using RSWayBillServiceClient As New eWayBillsClient(eWayBillsClientBufferSize.Small, New RSIdentityCallback(AddressOf RSIdentityProvider.GetRSIdentity))
            Call RSWayBillServiceClient.GetUserIdentity()
            If RSWayBillServiceClient.CheckServiceUser() Then
                ResultWayBillID = RSWayBillServiceClient.ReferWayBillToInvoice(WayBillId, InvoiceID)
            End If
        End Using
        Return ResultWayBillID
    End Function

    ''' <summary>
    ''' Returns True when there is no waybill ID, when the waybill cannot be loaded, or when no line
    ''' of ItemType "2" has a ServCode equal to a waybill good's BarCode. For example, a type "2"
    ''' line with ServCode X against a waybill good with BarCode X gives a count of 1 and so False.
    ''' </summary>
    Friend Function IncludeServices(RSIdentityProvider As Core.UI.GE.GE.RSIdentityProvider, MTInvoiceDoc As MTInvoiceRetail, WayBillID As String) As Boolean
        If Not String.IsNullOrWhiteSpace(WayBillID) Then
            Dim WayBill As eWayBills.WayBill = GetWayBill(RSIdentityProvider, WayBillID)
            If WayBill Is Nothing Then Return True
            Return (From xRow In MTInvoiceDoc.MTList
                    Join yRow In WayBill.Goods On xRow.ServCode Equals yRow.BarCode
                    Where xRow.ItemType = "2"
                    Select xRow).Count() <= 0
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Returns an existing partner when the TIN matches one, otherwise creates a new partner from
    ''' the name and address. Returns Nothing when the TIN is blank or unknown and the name is
    ''' blank, or when the next partner number is already in use.
    ''' </summary>
    Friend Function GetPartnerDoc(BuyerTIN As String, BuyerName As String, Address As String, Optional ShowNotification As Boolean = False, Optional NotificationCaption As String = "") As Partner
        Dim PartnerDoc As Partner = Nothing,
            RSBuyerTIN As String = If(BuyerTIN Is Nothing, "", BuyerTIN),
            RSPartCode As String = ""
        ' RSPartCode is passed to TaxCodeExists and then used as the code to load, so the lookup
        ' supplies the matched partner's code.
        If Not String.IsNullOrWhiteSpace(RSBuyerTIN) AndAlso BOS.CS.TaxCodeExists("", RSBuyerTIN, RSPartCode) Then
            PartnerDoc = New Partner(BOS, RSPartCode, True)
        ElseIf BuyerName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(BuyerName) Then
            Dim NewPartnerActNum As String = BOS.Params.NextPartner
            ' If the reserved next number already belongs to a partner, nothing is created and the
            ' caller receives Nothing.
            If Not BOS.CS.PartnerExists(NewPartnerActNum) Then
                Try
                    BOS.BeginTrans()
                    PartnerDoc = New Partner(BOS)
                    PartnerDoc.PartCode = NewPartnerActNum
                    ' TaxCode may be empty here, because this branch is also reached when the
                    ' buyer had no TIN and only a name was given.
                    PartnerDoc.TaxCode = RSBuyerTIN
                    PartnerDoc.Caption = BuyerName
                    PartnerDoc.FullCaption = PartnerDoc.Caption
                    PartnerDoc.BusinessAddress = Address
                    With PartnerDoc
                        .Store(New StoreRequest With {.IsImported = True, .DocLogComment = Core.GE.Resources.ImportedFromRSGE})
                        ' The next number is derived from the stored partner's code with
                        ' NextDocNum(12) and written to Params before the commit, so the new
                        ' partner and the counter advance are committed together.
                        NewPartnerActNum = .PartCode.NextDocNum(12)
                        BOS.Params.NextPartner = NewPartnerActNum
                        BOS.CommitTrans()
                    End With
                    If ShowNotification Then
                        Dim PartnerNotification As ToastNotificationViewModel = New ToastNotificationViewModel With {
                            .Caption = NotificationCaption,
                            .HistoryItem = New HistoryItem(HistoryItem.ItemCategory.Document),
                            .Image = SettingsHelper.CreateCoreImageUri("accept_48.png", ""),
                            .Text = String.Format(Core.Resources.AddedNewPartner, PartnerDoc.PartCode, PartnerDoc.Caption)
                        }
                        ' Description and Details share one text built from the partner code,
                        ' caption and current time.
                        Dim Message As String = Core.Resources.Partner & " " & PartnerDoc.PartCode & " - " & PartnerDoc.Caption & " [" & CStr(Now) & "]"
                        With PartnerNotification.HistoryItem
                            .Type = HistoryItemTypes.Partner
                            .Id = PartnerDoc.PartID.ToString()
                            .Description = Message
                            .Details = Message
                            .Icon = "table_16.png"
                        End With
                        Settings.HostingEnvironment.ShowNotificationAsync(PartnerNotification)
                    End If
                Catch ex As Exception
                    ' Any failure inside the block rolls back the BOS transaction and is rethrown
                    ' as an ASException that carries only the original message.
                    BOS.RollBackTrans()
                    Throw New ASException(ex.Message)
                End Try
            End If
        End If
        Return PartnerDoc
    End Function
#End Region

End Module

' Builds a customer-return document from one XML element, saves it, and records the outcome as a
' report row. In the import, header children are read in order onto a new MTReturnFromCustomer,
' and each "Specification" child becomes one specification row. Storages, partners, materials and
' units are checked against myBOS.Cache before saving. Any exception is caught, added as a failed
' report row, and counted in MatchedCount, while a successful import increments SuccImpCount.
' CheckForDemo runs only in demo mode and throws once a document, wage-entry or database count
' reaches its limit.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Printing
Imports QuataVik.Accountant.BusinessObjects.Utils
Imports QuataVik.Core.GE.Common

Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase


    ''' <summary>
    ''' Reads one document element, stores it as an imported customer return, and appends exactly
    ''' one report row: imported on success, not imported with the exception message on failure.
    ''' Callers pass the same RepRows list and counters across calls to collect totals.
    ''' </summary>
    Public Sub XMLImportTradeMTReturnFromCustomerDoc6(Doc As XElement,
                                                      RepRows As List(Of ImportFromOldTradeRepRow),
                                                      ByRef SuccImpCount As Int64,
                                                      ByRef MatchedCount As Int64)
        ' Created outside the Try so the Catch block can still read DocDate and DocNum from
        ' whatever was parsed before the failure.
        Dim MTReturnFromCustomer As New MTReturnFromCustomer(myBOS)
        Try
            With MTReturnFromCustomer
                ' Elements are applied in document order, so later steps depend on earlier ones.
                ' BaseISN, VATType, CurrencyCode and the exchange fields must come before
                ' Specification, or the base-document lookup, VAT totals and cost conversion see
                ' unset values.
                For Each elHdr As XElement In Doc.Elements
                    Select Case elHdr.Name.LocalName
                        Case "DocumentDate"
                            .DocDate = CDate(elHdr.Value)
                        Case "DocumentNumber"
                            .DocNum = elHdr.Value.Trim
                        Case "Storage"
                            .Storage = elHdr.Value.Trim
                            ' A blank storage is accepted without lookup. Only a non-blank code
                            ' missing from the cache stops the import.
                            If Not String.IsNullOrWhiteSpace(.Storage) AndAlso
                                   IsNothing(myBOS.Cache.Storages().GetStorageByCode(.Storage, True)) Then
                                Throw New ASException(String.Format(Resources.Resources.StorageNotExist, .Storage))
                            End If
                        Case "CurrencyCode"
                            .CurrCode = elHdr.Value.Trim
                        Case "CurrencyExchangeRate"
                            .CurrExChngRate = CDec(elHdr.Value)
                        Case "CurrencyExchangeBase"
                            .CurrExChngBase = CDec(elHdr.Value)
                        Case "VATType"
                            .VATType = elHdr.Value.Trim
                        Case "PartnerCode"
                            .BuyerCode = elHdr.Value.Trim
                            ' An unknown partner code is still kept as BuyerCode. Only PartnerName
                            ' is left unset.
                            Dim PartnerCacheRow As PartnersCacheRow = myBOS.Cache.Partners().GetPartnerByCode(.BuyerCode, True)
                            If Not PartnerCacheRow Is Nothing Then
                                .PartnerName = PartnerCacheRow.Caption
                            End If

                        Case "Comment"
                            .Comment = elHdr.Value.Trim
                        Case "BaseISN"
                            If Not String.IsNullOrWhiteSpace(elHdr.Value) Then
                                ' A malformed GUID string throws here, and the document is
                                ' reported as not imported.
                                .BaseISN = New System.Guid(elHdr.Value.Trim)
                            End If
                        Case "Specification"
                            Dim rwnum As Integer = 0
                            ' Default accounts for every row. A row's expense account is replaced
                            ' only when a matching row exists in the base invoice.
                            Dim CostAcc As String = myBOS.Params.MTSaleExpenseAcc
                            Dim IncomeAcc As String = myBOS.Params.ReturnFromCustomerIncAcc

                            Dim bindingList As List(Of MTInvoiceRetail.MTInvoiceSpecificationRow) = Nothing
                            ' The base document is consulted only when it is a wholesale or retail
                            ' invoice. For any other type, bindingList stays Nothing and every row
                            ' uses CostAcc.
                            If .BaseISN <> System.Guid.Empty Then
                                Dim BaseDoc As Document = myBOS.CS.LoadDocument(.BaseISN, False)
                                If BaseDoc.DocType = DocumentType.MTInvoiceDoc Then
                                    bindingList = DirectCast(BaseDoc, MTInvoiceGE).MTList
                                ElseIf BaseDoc.DocType = DocumentType.MTInvoiceRetailDoc Then
                                    bindingList = DirectCast(BaseDoc, MTInvoiceRetailGE).MTList
                                End If
                            End If

                            For Each elSpc As XElement In elHdr.Elements
                                Dim SpecificationRow As New MTInvoiceRetail.MTInvoiceSpecificationRow(MTReturnFromCustomer)
                                ' Reset for each row, so the Unit and Quantity checks apply only
                                ' when this row's Code element came earlier and matched a cached
                                ' material.
                                Dim MatCache As MaterialsCacheRow = Nothing
                                With SpecificationRow
                                    For Each elMatAttr In elSpc.Elements
                                        Select Case elMatAttr.Name.LocalName
                                            Case "Storage"
                                                .Storage = elMatAttr.Value.Trim
                                            Case "Code"
                                                .ItemCode = elMatAttr.Value.Trim
                                                MatCache = myBOS.Cache.Materials().GetMaterialByCode(.ItemCode, True)
                                                If Not MatCache Is Nothing Then
                                                    .CostSyntAcc = MatCache.SyntAcc
                                                End If
                                            Case "Unit"
                                                If Not MatCache Is Nothing Then
                                                    ' Compares trimmed unit codes exactly. A file unit
                                                    ' of "kg " matches a cached "kg", but a different
                                                    ' spelling stops the whole import.
                                                    If MatCache.Unit.Trim <> elMatAttr.Value.Trim Then
                                                        Throw New ASException(String.Format(Resources.Resources.QntUnitMismatch,
                                                                                            MatCache.MTCode, elMatAttr.Value.Trim, MatCache.Unit.Trim))
                                                    End If

                                                End If
                                            Case "Quantity"
                                                ' Rounded to 4 decimals before the fraction test.
                                                ' For example, 2.5 on a unit whose Fraction flag is
                                                ' false fails because Fix(2.5) = 2.
                                                .Quantity = CDec(elMatAttr.Value).RoundAs(4)
                                                If Not MatCache Is Nothing Then
                                                    Dim qntUnitCacheRow As QntUnitsRow = Me.myBOS.Cache.QntUnits().GetQntUnitByCode(MatCache.Unit, True)
                                                    If Not qntUnitCacheRow Is Nothing AndAlso Not qntUnitCacheRow.Fraction AndAlso
                                                        .Quantity <> Fix(.Quantity) Then
                                                        Throw New ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart,
                                                                                            MatCache.MTCode))
                                                    End If
                                                End If
                                            Case "Amount"
                                                .Summa = CDec(elMatAttr.Value).RoundAs(2)
                                                ' Price is derived only if Quantity was already
                                                ' read. For example, Amount 100 with Quantity 3
                                                ' gives Price 33.3333. With zero or a missing
                                                ' quantity, Price and InitPrice stay unset.
                                                If .Quantity <> 0 Then
                                                    .Price = (CDec(.Summa / .Quantity).RoundAs(4))
                                                    .InitPrice = .Price
                                                End If
                                                ' Summ accumulates the rounded row amounts. VAT is
                                                ' added after all rows, depending on VATType.
                                                MTReturnFromCustomer.Summ += .Summa
                                            Case "VAT"
                                                .VAT = CBool(elMatAttr.Value.Trim)
                                                ' VAT is summed only for VATType "1" or "2", rows
                                                ' flagged VAT, and non-zero amounts. It uses the
                                                ' Summa already read, so Amount must precede VAT in
                                                ' the row.
                                                If StringExtension.Inlist(MTReturnFromCustomer.VATType, "1", "2") AndAlso .VAT AndAlso Not (.Summa = 0) Then
                                                    MTReturnFromCustomer.SummVAT += CalcVATAmountByType(.Summa, MTReturnFromCustomer.VATType, 2)
                                                End If
                                            Case "CostPrice"
                                                ' Cost is converted to the national currency when
                                                ' the document is in another currency. For example,
                                                ' 10 with base 1 and rate 2.5 gives 4.0000, and with
                                                ' Quantity 3, CostSumma is 12.00.
                                                If MTReturnFromCustomer.CurrCode = myBOS.NCC() Then
                                                    .CostPrice = CDec(elMatAttr.Value).RoundAs(4)
                                                Else
                                                    .CostPrice = (CDec(elMatAttr.Value) * MTReturnFromCustomer.CurrExChngBase /
                                                                MTReturnFromCustomer.CurrExChngRate).RoundAs(4)
                                                End If
                                                .CostSumma = (.CostPrice * .Quantity).RoundAs(2)
                                        End Select
                                    Next
                                    .ItemType = InvoiceRowType.Materials
                                    ' Rows are numbered from 0 in file order, and RowNum and RowID
                                    ' carry the same value.
                                    .RowNum = rwnum
                                    .RowID = rwnum
                                    If Not IsNothing(bindingList) Then
                                        ' Takes the first base-invoice row whose trimmed item code
                                        ' equals this row's code. Duplicate codes in the base
                                        ' invoice all resolve to that first row's expense account.
                                        Dim BindingListRow As MTInvoiceRetail.MTInvoiceSpecificationRow =
                                        bindingList.FirstOrDefault(Function(row As MTInvoiceRetail.MTInvoiceSpecificationRow)
                                                                       Return row.ItemCode.Trim.CompareTo(SpecificationRow.ItemCode.Trim) = 0
                                                                   End Function)
                                        .ExpenseSyntAcc = If(BindingListRow Is Nothing, CostAcc, BindingListRow.ExpenseSyntAcc)
                                    Else
                                        .ExpenseSyntAcc = CostAcc
                                    End If

                                    .IncomeSyntAcc = IncomeAcc
                                End With
                                rwnum += 1
                                .MTList.Add(SpecificationRow)
                            Next
                            ' Set after the loop, so it equals the number of rows added, one past
                            ' the highest RowID.
                            .MaxRowId = rwnum
                            ' For VATType "1", the accumulated VAT is added on top of Summ. For
                            ' "2", SummVAT is tracked but Summ stays the sum of row amounts.
                            If MTReturnFromCustomer.VATType = "1" Then
                                MTReturnFromCustomer.Summ += MTReturnFromCustomer.SummVAT
                            End If
                        Case "ShippingAddressStart"
                            .ShippingAddressStart = elHdr.Value.Trim
                        Case "ShippingAddressEnd"
                            .ShippingAddressEnd = elHdr.Value.Trim
                        Case "TransportType"
                            .TransportType = elHdr.Value.Trim
                        Case "DriverForeign"
                            .DriverForeign = CBool(elHdr.Value.Trim)
                        Case "DriverID"
                            .DriverID = elHdr.Value.Trim
                        Case "DriverPerson"
                            .DriverPerson = elHdr.Value.Trim
                        Case "CarNumber"
                            .CarNumber = elHdr.Value.Trim
                        Case "ShippingTrailer"
                            .ShippingTrailer = elHdr.Value.Trim
                        Case "ShippingCostsType"
                            .ShippingCostsType = elHdr.Value.Trim
                        Case "ShippingCostsSumm"
                            .ShippingCostsSumm = CDec(elHdr.Value.Trim)
                        Case "ShippingStartDate"
                            ' An unparseable shipping date is ignored rather than failing the
                            ' import. Other date and number fields use CDate or CDec and throw.
                            If IsDate(elHdr.Value.Trim) Then
                                .ShippingStartDate = New Nullable(Of DateTime)(CDate(elHdr.Value.Trim))
                            End If
                        Case "SubmittPerson"
                            .SubmittPerson = elHdr.Value.Trim
                        Case "ReceiverPerson"
                            .ReceiverPerson = elHdr.Value.Trim
                        Case "WayBillN"
                            .WayBillN = elHdr.Value.Trim
                        Case "WayBillID"
                            .WayBillID = elHdr.Value.Trim
                        Case "InvoiceN"
                            .InvoiceN = elHdr.Value.Trim
                        Case "InvoiceID"
                            .InvoiceID = elHdr.Value.Trim
                        Case "RSWayBillState"
                            ' The GECommon setters map the text values of the external waybill and
                            ' invoice states and statuses onto the document's fields.
                            .RSWayBillState = GECommon.SetRSWayBillState(elHdr.Value.Trim)
                        Case "RSWayBillStatus"
                            .RSWayBillStatus = GECommon.SetRSWayBillStatus(elHdr.Value.Trim)
                        Case "RSInvoiceState"
                            .RSInvoiceState = GECommon.SetRSInvoiceState(elHdr.Value.Trim)
                        Case "RSInvoiceStatus"
                            .RSInvoiceStatus = GECommon.SetRSInvoiceStatus(elHdr.Value.Trim)
                    End Select
                Next
                ' These accounts come from parameters after parsing, so the XML cannot override
                ' them. The buyer account is set only when a partner code was given.
                .VATSyntAcc = myBOS.Params.CrVATAccount
                If Not String.IsNullOrWhiteSpace(.BuyerCode) Then .BuyerSyntAcc = myBOS.Params.SaleDbAccount
                ' All parsing and validation finish before the transaction opens. Only Store
                ' runs inside it.
                myBOS.BeginTrans()
                ' Flags the save as an import and attaches a fixed log comment.
                .Store(New StoreRequest With {.IsImported = True, .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment})
                myBOS.CommitTrans()

                ' The report identifies the document as its formatted date, a comma and its
                ' number.
                RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = QuataVik.Core.Resources.Yes,
                            .Type = Resources.Resources.DocMTReturnFromCustomer,
                            .DocNumOrCode = String.Concat(MTReturnFromCustomer.DocDate.FormatDDMMYY, ", ", MTReturnFromCustomer.DocNum),
                            .Reason = ""})
                SuccImpCount += 1
            End With
        Catch ex As Exception
            ' Rolls back the transaction opened for Store. Reaching this point means Store or a
            ' parsing step threw.
            myBOS.RollBackTrans()
            If Not MTReturnFromCustomer Is Nothing Then
                RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = QuataVik.Core.Resources.No,
                            .Type = Resources.Resources.DocMTReturnFromCustomer,
                            .DocNumOrCode = String.Concat(MTReturnFromCustomer.DocDate.FormatDDMMYY, ", ", MTReturnFromCustomer.DocNum),
                            .Reason = ex.Message})
                ' The failed document is still reported and counted here, and the exception is not
                ' rethrown, so a batch caller continues with the next document.
                MatchedCount += 1
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing outside demo mode. In demo mode, the chosen count is checked against a limit,
    ''' with Docs as the default.
    ''' </summary>
    Public Sub CheckForDemo(Optional DemoCheck As CommonConst.DemoCheck = CommonConst.DemoCheck.Docs)
        If myBOS.DemoMode Then
            Dim connection As System.Data.SqlClient.SqlConnection
            ' The database check needs the master database connection it creates. The other checks
            ' reuse the current business-object connection.
            If DemoCheck = CommonConst.DemoCheck.DB Then
                connection = myBOS.ConnectionManager.CreateSQLMasterDBConnection()
            Else
                connection = myBOS.Connection
            End If
            Try
                Using sqlComm As New System.Data.SqlClient.SqlCommand
                    With sqlComm
                        .Connection = connection
                        .CommandTimeout = myBOS.ReportQueryTimeout
                        .CommandText = "SELECT COUNT(*) AS CNT FROM "
                        ' Docs counts documents whose state is not 99, WGCalc counts all wage
                        ' entries, and any other value counts databases other than the one named
                        ' in the query.
                        If DemoCheck = CommonConst.DemoCheck.Docs Then
                            .CommandText += " DOCUMENTS WHERE Not fDOCSTATE = " & CByte(99)
                        ElseIf DemoCheck = CommonConst.DemoCheck.WGCalc Then
                            .CommandText += " WENTRIES "
                        Else
                            .CommandText += " DATABASES WHERE fDBNAME <> 'AccMaster60' "
                        End If

                        Using sdr As System.Data.SqlClient.SqlDataReader = .ExecuteReader()
                            If sdr.Read Then
                                If DemoCheck = CommonConst.DemoCheck.Docs OrElse DemoCheck = CommonConst.DemoCheck.WGCalc Then
                                    ' The limit is reached at 200 rows. With 199 existing
                                    ' documents the check passes, and at 200 it throws the
                                    ' documents or salary message.
                                    If Not IsDBNull(sdr("CNT")) AndAlso CDec(sdr("CNT")) >= 200 Then
                                        Throw New QuataVik.Core.ASException(If((DemoCheck = CommonConst.DemoCheck.Docs), QuataVik.Core.Resources.ErrInvalidSNforDocuments, Resources.Resources.ErrInvalidSNforSalary))
                                    End If
                                Else
                                    ' Databases are limited to 5 besides the excluded one, with
                                    ' the same greater-or-equal test.
                                    If Not IsDBNull(sdr("CNT")) AndAlso CDec(sdr("CNT")) >= 5 Then
                                        Throw New QuataVik.Core.ASException(QuataVik.Core.Resources.ErrInvalidSNforDatabases)
                                    End If
                                End If
                            End If

                        End Using
                    End With
                End Using

            Finally
                ' Only the connection created for the DB check is closed. The shared connection
                ' stays open for the caller.
                If DemoCheck = CommonConst.DemoCheck.DB Then connection.Close()
            End Try
        End If
    End Sub


End Class

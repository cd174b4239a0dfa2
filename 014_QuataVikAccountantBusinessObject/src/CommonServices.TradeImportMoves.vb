' Imports one material-move document from an XML element into an MTMoveGE object and then saves it
' as an imported draft. Each child element is mapped onto a header field or, for Specification,
' onto rows of the move's MTList. Storage codes, units and whole-number quantities are checked
' against myBOS.Cache while parsing, and any failed check stops the document. The result of each
' call is added to the caller's report list and counters. Inside a Specification row, MTCode must
' come before Unit, and Unit before Quantity, because each later check reads a value the earlier
' element set.
Imports System.Net
Imports System.Xml.Serialization
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories.Outside
Imports QuataVik.Accountant.BusinessObjects.Regulations
Imports QuataVik.Core
Imports QuataVik.Core.Common
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.Common.Helpers
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.BusinessObjects.Accounting
Imports QuataVik.Accountant.BusinessObjects.Other
Imports QuataVik.Accountant.BusinessObjects.XSDSchemas
Imports ASResources = QuataVik.Core.Resources

Partial Public Class CommonServices
    Inherits CommonServicesBase

    ''' <summary>
    ''' Exceptions are caught and not rethrown, so a caller looping over many documents keeps going
    ''' after one fails. A success adds a Yes report row and increments SuccImpCount. Any failure
    ''' adds a No row carrying ex.Message and increments MatchedCount.
    ''' </summary>
    Public Sub XMLImportTradeMTMoveDoc6(ByVal Doc As XElement,
                                        ByVal RepRows As List(Of ImportFromOldTradeRepRow),
                                        ByRef SuccImpCount As Int64,
                                        ByRef MatchedCount As Int64)
        ' The object is created before the Try so the Catch block can still read its DocDate and
        ' DocNum for the report row.
        Dim mt As New MTMoveGE(myBOS)
        Try
            With mt
                ' Children are read in document order and unknown element names are ignored. A
                ' repeated scalar element overwrites the earlier value.
                For Each el As XElement In Doc.Elements
                    Select Case el.Name.LocalName
                        Case "DocumentDate"
                            .DocDate = el.Value
                        Case "DocumentNumber"
                            .DocNum = el.Value.Trim
                        Case "StorageExpense"
                            .StorageExpense = el.Value.Trim
                            ' The value is trimmed before this check, so a whitespace-only storage
                            ' code counts as empty and aborts the document.
                            If String.IsNullOrWhiteSpace(.StorageExpense) Then
                                Throw New ASException(ASResources.ValidEmptyExpenseStorage)
                            End If
                            ' A code that is not blank but is not found in the storage cache also
                            ' aborts, with the code shown in the message.
                            If IsNothing(myBOS.Cache.Storages.GetStorageByCode(.StorageExpense, True)) Then
                                Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.StorageNotExist, mt.StorageExpense))
                            End If
                        Case "StorageIncome"
                            .StorageIncome = el.Value.Trim
                            If String.IsNullOrWhiteSpace(.StorageIncome) Then
                                Throw New ASException(Accountant.BusinessObjects.Resources.Resources.ValidEmptyIncomeStorage)
                            End If
                            If IsNothing(myBOS.Cache.Storages.GetStorageByCode(.StorageIncome, True)) Then
                                Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.StorageNotExist, mt.StorageIncome))
                            End If
                        Case "Comment"
                            .Comment = el.Value.Trim
                        Case "Chief"
                            .Chief = el.Value.Trim
                        Case "Mediator"
                            .Mediator = el.Value.Trim
                        Case "Allower"
                            .Allower = el.Value.Trim
                        Case "BookNumber"
                            .BookNum = el.Value.Trim
                        Case "BookPage"
                            .BookPage = el.Value.Trim
                        Case "BookRow"
                            .BookLine = el.Value.Trim
                        Case "TaxInvoiceSeries"
                            .TaxInvoiceSeries = el.Value.Trim
                        Case "TaxInvoiceNumber"
                            .TaxInvoiceNumber = el.Value.Trim
                        Case "TaxInvoiceDate"
                            ' An empty or unparsable tax invoice date is left unset instead of
                            ' failing the import.
                            If Not String.IsNullOrWhiteSpace(el.Value) AndAlso IsDate(el.Value.Trim) Then
                                .TaxInvoiceDate = CDate(el.Value.Trim)
                            End If
                        Case "TransportationMethod"
                            .TransportationMethod = el.Value.Trim
                        Case "Specification"
                            ' Rows are numbered from zero in the order they appear. For three rows
                            ' the ids are 0, 1 and 2, and MaxRowId becomes 3 after the loop.
                            Dim RowID As Integer = 0
                            For Each sel As XElement In el.Elements
                                Dim mtMoveSpecRow As New MTMove.MTMoveSpecificationRow(mt)
                                Dim MaterialsRow As MaterialsCacheRow = Nothing
                                With mtMoveSpecRow
                                    For Each tel As XElement In sel.Elements
                                        Select Case tel.Name.LocalName
                                            Case "MTCode"
                                                .MTCode = tel.Value.Trim
                                            Case "Unit"
                                                ' The material lookup uses the MTCode already set on
                                                ' this row, so it only works if MTCode came first.
                                                ' If the material is not found, no unit check is
                                                ' made and MaterialsRow stays Nothing, which also
                                                ' skips the fraction check below.
                                                MaterialsRow = myBOS.Cache.Materials.GetMaterialByCode(.MTCode, True)
                                                If Not IsNothing(MaterialsRow) AndAlso Not MaterialsRow.Unit.Trim() = tel.Value.Trim Then
                                                    Throw New ASException(String.Format(Resources.Resources.QntUnitMismatch, MaterialsRow.MTCode, tel.Value.Trim, MaterialsRow.Unit.Trim))
                                                End If
                                            Case "Quantity"
                                                ' CDec throws on non-numeric text, which aborts the
                                                ' whole document. The value is rounded with
                                                ' RoundAs(4) before the fraction test.
                                                .Quantity = CDec(tel.Value).RoundAs(4)
                                                If Not IsNothing(MaterialsRow) Then
                                                    Dim MQUnitRow As QntUnitsRow = myBOS.Cache.QntUnits.GetQntUnitByCode(MaterialsRow.Unit, True)
                                                    ' For a unit that does not allow fractions, a
                                                    ' quantity of 2.5 fails because Fix gives 2. A
                                                    ' quantity of 3 passes.
                                                    If Not IsNothing(MQUnitRow) AndAlso Not MQUnitRow.Fraction AndAlso
                                                   .Quantity <> Fix(.Quantity) Then
                                                        Throw New ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, MaterialsRow.MTCode))
                                                    End If
                                                End If
                                        End Select
                                    Next
                                    ' Each row gets automatic party selection whatever the XML
                                    ' contains, and RowNum and RowID get the same value.
                                    .PartyMethod = ASResources.AutoSelection
                                    .RowNum = RowID
                                    .RowID = RowID
                                End With
                                RowID += 1
                                mt.MTList.Add(mtMoveSpecRow)
                            Next
                            .MaxRowId = RowID
                        Case "ShippingAddressStart"
                            .ShippingAddressStart = el.Value.Trim
                        Case "ShippingAddressEnd"
                            .ShippingAddressEnd = el.Value.Trim
                        Case "TransportType"
                            .TransportType = el.Value.Trim
                        Case "DriverForeign"
                            .DriverForeign = el.Value.Trim
                        Case "DriverID"
                            .DriverID = el.Value.Trim
                        Case "DriverPerson"
                            .DriverPerson = el.Value.Trim
                        Case "CarNumber"
                            .CarNumber = el.Value.Trim
                        Case "ShippingTrailer"
                            .ShippingTrailer = el.Value.Trim
                        Case "ShippingCostsSumm"
                            ' There is no IsDate-style guard here, so a malformed amount throws
                            ' and the document fails.
                            .ShippingCostsSumm = CDec(el.Value.Trim)
                        Case "ShippingStartDate"
                            ' As with the tax invoice date, an invalid start date is skipped
                            ' without an error.
                            If IsDate(el.Value.Trim) Then
                                .ShippingStartDate = CDate(el.Value.Trim)
                            End If
                        Case "SubmittPerson"
                            .SubmittPerson = el.Value.Trim
                        Case "ReceiverPerson"
                            .ReceiverPerson = el.Value.Trim
                        Case "WayBillN"
                            .WayBillN = el.Value.Trim
                        Case "WayBillID"
                            .WayBillID = el.Value.Trim
                        Case "RSWayBillState"
                            ' The state and status texts from the XML are converted through the
                            ' GECommon helpers, not assigned directly.
                            .RSWayBillState = Core.GE.Common.GECommon.SetRSWayBillState(el.Value.Trim)
                        Case "RSWayBillStatus"
                            .RSWayBillStatus = Core.GE.Common.GECommon.SetRSWayBillStatus(el.Value.Trim)
                    End Select
                Next
                ' The transaction is opened only after every element has been parsed and
                ' validated, so it covers just the Store call.
                myBOS.BeginTrans()
                ' The document is saved as a draft, flagged as imported and given the import log
                ' comment.
                DirectCast(mt, MTMove).Store(New StoreRequest() With {.IsImported = True, .DocLogComment = Accountant.BusinessObjects.Resources.Resources.ImportedFromASTradeNewLogComment,
                       .MakeDraft = True})
                myBOS.CommitTrans()
                ' The report key is the date formatted by FormatDDMMYY, then a comma and a space,
                ' then the document number. Reason stays empty on success.
                RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = ASResources.Yes, .Type = Accountant.BusinessObjects.Resources.Resources.DocMTMoveShort,
                                                               .DocNumOrCode = String.Concat(mt.DocDate.FormatDDMMYY, ", ", mt.DocNum), .Reason = ""})
                SuccImpCount += 1
            End With
        Catch ex As Exception
            ' Rollback runs for every failure, including validation errors thrown before
            ' BeginTrans.
            myBOS.RollBackTrans()
            If Not IsNothing(mt) Then
                ' The key uses whatever DocDate and DocNum had been read before the failure. If
                ' the failure came before those elements were read, the key shows their unset
                ' values.
                RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = ASResources.No, .Type = Accountant.BusinessObjects.Resources.Resources.DocMTMoveShort,
                                                               .DocNumOrCode = String.Concat(mt.DocDate.FormatDDMMYY, ", ", mt.DocNum), .Reason = ex.Message})
                MatchedCount += 1
            End If
        End Try
    End Sub

End Class

' Imports business and exchange objects from XML elements: one complectation document, one partner
' group or one partner per call. Each routine walks the element's children by local name to fill
' an object, then stores or imports it inside its own transaction. On success it adds a "Yes"
' report row to RepRows and increments SuccImpCount. Any exception rolls back, adds a "No" row
' carrying the exception message and increments MatchedCount. Because the counters are ByRef and
' RepRows is shared, a caller can call these per element and keep running totals.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region "Import from old Trade"

    ''' <summary>
    ''' Children are handled in document order, so some checks depend on order. The header quantity
    ''' check runs only if QuantityUnit came before Quantity, and the unit mismatch check runs only
    ''' if MTComplectCode came before QuantityUnit. Lookup failures and validation failures are
    ''' thrown as ASException so the catch block reports them.
    ''' </summary>
    Public Sub XMLImportComplectation6(Doc As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Int64, ByRef MatchedCount As Int64)
        ' Created outside the Try so the catch block can still read DocDate and DocNum for the
        ' failure row, even if parsing stopped before they were set.
        Dim MTComplectationForImport As New MTComplectation(myBOS)
        ' Shared between the header and the specification rows; it is reset for each specification
        ' row so one row's material cannot affect the next.
        Dim MaterialCache As Directories.MaterialsCacheRow = Nothing
        ' Set by the header QuantityUnit and overwritten by each specification row's Quantity, so
        ' it holds whichever unit was looked up last.
        Dim QntUnitCache As Directories.QntUnitsRow = Nothing
        Try

            With MTComplectationForImport
                For Each node As XElement In Doc.Elements
                    Dim nodeName = node.Name.LocalName
                    Select Case nodeName
                        Case "DocumentNumber"
                            .DocNum = node.Value.Trim
                        Case "DocumentDate"
                            ' CDate parses using the current culture; an unparsable date throws
                            ' and becomes a failed report row.
                            .DocDate = CDate(node.Value)
                        Case "StorageExpense"
                            .StorageExpense = node.Value.Trim
                        Case "StorageIncome"
                            .StorageIncome = node.Value.Trim
                        Case "MTComplectCode"
                            .MTComplectCode = node.Value.Trim
                            MaterialCache = myBOS.Cache.Materials.GetMaterialByCode(.MTComplectCode, True)
                            If MaterialCache Is Nothing Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, .MTComplectCode))
                            ' The complectation's account is taken from the material directory,
                            ' not from the XML.
                            .ComplectSyntAcc = MaterialCache.SyntAcc
                        Case "Comment"
                            .Comment = node.Value.Trim
                        Case "Quantity"
                            .Quantity = CDec(node.Value.Trim)
                            ' Rejects a fractional quantity for a unit whose Fraction is False.
                            ' For example, 2.5 gives Fix(2.5) = 2, and since 2.5 <> 2 it throws;
                            ' 3.0 passes.
                            If QntUnitCache IsNot Nothing AndAlso Not QntUnitCache.Fraction Then
                                If .Quantity <> Fix(.Quantity) Then
                                    Throw New ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, .MTComplectCode))
                                End If
                            End If
                        Case "QuantityUnit"
                            If MaterialCache IsNot Nothing Then
                                ' Compares the trimmed directory unit with the node text, but the
                                ' error message shows the material's UnitBrief as the expected
                                ' value.
                                If Not MaterialCache.Unit.Trim = node.Value.Trim Then
                                    Throw New ASException(String.Format(Resources.Resources.QntUnitMismatch, MaterialCache.MTCode, node.Value.Trim, MaterialCache.UnitBrief))
                                End If
                            End If
                            ' Stored for the later Quantity check; it has no effect if Quantity
                            ' was already read.
                            QntUnitCache = myBOS.Cache.QntUnits.GetQntUnitByCode(node.Value.Trim, True)
                        Case "Specification"
                            ' Rows are numbered from 0 in document order, so three rows get 0, 1
                            ' and 2, and MaxRowId ends at 3.
                            Dim RowID = 0
                            For Each NodeRow In node.Elements
                                Dim SpecRow As New MTComplectation.MTComplectationSpecificationRow(MTComplectationForImport)
                                Dim ServiceCache As Directories.ServicesCacheRow = Nothing
                                ' Clears the header material so the Quantity check below sees only
                                ' this row's item.
                                MaterialCache = Nothing
                                With SpecRow
                                    For Each RowFields In NodeRow.Elements
                                        Select Case RowFields.Name.LocalName
                                            Case "ItemType"
                                                .ItemType = RowFields.Value.Trim
                                                ' ItemType must come before ItemCode, Unit, Summ and
                                                ' PartyMethod, because each of those branches on it.
                                                ' "1" takes the material path and anything else the
                                                ' service path.
                                                If Not .ItemType = "1" AndAlso Not .ItemType = "2" Then Throw New ASException(String.Format(Resources.Resources.InvalidComplectPartType, .ItemType))
                                            Case "ItemCode"
                                                .ItemCode = RowFields.Value.Trim
                                                If .ItemType = "1" Then
                                                    MaterialCache = myBOS.Cache.Materials.GetMaterialByCode(.ItemCode, True)
                                                    If MaterialCache Is Nothing Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.MaterialNotExist, .ItemCode))
                                                Else
                                                    ServiceCache = myBOS.Cache.Services.GetServiceByCode(.ItemCode, True)
                                                    If ServiceCache Is Nothing Then Throw New ASException(String.Format(Accountant.BusinessObjects.Resources.Resources.ServiceNotExist, .ItemCode))
                                                    ' Only service rows get an account from the
                                                    ' directory; material rows leave SyntAcc as it is.
                                                    .SyntAcc = ServiceCache.SyntAcc
                                                End If
                                            Case "Unit"
                                                If .ItemType = "1" Then
                                                    ' Reads the cache filled by ItemCode, so Unit is
                                                    ' expected after ItemCode in the row.
                                                    If Not MaterialCache.Unit.Trim = RowFields.Value.Trim Then Throw New ASException(String.Format(Resources.Resources.QntUnitMismatch, .ItemCode, RowFields.Value.Trim, MaterialCache.Unit.Trim))
                                                    .UnitBrief = MaterialCache.UnitBrief
                                                Else
                                                    If Not ServiceCache.Unit.Trim = RowFields.Value.Trim Then Throw New ASException(String.Format(Resources.Resources.ServiceQntUnitMismatch, .ItemCode, RowFields.Value.Trim, ServiceCache.Unit.Trim))
                                                    .UnitBrief = ServiceCache.UnitBrief
                                                End If
                                            Case "Quantity"
                                                ' The fractional check below sees the value after
                                                ' RoundAs(4).
                                                .Quantity = CDec(RowFields.Value).RoundAs(4)
                                                ' A material row is checked against its material's
                                                ' unit, and a service row against its service's
                                                ' unit. Because MaterialCache is reset per row, a
                                                ' service row reaches the ElseIf branch.
                                                If MaterialCache IsNot Nothing Then
                                                    QntUnitCache = myBOS.Cache.QntUnits.GetQntUnitByCode(MaterialCache.Unit, True)
                                                    If QntUnitCache IsNot Nothing AndAlso Not QntUnitCache.Fraction Then
                                                        If .Quantity <> Fix(.Quantity) Then
                                                            Throw New ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, MaterialCache.MTCode))
                                                        End If
                                                    End If
                                                ElseIf ServiceCache IsNot Nothing Then
                                                    QntUnitCache = myBOS.Cache.QntUnits.GetQntUnitByCode(ServiceCache.Unit, True)
                                                    If QntUnitCache IsNot Nothing AndAlso Not QntUnitCache.Fraction Then
                                                        If .Quantity <> Fix(.Quantity) Then
                                                            Throw New ASException(String.Format(Resources.Resources.ServiceQntUnitHasntFractionalPart, ServiceCache.ServCode))
                                                        End If
                                                    End If
                                                End If
                                            Case "Summ"
                                                ' The sum is kept only for service rows; for
                                                ' material rows the value is ignored.
                                                If .ItemType = "2" Then
                                                    .Summa = CDec(RowFields.Value).RoundAs(2)
                                                End If
                                            Case "PartyMethod"
                                                ' The node's text is ignored: material rows always
                                                ' get AutoSelection and service rows an empty
                                                ' string.
                                                .PartyMethod = If(.ItemType = "1", Core.Resources.AutoSelection, String.Empty)
                                        End Select
                                    Next
                                    .RowID = RowID
                                    RowID += 1
                                End With
                                ' Refers to the outer With block, so the row is added to the
                                ' complectation being imported.
                                .ComplectPartsList.Add(SpecRow)
                            Next
                            .MaxRowId = RowID
                    End Select
                Next

                ' The transit account always comes from the parameters, never from the XML.
                .TransitSyntAcc = myBOS.Params.VarianceAcc

                ' The transaction covers only the store step; everything before it is in-memory
                ' parsing and validation.
                myBOS.BeginTrans()
                .Store(New StoreRequest With {.IsImported = True, .DocLogComment = Resources.Resources.ImportedFromASTradeNewLogComment})
                myBOS.CommitTrans()
                ' Identifies the document as its date in FormatDDMMYY form, a comma, then its
                ' number.
                RepRows.Add(New ImportFromOldTradeRepRow With {
                .Imported = Core.Resources.Yes,
                .Type = Resources.Resources.DocMTComplectation,
                .DocNumOrCode = String.Format("{0}, {1}", Core.DateExtension.FormatDDMMYY(MTComplectationForImport.DocDate), MTComplectationForImport.DocNum),
                .Reason = String.Empty})
                SuccImpCount += 1
            End With
        Catch ex As Exception
            ' Every exception ends here, whether from parsing, lookup, validation or storing, and
            ' the element is reported as not imported.
            myBOS.RollBackTrans()
            RepRows.Add(New ImportFromOldTradeRepRow With {
                .Imported = Core.Resources.No,
                .Type = Resources.Resources.DocMTComplectation,
                .DocNumOrCode = String.Format("{0}, {1}", Core.DateExtension.FormatDDMMYY(MTComplectationForImport.DocDate), MTComplectationForImport.DocNum),
                .Reason = ex.Message})
            ' Counts failed elements.
            MatchedCount += 1
        End Try
    End Sub
    ''' <summary>
    ''' Reads only Code, Name and Parent and ignores other children. This method does no lookups or
    ''' checks of its own; the result depends on Import in PreserveState mode.
    ''' </summary>
    Public Sub XMLImportPartnerType6(PartnerType As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Int64, ByRef MatchedCount As Int64)
        Dim PartnerGrpForImportNew As New Exchange.PartnerType
        Try
            With PartnerGrpForImportNew
                For Each node As XElement In PartnerType.Elements
                    Select Case node.Name.LocalName
                        Case "Code"
                            .Code = node.Value.Trim
                        Case "Name"
                            .Name = node.Value.Trim
                        Case "Parent"
                            .Parent = node.Value.Trim
                    End Select
                Next
                myBOS.BeginTrans()
                ' Runs inside a transaction so that a failure during import can be rolled back in
                ' the catch block.
                PartnerGrpForImportNew.Import(myBOS, Core.Exchange.ImportMode.PreserveState)
                myBOS.CommitTrans()
            End With
            ' The partner group is identified in the report by its trimmed Code.
            RepRows.Add(New ImportFromOldTradeRepRow With {
                .Imported = Core.Resources.Yes,
                .Type = Resources.Resources.PartnerGroup,
                .DocNumOrCode = PartnerGrpForImportNew.Code,
                .Reason = ""
            })
            SuccImpCount += 1
        Catch ex As Exception
            ' Rolls back and records the exception message as the reason for the failed row.
            myBOS.RollBackTrans()
            RepRows.Add(New ImportFromOldTradeRepRow With {
                .Imported = Core.Resources.No,
                .Type = Resources.Resources.PartnerGroup,
                .DocNumOrCode = PartnerGrpForImportNew.Code,
                .Reason = ex.Message
            })
            MatchedCount += 1
        End Try
    End Sub

    ''' <summary>
    ''' Copies scalar fields as trimmed text and builds two nested lists, then hands the whole
    ''' object to Import in PreserveState mode. Unknown child elements are ignored.
    ''' </summary>
    Public Sub XMLImportPartner6(Partner As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Int64, ByRef MatchedCount As Int64)
        Dim PartnerForImportNew As New Exchange.Partner()
        Try
            With PartnerForImportNew
                For Each node As XElement In Partner.Elements
                    Dim nodeName = node.Name.LocalName
                    Select Case nodeName
                        Case "Code"
                            .Code = node.Value.Trim
                        Case "Name"
                            .Name = node.Value.Trim
                        Case "LongName"
                            .LongName = node.Value.Trim
                        Case "Type"
                            .Type = node.Value.Trim
                        Case "TaxCode"
                            .TaxCode = node.Value.Trim
                        Case "Foreign"
                            ' CBool accepts text such as "True", "False" or numbers; any other
                            ' value throws and the partner is reported as failed.
                            .Foreign = CBool(node.Value.Trim)
                        Case "Address"
                            .Address = node.Value.Trim
                        Case "BusinessAddress"
                            .BusinessAddress = node.Value.Trim
                        Case "ManagerName"
                            .ManagerName = node.Value.Trim
                        Case "ManagerPosition"
                            .ManagerPosition = node.Value.Trim
                        Case "ChiefAccountantName"
                            .ChiefAccountantName = node.Value.Trim
                        Case "ChiefAccountantPosition"
                            .ChiefAccountantPosition = node.Value.Trim
                        Case "MainAim"
                            .MainAim = node.Value.Trim
                        Case "Phone"
                            .Phone = node.Value.Trim
                        Case "StateRegister"
                            .StateRegister = node.Value.Trim
                        Case "Passport"
                            .Passport = node.Value.Trim
                        Case "SettlementAccounts"
                            ' A new list is created each time this element appears, so a second
                            ' SettlementAccounts element replaces the first.
                            .SettlementAccounts = New List(Of Exchange.PartnerSettlementAccount)
                            For Each RowNode In node.Elements
                                Dim sa = New Exchange.PartnerSettlementAccount()
                                ' Only Account and Name are read from each row; other row children
                                ' are skipped.
                                For Each RowFields In RowNode.Elements
                                    Select Case RowFields.Name.LocalName
                                        Case "Account"
                                            sa.Account = RowFields.Value.Trim
                                        Case "Name"
                                            sa.Name = RowFields.Value.Trim
                                    End Select
                                Next
                                .SettlementAccounts.Add(sa)
                            Next
                        Case "BusinessAddresses"
                            ' Built the same way as the settlement accounts: a repeated element
                            ' replaces the list, and only Name is read from each row.
                            .BusinessAddresses = New List(Of Exchange.PartnerBusinessAddressRow)
                            For Each RowNode In node.Elements
                                Dim businessAddress As New Exchange.PartnerBusinessAddressRow()
                                For Each RowFields In RowNode.Elements
                                    Select Case RowFields.Name.LocalName
                                        Case "Name"
                                            businessAddress.Name = RowFields.Value.Trim
                                    End Select
                                Next
                                .BusinessAddresses.Add(businessAddress)
                            Next
                    End Select
                Next
                myBOS.BeginTrans()
                ' Import runs after all children are parsed, so the nested lists are complete when
                ' it runs.
                PartnerForImportNew.Import(myBOS, Core.Exchange.ImportMode.PreserveState)
                myBOS.CommitTrans()
            End With
            ' The partner is identified in the report by its trimmed Code.
            RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes,
                .Type = Core.Resources.Partner,
                .DocNumOrCode = PartnerForImportNew.Code,
                .Reason = ""
            })
            SuccImpCount += 1
        Catch ex As Exception
            ' Rolls back, records the exception message and counts the failure in MatchedCount.
            myBOS.RollBackTrans()
            RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No,
                .Type = Core.Resources.Partner,
                .DocNumOrCode = PartnerForImportNew.Code,
                .Reason = ex.Message
            })
            MatchedCount += 1
        End Try
    End Sub

#End Region

End Class

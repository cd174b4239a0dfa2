' Builds a print wrapper object for a document according to its type, and imports records read
' from an older trade program's XML into the business object store. Each import method reads the
' child elements of one XElement into an exchange object. It runs that object's Import inside its
' own transaction on myBOS, then appends one row to the shared RepRows report. On success it
' increments SuccImpCount; on any exception it rolls back, records the exception message and
' increments MatchedCount, so callers can reuse one list and one pair of counters across many
' calls. Dist is a separate text helper that breaks a string into trimmed fixed-width lines.
Imports System.Data.SqlClient
Imports System.Threading.Thread
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core


Partial Public Class CommonServices
    Inherits QuataVik.Core.CommonServicesBase
#Region "Declarations"

#End Region

#Region "myBOS part (q.v. BOS_Properties.vb)"


    ''' <summary>
    ''' Chooses a print wrapper from DocType and builds it with myBOS. Most branches cast the
    ''' document to a concrete class first, so a document whose runtime class does not match its
    ''' DocType throws InvalidCastException here. A few branches, such as memorial orders, received
    ''' services and revaluations, pass the base Document unchanged.
    ''' </summary>
    Public Function GetDocumentPrintWrapper(mDocument As Document) As Object
        Select Case mDocument.DocType
            Case DocumentType.CashInDoc : Return New CashInPrint(CType(mDocument, CashIn), myBOS)
            Case DocumentType.CashOutDoc : Return New CashOutPrint(CType(mDocument, CashOut), myBOS)
            Case DocumentType.MemOrderDoc : Return New MemOrdPrint(mDocument, myBOS)
            Case DocumentType.PayOrdDoc : Return New PayOrdPrint(CType(mDocument, PayOrd), myBOS)
            Case DocumentType.MTComplectationDoc : Return New MTComplectationPrint(CType(mDocument, MTComplectation), myBOS)
            Case DocumentType.MTDeComplectationDoc : Return New MTDecomplectationPrint(CType(mDocument, MTDecomplectation), myBOS)
            Case DocumentType.MTExpenseDoc : Return New MTExpensePrint(CType(mDocument, MTExpense), myBOS)
            Case DocumentType.MTStockTakingDoc : Return New MTStockTakingPrint(CType(mDocument, MTStockTaking), myBOS)
            Case DocumentType.InvoiceForPayDoc : Return New InvoiceForPayPrint(CType(mDocument, InvoiceForPay), myBOS)
            Case DocumentType.ReconciliationDoc : Return New ReconciliationPrint(CType(mDocument, Reconciliation), myBOS)
            Case DocumentType.MTIncomeDoc : Return New MTIncomeGEPrint(CType(mDocument, MTIncomeGE), myBOS)
            Case DocumentType.MTMoveDoc : Return New MTMoveGEPrint(CType(mDocument, MTMoveGE), myBOS)
            Case DocumentType.MTInvoiceDoc : Return New MTInvoiceGEPrint(CType(mDocument, MTInvoiceGE), myBOS)
            Case DocumentType.MTInvoiceRetailDoc : Return New MTInvoiceRetailPrint(CType(mDocument, MTInvoiceRetailGE), myBOS)
            Case DocumentType.MTInvoiceUnitGEDoc : Return New MTInvoiceUnitGEPrint(CType(mDocument, MTInvoiceUnitGE), myBOS)
            Case DocumentType.MTReturnFromCustomerDoc : Return New MTReturnFromCustomerGEPrint(CType(mDocument, MTReturnFromCustomer), myBOS)
            Case DocumentType.MTReturnToSupplierDoc : Return New MTReturnToSupplierPrint(CType(mDocument, MTReturnToSupplierGE), myBOS)
            Case DocumentType.QWIncomeDoc : Return New QWIncomePrint(CType(mDocument, QWIncome), myBOS)
            Case DocumentType.QWExploitDoc : Return New QWExploitPrint(CType(mDocument, QWExploit), myBOS)
            Case DocumentType.QWMoveDoc : Return New QWMovePrint(CType(mDocument, QWMove), myBOS)
            Case DocumentType.QWOffDoc : Return New QWOffPrint(CType(mDocument, QWOff), myBOS)
            Case DocumentType.MTOverheadExpDoc : Return New MTOverheadExpPrint(CType(mDocument, MTOverheadExp), myBOS)
            Case DocumentType.MTRevaluationDoc : Return New MTRevaluationPrint(CType(mDocument, MTRevaluation), myBOS)
            Case DocumentType.ReceivedServiceDoc : Return New ReceivedServicePrint(mDocument, myBOS)
            Case DocumentType.SyntAccRevaluationDoc : Return New SyntAccRevaluationPrint(mDocument, myBOS)
            Case DocumentType.PartnerRevaluationDoc : Return New PartnerRevaluationPrint(mDocument, myBOS)
            Case DocumentType.SyntAccPartGroupRevaluationDoc : Return New SyntAccPartGroupRevaluationPrint(CType(mDocument, SyntAccPartGroupRevaluation), myBOS)
            Case DocumentType.CurrencyConversionDoc : Return New CurrencyConversionPrint(mDocument, myBOS)
            Case DocumentType.FAStockTakingDoc : Return New FAStockTakingPrint(CType(mDocument, FAStockTaking), myBOS)
            ' These five fixed-asset operation types share one wrapper, so each such document must
            ' be castable to FAMOV_Movement.
            Case DocumentType.FAPIO_PuttingIntoOperationDoc,
                DocumentType.FAMOV_MovementDoc,
                DocumentType.FATMP_TemporaryDemountingDoc,
                DocumentType.FARIO_ReturnInOperationDoc,
                DocumentType.FAOFF_WriteOffDoc
                Return New FAMovePrint(CType(mDocument, FAMOV_Movement), myBOS)

            ' Both purchase variants are printed through FAPPPPrint, and the document must be
            ' castable to InvNum.
            Case DocumentType.FAPUR_PurchaseDoc,
                DocumentType.FAPPP_PurchasePuttingDoc
                Return New FAPPPPrint(CType(mDocument, InvNum), myBOS)

            ' Reconstruction and partial liquidation share FARECPrint through the common
            ' FAREC_RVL_PRTInner type.
            Case DocumentType.FAREC_ReconstructionDoc,
                DocumentType.FAPRT_PartialLiquidationDoc
                Return New FARECPrint(CType(mDocument, FAREC_RVL_PRTInner), myBOS)

            Case DocumentType.WG_SocBenefitCalcDoc : Return New BenefitCalcPrint(CType(mDocument, WG_SocBenefitCalc), myBOS)
            Case DocumentType.WG_PaymentDoc : Return New PaymentsPrint(CType(mDocument, WG_Payments), myBOS)
            Case DocumentType.WG_PaymentsFromAccDoc : Return New WG_PaymentsFromAccountPrint(CType(mDocument, WG_PaymentsFromAccount), myBOS)
            Case DocumentType.WG_AutoFeeHoldDoc : Return New WG_AutoFeeHoldPrint(CType(mDocument, WG_AutoFeeHold), myBOS)
            Case DocumentType.HR_InOrderDoc : Return New HR_InOrderPrint(CType(mDocument, HR_InOrder), myBOS)
            Case DocumentType.HR_TransferOrderDoc : Return New HR_TransferOrderPrint(CType(mDocument, HR_TransferOrder), myBOS)
            Case DocumentType.HR_OffOrderDoc : Return New HR_OffOrderPrint(CType(mDocument, HR_OffOrder), myBOS)
            ' A document type with no print form returns Nothing rather than throwing, so callers
            ' must check the result before using it.
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' This overload chooses by report type instead of document type. Only the employee personal
    ''' paper is supported; every other ReportType returns Nothing.
    ''' </summary>
    Public Function GetDocumentPrintWrapper(RepType As ReportType, mDocument As AccountantPersistableObject) As Object
        Select Case RepType
            Case ReportType.EmplPersonalPaper : Return New EmployeePrint(CType(mDocument, Employee), myBOS)
            Case Else : Return Nothing
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Only the Code, Name and Parent elements are read; any other element is ignored, and a
    ''' missing element leaves that property at its default.
    ''' </summary>
    Public Sub XMLImportMTGroups6(MTGroup As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)
        Dim MTGr As New MaterGrp()

        ' MTGr is declared before the Try, so the Catch block can still report whatever Code had
        ' been parsed when the failure happened.
        Try
            With MTGr
                For Each Rezult In MTGroup.Elements
                    Select Case Rezult.Name.LocalName
                        Case "Code" : .Code = Rezult.Value.Trim()
                        Case "Name" : .Name = Rezult.Value.Trim()
                        Case "Parent" : .Parent = Rezult.Value.Trim()
                    End Select
                Next

                ' Each group is imported in its own transaction, so one bad group does not undo
                ' groups imported earlier.
                myBOS.BeginTrans()
                .Import(myBOS, Core.Exchange.ImportMode.PreserveState)
                myBOS.CommitTrans()
            End With
            RepRows.Add((New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes, .Type = Resources.Resources.MTGroupShort, .DocNumOrCode = MTGr.Code, .Reason = ""}))
            SuccImpCount += 1
        Catch ex As Exception
            myBOS.RollBackTrans()
            RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No, .Type = Resources.Resources.MTGroupShort, .DocNumOrCode = MTGr.Code, .Reason = ex.Message})
            ' MatchedCount is the counter that this method increments for each failed import.
            MatchedCount += 1
        End Try
    End Sub

    ''' <summary>
    ''' Scans for the first Type element and then stops. A value of "1" imports a material and "2"
    ''' imports a service. Any other value, or no Type element at all, imports nothing, adds no
    ''' report row and leaves both counters unchanged.
    ''' </summary>
    Public Sub XMLImportMaterialOrService6(Item As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)
        For Each Rezult In Item.Elements
            If Rezult.Name.LocalName = "Type" Then
                If Rezult.Value = "1" Then
                    Dim Mat As New Exchange.Material()
                    Try
                        With Mat
                            ' The fields are read in a second pass over all of Item's elements, so
                            ' they are picked up whether they appear before or after Type.
                            For Each itm In Item.Elements
                                Select Case itm.Name.LocalName
                                    Case "Code" : .Code = itm.Value.Trim()
                                    Case "Name" : .Name = itm.Value.Trim()
                                    Case "LongName" : .LongName = itm.Value.Trim()
                                    Case "Group" : .Group = itm.Value.Trim()
                                    Case "CPACode" : .CPACode = itm.Value.Trim()
                                    Case "Unit" : .Unit = itm.Value.Trim()
                                    Case "ExpMethod"
                                        ' A source ExpMethod of "3" is stored as "5"; every other
                                        ' value is passed through trimmed.
                                        If itm.Value.Trim = "3" Then
                                            .ExpMethod = "5"
                                        Else
                                            .ExpMethod = itm.Value.Trim()
                                        End If
                                    Case "Description" : .Description = itm.Value.Trim()
                                    Case "BarCode" : .BarCode = itm.Value.Trim()
                                    Case "Image" : .Image = itm.Value.Trim()
                                    ' VAT and Coeff are converted without trimming. Text that
                                    ' cannot be converted throws, and the exception is caught
                                    ' below and reported as a failed material.
                                    Case "VAT" : .VAT = CBool(itm.Value)
                                    Case "Coeff" : .Coeff = CDec(itm.Value)
                                End Select
                            Next

                            ' The account is not taken from the XML; every imported material gets
                            ' the account returned by GetMTAccountFromOptions.
                            .Acc = GetMTAccountFromOptions()
                            myBOS.BeginTrans()
                            .Import(myBOS, Core.Exchange.ImportMode.PreserveState)
                            myBOS.CommitTrans()
                        End With
                        RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes, .Type = Resources.Resources.MaterialValue, .DocNumOrCode = Mat.Code, .Reason = ""})
                        SuccImpCount += 1
                    Catch ex As Exception
                        myBOS.RollBackTrans()
                        RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No, .Type = Resources.Resources.MaterialValue, .DocNumOrCode = Mat.Code, .Reason = ex.Message})
                        MatchedCount += 1
                    End Try
                ElseIf Rezult.Value = "2" Then
                    ' A service reads fewer fields than a material and is given no account.
                    Dim Servc As New Exchange.Service()
                    Try
                        With Servc
                            For Each itm In Item.Elements
                                Select Case itm.Name.LocalName
                                    Case "Code" : .Code = itm.Value.Trim()
                                    Case "Name" : .Name = itm.Value.Trim()
                                    Case "LongName" : .LongName = itm.Value.Trim()
                                    Case "CPACode" : .CPACode = itm.Value.Trim()
                                    Case "Unit" : .Unit = itm.Value.Trim()
                                    Case "VAT" : .VAT = CBool(itm.Value)
                                    Case "BarCode" : .BarCode = itm.Value.Trim()
                                End Select
                            Next

                            myBOS.BeginTrans()
                            .Import(myBOS, Core.Exchange.ImportMode.PreserveState)
                            myBOS.CommitTrans()
                        End With
                        RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes, .Type = Core.Resources.Service, .DocNumOrCode = Servc.Code, .Reason = ""})
                        SuccImpCount += 1
                    Catch ex As Exception
                        myBOS.RollBackTrans()
                        RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No, .Type = Core.Resources.Service, .DocNumOrCode = Servc.Code, .Reason = ex.Message})
                        MatchedCount += 1
                    End Try
                End If
                ' Exits after the first Type element, so a second Type element in the same item is
                ' never processed.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Trims the input, then takes StrLength-character slices from the left, trims each slice and
    ''' appends it followed by vbCrLf. For example, "abcdefg" with a width of 3 gives "abc", "def"
    ''' and "g", each ending in a line break, with a break after the last one too. The loop stops
    ''' early at the first slice that is blank after trimming, so "ab    cd" with a width of 2
    ''' returns only "ab". An empty input returns "", and a width of 0 also returns "" because the
    ''' first slice is empty.
    ''' </summary>
    Public Function Dist(LongString As String, StrLength As Integer) As String
        Dim I As Integer = 1
        Dim Part As String = ""
        Dim result As String = ""
        LongString = LongString.Trim()

        Do While Len(LongString) > (I - 1) * StrLength
            Part = Trim(Mid(LongString, ((I - 1) * StrLength) + 1, StrLength))
            If String.IsNullOrWhiteSpace(Part) Then
                Exit Do
            End If
            result &= Part & vbCrLf
            I += 1
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Collects every part under every child of Complect into a single MTComplect and imports it in
    ''' one transaction. It adds one report row for the whole complect, keyed by the last DestCode
    ''' read. A validation error in any part rejects the entire complect.
    ''' </summary>
    Public Sub XMLImportComplectPart6(Complect As XElement, RepRows As List(Of ImportFromOldTradeRepRow), ByRef SuccImpCount As Long, ByRef MatchedCount As Long)
        Dim MTCode As String = ""
        Try
            Dim MTCompl As New MTComplect()
            Dim ComplPart As MTComplectPart

            Dim QntUnit As Directories.QntUnitsRow
            ' Reset for each part. If a part's Unit is missing or unknown, it stays False,
            ' which demands whole numbers.
            Dim FractionQnt As Boolean

            ' A new part object is created for each grandchild element, and each part is fixed to
            ' Type "1".
            MTCompl.ComplectParts = New List(Of MTComplectPart)()
            For Each Rezult In Complect.Elements
                For Each Part In Rezult.Elements
                    ComplPart = New MTComplectPart()
                    FractionQnt = False
                    With ComplPart
                        .Type = "1"
                        For Each Item In Part.Elements
                            Select Case Item.Name.LocalName
                                ' MTCode is stored outside the part because the ComplectQuantity
                                ' case and the report rows use it. DestCode must therefore come
                                ' before ComplectQuantity within a part; otherwise the lookup uses
                                ' the previous part's code, or an empty one.
                                Case "DestCode" : MTCode = Item.Value.Trim() : .MTComplectCode = MTCode
                                Case "SourceCode" : .PartCode = Item.Value.Trim()
                                Case "Unit"
                                    ' Unit must come before Quantity for its fraction rule to
                                    ' apply. If the unit is not found, Continue For moves to the
                                    ' next element and FractionQnt stays False.
                                    QntUnit = myBOS.Cache.QntUnits.GetQntUnitByCode(Item.Value.Trim(), True)
                                    If QntUnit Is Nothing Then
                                        Continue For
                                    End If
                                    FractionQnt = QntUnit.Fraction

                                Case "Quantity"
                                    If Not FractionQnt Then
                                        ' With a unit that does not allow fractions, 2.5 is
                                        ' rejected and 2.0 is accepted.
                                        If CDec(Item.Value) <> Fix(CDec(Item.Value)) Then Throw New Core.ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, .PartCode))
                                    End If
                                    ' The positivity test uses the value rounded to three places,
                                    ' so 0.0004 rounds to 0 and is rejected, while 0.0005 rounds
                                    ' to 0.001 and passes.
                                    If CDec(Item.Value).RoundAs(3) <= 0 Then Throw New Core.ASException(String.Format(Resources.Resources.MTQuantityMustBePositive, .PartCode))
                                    .Quantity = CDec(Item.Value).RoundAs(3)

                                Case "ComplectQuantity"
                                    ' ComplectQuantity is checked against the unit of the complect
                                    ' material itself, found in the cache by MTCode. If either the
                                    ' material or its unit is missing, the quantity is left unset
                                    ' without an error, and no positivity check is made here.
                                    Dim MaterialComplect As Directories.MaterialsCacheRow = myBOS.Cache.Materials.GetMaterialByCode(MTCode, True)
                                    If MaterialComplect Is Nothing Then
                                        Continue For
                                    End If
                                    QntUnit = myBOS.Cache.QntUnits.GetQntUnitByCode(MaterialComplect.Unit, True)
                                    If QntUnit Is Nothing Then
                                        Continue For
                                    End If

                                    If Not QntUnit.Fraction Then
                                        If CDec(Item.Value) <> Fix(CDec(Item.Value)) Then Throw New Core.ASException(String.Format(Resources.Resources.MTQntUnitHavntFractionalPart, .MTComplectCode))
                                    End If
                                    .ComplectQuantity = CDec(Item.Value).RoundAs(3)

                                ' SummPart is only rounded to three places; it is not validated.
                                Case "SummPart" : .SummPart = CDec(Item.Value).RoundAs(3)
                            End Select
                        Next
                    End With
                    MTCompl.ComplectParts.Add(ComplPart)
                Next
            Next

            ' The transaction wraps only the final import, so parsing and validation errors above
            ' are raised before any data is written.
            myBOS.BeginTrans()
            MTCompl.Import(myBOS, Core.Exchange.ImportMode.PreserveState)
            myBOS.CommitTrans()
            RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.Yes, .Type = Core.Resources.Complect, .DocNumOrCode = MTCode, .Reason = ""})
            SuccImpCount += 1
        Catch ex As Exception
            myBOS.RollBackTrans()
            RepRows.Add(New ImportFromOldTradeRepRow With {.Imported = Core.Resources.No, .Type = Core.Resources.Complect, .DocNumOrCode = MTCode, .Reason = ex.Message})
            MatchedCount += 1
        End Try
    End Sub
End Class

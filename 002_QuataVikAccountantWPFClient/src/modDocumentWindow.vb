' Picks the WPF editing window for a loaded accounting document, and renders print previews of a
' document from its stored print templates. GetDocumentWindow switches on DocType, casts the
' document to its concrete business-object class and assigns it to the matching window. The three
' preview functions share one pipeline: load the document by its Guid, look up templates in the
' "D" template cache, then either fill a Word template into a temporary DOCX file or build an
' XtraReportTemplate from a layout stream. Each preview pairs the rendered object with the
' template caption, and errors after loading are rethrown as DocumentPreviewException carrying the
' Guid.
Imports QuataVik.Accountant.BusinessObjects
Imports Quatavik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.PrintTemplatesSubstitution
Imports QuataVik.Core.Directories

Partial Module modDocumentWindow

    ''' <summary>
    ''' Returns Nothing when DocType matches no case, so callers must check the result. Each CType
    ''' throws InvalidCastException if a document's runtime class disagrees with its DocType, and a
    ''' Nothing argument fails at the first DocType read.
    ''' </summary>
    Friend Function GetDocumentWindow(ByVal document As Document) As IDocumentWindow

        Dim res As IDocumentWindow = Nothing

        Select Case document.DocType

            Case DocumentType.CashInDoc
                res = New CashInWindow() With {.Doc = CType(document, CashIn)}

            Case DocumentType.CashOutDoc
                res = New CashOutWindow() With {.Doc = CType(document, CashOut)}

            Case DocumentType.PayOrdDoc
                res = New PayOrdWindow() With {.Doc = CType(document, PayOrd)}

            Case DocumentType.CurrencyConversionDoc
                res = New CurrencyConversionWindow() With {.Doc = CType(document, CurrencyConversion)}

            Case DocumentType.SyntAccRevaluationDoc
                ' Both revaluation kinds share SyntAccRevaluationWindow. The constructor flag is
                ' False here and True for partner revaluation, and the document goes into
                ' SyntOrPartRevaluationDoc rather than Doc.
                res = New SyntAccRevaluationWindow(False) With {.SyntOrPartRevaluationDoc = CType(document, SyntAccRevaluation)}

            Case DocumentType.PartnerRevaluationDoc
                res = New SyntAccRevaluationWindow(True) With {.SyntOrPartRevaluationDoc = CType(document, PartnerRevaluation)}

            Case DocumentType.SyntAccPartGroupRevaluationDoc
                res = New SyntAccPartGroupRevaluationWindow() With {.Doc = CType(document, SyntAccPartGroupRevaluation)}

            Case DocumentType.ReceivedServiceDoc
                res = New ReceivedServiceWindow() With {.Doc = CType(document, ReceivedService)}

            ' Unlike most cases, the document is set through QWMTIncomeDoc rather than Doc, on the
            ' same window class the MT income flag selects.
            Case DocumentType.QWIncomeDoc
                ' Short-life items income opens MTIncomeWindow with the flag False.
                res = New MTIncomeWindow(False) With {.QWMTIncomeDoc = CType(document, QWIncome)}

            Case DocumentType.QWIncomeRemDoc
                res = New QWIncomeRemWindow() With {.Doc = CType(document, QWIncomeRem)}

            Case DocumentType.MTOverheadExpDoc
                res = New MTOverheadExpWindow() With {.Doc = CType(document, MTOverheadExp)}

            Case DocumentType.MTImportDeclarationDoc
                res = New MTImportDeclarationWindow() With {.Doc = CType(document, MTImportDeclaration)}

            Case DocumentType.MTExpenseDoc
                res = New MTExpenseWindow() With {.Doc = CType(document, MTExpense)}

            Case DocumentType.MTRevaluationDoc
                res = New MTRevaluationWindow() With {.Doc = CType(document, MTRevaluation)}

            Case DocumentType.MTVATCorrectionDoc
                res = New MTVATCorrectionWindow() With {.Doc = CType(document, MTVATCorrection)}

            Case DocumentType.MTStockTakingDoc
                res = New MTStockTakingWindow() With {.Doc = CType(document, MTStockTaking)}

            Case DocumentType.MemOrderDoc
                res = New MemOrderWindow() With {.Doc = CType(document, MemOrder)}

            Case DocumentType.QWExploitDoc
                res = New QWExploitWindow() With {.Doc = CType(document, QWExploit)}

            Case DocumentType.QWMoveDoc
                res = New QWMoveWindow() With {.Doc = CType(document, QWMove)}

            Case DocumentType.MTComplectationDoc
                res = New MTComplectationWindow() With {.Doc = CType(document, MTComplectation)}

            Case DocumentType.MTDeComplectationDoc
                res = New MTDecomplectationWindow() With {.Doc = CType(document, MTDecomplectation)}

            Case DocumentType.MTIncomeRemDoc
                res = New MTIncomeRemWindow() With {.Doc = CType(document, MTIncomeRem)}

            Case DocumentType.InvoiceForPayDoc
                res = New InvoiceForPayWindow() With {.Doc = CType(document, InvoiceForPay)}

            Case DocumentType.ReconciliationDoc
                res = New ReconciliationStatementWindow() With {.Doc = CType(document, Reconciliation)}

            ' From here the MT income, move, invoice and return types open windows and cast to
            ' classes with a GE suffix that the enum members lack.
            Case DocumentType.MTIncomeDoc
                res = New MTIncomeGEWindow With {.Doc = CType(document, MTIncomeGE)}

            Case DocumentType.MTMoveDoc
                res = New MTMoveGEWindow With {.Doc = CType(document, MTMoveGE)}

            Case DocumentType.MTInvoiceDoc
                res = New MTInvoiceGEWindow With {.Doc = CType(document, MTInvoiceGE)}

            Case DocumentType.MTReturnToSupplierDoc
                res = New MTReturnToSupplierGEWindow With {.Doc = CType(document, MTReturnToSupplierGE)}

            Case DocumentType.MTInvoiceUnitGEDoc
                res = New MTInvoiceUnitGEWindow With {.Doc = CType(document, MTInvoiceUnitGE)}

            Case DocumentType.MTInvoiceRetailDoc
                res = New MTInvoiceRetailGEWindow With {.Doc = CType(document, MTInvoiceRetailGE)}

            Case DocumentType.MTReturnFromCustomerDoc
                res = New MTReturnFromCustomerWindow With {.Doc = CType(document, MTReturnFromCustomer)}

            Case DocumentType.QWOffDoc
                res = New QWOffWindow() With {.Doc = CType(document, QWOff)}

            ' Purchase and purchase-putting share one window, which is created first so the With
            ' block can fill it. Only one document property is set, chosen by DocType, while
            ' Folder is set to FolderDocuments for both.
            Case DocumentType.FAPUR_PurchaseDoc, DocumentType.FAPPP_PurchasePuttingDoc
                res = New InvNumDocumentWindow()

                With CType(res, InvNumDocumentWindow)
                    ' DocType is tested again because the enclosing Case accepts two types.
                    If document.DocType = DocumentType.FAPUR_PurchaseDoc Then
                        .PUR_InvNumDoc = CType(document, InvNum)
                    ElseIf document.DocType = DocumentType.FAPPP_PurchasePuttingDoc Then
                        .PPP_InvNumDoc = CType(document, FAPPP_PurchasePutting)
                    End If
                    .Folder = InvNumDocumentWindow.CardFolder.FolderDocuments
                End With

            Case DocumentType.FAAMT_AmortisationDoc
                res = New FAAMT_AmortisationDocumentWindow()

                With CType(res, FAAMT_AmortisationDocumentWindow)
                    .FAAMT_AmortisationDoc = CType(document, FAAMT_Amortisation)
                    .Folder = FAAMT_AmortisationDocumentWindow.CardFolder.FolderDocuments
                End With

            ' All five fixed-asset operation types open the same window and land in the single
            ' FAMOV_MovementDoc property. The inner Select only picks the class for the cast, so
            ' each of those classes must be assignable to that property.
            Case DocumentType.FAPIO_PuttingIntoOperationDoc, DocumentType.FAMOV_MovementDoc, DocumentType.FATMP_TemporaryDemountingDoc, DocumentType.FARIO_ReturnInOperationDoc, DocumentType.FAOFF_WriteOffDoc
                res = New FAMOV_MovementDocumentWindow()

                With CType(res, FAMOV_MovementDocumentWindow)
                    Select Case document.DocType
                        Case DocumentType.FAMOV_MovementDoc
                            .FAMOV_MovementDoc = CType(document, FAMOV_Movement)
                        Case DocumentType.FAPIO_PuttingIntoOperationDoc
                            .FAMOV_MovementDoc = CType(document, FAPIO_PuttingIntoOperation)
                        Case DocumentType.FARIO_ReturnInOperationDoc
                            .FAMOV_MovementDoc = CType(document, FARIO_ReturnInOperation)
                        Case DocumentType.FATMP_TemporaryDemountingDoc
                            .FAMOV_MovementDoc = CType(document, FATMP_TemporaryDemounting)
                        Case DocumentType.FAOFF_WriteOffDoc
                            .FAMOV_MovementDoc = CType(document, FAOFF_WriteOff)
                    End Select
                    .Folder = FAMOV_MovementDocumentWindow.CardFolder.FolderDocuments
                End With

            ' These three types share a window, but each is stored in its own property, so the
            ' window can tell them apart by which one is set.
            Case DocumentType.FAREC_ReconstructionDoc, DocumentType.FARVL_RevaluationDoc, DocumentType.FAPRT_PartialLiquidationDoc
                res = New FAREC_RVL_PRTDocumentWindow()

                With CType(res, FAREC_RVL_PRTDocumentWindow)
                    Select Case document.DocType
                        Case DocumentType.FAREC_ReconstructionDoc
                            .FAREC_ReconstructionDoc = CType(document, FAREC_Reconstruction)
                        Case DocumentType.FARVL_RevaluationDoc
                            .FARVL_RevaluationDoc = CType(document, FARVL_Revaluation)
                        Case DocumentType.FAPRT_PartialLiquidationDoc
                            .FAPRT_PartialLiquidationDoc = CType(document, FAPRT_PartialLiquidation)
                    End Select
                    .Folder = FAREC_RVL_PRTDocumentWindow.CardFolder.FolderDocuments
                End With

            ' Start-date documents follow the same pattern: the property is assigned and the
            ' folder is set to FolderDocuments.
            Case DocumentType.FASTR_StartDateDoc
                res = New FASTR_StartDateDocumentWindow()

                With CType(res, FASTR_StartDateDocumentWindow)
                    .FASTR_StartDateDoc = CType(document, FASTR_StartDate)
                    .Folder = FASTR_StartDateDocumentWindow.CardFolder.FolderDocuments
                End With

            Case DocumentType.FAStockTakingDoc
                res = New FAStockTakingWindow() With {.Doc = CType(document, FAStockTaking)}

            Case DocumentType.WG_ConstFeeHoldDoc
                res = New WG_ConstFeeHoldWindow() With {.Doc = CType(document, WG_ConstFeeHold)}

            Case DocumentType.WG_AutoFeeHoldDoc
                res = New WG_AutoFeeHoldWindow() With {.Doc = CType(document, WG_AutoFeeHold)}

            ' The social-benefit calculation document opens the vacation benefit window.
            Case DocumentType.WG_SocBenefitCalcDoc
                res = New WG_VacationBenefitCalcGEWindow() With {.Doc = CType(document, WG_SocBenefitCalc)}

            Case DocumentType.WG_AbsencesDoc
                res = New WG_AbsencesWindow() With {.Doc = CType(document, WG_Absences)}

            Case DocumentType.WG_PaymentDoc
                res = New WG_PaymentsWindow() With {.Doc = CType(document, WG_Payments)}

            Case DocumentType.WG_PaymentsFromAccDoc
                res = New WG_PaymentsFromAccWindow() With {.Doc = CType(document, WG_PaymentsFromAccount)}

            Case DocumentType.WG_SyntEntriesDoc
                res = New WG_SyntEntriesWindow() With {.Doc = CType(document, WG_SyntEntries)}

            Case DocumentType.WG_AffirmWages
                res = New WG_AffirmWagesWindow() With {.Doc = CType(document, WG_AffirmWages)}

            Case DocumentType.HR_InOrderDoc
                res = New HR_InOrderWindow() With {.Doc = CType(document, HR_InOrder)}
            Case DocumentType.HR_TransferOrderDoc
                res = New HR_TransferOrderWindow() With {.Doc = CType(document, HR_TransferOrder)}
            Case DocumentType.HR_OffOrderDoc
                res = New HR_OffOrderWindow() With {.Doc = CType(document, HR_OffOrder)}

        End Select

        ' Still Nothing for any DocType not listed above.
        Return res

    End Function

    ''' <summary>
    ''' Renders the default print template for the document's type. Item1 of the result is either a
    ''' temp file path (String) for Word templates or an XtraReportTemplate whose document has
    ''' already been created. Item2 is the template caption.
    ''' </summary>
    Friend Function GetDocumentPreviewTemplate(ByVal DocISN As Guid) As Tuple(Of Object, String)

        ' Loading happens outside the Try, so load failures reach the caller unwrapped. Only later
        ' failures become DocumentPreviewException.
        Dim doc As Document = BOS.CS.LoadDocument(DocISN, False)

        Try
            ' DocType is narrowed to Byte for the lookup, so an enum value above 255 would raise
            ' OverflowException, which the Catch below wraps.
            Dim pTemplate As PrintTemplate = BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(CType(doc.DocType, Byte), "")
            If pTemplate.IsWordTemplate Then
                ' The template bytes must be written to the temp file before SubstituteToDOCX
                ' runs, because the processor fills that file in place. The returned path then
                ' points to the filled document, and nothing here deletes it.
                Using stream As System.IO.MemoryStream = BOS.CS.LoadPrintTemplate(pTemplate)
                    Dim dataSource As Object = BOS.CS.GetDocumentPrintWrapper(doc)
                    Dim binding As New TemplateBinding
                    Dim printSubstitution As PrintTemplateSubstition = binding.GetPrintSubstitution(dataSource)
                    Dim convertor As New PrintTemplateProcessor
                    Dim fName As String = SettingsHelper.GetTempFileName(pTemplate.FileExtension, "")
                    SettingsHelper.CopyToFile(fName, stream)

                    convertor.SubstituteToDOCX(printSubstitution, fName)

                    ' Returning inside Using still disposes the template stream before control
                    ' leaves the function.
                    Return New Tuple(Of Object, String)(fName, pTemplate.Caption)
                End Using
            Else
                ' The report is declared outside the Using so it survives disposal of the layout
                ' stream and can be returned. InitByDocumentType binds the print wrapper and
                ' yields a title, used below.
                Dim xrt As New XtraReportTemplate
                Using stream As System.IO.MemoryStream = BOS.CS.LoadPrintTemplate(pTemplate)
                    Dim dataSource As Object = BOS.CS.GetDocumentPrintWrapper(doc)
                    Dim sTitle As String = xrt.InitByDocumentType(New DocPrint(CType(doc.DocType, Byte)), dataSource)
                    ' IsInnerXml decides whether the stream holds an XML layout or the native
                    ' serialized layout.
                    If pTemplate.IsInnerXml Then
                        xrt.LoadLayoutFromXml(stream, False)
                    Else
                        xrt.LoadLayout(stream)
                    End If
                    ' CreateDocument generates the pages. The bookmark tree read below is
                    ' populated only after this call.
                    xrt.CreateDocument()
                    ' Tag is set to the document description built in TypeDateNum mode, so it
                    ' travels with the report object.
                    xrt.Tag = BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum)
                    ' The first bookmark is renamed only when one exists and the title is
                    ' non-empty. A layout with no bookmarks, or an empty title, keeps the layout's
                    ' own text.
                    If xrt.PrintingSystem.Document.BookmarkNodes.Count > 0 AndAlso sTitle <> "" Then
                        xrt.PrintingSystem.Document.BookmarkNodes(0).Text = sTitle
                    End If
                End Using

                Return New Tuple(Of Object, String)(xrt, pTemplate.Caption)
            End If

        Catch ex As Exception
            ' Only the message is kept, paired with DocISN. The original exception type and stack
            ' are not carried along.
            Throw New DocumentPreviewException(ex.Message, DocISN)
        End Try

    End Function

    ''' <summary>
    ''' Same rendering as GetDocumentPreviewTemplate, but the template is the first entry of the
    ''' list returned for templateName.
    ''' </summary>
    Friend Function GetDocumentPreviewTemplateByName(ByVal DocISN As Guid, ByVal templateName As String) As Tuple(Of Object, String)

        Dim doc As Document = BOS.CS.LoadDocument(DocISN, False)

        Try
            ' Indexing an empty List(Of T) with (0) throws ArgumentOutOfRangeException. That
            ' happens inside the Try, so a name with no templates surfaces as
            ' DocumentPreviewException, not Nothing.
            Dim pTemplate As PrintTemplate = BOS.Cache.Templates("D").GetDocumentPrintTemplates(CType(doc.DocType, Byte), templateName)(0)
            ' This test only catches a Nothing element at position 0. In that case both branches
            ' are skipped and execution falls through to the final Return.
            If pTemplate IsNot Nothing Then
                If pTemplate.IsWordTemplate Then
                    Using stream As System.IO.MemoryStream = BOS.CS.LoadPrintTemplate(pTemplate)
                        Dim dataSource As Object = BOS.CS.GetDocumentPrintWrapper(doc)
                        Dim binding As New TemplateBinding
                        Dim printSubstitution As PrintTemplateSubstition = binding.GetPrintSubstitution(dataSource)
                        Dim convertor As New PrintTemplateProcessor
                        Dim fName As String = SettingsHelper.GetTempFileName(pTemplate.FileExtension, "")
                        ' As in the default-template path, the file must exist before substitution
                        ' runs over it.
                        SettingsHelper.CopyToFile(fName, stream)

                        convertor.SubstituteToDOCX(printSubstitution, fName)

                        Return New Tuple(Of Object, String)(fName, pTemplate.Caption)
                    End Using
                Else
                    Dim xrt As New XtraReportTemplate
                    Using stream As System.IO.MemoryStream = BOS.CS.LoadPrintTemplate(pTemplate)
                        Dim dataSource As Object = BOS.CS.GetDocumentPrintWrapper(doc)
                        ' As above, the title is taken before the layout is loaded, and applied to
                        ' the first bookmark after CreateDocument.
                        Dim sTitle As String = xrt.InitByDocumentType(New DocPrint(CType(doc.DocType, Byte)), dataSource)

                        If pTemplate.IsInnerXml Then
                            xrt.LoadLayoutFromXml(stream, False)
                        Else
                            xrt.LoadLayout(stream)
                        End If
                        xrt.CreateDocument()
                        xrt.Tag = BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum)
                        If xrt.PrintingSystem.Document.BookmarkNodes.Count > 0 AndAlso sTitle <> "" Then
                            xrt.PrintingSystem.Document.BookmarkNodes(0).Text = sTitle
                        End If
                    End Using

                    Return New Tuple(Of Object, String)(xrt, pTemplate.Caption)
                End If
            End If
        Catch ex As Exception
            Throw New DocumentPreviewException(ex.Message, DocISN)
        End Try

        ' Reached only when the first template entry is Nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Renders every template listed for the type, passing an empty name, in the order the cache
    ''' returns them. An empty template list gives an empty result. A failure on any template throws
    ''' the whole call: the partly filled list is not returned, while temp files already written
    ''' stay on disk.
    ''' </summary>
    Friend Function GetDocumentPreviewTemplateList(ByVal DocISN As Guid) As List(Of Tuple(Of Object, String))

        Dim doc As Document = BOS.CS.LoadDocument(DocISN, False)
        Dim res As New List(Of Tuple(Of Object, String))

        Try
            Dim pTemplateList As List(Of PrintTemplate) = BOS.Cache.Templates("D").GetDocumentPrintTemplates(CType(doc.DocType, Byte), "")
            For Each pTemplate As PrintTemplate In pTemplateList

                If pTemplate.IsWordTemplate Then
                    Using stream As System.IO.MemoryStream = BOS.CS.LoadPrintTemplate(pTemplate)
                        ' The print wrapper is fetched again for each template, so every rendering
                        ' gets its own data source from the same loaded document.
                        Dim dataSource As Object = BOS.CS.GetDocumentPrintWrapper(doc)
                        Dim binding As New TemplateBinding
                        Dim printSubstitution As PrintTemplateSubstition = binding.GetPrintSubstitution(dataSource)
                        Dim convertor As New PrintTemplateProcessor
                        ' Each Word template gets a separate temp file, so two templates with the
                        ' same extension do not overwrite each other.
                        Dim fName As String = SettingsHelper.GetTempFileName(pTemplate.FileExtension, "")
                        SettingsHelper.CopyToFile(fName, stream)

                        convertor.SubstituteToDOCX(printSubstitution, fName)

                        res.Add(New Tuple(Of Object, String)(fName, pTemplate.Caption))
                    End Using
                Else
                    Dim xrt As New XtraReportTemplate
                    Using stream As System.IO.MemoryStream = BOS.CS.LoadPrintTemplate(pTemplate)
                        Dim dataSource As Object = BOS.CS.GetDocumentPrintWrapper(doc)
                        Dim sTitle As String = xrt.InitByDocumentType(New DocPrint(CType(doc.DocType, Byte)), dataSource)

                        If pTemplate.IsInnerXml Then
                            xrt.LoadLayoutFromXml(stream, False)
                        Else
                            xrt.LoadLayout(stream)
                        End If
                        xrt.CreateDocument()
                        xrt.Tag = BOS.CS.GetDocumentDescription(doc, DocumentDescriptionMode.TypeDateNum)
                        If xrt.PrintingSystem.Document.BookmarkNodes.Count > 0 AndAlso sTitle <> "" Then
                            xrt.PrintingSystem.Document.BookmarkNodes(0).Text = sTitle
                        End If
                        ' The report is added after CreateDocument and the bookmark rename, so
                        ' every list entry is complete. Adding inside the Using is safe because
                        ' the report no longer needs the stream once its layout is loaded.
                        res.Add(New Tuple(Of Object, String)(xrt, pTemplate.Caption))
                    End Using
                End If
            Next

            ' Returned only after every template has rendered.
            Return res
        Catch ex As Exception
            ' As in the other preview functions, the wrapped exception keeps the message and the
            ' document Guid.
            Throw New DocumentPreviewException(ex.Message, DocISN)
        End Try

    End Function

End Module

' Handles commands on the documents journal that either start a new document from the row the user
' has focused or email invoices. Each create command follows one pattern: it reads the focused row
' from Main.CurrentViewPanel, loads the full document with the row's type and ISN, and passes it
' to a modDocumentWindow helper. One of these commands first opens a context menu of document
' types and, on click, picks the helper from the clicked item's Tag. For email, SendDocsByEmail
' collects invoice rows, splits them by type and passes each list to its sender. Each sender
' groups invoices by partner, merges their preview reports into one PDF per partner and opens a
' MAPI mail popup whose subject comes from GetMessageSubject.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports QuataVik.Core.UI.SendFileTo
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports ReportData = QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider.ReportDataSet
Imports DevExpress.Xpf.Grid

Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI


Namespace Reports
Partial Public Class DocumentsJournalDataView
    Inherits DataView(Of DataRow, BusinessObjectsServer)


    ''' <summary>
    ''' Returns without doing anything when there is no current panel or no focused row. Otherwise
    ''' it passes the loaded document to the shared expense-document helper.
    ''' </summary>
    Private Sub CreateNewMTExpenseDoc()
        If Main.CurrentViewPanel Is Nothing Then Return

        Dim DocRow As DataRow = Main.CurrentViewPanel.FocusedRow

        If DocRow Is Nothing Then Return


        Dim DocTemp As Document = Main.BOS.CS.LoadDocument(DocRow.fDocType, DocRow.ISN, False)

        modDocumentWindow.CreateNewMTExpenseDocCommon(DocTemp)


    End Sub

    ''' <summary>
    ''' Routed-event form of the same pattern, handing the loaded document to the
    ''' cash-out-by-employee helper.
    ''' </summary>
    Private Sub CreateCashOutDocsByEmpl(sender As Object, e As Windows.RoutedEventArgs)



        If Main.CurrentViewPanel Is Nothing Then Exit Sub

        Dim DocRow As DataRow = Main.CurrentViewPanel.FocusedRow

        If DocRow Is Nothing Then Exit Sub

        Dim DocTemp As Document = Main.BOS.CS.LoadDocument(DocRow.fDocType, DocRow.ISN, False)

        modDocumentWindow.CreateNewCashOutDocsByEmplCommon(DocTemp)

    End Sub

    ''' <summary>
    ''' Lets a UI event run the same logic as the parameterless overload below.
    ''' </summary>
    Private Sub CreatePaymentOrdersByEmpl(sender As Object, e As Windows.RoutedEventArgs)

        CreatePaymentOrdersByEmpl()


    End Sub

    ''' <summary>
    ''' Same guard-and-load pattern as the other create commands, ending in the
    ''' payment-orders-by-employee helper.
    ''' </summary>
    Private Sub CreatePaymentOrdersByEmpl()

        If Main.CurrentViewPanel Is Nothing Then Exit Sub

        Dim DocRow As DataRow = Main.CurrentViewPanel.FocusedRow

        If DocRow Is Nothing Then Exit Sub

        Dim DocTemp As Document = Main.BOS.CS.LoadDocument(DocRow.fDocType, DocRow.ISN, False)

        modDocumentWindow.CreateNewPaymentOrdersByEmplCommon(DocTemp)

    End Sub

    ''' <summary>
    ''' Builds a context menu in code each time it is called and opens it immediately. The menu
    ''' lists the document types returned for mReportType, kept in the provider's order. Any
    ''' exception is passed to Settings.ErrorHandler rather than propagated.
    ''' </summary>
    Private Sub ShowNewDocumentsForMTStockTaking()
        Try

            Dim CM As New ContextMenu


            CM.FontFamily = New Media.FontFamily(Settings.GetFontFamily)
            CM.FontSize = Settings.GetFontSize

            Dim dRowList As List(Of BusinessObjects.DirectoriesInner.DocumentTypesRow) = Main.BOS.Data.GetDocumentTypesDataProviderInnerDir(False, mReportType).Execute

            For Each drRow As BusinessObjects.DirectoriesInner.DocumentTypesRow In dRowList

                ' Only these four types get a menu item. If the provider returns none of them, the
                ' menu still opens, with no items.
                If drRow.fType.Inlist(DocumentType.MTIncomeDoc, DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc, DocumentType.MTExpenseDoc) Then

                    Dim MI As New MenuItem
                    MI.Header = drRow.fComment
                    ' The Tag carries the DocumentType that CreateNewDocumentsForMTStockTaking
                    ' casts back and dispatches on.
                    MI.Tag = drRow.fType
                    ' Every item shares one handler, so the Tag is the only thing that tells the
                    ' clicks apart.
                    AddHandler MI.Click, AddressOf CreateNewDocumentsForMTStockTaking
                    CM.Items.Add(MI)
                End If
            Next
            CM.ToolTip = Core.Resources.NewDocuments
            ' Centres the menu on the layout manager instead of at the mouse position. The zero
            ' offsets keep it exactly centred.
            CM.PlacementTarget = Settings.HostingEnvironment.LayoutManager
            CM.Placement = Controls.Primitives.PlacementMode.Center
            CM.VerticalOffset = 0
            CM.HorizontalOffset = 0
            CM.IsOpen = True
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Click handler for the items built above. The sender must be a MenuItem whose Tag is a
    ''' DocumentType, otherwise DirectCast throws and the error is reported through the Catch. The
    ''' focused document is loaded before the type is checked. A Tag matching none of the four types
    ''' loads the document and then does nothing.
    ''' </summary>
    Private Sub CreateNewDocumentsForMTStockTaking(sender As Object, e As RoutedEventArgs)
        Try
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            Dim DocRow As DataRow = Main.CurrentViewPanel.FocusedRow

            If DocRow Is Nothing Then Exit Sub

            Dim DocTemp As Document = Main.BOS.CS.LoadDocument(DocRow.fDocType, DocRow.ISN, False)
            Dim docTypeValue As DocumentType = DirectCast(DirectCast(sender, MenuItem).Tag, DocumentType)

            If docTypeValue = DocumentType.MTIncomeDoc Then
                modDocumentWindow.CreateNewMTIncomeDocCommon(DocTemp)
                Exit Sub
            End If

            If docTypeValue = DocumentType.MTInvoiceDoc Then
                modDocumentWindow.CreateNewMTInvoiceDocCommon(DocTemp)
                Exit Sub
            End If

            If docTypeValue = DocumentType.MTInvoiceRetailDoc Then
                ' The retail helper takes True as a second argument, the same value
                ' CreateNewMTInvoiceRetailDoc passes.
                modDocumentWindow.CreateNewMTInvoiceRetailDocCommon(DocTemp, True)
                Exit Sub
            End If

            If docTypeValue = DocumentType.MTExpenseDoc Then
                modDocumentWindow.CreateNewMTExpenseDocCommon(DocTemp)
                Exit Sub
            End If

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same guard-and-load pattern, ending in the invoice helper.
    ''' </summary>
    Private Sub CreateNewMTInvoiceDoc()


        If Main.CurrentViewPanel Is Nothing Then Exit Sub

        Dim DocRow As DataRow = Main.CurrentViewPanel.FocusedRow

        If DocRow Is Nothing Then Exit Sub

        Dim DocTemp As Document = Main.BOS.CS.LoadDocument(DocRow.fDocType, DocRow.ISN, False)

        modDocumentWindow.CreateNewMTInvoiceDocCommon(DocTemp)

    End Sub
    ''' <summary>
    ''' Same as CreateNewMTInvoiceDoc but uses the retail helper with True, matching the menu
    ''' dispatch above.
    ''' </summary>
    Private Sub CreateNewMTInvoiceRetailDoc()
        If Main.CurrentViewPanel Is Nothing Then Exit Sub

        Dim DocRow As DataRow = Main.CurrentViewPanel.FocusedRow

        If DocRow Is Nothing Then Exit Sub

        Dim DocTemp As Document = Main.BOS.CS.LoadDocument(DocRow.fDocType, DocRow.ISN, False)

        modDocumentWindow.CreateNewMTInvoiceRetailDocCommon(DocTemp, True)

    End Sub

    ''' <summary>
    ''' Builds a subject only for MTInvoiceDoc and InvoiceForPayDoc; any other type returns an empty
    ''' string. On Windows 8 or later, localized Core resources are used. On older systems the
    ''' English-culture resource is used and the company name is passed through TranslitGeorgian. A
    ''' company name that is blank after Trim, for example "  ", gets no supplier suffix, so the
    ''' subject is only the base text.
    ''' </summary>
    Private Function GetMessageSubject(DocType As DocumentType) As String
        Dim isWin8OrGreater As Boolean = QuataVik.Core.SettingsHelper.IsOSVersionWindows8OrGreater()
        Dim strSupplierInfo As String = Main.BOS.Params.CompanyName.Trim
        Dim subject As String = ""

        Select Case DocType
            Case DocumentType.MTInvoiceDoc, DocumentType.InvoiceForPayDoc
                If DocType = DocumentType.MTInvoiceDoc Then
                    If isWin8OrGreater Then
                        subject = Core.Resources.SendInvoiceMailSubject
                    Else
                        subject = BusinessObjects.Resources.Resources.ResourceManager.GetString("SendInvoiceMailSubject", SettingsHelper.EN_Culture)
                    End If
                Else
                    If isWin8OrGreater Then
                        subject = Core.Resources.SendInvoiceForPayMailSubject
                    Else
                        subject = BusinessObjects.Resources.Resources.ResourceManager.GetString("SendInvoiceForPayMailSubject", SettingsHelper.EN_Culture)
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(strSupplierInfo) Then
                    If isWin8OrGreater Then
                        subject = subject & " " & String.Format(Core.Resources.FromSupplier, strSupplierInfo)
                    Else
                        subject = subject & " " & String.Format(BusinessObjects.Resources.Resources.ResourceManager.GetString("FromSupplier", SettingsHelper.EN_Culture), QuataVik.Core.Text.StringConverter.TranslitGeorgian(strSupplierInfo))
                    End If
                End If

        End Select
        Return subject
    End Function

    ''' <summary>
    ''' Works in two passes. The first pass reloads every invoice by ISN, checks drafts and groups
    ''' the invoices by PartnerID. The second pass sends one mail popup per partner, with one merged
    ''' PDF. For example, invoices for partners 5, 5 and 7 produce two popups, the first carrying
    ''' both invoices for partner 5. Any exception in the first pass aborts the whole batch before
    ''' any mail is prepared.
    ''' </summary>
    Private Sub SendInvoiceForPayByEmail(InvoicesForPayList As List(Of InvoiceForPay))
        Dim invoiceForPayListByPartnerDic As New Dictionary(Of Integer, List(Of InvoiceForPay))
        Dim invoiceForPayListByPartner As List(Of InvoiceForPay)
        Dim loadedInvoice As InvoiceForPay
        Dim mailer As MAPI
        Dim messageBody As String
        Dim partnerCacheObject As BusinessObjects.Directories.PartnersCacheRow
        Dim attachmentFileName As String
        Dim index As Integer
        Dim reportToPrint1 As XtraReportTemplate
        Dim reportToPrint As XtraReportTemplate
        Dim sendingMultiplyDocuments As Boolean

        For Each invFor As InvoiceForPay In InvoicesForPayList

            loadedInvoice = New InvoiceForPay(Main.BOS, invFor.ISN)
            If loadedInvoice Is Nothing Then
                Continue For
            End If
            ' A draft with any zero-amount specification row throws. This stops sending for every
            ' partner, not just the partner that draft belongs to.
            If loadedInvoice.IsDraft Then
                For Each mtInv As MTInvoiceRetail.MTInvoiceSpecificationRow In loadedInvoice.MTList
                    If mtInv.Summa = 0D Then
                        Throw New QuataVik.Core.ASException(Core.Resources.ExistsRowWithZeroAmountInSelection)
                    End If
                Next
            End If

            invoiceForPayListByPartner = New List(Of InvoiceForPay)

            ' The first invoice for a partner stores a new list in the dictionary. Later invoices
            ' are appended to the stored list, which TryGetValue puts into the variable.
            If invoiceForPayListByPartnerDic.ContainsKey(loadedInvoice.PartnerID) Then
                invoiceForPayListByPartnerDic.TryGetValue(loadedInvoice.PartnerID, invoiceForPayListByPartner)
                invoiceForPayListByPartner.Add(loadedInvoice)
            Else
                invoiceForPayListByPartner.Add(loadedInvoice)
                invoiceForPayListByPartnerDic.Add(loadedInvoice.PartnerID, invoiceForPayListByPartner)
            End If

        Next
        ' The error text uses the panel's selected count, which is zero when the call came from
        ' the focused row alone.
        If invoiceForPayListByPartnerDic.Count = 0 Then Throw New ASException(String.Format(Core.Resources.SelectedDocsNotForSending, Main.CurrentViewPanel.GetSelectedCount))

        Dim isOSVersionWindows8OrGreater As Boolean = QuataVik.Core.SettingsHelper.IsOSVersionWindows8OrGreater()
        ' Supplier info is computed once and reused in every partner's message body.
        Dim strSupplierInfo As String = Main.BOS.CSBase.GetMessageBodySupplierInfo(Main.BOS.Params.TaxCode, Main.BOS.Params.CompanyName.Trim)

        For Each keyValuePairObj As KeyValuePair(Of Integer, List(Of InvoiceForPay)) In invoiceForPayListByPartnerDic

            ' File name is the prefix and FormatYYYYMMDD date, then the partner's PartCode with no
            ' separator, then ".pdf". For example, PartCode "P01" gives "Transfer invoice(s)_" +
            ' date + "P01.pdf".
            attachmentFileName = String.Format("Transfer invoice(s)_{0}", Date.Now.FormatYYYYMMDD)

            ' When the partner is missing from the cache, the name gets no code, the body gets no
            ' buyer info and no recipient is added. The user then has to type the address in the
            ' popup.
            partnerCacheObject = Main.BOS.Cache.Partners().GetPartnerByID(keyValuePairObj.Key)

            If partnerCacheObject IsNot Nothing Then attachmentFileName += partnerCacheObject.PartCode

            attachmentFileName += ".pdf"

            ' Body layout is a line break, supplier info, optional buyer info and a blank line.
            ' One date-and-sum line per invoice follows. The whole text is then placed into the
            ' {0} slot of the mail-body template.
            messageBody = vbCrLf

            messageBody += strSupplierInfo

            If partnerCacheObject IsNot Nothing Then
                messageBody = messageBody & Main.BOS.CSBase.GetMessageBodyBuyerInfo(partnerCacheObject.TaxCode, partnerCacheObject.Caption)
            End If

            messageBody += vbCrLf

            index = 0
            ' Starts from an empty template with a bookmark and continuous page numbering. When
            ' index is 0, a usable preview template replaces it outright; after that, each
            ' template's pages are appended to it. index counts every invoice, including ones
            ' whose template failed or was Nothing. So if the first invoice yields no template,
            ' later pages are appended to the empty starting template.
            reportToPrint = New XtraReportTemplate
            reportToPrint.Bookmark = Core.Resources.Documents
            reportToPrint.CreateDocument()
            reportToPrint.PrintingSystem.ContinuousPageNumbering = True
            For Each invForPay As InvoiceForPay In keyValuePairObj.Value
                ' A failure building one invoice's preview is reported and skipped. That invoice
                ' still gets its line in the body.
                Try

                    Dim reportToPrintByDoc As Tuple(Of Object, String) = GetDocumentPreviewTemplate(invForPay.ISN)
                    If reportToPrintByDoc IsNot Nothing Then
                        reportToPrint1 = TryCast(reportToPrintByDoc.Item1, XtraReportTemplate)
                        If Not IsNothing(reportToPrint1) Then
                            If index = 0 Then
                                reportToPrint = reportToPrint1
                            Else
                                reportToPrint.Pages.AddRange(reportToPrint1.Pages)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
                index = index + 1
                ' On older Windows these labels come from ResourceManager.GetString without a
                ' culture, so the current UI culture applies. The subject and body templates, by
                ' contrast, ask for the English culture explicitly.
                If isOSVersionWindows8OrGreater Then
                    messageBody = messageBody & vbCrLf & Core.Resources.DateWord & Core.Resources.ArmenianBut & " " & invForPay.DocDate.FormatDDMMYY & ", " & Core.Resources.Summa & Core.Resources.ArmenianBut & " " & invForPay.Summ.CurrencyFormat
                Else
                    messageBody = messageBody & vbCrLf & BusinessObjects.Resources.Resources.ResourceManager.GetString("DateWord") & BusinessObjects.Resources.Resources.ResourceManager.GetString("ArmenianBut") & " " & invForPay.DocDate.FormatDDMMYY & ", " & BusinessObjects.Resources.Resources.ResourceManager.GetString("Summa") & BusinessObjects.Resources.Resources.ResourceManager.GetString("ArmenianBut") & " " & invForPay.Summ.CurrencyFormat
                End If

            Next

            If isOSVersionWindows8OrGreater Then
                messageBody = String.Format(Core.Resources.SendInvoiceForPayMailBody, messageBody)
            Else
                messageBody = String.Format(BusinessObjects.Resources.Resources.ResourceManager.GetString("SendInvoiceForPayMailBody", SettingsHelper.EN_Culture), messageBody)
            End If

            ' The PDF is written to the temp folder. A second export for the same partner on the
            ' same day reuses the same file name.
            attachmentFileName = IO.Path.Combine(SettingsHelper.GetTempPath, attachmentFileName)
            reportToPrint.ExportToPdf(attachmentFileName)

            ' A new MAPI object per partner, so attachments and recipients never carry over
            ' between partners. The recipient is set only when the cached partner has a non-blank
            ' Email.
            mailer = New MAPI
            mailer.AddAttachment(attachmentFileName)
            If partnerCacheObject IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(partnerCacheObject.Email) Then
                mailer.AddRecipientTo(partnerCacheObject.Email)
            End If

            sendingMultiplyDocuments = False
            ' One popup is opened per partner, in dictionary order, with the InvoiceForPayDoc
            ' subject and an extra trailing line break on the body.
            mailer.SendMailPopup(GetMessageSubject(DocumentType.InvoiceForPayDoc), messageBody + vbCrLf, sendingMultiplyDocuments)

        Next

    End Sub

    ''' <summary>
    ''' With nothing selected, only the focused row is used; if it is neither type, the method
    ''' exits. With a selection, rows of other types are skipped silently. MT invoices are sent
    ''' before invoice-for-pay documents. An exception from the first sender, such as a zero-amount
    ''' draft, propagates, so the second list is not sent.
    ''' </summary>
    Private Sub SendDocsByEmail()

        Dim MTInvoiceList As New List(Of MTInvoiceGE)
        Dim MTInvoice As MTInvoiceGE

        Dim invoiceForPayList As New List(Of InvoiceForPay)
        Dim invoiceForPayDoc As InvoiceForPay

        If Main.CurrentViewPanel Is Nothing Then Exit Sub
        If Not Main.CurrentViewPanel.GetSelectedAny Then
            Dim focusedDataRow As DataRow = Main.CurrentViewPanel.FocusedRow()
            If focusedDataRow Is Nothing Then Return
            If focusedDataRow.fDocType = DocumentType.InvoiceForPayDoc Then
                invoiceForPayDoc = New InvoiceForPay(Main.BOS, focusedDataRow.ISN)
                If invoiceForPayDoc Is Nothing Then Exit Sub
                invoiceForPayList.Add(invoiceForPayDoc)
            ElseIf focusedDataRow.fDocType = DocumentType.MTInvoiceDoc Then
                MTInvoice = New MTInvoiceGE(Main.BOS, focusedDataRow.ISN)
                If MTInvoice Is Nothing Then Exit Sub
                MTInvoiceList.Add(MTInvoice)
            Else
                Exit Sub
            End If

        Else
            ' Each selected row is loaded here and again inside the sender, which reloads by ISN.
            For Each selectedRow As DataRow In Main.CurrentViewPanel.GetSelectedRows(Of DataRow)()
                If selectedRow.fDocType = DocumentType.InvoiceForPayDoc Then
                    invoiceForPayDoc = New InvoiceForPay(Main.BOS, selectedRow.ISN)
                    If invoiceForPayDoc IsNot Nothing Then invoiceForPayList.Add(invoiceForPayDoc)
                ElseIf selectedRow.fDocType = DocumentType.MTInvoiceDoc Then
                    MTInvoice = New MTInvoiceGE(Main.BOS, selectedRow.ISN)
                    If MTInvoice IsNot Nothing Then MTInvoiceList.Add(MTInvoice)
                End If

            Next
        End If
        If MTInvoiceList.Count > 0 Then
            SendInvoiceByEmail(MTInvoiceList)

        End If

        If invoiceForPayList.Count > 0 Then
            SendInvoiceForPayByEmail(invoiceForPayList)
        End If

    End Sub

    ''' <summary>
    ''' Follows the same two passes as SendInvoiceForPayByEmail but for MTInvoiceGE. The differences
    ''' are the "Invoice(s)_" file prefix, the SendInvoicePDFMailBody template and the MTInvoiceDoc
    ''' subject. Despite its name, the parameter holds MTInvoiceGE objects.
    ''' </summary>
    Private Sub SendInvoiceByEmail(InvoicesForPayList As List(Of MTInvoiceGE))
        Dim invoiceForPayListByPartnerDic As New Dictionary(Of Integer, List(Of MTInvoiceGE))
        Dim invoiceForPayListByPartner As List(Of MTInvoiceGE)
        Dim loadedInvoice As MTInvoiceGE
        Dim mailer As MAPI
        Dim messageBody As String
        Dim partnerCacheObject As BusinessObjects.Directories.PartnersCacheRow
        Dim attachmentFileName As String
        Dim index As Integer
        Dim reportToPrint1 As XtraReportTemplate
        Dim reportToPrint As XtraReportTemplate
        Dim sendingMultiplyDocuments As Boolean
        For Each invFor As MTInvoiceGE In InvoicesForPayList

            'to read some related information (e.q: directions) we need to load real MTInvoiceGE object
            loadedInvoice = New MTInvoiceGE(Main.BOS, invFor.ISN)
            If loadedInvoice Is Nothing Then
                Continue For
            End If
            If loadedInvoice.IsDraft Then
                For Each mtInv As MTInvoiceRetail.MTInvoiceSpecificationRow In loadedInvoice.MTList
                    If mtInv.Summa = 0D Then
                        Throw New QuataVik.Core.ASException(Core.Resources.ExistsRowWithZeroAmountInSelection)
                    End If
                Next
            End If
            ' Same grouping as above: a new list is stored for a partner's first invoice, and
            ' later invoices are appended to the list read back by TryGetValue.
            If invoiceForPayListByPartnerDic.ContainsKey(loadedInvoice.PartnerID) Then
                invoiceForPayListByPartner = New List(Of MTInvoiceGE)
                invoiceForPayListByPartnerDic.TryGetValue(loadedInvoice.PartnerID, invoiceForPayListByPartner)
                invoiceForPayListByPartner.Add(loadedInvoice)
            Else
                invoiceForPayListByPartner = New List(Of MTInvoiceGE)
                invoiceForPayListByPartner.Add(loadedInvoice)
                invoiceForPayListByPartnerDic.Add(loadedInvoice.PartnerID, invoiceForPayListByPartner)
            End If

        Next
        ' Reached only when every loaded invoice was skipped. The count shown is the panel's
        ' current selection.
        If invoiceForPayListByPartnerDic.Count = 0 Then Throw New ASException(String.Format(Core.Resources.SelectedDocsNotForSending, Main.CurrentViewPanel.GetSelectedCount))

        Dim isOSVersionWindows8OrGreater As Boolean = QuataVik.Core.SettingsHelper.IsOSVersionWindows8OrGreater()
        Dim strSupplierInfo As String = Main.BOS.CSBase.GetMessageBodySupplierInfo(Main.BOS.Params.TaxCode, Main.BOS.Params.CompanyName.Trim)

        For Each keyValuePairObj As KeyValuePair(Of Integer, List(Of MTInvoiceGE)) In invoiceForPayListByPartnerDic

            ' Same naming scheme as the invoice-for-pay export, for example "Invoice(s)_" + date +
            ' PartCode + ".pdf".
            attachmentFileName = String.Format("Invoice(s)_{0}", Date.Now.FormatYYYYMMDD)

            partnerCacheObject = Main.BOS.Cache.Partners().GetPartnerByID(keyValuePairObj.Key)

            If partnerCacheObject IsNot Nothing Then attachmentFileName += partnerCacheObject.PartCode

            attachmentFileName += ".pdf"

            messageBody = vbCrLf

            messageBody += strSupplierInfo

            If partnerCacheObject IsNot Nothing Then
                messageBody = messageBody & Main.BOS.CSBase.GetMessageBodyBuyerInfo(partnerCacheObject.TaxCode, partnerCacheObject.Caption)
            End If

            messageBody += vbCrLf

            ' Same merge rule: the template at index 0 replaces the empty one, and later templates
            ' have their pages appended.
            index = 0
            reportToPrint = New XtraReportTemplate
            reportToPrint.Bookmark = Core.Resources.Documents
            reportToPrint.CreateDocument()
            reportToPrint.PrintingSystem.ContinuousPageNumbering = True
            For Each invForPay As MTInvoiceGE In keyValuePairObj.Value
                Try

                    Dim reportToPrintByDoc As Tuple(Of Object, String) = GetDocumentPreviewTemplate(invForPay.ISN)
                    If reportToPrintByDoc IsNot Nothing Then
                        reportToPrint1 = TryCast(reportToPrintByDoc.Item1, XtraReportTemplate)
                        If Not IsNothing(reportToPrint1) Then
                            If index = 0 Then
                                reportToPrint = reportToPrint1
                            Else
                                reportToPrint.Pages.AddRange(reportToPrint1.Pages)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Settings.ErrorHandler(ex)
                End Try
                index = index + 1
                If isOSVersionWindows8OrGreater Then
                    messageBody = messageBody & vbCrLf & Core.Resources.DateWord & Core.Resources.ArmenianBut & " " & invForPay.DocDate.FormatDDMMYY & ", " & Core.Resources.Summa & Core.Resources.ArmenianBut & " " & invForPay.Summ.CurrencyFormat
                Else
                    messageBody = messageBody & vbCrLf & BusinessObjects.Resources.Resources.ResourceManager.GetString("DateWord") & BusinessObjects.Resources.Resources.ResourceManager.GetString("ArmenianBut") & " " & invForPay.DocDate.FormatDDMMYY & ", " & BusinessObjects.Resources.Resources.ResourceManager.GetString("Summa") & BusinessObjects.Resources.Resources.ResourceManager.GetString("ArmenianBut") & " " & invForPay.Summ.CurrencyFormat
                End If

            Next

            If isOSVersionWindows8OrGreater Then
                ' The per-partner text is placed into the PDF-invoice body template rather than
                ' the invoice-for-pay one.
                messageBody = String.Format(Core.Resources.SendInvoicePDFMailBody, messageBody)
            Else
                messageBody = String.Format(BusinessObjects.Resources.Resources.ResourceManager.GetString("SendInvoicePDFMailBody", SettingsHelper.EN_Culture), messageBody)
            End If

            attachmentFileName = IO.Path.Combine(SettingsHelper.GetTempPath, attachmentFileName)
            reportToPrint.ExportToPdf(attachmentFileName)

            mailer = New MAPI
            mailer.AddAttachment(attachmentFileName)
            If partnerCacheObject IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(partnerCacheObject.Email) Then
                mailer.AddRecipientTo(partnerCacheObject.Email)
            End If

            sendingMultiplyDocuments = False
            ' The subject uses the MTInvoiceDoc branch of GetMessageSubject, so it differs from
            ' the invoice-for-pay mails.
            mailer.SendMailPopup(GetMessageSubject(DocumentType.MTInvoiceDoc), messageBody + vbCrLf, sendingMultiplyDocuments)

        Next

    End Sub

End Class
End Namespace

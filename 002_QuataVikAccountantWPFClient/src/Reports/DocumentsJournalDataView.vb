' Builds a documents-journal report view whose filters, columns, help topic, name and caption are
' all chosen from one report-type string passed to the constructor. The constructor turns that
' string, the tax-invoice type and the optional account into Boolean flags. It then asks the
' server data access for the matching journal provider, registers the filter parameters and adds
' the columns in display order. The flags are assigned only in the constructor, and every later
' member reads only them and the stored report type. The typed filter properties are thin wrappers
' that read and write parameter values by name.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Reports.DocumentsJournalDataProvider
Imports System.Windows
Imports Resources = QuataVik.Core.Resources

Namespace Reports
    Partial Public Class DocumentsJournalDataView
        Inherits DataView(Of BusinessObjects.Reports.DocumentsJournalDataProvider.DataRow, BusinessObjects.BusinessObjectsServer)

#Region "Class variables"
        ''' <summary>
        ''' Raw report-type code, compared with exact codes everywhere. A code that matches none of
        ''' them sets no single-type flag and falls into the default branches of HelpID and
        ''' InnerCaption.
        ''' </summary>
        Private mReportType As String
        Private mAccount As String
        ''' <summary>
        ''' Consulted only together with the INVOICES report type. For every other type it has no
        ''' effect on filters, columns, help topic, name or caption.
        ''' </summary>
        Private mTaxInvoiceDocType As BusinessObjects.Common.CommonConst.TaxInvoiceTypes
        Private IsVisibleOrderNumColumn As Boolean
        Private bMTDocument As Boolean
        Private bWGDocument As Boolean
        Private bWGPayments As Boolean
        Private bHRDocument As Boolean
        Private bQWDocument As Boolean
        Private IsPurchaseDocuments As Boolean
        ''' <summary>
        ''' True only for INVOICES with the Received tax-invoice type. This one flag removes the
        ''' DocType, PartnerCode, DocState and ShowDC filters and most of the partner, comment and
        ''' state columns.
        ''' </summary>
        Private IsReceivedTaxInvoices As Boolean = False
        Private IsFASystemAmortDocs As Boolean
        Private bInvoicesDocument As Boolean
        Private bOnlyInvoices As Boolean
        Private bTransportationDocuments As Boolean
        Private IsECRCheckDocuments As Boolean
        Private IsPurchaseOrderDocs As Boolean
        Private IsSentInvoicesForPayment As Boolean
        Private IsReconciliationStatementDoc As Boolean = False

        Private bMTIncomeAndMTOverheadExp As Boolean = False
        ''' <summary>
        ''' Set when a non-blank account is passed, and the account is not used for anything else.
        ''' The flag only turns HelpID empty and switches InnerCaption to the suspicious-documents
        ''' title, and only for report types not matched earlier in those checks.
        ''' </summary>
        Private bBlackList As Boolean = False
        Private IsShowFilterByCurrCode As Boolean
        Private IsShowFilteringByMT As Boolean
        Private IsShowFilterByInvNum As Boolean
        Private IsShowFilteringByEmplID As Boolean
        Private IsDeletedDocJournal As Boolean = False
        ''' <summary>
        ''' Decided once in the constructor from the report type and a database parameter.
        ''' </summary>
        Private IsShowETLStateCol As Boolean
        Private mDialogOwnerWindow As Window = Nothing
        Private mDocumentStatesTypesDataView As DocumentStatesTypesDataView
        Protected mDocumentTypesDataView As DocumentTypesDataView
        ''' <summary>
        ''' Read from the data provider right after the provider is obtained.
        ''' </summary>
        Private mAvailableDocumentTypesList As List(Of BusinessObjects.DocumentType)
        ''' <summary>
        ''' Snapshot of the view columns taken at the end of the constructor, plus cache columns for
        ''' ALLDOCUMENT. PotentiallyColumns returns it.
        ''' </summary>
        Private mPotentiallyColumns As List(Of DataViewColumn)
        ''' <summary>
        ''' Backing field for the ShowDC property, kept apart from the ShowDC parameter value
        ''' registered in the constructor.
        ''' </summary>
        Private _ShowDC As Boolean

#End Region

#Region "Class properties"
        'Службові властивості передачі положення вікна журналу всіх документів 
        Public Property DialogTop As Double
        Public Property DialogLeft As Double
#End Region
        ''' <summary>
        ''' Everything is decided here from ReportType. The defaults give an empty account (no
        ''' suspicious-documents mode), the Received tax-invoice type and no WG payments from
        ''' accounts. The order matters: flags come first because the document-type view, the
        ''' provider, every AddParameter call and every column choice read them, and the provider
        ''' must exist before its document-type list is read.
        ''' </summary>
        Public Sub New(ReportType As String, _
                       Optional Account As String = "", _
                       Optional TaxInvoiceDocType As BusinessObjects.Common.CommonConst.TaxInvoiceTypes = BusinessObjects.Common.CommonConst.TaxInvoiceTypes.Received, _
                       Optional IncludeWGPaymentsFromAcc As Boolean = False)

            mReportType = ReportType
            mAccount = Account
            mTaxInvoiceDocType = TaxInvoiceDocType

            ' A whitespace-only account counts as blank, so passing " " leaves bBlackList False.
            bBlackList = Not String.IsNullOrWhiteSpace(mAccount)

            ' Each single-type flag is an exact match against one distinct code, so at most one of
            ' these flags is True for any report type.
            bMTDocument = (mReportType = "MTDOCUMENT")
            bQWDocument = (mReportType = "QWDOCUMENT")
            bWGDocument = (mReportType = "WGDOCUMENT")
            bWGPayments = (mReportType = "WGPAYMENTS")
            bHRDocument = (mReportType = "HRDOCUMENT")
            IsPurchaseDocuments = (mReportType = "PURCHASEDOC")
            IsFASystemAmortDocs = (mReportType = "FASYSAMORTDOCUMENT")

            ' Order-number column only for these general and module journals. INVOICES and the
            ' other special journals are not in the list.
            IsVisibleOrderNumColumn = mReportType.Inlist("ALLDOCUMENT", _
                                                         "DELETEDDOCUMENT", _
                                                         "DOCUMENT", _
                                                         "PURCHASEDOC", _
                                                         "FADOCUMENT", _
                                                         "FASYSAMORTDOCUMENT", _
                                                         "WGDOCUMENT", _
                                                         "HRDOCUMENT", _
                                                         "MTDOCUMENT", _
                                                         "QWDOCUMENT")

            bInvoicesDocument = (mReportType = "INVOICES")
            bOnlyInvoices = (mReportType = "ONLYINVOICES")
            bTransportationDocuments = (mReportType = "TRANSPORTATIONDOCS")
            IsECRCheckDocuments = (mReportType = "ECRCHECKDOCS")
            IsPurchaseOrderDocs = (mReportType = "PURCHASEORDERS")
            IsSentInvoicesForPayment = (mReportType = "SENTINVOICESFORPAYMENT")
            IsReconciliationStatementDoc = (mReportType = "RECONCILIATIONSTATEMENTS")
            IsDeletedDocJournal = (mReportType = "DELETEDDOCUMENT")
            ' Example: New("INVOICES") with the default type gives True, and New("INVOICES", ,
            ' TaxInvoiceTypes.WrittenOff) gives False. Any other report type gives False whatever
            ' the type argument is.
            IsReceivedTaxInvoices = bInvoicesDocument AndAlso mTaxInvoiceDocType = BusinessObjects.Common.CommonConst.TaxInvoiceTypes.Received

            ' Three report types share one flag. InnerCaption tells them apart by comparing
            ' mReportType again.
            bMTIncomeAndMTOverheadExp = mReportType.Inlist("MTBASEDOCS", "CASHINDOCS", "CASHOUTDOCS")

            ' Currency filter. For INVOICES it appears only when the tax-invoice type is not
            ' Received, which is the exact opposite of IsReceivedTaxInvoices.
            IsShowFilterByCurrCode = mReportType.Inlist("ALLDOCUMENT", _
                                                         "DELETEDDOCUMENT", _
                                                         "DOCUMENT", _
                                                         "PURCHASEDOC", _
                                                         "MTDOCUMENT", _
                                                         "QWDOCUMENT",
                                                         "SENTINVOICESFORPAYMENT", _
                                                         "RECONCILIATIONSTATEMENTS") _
                                   OrElse (bInvoicesDocument _
                                   AndAlso mTaxInvoiceDocType <> BusinessObjects.Common.CommonConst.TaxInvoiceTypes.Received)

            ' Inventory-number filter only for the all, deleted and both FA journals. The FA
            ' journals also get the InvNumCode column below.
            IsShowFilterByInvNum = mReportType.Inlist("ALLDOCUMENT", _
                                                       "DELETEDDOCUMENT", _
                                                       "FADOCUMENT", _
                                                       "FASYSAMORTDOCUMENT")

            IsShowFilteringByEmplID = mReportType.Inlist("ALLDOCUMENT", _
                                                          "DELETEDDOCUMENT", _
                                                          "WGDOCUMENT", _
                                                          "HRDOCUMENT")

            ' Material filter for these three types and for PURCHASEORDERS. Its caption is chosen
            ' below by bQWDocument.
            IsShowFilteringByMT = mReportType.Inlist("ALLDOCUMENT", _
                                                      "MTDOCUMENT", _
                                                      "QWDOCUMENT") _
                                  OrElse IsPurchaseOrderDocs

            ' The ETL state column needs both one of these two report types and the database
            ' parameter, so either one alone hides it.
            IsShowETLStateCol = mReportType.Inlist("DOCUMENT", "MTDOCUMENT") AndAlso Main.BOS.Params().DBParticipateInETL

            ' Both lookup views are built before the parameters that take them as their last
            ' argument. The document-type view gets the same report type and invoice and
            ' WG-payment options as the provider request below.
            mDocumentStatesTypesDataView = New DocumentStatesTypesDataView(True, True, True)
            mDocumentTypesDataView = New DocumentTypesDataView(False,
                                                               mReportType,
                                                               IsReceivedTaxInvoices,
                                                               IncludeWGPaymentsFromAcc)

            ' The provider is requested with the same three inputs. The next line casts it with
            ' CType, which throws InvalidCastException if the returned object is not a
            ' DocumentsJournalDataProvider.
            DataProvider = Main.BOS.Data().GetDocumentsJournalDataProvider(mReportType, IsReceivedTaxInvoices, IncludeWGPaymentsFromAcc)
            mAvailableDocumentTypesList = CType(DataProvider, BusinessObjects.Reports.DocumentsJournalDataProvider).AvailableDocumentTypesList

            ' Period defaults come from the hosting environment's current begin and end dates and
            ' use day/month/two-digit-year format.
            AddParameter("DateBegin", Resources.DatePeriodBegin, Settings.HostingEnvironment().DateBegin, "dd/MM/yy", True, Nothing)
            AddParameter("DateEnd", Resources.DatePeriodEnd, Settings.HostingEnvironment().DateEnd, "dd/MM/yy", True, Nothing)

            ' Deletion-date filters exist only for DELETEDDOCUMENT and start as Nothing.
            ' DelStartDate and DelEndDate depend on them being registered.
            If IsDeletedDocJournal Then
                AddParameter("DelStartDate", Resources.RemovalDatePeriodBegin, Nothing, "dd/MM/yy", True, Nothing)
                AddParameter("DelEndDate", Resources.RemovalDatePeriodEnd, Nothing, "dd/MM/yy", True, Nothing)
            End If

            ' DocType filter unless the journal is one of the listed fixed-type journals. The
            ' first clause equals Not IsReceivedTaxInvoices, because that flag already requires
            ' bInvoicesDocument.
            If Not (bInvoicesDocument AndAlso IsReceivedTaxInvoices) _
                AndAlso Not bWGPayments _
                    AndAlso Not bMTIncomeAndMTOverheadExp _
                        AndAlso Not IsFASystemAmortDocs _
                            AndAlso Not bTransportationDocuments _
                                AndAlso Not IsECRCheckDocuments _
                                    AndAlso Not IsPurchaseOrderDocs _
                                        AndAlso Not IsSentInvoicesForPayment _
                                            AndAlso Not IsReconciliationStatementDoc Then
                AddParameter("DocType", Resources.TypeWord, "", "", True, mDocumentTypesDataView)
            End If

            If IsShowFilterByCurrCode Then
                AddParameter("CurrCode", Resources.Curr, "", "", True, Nothing)
            End If

            ' At most one of this block and the next registers PartnerCode. This one excludes
            ' PURCHASEORDERS, and the next handles only PURCHASEORDERS, with the Supplier caption
            ' instead of Partner.
            If Not bWGDocument _
                AndAlso Not bWGPayments _
                    AndAlso Not IsReceivedTaxInvoices _
                        AndAlso Not IsFASystemAmortDocs _
                            AndAlso Not bTransportationDocuments _
                                AndAlso Not IsPurchaseOrderDocs _
                                    AndAlso Not bHRDocument Then
                AddParameter("PartnerCode", Resources.Partner, "", "", True, Nothing)
            End If

            If IsPurchaseOrderDocs Then
                AddParameter("PartnerCode", Resources.Supplier, "", "", True, Nothing)
            End If

            ' QWDOCUMENT captions the material filter with the QuickWearing resource, and every
            ' other type that reaches here uses MaterialValue.
            If IsShowFilteringByMT Then
                AddParameter("MTCode", If(bQWDocument, BusinessObjects.Resources.Resources.QuickWearing, BusinessObjects.Resources.Resources.MaterialValue), "", "", True, Nothing)
            End If

            If IsShowFilteringByEmplID Then
                AddParameter("EmplCode", Resources.Employee, "", "", True, Nothing)
            End If

            If IsShowFilterByInvNum Then
                AddParameter("InvNumCode", BusinessObjects.Resources.Resources.FAInvNum, "", "", True, Nothing)
            End If

            ' The DocState filter is skipped for these journals. Extended (default False) is
            ' nested inside, so it exists only for non-received INVOICES and TRANSPORTATIONDOCS.
            If Not IsReceivedTaxInvoices _
                AndAlso Not IsDeletedDocJournal _
                    AndAlso Not IsPurchaseOrderDocs _
                        AndAlso Not IsSentInvoicesForPayment _
                            AndAlso Not IsReconciliationStatementDoc _
                                AndAlso Not bWGPayments Then

                AddParameter("DocState", Resources.State, "", "", True, mDocumentStatesTypesDataView)

                If bInvoicesDocument OrElse bTransportationDocuments Then
                    AddParameter("Extended", Resources.Extended, False, "", True, Nothing)
                End If
            End If

            ' The ShowDC parameter depends on the base AllowOperation as well as the journal type,
            ' and it starts at False.
            If AllowOperation AndAlso Not IsReceivedTaxInvoices Then
                AddParameter("ShowDC", BusinessObjects.Resources.Resources.ShowTransactions, False, "", False, Nothing)
            End If

            ' Columns are added in display order. Each .Add returns the new column, so Format,
            ' FooterSum, IsSystem or Converter can be set inline.
            With Columns
                .Add("Date", Resources.DateWord)

                If IsVisibleOrderNumColumn Then
                    .Add("OrderNum", Resources.OrderNumber).Format = DecimalExtension.GetNumberFormat(3, 0)
                End If

                .Add("DocNum", Resources.DocNumber)

                ' Type column choice: non-received INVOICES get DocType plus waybill and invoice
                ' numbers, and TRANSPORTATIONDOCS get only the waybill number. Other journals get
                ' DocType unless they are MTBASEDOCS/CASHINDOCS/CASHOUTDOCS, PURCHASEORDERS,
                ' SENTINVOICESFORPAYMENT or RECONCILIATIONSTATEMENTS. Received INVOICES get none
                ' of these columns.
                If bInvoicesDocument Then
                    If Not IsReceivedTaxInvoices Then
                        .Add("DocType", Resources.TypeWord)
                        .Add("WayBillN", Core.GE.Resources.WayBillN).IsSystem = True
                        .Add("InvoiceN", Core.GE.Resources.InvoiceN).IsSystem = True
                    End If
                ElseIf bTransportationDocuments Then
                    .Add("WayBillN", Core.GE.Resources.WayBillN).IsSystem = True
                ElseIf Not bMTIncomeAndMTOverheadExp _
                    AndAlso Not IsPurchaseOrderDocs _
                        AndAlso Not IsSentInvoicesForPayment _
                            AndAlso Not IsReconciliationStatementDoc Then
                    .Add("DocType", Resources.TypeWord)
                End If

                ' The currency column is hidden for TRANSPORTATIONDOCS, ECRCHECKDOCS,
                ' PURCHASEORDERS, WGDOCUMENT, WGPAYMENTS and HRDOCUMENT.
                If Not bTransportationDocuments _
                    AndAlso Not IsECRCheckDocuments _
                        AndAlso Not IsPurchaseOrderDocs _
                            AndAlso Not bWGDocument _
                                AndAlso Not bWGPayments _
                                    AndAlso Not bHRDocument Then
                    .Add("CurrCode", Resources.Curr)
                End If

                ' Amount column with a footer total, left out for PURCHASEORDERS,
                ' RECONCILIATIONSTATEMENTS and HRDOCUMENT.
                If Not IsPurchaseOrderDocs AndAlso Not IsReconciliationStatementDoc AndAlso Not bHRDocument Then
                    .Add("Summ", Resources.Summa).FooterSum = True
                End If

                ' INVOICES adds VAT and total-with-VAT footer sums, the tax type and the
                ' created-documents count. Shipping type appears only when the tax-invoice type is
                ' not Received. PURCHASEDOC adds invoice number and date instead.
                If bInvoicesDocument Then
                    .Add("SummaVAT", Resources.SummaVAT).FooterSum = True
                    .Add("SummaWithVAT", Resources.TotalSum).FooterSum = True
                    .Add("TaxInvType", Resources.TaxAccType)

                    .Add("CreatedDocsCount", Resources.CreatedDocsCount)

                    If mTaxInvoiceDocType <> BusinessObjects.Common.CommonConst.TaxInvoiceTypes.Received Then
                        .Add("ShippingTypeCaption", Core.GE.Resources.ShippingType).IsSystem = True
                    End If

                ElseIf IsPurchaseDocuments Then
                    .Add("InvoiceNumber", Resources.InvoiceNumberShort).IsSystem = True
                    .Add("InvoiceDate", Resources.InvoiceDateShort).IsSystem = True
                End If

                ' Read once, so both tax-code column checks below use the same setting.
                Dim isEnableShowPartnerTaxCode As Boolean = Main.BOS.Params.ShowPartnerTaxCode

                ' Partner columns. Trace for INVOICES with Received: the outer check passes, but
                ' IsReceivedTaxInvoices skips InvNumCode and PartCode. So only PartName and, if
                ' the setting allows, PartTaxCode are added, because BuyerTaxCode needs a
                ' non-received invoice journal.
                If bMTIncomeAndMTOverheadExp Then
                    .Add("PartCode", Resources.Partner).IsSystem = True
                    .Add("PartName", Resources.Name).IsSystem = True
                Else
                    If Not bWGDocument _
                        AndAlso Not bWGPayments _
                            AndAlso Not bTransportationDocuments _
                                AndAlso Not IsPurchaseOrderDocs _
                                    AndAlso Not bHRDocument Then

                        If Not IsReceivedTaxInvoices Then

                            If mReportType = "FADOCUMENT" OrElse IsFASystemAmortDocs Then
                                .Add("InvNumCode", BusinessObjects.Resources.Resources.FAInvNum)
                            End If

                            .Add("PartCode", Resources.Partner).IsSystem = True

                        End If

                        .Add("PartName", Resources.Name).IsSystem = True

                        ' ALLDOCUMENT never gets this tax-code column, although partner cache
                        ' columns are appended to PotentiallyColumns for it below.
                        If isEnableShowPartnerTaxCode AndAlso mReportType <> "ALLDOCUMENT" Then
                            .Add("PartTaxCode", Resources.OptionsTaxCode).IsSystem = True
                        End If

                        If bInvoicesDocument _
                            AndAlso Not IsReceivedTaxInvoices Then

                            .Add("BuyerTaxCode", Resources.OptionsTaxCode)

                        End If
                    End If
                End If


                ' PURCHASEORDERS is excluded from the block above, so its partner columns are
                ' added only here. They use the Supplier caption, and the tax code is gated by the
                ' setting alone.
                If IsPurchaseOrderDocs Then
                    .Add("PartCode", Resources.Supplier).IsSystem = True
                    .Add("PartName", Resources.Name).IsSystem = True

                    If isEnableShowPartnerTaxCode Then
                        .Add("PartTaxCode", Resources.OptionsTaxCode).IsSystem = True
                    End If
                End If


                ' Employee code and name only for WGDOCUMENT, WGPAYMENTS and HRDOCUMENT, the same
                ' types that skip the partner columns above.
                If bWGDocument OrElse bWGPayments OrElse bHRDocument Then
                    .Add("EmplCode", Resources.Employee)
                    .Add("EmplName", Resources.Name)
                End If

                ' Received tax invoices skip this whole block, so they get no comment, waybill or
                ' invoice states, document state, entry image or shipping columns.
                If Not IsReceivedTaxInvoices Then
                    .Add("Comment", Resources.Comment)

                    If bInvoicesDocument OrElse bTransportationDocuments Then
                        .Add("RSWayBillStateCaption", Core.GE.Resources.RSWayBillState)
                        .Add("RSWayBillStatusCaption", Core.GE.Resources.RSWayBillStatus)

                        If bInvoicesDocument Then
                            .Add("RSInvoiceStateCaption", Core.GE.Resources.RSInvoiceState)
                            .Add("RSInvoiceStatusCaption", Core.GE.Resources.RSInvoiceStatus)
                        End If
                    End If

                    ' The state column is excluded for exactly the same journals that do not get
                    ' the DocState filter.
                    If Not IsPurchaseOrderDocs _
                            AndAlso Not bWGPayments _
                                AndAlso Not IsDeletedDocJournal _
                                    AndAlso Not IsSentInvoicesForPayment _
                                        AndAlso Not IsReconciliationStatementDoc Then 'RQ-69017 15/01/2018 

                        .Add("DocState", Resources.State)
                    End If

                    If Not IsPurchaseOrderDocs _
                        AndAlso Not IsSentInvoicesForPayment _
                            AndAlso Not IsReconciliationStatementDoc _
                                AndAlso Not bHRDocument Then

                        ' The Entry column shows an image made by EntriesExistToImage from the
                        ' EntryExists value, with Format set to "Image".
                        With .Add("EntryExists", BusinessObjects.Resources.Resources.Entry)
                            .Converter = New Converters.EntriesExistToImage()
                            .Format = "Image"
                        End With
                    End If

                    ' ShippingStartDate is shown with hours and minutes, unlike the date-only
                    ' columns above.
                    If bInvoicesDocument OrElse bTransportationDocuments Then
                        .Add("WayBillID", Core.GE.Resources.WayBillID).IsSystem = True

                        If bInvoicesDocument Then
                            .Add("InvoiceID", Core.GE.Resources.InvoiceID).IsSystem = True
                        End If

                        With .Add("ShippingStartDate", Core.GE.Resources.ShippingStartDate)
                            .IsSystem = True
                            .Format = "dd/MM/yy HH:mm"
                        End With
                    End If
                End If


                ' ETL state column only when IsShowETLStateCol was set in the constructor.
                If IsShowETLStateCol Then
                    .Add("ETLStateCaption", Resources.ETLState)
                End If

                ' UserName and ChangeDate (formatted down to seconds) are left out for the
                ' MTBASEDOCS/CASHINDOCS/CASHOUTDOCS journals and WGPAYMENTS.
                If Not bMTIncomeAndMTOverheadExp AndAlso Not bWGPayments Then
                    .Add("UserName", Resources.UserName)
                    .Add("ChangeDate", Resources.LastChange).Format = "dd/MM/yy H:mm:ss"
                End If

                ' Taken after every column above has been added. AddRange copies the items into a
                ' new list, so columns added to Columns later do not show up here.
                mPotentiallyColumns = New List(Of DataViewColumn)
                mPotentiallyColumns.AddRange(.ViewList)

                ' For ALLDOCUMENT only, partner and employee columns from the cache are wrapped as
                ' DataViewColumn objects. They are appended to this list, not to Columns.
                If mReportType = "ALLDOCUMENT" Then
                    For Each col As DataColumn In Main.BOS.Cache.Partners().GetDataViewColumns(Resources.Partner, System.String.Empty, System.String.Empty, False, False, True, False)
                        mPotentiallyColumns.Add(New DataViewColumn(col, True))
                    Next
                    For Each col As DataColumn In Main.BOS.Cache.Employees().GetDataViewColumns(Resources.Employee, System.String.Empty, System.String.Empty, False, False)
                        mPotentiallyColumns.Add(New DataViewColumn(col, True))
                    Next
                End If

            End With
        End Sub

        ''' <summary>
        ''' Returns the list built in the constructor. The same instance comes back every time, so
        ''' changes a caller makes to it are seen by later callers.
        ''' </summary>
        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return mPotentiallyColumns
            End Get
        End Property

        ''' <summary>
        ''' Fixed at False for every report type.
        ''' </summary>
        Public Overrides ReadOnly Property AllowChangeSorting As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Holds a window reference, and nothing in this class reads it.
        ''' </summary>
        Public Property DialogOwnerWindow As Window
            Get
                Return mDialogOwnerWindow
            End Get
            Set(value As Window)
                mDialogOwnerWindow = value
            End Set
        End Property

        ''' <summary>
        ''' Help topic chosen by the first matching flag. INVOICES gets a topic only for WrittenOff,
        ''' while MTBASEDOCS/CASHINDOCS/CASHOUTDOCS, WGPAYMENTS and any construction with a
        ''' non-blank account give an empty string. Example: New("DOCUMENT", "X") returns empty, but
        ''' New("MTDOCUMENT", "X") still returns the warehouse topic because that check comes first.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID As String
            Get
                If bInvoicesDocument Then
                    If mTaxInvoiceDocType = BusinessObjects.Common.CommonConst.TaxInvoiceTypes.WrittenOff Then
                        Return "Accounting_Journals_SalesInvJournal"
                    Else
                        Return String.Empty
                    End If
                ElseIf bMTDocument Then
                    Return "Warehouse_Journals_Documents"
                ElseIf bQWDocument Then
                    Return "ShortLifeItems_Journals_Documents"
                ElseIf IsPurchaseDocuments Then
                    Return "Accounting_Journals_PurchaseDocuments"
                ElseIf bMTIncomeAndMTOverheadExp OrElse bBlackList OrElse bWGPayments Then
                    Return String.Empty
                Else
                    ' Codes with no branch of their own, such as ALLDOCUMENT, ONLYINVOICES or an
                    ' unknown code, end with the all-documents topic.
                    If mReportType = "DOCUMENT" Then
                        Return "Accounting_Journals_Documents"
                    ElseIf mReportType = "FADOCUMENT" OrElse IsFASystemAmortDocs Then
                        Return "FixedAssets_Journals_Documents"
                    ElseIf bWGDocument Then
                        Return "Salary_Journals_Documents"
                    ElseIf bHRDocument Then
                        Return "Salary_Journals_HRDocuments"
                    ElseIf IsDeletedDocJournal Then
                        Return "AdminTools_DeletedDoc"
                    ElseIf bTransportationDocuments Then
                        Return "Warehouse_Journals_Waybill"
                    ElseIf IsECRCheckDocuments Then
                        Return "Sales_Journals_ECR"
                    ElseIf IsPurchaseOrderDocs Then
                        Return "Warehouse_Journals_SentOrdersJournal"
                    ElseIf IsSentInvoicesForPayment Then
                        Return "Accounting_Journals_SubmittedTransfer_Invoices"
                    ElseIf IsReconciliationStatementDoc Then
                        Return "Accounting_Journals_ReconciliationsStatements"
                    Else
                        Return "Accounting_Journals_AllDocuments"
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' The period getters cast with CType to Date?, so the stored value must be a date or
        ''' Nothing.
        ''' </summary>
        Public Property DateBegin() As Date?
            Get
                Return CType(Parameters("DateBegin").Value, Date?)
            End Get
            Set(ByVal Value As Date?)
                Parameters("DateBegin").Value = Value
            End Set
        End Property

        Public Property DateEnd() As Date?
            Get
                Return CType(Parameters("DateEnd").Value, Date?)
            End Get
            Set(ByVal Value As Date?)
                Parameters("DateEnd").Value = Value
            End Set
        End Property
        'Службові властивості
        Public Property DelStartDate() As Date?
            Get
                ' These wrappers use parameters that are registered only for DELETEDDOCUMENT.
                Return CType(Parameters("DelStartDate").Value, Date?)
            End Get
            Set(ByVal Value As Date?)
                Parameters("DelStartDate").Value = Value
            End Set
        End Property

        Public Property DelEndDate() As Date?
            Get
                Return CType(Parameters("DelEndDate").Value, Date?)
            End Get
            Set(ByVal Value As Date?)
                Parameters("DelEndDate").Value = Value
            End Set
        End Property


        ''' <summary>
        ''' Each wrapper looks up Parameters by name, so it only works for report types that
        ''' registered that name. For example, DocType is not registered for PURCHASEORDERS, and
        ''' MTCode only for ALLDOCUMENT, MTDOCUMENT, QWDOCUMENT and PURCHASEORDERS.
        ''' </summary>
        Public Property DocType() As String
            Get
                Return CStr(Parameters("DocType").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("DocType").Value = Value
            End Set
        End Property

        Public Property CurrCode() As String
            Get
                Return CStr(Parameters("CurrCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("CurrCode").Value = Value
            End Set
        End Property

        Public Property PartnerCode() As String
            Get
                Return CStr(Parameters("PartnerCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("PartnerCode").Value = Value
            End Set
        End Property

        Public Property MTCode() As String
            Get
                Return CStr(Parameters("MTCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("MTCode").Value = Value
            End Set
        End Property

        Public Property EmplCode() As String
            Get
                Return CStr(Parameters("EmplCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("EmplCode").Value = Value
            End Set
        End Property

        Public Property DocState() As String
            Get
                Return CStr(Parameters("DocState").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("DocState").Value = Value
            End Set
        End Property

        Public Property InvNumCode() As String
            Get
                Return CStr(Parameters("InvNumCode").Value)
            End Get
            Set(ByVal Value As String)
                Parameters("InvNumCode").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes _ShowDC, not Parameters("ShowDC").
        ''' </summary>
        Public Property ShowDC() As Boolean
            Get
                Return _ShowDC
            End Get
            Set(ByVal Value As Boolean)
                _ShowDC = Value
            End Set
        End Property
        ''' <summary>
        ''' Extended is registered only for non-received INVOICES and TRANSPORTATIONDOCS. CBool
        ''' converts its stored value, which starts as False.
        ''' </summary>
        Public Property Extended() As Boolean
            Get
                Return CBool(Parameters("Extended").Value)
            End Get
            Set(ByVal Value As Boolean)
                Parameters("Extended").Value = Value
            End Set
        End Property

        ''' <summary>
        ''' The report name equals the report type, except INVOICES, which maps to one of three
        ''' names by tax-invoice type. Any type other than WrittenOff or Received gives
        ''' MTRETURNBASEDOCS.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                If bInvoicesDocument Then
                    If mTaxInvoiceDocType = BusinessObjects.Common.CommonConst.TaxInvoiceTypes.WrittenOff Then
                        Return "WRITEOFFTAXINVOICES"
                    ElseIf mTaxInvoiceDocType = BusinessObjects.Common.CommonConst.TaxInvoiceTypes.Received Then
                        Return "RECEIVEDTAXINVOICES"
                    Else
                        Return "MTRETURNBASEDOCS"
                    End If
                Else
                    Return mReportType
                End If
            End Get
        End Property

        ''' <summary>
        ''' The title, then a space, then DateBegin, " - " and DateEnd, each date formatted by
        ''' FormatDDMMYY.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return InnerCaption & " " & DateBegin.FormatDDMMYY() & " - " & DateEnd.FormatDDMMYY()
        End Function

        ''' <summary>
        ''' Flags are checked in a fixed order and the first match wins. With a non-blank account,
        ''' DOCUMENT gets the suspicious-documents title but MTDOCUMENT keeps its own. Codes with no
        ''' branch here, such as ECRCHECKDOCS, PURCHASEORDERS, RECONCILIATIONSTATEMENTS or
        ''' ONLYINVOICES, fall through to the all-documents title.
        ''' </summary>
        Private ReadOnly Property InnerCaption As String
            Get
                If bInvoicesDocument Then
                    If mTaxInvoiceDocType = BusinessObjects.Common.CommonConst.TaxInvoiceTypes.WrittenOff Then
                        Return BusinessObjects.Resources.Resources.WriteOffTaxInvoicesJournal
                    ElseIf mTaxInvoiceDocType = BusinessObjects.Common.CommonConst.TaxInvoiceTypes.Received Then
                        Return BusinessObjects.Resources.Resources.ReceivedTaxInvoicesJournal
                    Else
                        Return (Resources.SaleDocuments)
                    End If
                ElseIf bMTDocument Then
                    Return BusinessObjects.Resources.Resources.MTDocumentsJournalShort
                ElseIf bQWDocument Then
                    Return BusinessObjects.Resources.Resources.QWDocumentsJournalShort
                ElseIf IsPurchaseDocuments Then
                    Return BusinessObjects.Resources.Resources.PurchaseDocumentsJournal
                ElseIf bMTIncomeAndMTOverheadExp Then
                    ' The three shared-flag codes are told apart here by comparing the stored
                    ' report type.
                    If mReportType = "MTBASEDOCS" Then
                        Return BusinessObjects.Resources.Resources.MTIncomeOrders
                    ElseIf mReportType = "CASHINDOCS" Then
                        Return BusinessObjects.Resources.Resources.CashInDocs
                    ElseIf mReportType = "CASHOUTDOCS" Then
                        Return BusinessObjects.Resources.Resources.CashOutDocs
                    Else
                        Return (Resources.DocumentsJournal)
                    End If
                ElseIf bBlackList Then
                    Return BusinessObjects.Resources.Resources.SuspiciousDocumentsJournal
                Else
                    If mReportType = "DOCUMENT" Then
                        Return (Resources.DocumentsJournal)
                    ElseIf mReportType = "FADOCUMENT" Then
                        Return BusinessObjects.Resources.Resources.FADocumentsJournal
                    ElseIf IsFASystemAmortDocs Then
                        Return BusinessObjects.Resources.Resources.FASystemAmortDocs
                    ElseIf bWGDocument Then
                        Return BusinessObjects.Resources.Resources.WGDocumentsJournal
                    ElseIf bHRDocument Then
                        Return BusinessObjects.Resources.Resources.HRDocumentsJournal
                    ElseIf bWGPayments Then
                        Return BusinessObjects.Resources.Resources.WGPaymentsJournal
                    ElseIf IsDeletedDocJournal Then
                        Return Resources.DeletedDocumentsJournal
                    ElseIf bTransportationDocuments Then
                        Return Resources.TransportationDocumentsJournal
                    ElseIf IsSentInvoicesForPayment Then
                        Return Resources.SentInvoicesForPayment
                    Else
                        Return BusinessObjects.Resources.Resources.AllDocumentsJournal
                    End If
                End If
            End Get
        End Property

    End Class


End Namespace

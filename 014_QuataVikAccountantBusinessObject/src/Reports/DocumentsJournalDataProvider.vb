' Builds and runs a parameterised SQL query over the DOCUMENTS table to produce a document
' journal, then turns each result row into a DataRow. The report type given to the constructor
' sets a group of flags. Those flags, together with the filter properties, decide which columns
' are selected, which tables are joined and which WHERE conditions are added. Both MakeSQLCommand
' and MakeUpdatedSQLCommand go through InnerMakeUpdatedSQLCommand. BeforeFillRows then caches
' column ordinals and ProcessDataReaderRow reads each row, and both test the same flag conditions
' as the SELECT list. A column added or removed in one of these three places must be matched in
' the other two.
Imports System.Text
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.GE.Directories
Imports QuataVik.Core.GE.DirectoriesInner
Imports QuataVik.Core.MetaData
Imports System.Data.SqlClient

Namespace Reports

''' <summary>
''' The base class is typed on DataRow and BusinessObjectsServer. A single document can be re-read
''' through MakeUpdatedSQLCommand, which narrows the same query to one D.fISN value.
''' </summary>
Public Class DocumentsJournalDataProvider
    Inherits UpdatableDataProviderBase(Of DocumentsJournalDataProvider.DataRow, BusinessObjectsServer)

    ''' <summary>
    ''' DateBegin and DateEnd bound D.fDATE inclusively and are sent as SmallDateTime. When one is
    ''' Nothing, that side of the range is left open.
    ''' </summary>
    <DataProviderParameter("DateBegin")> Public Property DateBegin As Nullable(Of Date)
    <DataProviderParameter("DateEnd")> Public Property DateEnd As Nullable(Of Date)
    ''' <summary>
    ''' DelStartDate and DelEndDate are used only by the DELETEDDOCUMENT report. They filter on the
    ''' latest deletion date found in DOCUMENTSLOG, not on the document date.
    ''' </summary>
    <DataProviderParameter("DelStartDate")> Public Property DelStartDate As Nullable(Of Date)
    <DataProviderParameter("DelEndDate")> Public Property DelEndDate As Nullable(Of Date)
    ''' <summary>
    ''' DocType is a comma-separated list of document type codes. When it is blank, the query falls
    ''' back to AvailableDocumentTypesList. GetMTDocListsSQL also splits this value to choose which
    ''' material list tables to join.
    ''' </summary>
    <DataProviderParameter("DocType")> Public Property DocType As String = ""
    <DataProviderParameter("CurrCode")> Public Property CurrCode As String = ""
    ''' <summary>
    ''' For MTID, InvNumID, EmplID and PartnerID, the value -1 means no filter. Any other value adds
    ''' joins, a condition and DISTINCT.
    ''' </summary>
    <DataProviderParameter("MTID")> Public Property MTID As Integer = -1
    <DataProviderParameter("InvNumID")> Public Property InvNumID As Integer = -1
    <DataProviderParameter("EmplID")> Public Property EmplID As Integer = -1
    <DataProviderParameter("PartnerID")> Public Property PartnerID As Integer = -1
    ''' <summary>
    ''' DocState "3", or the DELETEDDOCUMENT report, becomes stored state 99. The
    ''' DraftOrProcessedState code becomes IN (1,2). Any other non-blank value is converted with
    ''' CByte, so a non-numeric value throws.
    ''' </summary>
    <DataProviderParameter("DocState")> Public Property DocState As String = ""
    ''' <summary>
    ''' A non-blank Account joins MTHI and ENTRIES and keeps only documents with a matching account.
    ''' The value is sent as NVarChar(12).
    ''' </summary>
    <DataProviderParameter("Account")> Public Property Account As String = ""
    ''' <summary>
    ''' When BaseISN differs from its default, the query returns only documents whose fBASEISN
    ''' equals it. The date, type, state and other filters are then skipped.
    ''' </summary>
    <DataProviderParameter("BaseISN")> Public Property BaseISN As Guid = Nothing
    ''' <summary>
    ''' When True, only documents with fETLSTATE '1' are returned.
    ''' </summary>
    <DataProviderParameter("OnlyForETLExport")> Public Property OnlyForETLExport As Boolean = False

    ''' <summary>
    ''' mReportType is set once in the constructor. It drives every flag below and a few direct
    ''' string checks while building the query.
    ''' </summary>
    Private mReportType As String
    Private bInvoicesDocument As Boolean
    Private IsPurchaseDocuments As Boolean
    Private IsMTDocuments As Boolean
    Private IsQWDocuments As Boolean
    Private IsWGDocuments As Boolean
    Private IsWGPayments As Boolean
    Private IsHRDocuments As Boolean
    Private IsFADocuments As Boolean
    Private IsReceivedTaxInvoices As Boolean
    Private IsPurchaseOrderDocs As Boolean
    Private IsSentInvoicesForPayment As Boolean
    Private IsReconciliationsStatements As Boolean = False
    ''' <summary>
    ''' Each flag is derived once from mReportType in the constructor, and several may be true
    ''' together. For example, PURCHASEORDERS sets both IsPurchaseOrderDocs and IsMTDocuments.
    ''' </summary>
    Private bTransportationDocuments As Boolean
    Private IsECRCheckDocuments As Boolean
    ''' <summary>
    ''' This is loaded only for the invoice, purchase and transport reports when
    ''' IsReceivedTaxInvoices is False. ProcessDataReaderRow uses it to caption the shipping type
    ''' taken from fSPEC.
    ''' </summary>
    Private mDtpShippingTypes As ShippingTypesDataProvider
    ''' <summary>
    ''' Tax invoice type code/caption pairs, loaded in place of the shipping types when
    ''' IsReceivedTaxInvoices is set. ProcessDataReaderRow matches each body's InvoiceType code
    ''' against fCode to get TaxInvType.
    ''' </summary>
    Private mTaxInvTypes As List(Of fCodefCaptionPairsRow)
    ''' <summary>
    ''' Filled in the constructor from the document types directory for this report type. It is
    ''' public so callers can read the types the report covers.
    ''' </summary>
    Public AvailableDocumentTypesList As New List(Of DocumentType)

    ''' <summary>
    ''' The constructor only prepares state: it sets the flags, loads lookup lists and builds the
    ''' row schema. The query itself is built later, in InnerMakeUpdatedSQLCommand.
    ''' </summary>
    Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal ReportType As String, Optional ByVal IsReceivedTaxInvoicesRep As Boolean = False,
                   Optional IncludeWGPaymentsFromAcc As Boolean = False)
        MyBase.New(BOS)
        ' Read-uncommitted locking is requested. Every table reference in the generated SQL
        ' carries a #Lock# hint placeholder.
        Me.LockMode = LockReplacmentMode.ReadUnCommitted
        Me.mReportType = ReportType
        bInvoicesDocument = (Me.mReportType = "INVOICES")
        IsPurchaseDocuments = (Me.mReportType = "PURCHASEDOC")
        IsPurchaseOrderDocs = (Me.mReportType = "PURCHASEORDERS")
        IsSentInvoicesForPayment = (Me.mReportType = "SENTINVOICESFORPAYMENT")
        IsReconciliationsStatements = (Me.mReportType = "RECONCILIATIONSTATEMENTS")
        bTransportationDocuments = (Me.mReportType = "TRANSPORTATIONDOCS")
        IsECRCheckDocuments = (Me.mReportType = "ECRCHECKDOCS")
        IsWGDocuments = (Me.mReportType = "WGDOCUMENT")
        IsWGPayments = (Me.mReportType = "WGPAYMENTS")
        IsHRDocuments = (Me.mReportType = "HRDOCUMENT")
        ' Both fixed-asset report types share the FA flag. FASYSAMORTDOCUMENT is also checked by
        ' name later to restrict the query to system amortisation documents.
        IsFADocuments = Me.mReportType.Inlist("FADOCUMENT", "FASYSAMORTDOCUMENT")
        ' Purchase orders count as material documents here, so an MTID filter on that report joins
        ' the material list tables as well.
        IsMTDocuments = (Me.mReportType.Inlist("ALLDOCUMENT", "MTDOCUMENT") OrElse IsPurchaseOrderDocs)
        IsQWDocuments = (Me.mReportType = "QWDOCUMENT")
        ' This flag is independent of the report type. It switches the query to read fBODY and
        ' changes how rows are filled.
        IsReceivedTaxInvoices = IsReceivedTaxInvoicesRep

        ' Lookup lists are needed only by the three report types whose rows decode fSPEC or the
        ' invoice body.
        If bInvoicesDocument OrElse IsPurchaseDocuments OrElse bTransportationDocuments Then
            If IsReceivedTaxInvoices Then
                mTaxInvTypes = (New TaxInvoiceTypesDataProvider(BOS, False, True)).Execute(Nothing)
            Else
                mDtpShippingTypes = BOS.GetShippingTypesDataProviderInnerDir(True, False)
                mDtpShippingTypes.Execute(Nothing)
            End If

        End If
        ' The report type, the received-tax-invoice flag and IncludeWGPaymentsFromAcc all shape
        ' this list. Only each row's fType is kept.
        Dim lstAvailableDocumentTypes = BOS.Data.GetDocumentTypesDataProviderInnerDir(False, mReportType, IsReceivedTaxInvoices, IncludeWGPaymentsFromAcc).Execute(Nothing)
        For Each docTypeRow In lstAvailableDocumentTypes
            AvailableDocumentTypesList.Add(docTypeRow.fType)
        Next


        ' The schema is built from the nested DataRow type, and every row created in
        ' ProcessDataReaderRow uses it.
        Me.Schema = New ExtendableRowSchema(GetType(DocumentsJournalDataProvider.DataRow))
    End Sub

    ''' <summary>
    ''' fBODY is selected only when IsReceivedTaxInvoices is set, and sequential access is requested
    ''' in exactly that case. Under sequential access, columns must be read in increasing ordinal
    ''' order, which is why fBODY is both selected last and read last.
    ''' </summary>
    Protected Overrides ReadOnly Property CommandBehaviorFlag As System.Data.CommandBehavior
        Get
            If IsReceivedTaxInvoices Then
                Return Data.CommandBehavior.SequentialAccess
            End If
            Return Data.CommandBehavior.Default
        End Get
    End Property

    ''' <summary>
    ''' For ALLDOCUMENT, the partner and employee caches are refreshed before the query runs.
    ''' ProcessDataReaderRow looks each row's Partner and Employee up in these caches for that
    ''' report type.
    ''' </summary>
    Protected Overrides Function MakeSQLCommand() As System.Data.SqlClient.SqlCommand

        If Me.mReportType = "ALLDOCUMENT" Then
            Me.BOS.Cache.Partners.ReloadIfNecessary()
            Me.BOS.Cache.Employees.ReloadIfNecessary()
        End If
        Return Me.InnerMakeUpdatedSQLCommand()
    End Function

    ''' <summary>
    ''' This re-reads a single document. The key is passed through, and the shared builder appends
    ''' the D.fISN condition in place of ORDER BY.
    ''' </summary>
    Protected Overrides Function MakeUpdatedSQLCommand(ByVal Key As Object) As System.Data.SqlClient.SqlCommand
        Return InnerMakeUpdatedSQLCommand(Key)
    End Function

    ''' <summary>
    ''' Builds the command in a fixed order: SELECT list, FROM with joins, WHERE conditions, and
    ''' then either ORDER BY or the key condition. Joins must all be added before the first WHERE
    ''' text, so the order of these blocks cannot be rearranged.
    ''' </summary>
    Private Function InnerMakeUpdatedSQLCommand(Optional ByVal Key As Object = Nothing) As System.Data.SqlClient.SqlCommand

        Dim cmd As New SqlClient.SqlCommand
        With cmd
            .Connection = Me.BOS.Connection
            .CommandTimeout = Me.BOS.ReportQueryTimeout

            Dim isDeletedDocumentsReport As Boolean = (Me.mReportType = "DELETEDDOCUMENT")
            ' The wide partner match is used only for these three report types. It also looks at
            ' currency conversion documents and group revaluation lines, and it needs the GRPRVL
            ' join.
            Dim needFilterByPartne = (Me.PartnerID <> -1 AndAlso StringExtension.Inlist(mReportType, "ALLDOCUMENT", "DOCUMENT", "DELETEDDOCUMENT"))
            Dim bUseInvNumFilter As Boolean = (Me.InvNumID <> -1)
            Dim needFilterByEmpl = Me.EmplID <> -1
            Dim bUseMTFilter As Boolean = (Me.MTID <> -1)
            Dim bUseAccFilter = Not String.IsNullOrWhiteSpace(Me.Account)

            ' DISTINCT is added whenever a one-to-many join could repeat a document. For example,
            ' a material document with three lines for the same MTID would otherwise appear three
            ' times.
            .CommandText = " SELECT " & If((bUseAccFilter OrElse bUseInvNumFilter OrElse
                                           ((IsWGDocuments OrElse IsWGPayments OrElse IsHRDocuments) AndAlso needFilterByEmpl) OrElse
                                            needFilterByPartne OrElse
                                           ((IsMTDocuments OrElse IsQWDocuments) AndAlso bUseMTFilter)), "DISTINCT ", "") & "  D.fISN, D.fDATE, D.fORDERNUM, D.fDOCNUM, D.fDOCTYPE , D.fCUR, D.fSUMM, D.fDOCSTATE, D.fCOMMENT, D.fENTRYSTATE, D.fETLSTATE "

            If IsWGDocuments OrElse IsWGPayments OrElse IsHRDocuments Then
                ' ISNULL turns missing employees into empty strings, so the GetString calls in
                ' ProcessDataReaderRow do not meet DBNull.
                .CommandText += ", D.fEMPLIDRESPIN, isnull(EMPL.fEMPLCODE,'') AS fEMPLCODE, isnull(EMPL.fCAPTION,'') AS EMPLNAME "
            End If

            If IsFADocuments Then
                ' Fixed-asset documents keep the inventory number id in fCRPARTID. It is aliased
                ' to fINVNUMID so the reader can find it by that name.
                .CommandText += ", D.fCRPARTID AS fINVNUMID, isnull(INV.fINVNUMCODE,'') AS fINVNUMCODE "
            End If

            ' This condition is repeated word for word in BeforeFillRows and ProcessDataReaderRow.
            ' The three copies must change together.
            If IsPurchaseDocuments OrElse ((bInvoicesDocument AndAlso Not IsReceivedTaxInvoices) OrElse bTransportationDocuments) Then

                .CommandText += ", D.fEXPTYPE, D.fINVN, D.fINVDATE, D.fSPEC "

            End If

            If IsPurchaseOrderDocs OrElse IsSentInvoicesForPayment OrElse IsReconciliationsStatements Then

                .CommandText += ", D.fEXPTYPE, D.fSPEC "

            End If

            If IsECRCheckDocuments Then
                ' The ECR check number is the first 13 characters of fSPEC.
                .CommandText += ", LEFT(D.fSPEC, " & CStr(13) & ") AS ECRCHECKNUM "
            End If

            ' WG payments select neither fUSERID nor fCHANGEDATE/fTS. The reader skips the user
            ' lookup and the timestamp for them too.
            If Not IsWGPayments Then
                .CommandText += ", D.fUSERID "
            End If

            ' Partner columns are left out for WG, HR and transport documents. The PARTNERS join
            ' below uses the same condition.
            If Not IsWGDocuments AndAlso Not IsWGPayments AndAlso Not bTransportationDocuments AndAlso Not IsHRDocuments Then
                .CommandText += ", D.fPARTID, IsNull(PART.fPARTCODE, '') AS fPARTCODE, fPARTNAME, IsNull(PART.fTAXCODE, '') AS fTAXCODE "
            End If

            If Not IsWGPayments Then
                .CommandText += ", D.fCHANGEDATE, D.fTS "
            End If

            ' fBODY stays the last column so that sequential access can read it after everything
            ' else.
            If IsReceivedTaxInvoices Then
                .CommandText += ", D.fBODY "
            End If

            .CommandText += " FROM DOCUMENTS AS D WITH(#Lock#) "

            ' Group revaluation lines with a non-zero sum let a partner match a document through
            ' its lines as well as its header.
            If needFilterByPartne Then
                .CommandText += "   LEFT OUTER JOIN GROUPREVALUATIONLIST AS GRPRVL WITH(#Lock#) " & _
                                "                ON (GRPRVL.fISN = D.fISN AND NOT GRPRVL.fSUMM = 0) "
            End If

            If Not IsWGDocuments AndAlso Not IsWGPayments AndAlso Not bTransportationDocuments AndAlso Not IsHRDocuments Then
                .CommandText += "   LEFT OUTER JOIN PARTNERS AS PART WITH(#Lock#) " & _
                                "                ON (PART.fPARTID = D.fPARTID) "
            End If

            If IsFADocuments Then
                .CommandText += "   LEFT OUTER JOIN FAINVNUM AS INV WITH(#Lock#) " & _
                                "                ON (D.fCRPARTID = INV.fINVNUMID) "
            End If

            ' The inventory-number filter looks at the first operation (fOPINDEX 0), its amount
            ' and draft amount lists, and stock-taking lines. A match in any one of them keeps the
            ' document.
            If bUseInvNumFilter Then
                .CommandText += "   LEFT OUTER JOIN FAOPERATIONS AS OPER WITH(#Lock#) " & _
                                "                ON (OPER.fISN = D.fISN AND OPER.fOPINDEX = 0) " & _
                                "   LEFT OUTER JOIN FAAMTLIST AS AMT WITH(#Lock#) " & _
                                "                ON (OPER.fOPID = AMT.fOPID) " & _
                                "   LEFT OUTER JOIN FADRAFTAMTLIST AS DRAFTAMT WITH(#Lock#) " & _
                                "                ON (OPER.fOPID = DRAFTAMT.fOPID) " & _
                                "   LEFT OUTER JOIN FASTOCKTAKINGLIST AS FASTOCK WITH(#Lock#) " & _
                                "                ON (FASTOCK.fISN = D.fISN)"

            End If

            If IsWGDocuments OrElse IsWGPayments OrElse IsHRDocuments Then
                .CommandText += "   LEFT OUTER JOIN EMPLOYEES AS EMPL WITH(#Lock#) " & _
                                "                ON (EMPL.fEMPLID = D.fEMPLIDRESPIN) "
                ' The employee filter needs a line table: WORDERS for HR documents and WGDOCSLIST
                ' for WG documents and payments.
                If needFilterByEmpl Then
                    If IsHRDocuments Then
                        .CommandText += "   LEFT OUTER JOIN WORDERS AS WORD WITH(#Lock#) " & _
                                "                ON (WORD.fISN = D.fISN) "
                    Else
                        .CommandText += "   LEFT OUTER JOIN WGDOCSLIST AS WDOC WITH(#Lock#) " & _
                                    "                ON (WDOC.fISN = D.fISN) "
                    End If
                End If
            End If

            ' Filled ByRef by GetMTDocListsSQL while its joins are added here. It is appended
            ' later, among the WHERE conditions.
            Dim filterString As String = ""

            ' For report types other than MT and QW, an MTID still forces DISTINCT, but no join is
            ' added and filterString stays empty. In that case no material condition is applied.
            If bUseMTFilter Then
                If IsMTDocuments Then
                    .CommandText += GetMTDocListsSQL(Me.DocType, filterString)
                End If

                If IsQWDocuments Then
                    .CommandText += GetMTDocListsSQL(Me.DocType, filterString, True)
                End If
            End If

            If bUseAccFilter Then
                .CommandText += "   LEFT OUTER JOIN MTHI AS H WITH(#Lock#) " & _
                                "                ON (D.fISN = H.fBASE) " & _
                                "   LEFT OUTER JOIN ENTRIES AS E WITH(#Lock#) " & _
                                "                ON (D.fISN = E.fBASE) "
            End If

            ' The BaseISN path skips every other WHERE condition. The joins built above and the
            ' key or ORDER BY clause are still applied.
            If Me.BaseISN <> Nothing Then
                .CommandText += " WHERE D.fBASEISN = @BaseISN "
                .Parameters.Add("@BaseISN", SqlDbType.UniqueIdentifier).Value = BaseISN
            Else

                ' The inner join keeps only documents that have a Deleted log entry, and the
                ' maxDelDate column is their latest deletion date. The join is added only when a
                ' deletion date bound is given.
                If isDeletedDocumentsReport Then
                    If DelStartDate.HasValue OrElse DelEndDate.HasValue Then
                        .CommandText += "   INNER JOIN (select max(fDATE) as maxDelDate, fISN from DOCUMENTSLOG WITH(#Lock#) " & _
                           "               where fOP = " & CByte(DocumentLogOp.Deleted) & " group by fISN) docLog " & _
                           "           ON (docLog.fISN = D.fISN) "
                    End If
                End If

                ' "1 = 1" lets every following condition start with AND, whichever of them are
                ' present.
                .CommandText += " WHERE 1 = 1 "

                If DateBegin IsNot Nothing Then
                    .CommandText += " AND D.fDATE >= @DateBegin "
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin

                End If

                If DateEnd IsNot Nothing Then
                    .CommandText += " AND D.fDATE <= @DateEnd "
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                End If

                If isDeletedDocumentsReport Then
                    If DelStartDate.HasValue Then
                        .CommandText += " AND docLog.maxDelDate >= @DelStartDate "
                        ' The parameter type is DateTime here, because log dates carry a time of
                        ' day.
                        .Parameters.Add("@DelStartDate", SqlDbType.DateTime).Value = DelStartDate
                    End If

                    If DelEndDate.HasValue Then
                        .CommandText += " AND docLog.maxDelDate < @DelEndDate "
                        ' One day is added and the comparison is strict. So DelEndDate of the 10th
                        ' becomes "< the 11th 00:00", which includes the whole of the 10th.
                        .Parameters.Add("@DelEndDate", SqlDbType.DateTime).Value = DelEndDate.Value.AddDays(1)
                    End If
                End If

                ' System amortisation reports ignore DocType. They take only amortisation
                ' documents whose body has FINALIZESYSTEMSIGN '1', read through the SQL function
                ' asf_GetRekvValue.
                If Me.mReportType = "FASYSAMORTDOCUMENT" Then
                    .CommandText += StringExtension.CreateListCondition("+ " & CStr(DocumentType.FAAMT_AmortisationDoc), "fDOCTYPE", " ", True) & " "
                    .CommandText += " AND dbo.asf_GetRekvValue(D.fBODY, 'FINALIZESYSTEMSIGN') = '1' "
                Else
                    If String.IsNullOrWhiteSpace(Me.DocType) Then

                        ' This is the number of names in the DocumentType enum. It is compared
                        ' with the available list to see whether the report already covers every
                        ' type.
                        Dim allDocumentTypesCount As Integer = System.Enum.GetNames(GetType(DocumentType)).GetLength(0)
                        ' AndAlso binds tighter than OrElse. The type condition is skipped only
                        ' when the report is ALLDOCUMENT or DELETEDDOCUMENT and the available list
                        ' is as long as the enum.
                        If Me.mReportType <> "ALLDOCUMENT" AndAlso Not isDeletedDocumentsReport OrElse Me.AvailableDocumentTypesList.Count <> allDocumentTypesCount Then
                            If Me.AvailableDocumentTypesList.Count <> 0 Then

                                Dim strDocTypes As String = "+"
                                ' Codes are written as their byte values, separated by spaces
                                ' after a leading "+", which is the list format passed to
                                ' CreateListCondition.
                                For Each id In Me.AvailableDocumentTypesList
                                    strDocTypes += " " & CByte(id)
                                Next
                                .CommandText += StringExtension.CreateListCondition(strDocTypes, "fDOCTYPE", " ", True) & " "
                            Else
                                ' An empty available list still adds a type condition rather than
                                ' dropping the filter.
                                .CommandText += " AND fDOCTYPE IN('') "
                            End If
                        End If

                    Else
                        ' A user-supplied DocType is passed as a comma-separated list, unlike the
                        ' space-separated list built above.
                        .CommandText += StringExtension.CreateListCondition("+ " & Me.DocType, "fDOCTYPE", ",", True) & " "
                    End If
                End If
                If Not String.IsNullOrWhiteSpace(Me.CurrCode) Then
                    .CommandText += " AND D.fCUR = @CurrCode "
                    .Parameters.Add("@CurrCode", SqlDbType.NChar, 3).Value = Me.CurrCode
                End If

                ' Partner filtering is never applied to WG, HR or WG payment reports. Those
                ' reports join EMPLOYEES and do not select partner columns.
                If Me.PartnerID <> -1 AndAlso Not IsWGDocuments AndAlso Not IsWGPayments AndAlso Not IsHRDocuments Then
                    If needFilterByPartne Then
                        ' A document matches if the partner is on its header, or is the credit
                        ' partner of a currency conversion document, or is on one of its group
                        ' revaluation lines.
                        .CommandText += " AND (D.fPARTID = @PartID OR (D.fCRPARTID = @PartID AND D.fDOCTYPE = " & CStr(DocumentType.CurrencyConversionDoc) & ") OR GRPRVL.fPARTID = @PartID) "
                    Else
                        .CommandText += " AND D.fPARTID = @PartID "
                    End If
                    .Parameters.Add("@PartID", SqlDbType.Int).Value = Me.PartnerID
                End If

                ' Both the deleted-documents report and DocState "3" filter on the stored value
                ' 99.
                If isDeletedDocumentsReport OrElse Me.DocState = "3" Then
                    .CommandText += " AND D.fDOCSTATE = @DocState "
                    .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = CByte(99)
                ElseIf Not String.IsNullOrWhiteSpace(Me.DocState) Then
                    ' The combined draft-or-processed code becomes a literal IN list of states 1
                    ' and 2, so no parameter is needed.
                    If Me.DocState = CStr(DocumentStates.DraftOrProcessedState) Then
                        .CommandText += " AND D.fDOCSTATE IN (" & CStr(CByte(1)) & "," & CStr(CByte(2)) & ")"
                    Else
                        .CommandText += " AND D.fDOCSTATE = @DocState "
                        .Parameters.Add("@DocState", SqlDbType.TinyInt).Value = CByte(Me.DocState)
                    End If
                End If

                If bUseAccFilter Then
                    ' An account matches on MTHI rows that are not system-generated entries. When
                    ' a document has no MTHI row, it matches directly on the ENTRIES account.
                    .CommandText += " AND ((H.fACC = @Acc AND (E.fSYSTEMGENERATE IS NULL OR E.fSYSTEMGENERATE = 0))  " & _
                                    " OR " & _
                                    " (H.fACC IS NULL AND E.fACC = @Acc)) "

                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = Me.Account

                End If

                If bUseInvNumFilter Then
                    .CommandText += " AND (AMT.fINVNUMID = @InvNumID OR DRAFTAMT.fINVNUMID = @InvNumID " & _
                                    " OR FASTOCK.fINVNUMID = @InvNumID ) "
                    .Parameters.Add("@InvNumID", SqlDbType.Int).Value = Me.InvNumID
                End If

                ' For WG and HR reports, either the line table employee or the responsible-in
                ' employee matches. Other report types test the responsible-in and responsible-out
                ' employees on the header.
                If needFilterByEmpl Then
                    If IsWGDocuments OrElse IsWGPayments Then
                        .CommandText += " AND (WDOC.fEMPLID = @EmplID OR D.fEMPLIDRESPIN = @EmplID) "
                    ElseIf IsHRDocuments Then
                        .CommandText += " AND (WORD.fEMPLID = @EmplID OR D.fEMPLIDRESPIN = @EmplID) "
                    Else
                        .CommandText += " AND (D.fEMPLIDRESPIN = @EmplID OR D.fEMPLIDRESPOUT = @EmplID) "
                    End If
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = Me.EmplID
                End If

                ' The @MTID parameter is added only when GetMTDocListsSQL produced a filter. A
                ' DocType list with no recognised material types therefore adds no material
                ' condition at all.
                If bUseMTFilter AndAlso
                    Not String.IsNullOrWhiteSpace(filterString) Then
                    .CommandText += filterString
                    .Parameters.Add("@MTID", SqlDbType.Int).Value = Me.MTID
                End If

                If Me.OnlyForETLExport Then
                    .CommandText += " AND D.fETLSTATE = '" & CStr(1) & "' "
                End If
            End If

            ' A full list is ordered by date, order number, type and number. A single-key re-read
            ' gets the ISN condition instead. DirectCast throws if the key is not a Guid.
            If Key Is Nothing Then
                .CommandText += " ORDER BY D.fDATE, D.fORDERNUM, D.fDOCTYPE, D.fDOCNUM "
            Else
                .CommandText += " AND D.fISN = @ISN "
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = DirectCast(Key, Guid)
            End If

        End With
        Return cmd
    End Function

    ''' <summary>
    ''' Holds one journal line per document and is matched to update keys by ISN. Raw codes such as
    ''' fDocType and fDocState sit beside their decoded text, and many properties are filled only
    ''' for certain report types.
    ''' </summary>
    Public Class DataRow
        Inherits QuataVik.Core.ExtendableRow
        Implements IMatchedUpdateKey

        Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

        Public Property ISN As Guid
        Public Property [Date] As Date
        Public Property OrderNum As Integer
        Public Property DocNum As String = ""
        Public Property fDocType As DocumentType
        ''' <summary>
        ''' Text decoded from fDocType by DecodeDocType. The enum value is kept separately in
        ''' fDocType.
        ''' </summary>
        Public Property DocType As String = ""
        Public Property CurrCode As String = ""
        Public Property Summ As Decimal
        Public Property PartID As Integer
        Public Property PartCode As String = ""
        Public Property PartName As String = ""
        Public Property PartTaxCode As String = ""
        Public Property EmplID As Integer
        Public Property EmplCode As String = ""
        Public Property EmplName As String = ""
        Public Property [Comment] As String = ""
        Public Property fDocState As Byte
        Public Property DocState As String = ""
        Public Property EntryState As EntryStates
        ''' <summary>
        ''' Text from DecodeEntryState for EntryState.
        ''' </summary>
        Public Property EntryExists As String
        Public Property UserName As String = ""
        Public Property ChangeDate As Date
        ''' <summary>
        ''' These properties are filled only by the received tax invoice branch, from the document
        ''' body.
        ''' </summary>
        Public Property SerialAndNumber As String = ""
        Public Property Serial As String = ""
        Public Property Number As String = ""
        Public Property TaxExportType As String = ""
        Public Property TaxExportCaption As String = ""
        ''' <summary>
        ''' The RS and shipping fields are filled only for invoice and transport rows, from fEXPTYPE
        ''' and fixed positions in fSPEC.
        ''' </summary>
        Public Property RSWayBillState As String = ""
        Public Property RSWayBillStateCaption As String = ""
        Public Property RSWayBillStatus As String = ""
        Public Property RSWayBillStatusCaption As String = ""
        Public Property RSInvoiceState As String = ""
        Public Property RSInvoiceStateCaption As String = ""
        Public Property RSInvoiceStatus As String = ""
        Public Property RSInvoiceStatusCaption As String = ""
        Public Property ShippingType As String = ""
        Public Property ShippingTypeCaption As String = ""
        Public Property WayBillN As String = ""
        Public Property WayBillID As String = ""
        Public Property InvoiceN As String = ""
        Public Property InvoiceID As String = ""
        Public Property BuyerTaxCode As String = ""
        Public Property ShippingStartDate As Nullable(Of Date)

        Public Property SubmissionDate As Nullable(Of Date)
        Public Property SupplyDate As Date
        Public Property SupplierTaxCode As String = ""
        Public Property SupplierName As String = ""
        Public Property SummaVAT As Decimal = 0
        Public Property SummaWithVAT As Decimal = 0
        Public Property TaxInvType As String = ""
        Public Property CreatedDocsCount As Integer = 0

        Public Property InvoiceNumber As String = ""
        Public Property InvoiceDate As Nullable(Of Date)

        Public Property SpecField As String = ""
        Public Property InvNumID As Integer
        Public Property InvNumCode As String = ""
        Public Property ETLState As String = ""
        Public Property ETLStateCaption As String = ""
        ''' <summary>
        ''' Eight-byte buffer filled from fTS with GetBytes. It stays zeroed for WG payments, which
        ''' do not select fTS.
        ''' </summary>
        Public TS(7) As Byte

        ''' <summary>
        ''' Employee and Partner are set only for the ALLDOCUMENT report. ReferenceValue reads
        ''' through them.
        ''' </summary>
        Public Property Employee As EmployeesCacheRow
        Public Property Partner As PartnersCacheRow

        ''' <summary>
        ''' Compares the update key with this row's ISN. A key that is not a Guid throws.
        ''' </summary>
        Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return DirectCast(key, Guid) = Me.ISN
        End Function

        ''' <summary>
        ''' Sources starting with "Empl" go to the cached employee and those starting with "Part" go
        ''' to the cached partner. Nothing is returned when the matching cache row is missing or the
        ''' source matches neither prefix.
        ''' </summary>
        Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
            If Source.StartsWith("Empl") Then
                If Me.Employee Is Nothing Then Return Nothing

                Return Me.Employee.GetReferenceValue(Source)
            ElseIf Source.StartsWith("Part") Then
                If Me.Partner Is Nothing Then Return Nothing

                Return Me.Partner.GetReferenceValue(Source)
            End If
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Column ordinals are cached per reader by BeforeFillRows. Only the columns selected for the
    ''' current flags are looked up, and the rest keep whatever value they had before.
    ''' </summary>
    Dim fISNOrdinal As Integer
    Dim fDateOrdinal As Integer
    Dim fOrderNumOrdinal As Integer
    Dim fDocNumOrdinal As Integer
    Dim fECRCheckNumOrdinal As Integer
    Dim fDocTypeOrdinal As Integer
    Dim fCurrOrdinal As Integer
    Dim fSummOrdinal As Integer
    Dim fPartIDOrdinal As Integer
    Dim fPartCodeOrdinal As Integer
    Dim fPartNameOrdinal As Integer
    Dim fPartTaxCodeOrdinal As Integer
    Dim fEmplIDOrdinal As Integer
    Dim fEmplCodeOrdinal As Integer
    Dim fEmplNameOrdinal As Integer
    Dim fCommentOrdinal As Integer
    Dim fDocStateOrdinal As Integer
    Dim fEntryStateOrdinal As Integer
    Dim fUserIdOrdinal As Integer
    Dim fChangeDateOrdinal As Integer
    Dim fExportedTypeOrdinal As Integer
    Dim fInvoiceNumberOrdinal As Integer
    Dim fInvoiceDateOrdinal As Integer
    Dim fSpecFieldOrdinal As Integer
    Dim fInvNumIDOrdinal As Integer
    Dim fInvNumCodeOrdinal As Integer
    Dim fETLStateOrdinal As Integer
    Dim fTSOrdinal As Integer
    Dim fBODYOrdinal As Integer
    ''' <summary>
    ''' Resolves column positions once per result set, so that each row is read by index. Every
    ''' lookup sits under the same flag condition as its column in the SELECT list, so GetOrdinal
    ''' never asks for a column that was not selected.
    ''' </summary>
    Protected Overrides Sub BeforeFillRows(ByVal reader As System.Data.SqlClient.SqlDataReader)
        With reader
            fISNOrdinal = .GetOrdinal("fISN")
            fDateOrdinal = .GetOrdinal("fDATE")
            fOrderNumOrdinal = .GetOrdinal("fORDERNUM")
            fDocNumOrdinal = .GetOrdinal("fDOCNUM")
            If IsECRCheckDocuments Then
                fECRCheckNumOrdinal = .GetOrdinal("ECRCHECKNUM")
            End If
            fDocTypeOrdinal = .GetOrdinal("fDOCTYPE")
            fCurrOrdinal = .GetOrdinal("fCUR")
            fSummOrdinal = .GetOrdinal("fSUMM")
            fDocStateOrdinal = .GetOrdinal("fDOCSTATE")
            fCommentOrdinal = .GetOrdinal("fCOMMENT")
            fEntryStateOrdinal = .GetOrdinal("fENTRYSTATE")
            fETLStateOrdinal = .GetOrdinal("fETLSTATE")

            If Not IsWGPayments Then
                fUserIdOrdinal = .GetOrdinal("fUSERID")
            End If

            ' The inventory-number columns are looked up only inside the partner branch. This
            ' matches FA reports, which also select partner columns.
            If IsWGDocuments OrElse IsWGPayments OrElse IsHRDocuments Then
                fEmplIDOrdinal = .GetOrdinal("fEMPLIDRESPIN")
                fEmplCodeOrdinal = .GetOrdinal("fEMPLCODE")
                fEmplNameOrdinal = .GetOrdinal("EMPLNAME")
            ElseIf Not bTransportationDocuments Then
                fPartIDOrdinal = .GetOrdinal("fPARTID")
                fPartCodeOrdinal = .GetOrdinal("fPARTCODE")
                fPartNameOrdinal = .GetOrdinal("fPARTNAME")
                fPartTaxCodeOrdinal = .GetOrdinal("fTAXCODE")
                If Me.IsFADocuments Then
                    fInvNumIDOrdinal = .GetOrdinal("fINVNUMID")
                    fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
                End If
            End If

            If Not IsWGPayments Then
                fChangeDateOrdinal = .GetOrdinal("fCHANGEDATE")
                fTSOrdinal = .GetOrdinal("fTS")
            End If
            
            If IsPurchaseDocuments OrElse ((bInvoicesDocument AndAlso Not IsReceivedTaxInvoices) OrElse bTransportationDocuments) Then
                fExportedTypeOrdinal = .GetOrdinal("fEXPTYPE")
                fInvoiceNumberOrdinal = .GetOrdinal("fINVN")
                fInvoiceDateOrdinal = .GetOrdinal("fINVDATE")
                fSpecFieldOrdinal = .GetOrdinal("fSPEC")

            ElseIf IsPurchaseOrderDocs OrElse IsSentInvoicesForPayment OrElse IsReconciliationsStatements Then
                fExportedTypeOrdinal = .GetOrdinal("fEXPTYPE")
                fSpecFieldOrdinal = .GetOrdinal("fSPEC")
            End If

            If Me.IsReceivedTaxInvoices Then
                fBODYOrdinal = .GetOrdinal("fBODY")
            End If

        End With
    End Sub

    ''' <summary>
    ''' Called once per result row, after BeforeFillRows. It fills a DataRow through the cached
    ''' ordinals, decodes the codes, unpacks fSPEC or fBODY where the report uses them, and adds the
    ''' row.
    ''' </summary>
    Protected Overrides Sub ProcessDataReaderRow(ByVal reader As System.Data.SqlClient.SqlDataReader)
        Dim dRow As New DataRow(Me.Schema)
        With dRow
            .ISN = reader.GetGuid(fISNOrdinal)
            .Date = reader.GetDateTime(fDateOrdinal)

            .OrderNum = reader.GetInt32(fOrderNumOrdinal)

            .DocNum = reader.GetString(fDocNumOrdinal)
            ' fDOCTYPE is read as a byte and cast to the enum. DocType then holds its decoded
            ' text.
            .fDocType = CType(reader.GetByte(fDocTypeOrdinal), DocumentType)
            .DocType = DecodeDocType(.fDocType, False)

            .CurrCode = reader.GetString(fCurrOrdinal)
            .Summ = reader.GetDecimal(fSummOrdinal)

            .fDocState = reader.GetByte(fDocStateOrdinal)
            .DocState = DocumentStates.Decode(.fDocState)
            .Comment = reader.GetString(fCommentOrdinal)

            .EntryState = CType(reader.GetByte(fEntryStateOrdinal), EntryStates)
            .EntryExists = DecodeEntryState(.EntryState)
            .ETLState = reader.GetString(fETLStateOrdinal)

            ' A caption is set only for a non-blank ETL state, so the empty default stays for
            ' documents never exported.
            If Not String.IsNullOrWhiteSpace(.ETLState) Then
                .ETLStateCaption = DecodeETLState(.ETLState)
            End If

            If Not IsWGPayments Then
                ' fUSERID is read as a 16-bit value and looked up in the users cache. An unknown
                ' user gives a blank UserName.
                Dim UserRow As QuataVik.Core.Directories.UsersRow = Me.BOS.Cache.Users.Item(reader.GetInt16(fUserIdOrdinal))
                .UserName = If(UserRow Is Nothing, "", UserRow.Name)
            End If

            If IsWGDocuments OrElse IsWGPayments OrElse IsHRDocuments Then
                .EmplID = reader.GetInt32(fEmplIDOrdinal)
                .EmplCode = reader.GetString(fEmplCodeOrdinal)
                .EmplName = reader.GetString(fEmplNameOrdinal)
            ElseIf Not bTransportationDocuments Then
                .PartID = reader.GetInt32(fPartIDOrdinal)
                .PartCode = reader.GetString(fPartCodeOrdinal)
                .PartName = reader.GetString(fPartNameOrdinal)
                .PartTaxCode = reader.GetString(fPartTaxCodeOrdinal)
                If Me.IsFADocuments Then
                    .InvNumID = reader.GetInt32(fInvNumIDOrdinal)
                    .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
                End If
            End If

            If Not IsWGPayments Then
                .ChangeDate = reader.GetDateTime(fChangeDateOrdinal)
                ' Copies up to 8 bytes of fTS into the preallocated TS buffer.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End If

            If IsPurchaseDocuments OrElse ((bInvoicesDocument AndAlso Not IsReceivedTaxInvoices) OrElse bTransportationDocuments) Then
                .InvoiceNumber = reader.GetString(fInvoiceNumberOrdinal)

                ' A NULL fINVDATE leaves InvoiceDate as Nothing.
                If Not reader.IsDBNull(fInvoiceDateOrdinal) Then
                    .InvoiceDate = reader.GetDateTime(fInvoiceDateOrdinal)
                End If
                If (bInvoicesDocument AndAlso Not IsReceivedTaxInvoices) OrElse bTransportationDocuments Then
                    ' For invoice and transport rows, fEXPTYPE holds the RS waybill state code
                    ' rather than an export type.
                    .RSWayBillState = reader.GetString(fExportedTypeOrdinal)
                    If Not String.IsNullOrWhiteSpace(.RSWayBillState) Then
                        .RSWayBillStateCaption = GECommon.DecodeRSWayBillState(.RSWayBillState)
                    End If
                    .ShippingStartDate = .InvoiceDate

                    ' fSPEC is a fixed-position string, read with 1-based Mid and Left. The layout
                    ' is: char 1 waybill status, 2 shipping type, 3 invoice state, 4 invoice
                    ' status, 5–17 waybill number, 18–27 waybill id, 28–40 invoice number, 41–50
                    ' invoice id. A shorter fSPEC yields shorter or empty parts.
                    .SpecField = reader.GetString(fSpecFieldOrdinal)
                    .RSWayBillStatus = Microsoft.VisualBasic.Left(.SpecField, 1)
                    If Not String.IsNullOrWhiteSpace(.RSWayBillStatus) Then
                        .RSWayBillStatusCaption = GECommon.DecodeRSWayBillStatus(.RSWayBillStatus)
                    End If

                    ' Mid(spec, 5, 13) takes characters 5 through 17. That is the 13 characters
                    ' that follow the four one-character codes.
                    .WayBillN = Microsoft.VisualBasic.Mid(.SpecField, 5, 13)
                    .WayBillID = Microsoft.VisualBasic.Mid(.SpecField, 18, 10)

                    If Not bTransportationDocuments Then
                        ' For sales invoices, the fINVN column holds the buyer's tax code, so it
                        ' is copied into BuyerTaxCode.
                        .BuyerTaxCode = .InvoiceNumber
                        .ShippingType = Microsoft.VisualBasic.Mid(.SpecField, 2, 1)
                        ' The shipping type code is captioned from the list loaded in the
                        ' constructor.
                        .ShippingTypeCaption = Me.mDtpShippingTypes.GetValueByKey(.ShippingType)

                        .RSInvoiceState = Microsoft.VisualBasic.Mid(.SpecField, 3, 1)
                        If Not String.IsNullOrWhiteSpace(.RSInvoiceState) Then
                            .RSInvoiceStateCaption = GECommon.DecodeRSInvoiceState(.RSInvoiceState)
                        End If

                        .RSInvoiceStatus = Microsoft.VisualBasic.Mid(.SpecField, 4, 1)
                        If Not String.IsNullOrWhiteSpace(.RSInvoiceStatus) Then
                            .RSInvoiceStatusCaption = GECommon.DecodeRSInvoiceStatus(.RSInvoiceStatus)
                        End If
                        .InvoiceN = Microsoft.VisualBasic.Mid(.SpecField, 28, 13)
                        .InvoiceID = Microsoft.VisualBasic.Mid(.SpecField, 41, 10)
                    End If
                End If

            ElseIf IsPurchaseOrderDocs OrElse IsSentInvoicesForPayment OrElse IsReconciliationsStatements Then
                ' Purchase orders, sent invoices for payment and reconciliation statements keep
                ' fEXPTYPE and fSPEC raw, without decoding.
                .RSWayBillState = reader.GetString(fExportedTypeOrdinal)
                .SpecField = reader.GetString(fSpecFieldOrdinal)
            End If

            If Me.IsReceivedTaxInvoices Then
                ' For received tax invoices, the document body is read as text and parsed by
                ' DocumentBodyReader. Most visible values come from the body, not from the header
                ' columns.
                Dim bodyReader As New DocumentBodyReader(SettingsHelper.ColumnToString(reader, fBODYOrdinal))
                Dim bIsCorrectionInv As Boolean = False

                .SubmissionDate = bodyReader.GetDate("SubmissionDate")
                ' The correction flag is read only when the body has a SupplyDate, so an invoice
                ' without one is never marked as a correction.
                If bodyReader.GetDate("SupplyDate").HasValue Then
                    .SupplyDate = bodyReader.GetDate("SupplyDate").Value
                    bIsCorrectionInv = bodyReader.GetBoolean("CorrectionInvoice")
                End If
                .SerialAndNumber = .DocNum
                .SupplierTaxCode = bodyReader.GetString("SupplierTIN")

                .SupplierName = bodyReader.GetString("SupplierName")

                ' The header sum read earlier is overwritten with the body's TotalSum.
                .Summ = bodyReader.GetDecimal("TotalSum")
                .SummaWithVAT = bodyReader.GetDecimal("TotalTotalSum")
                .SummaVAT = bodyReader.GetDecimal("TotalVAT")

                ' The body's InvoiceType is matched against the loaded type codes, with both sides
                ' trimmed.
                Dim row = From rw In mTaxInvTypes
                           Where rw.fCode.Trim = bodyReader.GetString("InvoiceType").Trim

                Dim listRow = (From rw In row
                          Select rw.fCaption).ToList

                ' Count is used as a Boolean, so any non-zero count counts as a match. The first
                ' matching caption is taken.
                If listRow.Count Then
                    .TaxInvType = listRow(0)
                End If

                ' A localised correction suffix is appended to the type caption, for example "Type
                ' (Correction)".
                If bIsCorrectionInv Then
                    .TaxInvType += " (" & Resources.Resources.CorrectionInvoice & ")"
                End If
            End If

            ' For ALLDOCUMENT, Partner and Employee come from the caches refreshed in
            ' MakeSQLCommand. Missing ids are looked up with False as the second argument.
            If (Me.mReportType = "ALLDOCUMENT") Then
                .Partner = MyBase.BOS.Cache.Partners.GetPartnerByID(.PartID, False)
                .Employee = Me.BOS.Cache.Employees.GetEmployeeByID(.EmplID, False)
            End If
        End With
        Me.AddRow(dRow)
    End Sub

    Private Function GetMTDocListsSQL(ByVal DocType As String, ByRef FilterString As String, Optional ByVal IsQWDocuments As Boolean = False) As String
        FilterString = ""
        Dim sb As New StringBuilder 'tables
        Dim sbFilter As New StringBuilder 'filters

        ' With no DocType, every material list table is joined and ORed together. The QW variant
        ' joins only the income, QW income-remainder, move and expense lists.
        If String.IsNullOrWhiteSpace(DocType) Then
            sb.Append(" LEFT OUTER JOIN MTINCOMELIST AS MTINC WITH(#Lock#) ON D.fISN = MTINC.fISN ")
            sbFilter.Append(" AND (")
            sbFilter.Append(" MTINC.fMTID = @MTID ")

            sb.Append(" LEFT OUTER JOIN QWINCOMEREMLIST AS QWINCREM WITH(#Lock#) ON D.fISN = QWINCREM.fISN ")
            sbFilter.Append(" OR QWINCREM.fMTID = @MTID ")

            sb.Append(" LEFT OUTER JOIN MTMOVELIST AS MTMOV WITH(#Lock#) ON D.fISN = MTMOV.fISN ")
            sbFilter.Append(" OR MTMOV.fMTID = @MTID ")

            sb.Append(" LEFT OUTER JOIN MTEXPENSELIST AS MTEXP WITH(#Lock#) ON D.fISN = MTEXP.fISN ")
            sbFilter.Append(" OR MTEXP.fMTID = @MTID ")

            If Not IsQWDocuments Then
                sb.Append(" LEFT OUTER JOIN MTINCOMEREMLIST AS MTINCREM WITH(#Lock#) ON D.fISN = MTINCREM.fISN ")
                sbFilter.Append(" OR MTINCREM.fMTID = @MTID ")

                ' Complectation, invoice and customer-return lists are joined only for item type
                ' '1', and they match fITEMID rather than fMTID.
                sb.Append(" LEFT OUTER JOIN MTCOMPLECTATIONLIST AS MTCOMPL WITH(#Lock#) ON (D.fISN = MTCOMPL.fISN AND MTCOMPL.fITEMTYPE = '1') ")
                sbFilter.Append(" OR MTCOMPL.fITEMID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTDECOMPLECTATIONLIST AS MTDECOMPL WITH(#Lock#) ON D.fISN = MTDECOMPL.fISN ")
                sbFilter.Append(" OR MTDECOMPL.fMTID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTINVOICELIST AS MTINV WITH(#Lock#) ON (D.fISN = MTINV.fISN AND MTINV.fITEMTYPE = '" & CStr(1) & "') ")
                sbFilter.Append(" OR MTINV.fITEMID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTOVERHEADEXPLIST AS MTOVERH WITH(#Lock#) ON D.fISN = MTOVERH.fISN ")
                sbFilter.Append(" OR MTOVERH.fMTID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTIMPORTDECLARATIONLIST AS MTIMPDEC WITH(#Lock#) ON D.fISN = MTIMPDEC.fISN ")
                sbFilter.Append(" OR MTIMPDEC.fMTID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTREVALUATIONLIST AS MTREV WITH(#Lock#) ON D.fISN = MTREV.fISN ")
                sbFilter.Append(" OR MTREV.fMTID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTVATCORRECTIONLIST AS MTVAT WITH(#Lock#) ON D.fISN = MTVAT.fISN ")
                sbFilter.Append(" OR MTVAT.fMTID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTSTOCKTAKINGLIST AS MTST WITH(#Lock#) ON D.fISN = MTST.fISN ")
                sbFilter.Append(" OR MTST.fMTID = @MTID ")

                sb.Append(" LEFT OUTER JOIN MTRETFROMCUSTLIST AS MTRETFRC WITH(#Lock#) ON (D.fISN = MTRETFRC.fISN AND MTRETFRC.fITEMTYPE = '" & CStr(1) & "') ")
                sbFilter.Append(" OR MTRETFRC.fITEMID = @MTID ")

                ' Complectation and decomplectation documents also keep a material on the header,
                ' in D.fMTID.
                sbFilter.Append(" OR (D.fDOCTYPE = " & CStr(DocumentType.MTComplectationDoc) & " AND D.fMTID = @MTID) ")
                sbFilter.Append(" OR (D.fDOCTYPE = " & CStr(DocumentType.MTDeComplectationDoc) & " AND D.fMTID = @MTID) ")
            End If

            sbFilter.Append(" ) ")

            FilterString = sbFilter.ToString
        Else
            Dim needSetExpensesFilter As Boolean = False
            Dim needSetIncomeFilter As Boolean = False
            Dim needSetInvoiceFilter As Boolean = False
            Dim needMoveFilter As Boolean = False
            ' Entries are compared as split, without trimming. A code with spaces around it, as in
            ' "5, 7", matches no branch and adds nothing.
            Dim docTypes() As String = Split(DocType, ",", -1, CompareMethod.Text)
            For Each dt In docTypes
                If dt = CStr(DocumentType.MTComplectationDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTCOMPLECTATIONLIST AS MTCOMPL WITH(#Lock#) ON (D.fISN = MTCOMPL.fISN AND MTCOMPL.fITEMTYPE = '1') ")
                    ' Each recognised type adds its condition followed by " OR ". The trailing
                    ' separator is cut off after the loop.
                    sbFilter.Append(" MTCOMPL.fITEMID = @MTID OR ")
                    sbFilter.Append(" (D.fDOCTYPE = " & CStr(DocumentType.MTComplectationDoc) & " AND D.fMTID = @MTID) OR ")
                ElseIf dt = CStr(DocumentType.MTDeComplectationDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTDECOMPLECTATIONLIST AS MTDECOMPL WITH(#Lock#) ON D.fISN = MTDECOMPL.fISN ")
                    sbFilter.Append(" MTDECOMPL.fMTID = @MTID OR ")
                    sbFilter.Append(" (D.fDOCTYPE = " & CStr(DocumentType.MTDeComplectationDoc) & " AND D.fMTID = @MTID) OR ")
                ElseIf dt = CStr(DocumentType.MTExpenseDoc) OrElse dt = CStr(DocumentType.QWOffDoc) Then
                    ' The flags keep one join per table when several types share it; for example,
                    ' both MTExpenseDoc and QWOffDoc map to MTEXP. A second join
                    ' with the same alias would not be valid SQL.
                    If Not needSetExpensesFilter Then
                        sb.Append(" LEFT OUTER JOIN MTEXPENSELIST AS MTEXP WITH(#Lock#) ON D.fISN = MTEXP.fISN ")
                        sbFilter.Append(" MTEXP.fMTID = @MTID OR ")
                        needSetExpensesFilter = True
                    End If
                ElseIf dt = CStr(DocumentType.MTIncomeDoc) OrElse dt = CStr(DocumentType.MTIncomeDoc) Then
                    If Not needSetIncomeFilter Then
                        sb.Append(" LEFT OUTER JOIN MTINCOMELIST AS MTINC WITH(#Lock#) ON D.fISN = MTINC.fISN ")
                        sbFilter.Append(" MTINC.fMTID = @MTID OR ")
                        needSetIncomeFilter = True
                    End If

                ElseIf dt = CStr(DocumentType.MTIncomeRemDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTINCOMEREMLIST AS MTINCREM WITH(#Lock#) ON D.fISN = MTINCREM.fISN ")
                    sbFilter.Append(" MTINCREM.fMTID = @MTID OR ")
                ElseIf dt = CStr(DocumentType.QWIncomeRemDoc) Then
                    sb.Append(" LEFT OUTER JOIN QWINCOMEREMLIST AS QWINCREM WITH(#Lock#) ON D.fISN = QWINCREM.fISN ")
                    sbFilter.Append(" QWINCREM.fMTID = @MTID OR ")

                ElseIf dt = CStr(DocumentType.MTReturnFromCustomerDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTRETFROMCUSTLIST AS MTRETFRC WITH(#Lock#) ON (D.fISN = MTRETFRC.fISN AND MTRETFRC.fITEMTYPE = '" & CStr(1) & "') ")
                    sbFilter.Append(" MTRETFRC.fITEMID = @MTID OR ")

                ElseIf dt = CStr(DocumentType.MTInvoiceDoc) _
                        OrElse dt = CStr(DocumentType.MTInvoiceRetailDoc) _
                        OrElse dt = CStr(DocumentType.MTReturnToSupplierDoc) _
                        OrElse dt = CStr(DocumentType.InvoiceForPayDoc) Then
                    ' Several invoice-like types share MTINVOICELIST. The flag makes sure it is
                    ' joined only once.
                    If Not needSetInvoiceFilter Then
                        sb.Append(" LEFT OUTER JOIN MTINVOICELIST AS MTINV WITH(#Lock#) ON (D.fISN = MTINV.fISN AND MTINV.fITEMTYPE = '" & CStr(1) & "') ")
                        sbFilter.Append(" MTINV.fITEMID = @MTID OR ")
                        needSetInvoiceFilter = True
                    End If

                ElseIf dt = CStr(DocumentType.MTMoveDoc) _
                        OrElse dt = CStr(DocumentType.QWMoveDoc) _
                        OrElse dt = CStr(DocumentType.MTMoveDoc) Then
                    If Not needMoveFilter Then
                        sb.Append(" LEFT OUTER JOIN MTMOVELIST AS MTMOV WITH(#Lock#) ON D.fISN = MTMOV.fISN ")
                        sbFilter.Append(" MTMOV.fMTID = @MTID OR ")
                        needMoveFilter = True
                    End If

                ElseIf dt = CStr(DocumentType.MTOverheadExpDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTOVERHEADEXPLIST AS MTOVERH WITH(#Lock#) ON D.fISN = MTOVERH.fISN ")
                    sbFilter.Append(" MTOVERH.fMTID = @MTID OR ")
                ElseIf dt = CStr(DocumentType.MTImportDeclarationDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTIMPORTDECLARATIONLIST AS MTIMPDEC WITH(#Lock#) ON D.fISN = MTIMPDEC.fISN ")
                    sbFilter.Append(" MTIMPDEC.fMTID = @MTID OR ")
                ElseIf dt = CStr(DocumentType.MTRevaluationDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTREVALUATIONLIST AS MTREV WITH(#Lock#) ON D.fISN = MTREV.fISN ")
                    sbFilter.Append(" MTREV.fMTID = @MTID OR ")
                ElseIf dt = CStr(DocumentType.MTVATCorrectionDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTVATCORRECTIONLIST AS MTVAT WITH(#Lock#) ON D.fISN = MTVAT.fISN ")
                    sbFilter.Append(" MTVAT.fMTID = @MTID OR ")
                ElseIf dt = CStr(DocumentType.MTStockTakingDoc) Then
                    sb.Append(" LEFT OUTER JOIN MTSTOCKTAKINGLIST AS MTST WITH(#Lock#) ON D.fISN = MTST.fISN ")
                    sbFilter.Append(" MTST.fMTID = @MTID OR ")
                Else
                    ' Unrecognised types add neither a join nor a condition.
                    sb.Append("")
                End If
            Next

            ' Dropping the last 3 characters removes "OR " from the final " OR ". For example,
            ' listing the expense and income types gives " AND ( MTEXP.fMTID = @MTID OR
            ' MTINC.fMTID = @MTID ) ". If no condition was added, FilterString stays empty.
            If sbFilter.Length >= 3 Then
                sbFilter.Length = sbFilter.Length - 3
                FilterString = " AND (" & sbFilter.ToString & ") "
            End If
        End If

        Return sb.ToString
    End Function

End Class
End Namespace

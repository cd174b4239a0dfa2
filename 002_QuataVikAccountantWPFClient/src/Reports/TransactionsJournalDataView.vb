' Builds a report view of accounting entries in four layouts, chosen by constructor flags: plain
' or by partner, posted or draft entries, and optionally read from a list of databases. The
' constructor registers named parameters and grid columns. The typed properties wrap those
' parameters, ApplyParametersToDataProvider copies them to the provider before a load, and
' BeforeLoadData sets column visibility and sort. The nested TransactionsShowDialog edits the
' parameters through a filter grid whose row order depends on the layout. Row actions open or
' change the focused row's source document and are turned off for the multi-database variant.
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Core.Reports
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core.Directories
Imports QuataVik.Accountant.BusinessObjects.EntriesEngine
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Core.UI.Reports


Namespace Reports
''' <summary>
''' Report view whose rows are TransactionsJournalRow items. Every setting lives in the base
''' Parameters collection under a string key, and the typed properties below only wrap those
''' entries. A key renamed in the constructor must also be renamed in its property, in
''' ApplyParametersToDataProvider, in BeforeLoadData and in the dialog's ApplyParams.
''' </summary>
Public Class TransactionsJournalDataView
    Inherits DataView(Of TransactionsJournalRow, BusinessObjectsServer)

    ''' <summary>
    ''' True for the by-partner layout. It adds partner-group filters and partner group columns and
    ''' drops the analytic filters and columns. It also changes Name, HelpID, the caption and the
    ''' order of the dialog's filter rows.
    ''' </summary>
    Private mByPartner As Boolean
    ''' <summary>
    ''' True for draft entries. It adds the DocState parameter, column and dialog control, and
    ''' leaves out the IsSystemGenerated column.
    ''' </summary>
    Private mDraftEntries As Boolean
    ''' <summary>
    ''' When False, the first non-refresh call to ShowDialog skips the dialog and loads with the
    ''' parameter values already set.
    ''' </summary>
    Private mShowIntialDialog As Boolean
    ''' <summary>
    ''' Read by LoadingIndication only when the provider schema has no extension name.
    ''' </summary>
    Private mIsLoadWithIndication As Boolean
    ''' <summary>
    ''' Document type lookup. It supplies the DocType parameter's choices and the dialog's
    ''' multi-select list, and it maps selected codes to fType values in
    ''' ApplyParametersToDataProvider.
    ''' </summary>
    Private mDocumentTypesDataView As DocumentTypesDataView
    ''' <summary>
    ''' Created only for draft entries and left as Nothing otherwise, so every use of it is guarded
    ''' by mDraftEntries.
    ''' </summary>
    Private mDocumentStatesTypesDataView As DocumentStatesTypesDataView
    ''' <summary>
    ''' Builds the parameter list and the column list in one pass. _isFromDatabasesDataView and
    ''' ParamsAnalyticsCount must be set before any parameter or column is added, because both lists
    ''' branch on them. A non-Nothing listOfDatabases selects the multi-database provider and fixes
    ''' the analytics count at 2 instead of reading BOS.Params.
    ''' </summary>
    Public Sub New(Optional ByVal byPartner As Boolean = False, Optional ByVal draftEntries As Boolean = False, Optional ByVal showIntialDialog As Boolean = True, Optional ByVal isLoadWithIndication As Boolean = True, Optional ByVal listOfDatabases As List(Of DatabasesRow) = Nothing)
        mByPartner = byPartner
        mDraftEntries = draftEntries
        mShowIntialDialog = showIntialDialog
        mIsLoadWithIndication = isLoadWithIndication
        mDocumentTypesDataView = New DocumentTypesDataView(False, "ALLDOCUMENT", False, False)
        _isFromDatabasesDataView = listOfDatabases IsNot Nothing
        If _isFromDatabasesDataView Then
            ' The multi-database variant offers both analytic filters and columns, whatever
            ' BOS.Params holds.
            ParamsAnalyticsCount = 2
            DataProvider = New TransactionsJournalByDatabasesDataProvider(BOS, listOfDatabases, mByPartner, mDraftEntries)
        Else
            ParamsAnalyticsCount = BOS.Params.AnalyticsCount
            DataProvider = New TransactionsJournalDataProvider(BOS, mByPartner, mDraftEntries)
        End If

        ' Both dates default to the hosting environment's current period and are displayed with
        ' the dd/MM/yy pattern, e.g. 05/03/24.
        AddParameter("DateBegin", Core.Resources.DatePeriodBegin, UI.Settings.HostingEnvironment.DateBegin, "dd/MM/yy")
        AddParameter("DateEnd", Core.Resources.DatePeriodEnd, UI.Settings.HostingEnvironment.DateEnd, "dd/MM/yy")

        If mByPartner Then
            ' Each filter is a triplet: a Db code, a Boolean Sign captioned with the AndWord
            ' resource (default True), and a Cr code. The dialog shows each triplet as one grid
            ' row with Debit, Condition and Credit cells.
            AddParameter("PartnerGroupDb", BusinessObjects.Resources.Resources.DbGroup, "")
            AddParameter("PartnerGroupSign", BusinessObjects.Resources.Resources.AndWord, True)
            AddParameter("PartnerGroupCr", BusinessObjects.Resources.Resources.CrGroup, "")
        End If

        AddParameter("AccountCodeDb", BusinessObjects.Resources.Resources.DbAcc, "")
        AddParameter("AccountCodeSign", BusinessObjects.Resources.Resources.AndWord, True)
        AddParameter("AccountCodeCr", BusinessObjects.Resources.Resources.CrAcc, "")

        AddParameter("PartnerCodeDb", BusinessObjects.Resources.Resources.PartDb, "")
        AddParameter("PartnerCodeSign", BusinessObjects.Resources.Resources.AndWord, True)
        AddParameter("PartnerCodeCr", BusinessObjects.Resources.Resources.PartCr, "")
        If Not mByPartner Then
            ' ParamsAnalyticsCount is an Integer used as a Boolean here, so any non-zero count
            ' adds the first analytic triplet. The second triplet is added only when the count is
            ' exactly 2.
            If ParamsAnalyticsCount Then
                AddParameter("Analytic1CodeDb", BusinessObjects.Resources.Resources.AnalyticGroup1Short, "", "")
                AddParameter("Analytic1CodeSign", BusinessObjects.Resources.Resources.AndWord, True)
                AddParameter("Analytic1CodeCr", BusinessObjects.Resources.Resources.AnalyticGroup1Short, "", "")
                If ParamsAnalyticsCount = 2 Then
                    AddParameter("Analytic2CodeDb", BusinessObjects.Resources.Resources.AnalyticGroup2Short, "", "")
                    AddParameter("Analytic2CodeSign", BusinessObjects.Resources.Resources.AndWord, True)
                    AddParameter("Analytic2CodeCr", BusinessObjects.Resources.Resources.AnalyticGroup2Short, "", "")
                End If
            End If
        End If

        AddParameter("CurrCodeDb", Core.Resources.CurrDb, "")
        AddParameter("CurrCodeSign", BusinessObjects.Resources.Resources.AndWord, True)
        AddParameter("CurrCodeCr", Core.Resources.CurrCr, "")


        ' The data view passed here makes DocType a lookup parameter. Its value is a
        ' comma-separated list of codes that ApplyParametersToDataProvider converts to fType
        ' values.
        AddParameter("DocType", Core.Resources.DocumentType, "", "", True, mDocumentTypesDataView)
        If mDraftEntries Then
            mDocumentStatesTypesDataView = New DocumentStatesTypesDataView(True, False, True)
            AddParameter("DocState", Core.Resources.DocumentState, "", "", True, mDocumentStatesTypesDataView)
        End If
        ' The Show flags default to False. BeforeLoadData turns them into column visibility on
        ' every load.
        AddParameter("ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies, False)
        If Not mByPartner Then
            AddParameter("ShowPartners", Core.Resources.ShowPartners, False)
            AddParameter("ShowAnalytics1", BusinessObjects.Resources.Resources.ShowAnalytics1, False)
            AddParameter("ShowAnalytics2", BusinessObjects.Resources.Resources.ShowAnalytics2, False)
        End If

        ' Columns are added for every field the layout can show, and BeforeLoadData decides later
        ' which are visible. Field names must match TransactionsJournalRow members and the names
        ' used in BeforeLoadData.
        With Columns
            If _isFromDatabasesDataView Then
                ' Added only in the multi-database variant and flagged isSystem.
                .Add("DatabaseName", Core.Resources.Database).isSystem = True
            End If
            .Add("Date", Core.Resources.DateWord)
            .Add("DocNum", Core.Resources.DocNumber)
            .Add("DocType", Core.Resources.TypeWord)
            If mDraftEntries Then
                .Add("DocState", Core.Resources.State)
            End If
            ' In the plain layout the debit account leads the debit block. In the by-partner
            ' layout it follows the partner columns further down, with a different caption.
            If Not mByPartner Then
                .Add("AccountCodeDb", Core.Resources.Debit)
            End If


            .Add("PartGroupDb", BusinessObjects.Resources.Resources.DbGroup)
            ' The partner code caption depends on the layout: DbCode when reporting by partner,
            ' PartDb otherwise. The credit side mirrors this with CrCode and PartCr.
            .Add("PartCodeDb", If(mByPartner, BusinessObjects.Resources.Resources.DbCode, BusinessObjects.Resources.Resources.PartDb))
            .Add("PartNameDb", BusinessObjects.Resources.Resources.DbName)
            ' The tax code columns exist only if BOS.Params.ShowPartnerTaxCode is set when the
            ' view is constructed. The value is read once and reused for the credit side.
            Dim showtaxcode As Boolean = BOS.Params.ShowPartnerTaxCode
            If showtaxcode Then
                .Add("PartTaxCodeDb", BusinessObjects.Resources.Resources.DbTaxCode)
            End If

            If mByPartner Then
                .Add("AccountCodeDb", BusinessObjects.Resources.Resources.DbAcc)
            Else
                If ParamsAnalyticsCount Then
                    ' Analytic captions join the DBShort resource, a space and the analytic
                    ' caption. The credit side builds them the same way with CRShort.
                    .Add("Analytic1CodeDb", BusinessObjects.Resources.Resources.DBShort + " " + BusinessObjects.Resources.Resources.Analytic1ColCaption)
                    If ParamsAnalyticsCount = 2 Then
                        .Add("Analytic2CodeDb", BusinessObjects.Resources.Resources.DBShort + " " + BusinessObjects.Resources.Resources.Analytic2ColCaption)
                    End If
                End If
            End If
            .Add("CurrCodeDb", Core.Resources.CurrDb)

            If Not mByPartner Then
                .Add("AccountCodeCr", Core.Resources.Credit)
            End If


            .Add("PartGroupCr", BusinessObjects.Resources.Resources.CrGroup)
            .Add("PartCodeCr", If(mByPartner, BusinessObjects.Resources.Resources.CrCode, BusinessObjects.Resources.Resources.PartCr))
            .Add("PartNameCr", BusinessObjects.Resources.Resources.CrName)
            If showtaxcode Then
                .Add("PartTaxCodeCr", BusinessObjects.Resources.Resources.CrTaxCode)
            End If
            If mByPartner Then
                .Add("AccountCodeCr", BusinessObjects.Resources.Resources.CrAcc)
            Else
                If ParamsAnalyticsCount Then
                    .Add("Analytic1CodeCr", BusinessObjects.Resources.Resources.CRShort + " " + BusinessObjects.Resources.Resources.Analytic1ColCaption)
                    If ParamsAnalyticsCount = 2 Then
                        .Add("Analytic2CodeCr", BusinessObjects.Resources.Resources.CRShort + " " + BusinessObjects.Resources.Resources.Analytic2ColCaption)
                    End If
                End If
            End If
            .Add("CurrCodeCr", Core.Resources.CurrCr)

            ' Only the Summ column gets a fixed footer total. Whether CurrSumm gets one is decided
            ' on each load in BeforeLoadData.
            .Add("Summ", BusinessObjects.Resources.Resources.SumNCC).FooterSum = True
            .Add("CurrSumm", Core.Resources.SumCur)
            .Add("Comment", Core.Resources.Comment)
            .Add("UserName", Core.Resources.UserName)
            ' Posted entries only; the draft layout has no IsSystemGenerated column.
            If Not mDraftEntries Then
                .Add("IsSystemGenerated", Core.Resources.System)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Typed wrapper over the DateBegin parameter, converting its untyped Value on read. The
    ''' properties below follow the same pattern. Some parameters are created only for certain
    ''' layouts (DocState for drafts, partner groups for by-partner, analytics by count), and
    ''' callers in this class guard those properties with the same flags.
    ''' </summary>
    Public Property DateBegin As Date
        Get
            Return Parameters("DateBegin").Value
        End Get
        Set(ByVal value As Date)
            Parameters("DateBegin").Value = value
        End Set
    End Property

    Public Property DateEnd As Date
        Get
            Return Parameters("DateEnd").Value
        End Get
        Set(ByVal value As Date)
            Parameters("DateEnd").Value = value
        End Set
    End Property

    Public Property PartnerGroupDb As String
        Get
            Return Parameters("PartnerGroupDb").Value
        End Get
        Set(ByVal value As String)
            Parameters("PartnerGroupDb").Value = value
        End Set
    End Property

    Public Property PartnerGroupCr As String
        Get
            Return Parameters("PartnerGroupCr").Value
        End Get
        Set(ByVal value As String)
            Parameters("PartnerGroupCr").Value = value
        End Set
    End Property

    ''' <summary>
    ''' A Sign property holds the Boolean between a filter's debit and credit code. The dialog binds
    ''' it to the Condition column of that filter's row.
    ''' </summary>
    Public Property PartnerGroupSign As Boolean
        Get
            Return Parameters("PartnerGroupSign").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("PartnerGroupSign").Value = value
        End Set
    End Property

    Public Property AccountCodeDb As String
        Get
            Return Parameters("AccountCodeDb").Value
        End Get
        Set(ByVal value As String)
            Parameters("AccountCodeDb").Value = value
        End Set
    End Property

    Public Property AccountCodeCr As String
        Get
            Return Parameters("AccountCodeCr").Value
        End Get
        Set(ByVal value As String)
            Parameters("AccountCodeCr").Value = value
        End Set
    End Property

    Public Property AccountCodeSign As Boolean
        Get
            Return Parameters("AccountCodeSign").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("AccountCodeSign").Value = value
        End Set
    End Property

    Public Property PartnerCodeDb As String
        Get
            Return Parameters("PartnerCodeDb").Value
        End Get
        Set(ByVal value As String)
            Parameters("PartnerCodeDb").Value = value
        End Set
    End Property


    Public Property PartnerCodeCr As String
        Get
            Return Parameters("PartnerCodeCr").Value
        End Get
        Set(ByVal value As String)
            Parameters("PartnerCodeCr").Value = value
        End Set
    End Property

    Public Property PartnerCodeSign As Boolean
        Get
            Return Parameters("PartnerCodeSign").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("PartnerCodeSign").Value = value
        End Set
    End Property

    Public Property Analytic1CodeDb As String
        Get
            Return Parameters("Analytic1CodeDb").Value
        End Get
        Set(ByVal value As String)
            Parameters("Analytic1CodeDb").Value = value
        End Set
    End Property

    Public Property Analytic1CodeCr As String
        Get
            Return Parameters("Analytic1CodeCr").Value
        End Get
        Set(ByVal value As String)
            Parameters("Analytic1CodeCr").Value = value
        End Set
    End Property

    Public Property Analytic1CodeSign As Boolean
        Get
            Return Parameters("Analytic1CodeSign").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("Analytic1CodeSign").Value = value
        End Set
    End Property

    Public Property Analytic2CodeDb As String
        Get
            Return Parameters("Analytic2CodeDb").Value
        End Get
        Set(ByVal value As String)
            Parameters("Analytic2CodeDb").Value = value
        End Set
    End Property

    Public Property Analytic2CodeCr As String
        Get
            Return Parameters("Analytic2CodeCr").Value
        End Get
        Set(ByVal value As String)
            Parameters("Analytic2CodeCr").Value = value
        End Set
    End Property

    Public Property Analytic2CodeSign As Boolean
        Get
            Return Parameters("Analytic2CodeSign").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("Analytic2CodeSign").Value = value
        End Set
    End Property

    Public Property CurrCodeDb As String
        Get
            Return Parameters("CurrCodeDb").Value
        End Get
        Set(ByVal value As String)
            Parameters("CurrCodeDb").Value = value
        End Set
    End Property

    Public Property CurrCodeCr As String
        Get
            Return Parameters("CurrCodeCr").Value
        End Get
        Set(ByVal value As String)
            Parameters("CurrCodeCr").Value = value
        End Set
    End Property

    Public Property CurrCodeSign As Boolean
        Get
            Return Parameters("CurrCodeSign").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("CurrCodeSign").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated document type codes as picked in the dialog's multi-select list. An empty or
    ''' whitespace value means no document type filter.
    ''' </summary>
    Public Property DocType As String
        Get
            Return Parameters("DocType").Value
        End Get
        Set(ByVal value As String)
            Parameters("DocType").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Exists only for draft entries. The dialog fills it from the state drop-down code, which
    ''' defaults to DocumentState.Draft.
    ''' </summary>
    Public Property DocState As String
        Get
            Return Parameters("DocState").Value
        End Get
        Set(ByVal value As String)
            Parameters("DocState").Value = value
        End Set
    End Property

    Public Property ShowCurrencies As Boolean
        Get
            Return Parameters("ShowCurrencies").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowCurrencies").Value = value
        End Set
    End Property

    Public Property ShowPartners As Boolean
        Get
            Return Parameters("ShowPartners").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowPartners").Value = value
        End Set
    End Property

    Public Property ShowAnalytics1 As Boolean
        Get
            Return Parameters("ShowAnalytics1").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowAnalytics1").Value = value
        End Set
    End Property

    Public Property ShowAnalytics2 As Boolean
        Get
            Return Parameters("ShowAnalytics2").Value
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowAnalytics2").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Key built from the three flags, giving eight distinct names. For example, by-partner draft
    ''' entries over several databases give DRAFTENTRIESPARTByDatabases. The dialog copies this
    ''' value as its own Name.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            If _isFromDatabasesDataView Then
                If mByPartner Then
                    If mDraftEntries Then
                        Return "DRAFTENTRIESPARTByDatabases"
                    Else
                        Return "ENTRIESPARTByDatabases"
                    End If
                Else
                    If mDraftEntries Then
                        Return "DRAFTENTRIESByDatabases"
                    Else
                        Return "ENTRIESByDatabases"
                    End If
                End If
            Else
                If mByPartner Then
                    If mDraftEntries Then
                        Return "DRAFTENTRIESPART"
                    Else
                        Return "ENTRIESPART"
                    End If
                Else
                    If mDraftEntries Then
                        Return "DRAFTENTRIES"
                    Else
                        Return "ENTRIES"
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Help topic chosen by the same three flags, in the same nesting as Name.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            If _isFromDatabasesDataView Then
                If mByPartner Then
                    If mDraftEntries Then
                        Return "Accounting_Reports_PartnerReports_DraftEntries_By_Databases"
                    Else
                        Return "Accounting_Reports_PartnerReports_Entries_By_Databases"
                    End If
                Else
                    If mDraftEntries Then
                        Return "Accounting_Reports_DraftEntries_By_Databases"
                    Else
                        Return "Accounting_Reports_Entries_By_Databases"
                    End If
                End If
            Else
                If mByPartner Then
                    If mDraftEntries Then
                        Return "Accounting_Reports_PartnerReports_DraftEntries"
                    Else
                        Return "Accounting_Reports_PartnerReports_Entries"
                    End If
                Else
                    If mDraftEntries Then
                        Return "Accounting_Reports_DraftEntries"
                    Else
                        Return "Accounting_Reports_Entries"
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Title made of a base caption followed by the period, with both dates formatted by
    ''' FormatDDMMYY, as in "&lt;caption&gt; &lt;begin&gt; - &lt;end&gt;". Without an extension name
    ''' in the provider schema, the base caption comes from InnerCaption; otherwise the schema's own
    ''' Caption is used.
    ''' </summary>
    Public Overrides Function Caption() As String
        If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
            Return String.Concat(InnerCaption, " ", DateBegin.FormatDDMMYY(), " - ", DateEnd.FormatDDMMYY())
        Else
            Return String.Concat(DataProvider.Schema.Caption, " ", DateBegin.FormatDDMMYY(), " - ", DateEnd.FormatDDMMYY())
        End If
    End Function

    ''' <summary>
    ''' Caption resource chosen only by the layout and draft flags, so the multi-database variant
    ''' shares it. It is also used as the dialog title.
    ''' </summary>
    Private ReadOnly Property InnerCaption() As String
        Get
            If mByPartner Then
                If mDraftEntries Then
                    Return BusinessObjects.Resources.Resources.DraftEntriesJournalPart
                Else
                    Return BusinessObjects.Resources.Resources.OLAPPartEntries
                End If
            Else
                If mDraftEntries Then
                    Return BusinessObjects.Resources.Resources.DraftEntriesJournal
                Else
                    Return BusinessObjects.Resources.Resources.TransactionsJournal
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only the layout flag matters here: draft and multi-database variants share the group of
    ''' their layout.
    ''' </summary>
    Public Overrides ReadOnly Property DataViewGroup() As String
        Get
            If mByPartner Then
                Return "ENTRIESPART"
            Else
                Return "Entries"
            End If
        End Get
    End Property
    ''' <summary>
    ''' With a schema extension name the base class decides. Otherwise mIsLoadWithIndication chooses
    ''' between always showing an indication and never showing one.
    ''' </summary>
    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                If mIsLoadWithIndication Then
                    Return LoadIndication.Allways
                Else
                    Return LoadIndication.None
                End If
            Else
                Return MyBase.LoadingIndication
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property DialogSupported() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Called by the base class to collect parameters. A dialog object is built every time. On a
    ''' first, non-refresh call with mShowIntialDialog False it is never shown and True is returned,
    ''' so the load goes ahead with the values already in Parameters. Refresh calls always show the
    ''' dialog.
    ''' </summary>
    Protected Overrides Function ShowDialog(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean) As Boolean
        Dim Dialog As New TransactionsShowDialog(Me)
        If Not isRefreshMode AndAlso Not mShowIntialDialog Then
            Return True
        Else
            Return Dialog.ShowDialog(useParamValues, isRefreshMode)
        End If
    End Function
    ''' <summary>
    ''' Copies the parameters to the data provider just before loading. Partner codes become cached
    ''' partner IDs for the single-database provider, and the multi-database provider receives the
    ''' raw codes. Document type codes are translated to fType values.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        With DirectCast(DataProvider, TransactionsJournalDataProvider)
            .DateBegin = DateBegin
            .DateEnd = DateEnd
            If mByPartner Then
                ' In the by-partner layout the provider is told ShowPartners False and receives
                ' the partner-group filters instead. BeforeLoadData still shows the partner
                ' columns in this layout.
                .ShowPartners = False
                .PartnerGroupDb = PartnerGroupDb
                .PartnerGroupCr = PartnerGroupCr
                .PartnerGroupSign = PartnerGroupSign
            Else
                .ShowPartners = ShowPartners
                ' Analytic filters are forwarded only up to the configured count, matching the
                ' parameters the constructor created.
                If ParamsAnalyticsCount Then
                    .ShowAnalytics1 = ShowAnalytics1
                    .Analytic1CodeDb = Analytic1CodeDb
                    .Analytic1CodeCr = Analytic1CodeCr
                    .Analytic1CodeSign = Analytic1CodeSign
                    If ParamsAnalyticsCount = 2 Then
                        .ShowAnalytics2 = ShowAnalytics2
                        .Analytic2CodeDb = Analytic2CodeDb
                        .Analytic2CodeCr = Analytic2CodeCr
                        .Analytic2CodeSign = Analytic2CodeSign
                    End If
                End If
            End If
            .AccountCodeDb = AccountCodeDb
            .AccountCodeCr = AccountCodeCr
            .AccountCodeSign = AccountCodeSign


            ' -1 means no partner filter on that side. It is used when the code is empty or when
            ' BOS.Cache.Partners has no partner with that code. For example, an empty
            ' PartnerCodeDb gives PartnerDbID -1, while a code found in the cache gives that
            ' partner's PartID.
            If Not _isFromDatabasesDataView Then
                If String.IsNullOrEmpty(PartnerCodeDb) Then
                    .PartnerDbID = -1
                Else
                    Dim Partner As PartnersCacheRow
                    Partner = BOS.Cache.Partners.GetPartnerByCode(PartnerCodeDb)
                    If Not Partner Is Nothing Then .PartnerDbID = Partner.PartID Else .PartnerDbID = -1
                End If

                If String.IsNullOrEmpty(PartnerCodeCr) Then
                    .PartnerCrID = -1
                Else
                    Dim Partner As PartnersCacheRow
                    Partner = BOS.Cache.Partners.GetPartnerByCode(PartnerCodeCr)
                    If Not Partner Is Nothing Then .PartnerCrID = Partner.PartID Else .PartnerCrID = -1
                End If
            End If

            .PartnerCodeSign = PartnerCodeSign

            .CurrCodeDb = CurrCodeDb
            .CurrCodeCr = CurrCodeCr
            .CurrCodeSign = CurrCodeSign

            ' Rebuilds the selection as fType values. Each selected code is looked up in
            ' mDocumentTypesDataView and its fType is appended after a comma, then Mid(...,2)
            ' drops the leading comma. For two codes mapping to 5 and 7, the text grows from "" to
            ' ",5" to ",5,7", and the provider receives "5,7".
            If String.IsNullOrWhiteSpace(DocType) Then
                .DocType = ""
            Else
                Dim SelectedDocTypesCodesList As String = ""
                Dim DocumentTypessplitString() As String = Split(DocType, ",")
                For c As Integer = 0 To DocumentTypessplitString.Count - 1
                    SelectedDocTypesCodesList = SelectedDocTypesCodesList + "," + CStr(mDocumentTypesDataView.GetRowByValue(DocumentTypessplitString(c)).fType)
                Next
                .DocType = Mid(SelectedDocTypesCodesList, 2)
            End If

            ' DocState is forwarded only for drafts, the only layout where that parameter exists.
            If mDraftEntries Then .DocState = DocState
        End With
        ' The multi-database provider gets the raw partner codes, because the ID lookup above is
        ' skipped when _isFromDatabasesDataView is True.
        If _isFromDatabasesDataView Then
            Dim tdp As TransactionsJournalByDatabasesDataProvider = DirectCast(DataProvider, TransactionsJournalByDatabasesDataProvider)
            tdp.PartnerCrCode = PartnerCodeCr
            tdp.PartnerDbCode = PartnerCodeDb
        End If
    End Sub

    ''' <summary>
    ''' Runs after the base preparation and sets column visibility from the current parameters, so a
    ''' Show flag changed in the dialog takes effect on the next load. Partner group columns appear
    ''' only by partner. Partner code and name appear in that layout or when ShowPartners is on.
    ''' Analytic columns need the plain layout and their flag. Currency columns follow
    ''' ShowCurrencies.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        MyBase.BeforeLoadData(dvp)
        With dvp
            .ColumnVisible("PartGroupDb") = mByPartner
            .ColumnVisible("PartCodeDb") = mByPartner OrElse ShowPartners
            .ColumnVisible("PartNameDb") = mByPartner OrElse ShowPartners
            .ColumnVisible("PartGroupCr") = mByPartner
            .ColumnVisible("PartCodeCr") = mByPartner OrElse ShowPartners
            .ColumnVisible("PartNameCr") = mByPartner OrElse ShowPartners
            .ColumnVisible("Analytic1CodeDb") = Not mByPartner AndAlso ShowAnalytics1
            .ColumnVisible("Analytic1CodeCr") = Not mByPartner AndAlso ShowAnalytics1
            .ColumnVisible("Analytic2CodeDb") = Not mByPartner AndAlso ShowAnalytics2
            .ColumnVisible("Analytic2CodeCr") = Not mByPartner AndAlso ShowAnalytics2
            .ColumnVisible("CurrCodeDb") = ShowCurrencies
            .ColumnVisible("CurrCodeCr") = ShowCurrencies
            .ColumnVisible("CurrSumm") = ShowCurrencies
            ' The CurrSumm total is on only when currencies are shown, a currency code is set, and
            ' one of these holds: one side equals NCC() and the other is a different non-blank
            ' code; one side is blank and the other differs from NCC(); or both sides hold the
            ' same code other than NCC(). With N = NCC(): Db "X", Cr "" gives a total; Db N, Cr ""
            ' gives none; Db "X", Cr "Y" gives none.
            .ColumnFooterSum("CurrSumm") = ShowCurrencies AndAlso
                (Not String.IsNullOrWhiteSpace(CurrCodeDb) OrElse Not String.IsNullOrWhiteSpace(CurrCodeCr)) AndAlso
                ((CurrCodeDb = CType(BOS, Core.BusinessObjectsServerBase).NCC() AndAlso CurrCodeCr <> CType(BOS, Core.BusinessObjectsServerBase).NCC() AndAlso Not String.IsNullOrWhiteSpace(CurrCodeCr)) OrElse
                 (CurrCodeCr = CType(BOS, Core.BusinessObjectsServerBase).NCC() AndAlso CurrCodeDb <> CType(BOS, Core.BusinessObjectsServerBase).NCC() AndAlso Not String.IsNullOrWhiteSpace(CurrCodeDb)) OrElse
                 (String.IsNullOrWhiteSpace(CurrCodeDb) AndAlso CurrCodeCr <> CType(BOS, Core.BusinessObjectsServerBase).NCC()) OrElse
                 (String.IsNullOrWhiteSpace(CurrCodeCr) AndAlso CurrCodeDb <> CType(BOS, Core.BusinessObjectsServerBase).NCC()) OrElse
                 (CurrCodeDb <> CType(BOS, Core.BusinessObjectsServerBase).NCC() AndAlso CurrCodeDb = CurrCodeCr))
            ' The default order (date, then document type, then number) is applied only when the
            ' grid is not already sorted, so a user's own sort survives reloads.
            If Not .IsSorted Then
                .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                .ColumnSortOrder("DocType") = DevExpress.Data.ColumnSortOrder.Ascending
                .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

    ''' <summary>
    ''' Parameter dialog for this view. Its grid holds one FilterGridRow per filter triplet, and
    ''' each filter's row index is fixed by the layout. By partner: 0 group, 1 partner, 2 account, 3
    ''' currency. Plain: 0 account, 1 partner, then analytic 1 and 2 as configured, then currency at
    ''' ParamsAnalyticsCount + 2. Prepare, OnStoreValues, OnLoadValues, validation, the drop-down
    ''' handler and ApplyParams all depend on this mapping.
    ''' </summary>
    Private Class TransactionsShowDialog
        Inherits DataViewParametersDialogWindow
        Private mDataView As TransactionsJournalDataView
        Private DD_AccCode As DropDownControl
        Private DD_CurCode As DropDownControl

        Dim FilterNameCol As DocumentGridColumn
        Dim DebitCol As DocumentGridColumn
        Dim ConditionCol As DocumentGridColumn
        Dim CreditCol As DocumentGridColumn
        ''' <summary>
        ''' Backing list bound to FiltersGrid. Grid edits land directly in these rows, and every
        ''' other dialog method reads the filter values from here.
        ''' </summary>
        Dim FiltersRows As ComponentModel.BindingList(Of FilterGridRow) = New ComponentModel.BindingList(Of FilterGridRow)
        Private WithEvents DD_SubTotalType As DropDownControl
        Private WithEvents CE_ShowByDiffAcc As CheckEditExt

        Private WithEvents DD_PriceListType As MultiSelectDropDownControl


        Private WithEvents FiltersGrid As DocumentGridControl
        ''' <summary>
        ''' Lookup views opened from the Debit and Credit cells. They are created with the dialog
        ''' and reused on every drop-down click.
        ''' </summary>
        Private mCurrenciesDataView As CurrencyDataView = New CurrencyDataView(True)
        ''' <summary>
        ''' Only leaf accounts, of any partner identification type, are offered for the account
        ''' filter.
        ''' </summary>
        Private mChartOfAccounts As ChartOfAccountsListDataView = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All)
        Private mPartGroupsDataView As PartnerGroupDataView = New PartnerGroupDataView("", True)
        Private mPartnersDataView As PartnersDataView = New PartnersDataView(ShowPartnersModeType.CodeCaption, True)
        Private mAnalytic1GroupsDataView As AnalyticGroup1ListDataView = New AnalyticGroup1ListDataView("", ChartOfAccountsNodeType.Leaf, False)
        Private mAnalytic2GroupsDataView As AnalyticGroup2ListDataView = New AnalyticGroup2ListDataView("", ChartOfAccountsNodeType.Leaf, False)
        Public Sub New(ByVal DataView As TransactionsJournalDataView)
            Call MyBase.New(DataView, Nothing)
            mDataView = DataView
        End Sub
        ''' <summary>
        ''' Builds the dialog's controls. With useParamValues the controls start from the view's
        ''' current parameters. Otherwise the dates come from the hosting environment and the other
        ''' fields start empty or False. The filter rows are created here, so the other handlers
        ''' that index FiltersRows must run after Prepare.
        ''' </summary>
        Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
            Dim FilterRow As New FilterGridRow
            Caption = mDataView.InnerCaption
            Name = mDataView.Name
            HelpId = MyBase.HelpId
            Dim Group As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup()
            Dim DateBeginCtrl As DateEditControl
            Dim DateEndCtrl As DateEditControl
            DateBeginCtrl = AddDateControl(Group, "DateBegin", Core.Resources.DatePeriod, False, True)
            DateBeginCtrl.EditValue = If(useParamValues, mDataView.DateBegin, Settings.HostingEnvironment.DateBegin)

            DateEndCtrl = AddDateControl(Group, "DateEnd", "", False, True)
            DateEndCtrl.EditValue = If(useParamValues, mDataView.DateEnd, Settings.HostingEnvironment.DateEnd)

            AddSpecialDateButton(Group, DateBeginCtrl, DateEndCtrl)
            ' The store-values button appears only when the dialog is not opened for a refresh.
            If Not isRefreshMode Then AddStoreValuesButton(Group)
            If mDataView.mByPartner Then
                ' The by-partner layout has four fixed rows. Captions are always set, and values
                ' are copied only when useParamValues is True.
                For i As Integer = 1 To 4
                    FilterRow = New FilterGridRow
                    FiltersRows.Add(FilterRow)
                Next
                FiltersRows(0).FilterName = BusinessObjects.Resources.Resources.PartnerGroup
                FiltersRows(1).FilterName = Core.Resources.Partner
                FiltersRows(2).FilterName = Core.Resources.Account
                FiltersRows(3).FilterName = Core.Resources.Curr
                If useParamValues Then
                    FiltersRows(0).Debit = mDataView.PartnerGroupDb
                    FiltersRows(1).Debit = mDataView.PartnerCodeDb
                    FiltersRows(2).Debit = mDataView.AccountCodeDb
                    FiltersRows(3).Debit = mDataView.CurrCodeDb

                    FiltersRows(0).Condition = mDataView.PartnerGroupSign
                    FiltersRows(1).Condition = mDataView.PartnerCodeSign
                    FiltersRows(2).Condition = mDataView.AccountCodeSign
                    FiltersRows(3).Condition = mDataView.CurrCodeSign

                    FiltersRows(0).Credit = mDataView.PartnerGroupCr
                    FiltersRows(1).Credit = mDataView.PartnerCodeCr
                    FiltersRows(2).Credit = mDataView.AccountCodeCr
                    FiltersRows(3).Credit = mDataView.CurrCodeCr
                End If
            Else
                ' ParamsAnalyticsCount + 3 rows: account, partner, one per analytic, then
                ' currency. With a count of 1 there are four rows and currency sits at index 3.
                For i As Integer = 1 To mDataView.ParamsAnalyticsCount + 3
                    FilterRow = New FilterGridRow
                    FiltersRows.Add(FilterRow)
                Next
                FiltersRows(0).FilterName = Core.Resources.Account
                FiltersRows(1).FilterName = Core.Resources.Partner
                If mDataView.ParamsAnalyticsCount = 0 Then
                    FiltersRows(2).FilterName = Core.Resources.Curr
                ElseIf mDataView.ParamsAnalyticsCount = 1 Then
                    FiltersRows(2).FilterName = BusinessObjects.Resources.Resources.AnalyticGroup1
                    FiltersRows(3).FilterName = Core.Resources.Curr
                ElseIf mDataView.ParamsAnalyticsCount = 2 Then
                    FiltersRows(2).FilterName = BusinessObjects.Resources.Resources.AnalyticGroup1
                    FiltersRows(3).FilterName = BusinessObjects.Resources.Resources.AnalyticGroup2
                    FiltersRows(4).FilterName = Core.Resources.Curr
                End If
                ' Debit, Condition and Credit values go into the same indices as the captions
                ' above, with currency always in the last row.
                If useParamValues Then
                    FiltersRows(0).Debit = mDataView.AccountCodeDb
                    FiltersRows(1).Debit = mDataView.PartnerCodeDb
                    If mDataView.ParamsAnalyticsCount = 0 Then
                        FiltersRows(2).Debit = mDataView.CurrCodeDb
                    ElseIf mDataView.ParamsAnalyticsCount = 1 Then
                        FiltersRows(2).Debit = mDataView.Analytic1CodeDb
                        FiltersRows(3).Debit = mDataView.CurrCodeDb
                    ElseIf mDataView.ParamsAnalyticsCount = 2 Then
                        FiltersRows(2).Debit = mDataView.Analytic1CodeDb
                        FiltersRows(3).Debit = mDataView.Analytic2CodeDb
                        FiltersRows(4).Debit = mDataView.CurrCodeDb
                    End If

                    FiltersRows(0).Condition = mDataView.AccountCodeSign
                    FiltersRows(1).Condition = mDataView.PartnerCodeSign
                    If mDataView.ParamsAnalyticsCount = 0 Then
                        FiltersRows(2).Condition = mDataView.CurrCodeSign
                    ElseIf mDataView.ParamsAnalyticsCount = 1 Then
                        FiltersRows(2).Condition = mDataView.Analytic1CodeSign
                        FiltersRows(3).Condition = mDataView.CurrCodeSign
                    ElseIf mDataView.ParamsAnalyticsCount = 2 Then
                        FiltersRows(2).Condition = mDataView.Analytic1CodeSign
                        FiltersRows(3).Condition = mDataView.Analytic2CodeSign
                        FiltersRows(4).Condition = mDataView.CurrCodeSign
                    End If

                    FiltersRows(0).Credit = mDataView.AccountCodeCr
                    FiltersRows(1).Credit = mDataView.PartnerCodeCr
                    If mDataView.ParamsAnalyticsCount = 0 Then
                        FiltersRows(2).Credit = mDataView.CurrCodeCr
                    ElseIf mDataView.ParamsAnalyticsCount = 1 Then
                        FiltersRows(2).Credit = mDataView.Analytic1CodeCr
                        FiltersRows(3).Credit = mDataView.CurrCodeCr
                    ElseIf mDataView.ParamsAnalyticsCount = 2 Then
                        FiltersRows(2).Credit = mDataView.Analytic1CodeCr
                        FiltersRows(3).Credit = mDataView.Analytic2CodeCr
                        FiltersRows(4).Credit = mDataView.CurrCodeCr
                    End If

                End If
            End If

            Dim FiltersGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Core.Resources.Filter)
            FiltersGrid = AddGridControl(FiltersGroup, "DialogFilters")
            FiltersGrid.Margin = New System.Windows.Thickness(-5)
            With FiltersGrid
                .Width = UI.SizeCalculator.Width(600)
                ' Heights step by 20 per extra filter row: three rows (plain, no analytics) give
                ' 90, four rows give 110, five give 130. The by-partner layout with no analytics
                ' has four rows and so gets 110.
                If mDataView.ParamsAnalyticsCount = 0 Then
                    If mDataView.mByPartner Then
                        .Height = UI.SizeCalculator.Height(110)
                    Else
                        .Height = UI.SizeCalculator.Height(90)
                    End If
                ElseIf mDataView.ParamsAnalyticsCount = 1 Then
                    .Height = UI.SizeCalculator.Height(110)
                ElseIf mDataView.ParamsAnalyticsCount = 2 Then
                    .Height = UI.SizeCalculator.Height(130)
                End If


                ' The row set is fixed by the layout, so adding, deleting and duplicating rows are
                ' all disabled; only cell values change.
                .AllowAdd = False
                .AllowDelete = False
                .AllowDublicate = False
                .ShowButtons = False
                .View.AutoWidth = True
                ' The name column cannot be edited or focused. Users change only Debit, Condition
                ' and Credit, which bind by name to FilterGridRow properties.
                FilterNameCol = .AddStringColumn("FilterName", Core.Resources.Name, 15, True)
                FilterNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
                FilterNameCol.AllowFocus = False
                FilterNameCol.AllowResizing = DevExpress.Utils.DefaultBoolean.False
                FilterNameCol.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                ' Debit and Credit are drop-down columns; their lookups are opened by
                ' FiltersGrid_ClickDropDown.
                DebitCol = .AddDropDownColumn("Debit", Core.Resources.Debit, 12, True)
                DebitCol.AllowResizing = DevExpress.Utils.DefaultBoolean.False
                DebitCol.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                ConditionCol = .AddBooleanColumn("Condition", BusinessObjects.Resources.Resources.AndWord)
                ConditionCol.Width = New DevExpress.Xpf.Grid.GridColumnWidth(45)
                ConditionCol.HorizontalHeaderContentAlignment = System.Windows.HorizontalAlignment.Center
                ConditionCol.AllowResizing = DevExpress.Utils.DefaultBoolean.False
                ConditionCol.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                CreditCol = .AddDropDownColumn("Credit", Core.Resources.Credit, 12, True)
                CreditCol.AllowResizing = DevExpress.Utils.DefaultBoolean.False
                CreditCol.AllowMoving = DevExpress.Utils.DefaultBoolean.False
                .ItemsSource = FiltersRows

            End With

            ' Control named DocTypes. ApplyParams reads its value back into DocType, and
            ' ApplyParametersToDataProvider later splits that text on commas.
            Dim DT As MultiSelectDropDownControl = AddMultiSelectDropDownControl("DocTypes", Core.Resources.DocumentType, mDataView.mDocumentTypesDataView, False, True)
            DT.SelectedString = If(useParamValues, mDataView.DocType, String.Empty)
            If mDataView.mDraftEntries Then
                With AddDropDownControl("DocState", Core.Resources.DocumentState, mDataView.mDocumentStatesTypesDataView, False, False, True, True, -1)
                    ' When parameter values are not used, or DocState is Nothing, the state
                    ' defaults to DocumentState.Draft as text.
                    .Code = If(useParamValues AndAlso mDataView.DocState IsNot Nothing, mDataView.DocState, CStr(DocumentState.Draft))
                End With
            End If
            ' The Show controls use the parameter names, which ApplyParams reads back through
            ' Value.
            With AddBooleanControl("ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies, True)
                .IsChecked = If(useParamValues, mDataView.ShowCurrencies, False)
            End With
            ' The ShowPartners and analytic toggles appear only in the plain layout, and the
            ' analytic ones only up to the configured count. This matches the parameters the
            ' constructor created.
            If Not mDataView.mByPartner Then
                With AddBooleanControl("ShowPartners", Core.Resources.ShowPartners, True)
                    .IsChecked = If(useParamValues, mDataView.ShowPartners, False)
                End With
                If mDataView.ParamsAnalyticsCount Then
                    With AddBooleanControl("ShowAnalytics1", BusinessObjects.Resources.Resources.ShowAnalytics1, True)
                        .IsChecked = If(useParamValues, mDataView.ShowAnalytics1, False)
                    End With

                    If mDataView.ParamsAnalyticsCount = 2 Then
                        With AddBooleanControl("ShowAnalytics2", BusinessObjects.Resources.Resources.ShowAnalytics2, True)
                            .IsChecked = If(useParamValues, mDataView.ShowAnalytics2, False)
                        End With
                    End If

                End If
            End If


        End Sub
        ''' <summary>
        ''' Saves the filter cells to storage under the parameter keys. The partner triplet is at
        ''' row 1 in both layouts, so it is written before the branch. The other rows follow the
        ''' layout mapping.
        ''' </summary>
        Public Overrides Sub OnStoreValues(ByVal storage As Dictionary(Of String, String))
            StoreValue(storage, "PartnerCodeDb", FiltersRows(1).Debit)
            StoreValue(storage, "PartnerCodeCr", FiltersRows(1).Credit)
            StoreValue(storage, "PartnerCodeSign", FiltersRows(1).Condition)

            If mDataView.mByPartner Then
                StoreValue(storage, "PartnerGroupDb", FiltersRows(0).Debit)
                StoreValue(storage, "PartnerGroupCr", FiltersRows(0).Credit)
                StoreValue(storage, "PartnerGroupSign", FiltersRows(0).Condition)
                StoreValue(storage, "AccountCodeDb", FiltersRows(2).Debit)
                StoreValue(storage, "AccountCodeCr", FiltersRows(2).Credit)
                StoreValue(storage, "AccountCodeSign", FiltersRows(2).Condition)
                StoreValue(storage, "CurrCodeDb", FiltersRows(3).Debit)
                StoreValue(storage, "CurrCodeCr", FiltersRows(3).Credit)
                StoreValue(storage, "CurrCodeSign", FiltersRows(3).Condition)
            Else
                StoreValue(storage, "AccountCodeDb", FiltersRows(0).Debit)
                StoreValue(storage, "AccountCodeCr", FiltersRows(0).Credit)
                StoreValue(storage, "AccountCodeSign", FiltersRows(0).Condition)
                If mDataView.ParamsAnalyticsCount Then

                    StoreValue(storage, "Analytic1CodeDb", FiltersRows(2).Debit)
                    StoreValue(storage, "Analytic1CodeCr", FiltersRows(2).Credit)
                    StoreValue(storage, "Analytic1CodeSign", FiltersRows(2).Condition)
                    If mDataView.ParamsAnalyticsCount = 2 Then
                        StoreValue(storage, "Analytic2CodeDb", FiltersRows(3).Debit)
                        StoreValue(storage, "Analytic2CodeCr", FiltersRows(3).Credit)
                        StoreValue(storage, "Analytic2CodeSign", FiltersRows(3).Condition)
                    End If
                End If
                ' Currency row index is the analytics count plus 2: a count of 0 gives row 2 and a
                ' count of 2 gives row 4.
                Dim counter As Short = mDataView.ParamsAnalyticsCount + 2
                StoreValue(storage, "CurrCodeDb", FiltersRows(counter).Debit)
                StoreValue(storage, "CurrCodeCr", FiltersRows(counter).Credit)
                StoreValue(storage, "CurrCodeSign", FiltersRows(counter).Condition)
            End If

        End Sub
        ''' <summary>
        ''' Restores saved filters into the grid rows. A missing key leaves the cell as Prepare set
        ''' it. A Sign counts as True only when the stored text is exactly "1"; any other text gives
        ''' False.
        ''' </summary>
        Public Overrides Sub OnLoadValues(ByVal storage As Dictionary(Of String, String))
            If storage.ContainsKey("PartnerCodeDb") Then FiltersRows(1).Debit = storage("PartnerCodeDb")
            If storage.ContainsKey("PartnerCodeCr") Then FiltersRows(1).Credit = storage("PartnerCodeCr")
            If storage.ContainsKey("PartnerCodeSign") Then FiltersRows(1).Condition = storage("PartnerCodeSign") = "1"
            If mDataView.mByPartner Then
                If storage.ContainsKey("PartnerGroupDb") Then FiltersRows(0).Debit = storage("PartnerGroupDb")
                If storage.ContainsKey("PartnerGroupCr") Then FiltersRows(0).Credit = storage("PartnerGroupCr")
                If storage.ContainsKey("PartnerGroupSign") Then FiltersRows(0).Condition = storage("PartnerGroupSign") = "1"
                If storage.ContainsKey("AccountCodeDb") Then FiltersRows(2).Debit = storage("AccountCodeDb")
                If storage.ContainsKey("AccountCodeCr") Then FiltersRows(2).Credit = storage("AccountCodeCr")
                If storage.ContainsKey("AccountCodeSign") Then FiltersRows(2).Condition = storage("AccountCodeSign") = "1"
                If storage.ContainsKey("CurrCodeDb") Then FiltersRows(3).Debit = storage("CurrCodeDb")
                If storage.ContainsKey("CurrCodeCr") Then FiltersRows(3).Credit = storage("CurrCodeCr")
                If storage.ContainsKey("CurrCodeSign") Then FiltersRows(3).Condition = storage("CurrCodeSign") = "1"
            Else
                If storage.ContainsKey("AccountCodeDb") Then FiltersRows(0).Debit = storage("AccountCodeDb")
                If storage.ContainsKey("AccountCodeCr") Then FiltersRows(0).Credit = storage("AccountCodeCr")
                If storage.ContainsKey("AccountCodeSign") Then FiltersRows(0).Condition = storage("AccountCodeSign") = "1"
                If mDataView.ParamsAnalyticsCount Then
                    If storage.ContainsKey("Analytic1CodeDb") Then FiltersRows(2).Debit = storage("Analytic1CodeDb")
                    If storage.ContainsKey("Analytic1CodeCr") Then FiltersRows(2).Credit = storage("Analytic1CodeCr")
                    If storage.ContainsKey("Analytic1CodeSign") Then FiltersRows(2).Condition = storage("Analytic1CodeSign") = "1"
                    If mDataView.ParamsAnalyticsCount = 2 Then
                        If storage.ContainsKey("Analytic2CodeDb") Then FiltersRows(3).Debit = storage("Analytic2CodeDb")
                        If storage.ContainsKey("Analytic2CodeCr") Then FiltersRows(3).Credit = storage("Analytic2CodeCr")
                        If storage.ContainsKey("Analytic2CodeSign") Then FiltersRows(3).Condition = storage("Analytic2CodeSign") = "1"
                    End If
                End If
                Dim counter As Short = mDataView.ParamsAnalyticsCount + 2
                If storage.ContainsKey("CurrCodeDb") Then FiltersRows(counter).Debit = storage("CurrCodeDb")
                If storage.ContainsKey("CurrCodeCr") Then FiltersRows(counter).Credit = storage("CurrCodeCr")
                If storage.ContainsKey("CurrCodeSign") Then FiltersRows(counter).Condition = storage("CurrCodeSign") = "1"

            End If

            ' Refreshes the grid so it shows the values written straight into its bound rows.
            FiltersGrid.Grid.RefreshData()


        End Sub

        ''' <summary>
        ''' Runs when the dialog validates. It checks the date period, then rejects a currency
        ''' filter whose debit and credit codes are both set, both differ from NCC(), differ from
        ''' each other, and have Condition on. The ASException message BothCurrAreNotNCC receives
        ''' both codes. With N = NCC(): Db "X", Cr "Y", Condition True throws; Condition False, or
        ''' Cr N, passes.
        ''' </summary>
        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
            With dialog
                UI.Settings.ValidateWrongPeriod(.Value("DateBegin"), .Value("DateEnd"), True)
                Dim dbCurrCode As String
                Dim UnderCrCurrCode As String
                Dim dbCurrAndCond As Boolean
                If mDataView.mByPartner Then
                    dbCurrCode = FiltersRows(3).Debit
                    UnderCrCurrCode = FiltersRows(3).Credit
                    dbCurrAndCond = FiltersRows(3).Condition
                Else
                    Dim counter As Short = mDataView.ParamsAnalyticsCount + 2
                    dbCurrCode = FiltersRows(counter).Debit
                    UnderCrCurrCode = FiltersRows(counter).Credit
                    dbCurrAndCond = FiltersRows(counter).Condition
                End If
                If Not String.IsNullOrWhiteSpace(dbCurrCode) AndAlso Not String.IsNullOrWhiteSpace(UnderCrCurrCode) _
                    AndAlso dbCurrCode <> CType(BOS, QuataVik.Core.BusinessObjectsServerBase).NCC() AndAlso UnderCrCurrCode <> CType(BOS, QuataVik.Core.BusinessObjectsServerBase).NCC() AndAlso dbCurrCode <> UnderCrCurrCode Then
                    If dbCurrAndCond Then
                        Throw New ASException(String.Format(BusinessObjects.Resources.Resources.BothCurrAreNotNCC, dbCurrCode, UnderCrCurrCode))
                    End If
                End If
            End With
        End Sub
        ''' <summary>
        ''' Opens a lookup for a Debit or Credit cell, chosen by row index through the layout
        ''' mapping. In the plain layout rows 2 and 3 depend on the analytics count: with a count of
        ''' 1 row 3 is currency, with 2 it is analytic 2. A confirmed choice's ValueMember becomes
        ''' e.newValue for the cell. Errors go to UI.Settings.ErrorHandler instead of propagating.
        ''' </summary>
        Private Sub FiltersGrid_ClickDropDown(ByVal sender As Object, ByVal e As DocumentGridClickDropDownEventArgs) Handles FiltersGrid.ClickDropDown
            Try
                Dim SelectedRow As FilterGridRow = FiltersGrid.Grid.GetRow(e.rowHandle)
                If e.column Is DebitCol Or e.column Is CreditCol Then
                    If SelectedRow IsNot Nothing Then
                        Dim idv As IDataView = Nothing
                        If mDataView.mByPartner Then
                            Select Case e.rowHandle
                                Case 0 : idv = mPartGroupsDataView
                                Case 1 : idv = mPartnersDataView
                                Case 2 : idv = mChartOfAccounts
                                Case 3 : idv = mCurrenciesDataView
                                Case Else
                                    idv = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All)
                            End Select
                        Else

                            Select Case e.rowHandle
                                Case 0 : idv = mChartOfAccounts
                                Case 1 : idv = mPartnersDataView
                                Case 2 : If mDataView.ParamsAnalyticsCount = 0 Then idv = mCurrenciesDataView Else idv = mAnalytic1GroupsDataView
                                ' With a count of 0, neither branch of this single-line If applies
                                ' and idv stays Nothing, so no browser opens; that layout has only
                                ' rows 0 to 2.
                                Case 3 : If mDataView.ParamsAnalyticsCount = 1 Then idv = mCurrenciesDataView Else If mDataView.ParamsAnalyticsCount = 2 Then idv = mAnalytic2GroupsDataView
                                Case 4 : idv = mCurrenciesDataView
                                Case Else
                                    idv = New ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.All, ChartOfAccountsPartnerIdentType.All)
                            End Select
                        End If

                        If idv IsNot Nothing Then
                            ' The browser starts at the cell's current value and opens at the
                            ' owner and position supplied by the event.
                            Dim Browser As New ModalBrowser(idv, False)
                            Browser.LookUpValue = e.value
                            Browser.Owner = e.Owner
                            Browser.Left = e.Left
                            Browser.Top = e.Top

                            If Browser.Show Then
                                e.newValue = idv.ValueMember(Browser.SelectedRowIndex)
                            End If
                        End If

                    End If
                End If
                FiltersGrid.Grid.RefreshData()
            Catch ex As Exception
                UI.Settings.ErrorHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Copies the dialog's results back into the view's parameters after the base class applies
        ''' its own. Dates, document type and state, and the Show flags come from named controls
        ''' through Value. The filter triplets come from FiltersRows using the layout mapping.
        ''' ApplyParametersToDataProvider later reads these parameters.
        ''' </summary>
        Public Overrides Sub ApplyParams(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
            MyBase.ApplyParams(useParamValues, isRefreshMode)

            With mDataView
                .DateBegin = MyBase.Value("DateBegin")
                .DateEnd = MyBase.Value("DateEnd")
                .PartnerCodeDb = FiltersRows(1).Debit
                .PartnerCodeCr = FiltersRows(1).Credit
                .PartnerCodeSign = FiltersRows(1).Condition

                If .mByPartner Then
                    .PartnerGroupDb = FiltersRows(0).Debit
                    .PartnerGroupCr = FiltersRows(0).Credit
                    .PartnerGroupSign = FiltersRows(0).Condition
                    .AccountCodeDb = FiltersRows(2).Debit
                    .AccountCodeCr = FiltersRows(2).Credit
                    .AccountCodeSign = FiltersRows(2).Condition
                    .CurrCodeDb = FiltersRows(3).Debit
                    .CurrCodeCr = FiltersRows(3).Credit
                    .CurrCodeSign = FiltersRows(3).Condition
                Else
                    .AccountCodeDb = FiltersRows(0).Debit
                    .AccountCodeCr = FiltersRows(0).Credit
                    .AccountCodeSign = FiltersRows(0).Condition
                    If mDataView.ParamsAnalyticsCount Then
                        .Analytic1CodeDb = FiltersRows(2).Debit
                        .Analytic1CodeCr = FiltersRows(2).Credit
                        .Analytic1CodeSign = FiltersRows(2).Condition
                        If .ParamsAnalyticsCount = 2 Then
                            .Analytic2CodeDb = FiltersRows(3).Debit
                            .Analytic2CodeCr = FiltersRows(3).Credit
                            .Analytic2CodeSign = FiltersRows(3).Condition
                        End If
                    End If
                    Dim counter As Short = .ParamsAnalyticsCount + 2
                    .CurrCodeDb = FiltersRows(counter).Debit
                    .CurrCodeCr = FiltersRows(counter).Credit
                    .CurrCodeSign = FiltersRows(counter).Condition
                End If
                .DocType = MyBase.Value("DocTypes")

                If .mDraftEntries Then .DocState = MyBase.Value("DocState")
                .ShowCurrencies = MyBase.Value("ShowCurrencies")
                If Not .mByPartner Then
                    .ShowPartners = MyBase.Value("ShowPartners")
                    If .ParamsAnalyticsCount Then
                        .ShowAnalytics1 = MyBase.Value("ShowAnalytics1")
                        If .ParamsAnalyticsCount = 2 Then
                            .ShowAnalytics2 = MyBase.Value("ShowAnalytics2")
                        End If
                    End If
                End If
            End With
        End Sub
    End Class


#Region "Overrides"

    ''' <summary>
    ''' Number of analytic filters and columns this instance handles, 0 to 2 in the branches shown.
    ''' It comes from BOS.Params unless the multi-database variant forces 2, and it does not change
    ''' after construction.
    ''' </summary>
    Private ParamsAnalyticsCount As Integer
    ''' <summary>
    ''' True when the constructor received a database list. It selects the multi-database provider,
    ''' names, help topics and DatabaseName column, and turns off document actions.
    ''' </summary>
    Private _isFromDatabasesDataView As Boolean

    ''' <summary>
    ''' Document actions are unavailable for rows read from several databases. Edit, copy and delete
    ''' also need AllowOperation.
    ''' </summary>
    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return Not _isFromDatabasesDataView
        End Get
    End Property
    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return AllowOperation AndAlso Not _isFromDatabasesDataView
        End Get
    End Property
    Public Overrides ReadOnly Property AllowCreateCopy As Boolean
        Get
            Return AllowOperation AndAlso Not _isFromDatabasesDataView
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return AllowOperation AndAlso Not _isFromDatabasesDataView
        End Get
    End Property
    Public Overrides ReadOnly Property AllowPreview As Boolean
        Get
            Return Not _isFromDatabasesDataView
        End Get
    End Property
    Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
        Get
            Return Not _isFromDatabasesDataView
        End Get
    End Property
    ''' <summary>
    ''' Edit, View and CreateCopy all delegate to ShowDoc, differing only in the read-only and copy
    ''' flags.
    ''' </summary>
    Public Overrides Sub Edit()
        ShowDoc()
    End Sub

    Public Overrides Sub View()
        ShowDoc(True)
    End Sub

    Public Overrides Sub CreateCopy()
        ShowDoc(False, True)
    End Sub
    ''' <summary>
    ''' Opens the source document of the focused row, identified by row.Base and row.fDocType. It
    ''' opens read-only for View and as a copy for CreateCopy, and passes the panel Id to the
    ''' document window. It does nothing when there is no panel or no focused row.
    ''' </summary>
    Private Sub ShowDoc(Optional IsReadOnly As Boolean = False, Optional ByVal forCreateCopy As Boolean =
        False)

        If CurrentViewPanel Is Nothing Then Exit Sub

        With CurrentViewPanel
            If IsNothing(.FocusedRow) Then Exit Sub
            Dim row As TransactionsJournalRow = .FocusedRow()
            If row Is Nothing Then Exit Sub
            Call modDocumentWindow.ShowDocument(row.Base, row.fDocType, IsReadOnly, forCreateCopy,
                                                .Id)
        End With
    End Sub
    ''' <summary>
    ''' Removes the entries of the focused row's document, raising BaseDocNotExist if the document
    ''' cannot be loaded. Documents whose type cannot be stored without entries, and which are
    ''' neither draft nor deleted, are deleted whole after a Yes. All others show a read-only
    ''' entries dialog and, on confirmation, are stored again with their entries deleted. Both paths
    ''' then update the panel for that document id.
    ''' </summary>
    Public Overrides Sub Delete()
        If CurrentViewPanel Is Nothing Then Exit Sub
        With CurrentViewPanel
            If IsNothing(.FocusedRow) Then Exit Sub
            Dim row As TransactionsJournalRow = .FocusedRow()
            If row Is Nothing Then Exit Sub
            Dim id As Guid = row.Base
            Dim DocType As DocumentType = row.fDocType
            Dim CurrentDocument As Document

            CurrentDocument = BOS.CS.LoadDocument(DocType, id, False)
            If CurrentDocument IsNot Nothing Then
                If BOS.CS.IsDocumentCannotStoreWithEmptyEntriesList(DocType) AndAlso Not CurrentDocument.IsDraftOrDeleted Then
                    If MessageBox.Show(BusinessObjects.Resources.Resources.ConvEntriesAndDocDelete,
                    CommonConst.ProgramName,
                    System.Windows.MessageBoxButton.YesNo,
                    System.Windows.MessageBoxImage.Question,
                    System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                        ' The deletion runs between BOS.BeginTrans and BOS.CommitTrans, and the
                        ' panel updates only after the commit.
                        BOS.BeginTrans()
                        CurrentDocument.Delete()
                        BOS.CommitTrans()
                        .Update(id, True)
                    End If

                Else
                    If MessageBox.Show(BusinessObjects.Resources.Resources.EntriesFromDocsDelete, CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                        ' The dialog caption is the decoded document followed by its state
                        ' (deleted, draft or processed) and the delete-transactions text.
                        Dim IsDeleted = CurrentDocument.IsDeleted
                        Dim MyDialog As New EntriesDialogWindow

                        Dim d As EntriesDialogWindow = MyDialog
                        With d
                            .Caption = CurrentDocument.Decode(True) &
                        " (" & If(IsDeleted, Core.Resources.DeletedState, If(CurrentDocument.IsDraft, Core.Resources.Draft, Core.Resources.Processed)) & " " & BusinessObjects.Resources.Resources.DeleteTransactions & ")"
                            .Mode = DialogWindowMode.DeleteMode
                            Dim DateEdit As DateEditControl = .AddDateControl("DocDate", Core.Resources.DateWord, False, False, False)
                            DateEdit.IsReadOnly = True
                            DateEdit.EditValue = CurrentDocument.DocDate
                            Dim CodeAndNameEdit As TextEditExt = .AddStringControl("DocNum", Core.Resources.DocNumber, CommonConst.gLenDocNum, False, False)
                            CodeAndNameEdit.IsReadOnly = True
                            CodeAndNameEdit.EditValue = CurrentDocument.DocNum
                            Dim EC As EntriesControl = .AddEntriesControl(Nothing, "Entries", System.Windows.HorizontalAlignment.Stretch, System.Windows.VerticalAlignment.Stretch)
                            EC.IsReadOnly = True
                            EC.AllowPattern = False
                            EC.AllowMagic = False
                            ' The dialog lists entries built with Clone from the document's stored
                            ' entries. The control is read-only, with patterns and magic turned
                            ' off.
                            Dim EntriesListToShow As New List(Of EntriesRow)
                            For Each Entry As EntriesRow In CurrentDocument.GetStoredEntriesList
                                EntriesListToShow.Add(Entry.Clone(CurrentDocument))
                            Next
                            EC.EntriesRows = EntriesListToShow
                        End With
                        If MyDialog.ShowDialog Then
                            BOS.BeginTrans()
                            ' The document is reloaded inside the transaction before Store runs
                            ' with DeleteEntries set and MakeDraft taken from IsDraftOrDeleted.
                            ' IsDeleted is read again from the reloaded copy, and if it is set,
                            ' Delete runs after Store.
                            CurrentDocument = BOS.CS.LoadDocument(DocType, id)
                            With CurrentDocument
                                IsDeleted = .IsDeleted
                                .Store(New Core.StoreRequest() With {.StoreMode = Core.StoreMode.WithRegenerateSystemEntriesOrDeleteEntries, .MakeDraft = CurrentDocument.IsDraftOrDeleted, .DeleteEntries = True, .IsDataChanged = False})
                                If IsDeleted Then .Delete()
                            End With

                            BOS.CommitTrans()
                            .Update(id, True)
                        End If
                    End If
                End If
            Else
                Throw New Core.ASException(Core.Resources.BaseDocNotExist)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns the first item of the preview template for the row's document. A RowHandle of -1
    ''' means the focused row. With no panel or no row, the function exits and returns Nothing.
    ''' </summary>
    Public Overrides Function Preview(Optional ByVal RowHandle As Integer = -1, Optional ByVal Template As PrintTemplate = Nothing) As Object
        If CurrentViewPanel Is Nothing Then Exit Function
        Dim row As TransactionsJournalRow
        If RowHandle = -1 Then
            row = CurrentViewPanel.FocusedRow
        Else
            row = CurrentViewPanel.Row(RowHandle)
        End If

        If row Is Nothing Then Exit Function

        Return modDocumentWindow.GetDocumentPreviewTemplate(row.Base).Item1


    End Function

    ''' <summary>
    ''' Opens the change log of the focused row's document, keyed by row.Base.
    ''' </summary>
    Public Overrides Sub DocumentHistory()
        If CurrentViewPanel IsNot Nothing Then
            Dim Row As TransactionsJournalRow = CurrentViewPanel.FocusedRow
            If Row IsNot Nothing Then
                Dim Dv As New DocumentLogDataView(Row.Base)
                Dv.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the account-correspondence check to the context menu only in the single-database case
    ''' and only when a row is focused.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If CurrentViewPanel IsNot Nothing AndAlso Not _isFromDatabasesDataView Then
            With CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    .AddContextFunction("ContextFunctions", "SyntAccountsCorrsChecker", BusinessObjects.Resources.Resources.AccCorrsCheck, AddressOf myFuncSyntAccountsCorrsChecker)
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Collects debit and credit account pairs, with each row's Op and document id, and runs
    ''' SyntAccountsCorrsChecker on them. With zero or one selected row it uses that row, or the
    ''' focused row if none is selected; with more it uses every selected row. A failed Validate
    ''' opens a report of the invalid pairs with this view's period and Show flags; otherwise a
    ''' message confirms success.
    ''' </summary>
    Private Sub myFuncSyntAccountsCorrsChecker()
        If CurrentViewPanel Is Nothing Then Exit Sub
        Dim InValidAccCorrsList As New List(Of SyntAccountsCorrsChecker.InValidAccCorrsPairs)()
        If CurrentViewPanel IsNot Nothing Then
            Dim Selection = CurrentViewPanel.GetSelectedCount()
            If Selection <= 1 Then
                Dim row As TransactionsJournalRow
                If Selection = 1 Then
                    row = CurrentViewPanel.GetSelectedRows(Of TransactionsJournalRow)()(0)
                Else
                    row = CurrentViewPanel.FocusedRow
                End If
                If row IsNot Nothing Then
                    Dim T As SyntAccountsCorrsChecker.InValidAccCorrsPairs
                    T = New SyntAccountsCorrsChecker.InValidAccCorrsPairs()
                    T.SyntAccountDb = row.AccountCodeDb
                    T.SyntAccountCr = row.AccountCodeCr
                    T.Op = row.Op
                    T.BaseDocISN = row.Base
                    InValidAccCorrsList.Add(T)
                End If
            Else
                Dim Selected As List(Of TransactionsJournalRow) = CurrentViewPanel.GetSelectedRows(Of TransactionsJournalRow)()
                Dim T As SyntAccountsCorrsChecker.InValidAccCorrsPairs
                For Each row As TransactionsJournalRow In Selected
                    T = New SyntAccountsCorrsChecker.InValidAccCorrsPairs()
                    T.SyntAccountDb = row.AccountCodeDb
                    T.SyntAccountCr = row.AccountCodeCr
                    T.Op = row.Op
                    T.BaseDocISN = row.Base
                    InValidAccCorrsList.Add(T)
                Next
            End If
        End If
        Dim MyObj As New SyntAccountsCorrsChecker(BOS)
        For Each P As SyntAccountsCorrsChecker.InValidAccCorrsPairs In InValidAccCorrsList
            MyObj.Add(P.SyntAccountDb, P.SyntAccountCr, "", "", P.Op, P.BaseDocISN)
        Next
        If Not MyObj.Validate Then
            Dim MyDV As InValidAccCorrsReportViewer
            If mByPartner Then
                ' The by-partner report gets no ShowPartners argument, since that layout has no
                ' such parameter.
                MyDV = New InValidAccCorrsReportViewer(MyObj.InValidAccCorrsPairsList, mByPartner, mDraftEntries, DateBegin, DateEnd, ShowCurrencies)
            Else
                MyDV = New InValidAccCorrsReportViewer(MyObj.InValidAccCorrsPairsList, mByPartner, mDraftEntries, DateBegin, DateEnd, ShowCurrencies, ShowPartners)
            End If
            ' Operations in the report are allowed only if the user has access to the AccCorrs
            ' command of the accountant subsystem.
            MyDV.AllowOperation = BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AccCorrs, False)
            MyDV.Show()
        Else
            MessageBox.Show(BusinessObjects.Resources.Resources.AccCorrsCheckSuccessful, CommonConst.ProgramName, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
        End If
    End Sub

#End Region
End Class

End Namespace

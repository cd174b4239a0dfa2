' Presents a journal of payment orders filtered by a date period and an optional partner code,
' which a parameter dialog sets and ApplyParametersToDataProvider passes to the data provider.
' Add, edit, view, copy, delete, preview and history act on the focused row's ISN through the
' shared document helpers. Bank export loads PayOrd documents from the focused or selected rows,
' validates them and sends them through ExporterGE one at a time or in account-and-currency
' batches, each in its own BOS transaction. XML exports serialize the same documents into
' batch-import files. Most actions stop quietly when Main.CurrentViewPanel or its focused row is
' Nothing.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.TypeUtility
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Reports
Imports System.ComponentModel
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid

Namespace Reports

    ''' <summary>
    ''' Grid view over PayOrdJournalRow records. The base DataView drives the dialog, parameter
    ''' application and loading through the overrides below. The parameter names used in
    ''' AddParameter, the dialog controls and the property accessors must therefore stay identical.
    ''' </summary>
    Public Class PayOrdJournalDataView
        Inherits DataView(Of PayOrdJournalRow, BusinessObjectsServer)

#Region "Declars"
        ''' <summary>
        ''' Passed to the parameter dialog as its owner. It stays Nothing unless a caller sets
        ''' DialogOwnerWindow before the dialog is shown.
        ''' </summary>
        Private mDialogOwnerWindow AS System.Windows.Window = Nothing
#End Region

        ''' <summary>
        ''' The provider is assigned first, so the parameters and columns added next describe the
        ''' data it returns. Column keys are expected to match PayOrdJournalRow property names.
        ''' </summary>
        Public Sub New()
            DataProvider = Main.BOS.Data().GetPayOrdJournalDataProvider()

            ' Both dates start from the hosting environment's current period and display with a
            ' two-digit year. The begin-before-end check happens only in the dialog validation,
            ' not here.
            AddParameter("DateBegin", QuataVik.Core.Resources.DatePeriodBegin, Settings.HostingEnvironment().DateBegin, "dd/MM/yy", True, Nothing)
            AddParameter("DateEnd", QuataVik.Core.Resources.DatePeriodEnd, Settings.HostingEnvironment().DateEnd, "dd/MM/yy", True, Nothing)
            ' An empty partner code means no partner filter. ApplyParametersToDataProvider turns
            ' it into PartnerID -1.
            AddParameter("PartnerCode", QuataVik.Core.Resources.Partner, "", "", True, Nothing)

            With Columns
                .Add("Date", QuataVik.Core.Resources.DateWord)
                .Add("DocNum", QuataVik.Core.Resources.DocNumber)
                .Add("CurrCode", QuataVik.Core.Resources.CurrShort)
                .Add("Summ", QuataVik.Core.Resources.Summa)
                .Add("ExportedToBank", QuataVik.Core.Resources.Exported)
                .Add("PayerAcc", QuataVik.Core.Resources.Debit)
                .Add("ReceiverAcc", QuataVik.Core.Resources.Credit)
                .Add("Receiver", QuataVik.Core.Resources.ReceiverName)
                .Add("PaymentAim", QuataVik.Core.Resources.PaymentAim)
                .Add("PartCode", QuataVik.Core.Resources.Partner)
                ' The tax code column is added only if the BOS parameter is on when the view is
                ' constructed. Changing the parameter later does not add or remove it on an
                ' existing view.
                If Main.BOS.Params().ShowPartnerTaxCode Then
                    .Add("PartTaxCode", QuataVik.Core.Resources.OptionsTaxCode)
                End If
                .Add("DocState", QuataVik.Core.Resources.State)
                ' EntryExists is rendered as an image through the converter rather than as text,
                ' which is why its format is set to "Image" right after it is added.
                Dim col As DataViewColumn = .Add("EntryExists", Accountant.BusinessObjects.Resources.Resources.Entry)
                col.Converter = New Accountant.WPFClient.Converters.EntriesExistToImage()
                col.Format = "Image"
                .Add("UserName", QuataVik.Core.Resources.UserName)
                ' Unlike the date-only columns, the change time is shown with the 24-hour time
                ' down to seconds.
                .Add("ChangeDate", QuataVik.Core.Resources.LastChange).Format = "dd/MM/yy H:mm:ss"
            End With
        End Sub

#Region "Parameters"
        ''' <summary>
        ''' Typed wrappers over the named parameter values. CDate throws if the stored value cannot
        ''' be converted, so anything that writes "DateBegin" or "DateEnd" must store a date.
        ''' </summary>
        Public Property DateBegin As Date
            Get
                Return CDate(Parameters("DateBegin").Value)
            End Get
            Set(value As Date)
                Parameters("DateBegin").Value = value
            End Set
        End Property

        Public Property DateEnd As Date
            Get
                Return CDate(Parameters("DateEnd").Value)
            End Get
            Set(value As Date)
                Parameters("DateEnd").Value = value
            End Set
        End Property

        ''' <summary>
        ''' A blank or whitespace value here is treated as no partner filter by
        ''' ApplyParametersToDataProvider.
        ''' </summary>
        Public Property PartnerCode() As String
            Get
                Return CStr(Parameters("PartnerCode").Value)
            End Get
            Set(value As String)
                Parameters("PartnerCode").Value = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Lets the caller choose the owner window of the parameter dialog built in ShowDialog.
        ''' </summary>
        Public Property DialogOwnerWindow() As System.Windows.Window
            Get
                Return mDialogOwnerWindow
            End Get
            Set(ByVal value As System.Windows.Window)
                mDialogOwnerWindow = value
            End Set
        End Property
#Region "Overridable"
        Public Overrides ReadOnly Property Name As String
            Get
                Return "PayOrdJournal"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Bank_Journals_PaymentOrders"
            End Get
        End Property

        ''' <summary>
        ''' Built from the current parameters on every call, so after the dialog changes the dates
        ''' the caption shows the new period.
        ''' </summary>
        Public Overrides Function Caption() As String
            Return QuataVik.Core.Resources.PaymentOrders &
                " " & DateBegin.FormatDDMMYY() & " - " & DateEnd.FormatDDMMYY()
        End Function

        ''' <summary>
        ''' Asks the base view to show the loading indication for every load.
        ''' </summary>
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Export and all editing operations share the single AllowOperation flag. Clearing it
        ''' disables them together, while view, preview and history stay available.
        ''' </summary>
        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Export data comes from the document window helper using the row's ISN alone, so it
        ''' reflects the stored document rather than the values shown in the grid row.
        ''' </summary>
        Public Overrides Function PrepareToExport(Row As PayOrdJournalRow) As ExchangeBase()
            Return modDocumentWindow.PrepareDocumentToExport(Row.ISN)
        End Function

        ''' <summary>
        ''' Builds a fresh parameter dialog on each call. UseParamValues chooses between the view's
        ''' current parameters and the hosting environment defaults, and IsRefreshMode hides the
        ''' store-values button. Returns True only when the user confirms, after the new values have
        ''' been copied back into the parameters.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim Dlg AS New DialogWindow(mDialogOwnerWindow)
            Dlg.Caption = QuataVik.Core.Resources.PaymentOrders
            Dlg.Name = Me.Name
            Dlg.HelpId = Me.HelpID

            Dim group As DevExpress.Xpf.LayoutControl.LayoutGroup = Dlg.AddHorizontalLayoutGroup(Nothing)
            If Not IsRefreshMode Then
                Dlg.AddStoreValuesButton(group)
            End If
            Dim dc AS DateEditControl = Dlg.AddDateControl(group, "DateBegin", QuataVik.Core.Resources.DatePeriod, False, True, True)
            ' With UseParamValues False, the dialog reopens on the environment's period even if
            ' the view was last loaded for a different one.
            dc.EditValue = If(UseParamValues, Me.DateBegin, Settings.HostingEnvironment().DateBegin)
            Dim dc1 AS DateEditControl = Dlg.AddDateControl(group, "DateEnd", "", False, True, True)
            dc1.EditValue = If(UseParamValues, Me.DateEnd, Settings.HostingEnvironment().DateEnd)
            Dlg.AddSpecialDateButton(group, dc, dc1)

            ' The partner picker holds a partner code, not an ID. The code is resolved to an ID
            ' only when the parameters are applied to the provider.
            Dim CdCntrl AS DropDownControl =
                Dlg.AddDropDownControl("PartnerCode", QuataVik.Core.Resources.Partner,
                                       New Accountant.WPFClient.Directories.PartnersDataView(Accountant.WPFClient.Directories.ShowPartnersModeType.CodeCaption, True),
                                       False, False, True, True, -1)
            ' A dialog opened without parameter values starts with no partner filter.
            CdCntrl.Code = If(UseParamValues, Me.PartnerCode, String.Empty)

            AddHandler Dlg.WindowValidation, AddressOf ParametersDialogValidation

            ' Values are read back using the same keys the controls were added with, so these keys
            ' must match the AddDateControl and AddDropDownControl calls above.
            If Dlg.ShowDialog() Then
                DateBegin = Dlg.Value("DateBegin")
                DateEnd = Dlg.Value("DateEnd")
                PartnerCode = Dlg.Value("PartnerCode")

                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Checks the period using the values currently in the dialog, not the view's parameters.
        ''' The properties are only updated after the dialog returns True.
        ''' </summary>
        Private Sub ParametersDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Settings.ValidateWrongPeriod(CDate(dialog.Value("DateBegin")), CDate(dialog.Value("DateEnd")))
        End Sub

        ''' <summary>
        ''' Copies the parameters into the typed provider before loading. The cast assumes the
        ''' provider assigned in the constructor is still a PayOrdJournalDataProvider.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, PayOrdJournalDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                ' PartnerID -1 is the no-filter value, and both a blank code and a code unknown to
                ' the partner cache map to it. For example, code "P01" found with PartID 42
                ' filters by 42, while an unknown code "ZZZ" loads every partner rather than none.
                If String.IsNullOrWhiteSpace(PartnerCode) Then
                    .PartnerID = -1
                Else
                    Dim part As QuataVik.Accountant.BusinessObjects.Directories.PartnersCacheRow = Main.BOS.Cache.Partners().GetPartnerByCode(PartnerCode)
                    If part IsNot Nothing Then
                        .PartnerID = part.PartID
                    Else
                        .PartnerID = -1
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Applies the default ordering, Date then DocNum ascending, only when the panel has no
        ''' sort yet, so a sort the user chose is kept across reloads.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' Adding, editing, copying and deleting are all gated by AllowOperation, while viewing,
        ''' preview and document history always return True.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowCreateCopy As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        Public Overrides ReadOnly Property AllowPreview As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
            Get
                Return True
            End Get
        End Property

        'Add
        Public Overrides Sub Add()
            ' A new document is opened with Guid.Empty instead of an existing ISN. The current
            ' panel id is passed along with it, or -1 when there is no current panel.
            modDocumentWindow.ShowDocument(Guid.Empty, DocumentType.PayOrdDoc, False, False, If(Main.CurrentViewPanel Is Nothing, -1, Main.CurrentViewPanel.Id))
        End Sub

        'Edit
        Public Overrides Sub Edit()
            ShowDoc(False, False)
        End Sub

        'View
        Public Overrides Sub View()
            ShowDoc(True, False)
        End Sub
        'CreateCopy
        Public Overrides Sub CreateCopy()
            ShowDoc(False, True)
        End Sub

        ''' <summary>
        ''' Shared by Edit, View and CreateCopy, which differ only in the two flags. It does nothing
        ''' when there is no current panel or no focused row.
        ''' </summary>
        Private Sub ShowDoc(Optional IsReadOnly As Boolean = False, Optional forCreateCopy As Boolean = False)
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            With Main.CurrentViewPanel
                If IsNothing(.FocusedRow) Then Exit Sub

                ' Opens the focused row's document by its ISN, passing the read-only and copy
                ' flags together with the panel id.
                modDocumentWindow.ShowDocument(CType(.FocusedRow(), PayOrdJournalRow).ISN, DocumentType.PayOrdDoc, IsReadOnly, forCreateCopy, .Id)
            End With
        End Sub

        'Delete
        Public Overrides Sub Delete()
            ' Deletion also needs a current panel and a focused row; otherwise nothing happens.
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            With Main.CurrentViewPanel

                If IsNothing(.FocusedRow) Then Exit Sub

                Dim ISN As Guid = CType(.FocusedRow(), PayOrdJournalRow).ISN
                ' The panel row is refreshed by ISN only when DeleteDocument reports success, so a
                ' cancelled or failed delete leaves the grid unchanged.
                If modDocumentWindow.DeleteDocument(ISN, DocumentType.PayOrdDoc) Then
                    .Update(ISN)
                End If

            End With
        End Sub
        'Preview
        Public Overrides Function Preview(Optional RowHandle As Integer = -1, Optional Template As QuataVik.Core.Directories.PrintTemplate = Nothing) As Object
            ' RowHandle -1 means the focused row; any other value is looked up as a panel row
            ' handle. Returns Nothing when there is no panel or no row. Otherwise it returns the
            ' first item of the preview template tuple for the document's ISN.
            If Main.CurrentViewPanel Is Nothing Then Return Nothing

            Dim row As PayOrdJournalRow
            If RowHandle = -1 Then
                row = Main.CurrentViewPanel.FocusedRow()
            Else
                row = Main.CurrentViewPanel.Row(RowHandle)
            End If

            If row IsNot Nothing Then

                Return GetDocumentPreviewTemplate(row.ISN).Item1
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Opens the change log for the focused document as a separate DocumentLogDataView keyed by
        ''' its ISN. Without a panel or a focused row, nothing happens.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            Dim row As PayOrdJournalRow = Main.CurrentViewPanel.FocusedRow()
            If row IsNot Nothing Then
                Dim dv As New DocumentLogDataView(row.ISN)
                dv.Show()
            End If
        End Sub

        ''' <summary>
        ''' Context functions are offered only when there is a focused row, AllowOperation is set,
        ''' and the user is an admin or can access the bank subsystem. Otherwise neither export
        ''' entry is added.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()

            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            With Main.CurrentViewPanel

                Dim row As PayOrdJournalRow = .FocusedRow()
                If row IsNot Nothing AndAlso AllowOperation Then

                    If Main.BOS.IsAdmin OrElse Main.BOS.CS.CanAccessDB(BusinessObjects.Common.SubSystemTypes.BankSS) Then

                        .AddContextFunction("ContextFunctions", "ExportToBank", QuataVik.Core.Resources.ExportToBank,
                                        AddressOf ExportToBank)

                        ' Creating XML document for TBC bank loading

                        .AddContextFunction("ContextFunction", "ExportPayOrderToXML_For_TBCBank", QuataVik.Core.GE.Resources.ExportXMLToTBCBankFormat,
                               AddressOf ExportPayOrderToXML_For_TBCBank)

                    End If

                End If

            End With

        End Sub

        ''' <summary>
        ''' Collects the documents to send. With no multi-selection it uses only the focused row;
        ''' with a selection it uses every selected row. If a chosen document is already marked
        ''' ExportedToBank, the user is asked to confirm before anything is sent, and answering No
        ''' (the default button) cancels the whole export.
        ''' </summary>
        Private Sub ExportToBank()
            If Main.CurrentViewPanel Is Nothing Then Return
            Dim PayOrdList AS New List(Of PayOrd)
            Dim doc AS PayOrd
            With Main.CurrentViewPanel
                If Not .GetSelectedAny() Then
                    Dim row AS PayOrdJournalRow = .FocusedRow
                    If row IsNot Nothing Then
                        If row.ExportedToBank Then
                            If MessageBox.Show(QuataVik.Core.Resources.DocumentAlreadyExprotedToBank,
                                               QuataVik.Core.Resources.ExportToBank, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question,
                                               System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes Then
                                Exit Sub
                            End If
                        End If

                        ' Each document is loaded from BOS by ISN, so the export uses the stored
                        ' values rather than the grid values.
                        doc = New PayOrd(Main.BOS, row.ISN)

                        PayOrdList.Add(doc)
                    End If
                Else
                    Dim AlreadyExported AS Boolean = False

                    For Each row AS PayOrdJournalRow In .GetSelectedRows(Of PayOrdJournalRow)()

                        doc = New PayOrd(Main.BOS, row.ISN)

                        ' OrElse keeps the flag set once any selected row was exported before, so
                        ' a single question covers the whole selection. For example, three rows
                        ' where only the second was exported still produce one question.
                        AlreadyExported = AlreadyExported OrElse row.ExportedToBank

                        PayOrdList.Add(doc)

                    Next

                    If AlreadyExported Then
                        If MessageBox.Show(QuataVik.Core.Resources.DocumentAlreadyExprotedToBank,
                                           QuataVik.Core.Resources.ExportToBank, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question,
                                           System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes Then
                            Exit Sub
                        End If

                    End If

                End If
            End With
            ' The list can be empty when there was no focused row. InnerExportToBank then still
            ' asks for authentication but sends nothing.
            InnerExportToBank(PayOrdList)
        End Sub

        ''' <summary>
        ''' Sends the documents through ExporterGE, either one at a time or, when the user agrees
        ''' and there are two or more, in batches grouped by payer account and currency. Each
        ''' document or batch runs in its own BOS transaction, so a failure rolls back only that
        ''' unit and the rest continue. Failures are collected and shown together at the end.
        ''' </summary>
        Private Sub InnerExportToBank(PayOrdList AS List(Of PayOrd))

            Dim ExportAsBatch AS Boolean = False

            ' The batch question is asked only for two or more documents and defaults to No, so a
            ' single document is never batched.
            If PayOrdList.Count > 1 AndAlso
                    MessageBox.Show(Accountant.BusinessObjects.Resources.Resources.ExportAsBatchTransaction,
                                    QuataVik.Core.Resources.ExportToBank, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question,
                                    System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                ExportAsBatch = True
            End If
            Dim ibe As New BusinessObjects.InternetBank.ExporterGE(Main.BOS)

            ' Authentication is ensured once, before anything is sent. If it does not complete,
            ' nothing is exported and no error report appears.
            If Main.EnsureTBCAuthenticationCompleted(Core.GE.Common.GEConst.TBCDialogMode.LoginPassword) Then

                ' The error viewer is created only on the first failure, so a run without errors
                ' never shows it.
                Dim Erp AS EnumerateErrorsReportViewer = Nothing
                If ExportAsBatch Then

                    ' Maps a key built from the trimmed payer account, "||" and the trimmed
                    ' currency code to the documents that share them. For example, account "ACC1 "
                    ' with currency "USD" goes under key "ACC1||USD".
                    Dim batches AS New Dictionary(Of String, List(Of PayOrd))
                    Dim currentBatch AS List(Of PayOrd)

                    ' uniquely identifying batch by payer account & currency complex key: XXX||YY format is used
                    For Each DocPayOrd AS PayOrd In PayOrdList
                        If batches.ContainsKey(DocPayOrd.PayerSettlAcc.Trim + "||" + DocPayOrd.CurrCode.Trim) Then
                            currentBatch = New List(Of PayOrd)
                            ' TryGetValue replaces the freshly created list with the one already
                            ' stored under the key, so the document is added to the existing
                            ' batch.
                            batches.TryGetValue(DocPayOrd.PayerSettlAcc.Trim + "||" + DocPayOrd.CurrCode.Trim, currentBatch)
                            currentBatch.Add(DocPayOrd)
                        Else
                            currentBatch = New List(Of PayOrd)
                            currentBatch.Add(DocPayOrd)
                            batches.Add(DocPayOrd.PayerSettlAcc.Trim + "||" + DocPayOrd.CurrCode.Trim, currentBatch)
                        End If
                    Next

                    ' Begin & Commit transaction for each created payment batch if transaction was success in Bank side
                    For Each btch AS KeyValuePair(Of String, List(Of PayOrd)) In batches
                        Try
                            ' Splits the key back into account and currency. A key whose parts
                            ' themselves contain "||" yields more than two parts, and that batch
                            ' is skipped without an error.
                            Dim am AS String() = Split(btch.Key, "||")

                            If am.Count = 2 Then
                                ' The transaction begins inside the Try so the Catch can roll it
                                ' back whether validation, the service call or logging failed.
                                Main.BOS.BeginTrans()

                                For Each DocPayOrd AS PayOrd In btch.Value
                                    ' Every document of the batch is validated before sending, so
                                    ' one invalid document stops the whole batch.
                                    ValidateBeforeExport(DocPayOrd)
                                Next

                                Dim DateExported AS Boolean = False

                                ' DateExported becomes True only when the service call succeeds.
                                ' If a retry is abandoned because the authentication dialog does
                                ' not complete, it stays False: no log entry is written, but the
                                ' transaction still commits.
                                ExportToTBCService(am(0), am(1), btch.Value, DateExported)

                                If DateExported Then
                                    For Each DocPayOrd AS PayOrd In btch.Value
                                        DocPayOrd.WriteToLog(DocumentLogOp.ExportedToBank, "")
                                    Next
                                End If

                                ' Rows are refreshed only after the commit, so the grid shows the
                                ' logged export state.
                                Main.BOS.CommitTrans()

                                For Each DocPayOrd AS PayOrd In btch.Value
                                    Main.CurrentViewPanel.Update(DocPayOrd.ISN)
                                Next

                            End If
                        Catch ex As Exception
                            ' Batch errors are recorded without a document ISN because they
                            ' concern the whole batch.
                            Main.BOS.RollBackTrans()
                            If Erp Is Nothing Then
                                Erp = New EnumerateErrorsReportViewer(QuataVik.Core.Resources.CBExportErrorsCaption, "ExportToBankErrors")
                            End If
                            Erp.AddError(ex.Message)
                        End Try
                    Next
                Else
                    ' Without batching, each document gets its own transaction, validation,
                    ' service call and log entry, and its error is recorded with its ISN.
                    For Each docPayOrd AS PayOrd In PayOrdList
                        Try

                            Main.BOS.BeginTrans()

                            ValidateBeforeExport(docPayOrd)

                            Dim DateExported AS Boolean = False
                            ExportToTBCService(docPayOrd, DateExported)
                            If DateExported Then
                                docPayOrd.WriteToLog(DocumentLogOp.ExportedToBank, "")
                            End If

                            Main.BOS.CommitTrans()
                            Main.CurrentViewPanel.Update(docPayOrd.ISN)
                        Catch ex As Exception
                            Main.BOS.RollBackTrans()
                            If Erp Is Nothing Then
                                Erp = New EnumerateErrorsReportViewer(QuataVik.Core.Resources.CBExportErrorsCaption, "ExportToBankErrors")
                            End If
                            Erp.AddError(ex.Message, docPayOrd.ISN)
                        End Try
                    Next
                End If

                If Erp IsNot Nothing Then
                    If Erp.HasErrors Then
                        Erp.Show()
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Sends one payment order. Exported is set to True only after the service accepts it and
        ''' BOS records the user as authenticated. For the three handled SOAP header codes, it shows
        ''' a message where one applies, runs the matching authentication dialog and, if that
        ''' completes, calls itself again. Retries have no count limit: they repeat as long as the
        ''' user keeps completing the dialog and the service keeps rejecting.
        ''' </summary>
        Private Sub ExportToTBCService(ByVal document As PayOrd, ByRef Exported As Boolean)

            Dim ibe As New BusinessObjects.InternetBank.ExporterGE(Main.BOS)
            Try
                ibe.ExportPaymentOrder(document)
                Main.BOS.TBCUserAuthenticated()
                Exported = True
            Catch soapEx AS Web.Services.Protocols.SoapHeaderException
                ' Any other SOAP header code is rethrown as ASException with the service message.
                ' Exceptions raised inside this Catch, including those from the recursive call,
                ' are not caught by the general Catch below.
                Select Case soapEx.Code.Name
                    Case "CREDENTIALS_MUST_BE_CHANGED"
                        MessageBox.Show(QuataVik.Core.Resources.IBLoginFailedMustChangePassword, QuataVik.Core.Resources.InternetBank,
                                        System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        If Main.EnsureTBCAuthenticationCompleted(Core.GE.Common.GEConst.TBCDialogMode.ChangePassword) Then
                            ExportToTBCService(document, Exported)
                        End If

                    Case "INCORRECT_CREDENTIALS"
                        MessageBox.Show(QuataVik.Core.Resources.IBLoginFailedInvalidUsernamePassword, QuataVik.Core.Resources.InternetBank,
                                        System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        If Main.EnsureTBCAuthenticationCompleted(Core.GE.Common.GEConst.TBCDialogMode.LoginPassword) Then
                            ExportToTBCService(document, Exported)
                        End If
                    Case "OTP_FAILED"
                        If Main.EnsureTBCAuthenticationCompleted(Core.GE.Common.GEConst.TBCDialogMode.RequestToken) Then
                            ExportToTBCService(document, Exported)
                        End If
                    Case Else
                        Throw New ASException(soapEx.Message)
                End Select
            Catch ex As Exception
                ' Every other failure is wrapped in ASException carrying only the original
                ' message.
                Throw New ASException(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Batch counterpart of the single-document overload, with the same authentication retry
        ''' rules. The service receives the account, currency and whole list in one
        ''' ExportBatchPaymentOrder call, so Exported covers all of them together.
        ''' </summary>
        Private Sub ExportToTBCService(Account AS String, CurrCode AS String, PayOrders AS List(Of PayOrd), ByRef Exported As Boolean)

            Dim ibe As New BusinessObjects.InternetBank.ExporterGE(Main.BOS)
            Try
                ibe.ExportBatchPaymentOrder(Account, CurrCode, PayOrders)
                Main.BOS.TBCUserAuthenticated()
                Exported = True
            Catch soapEx As Web.Services.Protocols.SoapHeaderException
                Select Case soapEx.Code.Name
                    Case "CREDENTIALS_MUST_BE_CHANGED"
                        MessageBox.Show(QuataVik.Core.Resources.IBLoginFailedMustChangePassword, QuataVik.Core.Resources.InternetBank,
                                        System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        If Main.EnsureTBCAuthenticationCompleted(Core.GE.Common.GEConst.TBCDialogMode.ChangePassword) Then
                            ExportToTBCService(Account, CurrCode, PayOrders, Exported)
                        End If

                    Case "INCORRECT_CREDENTIALS"
                        MessageBox.Show(QuataVik.Core.Resources.IBLoginFailedInvalidUsernamePassword, QuataVik.Core.Resources.InternetBank,
                                        System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        If Main.EnsureTBCAuthenticationCompleted(Core.GE.Common.GEConst.TBCDialogMode.LoginPassword) Then
                            ExportToTBCService(Account, CurrCode, PayOrders, Exported)
                        End If
                    Case "OTP_FAILED"
                        If Main.EnsureTBCAuthenticationCompleted(Core.GE.Common.GEConst.TBCDialogMode.RequestToken) Then
                            ExportToTBCService(Account, CurrCode, PayOrders, Exported)
                        End If
                    Case Else
                        Throw New ASException(soapEx.Message)
                End Select
            Catch ex As Exception
                Throw New ASException(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Throws ASException on the first rule that fails, so the user sees one problem per
        ''' document. The order matters: the length check on the payer account runs before
        ''' Substring(4, 2), which needs at least six characters.
        ''' </summary>
        Private Sub ValidateBeforeExport(ByVal document As PayOrd)
            If String.IsNullOrWhiteSpace(document.PayerSettlAcc) Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.PayerSettlAcc))
            End If
            If document.PayerSettlAcc.Length < 6 Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.InvaildFieldValue,
                                                    QuataVik.Core.Resources.PayerSettlAcc, document.PayerSettlAcc))
            End If
            If document.ReceiverSettlAcc.Length < 6 Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.InvaildFieldValue,
                                                    QuataVik.Core.Resources.ReceiverSettlAcc, document.ReceiverSettlAcc))

            End If
            ' The two characters at zero-based positions 4 and 5 of the payer account must equal
            ' "TB". For example, "XXXXTB123" gives "TB" and passes, while "XXXXAB123" is rejected
            ' with "AB" shown in the message.
            Dim bnk AS String = document.PayerSettlAcc.Substring(4, 2)
            Select Case bnk
                Case "TB"
                Case Else
                    Throw New ASException(String.Format(QuataVik.Core.Resources.IBUnknownBank, bnk))
            End Select
            If String.IsNullOrWhiteSpace(document.DocNum) Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.DocNumber))
            End If
            If String.IsNullOrWhiteSpace(document.PayerName) Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.PayerName))
            End If
            If String.IsNullOrWhiteSpace(document.ReceiverName) Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.ReceiverName))
            End If
            If String.IsNullOrWhiteSpace(document.ReceiverSettlAcc) Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.ReceiverSettlAcc))
            End If
            ' Only an amount of exactly zero is rejected as empty; negative amounts pass this
            ' check.
            If document.Summ = 0 Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.Summa))
            End If
            If String.IsNullOrWhiteSpace(document.PaymentAim) Then
                Throw New ASException(String.Format(QuataVik.Core.Resources.FieldIsEmpty, QuataVik.Core.Resources.PaymentAim))
            End If

            ' Both accounts are trimmed before comparing, so "ACC1 " and "ACC1" count as the same
            ' account.
            If (Trim$(document.PayerSettlAcc) = Trim$(document.ReceiverSettlAcc)) Then
                Throw New ASException(Accountant.BusinessObjects.Resources.Resources.CBSameDebitAndCreditAcc)
            End If

        End Sub

        ''' <summary>
        ''' Shows a save dialog and returns the chosen path. It returns "" when the user cancels or
        ''' anything throws, and callers treat that as cancel. The start folder comes from the
        ''' ExportDirectory registry value, falling back to the current directory when the key or
        ''' folder is missing. The folder of the chosen file is written back for the next export.
        ''' </summary>
        Private Function GetFileNameForExport(Optional IsExportToXmlFormat As Boolean = True, Optional PayerAcc As String = "",
                Optional ExportForPassPay AS Boolean = False) As String
            Try
                Dim sb As New Microsoft.Win32.SaveFileDialog()

                Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey)

                If reg IsNot Nothing Then
                    sb.InitialDirectory = reg.GetValue("ExportDirectory", IO.Directory.GetCurrentDirectory())
                End If

                If (reg Is Nothing OrElse Not IO.Directory.Exists(sb.InitialDirectory)) Then
                    sb.InitialDirectory = IO.Directory.GetCurrentDirectory()
                End If
                If reg IsNot Nothing Then reg.Close()

                ' XML file names start with PassPayOrder_ or PayOrder_, followed by the trimmed
                ' payer account and "_" if an account is given, then the current time as
                ' MMdd_HHmm. Any other format gets an ExportSWIFT_MT103_ .txt name instead.
                If IsExportToXmlFormat Then
                    If ExportForPassPay Then
                        sb.FileName = "PassPayOrder_"
                    Else
                        sb.FileName = "PayOrder_"
                    End If
                    If Not String.IsNullOrWhiteSpace(PayerAcc) Then
                        sb.FileName += PayerAcc.Trim + "_" + Format(DateTime.Now, "MMdd_HHmm")
                    Else
                        sb.FileName += Format(DateTime.Now, "MMdd_HHmm")
                    End If
                    sb.DefaultExt = ".xml"
                    sb.Filter = "XML Files (.xml)|*.xml"
                Else
                    sb.FileName = "ExportSWIFT_MT103_" + Format(DateTime.Now, "MMdd_HHmm")
                    sb.DefaultExt = ".txt"
                    sb.Filter = "TXT documents (.txt)|*.txt"
                End If

                If sb.ShowDialog() Then
                    Dim FileName As String = sb.FileName
                    reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                    reg.SetValue("ExportDirectory", IO.Path.GetDirectoryName(FileName))
                    reg.Close()

                    Return FileName
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Entry points for the ordinary and PassPay XML exports. Both only forward to
        ''' ExportToXML_For_IBank with the matching flag.
        ''' </summary>
        Private Sub ExportPayOrdToXML_For_IBank()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            ExportToXML_For_IBank()
        End Sub

        Private Sub ExportPassPayOrdToXML_For_IBank()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            ExportToXML_For_IBank(True)
        End Sub

        ''' <summary>
        ''' Gathers documents from the focused row or the selection, the same way the bank export
        ''' does, under a wait cursor. Throws ASException naming the payment order list when no
        ''' document was collected.
        ''' </summary>
        Private Sub ExportToXML_For_IBank(Optional ByVal bForPassPay AS Boolean = False)
            If Main.CurrentViewPanel Is Nothing Then Exit Sub

            Dim PayOrders AS New List(Of PayOrd)
            Dim PayOrd AS PayOrd

            Mouse.OverrideCursor = Cursors.Wait
            With Main.CurrentViewPanel
                If Not .GetSelectedAny() Then
                    Dim row AS PayOrdJournalRow = .FocusedRow
                    If row IsNot Nothing Then
                        With row
                            PayOrd = New PayOrd(Main.BOS, row.ISN)
                            If PayOrd IsNot Nothing Then
                                PayOrders.Add(PayOrd)
                            End If
                        End With
                    End If
                Else
                    For Each row AS PayOrdJournalRow In .GetSelectedRows(Of PayOrdJournalRow)()
                        PayOrd = New PayOrd(Main.BOS, row.ISN)
                        If PayOrd IsNot Nothing Then
                            PayOrders.Add(PayOrd)
                        End If
                    Next
                End If
            End With

            If PayOrders.Count <> 0 Then
                InnerExportPayOrderToXML_For_IBank(PayOrders, bForPassPay)
            Else
                Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty,
                    QuataVik.Core.Resources.PaymentOrders))
            End If

            Mouse.OverrideCursor = Nothing

        End Sub

        ''' <summary>
        ''' Wraps all serialized documents in one PayOrd or PassPay element under a namespaced
        ''' BatchImport root, then asks for a file name and writes the file through XMLToFile. A
        ''' blank name ends quietly, and any exception goes to the common ErrorHandler instead of
        ''' the caller.
        ''' </summary>
        Private Sub InnerExportPayOrderToXML_For_IBank(ByVal PayOrders AS List(Of PayOrd), Optional ByVal bForPassPay AS Boolean = False)
            Try
                Dim xmlDoc AS New System.Xml.XmlDocument()

                Dim xmlMainEl AS System.Xml.XmlElement
                ' The wrapper name matches the element name produced by the child serializer
                ' chosen with the same flag, so one file holds only one kind of record.
                If Not bForPassPay Then xmlMainEl = xmlDoc.CreateElement("PayOrd") Else xmlMainEl = xmlDoc.CreateElement("PassPay")
                Dim xmlRoot AS System.Xml.XmlElement =
                        xmlDoc.CreateElement("gemini:BatchImport", "http://www.mygemini.com/schemas/mygemini")
                xmlRoot.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                xmlRoot.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance",
                                     "http://www.mygemini.com/schemas/mygemini batch_import.xsd")
                For Each doc AS PayOrd In PayOrders
                    If Not bForPassPay Then
                        xmlMainEl.AppendChild(SerializeOnePayOrd(doc, xmlDoc))
                    Else
                        xmlMainEl.AppendChild(SerializeOnePassPay(doc, xmlDoc))
                    End If
                Next

                xmlRoot.AppendChild(xmlMainEl)

                xmlDoc.AppendChild(xmlRoot)

                Dim FileName AS String = GetFileNameForExport(True, "", bForPassPay)

                If String.IsNullOrWhiteSpace(FileName) Then
                    Return
                Else
                    XMLToFile(xmlDoc, FileName)
                End If

            Catch ex As Exception
                QuataVik.Core.UI.Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Writes one document as attributes, cutting each text to its field width with Left$
        ''' before trimming. For example, a 15-character DocNum keeps its first 13 characters.
        ''' SOCIALCARD is always written empty.
        ''' </summary>
        Private Function SerializeOnePayOrd(ByVal Doc AS PayOrd, ByVal xmlDoc AS System.Xml.XmlDocument) AS System.Xml.XmlElement
            Dim xmlEl AS System.Xml.XmlElement = xmlDoc.CreateElement("PayOrd")

            xmlEl.SetAttribute("DOCNUM", Left$(Doc.DocNum, 13).Trim)
            xmlEl.SetAttribute("DOCDATE", Doc.DocDate.FormatDDMMYY)
            xmlEl.SetAttribute("PAYERACC", Left$(Doc.PayerSettlAcc, 22).Trim)
            xmlEl.SetAttribute("TAXCODE", Left$(Doc.PayerTaxCode, 20).Trim)
            xmlEl.SetAttribute("SOCIALCARD", "")
            xmlEl.SetAttribute("BENACC", Left$(Doc.ReceiverSettlAcc, 22).Trim)
            xmlEl.SetAttribute("BENEFICIARY", Left$(Doc.ReceiverName, 140).Trim)
            With xmlEl
                ' For the national currency (CurrCode equal to Main.BOS.NCC) the amount is
                ' SummNCC.RoundAs(1); any other currency uses Summ.RoundAs(2).
                .SetAttribute("AMOUNT", If(Doc.CurrCode = Main.BOS.NCC,
                                            Doc.SummNCC.RoundAs(1), Doc.Summ.RoundAs(2)))
                .SetAttribute("CURRENCY", Left$(Doc.CurrCode, 3).Trim)
                .SetAttribute("DETAILS", Left$(Doc.Comment, 140).Trim)
            End With
            Return xmlEl
        End Function

        ''' <summary>
        ''' Uses the same layout rules as SerializeOnePayOrd, but identifies the beneficiary by the
        ''' partner's Passport value, looked up by PartnerID. An unknown partner leaves
        ''' BENEFICIARYPASSPORTNUM empty instead of failing.
        ''' </summary>
        Private Function SerializeOnePassPay(ByVal Doc AS PayOrd, ByVal xmlDoc AS System.Xml.XmlDocument) AS System.Xml.XmlElement
            Dim xmlEl AS System.Xml.XmlElement = xmlDoc.CreateElement("PassPay")

            Dim Partn AS QuataVik.Accountant.BusinessObjects.Directories.PartnersCacheRow
            Dim PartnerTaxCode AS String = ""

            Partn = Main.BOS.Cache.Partners.GetPartnerByID(Doc.PartnerID)
            If Partn IsNot Nothing Then

                PartnerTaxCode = Partn.Passport
            End If

            xmlEl.SetAttribute("DOCNUM", Left$(Doc.DocNum, 13).Trim)
            xmlEl.SetAttribute("DOCDATE", Doc.DocDate.FormatDDMMYY)
            xmlEl.SetAttribute("PAYERACC", Left$(Doc.PayerSettlAcc, 22).Trim)
            xmlEl.SetAttribute("BENEFICIARYNAME", Left$(Doc.ReceiverName, 140).Trim)
            xmlEl.SetAttribute("BENEFICIARYPASSPORTNUM", Left$(PartnerTaxCode, 22).Trim)
            With xmlEl
                .SetAttribute("AMOUNT", If(Doc.CurrCode = Main.BOS.NCC,
                                            Doc.SummNCC.RoundAs(1), Doc.Summ.RoundAs(2)))
                .SetAttribute("CURRENCY", Left$(Doc.CurrCode, 3).Trim)
                .SetAttribute("DETAILS", Left$(Doc.Comment, 140).Trim)
            End With
            Return xmlEl

        End Function

        ''' <summary>
        ''' Builds one PMTINFO element whose children are appended even when left empty, so every
        ''' payment has the same element set. A numeric ReceiverSettlAcc switches the record to the
        ''' own-account form. In that form ACCIBANTO, BENEFNAME, BENEFTAXCODE and DESCR stay empty,
        ''' while ADDDESCR takes up to 255 characters of PaymentAim and TREASCODE takes the first 9
        ''' characters of the account.
        ''' </summary>
        Private Function SerializeOnePayOrdForTBCBank(ByVal Doc As PayOrd, ByVal xmlDoc As System.Xml.XmlDocument, ByVal xNamespace As String) As System.Xml.XmlElement
            Dim xmlMain As System.Xml.XmlElement = xmlDoc.CreateElement("gemini:PMTINFO", xNamespace)

            Dim TransfOnMyOwnAcc As Boolean = False

            Dim xmlEl As System.Xml.XmlElement

            xmlEl = xmlDoc.CreateElement("gemini:DOCNUM", xNamespace)
            ' DOCNUM is filled only for a numeric document number, limited to 10 characters. For
            ' example, "123" is written, while "A-12" leaves the element empty.
            If IsNumeric(Doc.DocNum) Then
                xmlEl.InnerText = Left$(Doc.DocNum, 10).Trim
            End If
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:ACCIBANTO", xNamespace)
            If IsNumeric(Doc.ReceiverSettlAcc) Then
                TransfOnMyOwnAcc = True
            Else
                xmlEl.InnerText = Left$(Doc.ReceiverSettlAcc, 22).Trim
                TransfOnMyOwnAcc = False
            End If
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:BENEFNAME", xNamespace)
            ' The name is also left out when BOS recognises the receiver account as one of its own
            ' settlement accounts, even if that account is not numeric.
            If Not TransfOnMyOwnAcc AndAlso Not Main.BOS.CS.ISMyOwnSettlementAccount(Doc.ReceiverSettlAcc) Then
                xmlEl.InnerText = Left$(Doc.ReceiverName, 35).Trim
            End If
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:BENEFTAXCODE", xNamespace)
            If Not TransfOnMyOwnAcc Then
                xmlEl.InnerText = Left$(Doc.ReceiverTaxCode, 20).Trim
            End If
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:AMOUNT", xNamespace)
            ' Both branches round with 2 here, unlike the two attribute serializers above, which
            ' use RoundAs(1) for the national currency.
            xmlEl.InnerText = If(Doc.CurrCode = Main.BOS.NCC,
                                        Doc.SummNCC.RoundAs(2), Doc.Summ.RoundAs(2))
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:DESCR", xNamespace)
            If Not TransfOnMyOwnAcc Then
                xmlEl.InnerText = Left$(Doc.PaymentAim, 150).Trim
            End If
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:ADDDESCR", xNamespace)
            If TransfOnMyOwnAcc Then
                xmlEl.InnerText = Left$(Doc.PaymentAim, 255).Trim
            End If
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:TREASCODE", xNamespace)
            If TransfOnMyOwnAcc Then
                xmlEl.InnerText = Left$(Doc.ReceiverSettlAcc, 9).Trim
            End If
            xmlMain.AppendChild(xmlEl)

            ' TAXPAYCODE and TAXPAYNAME are always emitted empty.
            xmlEl = xmlDoc.CreateElement("gemini:TAXPAYCODE", xNamespace)
            xmlMain.AppendChild(xmlEl)

            xmlEl = xmlDoc.CreateElement("gemini:TAXPAYNAME", xNamespace)
            xmlMain.AppendChild(xmlEl)

            Return xmlMain
        End Function

        ''' <summary>
        ''' Exports only documents whose payer account passes Is_TBC_Account; others are skipped
        ''' without a message. For a selection, every kept document must share one payer account, or
        ''' ASException is thrown before any file is written. A single focused row needs no such
        ''' check.
        ''' </summary>
        Private Sub ExportPayOrderToXML_For_TBCBank()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            Dim PayOrders AS New List(Of PayOrd)

            Dim PayOrd AS PayOrd
            Dim AccNumber AS String = ""
            Dim AllFromOneAccount AS Boolean = True

            Mouse.OverrideCursor = Cursors.Wait
            With Main.CurrentViewPanel
                If Not .GetSelectedAny() Then
                    Dim row AS PayOrdJournalRow = .FocusedRow
                    If row IsNot Nothing Then
                        With row
                            PayOrd = New PayOrd(Main.BOS, row.ISN)
                            If PayOrd IsNot Nothing AndAlso Core.GE.Common.GECommon.Is_TBC_Account(PayOrd.PayerSettlAcc) Then
                                PayOrders.Add(PayOrd)
                            End If
                        End With
                    End If
                Else
                    For Each row AS PayOrdJournalRow In .GetSelectedRows(Of PayOrdJournalRow)()
                        PayOrd = New PayOrd(Main.BOS, row.ISN)
                        If PayOrd IsNot Nothing Then
                            ' AccNumber is set from the first loaded document before that
                            ' document's account is checked with Is_TBC_Account, and every later
                            ' kept document is compared against it.
                            If String.IsNullOrWhiteSpace(AccNumber) Then
                                AccNumber = PayOrd.PayerSettlAcc
                            End If
                            ' adding payment doc to list if payer account of payment docs is same
                            If Core.GE.Common.GECommon.Is_TBC_Account(PayOrd.PayerSettlAcc) Then
                                If AccNumber = PayOrd.PayerSettlAcc Then
                                    PayOrders.Add(PayOrd)
                                Else
                                    AllFromOneAccount = False
                                End If
                            End If
                        End If
                    Next
                End If
            End With
            If Not AllFromOneAccount Then
                Throw New ASException(Core.GE.Resources.SelectedRowsPayerAccSame)
            End If
            If PayOrders.Count <> 0 Then
                InnerExportPayOrderToXML_For_TBCBank(PayOrders)
            Else
                Throw New QuataVik.Core.ASException(String.Format(QuataVik.Core.Resources.NamedListIsEpmty,
                    QuataVik.Core.Resources.PaymentOrders))
            End If

            Mouse.OverrideCursor = Nothing

        End Sub

        ''' <summary>
        ''' Builds a namespaced BatchImport root with one PMTINFO child per document and names the
        ''' file after the first document's payer account. The list must be non-empty, which the
        ''' caller ensures. The file is written with XMLToTBCFile, and errors go to the common
        ''' ErrorHandler.
        ''' </summary>
        Private Sub InnerExportPayOrderToXML_For_TBCBank(ByVal PayOrders AS List(Of PayOrd))
            Try
                Dim xmlDoc AS New System.Xml.XmlDocument()

                Dim xNamespace As String = "http://www.mygemini.com/schemas/mygemini"

                Dim xmlMain As System.Xml.XmlElement
                xmlMain = xmlDoc.CreateElement("gemini:BatchImport", xNamespace)
                xmlMain.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                xmlMain.SetAttribute("xsi:schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")

                For Each doc AS PayOrd In PayOrders
                    xmlMain.AppendChild(SerializeOnePayOrdForTBCBank(doc, xmlDoc, xNamespace))
                Next

                xmlDoc.AppendChild(xmlMain)

                Dim FileName AS String = GetFileNameForExport(True, PayOrders(0).PayerSettlAcc)

                If String.IsNullOrWhiteSpace(FileName) Then
                    Return
                Else
                    Accountant.WPFClient.InternetBank.Utils.XMLToTBCFile(xmlDoc, FileName)
                End If

            Catch ex As Exception
                QuataVik.Core.UI.Settings.ErrorHandler(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Saves the document as XML text in memory, then writes that text to the file in
        ''' Windows-1252. The document passed in is changed in place: a declaration is inserted
        ''' before the root, and its inner XML is replaced by the ToArmenianANSI result before
        ''' saving.
        ''' </summary>
        Private Sub XMLToFile(ByVal xmlDoc AS XML.XmlDocument, ByVal FileName AS String)
            Using sw AS New IO.StringWriter()
                Dim xwsSettings As New System.Xml.XmlWriterSettings()
                xwsSettings.Encoding = System.Text.Encoding.Unicode
                xwsSettings.NamespaceHandling = System.Xml.NamespaceHandling.OmitDuplicates
                xwsSettings.Indent = True
                xwsSettings.OmitXmlDeclaration = False
                System.Xml.XmlWriter.Create(sw, xwsSettings)
                ' The declaration is inserted before the root element so it becomes the first node
                ' of the saved text.
                Dim xDeclaration AS System.Xml.XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "UTF-16", "yes")
                xmlDoc.InsertBefore(xDeclaration, xmlDoc.DocumentElement)

                xmlDoc.InnerXml = xmlDoc.InnerXml.ToArmenianANSI
                xmlDoc.Save(sw)

                ' False in the StreamWriter constructor means an existing file is overwritten
                ' rather than appended to.
                Using newFile AS New IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding("Windows-1252"))
                    newFile.Write(sw.ToString())
                    newFile.Flush()
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace

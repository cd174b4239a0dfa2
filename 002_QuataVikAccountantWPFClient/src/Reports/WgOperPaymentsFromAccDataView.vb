' Drives a journal of group payment orders (payments from account) for a chosen date period, and
' lets the user open, copy, delete, preview, export and trace the history of each order. The
' period lives in the shared Parameters collection. The parameters dialog writes it,
' ApplyParametersToDataProvider copies it into the data provider before loading, and Caption shows
' it. Export to the bank sends each document through the internet-bank exporter, one transaction
' per document, and retries after re-authentication on some SOAP login faults. A second export
' builds a batch XML file with one payment element per employee row of the chosen document.
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Reports
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.Directories
Imports QuataVik.Core.Reports
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.Exchange
Imports QuataVik.Core
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects.Reports.Documents
Imports QuataVik.Core.GE.Common
Imports QuataVik.Accountant.BusinessObjects.InternetBank
Imports System.Xml
Imports System.Web.Services.Protocols
Imports Microsoft.Win32
Imports System.IO
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Data
Imports MessageBox = QuataVik.Core.UI.MessageBox

Namespace Reports
    ''' <summary>
    ''' Journal view whose rows are WgOperPaymentsFromAccJournalRow. Every document action reads the
    ''' focused or selected rows of Main.CurrentViewPanel and works with the row ISN.
    ''' </summary>
    Public Class WgOperPaymentsFromAccDataView
        Inherits DataView(Of WgOperPaymentsFromAccJournalRow, BusinessObjectsServer)

#Region "Constructor"
        ''' <summary>
        ''' Creates the data provider, adds the two period parameters seeded from the hosting
        ''' environment's default period, and defines the grid columns. EntryExists is drawn as an
        ''' image through a converter, and ChangeDate shows seconds.
        ''' </summary>
        Public Sub New()
            DataProvider = Main.BOS.Data().GetWgOperPaymentsFromAccDataProvider()
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, HostingEnvironment.DateBegin)
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, HostingEnvironment.DateEnd)
            With Columns
                .Add("Date", Core.Resources.DateWord)
                .Add("DocNum", Core.Resources.DocNumber)
                .Add("CurrCode", Core.Resources.CurrShort)
                .Add("Summ", Core.Resources.Summa)
                .Add("ExportedToBank", Core.Resources.Exported)
                .Add("SettlementAccount", Core.Resources.SettlementAccount)
                .Add("Comment", Core.Resources.Comment)
                .Add("EmplCode", Core.Resources.Employee)
                .Add("EmplName", Core.Resources.Name)
                .Add("DocState", Core.Resources.State)
                Dim column = .Add("EntryExists", BusinessObjects.Resources.Resources.Entry)
                column.Converter = New Converters.EntriesExistToImage
                column.Format = "Image"
                .Add("UserName", Core.Resources.UserName)
                .Add("ChangeDate", Core.Resources.LastChange).Format = "dd/MM/yy H:mm:ss"
            End With
        End Sub
#End Region

#Region "Properties"
        ''' <summary>Окно, отображающее диалог.</summary>
        Public Property DialogOwnerWindow As Window = Nothing
        ''' <summary>
        ''' Backed by the "DateBegin" parameter, so the dialog, the caption and the data provider
        ''' all see the same value.
        ''' </summary>
        Public Property DateBegin As Date
            Get
                Return Parameters("DateBegin").Value
            End Get
            Set(value As Date)
                Parameters("DateBegin").Value = value
            End Set
        End Property
        ''' <summary>
        ''' Backed by the "DateEnd" parameter. ParametersDialogValidation checks it against
        ''' DateBegin before it is stored.
        ''' </summary>
        Public Property DateEnd As Date
            Get
                Return Parameters("DateEnd").Value
            End Get
            Set(value As Date)
                Parameters("DateEnd").Value = value
            End Set
        End Property
        Public Overrides ReadOnly Property Name As String
            Get
                Return "WgOperPaymentsFromAccJournal"
            End Get
        End Property
        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Bank_Journals_GroupPaymentOrders"
            End Get
        End Property
        ''' <summary>
        ''' Builds the journal title followed by both period ends in day-month-year short form,
        ''' joined by " - ".
        ''' </summary>
        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc & " " &
                DateBegin.FormatDDMMYY & " - " &
                DateEnd.FormatDDMMYY
        End Function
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
        ''' Export, add, edit and delete all follow the same AllowOperation flag, while view,
        ''' preview and history are always allowed.
        ''' </summary>
        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return AllowOperation
            End Get
        End Property
        ''' <summary>
        ''' Export works per row: only the row's ISN is passed on, and the document is prepared from
        ''' it.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As WgOperPaymentsFromAccJournalRow) As ExchangeBase()
            Return PrepareDocumentToExport(row.ISN)
        End Function
#End Region

#Region "Parameters Dialog"
        ''' <summary>
        ''' UseParamValues seeds the date editors from the current parameters; otherwise they get
        ''' the hosting environment's default period. The parameters change only when the dialog is
        ''' confirmed, and then the method returns True so the caller goes on.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            Dim md As New DialogWindow(DialogOwnerWindow)
            md.Caption = BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc
            md.Name = Name
            md.HelpId = HelpID


            ' The store-values button is offered only when the dialog is opened fresh, not when it
            ' is shown for a refresh.
            Dim layoutGroup = md.AddHorizontalLayoutGroup(Nothing, , "")
            If Not IsRefreshMode Then
                md.AddStoreValuesButton(layoutGroup)
            End If
            ' Период
            Dim cntr As DateEditControl = md.AddDateControl(layoutGroup, "DateBegin", Core.Resources.DatePeriod)
            cntr.EditValue = If(UseParamValues, DateBegin, HostingEnvironment.DateBegin)
            cntr = md.AddDateControl(layoutGroup, "DateEnd")
            cntr.EditValue = If(UseParamValues, DateEnd, HostingEnvironment.DateEnd)

            ' The special-date button is bound to the two editors just created, so it must come
            ' after both AddDateControl calls.
            md.AddSpecialDateButton(layoutGroup, DirectCast(md.GetUIElement("DateBegin"), DateEditControl), DirectCast(md.GetUIElement("DateEnd"), DateEditControl))

            ' Validation runs inside the dialog before it closes, so a wrong period is rejected
            ' before DateBegin and DateEnd are overwritten.
            AddHandler md.WindowValidation, AddressOf ParametersDialogValidation

            If md.ShowDialog() Then
                DateBegin = md.Value("DateBegin")
                DateEnd = md.Value("DateEnd")
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Checks the period through Settings.ValidateWrongPeriod, using the values still in the
        ''' dialog rather than the stored parameters.
        ''' </summary>
        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Settings.ValidateWrongPeriod(dialog.Value("DateBegin"), dialog.Value("DateEnd"))
        End Sub
#End Region

#Region "Data Load"
        ''' <summary>
        ''' The cast assumes the provider set in the constructor is a
        ''' WgOperPaymentsFromAccDataProvider; any other provider type would throw here.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With DirectCast(DataProvider, WgOperPaymentsFromAccDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
            End With
        End Sub
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' The default order of Date, then DocNum, is applied only when the user has not
                ' already sorted the grid, so a chosen sort survives reloads.
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub
#End Region

#Region "Data Manipulation"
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
        ''' <summary>
        ''' Guid.Empty asks ShowDocument for a new payment document instead of loading an existing
        ''' one.
        ''' </summary>
        Public Overrides Sub Add()
            ShowDocument(Guid.Empty, DocumentType.WG_PaymentDoc, , , Main.CurrentViewPanel.Id)
        End Sub
        Public Overrides Sub Edit()
            ShowDoc()
        End Sub
        Public Overrides Sub View()
            ShowDoc(True)
        End Sub
        Public Overrides Sub CreateCopy()
            ShowDoc(False, True)
        End Sub

        ''' <summary>Открыть документ.</summary>
        Private Sub ShowDoc(Optional ByVal IsReadOnly As Boolean = False, Optional ByVal forCreateCopy As Boolean = False)
            ' Shared by Edit, View and CreateCopy, which differ only in the read-only and copy
            ' flags. It does nothing when there is no panel or no focused row.
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    Dim docRow As WgOperPaymentsFromAccJournalRow = .FocusedRow
                    ShowDocument(docRow.ISN, DocumentType.WG_PaymentDoc, IsReadOnly, forCreateCopy, .Id)
                End If
            End With
        End Sub
        ''' <summary>
        ''' The journal row is updated by ISN only when DeleteDocument reports success, so a
        ''' cancelled or failed delete leaves the grid as it is.
        ''' </summary>
        Public Overrides Sub Delete()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    Dim docISN As Guid = DirectCast(.FocusedRow, WgOperPaymentsFromAccJournalRow).ISN
                    If DeleteDocument(docISN, DocumentType.WG_PaymentDoc) Then .Update(docISN, True)
                End If
            End With
        End Sub
        ''' <summary>
        ''' A RowHandle of -1 means the focused row; any other handle picks that grid row. It
        ''' returns the first item of the preview template tuple, or Nothing when there is no row.
        ''' </summary>
        Public Overrides Function Preview(Optional RowHandle As Integer = -1, Optional Template As PrintTemplate = Nothing) As Object
            Dim current As WgOperPaymentsFromAccJournalRow
            If RowHandle = -1 Then
                current = Main.CurrentViewPanel.FocusedRow
            Else
                current = Main.CurrentViewPanel.Row(RowHandle)
            End If
            If Not current Is Nothing Then
                Dim input = modDocumentWindow.GetDocumentPreviewTemplate(current.ISN)
                Return input.Item1
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Opens the change log of the focused document in its own DocumentLogDataView.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                Dim docRow As WgOperPaymentsFromAccJournalRow = .FocusedRow
                If docRow Is Nothing Then Exit Sub
                Dim logView As New DocumentLogDataView(docRow.ISN)
                logView.Show(False, True)
            End With
        End Sub

        ''' <summary>
        ''' The two export commands are added only when there is a focused row, AllowOperation is
        ''' true, and the user is an admin or passes CanAccessDB(6). Otherwise the context menu gets
        ''' nothing from this view.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                Dim docRow As WgOperPaymentsFromAccJournalRow = .FocusedRow
                If docRow Is Nothing Then Exit Sub

                If AllowOperation() Then
                    If Not (Main.BOS.IsAdmin OrElse Main.BOS.CS.CanAccessDB(6)) Then Exit Sub
                    .AddContextFunction("ContextFunctions", "ExportToBank", Core.Resources.ExportToBank, AddressOf ExportToBank,)
                    .AddContextFunction("ContextFunction", "ExportPayOrderToXML_For_TBCBank", Core.GE.Resources.ExportXMLToTBCBankFormat, AddressOf ExportPayOrderToXML_For_TBCBank,)
                End If
            End With
        End Sub
        ''' <summary>
        ''' Collects the documents to send: the focused row when nothing is selected, otherwise
        ''' every selected row. It asks for confirmation when an already exported document is among
        ''' them, and then hands the list to InnerExportToBank.
        ''' </summary>
        Private Sub ExportToBank()
            Dim documents As New List(Of WG_PaymentsFromAccount)
            Dim doc As WG_PaymentsFromAccount
            With Main.CurrentViewPanel
                If Not .GetSelectedAny() Then
                    Dim docRow As WgOperPaymentsFromAccJournalRow = .FocusedRow
                    If Not docRow Is Nothing Then
                        ' A single already exported row needs an explicit Yes. The dialog defaults
                        ' to No, and any other answer cancels the whole export.
                        If (docRow.ExportedToBank AndAlso MessageBox.Show(Core.Resources.DocumentAlreadyExprotedToBank,
                                                                  Core.Resources.ExportToBank, MessageBoxButton.YesNo,
                                                                  MessageBoxImage.Question,
                                                                  MessageBoxResult.No) <> MessageBoxResult.Yes) Then Exit Sub

                        doc = New WG_PaymentsFromAccount(Main.BOS, docRow.ISN)
                        documents.Add(doc)
                    End If
                Else
                    ' Despite its name, the flag becomes true as soon as any selected row is
                    ' already marked ExportedToBank. One question then covers the whole selection.
                    Dim notExportedDocsExistencePresent As Boolean = False
                    For Each row In .GetSelectedRows(Of WgOperPaymentsFromAccJournalRow)()
                        doc = New WG_PaymentsFromAccount(Main.BOS, row.ISN)
                        notExportedDocsExistencePresent = (notExportedDocsExistencePresent OrElse row.ExportedToBank)

                        documents.Add(doc)
                    Next

                    ' With a multi-row selection, only a No answer cancels; the export then goes
                    ' on for all selected documents, including those already exported.
                    If (notExportedDocsExistencePresent AndAlso MessageBox.Show(Core.Resources.DocumentAlreadyExprotedToBank,
                                                             Core.Resources.ExportToBank, MessageBoxButton.YesNo,
                                                             MessageBoxImage.Question,
                                                             MessageBoxResult.No) = MessageBoxResult.No) Then Exit Sub
                End If

                InnerExportToBank(documents)

            End With
        End Sub
        ''' <summary>
        ''' Authentication is checked once before the loop. Each document is then exported in its
        ''' own transaction, so a failure rolls back only that document. The loop goes on, and the
        ''' errors are shown together at the end.
        ''' </summary>
        Private Sub InnerExportToBank(WGPaymentsFromAccount As List(Of WG_PaymentsFromAccount))
            Dim exporter As New BusinessObjects.InternetBank.ExporterGE(Main.BOS)
            Dim errorsViewer As EnumerateErrorsReportViewer = Nothing

            If Not Main.EnsureTBCAuthenticationCompleted() Then Exit Sub

            For Each doc As WG_PaymentsFromAccount In WGPaymentsFromAccount
                ' Begin, export, log and commit happen in this order, so the log entry and the
                ' bank export stand or fall together within the transaction.
                Try
                    'EXPORT TO BANK:
                    Main.BOS.BeginTrans()
                    Dim exported As Boolean = False
                    ExportToTBCService(doc, exported)

                    ' The log entry is written only when ExportToTBCService set the flag. If
                    ' re-authentication was cancelled, the transaction still commits with no log
                    ' entry.
                    If exported Then doc.WriteToLog(DocumentLogOp.ExportedToBank, "")
                    Main.BOS.CommitTrans()
                    'Обновление записи в БД в журнале
                    Main.CurrentViewPanel.Update(doc.ISN, True)
                Catch ex As Exception
                    Main.BOS.RollBackTrans()
                    If errorsViewer Is Nothing Then
                        errorsViewer = New EnumerateErrorsReportViewer(Core.Resources.CBExportErrorsCaption, "ExportToBankErrors")
                    End If
                    errorsViewer.AddError(ex.Message, doc.ISN)
                End Try
            Next doc
            ' The error viewer is created lazily on the first failure, so a run with no failures
            ' shows nothing.
            If Not errorsViewer Is Nothing AndAlso (errorsViewer.HasErrors) Then
                errorsViewer.Show(False, True)
            End If
        End Sub
        ''' <summary>
        ''' Exports one document and sets Exported to true on success. For three SOAP login fault
        ''' codes it shows a message, runs the matching authentication dialog and calls itself
        ''' again, retrying until it succeeds or the dialog is cancelled. Any other failure is
        ''' rethrown as an ASException carrying only the message.
        ''' </summary>
        Private Sub ExportToTBCService(document As WG_PaymentsFromAccount, ByRef Exported As Boolean)
            Try
                Dim exporter As New BusinessObjects.InternetBank.ExporterGE(Main.BOS)
                exporter.ExportWGPaymentFromAcc(document)

                ' The user is marked as authenticated only after the exporter call returns without
                ' a fault.
                Main.BOS.TBCUserAuthenticated()
                Exported = True

            Catch se As SoapHeaderException
                ' The fault code name picks the recovery dialog: a password change, a new login
                ' and password, or a new one-time token.
                Select Case se.Code.Name
                    Case "CREDENTIALS_MUST_BE_CHANGED"
                        MessageBox.Show(Core.Resources.IBLoginFailedMustChangePassword, Core.Resources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)

                        If Not Main.EnsureTBCAuthenticationCompleted(GEConst.TBCDialogMode.ChangePassword) Then Exit Sub
                        ' The recursive retry runs inside the Catch block. A failure there leaves
                        ' this method as an ASException and is not caught again by the Catch
                        ' below.
                        ExportToTBCService(document, Exported)

                    Case "INCORRECT_CREDENTIALS"
                        MessageBox.Show(Core.Resources.IBLoginFailedInvalidUsernamePassword, Core.Resources.InternetBank, MessageBoxButton.OK, MessageBoxImage.Error)

                        If Not Main.EnsureTBCAuthenticationCompleted(GEConst.TBCDialogMode.LoginPassword) Then Exit Sub
                        ExportToTBCService(document, Exported)

                    Case "OTP_FAILED"
                        If Not Main.EnsureTBCAuthenticationCompleted(GEConst.TBCDialogMode.RequestToken) Then Exit Sub
                        ExportToTBCService(document, Exported)

                    Case Else
                        Throw New ASException(se.Message)
                End Select
            Catch ex As Exception
                ' Non-SOAP failures lose their original type and stack, and only the message
                ' travels on to InnerExportToBank's error list.
                Throw New ASException(ex.Message)
            End Try
        End Sub
        ''' <summary>
        ''' Builds the bank XML export for exactly one document: the focused row when nothing is
        ''' selected, or the single selected row. A selection of two or more rows leaves the list
        ''' empty and ends in the empty-list exception. The wait cursor is reset in Finally whatever
        ''' happens.
        ''' </summary>
        Private Sub ExportPayOrderToXML_For_TBCBank()
            Dim PaymentDocList As New List(Of WG_PaymentsFromAccount)
            Dim NeedToAsk As Integer = 1 '0-ask only if not the same account number
            '1-answer automatically Yes
            '2-answer automatically No

            'Один элемент для работы
            Mouse.OverrideCursor = Cursors.Wait
            Dim doc As WG_PaymentsFromAccount
            ' ASExceptions thrown in this block are not caught here; they leave the method after
            ' the cursor is reset.
            Try
                With Main.CurrentViewPanel

                    If Not .GetSelectedAny() Then
                        Dim docRow As WgOperPaymentsFromAccJournalRow = .FocusedRow
                        If Not docRow Is Nothing Then
                            With docRow
                                doc = New WG_PaymentsFromAccount(Main.BOS, .ISN)
                            End With

                            ' A document is kept only if its settlement account passes
                            ' GECommon.Is_TBC_Account. Otherwise the list stays empty and the user
                            ' gets the empty-list error.
                            If Not doc Is Nothing AndAlso GECommon.Is_TBC_Account(DirectCast(doc, WG_ConstFeeHold).SettlementAccount) Then
                                PaymentDocList.Add(doc)
                            End If
                        End If
                    ' A single selected row is handled the same way as the focused row.
                    ElseIf .GetSelectedCount = 1 Then
                        Dim docRow As WgOperPaymentsFromAccJournalRow = .GetSelectedRows(Of WgOperPaymentsFromAccJournalRow)()(0)
                        If Not docRow Is Nothing Then
                            With docRow
                                doc = New WG_PaymentsFromAccount(Main.BOS, .ISN)
                            End With
                            If Not doc Is Nothing AndAlso GECommon.Is_TBC_Account(DirectCast(doc, WG_ConstFeeHold).SettlementAccount) Then
                                PaymentDocList.Add(doc)
                            End If

                        End If
                    End If

                End With

                If NeedToAsk = 0 Then
                    Throw New ASException(Core.GE.Resources.SelectedRowsPayerAccSame)
                End If

                ' Reached when no row was available, two or more rows were selected, or the
                ' account check rejected the document.
                If PaymentDocList.Count = 0 Then
                    Throw New ASException(String.Format(Core.Resources.NamedListIsEpmty, BusinessObjects.Resources.Resources.WgOperPaymentsFromAcc))
                End If

                InnerExportPayOrderToXML_For_TBCBank(PaymentDocList)
            Finally
                Mouse.OverrideCursor = Nothing
            End Try

        End Sub
        ''' <summary>
        ''' Builds the whole XML document in memory and only then asks for a file name, so a
        ''' cancelled save dialog discards the result with nothing written. Any failure, including
        ''' the file write, goes to Settings.ErrorHandler instead of propagating.
        ''' </summary>
        Private Sub InnerExportPayOrderToXML_For_TBCBank(PaymentDocList As List(Of WG_PaymentsFromAccount))
            Try
                Dim xmlDoc = New XmlDocument()

                Dim xNamespace = "http://www.mygemini.com/schemas/mygemini"
                ' The root element and every child use the same namespace and prefix, and the
                ' schema attributes are set directly on the root.
                Dim gp_rootNode = xmlDoc.CreateElement("gemini:BatchImport", xNamespace)
                gp_rootNode.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                gp_rootNode.SetAttribute("xsi:schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")

                ' Produces one PMTINFO element per employee specification row of each document, in
                ' list order. A document with no employee rows adds nothing.
                For Each doc As WG_PaymentsFromAccount In PaymentDocList
                    For Each EmployeeRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In DirectCast(doc, WG_ConstFeeHold).EmplList
                        gp_rootNode.AppendChild(SerializeWGPaymentEmployeeRowForTBCBank(doc, xmlDoc, xNamespace, EmployeeRow))
                    Next
                Next

                xmlDoc.AppendChild(gp_rootNode)

                ' The save dialog receives the first document's settlement account. The method
                ' ends silently if the returned name is empty or whitespace, which covers both a
                ' cancel and a dialog error.
                Dim filename = GetFileNameForExport(DirectCast(PaymentDocList(0), WG_ConstFeeHold).SettlementAccount)
                If String.IsNullOrWhiteSpace(filename) Then Exit Sub

                InternetBank.Utils.XMLToTBCFile(xmlDoc, filename)
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Serializes one employee row as a PMTINFO element. Every child element is always
        ''' appended, even when empty, so the element order is fixed. The employee's deposit account
        ''' picks between two layouts.
        ''' </summary>
        Private Function SerializeWGPaymentEmployeeRowForTBCBank(Doc As WG_PaymentsFromAccount, xmlDoc As XmlDocument, xNamespace As String, EmployeeRow As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow) As XmlElement
            Dim result = xmlDoc.CreateElement("gemini:PMTINFO", xNamespace)

            Dim ChildNode As XmlElement
            ' The flag is true when the employee's deposit account is purely numeric. That layout
            ' fills ADDDESCR and TREASCODE and leaves the beneficiary, DESCR and the account
            ' fields empty.
            Dim firstCurrencyTransfer = False

            ' The employee is looked up by code from the cache and the deposit account is trimmed
            ' before the numeric test, so surrounding spaces do not change the layout chosen.
            Dim depositAccount = Main.BOS.Cache.Employees.GetEmployeeByCode(EmployeeRow.EmplCode, True).DepositAcc.Trim

            ChildNode = xmlDoc.CreateElement("gemini:DOCNUM", xNamespace)
            ' A non-numeric document number leaves DOCNUM empty. A numeric one is cut to 10
            ' characters, so "12345678901" becomes "1234567890".
            If IsNumeric(Doc.DocNum) Then ChildNode.InnerText = Left(Doc.DocNum, 10).Trim
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:ACCIBANTO", xNamespace)
            ' For a non-numeric deposit account, its first 22 characters go into ACCIBANTO.
            If (IsNumeric(depositAccount) = True) Then
                firstCurrencyTransfer = True
            Else
                ChildNode.InnerText = Left(depositAccount, 22).Trim
                firstCurrencyTransfer = False
            End If
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:BENEFNAME", xNamespace)
            ' The beneficiary name, up to 35 characters, is written only when the deposit account
            ' is not one of the organisation's own settlement accounts.
            If Not firstCurrencyTransfer Then
                If Not Main.BOS.CS.ISMyOwnSettlementAccount(depositAccount) Then
                    ChildNode.InnerText = Left(EmployeeRow.EmplName, 35).Trim
                End If
            End If
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:BENEFTAXCODE", xNamespace)
            ' The tax code comes from the employee's social card number, up to 20 characters,
            ' looked up by ID. It stays empty if the cache returns Nothing.
            If Not firstCurrencyTransfer Then
                Dim employeeRecord As EmployeesCacheRow = Main.BOS.Cache.Employees().GetEmployeeByID(EmployeeRow.EmplID, True)
                If Not employeeRecord Is Nothing Then ChildNode.InnerText = Left(employeeRecord.SocCardNum, 20).Trim
            End If
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:AMOUNT", xNamespace)
            ' In any currency each employee row carries its own SummaR, rounded to two decimals.
            ChildNode.InnerText = EmployeeRow.SummaR.RoundAs(2)
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:DESCR", xNamespace)
            ' The comment is cut to 150 characters for DESCR in the non-numeric layout, but to 255
            ' characters for ADDDESCR in the numeric one.
            If Not firstCurrencyTransfer Then ChildNode.InnerText = Left(Doc.Comment, 150).Trim
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:ADDDESCR", xNamespace)
            If firstCurrencyTransfer Then
                ChildNode.InnerText = Left(Doc.Comment, 255).Trim
            End If
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:TREASCODE", xNamespace)
            ' In the numeric layout, the first 9 characters of the deposit account serve as the
            ' treasury code.
            If firstCurrencyTransfer Then
                ChildNode.InnerText = Left(depositAccount, 9).Trim
            End If
            result.AppendChild(ChildNode)

            ' Both taxpayer elements are always emitted empty.
            ChildNode = xmlDoc.CreateElement("gemini:TAXPAYCODE", xNamespace)
            result.AppendChild(ChildNode)

            ChildNode = xmlDoc.CreateElement("gemini:TAXPAYNAME", xNamespace)
            result.AppendChild(ChildNode)

            Return result
        End Function

        ''' <returns>Имя файла.</returns>
        Private Function GetFileNameForExport(Optional ByVal PayerAcc As String = "") As String
            ' Shows a save dialog for an XML file and returns the chosen path, or "" on cancel or
            ' on any exception. On success the chosen folder is saved for next time.
            Try
                Dim dlg = New Microsoft.Win32.SaveFileDialog()

                ' The last export folder is read from the per-user registry key. The current
                ' directory is used when the key or the stored folder is missing.
                Dim regKey = Registry.CurrentUser.OpenSubKey(Core.SettingsHelper.RegistryKey, False)
                If regKey IsNot Nothing Then dlg.InitialDirectory = DirectCast(regKey.GetValue("ExportDirectory", Directory.GetCurrentDirectory), String)
                If regKey Is Nothing OrElse Not Directory.Exists(dlg.InitialDirectory) Then dlg.InitialDirectory = Directory.GetCurrentDirectory

                If regKey IsNot Nothing Then regKey.Close()

                ' The default name is "WGPaymentsFromAcc_" plus the current month, day, hour and
                ' minute as MMdd_HHmm, so exports in different minutes get different names.
                dlg.FileName = "WGPaymentsFromAcc_" & Format(DateTime.Now, "MMdd_HHmm")

                dlg.DefaultExt = ".xml" ' Default file extension
                dlg.Filter = "XML Files (.xml)|*.xml" ' Filter files By extension

                If dlg.ShowDialog Then
                    Dim filename = dlg.FileName
                    ' CreateSubKey opens or creates the key, so the folder is remembered even on
                    ' first use.
                    regKey = Registry.CurrentUser.CreateSubKey(Core.SettingsHelper.RegistryKey)
                    regKey.SetValue("ExportDirectory", Path.GetDirectoryName(filename))
                    regKey.Close()
                    Return filename
                End If
            Catch ex As Exception
                ' Errors from the registry or the dialog are swallowed here, and the caller sees
                ' them as a cancel.
                Return ""
            End Try
            Return ""
        End Function

#End Region

    End Class

End Namespace

' Opens report windows filtered to a single material, partner or document, lets the user pick a
' wage payment document to turn into cash-out documents, and imports documents and directory
' records from an XML exchange file. The material and partner report paths work the same way: a
' ModalBrowser over a list view returns a row, and that row's value member chooses a case in a
' Select Case. Each case builds a report view, sets its access flag and a filter code, and shows
' it. For import, BrowseXmlFile picks a file and remembers its folder in the current user's
' registry. ImportDataFromASTrade6 then hands each child of the exchange root to a BOS.CS import
' method, passing the same LocalID and LocalISN variables to every call and appending results to
' lists the caller owns. The UI entry points send errors to Settings.ErrorHandler, while the
' import function rethrows them as ASException.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects.DBFacade
Imports QuataVik.Accountant.BusinessObjects.Common
Imports System.Collections.Generic
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.CommonServices
Imports System.Xml.Linq
Imports System.IO
Imports System.Text

Partial Friend Module modDocumentWindow

#Region " Tools "

    ''' <summary>
    ''' Needs two permissions: the salary documents journal and the cash output order. It lets the
    ''' user pick a wage payment document in a journal limited to the current wage period, loads
    ''' that document and builds cash-out documents from it, either split by employee or as a single
    ''' document.
    ''' </summary>
    Private Sub CreateCashOutDocsInner(Optional ByVal isByEmployees As Boolean = False)

        Try
            ' AndAlso skips the cash order check once the journal check fails. A denied user gets
            ' the AccessDenied exception, which the Catch below passes to Settings.ErrorHandler,
            ' so callers never see it.
            If BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.WGDocumentsJournal, True) AndAlso BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.CashOutputOrder, False) Then
                Dim WageCalcDate As Date

                WageCalcDate = BOS.Params().WgCalcDate
                Dim ReportView As DocumentsJournalDataView
                ReportView = New DocumentsJournalDataView("WGPAYMENTS", "", CommonConst.TaxInvoiceTypes.ReturnBase, False)

                ' The range runs from the first day of the wage calculation month to the 15th of
                ' the next month. For December, Month + 1 is 13, which DateSerial carries into
                ' January 15 of the following year.
                ReportView.DateBegin = DateSerial(WageCalcDate.Year, WageCalcDate.Month, 1)
                ReportView.DateEnd = DateSerial(WageCalcDate.Year, WageCalcDate.Month + 1, 15)
                ReportView.DialogOwnerWindow = Settings.HostingEnvironment
                Dim Catalog As IDataView = ReportView

                ' If this dialog returns False, the routine ends without opening the browser.
                If Catalog.ShowDialog(True, True) Then
                    Dim ModalBrowser As ModalBrowser

                    ModalBrowser = New ModalBrowser(ReportView, False)
                    ModalBrowser.Owner = Settings.HostingEnvironment
                    ModalBrowser.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
                    If ModalBrowser.Show(False) Then
                        Dim DocumentISN As Guid
                        ' The key of the selected row is the document ISN. An empty Guid means no
                        ' usable row, so nothing is loaded.
                        DocumentISN = Catalog.KeyMember(ModalBrowser.SelectedRowIndex)
                        If DocumentISN <> Guid.Empty Then
                            If isByEmployees Then
                                CreateNewCashOutDocsByEmplCommon(BOS.CS().LoadDocument(DocumentISN, False))
                            Else
                                ' The single-document path passes empty strings and zero amounts
                                ' for the remaining arguments. Only the loaded document drives the
                                ' result.
                                CreateNewCashOutDocCommon(BOS.CS().LoadDocument(DocumentISN, False), "", 0D, 0D, "")
                            End If
                        End If
                    End If
                End If
            Else
                Throw New ASException(QuataVik.Core.Resources.AccessDenied)
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
#End Region 'Tools

#Region " Reports "

    ''' <summary>
    ''' Lists the material reports in a modal browser owned by OwnerWindow, then opens the chosen
    ''' one filtered to GoodCode. Cancelling does nothing. Exceptions raised while building the
    ''' chosen report also end up in Settings.ErrorHandler, because CreateMaterialReport has no
    ''' handler of its own.
    ''' </summary>
    Friend Sub MaterialReports(ByVal GoodCode As String, ByVal OwnerWindow As Windows.Window)
        Try
            Dim MaterialReportsDV As IDataView = New MaterialReportsDataView
            Dim MaterialReportsMB As New ModalBrowser(MaterialReportsDV, False)
            MaterialReportsMB.Owner = OwnerWindow
            MaterialReportsMB.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen

            If MaterialReportsMB.Show(False) Then
                ' The value member is converted with CInt and compared against
                ' NavigationBarCommands values. A value that no Case matches opens no report and
                ' raises no error.
                CreateMaterialReport(CInt(MaterialReportsDV.ValueMember(MaterialReportsMB.SelectedRowIndex)), GoodCode)
            End If

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each case creates its report view, takes AllowOperation from the materials subsystem
    ''' permission for the same command, sets MaterialCode, and shows the report as a child window.
    ''' An unmatched ReportType falls through silently.
    ''' </summary>
    Private Sub CreateMaterialReport(ByVal ReportType As Integer, ByVal MTCode As String)
        Select Case ReportType
            Case NavigationBarCommands.MTAvailability
                Dim Report As New MTAvailabilityDataView(Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTAvailability, False)
                Report.MaterialCode = MTCode
                Report.Show(True, True)
            Case NavigationBarCommands.MTTurnOvers
                Dim Report As New MTTurnOversDataView(Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTurnOvers, False)
                Report.MaterialCode = MTCode
                ' Only the turnovers report sets SubTotalType, and here it is cleared to an empty
                ' string.
                Report.SubTotalType = ""
                Report.Show(True, True)
            Case NavigationBarCommands.MTTAccount
                Dim Report As New MTTAccountReportViewer(False, False, Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTTAccount, False)
                Report.MaterialCode = MTCode
                Report.Show(True, True)
            Case NavigationBarCommands.MTOperationsJournal
                Dim Report As New MTOperationsJournalDataView(Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, False)
                Report.MaterialCode = MTCode
                Report.Show(True, True)
            Case NavigationBarCommands.SalesJournal
                ' The sales journal is also checked against the materials subsystem, not the
                ' accountant one.
                Dim Report As New SalesJournalDataView
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.SalesJournal, False)
                Report.MaterialCode = MTCode
                Report.Show(True, True)
        End Select
    End Sub

    ''' <summary>
    ''' Follows the same browse-then-dispatch pattern as MaterialReports, with partner reports and
    ''' PartCode as the filter.
    ''' </summary>
    Friend Sub PartnerReports(ByVal PartCode As String, ByVal OwnerWindow As Windows.Window)
        Try
            Dim PartnerReportsDV As IDataView = New PartnerReportsDataView
            Dim PartnerReportsMB As New ModalBrowser(PartnerReportsDV, False)
            PartnerReportsMB.Owner = OwnerWindow
            PartnerReportsMB.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen

            If PartnerReportsMB.Show(False) Then
                CreatePartnerReport(CInt(PartnerReportsDV.ValueMember(PartnerReportsMB.SelectedRowIndex)), PartCode)
            End If

        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Permissions here come from the accountant subsystem. The remains and turnovers reports both
    ''' fix ReportCurrTypes and SyntAccBalanceTypes to "1". The T-account report sets only
    ''' ReportCurrTypes, and the two journals set neither.
    ''' </summary>
    Private Sub CreatePartnerReport(ByVal ReportType As Integer, ByVal PartCode As String)
        Select Case ReportType
            Case NavigationBarCommands.PartnersRemains
                Dim Report As New PartnersRemainsDataView(False, Nothing, Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersRemains, False)
                Report.PartnerCode = PartCode
                Report.ReportCurrTypes = "1"
                Report.SyntAccBalanceTypes = "1"
                Report.ShowNames = True
                Report.Show(True, True)
            Case NavigationBarCommands.PartnersTurnOvers
                Dim Report As New PartnersTurnOverDataView(False, Nothing, Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersTurnOvers, False)
                Report.PartnerCode = PartCode
                Report.ReportCurrTypes = "1"
                Report.SyntAccBalanceTypes = "1"
                Report.ShowNames = True
                Report.Show(True, True)
            Case NavigationBarCommands.PartnerTAccount
                Dim Report As New TAccountReportViewer(True, False, False, Nothing, False, False, False)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnerTAccount, False)
                Report.PartnerCode = PartCode
                Report.ReportCurrTypes = "1"
                Report.Show(True, True)
            Case NavigationBarCommands.PartnersTransactionsJournal
                Dim Report As New TransactionsJournalDataView(True, False, True, True, Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersTransactionsJournal, False)
                ' Both the debit and credit partner filters get the same code, with
                ' PartnerCodeSign set to False.
                Report.PartnerCodeDb = PartCode
                Report.PartnerCodeCr = Report.PartnerCodeDb
                Report.PartnerCodeSign = False
                Report.Show(True, True)
            Case NavigationBarCommands.PartnersDraftEntriesJournal
                ' This case differs from the transactions journal above only in the second
                ' constructor argument and the DocState filter set below.
                Dim Report As New TransactionsJournalDataView(True, True, True, True, Nothing)
                Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.AccountantSS, NavigationBarCommands.PartnersDraftEntriesJournal, False)
                Report.PartnerCodeDb = PartCode
                Report.PartnerCodeCr = Report.PartnerCodeDb
                Report.PartnerCodeSign = False
                ' DocState takes the draft state as a string, limiting this journal to draft
                ' documents.
                Report.DocState = CStr(Core.DocumentStates.DraftState)
                Report.Show(True, True)
        End Select
    End Sub

    ''' <summary>
    ''' Opens a report limited to one document's ISN, passing a type-date-number description of that
    ''' document to the view. Unlike the other reports here, the child-window flag comes from
    ''' isOpenAsChild, which defaults to False. The permission subsystem changes per case:
    ''' materials, salary, fixed assets or short-life items. An unmatched ReportType opens nothing.
    ''' </summary>
    Friend Sub ShowDocReportByISN(ByVal ReportType As Integer, ByVal Doc As Document, Optional ByVal isOpenAsChild As Boolean = False)
        Try
            Select Case ReportType
                Case NavigationBarCommands.SalesJournal
                    Dim Report As New SalesJournalByISNDataView(Doc.ISN, BOS.CS.GetDocumentDescription(Doc, DocumentDescriptionMode.TypeDateNum))
                    Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.SalesJournal, False)
                    Report.Show(True, isOpenAsChild)
                Case NavigationBarCommands.MTOperationsJournal
                    Dim Report As New MTOperationsJournalByISNDataView(Doc.ISN, BOS.CS.GetDocumentDescription(Doc, DocumentDescriptionMode.TypeDateNum))
                    Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.MaterialsSS, NavigationBarCommands.MTOperationsJournal, False)
                    Report.Show(True, isOpenAsChild)
                Case NavigationBarCommands.HR_OperationsJournal
                    Dim Report As New HROperationsJournalByISNDataView(Doc.ISN, BOS.CS.GetDocumentDescription(Doc, DocumentDescriptionMode.TypeDateNum))
                    Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.SalarySS, NavigationBarCommands.HR_OperationsJournal, False)
                    Report.Show(True, isOpenAsChild)
                Case NavigationBarCommands.FAByOperReport
                    Dim Report As New FAOperReportByISNDataView(Doc.ISN, BOS.CS.GetDocumentDescription(Doc, DocumentDescriptionMode.TypeDateNum))
                    Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.FixedAssetsSS, NavigationBarCommands.FAByOperReport, False)
                    Report.Show(True, isOpenAsChild)
                Case NavigationBarCommands.QWOperationsJournal
                    Dim Report As New QWOperationsJournalByISNDataView(Doc.ISN, BOS.CS.GetDocumentDescription(Doc, DocumentDescriptionMode.TypeDateNum))
                    Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.ShortLifeItemsSS, NavigationBarCommands.QWOperationsJournal, False)
                    Report.Show(True, isOpenAsChild)
                Case NavigationBarCommands.WGEntries
                    Dim Report As New WEntriesByISNDataView(Doc.ISN, BOS.CS.GetDocumentDescription(Doc, DocumentDescriptionMode.TypeDateNum))
                    Report.AllowOperation = BOS.CSBase.AllowOperationOrView(SubSystemTypes.SalarySS, NavigationBarCommands.WGEntries, False)
                    Report.Show(True, isOpenAsChild)
            End Select
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the documents journal for StartDate to EndDate, set to jump to DocISN. Access comes
    ''' from BOS.UserAccess on the all-documents journal rather than from AllowOperationOrView.
    ''' ReportType uses the same "ALLDOCUMENT" default as DocTypeToVisibleType.
    ''' </summary>
    Friend Sub JumpToDocInJournal(ByVal DocISN As Guid, ByVal DocType As DocumentType, ByVal StartDate As Date, ByVal EndDate As Date, Optional ByVal ReportType As String = "ALLDOCUMENT")
        Try
            Dim Report As New DocumentsJournalDataViewWithJumpTo(DocISN, DocType, StartDate, EndDate, ReportType)
            Report.AllowOperation = BOS.UserAccess(SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal, False)
            Report.Show(True, True)
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a document type to the two-digit code that the journal's document types list
    ''' (DocumentTypesDataProvider) gives it for the report type, the code the journal's DocType
    ''' parameter holds. A type the list does not hold for the report type returns an empty string.
    ''' </summary>
    Friend Function DocTypeToVisibleType(ByVal DocType As DocumentType, Optional ByVal ReportType As String = "ALLDOCUMENT") As String
        ' The provider runs with no arguments, and the first row whose fType equals DocType
        ' supplies the code. If several rows share a type, the earliest one wins.
        Dim row = BOS.Data().GetDocumentTypesDataProviderInnerDir(False, ReportType).Execute(Nothing).FirstOrDefault(Function(r) r.fType = DocType)
        Return If(row Is Nothing, "", row.fCode)
    End Function
#End Region 'Reports
    ''' <summary>
    ''' Returns False only when no file was chosen, and True otherwise, even if nothing was
    ''' imported. Document elements set Directory to False, while directory elements (groups, goods,
    ''' complect parts, partner types, partners) leave it unchanged, so the caller must set it
    ''' before calling. RepHeadersFooters receives the file name first, then LocalISN, then LocalID
    ''' as strings.
    ''' </summary>
    Friend Function ImportDataFromASTrade6(ByVal RepHeadersFooters As List(Of String), ByVal RepRows As List(Of ImportFromOldTradeRepRow), ByRef Directory As Boolean) As Boolean
        Dim FileName As String = ""
        Dim LocalID As Long = 0
        Dim LocalISN As Long = 0
        Try

            FileName = BrowseXmlFile()
            ' The name is added before the blank check, so a cancelled dialog still adds an empty
            ' entry to RepHeadersFooters.
            RepHeadersFooters.Add(FileName)
            If String.IsNullOrWhiteSpace(FileName) Then
                Return False
            Else

                Dim XmlDoc = New XDocument
                ' The text is decoded with Encoding.Default unless a byte order mark says
                ' otherwise. Because XDocument loads from a TextReader, the encoding named in the
                ' XML declaration does not change the decoding.
                Using XmlReader = New StreamReader(FileName, Encoding.Default)
                    XmlDoc = XDocument.Load(XmlReader)
                    ' XDocument.Elements() yields only the root element, so this loop runs at
                    ' most once. A file whose root is not named CommonConstants.Exchange
                    ' imports nothing, still returns True, and adds only the file name to
                    ' RepHeadersFooters.
                    For Each element As XElement In XmlDoc.Elements()
                        If element.Name.LocalName = CommonConstants.Exchange Then
                            ' Children are handled in file order. An element whose name matches no
                            ' Case is skipped.
                            For Each item As XElement In element.Elements()
                                Select Case item.Name.LocalName
                                    ' The plain, GE and retail variants of these element names all
                                    ' go to the same sale-document import.
                                    Case CommonConst.XMLImportObjects.MTInvoice, CommonConst.XMLImportObjects.MTInvoiceGE, CommonConst.XMLImportObjects.MTInvoiceRetail, CommonConst.XMLImportObjects.MTBill, CommonConst.XMLImportObjects.MTBillGE
                                        BOS.CS.XMLImportTradeSaleDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    Case CommonConst.XMLImportObjects.CashIn
                                        BOS.CS.XMLImportTradeCashInDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False

                                    Case CommonConst.XMLImportObjects.CashOut
                                        BOS.CS.XMLImportTradeCashOutDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    Case CommonConst.XMLImportObjects.MTExpense
                                        BOS.CS.XMLImportTradeMTExpenseDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    Case CommonConst.XMLImportObjects.MTMove, CommonConst.XMLImportObjects.MTMoveGE
                                        BOS.CS.XMLImportTradeMTMoveDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    Case CommonConst.XMLImportObjects.MTIncome, CommonConst.XMLImportObjects.MTIncomeRetail, CommonConst.XMLImportObjects.MTIncomeGE, CommonConst.XMLImportObjects.MTIncomeRetailGE
                                        BOS.CS.XMLImportTradeMTIncomeDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    Case CommonConst.XMLImportObjects.MTOverheadExp
                                        BOS.CS.XMLImportTradeMTOverheadExpenseDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    Case CommonConst.XMLImportObjects.MTReturnFromCustomer
                                        BOS.CS.XMLImportTradeMTReturnFromCustomerDoc6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    Case CommonConst.XMLImportObjects.MTComplectation
                                        BOS.CS.XMLImportComplectation6(item, RepRows, LocalID, LocalISN)
                                        Directory = False
                                    ' The directory imports from here down do not touch Directory,
                                    ' so a file holding only directory records leaves the caller's
                                    ' value as it was.
                                    Case CommonConst.XMLImportObjects.MTGroup 'Groups
                                        BOS.CS.XMLImportMTGroups6(item, RepRows, LocalID, LocalISN)

                                    Case CommonConst.XMLImportObjects.MTomObjects, CommonConst.XMLImportObjects.MTomObjectGE  'Goods
                                        BOS.CS.XMLImportMaterialOrService6(item, RepRows, LocalID, LocalISN)

                                    Case CommonConst.XMLImportObjects.MTComplectPart
                                        BOS.CS.XMLImportComplectPart6(item, RepRows, LocalID, LocalISN)

                                    Case CommonConst.XMLImportObjects.PartnerType
                                        BOS.CS.XMLImportPartnerType6(item, RepRows, LocalID, LocalISN)

                                    Case CommonConst.XMLImportObjects.Partner

                                        BOS.CS.XMLImportPartner6(item, RepRows, LocalID, LocalISN)
                                End Select
                            Next
                            ' These are appended once, after every child has been processed, so
                            ' they hold the values left by the last import call.
                            RepHeadersFooters.Add(CStr(LocalISN))
                            RepHeadersFooters.Add(CStr(LocalID))
                        End If
                    Next
                End Using

            End If
            Return True
        Catch ex As Exception
            ' Only the message is kept. The original exception type and stack trace are lost to
            ' the caller.
            Throw New ASException(ex.Message)

        End Try
    End Function


    ''' <summary>
    ''' Returns the full path of the chosen XML file. It returns an empty string on cancel or on any
    ''' exception, including registry failures. The last used folder is read from, and saved back
    ''' to, the "ImportDirectory" value under SettingsHelper.RegistryKey in the current user's hive.
    ''' </summary>
    Public Function BrowseXmlFile() As String
        Try
            Dim DialogRes As Boolean?
            Dim InitDirectory As String
            Dim dlg As New Microsoft.Win32.OpenFileDialog
            Dim RegistryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If RegistryKey IsNot Nothing Then
                ' The current directory is the default when the value is absent. A stored value
                ' that is not a string makes DirectCast throw, and the Catch then returns ""
                ' without showing the dialog.
                InitDirectory = DirectCast(RegistryKey.GetValue("ImportDirectory", IO.Directory.GetCurrentDirectory), String)
                dlg.InitialDirectory = InitDirectory
            End If
            ' Falls back to the current directory both when the key is missing and when the stored
            ' folder no longer exists.
            If RegistryKey Is Nothing OrElse Not IO.Directory.Exists(dlg.InitialDirectory) Then
                dlg.InitialDirectory = IO.Directory.GetCurrentDirectory
            End If
            If RegistryKey IsNot Nothing Then
                RegistryKey.Close()
            End If

            dlg.DefaultExt = ".xml" ' Default file extension
            dlg.Filter = "XML Files (.xml)|*.xml"
            DialogRes = dlg.ShowDialog
            ' ShowDialog returns a nullable Boolean. In a VB If condition, a Nothing result counts
            ' as False, so it is treated as a cancel.
            If DialogRes Then
                Dim FullFileName As String = dlg.FileName

                If Not String.IsNullOrWhiteSpace(FullFileName) Then
                    ' CreateSubKey opens the key for writing and creates it if absent, so the
                    ' folder is remembered even on the first import.
                    RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                    RegistryKey.SetValue("ImportDirectory", IO.Path.GetDirectoryName(FullFileName))
                    RegistryKey.Close()
                End If
                Return FullFileName
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Passes straight through to BOS.CS, with no error handling at this level.
    ''' </summary>
    Friend Function GetDefaultStorageCode() As String
        Return BOS.CS.GetDefaultStorageCode
    End Function

    ''' <summary>
    ''' Passes the address unchanged to BOS.CS and returns whatever storage code it yields.
    ''' </summary>
    Friend Function GetStorageCodeByAddress(ByVal Address As String) As String
        Return BOS.CS.GetStorageCodeByAddress(Address)
    End Function

End Module

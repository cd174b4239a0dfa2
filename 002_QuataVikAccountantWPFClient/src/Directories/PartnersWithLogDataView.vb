' Shows a grid of partner records with their last-change user and time, and runs the partner
' commands behind that grid's buttons and context menu. The constructor chooses a data provider,
' which can be limited to B2B supplier partners, defines the columns and, when editing is allowed,
' loads the partner extension definition. The single-row commands read the focused row of
' Main.CurrentViewPanel, open a Partner by PartID in a window or a linked view, and tag it with
' the panel Id. The batch commands walk the selected rows, store each partner in its own
' transaction, collect failures in an error viewer, and then refresh those rows in the panel.
' InitContextFunctions builds the menu from the user's access rights and wires in the private
' handlers below.
Imports System.Windows
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.GE
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.Reports
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.GE
Imports QuataVik.Core.UI.GE.GE

Namespace Directories
    Public Class PartnersWithLogDataView
        Inherits DataView(Of PartnersRow, BusinessObjectsServer)
        ''' <summary>
        ''' Computed once in the constructor and returned unchanged by DialogSupported.
        ''' </summary>
        Private mDialogSupported As Boolean
        ''' <summary>
        ''' Setting onlyB2BSupplierPartners to True gives a B2B-only provider and adds a suffix to
        ''' the caption. VB runs field initializers right after MyBase.New, so the False initializer
        ''' of showOnlyB2BSupplierPartners runs before its assignment here and does not overwrite
        ''' it.
        ''' </summary>
        Public Sub New(Optional ByVal onlyB2BSupplierPartners As Boolean = False)
            MyBase.New()
            ' The parameters dialog is supported only when at least one saved definition exists
            ' for the "Partners" group.
            mDialogSupported = Main.BOS.CS.GetDataViewDefinitionsCount(DataViewGroup) > 0
            DataProvider = Main.BOS.Data.GetPartnersWithLogDataProvider(onlyB2BSupplierPartners)
            showOnlyB2BSupplierPartners = onlyB2BSupplierPartners
            ' The order of the Add calls sets the column order. Caption and TypeCaption both use
            ' the Name header, and PartnerFullCaption and FullCaption both use the FullCaption
            ' header.
            With Columns
                .Add("PartCode", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("PartnerFullCaption", Core.Resources.FullCaption)
                .Add("TaxCode", Core.Resources.OptionsTaxCode)
                .Add("Type", Core.Resources.Group)
                .Add("TypeCaption", Core.Resources.Name)
                .Add("SettlAcc", Core.Resources.SettlementAccount)
                .Add("Foreign", Accountant.BusinessObjects.Resources.ForeignPartner)
                .Add("VATPayer", Accountant.BusinessObjects.Resources.VATPayer)
                .Add("Address", Core.Resources.LegalAddresses)
                .Add("BusinessAddress", Core.Resources.BusinessAddresses)
                .Add("ManagerFIO", Core.Resources.ManagerFIO)
                .Add("ManagerPost", Core.Resources.ManagerPost)
                .Add("ChiefaccFIO", Core.Resources.ChAccFIO)
                .Add("ChiefaccPost", Core.Resources.AccountantPost)
                .Add("MainAIM", Core.Resources.PaymentMainAim)
                .Add("Phone", Core.Resources.PhoneNumber)
                .Add("Email", Core.Resources.EMailShort)
                ' The PartStateRegister column exists only under the Armenia localization, so
                ' other localizations show one column fewer.
                If SettingsHelper.Localization = Localizations.Armenia Then
                    .Add("PartStateRegister", Accountant.BusinessObjects.Resources.PartStateRegister)
                End If
                .Add("FullCaption", Core.Resources.FullCaption)
                .Add("Contract", Core.Resources.Contract)
                .Add("ContractDate", Core.Resources.ContractDate)
                .Add("SaleDiscountPercent", Accountant.BusinessObjects.Resources.SaleDiscountPercent)
                .Add("UserName", Core.Resources.UserName)
                ' The format shows day, month and two-digit year separated by slashes, then the
                ' hour without a leading zero, minutes and seconds on a 24-hour clock.
                .Add("ChangeDate", Core.Resources.LastChange).Format = "dd/MM/yy H:mm:ss"
            End With

            ' AllowEdit is read once, here. If it is False at construction, mDocExtensionDef stays
            ' Nothing and the extension group edit command is never offered.
            If AllowEdit Then mDocExtensionDef = Main.BOS.MetaDataInfo.GetDocumentExtensionDefinition("Partner")
        End Sub

        ''' <summary>
        ''' When the schema has no extension name, the built-in caption is used; with the B2B flag
        ''' it becomes Partners, then " ( ", then the B2BMTList text, then " ). When an extension
        ''' name is present, the schema's own caption is used instead.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                If showOnlyB2BSupplierPartners Then
                    Return Core.Resources.Partners & " ( " & Core.Resources.B2BMTList & " ) "
                Else
                    Return Core.Resources.Partners
                End If
            Else
                Return DataProvider.Schema.Caption
            End If
        End Function

        ''' <summary>
        ''' The dialog window takes this Name. The constructor passes DataViewGroup to the
        ''' definition count.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "Partners"
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "Partners"
            End Get
        End Property

        ''' <summary>
        ''' Add, Edit, Delete, CreateCopy and Export all return AllowOperation, so one flag controls
        ''' every changing operation. View and DocumentHistory always return True.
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

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Accounting_Lists_Partners"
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
        Public Overrides ReadOnly Property AllowCreateCopy As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Set only in the constructor and read only by Caption.
        ''' </summary>
        Private showOnlyB2BSupplierPartners As Boolean = False

        ''' <summary>
        ''' PartCode ascending is applied only when the user has not chosen a sort, so a user's sort
        ''' order survives reloads.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then .ColumnSortOrder("PartCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End With
        End Sub

        ''' <summary>
        ''' Opens an editor on a new, unsaved Partner. The panel Id is attached only when a panel
        ''' exists.
        ''' </summary>
        Public Overrides Sub Add()
            Dim window = New PartnerDocumentWindow With {.Doc = New Partner(Main.BOS)}
            If Main.CurrentViewPanel IsNot Nothing Then window.dvpID = Main.CurrentViewPanel.Id
            window.Show(False)
        End Sub

        ''' <summary>
        ''' Does nothing when there is no panel or no focused row. Otherwise it loads the partner by
        ''' PartID and opens it with Show(False).
        ''' </summary>
        Public Overrides Sub Edit()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim window = New PartnerDocumentWindow With {.Doc = New Partner(Main.BOS, currentRow.PartID, True)}
                    window.dvpID = Main.CurrentViewPanel.Id
                    window.Show(False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Differs from Edit only in passing True to Show.
        ''' </summary>
        Public Overrides Sub View()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim window = New PartnerDocumentWindow With {.Doc = New Partner(Main.BOS, currentRow.PartID, True)}
                    window.dvpID = Main.CurrentViewPanel.Id
                    window.Show(True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The window receives a clone of the loaded partner, so the record that was copied stays
        ''' untouched.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim objToCopy = New Partner(Main.BOS, currentRow.PartID, True)
                    Dim window = New PartnerDocumentWindow With {.Doc = objToCopy.Clone()}
                    window.dvpID = Main.CurrentViewPanel.Id
                    window.Show(False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The default button is No. After a confirmed delete, Update is called with the deleted
        ''' PartID to refresh that row in the panel.
        ''' </summary>
        Public Overrides Sub Delete()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim objToDel = New Partner(Main.BOS, currentRow.PartID, True)
                    Dim q1 = False
                    ' q1 is then read to choose the prompt. When it is True, the prompt is the
                    ' remains warning formatted with the partner code; otherwise it is the
                    ' standard delete confirmation.
                    objToDel.ValidateDelete(q1)
                    If Core.UI.MessageBox.Show(If(q1, String.Format(Accountant.BusinessObjects.Resources.ValidatePartHaveZRemains, objToDel.PartCode), String.Format(Core.Resources.ConfRecordDel, objToDel.PartCode)), CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        objToDel.Delete(False)
                        Main.CurrentViewPanel.Update(objToDel.PartID, True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opens the change log view for the focused partner, keyed by PartID.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim logDataView = New DirectoriesLogDataView(1, currentRow.PartID)
                    logDataView.Show(False, True)
                End If
            End If
        End Sub

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return mDialogSupported
            End Get
        End Property

        ''' <summary>
        ''' Parameters dialog used by ShowDialog. Prepare only copies the caption, name and help id
        ''' from the owning view and adds no controls itself.
        ''' </summary>
        Private Class PartnersDialog
            Inherits DataViewParametersDialogWindow
            Private mDataView As PartnersWithLogDataView
            Public Sub New(ByVal dataView As PartnersWithLogDataView)
                MyBase.New(dataView)
                mDataView = dataView
            End Sub

            Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
                MyBase.Caption = Core.Resources.Partners
                MyBase.Name = mDataView.Name
                MyBase.HelpId = mDataView.HelpID
            End Sub
        End Class

        ''' <summary>
        ''' In refresh mode no dialog is shown and False is returned. Otherwise the modal result of
        ''' PartnersDialog is returned.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            If IsRefreshMode Then Return False
            Dim partnersDialogWindow As New PartnersDialog(Me)
            Return partnersDialogWindow.ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Opens the partner's material directory filtered by PartCode. The view is editable only
        ''' when the user holds both the Accountant Partners right and the Materials PartnersMT
        ''' right.
        ''' </summary>
        Private Sub myFuncShowPartnersMT()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim partner = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If partner IsNot Nothing Then
                    Dim dataView = New PartnersMTDataView(False)
                    dataView.PartnerCode = partner.PartCode
                    dataView.AllowOperation = Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.Partners, False) AndAlso Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.PartnersMT, False)
                    dataView.Show(False, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' One confirmation covers all selected rows. Each row is loaded, deleted, refreshed in the
        ''' panel and committed in its own transaction, so rows handled before a failing row stay
        ''' deleted.
        ''' </summary>
        Private Sub DeleteSelectedRows()
            If Main.CurrentViewPanel IsNot Nothing Then
                If Core.UI.MessageBox.Show(Core.Resources.ConfirmSelectedRowsDelete, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    ' The wait cursor stays on for the whole loop and is cleared after it.
                    Mouse.OverrideCursor = Cursors.Wait
                    For Each partRow In Main.CurrentViewPanel.GetSelectedRows(Of PartnersRow)()
                        Main.BOS.BeginTrans()
                        Dim partner = New Partner(Main.BOS, partRow.PartID, True)
                        partner.Delete(False)
                        Main.CurrentViewPanel.Update(partRow.PartID, True)
                        Main.BOS.CommitTrans()
                    Next
                    Mouse.OverrideCursor = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opens the initial remains view for the focused partner's PartID. The view is editable
        ''' only with the AnalyticsInitialRems right.
        ''' </summary>
        Private Sub myFuncShowInitRemIn()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim dataView1 = New AccountsInitialRemsDataView(True, True, True, String.Empty, currentRow.PartID)
                    dataView1.AllowOperation = Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AnalyticsInitialRems, False)
                    dataView1.Show(False, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The bank accounts view is editable only when the user holds both the
        ''' PartnerAccountsInBank right and the Partners right.
        ''' </summary>
        Private Sub myFuncPartAccInBank()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim dataView = New PartnerAccountsInBankDataView(currentRow.PartID)
                    dataView.AllowOperation = Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerAccountsInBank, False) AndAlso Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.Partners, False)
                    dataView.Show(False, True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Any exception from building the reports goes to Settings.ErrorHandler and does not
        ''' escape to the menu. Missing panels or rows return without error.
        ''' </summary>
        Private Sub myFuncPartnerReports()
            Try
                If Main.CurrentViewPanel Is Nothing Then Exit Sub
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow Is Nothing Then Exit Sub

                PartnerReports(currentRow.PartCode, Settings.HostingEnvironment)
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Opens the all-documents journal limited to the focused partner's code, with Show(True,
        ''' True) where the other linked views use Show(False, True).
        ''' </summary>
        Private Sub myFuncShowPartnerDocuments()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim dataView = New DocumentsJournalDataView("ALLDOCUMENT", String.Empty, CommonConst.TaxInvoiceTypes.ReturnBase, False)
                    dataView.AllowOperation = Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, False)
                    dataView.PartnerCode = currentRow.PartCode
                    dataView.Show(True, True)
                End If
            End If
        End Sub
        ''' <summary>
        ''' The rename happens in the WindowValidation handler, not after ShowDialog returns. The
        ''' old code is a read-only drop-down filled from the focused row, and focus starts on the
        ''' new code field.
        ''' </summary>
        Private Sub myFuncEditOnlyPartCode()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim currentRow = DirectCast(Main.CurrentViewPanel.FocusedRow, PartnersRow)
                If currentRow IsNot Nothing Then
                    Dim dialog As New DialogWindow With {.Caption = Core.Resources.EditCodeOfDirectories & " - " & Core.Resources.Partner}
                    dialog.AddDropDownControl("OldPartCode", Core.Resources.OldCode, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), True, False, False, True, -1).IsReadOnly = True
                    Dim newPartCodeElem = dialog.AddStringControl("NewPartCode", Core.Resources.NewCode, 12, True, False)
                    dialog.Value("OldPartCode") = currentRow.PartCode
                    dialog.SetFocusOnActivation = newPartCodeElem
                    AddHandler dialog.WindowValidation, AddressOf EditOnlyPartCodeValidation
                    dialog.ShowDialog()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Both codes are trimmed before comparing, so old "P01 " and new " P01" both become "P01".
        ''' That throws and is rejected like any other error.
        ''' </summary>
        Private Sub EditOnlyPartCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Try
                Dim newPartCode As String = DirectCast(dialog.Value("NewPartCode"), String).Trim()
                ' Loads the partner by its old code string, not by PartID.
                Dim partner = New Partner(Main.BOS, DirectCast(dialog.Value("OldPartCode"), String), True)
                If newPartCode = partner.PartCode.Trim() Then
                    Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
                End If
                ' The rename is committed before the panel row is refreshed, so the refresh shows
                ' the new code.
                Main.BOS.BeginTrans()
                partner.EditOnlyPartCode(newPartCode)
                Main.BOS.CommitTrans()
                If Main.CurrentViewPanel IsNot Nothing Then
                    Main.CurrentViewPanel.Update(partner.PartID, True)
                End If

            Catch ex As Exception
                Settings.ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewPartCode")
            End Try
        End Sub

        ''' <summary>
        ''' Captures the selected rows before the dialog opens, and uses that same list both for
        ''' editing and for the refresh afterwards. The refresh also covers rows whose store failed.
        ''' </summary>
        Protected Sub EditSelected()
            Dim currentRows = Main.CurrentViewPanel.GetSelectedRows(Of PartnersRow)()
            Dim errorRepViewer As New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "GroupEditpartners") 'создание формы для вывода ошибок
            Dim dialog As New DialogWindow With {
                    .Caption = Core.Resources.EditSelected,
                    .Name = "EditSelectedPartners"
            }
            ' The control-order list is captured by the lambda, so GroupEditDialogValidation sees
            ' the same order the controls were added in.
            Dim changeOrderControls As List(Of String) = AddControlsInEditSelectedDialog(dialog)
            AddHandler dialog.WindowValidation, Sub() GroupEditDialogValidation(dialog, changeOrderControls)
            If dialog.ShowDialog Then
                Mouse.OverrideCursor = Cursors.Wait
                For Each partnerRow In currentRows
                    ' Each partner is loaded fresh by PartID. Its failure is recorded and does not
                    ' stop the loop.
                    EditOnepartner(dialog, New Partner(Main.BOS, partnerRow.PartID, True), errorRepViewer)
                Next
                Mouse.OverrideCursor = Nothing

                ' The error viewer opens only when at least one partner failed.
                If errorRepViewer.HasErrors Then
                    errorRepViewer.Show(False, True)
                End If

                For Each partnerRow In currentRows
                    Main.CurrentViewPanel.Update(partnerRow.PartID, True)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Adds the change-demand controls Group, Foreign, VATPayer and SaleDiscountPercent. The
        ''' names are recorded in that same order; ApplyValuesFromEditSelectedDialog reads the
        ''' controls by these same names.
        ''' </summary>
        Private Function AddControlsInEditSelectedDialog(ByVal dialog As DialogWindow) As List(Of String)
            'запоминаем порядок контролов, для последующей фильтрации в групповом редактировании
            Dim changeOrderControls As New List(Of String)({"Group"})
            DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "Group", Core.Resources.Group, New PartnerGroupDataView("", True), False, True, False, True, -1, Nothing, True)
            changeOrderControls.Add("Foreign")
            DialogChangeDemandControls.AddChangeDemandBooleanControl(dialog, "Foreign", Accountant.BusinessObjects.Resources.ForeignPartner, False, Nothing)
            changeOrderControls.AddRange(New String() {"VATPayer", "SaleDiscountPercent"})
            DialogChangeDemandControls.AddChangeDemandBooleanControl(dialog, "VATPayer", Accountant.BusinessObjects.Resources.VATPayer, False, Nothing)
            DialogChangeDemandControls.AddChangeDemandNumericControl(dialog, "SaleDiscountPercent", Accountant.BusinessObjects.Resources.SaleDiscountPercent, 5, 2, False, True, True, False, Nothing)
            Return changeOrderControls
        End Function

        ''' <summary>
        ''' The dialog values are applied before the transaction starts, so a failure there leaves
        ''' no transaction open. That is why the rollback is guarded by ActiveTrans. Stores are
        ''' flagged as group edits and logged with the EditSelected text.
        ''' </summary>
        Private Sub EditOnepartner(ByVal dialog As DialogWindow, ByVal partner As Partner, ByVal errorRepViewer As EnumerateErrorsReportViewer)
            Try
                ApplyValuesFromEditSelectedDialog(dialog, partner)
                Main.BOS.BeginTrans()
                partner.Store(New StoreRequest With {
                        .IsGroupEdited = True,
                        .DocLogComment = Core.Resources.EditSelected
                })
                Main.BOS.CommitTrans()
            Catch ex As Exception
                If Main.BOS.ActiveTrans Then Main.BOS.RollBackTrans()
                ' The error is added with Guid.Empty and True.
                errorRepViewer.AddError(ex, Guid.Empty, True)
            End Try
        End Sub

        ''' <summary>
        ''' Only fields the user marked as changed are copied. For example, if only VATPayer is
        ''' marked, Type, Foreign and SaleDiscountPercent keep their stored values.
        ''' </summary>
        Private Sub ApplyValuesFromEditSelectedDialog(ByVal dialog As DialogWindow, ByVal partner As Partner)
            With partner
                If DialogChangeDemandControls.IsFieldChanged(dialog, "Group") Then
                    .Type = CStr(dialog.Value("Group"))
                End If
                If DialogChangeDemandControls.IsFieldChanged(dialog, "Foreign") Then
                    .Foreign = CBool(dialog.Value("Foreign"))
                End If
                If DialogChangeDemandControls.IsFieldChanged(dialog, "VATPayer") Then
                    .VATPayer = CBool(dialog.Value("VATPayer"))
                End If
                If DialogChangeDemandControls.IsFieldChanged(dialog, "SaleDiscountPercent") Then
                    .SaleDiscountPercent = CDec(dialog.Value("SaleDiscountPercent"))
                End If
            End With
        End Sub

        ''' <summary>
        ''' When this is Nothing, PartnerExtensionsGroupEdit does nothing and its menu item is not
        ''' added.
        ''' </summary>
        Private mDocExtensionDef As DocumentExtensionDefinition
        ''' <summary>
        ''' Rebuilt on every extension group edit and shared by dialog construction, validation and
        ''' applying the values. It must stay filled until the last partner has been stored.
        ''' </summary>
        Private mExtensionDataItems As List(Of DataItem)

        ''' <summary>
        ''' Uses the selected rows when any are selected; otherwise it uses the focused row alone.
        ''' </summary>
        Private Sub PartnerExtensionsGroupEdit()
            If mDocExtensionDef IsNot Nothing Then
                Dim currentRows As New List(Of PartnersRow)
                Dim errorRepViewer As New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "PartnerExtensionsGroupEdit") 'создание формы для вывода ошибок
                Dim dialog = New DialogWindow
                ' The handler is attached before the list is filled. This works because
                ' GroupEditExtDialogValidation reads mExtensionDataItems only when validation
                ' runs.
                AddHandler dialog.WindowValidation, AddressOf GroupEditExtDialogValidation
                With Main.CurrentViewPanel
                    If .GetSelectedAny Then
                        currentRows = .GetSelectedRows(Of PartnersRow)()
                    Else
                        currentRows.Add(DirectCast(.FocusedRow, PartnersRow))
                    End If
                End With
                dialog.Caption = Core.Resources.EditSelected
                dialog.Name = "PartnerExtensionsGroupEdit"
                mExtensionDataItems = New List(Of DataItem)

                ' Builds the dialog controls from the extension definition and fills
                ' mExtensionDataItems, which validation and EditOnePartnerExt then use.
                MetaDataModule.ConstructExtensionUIDialog(mDocExtensionDef, mExtensionDataItems, dialog, Core.Resources.Partners)

                If dialog.ShowDialog Then
                    Mouse.OverrideCursor = Cursors.Wait
                    For Each partnerRow In currentRows
                        EditOnePartnerExt(New Partner(Main.BOS, partnerRow.PartID, True), dialog, errorRepViewer)
                    Next
                    Mouse.OverrideCursor = Nothing

                    If errorRepViewer.HasErrors Then
                        errorRepViewer.Show(False, True)
                    End If

                    ' All listed rows are refreshed after the loop, including rows that failed.
                    For Each partnerRow In currentRows
                        Main.CurrentViewPanel.Update(partnerRow.PartID, True)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Delegates validation to MetaDataModule with the data items built for the current dialog.
        ''' </summary>
        Private Sub GroupEditExtDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            MetaDataModule.CheckGroupEditExtDialogValidation(mExtensionDataItems, dialog, args)
        End Sub

        ''' <summary>
        ''' Follows the same pattern as EditOnepartner: values are applied outside the transaction
        ''' and a rollback happens only if one is active. Here only the exception message is
        ''' recorded.
        ''' </summary>
        Private Sub EditOnePartnerExt(ByVal partnerDoc As Partner, ByVal dialog As DialogWindow, ByVal errorRepViewer As EnumerateErrorsReportViewer)
            Try
                'применяем расширения
                MetaDataModule.ApplyExtensionValuesFromDialog(partnerDoc, mExtensionDataItems, dialog)
                Main.BOS.BeginTrans()
                partnerDoc.Store(New StoreRequest With {.DocLogComment = Core.Resources.DocExtensionsGroupEdit})
                Main.BOS.CommitTrans()
            Catch ex As Exception
                If Main.BOS.ActiveTrans Then Main.BOS.RollBackTrans()
                errorRepViewer.AddError(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The period defaults to the hosting environment's DateBegin and DateEnd, and the
        ''' FromJournal drop-down starts at code 1.
        ''' </summary>
        Private Sub Import_eWayBillPartners()
            Dim dialog As New DialogWindow()
            With dialog
                .Caption = QuataVik.Core.GE.Resources.Import_eWayBillPartners
                .Name = "Import_eWayBillPartners"
                .HelpId = HelpID
                Dim periodGroup = .AddHorizontalLayoutGroup(Nothing, DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, "")
                Dim DateBeginControl = .AddDateControl(periodGroup, "DateBegin", Core.Resources.DatePeriod, False, True, False)
                DateBeginControl.EditValue = Settings.HostingEnvironment.DateBegin
                Dim DateEndControl = .AddDateControl(periodGroup, "DateEnd", "", False, True, False)
                DateEndControl.EditValue = Settings.HostingEnvironment.DateEnd
                .AddSpecialDateButton(periodGroup, DateBeginControl, DateEndControl)

                .AddDropDownControl("FromJournal", QuataVik.Core.GE.Resources.ImportFromJournal, New QuataVik.Core.UI.GE.DirectoriesInner.ImportFromJournalDataView, True, False, False, True, -1).Code = 1

                AddHandler .WindowValidation, AddressOf ParametersDialogValidation
                If .ShowDialog() Then
                    ' A FromJournal value of "2" runs the e-invoice import; any other value runs
                    ' the e-waybill import.
                    If DirectCast(dialog.Value("FromJournal"), String) = CStr(2) Then
                        Import_eInvoicePartnersInner(DirectCast(.Value("DateBegin"), Date), DirectCast(.Value("DateEnd"), Date))
                    Else
                        Import_eWayBillPartnersInner(DirectCast(.Value("DateBegin"), Date), DirectCast(.Value("DateEnd"), Date))
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' The period check is delegated to Settings.ValidateWrongPeriod.
        ''' </summary>
        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            Settings.ValidateWrongPeriod(DirectCast(dialog.Value("DateBegin"), Date), DirectCast(dialog.Value("DateEnd"), Date), True)
        End Sub

        ''' <summary>
        ''' The Using block disposes the client on every exit, including the early Exit Sub when
        ''' CheckServiceUser returns False, which returns with no message.
        ''' </summary>
        Private Sub Import_eWayBillPartnersInner(ByVal DateBegin As Date, ByVal DateEnd As Date)
            Dim rsIdentityProvider = New RSIdentityProvider
            Using service As New eWayBillsClient(eWayBillsClientBufferSize.Big, AddressOf rsIdentityProvider.GetRSIdentity)
                service.GetUserIdentity()
                If Not service.CheckServiceUser() Then Exit Sub
                ' The progress form runs modally. Its ImportedCount is read only after it closes.
                Dim processForm As New ProgressImportPartnersFromWayBills(service, DateBegin, DateEnd)
                processForm.ShowDialog()
                Dim count As Integer = processForm.ImportedCount
                ' Any nonzero count refreshes the panel and shows a message formatted with that
                ' count and 0. A count of 0 shows the no-data message without refreshing.
                If count <> 0 Then
                    If Main.CurrentViewPanel IsNot Nothing Then
                        Main.CurrentViewPanel.Refresh(False)
                    End If
                    Core.UI.MessageBox.Show(String.Format(Core.Resources.ImportCompletedWithErrors, count, 0), Core.Resources.ImportSuccessfullyCompleted)
                Else
                    Core.UI.MessageBox.Show(Core.GE.Resources.NoDataForImport, Core.GE.Resources.Import_eWayBillPartners)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Matches Import_eWayBillPartnersInner but uses the e-invoicing client and
        ''' ProgressImportPartnersFromInvoices. The no-data message keeps the e-waybill caption.
        ''' </summary>
        Private Sub Import_eInvoicePartnersInner(ByVal DateBegin As Date, ByVal DateEnd As Date)
            Dim rsIdentityProvider = New RSIdentityProvider
            Using service As New eInvoicingClient(eWayBillsClientBufferSize.Big, AddressOf rsIdentityProvider.GetRSIdentity)
                service.GetUserIdentity()
                If Not service.CheckServiceUser() Then Exit Sub
                Dim processForm As New ProgressImportPartnersFromInvoices(service, DateBegin, DateEnd)
                processForm.ShowDialog()
                Dim count As Integer = processForm.ImportedCount
                If count <> 0 Then
                    If Main.CurrentViewPanel IsNot Nothing Then
                        Main.CurrentViewPanel.Refresh(False)
                    End If
                    Core.UI.MessageBox.Show(String.Format(Core.Resources.ImportCompletedWithErrors, count, 0), Core.Resources.ImportSuccessfullyCompleted)
                Else
                    Core.UI.MessageBox.Show(Core.GE.Resources.NoDataForImport, Core.GE.Resources.Import_eWayBillPartners)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' With no panel, nothing is added. Group delete needs AllowDelete and a selection. The row
        ''' commands need a focused row and are each gated by their own access right. Import is
        ''' added for administrators only.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            With Main.CurrentViewPanel
                If AllowDelete AndAlso .GetSelectedAny() Then
                    .AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected, AddressOf DeleteSelectedRows, "groupDelete_16.png", "", False, True)
                    .AddContextSeparator("ContextFunctions")
                End If
                If Not IsNothing(.FocusedRow) Then
                    If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AnalyticsInitialRems, True) Then
                        .AddContextFunction("ContextFunctions", "ShowInitRemIn", Accountant.BusinessObjects.Resources.InitRemIn, AddressOf myFuncShowInitRemIn, "", "", False, True)
                    End If
                    If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerAccountsInBank, True) Then
                        .AddContextFunction("ContextFunctions", "PartAccInBank", Core.Resources.PartnerAccountsInBank, AddressOf myFuncPartAccInBank, "", "", False, True)
                    End If
                    If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.PartnersMT, True) Then
                        .AddContextFunction("ContextFunctions", "ShowPartnerMTs", Accountant.BusinessObjects.Resources.PartnersMTDirectory, AddressOf myFuncShowPartnersMT, "", "", False, True)
                    End If
                    .AddContextSeparator("ContextFunctions")
                    ' The Reports entry appears when the user holds any one of the five report
                    ' rights.
                    If (Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnersRemains, True) OrElse
                        Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnersTurnOvers, True) OrElse
                        Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnerTAccount, True) OrElse
                        Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnersTransactionsJournal, True) OrElse
                        Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.PartnersDraftEntriesJournal, True)) Then
                        .AddContextFunction("ContextFunctions", "PartnerReports", Core.Resources.Reports, AddressOf myFuncPartnerReports, "report_16.png", "", True, True)
                    End If
                    If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
                        .AddContextFunction("ContextFunctions", "Documents", Core.Resources.Documents, AddressOf myFuncShowPartnerDocuments, "journal_16.png", "", False, True)
                    End If
                    ' Code renaming depends on a parameter checked for the current user id, not on
                    ' an access right.
                    If Main.BOS.Params.AllowEditCodeOfDirectories(Main.BOS.UserId) Then
                        .AddContextFunction("ContextFunctions", "EditOnlyPartCode", Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyPartCode, "", "", True, True)
                    End If
                End If
                If Main.BOS.IsAdmin Then
                    .AddContextSeparator("ContextFunctions")
                    .AddContextFunction("ContextFunctions", "Import_eWayBillPartners", Core.GE.Resources.Import_eWayBillPartners, AddressOf Import_eWayBillPartners, "RS_Logo_16.png", "RS_Logo_32.png", True, True)
                End If

                ' Group editing needs AllowEdit and a selection. The extension variant also needs
                ' the definition loaded in the constructor.
                If AllowEdit AndAlso .GetSelectedAny Then
                    .AddContextSeparator("EditSelected")
                    .AddContextFunction("ContextFunctions", "EditSelected", Core.Resources.EditSelected,
                                             New ButtonClickFunction(AddressOf EditSelected), "groupEdit_16.png", "", True, True)
                    If mDocExtensionDef IsNot Nothing Then
                        .AddContextFunction("PartnersGroupEdit", "PartnerExtensionsGroupEdit", Core.Resources.DocExtensionsGroupEdit,
                                            AddressOf PartnerExtensionsGroupEdit, "groupEdit_16.png", "", True, True)
                    End If
                End If
            End With
        End Sub

        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Each exported row is loaded by PartID and converted by the Partner's own
        ''' PrepareToExport.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As PartnersRow) As ExchangeBase()
            Return New Partner(Main.BOS, row.PartID, True).PrepareToExport()
        End Function
    End Class
End Namespace

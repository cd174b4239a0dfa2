' A WPF grid lists services with their wholesale and retail prices, using a data provider from the
' business-object server. Single-row actions read the focused row's ServID and reload a fresh
' Service document from BOS. They then open a ServiceDocumentWindow or act on that document, and
' afterwards call CurrentViewPanel.Update with the same ID so the grid row is refreshed. Bulk
' actions are offered from the context menu built in InitContextFunctions: group delete, group
' edit of account and VAT, and group edit of extension fields. Each of these runs one transaction
' per row, and the two group edits collect failures in an EnumerateErrorsReportViewer instead of
' stopping. A nested parameter dialog is used only when the server reports data view definitions
' for the "Services" group.
Imports System.Windows.Input
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Core
Imports QuataVik.Core.Common
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.Reports
Imports QuataVik.Core.UI

Namespace Directories
    ''' <summary>
    ''' Rows are typed as ServicesRowWithPrices. The action handlers read the focused or selected
    ''' rows as ServicesRow and use only their ServID and ServCode.
    ''' </summary>
    Public Class ServicesWithPricesDataView
        Inherits DataView(Of ServicesRowWithPrices, BusinessObjectsServer)

        ''' <summary>
        ''' Computed once in the constructor. DialogSupported returns this cached value instead of
        ''' asking the server on every call.
        ''' </summary>
        Private mDialogSupported As Boolean
        ''' <summary>
        ''' Loaded only when AllowEdit is true at construction. While it is Nothing, the extension
        ''' group-edit menu item is not offered and ServiceExtensionsGroupEdit returns at once.
        ''' </summary>
        Private mDocExtensionDef As DocumentExtensionDefinition
        ''' <summary>
        ''' The same list is handed to ConstructExtensionUIDialog, CheckGroupEditExtDialogValidation
        ''' and ApplyExtensionValuesFromDialog. This keeps the extension dialog, its validation and
        ''' the applied values working from one description.
        ''' </summary>
        Private mExtensionDataItems As List(Of DataItem)

#Region "Constructors"

        ''' <summary>
        ''' IsAddLogsColumns both selects the provider variant and adds the UserName and ChangeDate
        ''' columns, so the provider and the column set stay in step.
        ''' </summary>
        Public Sub New(Optional IsAddLogsColumns As Boolean = False)
            'one touch variable mDialogSupported for Performance
            mDialogSupported = BOS.CS.GetDataViewDefinitionsCount(DataViewGroup) > 0

            DataProvider = BOS.Data.GetServicesWithPricesDataProvider(IsAddLogsColumns)

            With Me.Columns
                .Add("ServCode", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
                .Add("UnitBrief", Accountant.BusinessObjects.Resources.Resources.QntUnit)
                .Add("SyntAcc", Core.Resources.Account)

                ' Add returns the column, which is cast to Core.DataColumn so a display Format can
                ' be set. Both price columns get the same format from
                ' DecimalExtension.GetNumberFormat(18, 4).
                With DirectCast(.Add("Price", Accountant.BusinessObjects.Resources.Resources.WholeSalePriceWithNCC), Core.DataColumn)
                    .Format = DecimalExtension.GetNumberFormat(18, 4)
                End With
                With DirectCast(.Add("RetailPrice", Accountant.BusinessObjects.Resources.Resources.RetailSalePriceWithNCC), Core.DataColumn)
                    .Format = DecimalExtension.GetNumberFormat(18, 4)
                End With

                .Add("BarCode", Core.Resources.BarCode)
                .Add("VAT", Core.Resources.OptionsVAT)
                .Add("FullCaption", Core.Resources.FullCaption)
                ' The log columns exist only when requested. ChangeDate is shown as
                ' day/month/two-digit year followed by the time, with the hour not padded to two
                ' digits.
                If IsAddLogsColumns Then
                    .Add("UserName", Core.Resources.UserName)
                    With DirectCast(.Add("ChangeDate", Core.Resources.LastChange), Core.DataColumn)
                        .Format = "dd/MM/yy H:mm:ss"
                    End With
                End If
            End With
            ' AllowEdit returns AllowOperation as it stands while the constructor runs. A value
            ' given to AllowOperation afterwards, for example in an object initializer, therefore
            ' does not cause the extension definition to load.
            If AllowEdit Then mDocExtensionDef = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Services")
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' When the provider schema carries an extension name, the schema's own caption is used.
        ''' Otherwise the generic services caption is used.
        ''' </summary>
        Public Overrides Function Caption() As String
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return Core.Resources.Services
            Else
                Return DataProvider.Schema.Caption
            End If
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Services"
            End Get
        End Property

        ''' <summary>
        ''' The constructor uses this key to count data view definitions. It is the same string as
        ''' Name, which ServicesDialog copies into its window name.
        ''' </summary>
        Public Overrides ReadOnly Property DataViewGroup() As String
            Get
                Return "Services"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Accounting_Lists_Services"
            End Get
        End Property

        ''' <summary>
        ''' Add, Edit, Delete, CreateCopy and Export all follow AllowOperation. View and
        ''' DocumentHistory are always allowed.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowDelete() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                'для длительной загрузки данных в поля расширения 
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    ' Without an extension name loading is always indicated. Otherwise the base class
                    ' decides.
                    Return LoadIndication.Allways
                Else
                    Return MyBase.LoadingIndication
                End If
            End Get
        End Property

        ''' <summary>
        ''' The default sort by ServCode ascending is applied only when the panel has no sort yet,
        ''' so a sort chosen by the user survives a reload.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then .ColumnSortOrder("ServCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End With
        End Sub

        ''' <summary>
        ''' A new Service bound to BOS is opened in editable mode. The window receives the
        ''' originating panel's Id only when a panel exists.
        ''' </summary>
        Public Overrides Sub Add()
            Dim wnd As ServiceDocumentWindow = New ServiceDocumentWindow
            wnd.Doc = New Service(BOS)
            If Not CurrentViewPanel Is Nothing Then
                wnd.dvpID = CurrentViewPanel.Id
            End If
            wnd.Show(False)
        End Sub

        ''' <summary>
        ''' Edit and View differ only in the flag passed to Show: False here, True in View.
        ''' </summary>
        Public Overrides Sub Edit()
            If Not CurrentViewPanel Is Nothing Then
                Dim serviceRow As ServicesRow = CurrentViewPanel.FocusedRow
                If serviceRow Is Nothing Then Exit Sub
                Dim serviceID As Int32 = serviceRow.ServID
                ' Every reload in this class uses the (BOS, id, False, True) constructor form, so
                ' a document opened from the grid is built the same way for every action.
                Dim ServiceDoc As ServiceDocumentWindow = New ServiceDocumentWindow() With {.Doc = New Service(BOS, serviceID, False, True)}
                ServiceDoc.dvpID = CurrentViewPanel.Id
                ServiceDoc.Show(False)
            End If

        End Sub

        Public Overrides Sub View()
            If Not CurrentViewPanel Is Nothing Then
                Dim serviceRow As ServicesRow = CurrentViewPanel.FocusedRow
                If serviceRow Is Nothing Then Exit Sub
                Dim serviceID As Int32 = serviceRow.ServID
                Dim ServiceDoc As ServiceDocumentWindow = New ServiceDocumentWindow() With {.Doc = New Service(BOS, serviceID, False, True)}
                ServiceDoc.dvpID = CurrentViewPanel.Id
                ServiceDoc.Show(True)
            End If
        End Sub

        ''' <summary>
        ''' The document is loaded by ID and the window receives its Clone result, not the loaded
        ''' instance itself.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            If Not CurrentViewPanel Is Nothing Then
                Dim serviceRow As ServicesRow = CurrentViewPanel.FocusedRow
                If serviceRow Is Nothing Then Exit Sub
                Dim serviceId As Int32 = serviceRow.ServID
                Dim ServiceDoc = New Service(BOS, serviceId, False, True)
                Dim serviceDocWindow As ServiceDocumentWindow = New ServiceDocumentWindow() With {.Doc = ServiceDoc.Clone}
                serviceDocWindow.dvpID = CurrentViewPanel.Id
                serviceDocWindow.Show(False)
            End If

        End Sub

        ''' <summary>
        ''' ValidateDelete runs before the confirmation prompt, so its outcome comes before the user
        ''' is asked. The prompt defaults to No, so only an explicit Yes deletes and refreshes the
        ''' row.
        ''' </summary>
        Public Overrides Sub Delete()
            If Not CurrentViewPanel Is Nothing Then
                Dim serviceRow As ServicesRow = CurrentViewPanel.FocusedRow
                If serviceRow Is Nothing Then Exit Sub
                Dim serviceDoc = New Service(BOS, serviceRow.ServID, False, True)
                serviceDoc.ValidateDelete()
                If MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, Core.Resources.Service), Accountant.BusinessObjects.Common.CommonConst.ProgramName,
                                             System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) = System.Windows.MessageBoxResult.Yes Then
                    serviceDoc.Delete(False)
                    CurrentViewPanel.Update(serviceDoc.ServID, True)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Each selected row is deleted in its own BeginTrans/CommitTrans pair. Rows committed
        ''' before a later row fails stay deleted. The wait cursor covers the whole loop.
        ''' </summary>
        Private Sub DeleteSelectedRows()
            If CurrentViewPanel Is Nothing Then Return
            If MessageBox.Show(Core.Resources.ConfirmSelectedRowsDelete, Accountant.BusinessObjects.Common.CommonConst.ProgramName,
                                             System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes Then Exit Sub

            Mouse.OverrideCursor = Cursors.Wait
            Dim serviceDoc As Service
            For Each row In CurrentViewPanel.GetSelectedRows(Of ServicesRow)()
                BOS.BeginTrans()
                serviceDoc = New Service(BOS, row.ServID, False, True)
                serviceDoc.Delete(False)
                CurrentViewPanel.Update(serviceDoc.ServID, True)
                BOS.CommitTrans()
            Next
            Mouse.OverrideCursor = Nothing
        End Sub

        ''' <summary>
        ''' Opens the directories log view for the focused service's ServID.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If Not CurrentViewPanel Is Nothing Then
                Dim serviceRow As ServicesRow = CurrentViewPanel.FocusedRow
                If serviceRow Is Nothing Then Exit Sub
                Dim DirectoriesLogDV As DirectoriesLogDataView = New DirectoriesLogDataView(2, serviceRow.ServID)
                DirectoriesLogDV.Show(False, True)
            End If
        End Sub

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return mDialogSupported
            End Get
        End Property

        ''' <summary>
        ''' In refresh mode no dialog is shown and False is returned. Otherwise the result of
        ''' ServicesDialog decides.
        ''' </summary>
        Protected Overrides Function ShowDialog(UseParamValues As Boolean, IsRefreshMode As Boolean) As Boolean
            If IsRefreshMode Then Return False
            Dim dialog As ServicesDialog = New ServicesDialog(Me)
            Return dialog.ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Group delete needs only AllowDelete and a selection. Every item after the focused-row
        ''' check also requires a focused row.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            If CurrentViewPanel Is Nothing Then Exit Sub
            With CurrentViewPanel
                If AllowDelete AndAlso .GetSelectedAny Then
                    .AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected,
                        New ButtonClickFunction(AddressOf DeleteSelectedRows),
                        "groupDelete_16.png", "", False, True)
                    .AddContextSeparator("ContextFunctions")
                End If

                If IsNothing(.FocusedRow) Then Exit Sub
                ' The price-list item appears only when the user has access to the service price
                ' list command in the accountant subsystem.
                If BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.ServPriceList, True) Then
                    .AddContextFunction("ContextFunctions", "ShowPriceList", Core.Resources.Prices, New ButtonClickFunction(AddressOf myFuncShowPriceList), "", "", False, True)
                End If
                ' Code editing is a per-user parameter, separate from AllowOperation.
                If BOS.Params.AllowEditCodeOfDirectories(BOS.UserId) Then _
                    .AddContextFunction("ContextFunctions", "EditOnlyServCode", Core.Resources.EditCodeOfDirectories, New ButtonClickFunction(AddressOf myFuncEditOnlyServCode), "", "", True, True)
                .AddContextSeparator("ContextFunctions")

                ' Group editing needs both AllowOperation and a selection. The extension variant
                ' is also added only when an extension definition was loaded.
                If AllowOperation AndAlso .GetSelectedAny Then
                    .AddContextSeparator("EditSelected")
                    .AddContextFunction("ContextFunctions", "EditSelected", Core.Resources.EditSelected, New ButtonClickFunction(AddressOf EditSelected), "groupEdit_16.png", "", True, True)
                    If mDocExtensionDef IsNot Nothing Then
                        .AddContextFunction("ServicesGroupEdit", "ServiceExtensionsGroupEdit", Core.Resources.ExtensionsFieldsGroupEdit, New ButtonClickFunction(AddressOf ServiceExtensionsGroupEdit), "groupEdit_16.png", "", True, True)
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Opens the price list filtered to the focused service. Whether the user may change prices
        ''' there comes from the same price-list access check, called with False as its last
        ''' argument.
        ''' </summary>
        Private Sub myFuncShowPriceList()
            If Not CurrentViewPanel Is Nothing Then
                Dim serviceRow As ServicesRow = CurrentViewPanel.FocusedRow
                If serviceRow Is Nothing Then Exit Sub
                Dim ServIDPrice As Int32 = serviceRow.ServID
                Dim PricesDV As New PriceListsDataView(True, ServIDPrice) With {.AllowOperation = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.ServPriceList, False) AndAlso
                BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.ServPriceList, False)}
                PricesDV.Show(True, True)
            End If

        End Sub

        ''' <summary>
        ''' The old code appears in a read-only drop-down fed by a ServicesDataView. The change
        ''' itself happens in the validation handler, so a failure keeps the dialog open with focus
        ''' on the new code.
        ''' </summary>
        Private Sub myFuncEditOnlyServCode()
            If Not CurrentViewPanel Is Nothing Then
                Dim serviceRow As ServicesRow = CurrentViewPanel.FocusedRow
                If serviceRow Is Nothing Then Exit Sub
                Dim dlg As DialogWindow = New DialogWindow(Nothing)
                dlg.Caption = Core.Resources.EditCodeOfDirectories & " - " & Core.Resources.Service
                dlg.AddDropDownControl("OldServCode", Core.Resources.OldCode, New ServicesDataView(True, False), True, False, False, True, -1).IsReadOnly = True
                Dim txtEdit As TextEditExt = dlg.AddStringControl("NewServCode", Core.Resources.NewCode, 20, True, False)
                dlg.Value("OldServCode") = serviceRow.ServCode
                dlg.SetFocusOnActivation = txtEdit
                AddHandler dlg.WindowValidation, AddressOf EditOnlyServCodeValidation
                dlg.ShowDialog()
            End If
        End Sub

        ''' <summary>
        ''' Both codes are trimmed before comparing. For example, new " S01" against a stored "S01 "
        ''' gives "S01" = "S01", which raises NewCodeEqualToOldCode. Any exception is reported,
        ''' marks the dialog invalid and returns focus to the new-code field.
        ''' </summary>
        Private Sub EditOnlyServCodeValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            Try
                Dim newServCode As String = DirectCast(dialog.Value("NewServCode"), String).Trim
                ' The service is looked up by the old code taken from the dialog, not by the
                ' focused row's ServID.
                Dim service As New Service(BOS, DirectCast(dialog.Value("OldServCode"), String), False, True)
                If newServCode = service.ServCode.Trim Then Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
                BOS.BeginTrans()
                service.EditOnlyServCode(newServCode)
                BOS.CommitTrans()
                ' The grid row is refreshed by ServID, which does not change when only the code is
                ' edited.
                If CurrentViewPanel IsNot Nothing Then CurrentViewPanel.Update(service.ServID, True)
            Catch ex As Exception
                ErrorHandler(ex)
                args.isValid = False
                args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewServCode")
            End Try
        End Sub

#Region "Edit Selected"

        ''' <summary>
        ''' The selected rows are captured before the dialog opens. After OK, each service is
        ''' reloaded, edited and stored on its own. All errors are shown together, and then every
        ''' captured row is refreshed, including rows that failed.
        ''' </summary>
        Protected Sub EditSelected()
            Dim ServicesList As List(Of ServicesRow) = CurrentViewPanel.GetSelectedRows(Of ServicesRow)()
            Dim errorRepViewer As EnumerateErrorsReportViewer = New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "GroupEditservices")
            Dim ls As DialogWindow = New DialogWindow(Nothing)
            With ls
                .Caption = Core.Resources.EditSelected
                .Name = "EditSelectedServices"
                Dim changeDemandControlsNames As List(Of String) = AddControlsInEditSelectedDialog(ls)
                ' The lambda ignores the event's arguments and passes the dialog and the
                ' change-demand control names to the group validation.
                AddHandler .WindowValidation, Sub(a0, a1) GroupEditDialogValidation(ls, changeDemandControlsNames)
            End With
            If ls.ShowDialog Then
                Mouse.OverrideCursor = Cursors.Wait
                For Each row In ServicesList
                    EditOneservice(ls, New Service(BOS, row.ServID, False, True), errorRepViewer)
                Next
                Mouse.OverrideCursor = Nothing
                If errorRepViewer.HasErrors Then errorRepViewer.Show(False, True)
                For Each row In ServicesList
                    CurrentViewPanel.Update(row.ServID, True)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Only SyntAcc and VAT can be group-edited. The names returned here must match the control
        ''' names that ApplyValuesFromEditSelectedDialog checks.
        ''' </summary>
        Private Function AddControlsInEditSelectedDialog(dialog As DialogWindow) As List(Of String)
            Dim changeDemandControlsNames As New List(Of String)
            changeDemandControlsNames.AddRange(New String() {"SyntAcc", "VAT"})
            DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, "SyntAcc", Core.Resources.Account, New ChartOfAccountsListDataView(True), False, False, False, True, -1, Nothing, True)
            DialogChangeDemandControls.AddChangeDemandBooleanControl(dialog, "VAT", Core.Resources.OptionsVAT, False, Nothing)
            Return changeDemandControlsNames
        End Function

        ''' <summary>
        ''' Values are applied before the transaction opens. A failure rolls back only if a
        ''' transaction is active, records the exception in the error viewer and lets the caller's
        ''' loop carry on with the next row.
        ''' </summary>
        Private Sub EditOneservice(dialog As DialogWindow, service As Service, errorRepViewer As EnumerateErrorsReportViewer)
            Try
                ApplyValuesFromEditSelectedDialog(dialog, service)
                BOS.BeginTrans()
                ' IsGroupEdited and the log comment mark this store as a group edit.
                service.Store(New StoreRequest() With {.IsGroupEdited = True, .DocLogComment = Core.Resources.EditSelected})
                BOS.CommitTrans()
            Catch ex As Exception
                If BOS.ActiveTrans Then BOS.RollBackTrans()
                errorRepViewer.AddError(ex, Nothing, True)
            End Try
        End Sub

        ''' <summary>
        ''' A field is assigned only when the user marked it as changed. If only VAT is ticked,
        ''' SyntAcc keeps the value loaded from the database.
        ''' </summary>
        Private Sub ApplyValuesFromEditSelectedDialog(dialog As DialogWindow, service As Service)
            With service
                If DialogChangeDemandControls.IsFieldChanged(dialog, "SyntAcc") Then
                    .SyntAcc = dialog.Value("SyntAcc")
                End If
                If DialogChangeDemandControls.IsFieldChanged(dialog, "VAT") Then
                    .VAT = dialog.Value("VAT")
                End If
            End With
        End Sub

#End Region

#End Region

#Region "ExtensionsFields"

        ''' <summary>
        ''' Works on the selected rows, or on just the focused row when nothing is selected. The
        ''' dialog is built from the extension definition, and on OK each service is reloaded,
        ''' updated, stored and then refreshed in the grid.
        ''' </summary>
        Private Sub ServiceExtensionsGroupEdit()
            If mDocExtensionDef Is Nothing Then Return
            Dim servicesList As New List(Of ServicesRow)
            Dim errorRepViewer As EnumerateErrorsReportViewer = New EnumerateErrorsReportViewer(Core.Resources.ASerrWindow, "ServiceExtensionsGroupEdit")
            Dim ls As New DialogWindow(Nothing)
            AddHandler ls.WindowValidation, AddressOf GroupEditExtDialogValidation
            With CurrentViewPanel
                If .GetSelectedAny Then
                    servicesList = .GetSelectedRows(Of ServicesRow)()
                Else
                    servicesList.Add(CType(.FocusedRow, ServicesRow))
                End If
            End With
            With ls
                .Caption = Core.Resources.EditSelected
                .Name = NameOf(ServiceExtensionsGroupEdit)
                MetaDataModule.ConstructExtensionUIDialog(mDocExtensionDef, mExtensionDataItems, ls, Core.Resources.Services)
                If .ShowDialog Then
                    Mouse.OverrideCursor = Cursors.Wait
                    For Each serv In servicesList
                        EditOneServiceExt(New Service(BOS, serv.ServID, False, True), ls, errorRepViewer)
                    Next
                    Mouse.OverrideCursor = Nothing
                    If errorRepViewer.HasErrors Then errorRepViewer.Show(False, True)
                    For Each serv In servicesList
                        CurrentViewPanel.Update(serv.ServID, True)
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' All checking is delegated to MetaDataModule, using the same extension item list that
        ''' built the dialog.
        ''' </summary>
        Private Sub GroupEditExtDialogValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
            MetaDataModule.CheckGroupEditExtDialogValidation(mExtensionDataItems, dialog, args)
        End Sub

        ''' <summary>
        ''' Same pattern as EditOneservice, but only the exception's message is recorded, and the
        ''' log comment marks an extension group edit.
        ''' </summary>
        Private Sub EditOneServiceExt(serviceDoc As Service, dialog As DialogWindow, errorRepViewer As EnumerateErrorsReportViewer)
            Try
                MetaDataModule.ApplyExtensionValuesFromDialog(serviceDoc, mExtensionDataItems, dialog)
                BOS.BeginTrans()
                serviceDoc.Store(New StoreRequest() With {.DocLogComment = Core.Resources.DocExtensionsGroupEdit})
                BOS.CommitTrans()
            Catch ex As Exception
                If BOS.ActiveTrans Then BOS.RollBackTrans()
                errorRepViewer.AddError(ex.Message)
            End Try
        End Sub

#End Region

#Region "Export"

        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' The grid row supplies only ServID. The full Service is reloaded so that its own
        ''' PrepareToExport produces the exchange objects.
        ''' </summary>
        Public Overrides Function PrepareToExport(row As ServicesRowWithPrices) As ExchangeBase()
            Dim serv As New Service(BOS, row.ServID, False, True)
            Return serv.PrepareToExport()
        End Function

#End Region

#Region "Dialog Window"

        ''' <summary>
        ''' A parameter dialog tied to this view. Prepare copies the caption, name and help ID from
        ''' it and ignores both flags.
        ''' </summary>
        Private Class ServicesDialog
            Inherits DataViewParametersDialogWindow

            Private mDataView As ServicesWithPricesDataView

            Public Sub New(dataView As ServicesWithPricesDataView)
                MyBase.New(dataView, Nothing)
                mDataView = dataView
            End Sub

            Public Overrides Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)
                Me.Caption = Core.Resources.Services
                Me.Name = mDataView.Name
                Me.HelpId = mDataView.HelpID
            End Sub

        End Class

#End Region

    End Class


End Namespace

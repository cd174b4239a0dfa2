' Builds a journal report of received-service or material-income documents. The constructor
' registers six filter parameters, takes its grid columns from ReceivedServicesJournalDataProvider
' and gathers extra selectable columns from the partner, material and service caches. The nested
' dialog edits those parameters and switches the item lookup between services and materials as the
' document type changes; its ApplyParams writes the chosen values back into this view's
' properties. Before the provider runs, ApplyParametersToDataProvider turns the partner and item
' codes into cache IDs, using -1 when a code is blank or not found. Edit, View, Delete, Preview
' and DocumentHistory act on a row of the current view panel through the row's document ISN.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.Reports
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Core.UI.Reports
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl

Namespace Reports


    ''' <summary>
    ''' Report view whose rows are ReceivedServicesJournalDataProvider.DataRow; filter values live
    ''' in the base Parameters collection and reach the provider only through
    ''' ApplyParametersToDataProvider.
    ''' </summary>
    Public Class ReceivedServicesJournalDataView
        Inherits DataView(Of ReceivedServicesJournalDataProvider.DataRow, BusinessObjects.BusinessObjectsServer)

#Region "Constructors"

        Public Sub New()
            'Отчет формируется средствами DataProvider'а
            DataProvider = New ReceivedServicesJournalDataProvider(Main.BOS)

            mPurchaseDocTypesDataView = New PurchaseDocTypesDataView

            mDocumentStatesTypesDataView = New DocumentStatesTypesDataView(True, True, True)

            'задаем параметры
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy", True, Nothing)
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy", True, Nothing)
            ' The code filters start as empty strings, and an empty code means no filter:
            ' ApplyParametersToDataProvider maps a blank partner or item code to ID -1.
            AddParameter("DocType", Core.Resources.DocumentType, "", "", True, Nothing)
            AddParameter("PartnerCode", Core.Resources.Partner, "", "", True, Nothing)
            AddParameter("ItemCode", Core.Resources.Service, "", "", True, Nothing)
            AddParameter("DocState", Core.Resources.State, "", "", True, Nothing)

            ' Columns is filled from the provider here, so the Quantity and Summ lookups and the
            ' sortings below depend on this call coming first.
            FillColumnsFromDataProvider()

            'вычисляемые колонки: итоги кол-о и сумма
            With Columns
                .Item("Quantity").FooterSum = True
                .Item("Summ").FooterSum = True

                .AddSorting("Date", False)
                .AddSorting("DocNum", False)
            End With

            ' Starts from the columns already in the view and then appends the partner, material
            ' and service cache columns, each wrapped in a new DataViewColumn with True. Material
            ' column captions get the short material-value label followed by " - ".
            mPotentiallyColumns = New List(Of DataViewColumn)
            mPotentiallyColumns.AddRange(Columns.ViewList)

            'заполняется из кеша - поставщики
            For Each DataCol As DataColumn In Main.BOS.Cache.Partners.GetDataViewColumns(Core.Resources.Supplier, "", "", False, False, True, False)
                mPotentiallyColumns.Add(New DataViewColumn(DataCol, True))
            Next

            For Each DataCol As DataColumn In Main.BOS.Cache.Materials.GetDataViewColumns(BusinessObjects.Resources.MaterialValue, "", BusinessObjects.Resources.MaterialValueShort & " - ", False, False, False)
                mPotentiallyColumns.Add(New DataViewColumn(DataCol, True))
            Next

            For Each DataCol As DataColumn In Main.BOS.Cache.Services.GetDataViewColumns(Core.Resources.Service, "", "", False, False, False)
                mPotentiallyColumns.Add(New DataViewColumn(DataCol, True))
            Next

        End Sub

#End Region

#Region "Parameters"

        ''' <summary>
        ''' Each parameter property reads and writes the parameter of the same name registered in
        ''' the constructor. The getters convert with CDate or CStr, so a stored value must be
        ''' convertible to the property's type.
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

        Public Property DocType As String
            Get
                Return CStr(Parameters("DocType").Value)
            End Get
            Set(value As String)
                Parameters("DocType").Value = value
            End Set
        End Property

        Public Property PartnerCode As String
            Get
                Return CStr(Parameters("PartnerCode").Value)
            End Get
            Set(value As String)
                Parameters("PartnerCode").Value = value
            End Set
        End Property

        Public Property ItemCode As String
            Get
                Return CStr(Parameters("ItemCode").Value)
            End Get
            Set(value As String)
                Parameters("ItemCode").Value = value
            End Set
        End Property

        Public Property DocState As String
            Get
                Return CStr(Parameters("DocState").Value)
            End Get
            Set(value As String)
                Parameters("DocState").Value = value
            End Set
        End Property

#End Region

#Region "Properties"
        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.RecServOrMTIncJournal
        End Function

        ''' <summary>
        ''' Prepare copies this Name and HelpID into the dialog, so the dialog carries the same
        ''' identifiers as the view.
        ''' </summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "RecServOrMTIncJournal"
            End Get
        End Property

        Public Overrides ReadOnly Property DataViewGroup As String
            Get
                Return "ReceivedServices"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID As String
            Get
                Return "Accounting_Reports_ReceivedServicesOrMTIncomeJournal"
            End Get
        End Property

        ''' <summary>
        ''' Edit and Delete follow AllowOperation, while View, Preview and DocumentHistory are
        ''' always allowed.
        ''' </summary>
        Public Overrides ReadOnly Property AllowEdit As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowPreview As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDelete As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowDocumentHistory As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                ' With no extension name in the provider's schema, the loading indicator is always
                ' shown; otherwise the base class decides.
                If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                    Return LoadIndication.Allways
                End If
                Return MyBase.LoadingIndication
            End Get
        End Property

        Public Overrides ReadOnly Property DialogSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Private mPotentiallyColumns As List(Of DataViewColumn)

        ''' <summary>
        ''' Returns the list built in the constructor, so its contents stay fixed after
        ''' construction.
        ''' </summary>
        Public Overrides ReadOnly Property PotentiallyColumns As List(Of DataViewColumn)
            Get
                Return mPotentiallyColumns
            End Get
        End Property

        Private mPurchaseDocTypesDataView As PurchaseDocTypesDataView

        Private mDocumentStatesTypesDataView As DocumentStatesTypesDataView

#End Region

        ''' <summary>
        ''' Parameters dialog for this report. It keeps the owning view so that Prepare can read its
        ''' current values and ApplyParams can write the user's choices back.
        ''' </summary>
        Public Class ReceivedServicesJournalShowDialog
            Inherits DataViewParametersDialogWindow

            Private mDataView As ReceivedServicesJournalDataView

            Public Sub New(ByVal DataView As ReceivedServicesJournalDataView)
                MyBase.New(DataView, Nothing)

                mDataView = DataView
            End Sub

            ''' <summary>
            ''' UseParamValues seeds the controls from the view's current parameters; otherwise they
            ''' get the hosting-environment dates and empty or default codes. In refresh mode the
            ''' store-values button and the column-selection tab are left out.
            ''' </summary>
            Public Overrides Sub Prepare(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean)

                Caption = BusinessObjects.Resources.RecServOrMTIncJournal
                Name = mDataView.Name
                HelpId = mDataView.HelpID

                Dim G1 = AddHorizontalLayoutGroup(Nothing, Nothing, "")

                If Not IsRefreshMode Then
                    AddStoreValuesButton(G1)
                End If

                Dim DateBeginDateEdit = AddDateControl(G1, "DateBegin", Core.Resources.DatePeriod, False, True, Not UseParamValues)
                DateBeginDateEdit.EditValue = If(UseParamValues, mDataView.DateBegin, Settings.HostingEnvironment.DateBegin)
                Dim DateEndDateEdit = AddDateControl(G1, "DateEnd", "", False, True, Not UseParamValues)
                DateEndDateEdit.EditValue = If(UseParamValues, mDataView.DateEnd, Settings.HostingEnvironment.DateEnd)

                'кнопки "период ГОД, Квартал, мес, неделя, день"
                AddSpecialDateButton(G1, DateBeginDateEdit, DateEndDateEdit)

                Dim Tab As DXTabControl = AddTabControl(Nothing)
                Dim General = AddTabedGroup(Tab, Core.Resources.General)

                DD_DocType = AddDropDownControl(General, "DocType", Core.Resources.DocumentType, New PurchaseDocTypesDataView(), True, False, True, True, -1)
                ' A stored type code is left-padded to two characters, so "6" becomes "06" and
                ' "12" stays "12". Without stored values, a user with MTIncome access in the
                ' materials subsystem gets the padded ReceivedServiceDoc code, and any other user
                ' gets an empty code.
                DD_DocType.Code = If(UseParamValues, Right("0" & mDataView.DocType, 2), If(Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTIncome, False), Right("0" & CStr(DocumentType.ReceivedServiceDoc), 2), String.Empty))

                ' The handler is attached only after the initial Code is set, because it uses
                ' DD_ItemCode, which is not created until further down.
                AddHandler DD_DocType.EditValueChanged, AddressOf DD_DocType_EditValueChanged

                AddDropDownControl(General, "PartnerCode", Core.Resources.Supplier, New PartnersDataView(ShowPartnersModeType.CodeCaption, True), False, False, True, True, -1).Code = If(UseParamValues, mDataView.PartnerCode, String.Empty)

                Dim ItemView As IDataView
                ' The first item catalog matches the selected document type: services when the
                ' code equals the ReceivedServiceDoc value as a string, materials for any other
                ' code, including an empty one.
                If DD_DocType.Code = CStr(DocumentType.ReceivedServiceDoc) Then
                    ItemView = New ServicesDataView(True, False)
                Else
                    ItemView = New MaterialsDataView(False, True, False)
                End If
                ' Unlike the other drop-downs, this one is built with 6 as its last argument.
                DD_ItemCode = AddDropDownControl(General, "ItemCode", BusinessObjects.Resources.MaterialOrService, ItemView, False, False, True, True, 6)
                DD_ItemCode.Code = If(UseParamValues, mDataView.ItemCode, String.Empty)

                AddDropDownControl(General, "DocState", Core.Resources.DocumentState, New DocumentStatesTypesDataView(True, True, True), False, False, True, True, -1).Code = If(UseParamValues, mDataView.DocState, String.Empty)

                If Not IsRefreshMode Then
                    ' Adds the column-selection tab next to the General tab, but only when the
                    ' dialog is not opened in refresh mode.
                    AddColumnsSelectionTab(Tab, General, Nothing)
                End If

            End Sub

            ''' <summary>
            ''' The base ApplyParams runs first, and the control values are then copied into the
            ''' view. DirectCast needs each stored value to be exactly a Date or a String.
            ''' </summary>
            Public Overrides Sub ApplyParams(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean)

                MyBase.ApplyParams(UseParamValues, IsRefreshMode)

                With mDataView
                    .DateBegin = DirectCast(Value("DateBegin"), Date)
                    .DateEnd = DirectCast(Value("DateEnd"), Date)
                    .PartnerCode = DirectCast(Value("PartnerCode"), String)
                    .ItemCode = DirectCast(Value("ItemCode"), String)
                    .DocState = DirectCast(Value("DocState"), String)
                    .DocType = DirectCast(Value("DocType"), String)
                End With

            End Sub

            ''' <summary>
            ''' Runs on the dialog's WindowValidation event and passes the chosen period to
            ''' Settings.ValidateWrongPeriod.
            ''' </summary>
            Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs) Handles MyBase.WindowValidation

                With dialog
                    Settings.ValidateWrongPeriod(DirectCast(.Value("DateBegin"), Date), DirectCast(.Value("DateEnd"), Date), True)
                End With

            End Sub

            ''' <summary>
            ''' Kept as fields so that the event handlers below can reach both drop-downs after
            ''' Prepare has finished.
            ''' </summary>
            Private WithEvents DD_DocType As DropDownControl
            Private WithEvents DD_ItemCode As DropDownControl

            ''' <summary>
            ''' Clears the item code whenever the document type changes, because a code chosen from
            ''' one catalog has no meaning in the other, and then swaps in the catalog for the new
            ''' type.
            ''' </summary>
            Private Sub DD_DocType_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)

                DD_ItemCode.Code = String.Empty
                If DD_DocType.Code = CStr(DocumentType.ReceivedServiceDoc) Then
                    DD_ItemCode.DataView = New ServicesDataView(True, False)
                Else
                    DD_ItemCode.DataView = New MaterialsDataView(False, True, False)
                End If

            End Sub

            ''' <summary>
            ''' Replaces the standard drop-down with a modal browser. The catalog is chosen again
            ''' from the current document type, so the list always matches the type even if the
            ''' change handler did not run.
            ''' </summary>
            Private Sub DD_GoodCode_ClickDropDown(ByVal sender As Object, ByVal e As DropDownControlEventArgs) Handles DD_ItemCode.ClickDropDown
                Dim DocType As BusinessObjects.DocumentType

                ' Enum.TryParse also accepts numeric strings, so a padded code such as "06" parses
                ' to the member whose value is 6. An empty or non-numeric code fails here, and the
                ' user is asked to choose a document type.
                If Not [Enum].TryParse(DD_DocType.Code, DocType) Then
                    Throw New ASException(BusinessObjects.Resources.ChooseDocType)
                End If

                Dim DataView As IDataView

                ' Only MTIncomeDoc and ReceivedServiceDoc have an item catalog; any other parsed
                ' value, including a number with no enum member, raises the same error.
                Select Case DocType
                    Case BusinessObjects.DocumentType.MTIncomeDoc
                        DataView = New MaterialsDataView(False, True, False)
                    Case BusinessObjects.DocumentType.ReceivedServiceDoc
                        DataView = New ServicesDataView(True, False)
                    Case Else
                        Throw New ASException(BusinessObjects.Resources.ChooseDocType)
                End Select

                DD_ItemCode.DataView = DataView

                ' The browser opens at the drop-down's position and owner, with the current item
                ' code preselected.
                Dim Browser As New ModalBrowser(DataView, False) With {
                    .LookUpValue = DD_ItemCode.Code,
                    .Owner = e.Owner,
                    .Left = e.Left,
                    .Top = e.Top}
                ' The code is updated only when the browser returns True; otherwise the previous
                ' code is kept.
                If Browser.Show(False) Then
                    DD_ItemCode.Code = DataView.ValueMember(Browser.SelectedRowIndex)
                End If

                ' Marks the event as handled so that the control does not open its own list after
                ' the modal browser.
                e.Cancel = True

            End Sub

        End Class

#Region "Methods"
        ''' <summary>
        ''' Creates a fresh dialog on each call and returns its result to the base class.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Return New ReceivedServicesJournalShowDialog(Me).ShowDialog(UseParamValues, IsRefreshMode)
        End Function

        ''' <summary>
        ''' Copies the dates, state and type to the provider unchanged, but resolves the partner and
        ''' item codes to numeric IDs through the client cache. -1 stands for a blank code or a code
        ''' the cache does not know.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With CType(DataProvider, ReceivedServicesJournalDataProvider)
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                .DocState = DocState
                .DocType = DocType
                If String.IsNullOrWhiteSpace(PartnerCode) Then
                    .PartnerID = -1
                Else
                    Dim PartnersCacheRow As PartnersCacheRow = Main.BOS.Cache.Partners().GetPartnerByCode(PartnerCode, True)
                    If Not IsNothing(PartnersCacheRow) Then
                        .PartnerID = PartnersCacheRow.PartID
                    Else
                        .PartnerID = -1
                    End If
                End If

                If String.IsNullOrWhiteSpace(ItemCode) Then
                    .ServiceID = -1
                Else
                    ' An empty document type or one that converts to 6 is looked up among materials;
                    ' every other type is looked up among services. Both "6" and "06" convert to 6.
                    If String.IsNullOrWhiteSpace(DocType) OrElse CByte(DocType) = 6 Then
                        ' In the material branch ServiceID receives the material's MTID, so the
                        ' provider's ServiceID holds either a material or a service ID depending
                        ' on DocType.
                        Dim MaterialsCacheRow As MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(ItemCode, True)
                        If Not IsNothing(MaterialsCacheRow) Then
                            .ServiceID = MaterialsCacheRow.MTID
                        Else
                            .ServiceID = -1
                        End If
                    Else
                        Dim ServicesCacheRow As ServicesCacheRow = Main.BOS.Cache.Services().GetServiceByCode(ItemCode, True)
                        If Not IsNothing(ServicesCacheRow) Then
                            .ServiceID = ServicesCacheRow.ServID
                        Else
                            .ServiceID = -1
                        End If
                    End If

                End If

            End With
        End Sub

        ''' <summary>
        ''' Edit and View share ShowDoc and differ only in the read-only flag.
        ''' </summary>
        Public Overrides Sub Edit()
            ShowDoc(False)
        End Sub

        Public Overrides Sub View()
            ShowDoc(True)
        End Sub

        ''' <summary>
        ''' Does nothing when there is no current panel or focused row. Otherwise it opens the
        ''' focused row's document by its ISN, passing the panel's Id.
        ''' </summary>
        Private Sub ShowDoc(Optional IsReadOnly As Boolean = False)
            If Not IsNothing(Main.CurrentViewPanel) Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        Dim Row As ReceivedServicesJournalDataProvider.DataRow = .FocusedRow
                        If Not IsNothing(Row) Then
                            ShowDocument(Row.ISN, 0, IsReadOnly, False, .Id)
                        End If
                    End If
                End With
            End If
        End Sub

        Public Overrides Sub Delete()
            If Not IsNothing(Main.CurrentViewPanel) Then
                With Main.CurrentViewPanel
                    If Not IsNothing(.FocusedRow) Then
                        Dim Row As ReceivedServicesJournalDataProvider.DataRow = .FocusedRow
                        If Not IsNothing(Row) Then
                            ' The ISN is kept so that the panel can refresh the affected row after
                            ' the delete.
                            Dim DocISN As Guid = Row.ISN
                            If DeleteDocument(DocISN, 0, False) Then
                                ' Runs only when DeleteDocument reports success, updating the
                                ' panel entry for the deleted document.
                                .Update(DocISN, True)
                            End If
                        End If
                    End If
                End With
            End If
        End Sub

        Public Overrides Function Preview(Optional RowHandle As Integer = -1, Optional Template As PrintTemplate = Nothing) As Object
            Dim Row As ReceivedServicesJournalDataProvider.DataRow
            ' A RowHandle of -1 means the focused row; any other value picks that row from the
            ' current panel.
            If RowHandle = -1 Then
                Row = Main.CurrentViewPanel.FocusedRow()
            Else
                Row = Main.CurrentViewPanel.Row(RowHandle)
            End If
            If Not IsNothing(Row) Then
                Dim DocumentPreviewTemplate = GetDocumentPreviewTemplate(Row.ISN)

                ' Only the first item of the tuple returned by GetDocumentPreviewTemplate is
                ' returned. Nothing is returned when no row is found.
                Return DocumentPreviewTemplate.Item1
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Opens the change log of the focused row's document in a new DocumentLogDataView. Nothing
        ''' happens when there is no panel or no focused row.
        ''' </summary>
        Public Overrides Sub DocumentHistory()
            If Not IsNothing(Main.CurrentViewPanel) Then
                Dim Row As ReceivedServicesJournalDataProvider.DataRow = Main.CurrentViewPanel.FocusedRow
                If Not IsNothing(Row) Then
                    Dim DocLogView As DocumentLogDataView
                    DocLogView = New DocumentLogDataView(Row.ISN)

                    DocLogView.Show(False, True)
                End If
            End If
        End Sub
#End Region

    End Class

End Namespace

' Defines the sales journal report view. The constructor registers the filter parameters, the grid
' columns and a wider list of optional columns taken from the analytics, buyer, material and
' service caches. A nested dialog fills its controls from the stored parameters or from defaults.
' It writes the user's choices back through typed properties, each of which reads or writes one
' named entry in Parameters. ApplyParametersToDataProvider then turns the entered codes into IDs
' on the data provider, and BeforeLoadData shows or hides columns from the display flags. Row
' commands open, delete, preview or log the focused document, and a context command builds a
' customer return document from the selected sales rows.
#Region " Imports "

Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner

#End Region


Namespace Reports
''' <summary>
''' Report view over SalesJournalDataProvider rows. Each parameter key registered in the constructor
''' is also the key used by the matching property accessor, so renaming a key means renaming it in
''' both places.
''' </summary>
Public Class SalesJournalDataView
    Inherits DataView(Of SalesJournalDataProvider.DataRow, BusinessObjectsServer)

#Region " Constructor "

    ''' <summary>
    ''' Builds state in a fixed order. The analytics count and data provider come first, then the
    ''' parameters that the typed properties index by name, then the grid columns. The potential
    ''' column list comes last because it copies Columns.ViewList and so must follow every
    ''' Columns.Add.
    ''' </summary>
    Sub New()
        ' Read only here. The same value decides both which AnGroup grid columns exist and which
        ' analytic cache columns become potential columns.
        ParamsAnalyticsCount = BOS.Params().AnalyticsCount
        DataProvider = New SalesJournalDataProvider(BOS)

        ' The period bounds default to the hosting environment's period and use the dd/MM/yy
        ' format. The code filters start empty; ApplyParametersToDataProvider later turns an empty
        ' material, service, fixed asset or partner code into an ID of -1.
        AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment().DateBegin, "dd/MM/yy", True, Nothing)
        AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment().DateEnd, "dd/MM/yy", True, Nothing)
        AddParameter("Storage", Core.Resources.Storage, "", "", True, Nothing)
        AddParameter("MaterialGroup", Core.Resources.Group, "", "", True, Nothing)
        AddParameter("MaterialCode", MaterialValue, "", "", True, Nothing)
        AddParameter("ServiceCode", Core.Resources.Service, "", "", True, Nothing)
        AddParameter("FACode", FixedAssets, "", "", True, Nothing)
        AddParameter("SyntIncAccCode", EarnAcc, "", "", True, Nothing)
        AddParameter("SyntExpAccCode", ExpAcc, "", "", True, Nothing)
        AddParameter("PartnerType", PartnerGroup, "", "", True, Nothing)
        AddParameter("PartnerCode", Core.Resources.Buyer, "", "", True, Nothing)
        ' OperationTypes is registered only under the Armenia localization, and its uses in
        ' ApplyParametersToDataProvider, Prepare and ApplyParams are guarded by the same check.
        If SettingsHelper.Localization = Localizations.Armenia Then
            AddParameter("OperationTypes", MatRepOperationType, "", "", True, Nothing)
        End If
        ' The boolean flags default to False and drive column visibility in BeforeLoadData.
        ' ShowByDiffParties also controls the party columns.
        AddParameter("ShowByDiffParties", Core.Resources.ByDiffParties, False, "", True, Nothing)
        AddParameter("CurrCode", Core.Resources.Currency, "", "", True, Nothing)
        AddParameter("ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies, False, "", True, Nothing)
        AddParameter("ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, False, "", True, Nothing)
        ' The caption options hold text and are compared with "2" or "1" in BeforeLoadData. For
        ' materials, "1" shows ItemCode and ItemName and "2" shows ItemCodeCaption. For groups and
        ' storages, only "2" shows the caption column.
        AddParameter("MTCodeCaptionOption", ShowMTCodeCaption, "1", "", True, Nothing)
        AddParameter("MTGroupCodeCaptionOption", ShowMTGroupCodeCaption, "1", "", True, Nothing)
        AddParameter("StorageCodeCaptionOption", ShowStorageCodeCaption, "1", "", True, Nothing)
        AddParameter("ShowMTAdditionalColumns", BusinessObjects.Resources.Resources.ShowMTAdditionalColumns, False, "", True, Nothing)

        ' A format with 18 digits and 4 decimals, shared by the price-like columns. Quantity
        ' builds an equal format separately below.
        Dim commonFormat = DecimalExtension.GetCurrencyFormat(18, 4)
        With Columns
            .Add("Date", Core.Resources.DateWord)
            .Add("DocNum", Core.Resources.DocNumber)
            .Add("OperationCaption", MatRepOperationType)
            .Add("ItemType", Core.Resources.TypeWord)
            ' Several columns flagged isSystem here are the ones BeforeLoadData later toggles,
            ' such as ItemCode, ItemCodeCaption, ItemName and StorageCaption.
            .Add("ItemCode", Core.Resources.Code).isSystem = True
            .Add("ItemCodeCaption", String.Format("{0} - {1}", Core.Resources.Code, Core.Resources.Name)).isSystem = True
            .Add("ItemName", Core.Resources.Name).isSystem = True
            .Add("Storage", Core.Resources.Storage).isSystem = True
            .Add("StorageCaption", Core.Resources.Name).isSystem = True
            .Add("UnitBrief", QntUnit)
            .Add("PartnerType", PartnerGroup)
            .Add("PartnerCode", Core.Resources.Buyer)
            .Add("PartnerAccount", BuyerAcc)
            ' Format is always reached through the cast to UI.DataViewColumn, while FooterSum and
            ' isSystem are also set directly on the result of Add elsewhere in this block.
            With DirectCast(.Add("Quantity", Core.Resources.Quantity), UI.DataViewColumn)
                .FooterSum = True
                .Format = DecimalExtension.GetCurrencyFormat(18, 4)
            End With
            DirectCast(.Add("SalePrice", Core.Resources.MTTAccSalePrice), UI.DataViewColumn).Format = commonFormat
            .Add("SaleSumm", MatRepSaleTotalSum).FooterSum = True
            ' The sale VAT and currency columns start flagged isSystem. Their visibility follows
            ' ShowVATSumma and ShowCurrencies in BeforeLoadData.
            With DirectCast(.Add("SaleVATPrice", SaleVATPrice), UI.DataViewColumn)
                .FooterSum = True
                .isSystem = True
            End With
            With DirectCast(.Add("SaleVATSumm", SaleVATSumm), UI.DataViewColumn)
                .FooterSum = True
                .isSystem = True
            End With
            .Add("CurrCode", Core.Resources.Curr).isSystem = True
            With DirectCast(.Add("SalePriceCurr", MatRepSalePriceCur), UI.DataViewColumn)
                .Format = commonFormat
                .isSystem = True
            End With
            With DirectCast(.Add("SaleSummCurr", MatRepSaleTotalSumCur), UI.DataViewColumn)
                .FooterSum = True
                .isSystem = True
            End With

            .Add("DiscountPercent", Core.Resources.DiscountPercent)
            .Add("ItemVAT", Core.Resources.OptionsVAT)

            .Add("SyntIncAccCode", EarnAcc)
            DirectCast(.Add("Cost", MatRepCurrentCost), UI.DataViewColumn).Format = commonFormat
            .Add("CostSumm", MatRepSum).FooterSum = True
            ' The cost VAT columns follow the same pattern as the sale VAT columns and are shown
            ' only when ShowVATSumma is set.
            With DirectCast(.Add("CostVATPrice", Core.Resources.PriceVAT), UI.DataViewColumn)
                .FooterSum = True
                .isSystem = True
            End With
            With DirectCast(.Add("CostVATSumm", CostVATSumm), UI.DataViewColumn)
                .FooterSum = True
                .isSystem = True
            End With
            .Add("SyntExpAccCode", ExpAcc)

            ' The count is an Int32 compared with False, so any nonzero count adds AnGroup1, and a
            ' count of exactly 2 also adds AnGroup2.
            If ParamsAnalyticsCount <> False Then
                .Add("AnGroup1", AnalyticGroup1Short)
                If ParamsAnalyticsCount = 2 Then
                    .Add("AnGroup2", AnalyticGroup2Short)
                End If
            End If
            .Add("Comment", Core.Resources.Comment)
            .Add("Group", Core.Resources.Group)
            .Add("GroupCaption", Core.Resources.Name).isSystem = True
            ' CPACode, VAT and FullCaption are shown only when ShowMTAdditionalColumns is set.
            .Add("Description", Core.Resources.Specification)
            .Add("CPACode", Core.Resources.CPACodeShort)
            .Add("VAT", Core.Resources.OptionsVAT)
            .Add("FullCaption", Core.Resources.FullCaption)

            ' BaseDocDate and BaseDocNum are not toggled in BeforeLoadData. The columns from
            ' IncomeDate through PartyCostVAT are shown only when ShowByDiffParties is set.
            .Add("BaseDocDate", Core.Resources.BaseDocDate).isSystem = True
            .Add("BaseDocNum", Core.Resources.BaseDocNum).isSystem = True
            .Add("IncomeDate", Core.Resources.IncomeDateShort).isSystem = True
            .Add("PartyPartCode", Core.Resources.Supplier).isSystem = True
            .Add("PartyPartCaption", Core.Resources.Name).isSystem = True
            .Add("DocType", Core.Resources.DocumentType).isSystem = True
            .Add("PartyDocNum", Core.Resources.DocNumber).isSystem = True
            With DirectCast(.Add("PartyCost", MTIncomeCost), UI.DataViewColumn)
                .Format = commonFormat
                .isSystem = True
            End With
            With DirectCast(.Add("PartyCostVAT", MTIncomeCost & " " & Core.Resources.WithoutVAT), UI.DataViewColumn)
                .Format = commonFormat
                .isSystem = True
            End With
        End With

        'Потенциально возможные колонки
        mPotentiallyColumns = New List(Of UI.DataViewColumn)
        ' Starts from the columns just defined, so the potential list always contains the fixed
        ' grid columns plus the cache columns added below.
        mPotentiallyColumns.AddRange(Columns.ViewList)

        If ParamsAnalyticsCount <> False Then
            '1-я аналитика
            For Each col As Core.DataColumn In BOS.Cache.AnalyticGroup1.GetDataViewColumns(AnalyticGroup1, "", AnalyticGroup1Short & " - ", False, True)
                ' Each analytic group column from the cache receives the short group title
                ' followed by " - " and is wrapped as a UI.DataViewColumn with the flag True. The
                ' same analytics count rule as the grid columns decides whether the first and
                ' second groups are used.
                mPotentiallyColumns.Add(New UI.DataViewColumn(col, True))
            Next
            If ParamsAnalyticsCount = 2 Then
                '2-я аналитика
                For Each col As Core.DataColumn In BOS.Cache.AnalyticGroup2.GetDataViewColumns(AnalyticGroup2, "", AnalyticGroup2Short & " - ", False, True)
                    mPotentiallyColumns.Add(New UI.DataViewColumn(col, True))
                Next
            End If
        End If

        'Корреспондент
        For Each col As Core.DataColumn In BOS.Cache.Partners.GetDataViewColumns(Core.Resources.Buyer, "", Core.Resources.Buyer & " - ", False, True, True, False)
            ' Buyer, material and service columns are added whatever the parameters say, so they
            ' are always offered as potential columns.
            mPotentiallyColumns.Add(New UI.DataViewColumn(col, True))
        Next

        'Товары
        For Each col As Core.DataColumn In BOS.Cache.Materials.GetDataViewColumns(MaterialValue, "", MaterialValueShort & " - ", False, False, False)
            mPotentiallyColumns.Add(New UI.DataViewColumn(col, True))
        Next

        ' Услуги
        For Each col As Core.DataColumn In BOS.Cache.Services.GetDataViewColumns(Core.Resources.Service, "", Core.Resources.Service & " - ", False, False, False)
            mPotentiallyColumns.Add(New UI.DataViewColumn(col, True))
        Next

    End Sub

#End Region

#Region " Properties "

#Region " Input params "

    ''' <summary>
    ''' Holds the analytics count read in the constructor; no other member in this class changes it.
    ''' </summary>
    Private ParamsAnalyticsCount As Int32
    ''' <summary>
    ''' Each typed property in this region is a thin accessor over the Parameters entry with the
    ''' same key. The getter's CType expects the stored value to already have that type, as set by
    ''' the constructor defaults or by ApplyParams.
    ''' </summary>
    Public Property DateBegin() As Date
        Get
            Return CType(Parameters("DateBegin").Value, Date)
        End Get
        Set(ByVal value As Date)
            Parameters("DateBegin").Value = value
        End Set
    End Property

    Public Property DateEnd() As Date
        Get
            Return CType(Parameters("DateEnd").Value, Date)
        End Get
        Set(ByVal value As Date)
            Parameters("DateEnd").Value = value
        End Set
    End Property

    Public Property Storage() As String
        Get
            Return CType(Parameters("Storage").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("Storage").Value = value
        End Set
    End Property

    Public Property MaterialGroup() As String
        Get
            Return CType(Parameters("MaterialGroup").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("MaterialGroup").Value = value
        End Set
    End Property
    
    ''' <summary>
    ''' Holds a material code, not an ID. ApplyParametersToDataProvider resolves it through the
    ''' materials cache each time parameters are applied.
    ''' </summary>
    Public Property MaterialCode() As String
        Get
            Return CType(Parameters("MaterialCode").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("MaterialCode").Value = value
        End Set
    End Property

    Public Property ServiceCode() As String
        Get
            Return CType(Parameters("ServiceCode").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("ServiceCode").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a fixed asset code that ApplyParametersToDataProvider loads through InvNum. Any
    ''' failure while loading yields FAID -1.
    ''' </summary>
    Public Property FACode() As String
        Get
            Return CType(Parameters("FACode").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("FACode").Value = value
        End Set
    End Property

    Public Property SyntIncAccCode() As String
        Get
            Return CType(Parameters("SyntIncAccCode").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("SyntIncAccCode").Value = value
        End Set
    End Property

    Public Property SyntExpAccCode() As String
        Get
            Return CType(Parameters("SyntExpAccCode").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("SyntExpAccCode").Value = value
        End Set
    End Property

    Public Property PartnerType() As String
        Get
            Return CType(Parameters("PartnerType").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("PartnerType").Value = value
        End Set
    End Property

    Public Property PartnerCode() As String
        Get
            Return CType(Parameters("PartnerCode").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("PartnerCode").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Its Parameters entry exists only under the Armenia localization, the same condition under
    ''' which the rest of this class reads or writes it.
    ''' </summary>
    Public Property OperationTypes() As String
        Get
            Return CType(Parameters("OperationTypes").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("OperationTypes").Value = value
        End Set
    End Property

    ''' <summary>
    ''' When set, BeforeLoadData shows the income date, supplier, document type and party cost
    ''' columns, and the flag is passed to the data provider.
    ''' </summary>
    Public Property ShowByDiffParties() As Boolean
        Get
            Return CType(Parameters("ShowByDiffParties").Value, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowByDiffParties").Value = value
        End Set
    End Property

    Public Property CurrCode() As String
        Get
            Return CType(Parameters("CurrCode").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("CurrCode").Value = value
        End Set
    End Property

    Public Property ShowCurrencies() As Boolean
        Get
            Return CType(Parameters("ShowCurrencies").Value, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowCurrencies").Value = value
        End Set
    End Property

    Public Property ShowVATSumma() As Boolean
        Get
            Return CType(Parameters("ShowVATSumma").Value, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowVATSumma").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Holds "1" or "2". The dialog control for it is named MTCodeCaption, and ApplyParams maps
    ''' between the two names.
    ''' </summary>
    Public Property MTCodeCaptionOption() As String
        Get
            Return CType(Parameters("MTCodeCaptionOption").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("MTCodeCaptionOption").Value = value
        End Set
    End Property

    Public Property MTGroupCodeCaptionOption() As String
        Get
            Return CType(Parameters("MTGroupCodeCaptionOption").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("MTGroupCodeCaptionOption").Value = value
        End Set
    End Property

    Public Property StorageCodeCaptionOption() As String
        Get
            Return CType(Parameters("StorageCodeCaptionOption").Value, String)
        End Get
        Set(ByVal value As String)
            Parameters("StorageCodeCaptionOption").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Besides showing the CPACode, VAT and FullCaption columns, this flag decides whether the
    ''' dialog's Additional group opens expanded when stored values are used.
    ''' </summary>
    Public Property ShowMTAdditionalColumns() As Boolean
        Get
            Return CType(Parameters("ShowMTAdditionalColumns").Value, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowMTAdditionalColumns").Value = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Filled once in the constructor and returned by PotentiallyColumns as the same list instance.
    ''' </summary>
    Private mPotentiallyColumns As List(Of UI.DataViewColumn)
    Public Overrides ReadOnly Property PotentiallyColumns() As List(Of UI.DataViewColumn)
        Get
            Return mPotentiallyColumns
        End Get
    End Property
    ''' <summary>
    ''' Sorting is fixed. BeforeLoadData applies ascending Date, DocNum and Storage sorting when the
    ''' panel is not already sorted.
    ''' </summary>
    Public Overrides ReadOnly Property AllowChangeSorting() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "SalesJournal"
        End Get
    End Property

    Public Overrides ReadOnly Property DataViewGroup() As String
        Get
            Return "SalesJournal"
        End Get
    End Property

    ''' <summary>
    ''' With no data view extension, the caption is SalesBetween formatted with both dates, for
    ''' example period 01/03/24 to 31/03/24 in dd/MM/yy form. Otherwise it is the schema caption
    ''' followed by "begin - end".
    ''' </summary>
    Public Overrides Function Caption() As String
        If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
            Return String.Format(SalesBetween, DateExtension.FormatDDMMYY(DateBegin), DateExtension.FormatDDMMYY(DateEnd))
        Else
            Return DataProvider.Schema.Caption & " " & DateExtension.FormatDDMMYY(DateBegin) & " - " & DateExtension.FormatDDMMYY(DateEnd)
        End If
    End Function

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Warehouse_Reports_Sales"
        End Get
    End Property

    ''' <summary>
    ''' Edit and Delete permissions both come from the base class AllowOperation, while View,
    ''' Preview and document history are always allowed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowEdit() As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowPreview() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDocumentHistory() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Without a data view extension, loading is always indicated; with one, the base class
    ''' decides.
    ''' </summary>
    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            If String.IsNullOrWhiteSpace(DataProvider.Schema.DataViewExtensionName) Then
                Return LoadIndication.Allways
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

#End Region

#Region " Methods "

    ''' <summary>
    ''' A new dialog is created on each call and bound to this view, so it reads and writes this
    ''' instance's parameters.
    ''' </summary>
    Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        Dim d As New SalesJournalShowDialog(Me)
        Return d.ShowDialog(UseParamValues, IsRefreshMode)
    End Function

    ''' <summary>
    ''' Copies the parameters into the data provider and resolves the entered codes into IDs. The
    ''' value -1 is used whenever a code is empty or cannot be found, so an unknown code is passed
    ''' on as an ID of -1.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()

        With CType(DataProvider, SalesJournalDataProvider)
            .DateBegin = DateBegin
            .DateEnd = DateEnd
            .Storage = Storage
            .MaterialGroup = MaterialGroup
            ' Example: a blank material code gives MTID -1. A code missing from the materials
            ' cache also gives -1, and a found code gives its MTID.
            If String.IsNullOrWhiteSpace(MaterialCode) Then
                .MTID = -1
            Else
                Dim mt = BOS.Cache.Materials.GetMaterialByCode(MaterialCode, True)
                If mt IsNot Nothing Then
                    .MTID = mt.MTID
                Else
                    .MTID = -1
                End If
            End If
            If String.IsNullOrWhiteSpace(ServiceCode) Then
                .ServiceID = -1
            Else
                Dim srv = BOS.Cache.Services.GetServiceByCode(ServiceCode, True)
                If srv IsNot Nothing Then
                    .ServiceID = srv.ServID
                Else
                    .ServiceID = -1
                End If
            End If
            ' Fixed assets are not looked up in a cache. An InvNum is loaded by code, and any
            ' exception during that load is swallowed and turned into FAID -1.
            If String.IsNullOrWhiteSpace(FACode) Then
                .FAID = -1
            Else
                Try
                    Dim faIn As New InvNum(BOS)
                    faIn.Load(FACode)
                    .FAID = faIn.InvNumID
                Catch ex As Exception
                    .FAID = -1
                End Try
            End If
            .SyntIncAccCode = SyntIncAccCode
            .SyntExpAccCode = SyntExpAccCode
            .PartnerType = PartnerType
            ' Partners follow the same pattern as materials and services: an empty or unknown code
            ' gives PartnerID -1.
            If String.IsNullOrWhiteSpace(PartnerCode) Then
                .PartnerID = -1
            Else
                Dim part = BOS.Cache.Partners.GetPartnerByCode(PartnerCode, True)
                If part IsNot Nothing Then
                    .PartnerID = part.PartID
                Else
                    .PartnerID = -1
                End If
            End If
            ' Only under the Armenia localization, matching the registration of the parameter in
            ' the constructor.
            If SettingsHelper.Localization = Localizations.Armenia Then .OperationTypes = OperationTypes
            .CurrCode = CurrCode
            .ShowCurrencies = ShowCurrencies
            .ShowVATSumma = ShowVATSumma
            .ShowByDiffParties = ShowByDiffParties
            .MTCodeCaptionOption = MTCodeCaptionOption
            .MTGroupCodeCaptionOption = MTGroupCodeCaptionOption
            .StorageCodeCaptionOption = StorageCodeCaptionOption
            .ShowMTAdditionalColumns = ShowMTAdditionalColumns

        End With
    End Sub

    ''' <summary>
    ''' Runs after the base preparation and sets visibility from the current parameters on every
    ''' load, so changing a flag in the dialog takes effect on the next load.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        MyBase.BeforeLoadData(dvp)

        With dvp
            ' With MTCodeCaptionOption "2", only the combined code and name column shows. With
            ' "1", code and name show separately. Any other value hides all three.
            .ColumnVisible("ItemCodeCaption") = MTCodeCaptionOption = "2"
            .ColumnVisible("ItemCode") = MTCodeCaptionOption = "1"
            .ColumnVisible("ItemName") = MTCodeCaptionOption = "1"
            ' The currency and VAT columns follow ShowCurrencies and ShowVATSumma. DiffVATSumm is
            ' not added in the constructor.
            .ColumnVisible("CurrCode") = ShowCurrencies
            .ColumnVisible("CostVATSumm") = ShowVATSumma
            .ColumnVisible("CostVATPrice") = ShowVATSumma
            .ColumnVisible("SaleVATSumm") = ShowVATSumma
            .ColumnVisible("SaleVATPrice") = ShowVATSumma
            .ColumnVisible("DiffVATSumm") = ShowVATSumma
            .ColumnVisible("SalePriceCurr") = ShowCurrencies
            .ColumnVisible("SaleSummCurr") = ShowCurrencies

            ' The party detail columns follow ShowByDiffParties.
            .ColumnVisible("IncomeDate") = ShowByDiffParties
            .ColumnVisible("PartyPartCode") = ShowByDiffParties
            .ColumnVisible("PartyPartCaption") = ShowByDiffParties
            .ColumnVisible("PartyDocNum") = ShowByDiffParties
            .ColumnVisible("DocType") = ShowByDiffParties
            .ColumnVisible("PartyCost") = ShowByDiffParties
            .ColumnVisible("PartyCostVAT") = ShowByDiffParties

            ' The group and storage caption columns show only for option "2".
            .ColumnVisible("GroupCaption") = MTGroupCodeCaptionOption = "2"
            .ColumnVisible("StorageCaption") = StorageCodeCaptionOption = "2"

            .ColumnVisible("CPACode") = ShowMTAdditionalColumns
            .ColumnVisible("VAT") = ShowMTAdditionalColumns
            .ColumnVisible("FullCaption") = ShowMTAdditionalColumns

            ' The default sort is applied only when the panel has no sorting yet, so a sort
            ' already present on the panel is kept.
            If Not .IsSorted Then
                .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                .ColumnSortOrder("DocNum") = DevExpress.Data.ColumnSortOrder.Ascending
                .ColumnSortOrder("Storage") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With

    End Sub

    Public Overrides Sub Edit()
        ShowDoc()
    End Sub

    Public Overrides Sub View()
        ShowDoc(True)
    End Sub

    ''' <summary>
    ''' Shared by Edit and View, which differ only in the read-only flag. It does nothing when there
    ''' is no current panel or no focused row, and it opens the document identified by the row's
    ''' Base.
    ''' </summary>
    Private Sub ShowDoc(Optional ByVal IsReadOnly As Boolean = False)
        If Main.CurrentViewPanel Is Nothing Then Return

        With Main.CurrentViewPanel
            If IsNothing(.FocusedRow) Then Return

            Dim row As SalesJournalDataProvider.DataRow = .FocusedRow
            If row IsNot Nothing Then
                ShowDocument(row.Base, 0, IsReadOnly, False, .Id)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Deletes the document behind the focused row. Only when DeleteDocument reports success is the
    ''' panel updated for that document's Guid.
    ''' </summary>
    Public Overrides Sub Delete()
        If Main.CurrentViewPanel Is Nothing Then Return

        With Main.CurrentViewPanel
            If IsNothing(.FocusedRow) Then Return

            Dim row As SalesJournalDataProvider.DataRow = .FocusedRow
            If row IsNot Nothing Then
                Dim dOper As Guid = row.Base
                If DeleteDocument(dOper, 0, False) Then
                    .Update(dOper, True)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' RowHandle -1 means the focused row; any other value picks that row from the current panel.
    ''' It returns the first item of the preview template tuple, or Nothing when no row is found.
    ''' </summary>
    Public Overrides Function Preview(Optional ByVal RowHandle As Int32 = -1, Optional ByVal Template As Core.Directories.PrintTemplate = Nothing) As Object
        Dim docRow As SalesJournalDataProvider.DataRow
        If RowHandle = -1 Then docRow = Main.CurrentViewPanel.FocusedRow Else docRow = Main.CurrentViewPanel.Row(RowHandle)
        If docRow IsNot Nothing Then Return GetDocumentPreviewTemplate(docRow.Base).Item1
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens the change log for the focused row's Base document.
    ''' </summary>
    Public Overrides Sub DocumentHistory()
        If Main.CurrentViewPanel Is Nothing Then Return

        Dim r As SalesJournalDataProvider.DataRow = Main.CurrentViewPanel.FocusedRow
        If r IsNot Nothing Then
            With New Core.UI.Reports.DocumentLogDataView(r.Base)
                .Show(False, True)
            End With
        End If
    End Sub

#Region "InitContextFunctions"
    ''' <summary>
    ''' Registers the create-document context command only when a panel exists and has a focused
    ''' row.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Main.CurrentViewPanel Is Nothing Then Exit Sub

        With Main.CurrentViewPanel
            If IsNothing(.FocusedRow) Then Exit Sub

            .AddContextFunction("ContextFunctions", "CreateDoc", Core.Resources.CreateDoc, AddressOf CreateNewMTReturnFromCustomer, "", "", False, True)
        End With
    End Sub

    ''' <summary>
    ''' Builds an unsaved customer return from sales journal rows and opens it in a window. Any
    ''' exception, including the rule violations thrown here, goes to Settings.ErrorHandler instead
    ''' of propagating.
    ''' </summary>
    Private Sub CreateNewMTReturnFromCustomer()
        Try
            Dim rows As New List(Of SalesJournalDataProvider.DataRow)
            Dim currCode As String = ""

            Dim DocVATType = ""
            Dim DocDiffVATType = ""

            ' Stored as the income account of every return row created below.
            Dim IncomeAcc = BOS.Params.ReturnFromCustomerIncAcc

            ' With at most one row selected, the focused row is used when nothing is selected;
            ' otherwise the single selected row is used. The currency and VAT type checks below
            ' run only for multiple rows.
            If Main.CurrentViewPanel.GetSelectedCount() <= 1 Then
                Dim row As SalesJournalDataProvider.DataRow
                If Not Main.CurrentViewPanel.GetSelectedAny Then
                    row = Main.CurrentViewPanel.FocusedRow
                Else
                    row = Main.CurrentViewPanel.GetSelectedRows(Of SalesJournalDataProvider.DataRow)()(0)
                End If
                If row IsNot Nothing Then
                    ' In the single-row path, a row with OpType "V" and a service row both throw.
                    ' In the multi-row path, service rows are skipped instead.
                    If row.OpType = "V" Then Throw New ASException(BusinessObjects.Resources.Resources.ErrInvalidBaseDocTypeForMTReturn)
                    If row.ItemType = CStr(CommonConst.InvoiceRowType.Services) Then Throw New ASException(BusinessObjects.Resources.Resources.ErrInvalidItemTypeForMTReturn)
                    rows.Add(row)
                End If
            Else
                ' Every selected row is checked for OpType "V" first, so even a service row with
                ' that type stops the whole command.
                For Each row As SalesJournalDataProvider.DataRow In Main.CurrentViewPanel.GetSelectedRows(Of SalesJournalDataProvider.DataRow)()
                    If row.OpType = "V" Then Throw New ASException(BusinessObjects.Resources.Resources.ErrInvalidBaseDocTypeForMTReturn)
                    If row.ItemType <> CStr(CommonConst.InvoiceRowType.Services) Then
                        ' The first non-service row fixes the currency, and any later row with a
                        ' different currency throws.
                        If Not String.IsNullOrWhiteSpace(currCode) AndAlso currCode <> row.CurrCode Then Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentCurrNotAllowedForMTReturn)
                        currCode = row.CurrCode

                        ' Rows with OpType "T" have their VAT type mapped: "5" becomes "2", "3"
                        ' stays "3", and any other value becomes "4". Rows of any other type keep
                        ' their own DocVATType.
                        If row.OpType = "T" Then
                            Select Case row.DocVATType
                                Case "5"
                                    DocVATType = "2"
                                Case "3"
                                    DocVATType = "3"
                                Case Else
                                    DocVATType = "4"
                            End Select
                        Else
                            DocVATType = row.DocVATType
                        End If

                        ' The first mapped type fixes DocDiffVATType. For example, "T" rows with
                        ' types "5" and "7" map to "2" and "4" and throw.
                        If Not String.IsNullOrWhiteSpace(DocDiffVATType) AndAlso Not (DocVATType = DocDiffVATType) Then Throw New ASException(BusinessObjects.Resources.Resources.ErrDifferentVATTypeNotAllowedForMTReturn)
                        DocDiffVATType = DocVATType
                        rows.Add(row)
                    End If
                Next

                ' A selection made up only of service rows leaves nothing to return, so it throws.
                If rows.Count = 0 Then Throw New ASException(BusinessObjects.Resources.Resources.ErrInvalidItemTypeForMTReturn)
            End If

            ' Base, buyer code and buyer account start from the first row and collapse to
            ' Guid.Empty or "" as soon as any row differs. Rows from two documents therefore
            ' produce a return with no base document.
            If rows.Count > 0 Then
                Dim Base = rows(0).Base
                Dim BuyerCode = rows(0).PartnerCode
                Dim BuyerSyntAcc = rows(0).PartnerAccount

                For Each row As SalesJournalDataProvider.DataRow In rows
                    If row.Base <> Base Then Base = Guid.Empty
                    If row.PartnerCode <> BuyerCode Then BuyerCode = ""
                    If row.PartnerAccount <> BuyerSyntAcc Then BuyerSyntAcc = ""
                Next

                Dim Doc As New MTReturnFromCustomer(BOS)
                With Doc
                    Dim mt As MTInvoiceRetail.MTInvoiceSpecificationRow
                    Dim material As MaterialsCacheRow
                    Dim RowID As Int32 = 0
                    Dim CurrCoeff As Decimal
                    Dim UnitCoeff As Decimal

                    ' With a single base document, the buyer, currency and VAT header fields are
                    ' not filled here.
                    .BaseISN = Base

                    ' Without a common base, the header is built from the rows. The partner is
                    ' loaded only when all rows share one buyer code.
                    If Base = Guid.Empty Then
                        .BuyerCode = BuyerCode
                        .BuyerSyntAcc = BuyerSyntAcc
                        If Not String.IsNullOrWhiteSpace(BuyerCode) Then
                            Dim part As New Partner(BOS, BuyerCode, True)
                            .BuyerName = part.Caption
                            .BuyerLegalAddress = part.Address
                            .BuyerBusinessAddress = part.BusinessAddress
                            .BuyerForeign = part.Foreign
                            .BuyerSettlAcc = part.DefaultSettlementAccount
                            .BuyerTaxCode = part.TaxCode
                            .BuyerMngPost = part.ManagerPost
                            .BuyerMngName = part.ManagerFIO
                            .BuyerChiefAccPost = part.ChiefaccPost
                            .BuyerChiefAccName = part.ChiefaccFIO
                        End If
                        .CurrCode = currCode
                        .VATType = DocDiffVATType

                        ' Exchange coefficients are fetched only for a currency other than BOS.NCC
                        ' and are used later to convert costs.
                        If currCode <> BOS.NCC Then
                            BOS.CS.GetExchangeRates(currCode, Settings.HostingEnvironment.CurrentDate, CurrCoeff, UnitCoeff, Date.MinValue)
                        End If

                        .VATSyntAcc = BOS.Params.CrVATAccount
                    End If

                    ' VATRate is read as a percentage, and NoDiscount is True when discounts are
                    ' not in use.
                    Dim VATRate = BOS.Params.VAT
                    Dim NoDiscount = Not BOS.Params.DiscountUse

                    For Each row As SalesJournalDataProvider.DataRow In rows
                        mt = New MTInvoiceRetail.MTInvoiceSpecificationRow(Doc)

                        With mt
                            .ItemType = row.ItemType
                            .Storage = row.Storage
                            .ItemID = row.ItemID
                            .ItemCode = row.ItemCode
                            .ItemName = row.ItemName
                            .UnitBrief = row.UnitBrief

                            ' Quantity, prices, discount, sum and VAT flag are refilled from the
                            ' original invoice row identified by Base and RowID.
                            BOS.CS.GetDataFromInvoiceListRow(row.Base, row.RowID, .Quantity, .InitPrice, .Discount, .Price, .Summa, .VAT)

                            ' With discounts off, the discount is cleared and the initial price is
                            ' set equal to the final price.
                            If NoDiscount Then
                                .Discount = 0
                                .InitPrice = .Price
                            End If

                            ' When the journal quantity differs from the invoice row, the sum is
                            ' recomputed from the price. For example, quantity 3 at price 12.50
                            ' gives Summa 37.50, rounded to 2 places.
                            If .Quantity <> row.Quantity Then
                                .Quantity = row.Quantity
                                .Summa = DecimalExtension.RoundAs(.Quantity * .Price, 2)
                            End If

                            ' Adds VAT for each non-zero VAT-bearing row to the document total,
                            ' using the document's VAT type.
                            If .Summa <> 0 AndAlso .VAT Then
                                Doc.SummVAT += BOS.CS.CalcVATAmountByType(.Summa, Doc.VATType, 2)
                            End If

                            ' Costs are set only for material rows when there is no common base.
                            ' They are copied as-is in BOS.NCC; otherwise they are converted by
                            ' multiplying by UnitCoeff and dividing by CurrCoeff, for example cost
                            ' 100 with UnitCoeff 1 and CurrCoeff 400 gives 0.25.
                            If Base = Guid.Empty AndAlso .ItemType = CStr(CommonConst.InvoiceRowType.Materials) Then
                                If currCode = BOS.NCC() Then
                                    .CostPrice = row.Cost
                                    .CostSumma = row.CostSumm
                                Else
                                    .CostPrice = DecimalExtension.RoundAs(row.Cost * UnitCoeff / CurrCoeff, 4)
                                    .CostSumma = DecimalExtension.RoundAs(row.CostSumm * UnitCoeff / CurrCoeff, 2)
                                End If

                                material = BOS.Cache.Materials.GetMaterialByID(.ItemID, True)
                                If material IsNot Nothing Then
                                    ' The VAT on cost uses the rate as a percent, so CostSumma 200
                                    ' at rate 20 gives VATSumma 40.00. The cost account comes from
                                    ' the cached material.
                                    If material.VAT Then .VATSumma = DecimalExtension.RoundAs(.CostSumma * VATRate / 100, 2)
                                    .CostSyntAcc = material.SyntAcc
                                End If
                            End If


                            ' The expense account comes from the journal row.
                            .ExpenseSyntAcc = row.SyntExpAccCode
                            .IncomeSyntAcc = IncomeAcc

                            ' Rows are numbered from 0 in selection order, and MaxRowId ends as
                            ' the row count.
                            .RowID = RowID

                        End With
                        .MTList.Add(mt)

                        RowID += 1
                    Next
                    ' The document total is the rounded sum of row sums. For VAT type "1", the
                    ' accumulated SummVAT is added on top.
                    .MaxRowId = RowID
                    .Summ = DecimalExtension.RoundAs(.MTList.Sum(Function(row As MTInvoiceRetail.MTInvoiceSpecificationRow) row.Summa), 2)
                    If .VATType = "1" Then .Summ += .SummVAT
                End With

                ' The window is shown with the prepared document. Accounts are not refilled from
                ' parameters, and the window is told that the document is based on the sales
                ' journal.
                With New MTReturnFromCustomerWindow
                    .FillAccountsFromParams = False
                    .BasedOnSalesJournal = True
                    .Doc = Doc
                    .Show(False)
                End With
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub
#End Region

#End Region

#Region " Parameters Dialog "

    ''' <summary>
    ''' Parameters dialog for the sales journal. Prepare builds its controls, ApplyParams copies the
    ''' control values back into the bound view, and the validation handler checks the period.
    ''' </summary>
    Public Class SalesJournalShowDialog
        Inherits DataViewParametersDialogWindow

        Private mDataView As SalesJournalDataView
        Sub New(ByVal DataView As SalesJournalDataView)
            MyBase.New(DataView, Nothing)
            mDataView = DataView
        End Sub

        ''' <summary>
        ''' When useParamValues is False, controls get defaults: blank codes, unchecked flags,
        ''' option "1" and the hosting environment's period. In refresh mode, the store-values
        ''' button and the columns tab are omitted.
        ''' </summary>
        Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)

            ' A single chart of accounts view serves both the income and the expense account
            ' dropdowns.
            Dim dvChartOfAccounts = New ChartOfAccountsListDataView(True)
            Caption = SalesJournal
            Name = mDataView.Name()
            HelpId = mDataView.HelpID

            Dim periodGroup = AddHorizontalLayoutGroup()
            If Not isRefreshMode Then AddStoreValuesButton(periodGroup)

            ' Both dates are placed in the period group, and the special date button is bound to
            ' these two controls.
            Dim tb1 = AddDateControl(periodGroup, "DateBegin", Core.Resources.DatePeriod, False, True, Not useParamValues)
            tb1.EditValue = If(useParamValues, mDataView.DateBegin, Settings.HostingEnvironment().DateBegin)
            Dim tb2 = AddDateControl(periodGroup, "DateEnd", "", False, True, Not useParamValues)
            tb2.EditValue = If(useParamValues, mDataView.DateEnd, Settings.HostingEnvironment().DateEnd)

            AddSpecialDateButton(periodGroup, tb1, tb2)

            Dim tabControl = AddTabControl(Nothing)
            'General
            Dim generalGroup = AddTabedGroup(tabControl, Core.Resources.General)
            With AddDropDownControl(generalGroup, "Storage", Core.Resources.Storage, New StoragesDataView)
                .Code = If(useParamValues, mDataView.Storage, String.Empty)
            End With
            With AddDropDownControl(generalGroup, "MaterialGroup", Core.Resources.Group, New MTGroupDataView)
                .Code = If(useParamValues, mDataView.MaterialGroup, String.Empty)
            End With

            ' The material and service dropdowns pass extra layout and behavior arguments that the
            ' other dropdowns leave at their defaults.
            With AddDropDownControl(generalGroup, "MaterialCode", MaterialValue, New MaterialsDataView(False), False, False, Not useParamValues, True, 12)
                .Code = If(useParamValues, mDataView.MaterialCode, String.Empty)
            End With
            With AddDropDownControl(generalGroup, "ServiceCode", Core.Resources.Service, New ServicesDataView, False, False, True, True, 6)
                .Code = If(useParamValues, mDataView.ServiceCode, String.Empty)
            End With
            With AddDropDownControl(generalGroup, "FACode", FixedAssets, New FACardFoldersDataView("4", True))
                .Code = If(useParamValues, mDataView.FACode, String.Empty)
            End With

            With AddDropDownControl(generalGroup, "PartnerType", PartnerGroup, New PartnerGroupDataView)
                .Code = If(useParamValues, mDataView.PartnerType, String.Empty)
            End With
            With AddDropDownControl(generalGroup, "PartnerCode", Core.Resources.Buyer, New PartnersDataView(ShowPartnersModeType.CodeCaption))
                .Code = If(useParamValues, mDataView.PartnerCode, String.Empty)
            End With

            With AddDropDownControl(generalGroup, "SyntIncAccCode", EarnAcc, dvChartOfAccounts, False, False, Not useParamValues)
                .Code = If(useParamValues, mDataView.SyntIncAccCode, String.Empty)
            End With

            With AddDropDownControl(generalGroup, "SyntExpAccCode", ExpAcc, dvChartOfAccounts, False, False, Not useParamValues)
                .Code = If(useParamValues, mDataView.SyntExpAccCode, String.Empty)
            End With
            ' The multi-select control exists only under the Armenia localization and stores its
            ' selection as one string.
            If SettingsHelper.Localization = Localizations.Armenia Then AddMultiSelectDropDownControl(generalGroup, "OperationTypes", MatRepOperationType, New MTOperationsDataView(True), False, True).SelectedString = If(useParamValues, mDataView.OperationTypes, String.Empty)
            AddBooleanControl(generalGroup, "ShowByDiffParties", Core.Resources.ByDiffParties, True, False).IsChecked = If(useParamValues, mDataView.ShowByDiffParties, False)
            AddDropDownControl(generalGroup, "CurrCode", Core.Resources.Currency, New Core.UI.Directories.CurrencyDataView(True)).Code = If(useParamValues, mDataView.CurrCode, String.Empty)

            AddLine(generalGroup)
            AddBooleanControl(generalGroup, "ShowCurrencies", BusinessObjects.Resources.Resources.ShowCurrencies, True, False).IsChecked = If(useParamValues, mDataView.ShowCurrencies, False)
            AddBooleanControl(generalGroup, "ShowVATSumma", BusinessObjects.Resources.Resources.ShowVATSumma, True, False).IsChecked = If(useParamValues, mDataView.ShowVATSumma, False)

            ' Дополнительные
            Dim additionalGroup = AddVerticalLayoutGroup(generalGroup, DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox, Core.Resources.Additional)
            With additionalGroup
                .Orientation = System.Windows.Controls.Orientation.Vertical
                .HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                .Width = 650
                .IsCollapsible = True
                ' The Additional group starts expanded only when stored values are used and
                ' ShowMTAdditionalColumns was set; otherwise it starts collapsed.
                .IsCollapsed = If(useParamValues AndAlso mDataView.ShowMTAdditionalColumns, False, True)
            End With
            ' These controls are named MTCodeCaption, MTGroupCodeCaption and StorageCodeCaption,
            ' not by the parameter keys, and ApplyParams reads them under those names.
            AddDropDownControl(additionalGroup, "MTCodeCaption", ShowCodeCaption, New MTCodeAndCaptionReviewOptionDataView, True, False).Code = If(useParamValues, mDataView.MTCodeCaptionOption, "1")
            AddDropDownControl(additionalGroup, "MTGroupCodeCaption", ShowMTGroupCodeCaption, New CodeAndCaptionReviewOptionDataView, True, False).Code = If(useParamValues, mDataView.MTGroupCodeCaptionOption, "1")
            AddDropDownControl(additionalGroup, "StorageCodeCaption", ShowStorageCodeCaption, New CodeAndCaptionReviewOptionDataView, True, False).Code = If(useParamValues, mDataView.StorageCodeCaptionOption, "1")
            AddBooleanControl(additionalGroup, "ShowMTAdditionalColumns", ShowAdditionalColumns, True, False).IsChecked = If(useParamValues, mDataView.ShowMTAdditionalColumns, False)

            If Not isRefreshMode Then
                AddColumnsSelectionTab(tabControl, generalGroup, generalGroup)
            End If
        End Sub

        ''' <summary>
        ''' Runs the base logic first, then copies each control value into the matching view
        ''' property. The keys must match the names used in Prepare, not the parameter keys.
        ''' </summary>
        Public Overrides Sub ApplyParams(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
            MyBase.ApplyParams(useParamValues, isRefreshMode)
            With mDataView
                .DateBegin = CType(Value("DateBegin"), Date)
                .DateEnd = CType(Value("DateEnd"), Date)
                .Storage = CType(Value("Storage"), String)
                .MaterialGroup = CType(Value("MaterialGroup"), String)
                .MaterialCode = CType(Value("MaterialCode"), String)
                .ServiceCode = CType(Value("ServiceCode"), String)
                .FACode = CType(Value("FACode"), String)
                .SyntIncAccCode = CType(Value("SyntIncAccCode"), String)
                .SyntExpAccCode = CType(Value("SyntExpAccCode"), String)
                .PartnerType = CType(Value("PartnerType"), String)
                .PartnerCode = CType(Value("PartnerCode"), String)
                ' The OperationTypes control is read only under the Armenia localization, matching
                ' Prepare.
                If SettingsHelper.Localization = Localizations.Armenia Then .OperationTypes = CType(Value("OperationTypes"), String)
                .ShowByDiffParties = CType(Value("ShowbyDiffParties"), Boolean)
                .CurrCode = CType(Value("CurrCode"), String)
                .ShowCurrencies = CType(Value("ShowCurrencies"), Boolean)
                .ShowVATSumma = CType(Value("ShowVATSumma"), Boolean)
                ' Maps the shorter control names back onto the caption option parameters.
                .MTCodeCaptionOption = CType(Value("MTCodeCaption"), String)
                .MTGroupCodeCaptionOption = CType(Value("MTGroupCodeCaption"), String)
                .StorageCodeCaptionOption = CType(Value("StorageCodeCaption"), String)
                .ShowMTAdditionalColumns = CType(Value("ShowMTAdditionalColumns"), Boolean)
            End With
        End Sub

        ''' <summary>
        ''' Handles the base WindowValidation event and passes both dates to
        ''' Settings.ValidateWrongPeriod.
        ''' </summary>
        Private Sub ParametersDialogValidation(ByVal dialog As UI.DialogWindow, ByVal args As DialogWindowValidationArgs) Handles MyBase.WindowValidation
            With dialog
                Settings.ValidateWrongPeriod(CType(.Value("DateBegin"), Date), CType(.Value("DateEnd"), Date), True)
            End With
        End Sub

    End Class

#End Region

End Class
End Namespace

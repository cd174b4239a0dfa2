' Edits a stock-movement document between two storages, with a shipping tab for its electronic
' waybill and a tab of accounting entries. ConstructUI builds every control once; OnNew, OnEdit
' and OnView fill them from Doc through LoadDataToControls and then set which parts are locked.
' While editing, grid and drop-down handlers keep MTMoveList, the Doc's selected-lots list
' (matched by RowID) and the row counter maxRowId in step. FillDocument copies the controls back
' into Doc before a store, and AfterStore advances the document-number counter. The RS region
' saves Doc and sends the waybill inside one database transaction, reloading Doc from the database
' if any step throws.
Imports System.ComponentModel
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.WPFClient.Reports
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Accountant.WPFClient.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.Reports
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows
Imports QuataVik.Core.UI.GE.GE
Imports System.ServiceModel
Imports QuataVik.Core.GE
Imports QuataVik.Core.GE.eWayBills

''' <summary>
''' Doc is typed as MTMoveGE through the generic base argument, so MTMoveGE members such as
''' WayBillN, the shipping fields and MTExpDocSelectedPartiesList can be read and written directly
''' throughout the window.
''' </summary>
Public Class MTMoveGEWindow
    Inherits POEntriesDocumentWindow(Of Accountant.BusinessObjects.MTMoveGE)

    Protected Overrides ReadOnly Property Caption() As String
        Get
            Return Accountant.BusinessObjects.Resources.Resources.DocMTMove
        End Get
    End Property

    ''' <summary>
    ''' Returns a fixed key string rather than a resource, so it does not change with the interface
    ''' language.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Warehouse_Documents_Movement"
        End Get
    End Property


#Region " Controls "

    Private WithEvents DC_Date As Core.UI.DateEditControl
    ''' <summary>
    ''' Changing this storage fills the shipping start address and sending person, and resets the
    ''' lots chosen on every row, because those lots were picked for the old storage.
    ''' </summary>
    Private WithEvents DD_StorageExpense As Core.UI.DropDownControl
    Private WithEvents BE_DocNum As Core.UI.ButtonEditExt
    Private WithEvents DD_StorageIncome As Core.UI.DropDownControl
    ''' <summary>
    ''' Its price-list code is passed to the availability browser and to the lot dialogs, and is
    ''' stored as PrintWithSellingPrice.
    ''' </summary>
    Private DD_PrintWithSellingPrices As Core.UI.DropDownControl
    ''' <summary>
    ''' Created only when Doc.ParamAnalyticsCount is not zero, so it can be Nothing; each use in
    ''' this window is inside the same count check.
    ''' </summary>
    Private WithEvents DD_AnalyticGroup1 As Core.UI.DropDownControl
    Private WithEvents DD_AnalyticGroup2 As Core.UI.DropDownControl
    Private CB_Comment As Core.UI.ComboBoxEditExt
    ''' <summary>
    ''' Rows are added, duplicated, moved and removed through this grid's events, which act on
    ''' MTMoveList rather than on the grid directly.
    ''' </summary>
    Private WithEvents MTMoveGrid As Core.UI.DocumentGridControl
    Private WithEvents MTMoveTableView As TableView
    ''' <summary>
    ''' Bound as the grid's ItemsSource. LoadDataToControls fills it from Doc.MTList and
    ''' FillDocument copies it back, so the rows held here are what gets stored.
    ''' </summary>
    Private MTMoveList As BindingList(Of MTMove.MTMoveSpecificationRow)
    ''' <summary>
    ''' Kept as fields so the drop-down and cell-change handlers can tell which column raised the
    ''' event by reference comparison.
    ''' </summary>
    Private MTCodeCol As Core.UI.DocumentGridColumn
    Private QuantityCol As Core.UI.DocumentGridColumn
    Private TE_ChiefAcc As Core.UI.TextEditExt
    ''' <summary>
    ''' Created only when DBParticipateInETL is True; each read or write of it checks that flag
    ''' first.
    ''' </summary>
    Private DD_ETLState As Core.UI.DropDownControl


    Private TE_WayBillN As Core.UI.TextEditExt                'Rs N                   'MTMoveGE
    Private TE_WayBillID As Core.UI.TextEditExt               'Rs id                  'MTMoveGE
    Private TE_ShippingAddressStart As Core.UI.TextEditExt        'Gagzavnis adgili       'MTMoveGE
    Private TE_ShippingAddressEnd As Core.UI.TextEditExt          'Migebis adgili         'MTMoveGE
    ''' <summary>
    ''' Its change handler shows or hides the driver, car and trailer fields and clears them when
    ''' hidden.
    ''' </summary>
    Private WithEvents DD_TransportType As Core.UI.DropDownControl            'TransportType          'MTMoveGE
    Private TE_TransportOtherCaption As Core.UI.TextEditExt         'gadazidvis sxva saxis damatebiti info
    Private WithEvents CEC_DriverForeign As Core.UI.CheckEditExt                'Deviduri               'MTMoveGE
    ''' <summary>
    ''' Its text is looked up as a partner tax code on each change, which can fill the foreign flag
    ''' and driver name.
    ''' </summary>
    Private WithEvents DDC_DriverID As Core.UI.DropDownCommentControl            'Vod. N                 'MTMoveGE
    Private TE_DriverPerson As Core.UI.TextEditExt              'd.s.g.          'MTMoveGE
    ''' <summary>
    ''' Items are not set at construction; they are fetched once from the RS service on the first
    ''' drop-down.
    ''' </summary>
    Private WithEvents CB_CarNumber As Core.UI.ComboBoxEditExt                'Sat. N                 'MTMoveGE
    Private TE_ShippingTrailer As Core.UI.TextEditExt            'Prc'cepi                 'MTMoveGE
    Private CE_ShippingCostsSumm As Core.UI.PopupCalcEditExt        'Favtah                 'MTMoveGE
    Private DC_ShippingStartDate As Core.UI.DateEditControl
    Private TM_ShippingStartTime As Core.UI.TimeEditControl
    Private TE_SubmittPerson As Core.UI.TextEditExt
    Private TE_ReceiverPerson As Core.UI.TextEditExt

    Private WithEvents GLE_Entries As EntriesControl
    ''' <summary>
    ''' One PatternParams object is shared with GLE_Entries; the date and analytic handlers update
    ''' it in place so entry generation sees the current header values.
    ''' </summary>
    Private DocParams As BusinessObjects.PatternParams
    ''' <summary>
    ''' The next RowID to hand out. It is loaded from Doc.MaxRowId and raised by one for each row
    ''' added or duplicated (or by the count a dialog reports), then written back in FillDocument.
    ''' For example, loaded as 5, a new row gets RowID 5 and the counter becomes 6.
    ''' </summary>
    Private maxRowId As Integer
    ''' <summary>
    ''' Read once per window; ConstructUI, OnView, LoadDataToControls and FillDocument all branch on
    ''' it to decide whether the ETL state control exists.
    ''' </summary>
    Private DBParticipateInETL As Boolean

#End Region

    Public Sub New()

        MyBase.New()
        DBParticipateInETL = Main.BOS.Params.DBParticipateInETL

    End Sub


    ''' <summary>
    ''' Builds every control in display order: header group, storages, extension fields, then the
    ''' General, Shipping and Transactions tabs, then extension tabs.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        AddItemsToRibbon()
        ' An unsaved document has no ISN for the journal and jump-to buttons to use, so they stay
        ' disabled until AfterStore or a later load enables them.
        If Not Doc.StoredInDb Then
            BarButtonMTOperJournal.IsEnabled = False
            BarButtonJumpTo.IsEnabled = False
        End If
        ' One data view instance serves both storage drop-downs.
        Dim StoragesDV As New Directories.StoragesDataView

        Dim HorLayoutGroup1 As LayoutGroup = Me.AddLayoutGroup(Nothing, LayoutGroupView.Group, Orientation.Horizontal)

        DC_Date = Me.AddDateControl(HorLayoutGroup1, Core.Resources.DateWord, True, , Windows.HorizontalAlignment.Left)
        BE_DocNum = Me.AddButtonEditControl(HorLayoutGroup1, Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1S, Windows.HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = Core.Resources.DocNextNumbers
        DD_StorageExpense = Me.AddDropDownControl(Nothing, Accountant.BusinessObjects.Resources.Resources.OutStorage, True, StoragesDV, , Windows.HorizontalAlignment.Stretch)
        DD_StorageIncome = Me.AddDropDownControl(Nothing, Accountant.BusinessObjects.Resources.Resources.InStorage, True, StoragesDV,, Windows.HorizontalAlignment.Stretch)

        Dim ExtensionDefinition As Core.MetaData.DocumentExtensionDefinition = Main.BOS.MetaDataInfo.GetDocumentExtensionDefinition("MTMove")
        ConstructExtensionUI(ExtensionDefinition)

        Dim DocumentGroup As DevExpress.Xpf.Core.DXTabControl = Me.AddTabControl(Nothing)
        Dim TabedLayoutGroup1 As LayoutGroup = Me.AddTabedGroup(DocumentGroup, Core.Resources.General, "Tab_General")
        Dim CodeCaptionDV As New QuataVik.Accountant.WPFClient.DirectoriesInner.PriceListTypesDataView(True)

        DD_PrintWithSellingPrices = Me.AddDropDownControl(TabedLayoutGroup1, Accountant.BusinessObjects.Resources.Resources.PrintWithSellingPrices, , CodeCaptionDV,, Windows.HorizontalAlignment.Stretch)
        ' The second analytic drop-down is only added when the count is exactly 2; OnView,
        ' LoadDataToControls and FillDocument repeat this nesting, so a change here must be
        ' mirrored there.
        If Doc.ParamAnalyticsCount <> 0 Then
            DD_AnalyticGroup1 = Me.AddDropDownControl(TabedLayoutGroup1, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup1, , New Accountant.WPFClient.Directories.AnalyticGroup1ListDataView("", Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.All), , Windows.HorizontalAlignment.Stretch)
            If Doc.ParamAnalyticsCount = 2 Then
                DD_AnalyticGroup2 = Me.AddDropDownControl(TabedLayoutGroup1, Accountant.BusinessObjects.Resources.Resources.AnalyticGroup2, , New Accountant.WPFClient.Directories.AnalyticGroup2ListDataView("", Accountant.BusinessObjects.Directories.ChartOfAccountsNodeType.All), , Windows.HorizontalAlignment.Stretch)
            End If
        End If
        ' The items are the captions of the cached code/caption list under that key, offered as
        ' suggestions for the comment text.
        CB_Comment = Me.AddComboBoxControl(TabedLayoutGroup1, Core.Resources.Comment, 255S, False, From row As BusinessObjects.Directories.CodeCaptionPairsRow In Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList
                                                                                            Select row.Caption, Windows.HorizontalAlignment.Stretch)

        MTMoveGrid = Me.AddGrid(TabedLayoutGroup1, Accountant.BusinessObjects.Resources.Resources.MTLIST, Windows.HorizontalAlignment.Stretch, Windows.VerticalAlignment.Stretch, True)
        With Me.MTMoveGrid
            ' The view is kept as a TableView field so its CellValueChanged event can be handled
            ' below.
            Me.MTMoveTableView = .View

            .IsRequired = True
            .AllowMoveUp = True
            .AllowMoveDown = True

            .ToolTip = Accountant.BusinessObjects.Resources.Resources.MTLIST
            ' Clicking this column's drop-down does not show this data view's list;
            ' MTMoveGrid_ClickDropDown opens an availability browser instead.
            Me.MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New Accountant.WPFClient.Directories.MaterialsDataView(False, True, False), True, True)
            Me.MTCodeCol.Width = 125R

            ' Name, unit and sum are not editable here; they are filled from the material record
            ' or from the lot dialog's totals.
            Dim MTNameCol As Core.UI.DocumentGridColumn = .AddStringColumn("MTName", Core.Resources.Name, 200S, True)
            MTNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            MTNameCol.Width = 225R
            Dim UnitBriefCol As Core.UI.DocumentGridColumn = .AddStringColumn("UnitBrief", Core.Resources.Unit, 6S, True)
            UnitBriefCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            Me.QuantityCol = .AddNumberColumn("Quantity", Core.Resources.Quantity, 14S, 4S, False, True, True, False)
            Dim SummaCol As Core.UI.DocumentGridColumn = .AddNumberColumn("Summa", Core.Resources.Summa, 16S, 2S, False, True, True, False)
            SummaCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            .AddDropDownColumn("IncomeSyntAcc", Accountant.BusinessObjects.Resources.Resources.InputAcc, New Accountant.WPFClient.Directories.ChartOfAccountsListDataView(True), False)
            ' The text of this column cannot be typed; its button opens lot selection in
            ' MTMoveGrid_ClickDropDown, which sets PartyMethod, quantity and sum.
            Dim PartyMethodCol As Core.UI.DocumentGridColumn = .AddDropDownColumn("PartyMethod", Core.Resources.Party, 19S, False, CType(4, DevExpress.Xpf.Editors.GlyphKind))
            CType(PartyMethodCol.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
        End With

        ' The list is created empty here and only bound to the grid in LoadDataToControls.
        MTMoveList = New BindingList(Of MTMove.MTMoveSpecificationRow)

        ' shipping
        Dim Tab_Shipping As LayoutGroup = Me.AddTabedGroup(DocumentGroup, Core.GE.Resources.Shipping, "Tab_Shipping")

        Dim TabedLayoutGroup2 As LayoutGroup = Me.AddLayoutGroup(Tab_Shipping,, Orientation.Horizontal)
        TE_WayBillN = Me.AddStringControl(TabedLayoutGroup2, Core.GE.Resources.WayBillN, , 13S, Windows.HorizontalAlignment.Left) 'e-ramchis nomeri 
        ' Waybill number and ID are read-only; they are filled only from Doc, which the RS actions
        ' update after the service accepts a waybill.
        TE_WayBillN.IsReadOnly = True
        TE_WayBillID = Me.AddStringControl(TabedLayoutGroup2, Core.GE.Resources.WayBillID, , 10S, Windows.HorizontalAlignment.Left)   'e-ramchis Id 
        TE_WayBillID.IsReadOnly = True

        ' This layout group is not kept; the following controls are added to Tab_Shipping itself.
        Me.AddLayoutGroup(Tab_Shipping,, Orientation.Horizontal)
        TE_ShippingAddressStart = Me.AddStringControl(Tab_Shipping, Core.GE.Resources.ShippingAddressStart, , 255S)       'gaagzavnis adgili   
        TE_ShippingAddressEnd = Me.AddStringControl(Tab_Shipping, Core.GE.Resources.ShippingAddressEnd, , 255S) 'migebis adgili 
        DD_TransportType = Me.AddDropDownControl(Tab_Shipping, Core.GE.Resources.TransportType, , New Core.UI.GE.DirectoriesInner.TransportTypesDataView(True))                'gadagzavnis saxe
        TE_TransportOtherCaption = Me.AddStringControl(Tab_Shipping, Core.GE.Resources.OtherTransportCaption, , 50S, Windows.HorizontalAlignment.Left)        'gadagzavnis sxva saxes nimushi

        CEC_DriverForeign = Me.AddBooleanControl(Tab_Shipping, Accountant.BusinessObjects.Resources.Resources.ForeignPartner, Windows.HorizontalAlignment.Left)   'ekipirebis deviduri bmuli
        ' The partners data view is in tax-code mode, matching the lookup by tax code done when
        ' the text changes.
        DDC_DriverID = Me.AddDropDownCommentControl(Tab_Shipping, Core.GE.Resources.DriverID, False, New Accountant.WPFClient.Directories.PartnersDataView(Accountant.WPFClient.Directories.ShowPartnersModeType.TINCode), 50S) 'ekipirebis piradi nomeri, TIN, an sidis nomeri muxlis shidali
        ' Allows up to 100 characters of typed text, more than the width value passed when the
        ' control was added.
        DDC_DriverID.MaxLength = 100S
        TE_DriverPerson = Me.AddStringControl(Tab_Shipping, Core.GE.Resources.DriverPerson, , 50S) 'mzidvelis saxeli gvari
        ' Locked until the foreign-driver box is checked; otherwise the name is meant to come from
        ' the partner lookup.
        TE_DriverPerson.IsReadOnly = True
        CB_CarNumber = Me.AddComboBoxControl(Tab_Shipping, Core.GE.Resources.CarNumber, 12S, False, Nothing, Windows.HorizontalAlignment.Left) 'sat. nomeri
        TE_ShippingTrailer = Me.AddStringControl(Tab_Shipping, Core.GE.Resources.ShippingTrailer, , 50S) 'p. cepi
        CE_ShippingCostsSumm = Me.AddNumericControl(Tab_Shipping, Core.GE.Resources.ShippingCostsSumm, , , , False, True) 'favtah

        Dim HorLayoutGroup3 As LayoutGroup = Me.AddLayoutGroup(Tab_Shipping,, Orientation.Horizontal)
        DC_ShippingStartDate = Me.AddDateControl(HorLayoutGroup3, Core.GE.Resources.ShippingStartDate, , , Windows.HorizontalAlignment.Left)
        ' The time editor has no caption and sits beside the shipping date; FillDocument joins the
        ' two into ShippingStartDate.
        TM_ShippingStartTime = Me.AddTimeControl(HorLayoutGroup3, "", , , Windows.HorizontalAlignment.Left) 'ekipirebis gasvlis dro
        TE_SubmittPerson = Me.AddStringControl(Tab_Shipping, Core.GE.Resources.SubmittPerson, , 50S) 'Tavshemcavi pirovneba 
        TE_ReceiverPerson = Me.AddStringControl(Tab_Shipping, Core.GE.Resources.ReceiverPerson, , 50S) 'mimcemi pirovneba 
        TE_ChiefAcc = Me.AddStringControl(Tab_Shipping, Core.Resources.ChAccPost1, , 50S)

        If DBParticipateInETL Then
            DD_ETLState = Me.AddDropDownControl(Tab_Shipping, Core.Resources.ETLState,, New ETLStatesDataView, , Windows.HorizontalAlignment.Stretch)
        End If

        ' Transactions
        Dim Tab_Transactions As LayoutGroup = Me.AddTabedGroup(DocumentGroup, Accountant.BusinessObjects.Resources.Resources.Transactions, "Tab_Transactions")
        GLE_Entries = Me.AddEntriesControl(Tab_Transactions, , )

        ' Starts with the host's current date; DC_Date_EditValueChanged replaces ParamDate once a
        ' valid document date is entered.
        DocParams = New BusinessObjects.PatternParams(Core.UI.Settings.HostingEnvironment.CurrentDate, Main.BOS.NCC)
        GLE_Entries.DocParams = DocParams

        ConstructExtensionTabedUI(ExtensionDefinition, DocumentGroup)

        Me.MinWidth = Core.UI.SizeCalculator.Width(890)
        Me.MinHeight = Core.UI.SizeCalculator.Height(250)
        ' The registry key is set before RestoreSettings so the restored size and layout belong to
        ' this document type; 890 by 480 are passed as the default size.
        Me.RegistryKey = BusinessObjects.DocumentType.MTMoveDoc.ToString
        Me.RestoreSettings(890, 480)
    End Sub


    ''' <summary>
    ''' The base call sets up a fresh Doc, LoadDataToControls copies its empty values, and the
    ''' defaults below then overwrite date, shipping date and time, number, storage and addresses.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()

        GLE_Entries.EntriesRows = New BindingList(Of BusinessObjects.EntriesEngine.EntriesRow)

        LoadDataToControls()
        DC_Date.EditValue = Core.UI.Settings.HostingEnvironment.CurrentDate
        DC_ShippingStartDate.EditValue = Core.UI.Settings.HostingEnvironment.CurrentDate
        ' Formatting as "yyyy-MM-ddTHH:mm" and keeping the last five characters leaves "HH:mm",
        ' for example "09:30".
        TM_ShippingStartTime.EditValue = Right(Format(Now, "yyyy-MM-ddTHH:mm"), 5)

        ' The number comes from the stored counter; AfterStore advances that counter only when the
        ' saved number still equals it.
        BE_DocNum.EditValue = Main.BOS.Params.MTMoveNumber
        ' Storage and address defaults apply only while the grid is empty, which is the case for a
        ' freshly created document.
        If MTMoveList.Count = 0 Then
            Dim DefaultStorage As String = Main.BOS.Params.DefaultStorage(Main.BOS.UserId)
            If Not String.IsNullOrWhiteSpace(DefaultStorage) Then
                ' Setting the code fires DD_StorageExpense_EditValueChanged, which fills the start
                ' address and sending person from the storage; the company address below is used
                ' only if that left the address blank.
                DD_StorageExpense.Code = DefaultStorage
            End If
            With Main.BOS.Params
                TE_ChiefAcc.Text = .ChiefAccountantName
                If String.IsNullOrWhiteSpace(TE_ShippingAddressStart.Text) Then
                    TE_ShippingAddressStart.Text = .CompanyBusAddr
                End If
            End With

        End If
        MyBase.SetExtensionDefaultValues()
    End Sub

    ''' <summary>
    ''' After a save with "new" chosen, a new Doc is created but most header and shipping controls
    ''' keep their values; only the number, rows, waybill fields, time, entries and pattern are
    ''' reset.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New Accountant.BusinessObjects.MTMoveGE(Main.BOS)
        MyBase.OnNewAfterSave()
        BE_DocNum.EditValue = Main.BOS.Params.MTMoveNumber
        Me.MTMoveList.Clear()
        TE_WayBillN.Text = ""             'Rs N
        TE_WayBillID.Text = ""           'Rs id
        ' The time is refreshed only when it holds a value; a blank or the empty mask text "  :  "
        ' stays blank.
        If (Not String.IsNullOrWhiteSpace(TM_ShippingStartTime.Text)) AndAlso TM_ShippingStartTime.Text <> "  :  " Then
            TM_ShippingStartTime.EditValue = Right(Format(Now, "yyyy-MM-ddTHH:mm"), 5)
        End If
        ' Passing False unlocks the header and grid, which may have been locked for a posted
        ' document.
        Me.SetReadOnlyOnEditOnNewAfterSave(False)
        GLE_Entries.EntriesRows = New BindingList(Of BusinessObjects.EntriesEngine.EntriesRow)

        ' Clearing the pattern code stops the entries control from reusing the previous document's
        ' pattern.
        GLE_Entries.cmbPatterns.Code = ""
        MyBase.SetExtensionDefaultValues()

        ' The new Doc is not stored yet, so the ISN-based buttons are disabled again until
        ' AfterStore.
        Me.BarButtonMTOperJournal.IsEnabled = False
        Me.BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Controls are filled before locking; a stored document that is neither draft nor deleted gets
    ''' its header and grid locked, while shipping fields other than the start date and time stay
    ''' editable.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        Me.SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
        ' Focus goes to the number so the user can change it first.
        Me.SetFocusOnActivation = Me.BE_DocNum
        Me.WriteInHistory()
    End Sub

    ''' <summary>
    ''' View mode locks every control, including the shipping tab and extension fields, after
    ''' loading Doc into them.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        With Me
            DC_Date.IsReadOnly = True
            .DD_StorageExpense.IsReadOnly = True
            .BE_DocNum.IsReadOnly = True
            .DD_StorageIncome.IsReadOnly = True
            DD_PrintWithSellingPrices.IsReadOnly = True
            If Doc.ParamAnalyticsCount <> 0 Then
                .DD_AnalyticGroup1.IsReadOnly = True
                If Doc.ParamAnalyticsCount = 2 Then
                    .DD_AnalyticGroup2.IsReadOnly = True
                End If
            End If

            .CB_Comment.IsReadOnly = True

            MTMoveGrid.IsReadOnly = True
            .MTMoveGrid.AllowAdd = False
            .MTMoveGrid.AllowDelete = False
            .MTMoveGrid.AllowDublicate = False
            .MTMoveGrid.AllowMoveUp = False
            .MTMoveGrid.AllowMoveDown = False

            ' The lot column is reopened so its button can still show the chosen lots; its text
            ' remains non-editable, and the lot dialog receives its own mode argument from the
            ' document state.
            With MTMoveGrid.Grid.Columns("PartyMethod")
                .ReadOnly = False
                CType(.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
            End With


            TE_ChiefAcc.IsReadOnly = True
            GLE_Entries.IsReadOnly = True


            TE_ShippingAddressStart.IsReadOnly = True
            TE_ShippingAddressEnd.IsReadOnly = True
            DD_TransportType.IsReadOnly = True
            TE_TransportOtherCaption.IsReadOnly = True

            CEC_DriverForeign.IsReadOnly = True
            DDC_DriverID.IsReadOnly = True
            CB_CarNumber.IsReadOnly = True
            TE_ShippingTrailer.IsReadOnly = True
            CE_ShippingCostsSumm.IsReadOnly = True
            DC_ShippingStartDate.IsReadOnly = True
            TM_ShippingStartTime.IsReadOnly = True
            TE_SubmittPerson.IsReadOnly = True
            TE_ReceiverPerson.IsReadOnly = True
            If DBParticipateInETL Then
                DD_ETLState.IsReadOnly = True
            End If
        End With
        MyBase.SetExtensionUIReadOnly(True)
    End Sub


    ''' <summary>
    ''' True locks date, storages and the grid, False unlocks them; the shipping start date and time
    ''' are locked by a different rule, whether a waybill number exists.
    ''' </summary>
    Private Sub SetReadOnlyOnEditOnNewAfterSave(ByVal OnEdit As Boolean)
        With Me
            .DC_Date.IsReadOnly = OnEdit
            .DD_StorageIncome.IsReadOnly = OnEdit
            .DD_StorageExpense.IsReadOnly = OnEdit

            ' Every column is locked or unlocked first, and the lot column is then reopened below
            ' so its button works in both states.
            For Each col As GridColumn In .MTMoveGrid.Grid.Columns
                col.ReadOnly = OnEdit
            Next
            With MTMoveGrid
                .AllowAdd = Not OnEdit
                .AllowEdit = Not OnEdit
                .AllowDelete = Not OnEdit
                .AllowDublicate = Not OnEdit
                .AllowMoveUp = Not OnEdit
                .AllowMoveDown = Not OnEdit
                With .Grid.Columns("PartyMethod")
                    .ReadOnly = False
                    CType(.EditSettings, DevExpress.Xpf.Editors.Settings.ButtonEditSettings).IsTextEditable = False
                End With
            End With
            ' Once a waybill number exists the shipping start moment has been sent to the RS
            ' service, so it is locked even when the rest is editable.
            Dim blnShippingDateReadOnly As Boolean = Not String.IsNullOrWhiteSpace(Doc.WayBillN)
            .DC_ShippingStartDate.IsReadOnly = blnShippingDateReadOnly
            .TM_ShippingStartTime.IsReadOnly = blnShippingDateReadOnly
        End With
    End Sub

    ''' <summary>
    ''' The event only forwards to the parameterless overload, which holds the logic.
    ''' </summary>
    Private Sub DD_TransportType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_TransportType.EditValueChanged
        DD_TransportType_EditValueChanged()
    End Sub

    Private Sub DD_TransportType_EditValueChanged()
        ' The integer literals are converted to the strings "1", "6" and "7" and compared with the
        ' selected code; those codes show the driver group, any other code hides it.
        Dim Visibility As Windows.Visibility = If(DD_TransportType.Code.Inlist(New String() {1, 6, 7}), Windows.Visibility.Visible, Windows.Visibility.Collapsed)

        CType(TE_DriverPerson.Parent, LayoutItemWithRequired).Visibility = Visibility
        CType(DDC_DriverID.Parent, LayoutItemWithRequired).Visibility = Visibility
        CType(CEC_DriverForeign.Parent, LayoutItemWithRequired).Visibility = Visibility
        CType(CB_CarNumber.Parent, LayoutItemWithRequired).Visibility = Visibility
        CType(TE_ShippingTrailer.Parent, LayoutItemWithRequired).Visibility = Visibility
        ' Hiding also empties the driver fields, so FillDocument stores no driver data for a
        ' transport type that does not use it.
        If Visibility = Windows.Visibility.Collapsed Then
            DDC_DriverID.Text = ""
            CEC_DriverForeign.IsChecked = False
            TE_DriverPerson.Text = ""
            CB_CarNumber.Text = ""
            TE_ShippingTrailer.Text = ""
        End If
        ' The extra caption field is shown only for code "4"; for other codes it is hidden and
        ' cleared.
        If DD_TransportType.Code <> "4" Then
            CType(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Collapsed
            TE_TransportOtherCaption.Text = ""
        Else
            CType(TE_TransportOtherCaption.Parent, LayoutItemWithRequired).Visibility = Windows.Visibility.Visible
        End If
        ' Revalidated after the change so a required-field error for the caption appears or clears
        ' with its visibility.
        TE_TransportOtherCaption.DoValidate()
    End Sub

    ''' <summary>
    ''' Car numbers are fetched once, on the first drop-down. If the fetch throws, the error is
    ''' shown and ItemsSource stays Nothing, so the next drop-down tries again.
    ''' </summary>
    Private Sub CB_CarNumber_ClickDropDown(sender As Object, e As QuataVik.Core.UI.ComboBoxEditExtEventArgs) Handles CB_CarNumber.ClickDropDown
        If CB_CarNumber.ItemsSource Is Nothing Then
            Try
                ' The identity provider is given this window as owner and supplies the RS identity
                ' through the callback when the service asks for it.
                Dim DefaultIdentityProvider As Core.UI.GE.GE.RSIdentityProvider = New Core.UI.GE.GE.RSIdentityProvider(Me)
                Dim getRSIdentity As New Core.GE.RSIdentityCallback(AddressOf DefaultIdentityProvider.GetRSIdentity)

                Dim CarNumberList As List(Of String) = Main.BOS.GetRSServiceCarNumbersDataProvider(getRSIdentity).Execute(Nothing)

                CB_CarNumber.ItemsSource = CarNumberList
            Catch ex As Exception
                Core.UI.Settings.ErrorHandler(ex)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' A foreign driver's name is typed by hand; for other drivers the name field is locked and
    ''' filled by the tax-code lookup.
    ''' </summary>
    Private Sub CEC_DriverForeign_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CEC_DriverForeign.EditValueChanged
        TE_DriverPerson.IsReadOnly = Not CEC_DriverForeign.IsChecked.Value

    End Sub


    ''' <summary>
    ''' When a partner with this tax code is cached, its foreign flag and caption fill the driver
    ''' fields; setting the flag fires the handler above, which locks or unlocks the name. With no
    ''' match the previous values stay.
    ''' </summary>
    Private Sub DDC_DriverID_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DDC_DriverID.EditValueChanged
        Dim partnerCache As BusinessObjects.Directories.PartnersCacheRow = Main.BOS.CS.GetPartnerByTaxCode(DDC_DriverID.Text)
        If Not partnerCache Is Nothing Then
            CEC_DriverForeign.IsChecked = partnerCache.Foreign
            TE_DriverPerson.Text = partnerCache.Caption
        End If
    End Sub


    ''' <summary>
    ''' Copies Doc into the controls. Several assignments fire change handlers, so the order
    ''' matters: values loaded later replace what those handlers fill in.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            ' The storage handlers fire here while MTMoveList still holds its old rows; on first
            ' load it is empty, and on a reload the storage code is unchanged, so lots are not
            ' reset.
            DD_StorageExpense.Code = .StorageExpense
            DD_StorageIncome.Code = .StorageIncome
            DD_PrintWithSellingPrices.Code = .PrintWithSellingPrice
            If Doc.ParamAnalyticsCount <> 0 Then
                DD_AnalyticGroup1.Code = .AnalyticGroup1
                If Doc.ParamAnalyticsCount = 2 Then
                    DD_AnalyticGroup2.Code = .AnalyticGroup2
                End If
            End If
            ' The counter is restored from Doc before any row can be added, so new RowIDs continue
            ' after the stored ones.
            maxRowId = .MaxRowId

            ' The list is cleared and refilled rather than replaced, keeping the same BindingList
            ' bound to the grid.
            MTMoveList.Clear()
            For Each MTMoveRow As MTMove.MTMoveSpecificationRow In .MTList
                MTMoveList.Add(MTMoveRow)
            Next
            MTMoveGrid.ItemsSource = MTMoveList

            CB_Comment.Text = .Comment


            TE_ChiefAcc.Text = .Chief


            ' Shipping fields come after the storages so the stored addresses and persons replace
            ' those the storage handlers just filled in.
            TE_WayBillN.Text = .WayBillN             'Rs N
            TE_WayBillID.Text = .WayBillID           'Rs id
            TE_ShippingAddressStart.Text = .ShippingAddressStart 'Gagzavnis adgili
            TE_ShippingAddressEnd.Text = .ShippingAddressEnd   'Migebis adgili
            ' The transport handler may clear the caption and driver fields; they are assigned
            ' after it, so stored values survive for a type that shows them.
            DD_TransportType.Code = .TransportType
            TE_TransportOtherCaption.Text = .TransportOtherCaption
            CEC_DriverForeign.IsChecked = .DriverForeign
            ' This fires the partner lookup, which can overwrite the foreign flag set just above;
            ' the driver name is assigned afterwards, so the stored name wins.
            DDC_DriverID.Text = .DriverID
            TE_DriverPerson.Text = .DriverPerson
            CB_CarNumber.Text = .CarNumber
            TE_ShippingTrailer.Text = .ShippingTrailer           'p. cepi
            CE_ShippingCostsSumm.Value = .ShippingCostsSumm     'Favtah
            DC_ShippingStartDate.EditValue = .ShippingStartDate
            TM_ShippingStartTime.EditValue = .ShippingStartTime
            TE_SubmittPerson.Text = .SubmittPerson
            TE_ReceiverPerson.Text = .ReceiverPerson
            If DBParticipateInETL Then
                DD_ETLState.Code = .ETLState
            End If


            ' Each stored entry row is passed through Clone with Doc and the resulting list is
            ' given to the control; RefreshEntriesControlFromDocument instead passes the stored
            ' list itself.
            Dim LoadedList As New List(Of BusinessObjects.EntriesEngine.EntriesRow)
            For Each entriesRow As BusinessObjects.EntriesEngine.EntriesRow In .GetStoredEntriesList
                LoadedList.Add(entriesRow.Clone(Doc))
            Next
            GLE_Entries.EntriesRows = LoadedList

            If .HasExtension Then
                MyBase.LoadDataToExtensionControls()
            End If
        End With
    End Sub


    ''' <summary>
    ''' Only a date that passes validation and has a value updates DocParams; an empty or invalid
    ''' date leaves the previous ParamDate.
    ''' </summary>
    Private Sub DC_Date_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DC_Date.EditValueChanged
        If DC_Date.DoValidate() Then
            If DC_Date.EditValue.HasValue Then
                DocParams.ParamDate = DC_Date.EditValue.Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Before a row is deleted, every lot selection tied to its RowID is removed from Doc, so no
    ''' lots remain for a row that no longer exists.
    ''' </summary>
    Private Sub MTMoveGrid_DeletingRow(sender As Object, e As Core.UI.DocumentGridDeletingRowEventArgs) Handles MTMoveGrid.DeletingRow
        Dim MTMoveRow As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.rowHandle), MTMove.MTMoveSpecificationRow)
        If Not MTMoveRow Is Nothing Then
            Dim rowFindPredicate As New MTRowFindPredicate(MTMoveRow.RowID)
            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)
        End If
    End Sub

    Private Sub MTMoveGrid_MovingRowUp(sender As Object, e As Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles MTMoveGrid.MovingRowUp
        ' The row handles are turned into list indexes here, and nothing is reordered when
        ' filtering or grouping hides rows. For example, unsorted, moving handle 2 up removes
        ' index 2 and inserts the row at index 1.
        If Me.MTMoveTableView.Grid.VisibleRowCount = Me.MTMoveList.Count Then
            Dim MTMoveRow As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.rowHandle), MTMove.MTMoveSpecificationRow)
            If Not MTMoveRow Is Nothing Then
                Dim listIndex As Integer = MTMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' Moving up, the target index is below the removed index, so removal does not
                ' shift it and the row lands just above its former neighbour.
                Dim targetIndex As Integer = MTMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                Me.MTMoveList.RemoveAt(listIndex)
                Me.MTMoveList.Insert(targetIndex, MTMoveRow)
            End If
        End If
    End Sub

    Private Sub MTMoveGrid_MovingRowDown(sender As Object, e As Core.UI.DocumentGridMovingRowUpOrDownEventArgs) Handles MTMoveGrid.MovingRowDown
        ' Same rule as moving up: the list is reordered only when every row is visible. Unsorted,
        ' handle 2 moved down is inserted at index 3.
        If Me.MTMoveTableView.Grid.VisibleRowCount = Me.MTMoveList.Count Then
            Dim MTMoveRow As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.rowHandle), MTMove.MTMoveSpecificationRow)
            If Not MTMoveRow Is Nothing Then
                Dim listIndex As Integer = MTMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' Moving down works because removal shifts later rows by one: in A,B,C,D moving B
                ' (index 1) gives target 2; removing leaves A,C,D, and inserting at 2 gives
                ' A,C,B,D.
                Dim targetIndex As Integer = MTMoveGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                Me.MTMoveList.RemoveAt(listIndex)
                Me.MTMoveList.Insert(targetIndex, MTMoveRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A date and an outgoing storage are required before any row exists; the thrown ASException
    ''' stops the add and focus moves to the missing field.
    ''' </summary>
    Private Sub MTMoveGrid_AddingRow(sender As Object, e As Core.UI.DocumentGridAddingRowEventArgs) Handles MTMoveGrid.AddingRow
        Me.ValidateEmptyDate()
        If String.IsNullOrWhiteSpace(Me.DD_StorageExpense.Code) Then
            SetFocus(DD_StorageExpense, True)
            Throw New Core.ASException(Core.Resources.ValidEmptyExpenseStorage)
        End If
        ' The new row starts with automatic lot selection and the current counter as RowID; the
        ' counter is raised right after, so RowIDs do not repeat within the document.
        Dim MTMoveRow As New MTMove.MTMoveSpecificationRow(Me.Doc) With {.PartyMethod = Core.Resources.AutoSelection, .RowID = Me.maxRowId}
        Me.MTMoveList.Add(MTMoveRow)
        Me.maxRowId += 1
        ' The new row is last in the list, so its index is Count minus one, reported back through
        ' e.rowNumber.
        e.rowNumber = Me.MTMoveList.Count - 1
    End Sub

    ''' <summary>
    ''' A duplicate copies the original's fields through Clone, then gets automatic lot selection
    ''' and a fresh RowID, so lot selections keyed by the original's RowID do not apply to it.
    ''' </summary>
    Private Sub MTMoveGrid_DublicatingRow(sender As Object, e As Core.UI.DocumentGridDublicatingRowEventArgs) Handles MTMoveGrid.DublicatingRow
        Dim original As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.rowHandle), MTMove.MTMoveSpecificationRow)
        If Not original Is Nothing Then
            If Not Me.DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If
            If String.IsNullOrWhiteSpace(Me.DD_StorageExpense.Code) Then
                SetFocus(DD_StorageExpense, True)
                Throw New Core.ASException(Core.Resources.ValidEmptyExpenseStorage)
            End If
            Dim MTMoveRow As New MTMove.MTMoveSpecificationRow(Me.Doc)
            original.Clone(MTMoveRow)
            MTMoveRow.PartyMethod = Core.Resources.AutoSelection
            MTMoveRow.RowID = Me.maxRowId
            Me.MTMoveList.Add(MTMoveRow)
            Me.maxRowId += 1
            e.newRowNumber = Me.MTMoveList.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' The dialog receives the list, grid and current counter and adds rows itself; the window then
    ''' advances the counter by the number it reports. For example, a counter of 7 with 3 added rows
    ''' becomes 10.
    ''' </summary>
    Private Sub MTMoveGrid_AddingRowWithDialog(sender As Object, e As Core.UI.DocumentGridAddingRowEventArgs) Handles MTMoveGrid.AddingRowWithDialog
        If Not Me.DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        If String.IsNullOrWhiteSpace(Me.DD_StorageExpense.Code) Then
            SetFocus(DD_StorageExpense, True)
            Throw New Core.ASException(Core.Resources.ValidEmptyExpenseStorage)
        End If
        Dim dlg As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, Me.DC_Date.EditValue.Value, Me.DD_StorageExpense.Code, Me.DD_PrintWithSellingPrices.Code, Me.maxRowId, Me.MTMoveList, Me.MTMoveGrid, Nothing)
        dlg.ShowDialog()
        Dim addedRowsCount As Integer = dlg.AddedRows
        If addedRowsCount <> 0 Then
            Me.maxRowId += addedRowsCount
            ' The grid is refreshed only when rows were added, since the dialog changed the bound
            ' list itself.
            Me.MTMoveGrid.Grid.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Same flow as adding with the dialog, with the selected row passed in as the source for the
    ''' new rows.
    ''' </summary>
    Private Sub MTMoveGrid_DublicatingRowWithDialog(sender As Object, e As DocumentGridDublicatingRowEventArgs) Handles MTMoveGrid.DublicatingRowWithDialog
        Dim original As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.rowHandle), MTMove.MTMoveSpecificationRow)
        If Not original Is Nothing Then
            If Not Me.DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If
            If String.IsNullOrWhiteSpace(Me.DD_StorageExpense.Code) Then
                SetFocus(DD_StorageExpense, True)
                Throw New Core.ASException(Core.Resources.ValidEmptyExpenseStorage)
            End If

            Dim dlg As New MTQWSelectPartyWindow(DialogWindowMode.NewMode, Me, Me.DC_Date.EditValue.Value, Me.DD_StorageExpense.Code, Me.DD_PrintWithSellingPrices.Code, Me.maxRowId, Me.MTMoveList, Me.MTMoveGrid, original)
            dlg.ShowDialog()
            Dim addedRowsCount As Integer = dlg.AddedRows
            If addedRowsCount <> 0 Then
                Me.maxRowId += addedRowsCount
                Me.MTMoveGrid.Grid.RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens in edit or view mode depending on AllowEdit; its result is returned through
    ''' the ByRef Result, and the grid is refreshed only for a confirmed edit.
    ''' </summary>
    Private Sub MTMoveGrid_EditingRowWithDialog(sender As Object, e As Core.UI.DocumentGridDublicatingRowEventArgs, ByVal AllowEdit As Boolean, ByRef Result As Boolean) Handles MTMoveGrid.EditingRowWithDialog
        Dim MTMoveRow As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.rowHandle), MTMove.MTMoveSpecificationRow)
        If Not MTMoveRow Is Nothing Then
            If Not Me.DC_Date.DoValidate Then
                SetFocus(DC_Date, True)
                Throw New ASException(Core.Resources.ValidateEmptyDate)
            End If
            If String.IsNullOrWhiteSpace(Me.DD_StorageExpense.Code) Then
                SetFocus(DD_StorageExpense, True)
                Throw New Core.ASException(Core.Resources.ValidEmptyExpenseStorage)
            End If

            Dim dlg As New MTQWSelectPartyWindow(If(AllowEdit, DialogWindowMode.EditMode, DialogWindowMode.ViewMode), Me, Me.DC_Date.EditValue.Value, Me.DD_StorageExpense.Code, Me.DD_PrintWithSellingPrices.Code, Me.maxRowId, Me.MTMoveList, Me.MTMoveGrid, MTMoveRow)
            ' ShowDialog returns a nullable Boolean and Value reads it directly.
            Result = dlg.ShowDialog().Value
            If AllowEdit Then
                If Result Then
                    MTMoveGrid.Grid.RefreshData()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other grid handlers, validation failures here are caught and shown through
    ''' ErrorHandler rather than left to propagate.
    ''' </summary>
    Private Sub MTMoveGrid_ClickDropDown(sender As Object, e As Core.UI.DocumentGridClickDropDownEventArgs) Handles MTMoveGrid.ClickDropDown
        Try
            If e.column Is Me.MTCodeCol Then
                Me.ValidateEmptyDate()
                ' Availability is listed for the document date, outgoing storage and price list;
                ' ValidateEmptyDate above ensures the date has a value before Value is read.
                Dim availabilityListDataView As IDataView = New Accountant.WPFClient.Reports.MTAvailabilityListDataView(Me.DC_Date.EditValue.Value, Me.DD_StorageExpense.Code, Me.DD_PrintWithSellingPrices.Code, Nothing)
                Dim browser As New ModalBrowser(availabilityListDataView, False)
                browser.LookUpValue = e.value
                browser.Owner = e.Owner
                browser.Left = e.Left
                browser.Top = e.Top
                ' The browser opens at the cell's position with the current code as lookup value;
                ' confirming sets e.newValue to the chosen row's value member, cancelling leaves
                ' the cell unchanged.
                If browser.Show(False) Then
                    e.newValue = availabilityListDataView.ValueMember(browser.SelectedRowIndex)
                    Return
                Else
                    Return
                End If
            Else
                ' Any other column's drop-down opens lot selection for the row, which needs a
                ' date, a material code and an outgoing storage.
                Dim MTMoveRow As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.rowHandle), MTMove.MTMoveSpecificationRow)
                If MTMoveRow Is Nothing Then
                Else
                    If Not Me.DC_Date.DoValidate Then
                        Throw New ASException(Core.Resources.ValidateEmptyDate)
                    End If
                    If String.IsNullOrWhiteSpace(MTMoveRow.MTCode) Then
                        Throw New ASException(Core.Resources.ValidateEmptyCode)
                    End If
                    If String.IsNullOrWhiteSpace(Me.DD_StorageExpense.Code) Then
                        Throw New Core.ASException(Core.Resources.ValidEmptyExpenseStorage)
                    End If

                    ' The last argument is 2 for a stored document that is neither draft nor
                    ' deleted and 1 otherwise.
                    Dim partySelectDlg As New MTSelectPartyWindow(Me.DD_StorageExpense.Code, Me.DC_Date.EditValue.Value, MTMoveRow.MTCode, MTMoveRow.ExpenseMethod, MTMoveRow.UnitBrief, MTMoveRow.Quantity, MTMoveRow.RowID, CShort(IIf(Me.Doc.StoredInDb AndAlso Not Me.Doc.IsDraftOrDeleted, 2, 1)))
                    ' The dialog works on Doc's full selected-lots list; on OK, Doc's list is
                    ' replaced with the dialog's list, so lots of other rows must be kept by the
                    ' dialog.
                    partySelectDlg.MTExpDocSelectedPartiesList = Doc.MTExpDocSelectedPartiesList

                    partySelectDlg.load()
                    partySelectDlg.Owner = Me

                    If partySelectDlg.ShowDialog Then
                        Doc.MTExpDocSelectedPartiesList = partySelectDlg.MTExpDocSelectedPartiesList

                        ' An empty PartyMethod from the dialog leaves the row as it was; otherwise
                        ' material fields are reloaded and quantity and sum become the dialog's
                        ' totals of the chosen lots.
                        If Not partySelectDlg.PartyMethod = "" Then
                            Dim CurrentMaterial As New Accountant.BusinessObjects.Material(Main.BOS, MTMoveRow.MTCode, False, True)

                            MTMoveRow.MTID = CurrentMaterial.MTID

                            MTMoveRow.MTName = CurrentMaterial.Caption

                            MTMoveRow.UnitBrief = CurrentMaterial.UnitBrief
                            MTMoveRow.UnitFraction = CurrentMaterial.UnitFraction

                            MTMoveRow.ExpenseMethod = CurrentMaterial.ExpenseMethod
                            MTMoveRow.IncomeSyntAcc = CurrentMaterial.SyntAcc
                            MTMoveRow.Quantity = partySelectDlg.TotalExpQty
                            MTMoveRow.Summa = partySelectDlg.TotalExpSumm

                            MTMoveRow.PartyMethod = partySelectDlg.PartyMethod


                            ' The row is validated after all fields are set and only that row is
                            ' redrawn.
                            MTMoveRow.ValidateWithoutResponse()
                            Me.MTMoveGrid.Grid.RefreshRow(e.rowHandle)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the code and quantity columns are handled; edits in other columns pass through without
    ''' changes here.
    ''' </summary>
    Private Sub MTMoveTableView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles MTMoveTableView.CellValueChanged
        Dim MTMoveRow As MTMove.MTMoveSpecificationRow = CType(MTMoveGrid.Grid.GetRow(e.RowHandle), MTMove.MTMoveSpecificationRow)
        If Not MTMoveRow Is Nothing Then
            If e.Column Is Me.MTCodeCol Then
                Try
                    Dim rowFindPredicate As New MTRowFindPredicate(MTMoveRow.RowID)
                    ' A code cleared to blank or whitespace removes the row's lots and empties its
                    ' material fields.
                    If e.Value Is Nothing OrElse String.IsNullOrWhiteSpace(e.Value.ToString()) Then
                        ClearMaterial(MTMoveRow, rowFindPredicate)
                    Else
                        ' Lots are dropped only when a non-blank code is replaced by a different
                        ' one, compared after trimming: "A1" changed to "A1 " keeps its lots, "A1"
                        ' to "B2" loses them and gets a zero sum.
                        If Not (e.OldValue Is Nothing OrElse String.IsNullOrWhiteSpace(e.OldValue.ToString())) AndAlso e.OldValue.ToString().Trim() <> e.Value.ToString().Trim() Then
                            Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)
                            MTMoveRow.Summa = 0D
                            MTMoveRow.PartyMethod = Core.Resources.AutoSelection
                        End If
                        Dim MTCode As String = e.Value.ToString()
                        ' Each other row with the same code triggers the question; the check
                        ' compares the untrimmed new code with each row's MTCode.
                        For Each mtRow As MTMove.MTMoveSpecificationRow In MTMoveList
                            If Not (MTMoveRow Is mtRow) AndAlso MTCode = mtRow.MTCode Then
                                ' Any answer other than No keeps the repeated code. No blanks the
                                ' code, lots and material fields and leaves without loading the material.
                                If (Core.UI.MessageBox.Show(String.Format(Accountant.BusinessObjects.Resources.Resources.MTCodeRepeatedInList, MTCode), Accountant.BusinessObjects.Common.CommonConst.ProgramName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) <> MessageBoxResult.No) Then
                                    Exit For
                                Else
                                    ClearMaterial(MTMoveRow, rowFindPredicate)
                                    Me.MTMoveGrid.Grid.RefreshData()
                                    Return
                                End If
                            End If
                        Next

                        ' Loading the material fills name, unit, fraction flag, expense method and
                        ' income account; a failure lands in the Catch below.
                        Dim CurrentMaterial As New Accountant.BusinessObjects.Material(Main.BOS, MTCode, False, True)
                        MTMoveRow.MTID = CurrentMaterial.MTID
                        MTMoveRow.MTName = CurrentMaterial.Caption
                        MTMoveRow.UnitBrief = CurrentMaterial.UnitBrief
                        MTMoveRow.UnitFraction = CurrentMaterial.UnitFraction
                        MTMoveRow.ExpenseMethod = CurrentMaterial.ExpenseMethod
                        MTMoveRow.IncomeSyntAcc = CurrentMaterial.SyntAcc
                        MTMoveRow.PartyMethod = Core.Resources.AutoSelection
                    End If
                Catch ex As Exception
                    ' On failure the code stays as typed but material fields, quantity and sum are
                    ' blanked, MTID becomes -1 and the error is shown.
                    MTMoveRow.MTName = ""
                    MTMoveRow.MTID = -1
                    MTMoveRow.UnitBrief = ""
                    MTMoveRow.UnitFraction = False
                    MTMoveRow.Quantity = 0D
                    MTMoveRow.Summa = 0D

                    Core.UI.Settings.ErrorHandler(ex)
                End Try
            ElseIf e.Column Is Me.QuantityCol Then
                ' Changing the quantity of a row with chosen lots discards them, since the lots no
                ' longer match the amount. For example, 5 changed to 3 with lots chosen resets the
                ' row; 0 changed to 3 does not, and neither does an unchanged value.
                If CDec(e.OldValue) <> CDec(e.Value) AndAlso CDec(e.OldValue) <> 0D AndAlso MTMoveRow.PartyMethod = Core.Resources.PartySelected Then
                    Core.UI.MessageBox.Show(Accountant.BusinessObjects.Resources.Resources.ForRowSelectedParties, Accountant.BusinessObjects.Common.CommonConst.ProgramName(), MessageBoxButton.OK, MessageBoxImage.Information)
                    Dim rowFindPredicate As New MTRowFindPredicate(MTMoveRow.RowID)
                    Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)
                    MTMoveRow.PartyMethod = Core.Resources.AutoSelection
                    MTMoveRow.Summa = 0D
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops the row's lots, blanks its code and empties its material fields: for a cleared code,
    ''' and for a repeated code the user refuses.
    ''' </summary>
    Private Sub ClearMaterial(MTMoveRow As MTMove.MTMoveSpecificationRow, rowFindPredicate As MTRowFindPredicate)
        Doc.MTExpDocSelectedPartiesList.RemoveAll(AddressOf rowFindPredicate.FindGridRowInList)
        ' MTID -1 is the same value CellValueChanged sets when loading a material fails; Quantity
        ' and IncomeSyntAcc are left as they were.
        MTMoveRow.MTID = -1
        MTMoveRow.MTCode = ""
        MTMoveRow.MTName = ""
        MTMoveRow.UnitBrief = ""
        MTMoveRow.UnitFraction = False
        MTMoveRow.ExpenseMethod = ""
        MTMoveRow.Summa = 0D
        MTMoveRow.PartyMethod = Core.Resources.AutoSelection
    End Sub

    ''' <summary>
    ''' Shared by AddingRow and the code-column drop-down; the dialog handlers repeat the same check
    ''' inline.
    ''' </summary>
    Private Sub ValidateEmptyDate()
        If Not Me.DC_Date.DoValidate Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
    End Sub


    ''' <summary>
    ''' Reloads the counter value, which may have moved since the window opened, and selects it so
    ''' typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        Me.BE_DocNum.EditValue = Main.BOS.Params.MTMoveNumber
        Me.BE_DocNum.SelectAll()
    End Sub


    Private Sub DD_StorageExpense_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_StorageExpense.EditValueChanged
        ' Address and sending person are taken from the storage only while the address field is
        ' editable, so view mode leaves them as stored.
        If Not Me.TE_ShippingAddressStart.IsReadOnly Then
            Dim storage As BusinessObjects.Directories.StoragesRow = Main.BOS.Cache.Storages.GetStorageByCode(Me.DD_StorageExpense.Code, True)
            If storage IsNot Nothing Then
                Me.TE_ShippingAddressStart.Text = storage.Address
                Me.TE_SubmittPerson.Text = storage.Response
            End If
        End If
        ' Lots are reset only when rows exist and the code really changed; RTrim on both sides
        ' makes "S1 " equal "S1", and CStr of Nothing gives "", so setting Nothing to "" is not a
        ' change.
        If Me.MTMoveList.Count > 0 AndAlso RTrim(CStr(e.NewValue)) <> RTrim(CStr(e.OldValue)) Then
            For Each MTMoveRow As MTMove.MTMoveSpecificationRow In Me.MTMoveList
                ' The notice is shown at most once, and only if some row had lots other than
                ' automatic selection.
                If MTMoveRow.PartyMethod <> Core.Resources.AutoSelection Then
                    Core.UI.MessageBox.Show(String.Format(Accountant.BusinessObjects.Resources.Resources.PartiesValuesChanged, Accountant.BusinessObjects.Resources.Resources.OutStorage), Caption, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit For
                End If
            Next
            ' Every row returns to automatic selection with a zero sum, and each is redrawn
            ' through its row handle since the list index and grid handle can differ when sorted.
            For index As Integer = 0 To Me.MTMoveList.Count - 1
                Me.MTMoveList(index).PartyMethod = Core.Resources.AutoSelection
                Me.MTMoveList(index).Summa = 0D
                Dim rowHandle As Integer = Me.MTMoveGrid.Grid.GetRowHandleByListIndex(index)
                Me.MTMoveGrid.Grid.RefreshRow(rowHandle)
            Next
            ' All lot selections are cleared at once, because each was chosen from the old
            ' storage.
            Doc.MTExpDocSelectedPartiesList.Clear()
        End If
    End Sub


    Private Sub DD_StorageIncome_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_StorageIncome.EditValueChanged
        ' Mirrors the outgoing storage: the end address and receiving person come from the
        ' incoming storage while the field is editable.
        If Not Me.TE_ShippingAddressEnd.IsReadOnly Then
            Dim storage As BusinessObjects.Directories.StoragesRow = Main.BOS.Cache.Storages.GetStorageByCode(Me.DD_StorageIncome.Code, True)
            If storage IsNot Nothing Then
                Me.TE_ShippingAddressEnd.Text = storage.Address
                Me.TE_ReceiverPerson.Text = storage.Response
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the shared DocParams in step so entry patterns use the current analytic group.
    ''' </summary>
    Private Sub DD_AnalyticGroup1_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup1.EditValueChanged
        DocParams.ParamAnalyticGroup1 = DD_AnalyticGroup1.Code
    End Sub

    Private Sub DD_AnalyticGroup2_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_AnalyticGroup2.EditValueChanged
        DocParams.ParamAnalyticGroup2 = DD_AnalyticGroup2.Code
    End Sub

    Protected Overrides Sub onPrintPreview(ByVal template As PrintTemplate, ByVal mode As PrintMode)
        ' Printing uses Doc as it is in memory, and AllowPrintOnNew lets this happen before the
        ' first save.
        modDocumentWindow.PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Both the template list and the default template are read from the cached template set under
    ''' "D" for this document type with an empty sub-key.
    ''' </summary>
    Protected Overrides Function PrintTemplates() As List(Of PrintTemplate)
        Return Main.BOS.Cache.Templates("D").GetDocumentPrintTemplates(BusinessObjects.DocumentType.MTMoveDoc, "")
    End Function

    Protected Overrides Function DefaultPrintTemplate() As PrintTemplate
        Return Main.BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(BusinessObjects.DocumentType.MTMoveDoc, "")
    End Function

#Region "RibbonItems"
    Private WithEvents BarSubItemJournals As BarSubItem '/rurunvel/aseti  
    Private WithEvents BarButtonMTOperJournal As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem    'daebrune 

    ''' <summary>
    ''' Both buttons are created whether or not the user has the right; only their links depend on
    ''' the check, so the IsEnabled calls elsewhere never meet Nothing.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupReportes()

        BarSubItemJournals = New DevExpress.Xpf.Bars.BarSubItem
        With BarSubItemJournals
            .Content = ""
            .Glyph = Core.UI.Settings.GetImage("report_16.png")
            .LargeGlyph = Core.UI.Settings.GetImage("report_32.png")
        End With

        BarButtonMTOperJournal = New DevExpress.Xpf.Bars.BarButtonItem
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTOperationsJournal) Then
            With BarButtonMTOperJournal
                .Content = Accountant.BusinessObjects.Resources.Resources.MTOperations
                .Glyph = QuataVik.Core.UI.Settings.GetImage("report_16.png")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("report_32.png")
            End With
            ' The journal button is linked twice: once in the reports group and once in the
            ' journals submenu, with its own merge type.
            RibbonPageGroupReportes.ItemLinks.Add(BarButtonMTOperJournal.CreateLink)
            Dim journalLink As BarItemLink = BarButtonMTOperJournal.CreateLink
            journalLink.MergeType = CType(2, BarItemMergeType)
            BarSubItemJournals.ItemLinks.Add(journalLink)
        End If


        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem
        ' The jump-to button, and the actions group holding it, appear only for users allowed the
        ' all-documents journal.
        If Main.BOS.CSBase.AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, NavigationBarCommands.AllDocumentsJournal) Then
            Me.AddRibbonPageGroupActions()
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_16.png")
                .LargeGlyph = QuataVik.Core.UI.Settings.GetImage("doc_JumpTo_32.png")
            End With
            RibbonPageGroupActions.ItemLinks.Add(BarButtonJumpTo.CreateLink)
            Ribbon.ToolbarItemLinks.Add(BarButtonJumpTo.CreateLink)
        End If
        ' The journals submenu is added to the bar items and toolbar whatever the permission, even
        ' when it holds no link.
        BarManager.Items.Add(BarSubItemJournals)
        Ribbon.ToolbarItemLinks.Add(BarSubItemJournals.CreateLink)

    End Sub

    Private Sub BarButtonMTOperJournal_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonMTOperJournal.ItemClick
        ' Opens the operations report for this document, located by its ISN.
        modDocumentWindow.ShowDocReportByISN(BusinessObjects.NavigationBarCommands.MTOperationsJournal, Doc, False)
    End Sub

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal with a date range of exactly the document date and
        ' positions it on this document's ISN.
        modDocumentWindow.JumpToDocInJournal(Doc.ISN, DocumentType.MTMoveDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

    'date valueyofa tu ara
    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        ' Copies every control into Doc before a store; rows are the same objects shown in the
        ' grid, so edits made in the grid are stored as they are.
        With Doc
            .StorageExpense = Me.DD_StorageExpense.Code
            .DocNum = Me.BE_DocNum.Text
            .StorageIncome = Me.DD_StorageIncome.Code
            ' An empty date is stored as Date.MinValue rather than left unset.
            If Me.DC_Date.EditValue.HasValue Then
                .DocDate = Me.DC_Date.EditValue.Value
            Else
                .DocDate = Date.MinValue
            End If
            .PrintWithSellingPrice = Me.DD_PrintWithSellingPrices.Code
            If Doc.ParamAnalyticsCount <> 0 Then
                .AnalyticGroup1 = DD_AnalyticGroup1.Code
                If Doc.ParamAnalyticsCount = 2 Then
                    .AnalyticGroup2 = DD_AnalyticGroup2.Code
                End If
            End If

            .Comment = Me.CB_Comment.Text
            .Chief = Me.TE_ChiefAcc.Text

            .MaxRowId = Me.maxRowId
            ' Doc.MTList is emptied and refilled from the grid list, so order changes made by the
            ' move handlers are kept.
            .MTList.Clear()
            For Each MTMoveRow As MTMove.MTMoveSpecificationRow In Me.MTMoveList
                .MTList.Add(MTMoveRow)
            Next

            .WayBillN = TE_WayBillN.Text             'Rs N
            .WayBillID = TE_WayBillID.Text           'Rs id 

            'gasagzavni damateblebi
            .ShippingType = 1              'Gadatvirtvis tipi
            .ShippingAddressStart = Me.TE_ShippingAddressStart.Text 'Gagzavnis adgili
            .ShippingAddressEnd = Me.TE_ShippingAddressEnd.Text   'Migebis adgili
            .TransportType = Me.DD_TransportType.Code
            .TransportOtherCaption = Me.TE_TransportOtherCaption.Text
            .DriverForeign = CEC_DriverForeign.IsChecked.Value
            .DriverID = DDC_DriverID.Text
            .DriverPerson = TE_DriverPerson.Text
            .CarNumber = CB_CarNumber.Text
            .ShippingTrailer = TE_ShippingTrailer.Text           'p. cepi
            .ShippingCostsType = 1
            .ShippingCostsSumm = CE_ShippingCostsSumm.Value     'Favtah
            ' With a shipping date set, a time other than blank or "  :  " is folded into it:
            ' "09:30" gives hour "09" and minute "30", so the stored date is that day at 09:30:00.
            ' With no date, both date and time are cleared.
            If Me.DC_ShippingStartDate.EditValue.HasValue Then
                .ShippingStartDate = Me.DC_ShippingStartDate.EditValue.Value
                .ShippingStartTime = Me.TM_ShippingStartTime.Text
                If Not String.IsNullOrWhiteSpace(.ShippingStartTime) AndAlso Doc.ShippingStartTime <> "  :  " Then
                    .ShippingStartDate = New Date(.ShippingStartDate.Value.Year, .ShippingStartDate.Value.Month, .ShippingStartDate.Value.Day, Strings.Left(.ShippingStartTime, 2), Right(.ShippingStartTime, 2), 0)
                End If
            Else
                .ShippingStartDate = Nothing
                .ShippingStartTime = ""
            End If
            .SubmittPerson = Me.TE_SubmittPerson.Text
            .ReceiverPerson = TE_ReceiverPerson.Text
            If DBParticipateInETL Then
                .ETLState = DD_ETLState.Code
            End If
            ' Manually edited entries replace Doc's entry list row by row; otherwise the store
            ' request asks for entries to be regenerated from the document.
            If Me.GLE_Entries.EntriesState = EntriesStates.ManualEdited Then
                .SetNewEntryList()
                For Each entriesRow As BusinessObjects.EntriesEngine.EntriesRow In Me.GLE_Entries.EntriesRows
                    .AddNewEntry(entriesRow)
                Next
            Else
                sr.RegenerateEntries = True
            End If

            If .HasExtension Then
                MyBase.FillExtension()
            End If
        End With

    End Sub

    Protected Overrides Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)
        With Me.Doc
            ' The counter is advanced only when the saved number equals it after trimming, so a
            ' typed number of the user's own choosing leaves the counter alone.
            If Main.BOS.Params.MTMoveNumber.Trim = .DocNum.Trim Then
                Main.BOS.Params.MTMoveNumber = .DocNum.NextDocNum(CommonConst.gLenDocNum)
            End If
            WriteInHistory()
            UpdateDataViewPanel()
        End With
        ' The document now has an ISN, so the journal and jump-to buttons can work.
        Me.BarButtonMTOperJournal.IsEnabled = True
        Me.BarButtonJumpTo.IsEnabled = True
    End Sub

    Private Sub UpdateDataViewPanel()
        ' The panel is found by dvpID; if no such panel is open, nothing is updated.
        Dim dvp As DataViewPanel = Core.UI.Settings.HostingEnvironment.FindDataViewPanel(dvpID)
        If Not dvp Is Nothing Then
            dvp.Update(Doc.ISN, True)
        End If
    End Sub

    Private Sub GLE_Entries_WriteToStatusBarForCurrentRow(sender As Object, msg As String) Handles GLE_Entries.WriteToStatusBarForCurrentRow
        StatusBarCurrentRow.Content = msg
    End Sub

    ''' <summary>
    ''' Entries are regenerated without storing the document, and the control is refreshed only if
    ''' that succeeded.
    ''' </summary>
    Private Sub GLE_Entries_AutoGenerateEntries(sender As Object) Handles GLE_Entries.AutoGenerateEntries
        If RegenerateEntriesWithoutStore() Then
            RefreshEntriesControlFromDocument()
        End If
    End Sub

    Protected Overrides Sub RefreshEntriesControlFromDocument()
        GLE_Entries.EntriesRows = Doc.GetStoredEntriesList
    End Sub

    ''' <summary>
    ''' Maps the names "Date", "MTList" and "EntriesEngine" to their controls; any other name gets
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Control
        Select Case name
            Case "Date"
                Return CType(Me.DC_Date, Control)
            Case "MTList"
                Return CType(Me.MTMoveGrid, Control)
            Case "EntriesEngine"
                Return CType(Me.GLE_Entries, Control)
            Case Else
                Return Nothing
        End Select
    End Function

    Protected Overrides Function AllowChangeGridMode() As Boolean
        Return True
    End Function

#Region "RS"

    Protected Overrides Function AllowRSActivateWayBill() As Boolean
        Return True
    End Function
    Protected Overrides Function AllowRSCorrectWayBill() As Boolean
        Return True
    End Function
    Protected Overrides Function AllowRSCloseWayBill() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnRSActivateWayBill()
        Dim error_checking_str As String = ""
        ' Proceeds at once for a stored, unchanged document; otherwise any answer but No saves,
        ' and the action continues only if that save succeeds.
        If (Doc.StoredInDb AndAlso Not IsChanged) OrElse (Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.ActivateWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False)) Then
            ' Activation needs a posted document with no waybill number yet whose date equals
            ' today's date; the first failing check's message is shown instead.
            If Doc.IsDraftOrDeleted Then
                error_checking_str = Core.GE.Resources.DocumentMustBeSavedNotDraft
            ElseIf Not String.IsNullOrWhiteSpace(Doc.WayBillN) Then
                error_checking_str = Core.GE.Resources.DocumentAlreadyExportedToRSGE
            ElseIf Doc.DocDate <> DateSerial(Now.Year, Now.Month, Now.Day) Then
                error_checking_str = Core.GE.Resources.DocDateIsNotCurrentDate
            End If
            If String.IsNullOrWhiteSpace(error_checking_str) Then
                Dim IsAlsoClose As Boolean = False
                Dim ActualDate As Date = Nothing
                Dim ActualTime As String
                Dim Parameters As New DialogWindow(Me)
                Dim MainGroup As LayoutGroup = Parameters.AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
                Dim LoadedList As LayoutGroup = Me.AddLayoutGroup(MainGroup, LayoutGroupView.Group, Orientation.Horizontal)

                ' The dialog's date defaults to the stored shipping date, or the document date
                ' when none is stored; ParametersDialogValidation rejects a date before the
                ' document date.
                Dim DC_Date As Core.UI.DateEditControl = Parameters.AddDateControl(LoadedList, "ShippingDate", Core.GE.Resources.ShippingStartDate, False, True, False)
                If Doc.ShippingStartDate Is Nothing Then
                    DC_Date.EditValue = Doc.DocDate
                Else
                    DC_Date.EditValue = Doc.ShippingStartDate
                End If
                Parameters.Name = "ActivateWayBill"
                Parameters.Caption = QuataVik.Core.Resources.ActivateWayBill
                Dim TM_Time As Core.UI.TimeEditControl = Parameters.AddTimeControl(LoadedList, "ShippingTime", "", False, False, False)
                ' The time defaults to the stored shipping time unless it is blank or the empty
                ' mask text, in which case the current "HH:mm" is used.
                If String.IsNullOrWhiteSpace(Doc.ShippingStartTime) OrElse Doc.ShippingStartTime = "  :  " Then
                    TM_Time.EditValue = Right(Format(Now, "yyyy-MM-ddTHH:mm"), 5)
                Else
                    TM_Time.EditValue = Doc.ShippingStartTime
                End If
                Parameters.AddBooleanControl("IsAlsoClose", Core.GE.Resources.IsAlsoCloseWayBill, False).EditValue = False
                AddHandler Parameters.WindowValidation, AddressOf ParametersDialogValidation

                ' GetValueOrDefault(True) treats a dialog that returns no result as confirmed.
                If Parameters.ShowDialog().GetValueOrDefault(True) Then
                    ActualDate = DirectCast(Parameters.Value("ShippingDate"), Date)
                    ActualTime = CStr(Parameters.Value("ShippingTime"))
                    ' The chosen time "HH:mm" is split into hours and minutes and joined to the
                    ' chosen date, seconds zero.
                    ActualDate = New DateTime(ActualDate.Year, ActualDate.Month, ActualDate.Day, CInt(Strings.Left(ActualTime, 2)), CInt(Right(ActualTime, 2)), 0)
                    IsAlsoClose = CType(Parameters.Value("IsAlsoClose"), Boolean)
                    Parameters = Nothing
                    Dim ExportComment As String
                    If IsAlsoClose Then
                        ExportComment = Core.GE.Resources.ExportWayBillToRSGEActivateAndClose
                    Else
                        ExportComment = Core.GE.Resources.ExportWayBillToRSGEActivate
                    End If
                    Try

                        Dim DefaultIdentityProvider As Core.UI.GE.GE.RSIdentityProvider = New Core.UI.GE.GE.RSIdentityProvider(Me)
                        Dim getRSIdentity As New Core.GE.RSIdentityCallback(AddressOf DefaultIdentityProvider.GetRSIdentity)

                        Using GEWSClient As eWayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Medium, getRSIdentity)
                            GEWSClient.GetUserIdentity()

                            ' When the service user check fails, nothing further happens and no
                            ' transaction is started.
                            If GEWSClient.CheckServiceUser() Then
                                Mouse.OverrideCursor = Cursors.Wait

                                Dim WayBill As WayBill = Main.BOS.CS.SerializeOneWayBillForMTMove(Doc, IsAlsoClose)
                                WayBill.SellerUnId = GEWSClient.UnId
                                ' Comparing with Nothing compares with the default date value, so
                                ' BeginDate is replaced only by a set date.
                                If ActualDate <> Nothing Then WayBill.BeginDate = ActualDate

                                ' Doc is stored first inside the transaction, then the waybill is
                                ' sent; a status other than 0 throws, which skips the commit and
                                ' goes to the Catch.
                                Main.BOS.BeginTrans()
                                Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                                Dim SaveResult As WayBillSaveResult = GEWSClient.SaveWayBill(WayBill)
                                If SaveResult.Status = 0 Then 'successful save
                                    ' The accepted waybill is read back by the number the service
                                    ' returned and copied into Doc before the second store, which
                                    ' writes the log comment.
                                    WayBill = GEWSClient.LoadWayBillByNumber(SaveResult.WayBillNumber)
                                    modDocumentWindow.InheritFromRSWayBillToMTMove(WayBill, Doc, IsAlsoClose)
                                    Doc.RSWayBillStatus = Core.GE.Common.RSWayBillStatuses.OnTheWay
                                    Doc.Store(New StoreRequest With {.DocLogComment = ExportComment})
                                Else 'unsuccessful save
                                    SaveResult.ThrowException()
                                End If

                                Main.BOS.CommitTrans()
                                Mouse.OverrideCursor = Nothing
                                ' After commit the controls are refilled from Doc and locked as
                                ' for a posted document, and the journal panel row is refreshed.
                                LoadDataToControls()
                                IsChanged = False
                                SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
                                UpdateDataViewPanel()
                            End If
                        End Using
                    Catch ex As Exception
                        Mouse.OverrideCursor = Nothing
                        Core.UI.Settings.ErrorHandler(ex)
                        ' On any error Doc is reloaded from the database, so in-memory changes
                        ' made during the attempt are discarded from the window.
                        Me.ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
                    End Try
                End If
            Else
                Core.UI.MessageBox.Show(error_checking_str, BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
    End Sub

    Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        ' Throwing with the field name "ShippingDate" keeps the dialog open with the date flagged;
        ' a date equal to the document date passes.
        If DirectCast(dialog.Value("ShippingDate"), Date) < Doc.DocDate Then
            Throw New ASException(QuataVik.Core.Resources.InvalidDate, "ShippingDate")
        End If
    End Sub
    ''' <summary>
    ''' Correction needs a posted document that already has a waybill number; the stored waybill is
    ''' loaded from the service, changed from Doc, and sent back.
    ''' </summary>
    Protected Overrides Sub OnRSCorrectWayBill()
        Dim error_checking_str As String = ""
        If (Doc.StoredInDb AndAlso Not IsChanged) OrElse (Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CorrectWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False)) Then
            If Doc.IsDraftOrDeleted Then
                error_checking_str = Core.GE.Resources.DocumentMustBeSavedNotDraft
            ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
                error_checking_str = Core.GE.Resources.DocumentNotExportedToRSGE
            End If
            If String.IsNullOrWhiteSpace(error_checking_str) Then
                Try

                    Dim DefaultIdentityProvider As Core.UI.GE.GE.RSIdentityProvider = New Core.UI.GE.GE.RSIdentityProvider(Me)
                    Dim getRSIdentity As New Core.GE.RSIdentityCallback(AddressOf DefaultIdentityProvider.GetRSIdentity)

                    Using GEWSClient As eWayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Medium, getRSIdentity)
                        GEWSClient.GetUserIdentity()

                        If GEWSClient.CheckServiceUser() Then

                            Mouse.OverrideCursor = Cursors.Wait
                            Dim WayBill As WayBill = GEWSClient.LoadWayBillByNumber(Doc.WayBillN)

                            ' A number unknown to the service throws, which goes to the Catch and
                            ' reloads the document.
                            If WayBill Is Nothing Then Throw New ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                            ' The waybill loaded from the service is updated from Doc before it is
                            ' saved back.
                            Main.BOS.CS.CorrectWayBillForMTMove(WayBill, Doc)
                            WayBill.SellerUnId = GEWSClient.UnId

                            Main.BOS.BeginTrans()
                            ' As with activation, Doc is stored before the waybill is sent, and
                            ' the log store follows only a status of 0.
                            Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                            Dim SaveResult As WayBillSaveResult = GEWSClient.SaveWayBill(WayBill)
                            If SaveResult.Status = 0 Then 'successful save
                                Doc.Store(New StoreRequest With {.DocLogComment = Core.GE.Resources.WayBillCorrectedinRSGELogComment})
                            Else 'unsuccessful save
                                SaveResult.ThrowException()
                            End If

                            Main.BOS.CommitTrans()
                            Mouse.OverrideCursor = Nothing

                            LoadDataToControls()
                            IsChanged = False
                            SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
                            UpdateDataViewPanel()
                        End If
                    End Using
                Catch ex As Exception
                    Mouse.OverrideCursor = Nothing
                    Core.UI.Settings.ErrorHandler(ex)
                    Me.ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
                End Try
            Else
                Core.UI.MessageBox.Show(error_checking_str, BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing needs a posted document with a waybill number whose stored state is active; the
    ''' service's own status is then checked as well.
    ''' </summary>
    Protected Overrides Sub OnRSCloseWayBill()
        Dim error_checking_str As String = ""
        If (Doc.StoredInDb AndAlso Not IsChanged) OrElse (Core.UI.MessageBox.Show(Core.Resources.SaveAndContinue, Core.Resources.CloseWayBill, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.No AndAlso SaveDocument(False)) Then
            If Doc.IsDraftOrDeleted Then
                error_checking_str = Core.GE.Resources.DocumentMustBeSavedNotDraft
            ElseIf String.IsNullOrWhiteSpace(Doc.WayBillN) Then
                error_checking_str = Core.GE.Resources.WayBillMustBeActivate
            ElseIf Doc.RSWayBillState <> Core.GE.Common.RSWayBillStates.ActiveState Then
                error_checking_str = Core.GE.Resources.WayBillIsNotActivatedState
            End If
            If String.IsNullOrWhiteSpace(error_checking_str) Then
                Dim ParamCaption As String = QuataVik.Core.Resources.CloseWayBill
                Try

                    Dim DefaultIdentityProvider As Core.UI.GE.GE.RSIdentityProvider = New Core.UI.GE.GE.RSIdentityProvider(Me)
                    Dim getRSIdentity As New Core.GE.RSIdentityCallback(AddressOf DefaultIdentityProvider.GetRSIdentity)

                    Using GEWSClient As eWayBillsClient = New eWayBillsClient(eWayBillsClientBufferSize.Medium, getRSIdentity)
                        GEWSClient.GetUserIdentity()

                        If GEWSClient.CheckServiceUser() Then
                            Mouse.OverrideCursor = Cursors.Wait

                            Dim WayBill As WayBill = GEWSClient.LoadWayBillByNumber(Doc.WayBillN)

                            If WayBill Is Nothing Then Throw New ASException(Core.GE.Resources.WayBillAbsentInRSGE)
                            ' The service-side status is checked too, so a waybill changed outside
                            ' this window is not closed from a stale local state.
                            If WayBill.Status <> 1 Then Throw New ASException(Core.GE.Resources.WayBillIsNotActivatedState)

                            Main.BOS.BeginTrans()
                            Doc.Store(New StoreRequest With {.MakeDraft = Doc.IsDraft, .StoreMode = StoreMode.All})
                            ' WayBillID is converted with CInt; only a return value of 1 is
                            ' treated as success, any other value throws a generic error.
                            If GEWSClient.CloseWayBillByID(CInt(Doc.WayBillID)) = 1 Then
                                WayBill = GEWSClient.LoadWayBillByNumber(Doc.WayBillN)
                                ' The delivery date is copied only when the service reports one;
                                ' close date and time are always copied and state becomes closed,
                                ' with times kept as "HH:mm".
                                If WayBill.DeliveryDate IsNot Nothing Then
                                    Doc.ShippingEndDate = WayBill.DeliveryDate
                                    Doc.ShippingEndTime = Right(Format(WayBill.DeliveryDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                                End If

                                Doc.ClosedDate = WayBill.CloseDate
                                Doc.ClosedTime = Right(Format(WayBill.CloseDate.Value, "yyyy-MM-ddTHH:mm"), 5)
                                Doc.RSWayBillState = Core.GE.Common.RSWayBillStates.ClosedState
                                Doc.Store(New StoreRequest With {.DocLogComment = ParamCaption})
                            Else
                                Throw New ASException("UnKnown Error.")
                            End If
                            Main.BOS.CommitTrans()
                            Mouse.OverrideCursor = Nothing
                            LoadDataToControls()
                            IsChanged = False
                            SetReadOnlyOnEditOnNewAfterSave(Not Doc.IsDraftOrDeleted)
                            UpdateDataViewPanel()
                        End If
                    End Using
                Catch ex As Exception
                    Mouse.OverrideCursor = Nothing
                    Core.UI.Settings.ErrorHandler(ex)
                    Me.ReLoadDocument(Main.BOS.CS.LoadDocument(Doc.DocISN, False))
                End Try
            Else
                Core.UI.MessageBox.Show(error_checking_str, BusinessObjects.Common.CommonConst.ProgramName, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
    End Sub
#End Region
End Class

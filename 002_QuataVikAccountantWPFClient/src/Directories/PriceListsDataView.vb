' Shows a grid of price-list entries for either services or materials, covering all items or fixed
' to the one item whose ID is passed to the constructor. The constructor sets up the provider, the
' filter parameters and the columns. ShowDialog lets the user edit those parameters, and
' ApplyParametersToDataProvider copies them into the provider, turning an item code into an ID
' through the cache. Add, CreateCopy, Edit and View open the nested PriceListsEditDialog, which
' reads this view's private fields. On save it writes through the provider inside a BOS
' transaction, logs to the item's directory log and refreshes the affected grid rows by key.
' Deletion, single or grouped, goes through DeleteRow in the same delete, log, refresh order, and
' bShowCodeColumn decides throughout whether item-code columns, filters and controls exist.
Imports System.Windows.Input
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports DevExpress.Data

Namespace Directories

    ''' <summary>
    ''' A data view keyed by PriceListsRow whose behaviour branches on two choices fixed at
    ''' construction: service versus material, and all items versus one item.
    ''' </summary>
    Public Class PriceListsDataView
        Inherits DataView(Of PriceListsRow, BusinessObjectsServer)
        ''' <summary>
        ''' Set once in the constructor and also copied by the nested edit dialog; True means
        ''' service prices, False means material prices.
        ''' </summary>
        Private IsServicePriceList As Boolean
        ''' <summary>
        ''' The ID of the single item this view is fixed to, or -1 for all items; any other value,
        ''' including 0, is looked up in the cache.
        ''' </summary>
        Private MyintServOrMTID As Integer
        ''' <summary>
        ''' Filled only when the view is fixed to one item; used in the caption and as the preset,
        ''' read-only code in the edit dialog.
        ''' </summary>
        Private MyItemCode As String
        Private MyItemCaption As String
        ''' <summary>
        ''' True only when MyintServOrMTID is -1; it adds the code and caption columns, the ItemCode
        ''' filter, the code drop-down and the code sort.
        ''' </summary>
        Private bShowCodeColumn As Boolean
        ''' <summary>
        ''' For example, New(True, 42) fixes the view to service 42: bShowCodeColumn becomes False
        ''' and the caption shows that service's code and caption. An ID missing from the cache
        ''' throws ASException before any parameter or column is added.
        ''' </summary>
        Public Sub New(Optional ByVal ServicePriceList As Boolean = False, Optional ByVal intServOrMTID As Integer = -1)
            IsServicePriceList = ServicePriceList
            MyintServOrMTID = intServOrMTID
            ' The provider gets the same flag and ID, so a fixed-item view is narrowed before any
            ' parameter is applied, and ApplyParametersToDataProvider never overwrites that ID.
            DataProvider = Main.BOS.Data.GetPriceListsDataProvider(IsServicePriceList, MyintServOrMTID)

            bShowCodeColumn = (MyintServOrMTID = -1)
            If Not bShowCodeColumn Then
                If IsServicePriceList Then
                    Dim ServiceRow As ServicesCacheRow
                    ServiceRow = Main.BOS.Cache.Services.GetServiceByID(MyintServOrMTID)
                    ' Failing here keeps MyItemCode and MyItemCaption from ever being Nothing in
                    ' fixed mode, where InnerCaption and the edit dialog rely on them.
                    If ServiceRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ServiceIDNotExist, MyintServOrMTID))
                    MyItemCode = ServiceRow.ServCode
                    MyItemCaption = ServiceRow.Caption
                Else
                    Dim MaterialRow As MaterialsCacheRow
                    MaterialRow = Main.BOS.Cache.Materials.GetMaterialByID(MyintServOrMTID)
                    If MaterialRow Is Nothing Then Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialIDNotExist, MyintServOrMTID))
                    MyItemCode = MaterialRow.MTCode
                    MyItemCaption = MaterialRow.Caption
                End If
            End If

            ' The period defaults come from the hosting environment's current period; the same
            ' source is used again in ShowDialog when parameter values are not reused.
            AddParameter("DateBegin", Core.Resources.DatePeriodBegin, Settings.HostingEnvironment.DateBegin, "dd/MM/yy")
            AddParameter("DateEnd", Core.Resources.DatePeriodEnd, Settings.HostingEnvironment.DateEnd, "dd/MM/yy")
            ' The label follows the service/material choice, and bShowCodeColumn is passed as the
            ' final argument, so this parameter's setting follows the all-items mode.
            AddParameter("ItemCode", If(IsServicePriceList, Core.Resources.Service, BusinessObjects.Resources.Resources.MaterialValue), "", "", bShowCodeColumn)
            AddParameter("Type", Core.Resources.TypeWord, "")
            AddParameter("CurrCode", Core.Resources.Curr, "")

            ' Column field names must match PriceListsRow property names; the code column names
            ' are reused as sort keys in BeforeLoadData.
            With Columns
                .Add("Date", Core.Resources.DateWord)
                If bShowCodeColumn Then
                    ' Only one of ServCode or MTCode is added, matching the row type being listed.
                    .Add(If(IsServicePriceList, "ServCode", "MTCode"), Core.Resources.Code)
                    .Add("Caption", Core.Resources.Name)
                End If
                .Add("TypeCaption", Core.Resources.TypeWord)
                .Add("CurrCode", Core.Resources.Curr)
                With .Add("Price", Core.Resources.Price)
                    ' Precision 18 with 4 decimals, the same 18 and 4 that the edit dialog passes
                    ' to its price control, so shown and entered prices agree.
                    .Format = 18.GetNumberFormat(4)
                End With
                .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
            End With
        End Sub

        ''' <summary>
        ''' Appends the period to InnerCaption as DateBegin and DateEnd formatted by FormatDDMMYY,
        ''' for example "&lt;prices caption&gt; dd/mm/yy - dd/mm/yy".
        ''' </summary>
        Public Overrides Function Caption() As String
            Return InnerCaption & " " & DateBegin.FormatDDMMYY & " - " & DateEnd.FormatDDMMYY
        End Function

        ''' <summary>
        ''' In all-items mode this is the generic services or materials caption; in fixed mode the
        ''' PricesByItem format is filled with the item's code and caption.
        ''' </summary>
        Private ReadOnly Property InnerCaption() As String
            Get
                Dim str As String

                If bShowCodeColumn Then
                    str = If(IsServicePriceList, BusinessObjects.Resources.Resources.ServPrices, BusinessObjects.Resources.Resources.MTPrices)
                Else
                    str = String.Format(BusinessObjects.Resources.Resources.PricesByItem, MyItemCode, MyItemCaption)

                End If
                Return str
            End Get
        End Property


        ''' <summary>
        ''' The cast relies on the constructor having assigned the provider returned by
        ''' GetPriceListsDataProvider.
        ''' </summary>
        Public ReadOnly Property InnerDataProvider() As PriceListsDataProvider
            Get
                Return DirectCast(DataProvider, PriceListsDataProvider)
            End Get
        End Property

        ''' <summary>
        ''' Separates the service and material variants; ShowDialog also uses it as the parameter
        ''' dialog's name.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                If IsServicePriceList Then
                    Return "ServPriceLists"
                Else
                    Return "MTPriceLists"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Chooses the help topic by the same flag; the edit dialog copies this value in its
        ''' constructor.
        ''' </summary>
        Public Overrides ReadOnly Property HelpID() As String
            Get
                If IsServicePriceList Then
                    Return "Accounting_Lists_ServicesPrices"
                Else
                    Return "Warehouse_Lists_MaterialPriceList"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Typed wrappers over Parameters; each key must match the name given to AddParameter in
        ''' the constructor, or the lookup fails.
        ''' </summary>
        Public Property DateBegin() As DateTime?
            Get
                Return DirectCast(Parameters("DateBegin").Value, DateTime?)
            End Get
            Set(ByVal value As DateTime?)
                Parameters("DateBegin").Value = value
            End Set
        End Property

        Public Property DateEnd() As DateTime?
            Get
                Return DirectCast(Parameters("DateEnd").Value, DateTime?)
            End Get
            Set(ByVal value As DateTime?)
                Parameters("DateEnd").Value = value
            End Set
        End Property
        Public Property ItemCode() As String
            Get
                Return CStr(Parameters("ItemCode").Value)
            End Get
            Set(ByVal value As String)
                Parameters("ItemCode").Value = value
            End Set
        End Property

        Public Property Type() As String
            Get
                Return CStr(Parameters("Type").Value)
            End Get
            Set(ByVal value As String)
                Parameters("Type").Value = value
            End Set
        End Property

        Public Property CurrCode() As String
            Get
                Return CStr(Parameters("CurrCode").Value)
            End Get
            Set(ByVal value As String)
                Parameters("CurrCode").Value = value
            End Set
        End Property

        Public Overrides ReadOnly Property DialogSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Builds the filter dialog. UseParamValues chooses between current parameter values and
        ''' defaults, and IsRefreshMode hides the store-values button. Returns True only when the
        ''' dialog is confirmed, after the entered values have been written back to Parameters.
        ''' </summary>
        Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
            Dim dialog As DialogWindow

            dialog = New DialogWindow
            With dialog
                .Caption = InnerCaption
                .Name = Name
                .HelpId = HelpID
                Dim lg As DevExpress.Xpf.LayoutControl.LayoutGroup = .AddHorizontalLayoutGroup(Nothing)

                If Not IsRefreshMode Then
                    .AddStoreValuesButton(lg)
                End If

                Dim DC_DateBegin As DateEditControl = .AddDateControl(lg, "DateBegin", Core.Resources.DatePeriod, isRequired:=True)
                With DC_DateBegin
                    ' When the current DateBegin is Nothing, the control keeps no value even when
                    ' the hosting default would apply, because the If check runs first.
                    If DateBegin IsNot Nothing Then .EditValue = If(UseParamValues, DateBegin, Settings.HostingEnvironment.DateBegin)
                End With
                Dim DC_DateEnd As DateEditControl = .AddDateControl(lg, "DateEnd", "")
                With DC_DateEnd
                    If DateEnd IsNot Nothing Then .EditValue = If(UseParamValues, DateEnd, Settings.HostingEnvironment.DateEnd)
                End With
                .AddSpecialDateButton(lg, DC_DateBegin, DC_DateEnd)
                ' The item-code filter exists only in all-items mode; in fixed mode the provider's
                ' ID already selects the item.
                If bShowCodeColumn Then
                    Dim DC_ItemCode As DropDownControl
                    If IsServicePriceList Then
                        DC_ItemCode = .AddDropDownControl("ItemCode", Core.Resources.Service, New ServicesDataView())
                    Else
                        ' Materials use a drop-down with extra options and width 12, while
                        ' services use the defaults, as in the edit dialog's 6 versus 12.
                        DC_ItemCode = .AddDropDownControl("ItemCode", BusinessObjects.Resources.Resources.MaterialValue, New MaterialsDataView(), , , True, True, 12)
                    End If
                    DC_ItemCode.Code = If(UseParamValues, ItemCode, String.Empty)
                End If
                Dim DC_Type As DropDownControl = .AddDropDownControl("Type", Core.Resources.TypeWord, New DirectoriesInner.PriceListTypesDataView)
                DC_Type.Code = If(UseParamValues, Type, String.Empty)
                Dim DC_CurrCode As DropDownControl = .AddDropDownControl("CurrCode", Core.Resources.curr, New Core.UI.Directories.CurrencyDataView(True))
                DC_CurrCode.Code = If(UseParamValues, CurrCode, String.Empty)

                ' Runs ParametersDialogValidation when the dialog is confirmed, so an inverted
                ' period can be caught before values are copied back.
                AddHandler .WindowValidation, AddressOf ParametersDialogValidation

                If dialog.ShowDialog Then
                    DateBegin = DirectCast(.Value("DateBegin"), DateTime?)
                    DateEnd = DirectCast(.Value("DateEnd"), DateTime?)
                    ' ItemCode is read back only when its control was added; reading a missing
                    ' control value is avoided this way.
                    If bShowCodeColumn Then
                        ItemCode = DirectCast(.Value("ItemCode"), String)
                    End If
                    Type = DirectCast(.Value("Type"), String)
                    CurrCode = DirectCast(.Value("CurrCode"), String)

                    Return True
                Else
                    Return False
                End If
            End With
        End Function

        ''' <summary>
        ''' The period check runs only when both dates are set, so a period open at either end is
        ''' never checked.
        ''' </summary>
        Private Sub ParametersDialogValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
            If DirectCast(dialog.Value("DateBegin"), DateTime?) IsNot Nothing AndAlso _
                DirectCast(dialog.Value("DateEnd"), DateTime?) IsNot Nothing Then
                Settings.ValidateWrongPeriod(dialog.Value("DateBegin"), dialog.Value("DateEnd"))
            End If
        End Sub

        ''' <summary>
        ''' Copies the filter into the provider before loading. With ItemCode blank or whitespace,
        ''' or a code not in the cache, ServOrMTID becomes -1. With a known code, for example a
        ''' service code, it becomes that service's ServID.
        ''' </summary>
        Protected Overrides Sub ApplyParametersToDataProvider()
            With InnerDataProvider
                .DateBegin = DateBegin
                .DateEnd = DateEnd
                ' In fixed mode this block is skipped, so the ID given to the constructor stays on
                ' the provider.
                If bShowCodeColumn Then
                    If String.IsNullOrWhiteSpace(ItemCode) Then
                        .ServOrMTID = -1
                    Else
                        If IsServicePriceList Then
                            Dim ServiceRow As ServicesCacheRow

                            ServiceRow = Main.BOS.Cache.Services.GetServiceByCode(ItemCode, True)
                            If ServiceRow IsNot Nothing Then
                                .ServOrMTID = ServiceRow.ServID
                            Else
                                .ServOrMTID = -1
                            End If
                        Else
                            Dim MaterialRow As MaterialsCacheRow
                            MaterialRow = Main.BOS.Cache.Materials.GetMaterialByCode(ItemCode, True)
                            If MaterialRow IsNot Nothing Then
                                .ServOrMTID = MaterialRow.MTID
                            Else
                                .ServOrMTID = -1
                            End If
                        End If
                    End If
                End If
                ' Type and CurrCode are passed through exactly as entered, empty strings included.
                .Type = Type
                .CurrCode = CurrCode
            End With
        End Sub

        ''' <summary>
        ''' Add, Edit, Delete, CreateCopy and Export all follow AllowOperation, while View is always
        ''' allowed.
        ''' </summary>
        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property AllowView() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AllowEdit() As Boolean
            Get
                Return AllowOperation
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
        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property
        Public Overrides ReadOnly Property AllowExport() As Boolean
            Get
                Return AllowOperation
            End Get
        End Property

        ''' <summary>
        ''' Sets a default sort only when the panel has no sort yet, so a user's own sort survives
        ''' reloads. The order is Date, then code (all-items mode only), then TypeCaption, then
        ''' CurrCode.
        ''' </summary>
        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                If Not .IsSorted Then
                    .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Ascending
                    If bShowCodeColumn Then
                        If IsServicePriceList Then
                            .ColumnSortOrder("ServCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        Else
                            .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
                        End If
                    End If
                    .ColumnSortOrder("TypeCaption") = DevExpress.Data.ColumnSortOrder.Ascending
                    .ColumnSortOrder("CurrCode") = DevExpress.Data.ColumnSortOrder.Ascending
                End If
            End With
        End Sub

        ''' <summary>
        ''' A NewMode dialog; Invoke fills today's date, type "1" and BOS.NCC, and in all-items mode
        ''' the focused row's code.
        ''' </summary>
        Public Overrides Sub Add()
            Dim dlg As PriceListsEditDialog

            dlg = New PriceListsEditDialog(DialogWindowMode.NewMode, Me)
            dlg.Invoke()
        End Sub

        ''' <summary>
        ''' Still NewMode, but forCreateCopy makes Invoke prefill every field from the focused row;
        ''' saving then goes through AddValidation as a new entry.
        ''' </summary>
        Public Overrides Sub CreateCopy()
            Dim dlg As PriceListsEditDialog

            dlg = New PriceListsEditDialog(DialogWindowMode.NewMode, Me)
            dlg.Invoke(True)
        End Sub

        ''' <summary>
        ''' In EditMode, Invoke keeps the row's old date, type and currency and its TS, so
        ''' EditValidation can address the original entry.
        ''' </summary>
        Public Overrides Sub Edit()
            Dim dlg As PriceListsEditDialog

            dlg = New PriceListsEditDialog(DialogWindowMode.EditMode, Me)
            dlg.Invoke()
        End Sub

        Public Overrides Sub View()
            Dim dlg As PriceListsEditDialog

            dlg = New PriceListsEditDialog(DialogWindowMode.ViewMode, Me)
            dlg.Invoke()
        End Sub
        ''' <summary>
        ''' Acts on the focused row of the current panel. It does nothing without a panel or a
        ''' focused row, and the confirmation defaults to No, so only an explicit Yes deletes.
        ''' </summary>
        Public Overrides Sub Delete()
            Dim PriceListRow As PriceListsRow
            Dim ans As System.Windows.MessageBoxResult

            If Main.CurrentViewPanel IsNot Nothing Then

                PriceListRow = Main.CurrentViewPanel.FocusedRow
                If PriceListRow Is Nothing Then Exit Sub
                ' The message names the item code (trimmed) and the entry date, using the service
                ' or material wording.
                ans = MessageBox.Show(String.Format(If(IsServicePriceList, BusinessObjects.Resources.Resources.ConfServPriceAtDateDel, BusinessObjects.Resources.Resources.ConfMTPriceAtDateDel),
                                                    PriceListRow.ItemCode.Trim(), PriceListRow.Date.FormatDDMMYY), Common.CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No)
                If ans <> System.Windows.MessageBoxResult.Yes Then Exit Sub

                DeleteRow(PriceListRow)

            End If
        End Sub
        ''' <summary>
        ''' Maps one row to a one-element exchange array: date, code, type, currency and price. Only
        ''' the code field differs between ServicePriceList and MaterialPriceList.
        ''' </summary>
        Public Overrides Function PrepareToExport(ByVal row As PriceListsRow) As QuataVik.Core.Exchange.ExchangeBase()
            If IsServicePriceList Then
                Return New Exchange.ExchangeBase() _
                             {New Exchange.ServicePriceList() With _
                                {.PriceDate = row.Date, .ServiceCode = row.ServCode,
                                 .Type = row.Type, .CurrencyCode = row.CurrCode,
                                 .Price = row.Price}}
            Else
                Return New Exchange.ExchangeBase() _
                             {New Exchange.MaterialPriceList() With _
                                {.PriceDate = row.Date, .MaterialCode = row.MTCode,
                                 .Type = row.Type, .CurrencyCode = row.CurrCode,
                                 .Price = row.Price}}
            End If
        End Function

        ''' <summary>
        ''' The group-delete command is offered only to admins, only when AllowDelete holds, and
        ''' only when the panel has a selection at the time the context functions are built.
        ''' </summary>
        Protected Overrides Sub InitContextFunctions()
            With Main.CurrentViewPanel
                If BOS.IsAdmin Then
                    If AllowDelete AndAlso .GetSelectedAny() Then
                        .AddContextFunction("ContextFunctions", "GroupDelete", Core.Resources.DeleteSelected, AddressOf DeleteSelectedRows, "groupDelete_16.png", "", False)
                        .AddContextSeparator("ContextFunctions")
                    End If
                End If
            End With
        End Sub
        ''' <summary>
        ''' Asks once for all selected rows, then deletes them one by one through DeleteRow, each in
        ''' its own transaction. The wait cursor covers the whole loop.
        ''' </summary>
        Private Sub DeleteSelectedRows()
            If Main.CurrentViewPanel Is Nothing Then Exit Sub
            Dim ans As System.Windows.MessageBoxResult = MessageBox.Show(Core.Resources.ConfirmSelectedRowsDelete,
                                            Common.CommonConst.ProgramName, System.Windows.MessageBoxButton.YesNo,
                                            System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No)
            If ans <> System.Windows.MessageBoxResult.Yes Then Return

            Mouse.OverrideCursor = Cursors.Wait

            Main.CurrentViewPanel.GetSelectedRows(Of PriceListsRow).ForEach(AddressOf DeleteRow)

            Mouse.OverrideCursor = Nothing
        End Sub
        ''' <summary>
        ''' Order matters: the row is deleted, then logged, then refreshed by key, so the refresh
        ''' sees the row already gone.
        ''' </summary>
        Private Sub DeleteRow(row As PriceListsRow)
            DeletePriceListRow(row)
            WriteToDirLog(Core.Resources.Price & QuataVik.Core.Resources.CaptionDelete, row)
            UpdateCurrentViewPanel(row)
        End Sub
        ''' <summary>
        ''' Passes the four key fields and the row's TS value to the provider, inside a BOS
        ''' transaction opened and committed around that single call.
        ''' </summary>
        Private Overloads Sub DeletePriceListRow(row As PriceListsRow)
            BOS.BeginTrans()

            InnerDataProvider.Delete(row.Date, row.ItemID, row.Type, row.CurrCode, row.TS)

            BOS.CommitTrans()
        End Sub
        ''' <summary>
        ''' Date, ItemID, Type and CurrCode together form the key the panel uses to find the row to
        ''' refresh.
        ''' </summary>
        Private Sub UpdateCurrentViewPanel(row As PriceListsRow)
            Main.CurrentViewPanel.Update(New PriceListsRow.PriceListsRowKey() With {.Date = row.Date, .ItemID = row.ItemID, .Type = row.Type, .CurrCode = row.CurrCode}, True)
        End Sub
        ''' <summary>
        ''' Deleting a price is logged on the owning service or material as an Edited operation,
        ''' using the row's ItemID.
        ''' </summary>
        Private Sub WriteToDirLog(logComment As String, row As PriceListsRow)
            If IsServicePriceList Then
                Dim service As New Service(Main.BOS, row.ItemID)
                service.WriteToDirLog(row.ItemID, logComment, DirectoriesLogOp.Edited)
            Else
                Dim material As New Material(Main.BOS, row.ItemID)
                material.WriteToDirLog(row.ItemID, logComment, DirectoriesLogOp.Edited)
            End If
        End Sub
        ''' <summary>
        ''' Add, copy, edit and view dialog for one price entry. Being nested, it copies the outer
        ''' view's private state in its constructor, so both share the same service/material and
        ''' fixed-item choices.
        ''' </summary>
        Private Class PriceListsEditDialog
            Inherits DialogWindow

            ''' <summary>
            ''' The outer view's provider; every save and edit goes through it.
            ''' </summary>
            Private provider As PriceListsDataProvider
            Private IsServicePriceList As Boolean
            Private MyintServOrMTID As Integer
            Private MyItemCode As String
            Private bShowCodeColumn As Boolean

            Private DC_Date As DateEditControl
            Private DD_Code As DropDownControl
            ''' <summary>
            ''' WithEvents lets DD_Type_EditValueChanged lock or unlock the currency whenever the
            ''' type changes.
            ''' </summary>
            Private WithEvents DD_Type As DropDownControl
            Private DD_CurrCode As DropDownControl
            Private CE_Price As PopupCalcEditExt

            ''' <summary>
            ''' Only copies settings from the view; controls are built later in Invoke, so Invoke
            ''' must run before the dialog is shown.
            ''' </summary>
            Public Sub New(ByVal mode As DialogWindowMode, ByVal idv As PriceListsDataView)
                MyBase.New()
                Me.Mode = mode
                With idv
                    HelpId = .HelpID
                    provider = .InnerDataProvider
                    IsServicePriceList = .IsServicePriceList
                    MyintServOrMTID = .MyintServOrMTID
                    MyItemCode = .MyItemCode
                    bShowCodeColumn = .bShowCodeColumn
                End With
                Me.Caption = If(IsServicePriceList, BusinessObjects.Resources.Resources.ServicePrice, BusinessObjects.Resources.Resources.MaterialPrice)

            End Sub

            ''' <summary>
            ''' Builds the controls and fills them from the focused row or from defaults. It also
            ''' stores the values the validation methods need in Properties, then shows the dialog.
            ''' </summary>
            Friend Overloads Sub Invoke(Optional ByVal forCreateCopy As Boolean = False)
                Dim currentRow As PriceListsRow = Nothing

                If Main.CurrentViewPanel IsNot Nothing Then currentRow = Main.CurrentViewPanel.FocusedRow

                DC_Date = AddDateControl("Date", Core.Resources.DateWord, False, True, False)
                DC_Date.IsReadOnly = (Mode = DialogWindowMode.ViewMode)
                If IsServicePriceList Then
                    DD_Code = AddDropDownControl("Code", Core.Resources.Service, New ServicesDataView(True, False), True, False, False, True, 6)
                Else
                    DD_Code = AddDropDownControl("Code", BusinessObjects.Resources.Resources.MaterialValue, New MaterialsDataView(False, True, False), True, False, False, True, 12)
                End If
                ' An entry's item can't change in edit or view; fixed mode also forces the code to
                ' the view's item and makes it read-only in every mode.
                DD_Code.IsReadOnly = (Mode = DialogWindowMode.EditMode) OrElse (Mode = DialogWindowMode.ViewMode)
                If Not bShowCodeColumn Then
                    DD_Code.Code = MyItemCode
                    DD_Code.IsReadOnly = True
                End If
                DD_Type = AddDropDownControl("Type", Core.Resources.TypeWord, New DirectoriesInner.PriceListTypesDataView(False), True, False, False, True, -1)
                DD_Type.IsReadOnly = (Mode = DialogWindowMode.ViewMode)
                DD_CurrCode = AddDropDownControl("CurrCode", Core.Resources.Curr, New Core.UI.Directories.CurrencyDataView(True, False, ""), True, False, False, True, -1)
                DD_CurrCode.IsReadOnly = (Mode = DialogWindowMode.ViewMode)
                CE_Price = AddNumericControl("Price", Core.Resources.Price, 18, 4, True, False, True, False)
                CE_Price.IsReadOnly = (Mode = DialogWindowMode.ViewMode)

                ' Edit, view and copy all take values from the focused row; with no focused row
                ' the controls stay empty and, in edit, no old-key values or TS are stored.
                If Mode = DialogWindowMode.EditMode OrElse Mode = DialogWindowMode.ViewMode OrElse forCreateCopy Then
                    If currentRow IsNot Nothing Then
                        DC_Date.EditValue = currentRow.Date
                        DD_Type.Code = currentRow.Type
                        DD_CurrCode.Code = currentRow.CurrCode

                        If bShowCodeColumn Then
                            DD_Code.Code = currentRow.ItemCode
                        End If
                        CE_Price.EditValue = currentRow.Price
                        ' Old key values are kept only in EditMode, where EditValidation reads
                        ' them to find the original entry.
                        If Mode = DialogWindowMode.EditMode Then
                            Properties.Add("DateOld", currentRow.Date)
                            Properties.Add("TypeOld", currentRow.Type)
                            Properties.Add("CurrCodeOld", currentRow.CurrCode)
                        End If
                    End If
                Else
                    ' New-entry defaults: the environment's current date, type "1" and the BOS.NCC
                    ' currency.
                    DC_Date.EditValue = Settings.HostingEnvironment.currentdate
                    DD_Type.Code = "1"
                    DD_CurrCode.Code = BOS.NCC

                    ' In all-items mode a new entry takes its code from the focused row, if any,
                    ' so successive prices for one item need no re-entry.
                    If bShowCodeColumn AndAlso (Not IsNothing(Main.CurrentViewPanel)) AndAlso (Not IsNothing(Main.CurrentViewPanel.FocusedRow)) AndAlso (currentRow IsNot Nothing) Then
                        DD_Code.Code = currentRow.ItemCode
                    End If
                End If

                ' In fixed mode the validation methods read the item's ID and code from here
                ' instead of resolving the drop-down's code.
                If Not bShowCodeColumn Then
                    Properties.Add("ItemID", MyintServOrMTID)
                    Properties.Add("ItemCode", MyItemCode)
                End If
                ' TS is stored only for edits; EditValidation casts it to Byte() and passes it to
                ' provider.Edit.
                If Mode = DialogWindowMode.EditMode AndAlso currentRow IsNot Nothing Then
                    Properties.Add("TS", currentRow.TS)
                End If
                ShowDialog()
            End Sub

            ''' <summary>
            ''' Only type "3" lets the user pick a currency. Any other or blank type locks the
            ''' currency to BOS.NCC; for example, switching from "3" to "1" resets a chosen currency
            ''' back to BOS.NCC.
            ''' </summary>
            Private Sub DD_Type_EditValueChanged(ByVal sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Type.EditValueChanged
                Try
                    If Mode = DialogWindowMode.ViewMode Then
                        Exit Sub
                    End If

                    If String.IsNullOrWhiteSpace(DD_Type.Code) OrElse DD_Type.Code <> "3" Then
                        DD_CurrCode.IsReadOnly = True
                        DD_CurrCode.DataView = New QuataVik.Core.UI.Directories.CurrencyDataView(True, False, "")
                        DD_CurrCode.Code = BOS.NCC
                    Else
                        DD_CurrCode.IsReadOnly = False
                        DD_CurrCode.DataView = New QuataVik.Core.UI.Directories.CurrencyDataView(True, True, "")
                    End If
                    ' Revalidates the currency after its code or data view was changed in code
                    ' rather than by the user.
                    DD_CurrCode.DoValidate()
                Catch exp As Exception
                    Settings.ErrorHandler(exp)
                End Try
            End Sub
            ''' <summary>
            ''' After a save with Next, only the price is cleared to 0 and focused, so date, type,
            ''' currency and code carry over to the next entry.
            ''' </summary>
            Private Sub PriceListsDialog_NextPressed(ByVal window As DialogWindow) Handles Me.NextPressed
                CE_Price.EditValue = 0D
                SetFocus(CE_Price, True)
            End Sub
            ''' <summary>
            ''' The actual save happens here. New mode adds, edit mode edits, and view mode saves
            ''' nothing. Any exception is reported, marks the save invalid and returns focus to the
            ''' date.
            ''' </summary>
            Private Sub PriceListsDialog_WindowValidation(ByVal window As DialogWindow, ByVal args As DialogWindowValidationArgs) _
                                                          Handles Me.WindowValidation
                Try
                    If Mode = DialogWindowMode.NewMode Then
                        AddValidation()
                    ElseIf Mode = DialogWindowMode.EditMode Then
                        EditValidation()
                    End If
                Catch exp As Exception
                    Settings.ErrorHandler(exp)
                    args.isValid = False
                    args.SetFocusWhenInvalidSave = DC_Date
                End Try
            End Sub

            ''' <summary>
            ''' Resolves the item's ID and code, adds the price in a transaction, logs on the item,
            ''' then refreshes the panel at the new entry's key.
            ''' </summary>
            Private Sub AddValidation()
                Dim ServOrMTID As Integer
                Dim ServCode As String
                Dim ServiceRow As ServicesCacheRow, MaterialRow As MaterialsCacheRow
                Dim Key As New PriceListsRow.PriceListsRowKey
                ' Reading .Value of an empty date throws; the caller's catch turns that into a
                ' failed save.
                Dim [Date] As DateTime = DC_Date.EditValue.Value
                Dim Type As String = DD_Type.Code
                Dim CurrCode As String = DD_CurrCode.Code

                If bShowCodeColumn Then
                    If IsServicePriceList Then
                        ' An unknown code throws ASException with the trimmed code, stopping the
                        ' save before any transaction starts.
                        ServiceRow = Main.BOS.Cache.Services.GetServiceByCode(DD_Code.Code, True)
                        If ServiceRow Is Nothing Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ServiceNotExist, DD_Code.Code.Trim))
                        End If
                        ServOrMTID = ServiceRow.ServID
                        ServCode = ServiceRow.ServCode
                    Else
                        MaterialRow = Main.BOS.Cache.Materials.GetMaterialByCode(DD_Code.Code, True)
                        If MaterialRow Is Nothing Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_Code.Code.Trim))
                        End If
                        ServOrMTID = MaterialRow.MTID
                        ServCode = MaterialRow.MTCode
                    End If
                Else
                    ServOrMTID = DirectCast(Properties.Item("ItemID"), Integer)
                    ServCode = DirectCast(Properties.Item("ItemCode"), String)
                End If

                ' The transaction covers only the provider call; logging and the panel refresh run
                ' after the commit.
                BOS.BeginTrans()
                provider.Add([Date], ServOrMTID, Type, CurrCode, CE_Price.Value, ServCode)
                BOS.CommitTrans()
                Dim logComment = Core.Resources.Price & QuataVik.Core.Resources.CaptionNew
                If IsServicePriceList Then
                    Dim service As New Service(Main.BOS, ServOrMTID, False, True)
                    service.WriteToDirLog(ServOrMTID, logComment, DirectoriesLogOp.Edited)
                Else
                    Dim material As New Material(Main.BOS, ServOrMTID, False, True)
                    material.WriteToDirLog(ServOrMTID, logComment, DirectoriesLogOp.Edited)
                End If

                ' The key is built from the values just saved, so the panel can locate and show
                ' the new row.
                If Main.CurrentViewPanel IsNot Nothing Then
                    Key.Date = [Date]
                    Key.ItemID = ServOrMTID
                    Key.Type = Type
                    Key.CurrCode = CurrCode

                    Main.CurrentViewPanel.Update(Key, True)
                End If
            End Sub
            ''' <summary>
            ''' Same item resolution as AddValidation, but passes old and new date, type and
            ''' currency together with TS, so the provider can change the entry's key fields.
            ''' </summary>
            Private Sub EditValidation()
                Dim ServOrMTID As Integer
                Dim ServCode As String
                Dim ServiceRow As ServicesCacheRow, MaterialRow As MaterialsCacheRow
                Dim Key As New PriceListsRow.PriceListsRowKey
                Dim [Date] As DateTime = DC_Date.EditValue.Value
                Dim Type As String = DD_Type.Code
                Dim CurrCode As String = DD_CurrCode.Code
                ' These keys exist only when Invoke ran in EditMode with a focused row.
                Dim DateOld As DateTime = Properties.Item("DateOld")
                Dim TypeOld As String = Properties.Item("TypeOld")
                Dim CurrCodeOld As String = Properties.Item("CurrCodeOld")

                If bShowCodeColumn Then
                    If IsServicePriceList Then
                        ServiceRow = Main.BOS.Cache.Services.GetServiceByCode(DD_Code.Code, True)
                        If ServiceRow Is Nothing Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ServiceNotExist, DD_Code.Code.Trim))
                        End If
                        ServOrMTID = ServiceRow.ServID
                        ServCode = ServiceRow.ServCode
                    Else
                        MaterialRow = Main.BOS.Cache.Materials.GetMaterialByCode(DD_Code.Code, True)
                        If MaterialRow Is Nothing Then
                            Throw New ASException(String.Format(BusinessObjects.Resources.Resources.MaterialNotExist, DD_Code.Code.Trim))
                        End If
                        ServOrMTID = MaterialRow.MTID
                        ServCode = MaterialRow.MTCode
                    End If
                Else
                    ServOrMTID = DirectCast(Properties.Item("ItemID"), Integer)
                    ServCode = DirectCast(Properties.Item("ItemCode"), String)
                End If

                BOS.BeginTrans()
                provider.Edit(DateOld,
                                [Date], ServOrMTID, TypeOld, Type, CurrCodeOld, CurrCode, CE_Price.Value,
                                DirectCast(Properties.Item("TS"), Byte()), ServCode)
                BOS.CommitTrans()

                Dim logComment = Core.Resources.Price & Core.Resources.CaptionEdit
                If IsServicePriceList Then
                    Dim service As New Service(Main.BOS, ServOrMTID, False, True)
                    service.WriteToDirLog(ServOrMTID, logComment, DirectoriesLogOp.Edited)
                Else
                    Dim material As New Material(Main.BOS, ServOrMTID, False, True)
                    material.WriteToDirLog(ServOrMTID, logComment, DirectoriesLogOp.Edited)
                End If

                ' Two refreshes: first the old key, so the row under its previous date, type or
                ' currency is updated, then the new key. For example, changing only the date
                ' refreshes the old-date row and the new-date row; ItemID is the same in both
                ' because the code is read-only in edit.
                If Main.CurrentViewPanel IsNot Nothing Then
                    Key.Date = DateOld
                    Key.ItemID = ServOrMTID
                    Key.Type = TypeOld
                    Key.CurrCode = CurrCodeOld

                    Main.CurrentViewPanel.Update(Key, True)
                    Key.Date = [Date]
                    Key.ItemID = ServOrMTID
                    Key.Type = Type
                    Key.CurrCode = CurrCode

                    Main.CurrentViewPanel.Update(Key, True)
                End If
            End Sub
        End Class
    End Class
End Namespace

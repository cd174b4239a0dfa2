' Builds a price list view of materials: a grid with one date column and one price column for each
' price list type, filtered by date, price types, group, material code, currency and availability.
' The nested dialog collects these filters, and its ApplyParams copies them into the view's named
' parameters. ApplyParametersToDataProvider then hands them to the PriceListDataProvider before
' each load. After loading, the selected price types decide which dynamic PD_/PT_ columns stay
' visible. Ticking the spreadsheet style option opens a PriceListsReport instead of the grid.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Core.Utils
Imports System.Windows
Imports QuataVik.Core.UI.Converters
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core.UI.GE

Namespace Reports
Public Class PriceListDataView
    Inherits DataView(Of PriceListRow, BusinessObjectsServer)

    ''' <summary>
    ''' Holds the most recent dialog; ShowDialog replaces it with a new instance on every call.
    ''' </summary>
    Private xDlg As PriceListDialog
    ''' <summary>
    ''' Names of the PD_/PT_ columns that belong to the selected price types; AfterLoadData uses it
    ''' to decide which dynamic columns are visible.
    ''' </summary>
    Private DynamicColumns As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Price type codes split from the PriceType parameter. It stays empty until the first
    ''' AfterLoadData, so the CollectDynamicColumns call in the constructor yields an empty list.
    ''' </summary>
    Private arrPriceTypes As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Parameter keys registered here must match the strings used by the property accessors below,
    ''' or those lookups fail. AddColumn also builds mPotentiallyColumns, so PotentiallyColumns is
    ''' not Nothing after construction.
    ''' </summary>
    Public Sub New()
        DataProvider = New PriceListDataProvider(Main.BOS)

        AddParameter("MTCode", QuataVik.Core.Resources.Code, String.Empty, "", True, Nothing)
        AddParameter("Date", QuataVik.Core.Resources.DateWord, Settings.HostingEnvironment.CurrentDate, "dd/MM/yy", True, Nothing)
        AddParameter("PriceType", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepShowPrices, String.Empty, "", True, Nothing)
        AddParameter("Group", QuataVik.Core.Resources.Group, String.Empty, "", True, Nothing)
        AddParameter("CurrCode", QuataVik.Core.Resources.Currency, String.Empty, "", True, Nothing)
        AddParameter("ShowAvailables", QuataVik.Accountant.BusinessObjects.Resources.Resources.ShowAvailables, False, "", True, Nothing)
        CollectDynamicColumns()
        AddColumn()
    End Sub

    ''' <summary>
    ''' The current view columns plus the material cache columns, as gathered in AddColumn.
    ''' </summary>
    Public Overrides ReadOnly Property PotentiallyColumns() As List(Of DataViewColumn)
        Get
            Return mPotentiallyColumns
        End Get
    End Property

    Public Property MTCode() As String
        Get
            Return CStr(Parameters("MTCode").Value)
        End Get
        Set(ByVal value As String)
            Parameters("MTCode").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Bracketed because Date is a Visual Basic keyword.
    ''' </summary>
    Public Property [Date]() As Date
        Get
            Return CDate(Parameters("Date").Value)
        End Get
        Set(ByVal value As Date)
            Parameters("Date").Value = value
        End Set
    End Property
    Public Property PriceType() As String
        Get
            Return CStr(Parameters("PriceType").Value)
        End Get
        Set(ByVal value As String)
            Parameters("PriceType").Value = value
        End Set
    End Property
    Public Property Group() As String
        Get
            Return CStr(Parameters("Group").Value)
        End Get
        Set(ByVal value As String)
            Parameters("Group").Value = value
        End Set
    End Property
    Public Property ShowAvailables() As Boolean
        Get
            Return CBool(Parameters("ShowAvailables").Value)
        End Get
        Set(ByVal value As Boolean)
            Parameters("ShowAvailables").Value = value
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
    Public Overrides Function Caption() As String
        Return QuataVik.Accountant.BusinessObjects.Resources.Resources.MTPriceListShort
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "PriceListDataView"
        End Get
    End Property
    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Reports_PriceList"
        End Get
    End Property
    Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
        Get
            Return LoadIndication.Allways
        End Get
    End Property
    Public Overrides ReadOnly Property DialogSupported() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sorts by MTCode ascending only when the user has not chosen a sort. The currency column is
    ''' shown only when a currency code was given.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
        With dvp
            If Not .IsSorted Then
                .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
            .ColumnVisible("CurrCode") = Not String.IsNullOrWhiteSpace(CurrCode)

        End With
    End Sub

    ''' <summary>
    ''' Adds the Prices action only when a row is focused, operations are allowed and the user
    ''' access check passes. Its name must equal the value returned by GetDefaultFunction.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Main.CurrentViewPanel Is Nothing Then Return

        With Main.CurrentViewPanel
            If Not IsNothing(.FocusedRow()) AndAlso AllowOperation Then
                If Main.BOS.UserAccess(SubSystemTypes.SalarySS, NavigationBarCommands.PriceList, True) Then
                    .AddContextFunction("ContextFunctions", "Prices", QuataVik.Core.Resources.Prices, AddressOf Prices, "", "", True, True)
                End If
            End If
        End With
    End Sub


    ''' <summary>
    ''' Opens the price lists directory for the focused material. The price type is preset only when
    ''' exactly one type was selected, because several types cannot be passed as one Type value.
    ''' </summary>
    Private Sub Prices()
        If Main.CurrentViewPanel Is Nothing Then Return
        Dim currentRow As PriceListRow = CType(Main.CurrentViewPanel.FocusedRow(), PriceListRow)
        If currentRow Is Nothing Then Return
        With New Directories.PriceListsDataView(False, -1)
            If arrPriceTypes.Count = 1 Then .Type = arrPriceTypes(0)
            .ItemCode = currentRow.MTCode
            .CurrCode = CurrCode
            .Show(True, True)
        End With

    End Sub

    Protected Overrides Function GetDefaultFunction() As String
        Return "Prices"
    End Function
    ''' <summary>
    ''' Set by the dialog's ApplyParams only outside refresh mode, so a refresh keeps the earlier
    ''' choice.
    ''' </summary>
    Private Property IsReportStye As Boolean
    ''' <summary>
    ''' When the dialog is accepted with the spreadsheet style, a PriceListsReport is shown instead
    ''' and False is returned, so the caller treats this view's dialog as not accepted. In every
    ''' other case the dialog result passes through unchanged.
    ''' </summary>
    Protected Overrides Function ShowDialog(ByVal UseParamValues As Boolean, ByVal IsRefreshMode As Boolean) As Boolean
        xDlg = New PriceListDialog(Me)
        Dim IsOk As Boolean = xDlg.ShowDialog(UseParamValues, IsRefreshMode)
        If IsOk AndAlso IsReportStye Then
            With New PriceListsReport(Me)
                .Show(False, True)
            End With
            Return False
        Else
            Return IsOk
        End If
    End Function
    Public Overrides Function CardViewAllowed() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' These templates are looked up by key in the application resources. FindResource throws if a
    ''' key is missing.
    ''' </summary>
    Public Overrides Function GetCardHeaderTemplate() As DataTemplate
        Return CType(Application.Current.FindResource("PriceListCardHeaderTemplate"), DataTemplate)
    End Function
    Public Overrides Function GetCardTemplate() As DataTemplate
        Return CType(Application.Current.FindResource("PriceListCardTemplate"), DataTemplate)
    End Function
    Public Overrides Function GetCardPrintTemplate() As DataTemplate
        Return CType(Application.Current.FindResource("PriceListCardPrintTemplate"), DataTemplate)
    End Function
    ''' <summary>
    ''' The sender is expected to be an Image whose Tag holds a PriceListRow. Any other Tag gives no
    ''' tooltip.
    ''' </summary>
    Public Overrides Function ToolTipContent(sender As Object) As ToolTip
        Dim row As PriceListRow = TryCast(CType(sender, System.Windows.Controls.Image).Tag, PriceListRow)
        If IsNothing(row) Then Return Nothing
        Dim intID As Integer = row.MTID
        ' The image is loaded lazily and cached on the row. A non-Nothing result, even an empty
        ' array, is not fetched again on later hovers.
        If IsNothing(row.Image) Then
            row.Image = Main.BOS.CS.LoadMTImage(intID)
        End If
        ' Shows a 200 by 200 read-only preview under the row caption only when there are image
        ' bytes. Otherwise the tooltip shows the "no image" text.
        If Not IsNothing(row.Image) AndAlso row.Image.Length > 0 Then
            Dim Layoutcontrol As LayoutItemWithRequired = New LayoutItemWithRequired With {
                    .LabelPosition = LayoutItemLabelPosition.Top,
                    .Label = row.Caption
                    }
            Dim editor As DevExpress.Xpf.Editors.ImageEdit = New DevExpress.Xpf.Editors.ImageEdit With {
                .IsReadOnly = True,
                .ShowLoadDialogOnClickMode = ShowLoadDialogOnClickMode.Auto,
                .EditMode = EditMode.InplaceInactive,
                .EditValue = row.Image,
                .Width = 200,
                .Height = 200,
                .VerticalAlignment = VerticalAlignment.Stretch,
                .HorizontalAlignment = HorizontalAlignment.Stretch
            }
            Layoutcontrol.Content = editor

            Return New ToolTip With {.Content = Layoutcontrol}
        Else
            Return New ToolTip With {.Content = QuataVik.Core.Resources.NoImage}
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the column set from scratch. Fixed columns come first, then two dynamic columns for
    ''' each price list type, then the currency and image flag columns. For example, a type with
    ''' code R yields PD_R (date) and PT_R (decimal).
    ''' </summary>
    Private Sub AddColumn()
        With Columns
            .Clear()
            .Add("MTCode", QuataVik.Core.Resources.Code).isSystem = True
            .Add("Caption", QuataVik.Core.Resources.Name).Group = QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialValue
            .Add("Unit", QuataVik.Core.Resources.Unit).Group = QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialValue
            .Add("Group", QuataVik.Core.Resources.Group)
            .Add("GroupCaption", QuataVik.Core.Resources.GroupName)
            ' All dynamic price columns share one currency format, built with arguments 18 and 4.
            Dim formatString As String = GetCurrencyFormat(18, 4)
            For Each row In Main.BOS.Data.GetPriceListTypesDataProviderInnerDir(False).Execute(Nothing)
                'For dynamic columns: 1. Code;2.Caption; 3.Column; 4.Real ColumnType
                .AddDynamic("PD_" & row.Code, QuataVik.Core.Resources.DateWord, "PD_" & row.Code, QuataVik.Core.DataColumnType.Date).isSystem = True
                With .AddDynamic("PT_" & row.Code, row.Caption, "PT_" & row.Code, QuataVik.Core.DataColumnType.Decimal)
                    .isSystem = True
                    .Format = formatString
                End With
            Next
            .Add("CurrCode", QuataVik.Core.Resources.Curr).isSystem = True
            With .Add("ImageExists", QuataVik.Core.Resources.Image)
                .Converter = New BooleanToImageExists()
                .Format = "Image"
            End With
        End With


        ' The potential columns start from the view list built above. Material cache columns are
        ' then appended, except MTRetailPrice and MTPrice, so the report's own price columns are
        ' the only price columns offered.
        mPotentiallyColumns = New List(Of DataViewColumn)
        mPotentiallyColumns.AddRange(Columns.ViewList)

        For Each row In Main.BOS.Cache.Materials.GetDataViewColumns(QuataVik.Accountant.BusinessObjects.Resources.Resources.MaterialValue, "", "", False, False, False)

            With row
                If .Name = "MTRetailPrice" OrElse
                       .Name = "MTPrice" Then Continue For
                mPotentiallyColumns.Add(New DataViewColumn(row, True))
            End With
        Next
    End Sub
    ''' <summary>
    ''' MTID is reset to -1 before every load. It stays -1 when MTCode is blank or the code is not
    ''' found in the material cache, so a stale material filter is never carried over.
    ''' </summary>
    Protected Overrides Sub ApplyParametersToDataProvider()
        With CType(DataProvider, PriceListDataProvider)
            .Date = Me.[Date]
            .PriceListTypes = PriceType
            .Group = Group
            .CurrCode = Me.CurrCode
            .ShowAvailables = Me.ShowAvailables
            .MTID = -1
            If Not String.IsNullOrWhiteSpace(Me.MTCode) Then
                Dim mt = Main.BOS.Cache.Materials.GetMaterialByCode(MTCode, True)
                If Not IsNothing(mt) Then .MTID = mt.MTID
            End If

        End With
    End Sub

    ''' <summary>
    ''' Turns each selected price type code into its PD_ and PT_ column names, matching the names
    ''' built in AddColumn.
    ''' </summary>
    Private Sub CollectDynamicColumns()
        DynamicColumns.Clear()
        For Each PriceListCode In arrPriceTypes
            DynamicColumns.Add("PD_" & PriceListCode)
            DynamicColumns.Add("PT_" & PriceListCode)
        Next
    End Sub
    ''' <summary>
    ''' Re-reads the selected price types after every load. Only dynamic columns are touched: a PD_
    ''' or PT_ column is visible exactly when its type was selected. Other columns keep their
    ''' visibility.
    ''' </summary>
    Protected Overrides Sub AfterLoadData(ByVal dvp As DataViewPanel)
        arrPriceTypes = PriceType.SplitSelected()
        CollectDynamicColumns()

        With dvp
            For Each col As DataViewColumn In Columns.ViewList
                ' Mid is 1-based, so this compares the first three characters of the name.
                If Mid(col.Name, 1, 3) = "PD_" OrElse
                    Mid(col.Name, 1, 3) = "PT_" Then
                    .ColumnVisible(col.Name) = DynamicColumns.Contains(col.Name)
                End If
            Next
        End With

    End Sub

    Private mPotentiallyColumns As List(Of DataViewColumn)

    Public Class PriceListDialog
        Inherits DataViewParametersDialogWindow

        Private PriceListDataView As PriceListDataView
        ''' <summary>
        ''' Declared WithEvents so its EditValueChanged handler can toggle the currency control.
        ''' </summary>
        Private WithEvents DD_PriceListType As MultiSelectDropDownControl
        Private DD_CurCode As DropDownControl
        Private TabControl As DXTabControl

        ''' <summary>
        ''' Created only outside refresh mode, together with the column selection tab.
        ''' </summary>
        Private WithEvents CE_IsShowReportView As CheckEditExt


        ''' <summary>
        ''' Disables the tab at index 1, after the General tab, while the spreadsheet style is
        ''' checked. Errors go to the shared error handler.
        ''' </summary>
        Private Sub CE_IsShowReportView_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles CE_IsShowReportView.EditValueChanged
            Try
                TabControl.GetTabItem(1).IsEnabled = Not CE_IsShowReportView.IsChecked.Value
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try

        End Sub

        Public Sub New(ByVal DataView As PriceListDataView)
            MyBase.New(DataView, Nothing)
            Me.PriceListDataView = DataView

        End Sub

        ''' <summary>
        ''' The currency control is editable and required only when the selected string contains the
        ''' character 3. Otherwise it is made read-only and cleared, so no currency is sent.
        ''' </summary>
        Private Sub DD_PriceListType_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles DD_PriceListType.EditValueChanged
            Try
                Dim IsEnabled = DD_PriceListType.SelectedString.Contains("3")
                DD_CurCode.IsReadOnly = Not IsEnabled
                DD_CurCode.IsRequired = IsEnabled
                If Not IsEnabled Then DD_CurCode.Code = String.Empty
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try

        End Sub


        ''' <summary>
        ''' The base class runs first, then the dialog values are copied into the view. The dialog
        ''' key "Code" feeds the view's MTCode. IsReportStye is read only outside refresh mode, the
        ''' only case in which Prepare adds that control.
        ''' </summary>
        Public Overrides Sub ApplyParams(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
            MyBase.ApplyParams(useParamValues, isRefreshMode)
            If Not IsNothing(PriceListDataView) Then
                With PriceListDataView

                    .MTCode = CStr(Value("Code"))
                    .Date = CDate(Value("Date"))
                    .PriceType = CStr(Value("PriceType"))
                    .Group = CStr(Value("Group"))
                    .ShowAvailables = CBool(Value("ShowAvailables"))
                    .CurrCode = CStr(Value("CurrCode"))
                    If Not isRefreshMode Then .IsReportStye = CBool(Value("IsReportStye"))


                End With

            End If

        End Sub

        ''' <summary>
        ''' Builds the controls. With useParamValues each control shows the view's current
        ''' parameters; otherwise it shows defaults (today's date, empty selections, unchecked). The
        ''' store values button, the spreadsheet style option and the column selection tab are added
        ''' only when not refreshing.
        ''' </summary>
        Public Overrides Sub Prepare(ByVal useParamValues As Boolean, ByVal isRefreshMode As Boolean)
            Caption = QuataVik.Core.Resources.PriceList
            Name = "PriceList"
            HelpId = "Reports_PriceList"
            Dim HorizontalGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
            If Not isRefreshMode Then
                AddStoreValuesButton(HorizontalGroup)
            End If
            Dim DateEdit = AddDateControl(HorizontalGroup, "Date", QuataVik.Core.Resources.DateWord, False, True, True)
            DateEdit.EditValue = If(useParamValues, Me.PriceListDataView.Date, Settings.HostingEnvironment.CurrentDate)
            Me.AddSpecialDateButton(HorizontalGroup, DateEdit, Nothing)

            ' The tab control is kept in a field so the spreadsheet style handler can reach its
            ' tabs.
            TabControl = AddTabControl(Nothing)

            Dim GeneralTabHorizontalGroup = AddTabedGroup(TabControl, QuataVik.Core.Resources.General)

            DD_PriceListType = AddMultiSelectDropDownControl(GeneralTabHorizontalGroup, "PriceType", QuataVik.Accountant.BusinessObjects.Resources.Resources.MatRepShowPrices, New DirectoriesInner.PriceListTypesDataView(False), False, True)
            DD_PriceListType.IsRequired = True
            DD_CurCode = AddDropDownControl(GeneralTabHorizontalGroup, "CurrCode", QuataVik.Core.Resources.Currency, New QuataVik.Core.UI.Directories.CurrencyDataView(True, True, ""), False, False, True, True, -1)
            ' Read-only until a price type selection enables it through
            ' DD_PriceListType_EditValueChanged.
            DD_CurCode.IsReadOnly = True

            ' The price types are restored after DD_CurCode exists, so the change handler can set
            ' the currency control's state. The currency code is restored on the next line, after
            ' that handler may have cleared it.
            DD_PriceListType.SelectedString = If(useParamValues, Me.PriceListDataView.PriceType, String.Empty)
            DD_CurCode.Code = If(useParamValues, Me.PriceListDataView.CurrCode, String.Empty)
            AddMultiSelectDropDownControl(GeneralTabHorizontalGroup, "Group", QuataVik.Core.Resources.Group, New Directories.MTGroupDataView("", True), False, True).SelectedString = If(useParamValues, Me.PriceListDataView.Group, String.Empty)
            AddDropDownControl(GeneralTabHorizontalGroup, "Code", QuataVik.Core.Resources.Code, New Directories.MaterialsDataView(False, True, False), False, False, False, True, -1).Code = If(useParamValues, Me.PriceListDataView.MTCode, String.Empty)
            CType(AddBooleanControl(GeneralTabHorizontalGroup, "ShowAvailables", QuataVik.Accountant.BusinessObjects.Resources.Resources.ShowAvailables, True, False), CheckEdit).IsChecked = If(useParamValues, Me.PriceListDataView.ShowAvailables, False)
            If Not isRefreshMode Then
                CE_IsShowReportView = AddBooleanControl(GeneralTabHorizontalGroup, "IsReportStye", QuataVik.Accountant.BusinessObjects.Resources.Resources.ShowSpreadSheetStyle, True, False)
                AddColumnsSelectionTab(TabControl, GeneralTabHorizontalGroup, Nothing)
            End If


        End Sub

    End Class


End Class
End Namespace

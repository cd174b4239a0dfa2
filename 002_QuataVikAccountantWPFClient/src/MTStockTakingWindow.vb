' Provides the editing window for a material stock-taking document. The header holds the date,
' number, storage, optional material group and comment. A grid compares accounted quantities and
' sums with counted actual ones. A second tab lists the commission members. LoadDataToControls
' copies Doc into the controls and into the BindingList shown by the grid; the user edits that
' list; FillDocument copies everything back before storing, and AfterStore advances the number
' counter. Grid rows either come from the availability provider for the chosen storage, group and
' date, or are added by hand. While the list has rows, storage and group stay locked because
' loaded rows depend on them.
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.UI
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Common
Imports DevExpress.Xpf.Grid
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows

''' <summary>
''' The base window supplies Doc, BOS, the new/edit/view lifecycle, saving and the ribbon members
''' used below.
''' </summary>
Public Class MTStockTakingWindow
Inherits PODocumentWindow(Of MTStockTaking)

#Region "Form Controls"

    ''' <summary>
    ''' Declared WithEvents so its magic button can fetch the next document number.
    ''' </summary>
    Private WithEvents BE_DocNum As ButtonEditExt
    Private DC_Date As DateEditControl
    Private DD_Storage As DropDownControl
    ''' <summary>
    ''' Optional filter: an empty code loads materials of every group.
    ''' </summary>
    Private DD_Group As DropDownControl
    Private CB_Comment As ComboBoxEditExt
    ''' <summary>
    ''' Both buttons live on the grid's toolbar; WithEvents wires their Click handlers.
    ''' </summary>
    Private WithEvents BE_LoadMTList As Button
    Private WithEvents BE_Refresh As Button

    Private WithEvents MTStockTakingGrid As DocumentGridControl
    Private WithEvents MTStockTakingTableView As TableView
    ''' <summary>
    ''' Working copy of the specification rows and the grid's ItemsSource; it is only written back
    ''' to Doc.MTList in FillDocument.
    ''' </summary>
    Private MTStockTakingsList As BindingList(Of MTStockTaking.MTStockTakingSpecificationRow)
    ''' <summary>
    ''' Kept as fields so CellValueChanged can tell which column was edited by comparing references.
    ''' </summary>
    Private MTCodeCol As DocumentGridColumn
    Private ActualQuantityCol As DocumentGridColumn

    ''' <summary>
    ''' Name controls are WithEvents so picking an employee can fill the matching position control.
    ''' </summary>
    Private WithEvents DDC_CommissionHeadName As DropDownCommentControl
    Private DDC_CommissionHeadPosition As DropDownCommentControl
    Private WithEvents DDC_CommissionMember1Name As DropDownCommentControl
    Private DDC_CommissionMember1Position As DropDownCommentControl
    Private WithEvents DDC_CommissionMember2Name As DropDownCommentControl
    Private DDC_CommissionMember2Position As DropDownCommentControl

#End Region

    ''' <summary>
    ''' True when the list holds rows loaded from availability (UserAdd = False); only then does the
    ''' refresh button re-sync the list instead of doing nothing.
    ''' </summary>
    Private mIsLoaded As Boolean = False

    Protected Overrides ReadOnly Property Caption() As String
        Get
            ' Window title taken from the business-objects resources.
            Return BusinessObjects.Resources.Resources.DocMTStockTaking
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            ' Key of the help topic for this window.
            Return "Warehouse_Documents_Inventory"
        End Get
    End Property

    ''' <summary>
    ''' Builds every control once; the lifecycle overrides below only load values into them.
    ''' </summary>
    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        ' Must run before the jump-to check below, because AddItemsToRibbon is where
        ' BarButtonJumpTo is created.
        AddItemsToRibbon()

        ' An unsaved document has no journal entry to jump to; AfterStore enables the button after
        ' the first save.
        If Not Doc.StoredInDb Then
            BarButtonJumpTo.IsEnabled = False
        End If

        Dim layoutGroup = AddLayoutGroup()

        'Header
        DC_Date = AddDateControl(layoutGroup, QuataVik.Core.Resources.DateWord, True, False, Windows.HorizontalAlignment.Left)
        DC_Date.Margin = New Windows.Thickness(0, 0, 10, 0)
        ' Number length is capped at CommonConst.gLenDocNum, the same length AfterStore passes
        ' when computing the next number.
        BE_DocNum = AddButtonEditControl(layoutGroup, QuataVik.Core.Resources.DocNumber, True, CommonConst.gLenDocNum, 1, Windows.HorizontalAlignment.Left)
        BE_DocNum.AllowMagicButton = True
        BE_DocNum.MagicToolTip = QuataVik.Core.Resources.DocNextNumbers
        ' Storage is required and group optional; each drop-down gets its own data view of the
        ' directory.
        DD_Storage = AddDropDownControl(Nothing, QuataVik.Core.Resources.Storage, True, New Directories.StoragesDataView(), False)
        DD_Group = AddDropDownControl(Nothing, BusinessObjects.Resources.Resources.MTGroupShort, False, New Directories.MTGroupDataView("", True), False)
        'TabControl
        Dim tabControl = AddTabControl()
        'TabItem General
        Dim tabItemGeneralGroup = AddTabedGroup(tabControl, Core.Resources.General)
        ' Captions from the "STDCOMM" code-caption cache are offered as ready-made comments; free
        ' text of up to 255 characters is still allowed.
        Dim cbComment = Main.BOS.Cache.CodeCaptionCache("STDCOMM").GetList().Select(Function(row) row.Caption)
        CB_Comment = AddComboBoxControl(tabItemGeneralGroup, Core.Resources.Comment, 255, False, cbComment, Windows.HorizontalAlignment.Stretch)
        MTStockTakingGrid = AddGrid(tabItemGeneralGroup, BusinessObjects.Resources.Resources.MTLIST)

        With MTStockTakingGrid
            .AllowDublicate = False
            .AllowMoveUp = True
            .AllowMoveDown = True
            'Add Button for load material from stock by Storage and Material group
            BE_LoadMTList = .AddButton("fill_down_16.png", Core.Resources.ButtonLoad, Core.Resources.ButtonLoad)
            BE_LoadMTList.IsTabStop = True
            BE_Refresh = .AddButton("refresh_32.png", Core.Resources.Refresh, Core.Resources.Refresh)
            BE_Refresh.IsTabStop = True

            .IsRequired = True
            MTStockTakingTableView = .View
            ' Choosing a code here triggers CellValueChanged, which fills the rest of the row from
            ' the material and its availability.
            MTCodeCol = .AddDropDownColumn("MTCode", Core.Resources.Code, New Directories.MaterialsDataView(False, True, True), True, False)
            MTCodeCol.Width = 125
            Dim MTNameCol = .AddStringColumn("MTName", Core.Resources.Name, 200, True)
            MTNameCol.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            MTNameCol.Width = 125
            Dim UnitBriefCol = .AddStringColumn("UnitBrief", Core.Resources.Unit, 6, True)
            UnitBriefCol.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            ' Quantity columns share the 14/4 numeric settings and sum columns 16/2, in line with
            ' the 2-place rounding applied to sums in code.
            Dim AccQuantityCol = .AddNumberColumn("AccQuantity", Core.Resources.AccQTY, 14, 4, readOnly:=False, allowNegative:=False, rightAlign:=True, addSpaces:=False)
            AccQuantityCol.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            ' Typing an actual quantity triggers the ActualSumma and variance recalculation in
            ' CellValueChanged.
            ActualQuantityCol = .AddNumberColumn(NameOf(MTStockTaking.MTStockTakingSpecificationRow.ActualQuantity), Core.Resources.ActualQTY, 14, 4, readOnly:=False, allowNegative:=False, rightAlign:=True, addSpaces:=False)
            ' Read-only because variance is always derived as ActualQuantity minus AccQuantity.
            Dim VarianceQuantityCol = .AddNumberColumn(NameOf(MTStockTaking.MTStockTakingSpecificationRow.VarianceQuantity), Core.Resources.VarianceQty, 14, 4, readOnly:=True, allowNegative:=False, rightAlign:=True, addSpaces:=False)
            VarianceQuantityCol.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            Dim accSummaCol = .AddNumberColumn(NameOf(MTStockTaking.MTStockTakingSpecificationRow.AccSumma), Core.Resources.AccSumm, 16, 2, readOnly:=False, allowNegative:=True, rightAlign:=True, addSpaces:=False)
            accSummaCol.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            Dim actualSummaCol = .AddNumberColumn(NameOf(MTStockTaking.MTStockTakingSpecificationRow.ActualSumma), Core.Resources.ActualSumm, 16, 2, readOnly:=False, allowNegative:=True, rightAlign:=True, addSpaces:=False)

        End With
        ' Only created here; the grid is bound to it in LoadDataToControls, so that method must
        ' run before rows are added.
        MTStockTakingsList = New BindingList(Of MTStockTaking.MTStockTakingSpecificationRow)
        'TabItem Members
        Dim tabItemMembersGroup = AddTabedGroup(tabControl, Core.Resources.CommissionMembers)

        ' One employees view and one positions view are shared by all three name/position pairs.
        Dim employees = New Directories.EmployeesDataView(True, , True)
        Dim positions = New Directories.CodeCaptionPairsDataView("POSITIONS")

        DDC_CommissionHeadName = AddDropDownCommentControl(tabItemMembersGroup, Core.Resources.CommissionHeadName, False, employees, 50)
        DDC_CommissionHeadPosition = AddDropDownCommentControl(tabItemMembersGroup, Core.Resources.CommissionHeadPosition, False, positions, 50)

        DDC_CommissionMember1Name = AddDropDownCommentControl(tabItemMembersGroup, Core.Resources.CommissionMemberName, False, employees, 50)
        DDC_CommissionMember1Position = AddDropDownCommentControl(tabItemMembersGroup, Core.Resources.CommissionMemberPosition, False, positions, 50)

        DDC_CommissionMember2Name = AddDropDownCommentControl(tabItemMembersGroup, Core.Resources.CommissionMemberName, False, employees, 50)
        DDC_CommissionMember2Position = AddDropDownCommentControl(tabItemMembersGroup, Core.Resources.CommissionMemberPosition, False, positions, 50)

        MinWidth = SizeCalculator.Width(600)
        MinHeight = SizeCalculator.Height(250)
        ' The document type name serves as the key under which window settings are saved and
        ' restored.
        RegistryKey = DocumentType.MTStockTakingDoc.ToString
        ' Restores saved size and position, with 1240 x 440 used when none is stored.
        RestoreSettings(1240, 440)

    End Sub

    ''' <summary>
    ''' Starts a new document: loads the empty Doc, then fills in the current date, the user's
    ''' default storage and the next number.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
        DC_Date.EditValue = Settings.HostingEnvironment().CurrentDate
        ' The default storage is applied only to an empty list, since storage is locked once rows
        ' exist.
        If MTStockTakingsList.Count = 0 Then
            Dim DefaultStorage As String = BOS.Params.DefaultStorage(BOS.UserId)
            If Not String.IsNullOrWhiteSpace(DefaultStorage) Then
                DD_Storage.Code = DefaultStorage
            End If
        End If
        SetNextDocumentNumber()
    End Sub

    ''' <summary>
    ''' Doc is replaced before the base call so the base logic works on the fresh document; the grid
    ''' list is then emptied and storage and group unlocked.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New MTStockTaking(BOS)
        MyBase.OnNewAfterSave()

        SetNextDocumentNumber()
        MTStockTakingsList.Clear()

        DD_Storage.IsReadOnly = False
        DD_Group.IsReadOnly = False
        ' The new document is not stored yet, so it has nothing to jump to.
        BarButtonJumpTo.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Loads a stored document for editing and restores the lock and mIsLoaded state that were not
    ''' saved with it.
    ''' </summary>
    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        If MTStockTakingsList.Count > 0 Then
            DD_Storage.IsReadOnly = True
            DD_Group.IsReadOnly = True
            ' Any row not added by hand means the list came from an availability load, which
            ' enables re-syncing via the refresh button.
            mIsLoaded = (From Row In MTStockTakingsList Where Not Row.UserAdd Select Row).Count <> 0
        End If
        SetFocusOnActivation = BE_DocNum
        ' Records the opened document in the user's history.
        WriteDocItemInHistory(Doc)
    End Sub

    ''' <summary>
    ''' Loads the document, then makes every input read-only so it can only be viewed.
    ''' </summary>
    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_DocNum.IsReadOnly = True
        DC_Date.IsReadOnly = True
        DD_Storage.IsReadOnly = True
        DD_Group.IsReadOnly = True
        CB_Comment.IsReadOnly = True
        MTStockTakingGrid.IsReadOnly = True
        DDC_CommissionHeadName.IsReadOnly = True
        DDC_CommissionHeadPosition.IsReadOnly = True
        DDC_CommissionMember1Name.IsReadOnly = True
        DDC_CommissionMember1Position.IsReadOnly = True
        DDC_CommissionMember2Name.IsReadOnly = True
        DDC_CommissionMember2Position.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Copies Doc into the controls; called by OnNew, OnEdit and OnView after their base calls.
    ''' </summary>
    Private Sub LoadDataToControls()
        With Doc
            BE_DocNum.EditValue = .DocNum
            DC_Date.EditValue = .DocDate
            DD_Storage.Code = .Storage
            DD_Group.Code = .MTGroup

            CB_Comment.EditValue = .Comment
            ' Rows are copied item by item so the grid edits MTStockTakingsList rather than
            ' Doc.MTList until FillDocument.
            MTStockTakingsList.Clear()
            For Each Specification In .MTList
                MTStockTakingsList.Add(Specification)
            Next
            ' Storage and group are locked whenever rows exist, because the accounted values were
            ' read for them.
            DD_Storage.IsReadOnly = MTStockTakingsList.Count > 0
            DD_Group.IsReadOnly = DD_Storage.IsReadOnly

            ' Re-bound on every load so the grid shows the list as refilled above.
            MTStockTakingGrid.ItemsSource = MTStockTakingsList

            DDC_CommissionHeadName.Text = .CommissionHeadName
            DDC_CommissionHeadPosition.Text = .CommissionHeadPosition
            DDC_CommissionMember1Name.Text = .CommissionMember1Name
            DDC_CommissionMember1Position.Text = .CommissionMember1Position
            DDC_CommissionMember2Name.Text = .CommissionMember2Name
            DDC_CommissionMember2Position.Text = .CommissionMember2Position
        End With

    End Sub

    ''' <summary>
    ''' Puts the next number from the counter into the field and selects it so typing replaces it.
    ''' </summary>
    Private Sub BE_DocNum_MagicClick() Handles BE_DocNum.MagicClick
        SetNextDocumentNumber()
        BE_DocNum.SelectAll()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from availability. An existing list is only discarded after the user
    ''' confirms, with No as the default answer. Hand-added rows and typed actual quantities are
    ''' lost as well.
    ''' </summary>
    Private Sub BE_LoadMTList_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BE_LoadMTList.Click
        Try
            ' Throws ASException on a missing date or storage; the Catch below hands it to the
            ' common error handler, so nothing is loaded.
            ValidateEmptyDateAndStorage()
            If MTStockTakingsList.Count > 0 Then
                If Core.UI.MessageBox.Show(BusinessObjects.Resources.Resources.ReloadFAList, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Sub
                End If
                MTStockTakingsList.Clear()
            End If
            LoadMtList()
            MTStockTakingGrid.Grid.RefreshData()
            ' Locks storage and group only if the load produced rows; an empty storage leaves them
            ' editable.
            DD_Storage.IsReadOnly = MTStockTakingsList.Count > 0
            DD_Group.IsReadOnly = DD_Storage.IsReadOnly
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' An empty list gets a full load; a list that holds loaded rows is re-synced; a list of
    ''' hand-added rows only is left as it is.
    ''' </summary>
    Private Sub BE_Refresh_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BE_Refresh.Click
        Try
            ValidateEmptyDateAndStorage()
            If MTStockTakingsList.Count = 0 Then
                LoadMtList()
            ElseIf mIsLoaded = True Then
                RefreshMTList()
            End If
            MTStockTakingGrid.Grid.RefreshData()
            DD_Storage.IsReadOnly = MTStockTakingsList.Count > 0
            DD_Group.IsReadOnly = DD_Storage.IsReadOnly
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row per availability row with actual quantity equal to accounted, so every row
    ''' starts with zero variance.
    ''' </summary>
    Private Sub LoadMtList()
        If Not String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            For Each AvailabilityRow In AvailabilityRows()
                AddNewRow(AvailabilityRow, AvailabilityRow.Quantity, False)
            Next
            ' mIsLoaded is set only when the storage returned something; an empty result leaves
            ' the flag unchanged.
            If MTStockTakingsList.Count > 0 Then
                mIsLoaded = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-reads availability and updates the accounted values while keeping counted actual
    ''' quantities. Rows whose material left stock are zeroed or dropped, and materials now in stock
    ''' are appended.
    ''' </summary>
    Private Sub RefreshMTList()
        If Not String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            Dim AvailabilityRowList As List(Of MTAvailabilityDataProvider.DataRow)
            Dim MTStockTakingList As List(Of MTStockTaking.MTStockTakingSpecificationRow)
            AvailabilityRowList = AvailabilityRows()
            ' Joins availability and list rows on MTID. The query is deferred, so each Count and
            ' index below re-runs the join over the current AvailabilityRowList.
            Dim MTStockTakingNewList = From AvailabilityRow In AvailabilityRowList
                    Join MTStockTakingListRow In MTStockTakingsList On AvailabilityRow.MTID Equals MTStockTakingListRow.MTID
                    Select AvailabilityRow, MTStockTakingListRow
            Dim EnabledMTList = New List(Of Integer)

            ' Walking from the last index down keeps lower indexes valid while the loop removes
            ' matched rows from the list that the deferred join reads.
            For i As Integer = MTStockTakingNewList.Count - 1 To 0 Step -1

                With MTStockTakingNewList(i)
                    ' Only accounted values are refreshed; ActualQuantity and ActualSumma keep
                    ' what was counted, and variance is recomputed against the new accounted
                    ' quantity.
                    .MTStockTakingListRow.MTCode = .AvailabilityRow.MTCode
                    .MTStockTakingListRow.MTName = .AvailabilityRow.Caption
                    .MTStockTakingListRow.AccQuantity = .AvailabilityRow.Quantity
                    .MTStockTakingListRow.AccSumma = .AvailabilityRow.CostSumma
                    .MTStockTakingListRow.VarianceQuantity = .MTStockTakingListRow.ActualQuantity - .MTStockTakingListRow.AccQuantity
                    EnabledMTList.Add(.AvailabilityRow.MTID)

                    ' Removing the matched row leaves AvailabilityRowList holding only materials
                    ' that have no row in the list yet.
                    AvailabilityRowList.Remove(.AvailabilityRow)
                End With
            Next
            ' Loaded rows whose material no longer appears in availability get zero accounted
            ' values, so their variance equals the counted quantity. Hand-added rows are skipped.
            For Each MTStockTakingListRow In MTStockTakingsList.Where(Function(x) Not x.UserAdd And Not EnabledMTList.Contains(x.MTID))
                MTStockTakingListRow.AccQuantity = 0
                MTStockTakingListRow.AccSumma = 0
                MTStockTakingListRow.VarianceQuantity = MTStockTakingListRow.ActualQuantity
            Next
            MTStockTakingList = New List(Of MTStockTaking.MTStockTakingSpecificationRow)
            ' Rows with no availability and nothing counted are collected first and removed
            ' afterwards, since removing from the BindingList while enumerating it would break the
            ' enumeration.
            For Each MTStockTakingListRow In MTStockTakingsList.Where(Function(x) Not x.UserAdd And Not EnabledMTList.Contains(x.MTID) And x.ActualQuantity = 0)
                MTStockTakingList.Add(MTStockTakingListRow)
            Next
            For i As Integer = 0 To MTStockTakingList.Count - 1
                MTStockTakingsList.Remove(MTStockTakingList(i))
            Next

            ' New materials are added with actual 0. For example, accounted 5 gives variance -5
            ' and ActualSumma 0.
            For Each AvailabilityRow In AvailabilityRowList
                AddNewRow(AvailabilityRow, 0, False)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs the availability query for the chosen date, storage and group, with parties merged.
    ''' MTID -1 means all materials; any other value narrows it to one. The date must be set,
    ''' because .Value is read directly; the callers validate it first.
    ''' </summary>
    Private Function AvailabilityRows(Optional ByVal MTID As Integer = -1) As List(Of MTAvailabilityDataProvider.DataRow)
        Dim DataProvider = New MTAvailabilityDataProvider(Main.BOS)
        With DataProvider
            .AsOfDate = DC_Date.EditValue.Value
            .Storage = DD_Storage.Code
            .MaterialGroup = DD_Group.Code
            .ShowByDifferentParties = False
            If MTID <> -1 Then
                .MTID = MTID
            End If
        End With
        Return DataProvider.Execute()
    End Function

    ''' <summary>
    ''' Builds one specification row for Doc from an availability row and appends it to the list.
    ''' ActualQuantity is the counted amount; UserAdd marks a hand-added row.
    ''' </summary>
    Private Sub AddNewRow(ByVal dataRow As MTAvailabilityDataProvider.DataRow, ActualQuantity As Decimal, Optional ByVal UserAdd As Boolean = False)
        Dim Specification = New MTStockTaking.MTStockTakingSpecificationRow(Doc)
        With Specification
            .MTCode = dataRow.MTCode
            .MTID = dataRow.MTID
            .MTName = dataRow.Caption
            .UnitBrief = dataRow.UnitBrief
            .AccQuantity = dataRow.Quantity
            .ActualQuantity = ActualQuantity
            .VarianceQuantity = ActualQuantity - .AccQuantity
            .AccSumma = dataRow.CostSumma
            .UserAdd = UserAdd
        End With

        With Specification
            ' Equal quantities copy the cost sum exactly, which avoids rounding drift and covers
            ' accounted 0 with actual 0, where dividing would fail.
            If .AccQuantity = ActualQuantity Then
                .ActualSumma = dataRow.CostSumma
            Else
                ' Unit cost is rounded to 4 places, then the sum to 2. Example: cost 100, quantity
                ' 3, actual 2 gives 33.3333 × 2 = 66.6666, which rounds to 66.67.
                .ActualSumma = ((dataRow.CostSumma / dataRow.Quantity).RoundAs(4) * ActualQuantity).RoundAs(2)
            End If

            ' The unit fraction comes from the quantity-units cache by unit code; if the unit is
            ' unknown, the row keeps its default.
            Dim unit As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(dataRow.Unit)
            If unit IsNot Nothing Then
                .UnitFraction = unit.Fraction
            End If
        End With
        MTStockTakingsList.Add(Specification)

    End Sub

    Private Sub SetNextDocumentNumber()
        ' Reads the counter only; the counter is advanced in AfterStore once a document with this
        ' number is saved.
        BE_DocNum.EditValue = BOS.Params().MTInventoryNum
    End Sub

    ''' <summary>
    ''' Picking an employee copies their position into the paired control. A cleared value or an
    ''' unknown code leaves the position text as it was. The two member handlers below work the same
    ''' way.
    ''' </summary>
    Private Sub DDC_CommissionHeadName_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_CommissionHeadName.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim Employee As EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(CStr(KeyValue))
            If Employee IsNot Nothing Then
                DDC_CommissionHeadPosition.Text = Employee.Position
            End If
        End If
    End Sub

    Private Sub DDC_CommissionMember1Name_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_CommissionMember1Name.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim Employee As EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(CStr(KeyValue))
            If Employee IsNot Nothing Then
                DDC_CommissionMember1Position.Text = Employee.Position
            End If
        End If
    End Sub

    Private Sub DDC_CommissionMember2Name_EditKeyValueChanged(sender As Object, KeyValue As Object) Handles DDC_CommissionMember2Name.EditKeyValueChanged
        If KeyValue IsNot Nothing Then
            Dim Employee As EmployeesCacheRow = Main.BOS.Cache.Employees.GetEmployeeByCode(CStr(KeyValue))
            If Employee IsNot Nothing Then
                DDC_CommissionMember2Position.Text = Employee.Position
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds an empty row marked as hand-added at the end of the list and reports its index to the
    ''' grid. Validation runs first; the exception is not caught here, so no row is created without
    ''' a date and storage.
    ''' </summary>
    Private Sub MTStockTakingGrid_AddingRow(sender As Object, e As DocumentGridAddingRowEventArgs) Handles MTStockTakingGrid.AddingRow
        ValidateEmptyDateAndStorage()
        Dim Row As New MTStockTaking.MTStockTakingSpecificationRow(Doc) With {.UserAdd = True}
        MTStockTakingsList.Add(Row)
        e.rowNumber = MTStockTakingsList.Count - 1
        DD_Storage.IsReadOnly = MTStockTakingsList.Count > 0
        DD_Group.IsReadOnly = DD_Storage.IsReadOnly
    End Sub

    ''' <summary>
    ''' Checks the date first, then the storage. Each failure moves focus to the offending control
    ''' and throws ASException, which aborts the caller.
    ''' </summary>
    Private Sub ValidateEmptyDateAndStorage()
        If Not DC_Date.DoValidate() Then
            SetFocus(DC_Date, True)
            Throw New ASException(Core.Resources.ValidateEmptyDate)
        End If
        If String.IsNullOrWhiteSpace(DD_Storage.Code) Then
            SetFocus(DD_Storage, True)
            Throw New ASException(QuataVik.Core.Resources.ValidateEmptyStorage)
        End If
    End Sub

    ''' <summary>
    ''' Once the last row is deleted, storage and group can be chosen again.
    ''' </summary>
    Private Sub MTStockTakingGrid_DeletedRow(sender As Object) Handles MTStockTakingGrid.DeletedRow
        If MTStockTakingsList.Count = 0 Then
            DD_Storage.IsReadOnly = False
            DD_Group.IsReadOnly = False
        End If
    End Sub

    Private Sub MTStockTakingGrid_MovingRowUp(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTStockTakingGrid.MovingRowUp

        ' Moving is mirrored in the list only when no rows are hidden. The row handles are turned
        ' into list indexes, which differ from them when the grid is sorted.
        If MTStockTakingTableView.Grid.VisibleRowCount = MTStockTakingsList.Count Then
            ' GetRow gives Nothing for a handle without a row, in which case the list is left
            ' unchanged.
            Dim row As MTStockTaking.MTStockTakingSpecificationRow = MTStockTakingGrid.Grid.GetRow(e.rowHandle)
            If row IsNot Nothing Then
                Dim listIndex As Integer = MTStockTakingGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                ' Both indexes are read before the removal. When moving up the target lies before
                ' the source, so removing the source does not shift it.
                Dim targetIndex As Integer = MTStockTakingGrid.Grid.GetListIndexByRowHandle(e.rowHandle - 1)
                MTStockTakingsList.RemoveAt(listIndex)
                MTStockTakingsList.Insert(targetIndex, row)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirrors a downward move in the list. Example: [A, B, C] with A moved down gives listIndex 0
    ''' and targetIndex 1; removal leaves [B, C], and inserting at 1 gives [B, A, C].
    ''' </summary>
    Private Sub MTStockTakingGrid_MovingRowDown(sender As Object, e As DocumentGridMovingRowUpOrDownEventArgs) Handles MTStockTakingGrid.MovingRowDown
        If MTStockTakingTableView.Grid.VisibleRowCount = MTStockTakingsList.Count Then
            Dim row As MTStockTaking.MTStockTakingSpecificationRow = MTStockTakingGrid.Grid.GetRow(e.rowHandle)
            If row IsNot Nothing Then
                Dim listIndex As Integer = MTStockTakingGrid.Grid.GetListIndexByRowHandle(e.rowHandle)
                Dim targetIndex As Integer = MTStockTakingGrid.Grid.GetListIndexByRowHandle(e.rowHandle + 1)
                MTStockTakingsList.RemoveAt(listIndex)
                MTStockTakingsList.Insert(targetIndex, row)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Recalculates a row when its material code or actual quantity is edited. The edited row's
    ''' list index is found by mapping each index to a grid row handle until it matches.
    ''' </summary>
    Private Sub MTStockTakingTableView_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles MTStockTakingTableView.CellValueChanged
        If e.Column Is MTCodeCol Then
            Try
                If (e.Value IsNot Nothing) Then
                    Dim MTCode As String
                    Dim NewMaterial As Material

                    MTCode = e.Value.ToString()

                    For I As Integer = MTStockTakingsList.Count - 1 To 0 Step -1
                        If (MTStockTakingGrid.Grid.GetRowHandleByListIndex(I) = e.RowHandle) Then

                            ' A code already used by another row is cleared from the edited row.
                            ' The ASException is caught below and shown, so each material appears
                            ' at most once.
                            For Each Specification In MTStockTakingsList
                                If (MTStockTakingsList(I) IsNot Specification) AndAlso (MTCode = Specification.MTCode) Then
                                    MTStockTakingsList(I).MTCode = ""
                                    Throw New ASException(String.Format(BusinessObjects.Resources.Resources.ValidateMtINcome, MTCode))
                                End If
                            Next

                            ' Details are reloaded when a code is entered where none was before
                            ' or an existing code is replaced by a different one. The same code
                            ' entered again leaves the other columns as they are.
                            If (e.OldValue Is Nothing) OrElse (e.OldValue.ToString() <> e.Value.ToString()) Then
                                ' Availability here is read for storage and date only, without the
                                ' group filter, so a hand-added material may lie outside the
                                ' chosen group.
                                NewMaterial = New Material(Main.BOS, MTCode, False)
                                MTStockTakingsList(I).MTID = NewMaterial.MTID
                                With New MTAvailabilityDataProvider(Main.BOS)
                                    .AsOfDate = DC_Date.EditValue.Value
                                    .MTID = NewMaterial.MTID
                                    .Storage = DD_Storage.Code
                                    .ShowByDifferentParties = False
                                    Dim Res = .Execute
                                    MTStockTakingsList(I).MTName = NewMaterial.Caption
                                    MTStockTakingsList(I).UnitBrief = NewMaterial.UnitBrief
                                    MTStockTakingsList(I).UnitFraction = NewMaterial.UnitFraction
                                    ' A material in stock starts with actual equal to accounted
                                    ' (variance 0); one without stock starts with all quantities
                                    ' and sums at zero.
                                    If Res.Count > 0 Then
                                        MTStockTakingsList(I).AccQuantity = Res(0).Quantity
                                        MTStockTakingsList(I).ActualQuantity = Res(0).Quantity
                                        MTStockTakingsList(I).VarianceQuantity = 0
                                        MTStockTakingsList(I).AccSumma = Res(0).CostSumma
                                        MTStockTakingsList(I).ActualSumma = Res(0).CostSumma
                                    Else
                                        MTStockTakingsList(I).AccQuantity = 0
                                        MTStockTakingsList(I).ActualQuantity = 0
                                        MTStockTakingsList(I).VarianceQuantity = 0
                                        MTStockTakingsList(I).AccSumma = 0
                                        MTStockTakingsList(I).ActualSumma = 0
                                    End If
                                    ' Marking the row as hand-added keeps the refresh from zeroing
                                    ' or removing it when its material has no availability.
                                    MTStockTakingsList(I).UserAdd = True
                                    ' Redraws the row with the values set in code.
                                    MTStockTakingGrid.Grid.RefreshRow(e.RowHandle)
                                End With
                            End If
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                Settings.ErrorHandler(ex)
            End Try
        ElseIf e.Column Is ActualQuantityCol Then
            For I As Integer = MTStockTakingsList.Count - 1 To 0 Step -1
                If (MTStockTakingGrid.Grid.GetRowHandleByListIndex(I) = e.RowHandle) Then
                    With MTStockTakingsList(I)
                        ' ActualSumma is the accounted unit cost times the counted quantity,
                        ' rounded to 2 places, and 0 when there is no accounted quantity to price
                        ' from. Example: 100 / 4 × 3 = 75.00. Unlike AddNewRow, the unit cost is
                        ' not rounded to 4 places first.
                        If .ActualQuantity = 0 Then
                            .ActualSumma = 0
                        ElseIf .AccQuantity <> 0 Then
                            .ActualSumma = ((.AccSumma / .AccQuantity) * .ActualQuantity).RoundAs(2)
                        Else
                            .ActualSumma = 0
                        End If
                        .VarianceQuantity = .ActualQuantity - .AccQuantity
                        MTStockTakingGrid.Grid.RefreshRow(e.RowHandle)
                    End With

                    Exit For
                End If
            Next

        End If
    End Sub

#Region "Print"

    Protected Overrides Sub onPrintPreview(template As Core.Directories.PrintTemplate, mode As PrintMode)
        ' Prints the current Doc with the chosen template and mode.
        PrintPreview(Doc, template, mode)
    End Sub

    Protected Overrides Function AllowPrint() As Boolean
        ' Printing is allowed, including for a document that has not been saved.
        Return True
    End Function

    Protected Overrides Function AllowPrintOnNew() As Boolean
        Return True
    End Function

    Protected Overrides Function PrintTemplates() As System.Collections.Generic.List(Of Core.Directories.PrintTemplate)
        ' Templates come from the "D" template cache, filtered to the stock-taking document type.
        Return BOS.Cache.Templates("D").GetDocumentPrintTemplates(DocumentType.MTStockTakingDoc)
    End Function

    Protected Overrides Function DefaultPrintTemplate() As Core.Directories.PrintTemplate
        Return BOS.Cache.Templates("D").GetDocumentDefaultPrintTemplate(DocumentType.MTStockTakingDoc)
    End Function

#End Region

#Region "Create new doc & Jump to"

    ''' <summary>
    ''' Adds the action buttons. Create-based-on appears only when the user may operate on or view
    ''' stock-taking, income or expense in the materials subsystem. Jump-to is always instantiated,
    ''' so code elsewhere can set IsEnabled, but it is linked into the ribbon only when the
    ''' all-documents journal is accessible.
    ''' </summary>
    Private Sub AddItemsToRibbon()
        AddRibbonPageGroupActions()
        If BOS.CSBase().AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTStockTaking) _
        OrElse BOS.CSBase().AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTIncome) _
        OrElse BOS.CSBase().AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTExpense) Then

            BarButtonCreateBasedOnDoc = New DevExpress.Xpf.Bars.BarButtonItem()
            With BarButtonCreateBasedOnDoc
                .Content = Core.Resources.CreateBasedOnDoc
                ' Ctrl+Shift+Y opens the create-based-on menu.
                .KeyGesture = New Input.KeyGesture(Input.Key.Y, Input.ModifierKeys.Control Or Input.ModifierKeys.Shift)
                .Glyph = Core.UI.Settings.GetImage("doc_based_on_16.png", False)
                .LargeGlyph = Core.UI.Settings.GetImage("doc_based_on_32.png", False)

                BarManager.Items.Add(BarButtonCreateBasedOnDoc)
                RibbonPageGroupActions.ItemLinks.Add(.CreateLink())
                Ribbon.ToolbarItemLinks.Add(.CreateLink())
            End With

        End If

        BarButtonJumpTo = New DevExpress.Xpf.Bars.BarButtonItem()
        If BOS.CSBase().AllowOperationOrView(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AllDocumentsJournal, True) Then
            With BarButtonJumpTo
                .Content = Core.Resources.JumpTo
                .Glyph = Core.UI.Settings.GetImage("doc_JumpTo_16.png", False)
                .LargeGlyph = Core.UI.Settings.GetImage("doc_JumpTo_32.png", False)
                RibbonPageGroupActions.ItemLinks.Add(.CreateLink())
                Ribbon.ToolbarItemLinks.Add(.CreateLink())
            End With
        End If
    End Sub

    Private WithEvents BarButtonCreateBasedOnDoc As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' Offers a menu of documents to create from this one. An unsaved or changed document must
    ''' first be saved; declining or a failed save ends the action.
    ''' </summary>
    Private Sub BarButtonCreateBasedOnDoc_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonCreateBasedOnDoc.ItemClick
        Try
            If Not Doc.StoredInDb OrElse IsChanged Then
                If Core.UI.MessageBox.Show(QuataVik.Core.Resources.ForActionMustSaveDoc, CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes OrElse
                Not SaveDocument(False) Then Exit Sub
            End If

            Dim contextMenu = New Controls.ContextMenu()
            With contextMenu
                .FontFamily = New Media.FontFamily(Core.UI.Settings.GetFontFamily())
                .FontSize = Core.UI.Settings.GetFontSize()
            End With

            ' Only the four material income, invoice, retail invoice and expense types are
            ' offered; each item carries its type in Tag for CreateNewDocuments.
            Dim docTypesList = Main.BOS.Data().GetDocumentTypesDataProviderInnerDir(False, "DOCUMENT", False, False).Execute()
            For Each row In docTypesList
                If CShort(row.fType).Inlist(DocumentType.MTIncomeDoc, DocumentType.MTInvoiceDoc, DocumentType.MTInvoiceRetailDoc, DocumentType.MTExpenseDoc) Then
                    Dim NewMenuItem As Controls.MenuItem = New Controls.MenuItem()
                    With NewMenuItem
                        .Header = row.fComment
                        .Tag = row.fType
                        AddHandler .Click, AddressOf CreateNewDocuments

                    End With
                    contextMenu.Items.Add(NewMenuItem)
                End If
            Next

            contextMenu.ToolTip = Core.Resources.NewDocuments
            contextMenu.PlacementTarget = Me
            contextMenu.Placement = Windows.Controls.Primitives.PlacementMode.Center
            contextMenu.VerticalOffset = 0
            contextMenu.HorizontalOffset = 0
            ' Opens the menu centered over the window.
            contextMenu.IsOpen = True
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the document type from the clicked item's Tag and creates that document with the
    ''' current Doc as its source; other types do nothing.
    ''' </summary>
    Private Sub CreateNewDocuments(sender As Object, e As RoutedEventArgs)
        Try
            Dim DocType As DocumentType = CType(CType(sender, MenuItem).Tag, DocumentType)

            Select Case DocType
                Case BusinessObjects.DocumentType.MTIncomeDoc
                    CreateNewMTIncomeDocCommon(Doc)

                    Exit Sub

                Case BusinessObjects.DocumentType.MTInvoiceDoc
                    CreateNewMTInvoiceDocCommon(Doc)

                    Exit Sub


                Case BusinessObjects.DocumentType.MTInvoiceRetailDoc
                    CreateNewMTInvoiceRetailDocCommon(Doc, True)

                    Exit Sub

                Case BusinessObjects.DocumentType.MTExpenseDoc
                    CreateNewMTExpenseDocCommon(Doc)

                    Exit Sub


            End Select
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private WithEvents BarButtonJumpTo As DevExpress.Xpf.Bars.BarButtonItem

    Private Sub BarButtonJumpTo_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonJumpTo.ItemClick
        ' Opens the all-documents journal on this document, filtered to its date as both range
        ' bounds.
        JumpToDocInJournal(Doc.ISN, DocumentType.MTStockTakingDoc, Doc.DocDate, Doc.DocDate, "ALLDOCUMENT")
    End Sub

#End Region

#Region "View & Editing"

    ''' <summary>
    ''' Copies the controls back into Doc before it is stored. An empty date becomes Nothing.
    ''' </summary>
    Protected Overrides Sub FillDocument(sr As Core.StoreRequest)
        With Doc
            .DocNum = BE_DocNum.Text
            If DC_Date.EditValue IsNot Nothing Then
                .DocDate = DC_Date.EditValue
            Else
                .DocDate = Nothing
            End If
            .Storage = DD_Storage.Code
            .MTGroup = DD_Group.Code

            .Comment = CB_Comment.Text
            ' MTList is rebuilt in list order, so rows moved in the grid are saved in their new
            ' order.
            .MTList.Clear()
            For Each Specification In MTStockTakingsList
                .MTList.Add(Specification)
            Next

            .CommissionHeadName = DDC_CommissionHeadName.Text
            .CommissionHeadPosition = DDC_CommissionHeadPosition.Text
            .CommissionMember1Name = DDC_CommissionMember1Name.Text
            .CommissionMember1Position = DDC_CommissionMember1Position.Text
            .CommissionMember2Name = DDC_CommissionMember2Name.Text
            .CommissionMember2Position = DDC_CommissionMember2Position.Text
        End With

    End Sub

    Protected Overrides Sub AfterStore(sr As Core.StoreRequest, isNewDocument As Boolean)
        With Doc
            ' The counter advances only when the saved number equals it after trimming. A number
            ' typed by hand leaves the counter unchanged.
            If BOS.Params().MTInventoryNum.Trim() = .DocNum.Trim() Then
                BOS.Params().MTInventoryNum = Core.StringExtension.NextDocNum(.DocNum, CommonConst.gLenDocNum)
            End If

            WriteDocItemInHistory(Doc)

            'Typical last command
            Dim view = Settings.HostingEnvironment.FindDataViewPanel(dvpID)
            If view IsNot Nothing Then view.Update(.ISN, True)
        End With
        ' The document is now stored, so jumping to it in the journal becomes possible.
        BarButtonJumpTo.IsEnabled = True
    End Sub

#End Region

#Region " ControlByName"

    ''' <summary>
    ''' Maps the names "Date" and "MTList" to their controls; any other name gives Nothing.
    ''' </summary>
    Protected Overrides Function ControlByName(ByVal name As String) As Controls.Control
        Select Case name
            Case "Date"
                Return DC_Date

            Case "MTList"
                Return MTStockTakingGrid


        End Select

        Return Nothing
    End Function

#End Region

End Class

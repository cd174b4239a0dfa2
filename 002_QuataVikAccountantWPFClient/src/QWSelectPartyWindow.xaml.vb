' A dialog for choosing which stock parties of one material, held by a department and employee on
' a date, are expensed, and how much is taken from each. The constructor builds read-only header
' fields and a parties grid. The caller must set QWExpDocSelectedPartiesList before calling load,
' which fills the grid from that list or from BOS.CS().GetQWParties. Save or auto-select rewrites
' the entries tagged with RowID in that shared list, and the caller reads the results back through
' the public properties. Window size and state are kept in the current user's registry between
' openings.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports Microsoft.Win32
Imports BOResources = QuataVik.Accountant.BusinessObjects.Resources.Resources
Imports CoreResources = QuataVik.Core.Resources

Public Class QWSelectPartyWindow
    Inherits DevExpress.Xpf.Core.DXWindow

    Private FADep As String
    Private EmplCode As String
    Private [Date] As Date
    Private MTCode As String
    Private ExpMethod As String
    Private QntUnit As String
    Private RowID As Integer
    ''' <summary>
    ''' Mode 1 loads the available parties and allows editing; Mode 2 is a read-only view; any other
    ''' value goes to the saved-rows branch of load.
    ''' </summary>
    Private Mode As Short

    Private DDFADep As DropDownControl
    Private DDEmpl As DropDownControl
    Private WithEvents DDMT As DropDownControl
    Private TEQntUnit As TextEditExt
    Private WithEvents PartiesGrid As DocumentGridControl
    Private QuantityCol As DocumentGridColumn
    Private WithEvents PartiesTableView As DevExpress.Xpf.Grid.TableView

    ''' <summary>
    ''' Starts as the requested quantity passed to the constructor and is replaced by the grid's
    ''' ExpQty total after Save or auto-select.
    ''' </summary>
    Private mTotalExpQty As Decimal
    Private mTotalExpSumm As Decimal
    ''' <summary>
    ''' Parties available for the current material; in Mode 1 it is the grid source, so grid edits
    ''' change these rows in place.
    ''' </summary>
    Private QWCodeSelectedPartiesList As List(Of MTEngine.PartyRow)
    ''' <summary>
    ''' Shared with the caller and holds rows for every document grid row, each tagged by GridRow;
    ''' this window only touches rows whose GridRow equals RowID.
    ''' </summary>
    Private mQWExpDocSelectedPartiesList As List(Of MTEngine.PartyRow)
    Private mPartyMethod As String
    ''' <summary>
    ''' The search keys below are fields because the List.Find predicates take only the row being
    ''' tested.
    ''' </summary>
    Private mPartyBase As Guid
    Private mPartyRow As Integer
    Private mGridRow As Integer
    Private mSyntAcc As String

    Private Const RegistryKey As String = "QWSelectPartyWindow"
    Private Const DefaultWidth As Double = 870
    Private Const DefaultHeight As Double = 560

    Public Sub New(ByVal FADep As String, ByVal EmplCode As String,
                ByVal [Date] As Date, ByVal MaterialCode As String,
                ByVal ExpMethod As String,
                ByVal QntUnit As String,
                ByVal Qty As Decimal, ByVal RowID As Integer,
                ByVal Mode As Short)
        InitializeComponent()

        LayoutControl.ScrollBars = DevExpress.Xpf.Core.ScrollBars.Auto

        Title = CoreResources.ExpSpecification & " [" & [Date].FormatDDMMYY & "]"
        Dim ImgSource As ImageSource = TryCast(New ImageSourceConverter().ConvertFromString(SettingsHelper.AppIconPath), ImageSource)
        Icon = ImgSource

        OkButton.Content = CoreResources.Ok
        CancelButton.Content = CoreResources.Cancel
        AutoSelectButton.Content = CoreResources.AutoSelect

        Me.FADep = FADep
        Me.EmplCode = EmplCode
        Me.Date = [Date]
        Me.MTCode = MaterialCode
        Me.ExpMethod = ExpMethod
        Me.QntUnit = QntUnit
        Me.mTotalExpQty = Qty
        Me.RowID = RowID
        Me.Mode = Mode

        DDFADep = New DropDownControl
        ' AddLayoutItem appends to LayoutControl, so the fields appear in the order they are
        ' created here.
        Dim lci = AddLayoutItem(BOResources.FADepartmentOut)
        CommonEventHandlers.AddIsRequiredBinding(DDFADep, lci)

        With DDFADep
            .AllowAdditionButtons = False
            .DataView = New Directories.FADepartmentsListDataView(True)
            .Owner = Me
            .Width = .RecommendedWidth
        End With
        DDFADep.IsRequired = True
        DDFADep.IsReadOnly = True
        lci.Content = DDFADep

        DDEmpl = New DropDownControl
        lci = AddLayoutItem(BOResources.FAEmployeeOut)
        CommonEventHandlers.AddIsRequiredBinding(DDEmpl, lci)

        With DDEmpl
            .AllowAdditionButtons = False
            .DataView = New Directories.EmployeesDataView(True, "", True)
            .Owner = Me
            .Width = .RecommendedWidth
        End With
        DDEmpl.IsRequired = True
        DDEmpl.IsReadOnly = True
        lci.Content = DDEmpl

        DDMT = New DropDownControl
        lci = AddLayoutItem(CoreResources.Code)
        CommonEventHandlers.AddIsRequiredBinding(DDMT, lci)

        With DDMT
            .AllowAdditionButtons = False
            .CodeWidth = 12
            ' In Mode 1 the material list comes from availability for this date, department and
            ' employee; otherwise it comes from the general materials directory.
            If Mode = 1 Then
                .DataView = New Reports.QWAvailabilityListDataView([Date], FADep, EmplCode)
            Else
                .DataView = New Directories.MaterialsDataView(False, True, False)
            End If

            .Owner = Me
            .Width = .RecommendedWidth
        End With
        DDMT.IsRequired = True
        DDMT.IsReadOnly = True
        lci.Content = DDMT

        ' MTCode already holds MaterialCode, so if setting DDMT.Code raises EditValueChanged, the
        ' handler sees no change and does not reload the parties.
        DDFADep.Code = FADep
        DDEmpl.Code = EmplCode
        DDMT.Code = MaterialCode

        lci = AddLayoutItem(BOResources.QntUnit)
        TEQntUnit = New TextEditExt
        CommonEventHandlers.AddIsRequiredBinding(TEQntUnit, lci)
        TEQntUnit.IsRequired = True
        TEQntUnit.IsReadOnly = True
        TEQntUnit.MaxLength = 6
        TEQntUnit.MinWidth = 5
        TEQntUnit.Text = QntUnit
        TEQntUnit.Width = SizeCalculator.WidthForString(6)
        lci.Content = TEQntUnit

        PartiesGrid = New DocumentGridControl
        PartiesGrid.Owner = Me
        LayoutControl.Children.Add(PartiesGrid)
        PartiesGrid.AllowAdd = False
        PartiesGrid.AllowDelete = False
        PartiesGrid.AllowDublicate = False
        PartiesGrid.ShowButtons = False

        ' Columns bind to PartyRow properties by name, and only ExpQty may be edited; Validate and
        ' Save read TotalSummaries(0) of the ExpQty column.
        PartiesGrid.AddDateColumn("IncomeDate", BOResources.ExploitationDateShort, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        PartiesGrid.AddNumberColumn("Cost", CoreResources.MtCurCost, 18, 4, False, False, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        PartiesGrid.AddNumberColumn("Qty", CoreResources.Availability, 14, 4, False, True, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        QuantityCol = PartiesGrid.AddNumberColumn("ExpQty", CoreResources.Quantity, 14, 4, False, True, True, False)
        ' For expense methods 3 and 4 the quantities are shown only, and the OK and auto-select
        ' buttons are hidden below.
        If ExpMethod = "3" OrElse ExpMethod = "4" Then

            QuantityCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        End If
        PartiesGrid.AddStringColumn("Comment", BOResources.ExploitDoc, 50, True).AllowEditing = DevExpress.Utils.DefaultBoolean.False

        PartiesTableView = PartiesGrid.View

        PartiesGrid.HorizontalAlignment = HorizontalAlignment.Stretch
        PartiesGrid.VerticalAlignment = VerticalAlignment.Stretch

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)

        If ExpMethod = "3" OrElse ExpMethod = "4" Then
            OkButton.Visibility = Visibility.Collapsed
            AutoSelectButton.Visibility = Visibility.Collapsed
        End If

        ' Mode 2 shows the saved selection read-only and hides the availability column.
        If Mode = 2 Then
            DDMT.IsReadOnly = True
            PartiesGrid.IsReadOnly = True
            PartiesGrid.Grid.Columns("Qty").Visible = False
            OkButton.Visibility = Visibility.Collapsed
            AutoSelectButton.Visibility = Visibility.Collapsed
        End If

        ' Method 5 hides the date and comment columns and relabels Cost as the current price.
        If ExpMethod = "5" Then
            PartiesGrid.Grid.Columns("IncomeDate").Visible = False
            PartiesGrid.Grid.Columns("Comment").Visible = False
            PartiesGrid.Grid.Columns("Cost").Header = BOResources.Currentprice
        End If

        SetFonts(Me)

        AddHandler PartiesGrid.ControlEnterPressed, AddressOf OnGridControlEnterPressed

    End Sub

    ''' <summary>
    ''' Fills the grid and must run after QWExpDocSelectedPartiesList is set. In Mode 1, earlier
    ''' choices for this row are restored if any exist; otherwise the requested quantity is spread
    ''' over the parties.
    ''' </summary>
    Public Sub load()
        Dim FoundRows As List(Of MTEngine.PartyRow)
        Dim QntPartyRow As MTEngine.PartyRow
        Dim QWResExpQty As Decimal

        If Mode = 1 Then
            QWResExpQty = mTotalExpQty
            QWCodeSelectedPartiesList = BOS.CS().GetQWParties(FADep, EmplCode, MTCode, ExpMethod, [Date])
            mGridRow = RowID
            ' Earlier choices for this document row, matched on GridRow = RowID.
            FoundRows = mQWExpDocSelectedPartiesList.FindAll(AddressOf FindGridRowInList)
            If FoundRows.Count > 0 Then
                ' Each saved row is matched to a current party by Base and Row, and also by
                ' SyntAcc for method 5. Its ExpQty is capped at the party's current Qty, so a
                ' saved 7 against 5 available restores 5. Saved rows with no match are dropped.
                For Each QWSelectedPartyRow In FoundRows
                    mPartyBase = QWSelectedPartyRow.Base
                    mPartyRow = QWSelectedPartyRow.Row
                    mSyntAcc = QWSelectedPartyRow.SyntAcc

                    If ExpMethod = "5" Then
                        QntPartyRow = QWCodeSelectedPartiesList.Find(AddressOf FindRowInListBySyntAcc)
                    Else
                        QntPartyRow = QWCodeSelectedPartiesList.Find(AddressOf FindRowInList)
                    End If

                    If Not QntPartyRow Is Nothing Then
                        If QntPartyRow.Qty >= QWSelectedPartyRow.ExpQty Then
                            QntPartyRow.ExpQty = QWSelectedPartyRow.ExpQty
                        Else
                            QntPartyRow.ExpQty = QntPartyRow.Qty
                        End If
                    End If

                Next
            Else
                Dim QtyFromParties As Decimal = 0
                For Each row In QWCodeSelectedPartiesList
                    QtyFromParties += row.Qty
                Next
                ' Fills parties in list order. For example, requesting 10 from parties with Qty 4,
                ' 0 and 8 gives 4, leaves the second untouched, and gives 6. Once the request is
                ' used up, later parties with stock get ExpQty 0.
                For Each row In QWCodeSelectedPartiesList
                    If row.Qty > 0 Then
                        If QWResExpQty >= row.Qty Then
                            row.ExpQty = row.Qty
                            QWResExpQty -= row.Qty
                        Else
                            row.ExpQty = QWResExpQty
                            QWResExpQty = 0
                        End If
                    End If
                Next
            End If
            PartiesGrid.ItemsSource = QWCodeSelectedPartiesList
        Else
            ' Outside Mode 1 the grid shows only the saved rows for this RowID. If the shared list
            ' is empty, no source is set.
            mGridRow = RowID
            If mQWExpDocSelectedPartiesList.Count > 0 Then
                FoundRows = mQWExpDocSelectedPartiesList.FindAll(AddressOf FindGridRowInList)
                If Not FoundRows Is Nothing Then
                    PartiesGrid.ItemsSource = FoundRows
                End If
            End If
        End If

        ' WPF applies this only when the window is first shown, so load has to run before
        ' ShowDialog.
        WindowStartupLocation = WindowStartupLocation.CenterOwner

    End Sub

    ''' <summary>
    ''' Returns through the function name: a labelled item already added to LayoutControl,
    ''' left-aligned, with its Content still unset.
    ''' </summary>
    Private Function AddLayoutItem(ByVal Caption As String) As LayoutItemWithRequired
        AddLayoutItem = New LayoutItemWithRequired
        AddLayoutItem.Label = Caption
        LayoutControl.Children.Add(AddLayoutItem)
        AddLayoutItem.HorizontalAlignment = HorizontalAlignment.Left
    End Function

    ''' <summary>
    ''' Finds the list row whose grid handle matches the edited row, walking from the end. A value
    ''' above the available Qty or below zero is replaced by the full Qty, not the old value: with
    ''' Qty 5, typing 8 or -1 gives 5. The row is then refreshed so the grid shows the correction.
    ''' </summary>
    Private Sub PartiesTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles PartiesTableView.CellValueChanged
        If e.Column Is QuantityCol Then
            For i As Integer = QWCodeSelectedPartiesList.Count - 1 To 0 Step -1
                Dim rowhandle As Integer = PartiesGrid.Grid.GetRowHandleByListIndex(i)
                If rowhandle = e.RowHandle Then
                    If CDec(e.Value) > QWCodeSelectedPartiesList(i).Qty OrElse CDec(e.Value) < 0 Then
                        QWCodeSelectedPartiesList(i).ExpQty = QWCodeSelectedPartiesList(i).Qty
                    End If
                    PartiesGrid.Grid.RefreshRow(rowhandle)
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub PartiesGrid_EscapePressed(sender As Object, e As EventArgs) Handles PartiesGrid.EscapePressed
        DialogResult = False
    End Sub

    ''' <summary>
    ''' When a different material code is picked and validates, the unit and parties are reloaded
    ''' using that material's own expense method. If the material isn't in the cache, the previous
    ''' list is bound again. Updating MTCode stops repeat events for the same code from reloading.
    ''' </summary>
    Private Sub DDMT_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DDMT.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DDMT.Code) AndAlso DDMT.Code <> MTCode Then
            If DDMT.DoValidate Then
                Dim MT As BusinessObjects.Directories.MaterialsCacheRow
                MT = BOS.Cache.Materials.GetMaterialByCode(DDMT.Code, True)
                If Not MT Is Nothing Then
                    TEQntUnit.Text = MT.UnitBrief
                    QWCodeSelectedPartiesList = BOS.CS().GetQWParties(FADep, EmplCode, DDMT.Code, MT.ExpenseMethod, [Date])
                End If
                PartiesGrid.ItemsSource = QWCodeSelectedPartiesList
                MTCode = DDMT.Code
            End If
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Save()
    End Sub

    ''' <summary>
    ''' A zero ExpQty total is reported through ErrorHandler and the dialog stays open. Otherwise
    ''' this row's entries in the shared list are replaced by copies of every party row, including
    ''' those with ExpQty 0.
    ''' </summary>
    Protected Sub Save()
        Try
            If Not Validate() Then
                Throw New ASException(String.Format(CoreResources.FieldValueGraterZero, CoreResources.Quantity))
            End If

        Catch ex As Exception
            ErrorHandler(ex)
            Exit Sub
        End Try

        mQWExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)

        Dim NewRow As MTEngine.PartyRow
        For Each PartyRow In QWCodeSelectedPartiesList
            NewRow = New MTEngine.PartyRow
            NewRow.GridRow = RowID
            NewRow.Base = PartyRow.Base
            NewRow.Row = PartyRow.Row
            NewRow.Qty = PartyRow.Qty
            NewRow.ExpQty = PartyRow.ExpQty
            NewRow.Comment = PartyRow.Comment
            NewRow.Cost = PartyRow.Cost
            ' Taking the whole party uses its stored Summa; a partial take uses Cost × ExpQty
            ' rounded to 2 places, e.g. Cost 2.5 and ExpQty 3 of 4 gives 7.50.
            NewRow.ExpSumma = If(PartyRow.ExpQty = PartyRow.Qty, PartyRow.Summa, (PartyRow.Cost * PartyRow.ExpQty).RoundAs(2))
            NewRow.IncomeDate = PartyRow.IncomeDate
            If PartyRow.ExpQty > 0 Then
                ' Adds to the current mTotalExpSumm, which is zero unless the caller set
                ' TotalExpSumm beforehand.
                mTotalExpSumm += NewRow.ExpSumma
            End If
            mQWExpDocSelectedPartiesList.Add(NewRow)

        Next

        ' Method 5 replaces the accumulated total with average cost × quantity taken. For example,
        ' Summa 100 over Qty 40 with ExpQty 10 gives 25.00.
        If ExpMethod = "5" Then
            mTotalExpSumm = (QWCodeSelectedPartiesList.Sum(Function(row) row.Summa) / QWCodeSelectedPartiesList.Sum(Function(row) row.Qty) * QWCodeSelectedPartiesList.Sum(Function(row) row.ExpQty)).RoundAs(2)
        End If
        mTotalExpQty = CDec(PartiesGrid.Grid.Columns("ExpQty").TotalSummaries(0).Value)
        mPartyMethod = CoreResources.PartySelected
        DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks only that the grid's ExpQty total is not exactly zero.
    ''' </summary>
    Protected Function Validate() As Boolean
        If CDec(PartiesGrid.Grid.Columns("ExpQty").TotalSummaries(0).Value) = 0 Then
            Validate = False
        Else
            Validate = True
        End If
    End Function

    ''' <summary>
    ''' These predicates compare against the mGridRow, mPartyBase, mPartyRow and mSyntAcc fields,
    ''' which must be set before Find, FindAll or RemoveAll is called.
    ''' </summary>
    Private Function FindGridRowInList(xRow As MTEngine.PartyRow) As Boolean
        Return xRow.GridRow = mGridRow
    End Function

    Private Function FindRowInList(xRow As MTEngine.PartyRow) As Boolean
        Return xRow.Base = mPartyBase AndAlso xRow.Row = mPartyRow
    End Function

    Private Function FindRowInListBySyntAcc(xRow As MTEngine.PartyRow) As Boolean
        Return xRow.Base = mPartyBase AndAlso xRow.Row = mPartyRow AndAlso xRow.SyntAcc = mSyntAcc
    End Function

    ''' <summary>
    ''' Removes this row's saved entries without adding new ones, and marks the result as automatic
    ''' selection so the caller decides the parties. The total is read from the grid.
    ''' </summary>
    Private Sub AutoSelectButton_Click(sender As Object, e As RoutedEventArgs) Handles AutoSelectButton.Click
        mQWExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
        mTotalExpQty = CDec(PartiesGrid.Grid.Columns("ExpQty").TotalSummaries(0).Value)
        mPartyMethod = CoreResources.AutoSelection
        DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes a window opened with ShowDialog, which raises Closing and stores
    ''' the window settings.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
        mPartyMethod = ""
    End Sub


    ''' <summary>
    ''' Read by the caller after the dialog closes to get the chosen totals, the updated shared list
    ''' and the selection method.
    ''' </summary>
    Public Property TotalExpQty As Decimal
        Get
            Return mTotalExpQty
        End Get
        Set(value As Decimal)
            mTotalExpQty = value
        End Set
    End Property

    Public Property TotalExpSumm As Decimal
        Get
            Return mTotalExpSumm
        End Get
        Set(value As Decimal)
            mTotalExpSumm = value
        End Set
    End Property

    Public Property QWExpDocSelectedPartiesList As List(Of MTEngine.PartyRow)
        Get
            Return mQWExpDocSelectedPartiesList
        End Get
        Set(value As List(Of MTEngine.PartyRow))
            mQWExpDocSelectedPartiesList = value
        End Set
    End Property

    Public Property PartyMethod As String
        Get
            Return mPartyMethod
        End Get
        Set(value As String)
            mPartyMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Commits the open cell edit first, so the ExpQty total and the bound rows include the typed
    ''' value before Save reads them.
    ''' </summary>
    Private Sub OnGridControlEnterPressed(ByVal sender As Object, ByVal e As System.EventArgs)
        PartiesTableView.CommitEditing()
        Save()
    End Sub

    ''' <summary>
    ''' Restores the stored size through RestoreWindowSize and maximizes when State is "0"; a
    ''' missing State counts as "1". A missing key or any error falls back to the default size
    ''' scaled by SizeCalculator.
    ''' </summary>
    Protected Sub RestoreSettings()
        Dim ResetSize As Boolean = False

        Try
            Using ApplicationRegistryKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\" & RegistryKey, False)
                If ApplicationRegistryKey Is Nothing Then
                    ResetSize = True
                Else

                    RestoreWindowSize(Me, ApplicationRegistryKey, DefaultWidth, DefaultHeight)

                    If ApplicationRegistryKey.GetValue("State", "1").ToString = "0" Then
                        WindowState = WindowState.Maximized
                    Else
                        WindowState = WindowState.Normal
                    End If

                End If
            End Using


        Catch ex As Exception
            ResetSize = True
        End Try

        If ResetSize Then
            Width = SizeCalculator.Width(DefaultWidth)
            Height = SizeCalculator.Height(DefaultHeight)
        End If
    End Sub

    ''' <summary>
    ''' Size is written only in the Normal state, so a maximized window keeps the last normal size
    ''' on record. A minimized window writes nothing, and errors are ignored.
    ''' </summary>
    Protected Sub StoreSettings()
        Try
            Using ApplicationRegistryKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\" & RegistryKey)
                If Not ApplicationRegistryKey Is Nothing Then
                    If WindowState = Windows.WindowState.Normal Then
                        ApplicationRegistryKey.SetValue("Width", Width.ToString)
                        ApplicationRegistryKey.SetValue("Height", Height.ToString)
                        ApplicationRegistryKey.SetValue("State", "1")
                    ElseIf WindowState = Windows.WindowState.Maximized Then
                        ApplicationRegistryKey.SetValue("State", "0")
                    End If
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub QWSelectPartyWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not e.Cancel Then

            StoreSettings()
        End If
    End Sub

    ''' <summary>
    ''' Settings are restored on Loaded. In Mode 1 with method 1 or 2, the ExpQty editor opens so
    ''' the user can type straight away.
    ''' </summary>
    Private Sub QWSelectPartyWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RestoreSettings()
        If Mode = 1 Then
            If ExpMethod = "1" OrElse ExpMethod = "2" Then
                PartiesTableView.Grid.CurrentColumn = PartiesGrid.Grid.Columns("ExpQty")
                PartiesTableView.ShowEditor()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Commits each change while it is typed, so the value reaches the row and the range check in
    ''' CellValueChanged runs without leaving the cell.
    ''' </summary>
    Private Sub PartiesTableView_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles PartiesTableView.CellValueChanging

        PartiesTableView.CommitEditing()

    End Sub

    ''' <summary>
    ''' Reacts only to Enter with Control as the sole modifier. In Mode 1, methods 3 and 4
    ''' auto-select and the other methods commit and save. In other modes the window closes without
    ''' a DialogResult.
    ''' </summary>
    Private Sub QWSelectPartyWindow_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Input.Key.Enter AndAlso Input.Keyboard.Modifiers = ModifierKeys.Control Then
            If Mode = 1 Then
                If ExpMethod = "3" OrElse ExpMethod = "4" Then
                    AutoSelectButton_Click(sender, e)
                Else
                    OnGridControlEnterPressed(sender, e)
                End If
                e.Handled = True
                Exit Sub
            End If
            e.Handled = True
            Me.Close()
        End If

    End Sub

End Class

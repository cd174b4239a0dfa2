' A dialog where the user splits an expense quantity of one material across stock parties held at
' one storage, and edits how much is taken from each party in a grid. The caller builds it with
' storage, date, material, expense method, requested quantity, document row and mode, assigns
' MTExpDocSelectedPartiesList, and then calls load before showing it. In mode 1 the grid lists
' live parties from GetParties. Any other mode shows only the entries already stored for this
' document row. Save and AutoSelect replace this row's entries in the shared list and set
' TotalExpQty, TotalExpSumm and PartyMethod for the caller. The window size and state are kept in
' the current user's registry.
Imports QuataVik.Core.UI
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Engines.MTEngine
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Operations
Imports System.ComponentModel
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid

Public Class MTSelectPartyWindow
#Region "Declarations"
    ''' <summary>
    ''' The constructor arguments are kept here. Mode 1 means editable selection against live
    ''' availability, mode 2 is a read-only view, and ExpMethod is compared only against the strings
    ''' "1" to "5".
    ''' </summary>
    Dim Storage As String
    Dim [Date] As DateTime
    Dim MTCode As String
    Dim ExpMethod As String
    Dim QntUnit As String
    Dim RowID As Integer
    Dim Mode As Short
    Dim DDStorage As DropDownControl
    Dim WithEvents DDMT As DropDownControl
    Dim TEQntUnit As TextEditExt
    Dim WithEvents PartiesGrid As DocumentGridControl
    Dim QuantityCol As DocumentGridColumn
    Dim WithEvents PartiesTableView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Starts as the requested quantity and is the budget load spreads over parties. After Save or
    ''' AutoSelect it holds the footer total of the ExpQty column.
    ''' </summary>
    Dim mTotalExpQty As Decimal
    ''' <summary>
    ''' Save adds to this value and nothing here resets it, so the result includes whatever the
    ''' caller assigned through TotalExpSumm beforehand.
    ''' </summary>
    Dim mTotalExpSumm As Decimal
    ''' <summary>
    ''' The parties of the current material that feed the grid in mode 1. Save copies every one of
    ''' them, including parties whose ExpQty is zero.
    ''' </summary>
    Dim MTCodeSelectedPartiesList As List(Of PartyRow)
    ''' <summary>
    ''' A list owned by the caller and shared across document rows, where each entry is tagged by
    ''' GridRow. load and Save dereference it, so it must be assigned before load runs.
    ''' </summary>
    Dim mMTExpDocSelectedPartiesList As List(Of PartyRow)
    ''' <summary>
    ''' PartyMethod result: PartySelected after Save, AutoSelection after AutoSelect, and empty
    ''' after Cancel.
    ''' </summary>
    Dim mPartyMethod As String
    ''' <summary>
    ''' mPartyBase, mPartyRow, mSyntAcc and mGridRow are search keys read by the Find predicates
    ''' below, because List.Find passes only the item. They must be set before each Find, FindAll or
    ''' RemoveAll call.
    ''' </summary>
    Dim mPartyBase As Guid
    Dim mPartyRow As Integer
    Dim mGridRow As Integer
    Dim mSyntAcc As String
#End Region
#Region "Window settings"
    ''' <summary>
    ''' Subkey name, appended under SettingsHelper.RegistryKey, where the window size and state are
    ''' stored.
    ''' </summary>
    Private Const RegistryKey As String = "SelectPartyWindow"
    Private Const DefaultWidth As Double = 870
    Private Const DefaultHeight As Double = 560
#End Region
    Public Sub New(Storage As String, [Date] As DateTime, MTcode As String, ExpMethod As String, QntUnit As String, _
                    Qty As Decimal, RowID As Integer, Mode As Short)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LayoutControl.ScrollBars = DevExpress.Xpf.Core.ScrollBars.Auto
        Title = Core.Resources.ExpSpecification & " [" & [Date].FormatDDMMYY() & "]"
        Dim imageSourceConverter = New ImageSourceConverter()
        Dim imageSource = TryCast(imageSourceConverter.ConvertFromString(SettingsHelper.AppIconPath), ImageSource)
        Me.Icon = imageSource
        OkButton.Content = Core.Resources.Ok
        CancelButton.Content = Core.Resources.Cancel
        AutoSelectButton.Content = Core.Resources.AutoSelect

        Me.Storage = Storage
        Me.[Date] = [Date]
        Me.MTCode = MTcode
        Me.ExpMethod = ExpMethod
        Me.QntUnit = QntUnit
        mTotalExpQty = Qty
        Me.RowID = RowID
        Me.Mode = Mode

        ' The storage is shown for information only, because the dropdown is read-only and fixed
        ' to the constructor's storage.
        DDStorage = New DropDownControl()
        Dim Item As LayoutItemWithRequired = AddLayoutItem(Core.Resources.Storage)
        CommonEventHandlers.AddIsRequiredBinding(DDStorage, Item)
        With DDStorage
            .AllowAdditionButtons = False
            .DataView = New QuataVik.Accountant.WPFClient.Directories.StoragesDataView()
            .Owner = Me
            .Code = Storage
            .Width = .RecommendedWidth
            .IsRequired = True
            .IsReadOnly = True
        End With
        Item.Content = DDStorage

        DDMT = New DropDownControl()
        Item = AddLayoutItem(Core.Resources.Code)
        CommonEventHandlers.AddIsRequiredBinding(DDMT, Item)
        With DDMT
            .AllowAdditionButtons = False
            .CodeWidth = 12
            ' In mode 1 the material list comes from availability at this date and storage.
            ' Otherwise it comes from the general materials directory.
            If Mode = 1 Then
                .DataView = New QuataVik.Accountant.WPFClient.Reports.MTAvailabilityListDataView([Date], Storage, "", Nothing)
            Else
                .DataView = New QuataVik.Accountant.WPFClient.Directories.MaterialsDataView(False, True, False)
            End If
            .Owner = Me
            .Code = MTcode
            .Width = .RecommendedWidth
            .IsRequired = True
            .IsReadOnly = True
        End With
        Item.Content = DDMT

        Item = AddLayoutItem(QuataVik.Accountant.BusinessObjects.Resources.Resources.QntUnit)
        TEQntUnit = New TextEditExt()
        CommonEventHandlers.AddIsRequiredBinding(TEQntUnit, Item)
        TEQntUnit.IsRequired = True
        TEQntUnit.IsReadOnly = True
        TEQntUnit.MaxLength = 6
        TEQntUnit.MinWidth = 5
        TEQntUnit.Text = QntUnit
        TEQntUnit.Width = SizeCalculator.WidthForString(6)
        Item.Content = TEQntUnit

        PartiesGrid = New DocumentGridControl()
        PartiesGrid.Owner = Me
        LayoutControl.Children.Add(PartiesGrid)

        PartiesGrid.AllowAdd = False
        PartiesGrid.AllowDelete = False
        PartiesGrid.AllowDublicate = False
        PartiesGrid.ShowButtons = False

        ' Only the ExpQty column stays editable. All other columns display party data.
        PartiesGrid.AddDateColumn("IncomeDate", Core.Resources.IncomeDateShort, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False

        PartiesGrid.AddNumberColumn("Cost", Core.Resources.MtCurCost, 18, 4, False, False, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        PartiesGrid.AddNumberColumn("Qty", Core.Resources.Availability, 14, 4, False, True, True, False).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        QuantityCol = PartiesGrid.AddNumberColumn("ExpQty", Core.Resources.Quantity, 14, 4, False, True, True, False)
        ' Methods "3" and "4" lock the quantity column and hide both OK and Auto select.
        ' Ctrl+Enter in mode 1 then routes to AutoSelectButton_Click instead.
        If ExpMethod = "3" OrElse ExpMethod = "4" Then
            QuantityCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        End If
        PartiesGrid.AddStringColumn("SyntAcc", Core.Resources.Account, 12, True).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        PartiesGrid.AddStringColumn("Comment", Core.Resources.IncomeDoc, 50, True).AllowEditing = DevExpress.Utils.DefaultBoolean.False
        PartiesTableView = PartiesGrid.View
        PartiesGrid.HorizontalAlignment = HorizontalAlignment.Stretch
        PartiesGrid.VerticalAlignment = VerticalAlignment.Stretch

        MinWidth = SizeCalculator.Width(620)
        MinHeight = SizeCalculator.Height(250)
        If ExpMethod = "3" OrElse ExpMethod = "4" Then
            OkButton.Visibility = Windows.Visibility.Collapsed
            AutoSelectButton.Visibility = Windows.Visibility.Collapsed
        End If
        ' Mode 2 shows stored selections without availability. With both buttons hidden,
        ' Ctrl+Enter just closes the window.
        If Mode = 2 Then
            DDMT.IsReadOnly = True
            PartiesGrid.IsReadOnly = True
            PartiesGrid.Grid.Columns("Qty").Visible = False
            OkButton.Visibility = Windows.Visibility.Collapsed
            AutoSelectButton.Visibility = Windows.Visibility.Collapsed
        End If
        ' For method "5" income date and document are hidden, and the cost column is relabelled as
        ' current price.
        If ExpMethod = "5" Then
            PartiesGrid.Grid.Columns("IncomeDate").Visible = False
            PartiesGrid.Grid.Columns("Comment").Visible = False
            PartiesGrid.Grid.Columns("Cost").Header = QuataVik.Accountant.BusinessObjects.Resources.Resources.Currentprice

        End If
        Settings.SetFonts(Me)
        ' Enter in the grid commits the edit and saves, the same as the OK button.
        AddHandler PartiesGrid.ControlEnterPressed, AddressOf OnGridControlEnterPressed
    End Sub
    ''' <summary>
    ''' Must run after construction and after MTExpDocSelectedPartiesList is set, because it sets
    ''' mGridRow, which Save later uses to remove this row's old entries.
    ''' </summary>
    Public Sub load()
        If Mode = 1 Then
            Dim TotalReservedQty As Decimal = mTotalExpQty
            Me.MTCodeSelectedPartiesList = Main.BOS.CS.GetParties(Storage, MTCode, ExpMethod, [Date])

            Me.mGridRow = RowID
            ' If this row already has stored entries, each one is matched to a fresh party by
            ' Base, Row and SyntAcc, and its ExpQty is restored capped at current availability.
            ' For example, a stored 8 against Qty 5 becomes 5. Parties with no match keep the
            ' ExpQty GetParties gave them.
            Dim xMTExpDocSelectedPartiesList As List(Of PartyRow) = mMTExpDocSelectedPartiesList.FindAll(AddressOf FindGridRowInList)
            If xMTExpDocSelectedPartiesList.Count > 0 Then
                For Each ExpDoc As PartyRow In xMTExpDocSelectedPartiesList
                    mPartyBase = ExpDoc.Base
                    mPartyRow = ExpDoc.Row
                    mSyntAcc = ExpDoc.SyntAcc
                    ' The predicate reads mPartyBase, mPartyRow and mSyntAcc, which are assigned
                    ' just above.
                    Dim selectedParty As PartyRow = MTCodeSelectedPartiesList.Find(AddressOf FindRowInListBySyntAcc)
                    If selectedParty IsNot Nothing Then
                        If selectedParty.Qty >= ExpDoc.ExpQty Then
                            selectedParty.ExpQty = ExpDoc.ExpQty
                        Else
                            selectedParty.ExpQty = selectedParty.Qty
                        End If
                    End If
                Next
            Else
                Dim AllQty As Decimal = 0
                For Each party As PartyRow In MTCodeSelectedPartiesList
                    AllQty += party.Qty
                Next
                ' With no stored entries, the requested quantity is filled greedily in list order.
                ' For example, a budget of 7 over parties with Qty 5, 4 and 3 gives ExpQty 5, 2
                ' and 0. Parties with Qty of zero or less are left untouched.
                For Each party As PartyRow In MTCodeSelectedPartiesList
                    If party.Qty > 0 Then
                        If TotalReservedQty >= party.Qty Then
                            party.ExpQty = party.Qty
                            TotalReservedQty -= party.Qty
                        Else
                            party.ExpQty = TotalReservedQty
                            TotalReservedQty = 0
                        End If
                    End If
                Next
            End If

            PartiesGrid.ItemsSource = MTCodeSelectedPartiesList
        Else
            ' Outside mode 1 the grid binds to this row's stored entries. FindAll returns an empty
            ' list rather than Nothing, and if the shared list is empty the grid is given no
            ' source at all.
            mGridRow = RowID
            If mMTExpDocSelectedPartiesList.Count > 0 Then
                Dim ExpDoc As List(Of PartyRow) = mMTExpDocSelectedPartiesList.FindAll(AddressOf FindGridRowInList)
                If ExpDoc IsNot Nothing Then PartiesGrid.ItemsSource = ExpDoc
            End If
        End If
        WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
    End Sub


    ''' <summary>
    ''' Creates a labelled, left-aligned layout item and appends it to LayoutControl, so items
    ''' appear in call order before the grid.
    ''' </summary>
    Private Function AddLayoutItem(Caption As String) As LayoutItemWithRequired
        Dim Item As New LayoutItemWithRequired()
        Item.Label = Caption
        LayoutControl.Children.Add(Item)
        Item.HorizontalAlignment = HorizontalAlignment.Left
        Return Item
    End Function

    ''' <summary>
    ''' Maps the edited row handle back to a list index by scanning. A value above the party's Qty
    ''' or below zero is replaced with the full Qty: for Qty 10, typing 12 or -1 gives 10. The row
    ''' is refreshed so the grid shows the corrected value.
    ''' </summary>
    Private Sub PartiesTableView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles PartiesTableView.CellValueChanged
        If e.Column Is QuantityCol Then
            For i As Integer = MTCodeSelectedPartiesList.Count - 1 To 0 Step -1
                Dim xRowHandle As Integer = PartiesGrid.Grid.GetRowHandleByListIndex(i)
                If xRowHandle = e.RowHandle Then
                    If CDec(e.Value) > MTCodeSelectedPartiesList(i).Qty OrElse CDec(e.Value) < 0 Then
                        MTCodeSelectedPartiesList(i).ExpQty = MTCodeSelectedPartiesList(i).Qty
                    End If
                    PartiesGrid.Grid.RefreshRow(xRowHandle)
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Escape in the grid cancels the dialog without touching the shared list.
    ''' </summary>
    Private Sub PartiesGrid_EscapePressed(sender As Object, e As EventArgs) Handles PartiesGrid.EscapePressed
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Reacts only to a validated code different from the current one. It reloads parties using
    ''' that material's own expense method and unit. MTCode is updated even if the cache lookup
    ''' returns Nothing, in which case the grid rebinds to the previous list.
    ''' </summary>
    Private Sub DDMT_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DDMT.EditValueChanged
        If Not String.IsNullOrWhiteSpace(DDMT.Code) AndAlso DDMT.Code <> MTCode AndAlso DDMT.DoValidate() Then

            Dim x As MaterialsCacheRow = Main.BOS.Cache.Materials.GetMaterialByCode(DDMT.Code, True)
            If x IsNot Nothing Then
                TEQntUnit.Text = x.UnitBrief
                MTCodeSelectedPartiesList = Main.BOS.CS.GetParties(Storage, DDMT.Code, x.ExpenseMethod, [Date])
            End If
            PartiesGrid.ItemsSource = MTCodeSelectedPartiesList
            MTCode = DDMT.Code
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Save()
    End Sub
    ''' <summary>
    ''' A zero ExpQty total shows an error and leaves the window open. Otherwise this row's old
    ''' entries are replaced by copies of every listed party tagged with RowID.
    ''' </summary>
    Protected Sub Save()
        Try
            If Not Validate() Then Throw New ASException(String.Format(Core.Resources.FieldValueGraterZero, Core.Resources.Quantity))
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            Exit Sub
        End Try
        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
        For Each SelectedParty As PartyRow In MTCodeSelectedPartiesList
            Dim mParty As New PartyRow()
            mParty.GridRow = RowID
            mParty.Base = SelectedParty.Base
            mParty.Row = SelectedParty.Row
            mParty.Qty = SelectedParty.Qty
            mParty.ExpQty = SelectedParty.ExpQty
            mParty.SyntAcc = SelectedParty.SyntAcc
            mParty.Comment = SelectedParty.Comment
            mParty.Cost = SelectedParty.Cost
            ' Taking a whole party reuses its stored Summa. A partial take uses Cost × ExpQty
            ' rounded to two places, for example 1.2345 × 3 = 3.7035 → 3.70.
            If SelectedParty.ExpQty = SelectedParty.Qty Then
                mParty.ExpSumma = SelectedParty.Summa
            Else
                mParty.ExpSumma = (SelectedParty.Cost * SelectedParty.ExpQty).RoundAs(2)
            End If
            mParty.IncomeDate = SelectedParty.IncomeDate
            ' Only parties with positive ExpQty count toward the expense sum.
            If SelectedParty.ExpQty > 0 Then
                mTotalExpSumm += mParty.ExpSumma
            End If
            mMTExpDocSelectedPartiesList.Add(mParty)
        Next
        ' The total is read from the grid's first ExpQty footer summary, not summed from the list.
        mTotalExpQty = PartiesGrid.Grid.Columns("ExpQty").TotalSummaries(0).Value
        mPartyMethod = QuataVik.Core.Resources.PartySelected
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Only an exact zero total is rejected, so a negative total would pass.
    ''' </summary>
    Protected Function Validate() As Boolean 'В этой функции осуществляем проверку правильности ввода данных в форму
        If CDec(PartiesGrid.Grid.Columns("ExpQty").TotalSummaries(0).Value) = 0 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Selects the shared-list entries belonging to the current document row, which is mGridRow.
    ''' </summary>
    Private Function FindGridRowInList(ByVal xRow As PartyRow) As Boolean
        Return xRow.GridRow = Me.mGridRow
    End Function
    Private Function FindRowInList(ByVal xRow As PartyRow) As Boolean
        Return xRow.Base = Me.mPartyBase AndAlso xRow.Row = Me.mPartyRow
    End Function
    ''' <summary>
    ''' Identifies a party by source document Base, Row and synthetic account together.
    ''' </summary>
    Private Function FindRowInListBySyntAcc(ByVal xRow As PartyRow) As Boolean
        Return xRow.Base = Me.mPartyBase AndAlso xRow.Row = Me.mPartyRow AndAlso xRow.SyntAcc = mSyntAcc
    End Function
    ''' <summary>
    ''' Drops this row's stored entries without adding new ones, then records the grid total and the
    ''' AutoSelection method for the caller.
    ''' </summary>
    Private Sub AutoSelectButton_Click(sender As Object, e As RoutedEventArgs) Handles AutoSelectButton.Click
        mMTExpDocSelectedPartiesList.RemoveAll(AddressOf FindGridRowInList)
        mTotalExpQty = PartiesGrid.Grid.Columns("ExpQty").TotalSummaries(0).Value
        mPartyMethod = QuataVik.Core.Resources.AutoSelection
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Setting DialogResult closes a modal WPF window, and the empty PartyMethod marks that nothing
    ''' was chosen.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
        mPartyMethod = ""

    End Sub

    ''' <summary>
    ''' Doubles as input, since the constructor's quantity is the budget, and as output, since Save
    ''' and AutoSelect set it to the grid total.
    ''' </summary>
    Public Property TotalExpQty As Decimal
        Get
            Return mTotalExpQty
        End Get

        Set(ByVal value As Decimal)
            mTotalExpQty = value
        End Set
    End Property
    Public Property TotalExpSumm As Decimal
        Get
            Return mTotalExpSumm
        End Get

        Set(ByVal value As Decimal)
            mTotalExpSumm = value
        End Set
    End Property
    ''' <summary>
    ''' Must be assigned before load. Save and AutoSelect modify the assigned list directly, so the
    ''' caller sees changes through its own reference.
    ''' </summary>
    Public Property MTExpDocSelectedPartiesList As List(Of PartyRow)
        Get
            Return mMTExpDocSelectedPartiesList
        End Get

        Set(ByVal value As List(Of PartyRow))
            mMTExpDocSelectedPartiesList = value
        End Set
    End Property
    Public Property PartyMethod As String
        Get
            Return mPartyMethod
        End Get

        Set(ByVal value As String)
            mPartyMethod = value
        End Set
    End Property
    ''' <summary>
    ''' Commits any pending cell edit first, so the typed value reaches the row and the footer total
    ''' before Save validates it.
    ''' </summary>
    Private Sub OnGridControlEnterPressed(sender As Object, e As EventArgs)
        Me.PartiesTableView.CommitEditing()
        Save()
    End Sub
    ''' <summary>
    ''' State "0" means maximized and anything else means normal. A missing key or any exception
    ''' falls back to the default size scaled by SizeCalculator.
    ''' </summary>
    Protected Sub RestoreSettings()
        Dim RestoreFailed As Boolean = False
        Try
            Using OpenedKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey + "\" + RegistryKey, False)
                If OpenedKey Is Nothing Then
                    RestoreFailed = True
                Else
                    Settings.RestoreWindowSize(Me, OpenedKey, DefaultWidth, DefaultHeight)
                    If OpenedKey.GetValue("State", "1").ToString = "0" Then
                        WindowState = Windows.WindowState.Maximized
                    Else
                        WindowState = Windows.WindowState.Normal
                    End If
                End If
            End Using
        Catch ex As Exception
            RestoreFailed = True
        End Try
        If RestoreFailed Then
            Me.Width = SizeCalculator.Width(DefaultWidth)
            Me.Height = SizeCalculator.Height(DefaultHeight)
        End If
    End Sub
    ''' <summary>
    ''' Width and height are written only in the normal state, so maximizing does not overwrite the
    ''' remembered normal size. Registry errors are ignored.
    ''' </summary>
    Protected Sub StoreSettings()
        Try
            Using OpenedKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey + "\" + RegistryKey)
                If OpenedKey IsNot Nothing Then
                    If WindowState = WindowState.Normal Then
                        OpenedKey.SetValue("Width", Me.Width.ToString)
                        OpenedKey.SetValue("Height", Me.Height.ToString)
                        OpenedKey.SetValue("State", "1")
                    ElseIf WindowState = WindowState.Maximized Then
                        OpenedKey.SetValue("State", "0")
                    End If
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Settings are stored only when the close is not cancelled.
    ''' </summary>
    Private Sub MTSelectPartyWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not e.Cancel Then StoreSettings()
    End Sub

    ''' <summary>
    ''' For methods "1" and "2" in mode 1, the editor opens in the quantity column so the user can
    ''' type immediately.
    ''' </summary>
    Private Sub MTSelectPartyWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RestoreSettings()

        If Mode = 1 Then

            If ExpMethod = "1" OrElse ExpMethod = "2" Then
                Me.PartiesTableView.Grid.CurrentColumn = Me.PartiesGrid.Grid.Columns("ExpQty")
                Me.PartiesTableView.ShowEditor()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Committing on every change posts the value to the row at once, so CellValueChanged validates
    ''' it and totals update while typing.
    ''' </summary>
    Private Sub PartiesTableView_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles PartiesTableView.CellValueChanging
        Me.PartiesTableView.CommitEditing()
    End Sub

    ''' <summary>
    ''' Ctrl+Enter acts as the default action. In mode 1 it uses Auto select for methods "3" and "4"
    ''' and Save otherwise. In other modes it only closes, leaving DialogResult unset.
    ''' </summary>
    Private Sub MTSelectPartyWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Return AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            If Mode = 1 Then
                If ExpMethod = "3" OrElse ExpMethod = "4" Then
                    AutoSelectButton_Click(sender, e)
                Else
                    OnGridControlEnterPressed(sender, e)
                End If
                e.Handled = True
            Else
                e.Handled = True
                Me.Close()
            End If
        End If
    End Sub

End Class

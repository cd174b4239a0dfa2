' Hosts the history list: a grid bound to the controller's item list, a toolbar of category
' toggles that filter it, and handlers that open an item on double-click or Enter. The controller
' drives updates through its ItemsChanged event, which reloads the grid and selects its first row.
' Setting Categories builds both the toggles and the icon column binding, so it has to happen
' before filtering or icons work.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input

Public Class HistoryPanel

    Private _Controller As HistoryController
    Private _Categories As Dictionary(Of HistoryItem.ItemCategory, HistoryCategory)

    Public Sub New(Controller As HistoryController)
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        _Controller = Controller
        xGrid.ItemsSource = Controller.ItemsList
        xView.UseLightweightTemplates = DevExpress.Xpf.Grid.UseLightweightTemplates.None
        AddHandler _Controller.ItemsChanged, AddressOf RefreshGrid
        Me.Caption = Core.Resources.History
        With btnClearList
            .ToolTip = Core.Resources.ClearWord
            .Content = .ToolTip
            .Glyph = Settings.GetImage("delete_16.png", False, "")
        End With
        ' BasedOn has to be set before the style is assigned, because WPF seals a style once it is
        ' in use. The change is made on the resource instance itself.
        Dim myStyle As Style = CType(Me.Resources("NewRowStyle"), Style)
        myStyle.BasedOn = DataViewPanel.GetGridThemeRowStyle()
        xView.RowStyle = myStyle
        AddHandler xView.RowDoubleClick, AddressOf RowClick
    End Sub

    Public WriteOnly Property Categories As List(Of HistoryCategory)

        Set(value As List(Of HistoryCategory))
            _Categories = New Dictionary(Of HistoryItem.ItemCategory, HistoryCategory)
            For Each cat As HistoryCategory In value
                Dim check As New DevExpress.Xpf.Bars.BarCheckItem()
                With check
                    .Glyph = Settings.GetImage(cat.Icon, False, "")
                    .Content = cat.Caption
                    ' The Tag's string form becomes the filter value in FilterGrid, so it has to
                    ' match how the Category column renders the ID.
                    .Tag = cat.ID
                End With

                CategoriesToolbar.Items.Add(check)
                ' Dictionary.Add throws ArgumentException if two categories share an ID. Each
                ' assignment of the property starts a fresh dictionary but appends its buttons to
                ' the toolbar.
                _Categories.Add(cat.ID, cat)
                AddHandler check.CheckedChanged, AddressOf FilterGrid
            Next

            With xGrid.Columns("Icon")
                ' The Icon column shows images through a one-way binding in which
                ' HistoryIconToImage turns the item's Icon value into an image. Editing of the
                ' column is turned off.
                Dim bnd As New Binding("Icon")
                bnd.Converter = New HistoryIconToImage()
                bnd.Mode = BindingMode.OneWay
                .Binding = bnd
                .CellTemplate = TryCast(Me.Resources("ColumnToImage"), DataTemplate)
                .UnboundType = DevExpress.Data.UnboundColumnType.Object
                .AllowEditing = DevExpress.Utils.DefaultBoolean.False
            End With
        End Set

    End Property

    Private Sub RefreshGrid()
        xGrid.RefreshData()
        ' After a reload, the first visible row becomes selected rather than the previous
        ' selection. An empty or fully filtered grid leaves the selection as it was.
        If xGrid.VisibleRowCount > 0 Then xGrid.SelectedItem = xGrid.GetRow(xGrid.GetRowHandleByVisibleIndex(0))
    End Sub

    Public Sub ClearList(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        _Controller.Clear()
    End Sub
    ''' <summary>
    ''' Rebuilds the filter from all checked toggles on every change, not only from the sender. With
    ''' toggles tagged 1 and 3 checked, the string becomes [Category] in ('1' ,'3'). With none
    ''' checked it stays empty, which removes the filter and shows every category.
    ''' </summary>
    Private Sub FilterGrid(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim CaTsFilter As String = ""
        Dim Sender1 As DevExpress.Xpf.Bars.BarCheckItem
        For Each item As DevExpress.Xpf.Bars.IBarItem In CategoriesToolbar.Items
            If Not IsNothing(TryCast(item, DevExpress.Xpf.Bars.BarCheckItem)) Then
                Sender1 = CType(item, DevExpress.Xpf.Bars.BarCheckItem)
                If Sender1.IsChecked Then
                    If CaTsFilter = "" Then
                        CaTsFilter = "[Category] in ('" & Sender1.Tag.ToString & "'"
                    Else
                        CaTsFilter &= " ,'" & Sender1.Tag.ToString & "'"
                    End If
                End If
            End If
        Next
        If CaTsFilter <> "" Then CaTsFilter &= ")"
        xGrid.FilterString = CaTsFilter
    End Sub


    Public Sub UpdateItems()
        _Controller.RefreshItems()
        RefreshGrid()
    End Sub
    ''' <summary>
    ''' A left click clears the item's new-item flag and redraws that row so its styling updates.
    ''' Clicks that yield Integer.MinValue as the row handle are ignored.
    ''' </summary>
    Private Sub xView_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles xView.MouseLeftButtonDown
        Dim rowHandle As Integer = xView.GetRowHandleByMouseEventArgs(e)
        If rowHandle <> Integer.MinValue Then
            CType(xGrid.GetRow(rowHandle), HistoryItem).IsNewItem = False
            xGrid.RefreshRow(rowHandle)
        End If
    End Sub

    Private Sub xView_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles xView.PreviewKeyDown
        Try
            ' Only a bare Enter opens the focused item, and marking the event handled keeps the
            ' grid from also acting on the key. Any exception goes to the host's error handler.
            If e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                RowClickOrEnter()
                e.Handled = True
            End If
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
        End Try
    End Sub


    Private Sub RowClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        RowClickOrEnter()
    End Sub
    Private Sub RowClickOrEnter()
        Dim item As HistoryItem = TryCast(xGrid.GetFocusedRow, HistoryItem)
        If Not IsNothing(item) Then
            ' Opening is delegated to the hosting environment's HistoryItemClick, which is invoked
            ' synchronously through its dispatcher with the focused item as the single argument.
            Settings.HostingEnvironment().Dispatcher.Invoke(New Action(Of HistoryItem)(AddressOf Settings.HostingEnvironment().HistoryItemClick), New Object() {item})
        End If

    End Sub

End Class

Public Class HistoryIconToImage
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The value's string form is used as the image name, and a null value yields no image.
        If IsNothing(value) Then
            Return Nothing
        Else
            Return Settings.GetImage(value.ToString, False, "")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The Icon binding is one-way, so conversion back is not used.
        Throw New NotImplementedException
    End Function
End Class

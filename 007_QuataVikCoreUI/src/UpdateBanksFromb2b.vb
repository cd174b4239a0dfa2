' Shows a dialog that imports banks from the b2b service into the local bank list. Invoke builds
' the layout, fetches the external banks, left-joins them by code to the cached local banks and
' fills a grid of rows, all ticked. When the dialog is confirmed, the WindowValidation handler
' goes through the ticked rows. It renames local banks whose caption differs from the external
' name and adds banks that have no local caption. Keyboard shortcuts and a click on the header of
' the tick column change the ticks on all rows at once.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuataVik.b2b
Imports QuataVik.Core.Directories
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl

Public Class UpdateBanksFromb2b
    Inherits DialogWindow

    Private BanksGrid As DocumentGridControl
    Private SelectedCol As DocumentGridColumn
    Private BankCode As DocumentGridColumn
    Private BankInternalCaption As DocumentGridColumn
    Private BankExternalCaption As DocumentGridColumn
    Private WithEvents BanksView As TableView

    ''' <summary>
    ''' Rows shown in the grid; the validation handler reads them back after editing, so each grid
    ''' row maps one-to-one to an entry here.
    ''' </summary>
    Private BankRows As Global.System.ComponentModel.BindingList(Of BankInfoRow)

    ''' <summary>
    ''' Reset to False at the start of each validation pass and set to True only after every ticked
    ''' row has been processed without an exception.
    ''' </summary>
    Public ResultDialog As Boolean = False

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    Public Function Invoke() As Boolean?
        Dim BOS As BusinessObjectsServerBase = Settings.HostingEnvironment.BOS
        ' HelpId is set only for these two system types, so the F1 handler uses whatever HelpId
        ' the base window holds otherwise.
        If SettingsHelper.SystemType = SystemTypes.Accountant OrElse SettingsHelper.SystemType = SystemTypes.BookKeeper Then
            HelpId = "Accounting_Lists_Banks"
        End If
        Caption = Core.Resources.ImportBanksFromB2B
        Dim panelParameters As LayoutGroup = AddHorizontalLayoutGroup()
        Dim ImgAddressBook As New ImageEdit With {.Source = Settings.GetImage("b2b_160x80.png"), .IsEnabled = False, .ShowBorder = False, .Stretch = Media.Stretch.Fill}
        ImgAddressBook.Height = 80.0
        ImgAddressBook.Width = 160.0

        Dim textBox As New Label
        Dim textBlock As New TextBlock With {.Text = Core.Resources.ImportBankInfoFromb2bLongText, .TextWrapping = TextWrapping.Wrap}
        textBox.Content = textBlock
        textBox.BorderThickness = New Thickness With {.Bottom = 0.0, .Left = 0.0, .Right = 0.0, .Top = 0.0}
        textBox.Width = SizeCalculator.Width(500.0)
        textBox.Height = SizeCalculator.Height(80.0)
        AddControl(panelParameters, "Image", "", ImgAddressBook, False, False)
        AddControl(panelParameters, "TextBox", "", textBox)

        Dim panelGrid As LayoutGroup = AddHorizontalLayoutGroup()
        panelGrid.HorizontalAlignment = Windows.HorizontalAlignment.Center
        BanksGrid = AddGridControl(panelGrid, "Banks")
        With BanksGrid
            .Width = SizeCalculator.Width(800.0)
            .Height = SizeCalculator.Height(450.0)
            .AllowAdd = False
            .AllowDelete = False
            .AllowDublicate = False
            .ShowButtons = False
            'Определим Строки
            BankRows = New BindingList(Of BankInfoRow)()

            ' Local banks come from the server cache; the external list is materialized with
            ' ToList inside the Using block so it stays usable after the b2b client is disposed.
            Dim Banks As ReadOnlyCollection(Of BanksRow) = BOS.CacheBase().Banks().GetList()
            Dim ExtBanks As List(Of Bank)
            Using b2bClient As QuataVik.b2b.b2bClient = Settings.HostingEnvironment.BOS.CreateB2BClient()
                ExtBanks = b2bClient.GetBanks().ToList()
            End Using
            ' The group join with DefaultIfEmpty is a left outer join: each external bank yields
            ' one row per local bank with the same code, or one row with an empty Caption if none
            ' matches. For example, external codes 001 and 002 with only a local 001 named Alpha
            ' give 001/Alpha and 002/empty, in code order.
            Dim Query = From ExtBank In ExtBanks
                        Group Join Bank In Banks
                        On ExtBank.Code Equals Bank.Code Into Internals = Group
                        From InnerBank In Internals.DefaultIfEmpty()
                        Order By ExtBank.Code
                        Select Code = ExtBank.Code,
                            State = ExtBank.State,
                            Caption = If(InnerBank Is Nothing, String.Empty, InnerBank.Caption),
                            ExternalCaption = ExtBank.Name,
                            SWIFTCode = ExtBank.SWIFTCode
            Dim tmpBankRow As BankInfoRow
            For Each ExtBank In Query
                tmpBankRow = New BankInfoRow
                With tmpBankRow
                    ' Every row starts ticked, so confirming without changes processes the whole
                    ' external list.
                    .Selected = True
                    .BankCode = ExtBank.Code
                    .InternalBankName = ExtBank.Caption
                    .ExternalBankName = ExtBank.ExternalCaption
                    ' Rows whose external State equals 8 get the not-active resource text in front
                    ' of the name, and that prefixed text is what the validation handler compares
                    ' and saves.
                    If ExtBank.State = 8 Then
                        .ExternalBankName = "(" + Core.Resources.NotActive + ") " + .ExternalBankName
                    End If
                    .SWIFTCode = ExtBank.SWIFTCode
                End With
                BankRows.Add(tmpBankRow)
            Next
            .ItemsSource = BankRows
            BanksView = .View
            With BanksView
                .AllowMoveColumnToDropArea = False
                .IsColumnMenuEnabled = False
                .AllowSorting = False
            End With
            ' Only the tick column stays editable; the code and caption columns below are
            ' read-only, and the view itself disallows sorting and column menus.
            SelectedCol = .AddBooleanColumn("Selected", "")
            SelectedCol.Width = 40.0
            SelectedCol.AllowSorting = DevExpress.Utils.DefaultBoolean.True
            BankCode = .AddStringColumn("BankCode", Core.Resources.Code, CommonConstants.LenBank, True)
            BankCode.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            BankInternalCaption = .AddStringColumn("InternalBankName", Core.Resources.InternalBankCaption, 50, True)
            BankInternalCaption.AllowEditing = DevExpress.Utils.DefaultBoolean.False
            BankExternalCaption = .AddStringColumn("ExternalBankName", Core.Resources.ExternalBankCaption, 50, True)
            BankExternalCaption.AllowEditing = DevExpress.Utils.DefaultBoolean.False
        End With
        Return ShowDialog()
    End Function

    Private Sub DatabaseWindow_WindowValidation(Window As DialogWindow, args As DialogWindowValidationArgs) Handles Me.WindowValidation
        Try
            Dim BOS As BusinessObjectsServerBase = Settings.HostingEnvironment.BOS
            ResultDialog = False
            Mouse.OverrideCursor = Cursors.Wait
            ' Commits any checkbox edit still in progress so its value reaches
            ' BankInfoRow.Selected before the loop reads it.
            BanksGrid.View.CommitEditing()
            Dim BanksDataProviderBase As New BanksDataProviderBase(Settings.HostingEnvironment.BOS)
            For Each b2bBankRow As BankInfoRow In BankRows
                If b2bBankRow.Selected Then
                    ' A non-blank internal name means the join found a local bank, so this branch
                    ' edits it. A blank name goes to the add branch, which re-checks the cache so
                    ' a local bank with an empty caption is not added twice.
                    If Not String.IsNullOrWhiteSpace(b2bBankRow.InternalBankName) Then
                        Dim BankRow As BanksRow = BOS.CacheBase.Banks.GetBankByCode(b2bBankRow.BankCode, True)
                        ' The bank is updated only when the trimmed names differ. Its IBAN code
                        ' and TS are taken from the cached row, so only the name and SWIFT code
                        ' change.
                        If Not BankRow Is Nothing AndAlso b2bBankRow.ExternalBankName.Trim() <> b2bBankRow.InternalBankName.Trim() Then
                            ' Each bank gets its own transaction, so banks committed earlier in
                            ' the loop stay saved if a later row throws.
                            Settings.HostingEnvironment.BOS.BeginTrans()
                            BanksDataProviderBase.Edit(b2bBankRow.BankCode, b2bBankRow.ExternalBankName, BankRow.IBANCODE, b2bBankRow.SWIFTCode, BankRow.TS)
                            Settings.HostingEnvironment.BOS.CommitTrans()
                        End If
                    Else
                        Dim BankRow As BanksRow = BOS.CacheBase.Banks.GetBankByCode(b2bBankRow.BankCode, True)
                        If BankRow Is Nothing Then
                            Settings.HostingEnvironment.BOS.BeginTrans()
                            ' New banks are added with an empty IBAN code; only the code, external
                            ' name and SWIFT code come from b2b.
                            BanksDataProviderBase.Add(b2bBankRow.BankCode, b2bBankRow.ExternalBankName, "", b2bBankRow.SWIFTCode)
                            Settings.HostingEnvironment.BOS.CommitTrans()
                        End If
                    End If
                End If
            Next
            Mouse.OverrideCursor = Nothing
            ResultDialog = True
        Catch ex As Exception
            Settings.ErrorHandler(ex)
            ' Marks validation as failed after the error is reported, and ResultDialog stays
            ' False.
            args.isValid = False
            ResultDialog = False
        End Try
    End Sub

    ''' <summary>
    ''' Commits the checkbox as soon as it changes and redraws that row, so Selected on the
    ''' BankInfoRow is current without the user leaving the cell.
    ''' </summary>
    Private Sub BanksView_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles BanksView.CellValueChanging
        BanksGrid.View.CommitEditing()
        BanksGrid.Grid.RefreshRow(e.RowHandle)
    End Sub

    Private Sub BanksView_PreviewKeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles BanksView.PreviewKeyDown
        Try
            ' Shortcuts: * inverts all ticks, + on either keyboard ticks all, - on either keyboard
            ' clears all, and F1 without modifiers opens help for HelpId. Setting Handled stops
            ' the grid from also processing the key.
            If e.Key = Input.Key.Multiply Then
                InvertSelection()
                e.Handled = True
            ElseIf e.Key = Input.Key.OemPlus OrElse e.Key = Input.Key.Add Then
                SelectOrDeselectAll(True)
                e.Handled = True
            ElseIf e.Key = Input.Key.OemMinus OrElse e.Key = Input.Key.Subtract Then
                SelectOrDeselectAll(False)
                e.Handled = True
            ElseIf Keyboard.Modifiers = Input.ModifierKeys.None AndAlso e.Key = Input.Key.F1 Then
                Settings.HostingEnvironment.ShowHelp(Me.HelpId)
                e.Handled = True
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BanksView_ColumnHeaderClick(sender As Object, e As ColumnHeaderClickEventArgs) Handles BanksView.ColumnHeaderClick
        ' A header click on the tick column inverts the ticks when at least one row is visible,
        ' and Handled stops the default header action.
        If e.Column Is SelectedCol AndAlso BanksGrid.Grid.VisibleRowCount <> 0 Then
            InvertSelection()
            e.Handled = True
        End If
    End Sub

    Private Sub InvertSelection()
        ' Does nothing if editing of the tick column has been switched off.
        If SelectedCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False Then
            Return
        End If
        Dim tmpSample As BankInfoRow
        For index As Integer = 0 To BankRows.Count - 1
            tmpSample = BankRows(index)
            tmpSample.Selected = Not tmpSample.Selected
        Next
        ' BankInfoRow raises no change notifications, so the grid is refreshed explicitly after
        ' the source rows are changed directly.
        BanksView.CommitEditing()
        BanksGrid.Grid.RefreshData()
    End Sub

    Private Sub SelectOrDeselectAll(ByVal IsSelect As Boolean)
        If SelectedCol.AllowEditing = DevExpress.Utils.DefaultBoolean.False Then
            Return
        End If
        ' Sets the same value on every row regardless of its current state, unlike
        ' InvertSelection, which flips each one.
        For index As Integer = 0 To BankRows.Count - 1
            BankRows.Item(index).Selected = IsSelect
        Next
        BanksView.CommitEditing()
        BanksGrid.Grid.RefreshData()
    End Sub

    ''' <summary>
    ''' Plain data holder behind each grid row. The names come from the join and the Resources
    ''' prefix, and Selected is bound to the tick column.
    ''' </summary>
    Private Class BankInfoRow

        Public Property Selected As Boolean = False
        Public Property BankCode As String = ""
        Public Property InternalBankName As String = ""
        Public Property ExternalBankName As String = ""
        Public Property SWIFTCode As String = ""

    End Class
End Class

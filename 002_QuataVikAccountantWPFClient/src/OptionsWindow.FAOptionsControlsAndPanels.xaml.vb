' Builds the options window's fixed-asset page and supplies shared factory helpers that wrap text,
' drop-down, date, check, radio, spin and currency editors in labelled layout items. Each page
' panel fills itself lazily from its IsVisibleChanged handler when it is shown; errors from these
' handlers go to Settings.ErrorHandler. Grids created for pages are registered in LoadedGrids so
' that Ctrl+Enter can commit pending cell edits before Save runs. The window also handles keyboard
' shortcuts, the print-template lookup dialog, linking or unlinking the Dropbox account, and
' picking the local backup folder.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.WPFClient.Directories
Imports DaisyConnector
Imports QuataVik.Core.UI.Directories
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.ChartOfAccounts
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports CoreResources = QuataVik.Core.Resources

Partial Public Class OptionsWindow
    Inherits DevExpress.Xpf.Core.DXWindow


    ''' <summary>
    ''' Builds the fixed-asset page: a next inventory number box and a grid of accounting parameters
    ''' with an account drop-down per row. The bFAParamsLoaded flag makes the build happen once per
    ''' window, although the visibility handler calls this on every show. HelpID is still set on
    ''' each call, so F1 always opens this page's topic.
    ''' </summary>
    Public Sub FillFAOptions()
        HelpID = "Options_FixedAssets"

        If Not bFAParamsLoaded Then

            ' FA_Accs is kept in a field as well as bound to the grid, so edits made in the grid
            ' stay reachable through that list after this method returns.
            FA_Accs = InitFAAccList()

            Dim grCatOptions As DevExpress.Xpf.LayoutControl.LayoutGroup = CreateGroup(Orientation.Vertical, "", DevExpress.Xpf.LayoutControl.LayoutGroupView.Group, HorizontalAlignment.Left)

            ' Следующий инвентарный номер
            Dim SpinNextInvNum As New DevExpress.Xpf.Editors.TextEdit
            SpinNextInvNum.Text = BOS.Params.NextInvNum
            SpinNextInvNum.Name = "NextInvNum"
            Dim NextInvNumItem As New LayoutItemWithRequired
            NextInvNumItem.Label = BusinessObjects.Resources.Resources.FANextInvNum
            NextInvNumItem.Content = SpinNextInvNum
            grCatOptions.Children.Add(NextInvNumItem)

            ' Справочник параметров
            Dim DG As New UI.DocumentGridControl
            ' Registration lets CommitEditingGrids push a cell that is still being edited into
            ' FA_Accs before saving.
            LoadedGrids.Add(DG)

            ' This is a static DevExpress setting, so it affects every grid control in the
            ' process, not only this one.
            DevExpress.Xpf.Grid.DataControlBase.AllowInfiniteGridSize = True
            DG.ItemsSource = FA_Accs
            DG.ShowButtons = False

            Dim c As New UI.DocumentGridColumn With {
                .Header = BusinessObjects.Resources.Resources.EntPatternEditCParam,
                .FieldName = "ParCaption",
                .AllowEditing = DevExpress.Utils.DefaultBoolean.True,
                .[ReadOnly] = True
            }
            DG.AddStringColumn("ParCaption", BusinessObjects.Resources.Resources.AccName, 255, True)

            ' The account picker is limited to leaf nodes of the chart of accounts, so only
            ' postable accounts can be chosen.
            Dim BalDatav As Directories.ChartOfAccountsListDataView = New Directories.ChartOfAccountsListDataView(True, ChartOfAccountsNodeType.Leaf, ChartOfAccountsPartnerIdentType.All, "", "", False, True)
            DG.AddDropDownColumn("NewValue", QuataVik.Core.Resources.Account, BalDatav, False, False)

            DG.AllowAdd = False
            DG.AllowDelete = False
            DG.AllowDrop = False
            DG.AllowDublicate = False

            ' Columns(0) is the caption column and Columns(1) is the account column, in the order
            ' they were added above. Captions stay read-only. Only an administrator can change the
            ' account; for other users the column is both read-only and non-editable.
            With DG.Grid
                .Columns(0).ReadOnly = True
                .Columns(0).AllowEditing = DevExpress.Utils.DefaultBoolean.True
                .Columns(0).AllowMoving = DevExpress.Utils.DefaultBoolean.False
                .Columns(1).ReadOnly = Not BOS.IsAdmin
                .Columns(1).AllowEditing = If(BOS.IsAdmin, DevExpress.Utils.DefaultBoolean.True, DevExpress.Utils.DefaultBoolean.False)

                .Columns(1).AllowMoving = DevExpress.Utils.DefaultBoolean.False
            End With

            DG.Margin = New Thickness(0, 10, 0, 0)
            grCatOptions.Children.Add(DG)

            FixedAssetsPanel.Children.Add(grCatOptions)
            bFAParamsLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Returns a labelled text box. An empty controlName leaves the editor unnamed. AllowEdit =
    ''' False disables the whole layout item, including the label, instead of making the box
    ''' read-only.
    ''' </summary>
    Public Shared Function AddStringControl(ByVal labelText As String, ByVal paramValue As String, ByVal AllowEdit As Boolean, ByVal controlName As String) As LayoutItemWithRequired
        Dim textControl As New DevExpress.Xpf.Editors.TextEdit()
        textControl.EditValue = paramValue
        If controlName <> "" Then
            textControl.Name = controlName
        End If

        Dim TextItem As New LayoutItemWithRequired()
        TextItem.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        TextItem.Content = textControl
        TextItem.IsEnabled = AllowEdit
        TextItem.Label = labelText

        Return TextItem
    End Function

    ''' <summary>
    ''' Returns a labelled drop-down that gets its values from idv, with paramValue as the selected
    ''' code. IsRequired is set on both the control and the layout item, so the item can show its
    ''' required marker.
    ''' </summary>
    Public Shared Function AddDropDown(ByVal labelText As String, ByVal paramValue As String, ByVal AllowEdit As Boolean,
                                        ByVal controlName As String, ByVal idv As IDataView, ByVal IsRequired As Boolean,
                                       Optional ByVal LabelPosition As DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition = DevExpress.Xpf.LayoutControl.LayoutItemLabelPosition.Left,
                                       Optional ByVal owner As Window = Nothing) As LayoutItemWithRequired
        Dim cc As New UI.DropDownControl

        ' Owner and the read-only flag are set only when an owner window is passed. Without one,
        ' the editor becomes non-editable only because IsEnabled on the item is False.
        If Not IsNothing(owner) Then
            cc.Owner = owner
            cc.IsReadOnly = Not AllowEdit
        End If
        If controlName <> "" Then
            cc.Name = controlName
        End If
        cc.IsRequired = IsRequired
        cc.DataView = idv
        cc.Code = paramValue

        Dim TextItem As New LayoutItemWithRequired()
        TextItem.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        TextItem.IsQuatavikRequired = IsRequired
        TextItem.Content = cc
        TextItem.IsEnabled = AllowEdit
        TextItem.Label = labelText
        TextItem.LabelPosition = LabelPosition

        Return TextItem
    End Function

    ''' <summary>
    ''' The width comes from SizeCalculator for the long or short date format, so every date box
    ''' built through here has the same size for the same format.
    ''' </summary>
    Public Shared Function CreateDateControl(ByVal UseLongDate As Boolean, ByVal IsRequired As Boolean) As DateEditControl
        Dim r As New UI.DateEditControl
        r.UseLongDate = UseLongDate
        r.IsRequired = IsRequired
        r.Width = SizeCalculator.WidthForDate(UseLongDate)
        Return r
    End Function

    ''' <summary>
    ''' Создаёт элемент с DateEditControl
    ''' </summary>
    ''' <param name="labelText">Текст метки</param>
    ''' <param name="paramValue">Значение параметра</param>
    ''' <param name="AllowEdit">Разрешено ли редактирование?</param>
    ''' <param name="controlName">Имя элемента</param>
    Public Shared Function AddDateControl(ByVal labelText As String, ByVal paramValue As Date?, ByVal AllowEdit As Boolean,
                                           ByVal controlName As String, ByVal IsLongDate As Boolean, ByVal isRequired As Boolean) As LayoutItemWithRequired
        Dim dateControl As DateEditControl = CreateDateControl(IsLongDate, isRequired)
        dateControl.EditValue = paramValue
        If controlName <> "" Then
            dateControl.Name = controlName
        End If

        Dim DateItem As New LayoutItemWithRequired With {.IsQuatavikRequired = isRequired}
        DateItem.HorizontalAlignment = HorizontalAlignment.Left
        DateItem.Content = dateControl
        DateItem.IsEnabled = AllowEdit
        DateItem.Label = labelText

        Return DateItem
    End Function

    Public Shared Function AddBoolControl(ByVal labelText As String, ByVal paramValue As Boolean, ByVal AllowEdit As Boolean, ByVal controlName As String) As LayoutItemWithRequired
        Dim boolControl As New DevExpress.Xpf.Editors.CheckEdit
        boolControl.IsChecked = paramValue
        If controlName <> "" Then
            boolControl.Name = controlName
        End If

        Dim BoolItem As New LayoutItemWithRequired()
        BoolItem.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        BoolItem.Content = boolControl
        BoolItem.IsEnabled = AllowEdit
        BoolItem.Label = labelText

        Return BoolItem
    End Function

    ''' <summary>
    ''' Buttons created without a GroupName all share "TheGroup", so checking one unchecks any other
    ''' button in that group. Callers that need independent sets must pass their own name.
    ''' </summary>
    Public Shared Function AddRadioButtonControl(ByVal labelText As String, ByVal paramValue As Boolean,
                                                    ByVal AllowEdit As Boolean, ByVal controlName As String,
                                                    Optional ByVal GroupName As String = "TheGroup") As LayoutItemWithRequired
        Dim rbControl As New RadioButton
        rbControl.IsChecked = paramValue
        If controlName <> "" Then
            rbControl.Name = controlName
        End If
        rbControl.GroupName = GroupName

        Dim rbItem As New LayoutItemWithRequired()
        rbItem.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        rbItem.Content = rbControl
        rbItem.IsEnabled = AllowEdit
        rbItem.Label = labelText

        Return rbItem
    End Function

    ''' <summary>
    ''' Creates an integer-only spin editor. The minimum is always MinValue (1 by default), because
    ''' both branches below assign the same value. A MaxValue of -1 or less leaves the editor's own
    ''' upper limit in place; for example, MaxValue = 30 caps the value at 30.
    ''' </summary>
    Public Shared Function AddSpinControl(ByVal labelText As String, ByVal paramValue As Integer, ByVal AllowEdit As Boolean,
                                          ByVal controlName As String, Optional ByVal MinValue As Integer = 1, Optional ByVal MaxValue As Integer = -1) As LayoutItemWithRequired
        Dim spinControl As New DevExpress.Xpf.Editors.SpinEdit
        spinControl.IsFloatValue = False

        If MinValue <> 1 Then
            spinControl.MinValue = CType(MinValue, Decimal)
        Else
            spinControl.MinValue = CType(1, Decimal)
        End If

        If MaxValue > -1 Then
            spinControl.MaxValue = CType(MaxValue, Decimal)
        End If

        spinControl.EditValue = paramValue
        ' This name is kept only when controlName is empty; otherwise the next lines replace it.
        spinControl.Name = "sp_BackUpInterval"
        If controlName <> "" Then
            spinControl.Name = controlName
        End If
        Dim spinItem As New LayoutItemWithRequired()
        spinItem.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        spinItem.Content = spinControl
        spinItem.IsEnabled = AllowEdit
        spinItem.Label = labelText
        Return spinItem
    End Function

    ''' <summary>
    ''' The input mask and the width both come from len and precision. For example, a larger len
    ''' gives both a longer mask and a wider box, so long amounts fit without scrolling.
    ''' </summary>
    Public Shared Function AddCurrencyControl(ByVal labelText As String, ByVal paramValue As Decimal, ByVal len As Short, ByVal precision As Short,
                                              ByVal AllowNegativeNumbers As Boolean, ByVal AllowEdit As Boolean, ByVal controlName As String, ByVal isRequired As Boolean) As LayoutItemWithRequired
        Dim CurrencyControl As New UI.PopupCalcEditExt()
        CurrencyControl.AllowNegativeNumbers = AllowNegativeNumbers
        CurrencyControl.Mask = GetCurrencyFormat(len, precision)
        CurrencyControl.Precision = precision
        CurrencyControl.IsRequired = isRequired
        CurrencyControl.Value = paramValue
        CurrencyControl.Width = SizeCalculator.WidthForNumber(len)
        If controlName <> "" Then
            CurrencyControl.Name = controlName
        End If

        Dim CurrencyItem As New LayoutItemWithRequired With {.IsQuatavikRequired = isRequired}
        CurrencyItem.HorizontalAlignment = HorizontalAlignment.Left
        CurrencyItem.Content = CurrencyControl
        CurrencyItem.IsEnabled = AllowEdit
        CurrencyItem.Label = labelText

        Return CurrencyItem
    End Function

    ''' <summary>
    ''' The panel caption follows the header text of the selected tree item. This assumes every
    ''' selected item is a TreeViewItem, because the direct cast throws for any other type.
    ''' </summary>
    Private Sub MnuTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles MnuTree.SelectedItemChanged
        Me.PanelOptions.Caption = CType(MnuTree.SelectedItem, System.Windows.Controls.TreeViewItem).Header.ToString
    End Sub

    ''' <summary>
    ''' An empty sHeader leaves the group without a header instead of showing an empty one.
    ''' </summary>
    Public Shared Function CreateGroup(ByVal sOrientation As System.Windows.Controls.Orientation, ByVal sHeader As String, ByVal bView As DevExpress.Xpf.LayoutControl.LayoutGroupView,
                                                Optional ByVal gAlignment As System.Windows.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch) As DevExpress.Xpf.LayoutControl.LayoutGroup
        Dim _OptionsGroup As New DevExpress.Xpf.LayoutControl.LayoutGroup
        _OptionsGroup.Orientation = sOrientation
        _OptionsGroup.HorizontalAlignment = gAlignment
        If sHeader <> "" Then
            _OptionsGroup.Header = sHeader
        End If
        _OptionsGroup.View = bView
        Return _OptionsGroup
    End Function

    Private Sub OptionsWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' AndAlso binds tighter than OrElse, so this reads as (Ctrl+F4) or (Escape with no
        ' modifiers). Either one closes the window.
        If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control OrElse Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.Escape Then
            e.Handled = True
            Me.Close()
        ElseIf e.Key = Key.Enter Then
            If Keyboard.Modifiers = ModifierKeys.Control Then 'ctrl + enter - готово
                ' Pending grid edits are committed first so Save sees them. The key counts as
                ' handled only when Save succeeds, so a failed save leaves Enter to go through
                ' normal processing.
                CommitEditingGrids()
                If Save() Then e.Handled = True
            ElseIf Keyboard.Modifiers = ModifierKeys.None Then 'enter
                Dim OptionsPage As DevExpress.Xpf.LayoutControl.LayoutControl = Nothing
                ' Finds the first visible LayoutControl among the option pages, which is the page
                ' currently shown.
                For Each p In OptionsPanels.Children
                    If Not IsNothing(TryCast(p, DevExpress.Xpf.LayoutControl.LayoutControl)) AndAlso TryCast(p, DevExpress.Xpf.LayoutControl.LayoutControl).Visibility = Visibility.Visible Then
                        OptionsPage = p
                        Exit For
                    End If
                Next
                ' Enter pressed on a tree item moves focus into the page on the right. If no
                ' LayoutControl page is visible, focus goes to PageSetup instead, and the key is
                ' not marked handled in that case.
                If Not IsNothing(TryCast(e.OriginalSource, TreeViewItem)) Then
                    If Not OptionsPage Is Nothing Then
                        OptionsPage.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
                        e.Handled = True
                    Else
                        PageSetup.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
                    End If
                Else
                    ' Enter elsewhere acts like Tab and moves to the next control. The OK and
                    ' Cancel buttons are excluded so that Enter still clicks them.
                    If e.OriginalSource IsNot OkButton AndAlso e.OriginalSource IsNot CancelButton Then
                        TryCast(e.OriginalSource, UIElement).MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                        e.Handled = True
                    End If

                End If
            End If
        ElseIf Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.F1 Then
            HelpProvider.Show(HelpID)
        End If
    End Sub

    ''' <summary>
    ''' Opens a modal browser of templates for the clicked row's ParCode, placed at the click
    ''' position and pre-filtered with the focused cell's text. Only when the user confirms is the
    ''' chosen value written into the row's "NewValue" cell. The row is then refreshed so the grid
    ''' shows the new value.
    ''' </summary>
    Private Sub GridClickDropDown(sender As Object, e As DocumentGridClickDropDownEventArgs)
        Dim tDoc As DocumentGridControl = CType(sender, DocumentGridControl)
        If Not tDoc Is Nothing Then
            Dim CurRow As DocPrintTemplateRow = CType(tDoc.Grid.GetRow(e.rowHandle), DocPrintTemplateRow)
            If Not CurRow Is Nothing Then
                Dim idv As IDataView = New UI.Directories.TemplatesDataView(CurRow.ParCode)
                If Not IsNothing(idv) Then
                    Dim mb As New ModalBrowser(idv, False)
                    mb.LookUpValue = e.value
                    mb.Owner = Me
                    mb.Left = e.Left
                    mb.Top = e.Top
                    mb.Caption = CurRow.ParCaption
                    mb.SearchString = tDoc.Grid.GetFocusedValue.ToString
                    If mb.Show(e.UpClick) Then
                        ' The stored value is the value member of the selected browser row, not
                        ' its display text.
                        e.newValue = idv.ValueMember(mb.SelectedRowIndex)
                        tDoc.View.Grid.SetCellValue(e.rowHandle, "NewValue", e.newValue)
                        tDoc.Grid.RefreshRow(e.rowHandle)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' HelpID is set before the load check, so it is updated on every show. The settings themselves
    ''' are filled only the first time the page becomes visible.
    ''' </summary>
    Private Sub PageSetup_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles PageSetup.IsVisibleChanged
        Try
            HelpID = "Options_PrintingOptions"
            If bPageSetupLoaded Then Exit Sub
            If CBool(e.NewValue) Then
                PageSetup.FillSettings()
                bPageSetupLoaded = True
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub GeneralRekv_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles GeneralRekv.IsVisibleChanged
        Try
            ' This page has no load flag here, so FillGeneralParams runs every time the page
            ' becomes visible.
            If CBool(e.NewValue) Then
                FillGeneralParams()
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub PanelThemes_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles PanelThemes.IsVisibleChanged
        Try
            HelpID = "Options_ThemesAndFonts"
            ' Like PageSetup, the themes panel fills only once. bFontsPanelLoaded stops a second
            ' fill that would run on a later show.
            If bFontsPanelLoaded Then Exit Sub
            If CBool(e.NewValue) Then
                PanelThemes.FillSettings()
                bFontsPanelLoaded = True
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub CompanyRekv_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles CompanyRekv.IsVisibleChanged
        Try
            If CBool(e.NewValue) Then
                FillCompanyParams()
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub PrintTemplates_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles PrintTemplates.IsVisibleChanged
        Try
            ' Called on every show; any guard against repeated filling has to live inside
            ' FillPrintTemplates.
            If CBool(e.NewValue) Then FillPrintTemplates()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub DocNumbers_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles DocNumbers.IsVisibleChanged
        Try
            If CBool(e.NewValue) Then FillDocNumPanel()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub Accounts_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Accounts.IsVisibleChanged
        Try
            If CBool(e.NewValue) Then FillAccounts()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BackUp_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles BackUp.IsVisibleChanged
        Try
            If CBool(e.NewValue) Then
                FillSystemPanel()
            End If
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub FixedAssetsPanel_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles FixedAssetsPanel.IsVisibleChanged
        Try
            ' Safe to call on every show because FillFAOptions checks bFAParamsLoaded itself.
            If CBool(e.NewValue) Then FillFAOptions()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub WagesPanel_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles WagesPanel.IsVisibleChanged
        Try
            If CBool(e.NewValue) Then FillSalaryOptions()
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the active cell editor in every registered grid so that uncommitted values reach their
    ''' data sources.
    ''' </summary>
    Private Sub CommitEditingGrids()
        For Each dg As DocumentGridControl In LoadedGrids
            dg.View.CommitEditing()
        Next
    End Sub

    Private Sub ConnectDisConnectBtn_Click(sender As Object, e As RoutedEventArgs) Handles BtnConnectDisConnect.Click
        Try
            ' A master-database connection is opened only to read or change the stored Dropbox
            ' token. Using closes it on both branches.
            Using conn As SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection
                Dim tm As New TokensManager(conn)
                ' When already connected, token 1 is deleted and the button, flag and user label
                ' are reset to the disconnected state.
                If bConnectedToDropBox Then
                    tm.Delete(1)
                    BtnConnectDisConnect.Content = CoreResources.ConnectToDropbox
                    bConnectedToDropBox = False
                    lblDropboxUser.Text = ""
                Else
                    Dim accs_Token As String = DropBoxBrowserLoginWindow.GetAccessToken(BOS, "YOUR_DROPBOX_APP_KEY")
                    ' A blank token means the login was cancelled or failed, and the window stays
                    ' in the disconnected state. Otherwise the button and flag switch, and
                    ' tm.Token is given slot 1 and the user variable, whose value is then
                    ' formatted into the user label.
                    If Not String.IsNullOrWhiteSpace(accs_Token) Then
                        BtnConnectDisConnect.Content = CoreResources.DisConnectFromDropbox
                        bConnectedToDropBox = True
                        Dim user As String = ""
                        tm.Token(1, user)
                        lblDropboxUser.Text = String.Format(CoreResources.DropboxUser.Trim(), user)
                    End If
                End If
            End Using
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Private Sub BtnBackUpPathBrowse_Click(sender As Object, e As RoutedEventArgs) Handles BtnBackUpPathBrowse.Click
        ' The server's backup directory is computed before the dialog opens. It is used as the
        ' starting folder only when the text box is blank; otherwise the current text is used.
        Dim defBackUpPath As String = BOS.CS.GetBackupDirectory(BOS.SqlServer)
        Try
            Dim FBD As New System.Windows.Forms.FolderBrowserDialog
            With FBD
                If String.IsNullOrWhiteSpace(TE_LocalBackupPath.Text) Then
                    .SelectedPath = defBackUpPath
                Else
                    .SelectedPath = TE_LocalBackupPath.Text
                End If

                .Description = CoreResources.SelectLocalDefaultBackupPath

                .ShowNewFolderButton = True
                ' The text box changes only when the user confirms with OK; cancelling keeps the
                ' previous path.
                If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    TE_LocalBackupPath.Text = FBD.SelectedPath
                End If
            End With
        Catch ex As Exception
            Settings.ErrorHandler(ex)
        End Try
    End Sub

End Class

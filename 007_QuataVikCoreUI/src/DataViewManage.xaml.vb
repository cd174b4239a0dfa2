' A WPF window for copying, editing, deleting, reordering and saving the data view settings of one
' data view. The caller sets idv and dvsList, then calls FillViewNames, which loads a clone of
' each setting into the list. All changes act on those clones until Save. Save deletes the view's
' stored settings, stores the list items with Ids 1 to n in their displayed order, and rebuilds
' dvsList from them. Closing with Escape leaves dvsList and the database untouched.
Imports System.Windows.Controls

Public Class DataViewManage
    Public Property idv As IDataView
    Public Property dvsList As List(Of DataViewSettings)
    ''' <summary>
    ''' A list row that carries its own settings object; its Content shows the caption, and Save
    ''' copies Content back into the caption.
    ''' </summary>
    Private Class LVSetting
        Inherits ListViewItem
        Public dvs As DataViewSettings
    End Class
    Public Sub New()
        InitializeComponent()
        Title = Core.Resources.ManageDataViewSettings
        btCopy.Content = Core.Resources.Copy
        btEdit.Content = Core.Resources.Edit
        btRemove.Content = Core.Resources.Delete
        btMoveDown.Content = Core.Resources.Down
        btMoveUp.Content = Core.Resources.Up
        btSave.Content = Core.Resources.Save
        Icon = Settings.GetImage("options_16.png", False, "")
        Settings.SetFonts(Me)

    End Sub
    Public Sub FillViewNames()
        ViewNames.Items.Clear()
        For Each dvs As DataViewSettings In Me.dvsList
            AddToViewNames(dvs)
        Next
        ' Selecting the first row enables the buttons at once; an empty list stays without a
        ' selection.
        If ViewNames.SelectedItem Is Nothing AndAlso ViewNames.Items.Count > 0 Then ViewNames.SelectedItem = ViewNames.Items(0)
    End Sub
    Private Function AddToViewNames(dvs As DataViewSettings) As LVSetting
        Dim item As LVSetting
        ' Cloning keeps the objects in dvsList unchanged until Save replaces them.
        item = New LVSetting With {.dvs = dvs.Clone, .Content = dvs.Caption}
        ViewNames.Items.Add(item)
        Return item
    End Function
    Private Sub RefreshButonsState()
        Dim items As Integer
        Dim idx As Integer
        items = ViewNames.Items.Count
        ' Copy, Edit and Delete need a selected row; moving is judged by index, so with three rows
        ' and the last one selected, 2 < 2 is false and Down is disabled.
        If items = 0 Then btRemove.IsEnabled = False Else Dim item As LVSetting = ViewNames.SelectedItem : btRemove.IsEnabled = item IsNot Nothing
        btCopy.IsEnabled = btRemove.IsEnabled
        btEdit.IsEnabled = btRemove.IsEnabled
        idx = ViewNames.SelectedIndex
        btMoveUp.IsEnabled = idx > 0
        btMoveDown.IsEnabled = idx < (items - 1)
    End Sub
    Private Sub ViewNames_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ViewNames.SelectionChanged
        RefreshButonsState()
    End Sub
    Private Sub DataViewManage_PreviewKeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles MyClass.PreviewKeyDown
        ' Only a bare Escape closes the window; Shift+Escape and similar keys pass through.
        If e.Key = Windows.Input.Key.Escape AndAlso Windows.Input.Keyboard.Modifiers = 0 Then
            Close()
            e.Handled = True
        End If
    End Sub

    Private Sub btCopy_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btCopy.Click
        If ViewNames.SelectedIndex >= 0 Then
            Dim li As LVSetting = ViewNames.SelectedItem
            Dim dialog As New DialogWindow(Nothing)

            dialog.Owner = Me

            dialog.Title = Core.Resources.DataViewDefinition & Core.Resources.CaptionNew
            ' The name field starts with the selected caption, and LayoutWindowEditValidation must
            ' accept the new name before the dialog returns True.
            CType(dialog.AddStringControl("LayoutCaption", Core.Resources.Name, 50, True, False), DevExpress.Xpf.Editors.BaseEdit).EditValue = CType(li.Content, String)
            dialog.Properties.Add("oldCaption", CType(li.Content, String))
            AddHandler dialog.WindowValidation, AddressOf LayoutWindowEditValidation
            If dialog.ShowDialog Then
                Dim Caption As String = dialog.Value("LayoutCaption").Trim()
                Dim dvs As DataViewSettings
                dvs = li.dvs.Clone()
                ' The Id is provisional, for example 4 when three rows exist; Save renumbers every
                ' row anyway.
                dvs.Id = ViewNames.Items.Count + 1
                dvs.Caption = Caption
                AddToViewNames(dvs)
                ' The new copy is the last row, so it becomes the selection.
                ViewNames.SelectedItem = ViewNames.Items(ViewNames.Items.Count - 1)
                RefreshButonsState()
            End If
            dialog = Nothing

        End If
    End Sub

    Private Sub btEdit_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btEdit.Click
        If ViewNames.SelectedIndex >= 0 Then
            Dim li As LVSetting = ViewNames.SelectedItem
            ' The settings window edits the row's clone in place and checks names through
            ' CaptionDelegate; only on OK is the displayed text refreshed from the edited caption.
            Dim frmConfig As New DataViewSettingsWindow(idv, Me, li.dvs, False) With {.CheckCaption = AddressOf CaptionDelegate}
            If frmConfig.ShowDialog() Then
                li.Content = li.dvs.Caption
            End If
        End If
    End Sub

    Private Sub btRemove_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btRemove.Click
        Dim idx As Integer
        idx = ViewNames.SelectedIndex
        If idx >= 0 Then
            Dim li As LVSetting = ViewNames.SelectedItem
            ViewNames.Items.Remove(li)
            ' The selection keeps its position. With three rows, removing index 2 leaves two rows,
            ' so index 1 is selected. Removing the only row gives -1.
            If ViewNames.Items.Count > idx Then
                ViewNames.SelectedIndex = idx
            Else
                ViewNames.SelectedIndex = ViewNames.Items.Count - 1
            End If
        End If

    End Sub

    Private Sub btMoveUp_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btMoveUp.Click
        Dim idx As Integer = ViewNames.SelectedIndex
        If idx > 0 Then
            Dim li As LVSetting = ViewNames.SelectedItem
            ViewNames.Items.Remove(li)
            ' Remove clears the selection, so it is set again after the row is reinserted one
            ' place higher.
            ViewNames.Items.Insert(idx - 1, li)
            ViewNames.SelectedItem = li
            ViewNames.ScrollIntoView(li)
        End If

    End Sub

    Private Sub btMoveDown_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btMoveDown.Click
        Dim idx As Integer = ViewNames.SelectedIndex
        If idx >= 0 AndAlso idx < ViewNames.Items.Count - 1 Then
            Dim li As LVSetting = ViewNames.SelectedItem
            ViewNames.Items.Remove(li)
            ViewNames.Items.Insert(idx + 1, li)
            ViewNames.SelectedItem = li
            ViewNames.ScrollIntoView(li)
        End If

    End Sub

    Private Sub btSave_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btSave.Click
        Dim i As Int16
        ' Clearing the database first means rows deleted in this window are not left behind when
        ' the remaining ones are stored.
        DataViewSettings.RemoveAllFromDB(Settings.HostingEnvironment.BOS, idv.Name, "")
        dvsList.Clear()
        i = 0
        For Each li As LVSetting In ViewNames.Items
            With (li.dvs)
                i += 1
                .Id = i
                .Caption = li.Content
                .StoreInDB(Settings.HostingEnvironment.BOS())
                dvsList.Add(li.dvs)
            End With
        Next
        ' A True result tells the caller that dvsList and the database now hold the saved list.
        DialogResult = True
        Close()
    End Sub
    Private Sub LayoutWindowEditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        Dim Caption As String
        Dim OldCaption As String
        Caption = dialog.Value("LayoutCaption").Trim
        OldCaption = CType(dialog.Properties("oldCaption"), String).Trim
        ' The trimmed new name is compared against every displayed caption. On the first match the
        ' dialog shows a message and is marked invalid, so it stays open.
        For Each li As LVSetting In ViewNames.Items
            If CType(li.Content, String).Trim = Caption Then
                MessageBox.Show(String.Format(Core.Resources.DataViewNameDuplicate, Caption))
                args.isValid = False
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Exists becomes True if any trimmed displayed caption equals Caption exactly as passed,
    ''' without trimming Caption itself.
    ''' </summary>
    Private Sub CaptionDelegate(Caption As String, ByRef Exists As Boolean)
        Exists = False
        For Each li As LVSetting In ViewNames.Items
            If CType(li.Content, String).Trim = Caption Then
                Exists = True
                Exit For
            End If
        Next

    End Sub

End Class

' Handles window-level events for a generic document window bound to a persistable object. It
' stores settings when the ribbon's minimized state or quick-access toolbar position changes, and
' asks before an edited document is closed. It maps function-key and Ctrl shortcuts to overridable
' handlers and refreshes the print-template list from the cache on demand. The fields
' mRibbonIsMinimized and mRibbonToolbarShowAbove hold the last seen ribbon state, and
' mRestoringSettings pauses that tracking. SetFocus calls FocusingParentTab first, so a control on
' a hidden tab page is made visible before it receives focus.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuataVik.Core
Imports QuataVik.Core.Directories
Imports QuataVik.Core.UI.WPFControls
Imports DevExpress.DXperience.Demos
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking

Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Spreadsheet

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DXRibbonWindow
    Implements IDocumentWindow, INotifyPropertyChanged

#Region " PrintTemplates "


#End Region

#Region " Destroy Button "

#End Region

    ''' <summary>
    ''' Runs on every ribbon resize but stores settings only when the minimized state or toolbar
    ''' position differs from the values cached by the previous call.
    ''' </summary>
    Private Sub Ribbon_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Ribbon.SizeChanged

        ' Resizes caused by restoring settings are ignored, so the restore itself never triggers a
        ' store, and the cached fields are left as they were.
        If mRestoringSettings Then Return

        Dim StoreNeeded As Boolean

        ' A change in minimized state is enough on its own; the toolbar position is only compared
        ' when the minimized state is unchanged.
        If mRibbonIsMinimized <> Ribbon.IsMinimized Then
            StoreNeeded = True
        Else
            ' Example: cached show-above is True and the toolbar is now ShowBelow, so StoreNeeded
            ' becomes True. With cached False, any mode other than ShowBelow counts as a change.
            If mRibbonToolbarShowAbove Then
                StoreNeeded = Ribbon.ToolbarShowMode <> RibbonQuickAccessToolbarShowMode.ShowAbove
            Else
                StoreNeeded = Ribbon.ToolbarShowMode <> RibbonQuickAccessToolbarShowMode.ShowBelow
            End If
        End If
        If StoreNeeded Then StoreSettings()
        ' The cache is refreshed after every handled resize, whether or not anything was stored,
        ' so the next call compares against the current ribbon.
        mRibbonIsMinimized = Ribbon.IsMinimized
        mRibbonToolbarShowAbove = Ribbon.ToolbarShowMode = RibbonQuickAccessToolbarShowMode.ShowAbove

    End Sub

    ''' <summary>
    ''' The close is only intercepted when a BOS exists and its connection check passes. Otherwise
    ''' the window closes without a prompt and without storing settings, and a communication failure
    ''' is logged if a hosting environment is present.
    ''' </summary>
    Private Sub DocumentWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim BOS = Settings.HostingEnvironment()?.BOS()
        If Not IsNothing(BOS) AndAlso BOS.CheckConnectionState() Then
            ' The question is asked only when ForceClose is off, the document has changes and the
            ' per-user parameter requests it.
            If Not ForceClose AndAlso IsChanged AndAlso BOS.CoreParams.QuestWhenCloseWind(BOS.UserId) Then
                ' A minimized window is restored first because it is passed as the owner of the
                ' message box.
                If WindowState = WindowState.Minimized Then
                    WindowState = WindowState.Normal
                End If
                ' Yes is the default button. Answering No cancels the close and keeps the window
                ' open.
                If MessageBox.Show(Core.Resources.QuestionWhenCloseWindow, Caption, MessageBoxButton.YesNo, MessageBoxImage.Question,
                                   MessageBoxResult.Yes, Me) = MessageBoxResult.No Then
                    e.Cancel = True
                End If
            End If
            ' Settings are stored and the operation context is cleared only when the window will
            ' really close.
            If Not e.Cancel Then
                StoreSettings()
                Settings.HostingEnvironment().BOS().CSBase().ClearOperationContext()
            End If
        ElseIf Settings.HostingEnvironment() IsNot Nothing Then
            ' The database name is added to the log entry only when a BOS was obtained.
            Settings.GibraltarLogInformation(Core.Resources.SQLServerCommunicationFail & " DocumentWindow_Closing", $"Database {If(Not IsNothing(BOS), BOS.DatabaseName, "")}", "System.Info")
        End If
    End Sub

    Private Sub DocumentWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        MouseEvents.FlushMouseMessages()

    End Sub

    ''' <summary>
    ''' Handled in the preview phase, so the window sees keys before the focused child control.
    ''' Every recognized combination sets e.Handled so the child does not also act on it. Modifiers
    ''' must match exactly, so Ctrl+Shift+F4 matches no branch.
    ''' </summary>
    Private Sub DocumentWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        Try


            If e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Shift Then
                Settings.HostingEnvironment().ClosePanels()
                e.Handled = True
            ElseIf e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                e.Handled = True
                Me.Close()
            ElseIf e.Key = Key.F4 AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso IsNothing(TryCast(e.Source, PopupCalcEditExt)) Then
                OnF4()
                e.Handled = True
            End If
            If e.Key = Key.F2 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                OnF2()
                e.Handled = True
            ElseIf e.Key = Key.F3 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                OnF3()
                e.Handled = True
            ElseIf e.Key = Key.F6 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                OnF6()
                e.Handled = True
            ElseIf e.Key = Key.F7 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                OnF7()
                e.Handled = True
            ElseIf e.Key = Key.F8 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                OnF8()
                e.Handled = True
            ElseIf e.Key = Key.F9 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                OnF9()
                e.Handled = True
            ElseIf e.Key = Key.F9 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                OnCtrlF9()
                e.Handled = True
            ElseIf e.Key = Key.F9 AndAlso Keyboard.Modifiers = ModifierKeys.Shift Then
                OnShiftF9()
                e.Handled = True
            ElseIf e.Key = Key.F8 AndAlso Keyboard.Modifiers = ModifierKeys.Shift Then

                OnShiftF8()
                e.Handled = True
            ElseIf e.Key = Key.F11 AndAlso Keyboard.Modifiers = ModifierKeys.None Then
                OnF11()
                e.Handled = True
            ElseIf e.Key = Key.F11 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                OnCtrlF11()
                e.Handled = True
            ElseIf e.Key = Key.D1 AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                OnCtrl1()
                e.Handled = True
            ElseIf e.Key = Key.Enter AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
                ' Ctrl+Enter saves and closes only when one of the buttons in mAddedButtons has
                ' keyboard focus. Otherwise the key stays unhandled and reaches the focused
                ' control.
                If Not IsNothing(mAddedButtons) Then
                    For Each Item In mAddedButtons
                        If Item.IsKeyboardFocused Then
                            e.Handled = True
                            SaveAndCloseDocument()
                            Exit For
                        End If
                    Next
                End If
            ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.O Then
                Settings.HostingEnvironment().ShowOptionsWindow(False)
                e.Handled = True
            ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.G Then

                ' Ctrl+G does nothing here except raise the event for subscribers.
                RaiseEvent PreviewKeyDownControlKeyG()
                e.Handled = True
            ElseIf e.Key = Key.F5 AndAlso Keyboard.Modifiers = ModifierKeys.None AndAlso BarButtonPrintPreview.IsVisible AndAlso BarButtonPrintPreview.IsEnabled Then
                BarButtonPrintPreview_ItemClick(Me, Nothing)
                e.Handled = True
            End If
        Catch ex As Exception
            ' An exception from any shortcut handler goes to the hosting environment's error
            ' handler and does not leave the input event.
            Settings.HostingEnvironment().ErrorHandler(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Reloads only when the cache reports a change against the timestamp saved in
    ''' mPrintTemplatesTS. Saving the new timestamp afterwards means later clicks skip the reload
    ''' until the cache changes again.
    ''' </summary>
    Private Sub CurrentTemplateComboEdit_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles CurrentTemplateComboEdit.DefaultButtonClick
        If Settings.HostingEnvironment().BOS().CacheBase().Templates("D").ReloadRequired(mPrintTemplatesTS) Then
            mPrintTemplates.Clear()
            For Each rec In PrintTemplates()
                ' Keeps inner templates plus .docx and .docm files. The extension comparison is
                ' case-sensitive, so ".DOCX" does not match.
                If rec.IsInnerTemplate OrElse rec.FileExtension = ".docx" OrElse rec.FileExtension = ".docm" Then
                    mPrintTemplates.Add(rec)
                    ' The current template is matched by Name and replaced with the freshly loaded
                    ' record, so the selection survives the reload. If no name matches,
                    ' PrintTemplate keeps the old object.
                    If Not IsNothing(PrintTemplate) AndAlso PrintTemplate.Name = rec.Name Then
                        PrintTemplate = rec
                        BarEditCurrentTemplate.EditValue = rec
                    End If
                End If
            Next
            mPrintTemplatesTS = Settings.HostingEnvironment().BOS().CacheBase().Templates("D").TS

        End If
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing. Composite controls get focus on their inner editor, and text is
    ''' selected only when SelectAll is True. CheckEditExt and unlisted control types receive focus
    ''' only.
    ''' </summary>
    Protected Sub SetFocus(FocusableControl As Control, Optional SelectAll As Boolean = True)
        If IsNothing(FocusableControl) Then Exit Sub

        FocusingParentTab(FocusableControl)
        If TypeOf (FocusableControl) Is DropDownControl Then
            Dim ctrl = CType(FocusableControl, DropDownControl)
            ctrl.InnerCodeEdit.Focus()
            If SelectAll Then ctrl.InnerCodeEdit.SelectAll()
        ElseIf TypeOf (FocusableControl) Is DateEditControl Then
            Dim ctrl = CType(FocusableControl, DateEditControl)
            ctrl.InnerControl.Focus()
            If SelectAll Then ctrl.SelectAll()
        ElseIf TypeOf (FocusableControl) Is PopupCalcEditExt Then
            Dim ctrl As PopupCalcEditExt = CType(FocusableControl, PopupCalcEditExt)
            ctrl.Focus()
            If SelectAll Then ctrl.SelectAll()
        ElseIf TypeOf (FocusableControl) Is CheckEditExt Then
            Dim ctrl = CType(FocusableControl, CheckEditExt)
            ctrl.Focus()
        ElseIf TypeOf (FocusableControl) Is MultiSelectDropDownControl Then
            Dim ctrl As MultiSelectDropDownControl = CType(FocusableControl, MultiSelectDropDownControl)
            ctrl.InnerCodeEdit.Focus()
            If SelectAll Then ctrl.InnerCodeEdit.SelectAll()
        ElseIf TypeOf (FocusableControl) Is DropDownCommentControl Then
            Dim ctrl = CType(FocusableControl, DropDownCommentControl)
            ctrl.InnerCodeEdit.Focus()
            If SelectAll Then ctrl.InnerCodeEdit.SelectAll()
        ElseIf TypeOf (FocusableControl) Is ComboBoxEditExt Then
            Dim ctrl As ComboBoxEditExt = CType(FocusableControl, ComboBoxEditExt)
            ctrl.Focus()
            If SelectAll Then ctrl.SelectAll()
        ElseIf TypeOf (FocusableControl) Is ExchangeRateControl Then
            Dim ctrl = CType(FocusableControl, ExchangeRateControl)
            ctrl.InnerRateControl.Focus()
            If SelectAll Then ctrl.InnerRateControl.SelectAll()

        ElseIf TypeOf (FocusableControl) Is ButtonEditExt Then
            Dim ctrl As ButtonEditExt = CType(FocusableControl, ButtonEditExt)
            ctrl.Focus()
            If SelectAll Then ctrl.SelectAll()
        ElseIf TypeOf (FocusableControl) Is TimeEditControl Then
            Dim ctrl As TimeEditControl = CType(FocusableControl, TimeEditControl)
            ctrl.Focus()
            If SelectAll Then ctrl.SelectAll()
        ElseIf TypeOf (FocusableControl) Is MemoEditControl Then
            Dim ctrl As MemoEditControl = CType(FocusableControl, MemoEditControl)
            ctrl.Focus()
            If SelectAll Then ctrl.SelectAll()
        ElseIf TypeOf (FocusableControl) Is TextEditExt Then
            Dim ctrl As TextEditExt = CType(FocusableControl, TextEditExt)
            ctrl.Focus()
            If SelectAll Then ctrl.SelectAll()
        Else
            FocusableControl.Focus()
        End If
    End Sub

    Protected Friend Sub FocusingParentTab(FocusableControl As Control)
        ' Only an invisible control triggers the tab walk. A visible control needs no tab change.
        If Not FocusableControl.IsVisible Then
            Dim Parent = LogicalTreeHelper.GetParent(FocusableControl)
            Dim NewSelectCont As DXTabItem = Nothing
            While Not IsNothing(Parent)
                ' The walk goes up to the root and selects every DXTabItem it meets, so nested
                ' tabs are selected from the innermost to the outermost.
                If TypeOf (Parent) Is DXTabItem Then
                    NewSelectCont = CType(Parent, DXTabItem)
                    CType(NewSelectCont.Owner, DXTabControl).SelectedContainer = NewSelectCont
                End If
                Parent = LogicalTreeHelper.GetParent(Parent)
            End While
            ' After the walk, NewSelectCont holds the outermost DXTabItem found, and that tab is
            ' selected once more.
            If Not IsNothing(NewSelectCont) Then
                CType(NewSelectCont.Owner, DXTabControl).SelectedContainer = NewSelectCont
            End If
        End If
    End Sub


End Class

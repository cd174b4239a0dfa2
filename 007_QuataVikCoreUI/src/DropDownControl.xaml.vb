' Pairs a code editor (CodeEdit) with a comment box and resolves typed codes through an IDataView
' that must be assigned via DataView before any lookup, browse, add, edit or filtered search runs.
' Typed values go through CodeEdit_Validate, which asks idv.Validate for the comment and a
' possibly normalized code. Values picked in the modal browser or returned by add, edit or
' filtered search are written to both boxes with SuppressValidation set, so that lookup is
' skipped. The constructor binds the Code dependency property two-way to CodeEdit.EditValue and
' routes IsRequired, IsReadOnly and IsEnabled changes into IsRequiredChanged for styling.
Imports System.ComponentModel
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Data
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors

Partial Public Class DropDownControl
  Inherits System.Windows.Controls.UserControl
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Raised just before the modal browser is shown, while BrowseEnd is raised after it closes,
  ''' whether or not a row was picked.
  ''' </summary>
  Public Event BrowseBegin(ByVal sender As Object) ' Нужно для ValidatingDropDown
  Public Event BrowseEnd(ByVal sender As Object) ' Нужно для ValidatingDropDown
  ''' <summary>
  ''' Both value events are forwarded from CodeEdit with this control as sender and the original
  ''' event args.
  ''' </summary>
  Public Event EditValueChanged(ByVal sender As [Object], ByVal e As EditValueChangedEventArgs) ' Нужно для FilteredSearch
  Public Event EditValueChanging(ByVal sender As [Object], ByVal e As EditValueChangingEventArgs) ' Нужно для FilteredSearch
  ''' <summary>
  ''' Raised before the modal browser opens; a handler may set Cancel to skip it, and Args.UpClick
  ''' only controls whether the browser's SearchString is seeded, while Show still receives the
  ''' original UpClick argument.
  ''' </summary>
  Public Event ClickDropDown(ByVal sender As [Object], ByVal e As DropDownControlEventArgs)
  ''' <summary>
  ''' For add and edit, a handler that sets Handled supplies Value and Comment itself, and the
  ''' built-in idv.AddNew or idv.Edit is not called.
  ''' </summary>
  Public Event ClickAddDropDown(ByVal sender As [Object], ByVal e As DropDownControlAddEventArgs)
  Public Event ClickEditDropDown(ByVal sender As [Object], ByVal e As DropDownControlAddEventArgs)
  ''' <summary>
  ''' The Code setter raises this with the property name "CodeChanged", not "Code", so listeners
  ''' must match that string.
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged ' Нужно для Asinc от некоторых интерфейсов
  ''' <summary>
  ''' Raised only after idv.Edit succeeds, not when a ClickEditDropDown handler handled the edit.
  ''' </summary>
  Public Event EditAdditionalValueChanged(ByVal sender As [Object])

#Region "Свойства"
  ''' <summary>
  ''' Passed as owner to the modal browser, to the event args and to the idv dialogs.
  ''' </summary>
  Public Property Owner As System.Windows.Window

  Dim idv As IDataView
  ''' <summary>
  ''' Set around every programmatic write of CodeEdit.EditValue, and reset in each Catch so a
  ''' failure cannot leave later validation switched off.
  ''' </summary>
  Dim SuppressValidation As Boolean = False ' Подавляет вызов валидации чтобы избежать рекурсивной валидации в результате
  ''' <summary>
  ''' Last value seen by CodeEdit_Validate; DropDownClick passes it to the browser as LookUpValue.
  ''' </summary>
  Dim PreviousValidationValue As String
  ''' <summary>
  ''' When False, unknown codes pass validation without an error; when ShowComment is also False,
  ''' the lookup is skipped entirely.
  ''' </summary>
  Public Property CheckValue As Boolean = True
  ''' <summary>
  ''' Read by the DataView setter when it creates the extra buttons, so it must be set before
  ''' DataView; it also gates Add, Edit and FilteredSearch.
  ''' </summary>
  Public Property AllowAdditionButtons As Boolean = False

  Private WithEvents ButtonEdit As ButtonInfo
  Private WithEvents ButtonAdd As ButtonInfo
  Private WithEvents ButtonFilteredSearch As ButtonInfo

  Public Shared ReadOnly IsRequiredProperty As DependencyProperty = _
      DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(DropDownControl))
  Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = _
      DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(DropDownControl))
  Public Shared ReadOnly CodeProperty As DependencyProperty = _
      DependencyProperty.Register("Code", GetType(String), GetType(DropDownControl))

  ''' <summary>
  ''' False only while DoValidateWithoutRequired runs, so an empty required field then passes
  ''' validation.
  ''' </summary>
  Dim ConsiderRequired As Boolean

  ''' <summary>
  ''' -1 means the code editor's minimum width comes from idv.ValueMemberLength; it is read only in
  ''' the DataView setter.
  ''' </summary>
  Public CodeWidth As Integer = -1

  Public Property IsRequired As Boolean
      Get
          Return GetValue(IsRequiredProperty)
      End Get
      Set(ByVal Value As Boolean)
          SetValue(IsRequiredProperty, Value)
      End Set
  End Property

  ''' <summary>
  ''' All three notifiers call IsRequiredChanged, so a change to any of these properties restyles
  ''' the editor.
  ''' </summary>
  Private IsReadOnlyChangeNotifier, IsRequiredChangeNotifier, IsEnabledChangeNotifier As PropertyChangeNotifier

  ''' <summary>
  ''' Recomputes the read-only state and colours from the current property values. For example,
  ''' IsRequired True with IsReadOnly False gives RequiredBush as the background, and IsReadOnly
  ''' True on an enabled control gives ReadOnlyBush as the foreground.
  ''' </summary>
  Private Sub IsRequiredChanged(sender As Object, e As EventArgs)
    CodeEdit.IsReadOnly = IsReadOnly
    DropDown.IsEnabled = Not IsReadOnly
    If IsRequired AndAlso Not IsReadOnly Then
      CodeEdit.Background = Settings.RequiredBush
    Else
      ' ResetValue clears the local background so the theme's default shows again.
      DependencyPropertyDescriptor.FromProperty(BackgroundProperty, GetType(PopupBaseEdit)).ResetValue(CodeEdit)
    End If
    If IsReadOnly AndAlso Me.IsEnabled Then
      CodeEdit.Foreground = Settings.ReadOnlyBush
      ' Under the "Office2010Black" theme the comment foreground is left to the theme.
      If DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName <> "Office2010Black" Then
        CommentEdit.Foreground = Settings.ReadOnlyBush
      End If
    Else
      DependencyPropertyDescriptor.FromProperty(ForegroundProperty, GetType(PopupBaseEdit)).ResetValue(CodeEdit)
      If DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName <> "Office2010Black" Then
        CommentEdit.Foreground = System.Windows.SystemColors.WindowTextBrush
      End If
    End If
  End Sub
  ''' <summary>
  ''' Writes made through a binding call SetValue directly and skip this setter; in that case only
  ''' IsRequiredChanged runs, and the extra buttons are not re-enabled or disabled.
  ''' </summary>
  Public Overloads Property IsReadOnly As Boolean
    Get
      Return GetValue(IsReadOnlyProperty)
    End Get
    Set(ByVal Value As Boolean)
      SetValue(IsReadOnlyProperty, Value)
      CodeEdit.IsReadOnly = Value
      DropDown.IsEnabled = Not Value
      If Not ButtonAdd Is Nothing Then
        ' A button is enabled only when the control is editable, a data view exists and the view
        ' reports that action as enabled.
        ButtonAdd.IsEnabled = Not Value AndAlso Not idv Is Nothing AndAlso idv.AddNewEnabled
      End If
      If Not ButtonEdit Is Nothing Then
        ButtonEdit.IsEnabled = Not Value AndAlso Not idv Is Nothing AndAlso idv.EditEnabled
      End If
      If Not ButtonFilteredSearch Is Nothing Then
        ButtonFilteredSearch.IsEnabled = Not Value AndAlso Not idv Is Nothing AndAlso idv.FilteredSearchEnabled
      End If
    End Set
  End Property

  ''' <summary>
  ''' Switches which grid column stretches: with the comment shown, the comment column takes the
  ''' remaining space; with it hidden, the code column does.
  ''' </summary>
  Public Property ShowComment As Boolean
    Get
      Return CommentEdit.Visibility = Visibility.Visible
    End Get
    Set(ByVal value As Boolean)
      If value Then
        CommentEdit.Visibility = Windows.Visibility.Visible
        FirstColumn.Width = GridLength.Auto
        SecondColumn.Width = New GridLength(1, GridUnitType.Star)
      Else
        CommentEdit.Visibility = Windows.Visibility.Collapsed
        FirstColumn.Width = New GridLength(1, GridUnitType.Star)
        SecondColumn.Width = GridLength.Auto
      End If
      RecalcWidth()
    End Set
  End Property

  ''' <summary>
  ''' Clears any stale validation error before storing the new value.
  ''' </summary>
  Public Property Code As String
    Get
      Return GetValue(CodeProperty)
    End Get
    Set(value As String)
      If CodeEdit.HasValidationError Then
        CodeEdit.ClearError()
      End If
      SetValue(CodeProperty, value)
      RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CodeChanged"))
    End Set
  End Property

  Public ReadOnly Property Comment As String
    Get
      Return CommentEdit.Text
    End Get
  End Property

  ''' <summary>
  ''' Adds each supported extra button at most once; reassigning the view reuses a button already in
  ''' CodeEdit.Buttons, found by reference. ContentWidth starts at 20 for the drop-down button and
  ''' adds 20 per extra button. For example, with add and edit supported and ValueMemberLength 10,
  ''' MinWidth becomes WidthForString(10) + 60.
  ''' </summary>
  Public Property DataView As IDataView
    Get
      Return idv
    End Get
    Set(ByVal Value As IDataView)
      idv = Value
      If Not idv Is Nothing Then
        Dim ContentWidth As Double = 20
        Dim bFound As Boolean = False
        If idv.AddNewSupported AndAlso AllowAdditionButtons Then
          ' The search runs only when a button was created earlier, because after the first
          ' assignment the field already points at it.
          If Not ButtonAdd Is Nothing AndAlso CodeEdit.Buttons.Count <> 0 Then
            For Each bi As ButtonInfoBase In CodeEdit.Buttons
              If bi Is ButtonAdd Then
                bFound = True
                Exit For
              End If
            Next
          End If
          If Not bFound Then
            ButtonAdd = New ButtonInfo
            ButtonAdd.GlyphKind = GlyphKind.Plus
            ButtonAdd.ToolTip = QuataVik.Core.Resources.NewAdd & " (Ctrl+N)"
            CodeEdit.Buttons.Add(ButtonAdd)
          End If
          ContentWidth += 20
          ButtonAdd.IsEnabled = Not IsReadOnly AndAlso idv.AddNewEnabled
        End If
        If idv.EditSupported AndAlso AllowAdditionButtons Then
          bFound = False
          If Not ButtonEdit Is Nothing AndAlso CodeEdit.Buttons.Count <> 0 Then
            For Each bi As ButtonInfoBase In CodeEdit.Buttons
              If bi Is ButtonEdit Then
                bFound = True
                Exit For
              End If
            Next
          End If
          If Not bFound Then
            ButtonEdit = New ButtonInfo
            ButtonEdit.GlyphKind = GlyphKind.Edit
            ButtonEdit.ToolTip = If(SettingsHelper.SystemType = SystemTypes.SalesManagement, QuataVik.Core.Resources.Open, QuataVik.Core.Resources.Edit) & " (Ctrl+E)"
            CodeEdit.Buttons.Add(ButtonEdit)
          End If
          ContentWidth += 20
          ButtonEdit.IsEnabled = Not IsReadOnly AndAlso idv.EditEnabled
        End If
        If idv.FilteredSearchSupported AndAlso AllowAdditionButtons Then
          bFound = False
          If Not ButtonFilteredSearch Is Nothing AndAlso CodeEdit.Buttons.Count <> 0 Then
            For Each bi As ButtonInfoBase In CodeEdit.Buttons
              If bi Is ButtonFilteredSearch Then
                bFound = True
                Exit For
              End If
            Next
          End If
          If Not bFound Then
            ButtonFilteredSearch = New ButtonInfo
            ButtonFilteredSearch.GlyphKind = GlyphKind.Search
            CodeEdit.Buttons.Add(ButtonFilteredSearch)
          End If
          ContentWidth += 20
          ButtonFilteredSearch.IsEnabled = Not IsReadOnly AndAlso idv.FilteredSearchEnabled
        End If
        ' Limits typed input to the view's code length.
        CodeEdit.MaxLength = idv.ValueMemberLength
        If CodeWidth <> -1 Then
          CodeEdit.MinWidth = SizeCalculator.WidthForString(CodeWidth) + ContentWidth
        Else
          CodeEdit.MinWidth = SizeCalculator.WidthForString(idv.ValueMemberLength) + ContentWidth
        End If
        RecalcWidth()
      End If
    End Set
  End Property

  ''' <summary>
  ''' With the comment shown, the code editor is fixed at MinWidth; otherwise a NaN width lets it
  ''' stretch across its star column.
  ''' </summary>
  Private Sub RecalcWidth()
    If ShowComment Then
      CodeEdit.Width = CodeEdit.MinWidth
    Else
      CodeEdit.Width = Double.NaN
    End If
  End Sub

  ''' <summary>
  ''' Adds room for 20 characters of comment text to the editor width when the comment is shown.
  ''' </summary>
  Public ReadOnly Property RecommendedWidth As Double
    Get
      Dim TotalWidth As Double
      If ShowComment Then
        TotalWidth = CodeEdit.Width + SizeCalculator.WidthForString(20)
      Else
        TotalWidth = CodeEdit.Width
      End If
      Return TotalWidth
    End Get
  End Property

  ''' <summary>
  ''' Runs CodeEdit's validation, which raises CodeEdit_Validate.
  ''' </summary>
  Public Function DoValidate() As Boolean
    Return CodeEdit.DoValidate()
  End Function
#End Region

#Region "События"
  Private Sub DropDown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DropDown.Click
    DropDownClick()
  End Sub

  Private Sub CodeEdit_EditValueChanged(ByVal sender As [Object], ByVal e As EditValueChangedEventArgs) Handles CodeEdit.EditValueChanged
    RaiseEvent EditValueChanged(Me, e)
  End Sub

  Private Sub CodeEdit_EditValueChanging(ByVal sender As [Object], ByVal e As EditValueChangingEventArgs) Handles CodeEdit.EditValueChanging
    RaiseEvent EditValueChanging(Me, e)
  End Sub

  ''' <summary>
  ''' Enter moves focus to the next control instead of being consumed by the editor.
  ''' </summary>
  Private Sub CodeEdit_KeyDown(sender As Object, e As KeyEventArgs) Handles CodeEdit.KeyDown
    If e.Key = Key.Enter Then
      CType(sender, System.Windows.UIElement).MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
    End If
  End Sub
  ''' <summary>
  ''' PageDown or Ctrl+Down opens the browser, PageUp or Ctrl+Up opens it in up mode seeded with the
  ''' current text, Ctrl+N adds and Ctrl+E edits; marking the key Handled stops the editor from
  ''' processing it as well.
  ''' </summary>
  Private Sub CodeEdit_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles CodeEdit.PreviewKeyDown
    If e.Key = Key.Next OrElse (e.Key = Key.Down AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
      DropDownClick()
      e.Handled = True
    ElseIf e.Key = Key.Prior OrElse (e.Key = Key.Up AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
      DropDownClick(True)
      e.Handled = True
    ElseIf e.Key = Key.N AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
      Add()
      e.Handled = True
    ElseIf e.Key = Key.E AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
      Edit()
      e.Handled = True
    End If
  End Sub
  ''' <summary>
  ''' Keeps the comment box the same height as the code editor.
  ''' </summary>
  Private Sub CodeEdit_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles CodeEdit.SizeChanged
    CommentEdit.Height = e.NewSize.Height
  End Sub

  ''' <summary>
  ''' Three outcomes: an empty value clears both boxes and fails only if the field is required and
  ''' ConsiderRequired is set; a non-empty value with CheckValue and ShowComment both False is
  ''' accepted without a lookup; any other value is looked up through idv.Validate.
  ''' </summary>
  Private Sub CodeEdit_Validate(sender As System.Object, e As ValidationEventArgs) Handles CodeEdit.Validate
    If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" OrElse (CheckValue = False AndAlso ShowComment = False) Then
      CommentEdit.Text = ""
      If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" Then
        PreviousValidationValue = ""
        ' Whitespace-only input is stored back as an empty string.
        CodeEdit.EditValue = ""
        If IsRequired AndAlso ConsiderRequired Then
          e.IsValid = False
          e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
        End If
        Return
      Else
        PreviousValidationValue = e.Value.ToString
        Return
      End If
    End If
    Dim Code As String = e.Value.ToString
    PreviousValidationValue = Code
    ' While suppressed, only PreviousValidationValue is updated, because the caller fills the
    ' comment itself.
    If Not SuppressValidation Then
      Dim Comment As String = ""
      Dim ValidatedCode As String = ""
      If idv.Validate(Code, Comment, ValidatedCode) Then
        CommentEdit.Text = Comment
        ' The editor is rewritten only when the values differ beyond trailing spaces. For example,
        ' "ab  " against a validated "ab" is left alone, while "ab" against "AB" is replaced.
        If ValidatedCode <> Code AndAlso ValidatedCode.TrimEnd <> Code.TrimEnd Then
          CodeEdit.EditValue = ValidatedCode
        End If
      Else
        ' With CheckValue False, an unknown code is accepted and only the comment is cleared.
        If CheckValue Then
          e.IsValid = False
          e.ErrorContent = QuataVik.Core.Resources.ValueDoesNotExistInTheList
          CodeEdit.EditValue = Code
        End If
        CommentEdit.Text = ""
      End If
    End If
  End Sub

  ''' <summary>
  ''' Validates first so PreviousValidationValue matches the current text, then raises ClickDropDown
  ''' and, unless cancelled, shows the modal browser below the editor and writes the picked row's
  ''' value and comment back.
  ''' </summary>
  Private Sub DropDownClick(Optional ByVal UpClick As Boolean = False)
    Dim Top, Left As Double
    Try
      If CodeEdit.IsReadOnly Then Exit Sub
      DoValidate()
      GetCoordinatesForPopup(Top, Left)
      Dim Args As New DropDownControlEventArgs(Me, idv, Owner, Top, Left)
      Args.UpClick = UpClick
      RaiseEvent ClickDropDown(Me, Args)
      If Args.Cancel Then Return
      Dim mBrowse As New QuataVik.Core.UI.ModalBrowser(idv, False)
      mBrowse.Top = Top
      mBrowse.Left = Left
      mBrowse.LookUpValue = PreviousValidationValue
      mBrowse.Owner = Owner
      If Args.UpClick Then
        mBrowse.SearchString = CodeEdit.EditValue.ToString
      End If
      RaiseEvent BrowseBegin(Me)
      ' Show returns True when a row was picked; SelectedRowIndex then indexes idv's value and
      ' comment members.
      If mBrowse.Show(UpClick) Then
        RaiseEvent BrowseEnd(Me)
        SuppressValidation = True
        CommentEdit.Text = idv.CommentMember(mBrowse.SelectedRowIndex)
        CodeEdit.EditValue = idv.ValueMember(mBrowse.SelectedRowIndex)
        CodeEdit.Focus()
        SuppressValidation = False
      Else
        RaiseEvent BrowseEnd(Me)
      End If
    Catch exception As Exception
      ' Errors go to the host's error handler instead of propagating out of the event handler.
      Settings.HostingEnvironment().ErrorHandler(exception)
      SuppressValidation = False
    End Try
  End Sub

  ''' <summary>
  ''' Applies the application fonts once the control is initialized.
  ''' </summary>
  Private Sub DropDownControl_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
    Settings.SetFonts(Me)
  End Sub
#End Region

#Region "Кнопки"
  Private Sub AddClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonAdd.Click
    Add()
  End Sub

  Private Sub EditClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonEdit.Click
    Edit()
  End Sub

  Private Sub FilteredSearchClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonFilteredSearch.Click
    FilteredSearch()
  End Sub

  ''' <summary>
  ''' Requires an editable control, an enabled edit button and a non-empty code that passes
  ''' validation; then either a ClickEditDropDown handler or idv.Edit supplies the new code and
  ''' comment.
  ''' </summary>
  Private Sub Edit()
    Try
      If CodeEdit.IsReadOnly OrElse Not AllowAdditionButtons OrElse ButtonEdit Is Nothing _
          OrElse Not ButtonEdit.IsEnabled OrElse String.IsNullOrWhiteSpace(CodeEdit.EditValue) _
          OrElse Not CodeEdit.DoValidate Then
        Return
      End If
      Dim Code As String = CStr(CodeEdit.EditValue)
      Dim Comment As String = ""
      Dim Top As Double = 0, Left As Double = 0
      GetCoordinatesForPopup(Top, Left)
      Dim Args As New DropDownControlAddEventArgs(Me, idv, Me.Owner, Top, Left)
      RaiseEvent ClickEditDropDown(Me, Args)
      If Args.Handled Then
        SuppressValidation = True
        CommentEdit.Text = Args.Comment
        CodeEdit.EditValue = Args.Value
        SuppressValidation = False
      ElseIf idv.Edit(Code, Comment, Me.Owner, Top, Left) Then
        SuppressValidation = True
        CommentEdit.Text = Comment
        CodeEdit.EditValue = Code
        SuppressValidation = False
        RaiseEvent EditAdditionalValueChanged(Me)
      End If
    Catch exception As Exception
      SuppressValidation = False
      Settings.HostingEnvironment().ErrorHandler(exception)
    End Try
  End Sub

  ''' <summary>
  ''' Unlike Edit, this starts from an empty code and does not require the current value to be valid
  ''' or raise EditAdditionalValueChanged.
  ''' </summary>
  Private Sub Add()
    Try
      If CodeEdit.IsReadOnly OrElse Not AllowAdditionButtons OrElse ButtonAdd Is Nothing _
          OrElse Not ButtonAdd.IsEnabled Then
        Return
      End If
      Dim Code As String = ""
      Dim Comment As String = ""
      Dim Top As Double = 0, Left As Double = 0
      GetCoordinatesForPopup(Top, Left)
      Dim Args As New DropDownControlAddEventArgs(Me, idv, Me.Owner, Top, Left)
      RaiseEvent ClickAddDropDown(Me, Args)
      If Args.Handled Then
        SuppressValidation = True
        CommentEdit.Text = Args.Comment
        CodeEdit.EditValue = Args.Value
        SuppressValidation = False
      ElseIf idv.AddNew(Code, Comment, Me.Owner, Top, Left) Then
        SuppressValidation = True
        CommentEdit.Text = Comment
        CodeEdit.EditValue = Code
        SuppressValidation = False
      End If
    Catch exception As Exception
      SuppressValidation = False
      Settings.HostingEnvironment().ErrorHandler(exception)
    End Try
  End Sub

  ''' <summary>
  ''' Has no event hook, so idv.FilteredSearch alone supplies the code and comment.
  ''' </summary>
  Private Sub FilteredSearch()
    Try
      If CodeEdit.IsReadOnly OrElse Not AllowAdditionButtons OrElse ButtonFilteredSearch Is Nothing OrElse Not ButtonFilteredSearch.IsEnabled Then Return
      Dim Code As String = ""
      Dim Comment As String = ""
      Dim Top As Double = 0, Left As Double = 0
      GetCoordinatesForPopup(Top, Left)
      If idv.FilteredSearch(Code, Comment, Me.Owner, Top, Left) Then
        SuppressValidation = True
        CommentEdit.Text = Comment
        CodeEdit.EditValue = Code
        SuppressValidation = False
      End If
    Catch exception As Exception
      SuppressValidation = False
      Settings.HostingEnvironment().ErrorHandler(exception)
    End Try
  End Sub
#End Region

#Region "Функции"
  ''' <summary>
  ''' Converts the editor's top-left corner from device pixels to device-independent units and moves
  ''' it down by the editor height, so popups open directly under it. For example, at 150% scaling
  ''' the screen point (300,150) becomes (200,100), and with a height of 24 the result is Top 124,
  ''' Left 200. The control must be shown, because FromVisual needs a presentation source.
  ''' </summary>
  Private Sub GetCoordinatesForPopup(ByRef Top As Double, ByRef Left As Double)
    Dim p As Point = CodeEdit.PointToScreen(New Point(0, 0))
    Dim cp As Point = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(p)
    Top = cp.Y + CodeEdit.ActualHeight
    Left = cp.X
  End Sub
#End Region

  ''' <summary>
  ''' The IsReadOnly setter runs here before any data view or buttons exist, so it only sets
  ''' CodeEdit and DropDown; the notifiers are attached last, after the defaults are set.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
    IsRequired = False
    IsReadOnly = False
    CodeEdit.Template = Me.FindResource(New System.Windows.ComponentResourceKey _
                                        (GetType(ButtonEditExt), "ButtonEditExt"))
    Dim CodeBinding As New Binding("Code")
    CodeBinding.Source = Me
    CodeBinding.Mode = BindingMode.TwoWay
    ConsiderRequired = True
    ' Code is updated on every edit of the editor value, not only when focus is lost.
    CodeBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    CodeBinding.NotifyOnValidationError = True
    CodeEdit.SetBinding(BaseEdit.EditValueProperty, CodeBinding)
    IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, DropDownControl.IsRequiredProperty)
    AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf Me.IsRequiredChanged
    IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, DropDownControl.IsReadOnlyProperty)
    AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf Me.IsRequiredChanged
    IsEnabledChangeNotifier = New PropertyChangeNotifier(Me, DropDownControl.IsEnabledProperty)
    AddHandler IsEnabledChangeNotifier.ValueChanged, AddressOf Me.IsRequiredChanged

  End Sub
  ''' <summary>
  ''' The Finally block restores ConsiderRequired even if validation throws.
  ''' </summary>
  Public Function DoValidateWithoutRequired() As Boolean
    Dim b As Boolean = Nothing
    Try
      ConsiderRequired = False
      b = DoValidate()
    Finally
      ConsiderRequired = True
    End Try
    Return b
  End Function

  ''' <summary>
  ''' Exposes the inner editors so callers can adjust them directly.
  ''' </summary>
  Public ReadOnly Property InnerCodeEdit As ButtonEdit
    Get
      Return CodeEdit
    End Get
  End Property
  Public ReadOnly Property InnerCommentEdit As TextEdit
    Get
      Return CommentEdit
    End Get
  End Property
End Class

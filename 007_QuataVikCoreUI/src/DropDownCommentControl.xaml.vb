' A WPF user control that pairs a DevExpress button editor (CodeEdit) with a drop-down button,
' which opens a ModalBrowser over an IDataView and writes the chosen row back as editor text
' and/or KeyValue. IsRequired and IsReadOnly are dependency properties. Notifiers created in the
' constructor send changes to either one to IsRequiredChanged, which recolours the editor and
' keeps its read-only and enabled state in step. The Validate handler records
' PreviousValidationValue, and DropDownClick reads it when the browser opens. DataView must be
' assigned before validation or browsing, because both dereference it.
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation

Partial Public Class DropDownCommentControl

    Private idv As IDataView
    ''' <summary>
    ''' Set to True only while a selected row is written back, and reset on both the normal path and
    ''' the error path.
    ''' </summary>
    Private SuppressValidation As Boolean = False
    Public Event BrowseBegin(ByVal sender As Object)
    Public Event BrowseEnd(ByVal sender As Object)
    Public Event EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs)
    Public Event EditKeyValueChanged(ByVal sender As Object, ByVal KeyValue As Object)
    Public Event BtnClearClicked(ByVal sender As Object, ByVal KeyValue As Object)
    Public Event BtnSearchClicked(ByVal sender As Object, ByVal KeyValue As Object)
    Public Event ClickDropDown(ByVal sender As Object, ByVal e As DropDownControlEventArgs)

    Public Property Owner As Windows.Window

    Public WriteOnly Property ShowClearButton() As Boolean
        Set(ByVal value As Boolean)
            Me.btnClear.Visibility = If(value, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Set
    End Property

    Public WriteOnly Property ShowSearchButton() As Boolean
        Set(ByVal value As Boolean)
            Me.btnSearch.Visibility = If(value, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
        End Set
    End Property

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty = DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(DropDownCommentControl))
    Private IsRequiredChangeNotifier As PropertyChangeNotifier

    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(DropDownCommentControl))
    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier

    Public Property IsReadOnly As Boolean
        Get
            Return DirectCast(GetValue(IsReadOnlyProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(IsReadOnlyProperty, value)
            ' The editor is read-only when the control is read-only or when text editing is off.
            ' IsTextEditable's setter applies the same rule, so the order in which the two are set
            ' does not matter.
            Me.CodeEdit.IsReadOnly = value OrElse Not IsTextEditable
            Me.DropDown.IsEnabled = Not value
            If value Then
                Me.CodeEdit.Foreground = Core.UI.Settings.ReadOnlyBush
            Else
                Me.CodeEdit.Foreground = Windows.SystemColors.WindowTextBrush
            End If

        End Set
    End Property

    Public Property IsRequired As Boolean
        Get
            Return DirectCast(GetValue(IsRequiredProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(IsRequiredProperty, value)
        End Set
    End Property

    Private mIsTextEditable As Boolean = True
    Public Property IsTextEditable() As Boolean
        Get
            Return mIsTextEditable
        End Get
        Set(ByVal value As Boolean)
            Me.CodeEdit.IsReadOnly = Not value OrElse IsReadOnly
            mIsTextEditable = value
        End Set
    End Property


    Private mKeyValue As Object = Nothing
    Public Property KeyValue() As Object
        Get
            Return mKeyValue
        End Get
        Set(ByVal value As Object)
            ' The value must implement IComparable, so Nothing or a non-comparable value throws.
            ' It is stored only when it differs from the current key, but EditKeyValueChanged
            ' fires on every assignment. For example, setting 5 while the key is already 5 keeps
            ' the key and still raises the event with 5.
            Dim i As IComparable = TryCast(value, IComparable)
            If i Is Nothing Then Throw New System.NotImplementedException
            If i.CompareTo(mKeyValue) <> 0 Then
                mKeyValue = value
            End If
            RaiseEvent EditKeyValueChanged(Me, mKeyValue)
        End Set
    End Property


    Public Property Text() As String
        Get
            Return Me.CodeEdit.Text
        End Get
        Set(ByVal Value As String)
            ' A stale validation error is cleared before the text is replaced, so it does not
            ' linger on the new value.
            If Me.CodeEdit.HasValidationError = True Then
                Me.CodeEdit.ClearError()
            End If
            Me.CodeEdit.Text = Value
        End Set
    End Property


    Public Property DataView() As IDataView
        Get
            Return idv
        End Get
        Set(ByVal value As IDataView)
            idv = value
        End Set
    End Property

    Public Property MaxLength As Short
        Get
            Return Me.CodeEdit.MaxLength
        End Get
        Set(ByVal Value As Short)
            Me.CodeEdit.MaxLength = Value
        End Set
    End Property

    Public Function DoValidate() As Boolean
        Return Me.CodeEdit.DoValidate
    End Function

    Private Sub DropDown_Click(sender As Object, e As Windows.RoutedEventArgs) Handles DropDown.Click
        DropDownClick()
    End Sub


    Private Sub CodeEdit_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles CodeEdit.EditValueChanged
        RaiseEvent EditValueChanged(Me, e)
    End Sub

    Private Sub CodeEdit_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles CodeEdit.KeyDown
        If e.Key = Windows.Input.Key.Enter Then
            ' Enter moves focus to the next element, as Tab would.
            DirectCast(sender, Windows.UIElement).MoveFocus(New System.Windows.Input.TraversalRequest(Windows.Input.FocusNavigationDirection.Next))
        End If
    End Sub

    Private Sub CodeEdit_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles CodeEdit.PreviewKeyDown
        ' AndAlso binds tighter than OrElse, so PageDown opens the browser with any modifiers,
        ' while Down needs exactly Control. The PageUp/Up branch works the same way but passes
        ' UpClick=True.
        If e.Key = Windows.Input.Key.PageDown OrElse e.Key = Windows.Input.Key.Down AndAlso Windows.Input.Keyboard.Modifiers = Windows.Input.ModifierKeys.Control Then
            DropDownClick()
            e.Handled = True
        ElseIf e.Key = Windows.Input.Key.PageUp OrElse e.Key = Windows.Input.Key.Up AndAlso Windows.Input.Keyboard.Modifiers = Windows.Input.ModifierKeys.Control Then
            DropDownClick(True)
            e.Handled = True
        ElseIf e.Key = Windows.Input.Key.Delete AndAlso Windows.Input.Keyboard.Modifiers = Windows.Input.ModifierKeys.None AndAlso Not IsTextEditable Then
            e.Handled = True
            mKeyValue = Nothing
            RaiseEvent EditKeyValueChanged(Me, mKeyValue)
        End If
    End Sub


    Private PreviousValidationValue As String
    Private ConsiderRequired As Boolean

    Private Sub CodeEdit_Validate(ByVal sender As Object, ByVal e As ValidationEventArgs) Handles CodeEdit.Validate
        ' Empty or whitespace-only input resets PreviousValidationValue to "". It fails only when
        ' the field is required and ConsiderRequired is set, which is false during
        ' DoValidateWithoutRequired.
        If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" Then
            PreviousValidationValue = ""
            If IsRequired AndAlso ConsiderRequired Then
                e.IsValid = False
                e.ErrorContent = Core.Resources.FieldIsEmptyWithoutName
            End If
        Else
            ' For views without a key member, the current key is remembered as a string and later
            ' used as the browser's lookup value.
            If Not idv.KeyMemberSupported AndAlso Not KeyValue Is Nothing Then
                PreviousValidationValue = KeyValue.ToString
            End If
        End If
    End Sub

    Private Sub DropDownClick(Optional UpClick As Boolean = False)

        Try

            If IsReadOnly Then Exit Sub
            ' Validation runs first so the Validate handler refreshes PreviousValidationValue
            ' before it is read below.
            DoValidate()


            Dim Top, Left As Double
            GetCoordinatesForPopup(Top, Left)

            Dim cea As New DropDownControlEventArgs(Me, idv, Me.Owner, Top, Left)
            cea.UpClick = UpClick

            Dim f As ModalBrowser

            ' Subscribers may cancel the browse or change cea.UpClick. The browser is created only
            ' afterwards, and it reads cea.UpClick, not the parameter.
            RaiseEvent ClickDropDown(Me, cea)

            If cea.Cancel Then Exit Sub

            f = New ModalBrowser(idv, False)
            f.Top = Top
            f.Left = Left

            If idv.KeyMemberSupported Then
                f.LookUpValue = ""
            Else
                ' Falls back to the editor text when validation has recorded nothing.
                If PreviousValidationValue Is Nothing Then
                    f.LookUpValue = CodeEdit.Text
                Else
                    f.LookUpValue = PreviousValidationValue
                End If
            End If

            f.Owner = Me.Owner
            If cea.UpClick Then
                f.SearchString = CodeEdit.Text
            End If

            RaiseEvent BrowseBegin(Me)
            ' Show returns True when a row was chosen. BrowseEnd is raised on both outcomes.
            If f.Show(cea.UpClick) Then
                RaiseEvent BrowseEnd(Me)

                SuppressValidation = True

                ' Key-member views set only KeyValue. Other views write the comment text first and
                ' then the value, which fails into the Catch if that value is not IComparable.
                If idv.KeyMemberSupported Then
                    KeyValue = idv.KeyMember(f.SelectedRowIndex)
                Else
                    CodeEdit.Text = idv.CommentMember(f.SelectedRowIndex)
                    KeyValue = idv.ValueMember(f.SelectedRowIndex)
                End If
                SuppressValidation = False

            Else
                RaiseEvent BrowseEnd(Me)
            End If

        Catch ex As Exception
            ' Errors are passed to the hosting environment's handler, and SuppressValidation is
            ' cleared so it is not left True.
            Core.UI.Settings.HostingEnvironment.ErrorHandler(ex)
            SuppressValidation = False
        End Try
    End Sub

    Private Sub GetCoordinatesForPopup(ByRef Top As Double, ByRef Left As Double)
        Dim relativeLocation As System.Windows.Point = Me.CodeEdit.PointToScreen(New System.Windows.Point(0, 0))
        ' PointToScreen gives device pixels, and TransformFromDevice converts them to the
        ' device-independent units used by window Top/Left. At 150% scaling, screen point (300,
        ' 150) becomes (200, 100), and with an editor height of 22 the popup opens at Top 122,
        ' Left 200. The control must be shown, because FromVisual returns Nothing for a visual
        ' that is not connected.
        Dim matrix As System.Windows.Media.Matrix = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice
        Dim point As System.Windows.Point = matrix.Transform(relativeLocation)
        Top = point.Y + Me.CodeEdit.ActualHeight
        Left = point.X

    End Sub


    Private Sub DropDownCommentControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Core.UI.Settings.SetFonts(Me)
    End Sub

    Public Sub New()

        ' Вызов, обязательный для конструктора дизайнера.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        ShowClearButton = False
        ' Both buttons start hidden. These properties are write-only, so callers cannot read the
        ' state back.
        ShowSearchButton = False
        Me.IsRequired = False
        ' Assigning through the CLR setter applies the editor read-only state and the window-text
        ' foreground straight away.
        Me.IsReadOnly = False
        ConsiderRequired = True

        ' The editor's template is replaced by a resource found under a component key on
        ' ButtonEditExt.
        Me.CodeEdit.Template = CType(Me.FindResource(New System.Windows.ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExtRO")), System.Windows.Controls.ControlTemplate)

        ' Bindings and styles set dependency properties without calling the CLR setters. These
        ' notifiers make such changes still update the colours and the read-only state.
        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged

        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, IsReadOnlyProperty)
        ' IsReadOnly changes deliberately use the same handler, since one routine recomputes every
        ' visual state.
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged

    End Sub

    Private Sub IsRequiredChanged(sender As Object, e As EventArgs)
        If IsRequired AndAlso Not IsReadOnly Then
            CodeEdit.Background = Settings.RequiredBush
        Else
            ' Clearing the local value through the descriptor lets the template or style
            ' background apply again instead of a fixed brush.
            System.ComponentModel.DependencyPropertyDescriptor.FromProperty(ButtonEdit.BackgroundProperty, GetType(PopupBaseEdit)).ResetValue(Me.CodeEdit)
        End If

        If IsReadOnly Then
            CodeEdit.Foreground = Core.UI.Settings.ReadOnlyBush
        Else
            System.ComponentModel.DependencyPropertyDescriptor.FromProperty(ButtonEdit.ForegroundProperty, GetType(PopupBaseEdit)).ResetValue(Me.CodeEdit)
        End If
        Me.CodeEdit.IsReadOnly = IsReadOnly OrElse Not IsTextEditable
        Me.DropDown.IsEnabled = Not IsReadOnly
    End Sub

    Public Function DoValidateWithoutRequired() As Boolean
        Dim retValue As Boolean = False
        Try
            ' Required-field checking is switched off for this one pass, and Finally restores it
            ' even if validation throws.
            ConsiderRequired = False
            retValue = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
        Return retValue
    End Function

    Private Sub Clear_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles btnClear.Click
        ' Clear is ignored when the control is read-only, while Search is always forwarded. Both
        ' pass the current key.
        If Not IsReadOnly Then
            RaiseEvent BtnClearClicked(Me, mKeyValue)
        End If
    End Sub

    Private Sub Search_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles btnSearch.Click
        RaiseEvent BtnSearchClicked(Me, mKeyValue)
    End Sub


    ''' <summary>
    ''' Gives callers direct access to the inner editor for settings this wrapper does not expose.
    ''' </summary>
    Public ReadOnly Property InnerCodeEdit() As DevExpress.Xpf.Editors.ButtonEdit
        Get
            Return Me.CodeEdit
        End Get
    End Property

End Class

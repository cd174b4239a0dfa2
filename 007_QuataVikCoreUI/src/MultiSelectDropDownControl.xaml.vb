' A WPF control for picking several rows of an IDataView, shown as a comma-separated list of
' values in the CodeEdit editor with a comment field beside it. Typed text is checked in
' CodeEdit_Validate. An outside Validate handler may decide first; otherwise each token is matched
' to a row index in ValuesList, and the sorted indices are written back as a normalized string.
' The drop-down button or paging keys open a multi-select ModalBrowser, preloaded from the last
' validated text, and the chosen rows are written back the same way. DataView must be set before
' validating or browsing, because both read idv.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors

Public Class MultiSelectDropDownControl
    Public Event BrowseBegin(ByVal sender As Object)
    Public Event BrowseEnd(ByVal sender As Object)
    Public Event EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
    ''' <summary>
    ''' Raised before the browser opens, with the popup coordinates and the data view; a handler
    ''' that sets Cancel stops the built-in browser.
    ''' </summary>
    Public Event ClickDropDown(ByVal sender As Object, ByVal e As DropDownControlEventArgs)
    ''' <summary>
    ''' If a handler sets Handled, its IsValid, Value, Comment and ErrorMessage replace the built-in
    ''' list matching.
    ''' </summary>
    Public Event Validate(ByVal sender As Object, ByVal e As MultiSelectDropDownControlValidateEventArgs)

    ''' <summary>
    ''' Passed to the browser window and to the drop-down event args as the owner.
    ''' </summary>
    Public Property Owner As Window

    Public Shared ReadOnly IsRequiredProperty As DependencyProperty =
    DependencyProperty.Register("IsRequired", GetType(Boolean), GetType(MultiSelectDropDownControl))
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty =
DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(MultiSelectDropDownControl))

    Public Property IsRequired As Boolean
        Get
            Return CType(GetValue(IsRequiredProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(IsRequiredProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The setter also updates CodeEdit and the button, but bindings and XAML set the dependency
    ''' property without this setter, so IsRequiredChanged repeats the same work through the change
    ''' notifier.
    ''' </summary>
    Public Property IsReadOnly As Boolean
        Get
            Return CType(GetValue(IsReadOnlyProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
            CodeEdit.IsReadOnly = value
            DropDown.IsEnabled = Not value
        End Set
    End Property

    ''' <summary>
    ''' Returns the raw editor text, which is only normalized after validation has run. Setting it
    ''' clears any pending error so the new text is not shown with the old message.
    ''' </summary>
    Public Property SelectedString As String
        Get
            Return CodeEdit.Text
        End Get
        Set(ByVal value As String)
            If CodeEdit.HasValidationError Then CodeEdit.ClearError()
            CodeEdit.Text = value
        End Set
    End Property

    Public Function SelectedList() As List(Of String)
        Return StringExtension.SplitSelected(SelectedString)
    End Function

    Private idv As IDataView
    Public Property DataView As IDataView
        Get
            Return idv
        End Get
        Set(ByVal Value As IDataView)
            idv = Value
            ' Each time a view is assigned, the editor width is reset to fit 20 characters.
            CodeEdit.Width = SizeCalculator.WidthForString(20)
        End Set
    End Property

    ''' <summary>
    ''' Running the editor's validation raises CodeEdit_Validate, which may rewrite EditValue and
    ''' the comment.
    ''' </summary>
    Public Function DoValidate() As Boolean
        Return CodeEdit.DoValidate()
    End Function

    Protected Friend ReadOnly Property InnerControl As ButtonEdit
        Get
            Return CodeEdit
        End Get
    End Property

    Private Sub DropDown_Click(sender As Object, e As RoutedEventArgs) Handles DropDown.Click
        DropDownClick()
    End Sub

    Private Sub CodeEdit_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles CodeEdit.KeyDown
        If e.Key = Key.Enter Then
            DirectCast(sender, UIElement).MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next))
        End If
    End Sub

    Private Sub CodeEdit_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles CodeEdit.PreviewKeyDown
        ' PageDown or Ctrl+Down opens the browser normally. PageUp or Ctrl+Up opens it with
        ' UpClick set, which seeds the browser's search with the last validated text. Marking the
        ' key handled keeps the editor from acting on it.
        If e.Key = Key.PageDown OrElse (e.Key = Key.Down And Keyboard.Modifiers = ModifierKeys.Control) Then
            DropDownClick()
            e.Handled = True
        ElseIf e.Key = Key.PageUp OrElse (e.Key = Key.Up AndAlso Keyboard.Modifiers = ModifierKeys.Control) Then
            DropDownClick(True)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The last non-blank text seen by validation. It is stored before the SuppressValidation exit,
    ''' so values the control writes itself also update it. It seeds the browser selection and
    ''' GetPreviousSelectedRows.
    ''' </summary>
    Private PreviousValidationValue As String
    Private Sub CodeEdit_Validate(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles CodeEdit.Validate
        ' Blank input clears both fields. It fails only when the field is required and
        ' ConsiderRequired has not been switched off by DoValidateWithoutRequired.
        If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" Then
            PreviousValidationValue = ""
            CommentEdit.Text = ""
            CodeEdit.EditValue = ""
            If IsRequired AndAlso ConsiderRequired Then
                e.IsValid = False
                e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
            End If
            Exit Sub
        End If

        Dim CodeString As String = e.Value.ToString

        PreviousValidationValue = CodeString
        ' While the control writes EditValue itself, the nested validation stops here, so it
        ' neither re-matches nor recurses.
        If SuppressValidation Then Exit Sub

        Dim args As New MultiSelectDropDownControlValidateEventArgs()
        args.Value = CodeString
        RaiseEvent Validate(Me, args)
        If args.Handled Then
            If args.IsValid Then
                ' The handler's value is written back under suppression, so the resulting
                ' re-validation does not call the handler again.
                SuppressValidation = True
                CodeEdit.EditValue = args.Value
                CommentEdit.Text = args.Comment
                SuppressValidation = False
                Exit Sub
            Else
                CommentEdit.Text = ""
                e.IsValid = False
                If String.IsNullOrWhiteSpace(args.ErrorMessage) Then
                    e.ErrorContent = QuataVik.Core.Resources.ValueDoesNotExistInTheList
                Else
                    e.ErrorContent = args.ErrorMessage
                End If
                Exit Sub
            End If
        End If

        Dim ErrorExists As Boolean
        ' Example: with ValuesList "A","B","C", the input "C, A" gives [2,0], sorted to [0,2] and
        ' written back as "A,C". The input "C,x" sets ErrorExists because x matches nothing, and
        ' the whole input is rejected.
        Dim lst As List(Of Integer) = GetSelectedList(CodeString, ErrorExists)
        If ErrorExists Then
            CommentEdit.Text = ""
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.ValueDoesNotExistInTheList
            Exit Sub
        End If
        ' Text made only of commas and spaces yields an empty list, so it is treated like blank
        ' input for the required check.
        If lst.Count = 0 AndAlso IsRequired AndAlso ConsiderRequired Then
            CommentEdit.Text = ""
            e.IsValid = False
            e.ErrorContent = QuataVik.Core.Resources.FieldIsEmptyWithoutName
            Exit Sub
        End If

        lst.Sort()
        SuppressValidation = True
        CodeEdit.EditValue = GetStringReperesentation(lst)
        ' A comment is shown only when exactly one row is selected.
        If lst.Count = 1 Then
            Dim str As String = idv.CommentMember(lst(0))
            CommentEdit.Text = str
        Else
            CommentEdit.Text = ""
        End If
        SuppressValidation = False
    End Sub

    Private SuppressValidation As Boolean = False

    Private Sub CodeEdit_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles CodeEdit.EditValueChanged
        RaiseEvent EditValueChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Validates first so that PreviousValidationValue reflects the current text before the browser
    ''' is seeded. Any exception goes to the host error handler, and suppression is reset.
    ''' </summary>
    Private Sub DropDownClick(Optional UpClick As Boolean = False)
        Try
            If CodeEdit.IsReadOnly Then Exit Sub

            DoValidate()

            Dim ScreenTop As Double
            Dim ScreenLeft As Double
            GetCoordinatesForPopup(ScreenTop, ScreenLeft)

            Dim e As New DropDownControlEventArgs(Me, idv, Owner, ScreenTop, ScreenLeft)
            e.UpClick = UpClick
            RaiseEvent ClickDropDown(Me, e)
            If e.Cancel Then Exit Sub

            Dim mb As New ModalBrowser(idv, False)
            mb.Top = ScreenTop
            mb.Left = ScreenLeft
            mb.MultiSelect = True
            ' Tokens that match no row are dropped here, since the error flag is ignored. The
            ' first token becomes the browser's lookup value.
            mb.SelectedRows = GetSelectedList(PreviousValidationValue)
            Dim arr() As String
            If Not String.IsNullOrWhiteSpace(PreviousValidationValue) Then
                arr = Split(PreviousValidationValue, ",")
                If arr.Count > 0 Then
                    mb.LookUpValue = arr(0).Trim
                End If
            End If
            mb.Owner = Owner
            If e.UpClick Then mb.SearchString = PreviousValidationValue
            RaiseEvent BrowseBegin(Me)
            ' When Show returns True, the chosen rows are written back under suppression.
            ' BrowseEnd is raised in both branches.
            If mb.Show(e.UpClick) Then
                RaiseEvent BrowseEnd(Me)
                SuppressValidation = True
                If mb.SelectedRows.Count = 1 Then
                    Dim str As String = idv.CommentMember(mb.SelectedRows(0))
                    CommentEdit.Text = str
                Else
                    CommentEdit.Text = ""
                End If
                CodeEdit.EditValue = GetStringReperesentation(mb.SelectedRows)
                SuppressValidation = False
            Else
                RaiseEvent BrowseEnd(Me)
            End If
        Catch ex As Exception
            Settings.HostingEnvironment().ErrorHandler(ex)
            SuppressValidation = False
        End Try
    End Sub

    ''' <summary>
    ''' PointToScreen gives device pixels. TransformFromDevice converts them to device-independent
    ''' units for window Top and Left. Top is the editor's bottom edge, so the popup opens just
    ''' below it.
    ''' </summary>
    Private Sub GetCoordinatesForPopup(ByRef Top As Double, ByRef Left As Double)
        Dim p As Point
        p = CodeEdit.PointToScreen(New Point(0, 0))
        Dim ps As PresentationSource = PresentationSource.FromVisual(Me)
        Dim pt As Point = ps.CompositionTarget.TransformFromDevice.Transform(p)
        Top = pt.Y + CodeEdit.ActualHeight
        Left = pt.X
    End Sub


    ''' <summary>
    ''' Lets ClickDropDown handlers that browse a different view map the last validated text against
    ''' that view.
    ''' </summary>
    Public Function GetPreviousSelectedRows(idvClickDropDown As IDataView, Optional ByRef errorExists As Boolean = False) As List(Of Integer)
        Return GetSelectedList(PreviousValidationValue, errorExists, idvClickDropDown)
    End Function

    ''' <summary>
    ''' Writes rows chosen from another view into the editor in the same comma-joined form.
    ''' </summary>
    Public Sub SetSelectedString(idvClickDropDown As IDataView, SelectedRows As List(Of Integer))
        CodeEdit.EditValue = GetStringReperesentation(SelectedRows, idvClickDropDown)
    End Sub

    ''' <summary>
    ''' Returns positions in ValuesList. Matching is exact and case-sensitive after trimming, and
    ''' the first equal entry wins. A repeated token adds its index again, and blank tokens are
    ''' skipped. errorExists becomes True if any token matches nothing.
    ''' </summary>
    Private Function GetSelectedList(ByVal stringReperesentation As String, Optional ByRef errorExists As Boolean = False, Optional idvClickDropDown As IDataView = Nothing) As List(Of Integer)
        Dim res As New List(Of Integer)
        Dim lst As List(Of String)
        Dim str() As String
        Dim i As Integer
        Dim j As Integer

        errorExists = False

        ' List entries are trimmed so that padded values match trimmed tokens.
        lst = If(idvClickDropDown Is Nothing, idv, idvClickDropDown).ValuesList()

        For i = 0 To lst.Count - 1
            lst(i) = lst(i).Trim
        Next i

        str = Split(stringReperesentation, ",")
        For i = 0 To str.Count - 1
            Dim srchString As String = str(i).Trim
            If String.IsNullOrWhiteSpace(srchString) Then Continue For

            Dim found As Boolean = False
            For j = 0 To lst.Count - 1
                If srchString = lst(j) Then
                    res.Add(j)
                    found = True
                    Exit For
                End If
            Next j
            errorExists = errorExists OrElse found = False
        Next i

        Return res
    End Function

    ''' <summary>
    ''' Joins the trimmed ValueMember of each index with commas and no spaces, keeping list order.
    ''' An empty list gives an empty string.
    ''' </summary>
    Private Function GetStringReperesentation(SelectedList As List(Of Integer), Optional idvClickDropDown As IDataView = Nothing) As String
        Dim res As New StringBuilder
        Dim first As Boolean = True
        Dim idv_selected As IDataView = If(idvClickDropDown Is Nothing, idv, idvClickDropDown)

        For i As Integer = 0 To SelectedList.Count - 1
            If first Then
                first = False
            Else
                res.Append(","c)
            End If
            res.Append(idv_selected.ValueMember(SelectedList(i)).Trim)
        Next i

        Return res.ToString
    End Function

    Private Sub MultiSelectDropDownControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Settings.SetFonts(Me)
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        IsRequired = False
        IsReadOnly = False
        ConsiderRequired = True
        ' Swaps in the ButtonEditExt template found as a component resource.
        CodeEdit.Template = FindResource(New ComponentResourceKey(GetType(ButtonEditExt), "ButtonEditExt"))

        ' Both notifiers call IsRequiredChanged, so a change to either property, including through
        ' a binding, refreshes the colours and the editability.
        IsRequiredChangeNotifier = New PropertyChangeNotifier(Me, IsRequiredProperty)
        AddHandler IsRequiredChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
        IsReadOnlyChangeNotifier = New PropertyChangeNotifier(Me, IsReadOnlyProperty)
        AddHandler IsReadOnlyChangeNotifier.ValueChanged, AddressOf IsRequiredChanged
    End Sub

    Private IsReadOnlyChangeNotifier As PropertyChangeNotifier
    Private IsRequiredChangeNotifier As PropertyChangeNotifier
    Private Sub IsRequiredChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The required background is shown only while the field is editable. Otherwise the
        ' DevExpress default background is restored.
        If IsRequired AndAlso Not IsReadOnly Then
            CodeEdit.Background = Settings.RequiredBush
        Else
            DependencyPropertyDescriptor.FromProperty(Control.BackgroundProperty, GetType(PopupBaseEdit)).ResetValue(CodeEdit)
        End If

        CodeEdit.IsReadOnly = IsReadOnly
        DropDown.IsEnabled = Not IsReadOnly
        If IsReadOnly Then
            CodeEdit.Foreground = Settings.ReadOnlyBush
        Else
            DependencyPropertyDescriptor.FromProperty(Control.ForegroundProperty, GetType(PopupBaseEdit)).ResetValue(CodeEdit)
        End If
    End Sub

    Private ConsiderRequired As Boolean
    ''' <summary>
    ''' Validates with the required check turned off. Finally turns it back on even if validation
    ''' throws.
    ''' </summary>
    Public Function DoValidateWithoutRequired() As Boolean
        DoValidateWithoutRequired = False
        Try
            ConsiderRequired = False
            DoValidateWithoutRequired = DoValidate()
        Finally
            ConsiderRequired = True
        End Try
    End Function

    ''' <summary>
    ''' Public counterpart of InnerControl, exposing the same editor.
    ''' </summary>
    Public ReadOnly Property InnerCodeEdit As ButtonEdit
        Get
            Return CodeEdit
        End Get
    End Property
End Class

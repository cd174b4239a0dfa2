' Tracks, for each tab, whether any editor inside it shows a validation error. RegisterControl
' binds an editor's own HasValidationError to the attached EditorHasValidationError property, so
' each change runs EditorHasValidationErrorChanged. That handler walks up the logical tree to the
' nearest DXTabItem and sets TabHasValidationError on it. A new error marks the tab at once, but a
' cleared error makes ValidationErrorsChecker rescan the whole tab, because other editors may
' still be in error. ValidateTab runs the same rescan on demand.
Imports DevExpress.Xpf.Editors
Imports System.Windows.Data
Imports System.Windows

Public Class TabValidationHelper

#Region "TabHasValidationError attached property"

    ' attached property TabHasValidationError returned and set value to tabItem
    Public Shared ReadOnly TabHasValidationErrorProperty _
        As DependencyProperty = DependencyProperty.RegisterAttached("TabHasValidationError", GetType(Boolean), GetType(TabValidationHelper),
            New UIPropertyMetadata(False))

    ''' <summary>
    ''' Returns False for a tab that was never set, from the metadata default.
    ''' </summary>
    Public Shared Function GetTabHasValidationError(obj As DependencyObject) As Boolean
        Return CType(obj.GetValue(TabHasValidationErrorProperty), Boolean)
    End Function

    Public Shared Sub SetTabHasValidationError(obj As DependencyObject, value As Boolean)
        obj.SetValue(TabHasValidationErrorProperty, value)
    End Sub

#End Region

    ' attached property EditorHasValidationError changed event handler
    Public Shared Sub EditorHasValidationErrorChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)

        ' Found by walking up the logical parents of the editor whose flag changed.
        Dim tabItem As DevExpress.Xpf.Core.DXTabItem = GetParentTabItem(sender)
        ' One editor gaining an error is enough to mark its tab, so no scan is needed.
        If CBool(e.NewValue) Then
            ' set TabValidationHelper.TabHasValidationError to tabItem
            SetTabHasValidationError(tabItem, True)
            Return
        End If

        ' check for validation error in tabItem
        ' set TabValidationHelper.TabHasValidationError = false, if no validation error
        Dim errorChecker As New ValidationErrorsChecker()
        ' A cleared error on one editor says nothing about the rest. For example, if two editors
        ' were in error and one clears, the scan still finds the other and the tab stays True.
        errorChecker.tabItem = tabItem
        SetTabHasValidationError(tabItem, errorChecker.CheckValidationErrors())
    End Sub

    ''' <summary>
    ''' Recomputes the tab's flag by a full scan, without waiting for an editor change event.
    ''' </summary>
    Public Shared Sub ValidateTab(tabItem As DevExpress.Xpf.Core.DXTabItem)

        ' check for validation error in tabItem
        Dim errorChecker As New ValidationErrorsChecker()
        errorChecker.tabItem = tabItem
        SetTabHasValidationError(tabItem, errorChecker.CheckValidationErrors())
    End Sub

    ''' <summary>
    ''' Recursive and logical-tree only: it returns the nearest DXTabItem ancestor, or Nothing once
    ''' it passes the root. An element linked to the tab only through the visual tree is not found.
    ''' </summary>
    Public Shared Function GetParentTabItem(el As DependencyObject) As DevExpress.Xpf.Core.DXTabItem
        Dim parent = LogicalTreeHelper.GetParent(el)

        If parent Is Nothing Then Return Nothing

        If TypeOf parent Is DevExpress.Xpf.Core.DXTabItem Then
            Return DirectCast(parent, DevExpress.Xpf.Core.DXTabItem)
        End If

        Return GetParentTabItem(parent)
    End Function

    Public Shared Sub RegisterControl(xControl As Controls.Control)
        ' Only a control that already sits under a tab in the logical tree gets the binding.
        ' Calling this before the control is placed in the tree leaves it unbound.
        If GetParentTabItem(xControl) IsNot Nothing Then
            ' set binding between HasValidationError property of Control and
            ' EditorHasValidationError property of Control - attached property of TabValidationHelper class
            Dim bndHasValidationError As New Binding("HasValidationError")
            bndHasValidationError.Mode = BindingMode.OneWay
            bndHasValidationError.RelativeSource = RelativeSource.Self
            ' The one-way self binding pushes each HasValidationError change into
            ' EditorHasValidationError, whose metadata callback is
            ' EditorHasValidationErrorChanged.
            xControl.SetBinding(TabValidationHelper.EditorHasValidationErrorProperty, bndHasValidationError)
        End If
    End Sub

    ' attached property EditorHasValidationError of Control
    Public Shared ReadOnly EditorHasValidationErrorProperty As DependencyProperty = DependencyProperty.RegisterAttached("EditorHasValidationError", GetType(Boolean), GetType(TabValidationHelper), New UIPropertyMetadata(False, AddressOf EditorHasValidationErrorChanged))


    ' class ValidationErrorsChecker is used for checking given tabItem
    ' for validation error in control
    Private Class ValidationErrorsChecker
        ''' <summary>
        ''' Must be set before CheckValidationErrors is called.
        ''' </summary>
        Public tabItem As DevExpress.Xpf.Core.DXTabItem
        ''' <summary>
        ''' Shared by the whole recursion; once it is True, every further TabElementHandler call
        ''' does nothing.
        ''' </summary>
        Private ValidationErrorFound As Boolean

        Public Function CheckValidationErrors() As Boolean
            ' Reset so that each call returns a fresh result.
            ValidationErrorFound = False
            ' The tab's Content must be a LayoutGroup; DirectCast throws for any other content
            ' type.
            TabElementHandler(DirectCast(tabItem.Content, DevExpress.Xpf.LayoutControl.LayoutGroup))
            Return ValidationErrorFound
        End Function

        ' validation error checker for element
        Public Sub TabElementHandler(el As FrameworkElement)

            If Not ValidationErrorFound Then

                ' The first matching TypeOf wins, so a type that derives from one tested earlier
                ' is handled by the earlier branch.
                If TypeOf el Is CheckEditExt Then
                    Dim ctrl = DirectCast(el, CheckEditExt)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is DropDownControl Then
                    Dim ctrl = DirectCast(el, DropDownControl)
                    ' The drop-down controls report the error of their InnerCodeEdit, not of
                    ' themselves.
                    ValidationErrorFound = ctrl.InnerCodeEdit.HasValidationError
                ElseIf TypeOf el Is MultiSelectDropDownControl Then
                    Dim ctrl = DirectCast(el, MultiSelectDropDownControl)
                    ValidationErrorFound = ctrl.InnerCodeEdit.HasValidationError
                ElseIf TypeOf el Is DropDownCommentControl Then
                    Dim ctrl = DirectCast(el, DropDownCommentControl)
                    ValidationErrorFound = ctrl.InnerCodeEdit.HasValidationError
                ElseIf TypeOf el Is ComboBoxEditExt Then
                    Dim ctrl = DirectCast(el, ComboBoxEditExt)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is TextEditExt Then
                    Dim ctrl = DirectCast(el, TextEditExt)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is ButtonEditExt Then
                    Dim ctrl = DirectCast(el, ButtonEditExt)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is PopupCalcEditExt Then
                    Dim ctrl = DirectCast(el, PopupCalcEditExt)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is DateEditControl Then
                    Dim ctrl = DirectCast(el, DateEditControl)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is ExchangeRateControl Then
                    Dim ctrl = DirectCast(el, ExchangeRateControl)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is DocumentGridControl Then
                    Dim ctrl = DirectCast(el, DocumentGridControl)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is TimeEditControl Then
                    Dim ctrl = DirectCast(el, TimeEditControl)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is MonthYearControl Then
                    Dim ctrl = DirectCast(el, MonthYearControl)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is PasswordBoxEditExt Then
                    Dim ctrl = DirectCast(el, PasswordBoxEditExt)
                    ValidationErrorFound = ctrl.HasValidationError
                ElseIf TypeOf el Is SpinEditExt Then
                    Dim ctrl = DirectCast(el, SpinEditExt)
                    ValidationErrorFound = ctrl.HasValidationError
                End If

                ' Depth-first: children are visited only while no error has been found. Logical
                ' children that are not FrameworkElements, such as plain strings, are skipped.
                If Not ValidationErrorFound Then
                    ' check children items
                    Dim children = LogicalTreeHelper.GetChildren(el)
                    If children IsNot Nothing Then
                        For Each child In children
                            If TypeOf child Is FrameworkElement Then
                                TabElementHandler(DirectCast(child, FrameworkElement))
                            End If
                        Next
                    End If
                End If
            End If
        End Sub
    End Class
End Class

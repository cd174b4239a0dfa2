' Keeps a registry of editor controls built for document extension fields, each paired with the
' metadata item that describes the field and an optional expression that decides whether it is
' read-only. Callers register controls with AddControlToExtensionsList. They then use the other
' methods to push defaults or stored values into the editors, to pull edited values back into a
' DocumentExtension keyed by the item's Name, or to toggle read-only state across all of them.
' Each method walks the same list in registration order and picks a branch first by the data
' item's type, then by the concrete control type. All four sweeps must therefore stay in step when
' a new field type or editor is added.
Imports System.Windows.Controls
Imports QuataVik.Core.MetaData

Public Class ExtensionsManager
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Registration order is the order in which every sweep visits entries. Entries are never
    ''' removed, so a control registered twice is processed twice.
    ''' </summary>
    Private ExtensionControls As New List(Of ExtensionControl)

    ''' <summary>
    ''' Stores the control, item and read-only expression together without checking that they fit. A
    ''' mismatched control for a number, date, time or boolean item only fails later, when a sweep
    ''' casts it.
    ''' </summary>
    Public Sub AddControlToExtensionsList(ByVal myControl As Control, ByVal di As DataItem, ByVal readOnlySource As String)
        Dim extensionControl As New ExtensionControl
        extensionControl.Control = myControl
        extensionControl.DataItem = di
        extensionControl.ReadOnlySource = readOnlySource
        ExtensionControls.Add(extensionControl)
    End Sub

    ''' <summary>
    ''' Applies one read-only flag to every matched editor and ignores ReadOnlySource.
    ''' LoadDataToExtensionControls later overwrites each flag with its own evaluated value, so
    ''' calling the two in the opposite order changes the outcome.
    ''' </summary>
    Public Sub SetExtensionUIReadOnly(ByVal isReadOnly As Boolean)

        For Each Control As ExtensionControl In ExtensionControls

            ' TypeOf also matches subclasses, so the first matching branch wins. String and
            ' tree-node items can use several editor kinds, and an editor of any other kind is
            ' silently skipped for them.
            If TypeOf Control.DataItem Is StringDataItem Then
                If TypeOf Control.Control Is TextEditExt Then
                    CType(Control.Control, TextEditExt).IsReadOnly = isReadOnly
                ElseIf TypeOf Control.Control Is DropDownControl Then
                    CType(Control.Control, DropDownControl).IsReadOnly = isReadOnly
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    CType(Control.Control, DropDownCommentControl).IsReadOnly = isReadOnly
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    CType(Control.Control, MultiSelectDropDownControl).IsReadOnly = isReadOnly
                End If
            ElseIf TypeOf Control.DataItem Is TreeNodeDataItem Then
                If TypeOf Control.Control Is DropDownControl Then
                    CType(Control.Control, DropDownControl).IsReadOnly = isReadOnly
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    CType(Control.Control, DropDownCommentControl).IsReadOnly = isReadOnly
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    CType(Control.Control, MultiSelectDropDownControl).IsReadOnly = isReadOnly
                End If
            ElseIf TypeOf Control.DataItem Is NumberDataItem Then
                ' Number, date, time and boolean items each have exactly one allowed editor. CType
                ' throws InvalidCastException if a different control was registered for them.
                CType(Control.Control, PopupCalcEditExt).IsReadOnly = isReadOnly
            ElseIf TypeOf Control.DataItem Is DateDataItem Then
                CType(Control.Control, DateEditControl).IsReadOnly = isReadOnly
            ElseIf TypeOf Control.DataItem Is TimeDataItem Then
                CType(Control.Control, TimeEditControl).IsReadOnly = isReadOnly
            ElseIf TypeOf Control.DataItem Is BooleanDataItem Then
                CType(Control.Control, CheckEditExt).IsReadOnly = isReadOnly
            End If

        Next
    End Sub

    ''' <summary>
    ''' Copies each editor's current value into the extension under the data item's Name, which is
    ''' the same key that LoadDataToExtensionControls reads, so a value written here comes back on
    ''' the next load.
    ''' </summary>
    Public Sub FillExtension(extension As DocumentExtension)

        For Each Control As ExtensionControl In ExtensionControls
            If TypeOf Control.DataItem Is StringDataItem Then
                If TypeOf Control.Control Is TextEditExt Then
                    extension(Control.DataItem.Name) = CType(Control.Control, TextEditExt).Text
                ElseIf TypeOf Control.Control Is DropDownControl Then
                    ' Drop-downs store their Code rather than the displayed text, while the
                    ' comment drop-down stores its Text. The load and default paths assign back to
                    ' the same properties.
                    extension(Control.DataItem.Name) = CType(Control.Control, DropDownControl).Code
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    extension(Control.DataItem.Name) = CType(Control.Control, DropDownCommentControl).Text
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    extension(Control.DataItem.Name) = CType(Control.Control, MultiSelectDropDownControl).SelectedString
                End If
            ElseIf TypeOf Control.DataItem Is TreeNodeDataItem Then
                If TypeOf Control.Control Is DropDownControl Then
                    extension(Control.DataItem.Name) = CType(Control.Control, DropDownControl).Code
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    extension(Control.DataItem.Name) = CType(Control.Control, DropDownCommentControl).Text
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    extension(Control.DataItem.Name) = CType(Control.Control, MultiSelectDropDownControl).SelectedString
                End If
            ElseIf TypeOf Control.DataItem Is NumberDataItem Then
                ' Number and date values pass through unconverted, so an empty date editor writes
                ' its EditValue as Nothing. The time editor writes its Text instead of its
                ' EditValue.
                extension(Control.DataItem.Name) = CType(Control.Control, PopupCalcEditExt).Value
            ElseIf TypeOf Control.DataItem Is DateDataItem Then
                extension(Control.DataItem.Name) = CType(Control.Control, DateEditControl).EditValue
            ElseIf TypeOf Control.DataItem Is TimeDataItem Then
                extension(Control.DataItem.Name) = CType(Control.Control, TimeEditControl).Text
            ElseIf TypeOf Control.DataItem Is BooleanDataItem Then
                extension(Control.DataItem.Name) = CType(Control.Control, CheckEditExt).IsChecked
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets every matched editor to its data item's DefaultValue, using the same property per
    ''' editor type as the load and save paths. Read-only state is left untouched.
    ''' </summary>
    Public Sub SetExtensionDefaultValues()
        For Each Control As ExtensionControl In ExtensionControls
            If TypeOf Control.DataItem Is StringDataItem Then
                If TypeOf Control.Control Is TextEditExt Then
                    CType(Control.Control, TextEditExt).Text = Control.DataItem.DefaultValue
                ElseIf TypeOf Control.Control Is DropDownControl Then
                    CType(Control.Control, DropDownControl).Code = Control.DataItem.DefaultValue
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    CType(Control.Control, DropDownCommentControl).Text = Control.DataItem.DefaultValue
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    CType(Control.Control, MultiSelectDropDownControl).SelectedString = Control.DataItem.DefaultValue
                End If
            ElseIf TypeOf Control.DataItem Is TreeNodeDataItem Then
                If TypeOf Control.Control Is DropDownControl Then
                    CType(Control.Control, DropDownControl).Code = Control.DataItem.DefaultValue
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    CType(Control.Control, DropDownCommentControl).Text = Control.DataItem.DefaultValue
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    CType(Control.Control, MultiSelectDropDownControl).SelectedString = Control.DataItem.DefaultValue
                End If
            ElseIf TypeOf Control.DataItem Is NumberDataItem Then
                CType(Control.Control, PopupCalcEditExt).Value = Control.DataItem.DefaultValue
            ElseIf TypeOf Control.DataItem Is DateDataItem Then
                ' A missing default leaves the date editor empty instead of passing Nothing
                ' through CDate, which would turn it into a concrete date value.
                If Control.DataItem.DefaultValue IsNot Nothing Then
                    CType(Control.Control, DateEditControl).EditValue = CDate(Control.DataItem.DefaultValue)
                Else
                    CType(Control.Control, DateEditControl).EditValue = Nothing
                End If
            ElseIf TypeOf Control.DataItem Is TimeDataItem Then
                ' Same guard for time: a present default is stored as a string, otherwise the
                ' editor is cleared.
                If Control.DataItem.DefaultValue IsNot Nothing Then
                    CType(Control.Control, TimeEditControl).EditValue = CStr(Control.DataItem.DefaultValue)
                Else
                    CType(Control.Control, TimeEditControl).EditValue = Nothing
                End If
            ElseIf TypeOf Control.DataItem Is BooleanDataItem Then
                CType(Control.Control, CheckEditExt).IsChecked = Control.DataItem.DefaultValue
            End If

        Next
    End Sub

    ''' <summary>
    ''' Fills every editor from the extension's stored values and sets each one's read-only state in
    ''' the same pass. After loading, each editor reflects its own ReadOnlySource rather than any
    ''' flag from SetExtensionUIReadOnly.
    ''' </summary>
    Public Sub LoadDataToExtensionControls(extension As DocumentExtension)
        Dim isReadOnly As Boolean
        For Each Control As ExtensionControl In ExtensionControls
            ' Reset for each control so that one field's evaluated read-only result never carries
            ' over to the next. A null, empty or whitespace ReadOnlySource leaves the editor
            ' editable without asking the extension.
            isReadOnly = False
            If Not String.IsNullOrWhiteSpace(Control.ReadOnlySource) Then
                isReadOnly = extension.EvaluateExtensionUIReadOnly(Control.ReadOnlySource)
            End If

            If TypeOf Control.DataItem Is StringDataItem Then
                If TypeOf Control.Control Is TextEditExt Then
                    With CType(Control.Control, TextEditExt)
                        .Text = extension(Control.DataItem.Name)
                        .IsReadOnly = isReadOnly
                    End With
                ElseIf TypeOf Control.Control Is DropDownControl Then
                    With CType(Control.Control, DropDownControl)
                        .Code = extension(Control.DataItem.Name)
                        .IsReadOnly = isReadOnly
                    End With
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    With CType(Control.Control, DropDownCommentControl)
                        .Text = extension(Control.DataItem.Name)
                        .IsReadOnly = isReadOnly
                    End With
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    With CType(Control.Control, MultiSelectDropDownControl)
                        .SelectedString = extension(Control.DataItem.Name)
                        .IsReadOnly = isReadOnly
                    End With
                End If
            ElseIf TypeOf Control.DataItem Is TreeNodeDataItem Then
                If TypeOf Control.Control Is DropDownControl Then
                    With CType(Control.Control, DropDownControl)
                        .Code = extension(Control.DataItem.Name)
                        .IsReadOnly = isReadOnly
                    End With
                ElseIf TypeOf Control.Control Is DropDownCommentControl Then
                    With CType(Control.Control, DropDownCommentControl)
                        .Text = extension(Control.DataItem.Name)
                        .IsReadOnly = isReadOnly
                    End With
                ElseIf TypeOf Control.Control Is MultiSelectDropDownControl Then
                    With CType(Control.Control, MultiSelectDropDownControl)
                        .SelectedString = extension(Control.DataItem.Name)
                        .IsReadOnly = isReadOnly
                    End With
                End If
            ElseIf TypeOf Control.DataItem Is NumberDataItem Then
                With CType(Control.Control, PopupCalcEditExt)
                    .Value = extension(Control.DataItem.Name)
                    .IsReadOnly = isReadOnly
                End With
            ElseIf TypeOf Control.DataItem Is DateDataItem Then
                With CType(Control.Control, DateEditControl)
                    ' A missing entry clears the editor. Any other stored value must be
                    ' convertible by CDate, or the load throws.
                    If extension(Control.DataItem.Name) IsNot Nothing Then
                        .EditValue = CDate(extension(Control.DataItem.Name))
                    Else
                        .EditValue = Nothing
                    End If
                    .IsReadOnly = isReadOnly
                End With
            ElseIf TypeOf Control.DataItem Is TimeDataItem Then
                With CType(Control.Control, TimeEditControl)
                    ' The time editor receives the stored value as a string through CStr, and
                    ' Nothing clears it.
                    If extension(Control.DataItem.Name) IsNot Nothing Then
                        .EditValue = CStr(extension(Control.DataItem.Name))
                    Else
                        .EditValue = Nothing
                    End If
                    .IsReadOnly = isReadOnly

                End With

            ElseIf TypeOf Control.DataItem Is BooleanDataItem Then
                With CType(Control.Control, CheckEditExt)

                    ' The stored value is assigned to IsChecked as it is, with no conversion step
                    ' like the date and time branches use.
                    .IsChecked = extension(Control.DataItem.Name)
                    .IsReadOnly = isReadOnly
                End With
            End If
        Next
    End Sub
End Class

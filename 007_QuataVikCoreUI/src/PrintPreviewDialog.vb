' Shows a print-preview options dialog for a DataViewPrintDescriptor. When the user confirms, it
' writes the chosen mode, the page-break flag and the chosen template back into that descriptor.
' Callers set Descriptor and SelectedCount before calling PrepareAndShow, which builds the
' controls, seeds them from those values and returns the dialog result. The mode drop-down's
' change handler keeps the page-break checkbox in step with the mode.
Imports DevExpress.Xpf.Editors

Public Class PrintPreviewDialog
    Inherits DialogWindow

    Public Property Descriptor As DataViewPrintDescriptor
    Public Property SelectedCount As Integer
    ''' <summary>
    ''' Declared WithEvents so that dd_Mode_EditValueChanged is wired up as soon as a control is
    ''' assigned to this field.
    ''' </summary>
    Private WithEvents dd_Mode As DropDownCommentControl
    Private ce_InsertPageBreaks As CheckEditExt
    Private dd_Templates As DropDownCommentControl

    Public Function PrepareAndShow() As Boolean
        Caption = Core.Resources.PrintPreview

        dd_Mode = AddDropDownCommentControl("Mode", Core.Resources.Print, New UI.DirectoriesInner.PrintPreviewModeDataView(), True, False, 50, System.Windows.HorizontalAlignment.Left)
        dd_Mode.IsTextEditable = False

        dd_Templates = AddDropDownCommentControl("Template", Core.Resources.PrintTemplate, New Directories.PrintTemplatesDataView(Descriptor.Templates, False), True, False, 50, System.Windows.HorizontalAlignment.Left)
        dd_Templates.IsTextEditable = False
        ' Descriptor.IndexOfDefault must be a valid index into Descriptor.Templates at this point.
        dd_Templates.Text = Descriptor.Templates(Descriptor.IndexOfDefault).Caption

        ce_InsertPageBreaks = AddBooleanControl("BREAKS", Core.Resources.InsertPageBreaks, False)

        ' With no selected rows the mode stays fixed on the current row. With any selection, page
        ' breaks start switched on.
        dd_Mode.Text = If(SelectedCount > 0, Core.Resources.SelectedRowsMode, Core.Resources.CurrentRowMode)
        If SelectedCount = 0 Then
            dd_Mode.IsReadOnly = True
            SetFocusOnActivation = dd_Templates
        Else
            ce_InsertPageBreaks.IsChecked = True
        End If

        If ShowDialog() Then
            ' Any mode text other than CurrentRowMode counts as printing the selected rows.
            Descriptor.PrintSelectedRows = dd_Mode.Text <> Core.Resources.CurrentRowMode
            Descriptor.InsertPageBreaks = ce_InsertPageBreaks.IsChecked.Value

            ' Templates are matched by Name through the drop-down's key. If no name matches,
            ' IndexOfDefault is left unchanged.
            If CStr(dd_Templates.KeyValue) <> Descriptor.Templates(Descriptor.IndexOfDefault).Name Then
                For i As Integer = 0 To Descriptor.Templates.Count - 1
                    If Descriptor.Templates(i).Name = CStr(dd_Templates.KeyValue) Then
                        Descriptor.IndexOfDefault = i
                        Exit For
                    End If
                Next
            End If

            Return True
        Else
            Return False
        End If
    End Function

    Private Sub dd_Mode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles dd_Mode.EditValueChanged
        ' Skips the sync while the checkbox has not been created yet. In current-row mode, page
        ' breaks are forced off and locked.
        If ce_InsertPageBreaks IsNot Nothing Then
            If dd_Mode.Text = Core.Resources.CurrentRowMode Then
                ce_InsertPageBreaks.IsReadOnly = True
                ce_InsertPageBreaks.IsChecked = False
            Else
                ce_InsertPageBreaks.IsReadOnly = False
            End If
        End If
    End Sub
End Class

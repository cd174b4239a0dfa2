' Shared handlers and helpers for DevExpress WPF editors, grids and layout items. The editor
' handlers trim text, move focus on Enter, and validate required or non-negative fields with
' messages from the project resources. The binding helpers tie a layout item's required and
' read-only state to properties of its control. The remaining helpers pick out real data rows in a
' grid, retry clipboard writes, and turn images picked in an image editor into JPEG bytes for
' storage.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors

Public Module CommonEventHandlers
    Public Sub TrimEditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If Not e.NewValue Is Nothing Then
            Dim newText As String = e.NewValue
            ' LTrim strips only leading spaces, so trailing spaces typed by the user remain.
            Dim tt As String = LTrim(newText)
            If newText <> tt Then
                ' Writing EditValue raises this handler again; the second pass finds no leading
                ' space and stops.
                CType(sender, DevExpress.Xpf.Editors.TextEdit).EditValue = tt
            End If
        End If
    End Sub

    Public Sub OnKeyDownEnterMoveNext(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Enter Then
            Dim uie As UIElement
            uie = CType(sender, UIElement)
            ' The Enter key is not marked handled, so other handlers still receive it.
            uie.MoveFocus(New System.Windows.Input.TraversalRequest(System.Windows.Input.FocusNavigationDirection.Next))
        End If
    End Sub

    Public Sub RequiredTextValidation(ByVal sender As Object, ByVal e As ValidationEventArgs)
        ' Whitespace-only text counts as empty, e.g. "   " trims to "" and is rejected.
        If e.Value Is Nothing OrElse e.Value.ToString.Trim = "" Then
            e.IsValid = False
            e.ErrorContent = Resources.FieldIsEmptyWithoutName
        End If
    End Sub

    Public Sub RequiredNumericValidation(ByVal sender As Object, ByVal e As ValidationEventArgs)
        ' Zero is treated as missing; a value that cannot convert to Decimal makes CType throw.
        If e.Value Is Nothing OrElse CType(e.Value, Decimal) = 0 Then
            e.IsValid = False
            e.ErrorContent = Resources.FieldIsEmptyWithoutName
        End If
    End Sub

    Public Sub PositiveNumericValidation(ByVal sender As Object, ByVal e As ValidationEventArgs)
        If e.Value Is Nothing Then
            e.IsValid = False
            e.ErrorContent = Resources.FieldIsEmptyWithoutName
        ElseIf CType(e.Value, Decimal) < 0 Then
            e.IsValid = False
            e.ErrorContent = Resources.ValueIsNegative
        End If
    End Sub

    Public Sub AddIsRequiredBinding(ByVal xControl As Object, li As LayoutItemWithRequired)
        ' The path is resolved by name on the control at runtime, so the control needs a readable
        ' IsRequired property.
        Dim b = New System.Windows.Data.Binding("IsRequired")
        b.Source = xControl
        li.SetBinding(LayoutItemWithRequired.IsQuatavikRequiredProperty, b)
        AddIsReadonlyBinding(xControl, li)
    End Sub
    Public Sub AddIsReadonlyBinding(ByVal xControl As Object, li As LayoutItemWithRequired)
        ' Under the Office2010Black theme the read-only state is not bound at all.
        If ApplicationThemeHelper.ApplicationThemeName <> "Office2010Black" Then
            Dim b = New System.Windows.Data.Binding("IsReadOnly")
            b.Source = xControl
            li.SetBinding(LayoutItemWithRequired.IsReadOnlyProperty, b)
        End If
    End Sub

    Public Function isDataRow(rowHandle As Integer, grid As DevExpress.Xpf.Grid.GridControl) As Boolean
        ' Group rows, the auto-filter row, the new-item row and the invalid handle are excluded;
        ' any other handle counts as a data row.
        If grid.IsGroupRowHandle(rowHandle) Then
            Return False
        ElseIf rowHandle = DevExpress.Xpf.Grid.GridControl.AutoFilterRowHandle Then
            Return False
        ElseIf rowHandle = DevExpress.Xpf.Grid.GridControl.InvalidRowHandle Then
            Return False
        ElseIf rowHandle = DevExpress.Xpf.Grid.GridControl.NewItemRowHandle Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Sub CopyUnicodeTextToClipboard(text As String)
        Dim tries As Integer = 0
        ' 0 To 10 gives eleven attempts. SetDataObject throws while another process holds the
        ' clipboard, so each failure waits 1 ms and retries; if all attempts fail the method
        ' returns without error.
        For tries = 0 To 10
            Try
                System.Windows.Clipboard.SetDataObject(text)
            Catch ex As Exception
                System.Threading.Thread.Sleep(1)
                Continue For
            End Try
            '' got to here so clipboard set correctly, exit the method
            Exit For
        Next
    End Sub

    Public Sub ConvertImageEditValueChanged(sender As Object, e As EditValueChangedEventArgs,
                                            Optional qualityLevel As Integer = 50)
        Try
            ' Conversion runs before the editor is touched, so an unsupported type yields Nothing,
            ' which is then written back as the value.
            Dim newByte = ConvertImageToByteArray(e.NewValue, qualityLevel)


            Dim eTextEditr As ImageEdit = CType(sender, ImageEdit)
            eTextEditr.Copy()
            eTextEditr.Paste()


            eTextEditr.EditValue = newByte
        Catch ex As Exception
            'Messaggio non previsto
            Settings.ErrorHandler(ex)
        End Try
    End Sub

    Public Function ConvertImageToByteArray(ByVal image As Object, Optional qualityLevel As Integer = 50) As Byte()

        'gestisco la conversione tra Byte e Bitmap al volo
        Dim byteArrayValue = TryCast(image, Byte())
        If Not IsNothing(byteArrayValue) Then
            Return byteArrayValue
        End If
        Dim imageMediaValue = TryCast(image, BitmapImage)
        If Not IsNothing(imageMediaValue) Then
            Dim bmpSource As JpegBitmapEncoder = New JpegBitmapEncoder()
            bmpSource.Frames.Add(BitmapFrame.Create(imageMediaValue))
            ' JpegBitmapEncoder accepts quality 1 to 100 and throws outside that range; the
            ' default of 50 trades file size for quality.
            bmpSource.QualityLevel = qualityLevel
            Using ms As IO.MemoryStream = New IO.MemoryStream()
                bmpSource.Frames.Add(BitmapFrame.Create(imageMediaValue))
                bmpSource.Save(ms)
                Return ms.ToArray()
            End Using
        End If

        Dim imageInteropValue = TryCast(image, System.Windows.Interop.InteropBitmap)
        If Not IsNothing(imageInteropValue) Then
            Dim bmpSource As JpegBitmapEncoder = New JpegBitmapEncoder()
            bmpSource.Frames.Add(BitmapFrame.Create(imageInteropValue))
            bmpSource.QualityLevel = qualityLevel
            Using ms As IO.MemoryStream = New IO.MemoryStream()
                bmpSource.Frames.Add(BitmapFrame.Create(imageInteropValue))
                bmpSource.Save(ms)
                Return ms.ToArray()
            End Using
        End If

        ' Nothing, or any other image type, yields Nothing.
        Return Nothing
    End Function

End Module

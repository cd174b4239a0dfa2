' Builds extension-field dialogs from document extension metadata, copies the edited values back
' into a document, and writes XML documents to disk for export or viewing.
' ConstructExtensionUIDialog walks the definition's elements, recursively creating layout groups
' and one change-demand control per field. It also collects the matching data items in a list that
' the caller keeps. CheckGroupEditExtDialogValidation later uses that list to reject a dialog with
' no changed field, and ApplyExtensionValuesFromDialog uses it to copy changed values into the
' document's extension. Read-only source expressions are stored in the dialog's Properties under
' prefixed keys while building, and read back when applying.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml
Imports DevExpress.Utils
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Controls
Imports System.Windows
Imports QuataVik.Core.MetaData
Imports Microsoft.Win32
Imports QuataVik.Core
Imports QuataVik.Core.UI.Common
Imports QuataVik.Core.Common


Public Module MetaDataModule

#Region "Dialogs"

    ''' <summary>
    ''' Each key is this prefix plus a data item name, and its value is the field's ReadOnlySource
    ''' expression. AddExtensionFieldControl writes these keys and ApplyExtensionValuesFromDialog
    ''' reads them.
    ''' </summary>
    Const ReadOnlySourcePrefix = "ROS_"

    ''' <summary>
    ''' An export lets the user pick a target. A view writes to a temp .xml file and opens it with
    ''' the shell's default handler. An empty name, from a cancelled or failed dialog, skips
    ''' writing. Exceptions go to the hosting environment's error handler instead of propagating.
    ''' </summary>
    Public Sub ExportOrViewXMLDocToFile(xmlDoc As xmlDocument, IsExport As Boolean)
        Try
            Dim FileName = If(IsExport, GetFileNameForExportToXML(), SettingsHelper.GetTempFileName(".xml", ""))
            If Not String.IsNullOrWhiteSpace(FileName) Then
                XMLToFile(xmlDoc, FileName)
                If Not IsExport Then
                    System.Diagnostics.Process.Start(FileName)
                End If
            End If
        Catch exc As Exception
            Settings.HostingEnvironment().ErrorHandler(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the chosen path, or an empty string on cancel or on any exception. The starting
    ''' folder comes from the ExportDirectory value under the current user's settings key. After a
    ''' successful choice, the chosen folder is saved back so the next export starts there.
    ''' </summary>
    Private Function GetFileNameForExportToXML() As String
        Try
            Dim dlg As New SaveFileDialog
            Dim reg As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey, False)
            If reg IsNot Nothing Then dlg.InitialDirectory = DirectCast(reg.GetValue("ExportDirectory", IO.Directory.GetCurrentDirectory()), String)
            ' Falls back to the current directory both when the key is missing and when the stored
            ' folder no longer exists.
            If reg Is Nothing OrElse (Not IO.Directory.Exists(dlg.InitialDirectory)) Then dlg.InitialDirectory = IO.Directory.GetCurrentDirectory()
            If reg IsNot Nothing Then reg.Close()
            ' The proposed name encodes month, day, hour and minute, so exports within the same
            ' minute propose the same name.
            dlg.FileName = "Export_" + Format(DateTime.Now, "MMdd_HHmm")
            dlg.DefaultExt = ".xml"
            dlg.Filter = "XML Files (.xml)|*.xml"
            ' ShowDialog returns a nullable Boolean, so Nothing counts as cancel.
            If dlg.ShowDialog().GetValueOrDefault Then
                Dim FileName = dlg.FileName
                ' CreateSubKey opens the key for writing and creates it on first export, unlike
                ' the read-only OpenSubKey above.
                reg = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
                reg.SetValue("ExportDirectory", IO.Path.GetDirectoryName(FileName))
                reg.Close()
                Return FileName
            End If
        Catch exc As Exception
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' FileMode.Create overwrites an existing file; output is UTF-8, indented, with duplicate
    ''' namespace declarations omitted.
    ''' </summary>
    Private Sub XMLToFile(xmlDoc As xmlDocument, fileName As String)
        Using fs As FileStream = New FileStream(fileName, FileMode.Create)
            Dim xmlWrtSettings As XmlWriterSettings = New XmlWriterSettings With {.Encoding = Encoding.UTF8, .NamespaceHandling = NamespaceHandling.OmitDuplicates, .Indent = True}
            Dim xmlwrt As XmlWriter = XmlWriter.Create(fs, xmlWrtSettings)
            xmlDoc.Save(xmlwrt)
        End Using
    End Sub

    ''' <summary>
    ''' extensionDataItems is replaced by a new list. Elements at top level and in every tab all go
    ''' into one group box captioned layoutCaption. The counter counts elements rather than fields,
    ''' so a definition holding only an empty group still passes the final check.
    ''' </summary>
    Public Sub ConstructExtensionUIDialog(docExtensionDef As DocumentExtensionDefinition, ByRef extensionDataItems As List(Of DataItem), dialog As DialogWindow, layoutCaption As String)
        Dim uiElements As Integer = 0
        extensionDataItems = New List(Of DataItem)
        Dim headerGroup = dialog.AddVerticalLayoutGroup(Nothing, LayoutGroupView.GroupBox, layoutCaption)
        For Each headerUIElement In docExtensionDef.Elements
            AddExtensionUIElement(dialog, headerUIElement, headerGroup, extensionDataItems)
            uiElements += 1
        Next
        For Each uiTab In docExtensionDef.Tabs
            For Each headerUIElement In uiTab.Elements
                AddExtensionUIElement(dialog, headerUIElement, headerGroup, extensionDataItems)
                uiElements += 1
            Next
        Next
        If uiElements = 0 Then Throw New ASException(Resources.NoFieldEditDemand)
    End Sub

    ''' <summary>
    ''' Works in two passes. The first writes each changed field, except that fields with a
    ''' read-only source are deferred when the extension has a script. If any field was deferred,
    ''' the handler is initialised once and each deferred expression is evaluated: false writes the
    ''' value and true throws with the field caption. Fields written in the first pass stay assigned
    ''' when that exception is thrown. Unchanged fields are never written.
    ''' </summary>
    Public Sub ApplyExtensionValuesFromDialog(doc As PersistableObject, extensionDataItems As List(Of DataItem), dialog As DialogWindow)
        With doc
            Dim hasReadOnlyFields As Boolean = False
            For Each dataItem In extensionDataItems
                If DialogChangeDemandControls.IsFieldChanged(dialog, dataItem.Name) Then
                    ' Without a script, a read-only source is ignored and the field is written
                    ' like any other.
                    If .ExtensionDefinition.HasScript AndAlso dialog.Properties.ContainsKey(ReadOnlySourcePrefix & dataItem.Name) Then
                        hasReadOnlyFields = True
                    Else
                        AssignExtensionValuesFromControl(doc, dataItem.Name, dialog.GetUIElement(dataItem.Name))
                    End If
                End If
            Next
            If hasReadOnlyFields Then
                .Extension.InitHandler(doc, Settings.HostingEnvironment().BOS())
                For Each dataItem In extensionDataItems
                    If DialogChangeDemandControls.IsFieldChanged(dialog, dataItem.Name) AndAlso dialog.Properties.ContainsKey(ReadOnlySourcePrefix & dataItem.Name) Then
                        If Not .Extension.EvaluateExtensionUIReadOnly(dialog.Properties(ReadOnlySourcePrefix & dataItem.Name)) Then
                            AssignExtensionValuesFromControl(doc, dataItem.Name, dialog.GetUIElement(dataItem.Name))
                        Else
                            Throw New ASException(String.Format(Resources.FieldIsReadOnly, dataItem.Caption))
                        End If
                    End If
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Each control type maps to the property holding its value: Code for drop-downs,
    ''' SelectedString for multi-select, Value for the calculator editor, EditValue for dates,
    ''' IsChecked for checkboxes, and Text for the rest. Any other control type leaves the extension
    ''' value unchanged.
    ''' </summary>
    Private Sub AssignExtensionValuesFromControl(doc As PersistableObject, diName As String, control As Control)
        With doc
            If TypeOf control Is TextEditExt Then
                .Extension(diName) = CType(control, TextEditExt).Text
            ElseIf TypeOf control Is DropDownControl Then
                .Extension(diName) = CType(control, DropDownControl).Code
            ElseIf TypeOf control Is DropDownCommentControl Then
                .Extension(diName) = CType(control, DropDownCommentControl).Text
            ElseIf TypeOf control Is PopupCalcEditExt Then
                .Extension(diName) = CType(control, PopupCalcEditExt).Value
            ElseIf TypeOf control Is DateEditControl Then
                .Extension(diName) = CType(control, DateEditControl).EditValue
            ElseIf TypeOf control Is CheckEditExt Then
                .Extension(diName) = CType(control, CheckEditExt).IsChecked
            ElseIf TypeOf control Is TimeEditControl Then
                .Extension(diName) = CType(control, TimeEditControl).Text
            ElseIf TypeOf control Is MultiSelectDropDownControl Then
                .Extension(diName) = CType(control, MultiSelectDropDownControl).SelectedString
            End If
        End With
    End Sub

    ''' <summary>
    ''' Passes as soon as one collected field is marked changed; otherwise throws, so a dialog with
    ''' nothing changed cannot be confirmed.
    ''' </summary>
    Public Sub CheckGroupEditExtDialogValidation(extensionDataItems As List(Of DataItem), dialog As DialogWindow, args As DialogWindowValidationArgs)
        For Each dataItem In extensionDataItems
            If DialogChangeDemandControls.IsFieldChanged(dialog, dataItem.Name) Then
                Return
            End If
        Next
        Throw New ASException(Resources.NoFieldEditDemand)
    End Sub

    ''' <summary>
    ''' A UIGroup becomes a nested LayoutGroup holding its children. It is a plain group when its
    ''' caption is blank and a group box otherwise, and it keeps the element's orientation and
    ''' collapse state. A UIField becomes a control in the current group, and other element types
    ''' are ignored.
    ''' </summary>
    Private Sub AddExtensionUIElement(dialog As DialogWindow, headerUIElement As QuataVik.Core.MetaData.UIElement, headerLayoutGroup As LayoutGroup, extensionDataItems As List(Of DataItem))
        If TypeOf headerUIElement Is UIGroup Then
            With CType(headerUIElement, UIGroup)
                Dim lg = AddLayoutGroup(dialog, headerLayoutGroup, If(String.IsNullOrWhiteSpace(.Caption), LayoutGroupView.Group, LayoutGroupView.GroupBox), If(.isHorisontal, Orientation.Horizontal, Orientation.Vertical), .Caption)
                lg.IsCollapsible = .IsCollapsible
                lg.IsCollapsed = .IsCollapsed
                For Each uielem In .Elements
                    AddExtensionUIElement(dialog, uielem, lg, extensionDataItems)
                Next
            End With
        ElseIf TypeOf headerUIElement Is UIField Then
            With CType(headerUIElement, UIField)
                AddExtensionFieldControl(dialog, CType(headerUIElement, UIField), headerLayoutGroup, extensionDataItems)
            End With
        End If
    End Sub

    ''' <summary>
    ''' A Nothing container places the group directly on the dialog's layout control.
    ''' </summary>
    Private Function AddLayoutGroup(dialog As DialogWindow, container As LayoutGroup, view As LayoutGroupView, orientation As Orientation, Optional header As String = "") As LayoutGroup
        Dim lg As New LayoutGroup()
        With lg
            .View = view
            .Orientation = orientation
            If Not String.IsNullOrWhiteSpace(header) Then .Header = header
        End With
        If container Is Nothing Then dialog.LayoutControl.Children.Add(lg) Else container.Children.Add(lg)
        Return lg
    End Function

    ''' <summary>
    ''' The control is chosen by the data item's type and, for strings and tree nodes, by its
    ''' drop-down settings. Caption precedence is: empty when HideCaption, else the field caption,
    ''' else the data item caption. Controls are registered under uf.Name, while apply and
    ''' validation look them up by dataItem.Name, so the two names have to match.
    ''' </summary>
    Private Sub AddExtensionFieldControl(dialog As DialogWindow, uf As UIField, lg As LayoutGroup, extensionDataItems As List(Of DataItem))
        Dim dataItem = uf.DataItem
        Dim horAlign As System.Windows.HorizontalAlignment
        ' Values not listed leave horAlign at the enum's default, Left.
        Select Case uf.HorizontalAlignment
            Case QuataVik.Core.MetaData.HorizontalAlignment.Stretch : horAlign = System.Windows.HorizontalAlignment.Stretch
            Case QuataVik.Core.MetaData.HorizontalAlignment.Left : horAlign = System.Windows.HorizontalAlignment.Left
            Case QuataVik.Core.MetaData.HorizontalAlignment.Right : horAlign = System.Windows.HorizontalAlignment.Right
            Case QuataVik.Core.MetaData.HorizontalAlignment.Center : horAlign = System.Windows.HorizontalAlignment.Center
        End Select
        Dim caption As String
        If uf.HideCaption Then
            caption = String.Empty
        ElseIf String.IsNullOrWhiteSpace(uf.Caption) Then
            caption = dataItem.Caption
        Else
            caption = uf.Caption
        End If
        If Not String.IsNullOrWhiteSpace(uf.ReadOnlySource) Then dialog.Properties.Add(ReadOnlySourcePrefix & dataItem.Name, uf.ReadOnlySource)
        If TypeOf dataItem Is StringDataItem Then
            With CType(dataItem, StringDataItem)
                ' With no drop-down item, the field is plain text input limited to the item's
                ' length.
                If uf.DropDownItem Is Nothing Then
                    DialogChangeDemandControls.AddChangeDemandStringControl(dialog, uf.Name, caption, .Length, .Required, False, .LeftAlign, lg)
                    extensionDataItems.Add(dataItem)
                Else
                    ' The list comes from the data view named by Group. When Name differs, a
                    ' stored view definition with that name is applied unless it is missing or the
                    ' default one.
                    Dim dataView As IDataView = Settings.HostingEnvironment().DataView(uf.DropDownItem.Group, False)
                    If uf.DropDownItem.Group <> uf.DropDownItem.Name Then
                        Dim dvd = Core.MetaData.DataViewDefinition.LoadFromDB(uf.DropDownItem.Group, uf.DropDownItem.Name, Settings.HostingEnvironment().BOS())
                        If dvd IsNot Nothing AndAlso Not dvd.IsDefault Then dataView.ApplyDataViewDefinition(dvd)
                    End If
                    ' A non-editable comment drop-down adds no control and collects no data item,
                    ' so the field is left out of the dialog.
                    If uf.DropDownItem.IsDropDownComment Then
                        If uf.DropDownItem.IsTextEditable Then
                            DialogChangeDemandControls.AddChangeDemandDropDownCommentControl(dialog, uf.Name, caption, dataView, .Required, False, .Length, horAlign, lg)
                            extensionDataItems.Add(dataItem)
                        End If
                    ElseIf uf.DropDownItem.IsMultiSelect Then
                        DialogChangeDemandControls.AddChangeDemandMultiSelectDropDownControl(dialog, uf.Name, caption, dataView, .Required, False, lg)
                        extensionDataItems.Add(dataItem)
                    Else
                        DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, uf.Name, caption, dataView, .Required, uf.DropDownItem.AllowAdditionButtons, False, uf.DropDownItem.ShowComment, .Length, lg, uf.DropDownItem.CheckValue)
                        extensionDataItems.Add(dataItem)
                    End If
                End If
            End With
        ElseIf TypeOf dataItem Is TreeNodeDataItem Then
            With CType(dataItem, TreeNodeDataItem)
                ' Tree-node fields list every node of the item's tree, including closed and
                ' non-leaf nodes.
                Dim dataView As IDataView = New QuataVik.Core.UI.Directories.TreeNodesDataView(.Tree, showClosed:=True, ShowOnlyLeafNodes:=False)
                If uf.DropDownItem IsNot Nothing AndAlso uf.DropDownItem.IsDropDownComment Then
                    If uf.DropDownItem.IsTextEditable Then
                        DialogChangeDemandControls.AddChangeDemandDropDownCommentControl(dialog, uf.Name, caption, dataView, .Required, False, .Tree.CaptionLen, horAlign, lg)
                        extensionDataItems.Add(dataItem)
                    End If
                ElseIf uf.DropDownItem IsNot Nothing AndAlso uf.DropDownItem.IsMultiSelect Then
                    DialogChangeDemandControls.AddChangeDemandMultiSelectDropDownControl(dialog, uf.Name, caption, dataView, .Required, False, lg)
                    extensionDataItems.Add(dataItem)
                Else
                    ' Without a drop-down item, the plain drop-down checks values and shows
                    ' comments.
                    Dim chkValue As Boolean = True
                    Dim showComment As Boolean = True
                    If uf.DropDownItem IsNot Nothing Then
                        chkValue = uf.DropDownItem.CheckValue
                        showComment = uf.DropDownItem.ShowComment
                    End If
                    DialogChangeDemandControls.AddChangeDemandDropDownControl(dialog, uf.Name, caption, dataView, .Required, .AllowAdditionButtons, False, showComment, -1, lg, chkValue)
                    extensionDataItems.Add(dataItem)
                End If
            End With
        ElseIf TypeOf dataItem Is NumberDataItem Then
            ' Number, date, time and boolean items each get one control configured from the item
            ' itself; any other item type is skipped and not collected.
            With CType(dataItem, NumberDataItem)
                DialogChangeDemandControls.AddChangeDemandNumericControl(dialog, uf.Name, caption, .Length, .Precision, .Required, .AllowNegativeNumbers, .UseCurrencyFormat, False, lg)
                extensionDataItems.Add(dataItem)
            End With
        ElseIf TypeOf dataItem Is DateDataItem Then
            With CType(dataItem, DateDataItem)
                DialogChangeDemandControls.AddChangeDemandDateEditControl(dialog, uf.Name, caption, .UseLongDate, .Required, False, lg)
                extensionDataItems.Add(dataItem)
            End With
        ElseIf TypeOf dataItem Is TimeDataItem Then
            With CType(dataItem, TimeDataItem)
                DialogChangeDemandControls.AddChangeDemandTimeControl(dialog, uf.Name, caption, .ShowSeconds, .Required, False, lg)
                extensionDataItems.Add(dataItem)
            End With
        ElseIf TypeOf dataItem Is BooleanDataItem Then
            With CType(dataItem, BooleanDataItem)
                DialogChangeDemandControls.AddChangeDemandBooleanControl(dialog, uf.Name, caption, False, lg)
                extensionDataItems.Add(dataItem)
            End With
        End If
    End Sub

#End Region

End Module

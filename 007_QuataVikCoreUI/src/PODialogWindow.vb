' Builds and runs a generic edit dialog for a persistable document whose extra fields are
' described by extension metadata. ShowDialog first builds the controls from the metadata, then
' loads the document's extension data into them, and only then shows the window. The
' ExtensionsManager created in the constructor is shared state: each generated control is
' registered with it, and it later loads values, applies defaults, toggles read-only and writes
' values back. On validation the document is filled from the controls and stored inside a BOS
' transaction, and any exception marks the dialog invalid.
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class PODialogWindow(Of T As PersistableObject)
    Inherits DialogWindow

    Private mDoc As T
    Protected ForCreateCopy As Boolean

    Protected Property ExtensionManager As ExtensionsManager
    Property dvpID As Integer = -1


    ''' <summary>
    ''' Owner is optional and passed to the base window. createCopy is kept so that
    ''' LoadDataToControls can skip extension defaults for copies.
    ''' </summary>
    Sub New(ByVal Doc As T, ByVal createCopy As Boolean, Optional ByVal Owner As System.Windows.Window = Nothing)
        MyBase.New(Owner)
        ExtensionManager = New ExtensionsManager
        mDoc = Doc
        Me.ForCreateCopy = createCopy
    End Sub

    Public ReadOnly Property Doc() As T
        Get
            Return mDoc
        End Get
    End Property

    ' קונטרול שאליו יתמקד הפוקוס במקרה של ולידציה שלילית לפני שמירת הדאטה
    Protected Overridable ReadOnly Property InvalidSaveControl() As Control
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base ShowDialog so that controls exist before LoadDataToControls fills them.
    ''' Calling the base version directly would show an empty extension UI.
    ''' </summary>
    Public Overloads Function ShowDialog() As Boolean?
        ConstructUI()
        LoadDataToControls()
        Return MyBase.ShowDialog()
    End Function

    ''' <summary>
    ''' FillDocument runs before the transaction starts, so values are copied from the controls
    ''' before Store. AfterStore runs only after a successful commit. Any exception from filling,
    ''' storing or committing is reported through ErrorHandler. The dialog is then marked invalid so
    ''' it stays open.
    ''' </summary>
    Protected Overrides Sub CustomWindowValidation(ByVal eventArg As DialogWindowValidationArgs)
        Try
            FillDocument()
            Settings.HostingEnvironment.BOS.BeginTrans()
            Dim sr As New StoreRequest
            mDoc.Store(sr)
            Settings.HostingEnvironment.BOS.CommitTrans()
            AfterStore(sr)
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
            eventArg.isValid = False
            eventArg.SetFocusWhenInvalidSave = InvalidSaveControl
        End Try
    End Sub

    ' בניית ה-UI על ידי הוספת פקדים ללוח הפקדים
    Protected Overridable Sub ConstructUI()
        If mDoc.ExtensionDefinition IsNot Nothing Then
            If mDoc.ExtensionDefinition.Tabs.Count > 0 Then
                Throw New ASException(Core.Resources.DlgExtTabbedUINotImplemented)
            End If
            For Each uiElement In mDoc.ExtensionDefinition.Elements
                AddExtensionUIElement(uiElement, Nothing)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Recursive walk over the metadata tree. A group creates a horizontal or vertical layout group
    ''' inside the parent and then recurses into its children with itself as the new parent. A field
    ''' becomes a control in the current parent. Elements of any other type are ignored.
    ''' </summary>
    Private Sub AddExtensionUIElement(ByVal headerUIElement As Core.MetaData.UIElement, ByVal headerLayoutGroup As DevExpress.Xpf.LayoutControl.LayoutGroup)
        Dim layoutGroup As DevExpress.Xpf.LayoutControl.LayoutGroup = Nothing
        If TypeOf headerUIElement Is Core.MetaData.UIGroup Then
            Dim uiGroup As Core.MetaData.UIGroup = DirectCast(headerUIElement, Core.MetaData.UIGroup)
            If uiGroup.isHorisontal Then
                ' A blank or whitespace caption gives a plain Group with no frame. Any other
                ' caption gives a captioned GroupBox.
                layoutGroup = AddHorizontalLayoutGroup(headerLayoutGroup,
                                                       If(String.IsNullOrWhiteSpace(uiGroup.Caption),
                                                       DevExpress.Xpf.LayoutControl.LayoutGroupView.Group,
                                                       DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox),
                                                       uiGroup.Caption)
            Else
                layoutGroup = AddVerticalLayoutGroup(headerLayoutGroup,
                                                       If(String.IsNullOrWhiteSpace(uiGroup.Caption),
                                                       DevExpress.Xpf.LayoutControl.LayoutGroupView.Group,
                                                       DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox),
                                                       uiGroup.Caption)
            End If
            layoutGroup.IsCollapsible = uiGroup.IsCollapsible
            layoutGroup.IsCollapsed = uiGroup.IsCollapsed
            For Each uelem In uiGroup.Elements
                AddExtensionUIElement(uelem, layoutGroup)
            Next
        ElseIf TypeOf headerUIElement Is Core.MetaData.UIField Then
            Dim uiField As Core.MetaData.UIField = DirectCast(headerUIElement, Core.MetaData.UIField)
            AddExtensionFieldControl(uiField, headerLayoutGroup)
        End If
    End Sub

    ''' <summary>
    ''' Chooses an editor by the runtime type of the field's data item and registers it with
    ''' ExtensionManager together with the read-only source. Data item types not matched here
    ''' produce no control.
    ''' </summary>
    Private Sub AddExtensionFieldControl(ByVal uf As Core.MetaData.UIField, ByVal lg As DevExpress.Xpf.LayoutControl.LayoutGroup)
        Dim fld As Core.MetaData.DataItem = uf.DataItem
        Dim HorAlign As HorizontalAlignment
        ' Metadata codes map as 0 to Left, 1 to Right, 2 to Center and 3 to Stretch. Any other
        ' code leaves the enum default, Left. HorAlign is passed only to drop-down comment
        ' controls.
        Select Case uf.HorizontalAlignment
            Case 0
                HorAlign = HorizontalAlignment.Left
            Case 1
                HorAlign = HorizontalAlignment.Right
            Case 3
                HorAlign = HorizontalAlignment.Stretch
            Case 2
                HorAlign = HorizontalAlignment.Center
        End Select
        Dim cap As String
        ' Caption precedence is HideCaption, which gives an empty caption, then the field's own
        ' caption, then the data item's caption. For example, if HideCaption is false and
        ' uf.Caption is blank, fld.Caption is used.
        If uf.HideCaption Then
            cap = String.Empty
        Else
            If String.IsNullOrWhiteSpace(uf.Caption) Then
                cap = fld.Caption
            Else
                cap = uf.Caption
            End If
        End If
        If TypeOf fld Is Core.MetaData.StringDataItem Then
            Dim sfld As Core.MetaData.StringDataItem = DirectCast(fld, Core.MetaData.StringDataItem)
            ' A string field without a drop-down item is a plain text editor. When the data item
            ' is left-aligned, the shared trim handler is attached.
            If uf.DropDownItem Is Nothing Then
                Dim c As TextEditExt
                c = AddStringControl(lg, uf.Name, cap, sfld.Length, sfld.Required, uf.StoreValue)
                If sfld.LeftAlign Then AddHandler c.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
                ExtensionManager.AddControlToExtensionsList(c, fld, uf.ReadOnlySource)
            Else
                ' The data view is keyed by the drop-down item's Group. A named definition is
                ' loaded only when Name differs from Group. For example, with Group "A" and Name
                ' "A", no definition is loaded. The definition is applied only if it exists and is
                ' not the default.
                Dim dataView As IDataView = Settings.HostingEnvironment.DataView(uf.DropDownItem.Group, True)
                If uf.DropDownItem.Group <> uf.DropDownItem.Name Then
                    Dim dvdef As Core.MetaData.DataViewDefinition = Core.MetaData.DataViewDefinition.LoadFromDB(uf.DropDownItem.Group, uf.DropDownItem.Name, Settings.HostingEnvironment.BOS)
                    If dvdef IsNot Nothing AndAlso Not dvdef.IsDefault Then
                        dataView.ApplyDataViewDefinition(dvdef)
                    End If
                End If
                ' Comment style is checked before multi-select, so an item flagged as both becomes
                ' a comment control.
                If uf.DropDownItem.IsDropDownComment Then
                    Dim cc As DropDownCommentControl = AddDropDownCommentControl(lg, uf.Name, cap, dataView, sfld.Required, uf.StoreValue, sfld.Length, HorAlign)
                    cc.IsTextEditable = uf.DropDownItem.IsTextEditable
                    ExtensionManager.AddControlToExtensionsList(cc, fld, uf.ReadOnlySource)
                ElseIf uf.DropDownItem.IsMultiSelect Then
                    Dim msc As MultiSelectDropDownControl = AddMultiSelectDropDownControl(lg, uf.Name, cap, dataView, sfld.Required, uf.StoreValue)
                    ExtensionManager.AddControlToExtensionsList(msc, fld, uf.ReadOnlySource)
                Else
                    Dim cc As DropDownControl = AddDropDownControl(lg, uf.Name, cap, dataView, sfld.Required, _
                                uf.DropDownItem.AllowAdditionButtons, uf.StoreValue, uf.DropDownItem.ShowComment, -1)
                    cc.CheckValue = uf.DropDownItem.CheckValue
                    cc.ShowComment = uf.DropDownItem.ShowComment
                    ExtensionManager.AddControlToExtensionsList(cc, fld, uf.ReadOnlySource)
                End If
            End If
        ElseIf TypeOf fld Is Core.MetaData.TreeNodeDataItem Then
            Dim tfld As Core.MetaData.TreeNodeDataItem = DirectCast(fld, Core.MetaData.TreeNodeDataItem)
            ' Tree fields always use a tree-node data view. Unlike string fields, the drop-down
            ' item is optional here, so each use of it is guarded. Addition buttons come from the
            ' tree data item rather than from the drop-down item.
            Dim tdv As IDataView = New Directories.TreeNodesDataView(tfld.Tree, "", True, True, True, False, True)
            If uf.DropDownItem IsNot Nothing AndAlso uf.DropDownItem.IsDropDownComment Then
                Dim cc As DropDownCommentControl = AddDropDownCommentControl(lg, uf.Name, cap, tdv, tfld.Required, uf.StoreValue, tfld.Tree.CaptionLen, HorAlign)
                cc.IsTextEditable = uf.DropDownItem.IsTextEditable
                ExtensionManager.AddControlToExtensionsList(cc, fld, uf.ReadOnlySource)
            ElseIf uf.DropDownItem IsNot Nothing AndAlso uf.DropDownItem.IsMultiSelect Then
                Dim msc As MultiSelectDropDownControl = AddMultiSelectDropDownControl(lg, uf.Name, cap, tdv, tfld.Required, uf.StoreValue)
                ExtensionManager.AddControlToExtensionsList(msc, fld, uf.ReadOnlySource)
            Else
                Dim cc As DropDownControl = AddDropDownControl(lg, uf.Name, cap, tdv, tfld.Required, tfld.AllowAdditionButtons, uf.StoreValue, uf.DropDownItem IsNot Nothing AndAlso uf.DropDownItem.ShowComment, -1)
                If uf.DropDownItem IsNot Nothing Then
                    cc.CheckValue = uf.DropDownItem.CheckValue
                    cc.ShowComment = uf.DropDownItem.ShowComment
                End If
                ExtensionManager.AddControlToExtensionsList(cc, fld, uf.ReadOnlySource)
            End If
        ElseIf TypeOf fld Is Core.MetaData.NumberDataItem Then
            Dim nfld As Core.MetaData.NumberDataItem = DirectCast(fld, Core.MetaData.NumberDataItem)
            Dim nc As PopupCalcEditExt = AddNumericControl(lg, uf.Name, cap, nfld.Length, nfld.Precision, nfld.Required, nfld.AllowNegativeNumbers, nfld.UseCurrencyFormat, uf.StoreValue)
            ExtensionManager.AddControlToExtensionsList(nc, fld, uf.ReadOnlySource)
        ElseIf TypeOf fld Is Core.MetaData.DateDataItem Then
            Dim dfld As Core.MetaData.DateDataItem = DirectCast(fld, Core.MetaData.DateDataItem)
            Dim dc As DateEditControl = AddDateControl(lg, uf.Name, cap, dfld.UseLongDate, dfld.Required, uf.StoreValue)
            ExtensionManager.AddControlToExtensionsList(dc, fld, uf.ReadOnlySource)
        ElseIf TypeOf fld Is Core.MetaData.TimeDataItem Then
            Dim tfld As Core.MetaData.TimeDataItem = DirectCast(fld, Core.MetaData.TimeDataItem)
            Dim tc As TimeEditControl = AddTimeControl(lg, uf.Name, cap, tfld.ShowSeconds, tfld.Required, uf.StoreValue)
            ExtensionManager.AddControlToExtensionsList(tc, fld, uf.ReadOnlySource)
        ElseIf TypeOf fld Is Core.MetaData.BooleanDataItem Then
            Dim bfld As Core.MetaData.BooleanDataItem = DirectCast(fld, Core.MetaData.BooleanDataItem)
            ' The final False argument is passed unchanged for every boolean extension field.
            Dim bc As CheckEditExt = AddBooleanControl(lg, uf.Name, cap, uf.StoreValue, False)
            ExtensionManager.AddControlToExtensionsList(bc, fld, uf.ReadOnlySource)
        End If
    End Sub

    ''' <summary>
    ''' Has no effect when the document has no extension.
    ''' </summary>
    Protected Sub SetExtensionUIReadOnly(ByVal IsReadOnly As Boolean)
        If mDoc.HasExtension Then
            ExtensionManager.SetExtensionUIReadOnly(IsReadOnly)
        End If
    End Sub

    ''' <summary>
    ''' When the extension definition has a script, InitHandler receives the document and BOS before
    ''' any values are loaded into the controls.
    ''' </summary>
    Protected Sub LoadDataToExtensionControls()
        If mDoc.ExtensionDefinition IsNot Nothing Then
            If mDoc.ExtensionDefinition.HasScript Then
                mDoc.Extension.InitHandler(mDoc, Settings.HostingEnvironment.BOS)
            End If
            ExtensionManager.LoadDataToExtensionControls(mDoc.Extension)
        End If
    End Sub

    ''' <summary>
    ''' Subclasses that override this should call the base so extension values are still copied into
    ''' the document before Store.
    ''' </summary>
    Protected Overridable Sub FillDocument()
        If mDoc.HasExtension Then
            ExtensionManager.FillExtension(mDoc.Extension)
        End If
    End Sub

    Protected Sub SetExtensionDefaultValues()
        ExtensionManager.SetExtensionDefaultValues()
    End Sub

    ' מלוי השיטה בביטויים התוכניים הייחודיים לדיאלוג הספציפי
    Protected Overridable Sub LoadDataToControls()
        LoadDataToExtensionControls()
        If Mode <> DialogWindowMode.EditMode AndAlso Mode <> DialogWindowMode.ViewMode AndAlso Not ForCreateCopy Then SetExtensionDefaultValues()
        If Mode = DialogWindowMode.ViewMode Then
            SetExtensionUIReadOnly(True)
        End If
    End Sub

    ''' <summary>
    ''' Called after the commit with the same StoreRequest passed to Store. It is empty by default.
    ''' </summary>
    Protected Overridable Sub AfterStore(ByVal sr As StoreRequest)

    End Sub

End Class

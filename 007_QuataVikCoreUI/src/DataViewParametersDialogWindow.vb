' Builds a parameter dialog for an IDataView. Besides the parameter controls a subclass adds in
' Prepare, it offers a dropdown of data view definitions from the view's DataViewGroup and an
' optional tab for saved column settings. ShowDialog drives the flow: Prepare, then the definition
' dropdown, then the base dialog, and on confirmation the subclass ApplyParams hook, collection of
' extension values, the column settings and finally the chosen definition applied to the data
' view. Picking a definition rebuilds its extra fields through ChangeUI. Those controls are named
' as definition name, underscore, field name, and creation, removal, reading and storing of their
' values all depend on that naming.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.LayoutControl
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI.MetaData
Imports System.Windows.Controls
Imports System.Windows.Data
''' <summary>
''' Several assignments below convert Object or base types to derived types without a cast, such as
''' DataItem to StringDataItem or Tag to Short, so the class relies on implicit narrowing
''' conversions.
''' </summary>
Public MustInherit Class DataViewParametersDialogWindow
    Inherits DialogWindow

    Private idv As IDataView

    ''' <summary>
    ''' Called first by ShowDialog so the subclass adds its own controls before the definition
    ''' dropdown; HasControls afterwards decides the dropdown's placement.
    ''' </summary>
    Public MustOverride Sub Prepare(useParamValues As Boolean, isRefreshMode As Boolean)

    ''' <summary>
    ''' Dropdown listing the definitions of idv.DataViewGroup; its Code is either a definition name
    ''' or the group name itself, which stands for the default view.
    ''' </summary>
    Private WithEvents mExtendedView As DropDownControl

    ''' <summary>
    ''' Cache of definitions loaded by getDVD, keyed by definition name; it holds Nothing entries
    ''' for names that failed to load.
    ''' </summary>
    Private dvds As Dictionary(Of String, DataViewDefinition)
    Private CurrentDVD As DataViewDefinition
    ''' <summary>
    ''' Layout groups already built for a definition's extension fields, keyed by definition name;
    ''' RemoveOldControls empties it whenever the selected definition changes.
    ''' </summary>
    Private dvdLGs As Dictionary(Of String, LayoutGroup)
    ''' <summary>
    ''' Group currently shown for CurrentDVD; it is set only when that definition has at least one
    ''' extension element, so OnStoreValues and OnLoadValues can read
    ''' CurrentDVD.DialogExtention.Elements whenever it is non-null.
    ''' </summary>
    Private CurrentDVDLG As LayoutGroup
    ''' <summary>
    ''' Copy of the ShowDialog argument, kept for AddExtensionControl, which runs later from the
    ''' dropdown's change event.
    ''' </summary>
    Private useParamValues As Boolean

    ''' <summary>
    ''' Hook run after the dialog is confirmed and before any definition or column settings are
    ''' applied; the base version does nothing.
    ''' </summary>
    Public Overridable Sub ApplyParams(useParamValues As Boolean, isRefreshMode As Boolean)

    End Sub
    Public Sub New(idv As IDataView, Optional owner As System.Windows.Window = Nothing)
        ' The base receives Nothing; the owner is set below, falling back to HostingEnvironment
        ' when the caller passes none.
        MyBase.New(Nothing)

        Me.idv = idv
        AlwaysUseDataViewDefinition = False
        ' The columns tab later loads its defaults into this same instance, so it must exist
        ' before AddColumnsSelectionTab is called.
        CurrentDVS = New DataViewSettings(idv.Name, "")
        If owner Is Nothing Then
            Me.Owner = HostingEnvironment
        Else
            Me.Owner = owner
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the base dialog is confirmed; all changes to the data view, its
    ''' definition and the stored settings happen after that point.
    ''' </summary>
    Public Overloads Function ShowDialog(useParamValues As Boolean, isRefreshMode As Boolean) As Boolean

        ' This local list of definition names hides the dvds dictionary field inside this method;
        ' getDVD still uses the field.
        Dim dvds As List(Of String) = Nothing
        Me.useParamValues = useParamValues

        Prepare(useParamValues, isRefreshMode)
        Dim dvFound As Boolean = False
        Dim dvdDefault As Boolean = True

        ' Without a DataViewGroup no definitions are fetched, dvFound stays False and no dropdown
        ' is added.
        If Not String.IsNullOrWhiteSpace(idv.DataViewGroup) Then
            Dim dvsh As IDataViewSettingsHandler = HostingEnvironment.BOS.MetaDataInfo.DataViewSettingsHandler(idv.DataViewGroup)
            If dvsh IsNot Nothing Then
                dvsh.SetBOS(HostingEnvironment.BOS)
                ' A handler can switch off the group's default view; without a handler the default
                ' view counts as enabled.
                dvdDefault = dvsh.DefaultViewEnabled
            End If
            dvds = HostingEnvironment.BOS.CSBase.GetDataViewDefinitions(idv.DataViewGroup)
            ' When the default view is not offered, one of the definitions is the default, so the
            ' dropdown is shown only if there is a real choice. Example:
            ' AlwaysUseDataViewDefinition with one definition gives dvFound False, and the single
            ' definition is applied after confirmation through the dvds(0) branch.
            If AlwaysUseDataViewDefinition OrElse Not dvdDefault Then
                dvFound = dvds.Count > 1
            Else
                dvFound = dvds.Count > 0
            End If
        End If
        If dvFound Then
            Dim extViewLine As LayoutGroup = Nothing
            ' With subclass controls present, a separator line goes before the dropdown;
            ' otherwise, outside refresh mode, a horizontal row holds both the dropdown and the
            ' store-values button.
            If HasControls() Then
                AddLine()
            Else
                If Not isRefreshMode Then
                    extViewLine = AddHorizontalLayoutGroup()
                    AddStoreValuesButton(extViewLine)
                End If
            End If

            Dim dataViewGroup As String

            dataViewGroup = idv.DataViewGroup

            ' The second argument tells the list whether the default view should be left out,
            ' matching the rule used for dvFound above.
            Dim extdvg As New DataViewsExtensionsByGroupDataView(dataViewGroup, AlwaysUseDataViewDefinition OrElse Not dvdDefault, True)
            ' Handing over extViewLine, which stays Nothing when HasControls is true or in refresh
            ' mode, is what decides whether the dropdown goes into the new row.
            mExtendedView = AddDropDownControl(extViewLine, "DataView", Core.Resources.DataViewDefinition, extdvg, True, False, True, True, 10)

            ' In refresh mode the dropdown only shows the definition already applied to the view
            ' and cannot be changed, because the definition is not re-applied at the end.
            If isRefreshMode Then
                If idv.DVD IsNot Nothing Then
                    mExtendedView.Code = idv.DVD.Name
                ElseIf dvdDefault Then
                    mExtendedView.Code = idv.DataViewGroup
                ElseIf dvds.Count > 0 Then
                    mExtendedView.Code = dvds(0)
                End If

                mExtendedView.IsReadOnly = True
            ElseIf dvdDefault Then
                mExtendedView.Code = idv.DataViewGroup
            ElseIf dvds.Count > 0 Then
                mExtendedView.Code = dvds(0)
            End If
        End If
        ' Changes in the dropdown, handled by mExtendedView_EditValueChanged, have built the
        ' extension controls by the time the dialog closes, so their values can be read here.
        If MyBase.ShowDialog Then
            ApplyParams(useParamValues, isRefreshMode)
            Dim dvd As DataViewDefinition = Nothing
            If isRefreshMode Then
                ' In refresh mode only the extension values of the view's current definition are
                ' refreshed; dvd stays Nothing, and the definition is not re-applied below.
                If idv.DVD IsNot Nothing Then
                    ApplyParams(idv.DVD)
                End If
            Else

                If dvFound Then
                    ' AndAlso binds tighter than OrElse, so a definition is loaded when
                    ' AlwaysUseDataViewDefinition and dvdDefault are both set, or when the chosen
                    ' code is not the group name. Choosing the group name otherwise leaves dvd as
                    ' Nothing, which is then passed on to ApplyDataViewDefinition.
                    If mExtendedView IsNot Nothing AndAlso (AlwaysUseDataViewDefinition AndAlso dvdDefault OrElse mExtendedView.Code <> idv.DataViewGroup) Then
                        dvd = getDVD(mExtendedView.Code)
                        ApplyParams(dvd)
                    End If
                ElseIf dvds IsNot Nothing AndAlso dvds.Count > 0 Then
                    dvd = getDVD(dvds(0))
                    ApplyParams(dvd)
                End If
            End If

            ' The column tab exists only if a subclass called AddColumnsSelectionTab; the current
            ' grid state is copied into CurrentDVS and the Id is reset to 0 before it is applied.
            If ColumnsSelectionControl IsNot Nothing Then
                ColumnsSelectionControl.Fill(CurrentDVS)
                CurrentDVS.Id = 0
                idv.ApplySettings(CurrentDVS)
                ' With value storing allowed, the checkbox decides whether these column settings
                ' are written to the database or removed from it.
                If AllowStoreValues Then
                    If StoreValuesIsChecked Then
                        CurrentDVS.StoreInDB(HostingEnvironment.BOS)
                    Else
                        CurrentDVS.RemoveFromDB(HostingEnvironment.BOS)
                    End If
                End If
            End If

            If Not isRefreshMode Then
                idv.ApplyDataViewDefinition(dvd)
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Fills dvd.DialogExtention.Values from the dialog. The dictionary is created or emptied
    ''' first, so it never keeps values from an earlier run. It is filled only if controls were
    ''' built for this definition, meaning it is listed in dvdLGs.
    ''' </summary>
    Private Sub ApplyParams(dvd As DataViewDefinition)
        If dvd?.DialogExtention IsNot Nothing AndAlso dvdLGs IsNot Nothing Then
            If dvd.DialogExtention.Values Is Nothing Then
                dvd.DialogExtention.Values = New Dictionary(Of String, Object)
            Else
                dvd.DialogExtention.Values.Clear()
            End If
            If dvdLGs.ContainsKey(dvd.Name) Then
                For Each uiel As UIElement In dvd.DialogExtention.Elements
                    ApplyParams(uiel, dvd)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks the element tree: fields are read from the control named definition_field and stored
    ''' under the bare field name, which is the key getParamValue later looks up; groups are walked
    ''' recursively. Values.Add raises an exception if two fields share a name.
    ''' </summary>
    Private Sub ApplyParams(el As UIElement, dvd As DataViewDefinition)
        Dim uif As UIField = TryCast(el, UIField)

        If Not IsNothing(uif) Then
            Dim key As String = dvd.Name & "_" & uif.Name
            dvd.DialogExtention.Values.Add(uif.Name, Me.Value(key))
            Return
        End If
        Dim uig As UIGroup = TryCast(el, UIGroup)
        If Not IsNothing(uig) Then
            For Each subEl As UIElement In uig.Elements
                ApplyParams(subEl, dvd)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Skips the rebuild when the selection matches what is shown: the group name while no
    ''' definition is current, or the current definition's name. Errors are passed to the host's
    ''' error handler rather than thrown out of the event.
    ''' </summary>
    Private Sub mExtendedView_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles mExtendedView.EditValueChanged
        Try
            If CurrentDVD Is Nothing Then
                If mExtendedView.Code = idv.DataViewGroup Then Exit Sub
            Else
                If CurrentDVD.Name = mExtendedView.Code Then Exit Sub
            End If

            Dim dvd As DataViewDefinition = getDVD(mExtendedView.Code)
            Me.ChangeUI(dvd)
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Switches the visible extension area to dvd. The previous group is collapsed rather than
    ''' removed, while the previous definition's field controls are removed by name. A definition
    ''' with no extension elements becomes current with no group shown.
    ''' </summary>
    Private Sub ChangeUI(dvd As DataViewDefinition)
        If dvdLGs Is Nothing Then
            dvdLGs = New Dictionary(Of String, LayoutGroup)
        End If
        If dvd Is Nothing Then
            If CurrentDVDLG IsNot Nothing Then CurrentDVDLG.Visibility = Windows.Visibility.Collapsed
            CurrentDVDLG = Nothing
            If CurrentDVD IsNot Nothing Then
                RemoveOldControls(CurrentDVD.Name)
            End If
            CurrentDVD = Nothing
        Else
            If CurrentDVDLG IsNot Nothing Then CurrentDVDLG.Visibility = Windows.Visibility.Collapsed
            If CurrentDVD IsNot Nothing Then
                ' Changing to another definition removes the old controls and also empties the
                ' dvdLGs cache, so that definition's group is built again if it is selected later.
                If CurrentDVD.Name <> dvd.Name Then
                    RemoveOldControls(CurrentDVD.Name)
                    CurrentDVDLG = Nothing
                End If
            End If
            If dvd.DialogExtention Is Nothing OrElse dvd.DialogExtention.Elements Is Nothing OrElse dvd.DialogExtention.Elements.Count = 0 Then
                CurrentDVD = dvd
                CurrentDVDLG = Nothing
                Exit Sub
            End If

            ' Reuses a group built earlier for this name; otherwise creates a vertical group,
            ' records it and adds one control per element, recursing into nested groups.
            If dvdLGs.ContainsKey(dvd.Name) Then
                CurrentDVDLG = dvdLGs(dvd.Name)
            Else
                CurrentDVDLG = AddVerticalLayoutGroup()
                dvdLGs.Add(dvd.Name, CurrentDVDLG)
                For Each uiel As UIElement In dvd.DialogExtention.Elements
                    AddExtensionControl(CurrentDVDLG, uiel, dvd)
                Next
            End If

            CurrentDVD = dvd
            CurrentDVDLG.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Empties the whole group cache before removing controls; the old definition comes from
    ''' getDVD's cache, so no database read is needed if it was loaded before.
    ''' </summary>
    Private Sub RemoveOldControls(oldDVDName As String)
        dvdLGs.Clear()

        If Not String.IsNullOrWhiteSpace(oldDVDName) Then
            Dim oldDVD As DataViewDefinition = getDVD(oldDVDName)
            If oldDVD IsNot Nothing AndAlso
               oldDVD.DialogExtention IsNot Nothing AndAlso
               oldDVD.DialogExtention.Elements IsNot Nothing Then
                For Each uiel As UIElement In oldDVD.DialogExtention.Elements
                    RemoveExtensionControlFromDialog(uiel, oldDVDName)
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Removes the control named dvdName_field for each field, descending into groups, using the
    ''' same name AddExtensionControl gave it.
    ''' </summary>
    Private Sub RemoveExtensionControlFromDialog(el As UIElement, dvdName As String)
        Dim uif As UIField = TryCast(el, UIField)
        If Not IsNothing(uif) Then
            RemoveUIElement(dvdName & "_" & uif.Name)
            Return
        End If
        Dim uig As UIGroup = TryCast(el, UIGroup)
        If Not IsNothing(uig) Then
            For Each uiel As UIElement In uig.Elements
                RemoveExtensionControlFromDialog(uiel, dvdName)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Creates the control for one element. Fields get a control whose type depends on their
    ''' DataItem type and whose name is the definition name, an underscore and the field name.
    ''' Groups become nested horizontal or vertical layout groups. A DataItem of any other type adds
    ''' no control.
    ''' </summary>
    Private Sub AddExtensionControl(container As LayoutGroup, el As UIElement, dvd As DataViewDefinition)
        Dim uif As UIField = TryCast(el, UIField)

        If Not IsNothing(uif) Then
            ' The uniqueness check receives the bare field name, while the control itself is
            ' registered under the prefixed name built on the next line.
            CheckControlExistence(uif.Name) 'для проверки уникальности
            Dim Name As String = dvd.Name & "_" & uif.Name
            Dim HorizontalAlignment As Windows.HorizontalAlignment
            ' Converts the metadata alignment to the WPF enum; it is used only by the dropdown
            ' comment controls below.
            Select Case uif.HorizontalAlignment
                Case QuataVik.Core.MetaData.HorizontalAlignment.Stretch
                    HorizontalAlignment = Windows.HorizontalAlignment.Stretch
                Case QuataVik.Core.MetaData.HorizontalAlignment.Left
                    HorizontalAlignment = Windows.HorizontalAlignment.Left
                Case QuataVik.Core.MetaData.HorizontalAlignment.Right
                    HorizontalAlignment = Windows.HorizontalAlignment.Right
                Case QuataVik.Core.MetaData.HorizontalAlignment.Center
                    HorizontalAlignment = Windows.HorizontalAlignment.Center
            End Select
            Dim Caption As String
            ' A hidden caption gives an empty label; a blank field caption falls back to the data
            ' item's caption.
            If uif.HideCaption Then
                Caption = String.Empty
            Else
                If String.IsNullOrWhiteSpace(uif.Caption) Then
                    Caption = uif.DataItem.Caption
                Else
                    Caption = uif.Caption
                End If
            End If
            Dim defaultVal As Object = Nothing
            ' With useParamValues, the start value comes from the values stored in idv.DVD under
            ' the bare field name, whichever definition dvd is being built; a missing value falls
            ' back to the data item default.
            If useParamValues Then
                defaultVal = getParamValue(uif.Name)
                If defaultVal Is Nothing Then defaultVal = uif.DataItem.DefaultValue
            Else
                defaultVal = uif.DataItem.DefaultValue
            End If

            If TypeOf uif.DataItem Is StringDataItem Then
                Dim sdi As StringDataItem = uif.DataItem
                If uif.DropDownItem Is Nothing Then
                    DirectCast(AddStringControl(container, Name, Caption, sdi.Length, sdi.Required, uif.StoreValue), DevExpress.Xpf.Editors.TextEditBase).Text = defaultVal
                Else
                    ' The lookup list is the data view of the dropdown item's group; when the item
                    ' names a definition other than the group itself, that definition is loaded
                    ' and applied unless it is marked default.
                    Dim dv As IDataView = HostingEnvironment.DataView(uif.DropDownItem.Group, True)
                    If uif.DropDownItem.Group <> uif.DropDownItem.Name Then
                        Dim ddvd As DataViewDefinition = QuataVik.Core.MetaData.DataViewDefinition.LoadFromDB(uif.DropDownItem.Group, uif.DropDownItem.Name, HostingEnvironment.BOS)
                        If ddvd IsNot Nothing AndAlso Not ddvd.IsDefault Then dv.ApplyDataViewDefinition(ddvd)
                    End If
                    ' The flags decide the control kind, checked in this order: a dropdown with a
                    ' comment, then a multi-select list, otherwise a plain code dropdown; the
                    ' start value goes to Text, SelectedString or Code respectively.
                    If uif.DropDownItem.IsDropDownComment Then
                        Dim dropDownCommentControl As DropDownCommentControl = AddDropDownCommentControl(container, Name, Caption, dv, sdi.Required, uif.StoreValue, sdi.Length, HorizontalAlignment)
                        dropDownCommentControl.IsTextEditable = uif.DropDownItem.IsTextEditable
                        dropDownCommentControl.Text = defaultVal
                    ElseIf uif.DropDownItem.IsMultiSelect Then
                        Dim multiselectDropDownControl As MultiSelectDropDownControl = AddMultiSelectDropDownControl(container, Name, Caption, dv, sdi.Required, uif.StoreValue)
                        multiselectDropDownControl.SelectedString = defaultVal
                    Else
                        Dim dropdownControl As DropDownControl = AddDropDownControl(container, Name, Caption, dv, sdi.Required, False, uif.StoreValue, True, sdi.Length)
                        dropdownControl.CheckValue = uif.DropDownItem.CheckValue
                        dropdownControl.ShowComment = uif.DropDownItem.ShowComment
                        dropdownControl.Code = defaultVal
                    End If
                End If

            ElseIf TypeOf uif.DataItem Is TreeNodeDataItem Then
                Dim tndi As TreeNodeDataItem = uif.DataItem
                ' Tree fields always get a tree-nodes lookup, with or without a dropdown item; the
                ' comment variant is sized by the tree's CaptionLen and the plain dropdown by its
                ' CodeLen.
                Dim dv As IDataView = New QuataVik.Core.UI.Directories.TreeNodesDataView(tndi.Tree, "", True, True, True, False, True)

                If uif.DropDownItem IsNot Nothing AndAlso uif.DropDownItem.IsDropDownComment Then
                    Dim dropDownCommentControl As DropDownCommentControl = AddDropDownCommentControl(container, Name, Caption, dv, tndi.Required, uif.StoreValue, tndi.Tree.CaptionLen, HorizontalAlignment)
                    dropDownCommentControl.IsTextEditable = uif.DropDownItem.IsTextEditable
                    dropDownCommentControl.Text = defaultVal
                ElseIf uif.DropDownItem IsNot Nothing AndAlso uif.DropDownItem.IsMultiSelect Then
                    Dim multiselectDropDownControl As MultiSelectDropDownControl = AddMultiSelectDropDownControl(container, Name, Caption, dv, tndi.Required, uif.StoreValue)
                    multiselectDropDownControl.SelectedString = defaultVal
                Else
                    Dim dropdownControl As DropDownControl = AddDropDownControl(container, Name, Caption, dv, tndi.Required, False, uif.StoreValue, True, tndi.Tree.CodeLen)
                    If uif.DropDownItem IsNot Nothing Then
                        dropdownControl.CheckValue = uif.DropDownItem.CheckValue
                        dropdownControl.ShowComment = uif.DropDownItem.ShowComment
                    End If
                    dropdownControl.Code = defaultVal
                End If

            ElseIf TypeOf uif.DataItem Is NumberDataItem Then
                Dim ndi As NumberDataItem = DirectCast(uif.DataItem, NumberDataItem)
                Dim numControl As PopupCalcEditExt = AddNumericControl(container, Name, Caption, ndi.Length, ndi.Precision, ndi.Required, ndi.AllowNegativeNumbers, ndi.UseCurrencyFormat, uif.StoreValue)
                numControl.Value = defaultVal

            ElseIf TypeOf uif.DataItem Is DateDataItem Then
                Dim ddi As DateDataItem = uif.DataItem
                Dim dControl As DateEditControl = AddDateControl(container, Name, Caption, ddi.UseLongDate, ddi.Required, uif.StoreValue)
                ' The date is set only when a start value exists, because CDate would fail on
                ' Nothing.
                If defaultVal IsNot Nothing Then dControl.EditValue = CDate(defaultVal)
            ElseIf TypeOf uif.DataItem Is TimeDataItem Then
                Dim tdi As TimeDataItem = uif.DataItem
                Dim timeEdit As TimeEditControl = AddTimeControl(container, Name, Caption, tdi.ShowSeconds, tdi.Required, uif.StoreValue)
                timeEdit.EditValue = CStr(defaultVal)
            ElseIf TypeOf uif.DataItem Is BooleanDataItem Then
                Dim bdi As BooleanDataItem = uif.DataItem
                Dim cb As CheckEditExt = AddBooleanControl(container, Name, Caption, uif.StoreValue, False)
                ' The start value is assigned directly to IsChecked, so it must convert to a
                ' Boolean or be Nothing.
                cb.IsChecked = defaultVal
            End If

            Return
        End If
        Dim uig As UIGroup = TryCast(el, UIGroup)
        If Not IsNothing(uig) Then
            Dim lg As LayoutGroup

            ' Recurses with the new group as container, so nesting in the metadata becomes nesting
            ' in the layout.
            If uig.isHorisontal Then
                lg = AddHorizontalLayoutGroup(container, , uig.Caption)
            Else
                lg = AddVerticalLayoutGroup(container, , uig.Caption)
            End If
            For Each subEl As UIElement In uig.Elements
                AddExtensionControl(lg, subEl, dvd)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when the view has no definition, no extension, no stored values or no entry
    ''' for the name; the caller then uses the data item default.
    ''' </summary>
    Private Function getParamValue(controlName As String) As Object
        If idv.DVD IsNot Nothing Then
            Dim dde As DataViewDialogExtention = idv.DVD.DialogExtention
            If dde IsNot Nothing AndAlso dde.Values IsNot Nothing AndAlso dde.Values.ContainsKey(controlName) Then
                Return dde.Values(controlName)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads a definition of idv.DataViewGroup on first request and caches it, including a Nothing
    ''' result, so later calls for the same name never hit the database again.
    ''' </summary>
    Private Function getDVD(dvdName As String) As DataViewDefinition
        If dvds Is Nothing Then
            dvds = New Dictionary(Of String, DataViewDefinition)
        End If
        If dvds.ContainsKey(dvdName) Then
            Return dvds(dvdName)
        Else
            Dim dvd As DataViewDefinition = Nothing

            dvd = DataViewDefinition.LoadFromDB(idv.DataViewGroup, dvdName, HostingEnvironment.BOS)

            dvds.Add(dvdName, dvd)
            Return dvd
        End If
    End Function

    ''' <summary>
    ''' After the base storage, adds the extension fields marked StoreValue for the definition shown
    ''' now; fields of other definitions are not stored.
    ''' </summary>
    Public Overrides Sub OnStoreValues(storage As Dictionary(Of String, String))
        MyBase.OnStoreValues(storage)

        If CurrentDVDLG IsNot Nothing Then
            For Each uiel As UIElement In CurrentDVD.DialogExtention.Elements
                StoreExtendedValue(storage, uiel)
            Next
        End If

    End Sub
    ''' <summary>
    ''' MoveValue with True copies from the control named CurrentDVD_field into storage; groups are
    ''' walked recursively.
    ''' </summary>
    Private Sub StoreExtendedValue(storage As Dictionary(Of String, String), el As UIElement)
        Dim uif As UIField = TryCast(el, UIField)

        If Not IsNothing(uif) Then
            If uif.StoreValue Then 'значение должно сохраняться
                Dim Name As String = CurrentDVD.Name & "_" & uif.Name
                MoveValue(GetUIElement(Name), storage, True)
            End If
            Return
        End If

        Dim uig As UIGroup = TryCast(el, UIGroup)

        If Not IsNothing(uig) Then
            For Each uiel As UIElement In uig.Elements
                StoreExtendedValue(storage, uiel)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Restores extension fields after the base values, again only for the definition shown now.
    ''' </summary>
    Public Overrides Sub OnLoadValues(storage As Dictionary(Of String, String))
        MyBase.OnLoadValues(storage)

        If CurrentDVDLG IsNot Nothing Then
            For Each uiel As UIElement In CurrentDVD.DialogExtention.Elements
                LoadExtendedValue(storage, uiel)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Mirror of StoreExtendedValue: MoveValue with False copies from storage into the control.
    ''' </summary>
    Private Sub LoadExtendedValue(storage As Dictionary(Of String, String), el As UIElement)
        Dim uif As UIField = TryCast(el, UIField)

        If Not IsNothing(uif) Then
            If uif.StoreValue Then 'значение должно сохраняться
                Dim Name As String = CurrentDVD.Name & "_" & uif.Name
                MoveValue(GetUIElement(Name), storage, False)
            End If
            Return
        End If

        Dim uig As UIGroup = TryCast(el, UIGroup)

        If Not IsNothing(uig) Then
            For Each uiel As UIElement In uig.Elements
                LoadExtendedValue(storage, uiel)
            Next
        End If
    End Sub


#Region "ColumnsTab"
    ''' <summary>
    ''' Column settings grid; it and the options menu exist only after AddColumnsSelectionTab, and
    ''' the menu parts only when AllowStoreValues is true.
    ''' </summary>
    Private WithEvents ColumnsSelectionControl As DataViewColumnsSelectionControl
    Private WithEvents OptionsButton As System.Windows.Controls.Button

    Private WithEvents OptionsPopupMenu As PopupMenu

    Private WithEvents BarButtonSaveAs As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonManageViews As DevExpress.Xpf.Bars.BarButtonItem
    Private WithEvents BarButtonEditView As DevExpress.Xpf.Bars.BarButtonItem

    Private BarSubItemAvailableViews As BarSubItem
    ''' <summary>
    ''' Menu buttons for saved column settings, reused by position across menu refreshes so each
    ''' keeps its single click handler.
    ''' </summary>
    Private AvailableViews As List(Of BarButtonItem)
    ''' <summary>
    ''' Saved column settings for this view and group; the load submenu is built from it.
    ''' </summary>
    Private dvsList As List(Of DataViewSettings)
    Private CurrentDVS As DataViewSettings
    Public Property AlwaysUseDataViewDefinition As Boolean
    ''' <summary>
    ''' Adds the Columns tab to tc and returns it. The tab's maximum size and size follow the given
    ''' layout groups when passed, otherwise it is fixed at 400 by 300. The columns grid is set up
    ''' from the default settings stored in the database.
    ''' </summary>
    Public Function AddColumnsSelectionTab(tc As DevExpress.Xpf.Core.DXTabControl, lgBindWidth As LayoutGroup, lgBindHeight As LayoutGroup) As LayoutGroup
        Dim ColumnsTab As LayoutGroup = AddTabedGroup(tc, Core.Resources.Columns)
        If lgBindWidth IsNot Nothing Then
            Dim mbnd As System.Windows.Data.Binding = New System.Windows.Data.Binding("ActualWidth")
            mbnd.Source = lgBindWidth
            ColumnsTab.SetBinding(System.Windows.FrameworkElement.MaxWidthProperty, mbnd)
            BindWidth(ColumnsTab, lgBindWidth)
        Else
            ColumnsTab.Width = 400
        End If
        If lgBindHeight IsNot Nothing Then
            Dim mbnd As System.Windows.Data.Binding = New System.Windows.Data.Binding("ActualHeight")
            mbnd.Source = lgBindHeight
            ColumnsTab.SetBinding(System.Windows.FrameworkElement.MaxHeightProperty, mbnd)
            BindHeight(ColumnsTab, lgBindHeight)
        Else
            ColumnsTab.Height = 300
        End If
        ColumnsSelectionControl = New DataViewColumnsSelectionControl
        ColumnsSelectionControl.idv = idv
        CurrentDVS.LoadDefaultFromDB(HostingEnvironment.BOS)
        ' The grid and this window share the same CurrentDVS instance, so loading into CurrentDVS
        ' and calling Configure updates the grid.
        ColumnsSelectionControl.DVS = CurrentDVS
        ColumnsSelectionControl.Configure()

        ColumnsTab.Children.Add(ColumnsSelectionControl)

        ' The options button and its menu appear only when values may be stored.
        If Me.AllowStoreValues Then

            Dim line As LayoutGroup = ButtonsContainer()
            Dim lg As LayoutItemWithRequired = Me.AddLayoutItem(line, "")
            lg.HorizontalAlignment = Windows.HorizontalAlignment.Right

            OptionsButton = New System.Windows.Controls.Button
            OptionsButton.UseLayoutRounding = True
            OptionsButton.IsTabStop = False

            lg.Content = OptionsButton
            OptionsButton.ToolTip = Core.Resources.Options & " (Ctrl+O)"

            Dim Image As System.Windows.Media.ImageSource = GetImage("options_16.png")
            Dim imageCtrl As New System.Windows.Controls.Image
            imageCtrl.Source = Image
            imageCtrl.Width = 16
            imageCtrl.Height = 16
            Dim sp As New StackPanel
            sp.Orientation = System.Windows.Controls.Orientation.Horizontal
            sp.Children.Add(imageCtrl)
            ' Negative side margins offset the button's inner padding so the 16 pixel icon fits a
            ' narrow button.
            sp.Margin = New System.Windows.Thickness(-7, 0, -7, 0)
            OptionsButton.Content = sp

            BarButtonSaveAs = New DevExpress.Xpf.Bars.BarButtonItem With {.Content = Core.Resources.SaveAs, .Glyph = GetImage("save_as_16.png")}
            ' Bar items are registered with the BarManager once; RefreshOptionsPopupMenu only
            ' creates new links to them.
            BarManager.Items.Add(BarButtonSaveAs)

            BarButtonManageViews = New DevExpress.Xpf.Bars.BarButtonItem With {.Content = Core.Resources.ManageDataViewSettings}
            BarManager.Items.Add(BarButtonManageViews)

            BarButtonEditView = New DevExpress.Xpf.Bars.BarButtonItem With {.Content = Core.Resources.EditViewSetting}
            BarManager.Items.Add(BarButtonEditView)

            BarSubItemAvailableViews = New DevExpress.Xpf.Bars.BarSubItem With {.Content = Core.Resources.LayoutLoad}
            BarManager.Items.Add(BarSubItemAvailableViews)

            AvailableViews = New List(Of BarButtonItem)
            OptionsPopupMenu = New PopupMenu
            dvsList = DataViewSettings.LoadDataViewSettings(HostingEnvironment.BOS, idv.Name, idv.DataViewGroup)
            RefreshOptionsPopupMenu()
        End If
        Return ColumnsTab
    End Function
    ''' <summary>
    ''' Rebuilds the popup menu links. Save As and Edit are always present; Manage and the load
    ''' submenu appear only when saved settings exist.
    ''' </summary>
    Private Sub RefreshOptionsPopupMenu()
        OptionsPopupMenu.ItemLinks.Clear()
        Dim Link As DevExpress.Xpf.Bars.BarItemLink
        Link = BarButtonSaveAs.CreateLink()
        OptionsPopupMenu.ItemLinks.Add(Link)
        Link = BarButtonEditView.CreateLink()
        OptionsPopupMenu.ItemLinks.Add(Link)

        If dvsList.Count <> 0 Then
            Link = BarButtonManageViews.CreateLink()
            OptionsPopupMenu.ItemLinks.Add(Link)
            Link = BarSubItemAvailableViews.CreateLink()
            OptionsPopupMenu.ItemLinks.Add(Link)

            BarSubItemAvailableViews.ItemLinks.Clear()
            ' Tags are cleared first so buttons beyond the current list carry no stale Id.
            ' Example: with three buttons and two saved settings, the first two get new captions
            ' and Ids, and the third keeps a Nothing tag and gets no link.
            For Each bt As BarButtonItem In AvailableViews
                bt.Tag = Nothing
            Next
            Dim i As Integer = 0
            For Each dvs As DataViewSettings In dvsList
                If i < AvailableViews.Count Then
                    Dim bi As DevExpress.Xpf.Bars.BarButtonItem = AvailableViews(i)
                    bi.Content = dvs.Caption
                    bi.Tag = dvs.Id
                Else
                    Dim bi As New DevExpress.Xpf.Bars.BarButtonItem With {.Content = dvs.Caption}
                    bi.Tag = dvs.Id
                    AddHandler bi.ItemClick, AddressOf LoadAndConfigureDataViewSetting
                    AvailableViews.Add(bi)
                End If
                Link = AvailableViews(i).CreateLink()
                BarSubItemAvailableViews.ItemLinks.Add(Link)
                i = i + 1
            Next
        End If

    End Sub

    Private Sub OptionsButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OptionsButton.Click
        OptionsButtonClick()
    End Sub
    Private Sub OptionsButtonClick()
        Try
            OptionsPopupMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
            OptionsPopupMenu.PlacementTarget = OptionsButton
            OptionsPopupMenu.IsOpen = True
        Catch ex As Exception
            HostingEnvironment.ErrorHandler(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Drops the references to the load-menu buttons when the window closes.
    ''' </summary>
    Private Sub DataViewParametersDialogWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If AvailableViews IsNot Nothing Then
            AvailableViews.Clear()
        End If
    End Sub
    Private Sub DialogWindow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        ' Requires Control alone, so Ctrl+Shift+O is ignored; OptionsButton is Nothing unless the
        ' columns tab was added with storing allowed.
        If e.Key = System.Windows.Input.Key.O AndAlso System.Windows.Input.Keyboard.Modifiers = System.Windows.Input.ModifierKeys.Control AndAlso OptionsButton IsNot Nothing Then
            OptionsButtonClick()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Click handler of each load button: the Tag holds the settings Id, which is loaded into the
    ''' shared CurrentDVS before the grid is reconfigured from it.
    ''' </summary>
    Private Sub LoadAndConfigureDataViewSetting(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim bt As DevExpress.Xpf.Bars.BarButtonItem = sender
            Dim dvsId As Short = bt.Tag
            Dim dvsCaption As String = bt.Content

            CurrentDVS.LoadFromDB(HostingEnvironment.BOS, dvsId)
            ColumnsSelectionControl.Configure()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Asks for a name, prefilled with the window title and checked against existing captions, then
    ''' saves the current grid state as a new settings record and adds it to the menu.
    ''' </summary>
    Private Sub BarButtonSaveAs_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles BarButtonSaveAs.ItemClick
        Dim NewLayoutWindow As New DialogWindow
        NewLayoutWindow.Owner = Me
        NewLayoutWindow.Title = Core.Resources.DataViewDefinition & Core.Resources.CaptionNew
        DirectCast(NewLayoutWindow.AddStringControl("LayoutCaption", Core.Resources.Name, 50, True), DevExpress.Xpf.Editors.BaseEdit).EditValue = Title
        AddHandler NewLayoutWindow.WindowValidation, AddressOf LayoutWindowEditValidation
        If NewLayoutWindow.ShowDialog Then

            Dim LayoutCaption As String = CStr(NewLayoutWindow.Value("LayoutCaption")).Trim

            If ColumnsSelectionControl IsNot Nothing Then
                ColumnsSelectionControl.Fill(CurrentDVS)
                ' A clone is saved, so the settings object previously held stays unchanged; the
                ' grid is pointed at the clone so later edits go to the new record.
                CurrentDVS = CurrentDVS.Clone
                ColumnsSelectionControl.DVS = CurrentDVS
                ' Id is set to -1 before storing, unlike the 0 used when ShowDialog applies
                ' settings.
                CurrentDVS.Id = -1
                CurrentDVS.Caption = LayoutCaption
                CurrentDVS.StoreInDB(HostingEnvironment.BOS)
                dvsList.Add(CurrentDVS)
                RefreshOptionsPopupMenu()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Builds a temporary settings object with this view's name, group and the typed caption only
    ''' to ask the database whether that caption exists; if it does, the user is told and validation
    ''' fails.
    ''' </summary>
    Private Sub LayoutWindowEditValidation(dialog As DialogWindow, args As DialogWindowValidationArgs)
        Dim nName As String = CStr(dialog.Value("LayoutCaption")).Trim
        Dim NDVS As New DataViewSettings(idv.Name, idv.DataViewGroup) With {.Caption = nName}
        If NDVS.ExistsDuplicateCaption(HostingEnvironment.BOS) Then
            MessageBox.Show(String.Format(Core.Resources.LayoutDuplicate, nName))
            args.isValid = False
        End If
    End Sub

    Private Sub BarButtonManageViews_Click(sender As Object, e As Windows.RoutedEventArgs) Handles BarButtonManageViews.ItemClick

        ' The management window is handed dvsList, and the menu is rebuilt from that list after it
        ' is confirmed.
        Dim dataView As New DataViewManage With {.Owner = Me, .idv = idv, .dvsList = dvsList}
        dataView.FillViewNames()
        If dataView.ShowDialog Then
            RefreshOptionsPopupMenu()
        End If
    End Sub

    Private Sub BarButtonEditView_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles BarButtonEditView.ItemClick
        ' The grid's current state is copied into CurrentDVS first so the settings window edits
        ' what the user sees; on OK the grid is rebuilt from the edited object.
        ColumnsSelectionControl.Fill(CurrentDVS)
        Dim settingsWindow As New DataViewSettingsWindow(idv, Me, CurrentDVS, True)
        If settingsWindow.ShowDialog Then
            ColumnsSelectionControl.Configure()
        End If
    End Sub
    ''' <summary>
    ''' Copies the data view's current sort columns, with name and direction, into
    ''' CurrentDVS.SortOrder, adding to whatever entries it already holds.
    ''' </summary>
    Private Sub ColumnsSelectionControl_ResetClick() Handles ColumnsSelectionControl.ResetClick
        For Each srt As DataViewColumnSorting In idv.Columns.SortOrder
            CurrentDVS.SortOrder.Add(New ColumnOrder() With {.Name = srt.Column.Name, .Descending = srt.Descending})
        Next

    End Sub
#End Region

End Class

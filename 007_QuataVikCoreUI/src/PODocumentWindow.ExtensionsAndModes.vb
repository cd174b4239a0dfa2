' Builds and manages the document window's metadata-driven extension fields, print and export
' ribbon, saved layout, and mode-dependent command states. Extension definitions are walked
' recursively: tabs and groups become layout containers, and fields become typed editors. Each
' editor is registered with ExtensionManager, which then handles loading, filling, defaults and
' read-only state. Window size, ribbon state and GridMode are read from and written to the current
' user's registry, with fixed defaults when no key exists. The mode hooks (OnNew, OnEdit, OnView,
' the RS commands) all end in MakeWindowTitle, which recomputes button availability, status text
' and the stored operation context from IsReadOnly and the document's state.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows.Media
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports DevExpress.Xpf.LayoutControl
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports QuataVik.Core.Workflow
Imports DevExpress.Xpf.NavBar
Imports QuataVik.Core.SharedTypes
Imports System.Collections.Generic
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.Spreadsheet
Imports DevExpress.Spreadsheet.Commands
Imports QuataVik.Core.SharedTypes.Enumerations
Imports System.Runtime.CompilerServices

Imports Microsoft.Win32

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    Implements IDocumentWindow


#Region "Extension UiElements"

#Region "Add Extension UiElements"
    ''' <summary>
    ''' Builds untabbed extension fields. Each top-level element goes in with no parent group, so
    ''' AddLayoutGroup and AddLayoutItem receive Nothing as the container. A Nothing definition adds
    ''' nothing.
    ''' </summary>
    Protected Sub ConstructExtensionUI(ByVal documentExtensionDef As DocumentExtensionDefinition)
        If (documentExtensionDef IsNot Nothing) Then
            For Each ue In documentExtensionDef.Elements
                AddExtensionUIElement(ue, Nothing)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Puts each extension tab into an existing tab page when one matches, otherwise into a new
    ''' page. Nothing happens when the definition is Nothing or has no tabs.
    ''' </summary>
    Protected Sub ConstructExtensionTabedUI(ByVal documentExtensionDef As DocumentExtensionDefinition, ByVal tabControl As DXTabControl)
        If documentExtensionDef IsNot Nothing AndAlso documentExtensionDef.Tabs.Count > 0 Then
            ' tabControl is ByVal, so a control created here is used only inside this call. The
            ' caller's reference stays Nothing.
            If tabControl Is Nothing Then tabControl = AddTabControl(Nothing)

            For Each uiTab In documentExtensionDef.Tabs

                Dim tabedGroup As LayoutGroup = Nothing

                ' A tab page is reused when its Name equals the tab's CaptionId after trimming
                ' both. Blank names never match, so each blank-id tab gets its own new page. For
                ' example, a page named "Main " matches a CaptionId of " Main".
                For Each tabItem In Me.TabControls
                    If Not String.IsNullOrWhiteSpace(tabItem.Name) AndAlso Not String.IsNullOrWhiteSpace(uiTab.CaptionId) AndAlso tabItem.Name.Trim = uiTab.CaptionId.Trim Then
                        ' Reused pages are assumed to hold a LayoutControl as their content; any
                        ' other content throws an InvalidCastException here.
                        tabedGroup = DirectCast(tabItem.Content, LayoutControl)
                        Exit For
                    End If
                Next

                If tabedGroup Is Nothing Then
                    tabedGroup = AddTabedGroup(tabControl, uiTab.Caption, "")
                End If

                For Each element In uiTab.Elements
                    AddExtensionUIElement(element, tabedGroup)
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Recursively turns one metadata element into layout. Groups become nested LayoutGroups whose
    ''' children are added into them. Fields become editors in headerLayoutGroup. Any other element
    ''' type is skipped.
    ''' </summary>
    Private Sub AddExtensionUIElement(ByVal headerUIElement As QuataVik.Core.MetaData.UIElement, ByVal headerLayoutGroup As LayoutGroup)
        Dim elementGroup As LayoutGroup = Nothing
        If TypeOf headerUIElement Is UIGroup Then
            With DirectCast(headerUIElement, UIGroup)
                ' A blank caption gives a frameless Group view; any caption gives a GroupBox.
                ' isHorisontal picks the stacking orientation of the children.
                elementGroup = AddLayoutGroup(headerLayoutGroup, If(String.IsNullOrWhiteSpace(.Caption), LayoutGroupView.Group, LayoutGroupView.GroupBox), If(.isHorisontal, Orientation.Horizontal, Orientation.Vertical), .Caption)
                elementGroup.IsCollapsible = .IsCollapsible
                elementGroup.IsCollapsed = .IsCollapsed
                For Each element In .Elements
                    AddExtensionUIElement(element, elementGroup)
                Next
            End With

        ElseIf TypeOf headerUIElement Is UIField Then
            Dim field As UIField = DirectCast(headerUIElement, UIField)
            AddExtensionFieldControl(field, headerLayoutGroup)
        End If

        ' Tabs are valid only at the top level, where ConstructExtensionTabedUI handles them. A
        ' tab reaching this recursion trips the assertion in debug builds only; release builds
        ' just skip it.
        Debug.Assert(Not TypeOf headerUIElement Is UITab)
    End Sub
    ''' <summary>
    ''' Creates the editor that matches the field's data item type and registers it with
    ''' ExtensionManager, together with the item and its ReadOnlySource. Types are tested in order:
    ''' string, tree node, number, date, time, boolean. Each branch returns, so only one editor is
    ''' made, and an unmatched type creates nothing.
    ''' </summary>
    Private Sub AddExtensionFieldControl(ByVal uf As UIField, ByVal lg As LayoutGroup)
        Dim item As DataItem = uf.DataItem

        Dim alignment As Windows.HorizontalAlignment
        ' Any value not listed keeps the enum default, Left.
        Select Case uf.HorizontalAlignment
            Case QuataVik.Core.MetaData.HorizontalAlignment.Stretch
                alignment = Windows.HorizontalAlignment.Stretch
            Case QuataVik.Core.MetaData.HorizontalAlignment.Left
                alignment = Windows.HorizontalAlignment.Left
            Case QuataVik.Core.MetaData.HorizontalAlignment.Right
                alignment = Windows.HorizontalAlignment.Right
            Case QuataVik.Core.MetaData.HorizontalAlignment.Center
                alignment = Windows.HorizontalAlignment.Center
        End Select

        ' Caption rule: HideCaption wins and gives an empty caption. Otherwise the field's own
        ' caption is used unless it is blank, in which case the data item's caption is used.
        Dim fieldCaption As String
        If uf.HideCaption Then
            fieldCaption = String.Empty
        Else
            If String.IsNullOrWhiteSpace(uf.Caption) Then
                fieldCaption = item.Caption
            Else
                fieldCaption = uf.Caption
            End If
        End If

        If TypeOf item Is StringDataItem Then
            Dim sdi As StringDataItem = CType(item, StringDataItem)
            ' For strings, a missing DropDownItem means free text; when one is present, a
            ' list-based editor is built instead.
            If uf.DropDownItem Is Nothing Then
                Dim te As TextEditExt = AddStringControl(lg, fieldCaption, sdi.Required, sdi.Length, alignment)

                ' Left-aligned string items get the shared trim handler in addition to the
                ' ControlValueChanged handler that AddStringControl attaches.
                If sdi.LeftAlign Then AddHandler te.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
                ExtensionManager.AddControlToExtensionsList(te, item, uf.ReadOnlySource)
            Else
                ' The list's rows come from the data view named by the drop-down's Group.
                Dim view As IDataView = Settings.HostingEnvironment.DataView(uf.DropDownItem.Group, True)

                ' When Name equals Group, the view is used as returned. When it differs, the named
                ' definition is loaded from the database and applied, but only if it exists and is
                ' not the default.
                If uf.DropDownItem.Group <> uf.DropDownItem.Name Then
                    Dim dataViewDef As DataViewDefinition = DataViewDefinition.LoadFromDB(uf.DropDownItem.Group, uf.DropDownItem.Name, Settings.HostingEnvironment.BOS)
                    If dataViewDef IsNot Nothing AndAlso Not dataViewDef.IsDefault Then view.ApplyDataViewDefinition(dataViewDef)
                End If

                ' If both IsDropDownComment and IsMultiSelect are set, the comment drop-down wins.
                If uf.DropDownItem.IsDropDownComment Then
                    Dim commentDropDown As DropDownCommentControl = AddDropDownCommentControl(lg, fieldCaption, sdi.Required, view, sdi.Length, alignment)
                    commentDropDown.IsTextEditable = uf.DropDownItem.IsTextEditable
                    ExtensionManager.AddControlToExtensionsList(commentDropDown, item, uf.ReadOnlySource)
                ElseIf uf.DropDownItem.IsMultiSelect Then
                    Dim multiSelect As MultiSelectDropDownControl = AddMultiSelectDropDownControl(lg, fieldCaption, sdi.Required, view, alignment)
                    ExtensionManager.AddControlToExtensionsList(multiSelect, item, uf.ReadOnlySource)
                Else
                    Dim dropDown As DropDownControl = AddDropDownControl(lg, fieldCaption, sdi.Required, view, uf.DropDownItem.AllowAdditionButtons, alignment)
                    dropDown.CheckValue = uf.DropDownItem.CheckValue
                    dropDown.ShowComment = uf.DropDownItem.ShowComment
                    ExtensionManager.AddControlToExtensionsList(dropDown, item, uf.ReadOnlySource)
                End If
            End If
            Return
        End If

        If TypeOf item Is TreeNodeDataItem Then
            Dim sdi As TreeNodeDataItem = CType(item, TreeNodeDataItem)

            ' Tree-node fields always draw their list from the item's own tree, never from a
            ' hosting-environment view.
            Dim view As IDataView = New Directories.TreeNodesDataView(sdi.Tree, "", True, True, True, False, True)

            ' For tree nodes, DropDownItem is optional. Without it, the field falls through to a
            ' single-select drop-down.
            If uf.DropDownItem IsNot Nothing AndAlso uf.DropDownItem.IsDropDownComment Then
                Dim commentDropDown As DropDownCommentControl = AddDropDownCommentControl(lg, fieldCaption, sdi.Required, view, sdi.Tree.CaptionLen, alignment)
                commentDropDown.IsTextEditable = uf.DropDownItem.IsTextEditable
                ExtensionManager.AddControlToExtensionsList(commentDropDown, item, uf.ReadOnlySource)
            ElseIf uf.DropDownItem IsNot Nothing AndAlso uf.DropDownItem.IsMultiSelect Then
                Dim multiSelect As MultiSelectDropDownControl = AddMultiSelectDropDownControl(lg, fieldCaption, sdi.Required, view, alignment)
                ExtensionManager.AddControlToExtensionsList(multiSelect, item, uf.ReadOnlySource)
            Else
                ' Here, whether addition buttons are shown comes from the tree data item, not from
                ' DropDownItem as in the string branch.
                Dim dropDown As DropDownControl = AddDropDownControl(lg, fieldCaption, sdi.Required, view, sdi.AllowAdditionButtons, alignment)
                If uf.DropDownItem IsNot Nothing Then
                    dropDown.CheckValue = uf.DropDownItem.CheckValue
                    dropDown.ShowComment = uf.DropDownItem.ShowComment
                End If
                ExtensionManager.AddControlToExtensionsList(dropDown, item, uf.ReadOnlySource)
            End If

            Return
        End If

        If TypeOf item Is NumberDataItem Then
            Dim ndi As NumberDataItem = CType(item, NumberDataItem)
            ' Length, precision, negative-number permission and currency format all come from the
            ' number item, so the metadata fully decides the editor's numeric format.
            Dim numberEditControl As PopupCalcEditExt = AddNumericControl(lg, fieldCaption, ndi.Required, ndi.Length, ndi.Precision, ndi.AllowNegativeNumbers, ndi.UseCurrencyFormat, alignment)
            ExtensionManager.AddControlToExtensionsList(numberEditControl, item, uf.ReadOnlySource)
            Return
        End If

        If TypeOf item Is DateDataItem Then
            Dim ddi As DateDataItem = CType(item, DateDataItem)
            Dim dateEdit As DateEditControl = AddDateControl(lg, fieldCaption, ddi.Required, ddi.UseLongDate, alignment)
            ExtensionManager.AddControlToExtensionsList(dateEdit, item, uf.ReadOnlySource)
            Return
        End If

        If TypeOf item Is TimeDataItem Then
            Dim tdi As TimeDataItem = CType(item, TimeDataItem)
            Dim timeEdit As TimeEditControl = AddTimeControl(lg, fieldCaption, tdi.Required, tdi.ShowSeconds, alignment)
            ExtensionManager.AddControlToExtensionsList(timeEdit, item, uf.ReadOnlySource)
            Return
        End If

        If TypeOf item Is BooleanDataItem Then
            Dim bdi As BooleanDataItem = CType(item, BooleanDataItem)
            Dim booleanCheckEdit As CheckEditExt = AddBooleanControl(lg, fieldCaption, alignment, False)
            ExtensionManager.AddControlToExtensionsList(booleanCheckEdit, item, uf.ReadOnlySource)

            Return
        End If
    End Sub

    ''' <summary>
    ''' Passes the read-only switch to ExtensionManager, which acts on every extension control
    ''' registered by AddExtensionFieldControl.
    ''' </summary>
    Protected Sub SetExtensionUIReadOnly(ByVal isReadOnly As Boolean)
        ExtensionManager.SetExtensionUIReadOnly(isReadOnly)
    End Sub

    ''' <summary>
    ''' Loads the document's values into the window's controls; here, its extension controls.
    ''' </summary>
    Protected Overridable Sub LoadDataToControls()
        ' Subclasses that override this should call the base so that extension controls still
        ' receive their values.
        LoadDataToExtensionControls()
    End Sub

    Protected Sub LoadDataToExtensionControls()
        ' Only documents with an extension definition have extension controls to load. When the
        ' definition has a script, the document's script handler is initialised before the values
        ' are pushed into the controls.
        If Doc.ExtensionDefinition IsNot Nothing Then
            If Doc.ExtensionDefinition.HasScript Then Doc.Extension.InitHandler(Doc, Settings.HostingEnvironment.BOS)
            ExtensionManager.LoadDataToExtensionControls(Doc.Extension)
        End If
    End Sub

    Protected Sub FillExtension()
        ' Passes the document's extension object to ExtensionManager, which works against the
        ' registered controls.
        ExtensionManager.FillExtension(Doc.Extension)
    End Sub

    Protected Sub SetExtensionDefaultValues()
        ExtensionManager.SetExtensionDefaultValues()
    End Sub
#End Region

#End Region

#Region "Printing"
    ''' <summary>
    ''' Sets up print and export ribbon items from the overridable permission checks and the
    ''' template list. It must run before MakeWindowTitle relies on PrintTemplate.
    ''' </summary>
    Private Sub SetupPrinting()

        ' Whether XML export is visible follows AllowExportToXml, which by default follows
        ' AllowPrint.
        If AllowExportToXml() Then
            BarButtonExportXML.IsVisible = True
        Else
            BarButtonExportXML.IsVisible = False
        End If

        If AllowPrint() Then

            RibbonPagePrint.Caption = QuataVik.Core.Resources.Print

            RibbonPagePrintTemplate.Caption = QuataVik.Core.Resources.PrintTemplate

            BarButtonPrint.Content = QuataVik.Core.Resources.Print
            BarButtonPrintPreview.Content = QuataVik.Core.Resources.View
            BarButtonExcel.Content = QuataVik.Core.Resources.ExportToExcel
            BarButtonWord.Content = QuataVik.Core.Resources.ExportToWord

            ' Keeps only inner templates and those whose extension is exactly ".docx" or ".docm".
            ' The string comparison is case-sensitive, so ".DOCX" is dropped.
            mPrintTemplates = New BindingList(Of QuataVik.Core.Directories.PrintTemplate)
            For Each pt In PrintTemplates
                If pt.IsInnerTemplate OrElse pt.FileExtension = ".docx" OrElse pt.FileExtension = ".docm" Then mPrintTemplates.Add(pt)
            Next

            mPrintTemplatesTS = Settings.HostingEnvironment.BOS().CacheBase().Templates("D").TS


            ' With zero templates, PrintTemplate is Nothing, and MakeWindowTitle then leaves the
            ' print buttons untouched. With one template, it is selected silently and the selector
            ' stays hidden.
            If mPrintTemplates.Count = 0 Then
                BarEditCurrentTemplate.IsVisible = False
                PrintTemplate = Nothing
                RibbonPagePrintTemplate.IsVisible = False
            ElseIf mPrintTemplates.Count = 1 Then
                BarEditCurrentTemplate.IsVisible = False
                PrintTemplate = mPrintTemplates(0)
                RibbonPagePrintTemplate.IsVisible = False
            Else
                ' With several templates, the default is replaced by the list entry of the same
                ' name. This gives the combo box's EditValue an object that is actually in its
                ' ItemsSource. If no entry matches, the default object itself is kept.
                PrintTemplate = DefaultPrintTemplate()
                For Each pt In mPrintTemplates
                    If pt.Name = PrintTemplate.Name Then
                        PrintTemplate = pt
                        Exit For
                    End If
                Next

                CurrentTemplateComboEdit.ItemsSource = mPrintTemplates
                BarEditCurrentTemplate.EditValue = PrintTemplate

            End If
        Else
            BarEditCurrentTemplate.IsVisible = False
            BarButtonPrint.IsVisible = False
            BarButtonPrintPreview.IsVisible = False
            BarButtonWord.IsVisible = False
            BarButtonExcel.IsVisible = False
            RibbonPagePrint.IsVisible = False

            ' With printing disallowed, the export page can still show when an override allows XML
            ' export on its own.
            RibbonPageExport.IsVisible = AllowExportToXml()

            RibbonPagePrintTemplate.IsVisible = False
        End If
    End Sub

#End Region

#Region "Registry"
    ''' <summary>
    ''' Restores size, window state, ribbon state and GridMode from the per-window registry key
    ''' under the current user. RegistryKey names the subkey below "Document Windows".
    ''' </summary>
    Protected Sub RestoreSettings(ByVal DefaultWidth As Double, ByVal DefaultHeight As Double)
        Dim needToSetWindowSizeWithOutKey As Boolean = False
        ' A blank key, a missing subkey, or any exception during the keyed restore all lead to the
        ' same default path below.
        If String.IsNullOrWhiteSpace(RegistryKey) Then
            needToSetWindowSizeWithOutKey = True
        Else

            Try
                ' mRestoringSettings stays True only while a restore call runs. The Finally block
                ' lowers it even when the overridable restore throws.
                mRestoringSettings = True
                ' The subkey is opened read-only (False), so restoring never creates or changes
                ' registry data.
                Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\Document Windows\" & RegistryKey, False)
                If rk Is Nothing Then
                    needToSetWindowSizeWithOutKey = True
                Else
                    RestoreSettings(DefaultWidth, DefaultHeight, rk)
                    rk.Close()
                End If
            Catch ex As Exception
                needToSetWindowSizeWithOutKey = True
            Finally
                mRestoringSettings = False
            End Try
        End If

        If needToSetWindowSizeWithOutKey Then
            mRestoringSettings = True
            RestoreSettings(DefaultWidth, DefaultHeight, Nothing)
            mRestoringSettings = False
            ' GridMode is forced on only when defaults were applied. A keyed restore sets it from
            ' the stored value instead.
            GridMode = True
        End If

    End Sub


    ''' <summary>
    ''' Applies settings from rk, or fixed defaults when rk is Nothing. Overrides can read extra
    ''' values from the same key and should keep the Nothing case working.
    ''' </summary>
    Protected Overridable Sub RestoreSettings(ByVal DefaultWidth As Double, ByVal DefaultHeight As Double, ByVal rk As RegistryKey)
        If rk Is Nothing Then
            Me.Width = SizeCalculator.Width(DefaultWidth)
            Me.Height = SizeCalculator.Height(DefaultHeight)
            Me.Ribbon.ToolbarShowMode = DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.Default
            Me.Ribbon.IsMinimized = True
        Else
            Settings.RestoreWindowSize(Me, rk, DefaultWidth, DefaultHeight)
            ' Missing values default to "1". That means minimized ribbon, Default toolbar mode,
            ' GridMode on, and a normal window, because State "1" is the normal state.
            Dim isRibbonMinimized As Boolean = rk.GetValue("RibbonMinimized", "1").ToString = "1"
            Dim isToolbarAboveRibbon As Boolean = rk.GetValue("RibbonToolbarMode", "1").ToString = "1"
            ' State "0" means maximized and anything else means normal, matching what
            ' StoreSettings writes.
            Dim IsMaximized As Boolean = rk.GetValue("State", "1").ToString = "0"
            GridMode = rk.GetValue("GridMode", "1").ToString = "1"
            If IsMaximized Then
                Me.WindowState = Windows.WindowState.Maximized
            Else
                Me.WindowState = Windows.WindowState.Normal
            End If

            ' RibbonToolbarMode "1" maps back to the Default show mode and any other value to
            ' ShowAbove, mirroring StoreSettings.
            Me.Ribbon.ToolbarShowMode = If(isToolbarAboveRibbon, DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.Default, DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.ShowAbove)
            Me.Ribbon.IsMinimized = isRibbonMinimized
        End If

    End Sub

    ''' <summary>
    ''' Writes settings under the same path RestoreSettings reads. CreateSubKey opens the key for
    ''' writing and creates it if needed.
    ''' </summary>
    Protected Sub StoreSettings()
        If Not String.IsNullOrWhiteSpace(RegistryKey) Then
            Try
                Dim rk As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & "\Document Windows\" & RegistryKey)
                If rk IsNot Nothing Then
                    StoreSettings(rk)
                    rk.Close()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Width and height are written only for a normal window, so a maximized session keeps the last
    ''' normal size for the next restore. A minimized window writes no State and leaves the previous
    ''' value in place.
    ''' </summary>
    Protected Overridable Sub StoreSettings(ByVal rk As RegistryKey)
        If Me.WindowState = Windows.WindowState.Normal Then
            rk.SetValue("Width", Me.Width.ToString)
            rk.SetValue("Height", Me.Height.ToString)
            rk.SetValue("State", "1")
        ElseIf Me.WindowState = Windows.WindowState.Maximized Then
            rk.SetValue("State", "0")
        End If
        rk.SetValue("RibbonMinimized", If(Me.Ribbon.IsMinimized, "1", "0"))
        ' Any show mode other than Default is stored as "0", and RestoreSettings turns that into
        ' ShowAbove.
        rk.SetValue("RibbonToolbarMode", If(Me.Ribbon.ToolbarShowMode = DevExpress.Xpf.Ribbon.RibbonQuickAccessToolbarShowMode.Default, "1", "0"))
        rk.SetValue("GridMode", If(GridMode, "1", "0"))
    End Sub
#End Region

#Region "MODES"
    ''' <summary>
    ''' Empty hook; subclasses override it.
    ''' </summary>
    Protected Overridable Sub FillDocument(ByVal sr As StoreRequest)

    End Sub

    Protected Overridable Sub AfterStore(ByVal sr As StoreRequest, ByVal isNewDocument As Boolean)

    End Sub

    ''' <summary>
    ''' The base returns True; overrides may return False.
    ''' </summary>
    Protected Overridable Function BeforeStore(ByVal sr As StoreRequest) As Boolean
        Return True
    End Function

    Public Overridable ReadOnly Property HelpID() As String Implements IDocumentWindow.HelpID
        Get
            Return String.Empty
        End Get
    End Property

    Protected Overridable Function ControlByName(ByVal name As String) As Control
        Return Nothing
    End Function

    'Устанавливаем номер операции в контекст
    Protected Sub MakeContextOperation()

        ' Records the operation in the server context from two inputs. Read-only always records
        ' View. Otherwise a stored document records Edit and a new one records NewAdd.
        If Doc.StoredInDb Then
            If IsReadOnly Then
                Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(Me.Caption, QuataVik.Core.Resources.View)
            Else
                Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(Me.Caption, QuataVik.Core.Resources.Edit)
            End If
        Else
            If IsReadOnly Then
                Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(Me.Caption, QuataVik.Core.Resources.View)
            Else
                Settings.HostingEnvironment.BOS.CSBase.StoreOperationContext(Me.Caption, QuataVik.Core.Resources.NewAdd)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Refreshes command availability and the status bar from IsReadOnly, Doc.StoredInDb and the
    ''' overridable permission checks. It ends by storing the operation context, so every mode hook
    ''' that calls it also updates that context.
    ''' </summary>
    Protected Sub MakeWindowTitle()
        'Устанавливаем доступность панели в зависимости от флага завки на доступ
        BarButtonSave.IsEnabled = Not IsReadOnly
        BarButtonSaveAndClose.IsEnabled = Not IsReadOnly
        BarButtonSaveAndNew.IsEnabled = Not IsReadOnly AndAlso AllowNewAfterSave()
        BarButtonDraft.IsEnabled = Not IsReadOnly AndAlso AllowDraft()

        ' Reload and attachments need a document that already exists in the database.
        BarButtonReload.IsEnabled = Doc.StoredInDb

        BarItemAttachments.IsEnabled = Doc.StoredInDb

        ' Each attachment kind is available only when attachments are enabled and the document's
        ' AttachmentsTypes flags include that kind.
        BarButtonAttachmentFiles.IsEnabled = BarItemAttachments.IsEnabled AndAlso Doc.AttachmentsTypes.HasFlag(AttachType.File)
        BarButtonAttachmentLinks.IsEnabled = BarItemAttachments.IsEnabled AndAlso Doc.AttachmentsTypes.HasFlag(AttachType.Link)
        BarButtonAttachmentDocs.IsEnabled = BarItemAttachments.IsEnabled AndAlso Doc.AttachmentsTypes.HasFlag(AttachType.Doc)
        ' The tax-service commands are updated only for Georgian localization or the ZigzagShop system
        ' type; otherwise their enabled state is left as it was.
        If SettingsHelper.Localization = Localizations.Georgia OrElse SettingsHelper.SystemType = SystemTypes.ZigzagShop Then
            BarItemRSGE.IsEnabled = Not IsReadOnly
            ' Each tax-service command needs both editability and its own permission check. All of
            ' those checks return False in the base class, so without overrides these buttons stay
            ' disabled.
            BarButtonRSActivateWayBill.IsEnabled = BarItemRSGE.IsEnabled AndAlso AllowRSActivateWayBill()
            BarButtonRSCorrectWayBill.IsEnabled = BarItemRSGE.IsEnabled AndAlso AllowRSCorrectWayBill()
            BarButtonRSCloseWayBill.IsEnabled = BarItemRSGE.IsEnabled AndAlso AllowRSCloseWayBill()

            BarButtonRSCreateInvoice.IsEnabled = BarItemRSGE.IsEnabled AndAlso AllowRSCreateInvoice()
            BarButtonRSCorrectInvoice.IsEnabled = BarItemRSGE.IsEnabled AndAlso AllowRSCorrectInvoice()
            BarButtonRSSendInvoice.IsEnabled = BarItemRSGE.IsEnabled AndAlso AllowRSSendInvoice()
        End If

        'Необходимо для обновления доступности команд
        Me.IsChanged = Not Me.IsChanged
        ' The second toggle restores the original value, so IsChanged ends unchanged.
        Me.IsChanged = Not Me.IsChanged


        If Doc.StoredInDb Then
            ' Deleted takes priority over Draft, which takes priority over Processed. A document
            ' not yet stored shows no state.
            StatusBarDocumentState.Content = If(Doc.IsDeleted, QuataVik.Core.Resources.DeletedState, If(Doc.IsDraft, QuataVik.Core.Resources.Draft, QuataVik.Core.Resources.Processed))
        Else
            StatusBarDocumentState.Content = ""
        End If

        ' Print buttons are only updated when printing is allowed and a template was chosen in
        ' SetupPrinting. Otherwise their previous state is left alone.
        If AllowPrint() AndAlso PrintTemplate IsNot Nothing Then
            ' An unsaved document can be printed only when AllowPrintOnNew permits it.
            Dim enableprint As Boolean = Doc.StoredInDb OrElse AllowPrintOnNew()


            BarButtonPrint.IsEnabled = enableprint
            BarButtonPrintPreview.IsEnabled = enableprint
            BarButtonWord.IsEnabled = enableprint
            BarButtonExcel.IsEnabled = enableprint
        End If

        MakeContextOperation()
    End Sub

    ''' <summary>
    ''' The base behaviour of each mode hook is to refresh command states. Overrides should call the
    ''' base or call MakeWindowTitle themselves.
    ''' </summary>
    Protected Overridable Sub OnNew()
        MakeWindowTitle()
    End Sub


    Protected Overridable Sub OnEdit()
        MakeWindowTitle()
    End Sub

    Protected Overridable Sub OnNewAfterSave()
        MakeWindowTitle()
    End Sub

    Protected Overridable Sub OnView()
        MakeWindowTitle()
    End Sub


    Protected Overridable Sub onPrintPreview(ByVal template As QuataVik.Core.Directories.PrintTemplate, ByVal mode As PrintMode)
    End Sub


    Protected Overridable Function AllowPrint() As Boolean
        Return False
    End Function

    Protected Overridable Function AllowPrintOnNew() As Boolean
        Return False
    End Function

    Protected Overridable Function AllowDraft() As Boolean
        ' Draft saving follows the document's own AllowStoreAsDraft by default.
        Return Doc.AllowStoreAsDraft
    End Function

    'По умолчанию возможность разрешения сохранить и создать новый документ автоматически разрешается только тем, кто может изменять данные
    Protected Overridable Function AllowNewAfterSave() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The base supplies no templates.
    ''' </summary>
    Protected Overridable Function PrintTemplates() As List(Of QuataVik.Core.Directories.PrintTemplate)
        Return Nothing
    End Function

    ''' <summary>
    ''' The base returns Nothing.
    ''' </summary>
    Protected Overridable Function DefaultPrintTemplate() As QuataVik.Core.Directories.PrintTemplate
        Return Nothing
    End Function

    ''' <summary>
    ''' The function-key hooks from here to OnCtrl1 are empty in the base class and do nothing
    ''' unless a subclass overrides them.
    ''' </summary>
    Protected Overridable Sub OnF2()

    End Sub

    Protected Overridable Sub OnF3()

    End Sub

    Protected Overridable Sub OnF4()

    End Sub

    Protected Overridable Sub OnF6()

    End Sub

    Protected Overridable Sub OnF7()

    End Sub

    Protected Overridable Sub OnF8()

    End Sub

    Protected Overridable Sub OnF9()

    End Sub

    Protected Overridable Sub OnCtrlF9()

    End Sub

    Protected Overridable Sub OnShiftF9()

    End Sub

    Protected Overridable Sub OnShiftF8()

    End Sub

    Protected Overridable Sub OnF11()

    End Sub

    Protected Overridable Sub OnCtrlF11()

    End Sub

    Protected Overridable Sub OnCtrl1()

    End Sub

    ''' <summary>
    ''' Empty in the base class, so scanner input is ignored unless a subclass overrides this.
    ''' </summary>
    Public Overridable Sub Scan(ByVal ScannerData As String) Implements IDocumentWindow.Scan

    End Sub

    Public Overridable Sub ReadMagneticCard(MCRData As String) Implements IDocumentWindow.ReadMagneticCard

    End Sub

    ''' <summary>
    ''' Only swaps the bound document. It does not refresh the controls or the command states
    ''' itself.
    ''' </summary>
    Protected Overridable Sub ReLoadDocument(ByVal ReLoadedDoc As PersistableObject)
        Doc = ReLoadedDoc
    End Sub

    Protected Overridable Sub ReLoadPersistableObject()
    End Sub


    'Проверяет права на изменение GridMode
    Protected Overridable Function AllowChangeGridMode() As Boolean
        ' The base always refuses.
        Return False
    End Function

#End Region

#Region "Russian specific"

#Region "RSGE"
    ''' <summary>
    ''' Every RS permission check below returns False in the base class, so MakeWindowTitle disables
    ''' those buttons unless a subclass overrides the check.
    ''' </summary>
    Protected Overridable Function AllowRSActivateWayBill() As Boolean
        Return False
    End Function

    Protected Overridable Function AllowRSCorrectWayBill() As Boolean
        Return False
    End Function

    Protected Overridable Function AllowRSCloseWayBill() As Boolean
        Return False
    End Function

    Protected Overridable Function AllowRSCreateInvoice() As Boolean
        Return False
    End Function

    Protected Overridable Function AllowRSCorrectInvoice() As Boolean
        Return False
    End Function

    Protected Overridable Function AllowRSSendInvoice() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Each RS command hook only refreshes command states in the base class. Overrides that perform
    ''' the action should call the base afterwards so availability reflects the new document state.
    ''' </summary>
    Protected Overridable Sub OnRSActivateWayBill()
        MakeWindowTitle()
    End Sub

    Protected Overridable Sub OnRSCorrectWayBill()
        MakeWindowTitle()
    End Sub

    Protected Overridable Sub OnRSCloseWayBill()
        MakeWindowTitle()
    End Sub

    Protected Overridable Sub OnRSCreateInvoice()
        MakeWindowTitle()
    End Sub

    Protected Overridable Sub OnRSCorrectInvoice()
        MakeWindowTitle()
    End Sub

    Protected Overridable Sub OnRSSendInvoice()
        MakeWindowTitle()
    End Sub

#End Region

    Protected Overridable Function AllowExportToXml() As Boolean
        ' XML export is allowed exactly when printing is, unless overridden.
        Return AllowPrint()
    End Function

#End Region

#Region "Create Controls"


    ''' <summary>
    ''' Creates a text editor inside a new layout item, applies the caption, and binds the editor's
    ''' IsRequired to the layout item. MaxLength is set from length. ControlValueChanged is hooked
    ''' up and the editor is registered for tab validation.
    ''' </summary>
    Public Function AddStringControl(ByVal container As DevExpress.Xpf.LayoutControl.LayoutGroup, ByVal Caption As String, Optional ByVal IsRequired As Boolean = False, Optional ByVal length As Short = 0, Optional ByVal HorizontalAlignment As Windows.HorizontalAlignment = Windows.HorizontalAlignment.Left) As TextEditExt Implements IDocumentWindow.AddStringControl
        Dim te As New TextEditExt
        Dim lw As LayoutItemWithRequired

        lw = AddLayoutItem(container, te, HorizontalAlignment)
        AddControl(te, Caption, lw)
        CommonEventHandlers.AddIsRequiredBinding(te, lw)
        te.IsRequired = IsRequired
        te.MaxLength = length
        te.MinWidth = 5
        ' A stretched editor takes its width from the layout. Any other alignment gets a width
        ' computed from the maximum length by SizeCalculator.
        If HorizontalAlignment <> Windows.HorizontalAlignment.Stretch Then te.Width = SizeCalculator.WidthForString(length)
        AddHandler DirectCast(te, BaseEdit).EditValueChanged, AddressOf ControlValueChanged
        TabValidationHelper.RegisterControl(te)
        Return te
    End Function

    ''' <summary>
    ''' Works like AddStringControl but for a button editor owned by this window. It also widens the
    ''' editor to make room for its buttons.
    ''' </summary>
    Public Function AddButtonEditControl(ByVal container As DevExpress.Xpf.LayoutControl.LayoutGroup, ByVal Caption As String, Optional ByVal IsRequired As Boolean = False, Optional ByVal length As Short = 0, Optional ByVal estimatedButtonsCount As Short = 1, Optional ByVal HorizontalAlignment As Windows.HorizontalAlignment = Windows.HorizontalAlignment.Left) As ButtonEditExt
        Dim te As New ButtonEditExt
        Dim lw As LayoutItemWithRequired

        lw = AddLayoutItem(container, te, HorizontalAlignment)
        AddControl(te, Caption, lw)
        CommonEventHandlers.AddIsRequiredBinding(te, lw)
        te.IsRequired = IsRequired
        te.MaxLength = length
        te.MinWidth = 5
        te.Owner = Me
        ' Each expected button adds 20 units to the text width. For example, with two buttons the
        ' width is WidthForString(length) + 40.
        If HorizontalAlignment <> Windows.HorizontalAlignment.Stretch Then te.Width = SizeCalculator.WidthForString(length) + 20 * estimatedButtonsCount
        AddHandler DirectCast(te, BaseEdit).EditValueChanged, AddressOf ControlValueChanged
        TabValidationHelper.RegisterControl(te)
        Return te
    End Function

#End Region

End Class
